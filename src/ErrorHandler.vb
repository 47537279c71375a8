''' <summary>One error to show the user, e.g. a validation message for a PSA document.</summary>
Public Class ErrorHandler

    ''' <param name="id">The document the error is about.</param>
    ''' <param name="code">The error code, e.g. "ERRT020".</param>
    ''' <param name="name">What the error is about, e.g. a customer or item name.</param>
    ''' <param name="text">The message.</param>
    ''' <param name="errorType">The kind of error, e.g. "Validation".</param>
    ''' <param name="exception">The exception behind it, if any.</param>
    Public Sub New(id As String, code As String, name As String, text As String, errorType As String, exception As Exception)
        Me.ID = id
        Me.Code = code
        Me.Name = name
        Me.Text = text
        Me.ErrorType = errorType
        Me.Exception = exception
    End Sub

    Public ReadOnly Property ID As String
    Public ReadOnly Property Code As String
    Public ReadOnly Property Name As String
    Public ReadOnly Property Text As String
    Public ReadOnly Property ErrorType As String
    Public ReadOnly Property Exception As Exception
End Class
