''' <summary>
''' Stand-in for the string table that these sources hide. It decodes nothing: Decode gives each
''' key back as its text, so -1209170945 gives "-1209170945".
''' </summary>
Friend NotInheritable Class StringDecoder
    Public Shared Function Decode(ByVal key As Integer) As String
        Return key.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
