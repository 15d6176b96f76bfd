Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports LoanEngineLiteNET
''' <summary>
''' Keeps a loan's fees in a list view that mirrors the Fees collection of the assigned Loan. The
''' Load event only prepares columns and controls. The first Activated event calls LoadData, which
''' rebuilds the rows from the loan. The add and edit buttons unlock the entry fields through
''' SetEdit. Tick button 1 then saves through AddFee or EditFee, tick 2 locks the fields again and
''' tick 0 reloads the list. Each row's Name holds its fee's ItemKey, which is how edits and deletes
''' find the fee in the collection. Closing the window by hand hides it instead of disposing it, so
''' the caller can still read Cancelled and IsDirty.
''' </summary>
Friend Class frmFees
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Set only when the user closes the window; cmdClose hides the form without setting it.
	''' </summary>
	Private mblnCancelled As Boolean
	''' <summary>
	''' Set by add, edit, delete and tick 1 even when nothing ends up saved, and no code here clears
	''' it.
	''' </summary>
	Private mblnIsDirty As Boolean
	''' <summary>
	''' LoadData waits for the first Activated instead of running in Load, so a Loan assigned after
	''' construction but before the form is first shown is the one that gets listed.
	''' </summary>
	Private mblnFormLoad As Boolean
	''' <summary>
	''' Decides whether tick 1 calls EditFee (True) or AddFee (False).
	''' </summary>
	Private mblnEditing As Boolean

	Private m_NumPeriods As Long
	Private mobjLoan As LoanEngineLiteNET.Loan = Nothing
	Public Fees As New LoanEngineLiteNET.Fees
	Public LoanID As Integer

	Public ReadOnly Property Editing() As Boolean
		Get
			Editing = mblnEditing
		End Get
	End Property

	Public Property Loan() As LoanEngineLiteNET.Loan
		Get
			Loan = mobjLoan
		End Get
		Set(ByVal Value As LoanEngineLiteNET.Loan)
			mobjLoan = Value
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
	''' Activated fires every time the form regains focus, so the flag is cleared here to make the
	''' load happen once only.
	''' </summary>
	Private Sub frmFees_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
		If mblnFormLoad Then
			mblnFormLoad = False
			LoadData()
		End If
	End Sub
	Private Sub frmFees_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		mblnFormLoad = True
		Initialise()
	End Sub

	Private Sub Initialise()
		SetListView()
		LoadCombo()
		SetOptions()
		ClearEntry()
		SetEdit(False)
	End Sub

	''' <summary>
	''' A user close is cancelled and turned into Hide, which keeps the instance and its fee list
	''' usable; closes for other reasons go ahead as normal.
	''' </summary>
	Private Sub frmFees_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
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
	''' Compares the combo index straight with PaidWhenEnum values, so the item order in LoadCombo
	''' must follow the enum. pawPeriodInstallment shows Periods. pawCustomInstallment also shows Spread and
	''' renames Periods to Start Period. A blank or zero field is set to 1 (for example, 0 becomes
	''' 1). Any other choice hides both fields.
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
	Private Sub cboPaidWhen_KeyUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles cboPaidWhen.KeyUp
		SetPaidWhen()
	End Sub

	''' <summary>
	''' The editing flag is cleared before the fields are unlocked, so a later tick 1 adds a new fee
	''' instead of amending the selected one.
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
	''' Needs a focused row; PopulateEdit copies that fee into the fields before they are unlocked.
	''' </summary>
	Private Sub cmdEdit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdEdit.Click
		If lsvItems.FocusedItem Is Nothing Then
			Exit Sub
		End If
		mblnEditing = True
		PopulateEdit()
		SetEdit(True)
		mblnIsDirty = True
	End Sub

	''' <summary>
	''' Asks for confirmation first; RemoveFee then deletes every selected row, not only the focused
	''' one.
	''' </summary>
	Private Sub cmdMinus_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdMinus.Click
		Dim strMsg As String

		If lsvItems.FocusedItem Is Nothing Then
			Exit Sub
		End If

		strMsg = "Do you wish to Delete Selected Fee"
		If MsgBox(strMsg, MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then
			Exit Sub
		End If
		mblnEditing = False
		RemoveFee()
		mblnIsDirty = True
	End Sub

	''' <summary>
	''' Button index 0 reloads from the loan, 1 saves and 2 cancels, as set by SetIndex in the
	''' designer.
	''' </summary>
	Private Sub cmdTick_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdTick.Click
		Dim Index As Short = cmdTick.GetIndex(eventSender)
		Select Case Index
			Case 0
				LoadData()
			Case 1
				' Val of an empty string is 0, so an untouched entry does nothing. A zero fee with
				' a Paid When choice is never saved either, but the fields stay unlocked and the
				' form is still marked dirty.
				If cboPaidWhen.SelectedIndex = -1 And Val(txtFee.Text) = 0 Then
					Exit Sub
				End If
				If Val(txtFee.Text) <> 0 Then
					If Not Editing Then
						AddFee()
					Else
						EditFee()
					End If
					SetEdit(False)
				End If
				mblnIsDirty = True
			Case 2
				CancelEdit()
		End Select
	End Sub

	''' <summary>
	''' On Error Resume Next means a row whose key is missing from the collection leaves the fields
	''' unchanged.
	''' </summary>
	Private Sub LoadSelectedFee()
		On Error Resume Next

		If lsvItems.FocusedItem Is Nothing Then
			Exit Sub
		End If
		PopulateEdit()

	End Sub

	Private Sub lsvItems_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lsvItems.Click
		LoadSelectedFee()
	End Sub

	Private Sub lsvItems_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lsvItems.DoubleClick
		cmdEdit_Click(cmdEdit, New System.EventArgs())
	End Sub

	''' <summary>
	''' The character goes through Asc and Chr unchanged; only a null character is marked handled.
	''' </summary>
	Private Sub lsvItems_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles lsvItems.KeyPress
		Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
		eventArgs.KeyChar = Chr(KeyAscii)
		If KeyAscii = 0 Then
			eventArgs.Handled = True
		End If
	End Sub
	Private Sub lsvItems_KeyUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles lsvItems.KeyUp
		Dim KeyCode As Short = eventArgs.KeyCode
		If KeyCode = System.Windows.Forms.Keys.Down Or KeyCode = System.Windows.Forms.Keys.Up Then
			LoadSelectedFee()
		End If
	End Sub

	''' <summary>
	''' With no ListViewItemSorter set, the sort compares item text, which is the Name column. Any
	''' column header therefore flips the order of the names.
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
	''' A Paid When value is this list's index cast to PaidWhenEnum, so the order here sets the
	''' value stored on each fee.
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
	''' A loan passed in replaces the current one. With no loan at all, nothing is loaded. Columns
	''' and rows are rebuilt from scratch while the list is hidden, and any error jumps to the
	''' handler that shows the list again and resets the cursor.
	''' </summary>
	Public Sub LoadData(Optional ByRef Loan As LoanEngineLiteNET.Loan = Nothing)
		Dim objFee As LoanEngineLiteNET.Fee

		On Error GoTo LocalError
		If Not Loan Is Nothing Then
			mobjLoan = Loan
		End If
		If mobjLoan Is Nothing Then Exit Sub

		Cursor.Current = Cursors.WaitCursor

		SetListView()
		lsvItems.Visible = False

		SetBoundaries()
		For Each objFee In mobjLoan.Fees
			' Lets the window process messages between rows while a long fee list is filled.
			System.Windows.Forms.Application.DoEvents()
			PopulateLine(objFee)
		Next objFee

		' Setting Sorting sorts the rows right away, descending by name.
		lsvItems.Sorting = System.Windows.Forms.SortOrder.Descending
		LoadSelectedFee()
		mobjLoan.Fees.Refresh()

		SetOptions()

		Cursor.Current = Cursors.Default
		lsvItems.Visible = True
		Exit Sub
LocalError:
		lsvItems.Visible = True
		Cursor.Current = Cursors.Default
	End Sub

	''' <summary>
	''' A fee with no ItemKey gets a new GUID written back onto the fee object, so later lookups by
	''' the row's Name match the collection. A non-empty strKey overrides the fee's key for the row.
	''' </summary>
	Private Sub PopulateLine(ByRef objFee As LoanEngineLiteNET.Fee, Optional ByRef strKey As String = "")
		Dim itmX As System.Windows.Forms.ListViewItem

		On Error GoTo LocalError

		itmX = lsvItems.Items.Add(objFee.Name)
		itmX.Text = objFee.Name

		If strKey = "" Then
			If objFee.ItemKey = "" Then
				objFee.ItemKey = GetGUID()
			End If
			itmX.Name = objFee.ItemKey
		Else
			itmX.Name = strKey
		End If

		' A newly added item has only its text subitem, so the first time through, Insert adds the
		' Charge and Paid When cells at positions 1 and 2.
		If itmX.SubItems.Count > 1 Then
			itmX.SubItems(1).Text = mobjLoan.FormatCurrencyOutput(objFee.Charge, False)
		Else
			itmX.SubItems.Insert(1, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, mobjLoan.FormatCurrencyOutput(objFee.Charge, False)))
		End If
		If itmX.SubItems.Count > 2 Then
			itmX.SubItems(2).Text = GetPaidWhenTranslation(objFee.PaidWhen)
		Else
			itmX.SubItems.Insert(2, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, GetPaidWhenTranslation(objFee.PaidWhen)))
		End If

' Success also falls through to this label, so it marks the end of the method rather than an error
' path only.
LocalError:
		On Error Resume Next

	End Sub

	''' <summary>
	''' With no item given, the focused row is updated.
	''' </summary>
	Private Sub UpdateLine(ByRef objFee As LoanEngineLiteNET.Fee, Optional ByRef itmX As System.Windows.Forms.ListViewItem = Nothing)
		On Error GoTo LocalError
		If itmX Is Nothing Then
			itmX = lsvItems.FocusedItem
		End If
		itmX.Text = objFee.Name

		If itmX.SubItems.Count > 1 Then
			itmX.SubItems(1).Text = mobjLoan.FormatCurrencyOutput(objFee.Charge, False)
		Else
			itmX.SubItems.Insert(1, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, mobjLoan.FormatCurrencyOutput(objFee.Charge, False)))
		End If
		If itmX.SubItems.Count > 2 Then
			itmX.SubItems(2).Text = GetPaidWhenTranslation(objFee.PaidWhen)
		Else
			itmX.SubItems.Insert(2, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, GetPaidWhenTranslation(objFee.PaidWhen)))
		End If

