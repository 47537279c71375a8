' Stands in for the maker's licence server (its client, LicenseValidationMultiClient). The
' stand-in server holds no registrations, so it refuses every key.
Namespace LicenseValidator

    Public Class LicenseValidationMultiClient
        Public Sub New(endpointName As String)
            Me.EndpointName = endpointName
        End Sub

        Public ReadOnly Property EndpointName As String

        Friend Function Validate(serial As MyobSerialMulti) As LicenseValidationMultiEntity(Of MyobSerialMulti)
            Return New LicenseValidationMultiEntity(Of MyobSerialMulti)
        End Function
    End Class

End Namespace
