' Builds an Invoice data set of sale invoices that had payments or credit settlements in a date
' range, reading them from a MYOB AccountRight company file through a repository. RetrieveInvoices
' opens a connection, then makes one row per paid invoice from the payment lines. It then folds
' credit settlement lines into those rows, or adds new rows for invoices reached only by credits.
' Rows are keyed by SaleID, and a single rowIndex counter addresses each newly added row across
' both passes. The nested InvoiceExportItem is a plain holder that pairs one row with its export
' outcome.
Imports System.Linq

Imports VelriRen.MyobLiveIntegration.MYOBLive
Imports VelriRen.MyobLiveIntegration.MYOBLive.Entities
Imports VelriRen.MyobLiveIntegration.CW.Entities
Imports Invoice = VelriRen.MyobLiveIntegration.CW.Entities.Invoice

Imports MYOB.AccountRight.SDK
Imports MYOB.AccountRight.SDK.Contracts
Imports MYOB.AccountRight.SDK.Contracts.Version2
Imports MYOB.AccountRight.SDK.Contracts.Version2.Sale

Public Class MyobImport

    ''' <summary>
    ''' Set only by the constructor, which rejects Nothing, so it is never Nothing after
    ''' construction.
    ''' </summary>
    Private _Configuration As Configuration = Nothing

    Private _logger As log4net.ILog = Nothing
    ''' <summary>
    ''' RetrieveInvoices does not write through this property; it gets its own logger by name.
    ''' </summary>
    Public Property Logger As log4net.ILog
        Get
            Return _logger
        End Get
        Set(ByVal value As log4net.ILog)
            _logger = value
        End Set
    End Property

    ''' <summary>
    ''' Constructor requires a configuration so the class knows which database's data to retrieve.
    ''' </summary>
    ''' <param name="oConfiguration">Required: The settings of the MyobImport class, such connection information of the database and such.</param>
    ''' <remarks>No remarks.</remarks>
    Public Sub New(ByVal oConfiguration As Configuration)
        If (Microsoft.VisualBasic.IsNothing(oConfiguration)) Then
            Throw New System.ArgumentNullException("oConfiguration")
        Else
            _Configuration = oConfiguration
        End If

    End Sub

    ''' <summary>
    ''' Retrieves a datatable in the PSA InvoiceExport table schema and includes the Outstanding balance..
    ''' </summary>
    ''' <param name="DateFrom">Required: A from date used for filtering.</param>
    ''' <param name="DateTo">Required: A to date used for filtering.</param>
    ''' <returns>Invoice.</returns>
    ''' <remarks>No remarks.</remarks>
    Public Function RetrieveInvoices(ByVal DateFrom As Date, ByVal DateTo As Date, ByVal companyFile As MyobCompanyFile, ByVal selectedLibraryFile As CompanyFile) As Invoice

        ' Date is a value type, so IsNothing is False here and only the comparison with the
        ' default Date can fire; an unset date therefore raises ArgumentNullException.
        If (Microsoft.VisualBasic.IsNothing(DateFrom) OrElse DateFrom = Nothing) Then
            Throw New System.ArgumentNullException("DateFrom")
        End If

        If (Microsoft.VisualBasic.IsNothing(DateTo) OrElse DateTo = Nothing) Then
            Throw New System.ArgumentNullException("DateTo")
        End If

        Dim result As New Invoice
        Dim myobService As New MyobNetConnectionService
        Dim connectionProperties As Entities.MyobNetConnectionProperties

        ' Cloud company files pass the file's OAuth key service for authentication; local files
        ' pass Nothing.
        If (companyFile.UsingCloud) Then
            connectionProperties = myobService.GetConnectionProperties(companyFile, selectedLibraryFile, companyFile.OAuthKeyService)
        Else
            connectionProperties = myobService.GetConnectionProperties(companyFile, selectedLibraryFile, Nothing)
        End If

        Dim repository As New MyobNetRepository(connectionProperties)

        Dim log As log4net.ILog
        log = log4net.LogManager.GetLogger("VelriRen.MyobIntegration.Core")

        Dim customerPaymentLines = repository.LoadMyobCustomerPaymentLines(DateFrom, DateTo)

        log.Info("Total Payments fetched " + customerPaymentLines.Count.ToString)
        ' Keeps only lines applied to invoices and sums AmountApplied per sale UID, so each sale
        ' appears once; for example, lines of 100 and 50 for one UID give a totalpaid of 150.
        Dim grp = customerPaymentLines.Where(Function(c) c.Type = CustomerPaymentLineType.Invoice).GroupBy(Function(c) c.UID,
                                                                                       Function(UID, a) New With {UID, .totalpaid = a.Sum(Function(c) c.AmountApplied)}).
                        Select(Function(a) New With {a.UID, a.totalpaid})
        log.Info(" Grouped Payments count  " + grp.Count.ToString())
        ' Index of the next row to fill. Rows(rowIndex) addresses the row just added only while
        ' this method is the sole writer to a table that started empty.
        Dim rowIndex As Integer = 0
        ' Grouping already makes these UIDs unique; the list is cleared and reused for the credit
        ' pass below.
        Dim saleIds As List(Of Guid) = grp.Select(Function(i) i.UID).ToList()
        Dim myobInvoices As List(Of Global.MYOB.AccountRight.SDK.Contracts.Version2.Sale.Invoice) = repository.LoadMYOBSalesInvoice(saleIds.Distinct().ToList())
        log.Info("Total PayInvoices fetched " + myobInvoices.Count.ToString)

        log.Info(String.Join(",", myobInvoices.Select(Function(i) i.Number.ToString()).ToArray()))

        'AddinvoiceRows. 
        For Each oPaymentLine In grp
            ' Nothing when the repository returned no invoice for this UID, and that case is only
            ' logged.
            Dim invoice = myobInvoices.Where(Function(x) x.UID = oPaymentLine.UID).FirstOrDefault()
            ' Both ends of the range are inclusive; an invoice with no last payment date, or one
            ' outside the range, is left out even though one of its payment lines was in range.
            If (invoice?.LastPaymentDate IsNot Nothing AndAlso (invoice.LastPaymentDate >= DateFrom And invoice.LastPaymentDate <= DateTo)) Then
                ' Keeps SaleID unique in the table, which the credit pass depends on when it looks
                ' up the first row for a SaleID.
                If (Not result._Invoice.Any(Function(x) x.SaleID.Equals(oPaymentLine.UID))) Then


                    ' Adds an empty row that the following lines fill through rowIndex, so
                    ' rowIndex must advance exactly once per added row.
                    result._Invoice.Rows.Add()

                    result._Invoice.Rows(rowIndex).Item("SaleID") = invoice.UID

                    result._Invoice.Rows(rowIndex).Item("InvoiceNumber") = invoice.Number
                    result._Invoice.Rows(rowIndex).Item("Date") = invoice.Date
                    ' Net of tax: a TotalAmount of 110 with a TotalTax of 10 gives 100.
                    result._Invoice.Rows(rowIndex).Item("TotalLines") = invoice.TotalAmount - invoice.TotalTax
                    result._Invoice.Rows(rowIndex).Item("TaxExclusiveFreight") = 0
                    result._Invoice.Rows(rowIndex).Item("TaxInclusiveFreight") = invoice.Freight
                    result._Invoice.Rows(rowIndex).Item("TotalTax") = invoice.TotalTax
                    ' TotalPaid and TotalToApply both start as the summed payments; the credit
                    ' pass may raise TotalToApply and Credit but never changes TotalPaid.
                    result._Invoice.Rows(rowIndex).Item("TotalPaid") = oPaymentLine.totalpaid
                    result._Invoice.Rows(rowIndex).Item("Outstanding") = invoice.BalanceDueAmount
                    result._Invoice.Rows(rowIndex).Item("Company") = invoice.Customer.Name
                    result._Invoice.Rows(rowIndex).Item("LastPaymentDate") = invoice.LastPaymentDate
                    result._Invoice.Rows(rowIndex).Item("TotalToApply") = oPaymentLine.totalpaid
                    result._Invoice.Rows(rowIndex).Item("ErrorMessage") = String.Empty
                    result._Invoice.Rows(rowIndex).Item("IsValid") = True
                    result._Invoice.Rows(rowIndex).Item("Credit") = 0
                    rowIndex = rowIndex + 1

                Else
                    log.Info("Invoice Excluded (based on UID)- SalesID  (result._Invoice.Any(Function(x) x.SaleID.Equals(invoiceId))) = Invoice Number : " + invoice.Number)
                End If
            Else
                If (invoice Is Nothing) Then
                    log.Info(String.Format("Invoice Summary is NULL for {0}", oPaymentLine.UID.ToString))
                Else
                    log.Info(String.Format("Invoice Excluded (Lastpayment date Exclusion) : LPD({0}) : Invoice Number ({1}) ", invoice.LastPaymentDate.ToString(), invoice.Number))
                End If

            End If
        Next

        ' Settlements are filtered by the same dates, independently of which invoices the payment
        ' pass kept.
        Dim creditSettlements As List(Of CreditSettlement) = repository.LoadMYOBCreditSettlement(DateFrom, DateTo)

        log.Info("Total Credits fetched " + creditSettlements.Count.ToString)

        ' Refilled with the sale UID of every settlement line, so it can hold duplicates until
        ' Distinct below.
        saleIds.Clear()
        For Each settlement In creditSettlements
            For Each sline In settlement.Lines
                saleIds.Add(sline.Sale.UID)
            Next
        Next

        log.Info(" CdInvcIdCnt_  " + saleIds.Count.ToString)

        ' Replaces the payment-pass invoices, so only credited sales are found from here on.
        myobInvoices = repository.LoadMYOBSalesInvoice(saleIds.Distinct().ToList())
        log.Info("Total CreditInvoices fetched " + myobInvoices.Count.ToString)

        log.Info(String.Join(",", myobInvoices.Select(Function(i) i.Number.ToString()).ToArray()))

        Dim totalprev As Double = 0
        Dim creditcnt As Integer = 0
        For Each settlement In creditSettlements
            For Each sline In settlement.Lines

                totalprev = 0

                Dim saleId As Guid = sline.Sale.UID

                Dim creditInvoice = myobInvoices.Where(Function(invoice) invoice.UID.Equals(saleId)).FirstOrDefault()

                ' Settlement lines whose sale the repository did not return are skipped without
                ' logging.
                If (creditInvoice IsNot Nothing) Then
                    If (Not result._Invoice.Any(Function(x) x.SaleID.Equals(saleId))) Then

                        'RESULT
                        result._Invoice.Rows.Add()

                        result._Invoice.Rows(rowIndex).Item("SaleID") = creditInvoice.UID
                        result._Invoice.Rows(rowIndex).Item("InvoiceNumber") = creditInvoice.Number
                        result._Invoice.Rows(rowIndex).Item("Date") = creditInvoice.Date
                        result._Invoice.Rows(rowIndex).Item("TotalLines") = creditInvoice.TotalAmount - creditInvoice.TotalTax
                        result._Invoice.Rows(rowIndex).Item("TaxExclusiveFreight") = 0
                        result._Invoice.Rows(rowIndex).Item("TaxInclusiveFreight") = creditInvoice.Freight
                        result._Invoice.Rows(rowIndex).Item("TotalTax") = creditInvoice.TotalTax
                        result._Invoice.Rows(rowIndex).Item("TotalPaid") = 0
                        result._Invoice.Rows(rowIndex).Item("Outstanding") = creditInvoice.BalanceDueAmount
                        result._Invoice.Rows(rowIndex).Item("Company") = creditInvoice.Customer.Name
                        result._Invoice.Rows(rowIndex).Item("TotalToApply") = sline.AmountApplied
                        result._Invoice.Rows(rowIndex).Item("LastPaymentDate") = settlement.Date
                        result._Invoice.Rows(rowIndex).Item("ErrorMessage") = String.Empty
                        result._Invoice.Rows(rowIndex).Item("IsValid") = True
                        result._Invoice.Rows(rowIndex).Item("Credit") = sline.AmountApplied
                        rowIndex = rowIndex + 1

                    Else
                        ' Counts lines merged into an existing row, whether that row came from the
                        ' payment pass or from an earlier credit line.
                        creditcnt = creditcnt + 1

                        'Credit 
                        totalprev = (From r As Invoice.InvoiceRow In result._Invoice.Where(Function(r) r.SaleID.Equals(saleId)) Select CType(r.TotalToApply, Double)).FirstOrDefault()
                        totalprev = totalprev + sline.AmountApplied

                        Dim row As DataRow() = result._Invoice.Select(String.Format("SaleID = '{0}'", creditInvoice.UID))

                        ' Compares against the invoice's own LastPaymentDate, not the row's
                        ' current value, and keeps the later of the two dates; when the invoice
                        ' has no date, the settlement date is used.
                        If (creditInvoice.LastPaymentDate Is Nothing OrElse (settlement.Date >= creditInvoice.LastPaymentDate)) Then
                            row(0).Item("LastPaymentDate") = settlement.Date
                        Else
                            row(0).Item("LastPaymentDate") = creditInvoice.LastPaymentDate
                        End If

                        row(0).Item("Credit") = row(0).Item("Credit") + sline.AmountApplied
                        row(0).Item("TotalToApply") = totalprev
                        ' Commits every pending edit, after which each row reports RowState
                        ' Unchanged, so row states no longer separate added rows from edited ones.
                        result._Invoice.AcceptChanges()

                    End If
                End If

            Next
        Next

        log.Info(" CreditRep Count " + creditcnt.ToString())

        log.Info(" _Res Count " + result._Invoice.Count.ToString())

        Return result

    End Function
#Region "Update Invoice Export Status"
    ''' <summary>
    ''' Data item that holds invoice/row/export status and message.
    ''' </summary>
    ''' <remarks>No remarks.</remarks>
    Public Class InvoiceExportItem

        Private _InvoiceRow As Invoice.InvoiceRow
        ''' <summary>
        ''' The row to be updated with status.
        ''' </summary>
        ''' <value>Invoice.InvoiceRow.</value>
        ''' <remarks>No remarks.</remarks>
        Public Property InvoiceRow() As Invoice.InvoiceRow
            Get
                Return _InvoiceRow
            End Get
            Set(ByVal value As Invoice.InvoiceRow)
                _InvoiceRow = value
            End Set
        End Property

        ''' <summary>
        ''' False by default, so an item reads as a success until this is set.
        ''' </summary>
        Private _FailedExport As Boolean
        ''' <summary>
        ''' The result of the export process for this invoice/row.
        ''' </summary>
        ''' <value>System.Boolean.</value>
        ''' <remarks>No remarks.</remarks>
        Public Property FailedExport() As Boolean
            Get
                Return _FailedExport
            End Get
            Set(ByVal value As Boolean)
                _FailedExport = value
            End Set
        End Property

        Private _ErrorMessage As String
        ''' <summary>
        ''' The error or friendly message to display to the user.
        ''' </summary>
        ''' <value>System.String.</value>
        ''' <remarks>No remarks.</remarks>
        Public Property ErrorMessage() As String
            Get
                Return _ErrorMessage
            End Get
            Set(ByVal value As String)
                _ErrorMessage = value
            End Set
        End Property

        Private _ExportException As System.Exception
        ''' <summary>
        ''' The exception received from the export process.
        ''' </summary>
        ''' <value>System.Exception.</value>
        ''' <remarks>No remarks.</remarks>
        Public Property ExportException() As System.Exception
            Get
                Return _ExportException
            End Get
            Set(ByVal value As System.Exception)
                _ExportException = value
            End Set
        End Property

    End Class
#End Region

End Class
