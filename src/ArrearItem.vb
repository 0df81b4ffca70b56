''' <summary>
''' An overdue amount; the due date stays the string the service returns.
''' </summary>
Public NotInheritable Class ArrearItem
    Public amount As MoneyAmount
    Public dueDate As String
End Class
