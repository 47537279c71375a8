''' <summary>
''' Connection settings of the VelriRen PSA web API. API keys are used when both are given, else
''' the user name and password. Site is the base address; ApiVersion the path segment (default v1).
''' </summary>
Public Class WebRequestSettings
    Public Property UserName As String
    Public Property Password As String
    Public Property Site As String
    Public Property CompanyId As String
    Public Property PtPass As String
    Public Property PublicAPIKey As String
    Public Property PrivateAPIKey As String
    Public Property ApiVersion As String

    Public Sub New(ByVal userName As String, ByVal password As String, ByVal site As String, ByVal companyId As String, _
                   ByVal ptPass As String, ByVal publicAPIKey As String, ByVal privateAPIKey As String, ByVal apiVersion As String)
        Me.UserName = userName
        Me.Password = password
        Me.Site = site
        Me.CompanyId = companyId
        Me.PtPass = ptPass
        Me.PublicAPIKey = publicAPIKey
        Me.PrivateAPIKey = privateAPIKey
        Me.ApiVersion = apiVersion
    End Sub
End Class
