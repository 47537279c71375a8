Imports VelriRen.MyobLiveIntegration.MYOBLive

''' <summary>
''' Checks MyobNetConnectionService against a temporary MyobTestLibrary. Connecting should report an
''' empty error for the right password and a known file id, a password message for a wrong password,
''' and "not found" for an unknown id. The path builder should give a local AccountRight address, or
''' an https cloud address when the scheme is empty.
''' </summary>
<Collection("Environment")>
Public Class MyobNetConnectionServiceTests

    <Theory>
    <InlineData("secret", True, "")>
    <InlineData("wrong", True, "password")>
    <InlineData("secret", False, "not found")>
    Public Sub ConnectToMyob_SaysWhyTheCompanyFileDidNotAnswer(password As String, knownFile As Boolean, expected As String)
        Using library As New MyobTestLibrary()
            ' A fresh Guid never matches the FileId folder the library created, which is what the
            ' "not found" case depends on.
            Dim id = If(knownFile, library.FileId, Guid.NewGuid())
            Dim result = New MyobNetConnectionService().ConnectToMyob(library.CompanyFile(password), library.LibraryFile(id), Nothing)
            ' Success needs an equality check, because Assert.Contains with an empty expected
            ' string passes for any message.
            If expected = "" Then
                Assert.Equal("", result.ErrorMessage)
            Else
                Assert.Contains(expected, result.ErrorMessage)
            End If
        End Using
    End Sub

    <Theory>
    <InlineData("http", "localhost", 8080, "http://localhost:8080/AccountRight")>
    <InlineData("", "ar2.api.myob.com", 443, "https://ar2.api.myob.com/accountright")>
    Public Sub GetFullLocalNetworkPath_GivesLocalOrCloudApiAddress(scheme As String, server As String, port As Integer, expected As String)
        Assert.Equal(expected, New MyobNetConnectionService().GetFullLocalNetworkPath(scheme, server, port))
    End Sub
End Class
