''' <summary>
''' Shows one loan's insurances in a list view and lets the user add, change and remove them,
''' writing every change straight into the loan's Insurances collection. Load sets a flag and
''' prepares the controls; the first Activated then calls LoadData, which rebuilds the list from the
''' loan. Each row's Name holds the insurance's collection key, which Edit and Remove use to find
''' the stored item. Add and Edit unlock the entry fields, the apply tick saves them, and a user
''' close only hides the form so the caller can still read Cancelled and IsDirty.
''' </summary>
Friend Class frmInsurances

	Public LoanID As Integer

	Private mblnCancelled As Boolean
	''' <summary>
	''' Set to True by Add, Edit, Remove and any apply attempt, even one that saves nothing; this
	''' class never resets it.
	''' </summary>
	Private mblnIsDirty As Boolean
	''' <summary>
	''' True only between Load and the first Activated, so LoadData runs once on first show and not
	''' on every later activation.
	''' </summary>
	Private mblnFormLoad As Boolean
	''' <summary>
	''' Chooses the apply path: False makes the apply tick call AddInsurance, True makes it call
	''' EditInsurance.
	''' </summary>
	Private mblnEditing As Boolean

	''' <summary>
	''' Filled by SetBoundaries: the balloon period for a balloon loan, otherwise the loan's
	''' Periods.
	''' </summary>
	Private m_NumPeriods As Long

	''' <summary>
	''' Set through the Loan property or the LoadData argument; while it is Nothing, LoadData and
	''' SetBoundaries return without doing anything.
	''' </summary>
	Private mobjLoan As LoanEngineLiteNET.Loan = Nothing

	Public Insurances As New LoanEngineLiteNET.Insurances

	Public ReadOnly Property Editing() As Boolean
		Get
			Editing = mblnEditing
		End Get
	End Property

	Public Property Loan() As LoanEngineLiteNET.Loan
		Get
			Loan = mobjLoan
		End Get
		Set(ByVal value As LoanEngineLiteNET.Loan)
			mobjLoan = value
		End Set
	End Property

	Public ReadOnly Property Cancelled() As Boolean
		Get
			Cancelled = mblnCancelled
		End Get
	End Property

	Public ReadOnly Property IsDirty() As Boolean
		Get
			IsDirty = mblnIsDirty
		End Get
	End Property

	''' <summary>
	''' Activated fires each time the form gains focus, so the flag limits the automatic reload to
	''' the first one.
	''' </summary>
	Private Sub frmInsurances_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
		If mblnFormLoad = True Then
			mblnFormLoad = False
			LoadData()
		End If
	End Sub

	Private Sub frmInsurances_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		mblnFormLoad = True
		Initialise()
	End Sub

	''' <summary>
	''' Order matters: columns must exist before rows are added, and cboPaidWhen must hold its items
	''' before ClearEntry selects index 0. SetEdit(False) keeps the entry fields locked until Add or
	''' Edit is pressed.
	''' </summary>
	Private Sub Initialise()
		SetListView()
		LoadCombo()
		SetOptions()
		ClearEntry()
		SetEdit(False)
	End Sub

	''' <summary>
	''' A user close is cancelled and the form is hidden instead, so the instance and its state
	''' survive. Other close reasons, such as application exit, are let through.
	''' </summary>
	Private Sub frmInsurances_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
		Dim Cancel As Boolean = eventArgs.Cancel
		Dim UnloadMode As System.Windows.Forms.CloseReason = eventArgs.CloseReason

		On Error Resume Next

		If UnloadMode = System.Windows.Forms.CloseReason.UserClosing Then
			Cancel = True
			mblnCancelled = True
			Me.Hide()
		End If
		eventArgs.Cancel = Cancel
	End Sub

	''' <summary>
	''' The combo index is compared directly with PaidWhenEnum values, so this works only while
	''' LoadCombo lists the items in enum order. Period and custom choices show the periods box;
	''' custom also renames it "Start Period:" and shows Spread. A blank or zero value in either box
	''' becomes 1.
	''' </summary>
	Private Sub SetPaidWhen()
		Select Case cboPaidWhen.SelectedIndex
			Case LoanEngineLiteNET.Loan.PaidWhenEnum.pawPeriodInstallment, LoanEngineLiteNET.Loan.PaidWhenEnum.pawCustomInstallment
				txtPeriods.Visible = True
				lblPeriods.Visible = True
				lblPeriods.Text = "Periods:"
				If txtPeriods.Text = "" Or txtPeriods.Text = "0" Then
					txtPeriods.Text = "1"
				End If
				If cboPaidWhen.SelectedIndex = LoanEngineLiteNET.Loan.PaidWhenEnum.pawCustomInstallment Then
					lblSpread.Visible = True
					lblPeriods.Text = "Start Period:"
					txtSpread.Visible = True
					If txtSpread.Text = "" Or txtSpread.Text = "0" Then
						txtSpread.Text = "1"
					End If
				Else
					lblSpread.Visible = False
					txtSpread.Visible = False
				End If
			Case Else
				txtPeriods.Visible = False
				lblPeriods.Visible = False
				lblSpread.Visible = False
				txtSpread.Visible = False
				lblPeriods.Text = "Periods:"
		End Select
	End Sub

	Private Sub cboItem_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboItem.TextChanged
		SetCommandButtons()
	End Sub

	Private Sub cboItem_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboItem.SelectedIndexChanged
		SetCommandButtons()
	End Sub

	Private Sub cboItem_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboItem.Leave
		SetCommandButtons()
	End Sub

	Private Sub cboPaidWhen_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboPaidWhen.SelectedIndexChanged
		SetPaidWhen()
	End Sub

	''' <summary>
	''' Runs the same visibility update after keyboard changes to the combo.
	''' </summary>
	Private Sub cboPaidWhen_KeyUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles cboPaidWhen.KeyUp
		SetPaidWhen()
	End Sub

	''' <summary>
	''' Clearing the editing flag makes the next apply create a new insurance; ClearEntry resets the
	''' fields to First Installment and zeros.
	''' </summary>
	Private Sub cmdAdd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAdd.Click
		mblnEditing = False
		SetEdit(True)
		ClearEntry()
		mblnIsDirty = True
	End Sub

	Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
		Me.Hide()
	End Sub

	''' <summary>
	''' Copies the focused row into the fields and unlocks them, so the next apply amends that
	''' insurance.
	''' </summary>
	Private Sub cmdEdit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdEdit.Click
		If lsvItems.FocusedItem Is Nothing Then Exit Sub
		mblnEditing = True
		PopulateEdit()
		SetEdit(True)
		mblnIsDirty = True
	End Sub

	''' <summary>
	''' Removes every selected row after confirmation, not just the focused one.
	''' </summary>
	Private Sub cmdMinus_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdMinus.Click
		If lsvItems.FocusedItem Is Nothing Then Exit Sub
		If MsgBox("Do you wish to Delete Selected Insurance", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub
		mblnEditing = False
		RemoveInsurance()
		mblnIsDirty = True
	End Sub

	''' <summary>
	''' The tick buttons form an array. Index 0 reloads everything from the loan, discarding unsaved
	''' entry. Index 1 applies the entry. Index 2 only locks the fields. Apply saves nothing while
	''' the premium reads 0. For example, with a paid-when chosen and premium 0, IsDirty becomes
	''' True but nothing is stored and the fields stay unlocked.
	''' </summary>
	Private Sub cmdTick_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdTick.Click
		Dim Index As Short = cmdTick.GetIndex(eventSender)

		Select Case Index
			Case 0
				' Cancel
				LoadData()
			Case 1
				If cboPaidWhen.SelectedIndex = -1 And Val(txtInsurance.Text) = 0 Then
					'Do Nothing
				Else
					' apply
					If Val(txtInsurance.Text) = 0 Then
						'Do Nothing
					Else
						If Editing = False Then
							AddInsurance()
						Else
							EditInsurance()
						End If
						SetEdit(False)
					End If
					mblnIsDirty = True
				End If
			' The typed values stay on screen; they are replaced only on the next row selection or
			' reload.
			Case 2
				Me.CancelEdit()
		End Select
	End Sub

	''' <summary>
	''' Used by clicks and arrow keys; any lookup error is ignored, so the fields may keep their
	''' previous values.
	''' </summary>
	Private Sub LoadSelectedInsurance()
		On Error Resume Next

		If lsvItems.FocusedItem Is Nothing Then Exit Sub
		PopulateEdit()
	End Sub

	Private Sub lsvItems_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lsvItems.Click
		LoadSelectedInsurance()
	End Sub

	''' <summary>
	''' A double click behaves exactly like the Edit button.
	''' </summary>
	Private Sub lsvItems_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lsvItems.DoubleClick
		cmdEdit_Click(cmdEdit, New System.EventArgs())
	End Sub

	Private Sub lsvItems_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles lsvItems.KeyPress
		Dim KeyAscii As Short = Asc(eventArgs.KeyChar)

		eventArgs.KeyChar = Chr(KeyAscii)
		If KeyAscii = 0 Then eventArgs.Handled = True
	End Sub

	''' <summary>
	''' KeyUp runs after the focus has moved, so the newly focused row is loaded.
	''' </summary>
	Private Sub lsvItems_KeyUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles lsvItems.KeyUp
		Dim KeyCode As Short = eventArgs.KeyCode

		If KeyCode = System.Windows.Forms.Keys.Down Or KeyCode = System.Windows.Forms.Keys.Up Then
			LoadSelectedInsurance()
		End If
	End Sub

	''' <summary>
	''' Any header only toggles the order. With no ListViewItemSorter set, the ListView sorts by
	''' item text, so rows are always ordered by the Name column.
	''' </summary>
	Private Sub lsvItems_ColumnClick(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.ColumnClickEventArgs) Handles lsvItems.ColumnClick
		If lsvItems.Sorting = System.Windows.Forms.SortOrder.Ascending Then
			lsvItems.Sorting = System.Windows.Forms.SortOrder.Descending
		Else
			lsvItems.Sorting = System.Windows.Forms.SortOrder.Ascending
		End If
		lsvItems.Sort()
	End Sub

	''' <summary>
	''' The item positions are stored as PaidWhen values, so the order here must match PaidWhenEnum.
	''' </summary>
	Private Sub LoadCombo()

		cboPaidWhen.Items.Clear()
		cboPaidWhen.Items.Add("First Installment")
		cboPaidWhen.Items.Add("Spread in Installments")
		cboPaidWhen.Items.Add("Last Installment")
		cboPaidWhen.Items.Add("Period Installment")
		cboPaidWhen.Items.Add("Custom Installment")
	End Sub

	''' <summary>
	''' Rebuilds the list from scratch. A Loan passed in replaces the current one. The list is
	''' hidden while it fills, and DoEvents keeps the window responding for long collections. On any
	''' error the list is shown again, the cursor is restored, and the method exits without a
	''' message.
	''' </summary>
	Public Sub LoadData(Optional ByRef Loan As LoanEngineLiteNET.Loan = Nothing)
		Dim I As Short
		Dim itmX As System.Windows.Forms.ListViewItem
		Dim objInsurance As LoanEngineLiteNET.Insurance

		On Error GoTo ErrHandler

		If Not Loan Is Nothing Then
			mobjLoan = Loan
		End If

		If mobjLoan Is Nothing Then
			Exit Sub
		End If

		Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

		SetListView()
		lsvItems.Visible = False

		SetBoundaries()

		For Each objInsurance In mobjLoan.Insurances
			System.Windows.Forms.Application.DoEvents()
			PopulateLine(objInsurance)
		Next
		lsvItems.Sorting = System.Windows.Forms.SortOrder.Descending
		LoadSelectedInsurance()
		mobjLoan.Insurances.Refresh()

		SetOptions()

		Cursor.Current = System.Windows.Forms.Cursors.Default
		lsvItems.Visible = True
		Exit Sub

