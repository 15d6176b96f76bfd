Option Strict Off
Option Explicit On
Imports LoanEngineLiteNET
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
''' <summary>
''' Copies the loan entries from this window into one shared Loan object, has the engine calculate
''' it, and shows the installment list and totals that result. Input moves from the controls into
''' the Loan in SetData, then through the engine's calculation, then into LoadProfile, which fills
''' the installment grid and ends by calling PopulateData to write the computed figures back into
''' the text boxes. The same Loan instance is passed by reference to the fees, insurances, custom
''' installments and amortization screens, so their changes appear here on the next calculation or
''' refresh. A new Loan is created on Load, and the first activation draws its starting profile.
''' </summary>
Friend Class frmCalculator
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set to True on Load and cleared at the first Activated event, so the initial LoadData runs
    ''' once and not each time the window regains focus.
    ''' </summary>
    Private mblnFormLoad As Boolean
    ''' <summary>
    ''' Created in the Load handler, and every handler here assumes it already exists.
    ''' </summary>
    Public TheLoan As Loan
    Public LoanID As Integer = 0

    Private Sub LoadData()
        LoadProfile()
    End Sub
    Private Sub SetData()
        ' Val reads only the leading numeric part of the text and gives 0 for text it cannot
        ' parse, so "1,500" becomes 1 and "abc" becomes 0; none of these inputs raises an error.
        TheLoan.Name = Trim(txtLoanName.Text)
        TheLoan.LoanDate = dteLoanDate.Value
        ' Whatever the user enters, the first installment falls on the loan date, interest uses
        ' the rule-of-thumb method and collection is monthly.
        TheLoan.FirstInstallmentDate = dteLoanDate.Value
        TheLoan.Amount = Val(txtAmount.Text)
        TheLoan.Deposit = Val(txtDeposit.Text)
        TheLoan.UpFrontTotal = Val(txtUpFrontTotal.Text)
        TheLoan.Balloon = (chkBalloonPayment.CheckState = System.Windows.Forms.CheckState.Checked)
        TheLoan.BalloonPeriod = Val(txtBalloonPeriod.Text)
        TheLoan.BalloonAmount = Val(txtBalloonPayment.Text)
        TheLoan.InterestOnly = (chkInterestOnly.CheckState = System.Windows.Forms.CheckState.Checked)
        TheLoan.InterestRate = Val(txtInterest.Text)
        TheLoan.InterestMethod = Loan.InterestMethodEnum.eRuleOfThumb
        TheLoan.Periods = Val(txtPeriods.Text)
        TheLoan.Collection = Loan.PeriodEnum.eMonthly
        TheLoan.DecimalPlaces = 2
    End Sub
    Private Sub PopulateData()
        ' When no amount is set, the sum of the installment schedule becomes the amount, so a
        ' custom installment profile can define the loan.
        If TheLoan.Amount = 0 Then TheLoan.Amount = TheLoan.CalcTotalInstallments(Nothing)
        TheLoan.DecimalPlaces = 2
        TheLoan.Calculate()
        txtLoanName.Text = TheLoan.Name
        ' The periods control keeps the designer's default range of 0 to 100, and assigning a
        ' value outside that range raises an exception.
        txtPeriods.Value = TheLoan.Periods
        txtAmount.Text = TheLoan.FormatCurrencyOutput(CStr(TheLoan.Amount), False)
        txtDeposit.Text = TheLoan.FormatCurrencyOutput(CStr(TheLoan.Deposit), False)
        txtInterest.Text = TheLoan.InterestRate
        txtUpFrontTotal.Text = TheLoan.FormatCurrencyOutput(CStr(TheLoan.UpFrontTotal), False)
        txtBalloonPayment.Text = TheLoan.FormatCurrencyOutput(CStr(TheLoan.BalloonAmount), False)
        txtCharges.Text = TheLoan.FormatCurrencyOutput(CStr(TheLoan.InterestCharges), False)
        txtBalance.Text = TheLoan.FormatCurrencyOutput(CStr(TheLoan.BalancePayable), False)
        txtTotalChargeForCredit.Text = TheLoan.FormatCurrencyOutput(CStr(TheLoan.TotalChargeForCredit), False)
        txtAmountOfCredit.Text = TheLoan.FormatCurrencyOutput(CStr(TheLoan.AmountOfCredit), False)
        txtTotalAmountPayable.Text = TheLoan.FormatCurrencyOutput(CStr(TheLoan.TotalAmountPayable), False)
        txtProfileTotal.Text = TheLoan.FormatCurrencyOutput(CStr(TheLoan.CalcTotalInstallments(Nothing)), False)
        ' Shows at least two integer digits and one decimal, so an APR of 7.46 appears as 07.5.
        txtAPR.Text = VB6.Format(TheLoan.CalcAPR, "00.0")
        txtFirstInstallment.Text = TheLoan.FormatCurrencyOutput(CStr(TheLoan.FirstInstallment), False)
        txtFinalInstallment.Text = TheLoan.FormatCurrencyOutput(CStr(TheLoan.FinalInstallment), False)
        txtNormalInstallment.Text = TheLoan.FormatCurrencyOutput(CStr(TheLoan.NormalInstallment), False)
    End Sub
    ''' <summary>
    ''' Rebuilds the grid from the engine's installment list on every call and then refreshes the
    ''' totals, so callers must set up and calculate the loan first.
    ''' </summary>
    Public Sub LoadProfile()
        Dim Installment As Installment
        Dim Installments As Installments
        Dim lvwItem As System.Windows.Forms.ListViewItem

        lsvInstallments.Items.Clear()

        Installments = TheLoan.BuildTotalInstallments()
        For Each Installment In Installments
            With Installment
                ' Items.Add returns an item holding only its first subitem, so on a freshly
                ' cleared list the Insert branches below are the ones taken.
                lvwItem = lsvInstallments.Items.Add(CStr(.Period))
                ' Tag stores the period number as text for any code that reads the selected row.
                lvwItem.Tag = CStr(.Period)
                If lvwItem.SubItems.Count > 1 Then
                    lvwItem.SubItems(1).Text = TheLoan.FormatCurrencyOutput(CStr(.Amount), False)
                Else
                    lvwItem.SubItems.Insert(1, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, TheLoan.FormatCurrencyOutput(CStr(.Amount), False)))
                End If
                If lvwItem.SubItems.Count > 2 Then
                    lvwItem.SubItems(2).Text = VB6.Format(.DueDate, "Short Date")
                Else
                    lvwItem.SubItems.Insert(2, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, VB6.Format(.DueDate, "Short Date")))
                End If
                If lvwItem.SubItems.Count > 3 Then
                    lvwItem.SubItems(3).Text = .Name
                Else
                    lvwItem.SubItems.Insert(3, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, .Name))
                End If
            End With
        Next
        PopulateData()
    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub frmCalculator_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        If mblnFormLoad = True Then
            mblnFormLoad = False
            LoadData()
        End If
    End Sub

    Private Sub frmCalculator_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        mblnFormLoad = True
        TheLoan = New Loan
        Initialise()
    End Sub
    Private Sub Initialise()
        TheLoan.DecimalPlaces = 2
        TheLoan.APRRounding = 2
        TheLoan.InstallmentRounding = Loan.InstallmentRoundingMethodEnum.eNone

    End Sub
    Private Sub frmCalculator_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
    End Sub

