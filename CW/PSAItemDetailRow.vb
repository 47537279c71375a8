''' <summary>Base of the sale and purchase line rows, which may carry an item.</summary>
Public MustInherit Class PSAItemDetailRow
    Inherits PSADetailRow

    ''' <summary>
    ''' Protected, so only derived rows built by their table's factory call this; their table must
    ''' hold every column below or the getters throw.
    ''' </summary>
    Protected Sub New(builder As DataRowBuilder)
        MyBase.New(builder)
    End Sub

    Public Property ItemNumber As String
        Get
            ' CheckItemLine keys on the first 30 characters, trimmed: a 35-character number is
            ' looked up by its first 30, so numbers differing only after that count as one item.
            Return Value(Of String)("ItemNumber")
        End Get
        Set(v As String)
            Me("ItemNumber") = v
        End Set
    End Property
    Public Property ItemDescription As String
        Get
            Return Value(Of String)("ItemDescription")
        End Get
        Set(v As String)
            Me("ItemDescription") = v
        End Set
    End Property
    Public Property CostAccountNumber As String
        Get
            ' Empty means no check: CheckItemLine passes these accounts to CheckAccount without
            ' required, so only a given number must exist.
            Return Value(Of String)("CostAccountNumber")
        End Get
        Set(v As String)
            Me("CostAccountNumber") = v
        End Set
    End Property
    Public Property InventoryAccountNumber As String
        Get
            Return Value(Of String)("InventoryAccountNumber")
        End Get
        Set(v As String)
            Me("InventoryAccountNumber") = v
        End Set
    End Property
    ''' <summary>The item's selling price.</summary>
    Public Property ItemPrice As Decimal
        Get
            Return Value(Of Decimal)("ItemPrice")
        End Get
        Set(v As Decimal)
            Me("ItemPrice") = v
        End Set
    End Property
    ''' <summary>The item's standard cost.</summary>
    Public Property Cost As Decimal
        Get
            Return Value(Of Decimal)("Cost")
        End Get
        Set(v As Decimal)
            Me("Cost") = v
        End Set
    End Property
    Public Property LocationID As String
        Get
            ' Checked only on sale lines, and only when locations are used; empty then gives V103.
            Return Value(Of String)("LocationID")
        End Get
        Set(v As String)
            Me("LocationID") = v
        End Set
    End Property
End Class
