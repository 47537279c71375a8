Imports MYOB.AccountRight.SDK

Namespace Entities
    ''' <summary>
    ''' The company file a profile points at: where its library is (local server or cloud), who signs
    ''' in to it, and for the cloud the OAuth tokens and the key service built from them.
    ''' </summary>
    Public Class MyobCompanyFile
        Public Property AccountRightLiveCompanyFileId As Guid
        Public Property CompanyFileId As Integer
        Public Property CompanyName As String
        Public Property Scheme As String
        Public Property LibraryServer As String
        Public Property LibraryServerPort As Integer
        Public Property MyobApplicationPath As String
        Public Property MyobCompanyFilePath As String
        Public Property MyobUsername As String
        Public Property MyobPassword As String
        Public Property MyobVersion As Integer
        Public Property UsingCloud As Boolean
        Public Property CloudTokenData As Contracts.OAuthTokens
        Public Property OAuthKeyService As IOAuthKeyService
    End Class
End Namespace
