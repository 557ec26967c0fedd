Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRdPanicAlertSettings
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
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.PanelEnablePanicAlert = New System.Windows.Forms.Panel()
        Me.chkEnablePanicAlert = New System.Windows.Forms.CheckBox()
        Me.gbPanicButtons = New System.Windows.Forms.GroupBox()
        Me.chkF6 = New System.Windows.Forms.CheckBox()
        Me.chkF5 = New System.Windows.Forms.CheckBox()
        Me.chkF4 = New System.Windows.Forms.CheckBox()
        Me.chkF2 = New System.Windows.Forms.CheckBox()
        Me.chkF3 = New System.Windows.Forms.CheckBox()
        Me.chkF1 = New System.Windows.Forms.CheckBox()
        Me.gbPanicButtonSettings = New System.Windows.Forms.GroupBox()
        Me.chkSetLimitForPanicAlerts = New System.Windows.Forms.CheckBox()
        Me.nudPanicAlertTiggerInterval = New System.Windows.Forms.NumericUpDown()
        Me.chkConfirmPanicBeforeSending = New System.Windows.Forms.CheckBox()
        Me.lblPanicInterval = New System.Windows.Forms.Label()
        Me.chkConfirmPanicAfterSending = New System.Windows.Forms.CheckBox()
        Me.nudMaxPanicAlerts = New System.Windows.Forms.NumericUpDown()
        Me.chkAll = New System.Windows.Forms.CheckBox()
        Me.lblNumberOfPanicAlerts = New System.Windows.Forms.Label()
        Me.chkVibrate = New System.Windows.Forms.CheckBox()
        Me.chkOnScreenButton = New System.Windows.Forms.CheckBox()
        Me.lblPanicTriggerCount = New System.Windows.Forms.Label()
        Me.lblPanicTriggerText = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.PanelEnablePanicAlert.SuspendLayout()
        Me.gbPanicButtons.SuspendLayout()
        Me.gbPanicButtonSettings.SuspendLayout()
        CType(Me.nudPanicAlertTiggerInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMaxPanicAlerts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.PanelEnablePanicAlert)
        Me.FlowLayoutPanel1.Controls.Add(Me.gbPanicButtons)
        Me.FlowLayoutPanel1.Controls.Add(Me.gbPanicButtonSettings)
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(3, 16)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(496, 547)
        Me.FlowLayoutPanel1.TabIndex = 129
        '
        'PanelEnablePanicAlert
        '
        Me.PanelEnablePanicAlert.Controls.Add(Me.chkEnablePanicAlert)
        Me.PanelEnablePanicAlert.Location = New System.Drawing.Point(2, 2)
        Me.PanelEnablePanicAlert.Margin = New System.Windows.Forms.Padding(2)
        Me.PanelEnablePanicAlert.Name = "PanelEnablePanicAlert"
        Me.PanelEnablePanicAlert.Size = New System.Drawing.Size(466, 32)
        Me.PanelEnablePanicAlert.TabIndex = 5
        '
        'chkEnablePanicAlert
        '
        Me.chkEnablePanicAlert.AutoSize = True
        Me.chkEnablePanicAlert.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnablePanicAlert.Location = New System.Drawing.Point(7, 7)
        Me.chkEnablePanicAlert.Name = "chkEnablePanicAlert"
        Me.chkEnablePanicAlert.Size = New System.Drawing.Size(113, 17)
        Me.chkEnablePanicAlert.TabIndex = 10
        Me.chkEnablePanicAlert.Text = "Enable Panic Alert"
        Me.chkEnablePanicAlert.UseVisualStyleBackColor = True
        '
        'gbPanicButtons
        '
        Me.gbPanicButtons.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.gbPanicButtons.Controls.Add(Me.chkF6)
        Me.gbPanicButtons.Controls.Add(Me.lblPanicTriggerText)
        Me.gbPanicButtons.Controls.Add(Me.chkF5)
        Me.gbPanicButtons.Controls.Add(Me.chkF4)
        Me.gbPanicButtons.Controls.Add(Me.chkF2)
        Me.gbPanicButtons.Controls.Add(Me.chkF3)
        Me.gbPanicButtons.Controls.Add(Me.chkF1)
        Me.gbPanicButtons.Location = New System.Drawing.Point(3, 39)
        Me.gbPanicButtons.Name = "gbPanicButtons"
        Me.gbPanicButtons.Size = New System.Drawing.Size(465, 141)
        Me.gbPanicButtons.TabIndex = 1
        Me.gbPanicButtons.TabStop = False
        Me.gbPanicButtons.Text = "Handheld Panic Buttons "
        '
        'chkF6
        '
        Me.chkF6.AutoSize = True
        Me.chkF6.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkF6.Location = New System.Drawing.Point(6, 90)
        Me.chkF6.Name = "chkF6"
        Me.chkF6.Size = New System.Drawing.Size(130, 17)
        Me.chkF6.TabIndex = 8
        Me.chkF6.Text = "Right Side Button (F6)"
        Me.chkF6.UseVisualStyleBackColor = True
        '
        'chkF5
        '
        Me.chkF5.AutoSize = True
        Me.chkF5.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkF5.Location = New System.Drawing.Point(6, 67)
        Me.chkF5.Name = "chkF5"
        Me.chkF5.Size = New System.Drawing.Size(123, 17)
        Me.chkF5.TabIndex = 7
        Me.chkF5.Text = "Left Side Button (F5)"
        Me.chkF5.UseVisualStyleBackColor = True
        '
        'chkF4
        '
        Me.chkF4.AutoSize = True
        Me.chkF4.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkF4.Location = New System.Drawing.Point(50, 45)
        Me.chkF4.Name = "chkF4"
        Me.chkF4.Size = New System.Drawing.Size(38, 17)
        Me.chkF4.TabIndex = 5
        Me.chkF4.Text = "F4"
        Me.chkF4.UseVisualStyleBackColor = True
        '
        'chkF2
        '
        Me.chkF2.AutoSize = True
        Me.chkF2.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkF2.Location = New System.Drawing.Point(50, 21)
        Me.chkF2.Name = "chkF2"
        Me.chkF2.Size = New System.Drawing.Size(38, 17)
        Me.chkF2.TabIndex = 4
        Me.chkF2.Text = "F2"
        Me.chkF2.UseVisualStyleBackColor = True
        '
        'chkF3
        '
        Me.chkF3.AutoSize = True
        Me.chkF3.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkF3.Location = New System.Drawing.Point(6, 45)
        Me.chkF3.Name = "chkF3"
        Me.chkF3.Size = New System.Drawing.Size(38, 17)
        Me.chkF3.TabIndex = 1
        Me.chkF3.Text = "F3"
        Me.chkF3.UseVisualStyleBackColor = True
        '
        'chkF1
        '
        Me.chkF1.AutoSize = True
        Me.chkF1.Checked = True
        Me.chkF1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkF1.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkF1.Location = New System.Drawing.Point(6, 21)
        Me.chkF1.Name = "chkF1"
        Me.chkF1.Size = New System.Drawing.Size(38, 17)
        Me.chkF1.TabIndex = 3
        Me.chkF1.Text = "F1"
        Me.chkF1.UseVisualStyleBackColor = True
        '
        'gbPanicButtonSettings
        '
        Me.gbPanicButtonSettings.Controls.Add(Me.lblPanicTriggerCount)
        Me.gbPanicButtonSettings.Controls.Add(Me.chkSetLimitForPanicAlerts)
        Me.gbPanicButtonSettings.Controls.Add(Me.nudPanicAlertTiggerInterval)
        Me.gbPanicButtonSettings.Controls.Add(Me.chkConfirmPanicBeforeSending)
        Me.gbPanicButtonSettings.Controls.Add(Me.lblPanicInterval)
        Me.gbPanicButtonSettings.Controls.Add(Me.chkConfirmPanicAfterSending)
        Me.gbPanicButtonSettings.Controls.Add(Me.nudMaxPanicAlerts)
        Me.gbPanicButtonSettings.Controls.Add(Me.chkAll)
        Me.gbPanicButtonSettings.Controls.Add(Me.lblNumberOfPanicAlerts)
        Me.gbPanicButtonSettings.Controls.Add(Me.chkVibrate)
        Me.gbPanicButtonSettings.Controls.Add(Me.chkOnScreenButton)
        Me.gbPanicButtonSettings.Location = New System.Drawing.Point(3, 186)
        Me.gbPanicButtonSettings.Name = "gbPanicButtonSettings"
        Me.gbPanicButtonSettings.Size = New System.Drawing.Size(465, 242)
        Me.gbPanicButtonSettings.TabIndex = 2
        Me.gbPanicButtonSettings.TabStop = False
        Me.gbPanicButtonSettings.Text = "Panic Button Settings"
        '
        'chkSetLimitForPanicAlerts
        '
        Me.chkSetLimitForPanicAlerts.AutoSize = True
        Me.chkSetLimitForPanicAlerts.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkSetLimitForPanicAlerts.Location = New System.Drawing.Point(6, 135)
        Me.chkSetLimitForPanicAlerts.Name = "chkSetLimitForPanicAlerts"
        Me.chkSetLimitForPanicAlerts.Size = New System.Drawing.Size(174, 17)
        Me.chkSetLimitForPanicAlerts.TabIndex = 167
        Me.chkSetLimitForPanicAlerts.Text = "Set limit for sending panic alerts"
        Me.chkSetLimitForPanicAlerts.UseVisualStyleBackColor = True
        '
        'nudPanicAlertTiggerInterval
        '
        Me.nudPanicAlertTiggerInterval.Enabled = False
        Me.nudPanicAlertTiggerInterval.Location = New System.Drawing.Point(244, 158)
        Me.nudPanicAlertTiggerInterval.Maximum = New Decimal(New Integer() {60, 0, 0, 0})
        Me.nudPanicAlertTiggerInterval.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudPanicAlertTiggerInterval.Name = "nudPanicAlertTiggerInterval"
        Me.nudPanicAlertTiggerInterval.Size = New System.Drawing.Size(46, 20)
        Me.nudPanicAlertTiggerInterval.TabIndex = 166
        Me.nudPanicAlertTiggerInterval.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'chkConfirmPanicBeforeSending
        '
        Me.chkConfirmPanicBeforeSending.AutoSize = True
        Me.chkConfirmPanicBeforeSending.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkConfirmPanicBeforeSending.Location = New System.Drawing.Point(6, 112)
        Me.chkConfirmPanicBeforeSending.Name = "chkConfirmPanicBeforeSending"
        Me.chkConfirmPanicBeforeSending.Size = New System.Drawing.Size(248, 17)
        Me.chkConfirmPanicBeforeSending.TabIndex = 13
        Me.chkConfirmPanicBeforeSending.Text = "Require confirmation before sending panic alert"
        Me.chkConfirmPanicBeforeSending.UseVisualStyleBackColor = True
        '
        'lblPanicInterval
        '
        Me.lblPanicInterval.AutoSize = True
        Me.lblPanicInterval.Enabled = False
        Me.lblPanicInterval.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblPanicInterval.Location = New System.Drawing.Point(6, 161)
        Me.lblPanicInterval.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblPanicInterval.Name = "lblPanicInterval"
        Me.lblPanicInterval.Size = New System.Drawing.Size(167, 13)
        Me.lblPanicInterval.TabIndex = 165
        Me.lblPanicInterval.Text = "Panic alert trigger interval (Minute)"
        Me.lblPanicInterval.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkConfirmPanicAfterSending
        '
        Me.chkConfirmPanicAfterSending.AutoSize = True
        Me.chkConfirmPanicAfterSending.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkConfirmPanicAfterSending.Location = New System.Drawing.Point(6, 89)
        Me.chkConfirmPanicAfterSending.Name = "chkConfirmPanicAfterSending"
        Me.chkConfirmPanicAfterSending.Size = New System.Drawing.Size(229, 17)
        Me.chkConfirmPanicAfterSending.TabIndex = 12
        Me.chkConfirmPanicAfterSending.Text = "Show confirmation after sending panic alert"
        Me.chkConfirmPanicAfterSending.UseVisualStyleBackColor = True
        '
        'nudMaxPanicAlerts
        '
        Me.nudMaxPanicAlerts.Enabled = False
        Me.nudMaxPanicAlerts.Location = New System.Drawing.Point(244, 185)
        Me.nudMaxPanicAlerts.Maximum = New Decimal(New Integer() {30, 0, 0, 0})
        Me.nudMaxPanicAlerts.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudMaxPanicAlerts.Name = "nudMaxPanicAlerts"
        Me.nudMaxPanicAlerts.Size = New System.Drawing.Size(46, 20)
        Me.nudMaxPanicAlerts.TabIndex = 164
        Me.nudMaxPanicAlerts.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'chkAll
        '
        Me.chkAll.AutoSize = True
        Me.chkAll.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkAll.Location = New System.Drawing.Point(6, 20)
        Me.chkAll.Name = "chkAll"
        Me.chkAll.Size = New System.Drawing.Size(96, 17)
        Me.chkAll.TabIndex = 9
        Me.chkAll.Text = "Use all buttons"
        Me.chkAll.UseVisualStyleBackColor = True
        '
        'lblNumberOfPanicAlerts
        '
        Me.lblNumberOfPanicAlerts.AutoSize = True
        Me.lblNumberOfPanicAlerts.Enabled = False
        Me.lblNumberOfPanicAlerts.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblNumberOfPanicAlerts.Location = New System.Drawing.Point(6, 188)
        Me.lblNumberOfPanicAlerts.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblNumberOfPanicAlerts.Name = "lblNumberOfPanicAlerts"
        Me.lblNumberOfPanicAlerts.Size = New System.Drawing.Size(161, 13)
        Me.lblNumberOfPanicAlerts.TabIndex = 163
        Me.lblNumberOfPanicAlerts.Text = "Number of panic alerts in interval"
        Me.lblNumberOfPanicAlerts.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkVibrate
        '
        Me.chkVibrate.AutoSize = True
        Me.chkVibrate.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkVibrate.Location = New System.Drawing.Point(6, 66)
        Me.chkVibrate.Name = "chkVibrate"
        Me.chkVibrate.Size = New System.Drawing.Size(193, 17)
        Me.chkVibrate.TabIndex = 11
        Me.chkVibrate.Text = "Vibrate device on panic alert trigger"
        Me.chkVibrate.UseVisualStyleBackColor = True
        '
        'chkOnScreenButton
        '
        Me.chkOnScreenButton.AutoSize = True
        Me.chkOnScreenButton.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkOnScreenButton.Location = New System.Drawing.Point(6, 43)
        Me.chkOnScreenButton.Name = "chkOnScreenButton"
        Me.chkOnScreenButton.Size = New System.Drawing.Size(165, 17)
        Me.chkOnScreenButton.TabIndex = 10
        Me.chkOnScreenButton.Text = "Show on screen panic button"
        Me.chkOnScreenButton.UseVisualStyleBackColor = True
        '
        'lblPanicTriggerCount
        '
        Me.lblPanicTriggerCount.AutoSize = True
        Me.lblPanicTriggerCount.Enabled = False
        Me.lblPanicTriggerCount.Location = New System.Drawing.Point(6, 218)
        Me.lblPanicTriggerCount.Name = "lblPanicTriggerCount"
        Me.lblPanicTriggerCount.Size = New System.Drawing.Size(270, 13)
        Me.lblPanicTriggerCount.TabIndex = 1
        Me.lblPanicTriggerCount.Text = "You can send a maximun of 10 panic alerts in 10 minute"
        '
        'lblPanicTriggerText
        '
        Me.lblPanicTriggerText.AutoSize = True
        Me.lblPanicTriggerText.Location = New System.Drawing.Point(6, 116)
        Me.lblPanicTriggerText.Name = "lblPanicTriggerText"
        Me.lblPanicTriggerText.Size = New System.Drawing.Size(430, 13)
        Me.lblPanicTriggerText.TabIndex = 0
        Me.lblPanicTriggerText.Text = "You have to press and hold the hardware buttons for 3 seconds to trigger the pani" & _
    "c action"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.FlowLayoutPanel1)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox1.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(502, 566)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Panic Alert Settings"
        '
        'frmRdPanicAlertSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(502, 566)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmRdPanicAlertSettings"
        Me.Text = "frmPanicAlert"
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.PanelEnablePanicAlert.ResumeLayout(False)
        Me.PanelEnablePanicAlert.PerformLayout()
        Me.gbPanicButtons.ResumeLayout(False)
        Me.gbPanicButtons.PerformLayout()
        Me.gbPanicButtonSettings.ResumeLayout(False)
        Me.gbPanicButtonSettings.PerformLayout()
        CType(Me.nudPanicAlertTiggerInterval, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMaxPanicAlerts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents gbPanicButtons As GroupBox
    Friend WithEvents chkF6 As CheckBox
    Friend WithEvents chkF5 As CheckBox
    Friend WithEvents chkF4 As CheckBox
    Friend WithEvents chkF2 As CheckBox
    Friend WithEvents chkF3 As CheckBox
    Friend WithEvents chkF1 As CheckBox
    Friend WithEvents gbPanicButtonSettings As GroupBox
    Friend WithEvents chkVibrate As CheckBox
    Friend WithEvents chkOnScreenButton As CheckBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents lblPanicTriggerText As Label
    Friend WithEvents chkAll As CheckBox
    Friend WithEvents chkConfirmPanicAfterSending As CheckBox
    Friend WithEvents chkEnablePanicAlert As CheckBox
    Friend WithEvents chkConfirmPanicBeforeSending As CheckBox
    Friend WithEvents nudMaxPanicAlerts As NumericUpDown
    Friend WithEvents lblNumberOfPanicAlerts As Label
    Friend WithEvents nudPanicAlertTiggerInterval As NumericUpDown
    Friend WithEvents lblPanicInterval As Label
    Friend WithEvents lblPanicTriggerCount As Label
    Friend WithEvents PanelEnablePanicAlert As Panel
    Friend WithEvents chkSetLimitForPanicAlerts As CheckBox
End Class
