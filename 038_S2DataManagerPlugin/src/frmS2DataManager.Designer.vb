<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmS2DataManager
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
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.lblServerURL = New System.Windows.Forms.Label()
        Me.txtServerURL = New System.Windows.Forms.TextBox()
        Me.btnTestConnect = New System.Windows.Forms.Button()
        Me.txtStatus = New System.Windows.Forms.TextBox()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.lblUserName = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.chkUseUserAuthentication = New System.Windows.Forms.CheckBox()
        Me.btnPushUsers = New System.Windows.Forms.Button()
        Me.btnRemoveUsers = New System.Windows.Forms.Button()
        Me.chkLargePicturePull = New System.Windows.Forms.CheckBox()
        Me.btnUncheckAllUser = New System.Windows.Forms.Button()
        Me.btnCheckAllUser = New System.Windows.Forms.Button()
        Me.txtPartitionsUser = New System.Windows.Forms.TextBox()
        Me.clbPartitionsUser = New System.Windows.Forms.CheckedListBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.btnUncheckAllSystem = New System.Windows.Forms.Button()
        Me.btnCheckAllSystem = New System.Windows.Forms.Button()
        Me.txtPartitionsSystem = New System.Windows.Forms.TextBox()
        Me.clbPartitionsSystem = New System.Windows.Forms.CheckedListBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.dgvCardFormats = New System.Windows.Forms.DataGridView()
        Me.colCardFormat = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colFC = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colBitCount = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.txtCardFormats = New System.Windows.Forms.TextBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.chkUseFreedomMode = New System.Windows.Forms.CheckBox()
        Me.chkMusterOnly = New System.Windows.Forms.CheckBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.CtlCustomFields1 = New DataManagerBase.ctlCustomFields()
        Me.chkAddFormatsToBadgeIDs = New System.Windows.Forms.CheckBox()
        CType(Me.dgvCardFormats, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.Panel5.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblServerURL
        '
        Me.lblServerURL.AutoSize = True
        Me.lblServerURL.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblServerURL.Location = New System.Drawing.Point(6, 2)
        Me.lblServerURL.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblServerURL.Name = "lblServerURL"
        Me.lblServerURL.Size = New System.Drawing.Size(63, 13)
        Me.lblServerURL.TabIndex = 0
        Me.lblServerURL.Text = "Server URL"
        '
        'txtServerURL
        '
        Me.txtServerURL.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtServerURL.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtServerURL.Location = New System.Drawing.Point(8, 15)
        Me.txtServerURL.Margin = New System.Windows.Forms.Padding(2)
        Me.txtServerURL.Name = "txtServerURL"
        Me.txtServerURL.Size = New System.Drawing.Size(521, 20)
        Me.txtServerURL.TabIndex = 1
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnTestConnect.Location = New System.Drawing.Point(8, 114)
        Me.btnTestConnect.Margin = New System.Windows.Forms.Padding(2)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(106, 28)
        Me.btnTestConnect.TabIndex = 2
        Me.btnTestConnect.Text = "TestConnect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'txtStatus
        '
        Me.txtStatus.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtStatus.Location = New System.Drawing.Point(8, 183)
        Me.txtStatus.Margin = New System.Windows.Forms.Padding(2)
        Me.txtStatus.Multiline = True
        Me.txtStatus.Name = "txtStatus"
        Me.txtStatus.Size = New System.Drawing.Size(522, 133)
        Me.txtStatus.TabIndex = 3
        '
        'txtUsername
        '
        Me.txtUsername.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtUsername.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtUsername.Location = New System.Drawing.Point(8, 52)
        Me.txtUsername.Margin = New System.Windows.Forms.Padding(2)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(245, 20)
        Me.txtUsername.TabIndex = 5
        '
        'lblUserName
        '
        Me.lblUserName.AutoSize = True
        Me.lblUserName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUserName.Location = New System.Drawing.Point(6, 40)
        Me.lblUserName.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblUserName.Name = "lblUserName"
        Me.lblUserName.Size = New System.Drawing.Size(57, 13)
        Me.lblUserName.TabIndex = 4
        Me.lblUserName.Text = "UserName"
        '
        'txtPassword
        '
        Me.txtPassword.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPassword.Location = New System.Drawing.Point(8, 90)
        Me.txtPassword.Margin = New System.Windows.Forms.Padding(2)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(245, 20)
        Me.txtPassword.TabIndex = 7
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPassword.Location = New System.Drawing.Point(6, 78)
        Me.lblPassword.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(53, 13)
        Me.lblPassword.TabIndex = 6
        Me.lblPassword.Text = "Password"
        '
        'btnOK
        '
        Me.btnOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOK.Location = New System.Drawing.Point(118, 114)
        Me.btnOK.Margin = New System.Windows.Forms.Padding(2)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(135, 28)
        Me.btnOK.TabIndex = 8
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'chkUseUserAuthentication
        '
        Me.chkUseUserAuthentication.AutoSize = True
        Me.chkUseUserAuthentication.Checked = True
        Me.chkUseUserAuthentication.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUseUserAuthentication.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!)
        Me.chkUseUserAuthentication.Location = New System.Drawing.Point(567, 477)
        Me.chkUseUserAuthentication.Margin = New System.Windows.Forms.Padding(2)
        Me.chkUseUserAuthentication.Name = "chkUseUserAuthentication"
        Me.chkUseUserAuthentication.Size = New System.Drawing.Size(219, 29)
        Me.chkUseUserAuthentication.TabIndex = 9
        Me.chkUseUserAuthentication.Text = "User Authentication"
        Me.chkUseUserAuthentication.UseVisualStyleBackColor = True
        Me.chkUseUserAuthentication.Visible = False
        '
        'btnPushUsers
        '
        Me.btnPushUsers.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPushUsers.Location = New System.Drawing.Point(554, 526)
        Me.btnPushUsers.Margin = New System.Windows.Forms.Padding(2)
        Me.btnPushUsers.Name = "btnPushUsers"
        Me.btnPushUsers.Size = New System.Drawing.Size(108, 22)
        Me.btnPushUsers.TabIndex = 17
        Me.btnPushUsers.Text = "Add Users"
        Me.btnPushUsers.UseVisualStyleBackColor = True
        Me.btnPushUsers.Visible = False
        '
        'btnRemoveUsers
        '
        Me.btnRemoveUsers.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRemoveUsers.Location = New System.Drawing.Point(555, 551)
        Me.btnRemoveUsers.Margin = New System.Windows.Forms.Padding(2)
        Me.btnRemoveUsers.Name = "btnRemoveUsers"
        Me.btnRemoveUsers.Size = New System.Drawing.Size(107, 25)
        Me.btnRemoveUsers.TabIndex = 18
        Me.btnRemoveUsers.Text = "Remove Users"
        Me.btnRemoveUsers.UseVisualStyleBackColor = True
        Me.btnRemoveUsers.Visible = False
        '
        'chkLargePicturePull
        '
        Me.chkLargePicturePull.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkLargePicturePull.AutoSize = True
        Me.chkLargePicturePull.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLargePicturePull.Location = New System.Drawing.Point(295, 52)
        Me.chkLargePicturePull.Margin = New System.Windows.Forms.Padding(2)
        Me.chkLargePicturePull.Name = "chkLargePicturePull"
        Me.chkLargePicturePull.Size = New System.Drawing.Size(109, 17)
        Me.chkLargePicturePull.TabIndex = 19
        Me.chkLargePicturePull.Text = "Large Picture Pull"
        Me.chkLargePicturePull.UseVisualStyleBackColor = True
        '
        'btnUncheckAllUser
        '
        Me.btnUncheckAllUser.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnUncheckAllUser.Location = New System.Drawing.Point(110, 42)
        Me.btnUncheckAllUser.Margin = New System.Windows.Forms.Padding(2)
        Me.btnUncheckAllUser.Name = "btnUncheckAllUser"
        Me.btnUncheckAllUser.Size = New System.Drawing.Size(86, 26)
        Me.btnUncheckAllUser.TabIndex = 81
        Me.btnUncheckAllUser.Text = "Uncheck All"
        Me.btnUncheckAllUser.UseVisualStyleBackColor = True
        '
        'btnCheckAllUser
        '
        Me.btnCheckAllUser.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCheckAllUser.Location = New System.Drawing.Point(3, 42)
        Me.btnCheckAllUser.Margin = New System.Windows.Forms.Padding(2)
        Me.btnCheckAllUser.Name = "btnCheckAllUser"
        Me.btnCheckAllUser.Size = New System.Drawing.Size(86, 26)
        Me.btnCheckAllUser.TabIndex = 80
        Me.btnCheckAllUser.Text = "Check All"
        Me.btnCheckAllUser.UseVisualStyleBackColor = True
        '
        'txtPartitionsUser
        '
        Me.txtPartitionsUser.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPartitionsUser.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPartitionsUser.Location = New System.Drawing.Point(3, 18)
        Me.txtPartitionsUser.Margin = New System.Windows.Forms.Padding(2)
        Me.txtPartitionsUser.Name = "txtPartitionsUser"
        Me.txtPartitionsUser.ReadOnly = True
        Me.txtPartitionsUser.Size = New System.Drawing.Size(260, 20)
        Me.txtPartitionsUser.TabIndex = 79
        '
        'clbPartitionsUser
        '
        Me.clbPartitionsUser.CheckOnClick = True
        Me.clbPartitionsUser.Dock = System.Windows.Forms.DockStyle.Fill
        Me.clbPartitionsUser.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.clbPartitionsUser.FormattingEnabled = True
        Me.clbPartitionsUser.IntegralHeight = False
        Me.clbPartitionsUser.Location = New System.Drawing.Point(2, 77)
        Me.clbPartitionsUser.Margin = New System.Windows.Forms.Padding(2)
        Me.clbPartitionsUser.Name = "clbPartitionsUser"
        Me.clbPartitionsUser.Size = New System.Drawing.Size(265, 101)
        Me.clbPartitionsUser.TabIndex = 78
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(0, 0)
        Me.Label6.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(75, 13)
        Me.Label6.TabIndex = 77
        Me.Label6.Text = "User Partitions"
        '
        'btnUncheckAllSystem
        '
        Me.btnUncheckAllSystem.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnUncheckAllSystem.Location = New System.Drawing.Point(107, 42)
        Me.btnUncheckAllSystem.Margin = New System.Windows.Forms.Padding(2)
        Me.btnUncheckAllSystem.Name = "btnUncheckAllSystem"
        Me.btnUncheckAllSystem.Size = New System.Drawing.Size(86, 26)
        Me.btnUncheckAllSystem.TabIndex = 86
        Me.btnUncheckAllSystem.Text = "Uncheck All"
        Me.btnUncheckAllSystem.UseVisualStyleBackColor = True
        '
        'btnCheckAllSystem
        '
        Me.btnCheckAllSystem.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCheckAllSystem.Location = New System.Drawing.Point(3, 42)
        Me.btnCheckAllSystem.Margin = New System.Windows.Forms.Padding(2)
        Me.btnCheckAllSystem.Name = "btnCheckAllSystem"
        Me.btnCheckAllSystem.Size = New System.Drawing.Size(86, 26)
        Me.btnCheckAllSystem.TabIndex = 85
        Me.btnCheckAllSystem.Text = "Check All"
        Me.btnCheckAllSystem.UseVisualStyleBackColor = True
        '
        'txtPartitionsSystem
        '
        Me.txtPartitionsSystem.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPartitionsSystem.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPartitionsSystem.Location = New System.Drawing.Point(2, 18)
        Me.txtPartitionsSystem.Margin = New System.Windows.Forms.Padding(2)
        Me.txtPartitionsSystem.Name = "txtPartitionsSystem"
        Me.txtPartitionsSystem.ReadOnly = True
        Me.txtPartitionsSystem.Size = New System.Drawing.Size(259, 20)
        Me.txtPartitionsSystem.TabIndex = 84
        '
        'clbPartitionsSystem
        '
        Me.clbPartitionsSystem.CheckOnClick = True
        Me.clbPartitionsSystem.Dock = System.Windows.Forms.DockStyle.Fill
        Me.clbPartitionsSystem.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.clbPartitionsSystem.FormattingEnabled = True
        Me.clbPartitionsSystem.IntegralHeight = False
        Me.clbPartitionsSystem.Location = New System.Drawing.Point(271, 77)
        Me.clbPartitionsSystem.Margin = New System.Windows.Forms.Padding(2)
        Me.clbPartitionsSystem.Name = "clbPartitionsSystem"
        Me.clbPartitionsSystem.Size = New System.Drawing.Size(265, 101)
        Me.clbPartitionsSystem.TabIndex = 83
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(2, 0)
        Me.Label1.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(87, 13)
        Me.Label1.TabIndex = 82
        Me.Label1.Text = "System Partitions"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(3, 5)
        Me.Label2.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(132, 13)
        Me.Label2.TabIndex = 87
        Me.Label2.Text = "Card Format Facility Codes"
        '
        'dgvCardFormats
        '
        Me.dgvCardFormats.AllowUserToAddRows = False
        Me.dgvCardFormats.AllowUserToDeleteRows = False
        Me.dgvCardFormats.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvCardFormats.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.dgvCardFormats.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvCardFormats.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colCardFormat, Me.colFC, Me.colBitCount})
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvCardFormats.DefaultCellStyle = DataGridViewCellStyle4
        Me.dgvCardFormats.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvCardFormats.Location = New System.Drawing.Point(0, 0)
        Me.dgvCardFormats.Margin = New System.Windows.Forms.Padding(2)
        Me.dgvCardFormats.Name = "dgvCardFormats"
        Me.dgvCardFormats.RowHeadersWidth = 51
        Me.dgvCardFormats.RowTemplate.Height = 30
        Me.dgvCardFormats.Size = New System.Drawing.Size(534, 101)
        Me.dgvCardFormats.TabIndex = 88
        '
        'colCardFormat
        '
        Me.colCardFormat.HeaderText = "Card Format"
        Me.colCardFormat.MinimumWidth = 6
        Me.colCardFormat.Name = "colCardFormat"
        Me.colCardFormat.ReadOnly = True
        '
        'colFC
        '
        Me.colFC.HeaderText = "Facility Code"
        Me.colFC.MinimumWidth = 6
        Me.colFC.Name = "colFC"
        '
        'colBitCount
        '
        Me.colBitCount.HeaderText = "Bit Count"
        Me.colBitCount.MinimumWidth = 6
        Me.colBitCount.Name = "colBitCount"
        '
        'txtCardFormats
        '
        Me.txtCardFormats.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCardFormats.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCardFormats.Location = New System.Drawing.Point(269, 2)
        Me.txtCardFormats.Margin = New System.Windows.Forms.Padding(2)
        Me.txtCardFormats.Name = "txtCardFormats"
        Me.txtCardFormats.ReadOnly = True
        Me.txtCardFormats.Size = New System.Drawing.Size(261, 20)
        Me.txtCardFormats.TabIndex = 89
        '
        'Panel1
        '
        Me.Panel1.AutoScroll = True
        Me.Panel1.Controls.Add(Me.TabControl1)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(2)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(550, 344)
        Me.Panel1.TabIndex = 90
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Margin = New System.Windows.Forms.Padding(2)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(550, 344)
        Me.TabControl1.TabIndex = 91
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.chkAddFormatsToBadgeIDs)
        Me.TabPage1.Controls.Add(Me.chkUseFreedomMode)
        Me.TabPage1.Controls.Add(Me.chkMusterOnly)
        Me.TabPage1.Controls.Add(Me.lblServerURL)
        Me.TabPage1.Controls.Add(Me.chkLargePicturePull)
        Me.TabPage1.Controls.Add(Me.btnOK)
        Me.TabPage1.Controls.Add(Me.txtPassword)
        Me.TabPage1.Controls.Add(Me.txtServerURL)
        Me.TabPage1.Controls.Add(Me.txtStatus)
        Me.TabPage1.Controls.Add(Me.lblPassword)
        Me.TabPage1.Controls.Add(Me.txtUsername)
        Me.TabPage1.Controls.Add(Me.btnTestConnect)
        Me.TabPage1.Controls.Add(Me.lblUserName)
        Me.TabPage1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Margin = New System.Windows.Forms.Padding(2)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(2)
        Me.TabPage1.Size = New System.Drawing.Size(542, 318)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Connection"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'chkUseFreedomMode
        '
        Me.chkUseFreedomMode.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkUseFreedomMode.AutoSize = True
        Me.chkUseFreedomMode.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkUseFreedomMode.Location = New System.Drawing.Point(295, 100)
        Me.chkUseFreedomMode.Margin = New System.Windows.Forms.Padding(2)
        Me.chkUseFreedomMode.Name = "chkUseFreedomMode"
        Me.chkUseFreedomMode.Size = New System.Drawing.Size(204, 17)
        Me.chkUseFreedomMode.TabIndex = 21
        Me.chkUseFreedomMode.Text = "Use Freedom Mode to Send Activities"
        Me.chkUseFreedomMode.UseVisualStyleBackColor = True
        '
        'chkMusterOnly
        '
        Me.chkMusterOnly.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkMusterOnly.AutoSize = True
        Me.chkMusterOnly.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkMusterOnly.Location = New System.Drawing.Point(295, 76)
        Me.chkMusterOnly.Margin = New System.Windows.Forms.Padding(2)
        Me.chkMusterOnly.Name = "chkMusterOnly"
        Me.chkMusterOnly.Size = New System.Drawing.Size(82, 17)
        Me.chkMusterOnly.TabIndex = 20
        Me.chkMusterOnly.Text = "Muster Only"
        Me.chkMusterOnly.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.TableLayoutPanel1)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Margin = New System.Windows.Forms.Padding(2)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(2)
        Me.TabPage2.Size = New System.Drawing.Size(542, 318)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Data Pull"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.Panel5, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.clbPartitionsSystem, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.clbPartitionsUser, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Panel2, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Panel3, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Panel4, 0, 2)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(2, 2)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(2)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 4
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 75.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(538, 314)
        Me.TableLayoutPanel1.TabIndex = 90
        '
        'Panel5
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.Panel5, 2)
        Me.Panel5.Controls.Add(Me.dgvCardFormats)
        Me.Panel5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel5.Location = New System.Drawing.Point(2, 211)
        Me.Panel5.Margin = New System.Windows.Forms.Padding(2)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(534, 101)
        Me.Panel5.TabIndex = 87
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.Label6)
        Me.Panel2.Controls.Add(Me.btnCheckAllUser)
        Me.Panel2.Controls.Add(Me.btnUncheckAllUser)
        Me.Panel2.Controls.Add(Me.txtPartitionsUser)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(2, 2)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(2)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(265, 71)
        Me.Panel2.TabIndex = 84
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.Label1)
        Me.Panel3.Controls.Add(Me.btnCheckAllSystem)
        Me.Panel3.Controls.Add(Me.btnUncheckAllSystem)
        Me.Panel3.Controls.Add(Me.txtPartitionsSystem)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel3.Location = New System.Drawing.Point(271, 2)
        Me.Panel3.Margin = New System.Windows.Forms.Padding(2)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(265, 71)
        Me.Panel3.TabIndex = 85
        '
        'Panel4
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.Panel4, 2)
        Me.Panel4.Controls.Add(Me.txtCardFormats)
        Me.Panel4.Controls.Add(Me.Label2)
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel4.Location = New System.Drawing.Point(2, 182)
        Me.Panel4.Margin = New System.Windows.Forms.Padding(2)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(534, 25)
        Me.Panel4.TabIndex = 86
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.CtlCustomFields1)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Margin = New System.Windows.Forms.Padding(2)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(2)
        Me.TabPage3.Size = New System.Drawing.Size(542, 318)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Custom Mapping"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'CtlCustomFields1
        '
        Me.CtlCustomFields1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CtlCustomFields1.Location = New System.Drawing.Point(2, 2)
        Me.CtlCustomFields1.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.CtlCustomFields1.Name = "CtlCustomFields1"
        Me.CtlCustomFields1.Size = New System.Drawing.Size(538, 314)
        Me.CtlCustomFields1.TabIndex = 133
        '
        'chkAddFormatsToBadgeIDs
        '
        Me.chkAddFormatsToBadgeIDs.AutoSize = True
        Me.chkAddFormatsToBadgeIDs.Location = New System.Drawing.Point(295, 124)
        Me.chkAddFormatsToBadgeIDs.Name = "chkAddFormatsToBadgeIDs"
        Me.chkAddFormatsToBadgeIDs.Size = New System.Drawing.Size(153, 17)
        Me.chkAddFormatsToBadgeIDs.TabIndex = 23
        Me.chkAddFormatsToBadgeIDs.Text = "Add Badge Format to UIDs"
        Me.chkAddFormatsToBadgeIDs.UseVisualStyleBackColor = True
        '
        'frmS2DataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(550, 344)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.btnRemoveUsers)
        Me.Controls.Add(Me.btnPushUsers)
        Me.Controls.Add(Me.chkUseUserAuthentication)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "frmS2DataManager"
        Me.ShowIcon = False
        Me.Text = "S2 Data Manager"
        CType(Me.dgvCardFormats, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.Panel5.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblServerURL As Label
    Friend WithEvents txtServerURL As TextBox
    Friend WithEvents btnTestConnect As Button
    Friend WithEvents txtStatus As TextBox
    Friend WithEvents txtUsername As TextBox
    Friend WithEvents lblUserName As Label
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents lblPassword As Label
    Friend WithEvents btnOK As Button
    Friend WithEvents chkUseUserAuthentication As CheckBox
    Friend WithEvents btnPushUsers As Button
    Friend WithEvents btnRemoveUsers As Button
    Friend WithEvents chkLargePicturePull As CheckBox
    Friend WithEvents btnUncheckAllUser As Button
    Friend WithEvents btnCheckAllUser As Button
    Friend WithEvents txtPartitionsUser As TextBox
    Friend WithEvents clbPartitionsUser As CheckedListBox
    Friend WithEvents Label6 As Label
    Friend WithEvents btnUncheckAllSystem As Button
    Friend WithEvents btnCheckAllSystem As Button
    Friend WithEvents txtPartitionsSystem As TextBox
    Friend WithEvents clbPartitionsSystem As CheckedListBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents dgvCardFormats As DataGridView
    Friend WithEvents txtCardFormats As TextBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Panel3 As Panel
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents TabPage3 As TabPage
    Friend WithEvents Panel5 As Panel
    Friend WithEvents Panel4 As Panel
    Friend WithEvents CtlCustomFields1 As DataManagerBase.ctlCustomFields
    Friend WithEvents chkMusterOnly As CheckBox
    Friend WithEvents chkUseFreedomMode As CheckBox
    Friend WithEvents colCardFormat As DataGridViewTextBoxColumn
    Friend WithEvents colFC As DataGridViewTextBoxColumn
    Friend WithEvents colBitCount As DataGridViewTextBoxColumn
    Friend WithEvents chkAddFormatsToBadgeIDs As CheckBox
End Class
