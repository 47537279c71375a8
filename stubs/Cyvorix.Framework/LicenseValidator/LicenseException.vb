' Stands in for the maker's framework's LicenseException: a licence could not be checked or is
' not valid.
Namespace LicenseValidator

    Public Class LicenseException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

End Namespace
