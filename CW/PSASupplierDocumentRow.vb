''' <summary>
''' Base of the expense and purchase header rows. VendorID is the PSA's vendor (or member) id and
''' matches a Vendor row; CardID is the MYOB supplier card id the document goes to (the supplier
''' card prefix already applied).
''' </summary>
Public MustInherit Class PSASupplierDocumentRow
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
    Public Property VendorID As String
        Get
            Return Value(Of String)("VendorID")
        End Get
        Set(v As String)
            Me("VendorID") = v
        End Set
    End Property
    Public Property CardID As String
        Get
            Return Value(Of String)("CardID")
        End Get
        Set(v As String)
            Me("CardID") = v
        End Set
    End Property
    Public Property CompanyName As String
        Get
            Return Value(Of String)("CompanyName")
        End Get
        Set(v As String)
            Me("CompanyName") = v
        End Set
    End Property
End Class
