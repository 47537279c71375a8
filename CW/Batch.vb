''' <summary>One batch of unposted PSA documents and which of its kinds go to MYOB.</summary>
Public Class Batch
    Public Property InvoiceDataset As New PSAInvoice
    Public Property ExpenseDataset As New PSAExpense
    Public Property InventoryDataset As New PSAInventory
    Public Property GLExportInfo As New GLExportInfo
End Class