ErrHandler:
		lsvItems.Visible = True
		Cursor.Current = System.Windows.Forms.Cursors.Default
		Exit Sub

	End Sub

	''' <summary>
	''' A row gets the given key, or else the insurance's ItemKey; a blank ItemKey is first given a
	''' new GUID, so later Edit and Remove can find the item by key. A new row has only its text
	''' subitem, so the Insert branches add the premium (formatted by the loan) and paid-when
	''' columns.
	''' </summary>
	Private Sub PopulateLine(ByRef objInsurance As LoanEngineLiteNET.Insurance, Optional ByRef strKey As String = "")
		Dim objLVI As System.Windows.Forms.ListViewItem

		On Error GoTo ErrHandler

		objLVI = lsvItems.Items.Add(objInsurance.Name)
		objLVI.Text = objInsurance.Name
		If strKey = "" Then
			If objInsurance.ItemKey = "" Then
				objInsurance.ItemKey = GetGUID()
			End If
			objLVI.Name = objInsurance.ItemKey
		Else
			objLVI.Name = strKey
		End If
		If objLVI.SubItems.Count > 1 Then
			objLVI.SubItems.Item(1).Text = mobjLoan.FormatCurrencyOutput(objInsurance.Premium, False)
		Else
			objLVI.SubItems.Insert(1, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, mobjLoan.FormatCurrencyOutput(objInsurance.Premium, False)))
		End If
		If objLVI.SubItems.Count > 2 Then
			objLVI.SubItems.Item(2).Text = GetPaidWhenTranslation(objInsurance.PaidWhen)
		Else
			objLVI.SubItems.Insert(2, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, GetPaidWhenTranslation(objInsurance.PaidWhen)))
		End If
