''' <summary>
''' Typed DataSet of the PSA's unposted expenses: ExpenseTransaction (one row per expense report),
''' its lines in ExpenseDetail (relation "ExpenseTransaction_ExpenseDetail" on TransactionID) and
''' the vendors (the members who spent).
''' </summary>
Public Class PSAExpense
    Inherits DataSet

    Public ReadOnly Property ExpenseTransaction As New ExpenseTransactionDataTable
    Public ReadOnly Property ExpenseDetail As New ExpenseDetailDataTable
    Public ReadOnly Property Vendor As New VendorDataTable

    Public Sub New()
        DataSetName = "PSAExpense"
        ' The tables must join the DataSet before the relation is added, since a relation needs
        ' both its tables in the same DataSet.
        Tables.AddRange({ExpenseTransaction, ExpenseDetail, Vendor})
        ' Besides linking rows, the relation puts a unique constraint on the header's
        ' TransactionID and a foreign key on the lines, so each line needs a header with its
        ' TransactionID; RowName follows it to name a line by its header's CompanyName.
        Relations.Add("ExpenseTransaction_ExpenseDetail", ExpenseTransaction.Columns("TransactionID"), ExpenseDetail.Columns("TransactionID"))
    End Sub

    Public Class ExpenseTransactionDataTable
        Inherits PSATable(Of ExpenseTransactionRow)
        Public Sub New()
            ' TermsDays starts at 0 and IsValid at True; DocumentDate and DueDate stay DBNull
            ' until set.
            MyBase.New("ExpenseTransaction", "TransactionID:Int32,DocumentNumber,VendorID,CardID,CompanyName,DocumentDate:DateTime," &
                       "DueDate:DateTime,TermsDays:Int32,Description,SubTotal:Decimal,TaxAmount:Decimal,TotalAmount:Decimal," &
                       "IsTaxInclusive:Boolean,IsValid:Boolean,ErrorMessage", Function(b) New ExpenseTransactionRow(b))
        End Sub
    End Class

    Public Class ExpenseTransactionRow
        Inherits PSASupplierDocumentRow
        Friend Sub New(b As DataRowBuilder)
            MyBase.New(b)
        End Sub
    End Class

    Public Class ExpenseDetailDataTable
        Inherits PSATable(Of ExpenseDetailRow)
        Public Sub New()
            ' No item columns here, so these lines can only be PSADetailRow rows: a
            ' PSAItemDetailRow getter would find no column.
            MyBase.New("ExpenseDetail", "TransactionID:Int32,LineNumber:Int32,DocumentNumber,ExpenseDate:DateTime,ExpenseType,Description," &
                       "Quantity:Decimal,UnitPrice:Decimal,LineTotal:Decimal,TaxAmount:Decimal,TaxCode,AccountNumber,JobNumber,GLTypeID," &
                       "IsValid:Boolean,ErrorMessage", Function(b) New ExpenseDetailRow(b))
        End Sub
    End Class

    Public Class ExpenseDetailRow
        Inherits PSADetailRow
        Friend Sub New(b As DataRowBuilder)
            MyBase.New(b)
        End Sub
    End Class

    Public Class VendorDataTable
        Inherits PSATable(Of VendorRow)
        Public Sub New()
            ' Same columns as PSAInventory's Vendor table; with no relation, RowName names a
            ' vendor by its own CompanyName.
            MyBase.New("Vendor", PSAVendorRow.Schema, Function(b) New VendorRow(b))
        End Sub
    End Class

    Public Class VendorRow
        Inherits PSAVendorRow
        Friend Sub New(b As DataRowBuilder)
            MyBase.New(b)
        End Sub
    End Class
End Class
