Imports MYOB.AccountRight.SDK

Namespace Entities
    ''' <summary>What a repository needs to reach one company file through the SDK.</summary>
    Public Class MyobNetConnectionProperties
        Public Property Configuration As ApiConfiguration
        Public Property CompanyFile As Contracts.CompanyFile
        Public Property Credentials As CompanyFileCredentials
        ''' <summary>Nothing for a local library.</summary>
        Public Property KeyService As IOAuthKeyService
    End Class
End Namespace