ErrHandler:
		On Error Resume Next
	End Sub

	''' <summary>
	''' Rewrites an existing row in place and keeps its key; when no row is given, it uses the
	''' focused row.
	''' </summary>
	Private Sub UpdateLine(ByRef objInsurance As LoanEngineLiteNET.Insurance, Optional ByRef itmX As System.Windows.Forms.ListViewItem = Nothing)

		On Error GoTo ErrHandler
		If itmX Is Nothing Then
			itmX = lsvItems.FocusedItem
		End If
		itmX.Text = objInsurance.Name
		If itmX.SubItems.Count > 1 Then
			itmX.SubItems.Item(1).Text = mobjLoan.FormatCurrencyOutput(objInsurance.Premium, False)
		Else
			itmX.SubItems.Insert(1, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, mobjLoan.FormatCurrencyOutput(objInsurance.Premium, False)))
		End If
		If itmX.SubItems.Count > 2 Then
			itmX.SubItems.Item(2).Text = GetPaidWhenTranslation(objInsurance.PaidWhen)
		Else
			itmX.SubItems.Insert(2, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, GetPaidWhenTranslation(objInsurance.PaidWhen)))
		End If
ErrHandler:
		On Error Resume Next
	End Sub

	''' <summary>
	''' Edit and Remove are enabled whenever the list has rows, whatever is selected; their handlers
	''' check the focused row themselves.
	''' </summary>
	Private Sub SetCommandButtons()

		With Me
			On Error Resume Next

			.cmdEdit.Enabled = (lsvItems.Items.Count > 0)
			.cmdMinus.Enabled = (lsvItems.Items.Count > 0)

		End With

	End Sub

	''' <summary>
	''' For example, a balloon loan with BalloonPeriod 24 gives 24 whatever its Periods value; a
	''' plain 36-period loan gives 36.
	''' </summary>
	Private Sub SetBoundaries()

		On Error GoTo ErrHandler

		If mobjLoan Is Nothing Then Exit Sub

		If mobjLoan.Balloon Then
			m_NumPeriods = mobjLoan.BalloonPeriod
		Else
			m_NumPeriods = mobjLoan.Periods
		End If

		If m_NumPeriods < 1 Then m_NumPeriods = 1
		If mobjLoan.Balloon Then
			If m_NumPeriods > mobjLoan.BalloonPeriod Then m_NumPeriods = mobjLoan.BalloonPeriod
		Else
			If m_NumPeriods > mobjLoan.Periods Then m_NumPeriods = mobjLoan.Periods
		End If

