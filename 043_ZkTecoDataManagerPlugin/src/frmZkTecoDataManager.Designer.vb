<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmZkTecoDataManager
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmZkTecoDataManager))
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.btnDefaults = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnTestConnect = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.nudAPIDelay = New System.Windows.Forms.NumericUpDown()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.nudTimeoutSeconds = New System.Windows.Forms.NumericUpDown()
        Me.chkVerboseAPIData = New System.Windows.Forms.CheckBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.nudPageSize = New System.Windows.Forms.NumericUpDown()
        Me.chkEnableArea = New System.Windows.Forms.CheckBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.cboArea = New System.Windows.Forms.ComboBox()
        Me.chkDataProtect = New System.Windows.Forms.CheckBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cboTimezoneInfo = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtDeviceSerialNo = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtPushAPIPort = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtRestAPIPort = New System.Windows.Forms.TextBox()
        Me.txtAccessToken = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.txtHostURL = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.btnDbConnect = New System.Windows.Forms.Button()
        Me.chkEnableDBConnection = New System.Windows.Forms.CheckBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtDbName = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtdbPort = New System.Windows.Forms.TextBox()
        Me.txtDbPassword = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtDbUser = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtDbServer = New System.Windows.Forms.TextBox()
        Me.chkGetPhotos = New System.Windows.Forms.CheckBox()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        CType(Me.nudAPIDelay, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudTimeoutSeconds, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudPageSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage2.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Location = New System.Drawing.Point(0, 435)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(607, 49)
        Me.lblStatus.TabIndex = 44
        Me.lblStatus.Text = "Status"
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.Location = New System.Drawing.Point(103, 397)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(63, 33)
        Me.btnDefaults.TabIndex = 48
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(172, 397)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(103, 33)
        Me.btnOK.TabIndex = 47
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnect.Location = New System.Drawing.Point(10, 397)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(87, 33)
        Me.btnTestConnect.TabIndex = 46
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(4, 4)
        Me.TabControl1.Margin = New System.Windows.Forms.Padding(1)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(593, 365)
        Me.TabControl1.TabIndex = 61
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.chkGetPhotos)
        Me.TabPage1.Controls.Add(Me.Label15)
        Me.TabPage1.Controls.Add(Me.nudAPIDelay)
        Me.TabPage1.Controls.Add(Me.Label14)
        Me.TabPage1.Controls.Add(Me.nudTimeoutSeconds)
        Me.TabPage1.Controls.Add(Me.chkVerboseAPIData)
        Me.TabPage1.Controls.Add(Me.Label13)
        Me.TabPage1.Controls.Add(Me.nudPageSize)
        Me.TabPage1.Controls.Add(Me.chkEnableArea)
        Me.TabPage1.Controls.Add(Me.Label12)
        Me.TabPage1.Controls.Add(Me.cboArea)
        Me.TabPage1.Controls.Add(Me.chkDataProtect)
        Me.TabPage1.Controls.Add(Me.Label6)
        Me.TabPage1.Controls.Add(Me.cboTimezoneInfo)
        Me.TabPage1.Controls.Add(Me.Label5)
        Me.TabPage1.Controls.Add(Me.txtDeviceSerialNo)
        Me.TabPage1.Controls.Add(Me.Label4)
        Me.TabPage1.Controls.Add(Me.txtPushAPIPort)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.txtRestAPIPort)
        Me.TabPage1.Controls.Add(Me.txtAccessToken)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.txtPassword)
        Me.TabPage1.Controls.Add(Me.lblUser)
        Me.TabPage1.Controls.Add(Me.lblPassword)
        Me.TabPage1.Controls.Add(Me.txtUserName)
        Me.TabPage1.Controls.Add(Me.txtHostURL)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Margin = New System.Windows.Forms.Padding(1)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(1)
        Me.TabPage1.Size = New System.Drawing.Size(585, 339)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "General"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(23, 314)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(76, 13)
        Me.Label15.TabIndex = 202
        Me.Label15.Text = "API Delay (ms)"
        '
        'nudAPIDelay
        '
        Me.nudAPIDelay.Location = New System.Drawing.Point(138, 312)
        Me.nudAPIDelay.Maximum = New Decimal(New Integer() {5000, 0, 0, 0})
        Me.nudAPIDelay.Name = "nudAPIDelay"
        Me.nudAPIDelay.Size = New System.Drawing.Size(73, 20)
        Me.nudAPIDelay.TabIndex = 201
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(285, 54)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(56, 13)
        Me.Label14.TabIndex = 200
        Me.Label14.Text = "Timeout(s)"
        '
        'nudTimeoutSeconds
        '
        Me.nudTimeoutSeconds.Location = New System.Drawing.Point(347, 51)
        Me.nudTimeoutSeconds.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudTimeoutSeconds.Name = "nudTimeoutSeconds"
        Me.nudTimeoutSeconds.Size = New System.Drawing.Size(73, 20)
        Me.nudTimeoutSeconds.TabIndex = 199
        '
        'chkVerboseAPIData
        '
        Me.chkVerboseAPIData.AutoSize = True
        Me.chkVerboseAPIData.Location = New System.Drawing.Point(445, 49)
        Me.chkVerboseAPIData.Name = "chkVerboseAPIData"
        Me.chkVerboseAPIData.Size = New System.Drawing.Size(111, 17)
        Me.chkVerboseAPIData.TabIndex = 198
        Me.chkVerboseAPIData.Text = "Verbose API Data"
        Me.chkVerboseAPIData.UseVisualStyleBackColor = True
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(23, 288)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(55, 13)
        Me.Label13.TabIndex = 197
        Me.Label13.Text = "Page Size"
        '
        'nudPageSize
        '
        Me.nudPageSize.Location = New System.Drawing.Point(138, 284)
        Me.nudPageSize.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.nudPageSize.Name = "nudPageSize"
        Me.nudPageSize.Size = New System.Drawing.Size(73, 20)
        Me.nudPageSize.TabIndex = 196
        Me.nudPageSize.Value = New Decimal(New Integer() {500, 0, 0, 0})
        '
        'chkEnableArea
        '
        Me.chkEnableArea.AutoSize = True
        Me.chkEnableArea.Location = New System.Drawing.Point(445, 258)
        Me.chkEnableArea.Name = "chkEnableArea"
        Me.chkEnableArea.Size = New System.Drawing.Size(111, 17)
        Me.chkEnableArea.TabIndex = 146
        Me.chkEnableArea.Text = "Enable Area Fiilter"
        Me.chkEnableArea.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(22, 258)
        Me.Label12.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(62, 13)
        Me.Label12.TabIndex = 145
        Me.Label12.Text = "Select Area"
        '
        'cboArea
        '
        Me.cboArea.FormattingEnabled = True
        Me.cboArea.Location = New System.Drawing.Point(138, 254)
        Me.cboArea.Margin = New System.Windows.Forms.Padding(2)
        Me.cboArea.Name = "cboArea"
        Me.cboArea.Size = New System.Drawing.Size(282, 21)
        Me.cboArea.TabIndex = 144
        '
        'chkDataProtect
        '
        Me.chkDataProtect.AutoSize = True
        Me.chkDataProtect.Location = New System.Drawing.Point(445, 109)
        Me.chkDataProtect.Name = "chkDataProtect"
        Me.chkDataProtect.Size = New System.Drawing.Size(122, 17)
        Me.chkDataProtect.TabIndex = 143
        Me.chkDataProtect.Text = "Enable Data Protect"
        Me.chkDataProtect.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(22, 228)
        Me.Label6.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(87, 13)
        Me.Label6.TabIndex = 92
        Me.Label6.Text = "Server Timezone"
        '
        'cboTimezoneInfo
        '
        Me.cboTimezoneInfo.FormattingEnabled = True
        Me.cboTimezoneInfo.Location = New System.Drawing.Point(138, 224)
        Me.cboTimezoneInfo.Margin = New System.Windows.Forms.Padding(2)
        Me.cboTimezoneInfo.Name = "cboTimezoneInfo"
        Me.cboTimezoneInfo.Size = New System.Drawing.Size(282, 21)
        Me.cboTimezoneInfo.TabIndex = 91
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(23, 200)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(110, 13)
        Me.Label5.TabIndex = 89
        Me.Label5.Text = "Device Serial Number"
        '
        'txtDeviceSerialNo
        '
        Me.txtDeviceSerialNo.Location = New System.Drawing.Point(138, 196)
        Me.txtDeviceSerialNo.Name = "txtDeviceSerialNo"
        Me.txtDeviceSerialNo.Size = New System.Drawing.Size(282, 20)
        Me.txtDeviceSerialNo.TabIndex = 90
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(22, 170)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(98, 13)
        Me.Label4.TabIndex = 87
        Me.Label4.Text = "Push SDK API Port"
        '
        'txtPushAPIPort
        '
        Me.txtPushAPIPort.Location = New System.Drawing.Point(138, 166)
        Me.txtPushAPIPort.Name = "txtPushAPIPort"
        Me.txtPushAPIPort.Size = New System.Drawing.Size(117, 20)
        Me.txtPushAPIPort.TabIndex = 88
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(23, 53)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(78, 13)
        Me.Label3.TabIndex = 85
        Me.Label3.Text = "REST API Port"
        '
        'txtRestAPIPort
        '
        Me.txtRestAPIPort.Location = New System.Drawing.Point(138, 51)
        Me.txtRestAPIPort.Name = "txtRestAPIPort"
        Me.txtRestAPIPort.Size = New System.Drawing.Size(109, 20)
        Me.txtRestAPIPort.TabIndex = 86
        '
        'txtAccessToken
        '
        Me.txtAccessToken.Location = New System.Drawing.Point(138, 138)
        Me.txtAccessToken.Name = "txtAccessToken"
        Me.txtAccessToken.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtAccessToken.Size = New System.Drawing.Size(351, 20)
        Me.txtAccessToken.TabIndex = 76
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(23, 142)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(76, 13)
        Me.Label2.TabIndex = 75
        Me.Label2.Text = "Access Token"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(138, 109)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(282, 20)
        Me.txtPassword.TabIndex = 74
        '
        'lblUser
        '
        Me.lblUser.AutoSize = True
        Me.lblUser.Location = New System.Drawing.Point(23, 81)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(60, 13)
        Me.lblUser.TabIndex = 71
        Me.lblUser.Text = "User Name"
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(23, 113)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(53, 13)
        Me.lblPassword.TabIndex = 73
        Me.lblPassword.Text = "Password"
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(138, 80)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(282, 20)
        Me.txtUserName.TabIndex = 72
        '
        'txtHostURL
        '
        Me.txtHostURL.Location = New System.Drawing.Point(138, 23)
        Me.txtHostURL.Name = "txtHostURL"
        Me.txtHostURL.Size = New System.Drawing.Size(351, 20)
        Me.txtHostURL.TabIndex = 70
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(23, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(54, 13)
        Me.Label1.TabIndex = 69
        Me.Label1.Text = "Host URL"
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.btnDbConnect)
        Me.TabPage2.Controls.Add(Me.chkEnableDBConnection)
        Me.TabPage2.Controls.Add(Me.Label11)
        Me.TabPage2.Controls.Add(Me.txtDbName)
        Me.TabPage2.Controls.Add(Me.Label7)
        Me.TabPage2.Controls.Add(Me.txtdbPort)
        Me.TabPage2.Controls.Add(Me.txtDbPassword)
        Me.TabPage2.Controls.Add(Me.Label8)
        Me.TabPage2.Controls.Add(Me.txtDbUser)
        Me.TabPage2.Controls.Add(Me.Label9)
        Me.TabPage2.Controls.Add(Me.Label10)
        Me.TabPage2.Controls.Add(Me.txtDbServer)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Margin = New System.Windows.Forms.Padding(1)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(1)
        Me.TabPage2.Size = New System.Drawing.Size(585, 339)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Data"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'btnDbConnect
        '
        Me.btnDbConnect.Location = New System.Drawing.Point(357, 76)
        Me.btnDbConnect.Margin = New System.Windows.Forms.Padding(2)
        Me.btnDbConnect.Name = "btnDbConnect"
        Me.btnDbConnect.Size = New System.Drawing.Size(164, 29)
        Me.btnDbConnect.TabIndex = 88
        Me.btnDbConnect.Text = "Test Database Connection"
        Me.btnDbConnect.UseVisualStyleBackColor = True
        '
        'chkEnableDBConnection
        '
        Me.chkEnableDBConnection.AutoSize = True
        Me.chkEnableDBConnection.Location = New System.Drawing.Point(357, 21)
        Me.chkEnableDBConnection.Margin = New System.Windows.Forms.Padding(2)
        Me.chkEnableDBConnection.Name = "chkEnableDBConnection"
        Me.chkEnableDBConnection.Size = New System.Drawing.Size(165, 17)
        Me.chkEnableDBConnection.TabIndex = 87
        Me.chkEnableDBConnection.Text = "Enable Database Connection"
        Me.chkEnableDBConnection.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(8, 133)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(84, 13)
        Me.Label11.TabIndex = 85
        Me.Label11.Text = "Database Name"
        '
        'txtDbName
        '
        Me.txtDbName.Location = New System.Drawing.Point(107, 133)
        Me.txtDbName.Name = "txtDbName"
        Me.txtDbName.Size = New System.Drawing.Size(174, 20)
        Me.txtDbName.TabIndex = 86
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(8, 50)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(26, 13)
        Me.Label7.TabIndex = 83
        Me.Label7.Text = "Port"
        '
        'txtdbPort
        '
        Me.txtdbPort.Location = New System.Drawing.Point(107, 47)
        Me.txtdbPort.Name = "txtdbPort"
        Me.txtdbPort.Size = New System.Drawing.Size(71, 20)
        Me.txtdbPort.TabIndex = 84
        '
        'txtDbPassword
        '
        Me.txtDbPassword.Location = New System.Drawing.Point(107, 101)
        Me.txtDbPassword.Name = "txtDbPassword"
        Me.txtDbPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtDbPassword.Size = New System.Drawing.Size(174, 20)
        Me.txtDbPassword.TabIndex = 82
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(8, 103)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(53, 13)
        Me.Label8.TabIndex = 81
        Me.Label8.Text = "Password"
        '
        'txtDbUser
        '
        Me.txtDbUser.Location = New System.Drawing.Point(107, 73)
        Me.txtDbUser.Name = "txtDbUser"
        Me.txtDbUser.Size = New System.Drawing.Size(174, 20)
        Me.txtDbUser.TabIndex = 80
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(8, 76)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(43, 13)
        Me.Label9.TabIndex = 79
        Me.Label9.Text = "User ID"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(8, 21)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(87, 13)
        Me.Label10.TabIndex = 77
        Me.Label10.Text = "Database Server"
        '
        'txtDbServer
        '
        Me.txtDbServer.Location = New System.Drawing.Point(107, 21)
        Me.txtDbServer.Name = "txtDbServer"
        Me.txtDbServer.Size = New System.Drawing.Size(174, 20)
        Me.txtDbServer.TabIndex = 78
        '
        'chkGetPhotos
        '
        Me.chkGetPhotos.AutoSize = True
        Me.chkGetPhotos.Checked = True
        Me.chkGetPhotos.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkGetPhotos.Location = New System.Drawing.Point(230, 287)
        Me.chkGetPhotos.Name = "chkGetPhotos"
        Me.chkGetPhotos.Size = New System.Drawing.Size(145, 17)
        Me.chkGetPhotos.TabIndex = 203
        Me.chkGetPhotos.Text = "Get Photos in Person List"
        Me.chkGetPhotos.UseVisualStyleBackColor = True
        '
        'frmZkTecoDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(607, 484)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnTestConnect)
        Me.Controls.Add(Me.lblStatus)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(619, 282)
        Me.Name = "frmZkTecoDataManager"
        Me.Text = "ZkTeco Data Manager Setup"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        CType(Me.nudAPIDelay, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudTimeoutSeconds, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudPageSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents btnDefaults As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnTestConnect As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents txtAccessToken As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblUser As System.Windows.Forms.Label
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents txtHostURL As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnDbConnect As System.Windows.Forms.Button
    Friend WithEvents chkEnableDBConnection As System.Windows.Forms.CheckBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents txtDbName As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtdbPort As System.Windows.Forms.TextBox
    Friend WithEvents txtDbPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtDbUser As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtDbServer As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtRestAPIPort As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtPushAPIPort As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtDeviceSerialNo As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cboTimezoneInfo As System.Windows.Forms.ComboBox
    Friend WithEvents chkDataProtect As System.Windows.Forms.CheckBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents cboArea As System.Windows.Forms.ComboBox
    Friend WithEvents chkEnableArea As System.Windows.Forms.CheckBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents nudPageSize As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkVerboseAPIData As System.Windows.Forms.CheckBox
    Friend WithEvents nudTimeoutSeconds As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents nudAPIDelay As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkGetPhotos As CheckBox
End Class
