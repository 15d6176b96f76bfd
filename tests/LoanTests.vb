''' <summary>
''' The loan engine, driven as frmCalculator's Calculate drives it. Figures were worked out by hand:
''' 10,000 at 12% a year is 1% a month, and over 12 months R = 100 / (1 - 1.01^-12) = 888.4879.
''' </summary>
Public Class LoanTests

	''' <summary>
	''' Every test starts from a loan dated 1 January 2025 whose first installment falls the same
	''' day, with two decimal places and APR rounding of two, so dates and rounded figures line up
	''' across tests.
	''' </summary>
	Private Function NewLoan(ByVal decAmount As Decimal, ByVal dblRate As Double, ByVal intPeriods As Integer) As Loan
		NewLoan = New Loan With {.LoanDate = #1/1/2025#, .FirstInstallmentDate = #1/1/2025#, .Amount = decAmount,
			.InterestRate = dblRate, .Periods = intPeriods, .DecimalPlaces = 2, .APRRounding = 2}
	End Function

	' What frmCalculator's Calculate and LoadProfile ask of the loan, in their order.
	Private Sub Calculate(ByVal objLoan As Loan)
		' Calculate runs once before the schedule is built and again after BuildTotalInstallments,
		' in the form's order, so tests can call this helper a second time after changing a
		' balloon or up-front setting.
		objLoan.InterestCharges = objLoan.CalcTotalInterestCharges
		objLoan.Calculate()
		objLoan.CalculateInstallments()
		objLoan.BuildTotalInstallments()
		objLoan.Calculate()
	End Sub

	Private Function Money(ByVal decValue As Decimal) As Decimal
		' Decimal Math.Round uses banker's rounding by default; figures are compared at the two
		' places the loan prints.
		Money = Math.Round(decValue, 2)
	End Function

	<Fact>
	Public Sub PlainLoan()
		Dim objLoan As Loan = NewLoan(10000, 12, 12)
		Calculate(objLoan)

		' 888.4879 rounds to 888.49, and 12 × 888.4879 = 10661.85, so interest is 661.85.
		Assert.Equal(888.49D, Money(objLoan.NormalInstallment))
		Assert.Equal(661.85D, Money(objLoan.InterestCharges))
		Assert.Equal(10661.85D, Money(objLoan.TotalAmountPayable))
		Assert.Equal(10000D, objLoan.AmountOfCredit)
		Assert.Equal(12, objLoan.Installments.Count)
		' The first installment is due on the first installment date, so index 11, the twelfth,
		' falls on 1 December 2025.
		Assert.Equal(#12/1/2025#, objLoan.Installments(11).DueDate)
		Assert.Equal(888.49D, Money(objLoan.FinalInstallment))
		' With False the output is the bare figure to two places.
		Assert.Equal("888.49", objLoan.FormatCurrencyOutput(CStr(objLoan.NormalInstallment), False))
	End Sub

	<Fact>
	Public Sub BalloonLoanFromTheBalloonAmount()
		Dim objLoan As Loan = NewLoan(10000, 12, 12)
		Calculate(objLoan)
		' Balance after 6: 10615.20 - 888.4879 * 6.152015 = 5149.21, times 1.01.
		objLoan.BalloonAmount = objLoan.CalcBalloonAmount(6)
		Assert.Equal(5200.7D, objLoan.BalloonAmount)

		objLoan.Balloon = True
		objLoan.BalloonPeriod = 6
		Calculate(objLoan)
		' Paid in period 7, the balloon leaves the installment as it was.
		Assert.Equal(888.49D, Money(objLoan.NormalInstallment))
		' The schedule stops at the balloon: six normal installments, then the balloon at index 6,
		' due 1 July 2025.
		Assert.Equal(7, objLoan.Installments.Count)
		Assert.Equal("Balloon", objLoan.Installments(6).Name)
		Assert.Equal(#7/1/2025#, objLoan.Installments(6).DueDate)
		' The final installment is the balloon figure itself, already at two places.
		Assert.Equal(5200.7D, objLoan.FinalInstallment)
		' 6 * 888.4883 + 5200.70 - 10000
		Assert.Equal(531.63D, Money(objLoan.InterestCharges))
	End Sub

	<Fact>
	Public Sub InterestOnlyLoanRepaysWithTheLastInstallment()
		Dim objLoan As Loan = NewLoan(10000, 12, 12)
		objLoan.InterestOnly = True
		Calculate(objLoan)

		' Each month pays 1% of the full 10000, which is 100, and twelve of them make 1200
		' interest.
		Assert.Equal(100D, objLoan.NormalInstallment)
		Assert.Equal(1200D, objLoan.InterestCharges)
		Assert.Equal(100D, objLoan.FirstInstallment)
		' The whole principal comes back with the last month's interest: 10000 + 100.
		Assert.Equal(10100D, objLoan.FinalInstallment)
	End Sub

	<Fact>
	Public Sub UpFrontPaymentWorthTwoInstallments()
		Dim objLoan As Loan = NewLoan(10000, 12, 12)
		Calculate(objLoan)
		' 2 * 10000 / (2 + 11.255077)
		objLoan.UpFrontTotal = objLoan.CalcUpFrontTotal(2)
		Assert.Equal(1508.86D, objLoan.UpFrontTotal)

		' Recalculating reprices the rest: (10000 − 1508.86) / 11.255077 = 754.43, half the
		' up-front total, which takes period 0 under the name "Up Front".
		Calculate(objLoan)
		Assert.Equal(754.43D, Money(objLoan.NormalInstallment))
		Assert.Equal(objLoan.UpFrontTotal, 2 * Money(objLoan.NormalInstallment))
		Assert.Equal("Up Front", objLoan.Installments(0).Name)
		Assert.Equal(0, objLoan.FirstInstallmentPeriod)
		Assert.Equal(1508.86D, objLoan.FirstInstallment)
	End Sub

	<Fact>
	Public Sub UpFrontPaymentOfAnInterestOnlyLoan()
		Dim objLoan As Loan = NewLoan(10000, 12, 12)
		objLoan.InterestOnly = True
		' 2 * 10000 * 0.01 / 1.02 = 196.08, and 1% of the 9803.92 left is 98.04.
		objLoan.UpFrontTotal = objLoan.CalcUpFrontTotal(2)
		Assert.Equal(196.08D, objLoan.UpFrontTotal)
		Calculate(objLoan)
		Assert.Equal(98.04D, Money(objLoan.NormalInstallment))
	End Sub

	<Fact>
	Public Sub EachPaidWhenFallsInItsPeriods()
		' 1,200 at no interest over 12 months: 100 a month before charges.
		Dim objLoan As Loan = NewLoan(1200, 0, 12)
		With objLoan
			.Fees.Add(New Fee With {.Charge = 12, .PaidWhen = Loan.PaidWhenEnum.pawFirstInstallment, .ItemKey = "first"}, "first")
			.Fees.Add(New Fee With {.Charge = 24, .PaidWhen = Loan.PaidWhenEnum.pawSpreadInstallments, .ItemKey = "spread"}, "spread")
			.Fees.Add(New Fee With {.Charge = 36, .PaidWhen = Loan.PaidWhenEnum.pawLastInstallment, .ItemKey = "last"}, "last")
			' No installment falls in period 0 here, so this fee of 1000 never shows in any
			' amount.
			.Fees.Add(New Fee With {.Charge = 1000, .PaidWhen = Loan.PaidWhenEnum.pawPeriodInstallment, .Period = 0, .ItemKey = "never"}, "never")
			.Fees.Add(New Fee With {.Charge = 7, .PaidWhen = Loan.PaidWhenEnum.pawCustomInstallment, .Period = 7, .Spread = 0, .ItemKey = "once"}, "once")
			.Insurances.Add(New Insurance With {.Premium = 5, .PaidWhen = Loan.PaidWhenEnum.pawPeriodInstallment, .Period = 4, .ItemKey = "every4"}, "every4")
			.Insurances.Add(New Insurance With {.Premium = 30, .PaidWhen = Loan.PaidWhenEnum.pawCustomInstallment, .Period = 2, .Spread = 3, .ItemKey = "custom"}, "custom")
		End With
		Calculate(objLoan)

		' Each month starts at 100 and gets 2 of the spread fee. Period 1 adds the first fee
		' (114); periods 2 to 4 add 10 each of the custom premium; periods 4, 8 and 12 add the 5
		' premium (117 in period 4); period 7 adds the one-off 7; period 12 adds the last fee 36
		' (143).
		Dim decExpected() As Decimal = {114, 112, 112, 117, 102, 102, 109, 107, 102, 102, 102, 143}
		Assert.Equal(decExpected, objLoan.BuildTotalInstallments().Select(Function(objX) objX.Amount).ToArray())
		Assert.Equal(114D, objLoan.FirstInstallment)
		Assert.Equal(143D, objLoan.FinalInstallment)
		' With no interest, the charge for credit is the fees and premiums alone: 12 + 24 + 36 + 7
		' + 15 + 30 = 124.
		Assert.Equal(124D, objLoan.TotalChargeForCredit)
		Assert.Equal(1200D + 12 + 24 + 36 + 7 + 15 + 30, objLoan.CalcTotalInstallments(Nothing))
	End Sub

	<Fact>
	Public Sub AmortizationWalkEndsAtZero()
		Dim objLoan As Loan = NewLoan(10000, 12, 12)
		objLoan.UpFrontTotal = 1000
		Calculate(objLoan)

		Dim decBalance As Decimal = objLoan.CalcAmountOfCredit
		Assert.Equal(0, objLoan.FirstInstallmentPeriod)
		Assert.Equal(0D, objLoan.CalcInterestOnBalance(0))
		' Period 0 is the up-front payment and bears no interest; by period 1 the balance is 9000,
		' and 1% of it is 90.
		Assert.Equal(90D, objLoan.CalcInterestOnBalance(1))
		' Subtracting each period's principal due, from period 0 through the last period, should
		' clear the balance to six decimal places.
		For intK As Integer = objLoan.FirstInstallmentPeriod To objLoan.Periods
			decBalance = decBalance - objLoan.CalcPrincipalDue(intK)
		Next
		Assert.Equal(0D, Math.Round(decBalance, 6))
	End Sub

	<Fact>
	Public Sub APR()
		' 1,000 repaid with 1,010 a year later costs 1% a year.
		Dim objLoan As Loan = NewLoan(1000, 12, 1)
		' Moving the single installment a year past the loan date makes the cash flow span exactly
		' one year, so the APR is 10 / 1000.
		objLoan.FirstInstallmentDate = #1/1/2026#
		Calculate(objLoan)
		Assert.Equal(1.0, objLoan.CalcAPR())

		' No installments yet, then installments that only repay the amount.
		Assert.Equal(0.0, NewLoan(1200, 0, 12).CalcAPR())
		Dim objFree As Loan = NewLoan(1200, 0, 12)
		Calculate(objFree)
		Assert.Equal(0.0, objFree.CalcAPR())
	End Sub

	<Fact>
	Public Sub FeesAreFoundByKeyAndPosition()
		Dim colFees As New Fees
		Dim objA As New Fee With {.Name = "A", .ItemKey = "a"}
		Dim objB As New Fee With {.Name = "B", .ItemKey = "b"}
		Dim objNewB As New Fee With {.Name = "B2", .ItemKey = "b"}
		colFees.Add(objA, "a")
		colFees.Add(objB, "b")
		Assert.Same(objB, colFees.Item("b"))
		Assert.Same(objA, colFees.Item(0))

		' Amend swaps the item held under "b" in place, so it keeps position 1.
		colFees.Amend(objNewB, "b")
		Assert.Same(objNewB, colFees.Item(1))
		' Removing "a" shifts the amended item down to position 0.
		colFees.Remove("a")
		Assert.Same(objNewB, colFees.Item(0))
		colFees.Remove(0)
		Assert.Empty(colFees)
		Assert.ThrowsAny(Of ArgumentException)(Function() colFees.Item("a"))
	End Sub

	<Fact>
	Public Sub RefreshFindsAnInsuranceByItsNewKey()
		Dim colInsurances As New Insurances
		Dim objX As New Insurance With {.Name = "Cover"}
		colInsurances.Add(objX, "")
		' Changing ItemKey after Add leaves the lookup under the old empty key, so the new key is
		' not found yet.
		objX.ItemKey = "{guid}"
		Assert.ThrowsAny(Of ArgumentException)(Function() colInsurances.Item("{guid}"))

		' Refresh rebuilds the key lookup from each item's current ItemKey.
		colInsurances.Refresh()
		Assert.Same(objX, colInsurances.Item("{guid}"))
	End Sub

	<Fact>
	Public Sub ResetKeepsOnlyTheSettings()
		Dim objLoan As Loan = NewLoan(10000, 12, 12)
		objLoan.Fees.Add(New Fee With {.Charge = 10}, "x")
		Calculate(objLoan)
		objLoan.Reset()

		Assert.Equal(0D, objLoan.Amount)
		Assert.Equal(0, objLoan.Periods)
		Assert.Equal(0D, objLoan.TotalAmountPayable)
		Assert.Empty(objLoan.Installments)
		Assert.Empty(objLoan.Fees)
		Assert.Equal(2, objLoan.DecimalPlaces)
		Assert.Equal(2, objLoan.APRRounding)
	End Sub

	<Fact>
	Public Sub CurrencyOutputHasNoGrouping()
		Dim objLoan As Loan = NewLoan(0, 0, 0)
		' The figure is rounded to two places and printed with no group separators.
		Assert.Equal("1234567.90", objLoan.FormatCurrencyOutput("1234567.895", False))
		' With True, text may come before the figure, so only its ending is checked.
		Assert.EndsWith("5.00", objLoan.FormatCurrencyOutput("5", True))
	End Sub

End Class