ErrHandler:
		On Error Resume Next
	End Sub

	''' <summary>
	''' Selecting index 0 (First Installment) and then calling SetOptions hides the periods and
	''' spread boxes again.
	''' </summary>
	Private Sub ClearEntry()
		On Error Resume Next
		cboItem.Text = ""
		cboPaidWhen.SelectedIndex = 0
		txtInsurance.Text = "0"
		txtPeriods.Text = "0"
		txtSpread.Text = "0"
		SetOptions()
	End Sub

	''' <summary>
	''' Val reads the leading number, so a blank box gives 0. With no paid-when selected, First
	''' Installment is stored. The new GUID is both the collection key and the ItemKey that
	''' PopulateLine puts on the row. LoadData then rebuilds the whole list rather than appending
	''' one row. On an error the insurance is not added and no message is shown.
	''' </summary>
	Public Sub AddInsurance()

		Dim objInsurance As LoanEngineLiteNET.Insurance

		On Error GoTo ErrHandler

		objInsurance = New LoanEngineLiteNET.Insurance
		With objInsurance
			If cboPaidWhen.SelectedIndex = -1 Then
				.PaidWhen = LoanEngineLiteNET.Loan.PaidWhenEnum.pawFirstInstallment
			Else
				.PaidWhen = cboPaidWhen.SelectedIndex
			End If
			.Name = Trim(cboItem.Text)
			.Premium = Val(txtInsurance.Text)
			.Period = Val(txtPeriods.Text)
			.Spread = Val(txtSpread.Text)
			.ItemKey = GetGUID()

		End With

		mobjLoan.Insurances.Add(objInsurance, objInsurance.ItemKey)
		LoadData()

