Imports System.Globalization
Imports System.Net.Http
Imports System.Text.Json.Nodes
Imports log4net

''' <summary>Outcome of a request to the PSA: IsError with ErrorMessage (empty on success) and the Exception, if one was caught.</summary>
Public Class WebRequestResult
    Public Property IsError As Boolean
    Public Property ErrorMessage As String = String.Empty
    Public Property Exception As System.Exception
End Class

''' <summary>Outcome of GetCreateBatch; Batch is never Nothing (empty when the request failed).</summary>
Public Class BatchWebRequestResult
    Inherits WebRequestResult
    Public Property Batch As Batch
End Class

''' <summary>
''' Talks to the VelriRen PSA web API (JSON over HTTP, see the README) and turns the documents of a
''' created batch into the PSAInvoice, PSAExpense and PSAInventory datasets, applying the settings below.
''' </summary>
Public Class WebRequestEngine
    ' MYOB's field lengths for card ids, invoice and purchase numbers and line descriptions.
    Private Const CardIdLength As Integer = 15
    Private Const DocumentNumberLength As Integer = 8
    Private Const LineDescriptionLength As Integer = 255
    Private Shared ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly _settings As WebRequestSettings

    Public Property LoggerCore As ILog = LogManager.GetLogger("VelriRen.MyobIntegration.Core")
    Public Property LoggerWriteXMLData As ILog = LogManager.GetLogger("VelriRen.MyobIntegration.WriteXMLData")
    ''' <summary>Composite format of job numbers: {0} the project (see ProjectNameDelimiter), {1} the phase; empty means "{0}".</summary>
    Public Property JobNumberFormat As String
    ''' <summary>When set and found in a project name, only the text before it is the project part of the job number.</summary>
    Public Property ProjectNameDelimiter As String
    ''' <summary>"ProductDescription" makes the product's description the item number; anything else the product id.</summary>
    Public Property ItemID As String
    Public Property IsTaxIncluded As Boolean
    Public Property IsTaxIncludedPurchase As Boolean
    ''' <summary>Tax rate in percent, applied to taxable lines.</summary>
    Public Property GSTTaxRate As Decimal
    Public Property IsUseLocation As Boolean
    Public Property SaleLocationID As String
    Public Property PurchaseLocationID As String
    Public Property SupplierCardPrefix As String
    Public Property IsTruncateCardId As Boolean
    Public Property IsTruncateInvoiceNumber As Boolean
    Public Property IsTruncatePurchaseNumber As Boolean
    Public Property IsTruncateDocumentLineDescription As Boolean
    Public Property IsUsePaymentTerm As Boolean
    ''' <summary>"1": invoice lines summed per job and phase (with item, account and tax); otherwise one row per PSA line.</summary>
    Public Property InvoiceSummaryOnly As String
    ''' <summary>Folder the batch's datasets are written to as XML; nothing is written when empty.</summary>
    Public Property LoadFromPath As String
    ''' <summary>Entries String() {PSA term name, MYOB term}; a listed PSA term becomes its MYOB term.</summary>
    Public Property PaymentTermMappingLists As ArrayList

    Public Sub New(ByVal settings As WebRequestSettings)
        _settings = settings
    End Sub

    ''' <summary>One authenticated request that checks the site, the credentials and the company.</summary>
    Public Function TestConnection(ByVal [date] As Date, ByVal location As String) As WebRequestResult
        Dim result As New WebRequestResult
        Dim answer = Send(HttpMethod.Get, "connection?date=" & [date].ToString("yyyy-MM-dd", Invariant) & "&location=" & Uri.EscapeDataString(If(location, "")), Nothing, result)
        If answer IsNot Nothing Then LoggerCore.InfoFormat("Connected to VelriRen company '{0}'.", Text(answer, "companyName"))
        Return result
    End Function

    ''' <summary>
    ''' Asks the PSA to create a batch of the unposted documents of the included kinds dated up to
    ''' thruDate, builds the Batch from the answer and writes it to LoadFromPath. A location given
    ''' here applies to all kinds; otherwise, with IsUseLocation, invoices are asked for at
    ''' SaleLocationID and purchases at PurchaseLocationID.
    ''' </summary>
    Public Function GetCreateBatch(ByVal thruDate As Date, ByVal interfaceType As String, ByVal batchId As String, ByVal includeInvoices As Boolean,
                                   ByVal includeExpenses As Boolean, ByVal includeInventory As Boolean, ByVal location As String) As BatchWebRequestResult
        Dim result As New BatchWebRequestResult With {.Batch = New Batch}
        result.Batch.GLExportInfo.ExportInvoices = includeInvoices
        result.Batch.GLExportInfo.ExportExpenses = includeExpenses
        result.Batch.GLExportInfo.ExportInventory = includeInventory
        Dim useOwn = String.IsNullOrEmpty(location) AndAlso IsUseLocation
        Dim body As New JsonObject From {{"batchId", batchId}, {"interfaceType", interfaceType}, {"thruDate", thruDate.ToString("yyyy-MM-dd", Invariant)},
            {"includeInvoices", includeInvoices}, {"includeExpenses", includeExpenses}, {"includeInventory", includeInventory},
            {"invoiceLocation", If(useOwn, SaleLocationID, location)}, {"expenseLocation", location},
            {"purchaseLocation", If(useOwn, PurchaseLocationID, location)}}
        Dim answer = Send(HttpMethod.Post, "batches", body, result)
        If answer Is Nothing Then Return result

        Dim batch = result.Batch
        For Each doc In answer("invoices").AsArray()
            Dim inv = batch.InvoiceDataset
            Dim customerId = Cut(Text(doc, "customerId"), CardIdLength, IsTruncateCardId, False)
            Dim customer = AddCard(inv.Customer, "CustomerID", customerId, answer("customers"), Text(doc, "customerId"))
            Dim head = AddDocument(inv.Transaction, doc, customer, Cut(Text(doc, "number"), DocumentNumberLength, IsTruncateInvoiceNumber, True), IsTaxIncluded)
            head("CustomerID") = customerId
            head("CustomerPO") = Text(doc, "customerPO")
            head("PaymentTerm") = If(IsUsePaymentTerm, MapTerm(Text(doc, "terms")), "")
            Dim lines = doc("lines").AsArray().ToList()
            If InvoiceSummaryOnly = "1" Then
                For Each group In lines.GroupBy(Function(l) String.Join("|", Text(l, "project"), Text(l, "phase"), ItemNumberOf(l), Text(l, "accountNumber"), Text(l, "taxCode"), Flag(l, "taxable")))
                    Dim first = group.First()
                    Dim job = Text(first, "project") & If(Text(first, "phase") = "", "", " / " & Text(first, "phase"))
                    AddLine(inv.TransactionDetail, head, doc, first, "SL", group.Sum(Function(l) Quantity(l)), group.Sum(Function(l) Net(l)), job)
                Next
            Else
                lines.ForEach(Sub(l) AddLine(inv.TransactionDetail, head, doc, l, "SL", Quantity(l), Net(l), Nothing))
            End If
            Total(head)
        Next
        For Each doc In answer("expenses").AsArray()
            Dim head = AddSupplierDocument(batch.ExpenseDataset.ExpenseTransaction, batch.ExpenseDataset.Vendor, doc, answer)
            For Each l In doc("entries").AsArray()
                AddLine(batch.ExpenseDataset.ExpenseDetail, head, doc, l, "EX", Quantity(l), Net(l), Nothing)
            Next
            Total(head)
        Next
        For Each doc In answer("purchases").AsArray()
            Dim head = AddSupplierDocument(batch.InventoryDataset.PurchaseTransaction, batch.InventoryDataset.Vendor, doc, answer)
            head("SupplierInvoiceNumber") = Text(doc, "supplierInvoiceNumber")
            For Each l In doc("lines").AsArray()
                AddLine(batch.InventoryDataset.PurchaseDetail, head, doc, l, "PL", Quantity(l), Net(l), Nothing)
            Next
            For Each l In If(doc("freight")?.AsArray(), New JsonArray())
                AddLine(batch.InventoryDataset.PurchaseDetail, head, doc, l, "PF", Quantity(l), Net(l), Nothing)
            Next
            Total(head)
        Next
        LoggerCore.InfoFormat("Batch {0}: {1} invoice(s), {2} expense(s), {3} purchase(s).", batchId, batch.InvoiceDataset.Transaction.Count,
                              batch.ExpenseDataset.ExpenseTransaction.Count, batch.InventoryDataset.PurchaseTransaction.Count)
        WriteXMLData(batch, batchId)
        Return result
    End Function

    ''' <summary>Writes each dataset of the batch as "batchId_DataSetName.xml" (with schema) under LoadFromPath.</summary>
    Private Sub WriteXMLData(ByVal batch As Batch, ByVal batchId As String)
        If String.IsNullOrEmpty(LoadFromPath) Then Return
        IO.Directory.CreateDirectory(LoadFromPath)
        For Each ds As DataSet In {batch.InvoiceDataset, batch.ExpenseDataset, batch.InventoryDataset}
            Dim file = IO.Path.Combine(LoadFromPath, batchId & "_" & ds.DataSetName & ".xml")
            ds.WriteXml(file, XmlWriteMode.WriteSchema)
            LoggerWriteXMLData.InfoFormat("Wrote {0} ({1} document(s)).", file, ds.Tables(0).Rows.Count)
        Next
    End Sub

    ' Sends one request; returns the JSON answer, or Nothing with the error put on result.
    Private Function Send(ByVal method As HttpMethod, ByVal path As String, ByVal body As JsonObject, ByVal result As WebRequestResult) As JsonObject
        Try
            Dim site = If(_settings.Site, "").Trim().TrimEnd("/"c)
            If Not site.Contains("://") Then site = "https://" & site
            Using client As New HttpClient(), request As New HttpRequestMessage(method, site & "/api/" & If(String.IsNullOrEmpty(_settings.ApiVersion), "v1", _settings.ApiVersion) & "/" & path)
                request.Headers.Add("X-Company-Id", _settings.CompanyId)
                If Not String.IsNullOrEmpty(_settings.PublicAPIKey) AndAlso Not String.IsNullOrEmpty(_settings.PrivateAPIKey) Then
                    request.Headers.TryAddWithoutValidation("Authorization", "ApiKey " & _settings.PublicAPIKey & ":" & _settings.PrivateAPIKey)
                Else
                    request.Headers.TryAddWithoutValidation("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(_settings.UserName & ":" & _settings.Password)))
                End If
                If body IsNot Nothing Then request.Content = New StringContent(body.ToJsonString(), System.Text.Encoding.UTF8, "application/json")
                Using response = client.Send(request), reader As New IO.StreamReader(response.Content.ReadAsStream())
                    Dim answer = reader.ReadToEnd()
                    If response.IsSuccessStatusCode Then Return JsonNode.Parse(answer).AsObject()
                    result.IsError = True
                    Dim reason = Text(If(TryParse(answer), New JsonObject), "error")
                    result.ErrorMessage = String.Format("VelriRen answered {0} {1}{2}", CInt(response.StatusCode), response.ReasonPhrase, If(reason = "", "", ": " & reason))
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse TypeOf ex Is TaskCanceledException OrElse TypeOf ex Is UriFormatException OrElse
                                   TypeOf ex Is Text.Json.JsonException OrElse TypeOf ex Is InvalidOperationException
            result.IsError = True
            result.Exception = ex
            result.ErrorMessage = ex.Message
        End Try
        LoggerCore.InfoFormat("VelriRen request {0} failed: {1}", path, result.ErrorMessage)
        Return Nothing
    End Function

    Private Shared Function TryParse(ByVal json As String) As JsonObject
        Try
            Return TryCast(JsonNode.Parse(json), JsonObject)
        Catch ex As Text.Json.JsonException
            Return Nothing
        End Try
    End Function

    ' Adds the header row of an expense or purchase and its vendor: VendorID is the PSA id (cut so
    ' that prefix and id fit a card id), CardID the supplier card prefix followed by it. Both
    ' expenses and purchases become MYOB purchases, so IsTruncatePurchaseNumber cuts both numbers.
    Private Function AddSupplierDocument(ByVal table As DataTable, ByVal vendors As DataTable, ByVal doc As JsonNode, ByVal answer As JsonObject) As DataRow
        Dim prefix = If(SupplierCardPrefix, "")
        Dim vendorId = Cut(Text(doc, "vendorId"), Math.Max(CardIdLength - prefix.Length, 0), IsTruncateCardId, False)
        Dim vendor = AddCard(vendors, "VendorID", vendorId, answer("vendors"), Text(doc, "vendorId"))
        Dim head = AddDocument(table, doc, vendor, Cut(Text(doc, "number"), DocumentNumberLength, IsTruncatePurchaseNumber, True), IsTaxIncludedPurchase)
        head("VendorID") = vendorId
        head("CardID") = prefix & vendorId
        Return head
    End Function

    ' Adds the card (customer or vendor) once per dataset; its columns come from the like-named
    ' JSON fields (first letter lower case). Returns the card's JSON.
    Private Shared Function AddCard(ByVal table As DataTable, ByVal idColumn As String, ByVal cardId As String, ByVal cards As JsonNode, ByVal psaId As String) As JsonNode
        Dim card = cards.AsArray().FirstOrDefault(Function(c) Text(c, "id") = psaId)
        If card Is Nothing OrElse table.Select(idColumn & " = '" & cardId.Replace("'", "''") & "'").Length > 0 Then Return card
        Dim row = table.NewRow()
        For Each col As DataColumn In table.Columns
            Dim value = card(Char.ToLowerInvariant(col.ColumnName(0)) & col.ColumnName.Substring(1))
            If value IsNot Nothing Then row(col) = Convert.ChangeType(value.ToString(), col.DataType, Invariant)
        Next
        row(idColumn) = cardId
        row("CompanyName") = CardName(card)
        table.Rows.Add(row)
        Return card
    End Function

    Private Shared Function CardName(ByVal card As JsonNode) As String
        If card Is Nothing Then Return ""
        Return If(Text(card, "companyName") <> "", Text(card, "companyName"), (Text(card, "firstName") & " " & Text(card, "lastName")).Trim())
    End Function

    ' Adds a document's header row: dates, terms (only with IsUsePaymentTerm: the document's or
    ' else the card's days, and the due date from them), description, tax inclusion.
    Private Function AddDocument(ByVal table As DataTable, ByVal doc As JsonNode, ByVal card As JsonNode, ByVal number As String, ByVal taxIncluded As Boolean) As DataRow
        Dim head = table.NewRow()
        head("TransactionID") = table.Rows.Count + 1
        head("DocumentNumber") = number
        head("CompanyName") = CardName(card)
        head("DocumentDate") = DateOf(doc, "date")
        If IsUsePaymentTerm Then
            Dim days = CInt(If(doc("termsDays") IsNot Nothing, Amount(doc, "termsDays"), If(card Is Nothing, 0D, Amount(card, "termsDays"))))
            head("TermsDays") = days
            head("DueDate") = DateOf(doc, "date").AddDays(days)
        End If
        head("Description") = Text(doc, "description")
        head("IsTaxInclusive") = taxIncluded
        table.Rows.Add(head)
        Return head
    End Function

    ' Adds one line row under head. net is the tax-exclusive amount; GSTTaxRate gives the tax of a
    ' taxable line, and on a tax-inclusive document the unit price and total include it.
    Private Sub AddLine(ByVal table As DataTable, ByVal head As DataRow, ByVal doc As JsonNode, ByVal line As JsonNode, ByVal glTypeId As String,
                        ByVal quantity As Decimal, ByVal net As Decimal, ByVal description As String)
        Dim row = table.NewRow()
        Dim tax = If(Flag(line, "taxable"), Math.Round(net * GSTTaxRate / 100D, 2, MidpointRounding.AwayFromZero), 0D)
        Dim total = If(CBool(head("IsTaxInclusive")), net + tax, net)
        Dim values As New Dictionary(Of String, Object) From {
            {"TransactionID", head("TransactionID")}, {"LineNumber", head.GetChildRows(head.Table.ChildRelations(0)).Length + 1},
            {"DocumentNumber", head("DocumentNumber")}, {"ItemNumber", ItemNumberOf(line)}, {"ItemDescription", Text(line, "productDescription")},
            {"Description", Cut(If(description, Text(line, "description")), LineDescriptionLength, IsTruncateDocumentLineDescription, False)},
            {"Quantity", quantity}, {"ReceivedQuantity", If(line("receivedQuantity") Is Nothing, quantity, Amount(line, "receivedQuantity"))},
            {"UnitPrice", If(quantity = 0, total, Math.Round(total / quantity, 4))}, {"ItemPrice", If(line("price") Is Nothing, Amount(line, "unitPrice"), Amount(line, "price"))},
            {"Cost", Amount(line, "cost")}, {"LineTotal", total}, {"TaxAmount", tax}, {"TaxCode", Text(line, "taxCode")},
            {"AccountNumber", Text(line, "accountNumber")}, {"CostAccountNumber", Text(line, "costAccountNumber")},
            {"InventoryAccountNumber", Text(line, "inventoryAccountNumber")}, {"JobNumber", JobNumberOf(line)},
            {"LocationID", If(IsUseLocation, Text(doc, "location"), "")}, {"ExpenseType", Text(line, "type")}, {"GLTypeID", glTypeId}}
        If line("date") IsNot Nothing Then values("ExpenseDate") = DateOf(line, "date")
        For Each pair In values.Where(Function(p) table.Columns.Contains(p.Key))
            row(pair.Key) = pair.Value
        Next
        table.Rows.Add(row)
    End Sub

    ' Header totals from the lines: freight ("PF") apart, tax summed, and the job number when all lines share one.
    Private Shared Sub Total(ByVal head As DataRow)
        Dim lines = head.GetChildRows(head.Table.ChildRelations(0))
        Dim freight = lines.Where(Function(l) CStr(l("GLTypeID")) = "PF").Sum(Function(l) CDec(l("LineTotal")))
        Dim tax = lines.Sum(Function(l) CDec(l("TaxAmount")))
        head("SubTotal") = lines.Sum(Function(l) CDec(l("LineTotal"))) - freight
        head("TaxAmount") = tax
        head("TotalAmount") = CDec(head("SubTotal")) + freight + If(CBool(head("IsTaxInclusive")), 0D, tax)
        If head.Table.Columns.Contains("Freight") Then head("Freight") = freight
        Dim jobs = lines.Select(Function(l) CStr(l("JobNumber"))).Distinct().ToList()
        If head.Table.Columns.Contains("JobNumber") AndAlso jobs.Count = 1 Then head("JobNumber") = jobs(0)
    End Sub

    Private Function ItemNumberOf(ByVal line As JsonNode) As String
        Return Text(line, If(ItemID = "ProductDescription", "productDescription", "product"))
    End Function

    Private Function JobNumberOf(ByVal line As JsonNode) As String
        Dim project = Text(line, "project")
        If project = "" Then Return ""
        If Not String.IsNullOrEmpty(ProjectNameDelimiter) AndAlso project.Contains(ProjectNameDelimiter) Then project = project.Substring(0, project.IndexOf(ProjectNameDelimiter))
        Return String.Format(If(String.IsNullOrEmpty(JobNumberFormat), "{0}", JobNumberFormat), project.Trim(), Text(line, "phase")).Trim()
    End Function

    Private Function MapTerm(ByVal term As String) As String
        For Each entry As String() In If(PaymentTermMappingLists, New ArrayList)
            If String.Equals(entry(0), term, StringComparison.OrdinalIgnoreCase) Then Return entry(1)
        Next
        Return term
    End Function

    ' Cuts text to length when asked: numbers keep their end (the running number), other text its start.
    Private Shared Function Cut(ByVal value As String, ByVal length As Integer, ByVal truncate As Boolean, ByVal keepEnd As Boolean) As String
        If Not truncate OrElse value.Length <= length Then Return value
        Return If(keepEnd, value.Substring(value.Length - length), value.Substring(0, length))
    End Function

    Private Shared Function Text(ByVal node As JsonNode, ByVal name As String) As String
        Dim value = node(name)
        Return If(value Is Nothing, "", value.ToString())
    End Function

    Private Shared Function Amount(ByVal node As JsonNode, ByVal name As String) As Decimal
        Dim value = node(name)
        Return If(value Is Nothing, 0D, value.GetValue(Of Decimal)())
    End Function

    Private Shared Function Flag(ByVal node As JsonNode, ByVal name As String) As Boolean
        Return node(name) Is Nothing OrElse node(name).GetValue(Of Boolean)()
    End Function

    Private Shared Function DateOf(ByVal node As JsonNode, ByVal name As String) As Date
        Return Date.Parse(Text(node, name), Invariant)
    End Function

    Private Shared Function Quantity(ByVal line As JsonNode) As Decimal
        Return If(line("quantity") Is Nothing, 1D, Amount(line, "quantity"))
    End Function

    ' The tax-exclusive amount of a line: "amount", or quantity times "unitPrice".
    Private Shared Function Net(ByVal line As JsonNode) As Decimal
        Return If(line("amount") Is Nothing, Quantity(line) * Amount(line, "unitPrice"), Amount(line, "amount"))
    End Function
End Class
