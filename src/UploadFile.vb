''' <summary>
''' One file to upload: its name and its bytes.
''' </summary>
Public NotInheritable Class UploadFile
    Public fileName As String
    Public buffer As Byte()
End Class
