<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBrivoDataManager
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.btnDefaults = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnTestConnect = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtClientID = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtClientSecret = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtAPIKey = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.txtStatus = New System.Windows.Forms.TextBox()
        Me.btnTestRefresh = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.chkHTTPS = New System.Windows.Forms.CheckBox()
        Me.btnCreateEventSubscriptions = New System.Windows.Forms.Button()
        Me.cbShowPassword = New System.Windows.Forms.CheckBox()
        Me.btnFillSites = New System.Windows.Forms.Button()
        Me.clbSites = New System.Windows.Forms.CheckedListBox()
        Me.txtSiteIDFilter = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtExternalServerName = New System.Windows.Forms.TextBox()
        Me.btnTestServerSettings = New System.Windows.Forms.Button()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtEventServerName = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtEventServerPort = New System.Windows.Forms.TextBox()
        Me.btnWebOccupancyCertificate = New System.Windows.Forms.Button()
        Me.txtEventServerErrorEmails = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtEventServerRoute = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.btnGetData = New System.Windows.Forms.Button()
        Me.cboDataCall = New System.Windows.Forms.ComboBox()
        Me.dgvData = New System.Windows.Forms.DataGridView()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.chkVerboseData = New System.Windows.Forms.CheckBox()
        Me.Panel1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        CType(Me.dgvData, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDefaults.Location = New System.Drawing.Point(198, 377)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(63, 33)
        Me.btnDefaults.TabIndex = 48
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOK.Location = New System.Drawing.Point(269, 377)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(113, 33)
        Me.btnOK.TabIndex = 47
        Me.btnOK.Text = "Save Changes"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnTestConnect.Location = New System.Drawing.Point(10, 377)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(87, 33)
        Me.btnTestConnect.TabIndex = 46
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(14, 35)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(55, 13)
        Me.Label2.TabIndex = 49
        Me.Label2.Text = "Username"
        '
        'txtUsername
        '
        Me.txtUsername.Location = New System.Drawing.Point(107, 32)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(264, 20)
        Me.txtUsername.TabIndex = 50
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(107, 58)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(264, 20)
        Me.txtPassword.TabIndex = 52
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(14, 61)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(53, 13)
        Me.Label3.TabIndex = 51
        Me.Label3.Text = "Password"
        '
        'txtClientID
        '
        Me.txtClientID.Location = New System.Drawing.Point(107, 84)
        Me.txtClientID.Name = "txtClientID"
        Me.txtClientID.Size = New System.Drawing.Size(326, 20)
        Me.txtClientID.TabIndex = 54
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(14, 87)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(69, 13)
        Me.Label4.TabIndex = 53
        Me.Label4.Text = "App Client ID"
        '
        'txtClientSecret
        '
        Me.txtClientSecret.Location = New System.Drawing.Point(107, 110)
        Me.txtClientSecret.Name = "txtClientSecret"
        Me.txtClientSecret.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtClientSecret.Size = New System.Drawing.Size(326, 20)
        Me.txtClientSecret.TabIndex = 56
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(14, 113)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(89, 13)
        Me.Label5.TabIndex = 55
        Me.Label5.Text = "App Client Secret"
        '
        'txtAPIKey
        '
        Me.txtAPIKey.Location = New System.Drawing.Point(107, 6)
        Me.txtAPIKey.Name = "txtAPIKey"
        Me.txtAPIKey.Size = New System.Drawing.Size(326, 20)
        Me.txtAPIKey.TabIndex = 58
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(14, 9)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(45, 13)
        Me.Label6.TabIndex = 57
        Me.Label6.Text = "API Key"
        '
        'Panel1
        '
        Me.Panel1.AutoScroll = True
        Me.Panel1.Controls.Add(Me.txtStatus)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 460)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(745, 105)
        Me.Panel1.TabIndex = 59
        '
        'txtStatus
        '
        Me.txtStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtStatus.Location = New System.Drawing.Point(0, 0)
        Me.txtStatus.Multiline = True
        Me.txtStatus.Name = "txtStatus"
        Me.txtStatus.ReadOnly = True
        Me.txtStatus.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtStatus.Size = New System.Drawing.Size(745, 105)
        Me.txtStatus.TabIndex = 0
        Me.txtStatus.Text = "Status"
        '
        'btnTestRefresh
        '
        Me.btnTestRefresh.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnTestRefresh.Location = New System.Drawing.Point(103, 377)
        Me.btnTestRefresh.Name = "btnTestRefresh"
        Me.btnTestRefresh.Size = New System.Drawing.Size(87, 33)
        Me.btnTestRefresh.TabIndex = 60
        Me.btnTestRefresh.Text = "Test Refresh"
        Me.btnTestRefresh.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(745, 460)
        Me.TabControl1.TabIndex = 61
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.chkVerboseData)
        Me.TabPage1.Controls.Add(Me.chkHTTPS)
        Me.TabPage1.Controls.Add(Me.btnCreateEventSubscriptions)
        Me.TabPage1.Controls.Add(Me.cbShowPassword)
        Me.TabPage1.Controls.Add(Me.btnFillSites)
        Me.TabPage1.Controls.Add(Me.clbSites)
        Me.TabPage1.Controls.Add(Me.txtSiteIDFilter)
        Me.TabPage1.Controls.Add(Me.Label13)
        Me.TabPage1.Controls.Add(Me.Label11)
        Me.TabPage1.Controls.Add(Me.txtExternalServerName)
        Me.TabPage1.Controls.Add(Me.btnTestServerSettings)
        Me.TabPage1.Controls.Add(Me.Label10)
        Me.TabPage1.Controls.Add(Me.txtEventServerName)
        Me.TabPage1.Controls.Add(Me.Label9)
        Me.TabPage1.Controls.Add(Me.txtEventServerPort)
        Me.TabPage1.Controls.Add(Me.btnWebOccupancyCertificate)
        Me.TabPage1.Controls.Add(Me.txtEventServerErrorEmails)
        Me.TabPage1.Controls.Add(Me.Label8)
        Me.TabPage1.Controls.Add(Me.txtEventServerRoute)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.btnTestRefresh)
        Me.TabPage1.Controls.Add(Me.btnOK)
        Me.TabPage1.Controls.Add(Me.txtAPIKey)
        Me.TabPage1.Controls.Add(Me.btnTestConnect)
        Me.TabPage1.Controls.Add(Me.Label6)
        Me.TabPage1.Controls.Add(Me.btnDefaults)
        Me.TabPage1.Controls.Add(Me.txtClientSecret)
        Me.TabPage1.Controls.Add(Me.Label5)
        Me.TabPage1.Controls.Add(Me.txtClientID)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.Label4)
        Me.TabPage1.Controls.Add(Me.txtUsername)
        Me.TabPage1.Controls.Add(Me.txtPassword)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(737, 434)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Setup"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'chkHTTPS
        '
        Me.chkHTTPS.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.chkHTTPS.AutoSize = True
        Me.chkHTTPS.Location = New System.Drawing.Point(279, 227)
        Me.chkHTTPS.Name = "chkHTTPS"
        Me.chkHTTPS.Size = New System.Drawing.Size(62, 17)
        Me.chkHTTPS.TabIndex = 128
        Me.chkHTTPS.Text = "HTTPS"
        Me.chkHTTPS.UseVisualStyleBackColor = True
        '
        'btnCreateEventSubscriptions
        '
        Me.btnCreateEventSubscriptions.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnCreateEventSubscriptions.Location = New System.Drawing.Point(497, 305)
        Me.btnCreateEventSubscriptions.Name = "btnCreateEventSubscriptions"
        Me.btnCreateEventSubscriptions.Size = New System.Drawing.Size(117, 46)
        Me.btnCreateEventSubscriptions.TabIndex = 127
        Me.btnCreateEventSubscriptions.Text = "Test Brivo Event Subscriptions"
        Me.btnCreateEventSubscriptions.UseVisualStyleBackColor = True
        '
        'cbShowPassword
        '
        Me.cbShowPassword.AutoSize = True
        Me.cbShowPassword.Location = New System.Drawing.Point(380, 60)
        Me.cbShowPassword.Name = "cbShowPassword"
        Me.cbShowPassword.Size = New System.Drawing.Size(53, 17)
        Me.cbShowPassword.TabIndex = 125
        Me.cbShowPassword.Text = "Show"
        Me.cbShowPassword.UseVisualStyleBackColor = True
        '
        'btnFillSites
        '
        Me.btnFillSites.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnFillSites.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnFillSites.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnFillSites.Location = New System.Drawing.Point(439, 164)
        Me.btnFillSites.Name = "btnFillSites"
        Me.btnFillSites.Size = New System.Drawing.Size(81, 31)
        Me.btnFillSites.TabIndex = 124
        Me.btnFillSites.Text = "Fill Sites"
        Me.btnFillSites.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnFillSites.UseVisualStyleBackColor = True
        '
        'clbSites
        '
        Me.clbSites.CheckOnClick = True
        Me.clbSites.FormattingEnabled = True
        Me.clbSites.Location = New System.Drawing.Point(17, 162)
        Me.clbSites.Name = "clbSites"
        Me.clbSites.Size = New System.Drawing.Size(416, 49)
        Me.clbSites.TabIndex = 123
        '
        'txtSiteIDFilter
        '
        Me.txtSiteIDFilter.Location = New System.Drawing.Point(107, 136)
        Me.txtSiteIDFilter.Name = "txtSiteIDFilter"
        Me.txtSiteIDFilter.Size = New System.Drawing.Size(326, 20)
        Me.txtSiteIDFilter.TabIndex = 122
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(14, 139)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(44, 13)
        Me.Label13.TabIndex = 121
        Me.Label13.Text = "Site IDs"
        '
        'Label11
        '
        Me.Label11.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(16, 253)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(110, 13)
        Me.Label11.TabIndex = 117
        Me.Label11.Text = "External Server Name"
        '
        'txtExternalServerName
        '
        Me.txtExternalServerName.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.txtExternalServerName.Location = New System.Drawing.Point(147, 251)
        Me.txtExternalServerName.Name = "txtExternalServerName"
        Me.txtExternalServerName.Size = New System.Drawing.Size(344, 20)
        Me.txtExternalServerName.TabIndex = 118
        '
        'btnTestServerSettings
        '
        Me.btnTestServerSettings.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnTestServerSettings.Location = New System.Drawing.Point(497, 259)
        Me.btnTestServerSettings.Name = "btnTestServerSettings"
        Me.btnTestServerSettings.Size = New System.Drawing.Size(117, 46)
        Me.btnTestServerSettings.TabIndex = 116
        Me.btnTestServerSettings.Text = "Test Local Event Server"
        Me.btnTestServerSettings.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(16, 279)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(100, 13)
        Me.Label10.TabIndex = 114
        Me.Label10.Text = "Event Server Name"
        '
        'txtEventServerName
        '
        Me.txtEventServerName.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.txtEventServerName.Location = New System.Drawing.Point(147, 277)
        Me.txtEventServerName.Name = "txtEventServerName"
        Me.txtEventServerName.Size = New System.Drawing.Size(344, 20)
        Me.txtEventServerName.TabIndex = 115
        '
        'Label9
        '
        Me.Label9.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(356, 227)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(26, 13)
        Me.Label9.TabIndex = 113
        Me.Label9.Text = "Port"
        '
        'txtEventServerPort
        '
        Me.txtEventServerPort.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.txtEventServerPort.Location = New System.Drawing.Point(391, 225)
        Me.txtEventServerPort.Name = "txtEventServerPort"
        Me.txtEventServerPort.Size = New System.Drawing.Size(100, 20)
        Me.txtEventServerPort.TabIndex = 112
        Me.txtEventServerPort.Text = "443"
        '
        'btnWebOccupancyCertificate
        '
        Me.btnWebOccupancyCertificate.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnWebOccupancyCertificate.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnWebOccupancyCertificate.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnWebOccupancyCertificate.Location = New System.Drawing.Point(497, 228)
        Me.btnWebOccupancyCertificate.Name = "btnWebOccupancyCertificate"
        Me.btnWebOccupancyCertificate.Size = New System.Drawing.Size(117, 31)
        Me.btnWebOccupancyCertificate.TabIndex = 111
        Me.btnWebOccupancyCertificate.Text = "Certificate"
        Me.btnWebOccupancyCertificate.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnWebOccupancyCertificate.UseVisualStyleBackColor = True
        Me.btnWebOccupancyCertificate.Visible = False
        '
        'txtEventServerErrorEmails
        '
        Me.txtEventServerErrorEmails.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.txtEventServerErrorEmails.Location = New System.Drawing.Point(147, 329)
        Me.txtEventServerErrorEmails.Name = "txtEventServerErrorEmails"
        Me.txtEventServerErrorEmails.Size = New System.Drawing.Size(344, 20)
        Me.txtEventServerErrorEmails.TabIndex = 62
        '
        'Label8
        '
        Me.Label8.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(14, 331)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(127, 13)
        Me.Label8.TabIndex = 61
        Me.Label8.Text = "Event Server Error Emails"
        '
        'txtEventServerRoute
        '
        Me.txtEventServerRoute.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.txtEventServerRoute.Location = New System.Drawing.Point(147, 303)
        Me.txtEventServerRoute.Name = "txtEventServerRoute"
        Me.txtEventServerRoute.Size = New System.Drawing.Size(344, 20)
        Me.txtEventServerRoute.TabIndex = 62
        Me.txtEventServerRoute.Text = "/brivo_events"
        '
        'Label1
        '
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(14, 305)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(101, 13)
        Me.Label1.TabIndex = 61
        Me.Label1.Text = "Event Server Route"
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.Label7)
        Me.TabPage2.Controls.Add(Me.btnGetData)
        Me.TabPage2.Controls.Add(Me.cboDataCall)
        Me.TabPage2.Controls.Add(Me.dgvData)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(737, 434)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Data"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(6, 7)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(44, 18)
        Me.Label7.TabIndex = 3
        Me.Label7.Text = "Table"
        '
        'btnGetData
        '
        Me.btnGetData.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnGetData.Location = New System.Drawing.Point(298, 3)
        Me.btnGetData.Name = "btnGetData"
        Me.btnGetData.Size = New System.Drawing.Size(118, 27)
        Me.btnGetData.TabIndex = 2
        Me.btnGetData.Text = "Get Data"
        Me.btnGetData.UseVisualStyleBackColor = True
        '
        'cboDataCall
        '
        Me.cboDataCall.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboDataCall.FormattingEnabled = True
        Me.cboDataCall.Location = New System.Drawing.Point(60, 4)
        Me.cboDataCall.Name = "cboDataCall"
        Me.cboDataCall.Size = New System.Drawing.Size(232, 26)
        Me.cboDataCall.TabIndex = 1
        '
        'dgvData
        '
        Me.dgvData.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.dgvData.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvData.Location = New System.Drawing.Point(3, 36)
        Me.dgvData.Name = "dgvData"
        Me.dgvData.RowHeadersWidth = 62
        Me.dgvData.Size = New System.Drawing.Size(700, 266)
        Me.dgvData.TabIndex = 0
        '
        'chkVerboseData
        '
        Me.chkVerboseData.AutoSize = True
        Me.chkVerboseData.Location = New System.Drawing.Point(439, 9)
        Me.chkVerboseData.Name = "chkVerboseData"
        Me.chkVerboseData.Size = New System.Drawing.Size(91, 17)
        Me.chkVerboseData.TabIndex = 129
        Me.chkVerboseData.Text = "Verbose Data"
        Me.chkVerboseData.UseVisualStyleBackColor = True
        '
        'frmBrivoDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(745, 565)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.Panel1)
        Me.MinimumSize = New System.Drawing.Size(728, 302)
        Me.Name = "frmBrivoDataManager"
        Me.ShowIcon = False
        Me.Text = "Brivo Data Manager Setup"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        CType(Me.dgvData, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnDefaults As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnTestConnect As System.Windows.Forms.Button
    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtClientID As System.Windows.Forms.TextBox
    Friend WithEvents txtClientSecret As System.Windows.Forms.TextBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents btnTestRefresh As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents dgvData As System.Windows.Forms.DataGridView
    Friend WithEvents btnGetData As System.Windows.Forms.Button
    Friend WithEvents cboDataCall As System.Windows.Forms.ComboBox
    Friend WithEvents txtEventServerRoute As System.Windows.Forms.TextBox
    Friend WithEvents btnWebOccupancyCertificate As Button
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents btnTestServerSettings As Button
    Friend WithEvents txtExternalServerName As TextBox
    Friend WithEvents txtSiteIDFilter As TextBox
    Friend WithEvents btnFillSites As Button
    Friend WithEvents clbSites As CheckedListBox
    Friend WithEvents cbShowPassword As CheckBox
    Friend WithEvents btnCreateEventSubscriptions As Button
    Friend WithEvents chkHTTPS As CheckBox
    Protected WithEvents txtStatus As TextBox
    Private components As System.ComponentModel.IContainer
    Friend WithEvents Label1, Label2, Label3, Label4, Label5, Label6, Label7, Label8, Label9, Label10, Label11, Label13 As Label
    Friend WithEvents txtAPIKey, txtEventServerErrorEmails, txtEventServerName, txtEventServerPort As TextBox
    Friend WithEvents chkVerboseData As CheckBox
End Class
