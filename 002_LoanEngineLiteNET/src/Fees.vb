Option Strict Off
Option Explicit On
''' <summary>
''' The loan's fees, each under its ItemKey.
''' </summary>
Public Class Fees
	Inherits KeyedItems(Of Fee)
End Class
