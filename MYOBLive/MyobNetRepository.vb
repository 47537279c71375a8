Imports log4net
Imports MYOB.AccountRight.SDK
Imports VelriRen.MyobLiveIntegration.MYOBLive.Entities
Imports V2 = MYOB.AccountRight.SDK.Contracts.Version2
Imports Svc = MYOB.AccountRight.SDK.Services

''' <summary>
''' Reads from and writes to one company file through the SDK: the lookups the validation and the
''' export need, the payments and credits the import reads back, and the export of a queue.
''' </summary>
Public Class MyobNetRepository

    Public Class ExportProgressEventArgs
        Inherits EventArgs
        Public Property Percentage As Integer
        Public Property Message As String
    End Class

    Public Event ExportProgressUpdated(sender As Object, e As ExportProgressEventArgs)

    Public Property Logger As ILog

    Private ReadOnly _properties As MyobNetConnectionProperties

    ' The SDK service that reads and writes each contract.
    Private Shared ReadOnly ServiceTypes As New Dictionary(Of Type, Type) From {
        {GetType(V2.GeneralLedger.Account), GetType(Svc.GeneralLedger.AccountService)},
        {GetType(V2.GeneralLedger.TaxCode), GetType(Svc.GeneralLedger.TaxCodeService)},
        {GetType(V2.GeneralLedger.Job), GetType(Svc.GeneralLedger.JobService)},
        {GetType(V2.Contact.Customer), GetType(Svc.Contact.CustomerService)},
        {GetType(V2.Contact.Supplier), GetType(Svc.Contact.SupplierService)},
        {GetType(V2.Contact.Employee), GetType(Svc.Contact.EmployeeService)},
        {GetType(V2.Inventory.Item), GetType(Svc.Inventory.ItemService)},
        {GetType(V2.Sale.Invoice), GetType(Svc.Sale.InvoiceService)},
        {GetType(V2.Sale.ItemInvoice), GetType(Svc.Sale.ItemInvoiceService)},
        {GetType(V2.Sale.ServiceInvoice), GetType(Svc.Sale.ServiceInvoiceService)},
        {GetType(V2.Sale.ItemOrder), GetType(Svc.Sale.ItemOrderService)},
        {GetType(V2.Sale.ServiceOrder), GetType(Svc.Sale.ServiceOrderService)},
        {GetType(V2.Sale.ItemQuote), GetType(Svc.Sale.ItemQuoteService)},
        {GetType(V2.Sale.ServiceQuote), GetType(Svc.Sale.ServiceQuoteService)},
        {GetType(V2.Sale.CustomerPayment), GetType(Svc.Sale.CustomerPaymentService)},
        {GetType(V2.Sale.CreditSettlement), GetType(Svc.Sale.CreditSettlementService)},
        {GetType(V2.Purchase.ItemBill), GetType(Svc.Purchase.ItemBillService)},
        {GetType(V2.Purchase.ServiceBill), GetType(Svc.Purchase.ServiceBillService)},
        {GetType(V2.Purchase.ItemPurchaseOrder), GetType(Svc.Purchase.ItemPurchaseOrderService)},
        {GetType(V2.Purchase.ServicePurchaseOrder), GetType(Svc.Purchase.ServicePurchaseOrderService)}}

    Public Sub New(properties As MyobNetConnectionProperties)
        _properties = properties
    End Sub

    Public Function GetCompanyDetails(companyFile As Contracts.CompanyFile) As Contracts.Company
        Return New Svc.CompanyService(_properties.Configuration, _properties.KeyService).Get(companyFile, _properties.Credentials)
    End Function

