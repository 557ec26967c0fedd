<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBoschDataManager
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
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtTimestampFormat = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtPictureURL = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtConnStrPassword = New System.Windows.Forms.TextBox()
        Me.txtDbConnectionString = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.btnUseDbConn = New System.Windows.Forms.Button()
        Me.chkSendActivitiesOverDatabase = New System.Windows.Forms.CheckBox()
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
        Me.SuspendLayout()
        '
        'txtServer
        '
        Me.txtServer.Location = New System.Drawing.Point(12, 25)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(454, 20)
        Me.txtServer.TabIndex = 0
        Me.txtServer.Text = "accessserver.example"
        '
        'lblServer
        '
        Me.lblServer.AutoSize = True
        Me.lblServer.Location = New System.Drawing.Point(12, 9)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(38, 13)
        Me.lblServer.TabIndex = 1
        Me.lblServer.Text = "Server"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 87)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(53, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Password"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(12, 103)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(454, 20)
        Me.txtPassword.TabIndex = 2
        Me.txtPassword.Text = "YOUR_PASSWORD"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(55, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Username"
        '
        'txtUsername
        '
        Me.txtUsername.Location = New System.Drawing.Point(12, 64)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(454, 20)
        Me.txtUsername.TabIndex = 4
        Me.txtUsername.Text = "ACE_API"
        '
        'btnConnect
        '
        Me.btnConnect.Location = New System.Drawing.Point(290, 234)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(94, 23)
        Me.btnConnect.TabIndex = 6
        Me.btnConnect.Text = "Test API"
        Me.btnConnect.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(391, 234)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 7
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 247)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(37, 13)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Status"
        '
        'txtResult
        '
        Me.txtResult.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtResult.Location = New System.Drawing.Point(10, 263)
        Me.txtResult.Multiline = True
        Me.txtResult.Name = "txtResult"
        Me.txtResult.Size = New System.Drawing.Size(926, 151)
        Me.txtResult.TabIndex = 8
        '
        'btnUploadUsersAndCards
        '
        Me.btnUploadUsersAndCards.Location = New System.Drawing.Point(8, 420)
        Me.btnUploadUsersAndCards.Name = "btnUploadUsersAndCards"
        Me.btnUploadUsersAndCards.Size = New System.Drawing.Size(457, 34)
        Me.btnUploadUsersAndCards.TabIndex = 10
        Me.btnUploadUsersAndCards.Text = "Push User And Badge"
        Me.btnUploadUsersAndCards.UseVisualStyleBackColor = True
        Me.btnUploadUsersAndCards.Visible = False
        '
        'chkUseCardCode
        '
        Me.chkUseCardCode.AutoSize = True
        Me.chkUseCardCode.Location = New System.Drawing.Point(15, 208)
        Me.chkUseCardCode.Name = "chkUseCardCode"
        Me.chkUseCardCode.Size = New System.Drawing.Size(98, 17)
        Me.chkUseCardCode.TabIndex = 11
        Me.chkUseCardCode.Text = "Use Card Code"
        Me.chkUseCardCode.UseVisualStyleBackColor = True
        '
        'chkTrimCard
        '
        Me.chkTrimCard.AutoSize = True
        Me.chkTrimCard.Location = New System.Drawing.Point(119, 208)
        Me.chkTrimCard.Name = "chkTrimCard"
        Me.chkTrimCard.Size = New System.Drawing.Size(71, 17)
        Me.chkTrimCard.TabIndex = 12
        Me.chkTrimCard.Text = "Trim Card"
        Me.chkTrimCard.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 126)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(93, 13)
        Me.Label4.TabIndex = 14
        Me.Label4.Text = "Timestamp Format"
        Me.Label4.Visible = False
        '
        'txtTimestampFormat
        '
        Me.txtTimestampFormat.Location = New System.Drawing.Point(12, 142)
        Me.txtTimestampFormat.Name = "txtTimestampFormat"
        Me.txtTimestampFormat.Size = New System.Drawing.Size(454, 20)
        Me.txtTimestampFormat.TabIndex = 13
        Me.txtTimestampFormat.Text = "yyyy-MM-dd HH:mm:ss"
        Me.txtTimestampFormat.Visible = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 165)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(54, 13)
        Me.Label5.TabIndex = 16
        Me.Label5.Text = "Picture url"
        '
        'txtPictureURL
        '
        Me.txtPictureURL.Location = New System.Drawing.Point(12, 181)
        Me.txtPictureURL.Name = "txtPictureURL"
        Me.txtPictureURL.Size = New System.Drawing.Size(454, 20)
        Me.txtPictureURL.TabIndex = 15
        Me.txtPictureURL.Text = "http://accessserver.example/mgt/AccessEngine/CardholderImages/"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(480, 100)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(140, 13)
        Me.Label6.TabIndex = 64
        Me.Label6.Text = "Connection String Password"
        '
        'txtConnStrPassword
        '
        Me.txtConnStrPassword.Location = New System.Drawing.Point(480, 117)
        Me.txtConnStrPassword.Name = "txtConnStrPassword"
        Me.txtConnStrPassword.Size = New System.Drawing.Size(454, 20)
        Me.txtConnStrPassword.TabIndex = 63
        Me.txtConnStrPassword.UseSystemPasswordChar = True
        '
        'txtDbConnectionString
        '
        Me.txtDbConnectionString.Location = New System.Drawing.Point(480, 25)
        Me.txtDbConnectionString.Margin = New System.Windows.Forms.Padding(2)
        Me.txtDbConnectionString.Multiline = True
        Me.txtDbConnectionString.Name = "txtDbConnectionString"
        Me.txtDbConnectionString.Size = New System.Drawing.Size(452, 67)
        Me.txtDbConnectionString.TabIndex = 62
        Me.txtDbConnectionString.Text = "Data Source=localhost,1433;Trusted Connection=True;" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(480, 9)
        Me.Label7.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(140, 13)
        Me.Label7.TabIndex = 61
        Me.Label7.Text = "Database Connection String"
        '
        'btnUseDbConn
        '
        Me.btnUseDbConn.Location = New System.Drawing.Point(822, 142)
        Me.btnUseDbConn.Name = "btnUseDbConn"
        Me.btnUseDbConn.Size = New System.Drawing.Size(112, 23)
        Me.btnUseDbConn.TabIndex = 67
        Me.btnUseDbConn.Text = "Test Db Connection"
        Me.btnUseDbConn.UseVisualStyleBackColor = True
        '
        'chkSendActivitiesOverDatabase
        '
        Me.chkSendActivitiesOverDatabase.AutoSize = True
        Me.chkSendActivitiesOverDatabase.Location = New System.Drawing.Point(295, 208)
        Me.chkSendActivitiesOverDatabase.Name = "chkSendActivitiesOverDatabase"
        Me.chkSendActivitiesOverDatabase.Size = New System.Drawing.Size(171, 17)
        Me.chkSendActivitiesOverDatabase.TabIndex = 68
        Me.chkSendActivitiesOverDatabase.Text = "Send Activities Over Database"
        Me.chkSendActivitiesOverDatabase.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(478, 175)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(88, 13)
        Me.Label8.TabIndex = 71
        Me.Label8.Text = "Starting Event ID"
        '
        'txtStartingEvent
        '
        Me.txtStartingEvent.Location = New System.Drawing.Point(481, 191)
        Me.txtStartingEvent.Name = "txtStartingEvent"
        Me.txtStartingEvent.Size = New System.Drawing.Size(85, 20)
        Me.txtStartingEvent.TabIndex = 72
        Me.txtStartingEvent.Text = "0"
        '
        'txtLastEvent
        '
        Me.txtLastEvent.Location = New System.Drawing.Point(572, 191)
        Me.txtLastEvent.Name = "txtLastEvent"
        Me.txtLastEvent.ReadOnly = True
        Me.txtLastEvent.Size = New System.Drawing.Size(85, 20)
        Me.txtLastEvent.TabIndex = 74
        Me.txtLastEvent.Text = "0"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(569, 175)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(86, 13)
        Me.Label9.TabIndex = 73
        Me.Label9.Text = "Current Event ID"
        '
        'btnUpdateCurrentEventID
        '
        Me.btnUpdateCurrentEventID.Location = New System.Drawing.Point(572, 217)
        Me.btnUpdateCurrentEventID.Name = "btnUpdateCurrentEventID"
        Me.btnUpdateCurrentEventID.Size = New System.Drawing.Size(85, 23)
        Me.btnUpdateCurrentEventID.TabIndex = 75
        Me.btnUpdateCurrentEventID.Text = "Update Current Event ID"
        Me.btnUpdateCurrentEventID.UseVisualStyleBackColor = True
        '
        'txtMyIP
        '
        Me.txtMyIP.Location = New System.Drawing.Point(664, 191)
        Me.txtMyIP.Name = "txtMyIP"
        Me.txtMyIP.Size = New System.Drawing.Size(117, 20)
        Me.txtMyIP.TabIndex = 77
        Me.txtMyIP.Text = "10.10.32.38"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(661, 175)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(75, 13)
        Me.Label10.TabIndex = 76
        Me.Label10.Text = "My IP Address"
        '
        'txtMusterReaderIdentifier
        '
        Me.txtMusterReaderIdentifier.Location = New System.Drawing.Point(664, 234)
        Me.txtMusterReaderIdentifier.Name = "txtMusterReaderIdentifier"
        Me.txtMusterReaderIdentifier.Size = New System.Drawing.Size(270, 20)
        Me.txtMusterReaderIdentifier.TabIndex = 79
        Me.txtMusterReaderIdentifier.Text = "muster"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(661, 218)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(120, 13)
        Me.Label11.TabIndex = 78
        Me.Label11.Text = "Muster Reader Identifier"
        '
        'chkMusterIdentifierStartsWith
        '
        Me.chkMusterIdentifierStartsWith.AutoSize = True
        Me.chkMusterIdentifierStartsWith.Location = New System.Drawing.Point(856, 217)
        Me.chkMusterIdentifierStartsWith.Name = "chkMusterIdentifierStartsWith"
        Me.chkMusterIdentifierStartsWith.Size = New System.Drawing.Size(78, 17)
        Me.chkMusterIdentifierStartsWith.TabIndex = 80
        Me.chkMusterIdentifierStartsWith.Text = "Starts With"
        Me.chkMusterIdentifierStartsWith.UseVisualStyleBackColor = True
        '
        'txtEventPort
        '
        Me.txtEventPort.Location = New System.Drawing.Point(787, 191)
        Me.txtEventPort.Name = "txtEventPort"
        Me.txtEventPort.Size = New System.Drawing.Size(117, 20)
        Me.txtEventPort.TabIndex = 82
        Me.txtEventPort.Text = "1235"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(784, 175)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(57, 13)
        Me.Label12.TabIndex = 81
        Me.Label12.Text = "Event Port"
        '
        'chkMultiThreadedEvents
        '
        Me.chkMultiThreadedEvents.AutoSize = True
        Me.chkMultiThreadedEvents.Checked = True
        Me.chkMultiThreadedEvents.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkMultiThreadedEvents.Location = New System.Drawing.Point(480, 221)
        Me.chkMultiThreadedEvents.Name = "chkMultiThreadedEvents"
        Me.chkMultiThreadedEvents.Size = New System.Drawing.Size(78, 17)
        Me.chkMultiThreadedEvents.TabIndex = 83
        Me.chkMultiThreadedEvents.Text = "MT Events"
        Me.chkMultiThreadedEvents.UseVisualStyleBackColor = True
        '
        'frmBoschDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(942, 459)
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
        Me.Controls.Add(Me.chkSendActivitiesOverDatabase)
        Me.Controls.Add(Me.btnUseDbConn)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtConnStrPassword)
        Me.Controls.Add(Me.txtDbConnectionString)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtPictureURL)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtTimestampFormat)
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
        Me.Name = "frmBoschDataManager"
        Me.ShowIcon = False
        Me.Text = "BoschDataManager"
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
    Friend WithEvents Label4 As Label
    Friend WithEvents txtTimestampFormat As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents txtPictureURL As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents txtConnStrPassword As TextBox
    Friend WithEvents txtDbConnectionString As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents btnUseDbConn As Button
    Friend WithEvents chkSendActivitiesOverDatabase As CheckBox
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
End Class
