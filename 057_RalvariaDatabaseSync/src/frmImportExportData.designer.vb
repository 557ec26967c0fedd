Partial Class frmImportExportData
    Inherits Ralvaria.Forms.frmRTLBase

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmImportExportData))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.spltConImportExport = New System.Windows.Forms.SplitContainer()
        Me.grbSelectImport = New System.Windows.Forms.GroupBox()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.pnlImportExport = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel5 = New System.Windows.Forms.TableLayoutPanel()
        Me.dgvDSTest = New System.Windows.Forms.DataGridView()
        Me.txtStartupImportConnectionString = New System.Windows.Forms.TextBox()
        Me.Label68 = New System.Windows.Forms.Label()
        Me.Label66 = New System.Windows.Forms.Label()
        Me.Panel8 = New System.Windows.Forms.Panel()
        Me.txtTestQuerySQL = New System.Windows.Forms.TextBox()
        Me.Label67 = New System.Windows.Forms.Label()
        Me.btnRunTestQuery = New System.Windows.Forms.Button()
        Me.FlowLayoutPanel3 = New System.Windows.Forms.FlowLayoutPanel()
        Me.btnSetStartupImportInterval = New System.Windows.Forms.Button()
        Me.txtStartupInterval = New System.Windows.Forms.TextBox()
        Me.FlowLayoutPanel4 = New System.Windows.Forms.FlowLayoutPanel()
        Me.lblConnectionStringHeader = New System.Windows.Forms.Label()
        Me.cboStartupDataType = New System.Windows.Forms.ComboBox()
        Me.btnSetODBC = New System.Windows.Forms.Button()
        Me.txtDSName = New System.Windows.Forms.TextBox()
        Me.FlowLayoutPanel2 = New System.Windows.Forms.FlowLayoutPanel()
        Me.chkDSRunAsActivitySync = New System.Windows.Forms.CheckBox()
        Me.chkDSRunAtStart = New System.Windows.Forms.CheckBox()
        Me.chkDSImportEnabled = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel6 = New System.Windows.Forms.TableLayoutPanel()
        Me.FlowLayoutPanel5 = New System.Windows.Forms.FlowLayoutPanel()
        Me.btnDSMoveUp = New System.Windows.Forms.Button()
        Me.btnDSMoveDown = New System.Windows.Forms.Button()
        Me.lstExistingImportDataSources = New System.Windows.Forms.ListBox()
        Me.DataSourceMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CopyDataSourceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RemoveDSToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Label65 = New System.Windows.Forms.Label()
        Me.Panel9 = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.btnSaveDS = New System.Windows.Forms.Button()
        Me.btnExecuteAllDSImport = New System.Windows.Forms.Button()
        Me.btnExecuteDSImport = New System.Windows.Forms.Button()
        Me.btnCancelSaveDS = New System.Windows.Forms.Button()
        Me.btnDeleteDS = New System.Windows.Forms.Button()
        Me.btnAddDS = New System.Windows.Forms.Button()
        Me.pnlData = New System.Windows.Forms.Panel()
        Me.grbSpecificImport = New System.Windows.Forms.GroupBox()
        Me.splSpecific = New System.Windows.Forms.SplitContainer()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.rtbSyncTablePreSQL = New System.Windows.Forms.RichTextBox()
        Me.btnStartupRunPre = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel10 = New System.Windows.Forms.Panel()
        Me.cboImportTables = New System.Windows.Forms.ComboBox()
        Me.btnAddTable = New System.Windows.Forms.Button()
        Me.Label51 = New System.Windows.Forms.Label()
        Me.lstSyncTableName = New System.Windows.Forms.ListBox()
        Me.TablesContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyDSTableToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MoveDSTableToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.tcMainSQLSelectMethod = New System.Windows.Forms.TabControl()
        Me.tabMainSelectSQL = New System.Windows.Forms.TabPage()
        Me.rtbSyncTableSelectStatement = New System.Windows.Forms.RichTextBox()
        Me.tabMainSelectLimitingSQL = New System.Windows.Forms.TabPage()
        Me.tcLimitingSQL = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.rtbLimitingSelect = New System.Windows.Forms.RichTextBox()
        Me.Label105 = New System.Windows.Forms.Label()
        Me.btnTestLimitingSQL = New System.Windows.Forms.Button()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.Label107 = New System.Windows.Forms.Label()
        Me.Label106 = New System.Windows.Forms.Label()
        Me.txtLimitingSQLReplacementDefault = New System.Windows.Forms.TextBox()
        Me.txtLimitingSQLReplacementField = New System.Windows.Forms.TextBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.rtbLimitingSelect2 = New System.Windows.Forms.RichTextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnTestLimitingSQL2 = New System.Windows.Forms.Button()
        Me.pnlTextFields2 = New System.Windows.Forms.Panel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtLimitingSQLReplacementDefault2 = New System.Windows.Forms.TextBox()
        Me.txtLimitingSQLReplacementField2 = New System.Windows.Forms.TextBox()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.rtbLimitingSelect3 = New System.Windows.Forms.RichTextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.btnTestLimitingSQL3 = New System.Windows.Forms.Button()
        Me.Panel6 = New System.Windows.Forms.Panel()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtLimitingSQLReplacementDefault3 = New System.Windows.Forms.TextBox()
        Me.txtLimitingSQLReplacementField3 = New System.Windows.Forms.TextBox()
        Me.tabMainSelectPictureFolder = New System.Windows.Forms.TabPage()
        Me.chkExistingUsersPictures = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtPictureUserField = New System.Windows.Forms.TextBox()
        Me.chkForceJPG = New System.Windows.Forms.CheckBox()
        Me.picPicturePreview = New System.Windows.Forms.PictureBox()
        Me.lblPictureFilesMessage = New System.Windows.Forms.Label()
        Me.Label79 = New System.Windows.Forms.Label()
        Me.txtPictureFileTypes = New System.Windows.Forms.TextBox()
        Me.Label78 = New System.Windows.Forms.Label()
        Me.txtPictureFileSuffix = New System.Windows.Forms.TextBox()
        Me.Label77 = New System.Windows.Forms.Label()
        Me.txtPictureFilePrefix = New System.Windows.Forms.TextBox()
        Me.chkRecursePictureSubFolders = New System.Windows.Forms.CheckBox()
        Me.Label76 = New System.Windows.Forms.Label()
        Me.btnBrowsePictureFolder = New System.Windows.Forms.Button()
        Me.txtPictureFileRootFolder = New System.Windows.Forms.TextBox()
        Me.Panel7 = New System.Windows.Forms.Panel()
        Me.btnShowSelectData = New System.Windows.Forms.Button()
        Me.chkImportingPictures = New System.Windows.Forms.CheckBox()
        Me.rtbSyncTablePostSQL = New System.Windows.Forms.RichTextBox()
        Me.dgvSourceData = New System.Windows.Forms.DataGridView()
        Me.Label44 = New System.Windows.Forms.Label()
        Me.TableLayoutPanel4 = New System.Windows.Forms.TableLayoutPanel()
        Me.btnLoadDefaultPostSQL = New System.Windows.Forms.Button()
        Me.btnStartupRunPost = New System.Windows.Forms.Button()
        Me.Panel11 = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.btnMoveUp = New System.Windows.Forms.Button()
        Me.btnMoveDown = New System.Windows.Forms.Button()
        Me.chkTableIsExport = New System.Windows.Forms.CheckBox()
        Me.chkQueryWithDataReader = New System.Windows.Forms.CheckBox()
        Me.chkDeleteMissingRecords = New System.Windows.Forms.CheckBox()
        Me.chkCheckDataToSetUpdatedAt = New System.Windows.Forms.CheckBox()
        Me.txtRecordsIDPrefix = New System.Windows.Forms.TextBox()
        Me.lblIDPrefix = New System.Windows.Forms.Label()
        Me.pnlMapping = New System.Windows.Forms.Panel()
        Me.GroupBox10 = New System.Windows.Forms.GroupBox()
        Me.Panel12 = New System.Windows.Forms.Panel()
        Me.lsvFieldMappings = New System.Windows.Forms.ListView()
        Me.chSource = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chDestination = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.FieldMappingsContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.RemoveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RemoveAllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlButtons = New System.Windows.Forms.Panel()
        Me.btnImportSelected = New System.Windows.Forms.Button()
        Me.btnRunStartupImportNow = New System.Windows.Forms.Button()
        Me.Panel13 = New System.Windows.Forms.Panel()
        Me.Label46 = New System.Windows.Forms.Label()
        Me.btnAutoMapColumns = New System.Windows.Forms.Button()
        Me.cboSourceFields = New System.Windows.Forms.ComboBox()
        Me.txtExternalIDFieldName = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnAddMapping = New System.Windows.Forms.Button()
        Me.btnAboutExternalIds = New System.Windows.Forms.Button()
        Me.Label45 = New System.Windows.Forms.Label()
        Me.cboDestinationFields = New System.Windows.Forms.ComboBox()
        Me.pnlResults = New System.Windows.Forms.Panel()
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.lblRowsReturned = New System.Windows.Forms.Label()
        Me.lblLog = New System.Windows.Forms.Label()
        Me.btnSelectImport = New System.Windows.Forms.Button()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.cmsImportExportList = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.ImportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveImportSettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LoadImportSettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        CType(Me.spltConImportExport, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.spltConImportExport.Panel1.SuspendLayout()
        Me.spltConImportExport.Panel2.SuspendLayout()
        Me.spltConImportExport.SuspendLayout()
        Me.grbSelectImport.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.pnlImportExport.SuspendLayout()
        Me.TableLayoutPanel5.SuspendLayout()
        CType(Me.dgvDSTest, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel8.SuspendLayout()
        Me.FlowLayoutPanel3.SuspendLayout()
        Me.FlowLayoutPanel4.SuspendLayout()
        Me.FlowLayoutPanel2.SuspendLayout()
        Me.TableLayoutPanel6.SuspendLayout()
        Me.FlowLayoutPanel5.SuspendLayout()
        Me.DataSourceMenuStrip.SuspendLayout()
        Me.Panel9.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.pnlData.SuspendLayout()
        Me.grbSpecificImport.SuspendLayout()
        CType(Me.splSpecific, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splSpecific.Panel1.SuspendLayout()
        Me.splSpecific.Panel2.SuspendLayout()
        Me.splSpecific.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.Panel10.SuspendLayout()
        Me.TablesContextMenuStrip.SuspendLayout()
        Me.tcMainSQLSelectMethod.SuspendLayout()
        Me.tabMainSelectSQL.SuspendLayout()
        Me.tabMainSelectLimitingSQL.SuspendLayout()
        Me.tcLimitingSQL.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.Panel5.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.pnlTextFields2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel6.SuspendLayout()
        Me.tabMainSelectPictureFolder.SuspendLayout()
        CType(Me.picPicturePreview, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel7.SuspendLayout()
        CType(Me.dgvSourceData, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel4.SuspendLayout()
        Me.Panel11.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.pnlMapping.SuspendLayout()
        Me.GroupBox10.SuspendLayout()
        Me.Panel12.SuspendLayout()
        Me.FieldMappingsContextMenuStrip.SuspendLayout()
        Me.pnlButtons.SuspendLayout()
        Me.Panel13.SuspendLayout()
        Me.pnlResults.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'spltConImportExport
        '
        resources.ApplyResources(Me.spltConImportExport, "spltConImportExport")
        Me.spltConImportExport.Name = "spltConImportExport"
        '
        'spltConImportExport.Panel1
        '
        resources.ApplyResources(Me.spltConImportExport.Panel1, "spltConImportExport.Panel1")
        Me.spltConImportExport.Panel1.Controls.Add(Me.grbSelectImport)
        Me.spltConImportExport.Panel1.Controls.Add(Me.pnlData)
        '
        'spltConImportExport.Panel2
        '
        Me.spltConImportExport.Panel2.Controls.Add(Me.pnlResults)
        '
        'grbSelectImport
        '
        Me.grbSelectImport.Controls.Add(Me.SplitContainer1)
        resources.ApplyResources(Me.grbSelectImport, "grbSelectImport")
        Me.grbSelectImport.Name = "grbSelectImport"
        Me.grbSelectImport.TabStop = False
        '
        'SplitContainer1
        '
        resources.ApplyResources(Me.SplitContainer1, "SplitContainer1")
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.pnlImportExport)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.Panel9)
        '
        'pnlImportExport
        '
        resources.ApplyResources(Me.pnlImportExport, "pnlImportExport")
        Me.pnlImportExport.Controls.Add(Me.TableLayoutPanel5)
        Me.pnlImportExport.Controls.Add(Me.TableLayoutPanel6)
        Me.pnlImportExport.Name = "pnlImportExport"
        '
        'TableLayoutPanel5
        '
        resources.ApplyResources(Me.TableLayoutPanel5, "TableLayoutPanel5")
        Me.TableLayoutPanel5.Controls.Add(Me.dgvDSTest, 0, 8)
        Me.TableLayoutPanel5.Controls.Add(Me.txtStartupImportConnectionString, 0, 6)
        Me.TableLayoutPanel5.Controls.Add(Me.Label68, 0, 3)
        Me.TableLayoutPanel5.Controls.Add(Me.Label66, 0, 0)
        Me.TableLayoutPanel5.Controls.Add(Me.Panel8, 0, 7)
        Me.TableLayoutPanel5.Controls.Add(Me.FlowLayoutPanel3, 0, 4)
        Me.TableLayoutPanel5.Controls.Add(Me.FlowLayoutPanel4, 0, 5)
        Me.TableLayoutPanel5.Controls.Add(Me.txtDSName, 0, 1)
        Me.TableLayoutPanel5.Controls.Add(Me.FlowLayoutPanel2, 0, 2)
        Me.TableLayoutPanel5.Name = "TableLayoutPanel5"
        '
        'dgvDSTest
        '
        Me.dgvDSTest.AllowUserToAddRows = False
        Me.dgvDSTest.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvDSTest.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dgvDSTest.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvDSTest.DefaultCellStyle = DataGridViewCellStyle2
        resources.ApplyResources(Me.dgvDSTest, "dgvDSTest")
        Me.dgvDSTest.Name = "dgvDSTest"
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvDSTest.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        '
        'txtStartupImportConnectionString
        '
        resources.ApplyResources(Me.txtStartupImportConnectionString, "txtStartupImportConnectionString")
        Me.txtStartupImportConnectionString.Name = "txtStartupImportConnectionString"
        '
        'Label68
        '
        resources.ApplyResources(Me.Label68, "Label68")
        Me.Label68.Name = "Label68"
        '
        'Label66
        '
        resources.ApplyResources(Me.Label66, "Label66")
        Me.Label66.Name = "Label66"
        '
        'Panel8
        '
        Me.Panel8.Controls.Add(Me.txtTestQuerySQL)
        Me.Panel8.Controls.Add(Me.Label67)
        Me.Panel8.Controls.Add(Me.btnRunTestQuery)
        resources.ApplyResources(Me.Panel8, "Panel8")
        Me.Panel8.Name = "Panel8"
        '
        'txtTestQuerySQL
        '
        resources.ApplyResources(Me.txtTestQuerySQL, "txtTestQuerySQL")
        Me.txtTestQuerySQL.Name = "txtTestQuerySQL"
        '
        'Label67
        '
        resources.ApplyResources(Me.Label67, "Label67")
        Me.Label67.Name = "Label67"
        '
        'btnRunTestQuery
        '
        resources.ApplyResources(Me.btnRunTestQuery, "btnRunTestQuery")
        Me.btnRunTestQuery.Name = "btnRunTestQuery"
        Me.btnRunTestQuery.UseVisualStyleBackColor = False
        '
        'FlowLayoutPanel3
        '
        Me.FlowLayoutPanel3.Controls.Add(Me.btnSetStartupImportInterval)
        Me.FlowLayoutPanel3.Controls.Add(Me.txtStartupInterval)
        resources.ApplyResources(Me.FlowLayoutPanel3, "FlowLayoutPanel3")
        Me.FlowLayoutPanel3.Name = "FlowLayoutPanel3"
        '
        'btnSetStartupImportInterval
        '
        resources.ApplyResources(Me.btnSetStartupImportInterval, "btnSetStartupImportInterval")
        Me.btnSetStartupImportInterval.Name = "btnSetStartupImportInterval"
        Me.btnSetStartupImportInterval.UseVisualStyleBackColor = False
        '
        'txtStartupInterval
        '
        resources.ApplyResources(Me.txtStartupInterval, "txtStartupInterval")
        Me.txtStartupInterval.Name = "txtStartupInterval"
        Me.txtStartupInterval.ReadOnly = True
        '
        'FlowLayoutPanel4
        '
        Me.FlowLayoutPanel4.Controls.Add(Me.lblConnectionStringHeader)
        Me.FlowLayoutPanel4.Controls.Add(Me.cboStartupDataType)
        Me.FlowLayoutPanel4.Controls.Add(Me.btnSetODBC)
        resources.ApplyResources(Me.FlowLayoutPanel4, "FlowLayoutPanel4")
        Me.FlowLayoutPanel4.Name = "FlowLayoutPanel4"
        '
        'lblConnectionStringHeader
        '
        resources.ApplyResources(Me.lblConnectionStringHeader, "lblConnectionStringHeader")
        Me.lblConnectionStringHeader.Name = "lblConnectionStringHeader"
        '
        'cboStartupDataType
        '
        resources.ApplyResources(Me.cboStartupDataType, "cboStartupDataType")
        Me.cboStartupDataType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboStartupDataType.FormattingEnabled = True
        Me.cboStartupDataType.Items.AddRange(New Object() {resources.GetString("cboStartupDataType.Items"), resources.GetString("cboStartupDataType.Items1"), resources.GetString("cboStartupDataType.Items2"), resources.GetString("cboStartupDataType.Items3"), resources.GetString("cboStartupDataType.Items4")})
        Me.cboStartupDataType.Name = "cboStartupDataType"
        '
        'btnSetODBC
        '
        resources.ApplyResources(Me.btnSetODBC, "btnSetODBC")
        Me.btnSetODBC.Name = "btnSetODBC"
        Me.btnSetODBC.UseVisualStyleBackColor = False
        '
        'txtDSName
        '
        resources.ApplyResources(Me.txtDSName, "txtDSName")
        Me.txtDSName.Name = "txtDSName"
        '
        'FlowLayoutPanel2
        '
        Me.FlowLayoutPanel2.Controls.Add(Me.chkDSRunAsActivitySync)
        Me.FlowLayoutPanel2.Controls.Add(Me.chkDSRunAtStart)
        Me.FlowLayoutPanel2.Controls.Add(Me.chkDSImportEnabled)
        resources.ApplyResources(Me.FlowLayoutPanel2, "FlowLayoutPanel2")
        Me.FlowLayoutPanel2.Name = "FlowLayoutPanel2"
        '
        'chkDSRunAsActivitySync
        '
        resources.ApplyResources(Me.chkDSRunAsActivitySync, "chkDSRunAsActivitySync")
        Me.chkDSRunAsActivitySync.Name = "chkDSRunAsActivitySync"
        Me.chkDSRunAsActivitySync.UseVisualStyleBackColor = True
        '
        'chkDSRunAtStart
        '
        resources.ApplyResources(Me.chkDSRunAtStart, "chkDSRunAtStart")
        Me.chkDSRunAtStart.Name = "chkDSRunAtStart"
        Me.chkDSRunAtStart.UseVisualStyleBackColor = True
        '
        'chkDSImportEnabled
        '
        resources.ApplyResources(Me.chkDSImportEnabled, "chkDSImportEnabled")
        Me.chkDSImportEnabled.Name = "chkDSImportEnabled"
        Me.chkDSImportEnabled.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel6
        '
        resources.ApplyResources(Me.TableLayoutPanel6, "TableLayoutPanel6")
        Me.TableLayoutPanel6.Controls.Add(Me.FlowLayoutPanel5, 0, 2)
        Me.TableLayoutPanel6.Controls.Add(Me.lstExistingImportDataSources, 0, 1)
        Me.TableLayoutPanel6.Controls.Add(Me.Label65, 0, 0)
        Me.TableLayoutPanel6.Name = "TableLayoutPanel6"
        '
        'FlowLayoutPanel5
        '
        Me.FlowLayoutPanel5.Controls.Add(Me.btnDSMoveUp)
        Me.FlowLayoutPanel5.Controls.Add(Me.btnDSMoveDown)
        resources.ApplyResources(Me.FlowLayoutPanel5, "FlowLayoutPanel5")
        Me.FlowLayoutPanel5.Name = "FlowLayoutPanel5"
        '
        'btnDSMoveUp
        '
        resources.ApplyResources(Me.btnDSMoveUp, "btnDSMoveUp")
        Me.btnDSMoveUp.Name = "btnDSMoveUp"
        Me.btnDSMoveUp.UseVisualStyleBackColor = False
        '
        'btnDSMoveDown
        '
        resources.ApplyResources(Me.btnDSMoveDown, "btnDSMoveDown")
        Me.btnDSMoveDown.Name = "btnDSMoveDown"
        Me.btnDSMoveDown.UseVisualStyleBackColor = False
        '
        'lstExistingImportDataSources
        '
        Me.lstExistingImportDataSources.ContextMenuStrip = Me.DataSourceMenuStrip
        resources.ApplyResources(Me.lstExistingImportDataSources, "lstExistingImportDataSources")
        Me.lstExistingImportDataSources.FormattingEnabled = True
        Me.lstExistingImportDataSources.Name = "lstExistingImportDataSources"
        '
        'DataSourceMenuStrip
        '
        Me.DataSourceMenuStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.DataSourceMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CopyDataSourceToolStripMenuItem, Me.RemoveDSToolStripMenuItem})
        Me.DataSourceMenuStrip.Name = "DataSourceMenuStrip"
        resources.ApplyResources(Me.DataSourceMenuStrip, "DataSourceMenuStrip")
        '
        'CopyDataSourceToolStripMenuItem
        '
        Me.CopyDataSourceToolStripMenuItem.Name = "CopyDataSourceToolStripMenuItem"
        resources.ApplyResources(Me.CopyDataSourceToolStripMenuItem, "CopyDataSourceToolStripMenuItem")
        '
        'RemoveDSToolStripMenuItem
        '
        Me.RemoveDSToolStripMenuItem.Name = "RemoveDSToolStripMenuItem"
        resources.ApplyResources(Me.RemoveDSToolStripMenuItem, "RemoveDSToolStripMenuItem")
        '
        'Label65
        '
        resources.ApplyResources(Me.Label65, "Label65")
        Me.Label65.Name = "Label65"
        '
        'Panel9
        '
        resources.ApplyResources(Me.Panel9, "Panel9")
        Me.Panel9.Controls.Add(Me.TableLayoutPanel2)
        Me.Panel9.Name = "Panel9"
        '
        'TableLayoutPanel2
        '
        resources.ApplyResources(Me.TableLayoutPanel2, "TableLayoutPanel2")
        Me.TableLayoutPanel2.Controls.Add(Me.btnSaveDS, 2, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.btnExecuteAllDSImport, 2, 1)
        Me.TableLayoutPanel2.Controls.Add(Me.btnExecuteDSImport, 0, 1)
        Me.TableLayoutPanel2.Controls.Add(Me.btnCancelSaveDS, 3, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.btnDeleteDS, 1, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.btnAddDS, 0, 0)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        '
        'btnSaveDS
        '
        Me.btnSaveDS.BackColor = System.Drawing.SystemColors.ButtonFace
        resources.ApplyResources(Me.btnSaveDS, "btnSaveDS")
        Me.btnSaveDS.Name = "btnSaveDS"
        Me.btnSaveDS.UseVisualStyleBackColor = False
        '
        'btnExecuteAllDSImport
        '
        Me.btnExecuteAllDSImport.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TableLayoutPanel2.SetColumnSpan(Me.btnExecuteAllDSImport, 2)
        resources.ApplyResources(Me.btnExecuteAllDSImport, "btnExecuteAllDSImport")
        Me.btnExecuteAllDSImport.Name = "btnExecuteAllDSImport"
        Me.btnExecuteAllDSImport.UseVisualStyleBackColor = False
        '
        'btnExecuteDSImport
        '
        Me.btnExecuteDSImport.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TableLayoutPanel2.SetColumnSpan(Me.btnExecuteDSImport, 2)
        resources.ApplyResources(Me.btnExecuteDSImport, "btnExecuteDSImport")
        Me.btnExecuteDSImport.Name = "btnExecuteDSImport"
        Me.btnExecuteDSImport.UseVisualStyleBackColor = False
        '
        'btnCancelSaveDS
        '
        Me.btnCancelSaveDS.BackColor = System.Drawing.SystemColors.ButtonFace
        resources.ApplyResources(Me.btnCancelSaveDS, "btnCancelSaveDS")
        Me.btnCancelSaveDS.Name = "btnCancelSaveDS"
        Me.btnCancelSaveDS.UseVisualStyleBackColor = False
        '
        'btnDeleteDS
        '
        Me.btnDeleteDS.BackColor = System.Drawing.SystemColors.ButtonFace
        resources.ApplyResources(Me.btnDeleteDS, "btnDeleteDS")
        Me.btnDeleteDS.Name = "btnDeleteDS"
        Me.btnDeleteDS.UseVisualStyleBackColor = False
        '
        'btnAddDS
        '
        Me.btnAddDS.BackColor = System.Drawing.SystemColors.ButtonFace
        resources.ApplyResources(Me.btnAddDS, "btnAddDS")
        Me.btnAddDS.Name = "btnAddDS"
        Me.btnAddDS.UseVisualStyleBackColor = False
        '
        'pnlData
        '
        resources.ApplyResources(Me.pnlData, "pnlData")
        Me.pnlData.Controls.Add(Me.grbSpecificImport)
        Me.pnlData.Name = "pnlData"
        '
        'grbSpecificImport
        '
        Me.grbSpecificImport.Controls.Add(Me.splSpecific)
        resources.ApplyResources(Me.grbSpecificImport, "grbSpecificImport")
        Me.grbSpecificImport.Name = "grbSpecificImport"
        Me.grbSpecificImport.TabStop = False
        '
        'splSpecific
        '
        resources.ApplyResources(Me.splSpecific, "splSpecific")
        Me.splSpecific.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.splSpecific.Name = "splSpecific"
        '
        'splSpecific.Panel1
        '
        resources.ApplyResources(Me.splSpecific.Panel1, "splSpecific.Panel1")
        Me.splSpecific.Panel1.Controls.Add(Me.TableLayoutPanel1)
        '
        'splSpecific.Panel2
        '
        resources.ApplyResources(Me.splSpecific.Panel2, "splSpecific.Panel2")
        Me.splSpecific.Panel2.Controls.Add(Me.pnlMapping)
        '
        'TableLayoutPanel1
        '
        resources.ApplyResources(Me.TableLayoutPanel1, "TableLayoutPanel1")
        Me.TableLayoutPanel1.Controls.Add(Me.rtbSyncTablePreSQL, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btnStartupRunPre, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Panel1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lstSyncTableName, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.tcMainSQLSelectMethod, 2, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Panel7, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.rtbSyncTablePostSQL, 2, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.dgvSourceData, 2, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.Label44, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.TableLayoutPanel4, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.Panel11, 0, 3)
        Me.TableLayoutPanel1.GrowStyle = System.Windows.Forms.TableLayoutPanelGrowStyle.FixedSize
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        '
        'rtbSyncTablePreSQL
        '
        resources.ApplyResources(Me.rtbSyncTablePreSQL, "rtbSyncTablePreSQL")
        Me.rtbSyncTablePreSQL.Name = "rtbSyncTablePreSQL"
        '
        'btnStartupRunPre
        '
        resources.ApplyResources(Me.btnStartupRunPre, "btnStartupRunPre")
        Me.btnStartupRunPre.Name = "btnStartupRunPre"
        Me.btnStartupRunPre.UseVisualStyleBackColor = False
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.Panel10)
        Me.Panel1.Controls.Add(Me.Label51)
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Name = "Panel1"
        '
        'Panel10
        '
        Me.Panel10.Controls.Add(Me.cboImportTables)
        Me.Panel10.Controls.Add(Me.btnAddTable)
        resources.ApplyResources(Me.Panel10, "Panel10")
        Me.Panel10.Name = "Panel10"
        '
        'cboImportTables
        '
        resources.ApplyResources(Me.cboImportTables, "cboImportTables")
        Me.cboImportTables.DropDownWidth = 200
        Me.cboImportTables.FormattingEnabled = True
        Me.cboImportTables.Name = "cboImportTables"
        '
        'btnAddTable
        '
        resources.ApplyResources(Me.btnAddTable, "btnAddTable")
        Me.btnAddTable.BackColor = System.Drawing.SystemColors.Control
        Me.btnAddTable.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnAddTable.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnAddTable.Name = "btnAddTable"
        Me.btnAddTable.UseVisualStyleBackColor = True
        '
        'Label51
        '
        resources.ApplyResources(Me.Label51, "Label51")
        Me.Label51.Name = "Label51"
        '
        'lstSyncTableName
        '
        Me.lstSyncTableName.ContextMenuStrip = Me.TablesContextMenuStrip
        resources.ApplyResources(Me.lstSyncTableName, "lstSyncTableName")
        Me.lstSyncTableName.FormattingEnabled = True
        Me.lstSyncTableName.Name = "lstSyncTableName"
        Me.TableLayoutPanel1.SetRowSpan(Me.lstSyncTableName, 2)
        '
        'TablesContextMenuStrip
        '
        Me.TablesContextMenuStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.TablesContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem1, Me.CopyDSTableToolStripMenuItem, Me.MoveDSTableToolStripMenuItem})
        Me.TablesContextMenuStrip.Name = "FieldMappingsContextMenuStrip"
        resources.ApplyResources(Me.TablesContextMenuStrip, "TablesContextMenuStrip")
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        resources.ApplyResources(Me.ToolStripMenuItem1, "ToolStripMenuItem1")
        '
        'CopyDSTableToolStripMenuItem
        '
        Me.CopyDSTableToolStripMenuItem.Name = "CopyDSTableToolStripMenuItem"
        resources.ApplyResources(Me.CopyDSTableToolStripMenuItem, "CopyDSTableToolStripMenuItem")
        '
        'MoveDSTableToolStripMenuItem
        '
        Me.MoveDSTableToolStripMenuItem.Name = "MoveDSTableToolStripMenuItem"
        resources.ApplyResources(Me.MoveDSTableToolStripMenuItem, "MoveDSTableToolStripMenuItem")
        '
        'tcMainSQLSelectMethod
        '
        Me.tcMainSQLSelectMethod.Controls.Add(Me.tabMainSelectSQL)
        Me.tcMainSQLSelectMethod.Controls.Add(Me.tabMainSelectLimitingSQL)
        Me.tcMainSQLSelectMethod.Controls.Add(Me.tabMainSelectPictureFolder)
        resources.ApplyResources(Me.tcMainSQLSelectMethod, "tcMainSQLSelectMethod")
        Me.tcMainSQLSelectMethod.Name = "tcMainSQLSelectMethod"
        Me.tcMainSQLSelectMethod.SelectedIndex = 0
        '
        'tabMainSelectSQL
        '
        Me.tabMainSelectSQL.Controls.Add(Me.rtbSyncTableSelectStatement)
        resources.ApplyResources(Me.tabMainSelectSQL, "tabMainSelectSQL")
        Me.tabMainSelectSQL.Name = "tabMainSelectSQL"
        Me.tabMainSelectSQL.UseVisualStyleBackColor = True
        '
        'rtbSyncTableSelectStatement
        '
        resources.ApplyResources(Me.rtbSyncTableSelectStatement, "rtbSyncTableSelectStatement")
        Me.rtbSyncTableSelectStatement.Name = "rtbSyncTableSelectStatement"
        '
        'tabMainSelectLimitingSQL
        '
        Me.tabMainSelectLimitingSQL.Controls.Add(Me.tcLimitingSQL)
        resources.ApplyResources(Me.tabMainSelectLimitingSQL, "tabMainSelectLimitingSQL")
        Me.tabMainSelectLimitingSQL.Name = "tabMainSelectLimitingSQL"
        Me.tabMainSelectLimitingSQL.UseVisualStyleBackColor = True
        '
        'tcLimitingSQL
        '
        Me.tcLimitingSQL.Controls.Add(Me.TabPage1)
        Me.tcLimitingSQL.Controls.Add(Me.TabPage2)
        Me.tcLimitingSQL.Controls.Add(Me.TabPage3)
        resources.ApplyResources(Me.tcLimitingSQL, "tcLimitingSQL")
        Me.tcLimitingSQL.Name = "tcLimitingSQL"
        Me.tcLimitingSQL.SelectedIndex = 0
        '
        'TabPage1
        '
        resources.ApplyResources(Me.TabPage1, "TabPage1")
        Me.TabPage1.Controls.Add(Me.Panel4)
        Me.TabPage1.Controls.Add(Me.Panel5)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.rtbLimitingSelect)
        Me.Panel4.Controls.Add(Me.Label105)
        Me.Panel4.Controls.Add(Me.btnTestLimitingSQL)
        resources.ApplyResources(Me.Panel4, "Panel4")
        Me.Panel4.Name = "Panel4"
        '
        'rtbLimitingSelect
        '
        resources.ApplyResources(Me.rtbLimitingSelect, "rtbLimitingSelect")
        Me.rtbLimitingSelect.Name = "rtbLimitingSelect"
        '
        'Label105
        '
        resources.ApplyResources(Me.Label105, "Label105")
        Me.Label105.Name = "Label105"
        '
        'btnTestLimitingSQL
        '
        resources.ApplyResources(Me.btnTestLimitingSQL, "btnTestLimitingSQL")
        Me.btnTestLimitingSQL.Name = "btnTestLimitingSQL"
        Me.btnTestLimitingSQL.UseVisualStyleBackColor = True
        '
        'Panel5
        '
        Me.Panel5.Controls.Add(Me.Label107)
        Me.Panel5.Controls.Add(Me.Label106)
        Me.Panel5.Controls.Add(Me.txtLimitingSQLReplacementDefault)
        Me.Panel5.Controls.Add(Me.txtLimitingSQLReplacementField)
        resources.ApplyResources(Me.Panel5, "Panel5")
        Me.Panel5.Name = "Panel5"
        '
        'Label107
        '
        resources.ApplyResources(Me.Label107, "Label107")
        Me.Label107.Name = "Label107"
        '
        'Label106
        '
        resources.ApplyResources(Me.Label106, "Label106")
        Me.Label106.Name = "Label106"
        '
        'txtLimitingSQLReplacementDefault
        '
        resources.ApplyResources(Me.txtLimitingSQLReplacementDefault, "txtLimitingSQLReplacementDefault")
        Me.txtLimitingSQLReplacementDefault.Name = "txtLimitingSQLReplacementDefault"
        '
        'txtLimitingSQLReplacementField
        '
        resources.ApplyResources(Me.txtLimitingSQLReplacementField, "txtLimitingSQLReplacementField")
        Me.txtLimitingSQLReplacementField.Name = "txtLimitingSQLReplacementField"
        '
        'TabPage2
        '
        resources.ApplyResources(Me.TabPage2, "TabPage2")
        Me.TabPage2.Controls.Add(Me.Panel2)
        Me.TabPage2.Controls.Add(Me.pnlTextFields2)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.rtbLimitingSelect2)
        Me.Panel2.Controls.Add(Me.Label4)
        Me.Panel2.Controls.Add(Me.btnTestLimitingSQL2)
        resources.ApplyResources(Me.Panel2, "Panel2")
        Me.Panel2.Name = "Panel2"
        '
        'rtbLimitingSelect2
        '
        resources.ApplyResources(Me.rtbLimitingSelect2, "rtbLimitingSelect2")
        Me.rtbLimitingSelect2.Name = "rtbLimitingSelect2"
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'btnTestLimitingSQL2
        '
        resources.ApplyResources(Me.btnTestLimitingSQL2, "btnTestLimitingSQL2")
        Me.btnTestLimitingSQL2.Name = "btnTestLimitingSQL2"
        Me.btnTestLimitingSQL2.UseVisualStyleBackColor = True
        '
        'pnlTextFields2
        '
        Me.pnlTextFields2.Controls.Add(Me.Label3)
        Me.pnlTextFields2.Controls.Add(Me.Label2)
        Me.pnlTextFields2.Controls.Add(Me.txtLimitingSQLReplacementDefault2)
        Me.pnlTextFields2.Controls.Add(Me.txtLimitingSQLReplacementField2)
        resources.ApplyResources(Me.pnlTextFields2, "pnlTextFields2")
        Me.pnlTextFields2.Name = "pnlTextFields2"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'txtLimitingSQLReplacementDefault2
        '
        resources.ApplyResources(Me.txtLimitingSQLReplacementDefault2, "txtLimitingSQLReplacementDefault2")
        Me.txtLimitingSQLReplacementDefault2.Name = "txtLimitingSQLReplacementDefault2"
        '
        'txtLimitingSQLReplacementField2
        '
        resources.ApplyResources(Me.txtLimitingSQLReplacementField2, "txtLimitingSQLReplacementField2")
        Me.txtLimitingSQLReplacementField2.Name = "txtLimitingSQLReplacementField2"
        '
        'TabPage3
        '
        resources.ApplyResources(Me.TabPage3, "TabPage3")
        Me.TabPage3.Controls.Add(Me.Panel3)
        Me.TabPage3.Controls.Add(Me.Panel6)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.rtbLimitingSelect3)
        Me.Panel3.Controls.Add(Me.Label6)
        Me.Panel3.Controls.Add(Me.btnTestLimitingSQL3)
        resources.ApplyResources(Me.Panel3, "Panel3")
        Me.Panel3.Name = "Panel3"
        '
        'rtbLimitingSelect3
        '
        resources.ApplyResources(Me.rtbLimitingSelect3, "rtbLimitingSelect3")
        Me.rtbLimitingSelect3.Name = "rtbLimitingSelect3"
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.Name = "Label6"
        '
        'btnTestLimitingSQL3
        '
        resources.ApplyResources(Me.btnTestLimitingSQL3, "btnTestLimitingSQL3")
        Me.btnTestLimitingSQL3.Name = "btnTestLimitingSQL3"
        Me.btnTestLimitingSQL3.UseVisualStyleBackColor = True
        '
        'Panel6
        '
        Me.Panel6.Controls.Add(Me.Label7)
        Me.Panel6.Controls.Add(Me.Label8)
        Me.Panel6.Controls.Add(Me.txtLimitingSQLReplacementDefault3)
        Me.Panel6.Controls.Add(Me.txtLimitingSQLReplacementField3)
        resources.ApplyResources(Me.Panel6, "Panel6")
        Me.Panel6.Name = "Panel6"
        '
        'Label7
        '
        resources.ApplyResources(Me.Label7, "Label7")
        Me.Label7.Name = "Label7"
        '
        'Label8
        '
        resources.ApplyResources(Me.Label8, "Label8")
        Me.Label8.Name = "Label8"
        '
        'txtLimitingSQLReplacementDefault3
        '
        resources.ApplyResources(Me.txtLimitingSQLReplacementDefault3, "txtLimitingSQLReplacementDefault3")
        Me.txtLimitingSQLReplacementDefault3.Name = "txtLimitingSQLReplacementDefault3"
        '
        'txtLimitingSQLReplacementField3
        '
        resources.ApplyResources(Me.txtLimitingSQLReplacementField3, "txtLimitingSQLReplacementField3")
        Me.txtLimitingSQLReplacementField3.Name = "txtLimitingSQLReplacementField3"
        '
        'tabMainSelectPictureFolder
        '
        resources.ApplyResources(Me.tabMainSelectPictureFolder, "tabMainSelectPictureFolder")
        Me.tabMainSelectPictureFolder.Controls.Add(Me.chkExistingUsersPictures)
        Me.tabMainSelectPictureFolder.Controls.Add(Me.Label5)
        Me.tabMainSelectPictureFolder.Controls.Add(Me.txtPictureUserField)
        Me.tabMainSelectPictureFolder.Controls.Add(Me.chkForceJPG)
        Me.tabMainSelectPictureFolder.Controls.Add(Me.picPicturePreview)
        Me.tabMainSelectPictureFolder.Controls.Add(Me.lblPictureFilesMessage)
        Me.tabMainSelectPictureFolder.Controls.Add(Me.Label79)
        Me.tabMainSelectPictureFolder.Controls.Add(Me.txtPictureFileTypes)
        Me.tabMainSelectPictureFolder.Controls.Add(Me.Label78)
        Me.tabMainSelectPictureFolder.Controls.Add(Me.txtPictureFileSuffix)
        Me.tabMainSelectPictureFolder.Controls.Add(Me.Label77)
        Me.tabMainSelectPictureFolder.Controls.Add(Me.txtPictureFilePrefix)
        Me.tabMainSelectPictureFolder.Controls.Add(Me.chkRecursePictureSubFolders)
        Me.tabMainSelectPictureFolder.Controls.Add(Me.Label76)
        Me.tabMainSelectPictureFolder.Controls.Add(Me.btnBrowsePictureFolder)
        Me.tabMainSelectPictureFolder.Controls.Add(Me.txtPictureFileRootFolder)
        Me.tabMainSelectPictureFolder.Name = "tabMainSelectPictureFolder"
        Me.tabMainSelectPictureFolder.UseVisualStyleBackColor = True
        '
        'chkExistingUsersPictures
        '
        resources.ApplyResources(Me.chkExistingUsersPictures, "chkExistingUsersPictures")
        Me.chkExistingUsersPictures.Name = "chkExistingUsersPictures"
        Me.chkExistingUsersPictures.UseVisualStyleBackColor = True
        '
        'Label5
        '
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.Name = "Label5"
        '
        'txtPictureUserField
        '
        resources.ApplyResources(Me.txtPictureUserField, "txtPictureUserField")
        Me.txtPictureUserField.Name = "txtPictureUserField"
        '
        'chkForceJPG
        '
        resources.ApplyResources(Me.chkForceJPG, "chkForceJPG")
        Me.chkForceJPG.Name = "chkForceJPG"
        Me.chkForceJPG.UseVisualStyleBackColor = True
        '
        'picPicturePreview
        '
        resources.ApplyResources(Me.picPicturePreview, "picPicturePreview")
        Me.picPicturePreview.Name = "picPicturePreview"
        Me.picPicturePreview.TabStop = False
        '
        'lblPictureFilesMessage
        '
        resources.ApplyResources(Me.lblPictureFilesMessage, "lblPictureFilesMessage")
        Me.lblPictureFilesMessage.Name = "lblPictureFilesMessage"
        '
        'Label79
        '
        resources.ApplyResources(Me.Label79, "Label79")
        Me.Label79.Name = "Label79"
        '
        'txtPictureFileTypes
        '
        resources.ApplyResources(Me.txtPictureFileTypes, "txtPictureFileTypes")
        Me.txtPictureFileTypes.Name = "txtPictureFileTypes"
        '
        'Label78
        '
        resources.ApplyResources(Me.Label78, "Label78")
        Me.Label78.Name = "Label78"
        '
        'txtPictureFileSuffix
        '
        resources.ApplyResources(Me.txtPictureFileSuffix, "txtPictureFileSuffix")
        Me.txtPictureFileSuffix.Name = "txtPictureFileSuffix"
        '
        'Label77
        '
        resources.ApplyResources(Me.Label77, "Label77")
        Me.Label77.Name = "Label77"
        '
        'txtPictureFilePrefix
        '
        resources.ApplyResources(Me.txtPictureFilePrefix, "txtPictureFilePrefix")
        Me.txtPictureFilePrefix.Name = "txtPictureFilePrefix"
        '
        'chkRecursePictureSubFolders
        '
        resources.ApplyResources(Me.chkRecursePictureSubFolders, "chkRecursePictureSubFolders")
        Me.chkRecursePictureSubFolders.Name = "chkRecursePictureSubFolders"
        Me.chkRecursePictureSubFolders.UseVisualStyleBackColor = True
        '
        'Label76
        '
        resources.ApplyResources(Me.Label76, "Label76")
        Me.Label76.Name = "Label76"
        '
        'btnBrowsePictureFolder
        '
        resources.ApplyResources(Me.btnBrowsePictureFolder, "btnBrowsePictureFolder")
        Me.btnBrowsePictureFolder.Name = "btnBrowsePictureFolder"
        Me.btnBrowsePictureFolder.UseVisualStyleBackColor = True
        '
        'txtPictureFileRootFolder
        '
        resources.ApplyResources(Me.txtPictureFileRootFolder, "txtPictureFileRootFolder")
        Me.txtPictureFileRootFolder.Name = "txtPictureFileRootFolder"
        '
        'Panel7
        '
        Me.Panel7.Controls.Add(Me.btnShowSelectData)
        Me.Panel7.Controls.Add(Me.chkImportingPictures)
        resources.ApplyResources(Me.Panel7, "Panel7")
        Me.Panel7.Name = "Panel7"
        '
        'btnShowSelectData
        '
        resources.ApplyResources(Me.btnShowSelectData, "btnShowSelectData")
        Me.btnShowSelectData.Name = "btnShowSelectData"
        Me.btnShowSelectData.UseVisualStyleBackColor = False
        '
        'chkImportingPictures
        '
        resources.ApplyResources(Me.chkImportingPictures, "chkImportingPictures")
        Me.chkImportingPictures.Name = "chkImportingPictures"
        Me.chkImportingPictures.UseVisualStyleBackColor = True
        '
        'rtbSyncTablePostSQL
        '
        resources.ApplyResources(Me.rtbSyncTablePostSQL, "rtbSyncTablePostSQL")
        Me.rtbSyncTablePostSQL.Name = "rtbSyncTablePostSQL"
        '
        'dgvSourceData
        '
        Me.dgvSourceData.AllowUserToAddRows = False
        Me.dgvSourceData.AllowUserToDeleteRows = False
        Me.dgvSourceData.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        resources.ApplyResources(Me.dgvSourceData, "dgvSourceData")
        Me.dgvSourceData.Name = "dgvSourceData"
        '
        'Label44
        '
        resources.ApplyResources(Me.Label44, "Label44")
        Me.Label44.Name = "Label44"
        '
        'TableLayoutPanel4
        '
        resources.ApplyResources(Me.TableLayoutPanel4, "TableLayoutPanel4")
        Me.TableLayoutPanel4.Controls.Add(Me.btnLoadDefaultPostSQL, 0, 1)
        Me.TableLayoutPanel4.Controls.Add(Me.btnStartupRunPost, 0, 0)
        Me.TableLayoutPanel4.Name = "TableLayoutPanel4"
        '
        'btnLoadDefaultPostSQL
        '
        resources.ApplyResources(Me.btnLoadDefaultPostSQL, "btnLoadDefaultPostSQL")
        Me.btnLoadDefaultPostSQL.Name = "btnLoadDefaultPostSQL"
        Me.btnLoadDefaultPostSQL.UseVisualStyleBackColor = True
        '
        'btnStartupRunPost
        '
        resources.ApplyResources(Me.btnStartupRunPost, "btnStartupRunPost")
        Me.btnStartupRunPost.Name = "btnStartupRunPost"
        Me.btnStartupRunPost.UseVisualStyleBackColor = False
        '
        'Panel11
        '
        resources.ApplyResources(Me.Panel11, "Panel11")
        Me.Panel11.Controls.Add(Me.TableLayoutPanel3)
        Me.Panel11.Name = "Panel11"
        '
        'TableLayoutPanel3
        '
        resources.ApplyResources(Me.TableLayoutPanel3, "TableLayoutPanel3")
        Me.TableLayoutPanel3.Controls.Add(Me.FlowLayoutPanel1, 0, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.chkTableIsExport, 0, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.chkQueryWithDataReader, 0, 2)
        Me.TableLayoutPanel3.Controls.Add(Me.chkDeleteMissingRecords, 0, 4)
        Me.TableLayoutPanel3.Controls.Add(Me.chkCheckDataToSetUpdatedAt, 0, 3)
        Me.TableLayoutPanel3.Controls.Add(Me.txtRecordsIDPrefix, 0, 6)
        Me.TableLayoutPanel3.Controls.Add(Me.lblIDPrefix, 0, 5)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.btnMoveUp)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnMoveDown)
        resources.ApplyResources(Me.FlowLayoutPanel1, "FlowLayoutPanel1")
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        '
        'btnMoveUp
        '
        resources.ApplyResources(Me.btnMoveUp, "btnMoveUp")
        Me.btnMoveUp.Name = "btnMoveUp"
        Me.btnMoveUp.UseVisualStyleBackColor = False
        '
        'btnMoveDown
        '
        resources.ApplyResources(Me.btnMoveDown, "btnMoveDown")
        Me.btnMoveDown.Name = "btnMoveDown"
        Me.btnMoveDown.UseVisualStyleBackColor = False
        '
        'chkTableIsExport
        '
        resources.ApplyResources(Me.chkTableIsExport, "chkTableIsExport")
        Me.chkTableIsExport.Name = "chkTableIsExport"
        Me.chkTableIsExport.UseVisualStyleBackColor = True
        '
        'chkQueryWithDataReader
        '
        resources.ApplyResources(Me.chkQueryWithDataReader, "chkQueryWithDataReader")
        Me.chkQueryWithDataReader.Name = "chkQueryWithDataReader"
        Me.chkQueryWithDataReader.UseVisualStyleBackColor = True
        '
        'chkDeleteMissingRecords
        '
        resources.ApplyResources(Me.chkDeleteMissingRecords, "chkDeleteMissingRecords")
        Me.chkDeleteMissingRecords.Name = "chkDeleteMissingRecords"
        Me.chkDeleteMissingRecords.UseVisualStyleBackColor = True
        '
        'chkCheckDataToSetUpdatedAt
        '
        resources.ApplyResources(Me.chkCheckDataToSetUpdatedAt, "chkCheckDataToSetUpdatedAt")
        Me.chkCheckDataToSetUpdatedAt.Name = "chkCheckDataToSetUpdatedAt"
        Me.chkCheckDataToSetUpdatedAt.UseVisualStyleBackColor = True
        '
        'txtRecordsIDPrefix
        '
        resources.ApplyResources(Me.txtRecordsIDPrefix, "txtRecordsIDPrefix")
        Me.txtRecordsIDPrefix.Name = "txtRecordsIDPrefix"
        '
        'lblIDPrefix
        '
        resources.ApplyResources(Me.lblIDPrefix, "lblIDPrefix")
        Me.lblIDPrefix.Name = "lblIDPrefix"
        '
        'pnlMapping
        '
        Me.pnlMapping.Controls.Add(Me.GroupBox10)
        resources.ApplyResources(Me.pnlMapping, "pnlMapping")
        Me.pnlMapping.Name = "pnlMapping"
        '
        'GroupBox10
        '
        Me.GroupBox10.Controls.Add(Me.Panel12)
        Me.GroupBox10.Controls.Add(Me.pnlButtons)
        Me.GroupBox10.Controls.Add(Me.Panel13)
        resources.ApplyResources(Me.GroupBox10, "GroupBox10")
        Me.GroupBox10.Name = "GroupBox10"
        Me.GroupBox10.TabStop = False
        '
        'Panel12
        '
        Me.Panel12.Controls.Add(Me.lsvFieldMappings)
        resources.ApplyResources(Me.Panel12, "Panel12")
        Me.Panel12.Name = "Panel12"
        '
        'lsvFieldMappings
        '
        Me.lsvFieldMappings.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chSource, Me.chDestination})
        Me.lsvFieldMappings.ContextMenuStrip = Me.FieldMappingsContextMenuStrip
        resources.ApplyResources(Me.lsvFieldMappings, "lsvFieldMappings")
        Me.lsvFieldMappings.FullRowSelect = True
        Me.lsvFieldMappings.HideSelection = False
        Me.lsvFieldMappings.MultiSelect = False
        Me.lsvFieldMappings.Name = "lsvFieldMappings"
        Me.lsvFieldMappings.UseCompatibleStateImageBehavior = False
        Me.lsvFieldMappings.View = System.Windows.Forms.View.Details
        '
        'chSource
        '
        resources.ApplyResources(Me.chSource, "chSource")
        '
        'chDestination
        '
        resources.ApplyResources(Me.chDestination, "chDestination")
        '
        'FieldMappingsContextMenuStrip
        '
        Me.FieldMappingsContextMenuStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.FieldMappingsContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RemoveToolStripMenuItem, Me.RemoveAllToolStripMenuItem})
        Me.FieldMappingsContextMenuStrip.Name = "FieldMappingsContextMenuStrip"
        resources.ApplyResources(Me.FieldMappingsContextMenuStrip, "FieldMappingsContextMenuStrip")
        '
        'RemoveToolStripMenuItem
        '
        Me.RemoveToolStripMenuItem.Name = "RemoveToolStripMenuItem"
        resources.ApplyResources(Me.RemoveToolStripMenuItem, "RemoveToolStripMenuItem")
        '
        'RemoveAllToolStripMenuItem
        '
        Me.RemoveAllToolStripMenuItem.Name = "RemoveAllToolStripMenuItem"
        resources.ApplyResources(Me.RemoveAllToolStripMenuItem, "RemoveAllToolStripMenuItem")
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.btnImportSelected)
        Me.pnlButtons.Controls.Add(Me.btnRunStartupImportNow)
        resources.ApplyResources(Me.pnlButtons, "pnlButtons")
        Me.pnlButtons.Name = "pnlButtons"
        '
        'btnImportSelected
        '
        Me.btnImportSelected.BackColor = System.Drawing.SystemColors.ButtonFace
        resources.ApplyResources(Me.btnImportSelected, "btnImportSelected")
        Me.btnImportSelected.Name = "btnImportSelected"
        Me.btnImportSelected.UseVisualStyleBackColor = False
        '
        'btnRunStartupImportNow
        '
        resources.ApplyResources(Me.btnRunStartupImportNow, "btnRunStartupImportNow")
        Me.btnRunStartupImportNow.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnRunStartupImportNow.Name = "btnRunStartupImportNow"
        Me.btnRunStartupImportNow.UseVisualStyleBackColor = False
        '
        'Panel13
        '
        Me.Panel13.Controls.Add(Me.Label46)
        Me.Panel13.Controls.Add(Me.btnAutoMapColumns)
        Me.Panel13.Controls.Add(Me.cboSourceFields)
        Me.Panel13.Controls.Add(Me.txtExternalIDFieldName)
        Me.Panel13.Controls.Add(Me.Label1)
        Me.Panel13.Controls.Add(Me.btnAddMapping)
        Me.Panel13.Controls.Add(Me.btnAboutExternalIds)
        Me.Panel13.Controls.Add(Me.Label45)
        Me.Panel13.Controls.Add(Me.cboDestinationFields)
        resources.ApplyResources(Me.Panel13, "Panel13")
        Me.Panel13.Name = "Panel13"
        '
        'Label46
        '
        resources.ApplyResources(Me.Label46, "Label46")
        Me.Label46.Name = "Label46"
        '
        'btnAutoMapColumns
        '
        resources.ApplyResources(Me.btnAutoMapColumns, "btnAutoMapColumns")
        Me.btnAutoMapColumns.Name = "btnAutoMapColumns"
        Me.btnAutoMapColumns.UseVisualStyleBackColor = False
        '
        'cboSourceFields
        '
        Me.cboSourceFields.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSourceFields.DropDownWidth = 200
        resources.ApplyResources(Me.cboSourceFields, "cboSourceFields")
        Me.cboSourceFields.FormattingEnabled = True
        Me.cboSourceFields.Name = "cboSourceFields"
        '
        'txtExternalIDFieldName
        '
        resources.ApplyResources(Me.txtExternalIDFieldName, "txtExternalIDFieldName")
        Me.txtExternalIDFieldName.Name = "txtExternalIDFieldName"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'btnAddMapping
        '
        resources.ApplyResources(Me.btnAddMapping, "btnAddMapping")
        Me.btnAddMapping.Name = "btnAddMapping"
        Me.btnAddMapping.UseVisualStyleBackColor = False
        '
        'btnAboutExternalIds
        '
        resources.ApplyResources(Me.btnAboutExternalIds, "btnAboutExternalIds")
        Me.btnAboutExternalIds.Name = "btnAboutExternalIds"
        Me.btnAboutExternalIds.UseVisualStyleBackColor = False
        '
        'Label45
        '
        resources.ApplyResources(Me.Label45, "Label45")
        Me.Label45.Name = "Label45"
        '
        'cboDestinationFields
        '
        Me.cboDestinationFields.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDestinationFields.DropDownWidth = 200
        resources.ApplyResources(Me.cboDestinationFields, "cboDestinationFields")
        Me.cboDestinationFields.FormattingEnabled = True
        Me.cboDestinationFields.Name = "cboDestinationFields"
        '
        'pnlResults
        '
        Me.pnlResults.Controls.Add(Me.txtLog)
        Me.pnlResults.Controls.Add(Me.lblRowsReturned)
        Me.pnlResults.Controls.Add(Me.lblLog)
        Me.pnlResults.Controls.Add(Me.btnSelectImport)
        resources.ApplyResources(Me.pnlResults, "pnlResults")
        Me.pnlResults.Name = "pnlResults"
        '
        'txtLog
        '
        Me.txtLog.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.txtLog, "txtLog")
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ReadOnly = True
        '
        'lblRowsReturned
        '
        resources.ApplyResources(Me.lblRowsReturned, "lblRowsReturned")
        Me.lblRowsReturned.Name = "lblRowsReturned"
        '
        'lblLog
        '
        resources.ApplyResources(Me.lblLog, "lblLog")
        Me.lblLog.Name = "lblLog"
        '
        'btnSelectImport
        '
        resources.ApplyResources(Me.btnSelectImport, "btnSelectImport")
        Me.btnSelectImport.Name = "btnSelectImport"
        Me.btnSelectImport.UseVisualStyleBackColor = False
        '
        'FolderBrowserDialog1
        '
        '
        'cmsImportExportList
        '
        Me.cmsImportExportList.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.cmsImportExportList.Name = "cmsImportExportList"
        resources.ApplyResources(Me.cmsImportExportList, "cmsImportExportList")
        '
        'MenuStrip1
        '
        Me.MenuStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ImportToolStripMenuItem})
        resources.ApplyResources(Me.MenuStrip1, "MenuStrip1")
        Me.MenuStrip1.Name = "MenuStrip1"
        '
        'ImportToolStripMenuItem
        '
        Me.ImportToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SaveImportSettingsToolStripMenuItem, Me.LoadImportSettingsToolStripMenuItem})
        Me.ImportToolStripMenuItem.Name = "ImportToolStripMenuItem"
        resources.ApplyResources(Me.ImportToolStripMenuItem, "ImportToolStripMenuItem")
        '
        'SaveImportSettingsToolStripMenuItem
        '
        Me.SaveImportSettingsToolStripMenuItem.Name = "SaveImportSettingsToolStripMenuItem"
        resources.ApplyResources(Me.SaveImportSettingsToolStripMenuItem, "SaveImportSettingsToolStripMenuItem")
        '
        'LoadImportSettingsToolStripMenuItem
        '
        Me.LoadImportSettingsToolStripMenuItem.Name = "LoadImportSettingsToolStripMenuItem"
        resources.ApplyResources(Me.LoadImportSettingsToolStripMenuItem, "LoadImportSettingsToolStripMenuItem")
        '
        'frmImportExportData
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.spltConImportExport)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmImportExportData"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.spltConImportExport.Panel1.ResumeLayout(False)
        Me.spltConImportExport.Panel2.ResumeLayout(False)
        CType(Me.spltConImportExport, System.ComponentModel.ISupportInitialize).EndInit()
        Me.spltConImportExport.ResumeLayout(False)
        Me.grbSelectImport.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.pnlImportExport.ResumeLayout(False)
        Me.TableLayoutPanel5.ResumeLayout(False)
        Me.TableLayoutPanel5.PerformLayout()
        CType(Me.dgvDSTest, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel8.ResumeLayout(False)
        Me.Panel8.PerformLayout()
        Me.FlowLayoutPanel3.ResumeLayout(False)
        Me.FlowLayoutPanel3.PerformLayout()
        Me.FlowLayoutPanel4.ResumeLayout(False)
        Me.FlowLayoutPanel4.PerformLayout()
        Me.FlowLayoutPanel2.ResumeLayout(False)
        Me.FlowLayoutPanel2.PerformLayout()
        Me.TableLayoutPanel6.ResumeLayout(False)
        Me.TableLayoutPanel6.PerformLayout()
        Me.FlowLayoutPanel5.ResumeLayout(False)
        Me.DataSourceMenuStrip.ResumeLayout(False)
        Me.Panel9.ResumeLayout(False)
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.pnlData.ResumeLayout(False)
        Me.grbSpecificImport.ResumeLayout(False)
        Me.splSpecific.Panel1.ResumeLayout(False)
        Me.splSpecific.Panel2.ResumeLayout(False)
        CType(Me.splSpecific, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splSpecific.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel10.ResumeLayout(False)
        Me.TablesContextMenuStrip.ResumeLayout(False)
        Me.tcMainSQLSelectMethod.ResumeLayout(False)
        Me.tabMainSelectSQL.ResumeLayout(False)
        Me.tabMainSelectLimitingSQL.ResumeLayout(False)
        Me.tcLimitingSQL.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        Me.Panel5.ResumeLayout(False)
        Me.Panel5.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.pnlTextFields2.ResumeLayout(False)
        Me.pnlTextFields2.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.Panel6.ResumeLayout(False)
        Me.Panel6.PerformLayout()
        Me.tabMainSelectPictureFolder.ResumeLayout(False)
        Me.tabMainSelectPictureFolder.PerformLayout()
        CType(Me.picPicturePreview, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel7.ResumeLayout(False)
        Me.Panel7.PerformLayout()
        CType(Me.dgvSourceData, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel4.ResumeLayout(False)
        Me.Panel11.ResumeLayout(False)
        Me.Panel11.PerformLayout()
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.TableLayoutPanel3.PerformLayout()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.pnlMapping.ResumeLayout(False)
        Me.GroupBox10.ResumeLayout(False)
        Me.Panel12.ResumeLayout(False)
        Me.FieldMappingsContextMenuStrip.ResumeLayout(False)
        Me.pnlButtons.ResumeLayout(False)
        Me.Panel13.ResumeLayout(False)
        Me.Panel13.PerformLayout()
        Me.pnlResults.ResumeLayout(False)
        Me.pnlResults.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
