Imports System.Net
Imports System.Runtime.CompilerServices
Imports VelriRen.MyobLiveIntegration.CW
Imports VelriRenPsa

' Each test gets its own PSA stand-in on a free loopback port, serving PsaData.json.
Public Class WebRequestEngineTests
    Implements IDisposable
    ''' <summary>
    ''' Runs WebRequestEngine end to end against a PsaServer. The constructor starts it on the port
    ''' FreePort found and Dispose stops it, and because xUnit makes a new class instance per test,
    ''' each test has its own server. Engine builds an engine from either a user and password or
    ''' public and private keys, with a GST rate of 10. The tests check which documents a batch
    ''' holds up to a date, how engine settings reshape rows, and how TestConnection reports
    ''' success, wrong credentials and an unreachable server.
    ''' </summary>
    Private ReadOnly _server As New PsaServer()
    ''' <summary>
    ''' Field initialisers run before the constructor body, so the port is known when Start is
    ''' called.
    ''' </summary>
    Private ReadOnly _port As Integer = FreePort()

    Public Sub New()
        _server.Start(_port, DataFile())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.Stop()
    End Sub

    ''' <summary>
    ''' Binding to port 0 lets the operating system pick a free loopback port, and the probe is
    ''' stopped so PsaServer can bind that port.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        ' Assigning to the function name sets the return value, and probe.Stop still runs
        ' afterwards.
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ''' <summary>
    ''' CallerFilePath fills source with this file's path at compile time, so PsaData.json is read
    ''' from beside the source file and not from the build output.
    ''' </summary>
    Private Shared Function DataFile(<CallerFilePath> Optional source As String = "") As String
        Return IO.Path.Combine(IO.Path.GetDirectoryName(source), "PsaData.json")
    End Function

    ''' <summary>
    ''' Turns each named column into a Decimal, so rows from any typed table can be compared as one
    ''' array.
    ''' </summary>
    Private Shared Function Amounts(row As DataRow, ParamArray columns As String()) As Decimal()
        Return columns.Select(Function(c) CDec(row(c))).ToArray()
    End Function

    Private Function Engine(user As String, password As String, Optional publicKey As String = "", Optional privateKey As String = "") As WebRequestEngine
        Return New WebRequestEngine(New WebRequestSettings(user, password, "http://127.0.0.1:" & _port, "acme", "1", publicKey, privateKey, "")) With {.GSTTaxRate = 10}
    End Function

    <Fact>
    Public Sub BatchHoldsTheDocumentsThruTheDateOnce()
        Dim folder = IO.Directory.CreateTempSubdirectory().FullName
        Dim engine = Me.Engine("ann", "pw1")
        ' The batch writes its files here, and the B1_PSAInventory.xml check below depends on it.
        engine.LoadFromPath = folder
        ' The three True arguments match the three export flags that GLExportInfo is checked for
        ' below.
        Dim result = engine.GetCreateBatch(#3/31/2024#, "Other", "B1", True, True, True, "")
        ' ErrorMessage is passed as the failure text, so a failed batch shows why.
        Assert.False(result.IsError, result.ErrorMessage)
        Dim inv = result.Batch.InvoiceDataset
        Assert.Equal({"INV-10001", "INV-10002"}, inv.Transaction.Select(Function(t) t.DocumentNumber))
        Dim head = inv.Transaction(0)
        Assert.True(head.IsValid)
        Assert.Equal("", head.ErrorMessage)
        ' Payment term and job number stay empty here; the next test sets the options that fill
        ' them.
        Assert.Equal({"BLUESKYHOLDINGS01", "Blue Sky Holdings", "", ""}, {head.CustomerID, head.CompanyName, CStr(head("PaymentTerm")), head.JobNumber})
        Assert.Equal({280D, 25D, 305D}, Amounts(head, "SubTotal", "TaxAmount", "TotalAmount"))
        Dim invLines = head.GetChildRows("Transaction_TransactionDetail")
        Assert.Equal(3, invLines.Length)
        Dim line = CType(invLines(0), PSAInvoice.TransactionDetailRow)
        ' The job number is the whole project text here, but it becomes J100-DES once
        ' JobNumberFormat and ProjectNameDelimiter are set.
        Assert.Equal({"CONS", "Design", "J100 - Website", ""}, {line.ItemNumber, line.Description, line.JobNumber, line.LocationID})
        Assert.Equal({2D, 100D, 200D, 20D}, Amounts(line, "Quantity", "UnitPrice", "LineTotal", "TaxAmount"))
        Assert.Equal(2, inv.Customer.Count)

        Dim exp = result.Batch.ExpenseDataset.ExpenseTransaction(0)
        Assert.Equal({"EXP-1", "E7", "E7", "Ann Lee", "44"}, {exp.DocumentNumber, exp.VendorID, exp.CardID, exp.CompanyName, exp("TotalAmount").ToString()})
        Assert.Equal("E7", result.Batch.ExpenseDataset.Vendor(0).VendorID)

        Dim po = result.Batch.InventoryDataset.PurchaseTransaction(0)
        Assert.Equal({"PO-200001", "OFFICESUPPLIES01"}, {po.DocumentNumber, po.CardID})
        Assert.Equal({2000D, 20D, 202D, 2222D}, Amounts(po, "SubTotal", "Freight", "TaxAmount", "TotalAmount"))
        Dim lines = po.GetChildRows("PurchaseTransaction_PurchaseDetail").Cast(Of PSAInventory.PurchaseDetailRow)()
        Assert.Equal({"PL", "PF"}, lines.Select(Function(l) l.GLTypeID))
        ' The untruncated description is 260 characters, against 255 when
        ' IsTruncateDocumentLineDescription is on in the next test.
        Assert.Equal(260, lines(0).Description.Length)
        Assert.Equal({1500D, 20D}, {lines(0).ItemPrice, CDec(lines(1)("LineTotal"))})

        Dim info = result.Batch.GLExportInfo
        Assert.True(info.ExportInvoices AndAlso info.ExportExpenses AndAlso info.ExportInventory)
        Assert.True(IO.File.Exists(IO.Path.Combine(folder, "B1_PSAInventory.xml")))
        IO.Directory.Delete(folder, True)

        ' A second batch thru a later date holds only the later invoice.
        Dim again = engine.GetCreateBatch(#12/31/2024#, "Other", "B2", True, True, True, "").Batch
        ' Documents already in B1 do not come back: only INV-10003 is new, and no expenses or
        ' purchases remain.
        Assert.Equal({"INV-10003"}, again.InvoiceDataset.Transaction.Select(Function(t) t.DocumentNumber))
        Assert.Equal(0, again.ExpenseDataset.ExpenseTransaction.Count + again.InventoryDataset.PurchaseTransaction.Count)
    End Sub

    <Fact>
    Public Sub SettingsShapeTheRows()
        ' This engine carries public and private keys instead of a user and password.
        Dim engine = Me.Engine("", "", "pub", "priv")
        engine.JobNumberFormat = "{0}-{1}"
        engine.ProjectNameDelimiter = " - "
        engine.ItemID = "ProductDescription"
        engine.IsTaxIncluded = True
        engine.IsTaxIncludedPurchase = True
        engine.IsUseLocation = True
        engine.SaleLocationID = "SYD"
        engine.PurchaseLocationID = "SYD"
        engine.SupplierCardPrefix = "S-"
        engine.IsTruncateCardId = True
        ' The truncation flags shorten document numbers and ids, as the assertions show: INV-10001
        ' becomes NV-10001, PO-200001 becomes O-200001, and card ids lose their tail.
        engine.IsTruncateInvoiceNumber = True
        engine.IsTruncatePurchaseNumber = True
        engine.IsTruncateDocumentLineDescription = True
        engine.IsUsePaymentTerm = True
        ' Each mapping is a pair of strings, and the mapped N30 shows up as the PaymentTerm, with
        ' TermsDays 30 and due date 4 April 2024.
        engine.PaymentTermMappingLists = New ArrayList From {New String() {"net 30", "N30"}}
        engine.InvoiceSummaryOnly = "1"
        Dim batch = engine.GetCreateBatch(#3/31/2024#, "Other", "B1", True, True, True, "").Batch

        ' Sale location: only the SYD invoice; summary: its two J100/DES lines become one.
        Dim head = batch.InvoiceDataset.Transaction.Single()
        Assert.Equal({"NV-10001", "BLUESKYHOLDINGS", "N30", "30"}, {head.DocumentNumber, head.CustomerID, CStr(head("PaymentTerm")), head("TermsDays").ToString()})
        Assert.Equal(#4/4/2024#, head("DueDate"))
        ' With tax included, the subtotal equals the total of 305 and the 25 of tax sits inside
        ' it.
        Assert.Equal({305D, 25D, 305D}, Amounts(head, "SubTotal", "TaxAmount", "TotalAmount"))
        Assert.True(CBool(head("IsTaxInclusive")))
        Dim line = batch.InvoiceDataset.TransactionDetail(0)
        Assert.Equal(2, batch.InvoiceDataset.TransactionDetail.Count)
        Assert.Equal({"Consulting", "J100 - Website / DES", "J100-DES", "SYD"}, {line.ItemNumber, line.Description, line.JobNumber, line.LocationID})
        ' The summary merges the two J100/DES lines into quantity 3 and total 275, so the unit
        ' price is 275 / 3 = 91.6667 at four decimals.
        Assert.Equal({3D, 91.6667D, 275D}, Amounts(line, "Quantity", "UnitPrice", "LineTotal"))

        Assert.Equal("S-E7", batch.ExpenseDataset.ExpenseTransaction(0).CardID)
        Dim po = batch.InventoryDataset.PurchaseTransaction(0)
        ' The vendor id is truncated to OFFICESUPPLIE, and the card id adds the S- prefix on top
        ' of that truncated id.
        Assert.Equal({"O-200001", "OFFICESUPPLIE", "S-OFFICESUPPLIE"}, {po.DocumentNumber, po.VendorID, po.CardID})
        Assert.Equal("OFFICESUPPLIE", batch.InventoryDataset.Vendor(0).VendorID)
        Dim pl = batch.InventoryDataset.PurchaseDetail(0)
        ' The description is capped at 255 characters here, against 260 in the first test.
        Assert.Equal({255D, 1100D, 2200D}, {pl.Description.Length, CDec(pl("UnitPrice")), CDec(pl("LineTotal"))})
    End Sub

    <Fact>
    Public Sub TestConnectionReportsCredentialsAndReachability()
        Dim good = Engine("", "", "pub", "priv").TestConnection(Today, "")
        Assert.False(good.IsError)
        Assert.Equal("", good.ErrorMessage)

        Dim wrong = Engine("ann", "wrong").TestConnection(Today, "")
        Assert.True(wrong.IsError)
        ' The message should start with the status code the server answered with.
        Assert.StartsWith("VelriRen answered 401", wrong.ErrorMessage)

        ' With the server stopped, the connection attempt fails, and the test expects the
        ' HttpRequestException on the result's Exception rather than thrown.
        _server.Stop()
        Dim down = Engine("ann", "pw1").TestConnection(Today, "")
        Assert.True(down.IsError)
        Assert.IsType(Of Http.HttpRequestException)(down.Exception)
    End Sub
End Class
