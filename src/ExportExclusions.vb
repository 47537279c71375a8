''' <summary>The PSA documents the user leaves out of an export, by document number.</summary>
Public Class ExportExclusions
    Public Property InvoiceNumbers As New List(Of String)
    Public Property ExpenseNumbers As New List(Of String)
    Public Property PurchaseNumbers As New List(Of String)
End Class
