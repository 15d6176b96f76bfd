Option Strict Off
Option Explicit On
''' <summary>
''' A loan's installment schedule, or the totals BuildTotalInstallments makes from it.
''' </summary>
Public Class Installments
	Inherits List(Of Installment)
End Class
