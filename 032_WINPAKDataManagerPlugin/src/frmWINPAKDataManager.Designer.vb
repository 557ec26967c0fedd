<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWINPAKDataManager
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmWINPAKDataManager))
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.btnDefaults = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnTestConnect = New System.Windows.Forms.Button()
        Me.txtLogin = New System.Windows.Forms.TextBox()
        Me.lblLogin = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.txtDirectory = New System.Windows.Forms.TextBox()
        Me.lblDirectory = New System.Windows.Forms.Label()
        Me.cmbSubAccount = New System.Windows.Forms.ComboBox()
        Me.cmbAccount = New System.Windows.Forms.ComboBox()
        Me.lblAccount = New System.Windows.Forms.Label()
        Me.lblSubAccount = New System.Windows.Forms.Label()
        Me.lnlOccupancyImport = New System.Windows.Forms.Label()
        Me.cboOccupancyImport = New System.Windows.Forms.ComboBox()
        Me.chkDebugLog = New System.Windows.Forms.CheckBox()
        Me.btnAddSubAccount = New System.Windows.Forms.Button()
        Me.lstSubAccounts = New System.Windows.Forms.ListBox()
        Me.btnRemoveSubAccount = New System.Windows.Forms.Button()
        Me.lblSubAccountList = New System.Windows.Forms.Label()
        Me.subAccountToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Location = New System.Drawing.Point(0, 425)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(559, 49)
        Me.lblStatus.TabIndex = 44
        Me.lblStatus.Text = "Status"
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.Location = New System.Drawing.Point(102, 389)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(63, 33)
        Me.btnDefaults.TabIndex = 48
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(173, 389)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(103, 33)
        Me.btnOK.TabIndex = 47
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnect.Location = New System.Drawing.Point(9, 389)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(87, 33)
        Me.btnTestConnect.TabIndex = 46
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'txtLogin
        '
        Me.txtLogin.Location = New System.Drawing.Point(135, 12)
        Me.txtLogin.Name = "txtLogin"
        Me.txtLogin.Size = New System.Drawing.Size(351, 20)
        Me.txtLogin.TabIndex = 52
        '
        'lblLogin
        '
        Me.lblLogin.AutoSize = True
        Me.lblLogin.Location = New System.Drawing.Point(25, 15)
        Me.lblLogin.Name = "lblLogin"
        Me.lblLogin.Size = New System.Drawing.Size(33, 13)
        Me.lblLogin.TabIndex = 51
        Me.lblLogin.Text = "Login"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(135, 38)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(351, 20)
        Me.txtPassword.TabIndex = 54
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(25, 41)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(53, 13)
        Me.lblPassword.TabIndex = 53
        Me.lblPassword.Text = "Password"
        '
        'txtDirectory
        '
        Me.txtDirectory.Location = New System.Drawing.Point(135, 64)
        Me.txtDirectory.Name = "txtDirectory"
        Me.txtDirectory.Size = New System.Drawing.Size(351, 20)
        Me.txtDirectory.TabIndex = 56
        Me.txtDirectory.UseSystemPasswordChar = False
        '
        'lblDirectory
        '
        Me.lblDirectory.AutoSize = True
        Me.lblDirectory.Location = New System.Drawing.Point(25, 67)
        Me.lblDirectory.Name = "lblDirectory"
        Me.lblDirectory.Size = New System.Drawing.Size(49, 13)
        Me.lblDirectory.TabIndex = 55
        Me.lblDirectory.Text = "Directory"
        '
        'cmbSubAccount
        '
        Me.cmbSubAccount.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSubAccount.FormattingEnabled = True
        Me.cmbSubAccount.Location = New System.Drawing.Point(135, 117)
        Me.cmbSubAccount.Name = "cmbSubAccount"
        Me.cmbSubAccount.Size = New System.Drawing.Size(189, 21)
        Me.cmbSubAccount.TabIndex = 57
        '
        'cmbAccount
        '
        Me.cmbAccount.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAccount.FormattingEnabled = True
        Me.cmbAccount.Location = New System.Drawing.Point(135, 90)
        Me.cmbAccount.Name = "cmbAccount"
        Me.cmbAccount.Size = New System.Drawing.Size(189, 21)
        Me.cmbAccount.TabIndex = 58
        '
        'lblAccount
        '
        Me.lblAccount.AutoSize = True
        Me.lblAccount.Location = New System.Drawing.Point(25, 93)
        Me.lblAccount.Name = "lblAccount"
        Me.lblAccount.Size = New System.Drawing.Size(47, 13)
        Me.lblAccount.TabIndex = 59
        Me.lblAccount.Text = "Account"
        '
        'lblSubAccount
        '
        Me.lblSubAccount.AutoSize = True
        Me.lblSubAccount.Location = New System.Drawing.Point(25, 120)
        Me.lblSubAccount.Name = "lblSubAccount"
        Me.lblSubAccount.Size = New System.Drawing.Size(69, 13)
        Me.lblSubAccount.TabIndex = 60
        Me.lblSubAccount.Text = "Sub Account"
        '
        'lnlOccupancyImport
        '
        Me.lnlOccupancyImport.AutoSize = True
        Me.lnlOccupancyImport.Location = New System.Drawing.Point(25, 324)
        Me.lnlOccupancyImport.Name = "lnlOccupancyImport"
        Me.lnlOccupancyImport.Size = New System.Drawing.Size(94, 13)
        Me.lnlOccupancyImport.TabIndex = 62
        Me.lnlOccupancyImport.Text = "Occupancy Import"
        '
        'cboOccupancyImport
        '
        Me.cboOccupancyImport.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboOccupancyImport.FormattingEnabled = True
        Me.cboOccupancyImport.Location = New System.Drawing.Point(135, 321)
        Me.cboOccupancyImport.Name = "cboOccupancyImport"
        Me.cboOccupancyImport.Size = New System.Drawing.Size(189, 21)
        Me.cboOccupancyImport.TabIndex = 61
        '
        'chkDebugLog
        '
        Me.chkDebugLog.AutoSize = True
        Me.chkDebugLog.Location = New System.Drawing.Point(28, 348)
        Me.chkDebugLog.Name = "chkDebugLog"
        Me.chkDebugLog.Size = New System.Drawing.Size(135, 17)
        Me.chkDebugLog.TabIndex = 63
        Me.chkDebugLog.Text = "Enable Debug Logging"
        Me.chkDebugLog.UseVisualStyleBackColor = True
        '
        'btnAddSubAccount
        '
        Me.btnAddSubAccount.Location = New System.Drawing.Point(330, 117)
        Me.btnAddSubAccount.Name = "btnAddSubAccount"
        Me.btnAddSubAccount.Size = New System.Drawing.Size(126, 23)
        Me.btnAddSubAccount.TabIndex = 64
        Me.btnAddSubAccount.Text = "Add Sub Account"
        Me.btnAddSubAccount.UseVisualStyleBackColor = True
        '
        'lstSubAccounts
        '
        Me.lstSubAccounts.FormattingEnabled = True
        Me.lstSubAccounts.Location = New System.Drawing.Point(135, 167)
        Me.lstSubAccounts.Name = "lstSubAccounts"
        Me.lstSubAccounts.Size = New System.Drawing.Size(321, 108)
        Me.lstSubAccounts.TabIndex = 65
        Me.subAccountToolTip.SetToolTip(Me.lstSubAccounts, "List of Sub Accounts that will be used to pull Cardholders," & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Cards, and Groups." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10))
        '
        'btnRemoveSubAccount
        '
        Me.btnRemoveSubAccount.Location = New System.Drawing.Point(135, 281)
        Me.btnRemoveSubAccount.Name = "btnRemoveSubAccount"
        Me.btnRemoveSubAccount.Size = New System.Drawing.Size(321, 23)
        Me.btnRemoveSubAccount.TabIndex = 66
        Me.btnRemoveSubAccount.Text = "Remove Selected Sub Account"
        Me.btnRemoveSubAccount.UseVisualStyleBackColor = True
        '
        'lblSubAccountList
        '
        Me.lblSubAccountList.AutoSize = True
        Me.lblSubAccountList.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSubAccountList.Location = New System.Drawing.Point(132, 151)
        Me.lblSubAccountList.Name = "lblSubAccountList"
        Me.lblSubAccountList.Size = New System.Drawing.Size(126, 13)
        Me.lblSubAccountList.TabIndex = 67
        Me.lblSubAccountList.Text = "Synced Sub Account"
        '
        'frmWINPAKDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(559, 474)
        Me.Controls.Add(Me.lblSubAccountList)
        Me.Controls.Add(Me.btnRemoveSubAccount)
        Me.Controls.Add(Me.lstSubAccounts)
        Me.Controls.Add(Me.btnAddSubAccount)
        Me.Controls.Add(Me.chkDebugLog)
        Me.Controls.Add(Me.lnlOccupancyImport)
        Me.Controls.Add(Me.cboOccupancyImport)
        Me.Controls.Add(Me.lblSubAccount)
        Me.Controls.Add(Me.lblAccount)
        Me.Controls.Add(Me.cmbAccount)
        Me.Controls.Add(Me.cmbSubAccount)
        Me.Controls.Add(Me.txtDirectory)
        Me.Controls.Add(Me.lblDirectory)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.txtLogin)
        Me.Controls.Add(Me.lblLogin)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnTestConnect)
        Me.Controls.Add(Me.lblStatus)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(514, 345)
        Me.Name = "frmWINPAKDataManager"
        Me.Text = "WIN-PAK Data Manager Setup"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents btnDefaults As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnTestConnect As System.Windows.Forms.Button
    Friend WithEvents txtLogin As System.Windows.Forms.TextBox
    Friend WithEvents lblLogin As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtDirectory As System.Windows.Forms.TextBox
    Friend WithEvents lblDirectory As System.Windows.Forms.Label
    Friend WithEvents cmbSubAccount As System.Windows.Forms.ComboBox
    Friend WithEvents cmbAccount As System.Windows.Forms.ComboBox
    Friend WithEvents lblAccount As System.Windows.Forms.Label
    Friend WithEvents lblSubAccount As System.Windows.Forms.Label
    Friend WithEvents lnlOccupancyImport As System.Windows.Forms.Label
    Friend WithEvents cboOccupancyImport As System.Windows.Forms.ComboBox
    Friend WithEvents chkDebugLog As System.Windows.Forms.CheckBox
    Friend WithEvents btnAddSubAccount As Windows.Forms.Button
    Friend WithEvents lstSubAccounts As Windows.Forms.ListBox
    Friend WithEvents btnRemoveSubAccount As Windows.Forms.Button
    Friend WithEvents lblSubAccountList As Windows.Forms.Label
    Friend WithEvents subAccountToolTip As Windows.Forms.ToolTip
End Class