ErrHandler:

	End Sub

	''' <summary>
	''' A row with a blank Name is removed from the collection by its list position; any other row
	''' is removed by its key.
	''' </summary>
	Public Sub RemoveInsurance()
		Dim lvsX As System.Windows.Forms.ListViewItem

		On Error Resume Next

		If lsvItems.FocusedItem Is Nothing Then Exit Sub

		For Each lvsX In lsvItems.Items
			If lvsX.Selected Then
				If lvsX.Name = "" Then
					mobjLoan.Insurances.Remove(lvsX.Index)
				Else
					mobjLoan.Insurances.Remove(lvsX.Name)
				End If
				lsvItems.Items.RemoveAt(lvsX.Index)
			End If
		Next

		lsvItems.Refresh()

	End Sub

	''' <summary>
	''' Builds a replacement object from the fields, carrying the row's key as ItemKey, and hands it
	''' to Amend with that key. The target is the focused row, whose insurance PopulateEdit put in the
	''' fields.
	''' </summary>
	Public Sub EditInsurance()

		Dim objInsurance As LoanEngineLiteNET.Insurance
		Dim itmX As System.Windows.Forms.ListViewItem

		On Error GoTo ErrHandler

		If lsvItems.FocusedItem Is Nothing Then Exit Sub
		objInsurance = New LoanEngineLiteNET.Insurance
		itmX = lsvItems.FocusedItem

		With objInsurance
			If cboPaidWhen.SelectedIndex = -1 Then
				.PaidWhen = LoanEngineLiteNET.Loan.PaidWhenEnum.pawFirstInstallment
			Else
				.PaidWhen = cboPaidWhen.SelectedIndex
			End If
			.Name = Trim(cboItem.Text)
			.Premium = Val(txtInsurance.Text)
			.Period = Val(txtPeriods.Text)
			.Spread = Val(txtSpread.Text)
			.ItemKey = itmX.Name
		End With

		mobjLoan.Insurances.Amend(objInsurance, itmX.Name)
		UpdateLine(objInsurance, itmX)
		SetOptions()

ErrHandler:
	End Sub

	Private Sub SetOptions()
		SetPaidWhen()
		SetCommandButtons()
	End Sub

	''' <summary>
	''' Looks up the stored insurance by the row's key, or by its position when the key is blank.
	''' Setting SelectedIndex first fires SetPaidWhen, whose default of 1 is then overwritten by the
	''' stored Period and Spread.
	''' </summary>
	Private Sub PopulateEdit()

		Dim objInsurance As LoanEngineLiteNET.Insurance

		On Error GoTo ErrHandler

		If lsvItems.FocusedItem Is Nothing Then Exit Sub
		If lsvItems.FocusedItem.Name = "" Then
			objInsurance = mobjLoan.Insurances.Item(lsvItems.FocusedItem.Index)
		Else
			objInsurance = mobjLoan.Insurances.Item(lsvItems.FocusedItem.Name)
		End If
		With objInsurance
			cboItem.Text = .Name
			cboPaidWhen.SelectedIndex = .PaidWhen
			txtInsurance.Text = CStr(.Premium)
			txtPeriods.Text = CStr(.Period)
			txtSpread.Text = CStr(.Spread)
		End With
ErrHandler:
	End Sub

	Public Sub CancelEdit()
		SetEdit(False)
	End Sub

	''' <summary>
	''' Only the entry fields and the apply and cancel ticks toggle. The reload tick and the Add,
	''' Edit and Remove buttons stay as they are. The parameter hides the Editing property inside
	''' this method.
	''' </summary>
	Public Sub SetEdit(Optional ByRef Editing As Boolean = True)
		If Editing = True Then
			cboItem.Enabled = True
			cboPaidWhen.Enabled = True
			txtInsurance.Enabled = True
			txtPeriods.Enabled = True
			txtSpread.Enabled = True
			cmdTick(1).Enabled = True
			cmdTick(2).Enabled = True
		Else
			cboItem.Enabled = False
			cboPaidWhen.Enabled = False
			txtInsurance.Enabled = False
			txtPeriods.Enabled = False
			txtSpread.Enabled = False
			cmdTick(1).Enabled = False
			cmdTick(2).Enabled = False
		End If
	End Sub

	''' <summary>
	''' The column order must match the subitem indexes 1 and 2 that PopulateLine and UpdateLine
	''' fill.
	''' </summary>
	Private Sub SetListView()
		lsvItems.Columns.Clear()
		lsvItems.Items.Clear()
		lsvItems.View = System.Windows.Forms.View.Details
		lsvItems.Columns.Add("Name", 150)
		lsvItems.Columns.Add("Premium", 100)
		lsvItems.Columns.Add("Paid When", 150)
	End Sub

	''' <summary>
	''' Refreshes the Edit and Remove button states on every key typed into the periods box.
	''' </summary>
	Private Sub txtPeriods_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPeriods.KeyPress
		Dim KeyAscii As Short = Asc(e.KeyChar)
		SetCommandButtons()
		e.KeyChar = Chr(KeyAscii)
		If KeyAscii = 0 Then e.Handled = True
	End Sub

End Class
