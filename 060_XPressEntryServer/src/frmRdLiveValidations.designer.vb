<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRdLiveValidations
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRdLiveValidations))
        Me.cboType = New System.Windows.Forms.ComboBox()
        Me.lblType = New System.Windows.Forms.Label()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.pnlJaldelixSettings = New System.Windows.Forms.Panel()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.nudRetryPINCount = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.nudHandheldTimeout = New System.Windows.Forms.NumericUpDown()
        Me.pnlTop.SuspendLayout()
        Me.pnlJaldelixSettings.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.nudRetryPINCount, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudHandheldTimeout, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cboType
        '
        Me.cboType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboType.FormattingEnabled = True
        resources.ApplyResources(Me.cboType, "cboType")
        Me.cboType.Name = "cboType"
        '
        'lblType
        '
        resources.ApplyResources(Me.lblType, "lblType")
        Me.lblType.Name = "lblType"
        '
        'pnlTop
        '
        Me.pnlTop.Controls.Add(Me.pnlJaldelixSettings)
        Me.pnlTop.Controls.Add(Me.lblType)
        Me.pnlTop.Controls.Add(Me.cboType)
        resources.ApplyResources(Me.pnlTop, "pnlTop")
        Me.pnlTop.Name = "pnlTop"
        '
        'pnlJaldelixSettings
        '
        Me.pnlJaldelixSettings.Controls.Add(Me.GroupBox1)
        resources.ApplyResources(Me.pnlJaldelixSettings, "pnlJaldelixSettings")
        Me.pnlJaldelixSettings.Name = "pnlJaldelixSettings"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.nudRetryPINCount)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.nudHandheldTimeout)
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = False
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'nudRetryPINCount
        '
        resources.ApplyResources(Me.nudRetryPINCount, "nudRetryPINCount")
        Me.nudRetryPINCount.Name = "nudRetryPINCount"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'nudHandheldTimeout
        '
        resources.ApplyResources(Me.nudHandheldTimeout, "nudHandheldTimeout")
        Me.nudHandheldTimeout.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudHandheldTimeout.Minimum = New Decimal(New Integer() {100, 0, 0, 0})
        Me.nudHandheldTimeout.Name = "nudHandheldTimeout"
        Me.nudHandheldTimeout.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'frmRdLiveValidations
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pnlTop)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmRdLiveValidations"
        Me.pnlTop.ResumeLayout(False)
        Me.pnlTop.PerformLayout()
        Me.pnlJaldelixSettings.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.nudRetryPINCount, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudHandheldTimeout, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cboType As ComboBox
    Friend WithEvents lblType As Label
    Friend WithEvents pnlTop As Panel
    Friend WithEvents pnlJaldelixSettings As Panel
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents Label1 As Label
    Friend WithEvents nudHandheldTimeout As NumericUpDown
    Friend WithEvents Label3 As Label
    Friend WithEvents nudRetryPINCount As NumericUpDown
End Class
