Imports IxsaNex.ACTPublicAPI
Namespace Global.IxsaNex
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmZenbebexActProDataManager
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
        Me.btnTestConnect = New System.Windows.Forms.Button()
        Me.lblDomain = New System.Windows.Forms.Label()
        Me.txtDomain = New System.Windows.Forms.TextBox()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.txtDBPassword = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtDBUserName = New System.Windows.Forms.TextBox()
        Me.cboTimezoneInfo = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtServerIP = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtServicePort = New System.Windows.Forms.TextBox()
        Me.cboManualLoginZone = New System.Windows.Forms.ComboBox()
        Me.cboManualLogoutZone = New System.Windows.Forms.ComboBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.nudPageSize = New System.Windows.Forms.NumericUpDown()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.nudActivityHrs = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        CType(Me.nudPageSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudActivityHrs, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Location = New System.Drawing.Point(0, 356)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(714, 49)
        Me.lblStatus.TabIndex = 44
        Me.lblStatus.Text = "Status"
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.Location = New System.Drawing.Point(102, 320)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(63, 33)
        Me.btnDefaults.TabIndex = 48
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(173, 320)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(103, 33)
        Me.btnOK.TabIndex = 47
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnect.Location = New System.Drawing.Point(9, 320)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(87, 33)
        Me.btnTestConnect.TabIndex = 46
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'lblDomain
        '
        Me.lblDomain.AutoSize = True
        Me.lblDomain.Location = New System.Drawing.Point(9, 30)
        Me.lblDomain.Name = "lblDomain"
        Me.lblDomain.Size = New System.Drawing.Size(43, 13)
        Me.lblDomain.TabIndex = 49
        Me.lblDomain.Text = "Domain"
        '
        'txtDomain
        '
        Me.txtDomain.Location = New System.Drawing.Point(78, 30)
        Me.txtDomain.Name = "txtDomain"
        Me.txtDomain.Size = New System.Drawing.Size(252, 20)
        Me.txtDomain.TabIndex = 50
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(78, 60)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(252, 20)
        Me.txtUserName.TabIndex = 52
        '
        'lblUser
        '
        Me.lblUser.AutoSize = True
        Me.lblUser.Location = New System.Drawing.Point(9, 60)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(60, 13)
        Me.lblUser.TabIndex = 51
        Me.lblUser.Text = "User Name"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(78, 95)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(252, 20)
        Me.txtPassword.TabIndex = 54
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(9, 95)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(53, 13)
        Me.lblPassword.TabIndex = 53
        Me.lblPassword.Text = "Password"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lblDomain)
        Me.GroupBox1.Controls.Add(Me.txtDomain)
        Me.GroupBox1.Controls.Add(Me.txtPassword)
        Me.GroupBox1.Controls.Add(Me.lblUser)
        Me.GroupBox1.Controls.Add(Me.lblPassword)
        Me.GroupBox1.Controls.Add(Me.txtUserName)
        Me.GroupBox1.Location = New System.Drawing.Point(9, 10)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.GroupBox1.Size = New System.Drawing.Size(356, 130)
        Me.GroupBox1.TabIndex = 55
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Domain Credentials"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtDBPassword)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.txtDBUserName)
        Me.GroupBox2.Location = New System.Drawing.Point(393, 10)
        Me.GroupBox2.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Padding = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.GroupBox2.Size = New System.Drawing.Size(312, 101)
        Me.GroupBox2.TabIndex = 56
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Database Credentials"
        '
        'txtDBPassword
        '
        Me.txtDBPassword.Location = New System.Drawing.Point(87, 72)
        Me.txtDBPassword.Name = "txtDBPassword"
        Me.txtDBPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtDBPassword.Size = New System.Drawing.Size(221, 20)
        Me.txtDBPassword.TabIndex = 58
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(18, 41)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(60, 13)
        Me.Label1.TabIndex = 55
        Me.Label1.Text = "User Name"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(18, 72)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 13)
        Me.Label2.TabIndex = 57
        Me.Label2.Text = "Password"
        '
        'txtDBUserName
        '
        Me.txtDBUserName.Location = New System.Drawing.Point(87, 41)
        Me.txtDBUserName.Name = "txtDBUserName"
        Me.txtDBUserName.Size = New System.Drawing.Size(221, 20)
        Me.txtDBUserName.TabIndex = 56
        '
        'cboTimezoneInfo
        '
        Me.cboTimezoneInfo.FormattingEnabled = True
        Me.cboTimezoneInfo.Location = New System.Drawing.Point(113, 223)
        Me.cboTimezoneInfo.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.cboTimezoneInfo.Name = "cboTimezoneInfo"
        Me.cboTimezoneInfo.Size = New System.Drawing.Size(226, 21)
        Me.cboTimezoneInfo.TabIndex = 59
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(18, 227)
        Me.Label4.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(87, 13)
        Me.Label4.TabIndex = 60
        Me.Label4.Text = "Server Timezone"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(18, 159)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(91, 13)
        Me.Label6.TabIndex = 63
        Me.Label6.Text = "ACTPro Server IP"
        '
        'txtServerIP
        '
        Me.txtServerIP.Location = New System.Drawing.Point(113, 155)
        Me.txtServerIP.Name = "txtServerIP"
        Me.txtServerIP.Size = New System.Drawing.Size(226, 20)
        Me.txtServerIP.TabIndex = 64
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(18, 193)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(26, 13)
        Me.Label7.TabIndex = 65
        Me.Label7.Text = "Port"
        '
        'txtServicePort
        '
        Me.txtServicePort.Location = New System.Drawing.Point(113, 189)
        Me.txtServicePort.Name = "txtServicePort"
        Me.txtServicePort.Size = New System.Drawing.Size(79, 20)
        Me.txtServicePort.TabIndex = 66
        Me.txtServicePort.Text = "8004"
        '
        'cboManualLoginZone
        '
        Me.cboManualLoginZone.FormattingEnabled = True
        Me.cboManualLoginZone.Location = New System.Drawing.Point(87, 30)
        Me.cboManualLoginZone.Margin = New System.Windows.Forms.Padding(2)
        Me.cboManualLoginZone.Name = "cboManualLoginZone"
        Me.cboManualLoginZone.Size = New System.Drawing.Size(220, 21)
        Me.cboManualLoginZone.TabIndex = 67
        '
        'cboManualLogoutZone
        '
        Me.cboManualLogoutZone.FormattingEnabled = True
        Me.cboManualLogoutZone.Location = New System.Drawing.Point(87, 69)
        Me.cboManualLogoutZone.Margin = New System.Windows.Forms.Padding(2)
        Me.cboManualLogoutZone.Name = "cboManualLogoutZone"
        Me.cboManualLogoutZone.Size = New System.Drawing.Size(220, 21)
        Me.cboManualLogoutZone.TabIndex = 69
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label8)
        Me.GroupBox3.Controls.Add(Me.Label9)
        Me.GroupBox3.Controls.Add(Me.cboManualLogoutZone)
        Me.GroupBox3.Controls.Add(Me.cboManualLoginZone)
        Me.GroupBox3.Location = New System.Drawing.Point(393, 116)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(312, 109)
        Me.GroupBox3.TabIndex = 70
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Manual Login/Logout Zones"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(18, 33)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(33, 13)
        Me.Label8.TabIndex = 71
        Me.Label8.Text = "Login"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(18, 72)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(40, 13)
        Me.Label9.TabIndex = 72
        Me.Label9.Text = "Logout"
        '
        'nudPageSize
        '
        Me.nudPageSize.Increment = New Decimal(New Integer() {100, 0, 0, 0})
        Me.nudPageSize.Location = New System.Drawing.Point(563, 270)
        Me.nudPageSize.Margin = New System.Windows.Forms.Padding(2)
        Me.nudPageSize.Maximum = New Decimal(New Integer() {20000, 0, 0, 0})
        Me.nudPageSize.Minimum = New Decimal(New Integer() {100, 0, 0, 0})
        Me.nudPageSize.Name = "nudPageSize"
        Me.nudPageSize.Size = New System.Drawing.Size(73, 20)
        Me.nudPageSize.TabIndex = 74
        Me.nudPageSize.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(408, 273)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(55, 13)
        Me.Label5.TabIndex = 73
        Me.Label5.Text = "Page Size"
        '
        'nudActivityHrs
        '
        Me.nudActivityHrs.Location = New System.Drawing.Point(563, 243)
        Me.nudActivityHrs.Margin = New System.Windows.Forms.Padding(2)
        Me.nudActivityHrs.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudActivityHrs.Name = "nudActivityHrs"
        Me.nudActivityHrs.Size = New System.Drawing.Size(73, 20)
        Me.nudActivityHrs.TabIndex = 72
        Me.nudActivityHrs.Value = New Decimal(New Integer() {24, 0, 0, 0})
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(408, 246)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(135, 13)
        Me.Label3.TabIndex = 71
        Me.Label3.Text = "Hours for activity download"
        '
        'frmZenbebexActProDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(714, 405)
        Me.Controls.Add(Me.nudPageSize)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.nudActivityHrs)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtServerIP)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.txtServicePort)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.cboTimezoneInfo)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnTestConnect)
        Me.Controls.Add(Me.lblStatus)
        Me.MinimumSize = New System.Drawing.Size(729, 306)
        Me.Name = "frmZenbebexActProDataManager"
        Me.Text = "Zenbebex Data Manager Setup"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        CType(Me.nudPageSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudActivityHrs, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents btnDefaults As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnTestConnect As System.Windows.Forms.Button
    Friend WithEvents lblDomain As System.Windows.Forms.Label
    Friend WithEvents txtDomain As System.Windows.Forms.TextBox
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents lblUser As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents txtDBPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtDBUserName As System.Windows.Forms.TextBox
    Friend WithEvents cboTimezoneInfo As ComboBox
    Friend WithEvents Label4 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents txtServerIP As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents txtServicePort As TextBox
    Friend WithEvents cboManualLoginZone As ComboBox
    Friend WithEvents cboManualLogoutZone As ComboBox
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents Label8 As Label
    Friend WithEvents Label9 As Label
    Friend WithEvents nudPageSize As NumericUpDown
    Friend WithEvents Label5 As Label
    Friend WithEvents nudActivityHrs As NumericUpDown
    Friend WithEvents Label3 As Label
End Class
End Namespace
