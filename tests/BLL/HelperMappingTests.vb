Imports System.Xml
Imports VelriRen.MyobLiveIntegration.BLL
Imports VelriRen.MyobLiveIntegration.CW

Namespace BLL
    ' Helper keeps the mapping in shared state, as the export reads it.
    <Collection("Environment")>
    Public Class HelperMappingTests

        ''' <summary>
        ''' Builds a mapping with a Sale table (one Source, two relations, two field mappings) and a
        ''' Card table with an empty Source. XML comments sit between the elements, so parsing must
        ''' skip non-element nodes. source replaces the Source Name and flags replaces the
        ''' attributes on the Number field, which lets a test inject an unknown source or a bad flag
        ''' value. The padded ' True ' on Account still reads as True.
        ''' </summary>
        Private Shared Function Mapping(Optional source As String = "ServiceSalesFromInvoices", Optional flags As String = "Truncate='false' Identifier='true'") As XmlDocument
            Dim doc As New XmlDocument
            doc.LoadXml("<Mapping><!-- sales --><Table MyobTableName='Sale'>" &
                "<Source Name='" & source & "' PSADatasetName='PSAInvoice' LowTableName='TransactionDetail'><PSARelations>" &
                "<R RelationName='Transaction_TransactionDetail' ParentTableName='Transaction' ChildTableName='TransactionDetail' /><!-- r -->" &
                "<R RelationName='Customer_Transaction' ParentTableName='Customer' ChildTableName='Transaction' /></PSARelations><FieldMappings>" &
                "<F MyobFieldName='Number' PSATableName='Transaction' PSAFieldName='DocumentNumber' " & flags & " /><!-- f -->" &
                "<F MyobFieldName='Account' PSATableName='TransactionDetail' PSAFieldName='AccountNumber' IsMyobAccountNumber=' True ' /></FieldMappings></Source></Table>" &
                "<Table MyobTableName='Card'><Source Name='customer' PSADatasetName='PSAInvoice' LowTableName='Customer'><PSARelations /><FieldMappings /></Source></Table></Mapping>")
            Return doc
        End Function

        <Fact>
        Public Sub MappingFileGivesTablesSourcesRelationsAndFieldFlags()
            Helper.SetMyobMapping(Mapping())
            ' Tables come back in document order, Sale before Card.
            Assert.Equal({"Sale", "Card"}, Helper.MyobMappingList.Cast(Of MyobMapping).Select(Function(m) m.MyobTableName))
            Dim sale = Helper.GetMyobMapping("Sale")
            ' The Source Name text is converted to the DatasourceNameEnum member of that name, and
            ' FindMappingDatasource picks the source by that member.
            Dim source = Helper.FindMappingDatasource(Enums.DatasourceNameEnum.ServiceSalesFromInvoices, sale.MappingDatasourceList)
            Assert.Equal({"PSAInvoice", "TransactionDetail"}, {source.PSADatasetName, source.LowTableName})
            Assert.Equal(2, source.PSARelationList.Count)
            ' Only Customer_Transaction has Customer as its ParentTableName, so filtering by
            ' parent yields a single relation.
            Dim relation = Assert.Single(source.PSARelationList.GetRelationsWithParent("Customer"))
            Assert.Equal({"Customer_Transaction", "Transaction"}, {relation.RelationName, relation.ChildTableName})
            ' Flags: Truncate defaults to True, Identifier and IsMyobAccountNumber to False.
            Assert.Equal({"Number Transaction.DocumentNumber False True False", "Account TransactionDetail.AccountNumber True False True"},
                         source.FieldMappingList.Select(Function(f) String.Format("{0} {1}.{2} {3} {4} {5}", f.MyobFieldName, f.PSATableName, f.PSAFieldName, f.IsTruncate, f.IsIdentifier, f.IsMyobAccountNumber)))
            Dim card = Helper.GetMyobMapping("Card").MappingDatasourceList
            ' The Card source is named 'customer' in lower case yet resolves to Customer, so
            ' source names convert without regard to case, unlike table names.
            Assert.Equal(Enums.DatasourceNameEnum.Customer, Helper.FindMappingDatasource(Enums.DatasourceNameEnum.Customer, card).DatasourceNameEnum)

            ' Unknown names; table names match case and all.
            Assert.Equal("Cannot find MyobMapping with name 'sale'.", Assert.Throws(Of InvalidOperationException)(Function() Helper.GetMyobMapping("sale")).Message)
            ' With False as the third argument a missing source yields Nothing; without it the
            ' same lookup throws.
            Assert.Null(Helper.FindMappingDatasource(Enums.DatasourceNameEnum.Vendor, card, False))
            Assert.Equal("Cannot find MappingDatasource with DatasourceNameEnum 'Vendor'",
                         Assert.Throws(Of InvalidOperationException)(Function() Helper.FindMappingDatasource(Enums.DatasourceNameEnum.Vendor, card)).Message)
        End Sub

        <Fact>
        Public Sub UnknownSourceNameOrNonBooleanFlag_IsRefused()
            ' An unknown source name fails the whole load, with an ArgumentException that names
            ' the text.
            Assert.Equal("Cannot convert string 'Supplier' to DatasourceNameEnum.",
                         Assert.Throws(Of ArgumentException)(Sub() Helper.SetMyobMapping(Mapping("Supplier"))).Message)
            ' Each of the three flags is parsed the same way; the message names the attribute and
            ' echoes the raw value.
            For Each flag In {"Truncate", "Identifier", "IsMyobAccountNumber"}
                Dim ex = Assert.Throws(Of InvalidOperationException)(Sub() Helper.SetMyobMapping(Mapping(flags:=flag & "='yes'")))
                Assert.Equal(String.Format("Cannot convert '{0}' field as it is not in a boolean format. Value was 'yes'.", flag), ex.Message)
            Next
        End Sub
    End Class
End Namespace
