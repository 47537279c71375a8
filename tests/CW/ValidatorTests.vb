Imports VelriRen.MyobLiveIntegration.CW

''' <summary>
''' Checks the invoice, purchase and expense validators against a fixed in-memory repository. Each
''' test builds a dataset row from "Column=value" pairs, runs one validation method on it and
''' inspects the row's IsValid and ErrorMessage. ErrorMessage is read as "~~"-separated entries of
''' "code::company::text", and only the codes are compared, in order. Line rules vary with the
''' export option (item against service) and with the add-item and use-location flags; card rules
''' vary with whether cards may be added. A list passed to the invoice line check collects missing
''' item numbers accepted because adding is allowed.
''' </summary>
Public Class ValidatorTests

    ' MYOB as the validators see it: items I1; accounts 4000, 5000, 1300, 6000; job J1;
    ' customer C1; supplier S-V1; employee S-E1.
    Private Class Repository
        Implements IRepository
        ''' <summary>
        ''' Entries are keyed "Kind:Code" so one set serves every Exists method; no Invoice key is
        ''' present, so ExistsInvoice is False for any code.
        ''' </summary>
        Private ReadOnly _records As New HashSet(Of String) From {"Item:I1", "Account:4000", "Account:5000", "Account:1300", "Account:6000",
                                                                    "Job:J1", "Customer:C1", "Supplier:S-V1", "Employee:S-E1"}
        ''' <summary>
        ''' The default string comparer is ordinal and case-sensitive, so "i1" would not match I1.
        ''' </summary>
        Private Function Has(kind As String, code As String) As Boolean
            Return _records.Contains(kind & ":" & code)
        End Function
        Public Function ExistsAccount(Code As String) As Boolean Implements IRepository.ExistsAccount
            Return Has("Account", Code)
        End Function
        Public Function ExistsCustomer(Code As String) As Boolean Implements IRepository.ExistsCustomer
            Return Has("Customer", Code)
        End Function
        Public Function ExistsEmployee(Code As String) As Boolean Implements IRepository.ExistsEmployee
            Return Has("Employee", Code)
        End Function
        Public Function ExistsItem(Code As String) As Boolean Implements IRepository.ExistsItem
            Return Has("Item", Code)
        End Function
        Public Function ExistsJob(Code As String) As Boolean Implements IRepository.ExistsJob
            Return Has("Job", Code)
        End Function
        Public Function ExistsSupplier(Code As String) As Boolean Implements IRepository.ExistsSupplier
            Return Has("Supplier", Code)
        End Function
        Public Function ExistsInvoice(Code As String) As Boolean Implements IRepository.ExistsInvoice
            Return Has("Invoice", Code)
        End Function
    End Class

    Private ReadOnly _repository As New Repository
    ''' <summary>
    ''' TransactionID 1 matches the detail rows, and CompanyName Acme is the second field that
    ''' AssertErrors expects in every error entry.
    ''' </summary>
    Private Const Header As String = "TransactionID=1;DocumentNumber=D1;CompanyName=Acme"
    ''' <summary>
    ''' Every value here exists in the repository, so this line alone passes each check; cases
    ''' override one or two pairs to trigger a rule.
    ''' </summary>
    Private Const ItemLine As String = "TransactionID=1;ItemNumber=I1;AccountNumber=4000;CostAccountNumber=5000;InventoryAccountNumber=1300;JobNumber=J1;LocationID=L1"

    ' Adds a row from "Column=value;..." pairs; later pairs win.
    Private Shared Function Add(Of TRow As DataRow)(table As PSATable(Of TRow), ParamArray specs As String()) As TRow
        Dim row = table.NewRow()
        ' Joining before splitting lets a later pair overwrite an earlier one, e.g. ItemLine then
        ' "ItemNumber=" leaves ItemNumber empty; RemoveEmptyEntries drops the blank an empty spec
        ' leaves.
        For Each pair In String.Join(";", specs).Split(";"c, StringSplitOptions.RemoveEmptyEntries)
            ' "AccountNumber=" splits into the name and "", so the column is set to an empty
            ' string, which the validators treat as missing (V101, V104).
            Dim p = pair.Split("="c)
            ' Columns are set by name, so a misspelt name fails here rather than in the validator.
            row(p(0)) = p(1)
        Next
        table.Rows.Add(row)
        Return row
    End Function

    ' expected: the error codes in order, joined by "~~"; "" for a valid row with no message.
    Private Shared Sub AssertErrors(row As PSARow, expected As String)
        ' An empty expectation requires both a valid row and an empty message.
        If expected = "" Then
            Assert.True(row.IsValid)
            Assert.Equal("", row.ErrorMessage)
            Return
        End If
        Assert.False(row.IsValid)
        ' RemoveEmptyEntries drops the empty piece a trailing "~~" would leave, while splitting on
        ' "::" with None keeps empty fields so they still count toward the three.
        Dim entries = row.ErrorMessage.Split({"~~"}, StringSplitOptions.RemoveEmptyEntries).Select(Function(e) e.Split({"::"}, StringSplitOptions.None)).ToList()
        Assert.All(entries, Sub(p)
                                Assert.Equal(3, p.Length)
                                Assert.Equal("Acme", p(1))
                                Assert.NotEmpty(p(2))
                            End Sub)
        ' Rejoining the codes makes order and repeats matter: "V102~~V108" requires the item error
        ' before the job error.
        Assert.Equal(expected, String.Join("~~", entries.Select(Function(p) p(0))))
    End Sub

    ''' <summary>
    ''' Item sales: empty item V101, unknown item V102, unknown job V108, empty location V103 only
    ''' when isUseLocation is True, and unknown sales, cost and inventory accounts V105, V106, V107;
    ''' an empty sales account beside a bad inventory account gives only V107. Service sales ignore
    ''' item and location, with V104 for an empty account.
    ''' </summary>
    <Theory>
    <InlineData(Enums.InvoiceExportOptions.ItemSales, "", False, True, "")>
    <InlineData(Enums.InvoiceExportOptions.ItemSales, "ItemNumber=", False, False, "V101")>
    <InlineData(Enums.InvoiceExportOptions.ItemSales, "ItemNumber=I9;JobNumber=J9", False, False, "V102~~V108")>
    <InlineData(Enums.InvoiceExportOptions.ItemSales, "LocationID=", False, True, "V103")>
    <InlineData(Enums.InvoiceExportOptions.ItemSales, "LocationID=", False, False, "")>
    <InlineData(Enums.InvoiceExportOptions.ItemSales, "AccountNumber=9", False, False, "V105")>
    <InlineData(Enums.InvoiceExportOptions.ItemSales, "CostAccountNumber=9", False, False, "V106")>
    <InlineData(Enums.InvoiceExportOptions.ItemSales, "InventoryAccountNumber=9;AccountNumber=", False, False, "V107")>
    <InlineData(Enums.InvoiceExportOptions.ServiceSales, "ItemNumber=I9;LocationID=", False, True, "")>
    <InlineData(Enums.InvoiceExportOptions.ServiceSales, "AccountNumber=", False, False, "V104")>
    <InlineData(Enums.InvoiceExportOptions.ServiceSales, "AccountNumber=9;JobNumber=J9", False, False, "V105~~V108")>
    Public Sub InvoiceLineRules(exportOption As Enums.InvoiceExportOptions, spec As String, isAddItem As Boolean, isUseLocation As Boolean, expected As String)
        Dim ds As New PSAInvoice
        Add(ds.Transaction, Header)
        Dim line = Add(ds.TransactionDetail, ItemLine, spec)
        Dim newItems As New List(Of String)
        ' isAddItem is False in every case, so nothing is collected in newItems.
        Call New PSAInvoiceValidator().TransactionDetailValidation(line, _repository, exportOption, isAddItem, isUseLocation, newItems)
        AssertErrors(line, expected)
        Assert.Empty(newItems)
    End Sub

    <Fact>
    Public Sub MissingItemsPassAndAreListedWhenItemCardsMayBeAdded()
        Dim ds As New PSAInvoice
        Add(ds.Transaction, Header)
        Dim newItems As New List(Of String)
        Dim validator As New PSAInvoiceValidator
        ' With isAddItem True the missing I9 passes twice and is listed once, and I1, which
        ' exists, is not listed, giving {"I9"}.
        For Each number In {"I9", "I9", "I1"}
            Dim line = Add(ds.TransactionDetail, ItemLine, "ItemNumber=" & number)
            validator.TransactionDetailValidation(line, _repository, Enums.InvoiceExportOptions.ItemSales, True, False, newItems)
            AssertErrors(line, "")
        Next
        Assert.Equal({"I9"}, newItems)
        Dim purchase As New PSAInventory
        Add(purchase.PurchaseTransaction, Header)
        Dim pline = Add(purchase.PurchaseDetail, ItemLine, "ItemNumber=I9")
        ' The purchase check takes the add-item flag but no list; a missing item still passes when
        ' the flag is True.
        Call New PSAInventoryValidator().TransactionDetailValidation(pline, _repository, Enums.PurchaseExportOptions.ItemPurchases, True)
        AssertErrors(pline, "")
    End Sub

    ''' <summary>
    ''' Item purchases check the item and inventory account (V102, V107); service purchases ignore
    ''' the item and check the account and job (V104, V108).
    ''' </summary>
    <Theory>
    <InlineData(Enums.PurchaseExportOptions.ItemPurchases, "", "")>
    <InlineData(Enums.PurchaseExportOptions.ItemPurchases, "ItemNumber=I9;InventoryAccountNumber=9", "V102~~V107")>
    <InlineData(Enums.PurchaseExportOptions.ServicePurchases, "ItemNumber=I9;AccountNumber=6000", "")>
    <InlineData(Enums.PurchaseExportOptions.ServicePurchases, "AccountNumber=;JobNumber=J9", "V104~~V108")>
    Public Sub PurchaseLineRules(exportOption As Enums.PurchaseExportOptions, spec As String, expected As String)
        Dim ds As New PSAInventory
        Add(ds.PurchaseTransaction, Header)
        Dim line = Add(ds.PurchaseDetail, ItemLine, spec)
        Call New PSAInventoryValidator().TransactionDetailValidation(line, _repository, exportOption, False)
        AssertErrors(line, expected)
    End Sub

    <Theory>
    <InlineData("AccountNumber=6000;JobNumber=J1", "")>
    <InlineData("AccountNumber=", "V104")>
    <InlineData("AccountNumber=9;JobNumber=J9", "V105~~V108")>
    Public Sub ExpenseLineRules(spec As String, expected As String)
        Dim ds As New PSAExpense
        Add(ds.ExpenseTransaction, Header)
        ' The expense line has only TransactionID besides the spec, so in the second case
        ' JobNumber is never set and only V104 results.
        Dim line = Add(ds.ExpenseDetail, "TransactionID=1", spec)
        Call New PSAExpenseValidator().TransactionDetailValidation(line, _repository)
        AssertErrors(line, expected)
    End Sub

    ' Cards: invoice header and customer by CustomerID; expense and purchase headers by CardID;
    ' vendors by the prefix "S-" and VendorID. Expense cards may be supplier or employee cards.
    <Theory>
    <InlineData("Invoice", "CustomerID=C1;JobNumber=J1", False, "")>
    <InlineData("Invoice", "CustomerID=", True, "V109")>
    <InlineData("Invoice", "CustomerID=C9;JobNumber=J9", False, "V110")>
    <InlineData("Invoice", "CustomerID=C9", True, "")>
    <InlineData("Customer", "CustomerID=C9", False, "V110")>
    <InlineData("Customer", "CustomerID=C9", True, "")>
    <InlineData("Expense", "CardID=S-E1", False, "")>
    <InlineData("Expense", "CardID=S-X", False, "V111")>
    <InlineData("ExpenseVendor", "VendorID=V1", False, "")>
    <InlineData("ExpenseVendor", "VendorID=X", False, "V111")>
    <InlineData("ExpenseVendor", "VendorID=X", True, "")>
    <InlineData("Purchase", "CardID=S-E1", False, "V111")>
    <InlineData("Purchase", "CardID=S-X", True, "")>
    <InlineData("PurchaseVendor", "VendorID=V1", False, "")>
    <InlineData("PurchaseVendor", "VendorID=E1", False, "V111")>
    <InlineData("PurchaseVendor", "VendorID=", True, "V109")>
    Public Sub CardRules(kind As String, spec As String, isAdd As Boolean, expected As String)
        ' Each branch builds the row and runs the one card check for that kind, so row is always
        ' assigned before AssertErrors.
        Dim row As PSARow
        Select Case kind
            Case "Invoice", "Customer"
                Dim ds As New PSAInvoice
                If kind = "Invoice" Then
                    row = Add(ds.Transaction, Header, spec)
                    ' Invoice header: C9 passes when adding is allowed and gives V110 without it,
                    ' while the unknown job J9 adds no code; an empty CustomerID is V109 even when
                    ' adding is allowed.
                    Call New PSAInvoiceValidator().TransactionValidation(row, _repository, isAdd)
                Else
                    row = Add(ds.Customer, "CompanyName=Acme", spec)
                    ' A customer row follows the same rule as the header's customer: C9 gives V110
                    ' unless cards may be added.
                    Call New PSAInvoiceValidator().CustomerValidation(row, _repository, isAdd)
                End If
            Case "Expense", "ExpenseVendor"
                Dim ds As New PSAExpense
                If kind = "Expense" Then
                    row = Add(ds.ExpenseTransaction, Header, spec)
                    ' The expense card S-E1 passes as an employee card, while S-X matches no card
                    ' and gives V111.
                    Call New PSAExpenseValidator().TransactionValidation(row, _repository, isAdd)
                Else
                    row = Add(ds.Vendor, "CompanyName=Acme", spec)
                    ' The prefix is joined to VendorID before the lookup, so V1 is found as S-V1,
                    ' and X, searched as S-X, fails unless adding is allowed.
                    Call New PSAExpenseValidator().VendorValidation(row, _repository, "S-", isAdd)
                End If
            Case Else
                Dim ds As New PSAInventory
                If kind = "Purchase" Then
                    row = Add(ds.PurchaseTransaction, Header, spec)
                    ' Purchase headers accept only supplier cards: S-E1, an employee card, gives
                    ' V111, and S-X passes only because adding is allowed.
                    Call New PSAInventoryValidator().TransactionValidation(row, _repository, isAdd)
                Else
                    row = Add(ds.Vendor, "CompanyName=Acme", spec)
                    ' E1 becomes S-E1, an employee card, so it gives V111; an empty VendorID gives
                    ' V109 even with adding allowed.
                    Call New PSAInventoryValidator().VendorValidation(row, _repository, "S-", isAdd)
                End If
        End Select
        AssertErrors(row, expected)
    End Sub

    <Fact>
    Public Sub RepeatedValidationKeepsOneEntryPerError()
        Dim ds As New PSAInvoice
        Dim customer = Add(ds.Customer, "CompanyName=Acme;CustomerID=C9")
        Dim validator As New PSAInvoiceValidator
        validator.CustomerValidation(customer, _repository, False)
        ' The second pass leaves one V110 entry rather than two, so validation can be rerun on a
        ' row without doubling its errors.
        validator.CustomerValidation(customer, _repository, False)
        AssertErrors(customer, "V110")
    End Sub
End Class
