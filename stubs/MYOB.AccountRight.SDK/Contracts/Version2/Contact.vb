' Stands in for MYOB's AccountRight SDK: the contact contracts (customer, supplier and employee cards, their links and terms).
Imports MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger

Namespace Contracts.Version2.Contact

    ''' <summary>What every card has.</summary>
    Public Class Contact
        Inherits BaseEntity
        Public Property CompanyName As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Property IsIndividual As Boolean
        Public Property DisplayID As String
        ''' <summary>
        ''' A new card starts active in this stub, unlike the SDK, where IsActive is a plain Boolean
        ''' that stays False until it is set or read from the API.
        ''' </summary>
        Public Property IsActive As Boolean = True
        Public Property Addresses As Address()
        Public Property Notes As String
        Public Property CurrentBalance As Decimal
    End Class

    Public Class Address
        Public Property Location As Integer
        Public Property Street As String
        Public Property City As String
        Public Property State As String
        Public Property PostCode As String
        Public Property Country As String
        Public Property Phone1 As String
        Public Property Email As String
        Public Property ContactName As String
    End Class

    Public Class Customer
        Inherits Contact
        Public Property SellingDetails As CustomerSellingDetails
    End Class

    Public Class CustomerSellingDetails
        Public Property TaxCode As TaxCodeLink
        Public Property FreightTaxCode As TaxCodeLink
        Public Property IncomeAccount As AccountLink
    End Class

    Public Class Supplier
        Inherits Contact
        Public Property BuyingDetails As SupplierBuyingDetails
    End Class

    Public Class SupplierBuyingDetails
        Public Property TaxCode As TaxCodeLink
        Public Property FreightTaxCode As TaxCodeLink
        Public Property ExpenseAccount As AccountLink
    End Class

    Public Class Employee
        Inherits Contact
    End Class

    ''' <summary>A reference to a card.</summary>
    Public Class CardLink
        Inherits BaseLink
        Public Property Name As String
        Public Property DisplayID As String
    End Class

    Public Class CustomerLink
        Inherits CardLink
    End Class

    Public Class SupplierLink
        Inherits CardLink
    End Class

    Public Class EmployeeLink
        Inherits CardLink
    End Class

    Public Enum TermsPaymentType
        CashOnDelivery
        PrePaid
        InAGivenNumberOfDays
        OnADayOfTheMonth
        NumberOfDaysAfterEOM
        DayOfMonthAfterEOM
    End Enum

    ''' <summary>Payment terms; the day numbers count as the payment type says.</summary>
    Public Class Terms
        Public Property PaymentIsDue As TermsPaymentType
        Public Property DiscountDate As Integer
        Public Property BalanceDueDate As Integer
        Public Property DiscountForEarlyPayment As Double
    End Class

    ''' <summary>The terms of a purchase order.</summary>
    Public Class PurchaseTerms
        Inherits Terms
        Public Property Discount As Decimal?
        Public Property DiscountExpiryDate As Date?
        Public Property DueDate As Date?
    End Class

End Namespace
