''' <summary>
''' The service's statusCode and message; statusCode is text, as in OperationResult.
''' </summary>
Public NotInheritable Class ApiResult
    Public statusCode As String
    Public message As String
    Public errors As ErrorResponse
End Class
