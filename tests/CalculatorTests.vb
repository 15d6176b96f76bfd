' Drives frmCalculator and its dialogs through their controls on the test thread, and checks the
' boxes, the grid and TheLoan against figures worked by hand for a 10,000 loan at 12% over 12
' months. xUnit builds a new CalculatorTests for each test, so the constructor gives each test a
' fresh calculator, and Dispose closes every form that test opened. WaitFor pumps messages until a
' screen has reacted. WhenShown arms a timer before a button opens a modal dialog, since the click
' does not return until the dialog hides. Parallel runs are off because all the tests share
' Application.OpenForms, which Dispose empties.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The main window's jobs, driven as a user would: the boxes are set, the buttons clicked and the
''' boxes and grid read back. Needs a display with a window manager, or no form is ever activated.
''' </summary>
Public Class CalculatorTests
	Implements IDisposable

	Private mfrmCalc As frmCalculator

	Public Sub New()
		mfrmCalc = New frmCalculator
		' A fixed loan date keeps the due dates and the APR's day counts in the assertions the
		' same on every run.
		mfrmCalc.dteLoanDate.Value = #1/1/2025#
		mfrmCalc.Show()
		' The first Activated draws the empty loan.
		WaitFor(Function() mfrmCalc.txtAmount.Text <> "")
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' ToList copies the forms first, because disposing a form takes it out of OpenForms while
		' the loop is still walking it. Dialogs that were only hidden are still open, so they are
		' disposed here too.
		For Each frmX As Form In Application.OpenForms.Cast(Of Form).ToList()
			frmX.Dispose()
		Next
	End Sub

	Private Shared Sub WaitFor(ByVal fnDone As Func(Of Boolean))
		Dim dteEnd As Date = Now.AddSeconds(10)
		' DoEvents lets Activated events, timers and list redraws run on this thread. The loop
		' gives up after 10 seconds, and the assertion then fails the test instead of hanging it.
		Do Until fnDone() Or Now > dteEnd
			Application.DoEvents()
			Threading.Thread.Sleep(20)
		Loop
		Assert.True(fnDone())
	End Sub

	' Drives a modal screen from a timer once it shows, while the button that opened it waits.
	Private Shared Sub WhenShown(Of T As Form)(ByVal actDrive As Action(Of T))
		' A Forms timer ticks on this thread, so its Tick runs inside the modal dialog's own
		' message loop while PerformClick waits.
		Dim tmrX As New Timer With {.Interval = 200}
		AddHandler tmrX.Tick, Sub()
								  Dim frmX As T = Application.OpenForms.OfType(Of T).FirstOrDefault()
								  ' Ticks that come before the dialog exists or is visible do
								  ' nothing, and the timer keeps trying.
								  If frmX Is Nothing OrElse Not frmX.Visible Then Exit Sub
								  ' The timer is stopped before driving, so actDrive runs once
								  ' even if it pumps messages itself.
								  tmrX.Stop()
								  Try
									  actDrive(frmX)
								  Finally
									  ' Hiding a modal form ends its ShowDialog. The Finally does
									  ' this even when actDrive throws, so a failed assertion
									  ' cannot leave the click waiting forever.
									  frmX.Hide()
								  End Try
							  End Sub
		tmrX.Start()
	End Sub

	Private Sub Calculate(ByVal strAmount As String, ByVal strInterest As String, ByVal intPeriods As Integer)
		mfrmCalc.txtAmount.Text = strAmount
		mfrmCalc.txtInterest.Text = strInterest
		mfrmCalc.txtPeriods.Value = intPeriods
		mfrmCalc.cmdCalc.PerformClick()
	End Sub

	''' <summary>
	''' In the grid, column 0 holds the period, 1 the amount, 2 the due date and 3 the name.
	''' </summary>
	Private Function Column(ByVal intColumn As Integer) As String()
		Column = mfrmCalc.lsvInstallments.Items.Cast(Of ListViewItem).Select(Function(itmX) itmX.SubItems(intColumn).Text).ToArray()
	End Function

	<Fact>
	Public Sub CalculateFillsTheGridAndTotals()
		' The monthly rate is 0.01, so (1 − 1.01^−12) / 0.01 = 11.2551 and 10000 / 11.2551 =
		' 888.4879 an installment. Twelve of them make 10661.85, of which 661.85 is interest.
		Calculate("10000", "12", 12)

		Assert.Equal(12, mfrmCalc.lsvInstallments.Items.Count)
		Assert.Equal("888.49", Column(1)(11))
		Assert.Equal("12/01/2025", Column(2)(11))
		Assert.Equal("661.85", mfrmCalc.txtCharges.Text)
		Assert.Equal("10000.00", mfrmCalc.txtAmountOfCredit.Text)
		Assert.Equal("661.85", mfrmCalc.txtTotalChargeForCredit.Text)
		Assert.Equal("10661.85", mfrmCalc.txtBalance.Text)
		Assert.Equal("10661.85", mfrmCalc.txtTotalAmountPayable.Text)
		Assert.Equal("10661.85", mfrmCalc.txtProfileTotal.Text)
		Assert.Equal("888.49", mfrmCalc.txtFirstInstallment.Text)
		Assert.Equal("888.49", mfrmCalc.txtNormalInstallment.Text)
		Assert.Equal("888.49", mfrmCalc.txtFinalInstallment.Text)
	End Sub

	<Fact>
	Public Sub BalloonLoanWithTheBalloonButtonsAmount()
		Calculate("10000", "12", 12)
		mfrmCalc.txtBalloonPeriod.Value = 6
		' After six installments the balance is 10000 × 1.01^6 − 888.4879 × 6.152 = 5149.21, and
		' adding a month's interest to it makes 5200.70.
		mfrmCalc.cmdCalcBalloon.PerformClick()
		Assert.Equal("5200.70", mfrmCalc.txtBalloonPayment.Text)

		mfrmCalc.chkBalloonPayment.Checked = True
		mfrmCalc.cmdCalc.PerformClick()
		' The six installments stay at 888.49, because the balloon clears exactly what they leave;
		' the balloon follows in period 7. Interest is 6 × 888.4879 + 5200.70 − 10000 = 531.63.
		Assert.Equal(7, mfrmCalc.lsvInstallments.Items.Count)
		Assert.Equal("Balloon", Column(3)(6))
		Assert.Equal("888.49", mfrmCalc.txtNormalInstallment.Text)
		Assert.Equal("5200.70", mfrmCalc.txtFinalInstallment.Text)
		Assert.Equal("531.63", mfrmCalc.txtCharges.Text)
	End Sub

	<Fact>
	Public Sub InterestOnlyLoan()
		mfrmCalc.chkInterestOnly.Checked = True
		Calculate("10000", "12", 12)

		' Each installment is 10000 × 0.01 = 100. The last one also repays the 10000, and 12 × 100
		' is the interest.
		Assert.Equal("100.00", mfrmCalc.txtFirstInstallment.Text)
		Assert.Equal("10100.00", mfrmCalc.txtFinalInstallment.Text)
		Assert.Equal("1200.00", mfrmCalc.txtCharges.Text)
	End Sub

	<Fact>
	Public Sub NoAmountOrNoPeriodsLeavesAllUnchanged()
		Calculate("10000", "12", 12)
		' Each later call lacks either an amount or any periods, so the grid, the charges and the
		' loan's Amount must still show the first calculation.
		Calculate("", "12", 24)
		Calculate("5000", "12", 0)

		Assert.Equal(12, mfrmCalc.lsvInstallments.Items.Count)
		Assert.Equal("661.85", mfrmCalc.txtCharges.Text)
		Assert.Equal(10000D, mfrmCalc.TheLoan.Amount)
	End Sub

	<Fact>
	Public Sub APROfTheLoan()
		' 507.51 now and 507.51 31 days later repay 1,000: (492.49 / 507.51) ^ (-365 / 31) - 1.
		Calculate("1000", "12", 2)

		Assert.Equal(42.45, mfrmCalc.TheLoan.CalcAPR())
		Assert.Equal("42.5", mfrmCalc.txtAPR.Text)
	End Sub

	<Fact>
	Public Sub UpFrontPaymentRecalculates()
		Calculate("10000", "12", 12)
		' What cmdCalcUpFront does with a reply of 2 to its question.
		mfrmCalc.txtUpFrontTotal.Text = mfrmCalc.TheLoan.CalcUpFrontTotal(2)
		mfrmCalc.cmdCalc.PerformClick()

		' The up-front payment is 2 × 10000 / (2 + 11.2551) = 1508.86, in period 0 ahead of the 12
		' rows. The new installment is 8491.14 / 11.2551 = 754.43, which makes the up-front
		' payment worth two installments.
		Assert.Equal(13, mfrmCalc.lsvInstallments.Items.Count)
		Assert.Equal("Up Front", Column(3)(0))
		Assert.Equal("1508.86", Column(1)(0))
		Assert.Equal("754.43", mfrmCalc.txtNormalInstallment.Text)
	End Sub

	<Fact>
	Public Sub RefreshRedrawsFromTheLoan()
		Calculate("10000", "12", 12)
		' The grid, the box and the name are changed behind the form's back, so only a redraw from
		' TheLoan can bring back 888.49 and show "Car".
		mfrmCalc.lsvInstallments.Items.Clear()
		mfrmCalc.txtNormalInstallment.Text = ""
		mfrmCalc.TheLoan.Name = "Car"

		mfrmCalc.cmdRefresh.PerformClick()
		Assert.Equal(12, mfrmCalc.lsvInstallments.Items.Count)
		Assert.Equal("888.49", mfrmCalc.txtNormalInstallment.Text)
		Assert.Equal("Car", mfrmCalc.txtLoanName.Text)
	End Sub

	<Fact>
	Public Sub ClearEmptiesTheBoxesAndResetsTheLoan()
		Calculate("10000", "12", 12)
		mfrmCalc.cmdClear.PerformClick()

		Assert.Equal("", mfrmCalc.txtAmount.Text)
		Assert.Equal("", mfrmCalc.txtCharges.Text)
		Assert.Equal("", mfrmCalc.txtFinalInstallment.Text)
		Assert.Equal(0, mfrmCalc.lsvInstallments.Items.Count)
		Assert.Equal(0D, mfrmCalc.TheLoan.Amount)
		Assert.Empty(mfrmCalc.TheLoan.Installments)
	End Sub

	<Fact>
	Public Sub CancelClosesTheWindow()
		mfrmCalc.cmdCancel.PerformClick()
		Assert.True(mfrmCalc.IsDisposed)
	End Sub

	<Fact>
	Public Sub FeesAreAddedEditedAndCancelledThenCalculated()
		Calculate("10000", "12", 12)
		' The timer is armed before cmdFees is clicked, since that click does not return until the
		' dialog hides.
		WhenShown(Of frmFees)(Sub(frmX)
								  frmX.cmdAdd.PerformClick()
								  frmX.cboItem.Text = "Arrangement"
								  frmX.txtFee.Value = 100
								  ' cmdTick(1) keeps the fields and cmdTick(2) drops them, so of
								  ' the three entries only Arrangement, edited to 120, reaches the
								  ' loan.
								  frmX.cmdTick(1).PerformClick()
								  frmX.lsvItems.Items(0).Selected = True
								  frmX.lsvItems.FocusedItem = frmX.lsvItems.Items(0)
								  frmX.cmdEdit.PerformClick()
								  frmX.txtFee.Value = 120
								  frmX.cmdTick(1).PerformClick()
								  frmX.cmdAdd.PerformClick()
								  frmX.cboItem.Text = "Not saved"
								  frmX.txtFee.Value = 999
								  frmX.cmdTick(2).PerformClick()
								  frmX.cmdClose.PerformClick()
							  End Sub)
		mfrmCalc.cmdFees.PerformClick()

		Assert.Equal({"Arrangement"}, mfrmCalc.TheLoan.Fees.Select(Function(objX) objX.Name).ToArray())
		mfrmCalc.cmdCalc.PerformClick()
		' The 120 fee lands once, on the first installment: 661.85 + 120 = 781.85 and 888.49 + 120
		' = 1008.49.
		Assert.Equal("781.85", mfrmCalc.txtTotalChargeForCredit.Text)
		Assert.Equal("1008.49", mfrmCalc.txtFirstInstallment.Text)
	End Sub

	' With several rows selected, the edit goes to the focused row that filled the fields.
	<Fact>
	Public Sub FeesEditTheFocusedRowOfSeveralSelected()
		Dim strFocused As String = ""
		WhenShown(Of frmFees)(Sub(frmX)
								  For Each strName As String In {"Alpha", "Beta"}
									  frmX.cmdAdd.PerformClick()
									  frmX.cboItem.Text = strName
									  frmX.txtFee.Value = 100
									  frmX.cmdTick(1).PerformClick()
								  Next
								  frmX.lsvItems.Items(0).Selected = True
								  frmX.lsvItems.Items(1).Selected = True
								  frmX.lsvItems.FocusedItem = frmX.lsvItems.Items(1)
								  strFocused = frmX.lsvItems.Items(1).Text
								  frmX.cmdEdit.PerformClick()
								  frmX.txtFee.Value = 150
								  frmX.cmdTick(1).PerformClick()
								  frmX.cmdClose.PerformClick()
							  End Sub)
		mfrmCalc.cmdFees.PerformClick()

		' The names are sorted because the check is only that both stay. The focused row's 150
		' plus the other row's 100 make 250.
		Assert.Equal({"Alpha", "Beta"}, mfrmCalc.TheLoan.Fees.Select(Function(objX) objX.Name).OrderBy(Function(strX) strX).ToArray())
		Assert.Equal(150D, mfrmCalc.TheLoan.Fees.First(Function(objX) objX.Name = strFocused).Charge)
		Assert.Equal(250D, mfrmCalc.TheLoan.Fees.Sum(Function(objX) objX.Charge))
	End Sub

	<Fact>
	Public Sub InsurancesAreAddedReloadedAndDeletedThenCalculated()
		Calculate("10000", "12", 12)
		WhenShown(Of frmInsurances)(Sub(frmX)
										For Each strName As String In {"Life", "Payment"}
											frmX.cmdAdd.PerformClick()
											frmX.cboItem.Text = strName
											' The combo's index is the enum's value, so the value
											' itself can pick the entry.
											frmX.cboPaidWhen.SelectedIndex = Loan.PaidWhenEnum.pawLastInstallment
											frmX.txtInsurance.Value = 60
											frmX.cmdTick(1).PerformClick()
										Next
										frmX.cmdTick(0).PerformClick()
										Dim itmLife As ListViewItem = frmX.lsvItems.Items.Cast(Of ListViewItem).First(Function(itmX) itmX.Text = "Life")
										itmLife.Selected = True
										frmX.lsvItems.FocusedItem = itmLife
										' RemoveInsurance is called directly, on the focused Life
										' row.
										frmX.RemoveInsurance()
									End Sub)
		mfrmCalc.cmdInsurances.PerformClick()

		Assert.Equal({"Payment"}, mfrmCalc.TheLoan.Insurances.Select(Function(objX) objX.Name).ToArray())
		mfrmCalc.cmdCalc.PerformClick()
		' Only Payment's 60 is left, paid with the last installment: 661.85 + 60 = 721.85 and
		' 888.49 + 60 = 948.49.
		Assert.Equal("721.85", mfrmCalc.txtTotalChargeForCredit.Text)
		Assert.Equal("948.49", mfrmCalc.txtFinalInstallment.Text)
	End Sub

	<Fact>
	Public Sub InsurancesEditTheFocusedRowOfSeveralSelected()
		Dim strFocused As String = ""
		WhenShown(Of frmInsurances)(Sub(frmX)
										For Each strName As String In {"Life", "Payment"}
											frmX.cmdAdd.PerformClick()
											frmX.cboItem.Text = strName
											frmX.txtInsurance.Value = 60
											frmX.cmdTick(1).PerformClick()
										Next
										frmX.lsvItems.Items(0).Selected = True
										frmX.lsvItems.Items(1).Selected = True
										frmX.lsvItems.FocusedItem = frmX.lsvItems.Items(1)
										strFocused = frmX.lsvItems.Items(1).Text
										frmX.cmdEdit.PerformClick()
										frmX.txtInsurance.Value = 70
										frmX.cmdTick(1).PerformClick()
										frmX.cmdClose.PerformClick()
									End Sub)
		mfrmCalc.cmdInsurances.PerformClick()

		Assert.Equal({"Life", "Payment"}, mfrmCalc.TheLoan.Insurances.Select(Function(objX) objX.Name).OrderBy(Function(strX) strX).ToArray())
		Assert.Equal(70D, mfrmCalc.TheLoan.Insurances.First(Function(objX) objX.Name = strFocused).Premium)
		' The focused row's 70 plus the other row's 60 make 130.
		Assert.Equal(130D, mfrmCalc.TheLoan.Insurances.Sum(Function(objX) objX.Premium))
	End Sub

	<Fact>
	Public Sub AmortizationEndsAtZero()
		Calculate("10000", "12", 12)
		mfrmCalc.cmdAmortization.PerformClick()
		Dim frmX As frmAmortization = Application.OpenForms.OfType(Of frmAmortization).First()
		' The amortization screen opens without blocking the click, so the test waits for its
		' rows.
		WaitFor(Function() frmX.lsvItems.Items.Count = 12 And frmX.lsvItems.Visible)

		Dim itmFirst As ListViewItem = frmX.lsvItems.Items(0)
		' For period 1, interest is 10000 × 0.01 = 100.00, principal is 888.49 − 100 = 788.49, and
		' the balance is 10000 − 788.49 = 9211.51.
		Assert.Equal({"1", "9211.51", "888.49", "100.00", "788.49"}, itmFirst.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(objX) objX.Text).ToArray())
		' Val reads the last balance, so any text worth zero passes.
		Assert.Equal(0.0, Val(frmX.lsvItems.Items(11).SubItems(1).Text))
	End Sub

	Private Function OpenCustomInstallments() As frmCustomInstallments
		mfrmCalc.cmdInstallments.PerformClick()
		' The click returns with the screen shown, but its rows come only with its first Activated
		' event, so callers wait for them.
		OpenCustomInstallments = Application.OpenForms.OfType(Of frmCustomInstallments).First()
	End Function

	Private Sub AddInstallment(ByVal frmX As frmCustomInstallments, ByVal intPeriod As Integer, ByVal decAmount As Decimal, ByVal strName As String)
		frmX.txtPeriod.Value = intPeriod
		frmX.txtAmount.Value = decAmount
		frmX.txtName.Text = strName
		frmX.cmdAdd.PerformClick()
	End Sub

	<Fact>
	Public Sub CustomInstallmentsChangeTheProfile()
		Calculate("10000", "12", 12)
		Dim strAPR As String = mfrmCalc.txtAPR.Text
		Dim frmX As frmCustomInstallments = OpenCustomInstallments()
		WaitFor(Function() frmX.lsvItems.Items.Count = 12)

		' Period 13 falls due 12 months after the first installment, on 01/01/2026, and it is
		' added at the end of the schedule.
		AddInstallment(frmX, 13, 500, "Extra")
		' Row 0 is period 1, so periods 2 to 13 remain.
		frmX.lsvItems.Items(0).Selected = True
		frmX.cmdMinus.PerformClick()
		frmX.cmdClose.PerformClick()
		mfrmCalc.cmdRefresh.PerformClick()

		Assert.Equal(Enumerable.Range(2, 12).Select(Function(intX) CStr(intX)).ToArray(), Column(0))
		Assert.Equal("Extra", Column(3)(11))
		Assert.Equal("01/01/2026", Column(2)(11))
		' 11 * 888.4879 + 500
		Assert.Equal("10273.37", mfrmCalc.txtProfileTotal.Text)
		Assert.Equal("888.49", mfrmCalc.txtFirstInstallment.Text)
		Assert.Equal("500.00", mfrmCalc.txtFinalInstallment.Text)
		Assert.NotEqual(strAPR, mfrmCalc.txtAPR.Text)
	End Sub

	<Fact>
	Public Sub CustomInstallmentsMakeTheAmountOfAnEmptyLoan()
		mfrmCalc.cmdClear.PerformClick()
		Dim frmX As frmCustomInstallments = OpenCustomInstallments()
		WaitFor(Function() frmX.Visible)

		AddInstallment(frmX, 1, 600, "First")
		AddInstallment(frmX, 2, 400, "Second")
		AddInstallment(frmX, 3, 0, "Nothing")
		' An amount of 0 adds no row, so only two rows are listed.
		Assert.Equal(2, frmX.lsvItems.Items.Count)
		frmX.cmdClose.PerformClick()
		mfrmCalc.cmdRefresh.PerformClick()

		' The test expects Refresh to take the amount from the schedule: 600 + 400 = 1000.
		Assert.Equal("1000.00", mfrmCalc.txtAmount.Text)
		Assert.Equal("1000.00", mfrmCalc.txtProfileTotal.Text)
		Assert.Equal(2, mfrmCalc.lsvInstallments.Items.Count)
	End Sub

End Class
