Partial Class frmOnGuardDataSetup
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.tcOnGuard = New System.Windows.Forms.TabControl()
        Me.tabBasic = New System.Windows.Forms.TabPage()
        Me.groupOASubscription = New System.Windows.Forms.GroupBox()
        Me.btnCheckSubscriptions = New System.Windows.Forms.Button()
        Me.lblSubName = New System.Windows.Forms.Label()
        Me.txtSubName = New System.Windows.Forms.TextBox()
        Me.btnDeleteSubscription = New System.Windows.Forms.Button()
        Me.chkCardholdersWithBadges = New System.Windows.Forms.CheckBox()
        Me.grpboxSoftwareEvents = New System.Windows.Forms.GroupBox()
        Me.chkDeleteSoftwareEventsUponProcessing = New System.Windows.Forms.CheckBox()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.nudDaysBeforeSoftwareEventRemoval = New System.Windows.Forms.NumericUpDown()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.nudRetryCount = New System.Windows.Forms.NumericUpDown()
        Me.chkAsyncEventHandling = New System.Windows.Forms.CheckBox()
        Me.chkBadgeAndPersonSoftwareEvents = New System.Windows.Forms.CheckBox()
        Me.chkActivitySoftwareEvents = New System.Windows.Forms.CheckBox()
        Me.chkSoftwareEvents = New System.Windows.Forms.CheckBox()
        Me.grpboxOccupancy = New System.Windows.Forms.GroupBox()
        Me.chkAccessDeniedEvents = New System.Windows.Forms.CheckBox()
        Me.chkSoftAPBEvents = New System.Windows.Forms.CheckBox()
        Me.chkDontSendAccessGrantOrDeny = New System.Windows.Forms.CheckBox()
        Me.chkIgnoreEmptyArea = New System.Windows.Forms.CheckBox()
        Me.nudLastNumHours = New System.Windows.Forms.NumericUpDown()
        Me.chkIgnoreLastDMSyncHours = New System.Windows.Forms.CheckBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.chkOccupancy = New System.Windows.Forms.CheckBox()
        Me.chkUseOnGuardHazardSafeAreas = New System.Windows.Forms.CheckBox()
        Me.chkActivities = New System.Windows.Forms.CheckBox()
        Me.grpboxUsers = New System.Windows.Forms.GroupBox()
        Me.chkApplyFilterVisitors = New System.Windows.Forms.CheckBox()
        Me.chkSyncEmployeeID = New System.Windows.Forms.CheckBox()
        Me.lblExpiredDate = New System.Windows.Forms.Label()
        Me.nudFilterExpiredDateDays = New System.Windows.Forms.NumericUpDown()
        Me.chkFilterActiveBadge = New System.Windows.Forms.CheckBox()
        Me.chkFilterExpiredBadges = New System.Windows.Forms.CheckBox()
        Me.chkCardholdersOnlyNoVisitors = New System.Windows.Forms.CheckBox()
        Me.chkSyncPhoneNo = New System.Windows.Forms.CheckBox()
        Me.chkSyncEmail = New System.Windows.Forms.CheckBox()
        Me.chkNewPicturesFunction = New System.Windows.Forms.CheckBox()
        Me.chkBadgeDeactivation = New System.Windows.Forms.CheckBox()
        Me.grpboxDataConduit = New System.Windows.Forms.GroupBox()
        Me.txtLargeDataFailureCount = New System.Windows.Forms.TextBox()
        Me.txtLargeDataStepSize = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.chkUseUserInfo = New System.Windows.Forms.CheckBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.lblFullNamespace = New System.Windows.Forms.Label()
        Me.chkLargeUserSet = New System.Windows.Forms.CheckBox()
        Me.txtNamespace = New System.Windows.Forms.TextBox()
        Me.grpboxOpenAccess = New System.Windows.Forms.GroupBox()
        Me.nudTimeout = New System.Windows.Forms.NumericUpDown()
        Me.lblTimeout = New System.Windows.Forms.Label()
        Me.chkLegacy = New System.Windows.Forms.CheckBox()
        Me.chkTraceSoftwareEvents = New System.Windows.Forms.CheckBox()
        Me.nudOpenAccessPort = New System.Windows.Forms.NumericUpDown()
        Me.lblOpenAccessPort = New System.Windows.Forms.Label()
        Me.chkCheckHeartbeat = New System.Windows.Forms.CheckBox()
        Me.nudPictureQuerySize = New System.Windows.Forms.NumericUpDown()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.nudPageSize = New System.Windows.Forms.NumericUpDown()
        Me.nudThreadCount = New System.Windows.Forms.NumericUpDown()
        Me.lblPageSize = New System.Windows.Forms.Label()
        Me.lblNumThreads = New System.Windows.Forms.Label()
        Me.cmbDirectory = New System.Windows.Forms.ComboBox()
        Me.LblDirectory = New System.Windows.Forms.Label()
        Me.grpboxSyncType = New System.Windows.Forms.GroupBox()
        Me.chkDataProtect = New System.Windows.Forms.CheckBox()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtRemoteName = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.radioBtnDataConduit = New System.Windows.Forms.RadioButton()
        Me.radioBtnOpenAccess = New System.Windows.Forms.RadioButton()
        Me.chkInMemoryTempTables = New System.Windows.Forms.CheckBox()
        Me.grbMappings = New System.Windows.Forms.GroupBox()
        Me.btnRefreshMappings = New System.Windows.Forms.Button()
        Me.cboDestinationFields = New System.Windows.Forms.ComboBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.cboSourceFields = New System.Windows.Forms.ComboBox()
        Me.lsvFieldMappingsCardHolder = New System.Windows.Forms.ListView()
        Me.chSource = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chDestination = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.tabAdvanced = New System.Windows.Forms.TabPage()
        Me.grpCustomAccessLevelAssignments = New System.Windows.Forms.GroupBox()
        Me.chkCustomAccessLevelAssignmentsForSRS = New System.Windows.Forms.CheckBox()
        Me.chkEnableUserGenderSync = New System.Windows.Forms.CheckBox()
        Me.cboUserGenderFields = New System.Windows.Forms.GroupBox()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.txtUserGenderFieldMale = New System.Windows.Forms.TextBox()
        Me.txtUserGenderFieldFemale = New System.Windows.Forms.TextBox()
        Me.txtUserGenderField = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.chkEnableVehiclesFromBadgeTypes = New System.Windows.Forms.CheckBox()
        Me.grbVehicles = New System.Windows.Forms.GroupBox()
        Me.txtVehicleCompanyName = New System.Windows.Forms.TextBox()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.txtVehicleType = New System.Windows.Forms.TextBox()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.txtVehicleID = New System.Windows.Forms.TextBox()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.txtVehicleLicPlate = New System.Windows.Forms.TextBox()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.clbVehicleBadgeTypes = New System.Windows.Forms.CheckedListBox()
        Me.chkDeleteRecords = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnAlarmCreateLogicalSourceAndDevice = New System.Windows.Forms.Button()
        Me.txtAlarmLogicalDeviceReaderPrefix = New System.Windows.Forms.TextBox()
        Me.txtAlarmLogicalSourceName = New System.Windows.Forms.TextBox()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.grpboxWatchList = New System.Windows.Forms.GroupBox()
        Me.txtWatchList = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtWatchListTable = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.grpBadgeType = New System.Windows.Forms.GroupBox()
        Me.chkExcludeSelectedBadges = New System.Windows.Forms.CheckBox()
        Me.clbBadgeTypes = New System.Windows.Forms.CheckedListBox()
        Me.chkOccupancyDebug = New System.Windows.Forms.CheckBox()
        Me.grpboxCompanies = New System.Windows.Forms.GroupBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtCustomList = New System.Windows.Forms.TextBox()
        Me.txtCustomReference = New System.Windows.Forms.TextBox()
        Me.grpboxFingerprint = New System.Windows.Forms.GroupBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.txtFingerprintTypeIDs = New System.Windows.Forms.TextBox()
        Me.chkSyncFingerprintsFromOnGuard = New System.Windows.Forms.CheckBox()
        Me.grpboxLoginActivity = New System.Windows.Forms.GroupBox()
        Me.txtDataconduITDoorPrefix = New System.Windows.Forms.TextBox()
        Me.txtDataconduITSourceName = New System.Windows.Forms.TextBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.chkSendLoginActivities = New System.Windows.Forms.CheckBox()
        Me.grpboxVisitors = New System.Windows.Forms.GroupBox()
        Me.txtVisitorCompanyField = New System.Windows.Forms.TextBox()
        Me.txtVisitorIDField = New System.Windows.Forms.TextBox()
        Me.txtVisitHostID = New System.Windows.Forms.TextBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.chkSendVisitors = New System.Windows.Forms.CheckBox()
        Me.chkUploadAttachments = New System.Windows.Forms.CheckBox()
        Me.grpboxSegments = New System.Windows.Forms.GroupBox()
        Me.chkSegmentAccessLevel = New System.Windows.Forms.CheckBox()
        Me.chkSegmentReader = New System.Windows.Forms.CheckBox()
        Me.chkVisitorSegment = New System.Windows.Forms.CheckBox()
        Me.chkCardholderSegment = New System.Windows.Forms.CheckBox()
        Me.btnUpdateSegmentList = New System.Windows.Forms.Button()
        Me.clbSelectedSegments = New System.Windows.Forms.CheckedListBox()
        Me.tabCustomFields = New System.Windows.Forms.TabPage()
        Me.ctlCustomFields = New OnGuardDataManagerPlugin.ctlOnguardCustomFields()
        Me.tabBadgeCustomFIelds = New System.Windows.Forms.TabPage()
        Me.ctlOnguardCustomBadgeFields = New OnGuardDataManagerPlugin.ctlOnguardCustomFields()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnTestConnect = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnDefaults = New System.Windows.Forms.Button()
        Me.ttPageSize = New System.Windows.Forms.ToolTip(Me.components)
        Me.Label32 = New System.Windows.Forms.Label()
        Me.txtBadgeInvalidOverride = New System.Windows.Forms.TextBox()
        Me.tcOnGuard.SuspendLayout()
        Me.tabBasic.SuspendLayout()
        Me.groupOASubscription.SuspendLayout()
        Me.grpboxSoftwareEvents.SuspendLayout()
        CType(Me.nudDaysBeforeSoftwareEventRemoval, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudRetryCount, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpboxOccupancy.SuspendLayout()
        CType(Me.nudLastNumHours, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpboxUsers.SuspendLayout()
        CType(Me.nudFilterExpiredDateDays, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpboxDataConduit.SuspendLayout()
        Me.grpboxOpenAccess.SuspendLayout()
        CType(Me.nudTimeout, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudOpenAccessPort, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudPictureQuerySize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudPageSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudThreadCount, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpboxSyncType.SuspendLayout()
        Me.grbMappings.SuspendLayout()
        Me.tabAdvanced.SuspendLayout()
        Me.grpCustomAccessLevelAssignments.SuspendLayout()
        Me.cboUserGenderFields.SuspendLayout()
        Me.grbVehicles.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.grpboxWatchList.SuspendLayout()
        Me.grpBadgeType.SuspendLayout()
        Me.grpboxCompanies.SuspendLayout()
        Me.grpboxFingerprint.SuspendLayout()
        Me.grpboxLoginActivity.SuspendLayout()
        Me.grpboxVisitors.SuspendLayout()
        Me.grpboxSegments.SuspendLayout()
        Me.tabCustomFields.SuspendLayout()
        Me.tabBadgeCustomFIelds.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        'lblStatus
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Location = New System.Drawing.Point(0, 52)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(578, 47)
        Me.lblStatus.TabIndex = 44
        Me.lblStatus.Text = "Status"
        'tcOnGuard
        Me.tcOnGuard.Controls.Add(Me.tabBasic)
        Me.tcOnGuard.Controls.Add(Me.tabAdvanced)
        Me.tcOnGuard.Controls.Add(Me.tabCustomFields)
        Me.tcOnGuard.Controls.Add(Me.tabBadgeCustomFIelds)
        Me.tcOnGuard.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tcOnGuard.Location = New System.Drawing.Point(0, 0)
        Me.tcOnGuard.Name = "tcOnGuard"
        Me.tcOnGuard.SelectedIndex = 0
        Me.tcOnGuard.Size = New System.Drawing.Size(578, 738)
        Me.tcOnGuard.TabIndex = 46
        'tabBasic
        Me.tabBasic.AutoScroll = True
        Me.tabBasic.Controls.Add(Me.groupOASubscription)
        Me.tabBasic.Controls.Add(Me.chkCardholdersWithBadges)
        Me.tabBasic.Controls.Add(Me.grpboxSoftwareEvents)
        Me.tabBasic.Controls.Add(Me.grpboxOccupancy)
        Me.tabBasic.Controls.Add(Me.grpboxUsers)
        Me.tabBasic.Controls.Add(Me.grpboxDataConduit)
        Me.tabBasic.Controls.Add(Me.grpboxOpenAccess)
        Me.tabBasic.Controls.Add(Me.grpboxSyncType)
        Me.tabBasic.Controls.Add(Me.chkInMemoryTempTables)
        Me.tabBasic.Controls.Add(Me.grbMappings)
        Me.tabBasic.Location = New System.Drawing.Point(4, 22)
        Me.tabBasic.Name = "tabBasic"
        Me.tabBasic.Padding = New System.Windows.Forms.Padding(3)
        Me.tabBasic.Size = New System.Drawing.Size(570, 712)
        Me.tabBasic.TabIndex = 0
        Me.tabBasic.Text = "Basic"
        Me.tabBasic.UseVisualStyleBackColor = True
        'groupOASubscription
        Me.groupOASubscription.Controls.Add(Me.btnCheckSubscriptions)
        Me.groupOASubscription.Controls.Add(Me.lblSubName)
        Me.groupOASubscription.Controls.Add(Me.txtSubName)
        Me.groupOASubscription.Controls.Add(Me.btnDeleteSubscription)
        Me.groupOASubscription.Location = New System.Drawing.Point(6, 564)
        Me.groupOASubscription.Name = "groupOASubscription"
        Me.groupOASubscription.Size = New System.Drawing.Size(282, 125)
        Me.groupOASubscription.TabIndex = 155
        Me.groupOASubscription.TabStop = False
        Me.groupOASubscription.Text = "Open Access Subscription"
        'btnCheckSubscriptions
        Me.btnCheckSubscriptions.Location = New System.Drawing.Point(6, 62)
        Me.btnCheckSubscriptions.Name = "btnCheckSubscriptions"
        Me.btnCheckSubscriptions.Size = New System.Drawing.Size(131, 43)
        Me.btnCheckSubscriptions.TabIndex = 3
        Me.btnCheckSubscriptions.Text = "Check XPressEntry Subscriptions"
        Me.btnCheckSubscriptions.UseVisualStyleBackColor = True
        'lblSubName
        Me.lblSubName.AutoSize = True
        Me.lblSubName.Location = New System.Drawing.Point(8, 20)
        Me.lblSubName.Name = "lblSubName"
        Me.lblSubName.Size = New System.Drawing.Size(158, 13)
        Me.lblSubName.TabIndex = 2
        Me.lblSubName.Text = "Default Subscription Description"
        'txtSubName
        Me.txtSubName.Location = New System.Drawing.Point(10, 36)
        Me.txtSubName.Name = "txtSubName"
        Me.txtSubName.Size = New System.Drawing.Size(260, 20)
        Me.txtSubName.TabIndex = 1
        Me.txtSubName.Text = "XPressEntry Watcher"
        'btnDeleteSubscription
        Me.btnDeleteSubscription.Location = New System.Drawing.Point(140, 62)
        Me.btnDeleteSubscription.Name = "btnDeleteSubscription"
        Me.btnDeleteSubscription.Size = New System.Drawing.Size(130, 43)
        Me.btnDeleteSubscription.TabIndex = 0
        Me.btnDeleteSubscription.Text = "Delete Current Subscription"
        Me.btnDeleteSubscription.UseVisualStyleBackColor = True
        'chkCardholdersWithBadges
        Me.chkCardholdersWithBadges.AutoSize = True
        Me.chkCardholdersWithBadges.Location = New System.Drawing.Point(593, 480)
        Me.chkCardholdersWithBadges.Name = "chkCardholdersWithBadges"
        Me.chkCardholdersWithBadges.Size = New System.Drawing.Size(167, 17)
        Me.chkCardholdersWithBadges.TabIndex = 144
        Me.chkCardholdersWithBadges.Text = "Only Cardholders with Badges"
        Me.chkCardholdersWithBadges.UseVisualStyleBackColor = True
        Me.chkCardholdersWithBadges.Visible = False
        'grpboxSoftwareEvents
        Me.grpboxSoftwareEvents.Controls.Add(Me.chkDeleteSoftwareEventsUponProcessing)
        Me.grpboxSoftwareEvents.Controls.Add(Me.Label22)
        Me.grpboxSoftwareEvents.Controls.Add(Me.nudDaysBeforeSoftwareEventRemoval)
        Me.grpboxSoftwareEvents.Controls.Add(Me.Label21)
        Me.grpboxSoftwareEvents.Controls.Add(Me.nudRetryCount)
        Me.grpboxSoftwareEvents.Controls.Add(Me.chkAsyncEventHandling)
        Me.grpboxSoftwareEvents.Controls.Add(Me.chkBadgeAndPersonSoftwareEvents)
        Me.grpboxSoftwareEvents.Controls.Add(Me.chkActivitySoftwareEvents)
        Me.grpboxSoftwareEvents.Controls.Add(Me.chkSoftwareEvents)
        Me.grpboxSoftwareEvents.Location = New System.Drawing.Point(303, 500)
        Me.grpboxSoftwareEvents.Name = "grpboxSoftwareEvents"
        Me.grpboxSoftwareEvents.Size = New System.Drawing.Size(256, 189)
        Me.grpboxSoftwareEvents.TabIndex = 139
        Me.grpboxSoftwareEvents.TabStop = False
        Me.grpboxSoftwareEvents.Text = "Software Events"
        'chkDeleteSoftwareEventsUponProcessing
        Me.chkDeleteSoftwareEventsUponProcessing.AutoSize = True
        Me.chkDeleteSoftwareEventsUponProcessing.Checked = True
        Me.chkDeleteSoftwareEventsUponProcessing.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDeleteSoftwareEventsUponProcessing.Location = New System.Drawing.Point(9, 95)
        Me.chkDeleteSoftwareEventsUponProcessing.Name = "chkDeleteSoftwareEventsUponProcessing"
        Me.chkDeleteSoftwareEventsUponProcessing.Size = New System.Drawing.Size(222, 17)
        Me.chkDeleteSoftwareEventsUponProcessing.TabIndex = 144
        Me.chkDeleteSoftwareEventsUponProcessing.Text = "Delete Software Events Upon Processing"
        Me.chkDeleteSoftwareEventsUponProcessing.UseVisualStyleBackColor = True
        'Label22
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(3, 148)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(186, 13)
        Me.Label22.TabIndex = 143
        Me.Label22.Text = "Days Before Software Event Removal"
        'nudDaysBeforeSoftwareEventRemoval
        Me.nudDaysBeforeSoftwareEventRemoval.Enabled = False
        Me.nudDaysBeforeSoftwareEventRemoval.Location = New System.Drawing.Point(189, 146)
        Me.nudDaysBeforeSoftwareEventRemoval.Maximum = New Decimal(New Integer() {365, 0, 0, 0})
        Me.nudDaysBeforeSoftwareEventRemoval.Name = "nudDaysBeforeSoftwareEventRemoval"
        Me.nudDaysBeforeSoftwareEventRemoval.Size = New System.Drawing.Size(61, 20)
        Me.nudDaysBeforeSoftwareEventRemoval.TabIndex = 142
        Me.nudDaysBeforeSoftwareEventRemoval.Value = New Decimal(New Integer() {1, 0, 0, 0})
        'Label21
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(3, 171)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(63, 13)
        Me.Label21.TabIndex = 141
        Me.Label21.Text = "Retry Count"
        'nudRetryCount
        Me.nudRetryCount.Location = New System.Drawing.Point(189, 169)
        Me.nudRetryCount.Name = "nudRetryCount"
        Me.nudRetryCount.Size = New System.Drawing.Size(61, 20)
        Me.nudRetryCount.TabIndex = 140
        Me.nudRetryCount.Value = New Decimal(New Integer() {3, 0, 0, 0})
        'chkAsyncEventHandling
        Me.chkAsyncEventHandling.AutoSize = True
        Me.chkAsyncEventHandling.Location = New System.Drawing.Point(9, 118)
        Me.chkAsyncEventHandling.Name = "chkAsyncEventHandling"
        Me.chkAsyncEventHandling.Size = New System.Drawing.Size(169, 17)
        Me.chkAsyncEventHandling.TabIndex = 139
        Me.chkAsyncEventHandling.Text = "Asynchronous Event Handling"
        Me.chkAsyncEventHandling.UseVisualStyleBackColor = True
        'chkBadgeAndPersonSoftwareEvents
        Me.chkBadgeAndPersonSoftwareEvents.AutoSize = True
        Me.chkBadgeAndPersonSoftwareEvents.Location = New System.Drawing.Point(9, 72)
        Me.chkBadgeAndPersonSoftwareEvents.Name = "chkBadgeAndPersonSoftwareEvents"
        Me.chkBadgeAndPersonSoftwareEvents.Size = New System.Drawing.Size(231, 17)
        Me.chkBadgeAndPersonSoftwareEvents.TabIndex = 138
        Me.chkBadgeAndPersonSoftwareEvents.Text = "Enable Badge and Person Software Events"
        Me.chkBadgeAndPersonSoftwareEvents.UseVisualStyleBackColor = True
        'chkActivitySoftwareEvents
        Me.chkActivitySoftwareEvents.AutoSize = True
        Me.chkActivitySoftwareEvents.Location = New System.Drawing.Point(9, 49)
        Me.chkActivitySoftwareEvents.Name = "chkActivitySoftwareEvents"
        Me.chkActivitySoftwareEvents.Size = New System.Drawing.Size(177, 17)
        Me.chkActivitySoftwareEvents.TabIndex = 137
        Me.chkActivitySoftwareEvents.Text = "Enable Activity Software Events"
        Me.chkActivitySoftwareEvents.UseVisualStyleBackColor = True
        'chkSoftwareEvents
        Me.chkSoftwareEvents.AutoSize = True
        Me.chkSoftwareEvents.Location = New System.Drawing.Point(9, 26)
        Me.chkSoftwareEvents.Name = "chkSoftwareEvents"
        Me.chkSoftwareEvents.Size = New System.Drawing.Size(166, 17)
        Me.chkSoftwareEvents.TabIndex = 136
        Me.chkSoftwareEvents.Text = "Subscribe to Software Events"
        Me.chkSoftwareEvents.UseVisualStyleBackColor = True
        'grpboxOccupancy
        Me.grpboxOccupancy.Controls.Add(Me.chkAccessDeniedEvents)
        Me.grpboxOccupancy.Controls.Add(Me.chkSoftAPBEvents)
        Me.grpboxOccupancy.Controls.Add(Me.chkDontSendAccessGrantOrDeny)
        Me.grpboxOccupancy.Controls.Add(Me.chkIgnoreEmptyArea)
        Me.grpboxOccupancy.Controls.Add(Me.nudLastNumHours)
        Me.grpboxOccupancy.Controls.Add(Me.chkIgnoreLastDMSyncHours)
        Me.grpboxOccupancy.Controls.Add(Me.Label17)
        Me.grpboxOccupancy.Controls.Add(Me.chkOccupancy)
        Me.grpboxOccupancy.Controls.Add(Me.chkUseOnGuardHazardSafeAreas)
        Me.grpboxOccupancy.Controls.Add(Me.chkActivities)
        Me.grpboxOccupancy.Location = New System.Drawing.Point(303, 6)
        Me.grpboxOccupancy.Name = "grpboxOccupancy"
        Me.grpboxOccupancy.Size = New System.Drawing.Size(256, 229)
        Me.grpboxOccupancy.TabIndex = 132
        Me.grpboxOccupancy.TabStop = False
        Me.grpboxOccupancy.Text = "Occupancy"
        'chkAccessDeniedEvents
        Me.chkAccessDeniedEvents.AutoSize = True
        Me.chkAccessDeniedEvents.Location = New System.Drawing.Point(9, 205)
        Me.chkAccessDeniedEvents.Name = "chkAccessDeniedEvents"
        Me.chkAccessDeniedEvents.Size = New System.Drawing.Size(196, 17)
        Me.chkAccessDeniedEvents.TabIndex = 147
        Me.chkAccessDeniedEvents.Text = "Subscribe to Access Denied Events"
        Me.chkAccessDeniedEvents.UseVisualStyleBackColor = True
        'chkSoftAPBEvents
        Me.chkSoftAPBEvents.AutoSize = True
        Me.chkSoftAPBEvents.Location = New System.Drawing.Point(9, 183)
        Me.chkSoftAPBEvents.Name = "chkSoftAPBEvents"
        Me.chkSoftAPBEvents.Size = New System.Drawing.Size(167, 17)
        Me.chkSoftAPBEvents.TabIndex = 146
        Me.chkSoftAPBEvents.Text = "Subscribe to Soft APB Events"
        Me.chkSoftAPBEvents.UseVisualStyleBackColor = True
        'chkDontSendAccessGrantOrDeny
        Me.chkDontSendAccessGrantOrDeny.AutoSize = True
        Me.chkDontSendAccessGrantOrDeny.Location = New System.Drawing.Point(9, 160)
        Me.chkDontSendAccessGrantOrDeny.Name = "chkDontSendAccessGrantOrDeny"
        Me.chkDontSendAccessGrantOrDeny.Size = New System.Drawing.Size(188, 17)
        Me.chkDontSendAccessGrantOrDeny.TabIndex = 145
        Me.chkDontSendAccessGrantOrDeny.Text = "Don't Send Access Grant Or Deny"
        Me.chkDontSendAccessGrantOrDeny.UseVisualStyleBackColor = True
        'chkIgnoreEmptyArea
        Me.chkIgnoreEmptyArea.AutoSize = True
        Me.chkIgnoreEmptyArea.Location = New System.Drawing.Point(9, 114)
        Me.chkIgnoreEmptyArea.Name = "chkIgnoreEmptyArea"
        Me.chkIgnoreEmptyArea.Size = New System.Drawing.Size(151, 17)
        Me.chkIgnoreEmptyArea.TabIndex = 95
        Me.chkIgnoreEmptyArea.Text = "Ignore Empty Reader Area"
        Me.chkIgnoreEmptyArea.UseVisualStyleBackColor = True
        'nudLastNumHours
        Me.nudLastNumHours.Location = New System.Drawing.Point(147, 65)
        Me.nudLastNumHours.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.nudLastNumHours.Name = "nudLastNumHours"
        Me.nudLastNumHours.Size = New System.Drawing.Size(64, 20)
        Me.nudLastNumHours.TabIndex = 94
        'chkIgnoreLastDMSyncHours
        Me.chkIgnoreLastDMSyncHours.AutoSize = True
        Me.chkIgnoreLastDMSyncHours.Location = New System.Drawing.Point(9, 43)
        Me.chkIgnoreLastDMSyncHours.Name = "chkIgnoreLastDMSyncHours"
        Me.chkIgnoreLastDMSyncHours.Size = New System.Drawing.Size(157, 17)
        Me.chkIgnoreLastDMSyncHours.TabIndex = 93
        Me.chkIgnoreLastDMSyncHours.Text = "Ignore Last DM Sync Hours"
        Me.chkIgnoreLastDMSyncHours.UseVisualStyleBackColor = True
        'Label17
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(8, 67)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(133, 13)
        Me.Label17.TabIndex = 92
        Me.Label17.Text = "Download Activity # Hours"
        'chkOccupancy
        Me.chkOccupancy.AutoSize = True
        Me.chkOccupancy.Location = New System.Drawing.Point(9, 91)
        Me.chkOccupancy.Name = "chkOccupancy"
        Me.chkOccupancy.Size = New System.Drawing.Size(178, 17)
        Me.chkOccupancy.TabIndex = 90
        Me.chkOccupancy.Text = "Download OnGuard Occupancy"
        Me.chkOccupancy.UseVisualStyleBackColor = True
        'chkUseOnGuardHazardSafeAreas
        Me.chkUseOnGuardHazardSafeAreas.AutoSize = True
        Me.chkUseOnGuardHazardSafeAreas.Location = New System.Drawing.Point(9, 137)
        Me.chkUseOnGuardHazardSafeAreas.Name = "chkUseOnGuardHazardSafeAreas"
        Me.chkUseOnGuardHazardSafeAreas.Size = New System.Drawing.Size(185, 17)
        Me.chkUseOnGuardHazardSafeAreas.TabIndex = 131
        Me.chkUseOnGuardHazardSafeAreas.Text = "Use OnGuard Hazard/Safe Areas"
        Me.chkUseOnGuardHazardSafeAreas.UseVisualStyleBackColor = True
        'chkActivities
        Me.chkActivities.AutoSize = True
        Me.chkActivities.Location = New System.Drawing.Point(9, 20)
        Me.chkActivities.Name = "chkActivities"
        Me.chkActivities.Size = New System.Drawing.Size(165, 17)
        Me.chkActivities.TabIndex = 91
        Me.chkActivities.Text = "Download OnGuard Activities"
        Me.chkActivities.UseVisualStyleBackColor = True
        'grpboxUsers
        Me.grpboxUsers.Controls.Add(Me.chkApplyFilterVisitors)
        Me.grpboxUsers.Controls.Add(Me.chkSyncEmployeeID)
        Me.grpboxUsers.Controls.Add(Me.lblExpiredDate)
        Me.grpboxUsers.Controls.Add(Me.nudFilterExpiredDateDays)
        Me.grpboxUsers.Controls.Add(Me.chkFilterActiveBadge)
        Me.grpboxUsers.Controls.Add(Me.chkFilterExpiredBadges)
        Me.grpboxUsers.Controls.Add(Me.chkCardholdersOnlyNoVisitors)
        Me.grpboxUsers.Controls.Add(Me.chkSyncPhoneNo)
        Me.grpboxUsers.Controls.Add(Me.chkSyncEmail)
        Me.grpboxUsers.Controls.Add(Me.chkNewPicturesFunction)
        Me.grpboxUsers.Controls.Add(Me.chkBadgeDeactivation)
        Me.grpboxUsers.Location = New System.Drawing.Point(303, 241)
        Me.grpboxUsers.Name = "grpboxUsers"
        Me.grpboxUsers.Size = New System.Drawing.Size(256, 251)
        Me.grpboxUsers.TabIndex = 131
        Me.grpboxUsers.TabStop = False
        Me.grpboxUsers.Text = "Cardholders/Visitors"
        'chkApplyFilterVisitors
        Me.chkApplyFilterVisitors.AutoSize = True
        Me.chkApplyFilterVisitors.Enabled = False
        Me.chkApplyFilterVisitors.Location = New System.Drawing.Point(9, 222)
        Me.chkApplyFilterVisitors.Name = "chkApplyFilterVisitors"
        Me.chkApplyFilterVisitors.Size = New System.Drawing.Size(125, 17)
        Me.chkApplyFilterVisitors.TabIndex = 150
        Me.chkApplyFilterVisitors.Text = "Apply Filter to Visitors"
        Me.chkApplyFilterVisitors.UseVisualStyleBackColor = True
        'chkSyncEmployeeID
        Me.chkSyncEmployeeID.AutoSize = True
        Me.chkSyncEmployeeID.Checked = True
        Me.chkSyncEmployeeID.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSyncEmployeeID.Location = New System.Drawing.Point(9, 88)
        Me.chkSyncEmployeeID.Name = "chkSyncEmployeeID"
        Me.chkSyncEmployeeID.Size = New System.Drawing.Size(113, 17)
        Me.chkSyncEmployeeID.TabIndex = 149
        Me.chkSyncEmployeeID.Text = "Sync Employee ID"
        Me.chkSyncEmployeeID.UseVisualStyleBackColor = True
        'lblExpiredDate
        Me.lblExpiredDate.AutoSize = True
        Me.lblExpiredDate.Enabled = False
        Me.lblExpiredDate.Location = New System.Drawing.Point(8, 203)
        Me.lblExpiredDate.Name = "lblExpiredDate"
        Me.lblExpiredDate.Size = New System.Drawing.Size(171, 13)
        Me.lblExpiredDate.TabIndex = 148
        Me.lblExpiredDate.Text = "Pull users with Expired Date Within"
        'nudFilterExpiredDateDays
        Me.nudFilterExpiredDateDays.Enabled = False
        Me.nudFilterExpiredDateDays.Location = New System.Drawing.Point(189, 198)
        Me.nudFilterExpiredDateDays.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudFilterExpiredDateDays.Name = "nudFilterExpiredDateDays"
        Me.nudFilterExpiredDateDays.Size = New System.Drawing.Size(61, 20)
        Me.nudFilterExpiredDateDays.TabIndex = 147
        Me.nudFilterExpiredDateDays.Value = New Decimal(New Integer() {365, 0, 0, 0})
        'chkFilterActiveBadge
        Me.chkFilterActiveBadge.AutoSize = True
        Me.chkFilterActiveBadge.Location = New System.Drawing.Point(9, 157)
        Me.chkFilterActiveBadge.Name = "chkFilterActiveBadge"
        Me.chkFilterActiveBadge.Size = New System.Drawing.Size(201, 17)
        Me.chkFilterActiveBadge.TabIndex = 146
        Me.chkFilterActiveBadge.Text = "Filter Cardholders with Active Badges"
        Me.chkFilterActiveBadge.UseVisualStyleBackColor = True
        'chkFilterExpiredBadges
        Me.chkFilterExpiredBadges.AutoSize = True
        Me.chkFilterExpiredBadges.Location = New System.Drawing.Point(9, 180)
        Me.chkFilterExpiredBadges.Name = "chkFilterExpiredBadges"
        Me.chkFilterExpiredBadges.Size = New System.Drawing.Size(185, 17)
        Me.chkFilterExpiredBadges.TabIndex = 145
        Me.chkFilterExpiredBadges.Text = "Filter Cardholders by Expired Date"
        Me.chkFilterExpiredBadges.UseVisualStyleBackColor = True
        'chkCardholdersOnlyNoVisitors
        Me.chkCardholdersOnlyNoVisitors.AutoSize = True
        Me.chkCardholdersOnlyNoVisitors.Location = New System.Drawing.Point(9, 19)
        Me.chkCardholdersOnlyNoVisitors.Name = "chkCardholdersOnlyNoVisitors"
        Me.chkCardholdersOnlyNoVisitors.Size = New System.Drawing.Size(162, 17)
        Me.chkCardholdersOnlyNoVisitors.TabIndex = 144
        Me.chkCardholdersOnlyNoVisitors.Text = "Cardholders Only. No Visitors"
        Me.chkCardholdersOnlyNoVisitors.UseVisualStyleBackColor = True
        'chkSyncPhoneNo
        Me.chkSyncPhoneNo.AutoSize = True
        Me.chkSyncPhoneNo.Location = New System.Drawing.Point(9, 42)
        Me.chkSyncPhoneNo.Name = "chkSyncPhoneNo"
        Me.chkSyncPhoneNo.Size = New System.Drawing.Size(149, 17)
        Me.chkSyncPhoneNo.TabIndex = 135
        Me.chkSyncPhoneNo.Text = "Sync User Phone Number"
        Me.chkSyncPhoneNo.UseVisualStyleBackColor = True
        'chkSyncEmail
        Me.chkSyncEmail.AutoSize = True
        Me.chkSyncEmail.Location = New System.Drawing.Point(9, 65)
        Me.chkSyncEmail.Name = "chkSyncEmail"
        Me.chkSyncEmail.Size = New System.Drawing.Size(103, 17)
        Me.chkSyncEmail.TabIndex = 134
        Me.chkSyncEmail.Text = "Sync User Email"
        Me.chkSyncEmail.UseVisualStyleBackColor = True
        'chkNewPicturesFunction
        Me.chkNewPicturesFunction.AutoSize = True
        Me.chkNewPicturesFunction.Checked = True
        Me.chkNewPicturesFunction.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkNewPicturesFunction.Location = New System.Drawing.Point(9, 111)
        Me.chkNewPicturesFunction.Name = "chkNewPicturesFunction"
        Me.chkNewPicturesFunction.Size = New System.Drawing.Size(152, 17)
        Me.chkNewPicturesFunction.TabIndex = 132
        Me.chkNewPicturesFunction.Text = "Updated Pictures Function"
        Me.chkNewPicturesFunction.UseVisualStyleBackColor = True
        'chkBadgeDeactivation
        Me.chkBadgeDeactivation.AutoSize = True
        Me.chkBadgeDeactivation.Checked = True
        Me.chkBadgeDeactivation.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkBadgeDeactivation.Location = New System.Drawing.Point(9, 134)
        Me.chkBadgeDeactivation.Name = "chkBadgeDeactivation"
        Me.chkBadgeDeactivation.Size = New System.Drawing.Size(185, 17)
        Me.chkBadgeDeactivation.TabIndex = 133
        Me.chkBadgeDeactivation.Text = "Deactivate Badges by Date/Time"
        Me.chkBadgeDeactivation.UseVisualStyleBackColor = True
        'grpboxDataConduit
        Me.grpboxDataConduit.Controls.Add(Me.txtLargeDataFailureCount)
        Me.grpboxDataConduit.Controls.Add(Me.txtLargeDataStepSize)
        Me.grpboxDataConduit.Controls.Add(Me.Label2)
        Me.grpboxDataConduit.Controls.Add(Me.Label9)
        Me.grpboxDataConduit.Controls.Add(Me.chkUseUserInfo)
        Me.grpboxDataConduit.Controls.Add(Me.Label8)
        Me.grpboxDataConduit.Controls.Add(Me.lblFullNamespace)
        Me.grpboxDataConduit.Controls.Add(Me.chkLargeUserSet)
        Me.grpboxDataConduit.Controls.Add(Me.txtNamespace)
        Me.grpboxDataConduit.Location = New System.Drawing.Point(3, 179)
        Me.grpboxDataConduit.Name = "grpboxDataConduit"
        Me.grpboxDataConduit.Size = New System.Drawing.Size(285, 171)
        Me.grpboxDataConduit.TabIndex = 129
        Me.grpboxDataConduit.TabStop = False
        Me.grpboxDataConduit.Text = "DataConduIT"
        'txtLargeDataFailureCount
        Me.txtLargeDataFailureCount.Location = New System.Drawing.Point(143, 142)
        Me.txtLargeDataFailureCount.Name = "txtLargeDataFailureCount"
        Me.txtLargeDataFailureCount.Size = New System.Drawing.Size(130, 20)
        Me.txtLargeDataFailureCount.TabIndex = 139
        Me.txtLargeDataFailureCount.Text = "3"
        'txtLargeDataStepSize
        Me.txtLargeDataStepSize.Location = New System.Drawing.Point(143, 114)
        Me.txtLargeDataStepSize.Name = "txtLargeDataStepSize"
        Me.txtLargeDataStepSize.Size = New System.Drawing.Size(130, 20)
        Me.txtLargeDataStepSize.TabIndex = 137
        Me.txtLargeDataStepSize.Text = "20000"
        'Label2
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(14, 34)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(244, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Remote Computer Namespace (DataConduit Only)"
        'Label9
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(15, 146)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(125, 13)
        Me.Label9.TabIndex = 140
        Me.Label9.Text = "Large Data Failure Count"
        'chkUseUserInfo
        Me.chkUseUserInfo.AutoSize = True
        Me.chkUseUserInfo.Location = New System.Drawing.Point(16, 14)
        Me.chkUseUserInfo.Name = "chkUseUserInfo"
        Me.chkUseUserInfo.Size = New System.Drawing.Size(170, 17)
        Me.chkUseUserInfo.TabIndex = 1
        Me.chkUseUserInfo.Text = "Use DataConduit Explict Login"
        Me.chkUseUserInfo.UseVisualStyleBackColor = True
        'Label8
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(15, 117)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(108, 13)
        Me.Label8.TabIndex = 138
        Me.Label8.Text = "Large Data Step Size"
        'lblFullNamespace
        Me.lblFullNamespace.AutoSize = True
        Me.lblFullNamespace.Location = New System.Drawing.Point(14, 72)
        Me.lblFullNamespace.Name = "lblFullNamespace"
        Me.lblFullNamespace.Size = New System.Drawing.Size(83, 13)
        Me.lblFullNamespace.TabIndex = 11
        Me.lblFullNamespace.Text = "Full Namespace"
        'chkLargeUserSet
        Me.chkLargeUserSet.AutoSize = True
        Me.chkLargeUserSet.Location = New System.Drawing.Point(16, 92)
        Me.chkLargeUserSet.Name = "chkLargeUserSet"
        Me.chkLargeUserSet.Size = New System.Drawing.Size(123, 17)
        Me.chkLargeUserSet.TabIndex = 136
        Me.chkLargeUserSet.Text = "Large User Data Set"
        Me.chkLargeUserSet.UseVisualStyleBackColor = True
        'txtNamespace
        Me.txtNamespace.Location = New System.Drawing.Point(17, 49)
        Me.txtNamespace.Name = "txtNamespace"
        Me.txtNamespace.Size = New System.Drawing.Size(256, 20)
        Me.txtNamespace.TabIndex = 5
        'grpboxOpenAccess
        Me.grpboxOpenAccess.Controls.Add(Me.nudTimeout)
        Me.grpboxOpenAccess.Controls.Add(Me.lblTimeout)
        Me.grpboxOpenAccess.Controls.Add(Me.chkLegacy)
        Me.grpboxOpenAccess.Controls.Add(Me.chkTraceSoftwareEvents)
        Me.grpboxOpenAccess.Controls.Add(Me.nudOpenAccessPort)
        Me.grpboxOpenAccess.Controls.Add(Me.lblOpenAccessPort)
        Me.grpboxOpenAccess.Controls.Add(Me.chkCheckHeartbeat)
        Me.grpboxOpenAccess.Controls.Add(Me.nudPictureQuerySize)
        Me.grpboxOpenAccess.Controls.Add(Me.Label10)
        Me.grpboxOpenAccess.Controls.Add(Me.nudPageSize)
        Me.grpboxOpenAccess.Controls.Add(Me.nudThreadCount)
        Me.grpboxOpenAccess.Controls.Add(Me.lblPageSize)
        Me.grpboxOpenAccess.Controls.Add(Me.lblNumThreads)
        Me.grpboxOpenAccess.Controls.Add(Me.cmbDirectory)
        Me.grpboxOpenAccess.Controls.Add(Me.LblDirectory)
        Me.grpboxOpenAccess.Location = New System.Drawing.Point(3, 355)
        Me.grpboxOpenAccess.Name = "grpboxOpenAccess"
        Me.grpboxOpenAccess.Size = New System.Drawing.Size(285, 192)
        Me.grpboxOpenAccess.TabIndex = 128
        Me.grpboxOpenAccess.TabStop = False
        Me.grpboxOpenAccess.Text = "Open Access"
        'nudTimeout
        Me.nudTimeout.Location = New System.Drawing.Point(155, 143)
        Me.nudTimeout.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudTimeout.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudTimeout.Name = "nudTimeout"
        Me.nudTimeout.Size = New System.Drawing.Size(48, 20)
        Me.nudTimeout.TabIndex = 151
        Me.ttPageSize.SetToolTip(Me.nudTimeout, "Page Size sets the number of results returned on each query." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "100 = D" &
                "efault 100 = Max. If value is set > 100, value will be " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "set to 100.")
        Me.nudTimeout.Value = New Decimal(New Integer() {30, 0, 0, 0})
        'lblTimeout
        Me.lblTimeout.AutoSize = True
        Me.lblTimeout.Location = New System.Drawing.Point(14, 145)
        Me.lblTimeout.Name = "lblTimeout"
        Me.lblTimeout.Size = New System.Drawing.Size(136, 13)
        Me.lblTimeout.TabIndex = 150
        Me.lblTimeout.Text = "Request Timeout(Seconds)"
        'chkLegacy
        Me.chkLegacy.AutoSize = True
        Me.chkLegacy.Location = New System.Drawing.Point(17, 120)
        Me.chkLegacy.Name = "chkLegacy"
        Me.chkLegacy.Size = New System.Drawing.Size(81, 17)
        Me.chkLegacy.TabIndex = 149
        Me.chkLegacy.Text = "Legacy API"
        Me.chkLegacy.UseVisualStyleBackColor = True
        'chkTraceSoftwareEvents
        Me.chkTraceSoftwareEvents.AutoSize = True
        Me.chkTraceSoftwareEvents.Location = New System.Drawing.Point(143, 120)
        Me.chkTraceSoftwareEvents.Name = "chkTraceSoftwareEvents"
        Me.chkTraceSoftwareEvents.Size = New System.Drawing.Size(135, 17)
        Me.chkTraceSoftwareEvents.TabIndex = 148
        Me.chkTraceSoftwareEvents.Text = "Trace Software Events"
        Me.chkTraceSoftwareEvents.UseVisualStyleBackColor = True
        'nudOpenAccessPort
        Me.nudOpenAccessPort.Location = New System.Drawing.Point(75, 68)
        Me.nudOpenAccessPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.nudOpenAccessPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudOpenAccessPort.Name = "nudOpenAccessPort"
        Me.nudOpenAccessPort.Size = New System.Drawing.Size(198, 20)
        Me.nudOpenAccessPort.TabIndex = 147
        Me.ttPageSize.SetToolTip(Me.nudOpenAccessPort, "Page Size sets the number of results returned on each query." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "100 = D" &
                "efault 100 = Max. If value is set > 100, value will be " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "set to 100.")
        Me.nudOpenAccessPort.Value = New Decimal(New Integer() {8080, 0, 0, 0})
        'lblOpenAccessPort
        Me.lblOpenAccessPort.AutoSize = True
        Me.lblOpenAccessPort.Location = New System.Drawing.Point(15, 70)
        Me.lblOpenAccessPort.Name = "lblOpenAccessPort"
        Me.lblOpenAccessPort.Size = New System.Drawing.Size(26, 13)
        Me.lblOpenAccessPort.TabIndex = 146
        Me.lblOpenAccessPort.Text = "Port"
        'chkCheckHeartbeat
        Me.chkCheckHeartbeat.AutoSize = True
        Me.chkCheckHeartbeat.Checked = True
        Me.chkCheckHeartbeat.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCheckHeartbeat.Location = New System.Drawing.Point(16, 44)
        Me.chkCheckHeartbeat.Name = "chkCheckHeartbeat"
        Me.chkCheckHeartbeat.Size = New System.Drawing.Size(107, 17)
        Me.chkCheckHeartbeat.TabIndex = 145
        Me.chkCheckHeartbeat.Text = "Check Heartbeat"
        Me.chkCheckHeartbeat.UseVisualStyleBackColor = True
        'nudPictureQuerySize
        Me.nudPictureQuerySize.Location = New System.Drawing.Point(225, 43)
        Me.nudPictureQuerySize.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudPictureQuerySize.Name = "nudPictureQuerySize"
        Me.nudPictureQuerySize.Size = New System.Drawing.Size(48, 20)
        Me.nudPictureQuerySize.TabIndex = 128
        Me.ttPageSize.SetToolTip(Me.nudPictureQuerySize, "Page Size sets the number of results returned on each query." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "100 = D" &
                "efault 100 = Max. If value is set > 100, value will be " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "set to 100.")
        Me.nudPictureQuerySize.Value = New Decimal(New Integer() {1, 0, 0, 0})
        'Label10
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(125, 46)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(94, 13)
        Me.Label10.TabIndex = 127
        Me.Label10.Text = "Picture Query Size"
        'nudPageSize
        Me.nudPageSize.Location = New System.Drawing.Point(75, 19)
        Me.nudPageSize.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudPageSize.Name = "nudPageSize"
        Me.nudPageSize.Size = New System.Drawing.Size(48, 20)
        Me.nudPageSize.TabIndex = 124
        Me.ttPageSize.SetToolTip(Me.nudPageSize, "Page Size sets the number of results returned on each query." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "100 = D" &
                "efault 100 = Max. If value is set > 100, value will be " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "set to 100.")
        Me.nudPageSize.Value = New Decimal(New Integer() {1, 0, 0, 0})
        'nudThreadCount
        Me.nudThreadCount.Location = New System.Drawing.Point(225, 19)
        Me.nudThreadCount.Maximum = New Decimal(New Integer() {16, 0, 0, 0})
        Me.nudThreadCount.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudThreadCount.Name = "nudThreadCount"
        Me.nudThreadCount.Size = New System.Drawing.Size(48, 20)
        Me.nudThreadCount.TabIndex = 126
        Me.ttPageSize.SetToolTip(Me.nudThreadCount, "Thread Size sets the amount of concurrent threads when" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "syncing cardholder" &
                "s, badges, and accesslevels." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Default = 5 Max = 16")
        Me.nudThreadCount.Value = New Decimal(New Integer() {1, 0, 0, 0})
        'lblPageSize
        Me.lblPageSize.AutoSize = True
        Me.lblPageSize.Location = New System.Drawing.Point(14, 21)
        Me.lblPageSize.Name = "lblPageSize"
        Me.lblPageSize.Size = New System.Drawing.Size(55, 13)
        Me.lblPageSize.TabIndex = 123
        Me.lblPageSize.Text = "Page Size"
        'lblNumThreads
        Me.lblNumThreads.AutoSize = True
        Me.lblNumThreads.Location = New System.Drawing.Point(155, 21)
        Me.lblNumThreads.Name = "lblNumThreads"
        Me.lblNumThreads.Size = New System.Drawing.Size(64, 13)
        Me.lblNumThreads.TabIndex = 125
        Me.lblNumThreads.Text = "Thread Size"
        'cmbDirectory
        Me.cmbDirectory.DisplayMember = "Name"
        Me.cmbDirectory.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDirectory.FormattingEnabled = True
        Me.cmbDirectory.Location = New System.Drawing.Point(75, 93)
        Me.cmbDirectory.Name = "cmbDirectory"
        Me.cmbDirectory.Size = New System.Drawing.Size(198, 21)
        Me.cmbDirectory.TabIndex = 118
        Me.cmbDirectory.ValueMember = "Id"
        'LblDirectory
        Me.LblDirectory.AutoSize = True
        Me.LblDirectory.Location = New System.Drawing.Point(14, 96)
        Me.LblDirectory.Name = "LblDirectory"
        Me.LblDirectory.Size = New System.Drawing.Size(49, 13)
        Me.LblDirectory.TabIndex = 117
        Me.LblDirectory.Text = "Directory"
        'grpboxSyncType
        Me.grpboxSyncType.Controls.Add(Me.chkDataProtect)
        Me.grpboxSyncType.Controls.Add(Me.txtUsername)
        Me.grpboxSyncType.Controls.Add(Me.txtPassword)
        Me.grpboxSyncType.Controls.Add(Me.Label3)
        Me.grpboxSyncType.Controls.Add(Me.Label4)
        Me.grpboxSyncType.Controls.Add(Me.txtRemoteName)
        Me.grpboxSyncType.Controls.Add(Me.Label1)
        Me.grpboxSyncType.Controls.Add(Me.radioBtnDataConduit)
        Me.grpboxSyncType.Controls.Add(Me.radioBtnOpenAccess)
        Me.grpboxSyncType.Location = New System.Drawing.Point(3, 6)
        Me.grpboxSyncType.Name = "grpboxSyncType"
        Me.grpboxSyncType.Size = New System.Drawing.Size(285, 167)
        Me.grpboxSyncType.TabIndex = 125
        Me.grpboxSyncType.TabStop = False
        Me.grpboxSyncType.Text = "Sync Type"
        'chkDataProtect
        Me.chkDataProtect.AutoSize = True
        Me.chkDataProtect.Location = New System.Drawing.Point(16, 144)
        Me.chkDataProtect.Name = "chkDataProtect"
        Me.chkDataProtect.Size = New System.Drawing.Size(122, 17)
        Me.chkDataProtect.TabIndex = 141
        Me.chkDataProtect.Text = "Enable Data Protect"
        Me.chkDataProtect.UseVisualStyleBackColor = True
        'txtUsername
        Me.txtUsername.Location = New System.Drawing.Point(83, 92)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(190, 20)
        Me.txtUsername.TabIndex = 128
        'txtPassword
        Me.txtPassword.Location = New System.Drawing.Point(83, 118)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(190, 20)
        Me.txtPassword.TabIndex = 130
        'Label3
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(14, 95)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(55, 13)
        Me.Label3.TabIndex = 129
        Me.Label3.Text = "Username"
        'Label4
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(14, 121)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(53, 13)
        Me.Label4.TabIndex = 131
        Me.Label4.Text = "Password"
        'txtRemoteName
        Me.txtRemoteName.Location = New System.Drawing.Point(17, 66)
        Me.txtRemoteName.Name = "txtRemoteName"
        Me.txtRemoteName.Size = New System.Drawing.Size(256, 20)
        Me.txtRemoteName.TabIndex = 127
        'Label1
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 50)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(123, 13)
        Me.Label1.TabIndex = 126
        Me.Label1.Text = "Remote Computer Name"
        'radioBtnDataConduit
        Me.radioBtnDataConduit.AutoSize = True
        Me.radioBtnDataConduit.Location = New System.Drawing.Point(155, 19)
        Me.radioBtnDataConduit.Name = "radioBtnDataConduit"
        Me.radioBtnDataConduit.Size = New System.Drawing.Size(84, 17)
        Me.radioBtnDataConduit.TabIndex = 125
        Me.radioBtnDataConduit.TabStop = True
        Me.radioBtnDataConduit.Text = "DataConduit"
        Me.radioBtnDataConduit.UseVisualStyleBackColor = True
        'radioBtnOpenAccess
        Me.radioBtnOpenAccess.AutoSize = True
        Me.radioBtnOpenAccess.Location = New System.Drawing.Point(16, 19)
        Me.radioBtnOpenAccess.Name = "radioBtnOpenAccess"
        Me.radioBtnOpenAccess.Size = New System.Drawing.Size(86, 17)
        Me.radioBtnOpenAccess.TabIndex = 124
        Me.radioBtnOpenAccess.TabStop = True
        Me.radioBtnOpenAccess.Text = "OpenAccess"
        Me.radioBtnOpenAccess.UseVisualStyleBackColor = True
        'chkInMemoryTempTables
        Me.chkInMemoryTempTables.AutoSize = True
        Me.chkInMemoryTempTables.Location = New System.Drawing.Point(687, 12)
        Me.chkInMemoryTempTables.Name = "chkInMemoryTempTables"
        Me.chkInMemoryTempTables.Size = New System.Drawing.Size(140, 17)
        Me.chkInMemoryTempTables.TabIndex = 50
        Me.chkInMemoryTempTables.Text = "In Memory Temp Tables"
        Me.chkInMemoryTempTables.UseVisualStyleBackColor = True
        Me.chkInMemoryTempTables.Visible = False
        'grbMappings
        Me.grbMappings.Controls.Add(Me.btnRefreshMappings)
        Me.grbMappings.Controls.Add(Me.cboDestinationFields)
        Me.grbMappings.Controls.Add(Me.Label15)
        Me.grbMappings.Controls.Add(Me.btnAdd)
        Me.grbMappings.Controls.Add(Me.Label14)
        Me.grbMappings.Controls.Add(Me.cboSourceFields)
        Me.grbMappings.Controls.Add(Me.lsvFieldMappingsCardHolder)
        Me.grbMappings.Location = New System.Drawing.Point(674, 45)
        Me.grbMappings.Name = "grbMappings"
        Me.grbMappings.Size = New System.Drawing.Size(381, 405)
        Me.grbMappings.TabIndex = 35
        Me.grbMappings.TabStop = False
        Me.grbMappings.Text = "Cardholder Mappings"
        Me.grbMappings.Visible = False
        'btnRefreshMappings
        Me.btnRefreshMappings.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRefreshMappings.Location = New System.Drawing.Point(170, 372)
        Me.btnRefreshMappings.Margin = New System.Windows.Forms.Padding(2)
        Me.btnRefreshMappings.Name = "btnRefreshMappings"
        Me.btnRefreshMappings.Size = New System.Drawing.Size(97, 26)
        Me.btnRefreshMappings.TabIndex = 45
        Me.btnRefreshMappings.Text = "Refresh Source"
        Me.btnRefreshMappings.UseVisualStyleBackColor = True
        'cboDestinationFields
        Me.cboDestinationFields.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboDestinationFields.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDestinationFields.DropDownWidth = 150
        Me.cboDestinationFields.FormattingEnabled = True
        Me.cboDestinationFields.Location = New System.Drawing.Point(276, 377)
        Me.cboDestinationFields.Margin = New System.Windows.Forms.Padding(2)
        Me.cboDestinationFields.Name = "cboDestinationFields"
        Me.cboDestinationFields.Size = New System.Drawing.Size(91, 21)
        Me.cboDestinationFields.TabIndex = 35
        'Label15
        Me.Label15.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label15.AutoSize = True
        Me.Label15.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.Location = New System.Drawing.Point(272, 360)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(99, 15)
        Me.Label15.TabIndex = 38
        Me.Label15.Text = "Destination Field"
        'btnAdd
        Me.btnAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnAdd.Location = New System.Drawing.Point(121, 372)
        Me.btnAdd.Margin = New System.Windows.Forms.Padding(2)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(55, 26)
        Me.btnAdd.TabIndex = 36
        Me.btnAdd.Text = "Add"
        Me.btnAdd.UseVisualStyleBackColor = True
        'Label14
        Me.Label14.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label14.AutoSize = True
        Me.Label14.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.Location = New System.Drawing.Point(10, 360)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(76, 15)
        Me.Label14.TabIndex = 37
        Me.Label14.Text = "Source Field"
        'cboSourceFields
        Me.cboSourceFields.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cboSourceFields.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSourceFields.FormattingEnabled = True
        Me.cboSourceFields.Location = New System.Drawing.Point(13, 377)
        Me.cboSourceFields.Margin = New System.Windows.Forms.Padding(2)
        Me.cboSourceFields.Name = "cboSourceFields"
        Me.cboSourceFields.Size = New System.Drawing.Size(104, 21)
        Me.cboSourceFields.TabIndex = 39
        'lsvFieldMappingsCardHolder
        Me.lsvFieldMappingsCardHolder.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lsvFieldMappingsCardHolder.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chSource, Me.chDestination})
        Me.lsvFieldMappingsCardHolder.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lsvFieldMappingsCardHolder.FullRowSelect = True
        Me.lsvFieldMappingsCardHolder.HideSelection = False
        Me.lsvFieldMappingsCardHolder.Location = New System.Drawing.Point(6, 19)
        Me.lsvFieldMappingsCardHolder.MultiSelect = False
        Me.lsvFieldMappingsCardHolder.Name = "lsvFieldMappingsCardHolder"
        Me.lsvFieldMappingsCardHolder.Size = New System.Drawing.Size(369, 338)
        Me.lsvFieldMappingsCardHolder.TabIndex = 34
        Me.lsvFieldMappingsCardHolder.UseCompatibleStateImageBehavior = False
        Me.lsvFieldMappingsCardHolder.View = System.Windows.Forms.View.Details
        'chSource
        Me.chSource.Text = "Source Field"
        Me.chSource.Width = 180
        'chDestination
        Me.chDestination.Text = "Destination Field"
        Me.chDestination.Width = 180
        'tabAdvanced
        Me.tabAdvanced.Controls.Add(Me.Label32)
        Me.tabAdvanced.Controls.Add(Me.txtBadgeInvalidOverride)
        Me.tabAdvanced.Controls.Add(Me.grpCustomAccessLevelAssignments)
        Me.tabAdvanced.Controls.Add(Me.chkEnableUserGenderSync)
        Me.tabAdvanced.Controls.Add(Me.cboUserGenderFields)
        Me.tabAdvanced.Controls.Add(Me.chkEnableVehiclesFromBadgeTypes)
        Me.tabAdvanced.Controls.Add(Me.grbVehicles)
        Me.tabAdvanced.Controls.Add(Me.chkDeleteRecords)
        Me.tabAdvanced.Controls.Add(Me.GroupBox1)
        Me.tabAdvanced.Controls.Add(Me.grpboxWatchList)
        Me.tabAdvanced.Controls.Add(Me.grpBadgeType)
        Me.tabAdvanced.Controls.Add(Me.chkOccupancyDebug)
        Me.tabAdvanced.Controls.Add(Me.grpboxCompanies)
        Me.tabAdvanced.Controls.Add(Me.grpboxFingerprint)
        Me.tabAdvanced.Controls.Add(Me.grpboxLoginActivity)
        Me.tabAdvanced.Controls.Add(Me.grpboxVisitors)
        Me.tabAdvanced.Controls.Add(Me.chkUploadAttachments)
        Me.tabAdvanced.Controls.Add(Me.grpboxSegments)
        Me.tabAdvanced.Location = New System.Drawing.Point(4, 22)
        Me.tabAdvanced.Name = "tabAdvanced"
        Me.tabAdvanced.Size = New System.Drawing.Size(570, 712)
        Me.tabAdvanced.TabIndex = 2
        Me.tabAdvanced.Text = "Advanced"
        Me.tabAdvanced.UseVisualStyleBackColor = True
        'grpCustomAccessLevelAssignments
        Me.grpCustomAccessLevelAssignments.Controls.Add(Me.chkCustomAccessLevelAssignmentsForSRS)
        Me.grpCustomAccessLevelAssignments.Location = New System.Drawing.Point(12, 653)
        Me.grpCustomAccessLevelAssignments.Name = "grpCustomAccessLevelAssignments"
        Me.grpCustomAccessLevelAssignments.Size = New System.Drawing.Size(278, 49)
        Me.grpCustomAccessLevelAssignments.TabIndex = 163
        Me.grpCustomAccessLevelAssignments.TabStop = False
        Me.grpCustomAccessLevelAssignments.Text = "Custom Access Level Assignments"
        'chkCustomAccessLevelAssignmentsForSRS
        Me.chkCustomAccessLevelAssignmentsForSRS.AutoSize = True
        Me.chkCustomAccessLevelAssignmentsForSRS.Location = New System.Drawing.Point(6, 19)
        Me.chkCustomAccessLevelAssignmentsForSRS.Name = "chkCustomAccessLevelAssignmentsForSRS"
        Me.chkCustomAccessLevelAssignmentsForSRS.Size = New System.Drawing.Size(209, 17)
        Me.chkCustomAccessLevelAssignmentsForSRS.TabIndex = 162
        Me.chkCustomAccessLevelAssignmentsForSRS.Text = "Enable Assignments by Training Status"
        Me.chkCustomAccessLevelAssignmentsForSRS.UseVisualStyleBackColor = True
        'chkEnableUserGenderSync
        Me.chkEnableUserGenderSync.AutoSize = True
        Me.chkEnableUserGenderSync.Location = New System.Drawing.Point(300, 588)
        Me.chkEnableUserGenderSync.Name = "chkEnableUserGenderSync"
        Me.chkEnableUserGenderSync.Size = New System.Drawing.Size(149, 17)
        Me.chkEnableUserGenderSync.TabIndex = 161
        Me.chkEnableUserGenderSync.Text = "Enable User Gender Sync"
        Me.chkEnableUserGenderSync.UseVisualStyleBackColor = True
        'cboUserGenderFields
        Me.cboUserGenderFields.Controls.Add(Me.Label30)
        Me.cboUserGenderFields.Controls.Add(Me.Label31)
        Me.cboUserGenderFields.Controls.Add(Me.txtUserGenderFieldMale)
        Me.cboUserGenderFields.Controls.Add(Me.txtUserGenderFieldFemale)
        Me.cboUserGenderFields.Controls.Add(Me.txtUserGenderField)
        Me.cboUserGenderFields.Controls.Add(Me.Label7)
        Me.cboUserGenderFields.Enabled = False
        Me.cboUserGenderFields.Location = New System.Drawing.Point(299, 611)
        Me.cboUserGenderFields.Name = "cboUserGenderFields"
        Me.cboUserGenderFields.Size = New System.Drawing.Size(266, 91)
        Me.cboUserGenderFields.TabIndex = 146
        Me.cboUserGenderFields.TabStop = False
        Me.cboUserGenderFields.Text = "User Gender Fields"
        'Label30
        Me.Label30.AutoSize = True
        Me.Label30.Location = New System.Drawing.Point(10, 44)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(91, 13)
        Me.Label30.TabIndex = 63
        Me.Label30.Text = "Field Value - Male"
        'Label31
        Me.Label31.AutoSize = True
        Me.Label31.Location = New System.Drawing.Point(10, 69)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(102, 13)
        Me.Label31.TabIndex = 65
        Me.Label31.Text = "Field Value - Female"
        'txtUserGenderFieldMale
        Me.txtUserGenderFieldMale.Location = New System.Drawing.Point(118, 40)
        Me.txtUserGenderFieldMale.Name = "txtUserGenderFieldMale"
        Me.txtUserGenderFieldMale.Size = New System.Drawing.Size(139, 20)
        Me.txtUserGenderFieldMale.TabIndex = 62
        'txtUserGenderFieldFemale
        Me.txtUserGenderFieldFemale.Location = New System.Drawing.Point(118, 65)
        Me.txtUserGenderFieldFemale.Name = "txtUserGenderFieldFemale"
        Me.txtUserGenderFieldFemale.Size = New System.Drawing.Size(139, 20)
        Me.txtUserGenderFieldFemale.TabIndex = 64
        'txtUserGenderField
        Me.txtUserGenderField.Location = New System.Drawing.Point(118, 15)
        Me.txtUserGenderField.Name = "txtUserGenderField"
        Me.txtUserGenderField.Size = New System.Drawing.Size(139, 20)
        Me.txtUserGenderField.TabIndex = 60
        'Label7
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(10, 19)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(92, 13)
        Me.Label7.TabIndex = 61
        Me.Label7.Text = "User Gender Field"
        'chkEnableVehiclesFromBadgeTypes
        Me.chkEnableVehiclesFromBadgeTypes.AutoSize = True
        Me.chkEnableVehiclesFromBadgeTypes.Location = New System.Drawing.Point(302, 351)
        Me.chkEnableVehiclesFromBadgeTypes.Name = "chkEnableVehiclesFromBadgeTypes"
        Me.chkEnableVehiclesFromBadgeTypes.Size = New System.Drawing.Size(191, 17)
        Me.chkEnableVehiclesFromBadgeTypes.TabIndex = 160
        Me.chkEnableVehiclesFromBadgeTypes.Text = "Enable Vehicles from Badge Types"
        Me.chkEnableVehiclesFromBadgeTypes.UseVisualStyleBackColor = True
        'grbVehicles
        Me.grbVehicles.Controls.Add(Me.txtVehicleCompanyName)
        Me.grbVehicles.Controls.Add(Me.Label29)
        Me.grbVehicles.Controls.Add(Me.txtVehicleType)
        Me.grbVehicles.Controls.Add(Me.Label28)
        Me.grbVehicles.Controls.Add(Me.txtVehicleID)
        Me.grbVehicles.Controls.Add(Me.Label27)
        Me.grbVehicles.Controls.Add(Me.txtVehicleLicPlate)
        Me.grbVehicles.Controls.Add(Me.Label26)
        Me.grbVehicles.Controls.Add(Me.clbVehicleBadgeTypes)
        Me.grbVehicles.Enabled = False
        Me.grbVehicles.Location = New System.Drawing.Point(299, 374)
        Me.grbVehicles.Name = "grbVehicles"
        Me.grbVehicles.Size = New System.Drawing.Size(263, 208)
        Me.grbVehicles.TabIndex = 159
        Me.grbVehicles.TabStop = False
        Me.grbVehicles.Text = "Vehicle Badge Types"
        'txtVehicleCompanyName
        Me.txtVehicleCompanyName.Location = New System.Drawing.Point(118, 182)
        Me.txtVehicleCompanyName.Name = "txtVehicleCompanyName"
        Me.txtVehicleCompanyName.Size = New System.Drawing.Size(139, 20)
        Me.txtVehicleCompanyName.TabIndex = 142
        'Label29
        Me.Label29.AutoSize = True
        Me.Label29.Location = New System.Drawing.Point(8, 185)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(76, 13)
        Me.Label29.TabIndex = 143
        Me.Label29.Text = "Company Field"
        'txtVehicleType
        Me.txtVehicleType.Location = New System.Drawing.Point(118, 156)
        Me.txtVehicleType.Name = "txtVehicleType"
        Me.txtVehicleType.Size = New System.Drawing.Size(139, 20)
        Me.txtVehicleType.TabIndex = 140
        'Label28
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(8, 159)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(94, 13)
        Me.Label28.TabIndex = 141
        Me.Label28.Text = "Vehicle Type Field"
        'txtVehicleID
        Me.txtVehicleID.Location = New System.Drawing.Point(118, 130)
        Me.txtVehicleID.Name = "txtVehicleID"
        Me.txtVehicleID.Size = New System.Drawing.Size(139, 20)
        Me.txtVehicleID.TabIndex = 138
        'Label27
        Me.Label27.AutoSize = True
        Me.Label27.Location = New System.Drawing.Point(8, 133)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(81, 13)
        Me.Label27.TabIndex = 139
        Me.Label27.Text = "Vehicle ID Field"
        'txtVehicleLicPlate
        Me.txtVehicleLicPlate.Location = New System.Drawing.Point(118, 103)
        Me.txtVehicleLicPlate.Name = "txtVehicleLicPlate"
        Me.txtVehicleLicPlate.Size = New System.Drawing.Size(139, 20)
        Me.txtVehicleLicPlate.TabIndex = 136
        'Label26
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(8, 107)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(96, 13)
        Me.Label26.TabIndex = 137
        Me.Label26.Text = "License Plate Field"
        'clbVehicleBadgeTypes
        Me.clbVehicleBadgeTypes.FormattingEnabled = True
        Me.clbVehicleBadgeTypes.Location = New System.Drawing.Point(6, 19)
        Me.clbVehicleBadgeTypes.Name = "clbVehicleBadgeTypes"
        Me.clbVehicleBadgeTypes.Size = New System.Drawing.Size(251, 79)
        Me.clbVehicleBadgeTypes.TabIndex = 135
        'chkDeleteRecords
        Me.chkDeleteRecords.AutoSize = True
        Me.chkDeleteRecords.Checked = True
        Me.chkDeleteRecords.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDeleteRecords.Location = New System.Drawing.Point(302, 168)
        Me.chkDeleteRecords.Name = "chkDeleteRecords"
        Me.chkDeleteRecords.Size = New System.Drawing.Size(139, 17)
        Me.chkDeleteRecords.TabIndex = 153
        Me.chkDeleteRecords.Text = "Enable Record Deletion"
        Me.chkDeleteRecords.UseVisualStyleBackColor = True
        'GroupBox1
        Me.GroupBox1.Controls.Add(Me.btnAlarmCreateLogicalSourceAndDevice)
        Me.GroupBox1.Controls.Add(Me.txtAlarmLogicalDeviceReaderPrefix)
        Me.GroupBox1.Controls.Add(Me.txtAlarmLogicalSourceName)
        Me.GroupBox1.Controls.Add(Me.Label24)
        Me.GroupBox1.Controls.Add(Me.Label25)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 328)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(275, 110)
        Me.GroupBox1.TabIndex = 144
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Alarm Activity"
        'btnAlarmCreateLogicalSourceAndDevice
        Me.btnAlarmCreateLogicalSourceAndDevice.Location = New System.Drawing.Point(7, 75)
        Me.btnAlarmCreateLogicalSourceAndDevice.Name = "btnAlarmCreateLogicalSourceAndDevice"
        Me.btnAlarmCreateLogicalSourceAndDevice.Size = New System.Drawing.Size(262, 29)
        Me.btnAlarmCreateLogicalSourceAndDevice.TabIndex = 142
        Me.btnAlarmCreateLogicalSourceAndDevice.Text = "Create Logical Source and Readers"
        Me.btnAlarmCreateLogicalSourceAndDevice.UseVisualStyleBackColor = True
        'txtAlarmLogicalDeviceReaderPrefix
        Me.txtAlarmLogicalDeviceReaderPrefix.Location = New System.Drawing.Point(175, 49)
        Me.txtAlarmLogicalDeviceReaderPrefix.Name = "txtAlarmLogicalDeviceReaderPrefix"
        Me.txtAlarmLogicalDeviceReaderPrefix.Size = New System.Drawing.Size(96, 20)
        Me.txtAlarmLogicalDeviceReaderPrefix.TabIndex = 90
        'txtAlarmLogicalSourceName
        Me.txtAlarmLogicalSourceName.Location = New System.Drawing.Point(157, 23)
        Me.txtAlarmLogicalSourceName.Name = "txtAlarmLogicalSourceName"
        Me.txtAlarmLogicalSourceName.Size = New System.Drawing.Size(114, 20)
        Me.txtAlarmLogicalSourceName.TabIndex = 88
        'Label24
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(10, 53)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(160, 13)
        Me.Label24.TabIndex = 91
        Me.Label24.Text = "Logical Device Prefix for Reader"
        'Label25
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(10, 27)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(109, 13)
        Me.Label25.TabIndex = 89
        Me.Label25.Text = "Logical Source Name"
        'grpboxWatchList
        Me.grpboxWatchList.Controls.Add(Me.txtWatchList)
        Me.grpboxWatchList.Controls.Add(Me.Label11)
        Me.grpboxWatchList.Controls.Add(Me.txtWatchListTable)
        Me.grpboxWatchList.Controls.Add(Me.Label16)
        Me.grpboxWatchList.Location = New System.Drawing.Point(12, 140)
        Me.grpboxWatchList.Name = "grpboxWatchList"
        Me.grpboxWatchList.Size = New System.Drawing.Size(278, 73)
        Me.grpboxWatchList.TabIndex = 145
        Me.grpboxWatchList.TabStop = False
        Me.grpboxWatchList.Text = "Watch List"
        'txtWatchList
        Me.txtWatchList.Location = New System.Drawing.Point(116, 19)
        Me.txtWatchList.Name = "txtWatchList"
        Me.txtWatchList.Size = New System.Drawing.Size(153, 20)
        Me.txtWatchList.TabIndex = 60
        'Label11
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(10, 22)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(80, 13)
        Me.Label11.TabIndex = 61
        Me.Label11.Text = "Wach List Field"
        'txtWatchListTable
        Me.txtWatchListTable.Location = New System.Drawing.Point(116, 45)
        Me.txtWatchListTable.Name = "txtWatchListTable"
        Me.txtWatchListTable.Size = New System.Drawing.Size(153, 20)
        Me.txtWatchListTable.TabIndex = 129
        'Label16
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(10, 48)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(88, 13)
        Me.Label16.TabIndex = 130
        Me.Label16.Text = "Watch List Table"
        'grpBadgeType
        Me.grpBadgeType.Controls.Add(Me.chkExcludeSelectedBadges)
        Me.grpBadgeType.Controls.Add(Me.clbBadgeTypes)
        Me.grpBadgeType.Location = New System.Drawing.Point(299, 221)
        Me.grpBadgeType.Name = "grpBadgeType"
        Me.grpBadgeType.Size = New System.Drawing.Size(263, 124)
        Me.grpBadgeType.TabIndex = 152
        Me.grpBadgeType.TabStop = False
        Me.grpBadgeType.Text = "Badge Types"
        'chkExcludeSelectedBadges
        Me.chkExcludeSelectedBadges.AutoSize = True
        Me.chkExcludeSelectedBadges.Location = New System.Drawing.Point(10, 102)
        Me.chkExcludeSelectedBadges.Name = "chkExcludeSelectedBadges"
        Me.chkExcludeSelectedBadges.Size = New System.Drawing.Size(148, 17)
        Me.chkExcludeSelectedBadges.TabIndex = 137
        Me.chkExcludeSelectedBadges.Text = "Exclude Selected Badges"
        Me.chkExcludeSelectedBadges.UseVisualStyleBackColor = True
        'clbBadgeTypes
        Me.clbBadgeTypes.FormattingEnabled = True
        Me.clbBadgeTypes.Location = New System.Drawing.Point(10, 19)
        Me.clbBadgeTypes.Name = "clbBadgeTypes"
        Me.clbBadgeTypes.Size = New System.Drawing.Size(247, 79)
        Me.clbBadgeTypes.TabIndex = 135
        'chkOccupancyDebug
        Me.chkOccupancyDebug.AutoSize = True
        Me.chkOccupancyDebug.Location = New System.Drawing.Point(302, 145)
        Me.chkOccupancyDebug.Name = "chkOccupancyDebug"
        Me.chkOccupancyDebug.Size = New System.Drawing.Size(152, 17)
        Me.chkOccupancyDebug.TabIndex = 142
        Me.chkOccupancyDebug.Text = "Enable Occupancy Debug"
        Me.chkOccupancyDebug.UseVisualStyleBackColor = True
        'grpboxCompanies
        Me.grpboxCompanies.Controls.Add(Me.Label5)
        Me.grpboxCompanies.Controls.Add(Me.Label6)
        Me.grpboxCompanies.Controls.Add(Me.txtCustomList)
        Me.grpboxCompanies.Controls.Add(Me.txtCustomReference)
        Me.grpboxCompanies.Location = New System.Drawing.Point(299, 79)
        Me.grpboxCompanies.Name = "grpboxCompanies"
        Me.grpboxCompanies.Size = New System.Drawing.Size(260, 60)
        Me.grpboxCompanies.TabIndex = 146
        Me.grpboxCompanies.TabStop = False
        Me.grpboxCompanies.Text = "Companies"
        'Label5
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(6, 19)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(116, 13)
        Me.Label5.TabIndex = 14
        Me.Label5.Text = "Companies Custom List"
        'Label6
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(128, 19)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(117, 13)
        Me.Label6.TabIndex = 16
        Me.Label6.Text = "Companies Custom Ref"
        'txtCustomList
        Me.txtCustomList.Location = New System.Drawing.Point(9, 35)
        Me.txtCustomList.Name = "txtCustomList"
        Me.txtCustomList.Size = New System.Drawing.Size(113, 20)
        Me.txtCustomList.TabIndex = 13
        'txtCustomReference
        Me.txtCustomReference.Location = New System.Drawing.Point(131, 35)
        Me.txtCustomReference.Name = "txtCustomReference"
        Me.txtCustomReference.Size = New System.Drawing.Size(126, 20)
        Me.txtCustomReference.TabIndex = 15
        'grpboxFingerprint
        Me.grpboxFingerprint.Controls.Add(Me.Label23)
        Me.grpboxFingerprint.Controls.Add(Me.txtFingerprintTypeIDs)
        Me.grpboxFingerprint.Controls.Add(Me.chkSyncFingerprintsFromOnGuard)
        Me.grpboxFingerprint.Location = New System.Drawing.Point(299, 8)
        Me.grpboxFingerprint.Name = "grpboxFingerprint"
        Me.grpboxFingerprint.Size = New System.Drawing.Size(260, 70)
        Me.grpboxFingerprint.TabIndex = 144
        Me.grpboxFingerprint.TabStop = False
        Me.grpboxFingerprint.Text = "Fingerprint"
        'Label23
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(6, 42)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(102, 13)
        Me.Label23.TabIndex = 133
        Me.Label23.Text = "Fingerprint Type IDs"
        'txtFingerprintTypeIDs
        Me.txtFingerprintTypeIDs.Location = New System.Drawing.Point(118, 39)
        Me.txtFingerprintTypeIDs.Name = "txtFingerprintTypeIDs"
        Me.txtFingerprintTypeIDs.Size = New System.Drawing.Size(136, 20)
        Me.txtFingerprintTypeIDs.TabIndex = 132
        'chkSyncFingerprintsFromOnGuard
        Me.chkSyncFingerprintsFromOnGuard.AutoSize = True
        Me.chkSyncFingerprintsFromOnGuard.Location = New System.Drawing.Point(6, 19)
        Me.chkSyncFingerprintsFromOnGuard.Name = "chkSyncFingerprintsFromOnGuard"
        Me.chkSyncFingerprintsFromOnGuard.Size = New System.Drawing.Size(176, 17)
        Me.chkSyncFingerprintsFromOnGuard.TabIndex = 131
        Me.chkSyncFingerprintsFromOnGuard.Text = "Sync Fingerprints from OnGuard"
        Me.chkSyncFingerprintsFromOnGuard.UseVisualStyleBackColor = True
        'grpboxLoginActivity
        Me.grpboxLoginActivity.Controls.Add(Me.txtDataconduITDoorPrefix)
        Me.grpboxLoginActivity.Controls.Add(Me.txtDataconduITSourceName)
        Me.grpboxLoginActivity.Controls.Add(Me.Label20)
        Me.grpboxLoginActivity.Controls.Add(Me.Label19)
        Me.grpboxLoginActivity.Controls.Add(Me.chkSendLoginActivities)
        Me.grpboxLoginActivity.Location = New System.Drawing.Point(12, 225)
        Me.grpboxLoginActivity.Name = "grpboxLoginActivity"
        Me.grpboxLoginActivity.Size = New System.Drawing.Size(278, 97)
        Me.grpboxLoginActivity.TabIndex = 143
        Me.grpboxLoginActivity.TabStop = False
        Me.grpboxLoginActivity.Text = "Login Activity"
        'txtDataconduITDoorPrefix
        Me.txtDataconduITDoorPrefix.Location = New System.Drawing.Point(157, 70)
        Me.txtDataconduITDoorPrefix.Name = "txtDataconduITDoorPrefix"
        Me.txtDataconduITDoorPrefix.Size = New System.Drawing.Size(115, 20)
        Me.txtDataconduITDoorPrefix.TabIndex = 90
        'txtDataconduITSourceName
        Me.txtDataconduITSourceName.Location = New System.Drawing.Point(157, 44)
        Me.txtDataconduITSourceName.Name = "txtDataconduITSourceName"
        Me.txtDataconduITSourceName.Size = New System.Drawing.Size(114, 20)
        Me.txtDataconduITSourceName.TabIndex = 88
        'Label20
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(10, 73)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(141, 13)
        Me.Label20.TabIndex = 91
        Me.Label20.Text = "DataConduIT Prefix for Door"
        'Label19
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(10, 47)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(108, 13)
        Me.Label19.TabIndex = 89
        Me.Label19.Text = "DataConduIT Source"
        'chkSendLoginActivities
        Me.chkSendLoginActivities.AutoSize = True
        Me.chkSendLoginActivities.Location = New System.Drawing.Point(7, 19)
        Me.chkSendLoginActivities.Name = "chkSendLoginActivities"
        Me.chkSendLoginActivities.Size = New System.Drawing.Size(242, 17)
        Me.chkSendLoginActivities.TabIndex = 87
        Me.chkSendLoginActivities.Text = "Send Login Activities as DataConduIT Events"
        Me.chkSendLoginActivities.UseVisualStyleBackColor = True
        'grpboxVisitors
        Me.grpboxVisitors.Controls.Add(Me.txtVisitorCompanyField)
        Me.grpboxVisitors.Controls.Add(Me.txtVisitorIDField)
        Me.grpboxVisitors.Controls.Add(Me.txtVisitHostID)
        Me.grpboxVisitors.Controls.Add(Me.Label18)
        Me.grpboxVisitors.Controls.Add(Me.Label13)
        Me.grpboxVisitors.Controls.Add(Me.Label12)
        Me.grpboxVisitors.Controls.Add(Me.chkSendVisitors)
        Me.grpboxVisitors.Location = New System.Drawing.Point(12, 8)
        Me.grpboxVisitors.Name = "grpboxVisitors"
        Me.grpboxVisitors.Size = New System.Drawing.Size(278, 126)
        Me.grpboxVisitors.TabIndex = 142
        Me.grpboxVisitors.TabStop = False
        Me.grpboxVisitors.Text = "Visitors"
        'txtVisitorCompanyField
        Me.txtVisitorCompanyField.Location = New System.Drawing.Point(132, 67)
        Me.txtVisitorCompanyField.Name = "txtVisitorCompanyField"
        Me.txtVisitorCompanyField.Size = New System.Drawing.Size(139, 20)
        Me.txtVisitorCompanyField.TabIndex = 94
        'txtVisitorIDField
        Me.txtVisitorIDField.Location = New System.Drawing.Point(132, 42)
        Me.txtVisitorIDField.Name = "txtVisitorIDField"
        Me.txtVisitorIDField.Size = New System.Drawing.Size(139, 20)
        Me.txtVisitorIDField.TabIndex = 92
        'txtVisitHostID
        Me.txtVisitHostID.Location = New System.Drawing.Point(172, 92)
        Me.txtVisitHostID.Name = "txtVisitHostID"
        Me.txtVisitHostID.Size = New System.Drawing.Size(99, 20)
        Me.txtVisitHostID.TabIndex = 90
        'Label18
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(10, 70)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(107, 13)
        Me.Label18.TabIndex = 95
        Me.Label18.Text = "Visitor Company Field"
        'Label13
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(10, 45)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(74, 13)
        Me.Label13.TabIndex = 93
        Me.Label13.Text = "Visitor ID Field"
        'Label12
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(10, 95)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(156, 13)
        Me.Label12.TabIndex = 91
        Me.Label12.Text = "Visit Default Host Cardholder ID"
        'chkSendVisitors
        Me.chkSendVisitors.AutoSize = True
        Me.chkSendVisitors.Location = New System.Drawing.Point(10, 19)
        Me.chkSendVisitors.Name = "chkSendVisitors"
        Me.chkSendVisitors.Size = New System.Drawing.Size(205, 17)
        Me.chkSendVisitors.TabIndex = 89
        Me.chkSendVisitors.Text = "Send XPressEntry Visitors to OnGuard"
        Me.chkSendVisitors.UseVisualStyleBackColor = True
        'chkUploadAttachments
        Me.chkUploadAttachments.AutoSize = True
        Me.chkUploadAttachments.Location = New System.Drawing.Point(667, 37)
        Me.chkUploadAttachments.Name = "chkUploadAttachments"
        Me.chkUploadAttachments.Size = New System.Drawing.Size(159, 17)
        Me.chkUploadAttachments.TabIndex = 129
        Me.chkUploadAttachments.Text = "Upload Activity Attachments"
        Me.chkUploadAttachments.UseVisualStyleBackColor = True
        Me.chkUploadAttachments.Visible = False
        'grpboxSegments
        Me.grpboxSegments.Controls.Add(Me.chkSegmentAccessLevel)
        Me.grpboxSegments.Controls.Add(Me.chkSegmentReader)
        Me.grpboxSegments.Controls.Add(Me.chkVisitorSegment)
        Me.grpboxSegments.Controls.Add(Me.chkCardholderSegment)
        Me.grpboxSegments.Controls.Add(Me.btnUpdateSegmentList)
        Me.grpboxSegments.Controls.Add(Me.clbSelectedSegments)
        Me.grpboxSegments.Location = New System.Drawing.Point(12, 444)
        Me.grpboxSegments.Name = "grpboxSegments"
        Me.grpboxSegments.Size = New System.Drawing.Size(278, 203)
        Me.grpboxSegments.TabIndex = 128
        Me.grpboxSegments.TabStop = False
        Me.grpboxSegments.Text = "Segments"
        'chkSegmentAccessLevel
        Me.chkSegmentAccessLevel.AutoSize = True
        Me.chkSegmentAccessLevel.Location = New System.Drawing.Point(139, 177)
        Me.chkSegmentAccessLevel.Name = "chkSegmentAccessLevel"
        Me.chkSegmentAccessLevel.Size = New System.Drawing.Size(140, 17)
        Me.chkSegmentAccessLevel.TabIndex = 141
        Me.chkSegmentAccessLevel.Text = "Segment Access Levels"
        Me.chkSegmentAccessLevel.UseVisualStyleBackColor = True
        'chkSegmentReader
        Me.chkSegmentReader.AutoSize = True
        Me.chkSegmentReader.Location = New System.Drawing.Point(139, 154)
        Me.chkSegmentReader.Name = "chkSegmentReader"
        Me.chkSegmentReader.Size = New System.Drawing.Size(111, 17)
        Me.chkSegmentReader.TabIndex = 140
        Me.chkSegmentReader.Text = "Segment Readers"
        Me.chkSegmentReader.UseVisualStyleBackColor = True
        'chkVisitorSegment
        Me.chkVisitorSegment.AutoSize = True
        Me.chkVisitorSegment.Location = New System.Drawing.Point(6, 177)
        Me.chkVisitorSegment.Name = "chkVisitorSegment"
        Me.chkVisitorSegment.Size = New System.Drawing.Size(104, 17)
        Me.chkVisitorSegment.TabIndex = 139
        Me.chkVisitorSegment.Text = "Segment Visitors"
        Me.chkVisitorSegment.UseVisualStyleBackColor = True
        'chkCardholderSegment
        Me.chkCardholderSegment.AutoSize = True
        Me.chkCardholderSegment.Location = New System.Drawing.Point(6, 154)
        Me.chkCardholderSegment.Name = "chkCardholderSegment"
        Me.chkCardholderSegment.Size = New System.Drawing.Size(127, 17)
        Me.chkCardholderSegment.TabIndex = 138
        Me.chkCardholderSegment.Text = "Segment Cardholders"
        Me.chkCardholderSegment.UseVisualStyleBackColor = True
        'btnUpdateSegmentList
        Me.btnUpdateSegmentList.Location = New System.Drawing.Point(10, 119)
        Me.btnUpdateSegmentList.Name = "btnUpdateSegmentList"
        Me.btnUpdateSegmentList.Size = New System.Drawing.Size(262, 29)
        Me.btnUpdateSegmentList.TabIndex = 136
        Me.btnUpdateSegmentList.Text = "Update Segment list"
        Me.btnUpdateSegmentList.UseVisualStyleBackColor = True
        'clbSelectedSegments
        Me.clbSelectedSegments.FormattingEnabled = True
        Me.clbSelectedSegments.Location = New System.Drawing.Point(10, 19)
        Me.clbSelectedSegments.Name = "clbSelectedSegments"
        Me.clbSelectedSegments.Size = New System.Drawing.Size(261, 94)
        Me.clbSelectedSegments.TabIndex = 135
        'tabCustomFields
        Me.tabCustomFields.Controls.Add(Me.ctlCustomFields)
        Me.tabCustomFields.Location = New System.Drawing.Point(4, 22)
        Me.tabCustomFields.Name = "tabCustomFields"
        Me.tabCustomFields.Size = New System.Drawing.Size(570, 712)
        Me.tabCustomFields.TabIndex = 3
        Me.tabCustomFields.Text = "Custom Mapping"
        Me.tabCustomFields.UseVisualStyleBackColor = True
        'ctlCustomFields
        Me.ctlCustomFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlCustomFields.Location = New System.Drawing.Point(0, 0)
        Me.ctlCustomFields.Name = "ctlCustomFields"
        Me.ctlCustomFields.Size = New System.Drawing.Size(570, 712)
        Me.ctlCustomFields.TabIndex = 0
        'tabBadgeCustomFIelds
        Me.tabBadgeCustomFIelds.Controls.Add(Me.ctlOnguardCustomBadgeFields)
        Me.tabBadgeCustomFIelds.Location = New System.Drawing.Point(4, 22)
        Me.tabBadgeCustomFIelds.Name = "tabBadgeCustomFIelds"
        Me.tabBadgeCustomFIelds.Size = New System.Drawing.Size(570, 712)
        Me.tabBadgeCustomFIelds.TabIndex = 4
        Me.tabBadgeCustomFIelds.Text = "Badge Custom Mapping"
        Me.tabBadgeCustomFIelds.UseVisualStyleBackColor = True
        'ctlOnguardCustomBadgeFields
        Me.ctlOnguardCustomBadgeFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlOnguardCustomBadgeFields.Location = New System.Drawing.Point(0, 0)
        Me.ctlOnguardCustomBadgeFields.Name = "ctlOnguardCustomBadgeFields"
        Me.ctlOnguardCustomBadgeFields.Size = New System.Drawing.Size(570, 712)
        Me.ctlOnguardCustomBadgeFields.TabIndex = 1
        'Panel1
        Me.Panel1.Controls.Add(Me.btnTestConnect)
        Me.Panel1.Controls.Add(Me.btnOK)
        Me.Panel1.Controls.Add(Me.btnDefaults)
        Me.Panel1.Controls.Add(Me.lblStatus)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 738)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(578, 99)
        Me.Panel1.TabIndex = 147
        'btnTestConnect
        Me.btnTestConnect.Location = New System.Drawing.Point(311, 11)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(87, 32)
        Me.btnTestConnect.TabIndex = 45
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        'btnOK
        Me.btnOK.Location = New System.Drawing.Point(472, 11)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(95, 32)
        Me.btnOK.TabIndex = 46
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        'btnDefaults
        Me.btnDefaults.Location = New System.Drawing.Point(403, 11)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(63, 32)
        Me.btnDefaults.TabIndex = 47
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        'Label32
        Me.Label32.AutoSize = True
        Me.Label32.Location = New System.Drawing.Point(306, 198)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(115, 13)
        Me.Label32.TabIndex = 165
        Me.Label32.Text = "Badge Invalid Override"
        'txtBadgeInvalidOverride
        Me.txtBadgeInvalidOverride.Location = New System.Drawing.Point(430, 195)
        Me.txtBadgeInvalidOverride.Name = "txtBadgeInvalidOverride"
        Me.txtBadgeInvalidOverride.Size = New System.Drawing.Size(126, 20)
        Me.txtBadgeInvalidOverride.TabIndex = 164
        Me.ttPageSize.SetToolTip(Me.txtBadgeInvalidOverride, "Overrides the Badge Invalid Status with this Field")
        'frmOnGuardDataSetup
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(578, 837)
        Me.Controls.Add(Me.tcOnGuard)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOnGuardDataSetup"
        Me.ShowIcon = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "OnGuard Data Manager Setup"
        Me.tcOnGuard.ResumeLayout(False)
        Me.tabBasic.ResumeLayout(False)
        Me.tabBasic.PerformLayout()
        Me.groupOASubscription.ResumeLayout(False)
        Me.groupOASubscription.PerformLayout()
        Me.grpboxSoftwareEvents.ResumeLayout(False)
        Me.grpboxSoftwareEvents.PerformLayout()
        CType(Me.nudDaysBeforeSoftwareEventRemoval, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudRetryCount, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpboxOccupancy.ResumeLayout(False)
        Me.grpboxOccupancy.PerformLayout()
        CType(Me.nudLastNumHours, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpboxUsers.ResumeLayout(False)
        Me.grpboxUsers.PerformLayout()
        CType(Me.nudFilterExpiredDateDays, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpboxDataConduit.ResumeLayout(False)
        Me.grpboxDataConduit.PerformLayout()
        Me.grpboxOpenAccess.ResumeLayout(False)
        Me.grpboxOpenAccess.PerformLayout()
        CType(Me.nudTimeout, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudOpenAccessPort, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudPictureQuerySize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudPageSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudThreadCount, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpboxSyncType.ResumeLayout(False)
        Me.grpboxSyncType.PerformLayout()
        Me.grbMappings.ResumeLayout(False)
        Me.grbMappings.PerformLayout()
        Me.tabAdvanced.ResumeLayout(False)
        Me.tabAdvanced.PerformLayout()
        Me.grpCustomAccessLevelAssignments.ResumeLayout(False)
        Me.grpCustomAccessLevelAssignments.PerformLayout()
        Me.cboUserGenderFields.ResumeLayout(False)
        Me.cboUserGenderFields.PerformLayout()
        Me.grbVehicles.ResumeLayout(False)
        Me.grbVehicles.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.grpboxWatchList.ResumeLayout(False)
        Me.grpboxWatchList.PerformLayout()
        Me.grpBadgeType.ResumeLayout(False)
        Me.grpBadgeType.PerformLayout()
        Me.grpboxCompanies.ResumeLayout(False)
        Me.grpboxCompanies.PerformLayout()
        Me.grpboxFingerprint.ResumeLayout(False)
        Me.grpboxFingerprint.PerformLayout()
        Me.grpboxLoginActivity.ResumeLayout(False)
        Me.grpboxLoginActivity.PerformLayout()
        Me.grpboxVisitors.ResumeLayout(False)
        Me.grpboxVisitors.PerformLayout()
        Me.grpboxSegments.ResumeLayout(False)
        Me.grpboxSegments.PerformLayout()
        Me.tabCustomFields.ResumeLayout(False)
        Me.tabBadgeCustomFIelds.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
