Imports log4net
Imports MYOB.AccountRight.SDK
Imports MYOB.AccountRight.SDK.Services

Namespace Helpers
    ''' <summary>Lists the company files of a library and keeps the cloud sign-in fresh.</summary>
    Public Class MyobNetLibraryLoader

        ''' <summary>
        ''' Fresh tokens from the cloud sign-in. Tokens carry no time of issue, so tokens read back
        ''' from a profile may be long expired: any that carry a refresh token are renewed with it;
        ''' tokens without one cannot be renewed and are returned as they are.
        ''' </summary>
        Public Function RefreshCloudTokenData(tokens As Contracts.OAuthTokens) As Contracts.OAuthTokens
            If String.IsNullOrEmpty(tokens?.RefreshToken) Then Return tokens
            Return New OAuthService(MyobNetConnectionService.CloudConfiguration()).RenewTokens(tokens)
        End Function

        Public Function GetCloudFiles(keyService As IOAuthKeyService, logger As ILog) As List(Of Contracts.CompanyFile)
            Return GetFiles(New CompanyFileService(MyobNetConnectionService.CloudConfiguration(), keyService), "the cloud", logger)
        End Function

        Public Function GetLocalFiles(libraryPath As String, logger As ILog) As List(Of Contracts.CompanyFile)
            Return GetFiles(New CompanyFileService(New ApiConfiguration(libraryPath)), libraryPath, logger)
        End Function

        Private Shared Function GetFiles(service As CompanyFileService, source As String, logger As ILog) As List(Of Contracts.CompanyFile)
            Dim files = service.GetRange().ToList()
            logger?.InfoFormat("{0} company file(s) found in {1}.", files.Count, source)
            Return files
        End Function
    End Class
End Namespace
