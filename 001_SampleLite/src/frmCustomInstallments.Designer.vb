<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCustomInstallments
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Public WithEvents lsvItems As System.Windows.Forms.ListView
    Public WithEvents fraInstallment As System.Windows.Forms.GroupBox
    Public WithEvents lblPeriod As System.Windows.Forms.Label
    Public WithEvents lblAmount As System.Windows.Forms.Label
    Public WithEvents lblName As System.Windows.Forms.Label
    Public WithEvents txtName As System.Windows.Forms.TextBox
    Public WithEvents cmdAdd As System.Windows.Forms.Button
    Public WithEvents cmdMinus As System.Windows.Forms.Button
    Public WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents txtPeriod As System.Windows.Forms.NumericUpDown
    Friend WithEvents txtAmount As System.Windows.Forms.NumericUpDown
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lsvItems = New System.Windows.Forms.ListView
        Me.fraInstallment = New System.Windows.Forms.GroupBox
        Me.lblPeriod = New System.Windows.Forms.Label
        Me.lblAmount = New System.Windows.Forms.Label
        Me.lblName = New System.Windows.Forms.Label
        Me.txtPeriod = New System.Windows.Forms.NumericUpDown
        Me.txtAmount = New System.Windows.Forms.NumericUpDown
        Me.txtName = New System.Windows.Forms.TextBox
        Me.cmdAdd = New System.Windows.Forms.Button
        Me.cmdMinus = New System.Windows.Forms.Button
        Me.cmdClose = New System.Windows.Forms.Button
        Me.fraInstallment.SuspendLayout()
        CType(Me.txtPeriod, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtAmount, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lsvItems
        '
        Me.lsvItems.Columns.Add("Period", 60)
        Me.lsvItems.Columns.Add("Amount", 100)
        Me.lsvItems.Columns.Add("Due Date", 90)
        Me.lsvItems.Columns.Add("Name", 100)
        Me.lsvItems.FullRowSelect = True
        Me.lsvItems.HideSelection = False
        Me.lsvItems.Location = New System.Drawing.Point(2, 0)
        Me.lsvItems.MultiSelect = False
        Me.lsvItems.Name = "lsvItems"
        Me.lsvItems.Size = New System.Drawing.Size(370, 180)
        Me.lsvItems.TabIndex = 0
        Me.lsvItems.View = System.Windows.Forms.View.Details
        '
        'fraInstallment
        '
        Me.fraInstallment.Controls.Add(Me.lblPeriod)
        Me.fraInstallment.Controls.Add(Me.txtPeriod)
        Me.fraInstallment.Controls.Add(Me.lblAmount)
        Me.fraInstallment.Controls.Add(Me.txtAmount)
        Me.fraInstallment.Controls.Add(Me.lblName)
        Me.fraInstallment.Controls.Add(Me.txtName)
        Me.fraInstallment.Controls.Add(Me.cmdAdd)
        Me.fraInstallment.Controls.Add(Me.cmdMinus)
        Me.fraInstallment.Controls.Add(Me.cmdClose)
        Me.fraInstallment.Location = New System.Drawing.Point(2, 184)
        Me.fraInstallment.Name = "fraInstallment"
        Me.fraInstallment.Size = New System.Drawing.Size(370, 100)
        Me.fraInstallment.TabIndex = 1
        Me.fraInstallment.TabStop = False
        '
        'lblPeriod
        '
        Me.lblPeriod.Location = New System.Drawing.Point(10, 18)
        Me.lblPeriod.Name = "lblPeriod"
        Me.lblPeriod.Size = New System.Drawing.Size(100, 17)
        Me.lblPeriod.Text = "Period:"
        '
        'txtPeriod
        '
        Me.txtPeriod.Location = New System.Drawing.Point(112, 16)
        Me.txtPeriod.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.txtPeriod.Name = "txtPeriod"
        Me.txtPeriod.Size = New System.Drawing.Size(99, 20)
        Me.txtPeriod.TabIndex = 1
        '
        'lblAmount
        '
        Me.lblAmount.Location = New System.Drawing.Point(10, 44)
        Me.lblAmount.Name = "lblAmount"
        Me.lblAmount.Size = New System.Drawing.Size(100, 17)
        Me.lblAmount.Text = "Amount:"
        '
        'txtAmount
        '
        Me.txtAmount.DecimalPlaces = 2
        Me.txtAmount.Location = New System.Drawing.Point(112, 42)
        Me.txtAmount.Maximum = New Decimal(New Integer() {10000000, 0, 0, 0})
        Me.txtAmount.Name = "txtAmount"
        Me.txtAmount.Size = New System.Drawing.Size(134, 20)
        Me.txtAmount.TabIndex = 2
        '
        'lblName
        '
        Me.lblName.Location = New System.Drawing.Point(10, 70)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(100, 17)
        Me.lblName.Text = "Name:"
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(112, 68)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(134, 20)
        Me.txtName.TabIndex = 3
        '
        'cmdAdd
        '
        Me.cmdAdd.Location = New System.Drawing.Point(260, 16)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.Size = New System.Drawing.Size(21, 21)
        Me.cmdAdd.TabIndex = 4
        Me.cmdAdd.Text = "+"
        '
        'cmdMinus
        '
        Me.cmdMinus.Location = New System.Drawing.Point(284, 16)
        Me.cmdMinus.Name = "cmdMinus"
        Me.cmdMinus.Size = New System.Drawing.Size(21, 21)
        Me.cmdMinus.TabIndex = 5
        Me.cmdMinus.Text = "-"
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(284, 66)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(77, 23)
        Me.cmdClose.TabIndex = 6
        Me.cmdClose.Text = "Close"
        '
        'frmCustomInstallments
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(375, 288)
        Me.Controls.Add(Me.fraInstallment)
        Me.Controls.Add(Me.lsvItems)
        Me.Name = "frmCustomInstallments"
        Me.Text = "Custom Installments"
        Me.fraInstallment.ResumeLayout(False)
        Me.fraInstallment.PerformLayout()
        CType(Me.txtPeriod, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtAmount, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
