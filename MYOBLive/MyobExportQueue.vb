Imports MYOB.AccountRight.SDK.Contracts.Version2

''' <summary>One record waiting for export: an SDK contract under its MYOB display id or number.</summary>
Public Class MyobExportQueueItem
    Public Property Key As String
    Public Property Entity As Object
    Public Property IsNew As Boolean
End Class

''' <summary>
''' The records an export sends to MYOB, in the order they were added: item, customer and supplier
''' cards, sales (quotes, orders, invoices) and purchases (orders, bills), new or updated.
''' </summary>
Public Class MyobExportQueue
    Private ReadOnly _items As New List(Of MyobExportQueueItem)

    Public ReadOnly Property Items As List(Of MyobExportQueueItem)
        Get
            Return _items
        End Get
    End Property

    Public Sub Add(key As String, entity As Object, isNew As Boolean)
        _items.Add(New MyobExportQueueItem With {.Key = key, .Entity = entity, .IsNew = isNew})
    End Sub

    Public Function IsItemInQueue(itemNumber As String) As Boolean
        Return GetItem(itemNumber) IsNot Nothing
    End Function

    ''' <summary>The queued item card with this number, or Nothing.</summary>
    Public Function GetItem(itemNumber As String) As MyobExportQueueItem
        Return _items.FirstOrDefault(Function(x) TypeOf x.Entity Is Inventory.Item AndAlso x.Key = itemNumber)
    End Function
End Class
