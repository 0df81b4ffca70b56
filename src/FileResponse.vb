''' <summary>
''' A downloaded document with the file name the service gave it.
''' </summary>
Public NotInheritable Class FileResponse
    Public statuscode As String
    Public message As String
    Public filename As String
    Public documentContent As Byte()
    Public errors As ErrorResponse
End Class
