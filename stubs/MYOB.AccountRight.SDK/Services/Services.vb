' Stands in for MYOB's AccountRight SDK: one service per resource the project reads or writes, named by its path.
' The parent resource Sale/Invoice reads every kind of sale invoice.
Imports V2Sale = MYOB.AccountRight.SDK.Contracts.Version2.Sale
Imports V2Purchase = MYOB.AccountRight.SDK.Contracts.Version2.Purchase
Imports V2Contact = MYOB.AccountRight.SDK.Contracts.Version2.Contact
Imports V2Inventory = MYOB.AccountRight.SDK.Contracts.Version2.Inventory
Imports V2GeneralLedger = MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger

Namespace Services.Sale

    ''' <summary>
    ''' Like every service in this file, this one only fixes its route and leaves each call to the
    ''' in-process ApiServer; the real AccountRight SDK's services send HTTP requests for the route
    ''' to the AccountRight API instead.
    ''' </summary>
    Public Class InvoiceService : Inherits ReadableRangeService(Of V2Sale.Invoice)
        Public Sub New(configuration As ApiConfiguration, Optional keyService As IOAuthKeyService = Nothing)
            MyBase.New(configuration, keyService, "Sale/Invoice")
        End Sub
    End Class

    Public Class ItemInvoiceService : Inherits MutableService(Of V2Sale.ItemInvoice)
        Public Sub New(configuration As ApiConfiguration, Optional keyService As IOAuthKeyService = Nothing)
            MyBase.New(configuration, keyService, "Sale/Invoice/Item")
        End Sub
    End Class

    Public Class ServiceInvoiceService : Inherits MutableService(Of V2Sale.ServiceInvoice)
        Public Sub New(configuration As ApiConfiguration, Optional keyService As IOAuthKeyService = Nothing)
            MyBase.New(configuration, keyService, "Sale/Invoice/Service")
        End Sub
    End Class

    Public Class ItemOrderService : Inherits MutableService(Of V2Sale.ItemOrder)
        Public Sub New(configuration As ApiConfiguration, Optional keyService As IOAuthKeyService = Nothing)
            MyBase.New(configuration, keyService, "Sale/Order/Item")
        End Sub
    End Class

    Public Class ServiceOrderService : Inherits MutableService(Of V2Sale.ServiceOrder)
        Public Sub New(configuration As ApiConfiguration, Optional keyService As IOAuthKeyService = Nothing)
            MyBase.New(configuration, keyService, "Sale/Order/Service")
        End Sub
    End Class

    Public Class ItemQuoteService : Inherits MutableService(Of V2Sale.ItemQuote)
        Public Sub New(configuration As ApiConfiguration, Optional keyService As IOAuthKeyService = Nothing)
            MyBase.New(configuration, keyService, "Sale/Quote/Item")
        End Sub
    End Class

    Public Class ServiceQuoteService : Inherits MutableService(Of V2Sale.ServiceQuote)
        Public Sub New(configuration As ApiConfiguration, Optional keyService As IOAuthKeyService = Nothing)
            MyBase.New(configuration, keyService, "Sale/Quote/Service")
        End Sub
    End Class

    Public Class CustomerPaymentService : Inherits MutableService(Of V2Sale.CustomerPayment)
        Public Sub New(configuration As ApiConfiguration, Optional keyService As IOAuthKeyService = Nothing)
            MyBase.New(configuration, keyService, "Sale/CustomerPayment")
        End Sub
    End Class

    Public Class CreditSettlementService : Inherits MutableService(Of V2Sale.CreditSettlement)
        Public Sub New(configuration As ApiConfiguration, Optional keyService As IOAuthKeyService = Nothing)
            MyBase.New(configuration, keyService, "Sale/CreditSettlement")
        End Sub
    End Class

End Namespace

Namespace Services.Purchase

    Public Class ItemBillService : Inherits MutableService(Of V2Purchase.ItemBill)
        Public Sub New(configuration As ApiConfiguration, Optional keyService As IOAuthKeyService = Nothing)
            MyBase.New(configuration, keyService, "Purchase/Bill/Item")
        End Sub
    End Class

    Public Class ServiceBillService : Inherits MutableService(Of V2Purchase.ServiceBill)
        Public Sub New(configuration As ApiConfiguration, Optional keyService As IOAuthKeyService = Nothing)
            MyBase.New(configuration, keyService, "Purchase/Bill/Service")
        End Sub
    End Class

    Public Class ItemPurchaseOrderService : Inherits MutableService(Of V2Purchase.ItemPurchaseOrder)
        Public Sub New(configuration As ApiConfiguration, Optional keyService As IOAuthKeyService = Nothing)
            MyBase.New(configuration, keyService, "Purchase/Order/Item")
        End Sub
    End Class

    Public Class ServicePurchaseOrderService : Inherits MutableService(Of V2Purchase.ServicePurchaseOrder)
        Public Sub New(configuration As ApiConfiguration, Optional keyService As IOAuthKeyService = Nothing)
            MyBase.New(configuration, keyService, "Purchase/Order/Service")
        End Sub
    End Class

End Namespace

Namespace Services.Contact

    Public Class CustomerService : Inherits MutableService(Of V2Contact.Customer)
        Public Sub New(configuration As ApiConfiguration, Optional keyService As IOAuthKeyService = Nothing)
            MyBase.New(configuration, keyService, "Contact/Customer")
        End Sub
    End Class

    Public Class SupplierService : Inherits MutableService(Of V2Contact.Supplier)
        Public Sub New(configuration As ApiConfiguration, Optional keyService As IOAuthKeyService = Nothing)
            MyBase.New(configuration, keyService, "Contact/Supplier")
        End Sub
    End Class

    Public Class EmployeeService : Inherits MutableService(Of V2Contact.Employee)
        Public Sub New(configuration As ApiConfiguration, Optional keyService As IOAuthKeyService = Nothing)
            MyBase.New(configuration, keyService, "Contact/Employee")
        End Sub
    End Class

End Namespace

Namespace Services.Inventory

    Public Class ItemService : Inherits MutableService(Of V2Inventory.Item)
        Public Sub New(configuration As ApiConfiguration, Optional keyService As IOAuthKeyService = Nothing)
            MyBase.New(configuration, keyService, "Inventory/Item")
        End Sub
    End Class

End Namespace

Namespace Services.GeneralLedger

    Public Class AccountService : Inherits MutableService(Of V2GeneralLedger.Account)
        Public Sub New(configuration As ApiConfiguration, Optional keyService As IOAuthKeyService = Nothing)
            MyBase.New(configuration, keyService, "GeneralLedger/Account")
        End Sub
    End Class

    Public Class TaxCodeService : Inherits MutableService(Of V2GeneralLedger.TaxCode)
        Public Sub New(configuration As ApiConfiguration, Optional keyService As IOAuthKeyService = Nothing)
            MyBase.New(configuration, keyService, "GeneralLedger/TaxCode")
        End Sub
    End Class

    Public Class JobService : Inherits MutableService(Of V2GeneralLedger.Job)
        Public Sub New(configuration As ApiConfiguration, Optional keyService As IOAuthKeyService = Nothing)
            MyBase.New(configuration, keyService, "GeneralLedger/Job")
        End Sub
    End Class

End Namespace
