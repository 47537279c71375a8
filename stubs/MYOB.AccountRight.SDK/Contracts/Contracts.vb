' Stands in for MYOB's AccountRight SDK: the contracts of the company file list, the company and the OAuth sign-in.
Namespace Contracts

    ''' <summary>A company file of a library, as the API lists it.</summary>
    Public Class CompanyFile
        Public Property Id As Guid
        Public Property Name As String
        Public Property LibraryPath As String
        Public Property SerialNumber As String
        Public Property ProductVersion As String
        Public Property Uri As Uri
    End Class

    ''' <summary>The company details of a company file.</summary>
    Public Class Company
        Public Property Name As String
        Public Property SerialNumber As String
    End Class

    ''' <summary>The tokens of a cloud sign-in.</summary>
    Public Class OAuthTokens
        Public Property AccessToken As String
        Public Property ExpiresIn As Integer
        Public Property RefreshToken As String
        Public Property Scope As String
        Public Property TokenType As String
    End Class

    ''' <summary>One page of a resource's records.</summary>
    Public Class PagedCollection(Of T)
        Public Property Items As T()
        Public Property Count As Long
        Public Property NextPageLink As Uri
    End Class

End Namespace
