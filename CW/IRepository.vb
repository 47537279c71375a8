''' <summary>What the validators ask of MYOB: whether a record with the given code exists.</summary>
Public Interface IRepository
    Function ExistsAccount(Code As String) As Boolean
    Function ExistsCustomer(Code As String) As Boolean
    Function ExistsEmployee(Code As String) As Boolean
    Function ExistsItem(Code As String) As Boolean
    Function ExistsJob(Code As String) As Boolean
    Function ExistsSupplier(Code As String) As Boolean
    Function ExistsInvoice(Code As String) As Boolean
End Interface
