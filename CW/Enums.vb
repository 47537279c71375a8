''' <summary>The export options and the mapping data sources.</summary>
Public Class Enums

    Public Enum InvoiceExportOptions
        ItemSales
        ServiceSales
    End Enum

    Public Enum ExpenseExportOptions
        ServicePurchases
    End Enum

    Public Enum PurchaseExportOptions
        ItemPurchases
        ServicePurchases
    End Enum

    ''' <summary>The data sources of the mapping file; Helper matches their names without case.</summary>
    Public Enum DatasourceNameEnum
        NotSet
        Customer
        ItemPurchasesFromInventory
        ItemSalesFromInvoices
        ItemsFromInventory
        ItemsFromInvoices
        ServicePurchasesFromInventory
        ServiceSalesFromInvoices
        ServicePurchasesFromExpenses
        Vendor
        VendorFromExpenses
    End Enum
End Class