#Region "Lookups"

    Public Function ExistAccount(displayId As String) As Boolean
        Return Find(Of V2.GeneralLedger.Account)(Eq("DisplayID", displayId)).Any()
    End Function

    Public Function ExistCustomer(displayId As String) As Boolean
        Return Find(Of V2.Contact.Customer)(Eq("DisplayID", displayId)).Any()
    End Function

    Public Function ExistEmployee(displayId As String) As Boolean
        Return Find(Of V2.Contact.Employee)(Eq("DisplayID", displayId)).Any()
    End Function

    Public Function ExistSupplier(displayId As String) As Boolean
        Return Find(Of V2.Contact.Supplier)(Eq("DisplayID", displayId)).Any()
    End Function

    Public Function ExistItem(number As String) As Boolean
        Return Find(Of V2.Inventory.Item)(Eq("Number", number)).Any()
    End Function

    Public Function ExistJob(number As String) As Boolean
        Return Find(Of V2.GeneralLedger.Job)(Eq("Number", number)).Any()
    End Function

    ''' <summary>Whether a sale invoice of any kind has this number.</summary>
    Public Function ExistInvoice(number As String) As Boolean
        Return Find(Of V2.Sale.Invoice)(Eq("Number", number)).Any()
    End Function

    ''' <summary>The item card with this number, or Nothing.</summary>
    Public Function GetItem(number As String) As V2.Inventory.Item
        Return Find(Of V2.Inventory.Item)(Eq("Number", number)).FirstOrDefault()
    End Function

    ''' <summary>A link to the account with this display id (e.g. 4-1000), or Nothing when there is none.</summary>
    Public Function GetAccountLink(displayId As String) As V2.GeneralLedger.AccountLink
        Dim account = Find(Of V2.GeneralLedger.Account)(Eq("DisplayID", displayId)).FirstOrDefault()
        If account Is Nothing Then Return Nothing
        Return New V2.GeneralLedger.AccountLink With {.UID = account.UID, .URI = account.URI, .DisplayID = account.DisplayID, .Name = account.Name}
    End Function

    ''' <summary>A link to the tax code with this code (e.g. GST), or Nothing when there is none.</summary>
    Public Function GetTaxCodeLink(code As String) As V2.GeneralLedger.TaxCodeLink
        Dim taxCode = Find(Of V2.GeneralLedger.TaxCode)(Eq("Code", code)).FirstOrDefault()
        If taxCode Is Nothing Then Return Nothing
        Return New V2.GeneralLedger.TaxCodeLink With {.UID = taxCode.UID, .URI = taxCode.URI, .Code = taxCode.Code}
    End Function

    ''' <summary>A link to the job with this number, or Nothing when there is none.</summary>
    Public Function GetJobLink(number As String) As V2.GeneralLedger.JobLink
        Dim job = Find(Of V2.GeneralLedger.Job)(Eq("Number", number)).FirstOrDefault()
        If job Is Nothing Then Return Nothing
        Return New V2.GeneralLedger.JobLink With {.UID = job.UID, .URI = job.URI, .Number = job.Number, .Name = job.Name}
    End Function

    ''' <summary>A link to the item card with this number, or Nothing when there is none.</summary>
    Public Function GetItemLink(number As String) As V2.Inventory.ItemLink
        Dim item = GetItem(number)
        If item Is Nothing Then Return Nothing
        Return New V2.Inventory.ItemLink With {.UID = item.UID, .URI = item.URI, .Number = item.Number, .Name = item.Name}
    End Function

    ''' <summary>The customer, supplier or employee card (T) with this display id, or Nothing.</summary>
    Public Function GetCard(Of T As V2.Contact.Contact)(displayId As String) As T
        Return Find(Of T)(Eq("DisplayID", displayId)).FirstOrDefault()
    End Function

    ''' <summary>A link to the customer card with this display id, or Nothing when there is none.</summary>
    Public Function GetCustomerLink(displayId As String) As V2.Contact.CustomerLink
        Return CardLink(Of V2.Contact.CustomerLink)(GetCard(Of V2.Contact.Customer)(displayId))
    End Function

    ''' <summary>A link to the supplier card, or else the employee card (expenses may go to one), with this display id; Nothing when neither exists.</summary>
    Public Function GetSupplierLink(displayId As String) As V2.Contact.SupplierLink
        Return CardLink(Of V2.Contact.SupplierLink)(If(CType(GetCard(Of V2.Contact.Supplier)(displayId), V2.Contact.Contact), GetCard(Of V2.Contact.Employee)(displayId)))
    End Function

    Private Shared Function CardLink(Of T As {V2.Contact.CardLink, New})(card As V2.Contact.Contact) As T
        If card Is Nothing Then Return Nothing
        Return New T With {.UID = card.UID, .URI = card.URI, .DisplayID = card.DisplayID,
            .Name = If(card.IsIndividual, (card.FirstName & " " & card.LastName).Trim(), card.CompanyName)}
    End Function

#End Region

#Region "Sales read back"

    ''' <summary>
    ''' The sale invoices with these numbers. Each number is also looked up zero-padded to eight
    ''' characters, the form MYOB numbers its invoices in, so "123" finds "00000123".
    ''' </summary>
    Public Function LoadMYOBSalesInvoice(numbers As List(Of String)) As List(Of V2.Sale.Invoice)
        Return numbers.SelectMany(Function(n) {n, n.PadLeft(8, "0"c)}).Distinct().
            SelectMany(Function(n) Find(Of V2.Sale.Invoice)(Eq("Number", n))).ToList()
    End Function

    ''' <summary>The sale invoices with these UIDs; UIDs MYOB no longer knows are left out.</summary>
    Public Function LoadMYOBSalesInvoice(uids As List(Of Guid)) As List(Of V2.Sale.Invoice)
        Return uids.SelectMany(Function(uid) Find(Of V2.Sale.Invoice)(String.Format("UID eq guid'{0}'", uid))).ToList()
    End Function

    ''' <summary>The lines of the customer payments dated from DateFrom to DateTo inclusive.</summary>
    Public Function LoadMyobCustomerPaymentLines(dateFrom As Date, dateTo As Date) As List(Of V2.Sale.CustomerPaymentLine)
        Return Find(Of V2.Sale.CustomerPayment)(DateRange(dateFrom, dateTo)).SelectMany(Function(p) p.Lines).ToList()
    End Function

    ''' <summary>The credit settlements dated from DateFrom to DateTo inclusive.</summary>
    Public Function LoadMYOBCreditSettlement(dateFrom As Date, dateTo As Date) As List(Of V2.Sale.CreditSettlement)
        Return Find(Of V2.Sale.CreditSettlement)(DateRange(dateFrom, dateTo)).ToList()
    End Function

