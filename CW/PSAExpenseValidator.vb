''' <summary>
''' Checks the PSA's expenses against MYOB before export. Expenses are the members' spending, so
''' their card may be a MYOB supplier or employee card.
''' </summary>
Public Class PSAExpenseValidator

    ''' <summary>An existing expense account, and the job when the line has one.</summary>
    Public Sub TransactionDetailValidation(row As PSAExpense.ExpenseDetailRow, repository As IRepository)
        CheckAccount(row, row.AccountNumber, repository, "V105", "Expense", True)
        CheckJob(row, row.JobNumber, repository)
    End Sub

    Public Sub TransactionValidation(row As PSAExpense.ExpenseTransactionRow, repository As IRepository, isAddMYOBSupplierCards As Boolean)
        CheckCard(row, row.CardID, Function(id) ExistsCard(repository, id), isAddMYOBSupplierCards, "V111", "Supplier")
    End Sub

    ''' <summary>The vendor's card is the supplier card prefix followed by its VendorID.</summary>
    Public Sub VendorValidation(row As PSAExpense.VendorRow, repository As IRepository, supplierCardPrefix As String, isAddMYOBSupplierCards As Boolean)
        Dim cardId = If(String.IsNullOrEmpty(row.VendorID), "", supplierCardPrefix & row.VendorID)
        CheckCard(row, cardId, Function(id) ExistsCard(repository, id), isAddMYOBSupplierCards, "V111", "Supplier")
    End Sub

    Private Shared Function ExistsCard(repository As IRepository, cardId As String) As Boolean
        Return repository.ExistsSupplier(cardId) OrElse repository.ExistsEmployee(cardId)
    End Function
End Class
