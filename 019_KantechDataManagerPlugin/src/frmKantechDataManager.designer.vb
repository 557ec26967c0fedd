<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmKantechDataManager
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
        Me.txtResult = New System.Windows.Forms.TextBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.btnConnect = New System.Windows.Forms.Button()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.txtServer = New System.Windows.Forms.TextBox()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.lblUserPerCycle = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.nudDownloadUsersCycle = New System.Windows.Forms.NumericUpDown()
        Me.nudPicturesPerThread = New System.Windows.Forms.NumericUpDown()
        Me.nudIncrementPictures = New System.Windows.Forms.NumericUpDown()
        Me.lblIncrementPicture = New System.Windows.Forms.Label()
        Me.nuUpdatePicturesPer = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkUseHttps = New System.Windows.Forms.CheckBox()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.DatabaseUtilitiesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeleteAllCardsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AddManyCardsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.chkEncryptLogin = New System.Windows.Forms.CheckBox()
        Me.txtConnectedProgramNumber = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnClear = New System.Windows.Forms.Button()
        Me.txtSites = New System.Windows.Forms.TextBox()
        Me.clbSites = New System.Windows.Forms.CheckedListBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.btnCheckAll = New System.Windows.Forms.Button()
        Me.btnUncheckAll = New System.Windows.Forms.Button()
        Me.nudTimeBetweenWatcherCheck = New System.Windows.Forms.NumericUpDown()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnTestReport = New System.Windows.Forms.Button()
        Me.nudDownloadBadgesCycle = New System.Windows.Forms.NumericUpDown()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.chkMusterTablesOnly = New System.Windows.Forms.CheckBox()
        Me.txtODBCConnectionString = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtDatetime = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.tcMain = New System.Windows.Forms.TabControl()
        Me.tabConnection = New System.Windows.Forms.TabPage()
        Me.chkEnableVerboseLogging = New System.Windows.Forms.CheckBox()
        Me.chkLogIncomingEvents = New System.Windows.Forms.CheckBox()
        Me.txtEventIDsToProcess = New System.Windows.Forms.TextBox()
        Me.tcInvisible = New System.Windows.Forms.TabControl()
        Me.chkUsersBadgesAndPicturesOnly = New System.Windows.Forms.CheckBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.btnSaveAndCloseGeneral = New System.Windows.Forms.Button()
        Me.tabCustomFields = New System.Windows.Forms.TabPage()
        Me.CtlCustomFields2 = New DataManagerBase.ctlCustomFields()
        Me.tabActivities = New System.Windows.Forms.TabPage()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtODBCResult = New System.Windows.Forms.TextBox()
        Me.btnSaveAndCloseActivities = New System.Windows.Forms.Button()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtActivityQueryStatement = New System.Windows.Forms.TextBox()
        Me.btnTestConnStr = New System.Windows.Forms.Button()
        Me.dgvTest = New System.Windows.Forms.DataGridView()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.btnSaveAndCloseUDFs = New System.Windows.Forms.Button()
        CType(Me.nudDownloadUsersCycle, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudPicturesPerThread, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudIncrementPictures, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nuUpdatePicturesPer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MenuStrip1.SuspendLayout()
        CType(Me.nudTimeBetweenWatcherCheck, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudDownloadBadgesCycle, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tcMain.SuspendLayout()
        Me.tabConnection.SuspendLayout()
        Me.tabCustomFields.SuspendLayout()
        Me.tabActivities.SuspendLayout()
        CType(Me.dgvTest, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtResult
        '
        Me.txtResult.Location = New System.Drawing.Point(3, 291)
        Me.txtResult.Multiline = True
        Me.txtResult.Name = "txtResult"
        Me.txtResult.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtResult.Size = New System.Drawing.Size(636, 63)
        Me.txtResult.TabIndex = 5
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(71, 32)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(152, 20)
        Me.txtPassword.TabIndex = 9
        Me.txtPassword.Text = "webuser"
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'btnConnect
        '
        Me.btnConnect.Location = New System.Drawing.Point(441, 236)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(188, 52)
        Me.btnConnect.TabIndex = 7
        Me.btnConnect.Text = "Connect"
        Me.btnConnect.UseVisualStyleBackColor = True
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(71, 6)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(152, 20)
        Me.txtUserName.TabIndex = 8
        Me.txtUserName.Text = "webuser"
        '
        'txtServer
        '
        Me.txtServer.Location = New System.Drawing.Point(71, 58)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(152, 20)
        Me.txtServer.TabIndex = 10
        Me.txtServer.Text = "localhost:8801"
        '
        'lblUser
        '
        Me.lblUser.AutoSize = True
        Me.lblUser.Location = New System.Drawing.Point(6, 7)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(35, 13)
        Me.lblUser.TabIndex = 11
        Me.lblUser.Text = "User: "
        Me.lblUser.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(6, 34)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(59, 13)
        Me.lblPassword.TabIndex = 12
        Me.lblPassword.Text = "Password: "
        Me.lblPassword.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblServer
        '
        Me.lblServer.AutoSize = True
        Me.lblServer.Location = New System.Drawing.Point(8, 62)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(44, 13)
        Me.lblServer.TabIndex = 13
        Me.lblServer.Text = "Server: "
        Me.lblServer.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblUserPerCycle
        '
        Me.lblUserPerCycle.AutoSize = True
        Me.lblUserPerCycle.Location = New System.Drawing.Point(445, 9)
        Me.lblUserPerCycle.Name = "lblUserPerCycle"
        Me.lblUserPerCycle.Size = New System.Drawing.Size(85, 13)
        Me.lblUserPerCycle.TabIndex = 17
        Me.lblUserPerCycle.Text = "Users Per Cycle:"
        Me.lblUserPerCycle.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(426, 79)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(104, 13)
        Me.Label2.TabIndex = 18
        Me.Label2.Text = "Pictures Per Thread:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'nudDownloadUsersCycle
        '
        Me.nudDownloadUsersCycle.Location = New System.Drawing.Point(530, 7)
        Me.nudDownloadUsersCycle.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.nudDownloadUsersCycle.Name = "nudDownloadUsersCycle"
        Me.nudDownloadUsersCycle.Size = New System.Drawing.Size(101, 20)
        Me.nudDownloadUsersCycle.TabIndex = 19
        Me.nudDownloadUsersCycle.Value = New Decimal(New Integer() {1000, 0, 0, 0})
        '
        'nudPicturesPerThread
        '
        Me.nudPicturesPerThread.Location = New System.Drawing.Point(530, 77)
        Me.nudPicturesPerThread.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.nudPicturesPerThread.Name = "nudPicturesPerThread"
        Me.nudPicturesPerThread.Size = New System.Drawing.Size(101, 20)
        Me.nudPicturesPerThread.TabIndex = 20
        Me.nudPicturesPerThread.Value = New Decimal(New Integer() {500, 0, 0, 0})
        '
        'nudIncrementPictures
        '
        Me.nudIncrementPictures.Location = New System.Drawing.Point(530, 112)
        Me.nudIncrementPictures.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.nudIncrementPictures.Name = "nudIncrementPictures"
        Me.nudIncrementPictures.Size = New System.Drawing.Size(101, 20)
        Me.nudIncrementPictures.TabIndex = 22
        Me.nudIncrementPictures.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'lblIncrementPicture
        '
        Me.lblIncrementPicture.AutoSize = True
        Me.lblIncrementPicture.Location = New System.Drawing.Point(428, 114)
        Me.lblIncrementPicture.Name = "lblIncrementPicture"
        Me.lblIncrementPicture.Size = New System.Drawing.Size(102, 13)
        Me.lblIncrementPicture.TabIndex = 21
        Me.lblIncrementPicture.Text = "Report Pictures Per:"
        Me.lblIncrementPicture.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'nuUpdatePicturesPer
        '
        Me.nuUpdatePicturesPer.Location = New System.Drawing.Point(530, 147)
        Me.nuUpdatePicturesPer.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.nuUpdatePicturesPer.Name = "nuUpdatePicturesPer"
        Me.nuUpdatePicturesPer.Size = New System.Drawing.Size(101, 20)
        Me.nuUpdatePicturesPer.TabIndex = 24
        Me.nuUpdatePicturesPer.Value = New Decimal(New Integer() {1000, 0, 0, 0})
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(425, 149)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(105, 13)
        Me.Label1.TabIndex = 23
        Me.Label1.Text = "Update Pictures Per:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'chkUseHttps
        '
        Me.chkUseHttps.AutoSize = True
        Me.chkUseHttps.Location = New System.Drawing.Point(11, 84)
        Me.chkUseHttps.Name = "chkUseHttps"
        Me.chkUseHttps.Size = New System.Drawing.Size(84, 17)
        Me.chkUseHttps.TabIndex = 25
        Me.chkUseHttps.Text = "Use HTTPS"
        Me.chkUseHttps.UseVisualStyleBackColor = True
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DatabaseUtilitiesToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(667, 24)
        Me.MenuStrip1.TabIndex = 26
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'DatabaseUtilitiesToolStripMenuItem
        '
        Me.DatabaseUtilitiesToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DeleteAllCardsToolStripMenuItem, Me.AddManyCardsToolStripMenuItem})
        Me.DatabaseUtilitiesToolStripMenuItem.Name = "DatabaseUtilitiesToolStripMenuItem"
        Me.DatabaseUtilitiesToolStripMenuItem.Size = New System.Drawing.Size(109, 20)
        Me.DatabaseUtilitiesToolStripMenuItem.Text = "Database Utilities"
        '
        'DeleteAllCardsToolStripMenuItem
        '
        Me.DeleteAllCardsToolStripMenuItem.Name = "DeleteAllCardsToolStripMenuItem"
        Me.DeleteAllCardsToolStripMenuItem.Size = New System.Drawing.Size(162, 22)
        Me.DeleteAllCardsToolStripMenuItem.Text = "Delete All Cards"
        '
        'AddManyCardsToolStripMenuItem
        '
        Me.AddManyCardsToolStripMenuItem.Name = "AddManyCardsToolStripMenuItem"
        Me.AddManyCardsToolStripMenuItem.Size = New System.Drawing.Size(162, 22)
        Me.AddManyCardsToolStripMenuItem.Text = "Add Many Cards"
        '
        'chkEncryptLogin
        '
        Me.chkEncryptLogin.AutoSize = True
        Me.chkEncryptLogin.Location = New System.Drawing.Point(11, 108)
        Me.chkEncryptLogin.Name = "chkEncryptLogin"
        Me.chkEncryptLogin.Size = New System.Drawing.Size(274, 17)
        Me.chkEncryptLogin.TabIndex = 27
        Me.chkEncryptLogin.Text = "Encrypt Login (required in Kantech V7.3 and greater)"
        Me.chkEncryptLogin.UseVisualStyleBackColor = True
        '
        'txtConnectedProgramNumber
        '
        Me.txtConnectedProgramNumber.Location = New System.Drawing.Point(158, 210)
        Me.txtConnectedProgramNumber.Name = "txtConnectedProgramNumber"
        Me.txtConnectedProgramNumber.Size = New System.Drawing.Size(474, 20)
        Me.txtConnectedProgramNumber.TabIndex = 28
        Me.txtConnectedProgramNumber.Text = "00000000-0000-0000-0000-000000000000"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(8, 213)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(144, 13)
        Me.Label3.TabIndex = 29
        Me.Label3.Text = "Connected Program Number:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnClear
        '
        Me.btnClear.Location = New System.Drawing.Point(279, 236)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(156, 52)
        Me.btnClear.TabIndex = 30
        Me.btnClear.Text = "Clear"
        Me.btnClear.UseVisualStyleBackColor = True
        '
        'txtSites
        '
        Me.txtSites.Location = New System.Drawing.Point(259, 361)
        Me.txtSites.Name = "txtSites"
        Me.txtSites.ReadOnly = True
        Me.txtSites.Size = New System.Drawing.Size(235, 20)
        Me.txtSites.TabIndex = 74
        '
        'clbSites
        '
        Me.clbSites.CheckOnClick = True
        Me.clbSites.FormattingEnabled = True
        Me.clbSites.Location = New System.Drawing.Point(4, 385)
        Me.clbSites.Name = "clbSites"
        Me.clbSites.Size = New System.Drawing.Size(635, 49)
        Me.clbSites.TabIndex = 73
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(6, 362)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(30, 13)
        Me.Label6.TabIndex = 71
        Me.Label6.Text = "Sites"
        '
        'btnCheckAll
        '
        Me.btnCheckAll.Location = New System.Drawing.Point(57, 360)
        Me.btnCheckAll.Name = "btnCheckAll"
        Me.btnCheckAll.Size = New System.Drawing.Size(96, 21)
        Me.btnCheckAll.TabIndex = 75
        Me.btnCheckAll.Text = "Check All"
        Me.btnCheckAll.UseVisualStyleBackColor = True
        '
        'btnUncheckAll
        '
        Me.btnUncheckAll.Location = New System.Drawing.Point(157, 360)
        Me.btnUncheckAll.Name = "btnUncheckAll"
        Me.btnUncheckAll.Size = New System.Drawing.Size(96, 21)
        Me.btnUncheckAll.TabIndex = 76
        Me.btnUncheckAll.Text = "Uncheck All"
        Me.btnUncheckAll.UseVisualStyleBackColor = True
        '
        'nudTimeBetweenWatcherCheck
        '
        Me.nudTimeBetweenWatcherCheck.Location = New System.Drawing.Point(530, 182)
        Me.nudTimeBetweenWatcherCheck.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.nudTimeBetweenWatcherCheck.Name = "nudTimeBetweenWatcherCheck"
        Me.nudTimeBetweenWatcherCheck.Size = New System.Drawing.Size(101, 20)
        Me.nudTimeBetweenWatcherCheck.TabIndex = 78
        Me.nudTimeBetweenWatcherCheck.Value = New Decimal(New Integer() {3000, 0, 0, 0})
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(352, 184)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(178, 13)
        Me.Label4.TabIndex = 77
        Me.Label4.Text = "Time Between Watcher Check (ms):"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnTestReport
        '
        Me.btnTestReport.Location = New System.Drawing.Point(352, 440)
        Me.btnTestReport.Name = "btnTestReport"
        Me.btnTestReport.Size = New System.Drawing.Size(122, 36)
        Me.btnTestReport.TabIndex = 79
        Me.btnTestReport.Text = "Test Report"
        Me.btnTestReport.UseVisualStyleBackColor = True
        Me.btnTestReport.Visible = False
        '
        'nudDownloadBadgesCycle
        '
        Me.nudDownloadBadgesCycle.Location = New System.Drawing.Point(530, 42)
        Me.nudDownloadBadgesCycle.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.nudDownloadBadgesCycle.Name = "nudDownloadBadgesCycle"
        Me.nudDownloadBadgesCycle.Size = New System.Drawing.Size(101, 20)
        Me.nudDownloadBadgesCycle.TabIndex = 81
        Me.nudDownloadBadgesCycle.Value = New Decimal(New Integer() {1000, 0, 0, 0})
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(436, 44)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(94, 13)
        Me.Label5.TabIndex = 80
        Me.Label5.Text = "Badges Per Cycle:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'chkMusterTablesOnly
        '
        Me.chkMusterTablesOnly.AutoSize = True
        Me.chkMusterTablesOnly.Location = New System.Drawing.Point(11, 132)
        Me.chkMusterTablesOnly.Name = "chkMusterTablesOnly"
        Me.chkMusterTablesOnly.Size = New System.Drawing.Size(137, 17)
        Me.chkMusterTablesOnly.TabIndex = 82
        Me.chkMusterTablesOnly.Text = "Pull Muster Tables Only"
        Me.chkMusterTablesOnly.UseVisualStyleBackColor = True
        '
        'txtODBCConnectionString
        '
        Me.txtODBCConnectionString.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtODBCConnectionString.Location = New System.Drawing.Point(6, 28)
        Me.txtODBCConnectionString.Multiline = True
        Me.txtODBCConnectionString.Name = "txtODBCConnectionString"
        Me.txtODBCConnectionString.Size = New System.Drawing.Size(692, 60)
        Me.txtODBCConnectionString.TabIndex = 85
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(6, 12)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(124, 13)
        Me.Label7.TabIndex = 86
        Me.Label7.Text = "ODBC Connection String"
        '
        'txtDatetime
        '
        Me.txtDatetime.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDatetime.Location = New System.Drawing.Point(441, 5)
        Me.txtDatetime.Name = "txtDatetime"
        Me.txtDatetime.Size = New System.Drawing.Size(257, 20)
        Me.txtDatetime.TabIndex = 87
        Me.txtDatetime.Text = "2019-09-20 00:00:00"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(335, 8)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(103, 13)
        Me.Label8.TabIndex = 88
        Me.Label8.Text = "Date for Test Query:"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tcMain
        '
        Me.tcMain.Controls.Add(Me.tabConnection)
        Me.tcMain.Controls.Add(Me.tabCustomFields)
        Me.tcMain.Controls.Add(Me.tabActivities)
        Me.tcMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tcMain.Location = New System.Drawing.Point(0, 24)
        Me.tcMain.Name = "tcMain"
        Me.tcMain.SelectedIndex = 0
        Me.tcMain.Size = New System.Drawing.Size(667, 552)
        Me.tcMain.TabIndex = 90
        '
        'tabConnection
        '
        Me.tabConnection.Controls.Add(Me.chkEnableVerboseLogging)
        Me.tabConnection.Controls.Add(Me.chkLogIncomingEvents)
        Me.tabConnection.Controls.Add(Me.txtEventIDsToProcess)
        Me.tabConnection.Controls.Add(Me.tcInvisible)
        Me.tabConnection.Controls.Add(Me.chkUsersBadgesAndPicturesOnly)
        Me.tabConnection.Controls.Add(Me.Label12)
        Me.tabConnection.Controls.Add(Me.btnSaveAndCloseGeneral)
        Me.tabConnection.Controls.Add(Me.lblUser)
        Me.tabConnection.Controls.Add(Me.txtResult)
        Me.tabConnection.Controls.Add(Me.lblServer)
        Me.tabConnection.Controls.Add(Me.lblPassword)
        Me.tabConnection.Controls.Add(Me.txtServer)
        Me.tabConnection.Controls.Add(Me.txtUserName)
        Me.tabConnection.Controls.Add(Me.chkMusterTablesOnly)
        Me.tabConnection.Controls.Add(Me.btnConnect)
        Me.tabConnection.Controls.Add(Me.nudDownloadBadgesCycle)
        Me.tabConnection.Controls.Add(Me.txtPassword)
        Me.tabConnection.Controls.Add(Me.Label5)
        Me.tabConnection.Controls.Add(Me.Label2)
        Me.tabConnection.Controls.Add(Me.btnTestReport)
        Me.tabConnection.Controls.Add(Me.lblUserPerCycle)
        Me.tabConnection.Controls.Add(Me.nudTimeBetweenWatcherCheck)
        Me.tabConnection.Controls.Add(Me.nudDownloadUsersCycle)
        Me.tabConnection.Controls.Add(Me.Label4)
        Me.tabConnection.Controls.Add(Me.nudPicturesPerThread)
        Me.tabConnection.Controls.Add(Me.btnUncheckAll)
        Me.tabConnection.Controls.Add(Me.lblIncrementPicture)
        Me.tabConnection.Controls.Add(Me.btnCheckAll)
        Me.tabConnection.Controls.Add(Me.nudIncrementPictures)
        Me.tabConnection.Controls.Add(Me.txtSites)
        Me.tabConnection.Controls.Add(Me.Label1)
        Me.tabConnection.Controls.Add(Me.clbSites)
        Me.tabConnection.Controls.Add(Me.nuUpdatePicturesPer)
        Me.tabConnection.Controls.Add(Me.chkUseHttps)
        Me.tabConnection.Controls.Add(Me.Label6)
        Me.tabConnection.Controls.Add(Me.chkEncryptLogin)
        Me.tabConnection.Controls.Add(Me.btnClear)
        Me.tabConnection.Controls.Add(Me.Label3)
        Me.tabConnection.Controls.Add(Me.txtConnectedProgramNumber)
        Me.tabConnection.Location = New System.Drawing.Point(4, 22)
        Me.tabConnection.Name = "tabConnection"
        Me.tabConnection.Padding = New System.Windows.Forms.Padding(3)
        Me.tabConnection.Size = New System.Drawing.Size(659, 526)
        Me.tabConnection.TabIndex = 0
        Me.tabConnection.Text = "General"
        Me.tabConnection.UseVisualStyleBackColor = True
        '
        'chkEnableVerboseLogging
        '
        Me.chkEnableVerboseLogging.AutoSize = True
        Me.chkEnableVerboseLogging.Location = New System.Drawing.Point(9, 268)
        Me.chkEnableVerboseLogging.Name = "chkEnableVerboseLogging"
        Me.chkEnableVerboseLogging.Size = New System.Drawing.Size(142, 17)
        Me.chkEnableVerboseLogging.TabIndex = 98
        Me.chkEnableVerboseLogging.Text = "Enable Verbose Logging"
        Me.chkEnableVerboseLogging.UseVisualStyleBackColor = True
        '
        'chkLogIncomingEvents
        '
        Me.chkLogIncomingEvents.AutoSize = True
        Me.chkLogIncomingEvents.Location = New System.Drawing.Point(9, 245)
        Me.chkLogIncomingEvents.Name = "chkLogIncomingEvents"
        Me.chkLogIncomingEvents.Size = New System.Drawing.Size(148, 17)
        Me.chkLogIncomingEvents.TabIndex = 97
        Me.chkLogIncomingEvents.Text = "Log Incomming Event IDs"
        Me.chkLogIncomingEvents.UseVisualStyleBackColor = True
        '
        'txtEventIDsToProcess
        '
        Me.txtEventIDsToProcess.Location = New System.Drawing.Point(121, 181)
        Me.txtEventIDsToProcess.Name = "txtEventIDsToProcess"
        Me.txtEventIDsToProcess.Size = New System.Drawing.Size(171, 20)
        Me.txtEventIDsToProcess.TabIndex = 96
        Me.txtEventIDsToProcess.Text = "201"
        '
        'tcInvisible
        '
        Me.tcInvisible.Location = New System.Drawing.Point(260, 6)
        Me.tcInvisible.Name = "tcInvisible"
        Me.tcInvisible.SelectedIndex = 0
        Me.tcInvisible.Size = New System.Drawing.Size(90, 56)
        Me.tcInvisible.TabIndex = 95
        Me.tcInvisible.Visible = False
        '
        'chkUsersBadgesAndPicturesOnly
        '
        Me.chkUsersBadgesAndPicturesOnly.AutoSize = True
        Me.chkUsersBadgesAndPicturesOnly.Location = New System.Drawing.Point(11, 155)
        Me.chkUsersBadgesAndPicturesOnly.Name = "chkUsersBadgesAndPicturesOnly"
        Me.chkUsersBadgesAndPicturesOnly.Size = New System.Drawing.Size(184, 17)
        Me.chkUsersBadgesAndPicturesOnly.TabIndex = 93
        Me.chkUsersBadgesAndPicturesOnly.Text = "Users, Badges, and Pictures Only"
        Me.chkUsersBadgesAndPicturesOnly.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(8, 184)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(107, 13)
        Me.Label12.TabIndex = 91
        Me.Label12.Text = "Event IDs to Process"
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnSaveAndCloseGeneral
        '
        Me.btnSaveAndCloseGeneral.Location = New System.Drawing.Point(480, 440)
        Me.btnSaveAndCloseGeneral.Name = "btnSaveAndCloseGeneral"
        Me.btnSaveAndCloseGeneral.Size = New System.Drawing.Size(150, 36)
        Me.btnSaveAndCloseGeneral.TabIndex = 90
        Me.btnSaveAndCloseGeneral.Text = "Save and Close"
        Me.btnSaveAndCloseGeneral.UseVisualStyleBackColor = True
        '
        'tabCustomFields
        '
        Me.tabCustomFields.Controls.Add(Me.btnSaveAndCloseUDFs)
        Me.tabCustomFields.Controls.Add(Me.CtlCustomFields2)
        Me.tabCustomFields.Location = New System.Drawing.Point(4, 22)
        Me.tabCustomFields.Name = "tabCustomFields"
        Me.tabCustomFields.Padding = New System.Windows.Forms.Padding(3)
        Me.tabCustomFields.Size = New System.Drawing.Size(659, 526)
        Me.tabCustomFields.TabIndex = 2
        Me.tabCustomFields.Text = "Custom Fields"
        Me.tabCustomFields.UseVisualStyleBackColor = True
        '
        'CtlCustomFields2
        '
        Me.CtlCustomFields2.Location = New System.Drawing.Point(3, 3)
        Me.CtlCustomFields2.Name = "CtlCustomFields2"
        Me.CtlCustomFields2.Size = New System.Drawing.Size(653, 459)
        Me.CtlCustomFields2.TabIndex = 0
        '
        'tabActivities
        '
        Me.tabActivities.Controls.Add(Me.Label11)
        Me.tabActivities.Controls.Add(Me.txtODBCResult)
        Me.tabActivities.Controls.Add(Me.btnSaveAndCloseActivities)
        Me.tabActivities.Controls.Add(Me.Label10)
        Me.tabActivities.Controls.Add(Me.txtActivityQueryStatement)
        Me.tabActivities.Controls.Add(Me.btnTestConnStr)
        Me.tabActivities.Controls.Add(Me.dgvTest)
        Me.tabActivities.Controls.Add(Me.Label9)
        Me.tabActivities.Controls.Add(Me.Label7)
        Me.tabActivities.Controls.Add(Me.txtDatetime)
        Me.tabActivities.Controls.Add(Me.txtODBCConnectionString)
        Me.tabActivities.Controls.Add(Me.Label8)
        Me.tabActivities.Location = New System.Drawing.Point(4, 22)
        Me.tabActivities.Name = "tabActivities"
        Me.tabActivities.Padding = New System.Windows.Forms.Padding(3)
        Me.tabActivities.Size = New System.Drawing.Size(723, 559)
        Me.tabActivities.TabIndex = 1
        Me.tabActivities.Text = "Activities"
        Me.tabActivities.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(6, 321)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(37, 13)
        Me.Label11.TabIndex = 96
        Me.Label11.Text = "Result"
        '
        'txtODBCResult
        '
        Me.txtODBCResult.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtODBCResult.Location = New System.Drawing.Point(6, 337)
        Me.txtODBCResult.Multiline = True
        Me.txtODBCResult.Name = "txtODBCResult"
        Me.txtODBCResult.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtODBCResult.Size = New System.Drawing.Size(692, 155)
        Me.txtODBCResult.TabIndex = 95
        '
        'btnSaveAndCloseActivities
        '
        Me.btnSaveAndCloseActivities.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSaveAndCloseActivities.Location = New System.Drawing.Point(503, 498)
        Me.btnSaveAndCloseActivities.Name = "btnSaveAndCloseActivities"
        Me.btnSaveAndCloseActivities.Size = New System.Drawing.Size(195, 37)
        Me.btnSaveAndCloseActivities.TabIndex = 94
        Me.btnSaveAndCloseActivities.Text = "Save and Close"
        Me.btnSaveAndCloseActivities.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(6, 91)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(123, 13)
        Me.Label10.TabIndex = 93
        Me.Label10.Text = "Activity Query Statement"
        '
        'txtActivityQueryStatement
        '
        Me.txtActivityQueryStatement.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtActivityQueryStatement.Location = New System.Drawing.Point(6, 107)
        Me.txtActivityQueryStatement.Multiline = True
        Me.txtActivityQueryStatement.Name = "txtActivityQueryStatement"
        Me.txtActivityQueryStatement.Size = New System.Drawing.Size(692, 50)
        Me.txtActivityQueryStatement.TabIndex = 92
        Me.txtActivityQueryStatement.Text = "SELECT TOP 1000 * FROM [vwArchive] WHERE (([Data1Object]=5 AND [Data2Object]=12)" &
    " OR ([Data1Object]=12 AND [Data2Object]=5)) AND [DateTime] > '{0}' AND [FkObject" &
    "Message]=203 ORDER BY [DateTime] ASC"
        '
        'btnTestConnStr
        '
        Me.btnTestConnStr.Location = New System.Drawing.Point(441, 163)
        Me.btnTestConnStr.Name = "btnTestConnStr"
        Me.btnTestConnStr.Size = New System.Drawing.Size(195, 32)
        Me.btnTestConnStr.TabIndex = 91
        Me.btnTestConnStr.Text = "Test Connection String"
        Me.btnTestConnStr.UseVisualStyleBackColor = True
        '
        'dgvTest
        '
        Me.dgvTest.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvTest.Location = New System.Drawing.Point(6, 198)
        Me.dgvTest.Name = "dgvTest"
        Me.dgvTest.Size = New System.Drawing.Size(630, 119)
        Me.dgvTest.TabIndex = 90
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(6, 182)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(56, 13)
        Me.Label9.TabIndex = 89
        Me.Label9.Text = "Data View"
        '
        'btnSaveAndCloseUDFs
        '
        Me.btnSaveAndCloseUDFs.Location = New System.Drawing.Point(534, 468)
        Me.btnSaveAndCloseUDFs.Name = "btnSaveAndCloseUDFs"
        Me.btnSaveAndCloseUDFs.Size = New System.Drawing.Size(122, 52)
        Me.btnSaveAndCloseUDFs.TabIndex = 1
        Me.btnSaveAndCloseUDFs.Text = "Save and Close"
        Me.btnSaveAndCloseUDFs.UseVisualStyleBackColor = True
        '
        'frmKantechDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(667, 576)
        Me.Controls.Add(Me.tcMain)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmKantechDataManager"
        Me.ShowIcon = False
        Me.Text = "Kantech Setup"
        CType(Me.nudDownloadUsersCycle, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudPicturesPerThread, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudIncrementPictures, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nuUpdatePicturesPer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        CType(Me.nudTimeBetweenWatcherCheck, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudDownloadBadgesCycle, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tcMain.ResumeLayout(False)
        Me.tabConnection.ResumeLayout(False)
        Me.tabConnection.PerformLayout()
        Me.tabCustomFields.ResumeLayout(False)
        Me.tabActivities.ResumeLayout(False)
        Me.tabActivities.PerformLayout()
        CType(Me.dgvTest, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private WithEvents txtResult As System.Windows.Forms.TextBox
    Private WithEvents txtPassword As System.Windows.Forms.TextBox
    Private WithEvents btnConnect As System.Windows.Forms.Button
    Private WithEvents txtUserName As System.Windows.Forms.TextBox
    Private WithEvents txtServer As System.Windows.Forms.TextBox
    Private WithEvents lblUser As System.Windows.Forms.Label
    Private WithEvents lblPassword As System.Windows.Forms.Label
    Private WithEvents lblServer As System.Windows.Forms.Label
    Private WithEvents lblUserPerCycle As System.Windows.Forms.Label
    Private WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents nudDownloadUsersCycle As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudPicturesPerThread As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudIncrementPictures As System.Windows.Forms.NumericUpDown
    Private WithEvents lblIncrementPicture As System.Windows.Forms.Label
    Friend WithEvents nuUpdatePicturesPer As System.Windows.Forms.NumericUpDown
    Private WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkUseHttps As System.Windows.Forms.CheckBox
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents DatabaseUtilitiesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DeleteAllCardsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents chkEncryptLogin As System.Windows.Forms.CheckBox
    Private WithEvents txtConnectedProgramNumber As System.Windows.Forms.TextBox
    Private WithEvents Label3 As System.Windows.Forms.Label
    Private WithEvents btnClear As System.Windows.Forms.Button
    Friend WithEvents txtSites As System.Windows.Forms.TextBox
    Friend WithEvents clbSites As System.Windows.Forms.CheckedListBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents btnCheckAll As System.Windows.Forms.Button
    Friend WithEvents btnUncheckAll As System.Windows.Forms.Button
    Friend WithEvents AddManyCardsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents nudTimeBetweenWatcherCheck As System.Windows.Forms.NumericUpDown
    Private WithEvents Label4 As System.Windows.Forms.Label
    Private WithEvents btnTestReport As System.Windows.Forms.Button
    Friend WithEvents nudDownloadBadgesCycle As System.Windows.Forms.NumericUpDown
    Private WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents chkMusterTablesOnly As System.Windows.Forms.CheckBox
    Private WithEvents txtODBCConnectionString As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Private WithEvents txtDatetime As System.Windows.Forms.TextBox
    Private WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents tcMain As System.Windows.Forms.TabControl
    Friend WithEvents tabConnection As System.Windows.Forms.TabPage
    Private WithEvents btnSaveAndCloseGeneral As System.Windows.Forms.Button
    Friend WithEvents tabActivities As System.Windows.Forms.TabPage
    Friend WithEvents btnSaveAndCloseActivities As System.Windows.Forms.Button
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Private WithEvents txtActivityQueryStatement As System.Windows.Forms.TextBox
    Friend WithEvents btnTestConnStr As System.Windows.Forms.Button
    Friend WithEvents dgvTest As System.Windows.Forms.DataGridView
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Private WithEvents txtODBCResult As System.Windows.Forms.TextBox
    Private WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents chkUsersBadgesAndPicturesOnly As System.Windows.Forms.CheckBox
    Friend WithEvents tcInvisible As System.Windows.Forms.TabControl
    Private WithEvents txtEventIDsToProcess As System.Windows.Forms.TextBox
    Friend WithEvents chkLogIncomingEvents As System.Windows.Forms.CheckBox
    Friend WithEvents chkEnableVerboseLogging As System.Windows.Forms.CheckBox
    Friend WithEvents tabCustomFields As System.Windows.Forms.TabPage
    Friend WithEvents CtlCustomFields2 As DataManagerBase.ctlCustomFields
    Friend WithEvents btnSaveAndCloseUDFs As Button
End Class
