Option Strict Off
Option Explicit On
''' <summary>
''' An insurance taken with the loan. Premium is paid as PaidWhen says, with Period and Spread as
''' for a Fee. ItemKey is the key it is stored under in the loan's Insurances.
''' </summary>
Public Class Insurance
	Public Name As String = ""
	Public Premium As Decimal
	Public PaidWhen As Loan.PaidWhenEnum
	Public Period As Integer
	Public Spread As Integer
	Public ItemKey As String = ""
End Class
