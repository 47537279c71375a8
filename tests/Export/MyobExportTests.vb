Imports System.Net
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text.Json.Nodes
Imports System.Xml
Imports Cyvorix.Framework.LicenseValidator
Imports VelriRen.MyobLiveIntegration.BLL
Imports Configuration = VelriRen.MyobLiveIntegration.BLL.Configuration
Imports VelriRen.MyobLiveIntegration.CW
Imports VelriRen.MyobLiveIntegration.MYOBLive
Imports VelriRenPsa

Namespace Export

    ' ExportToMyob as the host runs it: a profile, the shipped mapping, a batch from the PSA stand-in
    ' and a MYOB library. The licence is always refused, so the export must stop before MYOB; what it
    ' does behind the licence is run step by step.
    <Collection("Environment")>
    Public Class MyobExportTests
        Implements IDisposable

        Private ReadOnly _server As New PsaServer()
        Private ReadOnly _library As New MyobTestLibrary()
        Private ReadOnly _previous As Configuration = Helper.Configuration
        Private ReadOnly _configuration As Configuration
        Private ReadOnly _progress As New List(Of String)

        Public Sub New()
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            _server.Start(port, DataFile())
            _configuration = New Configuration With {.VelriRenSite = "http://127.0.0.1:" & port, .VelriRenCompanyID = "acme",
                .VelriRenUserName = "ann", .VelriRenPassword = "pw1", .Scheme = "http", .LibraryServer = "localhost", .LibraryServerPort = "8080",
                .MyobLiveUsername = "Administrator", .AccountRightLiveCompanyFileId = _library.FileId.ToString(),
                .SelectedCompanyID = _library.FileId.ToString(), .IsAddMYOBCustomerCards = True, .IsAddMYOBSupplierCards = True, .IsAddMYOBItemCard = True}
            Helper.Configuration = _configuration
            Dim mapping As New XmlDocument()
            mapping.Load(IO.Path.Combine(AppContext.BaseDirectory, "CWMappingCW.xml"))
            Helper.SetMyobMapping(mapping)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Helper.Configuration = _previous
            _server.Stop()
            _library.Dispose()
        End Sub

        Private Shared Function DataFile(<CallerFilePath> Optional source As String = "") As String
            Return IO.Path.Combine(IO.Path.GetDirectoryName(source), "..", "PSA", "PsaData.json")
        End Function

        Private Function LibraryFiles() As String()
            Return IO.Directory.GetFiles(_library.Folder, "*", IO.SearchOption.AllDirectories).Order().
                Select(Function(f) f & "=" & IO.File.ReadAllText(f)).ToArray()
        End Function

        Private Sub Export(batch As Batch, exclusions As ExportExclusions, Optional password As String = "secret")
            _configuration.MyobLivePassword = password
            Dim companyFile = Helper.RetrieveCompanyFile(_configuration)
            Dim export As New MyobExport(_configuration)
            AddHandler export.ProgressUpdated, Sub(sender, e) _progress.Add(e.Value & ":" & e.Message)
            export.ExportToMyob(batch, exclusions, Enums.InvoiceExportOptions.ItemSales, Enums.ExpenseExportOptions.ServicePurchases,
                                Enums.PurchaseExportOptions.ItemPurchases, companyFile, Helper.RetrieveLibraryFile(_configuration, companyFile), _configuration)
        End Sub

        <Fact>
        Public Sub LicenceRefusesTheExportBeforeAnythingReachesMyob()
            Dim batch = New WebRequestEngine(Helper.GetWebRequestSettingsFromConfiguration(_configuration)).GetCreateBatch(#3/31/2024#, "Other", "B1", True, True, True, "").Batch
            Assert.Equal(4, batch.InvoiceDataset.Transaction.Count + batch.ExpenseDataset.ExpenseTransaction.Count + batch.InventoryDataset.PurchaseTransaction.Count)
            Dim before = LibraryFiles()

            ' The licence is checked and refused: progress is reset and nothing is queued.
            Dim refused = Assert.Throws(Of LicenseException)(Sub() Export(batch, New ExportExclusions))
            Assert.Null(refused.InnerException)
            Assert.Equal({"0:"}, _progress)

            ' MYOB refuses the sign-in, so the licence cannot be checked: the same reset, the cause kept.
            Dim unchecked = Assert.Throws(Of LicenseException)(Sub() Export(batch, New ExportExclusions, "wrong"))
            Assert.IsType(Of MYOB.AccountRight.SDK.ApiCommunicationException)(unchecked.InnerException)
            Assert.Equal({"0:", "0:"}, _progress)

            Assert.Equal(before, LibraryFiles())
        End Sub

        ' Calls a private member of the export by name.
        Private Shared Function CallPrivate(export As MyobExport, name As String, ParamArray args As Object()) As Object
            Return GetType(MyobExport).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(export, args)
        End Function

        ' The steps ExportToMyob runs once the licence is valid, in its order and with its arguments (the
        ' members are private), into a fresh library: the export's records as "key" or "key: error", and
        ' what landed as "resource number-or-id (lines)".
        Private Function ExportBehindLicence(batch As Batch, exclusions As ExportExclusions, invoiceOption As Enums.InvoiceExportOptions,
                                             purchaseOption As Enums.PurchaseExportOptions, Optional customers As String = Nothing) As (Records As String(), Landed As String())
            Using library As New MyobTestLibrary()
                If customers IsNot Nothing Then library.Write("Contact.Customer", customers)
                Dim repository = library.Repository()
                Dim export As New MyobExport(_configuration)
                Dim queue As New MyobExportQueue
                CallPrivate(export, "PrepareInventory", batch, exclusions, purchaseOption, CallPrivate(export, "GetMyobPurchaseStatus"), queue, repository)
                CallPrivate(export, "PrepareExpenses", batch, exclusions, Enums.ExpenseExportOptions.ServicePurchases, CallPrivate(export, "GetMyobExpenseStatus"), queue, repository)
                CallPrivate(export, "PrepareInvoices", batch, exclusions, invoiceOption, CallPrivate(export, "GetMyobSaleStatus"), queue, repository)
                Dim result As ExportResult = repository.ExportQueue(queue)

                Dim landed = IO.Directory.GetFiles(IO.Path.Combine(library.Folder, library.FileId.ToString()), "*.*.json").Order().SelectMany(
                    Function(f) JsonNode.Parse(IO.File.ReadAllText(f)).AsArray().Select(Function(r) String.Format("{0} {1}{2}", IO.Path.GetFileNameWithoutExtension(f),
                        If(r("Number"), r("DisplayID")), If(r("Lines") Is Nothing, "", " (" & r("Lines").AsArray().Count & ")"))))
                Return (result.Records.Select(Function(r) r.Item.Key & If(r.Success, "", ": " & r.ErrorMessage)).ToArray(), landed.ToArray())
            End Using
        End Function

        <Fact>
        Public Sub BehindTheLicenceTheBatchIsQueuedAndExportedAsTheProfileSays()
            Dim batch = New WebRequestEngine(Helper.GetWebRequestSettingsFromConfiguration(_configuration)).GetCreateBatch(#3/31/2024#, "Other", "B1", True, True, True, "").Batch

            ' Invoices, expenses as bills, purchases as orders; every card and item may be added. An
            ' invalid invoice (as validation marks it) is left out with its customer.
            _configuration.ExportSalesAS = "I" : _configuration.ExportServicePurchaseExpensesAs = "B" : _configuration.ExportPurchasesAS = "O"
            batch.InvoiceDataset.Transaction(1).IsValid = False
            Dim first = ExportBehindLicence(batch, New ExportExclusions, Enums.InvoiceExportOptions.ItemSales, Enums.PurchaseExportOptions.ItemPurchases)
            Assert.Equal({"OFFICESUPPLIES01", "LAPTOP", "PO-200001", "E7", "EXP-1", "BLUESKYHOLDINGS01", "CONS", "LIC", "INV-10001"}, first.Records)
            Assert.Equal({"Contact.Customer BLUESKYHOLDINGS01", "Contact.Supplier OFFICESUPPLIES01", "Contact.Supplier E7", "Inventory.Item LAPTOP",
                          "Inventory.Item CONS", "Inventory.Item LIC", "Purchase.Bill.Service EXP-1 (1)", "Purchase.Order.Item PO-200001 (1)",
                          "Sale.Invoice.Item INV-10001 (3)"}, first.Landed)

            ' Sales as orders, expenses as orders (MYOB has no purchase quote), purchases as bills; items
            ' may not be added, so none is queued; an excluded invoice is left out.
            batch.InvoiceDataset.Transaction(1).IsValid = True
            _configuration.ExportSalesAS = "O" : _configuration.ExportServicePurchaseExpensesAs = "Q" : _configuration.ExportPurchasesAS = "B"
            _configuration.IsAddMYOBItemCard = False
            Dim exclusions As New ExportExclusions
            exclusions.InvoiceNumbers.Add("INV-10002")
            Dim second = ExportBehindLicence(batch, exclusions, Enums.InvoiceExportOptions.ItemSales, Enums.PurchaseExportOptions.ItemPurchases)
            Assert.Equal({"OFFICESUPPLIES01", "PO-200001", "E7", "EXP-1", "BLUESKYHOLDINGS01", "INV-10001"}, second.Records)
            Assert.Equal({"Contact.Customer BLUESKYHOLDINGS01", "Contact.Supplier OFFICESUPPLIES01", "Contact.Supplier E7", "Purchase.Bill.Item PO-200001 (1)",
                          "Purchase.Order.Service EXP-1 (1)", "Sale.Order.Item INV-10001 (3)"}, second.Landed)

            ' Service sales as quotes, service purchases as bills, no expense status; supplier cards may
            ' not be added, and a customer MYOB has is not updated.
            _configuration.ExportSalesAS = "Q" : _configuration.ExportServicePurchaseExpensesAs = "" : _configuration.ExportPurchasesAS = "B"
            _configuration.IsAddMYOBSupplierCards = False
            Dim third = ExportBehindLicence(batch, New ExportExclusions, Enums.InvoiceExportOptions.ServiceSales, Enums.PurchaseExportOptions.ServicePurchases,
                                            "[{'DisplayID':'BLUESKYHOLDINGS01','CompanyName':'Blue Sky'}]")
            Assert.Equal({"PO-200001", "INV-10001", "C2", "INV-10002"}, third.Records)
            Assert.Equal({"Contact.Customer BLUESKYHOLDINGS01", "Contact.Customer C2", "Purchase.Bill.Service PO-200001 (1)",
                          "Sale.Quote.Service INV-10001 (3)", "Sale.Quote.Service INV-10002 (1)"}, third.Landed)
        End Sub

        <Fact>
        Public Sub DocumentsWithoutTermsConvertWithEmptyTerms()
            ' Payment terms in use, no term list: an invoice or bill with no terms still converts.
            _configuration.IsUsePaymentTerm = True
            Dim export As New MyobExport(_configuration)
            Assert.Equal(0, CallPrivate(export, "ConvertInvoiceToOrder", New MYOB.AccountRight.SDK.Contracts.Version2.Sale.ServiceInvoice With {.Lines = {}}).Terms.BalanceDueDate)
            Assert.Equal(0, CallPrivate(export, "ConvertInvoiceToQuote", New MYOB.AccountRight.SDK.Contracts.Version2.Sale.ItemInvoice With {.Lines = {}}).Terms.BalanceDueDate)
            Assert.Equal(0, CallPrivate(export, "ConvertBillToOrder", New MYOB.AccountRight.SDK.Contracts.Version2.Purchase.ServiceBill With {.Lines = {}}).Terms.BalanceDueDate)
        End Sub

        <Fact>
        Public Sub BatchAndExclusionsAreRequired()
            Assert.Equal("oBatch", Assert.Throws(Of ArgumentNullException)(Sub() Export(Nothing, New ExportExclusions)).ParamName)
            Assert.Equal("oExclusions", Assert.Throws(Of ArgumentNullException)(Sub() Export(New Batch, Nothing)).ParamName)
            Assert.Empty(_progress)
        End Sub
    End Class
End Namespace
