<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmPremiSysDataManager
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
    Me.lblStatus = New System.Windows.Forms.Label()
    Me.btnDefaults = New System.Windows.Forms.Button()
    Me.btnOK = New System.Windows.Forms.Button()
    Me.btnTestConnect = New System.Windows.Forms.Button()
    Me.Label1 = New System.Windows.Forms.Label()
    Me.txtServerIP = New System.Windows.Forms.TextBox()
    Me.txtQueryPort = New System.Windows.Forms.TextBox()
    Me.Label2 = New System.Windows.Forms.Label()
    Me.txtUserName = New System.Windows.Forms.TextBox()
    Me.Label3 = New System.Windows.Forms.Label()
    Me.txtPassword = New System.Windows.Forms.TextBox()
    Me.Label4 = New System.Windows.Forms.Label()
    Me.txtDataPort = New System.Windows.Forms.TextBox()
    Me.Label5 = New System.Windows.Forms.Label()
    Me.txtTransactionPort = New System.Windows.Forms.TextBox()
    Me.Label6 = New System.Windows.Forms.Label()
    Me.TabControl1 = New System.Windows.Forms.TabControl()
    Me.TabPage1 = New System.Windows.Forms.TabPage()
    Me.btnBrowse = New System.Windows.Forms.Button()
    Me.Label13 = New System.Windows.Forms.Label()
    Me.txtPhotoLocation = New System.Windows.Forms.TextBox()
    Me.Label12 = New System.Windows.Forms.Label()
    Me.cboTimezoneInfo = New System.Windows.Forms.ComboBox()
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
    Me.ckhEnableDebugLog = New System.Windows.Forms.CheckBox()
    Me.TabControl1.SuspendLayout()
    Me.TabPage1.SuspendLayout()
    Me.TabPage2.SuspendLayout()
    Me.SuspendLayout()
    '
    'lblStatus
    '
    Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
    Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.lblStatus.Location = New System.Drawing.Point(0, 317)
    Me.lblStatus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.lblStatus.Name = "lblStatus"
    Me.lblStatus.Size = New System.Drawing.Size(952, 60)
    Me.lblStatus.TabIndex = 44
    Me.lblStatus.Text = "Status"
    '
    'btnDefaults
    '
    Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.btnDefaults.Location = New System.Drawing.Point(136, 272)
    Me.btnDefaults.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.btnDefaults.Name = "btnDefaults"
    Me.btnDefaults.Size = New System.Drawing.Size(84, 41)
    Me.btnDefaults.TabIndex = 48
    Me.btnDefaults.Text = "Defaults"
    Me.btnDefaults.UseVisualStyleBackColor = True
    '
    'btnOK
    '
    Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.btnOK.Location = New System.Drawing.Point(231, 272)
    Me.btnOK.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.btnOK.Name = "btnOK"
    Me.btnOK.Size = New System.Drawing.Size(137, 41)
    Me.btnOK.TabIndex = 47
    Me.btnOK.Text = "OK"
    Me.btnOK.UseVisualStyleBackColor = True
    '
    'btnTestConnect
    '
    Me.btnTestConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.btnTestConnect.Location = New System.Drawing.Point(12, 272)
    Me.btnTestConnect.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.btnTestConnect.Name = "btnTestConnect"
    Me.btnTestConnect.Size = New System.Drawing.Size(116, 41)
    Me.btnTestConnect.TabIndex = 46
    Me.btnTestConnect.Text = "Test Connect"
    Me.btnTestConnect.UseVisualStyleBackColor = True
    '
    'Label1
    '
    Me.Label1.AutoSize = True
    Me.Label1.Location = New System.Drawing.Point(7, 16)
    Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(71, 16)
    Me.Label1.TabIndex = 49
    Me.Label1.Text = "Server IP : "
    '
    'txtServerIP
    '
    Me.txtServerIP.Location = New System.Drawing.Point(169, 14)
    Me.txtServerIP.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.txtServerIP.Name = "txtServerIP"
    Me.txtServerIP.Size = New System.Drawing.Size(347, 22)
    Me.txtServerIP.TabIndex = 50
    '
    'txtQueryPort
    '
    Me.txtQueryPort.Location = New System.Drawing.Point(701, 15)
    Me.txtQueryPort.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.txtQueryPort.Name = "txtQueryPort"
    Me.txtQueryPort.Size = New System.Drawing.Size(76, 22)
    Me.txtQueryPort.TabIndex = 52
    '
    'Label2
    '
    Me.Label2.AutoSize = True
    Me.Label2.Location = New System.Drawing.Point(539, 18)
    Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.Label2.Name = "Label2"
    Me.Label2.Size = New System.Drawing.Size(100, 16)
    Me.Label2.TabIndex = 51
    Me.Label2.Text = "Query API Port :"
    '
    'txtUserName
    '
    Me.txtUserName.Location = New System.Drawing.Point(169, 55)
    Me.txtUserName.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.txtUserName.Name = "txtUserName"
    Me.txtUserName.Size = New System.Drawing.Size(347, 22)
    Me.txtUserName.TabIndex = 54
    '
    'Label3
    '
    Me.Label3.AutoSize = True
    Me.Label3.Location = New System.Drawing.Point(8, 58)
    Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.Label3.Name = "Label3"
    Me.Label3.Size = New System.Drawing.Size(82, 16)
    Me.Label3.TabIndex = 53
    Me.Label3.Text = "User Name :"
    '
    'txtPassword
    '
    Me.txtPassword.Location = New System.Drawing.Point(169, 100)
    Me.txtPassword.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.txtPassword.Name = "txtPassword"
    Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
    Me.txtPassword.Size = New System.Drawing.Size(347, 22)
    Me.txtPassword.TabIndex = 56
    '
    'Label4
    '
    Me.Label4.AutoSize = True
    Me.Label4.Location = New System.Drawing.Point(8, 100)
    Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.Label4.Name = "Label4"
    Me.Label4.Size = New System.Drawing.Size(73, 16)
    Me.Label4.TabIndex = 55
    Me.Label4.Text = "Password :"
    '
    'txtDataPort
    '
    Me.txtDataPort.Location = New System.Drawing.Point(701, 57)
    Me.txtDataPort.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.txtDataPort.Name = "txtDataPort"
    Me.txtDataPort.Size = New System.Drawing.Size(76, 22)
    Me.txtDataPort.TabIndex = 58
    '
    'Label5
    '
    Me.Label5.AutoSize = True
    Me.Label5.Location = New System.Drawing.Point(539, 60)
    Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.Label5.Name = "Label5"
    Me.Label5.Size = New System.Drawing.Size(93, 16)
    Me.Label5.TabIndex = 57
    Me.Label5.Text = "Data API Port :"
    '
    'txtTransactionPort
    '
    Me.txtTransactionPort.Location = New System.Drawing.Point(701, 98)
    Me.txtTransactionPort.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.txtTransactionPort.Name = "txtTransactionPort"
    Me.txtTransactionPort.Size = New System.Drawing.Size(76, 22)
    Me.txtTransactionPort.TabIndex = 60
    '
    'Label6
    '
    Me.Label6.AutoSize = True
    Me.Label6.Location = New System.Drawing.Point(539, 102)
    Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.Label6.Name = "Label6"
    Me.Label6.Size = New System.Drawing.Size(135, 16)
    Me.Label6.TabIndex = 59
    Me.Label6.Text = "Transaction API Port :"
    '
    'TabControl1
    '
    Me.TabControl1.Controls.Add(Me.TabPage1)
    Me.TabControl1.Controls.Add(Me.TabPage2)
    Me.TabControl1.Location = New System.Drawing.Point(12, 12)
    Me.TabControl1.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
    Me.TabControl1.Name = "TabControl1"
    Me.TabControl1.SelectedIndex = 0
    Me.TabControl1.Size = New System.Drawing.Size(843, 254)
    Me.TabControl1.TabIndex = 61
    '
    'TabPage1
    '
    Me.TabPage1.Controls.Add(Me.ckhEnableDebugLog)
    Me.TabPage1.Controls.Add(Me.btnBrowse)
    Me.TabPage1.Controls.Add(Me.Label13)
    Me.TabPage1.Controls.Add(Me.txtPhotoLocation)
    Me.TabPage1.Controls.Add(Me.Label12)
    Me.TabPage1.Controls.Add(Me.cboTimezoneInfo)
    Me.TabPage1.Controls.Add(Me.Label1)
    Me.TabPage1.Controls.Add(Me.txtTransactionPort)
    Me.TabPage1.Controls.Add(Me.txtServerIP)
    Me.TabPage1.Controls.Add(Me.Label6)
    Me.TabPage1.Controls.Add(Me.Label3)
    Me.TabPage1.Controls.Add(Me.txtDataPort)
    Me.TabPage1.Controls.Add(Me.txtUserName)
    Me.TabPage1.Controls.Add(Me.Label5)
    Me.TabPage1.Controls.Add(Me.Label4)
    Me.TabPage1.Controls.Add(Me.txtQueryPort)
    Me.TabPage1.Controls.Add(Me.txtPassword)
    Me.TabPage1.Controls.Add(Me.Label2)
    Me.TabPage1.Location = New System.Drawing.Point(4, 25)
    Me.TabPage1.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
    Me.TabPage1.Name = "TabPage1"
    Me.TabPage1.Padding = New System.Windows.Forms.Padding(3, 2, 3, 2)
    Me.TabPage1.Size = New System.Drawing.Size(835, 225)
    Me.TabPage1.TabIndex = 0
    Me.TabPage1.Text = "General"
    Me.TabPage1.UseVisualStyleBackColor = True
    '
    'btnBrowse
    '
    Me.btnBrowse.Location = New System.Drawing.Point(523, 186)
    Me.btnBrowse.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
    Me.btnBrowse.Name = "btnBrowse"
    Me.btnBrowse.Size = New System.Drawing.Size(75, 23)
    Me.btnBrowse.TabIndex = 89
    Me.btnBrowse.Text = "Browse"
    Me.btnBrowse.UseVisualStyleBackColor = True
    '
    'Label13
    '
    Me.Label13.AutoSize = True
    Me.Label13.Location = New System.Drawing.Point(11, 188)
    Me.Label13.Name = "Label13"
    Me.Label13.Size = New System.Drawing.Size(141, 16)
    Me.Label13.TabIndex = 88
    Me.Label13.Text = "Photo Share Location :"
    '
    'txtPhotoLocation
    '
    Me.txtPhotoLocation.Location = New System.Drawing.Point(169, 185)
    Me.txtPhotoLocation.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
    Me.txtPhotoLocation.Name = "txtPhotoLocation"
    Me.txtPhotoLocation.Size = New System.Drawing.Size(347, 22)
    Me.txtPhotoLocation.TabIndex = 87
    '
    'Label12
    '
    Me.Label12.AutoSize = True
    Me.Label12.Location = New System.Drawing.Point(11, 148)
    Me.Label12.Name = "Label12"
    Me.Label12.Size = New System.Drawing.Size(116, 16)
    Me.Label12.TabIndex = 86
    Me.Label12.Text = "Server Timezone :"
    '
    'cboTimezoneInfo
    '
    Me.cboTimezoneInfo.FormattingEnabled = True
    Me.cboTimezoneInfo.Location = New System.Drawing.Point(169, 145)
    Me.cboTimezoneInfo.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
    Me.cboTimezoneInfo.Name = "cboTimezoneInfo"
    Me.cboTimezoneInfo.Size = New System.Drawing.Size(347, 24)
    Me.cboTimezoneInfo.TabIndex = 85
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
    Me.TabPage2.Location = New System.Drawing.Point(4, 25)
    Me.TabPage2.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
    Me.TabPage2.Name = "TabPage2"
    Me.TabPage2.Padding = New System.Windows.Forms.Padding(3, 2, 3, 2)
    Me.TabPage2.Size = New System.Drawing.Size(835, 225)
    Me.TabPage2.TabIndex = 1
    Me.TabPage2.Text = "Database Details"
    Me.TabPage2.UseVisualStyleBackColor = True
    '
    'btnDbConnect
    '
    Me.btnDbConnect.Location = New System.Drawing.Point(485, 90)
    Me.btnDbConnect.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
    Me.btnDbConnect.Name = "btnDbConnect"
    Me.btnDbConnect.Size = New System.Drawing.Size(219, 36)
    Me.btnDbConnect.TabIndex = 76
    Me.btnDbConnect.Text = "Test Database Connection"
    Me.btnDbConnect.UseVisualStyleBackColor = True
    '
    'chkEnableDBConnection
    '
    Me.chkEnableDBConnection.AutoSize = True
    Me.chkEnableDBConnection.Location = New System.Drawing.Point(485, 22)
    Me.chkEnableDBConnection.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
    Me.chkEnableDBConnection.Name = "chkEnableDBConnection"
    Me.chkEnableDBConnection.Size = New System.Drawing.Size(205, 20)
    Me.chkEnableDBConnection.TabIndex = 75
    Me.chkEnableDBConnection.Text = "Enable Database Connection"
    Me.chkEnableDBConnection.UseVisualStyleBackColor = True
    '
    'Label11
    '
    Me.Label11.AutoSize = True
    Me.Label11.Location = New System.Drawing.Point(20, 161)
    Me.Label11.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.Label11.Name = "Label11"
    Me.Label11.Size = New System.Drawing.Size(107, 16)
    Me.Label11.TabIndex = 73
    Me.Label11.Text = "Database Name"
    '
    'txtDbName
    '
    Me.txtDbName.Location = New System.Drawing.Point(153, 160)
    Me.txtDbName.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.txtDbName.Name = "txtDbName"
    Me.txtDbName.Size = New System.Drawing.Size(231, 22)
    Me.txtDbName.TabIndex = 74
    '
    'Label7
    '
    Me.Label7.AutoSize = True
    Me.Label7.Location = New System.Drawing.Point(20, 58)
    Me.Label7.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.Label7.Name = "Label7"
    Me.Label7.Size = New System.Drawing.Size(31, 16)
    Me.Label7.TabIndex = 71
    Me.Label7.Text = "Port"
    '
    'txtdbPort
    '
    Me.txtdbPort.Location = New System.Drawing.Point(153, 55)
    Me.txtdbPort.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.txtdbPort.Name = "txtdbPort"
    Me.txtdbPort.Size = New System.Drawing.Size(93, 22)
    Me.txtdbPort.TabIndex = 72
    '
    'txtDbPassword
    '
    Me.txtDbPassword.Location = New System.Drawing.Point(153, 121)
    Me.txtDbPassword.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.txtDbPassword.Name = "txtDbPassword"
    Me.txtDbPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
    Me.txtDbPassword.Size = New System.Drawing.Size(231, 22)
    Me.txtDbPassword.TabIndex = 70
    '
    'Label8
    '
    Me.Label8.AutoSize = True
    Me.Label8.Location = New System.Drawing.Point(20, 124)
    Me.Label8.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.Label8.Name = "Label8"
    Me.Label8.Size = New System.Drawing.Size(67, 16)
    Me.Label8.TabIndex = 69
    Me.Label8.Text = "Password"
    '
    'txtDbUser
    '
    Me.txtDbUser.Location = New System.Drawing.Point(153, 86)
    Me.txtDbUser.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.txtDbUser.Name = "txtDbUser"
    Me.txtDbUser.Size = New System.Drawing.Size(231, 22)
    Me.txtDbUser.TabIndex = 68
    '
    'Label9
    '
    Me.Label9.AutoSize = True
    Me.Label9.Location = New System.Drawing.Point(20, 90)
    Me.Label9.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.Label9.Name = "Label9"
    Me.Label9.Size = New System.Drawing.Size(52, 16)
    Me.Label9.TabIndex = 67
    Me.Label9.Text = "User ID"
    '
    'Label10
    '
    Me.Label10.AutoSize = True
    Me.Label10.Location = New System.Drawing.Point(20, 23)
    Me.Label10.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.Label10.Name = "Label10"
    Me.Label10.Size = New System.Drawing.Size(110, 16)
    Me.Label10.TabIndex = 65
    Me.Label10.Text = "Database Server"
    '
    'txtDbServer
    '
    Me.txtDbServer.Location = New System.Drawing.Point(153, 22)
    Me.txtDbServer.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.txtDbServer.Name = "txtDbServer"
    Me.txtDbServer.Size = New System.Drawing.Size(231, 22)
    Me.txtDbServer.TabIndex = 66
    '
    'ckhEnableDebugLog
    '
    Me.ckhEnableDebugLog.AutoSize = True
    Me.ckhEnableDebugLog.Location = New System.Drawing.Point(550, 146)
    Me.ckhEnableDebugLog.Name = "ckhEnableDebugLog"
    Me.ckhEnableDebugLog.Size = New System.Drawing.Size(168, 20)
    Me.ckhEnableDebugLog.TabIndex = 90
    Me.ckhEnableDebugLog.Text = "Enable Debug Logging"
    Me.ckhEnableDebugLog.UseVisualStyleBackColor = True
    '
    'frmPremiSysDataManager
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(952, 377)
    Me.Controls.Add(Me.TabControl1)
    Me.Controls.Add(Me.btnDefaults)
    Me.Controls.Add(Me.btnOK)
    Me.Controls.Add(Me.btnTestConnect)
    Me.Controls.Add(Me.lblStatus)
    Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.MinimumSize = New System.Drawing.Size(966, 366)
    Me.Name = "frmPremiSysDataManager"
    Me.Text = "PremiSys Data Manager Setup"
    Me.TabControl1.ResumeLayout(False)
    Me.TabPage1.ResumeLayout(False)
    Me.TabPage1.PerformLayout()
    Me.TabPage2.ResumeLayout(False)
    Me.TabPage2.PerformLayout()
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents lblStatus As System.Windows.Forms.Label
  Friend WithEvents btnDefaults As System.Windows.Forms.Button
  Friend WithEvents btnOK As System.Windows.Forms.Button
  Friend WithEvents btnTestConnect As System.Windows.Forms.Button
  Friend WithEvents Label1 As System.Windows.Forms.Label
  Friend WithEvents txtServerIP As System.Windows.Forms.TextBox
  Friend WithEvents txtQueryPort As System.Windows.Forms.TextBox
  Friend WithEvents Label2 As System.Windows.Forms.Label
  Friend WithEvents txtUserName As System.Windows.Forms.TextBox
  Friend WithEvents Label3 As System.Windows.Forms.Label
  Friend WithEvents txtPassword As System.Windows.Forms.TextBox
  Friend WithEvents Label4 As System.Windows.Forms.Label
  Friend WithEvents txtDataPort As System.Windows.Forms.TextBox
  Friend WithEvents Label5 As System.Windows.Forms.Label
  Friend WithEvents txtTransactionPort As System.Windows.Forms.TextBox
  Friend WithEvents Label6 As System.Windows.Forms.Label
  Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
  Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
  Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
  Friend WithEvents Label7 As Label
  Friend WithEvents txtdbPort As TextBox
  Friend WithEvents txtDbPassword As TextBox
  Friend WithEvents Label8 As Label
  Friend WithEvents txtDbUser As TextBox
  Friend WithEvents Label9 As Label
  Friend WithEvents Label10 As Label
  Friend WithEvents txtDbServer As TextBox
  Friend WithEvents chkEnableDBConnection As CheckBox
  Friend WithEvents Label11 As Label
  Friend WithEvents txtDbName As TextBox
  Friend WithEvents btnDbConnect As Button
  Friend WithEvents Label12 As Label
  Friend WithEvents cboTimezoneInfo As ComboBox
  Friend WithEvents btnBrowse As Button
  Friend WithEvents Label13 As Label
  Friend WithEvents txtPhotoLocation As TextBox
  Friend WithEvents ckhEnableDebugLog As CheckBox
End Class
