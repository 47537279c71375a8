''' <summary>
''' Base of the PSA document, line, customer and vendor rows: the validation state that the
''' validators set and MainHandler reads. ErrorMessage holds entries "CODE::name::text", each
''' ending in "~~", so that messages can be appended to one another.
''' </summary>
Public MustInherit Class PSARow
    Inherits DataRow

    Protected Sub New(builder As DataRowBuilder)
        MyBase.New(builder)
    End Sub

    Public Property IsValid As Boolean
        Get
            Return CBool(Me("IsValid"))
        End Get
        Set(value As Boolean)
            Me("IsValid") = value
        End Set
    End Property

    Public Property ErrorMessage As String
        Get
            Return Value(Of String)("ErrorMessage")
        End Get
        Set(value As String)
            Me("ErrorMessage") = value
        End Set
    End Property

    ''' <summary>Marks the row invalid and appends one error entry, unless the row already has it.</summary>
    Public Sub AddError(code As String, name As String, text As String)
        IsValid = False
        Dim entry = String.Join("::", code, If(String.IsNullOrEmpty(name), "-", name), text)
        If Not If(ErrorMessage, "").Split({"~~"}, StringSplitOptions.None).Contains(entry) Then ErrorMessage &= entry & "~~"
    End Sub

    ''' <summary>The column's value, or the type's default when it is empty (DBNull).</summary>
    Protected Function Value(Of T)(column As String) As T
        Dim v = Me(column)
        Return If(IsDBNull(v), Nothing, CType(v, T))
    End Function
End Class
