Option Strict Off
Option Explicit On
''' <summary>
''' One payment of the loan's schedule: Amount falls due on DueDate, in Period (0 is the up-front
''' payment).
''' </summary>
Public Class Installment
	Public Period As Integer
	Public Amount As Decimal
	Public DueDate As Date
	Public Name As String = ""
End Class
