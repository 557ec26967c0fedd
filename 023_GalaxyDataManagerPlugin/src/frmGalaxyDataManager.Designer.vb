<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGalaxyDataManager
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
    Me.Label1 = New System.Windows.Forms.Label()
    Me.txtDBConnectionString = New System.Windows.Forms.TextBox()
    Me.dgvData = New System.Windows.Forms.DataGridView()
    Me.txtServiceLocation = New System.Windows.Forms.TextBox()
    Me.Label2 = New System.Windows.Forms.Label()
    Me.btnServiceConnect = New System.Windows.Forms.Button()
    Me.btnTestGettingCardholders = New System.Windows.Forms.Button()
    Me.lblStatus = New System.Windows.Forms.Label()
    Me.btnSetAndTestConnString = New System.Windows.Forms.Button()
    Me.nudLimit = New System.Windows.Forms.NumericUpDown()
    Me.Label3 = New System.Windows.Forms.Label()
    Me.TabControl1 = New System.Windows.Forms.TabControl()
    Me.tabSetup = New System.Windows.Forms.TabPage()
    Me.lblUsersPerQuery = New System.Windows.Forms.Label()
    Me.nudPicturesPerQuery = New System.Windows.Forms.NumericUpDown()
    Me.GroupBox2 = New System.Windows.Forms.GroupBox()
    Me.chkPullUsersBackFromGalaxy = New System.Windows.Forms.CheckBox()
    Me.lblUserCommonId = New System.Windows.Forms.Label()
    Me.cboUserCommonID = New System.Windows.Forms.ComboBox()
    Me.chkIsMaster = New System.Windows.Forms.CheckBox()
    Me.GroupBox1 = New System.Windows.Forms.GroupBox()
    Me.chkShowPassword = New System.Windows.Forms.CheckBox()
    Me.Label9 = New System.Windows.Forms.Label()
    Me.txtDomain = New System.Windows.Forms.TextBox()
    Me.Label8 = New System.Windows.Forms.Label()
    Me.txtPassword = New System.Windows.Forms.TextBox()
    Me.Label7 = New System.Windows.Forms.Label()
    Me.txtUsername = New System.Windows.Forms.TextBox()
    Me.btnDefaults = New System.Windows.Forms.Button()
    Me.btnOK = New System.Windows.Forms.Button()
    Me.btnTestConnect = New System.Windows.Forms.Button()
    Me.tabDataSetup = New System.Windows.Forms.TabPage()
    Me.Label6 = New System.Windows.Forms.Label()
    Me.btnFillFromAPI = New System.Windows.Forms.Button()
    Me.clbReaderTypes = New System.Windows.Forms.CheckedListBox()
    Me.txtReaderTypeIDs = New System.Windows.Forms.TextBox()
    Me.Label5 = New System.Windows.Forms.Label()
    Me.tabTestData = New System.Windows.Forms.TabPage()
    Me.pnlDataHeader = New System.Windows.Forms.Panel()
    Me.txtLastModified = New System.Windows.Forms.TextBox()
    Me.Label4 = New System.Windows.Forms.Label()
    Me.cboAPICall = New System.Windows.Forms.ComboBox()
    Me.btnUploadTestData = New System.Windows.Forms.Button()
    Me.Label11 = New System.Windows.Forms.Label()
    Me.cboUDFAccessField = New System.Windows.Forms.ComboBox()
    Me.clbFCToSend = New System.Windows.Forms.CheckedListBox()
    Me.Label10 = New System.Windows.Forms.Label()
    CType(Me.dgvData, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.nudLimit, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.TabControl1.SuspendLayout()
    Me.tabSetup.SuspendLayout()
    CType(Me.nudPicturesPerQuery, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.GroupBox2.SuspendLayout()
    Me.GroupBox1.SuspendLayout()
    Me.tabDataSetup.SuspendLayout()
    Me.tabTestData.SuspendLayout()
    Me.pnlDataHeader.SuspendLayout()
    Me.SuspendLayout()
    '
    'Label1
    '
    Me.Label1.AutoSize = True
    Me.Label1.Location = New System.Drawing.Point(5, 197)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(140, 13)
    Me.Label1.TabIndex = 0
    Me.Label1.Text = "Database Connection String"
    '
    'txtDBConnectionString
    '
    Me.txtDBConnectionString.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.txtDBConnectionString.Location = New System.Drawing.Point(8, 213)
    Me.txtDBConnectionString.Name = "txtDBConnectionString"
    Me.txtDBConnectionString.Size = New System.Drawing.Size(597, 20)
    Me.txtDBConnectionString.TabIndex = 1
    '
    'dgvData
    '
    Me.dgvData.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
    Me.dgvData.Dock = System.Windows.Forms.DockStyle.Fill
    Me.dgvData.Location = New System.Drawing.Point(3, 49)
    Me.dgvData.Name = "dgvData"
    Me.dgvData.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
    Me.dgvData.Size = New System.Drawing.Size(700, 179)
    Me.dgvData.TabIndex = 2
    '
    'txtServiceLocation
    '
    Me.txtServiceLocation.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.txtServiceLocation.Location = New System.Drawing.Point(8, 166)
    Me.txtServiceLocation.Name = "txtServiceLocation"
    Me.txtServiceLocation.Size = New System.Drawing.Size(597, 20)
    Me.txtServiceLocation.TabIndex = 4
    '
    'Label2
    '
    Me.Label2.AutoSize = True
    Me.Label2.Location = New System.Drawing.Point(5, 150)
    Me.Label2.Name = "Label2"
    Me.Label2.Size = New System.Drawing.Size(87, 13)
    Me.Label2.TabIndex = 3
    Me.Label2.Text = "Service Location"
    '
    'btnServiceConnect
    '
    Me.btnServiceConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.btnServiceConnect.Location = New System.Drawing.Point(611, 160)
    Me.btnServiceConnect.Name = "btnServiceConnect"
    Me.btnServiceConnect.Size = New System.Drawing.Size(84, 30)
    Me.btnServiceConnect.TabIndex = 5
    Me.btnServiceConnect.Text = "Connect"
    Me.btnServiceConnect.UseVisualStyleBackColor = True
    '
    'btnTestGettingCardholders
    '
    Me.btnTestGettingCardholders.Location = New System.Drawing.Point(5, 5)
    Me.btnTestGettingCardholders.Name = "btnTestGettingCardholders"
    Me.btnTestGettingCardholders.Size = New System.Drawing.Size(102, 27)
    Me.btnTestGettingCardholders.TabIndex = 6
    Me.btnTestGettingCardholders.Text = "Get API Data"
    Me.btnTestGettingCardholders.UseVisualStyleBackColor = True
    '
    'lblStatus
    '
    Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
    Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.lblStatus.Location = New System.Drawing.Point(0, 304)
    Me.lblStatus.Name = "lblStatus"
    Me.lblStatus.Size = New System.Drawing.Size(714, 49)
    Me.lblStatus.TabIndex = 44
    Me.lblStatus.Text = "Status"
    '
    'btnSetAndTestConnString
    '
    Me.btnSetAndTestConnString.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.btnSetAndTestConnString.Location = New System.Drawing.Point(611, 207)
    Me.btnSetAndTestConnString.Name = "btnSetAndTestConnString"
    Me.btnSetAndTestConnString.Size = New System.Drawing.Size(84, 30)
    Me.btnSetAndTestConnString.TabIndex = 45
    Me.btnSetAndTestConnString.Text = "Set and Test"
    Me.btnSetAndTestConnString.UseVisualStyleBackColor = True
    '
    'nudLimit
    '
    Me.nudLimit.Location = New System.Drawing.Point(607, 10)
    Me.nudLimit.Minimum = New Decimal(New Integer() {1, 0, 0, -2147483648})
    Me.nudLimit.Name = "nudLimit"
    Me.nudLimit.Size = New System.Drawing.Size(88, 20)
    Me.nudLimit.TabIndex = 47
    Me.nudLimit.Value = New Decimal(New Integer() {20, 0, 0, 0})
    '
    'Label3
    '
    Me.Label3.AutoSize = True
    Me.Label3.Location = New System.Drawing.Point(573, 12)
    Me.Label3.Name = "Label3"
    Me.Label3.Size = New System.Drawing.Size(28, 13)
    Me.Label3.TabIndex = 48
    Me.Label3.Text = "Limit"
    '
    'TabControl1
    '
    Me.TabControl1.Controls.Add(Me.tabSetup)
    Me.TabControl1.Controls.Add(Me.tabDataSetup)
    Me.TabControl1.Controls.Add(Me.tabTestData)
    Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TabControl1.Location = New System.Drawing.Point(0, 0)
    Me.TabControl1.Name = "TabControl1"
    Me.TabControl1.SelectedIndex = 0
    Me.TabControl1.Size = New System.Drawing.Size(714, 304)
    Me.TabControl1.TabIndex = 57
    '
    'tabSetup
    '
    Me.tabSetup.Controls.Add(Me.lblUsersPerQuery)
    Me.tabSetup.Controls.Add(Me.GroupBox2)
    Me.tabSetup.Controls.Add(Me.nudPicturesPerQuery)
    Me.tabSetup.Controls.Add(Me.GroupBox1)
    Me.tabSetup.Controls.Add(Me.btnDefaults)
    Me.tabSetup.Controls.Add(Me.btnOK)
    Me.tabSetup.Controls.Add(Me.btnTestConnect)
    Me.tabSetup.Controls.Add(Me.txtDBConnectionString)
    Me.tabSetup.Controls.Add(Me.txtServiceLocation)
    Me.tabSetup.Controls.Add(Me.btnSetAndTestConnString)
    Me.tabSetup.Controls.Add(Me.btnServiceConnect)
    Me.tabSetup.Controls.Add(Me.Label2)
    Me.tabSetup.Controls.Add(Me.Label1)
    Me.tabSetup.Location = New System.Drawing.Point(4, 22)
    Me.tabSetup.Name = "tabSetup"
    Me.tabSetup.Padding = New System.Windows.Forms.Padding(3)
    Me.tabSetup.Size = New System.Drawing.Size(706, 278)
    Me.tabSetup.TabIndex = 0
    Me.tabSetup.Text = "Setup"
    Me.tabSetup.UseVisualStyleBackColor = True
    '
    'lblUsersPerQuery
    '
    Me.lblUsersPerQuery.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.lblUsersPerQuery.AutoSize = True
    Me.lblUsersPerQuery.Location = New System.Drawing.Point(474, 249)
    Me.lblUsersPerQuery.Name = "lblUsersPerQuery"
    Me.lblUsersPerQuery.Size = New System.Drawing.Size(95, 13)
    Me.lblUsersPerQuery.TabIndex = 12
    Me.lblUsersPerQuery.Text = "Pictures Per Query"
    '
    'nudPicturesPerQuery
    '
    Me.nudPicturesPerQuery.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.nudPicturesPerQuery.Location = New System.Drawing.Point(575, 247)
    Me.nudPicturesPerQuery.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
    Me.nudPicturesPerQuery.Name = "nudPicturesPerQuery"
    Me.nudPicturesPerQuery.Size = New System.Drawing.Size(120, 20)
    Me.nudPicturesPerQuery.TabIndex = 51
    Me.nudPicturesPerQuery.Value = New Decimal(New Integer() {500, 0, 0, 0})
    '
    'GroupBox2
    '
    Me.GroupBox2.Controls.Add(Me.Label10)
    Me.GroupBox2.Controls.Add(Me.clbFCToSend)
    Me.GroupBox2.Controls.Add(Me.Label11)
    Me.GroupBox2.Controls.Add(Me.cboUDFAccessField)
    Me.GroupBox2.Controls.Add(Me.chkPullUsersBackFromGalaxy)
    Me.GroupBox2.Controls.Add(Me.lblUserCommonId)
    Me.GroupBox2.Controls.Add(Me.cboUserCommonID)
    Me.GroupBox2.Controls.Add(Me.chkIsMaster)
    Me.GroupBox2.Location = New System.Drawing.Point(239, 6)
    Me.GroupBox2.Name = "GroupBox2"
    Me.GroupBox2.Size = New System.Drawing.Size(456, 141)
    Me.GroupBox2.TabIndex = 50
    Me.GroupBox2.TabStop = False
    Me.GroupBox2.Text = "Additional Options"
    '
    'chkPullUsersBackFromGalaxy
    '
    Me.chkPullUsersBackFromGalaxy.AutoSize = True
    Me.chkPullUsersBackFromGalaxy.Location = New System.Drawing.Point(20, 47)
    Me.chkPullUsersBackFromGalaxy.Name = "chkPullUsersBackFromGalaxy"
    Me.chkPullUsersBackFromGalaxy.Size = New System.Drawing.Size(199, 17)
    Me.chkPullUsersBackFromGalaxy.TabIndex = 61
    Me.chkPullUsersBackFromGalaxy.Text = "Pull Users/Badges back from Galaxy"
    Me.chkPullUsersBackFromGalaxy.UseVisualStyleBackColor = True
    '
    'lblUserCommonId
    '
    Me.lblUserCommonId.AutoSize = True
    Me.lblUserCommonId.Location = New System.Drawing.Point(17, 69)
    Me.lblUserCommonId.Name = "lblUserCommonId"
    Me.lblUserCommonId.Size = New System.Drawing.Size(87, 13)
    Me.lblUserCommonId.TabIndex = 60
    Me.lblUserCommonId.Text = "User Common ID"
    '
    'cboUserCommonID
    '
    Me.cboUserCommonID.FormattingEnabled = True
    Me.cboUserCommonID.Items.AddRange(New Object() {"id", "employee_no"})
    Me.cboUserCommonID.Location = New System.Drawing.Point(116, 66)
    Me.cboUserCommonID.Name = "cboUserCommonID"
    Me.cboUserCommonID.Size = New System.Drawing.Size(138, 21)
    Me.cboUserCommonID.TabIndex = 59
    '
    'chkIsMaster
    '
    Me.chkIsMaster.AutoSize = True
    Me.chkIsMaster.Location = New System.Drawing.Point(20, 25)
    Me.chkIsMaster.Name = "chkIsMaster"
    Me.chkIsMaster.Size = New System.Drawing.Size(69, 17)
    Me.chkIsMaster.TabIndex = 58
    Me.chkIsMaster.Text = "Is Master"
    Me.chkIsMaster.UseVisualStyleBackColor = True
    '
    'GroupBox1
    '
    Me.GroupBox1.Controls.Add(Me.chkShowPassword)
    Me.GroupBox1.Controls.Add(Me.Label9)
    Me.GroupBox1.Controls.Add(Me.txtDomain)
    Me.GroupBox1.Controls.Add(Me.Label8)
    Me.GroupBox1.Controls.Add(Me.txtPassword)
    Me.GroupBox1.Controls.Add(Me.Label7)
    Me.GroupBox1.Controls.Add(Me.txtUsername)
    Me.GroupBox1.Location = New System.Drawing.Point(8, 6)
    Me.GroupBox1.Name = "GroupBox1"
    Me.GroupBox1.Size = New System.Drawing.Size(225, 141)
    Me.GroupBox1.TabIndex = 49
    Me.GroupBox1.TabStop = False
    Me.GroupBox1.Text = "Service Credentials"
    '
    'chkShowPassword
    '
    Me.chkShowPassword.AutoSize = True
    Me.chkShowPassword.Location = New System.Drawing.Point(18, 101)
    Me.chkShowPassword.Name = "chkShowPassword"
    Me.chkShowPassword.Size = New System.Drawing.Size(102, 17)
    Me.chkShowPassword.TabIndex = 11
    Me.chkShowPassword.Text = "Show Password"
    Me.chkShowPassword.UseVisualStyleBackColor = True
    '
    'Label9
    '
    Me.Label9.AutoSize = True
    Me.Label9.Location = New System.Drawing.Point(25, 78)
    Me.Label9.Name = "Label9"
    Me.Label9.Size = New System.Drawing.Size(43, 13)
    Me.Label9.TabIndex = 9
    Me.Label9.Text = "Domain"
    '
    'txtDomain
    '
    Me.txtDomain.Location = New System.Drawing.Point(76, 75)
    Me.txtDomain.Name = "txtDomain"
    Me.txtDomain.Size = New System.Drawing.Size(136, 20)
    Me.txtDomain.TabIndex = 10
    '
    'Label8
    '
    Me.Label8.AutoSize = True
    Me.Label8.Location = New System.Drawing.Point(15, 52)
    Me.Label8.Name = "Label8"
    Me.Label8.Size = New System.Drawing.Size(53, 13)
    Me.Label8.TabIndex = 7
    Me.Label8.Text = "Password"
    '
    'txtPassword
    '
    Me.txtPassword.Location = New System.Drawing.Point(76, 49)
    Me.txtPassword.Name = "txtPassword"
    Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
    Me.txtPassword.Size = New System.Drawing.Size(136, 20)
    Me.txtPassword.TabIndex = 8
    '
    'Label7
    '
    Me.Label7.AutoSize = True
    Me.Label7.Location = New System.Drawing.Point(15, 23)
    Me.Label7.Name = "Label7"
    Me.Label7.Size = New System.Drawing.Size(55, 13)
    Me.Label7.TabIndex = 5
    Me.Label7.Text = "Username"
    '
    'txtUsername
    '
    Me.txtUsername.Location = New System.Drawing.Point(76, 23)
    Me.txtUsername.Name = "txtUsername"
    Me.txtUsername.Size = New System.Drawing.Size(136, 20)
    Me.txtUsername.TabIndex = 6
    '
    'btnDefaults
    '
    Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.btnDefaults.Location = New System.Drawing.Point(97, 239)
    Me.btnDefaults.Name = "btnDefaults"
    Me.btnDefaults.Size = New System.Drawing.Size(63, 33)
    Me.btnDefaults.TabIndex = 48
    Me.btnDefaults.Text = "Defaults"
    Me.btnDefaults.UseVisualStyleBackColor = True
    '
    'btnOK
    '
    Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.btnOK.Location = New System.Drawing.Point(168, 239)
    Me.btnOK.Name = "btnOK"
    Me.btnOK.Size = New System.Drawing.Size(103, 33)
    Me.btnOK.TabIndex = 47
    Me.btnOK.Text = "OK"
    Me.btnOK.UseVisualStyleBackColor = True
    '
    'btnTestConnect
    '
    Me.btnTestConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.btnTestConnect.Location = New System.Drawing.Point(4, 239)
    Me.btnTestConnect.Name = "btnTestConnect"
    Me.btnTestConnect.Size = New System.Drawing.Size(87, 33)
    Me.btnTestConnect.TabIndex = 46
    Me.btnTestConnect.Text = "Test Connect"
    Me.btnTestConnect.UseVisualStyleBackColor = True
    '
    'tabDataSetup
    '
    Me.tabDataSetup.Controls.Add(Me.Label6)
    Me.tabDataSetup.Controls.Add(Me.btnFillFromAPI)
    Me.tabDataSetup.Controls.Add(Me.clbReaderTypes)
    Me.tabDataSetup.Controls.Add(Me.txtReaderTypeIDs)
    Me.tabDataSetup.Controls.Add(Me.Label5)
    Me.tabDataSetup.Location = New System.Drawing.Point(4, 22)
    Me.tabDataSetup.Name = "tabDataSetup"
    Me.tabDataSetup.Size = New System.Drawing.Size(706, 231)
    Me.tabDataSetup.TabIndex = 2
    Me.tabDataSetup.Text = "Data Setup"
    Me.tabDataSetup.UseVisualStyleBackColor = True
    '
    'Label6
    '
    Me.Label6.AutoSize = True
    Me.Label6.Location = New System.Drawing.Point(5, 48)
    Me.Label6.Name = "Label6"
    Me.Label6.Size = New System.Drawing.Size(74, 13)
    Me.Label6.TabIndex = 55
    Me.Label6.Text = "Reader Types"
    '
    'btnFillFromAPI
    '
    Me.btnFillFromAPI.Location = New System.Drawing.Point(623, 66)
    Me.btnFillFromAPI.Name = "btnFillFromAPI"
    Me.btnFillFromAPI.Size = New System.Drawing.Size(75, 23)
    Me.btnFillFromAPI.TabIndex = 54
    Me.btnFillFromAPI.Text = "Fill from API"
    Me.btnFillFromAPI.UseVisualStyleBackColor = True
    '
    'clbReaderTypes
    '
    Me.clbReaderTypes.CheckOnClick = True
    Me.clbReaderTypes.FormattingEnabled = True
    Me.clbReaderTypes.Location = New System.Drawing.Point(8, 66)
    Me.clbReaderTypes.Name = "clbReaderTypes"
    Me.clbReaderTypes.Size = New System.Drawing.Size(609, 124)
    Me.clbReaderTypes.TabIndex = 53
    '
    'txtReaderTypeIDs
    '
    Me.txtReaderTypeIDs.Location = New System.Drawing.Point(8, 25)
    Me.txtReaderTypeIDs.Name = "txtReaderTypeIDs"
    Me.txtReaderTypeIDs.Size = New System.Drawing.Size(609, 20)
    Me.txtReaderTypeIDs.TabIndex = 52
    '
    'Label5
    '
    Me.Label5.AutoSize = True
    Me.Label5.Location = New System.Drawing.Point(5, 9)
    Me.Label5.Name = "Label5"
    Me.Label5.Size = New System.Drawing.Size(88, 13)
    Me.Label5.TabIndex = 51
    Me.Label5.Text = "Reader Type IDs"
    '
    'tabTestData
    '
    Me.tabTestData.Controls.Add(Me.dgvData)
    Me.tabTestData.Controls.Add(Me.pnlDataHeader)
    Me.tabTestData.Location = New System.Drawing.Point(4, 22)
    Me.tabTestData.Name = "tabTestData"
    Me.tabTestData.Padding = New System.Windows.Forms.Padding(3)
    Me.tabTestData.Size = New System.Drawing.Size(706, 231)
    Me.tabTestData.TabIndex = 1
    Me.tabTestData.Text = "Test API Data"
    Me.tabTestData.UseVisualStyleBackColor = True
    '
    'pnlDataHeader
    '
    Me.pnlDataHeader.Controls.Add(Me.txtLastModified)
    Me.pnlDataHeader.Controls.Add(Me.Label4)
    Me.pnlDataHeader.Controls.Add(Me.cboAPICall)
    Me.pnlDataHeader.Controls.Add(Me.btnTestGettingCardholders)
    Me.pnlDataHeader.Controls.Add(Me.nudLimit)
    Me.pnlDataHeader.Controls.Add(Me.Label3)
    Me.pnlDataHeader.Dock = System.Windows.Forms.DockStyle.Top
    Me.pnlDataHeader.Location = New System.Drawing.Point(3, 3)
    Me.pnlDataHeader.Name = "pnlDataHeader"
    Me.pnlDataHeader.Size = New System.Drawing.Size(700, 46)
    Me.pnlDataHeader.TabIndex = 51
    '
    'txtLastModified
    '
    Me.txtLastModified.Location = New System.Drawing.Point(419, 9)
    Me.txtLastModified.Name = "txtLastModified"
    Me.txtLastModified.Size = New System.Drawing.Size(137, 20)
    Me.txtLastModified.TabIndex = 52
    '
    'Label4
    '
    Me.Label4.AutoSize = True
    Me.Label4.Location = New System.Drawing.Point(343, 12)
    Me.Label4.Name = "Label4"
    Me.Label4.Size = New System.Drawing.Size(70, 13)
    Me.Label4.TabIndex = 51
    Me.Label4.Text = "Last Modified"
    '
    'cboAPICall
    '
    Me.cboAPICall.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.cboAPICall.FormattingEnabled = True
    Me.cboAPICall.Items.AddRange(New Object() {"GetActivities", "GetAccessGroups", "GetAccessGroupsLoops", "GetCards", "GetCardholders", "GetCardholderImages", "GetCardholderAccessGroups", "GetCardholderLastAccess", "GetLoops", "GetReaders", "GetReaderTypes"})
    Me.cboAPICall.Location = New System.Drawing.Point(113, 9)
    Me.cboAPICall.Name = "cboAPICall"
    Me.cboAPICall.Size = New System.Drawing.Size(153, 21)
    Me.cboAPICall.TabIndex = 50
    '
    'btnUploadTestData
    '
    Me.btnUploadTestData.Location = New System.Drawing.Point(608, 317)
    Me.btnUploadTestData.Name = "btnUploadTestData"
    Me.btnUploadTestData.Size = New System.Drawing.Size(102, 27)
    Me.btnUploadTestData.TabIndex = 53
    Me.btnUploadTestData.Text = "Upload Test Data"
    Me.btnUploadTestData.UseVisualStyleBackColor = True
    Me.btnUploadTestData.Visible = False
    '
    'Label11
    '
    Me.Label11.AutoSize = True
    Me.Label11.Location = New System.Drawing.Point(12, 96)
    Me.Label11.Name = "Label11"
    Me.Label11.Size = New System.Drawing.Size(92, 13)
    Me.Label11.TabIndex = 65
    Me.Label11.Text = "UDF Access Field"
    '
    'cboUDFAccessField
    '
    Me.cboUDFAccessField.FormattingEnabled = True
    Me.cboUDFAccessField.Location = New System.Drawing.Point(116, 93)
    Me.cboUDFAccessField.Name = "cboUDFAccessField"
    Me.cboUDFAccessField.Size = New System.Drawing.Size(138, 21)
    Me.cboUDFAccessField.TabIndex = 64
    '
    'clbFCToSend
    '
    Me.clbFCToSend.FormattingEnabled = True
    Me.clbFCToSend.IntegralHeight = False
    Me.clbFCToSend.Location = New System.Drawing.Point(260, 40)
    Me.clbFCToSend.Name = "clbFCToSend"
    Me.clbFCToSend.Size = New System.Drawing.Size(190, 74)
    Me.clbFCToSend.TabIndex = 66
    '
    'Label10
    '
    Me.Label10.AutoSize = True
    Me.Label10.Location = New System.Drawing.Point(257, 23)
    Me.Label10.Name = "Label10"
    Me.Label10.Size = New System.Drawing.Size(116, 13)
    Me.Label10.TabIndex = 67
    Me.Label10.Text = "Facility Codes To Send"
    '
    'frmGalaxyDataManager
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(714, 353)
    Me.Controls.Add(Me.btnUploadTestData)
    Me.Controls.Add(Me.TabControl1)
    Me.Controls.Add(Me.lblStatus)
    Me.MinimumSize = New System.Drawing.Size(730, 308)
    Me.Name = "frmGalaxyDataManager"
    Me.ShowIcon = False
    Me.Text = "Galaxy API Setup"
    CType(Me.dgvData, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.nudLimit, System.ComponentModel.ISupportInitialize).EndInit()
    Me.TabControl1.ResumeLayout(False)
    Me.tabSetup.ResumeLayout(False)
    Me.tabSetup.PerformLayout()
    CType(Me.nudPicturesPerQuery, System.ComponentModel.ISupportInitialize).EndInit()
    Me.GroupBox2.ResumeLayout(False)
    Me.GroupBox2.PerformLayout()
    Me.GroupBox1.ResumeLayout(False)
    Me.GroupBox1.PerformLayout()
    Me.tabDataSetup.ResumeLayout(False)
    Me.tabDataSetup.PerformLayout()
    Me.tabTestData.ResumeLayout(False)
    Me.pnlDataHeader.ResumeLayout(False)
    Me.pnlDataHeader.PerformLayout()
    Me.ResumeLayout(False)

  End Sub

  Friend WithEvents Label1 As Label
  Friend WithEvents txtDBConnectionString As TextBox
  Friend WithEvents dgvData As DataGridView
  Friend WithEvents txtServiceLocation As TextBox
  Friend WithEvents Label2 As Label
  Friend WithEvents btnServiceConnect As Button
  Friend WithEvents btnTestGettingCardholders As Button
  Friend WithEvents lblStatus As Label
  Friend WithEvents btnSetAndTestConnString As Button
  Friend WithEvents nudLimit As NumericUpDown
  Friend WithEvents Label3 As Label
  Friend WithEvents TabControl1 As TabControl
  Friend WithEvents tabSetup As TabPage
  Friend WithEvents tabTestData As TabPage
  Friend WithEvents cboAPICall As ComboBox
  Friend WithEvents pnlDataHeader As Panel
  Friend WithEvents Label4 As Label
  Friend WithEvents txtLastModified As TextBox
  Friend WithEvents btnDefaults As Button
  Friend WithEvents btnOK As Button
  Friend WithEvents btnTestConnect As Button
  Friend WithEvents tabDataSetup As TabPage
  Friend WithEvents txtReaderTypeIDs As TextBox
  Friend WithEvents Label5 As Label
  Friend WithEvents btnFillFromAPI As Button
  Friend WithEvents clbReaderTypes As CheckedListBox
  Friend WithEvents Label6 As Label
  Friend WithEvents GroupBox1 As GroupBox
  Friend WithEvents chkShowPassword As CheckBox
  Friend WithEvents Label9 As Label
  Friend WithEvents txtDomain As TextBox
  Friend WithEvents Label8 As Label
  Friend WithEvents txtPassword As TextBox
  Friend WithEvents Label7 As Label
  Friend WithEvents txtUsername As TextBox
  Friend WithEvents chkIsMaster As CheckBox
  Friend WithEvents GroupBox2 As GroupBox
  Friend WithEvents lblUserCommonId As Label
  Friend WithEvents cboUserCommonID As ComboBox
  Friend WithEvents chkPullUsersBackFromGalaxy As CheckBox
  Friend WithEvents btnUploadTestData As Button
  Friend WithEvents lblUsersPerQuery As Label
  Friend WithEvents nudPicturesPerQuery As NumericUpDown
  Friend WithEvents Label11 As Label
  Friend WithEvents cboUDFAccessField As ComboBox
  Friend WithEvents Label10 As Label
  Friend WithEvents clbFCToSend As CheckedListBox
End Class
