<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBluvisionDataManager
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
        Me.lblEventHubName = New System.Windows.Forms.Label()
        Me.txtKey = New System.Windows.Forms.TextBox()
        Me.btnTestConnect = New System.Windows.Forms.Button()
        Me.txtResults = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.txtProjectID = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cboBadgeNoField = New System.Windows.Forms.ComboBox()
        Me.pnlAzure = New System.Windows.Forms.Panel()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtConsumerGroup = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtContainerName = New System.Windows.Forms.TextBox()
        Me.txtStorageConnStr = New System.Windows.Forms.TextBox()
        Me.txtEventHubConnStr = New System.Windows.Forms.TextBox()
        Me.txtEventHubName = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.clbMusterPolicies = New System.Windows.Forms.CheckedListBox()
        Me.txtMusterPolicyIDs = New System.Windows.Forms.TextBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cboProvider = New System.Windows.Forms.ComboBox()
        Me.pnlAWS = New System.Windows.Forms.Panel()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.nudMSBetweenShardIteration = New System.Windows.Forms.NumericUpDown()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.cboRegion = New System.Windows.Forms.ComboBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.txtAWSSecretKey = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtAWSAccessKey = New System.Windows.Forms.TextBox()
        Me.txtAWSStreamName = New System.Windows.Forms.TextBox()
        Me.chkCreateActivitiesWithGeofence = New System.Windows.Forms.CheckBox()
        Me.pnlAzure.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.pnlAWS.SuspendLayout()
        CType(Me.nudMSBetweenShardIteration, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblEventHubName
        '
        Me.lblEventHubName.AutoSize = True
        Me.lblEventHubName.Location = New System.Drawing.Point(3, 0)
        Me.lblEventHubName.Name = "lblEventHubName"
        Me.lblEventHubName.Size = New System.Drawing.Size(89, 13)
        Me.lblEventHubName.TabIndex = 0
        Me.lblEventHubName.Text = "Event Hub Name"
        '
        'txtKey
        '
        Me.txtKey.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtKey.Location = New System.Drawing.Point(6, 74)
        Me.txtKey.Name = "txtKey"
        Me.txtKey.Size = New System.Drawing.Size(330, 20)
        Me.txtKey.TabIndex = 1
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnect.Location = New System.Drawing.Point(360, 282)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(266, 42)
        Me.btnTestConnect.TabIndex = 2
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'txtResults
        '
        Me.txtResults.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtResults.Location = New System.Drawing.Point(12, 343)
        Me.txtResults.Multiline = True
        Me.txtResults.Name = "txtResults"
        Me.txtResults.Size = New System.Drawing.Size(614, 65)
        Me.txtResults.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(15, 327)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(42, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Results"
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.Location = New System.Drawing.Point(475, 414)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(151, 38)
        Me.btnOk.TabIndex = 5
        Me.btnOk.Text = "OK"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(318, 414)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(151, 38)
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'txtProjectID
        '
        Me.txtProjectID.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtProjectID.Location = New System.Drawing.Point(6, 35)
        Me.txtProjectID.Name = "txtProjectID"
        Me.txtProjectID.Size = New System.Drawing.Size(330, 20)
        Me.txtProjectID.TabIndex = 8
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(3, 39)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(145, 13)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Event Hub Connection String"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 97)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(103, 13)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Badge Number Field"
        '
        'cboBadgeNoField
        '
        Me.cboBadgeNoField.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboBadgeNoField.FormattingEnabled = True
        Me.cboBadgeNoField.Location = New System.Drawing.Point(6, 113)
        Me.cboBadgeNoField.Name = "cboBadgeNoField"
        Me.cboBadgeNoField.Size = New System.Drawing.Size(330, 21)
        Me.cboBadgeNoField.TabIndex = 10
        Me.cboBadgeNoField.Text = "deviceId"
        '
        'pnlAzure
        '
        Me.pnlAzure.Controls.Add(Me.Label9)
        Me.pnlAzure.Controls.Add(Me.txtConsumerGroup)
        Me.pnlAzure.Controls.Add(Me.Label7)
        Me.pnlAzure.Controls.Add(Me.Label8)
        Me.pnlAzure.Controls.Add(Me.txtContainerName)
        Me.pnlAzure.Controls.Add(Me.txtStorageConnStr)
        Me.pnlAzure.Controls.Add(Me.lblEventHubName)
        Me.pnlAzure.Controls.Add(Me.Label2)
        Me.pnlAzure.Controls.Add(Me.txtEventHubConnStr)
        Me.pnlAzure.Controls.Add(Me.txtEventHubName)
        Me.pnlAzure.Location = New System.Drawing.Point(6, 58)
        Me.pnlAzure.Name = "pnlAzure"
        Me.pnlAzure.Size = New System.Drawing.Size(254, 196)
        Me.pnlAzure.TabIndex = 12
        Me.pnlAzure.Visible = False
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(3, 156)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(86, 13)
        Me.Label9.TabIndex = 20
        Me.Label9.Text = "Consumer Group"
        '
        'txtConsumerGroup
        '
        Me.txtConsumerGroup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtConsumerGroup.Location = New System.Drawing.Point(3, 172)
        Me.txtConsumerGroup.Name = "txtConsumerGroup"
        Me.txtConsumerGroup.Size = New System.Drawing.Size(238, 20)
        Me.txtConsumerGroup.TabIndex = 21
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(3, 78)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(131, 13)
        Me.Label7.TabIndex = 16
        Me.Label7.Text = "Storage Connection String"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(3, 117)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(83, 13)
        Me.Label8.TabIndex = 17
        Me.Label8.Text = "Container Name"
        '
        'txtContainerName
        '
        Me.txtContainerName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtContainerName.Location = New System.Drawing.Point(3, 133)
        Me.txtContainerName.Name = "txtContainerName"
        Me.txtContainerName.Size = New System.Drawing.Size(238, 20)
        Me.txtContainerName.TabIndex = 18
        '
        'txtStorageConnStr
        '
        Me.txtStorageConnStr.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtStorageConnStr.Location = New System.Drawing.Point(3, 94)
        Me.txtStorageConnStr.Name = "txtStorageConnStr"
        Me.txtStorageConnStr.Size = New System.Drawing.Size(238, 20)
        Me.txtStorageConnStr.TabIndex = 19
        '
        'txtEventHubConnStr
        '
        Me.txtEventHubConnStr.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtEventHubConnStr.Location = New System.Drawing.Point(3, 55)
        Me.txtEventHubConnStr.Name = "txtEventHubConnStr"
        Me.txtEventHubConnStr.Size = New System.Drawing.Size(238, 20)
        Me.txtEventHubConnStr.TabIndex = 13
        '
        'txtEventHubName
        '
        Me.txtEventHubName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtEventHubName.Location = New System.Drawing.Point(3, 16)
        Me.txtEventHubName.Name = "txtEventHubName"
        Me.txtEventHubName.Size = New System.Drawing.Size(238, 20)
        Me.txtEventHubName.TabIndex = 15
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkCreateActivitiesWithGeofence)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.txtKey)
        Me.GroupBox1.Controls.Add(Me.txtProjectID)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.cboBadgeNoField)
        Me.GroupBox1.Controls.Add(Me.Label15)
        Me.GroupBox1.Controls.Add(Me.clbMusterPolicies)
        Me.GroupBox1.Controls.Add(Me.txtMusterPolicyIDs)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 16)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(342, 308)
        Me.GroupBox1.TabIndex = 13
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Bluzone Setup"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 19)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(95, 13)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "Bluzone Project ID"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(6, 58)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(66, 13)
        Me.Label5.TabIndex = 14
        Me.Label5.Text = "Bluzone Key"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(3, 173)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(89, 13)
        Me.Label15.TabIndex = 16
        Me.Label15.Text = "Muster Policy IDs"
        '
        'clbMusterPolicies
        '
        Me.clbMusterPolicies.CheckOnClick = True
        Me.clbMusterPolicies.FormattingEnabled = True
        Me.clbMusterPolicies.IntegralHeight = False
        Me.clbMusterPolicies.Location = New System.Drawing.Point(6, 193)
        Me.clbMusterPolicies.Name = "clbMusterPolicies"
        Me.clbMusterPolicies.Size = New System.Drawing.Size(330, 109)
        Me.clbMusterPolicies.TabIndex = 15
        '
        'txtMusterPolicyIDs
        '
        Me.txtMusterPolicyIDs.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtMusterPolicyIDs.Location = New System.Drawing.Point(98, 167)
        Me.txtMusterPolicyIDs.Name = "txtMusterPolicyIDs"
        Me.txtMusterPolicyIDs.ReadOnly = True
        Me.txtMusterPolicyIDs.Size = New System.Drawing.Size(238, 20)
        Me.txtMusterPolicyIDs.TabIndex = 17
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.cboProvider)
        Me.GroupBox2.Controls.Add(Me.pnlAWS)
        Me.GroupBox2.Controls.Add(Me.pnlAzure)
        Me.GroupBox2.Location = New System.Drawing.Point(360, 16)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(266, 260)
        Me.GroupBox2.TabIndex = 16
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Event Stream Setup"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(9, 19)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(46, 13)
        Me.Label6.TabIndex = 14
        Me.Label6.Text = "Provider"
        '
        'cboProvider
        '
        Me.cboProvider.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboProvider.FormattingEnabled = True
        Me.cboProvider.Items.AddRange(New Object() {"", "AZURE", "AWS"})
        Me.cboProvider.Location = New System.Drawing.Point(9, 34)
        Me.cboProvider.Name = "cboProvider"
        Me.cboProvider.Size = New System.Drawing.Size(238, 21)
        Me.cboProvider.TabIndex = 13
        '
        'pnlAWS
        '
        Me.pnlAWS.Controls.Add(Me.Label14)
        Me.pnlAWS.Controls.Add(Me.nudMSBetweenShardIteration)
        Me.pnlAWS.Controls.Add(Me.Label13)
        Me.pnlAWS.Controls.Add(Me.cboRegion)
        Me.pnlAWS.Controls.Add(Me.Label12)
        Me.pnlAWS.Controls.Add(Me.txtAWSSecretKey)
        Me.pnlAWS.Controls.Add(Me.Label10)
        Me.pnlAWS.Controls.Add(Me.Label11)
        Me.pnlAWS.Controls.Add(Me.txtAWSAccessKey)
        Me.pnlAWS.Controls.Add(Me.txtAWSStreamName)
        Me.pnlAWS.Location = New System.Drawing.Point(6, 58)
        Me.pnlAWS.Name = "pnlAWS"
        Me.pnlAWS.Size = New System.Drawing.Size(254, 196)
        Me.pnlAWS.TabIndex = 22
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(3, 157)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(137, 13)
        Me.Label14.TabIndex = 24
        Me.Label14.Text = "ms Between Shard Iteration"
        '
        'nudMSBetweenShardIteration
        '
        Me.nudMSBetweenShardIteration.Location = New System.Drawing.Point(3, 172)
        Me.nudMSBetweenShardIteration.Name = "nudMSBetweenShardIteration"
        Me.nudMSBetweenShardIteration.Size = New System.Drawing.Size(238, 20)
        Me.nudMSBetweenShardIteration.TabIndex = 17
        Me.nudMSBetweenShardIteration.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(3, 118)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(41, 13)
        Me.Label13.TabIndex = 23
        Me.Label13.Text = "Region"
        '
        'cboRegion
        '
        Me.cboRegion.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboRegion.FormattingEnabled = True
        Me.cboRegion.Items.AddRange(New Object() {"", "AZURE", "AWS"})
        Me.cboRegion.Location = New System.Drawing.Point(3, 133)
        Me.cboRegion.Name = "cboRegion"
        Me.cboRegion.Size = New System.Drawing.Size(238, 21)
        Me.cboRegion.TabIndex = 22
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(3, 78)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(87, 13)
        Me.Label12.TabIndex = 20
        Me.Label12.Text = "AWS Secret Key"
        '
        'txtAWSSecretKey
        '
        Me.txtAWSSecretKey.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAWSSecretKey.Location = New System.Drawing.Point(3, 94)
        Me.txtAWSSecretKey.Name = "txtAWSSecretKey"
        Me.txtAWSSecretKey.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtAWSSecretKey.Size = New System.Drawing.Size(238, 20)
        Me.txtAWSSecretKey.TabIndex = 21
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(3, 0)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(99, 13)
        Me.Label10.TabIndex = 16
        Me.Label10.Text = "AWS Stream Name"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(3, 39)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(91, 13)
        Me.Label11.TabIndex = 17
        Me.Label11.Text = "AWS Access Key"
        '
        'txtAWSAccessKey
        '
        Me.txtAWSAccessKey.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAWSAccessKey.Location = New System.Drawing.Point(3, 55)
        Me.txtAWSAccessKey.Name = "txtAWSAccessKey"
        Me.txtAWSAccessKey.Size = New System.Drawing.Size(238, 20)
        Me.txtAWSAccessKey.TabIndex = 18
        '
        'txtAWSStreamName
        '
        Me.txtAWSStreamName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAWSStreamName.Location = New System.Drawing.Point(3, 16)
        Me.txtAWSStreamName.Name = "txtAWSStreamName"
        Me.txtAWSStreamName.Size = New System.Drawing.Size(238, 20)
        Me.txtAWSStreamName.TabIndex = 19
        '
        'chkCreateActivitiesWithGeofence
        '
        Me.chkCreateActivitiesWithGeofence.AutoSize = True
        Me.chkCreateActivitiesWithGeofence.Checked = True
        Me.chkCreateActivitiesWithGeofence.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCreateActivitiesWithGeofence.Location = New System.Drawing.Point(6, 140)
        Me.chkCreateActivitiesWithGeofence.Name = "chkCreateActivitiesWithGeofence"
        Me.chkCreateActivitiesWithGeofence.Size = New System.Drawing.Size(228, 17)
        Me.chkCreateActivitiesWithGeofence.TabIndex = 17
        Me.chkCreateActivitiesWithGeofence.Text = "Create Activities With Geofence If Enabled"
        Me.chkCreateActivitiesWithGeofence.UseVisualStyleBackColor = True
        '
        'frmBluvisionDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(638, 458)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtResults)
        Me.Controls.Add(Me.btnTestConnect)
        Me.Name = "frmBluvisionDataManager"
        Me.ShowIcon = False
        Me.Text = "Bluvision Setup"
        Me.pnlAzure.ResumeLayout(False)
        Me.pnlAzure.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.pnlAWS.ResumeLayout(False)
        Me.pnlAWS.PerformLayout()
        CType(Me.nudMSBetweenShardIteration, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblEventHubName As System.Windows.Forms.Label
    Friend WithEvents txtKey As System.Windows.Forms.TextBox
    Friend WithEvents btnTestConnect As System.Windows.Forms.Button
    Friend WithEvents txtResults As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents Label3 As Label
    Friend WithEvents cboBadgeNoField As ComboBox
    Friend WithEvents pnlAzure As Panel
    Friend WithEvents txtEventHubName As TextBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents Label4 As Label
    Friend WithEvents txtEventHubConnStr As TextBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents Label6 As Label
    Friend WithEvents cboProvider As ComboBox
    Friend WithEvents Label7 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents txtContainerName As TextBox
    Friend WithEvents txtStorageConnStr As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents txtConsumerGroup As TextBox
    Friend WithEvents pnlAWS As Panel
    Friend WithEvents cboRegion As ComboBox
    Friend WithEvents txtAWSSecretKey As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents txtAWSAccessKey As TextBox
    Friend WithEvents txtAWSStreamName As TextBox
    Friend WithEvents nudMSBetweenShardIteration As NumericUpDown
    Friend WithEvents clbMusterPolicies As CheckedListBox
    Friend WithEvents txtProjectID As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents Label11 As Label
    Friend WithEvents Label12 As Label
    Friend WithEvents Label13 As Label
    Friend WithEvents Label14 As Label
    Friend WithEvents Label15 As Label
    Friend WithEvents txtMusterPolicyIDs As TextBox
    Friend WithEvents chkCreateActivitiesWithGeofence As CheckBox
End Class
