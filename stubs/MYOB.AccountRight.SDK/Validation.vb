' Stands in for MYOB's AccountRight SDK: its Validation namespace, which the export imports without naming anything in it.
Namespace Validation

    ''' <summary>Whether the API treats validation warnings as errors.</summary>
    Public Enum ErrorLevel
        IgnoreWarnings
        WarningsAsErrors
    End Enum

End Namespace
