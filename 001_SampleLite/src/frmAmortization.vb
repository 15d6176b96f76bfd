Imports Microsoft.VisualBasic.Compatibility

Friend Class frmAmortization
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Set True in Load and cleared on the first Activated, so the schedule is built once, after
	''' the form is shown; later activations do not reload it.
	''' </summary>
	Private mblnFormLoad As Boolean
	Private mobjLoan As LoanEngineLiteNET.Loan

	''' <summary>
	''' Assign the loan before the form is first activated, because a loan set later is not loaded
	''' into the list.
	''' </summary>
	Public Property Loan() As LoanEngineLiteNET.Loan
		Set(ByVal value As LoanEngineLiteNET.Loan)
			mobjLoan = value
		End Set
		Get
			Loan = mobjLoan
		End Get
	End Property

	Private Sub frmAmortization_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
		If mblnFormLoad Then
			mblnFormLoad = False
			LoadData()
		End If
	End Sub

	Private Sub frmAmortization_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		mblnFormLoad = True
		SetListView()
	End Sub

	Private Sub LoadData()
		If mobjLoan Is Nothing Then
			Exit Sub
		End If

		LoadInstallments()
	End Sub

	Private Sub frmAmortization_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
		' Any error while sizing the list is skipped, so this handler never raises.
		On Error Resume Next
		lsvItems.Height = Me.ClientRectangle.Height
		lsvItems.Width = Me.ClientRectangle.Width
	End Sub

	''' <summary>
	''' Builds one row per period from FirstInstallmentPeriod through intCount inclusive; if the
	''' first period is past intCount, the list stays empty.
	''' </summary>
	Sub LoadInstallments()
		Dim intI As Integer
		Dim lsvItem As System.Windows.Forms.ListViewItem
		Dim decInstallment As Decimal
		Dim decInterest As Decimal
		Dim decReduction As Decimal
		Dim decCharges As Decimal
		Dim decTotalInstallment As Decimal
		Dim strPrefix As String = ""
		Dim strInstallment As String
		Dim strInterest As String
		Dim strReduction As String
		Dim strBalance As String
		Dim decTransInterest As Decimal
		Dim decTransactions As Decimal
		Dim intCount As Integer
		Dim decBeginBalance As Decimal

		lsvItems.Items.Clear()
		If mobjLoan Is Nothing Then
			Exit Sub
		End If

		' The list is hidden and the wait cursor shown while rows are added, and both are restored
		' after the loop.
		lsvItems.Visible = False
		System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

		decBeginBalance = mobjLoan.CalcAmountOfCredit

		' A balloon loan gets one extra row past BalloonPeriod, for example rows up to 13 when
		' BalloonPeriod is 12.
		If mobjLoan.Balloon Then
			intCount = mobjLoan.BalloonPeriod + 1
		Else
			intCount = mobjLoan.Periods
		End If

		For intI = mobjLoan.FirstInstallmentPeriod To intCount
			' Lets the window process pending messages between rows so it stays responsive during
			' a long fill.
			System.Windows.Forms.Application.DoEvents()
			lsvItem = lsvItems.Items.Add(CStr(intI))
			lsvItem.Tag = CStr(intI)

			'period interest
			If mobjLoan.Balloon Then
				' On the extra balloon row, the installment is the balloon amount computed for the
				' previous period, for example CalcBalloonAmount(12) on row 13.
				If (intI = mobjLoan.BalloonPeriod + 1) Then
					decInterest = mobjLoan.CalcInterestOnBalance(intI)
					decInstallment = mobjLoan.CalcBalloonAmount(intI - 1)
				Else
					decInterest = mobjLoan.CalcInterestOnBalance(intI)
					decInstallment = mobjLoan.CalcPeriodInstallment(intI)
				End If
			Else
				decInterest = mobjLoan.CalcInterestOnBalance(intI)
				decInstallment = mobjLoan.CalcPeriodInstallment(intI)
			End If
			' Charges go into the total installment but not into the displayed installment.
			decCharges = mobjLoan.CalcTotalPeriodCharges(intI)
			decTotalInstallment = decInstallment + decCharges

			decReduction = mobjLoan.CalcPrincipalDue(intI)

			decTransInterest = mobjLoan.CalcPeriodTransactionsInterest(intI)
			decInterest = decInterest + decTransInterest

			'period transactions
			decTransactions = mobjLoan.CalcTotalPeriodTransactions(intI)

			'reduction of balance
			decReduction = decTotalInstallment - decInterest - decCharges
			' Reduction is the total installment minus interest minus charges, so charges cancel
			' out. For example, a balance of 1000, installment 100, charges 5 and interest 10 plus
			' 2 on transactions gives 105 - 12 - 5 = 88, so the balance becomes 912.
			decBeginBalance = decBeginBalance + decTransactions - decReduction

			' An exact zero shows as "0" rather than "0.00".
			If decBeginBalance = 0 Then
				strBalance = "0"
			Else
				strBalance = strPrefix & FixDecimalPlace(CDbl(decBeginBalance), 2, ".")
			End If

			If decInstallment = 0 Then
				strInstallment = "0"
			Else
				strInstallment = strPrefix & FixDecimalPlace(CDbl(decInstallment), 2, ".")
			End If

			If decInterest = 0 Then
				strInterest = "0"
			Else
				strInterest = strPrefix & FixDecimalPlace(CDbl(decInterest), 2, ".")
			End If

			If decReduction = 0 Then
				strReduction = "0"
			Else
				strReduction = strPrefix & FixDecimalPlace(CDbl(decReduction), 2, ".")
			End If

			' Subitem 0 already holds the period, so positions 1 to 4 fill the Balance,
			' Installment, Interest and Reduction columns in SetListView order; a new item takes
			' the Insert path.
			If lsvItem.SubItems.Count > 1 Then
				lsvItem.SubItems.Item(1).Text = strBalance
			Else
				lsvItem.SubItems.Insert(1, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, strBalance))
			End If

			If lsvItem.SubItems.Count > 2 Then
				lsvItem.SubItems.Item(2).Text = strInstallment
			Else
				lsvItem.SubItems.Insert(2, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, strInstallment))
			End If

			If lsvItem.SubItems.Count > 3 Then
				lsvItem.SubItems.Item(3).Text = strInterest
			Else
				lsvItem.SubItems.Insert(3, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, strInterest))
			End If

			If lsvItem.SubItems.Count > 4 Then
				lsvItem.SubItems.Item(4).Text = strReduction
			Else
				lsvItem.SubItems.Insert(4, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, strReduction))
			End If

		Next
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
		lsvItems.Visible = True
	End Sub


	Private Sub SetListView()
		On Error Resume Next
		lsvItems.Columns.Clear()
		lsvItems.Items.Clear()

		' Widths are given in twips and converted to pixels for the current screen.
		lsvItems.Columns.Add("", "Period", CInt(VB6.TwipsToPixelsX(750)))
		lsvItems.Columns.Add("", "Balance", CInt(VB6.TwipsToPixelsX(1100)))
		lsvItems.Columns.Add("", "Installment", CInt(VB6.TwipsToPixelsX(1100)))
		lsvItems.Columns.Add("", "Interest", CInt(VB6.TwipsToPixelsX(1100)))
		lsvItems.Columns.Add("", "Reduction", CInt(VB6.TwipsToPixelsX(1100)))
		' Column headers only show in Details view.
		lsvItems.View = System.Windows.Forms.View.Details
	End Sub

	''' <summary>
	''' Builds a mask of "0." plus intDecPlace zeros and formats with it, so 1234.5 with 2 places
	''' gives "1234.50". It then swaps the regional decimal separator for the first character of the
	''' symbol, which defaults to "." when empty.
	''' </summary>
	Function FixDecimalPlace(ByRef dblValue As Double, ByRef intDecPlace As Short, Optional ByRef strDecimalSymbol As String = "") As String
		Dim pstrDefault As String


		If strDecimalSymbol = "" Then strDecimalSymbol = "."
		strDecimalSymbol = Strings.Left(strDecimalSymbol, 1)

		' Zero or negative places give the mask "0", which rounds to a whole number.
		If intDecPlace > 0 Then
			pstrDefault = "0." & New String("0"c, intDecPlace)
		Else
			pstrDefault = "0"
		End If

		Dim pstrValue As String
		pstrValue = VB6.Format(dblValue, pstrDefault)
		FixDecimalPlace = Replace(pstrValue, System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, strDecimalSymbol)

	End Function

End Class
