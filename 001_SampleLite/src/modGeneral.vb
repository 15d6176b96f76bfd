Option Strict Off
Option Explicit On
''' <summary>
''' Helpers the Fees and Insurances screens share.
''' </summary>
Module modGeneral

	''' <summary>
	''' A new GUID as text, used as an item's key.
	''' </summary>
	Public Function GetGUID() As String
		GetGUID = System.Guid.NewGuid().ToString("B").ToUpper()
	End Function

	''' <summary>
	''' The Paid When combo's text for a Paid When value.
	''' </summary>
	Public Function GetPaidWhenTranslation(ByVal PaidWhen As LoanEngineLiteNET.Loan.PaidWhenEnum) As String
		Select Case PaidWhen
			Case LoanEngineLiteNET.Loan.PaidWhenEnum.pawFirstInstallment
				GetPaidWhenTranslation = "First Installment"
			Case LoanEngineLiteNET.Loan.PaidWhenEnum.pawSpreadInstallments
				GetPaidWhenTranslation = "Spread in Installments"
			Case LoanEngineLiteNET.Loan.PaidWhenEnum.pawLastInstallment
				GetPaidWhenTranslation = "Last Installment"
			Case LoanEngineLiteNET.Loan.PaidWhenEnum.pawPeriodInstallment
				GetPaidWhenTranslation = "Period Installment"
			Case LoanEngineLiteNET.Loan.PaidWhenEnum.pawCustomInstallment
				GetPaidWhenTranslation = "Custom Installment"
			Case Else
				GetPaidWhenTranslation = ""
		End Select
	End Function

End Module
