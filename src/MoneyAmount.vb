''' <summary>
''' An amount of money in the given currency.
''' </summary>
Public NotInheritable Class MoneyAmount
    Public value As Decimal
    Public currency As String
End Class
