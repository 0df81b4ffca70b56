''' <summary>
''' The files to upload, all of one document type.
''' </summary>
Public NotInheritable Class UploadRequest
    Public documentType As String
    Public files As List(Of UploadFile)
End Class