#End Region

    ''' <summary>
    ''' Sends the queued records in order, inserting new ones and updating the others. A record MYOB
    ''' refuses is reported in the result and the export goes on with the next.
    ''' </summary>
    Public Function ExportQueue(queue As MyobExportQueue) As ExportResult
        Dim result As New ExportResult
        Dim count = queue.Items.Count
        For Each item In queue.Items
            Dim record As New ExportRecordResult With {.Item = item}
            Dim name = String.Format("{0} '{1}'", item.Entity.GetType().Name, item.Key)
            Try
                Dim service As Object = CreateService(item.Entity.GetType())
                If item.IsNew Then
                    record.Uri = service.Insert(_properties.CompanyFile, item.Entity, _properties.Credentials)
                Else
                    record.Uri = service.Update(_properties.CompanyFile, item.Entity, _properties.Credentials)
                End If
                Logger?.InfoFormat("{0} {1} in MYOB.", name, If(item.IsNew, "added", "updated"))
            Catch ex As Exception
                record.ErrorMessage = ex.Message
                Logger?.ErrorFormat("{0} not exported: {1}", name, ex.Message)
            End Try
            result.Records.Add(record)
            RaiseEvent ExportProgressUpdated(Me, New ExportProgressEventArgs With {
                .Percentage = result.Records.Count * 100 \ count,
                .Message = String.Format("{0} {1} ({2} of {3}).", name, If(record.Success, "exported", "failed"), result.Records.Count, count)})
        Next
        Return result
    End Function

    Private Function CreateService(entityType As Type) As Object
        Dim serviceType As Type = Nothing
        If Not ServiceTypes.TryGetValue(entityType, serviceType) Then
            Throw New NotSupportedException(String.Format("No MYOB service takes a {0}.", entityType.Name))
        End If
        Return Activator.CreateInstance(serviceType, _properties.Configuration, _properties.KeyService)
    End Function

    ''' <summary>The records of type T the OData filter selects.</summary>
    Private Function Find(Of T)(filter As String) As T()
        Dim service = DirectCast(CreateService(GetType(T)), Svc.ReadableRangeService(Of T))
        Return service.GetRange(_properties.CompanyFile, "$filter=" & filter, _properties.Credentials).Items
    End Function

    Private Shared Function Eq(path As String, value As String) As String
        Return String.Format("{0} eq '{1}'", path, If(value, "").Replace("'", "''"))
    End Function

    Private Shared Function DateRange(dateFrom As Date, dateTo As Date) As String
        Return String.Format("Date ge datetime'{0:s}' and Date le datetime'{1:s}'", dateFrom, dateTo)
    End Function
End Class
