' Stands in for MYOB's AccountRight API server: its library is the folder named by MYOB_LIBRARY_PATH, one
' subfolder per company file (named by its Id) holding CompanyFile.json and one JSON array per resource.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.Json.Serialization
Imports System.Text.RegularExpressions
Imports MYOB.AccountRight.SDK.Contracts

Friend NotInheritable Class ApiServer

    Friend Shared ReadOnly JsonOptions As JsonSerializerOptions = CreateOptions()
    Private Shared ReadOnly NodeOptions As New JsonNodeOptions With {.PropertyNameCaseInsensitive = True}
    Private Shared ReadOnly WriteLock As New Object
    ' One OData comparison, e.g. Customer/DisplayID eq 'C001', followed by "and" or the end.
    Private Shared ReadOnly Comparison As New Regex(
        "\G\s*(?<path>\w+(?:/\w+)*)\s+(?<op>eq|ge|le)\s+(?:(?<kind>datetime|guid)?'(?<text>(?:[^']|'')*)'|(?<text>-?\d+(?:\.\d+)?|true|false))\s*(?:\band\b|$)",
        RegexOptions.IgnoreCase)

    Private Shared Function CreateOptions() As JsonSerializerOptions
        Dim options As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True, .WriteIndented = True,
            .DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull, .NumberHandling = JsonNumberHandling.AllowReadingFromString}
        options.Converters.Add(New JsonStringEnumConverter())
        Return options
    End Function

    Friend Shared Function Fail(status As HttpStatusCode, message As String) As ApiCommunicationException
        Return New ApiCommunicationException(message, status)
    End Function

    Private Shared Function LibraryFolder() As String
        Dim folder = Environment.GetEnvironmentVariable("MYOB_LIBRARY_PATH")
        If String.IsNullOrEmpty(folder) OrElse Not Directory.Exists(folder) Then Throw Fail(HttpStatusCode.ServiceUnavailable, "Service Unavailable")
        Return folder
    End Function

    Private Shared Function ReadNode(file As String) As JsonNode
        Return JsonNode.Parse(System.IO.File.ReadAllText(file), NodeOptions)
    End Function

    Private Shared Function Text(node As JsonNode) As String
        Return node?.ToString()
    End Function

    Friend Shared Function CompanyFiles(service As Services.ServiceBase) As CompanyFile()
        Authorise(service)
        Dim files As New List(Of CompanyFile)
        Dim id As Guid
        For Each folder In Directory.GetDirectories(LibraryFolder()).OrderBy(Function(f) f)
            Dim file = Path.Combine(folder, "CompanyFile.json")
            If Not Guid.TryParse(Path.GetFileName(folder), id) OrElse Not System.IO.File.Exists(file) Then Continue For
            Dim info = ReadNode(file)
            files.Add(New CompanyFile With {.Id = id, .Name = Text(info("Name")), .LibraryPath = Text(info("LibraryPath")),
                .SerialNumber = Text(info("SerialNumber")), .Uri = New Uri(CompanyFileAddress(service.Configuration, id))})
        Next
        Return files.ToArray()
    End Function

    Private Shared Function CompanyFileAddress(configuration As ApiConfiguration, id As Guid) As String
        Return configuration.ApiBaseUrl.TrimEnd("/"c) & "/" & id.ToString()
    End Function

    ''' <summary>A cloud configuration needs the access token of a sign-in.</summary>
    Friend Shared Sub Authorise(service As Services.ServiceBase)
        ' Any non-empty access token passes this check. MYOB's cloud API also checks that the
        ' token is genuine and has not expired, so a token accepted here can still be refused
        ' there.
        If Not String.IsNullOrEmpty(service.Configuration.ClientId) AndAlso String.IsNullOrEmpty(service.KeyService?.OAuthResponse?.AccessToken) Then
            Throw Fail(HttpStatusCode.Unauthorized, "Unauthorized")
        End If
    End Sub

    ''' <summary>The company file's folder and its CompanyFile.json, once the sign-in and credentials are accepted.</summary>
    Friend Shared Function SignIn(service As Services.ServiceBase, cf As CompanyFile, credentials As CompanyFileCredentials, ByRef info As JsonNode) As String
        Authorise(service)
        Dim id = If(cf Is Nothing, Guid.Empty, cf.Id)
        If id = Guid.Empty AndAlso cf?.Uri IsNot Nothing Then Guid.TryParse(cf.Uri.Segments.Last().TrimEnd("/"c), id)
        Dim folder = Path.Combine(LibraryFolder(), id.ToString())
        Dim file = Path.Combine(folder, "CompanyFile.json")
        If id = Guid.Empty OrElse Not System.IO.File.Exists(file) Then Throw Fail(HttpStatusCode.NotFound, "Not Found")
        info = ReadNode(file)
        If credentials Is Nothing OrElse Not String.Equals(Text(info("Username")), credentials.Username, StringComparison.OrdinalIgnoreCase) _
                OrElse Text(info("Password")) <> If(credentials.Password, "") Then
            Throw Fail(HttpStatusCode.Unauthorized, "Unauthorized")
        End If
        Return folder
    End Function

    Private Shared Function ReadArray(file As String) As JsonArray
        Return If(System.IO.File.Exists(file), ReadNode(file).AsArray(), New JsonArray(NodeOptions))
    End Function

    ''' <summary>The records of a resource and of the resources under it (Sale/Invoice reads Sale.Invoice.*.json too).</summary>
    Friend Shared Function Read(Of T)(service As Services.ServiceBase, cf As CompanyFile, credentials As CompanyFileCredentials, route As String, queryString As String) As T()
        Dim folder = SignIn(service, cf, credentials, Nothing)
        Dim filter = ParseQuery(queryString)
        Dim name = route.Replace("/"c, "."c)
        Dim files = Directory.GetFiles(folder, name & ".json").Concat(Directory.GetFiles(folder, name & ".*.json")).OrderBy(Function(f) f)
        Return files.SelectMany(Function(f) ReadArray(f)).
            Where(Function(r) filter.All(Function(c) Matches(r, c))).
            Select(Function(r) r.Deserialize(Of T)(JsonOptions)).ToArray()
    End Function

    ''' <summary>Adds a record with a new UID, or replaces the record with the entity's UID; returns its URI.</summary>
    Friend Shared Function Write(service As Services.ServiceBase, cf As CompanyFile, credentials As CompanyFileCredentials, route As String, entity As Contracts.Version2.BaseEntity, isNew As Boolean) As String
        SyncLock WriteLock
            Dim folder = SignIn(service, cf, credentials, Nothing)
            Dim file = Path.Combine(folder, route.Replace("/"c, "."c) & ".json")
            Dim records = ReadArray(file)
            Dim record = JsonSerializer.SerializeToNode(entity, entity.GetType(), JsonOptions).AsObject()
            Dim uid As Guid = If(isNew, Guid.NewGuid(), entity.UID)
            Dim uri = String.Format("{0}/{1}/{2}", CompanyFileAddress(service.Configuration, Guid.Parse(Path.GetFileName(folder))), route, uid)
            record("UID") = uid.ToString()
            record("URI") = uri
            record("RowVersion") = DateTime.UtcNow.Ticks.ToString(CultureInfo.InvariantCulture)
            If isNew Then
                records.Add(record)
            Else
                Dim index = records.ToList().FindIndex(Function(r) String.Equals(Text(r("UID")), uid.ToString(), StringComparison.OrdinalIgnoreCase))
                If index < 0 Then Throw Fail(HttpStatusCode.NotFound, "Not Found")
                records(index) = record
            End If
            System.IO.File.WriteAllText(file, records.ToJsonString(JsonOptions))
            Return uri
        End SyncLock
    End Function

    ''' <summary>The comparisons of a "$filter=" query; anything else the API is not asked here.</summary>
    Private Shared Function ParseQuery(queryString As String) As List(Of Match)
        Dim comparisons As New List(Of Match)
        If String.IsNullOrWhiteSpace(queryString) Then Return comparisons
        Dim query = queryString.TrimStart("?"c)
        ' Only a $filter option is understood. Any other OData option the real API accepts, such
        ' as $top, $skip or $orderby, gives 400 Bad Request here. So does a $filter joined to
        ' another option with &, because the rest of the string after "$filter=" is parsed as
        ' comparisons.
        If Not query.StartsWith("$filter=", StringComparison.OrdinalIgnoreCase) Then Throw Fail(HttpStatusCode.BadRequest, "Bad Request")
        Dim filter = Uri.UnescapeDataString(query.Substring(8)).Trim()
        Dim position = 0
        While position < filter.Length
            ' Each comparison must be eq, ge or le against a quoted, datetime, guid, number or
            ' true/false value, and comparisons may only be joined by "and". Other OData operators
            ' the real API takes, such as ne, gt, lt or "or", fail this match and give 400 here.
            Dim m = Comparison.Match(filter, position)
            If Not m.Success Then Throw Fail(HttpStatusCode.BadRequest, "Bad Request")
            comparisons.Add(m)
            position = m.Index + m.Length
        End While
        If comparisons.Count = 0 Then Throw Fail(HttpStatusCode.BadRequest, "Bad Request")
        Return comparisons
    End Function

    Private Shared Function Matches(record As JsonNode, comparison As Match) As Boolean
        Dim node = record
        For Each name In comparison.Groups("path").Value.Split("/"c)
            node = TryCast(node, JsonObject)?(name)
        Next
        If node Is Nothing OrElse TypeOf node IsNot JsonValue Then Return False
        Dim actual = Text(node)
        Dim expected = comparison.Groups("text").Value.Replace("''", "'")
        Dim result As Integer
        Select Case comparison.Groups("kind").Value.ToLowerInvariant()
            Case "datetime"
                Dim value As Date
                If Not Date.TryParse(actual, CultureInfo.InvariantCulture, DateTimeStyles.None, value) Then Return False
                result = value.CompareTo(Date.Parse(expected, CultureInfo.InvariantCulture))
            Case "guid"
                Dim value As Guid
                If Not Guid.TryParse(actual, value) Then Return False
                result = value.CompareTo(Guid.Parse(expected))
            Case Else
                Dim number, expectedNumber As Decimal
                If Decimal.TryParse(actual, NumberStyles.Float, CultureInfo.InvariantCulture, number) AndAlso
                        Decimal.TryParse(expected, NumberStyles.Float, CultureInfo.InvariantCulture, expectedNumber) AndAlso
                        node.GetValueKind() = JsonValueKind.Number Then
                    result = number.CompareTo(expectedNumber)
                Else
                    result = String.Compare(actual, expected, StringComparison.OrdinalIgnoreCase)
                End If
        End Select
        Select Case comparison.Groups("op").Value.ToLowerInvariant()
            Case "eq" : Return result = 0
            Case "ge" : Return result >= 0
            Case Else : Return result <= 0
        End Select
    End Function

End Class
