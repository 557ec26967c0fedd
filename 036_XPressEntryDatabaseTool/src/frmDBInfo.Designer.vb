<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmDBInfo
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDBInfo))
        Me.txtDbConnectionString = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnFinished = New System.Windows.Forms.Button()
        Me.grbSQLite = New System.Windows.Forms.GroupBox()
        Me.btnDefaultSQLiteDB = New System.Windows.Forms.Button()
        Me.btnCreateNewSQLite = New System.Windows.Forms.Button()
        Me.btnOpenSQLite = New System.Windows.Forms.Button()
        Me.txtSQLiteLocation = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.cboDBType = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnTestConnection = New System.Windows.Forms.Button()
        Me.btnCreateSQLServerDb = New System.Windows.Forms.Button()
        Me.grbSQLServer = New System.Windows.Forms.GroupBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.txtDatabaseName = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtServerPort = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtServerInstance = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.cboAuthentication = New System.Windows.Forms.ComboBox()
        Me.txtServerName = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.btnLoadServerDatabases = New System.Windows.Forms.Button()
        Me.lstDBNames = New System.Windows.Forms.ListBox()
        Me.pnlButtons = New System.Windows.Forms.Panel()
        Me.pnConnectionType = New System.Windows.Forms.Panel()
        Me.grbSQLite.SuspendLayout()
        Me.grbSQLServer.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.pnlButtons.SuspendLayout()
        Me.pnConnectionType.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtDbConnectionString
        '
        Me.txtDbConnectionString.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDbConnectionString.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.25!)
        Me.txtDbConnectionString.Location = New System.Drawing.Point(166, 41)
        Me.txtDbConnectionString.Margin = New System.Windows.Forms.Padding(2)
        Me.txtDbConnectionString.Multiline = True
        Me.txtDbConnectionString.Name = "txtDbConnectionString"
        Me.txtDbConnectionString.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtDbConnectionString.Size = New System.Drawing.Size(396, 68)
        Me.txtDbConnectionString.TabIndex = 9
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(2, 41)
        Me.Label2.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(160, 24)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "Connection String"
        '
        'btnFinished
        '
        Me.btnFinished.Location = New System.Drawing.Point(402, 2)
        Me.btnFinished.Margin = New System.Windows.Forms.Padding(2)
        Me.btnFinished.Name = "btnFinished"
        Me.btnFinished.Size = New System.Drawing.Size(155, 48)
        Me.btnFinished.TabIndex = 26
        Me.btnFinished.Text = "Finished"
        Me.btnFinished.UseVisualStyleBackColor = True
        '
        'grbSQLite
        '
        Me.grbSQLite.Controls.Add(Me.btnDefaultSQLiteDB)
        Me.grbSQLite.Controls.Add(Me.btnCreateNewSQLite)
        Me.grbSQLite.Controls.Add(Me.btnOpenSQLite)
        Me.grbSQLite.Controls.Add(Me.txtSQLiteLocation)
        Me.grbSQLite.Controls.Add(Me.Label5)
        Me.grbSQLite.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grbSQLite.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.25!)
        Me.grbSQLite.Location = New System.Drawing.Point(0, 114)
        Me.grbSQLite.Margin = New System.Windows.Forms.Padding(2)
        Me.grbSQLite.Name = "grbSQLite"
        Me.grbSQLite.Padding = New System.Windows.Forms.Padding(2)
        Me.grbSQLite.Size = New System.Drawing.Size(564, 319)
        Me.grbSQLite.TabIndex = 28
        Me.grbSQLite.TabStop = False
        Me.grbSQLite.Text = "SQLite"
        '
        'btnDefaultSQLiteDB
        '
        Me.btnDefaultSQLiteDB.Location = New System.Drawing.Point(155, 60)
        Me.btnDefaultSQLiteDB.Name = "btnDefaultSQLiteDB"
        Me.btnDefaultSQLiteDB.Size = New System.Drawing.Size(96, 42)
        Me.btnDefaultSQLiteDB.TabIndex = 7
        Me.btnDefaultSQLiteDB.Text = "Default"
        Me.btnDefaultSQLiteDB.UseVisualStyleBackColor = True
        '
        'btnCreateNewSQLite
        '
        Me.btnCreateNewSQLite.Location = New System.Drawing.Point(257, 60)
        Me.btnCreateNewSQLite.Name = "btnCreateNewSQLite"
        Me.btnCreateNewSQLite.Size = New System.Drawing.Size(207, 42)
        Me.btnCreateNewSQLite.TabIndex = 6
        Me.btnCreateNewSQLite.Text = "Create New DB File"
        Me.btnCreateNewSQLite.UseVisualStyleBackColor = True
        '
        'btnOpenSQLite
        '
        Me.btnOpenSQLite.Location = New System.Drawing.Point(470, 60)
        Me.btnOpenSQLite.Name = "btnOpenSQLite"
        Me.btnOpenSQLite.Size = New System.Drawing.Size(80, 42)
        Me.btnOpenSQLite.TabIndex = 4
        Me.btnOpenSQLite.Text = "Browse"
        Me.btnOpenSQLite.UseVisualStyleBackColor = True
        '
        'txtSQLiteLocation
        '
        Me.txtSQLiteLocation.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSQLiteLocation.Location = New System.Drawing.Point(136, 29)
        Me.txtSQLiteLocation.Margin = New System.Windows.Forms.Padding(2)
        Me.txtSQLiteLocation.Name = "txtSQLiteLocation"
        Me.txtSQLiteLocation.Size = New System.Drawing.Size(419, 26)
        Me.txtSQLiteLocation.TabIndex = 3
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(9, 33)
        Me.Label5.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(123, 20)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "Database File :"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'cboDBType
        '
        Me.cboDBType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboDBType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDBType.FormattingEnabled = True
        Me.cboDBType.Location = New System.Drawing.Point(166, 2)
        Me.cboDBType.Name = "cboDBType"
        Me.cboDBType.Size = New System.Drawing.Size(396, 32)
        Me.cboDBType.TabIndex = 29
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(2, 3)
        Me.Label4.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(136, 24)
        Me.Label4.TabIndex = 30
        Me.Label4.Text = "Database Type"
        '
        'btnTestConnection
        '
        Me.btnTestConnection.Location = New System.Drawing.Point(3, 1)
        Me.btnTestConnection.Name = "btnTestConnection"
        Me.btnTestConnection.Size = New System.Drawing.Size(232, 49)
        Me.btnTestConnection.TabIndex = 33
        Me.btnTestConnection.Text = "Test Connection"
        Me.btnTestConnection.UseVisualStyleBackColor = True
        '
        'btnCreateSQLServerDb
        '
        Me.btnCreateSQLServerDb.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnCreateSQLServerDb.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.btnCreateSQLServerDb.Location = New System.Drawing.Point(13, 279)
        Me.btnCreateSQLServerDb.Name = "btnCreateSQLServerDb"
        Me.btnCreateSQLServerDb.Size = New System.Drawing.Size(315, 34)
        Me.btnCreateSQLServerDb.TabIndex = 34
        Me.btnCreateSQLServerDb.Text = "Create Database"
        Me.btnCreateSQLServerDb.UseVisualStyleBackColor = True
        Me.btnCreateSQLServerDb.Visible = False
        '
        'grbSQLServer
        '
        Me.grbSQLServer.Controls.Add(Me.GroupBox1)
        Me.grbSQLServer.Controls.Add(Me.lstDBNames)
        Me.grbSQLServer.Controls.Add(Me.btnCreateSQLServerDb)
        Me.grbSQLServer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grbSQLServer.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.25!)
        Me.grbSQLServer.Location = New System.Drawing.Point(0, 114)
        Me.grbSQLServer.Margin = New System.Windows.Forms.Padding(2)
        Me.grbSQLServer.Name = "grbSQLServer"
        Me.grbSQLServer.Padding = New System.Windows.Forms.Padding(2)
        Me.grbSQLServer.Size = New System.Drawing.Size(564, 319)
        Me.grbSQLServer.TabIndex = 28
        Me.grbSQLServer.TabStop = False
        Me.grbSQLServer.Text = "SQL Server"
        Me.grbSQLServer.Visible = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtDatabaseName)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.txtServerPort)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.txtServerInstance)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.txtUsername)
        Me.GroupBox1.Controls.Add(Me.txtPassword)
        Me.GroupBox1.Controls.Add(Me.Label9)
        Me.GroupBox1.Controls.Add(Me.cboAuthentication)
        Me.GroupBox1.Controls.Add(Me.txtServerName)
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Controls.Add(Me.btnLoadServerDatabases)
        Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.GroupBox1.Location = New System.Drawing.Point(13, 24)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(542, 138)
        Me.GroupBox1.TabIndex = 38
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Server Information"
        '
        'txtDatabaseName
        '
        Me.txtDatabaseName.Location = New System.Drawing.Point(6, 112)
        Me.txtDatabaseName.Name = "txtDatabaseName"
        Me.txtDatabaseName.Size = New System.Drawing.Size(199, 20)
        Me.txtDatabaseName.TabIndex = 50
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label8.Location = New System.Drawing.Point(3, 96)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(84, 13)
        Me.Label8.TabIndex = 51
        Me.Label8.Text = "Database Name"
        '
        'txtServerPort
        '
        Me.txtServerPort.Location = New System.Drawing.Point(124, 29)
        Me.txtServerPort.Name = "txtServerPort"
        Me.txtServerPort.Size = New System.Drawing.Size(81, 20)
        Me.txtServerPort.TabIndex = 39
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label7.Location = New System.Drawing.Point(121, 13)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(60, 13)
        Me.Label7.TabIndex = 49
        Me.Label7.Text = "Server Port"
        '
        'txtServerInstance
        '
        Me.txtServerInstance.Location = New System.Drawing.Point(6, 68)
        Me.txtServerInstance.Name = "txtServerInstance"
        Me.txtServerInstance.Size = New System.Drawing.Size(103, 20)
        Me.txtServerInstance.TabIndex = 38
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label6.Location = New System.Drawing.Point(3, 52)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(106, 13)
        Me.Label6.TabIndex = 48
        Me.Label6.Text = "SQL Server Instance"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label1.Location = New System.Drawing.Point(386, 55)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(53, 13)
        Me.Label1.TabIndex = 47
        Me.Label1.Text = "Password"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label3.Location = New System.Drawing.Point(386, 14)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(55, 13)
        Me.Label3.TabIndex = 46
        Me.Label3.Text = "Username"
        '
        'txtUsername
        '
        Me.txtUsername.Enabled = False
        Me.txtUsername.Location = New System.Drawing.Point(388, 30)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(143, 20)
        Me.txtUsername.TabIndex = 43
        '
        'txtPassword
        '
        Me.txtPassword.Enabled = False
        Me.txtPassword.Location = New System.Drawing.Point(388, 71)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(143, 20)
        Me.txtPassword.TabIndex = 45
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label9.Location = New System.Drawing.Point(208, 12)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(112, 13)
        Me.Label9.TabIndex = 44
        Me.Label9.Text = "Authentication Mode *"
        '
        'cboAuthentication
        '
        Me.cboAuthentication.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAuthentication.FormattingEnabled = True
        Me.cboAuthentication.Items.AddRange(New Object() {"Windows Authentication", "SQL Server Authentication"})
        Me.cboAuthentication.Location = New System.Drawing.Point(211, 28)
        Me.cboAuthentication.Name = "cboAuthentication"
        Me.cboAuthentication.Size = New System.Drawing.Size(171, 21)
        Me.cboAuthentication.TabIndex = 42
        '
        'txtServerName
        '
        Me.txtServerName.Location = New System.Drawing.Point(6, 29)
        Me.txtServerName.Name = "txtServerName"
        Me.txtServerName.Size = New System.Drawing.Size(103, 20)
        Me.txtServerName.TabIndex = 37
        Me.txtServerName.Text = "(local)"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label10.Location = New System.Drawing.Point(3, 13)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(76, 13)
        Me.Label10.TabIndex = 41
        Me.Label10.Text = "Server Name *"
        '
        'btnLoadServerDatabases
        '
        Me.btnLoadServerDatabases.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnLoadServerDatabases.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!)
        Me.btnLoadServerDatabases.Location = New System.Drawing.Point(124, 62)
        Me.btnLoadServerDatabases.Name = "btnLoadServerDatabases"
        Me.btnLoadServerDatabases.Size = New System.Drawing.Size(246, 32)
        Me.btnLoadServerDatabases.TabIndex = 36
        Me.btnLoadServerDatabases.Text = "Load Database List"
        Me.btnLoadServerDatabases.UseVisualStyleBackColor = True
        '
        'lstDBNames
        '
        Me.lstDBNames.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstDBNames.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.25!)
        Me.lstDBNames.FormattingEnabled = True
        Me.lstDBNames.ItemHeight = 17
        Me.lstDBNames.Location = New System.Drawing.Point(13, 168)
        Me.lstDBNames.Name = "lstDBNames"
        Me.lstDBNames.Size = New System.Drawing.Size(537, 106)
        Me.lstDBNames.TabIndex = 35
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.btnTestConnection)
        Me.pnlButtons.Controls.Add(Me.btnFinished)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!)
        Me.pnlButtons.Location = New System.Drawing.Point(0, 433)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Size = New System.Drawing.Size(564, 53)
        Me.pnlButtons.TabIndex = 34
        '
        'pnConnectionType
        '
        Me.pnConnectionType.Controls.Add(Me.Label2)
        Me.pnConnectionType.Controls.Add(Me.txtDbConnectionString)
        Me.pnConnectionType.Controls.Add(Me.cboDBType)
        Me.pnConnectionType.Controls.Add(Me.Label4)
        Me.pnConnectionType.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnConnectionType.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!)
        Me.pnConnectionType.Location = New System.Drawing.Point(0, 0)
        Me.pnConnectionType.Name = "pnConnectionType"
        Me.pnConnectionType.Size = New System.Drawing.Size(564, 114)
        Me.pnConnectionType.TabIndex = 35
        '
        'frmDBInfo
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(564, 486)
        Me.Controls.Add(Me.grbSQLServer)
        Me.Controls.Add(Me.grbSQLite)
        Me.Controls.Add(Me.pnConnectionType)
        Me.Controls.Add(Me.pnlButtons)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "frmDBInfo"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = "Please Set Up Database Connection"
        Me.grbSQLite.ResumeLayout(False)
        Me.grbSQLite.PerformLayout()
        Me.grbSQLServer.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.pnlButtons.ResumeLayout(False)
        Me.pnConnectionType.ResumeLayout(False)
        Me.pnConnectionType.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnFinished As Button
    Friend WithEvents txtDbConnectionString As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents grbSQLite As GroupBox
    Friend WithEvents txtSQLiteLocation As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents btnOpenSQLite As Button
    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents cboDBType As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As Label
    Friend WithEvents btnTestConnection As Button
    Friend WithEvents btnCreateNewSQLite As System.Windows.Forms.Button
    Friend WithEvents btnDefaultSQLiteDB As System.Windows.Forms.Button
    Friend WithEvents btnCreateSQLServerDb As System.Windows.Forms.Button
    Friend WithEvents grbSQLServer As GroupBox
    Friend WithEvents pnlButtons As Panel
    Friend WithEvents pnConnectionType As Panel
    Friend WithEvents btnLoadServerDatabases As Button
    Friend WithEvents lstDBNames As ListBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents txtServerPort As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents txtServerInstance As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents txtUsername As TextBox
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents cboAuthentication As ComboBox
    Friend WithEvents txtServerName As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents txtDatabaseName As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As Label
End Class
