Imports MYOB.AccountRight.SDK
Imports VelriRen.MyobLiveIntegration.MYOBLive.Entities

Namespace Helpers
    ''' <summary>
    ''' Hands the SDK the company file's cloud tokens; tokens the SDK renews are written back to the file.
    ''' </summary>
    Public Class OAuthKeyService
        Implements IOAuthKeyService

        Private ReadOnly _companyFile As MyobCompanyFile

        Public Sub New(companyFile As MyobCompanyFile)
            _companyFile = companyFile
        End Sub

        Public Property OAuthResponse As Contracts.OAuthTokens Implements IOAuthKeyService.OAuthResponse
            Get
                Return _companyFile.CloudTokenData
            End Get
            Set(value As Contracts.OAuthTokens)
                _companyFile.CloudTokenData = value
            End Set
        End Property
    End Class
End Namespace
