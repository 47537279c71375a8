' Plays the host program's part: the arguments pick a job; it sets up what the host would (the
' saved profile as Helper.Configuration, the mapping, console logging), calls the library's entry
' point for the job and prints the result.
Imports System.Globalization
Imports System.Xml
Imports log4net
Imports VelriRen.MyobLiveIntegration.BLL
Imports VelriRen.MyobLiveIntegration.BLL.FormHandlers
Imports VelriRen.MyobLiveIntegration.CW

Module Program
    ''' <summary>
    ''' Dates on the command line and KEY=VALUE values are read in the invariant culture, so the
    ''' machine's locale does not change them: "03/04/2024" is always 4 March (month first) and
    ''' "1.5" always has a decimal point.
    ''' </summary>
    Private ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture

    Function Main(args As String()) As Integer
        ' Each count is the least number of arguments the job needs, the job's name included.
        ' "import" needs 3 (import, FROM, TO) and the profile is an optional fourth. "configure"
        ' needs only the profile name, so zero settings just saves the profile. Extra arguments
        ' are never rejected.
        Dim counts As New Dictionary(Of String, Integer) From {{"configure", 2}, {"profiles", 1}, {"delete", 2}, {"test-psa", 1},
            {"test-myob", 1}, {"retrieve", 2}, {"export", 2}, {"import", 3}}
        ' Exit codes: 2 for a usage error, 1 for a job that threw, 0 for success.
        If args.Length = 0 OrElse Not counts.ContainsKey(args(0)) OrElse args.Length < counts(args(0)) Then
            Console.WriteLine("usage: configure PROFILE KEY=VALUE... | profiles | delete PROFILE | test-psa [PROFILE] | test-myob [PROFILE]" &
                              " | retrieve THRUDATE [PROFILE] | export THRUDATE [PROFILE] | import FROM TO [PROFILE]")
            Return 2
        End If
        ' Logging is set up only after the arguments pass. The "  log:" prefix keeps the library's
        ' log lines apart from the job's own output.
        log4net.Config.BasicConfigurator.Configure(LogManager.GetRepository(Reflection.Assembly.GetEntryAssembly()),
            New Appender.ConsoleAppender With {.Layout = New Layout.PatternLayout("  log: %message%newline")})
        ' An exception from any job ends here. Its type and message are printed, with one level of
        ' inner exception.
        Try
            Select Case args(0)
                Case "configure" : Configure(args(1), args.Skip(2))
                Case "profiles" : Console.WriteLine(String.Join(Environment.NewLine, ProfileNames()))
                Case "delete"
                    Helper.DeleteConfig(Existing(args(1)))
                    Console.WriteLine("Profile '{0}' deleted.", args(1))
                Case "test-psa"
                    Dim c = Profile(args, 1)
                    Dim message = Helper.TestVelriRenConnection(c.VelriRenUserName, c.VelriRenPassword, c.VelriRenSite, c.VelriRenCompanyID, "1",
                                                                c.VelriRenPublicAPIKey, c.VelriRenPrivateAPIKey, c.VelriRenAPIVersion)
                    ' An empty message means the connection worked.
                    Console.WriteLine("VelriRen: {0}", If(message = "", "connected", message))
                Case "test-myob"
                    Dim result = Helper.TestMYOBConfiguration(Profile(args, 1), True)
                    Console.WriteLine("MYOB: {0}", If(String.IsNullOrEmpty(result.ErrorMessage), "connected", result.ErrorMessage))
                    Console.WriteLine("Licence valid: {0}", result.MyobLicenseValidationEntity.IsValid)
                ' THRUDATE is args(1), so the optional profile is args(2).
                Case "retrieve" : Retrieve(Profile(args, 2), Date.Parse(args(1), Invariant))
                Case "export" : Export(Profile(args, 2), Date.Parse(args(1), Invariant))
                Case "import"
                    Dim c = Profile(args, 3)
                    ' The library file is looked up from the company file, so the company file
                    ' must be retrieved first.
                    Dim companyFile = Helper.RetrieveCompanyFile(c)
                    Dim libraryFile = Helper.RetrieveLibraryFile(c, companyFile)
                    ' The host hands MyobImport the key service of a cloud file, built once the tokens are renewed.
                    If c.UsingCloud Then companyFile.OAuthKeyService = New VelriRen.MyobLiveIntegration.MYOBLive.Helpers.OAuthKeyService(companyFile)
                    ' FROM is args(1) and TO is args(2). Profile has already made this profile
                    ' Helper.Configuration.
                    Dim invoices = New MyobImport(c).RetrieveInvoices(Date.Parse(args(1), Invariant), Date.Parse(args(2), Invariant),
                                                                     companyFile, libraryFile)
                    Console.WriteLine("{0} invoice(s) paid or credited:", invoices._Invoice.Count)
                    For Each row In invoices._Invoice
                        Console.WriteLine("  {0,-9} {1,-14} dated {2:yyyy-MM-dd} paid {3,7:0.00} credit {4,7:0.00} to apply {5,7:0.00} outstanding {6,7:0.00} last payment {7:yyyy-MM-dd}",
                                          row("InvoiceNumber"), row("Company"), row("Date"), row("TotalPaid"), row("Credit"), row("TotalToApply"),
                                          row("Outstanding"), row("LastPaymentDate"))
                    Next
            End Select
            Return 0
        Catch ex As Exception
            Console.WriteLine("{0}: {1}", ex.GetType().Name, ex.Message)
            If ex.InnerException IsNot Nothing Then Console.WriteLine("  caused by {0}: {1}", ex.InnerException.GetType().Name, ex.InnerException.Message)
            Return 1
        End Try
    End Function

    ' Sets Configuration properties by name (values in invariant culture) on the profile, a new one
    ' if it does not exist yet, and saves it.
    Private Sub Configure(name As String, settings As IEnumerable(Of String))
        ' An existing profile is loaded first, so keys not named here keep their saved values. A
        ' new profile starts from the Configuration defaults.
        Dim c = If(ProfileNames().Contains(name), Helper.LoadConfiguration(name), New Configuration)
        For Each setting In settings
            ' The split stops at the first "=", so a value may contain "=": "VelriRenSite=a=b"
            ' sets VelriRenSite to "a=b".
            Dim pair = setting.Split("="c, 2)
            ' Names match case-insensitively, so "isincludeinvoice=True" sets IsIncludeInvoice.
            Dim p = GetType(Configuration).GetProperty(pair(0), Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
            ' A setting with no "=" fails here even when its name is a real property.
            If pair.Length < 2 OrElse p Is Nothing OrElse Not p.CanWrite Then Throw New ArgumentException("Not a KEY=VALUE of a Configuration property: " & setting)
            ' The text is converted to the property's own type. A Boolean takes "True" or "false",
            ' and a Date or number is read in the invariant culture.
            p.SetValue(c, Convert.ChangeType(pair(1), p.PropertyType, Invariant))
        Next
        Helper.SaveConfiguration(c, name)
        Console.WriteLine("Profile '{0}' saved in {1}", name, Helper.GetConfigurationFileName())
    End Sub

    Private Function ProfileNames() As List(Of String)
        ' A null name list is treated as no profiles.
        Return If(Helper.GetConfigNameList(), New List(Of String))
    End Function

    Private Function Existing(name As String) As String
        ' Checking first gives a message that says how to create the missing profile.
        If Not ProfileNames().Contains(name) Then Throw New ArgumentException(String.Format("No profile '{0}'; create it with configure.", name))
        Return name
    End Function

    ' What the host does at start: the profile (args(index), else Default) becomes
    ' Helper.Configuration, and the mapping file beside the program is set.
    Private Function Profile(args As String(), index As Integer) As Configuration
        ' This must run before any Helper call that reads Helper.Configuration. When the profile
        ' argument is absent, "Default" is used and must already exist.
        Helper.Configuration = Helper.LoadConfiguration(Existing(If(args.Length > index, args(index), "Default")))
        Dim mapping As New XmlDocument
        ' The mapping file is read from the program's folder on every call. If it is missing, the
        ' exception reaches Main's handler.
        mapping.Load(IO.Path.Combine(AppContext.BaseDirectory, "CWMappingCW.xml"))
        Helper.SetMyobMapping(mapping)
        Return Helper.Configuration
    End Function

    ' The profile's export options (Configuration keeps the enum names).
    Private Function Options(c As Configuration) As (Invoice As Enums.InvoiceExportOptions, Expense As Enums.ExpenseExportOptions, Purchase As Enums.PurchaseExportOptions)
        ' Enum.Parse is case-sensitive, so a stored name that differs from the enum member in case
        ' or spelling throws here.
        Return ([Enum].Parse(Of Enums.InvoiceExportOptions)(c.ExportInvoiceAs), [Enum].Parse(Of Enums.ExpenseExportOptions)(c.ExportExpenseAs),
                [Enum].Parse(Of Enums.PurchaseExportOptions)(c.ExportInventoryAS))
    End Function

    ' Retrieves and validates a batch with the profile's include flags and export options, and
    ' prints each document and the validation errors.
    Private Function Retrieve(c As Configuration, thruDate As Date) As Batch
        Dim handler As New MainHandler
        Dim o = Options(c)
        Dim batch = handler.RetrieveDataFromCW(thruDate, c.IsIncludeInvoice, c.IsIncludeExpense, c.IsIncludeInventory, o.Invoice, o.Expense, o.Purchase,
                                               "", LogManager.GetLogger("Example"), c.ConfigName)
        For Each table As DataTable In {batch.InvoiceDataset.Transaction, batch.ExpenseDataset.ExpenseTransaction, batch.InventoryDataset.PurchaseTransaction}
            Console.WriteLine("{0}: {1}", table.TableName, table.Rows.Count)
            For Each row As DataRow In table.Rows
                ' ErrorMessage may hold several messages split by new lines and "~~". Each becomes
                ' " | " on one line, and leading or trailing pipes and spaces are trimmed: "A~~"
                ' prints as "A".
                Console.WriteLine("  {0,-9} {1,-16} {2,8:0.00} {3,-7} {4}", row("DocumentNumber"), row("CompanyName"), row("TotalAmount"),
                                  If(CBool(row("IsValid")), "valid", "invalid"), CStr(row("ErrorMessage")).Replace(Environment.NewLine, " ").Replace("~~", " | ").Trim(" "c, "|"c))
            Next
        Next
        ' These are the errors the handler collected during retrieval, printed after the three
        ' tables.
        Console.WriteLine("ImportExceptions: {0}", handler.ImportExceptions.Count)
        For Each e In handler.ImportExceptions
            Console.WriteLine("  {0,-9} {1,-7} {2,-16} {3}", e.ID, e.Code.Trim(), e.Name, e.Text)
        Next
        Return batch
    End Function

    ' Retrieves a batch as above and exports it with the company file and library file of the profile.
    Private Sub Export(c As Configuration, thruDate As Date)
        ' The batch is printed by Retrieve before the export starts. An empty ExportExclusions
        ' sends every document in it.
        Dim batch = Retrieve(c, thruDate)
        Dim o = Options(c)
        Dim companyFile = Helper.RetrieveCompanyFile(c)
        Dim exporter As New MyobExport(c)
        AddHandler exporter.ProgressUpdated, Sub(sender, e) Console.WriteLine("progress {0,3}% {1}", e.Value, e.Message)
        Dim result = exporter.ExportToMyob(batch, New ExportExclusions, o.Invoice, o.Expense, o.Purchase, companyFile,
                                           Helper.RetrieveLibraryFile(c, companyFile), c)
        For Each record In result.Records
            ' A record shows its URI when MYOB accepted it, else the error message.
            Console.WriteLine("  {0,-12} {1}", record.Item.Key, If(record.Success, record.Uri, record.ErrorMessage))
        Next
    End Sub
End Module
