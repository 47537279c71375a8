''' <summary>
''' Keeps PSARelation objects in CollectionBase's inner list and lets callers look them up by the
''' child or parent table name they name. Both lookups scan the whole list in stored order and
''' return a fresh list, so changing the result leaves this collection as it was.
''' </summary>
Public Class PSARelationList
    Inherits CollectionBase

    Public Function Contains(ByVal oPSARelation As PSARelation) As Boolean
        Contains = List.Contains(oPSARelation)
    End Function

    ''' <summary>
    ''' Returns an empty list, not Nothing, when no relation's ChildTableName equals the argument.
    ''' </summary>
    Public Function GetRelationsWithChild(ByVal oChildTableName As String) As List(Of PSARelation)
        Dim theList As List(Of PSARelation) = New List(Of PSARelation)
        Dim theElement As PSARelation

        For Each theElement In List
            If theElement.ChildTableName = oChildTableName Then
                theList.Add(theElement)
            End If
        Next

        GetRelationsWithChild = theList

    End Function

    ''' <summary>
    ''' Works like GetRelationsWithChild but matches ParentTableName, keeping stored order.
    ''' </summary>
    Public Function GetRelationsWithParent(ByVal oParentTableName As String) As List(Of PSARelation)
        Dim theList As List(Of PSARelation) = New List(Of PSARelation)
        Dim theElement As PSARelation

        For Each theElement In List
            If theElement.ParentTableName = oParentTableName Then
                theList.Add(theElement)
            End If
        Next

        GetRelationsWithParent = theList

    End Function

    Default Public Property Item(ByVal index As Integer) As PSARelation
        Get
            Return CType(List(index), PSARelation)
        End Get
        Set(ByVal value As PSARelation)
            List(index) = value
        End Set
    End Property

    Public Overloads Sub Add(ByVal item As PSARelation)
        List.Add(item)
    End Sub

    ''' <summary>
    ''' Returns -1 when the item is absent.
    ''' </summary>
    Public Function IndexOf(ByVal item As PSARelation) As Int32
        IndexOf = List.IndexOf(item)
    End Function

    Public Sub Insert(ByVal index As Int32, ByVal item As PSARelation)
        List.Insert(index, item)
    End Sub

    ''' <summary>
    ''' CollectionBase's Remove throws when the item is absent; the Contains check makes that case
    ''' do nothing.
    ''' </summary>
    Public Overloads Sub Remove(ByVal item As PSARelation)
        If List.Contains(item) Then List.Remove(item)
    End Sub


End Class
