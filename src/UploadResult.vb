''' <summary>
''' statusCode is text, because status 0 stores a sentence instead.
''' </summary>
Public NotInheritable Class UploadResult
    Public statusCode As String
    Public message As String
    Public errors As ErrorResponse
End Class
