Imports VelriRen.MyobLiveIntegration.CW
Imports System.Runtime.InteropServices
Imports System.Xml
Imports VelriRen.MyobLiveIntegration.MYOBLive
Imports VelriRen.MyobLiveIntegration
Imports VelriRen.MyobLiveIntegration.MYOBLive.Entities
Imports log4net
Imports Cyvorix.Framework.Crypto
Imports Cyvorix.Framework.LicenseValidator

Public Class Helper
    ''' <summary>
    ''' Holds the parsed mapping document for the life of the process. It stays Nothing until
    ''' SetMyobMapping runs, and the MyobMappingXML property throws while it is Nothing.
    ''' </summary>
    Private Shared _MyobMappingXML As XmlDocument = Nothing
    ''' <summary>
    ''' Holds the mapping objects built from the document. SetMyobMapping assigns it right after
    ''' _MyobMappingXML, and every mapping lookup reads it through the MyobMappingList property.
    ''' </summary>
    Private Shared _MyobMappingList As MyobMappingList
    ''' <summary>
    ''' Holds the process-wide current settings, with no guard: it can be Nothing, in which case
    ''' GetConfigForLicensing tries to load the Default section into it.
    ''' </summary>
    Private Shared _Configuration As Configuration

    ''Gets the WebRequestSettings object from Configuration.
    ''We need to use "1" instead of CwCompaniesID for PtPass parameter.
    Public Shared Function GetWebRequestSettingsFromConfiguration(ByVal oConfiguration As Configuration) As WebRequestSettings
        ' The literal "1" goes in the PtPass position and every other value comes from the
        ' Configuration, so the argument order here must match the WebRequestSettings constructor.
        Return New WebRequestSettings(oConfiguration.VelriRenUserName, oConfiguration.VelriRenPassword, oConfiguration.VelriRenSite, _
                                      oConfiguration.VelriRenCompanyID, "1", oConfiguration.VelriRenPublicAPIKey, oConfiguration.VelriRenPrivateAPIKey, oConfiguration.VelriRenAPIVersion)
    End Function

    ''Gets the WebRequestSettings object from Configuration.
    ''We need to use "1" instead of CwCompaniesID for PtPass parameter.
    Public Shared Function GetWebRequestSettingsFromConfiguration(ByVal VelriRenUserName As String, _
                                                                  ByVal VelriRenPassword As String, _
                                                                  ByVal VelriRenSite As String, _
                                                                  ByVal VelriRenCompanyID As String, _
                                                                  ByVal PtPass As String, _
                                                                  ByVal VelriRenPublicAPIKey As String, _
                                                                  ByVal VelriRenPrivateAPIKey As String, _
                                                                  ByVal VelriRenAPIVersion As String) As WebRequestSettings
        ' The PtPass argument is accepted but not passed on; the constructor receives "1" in that
        ' position, as in the overload above, so callers such as TestVelriRenConnection cannot
        ' change it through this parameter.
        Return New WebRequestSettings(VelriRenUserName, VelriRenPassword, VelriRenSite, VelriRenCompanyID, "1", VelriRenPublicAPIKey, VelriRenPrivateAPIKey, VelriRenAPIVersion)
    End Function


    ''Singleton that stores Myob Mapping XML.
    Public Shared ReadOnly Property MyobMappingXML() As XmlDocument
        Get
            ' Precondition: SetMyobMapping must already have been called. Reading before that
            ' throws InvalidOperationException instead of returning Nothing.
            If IsNothing(_MyobMappingXML) Then
                Throw New InvalidOperationException("Helper._MyobMappingXML is not set.")
            End If
            Return _MyobMappingXML
        End Get
    End Property

    Public Shared ReadOnly Property MyobMappingList() As MyobMappingList
        Get
            ' Has the same precondition as MyobMappingXML. GetMyobMapping reads through this
            ' property, so it raises the same exception when no mapping has been set.
            If IsNothing(_MyobMappingList) Then
                Throw New InvalidOperationException("Helper._MyobMappingList is not set.")
            End If
            Return _MyobMappingList
        End Get
    End Property

    ''Sets the mapping XMLDoc
    Public Shared Sub SetMyobMapping(ByVal oXmlDoc As XmlDocument)
        ' A Nothing document is rejected before either field changes, so a failed call leaves the
        ' previous mapping in place.
        If IsNothing(oXmlDoc) Then
            Throw New ArgumentNullException("oXmlDoc")
        End If
        ' The document is stored before it is parsed, so if GetMyobMappingList throws on a
        ' malformed document, the new document is kept while the list stays as it was.
        _MyobMappingXML = oXmlDoc
        _MyobMappingList = GetMyobMappingList(_MyobMappingXML)
    End Sub

    ''Singleton that stores Configuration.
    Public Shared Property Configuration() As Configuration
        Get
            ' Unlike the mapping properties, this one has no guard and returns Nothing until
            ' something assigns it, for example GetConfigForLicensing.
            Return _Configuration
        End Get
        Set(value As Configuration)
            _Configuration = value
        End Set
    End Property

    ''gets the MyobMapping based on the table names
    Public Shared Function GetMyobMapping(ByVal oMyobTableName As String) As MyobMapping
        ' Searches the shared list in order. The first mapping whose MyobTableName equals the
        ' argument wins, so a table name repeated later in the XML is never returned.
        Dim oMyobMapping As MyobMapping = Nothing
        For Each myMapping As MyobMapping In MyobMappingList
            If myMapping.MyobTableName = oMyobTableName Then
                oMyobMapping = myMapping
                Exit For
            End If
        Next

        ' A missing table is an error, not an empty result, so callers never get Nothing back.
        ' Asking for a table name that the XML does not define throws, with that name in the
        ' message.
        If IsNothing(oMyobMapping) Then
            Throw New InvalidOperationException(String.Format("Cannot find MyobMapping with name '{0}'.", oMyobTableName))
        End If

        Return oMyobMapping
    End Function

    ''converts a string to the enumerated list of Datasource
    Private Shared Function ConvertStringToDatasourceName(ByVal oString As String) As Enums.DatasourceNameEnum
        Dim oDatasourceNameEnum As Enums.DatasourceNameEnum = Enums.DatasourceNameEnum.NotSet
        ' Both sides are upper-cased, so "customer", "CUSTOMER" and "Customer" all give Customer.
        ' A Nothing argument fails on ToUpper with NullReferenceException before any case is
        ' tested.
        Select Case oString.ToUpper
            Case Enums.DatasourceNameEnum.Customer.ToString.ToUpper
                oDatasourceNameEnum = Enums.DatasourceNameEnum.Customer
            Case Enums.DatasourceNameEnum.ItemPurchasesFromInventory.ToString.ToUpper
                oDatasourceNameEnum = Enums.DatasourceNameEnum.ItemPurchasesFromInventory
            Case Enums.DatasourceNameEnum.ItemSalesFromInvoices.ToString.ToUpper
                oDatasourceNameEnum = Enums.DatasourceNameEnum.ItemSalesFromInvoices
            Case Enums.DatasourceNameEnum.ItemsFromInventory.ToString.ToUpper
                oDatasourceNameEnum = Enums.DatasourceNameEnum.ItemsFromInventory
            Case Enums.DatasourceNameEnum.ItemsFromInvoices.ToString.ToUpper
                oDatasourceNameEnum = Enums.DatasourceNameEnum.ItemsFromInvoices
            Case Enums.DatasourceNameEnum.ServicePurchasesFromInventory.ToString.ToUpper
                oDatasourceNameEnum = Enums.DatasourceNameEnum.ServicePurchasesFromInventory
            Case Enums.DatasourceNameEnum.ServiceSalesFromInvoices.ToString.ToUpper
                oDatasourceNameEnum = Enums.DatasourceNameEnum.ServiceSalesFromInvoices
            Case Enums.DatasourceNameEnum.ServicePurchasesFromExpenses.ToString.ToUpper
                oDatasourceNameEnum = Enums.DatasourceNameEnum.ServicePurchasesFromExpenses
            Case Enums.DatasourceNameEnum.Vendor.ToString.ToUpper
                oDatasourceNameEnum = Enums.DatasourceNameEnum.Vendor
            Case Enums.DatasourceNameEnum.VendorFromExpenses.ToString.ToUpper
                oDatasourceNameEnum = Enums.DatasourceNameEnum.VendorFromExpenses

            ' Only the ten listed members are accepted. NotSet and any unknown text throw
            ' ArgumentException, which stops the whole mapping parse in GetMyobMappingList. A new
            ' enum member also needs a Case here before the XML can use it.
            Case Else
                Throw New ArgumentException(String.Format("Cannot convert string '{0}' to DatasourceNameEnum.", oString))
        End Select
        Return oDatasourceNameEnum
    End Function

    ''given a mapping XML the function returns a collection of mapping objects
    Private Shared Function GetMyobMappingList(ByVal oXmlDoc As XmlDocument) As MyobMappingList
        Dim oMyobMappingList As New MyobMappingList

        Dim oParentNode As XmlNode

        ' Relative to the document, "Mapping" selects the root element only when the root is named
        ' Mapping. For any other root oParentNode is Nothing and the loop below throws.
        oParentNode = oXmlDoc.SelectSingleNode("Mapping")
        ' Each non-comment child of the root becomes one MyobMapping, and each of its non-comment
        ' children becomes a datasource. The expected shape is root, then table elements, then
        ' datasource elements holding PSARelations and FieldMappings.
        For Each oNode As XmlNode In oParentNode.ChildNodes
            ' Check if we have a commented out node that in .net will be visible as a #Comment. 
            ' Skip the commented out nodes
            If oNode.Name.Equals("#comment") Then Continue For

            Dim oMyobMapping As New MyobMapping

            ' MyobTableName is required. A missing attribute makes Attributes(...) return Nothing
            ' and .Value then throws; the same holds for every required attribute below.
            oMyobMapping.MyobTableName = oNode.Attributes("MyobTableName").Value

            For Each oNodeDS As XmlNode In oNode.ChildNodes
                If oNodeDS.Name.Equals("#comment") Then Continue For
                Dim oMappingDataSource As New MappingDatasource
                Dim strDataSourceName As String = oNodeDS.Attributes("Name").Value
                ' The Name attribute goes through ConvertStringToDatasourceName, so an unknown
                ' datasource name stops the entire parse with ArgumentException.
                Dim oDatasourceName As Enums.DatasourceNameEnum = ConvertStringToDatasourceName(strDataSourceName)

                oMappingDataSource.DatasourceNameEnum = oDatasourceName
                oMappingDataSource.PSADatasetName = oNodeDS.Attributes("PSADatasetName").Value
                oMappingDataSource.LowTableName = oNodeDS.Attributes("LowTableName").Value

                'Gather PSA Relations
                Dim PSARelationList As New PSARelationList
                ' Every datasource needs both a PSARelations and a FieldMappings child element.
                ' SelectSingleNode returns Nothing for a missing one and the For Each then throws,
                ' while an empty element simply yields an empty list.
                Dim PSARelationNode As XmlNode = oNodeDS.SelectSingleNode("PSARelations")
                For Each oNodeFM As XmlNode In PSARelationNode.ChildNodes
                    ' Check if we have a commented out node that in .net will be visible as a #Comment. 
                    ' Skip the commented out nodes

                    If oNodeFM.Name.Equals("#comment") Then Continue For

                    Dim _PSARelation As New PSARelation

                    ' Each relation needs all three attributes. They are copied as text, with no
                    ' check that the named tables exist.
                    _PSARelation.RelationName = oNodeFM.Attributes("RelationName").Value
                    _PSARelation.ParentTableName = oNodeFM.Attributes("ParentTableName").Value
                    _PSARelation.ChildTableName = oNodeFM.Attributes("ChildTableName").Value

                    PSARelationList.Add(_PSARelation)
                Next
                oMappingDataSource.PSARelationList = PSARelationList

                Dim oFieldMappingList As New List(Of FieldMapping)
                Dim HeadNode As XmlNode = oNodeDS.SelectSingleNode("FieldMappings")
                For Each oNodeFM As XmlNode In HeadNode.ChildNodes
                    ' Check if we have a commented out node that in .net will be visible as a #Comment. 
                    ' Skip the commented out nodes

                    If oNodeFM.Name.Equals("#comment") Then Continue For

                    Dim oFieldMapping As New FieldMapping

                    ' The three name attributes are required; the flags that follow are optional
                    ' and have fixed defaults.
                    oFieldMapping.MyobFieldName = oNodeFM.Attributes("MyobFieldName").Value
                    oFieldMapping.PSATableName = oNodeFM.Attributes("PSATableName").Value
                    oFieldMapping.PSAFieldName = oNodeFM.Attributes("PSAFieldName").Value

                    Dim strTruncate As String
                    ' SDK-441 - Make "Truncate" attribute in the CWMappingCW.xml optional (will default to "true")"
                    If Not IsNothing(oNodeFM.Attributes("Truncate")) Then
                        strTruncate = oNodeFM.Attributes("Truncate").Value
                        ' Boolean.TryParse accepts "true" or "false" in any letter case, with
                        ' surrounding spaces, and VB copies the parsed result back into the
                        ' IsTruncate property after the call. For example, Truncate="TRUE" gives
                        ' True, while Truncate="1" throws.
                        If Not Boolean.TryParse(strTruncate, oFieldMapping.IsTruncate) Then
                            Throw New InvalidOperationException(String.Format("Cannot convert 'Truncate' field as it is not in a boolean format. Value was '{0}'.", strTruncate))
                        End If
                    Else
                        ' An absent Truncate attribute turns truncation on. An absent Identifier
                        ' or IsMyobAccountNumber below turns the flag off.
                        oFieldMapping.IsTruncate = True
                    End If

                    Dim strIdentifier As String
                    ' SDK-441 - Make "Identifier" attribute in the CWMappingCW.xml optional (will default to "false")"
                    If Not IsNothing(oNodeFM.Attributes("Identifier")) Then
                        strIdentifier = oNodeFM.Attributes("Identifier").Value
                        ' Follows the same rule as Truncate: an Identifier that is present but not
                        ' boolean throws instead of falling back to the default.
                        If Not Boolean.TryParse(strIdentifier, oFieldMapping.IsIdentifier) Then
                            Throw New InvalidOperationException(String.Format("Cannot convert 'Identifier' field as it is not in a boolean format. Value was '{0}'.", strIdentifier))
                        End If
                    Else
                        oFieldMapping.IsIdentifier = False
                    End If

                    Dim strIsMyobAccountNumber As String
                    ' IsMyobAccountNumber follows the same optional-with-default pattern and
                    ' defaults to False.
                    If Not IsNothing(oNodeFM.Attributes("IsMyobAccountNumber")) Then
                        strIsMyobAccountNumber = oNodeFM.Attributes("IsMyobAccountNumber").Value
                        If Not Boolean.TryParse(strIsMyobAccountNumber, oFieldMapping.IsMyobAccountNumber) Then
                            Throw New InvalidOperationException(String.Format("Cannot convert 'IsMyobAccountNumber' field as it is not in a boolean format. Value was '{0}'.", strIsMyobAccountNumber))
                        End If
                    Else
                        oFieldMapping.IsMyobAccountNumber = False
                    End If

                    oFieldMappingList.Add(oFieldMapping)
                Next
                oMappingDataSource.FieldMappingList = oFieldMappingList

                ' Datasources are added in document order, which is the order
                ' FindMappingDatasource scans them in.
                oMyobMapping.MappingDatasourceList.Add(oMappingDataSource)
            Next
            oMyobMappingList.Add(oMyobMapping)
        Next

        Return oMyobMappingList
    End Function

    '' Given the a list of Mapping Datasources, it find find the match one from a specified value
    Public Shared Function FindMappingDatasource(ByVal oDataSourceNameEnum As Enums.DatasourceNameEnum, ByVal oDatasourceList As IList(Of MappingDatasource), Optional ByVal throwExceptionIfNotFound As Boolean = True) As MappingDatasource
        ' Only the list is checked for Nothing; an empty list just finds nothing.
        If IsNothing(oDatasourceList) Then Throw New ArgumentNullException("oDatasourceList")

        Dim bFound As Boolean = False
        Dim oMappingDatasource As MappingDatasource = Nothing
        ' The first match wins, as in GetMyobMapping, so a datasource name repeated within one
        ' table leaves the later entry unreachable.
        For Each mappingDS As MappingDatasource In oDatasourceList
            If mappingDS.DatasourceNameEnum = oDataSourceNameEnum Then
                oMappingDatasource = mappingDS
                bFound = True
                Exit For
            End If
        Next

        ' When nothing matches and throwExceptionIfNotFound is False, the result is Nothing, and
        ' callers passing False must test for it. With the default True, asking for Vendor in a
        ' list that holds only Customer throws InvalidOperationException.
        If Not bFound Then
            If throwExceptionIfNotFound Then
                Throw New InvalidOperationException(String.Format("Cannot find MappingDatasource with DatasourceNameEnum '{0}'", oDataSourceNameEnum.ToString))
            End If
        End If
        Return oMappingDatasource
    End Function

    ''Gets the name and location of the configuration File.
    ''We're using the application's version.config file for storing application settings.
    Public Shared Function GetConfigurationFileName(Optional pApplicationName As String = "") As String

        ' The file lives in a fixed subfolder of the user's roaming application-data folder. The
        ' folder is created here on first use, so even a plain path lookup has this side effect.
        Dim myDirectoryName As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Cyvorix"
        Dim myDirectory As New System.IO.DirectoryInfo(myDirectoryName)
        If Not myDirectory.Exists Then
            myDirectory.Create()
        End If

        Dim myApplicationName As String = String.Empty

        ' GetEntryAssembly returns Nothing when the process was not started from a managed
        ' executable, for example under an unmanaged host. The executing assembly's name is used
        ' in that case.
        If System.Reflection.Assembly.GetEntryAssembly Is Nothing Then
            myApplicationName = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
        Else
            myApplicationName = System.Reflection.Assembly.GetEntryAssembly.GetName.Name
        End If

        ' A non-empty pApplicationName overrides the assembly name. For example, entry assembly
        ' "Sync" with no argument gives "...\Sync.config", and passing "Other" gives
        ' "...\Other.config".
        If Not pApplicationName = "" Then
            myApplicationName = pApplicationName
        End If

        Dim myFileName As String = myDirectoryName & "\" & myApplicationName & ".config"

        Return myFileName
    End Function

    ''Determines whether a configuration file with the default template exists or not.
    ''If the file does not exists, create a configuration file and save it with the default template.
    Public Shared Sub CreateEmptyConfigurationFile()

        Dim myFileName As String = GetConfigurationFileName()
        Dim myFile As New System.IO.FileInfo(myFileName)

        ' An existing file is never overwritten; only a missing file gets the template text from
        ' My.Settings.ConnectStringXML.
        If Not myFile.Exists Then
            Dim myStreamWriter As System.IO.StreamWriter = myFile.CreateText
            myStreamWriter.Write(My.Settings.ConnectStringXML)
            myStreamWriter.Flush()
            myStreamWriter.Close()
            myStreamWriter.Dispose()
        End If

    End Sub

    ''Saves the configuration into an existing .config file.
    Public Shared Sub SaveConfiguration(ByVal oConfiguration As Configuration, ByVal ConfigName As String)

        'Create file if it does not exists
        Dim myFileName As String = GetConfigurationFileName()
        ' Uses the same template bootstrap as CreateEmptyConfigurationFile, so the Load below
        ' always finds a file. The template must be well-formed XML and must contain the
        ' appSettings element that the Default path selects.
        Dim myFile As New System.IO.FileInfo(myFileName)
        If Not myFile.Exists Then
            Dim myStreamWriter As System.IO.StreamWriter = myFile.CreateText
            myStreamWriter.Write(My.Settings.ConnectStringXML)
            myStreamWriter.Flush()
            myStreamWriter.Close()
            myStreamWriter.Dispose()
        End If

        Dim oDoc As New XmlDocument

        ' Always uses the file named after the entry assembly. This method has no application-name
        ' argument, unlike LoadConfiguration.
        oDoc.Load(GetConfigurationFileName)

        ' Changes the caller's object: ConfigName is set to the target name before writing, and
        ' AddConfigurationToNode also writes defaults into it.
        oConfiguration.ConfigName = ConfigName

        ' Nothing and "Default" both go to appSettings, and a Nothing name is replaced by
        ' "Default", so the stored ConfigName for that section is never empty. Any other name goes
        ' under MultiConfig.
        If ConfigName = "Default" Or ConfigName Is Nothing Then
            ' mydefault config
            oConfiguration.ConfigName = "Default"
            Dim node As XmlNode = oDoc.SelectSingleNode(".//appSettings")
            AddConfigurationToNode(oConfiguration, oDoc, node)
        Else
            'create config 
            CreateConfig(oConfiguration, oDoc, ConfigName)
        End If

        ' Saves once at the end. CreateConfig also saves on its own, so the named-config path
        ' writes the file several times.
        oDoc.Save(GetConfigurationFileName)

    End Sub

    ''' <summary>
    ''' Writes every setting as an add element keyed by name and updates existing keys in place.
    ''' Several keys differ from the property names (IsAddMYOBItems, IsTaxProcurementFreight,
    ''' IsInvoiceSummaryOnly, MyobLicenseValue). LoadConfiguration reads the same strings, so a
    ''' rename must change both methods.
    ''' </summary>
    Public Shared Sub AddConfigurationToNode(ByVal oConfiguration As Configuration, ByVal oDoc As XmlDocument, ByVal oNode As XmlNode)

        ' Defaults for empty values are written back into the Configuration object as well as into
        ' the file, so after saving the caller sees the defaulted values.
        If String.IsNullOrEmpty(oConfiguration.LastLoadedConfigName) Then oConfiguration.LastLoadedConfigName = "Default"

        ' ConfigName must not be Nothing here because ToString is called on it; SaveConfiguration
        ' always sets it first.
        UpdateElement(oNode, oDoc, "ConfigName", oConfiguration.ConfigName.ToString, False) 'get configname
        UpdateElement(oNode, oDoc, "LastLoadedConfigName", oConfiguration.LastLoadedConfigName.ToString, False)
        UpdateElement(oNode, oDoc, "LookupPeriod", oConfiguration.LookupPeriod.ToString, False)
        UpdateElement(oNode, oDoc, "InvoiceLookup", oConfiguration.InvoiceLookup.ToString, False)
        UpdateElement(oNode, oDoc, "BillIsReportable", oConfiguration.BillIsReportable.ToString, False)
        UpdateElement(oNode, oDoc, "RemoveTrailingZeroes", oConfiguration.RemoveTrailingZeroes.ToString, False)

        UpdateElement(oNode, oDoc, "MyobLicenseValue", oConfiguration.LicenseValue, False)

        '' MYOB Connection
        UpdateElement(oNode, oDoc, "MYOBTaxExemptCode", oConfiguration.MYOBTaxExemptCode, False) ''this field is going reside in the config file going forward
        UpdateElement(oNode, oDoc, "GSTTaxRate", oConfiguration.GSTTaxRate, False)
        UpdateElement(oNode, oDoc, "MYOBGSTTaxCode", oConfiguration.MYOBGSTTaxCode, False)
        UpdateElement(oNode, oDoc, "MYOBTaxCodeWhenBought", oConfiguration.MYOBTaxCodeWhenBought, False)
        UpdateElement(oNode, oDoc, "MYOBTaxCodeWhenSold", oConfiguration.MYOBTaxCodeWhenSold, False)
        UpdateElement(oNode, oDoc, "IsUpdatedMYOBCustomerCards", oConfiguration.IsUpdatedMYOBCustomerCards.ToString, False)
        UpdateElement(oNode, oDoc, "IsUpdateMYOBEmployeeAsSupplierCards", oConfiguration.IsUpdateMYOBEmployeeAsSupplierCards.ToString, False)
        UpdateElement(oNode, oDoc, "IsUpdateMYOBSupplierCards", oConfiguration.IsUpdateMYOBSupplierCards.ToString, False)
        UpdateElement(oNode, oDoc, "IsUpdateMYOBItems", oConfiguration.IsUpdateMYOBItems.ToString, False)
        UpdateElement(oNode, oDoc, "IsAddMYOBCustomerCards", oConfiguration.IsAddMYOBCustomerCards.ToString, False)
        UpdateElement(oNode, oDoc, "IsAddMYOBSupplierCards", oConfiguration.IsAddMYOBSupplierCards.ToString, False)
        UpdateElement(oNode, oDoc, "IsAddMYOBEmployeeAsSupplierCards", oConfiguration.IsAddMYOBEmployeeAsSupplierCards.ToString, False)
        UpdateElement(oNode, oDoc, "IsAddMYOBItems", oConfiguration.IsAddMYOBItemCard.ToString, False)
        UpdateElement(oNode, oDoc, "SupplierCardPrefix", oConfiguration.SupplierCardPrefix, False)
        UpdateElement(oNode, oDoc, "IsTruncateCardId", oConfiguration.IsTruncateCardId.ToString, False)

        ' InvoiceSummaryOnly is stored as its current text, normally "1" or "2". LoadConfiguration
        ' also accepts "True" and "False" and maps them to those codes.
        UpdateElement(oNode, oDoc, "IsInvoiceSummaryOnly", oConfiguration.InvoiceSummaryOnly, False)

        UpdateElement(oNode, oDoc, "ProjectNameDelimiter", oConfiguration.ProjectNameDelimiter, False)
        UpdateElement(oNode, oDoc, "JobNumberFormat", oConfiguration.JobNumberFormat, False)

        ''Items setting
        If String.IsNullOrEmpty(oConfiguration.ItemID) Then oConfiguration.ItemID = "ProductIDOnly"
        ' ItemID was already set to "ProductIDOnly" on the line above when empty, which matches
        ' the default LoadConfiguration applies on read.
        UpdateElement(oNode, oDoc, "ItemID", oConfiguration.ItemID, False)  'stores either the ProductID or ProductDescription as the basis of the Myob Card
        UpdateElement(oNode, oDoc, "IsUseLocation", oConfiguration.IsUseLocation.ToString, False)
        UpdateElement(oNode, oDoc, "SaleLocationID", oConfiguration.SaleLocationID, False) ' stores the Location 
        UpdateElement(oNode, oDoc, "IsLoggingEnabled", oConfiguration.IsLoggingEnabled.ToString, False)
        UpdateElement(oNode, oDoc, "IsTaxIncluded", oConfiguration.IsTaxIncluded.ToString, False)

        UpdateElement(oNode, oDoc, "IsTaxIncludedPurchase", oConfiguration.IsTaxIncludedPurchase.ToString, False)
        UpdateElement(oNode, oDoc, "IsTaxIncludedExpense", oConfiguration.IsTaxIncludedExpense.ToString, False)
        UpdateElement(oNode, oDoc, "TaxPurchaseOption", oConfiguration.TaxPurchaseOption, False)
        UpdateElement(oNode, oDoc, "TaxExpenseOption", oConfiguration.TaxExpenseOption, False)

        ' Missing export and delivery choices get their defaults from Constants before writing,
        ' here and for the purchase and expense settings below. A saved file therefore always
        ' holds a non-empty value for each of them.
        If String.IsNullOrEmpty(oConfiguration.ExportSalesAS) Then oConfiguration.ExportSalesAS = Constants.SaleStatus.OrderValue

        UpdateElement(oNode, oDoc, "ExportSalesAS", oConfiguration.ExportSalesAS, False)

        ' In VB, comparing a Nothing string with = String.Empty gives True, so this check covers
        ' both Nothing and empty, like the IsNullOrEmpty checks around it.
        If oConfiguration.InvoiceDeliveryStatus = String.Empty Then oConfiguration.InvoiceDeliveryStatus = Constants.DeliveryStatus.TobeprintedValue

        UpdateElement(oNode, oDoc, "InvoiceDeliveryStatus", oConfiguration.InvoiceDeliveryStatus, False)

        UpdateElement(oNode, oDoc, "TruncateInvoiceNumber", oConfiguration.TruncateInvoiceNumber.ToString, False)

        UpdateElement(oNode, oDoc, "TruncateItemDescription", oConfiguration.TruncateItemDescription.ToString, False)

        '' Purchase/Bill
        If String.IsNullOrEmpty(oConfiguration.ExportServicePurchaseExpensesAs) Then oConfiguration.ExportServicePurchaseExpensesAs = Constants.PurchaseStatus.OrderValue

        UpdateElement(oNode, oDoc, "ExportServicePurchaseExpensesAs", oConfiguration.ExportServicePurchaseExpensesAs, False)

        If String.IsNullOrEmpty(oConfiguration.ExpenseServicePurchaseDeliveryStatus) Then oConfiguration.ExpenseServicePurchaseDeliveryStatus = Constants.DeliveryStatus.TobeprintedValue

        UpdateElement(oNode, oDoc, "ExpenseServicePurchaseDeliveryStatus", oConfiguration.ExpenseServicePurchaseDeliveryStatus, False)

        If String.IsNullOrEmpty(oConfiguration.ExportPurchasesAS) Then oConfiguration.ExportPurchasesAS = Constants.PurchaseStatus.OrderValue

        UpdateElement(oNode, oDoc, "ExportPurchasesAS", oConfiguration.ExportPurchasesAS, False)

        If String.IsNullOrEmpty(oConfiguration.PurchaseDeliveryStatus) Then oConfiguration.PurchaseDeliveryStatus = Constants.DeliveryStatus.TobeprintedValue

        UpdateElement(oNode, oDoc, "PurchaseDeliveryStatus", oConfiguration.PurchaseDeliveryStatus, False)

        UpdateElement(oNode, oDoc, "TruncatePurchaseNumber", oConfiguration.TruncatePurchaseNumber.ToString, False)

        UpdateElement(oNode, oDoc, "IsTaxProcurementFreight", oConfiguration.IsTaxableProcurementFreight.ToString, False)

        UpdateElement(oNode, oDoc, "PurchaseLocationID", oConfiguration.PurchaseLocationID, False) ' stores the Location 

        UpdateElement(oNode, oDoc, "IsUsePaymentTerm", oConfiguration.IsUsePaymentTerm.ToString, False)

        UpdateElement(oNode, oDoc, "UseCategory", oConfiguration.UseCategory, False) 'radio buttons
        UpdateElement(oNode, oDoc, "CategoryText", oConfiguration.CategoryText, False) 'category

        UpdateElement(oNode, oDoc, "VelriRenSite", oConfiguration.VelriRenSite, False)
        UpdateElement(oNode, oDoc, "VelriRenCompanyID", oConfiguration.VelriRenCompanyID, False)
        UpdateElement(oNode, oDoc, "VelriRenUserName", oConfiguration.VelriRenUserName, False)
        ' True encrypts the value with the config key and IV before it is stored. RetrieveElement
        ' must be called with True for the same keys (VelriRenPassword, VelriRenPrivateAPIKey,
        ' MyobLivePassword), otherwise callers get the encrypted text.
        UpdateElement(oNode, oDoc, "VelriRenPassword", oConfiguration.VelriRenPassword, True)
        UpdateElement(oNode, oDoc, "VelriRenPublicAPIKey", oConfiguration.VelriRenPublicAPIKey, False)
        UpdateElement(oNode, oDoc, "VelriRenPrivateAPIKey", oConfiguration.VelriRenPrivateAPIKey, True)
        UpdateElement(oNode, oDoc, "VelriRenAPIVersion", oConfiguration.VelriRenAPIVersion, False)

        ' Export choices default to enum member names through ToString, so renaming those enum
        ' members changes what new files store.
        If String.IsNullOrEmpty(oConfiguration.ExportInvoiceAs) Then oConfiguration.ExportInvoiceAs = Enums.InvoiceExportOptions.ItemSales.ToString
        UpdateElement(oNode, oDoc, "ExportInvoiceAs", oConfiguration.ExportInvoiceAs, False)
        If String.IsNullOrEmpty(oConfiguration.ExportExpenseAs) Then oConfiguration.ExportExpenseAs = Enums.ExpenseExportOptions.ServicePurchases.ToString
        UpdateElement(oNode, oDoc, "ExportExpenseAs", oConfiguration.ExportExpenseAs, False)
        If String.IsNullOrEmpty(oConfiguration.ExportInventoryAS) Then oConfiguration.ExportInventoryAS = Enums.PurchaseExportOptions.ItemPurchases.ToString
        UpdateElement(oNode, oDoc, "ExportInventoryAS", oConfiguration.ExportInventoryAS, False)

        UpdateElement(oNode, oDoc, "IsIncludeInvoice", oConfiguration.IsIncludeInvoice.ToString, False)
        UpdateElement(oNode, oDoc, "IsIncludeExpense", oConfiguration.IsIncludeExpense.ToString, False)
        UpdateElement(oNode, oDoc, "IsIncludeInventory", oConfiguration.IsIncludeInventory.ToString, False)

        ' A fixed "yyyy-MM-dd" pattern, for example "2024-07-04", makes the stored text
        ' independent of the current culture. LoadConfiguration reads it back with
        ' Convert.ToDateTime.
        UpdateElement(oNode, oDoc, "InvoiceUpdateDateTo", oConfiguration.InvoiceUpdateDateTo.ToString("yyyy-MM-dd"), False)
        ' The default "podate" is the same value LoadConfiguration falls back to when the key is
        ' empty.
        If String.IsNullOrEmpty(oConfiguration.PurchaseOrderDateOption) Then oConfiguration.PurchaseOrderDateOption = "podate"
        UpdateElement(oNode, oDoc, "PurchaseOrderDateOption", oConfiguration.PurchaseOrderDateOption.ToString, False)
        ''If not using Payment Term, delete payment term keys
        If Not oConfiguration.IsUsePaymentTerm Then
            Dim myPaymentTerm As String = String.Empty
            Dim Counter As Int32 = 1
            Dim myKey As String = "PaymentTerm_" & Counter
            myPaymentTerm = RetrieveElement(oNode, myKey, False)
            ' RetrieveElement returns Nothing only when no element with that key exists, so an
            ' entry with an empty value still keeps the loop going.
            Do While Not IsNothing(myPaymentTerm)

                Dim nlist As XmlNodeList = oNode.ChildNodes  'Use the Count property
                myKey = "PaymentTerm_" & Counter
                ' Only direct children are scanned for removal, while RetrieveElement searches all
                ' descendants. The entries are expected directly under oNode, which is where
                ' UpdateElement creates them.
                For Each an As XmlNode In nlist
                    If an.Attributes("key").Value.Trim = myKey.Trim Then
                        oNode.RemoveChild(an)
                    End If
                Next
                Counter = Counter + 1
                myPaymentTerm = RetrieveElement(oNode, "PaymentTerm_" & Counter, False)
            Loop
        End If

        ' CompanyFileId and MyobLiveVersion are turned into text implicitly. LoadConfiguration
        ' reads them back with CInt, where a missing key gives 0.
        UpdateElement(oNode, oDoc, "CompanyFileId", oConfiguration.CompanyFileId, False)
        UpdateElement(oNode, oDoc, "CompanyName", oConfiguration.CompanyName, False)

        UpdateElement(oNode, oDoc, "SelectedCompanyID", oConfiguration.SelectedCompanyID, False)
        UpdateElement(oNode, oDoc, "MyobCompanyFilePath", oConfiguration.MyobCompanyFilePath, False)
        UpdateElement(oNode, oDoc, "MyobApplicationPath", oConfiguration.MyobApplicationPath, False)
        UpdateElement(oNode, oDoc, "MyobLiveVersion", oConfiguration.MyobLiveVersion, False)

        'Encrypt the password.
        UpdateElement(oNode, oDoc, "MyobLiveUsername", oConfiguration.MyobLiveUsername, False)
        UpdateElement(oNode, oDoc, "MyobLivePassword", oConfiguration.MyobLivePassword, True)

        UpdateElement(oNode, oDoc, "Scheme", oConfiguration.Scheme, False)
        UpdateElement(oNode, oDoc, "LibraryServer", oConfiguration.LibraryServer, False)
        UpdateElement(oNode, oDoc, "LibraryServerPort", oConfiguration.LibraryServerPort, False)
        UpdateElement(oNode, oDoc, "AccountRightLiveCompanyFileId", oConfiguration.AccountRightLiveCompanyFileId, False)
        UpdateElement(oNode, oDoc, "UsingCloud", oConfiguration.UsingCloud.ToString, False)

        ' Token fields are written whatever UsingCloud is, so a non-cloud save still stores
        ' whatever the object holds for them.
        UpdateElement(oNode, oDoc, "CloudAccessToken", oConfiguration.CloudAccessToken, False)
        UpdateElement(oNode, oDoc, "CloudTokenExpiresIn", oConfiguration.CloudTokenExpiresIn.ToString, False)
        UpdateElement(oNode, oDoc, "CloudTokenHasExpired", oConfiguration.CloudTokenHasExpired.ToString, False)
        UpdateElement(oNode, oDoc, "CloudTokenReceivedTime", oConfiguration.CloudTokenReceivedTime, False)
        UpdateElement(oNode, oDoc, "CloudRefreshToken", oConfiguration.CloudRefreshToken, False)
        UpdateElement(oNode, oDoc, "CloudTokenScope", oConfiguration.CloudTokenScope, False)
        UpdateElement(oNode, oDoc, "CloudTokenType", oConfiguration.CloudTokenType, False)

    End Sub

    Public Shared Sub CreateConfig(ByVal oConfiguration As Configuration, ByVal oDoc As XmlDocument, ByVal configname As String)

        ' .//MultiConfig finds the element anywhere in the document. When it is absent it is
        ' created as the last child of the root element, and the file is saved at once.
        Dim multiConfigNode As XmlNode = oDoc.SelectSingleNode(".//MultiConfig")
        If multiConfigNode Is Nothing Then
            'create multiconfig node if not already exists
            multiConfigNode = oDoc.CreateNode(XmlNodeType.Element, "MultiConfig", "")
            multiConfigNode.InnerText = ""
            oDoc.DocumentElement.AppendChild(multiConfigNode)

            ' save file
            oDoc.Save(GetConfigurationFileName)
        End If

        ' The first Config with that Name is used.
        Dim configNode As XmlNode = SelectConfigNode(multiConfigNode, configname)
        ' A new Config element carries the name in its Name attribute and starts empty;
        ' AddConfigurationToNode then fills in its add children.
        If configNode Is Nothing Then

            'create config 
            Dim newConfigNode As XmlElement = oDoc.CreateElement("Config")
            newConfigNode.SetAttribute("Name", configname)
            newConfigNode.InnerText = ""

            'append config to multiconfig
            multiConfigNode.AppendChild(newConfigNode)

            ' save file
            oDoc.Save(GetConfigurationFileName)
        End If

        ' add to multiconfig
        configNode = SelectConfigNode(multiConfigNode, configname)
        ' The node is selected again so that both the existing and the newly created case reach
        ' this call with the first matching Config.
        AddConfigurationToNode(oConfiguration, oDoc, configNode)

        ' save file
        oDoc.Save(GetConfigurationFileName)
    End Sub

    Public Shared Sub DeleteConfig(ByVal configname As String)
        Dim oDoc As New XmlDocument

        ' Precondition: the file, the MultiConfig element and a Config with this name must all
        ' exist, and the Config must be a direct child of MultiConfig. Otherwise Load,
        ' SelectConfigNode or RemoveChild throws and nothing is saved.
        oDoc.Load(GetConfigurationFileName)

        Dim multiConfigNode, configNode As XmlNode
        multiConfigNode = oDoc.SelectSingleNode(".//MultiConfig")
        configNode = SelectConfigNode(multiConfigNode, configname)
        multiConfigNode.RemoveChild(configNode)

        oDoc.Save(GetConfigurationFileName)

    End Sub

    ''gets the list of config names
    Public Shared Function GetConfigNameList() As List(Of String)
        Try

            Dim oDoc As New XmlDocument
            oDoc.Load(GetConfigurationFileName)

            Dim multiConfigNode As XmlNode = oDoc.SelectSingleNode(".//MultiConfig")
            Dim confignames As New List(Of String)
            ' "Default" always comes first and stands for appSettings. Names from MultiConfig
            ' follow in document order, and a duplicate appears as many times as it occurs.
            confignames.Add("Default")

            If Not multiConfigNode Is Nothing Then
                Dim nodes As XmlNodeList = multiConfigNode.SelectNodes(".//Config")

                For Each myNode As XmlNode In nodes
                    ' Every Config must carry a Name attribute. One without it throws here, and
                    ' the catch below then turns the whole result into an empty list.
                    Dim configname As String = myNode.Attributes.GetNamedItem("Name").Value
                    confignames.Add(configname)
                Next
            End If

            Return confignames

        Catch ex As Exception
            ' Any failure, including a missing or malformed file, yields an empty list without
            ' even "Default". An empty list therefore signals a read failure, while a successful
            ' read always has at least one entry.
            Return New List(Of String)
        End Try
    End Function

    ''finds the first Config node under parentNode whose Name is configname, compared as text rather than put into the XPath
    Private Shared Function SelectConfigNode(ByVal parentNode As XmlNode, ByVal configname As String) As XmlNode
        ' A Config without a Name attribute yields Nothing through ?. and so matches only a
        ' Nothing configname. String.Equals is ordinal and case-sensitive, so "Test" and "test"
        ' are different sections. The result is Nothing when no Config matches, and parentNode
        ' itself must not be Nothing.
        Return parentNode.SelectNodes(".//Config").Cast(Of XmlNode)().FirstOrDefault(Function(n) String.Equals(n.Attributes("Name")?.Value, configname))
    End Function

    ''saves the config
    Private Shared Sub SaveConfigForLicensing(config As ILicenseConfiguration)
        ' Licensing always writes into the Default section. DirectCast throws InvalidCastException
        ' if the validator passes back an object that is not a Configuration.
        SaveConfiguration(DirectCast(config, Configuration), "Default")
    End Sub

    ''updates the Element based on the config node
    ''is encryptreq is true, it encrypts the value
    Public Shared Sub UpdateElement(ByVal oNode As XmlNode, ByVal oDoc As XmlDocument, ByVal key As String, ByVal value As String, ByVal IsEncryptRequired As Boolean, Optional ByVal xElement As XmlElement = Nothing)
        Dim node As XmlElement
        ' Reuses the first add element with this key anywhere under oNode, otherwise appends a new
        ' one, so repeated saves never add a second element for a key.
        node = DirectCast(oNode.SelectSingleNode(String.Format(".//add[@key='{0}']", key)), XmlElement)

        If node Is Nothing Then
            node = oDoc.CreateElement("add")
            node.SetAttribute("key", key)
            oNode.AppendChild(node)
        End If

        If IsEncryptRequired Then

            ' A new SimpleCryptography is built on each call from Constants.KeyAndIvForConfig.
            ' RetrieveElement uses the same constant, so the two must stay in step.
            Dim sc = New SimpleCryptography(Constants.KeyAndIvForConfig)
            If Not IsNothing(value) Then
                value = sc.Encrypt(value)
            End If

        End If

        ' Nothing is stored as an empty string without encryption. An encrypted key can therefore
        ' hold an empty value, which RetrieveElement still passes to Decrypt.
        If IsNothing(value) Then value = String.Empty

        node.SetAttribute("value", value)
    End Sub

    ''retrieves the element and decrypt if necessary
    Public Shared Function RetrieveElement(ByVal oNode As XmlNode, ByVal key As String, ByVal IsDecryptRequired As Boolean) As String
        Dim value As String
        Dim node As XmlElement

        ' Returns Nothing only when the key element is absent. An element with no value attribute
        ' gives an empty string, because GetAttribute returns empty for a missing attribute. The
        ' defaults in LoadConfiguration depend on this difference between Nothing and empty.
        node = DirectCast(oNode.SelectSingleNode(String.Format(".//add[@key='{0}']", key)), XmlElement)
        If node Is Nothing Then
            value = Nothing
        Else
            value = node.GetAttribute("value")
        End If

        ' And does not short-circuit, but the Nothing test still guards Decrypt because both
        ' operands are plain Booleans evaluated before the branch.
        If IsDecryptRequired And Not value Is Nothing Then

            Dim sc = New SimpleCryptography(Constants.KeyAndIvForConfig)
            value = sc.Decrypt(value)
        End If

        Return value

    End Function

    ''loads the config from file
    Public Shared Function LoadConfiguration(ByVal configname As String, Optional pApplicationName As String = "") As Configuration
        Dim oConfiguration As New Configuration
        ' When the file does not exist, a fresh Configuration with its own default values is
        ' returned and nothing is read; no exception reports the missing file.
        If CheckMYOBConfigurationFile(pApplicationName) Then

            ''load config based on the nominated config name
            Dim myCwAPIVersion As String
            Dim myCwPrivateAPIKey As String
            Dim myCwPublicAPIKey As String
            Dim myIsIncludeInventory As String
            Dim myIsIncludeExpense As String
            Dim myIsIncludeInvoice As String
            Dim myInvoiceUpdateDateTo As String
            Dim myIsUseLocation As String
            Dim myIsLoggingEnabled As String
            Dim myIsTaxIncluded As String
            Dim myIsTaxIncludedPurchase As String
            Dim myIsTaxIncludedExpense As String
            Dim myIsTaxableProcurementFreight As String
            Dim myIsUsePaymentTerm As String
            Dim myTruncatePurchaseNumber As String
            Dim myIsTruncateCardId As String
            Dim myTruncateInvoiceNumber As String
            Dim myBillIsReportable As String
            Dim myIsInvoiceSummaryOnly As String
            Dim myConfigurationFile As New XmlDocument
            myConfigurationFile.Load(GetConfigurationFileName(pApplicationName))

            Dim node As XmlNode = Nothing

            ' "Default" reads appSettings, and any other name reads the first matching Config
            ' under MultiConfig. If MultiConfig or the named Config is missing, SelectConfigNode
            ' or the first RetrieveElement throws.
            If configname = "Default" Then
                node = myConfigurationFile.SelectSingleNode(".//appSettings")
            Else
                Dim mynode As XmlNode = myConfigurationFile.SelectSingleNode(".//MultiConfig")
                node = SelectConfigNode(mynode, configname)
            End If

            oConfiguration.ConfigName = RetrieveElement(node, "ConfigName", False)
            oConfiguration.LastLoadedConfigName = RetrieveElement(node, "LastLoadedConfigName", False)
            ' Convert.ToBoolean returns False for a Nothing string, so a missing InvoiceLookup key
            ' reads as False. An empty value, however, throws FormatException.
            oConfiguration.InvoiceLookup = Convert.ToBoolean(RetrieveElement(node, "InvoiceLookup", False))

            ' For keys like this one, a missing key (IsNothing) gets an explicit default, here
            ' True, and only a stored value is parsed.
            myBillIsReportable = RetrieveElement(node, "BillIsReportable", False)
            If IsNothing(myBillIsReportable) Then
                oConfiguration.BillIsReportable = True
            Else
                oConfiguration.BillIsReportable = Convert.ToBoolean(myBillIsReportable)
            End If

            oConfiguration.LookupPeriod = Convert.ToDouble(RetrieveElement(node, "LookupPeriod", False))
            oConfiguration.RemoveTrailingZeroes = Convert.ToBoolean(RetrieveElement(node, "RemoveTrailingZeroes", False))
            oConfiguration.LicenseValue = RetrieveElement(node, "MyobLicenseValue", False)
            oConfiguration.MYOBTaxExemptCode = RetrieveElement(node, "MYOBTaxExemptCode", False)
            oConfiguration.GSTTaxRate = RetrieveElement(node, "GSTTaxRate", False)
            oConfiguration.MYOBGSTTaxCode = RetrieveElement(node, "MYOBGSTTaxCode", False)
            oConfiguration.MYOBTaxCodeWhenBought = RetrieveElement(node, "MYOBTaxCodeWhenBought", False)
            oConfiguration.MYOBTaxCodeWhenSold = RetrieveElement(node, "MYOBTaxCodeWhenSold", False)
            oConfiguration.ExportSalesAS = RetrieveElement(node, "ExportSalesAS", False)
            myTruncateInvoiceNumber = RetrieveElement(node, "TruncateInvoiceNumber", False)
            If IsNothing(myTruncateInvoiceNumber) Then
                oConfiguration.TruncateInvoiceNumber = False
            Else
                oConfiguration.TruncateInvoiceNumber = Convert.ToBoolean(myTruncateInvoiceNumber)
            End If

            ' Unlike the keys around it, this one uses IsNullOrEmpty, so an empty value also means
            ' False instead of throwing.
            Dim myTruncateItemDescription As String = RetrieveElement(node, "TruncateItemDescription", False)
            If String.IsNullOrEmpty(myTruncateItemDescription) Then
                oConfiguration.TruncateItemDescription = False
            Else
                oConfiguration.TruncateItemDescription = Convert.ToBoolean(myTruncateItemDescription)
            End If

            oConfiguration.InvoiceDeliveryStatus = RetrieveElement(node, "InvoiceDeliveryStatus", False)

            oConfiguration.IsUpdatedMYOBCustomerCards = Convert.ToBoolean(RetrieveElement(node, "IsUpdatedMYOBCustomerCards", False))
            oConfiguration.IsUpdateMYOBEmployeeAsSupplierCards = Convert.ToBoolean(RetrieveElement(node, "IsUpdateMYOBEmployeeAsSupplierCards", False))
            oConfiguration.IsUpdateMYOBSupplierCards = Convert.ToBoolean(RetrieveElement(node, "IsUpdateMYOBSupplierCards", False))
            oConfiguration.IsUpdateMYOBItems = Convert.ToBoolean(RetrieveElement(node, "IsUpdateMYOBItems", False))
            oConfiguration.IsAddMYOBCustomerCards = Convert.ToBoolean(RetrieveElement(node, "IsAddMYOBCustomerCards", False))
            oConfiguration.IsAddMYOBSupplierCards = Convert.ToBoolean(RetrieveElement(node, "IsAddMYOBSupplierCards", False))
            oConfiguration.IsAddMYOBEmployeeAsSupplierCards = Convert.ToBoolean(RetrieveElement(node, "IsAddMYOBEmployeeAsSupplierCards", False))
            oConfiguration.IsAddMYOBItemCard = Convert.ToBoolean(RetrieveElement(node, "IsAddMYOBItems", False))
            oConfiguration.SupplierCardPrefix = RetrieveElement(node, "SupplierCardPrefix", False)
            myIsTruncateCardId = RetrieveElement(node, "IsTruncateCardId", False)
            If IsNothing(myIsTruncateCardId) Then
                oConfiguration.IsTruncateCardId = False
            Else
                ' Boolean.Parse throws FormatException for anything other than true/false text,
                ' including an empty stored value.
                oConfiguration.IsTruncateCardId = Boolean.Parse(myIsTruncateCardId)
            End If

            myIsInvoiceSummaryOnly = RetrieveElement(node, "IsInvoiceSummaryOnly", False)
            If String.IsNullOrEmpty(myIsInvoiceSummaryOnly) Then
                oConfiguration.InvoiceSummaryOnly = "1"  ' job and phases
            Else
                ' Maps boolean text to codes: "True" gives "1", "False" gives "2", and anything
                ' else, such as "3", is kept as it is.
                Select Case myIsInvoiceSummaryOnly
                    Case "True"
                        oConfiguration.InvoiceSummaryOnly = "1"
                    Case "False"
                        oConfiguration.InvoiceSummaryOnly = "2"
                    Case Else
                        oConfiguration.InvoiceSummaryOnly = myIsInvoiceSummaryOnly
                End Select
            End If

            oConfiguration.ProjectNameDelimiter = RetrieveElement(node, "ProjectNameDelimiter", False)
            oConfiguration.JobNumberFormat = RetrieveElement(node, "JobNumberFormat", False)
            oConfiguration.ItemID = RetrieveElement(node, "ItemID", False)

            'For backward compatibility, default to ProductIDOnly.
            If oConfiguration.ItemID = String.Empty Then
                ' With VB string equality a missing key (Nothing) also equals String.Empty, so
                ' both a missing and an empty ItemID end up as "ProductIDOnly".
                oConfiguration.ItemID = "ProductIDOnly"
            End If

            myIsUseLocation = RetrieveElement(node, "IsUseLocation", False)
            If IsNothing(myIsUseLocation) Then
                oConfiguration.IsUseLocation = False
            Else
                oConfiguration.IsUseLocation = Convert.ToBoolean(myIsUseLocation)
            End If
            oConfiguration.SaleLocationID = RetrieveElement(node, "SaleLocationID", False)

            myIsLoggingEnabled = RetrieveElement(node, "IsLoggingEnabled", False)
            If IsNothing(myIsLoggingEnabled) Then
                oConfiguration.IsLoggingEnabled = False
            Else
                oConfiguration.IsLoggingEnabled = Convert.ToBoolean(myIsLoggingEnabled)
            End If

            myIsTaxIncluded = RetrieveElement(node, "IsTaxIncluded", False)
            If IsNothing(myIsTaxIncluded) Then
                oConfiguration.IsTaxIncluded = False
            Else
                oConfiguration.IsTaxIncluded = Convert.ToBoolean(myIsTaxIncluded)
            End If

            myIsTaxIncludedPurchase = RetrieveElement(node, "IsTaxIncludedPurchase", False)
            If IsNothing(myIsTaxIncludedPurchase) Then
                oConfiguration.IsTaxIncludedPurchase = False
            Else
                oConfiguration.IsTaxIncludedPurchase = Convert.ToBoolean(myIsTaxIncludedPurchase)
            End If

            myIsTaxIncludedExpense = RetrieveElement(node, "IsTaxIncludedExpense", False)
            If IsNothing(myIsTaxIncludedExpense) Then
                oConfiguration.IsTaxIncludedExpense = True  'defaults backwards compatible
            Else
                oConfiguration.IsTaxIncludedExpense = Convert.ToBoolean(myIsTaxIncludedExpense)
            End If

            oConfiguration.TaxPurchaseOption = RetrieveElement(node, "TaxPurchaseOption", False)

            ' When no TaxPurchaseOption is stored, the option comes from the boolean read above.
            ' IsTaxIncludedPurchase True gives "TaxInclusive", and False, which includes a missing
            ' key, gives "TaxExclusive".
            If String.IsNullOrEmpty(oConfiguration.TaxPurchaseOption) Then
                If oConfiguration.IsTaxIncludedPurchase Then
                    oConfiguration.TaxPurchaseOption = "TaxInclusive"
                Else
                    oConfiguration.TaxPurchaseOption = "TaxExclusive"
                End If
            End If

            oConfiguration.TaxExpenseOption = RetrieveElement(node, "TaxExpenseOption", False)

            ' Expenses use the same derivation, but a missing IsTaxIncludedExpense defaults to
            ' True, so a section with neither key gets "TaxInclusive".
            If String.IsNullOrEmpty(oConfiguration.TaxExpenseOption) Then
                If oConfiguration.IsTaxIncludedExpense Then
                    oConfiguration.TaxExpenseOption = "TaxInclusive"
                Else
                    oConfiguration.TaxExpenseOption = "TaxExclusive"
                End If
            End If

            oConfiguration.ExportPurchasesAS = RetrieveElement(node, "ExportPurchasesAS", False)
            oConfiguration.PurchaseDeliveryStatus = RetrieveElement(node, "PurchaseDeliveryStatus", False)
            oConfiguration.PurchaseLocationID = RetrieveElement(node, "PurchaseLocationID", False)

            myTruncatePurchaseNumber = RetrieveElement(node, "TruncatePurchaseNumber", False)
            If IsNothing(myTruncatePurchaseNumber) Then
                oConfiguration.TruncatePurchaseNumber = False
            Else
                oConfiguration.TruncatePurchaseNumber = Convert.ToBoolean(myTruncatePurchaseNumber)
            End If

            myIsTaxableProcurementFreight = RetrieveElement(node, "IsTaxProcurementFreight", False)
            If IsNothing(myIsTaxableProcurementFreight) Then
                oConfiguration.IsTaxableProcurementFreight = False
            Else
                oConfiguration.IsTaxableProcurementFreight = Convert.ToBoolean(myIsTaxableProcurementFreight)
            End If

            oConfiguration.ExportServicePurchaseExpensesAs = RetrieveElement(node, "ExportServicePurchaseExpensesAs", False)
            oConfiguration.ExpenseServicePurchaseDeliveryStatus = RetrieveElement(node, "ExpenseServicePurchaseDeliveryStatus", False)

            myIsUsePaymentTerm = RetrieveElement(node, "IsUsePaymentTerm", False)
            ' PaymentTermLists is filled only when the IsUsePaymentTerm key exists, even if its
            ' value is False. ReadPaymentTermsFromConfig always reads the appSettings of the
            ' default-named file, not the section loaded here.
            If IsNothing(myIsUsePaymentTerm) Then
                oConfiguration.IsUsePaymentTerm = False
            Else
                oConfiguration.IsUsePaymentTerm = Convert.ToBoolean(myIsUsePaymentTerm)
                oConfiguration.PaymentTermLists = Helper.ReadPaymentTermsFromConfig
            End If

            oConfiguration.UseCategory = RetrieveElement(node, "UseCategory", False)
            ' With no UseCategory stored, the mode becomes "DoNotUse" and CategoryText is cleared,
            ' even if a CategoryText key exists.
            If String.IsNullOrEmpty(oConfiguration.UseCategory) Then
                oConfiguration.UseCategory = "DoNotUse"
                oConfiguration.CategoryText = String.Empty
            Else
                oConfiguration.CategoryText = RetrieveElement(node, "CategoryText", False)
            End If

            oConfiguration.VelriRenSite = RetrieveElement(node, "VelriRenSite", False)
            oConfiguration.VelriRenCompanyID = RetrieveElement(node, "VelriRenCompanyID", False)
            oConfiguration.VelriRenUserName = RetrieveElement(node, "VelriRenUserName", False)
            ' Encrypted keys are read with True. A missing password stays Nothing, while the API
            ' keys and version below are turned into empty strings.
            oConfiguration.VelriRenPassword = RetrieveElement(node, "VelriRenPassword", True)
            myCwPublicAPIKey = RetrieveElement(node, "VelriRenPublicAPIKey", False)
            If IsNothing(myCwPublicAPIKey) Then
                oConfiguration.VelriRenPublicAPIKey = ""
            Else
                oConfiguration.VelriRenPublicAPIKey = myCwPublicAPIKey
            End If
            myCwPrivateAPIKey = RetrieveElement(node, "VelriRenPrivateAPIKey", True)
            If IsNothing(myCwPrivateAPIKey) Then
                oConfiguration.VelriRenPrivateAPIKey = ""
            Else
                oConfiguration.VelriRenPrivateAPIKey = myCwPrivateAPIKey
            End If
            myCwAPIVersion = RetrieveElement(node, "VelriRenAPIVersion", False)
            If IsNothing(myCwAPIVersion) Then
                oConfiguration.VelriRenAPIVersion = ""
            Else
                oConfiguration.VelriRenAPIVersion = myCwAPIVersion
            End If

            myIsIncludeInvoice = RetrieveElement(node, "IsIncludeInvoice", False)
            ' Missing include flags default to True for invoices and expenses and to False for
            ' inventory.
            If IsNothing(myIsIncludeInvoice) Then
                oConfiguration.IsIncludeInvoice = True
            Else
                oConfiguration.IsIncludeInvoice = Convert.ToBoolean(myIsIncludeInvoice)
            End If

            myIsIncludeExpense = RetrieveElement(node, "IsIncludeExpense", False)
            If IsNothing(myIsIncludeExpense) Then
                oConfiguration.IsIncludeExpense = True
            Else
                oConfiguration.IsIncludeExpense = Convert.ToBoolean(myIsIncludeExpense)
            End If

            myIsIncludeInventory = RetrieveElement(node, "IsIncludeInventory", False)
            If IsNothing(myIsIncludeInventory) Then
                oConfiguration.IsIncludeInventory = False
            Else
                oConfiguration.IsIncludeInventory = Convert.ToBoolean(myIsIncludeInventory)
            End If

            oConfiguration.ExportInvoiceAs = RetrieveElement(node, "ExportInvoiceAs", False)
            oConfiguration.ExportExpenseAs = RetrieveElement(node, "ExportExpenseAs", False)
            oConfiguration.ExportInventoryAS = RetrieveElement(node, "ExportInventoryAS", False)

            myInvoiceUpdateDateTo = RetrieveElement(node, "InvoiceUpdateDateTo", False)
            ' A missing or unparsable date becomes yesterday at midnight: if today is the 10th,
            ' the value is the 9th.
            If IsNothing(myInvoiceUpdateDateTo) Then
                oConfiguration.InvoiceUpdateDateTo = DateTime.Today.AddDays(-1)
            Else
                Try
                    Dim invoiceUpdateDateTo As DateTime = Convert.ToDateTime(myInvoiceUpdateDateTo)
                    oConfiguration.InvoiceUpdateDateTo = invoiceUpdateDateTo
                Catch ex As Exception
                    oConfiguration.InvoiceUpdateDateTo = DateTime.Today.AddDays(-1)
                End Try
            End If

            oConfiguration.PurchaseOrderDateOption = RetrieveElement(node, "PurchaseOrderDateOption", False)
            ' An empty or missing value becomes "podate", the same default that
            ' AddConfigurationToNode writes.
            If String.IsNullOrEmpty(oConfiguration.PurchaseOrderDateOption) Then
                oConfiguration.PurchaseOrderDateOption = "podate"
            Else
                oConfiguration.PurchaseOrderDateOption = RetrieveElement(node, "PurchaseOrderDateOption", False)
            End If

            'Get the MYOB company details that is stored in the configuration and set it to the Configuration object
            oConfiguration.CompanyFileId = CInt(RetrieveElement(node, "CompanyFileId", False))
            oConfiguration.CompanyName = RetrieveElement(node, "CompanyName", False)
            oConfiguration.SelectedCompanyID = RetrieveElement(node, "SelectedCompanyID", False)
            oConfiguration.MyobCompanyFilePath = RetrieveElement(node, "MyobCompanyFilePath", False)
            oConfiguration.MyobApplicationPath = RetrieveElement(node, "MyobApplicationPath", False)
            ' CInt of Nothing is 0, so a missing MyobLiveVersion reads as 0, as does CompanyFileId
            ' above; non-numeric text throws InvalidCastException.
            oConfiguration.MyobLiveVersion = CInt(RetrieveElement(node, "MyobLiveVersion", False))
            oConfiguration.MyobLiveUsername = RetrieveElement(node, "MyobLiveUsername", False)
            oConfiguration.MyobLivePassword = RetrieveElement(node, "MyobLivePassword", True)
            oConfiguration.Scheme = RetrieveElement(node, "Scheme", False) 'SDK-47 - dev change
            oConfiguration.LibraryServer = RetrieveElement(node, "LibraryServer", False)
            oConfiguration.LibraryServerPort = RetrieveElement(node, "LibraryServerPort", False)
            oConfiguration.AccountRightLiveCompanyFileId = RetrieveElement(node, "AccountRightLiveCompanyFileId", False)

            ' Convert.ToBoolean and CInt return False and 0 for a missing key. The token fields are
            ' read only when UsingCloud is True.
            oConfiguration.UsingCloud = Convert.ToBoolean(RetrieveElement(node, "UsingCloud", False))
            If (oConfiguration.UsingCloud) Then
                oConfiguration.CloudAccessToken = RetrieveElement(node, "CloudAccessToken", False)
                oConfiguration.CloudTokenExpiresIn = CInt(RetrieveElement(node, "CloudTokenExpiresIn", False))
                oConfiguration.CloudTokenHasExpired = Convert.ToBoolean(RetrieveElement(node, "CloudTokenHasExpired", False))
                oConfiguration.CloudTokenReceivedTime = RetrieveElement(node, "CloudTokenReceivedTime", False)
                oConfiguration.CloudRefreshToken = RetrieveElement(node, "CloudRefreshToken", False)
                oConfiguration.CloudTokenScope = RetrieveElement(node, "CloudTokenScope", False)
                oConfiguration.CloudTokenType = RetrieveElement(node, "CloudTokenType", False)
            Else
                ' When cloud is off, every token field is reset, so token values still present in
                ' the file are ignored.
                oConfiguration.CloudAccessToken = Nothing
                oConfiguration.CloudTokenExpiresIn = Nothing
                oConfiguration.CloudTokenHasExpired = Nothing
                oConfiguration.CloudTokenReceivedTime = Nothing
                oConfiguration.CloudRefreshToken = Nothing
                oConfiguration.CloudTokenScope = Nothing
                oConfiguration.CloudTokenType = Nothing
            End If
        End If
        Return oConfiguration
    End Function

    Private Shared Function GetConfigForLicensing() As ILicenseConfiguration
        ' If config not already loaded, try to load it first
        If (Configuration Is Nothing AndAlso CheckMYOBConfigurationFile()) Then
            Configuration = LoadConfiguration("Default")
        End If

        Return Configuration
    End Function

    ''checks if the MYOBConfiguration file is present
    Public Shared Function CheckMYOBConfigurationFile(pApplicationName As String, pLogger As ILog) As Boolean
        ' All four overloads end here. A Nothing or empty name means the entry assembly's file,
        ' and the logger is optional.
        Dim myFileName As String = GetConfigurationFileName(pApplicationName)
        If Not pLogger Is Nothing Then
            pLogger.DebugFormat("Configuration file: {0}", myFileName)
        End If

        Dim myFile As New System.IO.FileInfo(myFileName)
        Return myFile.Exists
    End Function
    Public Shared Function CheckMYOBConfigurationFile(pLogger As ILog) As Boolean
        Return CheckMYOBConfigurationFile(String.Empty, pLogger)
    End Function
    Public Shared Function CheckMYOBConfigurationFile(pApplicationName As String) As Boolean
        Return CheckMYOBConfigurationFile(pApplicationName, Nothing)
    End Function
    Public Shared Function CheckMYOBConfigurationFile() As Boolean
        Return CheckMYOBConfigurationFile(String.Empty)
    End Function


    ''Tests the connection to Myob
    Public Shared Function TestMYOBConfiguration(ByVal fromButtonClick As Boolean) As MYOBTestResult
        ' Uses the shared Configuration, which must already be set. A Nothing value fails inside
        ' RetrieveCompanyFile and comes back as the result's ErrorMessage.
        Return TestMYOBConfiguration(Configuration, fromButtonClick)
    End Function

    Public Shared Function RetrieveLibraryFile(oConfiguration As Configuration, companyFile As MyobCompanyFile) As MYOB.AccountRight.SDK.Contracts.CompanyFile
        Dim myobNetLibraryLoader As New MYOBLive.Helpers.MyobNetLibraryLoader
        Dim myobNetConnectionService As New MYOBLive.MyobNetConnectionService
        Dim companyFileList As List(Of MYOB.AccountRight.SDK.Contracts.CompanyFile)
        Dim selectedLibraryFile As New MYOB.AccountRight.SDK.Contracts.CompanyFile

        ' The cloud branch refreshes the token first and stores the refreshed data back on the
        ' caller's companyFile, so this call changes its argument.
        If oConfiguration.UsingCloud Then
            ' Refresh cloud token if expired
            companyFile.CloudTokenData = myobNetLibraryLoader.RefreshCloudTokenData(companyFile.CloudTokenData)
            Dim oAuthService As New MYOBLive.Helpers.OAuthKeyService(companyFile)
            companyFileList = myobNetLibraryLoader.GetCloudFiles(oAuthService, Nothing)
        Else
            ' For a local library the path is built from the scheme, server and port in
            ' companyFile, not from oConfiguration.
            Dim libraryPath As String = myobNetConnectionService.GetFullLocalNetworkPath(companyFile.Scheme, companyFile.LibraryServer, companyFile.LibraryServerPort)
            companyFileList = myobNetLibraryLoader.GetLocalFiles(libraryPath, Nothing)
        End If

        If (Not companyFileList Is Nothing) Then
            ' Picks the first file whose Id text equals SelectedCompanyID ignoring case; a Guid's
            ' ToString is lower case, so an upper-case stored id still matches. No match gives
            ' Nothing, but a Nothing list leaves the empty CompanyFile created above.
            selectedLibraryFile = companyFileList.Where(Function(x) x.Id.ToString().Equals(oConfiguration.SelectedCompanyID, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault()
        End If

        Return selectedLibraryFile
    End Function

    Public Shared Function RetrieveCompanyFile(oConfiguration As Configuration) As MyobCompanyFile
        Dim companyFile As New MyobCompanyFile
        ' New Guid throws when AccountRightLiveCompanyFileId is Nothing or not Guid text.
        ' TestMYOBConfiguration catches this and reports it as a test failure.
        companyFile.AccountRightLiveCompanyFileId = New Guid(oConfiguration.AccountRightLiveCompanyFileId)

        ' Token values are copied only for cloud use; for a local library the token data is
        ' Nothing.
        If oConfiguration.UsingCloud Then
            companyFile.CloudTokenData = New MYOB.AccountRight.SDK.Contracts.OAuthTokens
            companyFile.CloudTokenData.AccessToken = oConfiguration.CloudAccessToken
            companyFile.CloudTokenData.ExpiresIn = oConfiguration.CloudTokenExpiresIn
            companyFile.CloudTokenData.RefreshToken = oConfiguration.CloudRefreshToken
            companyFile.CloudTokenData.Scope = oConfiguration.CloudTokenScope
            companyFile.CloudTokenData.TokenType = oConfiguration.CloudTokenType
        Else
            companyFile.CloudTokenData = Nothing
        End If

        companyFile.CompanyFileId = oConfiguration.CompanyFileId
        companyFile.CompanyName = oConfiguration.CompanyName
        companyFile.Scheme = oConfiguration.Scheme
        companyFile.LibraryServer = oConfiguration.LibraryServer
        ' Convert.ToInt16 turns a Nothing port into 0, and it throws OverflowException above 32767
        ' and FormatException on non-numeric text.
        companyFile.LibraryServerPort = Convert.ToInt16(oConfiguration.LibraryServerPort)
        companyFile.MyobApplicationPath = oConfiguration.MyobApplicationPath
        companyFile.MyobCompanyFilePath = oConfiguration.MyobCompanyFilePath
        companyFile.MyobPassword = oConfiguration.MyobLivePassword
        companyFile.MyobUsername = oConfiguration.MyobLiveUsername
        companyFile.MyobVersion = oConfiguration.MyobLiveVersion
        companyFile.UsingCloud = oConfiguration.UsingCloud

        Return companyFile
    End Function

    Public Shared Function GetMYOBLiveSerialNumber(companyFile As MyobCompanyFile, selectedLibraryFile As MYOB.AccountRight.SDK.Contracts.CompanyFile) As String
        Dim myobNetConnectionService As New MYOBLive.MyobNetConnectionService
        Dim connectionProperties As MyobNetConnectionProperties
        ' Cloud access needs an OAuthKeyService, which is also stored on companyFile; the local
        ' path passes Nothing for it.
        If companyFile.UsingCloud Then
            companyFile.OAuthKeyService = New MYOBLive.Helpers.OAuthKeyService(companyFile)
            connectionProperties = myobNetConnectionService.GetConnectionProperties(companyFile, selectedLibraryFile, companyFile.OAuthKeyService)
        Else
            connectionProperties = myobNetConnectionService.GetConnectionProperties(companyFile, selectedLibraryFile, Nothing)
        End If
        Dim myobNetRepository As New MyobNetRepository(connectionProperties)
        Dim selectedCompanyFile As MYOB.AccountRight.SDK.Contracts.Company = myobNetRepository.GetCompanyDetails(selectedLibraryFile)

        ' Get the serial number 
        Dim serialNumber = selectedCompanyFile.SerialNumber

        If (String.IsNullOrEmpty(serialNumber)) Then
            ' An empty serial is replaced by a fixed string, so the license check always receives
            ' a serial.
            serialNumber = "QAZWSXEDCRFV"
        End If

        Return serialNumber
    End Function

    Public Shared Function TestMYOBConfiguration(ByVal oConfiguration As Configuration, fromButtonClick As Boolean) As MYOBTestResult

        Dim myLogger As ILog = LogManager.GetLogger("VelriRen.MyobIntegration.Core")

        myLogger.Info("MYOB Test Configuration Start.")

        Dim returnVal As New MYOBTestResult

        ' An empty ErrorMessage at return means no step failed; every failure path below sets it.
        returnVal.ErrorMessage = ""

        If returnVal.ErrorMessage = String.Empty Then

            Try
                Dim myobNetConnectionService As New MYOBLive.MyobNetConnectionService
                ' The company file is built before the completeness check, so a malformed
                ' AccountRightLiveCompanyFileId throws here and is reported through the generic
                ' catch.
                Dim companyFile = RetrieveCompanyFile(oConfiguration)

                ' These five fields are required even for cloud use. Exit Try skips the connection
                ' and license steps, so the result keeps its default license entity.
                If String.IsNullOrEmpty(oConfiguration.LibraryServer) Or String.IsNullOrEmpty(oConfiguration.SelectedCompanyID) _
                        Or String.IsNullOrEmpty(oConfiguration.MyobCompanyFilePath) Or String.IsNullOrEmpty(oConfiguration.CompanyName) _
                        Or String.IsNullOrEmpty(oConfiguration.MyobLiveUsername) Then
                    myLogger.Info("MYOB Settings are empty or incomplete.")
                    returnVal.ErrorMessage = "MYOB Settings are empty or incomplete."
                    Exit Try
                End If

                ' This CompanyFile is built from stored settings instead of being listed from the
                ' library as in RetrieveLibraryFile. New Guid throws if SelectedCompanyID is not
                ' Guid text.
                Dim selectedLibraryFile = New MYOB.AccountRight.SDK.Contracts.CompanyFile
                selectedLibraryFile.Id = New Guid(oConfiguration.SelectedCompanyID)
                selectedLibraryFile.LibraryPath = oConfiguration.MyobCompanyFilePath
                selectedLibraryFile.Name = oConfiguration.CompanyName
                Dim libUrl As String = String.Empty
                If oConfiguration.UsingCloud Then
                    ' For cloud use the library URI points at a fixed public API host on port 443
                    ' with no scheme. Local use parses LibraryServerPort with Int32.Parse, which
                    ' throws on empty or non-numeric text. Both append "/" and the company id.
                    libUrl = myobNetConnectionService.GetFullLocalNetworkPath("", "ar2.api.myob.com", 443) & "/" & oConfiguration.SelectedCompanyID
                Else
                    libUrl = myobNetConnectionService.GetFullLocalNetworkPath(oConfiguration.Scheme, oConfiguration.LibraryServer, Int32.Parse(oConfiguration.LibraryServerPort)) & "/" & oConfiguration.SelectedCompanyID
                End If
                selectedLibraryFile.Uri = New Uri(libUrl)

                If oConfiguration.UsingCloud Then
                    ' Use Cloud Login
                    myLogger.Info("Using cloud.")
                    Dim myobNetLibraryLoader As New MYOBLive.Helpers.MyobNetLibraryLoader
                    myLogger.Info("Refreshing cloud token data...")
                    ' The token is refreshed before OAuthKeyService is built, so the service is
                    ' created from current token data.
                    companyFile.CloudTokenData = myobNetLibraryLoader.RefreshCloudTokenData(companyFile.CloudTokenData)
                    Dim oAuthService = New MYOBLive.Helpers.OAuthKeyService(companyFile)
                    companyFile.OAuthKeyService = oAuthService
                    myLogger.Info("Testing the connection to MYOB...")
                    Dim objTestMYOBConfigurationResult = myobNetConnectionService.ConnectToMyob(companyFile, selectedLibraryFile, oAuthService)
                    returnVal.ErrorMessage = objTestMYOBConfigurationResult.ErrorMessage
                Else
                    ' Use Network Login
                    myLogger.Info("Using network service.")
                    myLogger.Info("Testing the connection to MYOB...")
                    Dim objTestMYOBConfigurationResult = myobNetConnectionService.ConnectToMyob(companyFile, selectedLibraryFile, Nothing)
                    returnVal.ErrorMessage = objTestMYOBConfigurationResult.ErrorMessage
                End If

                ' The license is checked only after a successful connection test, because the
                ' serial number is read from the opened company file.
                If String.IsNullOrEmpty(returnVal.ErrorMessage) Then
                    myLogger.Info("Testing the license. Fetching the serial number from the MYOB file...")
                    Dim mySerialNumber = GetMYOBLiveSerialNumber(companyFile, selectedLibraryFile)
                    ' Check license. Force license check if true.
                    Dim licenseValidator = CreateLicenseValidator()
                    ' ForceCheck mirrors fromButtonClick, so only the button path forces a fresh
                    ' license check.
                    licenseValidator.ForceCheck = fromButtonClick
                    myLogger.Info("Validating the license...")
                    ' The serial is prefixed with a fixed tag and a comma before validation
                    ' against this configuration; serial "ABC" gives "<tag>,ABC".
                    returnVal.MyobLicenseValidationEntity = licenseValidator.IsLicenseValid(New MyobSerialMulti("CWiseMyobLive," & mySerialNumber), oConfiguration)
                End If

            Catch ex As Data.Odbc.OdbcException
                Dim sb As New Text.StringBuilder
                ' Builds one message from all the ODBC errors. For example, ErrorCode 42, errors
                ' "A" and "B" and message "M" give "ODBC Error Number 42 Error: A Error: B M".
                If ex.ErrorCode <> 0 Then
                    sb.Append(String.Format("ODBC Error Number {0} ", ex.ErrorCode.ToString))
                End If
                For i As Integer = 0 To ex.Errors.Count - 1
                    sb.Append(String.Format("Error: {0} ", ex.Errors.Item(i).Message))
                Next
                If Not ex.Message.Equals(String.Empty) Then sb.Append(ex.Message)
                returnVal.ErrorMessage = sb.ToString

            Catch ex As Exception
                ' Any other exception, including the Guid and port parsing errors above, is
                ' reported by its message alone.
                returnVal.ErrorMessage = ex.Message 'Return the error to the caller of this method if a user-friendly message cannot be displayed

            End Try

        End If

        myLogger.InfoFormat("MYOB Test Configuration Finish. {0}", returnVal.ErrorMessage)

        Return returnVal
    End Function

    ''' <summary>
    ''' Pairs a MYOB test result with a separate message from the web-request connection test so
    ''' both outcomes travel together. The result starts as a new, empty MYOBTestResult.
    ''' </summary>
    Public Class TestErrorMessage
        Private _MYOBTestResult As New MYOBTestResult
        Private _VelriRenErrorMessage As String

        Public Property MYOBTestResult() As MYOBTestResult
            Get
                Return _MYOBTestResult
            End Get
            Set(value As MYOBTestResult)
                _MYOBTestResult = value
            End Set
        End Property

        Public Property VelriRenErrorMessage() As String
            Get
                Return _VelriRenErrorMessage
            End Get
            Set(value As String)
                _VelriRenErrorMessage = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds the outcome of TestMYOBConfiguration, where an empty ErrorMessage means success. The
    ''' license entity is created up front, so it is only Nothing if the validator itself returns
    ''' Nothing.
    ''' </summary>
    Public Class MYOBTestResult
        Private _ErrorMessage As String
        Private _MyobLicenseValidationEntity As New LicenseValidationMultiEntity(Of MyobSerialMulti)

        Public Property ErrorMessage() As String
            Get
                Return _ErrorMessage
            End Get
            Set(value As String)
                _ErrorMessage = value
            End Set
        End Property

        Public Property MyobLicenseValidationEntity() As LicenseValidationMultiEntity(Of MyobSerialMulti)
            Get
                Return _MyobLicenseValidationEntity
            End Get
            Set(value As LicenseValidationMultiEntity(Of MyobSerialMulti))
                _MyobLicenseValidationEntity = value
            End Set
        End Property
    End Class

    ''Testing connection to VelriRen
    Public Shared Function TestVelriRenConnection(ByVal oUserName As String, _
                                                     ByVal oPassword As String, _
                                                     ByVal oSite As String, _
                                                     ByVal oCompanyID As String, _
                                                     ByVal PtPass As String, _
                                                     ByVal oVelriRenPublicAPIKey As String, _
                                                     ByVal oVelriRenPrivateAPIKey As String, _
                                                     ByVal oVelriRenAPIVersion As String) As String
        ' The settings are built by the overload that puts "1" in the PtPass slot, so the PtPass
        ' argument here has no effect on the request.
        Dim cwIntegration As New WebRequestEngine(GetWebRequestSettingsFromConfiguration(oUserName, oPassword, oSite, oCompanyID, PtPass, _
                                                                                         oVelriRenPublicAPIKey, oVelriRenPrivateAPIKey, oVelriRenAPIVersion))

        ' The core logger name matches the one TestMYOBConfiguration uses, so both tests write to
        ' the same log.
        cwIntegration.LoggerCore = LogManager.GetLogger("VelriRen.MyobIntegration.Core")
        cwIntegration.LoggerWriteXMLData = LogManager.GetLogger("VelriRen.MyobIntegration.WriteXMLData")

        cwIntegration.LoggerCore.Info("Test VelriRen Connection Start.")

        ' The batch id uses a 24-hour "HH" format, for example 14:05:09 gives "140509" in the time
        ' part. It is set on shared state before the test request.
        Constants.VelriRenWebRequestParameter.GLBatchID = DateTime.Now.ToString("yyyyMMddHHmmss")  ''must be set this way, otherwise WriteXMLData crashes
        ' There is no Try here: failures the engine reports come back in webRequestResult, and
        ' anything it throws reaches the caller.
        Dim webRequestResult = cwIntegration.TestConnection(Today, "")

        If (webRequestResult.IsError) Then
            If (Not webRequestResult.Exception Is Nothing) Then
                cwIntegration.LoggerCore.InfoFormat("Test VelriRen Connection finished with an error. {0}: {1}", webRequestResult.Exception.GetType().ToString(), webRequestResult.ErrorMessage)
            Else
                cwIntegration.LoggerCore.InfoFormat("Test VelriRen Connection finished with an error. {0}", webRequestResult.ErrorMessage)
            End If
        Else
            cwIntegration.LoggerCore.Info("Test VelriRen Connection finished successfully")
        End If

        ' Only the error text is returned; IsError and Exception are used only for logging.
        Return webRequestResult.ErrorMessage

    End Function

    ''facade for the MYOB license validator
    Public Shared Function CreateLicenseValidator() As MyobSerialLicenseValidatorMulti
        ' Each call configures a new validator; nothing is cached between calls.
        Dim licenseValidator As New MyobSerialLicenseValidatorMulti

        'Configure the ConfigurationReaderWriter to simply save the config file when required (needed when having to update NextCheckDate)
        licenseValidator.CheckDateRange = New CheckDateRange(TimeSpan.FromDays(14), TimeSpan.FromDays(72))
        ' The validator reads settings through GetConfigForLicensing, which may lazily load the
        ' Default section, and writes them through SaveConfigForLicensing, which always saves into
        ' Default.
        licenseValidator.ConfigurationReaderWriter = New DelegateConfigurationReaderWriter(AddressOf GetConfigForLicensing, AddressOf SaveConfigForLicensing)
        ' The licensing key and IV constant is separate from the one UpdateElement and
        ' RetrieveElement use for settings.
        licenseValidator.EncryptionKeyAndIV = Constants.KeyAndIvForLicensing
        licenseValidator.WebService = New LicenseValidationMultiClient("Cyvorix.LicenseValidation.CWise")

        Return licenseValidator
    End Function


    ''reads the payment terms from the config
    Public Shared Function ReadPaymentTermsFromConfig() As ArrayList

        Dim paymentTermList As New ArrayList
        Dim paymentTerm As String = String.Empty
        Dim Counter As Int32 = 1
        ' Reads the file for the entry assembly name and only its appSettings section; a missing
        ' file gives an empty list.
        Dim myFile As New System.IO.FileInfo(GetConfigurationFileName)
        If myFile.Exists Then
            Dim cfgDoc As New XmlDocument
            cfgDoc.Load(GetConfigurationFileName)
            Dim node As XmlNode = cfgDoc.SelectSingleNode("//appSettings")
            paymentTerm = RetrieveElement(node, "PaymentTerm_" & Counter, False)
            ' Entries are read in order as PaymentTerm_1, PaymentTerm_2, ..., and reading stops at
            ' the first missing or empty one, so a gap hides every later term.
            Do While Not String.IsNullOrEmpty(paymentTerm)

                Dim myKey As String
                Dim myPaymentTerm As String

                ' The split is at the last comma, so the display text may itself contain commas:
                ' "a,b,c" gives key "c" and text "a,b". A value with no comma gives index -1, and
                ' Substring(0, -1) throws ArgumentOutOfRangeException.
                Dim intLastIndexOfDelimiter As Int32 = paymentTerm.LastIndexOf(",")

                'This will be the key value, e.g. "PaymentTerm_1"
                myKey = paymentTerm.Substring(intLastIndexOfDelimiter + 1)

                'This will be display text, e.g. "30 days"
                myPaymentTerm = paymentTerm.Substring(0, intLastIndexOfDelimiter)

                ' The array has four slots because VB bounds are inclusive, but only the first two
                ' are filled: slot 0 holds the text and slot 1 the key.
                Dim myEntry(3) As String
                myEntry(0) = myPaymentTerm
                myEntry(1) = myKey
                paymentTermList.Add(myEntry)
                Counter = Counter + 1
                paymentTerm = RetrieveElement(node, "PaymentTerm_" & Counter, False)
            Loop
        End If
        Return paymentTermList

    End Function

    ''implements the Iif function
    Public Shared Function IIF(Of T)(condition As Boolean, trueResult As T, falseResult As T) As T
        ' A typed alternative to the built-in IIf, which returns Object. Both arguments are still
        ' evaluated before the call, so neither is skipped.
        If condition Then
            Return trueResult
        Else
            Return falseResult
        End If
    End Function

    ''modifies the sql
    Public Shared Function SQLText(value As String) As String

        ' Doubles each single quote for use inside a quoted SQL literal, so it's becomes it''s. A
        ' Nothing value throws NullReferenceException.
        SQLText = value.Replace("'", "''")
    End Function

    ''remove the leading zeros
    Public Shared Function RemoveTrailingZeroes(value As String) As String
        ' Strips only leading "0" characters: "000120" gives "120", "000" gives an empty string,
        ' and "1020" is unchanged. A Nothing value throws.
        Do While value.StartsWith("0")
            value = value.Remove(0, 1)
        Loop

        Return value
    End Function

    ''' <summary>
    ''' An attribute for enum fields that carries a text code. AttributeUsage limits it to fields,
    ''' which is how enum members are represented.
    ''' </summary>
    <ComVisible(True), Guid("2E21D790-77D2-4d63-9676-4E54E6769B38")> _
    <AttributeUsage(AttributeTargets.Field)> _
    Public Class MyobEnumAttribute
        Inherits Attribute

        Public Sub New(stringRepresentation As String)

            Me._AsString = stringRepresentation
        End Sub

        Public ReadOnly Property StringRepresentation() As String
            Get
                Return _AsString
            End Get
        End Property

        Private _AsString As String
    End Class

    <ComVisible(True), Guid("7B30E5DF-48BC-468b-A431-3989732A6061")> _
    Public Enum MyobSaleStatus
        ''' <summary>
        ''' Each member carries its one-letter code through MyobEnum, and Null carries an empty
        ''' code.
        ''' </summary>
        <MyobEnum("")> Null
        <MyobEnum("Q")> Quote
        <MyobEnum("O")> Order
        <MyobEnum("I")> Invoice
    End Enum

    <ComVisible(True), Guid("8FE8A325-49CE-42dd-9162-D896CF7B702A")> _
    Public Enum MyobPurchaseStatus
        ''' <summary>
        ''' Has the same layout as MyobSaleStatus, except that the last member is Bill with code
        ''' "B".
        ''' </summary>
        <MyobEnum("")> Null
        <MyobEnum("Q")> Quote
        <MyobEnum("O")> Order
        <MyobEnum("B")> Bill
    End Enum


End Class
