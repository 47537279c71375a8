''' <summary>What became of one queued record: the URI MYOB gave it, or why it failed.</summary>
Public Class ExportRecordResult
    Public Property Item As MyobExportQueueItem
    Public Property Uri As String
    ''' <summary>Nothing when the record was exported.</summary>
    Public Property ErrorMessage As String

    Public ReadOnly Property Success As Boolean
        Get
            Return ErrorMessage Is Nothing
        End Get
    End Property
End Class

''' <summary>The outcome of an export, one entry per queued record in queue order.</summary>
Public Class ExportResult
    Public ReadOnly Property Records As New List(Of ExportRecordResult)

    Public ReadOnly Property HasErrors As Boolean
        Get
            Return Records.Any(Function(r) Not r.Success)
        End Get
    End Property
End Class
