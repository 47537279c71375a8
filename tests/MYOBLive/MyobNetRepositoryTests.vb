Imports MYOB.AccountRight.SDK.Contracts.Version2
Imports VelriRen.MyobLiveIntegration.MYOBLive

''' <summary>
''' Exercises MyobNetRepository over a seeded MyobTestLibrary. NewLibrary writes one JSON resource
''' per MYOB collection, and shared Guids tie the payment lines to the item invoice and the credit
''' settlements to the service invoice. Each test builds a repository on that library and checks
''' lookups, invoice loading, date-filtered payments and settlements, and queued exports. The
''' Environment collection keeps these tests from running in parallel with the other class that sets
''' the process-wide MYOB_LIBRARY_PATH, and each Using block disposes the library so the variable is
''' restored.
''' </summary>
<Collection("Environment")>
Public Class MyobNetRepositoryTests

    ''' <summary>
    ''' Shared, so all tests see the same values: Paid is the UID of invoice 00000123 that payment
    ''' lines apply to, Credited is INV-9 that settlements apply to, and Widget is the item UID
    ''' GetItem must return.
    ''' </summary>
    Private Shared ReadOnly Paid As Guid = Guid.NewGuid(), Credited As Guid = Guid.NewGuid(), Widget As Guid = Guid.NewGuid()

    Private Shared Function NewLibrary() As MyobTestLibrary
        Dim library As New MyobTestLibrary()
        library.Write("GeneralLedger.Account", "[{'UID':'" & Guid.NewGuid().ToString() & "','DisplayID':'4-1000','Name':'Sales'}]")
        library.Write("GeneralLedger.TaxCode", "[{'UID':'" & Guid.NewGuid().ToString() & "','Code':'GST'}]")
        library.Write("GeneralLedger.Job", "[{'Number':'J100'}]")
        library.Write("Contact.Customer", "[{'DisplayID':'C001','CompanyName':'Acme'}]")
        library.Write("Contact.Supplier", "[{'DisplayID':'S001'}]")
        library.Write("Contact.Employee", "[{'DisplayID':'E001'}]")
        library.Write("Inventory.Item", "[{'UID':'" & Widget.ToString() & "','Number':'WIDGET','Name':'Widget'}]")
        ' The item invoice number is zero-padded so the by-number load can be tested with the
        ' short form 123.
        library.Write("Sale.Invoice.Item", "[{'UID':'" & Paid.ToString() & "','Number':'00000123','Date':'2026-01-05T00:00:00','Customer':{'Name':'Acme'}}]")
        library.Write("Sale.Invoice.Service", "[{'UID':'" & Credited.ToString() & "','Number':'INV-9','Date':'2026-01-06T00:00:00'}]")
        ' Payments and settlements on both edges of January 2026 and just outside it.
        library.Write("Sale.CustomerPayment", "[" & Payment("2025-12-31", 1) & "," & Payment("2026-01-01", 2) & "," &
                      Payment("2026-01-31", 3) & "," & Payment("2026-02-01", 4) & "]")
        ' Of the three settlements, only CR2 is dated inside January 2026, and each applies 5 to
        ' the Credited invoice.
        library.Write("Sale.CreditSettlement", "[" & Settlement("2025-12-31", "CR1") & "," & Settlement("2026-01-31", "CR2") & "," &
                      Settlement("2026-02-01", "CR3") & "]")
        Return library
    End Function

    ''' <summary>
    ''' Builds one payment whose single line applies amount to the Paid invoice, so the amount tells
    ''' which dated payment came back: 1 for 2025-12-31 through 4 for 2026-02-01.
    ''' </summary>
    Private Shared Function Payment([date] As String, amount As Integer) As String
        Return "{'Date':'" & [date] & "T00:00:00','Lines':[{'Type':'Invoice','UID':'" & Paid.ToString() & "','AmountApplied':" & amount & "}]}"
    End Function

    ''' <summary>
    ''' Builds one settlement whose line points its Sale at the Credited invoice, identified by its
    ''' number.
    ''' </summary>
    Private Shared Function Settlement([date] As String, number As String) As String
        Return "{'Number':'" & number & "','Date':'" & [date] & "T00:00:00','Lines':[{'Sale':{'UID':'" & Credited.ToString() & "'},'AmountApplied':5}]}"
    End Function

    <Fact>
    Public Sub Lookups_FindRecordsByDisplayIdOrNumber()
        Using library = NewLibrary()
            Dim repository = library.Repository()
            Assert.True(repository.ExistAccount("4-1000") AndAlso repository.ExistCustomer("C001") AndAlso repository.ExistEmployee("E001") AndAlso
                        repository.ExistItem("WIDGET") AndAlso repository.ExistJob("J100") AndAlso repository.ExistSupplier("S001"))
            ' Each negative case uses an id that exists in a different collection, so a lookup
            ' that searched every card type would fail here.
            Assert.False(repository.ExistAccount("4-2000") OrElse repository.ExistCustomer("S001") OrElse repository.ExistEmployee("C001") OrElse
                         repository.ExistItem("GADGET") OrElse repository.ExistJob("J200") OrElse repository.ExistSupplier("E001"))
            ' Item and service invoices alike, by their exact number.
            Assert.True(repository.ExistInvoice("00000123") AndAlso repository.ExistInvoice("INV-9"))
            ' ExistInvoice needs the exact number, so the unpadded 123 is rejected even though
            ' LoadMYOBSalesInvoice below accepts it.
            Assert.False(repository.ExistInvoice("123"))
            Assert.Equal(Widget, repository.GetItem("WIDGET").UID)
            Assert.Null(repository.GetItem("GADGET"))
            Assert.Equal("Sales", repository.GetAccountLink("4-1000").Name)
            Assert.Null(repository.GetAccountLink("4-2000"))
            Assert.Equal("GST", repository.GetTaxCodeLink("GST").Code)
            ' The tax code UID was a random Guid, so the test can only check that it is not empty.
            Assert.NotEqual(Guid.Empty, repository.GetTaxCodeLink("GST").UID)
            Assert.Null(repository.GetTaxCodeLink("FRE"))
        End Using
    End Sub

    <Fact>
    Public Sub LoadMYOBSalesInvoice_ByNumberAlsoFindsZeroPaddedNumbers_ByUidLeavesUnknownOut()
        Using library = NewLibrary()
            Dim repository = library.Repository()
            ' 123 should find the padded 00000123, INV-9 matches exactly, and 404 matches nothing
            ' and is dropped.
            Dim byNumber = repository.LoadMYOBSalesInvoice(New List(Of String) From {"123", "INV-9", "404"})
            ' Sorting makes the comparison independent of the order the repository returns
            ' invoices in.
            Assert.Equal({"00000123", "INV-9"}, byNumber.Select(Function(i) i.Number).OrderBy(Function(n) n))
            ' The random Guid matches no invoice and is left out, so only INV-9 comes back.
            Dim byUid = repository.LoadMYOBSalesInvoice(New List(Of Guid) From {Credited, Guid.NewGuid()})
            Assert.Equal("INV-9", Assert.Single(byUid).Number)
        End Using
    End Sub

    <Fact>
    Public Sub PaymentLinesAndCreditSettlements_OnlyThoseDatedInTheRange()
        Using library = NewLibrary()
            Dim repository = library.Repository()
            ' Both range ends are inclusive: amounts 2 and 3 are the payments dated on 1 and 31
            ' January, while 1 and 4 fall one day outside.
            Dim lines = repository.LoadMyobCustomerPaymentLines(#2026-01-01#, #2026-01-31#)
            Assert.Equal({2D, 3D}, lines.Select(Function(l) l.AmountApplied).OrderBy(Function(a) a))
            Assert.All(lines, Sub(l) Assert.Equal(Paid, l.UID))
            Dim settlements = repository.LoadMYOBCreditSettlement(#2026-01-01#, #2026-01-31#)
            Assert.Equal("CR2", Assert.Single(settlements).Number)
            Assert.Equal(Credited, settlements(0).Lines(0).Sale.UID)
        End Using
    End Sub

    <Fact>
    Public Sub ExportQueue_InsertsAndUpdatesInOrder_ReportsEachRecordAndGoesOnAfterAFailure()
        Using library = NewLibrary()
            Dim repository = library.Repository()
            Dim widgetCard = repository.GetItem("WIDGET")
            widgetCard.Name = "Widget v2"
            ' Four records in order: a new item insert, an update of a UID the library does not
            ' hold, a service invoice insert, and a real update of the widget card.
            Dim queue As New MyobExportQueue()
            queue.Add("NEWITEM", New Inventory.Item With {.Number = "NEWITEM", .Name = "New item"}, True)
            queue.Add("GHOST", New Inventory.Item With {.UID = Guid.NewGuid(), .Number = "GHOST"}, False)
            queue.Add("00000124", New Sale.ServiceInvoice With {.Number = "00000124", .Date = #2026-01-20#}, True)
            queue.Add("WIDGET", widgetCard, False)
            ' GetItem hands back the very object that was queued under that key.
            Assert.Same(queue.Items(0), queue.GetItem("NEWITEM"))
            ' The asserted answer for the queued invoice key is False, while GetItem above found
            ' the queued item key.
            Assert.False(queue.IsItemInQueue("00000124"))

            Dim progress As New List(Of MyobNetRepository.ExportProgressEventArgs)
            ' The handler keeps every event in the order it is raised, so percentages and messages
            ' can be matched to records by index.
            AddHandler repository.ExportProgressUpdated, Sub(sender, e) progress.Add(e)
            Dim result = repository.ExportQueue(queue)

            ' With four records, each one raises one event in 25 percent steps, including the
            ' failed second record whose message names GHOST.
            Assert.Equal({25, 50, 75, 100}, progress.Select(Function(p) p.Percentage))
            Assert.Contains("GHOST", progress(1).Message)
            ' Records line up one to one with queue.Items, and the failure at index 1 does not
            ' stop the records at indexes 2 and 3.
            Assert.Equal(queue.Items, result.Records.Select(Function(r) r.Item))
            Assert.Equal({True, False, True, True}, result.Records.Select(Function(r) r.Success))
            Assert.Contains("Not Found", result.Records(1).ErrorMessage)
            Assert.True(result.HasErrors)
            ' The insert's Uri ends with the UID the library now holds for NEWITEM.
            Assert.EndsWith(repository.GetItem("NEWITEM").UID.ToString(), result.Records(0).Uri)
            Assert.True(repository.ExistInvoice("00000124"))
            Assert.Equal("Widget v2", repository.GetItem("WIDGET").Name)
            ' The failed update left no GHOST item behind.
            Assert.False(repository.ExistItem("GHOST"))
        End Using
    End Sub
End Class
