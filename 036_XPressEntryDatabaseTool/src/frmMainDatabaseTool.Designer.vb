Partial Class frmMainDatabaseTool
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMainDatabaseTool))
        Me.cmsSetDBVersion = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.SetDBVersionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SetTableVersionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnDone = New System.Windows.Forms.Button()
        Me.chkCloseAfterConfigFile = New System.Windows.Forms.CheckBox()
        Me.tmrServiceStatus = New System.Windows.Forms.Timer(Me.components)
        Me.chkAutoRun = New System.Windows.Forms.CheckBox()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportDataToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SQLImportToolToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.QuitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RunAsAdministratorToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtOutput = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.pnlOutput = New System.Windows.Forms.Panel()
        Me.chkAutoMigrate = New System.Windows.Forms.CheckBox()
        Me.scEvents = New System.Windows.Forms.SplitContainer()
        Me.lsvEventLog = New System.Windows.Forms.ListView()
        Me.chType = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chLog = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chTime = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chInfo = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtEventDetails = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tlpMain = New System.Windows.Forms.TableLayoutPanel()
        Me.btnGiveLocalSystemAccess = New System.Windows.Forms.Button()
        Me.pnlSetDatabaseConnection = New System.Windows.Forms.Panel()
        Me.picSetDatabaseStatusError = New System.Windows.Forms.PictureBox()
        Me.btnStartWebViewService = New System.Windows.Forms.Button()
        Me.btnStopWebViewService = New System.Windows.Forms.Button()
        Me.pnlServiceIsRunning = New System.Windows.Forms.Panel()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.btnStartService = New System.Windows.Forms.Button()
        Me.lblCurrentDatabaseStatus = New System.Windows.Forms.Label()
        Me.pnlCurrentDatabaseUserHasPermissions = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.btnStopService = New System.Windows.Forms.Button()
        Me.btnCheckMigration = New System.Windows.Forms.Button()
        Me.btnValidateCurrentUserIsOwner = New System.Windows.Forms.Button()
        Me.lblWebViewStatus = New System.Windows.Forms.Label()
        Me.btnCheckConnection = New System.Windows.Forms.Button()
        Me.pnlDatabaseVersionUpToDate = New System.Windows.Forms.Panel()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.lblCurrentDatabaseUserCanRunMigrations = New System.Windows.Forms.Label()
        Me.lblDatabaseVersionIsUpToDate = New System.Windows.Forms.Label()
        Me.lblServiceStatus = New System.Windows.Forms.Label()
        Me.btnRunMigrations = New System.Windows.Forms.Button()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.pnlWebServiceIsRunning = New System.Windows.Forms.Panel()
        Me.PictureBox4 = New System.Windows.Forms.PictureBox()
        Me.btnCreateCertificate = New System.Windows.Forms.Button()
        Me.btnCheckCertificate = New System.Windows.Forms.Button()
        Me.txtCurrentDatabaseInfo = New System.Windows.Forms.TextBox()
        Me.lblCurrentDatabaseInfo = New System.Windows.Forms.Label()
        Me.btnChangeDatabase = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.tcConfigTool = New System.Windows.Forms.TabControl()
        Me.tabServices = New System.Windows.Forms.TabPage()
        Me.tabCertificates = New System.Windows.Forms.TabPage()
        Me.grbLetsEncrypt = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.btnClearLetsEncryptSettings = New System.Windows.Forms.Button()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.btnRenewLetsEncryptCert = New System.Windows.Forms.Button()
        Me.nudRenewalInterval = New System.Windows.Forms.NumericUpDown()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtLetsEncryptAdminEmail = New System.Windows.Forms.TextBox()
        Me.txtServerDomainName = New System.Windows.Forms.TextBox()
        Me.txtLELog = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.tlpSaveCancel = New System.Windows.Forms.TableLayoutPanel()
        Me.Panel8 = New System.Windows.Forms.Panel()
        Me.btnSaveCertificates = New System.Windows.Forms.Button()
        Me.lblSaveCertificates = New System.Windows.Forms.Label()
        Me.Panel7 = New System.Windows.Forms.Panel()
        Me.btnCancelCertificate = New System.Windows.Forms.Button()
        Me.lblCancelCertificates = New System.Windows.Forms.Label()
        Me.grbSSL = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.chkEnableSSL = New System.Windows.Forms.CheckBox()
        Me.Label36 = New System.Windows.Forms.Label()
        Me.txtSSLPort = New System.Windows.Forms.TextBox()
        Me.txtSSLCertThumbprint = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.btnServerSSLCert = New System.Windows.Forms.Button()
        Me.chkSSLWebSocket = New System.Windows.Forms.CheckBox()
        Me.txtWebsocketPushInterval = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.chkAllowHTTPWhileSSL = New System.Windows.Forms.CheckBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtHttpPort = New System.Windows.Forms.TextBox()
        Me.cboServiceHostname = New System.Windows.Forms.ComboBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.txtSSLCertInfo = New System.Windows.Forms.TextBox()
        Me.TableLayoutPanel4 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblCertificateExists = New System.Windows.Forms.Label()
        Me.btnSetServiceCertFromStore = New System.Windows.Forms.Button()
        Me.tabWebSetup = New System.Windows.Forms.TabPage()
        Me.spWebSetup = New System.Windows.Forms.SplitContainer()
        Me.pnlEnv = New System.Windows.Forms.Panel()
        Me.tlpEnv = New System.Windows.Forms.TableLayoutPanel()
        Me.lblWebPathError = New System.Windows.Forms.Label()
        Me.dgvEnv = New System.Windows.Forms.DataGridView()
        Me.colKey = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colValue = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnBrowseEnv = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnReloadEnv = New System.Windows.Forms.Button()
        Me.txtXPEWebPath = New System.Windows.Forms.TextBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnSetEnv = New System.Windows.Forms.Button()
        Me.lblHighlightSetEnv = New System.Windows.Forms.Label()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.btnCancelEnv = New System.Windows.Forms.Button()
        Me.lblHighlightCancelEnv = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.pnlNginx = New System.Windows.Forms.Panel()
        Me.tlpNginxAdvanced = New System.Windows.Forms.TableLayoutPanel()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.btnCancelNginx = New System.Windows.Forms.Button()
        Me.lblHighlightCancelNginx = New System.Windows.Forms.Label()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.btnSetNginx = New System.Windows.Forms.Button()
        Me.lblHighlightSetNginx = New System.Windows.Forms.Label()
        Me.Panel6 = New System.Windows.Forms.Panel()
        Me.pnlNginxEasy = New System.Windows.Forms.Panel()
        Me.txtNginxCertificateKeyPath = New System.Windows.Forms.TextBox()
        Me.txtNginxCertificatePath = New System.Windows.Forms.TextBox()
        Me.chkAllowHttp = New System.Windows.Forms.CheckBox()
        Me.chkUseHttps = New System.Windows.Forms.CheckBox()
        Me.btnSetNginxCertificate = New System.Windows.Forms.Button()
        Me.nudSSLPort = New System.Windows.Forms.NumericUpDown()
        Me.lblHTTPPort = New System.Windows.Forms.Label()
        Me.nudHTTPPort = New System.Windows.Forms.NumericUpDown()
        Me.lblSSLPort = New System.Windows.Forms.Label()
        Me.txtNginxConf = New System.Windows.Forms.TextBox()
        Me.tlpNginx = New System.Windows.Forms.TableLayoutPanel()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.tmrWebServiceStatus = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cboEventSource = New System.Windows.Forms.ComboBox()
        Me.cmsSetDBVersion.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.pnlOutput.SuspendLayout()
        CType(Me.scEvents, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scEvents.Panel1.SuspendLayout()
        Me.scEvents.Panel2.SuspendLayout()
        Me.scEvents.SuspendLayout()
        Me.tlpMain.SuspendLayout()
        Me.pnlSetDatabaseConnection.SuspendLayout()
        CType(Me.picSetDatabaseStatusError, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlServiceIsRunning.SuspendLayout()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlCurrentDatabaseUserHasPermissions.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlDatabaseVersionUpToDate.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel2.SuspendLayout()
        Me.pnlWebServiceIsRunning.SuspendLayout()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.tcConfigTool.SuspendLayout()
        Me.tabServices.SuspendLayout()
        Me.tabCertificates.SuspendLayout()
        Me.grbLetsEncrypt.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        CType(Me.nudRenewalInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tlpSaveCancel.SuspendLayout()
        Me.Panel8.SuspendLayout()
        Me.Panel7.SuspendLayout()
        Me.grbSSL.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.TableLayoutPanel4.SuspendLayout()
        Me.tabWebSetup.SuspendLayout()
        CType(Me.spWebSetup, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.spWebSetup.Panel1.SuspendLayout()
        Me.spWebSetup.Panel2.SuspendLayout()
        Me.spWebSetup.SuspendLayout()
        Me.pnlEnv.SuspendLayout()
        Me.tlpEnv.SuspendLayout()
        CType(Me.dgvEnv, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.pnlNginx.SuspendLayout()
        Me.tlpNginxAdvanced.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.Panel5.SuspendLayout()
        Me.Panel6.SuspendLayout()
        Me.pnlNginxEasy.SuspendLayout()
        CType(Me.nudSSLPort, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudHTTPPort, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tlpNginx.SuspendLayout()
        Me.SuspendLayout()
        'cmsSetDBVersion
        Me.cmsSetDBVersion.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SetDBVersionToolStripMenuItem, Me.SetTableVersionToolStripMenuItem})
        Me.cmsSetDBVersion.Name = "cmsSetDBVersion"
        Me.cmsSetDBVersion.Size = New System.Drawing.Size(162, 48)
        'SetDBVersionToolStripMenuItem
        Me.SetDBVersionToolStripMenuItem.Name = "SetDBVersionToolStripMenuItem"
        Me.SetDBVersionToolStripMenuItem.Size = New System.Drawing.Size(161, 22)
        Me.SetDBVersionToolStripMenuItem.Text = "Set DB Version"
        'SetTableVersionToolStripMenuItem
        Me.SetTableVersionToolStripMenuItem.Name = "SetTableVersionToolStripMenuItem"
        Me.SetTableVersionToolStripMenuItem.Size = New System.Drawing.Size(161, 22)
        Me.SetTableVersionToolStripMenuItem.Text = "Set Table Version"
        'btnDone
        Me.btnDone.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDone.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDone.Location = New System.Drawing.Point(804, 4)
        Me.btnDone.Name = "btnDone"
        Me.btnDone.Size = New System.Drawing.Size(75, 62)
        Me.btnDone.TabIndex = 68
        Me.btnDone.Text = "Done"
        Me.btnDone.UseVisualStyleBackColor = True
        'chkCloseAfterConfigFile
        Me.chkCloseAfterConfigFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkCloseAfterConfigFile.AutoSize = True
        Me.chkCloseAfterConfigFile.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.chkCloseAfterConfigFile.Location = New System.Drawing.Point(657, 49)
        Me.chkCloseAfterConfigFile.Name = "chkCloseAfterConfigFile"
        Me.chkCloseAfterConfigFile.Size = New System.Drawing.Size(127, 19)
        Me.chkCloseAfterConfigFile.TabIndex = 69
        Me.chkCloseAfterConfigFile.Text = "Close on Success"
        Me.chkCloseAfterConfigFile.UseVisualStyleBackColor = True
        'tmrServiceStatus
        Me.tmrServiceStatus.Enabled = True
        Me.tmrServiceStatus.Interval = 500
        'chkAutoRun
        Me.chkAutoRun.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkAutoRun.AutoSize = True
        Me.chkAutoRun.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.chkAutoRun.Location = New System.Drawing.Point(657, 27)
        Me.chkAutoRun.Name = "chkAutoRun"
        Me.chkAutoRun.Size = New System.Drawing.Size(131, 19)
        Me.chkAutoRun.TabIndex = 73
        Me.chkAutoRun.Text = "Auto Run Next Step"
        Me.chkAutoRun.UseVisualStyleBackColor = True
        'MenuStrip1
        Me.MenuStrip1.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.RunAsAdministratorToolStripMenuItem, Me.AboutToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(905, 29)
        Me.MenuStrip1.TabIndex = 78
        Me.MenuStrip1.Text = "MenuStrip1"
        'FileToolStripMenuItem
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ImportDataToolStripMenuItem, Me.SQLImportToolToolStripMenuItem, Me.QuitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(62, 25)
        Me.FileToolStripMenuItem.Text = "Menu"
        'ImportDataToolStripMenuItem
        Me.ImportDataToolStripMenuItem.Name = "ImportDataToolStripMenuItem"
        Me.ImportDataToolStripMenuItem.Size = New System.Drawing.Size(192, 26)
        Me.ImportDataToolStripMenuItem.Text = "Import Tool"
        'SQLImportToolToolStripMenuItem
        Me.SQLImportToolToolStripMenuItem.Name = "SQLImportToolToolStripMenuItem"
        Me.SQLImportToolToolStripMenuItem.Size = New System.Drawing.Size(192, 26)
        Me.SQLImportToolToolStripMenuItem.Text = "SQL Import Tool"
        'QuitToolStripMenuItem
        Me.QuitToolStripMenuItem.Name = "QuitToolStripMenuItem"
        Me.QuitToolStripMenuItem.Size = New System.Drawing.Size(192, 26)
        Me.QuitToolStripMenuItem.Text = "Quit"
        'RunAsAdministratorToolStripMenuItem
        Me.RunAsAdministratorToolStripMenuItem.Name = "RunAsAdministratorToolStripMenuItem"
        Me.RunAsAdministratorToolStripMenuItem.Size = New System.Drawing.Size(169, 25)
        Me.RunAsAdministratorToolStripMenuItem.Text = "Run as Administrator"
        Me.RunAsAdministratorToolStripMenuItem.TextImageRelation = System.Windows.Forms.TextImageRelation.TextBeforeImage
        'AboutToolStripMenuItem
        Me.AboutToolStripMenuItem.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(64, 25)
        Me.AboutToolStripMenuItem.Text = "About"
        'txtOutput
        Me.txtOutput.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtOutput.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.txtOutput.Location = New System.Drawing.Point(67, 3)
        Me.txtOutput.Multiline = True
        Me.txtOutput.Name = "txtOutput"
        Me.txtOutput.Size = New System.Drawing.Size(575, 68)
        Me.txtOutput.TabIndex = 80
        'Label1
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.Label1.Location = New System.Drawing.Point(7, 7)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(54, 16)
        Me.Label1.TabIndex = 81
        Me.Label1.Text = "Output:"
        'pnlOutput
        Me.tlpMain.SetColumnSpan(Me.pnlOutput, 4)
        Me.pnlOutput.Controls.Add(Me.chkAutoMigrate)
        Me.pnlOutput.Controls.Add(Me.txtOutput)
        Me.pnlOutput.Controls.Add(Me.chkCloseAfterConfigFile)
        Me.pnlOutput.Controls.Add(Me.Label1)
        Me.pnlOutput.Controls.Add(Me.btnDone)
        Me.pnlOutput.Controls.Add(Me.chkAutoRun)
        Me.pnlOutput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlOutput.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlOutput.Location = New System.Drawing.Point(3, 482)
        Me.pnlOutput.Name = "pnlOutput"
        Me.pnlOutput.Size = New System.Drawing.Size(885, 74)
        Me.pnlOutput.TabIndex = 76
        'chkAutoMigrate
        Me.chkAutoMigrate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkAutoMigrate.AutoSize = True
        Me.chkAutoMigrate.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.chkAutoMigrate.Location = New System.Drawing.Point(657, 5)
        Me.chkAutoMigrate.Name = "chkAutoMigrate"
        Me.chkAutoMigrate.Size = New System.Drawing.Size(141, 19)
        Me.chkAutoMigrate.TabIndex = 82
        Me.chkAutoMigrate.Text = "Automatically Migrate"
        Me.chkAutoMigrate.UseVisualStyleBackColor = True
        'scEvents
        Me.scEvents.Dock = System.Windows.Forms.DockStyle.Fill
        Me.scEvents.Location = New System.Drawing.Point(0, 0)
        Me.scEvents.Name = "scEvents"
        'scEvents.Panel1
        Me.scEvents.Panel1.Controls.Add(Me.cboEventSource)
        Me.scEvents.Panel1.Controls.Add(Me.lsvEventLog)
        Me.scEvents.Panel1.Controls.Add(Me.Label3)
        'scEvents.Panel2
        Me.scEvents.Panel2.Controls.Add(Me.txtEventDetails)
        Me.scEvents.Panel2.Controls.Add(Me.Label2)
        Me.scEvents.Size = New System.Drawing.Size(885, 273)
        Me.scEvents.SplitterDistance = 413
        Me.scEvents.TabIndex = 84
        'lsvEventLog
        Me.lsvEventLog.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chType, Me.chLog, Me.chTime, Me.chInfo})
        Me.lsvEventLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lsvEventLog.Font = New System.Drawing.Font("Arial", 8.0!)
        Me.lsvEventLog.FullRowSelect = True
        Me.lsvEventLog.HideSelection = False
        Me.lsvEventLog.Location = New System.Drawing.Point(0, 36)
        Me.lsvEventLog.MultiSelect = False
        Me.lsvEventLog.Name = "lsvEventLog"
        Me.lsvEventLog.Size = New System.Drawing.Size(413, 237)
        Me.lsvEventLog.TabIndex = 79
        Me.lsvEventLog.UseCompatibleStateImageBehavior = False
        Me.lsvEventLog.View = System.Windows.Forms.View.Details
        'chType
        Me.chType.Text = "Type"
        'chLog
        Me.chLog.Text = "Log"
        'chTime
        Me.chTime.Text = "Time"
        'chInfo
        Me.chInfo.Text = "Info"
        Me.chInfo.Width = 104
        'Label3
        Me.Label3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label3.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(0, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Label3.Size = New System.Drawing.Size(413, 36)
        Me.Label3.TabIndex = 80
        Me.Label3.Text = "Log History"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        'txtEventDetails
        Me.txtEventDetails.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtEventDetails.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtEventDetails.Location = New System.Drawing.Point(0, 36)
        Me.txtEventDetails.Multiline = True
        Me.txtEventDetails.Name = "txtEventDetails"
        Me.txtEventDetails.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtEventDetails.Size = New System.Drawing.Size(468, 237)
        Me.txtEventDetails.TabIndex = 83
        'Label2
        Me.Label2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label2.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(0, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Label2.Size = New System.Drawing.Size(468, 36)
        Me.Label2.TabIndex = 77
        Me.Label2.Text = "Log Details"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        'tlpMain
        Me.tlpMain.ColumnCount = 4
        Me.tlpMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 45.0!))
        Me.tlpMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 44.44444!))
        Me.tlpMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.77778!))
        Me.tlpMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.77778!))
        Me.tlpMain.Controls.Add(Me.btnGiveLocalSystemAccess, 3, 1)
        Me.tlpMain.Controls.Add(Me.pnlOutput, 0, 6)
        Me.tlpMain.Controls.Add(Me.pnlSetDatabaseConnection, 0, 0)
        Me.tlpMain.Controls.Add(Me.btnStartWebViewService, 3, 4)
        Me.tlpMain.Controls.Add(Me.btnStopWebViewService, 2, 4)
        Me.tlpMain.Controls.Add(Me.pnlServiceIsRunning, 0, 3)
        Me.tlpMain.Controls.Add(Me.btnStartService, 3, 3)
        Me.tlpMain.Controls.Add(Me.lblCurrentDatabaseStatus, 1, 0)
        Me.tlpMain.Controls.Add(Me.pnlCurrentDatabaseUserHasPermissions, 0, 1)
        Me.tlpMain.Controls.Add(Me.btnStopService, 2, 3)
        Me.tlpMain.Controls.Add(Me.btnCheckMigration, 2, 2)
        Me.tlpMain.Controls.Add(Me.btnValidateCurrentUserIsOwner, 2, 1)
        Me.tlpMain.Controls.Add(Me.lblWebViewStatus, 1, 4)
        Me.tlpMain.Controls.Add(Me.btnCheckConnection, 2, 0)
        Me.tlpMain.Controls.Add(Me.pnlDatabaseVersionUpToDate, 0, 2)
        Me.tlpMain.Controls.Add(Me.lblCurrentDatabaseUserCanRunMigrations, 1, 1)
        Me.tlpMain.Controls.Add(Me.lblDatabaseVersionIsUpToDate, 1, 2)
        Me.tlpMain.Controls.Add(Me.lblServiceStatus, 1, 3)
        Me.tlpMain.Controls.Add(Me.btnRunMigrations, 3, 2)
        Me.tlpMain.Controls.Add(Me.Panel2, 0, 5)
        Me.tlpMain.Controls.Add(Me.pnlWebServiceIsRunning, 0, 4)
        Me.tlpMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpMain.Location = New System.Drawing.Point(3, 3)
        Me.tlpMain.Name = "tlpMain"
        Me.tlpMain.RowCount = 7
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.tlpMain.Size = New System.Drawing.Size(891, 559)
        Me.tlpMain.TabIndex = 83
        'btnGiveLocalSystemAccess
        Me.btnGiveLocalSystemAccess.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnGiveLocalSystemAccess.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.btnGiveLocalSystemAccess.Location = New System.Drawing.Point(658, 43)
        Me.btnGiveLocalSystemAccess.Name = "btnGiveLocalSystemAccess"
        Me.btnGiveLocalSystemAccess.Size = New System.Drawing.Size(230, 34)
        Me.btnGiveLocalSystemAccess.TabIndex = 79
        Me.btnGiveLocalSystemAccess.Text = "Give Local System Access to DB"
        Me.btnGiveLocalSystemAccess.UseVisualStyleBackColor = True
        Me.btnGiveLocalSystemAccess.Visible = False
        'pnlSetDatabaseConnection
        Me.pnlSetDatabaseConnection.Controls.Add(Me.picSetDatabaseStatusError)
        Me.pnlSetDatabaseConnection.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlSetDatabaseConnection.Location = New System.Drawing.Point(3, 3)
        Me.pnlSetDatabaseConnection.Name = "pnlSetDatabaseConnection"
        Me.pnlSetDatabaseConnection.Size = New System.Drawing.Size(39, 34)
        Me.pnlSetDatabaseConnection.TabIndex = 53
        Me.pnlSetDatabaseConnection.Tag = "STATUSPANEL"
        'picSetDatabaseStatusError
        Me.picSetDatabaseStatusError.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picSetDatabaseStatusError.Image = My.Resources.Resources.cancel
        Me.picSetDatabaseStatusError.Location = New System.Drawing.Point(0, 0)
        Me.picSetDatabaseStatusError.Name = "picSetDatabaseStatusError"
        Me.picSetDatabaseStatusError.Size = New System.Drawing.Size(39, 34)
        Me.picSetDatabaseStatusError.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picSetDatabaseStatusError.TabIndex = 55
        Me.picSetDatabaseStatusError.TabStop = False
        Me.picSetDatabaseStatusError.Tag = "ERROR"
        'btnStartWebViewService
        Me.btnStartWebViewService.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnStartWebViewService.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.btnStartWebViewService.Location = New System.Drawing.Point(658, 163)
        Me.btnStartWebViewService.Name = "btnStartWebViewService"
        Me.btnStartWebViewService.Size = New System.Drawing.Size(230, 34)
        Me.btnStartWebViewService.TabIndex = 62
        Me.btnStartWebViewService.Text = "Start Web Services"
        Me.btnStartWebViewService.UseVisualStyleBackColor = True
        'btnStopWebViewService
        Me.btnStopWebViewService.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnStopWebViewService.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.btnStopWebViewService.Location = New System.Drawing.Point(423, 163)
        Me.btnStopWebViewService.Name = "btnStopWebViewService"
        Me.btnStopWebViewService.Size = New System.Drawing.Size(229, 34)
        Me.btnStopWebViewService.TabIndex = 76
        Me.btnStopWebViewService.Text = "Stop Web Services"
        Me.btnStopWebViewService.UseVisualStyleBackColor = True
        'pnlServiceIsRunning
        Me.pnlServiceIsRunning.Controls.Add(Me.PictureBox3)
        Me.pnlServiceIsRunning.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlServiceIsRunning.Location = New System.Drawing.Point(3, 123)
        Me.pnlServiceIsRunning.Name = "pnlServiceIsRunning"
        Me.pnlServiceIsRunning.Size = New System.Drawing.Size(39, 34)
        Me.pnlServiceIsRunning.TabIndex = 65
        Me.pnlServiceIsRunning.Tag = "STATUSPANEL"
        'PictureBox3
        Me.PictureBox3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PictureBox3.Image = My.Resources.Resources.cancel
        Me.PictureBox3.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(39, 34)
        Me.PictureBox3.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox3.TabIndex = 56
        Me.PictureBox3.TabStop = False
        Me.PictureBox3.Tag = "ERROR"
        'btnStartService
        Me.btnStartService.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnStartService.Enabled = False
        Me.btnStartService.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.btnStartService.Location = New System.Drawing.Point(658, 123)
        Me.btnStartService.Name = "btnStartService"
        Me.btnStartService.Size = New System.Drawing.Size(230, 34)
        Me.btnStartService.TabIndex = 60
        Me.btnStartService.Text = "Start Service"
        Me.btnStartService.UseVisualStyleBackColor = True
        'lblCurrentDatabaseStatus
        Me.lblCurrentDatabaseStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblCurrentDatabaseStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblCurrentDatabaseStatus.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.lblCurrentDatabaseStatus.Location = New System.Drawing.Point(49, 0)
        Me.lblCurrentDatabaseStatus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCurrentDatabaseStatus.Name = "lblCurrentDatabaseStatus"
        Me.lblCurrentDatabaseStatus.Size = New System.Drawing.Size(367, 40)
        Me.lblCurrentDatabaseStatus.TabIndex = 0
        Me.lblCurrentDatabaseStatus.Text = "Connection to Database"
        'pnlCurrentDatabaseUserHasPermissions
        Me.pnlCurrentDatabaseUserHasPermissions.Controls.Add(Me.PictureBox1)
        Me.pnlCurrentDatabaseUserHasPermissions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlCurrentDatabaseUserHasPermissions.Location = New System.Drawing.Point(3, 43)
        Me.pnlCurrentDatabaseUserHasPermissions.Name = "pnlCurrentDatabaseUserHasPermissions"
        Me.pnlCurrentDatabaseUserHasPermissions.Size = New System.Drawing.Size(39, 34)
        Me.pnlCurrentDatabaseUserHasPermissions.TabIndex = 55
        Me.pnlCurrentDatabaseUserHasPermissions.Tag = "STATUSPANEL"
        'PictureBox1
        Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PictureBox1.Image = My.Resources.Resources.cancel
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(39, 34)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 56
        Me.PictureBox1.TabStop = False
        Me.PictureBox1.Tag = "ERROR"
        'btnStopService
        Me.btnStopService.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnStopService.Enabled = False
        Me.btnStopService.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.btnStopService.Location = New System.Drawing.Point(423, 123)
        Me.btnStopService.Name = "btnStopService"
        Me.btnStopService.Size = New System.Drawing.Size(229, 34)
        Me.btnStopService.TabIndex = 61
        Me.btnStopService.Text = "Stop Service"
        Me.btnStopService.UseVisualStyleBackColor = True
        'btnCheckMigration
        Me.btnCheckMigration.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnCheckMigration.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.btnCheckMigration.Location = New System.Drawing.Point(423, 83)
        Me.btnCheckMigration.Name = "btnCheckMigration"
        Me.btnCheckMigration.Size = New System.Drawing.Size(229, 34)
        Me.btnCheckMigration.TabIndex = 75
        Me.btnCheckMigration.Text = "Check Migration"
        Me.btnCheckMigration.UseVisualStyleBackColor = True
        'btnValidateCurrentUserIsOwner
        Me.btnValidateCurrentUserIsOwner.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnValidateCurrentUserIsOwner.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.btnValidateCurrentUserIsOwner.Location = New System.Drawing.Point(423, 43)
        Me.btnValidateCurrentUserIsOwner.Name = "btnValidateCurrentUserIsOwner"
        Me.btnValidateCurrentUserIsOwner.Size = New System.Drawing.Size(229, 34)
        Me.btnValidateCurrentUserIsOwner.TabIndex = 70
        Me.btnValidateCurrentUserIsOwner.Text = "Validate Current User is Owner"
        Me.btnValidateCurrentUserIsOwner.UseVisualStyleBackColor = True
        'lblWebViewStatus
        Me.lblWebViewStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblWebViewStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblWebViewStatus.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.lblWebViewStatus.Location = New System.Drawing.Point(49, 160)
        Me.lblWebViewStatus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblWebViewStatus.Name = "lblWebViewStatus"
        Me.lblWebViewStatus.Size = New System.Drawing.Size(367, 40)
        Me.lblWebViewStatus.TabIndex = 58
        Me.lblWebViewStatus.Text = "Web Views Not Configured"
        'btnCheckConnection
        Me.tlpMain.SetColumnSpan(Me.btnCheckConnection, 2)
        Me.btnCheckConnection.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnCheckConnection.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.btnCheckConnection.Location = New System.Drawing.Point(423, 3)
        Me.btnCheckConnection.Name = "btnCheckConnection"
        Me.btnCheckConnection.Size = New System.Drawing.Size(465, 34)
        Me.btnCheckConnection.TabIndex = 74
        Me.btnCheckConnection.Text = "Check Connection"
        Me.btnCheckConnection.UseVisualStyleBackColor = True
        'pnlDatabaseVersionUpToDate
        Me.pnlDatabaseVersionUpToDate.Controls.Add(Me.PictureBox2)
        Me.pnlDatabaseVersionUpToDate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlDatabaseVersionUpToDate.Location = New System.Drawing.Point(3, 83)
        Me.pnlDatabaseVersionUpToDate.Name = "pnlDatabaseVersionUpToDate"
        Me.pnlDatabaseVersionUpToDate.Size = New System.Drawing.Size(39, 34)
        Me.pnlDatabaseVersionUpToDate.TabIndex = 57
        Me.pnlDatabaseVersionUpToDate.Tag = "STATUSPANEL"
        'PictureBox2
        Me.PictureBox2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PictureBox2.Image = My.Resources.Resources.cancel
        Me.PictureBox2.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(39, 34)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox2.TabIndex = 56
        Me.PictureBox2.TabStop = False
        Me.PictureBox2.Tag = "ERROR"
        'lblCurrentDatabaseUserCanRunMigrations
        Me.lblCurrentDatabaseUserCanRunMigrations.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblCurrentDatabaseUserCanRunMigrations.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblCurrentDatabaseUserCanRunMigrations.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.lblCurrentDatabaseUserCanRunMigrations.Location = New System.Drawing.Point(49, 40)
        Me.lblCurrentDatabaseUserCanRunMigrations.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCurrentDatabaseUserCanRunMigrations.Name = "lblCurrentDatabaseUserCanRunMigrations"
        Me.lblCurrentDatabaseUserCanRunMigrations.Size = New System.Drawing.Size(367, 40)
        Me.lblCurrentDatabaseUserCanRunMigrations.TabIndex = 54
        Me.lblCurrentDatabaseUserCanRunMigrations.Text = "Current Database User Can Run Migrations"
        'lblDatabaseVersionIsUpToDate
        Me.lblDatabaseVersionIsUpToDate.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblDatabaseVersionIsUpToDate.ContextMenuStrip = Me.cmsSetDBVersion
        Me.lblDatabaseVersionIsUpToDate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDatabaseVersionIsUpToDate.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.lblDatabaseVersionIsUpToDate.Location = New System.Drawing.Point(49, 80)
        Me.lblDatabaseVersionIsUpToDate.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblDatabaseVersionIsUpToDate.Name = "lblDatabaseVersionIsUpToDate"
        Me.lblDatabaseVersionIsUpToDate.Size = New System.Drawing.Size(367, 40)
        Me.lblDatabaseVersionIsUpToDate.TabIndex = 56
        Me.lblDatabaseVersionIsUpToDate.Text = "Database Version is Up To Date (correct migration)"
        'lblServiceStatus
        Me.lblServiceStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblServiceStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblServiceStatus.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.lblServiceStatus.Location = New System.Drawing.Point(49, 120)
        Me.lblServiceStatus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblServiceStatus.Name = "lblServiceStatus"
        Me.lblServiceStatus.Size = New System.Drawing.Size(367, 40)
        Me.lblServiceStatus.TabIndex = 64
        Me.lblServiceStatus.Text = "Service is Running"
        'btnRunMigrations
        Me.btnRunMigrations.ContextMenuStrip = Me.cmsSetDBVersion
        Me.btnRunMigrations.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnRunMigrations.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.btnRunMigrations.Location = New System.Drawing.Point(658, 83)
        Me.btnRunMigrations.Name = "btnRunMigrations"
        Me.btnRunMigrations.Size = New System.Drawing.Size(230, 34)
        Me.btnRunMigrations.TabIndex = 63
        Me.btnRunMigrations.Text = "Run Table Creation / Migrations"
        Me.btnRunMigrations.UseVisualStyleBackColor = True
        'Panel2
        Me.tlpMain.SetColumnSpan(Me.Panel2, 4)
        Me.Panel2.Controls.Add(Me.scEvents)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(3, 203)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(885, 273)
        Me.Panel2.TabIndex = 78
        'pnlWebServiceIsRunning
        Me.pnlWebServiceIsRunning.Controls.Add(Me.PictureBox4)
        Me.pnlWebServiceIsRunning.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlWebServiceIsRunning.Location = New System.Drawing.Point(3, 163)
        Me.pnlWebServiceIsRunning.Name = "pnlWebServiceIsRunning"
        Me.pnlWebServiceIsRunning.Size = New System.Drawing.Size(39, 34)
        Me.pnlWebServiceIsRunning.TabIndex = 67
        Me.pnlWebServiceIsRunning.Tag = "STATUSPANEL"
        'PictureBox4
        Me.PictureBox4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PictureBox4.Image = My.Resources.Resources.cancel
        Me.PictureBox4.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox4.Name = "PictureBox4"
        Me.PictureBox4.Size = New System.Drawing.Size(39, 34)
        Me.PictureBox4.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox4.TabIndex = 56
        Me.PictureBox4.TabStop = False
        Me.PictureBox4.Tag = "ERROR"
        'btnCreateCertificate
        Me.btnCreateCertificate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnCreateCertificate.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.btnCreateCertificate.Location = New System.Drawing.Point(714, 3)
        Me.btnCreateCertificate.Name = "btnCreateCertificate"
        Me.btnCreateCertificate.Size = New System.Drawing.Size(174, 32)
        Me.btnCreateCertificate.TabIndex = 84
        Me.btnCreateCertificate.Text = "Create XPressEntry Cert"
        Me.btnCreateCertificate.UseVisualStyleBackColor = True
        'btnCheckCertificate
        Me.btnCheckCertificate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnCheckCertificate.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.btnCheckCertificate.Location = New System.Drawing.Point(354, 3)
        Me.btnCheckCertificate.Name = "btnCheckCertificate"
        Me.btnCheckCertificate.Size = New System.Drawing.Size(174, 32)
        Me.btnCheckCertificate.TabIndex = 83
        Me.btnCheckCertificate.Text = "Check Certificate"
        Me.btnCheckCertificate.UseVisualStyleBackColor = True
        'txtCurrentDatabaseInfo
        Me.txtCurrentDatabaseInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtCurrentDatabaseInfo.Location = New System.Drawing.Point(126, 3)
        Me.txtCurrentDatabaseInfo.Multiline = True
        Me.txtCurrentDatabaseInfo.Name = "txtCurrentDatabaseInfo"
        Me.txtCurrentDatabaseInfo.ReadOnly = True
        Me.txtCurrentDatabaseInfo.Size = New System.Drawing.Size(575, 49)
        Me.txtCurrentDatabaseInfo.TabIndex = 76
        'lblCurrentDatabaseInfo
        Me.lblCurrentDatabaseInfo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblCurrentDatabaseInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblCurrentDatabaseInfo.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCurrentDatabaseInfo.Location = New System.Drawing.Point(3, 3)
        Me.lblCurrentDatabaseInfo.Margin = New System.Windows.Forms.Padding(3)
        Me.lblCurrentDatabaseInfo.Name = "lblCurrentDatabaseInfo"
        Me.lblCurrentDatabaseInfo.Size = New System.Drawing.Size(117, 49)
        Me.lblCurrentDatabaseInfo.TabIndex = 47
        Me.lblCurrentDatabaseInfo.Text = "Current Database Info"
        Me.lblCurrentDatabaseInfo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        'btnChangeDatabase
        Me.btnChangeDatabase.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnChangeDatabase.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.btnChangeDatabase.Location = New System.Drawing.Point(707, 3)
        Me.btnChangeDatabase.Name = "btnChangeDatabase"
        Me.btnChangeDatabase.Size = New System.Drawing.Size(195, 49)
        Me.btnChangeDatabase.TabIndex = 48
        Me.btnChangeDatabase.Text = "Change/Set the Database"
        Me.btnChangeDatabase.UseVisualStyleBackColor = True
        'TableLayoutPanel1
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 17.51085!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 82.48914!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 200.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.btnChangeDatabase, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblCurrentDatabaseInfo, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.txtCurrentDatabaseInfo, 1, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 29)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 55.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(905, 55)
        Me.TableLayoutPanel1.TabIndex = 84
        'tcConfigTool
        Me.tcConfigTool.Controls.Add(Me.tabServices)
        Me.tcConfigTool.Controls.Add(Me.tabCertificates)
        Me.tcConfigTool.Controls.Add(Me.tabWebSetup)
        Me.tcConfigTool.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tcConfigTool.Location = New System.Drawing.Point(0, 84)
        Me.tcConfigTool.Name = "tcConfigTool"
        Me.tcConfigTool.SelectedIndex = 0
        Me.tcConfigTool.Size = New System.Drawing.Size(905, 596)
        Me.tcConfigTool.TabIndex = 85
        'tabServices
        Me.tabServices.Controls.Add(Me.tlpMain)
        Me.tabServices.Location = New System.Drawing.Point(4, 27)
        Me.tabServices.Name = "tabServices"
        Me.tabServices.Padding = New System.Windows.Forms.Padding(3)
        Me.tabServices.Size = New System.Drawing.Size(897, 565)
        Me.tabServices.TabIndex = 0
        Me.tabServices.Text = "Services"
        Me.tabServices.UseVisualStyleBackColor = True
        'tabCertificates
        Me.tabCertificates.Controls.Add(Me.grbLetsEncrypt)
        Me.tabCertificates.Controls.Add(Me.tlpSaveCancel)
        Me.tabCertificates.Controls.Add(Me.grbSSL)
        Me.tabCertificates.Controls.Add(Me.TableLayoutPanel4)
        Me.tabCertificates.Location = New System.Drawing.Point(4, 27)
        Me.tabCertificates.Name = "tabCertificates"
        Me.tabCertificates.Padding = New System.Windows.Forms.Padding(3)
        Me.tabCertificates.Size = New System.Drawing.Size(897, 565)
        Me.tabCertificates.TabIndex = 1
        Me.tabCertificates.Text = "Certificates"
        Me.tabCertificates.UseVisualStyleBackColor = True
        'grbLetsEncrypt
        Me.grbLetsEncrypt.Controls.Add(Me.TableLayoutPanel3)
        Me.grbLetsEncrypt.Dock = System.Windows.Forms.DockStyle.Top
        Me.grbLetsEncrypt.Location = New System.Drawing.Point(3, 390)
        Me.grbLetsEncrypt.Name = "grbLetsEncrypt"
        Me.grbLetsEncrypt.Size = New System.Drawing.Size(891, 185)
        Me.grbLetsEncrypt.TabIndex = 86
        Me.grbLetsEncrypt.TabStop = False
        Me.grbLetsEncrypt.Text = "Let's Encrypt Certificate (FUTURE, NOT VISIBLE)"
        Me.grbLetsEncrypt.Visible = False
        'TableLayoutPanel3
        Me.TableLayoutPanel3.ColumnCount = 4
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 177.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel3.Controls.Add(Me.btnClearLetsEncryptSettings, 2, 3)
        Me.TableLayoutPanel3.Controls.Add(Me.Label10, 3, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.btnRenewLetsEncryptCert, 1, 3)
        Me.TableLayoutPanel3.Controls.Add(Me.nudRenewalInterval, 1, 2)
        Me.TableLayoutPanel3.Controls.Add(Me.Label11, 0, 2)
        Me.TableLayoutPanel3.Controls.Add(Me.Label13, 0, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.txtLetsEncryptAdminEmail, 1, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.txtServerDomainName, 1, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.txtLELog, 3, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.Label12, 0, 1)
        Me.TableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(3, 22)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 4
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(885, 160)
        Me.TableLayoutPanel3.TabIndex = 20
        'btnClearLetsEncryptSettings
        Me.btnClearLetsEncryptSettings.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnClearLetsEncryptSettings.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnClearLetsEncryptSettings.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnClearLetsEncryptSettings.Location = New System.Drawing.Point(357, 99)
        Me.btnClearLetsEncryptSettings.Name = "btnClearLetsEncryptSettings"
        Me.btnClearLetsEncryptSettings.Size = New System.Drawing.Size(171, 58)
        Me.btnClearLetsEncryptSettings.TabIndex = 18
        Me.btnClearLetsEncryptSettings.Text = "Clear Let's Encrypt Account Settings"
        Me.btnClearLetsEncryptSettings.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnClearLetsEncryptSettings.UseVisualStyleBackColor = True
        'Label10
        Me.Label10.AutoSize = True
        Me.Label10.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label10.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label10.Location = New System.Drawing.Point(533, 0)
        Me.Label10.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(350, 32)
        Me.Label10.TabIndex = 19
        Me.Label10.Text = "Result:"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        'btnRenewLetsEncryptCert
        Me.btnRenewLetsEncryptCert.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnRenewLetsEncryptCert.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnRenewLetsEncryptCert.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnRenewLetsEncryptCert.Location = New System.Drawing.Point(180, 99)
        Me.btnRenewLetsEncryptCert.Name = "btnRenewLetsEncryptCert"
        Me.btnRenewLetsEncryptCert.Size = New System.Drawing.Size(171, 58)
        Me.btnRenewLetsEncryptCert.TabIndex = 15
        Me.btnRenewLetsEncryptCert.Text = "Check and Get Certificate Now"
        Me.btnRenewLetsEncryptCert.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnRenewLetsEncryptCert.UseVisualStyleBackColor = True
        'nudRenewalInterval
        Me.nudRenewalInterval.Dock = System.Windows.Forms.DockStyle.Left
        Me.nudRenewalInterval.Location = New System.Drawing.Point(180, 67)
        Me.nudRenewalInterval.Name = "nudRenewalInterval"
        Me.nudRenewalInterval.Size = New System.Drawing.Size(99, 26)
        Me.nudRenewalInterval.TabIndex = 16
        'Label11
        Me.Label11.AutoSize = True
        Me.Label11.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label11.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label11.Location = New System.Drawing.Point(2, 64)
        Me.Label11.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(173, 32)
        Me.Label11.TabIndex = 17
        Me.Label11.Text = "Renewal Interval(days):"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        'Label13
        Me.Label13.AutoSize = True
        Me.Label13.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label13.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label13.Location = New System.Drawing.Point(2, 0)
        Me.Label13.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(173, 32)
        Me.Label13.TabIndex = 10
        Me.Label13.Text = "Server Domain:"
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        'txtLetsEncryptAdminEmail
        Me.TableLayoutPanel3.SetColumnSpan(Me.txtLetsEncryptAdminEmail, 2)
        Me.txtLetsEncryptAdminEmail.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtLetsEncryptAdminEmail.Location = New System.Drawing.Point(180, 35)
        Me.txtLetsEncryptAdminEmail.Name = "txtLetsEncryptAdminEmail"
        Me.txtLetsEncryptAdminEmail.Size = New System.Drawing.Size(348, 26)
        Me.txtLetsEncryptAdminEmail.TabIndex = 11
        'txtServerDomainName
        Me.TableLayoutPanel3.SetColumnSpan(Me.txtServerDomainName, 2)
        Me.txtServerDomainName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtServerDomainName.Location = New System.Drawing.Point(180, 3)
        Me.txtServerDomainName.Name = "txtServerDomainName"
        Me.txtServerDomainName.Size = New System.Drawing.Size(348, 26)
        Me.txtServerDomainName.TabIndex = 0
        'txtLELog
        Me.txtLELog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtLELog.Location = New System.Drawing.Point(534, 35)
        Me.txtLELog.Multiline = True
        Me.txtLELog.Name = "txtLELog"
        Me.TableLayoutPanel3.SetRowSpan(Me.txtLELog, 3)
        Me.txtLELog.Size = New System.Drawing.Size(348, 122)
        Me.txtLELog.TabIndex = 13
        'Label12
        Me.Label12.AutoSize = True
        Me.Label12.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label12.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label12.Location = New System.Drawing.Point(2, 32)
        Me.Label12.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(173, 32)
        Me.Label12.TabIndex = 12
        Me.Label12.Text = "Admin Email:"
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        'tlpSaveCancel
        Me.tlpSaveCancel.ColumnCount = 2
        Me.tlpSaveCancel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpSaveCancel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 152.0!))
        Me.tlpSaveCancel.Controls.Add(Me.Panel8, 0, 0)
        Me.tlpSaveCancel.Controls.Add(Me.Panel7, 1, 0)
        Me.tlpSaveCancel.Dock = System.Windows.Forms.DockStyle.Top
        Me.tlpSaveCancel.Location = New System.Drawing.Point(3, 347)
        Me.tlpSaveCancel.Name = "tlpSaveCancel"
        Me.tlpSaveCancel.RowCount = 1
        Me.tlpSaveCancel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpSaveCancel.Size = New System.Drawing.Size(891, 43)
        Me.tlpSaveCancel.TabIndex = 88
        'Panel8
        Me.Panel8.Controls.Add(Me.btnSaveCertificates)
        Me.Panel8.Controls.Add(Me.lblSaveCertificates)
        Me.Panel8.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel8.Location = New System.Drawing.Point(3, 3)
        Me.Panel8.Name = "Panel8"
        Me.Panel8.Size = New System.Drawing.Size(733, 37)
        Me.Panel8.TabIndex = 1
        'btnSaveCertificates
        Me.btnSaveCertificates.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSaveCertificates.Enabled = False
        Me.btnSaveCertificates.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.btnSaveCertificates.Location = New System.Drawing.Point(575, 3)
        Me.btnSaveCertificates.Name = "btnSaveCertificates"
        Me.btnSaveCertificates.Size = New System.Drawing.Size(155, 31)
        Me.btnSaveCertificates.TabIndex = 393
        Me.btnSaveCertificates.Text = "Save"
        Me.btnSaveCertificates.UseVisualStyleBackColor = True
        'lblSaveCertificates
        Me.lblSaveCertificates.BackColor = System.Drawing.Color.LimeGreen
        Me.lblSaveCertificates.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblSaveCertificates.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblSaveCertificates.Location = New System.Drawing.Point(572, 0)
        Me.lblSaveCertificates.Name = "lblSaveCertificates"
        Me.lblSaveCertificates.Size = New System.Drawing.Size(161, 37)
        Me.lblSaveCertificates.TabIndex = 394
        Me.lblSaveCertificates.Visible = False
        'Panel7
        Me.Panel7.Controls.Add(Me.btnCancelCertificate)
        Me.Panel7.Controls.Add(Me.lblCancelCertificates)
        Me.Panel7.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel7.Location = New System.Drawing.Point(742, 3)
        Me.Panel7.Name = "Panel7"
        Me.Panel7.Size = New System.Drawing.Size(146, 37)
        Me.Panel7.TabIndex = 0
        'btnCancelCertificate
        Me.btnCancelCertificate.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancelCertificate.Enabled = False
        Me.btnCancelCertificate.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.btnCancelCertificate.Location = New System.Drawing.Point(3, 3)
        Me.btnCancelCertificate.Name = "btnCancelCertificate"
        Me.btnCancelCertificate.Size = New System.Drawing.Size(140, 31)
        Me.btnCancelCertificate.TabIndex = 392
        Me.btnCancelCertificate.Text = "Cancel"
        Me.btnCancelCertificate.UseVisualStyleBackColor = True
        'lblCancelCertificates
        Me.lblCancelCertificates.BackColor = System.Drawing.Color.Tomato
        Me.lblCancelCertificates.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblCancelCertificates.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblCancelCertificates.Location = New System.Drawing.Point(0, 0)
        Me.lblCancelCertificates.Name = "lblCancelCertificates"
        Me.lblCancelCertificates.Size = New System.Drawing.Size(146, 37)
        Me.lblCancelCertificates.TabIndex = 393
        Me.lblCancelCertificates.Visible = False
        'grbSSL
        Me.grbSSL.Controls.Add(Me.TableLayoutPanel2)
        Me.grbSSL.Dock = System.Windows.Forms.DockStyle.Top
        Me.grbSSL.Location = New System.Drawing.Point(3, 41)
        Me.grbSSL.Name = "grbSSL"
        Me.grbSSL.Size = New System.Drawing.Size(891, 306)
        Me.grbSSL.TabIndex = 85
        Me.grbSSL.TabStop = False
        Me.grbSSL.Text = "HTTP/S Handheld Server"
        'TableLayoutPanel2
        Me.TableLayoutPanel2.ColumnCount = 4
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 19.52206!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 17.8096!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 45.87413!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.79421!))
        Me.TableLayoutPanel2.Controls.Add(Me.Label5, 0, 5)
        Me.TableLayoutPanel2.Controls.Add(Me.chkEnableSSL, 0, 1)
        Me.TableLayoutPanel2.Controls.Add(Me.Label36, 1, 1)
        Me.TableLayoutPanel2.Controls.Add(Me.txtSSLPort, 2, 1)
        Me.TableLayoutPanel2.Controls.Add(Me.txtSSLCertThumbprint, 1, 3)
        Me.TableLayoutPanel2.Controls.Add(Me.Label9, 0, 3)
        Me.TableLayoutPanel2.Controls.Add(Me.btnServerSSLCert, 3, 1)
        Me.TableLayoutPanel2.Controls.Add(Me.chkSSLWebSocket, 0, 2)
        Me.TableLayoutPanel2.Controls.Add(Me.txtWebsocketPushInterval, 2, 2)
        Me.TableLayoutPanel2.Controls.Add(Me.Label7, 1, 2)
        Me.TableLayoutPanel2.Controls.Add(Me.chkAllowHTTPWhileSSL, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.Label8, 1, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.txtHttpPort, 2, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.cboServiceHostname, 1, 5)
        Me.TableLayoutPanel2.Controls.Add(Me.Label14, 0, 4)
        Me.TableLayoutPanel2.Controls.Add(Me.txtSSLCertInfo, 1, 4)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(3, 22)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 6
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(885, 281)
        Me.TableLayoutPanel2.TabIndex = 102
        'Label5
        Me.Label5.AutoSize = True
        Me.Label5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label5.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label5.Location = New System.Drawing.Point(2, 249)
        Me.Label5.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(168, 32)
        Me.Label5.TabIndex = 106
        Me.Label5.Text = "Name/IP for Clients"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        'chkEnableSSL
        Me.chkEnableSSL.AutoSize = True
        Me.chkEnableSSL.Checked = True
        Me.chkEnableSSL.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEnableSSL.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkEnableSSL.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableSSL.Location = New System.Drawing.Point(3, 35)
        Me.chkEnableSSL.Name = "chkEnableSSL"
        Me.chkEnableSSL.Size = New System.Drawing.Size(166, 26)
        Me.chkEnableSSL.TabIndex = 0
        Me.chkEnableSSL.Text = "Enable HTTPS"
        Me.chkEnableSSL.UseVisualStyleBackColor = True
        'Label36
        Me.Label36.AutoSize = True
        Me.Label36.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label36.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label36.Location = New System.Drawing.Point(174, 32)
        Me.Label36.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label36.Name = "Label36"
        Me.Label36.Size = New System.Drawing.Size(153, 32)
        Me.Label36.TabIndex = 4
        Me.Label36.Text = "SSL Port:"
        Me.Label36.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        'txtSSLPort
        Me.txtSSLPort.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtSSLPort.Location = New System.Drawing.Point(331, 34)
        Me.txtSSLPort.Margin = New System.Windows.Forms.Padding(2)
        Me.txtSSLPort.Name = "txtSSLPort"
        Me.txtSSLPort.Size = New System.Drawing.Size(401, 26)
        Me.txtSSLPort.TabIndex = 5
        Me.txtSSLPort.Text = "30001"
        Me.txtSSLPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        'txtSSLCertThumbprint
        Me.TableLayoutPanel2.SetColumnSpan(Me.txtSSLCertThumbprint, 3)
        Me.txtSSLCertThumbprint.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtSSLCertThumbprint.Location = New System.Drawing.Point(174, 98)
        Me.txtSSLCertThumbprint.Margin = New System.Windows.Forms.Padding(2)
        Me.txtSSLCertThumbprint.Name = "txtSSLCertThumbprint"
        Me.txtSSLCertThumbprint.ReadOnly = True
        Me.txtSSLCertThumbprint.Size = New System.Drawing.Size(709, 26)
        Me.txtSSLCertThumbprint.TabIndex = 10
        Me.txtSSLCertThumbprint.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        'Label9
        Me.Label9.AutoSize = True
        Me.Label9.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label9.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label9.Location = New System.Drawing.Point(2, 96)
        Me.Label9.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(168, 32)
        Me.Label9.TabIndex = 11
        Me.Label9.Text = "SSL Cert Thumbprint"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        'btnServerSSLCert
        Me.btnServerSSLCert.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnServerSSLCert.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnServerSSLCert.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnServerSSLCert.Location = New System.Drawing.Point(737, 35)
        Me.btnServerSSLCert.Name = "btnServerSSLCert"
        Me.TableLayoutPanel2.SetRowSpan(Me.btnServerSSLCert, 2)
        Me.btnServerSSLCert.Size = New System.Drawing.Size(145, 58)
        Me.btnServerSSLCert.TabIndex = 4
        Me.btnServerSSLCert.Text = "Set Certificate"
        Me.btnServerSSLCert.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnServerSSLCert.UseVisualStyleBackColor = True
        'chkSSLWebSocket
        Me.chkSSLWebSocket.AutoSize = True
        Me.chkSSLWebSocket.Checked = True
        Me.chkSSLWebSocket.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSSLWebSocket.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkSSLWebSocket.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkSSLWebSocket.Location = New System.Drawing.Point(3, 67)
        Me.chkSSLWebSocket.Name = "chkSSLWebSocket"
        Me.chkSSLWebSocket.Size = New System.Drawing.Size(166, 26)
        Me.chkSSLWebSocket.TabIndex = 7
        Me.chkSSLWebSocket.Text = "SSL Websocket"
        Me.chkSSLWebSocket.UseVisualStyleBackColor = True
        'txtWebsocketPushInterval
        Me.txtWebsocketPushInterval.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtWebsocketPushInterval.Location = New System.Drawing.Point(331, 66)
        Me.txtWebsocketPushInterval.Margin = New System.Windows.Forms.Padding(2)
        Me.txtWebsocketPushInterval.Name = "txtWebsocketPushInterval"
        Me.txtWebsocketPushInterval.Size = New System.Drawing.Size(401, 26)
        Me.txtWebsocketPushInterval.TabIndex = 9
        Me.txtWebsocketPushInterval.Text = "5000"
        Me.txtWebsocketPushInterval.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        'Label7
        Me.Label7.AutoSize = True
        Me.Label7.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label7.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label7.Location = New System.Drawing.Point(174, 64)
        Me.Label7.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(153, 32)
        Me.Label7.TabIndex = 8
        Me.Label7.Text = "Push Interval(ms):"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        'chkAllowHTTPWhileSSL
        Me.chkAllowHTTPWhileSSL.AutoSize = True
        Me.chkAllowHTTPWhileSSL.Checked = True
        Me.chkAllowHTTPWhileSSL.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAllowHTTPWhileSSL.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkAllowHTTPWhileSSL.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkAllowHTTPWhileSSL.Location = New System.Drawing.Point(3, 3)
        Me.chkAllowHTTPWhileSSL.Name = "chkAllowHTTPWhileSSL"
        Me.chkAllowHTTPWhileSSL.Size = New System.Drawing.Size(166, 26)
        Me.chkAllowHTTPWhileSSL.TabIndex = 102
        Me.chkAllowHTTPWhileSSL.Text = "HTTP w/ SSL"
        Me.chkAllowHTTPWhileSSL.UseVisualStyleBackColor = True
        'Label8
        Me.Label8.AutoSize = True
        Me.Label8.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label8.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label8.Location = New System.Drawing.Point(174, 0)
        Me.Label8.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(153, 32)
        Me.Label8.TabIndex = 103
        Me.Label8.Text = "HTTP Port:"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        'txtHttpPort
        Me.txtHttpPort.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtHttpPort.Location = New System.Drawing.Point(331, 2)
        Me.txtHttpPort.Margin = New System.Windows.Forms.Padding(2)
        Me.txtHttpPort.Name = "txtHttpPort"
        Me.txtHttpPort.Size = New System.Drawing.Size(401, 26)
        Me.txtHttpPort.TabIndex = 104
        Me.txtHttpPort.Text = "30000"
        Me.txtHttpPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        'cboServiceHostname
        Me.TableLayoutPanel2.SetColumnSpan(Me.cboServiceHostname, 3)
        Me.cboServiceHostname.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cboServiceHostname.FormattingEnabled = True
        Me.cboServiceHostname.Location = New System.Drawing.Point(175, 252)
        Me.cboServiceHostname.Name = "cboServiceHostname"
        Me.cboServiceHostname.Size = New System.Drawing.Size(707, 26)
        Me.cboServiceHostname.TabIndex = 105
        'Label14
        Me.Label14.AutoSize = True
        Me.Label14.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label14.Location = New System.Drawing.Point(3, 128)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(166, 121)
        Me.Label14.TabIndex = 107
        Me.Label14.Text = "SSL Cert Info"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        'txtSSLCertInfo
        Me.TableLayoutPanel2.SetColumnSpan(Me.txtSSLCertInfo, 3)
        Me.txtSSLCertInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtSSLCertInfo.Location = New System.Drawing.Point(175, 131)
        Me.txtSSLCertInfo.Multiline = True
        Me.txtSSLCertInfo.Name = "txtSSLCertInfo"
        Me.txtSSLCertInfo.ReadOnly = True
        Me.txtSSLCertInfo.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtSSLCertInfo.Size = New System.Drawing.Size(707, 115)
        Me.txtSSLCertInfo.TabIndex = 108
        'TableLayoutPanel4
        Me.TableLayoutPanel4.ColumnCount = 4
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 180.0!))
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 180.0!))
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 180.0!))
        Me.TableLayoutPanel4.Controls.Add(Me.btnCreateCertificate, 3, 0)
        Me.TableLayoutPanel4.Controls.Add(Me.lblCertificateExists, 0, 0)
        Me.TableLayoutPanel4.Controls.Add(Me.btnCheckCertificate, 1, 0)
        Me.TableLayoutPanel4.Controls.Add(Me.btnSetServiceCertFromStore, 2, 0)
        Me.TableLayoutPanel4.Dock = System.Windows.Forms.DockStyle.Top
        Me.TableLayoutPanel4.Location = New System.Drawing.Point(3, 3)
        Me.TableLayoutPanel4.Name = "TableLayoutPanel4"
        Me.TableLayoutPanel4.RowCount = 1
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel4.Size = New System.Drawing.Size(891, 38)
        Me.TableLayoutPanel4.TabIndex = 87
        'lblCertificateExists
        Me.lblCertificateExists.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblCertificateExists.ContextMenuStrip = Me.cmsSetDBVersion
        Me.lblCertificateExists.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblCertificateExists.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.lblCertificateExists.Location = New System.Drawing.Point(4, 0)
        Me.lblCertificateExists.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCertificateExists.Name = "lblCertificateExists"
        Me.lblCertificateExists.Size = New System.Drawing.Size(343, 38)
        Me.lblCertificateExists.TabIndex = 81
        Me.lblCertificateExists.Text = "Client Certificate Exists"
        'btnSetServiceCertFromStore
        Me.btnSetServiceCertFromStore.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnSetServiceCertFromStore.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.btnSetServiceCertFromStore.Location = New System.Drawing.Point(534, 3)
        Me.btnSetServiceCertFromStore.Name = "btnSetServiceCertFromStore"
        Me.btnSetServiceCertFromStore.Size = New System.Drawing.Size(174, 32)
        Me.btnSetServiceCertFromStore.TabIndex = 85
        Me.btnSetServiceCertFromStore.Text = "Set From Store"
        Me.btnSetServiceCertFromStore.UseVisualStyleBackColor = True
        'tabWebSetup
        Me.tabWebSetup.Controls.Add(Me.spWebSetup)
        Me.tabWebSetup.Location = New System.Drawing.Point(4, 27)
        Me.tabWebSetup.Name = "tabWebSetup"
        Me.tabWebSetup.Size = New System.Drawing.Size(897, 565)
        Me.tabWebSetup.TabIndex = 2
        Me.tabWebSetup.Text = "Web"
        Me.tabWebSetup.UseVisualStyleBackColor = True
        'spWebSetup
        Me.spWebSetup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.spWebSetup.Location = New System.Drawing.Point(0, 0)
        Me.spWebSetup.Name = "spWebSetup"
        Me.spWebSetup.Orientation = System.Windows.Forms.Orientation.Horizontal
        'spWebSetup.Panel1
        Me.spWebSetup.Panel1.Controls.Add(Me.pnlEnv)
        'spWebSetup.Panel2
        Me.spWebSetup.Panel2.Controls.Add(Me.pnlNginx)
        Me.spWebSetup.Size = New System.Drawing.Size(897, 565)
        Me.spWebSetup.SplitterDistance = 339
        Me.spWebSetup.SplitterWidth = 8
        Me.spWebSetup.TabIndex = 56
        'pnlEnv
        Me.pnlEnv.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlEnv.Controls.Add(Me.tlpEnv)
        Me.pnlEnv.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlEnv.Location = New System.Drawing.Point(0, 0)
        Me.pnlEnv.Name = "pnlEnv"
        Me.pnlEnv.Size = New System.Drawing.Size(897, 339)
        Me.pnlEnv.TabIndex = 52
        'tlpEnv
        Me.tlpEnv.ColumnCount = 3
        Me.tlpEnv.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 124.0!))
        Me.tlpEnv.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpEnv.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 220.0!))
        Me.tlpEnv.Controls.Add(Me.lblWebPathError, 0, 1)
        Me.tlpEnv.Controls.Add(Me.dgvEnv, 0, 2)
        Me.tlpEnv.Controls.Add(Me.btnBrowseEnv, 2, 0)
        Me.tlpEnv.Controls.Add(Me.Label4, 0, 0)
        Me.tlpEnv.Controls.Add(Me.btnReloadEnv, 2, 1)
        Me.tlpEnv.Controls.Add(Me.txtXPEWebPath, 1, 0)
        Me.tlpEnv.Controls.Add(Me.Panel1, 1, 3)
        Me.tlpEnv.Controls.Add(Me.Panel3, 2, 3)
        Me.tlpEnv.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpEnv.Location = New System.Drawing.Point(0, 0)
        Me.tlpEnv.Name = "tlpEnv"
        Me.tlpEnv.RowCount = 4
        Me.tlpEnv.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.tlpEnv.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.tlpEnv.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpEnv.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 37.0!))
        Me.tlpEnv.Size = New System.Drawing.Size(895, 337)
        Me.tlpEnv.TabIndex = 51
        'lblWebPathError
        Me.lblWebPathError.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tlpEnv.SetColumnSpan(Me.lblWebPathError, 2)
        Me.lblWebPathError.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblWebPathError.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWebPathError.ForeColor = System.Drawing.Color.Red
        Me.lblWebPathError.Location = New System.Drawing.Point(4, 32)
        Me.lblWebPathError.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblWebPathError.Name = "lblWebPathError"
        Me.lblWebPathError.Size = New System.Drawing.Size(667, 32)
        Me.lblWebPathError.TabIndex = 394
        'dgvEnv
        Me.dgvEnv.AllowUserToAddRows = False
        Me.dgvEnv.AllowUserToDeleteRows = False
        Me.dgvEnv.AllowUserToResizeRows = False
        Me.dgvEnv.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgvEnv.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvEnv.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colKey, Me.colValue})
        Me.tlpEnv.SetColumnSpan(Me.dgvEnv, 3)
        Me.dgvEnv.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvEnv.Location = New System.Drawing.Point(3, 67)
        Me.dgvEnv.MultiSelect = False
        Me.dgvEnv.Name = "dgvEnv"
        Me.dgvEnv.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.dgvEnv.Size = New System.Drawing.Size(889, 230)
        Me.dgvEnv.TabIndex = 50
        'colKey
        Me.colKey.FillWeight = 80.0!
        Me.colKey.HeaderText = "Key"
        Me.colKey.Name = "colKey"
        Me.colKey.ReadOnly = True
        'colValue
        Me.colValue.FillWeight = 120.0!
        Me.colValue.HeaderText = "Value"
        Me.colValue.Name = "colValue"
        'btnBrowseEnv
        Me.btnBrowseEnv.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnBrowseEnv.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.btnBrowseEnv.Location = New System.Drawing.Point(678, 3)
        Me.btnBrowseEnv.Name = "btnBrowseEnv"
        Me.btnBrowseEnv.Size = New System.Drawing.Size(214, 26)
        Me.btnBrowseEnv.TabIndex = 52
        Me.btnBrowseEnv.Text = "Browse Web Config"
        Me.btnBrowseEnv.UseVisualStyleBackColor = True
        'Label4
        Me.Label4.AutoSize = True
        Me.Label4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label4.Location = New System.Drawing.Point(3, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(118, 32)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "XPE Web Path:"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        'btnReloadEnv
        Me.btnReloadEnv.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnReloadEnv.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.btnReloadEnv.Location = New System.Drawing.Point(678, 35)
        Me.btnReloadEnv.Name = "btnReloadEnv"
        Me.btnReloadEnv.Size = New System.Drawing.Size(214, 26)
        Me.btnReloadEnv.TabIndex = 49
        Me.btnReloadEnv.Text = "Reload Env"
        Me.btnReloadEnv.UseVisualStyleBackColor = True
        'txtXPEWebPath
        Me.txtXPEWebPath.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtXPEWebPath.Location = New System.Drawing.Point(127, 3)
        Me.txtXPEWebPath.Name = "txtXPEWebPath"
        Me.txtXPEWebPath.Size = New System.Drawing.Size(545, 26)
        Me.txtXPEWebPath.TabIndex = 1
        Me.txtXPEWebPath.Text = "C:\XPressEntryWeb\"
        'Panel1
        Me.Panel1.Controls.Add(Me.btnSetEnv)
        Me.Panel1.Controls.Add(Me.lblHighlightSetEnv)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(127, 303)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(545, 31)
        Me.Panel1.TabIndex = 392
        'btnSetEnv
        Me.btnSetEnv.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSetEnv.Enabled = False
        Me.btnSetEnv.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.btnSetEnv.Location = New System.Drawing.Point(334, 2)
        Me.btnSetEnv.Name = "btnSetEnv"
        Me.btnSetEnv.Size = New System.Drawing.Size(208, 26)
        Me.btnSetEnv.TabIndex = 53
        Me.btnSetEnv.Text = "Set Env"
        Me.btnSetEnv.UseVisualStyleBackColor = True
        'lblHighlightSetEnv
        Me.lblHighlightSetEnv.BackColor = System.Drawing.Color.LimeGreen
        Me.lblHighlightSetEnv.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblHighlightSetEnv.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblHighlightSetEnv.Location = New System.Drawing.Point(331, 0)
        Me.lblHighlightSetEnv.Name = "lblHighlightSetEnv"
        Me.lblHighlightSetEnv.Size = New System.Drawing.Size(214, 31)
        Me.lblHighlightSetEnv.TabIndex = 391
        Me.lblHighlightSetEnv.Visible = False
        'Panel3
        Me.Panel3.Controls.Add(Me.btnCancelEnv)
        Me.Panel3.Controls.Add(Me.lblHighlightCancelEnv)
        Me.Panel3.Controls.Add(Me.Button1)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel3.Location = New System.Drawing.Point(678, 303)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(214, 31)
        Me.Panel3.TabIndex = 393
        'btnCancelEnv
        Me.btnCancelEnv.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancelEnv.Enabled = False
        Me.btnCancelEnv.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.btnCancelEnv.Location = New System.Drawing.Point(4, 2)
        Me.btnCancelEnv.Name = "btnCancelEnv"
        Me.btnCancelEnv.Size = New System.Drawing.Size(207, 26)
        Me.btnCancelEnv.TabIndex = 51
        Me.btnCancelEnv.Text = "Cancel Env"
        Me.btnCancelEnv.UseVisualStyleBackColor = True
        'lblHighlightCancelEnv
        Me.lblHighlightCancelEnv.BackColor = System.Drawing.Color.Tomato
        Me.lblHighlightCancelEnv.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblHighlightCancelEnv.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblHighlightCancelEnv.Location = New System.Drawing.Point(0, 0)
        Me.lblHighlightCancelEnv.Name = "lblHighlightCancelEnv"
        Me.lblHighlightCancelEnv.Size = New System.Drawing.Size(214, 31)
        Me.lblHighlightCancelEnv.TabIndex = 390
        Me.lblHighlightCancelEnv.Visible = False
        'Button1
        Me.Button1.Enabled = False
        Me.Button1.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.Button1.Location = New System.Drawing.Point(362, 2)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(180, 29)
        Me.Button1.TabIndex = 53
        Me.Button1.Text = "Set Env"
        Me.Button1.UseVisualStyleBackColor = True
        'pnlNginx
        Me.pnlNginx.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlNginx.Controls.Add(Me.tlpNginxAdvanced)
        Me.pnlNginx.Controls.Add(Me.tlpNginx)
        Me.pnlNginx.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlNginx.Location = New System.Drawing.Point(0, 0)
        Me.pnlNginx.Name = "pnlNginx"
        Me.pnlNginx.Size = New System.Drawing.Size(897, 218)
        Me.pnlNginx.TabIndex = 86
        'tlpNginxAdvanced
        Me.tlpNginxAdvanced.ColumnCount = 3
        Me.tlpNginxAdvanced.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 124.0!))
        Me.tlpNginxAdvanced.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpNginxAdvanced.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 220.0!))
        Me.tlpNginxAdvanced.Controls.Add(Me.Panel4, 2, 1)
        Me.tlpNginxAdvanced.Controls.Add(Me.Panel5, 1, 1)
        Me.tlpNginxAdvanced.Controls.Add(Me.Panel6, 0, 0)
        Me.tlpNginxAdvanced.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpNginxAdvanced.Location = New System.Drawing.Point(0, 32)
        Me.tlpNginxAdvanced.Name = "tlpNginxAdvanced"
        Me.tlpNginxAdvanced.RowCount = 2
        Me.tlpNginxAdvanced.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpNginxAdvanced.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 37.0!))
        Me.tlpNginxAdvanced.Size = New System.Drawing.Size(895, 184)
        Me.tlpNginxAdvanced.TabIndex = 55
        'Panel4
        Me.Panel4.Controls.Add(Me.btnCancelNginx)
        Me.Panel4.Controls.Add(Me.lblHighlightCancelNginx)
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel4.Location = New System.Drawing.Point(678, 150)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(214, 31)
        Me.Panel4.TabIndex = 56
        'btnCancelNginx
        Me.btnCancelNginx.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancelNginx.Enabled = False
        Me.btnCancelNginx.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.btnCancelNginx.Location = New System.Drawing.Point(4, 2)
        Me.btnCancelNginx.Name = "btnCancelNginx"
        Me.btnCancelNginx.Size = New System.Drawing.Size(206, 26)
        Me.btnCancelNginx.TabIndex = 54
        Me.btnCancelNginx.Text = "Cancel Nginx Config"
        Me.btnCancelNginx.UseVisualStyleBackColor = True
        'lblHighlightCancelNginx
        Me.lblHighlightCancelNginx.BackColor = System.Drawing.Color.Tomato
        Me.lblHighlightCancelNginx.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblHighlightCancelNginx.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblHighlightCancelNginx.Location = New System.Drawing.Point(0, 0)
        Me.lblHighlightCancelNginx.Name = "lblHighlightCancelNginx"
        Me.lblHighlightCancelNginx.Size = New System.Drawing.Size(214, 31)
        Me.lblHighlightCancelNginx.TabIndex = 391
        Me.lblHighlightCancelNginx.Visible = False
        'Panel5
        Me.Panel5.Controls.Add(Me.btnSetNginx)
        Me.Panel5.Controls.Add(Me.lblHighlightSetNginx)
        Me.Panel5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel5.Location = New System.Drawing.Point(127, 150)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(545, 31)
        Me.Panel5.TabIndex = 57
        'btnSetNginx
        Me.btnSetNginx.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSetNginx.Enabled = False
        Me.btnSetNginx.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.btnSetNginx.Location = New System.Drawing.Point(334, 2)
        Me.btnSetNginx.Name = "btnSetNginx"
        Me.btnSetNginx.Size = New System.Drawing.Size(208, 26)
        Me.btnSetNginx.TabIndex = 55
        Me.btnSetNginx.Text = "Set Nginx Config"
        Me.btnSetNginx.UseVisualStyleBackColor = True
        'lblHighlightSetNginx
        Me.lblHighlightSetNginx.BackColor = System.Drawing.Color.LimeGreen
        Me.lblHighlightSetNginx.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblHighlightSetNginx.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblHighlightSetNginx.Location = New System.Drawing.Point(331, 0)
        Me.lblHighlightSetNginx.Name = "lblHighlightSetNginx"
        Me.lblHighlightSetNginx.Size = New System.Drawing.Size(214, 31)
        Me.lblHighlightSetNginx.TabIndex = 392
        Me.lblHighlightSetNginx.Visible = False
        'Panel6
        Me.tlpNginxAdvanced.SetColumnSpan(Me.Panel6, 3)
        Me.Panel6.Controls.Add(Me.pnlNginxEasy)
        Me.Panel6.Controls.Add(Me.txtNginxConf)
        Me.Panel6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel6.Location = New System.Drawing.Point(3, 3)
        Me.Panel6.Name = "Panel6"
        Me.Panel6.Size = New System.Drawing.Size(889, 141)
        Me.Panel6.TabIndex = 58
        'pnlNginxEasy
        Me.pnlNginxEasy.Controls.Add(Me.txtNginxCertificateKeyPath)
        Me.pnlNginxEasy.Controls.Add(Me.txtNginxCertificatePath)
        Me.pnlNginxEasy.Controls.Add(Me.chkAllowHttp)
        Me.pnlNginxEasy.Controls.Add(Me.chkUseHttps)
        Me.pnlNginxEasy.Controls.Add(Me.btnSetNginxCertificate)
        Me.pnlNginxEasy.Controls.Add(Me.nudSSLPort)
        Me.pnlNginxEasy.Controls.Add(Me.lblHTTPPort)
        Me.pnlNginxEasy.Controls.Add(Me.nudHTTPPort)
        Me.pnlNginxEasy.Controls.Add(Me.lblSSLPort)
        Me.pnlNginxEasy.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlNginxEasy.Location = New System.Drawing.Point(0, 0)
        Me.pnlNginxEasy.Name = "pnlNginxEasy"
        Me.pnlNginxEasy.Size = New System.Drawing.Size(889, 141)
        Me.pnlNginxEasy.TabIndex = 8
        'txtNginxCertificateKeyPath
        Me.txtNginxCertificateKeyPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtNginxCertificateKeyPath.Location = New System.Drawing.Point(313, 109)
        Me.txtNginxCertificateKeyPath.Name = "txtNginxCertificateKeyPath"
        Me.txtNginxCertificateKeyPath.Size = New System.Drawing.Size(564, 26)
        Me.txtNginxCertificateKeyPath.TabIndex = 8
        Me.txtNginxCertificateKeyPath.Visible = False
        'txtNginxCertificatePath
        Me.txtNginxCertificatePath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtNginxCertificatePath.Location = New System.Drawing.Point(313, 76)
        Me.txtNginxCertificatePath.Name = "txtNginxCertificatePath"
        Me.txtNginxCertificatePath.Size = New System.Drawing.Size(564, 26)
        Me.txtNginxCertificatePath.TabIndex = 7
        Me.txtNginxCertificatePath.Visible = False
        'chkAllowHttp
        Me.chkAllowHttp.AutoSize = True
        Me.chkAllowHttp.Location = New System.Drawing.Point(24, 9)
        Me.chkAllowHttp.Name = "chkAllowHttp"
        Me.chkAllowHttp.Size = New System.Drawing.Size(96, 22)
        Me.chkAllowHttp.TabIndex = 6
        Me.chkAllowHttp.Text = "Allow Http"
        Me.chkAllowHttp.UseVisualStyleBackColor = True
        'chkUseHttps
        Me.chkUseHttps.AutoSize = True
        Me.chkUseHttps.Location = New System.Drawing.Point(10, 78)
        Me.chkUseHttps.Name = "chkUseHttps"
        Me.chkUseHttps.Size = New System.Drawing.Size(110, 22)
        Me.chkUseHttps.TabIndex = 0
        Me.chkUseHttps.Text = "Use HTTPS"
        Me.chkUseHttps.UseVisualStyleBackColor = True
        'btnSetNginxCertificate
        Me.btnSetNginxCertificate.Location = New System.Drawing.Point(126, 73)
        Me.btnSetNginxCertificate.Name = "btnSetNginxCertificate"
        Me.btnSetNginxCertificate.Size = New System.Drawing.Size(181, 31)
        Me.btnSetNginxCertificate.TabIndex = 1
        Me.btnSetNginxCertificate.Text = "Set SSL Certificate"
        Me.btnSetNginxCertificate.UseVisualStyleBackColor = True
        Me.btnSetNginxCertificate.Visible = False
        'nudSSLPort
        Me.nudSSLPort.Location = New System.Drawing.Point(127, 110)
        Me.nudSSLPort.Maximum = New Decimal(New Integer() {10000000, 0, 0, 0})
        Me.nudSSLPort.Name = "nudSSLPort"
        Me.nudSSLPort.Size = New System.Drawing.Size(180, 26)
        Me.nudSSLPort.TabIndex = 5
        Me.nudSSLPort.Value = New Decimal(New Integer() {443, 0, 0, 0})
        Me.nudSSLPort.Visible = False
        'lblHTTPPort
        Me.lblHTTPPort.AutoSize = True
        Me.lblHTTPPort.Location = New System.Drawing.Point(39, 43)
        Me.lblHTTPPort.Name = "lblHTTPPort"
        Me.lblHTTPPort.Size = New System.Drawing.Size(81, 18)
        Me.lblHTTPPort.TabIndex = 2
        Me.lblHTTPPort.Text = "HTTP Port"
        'nudHTTPPort
        Me.nudHTTPPort.Location = New System.Drawing.Point(126, 41)
        Me.nudHTTPPort.Maximum = New Decimal(New Integer() {10000000, 0, 0, 0})
        Me.nudHTTPPort.Name = "nudHTTPPort"
        Me.nudHTTPPort.Size = New System.Drawing.Size(181, 26)
        Me.nudHTTPPort.TabIndex = 4
        Me.nudHTTPPort.Value = New Decimal(New Integer() {80, 0, 0, 0})
        'lblSSLPort
        Me.lblSSLPort.AutoSize = True
        Me.lblSSLPort.Location = New System.Drawing.Point(49, 112)
        Me.lblSSLPort.Name = "lblSSLPort"
        Me.lblSSLPort.Size = New System.Drawing.Size(71, 18)
        Me.lblSSLPort.TabIndex = 3
        Me.lblSSLPort.Text = "SSL Port"
        Me.lblSSLPort.Visible = False
        'txtNginxConf
        Me.txtNginxConf.Location = New System.Drawing.Point(721, 75)
        Me.txtNginxConf.Multiline = True
        Me.txtNginxConf.Name = "txtNginxConf"
        Me.txtNginxConf.Size = New System.Drawing.Size(100, 20)
        Me.txtNginxConf.TabIndex = 7
        Me.txtNginxConf.Visible = False
        'tlpNginx
        Me.tlpNginx.ColumnCount = 3
        Me.tlpNginx.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 124.0!))
        Me.tlpNginx.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpNginx.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 220.0!))
        Me.tlpNginx.Controls.Add(Me.Label6, 0, 0)
        Me.tlpNginx.Dock = System.Windows.Forms.DockStyle.Top
        Me.tlpNginx.Location = New System.Drawing.Point(0, 0)
        Me.tlpNginx.Name = "tlpNginx"
        Me.tlpNginx.RowCount = 1
        Me.tlpNginx.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.tlpNginx.Size = New System.Drawing.Size(895, 32)
        Me.tlpNginx.TabIndex = 54
        'Label6
        Me.Label6.AutoSize = True
        Me.Label6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label6.Location = New System.Drawing.Point(3, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(118, 32)
        Me.Label6.TabIndex = 52
        Me.Label6.Text = "Nginx Config"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        'tmrWebServiceStatus
        Me.tmrWebServiceStatus.Interval = 500
        'cboEventSource
        Me.cboEventSource.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboEventSource.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboEventSource.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.cboEventSource.FormattingEnabled = True
        Me.cboEventSource.Items.AddRange(New Object() {"All", "XPressEntry", "Web Console"})
        Me.cboEventSource.Location = New System.Drawing.Point(252, 7)
        Me.cboEventSource.Name = "cboEventSource"
        Me.cboEventSource.Size = New System.Drawing.Size(156, 24)
        Me.cboEventSource.TabIndex = 81
        'frmMainDatabaseTool
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 18.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(905, 680)
        Me.Controls.Add(Me.tcConfigTool)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "frmMainDatabaseTool"
        Me.Text = "XPressEntry Config Tool"
        Me.cmsSetDBVersion.ResumeLayout(False)
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.pnlOutput.ResumeLayout(False)
        Me.pnlOutput.PerformLayout()
        Me.scEvents.Panel1.ResumeLayout(False)
        Me.scEvents.Panel2.ResumeLayout(False)
        Me.scEvents.Panel2.PerformLayout()
        CType(Me.scEvents, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scEvents.ResumeLayout(False)
        Me.tlpMain.ResumeLayout(False)
        Me.pnlSetDatabaseConnection.ResumeLayout(False)
        CType(Me.picSetDatabaseStatusError, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlServiceIsRunning.ResumeLayout(False)
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlCurrentDatabaseUserHasPermissions.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlDatabaseVersionUpToDate.ResumeLayout(False)
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel2.ResumeLayout(False)
        Me.pnlWebServiceIsRunning.ResumeLayout(False)
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.tcConfigTool.ResumeLayout(False)
        Me.tabServices.ResumeLayout(False)
        Me.tabCertificates.ResumeLayout(False)
        Me.grbLetsEncrypt.ResumeLayout(False)
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.TableLayoutPanel3.PerformLayout()
        CType(Me.nudRenewalInterval, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tlpSaveCancel.ResumeLayout(False)
        Me.Panel8.ResumeLayout(False)
        Me.Panel7.ResumeLayout(False)
        Me.grbSSL.ResumeLayout(False)
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel2.PerformLayout()
        Me.TableLayoutPanel4.ResumeLayout(False)
        Me.tabWebSetup.ResumeLayout(False)
        Me.spWebSetup.Panel1.ResumeLayout(False)
        Me.spWebSetup.Panel2.ResumeLayout(False)
        CType(Me.spWebSetup, System.ComponentModel.ISupportInitialize).EndInit()
        Me.spWebSetup.ResumeLayout(False)
        Me.pnlEnv.ResumeLayout(False)
        Me.tlpEnv.ResumeLayout(False)
        Me.tlpEnv.PerformLayout()
        CType(Me.dgvEnv, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.pnlNginx.ResumeLayout(False)
        Me.tlpNginxAdvanced.ResumeLayout(False)
        Me.Panel4.ResumeLayout(False)
        Me.Panel5.ResumeLayout(False)
        Me.Panel6.ResumeLayout(False)
        Me.Panel6.PerformLayout()
        Me.pnlNginxEasy.ResumeLayout(False)
        Me.pnlNginxEasy.PerformLayout()
        CType(Me.nudSSLPort, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudHTTPPort, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tlpNginx.ResumeLayout(False)
        Me.tlpNginx.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
