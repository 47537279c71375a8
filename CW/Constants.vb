''' <summary>Shared values of the integration.</summary>
Public Class Constants

    ''' <summary>
    ''' Key and IV for the encrypted values of the config file: a 32-byte AES key and a 16-byte IV,
    ''' both Base64, separated by a comma ("key,iv").
    ''' </summary>
    Public Const KeyAndIvForConfig As String = "qJKCWzqPawbpzasaViXhxZEjawscbxOwBDP0vyNiyKs=,GuJ7RKOWkmEYELMDBDrXEw=="

    ''' <summary>Key and IV for the licence data, in the same "key,iv" form.</summary>
    Public Const KeyAndIvForLicensing As String = "gcqdtG6sgW3wRm+urLJIbXOKYj9Frb+Wyf3jKX/Ak2s=,sGn1QoQimxC49yxrxvZ3Rw=="

    Public Class VelriRenWebRequestParameter
        ''' <summary>The id of the batch being created, set before each GetCreateBatch.</summary>
        Public Shared GLBatchID As String = ""
    End Class

    ''' <summary>The one-letter codes of how sales go to MYOB (Q quote, O order, I invoice).</summary>
    Public Class SaleStatus
        Public Const OrderValue As String = "O"
    End Class

    ''' <summary>The one-letter codes of how purchases go to MYOB (Q quote, O order, B bill).</summary>
    Public Class PurchaseStatus
        Public Const OrderValue As String = "O"
    End Class

    ''' <summary>The one-letter delivery status codes (P to be printed, E emailed, B both, A already sent).</summary>
    Public Class DeliveryStatus
        Public Const TobeprintedValue As String = "P"
    End Class
End Class
