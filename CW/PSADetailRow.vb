''' <summary>Base of the document line rows: the members every line has.</summary>
Public MustInherit Class PSADetailRow
    Inherits PSARow

    Protected Sub New(builder As DataRowBuilder)
        MyBase.New(builder)
    End Sub

    Public Property DocumentNumber As String
        Get
            Return Value(Of String)("DocumentNumber")
        End Get
        Set(v As String)
            Me("DocumentNumber") = v
        End Set
    End Property
    Public Property Description As String
        Get
            Return Value(Of String)("Description")
        End Get
        Set(v As String)
            Me("Description") = v
        End Set
    End Property
    ''' <summary>The line's account: on item lines the item card's income account, on service lines the income (sales) or expense (purchases, expenses) account.</summary>
    Public Property AccountNumber As String
        Get
            Return Value(Of String)("AccountNumber")
        End Get
        Set(v As String)
            Me("AccountNumber") = v
        End Set
    End Property
    Public Property JobNumber As String
        Get
            Return Value(Of String)("JobNumber")
        End Get
        Set(v As String)
            Me("JobNumber") = v
        End Set
    End Property
    Public Property GLTypeID As String
        Get
            Return Value(Of String)("GLTypeID")
        End Get
        Set(v As String)
            Me("GLTypeID") = v
        End Set
    End Property
End Class
