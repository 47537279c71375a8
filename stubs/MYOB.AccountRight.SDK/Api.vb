' Stands in for MYOB's AccountRight SDK: how to reach the API, the company file sign-in and the API's error.
Imports System.Net

''' <summary>Where the API is: a local AccountRight API server, or MYOB's cloud API for a registered application.</summary>
Public Class ApiConfiguration
    Public Const CloudApiBaseUrl As String = "https://ar1.api.myob.com/accountright"

    Public Sub New(apiBaseUrl As String)
        Me.ApiBaseUrl = apiBaseUrl
    End Sub

    Public Sub New(clientId As String, clientSecret As String, redirectUrl As String)
        Me.New(CloudApiBaseUrl)
        Me.ClientId = clientId
        Me.ClientSecret = clientSecret
        Me.RedirectUrl = redirectUrl
    End Sub

    Public Property ApiBaseUrl As String
    Public Property ClientId As String
    Public Property ClientSecret As String
    Public Property RedirectUrl As String
End Class

''' <summary>The user name and password a company file is signed in with.</summary>
Public Class CompanyFileCredentials
    Public Sub New(username As String, password As String)
        Me.Username = username
        Me.Password = password
    End Sub

    Public Property Username As String
    Public Property Password As String
End Class

''' <summary>Keeps the cloud sign-in's tokens for the services.</summary>
Public Interface IOAuthKeyService
    Property OAuthResponse As Contracts.OAuthTokens
End Interface

''' <summary>An error status the API answered with.</summary>
Public Class ApiCommunicationException
    Inherits Exception

    Public Sub New(message As String, statusCode As HttpStatusCode)
        MyBase.New(message)
        Me.StatusCode = statusCode
    End Sub

    Public ReadOnly Property StatusCode As HttpStatusCode
End Class
