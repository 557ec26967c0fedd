<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmJaldelixDataSetup
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim ListViewItem1 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem(New String() {"Demo Office", "10.10.8.77", "80", "True"}, -1)
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmJaldelixDataSetup))
        Me.lblServerSettings = New System.Windows.Forms.Label()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.txtBoardIP = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.nudCMMPort = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.chkUseHTTPSCMM = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.txtStatus = New System.Windows.Forms.TextBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.nudPanelRequestTimeout = New System.Windows.Forms.NumericUpDown()
        Me.chkSelectedMaster = New System.Windows.Forms.CheckBox()
        Me.btnPingSelectedPanel = New System.Windows.Forms.Button()
        Me.txtSelectedName = New System.Windows.Forms.TextBox()
        Me.txtSelectedIP = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.nudSelectedPort = New System.Windows.Forms.NumericUpDown()
        Me.chkSelectedHTTPs = New System.Windows.Forms.CheckBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnRemoveCMM = New System.Windows.Forms.Button()
        Me.btnAddCMM = New System.Windows.Forms.Button()
        Me.lsvPanels = New System.Windows.Forms.ListView()
        Me.Name = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.IP = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Port = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.HTTPS = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.txtLangCode = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.nudPageSize = New System.Windows.Forms.NumericUpDown()
        Me.chkVerboseAPIData = New System.Windows.Forms.CheckBox()
        Me.lblPageSize = New System.Windows.Forms.Label()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.txtServerIP = New System.Windows.Forms.TextBox()
        Me.btnTestXMP = New System.Windows.Forms.Button()
        Me.lblServerIP = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.nudPort = New System.Windows.Forms.NumericUpDown()
        Me.chkUseHTTPS = New System.Windows.Forms.CheckBox()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.lblUsername = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        CType(Me.nudCMMPort, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        CType(Me.nudPanelRequestTimeout, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudSelectedPort, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage1.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        CType(Me.nudPageSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox4.SuspendLayout()
        CType(Me.nudPort, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControl1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblServerSettings
        '
        Me.lblServerSettings.AutoSize = True
        Me.lblServerSettings.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblServerSettings.Location = New System.Drawing.Point(12, 9)
        Me.lblServerSettings.Name = "lblServerSettings"
        Me.lblServerSettings.Size = New System.Drawing.Size(90, 16)
        Me.lblServerSettings.TabIndex = 31
        Me.lblServerSettings.Text = "Jaldelix Setup"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(489, 12)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(162, 34)
        Me.btnOK.TabIndex = 66
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'txtBoardIP
        '
        Me.txtBoardIP.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBoardIP.Location = New System.Drawing.Point(65, 29)
        Me.txtBoardIP.Name = "txtBoardIP"
        Me.txtBoardIP.Size = New System.Drawing.Size(181, 22)
        Me.txtBoardIP.TabIndex = 36
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(11, 29)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(59, 16)
        Me.Label2.TabIndex = 35
        Me.Label2.Text = "Board IP"
        '
        'nudCMMPort
        '
        Me.nudCMMPort.Location = New System.Drawing.Point(65, 55)
        Me.nudCMMPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.nudCMMPort.Name = "nudCMMPort"
        Me.nudCMMPort.Size = New System.Drawing.Size(74, 22)
        Me.nudCMMPort.TabIndex = 38
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(33, 57)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(31, 16)
        Me.Label3.TabIndex = 37
        Me.Label3.Text = "Port"
        '
        'chkUseHTTPSCMM
        '
        Me.chkUseHTTPSCMM.AutoSize = True
        Me.chkUseHTTPSCMM.Location = New System.Drawing.Point(160, 57)
        Me.chkUseHTTPSCMM.Name = "chkUseHTTPSCMM"
        Me.chkUseHTTPSCMM.Size = New System.Drawing.Size(100, 20)
        Me.chkUseHTTPSCMM.TabIndex = 39
        Me.chkUseHTTPSCMM.Text = "Use HTTPS"
        Me.chkUseHTTPSCMM.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.txtBoardIP)
        Me.GroupBox1.Controls.Add(Me.chkUseHTTPSCMM)
        Me.GroupBox1.Controls.Add(Me.nudCMMPort)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Location = New System.Drawing.Point(241, 21)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(255, 103)
        Me.GroupBox1.TabIndex = 41
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "CMM"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.btnOK)
        Me.GroupBox2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox2.Location = New System.Drawing.Point(22, 501)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(657, 52)
        Me.GroupBox2.TabIndex = 42
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Actions"
        '
        'GroupBox3
        '
        Me.GroupBox3.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox3.Controls.Add(Me.GroupBox1)
        Me.GroupBox3.Controls.Add(Me.txtStatus)
        Me.GroupBox3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox3.Location = New System.Drawing.Point(19, 349)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(660, 146)
        Me.GroupBox3.TabIndex = 43
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Status"
        '
        'txtStatus
        '
        Me.txtStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtStatus.Location = New System.Drawing.Point(3, 18)
        Me.txtStatus.Multiline = True
        Me.txtStatus.Name = "txtStatus"
        Me.txtStatus.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtStatus.Size = New System.Drawing.Size(654, 125)
        Me.txtStatus.TabIndex = 0
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.Label7)
        Me.TabPage2.Controls.Add(Me.nudPanelRequestTimeout)
        Me.TabPage2.Controls.Add(Me.chkSelectedMaster)
        Me.TabPage2.Controls.Add(Me.btnPingSelectedPanel)
        Me.TabPage2.Controls.Add(Me.txtSelectedName)
        Me.TabPage2.Controls.Add(Me.txtSelectedIP)
        Me.TabPage2.Controls.Add(Me.Label8)
        Me.TabPage2.Controls.Add(Me.btnCancel)
        Me.TabPage2.Controls.Add(Me.nudSelectedPort)
        Me.TabPage2.Controls.Add(Me.chkSelectedHTTPs)
        Me.TabPage2.Controls.Add(Me.Label6)
        Me.TabPage2.Controls.Add(Me.Label5)
        Me.TabPage2.Controls.Add(Me.Label4)
        Me.TabPage2.Controls.Add(Me.btnRemoveCMM)
        Me.TabPage2.Controls.Add(Me.btnAddCMM)
        Me.TabPage2.Controls.Add(Me.lsvPanels)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(656, 296)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "CMM"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(399, 202)
        Me.Label7.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(140, 13)
        Me.Label7.TabIndex = 69
        Me.Label7.Text = "Panel Request Timeout (ms)"
        '
        'nudPanelRequestTimeout
        '
        Me.nudPanelRequestTimeout.Location = New System.Drawing.Point(543, 200)
        Me.nudPanelRequestTimeout.Margin = New System.Windows.Forms.Padding(2)
        Me.nudPanelRequestTimeout.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudPanelRequestTimeout.Minimum = New Decimal(New Integer() {100, 0, 0, 0})
        Me.nudPanelRequestTimeout.Name = "nudPanelRequestTimeout"
        Me.nudPanelRequestTimeout.Size = New System.Drawing.Size(90, 20)
        Me.nudPanelRequestTimeout.TabIndex = 68
        Me.nudPanelRequestTimeout.Value = New Decimal(New Integer() {2000, 0, 0, 0})
        '
        'chkSelectedMaster
        '
        Me.chkSelectedMaster.AutoSize = True
        Me.chkSelectedMaster.Enabled = False
        Me.chkSelectedMaster.Location = New System.Drawing.Point(576, 83)
        Me.chkSelectedMaster.Name = "chkSelectedMaster"
        Me.chkSelectedMaster.Size = New System.Drawing.Size(58, 17)
        Me.chkSelectedMaster.TabIndex = 67
        Me.chkSelectedMaster.Text = "Master"
        Me.chkSelectedMaster.UseVisualStyleBackColor = True
        '
        'btnPingSelectedPanel
        '
        Me.btnPingSelectedPanel.Location = New System.Drawing.Point(377, 153)
        Me.btnPingSelectedPanel.Name = "btnPingSelectedPanel"
        Me.btnPingSelectedPanel.Size = New System.Drawing.Size(257, 29)
        Me.btnPingSelectedPanel.TabIndex = 66
        Me.btnPingSelectedPanel.Text = "Ping Selected"
        Me.btnPingSelectedPanel.UseVisualStyleBackColor = True
        '
        'txtSelectedName
        '
        Me.txtSelectedName.Enabled = False
        Me.txtSelectedName.Location = New System.Drawing.Point(406, 27)
        Me.txtSelectedName.Name = "txtSelectedName"
        Me.txtSelectedName.Size = New System.Drawing.Size(230, 20)
        Me.txtSelectedName.TabIndex = 58
        '
        'txtSelectedIP
        '
        Me.txtSelectedIP.Enabled = False
        Me.txtSelectedIP.Location = New System.Drawing.Point(406, 53)
        Me.txtSelectedIP.Name = "txtSelectedIP"
        Me.txtSelectedIP.Size = New System.Drawing.Size(230, 20)
        Me.txtSelectedIP.TabIndex = 59
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(367, 30)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(35, 13)
        Me.Label8.TabIndex = 57
        Me.Label8.Text = "Name"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(566, 118)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(72, 29)
        Me.btnCancel.TabIndex = 65
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'nudSelectedPort
        '
        Me.nudSelectedPort.Enabled = False
        Me.nudSelectedPort.Location = New System.Drawing.Point(406, 80)
        Me.nudSelectedPort.Name = "nudSelectedPort"
        Me.nudSelectedPort.Size = New System.Drawing.Size(93, 20)
        Me.nudSelectedPort.TabIndex = 60
        Me.nudSelectedPort.Value = New Decimal(New Integer() {80, 0, 0, 0})
        '
        'chkSelectedHTTPs
        '
        Me.chkSelectedHTTPs.AutoSize = True
        Me.chkSelectedHTTPs.Enabled = False
        Me.chkSelectedHTTPs.Location = New System.Drawing.Point(505, 83)
        Me.chkSelectedHTTPs.Name = "chkSelectedHTTPs"
        Me.chkSelectedHTTPs.Size = New System.Drawing.Size(62, 17)
        Me.chkSelectedHTTPs.TabIndex = 61
        Me.chkSelectedHTTPs.Text = "HTTPS"
        Me.chkSelectedHTTPs.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(374, 82)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(26, 13)
        Me.Label6.TabIndex = 51
        Me.Label6.Text = "Port"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(383, 53)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(17, 13)
        Me.Label5.TabIndex = 50
        Me.Label5.Text = "IP"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(7, 7)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(132, 15)
        Me.Label4.TabIndex = 48
        Me.Label4.Text = "Panel Management"
        '
        'btnRemoveCMM
        '
        Me.btnRemoveCMM.Location = New System.Drawing.Point(475, 118)
        Me.btnRemoveCMM.Name = "btnRemoveCMM"
        Me.btnRemoveCMM.Size = New System.Drawing.Size(72, 29)
        Me.btnRemoveCMM.TabIndex = 64
        Me.btnRemoveCMM.Text = "Remove"
        Me.btnRemoveCMM.UseVisualStyleBackColor = True
        '
        'btnAddCMM
        '
        Me.btnAddCMM.Location = New System.Drawing.Point(379, 118)
        Me.btnAddCMM.Name = "btnAddCMM"
        Me.btnAddCMM.Size = New System.Drawing.Size(72, 29)
        Me.btnAddCMM.TabIndex = 63
        Me.btnAddCMM.Text = "Add New"
        Me.btnAddCMM.UseVisualStyleBackColor = True
        '
        'lsvPanels
        '
        Me.lsvPanels.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.Name, Me.IP, Me.Port, Me.HTTPS})
        Me.lsvPanels.FullRowSelect = True
        Me.lsvPanels.GridLines = True
        Me.lsvPanels.HideSelection = False
        ListViewItem1.Tag = "a"
        Me.lsvPanels.Items.AddRange(New System.Windows.Forms.ListViewItem() {ListViewItem1})
        Me.lsvPanels.LabelEdit = True
        Me.lsvPanels.Location = New System.Drawing.Point(6, 30)
        Me.lsvPanels.MultiSelect = False
        Me.lsvPanels.Name = "lsvPanels"
        Me.lsvPanels.Size = New System.Drawing.Size(347, 229)
        Me.lsvPanels.TabIndex = 43
        Me.lsvPanels.UseCompatibleStateImageBehavior = False
        Me.lsvPanels.View = System.Windows.Forms.View.Details
        '
        'Name
        '
        Me.Name.Text = "Name"
        Me.Name.Width = 140
        '
        'IP
        '
        Me.IP.Text = "IP"
        Me.IP.Width = 120
        '
        'Port
        '
        Me.Port.Text = "Port"
        Me.Port.Width = 37
        '
        'HTTPS
        '
        Me.HTTPS.Text = "HTTPS"
        Me.HTTPS.Width = 54
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.GroupBox5)
        Me.TabPage1.Controls.Add(Me.GroupBox4)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(656, 296)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "XMP"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.txtLangCode)
        Me.GroupBox5.Controls.Add(Me.Label10)
        Me.GroupBox5.Controls.Add(Me.nudPageSize)
        Me.GroupBox5.Controls.Add(Me.chkVerboseAPIData)
        Me.GroupBox5.Controls.Add(Me.lblPageSize)
        Me.GroupBox5.Location = New System.Drawing.Point(277, 7)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(210, 206)
        Me.GroupBox5.TabIndex = 48
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Settings"
        '
        'txtLangCode
        '
        Me.txtLangCode.Location = New System.Drawing.Point(95, 16)
        Me.txtLangCode.Name = "txtLangCode"
        Me.txtLangCode.Size = New System.Drawing.Size(60, 20)
        Me.txtLangCode.TabIndex = 47
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(6, 20)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(83, 13)
        Me.Label10.TabIndex = 46
        Me.Label10.Text = "Language Code"
        '
        'nudPageSize
        '
        Me.nudPageSize.Location = New System.Drawing.Point(95, 48)
        Me.nudPageSize.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudPageSize.Name = "nudPageSize"
        Me.nudPageSize.Size = New System.Drawing.Size(60, 20)
        Me.nudPageSize.TabIndex = 27
        '
        'chkVerboseAPIData
        '
        Me.chkVerboseAPIData.AutoSize = True
        Me.chkVerboseAPIData.Location = New System.Drawing.Point(9, 84)
        Me.chkVerboseAPIData.Name = "chkVerboseAPIData"
        Me.chkVerboseAPIData.Size = New System.Drawing.Size(111, 17)
        Me.chkVerboseAPIData.TabIndex = 34
        Me.chkVerboseAPIData.Text = "Verbose API Data"
        Me.chkVerboseAPIData.UseVisualStyleBackColor = True
        '
        'lblPageSize
        '
        Me.lblPageSize.AutoSize = True
        Me.lblPageSize.Location = New System.Drawing.Point(6, 52)
        Me.lblPageSize.Name = "lblPageSize"
        Me.lblPageSize.Size = New System.Drawing.Size(55, 13)
        Me.lblPageSize.TabIndex = 28
        Me.lblPageSize.Text = "Page Size"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.txtServerIP)
        Me.GroupBox4.Controls.Add(Me.btnTestXMP)
        Me.GroupBox4.Controls.Add(Me.lblServerIP)
        Me.GroupBox4.Controls.Add(Me.Label1)
        Me.GroupBox4.Controls.Add(Me.nudPort)
        Me.GroupBox4.Controls.Add(Me.chkUseHTTPS)
        Me.GroupBox4.Controls.Add(Me.txtUsername)
        Me.GroupBox4.Controls.Add(Me.lblUsername)
        Me.GroupBox4.Controls.Add(Me.txtPassword)
        Me.GroupBox4.Controls.Add(Me.lblPassword)
        Me.GroupBox4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox4.Location = New System.Drawing.Point(6, 6)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(265, 207)
        Me.GroupBox4.TabIndex = 44
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "XMP Babylon"
        '
        'txtServerIP
        '
        Me.txtServerIP.Location = New System.Drawing.Point(70, 17)
        Me.txtServerIP.Name = "txtServerIP"
        Me.txtServerIP.Size = New System.Drawing.Size(180, 20)
        Me.txtServerIP.TabIndex = 19
        '
        'btnTestXMP
        '
        Me.btnTestXMP.Location = New System.Drawing.Point(56, 153)
        Me.btnTestXMP.Name = "btnTestXMP"
        Me.btnTestXMP.Size = New System.Drawing.Size(162, 33)
        Me.btnTestXMP.TabIndex = 20
        Me.btnTestXMP.Text = "Test Babylon"
        Me.btnTestXMP.UseVisualStyleBackColor = True
        '
        'lblServerIP
        '
        Me.lblServerIP.AutoSize = True
        Me.lblServerIP.Location = New System.Drawing.Point(13, 21)
        Me.lblServerIP.Name = "lblServerIP"
        Me.lblServerIP.Size = New System.Drawing.Size(51, 13)
        Me.lblServerIP.TabIndex = 18
        Me.lblServerIP.Text = "Server IP"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(38, 52)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(26, 13)
        Me.Label1.TabIndex = 29
        Me.Label1.Text = "Port"
        '
        'nudPort
        '
        Me.nudPort.Location = New System.Drawing.Point(70, 48)
        Me.nudPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.nudPort.Name = "nudPort"
        Me.nudPort.Size = New System.Drawing.Size(74, 20)
        Me.nudPort.TabIndex = 30
        '
        'chkUseHTTPS
        '
        Me.chkUseHTTPS.AutoSize = True
        Me.chkUseHTTPS.Location = New System.Drawing.Point(154, 50)
        Me.chkUseHTTPS.Name = "chkUseHTTPS"
        Me.chkUseHTTPS.Size = New System.Drawing.Size(84, 17)
        Me.chkUseHTTPS.TabIndex = 33
        Me.chkUseHTTPS.Text = "Use HTTPS"
        Me.chkUseHTTPS.UseVisualStyleBackColor = True
        '
        'txtUsername
        '
        Me.txtUsername.Location = New System.Drawing.Point(70, 81)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(178, 20)
        Me.txtUsername.TabIndex = 25
        '
        'lblUsername
        '
        Me.lblUsername.AutoSize = True
        Me.lblUsername.Location = New System.Drawing.Point(9, 85)
        Me.lblUsername.Name = "lblUsername"
        Me.lblUsername.Size = New System.Drawing.Size(55, 13)
        Me.lblUsername.TabIndex = 23
        Me.lblUsername.Text = "Username"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(70, 113)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(178, 20)
        Me.txtPassword.TabIndex = 26
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(11, 117)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(53, 13)
        Me.lblPassword.TabIndex = 24
        Me.lblPassword.Text = "Password"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(15, 30)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(664, 322)
        Me.TabControl1.TabIndex = 45
        '
        'frmJaldelixDataSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(697, 576)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.lblServerSettings)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Text = "Jaldelix Data Manager"
        CType(Me.nudCMMPort, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        CType(Me.nudPanelRequestTimeout, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudSelectedPort, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage1.ResumeLayout(False)
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        CType(Me.nudPageSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        CType(Me.nudPort, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControl1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblServerSettings As Label
    Friend WithEvents btnOK As Button
    Friend WithEvents txtBoardIP As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents nudCMMPort As NumericUpDown
    Friend WithEvents Label3 As Label
    Friend WithEvents chkUseHTTPSCMM As CheckBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents txtStatus As TextBox
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents Label7 As Label
    Friend WithEvents nudPanelRequestTimeout As NumericUpDown
    Friend WithEvents chkSelectedMaster As CheckBox
    Friend WithEvents btnPingSelectedPanel As Button
    Friend WithEvents txtSelectedName As TextBox
    Friend WithEvents txtSelectedIP As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents btnCancel As Button
    Friend WithEvents nudSelectedPort As NumericUpDown
    Friend WithEvents chkSelectedHTTPs As CheckBox
    Friend WithEvents Label6 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents btnRemoveCMM As Button
    Friend WithEvents btnAddCMM As Button
    Friend WithEvents lsvPanels As ListView
    Friend WithEvents Name As ColumnHeader
    Friend WithEvents IP As ColumnHeader
    Friend WithEvents Port As ColumnHeader
    Friend WithEvents HTTPS As ColumnHeader
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents btnTestXMP As Button
    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents txtServerIP As TextBox
    Friend WithEvents lblServerIP As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents chkVerboseAPIData As CheckBox
    Friend WithEvents nudPort As NumericUpDown
    Friend WithEvents chkUseHTTPS As CheckBox
    Friend WithEvents nudPageSize As NumericUpDown
    Friend WithEvents lblPageSize As Label
    Friend WithEvents txtUsername As TextBox
    Friend WithEvents lblUsername As Label
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents lblPassword As Label
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents GroupBox5 As GroupBox
    Friend WithEvents txtLangCode As TextBox
    Friend WithEvents Label10 As Label
End Class
