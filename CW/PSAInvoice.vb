''' <summary>
''' Typed DataSet of the PSA's unposted invoices: Transaction (one row per invoice), its lines in
''' TransactionDetail (relation "Transaction_TransactionDetail" on TransactionID) and the invoices'
''' customers. CustomerID is the MYOB customer card id.
''' </summary>
Public Class PSAInvoice
    Inherits DataSet

    Public ReadOnly Property Transaction As New TransactionDataTable
    Public ReadOnly Property TransactionDetail As New TransactionDetailDataTable
    ''' <summary>
    ''' Customer has no relation to Transaction, so no constraint ties an invoice's CustomerID to a
    ''' Customer row; the two are checked separately with CheckCard.
    ''' </summary>
    Public ReadOnly Property Customer As New CustomerDataTable

    Public Sub New()
        DataSetName = "PSAInvoice"
        Tables.AddRange({Transaction, TransactionDetail, Customer})
        ' Tables go in before the relation, which needs both in this DataSet; the relation then
        ' requires unique TransactionIDs among invoices and a matching invoice for each line, and
        ' it is the one RowName follows to name a line by its invoice's CompanyName.
        Relations.Add("Transaction_TransactionDetail", Transaction.Columns("TransactionID"), TransactionDetail.Columns("TransactionID"))
    End Sub

    Public Class TransactionDataTable
        Inherits PSATable(Of TransactionRow)
        Public Sub New()
            ' Of these columns only DocumentNumber, CustomerID, CompanyName and JobNumber get
            ' typed properties; the rest are read by name. Numbers start at 0, IsValid at True,
            ' and the dates at DBNull.
            MyBase.New("Transaction", "TransactionID:Int32,DocumentNumber,CustomerID,CompanyName,DocumentDate:DateTime,DueDate:DateTime," &
                       "TermsDays:Int32,PaymentTerm,CustomerPO,Description,JobNumber,Freight:Decimal,FreightTaxCode,SubTotal:Decimal," &
                       "TaxAmount:Decimal,TotalAmount:Decimal,IsTaxInclusive:Boolean,IsValid:Boolean,ErrorMessage", Function(b) New TransactionRow(b))
        End Sub
    End Class

    Public Class TransactionRow
        Inherits PSARow
        Friend Sub New(b As DataRowBuilder)
            MyBase.New(b)
        End Sub
        Public Property DocumentNumber As String
            Get
                Return Value(Of String)("DocumentNumber")
            End Get
            Set(v As String)
                Me("DocumentNumber") = v
            End Set
        End Property
        Public Property CustomerID As String
            Get
                ' Empty gives V109 in CheckCard; otherwise it is looked up with ExistsCustomer
                ' unless customer cards may be added.
                Return Value(Of String)("CustomerID")
            End Get
            Set(v As String)
                Me("CustomerID") = v
            End Set
        End Property
        Public Property CompanyName As String
            Get
                ' The name RowName puts in the error entries of this invoice and of each of its
                ' lines.
                Return Value(Of String)("CompanyName")
            End Get
            Set(v As String)
                Me("CompanyName") = v
            End Set
        End Property
        Public Property JobNumber As String
            Get
                Return Value(Of String)("JobNumber")
            End Get
            Set(v As String)
                Me("JobNumber") = v
            End Set
        End Property
    End Class

    Public Class TransactionDetailDataTable
        Inherits PSATable(Of TransactionDetailRow)
        Public Sub New()
            ' The same line columns as PSAInventory's PurchaseDetail without ReceivedQuantity,
            ' enough for every PSAItemDetailRow getter.
            MyBase.New("TransactionDetail", "TransactionID:Int32,LineNumber:Int32,DocumentNumber,ItemNumber,ItemDescription,Description," &
                       "Quantity:Decimal,UnitPrice:Decimal,ItemPrice:Decimal,Cost:Decimal,LineTotal:Decimal,TaxAmount:Decimal,TaxCode," &
                       "AccountNumber,CostAccountNumber,InventoryAccountNumber,JobNumber,LocationID,GLTypeID,IsValid:Boolean,ErrorMessage",
                       Function(b) New TransactionDetailRow(b))
        End Sub
    End Class

    Public Class TransactionDetailRow
        Inherits PSAItemDetailRow
        Friend Sub New(b As DataRowBuilder)
            MyBase.New(b)
        End Sub
    End Class

    Public Class CustomerDataTable
        Inherits PSATable(Of CustomerRow)
        Public Sub New()
            ' CustomerID is the key shared with Transaction.CustomerID; TermsDays starts at 0.
            MyBase.New("Customer", "CustomerID,CompanyName,FirstName,LastName,Address1,Address2,City,State,PostCode,Country,Phone,Email," &
                       "TermsDays:Int32,IsValid:Boolean,ErrorMessage", Function(b) New CustomerRow(b))
        End Sub
    End Class

    Public Class CustomerRow
        Inherits PSARow
        Friend Sub New(b As DataRowBuilder)
            MyBase.New(b)
        End Sub
        Public Property CustomerID As String
            Get
                Return Value(Of String)("CustomerID")
            End Get
            Set(v As String)
                Me("CustomerID") = v
            End Set
        End Property
        Public Property CompanyName As String
            Get
                Return Value(Of String)("CompanyName")
            End Get
            Set(v As String)
                Me("CompanyName") = v
            End Set
        End Property
    End Class
End Class
