''' <summary>
''' One data source of a MYOB table's mapping: which PSA dataset and lowest-level table feed it,
''' how its tables relate, and which PSA fields fill which MYOB fields.
''' </summary>
Public Class MappingDatasource
    Public Property DatasourceNameEnum As CW.Enums.DatasourceNameEnum = CW.Enums.DatasourceNameEnum.NotSet
    Public Property PSADatasetName As String = String.Empty
    ''' <summary>The lowest-level (detail) table the export walks up from.</summary>
    Public Property LowTableName As String = String.Empty
    Public Property PSARelationList As New PSARelationList
    Public Property FieldMappingList As IList(Of FieldMapping) = New List(Of FieldMapping)
End Class
