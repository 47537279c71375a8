Imports VelriRen.MyobLiveIntegration.CW

''' <summary>
''' One settings profile, as Helper saves it to and loads it from the config file. A new object
''' holds the values a new profile starts with (those LoadConfiguration and SaveConfiguration
''' fall back to when a key is missing or empty).
''' </summary>
Public Class Configuration
    Implements Cyvorix.Framework.LicenseValidator.ILicenseConfiguration

    Public Property ConfigName As String = "Default"
    Public Property LastLoadedConfigName As String = "Default"
    ''' <summary>The stored licence state (config key "MyobLicenseValue").</summary>
    Public Property LicenseValue As String Implements Cyvorix.Framework.LicenseValidator.ILicenseConfiguration.LicenseValue

    ' Invoice lookup and general
    Public Property InvoiceLookup As Boolean
    Public Property LookupPeriod As Double
    Public Property BillIsReportable As Boolean = True
    Public Property RemoveTrailingZeroes As Boolean

    ' MYOB tax codes and card/item handling
    Public Property MYOBTaxExemptCode As String
    Public Property GSTTaxRate As String = "0"
    Public Property MYOBGSTTaxCode As String
    Public Property MYOBTaxCodeWhenBought As String
    Public Property MYOBTaxCodeWhenSold As String
    Public Property IsUpdatedMYOBCustomerCards As Boolean
    Public Property IsUpdateMYOBEmployeeAsSupplierCards As Boolean
    Public Property IsUpdateMYOBSupplierCards As Boolean
    Public Property IsUpdateMYOBItems As Boolean
    Public Property IsAddMYOBCustomerCards As Boolean
    Public Property IsAddMYOBSupplierCards As Boolean
    Public Property IsAddMYOBEmployeeAsSupplierCards As Boolean
    Public Property IsAddMYOBItemCard As Boolean
    Public Property SupplierCardPrefix As String
    Public Property IsTruncateCardId As Boolean

    ' PSA document handling
    ''' <summary>"1" job and phases, "2" otherwise (config key "IsInvoiceSummaryOnly").</summary>
    Public Property InvoiceSummaryOnly As String = "1"
    Public Property ProjectNameDelimiter As String
    Public Property JobNumberFormat As String
    Public Property ItemID As String = "ProductIDOnly"
    Public Property IsUseLocation As Boolean
    Public Property SaleLocationID As String
    Public Property PurchaseLocationID As String
    Public Property IsLoggingEnabled As Boolean
    Public Property IsTaxIncluded As Boolean
    Public Property IsTaxIncludedPurchase As Boolean
    Public Property IsTaxIncludedExpense As Boolean = True
    Public Property TaxPurchaseOption As String = "TaxExclusive"
    Public Property TaxExpenseOption As String = "TaxInclusive"
    Public Property IsTaxableProcurementFreight As Boolean
    Public Property IsUsePaymentTerm As Boolean
    ''' <summary>Entries are String arrays: (0) display text, (1) key.</summary>
    Public Property PaymentTermLists As New ArrayList
    Public Property UseCategory As String = "DoNotUse"
    Public Property CategoryText As String = String.Empty

    ' How documents go to MYOB (one-letter codes, see CW.Constants)
    Public Property ExportSalesAS As String = Constants.SaleStatus.OrderValue
    Public Property InvoiceDeliveryStatus As String = Constants.DeliveryStatus.TobeprintedValue
    Public Property TruncateInvoiceNumber As Boolean
    Public Property TruncateItemDescription As Boolean
    Public Property ExportServicePurchaseExpensesAs As String = Constants.PurchaseStatus.OrderValue
    Public Property ExpenseServicePurchaseDeliveryStatus As String = Constants.DeliveryStatus.TobeprintedValue
    Public Property ExportPurchasesAS As String = Constants.PurchaseStatus.OrderValue
    Public Property PurchaseDeliveryStatus As String = Constants.DeliveryStatus.TobeprintedValue
    Public Property TruncatePurchaseNumber As Boolean
    Public Property ExportInvoiceAs As String = Enums.InvoiceExportOptions.ItemSales.ToString
    Public Property ExportExpenseAs As String = Enums.ExpenseExportOptions.ServicePurchases.ToString
    Public Property ExportInventoryAS As String = Enums.PurchaseExportOptions.ItemPurchases.ToString
    Public Property IsIncludeInvoice As Boolean = True
    Public Property IsIncludeExpense As Boolean = True
    Public Property IsIncludeInventory As Boolean
    Public Property InvoiceUpdateDateTo As Date = Today.AddDays(-1)
    Public Property PurchaseOrderDateOption As String = "podate"

    ' PSA connection (passwords and the private key are stored encrypted)
    Public Property VelriRenSite As String
    Public Property VelriRenCompanyID As String
    Public Property VelriRenUserName As String
    Public Property VelriRenPassword As String = String.Empty
    Public Property VelriRenPublicAPIKey As String = String.Empty
    Public Property VelriRenPrivateAPIKey As String = String.Empty
    Public Property VelriRenAPIVersion As String = String.Empty

    ' MYOB company file and connection
    Public Property CompanyFileId As Integer
    Public Property CompanyName As String
    ''' <summary>The company file's GUID as text.</summary>
    Public Property SelectedCompanyID As String
    Public Property MyobCompanyFilePath As String
    Public Property MyobApplicationPath As String
    Public Property MyobLiveVersion As Integer
    Public Property MyobLiveUsername As String
    Public Property MyobLivePassword As String = String.Empty
    ''' <summary>The local AccountRight API server: scheme, host and port (port as text).</summary>
    Public Property Scheme As String = "http"
    Public Property LibraryServer As String
    Public Property LibraryServerPort As String = "8080"
    ''' <summary>GUID text; the empty GUID until a company file is chosen.</summary>
    Public Property AccountRightLiveCompanyFileId As String = Guid.Empty.ToString
    Public Property UsingCloud As Boolean

    ' Cloud sign-in tokens
    Public Property CloudAccessToken As String
    Public Property CloudTokenExpiresIn As Integer
    Public Property CloudTokenHasExpired As Boolean
    Public Property CloudTokenReceivedTime As String
    Public Property CloudRefreshToken As String
    Public Property CloudTokenScope As String
    Public Property CloudTokenType As String

End Class
