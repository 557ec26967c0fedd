<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAlerts
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GroupBox7 = New System.Windows.Forms.GroupBox()
        Me.cboAlertTypeOnDataManagerError = New System.Windows.Forms.ComboBox()
        Me.Label108 = New System.Windows.Forms.Label()
        Me.cboAlertTypeOnRFIDError = New System.Windows.Forms.ComboBox()
        Me.Label103 = New System.Windows.Forms.Label()
        Me.cboAlertTypeOnMuster = New System.Windows.Forms.ComboBox()
        Me.Label102 = New System.Windows.Forms.Label()
        Me.Label142 = New System.Windows.Forms.Label()
        Me.nudSendEmailIfNotSeen = New System.Windows.Forms.NumericUpDown()
        Me.Label143 = New System.Windows.Forms.Label()
        Me.nudMaxTimeToHoldEmail = New System.Windows.Forms.NumericUpDown()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cboAlertTypeOnPanic = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox7.SuspendLayout()
        CType(Me.nudSendEmailIfNotSeen, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMaxTimeToHoldEmail, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel3.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox7
        '
        Me.GroupBox7.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox7.Controls.Add(Me.cboAlertTypeOnPanic)
        Me.GroupBox7.Controls.Add(Me.Label1)
        Me.GroupBox7.Controls.Add(Me.cboAlertTypeOnDataManagerError)
        Me.GroupBox7.Controls.Add(Me.Label108)
        Me.GroupBox7.Controls.Add(Me.cboAlertTypeOnRFIDError)
        Me.GroupBox7.Controls.Add(Me.Label103)
        Me.GroupBox7.Controls.Add(Me.cboAlertTypeOnMuster)
        Me.GroupBox7.Controls.Add(Me.Label102)
        Me.GroupBox7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!)
        Me.GroupBox7.Location = New System.Drawing.Point(4, 3)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(718, 163)
        Me.GroupBox7.TabIndex = 213
        Me.GroupBox7.TabStop = False
        Me.GroupBox7.Text = "Alerts to Use"
        '
        'cboAlertTypeOnDataManagerError
        '
        Me.cboAlertTypeOnDataManagerError.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAlertTypeOnDataManagerError.FormattingEnabled = True
        Me.cboAlertTypeOnDataManagerError.Location = New System.Drawing.Point(11, 117)
        Me.cboAlertTypeOnDataManagerError.Name = "cboAlertTypeOnDataManagerError"
        Me.cboAlertTypeOnDataManagerError.Size = New System.Drawing.Size(185, 24)
        Me.cboAlertTypeOnDataManagerError.TabIndex = 130
        '
        'Label108
        '
        Me.Label108.AutoSize = True
        Me.Label108.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label108.Location = New System.Drawing.Point(8, 98)
        Me.Label108.Name = "Label108"
        Me.Label108.Size = New System.Drawing.Size(126, 16)
        Me.Label108.TabIndex = 2
        Me.Label108.Text = "Data Manager Alert:"
        '
        'cboAlertTypeOnRFIDError
        '
        Me.cboAlertTypeOnRFIDError.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAlertTypeOnRFIDError.FormattingEnabled = True
        Me.cboAlertTypeOnRFIDError.Location = New System.Drawing.Point(240, 38)
        Me.cboAlertTypeOnRFIDError.Name = "cboAlertTypeOnRFIDError"
        Me.cboAlertTypeOnRFIDError.Size = New System.Drawing.Size(185, 24)
        Me.cboAlertTypeOnRFIDError.TabIndex = 120
        '
        'Label103
        '
        Me.Label103.AutoSize = True
        Me.Label103.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label103.Location = New System.Drawing.Point(237, 19)
        Me.Label103.Name = "Label103"
        Me.Label103.Size = New System.Drawing.Size(103, 16)
        Me.Label103.TabIndex = 2
        Me.Label103.Text = "RFID Error Alert:"
        '
        'cboAlertTypeOnMuster
        '
        Me.cboAlertTypeOnMuster.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAlertTypeOnMuster.FormattingEnabled = True
        Me.cboAlertTypeOnMuster.Location = New System.Drawing.Point(9, 38)
        Me.cboAlertTypeOnMuster.Name = "cboAlertTypeOnMuster"
        Me.cboAlertTypeOnMuster.Size = New System.Drawing.Size(185, 24)
        Me.cboAlertTypeOnMuster.TabIndex = 110
        '
        'Label102
        '
        Me.Label102.AutoSize = True
        Me.Label102.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label102.Location = New System.Drawing.Point(9, 19)
        Me.Label102.Name = "Label102"
        Me.Label102.Size = New System.Drawing.Size(135, 16)
        Me.Label102.TabIndex = 0
        Me.Label102.Text = "Alert Type On Muster:"
        '
        'Label142
        '
        Me.Label142.AutoSize = True
        Me.Label142.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!)
        Me.Label142.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label142.Location = New System.Drawing.Point(9, 24)
        Me.Label142.Name = "Label142"
        Me.Label142.Size = New System.Drawing.Size(162, 16)
        Me.Label142.TabIndex = 189
        Me.Label142.Text = "Send Email If Not Seen (s)"
        Me.Label142.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'nudSendEmailIfNotSeen
        '
        Me.nudSendEmailIfNotSeen.Location = New System.Drawing.Point(200, 22)
        Me.nudSendEmailIfNotSeen.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudSendEmailIfNotSeen.Name = "nudSendEmailIfNotSeen"
        Me.nudSendEmailIfNotSeen.Size = New System.Drawing.Size(51, 22)
        Me.nudSendEmailIfNotSeen.TabIndex = 193
        Me.nudSendEmailIfNotSeen.Value = New Decimal(New Integer() {140, 0, 0, 0})
        '
        'Label143
        '
        Me.Label143.AutoSize = True
        Me.Label143.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!)
        Me.Label143.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label143.Location = New System.Drawing.Point(9, 51)
        Me.Label143.Name = "Label143"
        Me.Label143.Size = New System.Drawing.Size(167, 16)
        Me.Label143.TabIndex = 190
        Me.Label143.Text = "Max Time to Hold Email (s)"
        Me.Label143.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'nudMaxTimeToHoldEmail
        '
        Me.nudMaxTimeToHoldEmail.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nudMaxTimeToHoldEmail.Location = New System.Drawing.Point(200, 51)
        Me.nudMaxTimeToHoldEmail.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudMaxTimeToHoldEmail.Name = "nudMaxTimeToHoldEmail"
        Me.nudMaxTimeToHoldEmail.Size = New System.Drawing.Size(58, 22)
        Me.nudMaxTimeToHoldEmail.TabIndex = 150
        Me.nudMaxTimeToHoldEmail.Value = New Decimal(New Integer() {300, 0, 0, 0})
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.GroupBox7)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel3.Location = New System.Drawing.Point(0, 0)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(725, 169)
        Me.Panel3.TabIndex = 215
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.Label142)
        Me.GroupBox1.Controls.Add(Me.nudSendEmailIfNotSeen)
        Me.GroupBox1.Controls.Add(Me.nudMaxTimeToHoldEmail)
        Me.GroupBox1.Controls.Add(Me.Label143)
        Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!)
        Me.GroupBox1.Location = New System.Drawing.Point(0, 182)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(718, 81)
        Me.GroupBox1.TabIndex = 214
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Alert Processing"
        '
        'cboAlertTypeOnPanic
        '
        Me.cboAlertTypeOnPanic.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAlertTypeOnPanic.FormattingEnabled = True
        Me.cboAlertTypeOnPanic.Location = New System.Drawing.Point(237, 117)
        Me.cboAlertTypeOnPanic.Name = "cboAlertTypeOnPanic"
        Me.cboAlertTypeOnPanic.Size = New System.Drawing.Size(185, 24)
        Me.cboAlertTypeOnPanic.TabIndex = 132
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label1.Location = New System.Drawing.Point(237, 98)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(74, 16)
        Me.Label1.TabIndex = 131
        Me.Label1.Text = "Panic Alert:"
        '
        'frmAlerts
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(725, 339)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Panel3)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmAlerts"
        Me.Text = "frmAlerts"
        Me.GroupBox7.ResumeLayout(False)
        Me.GroupBox7.PerformLayout()
        CType(Me.nudSendEmailIfNotSeen, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMaxTimeToHoldEmail, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel3.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox7 As GroupBox
    Private WithEvents Label142 As Label
    Friend WithEvents nudSendEmailIfNotSeen As NumericUpDown
    Private WithEvents Label143 As Label
    Friend WithEvents nudMaxTimeToHoldEmail As NumericUpDown
    Friend WithEvents cboAlertTypeOnDataManagerError As ComboBox
    Friend WithEvents Label108 As Label
    Friend WithEvents cboAlertTypeOnRFIDError As ComboBox
    Friend WithEvents Label103 As Label
    Friend WithEvents cboAlertTypeOnMuster As ComboBox
    Friend WithEvents Label102 As Label
    Friend WithEvents Panel3 As Panel
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents cboAlertTypeOnPanic As ComboBox
    Friend WithEvents Label1 As Label
End Class
