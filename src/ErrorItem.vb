''' <summary>
''' One error reported by the service.
''' </summary>
Public NotInheritable Class ErrorItem
    Public message As String
End Class
