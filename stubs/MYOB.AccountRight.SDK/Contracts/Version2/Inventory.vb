' Stands in for MYOB's AccountRight SDK: the inventory contracts (item cards and their links).
Imports MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger

Namespace Contracts.Version2.Inventory

    Public Class Item
        Inherits BaseEntity
        Public Property Number As String
        Public Property Name As String
        ''' <summary>
        ''' A new Item starts active in this stub, unlike the SDK, which leaves IsActive False until
        ''' it is set or read from the API.
        ''' </summary>
        Public Property IsActive As Boolean = True
        Public Property Description As String
        Public Property UseDescription As Boolean
        Public Property CustomList1 As Identifier
        Public Property CustomList2 As Identifier
        Public Property CustomList3 As Identifier
        Public Property CustomField1 As Identifier
        Public Property CustomField2 As Identifier
        Public Property CustomField3 As Identifier
        Public Property QuantityOnHand As Double
        Public Property QuantityCommitted As Decimal
        Public Property QuantityOnOrder As Decimal
        Public Property QuantityAvailable As Decimal
        Public Property CurrentValue As Decimal
        Public Property BaseSellingPrice As Decimal
        Public Property IsBought As Boolean
        Public Property IsSold As Boolean
        Public Property IsInventoried As Boolean
        Public Property ExpenseAccount As AccountLink
        Public Property CostOfSalesAccount As AccountLink
        Public Property IncomeAccount As AccountLink
        Public Property AssetAccount As AccountLink
        Public Property BuyingDetails As ItemBuyingDetails
        Public Property SellingDetails As ItemSellingDetails
    End Class

    Public Class ItemBuyingDetails
        Public Property StandardCost As Decimal
        Public Property BuyingUnitOfMeasure As String
        Public Property ItemsPerBuyingUnit As Double?
        Public Property TaxCode As TaxCodeLink
        Public Property RestockingInformation As RestockingInformation
    End Class

    Public Class RestockingInformation
        Public Property MinimumLevelForRestockingAlert As Double?
        Public Property DefaultOrderQuantity As Double
    End Class

    Public Class ItemSellingDetails
        Public Property BaseSellingPrice As Decimal
        Public Property SellingUnitOfMeasure As String
        Public Property ItemsPerSellingUnit As Double?
        Public Property TaxCode As TaxCodeLink
        Public Property IsTaxInclusive As Boolean
        Public Property CalculateSalesTaxOn As CalculateSalesTaxOn?
    End Class

    ''' <summary>Which price the sales tax is worked out on.</summary>
    Public Enum CalculateSalesTaxOn
        ActualSellingPrice
        BaseSellingPrice
        LevelA
        LevelB
        LevelC
        LevelD
        LevelE
        LevelF
    End Enum

    Public Class ItemLink
        Inherits BaseLink
        Public Property Number As String
        Public Property Name As String
    End Class

End Namespace
