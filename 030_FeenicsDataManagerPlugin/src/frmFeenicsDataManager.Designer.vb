<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFeenicsDataManager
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFeenicsDataManager))
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.btnDefaults = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnTestConnect = New System.Windows.Forms.Button()
        Me.txtInstanceName = New System.Windows.Forms.TextBox()
        Me.lblInstanceName = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.txtBaseAddress = New System.Windows.Forms.TextBox()
        Me.lblUserName = New System.Windows.Forms.Label()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.lblBaseAddress = New System.Windows.Forms.Label()
        Me.lblUsersPerQuery = New System.Windows.Forms.Label()
        Me.nudUsersPerQuery = New System.Windows.Forms.NumericUpDown()
        Me.chkDownloadPictures = New System.Windows.Forms.CheckBox()
        Me.chkPullPeopleInPartialSync = New System.Windows.Forms.CheckBox()
        Me.chkVerboseLog = New System.Windows.Forms.CheckBox()
        Me.chkCreateDoors = New System.Windows.Forms.CheckBox()
        Me.chkLogPostData = New System.Windows.Forms.CheckBox()
        CType(Me.nudUsersPerQuery, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Location = New System.Drawing.Point(0, 312)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(364, 49)
        Me.lblStatus.TabIndex = 44
        Me.lblStatus.Text = "Status"
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.Location = New System.Drawing.Point(102, 276)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(63, 33)
        Me.btnDefaults.TabIndex = 48
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(249, 276)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(103, 33)
        Me.btnOK.TabIndex = 47
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnect.Location = New System.Drawing.Point(9, 276)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(87, 33)
        Me.btnTestConnect.TabIndex = 46
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'txtInstanceName
        '
        Me.txtInstanceName.Location = New System.Drawing.Point(105, 52)
        Me.txtInstanceName.Name = "txtInstanceName"
        Me.txtInstanceName.Size = New System.Drawing.Size(247, 20)
        Me.txtInstanceName.TabIndex = 76
        '
        'lblInstanceName
        '
        Me.lblInstanceName.AutoSize = True
        Me.lblInstanceName.Location = New System.Drawing.Point(17, 55)
        Me.lblInstanceName.Name = "lblInstanceName"
        Me.lblInstanceName.Size = New System.Drawing.Size(82, 13)
        Me.lblInstanceName.TabIndex = 77
        Me.lblInstanceName.Text = "Instance Name:"
        Me.lblInstanceName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(105, 112)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(247, 20)
        Me.txtPassword.TabIndex = 72
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(105, 82)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(247, 20)
        Me.txtUserName.TabIndex = 71
        '
        'txtBaseAddress
        '
        Me.txtBaseAddress.Location = New System.Drawing.Point(105, 22)
        Me.txtBaseAddress.Name = "txtBaseAddress"
        Me.txtBaseAddress.Size = New System.Drawing.Size(247, 20)
        Me.txtBaseAddress.TabIndex = 70
        '
        'lblUserName
        '
        Me.lblUserName.AutoSize = True
        Me.lblUserName.Location = New System.Drawing.Point(33, 85)
        Me.lblUserName.Name = "lblUserName"
        Me.lblUserName.Size = New System.Drawing.Size(66, 13)
        Me.lblUserName.TabIndex = 73
        Me.lblUserName.Text = "User Name: "
        Me.lblUserName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(40, 115)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(59, 13)
        Me.lblPassword.TabIndex = 74
        Me.lblPassword.Text = "Password: "
        Me.lblPassword.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblBaseAddress
        '
        Me.lblBaseAddress.AutoSize = True
        Me.lblBaseAddress.Location = New System.Drawing.Point(24, 25)
        Me.lblBaseAddress.Name = "lblBaseAddress"
        Me.lblBaseAddress.Size = New System.Drawing.Size(75, 13)
        Me.lblBaseAddress.TabIndex = 75
        Me.lblBaseAddress.Text = "Base Address:"
        Me.lblBaseAddress.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblUsersPerQuery
        '
        Me.lblUsersPerQuery.AutoSize = True
        Me.lblUsersPerQuery.Location = New System.Drawing.Point(12, 144)
        Me.lblUsersPerQuery.Name = "lblUsersPerQuery"
        Me.lblUsersPerQuery.Size = New System.Drawing.Size(87, 13)
        Me.lblUsersPerQuery.TabIndex = 193
        Me.lblUsersPerQuery.Text = "Users Per Query:"
        '
        'nudUsersPerQuery
        '
        Me.nudUsersPerQuery.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.nudUsersPerQuery.Location = New System.Drawing.Point(105, 142)
        Me.nudUsersPerQuery.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.nudUsersPerQuery.Name = "nudUsersPerQuery"
        Me.nudUsersPerQuery.Size = New System.Drawing.Size(92, 20)
        Me.nudUsersPerQuery.TabIndex = 192
        Me.nudUsersPerQuery.Value = New Decimal(New Integer() {1000, 0, 0, 0})
        '
        'chkDownloadPictures
        '
        Me.chkDownloadPictures.AutoSize = True
        Me.chkDownloadPictures.Checked = True
        Me.chkDownloadPictures.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDownloadPictures.Location = New System.Drawing.Point(237, 177)
        Me.chkDownloadPictures.Name = "chkDownloadPictures"
        Me.chkDownloadPictures.Size = New System.Drawing.Size(115, 17)
        Me.chkDownloadPictures.TabIndex = 189
        Me.chkDownloadPictures.Text = "Download Pictures"
        Me.chkDownloadPictures.UseVisualStyleBackColor = True
        '
        'chkPullPeopleInPartialSync
        '
        Me.chkPullPeopleInPartialSync.AutoSize = True
        Me.chkPullPeopleInPartialSync.Location = New System.Drawing.Point(105, 223)
        Me.chkPullPeopleInPartialSync.Name = "chkPullPeopleInPartialSync"
        Me.chkPullPeopleInPartialSync.Size = New System.Drawing.Size(152, 17)
        Me.chkPullPeopleInPartialSync.TabIndex = 188
        Me.chkPullPeopleInPartialSync.Text = "Pull People in Partial Sync "
        Me.chkPullPeopleInPartialSync.UseVisualStyleBackColor = True
        '
        'chkVerboseLog
        '
        Me.chkVerboseLog.AutoSize = True
        Me.chkVerboseLog.Location = New System.Drawing.Point(105, 177)
        Me.chkVerboseLog.Name = "chkVerboseLog"
        Me.chkVerboseLog.Size = New System.Drawing.Size(111, 17)
        Me.chkVerboseLog.TabIndex = 186
        Me.chkVerboseLog.Text = "Verbose API Data"
        Me.chkVerboseLog.UseVisualStyleBackColor = True
        '
        'chkCreateDoors
        '
        Me.chkCreateDoors.AutoSize = True
        Me.chkCreateDoors.Location = New System.Drawing.Point(237, 200)
        Me.chkCreateDoors.Name = "chkCreateDoors"
        Me.chkCreateDoors.Size = New System.Drawing.Size(88, 17)
        Me.chkCreateDoors.TabIndex = 194
        Me.chkCreateDoors.Text = "Create Doors"
        Me.chkCreateDoors.UseVisualStyleBackColor = True
        '
        'chkLogPostData
        '
        Me.chkLogPostData.AutoSize = True
        Me.chkLogPostData.Location = New System.Drawing.Point(105, 200)
        Me.chkLogPostData.Name = "chkLogPostData"
        Me.chkLogPostData.Size = New System.Drawing.Size(94, 17)
        Me.chkLogPostData.TabIndex = 195
        Me.chkLogPostData.Text = "Log Post Data"
        Me.chkLogPostData.UseVisualStyleBackColor = True
        '
        'frmFeenicsDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CausesValidation = False
        Me.ClientSize = New System.Drawing.Size(364, 361)
        Me.Controls.Add(Me.chkLogPostData)
        Me.Controls.Add(Me.chkCreateDoors)
        Me.Controls.Add(Me.lblUsersPerQuery)
        Me.Controls.Add(Me.nudUsersPerQuery)
        Me.Controls.Add(Me.chkDownloadPictures)
        Me.Controls.Add(Me.chkPullPeopleInPartialSync)
        Me.Controls.Add(Me.chkVerboseLog)
        Me.Controls.Add(Me.txtInstanceName)
        Me.Controls.Add(Me.lblInstanceName)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.txtUserName)
        Me.Controls.Add(Me.txtBaseAddress)
        Me.Controls.Add(Me.lblUserName)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.lblBaseAddress)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnTestConnect)
        Me.Controls.Add(Me.lblStatus)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(380, 400)
        Me.Name = "frmFeenicsDataManager"
        Me.Text = "Feenics Data Manager Setup"
        CType(Me.nudUsersPerQuery, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents btnDefaults As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnTestConnect As System.Windows.Forms.Button
    Private WithEvents txtInstanceName As System.Windows.Forms.TextBox
    Private WithEvents lblInstanceName As System.Windows.Forms.Label
    Private WithEvents txtPassword As System.Windows.Forms.TextBox
    Private WithEvents txtUserName As System.Windows.Forms.TextBox
    Private WithEvents txtBaseAddress As System.Windows.Forms.TextBox
    Private WithEvents lblUserName As System.Windows.Forms.Label
    Private WithEvents lblPassword As System.Windows.Forms.Label
    Private WithEvents lblBaseAddress As System.Windows.Forms.Label
    Friend WithEvents lblUsersPerQuery As System.Windows.Forms.Label
    Friend WithEvents nudUsersPerQuery As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkDownloadPictures As System.Windows.Forms.CheckBox
    Friend WithEvents chkPullPeopleInPartialSync As System.Windows.Forms.CheckBox
    Friend WithEvents chkVerboseLog As System.Windows.Forms.CheckBox
    Friend WithEvents chkCreateDoors As System.Windows.Forms.CheckBox
    Friend WithEvents chkLogPostData As System.Windows.Forms.CheckBox
End Class
