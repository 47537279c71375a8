Imports System.Net
Imports MYOB.AccountRight.SDK
Imports MYOB.AccountRight.SDK.Services
Imports VelriRen.MyobLiveIntegration.MYOBLive.Entities

''' <summary>The outcome of a connection check: ErrorMessage is empty when the company file answered.</summary>
Public Class MyobConnectionResult
    Public Property ErrorMessage As String = String.Empty
End Class

''' <summary>Builds the SDK connection to a company file, locally or in the cloud, and checks it.</summary>
Public Class MyobNetConnectionService

    ''' <summary>
    ''' The API address of a library: an AccountRight API server such as http://localhost:8080/AccountRight,
    ''' or, with no scheme, MYOB's cloud API over https (https://ar2.api.myob.com/accountright).
    ''' </summary>
    Public Function GetFullLocalNetworkPath(scheme As String, server As String, port As Integer) As String
        If String.IsNullOrEmpty(scheme) Then
            Return New UriBuilder(Uri.UriSchemeHttps, server, port, "accountright").Uri.ToString()
        End If
        Return New UriBuilder(scheme, server, port, "AccountRight").Uri.ToString()
    End Function

    ''' <summary>The SDK configuration for the cloud API, from the application key MYOB registered for it.</summary>
    Friend Shared Function CloudConfiguration() As ApiConfiguration
        Return New ApiConfiguration(Environment.GetEnvironmentVariable("MYOB_CLIENT_ID"),
                                    Environment.GetEnvironmentVariable("MYOB_CLIENT_SECRET"), "http://desktop")
    End Function

    Public Function GetConnectionProperties(companyFile As MyobCompanyFile, libraryFile As Contracts.CompanyFile, keyService As IOAuthKeyService) As MyobNetConnectionProperties
        Dim properties As New MyobNetConnectionProperties With {
            .CompanyFile = libraryFile,
            .Credentials = New CompanyFileCredentials(companyFile.MyobUsername, companyFile.MyobPassword),
            .KeyService = keyService}
        If companyFile.UsingCloud Then
            properties.Configuration = CloudConfiguration()
        Else
            properties.Configuration = New ApiConfiguration(GetFullLocalNetworkPath(companyFile.Scheme, companyFile.LibraryServer, companyFile.LibraryServerPort))
        End If
        Return properties
    End Function

    ''' <summary>Asks the company file for its details with the file's credentials.</summary>
    Public Function ConnectToMyob(companyFile As MyobCompanyFile, libraryFile As Contracts.CompanyFile, keyService As IOAuthKeyService) As MyobConnectionResult
        Dim properties = GetConnectionProperties(companyFile, libraryFile, keyService)
        Dim result As New MyobConnectionResult
        Try
            Call New CompanyService(properties.Configuration, properties.KeyService).Get(libraryFile, properties.Credentials)
        Catch ex As ApiCommunicationException
            Select Case ex.StatusCode
                Case HttpStatusCode.Unauthorized
                    result.ErrorMessage = String.Format("The MYOB user name or password is not accepted by company file '{0}'.", libraryFile.Name)
                Case HttpStatusCode.NotFound
                    result.ErrorMessage = String.Format("Company file '{0}' was not found in the MYOB library.", libraryFile.Name)
                Case Else
                    result.ErrorMessage = String.Format("MYOB answered {0}: {1}", CInt(ex.StatusCode), ex.Message)
            End Select
        End Try
        Return result
    End Function
End Class
