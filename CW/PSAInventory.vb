''' <summary>
''' Typed DataSet of the PSA's unposted purchases: PurchaseTransaction (one row per purchase order),
''' its lines in PurchaseDetail (relation "PurchaseTransaction_PurchaseDetail" on TransactionID; a
''' line with GLTypeID "PF" is freight) and the vendors.
''' </summary>
Public Class PSAInventory
    Inherits DataSet

    Public ReadOnly Property PurchaseTransaction As New PurchaseTransactionDataTable
    Public ReadOnly Property PurchaseDetail As New PurchaseDetailDataTable
    Public ReadOnly Property Vendor As New VendorDataTable

    Public Sub New()
        DataSetName = "PSAInventory"
        ' Added before the relation below, which needs both of its tables in this DataSet.
        Tables.AddRange({PurchaseTransaction, PurchaseDetail, Vendor})
        ' The relation also makes header TransactionIDs unique and requires each PurchaseDetail
        ' row to have a header with its TransactionID; a line's TransactionID starts at 0, so it
        ' must be set to its header's before the line is added.
        Relations.Add("PurchaseTransaction_PurchaseDetail", PurchaseTransaction.Columns("TransactionID"), PurchaseDetail.Columns("TransactionID"))
    End Sub

    Public Class PurchaseTransactionDataTable
        Inherits PSATable(Of PurchaseTransactionRow)
        Public Sub New()
            ' Freight starts at 0, FreightTaxCode at "" and the two dates at DBNull.
            MyBase.New("PurchaseTransaction", "TransactionID:Int32,DocumentNumber,SupplierInvoiceNumber,VendorID,CardID,CompanyName," &
                       "DocumentDate:DateTime,DueDate:DateTime,TermsDays:Int32,Description,Freight:Decimal,FreightTaxCode,SubTotal:Decimal," &
                       "TaxAmount:Decimal,TotalAmount:Decimal,IsTaxInclusive:Boolean,IsValid:Boolean,ErrorMessage",
                       Function(b) New PurchaseTransactionRow(b))
        End Sub
    End Class

    Public Class PurchaseTransactionRow
        Inherits PSASupplierDocumentRow
        Friend Sub New(b As DataRowBuilder)
            MyBase.New(b)
        End Sub
    End Class

    Public Class PurchaseDetailDataTable
        Inherits PSATable(Of PurchaseDetailRow)
        Public Sub New()
            ' Holds every column PSAItemDetailRow reads (ItemNumber, the cost and inventory
            ' accounts, ItemPrice, Cost, LocationID), since its getters index columns by name;
            ' ReceivedQuantity has no typed property and is read by name.
            MyBase.New("PurchaseDetail", "TransactionID:Int32,LineNumber:Int32,DocumentNumber,ItemNumber,ItemDescription,Description," &
                       "Quantity:Decimal,ReceivedQuantity:Decimal,UnitPrice:Decimal,ItemPrice:Decimal,Cost:Decimal,LineTotal:Decimal," &
                       "TaxAmount:Decimal,TaxCode,AccountNumber,CostAccountNumber,InventoryAccountNumber,JobNumber,LocationID,GLTypeID," &
                       "IsValid:Boolean,ErrorMessage", Function(b) New PurchaseDetailRow(b))
        End Sub
    End Class

    Public Class PurchaseDetailRow
        Inherits PSAItemDetailRow
        ''' <summary>
        ''' Friend, so rows come only from the table's factory, through NewRow.
        ''' </summary>
        Friend Sub New(b As DataRowBuilder)
            MyBase.New(b)
        End Sub
    End Class

    Public Class VendorDataTable
        Inherits PSATable(Of VendorRow)
        Public Sub New()
            ' Shares PSAVendorRow.Schema with PSAExpense's Vendor table, so the two keep the same
            ' columns.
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