''' <summary>
''' Needs a nonzero amount and term, and otherwise returns without touching the loan or the display.
''' </summary>
Private Sub cmdCalc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCalc.Click
        If Val(txtAmount.Text) = 0 Then
            Exit Sub
        End If
        If Val(txtPeriods.Text) = 0 Then
            Exit Sub
        End If

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        ' The order matters: inputs go into the loan, interest charges are worked out before
        ' Calculate uses them, installments are generated, and only then are the grid and totals
        ' redrawn.
        SetData()
        TheLoan.InterestCharges = TheLoan.CalcTotalInterestCharges
        TheLoan.Calculate()
        TheLoan.CalculateInstallments()
        LoadProfile()
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

    End Sub

    Private Sub cmdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClear.Click
        ' Any line that fails is skipped and the rest still run, so the boxes are emptied even if
        ' the loan reset raises an error.
        On Error Resume Next

        TheLoan.Reset()

        txtAmount.Text = ""
        txtDeposit.Text = ""
        txtUpFrontTotal.Text = ""
        txtBalloonPeriod.Text = ""
        txtBalloonPayment.Text = ""
        chkBalloonPayment.CheckState = System.Windows.Forms.CheckState.Unchecked
        chkInterestOnly.CheckState = System.Windows.Forms.CheckState.Unchecked
        txtPeriods.Text = ""
        txtInterest.Text = ""
        txtCharges.Text = ""
        txtBalance.Text = ""
        txtTotalChargeForCredit.Text = ""
        txtAmountOfCredit.Text = ""
        txtTotalAmountPayable.Text = ""
        txtProfileTotal.Text = ""
        txtAPR.Text = ""
        txtFirstInstallment.Text = ""
        txtFinalInstallment.Text = ""
        txtNormalInstallment.Text = ""
        lsvInstallments.Items.Clear()
        txtAmount.Focus()
    End Sub

    Private Sub cmdAmortization_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAmortization.Click
        ' Opens a modeless screen that shares this loan, so it shows the loan as last calculated,
        ' not edits still unsaved on this form.
        frmAmortization.Loan = TheLoan
        frmAmortization.Show()
    End Sub

    Private Sub cmdInstallments_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdInstallments.Click
        ' Copies the current entries into the loan first, so the custom installments screen starts
        ' from what is on screen.
        SetData()
        frmCustomInstallments.Loan = TheLoan
        frmCustomInstallments.Show()
    End Sub

    Private Sub cmdAPR_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAPR.Click
        Dim Apr As Single

        Apr = TheLoan.CalcAPR()
        ' A zero result counts as nothing to report, and no message appears.
        If Apr = 0 Then Exit Sub
        MsgBox("The APR is " & Apr, MsgBoxStyle.Information, My.Application.Info.ProductName)
    End Sub

    Private Sub cmdCalcUpFront_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCalcUpFront.Click
        On Error Resume Next

        Dim Periods As Double

        ' Replies that are not numeric become 0 through Val. The full calculate handler then
        ' reruns so the schedule and totals include the new up-front figure, and any failure in
        ' either step is passed over.
        Periods = Val(InputBox("Please Enter the Number of Installments you wish to Calculate the Up Front Amount from?", "Up Front Installments"))
        txtUpFrontTotal.Text = TheLoan.CalcUpFrontTotal(Periods)

        Call cmdCalc_Click(cmdCalc, New System.EventArgs())
    End Sub

    Private Sub cmdCalcBalloon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCalcBalloon.Click
        ' Fills only the balloon amount box, and the loan is not recalculated until Calculate is
        ' pressed.
        txtBalloonPayment.Text = TheLoan.CalcBalloonAmount(Val(txtBalloonPeriod.Text))
    End Sub

    Private Sub cmdRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRefresh.Click
        ' Redraws the grid and totals from the loan's current state without reading the input
        ' boxes, for example after another screen has changed the loan.
        LoadData()
    End Sub

    Private Sub cmdInsurances_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdInsurances.Click
        frmInsurances.Loan = TheLoan
        ' Opens modally, so this handler waits until the screen is dismissed, and changes made to
        ' the shared loan appear after the next Calculate or Refresh.
        frmInsurances.ShowDialog()
        frmInsurances.Close()
        ' Mono leaves this window disabled when a modal screen ends by hiding itself, as this one does.
        Me.Enabled = True
    End Sub

    Private Sub cmdFees_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFees.Click
        frmFees.Loan = TheLoan
        ' Works the same way as the insurances screen: opened modally on the shared loan and
        ' closed once dismissed.
        frmFees.ShowDialog()
        frmFees.Close()
        ' Mono leaves this window disabled when a modal screen ends by hiding itself, as this one does.
        Me.Enabled = True
    End Sub
End Class
