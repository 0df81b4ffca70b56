''' <summary>
''' Request body for SubmitRecord; a signing URL that is Nothing is left out of the JSON.
''' </summary>
Public NotInheritable Class AgreementLink
    Public agreementSigningUrl As String
End Class
