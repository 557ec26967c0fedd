<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAeosDataManager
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAeosDataManager))
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.chkVerboseTCPInterface = New System.Windows.Forms.CheckBox()
        Me.cboDefaultCardType = New System.Windows.Forms.ComboBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.chkDebugData = New System.Windows.Forms.CheckBox()
        Me.cboInsideArea = New System.Windows.Forms.ComboBox()
        Me.cboOutsideArea = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.chkAutoAssignEntranceAreas = New System.Windows.Forms.CheckBox()
        Me.txtvalid_access_events = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtEventsPort = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.chkEnableUserPaging = New System.Windows.Forms.CheckBox()
        Me.nudPageSize = New System.Windows.Forms.NumericUpDown()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnTestConnect = New System.Windows.Forms.Button()
        Me.btnDefaults = New System.Windows.Forms.Button()
        Me.txtServerPort = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.txtServer = New System.Windows.Forms.TextBox()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.lblIdentifierTypeInstructions = New System.Windows.Forms.Label()
        Me.tcMappings = New System.Windows.Forms.TabControl()
        Me.tabSocketInterface = New System.Windows.Forms.TabPage()
        Me.flpSocketInterfaces = New System.Windows.Forms.FlowLayoutPanel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.chkSendSocketsToAccessPoints = New System.Windows.Forms.CheckBox()
        Me.btnAddSocketInterface = New System.Windows.Forms.Button()
        Me.tabPageIPBadge = New System.Windows.Forms.TabPage()
        Me.flpIPBadgeList = New System.Windows.Forms.FlowLayoutPanel()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.nudActivityTimeout = New System.Windows.Forms.NumericUpDown()
        Me.btnAddMapping = New System.Windows.Forms.Button()
        Me.tabIdentifierTypes = New System.Windows.Forms.TabPage()
        Me.ckbIdentifierTypes = New System.Windows.Forms.CheckedListBox()
        Me.tabEventSettings = New System.Windows.Forms.TabPage()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.chkProcessProfileUpdateEvents = New System.Windows.Forms.CheckBox()
        Me.chkDownloadPicturesInEvents = New System.Windows.Forms.CheckBox()
        Me.chkDeleteUserInBadgeDeleteEvents = New System.Windows.Forms.CheckBox()
        Me.chkProcessUsersInBadgeIssueEvents = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.lblEventFilterName = New System.Windows.Forms.Label()
        Me.chkEnableEventsFilter = New System.Windows.Forms.CheckBox()
        Me.txtEventFilter = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkEventsUserSearchWithName = New System.Windows.Forms.CheckBox()
        Me.chkUserEventFilter = New System.Windows.Forms.CheckBox()
        Me.nudMinsForModificationDateFilter = New System.Windows.Forms.NumericUpDown()
        Me.lblModificationRangeFilter = New System.Windows.Forms.Label()
        Me.nudUserSearchLimit = New System.Windows.Forms.NumericUpDown()
        Me.lblEventUserLimit = New System.Windows.Forms.Label()
        Me.cboUserEventFilter = New System.Windows.Forms.ComboBox()
        Me.tabEmployeeMappings = New System.Windows.Forms.TabPage()
        Me.ctlCustomUserFields = New DataManagerBase.ctlCustomFields()
        Me.tabVisitorMappings = New System.Windows.Forms.TabPage()
        Me.ctlCustomVisitorFields = New DataManagerBase.ctlCustomFields()
        Me.tabContractorMappings = New System.Windows.Forms.TabPage()
        Me.ctlCustomContractorFields = New DataManagerBase.ctlCustomFields()
        Me.pbMappings = New System.Windows.Forms.PictureBox()
        Me.chkUseIPBadge = New System.Windows.Forms.CheckBox()
        Me.chkUseSockets = New System.Windows.Forms.CheckBox()
        Me.chkIPBadgeFallback = New System.Windows.Forms.CheckBox()
        Me.chkPullContactPersons = New System.Windows.Forms.CheckBox()
        CType(Me.nudPageSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tcMappings.SuspendLayout()
        Me.tabSocketInterface.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.tabPageIPBadge.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        CType(Me.nudActivityTimeout, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabIdentifierTypes.SuspendLayout()
        Me.tabEventSettings.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.nudMinsForModificationDateFilter, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudUserSearchLimit, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabEmployeeMappings.SuspendLayout()
        Me.tabVisitorMappings.SuspendLayout()
        Me.tabContractorMappings.SuspendLayout()
        CType(Me.pbMappings, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Location = New System.Drawing.Point(0, 494)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(870, 67)
        Me.lblStatus.TabIndex = 44
        Me.lblStatus.Text = "Status"
        '
        'chkVerboseTCPInterface
        '
        Me.chkVerboseTCPInterface.AutoSize = True
        Me.chkVerboseTCPInterface.Location = New System.Drawing.Point(13, 373)
        Me.chkVerboseTCPInterface.Name = "chkVerboseTCPInterface"
        Me.chkVerboseTCPInterface.Size = New System.Drawing.Size(134, 17)
        Me.chkVerboseTCPInterface.TabIndex = 185
        Me.chkVerboseTCPInterface.Text = "TCP Interface Verbose"
        Me.chkVerboseTCPInterface.UseVisualStyleBackColor = True
        '
        'cboDefaultCardType
        '
        Me.cboDefaultCardType.FormattingEnabled = True
        Me.cboDefaultCardType.Location = New System.Drawing.Point(122, 335)
        Me.cboDefaultCardType.Name = "cboDefaultCardType"
        Me.cboDefaultCardType.Size = New System.Drawing.Size(167, 21)
        Me.cboDefaultCardType.TabIndex = 182
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(7, 331)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(111, 26)
        Me.Label8.TabIndex = 181
        Me.Label8.Text = "Default Identifier Type" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " for Unknown Cards:"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'chkDebugData
        '
        Me.chkDebugData.AutoSize = True
        Me.chkDebugData.Location = New System.Drawing.Point(166, 373)
        Me.chkDebugData.Name = "chkDebugData"
        Me.chkDebugData.Size = New System.Drawing.Size(118, 17)
        Me.chkDebugData.TabIndex = 180
        Me.chkDebugData.Text = "SOAP Verbose Log"
        Me.chkDebugData.UseVisualStyleBackColor = True
        '
        'cboInsideArea
        '
        Me.cboInsideArea.FormattingEnabled = True
        Me.cboInsideArea.Location = New System.Drawing.Point(85, 273)
        Me.cboInsideArea.Name = "cboInsideArea"
        Me.cboInsideArea.Size = New System.Drawing.Size(204, 21)
        Me.cboInsideArea.TabIndex = 179
        '
        'cboOutsideArea
        '
        Me.cboOutsideArea.FormattingEnabled = True
        Me.cboOutsideArea.Location = New System.Drawing.Point(85, 247)
        Me.cboOutsideArea.Name = "cboOutsideArea"
        Me.cboOutsideArea.Size = New System.Drawing.Size(204, 21)
        Me.cboOutsideArea.TabIndex = 178
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(7, 277)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(66, 13)
        Me.Label6.TabIndex = 177
        Me.Label6.Text = "Inside Area: "
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(7, 251)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(74, 13)
        Me.Label5.TabIndex = 176
        Me.Label5.Text = "Outside Area: "
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'chkAutoAssignEntranceAreas
        '
        Me.chkAutoAssignEntranceAreas.AutoSize = True
        Me.chkAutoAssignEntranceAreas.Checked = True
        Me.chkAutoAssignEntranceAreas.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAutoAssignEntranceAreas.Location = New System.Drawing.Point(85, 225)
        Me.chkAutoAssignEntranceAreas.Name = "chkAutoAssignEntranceAreas"
        Me.chkAutoAssignEntranceAreas.Size = New System.Drawing.Size(155, 17)
        Me.chkAutoAssignEntranceAreas.TabIndex = 175
        Me.chkAutoAssignEntranceAreas.Text = "Auto Assign Areas to Doors"
        Me.chkAutoAssignEntranceAreas.UseVisualStyleBackColor = True
        '
        'txtvalid_access_events
        '
        Me.txtvalid_access_events.Location = New System.Drawing.Point(85, 146)
        Me.txtvalid_access_events.Name = "txtvalid_access_events"
        Me.txtvalid_access_events.Size = New System.Drawing.Size(209, 20)
        Me.txtvalid_access_events.TabIndex = 173
        Me.txtvalid_access_events.Text = "1015"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(9, 150)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(70, 13)
        Me.Label4.TabIndex = 174
        Me.Label4.Text = "APB Events: "
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtEventsPort
        '
        Me.txtEventsPort.Location = New System.Drawing.Point(85, 120)
        Me.txtEventsPort.Name = "txtEventsPort"
        Me.txtEventsPort.Size = New System.Drawing.Size(209, 20)
        Me.txtEventsPort.TabIndex = 171
        Me.txtEventsPort.Text = "8035"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(10, 124)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(69, 13)
        Me.Label3.TabIndex = 172
        Me.Label3.Text = "Socket Port: "
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(20, 196)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(55, 13)
        Me.Label2.TabIndex = 170
        Me.Label2.Text = "Page Size"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'chkEnableUserPaging
        '
        Me.chkEnableUserPaging.AutoSize = True
        Me.chkEnableUserPaging.Checked = True
        Me.chkEnableUserPaging.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEnableUserPaging.Location = New System.Drawing.Point(85, 172)
        Me.chkEnableUserPaging.Name = "chkEnableUserPaging"
        Me.chkEnableUserPaging.Size = New System.Drawing.Size(120, 17)
        Me.chkEnableUserPaging.TabIndex = 169
        Me.chkEnableUserPaging.Text = "Enable User Paging"
        Me.chkEnableUserPaging.UseVisualStyleBackColor = True
        '
        'nudPageSize
        '
        Me.nudPageSize.Location = New System.Drawing.Point(85, 195)
        Me.nudPageSize.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudPageSize.Name = "nudPageSize"
        Me.nudPageSize.Size = New System.Drawing.Size(95, 20)
        Me.nudPageSize.TabIndex = 168
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(174, 456)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(103, 33)
        Me.btnOK.TabIndex = 163
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnect.Location = New System.Drawing.Point(10, 456)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(87, 33)
        Me.btnTestConnect.TabIndex = 161
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.Location = New System.Drawing.Point(103, 456)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(63, 33)
        Me.btnDefaults.TabIndex = 162
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'txtServerPort
        '
        Me.txtServerPort.Location = New System.Drawing.Point(85, 42)
        Me.txtServerPort.Name = "txtServerPort"
        Me.txtServerPort.Size = New System.Drawing.Size(209, 20)
        Me.txtServerPort.TabIndex = 158
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(47, 46)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(32, 13)
        Me.Label1.TabIndex = 167
        Me.Label1.Text = "Port: "
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(85, 94)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(209, 20)
        Me.txtPassword.TabIndex = 160
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(85, 68)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(209, 20)
        Me.txtUserName.TabIndex = 159
        '
        'txtServer
        '
        Me.txtServer.Location = New System.Drawing.Point(85, 16)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(209, 20)
        Me.txtServer.TabIndex = 157
        '
        'lblUser
        '
        Me.lblUser.AutoSize = True
        Me.lblUser.Location = New System.Drawing.Point(44, 69)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(35, 13)
        Me.lblUser.TabIndex = 164
        Me.lblUser.Text = "User: "
        Me.lblUser.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(20, 96)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(59, 13)
        Me.lblPassword.TabIndex = 165
        Me.lblPassword.Text = "Password: "
        Me.lblPassword.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblServer
        '
        Me.lblServer.AutoSize = True
        Me.lblServer.Location = New System.Drawing.Point(35, 20)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(44, 13)
        Me.lblServer.TabIndex = 166
        Me.lblServer.Text = "Server: "
        Me.lblServer.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblIdentifierTypeInstructions
        '
        Me.lblIdentifierTypeInstructions.AutoSize = True
        Me.lblIdentifierTypeInstructions.Location = New System.Drawing.Point(159, 9)
        Me.lblIdentifierTypeInstructions.Name = "lblIdentifierTypeInstructions"
        Me.lblIdentifierTypeInstructions.Size = New System.Drawing.Size(278, 26)
        Me.lblIdentifierTypeInstructions.TabIndex = 196
        Me.lblIdentifierTypeInstructions.Text = "Click this text to see the prefix mappings for the identifier " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "types or f" & _
    "ind them in the accesspoint descriptions manual."
        '
        'tcMappings
        '
        Me.tcMappings.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tcMappings.Controls.Add(Me.tabSocketInterface)
        Me.tcMappings.Controls.Add(Me.tabPageIPBadge)
        Me.tcMappings.Controls.Add(Me.tabIdentifierTypes)
        Me.tcMappings.Controls.Add(Me.tabEventSettings)
        Me.tcMappings.Controls.Add(Me.tabEmployeeMappings)
        Me.tcMappings.Controls.Add(Me.tabVisitorMappings)
        Me.tcMappings.Controls.Add(Me.tabContractorMappings)
        Me.tcMappings.Location = New System.Drawing.Point(315, 12)
        Me.tcMappings.Name = "tcMappings"
        Me.tcMappings.SelectedIndex = 0
        Me.tcMappings.Size = New System.Drawing.Size(555, 479)
        Me.tcMappings.TabIndex = 197
        '
        'tabSocketInterface
        '
        Me.tabSocketInterface.Controls.Add(Me.flpSocketInterfaces)
        Me.tabSocketInterface.Controls.Add(Me.Panel1)
        Me.tabSocketInterface.Location = New System.Drawing.Point(4, 22)
        Me.tabSocketInterface.Name = "tabSocketInterface"
        Me.tabSocketInterface.Padding = New System.Windows.Forms.Padding(3)
        Me.tabSocketInterface.Size = New System.Drawing.Size(547, 453)
        Me.tabSocketInterface.TabIndex = 5
        Me.tabSocketInterface.Text = "Socket Interface"
        Me.tabSocketInterface.UseVisualStyleBackColor = True
        '
        'flpSocketInterfaces
        '
        Me.flpSocketInterfaces.AutoScroll = True
        Me.flpSocketInterfaces.Dock = System.Windows.Forms.DockStyle.Fill
        Me.flpSocketInterfaces.Location = New System.Drawing.Point(3, 54)
        Me.flpSocketInterfaces.Name = "flpSocketInterfaces"
        Me.flpSocketInterfaces.Size = New System.Drawing.Size(541, 396)
        Me.flpSocketInterfaces.TabIndex = 18
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.chkSendSocketsToAccessPoints)
        Me.Panel1.Controls.Add(Me.btnAddSocketInterface)
        Me.Panel1.Controls.Add(Me.lblIdentifierTypeInstructions)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(3, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(541, 51)
        Me.Panel1.TabIndex = 17
        '
        'chkSendSocketsToAccessPoints
        '
        Me.chkSendSocketsToAccessPoints.AutoSize = True
        Me.chkSendSocketsToAccessPoints.Location = New System.Drawing.Point(443, 13)
        Me.chkSendSocketsToAccessPoints.Name = "chkSendSocketsToAccessPoints"
        Me.chkSendSocketsToAccessPoints.Size = New System.Drawing.Size(93, 30)
        Me.chkSendSocketsToAccessPoints.TabIndex = 197
        Me.chkSendSocketsToAccessPoints.Text = "Send to" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Access Points"
        Me.chkSendSocketsToAccessPoints.UseVisualStyleBackColor = True
        '
        'btnAddSocketInterface
        '
        Me.btnAddSocketInterface.Location = New System.Drawing.Point(3, 9)
        Me.btnAddSocketInterface.Name = "btnAddSocketInterface"
        Me.btnAddSocketInterface.Size = New System.Drawing.Size(150, 23)
        Me.btnAddSocketInterface.TabIndex = 0
        Me.btnAddSocketInterface.Text = "Add Socket Interface"
        Me.btnAddSocketInterface.UseVisualStyleBackColor = True
        '
        'tabPageIPBadge
        '
        Me.tabPageIPBadge.Controls.Add(Me.flpIPBadgeList)
        Me.tabPageIPBadge.Controls.Add(Me.pnlTop)
        Me.tabPageIPBadge.Location = New System.Drawing.Point(4, 22)
        Me.tabPageIPBadge.Name = "tabPageIPBadge"
        Me.tabPageIPBadge.Padding = New System.Windows.Forms.Padding(3)
        Me.tabPageIPBadge.Size = New System.Drawing.Size(547, 453)
        Me.tabPageIPBadge.TabIndex = 3
        Me.tabPageIPBadge.Text = "IP Badge Mappings"
        Me.tabPageIPBadge.UseVisualStyleBackColor = True
        '
        'flpIPBadgeList
        '
        Me.flpIPBadgeList.AutoScroll = True
        Me.flpIPBadgeList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.flpIPBadgeList.Location = New System.Drawing.Point(3, 35)
        Me.flpIPBadgeList.Name = "flpIPBadgeList"
        Me.flpIPBadgeList.Size = New System.Drawing.Size(541, 415)
        Me.flpIPBadgeList.TabIndex = 17
        '
        'pnlTop
        '
        Me.pnlTop.Controls.Add(Me.Label7)
        Me.pnlTop.Controls.Add(Me.nudActivityTimeout)
        Me.pnlTop.Controls.Add(Me.btnAddMapping)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(3, 3)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(541, 32)
        Me.pnlTop.TabIndex = 16
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(174, 10)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(128, 13)
        Me.Label7.TabIndex = 51
        Me.Label7.Text = "Activity Timeout(seconds)"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'nudActivityTimeout
        '
        Me.nudActivityTimeout.Location = New System.Drawing.Point(308, 6)
        Me.nudActivityTimeout.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.nudActivityTimeout.Name = "nudActivityTimeout"
        Me.nudActivityTimeout.Size = New System.Drawing.Size(76, 20)
        Me.nudActivityTimeout.TabIndex = 50
        Me.nudActivityTimeout.Value = New Decimal(New Integer() {600, 0, 0, 0})
        '
        'btnAddMapping
        '
        Me.btnAddMapping.Location = New System.Drawing.Point(3, 5)
        Me.btnAddMapping.Name = "btnAddMapping"
        Me.btnAddMapping.Size = New System.Drawing.Size(150, 23)
        Me.btnAddMapping.TabIndex = 0
        Me.btnAddMapping.Text = "Add ipBadge Mapping"
        Me.btnAddMapping.UseVisualStyleBackColor = True
        '
        'tabIdentifierTypes
        '
        Me.tabIdentifierTypes.Controls.Add(Me.ckbIdentifierTypes)
        Me.tabIdentifierTypes.Location = New System.Drawing.Point(4, 22)
        Me.tabIdentifierTypes.Name = "tabIdentifierTypes"
        Me.tabIdentifierTypes.Size = New System.Drawing.Size(547, 453)
        Me.tabIdentifierTypes.TabIndex = 4
        Me.tabIdentifierTypes.Text = "Idenifier Types"
        Me.tabIdentifierTypes.UseVisualStyleBackColor = True
        '
        'ckbIdentifierTypes
        '
        Me.ckbIdentifierTypes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ckbIdentifierTypes.FormattingEnabled = True
        Me.ckbIdentifierTypes.Location = New System.Drawing.Point(0, 0)
        Me.ckbIdentifierTypes.Name = "ckbIdentifierTypes"
        Me.ckbIdentifierTypes.Size = New System.Drawing.Size(547, 453)
        Me.ckbIdentifierTypes.TabIndex = 3
        '
        'tabEventSettings
        '
        Me.tabEventSettings.Controls.Add(Me.GroupBox3)
        Me.tabEventSettings.Controls.Add(Me.GroupBox2)
        Me.tabEventSettings.Controls.Add(Me.GroupBox1)
        Me.tabEventSettings.Location = New System.Drawing.Point(4, 22)
        Me.tabEventSettings.Name = "tabEventSettings"
        Me.tabEventSettings.Size = New System.Drawing.Size(547, 453)
        Me.tabEventSettings.TabIndex = 6
        Me.tabEventSettings.Text = "Event Settings"
        Me.tabEventSettings.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.chkProcessProfileUpdateEvents)
        Me.GroupBox3.Controls.Add(Me.chkDownloadPicturesInEvents)
        Me.GroupBox3.Controls.Add(Me.chkProcessUsersInBadgeIssueEvents)
        Me.GroupBox3.Location = New System.Drawing.Point(10, 266)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(360, 90)
        Me.GroupBox3.TabIndex = 219
        Me.GroupBox3.TabStop = False
        '
        'chkProcessProfileUpdateEvents
        '
        Me.chkProcessProfileUpdateEvents.AutoSize = True
        Me.chkProcessProfileUpdateEvents.Location = New System.Drawing.Point(6, 14)
        Me.chkProcessProfileUpdateEvents.Name = "chkProcessProfileUpdateEvents"
        Me.chkProcessProfileUpdateEvents.Size = New System.Drawing.Size(170, 17)
        Me.chkProcessProfileUpdateEvents.TabIndex = 212
        Me.chkProcessProfileUpdateEvents.Text = "Process Profile Update Events"
        Me.chkProcessProfileUpdateEvents.UseVisualStyleBackColor = True
        '
        'chkDownloadPicturesInEvents
        '
        Me.chkDownloadPicturesInEvents.AutoSize = True
        Me.chkDownloadPicturesInEvents.Location = New System.Drawing.Point(6, 37)
        Me.chkDownloadPicturesInEvents.Name = "chkDownloadPicturesInEvents"
        Me.chkDownloadPicturesInEvents.Size = New System.Drawing.Size(187, 17)
        Me.chkDownloadPicturesInEvents.TabIndex = 203
        Me.chkDownloadPicturesInEvents.Text = "Download Pictures in User Events"
        Me.chkDownloadPicturesInEvents.UseVisualStyleBackColor = True
        '
        'chkDeleteUserInBadgeDeleteEvents
        '
        Me.chkDeleteUserInBadgeDeleteEvents.AutoSize = True
        Me.chkDeleteUserInBadgeDeleteEvents.Location = New System.Drawing.Point(6, 124)
        Me.chkDeleteUserInBadgeDeleteEvents.Name = "chkDeleteUserInBadgeDeleteEvents"
        Me.chkDeleteUserInBadgeDeleteEvents.Size = New System.Drawing.Size(226, 17)
        Me.chkDeleteUserInBadgeDeleteEvents.TabIndex = 215
        Me.chkDeleteUserInBadgeDeleteEvents.Text = "Delete Users Only in Badge Delete Events"
        Me.chkDeleteUserInBadgeDeleteEvents.UseVisualStyleBackColor = True
        '
        'chkProcessUsersInBadgeIssueEvents
        '
        Me.chkProcessUsersInBadgeIssueEvents.AutoSize = True
        Me.chkProcessUsersInBadgeIssueEvents.Location = New System.Drawing.Point(6, 60)
        Me.chkProcessUsersInBadgeIssueEvents.Name = "chkProcessUsersInBadgeIssueEvents"
        Me.chkProcessUsersInBadgeIssueEvents.Size = New System.Drawing.Size(203, 17)
        Me.chkProcessUsersInBadgeIssueEvents.TabIndex = 204
        Me.chkProcessUsersInBadgeIssueEvents.Text = "Process Users in Badge Issue Events"
        Me.chkProcessUsersInBadgeIssueEvents.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.lblEventFilterName)
        Me.GroupBox2.Controls.Add(Me.chkEnableEventsFilter)
        Me.GroupBox2.Controls.Add(Me.txtEventFilter)
        Me.GroupBox2.Location = New System.Drawing.Point(10, 12)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(360, 80)
        Me.GroupBox2.TabIndex = 218
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Event Filter"
        '
        'lblEventFilterName
        '
        Me.lblEventFilterName.AutoSize = True
        Me.lblEventFilterName.Location = New System.Drawing.Point(7, 45)
        Me.lblEventFilterName.Name = "lblEventFilterName"
        Me.lblEventFilterName.Size = New System.Drawing.Size(66, 13)
        Me.lblEventFilterName.TabIndex = 208
        Me.lblEventFilterName.Text = "Filter Name: "
        Me.lblEventFilterName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'chkEnableEventsFilter
        '
        Me.chkEnableEventsFilter.AutoSize = True
        Me.chkEnableEventsFilter.Location = New System.Drawing.Point(10, 19)
        Me.chkEnableEventsFilter.Name = "chkEnableEventsFilter"
        Me.chkEnableEventsFilter.Size = New System.Drawing.Size(120, 17)
        Me.chkEnableEventsFilter.TabIndex = 206
        Me.chkEnableEventsFilter.Text = "Enable Events Filter"
        Me.chkEnableEventsFilter.UseVisualStyleBackColor = True
        '
        'txtEventFilter
        '
        Me.txtEventFilter.Location = New System.Drawing.Point(79, 42)
        Me.txtEventFilter.Name = "txtEventFilter"
        Me.txtEventFilter.Size = New System.Drawing.Size(151, 20)
        Me.txtEventFilter.TabIndex = 207
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkEventsUserSearchWithName)
        Me.GroupBox1.Controls.Add(Me.chkUserEventFilter)
        Me.GroupBox1.Controls.Add(Me.chkDeleteUserInBadgeDeleteEvents)
        Me.GroupBox1.Controls.Add(Me.nudMinsForModificationDateFilter)
        Me.GroupBox1.Controls.Add(Me.lblModificationRangeFilter)
        Me.GroupBox1.Controls.Add(Me.nudUserSearchLimit)
        Me.GroupBox1.Controls.Add(Me.lblEventUserLimit)
        Me.GroupBox1.Controls.Add(Me.cboUserEventFilter)
        Me.GroupBox1.Location = New System.Drawing.Point(10, 98)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(360, 158)
        Me.GroupBox1.TabIndex = 217
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "User Search"
        '
        'chkEventsUserSearchWithName
        '
        Me.chkEventsUserSearchWithName.AutoSize = True
        Me.chkEventsUserSearchWithName.Checked = True
        Me.chkEventsUserSearchWithName.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEventsUserSearchWithName.Location = New System.Drawing.Point(6, 19)
        Me.chkEventsUserSearchWithName.Name = "chkEventsUserSearchWithName"
        Me.chkEventsUserSearchWithName.Size = New System.Drawing.Size(174, 17)
        Me.chkEventsUserSearchWithName.TabIndex = 216
        Me.chkEventsUserSearchWithName.Text = "Enable User Search with Name"
        Me.chkEventsUserSearchWithName.UseVisualStyleBackColor = True
        '
        'chkUserEventFilter
        '
        Me.chkUserEventFilter.AutoSize = True
        Me.chkUserEventFilter.Location = New System.Drawing.Point(7, 44)
        Me.chkUserEventFilter.Name = "chkUserEventFilter"
        Me.chkUserEventFilter.Size = New System.Drawing.Size(160, 17)
        Me.chkUserEventFilter.TabIndex = 209
        Me.chkUserEventFilter.Text = "Enable User Filter for Events"
        Me.chkUserEventFilter.UseVisualStyleBackColor = True
        '
        'nudMinsForModificationDateFilter
        '
        Me.nudMinsForModificationDateFilter.Location = New System.Drawing.Point(204, 96)
        Me.nudMinsForModificationDateFilter.Name = "nudMinsForModificationDateFilter"
        Me.nudMinsForModificationDateFilter.Size = New System.Drawing.Size(95, 20)
        Me.nudMinsForModificationDateFilter.TabIndex = 213
        '
        'lblModificationRangeFilter
        '
        Me.lblModificationRangeFilter.AutoSize = True
        Me.lblModificationRangeFilter.Location = New System.Drawing.Point(3, 98)
        Me.lblModificationRangeFilter.Name = "lblModificationRangeFilter"
        Me.lblModificationRangeFilter.Size = New System.Drawing.Size(170, 13)
        Me.lblModificationRangeFilter.TabIndex = 214
        Me.lblModificationRangeFilter.Text = "Modification Range Filter (Minutes)"
        Me.lblModificationRangeFilter.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'nudUserSearchLimit
        '
        Me.nudUserSearchLimit.Location = New System.Drawing.Point(204, 70)
        Me.nudUserSearchLimit.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudUserSearchLimit.Name = "nudUserSearchLimit"
        Me.nudUserSearchLimit.Size = New System.Drawing.Size(95, 20)
        Me.nudUserSearchLimit.TabIndex = 201
        '
        'lblEventUserLimit
        '
        Me.lblEventUserLimit.AutoSize = True
        Me.lblEventUserLimit.Location = New System.Drawing.Point(4, 72)
        Me.lblEventUserLimit.Name = "lblEventUserLimit"
        Me.lblEventUserLimit.Size = New System.Drawing.Size(126, 13)
        Me.lblEventUserLimit.TabIndex = 202
        Me.lblEventUserLimit.Text = "Events User Search Limit"
        Me.lblEventUserLimit.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cboUserEventFilter
        '
        Me.cboUserEventFilter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboUserEventFilter.FormattingEnabled = True
        Me.cboUserEventFilter.Items.AddRange(New Object() {"Visitor", "Employee", "Contractor"})
        Me.cboUserEventFilter.Location = New System.Drawing.Point(204, 43)
        Me.cboUserEventFilter.Name = "cboUserEventFilter"
        Me.cboUserEventFilter.Size = New System.Drawing.Size(95, 21)
        Me.cboUserEventFilter.TabIndex = 211
        '
        'tabEmployeeMappings
        '
        Me.tabEmployeeMappings.Controls.Add(Me.ctlCustomUserFields)
        Me.tabEmployeeMappings.Location = New System.Drawing.Point(4, 22)
        Me.tabEmployeeMappings.Name = "tabEmployeeMappings"
        Me.tabEmployeeMappings.Padding = New System.Windows.Forms.Padding(3)
        Me.tabEmployeeMappings.Size = New System.Drawing.Size(547, 453)
        Me.tabEmployeeMappings.TabIndex = 0
        Me.tabEmployeeMappings.Text = "Employee"
        Me.tabEmployeeMappings.UseVisualStyleBackColor = True
        '
        'ctlCustomUserFields
        '
        Me.ctlCustomUserFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlCustomUserFields.Location = New System.Drawing.Point(3, 3)
        Me.ctlCustomUserFields.Name = "ctlCustomUserFields"
        Me.ctlCustomUserFields.Size = New System.Drawing.Size(541, 447)
        Me.ctlCustomUserFields.TabIndex = 131
        '
        'tabVisitorMappings
        '
        Me.tabVisitorMappings.Controls.Add(Me.ctlCustomVisitorFields)
        Me.tabVisitorMappings.Location = New System.Drawing.Point(4, 22)
        Me.tabVisitorMappings.Name = "tabVisitorMappings"
        Me.tabVisitorMappings.Padding = New System.Windows.Forms.Padding(3)
        Me.tabVisitorMappings.Size = New System.Drawing.Size(547, 453)
        Me.tabVisitorMappings.TabIndex = 1
        Me.tabVisitorMappings.Text = "Visitor"
        Me.tabVisitorMappings.UseVisualStyleBackColor = True
        '
        'ctlCustomVisitorFields
        '
        Me.ctlCustomVisitorFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlCustomVisitorFields.Location = New System.Drawing.Point(3, 3)
        Me.ctlCustomVisitorFields.Name = "ctlCustomVisitorFields"
        Me.ctlCustomVisitorFields.Size = New System.Drawing.Size(541, 447)
        Me.ctlCustomVisitorFields.TabIndex = 132
        '
        'tabContractorMappings
        '
        Me.tabContractorMappings.Controls.Add(Me.ctlCustomContractorFields)
        Me.tabContractorMappings.Location = New System.Drawing.Point(4, 22)
        Me.tabContractorMappings.Name = "tabContractorMappings"
        Me.tabContractorMappings.Padding = New System.Windows.Forms.Padding(3)
        Me.tabContractorMappings.Size = New System.Drawing.Size(547, 453)
        Me.tabContractorMappings.TabIndex = 2
        Me.tabContractorMappings.Text = "Contractor"
        Me.tabContractorMappings.UseVisualStyleBackColor = True
        '
        'ctlCustomContractorFields
        '
        Me.ctlCustomContractorFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlCustomContractorFields.Location = New System.Drawing.Point(3, 3)
        Me.ctlCustomContractorFields.Name = "ctlCustomContractorFields"
        Me.ctlCustomContractorFields.Size = New System.Drawing.Size(541, 447)
        Me.ctlCustomContractorFields.TabIndex = 132
        '
        'pbMappings
        '
        Me.pbMappings.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbMappings.BackgroundImage = My.Resources.Resources.identifier_types
        Me.pbMappings.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pbMappings.Location = New System.Drawing.Point(231, 389)
        Me.pbMappings.Name = "pbMappings"
        Me.pbMappings.Size = New System.Drawing.Size(90, 70)
        Me.pbMappings.TabIndex = 184
        Me.pbMappings.TabStop = False
        Me.pbMappings.Visible = False
        '
        'chkUseIPBadge
        '
        Me.chkUseIPBadge.AutoSize = True
        Me.chkUseIPBadge.Location = New System.Drawing.Point(13, 396)
        Me.chkUseIPBadge.Name = "chkUseIPBadge"
        Me.chkUseIPBadge.Size = New System.Drawing.Size(147, 17)
        Me.chkUseIPBadge.TabIndex = 198
        Me.chkUseIPBadge.Text = "Use IPBadge for Activites"
        Me.chkUseIPBadge.UseVisualStyleBackColor = True
        '
        'chkUseSockets
        '
        Me.chkUseSockets.AutoSize = True
        Me.chkUseSockets.Location = New System.Drawing.Point(166, 396)
        Me.chkUseSockets.Name = "chkUseSockets"
        Me.chkUseSockets.Size = New System.Drawing.Size(145, 17)
        Me.chkUseSockets.TabIndex = 199
        Me.chkUseSockets.Text = "Use Sockets for Activites"
        Me.chkUseSockets.UseVisualStyleBackColor = True
        '
        'chkIPBadgeFallback
        '
        Me.chkIPBadgeFallback.AutoSize = True
        Me.chkIPBadgeFallback.Checked = True
        Me.chkIPBadgeFallback.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkIPBadgeFallback.Location = New System.Drawing.Point(13, 419)
        Me.chkIPBadgeFallback.Name = "chkIPBadgeFallback"
        Me.chkIPBadgeFallback.Size = New System.Drawing.Size(208, 17)
        Me.chkIPBadgeFallback.TabIndex = 200
        Me.chkIPBadgeFallback.Text = "IPBadge Fall Back to Socket Interface"
        Me.chkIPBadgeFallback.UseVisualStyleBackColor = True
        '
        'chkPullContactPersons
        '
        Me.chkPullContactPersons.AutoSize = True
        Me.chkPullContactPersons.Location = New System.Drawing.Point(85, 300)
        Me.chkPullContactPersons.Name = "chkPullContactPersons"
        Me.chkPullContactPersons.Size = New System.Drawing.Size(164, 17)
        Me.chkPullContactPersons.TabIndex = 205
        Me.chkPullContactPersons.Text = "Pull Contact Person for Users"
        Me.chkPullContactPersons.UseVisualStyleBackColor = True
        '
        'frmAeosDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(870, 561)
        Me.Controls.Add(Me.chkPullContactPersons)
        Me.Controls.Add(Me.chkIPBadgeFallback)
        Me.Controls.Add(Me.chkUseSockets)
        Me.Controls.Add(Me.chkUseIPBadge)
        Me.Controls.Add(Me.tcMappings)
        Me.Controls.Add(Me.chkVerboseTCPInterface)
        Me.Controls.Add(Me.cboDefaultCardType)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.chkDebugData)
        Me.Controls.Add(Me.cboInsideArea)
        Me.Controls.Add(Me.cboOutsideArea)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.chkAutoAssignEntranceAreas)
        Me.Controls.Add(Me.txtvalid_access_events)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtEventsPort)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.chkEnableUserPaging)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnTestConnect)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.txtServerPort)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.txtUserName)
        Me.Controls.Add(Me.txtServer)
        Me.Controls.Add(Me.lblUser)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.lblServer)
        Me.Controls.Add(Me.pbMappings)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.nudPageSize)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(860, 600)
        Me.Name = "frmAeosDataManager"
        Me.Text = "Nedap AEOS Data Manager"
        CType(Me.nudPageSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tcMappings.ResumeLayout(False)
        Me.tabSocketInterface.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.tabPageIPBadge.ResumeLayout(False)
        Me.pnlTop.ResumeLayout(False)
        Me.pnlTop.PerformLayout()
        CType(Me.nudActivityTimeout, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabIdentifierTypes.ResumeLayout(False)
        Me.tabEventSettings.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.nudMinsForModificationDateFilter, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudUserSearchLimit, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabEmployeeMappings.ResumeLayout(False)
        Me.tabVisitorMappings.ResumeLayout(False)
        Me.tabContractorMappings.ResumeLayout(False)
        CType(Me.pbMappings, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblStatus As Label
    Friend WithEvents chkVerboseTCPInterface As CheckBox
    Friend WithEvents cboDefaultCardType As ComboBox
    Private WithEvents Label8 As Label
    Friend WithEvents chkDebugData As CheckBox
    Friend WithEvents cboInsideArea As ComboBox
    Friend WithEvents cboOutsideArea As ComboBox
    Private WithEvents Label6 As Label
    Private WithEvents Label5 As Label
    Friend WithEvents chkAutoAssignEntranceAreas As CheckBox
    Private WithEvents txtvalid_access_events As TextBox
    Private WithEvents Label4 As Label
    Private WithEvents txtEventsPort As TextBox
    Private WithEvents Label3 As Label
    Private WithEvents Label2 As Label
    Friend WithEvents chkEnableUserPaging As CheckBox
    Friend WithEvents nudPageSize As NumericUpDown
    Friend WithEvents btnOK As Button
    Friend WithEvents btnTestConnect As Button
    Friend WithEvents btnDefaults As Button
    Private WithEvents txtServerPort As TextBox
    Private WithEvents Label1 As Label
    Private WithEvents txtPassword As TextBox
    Private WithEvents txtUserName As TextBox
    Private WithEvents txtServer As TextBox
    Private WithEvents lblUser As Label
    Private WithEvents lblPassword As Label
    Private WithEvents lblServer As Label
    Friend WithEvents pbMappings As PictureBox
    Friend WithEvents lblIdentifierTypeInstructions As Label
    Friend WithEvents tcMappings As TabControl
    Friend WithEvents tabPageIPBadge As TabPage
    Public WithEvents flpIPBadgeList As FlowLayoutPanel
    Friend WithEvents pnlTop As Panel
    Private WithEvents Label7 As Label
    Friend WithEvents nudActivityTimeout As NumericUpDown
    Friend WithEvents btnAddMapping As Button
    Friend WithEvents tabIdentifierTypes As TabPage
    Friend WithEvents tabEmployeeMappings As TabPage
    Friend WithEvents ctlCustomUserFields As DataManagerBase.ctlCustomFields
    Friend WithEvents tabVisitorMappings As TabPage
    Friend WithEvents ctlCustomVisitorFields As DataManagerBase.ctlCustomFields
    Friend WithEvents tabContractorMappings As TabPage
    Friend WithEvents ctlCustomContractorFields As DataManagerBase.ctlCustomFields
    Friend WithEvents tabSocketInterface As TabPage
    Friend WithEvents Panel1 As Panel
    Friend WithEvents btnAddSocketInterface As Button
    Public WithEvents flpSocketInterfaces As FlowLayoutPanel
    Friend WithEvents chkUseIPBadge As CheckBox
    Friend WithEvents chkUseSockets As CheckBox
    Friend WithEvents chkIPBadgeFallback As CheckBox
    Friend WithEvents ckbIdentifierTypes As CheckedListBox
    Private WithEvents lblEventUserLimit As Label
    Friend WithEvents nudUserSearchLimit As NumericUpDown
    Friend WithEvents chkDownloadPicturesInEvents As CheckBox
    Friend WithEvents chkSendSocketsToAccessPoints As CheckBox
    Friend WithEvents chkProcessUsersInBadgeIssueEvents As CheckBox
    Friend WithEvents chkPullContactPersons As CheckBox
    Friend WithEvents chkEnableEventsFilter As CheckBox
    Private WithEvents txtEventFilter As TextBox
    Friend WithEvents chkUserEventFilter As CheckBox
    Friend WithEvents cboUserEventFilter As ComboBox
    Friend WithEvents chkProcessProfileUpdateEvents As CheckBox
    Private WithEvents lblModificationRangeFilter As Label
    Friend WithEvents nudMinsForModificationDateFilter As NumericUpDown
    Friend WithEvents chkDeleteUserInBadgeDeleteEvents As CheckBox
    Friend WithEvents tabEventSettings As TabPage
    Friend WithEvents chkEventsUserSearchWithName As CheckBox
    Friend WithEvents GroupBox2 As GroupBox
    Private WithEvents lblEventFilterName As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents GroupBox3 As GroupBox
End Class
