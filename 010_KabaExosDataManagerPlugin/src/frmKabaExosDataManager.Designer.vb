<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmKabaExosDataManager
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
        Me.lblServerAddress = New System.Windows.Forms.Label()
        Me.txtServerIP = New System.Windows.Forms.TextBox()
        Me.txtServerPort = New System.Windows.Forms.TextBox()
        Me.lblServerPort = New System.Windows.Forms.Label()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.chkVerboseLog = New System.Windows.Forms.CheckBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.nudDetailProcessingSize = New System.Windows.Forms.NumericUpDown()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.nudConcurrentThreads = New System.Windows.Forms.NumericUpDown()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.nudOldestActivity = New System.Windows.Forms.NumericUpDown()
        Me.chkGetPictures = New System.Windows.Forms.CheckBox()
        CType(Me.nudDetailProcessingSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudConcurrentThreads, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudOldestActivity, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Location = New System.Drawing.Point(0, 257)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(714, 49)
        Me.lblStatus.TabIndex = 44
        Me.lblStatus.Text = "Status"
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.Location = New System.Drawing.Point(102, 221)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(63, 33)
        Me.btnDefaults.TabIndex = 48
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(173, 221)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(103, 33)
        Me.btnOK.TabIndex = 47
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnect.Location = New System.Drawing.Point(9, 221)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(87, 33)
        Me.btnTestConnect.TabIndex = 46
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'lblServerAddress
        '
        Me.lblServerAddress.AutoSize = True
        Me.lblServerAddress.Location = New System.Drawing.Point(12, 9)
        Me.lblServerAddress.Name = "lblServerAddress"
        Me.lblServerAddress.Size = New System.Drawing.Size(51, 13)
        Me.lblServerAddress.TabIndex = 49
        Me.lblServerAddress.Text = "Server IP"
        '
        'txtServerIP
        '
        Me.txtServerIP.Location = New System.Drawing.Point(112, 7)
        Me.txtServerIP.Name = "txtServerIP"
        Me.txtServerIP.Size = New System.Drawing.Size(287, 20)
        Me.txtServerIP.TabIndex = 50
        Me.txtServerIP.Text = "localhost"
        '
        'txtServerPort
        '
        Me.txtServerPort.Location = New System.Drawing.Point(112, 33)
        Me.txtServerPort.Name = "txtServerPort"
        Me.txtServerPort.Size = New System.Drawing.Size(71, 20)
        Me.txtServerPort.TabIndex = 52
        Me.txtServerPort.Text = "443"
        '
        'lblServerPort
        '
        Me.lblServerPort.AutoSize = True
        Me.lblServerPort.Location = New System.Drawing.Point(12, 35)
        Me.lblServerPort.Name = "lblServerPort"
        Me.lblServerPort.Size = New System.Drawing.Size(60, 13)
        Me.lblServerPort.TabIndex = 51
        Me.lblServerPort.Text = "Server Port"
        '
        'txtUsername
        '
        Me.txtUsername.Location = New System.Drawing.Point(112, 59)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(287, 20)
        Me.txtUsername.TabIndex = 56
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 62)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(55, 13)
        Me.Label2.TabIndex = 55
        Me.Label2.Text = "Username"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(112, 85)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(287, 20)
        Me.txtPassword.TabIndex = 58
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 88)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(53, 13)
        Me.Label3.TabIndex = 57
        Me.Label3.Text = "Password"
        '
        'chkVerboseLog
        '
        Me.chkVerboseLog.AutoSize = True
        Me.chkVerboseLog.Location = New System.Drawing.Point(112, 111)
        Me.chkVerboseLog.Name = "chkVerboseLog"
        Me.chkVerboseLog.Size = New System.Drawing.Size(111, 17)
        Me.chkVerboseLog.TabIndex = 174
        Me.chkVerboseLog.Text = "Verbose API Data"
        Me.chkVerboseLog.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(66, 159)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(112, 13)
        Me.Label7.TabIndex = 191
        Me.Label7.Text = "Detail Processing Size"
        '
        'nudDetailProcessingSize
        '
        Me.nudDetailProcessingSize.Location = New System.Drawing.Point(184, 157)
        Me.nudDetailProcessingSize.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.nudDetailProcessingSize.Name = "nudDetailProcessingSize"
        Me.nudDetailProcessingSize.Size = New System.Drawing.Size(92, 20)
        Me.nudDetailProcessingSize.TabIndex = 190
        Me.nudDetailProcessingSize.Value = New Decimal(New Integer() {200, 0, 0, 0})
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(71, 185)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(107, 13)
        Me.Label6.TabIndex = 189
        Me.Label6.Text = "Concurrent Requests"
        '
        'nudConcurrentThreads
        '
        Me.nudConcurrentThreads.Location = New System.Drawing.Point(184, 183)
        Me.nudConcurrentThreads.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.nudConcurrentThreads.Name = "nudConcurrentThreads"
        Me.nudConcurrentThreads.Size = New System.Drawing.Size(92, 20)
        Me.nudConcurrentThreads.TabIndex = 188
        Me.nudConcurrentThreads.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(40, 133)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(136, 13)
        Me.Label5.TabIndex = 187
        Me.Label5.Text = "Oldest Activity Sync (hours)"
        '
        'nudOldestActivity
        '
        Me.nudOldestActivity.Location = New System.Drawing.Point(184, 131)
        Me.nudOldestActivity.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.nudOldestActivity.Name = "nudOldestActivity"
        Me.nudOldestActivity.Size = New System.Drawing.Size(92, 20)
        Me.nudOldestActivity.TabIndex = 186
        Me.nudOldestActivity.Value = New Decimal(New Integer() {24, 0, 0, 0})
        '
        'chkGetPictures
        '
        Me.chkGetPictures.AutoSize = True
        Me.chkGetPictures.Checked = True
        Me.chkGetPictures.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkGetPictures.Location = New System.Drawing.Point(315, 111)
        Me.chkGetPictures.Name = "chkGetPictures"
        Me.chkGetPictures.Size = New System.Drawing.Size(84, 17)
        Me.chkGetPictures.TabIndex = 192
        Me.chkGetPictures.Text = "Get Pictures"
        Me.chkGetPictures.UseVisualStyleBackColor = True
        '
        'frmKabaExosDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(714, 306)
        Me.Controls.Add(Me.chkGetPictures)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.nudDetailProcessingSize)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.nudConcurrentThreads)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.nudOldestActivity)
        Me.Controls.Add(Me.chkVerboseLog)
        Me.Controls.Add(Me.lblServerAddress)
        Me.Controls.Add(Me.txtServerIP)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.lblServerPort)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnTestConnect)
        Me.Controls.Add(Me.txtServerPort)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.txtUsername)
        Me.Controls.Add(Me.Label2)
        Me.MinimumSize = New System.Drawing.Size(728, 305)
        Me.Name = "frmKabaExosDataManager"
        Me.ShowIcon = False
        Me.Text = "Kaba Exos Data Manager Setup"
        CType(Me.nudDetailProcessingSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudConcurrentThreads, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudOldestActivity, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents btnDefaults As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnTestConnect As System.Windows.Forms.Button
    Friend WithEvents lblServerAddress As System.Windows.Forms.Label
    Friend WithEvents txtServerIP As System.Windows.Forms.TextBox
    Friend WithEvents txtServerPort As System.Windows.Forms.TextBox
    Friend WithEvents lblServerPort As System.Windows.Forms.Label
    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents chkVerboseLog As System.Windows.Forms.CheckBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents nudDetailProcessingSize As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents nudConcurrentThreads As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents nudOldestActivity As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkGetPictures As System.Windows.Forms.CheckBox
End Class
