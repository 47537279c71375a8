Imports System.Data.SqlClient

Imports VelriRen.MyobLiveIntegration.CW
Imports VelriRen.MyobLiveIntegration.CW.PSAInvoice
Imports VelriRen.MyobLiveIntegration.MYOBLive
Imports VelriRen.MyobLiveIntegration.MYOBLive.Entities
Imports VelriRen.MyobLiveIntegration.MYOBLive.Helpers
Imports Cyvorix.Framework.LicenseValidator

Imports MYOB.AccountRight.SDK.Contracts
Imports MYOB.AccountRight.SDK.Contracts.Version2.Sale
Imports MYOB.AccountRight.SDK.Contracts.Version2.Purchase
Imports MYOB.AccountRight.SDK.Contracts.Version2.Contact

Imports log4net

Imports MYOB.AccountRight.SDK.Validation

Public Class MyobExport


#Region "Class level variables"

    Private _Configuration As Configuration = Nothing


#End Region


#Region "Constructors"

    ''' <summary>
    ''' A Nothing configuration is rejected here, so the stored field is never Nothing.
    ''' </summary>
    Public Sub New(ByVal oConfiguration As Configuration)
        If IsNothing(oConfiguration) Then
            Throw New ArgumentNullException("oConfiguration")
        End If

        _Configuration = oConfiguration
    End Sub

#End Region


#Region "Methods - Public"

    Public Sub ImportFromMyob()

    End Sub

    Public Function ExportToMyob(ByVal oBatch As CW.Batch, ByVal oExclusions As ExportExclusions, ByVal oInvoiceExportOption As Enums.InvoiceExportOptions, _
                                 ByVal oExpenseExportOption As Enums.ExpenseExportOptions, ByVal oPurchaseExportOption As Enums.PurchaseExportOptions, _
                                 ByVal companyFile As MyobCompanyFile, ByVal selectedLibraryFile As CompanyFile, ByVal oConfiguration As Configuration) As MYOBLive.ExportResult

        ' The batch and exclusions are required. companyFile and selectedLibraryFile are used
        ' without a check.
        If IsNothing(oBatch) Then
            Throw New ArgumentNullException("oBatch")
        End If

        If IsNothing(oExclusions) Then
            Throw New ArgumentNullException("oExclusions")
        End If

        'START License validation
        'This is a definite must - we regret that we have to do this - but it is part
        'of our machinations to ensure that this product is licensed, and that we know
        'who is using it.
        Dim oConnectionService As New MyobNetConnectionService()
        Dim oConnectionProperties As MyobNetConnectionProperties

        ' The cloud token is refreshed and written back onto companyFile before the connection
        ' properties and the OAuth key service are created from it. Building them first would hand
        ' them the old token.
        If companyFile.UsingCloud Then
            'Refresh cloud token info prior to connecting
            Dim objLoader As New Helpers.MyobNetLibraryLoader
            companyFile.CloudTokenData = objLoader.RefreshCloudTokenData(companyFile.CloudTokenData)

            'Get cloud connection properties
            oConnectionProperties = oConnectionService.GetConnectionProperties(companyFile, selectedLibraryFile, New Helpers.OAuthKeyService(companyFile))
        Else
            'Get desktop connection properties
            oConnectionProperties = oConnectionService.GetConnectionProperties(companyFile, selectedLibraryFile, Nothing)
        End If

        ' The repository is created before the licence check, but nothing is queued or exported
        ' through it unless the licence is valid.
        Dim oMyobRepository As New MyobNetRepository(oConnectionProperties)

        Dim oLicenseValidator As MyobSerialLicenseValidatorMulti = Helper.CreateLicenseValidator()

        'make sure that the system CAN validate the license
        Dim sMyobLiveSerialNumber As String
        Dim oLicenseValidationMultiEntity As LicenseValidationMultiEntity(Of MyobSerialMulti)
        ' The licence check runs before anything is queued or sent, so an unlicensed or
        ' unreachable check never leaves a partial export in MYOB.
        Try
            sMyobLiveSerialNumber = Helper.GetMYOBLiveSerialNumber(companyFile, selectedLibraryFile)
            ' The serial number is joined to the fixed product prefix with a comma to form the key
            ' being validated.
            oLicenseValidationMultiEntity = oLicenseValidator.IsLicenseValid(New MyobSerialMulti("CWiseMyobLive," & sMyobLiveSerialNumber), oConfiguration)

        Catch oEx As Exception

            ' Progress is reset to 0 with an empty message before throwing, so the caller's
            ' progress display is cleared instead of being left on a stale step.
            RaiseEvent ProgressUpdated(Me, New ProgressEventArgs(0, String.Empty))

            Throw New LicenseException("Unable to check your license with Cyvorix Business Solutions. You cannot perform an Export to MYOB until this problem is resolved. Please contact Cyvorix Business Solutions for more information.", oEx)

        End Try


        'make sure that the license IS valid
        If Not (oLicenseValidationMultiEntity.IsValid) Then
            ' Same reset as above, for a licence that could be checked but is not valid.
            RaiseEvent ProgressUpdated(Me, New ProgressEventArgs(0, String.Empty))

            Throw New LicenseException("Your license with Cyvorix Business Solutions has expired. You cannot perform the Export function without a valid license. Please contact Cyvorix Business Solutions to renew your license.")
        End If
        'END License validation

        Dim oMyobExportList As New ArrayList
        Dim oMyobExportQueue As New MyobExportQueue

        ' Work is queued in this order: purchases, then expenses, then invoices. Each kind is
        ' prepared only when the batch's GL export info asks for it.
        If oBatch.GLExportInfo.ExportInventory Then
            RaiseEvent ProgressUpdated(Me, New ProgressEventArgs(0, "Preparing purchases for export..."))

            PrepareInventory(oBatch, oExclusions, oPurchaseExportOption, GetMyobPurchaseStatus(), oMyobExportQueue, oMyobRepository)
        End If

        If oBatch.GLExportInfo.ExportExpenses Then
            RaiseEvent ProgressUpdated(Me, New ProgressEventArgs(0, "Preparing expenses for export..."))

            PrepareExpenses(oBatch, oExclusions, oExpenseExportOption, GetMyobExpenseStatus(), oMyobExportQueue, oMyobRepository)
        End If

        If oBatch.GLExportInfo.ExportInvoices Then
            RaiseEvent ProgressUpdated(Me, New ProgressEventArgs(0, "Preparing invoices for export..."))

            PrepareInvoices(oBatch, oExclusions, oInvoiceExportOption, GetMyobSaleStatus(), oMyobExportQueue, oMyobRepository)
        End If

        ' The handler is attached only after preparation, so the caller sees the repository's
        ' export percentages. During preparation it sees only the 0-percent step messages raised
        ' above.
        AddHandler oMyobRepository.ExportProgressUpdated, AddressOf ExportProgressEventHandler

        Return oMyobRepository.ExportQueue(oMyobExportQueue)
    End Function

    ''' <summary>
    ''' Forwards the repository's percentage and message as this class's own ProgressUpdated event.
    ''' </summary>
    Private Sub ExportProgressEventHandler(ByVal sender As Object, ByVal e As MYOBLive.MyobNetRepository.ExportProgressEventArgs)
        RaiseEvent ProgressUpdated(Me, New ProgressEventArgs(e.Percentage, e.Message))
    End Sub

    ''' <summary>
    ''' Copies a sale invoice into an open sale order of the matching kind. Only an exact
    ''' ItemInvoice or ServiceInvoice type is recognised, because GetType.Equals does not match
    ''' subclasses.
    ''' </summary>
    Private Function ConvertInvoiceToOrder(ByVal _Invoice As Version2.Sale.Invoice) As Version2.Sale.Order

        Dim oMyobOrder As Version2.Sale.Order = Nothing
        Dim oMyobItemLines As List(Of ItemOrderLine) = Nothing
        Dim oMyobServiceLines As List(Of ServiceOrderLine) = Nothing

        If _Invoice.GetType.Equals(GetType(ItemInvoice)) Then
            oMyobOrder = New ItemOrder
            oMyobItemLines = New List(Of ItemOrderLine)
        ElseIf _Invoice.GetType.Equals(GetType(ServiceInvoice)) Then
            oMyobOrder = New ServiceOrder
            oMyobServiceLines = New List(Of ServiceOrderLine)
        End If

        oMyobOrder.Number = _Invoice.Number
        oMyobOrder.Date = _Invoice.Date
        oMyobOrder.Customer = _Invoice.Customer

        ' prepare Payment Terms
        Dim oMyobTerms As New MYOB.AccountRight.SDK.Contracts.Version2.Sale.OrderTerms
        ' With payment terms enabled and no configured term list, only due, balance-due-date,
        ' discount and late-charge values are copied, and DiscountDate is forced to 0. With a term
        ' list, every term field is copied. Either way terms are copied only when the invoice has
        ' them. With payment terms disabled, an empty terms object is sent.
        If Helper.Configuration.IsUsePaymentTerm Then
            If (Helper.Configuration.PaymentTermLists.Count = 0) AndAlso Not _Invoice.Terms Is Nothing Then
                oMyobTerms.PaymentIsDue = _Invoice.Terms.PaymentIsDue
                oMyobTerms.DiscountDate = 0
                oMyobTerms.BalanceDueDate = _Invoice.Terms.BalanceDueDate
                oMyobTerms.DiscountForEarlyPayment = _Invoice.Terms.DiscountForEarlyPayment
                oMyobTerms.MonthlyChargeForLatePayment = _Invoice.Terms.MonthlyChargeForLatePayment
            ElseIf Not _Invoice.Terms Is Nothing Then
                oMyobTerms.BalanceDueDate = _Invoice.Terms.BalanceDueDate
                oMyobTerms.Discount = _Invoice.Terms.Discount
                oMyobTerms.DiscountDate = _Invoice.Terms.DiscountDate
                oMyobTerms.DiscountExpiryDate = _Invoice.Terms.DiscountExpiryDate
                oMyobTerms.DueDate = _Invoice.Terms.DueDate
                oMyobTerms.FinanceCharge = _Invoice.Terms.FinanceCharge
                oMyobTerms.MonthlyChargeForLatePayment = _Invoice.Terms.MonthlyChargeForLatePayment
                oMyobTerms.PaymentIsDue = _Invoice.Terms.PaymentIsDue
                oMyobTerms.DiscountForEarlyPayment = _Invoice.Terms.DiscountForEarlyPayment
            End If
        End If

        oMyobOrder.Terms = oMyobTerms

        oMyobOrder.Freight = _Invoice.Freight
        oMyobOrder.FreightTaxCode = _Invoice.FreightTaxCode

        oMyobOrder.Category = _Invoice.Category
        oMyobOrder.JournalMemo = _Invoice.JournalMemo
        ' A new order has had nothing applied against it, so AppliedToDate starts at 0 whatever
        ' the invoice held.
        oMyobOrder.AppliedToDate = 0
        oMyobOrder.BalanceDueAmount = _Invoice.BalanceDueAmount
        oMyobOrder.Status = OrderStatus.Open
        oMyobOrder.LastPaymentDate = _Invoice.LastPaymentDate

        oMyobOrder.IsTaxInclusive = _Invoice.IsTaxInclusive

        oMyobOrder.Subtotal = _Invoice.Subtotal
        oMyobOrder.TotalTax = _Invoice.TotalTax
        oMyobOrder.TotalAmount = _Invoice.TotalAmount

        ' prepare Item ship address
        If oMyobOrder.GetType.Equals(GetType(ItemOrder)) Then
            CType(oMyobOrder, ItemOrder).ShipToAddress = _Invoice.ShipToAddress
            CType(oMyobOrder, ItemOrder).Comment = _Invoice.Comment
            CType(oMyobOrder, ItemOrder).ShippingMethod = _Invoice.ShippingMethod
            CType(oMyobOrder, ItemOrder).PromisedDate = _Invoice.PromisedDate
            CType(oMyobOrder, ItemOrder).DeliveryStatus = _Invoice.InvoiceDeliveryStatus

        ElseIf oMyobOrder.GetType.Equals(GetType(ServiceOrder)) Then
            CType(oMyobOrder, ServiceOrder).ShipToAddress = _Invoice.ShipToAddress
            CType(oMyobOrder, ServiceOrder).Comment = _Invoice.Comment
            CType(oMyobOrder, ServiceOrder).ShippingMethod = _Invoice.ShippingMethod
            CType(oMyobOrder, ServiceOrder).PromisedDate = _Invoice.PromisedDate
            CType(oMyobOrder, ServiceOrder).DeliveryStatus = _Invoice.InvoiceDeliveryStatus

        End If

        ' prepare Order Line
        Dim oMyobItemInvoiceLine As ItemInvoiceLine
        Dim oMyobItemOrderLine As ItemOrderLine
        Dim oMyobServiceInvoiceLine As ServiceInvoiceLine
        Dim oMyobServiceOrderLine As ServiceOrderLine

        If _Invoice.GetType.Equals(GetType(ItemInvoice)) Then
            For Each oMyobItemInvoiceLine In CType(_Invoice, ItemInvoice).Lines
                oMyobItemOrderLine = New ItemOrderLine
                ' Every copied line becomes a transaction line. Item lines carry quantity, price,
                ' discount and item.
                oMyobItemOrderLine.Type = OrderLineType.Transaction
                oMyobItemOrderLine.Description = oMyobItemInvoiceLine.Description

                oMyobItemOrderLine.ShipQuantity = oMyobItemInvoiceLine.ShipQuantity
                oMyobItemOrderLine.UnitPrice = oMyobItemInvoiceLine.UnitPrice
                oMyobItemOrderLine.DiscountPercent = oMyobItemInvoiceLine.DiscountPercent
                oMyobItemOrderLine.Total = oMyobItemInvoiceLine.Total

                oMyobItemOrderLine.Job = oMyobItemInvoiceLine.Job
                oMyobItemOrderLine.TaxCode = oMyobItemInvoiceLine.TaxCode
                oMyobItemOrderLine.Item = oMyobItemInvoiceLine.Item

                oMyobItemLines.Add(oMyobItemOrderLine)
            Next

            CType(oMyobOrder, ItemOrder).Lines = oMyobItemLines.ToArray()

        ElseIf _Invoice.GetType.Equals(GetType(ServiceInvoice)) Then
            For Each oMyobServiceInvoiceLine In CType(_Invoice, ServiceInvoice).Lines
                oMyobServiceOrderLine = New ServiceOrderLine
                oMyobServiceOrderLine.Type = OrderLineType.Transaction
                ' Service lines carry only description, total, account, job and tax code.
                oMyobServiceOrderLine.Description = oMyobServiceInvoiceLine.Description

                oMyobServiceOrderLine.Total = oMyobServiceInvoiceLine.Total

                oMyobServiceOrderLine.Account = oMyobServiceInvoiceLine.Account
                oMyobServiceOrderLine.Job = oMyobServiceInvoiceLine.Job
                oMyobServiceOrderLine.TaxCode = oMyobServiceInvoiceLine.TaxCode

                oMyobServiceLines.Add(oMyobServiceOrderLine)
            Next
            CType(oMyobOrder, ServiceOrder).Lines = oMyobServiceLines.ToArray()
        End If
        Return oMyobOrder
    End Function

    ''' <summary>
    ''' Copies a purchase bill into an open purchase order of the matching kind. As with invoices,
    ''' only the exact ItemBill or ServiceBill type is recognised.
    ''' </summary>
    Private Function ConvertBillToOrder(ByVal _Bill As MYOB.AccountRight.SDK.Contracts.Version2.Purchase.Bill) As Version2.Purchase.PurchaseOrder

        Dim oMyobOrder As PurchaseOrder = Nothing
        Dim oMyobItemLines As List(Of ItemPurchaseOrderLine) = Nothing
        Dim oMyobServiceLines As List(Of ServicePurchaseOrderLine) = Nothing

        If _Bill.GetType.Equals(GetType(ItemBill)) Then
            oMyobOrder = New ItemPurchaseOrder
            oMyobItemLines = New List(Of ItemPurchaseOrderLine)
        ElseIf _Bill.GetType.Equals(GetType(ServiceBill)) Then
            oMyobOrder = New ServicePurchaseOrder
            oMyobServiceLines = New List(Of ServicePurchaseOrderLine)
        End If


        oMyobOrder.Number = _Bill.Number
        oMyobOrder.Date = _Bill.Date
        oMyobOrder.SupplierInvoiceNumber = _Bill.SupplierInvoiceNumber

        oMyobOrder.Supplier = _Bill.Supplier

        oMyobOrder.ShipToAddress = _Bill.ShipToAddress

        ' prepare Payment Terms
        Dim oMyobTerms As New PurchaseTerms
        ' Same payment-term rules as for sale orders, but purchase terms copy no late-payment
        ' charge or finance charge.
        If Helper.Configuration.IsUsePaymentTerm Then
            If (Helper.Configuration.PaymentTermLists.Count = 0) AndAlso Not _Bill.Terms Is Nothing Then
                oMyobTerms.PaymentIsDue = _Bill.Terms.PaymentIsDue
                oMyobTerms.DiscountDate = 0
                oMyobTerms.BalanceDueDate = _Bill.Terms.BalanceDueDate
                oMyobTerms.DiscountForEarlyPayment = _Bill.Terms.DiscountForEarlyPayment
            ElseIf Not _Bill.Terms Is Nothing Then
                oMyobTerms.BalanceDueDate = _Bill.Terms.BalanceDueDate
                oMyobTerms.Discount = _Bill.Terms.Discount
                oMyobTerms.DiscountDate = _Bill.Terms.DiscountDate
                oMyobTerms.DiscountExpiryDate = _Bill.Terms.DiscountExpiryDate
                oMyobTerms.DueDate = _Bill.Terms.DueDate
                oMyobTerms.PaymentIsDue = _Bill.Terms.PaymentIsDue
                oMyobTerms.DiscountForEarlyPayment = _Bill.Terms.DiscountForEarlyPayment
            End If
        End If
        oMyobOrder.Terms = oMyobTerms

        oMyobOrder.IsReportable = _Bill.IsReportable
        oMyobOrder.Freight = _Bill.Freight
        oMyobOrder.FreightTaxCode = _Bill.FreightTaxCode
        oMyobOrder.Category = _Bill.Category
        oMyobOrder.JournalMemo = _Bill.JournalMemo

        ' Unlike the sale conversion, the bill's applied amount is carried over instead of being
        ' reset to 0.
        oMyobOrder.AppliedToDate = _Bill.AppliedToDate
        oMyobOrder.BalanceDueAmount = _Bill.BalanceDueAmount
        oMyobOrder.Status = PurchaseOrderStatus.Open
        oMyobOrder.LastPaymentDate = _Bill.LastPaymentDate

        oMyobOrder.IsTaxInclusive = _Bill.IsTaxInclusive

        oMyobOrder.Subtotal = _Bill.Subtotal
        oMyobOrder.TotalTax = _Bill.TotalTax
        oMyobOrder.TotalAmount = _Bill.TotalAmount

        If oMyobOrder.GetType.Equals(GetType(ItemPurchaseOrder)) Then
            CType(oMyobOrder, ItemPurchaseOrder).Comment = _Bill.Comment
            CType(oMyobOrder, ItemPurchaseOrder).ShippingMethod = _Bill.ShippingMethod
            CType(oMyobOrder, ItemPurchaseOrder).PromisedDate = _Bill.PromisedDate
            CType(oMyobOrder, ItemPurchaseOrder).OrderDeliveryStatus = _Bill.BillDeliveryStatus

        ElseIf oMyobOrder.GetType.Equals(GetType(ServicePurchaseOrder)) Then
            CType(oMyobOrder, ServicePurchaseOrder).Comment = _Bill.Comment
            CType(oMyobOrder, ServicePurchaseOrder).ShippingMethod = _Bill.ShippingMethod
            CType(oMyobOrder, ServicePurchaseOrder).PromisedDate = _Bill.PromisedDate
            CType(oMyobOrder, ServicePurchaseOrder).OrderDeliveryStatus = _Bill.BillDeliveryStatus

        End If

        ' prepare Order Line
        Dim oMyobItemInvoiceLine As ItemBillLine
        Dim oMyobItemOrderLine As ItemPurchaseOrderLine
        Dim oMyobServiceInvoiceLine As ServiceBillLine
        Dim oMyobServiceOrderLine As ServicePurchaseOrderLine

        If _Bill.GetType.Equals(GetType(ItemBill)) Then
            For Each oMyobItemInvoiceLine In CType(_Bill, ItemBill).Lines
                oMyobItemOrderLine = New ItemPurchaseOrderLine
                oMyobItemOrderLine.Type = OrderLineType.Transaction
                oMyobItemOrderLine.Description = oMyobItemInvoiceLine.Description

                oMyobItemOrderLine.BillQuantity = oMyobItemInvoiceLine.BillQuantity
                oMyobItemOrderLine.ReceivedQuantity = oMyobItemInvoiceLine.ReceivedQuantity
                oMyobItemOrderLine.UnitPrice = oMyobItemInvoiceLine.UnitPrice
                oMyobItemOrderLine.DiscountPercent = oMyobItemInvoiceLine.DiscountPercent
                oMyobItemOrderLine.Total = oMyobItemInvoiceLine.Total

                oMyobItemOrderLine.Job = oMyobItemInvoiceLine.Job
                oMyobItemOrderLine.TaxCode = oMyobItemInvoiceLine.TaxCode
                oMyobItemOrderLine.Item = oMyobItemInvoiceLine.Item

                oMyobItemLines.Add(oMyobItemOrderLine)
            Next

            CType(oMyobOrder, ItemPurchaseOrder).Lines = oMyobItemLines.ToArray()


        ElseIf _Bill.GetType.Equals(GetType(ServiceBill)) Then
            For Each oMyobServiceInvoiceLine In CType(_Bill, ServiceBill).Lines

                oMyobServiceOrderLine = New ServicePurchaseOrderLine
                oMyobServiceOrderLine.Type = OrderLineType.Transaction
                oMyobServiceOrderLine.Description = oMyobServiceInvoiceLine.Description

                oMyobServiceOrderLine.Total = oMyobServiceInvoiceLine.Total

                oMyobServiceOrderLine.Account = oMyobServiceInvoiceLine.Account
                oMyobServiceOrderLine.Job = oMyobServiceInvoiceLine.Job
                oMyobServiceOrderLine.TaxCode = oMyobServiceInvoiceLine.TaxCode

                oMyobServiceLines.Add(oMyobServiceOrderLine)
            Next

            CType(oMyobOrder, ServicePurchaseOrder).Lines = oMyobServiceLines.ToArray()

        End If

        Return oMyobOrder
    End Function

    ''' <summary>
    ''' Maps the configured one-letter code to a document action: P print, E email, B print and
    ''' email, A no action. Any other code returns DocumentAction's zero value.
    ''' </summary>
    Private Function GetMyobLiveInvoiceDeliveryStatus() As DocumentAction
        Dim oState As New DocumentAction

        Select Case Helper.Configuration.InvoiceDeliveryStatus
            Case "P"
                oState = DocumentAction.Print
            Case "E"
                oState = DocumentAction.Email
            Case "B"
                oState = DocumentAction.PrintAndEmail
            Case "A"
                oState = DocumentAction.[Nothing]
        End Select

        Return oState

    End Function

    ''' <summary>
    ''' Same code mapping as for invoices, read from the expense and service-purchase setting.
    ''' </summary>
    Private Function GetMyobLiveExpenseDeliveryStatus() As DocumentAction
        Dim oState As New DocumentAction

        Select Case Helper.Configuration.ExpenseServicePurchaseDeliveryStatus
            Case "P"
                oState = DocumentAction.Print
            Case "E"
                oState = DocumentAction.Email
            Case "B"
                oState = DocumentAction.PrintAndEmail
            Case "A"
                oState = DocumentAction.[Nothing]
        End Select

        Return oState

    End Function

    ''' <summary>
    ''' Same code mapping, read from the purchase setting.
    ''' </summary>
    Private Function GetMyobLivePurchaseDeliveryStatus() As DocumentAction
        Dim oState As New DocumentAction

        Select Case Helper.Configuration.PurchaseDeliveryStatus
            Case "P"
                oState = DocumentAction.Print
            Case "E"
                oState = DocumentAction.Email
            Case "B"
                oState = DocumentAction.PrintAndEmail
            Case "A"
                oState = DocumentAction.[Nothing]
        End Select

        Return oState

    End Function

    ''' <summary>
    ''' Returns the item record to queue for one invoice detail row. A new item is built in full. An
    ''' existing MYOB item is fetched and only its accounts, flags and selling or buying details are
    ''' updated.
    ''' </summary>
    Private Function BuildItemRecordForMYOBLive(ByVal oItemRow As CW.PSAInvoice.TransactionDetailRow, ByVal oMyobExportQueue As MyobExportQueue, _
                                                ByVal oMyobRepository As MyobNetRepository) As Version2.Inventory.Item

        Dim oItem As Version2.Inventory.Item = Nothing


        Dim bIsNewRecord As Boolean
        Dim bItemAlreadyAddedToQueue As Boolean = False

        ' The item number is cut to 30 characters and then trimmed, and this one key is used for
        ' the MYOB lookup, the queue lookup and the new item's Number. For example, two
        ' 35-character numbers that share their first 30 characters map to a single item.
        Dim sItemNumber As String = oItemRow.ItemNumber.Substring(0, Math.Min(oItemRow.ItemNumber.Length, 30)).Trim()
        ' A number missing from MYOB is created only when item cards may be added. A number
        ' present in MYOB is changed only when item updates are allowed.
        If Not (oMyobRepository.ExistItem(sItemNumber)) Then
            'Create New Item
            If (Helper.Configuration.IsAddMYOBItemCard) Then
                If Not (oMyobExportQueue.IsItemInQueue(sItemNumber)) Then
                    'if this item doesn't exist in the queue, then create a new item record
                    oItem = New Version2.Inventory.Item
                    bIsNewRecord = True
                Else
                    'if this item DOES exist in the queue, then retrieve it from the queue
                    oItem = CType(oMyobExportQueue.GetItem(sItemNumber).Entity, Version2.Inventory.Item)

                    bIsNewRecord = True
                    bItemAlreadyAddedToQueue = True
                End If
            End If
        Else
            'Update Item
            If (Helper.Configuration.IsUpdateMYOBItems) Then
                If Not (oMyobExportQueue.IsItemInQueue(sItemNumber)) Then
                    'if this item doesn't exist in the queue, then retrieve the item from MYOB
                    oItem = oMyobRepository.GetItem(sItemNumber)
                    bIsNewRecord = False
                Else
                    'if this item DOES exist in the queue, then retrieve it from the queue
                    oItem = CType(oMyobExportQueue.GetItem(sItemNumber).Entity, Version2.Inventory.Item)

                    bIsNewRecord = False
                    bItemAlreadyAddedToQueue = True
                End If
            End If
        End If

        'Only set up the record if the item, or a valid account number, is available
        If Not (IsNothing(oItem)) Then
            'This data doesn't take effect in MYOB, and we *want* it to be EXACTLY the same every time

            oItem.Name = oItemRow.ItemDescription.Substring(0, Math.Min(oItemRow.ItemDescription.Length, 30))

            oItem.Description = oItemRow.Description.Substring(0, Math.Min(oItemRow.Description.Length, 255))

            If (bIsNewRecord) Then
                'Don't set these fields - if they exist in MYOB, we don't want to upset them, if 
                'they don't exist we want to default them to false
                oItem.Number = sItemNumber
                oItem.IsActive = True

                'We set these fields as follows - if an item record is NEW then we set the entire record.
                'if an item record EXISTS, we only want to update some aspects of it
                oItem.CustomList1 = Nothing
                oItem.CustomList2 = Nothing
                oItem.CustomList3 = Nothing
                oItem.CustomField1 = Nothing
                oItem.CustomField2 = Nothing
                oItem.CustomField3 = Nothing
                oItem.UseDescription = False

                'We need to *always* set this.  If we don't send an inventory account, then we have to set it to false
                'If the item is *already IN MYOB* then we don't set inventoried to false
                If Not (String.IsNullOrEmpty(oItemRow.InventoryAccountNumber)) Then
                    oItem.IsInventoried = True
                    oItem.AssetAccount = oMyobRepository.GetAccountLink(oItemRow.InventoryAccountNumber)
                    oItem.QuantityOnHand = 0
                    oItem.CurrentValue = 0
                    oItem.QuantityCommitted = 0
                    oItem.QuantityOnOrder = 0
                    oItem.QuantityAvailable = 0
                ElseIf (bItemAlreadyAddedToQueue = False) Then
                    oItem.IsInventoried = False 'This won't overwrite an existing record.
                End If

                'We need to *always* set this.  If we don't send an Expense account, then we have to set it to false
                'OR if the item doesn't have a cost account number (meaning that it is not a purchased item)
                'If the item is *already IN MYOB* then we don't set bought to false
                If Not (String.IsNullOrEmpty(oItemRow.CostAccountNumber)) Then
                    oItem.IsBought = True
                    ' IsInventoried must already be settled here, because it decides whether the
                    ' cost account becomes the cost-of-sales account or the expense account.
                    ' Moving the inventory step below this one would route the cost account the
                    ' wrong way.
                    If (oItem.IsInventoried) Then
                        oItem.CostOfSalesAccount = oMyobRepository.GetAccountLink(oItemRow.CostAccountNumber)
                    Else
                        oItem.ExpenseAccount = oMyobRepository.GetAccountLink(oItemRow.CostAccountNumber)
                    End If

                    ' Buying details are built only when none exist yet. An item retrieved from
                    ' the queue keeps the standard cost and tax code from the first row that
                    ' created them, and later rows do not replace them.
                    If (oItem.BuyingDetails Is Nothing) Then
                        oItem.BuyingDetails = New Version2.Inventory.ItemBuyingDetails

                        'Following fields only apply if ISBOUGHT is set (these are required fields)
                        oItem.BuyingDetails.StandardCost = oItemRow.Cost
                        ' A new buying record always uses one item per buying unit, and restocking
                        ' quantity and alert level both start at 0.
                        oItem.BuyingDetails.ItemsPerBuyingUnit = 1
                        oItem.BuyingDetails.TaxCode = oMyobRepository.GetTaxCodeLink(Helper.Configuration.MYOBTaxCodeWhenBought)
                        oItem.BuyingDetails.RestockingInformation = New Version2.Inventory.RestockingInformation

                        oItem.BuyingDetails.RestockingInformation.DefaultOrderQuantity = 0
                        oItem.BuyingDetails.RestockingInformation.MinimumLevelForRestockingAlert = 0
                    End If
                ElseIf (bItemAlreadyAddedToQueue = False) Then
                    oItem.IsBought = False 'This won't overwrite an existing record.
                End If

                'We need to *always* set this.  If we don't send an income account, then we have to set it to false
                'OR if the item doesn't have an income account number (meaning that it is not a sold item)
                'If the item is *already IN MYOB* then we don't set sold to false
                If Not (String.IsNullOrEmpty(oItemRow.AccountNumber)) Then
                    oItem.IsSold = True
                    oItem.IncomeAccount = oMyobRepository.GetAccountLink(oItemRow.AccountNumber)
                    oItem.BaseSellingPrice = oItemRow.ItemPrice

                    ' Selling details are likewise built only once. A later row can still change
                    ' BaseSellingPrice on the item itself, while SellingDetails.BaseSellingPrice
                    ' keeps the first row's price.
                    If (oItem.SellingDetails Is Nothing) Then
                        oItem.SellingDetails = New Version2.Inventory.ItemSellingDetails

                        'Following fields only apply if IsSold is set (these are required fields)
                        oItem.SellingDetails.BaseSellingPrice = oItemRow.ItemPrice
                        ' CalculateSalesTaxOn is set to 0, which the inline note marks as the
                        ' tax-code basis. Prices are sent tax exclusive with one item per selling
                        ' unit.
                        oItem.SellingDetails.CalculateSalesTaxOn = 0 'Tax Code
                        oItem.SellingDetails.IsTaxInclusive = False
                        oItem.SellingDetails.ItemsPerSellingUnit = 1
                        oItem.SellingDetails.TaxCode = oMyobRepository.GetTaxCodeLink(Helper.Configuration.MYOBTaxCodeWhenSold)

                    End If
                ElseIf (bItemAlreadyAddedToQueue = False) Then
                    oItem.IsSold = False 'This won't overwrite an existing record.
                End If
            Else
                ' For an item that already exists in MYOB, flags are only ever switched on, never
                ' cleared. A row without an inventory, income or cost account leaves the existing
                ' setting as it is.
                If Not (String.IsNullOrEmpty(oItemRow.InventoryAccountNumber)) Then
                    oItem.IsInventoried = True
                    oItem.AssetAccount = oMyobRepository.GetAccountLink(oItemRow.InventoryAccountNumber)
                End If

                'We need to *always* set this.  If we don't send an income account, then we have to set it to false
                'OR if the item doesn't have an income account number (meaning that it is not a sold item)
                'If the item is *already IN MYOB* then we don't set sold to false
                If Not (String.IsNullOrEmpty(oItemRow.AccountNumber)) Then
                    oItem.IsSold = True
                    oItem.IncomeAccount = oMyobRepository.GetAccountLink(oItemRow.AccountNumber)
                    oItem.BaseSellingPrice = oItemRow.ItemPrice

                    If (oItem.SellingDetails Is Nothing) Then
                        oItem.SellingDetails = New Version2.Inventory.ItemSellingDetails

                        'Following fields only apply if IsSold is set (these are required fields)
                        oItem.SellingDetails.BaseSellingPrice = oItemRow.ItemPrice
                        oItem.SellingDetails.CalculateSalesTaxOn = 0 'Tax Code
                        oItem.SellingDetails.IsTaxInclusive = False
                        oItem.SellingDetails.ItemsPerSellingUnit = 1
                        oItem.SellingDetails.TaxCode = oMyobRepository.GetTaxCodeLink(Helper.Configuration.MYOBTaxCodeWhenSold)

                    End If
                End If


                'We need to *always* set this.  If we don't send an Expense account, then we have to set it to false
                'OR if the item doesn't have a cost account number (meaning that it is not a purchased item)
                'If the item is *already IN MYOB* then we don't set bought to false
                If Not (String.IsNullOrEmpty(oItemRow.CostAccountNumber)) Then
                    oItem.IsBought = True
                    If (oItem.IsInventoried) Then
                        oItem.CostOfSalesAccount = oMyobRepository.GetAccountLink(oItemRow.CostAccountNumber)
                    Else
                        oItem.ExpenseAccount = oMyobRepository.GetAccountLink(oItemRow.CostAccountNumber)
                    End If

                    If (oItem.BuyingDetails Is Nothing) Then
                        oItem.BuyingDetails = New Version2.Inventory.ItemBuyingDetails

                        'Following fields only apply if ISBOUGHT is set (these are required fields)
                        oItem.BuyingDetails.StandardCost = oItemRow.Cost
                        oItem.BuyingDetails.ItemsPerBuyingUnit = 1
                        oItem.BuyingDetails.TaxCode = oMyobRepository.GetTaxCodeLink(Helper.Configuration.MYOBTaxCodeWhenBought)
                        oItem.BuyingDetails.RestockingInformation = New Version2.Inventory.RestockingInformation

                        oItem.BuyingDetails.RestockingInformation.DefaultOrderQuantity = 0
                        oItem.BuyingDetails.RestockingInformation.MinimumLevelForRestockingAlert = 0
                    End If
                End If


            End If

        End If

        ' When the item number was already queued, Nothing is returned so the caller never queues
        ' a second record for the same item number. Nothing is also returned when the item is new
        ' but item cards may not be added, or when it exists in MYOB but updates are off.
        If (bItemAlreadyAddedToQueue) Then
            oItem = Nothing
        End If

        Return oItem

    End Function

    ''' <summary>
    ''' Same rules as the invoice-row overload above, applied to a purchase detail row. Changes to
    ''' either overload must be made to both, or invoices and purchases will build different item
    ''' records.
    ''' </summary>
    Private Function BuildItemRecordForMYOBLive(ByVal oItemRow As CW.PSAInventory.PurchaseDetailRow, ByVal oMyobExportQueue As MyobExportQueue, _
                                              ByVal oMyobRepository As MyobNetRepository) As Version2.Inventory.Item

        Dim oItem As Version2.Inventory.Item = Nothing


        Dim bIsNewRecord As Boolean
        Dim bItemAlreadyAddedToQueue As Boolean = False

        Dim sItemNumber As String = oItemRow.ItemNumber.Substring(0, Math.Min(oItemRow.ItemNumber.Length, 30)).Trim()
        If Not (oMyobRepository.ExistItem(sItemNumber)) Then
            'Create New Item
            If (Helper.Configuration.IsAddMYOBItemCard) Then
                If Not (oMyobExportQueue.IsItemInQueue(sItemNumber)) Then
                    'if this item doesn't exist in the queue, then create a new item record
                    oItem = New Version2.Inventory.Item
                    bIsNewRecord = True
                Else
                    'if this item DOES exist in the queue, then retrieve it from the queue
                    oItem = CType(oMyobExportQueue.GetItem(sItemNumber).Entity, Version2.Inventory.Item)

                    bIsNewRecord = True
                    bItemAlreadyAddedToQueue = True
                End If
            End If
        Else
            'Update Item
            If (Helper.Configuration.IsUpdateMYOBItems) Then
                If Not (oMyobExportQueue.IsItemInQueue(sItemNumber)) Then
                    'if this item doesn't exist in the queue, then retrieve the item from MYOB
                    oItem = oMyobRepository.GetItem(sItemNumber)
                    bIsNewRecord = False
                Else
                    'if this item DOES exist in the queue, then retrieve it from the queue
                    oItem = CType(oMyobExportQueue.GetItem(sItemNumber).Entity, Version2.Inventory.Item)

                    bIsNewRecord = False
                    bItemAlreadyAddedToQueue = True
                End If
            End If
        End If

        'Only set up the record if the item, or a valid account number, is available
        If Not (IsNothing(oItem)) Then
            'This data doesn't take effect in MYOB, and we *want* it to be EXACTLY the same every time

            oItem.Name = oItemRow.ItemDescription.Substring(0, Math.Min(oItemRow.ItemDescription.Length, 30))

            oItem.Description = oItemRow.Description.Substring(0, Math.Min(oItemRow.Description.Length, 255))

            If (bIsNewRecord) Then
                'Don't set these fields - if they exist in MYOB, we don't want to upset them, if 
                'they don't exist we want to default them to false
                oItem.Number = sItemNumber
                oItem.IsActive = True

                'We set these fields as follows - if an item record is NEW then we set the entire record.
                'if an item record EXISTS, we only want to update some aspects of it
                oItem.CustomList1 = Nothing
                oItem.CustomList2 = Nothing
                oItem.CustomList3 = Nothing
                oItem.CustomField1 = Nothing
                oItem.CustomField2 = Nothing
                oItem.CustomField3 = Nothing
                oItem.UseDescription = False

                'We need to *always* set this.  If we don't send an inventory account, then we have to set it to false
                'If the item is *already IN MYOB* then we don't set inventoried to false
                If Not (String.IsNullOrEmpty(oItemRow.InventoryAccountNumber)) Then
                    oItem.IsInventoried = True
                    oItem.AssetAccount = oMyobRepository.GetAccountLink(oItemRow.InventoryAccountNumber)
                    oItem.QuantityOnHand = 0
                    oItem.CurrentValue = 0
                    oItem.QuantityCommitted = 0
                    oItem.QuantityOnOrder = 0
                    oItem.QuantityAvailable = 0
                ElseIf (bItemAlreadyAddedToQueue = False) Then
                    oItem.IsInventoried = False 'This won't overwrite an existing record.
                End If

                'We need to *always* set this.  If we don't send an Expense account, then we have to set it to false
                'OR if the item doesn't have a cost account number (meaning that it is not a purchased item)
                'If the item is *already IN MYOB* then we don't set bought to false
                If Not (String.IsNullOrEmpty(oItemRow.CostAccountNumber)) Then
                    oItem.IsBought = True
                    If (oItem.IsInventoried) Then
                        oItem.CostOfSalesAccount = oMyobRepository.GetAccountLink(oItemRow.CostAccountNumber)
                    Else
                        oItem.ExpenseAccount = oMyobRepository.GetAccountLink(oItemRow.CostAccountNumber)
                    End If

                    If (oItem.BuyingDetails Is Nothing) Then
                        oItem.BuyingDetails = New Version2.Inventory.ItemBuyingDetails

                        'Following fields only apply if ISBOUGHT is set (these are required fields)
                        oItem.BuyingDetails.StandardCost = oItemRow.Cost
                        oItem.BuyingDetails.ItemsPerBuyingUnit = 1
                        oItem.BuyingDetails.TaxCode = oMyobRepository.GetTaxCodeLink(Helper.Configuration.MYOBTaxCodeWhenBought)
                        oItem.BuyingDetails.RestockingInformation = New Version2.Inventory.RestockingInformation

                        oItem.BuyingDetails.RestockingInformation.DefaultOrderQuantity = 0
                        oItem.BuyingDetails.RestockingInformation.MinimumLevelForRestockingAlert = 0
                    End If
                ElseIf (bItemAlreadyAddedToQueue = False) Then
                    oItem.IsBought = False 'This won't overwrite an existing record.
                End If

                'We need to *always* set this.  If we don't send an income account, then we have to set it to false
                'OR if the item doesn't have an income account number (meaning that it is not a sold item)
                'If the item is *already IN MYOB* then we don't set sold to false
                If Not (String.IsNullOrEmpty(oItemRow.AccountNumber)) Then
                    oItem.IsSold = True
                    oItem.IncomeAccount = oMyobRepository.GetAccountLink(oItemRow.AccountNumber)
                    oItem.BaseSellingPrice = oItemRow.ItemPrice

                    If (oItem.SellingDetails Is Nothing) Then
                        oItem.SellingDetails = New Version2.Inventory.ItemSellingDetails

                        'Following fields only apply if IsSold is set (these are required fields)
                        oItem.SellingDetails.BaseSellingPrice = oItemRow.ItemPrice
                        oItem.SellingDetails.CalculateSalesTaxOn = 0 'Tax Code
                        oItem.SellingDetails.IsTaxInclusive = False
                        oItem.SellingDetails.ItemsPerSellingUnit = 1
                        oItem.SellingDetails.TaxCode = oMyobRepository.GetTaxCodeLink(Helper.Configuration.MYOBTaxCodeWhenSold)

                    End If
                ElseIf (bItemAlreadyAddedToQueue = False) Then
                    oItem.IsSold = False 'This won't overwrite an existing record.
                End If
            Else
                If Not (String.IsNullOrEmpty(oItemRow.InventoryAccountNumber)) Then
                    oItem.IsInventoried = True
                    oItem.AssetAccount = oMyobRepository.GetAccountLink(oItemRow.InventoryAccountNumber)
                End If

                'We need to *always* set this.  If we don't send an income account, then we have to set it to false
                'OR if the item doesn't have an income account number (meaning that it is not a sold item)
                'If the item is *already IN MYOB* then we don't set sold to false
                If Not (String.IsNullOrEmpty(oItemRow.AccountNumber)) Then
                    oItem.IsSold = True
                    oItem.IncomeAccount = oMyobRepository.GetAccountLink(oItemRow.AccountNumber)
                    oItem.BaseSellingPrice = oItemRow.ItemPrice

                    If (oItem.SellingDetails Is Nothing) Then
                        oItem.SellingDetails = New Version2.Inventory.ItemSellingDetails

                        'Following fields only apply if IsSold is set (these are required fields)
                        oItem.SellingDetails.BaseSellingPrice = oItemRow.ItemPrice
                        oItem.SellingDetails.CalculateSalesTaxOn = 0 'Tax Code
                        oItem.SellingDetails.IsTaxInclusive = False
                        oItem.SellingDetails.ItemsPerSellingUnit = 1
                        oItem.SellingDetails.TaxCode = oMyobRepository.GetTaxCodeLink(Helper.Configuration.MYOBTaxCodeWhenSold)

                    End If
                End If


                'We need to *always* set this.  If we don't send an Expense account, then we have to set it to false
                'OR if the item doesn't have a cost account number (meaning that it is not a purchased item)
                'If the item is *already IN MYOB* then we don't set bought to false
                If Not (String.IsNullOrEmpty(oItemRow.CostAccountNumber)) Then
                    oItem.IsBought = True
                    If (oItem.IsInventoried) Then
                        oItem.CostOfSalesAccount = oMyobRepository.GetAccountLink(oItemRow.CostAccountNumber)
                    Else
                        oItem.ExpenseAccount = oMyobRepository.GetAccountLink(oItemRow.CostAccountNumber)
                    End If

                    If (oItem.BuyingDetails Is Nothing) Then
                        oItem.BuyingDetails = New Version2.Inventory.ItemBuyingDetails

                        'Following fields only apply if ISBOUGHT is set (these are required fields)
                        oItem.BuyingDetails.StandardCost = oItemRow.Cost
                        oItem.BuyingDetails.ItemsPerBuyingUnit = 1
                        oItem.BuyingDetails.TaxCode = oMyobRepository.GetTaxCodeLink(Helper.Configuration.MYOBTaxCodeWhenBought)
                        oItem.BuyingDetails.RestockingInformation = New Version2.Inventory.RestockingInformation

                        oItem.BuyingDetails.RestockingInformation.DefaultOrderQuantity = 0
                        oItem.BuyingDetails.RestockingInformation.MinimumLevelForRestockingAlert = 0
                    End If
                End If


            End If

        End If

        ' Returns Nothing for an item number already in the queue, so each number is queued at
        ' most once per export.
        If (bItemAlreadyAddedToQueue) Then
            oItem = Nothing
        End If

        Return oItem

    End Function


    Private Function GetMyobSaleStatus() As Helper.MyobSaleStatus

        Dim oState As New Helper.MyobSaleStatus

        Select Case Helper.Configuration.ExportSalesAS
            Case "Q"
                oState = Helper.MyobSaleStatus.Quote
            Case "O"
                oState = Helper.MyobSaleStatus.Order
            Case "I"
                oState = Helper.MyobSaleStatus.Invoice
        End Select

        Return oState

    End Function

    ''' <summary>
    ''' Maps the expense code: Q quote, O order, B bill. Any other code returns the enum's zero
    ''' value.
    ''' </summary>
    Private Function GetMyobExpenseStatus() As Helper.MyobPurchaseStatus

        Dim oState As New Helper.MyobPurchaseStatus

        Select Case Helper.Configuration.ExportServicePurchaseExpensesAs
            Case "Q"
                oState = Helper.MyobPurchaseStatus.Quote
            Case "O"
                oState = Helper.MyobPurchaseStatus.Order
            Case "B"
                oState = Helper.MyobPurchaseStatus.Bill
        End Select


        Return oState

    End Function


    ''' <summary>
    ''' Maps the purchase code with the same letters as expenses, read from the purchase setting.
    ''' </summary>
    Private Function GetMyobPurchaseStatus() As Helper.MyobPurchaseStatus

        Dim oState As New Helper.MyobPurchaseStatus

        Select Case Helper.Configuration.ExportPurchasesAS
            Case "Q"
                oState = Helper.MyobPurchaseStatus.Quote
            Case "O"
                oState = Helper.MyobPurchaseStatus.Order
            Case "B"
                oState = Helper.MyobPurchaseStatus.Bill
        End Select


        Return oState

    End Function


    '   Given a fieldmapping and a tablestructurehash (so that we can find the RIGHT data) retrieve and return this value
    Private Function RetrieveMappingValue(ByVal oDataRow As DataRow, ByVal oFieldMapping As FieldMapping, ByVal oTableStructureHash As Hashtable) As Object
        If IsNothing(oDataRow) Then
            Throw New ArgumentNullException("oDatarow")
        End If

        If IsNothing(oFieldMapping) Then
            Throw New ArgumentNullException("oFieldMapping")
        End If

        If IsNothing(oTableStructureHash) Then
            Throw New ArgumentNullException("oTableStructureHash")
        End If

        Dim oValue As Object = Nothing

        ' The mapping's table must be one of the rows in the hierarchy hash, which holds the
        ' starting row and all of its ancestors. Otherwise this throws InvalidOperationException.
        If Not (oTableStructureHash.ContainsKey(oFieldMapping.PSATableName)) Then
            Throw New InvalidOperationException(String.Format("Cannot find source with table name '{0}' in oTableStructureHash.", oFieldMapping.PSATableName))
        End If

        Dim oSource As DataRow = CType(oTableStructureHash(oFieldMapping.PSATableName), DataRow)

        ' DataRow's indexer throws when the field name is not a column of that table. A database
        ' null comes back as DBNull.Value, not Nothing.
        oValue = oSource(oFieldMapping.PSAFieldName)

        Return oValue
    End Function

    ''' <summary>
    ''' Builds a hash keyed by table name that holds the given row and every parent row reachable
    ''' through the datasource's relation list.
    ''' </summary>
    Private Function BuildRowHierarchyHash(ByVal oLowestLevelRow As DataRow, ByVal oMappingDatasource As MappingDatasource) As Hashtable
        Dim oHash As New Hashtable()
        FillHierarchyHash(oLowestLevelRow, oMappingDatasource.PSARelationList, oHash)

        Return oHash
    End Function

    '   Given a child row, uses the relation list to populate the hash with all parent rows 
    'all the way up
    Private Sub FillHierarchyHash(ByVal oChildRow As DataRow, ByVal oRelationList As PSARelationList, ByRef oHashToAddTo As Hashtable)
        If IsNothing(oChildRow) Then
            Throw New ArgumentNullException("oChildRow")
        End If

        If IsNothing(oRelationList) Then
            Throw New ArgumentNullException("oRelationList")
        End If

        If IsNothing(oHashToAddTo) Then
            Throw New ArgumentNullException("oHashToAddTo")
        End If

        ' Hashtable.Add throws on a duplicate key. If the relation list leads to the same table
        ' twice, for example two paths to one parent table, the build fails here.
        oHashToAddTo.Add(oChildRow.Table.TableName, oChildRow)

        Dim oRelationsWithChild As List(Of PSARelation)

        oRelationsWithChild = oRelationList.GetRelationsWithChild(oChildRow.Table.TableName)

        Dim oParentRow As DataRow
        For Each oRelation As PSARelation In oRelationsWithChild
            ' Each relation must yield a parent row. A missing parent passes Nothing to the
            ' recursive call, which then throws ArgumentNullException.
            oParentRow = oChildRow.GetParentRow(oRelation.RelationName)
            FillHierarchyHash(oParentRow, oRelationList, oHashToAddTo)
        Next
    End Sub

