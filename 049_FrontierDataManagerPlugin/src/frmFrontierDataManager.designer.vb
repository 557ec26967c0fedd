<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFrontierDataManager
    Inherits Ralvaria.Forms.frmRTLBase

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
        Me.txtIPAddress = New System.Windows.Forms.TextBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.chkVerboseLog = New System.Windows.Forms.CheckBox()
        Me.chkValidateCert = New System.Windows.Forms.CheckBox()
        Me.chkOnlyActive = New System.Windows.Forms.CheckBox()
        Me.chkPartialRunsPeople = New System.Windows.Forms.CheckBox()
        Me.chkGetPictures = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.nudOldestActivity = New System.Windows.Forms.NumericUpDown()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.nudConcurrentThreads = New System.Windows.Forms.NumericUpDown()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.nudDetailProcessingSize = New System.Windows.Forms.NumericUpDown()
        Me.chkPullAllDoors = New System.Windows.Forms.CheckBox()
        CType(Me.nudOldestActivity, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudConcurrentThreads, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudDetailProcessingSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Location = New System.Drawing.Point(0, 277)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(714, 49)
        Me.lblStatus.TabIndex = 44
        Me.lblStatus.Text = "Status"
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.Location = New System.Drawing.Point(102, 241)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(63, 33)
        Me.btnDefaults.TabIndex = 48
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(173, 241)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(103, 33)
        Me.btnOK.TabIndex = 47
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnect.Location = New System.Drawing.Point(9, 241)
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
        Me.Label1.Size = New System.Drawing.Size(58, 13)
        Me.Label1.TabIndex = 49
        Me.Label1.Text = "IP Address"
        '
        'txtIPAddress
        '
        Me.txtIPAddress.Location = New System.Drawing.Point(87, 24)
        Me.txtIPAddress.Name = "txtIPAddress"
        Me.txtIPAddress.Size = New System.Drawing.Size(351, 20)
        Me.txtIPAddress.TabIndex = 50
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(87, 72)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(351, 20)
        Me.txtPassword.TabIndex = 52
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(24, 75)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 13)
        Me.Label2.TabIndex = 51
        Me.Label2.Text = "Password"
        '
        'txtUsername
        '
        Me.txtUsername.Location = New System.Drawing.Point(87, 48)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(351, 20)
        Me.txtUsername.TabIndex = 54
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(24, 50)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(55, 13)
        Me.Label3.TabIndex = 53
        Me.Label3.Text = "Username"
        '
        'chkVerboseLog
        '
        Me.chkVerboseLog.AutoSize = True
        Me.chkVerboseLog.Location = New System.Drawing.Point(64, 119)
        Me.chkVerboseLog.Name = "chkVerboseLog"
        Me.chkVerboseLog.Size = New System.Drawing.Size(111, 17)
        Me.chkVerboseLog.TabIndex = 173
        Me.chkVerboseLog.Text = "Verbose API Data"
        Me.chkVerboseLog.UseVisualStyleBackColor = True
        '
        'chkValidateCert
        '
        Me.chkValidateCert.AutoSize = True
        Me.chkValidateCert.Location = New System.Drawing.Point(64, 98)
        Me.chkValidateCert.Name = "chkValidateCert"
        Me.chkValidateCert.Size = New System.Drawing.Size(109, 17)
        Me.chkValidateCert.TabIndex = 174
        Me.chkValidateCert.Text = "Validate SSL Cert"
        Me.chkValidateCert.UseVisualStyleBackColor = True
        '
        'chkOnlyActive
        '
        Me.chkOnlyActive.AutoSize = True
        Me.chkOnlyActive.Location = New System.Drawing.Point(64, 140)
        Me.chkOnlyActive.Name = "chkOnlyActive"
        Me.chkOnlyActive.Size = New System.Drawing.Size(116, 17)
        Me.chkOnlyActive.TabIndex = 175
        Me.chkOnlyActive.Text = "Only Active People"
        Me.chkOnlyActive.UseVisualStyleBackColor = True
        '
        'chkPartialRunsPeople
        '
        Me.chkPartialRunsPeople.AutoSize = True
        Me.chkPartialRunsPeople.Location = New System.Drawing.Point(64, 186)
        Me.chkPartialRunsPeople.Name = "chkPartialRunsPeople"
        Me.chkPartialRunsPeople.Size = New System.Drawing.Size(144, 17)
        Me.chkPartialRunsPeople.TabIndex = 178
        Me.chkPartialRunsPeople.Text = "Partial Sync does People"
        Me.chkPartialRunsPeople.UseVisualStyleBackColor = True
        '
        'chkGetPictures
        '
        Me.chkGetPictures.AutoSize = True
        Me.chkGetPictures.Location = New System.Drawing.Point(64, 163)
        Me.chkGetPictures.Name = "chkGetPictures"
        Me.chkGetPictures.Size = New System.Drawing.Size(84, 17)
        Me.chkGetPictures.TabIndex = 179
        Me.chkGetPictures.Text = "Get Pictures"
        Me.chkGetPictures.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(202, 100)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(136, 13)
        Me.Label5.TabIndex = 181
        Me.Label5.Text = "Oldest Activity Sync (hours)"
        '
        'nudOldestActivity
        '
        Me.nudOldestActivity.Location = New System.Drawing.Point(346, 98)
        Me.nudOldestActivity.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.nudOldestActivity.Name = "nudOldestActivity"
        Me.nudOldestActivity.Size = New System.Drawing.Size(92, 20)
        Me.nudOldestActivity.TabIndex = 180
        Me.nudOldestActivity.Value = New Decimal(New Integer() {24, 0, 0, 0})
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(233, 152)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(107, 13)
        Me.Label6.TabIndex = 183
        Me.Label6.Text = "Concurrent Requests"
        '
        'nudConcurrentThreads
        '
        Me.nudConcurrentThreads.Location = New System.Drawing.Point(346, 150)
        Me.nudConcurrentThreads.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.nudConcurrentThreads.Name = "nudConcurrentThreads"
        Me.nudConcurrentThreads.Size = New System.Drawing.Size(92, 20)
        Me.nudConcurrentThreads.TabIndex = 182
        Me.nudConcurrentThreads.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(228, 126)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(112, 13)
        Me.Label7.TabIndex = 185
        Me.Label7.Text = "Detail Processing Size"
        '
        'nudDetailProcessingSize
        '
        Me.nudDetailProcessingSize.Location = New System.Drawing.Point(346, 124)
        Me.nudDetailProcessingSize.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.nudDetailProcessingSize.Name = "nudDetailProcessingSize"
        Me.nudDetailProcessingSize.Size = New System.Drawing.Size(92, 20)
        Me.nudDetailProcessingSize.TabIndex = 184
        Me.nudDetailProcessingSize.Value = New Decimal(New Integer() {200, 0, 0, 0})
        '
        'chkPullAllDoors
        '
        Me.chkPullAllDoors.AutoSize = True
        Me.chkPullAllDoors.Location = New System.Drawing.Point(64, 209)
        Me.chkPullAllDoors.Name = "chkPullAllDoors"
        Me.chkPullAllDoors.Size = New System.Drawing.Size(88, 17)
        Me.chkPullAllDoors.TabIndex = 186
        Me.chkPullAllDoors.Text = "Pull All Doors"
        Me.chkPullAllDoors.UseVisualStyleBackColor = True
        '
        'frmFrontierDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(714, 326)
        Me.Controls.Add(Me.chkPullAllDoors)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.nudDetailProcessingSize)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.nudConcurrentThreads)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.nudOldestActivity)
        Me.Controls.Add(Me.chkGetPictures)
        Me.Controls.Add(Me.chkPartialRunsPeople)
        Me.Controls.Add(Me.chkOnlyActive)
        Me.Controls.Add(Me.chkValidateCert)
        Me.Controls.Add(Me.chkVerboseLog)
        Me.Controls.Add(Me.txtUsername)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtIPAddress)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnTestConnect)
        Me.Controls.Add(Me.lblStatus)
        Me.MinimumSize = New System.Drawing.Size(729, 306)
        Me.Name = "frmFrontierDataManager"
        Me.ShowIcon = False
        Me.Text = "Frontier Data Manager Setup"
        CType(Me.nudOldestActivity, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudConcurrentThreads, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudDetailProcessingSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblStatus As Windows.Forms.Label
    Friend WithEvents btnDefaults As Windows.Forms.Button
    Friend WithEvents btnOK As Windows.Forms.Button
    Friend WithEvents btnTestConnect As Windows.Forms.Button
    Friend WithEvents Label1 As Windows.Forms.Label
    Friend WithEvents txtIPAddress As Windows.Forms.TextBox
    Friend WithEvents txtPassword As Windows.Forms.TextBox
    Friend WithEvents Label2 As Windows.Forms.Label
    Friend WithEvents txtUsername As Windows.Forms.TextBox
    Friend WithEvents Label3 As Windows.Forms.Label
    Friend WithEvents chkVerboseLog As Windows.Forms.CheckBox
    Friend WithEvents chkValidateCert As Windows.Forms.CheckBox
    Friend WithEvents chkOnlyActive As Windows.Forms.CheckBox
    Friend WithEvents chkPartialRunsPeople As Windows.Forms.CheckBox
    Friend WithEvents chkGetPictures As Windows.Forms.CheckBox
    Friend WithEvents Label5 As Windows.Forms.Label
    Friend WithEvents nudOldestActivity As Windows.Forms.NumericUpDown
    Friend WithEvents Label6 As Windows.Forms.Label
    Friend WithEvents nudConcurrentThreads As Windows.Forms.NumericUpDown
    Friend WithEvents Label7 As Windows.Forms.Label
    Friend WithEvents nudDetailProcessingSize As Windows.Forms.NumericUpDown
    Friend WithEvents chkPullAllDoors As Windows.Forms.CheckBox
End Class