LocalError:
		On Error Resume Next

	End Sub

	''' <summary>
	''' Both buttons depend only on there being rows, not on a selection; their handlers check
	''' FocusedItem themselves.
	''' </summary>
	Private Sub SetCommandButtons()
		On Error Resume Next
		With Me
			.cmdEdit.Enabled = (lsvItems.Items.Count > 0)
			.cmdMinus.Enabled = (lsvItems.Items.Count > 0)
		End With
	End Sub

	''' <summary>
	''' Uses BalloonPeriod for balloon loans and Periods otherwise.
	''' </summary>
	Private Sub SetBoundaries()
		On Error GoTo LocalError

		If mobjLoan Is Nothing Then Exit Sub

		If mobjLoan.Balloon Then
			m_NumPeriods = mobjLoan.BalloonPeriod
		Else
			m_NumPeriods = mobjLoan.Periods
		End If

		If m_NumPeriods < 1 Then
			m_NumPeriods = 1
		End If

		If mobjLoan.Balloon Then
			If m_NumPeriods > mobjLoan.BalloonPeriod Then
				m_NumPeriods = mobjLoan.BalloonPeriod
			End If
		Else
			If m_NumPeriods > mobjLoan.Periods Then
				m_NumPeriods = mobjLoan.Periods
			End If
		End If
LocalError:
		On Error Resume Next
	End Sub

	''' <summary>
	''' Index 0 is the first Paid When choice, so the SetOptions call hides the period and spread
	''' fields again.
	''' </summary>
	Private Sub ClearEntry()
		On Error Resume Next
		cboItem.Text = ""
		cboPaidWhen.SelectedIndex = 0
		txtFee.Text = "0"
		txtPeriods.Text = "0"
		txtSpread.Text = "0"
		SetOptions()
	End Sub

	''' <summary>
	''' Val reads only the leading number (for example "12.5x" gives 12.5), and periods and spread
	''' are rounded to whole numbers. The new GUID is both the fee's ItemKey and its collection key.
	''' The list is then rebuilt from the loan, so the new row picks up that key. Errors leave the
	''' form unchanged without a message.
	''' </summary>
	Public Sub AddFee()
		Dim objFee As New LoanEngineLiteNET.Fee

		On Error GoTo LocalError

		With objFee
			' With no choice made, Paid When falls back to the first enum value.
			If cboPaidWhen.SelectedIndex = -1 Then .PaidWhen = LoanEngineLiteNET.Loan.PaidWhenEnum.pawFirstInstallment Else .PaidWhen = cboPaidWhen.SelectedIndex
			.Name = Trim(cboItem.Text)
			.Charge = Val(txtFee.Text)
			.Period = Val(txtPeriods.Text)
			.Spread = Val(txtSpread.Text)
			.ItemKey = GetGUID()
		End With

		mobjLoan.Fees.Add(objFee, objFee.ItemKey)
		LoadData()
LocalError:

	End Sub

	''' <summary>
	''' A row with a key is removed from the collection by that key. A row without a key is removed
	''' by its list position, which matches the collection order only when the rows have not been
	''' re-sorted.
	''' </summary>
	Public Sub RemoveFee()
		On Error Resume Next
		Dim itm As System.Windows.Forms.ListViewItem

		If lsvItems.FocusedItem Is Nothing Then Exit Sub

		For Each itm In lsvItems.Items
			If itm.Selected Then
				If itm.Name = "" Then
					mobjLoan.Fees.Remove(itm.Index)
				Else
					mobjLoan.Fees.Remove(itm.Name)
				End If
				lsvItems.Items.RemoveAt(itm.Index)
			End If
		Next itm

		lsvItems.Refresh()
	End Sub

	''' <summary>
	''' The target is the focused row, whose fee PopulateEdit put in the fields. Its key is copied onto
	''' a new Fee that Amend uses to replace the stored entry. Only that row is redrawn; the list is not
	''' reloaded.
	''' </summary>
	Public Sub EditFee()
		Dim objFee As New LoanEngineLiteNET.Fee
		Dim itmX As System.Windows.Forms.ListViewItem

		On Error GoTo LocalError

		If lsvItems.FocusedItem Is Nothing Then
			Exit Sub
		End If
		itmX = lsvItems.FocusedItem

		With objFee
			If cboPaidWhen.SelectedIndex = -1 Then .PaidWhen = LoanEngineLiteNET.Loan.PaidWhenEnum.pawFirstInstallment Else .PaidWhen = cboPaidWhen.SelectedIndex
			.Name = Trim(cboItem.Text)
			.Charge = Val(txtFee.Text)
			.Period = Val(txtPeriods.Text)
			.Spread = Val(txtSpread.Text)
			.ItemKey = itmX.Name
		End With

		mobjLoan.Fees.Amend(objFee, itmX.Name)
		UpdateLine(objFee, itmX)
		SetOptions()
LocalError:

	End Sub

	Private Sub SetOptions()
		SetPaidWhen()
		SetCommandButtons()
	End Sub

	''' <summary>
	''' Setting SelectedIndex triggers SetPaidWhen, which may put 1 into blank fields. The fee's own
	''' Period and Spread are assigned after that, so they are the values that remain.
	''' </summary>
	Private Sub PopulateEdit()
		Dim objFee As LoanEngineLiteNET.Fee

		On Error GoTo LocalError

		If lsvItems.FocusedItem Is Nothing Then
			Exit Sub
		End If
		If lsvItems.FocusedItem.Name = "" Then
			objFee = mobjLoan.Fees.Item(lsvItems.FocusedItem.Index)
		Else
			objFee = mobjLoan.Fees.Item(lsvItems.FocusedItem.Name)
		End If

		With objFee
			cboItem.Text = .Name
			cboPaidWhen.SelectedIndex = .PaidWhen
			txtFee.Text = CStr(.Charge)
			txtPeriods.Text = CStr(.Period)
			txtSpread.Text = CStr(.Spread)
		End With

LocalError:
	End Sub

	Public Sub CancelEdit()
		SetEdit(False)
	End Sub

	''' <summary>
	''' The parameter hides the Editing property inside this method. Tick 0 and the add, edit and
	''' delete buttons are never changed here.
	''' </summary>
	Public Sub SetEdit(Optional ByRef Editing As Boolean = True)
		If Editing Then
			cboItem.Enabled = True
			cboPaidWhen.Enabled = True
			txtFee.Enabled = True
			txtPeriods.Enabled = True
			txtSpread.Enabled = True
			cmdTick.Item(1).Enabled = True
			cmdTick.Item(2).Enabled = True
		Else
			cboItem.Enabled = False
			cboPaidWhen.Enabled = False
			txtFee.Enabled = False
			txtPeriods.Enabled = False
			txtSpread.Enabled = False
			cmdTick.Item(1).Enabled = False
			cmdTick.Item(2).Enabled = False
		End If
	End Sub

	''' <summary>
	''' PopulateLine and UpdateLine write the charge to subitem 1 and Paid When to subitem 2, so
	''' they depend on this column order.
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
	''' Re-checks the edit and delete buttons on each key press; the character itself passes through
	''' unchanged.
	''' </summary>
	Private Sub txtPeriods_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPeriods.KeyPress
		Dim KeyAscii As Short = Asc(e.KeyChar)
		SetCommandButtons()
		e.KeyChar = Chr(KeyAscii)
		If KeyAscii = 0 Then
			e.Handled = True
		End If
	End Sub

End Class
