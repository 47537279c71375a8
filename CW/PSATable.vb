''' <summary>
''' Base of the hand-written typed tables. The schema is a comma-separated list of columns,
''' "Name" for a String or "Name:Type" with a System type name (Int32, Decimal, DateTime, ...).
''' Strings default to "", numbers to 0, Booleans to False and IsValid to True; dates stay empty.
''' </summary>
Public MustInherit Class PSATable(Of TRow As DataRow)
    Inherits TypedTableBase(Of TRow)

    Private ReadOnly _factory As Func(Of DataRowBuilder, TRow)

    Protected Sub New(tableName As String, schema As String, factory As Func(Of DataRowBuilder, TRow))
        Me.TableName = tableName
        _factory = factory
        For Each spec In schema.Split(","c)
            Dim parts = spec.Trim().Split(":"c)
            Dim col = Columns.Add(parts(0), If(parts.Length > 1, Type.GetType("System." & parts(1)), GetType(String)))
            If col.ColumnName = "IsValid" Then
                col.DefaultValue = True
            ElseIf col.DataType Is GetType(String) Then
                col.DefaultValue = ""
            ElseIf col.DataType Is GetType(Boolean) Then
                col.DefaultValue = False
            ElseIf col.DataType.IsPrimitive OrElse col.DataType Is GetType(Decimal) Then
                col.DefaultValue = Convert.ChangeType(0, col.DataType)
            End If
        Next
    End Sub

    Default Public ReadOnly Property Item(index As Integer) As TRow
        Get
            Return CType(Rows(index), TRow)
        End Get
    End Property

    ''' <summary>A new detached row of this table, with the column defaults.</summary>
    Public Shadows Function NewRow() As TRow
        Return CType(MyBase.NewRow(), TRow)
    End Function

    Protected Overrides Function GetRowType() As Type
        Return GetType(TRow)
    End Function

    Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
        Return _factory(builder)
    End Function
End Class
