<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSiPassIntegratedDataManager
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
        Me.txtHRHostIP = New System.Windows.Forms.TextBox()
        Me.txtHRPort = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtUserID = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtMSPort = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtClientGUID = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.btnGenerateGUID = New System.Windows.Forms.Button()
        Me.lblToken = New System.Windows.Forms.Label()
        Me.chkVerboseLog = New System.Windows.Forms.CheckBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.nudPageSize = New System.Windows.Forms.NumericUpDown()
        Me.chkDownloadPictures = New System.Windows.Forms.CheckBox()
        Me.txtMSHostIP = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.chkDeleteOnFullSync = New System.Windows.Forms.CheckBox()
        CType(Me.nudPageSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Location = New System.Drawing.Point(0, 350)
        Me.lblStatus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(952, 60)
        Me.lblStatus.TabIndex = 44
        Me.lblStatus.Text = "Status"
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.Location = New System.Drawing.Point(136, 305)
        Me.btnDefaults.Margin = New System.Windows.Forms.Padding(4)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(84, 41)
        Me.btnDefaults.TabIndex = 48
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(231, 305)
        Me.btnOK.Margin = New System.Windows.Forms.Padding(4)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(137, 41)
        Me.btnOK.TabIndex = 47
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnect.Location = New System.Drawing.Point(12, 305)
        Me.btnTestConnect.Margin = New System.Windows.Forms.Padding(4)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(116, 41)
        Me.btnTestConnect.TabIndex = 46
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(32, 39)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(109, 16)
        Me.Label1.TabIndex = 49
        Me.Label1.Text = "HR API Server IP"
        '
        'txtHRHostIP
        '
        Me.txtHRHostIP.AcceptsReturn = True
        Me.txtHRHostIP.Location = New System.Drawing.Point(175, 35)
        Me.txtHRHostIP.Margin = New System.Windows.Forms.Padding(4)
        Me.txtHRHostIP.Name = "txtHRHostIP"
        Me.txtHRHostIP.Size = New System.Drawing.Size(242, 22)
        Me.txtHRHostIP.TabIndex = 50
        '
        'txtHRPort
        '
        Me.txtHRPort.Location = New System.Drawing.Point(523, 28)
        Me.txtHRPort.Margin = New System.Windows.Forms.Padding(4)
        Me.txtHRPort.Name = "txtHRPort"
        Me.txtHRPort.Size = New System.Drawing.Size(119, 22)
        Me.txtHRPort.TabIndex = 52
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(437, 34)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(78, 16)
        Me.Label2.TabIndex = 51
        Me.Label2.Text = "HR API Port"
        '
        'txtUserID
        '
        Me.txtUserID.Location = New System.Drawing.Point(175, 130)
        Me.txtUserID.Margin = New System.Windows.Forms.Padding(4)
        Me.txtUserID.Name = "txtUserID"
        Me.txtUserID.Size = New System.Drawing.Size(467, 22)
        Me.txtUserID.TabIndex = 54
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(32, 134)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(73, 16)
        Me.Label3.TabIndex = 53
        Me.Label3.Text = "UserName"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(175, 175)
        Me.txtPassword.Margin = New System.Windows.Forms.Padding(4)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(467, 22)
        Me.txtPassword.TabIndex = 56
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(32, 178)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(67, 16)
        Me.Label4.TabIndex = 55
        Me.Label4.Text = "Password"
        '
        'txtMSPort
        '
        Me.txtMSPort.Location = New System.Drawing.Point(523, 79)
        Me.txtMSPort.Margin = New System.Windows.Forms.Padding(4)
        Me.txtMSPort.Name = "txtMSPort"
        Me.txtMSPort.Size = New System.Drawing.Size(119, 22)
        Me.txtMSPort.TabIndex = 58
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(437, 85)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(78, 16)
        Me.Label5.TabIndex = 57
        Me.Label5.Text = "MS API Port"
        '
        'txtClientGUID
        '
        Me.txtClientGUID.Location = New System.Drawing.Point(175, 220)
        Me.txtClientGUID.Margin = New System.Windows.Forms.Padding(4)
        Me.txtClientGUID.Name = "txtClientGUID"
        Me.txtClientGUID.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtClientGUID.Size = New System.Drawing.Size(467, 22)
        Me.txtClientGUID.TabIndex = 60
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(32, 224)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(102, 16)
        Me.Label6.TabIndex = 59
        Me.Label6.Text = "Client Unique ID"
        '
        'btnGenerateGUID
        '
        Me.btnGenerateGUID.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnGenerateGUID.Location = New System.Drawing.Point(675, 219)
        Me.btnGenerateGUID.Margin = New System.Windows.Forms.Padding(4)
        Me.btnGenerateGUID.Name = "btnGenerateGUID"
        Me.btnGenerateGUID.Size = New System.Drawing.Size(136, 28)
        Me.btnGenerateGUID.TabIndex = 61
        Me.btnGenerateGUID.Text = "New Unique ID"
        Me.btnGenerateGUID.UseVisualStyleBackColor = True
        '
        'lblToken
        '
        Me.lblToken.AutoSize = True
        Me.lblToken.Location = New System.Drawing.Point(675, 134)
        Me.lblToken.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblToken.Name = "lblToken"
        Me.lblToken.Size = New System.Drawing.Size(122, 16)
        Me.lblToken.TabIndex = 62
        Me.lblToken.Text = "Token Placeholder"
        Me.lblToken.Visible = False
        '
        'chkVerboseLog
        '
        Me.chkVerboseLog.AutoSize = True
        Me.chkVerboseLog.Location = New System.Drawing.Point(675, 30)
        Me.chkVerboseLog.Margin = New System.Windows.Forms.Padding(4)
        Me.chkVerboseLog.Name = "chkVerboseLog"
        Me.chkVerboseLog.Size = New System.Drawing.Size(137, 20)
        Me.chkVerboseLog.TabIndex = 71
        Me.chkVerboseLog.Text = "Verbose API Data"
        Me.chkVerboseLog.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(32, 272)
        Me.Label7.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(69, 16)
        Me.Label7.TabIndex = 189
        Me.Label7.Text = "Page Size"
        '
        'nudPageSize
        '
        Me.nudPageSize.Location = New System.Drawing.Point(175, 270)
        Me.nudPageSize.Margin = New System.Windows.Forms.Padding(4)
        Me.nudPageSize.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.nudPageSize.Name = "nudPageSize"
        Me.nudPageSize.Size = New System.Drawing.Size(123, 22)
        Me.nudPageSize.TabIndex = 188
        Me.nudPageSize.Value = New Decimal(New Integer() {500, 0, 0, 0})
        '
        'chkDownloadPictures
        '
        Me.chkDownloadPictures.AutoSize = True
        Me.chkDownloadPictures.Checked = True
        Me.chkDownloadPictures.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDownloadPictures.Location = New System.Drawing.Point(675, 78)
        Me.chkDownloadPictures.Margin = New System.Windows.Forms.Padding(4)
        Me.chkDownloadPictures.Name = "chkDownloadPictures"
        Me.chkDownloadPictures.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkDownloadPictures.Size = New System.Drawing.Size(141, 20)
        Me.chkDownloadPictures.TabIndex = 190
        Me.chkDownloadPictures.Text = "Download Pictures"
        Me.chkDownloadPictures.UseVisualStyleBackColor = True
        '
        'txtMSHostIP
        '
        Me.txtMSHostIP.AcceptsReturn = True
        Me.txtMSHostIP.Location = New System.Drawing.Point(175, 79)
        Me.txtMSHostIP.Margin = New System.Windows.Forms.Padding(4)
        Me.txtMSHostIP.Name = "txtMSHostIP"
        Me.txtMSHostIP.Size = New System.Drawing.Size(242, 22)
        Me.txtMSHostIP.TabIndex = 192
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(32, 83)
        Me.Label8.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(109, 16)
        Me.Label8.TabIndex = 191
        Me.Label8.Text = "MS API Server IP"
        '
        'chkDeleteOnFullSync
        '
        Me.chkDeleteOnFullSync.AutoSize = True
        Me.chkDeleteOnFullSync.Location = New System.Drawing.Point(675, 177)
        Me.chkDeleteOnFullSync.Margin = New System.Windows.Forms.Padding(4)
        Me.chkDeleteOnFullSync.Name = "chkDeleteOnFullSync"
        Me.chkDeleteOnFullSync.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkDeleteOnFullSync.Size = New System.Drawing.Size(176, 20)
        Me.chkDeleteOnFullSync.TabIndex = 193
        Me.chkDeleteOnFullSync.Text = "Delete Data on Full Sync"
        Me.chkDeleteOnFullSync.UseVisualStyleBackColor = True
        '
        'frmSiPassIntegratedDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(952, 410)
        Me.Controls.Add(Me.chkDeleteOnFullSync)
        Me.Controls.Add(Me.txtMSHostIP)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.chkDownloadPictures)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.nudPageSize)
        Me.Controls.Add(Me.chkVerboseLog)
        Me.Controls.Add(Me.lblToken)
        Me.Controls.Add(Me.btnGenerateGUID)
        Me.Controls.Add(Me.txtClientGUID)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtMSPort)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtUserID)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtHRPort)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtHRHostIP)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnTestConnect)
        Me.Controls.Add(Me.lblStatus)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MinimumSize = New System.Drawing.Size(967, 368)
        Me.Name = "frmSiPassIntegratedDataManager"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "SiPass Data Manager Setup"
        CType(Me.nudPageSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents btnDefaults As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnTestConnect As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtHRHostIP As System.Windows.Forms.TextBox
    Friend WithEvents txtHRPort As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtUserID As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtMSPort As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtClientGUID As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents btnGenerateGUID As System.Windows.Forms.Button
    Friend WithEvents lblToken As System.Windows.Forms.Label
    Friend WithEvents chkVerboseLog As System.Windows.Forms.CheckBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents nudPageSize As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkDownloadPictures As System.Windows.Forms.CheckBox
    Friend WithEvents txtMSHostIP As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents chkDeleteOnFullSync As System.Windows.Forms.CheckBox
End Class
