' Stands in for MYOB's AccountRight SDK: what the Version2 contracts have in common.
Namespace Contracts.Version2

    ''' <summary>A record of a company file: its UID, address and row version.</summary>
    Public Class BaseEntity
        Public Property UID As Guid
        Public Property URI As Uri
        Public Property RowVersion As String
    End Class

    ''' <summary>A reference to another record.</summary>
    Public Class BaseLink
        Public Property UID As Guid
        Public Property URI As Uri
    End Class

    ''' <summary>A custom list or custom field value.</summary>
    Public Class Identifier
        Public Property Label As String
        Public Property Value As String
    End Class

End Namespace
