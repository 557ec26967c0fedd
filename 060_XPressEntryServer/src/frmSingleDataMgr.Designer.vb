<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSingleDataMgr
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSingleDataMgr))
        Me.tableLayoutPanelSyncs = New System.Windows.Forms.TableLayoutPanel()
        Me.Panel14 = New System.Windows.Forms.Panel()
        Me.txtDMPartialSyncUpdateFrequency = New System.Windows.Forms.TextBox()
        Me.Panel13 = New System.Windows.Forms.Panel()
        Me.txtDMFullSyncUpdateFrequency = New System.Windows.Forms.TextBox()
        Me.Panel12 = New System.Windows.Forms.Panel()
        Me.txtDMCustomSyncUpdateFrequency = New System.Windows.Forms.TextBox()
        Me.cmCustomSync = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.EditCustomSyncToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblCustomSyncUpdate = New System.Windows.Forms.Label()
        Me.lblDownloadActivityUpdate = New System.Windows.Forms.Label()
        Me.btnSendXPressEntryActivitiesNow = New System.Windows.Forms.Button()
        Me.lblOccupancySyncUpdate = New System.Windows.Forms.Label()
        Me.btnFullSyncNow = New System.Windows.Forms.Button()
        Me.btnOccupancySyncNow = New System.Windows.Forms.Button()
        Me.btnPartialSyncNow = New System.Windows.Forms.Button()
        Me.btnClearOccupancyUpdateFrequency = New System.Windows.Forms.Button()
        Me.btnActivitySyncNow = New System.Windows.Forms.Button()
        Me.btnClearPartialSyncUpdateFrequency = New System.Windows.Forms.Button()
        Me.btnSetOccupancyUpdateFrequency = New System.Windows.Forms.Button()
        Me.btnClearFullSyncUpdateFrequency = New System.Windows.Forms.Button()
        Me.lblPartialSyncUpdate = New System.Windows.Forms.Label()
        Me.lblFullSyncUpdate = New System.Windows.Forms.Label()
        Me.btnSetPartialSyncUpdateFrequency = New System.Windows.Forms.Button()
        Me.btnClearActivityUpdateFrequency = New System.Windows.Forms.Button()
        Me.btnSetFullSyncUpdateFrequency = New System.Windows.Forms.Button()
        Me.btnSetActivityUpdateFrequency = New System.Windows.Forms.Button()
        Me.btnCustomSyncNow = New System.Windows.Forms.Button()
        Me.btnClearCustomSyncUpdateFrequency = New System.Windows.Forms.Button()
        Me.btnSetCustomSyncUpdateFrequency = New System.Windows.Forms.Button()
        Me.Panel15 = New System.Windows.Forms.Panel()
        Me.txtDMOccupancyUpdateFrequency = New System.Windows.Forms.TextBox()
        Me.Panel16 = New System.Windows.Forms.Panel()
        Me.txtDMActivityUpdateFrequency = New System.Windows.Forms.TextBox()
        Me.chkNoSynchronousSyncs = New System.Windows.Forms.CheckBox()
        Me.Panel8 = New System.Windows.Forms.Panel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cboDefaultUserProfile = New System.Windows.Forms.ComboBox()
        Me.chkSyncDMActivities = New System.Windows.Forms.CheckBox()
        Me.chkEnableMessageQueue = New System.Windows.Forms.CheckBox()
        Me.chkPullDataManagerOccupancy = New System.Windows.Forms.CheckBox()
        Me.chkSyncXPEActivities = New System.Windows.Forms.CheckBox()
        Me.chkDataManagerWatchTables = New System.Windows.Forms.CheckBox()
        Me.pnlDMPrefix = New System.Windows.Forms.Panel()
        Me.lblDMPrefix = New System.Windows.Forms.Label()
        Me.txtDMPrefix = New System.Windows.Forms.TextBox()
        Me.pnlSoftwareRetry = New System.Windows.Forms.Panel()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.nudSoftwareRetryCount = New System.Windows.Forms.NumericUpDown()
        Me.pnlSoftwareEventLimit = New System.Windows.Forms.Panel()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.nudMSMQLoopLimit = New System.Windows.Forms.NumericUpDown()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.lblDataManagerType = New System.Windows.Forms.Label()
        Me.btnSetupDatamanager = New System.Windows.Forms.Button()
        Me.chkEnableDataManager = New System.Windows.Forms.CheckBox()
        Me.txtDataManagerLiveLog = New System.Windows.Forms.RichTextBox()
        Me.Panel6 = New System.Windows.Forms.Panel()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.Label59 = New System.Windows.Forms.Label()
        Me.btnPauseLog = New System.Windows.Forms.Button()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.txtTraceFileName = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Panel7 = New System.Windows.Forms.Panel()
        Me.btnClearExternalBadgeActivity = New System.Windows.Forms.Button()
        Me.btnClearExternalData = New System.Windows.Forms.Button()
        Me.tmrShowDataManagerEvents = New System.Windows.Forms.Timer(Me.components)
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.tabFrequency = New System.Windows.Forms.TabPage()
        Me.tabSyncOptions = New System.Windows.Forms.TabPage()
        Me.flpSyncOptions = New System.Windows.Forms.FlowLayoutPanel()
        Me.Panel11 = New System.Windows.Forms.Panel()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.cboDefaultOutsideArea = New System.Windows.Forms.ComboBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.nudRetrySendActivitiesCount = New System.Windows.Forms.NumericUpDown()
        Me.Panel10 = New System.Windows.Forms.Panel()
        Me.txtMessageQueueName = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Panel9 = New System.Windows.Forms.Panel()
        Me.lblMusterScannedUsers = New System.Windows.Forms.Label()
        Me.cboMusterScannedUsers = New System.Windows.Forms.ComboBox()
        Me.pnlSendingRecords = New System.Windows.Forms.Panel()
        Me.chkSendVisitorsOnly = New System.Windows.Forms.CheckBox()
        Me.chkSendXPERecords = New System.Windows.Forms.CheckBox()
        Me.Panel17 = New System.Windows.Forms.Panel()
        Me.chkEnableDeleteDMActivities = New System.Windows.Forms.CheckBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cboDeleteExternalActivityTimeFrame = New System.Windows.Forms.ComboBox()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.chkSendLiveActivities = New System.Windows.Forms.CheckBox()
        Me.tableLayoutPanelSyncs.SuspendLayout()
        Me.Panel14.SuspendLayout()
        Me.Panel13.SuspendLayout()
        Me.Panel12.SuspendLayout()
        Me.cmCustomSync.SuspendLayout()
        Me.Panel15.SuspendLayout()
        Me.Panel16.SuspendLayout()
        Me.Panel8.SuspendLayout()
        Me.pnlDMPrefix.SuspendLayout()
        Me.pnlSoftwareRetry.SuspendLayout()
        CType(Me.nudSoftwareRetryCount, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlSoftwareEventLimit.SuspendLayout()
        CType(Me.nudMSMQLoopLimit, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel2.SuspendLayout()
        Me.Panel6.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.Panel7.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.tabFrequency.SuspendLayout()
        Me.tabSyncOptions.SuspendLayout()
        Me.flpSyncOptions.SuspendLayout()
        Me.Panel11.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.nudRetrySendActivitiesCount, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel10.SuspendLayout()
        Me.Panel9.SuspendLayout()
        Me.pnlSendingRecords.SuspendLayout()
        Me.Panel17.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'tableLayoutPanelSyncs
        '
        resources.ApplyResources(Me.tableLayoutPanelSyncs, "tableLayoutPanelSyncs")
        Me.tableLayoutPanelSyncs.Controls.Add(Me.Panel14, 1, 3)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.Panel13, 1, 4)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.Panel12, 1, 5)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.lblCustomSyncUpdate, 0, 5)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.lblDownloadActivityUpdate, 0, 1)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.btnSendXPressEntryActivitiesNow, 4, 0)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.lblOccupancySyncUpdate, 0, 2)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.btnFullSyncNow, 4, 4)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.btnOccupancySyncNow, 4, 2)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.btnPartialSyncNow, 4, 3)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.btnClearOccupancyUpdateFrequency, 3, 2)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.btnActivitySyncNow, 4, 1)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.btnClearPartialSyncUpdateFrequency, 3, 3)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.btnSetOccupancyUpdateFrequency, 2, 2)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.btnClearFullSyncUpdateFrequency, 3, 4)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.lblPartialSyncUpdate, 0, 3)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.lblFullSyncUpdate, 0, 4)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.btnSetPartialSyncUpdateFrequency, 2, 3)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.btnClearActivityUpdateFrequency, 3, 1)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.btnSetFullSyncUpdateFrequency, 2, 4)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.btnSetActivityUpdateFrequency, 2, 1)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.btnCustomSyncNow, 4, 5)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.btnClearCustomSyncUpdateFrequency, 3, 5)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.btnSetCustomSyncUpdateFrequency, 2, 5)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.Panel15, 1, 2)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.Panel16, 1, 1)
        Me.tableLayoutPanelSyncs.Controls.Add(Me.chkNoSynchronousSyncs, 1, 0)
        Me.tableLayoutPanelSyncs.Name = "tableLayoutPanelSyncs"
        '
        'Panel14
        '
        Me.Panel14.Controls.Add(Me.txtDMPartialSyncUpdateFrequency)
        resources.ApplyResources(Me.Panel14, "Panel14")
        Me.Panel14.Name = "Panel14"
        '
        'txtDMPartialSyncUpdateFrequency
        '
        resources.ApplyResources(Me.txtDMPartialSyncUpdateFrequency, "txtDMPartialSyncUpdateFrequency")
        Me.txtDMPartialSyncUpdateFrequency.Name = "txtDMPartialSyncUpdateFrequency"
        Me.txtDMPartialSyncUpdateFrequency.ReadOnly = True
        '
        'Panel13
        '
        Me.Panel13.Controls.Add(Me.txtDMFullSyncUpdateFrequency)
        resources.ApplyResources(Me.Panel13, "Panel13")
        Me.Panel13.Name = "Panel13"
        '
        'txtDMFullSyncUpdateFrequency
        '
        resources.ApplyResources(Me.txtDMFullSyncUpdateFrequency, "txtDMFullSyncUpdateFrequency")
        Me.txtDMFullSyncUpdateFrequency.Name = "txtDMFullSyncUpdateFrequency"
        Me.txtDMFullSyncUpdateFrequency.ReadOnly = True
        '
        'Panel12
        '
        Me.Panel12.Controls.Add(Me.txtDMCustomSyncUpdateFrequency)
        resources.ApplyResources(Me.Panel12, "Panel12")
        Me.Panel12.Name = "Panel12"
        '
        'txtDMCustomSyncUpdateFrequency
        '
        resources.ApplyResources(Me.txtDMCustomSyncUpdateFrequency, "txtDMCustomSyncUpdateFrequency")
        Me.txtDMCustomSyncUpdateFrequency.ContextMenuStrip = Me.cmCustomSync
        Me.txtDMCustomSyncUpdateFrequency.Name = "txtDMCustomSyncUpdateFrequency"
        Me.txtDMCustomSyncUpdateFrequency.ReadOnly = True
        '
        'cmCustomSync
        '
        Me.cmCustomSync.ImageScalingSize = New System.Drawing.Size(48, 48)
        Me.cmCustomSync.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EditCustomSyncToolStripMenuItem})
        Me.cmCustomSync.Name = "cmCustomSync"
        resources.ApplyResources(Me.cmCustomSync, "cmCustomSync")
        '
        'EditCustomSyncToolStripMenuItem
        '
        Me.EditCustomSyncToolStripMenuItem.Name = "EditCustomSyncToolStripMenuItem"
        resources.ApplyResources(Me.EditCustomSyncToolStripMenuItem, "EditCustomSyncToolStripMenuItem")
        '
        'lblCustomSyncUpdate
        '
        resources.ApplyResources(Me.lblCustomSyncUpdate, "lblCustomSyncUpdate")
        Me.lblCustomSyncUpdate.ContextMenuStrip = Me.cmCustomSync
        Me.lblCustomSyncUpdate.Name = "lblCustomSyncUpdate"
        '
        'lblDownloadActivityUpdate
        '
        resources.ApplyResources(Me.lblDownloadActivityUpdate, "lblDownloadActivityUpdate")
        Me.lblDownloadActivityUpdate.Name = "lblDownloadActivityUpdate"
        '
        'btnSendXPressEntryActivitiesNow
        '
        resources.ApplyResources(Me.btnSendXPressEntryActivitiesNow, "btnSendXPressEntryActivitiesNow")
        Me.btnSendXPressEntryActivitiesNow.Name = "btnSendXPressEntryActivitiesNow"
        Me.ToolTip1.SetToolTip(Me.btnSendXPressEntryActivitiesNow, resources.GetString("btnSendXPressEntryActivitiesNow.ToolTip"))
        Me.btnSendXPressEntryActivitiesNow.UseVisualStyleBackColor = False
        '
        'lblOccupancySyncUpdate
        '
        resources.ApplyResources(Me.lblOccupancySyncUpdate, "lblOccupancySyncUpdate")
        Me.lblOccupancySyncUpdate.Name = "lblOccupancySyncUpdate"
        '
        'btnFullSyncNow
        '
        resources.ApplyResources(Me.btnFullSyncNow, "btnFullSyncNow")
        Me.btnFullSyncNow.Name = "btnFullSyncNow"
        Me.ToolTip1.SetToolTip(Me.btnFullSyncNow, resources.GetString("btnFullSyncNow.ToolTip"))
        Me.btnFullSyncNow.UseVisualStyleBackColor = False
        '
        'btnOccupancySyncNow
        '
        resources.ApplyResources(Me.btnOccupancySyncNow, "btnOccupancySyncNow")
        Me.btnOccupancySyncNow.Name = "btnOccupancySyncNow"
        Me.ToolTip1.SetToolTip(Me.btnOccupancySyncNow, resources.GetString("btnOccupancySyncNow.ToolTip"))
        Me.btnOccupancySyncNow.UseVisualStyleBackColor = False
        '
        'btnPartialSyncNow
        '
        resources.ApplyResources(Me.btnPartialSyncNow, "btnPartialSyncNow")
        Me.btnPartialSyncNow.Name = "btnPartialSyncNow"
        Me.ToolTip1.SetToolTip(Me.btnPartialSyncNow, resources.GetString("btnPartialSyncNow.ToolTip"))
        Me.btnPartialSyncNow.UseVisualStyleBackColor = False
        '
        'btnClearOccupancyUpdateFrequency
        '
        resources.ApplyResources(Me.btnClearOccupancyUpdateFrequency, "btnClearOccupancyUpdateFrequency")
        Me.btnClearOccupancyUpdateFrequency.Name = "btnClearOccupancyUpdateFrequency"
        Me.btnClearOccupancyUpdateFrequency.UseVisualStyleBackColor = False
        '
        'btnActivitySyncNow
        '
        resources.ApplyResources(Me.btnActivitySyncNow, "btnActivitySyncNow")
        Me.btnActivitySyncNow.Name = "btnActivitySyncNow"
        Me.ToolTip1.SetToolTip(Me.btnActivitySyncNow, resources.GetString("btnActivitySyncNow.ToolTip"))
        Me.btnActivitySyncNow.UseVisualStyleBackColor = False
        '
        'btnClearPartialSyncUpdateFrequency
        '
        resources.ApplyResources(Me.btnClearPartialSyncUpdateFrequency, "btnClearPartialSyncUpdateFrequency")
        Me.btnClearPartialSyncUpdateFrequency.Name = "btnClearPartialSyncUpdateFrequency"
        Me.btnClearPartialSyncUpdateFrequency.UseVisualStyleBackColor = False
        '
        'btnSetOccupancyUpdateFrequency
        '
        resources.ApplyResources(Me.btnSetOccupancyUpdateFrequency, "btnSetOccupancyUpdateFrequency")
        Me.btnSetOccupancyUpdateFrequency.Name = "btnSetOccupancyUpdateFrequency"
        Me.btnSetOccupancyUpdateFrequency.UseVisualStyleBackColor = False
        '
        'btnClearFullSyncUpdateFrequency
        '
        resources.ApplyResources(Me.btnClearFullSyncUpdateFrequency, "btnClearFullSyncUpdateFrequency")
        Me.btnClearFullSyncUpdateFrequency.Name = "btnClearFullSyncUpdateFrequency"
        Me.btnClearFullSyncUpdateFrequency.UseVisualStyleBackColor = False
        '
        'lblPartialSyncUpdate
        '
        resources.ApplyResources(Me.lblPartialSyncUpdate, "lblPartialSyncUpdate")
        Me.lblPartialSyncUpdate.Name = "lblPartialSyncUpdate"
        '
        'lblFullSyncUpdate
        '
        resources.ApplyResources(Me.lblFullSyncUpdate, "lblFullSyncUpdate")
        Me.lblFullSyncUpdate.Name = "lblFullSyncUpdate"
        '
        'btnSetPartialSyncUpdateFrequency
        '
        resources.ApplyResources(Me.btnSetPartialSyncUpdateFrequency, "btnSetPartialSyncUpdateFrequency")
        Me.btnSetPartialSyncUpdateFrequency.Name = "btnSetPartialSyncUpdateFrequency"
        Me.btnSetPartialSyncUpdateFrequency.UseVisualStyleBackColor = False
        '
        'btnClearActivityUpdateFrequency
        '
        resources.ApplyResources(Me.btnClearActivityUpdateFrequency, "btnClearActivityUpdateFrequency")
        Me.btnClearActivityUpdateFrequency.Name = "btnClearActivityUpdateFrequency"
        Me.btnClearActivityUpdateFrequency.UseVisualStyleBackColor = False
        '
        'btnSetFullSyncUpdateFrequency
        '
        resources.ApplyResources(Me.btnSetFullSyncUpdateFrequency, "btnSetFullSyncUpdateFrequency")
        Me.btnSetFullSyncUpdateFrequency.Name = "btnSetFullSyncUpdateFrequency"
        Me.btnSetFullSyncUpdateFrequency.UseVisualStyleBackColor = False
        '
        'btnSetActivityUpdateFrequency
        '
        resources.ApplyResources(Me.btnSetActivityUpdateFrequency, "btnSetActivityUpdateFrequency")
        Me.btnSetActivityUpdateFrequency.Name = "btnSetActivityUpdateFrequency"
        Me.btnSetActivityUpdateFrequency.UseVisualStyleBackColor = False
        '
        'btnCustomSyncNow
        '
        Me.btnCustomSyncNow.ContextMenuStrip = Me.cmCustomSync
        resources.ApplyResources(Me.btnCustomSyncNow, "btnCustomSyncNow")
        Me.btnCustomSyncNow.Name = "btnCustomSyncNow"
        Me.ToolTip1.SetToolTip(Me.btnCustomSyncNow, resources.GetString("btnCustomSyncNow.ToolTip"))
        Me.btnCustomSyncNow.UseVisualStyleBackColor = False
        '
        'btnClearCustomSyncUpdateFrequency
        '
        Me.btnClearCustomSyncUpdateFrequency.ContextMenuStrip = Me.cmCustomSync
        resources.ApplyResources(Me.btnClearCustomSyncUpdateFrequency, "btnClearCustomSyncUpdateFrequency")
        Me.btnClearCustomSyncUpdateFrequency.Name = "btnClearCustomSyncUpdateFrequency"
        Me.btnClearCustomSyncUpdateFrequency.UseVisualStyleBackColor = False
        '
        'btnSetCustomSyncUpdateFrequency
        '
        Me.btnSetCustomSyncUpdateFrequency.ContextMenuStrip = Me.cmCustomSync
        resources.ApplyResources(Me.btnSetCustomSyncUpdateFrequency, "btnSetCustomSyncUpdateFrequency")
        Me.btnSetCustomSyncUpdateFrequency.Name = "btnSetCustomSyncUpdateFrequency"
        Me.btnSetCustomSyncUpdateFrequency.UseVisualStyleBackColor = False
        '
        'Panel15
        '
        Me.Panel15.Controls.Add(Me.txtDMOccupancyUpdateFrequency)
        resources.ApplyResources(Me.Panel15, "Panel15")
        Me.Panel15.Name = "Panel15"
        '
        'txtDMOccupancyUpdateFrequency
        '
        resources.ApplyResources(Me.txtDMOccupancyUpdateFrequency, "txtDMOccupancyUpdateFrequency")
        Me.txtDMOccupancyUpdateFrequency.Name = "txtDMOccupancyUpdateFrequency"
        Me.txtDMOccupancyUpdateFrequency.ReadOnly = True
        '
        'Panel16
        '
        Me.Panel16.Controls.Add(Me.txtDMActivityUpdateFrequency)
        resources.ApplyResources(Me.Panel16, "Panel16")
        Me.Panel16.Name = "Panel16"
        '
        'txtDMActivityUpdateFrequency
        '
        resources.ApplyResources(Me.txtDMActivityUpdateFrequency, "txtDMActivityUpdateFrequency")
        Me.txtDMActivityUpdateFrequency.Name = "txtDMActivityUpdateFrequency"
        Me.txtDMActivityUpdateFrequency.ReadOnly = True
        '
        'chkNoSynchronousSyncs
        '
        resources.ApplyResources(Me.chkNoSynchronousSyncs, "chkNoSynchronousSyncs")
        Me.chkNoSynchronousSyncs.Name = "chkNoSynchronousSyncs"
        Me.chkNoSynchronousSyncs.UseVisualStyleBackColor = True
        '
        'Panel8
        '
        Me.Panel8.Controls.Add(Me.Label2)
        Me.Panel8.Controls.Add(Me.cboDefaultUserProfile)
        resources.ApplyResources(Me.Panel8, "Panel8")
        Me.Panel8.Name = "Panel8"
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'cboDefaultUserProfile
        '
        Me.cboDefaultUserProfile.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cboDefaultUserProfile, "cboDefaultUserProfile")
        Me.cboDefaultUserProfile.FormattingEnabled = True
        Me.cboDefaultUserProfile.Name = "cboDefaultUserProfile"
        '
        'chkSyncDMActivities
        '
        resources.ApplyResources(Me.chkSyncDMActivities, "chkSyncDMActivities")
        Me.chkSyncDMActivities.Name = "chkSyncDMActivities"
        Me.chkSyncDMActivities.UseVisualStyleBackColor = True
        '
        'chkEnableMessageQueue
        '
        resources.ApplyResources(Me.chkEnableMessageQueue, "chkEnableMessageQueue")
        Me.chkEnableMessageQueue.Name = "chkEnableMessageQueue"
        Me.chkEnableMessageQueue.UseVisualStyleBackColor = True
        '
        'chkPullDataManagerOccupancy
        '
        resources.ApplyResources(Me.chkPullDataManagerOccupancy, "chkPullDataManagerOccupancy")
        Me.chkPullDataManagerOccupancy.Name = "chkPullDataManagerOccupancy"
        Me.chkPullDataManagerOccupancy.UseVisualStyleBackColor = True
        '
        'chkSyncXPEActivities
        '
        resources.ApplyResources(Me.chkSyncXPEActivities, "chkSyncXPEActivities")
        Me.chkSyncXPEActivities.Name = "chkSyncXPEActivities"
        Me.chkSyncXPEActivities.UseVisualStyleBackColor = True
        '
        'chkDataManagerWatchTables
        '
        resources.ApplyResources(Me.chkDataManagerWatchTables, "chkDataManagerWatchTables")
        Me.chkDataManagerWatchTables.Name = "chkDataManagerWatchTables"
        Me.chkDataManagerWatchTables.UseVisualStyleBackColor = True
        '
        'pnlDMPrefix
        '
        Me.pnlDMPrefix.Controls.Add(Me.lblDMPrefix)
        Me.pnlDMPrefix.Controls.Add(Me.txtDMPrefix)
        resources.ApplyResources(Me.pnlDMPrefix, "pnlDMPrefix")
        Me.pnlDMPrefix.Name = "pnlDMPrefix"
        '
        'lblDMPrefix
        '
        resources.ApplyResources(Me.lblDMPrefix, "lblDMPrefix")
        Me.lblDMPrefix.Name = "lblDMPrefix"
        '
        'txtDMPrefix
        '
        resources.ApplyResources(Me.txtDMPrefix, "txtDMPrefix")
        Me.txtDMPrefix.Name = "txtDMPrefix"
        '
        'pnlSoftwareRetry
        '
        Me.pnlSoftwareRetry.Controls.Add(Me.Label4)
        Me.pnlSoftwareRetry.Controls.Add(Me.nudSoftwareRetryCount)
        resources.ApplyResources(Me.pnlSoftwareRetry, "pnlSoftwareRetry")
        Me.pnlSoftwareRetry.Name = "pnlSoftwareRetry"
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'nudSoftwareRetryCount
        '
        resources.ApplyResources(Me.nudSoftwareRetryCount, "nudSoftwareRetryCount")
        Me.nudSoftwareRetryCount.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudSoftwareRetryCount.Name = "nudSoftwareRetryCount"
        '
        'pnlSoftwareEventLimit
        '
        Me.pnlSoftwareEventLimit.Controls.Add(Me.Label5)
        Me.pnlSoftwareEventLimit.Controls.Add(Me.nudMSMQLoopLimit)
        resources.ApplyResources(Me.pnlSoftwareEventLimit, "pnlSoftwareEventLimit")
        Me.pnlSoftwareEventLimit.Name = "pnlSoftwareEventLimit"
        '
        'Label5
        '
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.Name = "Label5"
        '
        'nudMSMQLoopLimit
        '
        resources.ApplyResources(Me.nudMSMQLoopLimit, "nudMSMQLoopLimit")
        Me.nudMSMQLoopLimit.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.nudMSMQLoopLimit.Name = "nudMSMQLoopLimit"
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.lblDataManagerType)
        Me.Panel2.Controls.Add(Me.btnSetupDatamanager)
        Me.Panel2.Controls.Add(Me.chkEnableDataManager)
        resources.ApplyResources(Me.Panel2, "Panel2")
        Me.Panel2.Name = "Panel2"
        '
        'lblDataManagerType
        '
        resources.ApplyResources(Me.lblDataManagerType, "lblDataManagerType")
        Me.lblDataManagerType.Name = "lblDataManagerType"
        '
        'btnSetupDatamanager
        '
        resources.ApplyResources(Me.btnSetupDatamanager, "btnSetupDatamanager")
        Me.btnSetupDatamanager.Name = "btnSetupDatamanager"
        Me.btnSetupDatamanager.UseVisualStyleBackColor = False
        '
        'chkEnableDataManager
        '
        resources.ApplyResources(Me.chkEnableDataManager, "chkEnableDataManager")
        Me.chkEnableDataManager.Name = "chkEnableDataManager"
        Me.chkEnableDataManager.UseVisualStyleBackColor = True
        '
        'txtDataManagerLiveLog
        '
        resources.ApplyResources(Me.txtDataManagerLiveLog, "txtDataManagerLiveLog")
        Me.txtDataManagerLiveLog.Name = "txtDataManagerLiveLog"
        '
        'Panel6
        '
        Me.Panel6.Controls.Add(Me.Panel3)
        Me.Panel6.Controls.Add(Me.Panel4)
        resources.ApplyResources(Me.Panel6, "Panel6")
        Me.Panel6.Name = "Panel6"
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.Label59)
        Me.Panel3.Controls.Add(Me.btnPauseLog)
        resources.ApplyResources(Me.Panel3, "Panel3")
        Me.Panel3.Name = "Panel3"
        '
        'Label59
        '
        resources.ApplyResources(Me.Label59, "Label59")
        Me.Label59.Name = "Label59"
        '
        'btnPauseLog
        '
        resources.ApplyResources(Me.btnPauseLog, "btnPauseLog")
        Me.btnPauseLog.Name = "btnPauseLog"
        Me.btnPauseLog.UseVisualStyleBackColor = True
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.btnBrowse)
        Me.Panel4.Controls.Add(Me.txtTraceFileName)
        Me.Panel4.Controls.Add(Me.Label6)
        resources.ApplyResources(Me.Panel4, "Panel4")
        Me.Panel4.Name = "Panel4"
        '
        'btnBrowse
        '
        resources.ApplyResources(Me.btnBrowse, "btnBrowse")
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'txtTraceFileName
        '
        resources.ApplyResources(Me.txtTraceFileName, "txtTraceFileName")
        Me.txtTraceFileName.Name = "txtTraceFileName"
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.Name = "Label6"
        '
        'Panel7
        '
        Me.Panel7.Controls.Add(Me.btnClearExternalBadgeActivity)
        Me.Panel7.Controls.Add(Me.btnClearExternalData)
        resources.ApplyResources(Me.Panel7, "Panel7")
        Me.Panel7.Name = "Panel7"
        '
        'btnClearExternalBadgeActivity
        '
        resources.ApplyResources(Me.btnClearExternalBadgeActivity, "btnClearExternalBadgeActivity")
        Me.btnClearExternalBadgeActivity.Name = "btnClearExternalBadgeActivity"
        Me.btnClearExternalBadgeActivity.UseVisualStyleBackColor = False
        '
        'btnClearExternalData
        '
        resources.ApplyResources(Me.btnClearExternalData, "btnClearExternalData")
        Me.btnClearExternalData.Name = "btnClearExternalData"
        Me.btnClearExternalData.UseVisualStyleBackColor = False
        '
        'tmrShowDataManagerEvents
        '
        Me.tmrShowDataManagerEvents.Enabled = True
        Me.tmrShowDataManagerEvents.Interval = 200
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.tabFrequency)
        Me.TabControl1.Controls.Add(Me.tabSyncOptions)
        resources.ApplyResources(Me.TabControl1, "TabControl1")
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        '
        'tabFrequency
        '
        resources.ApplyResources(Me.tabFrequency, "tabFrequency")
        Me.tabFrequency.Controls.Add(Me.tableLayoutPanelSyncs)
        Me.tabFrequency.Name = "tabFrequency"
        Me.tabFrequency.UseVisualStyleBackColor = True
        '
        'tabSyncOptions
        '
        resources.ApplyResources(Me.tabSyncOptions, "tabSyncOptions")
        Me.tabSyncOptions.Controls.Add(Me.flpSyncOptions)
        Me.tabSyncOptions.Controls.Add(Me.Panel7)
        Me.tabSyncOptions.Name = "tabSyncOptions"
        Me.tabSyncOptions.UseVisualStyleBackColor = True
        '
        'flpSyncOptions
        '
        resources.ApplyResources(Me.flpSyncOptions, "flpSyncOptions")
        Me.flpSyncOptions.Controls.Add(Me.chkPullDataManagerOccupancy)
        Me.flpSyncOptions.Controls.Add(Me.Panel11)
        Me.flpSyncOptions.Controls.Add(Me.chkSyncDMActivities)
        Me.flpSyncOptions.Controls.Add(Me.chkSyncXPEActivities)
        Me.flpSyncOptions.Controls.Add(Me.chkSendLiveActivities)
        Me.flpSyncOptions.Controls.Add(Me.Panel1)
        Me.flpSyncOptions.Controls.Add(Me.chkDataManagerWatchTables)
        Me.flpSyncOptions.Controls.Add(Me.chkEnableMessageQueue)
        Me.flpSyncOptions.Controls.Add(Me.Panel10)
        Me.flpSyncOptions.Controls.Add(Me.pnlSoftwareEventLimit)
        Me.flpSyncOptions.Controls.Add(Me.pnlSoftwareRetry)
        Me.flpSyncOptions.Controls.Add(Me.Panel8)
        Me.flpSyncOptions.Controls.Add(Me.Panel9)
        Me.flpSyncOptions.Controls.Add(Me.pnlSendingRecords)
        Me.flpSyncOptions.Controls.Add(Me.Panel17)
        Me.flpSyncOptions.Controls.Add(Me.pnlDMPrefix)
        Me.flpSyncOptions.Name = "flpSyncOptions"
        '
        'Panel11
        '
        Me.Panel11.Controls.Add(Me.Label15)
        Me.Panel11.Controls.Add(Me.cboDefaultOutsideArea)
        resources.ApplyResources(Me.Panel11, "Panel11")
        Me.Panel11.Name = "Panel11"
        '
        'Label15
        '
        resources.ApplyResources(Me.Label15, "Label15")
        Me.Label15.Name = "Label15"
        '
        'cboDefaultOutsideArea
        '
        Me.cboDefaultOutsideArea.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cboDefaultOutsideArea, "cboDefaultOutsideArea")
        Me.cboDefaultOutsideArea.FormattingEnabled = True
        Me.cboDefaultOutsideArea.Name = "cboDefaultOutsideArea"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.nudRetrySendActivitiesCount)
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Name = "Panel1"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'nudRetrySendActivitiesCount
        '
        resources.ApplyResources(Me.nudRetrySendActivitiesCount, "nudRetrySendActivitiesCount")
        Me.nudRetrySendActivitiesCount.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.nudRetrySendActivitiesCount.Name = "nudRetrySendActivitiesCount"
        Me.nudRetrySendActivitiesCount.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'Panel10
        '
        Me.Panel10.Controls.Add(Me.txtMessageQueueName)
        Me.Panel10.Controls.Add(Me.Label8)
        resources.ApplyResources(Me.Panel10, "Panel10")
        Me.Panel10.Name = "Panel10"
        '
        'txtMessageQueueName
        '
        resources.ApplyResources(Me.txtMessageQueueName, "txtMessageQueueName")
        Me.txtMessageQueueName.Name = "txtMessageQueueName"
        '
        'Label8
        '
        resources.ApplyResources(Me.Label8, "Label8")
        Me.Label8.Name = "Label8"
        '
        'Panel9
        '
        Me.Panel9.Controls.Add(Me.lblMusterScannedUsers)
        Me.Panel9.Controls.Add(Me.cboMusterScannedUsers)
        resources.ApplyResources(Me.Panel9, "Panel9")
        Me.Panel9.Name = "Panel9"
        '
        'lblMusterScannedUsers
        '
        resources.ApplyResources(Me.lblMusterScannedUsers, "lblMusterScannedUsers")
        Me.lblMusterScannedUsers.Name = "lblMusterScannedUsers"
        '
        'cboMusterScannedUsers
        '
        Me.cboMusterScannedUsers.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cboMusterScannedUsers, "cboMusterScannedUsers")
        Me.cboMusterScannedUsers.FormattingEnabled = True
        Me.cboMusterScannedUsers.Name = "cboMusterScannedUsers"
        '
        'pnlSendingRecords
        '
        Me.pnlSendingRecords.Controls.Add(Me.chkSendVisitorsOnly)
        Me.pnlSendingRecords.Controls.Add(Me.chkSendXPERecords)
        resources.ApplyResources(Me.pnlSendingRecords, "pnlSendingRecords")
        Me.pnlSendingRecords.Name = "pnlSendingRecords"
        '
        'chkSendVisitorsOnly
        '
        resources.ApplyResources(Me.chkSendVisitorsOnly, "chkSendVisitorsOnly")
        Me.chkSendVisitorsOnly.Name = "chkSendVisitorsOnly"
        Me.chkSendVisitorsOnly.UseVisualStyleBackColor = True
        '
        'chkSendXPERecords
        '
        resources.ApplyResources(Me.chkSendXPERecords, "chkSendXPERecords")
        Me.chkSendXPERecords.Name = "chkSendXPERecords"
        Me.chkSendXPERecords.UseVisualStyleBackColor = True
        '
        'Panel17
        '
        Me.Panel17.Controls.Add(Me.chkEnableDeleteDMActivities)
        Me.Panel17.Controls.Add(Me.Label7)
        Me.Panel17.Controls.Add(Me.cboDeleteExternalActivityTimeFrame)
        resources.ApplyResources(Me.Panel17, "Panel17")
        Me.Panel17.Name = "Panel17"
        '
        'chkEnableDeleteDMActivities
        '
        resources.ApplyResources(Me.chkEnableDeleteDMActivities, "chkEnableDeleteDMActivities")
        Me.chkEnableDeleteDMActivities.Name = "chkEnableDeleteDMActivities"
        Me.chkEnableDeleteDMActivities.UseVisualStyleBackColor = True
        '
        'Label7
        '
        resources.ApplyResources(Me.Label7, "Label7")
        Me.Label7.Name = "Label7"
        '
        'cboDeleteExternalActivityTimeFrame
        '
        Me.cboDeleteExternalActivityTimeFrame.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cboDeleteExternalActivityTimeFrame, "cboDeleteExternalActivityTimeFrame")
        Me.cboDeleteExternalActivityTimeFrame.FormattingEnabled = True
        Me.cboDeleteExternalActivityTimeFrame.Name = "cboDeleteExternalActivityTimeFrame"
        '
        'SplitContainer1
        '
        resources.ApplyResources(Me.SplitContainer1, "SplitContainer1")
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.TabControl1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.txtDataManagerLiveLog)
        Me.SplitContainer1.Panel2.Controls.Add(Me.Panel6)
        '
        'chkSendLiveActivities
        '
        resources.ApplyResources(Me.chkSendLiveActivities, "chkSendLiveActivities")
        Me.chkSendLiveActivities.Name = "chkSendLiveActivities"
        Me.chkSendLiveActivities.UseVisualStyleBackColor = True
        '
        'frmSingleDataMgr
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.Panel2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmSingleDataMgr"
        Me.tableLayoutPanelSyncs.ResumeLayout(False)
        Me.tableLayoutPanelSyncs.PerformLayout()
        Me.Panel14.ResumeLayout(False)
        Me.Panel14.PerformLayout()
        Me.Panel13.ResumeLayout(False)
        Me.Panel13.PerformLayout()
        Me.Panel12.ResumeLayout(False)
        Me.Panel12.PerformLayout()
        Me.cmCustomSync.ResumeLayout(False)
        Me.Panel15.ResumeLayout(False)
        Me.Panel15.PerformLayout()
        Me.Panel16.ResumeLayout(False)
        Me.Panel16.PerformLayout()
        Me.Panel8.ResumeLayout(False)
        Me.Panel8.PerformLayout()
        Me.pnlDMPrefix.ResumeLayout(False)
        Me.pnlDMPrefix.PerformLayout()
        Me.pnlSoftwareRetry.ResumeLayout(False)
        Me.pnlSoftwareRetry.PerformLayout()
        CType(Me.nudSoftwareRetryCount, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlSoftwareEventLimit.ResumeLayout(False)
        Me.pnlSoftwareEventLimit.PerformLayout()
        CType(Me.nudMSMQLoopLimit, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.Panel6.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        Me.Panel7.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.tabFrequency.ResumeLayout(False)
        Me.tabSyncOptions.ResumeLayout(False)
        Me.flpSyncOptions.ResumeLayout(False)
        Me.Panel11.ResumeLayout(False)
        Me.Panel11.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.nudRetrySendActivitiesCount, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel10.ResumeLayout(False)
        Me.Panel10.PerformLayout()
        Me.Panel9.ResumeLayout(False)
        Me.Panel9.PerformLayout()
        Me.pnlSendingRecords.ResumeLayout(False)
        Me.Panel17.ResumeLayout(False)
        Me.Panel17.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents chkEnableDataManager As System.Windows.Forms.CheckBox
    Friend WithEvents btnClearPartialSyncUpdateFrequency As System.Windows.Forms.Button
    Friend WithEvents btnSetPartialSyncUpdateFrequency As System.Windows.Forms.Button
    Friend WithEvents btnPartialSyncNow As Button
    Friend WithEvents txtDMPartialSyncUpdateFrequency As TextBox
    Friend WithEvents lblPartialSyncUpdate As Label
    Friend WithEvents btnClearFullSyncUpdateFrequency As Button
    Friend WithEvents btnClearActivityUpdateFrequency As Button
    Friend WithEvents btnSetFullSyncUpdateFrequency As Button
    Friend WithEvents btnSetActivityUpdateFrequency As Button
    Friend WithEvents btnActivitySyncNow As Button
    Friend WithEvents btnFullSyncNow As Button
    Friend WithEvents txtDMFullSyncUpdateFrequency As TextBox
    Friend WithEvents lblFullSyncUpdate As Label
    Friend WithEvents txtDMActivityUpdateFrequency As TextBox
    Friend WithEvents lblDownloadActivityUpdate As Label
    Friend WithEvents chkSyncDMActivities As CheckBox
    Friend WithEvents chkSyncXPEActivities As CheckBox
    Friend WithEvents btnClearExternalData As Button
    Public WithEvents btnSetupDatamanager As Button
    Friend WithEvents Panel3 As Panel
    Friend WithEvents Label59 As Label
    Friend WithEvents btnPauseLog As Button
    Friend WithEvents Panel4 As Panel
    Friend WithEvents btnBrowse As Button
    Friend WithEvents txtTraceFileName As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents txtDataManagerLiveLog As RichTextBox
    Friend WithEvents Panel6 As Panel
    Friend WithEvents Panel7 As Panel
    Friend WithEvents tmrShowDataManagerEvents As Timer
    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents chkDataManagerWatchTables As CheckBox
    Friend WithEvents lblOccupancySyncUpdate As Label
    Friend WithEvents txtDMOccupancyUpdateFrequency As TextBox
    Friend WithEvents btnOccupancySyncNow As Button
    Friend WithEvents btnSetOccupancyUpdateFrequency As Button
    Friend WithEvents btnClearOccupancyUpdateFrequency As Button
    Friend WithEvents chkPullDataManagerOccupancy As CheckBox
    Friend WithEvents btnSendXPressEntryActivitiesNow As Button
    Public WithEvents chkNoSynchronousSyncs As CheckBox
    Friend WithEvents Panel2 As Panel
    Friend WithEvents cboDefaultUserProfile As ComboBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txtDMPrefix As TextBox
    Friend WithEvents chkEnableMessageQueue As CheckBox
    Friend WithEvents tableLayoutPanelSyncs As TableLayoutPanel
    Friend WithEvents Panel8 As Panel
    Friend WithEvents pnlSoftwareRetry As Panel
    Friend WithEvents Label4 As Label
    Friend WithEvents nudSoftwareRetryCount As NumericUpDown
    Friend WithEvents pnlSoftwareEventLimit As Panel
    Friend WithEvents Label5 As Label
    Friend WithEvents nudMSMQLoopLimit As NumericUpDown
    Friend WithEvents lblCustomSyncUpdate As Label
    Friend WithEvents txtDMCustomSyncUpdateFrequency As TextBox
    Friend WithEvents btnClearCustomSyncUpdateFrequency As Button
    Friend WithEvents btnSetCustomSyncUpdateFrequency As Button
    Friend WithEvents btnCustomSyncNow As Button
    Friend WithEvents cmCustomSync As ContextMenuStrip
    Friend WithEvents EditCustomSyncToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents tabFrequency As TabPage
    Friend WithEvents tabSyncOptions As TabPage
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents flpSyncOptions As FlowLayoutPanel
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Label1 As Label
    Friend WithEvents nudRetrySendActivitiesCount As NumericUpDown
    Friend WithEvents pnlDMPrefix As Panel
    Friend WithEvents lblDMPrefix As Label
    Friend WithEvents Panel10 As Panel
    Friend WithEvents txtMessageQueueName As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents Panel14 As Panel
    Friend WithEvents Panel13 As Panel
    Friend WithEvents Panel12 As Panel
    Friend WithEvents Panel15 As Panel
    Friend WithEvents Panel16 As Panel
    Friend WithEvents Panel11 As Panel
    Private WithEvents Label15 As Label
    Friend WithEvents cboDefaultOutsideArea As ComboBox
    Friend WithEvents lblDataManagerType As Label
    Friend WithEvents Panel9 As Panel
    Friend WithEvents lblMusterScannedUsers As Label
    Friend WithEvents cboMusterScannedUsers As ComboBox
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents chkSendXPERecords As CheckBox
    Friend WithEvents pnlSendingRecords As Panel
    Friend WithEvents chkSendVisitorsOnly As CheckBox
    Friend WithEvents Panel17 As Panel
    Friend WithEvents Label7 As Label
    Friend WithEvents btnClearExternalBadgeActivity As Button
    Friend WithEvents chkEnableDeleteDMActivities As CheckBox
    Friend WithEvents cboDeleteExternalActivityTimeFrame As ComboBox
    Friend WithEvents chkSendLiveActivities As CheckBox
End Class
