Option Strict Off
Option Explicit On
''' <summary>
''' Random numbers for the licence key table, which picks a key slot through MakeRandomNumber.
''' </summary>
Public Module ActiveXLicensing

	Private mobjRandom As New Random

	''' <summary>
	''' A whole number from intLower to intUpper inclusive; the upper bound comes first.
	''' </summary>
	Public Function MakeRandomNumber(ByVal intUpper As Integer, ByVal intLower As Integer) As Integer
		MakeRandomNumber = mobjRandom.Next(intLower, intUpper + 1)
	End Function

End Module
