<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBosch5DataManager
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
        Me.txtServer = New System.Windows.Forms.TextBox()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.btnConnect = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtResult = New System.Windows.Forms.TextBox()
        Me.btnUploadUsersAndCards = New System.Windows.Forms.Button()
        Me.chkUseCardCode = New System.Windows.Forms.CheckBox()
        Me.chkTrimCard = New System.Windows.Forms.CheckBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtACEDbConnStrPassword = New System.Windows.Forms.TextBox()
        Me.txtACEDbConnectionString = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.btnTestACEDb = New System.Windows.Forms.Button()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtStartingEvent = New System.Windows.Forms.TextBox()
        Me.txtLastEvent = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.btnUpdateCurrentEventID = New System.Windows.Forms.Button()
        Me.txtMyIP = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtMusterReaderIdentifier = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.chkMusterIdentifierStartsWith = New System.Windows.Forms.CheckBox()
        Me.txtEventPort = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.chkMultiThreadedEvents = New System.Windows.Forms.CheckBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtEventLogDbConnStrPassword = New System.Windows.Forms.TextBox()
        Me.txtEventLogDbConnectionString = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.btnTestEventLogDB = New System.Windows.Forms.Button()
        Me.btnTestBothDBs = New System.Windows.Forms.Button()
        Me.chkDownloadPictures = New System.Windows.Forms.CheckBox()
        Me.nudPicturesPageSize = New System.Windows.Forms.NumericUpDown()
        Me.nudMinHoursOccupancy = New System.Windows.Forms.NumericUpDown()
        Me.Label13 = New System.Windows.Forms.Label()
        CType(Me.nudPicturesPageSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMinHoursOccupancy, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtServer
        '
        Me.txtServer.Location = New System.Drawing.Point(16, 31)
        Me.txtServer.Margin = New System.Windows.Forms.Padding(4)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(604, 22)
        Me.txtServer.TabIndex = 0
        Me.txtServer.Text = "accessserver.example"
        '
        'lblServer
        '
        Me.lblServer.AutoSize = True
        Me.lblServer.Location = New System.Drawing.Point(16, 11)
        Me.lblServer.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(47, 16)
        Me.lblServer.TabIndex = 1
        Me.lblServer.Text = "Server"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 107)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(67, 16)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Password"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(16, 127)
        Me.txtPassword.Margin = New System.Windows.Forms.Padding(4)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(604, 22)
        Me.txtPassword.TabIndex = 2
        Me.txtPassword.Text = "<password>"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 59)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(70, 16)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Username"
        '
        'txtUsername
        '
        Me.txtUsername.Location = New System.Drawing.Point(16, 79)
        Me.txtUsername.Margin = New System.Windows.Forms.Padding(4)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(604, 22)
        Me.txtUsername.TabIndex = 4
        Me.txtUsername.Text = "ACE_API"
        '
        'btnConnect
        '
        Me.btnConnect.Location = New System.Drawing.Point(388, 159)
        Me.btnConnect.Margin = New System.Windows.Forms.Padding(4)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(125, 28)
        Me.btnConnect.TabIndex = 6
        Me.btnConnect.Text = "Test API"
        Me.btnConnect.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(521, 159)
        Me.btnClose.Margin = New System.Windows.Forms.Padding(4)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(100, 28)
        Me.btnClose.TabIndex = 7
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 411)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(44, 16)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Status"
        '
        'txtResult
        '
        Me.txtResult.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtResult.Location = New System.Drawing.Point(11, 431)
        Me.txtResult.Margin = New System.Windows.Forms.Padding(4)
        Me.txtResult.Multiline = True
        Me.txtResult.Name = "txtResult"
        Me.txtResult.Size = New System.Drawing.Size(1249, 185)
        Me.txtResult.TabIndex = 8
        '
        'btnUploadUsersAndCards
        '
        Me.btnUploadUsersAndCards.Location = New System.Drawing.Point(11, 624)
        Me.btnUploadUsersAndCards.Margin = New System.Windows.Forms.Padding(4)
        Me.btnUploadUsersAndCards.Name = "btnUploadUsersAndCards"
        Me.btnUploadUsersAndCards.Size = New System.Drawing.Size(609, 42)
        Me.btnUploadUsersAndCards.TabIndex = 10
        Me.btnUploadUsersAndCards.Text = "Push User And Badge"
        Me.btnUploadUsersAndCards.UseVisualStyleBackColor = True
        Me.btnUploadUsersAndCards.Visible = False
        '
        'chkUseCardCode
        '
        Me.chkUseCardCode.AutoSize = True
        Me.chkUseCardCode.Location = New System.Drawing.Point(370, 202)
        Me.chkUseCardCode.Margin = New System.Windows.Forms.Padding(4)
        Me.chkUseCardCode.Name = "chkUseCardCode"
        Me.chkUseCardCode.Size = New System.Drawing.Size(122, 20)
        Me.chkUseCardCode.TabIndex = 11
        Me.chkUseCardCode.Text = "Use Card Code"
        Me.chkUseCardCode.UseVisualStyleBackColor = True
        '
        'chkTrimCard
        '
        Me.chkTrimCard.AutoSize = True
        Me.chkTrimCard.Location = New System.Drawing.Point(520, 202)
        Me.chkTrimCard.Margin = New System.Windows.Forms.Padding(4)
        Me.chkTrimCard.Name = "chkTrimCard"
        Me.chkTrimCard.Size = New System.Drawing.Size(88, 20)
        Me.chkTrimCard.TabIndex = 12
        Me.chkTrimCard.Text = "Trim Card"
        Me.chkTrimCard.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(640, 123)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(174, 16)
        Me.Label6.TabIndex = 64
        Me.Label6.Text = "Connection String Password"
        '
        'txtACEDbConnStrPassword
        '
        Me.txtACEDbConnStrPassword.Location = New System.Drawing.Point(640, 144)
        Me.txtACEDbConnStrPassword.Margin = New System.Windows.Forms.Padding(4)
        Me.txtACEDbConnStrPassword.Name = "txtACEDbConnStrPassword"
        Me.txtACEDbConnStrPassword.Size = New System.Drawing.Size(604, 22)
        Me.txtACEDbConnStrPassword.TabIndex = 63
        Me.txtACEDbConnStrPassword.UseSystemPasswordChar = True
        '
        'txtACEDbConnectionString
        '
        Me.txtACEDbConnectionString.Location = New System.Drawing.Point(640, 31)
        Me.txtACEDbConnectionString.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.txtACEDbConnectionString.Multiline = True
        Me.txtACEDbConnectionString.Name = "txtACEDbConnectionString"
        Me.txtACEDbConnectionString.Size = New System.Drawing.Size(601, 82)
        Me.txtACEDbConnectionString.TabIndex = 62
        Me.txtACEDbConnectionString.Text = "Data Source=localhost,1433;Trusted_Connection=True;" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(640, 11)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(163, 16)
        Me.Label7.TabIndex = 61
        Me.Label7.Text = "ACE DB Connection String"
        '
        'btnTestACEDb
        '
        Me.btnTestACEDb.Location = New System.Drawing.Point(1112, 395)
        Me.btnTestACEDb.Margin = New System.Windows.Forms.Padding(4)
        Me.btnTestACEDb.Name = "btnTestACEDb"
        Me.btnTestACEDb.Size = New System.Drawing.Size(149, 28)
        Me.btnTestACEDb.TabIndex = 67
        Me.btnTestACEDb.Text = "Test ACE DB"
        Me.btnTestACEDb.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(16, 258)
        Me.Label8.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(105, 16)
        Me.Label8.TabIndex = 71
        Me.Label8.Text = "Starting Event ID"
        '
        'txtStartingEvent
        '
        Me.txtStartingEvent.Location = New System.Drawing.Point(20, 278)
        Me.txtStartingEvent.Margin = New System.Windows.Forms.Padding(4)
        Me.txtStartingEvent.Name = "txtStartingEvent"
        Me.txtStartingEvent.Size = New System.Drawing.Size(112, 22)
        Me.txtStartingEvent.TabIndex = 72
        Me.txtStartingEvent.Text = "0"
        '
        'txtLastEvent
        '
        Me.txtLastEvent.Location = New System.Drawing.Point(141, 278)
        Me.txtLastEvent.Margin = New System.Windows.Forms.Padding(4)
        Me.txtLastEvent.Name = "txtLastEvent"
        Me.txtLastEvent.ReadOnly = True
        Me.txtLastEvent.Size = New System.Drawing.Size(112, 22)
        Me.txtLastEvent.TabIndex = 74
        Me.txtLastEvent.Text = "0"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(137, 258)
        Me.Label9.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(102, 16)
        Me.Label9.TabIndex = 73
        Me.Label9.Text = "Current Event ID"
        '
        'btnUpdateCurrentEventID
        '
        Me.btnUpdateCurrentEventID.Location = New System.Drawing.Point(141, 310)
        Me.btnUpdateCurrentEventID.Margin = New System.Windows.Forms.Padding(4)
        Me.btnUpdateCurrentEventID.Name = "btnUpdateCurrentEventID"
        Me.btnUpdateCurrentEventID.Size = New System.Drawing.Size(113, 28)
        Me.btnUpdateCurrentEventID.TabIndex = 75
        Me.btnUpdateCurrentEventID.Text = "Update Current Event ID"
        Me.btnUpdateCurrentEventID.UseVisualStyleBackColor = True
        '
        'txtMyIP
        '
        Me.txtMyIP.Location = New System.Drawing.Point(264, 278)
        Me.txtMyIP.Margin = New System.Windows.Forms.Padding(4)
        Me.txtMyIP.Name = "txtMyIP"
        Me.txtMyIP.Size = New System.Drawing.Size(155, 22)
        Me.txtMyIP.TabIndex = 77
        Me.txtMyIP.Text = "10.10.32.38"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(260, 258)
        Me.Label10.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(94, 16)
        Me.Label10.TabIndex = 76
        Me.Label10.Text = "My IP Address"
        '
        'txtMusterReaderIdentifier
        '
        Me.txtMusterReaderIdentifier.Location = New System.Drawing.Point(264, 331)
        Me.txtMusterReaderIdentifier.Margin = New System.Windows.Forms.Padding(4)
        Me.txtMusterReaderIdentifier.Name = "txtMusterReaderIdentifier"
        Me.txtMusterReaderIdentifier.Size = New System.Drawing.Size(359, 22)
        Me.txtMusterReaderIdentifier.TabIndex = 79
        Me.txtMusterReaderIdentifier.Text = "muster"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(260, 311)
        Me.Label11.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(149, 16)
        Me.Label11.TabIndex = 78
        Me.Label11.Text = "Muster Reader Identifier"
        '
        'chkMusterIdentifierStartsWith
        '
        Me.chkMusterIdentifierStartsWith.AutoSize = True
        Me.chkMusterIdentifierStartsWith.Location = New System.Drawing.Point(520, 310)
        Me.chkMusterIdentifierStartsWith.Margin = New System.Windows.Forms.Padding(4)
        Me.chkMusterIdentifierStartsWith.Name = "chkMusterIdentifierStartsWith"
        Me.chkMusterIdentifierStartsWith.Size = New System.Drawing.Size(92, 20)
        Me.chkMusterIdentifierStartsWith.TabIndex = 80
        Me.chkMusterIdentifierStartsWith.Text = "Starts With"
        Me.chkMusterIdentifierStartsWith.UseVisualStyleBackColor = True
        '
        'txtEventPort
        '
        Me.txtEventPort.Location = New System.Drawing.Point(428, 278)
        Me.txtEventPort.Margin = New System.Windows.Forms.Padding(4)
        Me.txtEventPort.Name = "txtEventPort"
        Me.txtEventPort.Size = New System.Drawing.Size(155, 22)
        Me.txtEventPort.TabIndex = 82
        Me.txtEventPort.Text = "1235"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(424, 258)
        Me.Label12.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(68, 16)
        Me.Label12.TabIndex = 81
        Me.Label12.Text = "Event Port"
        '
        'chkMultiThreadedEvents
        '
        Me.chkMultiThreadedEvents.AutoSize = True
        Me.chkMultiThreadedEvents.Checked = True
        Me.chkMultiThreadedEvents.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkMultiThreadedEvents.Location = New System.Drawing.Point(19, 315)
        Me.chkMultiThreadedEvents.Margin = New System.Windows.Forms.Padding(4)
        Me.chkMultiThreadedEvents.Name = "chkMultiThreadedEvents"
        Me.chkMultiThreadedEvents.Size = New System.Drawing.Size(93, 20)
        Me.chkMultiThreadedEvents.TabIndex = 83
        Me.chkMultiThreadedEvents.Text = "MT Events"
        Me.chkMultiThreadedEvents.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(644, 314)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(174, 16)
        Me.Label4.TabIndex = 87
        Me.Label4.Text = "Connection String Password"
        '
        'txtEventLogDbConnStrPassword
        '
        Me.txtEventLogDbConnStrPassword.Location = New System.Drawing.Point(644, 335)
        Me.txtEventLogDbConnStrPassword.Margin = New System.Windows.Forms.Padding(4)
        Me.txtEventLogDbConnStrPassword.Name = "txtEventLogDbConnStrPassword"
        Me.txtEventLogDbConnStrPassword.Size = New System.Drawing.Size(604, 22)
        Me.txtEventLogDbConnStrPassword.TabIndex = 86
        Me.txtEventLogDbConnStrPassword.UseSystemPasswordChar = True
        '
        'txtEventLogDbConnectionString
        '
        Me.txtEventLogDbConnectionString.Location = New System.Drawing.Point(644, 222)
        Me.txtEventLogDbConnectionString.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.txtEventLogDbConnectionString.Multiline = True
        Me.txtEventLogDbConnectionString.Name = "txtEventLogDbConnectionString"
        Me.txtEventLogDbConnectionString.Size = New System.Drawing.Size(601, 82)
        Me.txtEventLogDbConnectionString.TabIndex = 85
        Me.txtEventLogDbConnectionString.Text = "Data Source=localhost,1433;Trusted_Connection=True;" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(644, 202)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(196, 16)
        Me.Label5.TabIndex = 84
        Me.Label5.Text = "Event Log DB Connection String"
        '
        'btnTestEventLogDB
        '
        Me.btnTestEventLogDB.Location = New System.Drawing.Point(955, 395)
        Me.btnTestEventLogDB.Margin = New System.Windows.Forms.Padding(4)
        Me.btnTestEventLogDB.Name = "btnTestEventLogDB"
        Me.btnTestEventLogDB.Size = New System.Drawing.Size(149, 28)
        Me.btnTestEventLogDB.TabIndex = 88
        Me.btnTestEventLogDB.Text = "Test Event Log DB"
        Me.btnTestEventLogDB.UseVisualStyleBackColor = True
        '
        'btnTestBothDBs
        '
        Me.btnTestBothDBs.Location = New System.Drawing.Point(797, 395)
        Me.btnTestBothDBs.Margin = New System.Windows.Forms.Padding(4)
        Me.btnTestBothDBs.Name = "btnTestBothDBs"
        Me.btnTestBothDBs.Size = New System.Drawing.Size(149, 28)
        Me.btnTestBothDBs.TabIndex = 89
        Me.btnTestBothDBs.Text = "Test Both DBs"
        Me.btnTestBothDBs.UseVisualStyleBackColor = True
        '
        'chkDownloadPictures
        '
        Me.chkDownloadPictures.AutoSize = True
        Me.chkDownloadPictures.Location = New System.Drawing.Point(19, 167)
        Me.chkDownloadPictures.Margin = New System.Windows.Forms.Padding(4)
        Me.chkDownloadPictures.Name = "chkDownloadPictures"
        Me.chkDownloadPictures.Size = New System.Drawing.Size(214, 20)
        Me.chkDownloadPictures.TabIndex = 90
        Me.chkDownloadPictures.Text = "Download Pictures (Page Size)"
        Me.chkDownloadPictures.UseVisualStyleBackColor = True
        '
        'nudPicturesPageSize
        '
        Me.nudPicturesPageSize.Location = New System.Drawing.Point(240, 165)
        Me.nudPicturesPageSize.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.nudPicturesPageSize.Name = "nudPicturesPageSize"
        Me.nudPicturesPageSize.Size = New System.Drawing.Size(87, 22)
        Me.nudPicturesPageSize.TabIndex = 91
        '
        'nudMinHoursOccupancy
        '
        Me.nudMinHoursOccupancy.Location = New System.Drawing.Point(240, 199)
        Me.nudMinHoursOccupancy.Maximum = New Decimal(New Integer() {24, 0, 0, 0})
        Me.nudMinHoursOccupancy.Name = "nudMinHoursOccupancy"
        Me.nudMinHoursOccupancy.Size = New System.Drawing.Size(87, 22)
        Me.nudMinHoursOccupancy.TabIndex = 92
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(37, 202)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(196, 16)
        Me.Label13.TabIndex = 93
        Me.Label13.Text = "Min # Hours For Occupancy Pull"
        '
        'frmBosch5DataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1272, 681)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.nudMinHoursOccupancy)
        Me.Controls.Add(Me.nudPicturesPageSize)
        Me.Controls.Add(Me.chkDownloadPictures)
        Me.Controls.Add(Me.btnTestBothDBs)
        Me.Controls.Add(Me.btnTestEventLogDB)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtEventLogDbConnStrPassword)
        Me.Controls.Add(Me.txtEventLogDbConnectionString)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.chkMultiThreadedEvents)
        Me.Controls.Add(Me.txtEventPort)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.chkMusterIdentifierStartsWith)
        Me.Controls.Add(Me.txtMusterReaderIdentifier)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.txtMyIP)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.btnUpdateCurrentEventID)
        Me.Controls.Add(Me.txtLastEvent)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.txtStartingEvent)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.btnTestACEDb)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtACEDbConnStrPassword)
        Me.Controls.Add(Me.txtACEDbConnectionString)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.chkTrimCard)
        Me.Controls.Add(Me.chkUseCardCode)
        Me.Controls.Add(Me.btnUploadUsersAndCards)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtResult)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnConnect)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtUsername)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lblServer)
        Me.Controls.Add(Me.txtServer)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "frmBosch5DataManager"
        Me.ShowIcon = False
        Me.Text = "BoschDataManager"
        CType(Me.nudPicturesPageSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMinHoursOccupancy, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtServer As TextBox
    Friend WithEvents lblServer As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txtUsername As TextBox
    Friend WithEvents btnConnect As Button
    Friend WithEvents btnClose As Button
    Friend WithEvents Label3 As Label
    Friend WithEvents txtResult As TextBox
    Friend WithEvents btnUploadUsersAndCards As Button
    Friend WithEvents chkUseCardCode As CheckBox
    Friend WithEvents chkTrimCard As CheckBox
    Friend WithEvents Label6 As Label
    Friend WithEvents txtACEDbConnStrPassword As TextBox
    Friend WithEvents txtACEDbConnectionString As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents btnTestACEDb As Button
    Friend WithEvents Label8 As Label
    Friend WithEvents txtStartingEvent As TextBox
    Friend WithEvents txtLastEvent As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents btnUpdateCurrentEventID As Button
    Friend WithEvents txtMyIP As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents txtMusterReaderIdentifier As TextBox
    Friend WithEvents Label11 As Label
    Friend WithEvents chkMusterIdentifierStartsWith As CheckBox
    Friend WithEvents txtEventPort As TextBox
    Friend WithEvents Label12 As Label
    Friend WithEvents chkMultiThreadedEvents As CheckBox
    Friend WithEvents Label4 As Label
    Friend WithEvents txtEventLogDbConnStrPassword As TextBox
    Friend WithEvents txtEventLogDbConnectionString As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents btnTestEventLogDB As Button
    Friend WithEvents btnTestBothDBs As Button
    Friend WithEvents chkDownloadPictures As CheckBox
    Friend WithEvents nudPicturesPageSize As NumericUpDown
    Friend WithEvents nudMinHoursOccupancy As NumericUpDown
    Friend WithEvents Label13 As Label
End Class
