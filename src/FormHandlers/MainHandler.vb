' Pulls a batch of unposted invoices, expenses and inventory purchases from the web service and
' checks each document against an MYOB company file before export. RetrieveDataFromCW loads the
' named configuration once, builds the batch through FetchUnpostedDocuments, then passes it to
' ValidateDataAgainstMYOB. Validation opens a cloud or local MYOB connection and wraps the
' repository in the nested MyobRepository adapter that the validators query. Failures are marked
' on the dataset rows themselves and also split by BuildErrors into ErrorHandler entries on
' ImportExceptions. Nothing here clears that list, so entries from several runs on one instance
' accumulate.
Imports System.ComponentModel
Imports VelriRen.MyobLiveIntegration.CW
Imports VelriRen.MyobLiveIntegration.MYOBLive
Imports VelriRen.MyobLiveIntegration.MYOBLive.Helpers
Imports VelriRen.MyobLiveIntegration.MYOBLive.Entities
Imports MYOB.AccountRight.SDK.Contracts.Version2.Sale

Namespace FormHandlers
Public Class MainHandler
    ''' <summary>
    ''' Backing list for ImportExceptions; BindingList raises ListChanged on each Add, so a control
    ''' bound to it shows new validation errors as BuildErrors adds them.
    ''' </summary>
    Private _ImportExceptions As New BindingList(Of ErrorHandler)
    ''' <summary>
    ''' Replacing the list through the setter redirects all later BuildErrors output to the new
    ''' list; entries already added stay in the old one.
    ''' </summary>
    Public Property ImportExceptions() As BindingList(Of ErrorHandler)
        Get
            Return _ImportExceptions
        End Get
        Set(ByVal value As BindingList(Of ErrorHandler))
            _ImportExceptions = value
        End Set
    End Property

    ''' <summary>
    ''' Fetch must run before validation because validation walks the batch's datasets in place. The
    ''' three export option values are used only during validation, and the logger passed here gets
    ''' progress messages and is handed to the MYOB repository, while the fetch step uses its own
    ''' named loggers. The returned batch carries the IsValid and ErrorMessage results on its rows.
    ''' </summary>
    Public Function RetrieveDataFromCW(ByVal ThruDate As Date, _
                                  ByVal IncludeInvoices As Boolean, _
                                  ByVal IncludeExpenses As Boolean, _
                                  ByVal IncludeInventory As Boolean, _
                                  ByVal InvoiceExportOptions As Enums.InvoiceExportOptions, _
                                  ByVal ExpenseExportOptions As Enums.ExpenseExportOptions, _
                                  ByVal PurchaseExportOptions As Enums.PurchaseExportOptions, _
                                  ByVal LogPath As String, _
                                  ByVal logger As log4net.ILog, _
                                  Optional ByVal configname As String = "Default") As VelriRen.MyobLiveIntegration.CW.Batch
        ' One configuration object feeds both the fetch and the validation steps, so both see the
        ' same settings for the whole run.
        Dim oConfiguration = Helper.LoadConfiguration(configname, "")
        logger.InfoFormat("Fetching unposted documents from Velriren...")
        Dim batch = FetchUnpostedDocuments(ThruDate, IncludeInvoices, IncludeExpenses, IncludeInventory, oConfiguration, LogPath)
        logger.InfoFormat("Done fetching unposted documents from Velriren.")
        logger.InfoFormat("Starting validation of data against MYOB...")
        ValidateDataAgainstMYOB(batch, InvoiceExportOptions, ExpenseExportOptions, PurchaseExportOptions, oConfiguration, logger)
        logger.InfoFormat("Done validating data against MYOB.")
        RetrieveDataFromCW = batch
    End Function

    ''' <summary>
    ''' Copies the relevant configuration settings onto a new WebRequestEngine and asks it to create
    ''' the batch; the engine's own properties are the only channel for these settings, so they must
    ''' all be set before GetCreateBatch is called.
    ''' </summary>
    Private Function FetchUnpostedDocuments(ByVal ThruDate As Date, _
                                         ByVal IncludeInvoices As Boolean, _
                                         ByVal IncludeExpenses As Boolean, _
                                         ByVal IncludeInventory As Boolean, _
                                         ByVal oConfiguration As Configuration, _
                                         ByVal LogPath As String) As Batch
        Dim batch As Batch = Nothing
        Dim WebRequestEngine = New WebRequestEngine(Helper.GetWebRequestSettingsFromConfiguration(oConfiguration))
        WebRequestEngine.JobNumberFormat = oConfiguration.JobNumberFormat
        WebRequestEngine.ProjectNameDelimiter = oConfiguration.ProjectNameDelimiter
        WebRequestEngine.ItemID = oConfiguration.ItemID
        WebRequestEngine.IsTaxIncluded = oConfiguration.IsTaxIncluded
        WebRequestEngine.IsTaxIncludedPurchase = oConfiguration.IsTaxIncludedPurchase
        WebRequestEngine.GSTTaxRate = System.Convert.ToDecimal(oConfiguration.GSTTaxRate)
        WebRequestEngine.IsUseLocation = oConfiguration.IsUseLocation
        WebRequestEngine.SaleLocationID = oConfiguration.SaleLocationID
        WebRequestEngine.PurchaseLocationID = oConfiguration.PurchaseLocationID
        WebRequestEngine.SupplierCardPrefix = oConfiguration.SupplierCardPrefix
        WebRequestEngine.IsTruncateCardId = oConfiguration.IsTruncateCardId
        WebRequestEngine.IsTruncateInvoiceNumber = oConfiguration.TruncateInvoiceNumber
        WebRequestEngine.IsTruncatePurchaseNumber = oConfiguration.TruncatePurchaseNumber
        WebRequestEngine.IsTruncateDocumentLineDescription = oConfiguration.TruncateItemDescription
        WebRequestEngine.IsUsePaymentTerm = oConfiguration.IsUsePaymentTerm
        WebRequestEngine.InvoiceSummaryOnly = oConfiguration.InvoiceSummaryOnly

        WebRequestEngine.LoadFromPath = LogPath
        ' Payment term mappings are supplied only when invoices are requested and the
        ' configuration uses payment terms; in every other case the engine is given Nothing
        ' explicitly.
        If IncludeInvoices AndAlso oConfiguration.IsUsePaymentTerm Then
            WebRequestEngine.PaymentTermMappingLists = oConfiguration.PaymentTermLists
        Else
            WebRequestEngine.PaymentTermMappingLists = Nothing
        End If

        WebRequestEngine.LoggerCore = log4net.LogManager.GetLogger("VelriRen.MyobIntegration.Core")
        WebRequestEngine.LoggerWriteXMLData = log4net.LogManager.GetLogger("VelriRen.MyobIntegration.WriteXMLData")

        WebRequestEngine.LoggerCore.Info("Retrieve Data starts.")
        WebRequestEngine.LoggerCore.Info("GetCreateBatch starts.")
        ' The batch ID is stored in a shared constant that GetCreateBatch also receives. The "HH"
        ' format is a 24-hour clock, so runs twelve hours apart get different ids.
        Constants.VelriRenWebRequestParameter.GLBatchID = Date.Now().ToString("yyyyMMddHHmmss")
        ' The batch id generated just above is passed in, so the created batch is tied to the same
        ' id held in the shared constant.
        Dim oBatchWebRequestResult = WebRequestEngine.GetCreateBatch(ThruDate, "Other", Constants.VelriRenWebRequestParameter.GLBatchID, IncludeInvoices, IncludeExpenses, IncludeInventory, "")
        batch = oBatchWebRequestResult.Batch
        WebRequestEngine.LoggerCore.Info("GetCreateBatch Finish.")

        Return batch

    End Function
    ''' <summary>
    ''' Splits a combined message into entries on "~~" and each entry into parts on "::". For
    ''' example "E1::Acme::Missing item~~E2::Acme::Bad account" adds two entries for ID, with code,
    ''' company and text taken from parts 0, 1 and 2. Entries with fewer than three parts are
    ''' dropped without notice, and parts after the third are ignored; because empty parts are
    ''' removed, "E1::::text" yields only two parts and is dropped.
    ''' </summary>
    Private Sub BuildErrors(ByVal ID As String, ByVal ErrorMessage As String)
        Dim sEntries As String()
        Dim sParts As String()
        sEntries = ErrorMessage.Split(New String() {"~~"}, StringSplitOptions.RemoveEmptyEntries)
        For Each sEntry As String In sEntries
            sParts = sEntry.Split(New String() {"::"}, StringSplitOptions.RemoveEmptyEntries)
            If sParts.Length > 2 Then
                _ImportExceptions.Add(New ErrorHandler(ID, sParts(0), sParts(1), sParts(2), "Validation", Nothing))
            End If
        Next
    End Sub
    Private Sub ValidateDataAgainstMYOB(ByVal oBatch As Batch, _
                                        ByVal InvoiceExportOptions As Enums.InvoiceExportOptions, _
                                        ByVal ExpenseExportOptions As Enums.ExpenseExportOptions, _
                                        ByVal PurchaseExportOptions As Enums.PurchaseExportOptions, _
                                        ByVal oConfiguration As Configuration, ByVal logger As log4net.ILog)

        ' The company file settings decide below whether the connection goes to the cloud, and the
        ' library file is needed to build the connection properties in either case.
        Dim oMyobCompanyFile As MyobCompanyFile = Helper.RetrieveCompanyFile(oConfiguration)
        Dim oMyobLibraryFile As MYOB.AccountRight.SDK.Contracts.CompanyFile = Helper.RetrieveLibraryFile(oConfiguration, oMyobCompanyFile)

        ' create myob connection properties
        Dim myobService = New MyobNetConnectionService()
        Dim connProps As MyobNetConnectionProperties

        ' For cloud files the token data is refreshed first and the OAuth key service is built
        ' from the updated file, so the connection uses current tokens; local files connect with
        ' no key service.
        If oMyobCompanyFile.UsingCloud Then
            Dim liveLoader = New MyobNetLibraryLoader()
            oMyobCompanyFile.CloudTokenData = liveLoader.RefreshCloudTokenData(oMyobCompanyFile.CloudTokenData)
            oMyobCompanyFile.OAuthKeyService = New VelriRen.MyobLiveIntegration.MYOBLive.Helpers.OAuthKeyService(oMyobCompanyFile)
            connProps = myobService.GetConnectionProperties(oMyobCompanyFile, oMyobLibraryFile, oMyobCompanyFile.OAuthKeyService)
        Else
            connProps = myobService.GetConnectionProperties(oMyobCompanyFile, oMyobLibraryFile, Nothing)
        End If

        Dim myobRepository As MyobNetRepository = New MyobNetRepository(connProps)
        myobRepository.Logger = logger

        Dim oInvoice As PSAInvoice = oBatch.InvoiceDataset
        Dim oInvoiceValidator As PSAInvoiceValidator = New PSAInvoiceValidator()

        Dim salesInvoiceList As List(Of Invoice) = Nothing
        ' With invoice lookup on, the MYOB sales invoices matching the batch's distinct document
        ' numbers are loaded once, so the per-header duplicate check below is done in memory.
        ' Without the flag the list stays Nothing, and the only reader of it is guarded by the
        ' same flag.
        If oConfiguration.InvoiceLookup Then
            ' Loading all of Business data into the repository before the premapping logic starts to run
            Dim invoiceNumberListInCW As List(Of String) = oInvoice.Transaction.Select(Function(i) i.DocumentNumber).ToList
            salesInvoiceList = myobRepository.LoadMYOBSalesInvoice(invoiceNumberListInCW.Distinct.ToList)
        End If

        ' Validators depend on the CW.IRepository interface, so the MYOB repository is wrapped in
        ' the adapter before any validation runs.
        Dim CWMyobRepository As MyobRepository = New MyobRepository(myobRepository)

        ' Each invoice header is checked after its detail rows; each failing detail's message is
        ' kept for the header and reported under the header's document number.
        For Each oHead As PSAInvoice.TransactionRow In oInvoice.Transaction.Rows
            Dim sbHead As New System.Text.StringBuilder
            For Each odetail As PSAInvoice.TransactionDetailRow In oHead.GetChildRows("Transaction_TransactionDetail")
                ' A fresh empty list is passed for every detail row, so nothing collected in that
                ' argument carries over between rows.
                oInvoiceValidator.TransactionDetailValidation(odetail, CWMyobRepository, InvoiceExportOptions, oConfiguration.IsAddMYOBItemCard, oConfiguration.IsUseLocation, New List(Of String))
                If Not odetail.IsValid Then
                    sbHead.Append(odetail.ErrorMessage)
                    Me.BuildErrors(oHead.DocumentNumber, odetail.ErrorMessage)
                End If
            Next odetail
            oInvoiceValidator.TransactionValidation(oHead, CWMyobRepository, oConfiguration.IsAddMYOBCustomerCards)
            Dim sbTransactionHeader As New System.Text.StringBuilder()

            ' Adding sales invoice number validation in case of Invoice Lookup preselected
            If oConfiguration.InvoiceLookup Then
                Dim headerinvoicenumber As String = oHead.DocumentNumber
                ' Invoice numbers are matched both as written and left-padded with zeros to eight
                ' characters, e.g. "1234" also matches "00001234"; a number already eight or more
                ' characters long is unchanged by PadLeft.
                Dim invoicenumber As String = headerinvoicenumber.PadLeft(8, "0"c)

                Dim matchedInvoice As Invoice = salesInvoiceList.Where(Function(x) x.Number = headerinvoicenumber Or x.Number = invoicenumber).FirstOrDefault

                If (matchedInvoice IsNot Nothing) Then
                    oHead.IsValid = False
                    ' The text follows the code::company::message shape so BuildErrors can split
                    ' it into an entry; it is appended so earlier header errors are kept.
                    oHead.ErrorMessage &= Environment.NewLine & String.Format("ERRT020::{0}::Invoice Number '{1}' already exists in MYOB.", oHead.CompanyName, oHead.DocumentNumber)
                End If
            End If

            ' Header errors are reported here, before the merge below, so detail entries already
            ' reported are not added a second time.
            If Not oHead.IsValid Then
                Me.BuildErrors(oHead.DocumentNumber, oHead.ErrorMessage)
                sbTransactionHeader.Append(oHead.ErrorMessage)
            End If
            ' Header text comes first, then all detail text; a header whose own checks passed is
            ' still marked invalid when any detail failed.
            If sbHead.Length > 0 Or sbTransactionHeader.Length > 0 Then
                oHead.ErrorMessage = sbTransactionHeader.ToString & sbHead.ToString
                oHead.IsValid = False
            End If
            ' The customer loop sits inside the header loop, so every customer row is validated
            ' once per invoice header, and not at all when the batch has no invoice headers.
            For Each oCustomer As PSAInvoice.CustomerRow In oInvoice.Customer.Rows
                oInvoiceValidator.CustomerValidation(oCustomer, CWMyobRepository, oConfiguration.IsAddMYOBCustomerCards)
            Next oCustomer
        Next oHead

        Dim oExpense As PSAExpense = oBatch.ExpenseDataset
        Dim oExpenseValidator As PSAExpenseValidator = New PSAExpenseValidator()
        ' Expenses follow the invoice pattern, except that detail errors are reported under the
        ' detail row's own document number rather than the header's.
        For Each oExpenseHead As PSAExpense.ExpenseTransactionRow In oExpense.ExpenseTransaction.Rows
            Dim sbHead As New System.Text.StringBuilder
            For Each oExpenseDetail As PSAExpense.ExpenseDetailRow In oExpenseHead.GetChildRows("ExpenseTransaction_ExpenseDetail")
                oExpenseValidator.TransactionDetailValidation(oExpenseDetail, CWMyobRepository)
                If Not oExpenseDetail.IsValid Then
                    sbHead.Append(oExpenseDetail.ErrorMessage)
                    Me.BuildErrors(oExpenseDetail.DocumentNumber, oExpenseDetail.ErrorMessage)
                End If
            Next oExpenseDetail
            oExpenseValidator.TransactionValidation(oExpenseHead, CWMyobRepository, oConfiguration.IsAddMYOBSupplierCards)
            Dim sbTransactionHeader As New System.Text.StringBuilder()
            If Not oExpenseHead.IsValid Then
                sbTransactionHeader.Append(oExpenseHead.ErrorMessage)
                Me.BuildErrors(oExpenseHead.DocumentNumber, oExpenseHead.ErrorMessage)
            End If
            If sbHead.Length > 0 Or sbTransactionHeader.Length > 0 Then
                oExpenseHead.ErrorMessage = sbTransactionHeader.ToString & sbHead.ToString
                oExpenseHead.IsValid = False
            End If
            ' As with customers, every vendor row is validated once per expense header and skipped
            ' when there are no expense headers.
            For Each oVendor As PSAExpense.VendorRow In oExpense.Vendor.Rows
                oExpenseValidator.VendorValidation(oVendor, CWMyobRepository, oConfiguration.SupplierCardPrefix, oConfiguration.IsAddMYOBSupplierCards)
            Next oVendor

        Next oExpenseHead

        Dim oInventory As PSAInventory = oBatch.InventoryDataset
        Dim oInventoryValidator As PSAInventoryValidator = New PSAInventoryValidator()
        ' Purchase detail lines with GLTypeID "PF" skip detail validation and set isFreightOnly.
        ' The header check is skipped when there are no details, or when the single detail is a
        ' "PF" line: [PF] is skipped, while [PF, X] with a count of two and [X] are both
        ' validated.
        For Each oHead As PSAInventory.PurchaseTransactionRow In oInventory.PurchaseTransaction.Rows
            Dim sbHead As New System.Text.StringBuilder
            Dim detailCount As Integer = 0
            Dim isFreightOnly As Boolean = False
            For Each oDetail As PSAInventory.PurchaseDetailRow In oHead.GetChildRows("PurchaseTransaction_PurchaseDetail")
                detailCount += 1
                If oDetail.GLTypeID <> "PF" Then
                    oInventoryValidator.TransactionDetailValidation(oDetail, CWMyobRepository, PurchaseExportOptions, oConfiguration.IsAddMYOBItemCard)
                    If Not oDetail.IsValid Then
                        sbHead.Append(oDetail.ErrorMessage)
                        BuildErrors(oDetail.DocumentNumber, oDetail.ErrorMessage)
                    End If
                Else
                    isFreightOnly = True
                End If
            Next oDetail

            If detailCount > 0 Then
                If Not (detailCount = 1 AndAlso isFreightOnly) Then
                    oInventoryValidator.TransactionValidation(oHead, CWMyobRepository, oConfiguration.IsAddMYOBSupplierCards)
                End If
            End If

            ' Same merge as for invoices: the header's own errors are reported before its message
            ' is rebuilt from header text followed by detail text.
            Dim sbTransactionHeader As New System.Text.StringBuilder()
            If Not oHead.IsValid Then
                sbTransactionHeader.Append(oHead.ErrorMessage)
                BuildErrors(oHead.DocumentNumber, oHead.ErrorMessage)
            End If
            If sbHead.Length > 0 Or sbTransactionHeader.Length > 0 Then
                oHead.ErrorMessage = sbTransactionHeader.ToString & sbHead.ToString
                oHead.IsValid = False
            End If
            ' Vendor rows are validated once per purchase header, like the expense vendors.
            For Each oVendor As PSAInventory.VendorRow In oInventory.Vendor.Rows
                oInventoryValidator.VendorValidation(oVendor, CWMyobRepository, oConfiguration.SupplierCardPrefix, oConfiguration.IsAddMYOBSupplierCards)
            Next oVendor
        Next oHead
    End Sub

    ''' <summary>
    ''' Adapter exposing the MYOB repository through CW.IRepository; each member forwards one code
    ''' to the matching Exist method and returns its answer unchanged, with no caching or
    ''' translation here.
    ''' </summary>
    Private Class MyobRepository
        Implements CW.IRepository
        Private _myobRepository As MyobNetRepository = Nothing
        Public Sub New(ByVal myobRepository As MyobNetRepository)
            _myobRepository = myobRepository
        End Sub

        Public Function ExistsAccount(Code As String) As Boolean Implements IRepository.ExistsAccount
            Return _myobRepository.ExistAccount(Code)
        End Function

        Public Function ExistsCustomer(Code As String) As Boolean Implements IRepository.ExistsCustomer
            Return _myobRepository.ExistCustomer(Code)
        End Function

        Public Function ExistsEmployee(Code As String) As Boolean Implements IRepository.ExistsEmployee
            Return _myobRepository.ExistEmployee(Code)
        End Function

        Public Function ExistsItem(Code As String) As Boolean Implements IRepository.ExistsItem
            Return _myobRepository.ExistItem(Code)
        End Function

        Public Function ExistsJob(Code As String) As Boolean Implements IRepository.ExistsJob
            Return _myobRepository.ExistJob(Code)
        End Function

        Public Function ExistsSupplier(Code As String) As Boolean Implements IRepository.ExistsSupplier
            Return _myobRepository.ExistSupplier(Code)
        End Function

        ''' <summary>
        ''' The duplicate invoice check during validation does not go through this member; it uses
        ''' the sales invoices preloaded when invoice lookup is on.
        ''' </summary>
        Public Function ExistsInvoice(Code As String) As Boolean Implements IRepository.ExistsInvoice
            Return _myobRepository.ExistInvoice(Code)
        End Function

    End Class
End Class

End Namespace
