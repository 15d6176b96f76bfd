Option Strict Off
Option Explicit On
Imports System.Globalization
''' <summary>
''' A loan's terms, its fees and insurances, and its installment schedule. The caller sets the held
''' values, sets InterestCharges from CalcTotalInterestCharges, then Calculate works out the totals
''' and CalculateInstallments the schedule. InterestRate is a percentage a year, charged by the
''' rule of thumb: the annual rate over twelve months. Installments are not rounded; DecimalPlaces
''' rounds what is shown, the up-front payment and the balloon.
''' </summary>
Public Class Loan

	''' <summary>
	''' In the order of the screens' Paid When combo, whose index is stored as the value.
	''' </summary>
	Public Enum PaidWhenEnum
		pawFirstInstallment = 0
		pawSpreadInstallments = 1
		pawLastInstallment = 2
		pawPeriodInstallment = 3
		pawCustomInstallment = 4
	End Enum
	Public Enum InterestMethodEnum
		eRuleOfThumb
	End Enum
	Public Enum PeriodEnum
		eMonthly
	End Enum
	Public Enum InstallmentRoundingMethodEnum
		eNone
	End Enum

	Public Name As String = ""
	Public LoanDate As Date
	Public FirstInstallmentDate As Date
	Public Amount As Decimal
	Public Deposit As Decimal
	Public UpFrontTotal As Decimal
	Public Balloon As Boolean
	Public BalloonPeriod As Integer
	Public BalloonAmount As Decimal
	Public InterestOnly As Boolean
	Public InterestRate As Double
	Public InterestMethod As InterestMethodEnum
	Public Periods As Integer
	Public Collection As PeriodEnum
	Public DecimalPlaces As Integer
	Public APRRounding As Integer
	Public InstallmentRounding As InstallmentRoundingMethodEnum

	' Results: Calculate sets them all but InterestCharges, which the caller sets.
	Public InterestCharges As Decimal
	Public BalancePayable As Decimal
	Public TotalChargeForCredit As Decimal
	Public AmountOfCredit As Decimal
	Public TotalAmountPayable As Decimal
	Public FirstInstallment As Decimal
	Public FinalInstallment As Decimal
	Public NormalInstallment As Decimal

	Public Fees As New Fees
	Public Insurances As New Insurances
	''' <summary>
	''' The schedule: CalculateInstallments rebuilds it, and the custom installments screen edits it.
	''' </summary>
	Public Installments As New Installments

	Public Function CalcAmountOfCredit() As Decimal
		CalcAmountOfCredit = Amount - Deposit
	End Function

	' The rate for one month.
	Private Function PeriodRate() As Decimal
		PeriodRate = CDec(InterestRate) / 1200
	End Function

	' A balloon loan's regular installments end at its balloon period.
	Private Function InstallmentPeriods() As Integer
		If Balloon Then
			InstallmentPeriods = BalloonPeriod
		Else
			InstallmentPeriods = Periods
		End If
	End Function

	' What one a period over intPeriods periods is worth at the start.
	Private Function AnnuityFactor(ByVal intPeriods As Integer) As Double
		If PeriodRate() = 0 Then
			AnnuityFactor = intPeriods
		Else
			AnnuityFactor = (1 - (1 + PeriodRate()) ^ -intPeriods) / PeriodRate()
		End If
	End Function

	' What the balloon, paid the period after the last installment, is worth at the start.
	Private Function BalloonValue() As Decimal
		If Balloon Then
			BalloonValue = CDec(BalloonAmount * (1 + PeriodRate()) ^ -(InstallmentPeriods() + 1))
		Else
			BalloonValue = 0
		End If
	End Function

	Private Function RoundMoney(ByVal decValue As Decimal) As Decimal
		RoundMoney = Math.Round(decValue, DecimalPlaces, MidpointRounding.AwayFromZero)
	End Function

	' The regular installment that repays what is left after the up-front payment.
	Private Function RegularInstallment() As Decimal
		Dim decBalance As Decimal = CalcAmountOfCredit() - UpFrontTotal

		If InstallmentPeriods() < 1 Then
			RegularInstallment = 0
		ElseIf InterestOnly Then
			RegularInstallment = decBalance * PeriodRate()
		Else
			RegularInstallment = CDec((decBalance - BalloonValue()) / AnnuityFactor(InstallmentPeriods()))
		End If
	End Function

	''' <summary>
	''' All that is paid after the up-front payment, less what it repays.
	''' </summary>
	Public Function CalcTotalInterestCharges() As Decimal
		Dim decBalance As Decimal = CalcAmountOfCredit() - UpFrontTotal
		Dim decTotal As Decimal = InstallmentPeriods() * RegularInstallment()

		If Balloon Then
			decTotal = decTotal + BalloonAmount
		ElseIf InterestOnly Then
			decTotal = decTotal + decBalance
		End If
		CalcTotalInterestCharges = decTotal - decBalance
	End Function

	''' <summary>
	''' Rebuilds the schedule: the up-front payment in period 0, the regular installments monthly from
	''' FirstInstallmentDate, and the balloon in the period after them. An interest-only loan without
	''' a balloon repays the balance with its last installment.
	''' </summary>
	Public Sub CalculateInstallments()
		Dim intPeriods As Integer = InstallmentPeriods()
		Dim decInstallment As Decimal = RegularInstallment()
		Dim intK As Integer

		Installments.Clear()
		If UpFrontTotal > 0 Then AddInstallment(0, UpFrontTotal, LoanDate, "Up Front")
		For intK = 1 To intPeriods
			If InterestOnly And Not Balloon And intK = intPeriods Then
				AddInstallment(intK, decInstallment + CalcAmountOfCredit() - UpFrontTotal, FirstInstallmentDate.AddMonths(intK - 1), "Installment")
			Else
				AddInstallment(intK, decInstallment, FirstInstallmentDate.AddMonths(intK - 1), "Installment")
			End If
		Next
		If Balloon Then AddInstallment(intPeriods + 1, BalloonAmount, FirstInstallmentDate.AddMonths(intPeriods), "Balloon")
	End Sub

	Private Sub AddInstallment(ByVal intPeriod As Integer, ByVal decAmount As Decimal, ByVal dteDue As Date, ByVal strName As String)
		Installments.Add(New Installment With {.Period = intPeriod, .Amount = decAmount, .DueDate = dteDue, .Name = strName})
	End Sub

	' The balance after period intPeriod: the amount of credit, with each period's interest added and
	' its installments taken off. Period 0 charges no interest.
	Private Function BalanceAfter(ByVal intPeriod As Integer) As Decimal
		Dim decBalance As Decimal = CalcAmountOfCredit()
		Dim intK As Integer

		For intK = 0 To intPeriod
			If intK > 0 Then decBalance = decBalance + decBalance * PeriodRate()
			decBalance = decBalance - CalcPeriodInstallment(intK)
		Next
		BalanceAfter = decBalance
	End Function

	Public Function CalcInterestOnBalance(ByVal intPeriod As Integer) As Decimal
		If intPeriod < 1 Then
			CalcInterestOnBalance = 0
		Else
			CalcInterestOnBalance = BalanceAfter(intPeriod - 1) * PeriodRate()
		End If
	End Function

	Public Function CalcPeriodInstallment(ByVal intPeriod As Integer) As Decimal
		CalcPeriodInstallment = Installments.Where(Function(objX) objX.Period = intPeriod).Sum(Function(objX) objX.Amount)
	End Function

	Public Function CalcPrincipalDue(ByVal intPeriod As Integer) As Decimal
		CalcPrincipalDue = CalcPeriodInstallment(intPeriod) - CalcInterestOnBalance(intPeriod)
	End Function

	''' <summary>
	''' The balloon that, paid in the period after intPeriod, clears the loan.
	''' </summary>
	Public Function CalcBalloonAmount(ByVal intPeriod As Integer) As Decimal
		CalcBalloonAmount = RoundMoney(BalanceAfter(intPeriod) * (1 + PeriodRate()))
	End Function

	Public Function FirstInstallmentPeriod() As Integer
		If Installments.Count = 0 Then
			FirstInstallmentPeriod = 1
		Else
			FirstInstallmentPeriod = Installments.Min(Function(objX) objX.Period)
		End If
	End Function

	''' <summary>
	''' The up-front payment worth intInstallments of the installments that follow it, so that after
	''' recalculation it is intInstallments times the new regular installment.
	''' </summary>
	Public Function CalcUpFrontTotal(ByVal intInstallments As Integer) As Decimal
		Dim decCredit As Decimal = CalcAmountOfCredit()

		If intInstallments < 1 Then
			CalcUpFrontTotal = 0
		ElseIf InterestOnly Then
			CalcUpFrontTotal = RoundMoney(intInstallments * decCredit * PeriodRate() / (1 + intInstallments * PeriodRate()))
		Else
			CalcUpFrontTotal = RoundMoney(intInstallments * (decCredit - BalloonValue()) / CDec(intInstallments + AnnuityFactor(InstallmentPeriods())))
		End If
	End Function

	''' <summary>
	''' The part of every fee and insurance that falls in period intPeriod of the schedule.
	''' </summary>
	Public Function CalcTotalPeriodCharges(ByVal intPeriod As Integer) As Decimal
		Dim colPeriods As List(Of Integer) = Installments.Select(Function(objX) objX.Period).Distinct().OrderBy(Function(intX) intX).ToList()
		Dim objFee As Fee
		Dim objInsurance As Insurance
		Dim decTotal As Decimal

		For Each objFee In Fees
			decTotal = decTotal + PeriodCharge(objFee.Charge, objFee.PaidWhen, objFee.Period, objFee.Spread, intPeriod, colPeriods)
		Next
		For Each objInsurance In Insurances
			decTotal = decTotal + PeriodCharge(objInsurance.Premium, objInsurance.PaidWhen, objInsurance.Period, objInsurance.Spread, intPeriod, colPeriods)
		Next
		CalcTotalPeriodCharges = decTotal
	End Function

	Private Function PeriodCharge(ByVal decCharge As Decimal, ByVal enmPaidWhen As PaidWhenEnum, ByVal intStart As Integer, ByVal intSpread As Integer, ByVal intPeriod As Integer, ByVal colPeriods As List(Of Integer)) As Decimal
		PeriodCharge = 0
		Select Case enmPaidWhen
			Case PaidWhenEnum.pawFirstInstallment
				If colPeriods.Count > 0 AndAlso intPeriod = colPeriods(0) Then PeriodCharge = decCharge
			Case PaidWhenEnum.pawSpreadInstallments
				If colPeriods.Contains(intPeriod) Then PeriodCharge = decCharge / colPeriods.Count
			Case PaidWhenEnum.pawLastInstallment
				If colPeriods.Count > 0 AndAlso intPeriod = colPeriods(colPeriods.Count - 1) Then PeriodCharge = decCharge
			Case PaidWhenEnum.pawPeriodInstallment
				If intStart >= 1 And intPeriod >= 1 AndAlso intPeriod Mod intStart = 0 And colPeriods.Contains(intPeriod) Then PeriodCharge = decCharge
			Case PaidWhenEnum.pawCustomInstallment
				If intSpread < 1 Then intSpread = 1
				If intPeriod >= intStart And intPeriod < intStart + intSpread Then PeriodCharge = decCharge / intSpread
		End Select
	End Function

	' The Lite loan holds no transactions, so no period has any, nor interest on them.
	Public Function CalcTotalPeriodTransactions(ByVal intPeriod As Integer) As Decimal
		CalcTotalPeriodTransactions = 0
	End Function

	Public Function CalcPeriodTransactionsInterest(ByVal intPeriod As Integer) As Decimal
		CalcPeriodTransactionsInterest = 0
	End Function

	''' <summary>
	''' The schedule in period order, each installment with its period's charges added once.
	''' </summary>
	Public Function BuildTotalInstallments() As Installments
		Dim colTotal As New Installments
		Dim objX As Installment
		Dim decAmount As Decimal

		For Each objX In Installments.OrderBy(Function(objI) objI.Period)
			decAmount = objX.Amount
			If colTotal.Count = 0 OrElse colTotal(colTotal.Count - 1).Period <> objX.Period Then
				decAmount = decAmount + CalcTotalPeriodCharges(objX.Period)
			End If
			colTotal.Add(New Installment With {.Period = objX.Period, .Amount = decAmount, .DueDate = objX.DueDate, .Name = objX.Name})
		Next
		BuildTotalInstallments = colTotal
	End Function

	''' <summary>
	''' The sum of objInstallments, or of BuildTotalInstallments when it is Nothing.
	''' </summary>
	Public Function CalcTotalInstallments(ByVal objInstallments As Installments) As Decimal
		If objInstallments Is Nothing Then objInstallments = BuildTotalInstallments()
		CalcTotalInstallments = objInstallments.Sum(Function(objX) objX.Amount)
	End Function

	Public Sub Calculate()
		Dim colTotal As Installments = BuildTotalInstallments()

		AmountOfCredit = CalcAmountOfCredit()
		' The interest, and each fee and insurance as often as the schedule charges it.
		TotalChargeForCredit = InterestCharges + CalcTotalInstallments(colTotal) - CalcTotalInstallments(Installments)
		BalancePayable = AmountOfCredit + TotalChargeForCredit
		TotalAmountPayable = BalancePayable + Deposit
		NormalInstallment = RegularInstallment()
		If colTotal.Count = 0 Then
			FirstInstallment = 0
			FinalInstallment = 0
		Else
			FirstInstallment = colTotal(0).Amount
			FinalInstallment = colTotal(colTotal.Count - 1).Amount
		End If
	End Sub

	''' <summary>
	''' The annual rate, as a percentage, at which the total installments, each discounted over the
	''' years from LoanDate to its due date, are worth the amount of credit.
	''' </summary>
	Public Function CalcAPR() As Double
		Dim decCredit As Decimal = CalcAmountOfCredit()
		Dim colTotal As Installments = BuildTotalInstallments()
		Dim dblLow As Double = 0
		Dim dblHigh As Double = 1
		Dim dblRate As Double
		Dim intI As Integer

		If decCredit <= 0 Or colTotal.Count = 0 Then Return 0
		If CalcTotalInstallments(colTotal) <= decCredit Then Return 0

		' The discounted total falls as the rate rises: find a rate past the answer, then halve the gap.
		' Installments that all fall due on the loan date have no such rate.
		Do While DiscountedTotal(colTotal, dblHigh) > decCredit
			If dblHigh > 1000000 Then Return 0
			dblHigh = dblHigh * 2
		Loop
		For intI = 1 To 100
			dblRate = (dblLow + dblHigh) / 2
			If DiscountedTotal(colTotal, dblRate) > decCredit Then dblLow = dblRate Else dblHigh = dblRate
		Next
		CalcAPR = Math.Round(dblLow * 100, APRRounding, MidpointRounding.AwayFromZero)
	End Function

	Private Function DiscountedTotal(ByVal colTotal As Installments, ByVal dblRate As Double) As Double
		Dim objX As Installment

		DiscountedTotal = 0
		For Each objX In colTotal
			DiscountedTotal = DiscountedTotal + objX.Amount * (1 + dblRate) ^ -((objX.DueDate - LoanDate).TotalDays / 365)
		Next
	End Function

	''' <summary>
	''' The number, as CStr wrote it, with DecimalPlaces decimals, a '.' and no grouping, so that Val
	''' reads it back; blnSymbol puts the currency symbol in front.
	''' </summary>
	Public Function FormatCurrencyOutput(ByVal strValue As String, ByVal blnSymbol As Boolean) As String
		FormatCurrencyOutput = CDec(strValue).ToString("F" & DecimalPlaces, CultureInfo.InvariantCulture)
		If blnSymbol Then FormatCurrencyOutput = CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol & FormatCurrencyOutput
	End Function

	''' <summary>
	''' Clears the loan's terms, results, schedule, fees and insurances. The settings stay:
	''' DecimalPlaces, APRRounding, InstallmentRounding, InterestMethod and Collection.
	''' </summary>
	Public Sub Reset()
		Name = ""
		LoanDate = Nothing
		FirstInstallmentDate = Nothing
		Amount = 0
		Deposit = 0
		UpFrontTotal = 0
		Balloon = False
		BalloonPeriod = 0
		BalloonAmount = 0
		InterestOnly = False
		InterestRate = 0
		Periods = 0
		InterestCharges = 0
		BalancePayable = 0
		TotalChargeForCredit = 0
		AmountOfCredit = 0
		TotalAmountPayable = 0
		FirstInstallment = 0
		FinalInstallment = 0
		NormalInstallment = 0
		Installments.Clear()
		Fees = New Fees
		Insurances = New Insurances
	End Sub

End Class
