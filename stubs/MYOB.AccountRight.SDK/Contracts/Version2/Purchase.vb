' Stands in for MYOB's AccountRight SDK: the purchase contracts (bills and purchase orders).
Imports MYOB.AccountRight.SDK.Contracts.Version2.Contact
Imports MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger
Imports MYOB.AccountRight.SDK.Contracts.Version2.Inventory
Imports MYOB.AccountRight.SDK.Contracts.Version2.Sale

Namespace Contracts.Version2.Purchase

    Public Enum PurchaseStatus
        Open
        Closed
        Debit
    End Enum

    Public Enum PurchaseOrderStatus
        Open
        ConvertedToBill
    End Enum

    Public Enum BillLineType
        Transaction
        Header
        Subtotal
    End Enum

    ''' <summary>The header fields bills and purchase orders share.</summary>
    Public MustInherit Class PurchaseDocument
        Inherits BaseEntity
        Public Property Number As String
        Public Property [Date] As Date
        Public Property SupplierInvoiceNumber As String
        Public Property Supplier As SupplierLink
        Public Property ShipToAddress As String
        ''' <summary>
        ''' A new bill or purchase order is tax-inclusive by default in this stub, unlike the SDK,
        ''' where IsTaxInclusive starts False.
        ''' </summary>
        Public Property IsTaxInclusive As Boolean = True
        Public Property IsReportable As Boolean
        Public Property Subtotal As Decimal
        Public Property Freight As Decimal
        Public Property FreightTaxCode As TaxCodeLink
        Public Property TotalTax As Decimal
        Public Property TotalAmount As Decimal
        Public Property Category As CategoryLink
        Public Property Comment As String
        Public Property ShippingMethod As String
        Public Property PromisedDate As Date?
        Public Property JournalMemo As String
        Public Property AppliedToDate As Decimal
        Public Property BalanceDueAmount As Decimal
        Public Property LastPaymentDate As Date?
    End Class

    Public Class Bill
        Inherits PurchaseDocument
        Public Property Terms As InvoiceTerms
        ''' <summary>
        ''' A new bill is set to Print in this stub, unlike the SDK, where it starts at the enum's
        ''' first value, Nothing, until set.
        ''' </summary>
        Public Property BillDeliveryStatus As DocumentAction = DocumentAction.Print
        Public Property Status As PurchaseStatus
    End Class

    Public Class BillLine
        Public Property RowID As Integer
        Public Property Type As BillLineType
        Public Property Description As String
        Public Property Total As Decimal
        Public Property Job As JobLink
        Public Property TaxCode As TaxCodeLink
    End Class

    Public Class ItemBill
        Inherits Bill
        Public Property Lines As ItemBillLine()
    End Class

    Public Class ItemBillLine
        Inherits BillLine
        Public Property BillQuantity As Decimal
        Public Property ReceivedQuantity As Decimal
        Public Property UnitPrice As Decimal
        Public Property DiscountPercent As Decimal
        Public Property Item As ItemLink
    End Class

    Public Class ServiceBill
        Inherits Bill
        Public Property Lines As ServiceBillLine()
    End Class

    Public Class ServiceBillLine
        Inherits BillLine
        Public Property Account As AccountLink
    End Class

    Public Class PurchaseOrder
        Inherits PurchaseDocument
        Public Property Terms As PurchaseTerms
        ''' <summary>
        ''' A new purchase order is set to Print here, but starts at Nothing in the SDK.
        ''' </summary>
        Public Property OrderDeliveryStatus As DocumentAction = DocumentAction.Print
        Public Property Status As PurchaseOrderStatus
    End Class

    Public Class PurchaseOrderLine
        Public Property RowID As Integer
        Public Property Type As OrderLineType
        Public Property Description As String
        Public Property Total As Decimal
        Public Property Job As JobLink
        Public Property TaxCode As TaxCodeLink
    End Class

    Public Class ItemPurchaseOrder
        Inherits PurchaseOrder
        Public Property Lines As ItemPurchaseOrderLine()
    End Class

    Public Class ItemPurchaseOrderLine
        Inherits PurchaseOrderLine
        Public Property BillQuantity As Decimal
        Public Property ReceivedQuantity As Decimal
        Public Property UnitPrice As Decimal
        Public Property DiscountPercent As Decimal
        Public Property Item As ItemLink
    End Class

    Public Class ServicePurchaseOrder
        Inherits PurchaseOrder
        Public Property Lines As ServicePurchaseOrderLine()
    End Class

    Public Class ServicePurchaseOrderLine
        Inherits PurchaseOrderLine
        Public Property Account As AccountLink
    End Class

End Namespace
