''' <summary>Checks the PSA's invoices against MYOB before export. Errors go to the rows (see ValidationRules).</summary>
Public Class PSAInvoiceValidator

    ''' <summary>
    ''' Item sales: the item line rules, and with locations in use a location; the numbers of items
    ''' to be added go to newItemNumbers. Service sales: an existing income account. Both: the job.
    ''' </summary>
    Public Sub TransactionDetailValidation(row As PSAInvoice.TransactionDetailRow, repository As IRepository, exportOption As Enums.InvoiceExportOptions,
                                           isAddMYOBItemCard As Boolean, isUseLocation As Boolean, newItemNumbers As List(Of String))
        If exportOption = Enums.InvoiceExportOptions.ItemSales Then
            CheckItemLine(row, repository, isAddMYOBItemCard, newItemNumbers, "Income")
            If isUseLocation AndAlso String.IsNullOrEmpty(row.LocationID) Then
                row.AddError("V103", RowName(row), "The item line has no location.")
            End If
        Else
            CheckAccount(row, row.AccountNumber, repository, "V105", "Income", True)
        End If
        CheckJob(row, row.JobNumber, repository)
    End Sub

    ''' <summary>The invoice's customer card (the job is checked on its lines, where MYOB keeps it).</summary>
    Public Sub TransactionValidation(row As PSAInvoice.TransactionRow, repository As IRepository, isAddMYOBCustomerCards As Boolean)
        CheckCard(row, row.CustomerID, AddressOf repository.ExistsCustomer, isAddMYOBCustomerCards, "V110", "Customer")
    End Sub

    Public Sub CustomerValidation(row As PSAInvoice.CustomerRow, repository As IRepository, isAddMYOBCustomerCards As Boolean)
        CheckCard(row, row.CustomerID, AddressOf repository.ExistsCustomer, isAddMYOBCustomerCards, "V110", "Customer")
    End Sub
End Class
