Option Strict Off
Option Explicit On
''' <summary>
''' The loan's insurances, each under its ItemKey.
''' </summary>
Public Class Insurances
	Inherits KeyedItems(Of Insurance)
End Class