#End Region

#Region "Methods - Prepare export"

    ' MYOB's lengths of the mapped text fields that a mapping may mark Truncate. Identifiers are never
    ' cut here: the PSA load already cuts numbers and card ids as the profile says.
    Private Shared ReadOnly MyobFieldLengths As New Dictionary(Of String, Integer) From {{"CompanyName", 50}, {"Description", 255}}

    ''' <summary>
    ''' Queues the valid invoices that are not excluded: each one's customer card, its item cards (item
    ''' sales), then the sale as a quote, order or invoice, as the status says.
    ''' </summary>
    Private Sub PrepareInvoices(ByVal oBatch As CW.Batch, ByVal oExclusions As ExportExclusions, ByVal oExportOption As Enums.InvoiceExportOptions, _
                                ByVal oStatus As Helper.MyobSaleStatus, ByVal oMyobExportQueue As MyobExportQueue, ByVal oMyobRepository As MyobNetRepository)
        ' Without a known status there is nothing to export the invoices as.
        If oStatus = Helper.MyobSaleStatus.Null Then Return

        Dim oDataset As PSAInvoice = oBatch.InvoiceDataset
        Dim bItems As Boolean = (oExportOption = Enums.InvoiceExportOptions.ItemSales)
        Dim oDatasource As MappingDatasource = Helper.FindMappingDatasource(If(bItems, Enums.DatasourceNameEnum.ItemSalesFromInvoices, Enums.DatasourceNameEnum.ServiceSalesFromInvoices), _
                                                                           Helper.GetMyobMapping("Sale").MappingDatasourceList)

        For Each oHead As TransactionRow In oDataset.Transaction
            If Not oHead.IsValid OrElse oExclusions.InvoiceNumbers.Contains(oHead.DocumentNumber) Then Continue For

            For Each oCustomerRow As CustomerRow In oDataset.Customer.Where(Function(x) x.IsValid AndAlso x.CustomerID = oHead.CustomerID)
                QueueCard(Of Customer)(oCustomerRow, Enums.DatasourceNameEnum.Customer, String.Empty, _Configuration.IsAddMYOBCustomerCards, _
                                       _Configuration.IsUpdatedMYOBCustomerCards, oMyobExportQueue, oMyobRepository)
            Next

            Dim sNumber As String = Nothing
            Dim oValues As Dictionary(Of String, Object) = Nothing
            Dim oItemLines As New List(Of ItemInvoiceLine)
            Dim oServiceLines As New List(Of ServiceInvoiceLine)
            For Each oRow As TransactionDetailRow In oHead.GetChildRows("Transaction_TransactionDetail")
                oValues = ReadMappedValues(oRow, oDatasource, oMyobRepository, sNumber)
                If bItems Then
                    oItemLines.Add(New ItemInvoiceLine With {.Type = InvoiceLineType.Transaction, .Description = MappedValue(oValues, "Description"), _
                        .ShipQuantity = MappedValue(oValues, "ShipQuantity"), .UnitPrice = MappedValue(oValues, "UnitPrice"), .Total = MappedValue(oValues, "Total"), _
                        .Job = GetJobLink(oValues, oMyobRepository), .TaxCode = GetLineTaxCodeLink(oValues, oRow, oMyobRepository), _
                        .Item = QueueItem(BuildItemRecordForMYOBLive(oRow, oMyobExportQueue, oMyobRepository), oRow.ItemNumber, oMyobExportQueue, oMyobRepository)})
                Else
                    oServiceLines.Add(New ServiceInvoiceLine With {.Type = InvoiceLineType.Transaction, .Description = MappedValue(oValues, "Description"), _
                        .Total = MappedValue(oValues, "Total"), .Account = MappedValue(oValues, "Account"), _
                        .Job = GetJobLink(oValues, oMyobRepository), .TaxCode = GetLineTaxCodeLink(oValues, oRow, oMyobRepository)})
                End If
            Next
            If IsNothing(oValues) Then Continue For

            Dim oInvoice As Version2.Sale.Invoice
            If bItems Then
                oInvoice = New ItemInvoice With {.Lines = oItemLines.ToArray()}
            Else
                oInvoice = New ServiceInvoice With {.Lines = oServiceLines.ToArray()}
            End If
            oInvoice.Number = sNumber
            oInvoice.Date = MappedValue(oValues, "Date")
            Dim sCustomerId As String = MappedValue(oValues, "Customer")
            ' A card queued in this export is not in MYOB yet, so its link carries the id alone.
            oInvoice.Customer = If(oMyobRepository.GetCustomerLink(sCustomerId), New CustomerLink With {.DisplayID = sCustomerId})
            oInvoice.IsTaxInclusive = MappedValue(oValues, "IsTaxInclusive")
            oInvoice.FreightTaxCode = oMyobRepository.GetTaxCodeLink(_Configuration.MYOBGSTTaxCode)
            ' Empty terms leave the customer card's terms in force.
            oInvoice.Terms = New InvoiceTerms
            oInvoice.InvoiceDeliveryStatus = GetMyobLiveInvoiceDeliveryStatus()

            Select Case oStatus
                Case Helper.MyobSaleStatus.Quote
                    oMyobExportQueue.Add(sNumber, ConvertInvoiceToQuote(oInvoice), True)
                Case Helper.MyobSaleStatus.Order
                    oMyobExportQueue.Add(sNumber, ConvertInvoiceToOrder(oInvoice), True)
                Case Helper.MyobSaleStatus.Invoice
                    oMyobExportQueue.Add(sNumber, oInvoice, True)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Queues the valid expenses that are not excluded as service purchases, the one expense export
    ''' option.
    ''' </summary>
    Private Sub PrepareExpenses(ByVal oBatch As CW.Batch, ByVal oExclusions As ExportExclusions, ByVal oExportOption As Enums.ExpenseExportOptions, _
                                ByVal oStatus As Helper.MyobPurchaseStatus, ByVal oMyobExportQueue As MyobExportQueue, ByVal oMyobRepository As MyobNetRepository)
        If oStatus = Helper.MyobPurchaseStatus.Null Then Return

        Dim oDataset As PSAExpense = oBatch.ExpenseDataset
        Dim oDatasource As MappingDatasource = Helper.FindMappingDatasource(Enums.DatasourceNameEnum.ServicePurchasesFromExpenses, Helper.GetMyobMapping("Purchase").MappingDatasourceList)

        For Each oHead As PSAExpense.ExpenseTransactionRow In oDataset.ExpenseTransaction
            If oHead.IsValid AndAlso Not oExclusions.ExpenseNumbers.Contains(oHead.DocumentNumber) Then
                QueuePurchase(oHead, oDataset.Vendor, Enums.DatasourceNameEnum.VendorFromExpenses, oDatasource, False, oStatus, _
                              GetMyobLiveExpenseDeliveryStatus(), oMyobExportQueue, oMyobRepository)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Queues the valid purchases that are not excluded, as item or service purchases by the export
    ''' option.
    ''' </summary>
    Private Sub PrepareInventory(ByVal oBatch As CW.Batch, ByVal oExclusions As ExportExclusions, ByVal oExportOption As Enums.PurchaseExportOptions, _
                                 ByVal oStatus As Helper.MyobPurchaseStatus, ByVal oMyobExportQueue As MyobExportQueue, ByVal oMyobRepository As MyobNetRepository)
        If oStatus = Helper.MyobPurchaseStatus.Null Then Return

        Dim oDataset As PSAInventory = oBatch.InventoryDataset
        Dim bItems As Boolean = (oExportOption = Enums.PurchaseExportOptions.ItemPurchases)
        Dim oDatasource As MappingDatasource = Helper.FindMappingDatasource(If(bItems, Enums.DatasourceNameEnum.ItemPurchasesFromInventory, Enums.DatasourceNameEnum.ServicePurchasesFromInventory), _
                                                                           Helper.GetMyobMapping("Purchase").MappingDatasourceList)

        For Each oHead As PSAInventory.PurchaseTransactionRow In oDataset.PurchaseTransaction
            If oHead.IsValid AndAlso Not oExclusions.PurchaseNumbers.Contains(oHead.DocumentNumber) Then
                QueuePurchase(oHead, oDataset.Vendor, Enums.DatasourceNameEnum.Vendor, oDatasource, bItems, oStatus, _
                              GetMyobLivePurchaseDeliveryStatus(), oMyobExportQueue, oMyobRepository)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Queues one expense or purchase: its supplier card, its item cards (item purchases), then the
    ''' bill, or a purchase order for an order or a quote (MYOB has no purchase quotes). Freight lines
    ''' ("PF") are in the header's Freight, so they make no bill line.
    ''' </summary>
    Private Sub QueuePurchase(ByVal oHead As PSASupplierDocumentRow, ByVal oVendors As DataTable, ByVal oVendorDatasource As Enums.DatasourceNameEnum, _
                              ByVal oDatasource As MappingDatasource, ByVal bItems As Boolean, ByVal oStatus As Helper.MyobPurchaseStatus, _
                              ByVal oDeliveryStatus As DocumentAction, ByVal oMyobExportQueue As MyobExportQueue, ByVal oMyobRepository As MyobNetRepository)
        For Each oVendorRow As PSAVendorRow In oVendors.Rows
            If oVendorRow.IsValid AndAlso oVendorRow.VendorID = oHead.VendorID Then
                QueueCard(Of Supplier)(oVendorRow, oVendorDatasource, _Configuration.SupplierCardPrefix, _Configuration.IsAddMYOBSupplierCards, _
                                       _Configuration.IsUpdateMYOBSupplierCards, oMyobExportQueue, oMyobRepository)
            End If
        Next

        Dim sNumber As String = Nothing
        Dim oValues As Dictionary(Of String, Object) = Nothing
        Dim oItemLines As New List(Of ItemBillLine)
        Dim oServiceLines As New List(Of ServiceBillLine)
        For Each oRow As PSADetailRow In oHead.GetChildRows(oHead.Table.ChildRelations(0))
            oValues = ReadMappedValues(oRow, oDatasource, oMyobRepository, sNumber)
            If oRow.GLTypeID = "PF" Then Continue For
            If bItems Then
                Dim oItemRow As PSAInventory.PurchaseDetailRow = oRow
                oItemLines.Add(New ItemBillLine With {.Type = BillLineType.Transaction, .Description = MappedValue(oValues, "Description"), _
                    .BillQuantity = MappedValue(oValues, "BillQuantity"), .ReceivedQuantity = MappedValue(oValues, "ReceivedQuantity"), _
                    .UnitPrice = MappedValue(oValues, "UnitPrice"), .Total = MappedValue(oValues, "Total"), _
                    .Job = GetJobLink(oValues, oMyobRepository), .TaxCode = GetLineTaxCodeLink(oValues, oRow, oMyobRepository), _
                    .Item = QueueItem(BuildItemRecordForMYOBLive(oItemRow, oMyobExportQueue, oMyobRepository), oItemRow.ItemNumber, oMyobExportQueue, oMyobRepository)})
            Else
                oServiceLines.Add(New ServiceBillLine With {.Type = BillLineType.Transaction, .Description = MappedValue(oValues, "Description"), _
                    .Total = MappedValue(oValues, "Total"), .Account = MappedValue(oValues, "Account"), _
                    .Job = GetJobLink(oValues, oMyobRepository), .TaxCode = GetLineTaxCodeLink(oValues, oRow, oMyobRepository)})
            End If
        Next
        If IsNothing(oValues) Then Return

        Dim oBill As Bill
        If bItems Then
            oBill = New ItemBill With {.Lines = oItemLines.ToArray()}
        Else
            oBill = New ServiceBill With {.Lines = oServiceLines.ToArray()}
        End If
        oBill.Number = sNumber
        oBill.Date = MappedValue(oValues, "Date")
        Dim sSupplierId As String = MappedValue(oValues, "Supplier")
        oBill.Supplier = If(oMyobRepository.GetSupplierLink(sSupplierId), New SupplierLink With {.DisplayID = sSupplierId})
        oBill.IsTaxInclusive = MappedValue(oValues, "IsTaxInclusive")
        oBill.IsReportable = _Configuration.BillIsReportable
        oBill.Freight = MappedValue(oValues, "Freight")
        oBill.FreightTaxCode = oMyobRepository.GetTaxCodeLink(If(_Configuration.IsTaxableProcurementFreight, _Configuration.MYOBGSTTaxCode, _Configuration.MYOBTaxExemptCode))
        oBill.Terms = New InvoiceTerms
        oBill.BillDeliveryStatus = oDeliveryStatus

        If oStatus = Helper.MyobPurchaseStatus.Bill Then
            oMyobExportQueue.Add(sNumber, oBill, True)
        Else
            oMyobExportQueue.Add(sNumber, ConvertBillToOrder(oBill), True)
        End If
    End Sub

    ''' <summary>
    ''' Queues a customer or supplier card once per export: a new card when MYOB has none with its id
    ''' and adding is allowed, or the existing card, changed, when updating is allowed. The card's
    ''' mapping is the MYOB table named as the card type; sPrefix goes before the mapped id.
    ''' </summary>
    Private Sub QueueCard(Of TCard As {Contact, New})(ByVal oCardRow As DataRow, ByVal oDatasourceName As Enums.DatasourceNameEnum, ByVal sPrefix As String, _
                                                    ByVal bAdd As Boolean, ByVal bUpdate As Boolean, ByVal oMyobExportQueue As MyobExportQueue, ByVal oMyobRepository As MyobNetRepository)
        Dim sCardId As String = Nothing
        Dim oValues As Dictionary(Of String, Object) = ReadMappedValues(oCardRow, Helper.FindMappingDatasource(oDatasourceName, Helper.GetMyobMapping(GetType(TCard).Name).MappingDatasourceList), _
                                                                        oMyobRepository, sCardId)
        sCardId = sPrefix & sCardId

        If oMyobExportQueue.Items.Any(Function(x) x.Key = sCardId AndAlso TypeOf x.Entity Is TCard) Then Return
        ' An expense may go to an employee card; that card is left as it is.
        If GetType(TCard) Is GetType(Supplier) AndAlso oMyobRepository.ExistEmployee(sCardId) Then Return

        Dim oCard As TCard = oMyobRepository.GetCard(Of TCard)(sCardId)
        If IsNothing(oCard) Then
            If Not bAdd Then Return
            oCard = New TCard With {.DisplayID = sCardId}
        ElseIf Not bUpdate OrElse oCard.IsIndividual OrElse oCard.CompanyName = MappedValue(oValues, "CompanyName") Then
            ' Only a company card's name is mapped, so an individual's card is never changed.
            Return
        End If

        oCard.CompanyName = MappedValue(oValues, "CompanyName")
        oMyobExportQueue.Add(sCardId, oCard, oCard.UID = Guid.Empty)
    End Sub

    ''' <summary>
    ''' Queues the item card BuildItemRecordForMYOBLive returned (Nothing when it is queued already, or
    ''' may not be added or updated) under the item number as that function cuts it, and returns the
    ''' line's link to the item.
    ''' </summary>
    Private Function QueueItem(ByVal oItem As Version2.Inventory.Item, ByVal sItemNumber As String, ByVal oMyobExportQueue As MyobExportQueue, _
                               ByVal oMyobRepository As MyobNetRepository) As Version2.Inventory.ItemLink
        sItemNumber = sItemNumber.Substring(0, Math.Min(sItemNumber.Length, 30)).Trim()
        If Not IsNothing(oItem) Then
            oMyobExportQueue.Add(sItemNumber, oItem, oItem.UID = Guid.Empty)
        End If

        Return If(oMyobRepository.GetItemLink(sItemNumber), New Version2.Inventory.ItemLink With {.Number = sItemNumber})
    End Function

    Private Function GetJobLink(ByVal oValues As Dictionary(Of String, Object), ByVal oMyobRepository As MyobNetRepository) As Version2.GeneralLedger.JobLink
        Dim sJobNumber As String = MappedValue(oValues, "Job")
        Return If(String.IsNullOrEmpty(sJobNumber), Nothing, oMyobRepository.GetJobLink(sJobNumber))
    End Function

    ' The line's tax code, or else the profile's GST code for a taxed line and its exempt code otherwise.
    Private Function GetLineTaxCodeLink(ByVal oValues As Dictionary(Of String, Object), ByVal oRow As DataRow, ByVal oMyobRepository As MyobNetRepository) As Version2.GeneralLedger.TaxCodeLink
        Dim sTaxCode As String = MappedValue(oValues, "TaxCode")
        If String.IsNullOrEmpty(sTaxCode) Then
            sTaxCode = If(CDec(oRow("TaxAmount")) <> 0, _Configuration.MYOBGSTTaxCode, _Configuration.MYOBTaxExemptCode)
        End If

        Return oMyobRepository.GetTaxCodeLink(sTaxCode)
    End Function

    ''' <summary>
    ''' Copies a sale invoice into a quote of the matching kind, as ConvertInvoiceToOrder does for
    ''' orders.
    ''' </summary>
    Private Function ConvertInvoiceToQuote(ByVal _Invoice As Version2.Sale.Invoice) As Quote
        Dim oMyobQuote As Quote
        If TypeOf _Invoice Is ItemInvoice Then
            oMyobQuote = New ItemQuote With {.Lines = CType(_Invoice, ItemInvoice).Lines.Select(Function(x) New ItemQuoteLine With {.Type = QuoteLineType.Transaction, _
                .Description = x.Description, .ShipQuantity = x.ShipQuantity, .UnitPrice = x.UnitPrice, .DiscountPercent = x.DiscountPercent, .Total = x.Total, _
                .Job = x.Job, .TaxCode = x.TaxCode, .Item = x.Item}).ToArray()}
        Else
            oMyobQuote = New ServiceQuote With {.Lines = CType(_Invoice, ServiceInvoice).Lines.Select(Function(x) New ServiceQuoteLine With {.Type = QuoteLineType.Transaction, _
                .Description = x.Description, .Total = x.Total, .Account = x.Account, .Job = x.Job, .TaxCode = x.TaxCode}).ToArray()}
        End If

        oMyobQuote.Number = _Invoice.Number
        oMyobQuote.Date = _Invoice.Date
        oMyobQuote.Customer = _Invoice.Customer
        oMyobQuote.Terms = If(_Invoice.Terms Is Nothing, New QuoteTerms, New QuoteTerms With {.PaymentIsDue = _Invoice.Terms.PaymentIsDue, .BalanceDueDate = _Invoice.Terms.BalanceDueDate, _
                                                .DiscountForEarlyPayment = _Invoice.Terms.DiscountForEarlyPayment})
        oMyobQuote.Freight = _Invoice.Freight
        oMyobQuote.FreightTaxCode = _Invoice.FreightTaxCode
        oMyobQuote.IsTaxInclusive = _Invoice.IsTaxInclusive
        oMyobQuote.DeliveryStatus = _Invoice.InvoiceDeliveryStatus
        Return oMyobQuote
    End Function

    ''' <summary>
    ''' Reads the mapped values of a row and of its parent rows, keyed by MYOB field name: text marked
    ''' Truncate is cut to the MYOB field's length and an account number becomes an account link. The
    ''' identifier's value (document number or card id) also goes to sIdentifier.
    ''' </summary>
    Private Function ReadMappedValues(ByVal oRow As DataRow, ByVal oMappingDatasource As MappingDatasource, ByVal oMyobRepository As MyobNetRepository, _
                                      ByRef sIdentifier As String) As Dictionary(Of String, Object)
        Dim oValues As New Dictionary(Of String, Object)
        Dim oHash As Hashtable = BuildRowHierarchyHash(oRow, oMappingDatasource)
        Dim iLength As Integer

        For Each oFieldMapping As FieldMapping In oMappingDatasource.FieldMappingList
            Dim oValue As Object = RetrieveMappingValue(oRow, oFieldMapping, oHash)
            If IsDBNull(oValue) Then oValue = Nothing

            If oFieldMapping.IsTruncate AndAlso TypeOf oValue Is String AndAlso MyobFieldLengths.TryGetValue(oFieldMapping.MyobFieldName, iLength) Then
                oValue = CStr(oValue).Substring(0, Math.Min(CStr(oValue).Length, iLength))
            End If
            If oFieldMapping.IsIdentifier Then sIdentifier = oValue
            If oFieldMapping.IsMyobAccountNumber Then
                oValue = If(String.IsNullOrEmpty(oValue), Nothing, oMyobRepository.GetAccountLink(oValue))
            End If

            oValues(oFieldMapping.MyobFieldName) = oValue
        Next

        Return oValues
    End Function

    ' A mapped value, or Nothing when the mapping has no such MYOB field.
    Private Shared Function MappedValue(ByVal oValues As Dictionary(Of String, Object), ByVal sMyobFieldName As String) As Object
        Dim oValue As Object = Nothing
        oValues.TryGetValue(sMyobFieldName, oValue)
        Return oValue
    End Function

#End Region

#Region "Progress Updated Event"
    ''' <summary>
    ''' Signature of the ProgressUpdated event. It reports a percentage and a message.
    ''' </summary>
    Public Delegate Sub ProgressEventHandler(ByVal sender As Object, ByVal e As ProgressEventArgs)
    Public Event ProgressUpdated As ProgressEventHandler
    ''' <summary>
    ''' Progress data for ProgressUpdated. Value holds a percentage, and 0 with an empty message
    ''' means progress has been reset.
    ''' </summary>
    Public Class ProgressEventArgs

        Inherits EventArgs

#Region "Private Instance Data"

        Private _Value As Integer
        Private _Message As String

#End Region

#Region "Public Properties"

        Public Property Value() As Integer
            Get
                Return _Value
            End Get
            Set(ByVal sVal As Integer)
                _Value = sVal
            End Set
        End Property

        Public Property Message() As String
            Get
                Return _Message
            End Get
            Set(ByVal sVal As String)
                _Message = sVal
            End Set
        End Property

#End Region

#Region "Constructors"

        ''' <summary>
        ''' The default is 0 percent with an empty message, the same values used to reset progress
        ''' when the licence check fails.
        ''' </summary>
        Public Sub New()
            MyClass.New(0, String.Empty)
        End Sub

        Public Sub New(ByVal Value As Integer, ByVal Message As String)
            _Value = Value
            _Message = Message
        End Sub

#End Region

    End Class
#End Region
End Class
