''' <summary>
''' The service address, service code and partner key that every call sends.
''' </summary>
Friend NotInheritable Class ApiSettings
    Public BaseUrl As String
    Public PartnerKey As String
    Public SrvCode As String
End Class
