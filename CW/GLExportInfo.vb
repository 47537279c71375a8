''' <summary>Which kinds of a batch's documents are exported.</summary>
Public Class GLExportInfo
    Public Property ExportInvoices As Boolean
    Public Property ExportExpenses As Boolean
    Public Property ExportInventory As Boolean
End Class
