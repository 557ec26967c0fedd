<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGalaxyRestDataManager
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmGalaxyRestDataManager))
        Me.txtResult = New System.Windows.Forms.Label()
        Me.btnDefaults = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnTestConnect = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.nudApiQuerySize = New System.Windows.Forms.NumericUpDown()
        Me.chkDownloadPictures = New System.Windows.Forms.CheckBox()
        Me.chkVerboseLog = New System.Windows.Forms.CheckBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.txtServerIP = New System.Windows.Forms.TextBox()
        Me.lblUserName = New System.Windows.Forms.Label()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.chkValidateCert = New System.Windows.Forms.CheckBox()
        Me.chkUseSSL = New System.Windows.Forms.CheckBox()
        Me.txtServerPort = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkCreateDoors = New System.Windows.Forms.CheckBox()
        Me.chkPullCompanies = New System.Windows.Forms.CheckBox()
        Me.tcMappings = New System.Windows.Forms.TabControl()
        Me.tabCustomUserMappings = New System.Windows.Forms.TabPage()
        Me.ctlCustomUserFields = New DataManagerBase.ctlCustomFields()
        Me.chkIgnoreBadgeInvalidation = New System.Windows.Forms.CheckBox()
        Me.chkCompareAndSetUserEndDate = New System.Windows.Forms.CheckBox()
        Me.chkUseEnableCardholderApi = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.nudApiDelay = New System.Windows.Forms.NumericUpDown()
        Me.cboTimezoneInfo = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        CType(Me.nudApiQuerySize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tcMappings.SuspendLayout()
        Me.tabCustomUserMappings.SuspendLayout()
        CType(Me.nudApiDelay, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtResult
        '
        Me.txtResult.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtResult.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.txtResult.Location = New System.Drawing.Point(0, 382)
        Me.txtResult.Name = "txtResult"
        Me.txtResult.Size = New System.Drawing.Size(772, 49)
        Me.txtResult.TabIndex = 44
        Me.txtResult.Text = "Status"
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.Location = New System.Drawing.Point(117, 341)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(63, 33)
        Me.btnDefaults.TabIndex = 48
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(193, 341)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(103, 33)
        Me.btnOK.TabIndex = 47
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnect.Location = New System.Drawing.Point(14, 341)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(87, 33)
        Me.btnTestConnect.TabIndex = 46
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(11, 162)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(79, 13)
        Me.Label7.TabIndex = 209
        Me.Label7.Text = "Api Query Size:"
        '
        'nudApiQuerySize
        '
        Me.nudApiQuerySize.Location = New System.Drawing.Point(117, 158)
        Me.nudApiQuerySize.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.nudApiQuerySize.Name = "nudApiQuerySize"
        Me.nudApiQuerySize.Size = New System.Drawing.Size(79, 20)
        Me.nudApiQuerySize.TabIndex = 208
        Me.nudApiQuerySize.Value = New Decimal(New Integer() {500, 0, 0, 0})
        '
        'chkDownloadPictures
        '
        Me.chkDownloadPictures.AutoSize = True
        Me.chkDownloadPictures.Checked = True
        Me.chkDownloadPictures.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDownloadPictures.Location = New System.Drawing.Point(168, 239)
        Me.chkDownloadPictures.Name = "chkDownloadPictures"
        Me.chkDownloadPictures.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkDownloadPictures.Size = New System.Drawing.Size(115, 17)
        Me.chkDownloadPictures.TabIndex = 205
        Me.chkDownloadPictures.Text = "Download Pictures"
        Me.chkDownloadPictures.UseVisualStyleBackColor = True
        '
        'chkVerboseLog
        '
        Me.chkVerboseLog.AutoSize = True
        Me.chkVerboseLog.Location = New System.Drawing.Point(15, 263)
        Me.chkVerboseLog.Name = "chkVerboseLog"
        Me.chkVerboseLog.Size = New System.Drawing.Size(111, 17)
        Me.chkVerboseLog.TabIndex = 204
        Me.chkVerboseLog.Text = "Verbose API Data"
        Me.chkVerboseLog.UseVisualStyleBackColor = True
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(104, 94)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(243, 20)
        Me.txtPassword.TabIndex = 197
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(104, 68)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(243, 20)
        Me.txtUserName.TabIndex = 196
        '
        'txtServerIP
        '
        Me.txtServerIP.Location = New System.Drawing.Point(104, 16)
        Me.txtServerIP.Name = "txtServerIP"
        Me.txtServerIP.Size = New System.Drawing.Size(243, 20)
        Me.txtServerIP.TabIndex = 195
        '
        'lblUserName
        '
        Me.lblUserName.AutoSize = True
        Me.lblUserName.Location = New System.Drawing.Point(31, 72)
        Me.lblUserName.Name = "lblUserName"
        Me.lblUserName.Size = New System.Drawing.Size(66, 13)
        Me.lblUserName.TabIndex = 198
        Me.lblUserName.Text = "User Name: "
        Me.lblUserName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(38, 98)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(59, 13)
        Me.lblPassword.TabIndex = 199
        Me.lblPassword.Text = "Password: "
        Me.lblPassword.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblServer
        '
        Me.lblServer.AutoSize = True
        Me.lblServer.Location = New System.Drawing.Point(43, 20)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(54, 13)
        Me.lblServer.TabIndex = 200
        Me.lblServer.Text = "Server IP:"
        Me.lblServer.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'chkValidateCert
        '
        Me.chkValidateCert.AutoSize = True
        Me.chkValidateCert.Location = New System.Drawing.Point(15, 239)
        Me.chkValidateCert.Name = "chkValidateCert"
        Me.chkValidateCert.Size = New System.Drawing.Size(109, 17)
        Me.chkValidateCert.TabIndex = 211
        Me.chkValidateCert.Text = "Validate SSL Cert"
        Me.chkValidateCert.UseVisualStyleBackColor = True
        '
        'chkUseSSL
        '
        Me.chkUseSSL.AutoSize = True
        Me.chkUseSSL.Location = New System.Drawing.Point(15, 216)
        Me.chkUseSSL.Name = "chkUseSSL"
        Me.chkUseSSL.Size = New System.Drawing.Size(68, 17)
        Me.chkUseSSL.TabIndex = 210
        Me.chkUseSSL.Text = "Use SSL"
        Me.chkUseSSL.UseVisualStyleBackColor = True
        '
        'txtServerPort
        '
        Me.txtServerPort.Location = New System.Drawing.Point(104, 42)
        Me.txtServerPort.Name = "txtServerPort"
        Me.txtServerPort.Size = New System.Drawing.Size(243, 20)
        Me.txtServerPort.TabIndex = 212
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(65, 46)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(32, 13)
        Me.Label1.TabIndex = 213
        Me.Label1.Text = "Port: "
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'chkCreateDoors
        '
        Me.chkCreateDoors.AutoSize = True
        Me.chkCreateDoors.Location = New System.Drawing.Point(168, 216)
        Me.chkCreateDoors.Name = "chkCreateDoors"
        Me.chkCreateDoors.Size = New System.Drawing.Size(88, 17)
        Me.chkCreateDoors.TabIndex = 214
        Me.chkCreateDoors.Text = "Create Doors"
        Me.chkCreateDoors.UseVisualStyleBackColor = True
        '
        'chkPullCompanies
        '
        Me.chkPullCompanies.AutoSize = True
        Me.chkPullCompanies.Location = New System.Drawing.Point(168, 263)
        Me.chkPullCompanies.Name = "chkPullCompanies"
        Me.chkPullCompanies.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkPullCompanies.Size = New System.Drawing.Size(165, 17)
        Me.chkPullCompanies.TabIndex = 215
        Me.chkPullCompanies.Text = "Pull Customers As Companies"
        Me.chkPullCompanies.UseVisualStyleBackColor = True
        '
        'tcMappings
        '
        Me.tcMappings.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tcMappings.Controls.Add(Me.tabCustomUserMappings)
        Me.tcMappings.Location = New System.Drawing.Point(358, 12)
        Me.tcMappings.Name = "tcMappings"
        Me.tcMappings.SelectedIndex = 0
        Me.tcMappings.Size = New System.Drawing.Size(414, 367)
        Me.tcMappings.TabIndex = 216
        '
        'tabCustomUserMappings
        '
        Me.tabCustomUserMappings.Controls.Add(Me.ctlCustomUserFields)
        Me.tabCustomUserMappings.Location = New System.Drawing.Point(4, 22)
        Me.tabCustomUserMappings.Name = "tabCustomUserMappings"
        Me.tabCustomUserMappings.Padding = New System.Windows.Forms.Padding(3)
        Me.tabCustomUserMappings.Size = New System.Drawing.Size(406, 341)
        Me.tabCustomUserMappings.TabIndex = 0
        Me.tabCustomUserMappings.Text = "Custom User Mappings"
        Me.tabCustomUserMappings.UseVisualStyleBackColor = True
        '
        'ctlCustomUserFields
        '
        Me.ctlCustomUserFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlCustomUserFields.Location = New System.Drawing.Point(3, 3)
        Me.ctlCustomUserFields.Margin = New System.Windows.Forms.Padding(4)
        Me.ctlCustomUserFields.Name = "ctlCustomUserFields"
        Me.ctlCustomUserFields.Size = New System.Drawing.Size(400, 335)
        Me.ctlCustomUserFields.TabIndex = 131
        '
        'chkIgnoreBadgeInvalidation
        '
        Me.chkIgnoreBadgeInvalidation.AutoSize = True
        Me.chkIgnoreBadgeInvalidation.Location = New System.Drawing.Point(15, 290)
        Me.chkIgnoreBadgeInvalidation.Name = "chkIgnoreBadgeInvalidation"
        Me.chkIgnoreBadgeInvalidation.Size = New System.Drawing.Size(147, 17)
        Me.chkIgnoreBadgeInvalidation.TabIndex = 217
        Me.chkIgnoreBadgeInvalidation.Text = "Ignore Badge Invalidation"
        Me.chkIgnoreBadgeInvalidation.UseVisualStyleBackColor = True
        '
        'chkCompareAndSetUserEndDate
        '
        Me.chkCompareAndSetUserEndDate.AutoSize = True
        Me.chkCompareAndSetUserEndDate.Location = New System.Drawing.Point(168, 290)
        Me.chkCompareAndSetUserEndDate.Name = "chkCompareAndSetUserEndDate"
        Me.chkCompareAndSetUserEndDate.Size = New System.Drawing.Size(179, 17)
        Me.chkCompareAndSetUserEndDate.TabIndex = 218
        Me.chkCompareAndSetUserEndDate.Text = "Compare and set User End Date"
        Me.chkCompareAndSetUserEndDate.UseVisualStyleBackColor = True
        '
        'chkUseEnableCardholderApi
        '
        Me.chkUseEnableCardholderApi.AutoSize = True
        Me.chkUseEnableCardholderApi.Location = New System.Drawing.Point(15, 313)
        Me.chkUseEnableCardholderApi.Name = "chkUseEnableCardholderApi"
        Me.chkUseEnableCardholderApi.Size = New System.Drawing.Size(213, 17)
        Me.chkUseEnableCardholderApi.TabIndex = 219
        Me.chkUseEnableCardholderApi.Text = "Use API to Enable Cardholder in Galaxy"
        Me.chkUseEnableCardholderApi.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(7, 188)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(97, 13)
        Me.Label2.TabIndex = 221
        Me.Label2.Text = "Delay for API (MS):"
        '
        'nudApiDelay
        '
        Me.nudApiDelay.Location = New System.Drawing.Point(117, 184)
        Me.nudApiDelay.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.nudApiDelay.Name = "nudApiDelay"
        Me.nudApiDelay.Size = New System.Drawing.Size(79, 20)
        Me.nudApiDelay.TabIndex = 220
        Me.nudApiDelay.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'cboTimezoneInfo
        '
        Me.cboTimezoneInfo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTimezoneInfo.FormattingEnabled = True
        Me.cboTimezoneInfo.Location = New System.Drawing.Point(103, 122)
        Me.cboTimezoneInfo.Margin = New System.Windows.Forms.Padding(2)
        Me.cboTimezoneInfo.Name = "cboTimezoneInfo"
        Me.cboTimezoneInfo.Size = New System.Drawing.Size(244, 21)
        Me.cboTimezoneInfo.TabIndex = 222
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(7, 126)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(90, 13)
        Me.Label3.TabIndex = 223
        Me.Label3.Text = "Server Timezone:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'frmGalaxyRestDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(772, 431)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cboTimezoneInfo)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.nudApiDelay)
        Me.Controls.Add(Me.chkUseEnableCardholderApi)
        Me.Controls.Add(Me.chkCompareAndSetUserEndDate)
        Me.Controls.Add(Me.chkIgnoreBadgeInvalidation)
        Me.Controls.Add(Me.tcMappings)
        Me.Controls.Add(Me.chkPullCompanies)
        Me.Controls.Add(Me.chkCreateDoors)
        Me.Controls.Add(Me.txtServerPort)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.chkValidateCert)
        Me.Controls.Add(Me.chkUseSSL)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.nudApiQuerySize)
        Me.Controls.Add(Me.chkDownloadPictures)
        Me.Controls.Add(Me.chkVerboseLog)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.txtUserName)
        Me.Controls.Add(Me.txtServerIP)
        Me.Controls.Add(Me.lblUserName)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.lblServer)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnTestConnect)
        Me.Controls.Add(Me.txtResult)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(729, 306)
        Me.Name = "frmGalaxyRestDataManager"
        Me.Text = "Galaxy Rest Data Manager Setup"
        CType(Me.nudApiQuerySize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tcMappings.ResumeLayout(False)
        Me.tabCustomUserMappings.ResumeLayout(False)
        CType(Me.nudApiDelay, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtResult As Label
    Friend WithEvents btnDefaults As Button
    Friend WithEvents btnOK As Button
    Friend WithEvents btnTestConnect As Button
    Friend WithEvents Label7 As Label
    Friend WithEvents nudApiQuerySize As NumericUpDown
    Friend WithEvents chkDownloadPictures As CheckBox
    Friend WithEvents chkVerboseLog As CheckBox
    Private WithEvents txtPassword As TextBox
    Private WithEvents txtUserName As TextBox
    Private WithEvents txtServerIP As TextBox
    Private WithEvents lblUserName As Label
    Private WithEvents lblPassword As Label
    Private WithEvents lblServer As Label
    Friend WithEvents chkValidateCert As CheckBox
    Friend WithEvents chkUseSSL As CheckBox
    Private WithEvents txtServerPort As TextBox
    Private WithEvents Label1 As Label
    Friend WithEvents chkCreateDoors As CheckBox
    Friend WithEvents chkPullCompanies As CheckBox
    Friend WithEvents tcMappings As TabControl
    Friend WithEvents tabCustomUserMappings As TabPage
    Friend WithEvents ctlCustomUserFields As DataManagerBase.ctlCustomFields
    Friend WithEvents chkIgnoreBadgeInvalidation As CheckBox
    Friend WithEvents chkCompareAndSetUserEndDate As CheckBox
    Friend WithEvents chkUseEnableCardholderApi As CheckBox
    Friend WithEvents Label2 As Label
    Friend WithEvents nudApiDelay As NumericUpDown
    Friend WithEvents cboTimezoneInfo As ComboBox
    Private WithEvents Label3 As Label
End Class
