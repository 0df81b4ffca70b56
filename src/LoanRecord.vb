''' <summary>
''' Loan record that FetchRecord fills from a 200 JSON reply; dates stay as unparsed strings.
''' </summary>
Public NotInheritable Class LoanRecord
    Public [type] As String
    Public amount As MoneyAmount
    Public registrationDate As String
    Public firstRepaymentDate As String
    Public lastRepaymentDate As String
    Public theoreticalLastRepaymentDate As String
    Public arrears As List(Of ArrearItem)
End Class
