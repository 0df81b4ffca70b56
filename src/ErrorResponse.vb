''' <summary>
''' The error items of a 400 or 500 response.
''' </summary>
Public NotInheritable Class ErrorResponse
    Public errors As List(Of ErrorItem)
End Class
