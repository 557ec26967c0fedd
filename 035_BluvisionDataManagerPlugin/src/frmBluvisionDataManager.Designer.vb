<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmBluvisionDataManager
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBluvisionDataManager))
        Me.lblWriteInterval = New System.Windows.Forms.Label()
        Me.txtWriteInterval = New System.Windows.Forms.TextBox()
        Me.txtZThreshold = New System.Windows.Forms.TextBox()
        Me.lblZThreshold = New System.Windows.Forms.Label()
        Me.txtRSSIThreshold = New System.Windows.Forms.TextBox()
        Me.lblRSSIThreshold = New System.Windows.Forms.Label()
        Me.gpAzure = New System.Windows.Forms.GroupBox()
        Me.cmdImportPolicies = New System.Windows.Forms.Button()
        Me.txtMusterPolicyIDs = New System.Windows.Forms.TextBox()
        Me.Label50 = New System.Windows.Forms.Label()
        Me.chkCreateActivitiesWithGeofence = New System.Windows.Forms.CheckBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.optAWS = New System.Windows.Forms.RadioButton()
        Me.optAzure = New System.Windows.Forms.RadioButton()
        Me.gpAWS = New System.Windows.Forms.GroupBox()
        Me.cmbRegion = New System.Windows.Forms.ComboBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtAWSMSBetweenShardIteration = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.txtKinesisStreamName = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.txtSecretKey = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtAccessKey = New System.Windows.Forms.TextBox()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmbBadgeNoField = New System.Windows.Forms.ComboBox()
        Me.lblBadgeNoField = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtProjectID = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtSecretAPIKey = New System.Windows.Forms.TextBox()
        Me.gpAzure.SuspendLayout()
        Me.gpAWS.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblWriteInterval
        '
        Me.lblWriteInterval.AutoSize = True
        Me.lblWriteInterval.Location = New System.Drawing.Point(18, 328)
        Me.lblWriteInterval.Name = "lblWriteInterval"
        Me.lblWriteInterval.Size = New System.Drawing.Size(122, 13)
        Me.lblWriteInterval.TabIndex = 4
        Me.lblWriteInterval.Text = "Database Write Interval"
        '
        'txtWriteInterval
        '
        Me.txtWriteInterval.Location = New System.Drawing.Point(151, 322)
        Me.txtWriteInterval.Name = "txtWriteInterval"
        Me.txtWriteInterval.Size = New System.Drawing.Size(246, 20)
        Me.txtWriteInterval.TabIndex = 11
        '
        'txtZThreshold
        '
        Me.txtZThreshold.Location = New System.Drawing.Point(151, 469)
        Me.txtZThreshold.Name = "txtZThreshold"
        Me.txtZThreshold.Size = New System.Drawing.Size(130, 20)
        Me.txtZThreshold.TabIndex = 9
        '
        'lblZThreshold
        '
        Me.lblZThreshold.AutoSize = True
        Me.lblZThreshold.Location = New System.Drawing.Point(20, 502)
        Me.lblZThreshold.Name = "lblZThreshold"
        Me.lblZThreshold.Size = New System.Drawing.Size(125, 13)
        Me.lblZThreshold.TabIndex = 126
        Me.lblZThreshold.Text = "Z-axis Blind Spot Filter"
        '
        'txtRSSIThreshold
        '
        Me.txtRSSIThreshold.Location = New System.Drawing.Point(151, 495)
        Me.txtRSSIThreshold.Name = "txtRSSIThreshold"
        Me.txtRSSIThreshold.Size = New System.Drawing.Size(130, 20)
        Me.txtRSSIThreshold.TabIndex = 10
        '
        'lblRSSIThreshold
        '
        Me.lblRSSIThreshold.AutoSize = True
        Me.lblRSSIThreshold.Location = New System.Drawing.Point(37, 477)
        Me.lblRSSIThreshold.Name = "lblRSSIThreshold"
        Me.lblRSSIThreshold.Size = New System.Drawing.Size(108, 13)
        Me.lblRSSIThreshold.TabIndex = 128
        Me.lblRSSIThreshold.Text = "Signal Strength Filter"
        '
        'gpAzure
        '
        Me.gpAzure.Controls.Add(Me.cmdImportPolicies)
        Me.gpAzure.Controls.Add(Me.txtMusterPolicyIDs)
        Me.gpAzure.Controls.Add(Me.Label50)
        Me.gpAzure.Controls.Add(Me.chkCreateActivitiesWithGeofence)
        Me.gpAzure.Controls.Add(Me.Label15)
        Me.gpAzure.Controls.Add(Me.optAWS)
        Me.gpAzure.Controls.Add(Me.optAzure)
        Me.gpAzure.Controls.Add(Me.gpAWS)
        Me.gpAzure.Controls.Add(Me.cmdOK)
        Me.gpAzure.Controls.Add(Me.cmdCancel)
        Me.gpAzure.Controls.Add(Me.cmbBadgeNoField)
        Me.gpAzure.Controls.Add(Me.lblBadgeNoField)
        Me.gpAzure.Controls.Add(Me.Label5)
        Me.gpAzure.Controls.Add(Me.txtProjectID)
        Me.gpAzure.Controls.Add(Me.Label2)
        Me.gpAzure.Controls.Add(Me.txtSecretAPIKey)
        Me.gpAzure.Location = New System.Drawing.Point(13, 13)
        Me.gpAzure.Name = "gpAzure"
        Me.gpAzure.Size = New System.Drawing.Size(769, 463)
        Me.gpAzure.TabIndex = 132
        Me.gpAzure.TabStop = False
        Me.gpAzure.Text = "Bluvision Settings"
        '
        'cmdImportPolicies
        '
        Me.cmdImportPolicies.Location = New System.Drawing.Point(424, 70)
        Me.cmdImportPolicies.Name = "cmdImportPolicies"
        Me.cmdImportPolicies.Size = New System.Drawing.Size(116, 23)
        Me.cmdImportPolicies.TabIndex = 1
        Me.cmdImportPolicies.Text = "Import Policies"
        Me.cmdImportPolicies.UseVisualStyleBackColor = True
        '
        'txtMusterPolicyIDs
        '
        Me.txtMusterPolicyIDs.Location = New System.Drawing.Point(171, 434)
        Me.txtMusterPolicyIDs.Name = "txtMusterPolicyIDs"
        Me.txtMusterPolicyIDs.Size = New System.Drawing.Size(246, 20)
        Me.txtMusterPolicyIDs.TabIndex = 5
        '
        'Label50
        '
        Me.Label50.AutoSize = True
        Me.Label50.Location = New System.Drawing.Point(14, 437)
        Me.Label50.Name = "Label50"
        Me.Label50.Size = New System.Drawing.Size(153, 13)
        Me.Label50.TabIndex = 23
        Me.Label50.Text = "Muster Policies?  (comma sep)"
        '
        'chkCreateActivitiesWithGeofence
        '
        Me.chkCreateActivitiesWithGeofence.AutoSize = True
        Me.chkCreateActivitiesWithGeofence.Location = New System.Drawing.Point(17, 401)
        Me.chkCreateActivitiesWithGeofence.Name = "chkCreateActivitiesWithGeofence"
        Me.chkCreateActivitiesWithGeofence.Size = New System.Drawing.Size(235, 17)
        Me.chkCreateActivitiesWithGeofence.TabIndex = 12
        Me.chkCreateActivitiesWithGeofence.Text = "Create Activities with Geofence Events"
        Me.chkCreateActivitiesWithGeofence.UseVisualStyleBackColor = True
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(166, 19)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(78, 13)
        Me.Label15.TabIndex = 22
        Me.Label15.Text = "Event Provider"
        '
        'optAWS
        '
        Me.optAWS.AutoSize = True
        Me.optAWS.Location = New System.Drawing.Point(257, 36)
        Me.optAWS.Name = "optAWS"
        Me.optAWS.Size = New System.Drawing.Size(46, 17)
        Me.optAWS.TabIndex = 2
        Me.optAWS.TabStop = True
        Me.optAWS.Text = "AWS"
        Me.optAWS.UseVisualStyleBackColor = True
        '
        'optAzure
        '
        Me.optAzure.AutoSize = True
        Me.optAzure.Location = New System.Drawing.Point(170, 36)
        Me.optAzure.Name = "optAzure"
        Me.optAzure.Size = New System.Drawing.Size(48, 17)
        Me.optAzure.TabIndex = 1
        Me.optAzure.TabStop = True
        Me.optAzure.Text = "Azure"
        Me.optAzure.UseVisualStyleBackColor = True
        '
        'gpAWS
        '
        Me.gpAWS.Controls.Add(Me.cmbRegion)
        Me.gpAWS.Controls.Add(Me.Label11)
        Me.gpAWS.Controls.Add(Me.txtAWSMSBetweenShardIteration)
        Me.gpAWS.Controls.Add(Me.Label14)
        Me.gpAWS.Controls.Add(Me.txtKinesisStreamName)
        Me.gpAWS.Controls.Add(Me.Label12)
        Me.gpAWS.Controls.Add(Me.txtSecretKey)
        Me.gpAWS.Controls.Add(Me.Label13)
        Me.gpAWS.Controls.Add(Me.txtAccessKey)
        Me.gpAWS.Location = New System.Drawing.Point(402, 182)
        Me.gpAWS.Name = "gpAWS"
        Me.gpAWS.Size = New System.Drawing.Size(281, 212)
        Me.gpAWS.TabIndex = 8
        Me.gpAWS.TabStop = False
        Me.gpAWS.Text = "AWS Settings"
        '
        'cmbRegion
        '
        Me.cmbRegion.FormattingEnabled = True
        Me.cmbRegion.Location = New System.Drawing.Point(16, 143)
        Me.cmbRegion.Name = "cmbRegion"
        Me.cmbRegion.Size = New System.Drawing.Size(253, 21)
        Me.cmbRegion.TabIndex = 5
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(14, 174)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(105, 13)
        Me.Label11.TabIndex = 18
        Me.Label11.Text = "Milliseconds Between"
        '
        'txtAWSMSBetweenShardIteration
        '
        Me.txtAWSMSBetweenShardIteration.Location = New System.Drawing.Point(125, 171)
        Me.txtAWSMSBetweenShardIteration.Name = "txtAWSMSBetweenShardIteration"
        Me.txtAWSMSBetweenShardIteration.Size = New System.Drawing.Size(144, 20)
        Me.txtAWSMSBetweenShardIteration.TabIndex = 6
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(89, 40)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(105, 13)
        Me.Label14.TabIndex = 16
        Me.Label14.Text = "Kinesis Stream Name"
        '
        'txtKinesisStreamName
        '
        Me.txtKinesisStreamName.Location = New System.Drawing.Point(125, 57)
        Me.txtKinesisStreamName.Name = "txtKinesisStreamName"
        Me.txtKinesisStreamName.Size = New System.Drawing.Size(144, 20)
        Me.txtKinesisStreamName.TabIndex = 2
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(89, 126)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(107, 13)
        Me.Label12.TabIndex = 11
        Me.Label12.Text = "AWS Region (optional)"
        '
        'txtSecretKey
        '
        Me.txtSecretKey.Location = New System.Drawing.Point(125, 92)
        Me.txtSecretKey.Name = "txtSecretKey"
        Me.txtSecretKey.Size = New System.Drawing.Size(144, 20)
        Me.txtSecretKey.TabIndex = 4
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(108, 75)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(66, 13)
        Me.Label13.TabIndex = 13
        Me.Label13.Text = "Secret Key: "
        '
        'txtAccessKey
        '
        Me.txtAccessKey.Location = New System.Drawing.Point(125, 22)
        Me.txtAccessKey.Name = "txtAccessKey"
        Me.txtAccessKey.Size = New System.Drawing.Size(144, 20)
        Me.txtAccessKey.TabIndex = 3
        '
        'cmdOK
        '
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(280, 379)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(81, 28)
        Me.cmdOK.TabIndex = 7
        Me.cmdOK.Text = "OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(367, 379)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(89, 28)
        Me.cmdCancel.TabIndex = 6
        Me.cmdCancel.Text = "Cancel"
        '
        'cmbBadgeNoField
        '
        Me.cmbBadgeNoField.FormattingEnabled = True
        Me.cmbBadgeNoField.Items.AddRange(New Object() {"deviceId", "eddystoneUidInstance", "iBeaconUuidValue"})
        Me.cmbBadgeNoField.Location = New System.Drawing.Point(170, 359)
        Me.cmbBadgeNoField.Name = "cmbBadgeNoField"
        Me.cmbBadgeNoField.Size = New System.Drawing.Size(214, 21)
        Me.cmbBadgeNoField.TabIndex = 4
        '
        'lblBadgeNoField
        '
        Me.lblBadgeNoField.AutoSize = True
        Me.lblBadgeNoField.Location = New System.Drawing.Point(14, 364)
        Me.lblBadgeNoField.Name = "lblBadgeNoField"
        Me.lblBadgeNoField.Size = New System.Drawing.Size(127, 13)
        Me.lblBadgeNoField.TabIndex = 16
        Me.lblBadgeNoField.Text = "Badge Number Field (opt)"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(154, 124)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(90, 13)
        Me.Label5.TabIndex = 14
        Me.Label5.Text = "Azure project Key"
        '
        'txtProjectID
        '
        Me.txtProjectID.Location = New System.Drawing.Point(20, 81)
        Me.txtProjectID.Name = "txtProjectID"
        Me.txtProjectID.Size = New System.Drawing.Size(397, 20)
        Me.txtProjectID.TabIndex = 0
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(207, 65)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(52, 13)
        Me.Label2.TabIndex = 12
        Me.Label2.Text = "Project ID"
        '
        'txtSecretAPIKey
        '
        Me.txtSecretAPIKey.Location = New System.Drawing.Point(20, 140)
        Me.txtSecretAPIKey.Name = "txtSecretAPIKey"
        Me.txtSecretAPIKey.Size = New System.Drawing.Size(397, 20)
        Me.txtSecretAPIKey.TabIndex = 2
        '
        'frmBluvisionDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(794, 488)
        Me.Controls.Add(Me.gpAzure)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmBluvisionDataManager"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Bluvision Data Manager Setup"
        Me.gpAzure.ResumeLayout(False)
        Me.gpAzure.PerformLayout()
        Me.gpAWS.ResumeLayout(False)
        Me.gpAWS.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents lblWriteInterval As Label
    Private WithEvents txtWriteInterval As TextBox
    Private WithEvents txtZThreshold As TextBox
    Private WithEvents lblZThreshold As Label
    Private WithEvents txtRSSIThreshold As TextBox
    Private WithEvents lblRSSIThreshold As Label
    Private WithEvents gpAzure As GroupBox
    Private WithEvents cmdOK As Button
    Private WithEvents cmdCancel As Button
    Private WithEvents cmbBadgeNoField As ComboBox
    Private WithEvents lblBadgeNoField As Label
    Private WithEvents Label5 As Label
    Private WithEvents txtProjectID As TextBox
    Private WithEvents Label2 As Label
    Private WithEvents txtSecretAPIKey As TextBox
    Private WithEvents optAWS As RadioButton
    Private WithEvents optAzure As RadioButton
    Private WithEvents gpAWS As GroupBox
    Private WithEvents cmbRegion As ComboBox
    Private WithEvents Label11 As Label
    Private WithEvents txtAWSMSBetweenShardIteration As TextBox
    Private WithEvents Label14 As Label
    Private WithEvents txtKinesisStreamName As TextBox
    Private WithEvents Label12 As Label
    Private WithEvents txtSecretKey As TextBox
    Private WithEvents Label13 As Label
    Private WithEvents txtAccessKey As TextBox
    Private WithEvents Label15 As Label
    Private WithEvents txtMusterPolicyIDs As TextBox
    Private WithEvents Label50 As Label
    Private WithEvents chkCreateActivitiesWithGeofence As CheckBox
    Private WithEvents cmdImportPolicies As Button
End Class
