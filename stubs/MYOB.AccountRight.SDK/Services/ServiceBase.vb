' Stands in for MYOB's AccountRight SDK: the services that list company files, sign in to the cloud and
' read and write a company file's resources (answered by the ApiServer stand-in).
Imports System.Net
Imports System.Text.Json.Nodes
Imports MYOB.AccountRight.SDK.Contracts

Namespace Services

    Public MustInherit Class ServiceBase
        Protected Sub New(configuration As ApiConfiguration, keyService As IOAuthKeyService)
            Me.Configuration = configuration
            Me.KeyService = keyService
        End Sub

        Protected Friend ReadOnly Property Configuration As ApiConfiguration
        Protected Friend ReadOnly Property KeyService As IOAuthKeyService
    End Class

    ''' <summary>The company files of the library.</summary>
    Public Class CompanyFileService
        Inherits ServiceBase

        Public Sub New(configuration As ApiConfiguration, Optional keyService As IOAuthKeyService = Nothing)
            MyBase.New(configuration, keyService)
        End Sub

        Public Function GetRange() As CompanyFile()
            Return ApiServer.CompanyFiles(Me)
        End Function
    End Class

    ''' <summary>The company details of a company file.</summary>
    Public Class CompanyService
        Inherits ServiceBase

        Public Sub New(configuration As ApiConfiguration, Optional keyService As IOAuthKeyService = Nothing)
            MyBase.New(configuration, keyService)
        End Sub

        Public Function [Get](cf As CompanyFile, credentials As CompanyFileCredentials) As Company
            Dim info As JsonNode = Nothing
            ApiServer.SignIn(Me, cf, credentials, info)
            Return New Company With {.Name = info("Name")?.ToString(), .SerialNumber = info("SerialNumber")?.ToString()}
        End Function
    End Class

    ''' <summary>The cloud sign-in: renews the tokens with their refresh token.</summary>
    Public Class OAuthService
        Inherits ServiceBase

        Public Sub New(configuration As ApiConfiguration)
            MyBase.New(configuration, Nothing)
        End Sub

        Public Function RenewTokens(tokens As OAuthTokens) As OAuthTokens
            If String.IsNullOrEmpty(tokens?.RefreshToken) Then Throw ApiServer.Fail(HttpStatusCode.BadRequest, "Bad Request")
            Return New OAuthTokens With {.AccessToken = Guid.NewGuid().ToString("N"), .ExpiresIn = 1200,
                .RefreshToken = tokens.RefreshToken, .Scope = tokens.Scope, .TokenType = "bearer"}
        End Function
    End Class

    ''' <summary>Reads the records of one resource.</summary>
    Public Class ReadableRangeService(Of T)
        Inherits ServiceBase

        Protected Sub New(configuration As ApiConfiguration, keyService As IOAuthKeyService, route As String)
            MyBase.New(configuration, keyService)
            Me.Route = route
        End Sub

        ''' <summary>The resource's path under the company file, e.g. Sale/Invoice/Item.</summary>
        Public ReadOnly Property Route As String

        ''' <summary>The records the query selects; it may hold an OData $filter of eq, ge and le comparisons joined by "and".</summary>
        Public Function GetRange(cf As CompanyFile, queryString As String, credentials As CompanyFileCredentials) As PagedCollection(Of T)
            Dim items = ApiServer.Read(Of T)(Me, cf, credentials, Route, queryString)
            Return New PagedCollection(Of T) With {.Items = items, .Count = items.Length}
        End Function

        Public Function [Get](cf As CompanyFile, uid As Guid, credentials As CompanyFileCredentials) As T
            Dim items = ApiServer.Read(Of T)(Me, cf, credentials, Route, String.Format("$filter=UID eq guid'{0}'", uid))
            If items.Length = 0 Then Throw ApiServer.Fail(HttpStatusCode.NotFound, "Not Found")
            Return items(0)
        End Function
    End Class

    ''' <summary>Reads and writes the records of one resource.</summary>
    Public Class MutableService(Of T As Version2.BaseEntity)
        Inherits ReadableRangeService(Of T)

        Protected Sub New(configuration As ApiConfiguration, keyService As IOAuthKeyService, route As String)
            MyBase.New(configuration, keyService, route)
        End Sub

        ''' <summary>Adds the entity as a new record; returns its URI, which ends in its new UID.</summary>
        Public Function Insert(cf As CompanyFile, entity As T, credentials As CompanyFileCredentials) As String
            Return ApiServer.Write(Me, cf, credentials, Route, entity, True)
        End Function

        ''' <summary>Replaces the record with the entity's UID; returns its URI.</summary>
        Public Function Update(cf As CompanyFile, entity As T, credentials As CompanyFileCredentials) As String
            Return ApiServer.Write(Me, cf, credentials, Route, entity, False)
        End Function
    End Class

End Namespace
