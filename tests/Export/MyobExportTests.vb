Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.Xml
Imports Cyvorix.Framework.LicenseValidator
Imports VelriRen.MyobLiveIntegration.BLL
Imports Configuration = VelriRen.MyobLiveIntegration.BLL.Configuration
Imports VelriRen.MyobLiveIntegration.CW
Imports VelriRenPsa

Namespace Export

    ' ExportToMyob as the host runs it: a profile, the shipped mapping, a batch from the PSA stand-in
    ' and a MYOB library. The licence is always refused, so the export must stop before MYOB.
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

        <Fact>
        Public Sub BatchAndExclusionsAreRequired()
            Assert.Equal("oBatch", Assert.Throws(Of ArgumentNullException)(Sub() Export(Nothing, New ExportExclusions)).ParamName)
            Assert.Equal("oExclusions", Assert.Throws(Of ArgumentNullException)(Sub() Export(New Batch, Nothing)).ParamName)
            Assert.Empty(_progress)
        End Sub
    End Class
End Namespace
