' Stands in for the maker's framework's ILicenseConfiguration: what a licence validator keeps in
' the host's configuration (read and saved through a DelegateConfigurationReaderWriter).
Namespace LicenseValidator

    Public Interface ILicenseConfiguration
        ''' <summary>The stored licence state, as saved in the host's configuration.</summary>
        Property LicenseValue As String
    End Interface

End Namespace
