''' <summary>Checks the PSA's purchases against MYOB before export. Errors go to the rows (see ValidationRules).</summary>
Public Class PSAInventoryValidator

    ''' <summary>
    ''' Item purchases: the item line rules. Service purchases: an existing expense account. Both:
    ''' the job.
    ''' </summary>
    Public Sub TransactionDetailValidation(row As PSAInventory.PurchaseDetailRow, repository As IRepository, exportOption As Enums.PurchaseExportOptions,
                                           isAddMYOBItemCard As Boolean)
        If exportOption = Enums.PurchaseExportOptions.ItemPurchases Then
            CheckItemLine(row, repository, isAddMYOBItemCard, Nothing, "Income")
        Else
            CheckAccount(row, row.AccountNumber, repository, "V105", "Expense", True)
        End If
        CheckJob(row, row.JobNumber, repository)
    End Sub

    Public Sub TransactionValidation(row As PSAInventory.PurchaseTransactionRow, repository As IRepository, isAddMYOBSupplierCards As Boolean)
        CheckCard(row, row.CardID, AddressOf repository.ExistsSupplier, isAddMYOBSupplierCards, "V111", "Supplier")
    End Sub

    ''' <summary>The vendor's card is the supplier card prefix followed by its VendorID.</summary>
    Public Sub VendorValidation(row As PSAInventory.VendorRow, repository As IRepository, supplierCardPrefix As String, isAddMYOBSupplierCards As Boolean)
        Dim cardId = If(String.IsNullOrEmpty(row.VendorID), "", supplierCardPrefix & row.VendorID)
        CheckCard(row, cardId, AddressOf repository.ExistsSupplier, isAddMYOBSupplierCards, "V111", "Supplier")
    End Sub
End Class
