' Stands in for MYOB's AccountRight SDK: the general ledger contracts (accounts, tax codes, jobs, categories).
Namespace Contracts.Version2.GeneralLedger

    Public Class Account
        Inherits BaseEntity
        Public Property DisplayID As String
        Public Property Name As String
        Public Property Description As String
        Public Property IsHeader As Boolean
        ''' <summary>
        ''' A new Account starts active in this stub, unlike the SDK, where IsActive starts False.
        ''' </summary>
        Public Property IsActive As Boolean = True
    End Class

    Public Class AccountLink
        Inherits BaseLink
        Public Property DisplayID As String
        Public Property Name As String
    End Class

    Public Class TaxCode
        Inherits BaseEntity
        Public Property Code As String
        Public Property Description As String
        Public Property Rate As Double
    End Class

    Public Class TaxCodeLink
        Inherits BaseLink
        Public Property Code As String
    End Class

    Public Class Job
        Inherits BaseEntity
        Public Property Number As String
        Public Property Name As String
        Public Property Description As String
        Public Property IsHeader As Boolean
        ''' <summary>
        ''' A new Job starts active here too, but starts False in the SDK.
        ''' </summary>
        Public Property IsActive As Boolean = True
    End Class

    Public Class JobLink
        Inherits BaseLink
        Public Property Number As String
        Public Property Name As String
    End Class

    Public Class Category
        Inherits BaseEntity
        Public Property DisplayID As String
        Public Property Name As String
        Public Property Description As String
    End Class

    Public Class CategoryLink
        Inherits BaseLink
        Public Property DisplayID As String
        Public Property Name As String
    End Class

End Namespace
