<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAddEditDisplay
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
        Me.chkShowBadgeTypesCRUD = New System.Windows.Forms.CheckBox
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me.chkOnlyShowUsersToNonAdmin = New System.Windows.Forms.CheckBox
        Me.chkShowVehicles = New System.Windows.Forms.CheckBox
        Me.chkShowMaps = New System.Windows.Forms.CheckBox
        Me.Label42 = New System.Windows.Forms.Label
        Me.txtPaginationSize = New System.Windows.Forms.TextBox
        Me.chkShowMusterSites = New System.Windows.Forms.CheckBox
        Me.chkShowBadgeLayouts = New System.Windows.Forms.CheckBox
        Me.chkShowVisitorPreregistration = New System.Windows.Forms.CheckBox
        Me.chkShowHolidays = New System.Windows.Forms.CheckBox
        Me.chkShowTimezones = New System.Windows.Forms.CheckBox
        Me.chkShowRFID = New System.Windows.Forms.CheckBox
        Me.chkShowDeletedRecords = New System.Windows.Forms.CheckBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.chkShowDoorExternalData2 = New System.Windows.Forms.CheckBox
        Me.chkShowExternalFlag = New System.Windows.Forms.CheckBox
        Me.chkAllowEditingExternalData = New System.Windows.Forms.CheckBox
        Me.chkShowExternalID = New System.Windows.Forms.CheckBox
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.chkShowFreedomSettings = New System.Windows.Forms.CheckBox
        Me.chkShowIDScan = New System.Windows.Forms.CheckBox
        Me.chkAllowGUIDSwitching = New System.Windows.Forms.CheckBox
        Me.chkShowMerge = New System.Windows.Forms.CheckBox
        Me.chkShowReaderTimezones = New System.Windows.Forms.CheckBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.chkShowBadgePINInGrid = New System.Windows.Forms.CheckBox
        Me.chkShowBadgeExternalID = New System.Windows.Forms.CheckBox
        Me.chkBoxShowBDF3 = New System.Windows.Forms.CheckBox
        Me.chkBoxShowBDF2 = New System.Windows.Forms.CheckBox
        Me.chkShowFacilityCode = New System.Windows.Forms.CheckBox
        Me.chkBoxShowBDF1 = New System.Windows.Forms.CheckBox
        Me.GroupBox5 = New System.Windows.Forms.GroupBox
        Me.chkEnableGenderField = New System.Windows.Forms.CheckBox
        Me.chkEmployeeNoUniqueness = New System.Windows.Forms.CheckBox
        Me.chkWatchLists = New System.Windows.Forms.CheckBox
        Me.GroupBox6 = New System.Windows.Forms.GroupBox
        Me.chkShowGPSColumnsInActivityHistory = New System.Windows.Forms.CheckBox
        Me.chkShowDoorGPSCoordinates = New System.Windows.Forms.CheckBox
        Me.GroupBox7 = New System.Windows.Forms.GroupBox
        Me.chkEventHideGroups = New System.Windows.Forms.CheckBox
        Me.chkEventHideCompanies = New System.Windows.Forms.CheckBox
        Me.chkEventHideUsers = New System.Windows.Forms.CheckBox
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.GroupBox7.SuspendLayout()
        Me.SuspendLayout()
        '
        'chkShowBadgeTypesCRUD
        '
        Me.chkShowBadgeTypesCRUD.AutoSize = True
        Me.chkShowBadgeTypesCRUD.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowBadgeTypesCRUD.Location = New System.Drawing.Point(7, 18)
        Me.chkShowBadgeTypesCRUD.Name = "chkShowBadgeTypesCRUD"
        Me.chkShowBadgeTypesCRUD.Size = New System.Drawing.Size(145, 17)
        Me.chkShowBadgeTypesCRUD.TabIndex = 2
        Me.chkShowBadgeTypesCRUD.Text = "Show Badge Types Form"
        Me.chkShowBadgeTypesCRUD.UseVisualStyleBackColor = True
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.AutoScroll = True
        Me.FlowLayoutPanel1.Controls.Add(Me.GroupBox4)
        Me.FlowLayoutPanel1.Controls.Add(Me.GroupBox1)
        Me.FlowLayoutPanel1.Controls.Add(Me.GroupBox3)
        Me.FlowLayoutPanel1.Controls.Add(Me.GroupBox2)
        Me.FlowLayoutPanel1.Controls.Add(Me.GroupBox5)
        Me.FlowLayoutPanel1.Controls.Add(Me.GroupBox6)
        Me.FlowLayoutPanel1.Controls.Add(Me.GroupBox7)
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel1.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(442, 705)
        Me.FlowLayoutPanel1.TabIndex = 3
        Me.FlowLayoutPanel1.WrapContents = False
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.chkOnlyShowUsersToNonAdmin)
        Me.GroupBox4.Controls.Add(Me.chkShowVehicles)
        Me.GroupBox4.Controls.Add(Me.chkShowMaps)
        Me.GroupBox4.Controls.Add(Me.Label42)
        Me.GroupBox4.Controls.Add(Me.txtPaginationSize)
        Me.GroupBox4.Controls.Add(Me.chkShowMusterSites)
        Me.GroupBox4.Controls.Add(Me.chkShowBadgeLayouts)
        Me.GroupBox4.Controls.Add(Me.chkShowVisitorPreregistration)
        Me.GroupBox4.Controls.Add(Me.chkShowHolidays)
        Me.GroupBox4.Controls.Add(Me.chkShowTimezones)
        Me.GroupBox4.Controls.Add(Me.chkShowRFID)
        Me.GroupBox4.Controls.Add(Me.chkShowBadgeTypesCRUD)
        Me.GroupBox4.Controls.Add(Me.chkShowDeletedRecords)
        Me.GroupBox4.Location = New System.Drawing.Point(1, 1)
        Me.GroupBox4.Margin = New System.Windows.Forms.Padding(1)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Padding = New System.Windows.Forms.Padding(2)
        Me.GroupBox4.Size = New System.Drawing.Size(439, 183)
        Me.GroupBox4.TabIndex = 40
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "General"
        '
        'chkOnlyShowUsersToNonAdmin
        '
        Me.chkOnlyShowUsersToNonAdmin.AutoSize = True
        Me.chkOnlyShowUsersToNonAdmin.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkOnlyShowUsersToNonAdmin.Location = New System.Drawing.Point(7, 135)
        Me.chkOnlyShowUsersToNonAdmin.Name = "chkOnlyShowUsersToNonAdmin"
        Me.chkOnlyShowUsersToNonAdmin.Size = New System.Drawing.Size(259, 17)
        Me.chkOnlyShowUsersToNonAdmin.TabIndex = 52
        Me.chkOnlyShowUsersToNonAdmin.Text = "Only Show Users and Companies To Non Admins"
        Me.chkOnlyShowUsersToNonAdmin.UseVisualStyleBackColor = True
        '
        'chkShowVehicles
        '
        Me.chkShowVehicles.AutoSize = True
        Me.chkShowVehicles.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowVehicles.Location = New System.Drawing.Point(191, 110)
        Me.chkShowVehicles.Name = "chkShowVehicles"
        Me.chkShowVehicles.Size = New System.Drawing.Size(96, 17)
        Me.chkShowVehicles.TabIndex = 51
        Me.chkShowVehicles.Text = "Show Vehicles"
        Me.chkShowVehicles.UseVisualStyleBackColor = True
        '
        'chkShowMaps
        '
        Me.chkShowMaps.AutoSize = True
        Me.chkShowMaps.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowMaps.Location = New System.Drawing.Point(7, 110)
        Me.chkShowMaps.Name = "chkShowMaps"
        Me.chkShowMaps.Size = New System.Drawing.Size(108, 17)
        Me.chkShowMaps.TabIndex = 50
        Me.chkShowMaps.Text = "Show Maps Form"
        Me.chkShowMaps.UseVisualStyleBackColor = True
        '
        'Label42
        '
        Me.Label42.AutoSize = True
        Me.Label42.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label42.Location = New System.Drawing.Point(57, 162)
        Me.Label42.Name = "Label42"
        Me.Label42.Size = New System.Drawing.Size(167, 13)
        Me.Label42.TabIndex = 48
        Me.Label42.Text = "Pagination Size (Zero to Show All)"
        '
        'txtPaginationSize
        '
        Me.txtPaginationSize.Location = New System.Drawing.Point(7, 158)
        Me.txtPaginationSize.Name = "txtPaginationSize"
        Me.txtPaginationSize.Size = New System.Drawing.Size(38, 20)
        Me.txtPaginationSize.TabIndex = 49
        Me.txtPaginationSize.Text = "0"
        Me.txtPaginationSize.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'chkShowMusterSites
        '
        Me.chkShowMusterSites.AutoSize = True
        Me.chkShowMusterSites.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowMusterSites.Location = New System.Drawing.Point(191, 64)
        Me.chkShowMusterSites.Name = "chkShowMusterSites"
        Me.chkShowMusterSites.Size = New System.Drawing.Size(140, 17)
        Me.chkShowMusterSites.TabIndex = 43
        Me.chkShowMusterSites.Text = "Show Muster Sites Form"
        Me.chkShowMusterSites.UseVisualStyleBackColor = True
        '
        'chkShowBadgeLayouts
        '
        Me.chkShowBadgeLayouts.AutoSize = True
        Me.chkShowBadgeLayouts.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowBadgeLayouts.Location = New System.Drawing.Point(191, 41)
        Me.chkShowBadgeLayouts.Name = "chkShowBadgeLayouts"
        Me.chkShowBadgeLayouts.Size = New System.Drawing.Size(153, 17)
        Me.chkShowBadgeLayouts.TabIndex = 42
        Me.chkShowBadgeLayouts.Text = "Show Badge Layouts Form"
        Me.chkShowBadgeLayouts.UseVisualStyleBackColor = True
        '
        'chkShowVisitorPreregistration
        '
        Me.chkShowVisitorPreregistration.AutoSize = True
        Me.chkShowVisitorPreregistration.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowVisitorPreregistration.Location = New System.Drawing.Point(191, 18)
        Me.chkShowVisitorPreregistration.Name = "chkShowVisitorPreregistration"
        Me.chkShowVisitorPreregistration.Size = New System.Drawing.Size(188, 17)
        Me.chkShowVisitorPreregistration.TabIndex = 41
        Me.chkShowVisitorPreregistration.Text = "Show Visitor Pre-Registration Form"
        Me.chkShowVisitorPreregistration.UseVisualStyleBackColor = True
        '
        'chkShowHolidays
        '
        Me.chkShowHolidays.AutoSize = True
        Me.chkShowHolidays.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowHolidays.Location = New System.Drawing.Point(7, 87)
        Me.chkShowHolidays.Name = "chkShowHolidays"
        Me.chkShowHolidays.Size = New System.Drawing.Size(122, 17)
        Me.chkShowHolidays.TabIndex = 39
        Me.chkShowHolidays.Text = "Show Holidays Form"
        Me.chkShowHolidays.UseVisualStyleBackColor = True
        '
        'chkShowTimezones
        '
        Me.chkShowTimezones.AutoSize = True
        Me.chkShowTimezones.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowTimezones.Location = New System.Drawing.Point(7, 64)
        Me.chkShowTimezones.Name = "chkShowTimezones"
        Me.chkShowTimezones.Size = New System.Drawing.Size(133, 17)
        Me.chkShowTimezones.TabIndex = 38
        Me.chkShowTimezones.Text = "Show Timezones Form"
        Me.chkShowTimezones.UseVisualStyleBackColor = True
        '
        'chkShowRFID
        '
        Me.chkShowRFID.AutoSize = True
        Me.chkShowRFID.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowRFID.Location = New System.Drawing.Point(7, 41)
        Me.chkShowRFID.Name = "chkShowRFID"
        Me.chkShowRFID.Size = New System.Drawing.Size(107, 17)
        Me.chkShowRFID.TabIndex = 37
        Me.chkShowRFID.Text = "Show RFID Form"
        Me.chkShowRFID.UseVisualStyleBackColor = True
        '
        'chkShowDeletedRecords
        '
        Me.chkShowDeletedRecords.AutoSize = True
        Me.chkShowDeletedRecords.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowDeletedRecords.Location = New System.Drawing.Point(191, 87)
        Me.chkShowDeletedRecords.Name = "chkShowDeletedRecords"
        Me.chkShowDeletedRecords.Size = New System.Drawing.Size(217, 17)
        Me.chkShowDeletedRecords.TabIndex = 34
        Me.chkShowDeletedRecords.Text = "Show Deleted Records in Add / Edit List"
        Me.chkShowDeletedRecords.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkShowDoorExternalData2)
        Me.GroupBox1.Controls.Add(Me.chkShowExternalFlag)
        Me.GroupBox1.Controls.Add(Me.chkAllowEditingExternalData)
        Me.GroupBox1.Controls.Add(Me.chkShowExternalID)
        Me.GroupBox1.Location = New System.Drawing.Point(1, 186)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(1)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(2)
        Me.GroupBox1.Size = New System.Drawing.Size(439, 66)
        Me.GroupBox1.TabIndex = 38
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "External Data"
        '
        'chkShowDoorExternalData2
        '
        Me.chkShowDoorExternalData2.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowDoorExternalData2.Location = New System.Drawing.Point(239, 17)
        Me.chkShowDoorExternalData2.Name = "chkShowDoorExternalData2"
        Me.chkShowDoorExternalData2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkShowDoorExternalData2.Size = New System.Drawing.Size(195, 18)
        Me.chkShowDoorExternalData2.TabIndex = 36
        Me.chkShowDoorExternalData2.Tag = "Used with Integration"
        Me.chkShowDoorExternalData2.Text = "Show Door External Data 2"
        Me.chkShowDoorExternalData2.UseVisualStyleBackColor = True
        '
        'chkShowExternalFlag
        '
        Me.chkShowExternalFlag.AutoSize = True
        Me.chkShowExternalFlag.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowExternalFlag.Location = New System.Drawing.Point(8, 18)
        Me.chkShowExternalFlag.Name = "chkShowExternalFlag"
        Me.chkShowExternalFlag.Size = New System.Drawing.Size(198, 17)
        Me.chkShowExternalFlag.TabIndex = 32
        Me.chkShowExternalFlag.Tag = "Used with Integration"
        Me.chkShowExternalFlag.Text = "Show External Flag in Add / Edit List"
        Me.chkShowExternalFlag.UseVisualStyleBackColor = True
        '
        'chkAllowEditingExternalData
        '
        Me.chkAllowEditingExternalData.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkAllowEditingExternalData.Location = New System.Drawing.Point(239, 40)
        Me.chkAllowEditingExternalData.Name = "chkAllowEditingExternalData"
        Me.chkAllowEditingExternalData.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkAllowEditingExternalData.Size = New System.Drawing.Size(169, 18)
        Me.chkAllowEditingExternalData.TabIndex = 35
        Me.chkAllowEditingExternalData.Tag = "Used with Integration"
        Me.chkAllowEditingExternalData.Text = "Allow Editing of External Data"
        Me.chkAllowEditingExternalData.UseVisualStyleBackColor = True
        '
        'chkShowExternalID
        '
        Me.chkShowExternalID.AutoSize = True
        Me.chkShowExternalID.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowExternalID.Location = New System.Drawing.Point(8, 41)
        Me.chkShowExternalID.Name = "chkShowExternalID"
        Me.chkShowExternalID.Size = New System.Drawing.Size(189, 17)
        Me.chkShowExternalID.TabIndex = 33
        Me.chkShowExternalID.Tag = "Used with Integration"
        Me.chkShowExternalID.Text = "Show External ID in Add / Edit List"
        Me.chkShowExternalID.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.chkShowFreedomSettings)
        Me.GroupBox3.Controls.Add(Me.chkShowIDScan)
        Me.GroupBox3.Controls.Add(Me.chkAllowGUIDSwitching)
        Me.GroupBox3.Controls.Add(Me.chkShowMerge)
        Me.GroupBox3.Controls.Add(Me.chkShowReaderTimezones)
        Me.GroupBox3.Location = New System.Drawing.Point(1, 254)
        Me.GroupBox3.Margin = New System.Windows.Forms.Padding(1)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Padding = New System.Windows.Forms.Padding(2)
        Me.GroupBox3.Size = New System.Drawing.Size(439, 92)
        Me.GroupBox3.TabIndex = 40
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Readers"
        '
        'chkShowFreedomSettings
        '
        Me.chkShowFreedomSettings.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowFreedomSettings.Location = New System.Drawing.Point(210, 43)
        Me.chkShowFreedomSettings.Name = "chkShowFreedomSettings"
        Me.chkShowFreedomSettings.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkShowFreedomSettings.Size = New System.Drawing.Size(169, 18)
        Me.chkShowFreedomSettings.TabIndex = 33
        Me.chkShowFreedomSettings.Text = "Show Freedom Setttings"
        Me.chkShowFreedomSettings.UseVisualStyleBackColor = True
        '
        'chkShowIDScan
        '
        Me.chkShowIDScan.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowIDScan.Location = New System.Drawing.Point(210, 19)
        Me.chkShowIDScan.Name = "chkShowIDScan"
        Me.chkShowIDScan.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkShowIDScan.Size = New System.Drawing.Size(169, 18)
        Me.chkShowIDScan.TabIndex = 32
        Me.chkShowIDScan.Text = "Show ID Scan Options"
        Me.chkShowIDScan.UseVisualStyleBackColor = True
        '
        'chkAllowGUIDSwitching
        '
        Me.chkAllowGUIDSwitching.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkAllowGUIDSwitching.Location = New System.Drawing.Point(8, 19)
        Me.chkAllowGUIDSwitching.Name = "chkAllowGUIDSwitching"
        Me.chkAllowGUIDSwitching.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkAllowGUIDSwitching.Size = New System.Drawing.Size(169, 18)
        Me.chkAllowGUIDSwitching.TabIndex = 29
        Me.chkAllowGUIDSwitching.Text = "Allow Reader GUID Switching"
        Me.chkAllowGUIDSwitching.UseVisualStyleBackColor = True
        '
        'chkShowMerge
        '
        Me.chkShowMerge.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowMerge.Location = New System.Drawing.Point(8, 43)
        Me.chkShowMerge.Name = "chkShowMerge"
        Me.chkShowMerge.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkShowMerge.Size = New System.Drawing.Size(169, 18)
        Me.chkShowMerge.TabIndex = 30
        Me.chkShowMerge.Text = "Show Reader Merging"
        Me.chkShowMerge.UseVisualStyleBackColor = True
        '
        'chkShowReaderTimezones
        '
        Me.chkShowReaderTimezones.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowReaderTimezones.Location = New System.Drawing.Point(8, 67)
        Me.chkShowReaderTimezones.Name = "chkShowReaderTimezones"
        Me.chkShowReaderTimezones.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkShowReaderTimezones.Size = New System.Drawing.Size(169, 18)
        Me.chkShowReaderTimezones.TabIndex = 31
        Me.chkShowReaderTimezones.Text = "Show Reader Timezones"
        Me.chkShowReaderTimezones.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.chkShowBadgePINInGrid)
        Me.GroupBox2.Controls.Add(Me.chkShowBadgeExternalID)
        Me.GroupBox2.Controls.Add(Me.chkBoxShowBDF3)
        Me.GroupBox2.Controls.Add(Me.chkBoxShowBDF2)
        Me.GroupBox2.Controls.Add(Me.chkShowFacilityCode)
        Me.GroupBox2.Controls.Add(Me.chkBoxShowBDF1)
        Me.GroupBox2.Location = New System.Drawing.Point(1, 348)
        Me.GroupBox2.Margin = New System.Windows.Forms.Padding(1)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Padding = New System.Windows.Forms.Padding(2)
        Me.GroupBox2.Size = New System.Drawing.Size(439, 141)
        Me.GroupBox2.TabIndex = 39
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Badges"
        '
        'chkShowBadgePINInGrid
        '
        Me.chkShowBadgePINInGrid.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkShowBadgePINInGrid.AutoSize = True
        Me.chkShowBadgePINInGrid.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowBadgePINInGrid.Location = New System.Drawing.Point(8, 36)
        Me.chkShowBadgePINInGrid.Name = "chkShowBadgePINInGrid"
        Me.chkShowBadgePINInGrid.Size = New System.Drawing.Size(141, 17)
        Me.chkShowBadgePINInGrid.TabIndex = 39
        Me.chkShowBadgePINInGrid.Text = "Show PIN in Badge Grid"
        Me.chkShowBadgePINInGrid.UseVisualStyleBackColor = True
        '
        'chkShowBadgeExternalID
        '
        Me.chkShowBadgeExternalID.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowBadgeExternalID.Location = New System.Drawing.Point(8, 14)
        Me.chkShowBadgeExternalID.Name = "chkShowBadgeExternalID"
        Me.chkShowBadgeExternalID.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkShowBadgeExternalID.Size = New System.Drawing.Size(208, 18)
        Me.chkShowBadgeExternalID.TabIndex = 38
        Me.chkShowBadgeExternalID.Text = "Show External ID in Badge Grid"
        Me.chkShowBadgeExternalID.UseVisualStyleBackColor = True
        '
        'chkBoxShowBDF3
        '
        Me.chkBoxShowBDF3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkBoxShowBDF3.AutoSize = True
        Me.chkBoxShowBDF3.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkBoxShowBDF3.Location = New System.Drawing.Point(8, 119)
        Me.chkBoxShowBDF3.Name = "chkBoxShowBDF3"
        Me.chkBoxShowBDF3.Size = New System.Drawing.Size(217, 17)
        Me.chkBoxShowBDF3.TabIndex = 5
        Me.chkBoxShowBDF3.Text = "Show Badge Defined Field 3 in Add/Edit"
        Me.chkBoxShowBDF3.UseVisualStyleBackColor = True
        '
        'chkBoxShowBDF2
        '
        Me.chkBoxShowBDF2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkBoxShowBDF2.AutoSize = True
        Me.chkBoxShowBDF2.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkBoxShowBDF2.Location = New System.Drawing.Point(8, 98)
        Me.chkBoxShowBDF2.Name = "chkBoxShowBDF2"
        Me.chkBoxShowBDF2.Size = New System.Drawing.Size(217, 17)
        Me.chkBoxShowBDF2.TabIndex = 4
        Me.chkBoxShowBDF2.Text = "Show Badge Defined Field 2 in Add/Edit"
        Me.chkBoxShowBDF2.UseVisualStyleBackColor = True
        '
        'chkShowFacilityCode
        '
        Me.chkShowFacilityCode.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowFacilityCode.Location = New System.Drawing.Point(8, 56)
        Me.chkShowFacilityCode.Name = "chkShowFacilityCode"
        Me.chkShowFacilityCode.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkShowFacilityCode.Size = New System.Drawing.Size(208, 18)
        Me.chkShowFacilityCode.TabIndex = 37
        Me.chkShowFacilityCode.Text = "Show Facility Code Column In Badges"
        Me.chkShowFacilityCode.UseVisualStyleBackColor = True
        '
        'chkBoxShowBDF1
        '
        Me.chkBoxShowBDF1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkBoxShowBDF1.AutoSize = True
        Me.chkBoxShowBDF1.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkBoxShowBDF1.Location = New System.Drawing.Point(8, 78)
        Me.chkBoxShowBDF1.Name = "chkBoxShowBDF1"
        Me.chkBoxShowBDF1.Size = New System.Drawing.Size(217, 17)
        Me.chkBoxShowBDF1.TabIndex = 3
        Me.chkBoxShowBDF1.Text = "Show Badge Defined Field 1 in Add/Edit"
        Me.chkBoxShowBDF1.UseVisualStyleBackColor = True
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.chkEnableGenderField)
        Me.GroupBox5.Controls.Add(Me.chkEmployeeNoUniqueness)
        Me.GroupBox5.Controls.Add(Me.chkWatchLists)
        Me.GroupBox5.Location = New System.Drawing.Point(1, 491)
        Me.GroupBox5.Margin = New System.Windows.Forms.Padding(1)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Padding = New System.Windows.Forms.Padding(2)
        Me.GroupBox5.Size = New System.Drawing.Size(439, 100)
        Me.GroupBox5.TabIndex = 42
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Users"
        '
        'chkEnableGenderField
        '
        Me.chkEnableGenderField.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableGenderField.Location = New System.Drawing.Point(8, 65)
        Me.chkEnableGenderField.Name = "chkEnableGenderField"
        Me.chkEnableGenderField.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkEnableGenderField.Size = New System.Drawing.Size(169, 18)
        Me.chkEnableGenderField.TabIndex = 37
        Me.chkEnableGenderField.Text = "Enable Gender Field for Users"
        Me.chkEnableGenderField.UseVisualStyleBackColor = True
        '
        'chkEmployeeNoUniqueness
        '
        Me.chkEmployeeNoUniqueness.AutoSize = True
        Me.chkEmployeeNoUniqueness.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEmployeeNoUniqueness.Location = New System.Drawing.Point(8, 42)
        Me.chkEmployeeNoUniqueness.Name = "chkEmployeeNoUniqueness"
        Me.chkEmployeeNoUniqueness.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkEmployeeNoUniqueness.Size = New System.Drawing.Size(215, 17)
        Me.chkEmployeeNoUniqueness.TabIndex = 13
        Me.chkEmployeeNoUniqueness.Text = "Enforce Employee Badge # Uniqueness"
        Me.chkEmployeeNoUniqueness.UseVisualStyleBackColor = True
        '
        'chkWatchLists
        '
        Me.chkWatchLists.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkWatchLists.Location = New System.Drawing.Point(8, 19)
        Me.chkWatchLists.Name = "chkWatchLists"
        Me.chkWatchLists.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkWatchLists.Size = New System.Drawing.Size(169, 18)
        Me.chkWatchLists.TabIndex = 36
        Me.chkWatchLists.Text = "Enable User Watch Lists"
        Me.chkWatchLists.UseVisualStyleBackColor = True
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.chkShowGPSColumnsInActivityHistory)
        Me.GroupBox6.Controls.Add(Me.chkShowDoorGPSCoordinates)
        Me.GroupBox6.Location = New System.Drawing.Point(3, 595)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(435, 50)
        Me.GroupBox6.TabIndex = 43
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "GPS"
        '
        'chkShowGPSColumnsInActivityHistory
        '
        Me.chkShowGPSColumnsInActivityHistory.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowGPSColumnsInActivityHistory.Location = New System.Drawing.Point(208, 19)
        Me.chkShowGPSColumnsInActivityHistory.Name = "chkShowGPSColumnsInActivityHistory"
        Me.chkShowGPSColumnsInActivityHistory.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkShowGPSColumnsInActivityHistory.Size = New System.Drawing.Size(189, 18)
        Me.chkShowGPSColumnsInActivityHistory.TabIndex = 38
        Me.chkShowGPSColumnsInActivityHistory.Text = "Show GPS Column's in Activity History "
        Me.chkShowGPSColumnsInActivityHistory.UseVisualStyleBackColor = True
        '
        'chkShowDoorGPSCoordinates
        '
        Me.chkShowDoorGPSCoordinates.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowDoorGPSCoordinates.Location = New System.Drawing.Point(6, 19)
        Me.chkShowDoorGPSCoordinates.Name = "chkShowDoorGPSCoordinates"
        Me.chkShowDoorGPSCoordinates.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkShowDoorGPSCoordinates.Size = New System.Drawing.Size(189, 18)
        Me.chkShowDoorGPSCoordinates.TabIndex = 37
        Me.chkShowDoorGPSCoordinates.Text = "Show GPS Coordinates in Doors"
        Me.chkShowDoorGPSCoordinates.UseVisualStyleBackColor = True
        '
        'GroupBox7
        '
        Me.GroupBox7.Controls.Add(Me.chkEventHideUsers)
        Me.GroupBox7.Controls.Add(Me.chkEventHideGroups)
        Me.GroupBox7.Controls.Add(Me.chkEventHideCompanies)
        Me.GroupBox7.Location = New System.Drawing.Point(3, 651)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(435, 50)
        Me.GroupBox7.TabIndex = 44
        Me.GroupBox7.TabStop = False
        Me.GroupBox7.Text = "Events Lists"
        '
        'chkEventHideGroups
        '
        Me.chkEventHideGroups.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEventHideGroups.Location = New System.Drawing.Point(133, 19)
        Me.chkEventHideGroups.Name = "chkEventHideGroups"
        Me.chkEventHideGroups.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkEventHideGroups.Size = New System.Drawing.Size(106, 18)
        Me.chkEventHideGroups.TabIndex = 38
        Me.chkEventHideGroups.Text = "Hide Groups"
        Me.chkEventHideGroups.UseVisualStyleBackColor = True
        '
        'chkEventHideCompanies
        '
        Me.chkEventHideCompanies.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEventHideCompanies.Location = New System.Drawing.Point(6, 19)
        Me.chkEventHideCompanies.Name = "chkEventHideCompanies"
        Me.chkEventHideCompanies.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkEventHideCompanies.Size = New System.Drawing.Size(121, 18)
        Me.chkEventHideCompanies.TabIndex = 37
        Me.chkEventHideCompanies.Text = "Hide Companies"
        Me.chkEventHideCompanies.UseVisualStyleBackColor = True
        '
        'chkEventHideUsers
        '
        Me.chkEventHideUsers.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEventHideUsers.Location = New System.Drawing.Point(237, 19)
        Me.chkEventHideUsers.Name = "chkEventHideUsers"
        Me.chkEventHideUsers.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkEventHideUsers.Size = New System.Drawing.Size(105, 18)
        Me.chkEventHideUsers.TabIndex = 39
        Me.chkEventHideUsers.Text = "Hide Users"
        Me.chkEventHideUsers.UseVisualStyleBackColor = True
        '
        'frmAddEditDisplay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(442, 705)
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmAddEditDisplay"
        Me.ShowIcon = False
        Me.Text = "Add / Edit Display"
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox7.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents chkShowBadgeTypesCRUD As System.Windows.Forms.CheckBox
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents chkAllowGUIDSwitching As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowMerge As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowReaderTimezones As System.Windows.Forms.CheckBox
    Friend WithEvents chkWatchLists As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents chkShowExternalFlag As System.Windows.Forms.CheckBox
    Friend WithEvents chkAllowEditingExternalData As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowExternalID As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents chkShowFacilityCode As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents chkShowDeletedRecords As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowRFID As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowMusterSites As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowBadgeLayouts As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowVisitorPreregistration As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowHolidays As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowTimezones As System.Windows.Forms.CheckBox
    Friend WithEvents Label42 As System.Windows.Forms.Label
    Friend WithEvents txtPaginationSize As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents chkEmployeeNoUniqueness As System.Windows.Forms.CheckBox
    Friend WithEvents chkBoxShowBDF3 As System.Windows.Forms.CheckBox
    Friend WithEvents chkBoxShowBDF2 As System.Windows.Forms.CheckBox
    Friend WithEvents chkBoxShowBDF1 As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowBadgeExternalID As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents chkShowDoorGPSCoordinates As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowGPSColumnsInActivityHistory As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowBadgePINInGrid As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowDoorExternalData2 As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowIDScan As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowMaps As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowFreedomSettings As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowVehicles As System.Windows.Forms.CheckBox
    Friend WithEvents chkEnableGenderField As System.Windows.Forms.CheckBox
    Friend WithEvents chkOnlyShowUsersToNonAdmin As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox7 As System.Windows.Forms.GroupBox
    Friend WithEvents chkEventHideGroups As System.Windows.Forms.CheckBox
    Friend WithEvents chkEventHideCompanies As System.Windows.Forms.CheckBox
    Friend WithEvents chkEventHideUsers As System.Windows.Forms.CheckBox
End Class
