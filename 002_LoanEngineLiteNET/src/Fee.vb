Option Strict Off
Option Explicit On
''' <summary>
''' A fee charged with the loan. Charge is paid as PaidWhen says: Period is the interval of a
''' period installment, or the start of a custom one spread over Spread periods. ItemKey is the key
''' it is stored under in the loan's Fees.
''' </summary>
Public Class Fee
	Public Name As String = ""
	Public Charge As Decimal
	Public PaidWhen As Loan.PaidWhenEnum
	Public Period As Integer
	Public Spread As Integer
	Public ItemKey As String = ""
End Class
