<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTeltavioDataManager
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
        Me.btnTestConnect = New System.Windows.Forms.Button()
        Me.lblUserName = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtSQLServerName = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtSQLServerInstance = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtDatabaseName = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtSQLServerPort = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtResult = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.btnSaveAndExit = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.nudUsersPerQuery = New System.Windows.Forms.NumericUpDown()
        Me.chkSaveBadgeActivities = New System.Windows.Forms.CheckBox()
        Me.btnResetLastEventId = New System.Windows.Forms.Button()
        Me.chkPullPicturesOnPartialSync = New System.Windows.Forms.CheckBox()
        Me.chkPullSchedules = New System.Windows.Forms.CheckBox()
        Me.nudCompanyUserDefinedField = New System.Windows.Forms.NumericUpDown()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.gbSQLServer = New System.Windows.Forms.GroupBox()
        Me.gbOtherSettings = New System.Windows.Forms.GroupBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.nudAccountID = New System.Windows.Forms.NumericUpDown()
        CType(Me.nudUsersPerQuery, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudCompanyUserDefinedField, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbSQLServer.SuspendLayout()
        Me.gbOtherSettings.SuspendLayout()
        CType(Me.nudAccountID, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnect.Location = New System.Drawing.Point(329, 71)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(86, 51)
        Me.btnTestConnect.TabIndex = 0
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'lblUserName
        '
        Me.lblUserName.AutoSize = True
        Me.lblUserName.Location = New System.Drawing.Point(6, 188)
        Me.lblUserName.Name = "lblUserName"
        Me.lblUserName.Size = New System.Drawing.Size(60, 13)
        Me.lblUserName.TabIndex = 1
        Me.lblUserName.Text = "User Name"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 227)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Password"
        '
        'txtUserName
        '
        Me.txtUserName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtUserName.Location = New System.Drawing.Point(9, 204)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.ReadOnly = True
        Me.txtUserName.Size = New System.Drawing.Size(504, 20)
        Me.txtUserName.TabIndex = 3
        Me.txtUserName.Text = "DirectorQueryUser"
        '
        'txtPassword
        '
        Me.txtPassword.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPassword.Location = New System.Drawing.Point(9, 245)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(504, 20)
        Me.txtPassword.TabIndex = 4
        Me.txtPassword.Text = "PASSWORD_PLACEHOLDER"
        '
        'txtSQLServerName
        '
        Me.txtSQLServerName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSQLServerName.Location = New System.Drawing.Point(9, 34)
        Me.txtSQLServerName.Name = "txtSQLServerName"
        Me.txtSQLServerName.Size = New System.Drawing.Size(504, 20)
        Me.txtSQLServerName.TabIndex = 6
        Me.txtSQLServerName.Text = "(local)"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(69, 13)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Server Name"
        '
        'txtSQLServerInstance
        '
        Me.txtSQLServerInstance.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSQLServerInstance.Location = New System.Drawing.Point(9, 78)
        Me.txtSQLServerInstance.Name = "txtSQLServerInstance"
        Me.txtSQLServerInstance.Size = New System.Drawing.Size(504, 20)
        Me.txtSQLServerInstance.TabIndex = 8
        Me.txtSQLServerInstance.Text = "Verex"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 60)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(106, 13)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "SQL Server Instance"
        '
        'txtDatabaseName
        '
        Me.txtDatabaseName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDatabaseName.Location = New System.Drawing.Point(9, 162)
        Me.txtDatabaseName.Name = "txtDatabaseName"
        Me.txtDatabaseName.Size = New System.Drawing.Size(504, 20)
        Me.txtDatabaseName.TabIndex = 10
        Me.txtDatabaseName.Text = "Director"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 144)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(84, 13)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Database Name"
        '
        'txtSQLServerPort
        '
        Me.txtSQLServerPort.Location = New System.Drawing.Point(9, 119)
        Me.txtSQLServerPort.Name = "txtSQLServerPort"
        Me.txtSQLServerPort.Size = New System.Drawing.Size(103, 20)
        Me.txtSQLServerPort.TabIndex = 12
        Me.txtSQLServerPort.Text = "49834"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(6, 101)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(60, 13)
        Me.Label5.TabIndex = 11
        Me.Label5.Text = "Server Port"
        '
        'txtResult
        '
        Me.txtResult.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtResult.Location = New System.Drawing.Point(9, 134)
        Me.txtResult.Multiline = True
        Me.txtResult.Name = "txtResult"
        Me.txtResult.Size = New System.Drawing.Size(504, 64)
        Me.txtResult.TabIndex = 14
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(6, 118)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(37, 13)
        Me.Label6.TabIndex = 13
        Me.Label6.Text = "Result"
        '
        'btnSaveAndExit
        '
        Me.btnSaveAndExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSaveAndExit.Location = New System.Drawing.Point(421, 71)
        Me.btnSaveAndExit.Name = "btnSaveAndExit"
        Me.btnSaveAndExit.Size = New System.Drawing.Size(94, 51)
        Me.btnSaveAndExit.TabIndex = 15
        Me.btnSaveAndExit.Text = "Save and Exit"
        Me.btnSaveAndExit.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(8, 46)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(84, 13)
        Me.Label7.TabIndex = 16
        Me.Label7.Text = "Users Per Query"
        '
        'nudUsersPerQuery
        '
        Me.nudUsersPerQuery.Location = New System.Drawing.Point(98, 44)
        Me.nudUsersPerQuery.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudUsersPerQuery.Name = "nudUsersPerQuery"
        Me.nudUsersPerQuery.Size = New System.Drawing.Size(57, 20)
        Me.nudUsersPerQuery.TabIndex = 17
        Me.nudUsersPerQuery.Value = New Decimal(New Integer() {500, 0, 0, 0})
        '
        'chkSaveBadgeActivities
        '
        Me.chkSaveBadgeActivities.AutoSize = True
        Me.chkSaveBadgeActivities.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkSaveBadgeActivities.Location = New System.Drawing.Point(6, 72)
        Me.chkSaveBadgeActivities.Name = "chkSaveBadgeActivities"
        Me.chkSaveBadgeActivities.Size = New System.Drawing.Size(130, 17)
        Me.chkSaveBadgeActivities.TabIndex = 18
        Me.chkSaveBadgeActivities.Text = "Save Badge Activities"
        Me.chkSaveBadgeActivities.UseVisualStyleBackColor = True
        '
        'btnResetLastEventId
        '
        Me.btnResetLastEventId.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnResetLastEventId.Location = New System.Drawing.Point(237, 71)
        Me.btnResetLastEventId.Name = "btnResetLastEventId"
        Me.btnResetLastEventId.Size = New System.Drawing.Size(86, 51)
        Me.btnResetLastEventId.TabIndex = 19
        Me.btnResetLastEventId.Text = "Reset Last Event"
        Me.btnResetLastEventId.UseVisualStyleBackColor = True
        '
        'chkPullPicturesOnPartialSync
        '
        Me.chkPullPicturesOnPartialSync.AutoSize = True
        Me.chkPullPicturesOnPartialSync.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkPullPicturesOnPartialSync.Location = New System.Drawing.Point(6, 95)
        Me.chkPullPicturesOnPartialSync.Name = "chkPullPicturesOnPartialSync"
        Me.chkPullPicturesOnPartialSync.Size = New System.Drawing.Size(160, 17)
        Me.chkPullPicturesOnPartialSync.TabIndex = 20
        Me.chkPullPicturesOnPartialSync.Text = "Pull Pictures On Partial Sync"
        Me.chkPullPicturesOnPartialSync.UseVisualStyleBackColor = True
        '
        'chkPullSchedules
        '
        Me.chkPullSchedules.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkPullSchedules.AutoSize = True
        Me.chkPullSchedules.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkPullSchedules.Location = New System.Drawing.Point(415, 45)
        Me.chkPullSchedules.Name = "chkPullSchedules"
        Me.chkPullSchedules.Size = New System.Drawing.Size(96, 17)
        Me.chkPullSchedules.TabIndex = 21
        Me.chkPullSchedules.Text = "Pull Schedules"
        Me.chkPullSchedules.UseVisualStyleBackColor = True
        '
        'nudCompanyUserDefinedField
        '
        Me.nudCompanyUserDefinedField.Location = New System.Drawing.Point(241, 18)
        Me.nudCompanyUserDefinedField.Maximum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.nudCompanyUserDefinedField.Name = "nudCompanyUserDefinedField"
        Me.nudCompanyUserDefinedField.Size = New System.Drawing.Size(67, 20)
        Me.nudCompanyUserDefinedField.TabIndex = 22
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(8, 20)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(227, 13)
        Me.Label8.TabIndex = 23
        Me.Label8.Text = "Company Dropdown Field (0 for no companies)"
        '
        'gbSQLServer
        '
        Me.gbSQLServer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbSQLServer.Controls.Add(Me.Label1)
        Me.gbSQLServer.Controls.Add(Me.lblUserName)
        Me.gbSQLServer.Controls.Add(Me.Label2)
        Me.gbSQLServer.Controls.Add(Me.txtUserName)
        Me.gbSQLServer.Controls.Add(Me.txtPassword)
        Me.gbSQLServer.Controls.Add(Me.txtSQLServerName)
        Me.gbSQLServer.Controls.Add(Me.Label3)
        Me.gbSQLServer.Controls.Add(Me.txtSQLServerInstance)
        Me.gbSQLServer.Controls.Add(Me.Label4)
        Me.gbSQLServer.Controls.Add(Me.txtDatabaseName)
        Me.gbSQLServer.Controls.Add(Me.Label5)
        Me.gbSQLServer.Controls.Add(Me.txtSQLServerPort)
        Me.gbSQLServer.Location = New System.Drawing.Point(4, 6)
        Me.gbSQLServer.Name = "gbSQLServer"
        Me.gbSQLServer.Size = New System.Drawing.Size(518, 273)
        Me.gbSQLServer.TabIndex = 24
        Me.gbSQLServer.TabStop = False
        Me.gbSQLServer.Text = "SQL Server Settings"
        '
        'gbOtherSettings
        '
        Me.gbOtherSettings.Controls.Add(Me.Label9)
        Me.gbOtherSettings.Controls.Add(Me.nudAccountID)
        Me.gbOtherSettings.Controls.Add(Me.Label8)
        Me.gbOtherSettings.Controls.Add(Me.nudCompanyUserDefinedField)
        Me.gbOtherSettings.Controls.Add(Me.btnTestConnect)
        Me.gbOtherSettings.Controls.Add(Me.chkPullSchedules)
        Me.gbOtherSettings.Controls.Add(Me.Label6)
        Me.gbOtherSettings.Controls.Add(Me.chkPullPicturesOnPartialSync)
        Me.gbOtherSettings.Controls.Add(Me.txtResult)
        Me.gbOtherSettings.Controls.Add(Me.btnResetLastEventId)
        Me.gbOtherSettings.Controls.Add(Me.btnSaveAndExit)
        Me.gbOtherSettings.Controls.Add(Me.chkSaveBadgeActivities)
        Me.gbOtherSettings.Controls.Add(Me.Label7)
        Me.gbOtherSettings.Controls.Add(Me.nudUsersPerQuery)
        Me.gbOtherSettings.Location = New System.Drawing.Point(4, 282)
        Me.gbOtherSettings.Name = "gbOtherSettings"
        Me.gbOtherSettings.Size = New System.Drawing.Size(518, 204)
        Me.gbOtherSettings.TabIndex = 13
        Me.gbOtherSettings.TabStop = False
        Me.gbOtherSettings.Text = "Other Settings"
        '
        'Label9
        '
        Me.Label9.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(377, 20)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(61, 13)
        Me.Label9.TabIndex = 25
        Me.Label9.Text = "Account ID"
        '
        'nudAccountID
        '
        Me.nudAccountID.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.nudAccountID.Location = New System.Drawing.Point(444, 18)
        Me.nudAccountID.Maximum = New Decimal(New Integer() {25, 0, 0, 0})
        Me.nudAccountID.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudAccountID.Name = "nudAccountID"
        Me.nudAccountID.Size = New System.Drawing.Size(67, 20)
        Me.nudAccountID.TabIndex = 24
        Me.nudAccountID.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'frmTeltavioDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(530, 493)
        Me.Controls.Add(Me.gbSQLServer)
        Me.Controls.Add(Me.gbOtherSettings)
        Me.Name = "frmTeltavioDataManager"
        Me.ShowIcon = False
        Me.Text = "Teltavio Director Data Manager"
        CType(Me.nudUsersPerQuery, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudCompanyUserDefinedField, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbSQLServer.ResumeLayout(False)
        Me.gbSQLServer.PerformLayout()
        Me.gbOtherSettings.ResumeLayout(False)
        Me.gbOtherSettings.PerformLayout()
        CType(Me.nudAccountID, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnTestConnect As Button
    Friend WithEvents lblUserName As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents txtUserName As TextBox
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents txtSQLServerName As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents txtSQLServerInstance As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents txtDatabaseName As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents txtSQLServerPort As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents txtResult As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents btnSaveAndExit As Button
    Friend WithEvents Label7 As Label
    Friend WithEvents nudUsersPerQuery As NumericUpDown
    Friend WithEvents chkSaveBadgeActivities As CheckBox
    Friend WithEvents btnResetLastEventId As Button
    Friend WithEvents chkPullPicturesOnPartialSync As CheckBox
    Friend WithEvents chkPullSchedules As CheckBox
    Friend WithEvents nudCompanyUserDefinedField As NumericUpDown
    Friend WithEvents Label8 As Label
    Friend WithEvents gbSQLServer As GroupBox
    Friend WithEvents gbOtherSettings As GroupBox
    Friend WithEvents Label9 As Label
    Friend WithEvents nudAccountID As NumericUpDown
End Class
