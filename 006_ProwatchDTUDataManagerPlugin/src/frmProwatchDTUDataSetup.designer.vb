<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProwatchDTUDataSetup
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
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.txtServer = New System.Windows.Forms.TextBox()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.txtServerPort = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnTestConnect = New System.Windows.Forms.Button()
        Me.btnDefaults = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.chkOnlyActiveBadges = New System.Windows.Forms.CheckBox()
        Me.txtCompanyCodesFilter = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtClearanceCodesUserFilter = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtReadersNameFilter = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtClearanceCodesNameFilter = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtAreaNameFilter = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkOnlyActiveCards = New System.Windows.Forms.CheckBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtExcludeBadgeFieldName = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtExcludeBadgeFilter = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtLastNameFilter = New System.Windows.Forms.TextBox()
        Me.chkDisablePictures = New System.Windows.Forms.CheckBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.nudPageSize = New System.Windows.Forms.NumericUpDown()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.chkFullSyncOnlyExisting = New System.Windows.Forms.CheckBox()
        Me.chkPicturesOutsideUsers = New System.Windows.Forms.CheckBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.chkPullUnknownBadges = New System.Windows.Forms.CheckBox()
        Me.chkUseProwatchDoors = New System.Windows.Forms.CheckBox()
        Me.chkNoGroupsData = New System.Windows.Forms.CheckBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtReaderHardwareClassIDs = New System.Windows.Forms.TextBox()
        Me.dgvSecondaryReaderTypes = New System.Windows.Forms.DataGridView()
        Me.colSecondaryName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.chkDebugLogDevInfo = New System.Windows.Forms.CheckBox()
        Me.chkUseHTTPS = New System.Windows.Forms.CheckBox()
        Me.txtSignalRUser = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.txtSignalRWorkstation = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.chkSignalREventsHTTPS = New System.Windows.Forms.CheckBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.txtSignalREventsPort = New System.Windows.Forms.TextBox()
        Me.chkTraceSignalR = New System.Windows.Forms.CheckBox()
        Me.chkUseLocalGrants = New System.Windows.Forms.CheckBox()
        Me.txtEventTypes = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.chkDisablePagination = New System.Windows.Forms.CheckBox()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.nudServerTimeOffset = New System.Windows.Forms.NumericUpDown()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.nudDTUTimeout = New System.Windows.Forms.NumericUpDown()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.chkAssumeZonesOutside = New System.Windows.Forms.CheckBox()
        Me.clbOccupancyAreas = New System.Windows.Forms.CheckedListBox()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.tabSetup = New System.Windows.Forms.TabPage()
        Me.GroupBox9 = New System.Windows.Forms.GroupBox()
        Me.chkSignalRDataHTTPS = New System.Windows.Forms.CheckBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.txtSignalRDataChangePort = New System.Windows.Forms.TextBox()
        Me.chkTraceSignalRData = New System.Windows.Forms.CheckBox()
        Me.txtSignalRDataChangeUser = New System.Windows.Forms.TextBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.tabData = New System.Windows.Forms.TabPage()
        Me.GroupBox8 = New System.Windows.Forms.GroupBox()
        Me.GroupBox7 = New System.Windows.Forms.GroupBox()
        Me.chkDebugOccupancy = New System.Windows.Forms.CheckBox()
        Me.CtlCustomFields1 = New DataManagerBase.ctlCustomFields()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.chkEventsEnabled = New System.Windows.Forms.CheckBox()
        Me.chkDataChangesEnabled = New System.Windows.Forms.CheckBox()
        Me.GroupBox1.SuspendLayout()
        CType(Me.nudPageSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        CType(Me.dgvSecondaryReaderTypes, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        CType(Me.nudServerTimeOffset, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudDTUTimeout, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox6.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.tabSetup.SuspendLayout()
        Me.GroupBox9.SuspendLayout()
        Me.tabData.SuspendLayout()
        Me.GroupBox8.SuspendLayout()
        Me.GroupBox7.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(89, 99)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(205, 20)
        Me.txtPassword.TabIndex = 3
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(89, 73)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(205, 20)
        Me.txtUserName.TabIndex = 2
        '
        'txtServer
        '
        Me.txtServer.Location = New System.Drawing.Point(89, 19)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(205, 20)
        Me.txtServer.TabIndex = 0
        Me.txtServer.Text = "192.168.200.102"
        '
        'lblUser
        '
        Me.lblUser.AutoSize = True
        Me.lblUser.Location = New System.Drawing.Point(8, 74)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(35, 13)
        Me.lblUser.TabIndex = 17
        Me.lblUser.Text = "User: "
        Me.lblUser.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(8, 101)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(59, 13)
        Me.lblPassword.TabIndex = 18
        Me.lblPassword.Text = "Password: "
        Me.lblPassword.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblServer
        '
        Me.lblServer.AutoSize = True
        Me.lblServer.Location = New System.Drawing.Point(8, 23)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(54, 13)
        Me.lblServer.TabIndex = 19
        Me.lblServer.Text = "Server IP:"
        Me.lblServer.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtServerPort
        '
        Me.txtServerPort.Location = New System.Drawing.Point(89, 47)
        Me.txtServerPort.Name = "txtServerPort"
        Me.txtServerPort.Size = New System.Drawing.Size(137, 20)
        Me.txtServerPort.TabIndex = 1
        Me.txtServerPort.Text = "8732"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 51)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(32, 13)
        Me.Label1.TabIndex = 21
        Me.Label1.Text = "Port: "
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(255, 3)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(103, 33)
        Me.btnOK.TabIndex = 6
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnect.Location = New System.Drawing.Point(41, 3)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(87, 33)
        Me.btnTestConnect.TabIndex = 4
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.Location = New System.Drawing.Point(158, 3)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(63, 33)
        Me.btnDefaults.TabIndex = 5
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Location = New System.Drawing.Point(0, 57)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(686, 43)
        Me.lblStatus.TabIndex = 45
        Me.lblStatus.Text = "Status"
        '
        'chkOnlyActiveBadges
        '
        Me.chkOnlyActiveBadges.AutoSize = True
        Me.chkOnlyActiveBadges.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.25!)
        Me.chkOnlyActiveBadges.Location = New System.Drawing.Point(171, 19)
        Me.chkOnlyActiveBadges.Name = "chkOnlyActiveBadges"
        Me.chkOnlyActiveBadges.Size = New System.Drawing.Size(150, 21)
        Me.chkOnlyActiveBadges.TabIndex = 46
        Me.chkOnlyActiveBadges.Text = "Only Active Badges"
        Me.chkOnlyActiveBadges.UseVisualStyleBackColor = True
        '
        'txtCompanyCodesFilter
        '
        Me.txtCompanyCodesFilter.Location = New System.Drawing.Point(171, 47)
        Me.txtCompanyCodesFilter.Name = "txtCompanyCodesFilter"
        Me.txtCompanyCodesFilter.Size = New System.Drawing.Size(190, 20)
        Me.txtCompanyCodesFilter.TabIndex = 47
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(50, 50)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(115, 13)
        Me.Label2.TabIndex = 48
        Me.Label2.Text = "Company Codes Filter: "
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(21, 79)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(144, 13)
        Me.Label3.TabIndex = 50
        Me.Label3.Text = "Clearance Codes User Filter: "
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtClearanceCodesUserFilter
        '
        Me.txtClearanceCodesUserFilter.Enabled = False
        Me.txtClearanceCodesUserFilter.Location = New System.Drawing.Point(171, 76)
        Me.txtClearanceCodesUserFilter.Name = "txtClearanceCodesUserFilter"
        Me.txtClearanceCodesUserFilter.Size = New System.Drawing.Size(190, 20)
        Me.txtClearanceCodesUserFilter.TabIndex = 49
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(41, 48)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(114, 13)
        Me.Label4.TabIndex = 52
        Me.Label4.Text = "Readers Names Filter: "
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtReadersNameFilter
        '
        Me.txtReadersNameFilter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtReadersNameFilter.Location = New System.Drawing.Point(161, 45)
        Me.txtReadersNameFilter.Name = "txtReadersNameFilter"
        Me.txtReadersNameFilter.Size = New System.Drawing.Size(194, 20)
        Me.txtReadersNameFilter.TabIndex = 51
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(4, 74)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(151, 13)
        Me.Label5.TabIndex = 54
        Me.Label5.Text = "Clearance Codes Group Filter: "
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtClearanceCodesNameFilter
        '
        Me.txtClearanceCodesNameFilter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtClearanceCodesNameFilter.Location = New System.Drawing.Point(161, 71)
        Me.txtClearanceCodesNameFilter.Name = "txtClearanceCodesNameFilter"
        Me.txtClearanceCodesNameFilter.Size = New System.Drawing.Size(194, 20)
        Me.txtClearanceCodesNameFilter.TabIndex = 53
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(59, 22)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(96, 13)
        Me.Label6.TabIndex = 56
        Me.Label6.Text = "Area Names Filter: "
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtAreaNameFilter
        '
        Me.txtAreaNameFilter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAreaNameFilter.Location = New System.Drawing.Point(161, 19)
        Me.txtAreaNameFilter.Name = "txtAreaNameFilter"
        Me.txtAreaNameFilter.Size = New System.Drawing.Size(194, 20)
        Me.txtAreaNameFilter.TabIndex = 55
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.chkOnlyActiveCards)
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Controls.Add(Me.txtExcludeBadgeFieldName)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.txtExcludeBadgeFilter)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.txtClearanceCodesUserFilter)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.txtCompanyCodesFilter)
        Me.GroupBox1.Controls.Add(Me.chkOnlyActiveBadges)
        Me.GroupBox1.Location = New System.Drawing.Point(-5, 3)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(372, 158)
        Me.GroupBox1.TabIndex = 57
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Badges Filters"
        '
        'chkOnlyActiveCards
        '
        Me.chkOnlyActiveCards.AutoSize = True
        Me.chkOnlyActiveCards.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.25!)
        Me.chkOnlyActiveCards.Location = New System.Drawing.Point(24, 19)
        Me.chkOnlyActiveCards.Name = "chkOnlyActiveCards"
        Me.chkOnlyActiveCards.Size = New System.Drawing.Size(139, 21)
        Me.chkOnlyActiveCards.TabIndex = 60
        Me.chkOnlyActiveCards.Text = "Only Active Cards"
        Me.chkOnlyActiveCards.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(61, 131)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(104, 13)
        Me.Label10.TabIndex = 59
        Me.Label10.Text = "Exclude Badge Field"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtExcludeBadgeFieldName
        '
        Me.txtExcludeBadgeFieldName.Location = New System.Drawing.Point(171, 128)
        Me.txtExcludeBadgeFieldName.Name = "txtExcludeBadgeFieldName"
        Me.txtExcludeBadgeFieldName.Size = New System.Drawing.Size(190, 20)
        Me.txtExcludeBadgeFieldName.TabIndex = 58
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(9, 105)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(156, 13)
        Me.Label7.TabIndex = 52
        Me.Label7.Text = "Exclude Badge and Card Filter: "
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtExcludeBadgeFilter
        '
        Me.txtExcludeBadgeFilter.Location = New System.Drawing.Point(171, 102)
        Me.txtExcludeBadgeFilter.Name = "txtExcludeBadgeFilter"
        Me.txtExcludeBadgeFilter.Size = New System.Drawing.Size(190, 20)
        Me.txtExcludeBadgeFilter.TabIndex = 51
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(6, 68)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(193, 13)
        Me.Label9.TabIndex = 57
        Me.Label9.Text = "Last Name Filter (DIAGNOSTIC ONLY):"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtLastNameFilter
        '
        Me.txtLastNameFilter.Location = New System.Drawing.Point(6, 84)
        Me.txtLastNameFilter.Name = "txtLastNameFilter"
        Me.txtLastNameFilter.Size = New System.Drawing.Size(190, 20)
        Me.txtLastNameFilter.TabIndex = 56
        '
        'chkDisablePictures
        '
        Me.chkDisablePictures.AutoSize = True
        Me.chkDisablePictures.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.chkDisablePictures.Location = New System.Drawing.Point(5, 67)
        Me.chkDisablePictures.Name = "chkDisablePictures"
        Me.chkDisablePictures.Size = New System.Drawing.Size(140, 17)
        Me.chkDisablePictures.TabIndex = 55
        Me.chkDisablePictures.Text = "Disable Picture Updates"
        Me.chkDisablePictures.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(9, 20)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(55, 13)
        Me.Label8.TabIndex = 54
        Me.Label8.Text = "Page Size"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'nudPageSize
        '
        Me.nudPageSize.Location = New System.Drawing.Point(85, 18)
        Me.nudPageSize.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.nudPageSize.Minimum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudPageSize.Name = "nudPageSize"
        Me.nudPageSize.Size = New System.Drawing.Size(120, 20)
        Me.nudPageSize.TabIndex = 53
        Me.nudPageSize.Value = New Decimal(New Integer() {500, 0, 0, 0})
        '
        'GroupBox2
        '
        Me.GroupBox2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox2.Controls.Add(Me.chkFullSyncOnlyExisting)
        Me.GroupBox2.Controls.Add(Me.chkPicturesOutsideUsers)
        Me.GroupBox2.Controls.Add(Me.Label16)
        Me.GroupBox2.Controls.Add(Me.chkPullUnknownBadges)
        Me.GroupBox2.Controls.Add(Me.chkUseProwatchDoors)
        Me.GroupBox2.Controls.Add(Me.chkNoGroupsData)
        Me.GroupBox2.Controls.Add(Me.Label11)
        Me.GroupBox2.Controls.Add(Me.txtClearanceCodesNameFilter)
        Me.GroupBox2.Controls.Add(Me.txtReaderHardwareClassIDs)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.txtAreaNameFilter)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.txtReadersNameFilter)
        Me.GroupBox2.Location = New System.Drawing.Point(3, 167)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(672, 161)
        Me.GroupBox2.TabIndex = 58
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Other Data Filters"
        '
        'chkFullSyncOnlyExisting
        '
        Me.chkFullSyncOnlyExisting.AutoSize = True
        Me.chkFullSyncOnlyExisting.Location = New System.Drawing.Point(380, 136)
        Me.chkFullSyncOnlyExisting.Name = "chkFullSyncOnlyExisting"
        Me.chkFullSyncOnlyExisting.Size = New System.Drawing.Size(188, 17)
        Me.chkFullSyncOnlyExisting.TabIndex = 70
        Me.chkFullSyncOnlyExisting.Text = "Full Sync only existing Cardholders"
        Me.chkFullSyncOnlyExisting.UseVisualStyleBackColor = True
        '
        'chkPicturesOutsideUsers
        '
        Me.chkPicturesOutsideUsers.AutoSize = True
        Me.chkPicturesOutsideUsers.Location = New System.Drawing.Point(380, 77)
        Me.chkPicturesOutsideUsers.Name = "chkPicturesOutsideUsers"
        Me.chkPicturesOutsideUsers.Size = New System.Drawing.Size(133, 17)
        Me.chkPicturesOutsideUsers.TabIndex = 69
        Me.chkPicturesOutsideUsers.Text = "Pictures Outside Users"
        Me.chkPicturesOutsideUsers.UseVisualStyleBackColor = True
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(382, 19)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(0, 13)
        Me.Label16.TabIndex = 66
        Me.Label16.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'chkPullUnknownBadges
        '
        Me.chkPullUnknownBadges.AutoSize = True
        Me.chkPullUnknownBadges.Location = New System.Drawing.Point(380, 100)
        Me.chkPullUnknownBadges.Name = "chkPullUnknownBadges"
        Me.chkPullUnknownBadges.Size = New System.Drawing.Size(170, 30)
        Me.chkPullUnknownBadges.TabIndex = 65
        Me.chkPullUnknownBadges.Text = "Get Unknown Cardholders " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "from Occupancy and Activities"
        Me.chkPullUnknownBadges.UseVisualStyleBackColor = True
        '
        'chkUseProwatchDoors
        '
        Me.chkUseProwatchDoors.AutoSize = True
        Me.chkUseProwatchDoors.Location = New System.Drawing.Point(380, 41)
        Me.chkUseProwatchDoors.Name = "chkUseProwatchDoors"
        Me.chkUseProwatchDoors.Size = New System.Drawing.Size(174, 30)
        Me.chkUseProwatchDoors.TabIndex = 64
        Me.chkUseProwatchDoors.Text = "Use Prowatch Areas/LogDevs " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "as Doors for Occupancy"
        Me.chkUseProwatchDoors.UseVisualStyleBackColor = True
        '
        'chkNoGroupsData
        '
        Me.chkNoGroupsData.AutoSize = True
        Me.chkNoGroupsData.Location = New System.Drawing.Point(380, 18)
        Me.chkNoGroupsData.Name = "chkNoGroupsData"
        Me.chkNoGroupsData.Size = New System.Drawing.Size(103, 17)
        Me.chkNoGroupsData.TabIndex = 63
        Me.chkNoGroupsData.Text = "No Groups Data"
        Me.chkNoGroupsData.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(39, 100)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(116, 13)
        Me.Label11.TabIndex = 61
        Me.Label11.Text = "Reader HW Class ID's:"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtReaderHardwareClassIDs
        '
        Me.txtReaderHardwareClassIDs.Location = New System.Drawing.Point(161, 97)
        Me.txtReaderHardwareClassIDs.Name = "txtReaderHardwareClassIDs"
        Me.txtReaderHardwareClassIDs.Size = New System.Drawing.Size(194, 20)
        Me.txtReaderHardwareClassIDs.TabIndex = 60
        '
        'dgvSecondaryReaderTypes
        '
        Me.dgvSecondaryReaderTypes.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.dgvSecondaryReaderTypes.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvSecondaryReaderTypes.ColumnHeadersVisible = False
        Me.dgvSecondaryReaderTypes.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colSecondaryName})
        Me.dgvSecondaryReaderTypes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvSecondaryReaderTypes.Location = New System.Drawing.Point(3, 16)
        Me.dgvSecondaryReaderTypes.Name = "dgvSecondaryReaderTypes"
        Me.dgvSecondaryReaderTypes.Size = New System.Drawing.Size(294, 125)
        Me.dgvSecondaryReaderTypes.TabIndex = 67
        '
        'colSecondaryName
        '
        Me.colSecondaryName.DataPropertyName = "name"
        Me.colSecondaryName.HeaderText = "Secondary Name"
        Me.colSecondaryName.Name = "colSecondaryName"
        Me.colSecondaryName.Width = 21
        '
        'chkDebugLogDevInfo
        '
        Me.chkDebugLogDevInfo.AutoSize = True
        Me.chkDebugLogDevInfo.Location = New System.Drawing.Point(6, 23)
        Me.chkDebugLogDevInfo.Name = "chkDebugLogDevInfo"
        Me.chkDebugLogDevInfo.Size = New System.Drawing.Size(120, 17)
        Me.chkDebugLogDevInfo.TabIndex = 66
        Me.chkDebugLogDevInfo.Text = "Debug LogDev Info"
        Me.chkDebugLogDevInfo.UseVisualStyleBackColor = True
        '
        'chkUseHTTPS
        '
        Me.chkUseHTTPS.AutoSize = True
        Me.chkUseHTTPS.Location = New System.Drawing.Point(232, 49)
        Me.chkUseHTTPS.Name = "chkUseHTTPS"
        Me.chkUseHTTPS.Size = New System.Drawing.Size(62, 17)
        Me.chkUseHTTPS.TabIndex = 62
        Me.chkUseHTTPS.Text = "HTTPS"
        Me.chkUseHTTPS.UseVisualStyleBackColor = True
        '
        'txtSignalRUser
        '
        Me.txtSignalRUser.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSignalRUser.Location = New System.Drawing.Point(117, 19)
        Me.txtSignalRUser.Name = "txtSignalRUser"
        Me.txtSignalRUser.Size = New System.Drawing.Size(177, 20)
        Me.txtSignalRUser.TabIndex = 131
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(13, 20)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(66, 13)
        Me.Label12.TabIndex = 132
        Me.Label12.Text = "Event User: "
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtSignalRWorkstation
        '
        Me.txtSignalRWorkstation.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSignalRWorkstation.Location = New System.Drawing.Point(117, 45)
        Me.txtSignalRWorkstation.Name = "txtSignalRWorkstation"
        Me.txtSignalRWorkstation.Size = New System.Drawing.Size(177, 20)
        Me.txtSignalRWorkstation.TabIndex = 133
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(13, 46)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(98, 13)
        Me.Label13.TabIndex = 134
        Me.Label13.Text = "Event Workstation:"
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.chkEventsEnabled)
        Me.GroupBox3.Controls.Add(Me.chkSignalREventsHTTPS)
        Me.GroupBox3.Controls.Add(Me.Label21)
        Me.GroupBox3.Controls.Add(Me.txtSignalREventsPort)
        Me.GroupBox3.Controls.Add(Me.chkTraceSignalR)
        Me.GroupBox3.Controls.Add(Me.chkUseLocalGrants)
        Me.GroupBox3.Controls.Add(Me.txtEventTypes)
        Me.GroupBox3.Controls.Add(Me.Label14)
        Me.GroupBox3.Controls.Add(Me.txtSignalRWorkstation)
        Me.GroupBox3.Controls.Add(Me.Label13)
        Me.GroupBox3.Controls.Add(Me.txtSignalRUser)
        Me.GroupBox3.Controls.Add(Me.Label12)
        Me.GroupBox3.Location = New System.Drawing.Point(0, 185)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(300, 183)
        Me.GroupBox3.TabIndex = 135
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "SignalR Events"
        '
        'chkSignalREventsHTTPS
        '
        Me.chkSignalREventsHTTPS.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkSignalREventsHTTPS.AutoSize = True
        Me.chkSignalREventsHTTPS.Location = New System.Drawing.Point(209, 100)
        Me.chkSignalREventsHTTPS.Name = "chkSignalREventsHTTPS"
        Me.chkSignalREventsHTTPS.Size = New System.Drawing.Size(62, 17)
        Me.chkSignalREventsHTTPS.TabIndex = 144
        Me.chkSignalREventsHTTPS.Text = "HTTPS"
        Me.chkSignalREventsHTTPS.UseVisualStyleBackColor = True
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(12, 101)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(32, 13)
        Me.Label21.TabIndex = 143
        Me.Label21.Text = "Port: "
        Me.Label21.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtSignalREventsPort
        '
        Me.txtSignalREventsPort.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSignalREventsPort.Location = New System.Drawing.Point(117, 98)
        Me.txtSignalREventsPort.Name = "txtSignalREventsPort"
        Me.txtSignalREventsPort.Size = New System.Drawing.Size(88, 20)
        Me.txtSignalREventsPort.TabIndex = 142
        Me.txtSignalREventsPort.Text = "8735"
        '
        'chkTraceSignalR
        '
        Me.chkTraceSignalR.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkTraceSignalR.AutoSize = True
        Me.chkTraceSignalR.Location = New System.Drawing.Point(8, 156)
        Me.chkTraceSignalR.Name = "chkTraceSignalR"
        Me.chkTraceSignalR.Size = New System.Drawing.Size(90, 17)
        Me.chkTraceSignalR.TabIndex = 138
        Me.chkTraceSignalR.Text = "Trace Events"
        Me.chkTraceSignalR.UseVisualStyleBackColor = True
        '
        'chkUseLocalGrants
        '
        Me.chkUseLocalGrants.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkUseLocalGrants.AutoSize = True
        Me.chkUseLocalGrants.Location = New System.Drawing.Point(8, 133)
        Me.chkUseLocalGrants.Name = "chkUseLocalGrants"
        Me.chkUseLocalGrants.Size = New System.Drawing.Size(252, 17)
        Me.chkUseLocalGrants.TabIndex = 65
        Me.chkUseLocalGrants.Text = "Use LOCAL_GRANT instead of HOST_GRANT"
        Me.chkUseLocalGrants.UseVisualStyleBackColor = True
        '
        'txtEventTypes
        '
        Me.txtEventTypes.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtEventTypes.Location = New System.Drawing.Point(117, 71)
        Me.txtEventTypes.Name = "txtEventTypes"
        Me.txtEventTypes.Size = New System.Drawing.Size(177, 20)
        Me.txtEventTypes.TabIndex = 135
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(13, 72)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(70, 13)
        Me.Label14.TabIndex = 136
        Me.Label14.Text = "Event Types:"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.chkDisablePagination)
        Me.GroupBox4.Controls.Add(Me.chkDisablePictures)
        Me.GroupBox4.Controls.Add(Me.nudPageSize)
        Me.GroupBox4.Controls.Add(Me.Label8)
        Me.GroupBox4.Location = New System.Drawing.Point(3, 374)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(297, 105)
        Me.GroupBox4.TabIndex = 136
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Sync Options"
        '
        'chkDisablePagination
        '
        Me.chkDisablePagination.AutoSize = True
        Me.chkDisablePagination.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.chkDisablePagination.Location = New System.Drawing.Point(5, 44)
        Me.chkDisablePagination.Name = "chkDisablePagination"
        Me.chkDisablePagination.Size = New System.Drawing.Size(256, 17)
        Me.chkDisablePagination.TabIndex = 56
        Me.chkDisablePagination.Text = "Disable Pagination (older Prowatch systems only)"
        Me.chkDisablePagination.UseVisualStyleBackColor = True
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.nudServerTimeOffset)
        Me.GroupBox5.Controls.Add(Me.Label18)
        Me.GroupBox5.Controls.Add(Me.nudDTUTimeout)
        Me.GroupBox5.Controls.Add(Me.Label17)
        Me.GroupBox5.Controls.Add(Me.txtServer)
        Me.GroupBox5.Controls.Add(Me.lblServer)
        Me.GroupBox5.Controls.Add(Me.chkUseHTTPS)
        Me.GroupBox5.Controls.Add(Me.lblPassword)
        Me.GroupBox5.Controls.Add(Me.lblUser)
        Me.GroupBox5.Controls.Add(Me.txtUserName)
        Me.GroupBox5.Controls.Add(Me.txtPassword)
        Me.GroupBox5.Controls.Add(Me.Label1)
        Me.GroupBox5.Controls.Add(Me.txtServerPort)
        Me.GroupBox5.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(300, 179)
        Me.GroupBox5.TabIndex = 137
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Server"
        '
        'nudServerTimeOffset
        '
        Me.nudServerTimeOffset.DecimalPlaces = 1
        Me.nudServerTimeOffset.Location = New System.Drawing.Point(89, 151)
        Me.nudServerTimeOffset.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.nudServerTimeOffset.Minimum = New Decimal(New Integer() {100000, 0, 0, -2147483648})
        Me.nudServerTimeOffset.Name = "nudServerTimeOffset"
        Me.nudServerTimeOffset.Size = New System.Drawing.Size(120, 20)
        Me.nudServerTimeOffset.TabIndex = 140
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(8, 153)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(75, 13)
        Me.Label18.TabIndex = 141
        Me.Label18.Text = "Time Offset (s)"
        Me.Label18.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'nudDTUTimeout
        '
        Me.nudDTUTimeout.Location = New System.Drawing.Point(89, 125)
        Me.nudDTUTimeout.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.nudDTUTimeout.Minimum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudDTUTimeout.Name = "nudDTUTimeout"
        Me.nudDTUTimeout.Size = New System.Drawing.Size(120, 20)
        Me.nudDTUTimeout.TabIndex = 63
        Me.nudDTUTimeout.Value = New Decimal(New Integer() {120, 0, 0, 0})
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(8, 127)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(56, 13)
        Me.Label17.TabIndex = 64
        Me.Label17.Text = "Timeout(s)"
        Me.Label17.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.chkAssumeZonesOutside)
        Me.GroupBox6.Controls.Add(Me.clbOccupancyAreas)
        Me.GroupBox6.Location = New System.Drawing.Point(306, 108)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(358, 260)
        Me.GroupBox6.TabIndex = 138
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Occupancy Areas"
        '
        'chkAssumeZonesOutside
        '
        Me.chkAssumeZonesOutside.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkAssumeZonesOutside.AutoSize = True
        Me.chkAssumeZonesOutside.Location = New System.Drawing.Point(12, 237)
        Me.chkAssumeZonesOutside.Name = "chkAssumeZonesOutside"
        Me.chkAssumeZonesOutside.Size = New System.Drawing.Size(153, 17)
        Me.chkAssumeZonesOutside.TabIndex = 137
        Me.chkAssumeZonesOutside.Text = "Assume Zones are Outside"
        Me.chkAssumeZonesOutside.UseVisualStyleBackColor = True
        '
        'clbOccupancyAreas
        '
        Me.clbOccupancyAreas.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.clbOccupancyAreas.FormattingEnabled = True
        Me.clbOccupancyAreas.Location = New System.Drawing.Point(8, 19)
        Me.clbOccupancyAreas.Name = "clbOccupancyAreas"
        Me.clbOccupancyAreas.Size = New System.Drawing.Size(337, 199)
        Me.clbOccupancyAreas.TabIndex = 0
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.tabSetup)
        Me.TabControl1.Controls.Add(Me.tabData)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(686, 511)
        Me.TabControl1.TabIndex = 139
        '
        'tabSetup
        '
        Me.tabSetup.Controls.Add(Me.GroupBox9)
        Me.tabSetup.Controls.Add(Me.GroupBox6)
        Me.tabSetup.Controls.Add(Me.GroupBox4)
        Me.tabSetup.Controls.Add(Me.GroupBox5)
        Me.tabSetup.Controls.Add(Me.GroupBox3)
        Me.tabSetup.Location = New System.Drawing.Point(4, 22)
        Me.tabSetup.Name = "tabSetup"
        Me.tabSetup.Padding = New System.Windows.Forms.Padding(3)
        Me.tabSetup.Size = New System.Drawing.Size(678, 485)
        Me.tabSetup.TabIndex = 0
        Me.tabSetup.Text = "Setup"
        Me.tabSetup.UseVisualStyleBackColor = True
        '
        'GroupBox9
        '
        Me.GroupBox9.Controls.Add(Me.chkDataChangesEnabled)
        Me.GroupBox9.Controls.Add(Me.chkSignalRDataHTTPS)
        Me.GroupBox9.Controls.Add(Me.Label15)
        Me.GroupBox9.Controls.Add(Me.txtSignalRDataChangePort)
        Me.GroupBox9.Controls.Add(Me.chkTraceSignalRData)
        Me.GroupBox9.Controls.Add(Me.txtSignalRDataChangeUser)
        Me.GroupBox9.Controls.Add(Me.Label20)
        Me.GroupBox9.Location = New System.Drawing.Point(306, 6)
        Me.GroupBox9.Name = "GroupBox9"
        Me.GroupBox9.Size = New System.Drawing.Size(257, 96)
        Me.GroupBox9.TabIndex = 139
        Me.GroupBox9.TabStop = False
        Me.GroupBox9.Text = "SignalR Data Changes"
        '
        'chkSignalRDataHTTPS
        '
        Me.chkSignalRDataHTTPS.AutoSize = True
        Me.chkSignalRDataHTTPS.Location = New System.Drawing.Point(189, 43)
        Me.chkSignalRDataHTTPS.Name = "chkSignalRDataHTTPS"
        Me.chkSignalRDataHTTPS.Size = New System.Drawing.Size(62, 17)
        Me.chkSignalRDataHTTPS.TabIndex = 141
        Me.chkSignalRDataHTTPS.Text = "HTTPS"
        Me.chkSignalRDataHTTPS.UseVisualStyleBackColor = True
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(13, 44)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(32, 13)
        Me.Label15.TabIndex = 140
        Me.Label15.Text = "Port: "
        Me.Label15.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtSignalRDataChangePort
        '
        Me.txtSignalRDataChangePort.Location = New System.Drawing.Point(51, 41)
        Me.txtSignalRDataChangePort.Name = "txtSignalRDataChangePort"
        Me.txtSignalRDataChangePort.Size = New System.Drawing.Size(134, 20)
        Me.txtSignalRDataChangePort.TabIndex = 139
        Me.txtSignalRDataChangePort.Text = "8736"
        '
        'chkTraceSignalRData
        '
        Me.chkTraceSignalRData.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkTraceSignalRData.AutoSize = True
        Me.chkTraceSignalRData.Location = New System.Drawing.Point(16, 72)
        Me.chkTraceSignalRData.Name = "chkTraceSignalRData"
        Me.chkTraceSignalRData.Size = New System.Drawing.Size(156, 17)
        Me.chkTraceSignalRData.TabIndex = 138
        Me.chkTraceSignalRData.Text = "Trace Data Change Events"
        Me.chkTraceSignalRData.UseVisualStyleBackColor = True
        '
        'txtSignalRDataChangeUser
        '
        Me.txtSignalRDataChangeUser.Location = New System.Drawing.Point(51, 18)
        Me.txtSignalRDataChangeUser.Name = "txtSignalRDataChangeUser"
        Me.txtSignalRDataChangeUser.Size = New System.Drawing.Size(134, 20)
        Me.txtSignalRDataChangeUser.TabIndex = 131
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(10, 21)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(35, 13)
        Me.Label20.TabIndex = 132
        Me.Label20.Text = "User: "
        Me.Label20.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tabData
        '
        Me.tabData.Controls.Add(Me.GroupBox8)
        Me.tabData.Controls.Add(Me.GroupBox7)
        Me.tabData.Controls.Add(Me.GroupBox2)
        Me.tabData.Controls.Add(Me.GroupBox1)
        Me.tabData.Controls.Add(Me.CtlCustomFields1)
        Me.tabData.Location = New System.Drawing.Point(4, 22)
        Me.tabData.Name = "tabData"
        Me.tabData.Padding = New System.Windows.Forms.Padding(3)
        Me.tabData.Size = New System.Drawing.Size(678, 485)
        Me.tabData.TabIndex = 1
        Me.tabData.Text = "Data"
        Me.tabData.UseVisualStyleBackColor = True
        '
        'GroupBox8
        '
        Me.GroupBox8.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox8.Controls.Add(Me.dgvSecondaryReaderTypes)
        Me.GroupBox8.Location = New System.Drawing.Point(372, 334)
        Me.GroupBox8.Name = "GroupBox8"
        Me.GroupBox8.Size = New System.Drawing.Size(300, 144)
        Me.GroupBox8.TabIndex = 132
        Me.GroupBox8.TabStop = False
        Me.GroupBox8.Text = "Secondary Reader Type Names"
        '
        'GroupBox7
        '
        Me.GroupBox7.Controls.Add(Me.chkDebugOccupancy)
        Me.GroupBox7.Controls.Add(Me.chkDebugLogDevInfo)
        Me.GroupBox7.Controls.Add(Me.txtLastNameFilter)
        Me.GroupBox7.Controls.Add(Me.Label9)
        Me.GroupBox7.Location = New System.Drawing.Point(377, 4)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(310, 170)
        Me.GroupBox7.TabIndex = 131
        Me.GroupBox7.TabStop = False
        Me.GroupBox7.Text = "Diagnostic Info"
        '
        'chkDebugOccupancy
        '
        Me.chkDebugOccupancy.AutoSize = True
        Me.chkDebugOccupancy.Location = New System.Drawing.Point(6, 46)
        Me.chkDebugOccupancy.Name = "chkDebugOccupancy"
        Me.chkDebugOccupancy.Size = New System.Drawing.Size(116, 17)
        Me.chkDebugOccupancy.TabIndex = 67
        Me.chkDebugOccupancy.Text = "Debug Occupancy"
        Me.chkDebugOccupancy.UseVisualStyleBackColor = True
        '
        'CtlCustomFields1
        '
        Me.CtlCustomFields1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CtlCustomFields1.Location = New System.Drawing.Point(6, 337)
        Me.CtlCustomFields1.Name = "CtlCustomFields1"
        Me.CtlCustomFields1.Size = New System.Drawing.Size(358, 142)
        Me.CtlCustomFields1.TabIndex = 130
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.lblStatus)
        Me.pnlBottom.Controls.Add(Me.btnOK)
        Me.pnlBottom.Controls.Add(Me.btnTestConnect)
        Me.pnlBottom.Controls.Add(Me.btnDefaults)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 511)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(686, 100)
        Me.pnlBottom.TabIndex = 132
        '
        'chkEventsEnabled
        '
        Me.chkEventsEnabled.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkEventsEnabled.AutoSize = True
        Me.chkEventsEnabled.Location = New System.Drawing.Point(229, 156)
        Me.chkEventsEnabled.Name = "chkEventsEnabled"
        Me.chkEventsEnabled.Size = New System.Drawing.Size(65, 17)
        Me.chkEventsEnabled.TabIndex = 145
        Me.chkEventsEnabled.Text = "Enabled"
        Me.chkEventsEnabled.UseVisualStyleBackColor = True
        '
        'chkDataChangesEnabled
        '
        Me.chkDataChangesEnabled.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkDataChangesEnabled.AutoSize = True
        Me.chkDataChangesEnabled.Location = New System.Drawing.Point(186, 73)
        Me.chkDataChangesEnabled.Name = "chkDataChangesEnabled"
        Me.chkDataChangesEnabled.Size = New System.Drawing.Size(65, 17)
        Me.chkDataChangesEnabled.TabIndex = 146
        Me.chkDataChangesEnabled.Text = "Enabled"
        Me.chkDataChangesEnabled.UseVisualStyleBackColor = True
        '
        'frmProwatchDTUDataSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(686, 611)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.pnlBottom)
        Me.Name = "frmProwatchDTUDataSetup"
        Me.ShowIcon = False
        Me.Text = "Prowatch Data Manager"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.nudPageSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.dgvSecondaryReaderTypes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        CType(Me.nudServerTimeOffset, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudDTUTimeout, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.tabSetup.ResumeLayout(False)
        Me.GroupBox9.ResumeLayout(False)
        Me.GroupBox9.PerformLayout()
        Me.tabData.ResumeLayout(False)
        Me.GroupBox8.ResumeLayout(False)
        Me.GroupBox7.ResumeLayout(False)
        Me.GroupBox7.PerformLayout()
        Me.pnlBottom.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents txtPassword As System.Windows.Forms.TextBox
    Private WithEvents txtUserName As System.Windows.Forms.TextBox
    Private WithEvents txtServer As System.Windows.Forms.TextBox
    Private WithEvents lblUser As System.Windows.Forms.Label
    Private WithEvents lblPassword As System.Windows.Forms.Label
    Private WithEvents lblServer As System.Windows.Forms.Label
    Private WithEvents txtServerPort As System.Windows.Forms.TextBox
    Private WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnTestConnect As System.Windows.Forms.Button
    Friend WithEvents btnDefaults As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents chkOnlyActiveBadges As System.Windows.Forms.CheckBox
    Friend WithEvents txtCompanyCodesFilter As System.Windows.Forms.TextBox
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtClearanceCodesUserFilter As System.Windows.Forms.TextBox
    Private WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtReadersNameFilter As System.Windows.Forms.TextBox
    Private WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtClearanceCodesNameFilter As System.Windows.Forms.TextBox
    Private WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtAreaNameFilter As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Private WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtExcludeBadgeFilter As System.Windows.Forms.TextBox
    Private WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents nudPageSize As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkDisablePictures As System.Windows.Forms.CheckBox
    Private WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtLastNameFilter As System.Windows.Forms.TextBox
    Private WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtExcludeBadgeFieldName As System.Windows.Forms.TextBox
    Private WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents txtReaderHardwareClassIDs As System.Windows.Forms.TextBox
    Friend WithEvents chkUseHTTPS As System.Windows.Forms.CheckBox
    Friend WithEvents chkNoGroupsData As System.Windows.Forms.CheckBox
    Friend WithEvents chkOnlyActiveCards As System.Windows.Forms.CheckBox
    Friend WithEvents CtlCustomFields1 As DataManagerBase.ctlCustomFields
    Private WithEvents txtSignalRUser As System.Windows.Forms.TextBox
    Private WithEvents Label12 As System.Windows.Forms.Label
    Private WithEvents txtSignalRWorkstation As System.Windows.Forms.TextBox
    Private WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents chkUseProwatchDoors As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Private WithEvents txtEventTypes As System.Windows.Forms.TextBox
    Private WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents chkUseLocalGrants As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents clbOccupancyAreas As System.Windows.Forms.CheckedListBox
    Friend WithEvents chkPullUnknownBadges As System.Windows.Forms.CheckBox
    Friend WithEvents chkDebugLogDevInfo As System.Windows.Forms.CheckBox
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents tabSetup As System.Windows.Forms.TabPage
    Friend WithEvents tabData As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox7 As System.Windows.Forms.GroupBox
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Private WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents dgvSecondaryReaderTypes As System.Windows.Forms.DataGridView
    Friend WithEvents colSecondaryName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents chkAssumeZonesOutside As System.Windows.Forms.CheckBox
    Friend WithEvents nudDTUTimeout As System.Windows.Forms.NumericUpDown
    Private WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents nudServerTimeOffset As System.Windows.Forms.NumericUpDown
    Private WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents chkDebugOccupancy As CheckBox
    Friend WithEvents chkPicturesOutsideUsers As CheckBox
    Friend WithEvents GroupBox8 As GroupBox
    Friend WithEvents chkFullSyncOnlyExisting As CheckBox
    Friend WithEvents chkDisablePagination As CheckBox
    Friend WithEvents chkTraceSignalR As CheckBox
    Friend WithEvents GroupBox9 As GroupBox
    Friend WithEvents chkTraceSignalRData As CheckBox
    Private WithEvents txtSignalRDataChangeUser As TextBox
    Private WithEvents Label20 As Label
    Friend WithEvents chkSignalREventsHTTPS As CheckBox
    Private WithEvents Label21 As Label
    Private WithEvents txtSignalREventsPort As TextBox
    Friend WithEvents chkSignalRDataHTTPS As CheckBox
    Private WithEvents Label15 As Label
    Private WithEvents txtSignalRDataChangePort As TextBox
    Friend WithEvents chkEventsEnabled As CheckBox
    Friend WithEvents chkDataChangesEnabled As CheckBox
End Class
