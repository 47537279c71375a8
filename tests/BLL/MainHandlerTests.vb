Imports VelriRen.MyobLiveIntegration.BLL
Imports VelriRen.MyobLiveIntegration.BLL.FormHandlers
Imports VelriRen.MyobLiveIntegration.CW

Namespace BLL
    <Collection("Environment")>
    Public Class MainHandlerTests
        Inherits BllEnvironment

        <Fact>
        Public Sub RetrieveDataFromCW_FetchesTheBatchAndMarksWhatMyobLacks()
            ' MYOB lacks item LIC, customer C2 and account 6-1000, and already has invoice INV-10002.
            Library.Write("Inventory.Item", "[{'Number':'CONS'},{'Number':'LAPTOP'}]")
            ' These records are what the checks below find in MYOB; the accounts, job and cards
            ' written here decide which lines and cards pass.
            Library.Write("GeneralLedger.Account", "[{'DisplayID':'4-1000'},{'DisplayID':'4-2000'},{'DisplayID':'4-3000'}]")
            Library.Write("GeneralLedger.Job", "[{'Number':'J100 - Website'}]")
            Library.Write("Contact.Customer", "[{'DisplayID':'BLUESKYHOLDINGS01'}]")
            Library.Write("Contact.Supplier", "[{'DisplayID':'OFFICESUPPLIES01'},{'DisplayID':'E7'}]")
            Library.Write("Sale.Invoice.Service", "[{'Number':'INV-10002','Date':'2024-01-02T00:00:00'}]")
            Dim profile = Settings()
            ' InvoiceLookup is switched on and the profile is saved under the name Shop, which
            ' RetrieveDataFromCW receives as its last argument.
            profile.InvoiceLookup = True
            Helper.SaveConfiguration(profile, "Shop")

            Dim handler As New MainHandler()
            ' One call fills the invoice, expense and inventory datasets and marks their rows
            ' against MYOB in the same pass.
            Dim batch = handler.RetrieveDataFromCW(#3/31/2024#, True, True, True, Enums.InvoiceExportOptions.ItemSales, Enums.ExpenseExportOptions.ServicePurchases,
                                                   Enums.PurchaseExportOptions.ItemPurchases, Folder, log4net.LogManager.GetLogger("BLL"), "Shop")

            Dim invoices = batch.InvoiceDataset
            ' A document is invalid when any of its checks fails: INV-10001 through its LIC line,
            ' INV-10002 through customer C2 and its existing number.
            Assert.Equal({"INV-10001 False", "INV-10002 False"}, invoices.Transaction.Select(Function(t) t.DocumentNumber & " " & t.IsValid))
            Assert.Equal({"CONS True", "LIC False"}, invoices.Transaction(0).GetChildRows("Transaction_TransactionDetail").Cast(Of PSAInvoice.TransactionDetailRow).
                         Select(Function(l) l.ItemNumber & " " & l.IsValid))
            Assert.Equal({"BLUESKYHOLDINGS01 True", "C2 False"}, invoices.Customer.Select(Function(c) c.CustomerID & " " & c.IsValid))
            ' The expense fails on account 6-1000, while the purchase passes because nothing it
            ' refers to is missing from the records written above.
            Assert.False(batch.ExpenseDataset.ExpenseTransaction(0).IsValid)
            Assert.True(batch.InventoryDataset.PurchaseTransaction(0).IsValid)
            ' Exceptions follow the batch order, invoices before expenses, and a document with two
            ' faults gets two entries; Code is trimmed before comparing.
            Assert.Equal({"INV-10001 V102 Blue Sky Holdings: Item 'LIC' does not exist in MYOB and may not be added.",
                          "INV-10002 V110 Red Co: Customer card 'C2' does not exist in MYOB and may not be added.",
                          "INV-10002 ERRT020 Red Co: Invoice Number 'INV-10002' already exists in MYOB.",
                          "EXP-1 V105 Ann Lee: Expense account '6-1000' does not exist in MYOB."},
                         handler.ImportExceptions.Select(Function(e) String.Format("{0} {1} {2}: {3}", e.ID, e.Code.Trim(), e.Name, e.Text)))
        End Sub
    End Class
End Namespace
