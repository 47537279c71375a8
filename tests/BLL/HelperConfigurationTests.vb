Imports System.Xml
Imports VelriRen.MyobLiveIntegration.BLL

Namespace BLL
    ''' <summary>
    ''' Tests in one xUnit collection never run in parallel with each other. That matters because
    ''' BllEnvironment changes the process-wide XDG_CONFIG_HOME variable for each test.
    ''' </summary>
    <Collection("Environment")>
    Public Class HelperConfigurationTests
        Inherits BllEnvironment

        ' Every property, as text (Nothing as ""), except the payment terms.
        Private Shared Function Values(c As Configuration) As String()
            ' The name=value pairs come from reflection over the same type on both sides, so two
            ' results line up entry by entry. PaymentTermLists is left out because an ArrayList's
            ' text is just its type name, so Terms checks it instead.
            Return GetType(Configuration).GetProperties().Where(Function(p) p.Name <> "PaymentTermLists").
                Select(Function(p) p.Name & "=" & Convert.ToString(p.GetValue(c))).ToArray()
        End Function

        Private Shared Function Terms(list As ArrayList) As String()
            ' Each entry must be a String() of text and key, or Cast throws. For example, {"Net
            ' 30, EOM", "N30"} becomes "Net 30, EOM|N30".
            Return list.Cast(Of String()).Select(Function(t) t(0) & "|" & t(1)).ToArray()
        End Function

        <Fact>
        Public Sub ProfilesAreSavedLoadedListedAndDeleted()
            Dim file = ConfigFile("testhost.config")
            Helper.CreateEmptyConfigurationFile()
            Assert.Contains("<appSettings />", IO.File.ReadAllText(file))
            Assert.Equal({"Default"}, Helper.GetConfigNameList())

            ' Default: every flag flipped from its start value, every unset text set.
            Dim main As New Configuration With {.VelriRenPassword = "Pass-Word_1!", .VelriRenPrivateAPIKey = "Priv-Key_2!", .MyobLivePassword = "My-Pw_3!",
                .LookupPeriod = 2.5, .CompanyFileId = 7, .MyobLiveVersion = 2, .CloudTokenExpiresIn = 1200, .InvoiceUpdateDateTo = #2024-03-31#}
            ' Every Boolean is flipped and every unset String is set to its own name, so no
            ' property keeps its start value. Any property that the save or load skips then shows
            ' up as a mismatch when the profiles are compared.
            For Each p In GetType(Configuration).GetProperties()
                If p.PropertyType Is GetType(Boolean) Then p.SetValue(main, Not CBool(p.GetValue(main)))
                If p.PropertyType Is GetType(String) AndAlso p.GetValue(main) Is Nothing Then p.SetValue(main, p.Name)
            Next
            Helper.SaveConfiguration(main, "Default")
            Dim branch As New Configuration With {.VelriRenUserName = "bob", .VelriRenPassword = "Other-Pw_4!"}
            Helper.SaveConfiguration(branch, "Branch")
            ' Saving "Branch" a second time must replace the first save, not add a profile. The
            ' load of Branch and the three-name list check this.
            Helper.SaveConfiguration(New Configuration, "Old")
            branch.VelriRenUserName = "carol"
            Helper.SaveConfiguration(branch, "Branch")
            ' The loads below expect every profile to survive this call, so it must not empty a
            ' file that already exists.
            Helper.CreateEmptyConfigurationFile()

            Dim text = IO.File.ReadAllText(file)
            ' None of the secrets may appear in the file as plain text, yet each must load back
            ' intact.
            Assert.All({"Pass-Word_1!", "Priv-Key_2!", "My-Pw_3!", "Other-Pw_4!"}, Sub(secret) Assert.DoesNotContain(secret, text))
            Assert.Equal(Values(main), Values(Helper.LoadConfiguration("Default")))
            Assert.Equal(Values(branch), Values(Helper.LoadConfiguration("Branch")))
            Assert.Equal({"Default", "Branch", "Old"}, Helper.GetConfigNameList())
            Helper.DeleteConfig("Old")
            Assert.Equal({"Default", "Branch"}, Helper.GetConfigNameList())

            ' Payment terms "text,key" are read from appSettings up to the first gap, for any profile.
            Dim doc As New XmlDocument
            doc.Load(file)
            Dim app = doc.SelectSingleNode("//appSettings")
            ' The key text itself contains a comma. The expected result shows that only the last
            ' comma divides text from key.
            Helper.UpdateElement(app, doc, "PaymentTerm_1", "Net 30, EOM,N30", False)
            Helper.UpdateElement(app, doc, "PaymentTerm_2", "COD,C", False)
            ' PaymentTerm_3 is never written, so PaymentTerm_4 lies past the gap and must not be
            ' read.
            Helper.UpdateElement(app, doc, "PaymentTerm_4", "Late,L", False)
            doc.Save(file)
            Assert.Equal({"Net 30, EOM|N30", "COD|C"}, Terms(Helper.ReadPaymentTermsFromConfig()))
            Assert.Equal({"Net 30, EOM|N30", "COD|C"}, Terms(Helper.LoadConfiguration("Branch").PaymentTermLists))
            ' Saving the default profile without payment terms removes them.
            main.IsUsePaymentTerm = False
            Helper.SaveConfiguration(main, "Default")
            Assert.Empty(Helper.ReadPaymentTermsFromConfig())
        End Sub

        <Fact>
        Public Sub KeysMissingFromAnOlderFile_LoadAsTheirDefaults()
            ' This older file has no other keys, holds an unparseable date and gives ItemID an
            ' empty value.
            IO.File.WriteAllText(ConfigFile("Sync.config"), "<configuration><appSettings><add key=""IsInvoiceSummaryOnly"" value=""False"" />" &
                "<add key=""IsTaxIncludedPurchase"" value=""True"" /><add key=""InvoiceUpdateDateTo"" value=""someday"" />" &
                "<add key=""CategoryText"" value=""Sales"" /><add key=""ItemID"" value="""" /></appSettings></configuration>")
            ' The file is named by the second argument, so this reads Sync.config from the config
            ' folder.
            Dim c = Helper.LoadConfiguration("Default", "Sync")
            ' The ItemID value is empty in the file, but it must still load as "ProductIDOnly", as
            ' a missing key would.
            Assert.Equal({"2", "TaxInclusive", "TaxInclusive", "DoNotUse", "", "ProductIDOnly", "podate", ""},
                         {c.InvoiceSummaryOnly, c.TaxPurchaseOption, c.TaxExpenseOption, c.UseCategory, c.CategoryText, c.ItemID, c.PurchaseOrderDateOption, c.VelriRenPublicAPIKey})
            Assert.Equal({True, True, True, True, False}, {c.BillIsReportable, c.IsTaxIncludedExpense, c.IsIncludeInvoice, c.IsIncludeExpense, c.IsIncludeInventory})
            ' The unparseable "someday" must load as yesterday's date.
            Assert.Equal(Today.AddDays(-1), c.InvoiceUpdateDateTo)
        End Sub
    End Class
End Namespace
