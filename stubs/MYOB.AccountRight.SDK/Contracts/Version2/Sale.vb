' Stands in for MYOB's AccountRight SDK: the sale contracts (invoices, orders, quotes, customer payments, credit settlements).
Imports MYOB.AccountRight.SDK.Contracts.Version2.Contact
Imports MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger
Imports MYOB.AccountRight.SDK.Contracts.Version2.Inventory

Namespace Contracts.Version2.Sale

    ''' <summary>What a sale does once recorded; also used by purchases.</summary>
    Public Enum DocumentAction
        [Nothing]
        Print
        Email
        PrintAndEmail
    End Enum

    Public Enum InvoiceStatus
        Open
        Closed
        Credit
    End Enum

    Public Enum OrderStatus
        Open
        ConvertedToInvoice
    End Enum

    Public Enum InvoiceLineType
        Transaction
        Header
        Subtotal
    End Enum

    ''' <summary>The line type of sale and purchase orders.</summary>
    Public Enum OrderLineType
        Transaction
        Header
        Subtotal
    End Enum

    Public Enum QuoteLineType
        Transaction
        Header
        Subtotal
    End Enum

    Public Enum CustomerPaymentLineType
        Invoice
        Order
    End Enum

    ''' <summary>Customer payment terms of an invoice (and, in the SDK, of a bill).</summary>
    Public Class InvoiceTerms
        Inherits Terms
        Public Property MonthlyChargeForLatePayment As Double
        Public Property Discount As Decimal?
        Public Property DiscountExpiryDate As Date?
        Public Property DueDate As Date?
        Public Property FinanceCharge As Decimal?
    End Class

    Public Class OrderTerms
        Inherits InvoiceTerms
    End Class

    Public Class QuoteTerms
        Inherits InvoiceTerms
    End Class

    ''' <summary>The header fields invoices, orders and quotes share.</summary>
    Public MustInherit Class SaleDocument
        Inherits BaseEntity
        Public Property Number As String
        Public Property [Date] As Date
        Public Property CustomerPurchaseOrderNumber As String
        Public Property Customer As CustomerLink
        Public Property ShipToAddress As String
        ''' <summary>
        ''' A new invoice, order or quote is tax-inclusive by default in this stub, unlike the SDK,
        ''' where IsTaxInclusive starts False until set or read from the API.
        ''' </summary>
        Public Property IsTaxInclusive As Boolean = True
        Public Property Subtotal As Decimal
        Public Property Freight As Decimal
        Public Property FreightTaxCode As TaxCodeLink
        Public Property TotalTax As Decimal
        Public Property TotalAmount As Decimal
        Public Property Category As CategoryLink
        Public Property Salesperson As EmployeeLink
        Public Property Comment As String
        Public Property ShippingMethod As String
        Public Property PromisedDate As Date?
        Public Property JournalMemo As String
        Public Property BalanceDueAmount As Decimal
        Public Property LastPaymentDate As Date?
    End Class

    Public Class Invoice
        Inherits SaleDocument
        Public Property Terms As InvoiceTerms
        ''' <summary>
        ''' A new invoice is set to Print in this stub, unlike the SDK, where it starts at the
        ''' enum's first value, Nothing.
        ''' </summary>
        Public Property InvoiceDeliveryStatus As DocumentAction = DocumentAction.Print
        Public Property Status As InvoiceStatus
    End Class

    Public Class InvoiceLine
        Public Property RowID As Integer
        Public Property Type As InvoiceLineType
        Public Property Description As String
        Public Property Total As Decimal
        Public Property Job As JobLink
        Public Property TaxCode As TaxCodeLink
    End Class

    Public Class ItemInvoice
        Inherits Invoice
        Public Property Lines As ItemInvoiceLine()
    End Class

    Public Class ItemInvoiceLine
        Inherits InvoiceLine
        Public Property ShipQuantity As Decimal
        Public Property UnitPrice As Decimal
        Public Property DiscountPercent As Decimal
        Public Property Item As ItemLink
    End Class

    Public Class ServiceInvoice
        Inherits Invoice
        Public Property Lines As ServiceInvoiceLine()
    End Class

    Public Class ServiceInvoiceLine
        Inherits InvoiceLine
        Public Property Account As AccountLink
    End Class

    Public Class Order
        Inherits SaleDocument
        Public Property Terms As OrderTerms
        ''' <summary>
        ''' A new order is set to Print here, but starts at Nothing in the SDK.
        ''' </summary>
        Public Property DeliveryStatus As DocumentAction = DocumentAction.Print
        Public Property AppliedToDate As Decimal
        Public Property Status As OrderStatus
    End Class

    Public Class OrderLine
        Public Property RowID As Integer
        Public Property Type As OrderLineType
        Public Property Description As String
        Public Property Total As Decimal
        Public Property Job As JobLink
        Public Property TaxCode As TaxCodeLink
    End Class

    Public Class ItemOrder
        Inherits Order
        Public Property Lines As ItemOrderLine()
    End Class

    Public Class ItemOrderLine
        Inherits OrderLine
        Public Property ShipQuantity As Decimal
        Public Property UnitPrice As Decimal
        Public Property DiscountPercent As Decimal
        Public Property Item As ItemLink
    End Class

    Public Class ServiceOrder
        Inherits Order
        Public Property Lines As ServiceOrderLine()
    End Class

    Public Class ServiceOrderLine
        Inherits OrderLine
        Public Property Account As AccountLink
    End Class

    Public Class Quote
        Inherits SaleDocument
        Public Property Terms As QuoteTerms
        ''' <summary>
        ''' A new quote is set to Print here, but starts at Nothing in the SDK.
        ''' </summary>
        Public Property DeliveryStatus As DocumentAction = DocumentAction.Print
    End Class

    Public Class QuoteLine
        Public Property RowID As Integer
        Public Property Type As QuoteLineType
        Public Property Description As String
        Public Property Total As Decimal
        Public Property Job As JobLink
        Public Property TaxCode As TaxCodeLink
    End Class

    Public Class ItemQuote
        Inherits Quote
        Public Property Lines As ItemQuoteLine()
    End Class

    Public Class ItemQuoteLine
        Inherits QuoteLine
        Public Property ShipQuantity As Decimal
        Public Property UnitPrice As Decimal
        Public Property DiscountPercent As Decimal
        Public Property Item As ItemLink
    End Class

    Public Class ServiceQuote
        Inherits Quote
        Public Property Lines As ServiceQuoteLine()
    End Class

    Public Class ServiceQuoteLine
        Inherits QuoteLine
        Public Property Account As AccountLink
    End Class

    ''' <summary>A reference to a sale.</summary>
    Public Class SaleLink
        Inherits BaseLink
        Public Property Number As String
    End Class

    ''' <summary>A payment received from a customer, applied to invoices or orders.</summary>
    Public Class CustomerPayment
        Inherits BaseEntity
        Public Property Number As String
        Public Property [Date] As Date
        Public Property Customer As CustomerLink
        Public Property AmountReceived As Decimal
        Public Property Memo As String
        Public Property Lines As CustomerPaymentLine()
    End Class

    ''' <summary>One sale a payment is applied to; UID and Number are the sale's.</summary>
    Public Class CustomerPaymentLine
        Public Property Type As CustomerPaymentLineType
        Public Property UID As Guid
        Public Property URI As Uri
        Public Property Number As String
        Public Property AmountApplied As Decimal
    End Class

    ''' <summary>A customer credit applied to invoices.</summary>
    Public Class CreditSettlement
        Inherits BaseEntity
        Public Property Number As String
        Public Property [Date] As Date
        Public Property Customer As CustomerLink
        Public Property CreditFromInvoice As SaleLink
        Public Property Memo As String
        Public Property Lines As CreditSettlementLine()
    End Class

    Public Class CreditSettlementLine
        Public Property Sale As SaleLink
        Public Property AmountApplied As Decimal
    End Class

End Namespace
