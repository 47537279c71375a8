' Stands in for the maker's framework's licence key and validation result types
' (MyobSerialMulti, LicenseValidationMultiEntity).
Namespace LicenseValidator

    ''' <summary>A licence key: product and MYOB serial number, e.g. "Product,SERIAL".</summary>
    Public Class MyobSerialMulti
        Public Sub New(key As String)
            Me.Key = key
        End Sub

        Public ReadOnly Property Key As String
    End Class

    ''' <summary>The answer of a licence check for a key of type T.</summary>
    Public Class LicenseValidationMultiEntity(Of T)
        ''' <summary>Only the licence service could grant a licence; its stand-in never does, so this
        ''' stays False.</summary>
        Public ReadOnly Property IsValid As Boolean
    End Class

End Namespace
