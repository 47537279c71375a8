' Stand-in for the VelriRen PSA web API: an HTTP server on 127.0.0.1 that checks the API credentials,
' answers the connection test and creates batches of unposted documents from a JSON data file.
Imports System.Net
Imports System.Text.Json.Nodes

Public Class PsaServer
    Private _listener As HttpListener
    Private _data As JsonObject
    Private ReadOnly _lock As New Object

    Public Sub Start(port As Integer, dataFile As String)
        _data = JsonNode.Parse(IO.File.ReadAllText(dataFile)).AsObject()
        _listener = New HttpListener()
        _listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        _listener.Start()
        Task.Run(AddressOf Listen)
    End Sub

    Public Sub [Stop]()
        _listener.Close()
    End Sub

    Private Async Function Listen() As Task
        Do
            Dim context As HttpListenerContext
            Try
                context = Await _listener.GetContextAsync()
            Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
                Return
            End Try
            SyncLock _lock
                Answer(context)
            End SyncLock
        Loop
    End Function

    ' Paths: GET /api/v1/connection?date=yyyy-MM-dd&location=X and POST /api/v1/batches.
    Private Sub Answer(context As HttpListenerContext)
        Dim request = context.Request
        Dim status = 200
        Dim reply As JsonObject
        Try
            Dim parts = request.Url.AbsolutePath.Trim("/"c).Split("/"c)
            Dim route = request.HttpMethod & " " & String.Join("/", parts.Skip(2))
            If parts.Length < 3 OrElse parts(0) <> "api" OrElse parts(1) <> "v1" Then
                status = 404 : reply = Failure("Unknown path " & request.Url.AbsolutePath)
            ElseIf Not IsAuthorized(request) Then
                status = 401 : reply = Failure("Invalid credentials for company '" & request.Headers("X-Company-Id") & "'")
            ElseIf route = "GET connection" Then
                reply = New JsonObject From {{"companyId", _data("companyId").DeepClone()}, {"companyName", _data("companyName").DeepClone()},
                                             {"date", request.QueryString("date")}, {"location", request.QueryString("location")}}
            ElseIf route = "POST batches" Then
                Using reader As New IO.StreamReader(request.InputStream)
                    reply = CreateBatch(JsonNode.Parse(reader.ReadToEnd()).AsObject())
                End Using
            Else
                status = 404 : reply = Failure("Unknown path " & request.Url.AbsolutePath)
            End If
        Catch ex As Exception When TypeOf ex Is Text.Json.JsonException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidOperationException
            status = 400 : reply = Failure(ex.Message)
        End Try
        Dim bytes = Text.Encoding.UTF8.GetBytes(reply.ToJsonString())
        context.Response.StatusCode = status
        context.Response.ContentType = "application/json"
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    Private Shared Function Failure(message As String) As JsonObject
        Return New JsonObject From {{"error", message}}
    End Function

    ' X-Company-Id must be the data file's company; Authorization is "ApiKey public:private" or
    ' "Basic base64(user:password)", matched against the credentials list.
    Private Function IsAuthorized(request As HttpListenerRequest) As Boolean
        Dim auth = If(request.Headers("Authorization"), "")
        If request.Headers("X-Company-Id") <> CStr(_data("companyId")) OrElse auth.IndexOf(" "c) < 0 Then Return False
        Dim scheme = auth.Substring(0, auth.IndexOf(" "c))
        Dim pair = auth.Substring(scheme.Length + 1)
        If scheme = "Basic" Then
            Try
                pair = Text.Encoding.UTF8.GetString(Convert.FromBase64String(pair))
            Catch ex As FormatException
                Return False
            End Try
        ElseIf scheme <> "ApiKey" Then
            Return False
        End If
        Dim fields = If(scheme = "Basic", {"userName", "password"}, {"publicKey", "privateKey"})
        Return _data("credentials").AsArray().Any(Function(c) c(fields(0)) IsNot Nothing AndAlso
                                                      CStr(c(fields(0))) & ":" & CStr(c(fields(1))) = pair)
    End Function

    ' Returns the unbatched documents of the included kinds dated up to thruDate (and at the asked
    ' location, if any) with the customers and vendors they name, and marks them with the batch id.
    Private Function CreateBatch(body As JsonObject) As JsonObject
        Dim thruDate = Date.Parse(CStr(body("thruDate")), Globalization.CultureInfo.InvariantCulture)
        Dim batchId = CStr(body("batchId"))
        Dim reply As New JsonObject From {{"batchId", batchId}, {"thruDate", CStr(body("thruDate"))}}
        Dim cards As New Dictionary(Of String, JsonArray) From {{"customers", New JsonArray()}, {"vendors", New JsonArray()}}
        For Each kind In {("invoices", "includeInvoices", "invoiceLocation", "customerId", "customers"),
                          ("expenses", "includeExpenses", "expenseLocation", "vendorId", "vendors"),
                          ("purchases", "includeInventory", "purchaseLocation", "vendorId", "vendors")}
            Dim found As New JsonArray()
            reply(kind.Item1) = found
            If body(kind.Item2) Is Nothing OrElse Not CBool(body(kind.Item2)) Then Continue For
            Dim location = CStr(body(kind.Item3))
            For Each doc In If(_data(kind.Item1)?.AsArray(), New JsonArray())
                If doc("batchId") IsNot Nothing OrElse
                   Date.Parse(CStr(doc("date")), Globalization.CultureInfo.InvariantCulture) > thruDate OrElse
                   (Not String.IsNullOrEmpty(location) AndAlso CStr(doc("location")) <> location) Then Continue For
                doc("batchId") = batchId
                found.Add(doc.DeepClone())
                Dim cardId = CStr(doc(kind.Item4))
                Dim card = _data(kind.Item5)?.AsArray().FirstOrDefault(Function(c) CStr(c("id")) = cardId)
                If card IsNot Nothing AndAlso Not cards(kind.Item5).Any(Function(c) CStr(c("id")) = cardId) Then cards(kind.Item5).Add(card.DeepClone())
            Next
        Next
        reply("customers") = cards("customers")
        reply("vendors") = cards("vendors")
        Return reply
    End Function
End Class
