Option Explicit On

''' <summary>
''' Lists the assigned Loan's installment schedule and lets the user add an installment to it or
''' remove one, so that a custom profile can define the loan. The first Activated event lists the
''' schedule; frmCalculator's Refresh then shows the changed loan. Each row's Tag holds its
''' Installment.
''' </summary>
Friend Class frmCustomInstallments
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Set in Load and again when the form is hidden, so the next Activated lists the schedule anew.
	''' </summary>
	Private mblnFormLoad As Boolean
	Private mobjLoan As LoanEngineLiteNET.Loan = Nothing

	Public Property Loan() As LoanEngineLiteNET.Loan
		Get
			Loan = mobjLoan
		End Get
		Set(ByVal Value As LoanEngineLiteNET.Loan)
			mobjLoan = Value
		End Set
	End Property

	Private Sub frmCustomInstallments_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
		If mblnFormLoad Then
			mblnFormLoad = False
			LoadData()
		End If
	End Sub

	Private Sub frmCustomInstallments_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		mblnFormLoad = True
	End Sub

	Private Sub LoadData()
		Dim objInstallment As LoanEngineLiteNET.Installment
		Dim itmX As System.Windows.Forms.ListViewItem

		lsvItems.Items.Clear()
		If mobjLoan Is Nothing Then Exit Sub

		For Each objInstallment In mobjLoan.Installments
			itmX = lsvItems.Items.Add(CStr(objInstallment.Period))
			itmX.Tag = objInstallment
			itmX.SubItems.Add(mobjLoan.FormatCurrencyOutput(objInstallment.Amount, False))
			itmX.SubItems.Add(Format(objInstallment.DueDate, "Short Date"))
			itmX.SubItems.Add(objInstallment.Name)
		Next
	End Sub

	''' <summary>
	''' An amount of 0 adds nothing. The installment falls due as the engine dates its own: Period - 1
	''' months after the first installment.
	''' </summary>
	Private Sub cmdAdd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAdd.Click
		Dim objInstallment As New LoanEngineLiteNET.Installment

		If mobjLoan Is Nothing Or Val(txtAmount.Text) = 0 Then Exit Sub

		With objInstallment
			.Period = CInt(Val(txtPeriod.Text))
			.Amount = CDec(Val(txtAmount.Text))
			.DueDate = mobjLoan.FirstInstallmentDate.AddMonths(.Period - 1)
			.Name = Trim(txtName.Text)
		End With
		mobjLoan.Installments.Add(objInstallment)
		LoadData()
	End Sub

	Private Sub cmdMinus_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdMinus.Click
		If lsvItems.SelectedItems.Count = 0 Then Exit Sub

		mobjLoan.Installments.Remove(lsvItems.SelectedItems.Item(0).Tag)
		LoadData()
	End Sub

	Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
		mblnFormLoad = True
		Me.Hide()
	End Sub

End Class
