<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDSXDataManager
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDSXDataManager))
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnSaveAndClose = New System.Windows.Forms.Button()
        Me.tabConnection = New System.Windows.Forms.TabPage()
        Me.chkTrustedConnection = New System.Windows.Forms.CheckBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.txtDSXConnStrPassword = New System.Windows.Forms.TextBox()
        Me.btnClear = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtDSXDbConnectionString = New System.Windows.Forms.TextBox()
        Me.txtResult = New System.Windows.Forms.TextBox()
        Me.lblConnectionString = New System.Windows.Forms.Label()
        Me.btnTestConnect = New System.Windows.Forms.Button()
        Me.txtDSXSql = New System.Windows.Forms.TextBox()
        Me.btnRun = New System.Windows.Forms.Button()
        Me.lblResult = New System.Windows.Forms.Label()
        Me.dgvDSXResult = New System.Windows.Forms.DataGridView()
        Me.lblSql = New System.Windows.Forms.Label()
        Me.tcDsx = New System.Windows.Forms.TabControl()
        Me.tabSettings = New System.Windows.Forms.TabPage()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.nudHoursOfActivitiesToDownload = New System.Windows.Forms.NumericUpDown()
        Me.gbOtherFilters = New System.Windows.Forms.GroupBox()
        Me.chkDownloadZones = New System.Windows.Forms.CheckBox()
        Me.chkDownloadDoors = New System.Windows.Forms.CheckBox()
        Me.gbImageFilters = New System.Windows.Forms.GroupBox()
        Me.chkDownloadPictures = New System.Windows.Forms.CheckBox()
        Me.label17 = New System.Windows.Forms.Label()
        Me.nudImagesPerQuery = New System.Windows.Forms.NumericUpDown()
        Me.txtImageDirectory = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.tabTest = New System.Windows.Forms.TabPage()
        Me.txtDSXSqlResult = New System.Windows.Forms.TextBox()
        Me.Panel1.SuspendLayout()
        Me.tabConnection.SuspendLayout()
        CType(Me.dgvDSXResult, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tcDsx.SuspendLayout()
        Me.tabSettings.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.nudHoursOfActivitiesToDownload, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbOtherFilters.SuspendLayout()
        Me.gbImageFilters.SuspendLayout()
        CType(Me.nudImagesPerQuery, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabTest.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnCancel)
        Me.Panel1.Controls.Add(Me.btnSaveAndClose)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 465)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(4)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(954, 50)
        Me.Panel1.TabIndex = 136
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(745, 6)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(185, 41)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnSaveAndClose
        '
        Me.btnSaveAndClose.Location = New System.Drawing.Point(552, 6)
        Me.btnSaveAndClose.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSaveAndClose.Name = "btnSaveAndClose"
        Me.btnSaveAndClose.Size = New System.Drawing.Size(185, 41)
        Me.btnSaveAndClose.TabIndex = 0
        Me.btnSaveAndClose.Text = "Save And Close"
        Me.btnSaveAndClose.UseVisualStyleBackColor = True
        '
        'tabConnection
        '
        Me.tabConnection.Controls.Add(Me.chkTrustedConnection)
        Me.tabConnection.Controls.Add(Me.lblPassword)
        Me.tabConnection.Controls.Add(Me.txtDSXConnStrPassword)
        Me.tabConnection.Controls.Add(Me.btnClear)
        Me.tabConnection.Controls.Add(Me.Label3)
        Me.tabConnection.Controls.Add(Me.txtDSXDbConnectionString)
        Me.tabConnection.Controls.Add(Me.txtResult)
        Me.tabConnection.Controls.Add(Me.lblConnectionString)
        Me.tabConnection.Controls.Add(Me.btnTestConnect)
        Me.tabConnection.Location = New System.Drawing.Point(4, 25)
        Me.tabConnection.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.tabConnection.Name = "tabConnection"
        Me.tabConnection.Padding = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.tabConnection.Size = New System.Drawing.Size(946, 486)
        Me.tabConnection.TabIndex = 0
        Me.tabConnection.Text = "Connection"
        Me.tabConnection.UseVisualStyleBackColor = True
        '
        'chkTrustedConnection
        '
        Me.chkTrustedConnection.AutoSize = True
        Me.chkTrustedConnection.Location = New System.Drawing.Point(15, 157)
        Me.chkTrustedConnection.Name = "chkTrustedConnection"
        Me.chkTrustedConnection.Size = New System.Drawing.Size(154, 21)
        Me.chkTrustedConnection.TabIndex = 61
        Me.chkTrustedConnection.Text = "Trusted Connection"
        Me.chkTrustedConnection.UseVisualStyleBackColor = True
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(11, 106)
        Me.lblPassword.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(185, 17)
        Me.lblPassword.TabIndex = 60
        Me.lblPassword.Text = "Connection String Password"
        '
        'txtDSXConnStrPassword
        '
        Me.txtDSXConnStrPassword.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDSXConnStrPassword.Location = New System.Drawing.Point(15, 126)
        Me.txtDSXConnStrPassword.Margin = New System.Windows.Forms.Padding(4)
        Me.txtDSXConnStrPassword.Name = "txtDSXConnStrPassword"
        Me.txtDSXConnStrPassword.Size = New System.Drawing.Size(911, 22)
        Me.txtDSXConnStrPassword.TabIndex = 5
        Me.txtDSXConnStrPassword.UseSystemPasswordChar = True
        '
        'btnClear
        '
        Me.btnClear.Location = New System.Drawing.Point(705, 174)
        Me.btnClear.Margin = New System.Windows.Forms.Padding(4)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(220, 42)
        Me.btnClear.TabIndex = 7
        Me.btnClear.Text = "Clear Results"
        Me.btnClear.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 220)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(48, 17)
        Me.Label3.TabIndex = 57
        Me.Label3.Text = "Result"
        '
        'txtDSXDbConnectionString
        '
        Me.txtDSXDbConnectionString.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDSXDbConnectionString.Location = New System.Drawing.Point(15, 25)
        Me.txtDSXDbConnectionString.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.txtDSXDbConnectionString.Multiline = True
        Me.txtDSXDbConnectionString.Name = "txtDSXDbConnectionString"
        Me.txtDSXDbConnectionString.Size = New System.Drawing.Size(911, 77)
        Me.txtDSXDbConnectionString.TabIndex = 4
        Me.txtDSXDbConnectionString.Text = "Data Source=dsx.corp.example,1433;Network Library=DBMSSOCN;Database=AcsData;Us" & _
            "er ID=dm_sa;Password=@Password"
        '
        'txtResult
        '
        Me.txtResult.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtResult.Location = New System.Drawing.Point(15, 252)
        Me.txtResult.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.txtResult.Multiline = True
        Me.txtResult.Name = "txtResult"
        Me.txtResult.Size = New System.Drawing.Size(911, 172)
        Me.txtResult.TabIndex = 8
        '
        'lblConnectionString
        '
        Me.lblConnectionString.AutoSize = True
        Me.lblConnectionString.Location = New System.Drawing.Point(11, 5)
        Me.lblConnectionString.Name = "lblConnectionString"
        Me.lblConnectionString.Size = New System.Drawing.Size(185, 17)
        Me.lblConnectionString.TabIndex = 1
        Me.lblConnectionString.Text = "Database Connection String"
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Location = New System.Drawing.Point(477, 174)
        Me.btnTestConnect.Margin = New System.Windows.Forms.Padding(4)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(220, 42)
        Me.btnTestConnect.TabIndex = 6
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'txtDSXSql
        '
        Me.txtDSXSql.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDSXSql.Location = New System.Drawing.Point(72, 33)
        Me.txtDSXSql.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.txtDSXSql.Name = "txtDSXSql"
        Me.txtDSXSql.Size = New System.Drawing.Size(601, 22)
        Me.txtDSXSql.TabIndex = 5
        '
        'btnRun
        '
        Me.btnRun.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRun.Location = New System.Drawing.Point(714, 30)
        Me.btnRun.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.btnRun.Name = "btnRun"
        Me.btnRun.Size = New System.Drawing.Size(163, 28)
        Me.btnRun.TabIndex = 4
        Me.btnRun.Text = "Run Query"
        Me.btnRun.UseVisualStyleBackColor = True
        '
        'lblResult
        '
        Me.lblResult.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblResult.AutoSize = True
        Me.lblResult.Location = New System.Drawing.Point(8, 108)
        Me.lblResult.Name = "lblResult"
        Me.lblResult.Size = New System.Drawing.Size(48, 17)
        Me.lblResult.TabIndex = 3
        Me.lblResult.Text = "Result"
        '
        'dgvDSXResult
        '
        Me.dgvDSXResult.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvDSXResult.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.dgvDSXResult.Location = New System.Drawing.Point(0, 188)
        Me.dgvDSXResult.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.dgvDSXResult.Name = "dgvDSXResult"
        Me.dgvDSXResult.RowHeadersWidth = 51
        Me.dgvDSXResult.RowTemplate.Height = 24
        Me.dgvDSXResult.Size = New System.Drawing.Size(946, 298)
        Me.dgvDSXResult.TabIndex = 2
        '
        'lblSql
        '
        Me.lblSql.AutoSize = True
        Me.lblSql.Location = New System.Drawing.Point(8, 36)
        Me.lblSql.Name = "lblSql"
        Me.lblSql.Size = New System.Drawing.Size(36, 17)
        Me.lblSql.TabIndex = 1
        Me.lblSql.Text = "SQL"
        '
        'tcDsx
        '
        Me.tcDsx.Controls.Add(Me.tabConnection)
        Me.tcDsx.Controls.Add(Me.tabSettings)
        Me.tcDsx.Controls.Add(Me.tabTest)
        Me.tcDsx.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tcDsx.Location = New System.Drawing.Point(0, 0)
        Me.tcDsx.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.tcDsx.Name = "tcDsx"
        Me.tcDsx.SelectedIndex = 0
        Me.tcDsx.Size = New System.Drawing.Size(954, 515)
        Me.tcDsx.TabIndex = 135
        '
        'tabSettings
        '
        Me.tabSettings.Controls.Add(Me.GroupBox1)
        Me.tabSettings.Controls.Add(Me.gbOtherFilters)
        Me.tabSettings.Controls.Add(Me.gbImageFilters)
        Me.tabSettings.Location = New System.Drawing.Point(4, 25)
        Me.tabSettings.Name = "tabSettings"
        Me.tabSettings.Padding = New System.Windows.Forms.Padding(3)
        Me.tabSettings.Size = New System.Drawing.Size(946, 486)
        Me.tabSettings.TabIndex = 2
        Me.tabSettings.Text = "Settings"
        Me.tabSettings.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.nudHoursOfActivitiesToDownload)
        Me.GroupBox1.Location = New System.Drawing.Point(9, 185)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(427, 165)
        Me.GroupBox1.TabIndex = 86
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Activity Settings"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(7, 25)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(208, 17)
        Me.Label5.TabIndex = 84
        Me.Label5.Text = "Hours of Activities To Download"
        '
        'nudHoursOfActivitiesToDownload
        '
        Me.nudHoursOfActivitiesToDownload.Location = New System.Drawing.Point(7, 46)
        Me.nudHoursOfActivitiesToDownload.Margin = New System.Windows.Forms.Padding(4)
        Me.nudHoursOfActivitiesToDownload.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.nudHoursOfActivitiesToDownload.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudHoursOfActivitiesToDownload.Name = "nudHoursOfActivitiesToDownload"
        Me.nudHoursOfActivitiesToDownload.Size = New System.Drawing.Size(208, 22)
        Me.nudHoursOfActivitiesToDownload.TabIndex = 85
        Me.nudHoursOfActivitiesToDownload.Value = New Decimal(New Integer() {24, 0, 0, 0})
        '
        'gbOtherFilters
        '
        Me.gbOtherFilters.Controls.Add(Me.chkDownloadZones)
        Me.gbOtherFilters.Controls.Add(Me.chkDownloadDoors)
        Me.gbOtherFilters.Location = New System.Drawing.Point(467, 16)
        Me.gbOtherFilters.Margin = New System.Windows.Forms.Padding(4)
        Me.gbOtherFilters.Name = "gbOtherFilters"
        Me.gbOtherFilters.Padding = New System.Windows.Forms.Padding(4)
        Me.gbOtherFilters.Size = New System.Drawing.Size(459, 153)
        Me.gbOtherFilters.TabIndex = 83
        Me.gbOtherFilters.TabStop = False
        Me.gbOtherFilters.Text = "Settings"
        '
        'chkDownloadZones
        '
        Me.chkDownloadZones.AutoSize = True
        Me.chkDownloadZones.Location = New System.Drawing.Point(8, 52)
        Me.chkDownloadZones.Margin = New System.Windows.Forms.Padding(4)
        Me.chkDownloadZones.Name = "chkDownloadZones"
        Me.chkDownloadZones.Size = New System.Drawing.Size(214, 21)
        Me.chkDownloadZones.TabIndex = 34
        Me.chkDownloadZones.Text = "Download Location As Zones"
        Me.chkDownloadZones.UseVisualStyleBackColor = True
        '
        'chkDownloadDoors
        '
        Me.chkDownloadDoors.AutoSize = True
        Me.chkDownloadDoors.Location = New System.Drawing.Point(8, 23)
        Me.chkDownloadDoors.Margin = New System.Windows.Forms.Padding(4)
        Me.chkDownloadDoors.Name = "chkDownloadDoors"
        Me.chkDownloadDoors.Size = New System.Drawing.Size(134, 21)
        Me.chkDownloadDoors.TabIndex = 33
        Me.chkDownloadDoors.Text = "Download Doors"
        Me.chkDownloadDoors.UseVisualStyleBackColor = True
        '
        'gbImageFilters
        '
        Me.gbImageFilters.Controls.Add(Me.chkDownloadPictures)
        Me.gbImageFilters.Controls.Add(Me.label17)
        Me.gbImageFilters.Controls.Add(Me.nudImagesPerQuery)
        Me.gbImageFilters.Controls.Add(Me.txtImageDirectory)
        Me.gbImageFilters.Controls.Add(Me.Label16)
        Me.gbImageFilters.Location = New System.Drawing.Point(9, 16)
        Me.gbImageFilters.Margin = New System.Windows.Forms.Padding(4)
        Me.gbImageFilters.Name = "gbImageFilters"
        Me.gbImageFilters.Padding = New System.Windows.Forms.Padding(4)
        Me.gbImageFilters.Size = New System.Drawing.Size(427, 153)
        Me.gbImageFilters.TabIndex = 82
        Me.gbImageFilters.TabStop = False
        Me.gbImageFilters.Text = "Image Settings"
        '
        'chkDownloadPictures
        '
        Me.chkDownloadPictures.AutoSize = True
        Me.chkDownloadPictures.Location = New System.Drawing.Point(8, 109)
        Me.chkDownloadPictures.Margin = New System.Windows.Forms.Padding(4)
        Me.chkDownloadPictures.Name = "chkDownloadPictures"
        Me.chkDownloadPictures.Size = New System.Drawing.Size(147, 21)
        Me.chkDownloadPictures.TabIndex = 82
        Me.chkDownloadPictures.Text = "Download Pictures"
        Me.chkDownloadPictures.UseVisualStyleBackColor = True
        '
        'label17
        '
        Me.label17.AutoSize = True
        Me.label17.Location = New System.Drawing.Point(8, 28)
        Me.label17.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.label17.Name = "label17"
        Me.label17.Size = New System.Drawing.Size(107, 17)
        Me.label17.TabIndex = 26
        Me.label17.Text = "Image Directory"
        '
        'nudImagesPerQuery
        '
        Me.nudImagesPerQuery.Increment = New Decimal(New Integer() {100, 0, 0, 0})
        Me.nudImagesPerQuery.Location = New System.Drawing.Point(133, 69)
        Me.nudImagesPerQuery.Margin = New System.Windows.Forms.Padding(4)
        Me.nudImagesPerQuery.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudImagesPerQuery.Name = "nudImagesPerQuery"
        Me.nudImagesPerQuery.Size = New System.Drawing.Size(113, 22)
        Me.nudImagesPerQuery.TabIndex = 81
        Me.nudImagesPerQuery.Value = New Decimal(New Integer() {500, 0, 0, 0})
        '
        'txtImageDirectory
        '
        Me.txtImageDirectory.Location = New System.Drawing.Point(133, 28)
        Me.txtImageDirectory.Margin = New System.Windows.Forms.Padding(4)
        Me.txtImageDirectory.Name = "txtImageDirectory"
        Me.txtImageDirectory.Size = New System.Drawing.Size(264, 22)
        Me.txtImageDirectory.TabIndex = 25
        Me.txtImageDirectory.Text = "\\dsx.corp.example\images"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(8, 69)
        Me.Label16.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(114, 17)
        Me.Label16.TabIndex = 80
        Me.Label16.Text = "Users Per Query"
        '
        'tabTest
        '
        Me.tabTest.Controls.Add(Me.txtDSXSql)
        Me.tabTest.Controls.Add(Me.txtDSXSqlResult)
        Me.tabTest.Controls.Add(Me.btnRun)
        Me.tabTest.Controls.Add(Me.lblResult)
        Me.tabTest.Controls.Add(Me.dgvDSXResult)
        Me.tabTest.Controls.Add(Me.lblSql)
        Me.tabTest.Location = New System.Drawing.Point(4, 25)
        Me.tabTest.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.tabTest.Name = "tabTest"
        Me.tabTest.Size = New System.Drawing.Size(946, 486)
        Me.tabTest.TabIndex = 1
        Me.tabTest.Text = "Test"
        Me.tabTest.UseVisualStyleBackColor = True
        '
        'txtDSXSqlResult
        '
        Me.txtDSXSqlResult.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDSXSqlResult.Location = New System.Drawing.Point(72, 104)
        Me.txtDSXSqlResult.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.txtDSXSqlResult.Multiline = True
        Me.txtDSXSqlResult.Name = "txtDSXSqlResult"
        Me.txtDSXSqlResult.Size = New System.Drawing.Size(601, 24)
        Me.txtDSXSqlResult.TabIndex = 0
        Me.txtDSXSqlResult.Visible = False
        '
        'frmDSXDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(954, 515)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.tcDsx)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MinimumSize = New System.Drawing.Size(967, 368)
        Me.Name = "frmDSXDataManager"
        Me.Text = "DSX Data Manager Setup"
        Me.Panel1.ResumeLayout(False)
        Me.tabConnection.ResumeLayout(False)
        Me.tabConnection.PerformLayout()
        CType(Me.dgvDSXResult, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tcDsx.ResumeLayout(False)
        Me.tabSettings.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.nudHoursOfActivitiesToDownload, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbOtherFilters.ResumeLayout(False)
        Me.gbOtherFilters.PerformLayout()
        Me.gbImageFilters.ResumeLayout(False)
        Me.gbImageFilters.PerformLayout()
        CType(Me.nudImagesPerQuery, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabTest.ResumeLayout(False)
        Me.tabTest.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnSaveAndClose As System.Windows.Forms.Button
    Friend WithEvents tabConnection As System.Windows.Forms.TabPage
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtDSXConnStrPassword As System.Windows.Forms.TextBox
    Friend WithEvents btnClear As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtDSXDbConnectionString As System.Windows.Forms.TextBox
    Friend WithEvents txtResult As System.Windows.Forms.TextBox
    Friend WithEvents lblConnectionString As System.Windows.Forms.Label
    Friend WithEvents btnTestConnect As System.Windows.Forms.Button
    Friend WithEvents txtDSXSql As System.Windows.Forms.TextBox
    Friend WithEvents btnRun As System.Windows.Forms.Button
    Friend WithEvents lblResult As System.Windows.Forms.Label
    Friend WithEvents dgvDSXResult As System.Windows.Forms.DataGridView
    Friend WithEvents lblSql As System.Windows.Forms.Label
    Friend WithEvents tcDsx As System.Windows.Forms.TabControl
    Friend WithEvents tabTest As System.Windows.Forms.TabPage
    Friend WithEvents txtDSXSqlResult As System.Windows.Forms.TextBox
    Friend WithEvents tabSettings As System.Windows.Forms.TabPage
    Private WithEvents txtImageDirectory As System.Windows.Forms.TextBox
    Private WithEvents label17 As System.Windows.Forms.Label
    Friend WithEvents nudImagesPerQuery As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents gbImageFilters As System.Windows.Forms.GroupBox
    Friend WithEvents gbOtherFilters As System.Windows.Forms.GroupBox
    Friend WithEvents chkDownloadDoors As System.Windows.Forms.CheckBox
    Friend WithEvents chkDownloadPictures As System.Windows.Forms.CheckBox
    Friend WithEvents chkDownloadZones As System.Windows.Forms.CheckBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents nudHoursOfActivitiesToDownload As System.Windows.Forms.NumericUpDown
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents chkTrustedConnection As System.Windows.Forms.CheckBox
End Class
