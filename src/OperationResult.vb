''' <summary>
''' Result of FetchRecord and SubmitRecord: status text, loan record, parsed errors and message.
''' </summary>
Public NotInheritable Class OperationResult
    Public _statusCode As String
    Public _data As LoanRecord
    Public _errorDetails As ErrorResponse
    Public _message As String

End Class
