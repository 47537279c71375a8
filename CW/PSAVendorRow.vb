''' <summary>
''' Base of the vendor rows of PSAExpense (the PSA members who spent) and PSAInventory. VendorID
''' is the PSA's id; the MYOB card id is the supplier card prefix followed by VendorID.
''' </summary>
Public MustInherit Class PSAVendorRow
    Inherits PSARow

    ''' <summary>The columns of both Vendor tables.</summary>
    Friend Const Schema As String = "VendorID,CompanyName,FirstName,LastName,Address1,Address2,City,State," &
                                    "PostCode,Country,Phone,Email,TermsDays:Int32,IsValid:Boolean,ErrorMessage"

    Protected Sub New(builder As DataRowBuilder)
        MyBase.New(builder)
    End Sub

    Public Property VendorID As String
        Get
            Return Value(Of String)("VendorID")
        End Get
        Set(v As String)
            Me("VendorID") = v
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
