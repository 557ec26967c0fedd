<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAvigilonACMDataManager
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
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.txtServer = New System.Windows.Forms.TextBox()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.chkUseSSL = New System.Windows.Forms.CheckBox()
        Me.chkValidateSSL = New System.Windows.Forms.CheckBox()
        Me.txtServerPort = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkVerboseAPIData = New System.Windows.Forms.CheckBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.cboZoneFrom = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cboZoneTo = New System.Windows.Forms.ComboBox()
        Me.chkUseLocalGrant = New System.Windows.Forms.CheckBox()
        Me.grbPostGRE = New System.Windows.Forms.GroupBox()
        Me.txtPostGREDatabase = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtPostGREPassword = New System.Windows.Forms.TextBox()
        Me.txtPostGREUsername = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtPostGREPort = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtPostGREIP = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.chkPartialUsers = New System.Windows.Forms.CheckBox()
        Me.txtXMLEventsPort = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.tbGeneral = New System.Windows.Forms.TabPage()
        Me.tbCustomMapping = New System.Windows.Forms.TabPage()
        Me.CtlCustomFields1 = New DataManagerBase.ctlCustomFields()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.grbPostGRE.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.tbGeneral.SuspendLayout()
        Me.tbCustomMapping.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Location = New System.Drawing.Point(0, 403)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(760, 88)
        Me.lblStatus.TabIndex = 44
        Me.lblStatus.Text = "Status"
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.Location = New System.Drawing.Point(102, 367)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(63, 33)
        Me.btnDefaults.TabIndex = 48
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(173, 367)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(103, 33)
        Me.btnOK.TabIndex = 47
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnect.Location = New System.Drawing.Point(9, 367)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(87, 33)
        Me.btnTestConnect.TabIndex = 46
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(73, 96)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(219, 20)
        Me.txtPassword.TabIndex = 51
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(73, 70)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(219, 20)
        Me.txtUserName.TabIndex = 50
        '
        'txtServer
        '
        Me.txtServer.Location = New System.Drawing.Point(73, 7)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(219, 20)
        Me.txtServer.TabIndex = 49
        '
        'lblUser
        '
        Me.lblUser.AutoSize = True
        Me.lblUser.Location = New System.Drawing.Point(32, 71)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(35, 13)
        Me.lblUser.TabIndex = 52
        Me.lblUser.Text = "User: "
        Me.lblUser.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(8, 98)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(59, 13)
        Me.lblPassword.TabIndex = 53
        Me.lblPassword.Text = "Password: "
        Me.lblPassword.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblServer
        '
        Me.lblServer.AutoSize = True
        Me.lblServer.Location = New System.Drawing.Point(23, 11)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(44, 13)
        Me.lblServer.TabIndex = 54
        Me.lblServer.Text = "Server: "
        Me.lblServer.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'chkUseSSL
        '
        Me.chkUseSSL.AutoSize = True
        Me.chkUseSSL.Checked = True
        Me.chkUseSSL.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUseSSL.Location = New System.Drawing.Point(224, 122)
        Me.chkUseSSL.Name = "chkUseSSL"
        Me.chkUseSSL.Size = New System.Drawing.Size(68, 17)
        Me.chkUseSSL.TabIndex = 55
        Me.chkUseSSL.Text = "Use SSL"
        Me.chkUseSSL.UseVisualStyleBackColor = True
        '
        'chkValidateSSL
        '
        Me.chkValidateSSL.AutoSize = True
        Me.chkValidateSSL.Checked = True
        Me.chkValidateSSL.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkValidateSSL.Location = New System.Drawing.Point(68, 122)
        Me.chkValidateSSL.Name = "chkValidateSSL"
        Me.chkValidateSSL.Size = New System.Drawing.Size(137, 17)
        Me.chkValidateSSL.TabIndex = 56
        Me.chkValidateSSL.Text = "Validate SSL Certificate"
        Me.chkValidateSSL.UseVisualStyleBackColor = True
        '
        'txtServerPort
        '
        Me.txtServerPort.Location = New System.Drawing.Point(73, 33)
        Me.txtServerPort.Name = "txtServerPort"
        Me.txtServerPort.Size = New System.Drawing.Size(219, 20)
        Me.txtServerPort.TabIndex = 57
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(35, 37)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(32, 13)
        Me.Label1.TabIndex = 58
        Me.Label1.Text = "Port: "
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'chkVerboseAPIData
        '
        Me.chkVerboseAPIData.AutoSize = True
        Me.chkVerboseAPIData.Location = New System.Drawing.Point(68, 145)
        Me.chkVerboseAPIData.Name = "chkVerboseAPIData"
        Me.chkVerboseAPIData.Size = New System.Drawing.Size(111, 17)
        Me.chkVerboseAPIData.TabIndex = 59
        Me.chkVerboseAPIData.Text = "Verbose API Data"
        Me.chkVerboseAPIData.UseVisualStyleBackColor = True
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(68, 250)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(86, 13)
        Me.Label13.TabIndex = 61
        Me.Label13.Text = "Doors From Area"
        '
        'cboZoneFrom
        '
        Me.cboZoneFrom.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboZoneFrom.FormattingEnabled = True
        Me.cboZoneFrom.Items.AddRange(New Object() {"", "AZURE", "AWS"})
        Me.cboZoneFrom.Location = New System.Drawing.Point(68, 265)
        Me.cboZoneFrom.Name = "cboZoneFrom"
        Me.cboZoneFrom.Size = New System.Drawing.Size(238, 21)
        Me.cboZoneFrom.TabIndex = 60
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(68, 291)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(76, 13)
        Me.Label2.TabIndex = 63
        Me.Label2.Text = "Doors To Area"
        '
        'cboZoneTo
        '
        Me.cboZoneTo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboZoneTo.FormattingEnabled = True
        Me.cboZoneTo.Items.AddRange(New Object() {"", "AZURE", "AWS"})
        Me.cboZoneTo.Location = New System.Drawing.Point(68, 306)
        Me.cboZoneTo.Name = "cboZoneTo"
        Me.cboZoneTo.Size = New System.Drawing.Size(238, 21)
        Me.cboZoneTo.TabIndex = 62
        '
        'chkUseLocalGrant
        '
        Me.chkUseLocalGrant.AutoSize = True
        Me.chkUseLocalGrant.Checked = True
        Me.chkUseLocalGrant.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUseLocalGrant.Location = New System.Drawing.Point(317, 313)
        Me.chkUseLocalGrant.Name = "chkUseLocalGrant"
        Me.chkUseLocalGrant.Size = New System.Drawing.Size(199, 17)
        Me.chkUseLocalGrant.TabIndex = 64
        Me.chkUseLocalGrant.Text = "Use Local Grant for Activity Success"
        Me.chkUseLocalGrant.UseVisualStyleBackColor = True
        '
        'grbPostGRE
        '
        Me.grbPostGRE.Controls.Add(Me.txtPostGREDatabase)
        Me.grbPostGRE.Controls.Add(Me.Label7)
        Me.grbPostGRE.Controls.Add(Me.txtPostGREPassword)
        Me.grbPostGRE.Controls.Add(Me.txtPostGREUsername)
        Me.grbPostGRE.Controls.Add(Me.Label5)
        Me.grbPostGRE.Controls.Add(Me.Label6)
        Me.grbPostGRE.Controls.Add(Me.txtPostGREPort)
        Me.grbPostGRE.Controls.Add(Me.Label4)
        Me.grbPostGRE.Controls.Add(Me.txtPostGREIP)
        Me.grbPostGRE.Controls.Add(Me.Label3)
        Me.grbPostGRE.Location = New System.Drawing.Point(317, 7)
        Me.grbPostGRE.Name = "grbPostGRE"
        Me.grbPostGRE.Size = New System.Drawing.Size(298, 155)
        Me.grbPostGRE.TabIndex = 66
        Me.grbPostGRE.TabStop = False
        Me.grbPostGRE.Text = "PostGRE Transactions Connection Settings"
        '
        'txtPostGREDatabase
        '
        Me.txtPostGREDatabase.Location = New System.Drawing.Point(73, 71)
        Me.txtPostGREDatabase.Name = "txtPostGREDatabase"
        Me.txtPostGREDatabase.Size = New System.Drawing.Size(219, 20)
        Me.txtPostGREDatabase.TabIndex = 65
        Me.txtPostGREDatabase.Text = "TransactionDB"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(8, 75)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(59, 13)
        Me.Label7.TabIndex = 66
        Me.Label7.Text = "Database: "
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtPostGREPassword
        '
        Me.txtPostGREPassword.Location = New System.Drawing.Point(73, 125)
        Me.txtPostGREPassword.Name = "txtPostGREPassword"
        Me.txtPostGREPassword.Size = New System.Drawing.Size(219, 20)
        Me.txtPostGREPassword.TabIndex = 62
        Me.txtPostGREPassword.UseSystemPasswordChar = True
        '
        'txtPostGREUsername
        '
        Me.txtPostGREUsername.Location = New System.Drawing.Point(73, 99)
        Me.txtPostGREUsername.Name = "txtPostGREUsername"
        Me.txtPostGREUsername.Size = New System.Drawing.Size(219, 20)
        Me.txtPostGREUsername.TabIndex = 61
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(6, 100)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(61, 13)
        Me.Label5.TabIndex = 63
        Me.Label5.Text = "Username: "
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(8, 127)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(59, 13)
        Me.Label6.TabIndex = 64
        Me.Label6.Text = "Password: "
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtPostGREPort
        '
        Me.txtPostGREPort.Location = New System.Drawing.Point(73, 45)
        Me.txtPostGREPort.Name = "txtPostGREPort"
        Me.txtPostGREPort.Size = New System.Drawing.Size(101, 20)
        Me.txtPostGREPort.TabIndex = 59
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(35, 48)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(32, 13)
        Me.Label4.TabIndex = 60
        Me.Label4.Text = "Port: "
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtPostGREIP
        '
        Me.txtPostGREIP.Location = New System.Drawing.Point(73, 19)
        Me.txtPostGREIP.Name = "txtPostGREIP"
        Me.txtPostGREIP.Size = New System.Drawing.Size(219, 20)
        Me.txtPostGREIP.TabIndex = 55
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(23, 23)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(44, 13)
        Me.Label3.TabIndex = 56
        Me.Label3.Text = "Server: "
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'chkPartialUsers
        '
        Me.chkPartialUsers.AutoSize = True
        Me.chkPartialUsers.Location = New System.Drawing.Point(317, 290)
        Me.chkPartialUsers.Name = "chkPartialUsers"
        Me.chkPartialUsers.Size = New System.Drawing.Size(170, 17)
        Me.chkPartialUsers.TabIndex = 67
        Me.chkPartialUsers.Text = "Partial Sync Modified Identities"
        Me.chkPartialUsers.UseVisualStyleBackColor = True
        '
        'txtXMLEventsPort
        '
        Me.txtXMLEventsPort.Location = New System.Drawing.Point(107, 204)
        Me.txtXMLEventsPort.Name = "txtXMLEventsPort"
        Me.txtXMLEventsPort.Size = New System.Drawing.Size(185, 20)
        Me.txtXMLEventsPort.TabIndex = 68
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(8, 207)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(93, 13)
        Me.Label8.TabIndex = 69
        Me.Label8.Text = "XML Events Port: "
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.tbGeneral)
        Me.TabControl1.Controls.Add(Me.tbCustomMapping)
        Me.TabControl1.Location = New System.Drawing.Point(0, -1)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(719, 367)
        Me.TabControl1.TabIndex = 70
        '
        'tbGeneral
        '
        Me.tbGeneral.Controls.Add(Me.txtServer)
        Me.tbGeneral.Controls.Add(Me.txtXMLEventsPort)
        Me.tbGeneral.Controls.Add(Me.lblServer)
        Me.tbGeneral.Controls.Add(Me.Label8)
        Me.tbGeneral.Controls.Add(Me.lblPassword)
        Me.tbGeneral.Controls.Add(Me.chkPartialUsers)
        Me.tbGeneral.Controls.Add(Me.lblUser)
        Me.tbGeneral.Controls.Add(Me.grbPostGRE)
        Me.tbGeneral.Controls.Add(Me.txtUserName)
        Me.tbGeneral.Controls.Add(Me.chkUseLocalGrant)
        Me.tbGeneral.Controls.Add(Me.txtPassword)
        Me.tbGeneral.Controls.Add(Me.Label2)
        Me.tbGeneral.Controls.Add(Me.chkUseSSL)
        Me.tbGeneral.Controls.Add(Me.cboZoneTo)
        Me.tbGeneral.Controls.Add(Me.chkValidateSSL)
        Me.tbGeneral.Controls.Add(Me.Label13)
        Me.tbGeneral.Controls.Add(Me.Label1)
        Me.tbGeneral.Controls.Add(Me.cboZoneFrom)
        Me.tbGeneral.Controls.Add(Me.txtServerPort)
        Me.tbGeneral.Controls.Add(Me.chkVerboseAPIData)
        Me.tbGeneral.Location = New System.Drawing.Point(4, 22)
        Me.tbGeneral.Name = "tbGeneral"
        Me.tbGeneral.Padding = New System.Windows.Forms.Padding(3)
        Me.tbGeneral.Size = New System.Drawing.Size(711, 341)
        Me.tbGeneral.TabIndex = 0
        Me.tbGeneral.Text = "  General"
        Me.tbGeneral.UseVisualStyleBackColor = True
        '
        'tbCustomMapping
        '
        Me.tbCustomMapping.Controls.Add(Me.CtlCustomFields1)
        Me.tbCustomMapping.Controls.Add(Me.Label9)
        Me.tbCustomMapping.Location = New System.Drawing.Point(4, 22)
        Me.tbCustomMapping.Name = "tbCustomMapping"
        Me.tbCustomMapping.Padding = New System.Windows.Forms.Padding(3)
        Me.tbCustomMapping.Size = New System.Drawing.Size(711, 341)
        Me.tbCustomMapping.TabIndex = 1
        Me.tbCustomMapping.Text = "Custom Mapping"
        Me.tbCustomMapping.UseVisualStyleBackColor = True
        '
        'CtlCustomFields1
        '
        Me.CtlCustomFields1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CtlCustomFields1.Location = New System.Drawing.Point(3, 27)
        Me.CtlCustomFields1.Name = "CtlCustomFields1"
        Me.CtlCustomFields1.Size = New System.Drawing.Size(705, 311)
        Me.CtlCustomFields1.TabIndex = 133
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(3, 3)
        Me.Label9.Name = "Label9"
        Me.Label9.Padding = New System.Windows.Forms.Padding(3, 3, 3, 8)
        Me.Label9.Size = New System.Drawing.Size(140, 24)
        Me.Label9.TabIndex = 132
        Me.Label9.Text = "Mapped Custom Fields"
        '
        'frmAvigilonACMDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(760, 491)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnTestConnect)
        Me.Controls.Add(Me.lblStatus)
        Me.MinimumSize = New System.Drawing.Size(730, 308)
        Me.Name = "frmAvigilonACMDataManager"
        Me.ShowIcon = False
        Me.Text = "Avigilon ACM Data Manager Setup"
        Me.grbPostGRE.ResumeLayout(False)
        Me.grbPostGRE.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.tbGeneral.ResumeLayout(False)
        Me.tbGeneral.PerformLayout()
        Me.tbCustomMapping.ResumeLayout(False)
        Me.tbCustomMapping.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lblStatus As Label
    Friend WithEvents btnDefaults As Button
    Friend WithEvents btnOK As Button
    Friend WithEvents btnTestConnect As Button
    Private WithEvents txtPassword As TextBox
    Private WithEvents txtUserName As TextBox
    Private WithEvents txtServer As TextBox
    Private WithEvents lblUser As Label
    Private WithEvents lblPassword As Label
    Private WithEvents lblServer As Label
    Friend WithEvents chkUseSSL As CheckBox
    Friend WithEvents chkValidateSSL As CheckBox
    Private WithEvents txtServerPort As TextBox
    Private WithEvents Label1 As Label
    Friend WithEvents chkVerboseAPIData As CheckBox
    Friend WithEvents Label13 As Label
    Friend WithEvents cboZoneFrom As ComboBox
    Friend WithEvents Label2 As Label
    Friend WithEvents cboZoneTo As ComboBox
    Friend WithEvents chkUseLocalGrant As CheckBox
    Friend WithEvents grbPostGRE As GroupBox
    Private WithEvents txtPostGREIP As TextBox
    Private WithEvents Label3 As Label
    Private WithEvents txtPostGREDatabase As TextBox
    Private WithEvents Label7 As Label
    Private WithEvents txtPostGREPassword As TextBox
    Private WithEvents txtPostGREUsername As TextBox
    Private WithEvents Label5 As Label
    Private WithEvents Label6 As Label
    Private WithEvents txtPostGREPort As TextBox
    Private WithEvents Label4 As Label
    Friend WithEvents chkPartialUsers As CheckBox
    Private WithEvents txtXMLEventsPort As TextBox
    Private WithEvents Label8 As Label
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents tbGeneral As TabPage
    Friend WithEvents tbCustomMapping As TabPage
    Friend WithEvents CtlCustomFields1 As DataManagerBase.ctlCustomFields
    Friend WithEvents Label9 As Label
End Class
