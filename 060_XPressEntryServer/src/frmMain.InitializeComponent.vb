Imports Ralvaria.Forms
Imports Ralvaria.Controls
Imports Ralvaria.Controls.ListViewX
Imports System.ComponentModel

Partial Public Class frmMain
    Inherits frmRTLBase

    Private Sub InitializeComponent()
        Me.components = New ComponentModel.Container()
        Dim resources As ComponentResourceManager = New ComponentResourceManager(GetType(frmMain))
        Dim DataGridViewCellStyle1 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle11 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim textShadower1 As gCursorLib.TextShadower = New gCursorLib.TextShadower()
        Me.SplConMain = New SplitContainer()
        Me.pnlZonesDoors = New Panel()
        Me.pnlTreeView = New CustomPanel()
        Me.btnRefreshTreeView = New Button()
        Me.trvZonesDoors = New TreeView()
        Me.ilsTreeViewIcons = New ImageList(Me.components)
        Me.btnFilterOn = New AutoScaleButton()
        Me.btnFilterClear = New AutoScaleButton()
        Me.Label29 = New Label()
        Me.txtFilterText = New TextBox()
        Me.cpDoors = New CustomPanel()
        Me.lblMainHeader = New Label()
        Me.SplConMainFilterAndActivity = New SplitContainer()
        Me.pnlFilteredActivity = New Panel()
        Me.grbFilteredSettings = New GroupBox()
        Me.btnFilteredSettingsCancel = New AutoScaleButton()
        Me.btnFilteredSettingsSave = New AutoScaleButton()
        Me.Label37 = New Label()
        Me.Label44 = New Label()
        Me.cboFilteredTimeFilter = New ComboBox()
        Me.txtFilteredMaxRecords = New TextBox()
        Me.lsvFilteredAct = New ListViewFF()
        Me.ColumnHeader1 = CType(New ColumnHeader(), ColumnHeader)
        Me.ColumnHeader2 = CType(New ColumnHeader(), ColumnHeader)
        Me.ColumnHeader3 = CType(New ColumnHeader(), ColumnHeader)
        Me.ColumnHeader4 = CType(New ColumnHeader(), ColumnHeader)
        Me.ColumnHeader5 = CType(New ColumnHeader(), ColumnHeader)
        Me.ColumnHeader6 = CType(New ColumnHeader(), ColumnHeader)
        Me.ilsFilteredAct = New ImageList(Me.components)
        Me.lblFilterOn = New Label()
        Me.dgvFilteredAct = New DataGridView()
        Me.FilteredDGVColEmp = New DataGridViewTextBoxColumn()
        Me.FilteredDGVColPic = New DataGridViewImageColumn()
        Me.FilteredDGVColTimeStamp = New DataGridViewTextBoxColumn()
        Me.FilteredDGVColStartZone = New DataGridViewTextBoxColumn()
        Me.FilteredDGVColEndZone = New DataGridViewTextBoxColumn()
        Me.FilteredDGVColDoor = New DataGridViewTextBoxColumn()
        Me.FilteredDGVColReader = New DataGridViewTextBoxColumn()
        Me.FilteredDGVColEntryGranted = New DataGridViewTextBoxColumn()
        Me.ID = New DataGridViewTextBoxColumn()
        Me.cpOccupancy = New CustomPanel()
        Me.btnPrintCurrentOccupancy = New AutoScaleButton()
        Me.btnRefreshEntryExit = New AutoScaleButton()
        Me.chkShowImagesFilteredAct = New CheckBox()
        Me.cboFilterView = New ComboBox()
        Me.btnFilteredSettings = New AutoScaleButton()
        Me.lblFilteredAct = New Label()
        Me.grbRecentSettings = New GroupBox()
        Me.btnRecentSettingsCancel = New AutoScaleButton()
        Me.btnRecentSettingsSave = New AutoScaleButton()
        Me.Label40 = New Label()
        Me.Label39 = New Label()
        Me.cboRecentFilterTime = New ComboBox()
        Me.txtRecentMaxRecords = New TextBox()
        Me.dgvRecentAct = New DataGridView()
        Me.colDgvEmp = New DataGridViewTextBoxColumn()
        Me.colDgvImage = New DataGridViewImageColumn()
        Me.colDgvTimeStamp = New DataGridViewTextBoxColumn()
        Me.colDgvStartZone = New DataGridViewTextBoxColumn()
        Me.colDgvEndZone = New DataGridViewTextBoxColumn()
        Me.colGdvDoor = New DataGridViewTextBoxColumn()
        Me.colDgvReader = New DataGridViewTextBoxColumn()
        Me.Granted = New DataGridViewTextBoxColumn()
        Me.colDgvID = New DataGridViewTextBoxColumn()
        Me.cpActivity = New CustomPanel()
        Me.lblActivityQueueCount = New Label()
        Me.btnExitEntryActivityRefresh = New AutoScaleButton()
        Me.chkShowImagesRecentAct = New CheckBox()
        Me.btnRecentSettings = New AutoScaleButton()
        Me.lblRecentAct = New Label()
        Me.SplitContainer2 = New SplitContainer()
        Me.dgvServerLog = New DataGridView()
        Me.colServerLogID = New DataGridViewTextBoxColumn()
        Me.colServerLogTimestamp = New DataGridViewTextBoxColumn()
        Me.colServerLogType = New DataGridViewTextBoxColumn()
        Me.colServerLogSource = New DataGridViewTextBoxColumn()
        Me.colServerLogData = New DataGridViewTextBoxColumn()
        Me.ServerLogsBindingSource = New BindingSource(Me.components)
        Me.bnRecords = New BindingNavigator(Me.components)
        Me.BindingNavigatorCountItem = New ToolStripLabel()
        Me.BindingNavigatorMoveFirstItem = New ToolStripButton()
        Me.BindingNavigatorMovePreviousItem = New ToolStripButton()
        Me.BindingNavigatorSeparator = New ToolStripSeparator()
        Me.BindingNavigatorPositionItem = New ToolStripTextBox()
        Me.BindingNavigatorSeparator1 = New ToolStripSeparator()
        Me.BindingNavigatorMoveNextItem = New ToolStripButton()
        Me.BindingNavigatorMoveLastItem = New ToolStripButton()
        Me.lblNoResults = New Label()
        Me.pnlLogTop = New Panel()
        Me.filterStatusLabel = New Label()
        Me.chkLogStartDate = New CheckBox()
        Me.btnLogExport = New Button()
        Me.txtSearch = New TextBox()
        Me.Label73 = New Label()
        Me.btnSearchClr = New Button()
        Me.nudLogContext = New NumericUpDown()
        Me.btnSearchGo = New Button()
        Me.dtpLogDateEnd = New DateTimePicker()
        Me.Label86 = New Label()
        Me.chkLogEndDate = New CheckBox()
        Me.dtpLogDateStart = New DateTimePicker()
        Me.rtbServerLogData = New RichTextBox()
        Me.Label87 = New Label()
        Me.cmsMusterList = New ContextMenuStrip(Me.components)
        Me.MusterUserToolStripMenuItem = New ToolStripMenuItem()
        Me.EditUserToolStripMenuItem = New ToolStripMenuItem()
        Me.TextUserToolStripMenuItem = New ToolStripMenuItem()
        Me.MusterScannedDataBindingSource = New BindingSource(Me.components)
        Me.MusterMissingDataBindingSource = New BindingSource(Me.components)
        Me.cmsMusterHeader = New ContextMenuStrip(Me.components)
        Me.ToolStripMenuItem1 = New ToolStripMenuItem()
        Me.ToolStripMenuItem3 = New ToolStripMenuItem()
        Me.SplitContainer1 = New SplitContainer()
        Me.grbHistoryFilters = New GroupBox()
        Me.Panel3 = New Panel()
        Me.FlowLayoutPanel2 = New FlowLayoutPanel()
        Me.pnlAHFilterDate = New Panel()
        Me.chkDate = New CheckBox()
        Me.dtpAHTo = New DateTimePicker()
        Me.dtpAHFrom = New DateTimePicker()
        Me.Label45 = New Label()
        Me.Label46 = New Label()
        Me.pnlAHFilterCompany = New Panel()
        Me.chkCompany = New CheckBox()
        Me.cboAHCompanies = New ComboBox()
        Me.pnlAHFilterUser = New Panel()
        Me.chkUser = New CheckBox()
        Me.cboAHUsers = New ComboBox()
        Me.pnlAHFilterBadge = New Panel()
        Me.txtAHBadge = New TextBox()
        Me.chkBadgeNo = New CheckBox()
        Me.pnlAHFilterZones = New Panel()
        Me.chkZones = New CheckBox()
        Me.lstAHZones = New ListBox()
        Me.pnlAHFilterDoor = New Panel()
        Me.chkDoor = New CheckBox()
        Me.cboAHDoors = New ComboBox()
        Me.pnlAHFilterReader = New Panel()
        Me.chkReader = New CheckBox()
        Me.cboAHReaders = New ComboBox()
        Me.pnlAHFilterBadgeTypes = New Panel()
        Me.chkAHBadgeTypes = New CheckBox()
        Me.cboAHBadgeTypes = New ComboBox()
        Me.pnlAHFiltersSearchBottom = New Panel()
        Me.btnHistorySearch = New Button()
        Me.chkAHPairedActivities = New CheckBox()
        Me.chkAHShowDeleted = New CheckBox()
        Me.dgvActHistory = New DataGridView()
        Me.Panel16 = New Panel()
        Me.lblAHRecordCount = New Label()
        Me.cboAHMaxRecords = New ComboBox()
        Me.lblAHNewRecords = New Label()
        Me.btnPrintActivity = New Button()
        Me.Label27 = New Label()
        Me.lblLoading = New Label()
        Me.tcMainTabs = New TabControl()
        Me.tabEvents = New TabPage()
        Me.DockPanelEvents = New WeifenLuo.WinFormsUI.Docking.DockPanel()
        Me.VS2015LightTheme1 = New WeifenLuo.WinFormsUI.Docking.VS2015LightTheme()
        Me.tabQuestionnaire = New TabPage()
        Me.DockPanelQuestionnaire = New WeifenLuo.WinFormsUI.Docking.DockPanel()
        Me.tabMain = New TabPage()
        Me.tabMuster = New TabPage()
        Me.DockPanelMuster = New WeifenLuo.WinFormsUI.Docking.DockPanel()
        Me.tabActivityHistory = New TabPage()
        Me.tabMessages = New TabPage()
        Me.dgvMessages = New DataGridView()
        Me.colType = New DataGridViewTextBoxColumn()
        Me.colMessage = New DataGridViewTextBoxColumn()
        Me.colReader = New DataGridViewTextBoxColumn()
        Me.colMessageTimestamp = New DataGridViewTextBoxColumn()
        Me.columnDoor = New DataGridViewTextBoxColumn()
        Me.colMessageEmployee = New DataGridViewTextBoxColumn()
        Me.GroupBox8 = New GroupBox()
        Me.pnlMessageFileInfo = New Panel()
        Me.Label142 = New Label()
        Me.Label33 = New Label()
        Me.txtAdditionArguments = New TextBox()
        Me.cboMessageFileName = New ComboBox()
        Me.btnAddFile = New Button()
        Me.clbMessageReaders = New CheckedListBox()
        Me.Label53 = New Label()
        Me.btnSendCanned = New Button()
        Me.cboMessageType = New ComboBox()
        Me.Label31 = New Label()
        Me.pnlMessageOther = New Panel()
        Me.txtMessageOtherInfo = New TextBox()
        Me.Label143 = New Label()
        Me.pnlCustomMessage = New Panel()
        Me.txtMessage = New TextBox()
        Me.lblCustomMessageHeader = New Label()
        Me.pnlResendActivity = New Panel()
        Me.dtpActEndDate = New DateTimePicker()
        Me.Label42 = New Label()
        Me.dtpActStartDate = New DateTimePicker()
        Me.lblActStartDate = New Label()
        Me.GroupBox2 = New GroupBox()
        Me.txtMsgType = New TextBox()
        Me.Label145 = New Label()
        Me.btnSearch = New Button()
        Me.btnAcknowledgeAllMessages = New Button()
        Me.txtMsgDoor = New TextBox()
        Me.txtMsgHandheld = New TextBox()
        Me.txtMsgContent = New TextBox()
        Me.txtMsgDate = New TextBox()
        Me.Label141 = New Label()
        Me.lblMessagesUser = New Label()
        Me.Label38 = New Label()
        Me.txtMsgName = New TextBox()
        Me.Label41 = New Label()
        Me.lblMessagesDoor = New Label()
        Me.tabEdit = New TabPage()
        Me.DockPanelAddEdit = New WeifenLuo.WinFormsUI.Docking.DockPanel()
        Me.tabServerActivity = New TabPage()
        Me.tabAlarms = New TabPage()
        Me.DockPanelAlarms = New WeifenLuo.WinFormsUI.Docking.DockPanel()
        Me.pnlErrorMessage = New CustomPanel()
        Me.rtbErrorMessage = New RichTextBox()
        Me.CustomPanel1 = New CustomPanel()
        Me.btnAcknowledge = New Button()
        Me.lblErrorHeader = New Label()
        Me.cmsMessages = New ContextMenuStrip(Me.components)
        Me.MarkAcknowledgedToolStripMenuItem = New ToolStripMenuItem()
        Me.MarkUnacknowledgedToolStripMenuItem = New ToolStripMenuItem()
        Me.ToolStripMenuItemDeleteMessage = New ToolStripMenuItem()
        Me.cmsEditActivity = New ContextMenuStrip(Me.components)
        Me.contextMenuItemRestore = New ToolStripMenuItem()
        Me.contextMenuItemDelete = New ToolStripMenuItem()
        Me.contextMenuItemFlipDirection = New ToolStripMenuItem()
        Me.ToolStripSeparator1 = New ToolStripSeparator()
        Me.SetVisibleColumnsToolStripMenuItem = New ToolStripMenuItem()
        Me.ExportDataAsCSVToolStripMenuItem = New ToolStripMenuItem()
        Me.MenuStrip1 = New MenuStrip()
        Me.mnuFile = New ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New ToolStripMenuItem()
        Me.mnuTools = New ToolStripMenuItem()
        Me.SettingsToolStripMenuItem = New ToolStripMenuItem()
        Me.tsReaderStatuses = New ToolStripMenuItem()
        Me.ToolsToolStripSeparator = New ToolStripSeparator()
        Me.mnuAdvancedReports = New ToolStripMenuItem()
        Me.ManualEnterExitToolStripMenuItem = New ToolStripMenuItem()
        Me.tsmiTestWiegand = New ToolStripMenuItem()
        Me.AddHandheldWizardToolStripMenuItem = New ToolStripMenuItem()
        Me.mnuView = New ToolStripMenuItem()
        Me.HideOccupancyToolStripMenuItem = New ToolStripMenuItem()
        Me.HideManwayToolStripMenuItem = New ToolStripMenuItem()
        Me.mnuMenuIcons = New ToolStripMenuItem()
        Me.mnuLogin = New ToolStripMenuItem()
        Me.mnuHelp = New ToolStripMenuItem()
        Me.IndexToolStripMenuItem = New ToolStripMenuItem()
        Me.ToolStripSeparator2 = New ToolStripSeparator()
        Me.AboutToolStripMenuItem1 = New ToolStripMenuItem()
        Me.tscboLanguage = New ToolStripComboBox()
        Me.mnuEntryExit = New ToolStripMenuItem()
        Me.mnuMuster = New ToolStripMenuItem()
        Me.mnuTextMissingUsers = New ToolStripMenuItem()
        Me.cmdEmpImage = New ContextMenuStrip(Me.components)
        Me.CaptureNewImageToolStripMenuItem = New ToolStripMenuItem()
        Me.SelectExistingImageToolStripMenuItem = New ToolStripMenuItem()
        Me.tmrCheckin = New Timer(Me.components)
        Me.ContextMenuStripExitUser = New ContextMenuStrip(Me.components)
        Me.EntryExitEditUserToolStripMenuItem = New ToolStripMenuItem()
        Me.ExitUserToolStripMenuItem = New ToolStripMenuItem()
        Me.tmrUpdateDisplay = New Timer(Me.components)
        Me.HelpProvider1 = New HelpProvider()
        Me.cmsExportData = New ContextMenuStrip(Me.components)
        Me.SetVisibleColumns2ToolStripMenuItem = New ToolStripMenuItem()
        Me.ExportDataAsCSVToolStripMenuItem1 = New ToolStripMenuItem()
        Me.Panel2 = New Panel()
        Me.cmsFilterOff = New ContextMenuStrip(Me.components)
        Me.contextMenuItemClearFilter = New ToolStripMenuItem()
        Me.TextBox1 = New TextBox()
        Me.Label56 = New Label()
        Me.TextBox2 = New TextBox()
        Me.ComboBox1 = New ComboBox()
        Me.Label58 = New Label()
        Me.TextBox3 = New TextBox()
        Me.Label60 = New Label()
        Me.Label61 = New Label()
        Me.TextBox4 = New TextBox()
        Me.Label62 = New Label()
        Me.TextBox5 = New TextBox()
        Me.Label63 = New Label()
        Me.TextBox6 = New TextBox()
        Me.Label64 = New Label()
        Me.TextBox7 = New TextBox()
        Me.Label65 = New Label()
        Me.GroupBox3 = New GroupBox()
        Me.Button1 = New Button()
        Me.Button2 = New Button()
        Me.TextBox8 = New TextBox()
        Me.TextBox9 = New TextBox()
        Me.CheckBox1 = New CheckBox()
        Me.Label54 = New Label()
        Me.TextBox10 = New TextBox()
        Me.Label71 = New Label()
        Me.TextBox11 = New TextBox()
        Me.Label72 = New Label()
        Me.Label77 = New Label()
        Me.TextBox12 = New TextBox()
        Me.Label78 = New Label()
        Me.TextBox13 = New TextBox()
        Me.Label79 = New Label()
        Me.cmnuTrvZones = New ContextMenuStrip(Me.components)
        Me.mnuSendAllOutside = New ToolStripMenuItem()
        Me.StatusStripFormMain = New StatusStrip()
        Me.tsLblActivitySync = New ToolStripStatusLabel()
        Me.tsLblOccupancySync = New ToolStripStatusLabel()
        Me.tsLblPartial = New ToolStripStatusLabel()
        Me.tsLblFull = New ToolStripStatusLabel()
        Me.tsSeparator1 = New ToolStripStatusLabel()
        Me.tslblOccupancy = New ToolStripStatusLabel()
        Me.tsSeparator2 = New ToolStripStatusLabel()
        Me.tslblMessages = New ToolStripStatusLabel()
        Me.tsSeparator3 = New ToolStripStatusLabel()
        Me.tsServiceStatus = New ToolStripStatusLabel()
        Me.tsSeparator4 = New ToolStripStatusLabel()
        Me.tsbtnShowError = New ToolStripDropDownButton()
        Me.tslblImportRunningPic = New ToolStripStatusLabel()
        Me.cmsTimeZone = New ContextMenuStrip(Me.components)
        Me.TZEditToolStripMenuItem = New ToolStripMenuItem()
        Me.TZRemoveToolStripMenuItem = New ToolStripMenuItem()
        Me.ContextMenuStrip1 = New ContextMenuStrip(Me.components)
        Me.tmrDetailsCountDownMissing = New Timer(Me.components)
        Me.tmrDetailsCountDownScanned = New Timer(Me.components)
        Me.ttToolTip = New ToolTip(Me.components)
        Me.gcurDragDrop = New gCursorLib.gCursor(Me.components)
        Me.tmrUpdateRFIDdisplay = New Timer(Me.components)
        Me.tmrErrorClosing = New Timer(Me.components)
        Me.tmrErrorOpenning = New Timer(Me.components)
        Me.DataGridViewTextBoxColumn1 = New DataGridViewTextBoxColumn()
        Me.DataGridViewImageColumn1 = New DataGridViewImageColumn()
        Me.DataGridViewTextBoxColumn2 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn3 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn4 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn5 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn6 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn7 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn8 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn9 = New DataGridViewTextBoxColumn()
        Me.DataGridViewImageColumn2 = New DataGridViewImageColumn()
        Me.DataGridViewTextBoxColumn10 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn11 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn12 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn13 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn14 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn15 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn16 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn17 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn18 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn19 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn20 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn21 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn22 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn23 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn24 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn25 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn26 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn27 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn28 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn29 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn30 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn31 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn32 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn33 = New DataGridViewTextBoxColumn()
        Me.DataGridViewComboBoxColumn1 = New DataGridViewComboBoxColumn()
        Me.DataGridViewTextBoxColumn34 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn35 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn36 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn37 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn38 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn39 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn40 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn41 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn42 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn43 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn44 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn45 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn46 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn47 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn48 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn49 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn50 = New DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn51 = New DataGridViewTextBoxColumn()
        Me.DataGridViewImageColumn3 = New DataGridViewImageColumn()
        CType(Me.SplConMain, ComponentModel.ISupportInitialize).BeginInit()
        Me.SplConMain.Panel1.SuspendLayout()
        Me.SplConMain.Panel2.SuspendLayout()
        Me.SplConMain.SuspendLayout()
        Me.pnlZonesDoors.SuspendLayout()
        Me.pnlTreeView.SuspendLayout()
        Me.cpDoors.SuspendLayout()
        CType(Me.SplConMainFilterAndActivity, ComponentModel.ISupportInitialize).BeginInit()
        Me.SplConMainFilterAndActivity.Panel1.SuspendLayout()
        Me.SplConMainFilterAndActivity.Panel2.SuspendLayout()
        Me.SplConMainFilterAndActivity.SuspendLayout()
        Me.pnlFilteredActivity.SuspendLayout()
        Me.grbFilteredSettings.SuspendLayout()
        CType(Me.dgvFilteredAct, ComponentModel.ISupportInitialize).BeginInit()
        Me.cpOccupancy.SuspendLayout()
        Me.grbRecentSettings.SuspendLayout()
        CType(Me.dgvRecentAct, ComponentModel.ISupportInitialize).BeginInit()
        Me.cpActivity.SuspendLayout()
        CType(Me.SplitContainer2, ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        CType(Me.dgvServerLog, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ServerLogsBindingSource, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.bnRecords, ComponentModel.ISupportInitialize).BeginInit()
        Me.bnRecords.SuspendLayout()
        Me.pnlLogTop.SuspendLayout()
        CType(Me.nudLogContext, ComponentModel.ISupportInitialize).BeginInit()
        Me.cmsMusterList.SuspendLayout()
        CType(Me.MusterScannedDataBindingSource, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.MusterMissingDataBindingSource, ComponentModel.ISupportInitialize).BeginInit()
        Me.cmsMusterHeader.SuspendLayout()
        CType(Me.SplitContainer1, ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.grbHistoryFilters.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.FlowLayoutPanel2.SuspendLayout()
        Me.pnlAHFilterDate.SuspendLayout()
        Me.pnlAHFilterCompany.SuspendLayout()
        Me.pnlAHFilterUser.SuspendLayout()
        Me.pnlAHFilterBadge.SuspendLayout()
        Me.pnlAHFilterZones.SuspendLayout()
        Me.pnlAHFilterDoor.SuspendLayout()
        Me.pnlAHFilterReader.SuspendLayout()
        Me.pnlAHFilterBadgeTypes.SuspendLayout()
        Me.pnlAHFiltersSearchBottom.SuspendLayout()
        CType(Me.dgvActHistory, ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel16.SuspendLayout()
        Me.tcMainTabs.SuspendLayout()
        Me.tabEvents.SuspendLayout()
        Me.tabQuestionnaire.SuspendLayout()
        Me.tabMain.SuspendLayout()
        Me.tabMuster.SuspendLayout()
        Me.tabActivityHistory.SuspendLayout()
        Me.tabMessages.SuspendLayout()
        CType(Me.dgvMessages, ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox8.SuspendLayout()
        Me.pnlMessageFileInfo.SuspendLayout()
        Me.pnlMessageOther.SuspendLayout()
        Me.pnlCustomMessage.SuspendLayout()
        Me.pnlResendActivity.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.tabEdit.SuspendLayout()
        Me.tabServerActivity.SuspendLayout()
        Me.tabAlarms.SuspendLayout()
        Me.pnlErrorMessage.SuspendLayout()
        Me.CustomPanel1.SuspendLayout()
        Me.cmsMessages.SuspendLayout()
        Me.cmsEditActivity.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.cmdEmpImage.SuspendLayout()
        Me.ContextMenuStripExitUser.SuspendLayout()
        Me.cmsExportData.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.cmsFilterOff.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.cmnuTrvZones.SuspendLayout()
        Me.StatusStripFormMain.SuspendLayout()
        Me.cmsTimeZone.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplConMain
        '
        resources.ApplyResources(Me.SplConMain, "SplConMain")
        Me.SplConMain.FixedPanel = FixedPanel.Panel1
        Me.SplConMain.Name = "SplConMain"
        '
        'SplConMain.Panel1
        '
        resources.ApplyResources(Me.SplConMain.Panel1, "SplConMain.Panel1")
        Me.SplConMain.Panel1.Controls.Add(Me.pnlZonesDoors)
        Me.HelpProvider1.SetShowHelp(Me.SplConMain.Panel1, CType(resources.GetObject("SplConMain.Panel1.ShowHelp"), Boolean))
        '
        'SplConMain.Panel2
        '
        Me.SplConMain.Panel2.Controls.Add(Me.SplConMainFilterAndActivity)
        resources.ApplyResources(Me.SplConMain.Panel2, "SplConMain.Panel2")
        Me.HelpProvider1.SetShowHelp(Me.SplConMain.Panel2, CType(resources.GetObject("SplConMain.Panel2.ShowHelp"), Boolean))
        Me.HelpProvider1.SetShowHelp(Me.SplConMain, CType(resources.GetObject("SplConMain.ShowHelp"), Boolean))
        '
        'pnlZonesDoors
        '
        Me.pnlZonesDoors.Controls.Add(Me.pnlTreeView)
        Me.pnlZonesDoors.Controls.Add(Me.cpDoors)
        resources.ApplyResources(Me.pnlZonesDoors, "pnlZonesDoors")
        Me.pnlZonesDoors.Name = "pnlZonesDoors"
        Me.HelpProvider1.SetShowHelp(Me.pnlZonesDoors, CType(resources.GetObject("pnlZonesDoors.ShowHelp"), Boolean))
        '
        'pnlTreeView
        '
        resources.ApplyResources(Me.pnlTreeView, "pnlTreeView")
        Me.pnlTreeView.BackColor = Color.LightGray
        Me.pnlTreeView.BackColor2 = Color.LightGray
        Me.pnlTreeView.BorderStyle = BorderStyle.FixedSingle
        Me.pnlTreeView.BorderWidth = 3
        Me.pnlTreeView.Controls.Add(Me.btnRefreshTreeView)
        Me.pnlTreeView.Controls.Add(Me.trvZonesDoors)
        Me.pnlTreeView.Controls.Add(Me.btnFilterOn)
        Me.pnlTreeView.Controls.Add(Me.btnFilterClear)
        Me.pnlTreeView.Controls.Add(Me.Label29)
        Me.pnlTreeView.Controls.Add(Me.txtFilterText)
        Me.pnlTreeView.Curvature = 1
        Me.pnlTreeView.CurveMode = CornerCurveMode.TopLeftAndBottomRight
        Me.pnlTreeView.GradientMode = LinearGradientMode.Vertical
        Me.pnlTreeView.Name = "pnlTreeView"
        Me.HelpProvider1.SetShowHelp(Me.pnlTreeView, CType(resources.GetObject("pnlTreeView.ShowHelp"), Boolean))
        '
        'btnRefreshTreeView
        '
        resources.ApplyResources(Me.btnRefreshTreeView, "btnRefreshTreeView")
        Me.btnRefreshTreeView.ForeColor = Color.DarkOliveGreen
        Me.btnRefreshTreeView.Name = "btnRefreshTreeView"
        Me.HelpProvider1.SetShowHelp(Me.btnRefreshTreeView, CType(resources.GetObject("btnRefreshTreeView.ShowHelp"), Boolean))
        Me.btnRefreshTreeView.UseVisualStyleBackColor = True
        '
        'trvZonesDoors
        '
        resources.ApplyResources(Me.trvZonesDoors, "trvZonesDoors")
        Me.trvZonesDoors.BackColor = SystemColors.Window
        Me.trvZonesDoors.HideSelection = False
        Me.trvZonesDoors.ImageList = Me.ilsTreeViewIcons
        Me.trvZonesDoors.Name = "trvZonesDoors"
        Me.trvZonesDoors.PathSeparator = " : "
        Me.HelpProvider1.SetShowHelp(Me.trvZonesDoors, CType(resources.GetObject("trvZonesDoors.ShowHelp"), Boolean))
        Me.trvZonesDoors.ShowNodeToolTips = True
        Me.trvZonesDoors.ShowRootLines = False
        '
        'ilsTreeViewIcons
        '
        Me.ilsTreeViewIcons.ImageStream = CType(resources.GetObject("ilsTreeViewIcons.ImageStream"), ImageListStreamer)
        Me.ilsTreeViewIcons.TransparentColor = Color.Transparent
        Me.ilsTreeViewIcons.Images.SetKeyName(0, "map.ico")
        Me.ilsTreeViewIcons.Images.SetKeyName(1, "door.png")
        Me.ilsTreeViewIcons.Images.SetKeyName(2, "tag_blu.ico")
        Me.ilsTreeViewIcons.Images.SetKeyName(3, "user.ico")
        Me.ilsTreeViewIcons.Images.SetKeyName(4, "group.png")
        '
        'btnFilterOn
        '
        resources.ApplyResources(Me.btnFilterOn, "btnFilterOn")
        Me.btnFilterOn.AutoScaleBorder = 4
        Me.btnFilterOn.BackColor = Color.Transparent
        Me.btnFilterOn.Name = "btnFilterOn"
        Me.HelpProvider1.SetShowHelp(Me.btnFilterOn, CType(resources.GetObject("btnFilterOn.ShowHelp"), Boolean))
        Me.ttToolTip.SetToolTip(Me.btnFilterOn, resources.GetString("btnFilterOn.ToolTip"))
        Me.btnFilterOn.UseVisualStyleBackColor = False
        '
        'btnFilterClear
        '
        resources.ApplyResources(Me.btnFilterClear, "btnFilterClear")
        Me.btnFilterClear.AutoScaleBorder = 4
        Me.btnFilterClear.BackColor = Color.Transparent
        Me.btnFilterClear.Name = "btnFilterClear"
        Me.HelpProvider1.SetShowHelp(Me.btnFilterClear, CType(resources.GetObject("btnFilterClear.ShowHelp"), Boolean))
        Me.ttToolTip.SetToolTip(Me.btnFilterClear, resources.GetString("btnFilterClear.ToolTip"))
        Me.btnFilterClear.UseVisualStyleBackColor = False
        '
        'Label29
        '
        resources.ApplyResources(Me.Label29, "Label29")
        Me.Label29.Name = "Label29"
        Me.HelpProvider1.SetShowHelp(Me.Label29, CType(resources.GetObject("Label29.ShowHelp"), Boolean))
        '
        'txtFilterText
        '
        Me.txtFilterText.AcceptsReturn = True
        resources.ApplyResources(Me.txtFilterText, "txtFilterText")
        Me.txtFilterText.Name = "txtFilterText"
        Me.HelpProvider1.SetShowHelp(Me.txtFilterText, CType(resources.GetObject("txtFilterText.ShowHelp"), Boolean))
        '
        'cpDoors
        '
        resources.ApplyResources(Me.cpDoors, "cpDoors")
        Me.cpDoors.BackColor = Color.Cyan
        Me.cpDoors.BackColor2 = Color.White
        Me.cpDoors.BorderStyle = BorderStyle.FixedSingle
        Me.cpDoors.BorderWidth = 3
        Me.cpDoors.Controls.Add(Me.lblMainHeader)
        Me.cpDoors.Curvature = 5
        Me.cpDoors.CurveMode = CornerCurveMode.TopLeftAndBottomRight
        Me.cpDoors.GradientMode = LinearGradientMode.Vertical
        Me.cpDoors.Name = "cpDoors"
        Me.HelpProvider1.SetShowHelp(Me.cpDoors, CType(resources.GetObject("cpDoors.ShowHelp"), Boolean))
        '
        'lblMainHeader
        '
        resources.ApplyResources(Me.lblMainHeader, "lblMainHeader")
        Me.lblMainHeader.Name = "lblMainHeader"
        Me.HelpProvider1.SetShowHelp(Me.lblMainHeader, CType(resources.GetObject("lblMainHeader.ShowHelp"), Boolean))
        '
        'SplConMainFilterAndActivity
        '
        resources.ApplyResources(Me.SplConMainFilterAndActivity, "SplConMainFilterAndActivity")
        Me.SplConMainFilterAndActivity.Name = "SplConMainFilterAndActivity"
        '
        'SplConMainFilterAndActivity.Panel1
        '
        Me.SplConMainFilterAndActivity.Panel1.Controls.Add(Me.pnlFilteredActivity)
        resources.ApplyResources(Me.SplConMainFilterAndActivity.Panel1, "SplConMainFilterAndActivity.Panel1")
        Me.HelpProvider1.SetShowHelp(Me.SplConMainFilterAndActivity.Panel1, CType(resources.GetObject("SplConMainFilterAndActivity.Panel1.ShowHelp"), Boolean))
        '
        'SplConMainFilterAndActivity.Panel2
        '
        Me.SplConMainFilterAndActivity.Panel2.Controls.Add(Me.grbRecentSettings)
        Me.SplConMainFilterAndActivity.Panel2.Controls.Add(Me.dgvRecentAct)
        Me.SplConMainFilterAndActivity.Panel2.Controls.Add(Me.cpActivity)
        resources.ApplyResources(Me.SplConMainFilterAndActivity.Panel2, "SplConMainFilterAndActivity.Panel2")
        Me.HelpProvider1.SetShowHelp(Me.SplConMainFilterAndActivity.Panel2, CType(resources.GetObject("SplConMainFilterAndActivity.Panel2.ShowHelp"), Boolean))
        Me.HelpProvider1.SetShowHelp(Me.SplConMainFilterAndActivity, CType(resources.GetObject("SplConMainFilterAndActivity.ShowHelp"), Boolean))
        '
        'pnlFilteredActivity
        '
        Me.pnlFilteredActivity.Controls.Add(Me.grbFilteredSettings)
        Me.pnlFilteredActivity.Controls.Add(Me.lsvFilteredAct)
        Me.pnlFilteredActivity.Controls.Add(Me.lblFilterOn)
        Me.pnlFilteredActivity.Controls.Add(Me.dgvFilteredAct)
        Me.pnlFilteredActivity.Controls.Add(Me.cpOccupancy)
        resources.ApplyResources(Me.pnlFilteredActivity, "pnlFilteredActivity")
        Me.pnlFilteredActivity.Name = "pnlFilteredActivity"
        Me.HelpProvider1.SetShowHelp(Me.pnlFilteredActivity, CType(resources.GetObject("pnlFilteredActivity.ShowHelp"), Boolean))
        '
        'grbFilteredSettings
        '
        Me.grbFilteredSettings.Controls.Add(Me.btnFilteredSettingsCancel)
        Me.grbFilteredSettings.Controls.Add(Me.btnFilteredSettingsSave)
        Me.grbFilteredSettings.Controls.Add(Me.Label37)
        Me.grbFilteredSettings.Controls.Add(Me.Label44)
        Me.grbFilteredSettings.Controls.Add(Me.cboFilteredTimeFilter)
        Me.grbFilteredSettings.Controls.Add(Me.txtFilteredMaxRecords)
        resources.ApplyResources(Me.grbFilteredSettings, "grbFilteredSettings")
        Me.grbFilteredSettings.Name = "grbFilteredSettings"
        Me.HelpProvider1.SetShowHelp(Me.grbFilteredSettings, CType(resources.GetObject("grbFilteredSettings.ShowHelp"), Boolean))
        Me.grbFilteredSettings.TabStop = False
        '
        'btnFilteredSettingsCancel
        '
        Me.btnFilteredSettingsCancel.AutoScaleBorder = 0
        resources.ApplyResources(Me.btnFilteredSettingsCancel, "btnFilteredSettingsCancel")
        Me.btnFilteredSettingsCancel.Name = "btnFilteredSettingsCancel"
        Me.HelpProvider1.SetShowHelp(Me.btnFilteredSettingsCancel, CType(resources.GetObject("btnFilteredSettingsCancel.ShowHelp"), Boolean))
        Me.btnFilteredSettingsCancel.UseVisualStyleBackColor = True
        '
        'btnFilteredSettingsSave
        '
        Me.btnFilteredSettingsSave.AutoScaleBorder = 0
        resources.ApplyResources(Me.btnFilteredSettingsSave, "btnFilteredSettingsSave")
        Me.btnFilteredSettingsSave.Name = "btnFilteredSettingsSave"
        Me.HelpProvider1.SetShowHelp(Me.btnFilteredSettingsSave, CType(resources.GetObject("btnFilteredSettingsSave.ShowHelp"), Boolean))
        Me.btnFilteredSettingsSave.UseVisualStyleBackColor = True
        '
        'Label37
        '
        resources.ApplyResources(Me.Label37, "Label37")
        Me.Label37.Name = "Label37"
        Me.HelpProvider1.SetShowHelp(Me.Label37, CType(resources.GetObject("Label37.ShowHelp"), Boolean))
        '
        'Label44
        '
        resources.ApplyResources(Me.Label44, "Label44")
        Me.Label44.Name = "Label44"
        Me.HelpProvider1.SetShowHelp(Me.Label44, CType(resources.GetObject("Label44.ShowHelp"), Boolean))
        '
        'cboFilteredTimeFilter
        '
        Me.cboFilteredTimeFilter.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cboFilteredTimeFilter.FormattingEnabled = True
        Me.cboFilteredTimeFilter.Items.AddRange(New Object() {resources.GetString("cboFilteredTimeFilter.Items"), resources.GetString("cboFilteredTimeFilter.Items1"), resources.GetString("cboFilteredTimeFilter.Items2"), resources.GetString("cboFilteredTimeFilter.Items3"), resources.GetString("cboFilteredTimeFilter.Items4"), resources.GetString("cboFilteredTimeFilter.Items5"), resources.GetString("cboFilteredTimeFilter.Items6")})
        resources.ApplyResources(Me.cboFilteredTimeFilter, "cboFilteredTimeFilter")
        Me.cboFilteredTimeFilter.Name = "cboFilteredTimeFilter"
        Me.HelpProvider1.SetShowHelp(Me.cboFilteredTimeFilter, CType(resources.GetObject("cboFilteredTimeFilter.ShowHelp"), Boolean))
        '
        'txtFilteredMaxRecords
        '
        resources.ApplyResources(Me.txtFilteredMaxRecords, "txtFilteredMaxRecords")
        Me.txtFilteredMaxRecords.Name = "txtFilteredMaxRecords"
        Me.HelpProvider1.SetShowHelp(Me.txtFilteredMaxRecords, CType(resources.GetObject("txtFilteredMaxRecords.ShowHelp"), Boolean))
        '
        'lsvFilteredAct
        '
        Me.lsvFilteredAct.AllowColumnReorder = True
        Me.lsvFilteredAct.Columns.AddRange(New ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4, Me.ColumnHeader5, Me.ColumnHeader6})
        resources.ApplyResources(Me.lsvFilteredAct, "lsvFilteredAct")
        Me.lsvFilteredAct.HideSelection = False
        Me.lsvFilteredAct.LargeImageList = Me.ilsFilteredAct
        Me.lsvFilteredAct.MultiSelect = False
        Me.lsvFilteredAct.Name = "lsvFilteredAct"
        Me.HelpProvider1.SetShowHelp(Me.lsvFilteredAct, CType(resources.GetObject("lsvFilteredAct.ShowHelp"), Boolean))
        Me.lsvFilteredAct.TileSize = New Size(250, 102)
        Me.lsvFilteredAct.UseCompatibleStateImageBehavior = False
        Me.lsvFilteredAct.View = View.Tile
        '
        'ColumnHeader1
        '
        resources.ApplyResources(Me.ColumnHeader1, "ColumnHeader1")
        '
        'ColumnHeader2
        '
        resources.ApplyResources(Me.ColumnHeader2, "ColumnHeader2")
        '
        'ColumnHeader3
        '
        resources.ApplyResources(Me.ColumnHeader3, "ColumnHeader3")
        '
        'ColumnHeader4
        '
        resources.ApplyResources(Me.ColumnHeader4, "ColumnHeader4")
        '
        'ColumnHeader5
        '
        resources.ApplyResources(Me.ColumnHeader5, "ColumnHeader5")
        '
        'ColumnHeader6
        '
        resources.ApplyResources(Me.ColumnHeader6, "ColumnHeader6")
        '
        'ilsFilteredAct
        '
        Me.ilsFilteredAct.ColorDepth = ColorDepth.Depth24Bit
        resources.ApplyResources(Me.ilsFilteredAct, "ilsFilteredAct")
        Me.ilsFilteredAct.TransparentColor = Color.Transparent
        '
        'lblFilterOn
        '
        Me.lblFilterOn.BackColor = Color.Tomato
        resources.ApplyResources(Me.lblFilterOn, "lblFilterOn")
        Me.lblFilterOn.ForeColor = Color.Black
        Me.lblFilterOn.Name = "lblFilterOn"
        Me.HelpProvider1.SetShowHelp(Me.lblFilterOn, CType(resources.GetObject("lblFilterOn.ShowHelp"), Boolean))
        '
        'dgvFilteredAct
        '
        Me.dgvFilteredAct.AllowUserToAddRows = False
        Me.dgvFilteredAct.AllowUserToDeleteRows = False
        Me.dgvFilteredAct.AllowUserToResizeRows = False
        Me.dgvFilteredAct.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        DataGridViewCellStyle1.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = SystemColors.Control
        DataGridViewCellStyle1.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        DataGridViewCellStyle1.ForeColor = SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = DataGridViewTriState.[True]
        Me.dgvFilteredAct.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dgvFilteredAct.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvFilteredAct.Columns.AddRange(New DataGridViewColumn() {Me.FilteredDGVColEmp, Me.FilteredDGVColPic, Me.FilteredDGVColTimeStamp, Me.FilteredDGVColStartZone, Me.FilteredDGVColEndZone, Me.FilteredDGVColDoor, Me.FilteredDGVColReader, Me.FilteredDGVColEntryGranted, Me.ID})
        DataGridViewCellStyle3.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = SystemColors.Window
        DataGridViewCellStyle3.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        DataGridViewCellStyle3.ForeColor = SystemColors.ControlText
        DataGridViewCellStyle3.SelectionBackColor = SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = DataGridViewTriState.[False]
        Me.dgvFilteredAct.DefaultCellStyle = DataGridViewCellStyle3
        resources.ApplyResources(Me.dgvFilteredAct, "dgvFilteredAct")
        Me.dgvFilteredAct.EditMode = DataGridViewEditMode.EditProgrammatically
        Me.dgvFilteredAct.MultiSelect = False
        Me.dgvFilteredAct.Name = "dgvFilteredAct"
        Me.dgvFilteredAct.ReadOnly = True
        Me.dgvFilteredAct.RowTemplate.Height = 24
        Me.dgvFilteredAct.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Me.HelpProvider1.SetShowHelp(Me.dgvFilteredAct, CType(resources.GetObject("dgvFilteredAct.ShowHelp"), Boolean))
        '
        'FilteredDGVColEmp
        '
        resources.ApplyResources(Me.FilteredDGVColEmp, "FilteredDGVColEmp")
        Me.FilteredDGVColEmp.Name = "FilteredDGVColEmp"
        Me.FilteredDGVColEmp.ReadOnly = True
        '
        'FilteredDGVColPic
        '
        resources.ApplyResources(Me.FilteredDGVColPic, "FilteredDGVColPic")
        Me.FilteredDGVColPic.Name = "FilteredDGVColPic"
        Me.FilteredDGVColPic.ReadOnly = True
        Me.FilteredDGVColPic.Resizable = DataGridViewTriState.[True]
        Me.FilteredDGVColPic.SortMode = DataGridViewColumnSortMode.Automatic
        '
        'FilteredDGVColTimeStamp
        '
        resources.ApplyResources(Me.FilteredDGVColTimeStamp, "FilteredDGVColTimeStamp")
        Me.FilteredDGVColTimeStamp.Name = "FilteredDGVColTimeStamp"
        Me.FilteredDGVColTimeStamp.ReadOnly = True
        '
        'FilteredDGVColStartZone
        '
        resources.ApplyResources(Me.FilteredDGVColStartZone, "FilteredDGVColStartZone")
        Me.FilteredDGVColStartZone.Name = "FilteredDGVColStartZone"
        Me.FilteredDGVColStartZone.ReadOnly = True
        '
        'FilteredDGVColEndZone
        '
        resources.ApplyResources(Me.FilteredDGVColEndZone, "FilteredDGVColEndZone")
        Me.FilteredDGVColEndZone.Name = "FilteredDGVColEndZone"
        Me.FilteredDGVColEndZone.ReadOnly = True
        '
        'FilteredDGVColDoor
        '
        resources.ApplyResources(Me.FilteredDGVColDoor, "FilteredDGVColDoor")
        Me.FilteredDGVColDoor.Name = "FilteredDGVColDoor"
        Me.FilteredDGVColDoor.ReadOnly = True
        '
        'FilteredDGVColReader
        '
        resources.ApplyResources(Me.FilteredDGVColReader, "FilteredDGVColReader")
        Me.FilteredDGVColReader.Name = "FilteredDGVColReader"
        Me.FilteredDGVColReader.ReadOnly = True
        '
        'FilteredDGVColEntryGranted
        '
        resources.ApplyResources(Me.FilteredDGVColEntryGranted, "FilteredDGVColEntryGranted")
        Me.FilteredDGVColEntryGranted.Name = "FilteredDGVColEntryGranted"
        Me.FilteredDGVColEntryGranted.ReadOnly = True
        '
        'ID
        '
        resources.ApplyResources(Me.ID, "ID")
        Me.ID.Name = "ID"
        Me.ID.ReadOnly = True
        '
        'cpOccupancy
        '
        Me.cpOccupancy.BackColor = Color.Cyan
        Me.cpOccupancy.BackColor2 = Color.White
        Me.cpOccupancy.BorderStyle = BorderStyle.FixedSingle
        Me.cpOccupancy.BorderWidth = 3
        Me.cpOccupancy.Controls.Add(Me.btnPrintCurrentOccupancy)
        Me.cpOccupancy.Controls.Add(Me.btnRefreshEntryExit)
        Me.cpOccupancy.Controls.Add(Me.chkShowImagesFilteredAct)
        Me.cpOccupancy.Controls.Add(Me.cboFilterView)
        Me.cpOccupancy.Controls.Add(Me.btnFilteredSettings)
        Me.cpOccupancy.Controls.Add(Me.lblFilteredAct)
        Me.cpOccupancy.Curvature = 5
        Me.cpOccupancy.CurveMode = CornerCurveMode.TopLeftAndBottomRight
        resources.ApplyResources(Me.cpOccupancy, "cpOccupancy")
        Me.cpOccupancy.GradientMode = LinearGradientMode.Vertical
        Me.cpOccupancy.Name = "cpOccupancy"
        Me.HelpProvider1.SetShowHelp(Me.cpOccupancy, CType(resources.GetObject("cpOccupancy.ShowHelp"), Boolean))
        '
        'btnPrintCurrentOccupancy
        '
        Me.btnPrintCurrentOccupancy.AutoScaleBorder = 4
        Me.btnPrintCurrentOccupancy.BackColor = SystemColors.Control
        resources.ApplyResources(Me.btnPrintCurrentOccupancy, "btnPrintCurrentOccupancy")
        Me.btnPrintCurrentOccupancy.Name = "btnPrintCurrentOccupancy"
        Me.HelpProvider1.SetShowHelp(Me.btnPrintCurrentOccupancy, CType(resources.GetObject("btnPrintCurrentOccupancy.ShowHelp"), Boolean))
        Me.ttToolTip.SetToolTip(Me.btnPrintCurrentOccupancy, resources.GetString("btnPrintCurrentOccupancy.ToolTip"))
        Me.btnPrintCurrentOccupancy.UseVisualStyleBackColor = False
        '
        'btnRefreshEntryExit
        '
        Me.btnRefreshEntryExit.AutoScaleBorder = 4
        Me.btnRefreshEntryExit.BackColor = SystemColors.Control
        resources.ApplyResources(Me.btnRefreshEntryExit, "btnRefreshEntryExit")
        Me.btnRefreshEntryExit.Name = "btnRefreshEntryExit"
        Me.HelpProvider1.SetShowHelp(Me.btnRefreshEntryExit, CType(resources.GetObject("btnRefreshEntryExit.ShowHelp"), Boolean))
        Me.ttToolTip.SetToolTip(Me.btnRefreshEntryExit, resources.GetString("btnRefreshEntryExit.ToolTip"))
        Me.btnRefreshEntryExit.UseVisualStyleBackColor = False
        '
        'chkShowImagesFilteredAct
        '
        resources.ApplyResources(Me.chkShowImagesFilteredAct, "chkShowImagesFilteredAct")
        Me.chkShowImagesFilteredAct.BackColor = SystemColors.Control
        Me.chkShowImagesFilteredAct.Name = "chkShowImagesFilteredAct"
        Me.HelpProvider1.SetShowHelp(Me.chkShowImagesFilteredAct, CType(resources.GetObject("chkShowImagesFilteredAct.ShowHelp"), Boolean))
        Me.chkShowImagesFilteredAct.Tag = "SKIP HIGHLIGHTING"
        Me.ttToolTip.SetToolTip(Me.chkShowImagesFilteredAct, resources.GetString("chkShowImagesFilteredAct.ToolTip"))
        Me.chkShowImagesFilteredAct.UseVisualStyleBackColor = False
        '
        'cboFilterView
        '
        resources.ApplyResources(Me.cboFilterView, "cboFilterView")
        Me.cboFilterView.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cboFilterView.FormattingEnabled = True
        Me.cboFilterView.Items.AddRange(New Object() {resources.GetString("cboFilterView.Items"), resources.GetString("cboFilterView.Items1")})
        Me.cboFilterView.Name = "cboFilterView"
        Me.HelpProvider1.SetShowHelp(Me.cboFilterView, CType(resources.GetObject("cboFilterView.ShowHelp"), Boolean))
        '
        'btnFilteredSettings
        '
        Me.btnFilteredSettings.AutoScaleBorder = 4
        Me.btnFilteredSettings.BackColor = SystemColors.Control
        resources.ApplyResources(Me.btnFilteredSettings, "btnFilteredSettings")
        Me.btnFilteredSettings.Name = "btnFilteredSettings"
        Me.HelpProvider1.SetShowHelp(Me.btnFilteredSettings, CType(resources.GetObject("btnFilteredSettings.ShowHelp"), Boolean))
        Me.ttToolTip.SetToolTip(Me.btnFilteredSettings, resources.GetString("btnFilteredSettings.ToolTip"))
        Me.btnFilteredSettings.UseVisualStyleBackColor = False
        '
        'lblFilteredAct
        '
        resources.ApplyResources(Me.lblFilteredAct, "lblFilteredAct")
        Me.lblFilteredAct.Name = "lblFilteredAct"
        Me.HelpProvider1.SetShowHelp(Me.lblFilteredAct, CType(resources.GetObject("lblFilteredAct.ShowHelp"), Boolean))
        '
        'grbRecentSettings
        '
        Me.grbRecentSettings.Controls.Add(Me.btnRecentSettingsCancel)
        Me.grbRecentSettings.Controls.Add(Me.btnRecentSettingsSave)
        Me.grbRecentSettings.Controls.Add(Me.Label40)
        Me.grbRecentSettings.Controls.Add(Me.Label39)
        Me.grbRecentSettings.Controls.Add(Me.cboRecentFilterTime)
        Me.grbRecentSettings.Controls.Add(Me.txtRecentMaxRecords)
        resources.ApplyResources(Me.grbRecentSettings, "grbRecentSettings")
        Me.grbRecentSettings.Name = "grbRecentSettings"
        Me.HelpProvider1.SetShowHelp(Me.grbRecentSettings, CType(resources.GetObject("grbRecentSettings.ShowHelp"), Boolean))
        Me.grbRecentSettings.TabStop = False
        '
        'btnRecentSettingsCancel
        '
        Me.btnRecentSettingsCancel.AutoScaleBorder = 0
        resources.ApplyResources(Me.btnRecentSettingsCancel, "btnRecentSettingsCancel")
        Me.btnRecentSettingsCancel.Name = "btnRecentSettingsCancel"
        Me.HelpProvider1.SetShowHelp(Me.btnRecentSettingsCancel, CType(resources.GetObject("btnRecentSettingsCancel.ShowHelp"), Boolean))
        Me.btnRecentSettingsCancel.UseVisualStyleBackColor = True
        '
        'btnRecentSettingsSave
        '
        Me.btnRecentSettingsSave.AutoScaleBorder = 0
        resources.ApplyResources(Me.btnRecentSettingsSave, "btnRecentSettingsSave")
        Me.btnRecentSettingsSave.Name = "btnRecentSettingsSave"
        Me.HelpProvider1.SetShowHelp(Me.btnRecentSettingsSave, CType(resources.GetObject("btnRecentSettingsSave.ShowHelp"), Boolean))
        Me.btnRecentSettingsSave.UseVisualStyleBackColor = True
        '
        'Label40
        '
        resources.ApplyResources(Me.Label40, "Label40")
        Me.Label40.Name = "Label40"
        Me.HelpProvider1.SetShowHelp(Me.Label40, CType(resources.GetObject("Label40.ShowHelp"), Boolean))
        '
        'Label39
        '
        resources.ApplyResources(Me.Label39, "Label39")
        Me.Label39.Name = "Label39"
        Me.HelpProvider1.SetShowHelp(Me.Label39, CType(resources.GetObject("Label39.ShowHelp"), Boolean))
        '
        'cboRecentFilterTime
        '
        Me.cboRecentFilterTime.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cboRecentFilterTime.FormattingEnabled = True
        Me.cboRecentFilterTime.Items.AddRange(New Object() {resources.GetString("cboRecentFilterTime.Items"), resources.GetString("cboRecentFilterTime.Items1"), resources.GetString("cboRecentFilterTime.Items2"), resources.GetString("cboRecentFilterTime.Items3"), resources.GetString("cboRecentFilterTime.Items4"), resources.GetString("cboRecentFilterTime.Items5"), resources.GetString("cboRecentFilterTime.Items6")})
        resources.ApplyResources(Me.cboRecentFilterTime, "cboRecentFilterTime")
        Me.cboRecentFilterTime.Name = "cboRecentFilterTime"
        Me.HelpProvider1.SetShowHelp(Me.cboRecentFilterTime, CType(resources.GetObject("cboRecentFilterTime.ShowHelp"), Boolean))
        '
        'txtRecentMaxRecords
        '
        resources.ApplyResources(Me.txtRecentMaxRecords, "txtRecentMaxRecords")
        Me.txtRecentMaxRecords.Name = "txtRecentMaxRecords"
        Me.HelpProvider1.SetShowHelp(Me.txtRecentMaxRecords, CType(resources.GetObject("txtRecentMaxRecords.ShowHelp"), Boolean))
        '
        'dgvRecentAct
        '
        Me.dgvRecentAct.AllowUserToAddRows = False
        Me.dgvRecentAct.AllowUserToDeleteRows = False
        Me.dgvRecentAct.AllowUserToResizeRows = False
        DataGridViewCellStyle5.BackColor = Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.dgvRecentAct.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle5
        Me.dgvRecentAct.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Me.dgvRecentAct.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCellsExceptHeaders
        DataGridViewCellStyle2.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = SystemColors.Control
        DataGridViewCellStyle2.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        DataGridViewCellStyle2.ForeColor = SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = DataGridViewTriState.[True]
        Me.dgvRecentAct.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.dgvRecentAct.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvRecentAct.Columns.AddRange(New DataGridViewColumn() {Me.colDgvEmp, Me.colDgvImage, Me.colDgvTimeStamp, Me.colDgvStartZone, Me.colDgvEndZone, Me.colGdvDoor, Me.colDgvReader, Me.Granted, Me.colDgvID})
        DataGridViewCellStyle4.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = SystemColors.Window
        DataGridViewCellStyle4.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        DataGridViewCellStyle4.ForeColor = SystemColors.ControlText
        DataGridViewCellStyle4.SelectionBackColor = SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = DataGridViewTriState.[False]
        Me.dgvRecentAct.DefaultCellStyle = DataGridViewCellStyle4
        resources.ApplyResources(Me.dgvRecentAct, "dgvRecentAct")
        Me.dgvRecentAct.EditMode = DataGridViewEditMode.EditProgrammatically
        Me.dgvRecentAct.Name = "dgvRecentAct"
        Me.dgvRecentAct.ReadOnly = True
        Me.dgvRecentAct.RowTemplate.Height = 24
        Me.HelpProvider1.SetShowHelp(Me.dgvRecentAct, CType(resources.GetObject("dgvRecentAct.ShowHelp"), Boolean))
        '
        'colDgvEmp
        '
        resources.ApplyResources(Me.colDgvEmp, "colDgvEmp")
        Me.colDgvEmp.Name = "colDgvEmp"
        Me.colDgvEmp.ReadOnly = True
        '
        'colDgvImage
        '
        resources.ApplyResources(Me.colDgvImage, "colDgvImage")
        Me.colDgvImage.Name = "colDgvImage"
        Me.colDgvImage.ReadOnly = True
        '
        'colDgvTimeStamp
        '
        resources.ApplyResources(Me.colDgvTimeStamp, "colDgvTimeStamp")
        Me.colDgvTimeStamp.Name = "colDgvTimeStamp"
        Me.colDgvTimeStamp.ReadOnly = True
        '
        'colDgvStartZone
        '
        resources.ApplyResources(Me.colDgvStartZone, "colDgvStartZone")
        Me.colDgvStartZone.Name = "colDgvStartZone"
        Me.colDgvStartZone.ReadOnly = True
        '
        'colDgvEndZone
        '
        resources.ApplyResources(Me.colDgvEndZone, "colDgvEndZone")
        Me.colDgvEndZone.Name = "colDgvEndZone"
        Me.colDgvEndZone.ReadOnly = True
        '
        'colGdvDoor
        '
        resources.ApplyResources(Me.colGdvDoor, "colGdvDoor")
        Me.colGdvDoor.Name = "colGdvDoor"
        Me.colGdvDoor.ReadOnly = True
        '
        'colDgvReader
        '
        resources.ApplyResources(Me.colDgvReader, "colDgvReader")
        Me.colDgvReader.Name = "colDgvReader"
        Me.colDgvReader.ReadOnly = True
        '
        'Granted
        '
        resources.ApplyResources(Me.Granted, "Granted")
        Me.Granted.Name = "Granted"
        Me.Granted.ReadOnly = True
        '
        'colDgvID
        '
        resources.ApplyResources(Me.colDgvID, "colDgvID")
        Me.colDgvID.Name = "colDgvID"
        Me.colDgvID.ReadOnly = True
        '
        'cpActivity
        '
        Me.cpActivity.BackColor = Color.Cyan
        Me.cpActivity.BackColor2 = Color.White
        Me.cpActivity.BorderStyle = BorderStyle.FixedSingle
        Me.cpActivity.BorderWidth = 3
        Me.cpActivity.Controls.Add(Me.lblActivityQueueCount)
        Me.cpActivity.Controls.Add(Me.btnExitEntryActivityRefresh)
        Me.cpActivity.Controls.Add(Me.chkShowImagesRecentAct)
        Me.cpActivity.Controls.Add(Me.btnRecentSettings)
        Me.cpActivity.Controls.Add(Me.lblRecentAct)
        Me.cpActivity.Curvature = 5
        Me.cpActivity.CurveMode = CornerCurveMode.TopLeftAndBottomRight
        resources.ApplyResources(Me.cpActivity, "cpActivity")
        Me.cpActivity.GradientMode = LinearGradientMode.Vertical
        Me.cpActivity.Name = "cpActivity"
        Me.HelpProvider1.SetShowHelp(Me.cpActivity, CType(resources.GetObject("cpActivity.ShowHelp"), Boolean))
        '
        'lblActivityQueueCount
        '
        resources.ApplyResources(Me.lblActivityQueueCount, "lblActivityQueueCount")
        Me.lblActivityQueueCount.Name = "lblActivityQueueCount"
        Me.HelpProvider1.SetShowHelp(Me.lblActivityQueueCount, CType(resources.GetObject("lblActivityQueueCount.ShowHelp"), Boolean))
        '
        'btnExitEntryActivityRefresh
        '
        Me.btnExitEntryActivityRefresh.AutoScaleBorder = 4
        Me.btnExitEntryActivityRefresh.BackColor = SystemColors.Control
        resources.ApplyResources(Me.btnExitEntryActivityRefresh, "btnExitEntryActivityRefresh")
        Me.btnExitEntryActivityRefresh.Name = "btnExitEntryActivityRefresh"
        Me.HelpProvider1.SetShowHelp(Me.btnExitEntryActivityRefresh, CType(resources.GetObject("btnExitEntryActivityRefresh.ShowHelp"), Boolean))
        Me.ttToolTip.SetToolTip(Me.btnExitEntryActivityRefresh, resources.GetString("btnExitEntryActivityRefresh.ToolTip"))
        Me.btnExitEntryActivityRefresh.UseVisualStyleBackColor = False
        '
        'chkShowImagesRecentAct
        '
        resources.ApplyResources(Me.chkShowImagesRecentAct, "chkShowImagesRecentAct")
        Me.chkShowImagesRecentAct.BackColor = SystemColors.Control
        Me.chkShowImagesRecentAct.Name = "chkShowImagesRecentAct"
        Me.HelpProvider1.SetShowHelp(Me.chkShowImagesRecentAct, CType(resources.GetObject("chkShowImagesRecentAct.ShowHelp"), Boolean))
        Me.chkShowImagesRecentAct.Tag = "SKIP HIGHLIGHTING"
        Me.ttToolTip.SetToolTip(Me.chkShowImagesRecentAct, resources.GetString("chkShowImagesRecentAct.ToolTip"))
        Me.chkShowImagesRecentAct.UseVisualStyleBackColor = False
        '
        'btnRecentSettings
        '
        Me.btnRecentSettings.AutoScaleBorder = 4
        Me.btnRecentSettings.BackColor = SystemColors.Control
        resources.ApplyResources(Me.btnRecentSettings, "btnRecentSettings")
        Me.btnRecentSettings.Name = "btnRecentSettings"
        Me.HelpProvider1.SetShowHelp(Me.btnRecentSettings, CType(resources.GetObject("btnRecentSettings.ShowHelp"), Boolean))
        Me.ttToolTip.SetToolTip(Me.btnRecentSettings, resources.GetString("btnRecentSettings.ToolTip"))
        Me.btnRecentSettings.UseVisualStyleBackColor = False
        '
        'lblRecentAct
        '
        resources.ApplyResources(Me.lblRecentAct, "lblRecentAct")
        Me.lblRecentAct.Name = "lblRecentAct"
        Me.HelpProvider1.SetShowHelp(Me.lblRecentAct, CType(resources.GetObject("lblRecentAct.ShowHelp"), Boolean))
        '
        'SplitContainer2
        '
        resources.ApplyResources(Me.SplitContainer2, "SplitContainer2")
        Me.SplitContainer2.FixedPanel = FixedPanel.Panel2
        Me.SplitContainer2.Name = "SplitContainer2"
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.BackColor = SystemColors.ControlLightLight
        Me.SplitContainer2.Panel1.Controls.Add(Me.dgvServerLog)
        Me.SplitContainer2.Panel1.Controls.Add(Me.bnRecords)
        Me.SplitContainer2.Panel1.Controls.Add(Me.lblNoResults)
        Me.SplitContainer2.Panel1.Controls.Add(Me.pnlLogTop)
        Me.HelpProvider1.SetShowHelp(Me.SplitContainer2.Panel1, CType(resources.GetObject("SplitContainer2.Panel1.ShowHelp"), Boolean))
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.rtbServerLogData)
        Me.SplitContainer2.Panel2.Controls.Add(Me.Label87)
        Me.HelpProvider1.SetShowHelp(Me.SplitContainer2.Panel2, CType(resources.GetObject("SplitContainer2.Panel2.ShowHelp"), Boolean))
        Me.HelpProvider1.SetShowHelp(Me.SplitContainer2, CType(resources.GetObject("SplitContainer2.ShowHelp"), Boolean))
        '
        'dgvServerLog
        '
        Me.dgvServerLog.AllowUserToAddRows = False
        Me.dgvServerLog.AllowUserToDeleteRows = False
        Me.dgvServerLog.AutoGenerateColumns = False
        DataGridViewCellStyle11.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle11.BackColor = SystemColors.Control
        DataGridViewCellStyle11.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        DataGridViewCellStyle11.ForeColor = SystemColors.WindowText
        DataGridViewCellStyle11.SelectionBackColor = SystemColors.Highlight
        DataGridViewCellStyle11.SelectionForeColor = SystemColors.HighlightText
        DataGridViewCellStyle11.WrapMode = DataGridViewTriState.[True]
        Me.dgvServerLog.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle11
        Me.dgvServerLog.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvServerLog.Columns.AddRange(New DataGridViewColumn() {Me.colServerLogID, Me.colServerLogTimestamp, Me.colServerLogType, Me.colServerLogSource, Me.colServerLogData})
        Me.dgvServerLog.DataSource = Me.ServerLogsBindingSource
        DataGridViewCellStyle7.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.BackColor = SystemColors.Window
        DataGridViewCellStyle7.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        DataGridViewCellStyle7.ForeColor = SystemColors.ControlText
        DataGridViewCellStyle7.SelectionBackColor = SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = SystemColors.HighlightText
        DataGridViewCellStyle7.WrapMode = DataGridViewTriState.[False]
        Me.dgvServerLog.DefaultCellStyle = DataGridViewCellStyle7
        resources.ApplyResources(Me.dgvServerLog, "dgvServerLog")
        Me.dgvServerLog.EditMode = DataGridViewEditMode.EditProgrammatically
        Me.dgvServerLog.Name = "dgvServerLog"
        Me.dgvServerLog.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Me.HelpProvider1.SetShowHelp(Me.dgvServerLog, CType(resources.GetObject("dgvServerLog.ShowHelp"), Boolean))
        '
        'colServerLogID
        '
        Me.colServerLogID.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        Me.colServerLogID.DataPropertyName = "id"
        resources.ApplyResources(Me.colServerLogID, "colServerLogID")
        Me.colServerLogID.Name = "colServerLogID"
        Me.colServerLogID.Resizable = DataGridViewTriState.[True]
        Me.colServerLogID.SortMode = DataGridViewColumnSortMode.Programmatic
        '
        'colServerLogTimestamp
        '
        Me.colServerLogTimestamp.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        Me.colServerLogTimestamp.DataPropertyName = "timestamp"
        resources.ApplyResources(Me.colServerLogTimestamp, "colServerLogTimestamp")
        Me.colServerLogTimestamp.Name = "colServerLogTimestamp"
        '
        'colServerLogType
        '
        Me.colServerLogType.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        Me.colServerLogType.DataPropertyName = "Type"
        resources.ApplyResources(Me.colServerLogType, "colServerLogType")
        Me.colServerLogType.Name = "colServerLogType"
        Me.colServerLogType.Resizable = DataGridViewTriState.[True]
        Me.colServerLogType.SortMode = DataGridViewColumnSortMode.NotSortable
        '
        'colServerLogSource
        '
        Me.colServerLogSource.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        Me.colServerLogSource.DataPropertyName = "Source"
        resources.ApplyResources(Me.colServerLogSource, "colServerLogSource")
        Me.colServerLogSource.Name = "colServerLogSource"
        Me.colServerLogSource.Resizable = DataGridViewTriState.[True]
        Me.colServerLogSource.SortMode = DataGridViewColumnSortMode.NotSortable
        '
        'colServerLogData
        '
        Me.colServerLogData.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Me.colServerLogData.DataPropertyName = "Data"
        resources.ApplyResources(Me.colServerLogData, "colServerLogData")
        Me.colServerLogData.Name = "colServerLogData"
        '
        'bnRecords
        '
        Me.bnRecords.AddNewItem = Nothing
        Me.bnRecords.CountItem = Me.BindingNavigatorCountItem
        Me.bnRecords.DeleteItem = Nothing
        resources.ApplyResources(Me.bnRecords, "bnRecords")
        Me.bnRecords.ImageScalingSize = New Size(20, 20)
        Me.bnRecords.Items.AddRange(New ToolStripItem() {Me.BindingNavigatorMoveFirstItem, Me.BindingNavigatorMovePreviousItem, Me.BindingNavigatorSeparator, Me.BindingNavigatorPositionItem, Me.BindingNavigatorCountItem, Me.BindingNavigatorSeparator1, Me.BindingNavigatorMoveNextItem, Me.BindingNavigatorMoveLastItem})
        Me.bnRecords.MoveFirstItem = Nothing
        Me.bnRecords.MoveLastItem = Nothing
        Me.bnRecords.MoveNextItem = Nothing
        Me.bnRecords.MovePreviousItem = Nothing
        Me.bnRecords.Name = "bnRecords"
        Me.bnRecords.PositionItem = Me.BindingNavigatorPositionItem
        Me.HelpProvider1.SetShowHelp(Me.bnRecords, CType(resources.GetObject("bnRecords.ShowHelp"), Boolean))
        '
        'BindingNavigatorCountItem
        '
        Me.BindingNavigatorCountItem.Name = "BindingNavigatorCountItem"
        resources.ApplyResources(Me.BindingNavigatorCountItem, "BindingNavigatorCountItem")
        '
        'BindingNavigatorMoveFirstItem
        '
        Me.BindingNavigatorMoveFirstItem.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.BindingNavigatorMoveFirstItem, "BindingNavigatorMoveFirstItem")
        Me.BindingNavigatorMoveFirstItem.Name = "BindingNavigatorMoveFirstItem"
        '
        'BindingNavigatorMovePreviousItem
        '
        Me.BindingNavigatorMovePreviousItem.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.BindingNavigatorMovePreviousItem, "BindingNavigatorMovePreviousItem")
        Me.BindingNavigatorMovePreviousItem.Name = "BindingNavigatorMovePreviousItem"
        '
        'BindingNavigatorSeparator
        '
        Me.BindingNavigatorSeparator.Name = "BindingNavigatorSeparator"
        resources.ApplyResources(Me.BindingNavigatorSeparator, "BindingNavigatorSeparator")
        '
        'BindingNavigatorPositionItem
        '
        resources.ApplyResources(Me.BindingNavigatorPositionItem, "BindingNavigatorPositionItem")
        Me.BindingNavigatorPositionItem.Name = "BindingNavigatorPositionItem"
        '
        'BindingNavigatorSeparator1
        '
        Me.BindingNavigatorSeparator1.Name = "BindingNavigatorSeparator1"
        resources.ApplyResources(Me.BindingNavigatorSeparator1, "BindingNavigatorSeparator1")
        '
        'BindingNavigatorMoveNextItem
        '
        Me.BindingNavigatorMoveNextItem.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.BindingNavigatorMoveNextItem, "BindingNavigatorMoveNextItem")
        Me.BindingNavigatorMoveNextItem.Name = "BindingNavigatorMoveNextItem"
        '
        'BindingNavigatorMoveLastItem
        '
        Me.BindingNavigatorMoveLastItem.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.BindingNavigatorMoveLastItem, "BindingNavigatorMoveLastItem")
        Me.BindingNavigatorMoveLastItem.Name = "BindingNavigatorMoveLastItem"
        '
        'lblNoResults
        '
        resources.ApplyResources(Me.lblNoResults, "lblNoResults")
        Me.lblNoResults.BackColor = Color.White
        Me.lblNoResults.BorderStyle = BorderStyle.FixedSingle
        Me.lblNoResults.ForeColor = Color.Red
        Me.lblNoResults.Name = "lblNoResults"
        Me.HelpProvider1.SetShowHelp(Me.lblNoResults, CType(resources.GetObject("lblNoResults.ShowHelp"), Boolean))
        '
        'pnlLogTop
        '
        Me.pnlLogTop.Controls.Add(Me.filterStatusLabel)
        Me.pnlLogTop.Controls.Add(Me.chkLogStartDate)
        Me.pnlLogTop.Controls.Add(Me.btnLogExport)
        Me.pnlLogTop.Controls.Add(Me.txtSearch)
        Me.pnlLogTop.Controls.Add(Me.Label73)
        Me.pnlLogTop.Controls.Add(Me.btnSearchClr)
        Me.pnlLogTop.Controls.Add(Me.nudLogContext)
        Me.pnlLogTop.Controls.Add(Me.btnSearchGo)
        Me.pnlLogTop.Controls.Add(Me.dtpLogDateEnd)
        Me.pnlLogTop.Controls.Add(Me.Label86)
        Me.pnlLogTop.Controls.Add(Me.chkLogEndDate)
        Me.pnlLogTop.Controls.Add(Me.dtpLogDateStart)
        resources.ApplyResources(Me.pnlLogTop, "pnlLogTop")
        Me.pnlLogTop.Name = "pnlLogTop"
        Me.HelpProvider1.SetShowHelp(Me.pnlLogTop, CType(resources.GetObject("pnlLogTop.ShowHelp"), Boolean))
        '
        'filterStatusLabel
        '
        resources.ApplyResources(Me.filterStatusLabel, "filterStatusLabel")
        Me.filterStatusLabel.Name = "filterStatusLabel"
        Me.HelpProvider1.SetShowHelp(Me.filterStatusLabel, CType(resources.GetObject("filterStatusLabel.ShowHelp"), Boolean))
        '
        'chkLogStartDate
        '
        resources.ApplyResources(Me.chkLogStartDate, "chkLogStartDate")
        Me.chkLogStartDate.Name = "chkLogStartDate"
        Me.HelpProvider1.SetShowHelp(Me.chkLogStartDate, CType(resources.GetObject("chkLogStartDate.ShowHelp"), Boolean))
        Me.chkLogStartDate.UseVisualStyleBackColor = True
        '
        'btnLogExport
        '
        Me.btnLogExport.BackColor = Color.Transparent
        resources.ApplyResources(Me.btnLogExport, "btnLogExport")
        Me.btnLogExport.Name = "btnLogExport"
        Me.HelpProvider1.SetShowHelp(Me.btnLogExport, CType(resources.GetObject("btnLogExport.ShowHelp"), Boolean))
        Me.btnLogExport.UseVisualStyleBackColor = False
        '
        'txtSearch
        '
        resources.ApplyResources(Me.txtSearch, "txtSearch")
        Me.txtSearch.ForeColor = Color.DimGray
        Me.txtSearch.Name = "txtSearch"
        Me.HelpProvider1.SetShowHelp(Me.txtSearch, CType(resources.GetObject("txtSearch.ShowHelp"), Boolean))
        Me.txtSearch.Tag = "SKIP HIGHLIGHTING"
        '
        'Label73
        '
        resources.ApplyResources(Me.Label73, "Label73")
        Me.Label73.Name = "Label73"
        Me.HelpProvider1.SetShowHelp(Me.Label73, CType(resources.GetObject("Label73.ShowHelp"), Boolean))
        '
        'btnSearchClr
        '
        resources.ApplyResources(Me.btnSearchClr, "btnSearchClr")
        Me.btnSearchClr.BackColor = Color.Transparent
        Me.btnSearchClr.Name = "btnSearchClr"
        Me.HelpProvider1.SetShowHelp(Me.btnSearchClr, CType(resources.GetObject("btnSearchClr.ShowHelp"), Boolean))
        Me.btnSearchClr.UseVisualStyleBackColor = False
        '
        'nudLogContext
        '
        resources.ApplyResources(Me.nudLogContext, "nudLogContext")
        Me.nudLogContext.Maximum = New Decimal(New Integer() {50, 0, 0, 0})
        Me.nudLogContext.Name = "nudLogContext"
        Me.HelpProvider1.SetShowHelp(Me.nudLogContext, CType(resources.GetObject("nudLogContext.ShowHelp"), Boolean))
        '
        'btnSearchGo
        '
        resources.ApplyResources(Me.btnSearchGo, "btnSearchGo")
        Me.btnSearchGo.BackColor = Color.Transparent
        Me.btnSearchGo.Name = "btnSearchGo"
        Me.HelpProvider1.SetShowHelp(Me.btnSearchGo, CType(resources.GetObject("btnSearchGo.ShowHelp"), Boolean))
        Me.btnSearchGo.UseVisualStyleBackColor = False
        '
        'dtpLogDateEnd
        '
        resources.ApplyResources(Me.dtpLogDateEnd, "dtpLogDateEnd")
        Me.dtpLogDateEnd.Format = DateTimePickerFormat.Custom
        Me.dtpLogDateEnd.MinDate = New Date(2010, 1, 1, 0, 0, 0, 0)
        Me.dtpLogDateEnd.Name = "dtpLogDateEnd"
        Me.HelpProvider1.SetShowHelp(Me.dtpLogDateEnd, CType(resources.GetObject("dtpLogDateEnd.ShowHelp"), Boolean))
        '
        'Label86
        '
        resources.ApplyResources(Me.Label86, "Label86")
        Me.Label86.Name = "Label86"
        Me.HelpProvider1.SetShowHelp(Me.Label86, CType(resources.GetObject("Label86.ShowHelp"), Boolean))
        '
        'chkLogEndDate
        '
        resources.ApplyResources(Me.chkLogEndDate, "chkLogEndDate")
        Me.chkLogEndDate.Name = "chkLogEndDate"
        Me.HelpProvider1.SetShowHelp(Me.chkLogEndDate, CType(resources.GetObject("chkLogEndDate.ShowHelp"), Boolean))
        Me.chkLogEndDate.UseVisualStyleBackColor = True
        '
        'dtpLogDateStart
        '
        resources.ApplyResources(Me.dtpLogDateStart, "dtpLogDateStart")
        Me.dtpLogDateStart.Format = DateTimePickerFormat.Custom
        Me.dtpLogDateStart.MinDate = New Date(2010, 1, 1, 0, 0, 0, 0)
        Me.dtpLogDateStart.Name = "dtpLogDateStart"
        Me.HelpProvider1.SetShowHelp(Me.dtpLogDateStart, CType(resources.GetObject("dtpLogDateStart.ShowHelp"), Boolean))
        '
        'rtbServerLogData
        '
        resources.ApplyResources(Me.rtbServerLogData, "rtbServerLogData")
        Me.rtbServerLogData.Name = "rtbServerLogData"
        Me.HelpProvider1.SetShowHelp(Me.rtbServerLogData, CType(resources.GetObject("rtbServerLogData.ShowHelp"), Boolean))
        '
        'Label87
        '
        resources.ApplyResources(Me.Label87, "Label87")
        Me.Label87.Name = "Label87"
        Me.HelpProvider1.SetShowHelp(Me.Label87, CType(resources.GetObject("Label87.ShowHelp"), Boolean))
        '
        'cmsMusterList
        '
        Me.cmsMusterList.ImageScalingSize = New Size(20, 20)
        Me.cmsMusterList.Items.AddRange(New ToolStripItem() {Me.MusterUserToolStripMenuItem, Me.EditUserToolStripMenuItem, Me.TextUserToolStripMenuItem})
        Me.cmsMusterList.Name = "ContextMenuStrip1"
        Me.HelpProvider1.SetShowHelp(Me.cmsMusterList, CType(resources.GetObject("cmsMusterList.ShowHelp"), Boolean))
        resources.ApplyResources(Me.cmsMusterList, "cmsMusterList")
        '
        'MusterUserToolStripMenuItem
        '
        Me.MusterUserToolStripMenuItem.Name = "MusterUserToolStripMenuItem"
        resources.ApplyResources(Me.MusterUserToolStripMenuItem, "MusterUserToolStripMenuItem")
        '
        'EditUserToolStripMenuItem
        '
        Me.EditUserToolStripMenuItem.Name = "EditUserToolStripMenuItem"
        resources.ApplyResources(Me.EditUserToolStripMenuItem, "EditUserToolStripMenuItem")
        '
        'TextUserToolStripMenuItem
        '
        Me.TextUserToolStripMenuItem.Name = "TextUserToolStripMenuItem"
        resources.ApplyResources(Me.TextUserToolStripMenuItem, "TextUserToolStripMenuItem")
        '
        'cmsMusterHeader
        '
        Me.cmsMusterHeader.ImageScalingSize = New Size(20, 20)
        Me.cmsMusterHeader.Items.AddRange(New ToolStripItem() {Me.ToolStripMenuItem1, Me.ToolStripMenuItem3})
        Me.cmsMusterHeader.Name = "cmsMusterHeader"
        Me.HelpProvider1.SetShowHelp(Me.cmsMusterHeader, CType(resources.GetObject("cmsMusterHeader.ShowHelp"), Boolean))
        resources.ApplyResources(Me.cmsMusterHeader, "cmsMusterHeader")
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        resources.ApplyResources(Me.ToolStripMenuItem1, "ToolStripMenuItem1")
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        resources.ApplyResources(Me.ToolStripMenuItem3, "ToolStripMenuItem3")
        '
        'SplitContainer1
        '
        Me.SplitContainer1.BackColor = SystemColors.ControlLightLight
        resources.ApplyResources(Me.SplitContainer1, "SplitContainer1")
        Me.SplitContainer1.FixedPanel = FixedPanel.Panel1
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.grbHistoryFilters)
        Me.HelpProvider1.SetShowHelp(Me.SplitContainer1.Panel1, CType(resources.GetObject("SplitContainer1.Panel1.ShowHelp"), Boolean))
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.BackColor = SystemColors.ControlLightLight
        Me.SplitContainer1.Panel2.Controls.Add(Me.dgvActHistory)
        Me.SplitContainer1.Panel2.Controls.Add(Me.Panel16)
        Me.SplitContainer1.Panel2.Controls.Add(Me.lblLoading)
        Me.HelpProvider1.SetShowHelp(Me.SplitContainer1.Panel2, CType(resources.GetObject("SplitContainer1.Panel2.ShowHelp"), Boolean))
        Me.HelpProvider1.SetShowHelp(Me.SplitContainer1, CType(resources.GetObject("SplitContainer1.ShowHelp"), Boolean))
        '
        'grbHistoryFilters
        '
        Me.grbHistoryFilters.Controls.Add(Me.Panel3)
        Me.grbHistoryFilters.Controls.Add(Me.pnlAHFiltersSearchBottom)
        resources.ApplyResources(Me.grbHistoryFilters, "grbHistoryFilters")
        Me.grbHistoryFilters.Name = "grbHistoryFilters"
        Me.HelpProvider1.SetShowHelp(Me.grbHistoryFilters, CType(resources.GetObject("grbHistoryFilters.ShowHelp"), Boolean))
        Me.grbHistoryFilters.TabStop = False
        '
        'Panel3
        '
        resources.ApplyResources(Me.Panel3, "Panel3")
        Me.Panel3.Controls.Add(Me.FlowLayoutPanel2)
        Me.Panel3.Name = "Panel3"
        Me.HelpProvider1.SetShowHelp(Me.Panel3, CType(resources.GetObject("Panel3.ShowHelp"), Boolean))
        '
        'FlowLayoutPanel2
        '
        resources.ApplyResources(Me.FlowLayoutPanel2, "FlowLayoutPanel2")
        Me.FlowLayoutPanel2.Controls.Add(Me.pnlAHFilterDate)
        Me.FlowLayoutPanel2.Controls.Add(Me.pnlAHFilterCompany)
        Me.FlowLayoutPanel2.Controls.Add(Me.pnlAHFilterUser)
        Me.FlowLayoutPanel2.Controls.Add(Me.pnlAHFilterBadge)
        Me.FlowLayoutPanel2.Controls.Add(Me.pnlAHFilterZones)
        Me.FlowLayoutPanel2.Controls.Add(Me.pnlAHFilterDoor)
        Me.FlowLayoutPanel2.Controls.Add(Me.pnlAHFilterReader)
        Me.FlowLayoutPanel2.Controls.Add(Me.pnlAHFilterBadgeTypes)
        Me.FlowLayoutPanel2.Name = "FlowLayoutPanel2"
        Me.HelpProvider1.SetShowHelp(Me.FlowLayoutPanel2, CType(resources.GetObject("FlowLayoutPanel2.ShowHelp"), Boolean))
        '
        'pnlAHFilterDate
        '
        Me.pnlAHFilterDate.Controls.Add(Me.chkDate)
        Me.pnlAHFilterDate.Controls.Add(Me.dtpAHTo)
        Me.pnlAHFilterDate.Controls.Add(Me.dtpAHFrom)
        Me.pnlAHFilterDate.Controls.Add(Me.Label45)
        Me.pnlAHFilterDate.Controls.Add(Me.Label46)
        resources.ApplyResources(Me.pnlAHFilterDate, "pnlAHFilterDate")
        Me.pnlAHFilterDate.Name = "pnlAHFilterDate"
        Me.HelpProvider1.SetShowHelp(Me.pnlAHFilterDate, CType(resources.GetObject("pnlAHFilterDate.ShowHelp"), Boolean))
        '
        'chkDate
        '
        resources.ApplyResources(Me.chkDate, "chkDate")
        Me.chkDate.Name = "chkDate"
        Me.HelpProvider1.SetShowHelp(Me.chkDate, CType(resources.GetObject("chkDate.ShowHelp"), Boolean))
        Me.chkDate.UseVisualStyleBackColor = True
        '
        'dtpAHTo
        '
        resources.ApplyResources(Me.dtpAHTo, "dtpAHTo")
        Me.dtpAHTo.Format = DateTimePickerFormat.Custom
        Me.dtpAHTo.Name = "dtpAHTo"
        Me.HelpProvider1.SetShowHelp(Me.dtpAHTo, CType(resources.GetObject("dtpAHTo.ShowHelp"), Boolean))
        '
        'dtpAHFrom
        '
        resources.ApplyResources(Me.dtpAHFrom, "dtpAHFrom")
        Me.dtpAHFrom.Format = DateTimePickerFormat.Custom
        Me.dtpAHFrom.Name = "dtpAHFrom"
        Me.HelpProvider1.SetShowHelp(Me.dtpAHFrom, CType(resources.GetObject("dtpAHFrom.ShowHelp"), Boolean))
        '
        'Label45
        '
        resources.ApplyResources(Me.Label45, "Label45")
        Me.Label45.Name = "Label45"
        Me.HelpProvider1.SetShowHelp(Me.Label45, CType(resources.GetObject("Label45.ShowHelp"), Boolean))
        '
        'Label46
        '
        resources.ApplyResources(Me.Label46, "Label46")
        Me.Label46.Name = "Label46"
        Me.HelpProvider1.SetShowHelp(Me.Label46, CType(resources.GetObject("Label46.ShowHelp"), Boolean))
        '
        'pnlAHFilterCompany
        '
        Me.pnlAHFilterCompany.Controls.Add(Me.chkCompany)
        Me.pnlAHFilterCompany.Controls.Add(Me.cboAHCompanies)
        resources.ApplyResources(Me.pnlAHFilterCompany, "pnlAHFilterCompany")
        Me.pnlAHFilterCompany.Name = "pnlAHFilterCompany"
        Me.HelpProvider1.SetShowHelp(Me.pnlAHFilterCompany, CType(resources.GetObject("pnlAHFilterCompany.ShowHelp"), Boolean))
        '
        'chkCompany
        '
        resources.ApplyResources(Me.chkCompany, "chkCompany")
        Me.chkCompany.Name = "chkCompany"
        Me.HelpProvider1.SetShowHelp(Me.chkCompany, CType(resources.GetObject("chkCompany.ShowHelp"), Boolean))
        Me.chkCompany.UseVisualStyleBackColor = True
        '
        'cboAHCompanies
        '
        resources.ApplyResources(Me.cboAHCompanies, "cboAHCompanies")
        Me.cboAHCompanies.FormattingEnabled = True
        Me.cboAHCompanies.Name = "cboAHCompanies"
        Me.HelpProvider1.SetShowHelp(Me.cboAHCompanies, CType(resources.GetObject("cboAHCompanies.ShowHelp"), Boolean))
        Me.cboAHCompanies.Sorted = True
        '
        'pnlAHFilterUser
        '
        Me.pnlAHFilterUser.Controls.Add(Me.chkUser)
        Me.pnlAHFilterUser.Controls.Add(Me.cboAHUsers)
        resources.ApplyResources(Me.pnlAHFilterUser, "pnlAHFilterUser")
        Me.pnlAHFilterUser.Name = "pnlAHFilterUser"
        Me.HelpProvider1.SetShowHelp(Me.pnlAHFilterUser, CType(resources.GetObject("pnlAHFilterUser.ShowHelp"), Boolean))
        '
        'chkUser
        '
        resources.ApplyResources(Me.chkUser, "chkUser")
        Me.chkUser.Name = "chkUser"
        Me.HelpProvider1.SetShowHelp(Me.chkUser, CType(resources.GetObject("chkUser.ShowHelp"), Boolean))
        Me.chkUser.UseVisualStyleBackColor = True
        '
        'cboAHUsers
        '
        resources.ApplyResources(Me.cboAHUsers, "cboAHUsers")
        Me.cboAHUsers.Name = "cboAHUsers"
        Me.HelpProvider1.SetShowHelp(Me.cboAHUsers, CType(resources.GetObject("cboAHUsers.ShowHelp"), Boolean))
        '
        'pnlAHFilterBadge
        '
        Me.pnlAHFilterBadge.Controls.Add(Me.txtAHBadge)
        Me.pnlAHFilterBadge.Controls.Add(Me.chkBadgeNo)
        resources.ApplyResources(Me.pnlAHFilterBadge, "pnlAHFilterBadge")
        Me.pnlAHFilterBadge.Name = "pnlAHFilterBadge"
        Me.HelpProvider1.SetShowHelp(Me.pnlAHFilterBadge, CType(resources.GetObject("pnlAHFilterBadge.ShowHelp"), Boolean))
        '
        'txtAHBadge
        '
        resources.ApplyResources(Me.txtAHBadge, "txtAHBadge")
        Me.txtAHBadge.Name = "txtAHBadge"
        Me.HelpProvider1.SetShowHelp(Me.txtAHBadge, CType(resources.GetObject("txtAHBadge.ShowHelp"), Boolean))
        Me.ttToolTip.SetToolTip(Me.txtAHBadge, resources.GetString("txtAHBadge.ToolTip"))
        '
        'chkBadgeNo
        '
        resources.ApplyResources(Me.chkBadgeNo, "chkBadgeNo")
        Me.chkBadgeNo.Name = "chkBadgeNo"
        Me.HelpProvider1.SetShowHelp(Me.chkBadgeNo, CType(resources.GetObject("chkBadgeNo.ShowHelp"), Boolean))
        Me.chkBadgeNo.UseVisualStyleBackColor = True
        '
        'pnlAHFilterZones
        '
        Me.pnlAHFilterZones.Controls.Add(Me.chkZones)
        Me.pnlAHFilterZones.Controls.Add(Me.lstAHZones)
        resources.ApplyResources(Me.pnlAHFilterZones, "pnlAHFilterZones")
        Me.pnlAHFilterZones.Name = "pnlAHFilterZones"
        Me.HelpProvider1.SetShowHelp(Me.pnlAHFilterZones, CType(resources.GetObject("pnlAHFilterZones.ShowHelp"), Boolean))
        '
        'chkZones
        '
        resources.ApplyResources(Me.chkZones, "chkZones")
        Me.chkZones.Name = "chkZones"
        Me.HelpProvider1.SetShowHelp(Me.chkZones, CType(resources.GetObject("chkZones.ShowHelp"), Boolean))
        Me.chkZones.UseVisualStyleBackColor = True
        '
        'lstAHZones
        '
        resources.ApplyResources(Me.lstAHZones, "lstAHZones")
        Me.lstAHZones.FormattingEnabled = True
        Me.lstAHZones.Name = "lstAHZones"
        Me.lstAHZones.SelectionMode = SelectionMode.MultiExtended
        Me.HelpProvider1.SetShowHelp(Me.lstAHZones, CType(resources.GetObject("lstAHZones.ShowHelp"), Boolean))
        Me.lstAHZones.Sorted = True
        '
        'pnlAHFilterDoor
        '
        Me.pnlAHFilterDoor.Controls.Add(Me.chkDoor)
        Me.pnlAHFilterDoor.Controls.Add(Me.cboAHDoors)
        resources.ApplyResources(Me.pnlAHFilterDoor, "pnlAHFilterDoor")
        Me.pnlAHFilterDoor.Name = "pnlAHFilterDoor"
        Me.HelpProvider1.SetShowHelp(Me.pnlAHFilterDoor, CType(resources.GetObject("pnlAHFilterDoor.ShowHelp"), Boolean))
        '
        'chkDoor
        '
        resources.ApplyResources(Me.chkDoor, "chkDoor")
        Me.chkDoor.Name = "chkDoor"
        Me.HelpProvider1.SetShowHelp(Me.chkDoor, CType(resources.GetObject("chkDoor.ShowHelp"), Boolean))
        Me.chkDoor.UseVisualStyleBackColor = True
        '
        'cboAHDoors
        '
        resources.ApplyResources(Me.cboAHDoors, "cboAHDoors")
        Me.cboAHDoors.FormattingEnabled = True
        Me.cboAHDoors.Name = "cboAHDoors"
        Me.HelpProvider1.SetShowHelp(Me.cboAHDoors, CType(resources.GetObject("cboAHDoors.ShowHelp"), Boolean))
        Me.cboAHDoors.Sorted = True
        '
        'pnlAHFilterReader
        '
        Me.pnlAHFilterReader.Controls.Add(Me.chkReader)
        Me.pnlAHFilterReader.Controls.Add(Me.cboAHReaders)
        resources.ApplyResources(Me.pnlAHFilterReader, "pnlAHFilterReader")
        Me.pnlAHFilterReader.Name = "pnlAHFilterReader"
        Me.HelpProvider1.SetShowHelp(Me.pnlAHFilterReader, CType(resources.GetObject("pnlAHFilterReader.ShowHelp"), Boolean))
        '
        'chkReader
        '
        resources.ApplyResources(Me.chkReader, "chkReader")
        Me.chkReader.Name = "chkReader"
        Me.HelpProvider1.SetShowHelp(Me.chkReader, CType(resources.GetObject("chkReader.ShowHelp"), Boolean))
        Me.chkReader.UseVisualStyleBackColor = True
        '
        'cboAHReaders
        '
        resources.ApplyResources(Me.cboAHReaders, "cboAHReaders")
        Me.cboAHReaders.FormattingEnabled = True
        Me.cboAHReaders.Name = "cboAHReaders"
        Me.HelpProvider1.SetShowHelp(Me.cboAHReaders, CType(resources.GetObject("cboAHReaders.ShowHelp"), Boolean))
        Me.cboAHReaders.Sorted = True
        '
        'pnlAHFilterBadgeTypes
        '
        Me.pnlAHFilterBadgeTypes.Controls.Add(Me.chkAHBadgeTypes)
        Me.pnlAHFilterBadgeTypes.Controls.Add(Me.cboAHBadgeTypes)
        resources.ApplyResources(Me.pnlAHFilterBadgeTypes, "pnlAHFilterBadgeTypes")
        Me.pnlAHFilterBadgeTypes.Name = "pnlAHFilterBadgeTypes"
        Me.HelpProvider1.SetShowHelp(Me.pnlAHFilterBadgeTypes, CType(resources.GetObject("pnlAHFilterBadgeTypes.ShowHelp"), Boolean))
        '
        'chkAHBadgeTypes
        '
        resources.ApplyResources(Me.chkAHBadgeTypes, "chkAHBadgeTypes")
        Me.chkAHBadgeTypes.Name = "chkAHBadgeTypes"
        Me.HelpProvider1.SetShowHelp(Me.chkAHBadgeTypes, CType(resources.GetObject("chkAHBadgeTypes.ShowHelp"), Boolean))
        Me.chkAHBadgeTypes.UseVisualStyleBackColor = True
        '
        'cboAHBadgeTypes
        '
        resources.ApplyResources(Me.cboAHBadgeTypes, "cboAHBadgeTypes")
        Me.cboAHBadgeTypes.FormattingEnabled = True
        Me.cboAHBadgeTypes.Name = "cboAHBadgeTypes"
        Me.HelpProvider1.SetShowHelp(Me.cboAHBadgeTypes, CType(resources.GetObject("cboAHBadgeTypes.ShowHelp"), Boolean))
        Me.cboAHBadgeTypes.Sorted = True
        '
        'pnlAHFiltersSearchBottom
        '
        Me.pnlAHFiltersSearchBottom.Controls.Add(Me.btnHistorySearch)
        Me.pnlAHFiltersSearchBottom.Controls.Add(Me.chkAHPairedActivities)
        Me.pnlAHFiltersSearchBottom.Controls.Add(Me.chkAHShowDeleted)
        resources.ApplyResources(Me.pnlAHFiltersSearchBottom, "pnlAHFiltersSearchBottom")
        Me.pnlAHFiltersSearchBottom.Name = "pnlAHFiltersSearchBottom"
        Me.HelpProvider1.SetShowHelp(Me.pnlAHFiltersSearchBottom, CType(resources.GetObject("pnlAHFiltersSearchBottom.ShowHelp"), Boolean))
        '
        'btnHistorySearch
        '
        resources.ApplyResources(Me.btnHistorySearch, "btnHistorySearch")
        Me.btnHistorySearch.Name = "btnHistorySearch"
        Me.HelpProvider1.SetShowHelp(Me.btnHistorySearch, CType(resources.GetObject("btnHistorySearch.ShowHelp"), Boolean))
        Me.btnHistorySearch.UseVisualStyleBackColor = True
        '
        'chkAHPairedActivities
        '
        resources.ApplyResources(Me.chkAHPairedActivities, "chkAHPairedActivities")
        Me.chkAHPairedActivities.BackColor = Color.Transparent
        Me.chkAHPairedActivities.Name = "chkAHPairedActivities"
        Me.HelpProvider1.SetShowHelp(Me.chkAHPairedActivities, CType(resources.GetObject("chkAHPairedActivities.ShowHelp"), Boolean))
        Me.chkAHPairedActivities.UseVisualStyleBackColor = False
        '
        'chkAHShowDeleted
        '
        resources.ApplyResources(Me.chkAHShowDeleted, "chkAHShowDeleted")
        Me.chkAHShowDeleted.Name = "chkAHShowDeleted"
        Me.HelpProvider1.SetShowHelp(Me.chkAHShowDeleted, CType(resources.GetObject("chkAHShowDeleted.ShowHelp"), Boolean))
        Me.chkAHShowDeleted.UseVisualStyleBackColor = True
        '
        'dgvActHistory
        '
        Me.dgvActHistory.AllowUserToAddRows = False
        Me.dgvActHistory.AllowUserToDeleteRows = False
        Me.dgvActHistory.AllowUserToResizeRows = False
        Me.dgvActHistory.CellBorderStyle = DataGridViewCellBorderStyle.None
        DataGridViewCellStyle8.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle8.BackColor = SystemColors.Control
        DataGridViewCellStyle8.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        DataGridViewCellStyle8.ForeColor = SystemColors.WindowText
        DataGridViewCellStyle8.SelectionBackColor = SystemColors.Highlight
        DataGridViewCellStyle8.SelectionForeColor = SystemColors.HighlightText
        DataGridViewCellStyle8.WrapMode = DataGridViewTriState.[True]
        Me.dgvActHistory.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle8
        Me.dgvActHistory.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle9.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle9.BackColor = SystemColors.Window
        DataGridViewCellStyle9.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        DataGridViewCellStyle9.ForeColor = SystemColors.ControlText
        DataGridViewCellStyle9.SelectionBackColor = SystemColors.Highlight
        DataGridViewCellStyle9.SelectionForeColor = SystemColors.HighlightText
        DataGridViewCellStyle9.WrapMode = DataGridViewTriState.[False]
        Me.dgvActHistory.DefaultCellStyle = DataGridViewCellStyle9
        resources.ApplyResources(Me.dgvActHistory, "dgvActHistory")
        Me.dgvActHistory.EditMode = DataGridViewEditMode.EditProgrammatically
        Me.dgvActHistory.MultiSelect = False
        Me.dgvActHistory.Name = "dgvActHistory"
        Me.dgvActHistory.ReadOnly = True
        Me.dgvActHistory.RowTemplate.DividerHeight = 1
        Me.dgvActHistory.RowTemplate.Height = 26
        Me.dgvActHistory.RowTemplate.ReadOnly = True
        Me.dgvActHistory.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Me.HelpProvider1.SetShowHelp(Me.dgvActHistory, CType(resources.GetObject("dgvActHistory.ShowHelp"), Boolean))
        '
        'Panel16
        '
        Me.Panel16.Controls.Add(Me.lblAHRecordCount)
        Me.Panel16.Controls.Add(Me.cboAHMaxRecords)
        Me.Panel16.Controls.Add(Me.lblAHNewRecords)
        Me.Panel16.Controls.Add(Me.btnPrintActivity)
        Me.Panel16.Controls.Add(Me.Label27)
        resources.ApplyResources(Me.Panel16, "Panel16")
        Me.Panel16.Name = "Panel16"
        Me.HelpProvider1.SetShowHelp(Me.Panel16, CType(resources.GetObject("Panel16.ShowHelp"), Boolean))
        '
        'lblAHRecordCount
        '
        resources.ApplyResources(Me.lblAHRecordCount, "lblAHRecordCount")
        Me.lblAHRecordCount.BackColor = Color.Transparent
        Me.lblAHRecordCount.Name = "lblAHRecordCount"
        Me.HelpProvider1.SetShowHelp(Me.lblAHRecordCount, CType(resources.GetObject("lblAHRecordCount.ShowHelp"), Boolean))
        '
        'cboAHMaxRecords
        '
        resources.ApplyResources(Me.cboAHMaxRecords, "cboAHMaxRecords")
        Me.cboAHMaxRecords.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cboAHMaxRecords.FormattingEnabled = True
        Me.cboAHMaxRecords.Items.AddRange(New Object() {resources.GetString("cboAHMaxRecords.Items"), resources.GetString("cboAHMaxRecords.Items1"), resources.GetString("cboAHMaxRecords.Items2"), resources.GetString("cboAHMaxRecords.Items3")})
        Me.cboAHMaxRecords.Name = "cboAHMaxRecords"
        Me.HelpProvider1.SetShowHelp(Me.cboAHMaxRecords, CType(resources.GetObject("cboAHMaxRecords.ShowHelp"), Boolean))
        '
        'lblAHNewRecords
        '
        Me.lblAHNewRecords.BackColor = Color.Transparent
        Me.lblAHNewRecords.ForeColor = Color.Red
        resources.ApplyResources(Me.lblAHNewRecords, "lblAHNewRecords")
        Me.lblAHNewRecords.Name = "lblAHNewRecords"
        Me.HelpProvider1.SetShowHelp(Me.lblAHNewRecords, CType(resources.GetObject("lblAHNewRecords.ShowHelp"), Boolean))
        '
        'btnPrintActivity
        '
        resources.ApplyResources(Me.btnPrintActivity, "btnPrintActivity")
        Me.btnPrintActivity.Name = "btnPrintActivity"
        Me.HelpProvider1.SetShowHelp(Me.btnPrintActivity, CType(resources.GetObject("btnPrintActivity.ShowHelp"), Boolean))
        Me.ttToolTip.SetToolTip(Me.btnPrintActivity, resources.GetString("btnPrintActivity.ToolTip"))
        Me.btnPrintActivity.UseVisualStyleBackColor = True
        '
        'Label27
        '
        resources.ApplyResources(Me.Label27, "Label27")
        Me.Label27.BackColor = Color.Transparent
        Me.Label27.Name = "Label27"
        Me.HelpProvider1.SetShowHelp(Me.Label27, CType(resources.GetObject("Label27.ShowHelp"), Boolean))
        '
        'lblLoading
        '
        resources.ApplyResources(Me.lblLoading, "lblLoading")
        Me.lblLoading.BackColor = Color.NavajoWhite
        Me.lblLoading.ForeColor = Color.Firebrick
        Me.lblLoading.Name = "lblLoading"
        Me.HelpProvider1.SetShowHelp(Me.lblLoading, CType(resources.GetObject("lblLoading.ShowHelp"), Boolean))
        '
        'tcMainTabs
        '
        Me.tcMainTabs.Controls.Add(Me.tabEvents)
        Me.tcMainTabs.Controls.Add(Me.tabQuestionnaire)
        Me.tcMainTabs.Controls.Add(Me.tabMain)
        Me.tcMainTabs.Controls.Add(Me.tabMuster)
        Me.tcMainTabs.Controls.Add(Me.tabActivityHistory)
        Me.tcMainTabs.Controls.Add(Me.tabMessages)
        Me.tcMainTabs.Controls.Add(Me.tabEdit)
        Me.tcMainTabs.Controls.Add(Me.tabServerActivity)
        Me.tcMainTabs.Controls.Add(Me.tabAlarms)
        resources.ApplyResources(Me.tcMainTabs, "tcMainTabs")
        Me.tcMainTabs.Name = "tcMainTabs"
        Me.tcMainTabs.SelectedIndex = 0
        Me.HelpProvider1.SetShowHelp(Me.tcMainTabs, CType(resources.GetObject("tcMainTabs.ShowHelp"), Boolean))
        '
        'tabEvents
        '
        Me.tabEvents.Controls.Add(Me.DockPanelEvents)
        resources.ApplyResources(Me.tabEvents, "tabEvents")
        Me.tabEvents.Name = "tabEvents"
        Me.HelpProvider1.SetShowHelp(Me.tabEvents, CType(resources.GetObject("tabEvents.ShowHelp"), Boolean))
        Me.tabEvents.UseVisualStyleBackColor = True
        '
        'DockPanelEvents
        '
        resources.ApplyResources(Me.DockPanelEvents, "DockPanelEvents")
        Me.DockPanelEvents.DockBackColor = Color.FromArgb(CType(CType(238, Byte), Integer), CType(CType(238, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.DockPanelEvents.DocumentStyle = WeifenLuo.WinFormsUI.Docking.DocumentStyle.DockingSdi
        Me.DockPanelEvents.Name = "DockPanelEvents"
        Me.DockPanelEvents.ShowAutoHideContentOnHover = False
        Me.HelpProvider1.SetShowHelp(Me.DockPanelEvents, CType(resources.GetObject("DockPanelEvents.ShowHelp"), Boolean))
        Me.DockPanelEvents.Theme = Me.VS2015LightTheme1
        '
        'tabQuestionnaire
        '
        Me.tabQuestionnaire.Controls.Add(Me.DockPanelQuestionnaire)
        resources.ApplyResources(Me.tabQuestionnaire, "tabQuestionnaire")
        Me.tabQuestionnaire.Name = "tabQuestionnaire"
        Me.HelpProvider1.SetShowHelp(Me.tabQuestionnaire, CType(resources.GetObject("tabQuestionnaire.ShowHelp"), Boolean))
        Me.tabQuestionnaire.UseVisualStyleBackColor = True
        '
        'DockPanelQuestionnaire
        '
        resources.ApplyResources(Me.DockPanelQuestionnaire, "DockPanelQuestionnaire")
        Me.DockPanelQuestionnaire.DockBackColor = Color.FromArgb(CType(CType(238, Byte), Integer), CType(CType(238, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.DockPanelQuestionnaire.DocumentStyle = WeifenLuo.WinFormsUI.Docking.DocumentStyle.DockingSdi
        Me.DockPanelQuestionnaire.Name = "DockPanelQuestionnaire"
        Me.DockPanelQuestionnaire.ShowAutoHideContentOnHover = False
        Me.HelpProvider1.SetShowHelp(Me.DockPanelQuestionnaire, CType(resources.GetObject("DockPanelQuestionnaire.ShowHelp"), Boolean))
        Me.DockPanelQuestionnaire.Theme = Me.VS2015LightTheme1
        '
        'tabMain
        '
        Me.tabMain.BackColor = Color.LightCyan
        Me.tabMain.Controls.Add(Me.SplConMain)
        resources.ApplyResources(Me.tabMain, "tabMain")
        Me.tabMain.Name = "tabMain"
        Me.HelpProvider1.SetShowHelp(Me.tabMain, CType(resources.GetObject("tabMain.ShowHelp"), Boolean))
        Me.tabMain.UseVisualStyleBackColor = True
        '
        'tabMuster
        '
        Me.tabMuster.Controls.Add(Me.DockPanelMuster)
        resources.ApplyResources(Me.tabMuster, "tabMuster")
        Me.tabMuster.Name = "tabMuster"
        Me.HelpProvider1.SetShowHelp(Me.tabMuster, CType(resources.GetObject("tabMuster.ShowHelp"), Boolean))
        Me.tabMuster.UseVisualStyleBackColor = True
        '
        'DockPanelMuster
        '
        resources.ApplyResources(Me.DockPanelMuster, "DockPanelMuster")
        Me.DockPanelMuster.DockBackColor = Color.FromArgb(CType(CType(238, Byte), Integer), CType(CType(238, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.DockPanelMuster.DocumentStyle = WeifenLuo.WinFormsUI.Docking.DocumentStyle.DockingSdi
        Me.DockPanelMuster.Name = "DockPanelMuster"
        Me.DockPanelMuster.ShowAutoHideContentOnHover = False
        Me.HelpProvider1.SetShowHelp(Me.DockPanelMuster, CType(resources.GetObject("DockPanelMuster.ShowHelp"), Boolean))
        Me.DockPanelMuster.Theme = Me.VS2015LightTheme1
        '
        'tabActivityHistory
        '
        Me.tabActivityHistory.BackColor = SystemColors.ControlLightLight
        Me.tabActivityHistory.Controls.Add(Me.SplitContainer1)
        resources.ApplyResources(Me.tabActivityHistory, "tabActivityHistory")
        Me.tabActivityHistory.Name = "tabActivityHistory"
        Me.HelpProvider1.SetShowHelp(Me.tabActivityHistory, CType(resources.GetObject("tabActivityHistory.ShowHelp"), Boolean))
        '
        'tabMessages
        '
        Me.tabMessages.BackColor = SystemColors.ControlLightLight
        Me.tabMessages.Controls.Add(Me.dgvMessages)
        Me.tabMessages.Controls.Add(Me.GroupBox8)
        Me.tabMessages.Controls.Add(Me.GroupBox2)
        resources.ApplyResources(Me.tabMessages, "tabMessages")
        Me.tabMessages.Name = "tabMessages"
        Me.HelpProvider1.SetShowHelp(Me.tabMessages, CType(resources.GetObject("tabMessages.ShowHelp"), Boolean))
        '
        'dgvMessages
        '
        Me.dgvMessages.AllowUserToAddRows = False
        Me.dgvMessages.AllowUserToDeleteRows = False
        DataGridViewCellStyle10.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle10.BackColor = SystemColors.Control
        DataGridViewCellStyle10.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        DataGridViewCellStyle10.ForeColor = SystemColors.WindowText
        DataGridViewCellStyle10.SelectionBackColor = SystemColors.Highlight
        DataGridViewCellStyle10.SelectionForeColor = SystemColors.HighlightText
        DataGridViewCellStyle10.WrapMode = DataGridViewTriState.[True]
        Me.dgvMessages.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle10
        Me.dgvMessages.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvMessages.Columns.AddRange(New DataGridViewColumn() {Me.colType, Me.colMessage, Me.colReader, Me.colMessageTimestamp, Me.columnDoor, Me.colMessageEmployee})
        DataGridViewCellStyle6.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = SystemColors.Window
        DataGridViewCellStyle6.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        DataGridViewCellStyle6.ForeColor = SystemColors.ControlText
        DataGridViewCellStyle6.SelectionBackColor = SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = SystemColors.HighlightText
        DataGridViewCellStyle6.WrapMode = DataGridViewTriState.[False]
        Me.dgvMessages.DefaultCellStyle = DataGridViewCellStyle6
        resources.ApplyResources(Me.dgvMessages, "dgvMessages")
        Me.dgvMessages.Name = "dgvMessages"
        Me.dgvMessages.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Me.HelpProvider1.SetShowHelp(Me.dgvMessages, CType(resources.GetObject("dgvMessages.ShowHelp"), Boolean))
        '
        'colType
        '
        Me.colType.DataPropertyName = "message_type_name"
        resources.ApplyResources(Me.colType, "colType")
        Me.colType.Name = "colType"
        Me.colType.ReadOnly = True
        '
        'colMessage
        '
        Me.colMessage.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Me.colMessage.DataPropertyName = "content"
        Me.colMessage.FillWeight = 200.0!
        resources.ApplyResources(Me.colMessage, "colMessage")
        Me.colMessage.Name = "colMessage"
        Me.colMessage.ReadOnly = True
        '
        'colReader
        '
        Me.colReader.DataPropertyName = "reader"
        resources.ApplyResources(Me.colReader, "colReader")
        Me.colReader.Name = "colReader"
        Me.colReader.ReadOnly = True
        '
        'colMessageTimestamp
        '
        Me.colMessageTimestamp.DataPropertyName = "timestamp"
        resources.ApplyResources(Me.colMessageTimestamp, "colMessageTimestamp")
        Me.colMessageTimestamp.Name = "colMessageTimestamp"
        Me.colMessageTimestamp.ReadOnly = True
        '
        'columnDoor
        '
        Me.columnDoor.DataPropertyName = "door"
        resources.ApplyResources(Me.columnDoor, "columnDoor")
        Me.columnDoor.Name = "columnDoor"
        Me.columnDoor.ReadOnly = True
        '
        'colMessageEmployee
        '
        Me.colMessageEmployee.DataPropertyName = "user_name"
        resources.ApplyResources(Me.colMessageEmployee, "colMessageEmployee")
        Me.colMessageEmployee.Name = "colMessageEmployee"
        Me.colMessageEmployee.ReadOnly = True
        '
        'GroupBox8
        '
        Me.GroupBox8.Controls.Add(Me.pnlMessageFileInfo)
        Me.GroupBox8.Controls.Add(Me.clbMessageReaders)
        Me.GroupBox8.Controls.Add(Me.Label53)
        Me.GroupBox8.Controls.Add(Me.btnSendCanned)
        Me.GroupBox8.Controls.Add(Me.cboMessageType)
        Me.GroupBox8.Controls.Add(Me.Label31)
        Me.GroupBox8.Controls.Add(Me.pnlMessageOther)
        Me.GroupBox8.Controls.Add(Me.pnlCustomMessage)
        Me.GroupBox8.Controls.Add(Me.pnlResendActivity)
        resources.ApplyResources(Me.GroupBox8, "GroupBox8")
        Me.GroupBox8.Name = "GroupBox8"
        Me.HelpProvider1.SetShowHelp(Me.GroupBox8, CType(resources.GetObject("GroupBox8.ShowHelp"), Boolean))
        Me.GroupBox8.TabStop = False
        '
        'pnlMessageFileInfo
        '
        resources.ApplyResources(Me.pnlMessageFileInfo, "pnlMessageFileInfo")
        Me.pnlMessageFileInfo.Controls.Add(Me.Label142)
        Me.pnlMessageFileInfo.Controls.Add(Me.Label33)
        Me.pnlMessageFileInfo.Controls.Add(Me.txtAdditionArguments)
        Me.pnlMessageFileInfo.Controls.Add(Me.cboMessageFileName)
        Me.pnlMessageFileInfo.Controls.Add(Me.btnAddFile)
        Me.pnlMessageFileInfo.Name = "pnlMessageFileInfo"
        Me.HelpProvider1.SetShowHelp(Me.pnlMessageFileInfo, CType(resources.GetObject("pnlMessageFileInfo.ShowHelp"), Boolean))
        '
        'Label142
        '
        resources.ApplyResources(Me.Label142, "Label142")
        Me.Label142.Name = "Label142"
        Me.HelpProvider1.SetShowHelp(Me.Label142, CType(resources.GetObject("Label142.ShowHelp"), Boolean))
        '
        'Label33
        '
        resources.ApplyResources(Me.Label33, "Label33")
        Me.Label33.Name = "Label33"
        Me.HelpProvider1.SetShowHelp(Me.Label33, CType(resources.GetObject("Label33.ShowHelp"), Boolean))
        '
        'txtAdditionArguments
        '
        resources.ApplyResources(Me.txtAdditionArguments, "txtAdditionArguments")
        Me.txtAdditionArguments.Name = "txtAdditionArguments"
        Me.HelpProvider1.SetShowHelp(Me.txtAdditionArguments, CType(resources.GetObject("txtAdditionArguments.ShowHelp"), Boolean))
        '
        'cboMessageFileName
        '
        Me.cboMessageFileName.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cboMessageFileName.FormattingEnabled = True
        resources.ApplyResources(Me.cboMessageFileName, "cboMessageFileName")
        Me.cboMessageFileName.Name = "cboMessageFileName"
        Me.HelpProvider1.SetShowHelp(Me.cboMessageFileName, CType(resources.GetObject("cboMessageFileName.ShowHelp"), Boolean))
        '
        'btnAddFile
        '
        resources.ApplyResources(Me.btnAddFile, "btnAddFile")
        Me.btnAddFile.Name = "btnAddFile"
        Me.HelpProvider1.SetShowHelp(Me.btnAddFile, CType(resources.GetObject("btnAddFile.ShowHelp"), Boolean))
        Me.btnAddFile.UseVisualStyleBackColor = True
        '
        'clbMessageReaders
        '
        resources.ApplyResources(Me.clbMessageReaders, "clbMessageReaders")
        Me.clbMessageReaders.CheckOnClick = True
        Me.clbMessageReaders.FormattingEnabled = True
        Me.clbMessageReaders.Name = "clbMessageReaders"
        Me.HelpProvider1.SetShowHelp(Me.clbMessageReaders, CType(resources.GetObject("clbMessageReaders.ShowHelp"), Boolean))
        '
        'Label53
        '
        resources.ApplyResources(Me.Label53, "Label53")
        Me.Label53.Name = "Label53"
        Me.HelpProvider1.SetShowHelp(Me.Label53, CType(resources.GetObject("Label53.ShowHelp"), Boolean))
        '
        'btnSendCanned
        '
        resources.ApplyResources(Me.btnSendCanned, "btnSendCanned")
        Me.btnSendCanned.Name = "btnSendCanned"
        Me.HelpProvider1.SetShowHelp(Me.btnSendCanned, CType(resources.GetObject("btnSendCanned.ShowHelp"), Boolean))
        Me.btnSendCanned.UseVisualStyleBackColor = True
        '
        'cboMessageType
        '
        resources.ApplyResources(Me.cboMessageType, "cboMessageType")
        Me.cboMessageType.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cboMessageType.FormattingEnabled = True
        Me.cboMessageType.Name = "cboMessageType"
        Me.HelpProvider1.SetShowHelp(Me.cboMessageType, CType(resources.GetObject("cboMessageType.ShowHelp"), Boolean))
        '
        'Label31
        '
        resources.ApplyResources(Me.Label31, "Label31")
        Me.Label31.Name = "Label31"
        Me.HelpProvider1.SetShowHelp(Me.Label31, CType(resources.GetObject("Label31.ShowHelp"), Boolean))
        '
        'pnlMessageOther
        '
        resources.ApplyResources(Me.pnlMessageOther, "pnlMessageOther")
        Me.pnlMessageOther.Controls.Add(Me.txtMessageOtherInfo)
        Me.pnlMessageOther.Controls.Add(Me.Label143)
        Me.pnlMessageOther.Name = "pnlMessageOther"
        Me.HelpProvider1.SetShowHelp(Me.pnlMessageOther, CType(resources.GetObject("pnlMessageOther.ShowHelp"), Boolean))
        '
        'txtMessageOtherInfo
        '
        resources.ApplyResources(Me.txtMessageOtherInfo, "txtMessageOtherInfo")
        Me.txtMessageOtherInfo.Name = "txtMessageOtherInfo"
        Me.txtMessageOtherInfo.ReadOnly = True
        Me.HelpProvider1.SetShowHelp(Me.txtMessageOtherInfo, CType(resources.GetObject("txtMessageOtherInfo.ShowHelp"), Boolean))
        '
        'Label143
        '
        resources.ApplyResources(Me.Label143, "Label143")
        Me.Label143.Name = "Label143"
        Me.HelpProvider1.SetShowHelp(Me.Label143, CType(resources.GetObject("Label143.ShowHelp"), Boolean))
        '
        'pnlCustomMessage
        '
        resources.ApplyResources(Me.pnlCustomMessage, "pnlCustomMessage")
        Me.pnlCustomMessage.Controls.Add(Me.txtMessage)
        Me.pnlCustomMessage.Controls.Add(Me.lblCustomMessageHeader)
        Me.pnlCustomMessage.Name = "pnlCustomMessage"
        Me.HelpProvider1.SetShowHelp(Me.pnlCustomMessage, CType(resources.GetObject("pnlCustomMessage.ShowHelp"), Boolean))
        '
        'txtMessage
        '
        resources.ApplyResources(Me.txtMessage, "txtMessage")
        Me.txtMessage.Name = "txtMessage"
        Me.HelpProvider1.SetShowHelp(Me.txtMessage, CType(resources.GetObject("txtMessage.ShowHelp"), Boolean))
        '
        'lblCustomMessageHeader
        '
        resources.ApplyResources(Me.lblCustomMessageHeader, "lblCustomMessageHeader")
        Me.lblCustomMessageHeader.Name = "lblCustomMessageHeader"
        Me.HelpProvider1.SetShowHelp(Me.lblCustomMessageHeader, CType(resources.GetObject("lblCustomMessageHeader.ShowHelp"), Boolean))
        '
        'pnlResendActivity
        '
        resources.ApplyResources(Me.pnlResendActivity, "pnlResendActivity")
        Me.pnlResendActivity.Controls.Add(Me.dtpActEndDate)
        Me.pnlResendActivity.Controls.Add(Me.Label42)
        Me.pnlResendActivity.Controls.Add(Me.dtpActStartDate)
        Me.pnlResendActivity.Controls.Add(Me.lblActStartDate)
        Me.pnlResendActivity.Name = "pnlResendActivity"
        Me.HelpProvider1.SetShowHelp(Me.pnlResendActivity, CType(resources.GetObject("pnlResendActivity.ShowHelp"), Boolean))
        '
        'dtpActEndDate
        '
        resources.ApplyResources(Me.dtpActEndDate, "dtpActEndDate")
        Me.dtpActEndDate.Format = DateTimePickerFormat.Custom
        Me.dtpActEndDate.Name = "dtpActEndDate"
        Me.HelpProvider1.SetShowHelp(Me.dtpActEndDate, CType(resources.GetObject("dtpActEndDate.ShowHelp"), Boolean))
        '
        'Label42
        '
        resources.ApplyResources(Me.Label42, "Label42")
        Me.Label42.Name = "Label42"
        Me.HelpProvider1.SetShowHelp(Me.Label42, CType(resources.GetObject("Label42.ShowHelp"), Boolean))
        '
        'dtpActStartDate
        '
        resources.ApplyResources(Me.dtpActStartDate, "dtpActStartDate")
        Me.dtpActStartDate.Format = DateTimePickerFormat.Custom
        Me.dtpActStartDate.Name = "dtpActStartDate"
        Me.HelpProvider1.SetShowHelp(Me.dtpActStartDate, CType(resources.GetObject("dtpActStartDate.ShowHelp"), Boolean))
        Me.dtpActStartDate.Value = New Date(2021, 7, 5, 13, 16, 0, 0)
        '
        'lblActStartDate
        '
        resources.ApplyResources(Me.lblActStartDate, "lblActStartDate")
        Me.lblActStartDate.Name = "lblActStartDate"
        Me.HelpProvider1.SetShowHelp(Me.lblActStartDate, CType(resources.GetObject("lblActStartDate.ShowHelp"), Boolean))
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtMsgType)
        Me.GroupBox2.Controls.Add(Me.Label145)
        Me.GroupBox2.Controls.Add(Me.btnSearch)
        Me.GroupBox2.Controls.Add(Me.btnAcknowledgeAllMessages)
        Me.GroupBox2.Controls.Add(Me.txtMsgDoor)
        Me.GroupBox2.Controls.Add(Me.txtMsgHandheld)
        Me.GroupBox2.Controls.Add(Me.txtMsgContent)
        Me.GroupBox2.Controls.Add(Me.txtMsgDate)
        Me.GroupBox2.Controls.Add(Me.Label141)
        Me.GroupBox2.Controls.Add(Me.lblMessagesUser)
        Me.GroupBox2.Controls.Add(Me.Label38)
        Me.GroupBox2.Controls.Add(Me.txtMsgName)
        Me.GroupBox2.Controls.Add(Me.Label41)
        Me.GroupBox2.Controls.Add(Me.lblMessagesDoor)
        resources.ApplyResources(Me.GroupBox2, "GroupBox2")
        Me.GroupBox2.Name = "GroupBox2"
        Me.HelpProvider1.SetShowHelp(Me.GroupBox2, CType(resources.GetObject("GroupBox2.ShowHelp"), Boolean))
        Me.GroupBox2.TabStop = False
        '
        'txtMsgType
        '
        resources.ApplyResources(Me.txtMsgType, "txtMsgType")
        Me.txtMsgType.Name = "txtMsgType"
        Me.txtMsgType.ReadOnly = True
        Me.HelpProvider1.SetShowHelp(Me.txtMsgType, CType(resources.GetObject("txtMsgType.ShowHelp"), Boolean))
        '
        'Label145
        '
        resources.ApplyResources(Me.Label145, "Label145")
        Me.Label145.Name = "Label145"
        Me.HelpProvider1.SetShowHelp(Me.Label145, CType(resources.GetObject("Label145.ShowHelp"), Boolean))
        '
        'btnSearch
        '
        resources.ApplyResources(Me.btnSearch, "btnSearch")
        Me.btnSearch.Name = "btnSearch"
        Me.HelpProvider1.SetShowHelp(Me.btnSearch, CType(resources.GetObject("btnSearch.ShowHelp"), Boolean))
        Me.btnSearch.UseVisualStyleBackColor = True
        '
        'btnAcknowledgeAllMessages
        '
        resources.ApplyResources(Me.btnAcknowledgeAllMessages, "btnAcknowledgeAllMessages")
        Me.btnAcknowledgeAllMessages.Name = "btnAcknowledgeAllMessages"
        Me.HelpProvider1.SetShowHelp(Me.btnAcknowledgeAllMessages, CType(resources.GetObject("btnAcknowledgeAllMessages.ShowHelp"), Boolean))
        Me.btnAcknowledgeAllMessages.UseVisualStyleBackColor = True
        '
        'txtMsgDoor
        '
        resources.ApplyResources(Me.txtMsgDoor, "txtMsgDoor")
        Me.txtMsgDoor.Name = "txtMsgDoor"
        Me.txtMsgDoor.ReadOnly = True
        Me.HelpProvider1.SetShowHelp(Me.txtMsgDoor, CType(resources.GetObject("txtMsgDoor.ShowHelp"), Boolean))
        '
        'txtMsgHandheld
        '
        resources.ApplyResources(Me.txtMsgHandheld, "txtMsgHandheld")
        Me.txtMsgHandheld.Name = "txtMsgHandheld"
        Me.txtMsgHandheld.ReadOnly = True
        Me.HelpProvider1.SetShowHelp(Me.txtMsgHandheld, CType(resources.GetObject("txtMsgHandheld.ShowHelp"), Boolean))
        '
        'txtMsgContent
        '
        resources.ApplyResources(Me.txtMsgContent, "txtMsgContent")
        Me.txtMsgContent.Name = "txtMsgContent"
        Me.txtMsgContent.ReadOnly = True
        Me.HelpProvider1.SetShowHelp(Me.txtMsgContent, CType(resources.GetObject("txtMsgContent.ShowHelp"), Boolean))
        '
        'txtMsgDate
        '
        resources.ApplyResources(Me.txtMsgDate, "txtMsgDate")
        Me.txtMsgDate.Name = "txtMsgDate"
        Me.txtMsgDate.ReadOnly = True
        Me.HelpProvider1.SetShowHelp(Me.txtMsgDate, CType(resources.GetObject("txtMsgDate.ShowHelp"), Boolean))
        '
        'Label141
        '
        resources.ApplyResources(Me.Label141, "Label141")
        Me.Label141.Name = "Label141"
        Me.HelpProvider1.SetShowHelp(Me.Label141, CType(resources.GetObject("Label141.ShowHelp"), Boolean))
        '
        'lblMessagesUser
        '
        resources.ApplyResources(Me.lblMessagesUser, "lblMessagesUser")
        Me.lblMessagesUser.Name = "lblMessagesUser"
        Me.HelpProvider1.SetShowHelp(Me.lblMessagesUser, CType(resources.GetObject("lblMessagesUser.ShowHelp"), Boolean))
        '
        'Label38
        '
        resources.ApplyResources(Me.Label38, "Label38")
        Me.Label38.Name = "Label38"
        Me.HelpProvider1.SetShowHelp(Me.Label38, CType(resources.GetObject("Label38.ShowHelp"), Boolean))
        '
        'txtMsgName
        '
        resources.ApplyResources(Me.txtMsgName, "txtMsgName")
        Me.txtMsgName.Name = "txtMsgName"
        Me.txtMsgName.ReadOnly = True
        Me.HelpProvider1.SetShowHelp(Me.txtMsgName, CType(resources.GetObject("txtMsgName.ShowHelp"), Boolean))
        '
        'Label41
        '
        resources.ApplyResources(Me.Label41, "Label41")
        Me.Label41.Name = "Label41"
        Me.HelpProvider1.SetShowHelp(Me.Label41, CType(resources.GetObject("Label41.ShowHelp"), Boolean))
        '
        'lblMessagesDoor
        '
        resources.ApplyResources(Me.lblMessagesDoor, "lblMessagesDoor")
        Me.lblMessagesDoor.Name = "lblMessagesDoor"
        Me.HelpProvider1.SetShowHelp(Me.lblMessagesDoor, CType(resources.GetObject("lblMessagesDoor.ShowHelp"), Boolean))
        '
        'tabEdit
        '
        Me.tabEdit.BackColor = SystemColors.ControlLightLight
        Me.tabEdit.Controls.Add(Me.DockPanelAddEdit)
        resources.ApplyResources(Me.tabEdit, "tabEdit")
        Me.tabEdit.Name = "tabEdit"
        Me.HelpProvider1.SetShowHelp(Me.tabEdit, CType(resources.GetObject("tabEdit.ShowHelp"), Boolean))
        '
        'DockPanelAddEdit
        '
        resources.ApplyResources(Me.DockPanelAddEdit, "DockPanelAddEdit")
        Me.DockPanelAddEdit.DockBackColor = Color.FromArgb(CType(CType(238, Byte), Integer), CType(CType(238, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.DockPanelAddEdit.DocumentStyle = WeifenLuo.WinFormsUI.Docking.DocumentStyle.DockingSdi
        Me.DockPanelAddEdit.Name = "DockPanelAddEdit"
        Me.DockPanelAddEdit.ShowAutoHideContentOnHover = False
        Me.DockPanelAddEdit.Theme = Me.VS2015LightTheme1
        '
        'tabServerActivity
        '
        Me.tabServerActivity.Controls.Add(Me.SplitContainer2)
        resources.ApplyResources(Me.tabServerActivity, "tabServerActivity")
        Me.tabServerActivity.Name = "tabServerActivity"
        Me.HelpProvider1.SetShowHelp(Me.tabServerActivity, CType(resources.GetObject("tabServerActivity.ShowHelp"), Boolean))
        Me.tabServerActivity.UseVisualStyleBackColor = True
        '
        'tabAlarms
        '
        Me.tabAlarms.Controls.Add(Me.DockPanelAlarms)
        resources.ApplyResources(Me.tabAlarms, "tabAlarms")
        Me.tabAlarms.Name = "tabAlarms"
        Me.tabAlarms.UseVisualStyleBackColor = True
        '
        'DockPanelAlarms
        '
        resources.ApplyResources(Me.DockPanelAlarms, "DockPanelAlarms")
        Me.DockPanelAlarms.DockBackColor = Color.FromArgb(CType(CType(238, Byte), Integer), CType(CType(238, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.DockPanelAlarms.DocumentStyle = WeifenLuo.WinFormsUI.Docking.DocumentStyle.DockingSdi
        Me.DockPanelAlarms.Name = "DockPanelAlarms"
        Me.DockPanelAlarms.ShowAutoHideContentOnHover = False
        Me.HelpProvider1.SetShowHelp(Me.DockPanelAlarms, CType(resources.GetObject("DockPanelAlarms.ShowHelp"), Boolean))
        Me.DockPanelAlarms.Theme = Me.VS2015LightTheme1
        '
        'pnlErrorMessage
        '
        resources.ApplyResources(Me.pnlErrorMessage, "pnlErrorMessage")
        Me.pnlErrorMessage.BackColor = Color.Red
        Me.pnlErrorMessage.BackColor2 = Color.Red
        Me.pnlErrorMessage.BorderStyle = BorderStyle.FixedSingle
        Me.pnlErrorMessage.BorderWidth = 2
        Me.pnlErrorMessage.Controls.Add(Me.rtbErrorMessage)
        Me.pnlErrorMessage.Controls.Add(Me.CustomPanel1)
        Me.pnlErrorMessage.Curvature = 5
        Me.pnlErrorMessage.CurveMode = CornerCurveMode.All
        Me.pnlErrorMessage.Name = "pnlErrorMessage"
        Me.HelpProvider1.SetShowHelp(Me.pnlErrorMessage, CType(resources.GetObject("pnlErrorMessage.ShowHelp"), Boolean))
        '
        'rtbErrorMessage
        '
        Me.rtbErrorMessage.BorderStyle = BorderStyle.None
        resources.ApplyResources(Me.rtbErrorMessage, "rtbErrorMessage")
        Me.rtbErrorMessage.ForeColor = Color.Red
        Me.rtbErrorMessage.Name = "rtbErrorMessage"
        Me.rtbErrorMessage.ReadOnly = True
        Me.HelpProvider1.SetShowHelp(Me.rtbErrorMessage, CType(resources.GetObject("rtbErrorMessage.ShowHelp"), Boolean))
        '
        'CustomPanel1
        '
        Me.CustomPanel1.BackColor = Color.Red
        Me.CustomPanel1.BackColor2 = Color.Red
        Me.CustomPanel1.Controls.Add(Me.btnAcknowledge)
        Me.CustomPanel1.Controls.Add(Me.lblErrorHeader)
        resources.ApplyResources(Me.CustomPanel1, "CustomPanel1")
        Me.CustomPanel1.Name = "CustomPanel1"
        '
        'btnAcknowledge
        '
        resources.ApplyResources(Me.btnAcknowledge, "btnAcknowledge")
        Me.btnAcknowledge.Name = "btnAcknowledge"
        Me.HelpProvider1.SetShowHelp(Me.btnAcknowledge, CType(resources.GetObject("btnAcknowledge.ShowHelp"), Boolean))
        Me.btnAcknowledge.UseVisualStyleBackColor = True
        '
        'lblErrorHeader
        '
        resources.ApplyResources(Me.lblErrorHeader, "lblErrorHeader")
        Me.lblErrorHeader.ForeColor = Color.White
        Me.lblErrorHeader.Name = "lblErrorHeader"
        Me.HelpProvider1.SetShowHelp(Me.lblErrorHeader, CType(resources.GetObject("lblErrorHeader.ShowHelp"), Boolean))
        '
        'cmsMessages
        '
        Me.cmsMessages.ImageScalingSize = New Size(20, 20)
        Me.cmsMessages.Items.AddRange(New ToolStripItem() {Me.MarkAcknowledgedToolStripMenuItem, Me.MarkUnacknowledgedToolStripMenuItem, Me.ToolStripMenuItemDeleteMessage})
        Me.cmsMessages.Name = "ContextMenuStripMessages"
        Me.HelpProvider1.SetShowHelp(Me.cmsMessages, CType(resources.GetObject("cmsMessages.ShowHelp"), Boolean))
        resources.ApplyResources(Me.cmsMessages, "cmsMessages")
        '
        'MarkAcknowledgedToolStripMenuItem
        '
        Me.MarkAcknowledgedToolStripMenuItem.Name = "MarkAcknowledgedToolStripMenuItem"
        resources.ApplyResources(Me.MarkAcknowledgedToolStripMenuItem, "MarkAcknowledgedToolStripMenuItem")
        '
        'MarkUnacknowledgedToolStripMenuItem
        '
        Me.MarkUnacknowledgedToolStripMenuItem.Name = "MarkUnacknowledgedToolStripMenuItem"
        resources.ApplyResources(Me.MarkUnacknowledgedToolStripMenuItem, "MarkUnacknowledgedToolStripMenuItem")
        '
        'ToolStripMenuItemDeleteMessage
        '
        Me.ToolStripMenuItemDeleteMessage.Name = "ToolStripMenuItemDeleteMessage"
        resources.ApplyResources(Me.ToolStripMenuItemDeleteMessage, "ToolStripMenuItemDeleteMessage")
        '
        'cmsEditActivity
        '
        Me.cmsEditActivity.ImageScalingSize = New Size(20, 20)
        Me.cmsEditActivity.Items.AddRange(New ToolStripItem() {Me.contextMenuItemRestore, Me.contextMenuItemDelete, Me.contextMenuItemFlipDirection, Me.ToolStripSeparator1, Me.SetVisibleColumnsToolStripMenuItem, Me.ExportDataAsCSVToolStripMenuItem})
        Me.cmsEditActivity.Name = "ContextMenuStripEditActivity"
        Me.HelpProvider1.SetShowHelp(Me.cmsEditActivity, CType(resources.GetObject("cmsEditActivity.ShowHelp"), Boolean))
        resources.ApplyResources(Me.cmsEditActivity, "cmsEditActivity")
        '
        'contextMenuItemRestore
        '
        Me.contextMenuItemRestore.Name = "contextMenuItemRestore"
        resources.ApplyResources(Me.contextMenuItemRestore, "contextMenuItemRestore")
        '
        'contextMenuItemDelete
        '
        Me.contextMenuItemDelete.Name = "contextMenuItemDelete"
        resources.ApplyResources(Me.contextMenuItemDelete, "contextMenuItemDelete")
        '
        'contextMenuItemFlipDirection
        '
        Me.contextMenuItemFlipDirection.Name = "contextMenuItemFlipDirection"
        resources.ApplyResources(Me.contextMenuItemFlipDirection, "contextMenuItemFlipDirection")
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        resources.ApplyResources(Me.ToolStripSeparator1, "ToolStripSeparator1")
        '
        'SetVisibleColumnsToolStripMenuItem
        '
        Me.SetVisibleColumnsToolStripMenuItem.Name = "SetVisibleColumnsToolStripMenuItem"
        resources.ApplyResources(Me.SetVisibleColumnsToolStripMenuItem, "SetVisibleColumnsToolStripMenuItem")
        '
        'ExportDataAsCSVToolStripMenuItem
        '
        Me.ExportDataAsCSVToolStripMenuItem.Name = "ExportDataAsCSVToolStripMenuItem"
        resources.ApplyResources(Me.ExportDataAsCSVToolStripMenuItem, "ExportDataAsCSVToolStripMenuItem")
        '
        'MenuStrip1
        '
        Me.MenuStrip1.ImageScalingSize = New Size(20, 20)
        Me.MenuStrip1.Items.AddRange(New ToolStripItem() {Me.mnuFile, Me.mnuTools, Me.mnuView, Me.mnuLogin, Me.mnuHelp, Me.mnuEntryExit, Me.mnuMuster, Me.mnuTextMissingUsers})
        resources.ApplyResources(Me.MenuStrip1, "MenuStrip1")
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.HelpProvider1.SetShowHelp(Me.MenuStrip1, CType(resources.GetObject("MenuStrip1.ShowHelp"), Boolean))
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New ToolStripItem() {Me.ExitToolStripMenuItem})
        resources.ApplyResources(Me.mnuFile, "mnuFile")
        Me.mnuFile.Name = "mnuFile"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        resources.ApplyResources(Me.ExitToolStripMenuItem, "ExitToolStripMenuItem")
        '
        'mnuTools
        '
        Me.mnuTools.DropDownItems.AddRange(New ToolStripItem() {Me.SettingsToolStripMenuItem, Me.tsReaderStatuses, Me.ToolsToolStripSeparator, Me.mnuAdvancedReports, Me.ManualEnterExitToolStripMenuItem, Me.tsmiTestWiegand, Me.AddHandheldWizardToolStripMenuItem})
        resources.ApplyResources(Me.mnuTools, "mnuTools")
        Me.mnuTools.Name = "mnuTools"
        '
        'SettingsToolStripMenuItem
        '
        Me.SettingsToolStripMenuItem.Name = "SettingsToolStripMenuItem"
        resources.ApplyResources(Me.SettingsToolStripMenuItem, "SettingsToolStripMenuItem")
        '
        'tsReaderStatuses
        '
        Me.tsReaderStatuses.Name = "tsReaderStatuses"
        resources.ApplyResources(Me.tsReaderStatuses, "tsReaderStatuses")
        '
        'ToolsToolStripSeparator
        '
        Me.ToolsToolStripSeparator.Name = "ToolsToolStripSeparator"
        resources.ApplyResources(Me.ToolsToolStripSeparator, "ToolsToolStripSeparator")
        '
        'mnuAdvancedReports
        '
        Me.mnuAdvancedReports.Name = "mnuAdvancedReports"
        resources.ApplyResources(Me.mnuAdvancedReports, "mnuAdvancedReports")
        '
        'ManualEnterExitToolStripMenuItem
        '
        Me.ManualEnterExitToolStripMenuItem.Name = "ManualEnterExitToolStripMenuItem"
        resources.ApplyResources(Me.ManualEnterExitToolStripMenuItem, "ManualEnterExitToolStripMenuItem")
        '
        'tsmiTestWiegand
        '
        Me.tsmiTestWiegand.Name = "tsmiTestWiegand"
        resources.ApplyResources(Me.tsmiTestWiegand, "tsmiTestWiegand")
        '
        'AddHandheldWizardToolStripMenuItem
        '
        Me.AddHandheldWizardToolStripMenuItem.Name = "AddHandheldWizardToolStripMenuItem"
        resources.ApplyResources(Me.AddHandheldWizardToolStripMenuItem, "AddHandheldWizardToolStripMenuItem")
        '
        'mnuView
        '
        Me.mnuView.DropDownItems.AddRange(New ToolStripItem() {Me.HideOccupancyToolStripMenuItem, Me.HideManwayToolStripMenuItem, Me.mnuMenuIcons})
        resources.ApplyResources(Me.mnuView, "mnuView")
        Me.mnuView.Name = "mnuView"
        '
        'HideOccupancyToolStripMenuItem
        '
        Me.HideOccupancyToolStripMenuItem.Checked = True
        Me.HideOccupancyToolStripMenuItem.CheckOnClick = True
        Me.HideOccupancyToolStripMenuItem.CheckState = CheckState.Checked
        Me.HideOccupancyToolStripMenuItem.Name = "HideOccupancyToolStripMenuItem"
        resources.ApplyResources(Me.HideOccupancyToolStripMenuItem, "HideOccupancyToolStripMenuItem")
        '
        'HideManwayToolStripMenuItem
        '
        Me.HideManwayToolStripMenuItem.Checked = True
        Me.HideManwayToolStripMenuItem.CheckOnClick = True
        Me.HideManwayToolStripMenuItem.CheckState = CheckState.Checked
        Me.HideManwayToolStripMenuItem.Name = "HideManwayToolStripMenuItem"
        resources.ApplyResources(Me.HideManwayToolStripMenuItem, "HideManwayToolStripMenuItem")
        '
        'mnuMenuIcons
        '
        Me.mnuMenuIcons.Checked = True
        Me.mnuMenuIcons.CheckState = CheckState.Checked
        Me.mnuMenuIcons.Name = "mnuMenuIcons"
        resources.ApplyResources(Me.mnuMenuIcons, "mnuMenuIcons")
        '
        'mnuLogin
        '
        resources.ApplyResources(Me.mnuLogin, "mnuLogin")
        Me.mnuLogin.Name = "mnuLogin"
        '
        'mnuHelp
        '
        Me.mnuHelp.Alignment = ToolStripItemAlignment.Right
        Me.mnuHelp.DropDownItems.AddRange(New ToolStripItem() {Me.IndexToolStripMenuItem, Me.ToolStripSeparator2, Me.AboutToolStripMenuItem1, Me.tscboLanguage})
        resources.ApplyResources(Me.mnuHelp, "mnuHelp")
        Me.mnuHelp.Name = "mnuHelp"
        '
        'IndexToolStripMenuItem
        '
        Me.IndexToolStripMenuItem.Name = "IndexToolStripMenuItem"
        resources.ApplyResources(Me.IndexToolStripMenuItem, "IndexToolStripMenuItem")
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        resources.ApplyResources(Me.ToolStripSeparator2, "ToolStripSeparator2")
        '
        'AboutToolStripMenuItem1
        '
        Me.AboutToolStripMenuItem1.Name = "AboutToolStripMenuItem1"
        resources.ApplyResources(Me.AboutToolStripMenuItem1, "AboutToolStripMenuItem1")
        '
        'tscboLanguage
        '
        Me.tscboLanguage.Alignment = ToolStripItemAlignment.Right
        Me.tscboLanguage.DropDownStyle = ComboBoxStyle.DropDownList
        Me.tscboLanguage.Name = "tscboLanguage"
        resources.ApplyResources(Me.tscboLanguage, "tscboLanguage")
        '
        'mnuEntryExit
        '
        resources.ApplyResources(Me.mnuEntryExit, "mnuEntryExit")
        Me.mnuEntryExit.Name = "mnuEntryExit"
        '
        'mnuMuster
        '
        resources.ApplyResources(Me.mnuMuster, "mnuMuster")
        Me.mnuMuster.Name = "mnuMuster"
        '
        'mnuTextMissingUsers
        '
        resources.ApplyResources(Me.mnuTextMissingUsers, "mnuTextMissingUsers")
        Me.mnuTextMissingUsers.Name = "mnuTextMissingUsers"
        '
        'cmdEmpImage
        '
        Me.cmdEmpImage.ImageScalingSize = New Size(20, 20)
        Me.cmdEmpImage.Items.AddRange(New ToolStripItem() {Me.CaptureNewImageToolStripMenuItem, Me.SelectExistingImageToolStripMenuItem})
        Me.cmdEmpImage.Name = "ContextMenuStripEmpImage"
        Me.HelpProvider1.SetShowHelp(Me.cmdEmpImage, CType(resources.GetObject("cmdEmpImage.ShowHelp"), Boolean))
        resources.ApplyResources(Me.cmdEmpImage, "cmdEmpImage")
        '
        'CaptureNewImageToolStripMenuItem
        '
        Me.CaptureNewImageToolStripMenuItem.Name = "CaptureNewImageToolStripMenuItem"
        resources.ApplyResources(Me.CaptureNewImageToolStripMenuItem, "CaptureNewImageToolStripMenuItem")
        '
        'SelectExistingImageToolStripMenuItem
        '
        Me.SelectExistingImageToolStripMenuItem.Name = "SelectExistingImageToolStripMenuItem"
        resources.ApplyResources(Me.SelectExistingImageToolStripMenuItem, "SelectExistingImageToolStripMenuItem")
        '
        'tmrCheckin
        '
        Me.tmrCheckin.Interval = 60000
        '
        'ContextMenuStripExitUser
        '
        Me.ContextMenuStripExitUser.ImageScalingSize = New Size(20, 20)
        Me.ContextMenuStripExitUser.Items.AddRange(New ToolStripItem() {Me.EntryExitEditUserToolStripMenuItem, Me.ExitUserToolStripMenuItem})
        Me.ContextMenuStripExitUser.Name = "ContextMenuStripEmpImage"
        Me.HelpProvider1.SetShowHelp(Me.ContextMenuStripExitUser, CType(resources.GetObject("ContextMenuStripExitUser.ShowHelp"), Boolean))
        resources.ApplyResources(Me.ContextMenuStripExitUser, "ContextMenuStripExitUser")
        '
        'EntryExitEditUserToolStripMenuItem
        '
        Me.EntryExitEditUserToolStripMenuItem.Name = "EntryExitEditUserToolStripMenuItem"
        resources.ApplyResources(Me.EntryExitEditUserToolStripMenuItem, "EntryExitEditUserToolStripMenuItem")
        '
        'ExitUserToolStripMenuItem
        '
        Me.ExitUserToolStripMenuItem.Name = "ExitUserToolStripMenuItem"
        resources.ApplyResources(Me.ExitUserToolStripMenuItem, "ExitUserToolStripMenuItem")
        '
        'tmrUpdateDisplay
        '
        Me.tmrUpdateDisplay.Interval = 5000
        '
        'HelpProvider1
        '
        resources.ApplyResources(Me.HelpProvider1, "HelpProvider1")
        '
        'cmsExportData
        '
        Me.cmsExportData.ImageScalingSize = New Size(20, 20)
        Me.cmsExportData.Items.AddRange(New ToolStripItem() {Me.SetVisibleColumns2ToolStripMenuItem, Me.ExportDataAsCSVToolStripMenuItem1})
        Me.cmsExportData.Name = "ContextMenuStripExportData"
        Me.HelpProvider1.SetShowHelp(Me.cmsExportData, CType(resources.GetObject("cmsExportData.ShowHelp"), Boolean))
        resources.ApplyResources(Me.cmsExportData, "cmsExportData")
        '
        'SetVisibleColumns2ToolStripMenuItem
        '
        Me.SetVisibleColumns2ToolStripMenuItem.Name = "SetVisibleColumns2ToolStripMenuItem"
        resources.ApplyResources(Me.SetVisibleColumns2ToolStripMenuItem, "SetVisibleColumns2ToolStripMenuItem")
        '
        'ExportDataAsCSVToolStripMenuItem1
        '
        Me.ExportDataAsCSVToolStripMenuItem1.Name = "ExportDataAsCSVToolStripMenuItem1"
        resources.ApplyResources(Me.ExportDataAsCSVToolStripMenuItem1, "ExportDataAsCSVToolStripMenuItem1")
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.tcMainTabs)
        resources.ApplyResources(Me.Panel2, "Panel2")
        Me.Panel2.Name = "Panel2"
        Me.HelpProvider1.SetShowHelp(Me.Panel2, CType(resources.GetObject("Panel2.ShowHelp"), Boolean))
        '
        'cmsFilterOff
        '
        Me.cmsFilterOff.ImageScalingSize = New Size(20, 20)
        Me.cmsFilterOff.Items.AddRange(New ToolStripItem() {Me.contextMenuItemClearFilter})
        Me.cmsFilterOff.Name = "ContextMenuStrip1"
        Me.HelpProvider1.SetShowHelp(Me.cmsFilterOff, CType(resources.GetObject("cmsFilterOff.ShowHelp"), Boolean))
        resources.ApplyResources(Me.cmsFilterOff, "cmsFilterOff")
        '
        'contextMenuItemClearFilter
        '
        Me.contextMenuItemClearFilter.Name = "contextMenuItemClearFilter"
        resources.ApplyResources(Me.contextMenuItemClearFilter, "contextMenuItemClearFilter")
        '
        'TextBox1
        '
        resources.ApplyResources(Me.TextBox1, "TextBox1")
        Me.TextBox1.Name = "TextBox1"
        Me.HelpProvider1.SetShowHelp(Me.TextBox1, CType(resources.GetObject("TextBox1.ShowHelp"), Boolean))
        '
        'Label56
        '
        resources.ApplyResources(Me.Label56, "Label56")
        Me.Label56.Name = "Label56"
        Me.HelpProvider1.SetShowHelp(Me.Label56, CType(resources.GetObject("Label56.ShowHelp"), Boolean))
        '
        'TextBox2
        '
        resources.ApplyResources(Me.TextBox2, "TextBox2")
        Me.TextBox2.Name = "TextBox2"
        Me.HelpProvider1.SetShowHelp(Me.TextBox2, CType(resources.GetObject("TextBox2.ShowHelp"), Boolean))
        '
        'ComboBox1
        '
        resources.ApplyResources(Me.ComboBox1, "ComboBox1")
        Me.ComboBox1.DropDownStyle = ComboBoxStyle.DropDownList
        Me.ComboBox1.FormattingEnabled = True
        Me.ComboBox1.Items.AddRange(New Object() {resources.GetString("ComboBox1.Items"), resources.GetString("ComboBox1.Items1"), resources.GetString("ComboBox1.Items2"), resources.GetString("ComboBox1.Items3"), resources.GetString("ComboBox1.Items4"), resources.GetString("ComboBox1.Items5"), resources.GetString("ComboBox1.Items6"), resources.GetString("ComboBox1.Items7"), resources.GetString("ComboBox1.Items8"), resources.GetString("ComboBox1.Items9"), resources.GetString("ComboBox1.Items10"), resources.GetString("ComboBox1.Items11"), resources.GetString("ComboBox1.Items12"), resources.GetString("ComboBox1.Items13"), resources.GetString("ComboBox1.Items14"), resources.GetString("ComboBox1.Items15"), resources.GetString("ComboBox1.Items16"), resources.GetString("ComboBox1.Items17"), resources.GetString("ComboBox1.Items18"), resources.GetString("ComboBox1.Items19"), resources.GetString("ComboBox1.Items20"), resources.GetString("ComboBox1.Items21"), resources.GetString("ComboBox1.Items22"), resources.GetString("ComboBox1.Items23"), resources.GetString("ComboBox1.Items24"), resources.GetString("ComboBox1.Items25"), resources.GetString("ComboBox1.Items26"), resources.GetString("ComboBox1.Items27"), resources.GetString("ComboBox1.Items28"), resources.GetString("ComboBox1.Items29"), resources.GetString("ComboBox1.Items30"), resources.GetString("ComboBox1.Items31"), resources.GetString("ComboBox1.Items32"), resources.GetString("ComboBox1.Items33"), resources.GetString("ComboBox1.Items34"), resources.GetString("ComboBox1.Items35"), resources.GetString("ComboBox1.Items36"), resources.GetString("ComboBox1.Items37"), resources.GetString("ComboBox1.Items38"), resources.GetString("ComboBox1.Items39"), resources.GetString("ComboBox1.Items40"), resources.GetString("ComboBox1.Items41"), resources.GetString("ComboBox1.Items42"), resources.GetString("ComboBox1.Items43"), resources.GetString("ComboBox1.Items44"), resources.GetString("ComboBox1.Items45"), resources.GetString("ComboBox1.Items46"), resources.GetString("ComboBox1.Items47"), resources.GetString("ComboBox1.Items48"), resources.GetString("ComboBox1.Items49"), resources.GetString("ComboBox1.Items50"), resources.GetString("ComboBox1.Items51"), resources.GetString("ComboBox1.Items52"), resources.GetString("ComboBox1.Items53"), resources.GetString("ComboBox1.Items54"), resources.GetString("ComboBox1.Items55"), resources.GetString("ComboBox1.Items56"), resources.GetString("ComboBox1.Items57")})
        Me.ComboBox1.Name = "ComboBox1"
        Me.HelpProvider1.SetShowHelp(Me.ComboBox1, CType(resources.GetObject("ComboBox1.ShowHelp"), Boolean))
        '
        'Label58
        '
        resources.ApplyResources(Me.Label58, "Label58")
        Me.Label58.Name = "Label58"
        Me.HelpProvider1.SetShowHelp(Me.Label58, CType(resources.GetObject("Label58.ShowHelp"), Boolean))
        '
        'TextBox3
        '
        resources.ApplyResources(Me.TextBox3, "TextBox3")
        Me.TextBox3.Name = "TextBox3"
        Me.HelpProvider1.SetShowHelp(Me.TextBox3, CType(resources.GetObject("TextBox3.ShowHelp"), Boolean))
        '
        'Label60
        '
        resources.ApplyResources(Me.Label60, "Label60")
        Me.Label60.Name = "Label60"
        Me.HelpProvider1.SetShowHelp(Me.Label60, CType(resources.GetObject("Label60.ShowHelp"), Boolean))
        '
        'Label61
        '
        resources.ApplyResources(Me.Label61, "Label61")
        Me.Label61.Name = "Label61"
        Me.HelpProvider1.SetShowHelp(Me.Label61, CType(resources.GetObject("Label61.ShowHelp"), Boolean))
        '
        'TextBox4
        '
        resources.ApplyResources(Me.TextBox4, "TextBox4")
        Me.TextBox4.Name = "TextBox4"
        Me.HelpProvider1.SetShowHelp(Me.TextBox4, CType(resources.GetObject("TextBox4.ShowHelp"), Boolean))
        '
        'Label62
        '
        resources.ApplyResources(Me.Label62, "Label62")
        Me.Label62.Name = "Label62"
        Me.HelpProvider1.SetShowHelp(Me.Label62, CType(resources.GetObject("Label62.ShowHelp"), Boolean))
        '
        'TextBox5
        '
        resources.ApplyResources(Me.TextBox5, "TextBox5")
        Me.TextBox5.Name = "TextBox5"
        Me.HelpProvider1.SetShowHelp(Me.TextBox5, CType(resources.GetObject("TextBox5.ShowHelp"), Boolean))
        '
        'Label63
        '
        resources.ApplyResources(Me.Label63, "Label63")
        Me.Label63.Name = "Label63"
        Me.HelpProvider1.SetShowHelp(Me.Label63, CType(resources.GetObject("Label63.ShowHelp"), Boolean))
        '
        'TextBox6
        '
        resources.ApplyResources(Me.TextBox6, "TextBox6")
        Me.TextBox6.Name = "TextBox6"
        Me.HelpProvider1.SetShowHelp(Me.TextBox6, CType(resources.GetObject("TextBox6.ShowHelp"), Boolean))
        '
        'Label64
        '
        resources.ApplyResources(Me.Label64, "Label64")
        Me.Label64.Name = "Label64"
        Me.HelpProvider1.SetShowHelp(Me.Label64, CType(resources.GetObject("Label64.ShowHelp"), Boolean))
        '
        'TextBox7
        '
        resources.ApplyResources(Me.TextBox7, "TextBox7")
        Me.TextBox7.Name = "TextBox7"
        Me.HelpProvider1.SetShowHelp(Me.TextBox7, CType(resources.GetObject("TextBox7.ShowHelp"), Boolean))
        '
        'Label65
        '
        resources.ApplyResources(Me.Label65, "Label65")
        Me.Label65.Name = "Label65"
        Me.HelpProvider1.SetShowHelp(Me.Label65, CType(resources.GetObject("Label65.ShowHelp"), Boolean))
        '
        'GroupBox3
        '
        resources.ApplyResources(Me.GroupBox3, "GroupBox3")
        Me.GroupBox3.Controls.Add(Me.Button1)
        Me.GroupBox3.Controls.Add(Me.Button2)
        Me.GroupBox3.Controls.Add(Me.TextBox8)
        Me.GroupBox3.Controls.Add(Me.TextBox9)
        Me.GroupBox3.Controls.Add(Me.CheckBox1)
        Me.GroupBox3.Controls.Add(Me.Label54)
        Me.GroupBox3.Controls.Add(Me.TextBox10)
        Me.GroupBox3.Controls.Add(Me.Label71)
        Me.GroupBox3.Controls.Add(Me.TextBox11)
        Me.GroupBox3.Controls.Add(Me.Label72)
        Me.GroupBox3.Controls.Add(Me.Label77)
        Me.GroupBox3.Controls.Add(Me.TextBox12)
        Me.GroupBox3.Controls.Add(Me.Label78)
        Me.GroupBox3.Controls.Add(Me.TextBox13)
        Me.GroupBox3.Controls.Add(Me.Label79)
        Me.GroupBox3.Name = "GroupBox3"
        Me.HelpProvider1.SetShowHelp(Me.GroupBox3, CType(resources.GetObject("GroupBox3.ShowHelp"), Boolean))
        Me.GroupBox3.TabStop = False
        '
        'Button1
        '
        resources.ApplyResources(Me.Button1, "Button1")
        Me.Button1.BackColor = SystemColors.ButtonFace
        Me.Button1.Name = "Button1"
        Me.HelpProvider1.SetShowHelp(Me.Button1, CType(resources.GetObject("Button1.ShowHelp"), Boolean))
        Me.Button1.UseVisualStyleBackColor = False
        '
        'Button2
        '
        resources.ApplyResources(Me.Button2, "Button2")
        Me.Button2.BackColor = SystemColors.ButtonFace
        Me.Button2.Name = "Button2"
        Me.HelpProvider1.SetShowHelp(Me.Button2, CType(resources.GetObject("Button2.ShowHelp"), Boolean))
        Me.Button2.UseVisualStyleBackColor = False
        '
        'TextBox8
        '
        resources.ApplyResources(Me.TextBox8, "TextBox8")
        Me.TextBox8.Name = "TextBox8"
        Me.HelpProvider1.SetShowHelp(Me.TextBox8, CType(resources.GetObject("TextBox8.ShowHelp"), Boolean))
        '
        'TextBox9
        '
        resources.ApplyResources(Me.TextBox9, "TextBox9")
        Me.TextBox9.Name = "TextBox9"
        Me.HelpProvider1.SetShowHelp(Me.TextBox9, CType(resources.GetObject("TextBox9.ShowHelp"), Boolean))
        '
        'CheckBox1
        '
        resources.ApplyResources(Me.CheckBox1, "CheckBox1")
        Me.CheckBox1.Name = "CheckBox1"
        Me.HelpProvider1.SetShowHelp(Me.CheckBox1, CType(resources.GetObject("CheckBox1.ShowHelp"), Boolean))
        Me.CheckBox1.UseVisualStyleBackColor = True
        '
        'Label54
        '
        resources.ApplyResources(Me.Label54, "Label54")
        Me.Label54.Name = "Label54"
        Me.HelpProvider1.SetShowHelp(Me.Label54, CType(resources.GetObject("Label54.ShowHelp"), Boolean))
        '
        'TextBox10
        '
        resources.ApplyResources(Me.TextBox10, "TextBox10")
        Me.TextBox10.Name = "TextBox10"
        Me.TextBox10.ReadOnly = True
        Me.HelpProvider1.SetShowHelp(Me.TextBox10, CType(resources.GetObject("TextBox10.ShowHelp"), Boolean))
        '
        'Label71
        '
        resources.ApplyResources(Me.Label71, "Label71")
        Me.Label71.Name = "Label71"
        Me.HelpProvider1.SetShowHelp(Me.Label71, CType(resources.GetObject("Label71.ShowHelp"), Boolean))
        '
        'TextBox11
        '
        resources.ApplyResources(Me.TextBox11, "TextBox11")
        Me.TextBox11.Name = "TextBox11"
        Me.HelpProvider1.SetShowHelp(Me.TextBox11, CType(resources.GetObject("TextBox11.ShowHelp"), Boolean))
        '
        'Label72
        '
        resources.ApplyResources(Me.Label72, "Label72")
        Me.Label72.Name = "Label72"
        Me.HelpProvider1.SetShowHelp(Me.Label72, CType(resources.GetObject("Label72.ShowHelp"), Boolean))
        '
        'Label77
        '
        resources.ApplyResources(Me.Label77, "Label77")
        Me.Label77.Name = "Label77"
        Me.HelpProvider1.SetShowHelp(Me.Label77, CType(resources.GetObject("Label77.ShowHelp"), Boolean))
        '
        'TextBox12
        '
        resources.ApplyResources(Me.TextBox12, "TextBox12")
        Me.TextBox12.Name = "TextBox12"
        Me.HelpProvider1.SetShowHelp(Me.TextBox12, CType(resources.GetObject("TextBox12.ShowHelp"), Boolean))
        '
        'Label78
        '
        resources.ApplyResources(Me.Label78, "Label78")
        Me.Label78.Name = "Label78"
        Me.HelpProvider1.SetShowHelp(Me.Label78, CType(resources.GetObject("Label78.ShowHelp"), Boolean))
        '
        'TextBox13
        '
        resources.ApplyResources(Me.TextBox13, "TextBox13")
        Me.TextBox13.Name = "TextBox13"
        Me.HelpProvider1.SetShowHelp(Me.TextBox13, CType(resources.GetObject("TextBox13.ShowHelp"), Boolean))
        '
        'Label79
        '
        resources.ApplyResources(Me.Label79, "Label79")
        Me.Label79.Name = "Label79"
        Me.HelpProvider1.SetShowHelp(Me.Label79, CType(resources.GetObject("Label79.ShowHelp"), Boolean))
        '
        'cmnuTrvZones
        '
        Me.cmnuTrvZones.ImageScalingSize = New Size(20, 20)
        Me.cmnuTrvZones.Items.AddRange(New ToolStripItem() {Me.mnuSendAllOutside})
        Me.cmnuTrvZones.Name = "cmnuTrvZones"
        Me.HelpProvider1.SetShowHelp(Me.cmnuTrvZones, CType(resources.GetObject("cmnuTrvZones.ShowHelp"), Boolean))
        resources.ApplyResources(Me.cmnuTrvZones, "cmnuTrvZones")
        '
        'mnuSendAllOutside
        '
        Me.mnuSendAllOutside.Name = "mnuSendAllOutside"
        resources.ApplyResources(Me.mnuSendAllOutside, "mnuSendAllOutside")
        '
        'StatusStripFormMain
        '
        resources.ApplyResources(Me.StatusStripFormMain, "StatusStripFormMain")
        Me.StatusStripFormMain.ImageScalingSize = New Size(20, 20)
        Me.StatusStripFormMain.Items.AddRange(New ToolStripItem() {Me.tsLblActivitySync, Me.tsLblOccupancySync, Me.tsLblPartial, Me.tsLblFull, Me.tsSeparator1, Me.tslblOccupancy, Me.tsSeparator2, Me.tslblMessages, Me.tsSeparator3, Me.tsServiceStatus, Me.tsSeparator4, Me.tsbtnShowError, Me.tslblImportRunningPic})
        Me.StatusStripFormMain.Name = "StatusStripFormMain"
        Me.HelpProvider1.SetShowHelp(Me.StatusStripFormMain, CType(resources.GetObject("StatusStripFormMain.ShowHelp"), Boolean))
        '
        'tsLblActivitySync
        '
        Me.tsLblActivitySync.BorderSides = CType((((ToolStripStatusLabelBorderSides.Left Or ToolStripStatusLabelBorderSides.Top) Or ToolStripStatusLabelBorderSides.Right) Or ToolStripStatusLabelBorderSides.Bottom), ToolStripStatusLabelBorderSides)
        Me.tsLblActivitySync.BorderStyle = Border3DStyle.RaisedOuter
        Me.tsLblActivitySync.DoubleClickEnabled = True
        Me.tsLblActivitySync.Name = "tsLblActivitySync"
        resources.ApplyResources(Me.tsLblActivitySync, "tsLblActivitySync")
        '
        'tsLblOccupancySync
        '
        Me.tsLblOccupancySync.BorderSides = CType((((ToolStripStatusLabelBorderSides.Left Or ToolStripStatusLabelBorderSides.Top) Or ToolStripStatusLabelBorderSides.Right) Or ToolStripStatusLabelBorderSides.Bottom), ToolStripStatusLabelBorderSides)
        Me.tsLblOccupancySync.BorderStyle = Border3DStyle.RaisedOuter
        Me.tsLblOccupancySync.DoubleClickEnabled = True
        Me.tsLblOccupancySync.Name = "tsLblOccupancySync"
        resources.ApplyResources(Me.tsLblOccupancySync, "tsLblOccupancySync")
        '
        'tsLblPartial
        '
        Me.tsLblPartial.BorderSides = CType((((ToolStripStatusLabelBorderSides.Left Or ToolStripStatusLabelBorderSides.Top) Or ToolStripStatusLabelBorderSides.Right) Or ToolStripStatusLabelBorderSides.Bottom), ToolStripStatusLabelBorderSides)
        Me.tsLblPartial.BorderStyle = Border3DStyle.RaisedOuter
        Me.tsLblPartial.DoubleClickEnabled = True
        Me.tsLblPartial.Name = "tsLblPartial"
        resources.ApplyResources(Me.tsLblPartial, "tsLblPartial")
        '
        'tsLblFull
        '
        Me.tsLblFull.BorderSides = CType((((ToolStripStatusLabelBorderSides.Left Or ToolStripStatusLabelBorderSides.Top) Or ToolStripStatusLabelBorderSides.Right) Or ToolStripStatusLabelBorderSides.Bottom), ToolStripStatusLabelBorderSides)
        Me.tsLblFull.BorderStyle = Border3DStyle.RaisedOuter
        Me.tsLblFull.DoubleClickEnabled = True
        Me.tsLblFull.Name = "tsLblFull"
        resources.ApplyResources(Me.tsLblFull, "tsLblFull")
        '
        'tsSeparator1
        '
        Me.tsSeparator1.Name = "tsSeparator1"
        resources.ApplyResources(Me.tsSeparator1, "tsSeparator1")
        '
        'tslblOccupancy
        '
        resources.ApplyResources(Me.tslblOccupancy, "tslblOccupancy")
        Me.tslblOccupancy.Name = "tslblOccupancy"
        Me.tslblOccupancy.Spring = True
        '
        'tsSeparator2
        '
        Me.tsSeparator2.Name = "tsSeparator2"
        resources.ApplyResources(Me.tsSeparator2, "tsSeparator2")
        '
        'tslblMessages
        '
        resources.ApplyResources(Me.tslblMessages, "tslblMessages")
        Me.tslblMessages.Name = "tslblMessages"
        Me.tslblMessages.Spring = True
        '
        'tsSeparator3
        '
        Me.tsSeparator3.Name = "tsSeparator3"
        resources.ApplyResources(Me.tsSeparator3, "tsSeparator3")
        '
        'tsServiceStatus
        '
        Me.tsServiceStatus.Name = "tsServiceStatus"
        resources.ApplyResources(Me.tsServiceStatus, "tsServiceStatus")
        Me.tsServiceStatus.Spring = True
        '
        'tsSeparator4
        '
        Me.tsSeparator4.Name = "tsSeparator4"
        resources.ApplyResources(Me.tsSeparator4, "tsSeparator4")
        '
        'tsbtnShowError
        '
        Me.tsbtnShowError.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.tsbtnShowError, "tsbtnShowError")
        Me.tsbtnShowError.Name = "tsbtnShowError"
        Me.tsbtnShowError.ShowDropDownArrow = False
        '
        'tslblImportRunningPic
        '
        Me.tslblImportRunningPic.BackColor = Color.Transparent
        Me.tslblImportRunningPic.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.tslblImportRunningPic, "tslblImportRunningPic")
        Me.tslblImportRunningPic.Name = "tslblImportRunningPic"
        '
        'cmsTimeZone
        '
        Me.cmsTimeZone.ImageScalingSize = New Size(20, 20)
        Me.cmsTimeZone.Items.AddRange(New ToolStripItem() {Me.TZEditToolStripMenuItem, Me.TZRemoveToolStripMenuItem})
        Me.cmsTimeZone.Name = "cmsTimeZone"
        Me.HelpProvider1.SetShowHelp(Me.cmsTimeZone, CType(resources.GetObject("cmsTimeZone.ShowHelp"), Boolean))
        resources.ApplyResources(Me.cmsTimeZone, "cmsTimeZone")
        '
        'TZEditToolStripMenuItem
        '
        Me.TZEditToolStripMenuItem.Name = "TZEditToolStripMenuItem"
        resources.ApplyResources(Me.TZEditToolStripMenuItem, "TZEditToolStripMenuItem")
        '
        'TZRemoveToolStripMenuItem
        '
        Me.TZRemoveToolStripMenuItem.Name = "TZRemoveToolStripMenuItem"
        resources.ApplyResources(Me.TZRemoveToolStripMenuItem, "TZRemoveToolStripMenuItem")
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.ImageScalingSize = New Size(24, 24)
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.HelpProvider1.SetShowHelp(Me.ContextMenuStrip1, CType(resources.GetObject("ContextMenuStrip1.ShowHelp"), Boolean))
        resources.ApplyResources(Me.ContextMenuStrip1, "ContextMenuStrip1")
        '
        'tmrDetailsCountDownMissing
        '
        Me.tmrDetailsCountDownMissing.Interval = 300
        '
        'tmrDetailsCountDownScanned
        '
        Me.tmrDetailsCountDownScanned.Interval = 300
        '
        'gcurDragDrop
        '
        Me.gcurDragDrop.gBlackBitBack = False
        Me.gcurDragDrop.gBoxShadow = True
        Me.gcurDragDrop.gCursorImage = CType(resources.GetObject("gcurDragDrop.gCursorImage"), Bitmap)
        Me.gcurDragDrop.gEffect = gCursorLib.gCursor.eEffect.No
        Me.gcurDragDrop.gFont = New Font("Arial", 10.0!, FontStyle.Bold)
        Me.gcurDragDrop.gHotSpot = ContentAlignment.MiddleRight
        Me.gcurDragDrop.gIBTransp = 80
        Me.gcurDragDrop.gImage = CType(resources.GetObject("gcurDragDrop.gImage"), Bitmap)
        Me.gcurDragDrop.gImageBorderColor = Color.Black
        Me.gcurDragDrop.gImageBox = New Size(75, 56)
        Me.gcurDragDrop.gImageBoxColor = Color.White
        Me.gcurDragDrop.gITransp = 0
        Me.gcurDragDrop.gScrolling = gCursorLib.gCursor.eScrolling.No
        Me.gcurDragDrop.gShowImageBox = False
        Me.gcurDragDrop.gShowTextBox = True
        Me.gcurDragDrop.gTBTransp = 80
        Me.gcurDragDrop.gText = "Example Text" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Second Line" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Third Line"
        Me.gcurDragDrop.gTextAlignment = ContentAlignment.TopCenter
        Me.gcurDragDrop.gTextAutoFit = gCursorLib.gCursor.eTextAutoFit.Height
        Me.gcurDragDrop.gTextBorderColor = Color.Red
        Me.gcurDragDrop.gTextBox = New Size(126, 19)
        Me.gcurDragDrop.gTextBoxColor = Color.Blue
        Me.gcurDragDrop.gTextColor = Color.Blue
        Me.gcurDragDrop.gTextFade = gCursorLib.gCursor.eTextFade.Solid
        Me.gcurDragDrop.gTextMultiline = False
        Me.gcurDragDrop.gTextShadow = False
        Me.gcurDragDrop.gTextShadowColor = Color.Black
        textShadower1.Alignment = ContentAlignment.MiddleCenter
        textShadower1.Blur = 2.0!
        textShadower1.Font = New Font("Arial", 10.0!, FontStyle.Bold)
        Dim xTextShadower4__OffsetTmp As PointF = CType(resources.GetObject("TextShadower4.Offset"), PointF)
        textShadower1.Offset = xTextShadower4__OffsetTmp
        textShadower1.Padding = New Padding(0)
        textShadower1.ShadowColor = Color.Black
        textShadower1.ShadowTransp = 128
        textShadower1.Text = "Drop Shadow"
        textShadower1.TextColor = Color.Blue
        Me.gcurDragDrop.gTextShadower = textShadower1
        Me.gcurDragDrop.gTTransp = 0
        Me.gcurDragDrop.gType = gCursorLib.gCursor.eType.Both
        '
        'tmrUpdateRFIDdisplay
        '
        Me.tmrUpdateRFIDdisplay.Interval = 1000
        '
        'tmrErrorClosing
        '
        Me.tmrErrorClosing.Interval = 4
        '
        'tmrErrorOpenning
        '
        Me.tmrErrorOpenning.Interval = 4
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.FillWeight = 60.8752!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn1, "DataGridViewTextBoxColumn1")
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        '
        'DataGridViewImageColumn1
        '
        resources.ApplyResources(Me.DataGridViewImageColumn1, "DataGridViewImageColumn1")
        Me.DataGridViewImageColumn1.Name = "DataGridViewImageColumn1"
        Me.DataGridViewImageColumn1.Resizable = DataGridViewTriState.[True]
        Me.DataGridViewImageColumn1.SortMode = DataGridViewColumnSortMode.Automatic
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.FillWeight = 60.8752!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn2, "DataGridViewTextBoxColumn2")
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        '
        'DataGridViewTextBoxColumn3
        '
        Me.DataGridViewTextBoxColumn3.FillWeight = 65.87992!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn3, "DataGridViewTextBoxColumn3")
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        '
        'DataGridViewTextBoxColumn4
        '
        Me.DataGridViewTextBoxColumn4.FillWeight = 65.87992!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn4, "DataGridViewTextBoxColumn4")
        Me.DataGridViewTextBoxColumn4.Name = "DataGridViewTextBoxColumn4"
        '
        'DataGridViewTextBoxColumn5
        '
        Me.DataGridViewTextBoxColumn5.FillWeight = 120.6704!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn5, "DataGridViewTextBoxColumn5")
        Me.DataGridViewTextBoxColumn5.Name = "DataGridViewTextBoxColumn5"
        Me.DataGridViewTextBoxColumn5.ReadOnly = True
        '
        'DataGridViewTextBoxColumn6
        '
        Me.DataGridViewTextBoxColumn6.FillWeight = 60.8752!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn6, "DataGridViewTextBoxColumn6")
        Me.DataGridViewTextBoxColumn6.Name = "DataGridViewTextBoxColumn6"
        '
        'DataGridViewTextBoxColumn7
        '
        Me.DataGridViewTextBoxColumn7.FillWeight = 60.8752!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn7, "DataGridViewTextBoxColumn7")
        Me.DataGridViewTextBoxColumn7.Name = "DataGridViewTextBoxColumn7"
        '
        'DataGridViewTextBoxColumn8
        '
        resources.ApplyResources(Me.DataGridViewTextBoxColumn8, "DataGridViewTextBoxColumn8")
        Me.DataGridViewTextBoxColumn8.Name = "DataGridViewTextBoxColumn8"
        '
        'DataGridViewTextBoxColumn9
        '
        Me.DataGridViewTextBoxColumn9.FillWeight = 99.16067!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn9, "DataGridViewTextBoxColumn9")
        Me.DataGridViewTextBoxColumn9.Name = "DataGridViewTextBoxColumn9"
        Me.DataGridViewTextBoxColumn9.ReadOnly = True
        '
        'DataGridViewImageColumn2
        '
        resources.ApplyResources(Me.DataGridViewImageColumn2, "DataGridViewImageColumn2")
        Me.DataGridViewImageColumn2.Name = "DataGridViewImageColumn2"
        Me.DataGridViewImageColumn2.ReadOnly = True
        '
        'DataGridViewTextBoxColumn10
        '
        Me.DataGridViewTextBoxColumn10.FillWeight = 98.62042!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn10, "DataGridViewTextBoxColumn10")
        Me.DataGridViewTextBoxColumn10.Name = "DataGridViewTextBoxColumn10"
        '
        'DataGridViewTextBoxColumn11
        '
        Me.DataGridViewTextBoxColumn11.FillWeight = 100.5018!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn11, "DataGridViewTextBoxColumn11")
        Me.DataGridViewTextBoxColumn11.Name = "DataGridViewTextBoxColumn11"
        Me.DataGridViewTextBoxColumn11.ReadOnly = True
        '
        'DataGridViewTextBoxColumn12
        '
        Me.DataGridViewTextBoxColumn12.FillWeight = 99.02325!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn12, "DataGridViewTextBoxColumn12")
        Me.DataGridViewTextBoxColumn12.Name = "DataGridViewTextBoxColumn12"
        Me.DataGridViewTextBoxColumn12.ReadOnly = True
        '
        'DataGridViewTextBoxColumn13
        '
        Me.DataGridViewTextBoxColumn13.FillWeight = 100.3393!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn13, "DataGridViewTextBoxColumn13")
        Me.DataGridViewTextBoxColumn13.Name = "DataGridViewTextBoxColumn13"
        Me.DataGridViewTextBoxColumn13.ReadOnly = True
        '
        'DataGridViewTextBoxColumn14
        '
        Me.DataGridViewTextBoxColumn14.FillWeight = 100.3546!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn14, "DataGridViewTextBoxColumn14")
        Me.DataGridViewTextBoxColumn14.Name = "DataGridViewTextBoxColumn14"
        Me.DataGridViewTextBoxColumn14.ReadOnly = True
        '
        'DataGridViewTextBoxColumn15
        '
        Me.DataGridViewTextBoxColumn15.FillWeight = 100.3724!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn15, "DataGridViewTextBoxColumn15")
        Me.DataGridViewTextBoxColumn15.Name = "DataGridViewTextBoxColumn15"
        Me.DataGridViewTextBoxColumn15.ReadOnly = True
        '
        'DataGridViewTextBoxColumn16
        '
        resources.ApplyResources(Me.DataGridViewTextBoxColumn16, "DataGridViewTextBoxColumn16")
        Me.DataGridViewTextBoxColumn16.Name = "DataGridViewTextBoxColumn16"
        Me.DataGridViewTextBoxColumn16.ReadOnly = True
        '
        'DataGridViewTextBoxColumn17
        '
        Me.DataGridViewTextBoxColumn17.DataPropertyName = "message_type_name"
        Me.DataGridViewTextBoxColumn17.FillWeight = 97.46212!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn17, "DataGridViewTextBoxColumn17")
        Me.DataGridViewTextBoxColumn17.Name = "DataGridViewTextBoxColumn17"
        Me.DataGridViewTextBoxColumn17.ReadOnly = True
        '
        'DataGridViewTextBoxColumn18
        '
        Me.DataGridViewTextBoxColumn18.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn18.DataPropertyName = "content"
        Me.DataGridViewTextBoxColumn18.FillWeight = 96.54137!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn18, "DataGridViewTextBoxColumn18")
        Me.DataGridViewTextBoxColumn18.Name = "DataGridViewTextBoxColumn18"
        Me.DataGridViewTextBoxColumn18.ReadOnly = True
        '
        'DataGridViewTextBoxColumn19
        '
        Me.DataGridViewTextBoxColumn19.DataPropertyName = "reader"
        Me.DataGridViewTextBoxColumn19.FillWeight = 96.69483!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn19, "DataGridViewTextBoxColumn19")
        Me.DataGridViewTextBoxColumn19.Name = "DataGridViewTextBoxColumn19"
        Me.DataGridViewTextBoxColumn19.ReadOnly = True
        '
        'DataGridViewTextBoxColumn20
        '
        Me.DataGridViewTextBoxColumn20.DataPropertyName = "timestamp"
        Me.DataGridViewTextBoxColumn20.FillWeight = 96.89944!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn20, "DataGridViewTextBoxColumn20")
        Me.DataGridViewTextBoxColumn20.Name = "DataGridViewTextBoxColumn20"
        Me.DataGridViewTextBoxColumn20.ReadOnly = True
        '
        'DataGridViewTextBoxColumn21
        '
        Me.DataGridViewTextBoxColumn21.DataPropertyName = "door"
        Me.DataGridViewTextBoxColumn21.FillWeight = 95.86592!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn21, "DataGridViewTextBoxColumn21")
        Me.DataGridViewTextBoxColumn21.Name = "DataGridViewTextBoxColumn21"
        Me.DataGridViewTextBoxColumn21.ReadOnly = True
        '
        'DataGridViewTextBoxColumn22
        '
        Me.DataGridViewTextBoxColumn22.DataPropertyName = "message_type_name"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn22, "DataGridViewTextBoxColumn22")
        Me.DataGridViewTextBoxColumn22.Name = "DataGridViewTextBoxColumn22"
        Me.DataGridViewTextBoxColumn22.ReadOnly = True
        '
        'DataGridViewTextBoxColumn23
        '
        Me.DataGridViewTextBoxColumn23.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn23.DataPropertyName = "content"
        Me.DataGridViewTextBoxColumn23.FillWeight = 200.0!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn23, "DataGridViewTextBoxColumn23")
        Me.DataGridViewTextBoxColumn23.Name = "DataGridViewTextBoxColumn23"
        Me.DataGridViewTextBoxColumn23.ReadOnly = True
        Me.DataGridViewTextBoxColumn23.Resizable = DataGridViewTriState.[True]
        Me.DataGridViewTextBoxColumn23.SortMode = DataGridViewColumnSortMode.Programmatic
        '
        'DataGridViewTextBoxColumn24
        '
        Me.DataGridViewTextBoxColumn24.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        Me.DataGridViewTextBoxColumn24.DataPropertyName = "reader"
        Me.DataGridViewTextBoxColumn24.FillWeight = 66.13596!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn24, "DataGridViewTextBoxColumn24")
        Me.DataGridViewTextBoxColumn24.Name = "DataGridViewTextBoxColumn24"
        Me.DataGridViewTextBoxColumn24.ReadOnly = True
        '
        'DataGridViewTextBoxColumn25
        '
        Me.DataGridViewTextBoxColumn25.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        Me.DataGridViewTextBoxColumn25.DataPropertyName = "timestamp"
        Me.DataGridViewTextBoxColumn25.FillWeight = 52.90878!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn25, "DataGridViewTextBoxColumn25")
        Me.DataGridViewTextBoxColumn25.Name = "DataGridViewTextBoxColumn25"
        Me.DataGridViewTextBoxColumn25.ReadOnly = True
        Me.DataGridViewTextBoxColumn25.Resizable = DataGridViewTriState.[True]
        Me.DataGridViewTextBoxColumn25.SortMode = DataGridViewColumnSortMode.NotSortable
        '
        'DataGridViewTextBoxColumn26
        '
        Me.DataGridViewTextBoxColumn26.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        Me.DataGridViewTextBoxColumn26.DataPropertyName = "door"
        Me.DataGridViewTextBoxColumn26.FillWeight = 66.13596!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn26, "DataGridViewTextBoxColumn26")
        Me.DataGridViewTextBoxColumn26.Name = "DataGridViewTextBoxColumn26"
        Me.DataGridViewTextBoxColumn26.ReadOnly = True
        Me.DataGridViewTextBoxColumn26.Resizable = DataGridViewTriState.[True]
        Me.DataGridViewTextBoxColumn26.SortMode = DataGridViewColumnSortMode.NotSortable
        '
        'DataGridViewTextBoxColumn27
        '
        Me.DataGridViewTextBoxColumn27.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn27.DataPropertyName = "user_name"
        Me.DataGridViewTextBoxColumn27.FillWeight = 66.13596!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn27, "DataGridViewTextBoxColumn27")
        Me.DataGridViewTextBoxColumn27.Name = "DataGridViewTextBoxColumn27"
        Me.DataGridViewTextBoxColumn27.ReadOnly = True
        '
        'DataGridViewTextBoxColumn28
        '
        resources.ApplyResources(Me.DataGridViewTextBoxColumn28, "DataGridViewTextBoxColumn28")
        Me.DataGridViewTextBoxColumn28.Name = "DataGridViewTextBoxColumn28"
        Me.DataGridViewTextBoxColumn28.ReadOnly = True
        '
        'DataGridViewTextBoxColumn29
        '
        Me.DataGridViewTextBoxColumn29.FillWeight = 80.0!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn29, "DataGridViewTextBoxColumn29")
        Me.DataGridViewTextBoxColumn29.Name = "DataGridViewTextBoxColumn29"
        Me.DataGridViewTextBoxColumn29.ReadOnly = True
        '
        'DataGridViewTextBoxColumn30
        '
        Me.DataGridViewTextBoxColumn30.FillWeight = 80.0!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn30, "DataGridViewTextBoxColumn30")
        Me.DataGridViewTextBoxColumn30.Name = "DataGridViewTextBoxColumn30"
        Me.DataGridViewTextBoxColumn30.ReadOnly = True
        '
        'DataGridViewTextBoxColumn31
        '
        Me.DataGridViewTextBoxColumn31.FillWeight = 80.0!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn31, "DataGridViewTextBoxColumn31")
        Me.DataGridViewTextBoxColumn31.Name = "DataGridViewTextBoxColumn31"
        Me.DataGridViewTextBoxColumn31.ReadOnly = True
        '
        'DataGridViewTextBoxColumn32
        '
        Me.DataGridViewTextBoxColumn32.FillWeight = 80.0!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn32, "DataGridViewTextBoxColumn32")
        Me.DataGridViewTextBoxColumn32.Name = "DataGridViewTextBoxColumn32"
        Me.DataGridViewTextBoxColumn32.ReadOnly = True
        '
        'DataGridViewTextBoxColumn33
        '
        Me.DataGridViewTextBoxColumn33.FillWeight = 80.0!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn33, "DataGridViewTextBoxColumn33")
        Me.DataGridViewTextBoxColumn33.Name = "DataGridViewTextBoxColumn33"
        '
        'DataGridViewComboBoxColumn1
        '
        Me.DataGridViewComboBoxColumn1.FillWeight = 80.0!
        resources.ApplyResources(Me.DataGridViewComboBoxColumn1, "DataGridViewComboBoxColumn1")
        Me.DataGridViewComboBoxColumn1.Name = "DataGridViewComboBoxColumn1"
        Me.DataGridViewComboBoxColumn1.Resizable = DataGridViewTriState.[True]
        Me.DataGridViewComboBoxColumn1.SortMode = DataGridViewColumnSortMode.Automatic
        '
        'DataGridViewTextBoxColumn34
        '
        Me.DataGridViewTextBoxColumn34.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn34.FillWeight = 71.81421!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn34, "DataGridViewTextBoxColumn34")
        Me.DataGridViewTextBoxColumn34.Name = "DataGridViewTextBoxColumn34"
        Me.DataGridViewTextBoxColumn34.ReadOnly = True
        '
        'DataGridViewTextBoxColumn35
        '
        Me.DataGridViewTextBoxColumn35.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        Me.DataGridViewTextBoxColumn35.FillWeight = 80.0!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn35, "DataGridViewTextBoxColumn35")
        Me.DataGridViewTextBoxColumn35.Name = "DataGridViewTextBoxColumn35"
        Me.DataGridViewTextBoxColumn35.ReadOnly = True
        Me.DataGridViewTextBoxColumn35.Resizable = DataGridViewTriState.[False]
        '
        'DataGridViewTextBoxColumn36
        '
        Me.DataGridViewTextBoxColumn36.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn36.FillWeight = 25.0!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn36, "DataGridViewTextBoxColumn36")
        Me.DataGridViewTextBoxColumn36.Name = "DataGridViewTextBoxColumn36"
        Me.DataGridViewTextBoxColumn36.ReadOnly = True
        Me.DataGridViewTextBoxColumn36.Resizable = DataGridViewTriState.[False]
        '
        'DataGridViewTextBoxColumn37
        '
        Me.DataGridViewTextBoxColumn37.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        resources.ApplyResources(Me.DataGridViewTextBoxColumn37, "DataGridViewTextBoxColumn37")
        Me.DataGridViewTextBoxColumn37.Name = "DataGridViewTextBoxColumn37"
        Me.DataGridViewTextBoxColumn37.ReadOnly = True
        Me.DataGridViewTextBoxColumn37.Resizable = DataGridViewTriState.[False]
        '
        'DataGridViewTextBoxColumn38
        '
        Me.DataGridViewTextBoxColumn38.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        Me.DataGridViewTextBoxColumn38.FillWeight = 64.25966!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn38, "DataGridViewTextBoxColumn38")
        Me.DataGridViewTextBoxColumn38.Name = "DataGridViewTextBoxColumn38"
        Me.DataGridViewTextBoxColumn38.ReadOnly = True
        Me.DataGridViewTextBoxColumn38.Resizable = DataGridViewTriState.[False]
        '
        'DataGridViewTextBoxColumn39
        '
        Me.DataGridViewTextBoxColumn39.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn39.DataPropertyName = "id"
        Me.DataGridViewTextBoxColumn39.FillWeight = 25.0!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn39, "DataGridViewTextBoxColumn39")
        Me.DataGridViewTextBoxColumn39.Name = "DataGridViewTextBoxColumn39"
        Me.DataGridViewTextBoxColumn39.ReadOnly = True
        '
        'DataGridViewTextBoxColumn40
        '
        Me.DataGridViewTextBoxColumn40.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        Me.DataGridViewTextBoxColumn40.DataPropertyName = "ntid"
        Me.DataGridViewTextBoxColumn40.FillWeight = 40.0!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn40, "DataGridViewTextBoxColumn40")
        Me.DataGridViewTextBoxColumn40.Name = "DataGridViewTextBoxColumn40"
        Me.DataGridViewTextBoxColumn40.ReadOnly = True
        Me.DataGridViewTextBoxColumn40.Resizable = DataGridViewTriState.[False]
        '
        'DataGridViewTextBoxColumn41
        '
        Me.DataGridViewTextBoxColumn41.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        Me.DataGridViewTextBoxColumn41.DataPropertyName = "sid"
        Me.DataGridViewTextBoxColumn41.FillWeight = 80.0!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn41, "DataGridViewTextBoxColumn41")
        Me.DataGridViewTextBoxColumn41.Name = "DataGridViewTextBoxColumn41"
        Me.DataGridViewTextBoxColumn41.ReadOnly = True
        Me.DataGridViewTextBoxColumn41.Resizable = DataGridViewTriState.[False]
        '
        'DataGridViewTextBoxColumn42
        '
        Me.DataGridViewTextBoxColumn42.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        Me.DataGridViewTextBoxColumn42.DataPropertyName = "id"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn42, "DataGridViewTextBoxColumn42")
        Me.DataGridViewTextBoxColumn42.Name = "DataGridViewTextBoxColumn42"
        Me.DataGridViewTextBoxColumn42.ReadOnly = True
        Me.DataGridViewTextBoxColumn42.Resizable = DataGridViewTriState.[True]
        Me.DataGridViewTextBoxColumn42.SortMode = DataGridViewColumnSortMode.Programmatic
        '
        'DataGridViewTextBoxColumn43
        '
        Me.DataGridViewTextBoxColumn43.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        Me.DataGridViewTextBoxColumn43.DataPropertyName = "timestamp"
        Me.DataGridViewTextBoxColumn43.FillWeight = 40.0!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn43, "DataGridViewTextBoxColumn43")
        Me.DataGridViewTextBoxColumn43.Name = "DataGridViewTextBoxColumn43"
        Me.DataGridViewTextBoxColumn43.ReadOnly = True
        Me.DataGridViewTextBoxColumn43.Resizable = DataGridViewTriState.[True]
        '
        'DataGridViewTextBoxColumn44
        '
        Me.DataGridViewTextBoxColumn44.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        Me.DataGridViewTextBoxColumn44.DataPropertyName = "Type"
        Me.DataGridViewTextBoxColumn44.FillWeight = 80.0!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn44, "DataGridViewTextBoxColumn44")
        Me.DataGridViewTextBoxColumn44.Name = "DataGridViewTextBoxColumn44"
        Me.DataGridViewTextBoxColumn44.ReadOnly = True
        Me.DataGridViewTextBoxColumn44.Resizable = DataGridViewTriState.[True]
        Me.DataGridViewTextBoxColumn44.SortMode = DataGridViewColumnSortMode.NotSortable
        '
        'DataGridViewTextBoxColumn45
        '
        Me.DataGridViewTextBoxColumn45.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        Me.DataGridViewTextBoxColumn45.DataPropertyName = "Source"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn45, "DataGridViewTextBoxColumn45")
        Me.DataGridViewTextBoxColumn45.Name = "DataGridViewTextBoxColumn45"
        Me.DataGridViewTextBoxColumn45.Resizable = DataGridViewTriState.[True]
        Me.DataGridViewTextBoxColumn45.SortMode = DataGridViewColumnSortMode.NotSortable
        '
        'DataGridViewTextBoxColumn46
        '
        Me.DataGridViewTextBoxColumn46.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn46.DataPropertyName = "Data"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn46, "DataGridViewTextBoxColumn46")
        Me.DataGridViewTextBoxColumn46.Name = "DataGridViewTextBoxColumn46"
        '
        'DataGridViewTextBoxColumn47
        '
        Me.DataGridViewTextBoxColumn47.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        Me.DataGridViewTextBoxColumn47.DataPropertyName = "Type"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn47, "DataGridViewTextBoxColumn47")
        Me.DataGridViewTextBoxColumn47.Name = "DataGridViewTextBoxColumn47"
        Me.DataGridViewTextBoxColumn47.Resizable = DataGridViewTriState.[True]
        Me.DataGridViewTextBoxColumn47.SortMode = DataGridViewColumnSortMode.NotSortable
        '
        'DataGridViewTextBoxColumn48
        '
        Me.DataGridViewTextBoxColumn48.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        Me.DataGridViewTextBoxColumn48.DataPropertyName = "Source"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn48, "DataGridViewTextBoxColumn48")
        Me.DataGridViewTextBoxColumn48.Name = "DataGridViewTextBoxColumn48"
        Me.DataGridViewTextBoxColumn48.Resizable = DataGridViewTriState.[True]
        Me.DataGridViewTextBoxColumn48.SortMode = DataGridViewColumnSortMode.NotSortable
        '
        'DataGridViewTextBoxColumn49
        '
        Me.DataGridViewTextBoxColumn49.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn49.DataPropertyName = "Data"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn49, "DataGridViewTextBoxColumn49")
        Me.DataGridViewTextBoxColumn49.Name = "DataGridViewTextBoxColumn49"
        Me.DataGridViewTextBoxColumn49.Resizable = DataGridViewTriState.[True]
        Me.DataGridViewTextBoxColumn49.SortMode = DataGridViewColumnSortMode.NotSortable
        '
        'DataGridViewTextBoxColumn50
        '
        Me.DataGridViewTextBoxColumn50.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        Me.DataGridViewTextBoxColumn50.DataPropertyName = "Source"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn50, "DataGridViewTextBoxColumn50")
        Me.DataGridViewTextBoxColumn50.Name = "DataGridViewTextBoxColumn50"
        Me.DataGridViewTextBoxColumn50.Resizable = DataGridViewTriState.[True]
        Me.DataGridViewTextBoxColumn50.SortMode = DataGridViewColumnSortMode.NotSortable
        '
        'DataGridViewTextBoxColumn51
        '
        Me.DataGridViewTextBoxColumn51.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn51.DataPropertyName = "Data"
        resources.ApplyResources(Me.DataGridViewTextBoxColumn51, "DataGridViewTextBoxColumn51")
        Me.DataGridViewTextBoxColumn51.Name = "DataGridViewTextBoxColumn51"
        '
        'DataGridViewImageColumn3
        '
        resources.ApplyResources(Me.DataGridViewImageColumn3, "DataGridViewImageColumn3")
        Me.DataGridViewImageColumn3.Name = "DataGridViewImageColumn3"
        Me.DataGridViewImageColumn3.ReadOnly = True
        Me.DataGridViewImageColumn3.Resizable = DataGridViewTriState.[True]
        Me.DataGridViewImageColumn3.SortMode = DataGridViewColumnSortMode.Automatic
        '
        'frmMain
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = AutoScaleMode.Dpi
        Me.Controls.Add(Me.pnlErrorMessage)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.StatusStripFormMain)
        Me.Controls.Add(Me.MenuStrip1)
        Me.DoubleBuffered = True
        Me.KeyPreview = True
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmMain"
        Me.HelpProvider1.SetShowHelp(Me, CType(resources.GetObject("$this.ShowHelp"), Boolean))
        Me.SplConMain.Panel1.ResumeLayout(False)
        Me.SplConMain.Panel2.ResumeLayout(False)
        CType(Me.SplConMain, ComponentModel.ISupportInitialize).EndInit()
        Me.SplConMain.ResumeLayout(False)
        Me.pnlZonesDoors.ResumeLayout(False)
        Me.pnlTreeView.ResumeLayout(False)
        Me.pnlTreeView.PerformLayout()
        Me.cpDoors.ResumeLayout(False)
        Me.SplConMainFilterAndActivity.Panel1.ResumeLayout(False)
        Me.SplConMainFilterAndActivity.Panel2.ResumeLayout(False)
        CType(Me.SplConMainFilterAndActivity, ComponentModel.ISupportInitialize).EndInit()
        Me.SplConMainFilterAndActivity.ResumeLayout(False)
        Me.pnlFilteredActivity.ResumeLayout(False)
        Me.grbFilteredSettings.ResumeLayout(False)
        Me.grbFilteredSettings.PerformLayout()
        CType(Me.dgvFilteredAct, ComponentModel.ISupportInitialize).EndInit()
        Me.cpOccupancy.ResumeLayout(False)
        Me.grbRecentSettings.ResumeLayout(False)
        Me.grbRecentSettings.PerformLayout()
        CType(Me.dgvRecentAct, ComponentModel.ISupportInitialize).EndInit()
        Me.cpActivity.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.PerformLayout()
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.Panel2.PerformLayout()
        CType(Me.SplitContainer2, ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        CType(Me.dgvServerLog, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ServerLogsBindingSource, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.bnRecords, ComponentModel.ISupportInitialize).EndInit()
        Me.bnRecords.ResumeLayout(False)
        Me.bnRecords.PerformLayout()
        Me.pnlLogTop.ResumeLayout(False)
        Me.pnlLogTop.PerformLayout()
        CType(Me.nudLogContext, ComponentModel.ISupportInitialize).EndInit()
        Me.cmsMusterList.ResumeLayout(False)
        CType(Me.MusterScannedDataBindingSource, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.MusterMissingDataBindingSource, ComponentModel.ISupportInitialize).EndInit()
        Me.cmsMusterHeader.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.grbHistoryFilters.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.FlowLayoutPanel2.ResumeLayout(False)
        Me.pnlAHFilterDate.ResumeLayout(False)
        Me.pnlAHFilterDate.PerformLayout()
        Me.pnlAHFilterCompany.ResumeLayout(False)
        Me.pnlAHFilterCompany.PerformLayout()
        Me.pnlAHFilterUser.ResumeLayout(False)
        Me.pnlAHFilterUser.PerformLayout()
        Me.pnlAHFilterBadge.ResumeLayout(False)
        Me.pnlAHFilterBadge.PerformLayout()
        Me.pnlAHFilterZones.ResumeLayout(False)
        Me.pnlAHFilterZones.PerformLayout()
        Me.pnlAHFilterDoor.ResumeLayout(False)
        Me.pnlAHFilterDoor.PerformLayout()
        Me.pnlAHFilterReader.ResumeLayout(False)
        Me.pnlAHFilterReader.PerformLayout()
        Me.pnlAHFilterBadgeTypes.ResumeLayout(False)
        Me.pnlAHFilterBadgeTypes.PerformLayout()
        Me.pnlAHFiltersSearchBottom.ResumeLayout(False)
        Me.pnlAHFiltersSearchBottom.PerformLayout()
        CType(Me.dgvActHistory, ComponentModel.ISupportInitialize).EndInit()
        Me.Panel16.ResumeLayout(False)
        Me.Panel16.PerformLayout()
        Me.tcMainTabs.ResumeLayout(False)
        Me.tabEvents.ResumeLayout(False)
        Me.tabQuestionnaire.ResumeLayout(False)
        Me.tabMain.ResumeLayout(False)
        Me.tabMuster.ResumeLayout(False)
        Me.tabActivityHistory.ResumeLayout(False)
        Me.tabMessages.ResumeLayout(False)
        CType(Me.dgvMessages, ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox8.ResumeLayout(False)
        Me.GroupBox8.PerformLayout()
        Me.pnlMessageFileInfo.ResumeLayout(False)
        Me.pnlMessageFileInfo.PerformLayout()
        Me.pnlMessageOther.ResumeLayout(False)
        Me.pnlMessageOther.PerformLayout()
        Me.pnlCustomMessage.ResumeLayout(False)
        Me.pnlCustomMessage.PerformLayout()
        Me.pnlResendActivity.ResumeLayout(False)
        Me.pnlResendActivity.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.tabEdit.ResumeLayout(False)
        Me.tabServerActivity.ResumeLayout(False)
        Me.tabAlarms.ResumeLayout(False)
        Me.pnlErrorMessage.ResumeLayout(False)
        Me.CustomPanel1.ResumeLayout(False)
        Me.cmsMessages.ResumeLayout(False)
        Me.cmsEditActivity.ResumeLayout(False)
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.cmdEmpImage.ResumeLayout(False)
        Me.ContextMenuStripExitUser.ResumeLayout(False)
        Me.cmsExportData.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.cmsFilterOff.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.cmnuTrvZones.ResumeLayout(False)
        Me.StatusStripFormMain.ResumeLayout(False)
        Me.StatusStripFormMain.PerformLayout()
        Me.cmsTimeZone.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
