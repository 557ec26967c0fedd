<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBrivoDataManager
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
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtAPIKey As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtWSAdminID As System.Windows.Forms.TextBox
    Friend WithEvents txtWSAdminPW As System.Windows.Forms.TextBox

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkVerboseData = New System.Windows.Forms.CheckBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtSites = New System.Windows.Forms.TextBox()
        Me.chkEventServerHTTPS = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.txtEventServerErrorEmails = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtEventServerName = New System.Windows.Forms.TextBox()
        Me.txtEventServerPort = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtEventServerURLSuffix = New System.Windows.Forms.TextBox()
        Me.txtEventServerURLPrefix = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtEventsHours = New System.Windows.Forms.TextBox()
        Me.txtWSAdminPW = New System.Windows.Forms.TextBox()
        Me.txtWSAdminID = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtAPIKey = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtClient_Secret = New System.Windows.Forms.TextBox()
        Me.txtClient_ID = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkVerboseData)
        Me.GroupBox1.Controls.Add(Me.Label11)
        Me.GroupBox1.Controls.Add(Me.txtSites)
        Me.GroupBox1.Controls.Add(Me.chkEventServerHTTPS)
        Me.GroupBox1.Controls.Add(Me.GroupBox2)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.txtEventsHours)
        Me.GroupBox1.Controls.Add(Me.txtWSAdminPW)
        Me.GroupBox1.Controls.Add(Me.txtWSAdminID)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.txtAPIKey)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Location = New System.Drawing.Point(10, 10)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(312, 664)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Brivo Set up"
        '
        'chkVerboseData
        '
        Me.chkVerboseData.Checked = True
        Me.chkVerboseData.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkVerboseData.Location = New System.Drawing.Point(16, 328)
        Me.chkVerboseData.Name = "chkVerboseData"
        Me.chkVerboseData.Size = New System.Drawing.Size(272, 24)
        Me.chkVerboseData.TabIndex = 11
        Me.chkVerboseData.Text = "Verbose Data"
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(16, 368)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(272, 24)
        Me.Label11.TabIndex = 10
        Me.Label11.Text = "Get Events for these site IDs Coma seperated. Blank for all."
        '
        'txtSites
        '
        Me.txtSites.Location = New System.Drawing.Point(16, 392)
        Me.txtSites.Name = "txtSites"
        Me.txtSites.Size = New System.Drawing.Size(272, 20)
        Me.txtSites.TabIndex = 9
        '
        'chkEventServerHTTPS
        '
        Me.chkEventServerHTTPS.Checked = True
        Me.chkEventServerHTTPS.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEventServerHTTPS.Location = New System.Drawing.Point(16, 424)
        Me.chkEventServerHTTPS.Name = "chkEventServerHTTPS"
        Me.chkEventServerHTTPS.Size = New System.Drawing.Size(160, 24)
        Me.chkEventServerHTTPS.TabIndex = 8
        Me.chkEventServerHTTPS.Text = "Host Server Uses HTTPS"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtEventServerErrorEmails)
        Me.GroupBox2.Controls.Add(Me.Label10)
        Me.GroupBox2.Controls.Add(Me.Label9)
        Me.GroupBox2.Controls.Add(Me.txtEventServerName)
        Me.GroupBox2.Controls.Add(Me.txtEventServerPort)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.txtEventServerURLSuffix)
        Me.GroupBox2.Controls.Add(Me.txtEventServerURLPrefix)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Location = New System.Drawing.Point(8, 464)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(288, 192)
        Me.GroupBox2.TabIndex = 7
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Event Server"
        '
        'txtEventServerErrorEmails
        '
        Me.txtEventServerErrorEmails.Location = New System.Drawing.Point(8, 160)
        Me.txtEventServerErrorEmails.Name = "txtEventServerErrorEmails"
        Me.txtEventServerErrorEmails.Size = New System.Drawing.Size(272, 20)
        Me.txtEventServerErrorEmails.TabIndex = 10
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(8, 144)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(272, 16)
        Me.Label10.TabIndex = 9
        Me.Label10.Text = "Error Emails (Comma Seperated)"
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(16, 96)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(272, 16)
        Me.Label9.TabIndex = 8
        Me.Label9.Text = "Name of the listening channel. Used for error logging."
        '
        'txtEventServerName
        '
        Me.txtEventServerName.Location = New System.Drawing.Point(8, 120)
        Me.txtEventServerName.Name = "txtEventServerName"
        Me.txtEventServerName.Size = New System.Drawing.Size(272, 20)
        Me.txtEventServerName.TabIndex = 7
        Me.txtEventServerName.Text = "XPressEntry"
        '
        'txtEventServerPort
        '
        Me.txtEventServerPort.Location = New System.Drawing.Point(216, 32)
        Me.txtEventServerPort.Name = "txtEventServerPort"
        Me.txtEventServerPort.Size = New System.Drawing.Size(64, 20)
        Me.txtEventServerPort.TabIndex = 6
        Me.txtEventServerPort.Text = "1111"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(152, 32)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(40, 16)
        Me.Label8.TabIndex = 5
        Me.Label8.Text = "Port:"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(24, 48)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(248, 16)
        Me.Label7.TabIndex = 4
        Me.Label7.Text = "Listening route.  Will be added to both after the port."
        '
        'txtEventServerURLSuffix
        '
        Me.txtEventServerURLSuffix.Location = New System.Drawing.Point(8, 64)
        Me.txtEventServerURLSuffix.Name = "txtEventServerURLSuffix"
        Me.txtEventServerURLSuffix.Size = New System.Drawing.Size(272, 20)
        Me.txtEventServerURLSuffix.TabIndex = 3
        Me.txtEventServerURLSuffix.Text = "/brivo_dispatcher/"
        '
        'txtEventServerURLPrefix
        '
        Me.txtEventServerURLPrefix.Location = New System.Drawing.Point(8, 24)
        Me.txtEventServerURLPrefix.Name = "txtEventServerURLPrefix"
        Me.txtEventServerURLPrefix.Size = New System.Drawing.Size(136, 20)
        Me.txtEventServerURLPrefix.TabIndex = 2
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(8, 8)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(272, 16)
        Me.Label6.TabIndex = 1
        Me.Label6.Text = "External IP Address"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(16, 104)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(40, 16)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "Name:"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(16, 276)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(272, 16)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Get events normally this many hours back"
        '
        'txtEventsHours
        '
        Me.txtEventsHours.Enabled = False
        Me.txtEventsHours.Location = New System.Drawing.Point(16, 296)
        Me.txtEventsHours.Name = "txtEventsHours"
        Me.txtEventsHours.Size = New System.Drawing.Size(160, 20)
        Me.txtEventsHours.TabIndex = 5
        '
        'txtWSAdminPW
        '
        Me.txtWSAdminPW.Location = New System.Drawing.Point(16, 240)
        Me.txtWSAdminPW.Name = "txtWSAdminPW"
        Me.txtWSAdminPW.Size = New System.Drawing.Size(160, 20)
        Me.txtWSAdminPW.TabIndex = 4
        '
        'txtWSAdminID
        '
        Me.txtWSAdminID.Location = New System.Drawing.Point(16, 200)
        Me.txtWSAdminID.Name = "txtWSAdminID"
        Me.txtWSAdminID.Size = New System.Drawing.Size(160, 20)
        Me.txtWSAdminID.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(16, 224)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(160, 16)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Admin Password"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 183)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(160, 17)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "API Admin Username"
        '
        'txtAPIKey
        '
        Me.txtAPIKey.Location = New System.Drawing.Point(16, 144)
        Me.txtAPIKey.Name = "txtAPIKey"
        Me.txtAPIKey.Size = New System.Drawing.Size(160, 20)
        Me.txtAPIKey.TabIndex = 0
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(16, 32)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(272, 100)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "You must contact Brivo to access credentials to use with the API.  " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "URL: ht" &
    "tps://developers.brivo.com/indexphp  " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Will take 2 days to get an account once reques" &
    "ted.  Submit the brivo account.  Setup Case. "
        '
        'txtClient_Secret
        '
        Me.txtClient_Secret.Location = New System.Drawing.Point(168, 700)
        Me.txtClient_Secret.Name = "txtClient_Secret"
        Me.txtClient_Secret.Size = New System.Drawing.Size(160, 20)
        Me.txtClient_Secret.TabIndex = 9
        '
        'txtClient_ID
        '
        Me.txtClient_ID.Location = New System.Drawing.Point(8, 700)
        Me.txtClient_ID.Name = "txtClient_ID"
        Me.txtClient_ID.Size = New System.Drawing.Size(160, 20)
        Me.txtClient_ID.TabIndex = 8
        '
        'Label12
        '
        Me.Label12.Location = New System.Drawing.Point(168, 680)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(160, 16)
        Me.Label12.TabIndex = 11
        Me.Label12.Text = "Client Secret"
        '
        'Label13
        '
        Me.Label13.Location = New System.Drawing.Point(8, 680)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(160, 17)
        Me.Label13.TabIndex = 10
        Me.Label13.Text = "Client_ID"
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(240, 250)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.TabIndex = 16
        Me.cmdCancel.Text = "Cancel"
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(240, 210)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.TabIndex = 15
        Me.cmdOK.Text = "OK"
        '
        'frmBrivoDataManager
        '
        Me.ClientSize = New System.Drawing.Size(330, 728)
        Me.Controls.Add(Me.txtClient_Secret)
        Me.Controls.Add(Me.txtClient_ID)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.GroupBox1)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(336, 800)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(336, 308)
        Me.Name = "frmBrivoDataManager"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Brivo Data Setup"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtEventsHours As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents txtEventServerErrorEmails As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents Label9 As Label
    Friend WithEvents txtEventServerName As TextBox
    Friend WithEvents txtEventServerPort As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents txtEventServerURLSuffix As TextBox
    Friend WithEvents txtEventServerURLPrefix As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents chkEventServerHTTPS As CheckBox
    Friend WithEvents txtSites As TextBox
    Friend WithEvents Label11 As Label
    Friend WithEvents txtClient_Secret As TextBox
    Friend WithEvents txtClient_ID As TextBox
    Friend WithEvents Label12 As Label
    Friend WithEvents Label13 As Label
    Friend WithEvents cmdCancel As Button
    Friend WithEvents cmdOK As Button
    Friend WithEvents chkVerboseData As CheckBox
End Class
