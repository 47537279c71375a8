' Stands in for the maker's framework's licence validator (MyobSerialLicenseValidatorMulti) and
' its settings (CheckDateRange, DelegateConfigurationReaderWriter).
Namespace LicenseValidator

    Public Class MyobSerialLicenseValidatorMulti
        ''' <summary>How soon and how late the next online check falls due.</summary>
        Public Property CheckDateRange As CheckDateRange
        ''' <summary>Reads and saves the host's configuration that keeps the licence state.</summary>
        Public Property ConfigurationReaderWriter As DelegateConfigurationReaderWriter
        ''' <summary>"key,iv" for the stored licence state.</summary>
        Public Property EncryptionKeyAndIV As String
        Public Property WebService As LicenseValidationMultiClient
        ''' <summary>Check online now rather than when the stored check dates say so.</summary>
        Public Property ForceCheck As Boolean

        ''' <summary>
        ''' Asks the licence service about the key. No verdict is kept between checks (a stored one
        ''' could be forged), so every call, forced or not, goes to the service.
        ''' </summary>
        Public Function IsLicenseValid(serial As MyobSerialMulti, configuration As ILicenseConfiguration) As LicenseValidationMultiEntity(Of MyobSerialMulti)
            If serial Is Nothing Then Throw New ArgumentNullException("serial")
            If WebService Is Nothing Then Throw New LicenseException("No licence service is set.")
            Return WebService.Validate(serial)
        End Function
    End Class

    Public Class CheckDateRange
        Public Sub New(minimum As TimeSpan, maximum As TimeSpan)
            Me.Minimum = minimum
            Me.Maximum = maximum
        End Sub

        Public ReadOnly Property Minimum As TimeSpan
        Public ReadOnly Property Maximum As TimeSpan
    End Class

    ''' <summary>Reads and saves the host's configuration through the host's own delegates.</summary>
    Public Class DelegateConfigurationReaderWriter
        Private ReadOnly _Reader As Func(Of ILicenseConfiguration)
        Private ReadOnly _Writer As Action(Of ILicenseConfiguration)

        Public Sub New(reader As Func(Of ILicenseConfiguration), writer As Action(Of ILicenseConfiguration))
            _Reader = reader
            _Writer = writer
        End Sub

        Public Function Read() As ILicenseConfiguration
            Return _Reader()
        End Function

        Public Sub Write(configuration As ILicenseConfiguration)
            _Writer(configuration)
        End Sub
    End Class

End Namespace
