<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRdKioskSettings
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRdKioskSettings))
        Me.GroupBox11 = New System.Windows.Forms.GroupBox()
        Me.cboRPRFIDEvaluationMethod = New System.Windows.Forms.ComboBox()
        Me.Label128 = New System.Windows.Forms.Label()
        Me.txtRPNumberOfTrailingNullValuesCut = New System.Windows.Forms.TextBox()
        Me.lblRPNumberOfTrailingNullValuesCut = New System.Windows.Forms.Label()
        Me.chkRPRequireActivityFromEntryAndExit = New System.Windows.Forms.CheckBox()
        Me.chkRPDebugRFID = New System.Windows.Forms.CheckBox()
        Me.txtRPNumberOfNullValuesToAverageScans = New System.Windows.Forms.TextBox()
        Me.Label121 = New System.Windows.Forms.Label()
        Me.Label119 = New System.Windows.Forms.Label()
        Me.txtRPRFIDTrendIntervalTimeout = New System.Windows.Forms.TextBox()
        Me.txtRPMinimumSecondsBetweenActivities = New System.Windows.Forms.TextBox()
        Me.Label112 = New System.Windows.Forms.Label()
        Me.txtRPRFIDDownloadInterval = New System.Windows.Forms.TextBox()
        Me.Label113 = New System.Windows.Forms.Label()
        Me.Label115 = New System.Windows.Forms.Label()
        Me.Label116 = New System.Windows.Forms.Label()
        Me.txtRPRFIDEvaluationInterval = New System.Windows.Forms.TextBox()
        Me.txtRPRFIDTrendThresholdMinScans = New System.Windows.Forms.TextBox()
        Me.GroupBox14 = New System.Windows.Forms.GroupBox()
        Me.Label123 = New System.Windows.Forms.Label()
        Me.nudRPMaxUsers = New System.Windows.Forms.NumericUpDown()
        Me.Label122 = New System.Windows.Forms.Label()
        Me.Label120 = New System.Windows.Forms.Label()
        Me.nudRPImageRowHeight = New System.Windows.Forms.NumericUpDown()
        Me.nudRPGridRowHeight = New System.Windows.Forms.NumericUpDown()
        Me.GroupBox15 = New System.Windows.Forms.GroupBox()
        Me.Label117 = New System.Windows.Forms.Label()
        Me.txtRPRFIDSmoothingCoefficient = New System.Windows.Forms.TextBox()
        Me.txtRPRFIDTrendPercentageThreshold = New System.Windows.Forms.TextBox()
        Me.Label114 = New System.Windows.Forms.Label()
        Me.GroupBox17 = New System.Windows.Forms.GroupBox()
        Me.Label131 = New System.Windows.Forms.Label()
        Me.txtRPRFIDOutsideScansToAverageForSameSide = New System.Windows.Forms.TextBox()
        Me.Label130 = New System.Windows.Forms.Label()
        Me.txtRPRFIDSameSideEntryCheckUnder = New System.Windows.Forms.TextBox()
        Me.btnRPRFIDOverrideIntervals = New System.Windows.Forms.Button()
        Me.Label129 = New System.Windows.Forms.Label()
        Me.txtRPRFIDDIfferenceRequired = New System.Windows.Forms.TextBox()
        Me.GroupBox11.SuspendLayout()
        Me.GroupBox14.SuspendLayout()
        CType(Me.nudRPMaxUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudRPImageRowHeight, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudRPGridRowHeight, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox15.SuspendLayout()
        Me.GroupBox17.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox11
        '
        Me.GroupBox11.Controls.Add(Me.cboRPRFIDEvaluationMethod)
        Me.GroupBox11.Controls.Add(Me.Label128)
        Me.GroupBox11.Controls.Add(Me.txtRPNumberOfTrailingNullValuesCut)
        Me.GroupBox11.Controls.Add(Me.lblRPNumberOfTrailingNullValuesCut)
        Me.GroupBox11.Controls.Add(Me.chkRPRequireActivityFromEntryAndExit)
        Me.GroupBox11.Controls.Add(Me.chkRPDebugRFID)
        Me.GroupBox11.Controls.Add(Me.txtRPNumberOfNullValuesToAverageScans)
        Me.GroupBox11.Controls.Add(Me.Label121)
        Me.GroupBox11.Controls.Add(Me.Label119)
        Me.GroupBox11.Controls.Add(Me.txtRPRFIDTrendIntervalTimeout)
        Me.GroupBox11.Controls.Add(Me.txtRPMinimumSecondsBetweenActivities)
        Me.GroupBox11.Controls.Add(Me.Label112)
        Me.GroupBox11.Controls.Add(Me.txtRPRFIDDownloadInterval)
        Me.GroupBox11.Controls.Add(Me.Label113)
        Me.GroupBox11.Controls.Add(Me.Label115)
        Me.GroupBox11.Controls.Add(Me.Label116)
        Me.GroupBox11.Controls.Add(Me.txtRPRFIDEvaluationInterval)
        Me.GroupBox11.Controls.Add(Me.txtRPRFIDTrendThresholdMinScans)
        resources.ApplyResources(Me.GroupBox11, "GroupBox11")
        Me.GroupBox11.Name = "GroupBox11"
        Me.GroupBox11.TabStop = False
        '
        'cboRPRFIDEvaluationMethod
        '
        Me.cboRPRFIDEvaluationMethod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboRPRFIDEvaluationMethod.FormattingEnabled = True
        resources.ApplyResources(Me.cboRPRFIDEvaluationMethod, "cboRPRFIDEvaluationMethod")
        Me.cboRPRFIDEvaluationMethod.Name = "cboRPRFIDEvaluationMethod"
        '
        'Label128
        '
        resources.ApplyResources(Me.Label128, "Label128")
        Me.Label128.Name = "Label128"
        '
        'txtRPNumberOfTrailingNullValuesCut
        '
        resources.ApplyResources(Me.txtRPNumberOfTrailingNullValuesCut, "txtRPNumberOfTrailingNullValuesCut")
        Me.txtRPNumberOfTrailingNullValuesCut.Name = "txtRPNumberOfTrailingNullValuesCut"
        '
        'lblRPNumberOfTrailingNullValuesCut
        '
        resources.ApplyResources(Me.lblRPNumberOfTrailingNullValuesCut, "lblRPNumberOfTrailingNullValuesCut")
        Me.lblRPNumberOfTrailingNullValuesCut.Name = "lblRPNumberOfTrailingNullValuesCut"
        '
        'chkRPRequireActivityFromEntryAndExit
        '
        resources.ApplyResources(Me.chkRPRequireActivityFromEntryAndExit, "chkRPRequireActivityFromEntryAndExit")
        Me.chkRPRequireActivityFromEntryAndExit.Name = "chkRPRequireActivityFromEntryAndExit"
        Me.chkRPRequireActivityFromEntryAndExit.UseVisualStyleBackColor = True
        '
        'chkRPDebugRFID
        '
        resources.ApplyResources(Me.chkRPDebugRFID, "chkRPDebugRFID")
        Me.chkRPDebugRFID.Name = "chkRPDebugRFID"
        Me.chkRPDebugRFID.UseVisualStyleBackColor = True
        '
        'txtRPNumberOfNullValuesToAverageScans
        '
        resources.ApplyResources(Me.txtRPNumberOfNullValuesToAverageScans, "txtRPNumberOfNullValuesToAverageScans")
        Me.txtRPNumberOfNullValuesToAverageScans.Name = "txtRPNumberOfNullValuesToAverageScans"
        '
        'Label121
        '
        resources.ApplyResources(Me.Label121, "Label121")
        Me.Label121.Name = "Label121"
        '
        'Label119
        '
        resources.ApplyResources(Me.Label119, "Label119")
        Me.Label119.Name = "Label119"
        '
        'txtRPRFIDTrendIntervalTimeout
        '
        resources.ApplyResources(Me.txtRPRFIDTrendIntervalTimeout, "txtRPRFIDTrendIntervalTimeout")
        Me.txtRPRFIDTrendIntervalTimeout.Name = "txtRPRFIDTrendIntervalTimeout"
        '
        'txtRPMinimumSecondsBetweenActivities
        '
        resources.ApplyResources(Me.txtRPMinimumSecondsBetweenActivities, "txtRPMinimumSecondsBetweenActivities")
        Me.txtRPMinimumSecondsBetweenActivities.Name = "txtRPMinimumSecondsBetweenActivities"
        '
        'Label112
        '
        resources.ApplyResources(Me.Label112, "Label112")
        Me.Label112.Name = "Label112"
        '
        'txtRPRFIDDownloadInterval
        '
        resources.ApplyResources(Me.txtRPRFIDDownloadInterval, "txtRPRFIDDownloadInterval")
        Me.txtRPRFIDDownloadInterval.Name = "txtRPRFIDDownloadInterval"
        '
        'Label113
        '
        resources.ApplyResources(Me.Label113, "Label113")
        Me.Label113.Name = "Label113"
        '
        'Label115
        '
        resources.ApplyResources(Me.Label115, "Label115")
        Me.Label115.Name = "Label115"
        '
        'Label116
        '
        resources.ApplyResources(Me.Label116, "Label116")
        Me.Label116.Name = "Label116"
        '
        'txtRPRFIDEvaluationInterval
        '
        resources.ApplyResources(Me.txtRPRFIDEvaluationInterval, "txtRPRFIDEvaluationInterval")
        Me.txtRPRFIDEvaluationInterval.Name = "txtRPRFIDEvaluationInterval"
        '
        'txtRPRFIDTrendThresholdMinScans
        '
        resources.ApplyResources(Me.txtRPRFIDTrendThresholdMinScans, "txtRPRFIDTrendThresholdMinScans")
        Me.txtRPRFIDTrendThresholdMinScans.Name = "txtRPRFIDTrendThresholdMinScans"
        '
        'GroupBox14
        '
        Me.GroupBox14.Controls.Add(Me.Label123)
        Me.GroupBox14.Controls.Add(Me.nudRPMaxUsers)
        Me.GroupBox14.Controls.Add(Me.Label122)
        Me.GroupBox14.Controls.Add(Me.Label120)
        Me.GroupBox14.Controls.Add(Me.nudRPImageRowHeight)
        Me.GroupBox14.Controls.Add(Me.nudRPGridRowHeight)
        resources.ApplyResources(Me.GroupBox14, "GroupBox14")
        Me.GroupBox14.Name = "GroupBox14"
        Me.GroupBox14.TabStop = False
        '
        'Label123
        '
        resources.ApplyResources(Me.Label123, "Label123")
        Me.Label123.Name = "Label123"
        '
        'nudRPMaxUsers
        '
        resources.ApplyResources(Me.nudRPMaxUsers, "nudRPMaxUsers")
        Me.nudRPMaxUsers.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudRPMaxUsers.Minimum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudRPMaxUsers.Name = "nudRPMaxUsers"
        Me.nudRPMaxUsers.Value = New Decimal(New Integer() {250, 0, 0, 0})
        '
        'Label122
        '
        resources.ApplyResources(Me.Label122, "Label122")
        Me.Label122.Name = "Label122"
        '
        'Label120
        '
        resources.ApplyResources(Me.Label120, "Label120")
        Me.Label120.Name = "Label120"
        '
        'nudRPImageRowHeight
        '
        resources.ApplyResources(Me.nudRPImageRowHeight, "nudRPImageRowHeight")
        Me.nudRPImageRowHeight.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.nudRPImageRowHeight.Minimum = New Decimal(New Integer() {12, 0, 0, 0})
        Me.nudRPImageRowHeight.Name = "nudRPImageRowHeight"
        Me.nudRPImageRowHeight.Value = New Decimal(New Integer() {65, 0, 0, 0})
        '
        'nudRPGridRowHeight
        '
        resources.ApplyResources(Me.nudRPGridRowHeight, "nudRPGridRowHeight")
        Me.nudRPGridRowHeight.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.nudRPGridRowHeight.Minimum = New Decimal(New Integer() {12, 0, 0, 0})
        Me.nudRPGridRowHeight.Name = "nudRPGridRowHeight"
        Me.nudRPGridRowHeight.Value = New Decimal(New Integer() {24, 0, 0, 0})
        '
        'GroupBox15
        '
        Me.GroupBox15.Controls.Add(Me.Label117)
        Me.GroupBox15.Controls.Add(Me.txtRPRFIDSmoothingCoefficient)
        Me.GroupBox15.Controls.Add(Me.txtRPRFIDTrendPercentageThreshold)
        Me.GroupBox15.Controls.Add(Me.Label114)
        resources.ApplyResources(Me.GroupBox15, "GroupBox15")
        Me.GroupBox15.Name = "GroupBox15"
        Me.GroupBox15.TabStop = False
        '
        'Label117
        '
        resources.ApplyResources(Me.Label117, "Label117")
        Me.Label117.Name = "Label117"
        '
        'txtRPRFIDSmoothingCoefficient
        '
        resources.ApplyResources(Me.txtRPRFIDSmoothingCoefficient, "txtRPRFIDSmoothingCoefficient")
        Me.txtRPRFIDSmoothingCoefficient.Name = "txtRPRFIDSmoothingCoefficient"
        '
        'txtRPRFIDTrendPercentageThreshold
        '
        resources.ApplyResources(Me.txtRPRFIDTrendPercentageThreshold, "txtRPRFIDTrendPercentageThreshold")
        Me.txtRPRFIDTrendPercentageThreshold.Name = "txtRPRFIDTrendPercentageThreshold"
        '
        'Label114
        '
        resources.ApplyResources(Me.Label114, "Label114")
        Me.Label114.Name = "Label114"
        '
        'GroupBox17
        '
        Me.GroupBox17.Controls.Add(Me.Label131)
        Me.GroupBox17.Controls.Add(Me.txtRPRFIDOutsideScansToAverageForSameSide)
        Me.GroupBox17.Controls.Add(Me.Label130)
        Me.GroupBox17.Controls.Add(Me.txtRPRFIDSameSideEntryCheckUnder)
        Me.GroupBox17.Controls.Add(Me.btnRPRFIDOverrideIntervals)
        Me.GroupBox17.Controls.Add(Me.Label129)
        Me.GroupBox17.Controls.Add(Me.txtRPRFIDDIfferenceRequired)
        resources.ApplyResources(Me.GroupBox17, "GroupBox17")
        Me.GroupBox17.Name = "GroupBox17"
        Me.GroupBox17.TabStop = False
        '
        'Label131
        '
        resources.ApplyResources(Me.Label131, "Label131")
        Me.Label131.Name = "Label131"
        '
        'txtRPRFIDOutsideScansToAverageForSameSide
        '
        resources.ApplyResources(Me.txtRPRFIDOutsideScansToAverageForSameSide, "txtRPRFIDOutsideScansToAverageForSameSide")
        Me.txtRPRFIDOutsideScansToAverageForSameSide.Name = "txtRPRFIDOutsideScansToAverageForSameSide"
        '
        'Label130
        '
        resources.ApplyResources(Me.Label130, "Label130")
        Me.Label130.Name = "Label130"
        '
        'txtRPRFIDSameSideEntryCheckUnder
        '
        resources.ApplyResources(Me.txtRPRFIDSameSideEntryCheckUnder, "txtRPRFIDSameSideEntryCheckUnder")
        Me.txtRPRFIDSameSideEntryCheckUnder.Name = "txtRPRFIDSameSideEntryCheckUnder"
        '
        'btnRPRFIDOverrideIntervals
        '
        resources.ApplyResources(Me.btnRPRFIDOverrideIntervals, "btnRPRFIDOverrideIntervals")
        Me.btnRPRFIDOverrideIntervals.Name = "btnRPRFIDOverrideIntervals"
        Me.btnRPRFIDOverrideIntervals.UseVisualStyleBackColor = True
        '
        'Label129
        '
        resources.ApplyResources(Me.Label129, "Label129")
        Me.Label129.Name = "Label129"
        '
        'txtRPRFIDDIfferenceRequired
        '
        resources.ApplyResources(Me.txtRPRFIDDIfferenceRequired, "txtRPRFIDDIfferenceRequired")
        Me.txtRPRFIDDIfferenceRequired.Name = "txtRPRFIDDIfferenceRequired"
        '
        'frmRdKioskSettings
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.GroupBox17)
        Me.Controls.Add(Me.GroupBox15)
        Me.Controls.Add(Me.GroupBox14)
        Me.Controls.Add(Me.GroupBox11)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmRdKioskSettings"
        Me.GroupBox11.ResumeLayout(False)
        Me.GroupBox11.PerformLayout()
        Me.GroupBox14.ResumeLayout(False)
        Me.GroupBox14.PerformLayout()
        CType(Me.nudRPMaxUsers, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudRPImageRowHeight, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudRPGridRowHeight, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox15.ResumeLayout(False)
        Me.GroupBox15.PerformLayout()
        Me.GroupBox17.ResumeLayout(False)
        Me.GroupBox17.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox11 As System.Windows.Forms.GroupBox
    Friend WithEvents cboRPRFIDEvaluationMethod As System.Windows.Forms.ComboBox
    Friend WithEvents Label128 As System.Windows.Forms.Label
    Friend WithEvents txtRPNumberOfTrailingNullValuesCut As System.Windows.Forms.TextBox
    Friend WithEvents lblRPNumberOfTrailingNullValuesCut As System.Windows.Forms.Label
    Friend WithEvents chkRPRequireActivityFromEntryAndExit As System.Windows.Forms.CheckBox
    Friend WithEvents chkRPDebugRFID As System.Windows.Forms.CheckBox
    Friend WithEvents txtRPNumberOfNullValuesToAverageScans As System.Windows.Forms.TextBox
    Friend WithEvents Label121 As System.Windows.Forms.Label
    Friend WithEvents Label119 As System.Windows.Forms.Label
    Friend WithEvents txtRPRFIDTrendIntervalTimeout As System.Windows.Forms.TextBox
    Friend WithEvents txtRPMinimumSecondsBetweenActivities As System.Windows.Forms.TextBox
    Friend WithEvents Label112 As System.Windows.Forms.Label
    Friend WithEvents txtRPRFIDDownloadInterval As System.Windows.Forms.TextBox
    Friend WithEvents Label113 As System.Windows.Forms.Label
    Friend WithEvents Label115 As System.Windows.Forms.Label
    Friend WithEvents Label116 As System.Windows.Forms.Label
    Friend WithEvents txtRPRFIDEvaluationInterval As System.Windows.Forms.TextBox
    Friend WithEvents txtRPRFIDTrendThresholdMinScans As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox14 As System.Windows.Forms.GroupBox
    Friend WithEvents Label123 As System.Windows.Forms.Label
    Friend WithEvents nudRPMaxUsers As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label122 As System.Windows.Forms.Label
    Friend WithEvents Label120 As System.Windows.Forms.Label
    Friend WithEvents nudRPImageRowHeight As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudRPGridRowHeight As System.Windows.Forms.NumericUpDown
    Friend WithEvents GroupBox15 As System.Windows.Forms.GroupBox
    Friend WithEvents Label117 As System.Windows.Forms.Label
    Friend WithEvents txtRPRFIDSmoothingCoefficient As System.Windows.Forms.TextBox
    Friend WithEvents txtRPRFIDTrendPercentageThreshold As System.Windows.Forms.TextBox
    Friend WithEvents Label114 As System.Windows.Forms.Label
    Friend WithEvents GroupBox17 As System.Windows.Forms.GroupBox
    Friend WithEvents Label131 As System.Windows.Forms.Label
    Friend WithEvents txtRPRFIDOutsideScansToAverageForSameSide As System.Windows.Forms.TextBox
    Friend WithEvents Label130 As System.Windows.Forms.Label
    Friend WithEvents txtRPRFIDSameSideEntryCheckUnder As System.Windows.Forms.TextBox
    Friend WithEvents btnRPRFIDOverrideIntervals As System.Windows.Forms.Button
    Friend WithEvents Label129 As System.Windows.Forms.Label
    Friend WithEvents txtRPRFIDDIfferenceRequired As System.Windows.Forms.TextBox
End Class
