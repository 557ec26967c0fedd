<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRS2RestDataManager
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
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.btnDefaults = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.tbGeneral = New System.Windows.Forms.TabPage()
        Me.chkActiveOnly = New System.Windows.Forms.CheckBox()
        Me.chkVerboseLog = New System.Windows.Forms.CheckBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.cboTimezoneInfo = New System.Windows.Forms.ComboBox()
        Me.nudPageSize = New System.Windows.Forms.NumericUpDown()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cboSites = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkDataProtect = New System.Windows.Forms.CheckBox()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtAPIToken = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.chkValidateCert = New System.Windows.Forms.CheckBox()
        Me.txtAPIPort = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtServerIP = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnTestConnect = New System.Windows.Forms.Button()
        Me.tbCustomMapping = New System.Windows.Forms.TabPage()
        Me.ctlRS2CustomUserFields = New DataManagerBase.ctlCustomFields()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.TabControl1.SuspendLayout()
        Me.tbGeneral.SuspendLayout()
        CType(Me.nudPageSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.tbCustomMapping.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Location = New System.Drawing.Point(0, 400)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(714, 69)
        Me.lblStatus.TabIndex = 44
        Me.lblStatus.Text = "Status"
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.Location = New System.Drawing.Point(12, 15)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(63, 33)
        Me.btnDefaults.TabIndex = 48
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(81, 15)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(103, 33)
        Me.btnOK.TabIndex = 47
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.tbGeneral)
        Me.TabControl1.Controls.Add(Me.tbCustomMapping)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Margin = New System.Windows.Forms.Padding(1)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(714, 400)
        Me.TabControl1.TabIndex = 145
        '
        'tbGeneral
        '
        Me.tbGeneral.Controls.Add(Me.chkActiveOnly)
        Me.tbGeneral.Controls.Add(Me.chkVerboseLog)
        Me.tbGeneral.Controls.Add(Me.Label8)
        Me.tbGeneral.Controls.Add(Me.cboTimezoneInfo)
        Me.tbGeneral.Controls.Add(Me.nudPageSize)
        Me.tbGeneral.Controls.Add(Me.Label7)
        Me.tbGeneral.Controls.Add(Me.cboSites)
        Me.tbGeneral.Controls.Add(Me.Label6)
        Me.tbGeneral.Controls.Add(Me.GroupBox1)
        Me.tbGeneral.Controls.Add(Me.chkValidateCert)
        Me.tbGeneral.Controls.Add(Me.txtAPIPort)
        Me.tbGeneral.Controls.Add(Me.Label2)
        Me.tbGeneral.Controls.Add(Me.txtServerIP)
        Me.tbGeneral.Controls.Add(Me.Label1)
        Me.tbGeneral.Controls.Add(Me.btnTestConnect)
        Me.tbGeneral.Location = New System.Drawing.Point(4, 22)
        Me.tbGeneral.Margin = New System.Windows.Forms.Padding(1)
        Me.tbGeneral.Name = "tbGeneral"
        Me.tbGeneral.Padding = New System.Windows.Forms.Padding(1)
        Me.tbGeneral.Size = New System.Drawing.Size(706, 374)
        Me.tbGeneral.TabIndex = 0
        Me.tbGeneral.Text = "General"
        Me.tbGeneral.UseVisualStyleBackColor = True
        '
        'chkActiveOnly
        '
        Me.chkActiveOnly.AutoSize = True
        Me.chkActiveOnly.Location = New System.Drawing.Point(218, 258)
        Me.chkActiveOnly.Name = "chkActiveOnly"
        Me.chkActiveOnly.Size = New System.Drawing.Size(139, 17)
        Me.chkActiveOnly.TabIndex = 159
        Me.chkActiveOnly.Text = "Active Cardholders Only"
        Me.chkActiveOnly.UseVisualStyleBackColor = True
        '
        'chkVerboseLog
        '
        Me.chkVerboseLog.AutoSize = True
        Me.chkVerboseLog.Location = New System.Drawing.Point(469, 258)
        Me.chkVerboseLog.Name = "chkVerboseLog"
        Me.chkVerboseLog.Size = New System.Drawing.Size(111, 17)
        Me.chkVerboseLog.TabIndex = 158
        Me.chkVerboseLog.Text = "Verbose API Data"
        Me.chkVerboseLog.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(24, 58)
        Me.Label8.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(87, 13)
        Me.Label8.TabIndex = 157
        Me.Label8.Text = "Server Timezone"
        '
        'cboTimezoneInfo
        '
        Me.cboTimezoneInfo.FormattingEnabled = True
        Me.cboTimezoneInfo.Location = New System.Drawing.Point(193, 54)
        Me.cboTimezoneInfo.Margin = New System.Windows.Forms.Padding(2)
        Me.cboTimezoneInfo.Name = "cboTimezoneInfo"
        Me.cboTimezoneInfo.Size = New System.Drawing.Size(264, 21)
        Me.cboTimezoneInfo.TabIndex = 156
        '
        'nudPageSize
        '
        Me.nudPageSize.Increment = New Decimal(New Integer() {50, 0, 0, 0})
        Me.nudPageSize.Location = New System.Drawing.Point(104, 255)
        Me.nudPageSize.Margin = New System.Windows.Forms.Padding(2)
        Me.nudPageSize.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.nudPageSize.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.nudPageSize.Name = "nudPageSize"
        Me.nudPageSize.Size = New System.Drawing.Size(90, 20)
        Me.nudPageSize.TabIndex = 155
        Me.nudPageSize.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(24, 258)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(53, 13)
        Me.Label7.TabIndex = 154
        Me.Label7.Text = "Page size"
        '
        'cboSites
        '
        Me.cboSites.FormattingEnabled = True
        Me.cboSites.Location = New System.Drawing.Point(104, 229)
        Me.cboSites.Margin = New System.Windows.Forms.Padding(2)
        Me.cboSites.Name = "cboSites"
        Me.cboSites.Size = New System.Drawing.Size(236, 21)
        Me.cboSites.TabIndex = 153
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(24, 232)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(58, 13)
        Me.Label6.TabIndex = 152
        Me.Label6.Text = "Select Site"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkDataProtect)
        Me.GroupBox1.Controls.Add(Me.txtUsername)
        Me.GroupBox1.Controls.Add(Me.txtPassword)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.txtAPIToken)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Location = New System.Drawing.Point(11, 83)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(539, 135)
        Me.GroupBox1.TabIndex = 151
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "RS2 Credentials"
        '
        'chkDataProtect
        '
        Me.chkDataProtect.AutoSize = True
        Me.chkDataProtect.Location = New System.Drawing.Point(182, 111)
        Me.chkDataProtect.Name = "chkDataProtect"
        Me.chkDataProtect.Size = New System.Drawing.Size(122, 17)
        Me.chkDataProtect.TabIndex = 142
        Me.chkDataProtect.Text = "Enable Data Protect"
        Me.chkDataProtect.UseVisualStyleBackColor = True
        '
        'txtUsername
        '
        Me.txtUsername.Location = New System.Drawing.Point(182, 19)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(236, 20)
        Me.txtUsername.TabIndex = 75
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(182, 49)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(236, 20)
        Me.txtPassword.TabIndex = 77
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 22)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(57, 13)
        Me.Label5.TabIndex = 74
        Me.Label5.Text = "UserName"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 53)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(53, 13)
        Me.Label4.TabIndex = 76
        Me.Label4.Text = "Password"
        '
        'txtAPIToken
        '
        Me.txtAPIToken.Location = New System.Drawing.Point(182, 79)
        Me.txtAPIToken.Name = "txtAPIToken"
        Me.txtAPIToken.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtAPIToken.Size = New System.Drawing.Size(351, 20)
        Me.txtAPIToken.TabIndex = 54
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(13, 84)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(58, 13)
        Me.Label3.TabIndex = 53
        Me.Label3.Text = "API Token"
        '
        'chkValidateCert
        '
        Me.chkValidateCert.AutoSize = True
        Me.chkValidateCert.Location = New System.Drawing.Point(469, 234)
        Me.chkValidateCert.Name = "chkValidateCert"
        Me.chkValidateCert.Size = New System.Drawing.Size(109, 17)
        Me.chkValidateCert.TabIndex = 150
        Me.chkValidateCert.Text = "Validate SSL Cert"
        Me.chkValidateCert.UseVisualStyleBackColor = True
        '
        'txtAPIPort
        '
        Me.txtAPIPort.Location = New System.Drawing.Point(582, 22)
        Me.txtAPIPort.Name = "txtAPIPort"
        Me.txtAPIPort.Size = New System.Drawing.Size(74, 20)
        Me.txtAPIPort.TabIndex = 149
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(530, 26)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(46, 13)
        Me.Label2.TabIndex = 148
        Me.Label2.Text = "API Port"
        '
        'txtServerIP
        '
        Me.txtServerIP.Location = New System.Drawing.Point(193, 22)
        Me.txtServerIP.Name = "txtServerIP"
        Me.txtServerIP.Size = New System.Drawing.Size(264, 20)
        Me.txtServerIP.TabIndex = 147
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(24, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(51, 13)
        Me.Label1.TabIndex = 146
        Me.Label1.Text = "Server IP"
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Location = New System.Drawing.Point(568, 148)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(87, 33)
        Me.btnTestConnect.TabIndex = 145
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'tbCustomMapping
        '
        Me.tbCustomMapping.Controls.Add(Me.ctlRS2CustomUserFields)
        Me.tbCustomMapping.Location = New System.Drawing.Point(4, 22)
        Me.tbCustomMapping.Margin = New System.Windows.Forms.Padding(1)
        Me.tbCustomMapping.Name = "tbCustomMapping"
        Me.tbCustomMapping.Padding = New System.Windows.Forms.Padding(1)
        Me.tbCustomMapping.Size = New System.Drawing.Size(706, 374)
        Me.tbCustomMapping.TabIndex = 1
        Me.tbCustomMapping.Text = "Custom Mappings"
        Me.tbCustomMapping.UseVisualStyleBackColor = True
        '
        'ctlRS2CustomUserFields
        '
        Me.ctlRS2CustomUserFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlRS2CustomUserFields.Location = New System.Drawing.Point(1, 1)
        Me.ctlRS2CustomUserFields.Margin = New System.Windows.Forms.Padding(4)
        Me.ctlRS2CustomUserFields.Name = "ctlRS2CustomUserFields"
        Me.ctlRS2CustomUserFields.Size = New System.Drawing.Size(704, 372)
        Me.ctlRS2CustomUserFields.TabIndex = 132
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnOK)
        Me.Panel1.Controls.Add(Me.btnDefaults)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 349)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(714, 51)
        Me.Panel1.TabIndex = 146
        '
        'frmRS2RestDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(714, 469)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.lblStatus)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(415, 262)
        Me.Name = "frmRS2RestDataManager"
        Me.ShowIcon = False
        Me.Text = "RS2 Data Manager Setup"
        Me.TabControl1.ResumeLayout(False)
        Me.tbGeneral.ResumeLayout(False)
        Me.tbGeneral.PerformLayout()
        CType(Me.nudPageSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.tbCustomMapping.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents btnDefaults As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents tbGeneral As System.Windows.Forms.TabPage
    Friend WithEvents chkActiveOnly As System.Windows.Forms.CheckBox
    Friend WithEvents chkVerboseLog As System.Windows.Forms.CheckBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cboTimezoneInfo As System.Windows.Forms.ComboBox
    Friend WithEvents nudPageSize As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cboSites As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents chkDataProtect As System.Windows.Forms.CheckBox
    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtAPIToken As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents chkValidateCert As System.Windows.Forms.CheckBox
    Friend WithEvents txtAPIPort As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtServerIP As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnTestConnect As System.Windows.Forms.Button
    Friend WithEvents tbCustomMapping As System.Windows.Forms.TabPage
    Friend WithEvents ctlRS2CustomUserFields As DataManagerBase.ctlCustomFields
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
End Class
