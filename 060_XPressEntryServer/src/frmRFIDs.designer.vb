<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRFIDs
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
        Me.chkRFIDEnableWiegandBadgeConversion = New System.Windows.Forms.CheckBox()
        Me.chkDisplayTimeSinceLastSeen = New System.Windows.Forms.CheckBox()
        Me.chkRFIDDebug = New System.Windows.Forms.CheckBox()
        Me.cboRFIDEvaluationMode = New System.Windows.Forms.ComboBox()
        Me.Label132 = New System.Windows.Forms.Label()
        Me.Label126 = New System.Windows.Forms.Label()
        Me.txtRFIDNullValuesToTrim = New System.Windows.Forms.TextBox()
        Me.chkRFIDRequireActivityEntryAndExitReaders = New System.Windows.Forms.CheckBox()
        Me.Label125 = New System.Windows.Forms.Label()
        Me.txtRFIDMinimumSecondsBetweenActivities = New System.Windows.Forms.TextBox()
        Me.Label124 = New System.Windows.Forms.Label()
        Me.txtRFIDNullValesToAverageScans = New System.Windows.Forms.TextBox()
        Me.Label77 = New System.Windows.Forms.Label()
        Me.txtRFIDEvaluationInterval = New System.Windows.Forms.TextBox()
        Me.Label76 = New System.Windows.Forms.Label()
        Me.txtRFIDSmoothingCoefficient = New System.Windows.Forms.TextBox()
        Me.Label68 = New System.Windows.Forms.Label()
        Me.txtRFIDTrendMinimumScansForThreshold = New System.Windows.Forms.TextBox()
        Me.Label67 = New System.Windows.Forms.Label()
        Me.txtRFIDTrendPercentageThreshold = New System.Windows.Forms.TextBox()
        Me.Label66 = New System.Windows.Forms.Label()
        Me.txtTrendIntervalTimeoutms = New System.Windows.Forms.TextBox()
        Me.Label65 = New System.Windows.Forms.Label()
        Me.txtRFIDDownloadInterval = New System.Windows.Forms.TextBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.Panel6 = New System.Windows.Forms.Panel()
        Me.Panel7 = New System.Windows.Forms.Panel()
        Me.Panel8 = New System.Windows.Forms.Panel()
        Me.Panel9 = New System.Windows.Forms.Panel()
        Me.Panel11 = New System.Windows.Forms.Panel()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.Panel10 = New System.Windows.Forms.Panel()
        Me.Label118 = New System.Windows.Forms.Label()
        Me.txtRPAutoExitAfterNotSeen = New System.Windows.Forms.TextBox()
        Me.Panel2.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.Panel5.SuspendLayout()
        Me.Panel6.SuspendLayout()
        Me.Panel7.SuspendLayout()
        Me.Panel8.SuspendLayout()
        Me.Panel9.SuspendLayout()
        Me.Panel11.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.Panel10.SuspendLayout()
        Me.SuspendLayout()
        '
        'chkRFIDEnableWiegandBadgeConversion
        '
        Me.chkRFIDEnableWiegandBadgeConversion.AutoSize = True
        Me.chkRFIDEnableWiegandBadgeConversion.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkRFIDEnableWiegandBadgeConversion.Location = New System.Drawing.Point(495, 3)
        Me.chkRFIDEnableWiegandBadgeConversion.Name = "chkRFIDEnableWiegandBadgeConversion"
        Me.chkRFIDEnableWiegandBadgeConversion.Size = New System.Drawing.Size(195, 17)
        Me.chkRFIDEnableWiegandBadgeConversion.TabIndex = 13
        Me.chkRFIDEnableWiegandBadgeConversion.Text = "Enable Wiegand Badge Conversion"
        Me.chkRFIDEnableWiegandBadgeConversion.UseVisualStyleBackColor = True
        '
        'chkDisplayTimeSinceLastSeen
        '
        Me.chkDisplayTimeSinceLastSeen.AutoSize = True
        Me.chkDisplayTimeSinceLastSeen.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkDisplayTimeSinceLastSeen.Location = New System.Drawing.Point(3, 453)
        Me.chkDisplayTimeSinceLastSeen.Name = "chkDisplayTimeSinceLastSeen"
        Me.chkDisplayTimeSinceLastSeen.Size = New System.Drawing.Size(236, 17)
        Me.chkDisplayTimeSinceLastSeen.TabIndex = 12
        Me.chkDisplayTimeSinceLastSeen.Text = "Display Time Since Last Seen in Occupancy"
        Me.chkDisplayTimeSinceLastSeen.UseVisualStyleBackColor = True
        '
        'chkRFIDDebug
        '
        Me.chkRFIDDebug.AutoSize = True
        Me.chkRFIDDebug.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkRFIDDebug.Location = New System.Drawing.Point(3, 430)
        Me.chkRFIDDebug.Name = "chkRFIDDebug"
        Me.chkRFIDDebug.Size = New System.Drawing.Size(86, 17)
        Me.chkRFIDDebug.TabIndex = 11
        Me.chkRFIDDebug.Text = "RFID Debug"
        Me.chkRFIDDebug.UseVisualStyleBackColor = True
        '
        'cboRFIDEvaluationMode
        '
        Me.cboRFIDEvaluationMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboRFIDEvaluationMode.FormattingEnabled = True
        Me.cboRFIDEvaluationMode.Location = New System.Drawing.Point(315, 4)
        Me.cboRFIDEvaluationMode.Name = "cboRFIDEvaluationMode"
        Me.cboRFIDEvaluationMode.Size = New System.Drawing.Size(131, 21)
        Me.cboRFIDEvaluationMode.TabIndex = 170
        '
        'Label132
        '
        Me.Label132.AutoSize = True
        Me.Label132.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label132.Location = New System.Drawing.Point(-3, 7)
        Me.Label132.Name = "Label132"
        Me.Label132.Size = New System.Drawing.Size(87, 13)
        Me.Label132.TabIndex = 102
        Me.Label132.Text = "Evaluation Mode"
        Me.Label132.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label126
        '
        Me.Label126.AutoSize = True
        Me.Label126.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label126.Location = New System.Drawing.Point(-3, 7)
        Me.Label126.Name = "Label126"
        Me.Label126.Size = New System.Drawing.Size(133, 13)
        Me.Label126.TabIndex = 100
        Me.Label126.Text = "RFID # Null Values to Trim"
        Me.Label126.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtRFIDNullValuesToTrim
        '
        Me.txtRFIDNullValuesToTrim.Location = New System.Drawing.Point(315, 4)
        Me.txtRFIDNullValuesToTrim.Name = "txtRFIDNullValuesToTrim"
        Me.txtRFIDNullValuesToTrim.Size = New System.Drawing.Size(131, 20)
        Me.txtRFIDNullValuesToTrim.TabIndex = 101
        Me.txtRFIDNullValuesToTrim.Text = "1"
        Me.txtRFIDNullValuesToTrim.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'chkRFIDRequireActivityEntryAndExitReaders
        '
        Me.chkRFIDRequireActivityEntryAndExitReaders.AutoSize = True
        Me.chkRFIDRequireActivityEntryAndExitReaders.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkRFIDRequireActivityEntryAndExitReaders.Location = New System.Drawing.Point(3, 407)
        Me.chkRFIDRequireActivityEntryAndExitReaders.Name = "chkRFIDRequireActivityEntryAndExitReaders"
        Me.chkRFIDRequireActivityEntryAndExitReaders.Size = New System.Drawing.Size(263, 17)
        Me.chkRFIDRequireActivityEntryAndExitReaders.TabIndex = 10
        Me.chkRFIDRequireActivityEntryAndExitReaders.Text = "Require Activity From Both Entry And Exit Readers"
        Me.chkRFIDRequireActivityEntryAndExitReaders.UseVisualStyleBackColor = True
        '
        'Label125
        '
        Me.Label125.AutoSize = True
        Me.Label125.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label125.Location = New System.Drawing.Point(-3, 7)
        Me.Label125.Name = "Label125"
        Me.Label125.Size = New System.Drawing.Size(183, 13)
        Me.Label125.TabIndex = 62
        Me.Label125.Text = "Minimum Seconds Between Activities"
        Me.Label125.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtRFIDMinimumSecondsBetweenActivities
        '
        Me.txtRFIDMinimumSecondsBetweenActivities.Location = New System.Drawing.Point(315, 4)
        Me.txtRFIDMinimumSecondsBetweenActivities.Name = "txtRFIDMinimumSecondsBetweenActivities"
        Me.txtRFIDMinimumSecondsBetweenActivities.Size = New System.Drawing.Size(131, 20)
        Me.txtRFIDMinimumSecondsBetweenActivities.TabIndex = 63
        Me.txtRFIDMinimumSecondsBetweenActivities.Text = "60"
        Me.txtRFIDMinimumSecondsBetweenActivities.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label124
        '
        Me.Label124.AutoSize = True
        Me.Label124.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label124.Location = New System.Drawing.Point(-3, 7)
        Me.Label124.Name = "Label124"
        Me.Label124.Size = New System.Drawing.Size(198, 13)
        Me.Label124.TabIndex = 60
        Me.Label124.Text = "RFID # of Null Values to Average Scans"
        Me.Label124.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtRFIDNullValesToAverageScans
        '
        Me.txtRFIDNullValesToAverageScans.Location = New System.Drawing.Point(315, 4)
        Me.txtRFIDNullValesToAverageScans.Name = "txtRFIDNullValesToAverageScans"
        Me.txtRFIDNullValesToAverageScans.Size = New System.Drawing.Size(131, 20)
        Me.txtRFIDNullValesToAverageScans.TabIndex = 61
        Me.txtRFIDNullValesToAverageScans.Text = "2"
        Me.txtRFIDNullValesToAverageScans.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label77
        '
        Me.Label77.AutoSize = True
        Me.Label77.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label77.Location = New System.Drawing.Point(-3, 7)
        Me.Label77.Name = "Label77"
        Me.Label77.Size = New System.Drawing.Size(145, 13)
        Me.Label77.TabIndex = 58
        Me.Label77.Text = "RFID Evaluation Interval (ms)"
        Me.Label77.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtRFIDEvaluationInterval
        '
        Me.txtRFIDEvaluationInterval.Location = New System.Drawing.Point(315, 4)
        Me.txtRFIDEvaluationInterval.Name = "txtRFIDEvaluationInterval"
        Me.txtRFIDEvaluationInterval.Size = New System.Drawing.Size(131, 20)
        Me.txtRFIDEvaluationInterval.TabIndex = 59
        Me.txtRFIDEvaluationInterval.Text = "1000"
        Me.txtRFIDEvaluationInterval.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label76
        '
        Me.Label76.AutoSize = True
        Me.Label76.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label76.Location = New System.Drawing.Point(-3, 7)
        Me.Label76.Name = "Label76"
        Me.Label76.Size = New System.Drawing.Size(162, 13)
        Me.Label76.TabIndex = 56
        Me.Label76.Text = "RFID Smoothing Coefficient (0-1)"
        Me.Label76.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtRFIDSmoothingCoefficient
        '
        Me.txtRFIDSmoothingCoefficient.Location = New System.Drawing.Point(315, 4)
        Me.txtRFIDSmoothingCoefficient.Name = "txtRFIDSmoothingCoefficient"
        Me.txtRFIDSmoothingCoefficient.Size = New System.Drawing.Size(131, 20)
        Me.txtRFIDSmoothingCoefficient.TabIndex = 57
        Me.txtRFIDSmoothingCoefficient.Text = ".8"
        Me.txtRFIDSmoothingCoefficient.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label68
        '
        Me.Label68.AutoSize = True
        Me.Label68.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label68.Location = New System.Drawing.Point(-3, 7)
        Me.Label68.Name = "Label68"
        Me.Label68.Size = New System.Drawing.Size(208, 13)
        Me.Label68.TabIndex = 54
        Me.Label68.Text = "RFID Trend Minimum Scans For Threshold"
        Me.Label68.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtRFIDTrendMinimumScansForThreshold
        '
        Me.txtRFIDTrendMinimumScansForThreshold.Location = New System.Drawing.Point(315, 4)
        Me.txtRFIDTrendMinimumScansForThreshold.Name = "txtRFIDTrendMinimumScansForThreshold"
        Me.txtRFIDTrendMinimumScansForThreshold.Size = New System.Drawing.Size(131, 20)
        Me.txtRFIDTrendMinimumScansForThreshold.TabIndex = 55
        Me.txtRFIDTrendMinimumScansForThreshold.Text = "1000"
        Me.txtRFIDTrendMinimumScansForThreshold.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label67
        '
        Me.Label67.AutoSize = True
        Me.Label67.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label67.Location = New System.Drawing.Point(-3, 7)
        Me.Label67.Name = "Label67"
        Me.Label67.Size = New System.Drawing.Size(252, 13)
        Me.Label67.TabIndex = 52
        Me.Label67.Text = "RFID Evaluate Trend Percentage Threshold (0-100)"
        Me.Label67.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtRFIDTrendPercentageThreshold
        '
        Me.txtRFIDTrendPercentageThreshold.Location = New System.Drawing.Point(315, 4)
        Me.txtRFIDTrendPercentageThreshold.Name = "txtRFIDTrendPercentageThreshold"
        Me.txtRFIDTrendPercentageThreshold.Size = New System.Drawing.Size(131, 20)
        Me.txtRFIDTrendPercentageThreshold.TabIndex = 53
        Me.txtRFIDTrendPercentageThreshold.Text = "100"
        Me.txtRFIDTrendPercentageThreshold.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label66
        '
        Me.Label66.AutoSize = True
        Me.Label66.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label66.Location = New System.Drawing.Point(-3, 7)
        Me.Label66.Name = "Label66"
        Me.Label66.Size = New System.Drawing.Size(164, 13)
        Me.Label66.TabIndex = 50
        Me.Label66.Text = "RFID Trend Interval Timeout (ms)"
        Me.Label66.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtTrendIntervalTimeoutms
        '
        Me.txtTrendIntervalTimeoutms.Location = New System.Drawing.Point(315, 4)
        Me.txtTrendIntervalTimeoutms.Name = "txtTrendIntervalTimeoutms"
        Me.txtTrendIntervalTimeoutms.Size = New System.Drawing.Size(131, 20)
        Me.txtTrendIntervalTimeoutms.TabIndex = 51
        Me.txtTrendIntervalTimeoutms.Text = "3000"
        Me.txtTrendIntervalTimeoutms.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label65
        '
        Me.Label65.AutoSize = True
        Me.Label65.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label65.Location = New System.Drawing.Point(-3, 7)
        Me.Label65.Name = "Label65"
        Me.Label65.Size = New System.Drawing.Size(172, 13)
        Me.Label65.TabIndex = 48
        Me.Label65.Text = "RFID Download Interval (Seconds)"
        Me.Label65.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtRFIDDownloadInterval
        '
        Me.txtRFIDDownloadInterval.Location = New System.Drawing.Point(315, 4)
        Me.txtRFIDDownloadInterval.Name = "txtRFIDDownloadInterval"
        Me.txtRFIDDownloadInterval.Size = New System.Drawing.Size(131, 20)
        Me.txtRFIDDownloadInterval.TabIndex = 49
        Me.txtRFIDDownloadInterval.Text = "5"
        Me.txtRFIDDownloadInterval.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.Label66)
        Me.Panel2.Controls.Add(Me.txtTrendIntervalTimeoutms)
        Me.Panel2.Location = New System.Drawing.Point(3, 40)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(486, 31)
        Me.Panel2.TabIndex = 1
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.txtRFIDDownloadInterval)
        Me.Panel3.Controls.Add(Me.Label65)
        Me.Panel3.Location = New System.Drawing.Point(3, 3)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(486, 31)
        Me.Panel3.TabIndex = 0
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.Label76)
        Me.Panel4.Controls.Add(Me.txtRFIDSmoothingCoefficient)
        Me.Panel4.Location = New System.Drawing.Point(3, 77)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(486, 31)
        Me.Panel4.TabIndex = 2
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.Label77)
        Me.Panel1.Controls.Add(Me.txtRFIDEvaluationInterval)
        Me.Panel1.Location = New System.Drawing.Point(3, 222)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(486, 31)
        Me.Panel1.TabIndex = 6
        '
        'Panel5
        '
        Me.Panel5.Controls.Add(Me.Label68)
        Me.Panel5.Controls.Add(Me.txtRFIDTrendMinimumScansForThreshold)
        Me.Panel5.Location = New System.Drawing.Point(3, 188)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(486, 28)
        Me.Panel5.TabIndex = 5
        '
        'Panel6
        '
        Me.Panel6.Controls.Add(Me.Label132)
        Me.Panel6.Controls.Add(Me.cboRFIDEvaluationMode)
        Me.Panel6.Location = New System.Drawing.Point(3, 114)
        Me.Panel6.Name = "Panel6"
        Me.Panel6.Size = New System.Drawing.Size(486, 31)
        Me.Panel6.TabIndex = 3
        '
        'Panel7
        '
        Me.Panel7.Controls.Add(Me.Label67)
        Me.Panel7.Controls.Add(Me.txtRFIDTrendPercentageThreshold)
        Me.Panel7.Location = New System.Drawing.Point(3, 151)
        Me.Panel7.Name = "Panel7"
        Me.Panel7.Size = New System.Drawing.Size(486, 31)
        Me.Panel7.TabIndex = 4
        '
        'Panel8
        '
        Me.Panel8.Controls.Add(Me.Label126)
        Me.Panel8.Controls.Add(Me.txtRFIDNullValuesToTrim)
        Me.Panel8.Location = New System.Drawing.Point(3, 296)
        Me.Panel8.Name = "Panel8"
        Me.Panel8.Size = New System.Drawing.Size(486, 31)
        Me.Panel8.TabIndex = 8
        '
        'Panel9
        '
        Me.Panel9.Controls.Add(Me.Label124)
        Me.Panel9.Controls.Add(Me.txtRFIDNullValesToAverageScans)
        Me.Panel9.Location = New System.Drawing.Point(3, 259)
        Me.Panel9.Name = "Panel9"
        Me.Panel9.Size = New System.Drawing.Size(486, 31)
        Me.Panel9.TabIndex = 7
        '
        'Panel11
        '
        Me.Panel11.Controls.Add(Me.Label125)
        Me.Panel11.Controls.Add(Me.txtRFIDMinimumSecondsBetweenActivities)
        Me.Panel11.Location = New System.Drawing.Point(3, 333)
        Me.Panel11.Name = "Panel11"
        Me.Panel11.Size = New System.Drawing.Size(486, 31)
        Me.Panel11.TabIndex = 9
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel3)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel2)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel4)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel6)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel7)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel5)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel1)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel9)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel8)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel11)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel10)
        Me.FlowLayoutPanel1.Controls.Add(Me.chkRFIDRequireActivityEntryAndExitReaders)
        Me.FlowLayoutPanel1.Controls.Add(Me.chkRFIDDebug)
        Me.FlowLayoutPanel1.Controls.Add(Me.chkDisplayTimeSinceLastSeen)
        Me.FlowLayoutPanel1.Controls.Add(Me.chkRFIDEnableWiegandBadgeConversion)
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel1.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(688, 491)
        Me.FlowLayoutPanel1.TabIndex = 56
        '
        'Panel10
        '
        Me.Panel10.Controls.Add(Me.Label118)
        Me.Panel10.Controls.Add(Me.txtRPAutoExitAfterNotSeen)
        Me.Panel10.Location = New System.Drawing.Point(3, 370)
        Me.Panel10.Name = "Panel10"
        Me.Panel10.Size = New System.Drawing.Size(486, 31)
        Me.Panel10.TabIndex = 64
        Me.Panel10.Visible = False
        '
        'Label118
        '
        Me.Label118.AutoSize = True
        Me.Label118.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label118.Location = New System.Drawing.Point(-3, 7)
        Me.Label118.Name = "Label118"
        Me.Label118.Size = New System.Drawing.Size(293, 13)
        Me.Label118.TabIndex = 14
        Me.Label118.Text = "Auto Exit if Beacon Not Seen After X Seconds (0 = Disabled)"
        '
        'txtRPAutoExitAfterNotSeen
        '
        Me.txtRPAutoExitAfterNotSeen.Location = New System.Drawing.Point(315, 4)
        Me.txtRPAutoExitAfterNotSeen.Name = "txtRPAutoExitAfterNotSeen"
        Me.txtRPAutoExitAfterNotSeen.Size = New System.Drawing.Size(133, 20)
        Me.txtRPAutoExitAfterNotSeen.TabIndex = 15
        Me.txtRPAutoExitAfterNotSeen.Text = "120"
        Me.txtRPAutoExitAfterNotSeen.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'frmRFIDs
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(688, 491)
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmRFIDs"
        Me.Text = "frmRfid"
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel5.ResumeLayout(False)
        Me.Panel5.PerformLayout()
        Me.Panel6.ResumeLayout(False)
        Me.Panel6.PerformLayout()
        Me.Panel7.ResumeLayout(False)
        Me.Panel7.PerformLayout()
        Me.Panel8.ResumeLayout(False)
        Me.Panel8.PerformLayout()
        Me.Panel9.ResumeLayout(False)
        Me.Panel9.PerformLayout()
        Me.Panel11.ResumeLayout(False)
        Me.Panel11.PerformLayout()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        Me.Panel10.ResumeLayout(False)
        Me.Panel10.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents chkRFIDEnableWiegandBadgeConversion As CheckBox
    Friend WithEvents chkDisplayTimeSinceLastSeen As CheckBox
    Friend WithEvents chkRFIDDebug As CheckBox
    Friend WithEvents cboRFIDEvaluationMode As ComboBox
    Friend WithEvents Label132 As Label
    Friend WithEvents Label126 As Label
    Friend WithEvents txtRFIDNullValuesToTrim As TextBox
    Friend WithEvents chkRFIDRequireActivityEntryAndExitReaders As CheckBox
    Friend WithEvents Label125 As Label
    Friend WithEvents txtRFIDMinimumSecondsBetweenActivities As TextBox
    Friend WithEvents Label124 As Label
    Friend WithEvents txtRFIDNullValesToAverageScans As TextBox
    Friend WithEvents Label77 As Label
    Friend WithEvents txtRFIDEvaluationInterval As TextBox
    Friend WithEvents Label76 As Label
    Friend WithEvents txtRFIDSmoothingCoefficient As TextBox
    Friend WithEvents Label68 As Label
    Friend WithEvents txtRFIDTrendMinimumScansForThreshold As TextBox
    Friend WithEvents Label67 As Label
    Friend WithEvents txtRFIDTrendPercentageThreshold As TextBox
    Friend WithEvents Label66 As Label
    Friend WithEvents txtTrendIntervalTimeoutms As TextBox
    Friend WithEvents Label65 As Label
    Friend WithEvents txtRFIDDownloadInterval As TextBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Panel5 As Panel
    Friend WithEvents Panel7 As Panel
    Friend WithEvents Panel6 As Panel
    Friend WithEvents Panel4 As Panel
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Panel3 As Panel
    Friend WithEvents Panel8 As Panel
    Friend WithEvents Panel9 As Panel
    Friend WithEvents Panel11 As Panel
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents Panel10 As Panel
    Friend WithEvents Label118 As Label
    Friend WithEvents txtRPAutoExitAfterNotSeen As TextBox
End Class
