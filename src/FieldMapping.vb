''' <summary>One field of a mapping: the PSA table and field that fill a MYOB field.</summary>
Public Class FieldMapping
    Public Property MyobFieldName As String = String.Empty
    Public Property PSATableName As String = String.Empty
    Public Property PSAFieldName As String = String.Empty
    ''' <summary>Cut the value to the MYOB field's length (mapping default True).</summary>
    Public Property IsTruncate As Boolean = True
    Public Property IsIdentifier As Boolean
    Public Property IsMyobAccountNumber As Boolean
End Class
