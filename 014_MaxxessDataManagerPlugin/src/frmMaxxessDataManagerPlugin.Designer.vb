<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMaxxessDataManagerPlugin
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
        Me.txtServerIP = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtServerPort = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.chkUseSSL = New System.Windows.Forms.CheckBox()
        Me.chkValidateCert = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.nudPageSize = New System.Windows.Forms.NumericUpDown()
        Me.lblPageSize = New System.Windows.Forms.Label()
        Me.tcMappings = New System.Windows.Forms.TabControl()
        Me.tabUserMappings = New System.Windows.Forms.TabPage()
        Me.ctlCustomUserFields = New DataManagerBase.ctlCustomFields()
        Me.tabBadgeMappings = New System.Windows.Forms.TabPage()
        Me.ctlCustomBadgeFields = New DataManagerBase.ctlCustomFields()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtEventsPort = New System.Windows.Forms.TextBox()
        Me.chkNoPictures = New System.Windows.Forms.CheckBox()
        Me.chkCardholderExpirationDates = New System.Windows.Forms.CheckBox()
        Me.chkListTemplates = New System.Windows.Forms.CheckedListBox()
        Me.chkSyncUDFs = New System.Windows.Forms.CheckBox()
        CType(Me.nudPageSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tcMappings.SuspendLayout()
        Me.tabUserMappings.SuspendLayout()
        Me.tabBadgeMappings.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Location = New System.Drawing.Point(0, 449)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(776, 49)
        Me.lblStatus.TabIndex = 44
        Me.lblStatus.Text = "Status"
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.Location = New System.Drawing.Point(102, 413)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(63, 33)
        Me.btnDefaults.TabIndex = 48
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(173, 413)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(103, 33)
        Me.btnOK.TabIndex = 47
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnect.Location = New System.Drawing.Point(9, 413)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(87, 33)
        Me.btnTestConnect.TabIndex = 46
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'txtServerIP
        '
        Me.txtServerIP.Location = New System.Drawing.Point(86, 20)
        Me.txtServerIP.Name = "txtServerIP"
        Me.txtServerIP.Size = New System.Drawing.Size(195, 20)
        Me.txtServerIP.TabIndex = 49
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 23)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(51, 13)
        Me.Label1.TabIndex = 50
        Me.Label1.Text = "Server IP"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 49)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(60, 13)
        Me.Label2.TabIndex = 52
        Me.Label2.Text = "Server Port"
        '
        'txtServerPort
        '
        Me.txtServerPort.Location = New System.Drawing.Point(86, 46)
        Me.txtServerPort.Name = "txtServerPort"
        Me.txtServerPort.Size = New System.Drawing.Size(195, 20)
        Me.txtServerPort.TabIndex = 51
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 151)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(53, 13)
        Me.Label3.TabIndex = 56
        Me.Label3.Text = "Password"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(84, 148)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(195, 20)
        Me.txtPassword.TabIndex = 55
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 125)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(55, 13)
        Me.Label4.TabIndex = 54
        Me.Label4.Text = "Username"
        '
        'txtUsername
        '
        Me.txtUsername.Location = New System.Drawing.Point(84, 122)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(195, 20)
        Me.txtUsername.TabIndex = 53
        '
        'chkUseSSL
        '
        Me.chkUseSSL.AutoSize = True
        Me.chkUseSSL.Location = New System.Drawing.Point(86, 71)
        Me.chkUseSSL.Name = "chkUseSSL"
        Me.chkUseSSL.Size = New System.Drawing.Size(68, 17)
        Me.chkUseSSL.TabIndex = 57
        Me.chkUseSSL.Text = "Use SSL"
        Me.chkUseSSL.UseVisualStyleBackColor = True
        '
        'chkValidateCert
        '
        Me.chkValidateCert.AutoSize = True
        Me.chkValidateCert.Location = New System.Drawing.Point(174, 71)
        Me.chkValidateCert.Name = "chkValidateCert"
        Me.chkValidateCert.Size = New System.Drawing.Size(109, 17)
        Me.chkValidateCert.TabIndex = 58
        Me.chkValidateCert.Text = "Validate SSL Cert"
        Me.chkValidateCert.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(6, 264)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(211, 13)
        Me.Label5.TabIndex = 60
        Me.Label5.Text = "Emp Templates (Test Connect to Load List)"
        '
        'nudPageSize
        '
        Me.nudPageSize.Location = New System.Drawing.Point(84, 174)
        Me.nudPageSize.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudPageSize.Name = "nudPageSize"
        Me.nudPageSize.Size = New System.Drawing.Size(59, 20)
        Me.nudPageSize.TabIndex = 126
        '
        'lblPageSize
        '
        Me.lblPageSize.AutoSize = True
        Me.lblPageSize.Location = New System.Drawing.Point(6, 176)
        Me.lblPageSize.Name = "lblPageSize"
        Me.lblPageSize.Size = New System.Drawing.Size(55, 13)
        Me.lblPageSize.TabIndex = 125
        Me.lblPageSize.Text = "Page Size"
        '
        'tcMappings
        '
        Me.tcMappings.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tcMappings.Controls.Add(Me.tabUserMappings)
        Me.tcMappings.Controls.Add(Me.tabBadgeMappings)
        Me.tcMappings.Location = New System.Drawing.Point(301, 20)
        Me.tcMappings.Name = "tcMappings"
        Me.tcMappings.SelectedIndex = 0
        Me.tcMappings.Size = New System.Drawing.Size(475, 429)
        Me.tcMappings.TabIndex = 127
        '
        'tabUserMappings
        '
        Me.tabUserMappings.Controls.Add(Me.ctlCustomUserFields)
        Me.tabUserMappings.Location = New System.Drawing.Point(4, 22)
        Me.tabUserMappings.Name = "tabUserMappings"
        Me.tabUserMappings.Padding = New System.Windows.Forms.Padding(3)
        Me.tabUserMappings.Size = New System.Drawing.Size(467, 403)
        Me.tabUserMappings.TabIndex = 0
        Me.tabUserMappings.Text = "User Mappings"
        Me.tabUserMappings.UseVisualStyleBackColor = True
        '
        'ctlCustomUserFields
        '
        Me.ctlCustomUserFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlCustomUserFields.Location = New System.Drawing.Point(3, 3)
        Me.ctlCustomUserFields.Name = "ctlCustomUserFields"
        Me.ctlCustomUserFields.Size = New System.Drawing.Size(461, 397)
        Me.ctlCustomUserFields.TabIndex = 131
        '
        'tabBadgeMappings
        '
        Me.tabBadgeMappings.Controls.Add(Me.ctlCustomBadgeFields)
        Me.tabBadgeMappings.Location = New System.Drawing.Point(4, 22)
        Me.tabBadgeMappings.Name = "tabBadgeMappings"
        Me.tabBadgeMappings.Padding = New System.Windows.Forms.Padding(3)
        Me.tabBadgeMappings.Size = New System.Drawing.Size(467, 386)
        Me.tabBadgeMappings.TabIndex = 1
        Me.tabBadgeMappings.Text = "Badge Mappings"
        Me.tabBadgeMappings.UseVisualStyleBackColor = True
        '
        'ctlCustomBadgeFields
        '
        Me.ctlCustomBadgeFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlCustomBadgeFields.Location = New System.Drawing.Point(3, 3)
        Me.ctlCustomBadgeFields.Name = "ctlCustomBadgeFields"
        Me.ctlCustomBadgeFields.Size = New System.Drawing.Size(461, 380)
        Me.ctlCustomBadgeFields.TabIndex = 132
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(6, 97)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(62, 13)
        Me.Label6.TabIndex = 130
        Me.Label6.Text = "Events Port"
        '
        'txtEventsPort
        '
        Me.txtEventsPort.Location = New System.Drawing.Point(86, 94)
        Me.txtEventsPort.Name = "txtEventsPort"
        Me.txtEventsPort.Size = New System.Drawing.Size(195, 20)
        Me.txtEventsPort.TabIndex = 129
        Me.txtEventsPort.Text = "1727"
        '
        'chkNoPictures
        '
        Me.chkNoPictures.AutoSize = True
        Me.chkNoPictures.Location = New System.Drawing.Point(84, 200)
        Me.chkNoPictures.Name = "chkNoPictures"
        Me.chkNoPictures.Size = New System.Drawing.Size(105, 17)
        Me.chkNoPictures.TabIndex = 131
        Me.chkNoPictures.Text = "No Emp Pictures"
        Me.chkNoPictures.UseVisualStyleBackColor = True
        '
        'chkCardholderExpirationDates
        '
        Me.chkCardholderExpirationDates.AutoSize = True
        Me.chkCardholderExpirationDates.Checked = True
        Me.chkCardholderExpirationDates.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCardholderExpirationDates.Location = New System.Drawing.Point(84, 223)
        Me.chkCardholderExpirationDates.Name = "chkCardholderExpirationDates"
        Me.chkCardholderExpirationDates.Size = New System.Drawing.Size(179, 17)
        Me.chkCardholderExpirationDates.TabIndex = 132
        Me.chkCardholderExpirationDates.Text = "Use Cardholder Expiration Dates"
        Me.chkCardholderExpirationDates.UseVisualStyleBackColor = True
        '
        'chkListTemplates
        '
        Me.chkListTemplates.FormattingEnabled = True
        Me.chkListTemplates.Location = New System.Drawing.Point(12, 283)
        Me.chkListTemplates.Name = "chkListTemplates"
        Me.chkListTemplates.Size = New System.Drawing.Size(267, 124)
        Me.chkListTemplates.TabIndex = 133
        '
        'chkSyncUDFs
        '
        Me.chkSyncUDFs.AutoSize = True
        Me.chkSyncUDFs.Checked = True
        Me.chkSyncUDFs.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSyncUDFs.Location = New System.Drawing.Point(84, 244)
        Me.chkSyncUDFs.Name = "chkSyncUDFs"
        Me.chkSyncUDFs.Size = New System.Drawing.Size(161, 17)
        Me.chkSyncUDFs.TabIndex = 134
        Me.chkSyncUDFs.Text = "Sync Cardhodlers with UDFs"
        Me.chkSyncUDFs.UseVisualStyleBackColor = True
        '
        'frmMaxxessDataManagerPlugin
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(776, 498)
        Me.Controls.Add(Me.chkSyncUDFs)
        Me.Controls.Add(Me.chkListTemplates)
        Me.Controls.Add(Me.chkCardholderExpirationDates)
        Me.Controls.Add(Me.chkNoPictures)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtEventsPort)
        Me.Controls.Add(Me.tcMappings)
        Me.Controls.Add(Me.nudPageSize)
        Me.Controls.Add(Me.lblPageSize)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.chkValidateCert)
        Me.Controls.Add(Me.chkUseSSL)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtUsername)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtServerPort)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtServerIP)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnTestConnect)
        Me.Controls.Add(Me.lblStatus)
        Me.MinimumSize = New System.Drawing.Size(730, 308)
        Me.Name = "frmMaxxessDataManagerPlugin"
        Me.ShowIcon = False
        Me.Text = "Maxess Data Manager Setup"
        CType(Me.nudPageSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tcMappings.ResumeLayout(False)
        Me.tabUserMappings.ResumeLayout(False)
        Me.tabBadgeMappings.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblStatus As Label
    Friend WithEvents btnDefaults As Button
    Friend WithEvents btnOK As Button
    Friend WithEvents btnTestConnect As Button
    Friend WithEvents txtServerIP As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents txtServerPort As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents txtUsername As TextBox
    Friend WithEvents chkUseSSL As CheckBox
    Friend WithEvents chkValidateCert As CheckBox
    Friend WithEvents Label5 As Label
    Friend WithEvents nudPageSize As NumericUpDown
    Friend WithEvents lblPageSize As Label
    Friend WithEvents tcMappings As TabControl
    Friend WithEvents tabUserMappings As TabPage
    Friend WithEvents tabBadgeMappings As TabPage
    Friend WithEvents ctlCustomUserFields As DataManagerBase.ctlCustomFields
    Friend WithEvents ctlCustomBadgeFields As DataManagerBase.ctlCustomFields
    Friend WithEvents Label6 As Label
    Friend WithEvents txtEventsPort As TextBox
    Friend WithEvents chkNoPictures As CheckBox
    Friend WithEvents chkCardholderExpirationDates As CheckBox
    Friend WithEvents chkListTemplates As CheckedListBox
    Friend WithEvents chkSyncUDFs As CheckBox
End Class
