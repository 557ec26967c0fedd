<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSpicaDataManager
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtServerIP = New System.Windows.Forms.TextBox()
        Me.txtSpaceAPI = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtSpaceGUID = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.chkVerbose = New System.Windows.Forms.CheckBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.chkEnableTxnHr = New System.Windows.Forms.CheckBox()
        Me.chkEnablePictures = New System.Windows.Forms.CheckBox()
        Me.chkUseSSL = New System.Windows.Forms.CheckBox()
        Me.nudPicturesPerUpdate = New System.Windows.Forms.NumericUpDown()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.cboTimezoneInfo = New System.Windows.Forms.ComboBox()
        Me.nudSessionTimeOut = New System.Windows.Forms.NumericUpDown()
        Me.nudSyncHrs = New System.Windows.Forms.NumericUpDown()
        CType(Me.nudPicturesPerUpdate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudSessionTimeOut, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudSyncHrs, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Location = New System.Drawing.Point(0, 322)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(714, 49)
        Me.lblStatus.TabIndex = 44
        Me.lblStatus.Text = "Status"
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.Location = New System.Drawing.Point(102, 286)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(63, 33)
        Me.btnDefaults.TabIndex = 48
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(173, 286)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(103, 33)
        Me.btnOK.TabIndex = 47
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnect.Location = New System.Drawing.Point(9, 286)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(87, 33)
        Me.btnTestConnect.TabIndex = 46
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(24, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(57, 13)
        Me.Label1.TabIndex = 49
        Me.Label1.Text = "Server IP :"
        '
        'txtServerIP
        '
        Me.txtServerIP.Location = New System.Drawing.Point(120, 23)
        Me.txtServerIP.Name = "txtServerIP"
        Me.txtServerIP.Size = New System.Drawing.Size(351, 20)
        Me.txtServerIP.TabIndex = 50
        '
        'txtSpaceAPI
        '
        Me.txtSpaceAPI.Location = New System.Drawing.Point(120, 53)
        Me.txtSpaceAPI.Name = "txtSpaceAPI"
        Me.txtSpaceAPI.Size = New System.Drawing.Size(109, 20)
        Me.txtSpaceAPI.TabIndex = 54
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(21, 56)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(86, 13)
        Me.Label3.TabIndex = 53
        Me.Label3.Text = "Space API Port :"
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(120, 82)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(217, 20)
        Me.txtUserName.TabIndex = 56
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(24, 85)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(66, 13)
        Me.Label4.TabIndex = 55
        Me.Label4.Text = "User Name :"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(120, 119)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(217, 20)
        Me.txtPassword.TabIndex = 58
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(24, 122)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(59, 13)
        Me.Label5.TabIndex = 57
        Me.Label5.Text = "Password :"
        '
        'txtSpaceGUID
        '
        Me.txtSpaceGUID.Location = New System.Drawing.Point(351, 53)
        Me.txtSpaceGUID.Name = "txtSpaceGUID"
        Me.txtSpaceGUID.Size = New System.Drawing.Size(296, 20)
        Me.txtSpaceGUID.TabIndex = 62
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(251, 56)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(94, 13)
        Me.Label7.TabIndex = 61
        Me.Label7.Text = "Space API GUID :"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(348, 85)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(123, 13)
        Me.Label8.TabIndex = 63
        Me.Label8.Text = "Session TimeOut (mins) :"
        '
        'chkVerbose
        '
        Me.chkVerbose.AutoSize = True
        Me.chkVerbose.Location = New System.Drawing.Point(351, 121)
        Me.chkVerbose.Name = "chkVerbose"
        Me.chkVerbose.Size = New System.Drawing.Size(147, 17)
        Me.chkVerbose.TabIndex = 66
        Me.chkVerbose.Text = "Enable API Verbose Data"
        Me.chkVerbose.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(24, 198)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(192, 13)
        Me.Label9.TabIndex = 68
        Me.Label9.Text = "Fetch Activities X Hrs Before Last Sync"
        '
        'chkEnableTxnHr
        '
        Me.chkEnableTxnHr.AutoSize = True
        Me.chkEnableTxnHr.Location = New System.Drawing.Point(351, 196)
        Me.chkEnableTxnHr.Name = "chkEnableTxnHr"
        Me.chkEnableTxnHr.Size = New System.Drawing.Size(154, 17)
        Me.chkEnableTxnHr.TabIndex = 70
        Me.chkEnableTxnHr.Text = "Enable Activity Sync Hours"
        Me.chkEnableTxnHr.UseVisualStyleBackColor = True
        '
        'chkEnablePictures
        '
        Me.chkEnablePictures.AutoSize = True
        Me.chkEnablePictures.Location = New System.Drawing.Point(351, 161)
        Me.chkEnablePictures.Name = "chkEnablePictures"
        Me.chkEnablePictures.Size = New System.Drawing.Size(115, 17)
        Me.chkEnablePictures.TabIndex = 71
        Me.chkEnablePictures.Text = "Download Pictures"
        Me.chkEnablePictures.UseVisualStyleBackColor = True
        '
        'chkUseSSL
        '
        Me.chkUseSSL.AutoSize = True
        Me.chkUseSSL.Checked = True
        Me.chkUseSSL.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUseSSL.Location = New System.Drawing.Point(521, 121)
        Me.chkUseSSL.Name = "chkUseSSL"
        Me.chkUseSSL.Size = New System.Drawing.Size(68, 17)
        Me.chkUseSSL.TabIndex = 72
        Me.chkUseSSL.Text = "Use SSL"
        Me.chkUseSSL.UseVisualStyleBackColor = True
        '
        'nudPicturesPerUpdate
        '
        Me.nudPicturesPerUpdate.Location = New System.Drawing.Point(587, 159)
        Me.nudPicturesPerUpdate.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.nudPicturesPerUpdate.Name = "nudPicturesPerUpdate"
        Me.nudPicturesPerUpdate.Size = New System.Drawing.Size(60, 20)
        Me.nudPicturesPerUpdate.TabIndex = 206
        Me.nudPicturesPerUpdate.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(479, 163)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(102, 13)
        Me.Label10.TabIndex = 205
        Me.Label10.Text = "Pictures Per Update"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(25, 160)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(90, 13)
        Me.Label11.TabIndex = 225
        Me.Label11.Text = "Server Timezone:"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cboTimezoneInfo
        '
        Me.cboTimezoneInfo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTimezoneInfo.FormattingEnabled = True
        Me.cboTimezoneInfo.Location = New System.Drawing.Point(120, 157)
        Me.cboTimezoneInfo.Margin = New System.Windows.Forms.Padding(2)
        Me.cboTimezoneInfo.Name = "cboTimezoneInfo"
        Me.cboTimezoneInfo.Size = New System.Drawing.Size(217, 21)
        Me.cboTimezoneInfo.TabIndex = 224
        '
        'nudSessionTimeOut
        '
        Me.nudSessionTimeOut.Location = New System.Drawing.Point(482, 82)
        Me.nudSessionTimeOut.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.nudSessionTimeOut.Name = "nudSessionTimeOut"
        Me.nudSessionTimeOut.Size = New System.Drawing.Size(60, 20)
        Me.nudSessionTimeOut.TabIndex = 226
        Me.nudSessionTimeOut.Value = New Decimal(New Integer() {30, 0, 0, 0})
        '
        'nudSyncHrs
        '
        Me.nudSyncHrs.Location = New System.Drawing.Point(228, 194)
        Me.nudSyncHrs.Maximum = New Decimal(New Integer() {24, 0, 0, 0})
        Me.nudSyncHrs.Name = "nudSyncHrs"
        Me.nudSyncHrs.Size = New System.Drawing.Size(60, 20)
        Me.nudSyncHrs.TabIndex = 227
        Me.nudSyncHrs.Value = New Decimal(New Integer() {24, 0, 0, 0})
        '
        'frmSpicaDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(714, 371)
        Me.Controls.Add(Me.nudSyncHrs)
        Me.Controls.Add(Me.nudSessionTimeOut)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.cboTimezoneInfo)
        Me.Controls.Add(Me.nudPicturesPerUpdate)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.chkUseSSL)
        Me.Controls.Add(Me.chkEnablePictures)
        Me.Controls.Add(Me.chkEnableTxnHr)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.chkVerbose)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.txtSpaceGUID)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtUserName)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtSpaceAPI)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtServerIP)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnTestConnect)
        Me.Controls.Add(Me.lblStatus)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MinimumSize = New System.Drawing.Size(730, 308)
        Me.Name = "frmSpicaDataManager"
        Me.Text = "Spica Data Manager Setup"
        CType(Me.nudPicturesPerUpdate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudSessionTimeOut, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudSyncHrs, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents btnDefaults As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnTestConnect As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtServerIP As System.Windows.Forms.TextBox
    Friend WithEvents txtSpaceAPI As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtSpaceGUID As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents chkVerbose As System.Windows.Forms.CheckBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents chkEnableTxnHr As System.Windows.Forms.CheckBox
    Friend WithEvents chkEnablePictures As System.Windows.Forms.CheckBox
    Friend WithEvents chkUseSSL As System.Windows.Forms.CheckBox
    Friend WithEvents nudPicturesPerUpdate As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Private WithEvents Label11 As Label
    Friend WithEvents cboTimezoneInfo As ComboBox
    Friend WithEvents nudSessionTimeOut As NumericUpDown
    Friend WithEvents nudSyncHrs As NumericUpDown
End Class
