''' <summary>
''' Holds configuration that maps MYOB table names to lists of MappingDatasource entries, plus
''' simple parent–child table relation records. MyobMappingList is a typed wrapper over
''' CollectionBase that looks mappings up by position or by MyobTableName, where the first entry
''' with that name wins. PSARelation stores a relation name together with its parent and child table
''' names.
''' </summary>
Public Class MyobMapping

    Private _MyobTableName As String = String.Empty
    ''' <summary>
    ''' The table name on MYOB end.
    ''' </summary>
    ''' <value>System.String.</value>
    ''' <remarks>No remarks.</remarks>
    Public Property MyobTableName() As String
        Get
            Return _MyobTableName
        End Get
        Set(ByVal value As String)
            _MyobTableName = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty list, so the parameterless constructor never leaves it Nothing.
    ''' </summary>
    Private _MappingDatasourceList As System.Collections.Generic.IList(Of MappingDatasource) = New Collections.Generic.List(Of MappingDatasource)
    ''' <summary>
    ''' A collection of Datasources (i.e. columns recognized by VelriRen) that are mapped to different columns in MYOB's database. 
    ''' </summary>
    ''' <value>List(Of MappingDatasource).</value>
    ''' <remarks>No remarks.</remarks>
    Public Property MappingDatasourceList() As System.Collections.Generic.IList(Of MappingDatasource)
        Get
            Return _MappingDatasourceList
        End Get
        Set(ByVal value As System.Collections.Generic.IList(Of MappingDatasource))
            _MappingDatasourceList = value
        End Set
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ByVal MyobTableName As String, ByVal oMappingDatasourceList As Collections.Generic.IList(Of MappingDatasource))

        _MyobTableName = MyobTableName
        ' Stores the caller's list reference as given, so later changes to that list show here,
        ' and Nothing is accepted.
        _MappingDatasourceList = oMappingDatasourceList

    End Sub

End Class

Public Class MyobMappingList
    Inherits System.Collections.CollectionBase

    Public Sub New()
    End Sub

    ''' <summary>
    ''' MyobMapping does not override Equals, so this matches the same instance, not an
    ''' equal-looking mapping.
    ''' </summary>
    Public Function Contains(ByVal oMyobMapping As MyobMapping) As Boolean
        Return Me.List.Contains(oMyobMapping)
    End Function

    Public Function Contains(ByVal oMyobTableName As String) As Boolean
        Dim bReturnValue As Boolean = False

        For Each oMyobMapping As MyobMapping In Me.List
            If (oMyobMapping.MyobTableName = oMyobTableName) Then
                bReturnValue = True
                Exit For
            End If
        Next

        Return bReturnValue
    End Function

    ''' <summary>
    ''' An index outside the list raises ArgumentOutOfRangeException from CollectionBase.
    ''' </summary>
    Public Default Property Item(ByVal index As Integer) As MyobMapping
        Get
            Return Me.List.Item(index)
        End Get
        Set(ByVal value As MyobMapping)
            Me.List.Item(index) = value
        End Set
    End Property

    ''' <summary>
    ''' Scans in order and returns the first mapping whose name matches; throws
    ''' InvalidOperationException when none matches.
    ''' </summary>
    Public Default Property Item(ByVal oMyobTableName As String) As MyobMapping
        Get
            Dim oReturnValue As MyobMapping = Nothing

            For Each oMyobMapping As MyobMapping In Me.List
                If (oMyobMapping.MyobTableName = oMyobTableName) Then
                    oReturnValue = oMyobMapping
                    Exit For
                End If
            Next

            If (Microsoft.VisualBasic.IsNothing(oReturnValue)) Then
                Throw New System.InvalidOperationException(String.Format("Could not find MyobMapping in list with Myob Table Name '{0}'.", oMyobTableName))
            End If

            Return oReturnValue
        End Get
        Set(ByVal value As MyobMapping)
            ' Finds the target through the getter, so setting an unknown name throws, and with
            ' duplicate names only the first one is replaced.
            Me.List.Item(Me.List.IndexOf(Me.Item(oMyobTableName))) = value
        End Set
    End Property

    Public Sub Add(ByVal item As MyobMapping)
        Me.List.Add(item)
    End Sub

    Public Function IndexOf(ByVal item As MyobMapping) As Integer
        Return Me.List.IndexOf(item)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal item As MyobMapping)
        Me.List.Insert(index, item)
    End Sub

    Public Sub Remove(ByVal item As MyobMapping)
        ' The Contains check makes removing an absent item a no-op rather than the
        ' ArgumentException CollectionBase would raise.
        If (Me.List.Contains(item)) Then
            Me.List.Remove(item)
        End If
    End Sub

End Class

Public Class PSARelation

    Private _RelationName As String
    Public Property RelationName() As String
        Get
            Return _RelationName
        End Get
        Set(ByVal value As String)
            _RelationName = value
        End Set
    End Property

    Private _ParentTableName As String
    Public Property ParentTableName() As String
        Get
            Return _ParentTableName
        End Get
        Set(ByVal value As String)
            _ParentTableName = value
        End Set
    End Property

    Private _ChildTableName As String
    Public Property ChildTableName() As String
        Get
            Return _ChildTableName
        End Get
        Set(ByVal value As String)
            _ChildTableName = value
        End Set
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ByVal RelationName As String, ByVal ParentTableName As String, ByVal ChildTableName As String)
        _RelationName = RelationName
        _ParentTableName = ParentTableName
        _ChildTableName = ChildTableName
    End Sub

    ''' <summary>
    ''' Defers to Object.Equals, so two relations with identical names are still unequal unless they
    ''' are the same instance.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return MyBase.Equals(obj)
    End Function

End Class
