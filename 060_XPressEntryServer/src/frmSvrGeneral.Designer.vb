<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSvrGeneral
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSvrGeneral))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cboServiceHostname = New System.Windows.Forms.ComboBox()
        Me.lblServiceHostName = New System.Windows.Forms.Label()
        Me.txtServiceMachine = New System.Windows.Forms.TextBox()
        Me.txtServiceCertificateIdentity = New System.Windows.Forms.TextBox()
        Me.Label79 = New System.Windows.Forms.Label()
        Me.chkValidateServiceCert = New System.Windows.Forms.CheckBox()
        Me.btnSetupXPEServiceCertificate = New System.Windows.Forms.Button()
        Me.lblServiceStatus = New System.Windows.Forms.Label()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.Label36 = New System.Windows.Forms.Label()
        Me.cboServiceType = New System.Windows.Forms.ComboBox()
        Me.Label50 = New System.Windows.Forms.Label()
        Me.grbWebOccupancy = New System.Windows.Forms.GroupBox()
        Me.chkEnableWebOccupancy = New System.Windows.Forms.CheckBox()
        Me.btnWebOccupancyCertificate = New System.Windows.Forms.Button()
        Me.Label78 = New System.Windows.Forms.Label()
        Me.txtWebOccupancyPort = New System.Windows.Forms.TextBox()
        Me.GroupBox10 = New System.Windows.Forms.GroupBox()
        Me.btnRESTSSLCert = New System.Windows.Forms.Button()
        Me.chkEnableAuthentication = New System.Windows.Forms.CheckBox()
        Me.chkEnableRESTHelp = New System.Windows.Forms.CheckBox()
        Me.chkEnableREST = New System.Windows.Forms.CheckBox()
        Me.Label45 = New System.Windows.Forms.Label()
        Me.txtRESTPort = New System.Windows.Forms.TextBox()
        Me.Label44 = New System.Windows.Forms.Label()
        Me.txtRESTSSLPort = New System.Windows.Forms.TextBox()
        Me.grbSSL = New System.Windows.Forms.GroupBox()
        Me.txtSSLCertInfo = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.chkUseLegacyHTTPServer = New System.Windows.Forms.CheckBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtSSLCertThumbprint = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtWebsocketPushInterval = New System.Windows.Forms.TextBox()
        Me.chkSSLWebSocket = New System.Windows.Forms.CheckBox()
        Me.chkAllowHTTPWhileSSL = New System.Windows.Forms.CheckBox()
        Me.btnServerSSLCert = New System.Windows.Forms.Button()
        Me.chkEnableSSL = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtSSLPort = New System.Windows.Forms.TextBox()
        Me.grbLetsEncrypt = New System.Windows.Forms.GroupBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnClearLetsEncryptSettings = New System.Windows.Forms.Button()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.nudRenewalInterval = New System.Windows.Forms.NumericUpDown()
        Me.btnRenewLetsEncryptCert = New System.Windows.Forms.Button()
        Me.txtLELog = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtLetsEncryptAdminEmail = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtServerDomainName = New System.Windows.Forms.TextBox()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.grbWebOccupancy.SuspendLayout()
        Me.GroupBox10.SuspendLayout()
        Me.grbSSL.SuspendLayout()
        Me.grbLetsEncrypt.SuspendLayout()
        CType(Me.nudRenewalInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'cboServiceHostname
        '
        Me.cboServiceHostname.FormattingEnabled = True
        resources.ApplyResources(Me.cboServiceHostname, "cboServiceHostname")
        Me.cboServiceHostname.Name = "cboServiceHostname"
        '
        'lblServiceHostName
        '
        resources.ApplyResources(Me.lblServiceHostName, "lblServiceHostName")
        Me.lblServiceHostName.Name = "lblServiceHostName"
        '
        'txtServiceMachine
        '
        resources.ApplyResources(Me.txtServiceMachine, "txtServiceMachine")
        Me.txtServiceMachine.Name = "txtServiceMachine"
        '
        'txtServiceCertificateIdentity
        '
        resources.ApplyResources(Me.txtServiceCertificateIdentity, "txtServiceCertificateIdentity")
        Me.txtServiceCertificateIdentity.Name = "txtServiceCertificateIdentity"
        '
        'Label79
        '
        resources.ApplyResources(Me.Label79, "Label79")
        Me.Label79.Name = "Label79"
        '
        'chkValidateServiceCert
        '
        resources.ApplyResources(Me.chkValidateServiceCert, "chkValidateServiceCert")
        Me.chkValidateServiceCert.Name = "chkValidateServiceCert"
        Me.chkValidateServiceCert.UseVisualStyleBackColor = True
        '
        'btnSetupXPEServiceCertificate
        '
        Me.btnSetupXPEServiceCertificate.Image = My.Resources.Resources.unlock_dark
        resources.ApplyResources(Me.btnSetupXPEServiceCertificate, "btnSetupXPEServiceCertificate")
        Me.btnSetupXPEServiceCertificate.Name = "btnSetupXPEServiceCertificate"
        Me.btnSetupXPEServiceCertificate.UseVisualStyleBackColor = True
        '
        'lblServiceStatus
        '
        Me.lblServiceStatus.BackColor = System.Drawing.Color.White
        Me.lblServiceStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        resources.ApplyResources(Me.lblServiceStatus, "lblServiceStatus")
        Me.lblServiceStatus.Name = "lblServiceStatus"
        '
        'txtPort
        '
        resources.ApplyResources(Me.txtPort, "txtPort")
        Me.txtPort.Name = "txtPort"
        '
        'Label36
        '
        resources.ApplyResources(Me.Label36, "Label36")
        Me.Label36.Name = "Label36"
        '
        'cboServiceType
        '
        Me.cboServiceType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboServiceType.FormattingEnabled = True
        resources.ApplyResources(Me.cboServiceType, "cboServiceType")
        Me.cboServiceType.Name = "cboServiceType"
        '
        'Label50
        '
        resources.ApplyResources(Me.Label50, "Label50")
        Me.Label50.Name = "Label50"
        '
        'grbWebOccupancy
        '
        Me.grbWebOccupancy.Controls.Add(Me.chkEnableWebOccupancy)
        Me.grbWebOccupancy.Controls.Add(Me.btnWebOccupancyCertificate)
        Me.grbWebOccupancy.Controls.Add(Me.Label78)
        Me.grbWebOccupancy.Controls.Add(Me.txtWebOccupancyPort)
        resources.ApplyResources(Me.grbWebOccupancy, "grbWebOccupancy")
        Me.grbWebOccupancy.Name = "grbWebOccupancy"
        Me.grbWebOccupancy.TabStop = False
        '
        'chkEnableWebOccupancy
        '
        resources.ApplyResources(Me.chkEnableWebOccupancy, "chkEnableWebOccupancy")
        Me.chkEnableWebOccupancy.Checked = True
        Me.chkEnableWebOccupancy.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEnableWebOccupancy.Name = "chkEnableWebOccupancy"
        Me.chkEnableWebOccupancy.UseVisualStyleBackColor = True
        '
        'btnWebOccupancyCertificate
        '
        Me.btnWebOccupancyCertificate.Image = My.Resources.Resources.unlock_dark
        resources.ApplyResources(Me.btnWebOccupancyCertificate, "btnWebOccupancyCertificate")
        Me.btnWebOccupancyCertificate.Name = "btnWebOccupancyCertificate"
        Me.btnWebOccupancyCertificate.UseVisualStyleBackColor = True
        '
        'Label78
        '
        resources.ApplyResources(Me.Label78, "Label78")
        Me.Label78.Name = "Label78"
        '
        'txtWebOccupancyPort
        '
        resources.ApplyResources(Me.txtWebOccupancyPort, "txtWebOccupancyPort")
        Me.txtWebOccupancyPort.Name = "txtWebOccupancyPort"
        '
        'GroupBox10
        '
        Me.GroupBox10.Controls.Add(Me.btnRESTSSLCert)
        Me.GroupBox10.Controls.Add(Me.chkEnableAuthentication)
        Me.GroupBox10.Controls.Add(Me.chkEnableRESTHelp)
        Me.GroupBox10.Controls.Add(Me.chkEnableREST)
        Me.GroupBox10.Controls.Add(Me.Label45)
        Me.GroupBox10.Controls.Add(Me.txtRESTPort)
        Me.GroupBox10.Controls.Add(Me.Label44)
        Me.GroupBox10.Controls.Add(Me.txtRESTSSLPort)
        resources.ApplyResources(Me.GroupBox10, "GroupBox10")
        Me.GroupBox10.Name = "GroupBox10"
        Me.GroupBox10.TabStop = False
        '
        'btnRESTSSLCert
        '
        Me.btnRESTSSLCert.Image = My.Resources.Resources.unlock_dark
        resources.ApplyResources(Me.btnRESTSSLCert, "btnRESTSSLCert")
        Me.btnRESTSSLCert.Name = "btnRESTSSLCert"
        Me.btnRESTSSLCert.UseVisualStyleBackColor = True
        '
        'chkEnableAuthentication
        '
        resources.ApplyResources(Me.chkEnableAuthentication, "chkEnableAuthentication")
        Me.chkEnableAuthentication.Name = "chkEnableAuthentication"
        Me.chkEnableAuthentication.UseVisualStyleBackColor = True
        '
        'chkEnableRESTHelp
        '
        resources.ApplyResources(Me.chkEnableRESTHelp, "chkEnableRESTHelp")
        Me.chkEnableRESTHelp.Name = "chkEnableRESTHelp"
        Me.chkEnableRESTHelp.UseVisualStyleBackColor = True
        '
        'chkEnableREST
        '
        resources.ApplyResources(Me.chkEnableREST, "chkEnableREST")
        Me.chkEnableREST.Name = "chkEnableREST"
        Me.chkEnableREST.UseVisualStyleBackColor = True
        '
        'Label45
        '
        resources.ApplyResources(Me.Label45, "Label45")
        Me.Label45.Name = "Label45"
        '
        'txtRESTPort
        '
        resources.ApplyResources(Me.txtRESTPort, "txtRESTPort")
        Me.txtRESTPort.Name = "txtRESTPort"
        '
        'Label44
        '
        resources.ApplyResources(Me.Label44, "Label44")
        Me.Label44.Name = "Label44"
        '
        'txtRESTSSLPort
        '
        resources.ApplyResources(Me.txtRESTSSLPort, "txtRESTSSLPort")
        Me.txtRESTSSLPort.Name = "txtRESTSSLPort"
        '
        'grbSSL
        '
        Me.grbSSL.Controls.Add(Me.txtSSLCertInfo)
        Me.grbSSL.Controls.Add(Me.Label3)
        Me.grbSSL.Controls.Add(Me.chkUseLegacyHTTPServer)
        Me.grbSSL.Controls.Add(Me.Label1)
        Me.grbSSL.Controls.Add(Me.txtPort)
        Me.grbSSL.Controls.Add(Me.cboServiceHostname)
        Me.grbSSL.Controls.Add(Me.Label36)
        Me.grbSSL.Controls.Add(Me.Label9)
        Me.grbSSL.Controls.Add(Me.txtSSLCertThumbprint)
        Me.grbSSL.Controls.Add(Me.Label4)
        Me.grbSSL.Controls.Add(Me.txtWebsocketPushInterval)
        Me.grbSSL.Controls.Add(Me.chkSSLWebSocket)
        Me.grbSSL.Controls.Add(Me.chkAllowHTTPWhileSSL)
        Me.grbSSL.Controls.Add(Me.btnServerSSLCert)
        Me.grbSSL.Controls.Add(Me.chkEnableSSL)
        Me.grbSSL.Controls.Add(Me.Label5)
        Me.grbSSL.Controls.Add(Me.txtSSLPort)
        resources.ApplyResources(Me.grbSSL, "grbSSL")
        Me.grbSSL.Name = "grbSSL"
        Me.grbSSL.TabStop = False
        '
        'txtSSLCertInfo
        '
        resources.ApplyResources(Me.txtSSLCertInfo, "txtSSLCertInfo")
        Me.txtSSLCertInfo.Name = "txtSSLCertInfo"
        Me.txtSSLCertInfo.ReadOnly = True
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'chkUseLegacyHTTPServer
        '
        resources.ApplyResources(Me.chkUseLegacyHTTPServer, "chkUseLegacyHTTPServer")
        Me.chkUseLegacyHTTPServer.Name = "chkUseLegacyHTTPServer"
        Me.chkUseLegacyHTTPServer.UseVisualStyleBackColor = True
        '
        'Label9
        '
        resources.ApplyResources(Me.Label9, "Label9")
        Me.Label9.Name = "Label9"
        '
        'txtSSLCertThumbprint
        '
        resources.ApplyResources(Me.txtSSLCertThumbprint, "txtSSLCertThumbprint")
        Me.txtSSLCertThumbprint.Name = "txtSSLCertThumbprint"
        Me.txtSSLCertThumbprint.ReadOnly = True
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'txtWebsocketPushInterval
        '
        resources.ApplyResources(Me.txtWebsocketPushInterval, "txtWebsocketPushInterval")
        Me.txtWebsocketPushInterval.Name = "txtWebsocketPushInterval"
        '
        'chkSSLWebSocket
        '
        resources.ApplyResources(Me.chkSSLWebSocket, "chkSSLWebSocket")
        Me.chkSSLWebSocket.Checked = True
        Me.chkSSLWebSocket.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSSLWebSocket.Name = "chkSSLWebSocket"
        Me.chkSSLWebSocket.UseVisualStyleBackColor = True
        '
        'chkAllowHTTPWhileSSL
        '
        resources.ApplyResources(Me.chkAllowHTTPWhileSSL, "chkAllowHTTPWhileSSL")
        Me.chkAllowHTTPWhileSSL.Name = "chkAllowHTTPWhileSSL"
        Me.chkAllowHTTPWhileSSL.UseVisualStyleBackColor = True
        '
        'btnServerSSLCert
        '
        Me.btnServerSSLCert.Image = My.Resources.Resources.unlock_dark
        resources.ApplyResources(Me.btnServerSSLCert, "btnServerSSLCert")
        Me.btnServerSSLCert.Name = "btnServerSSLCert"
        Me.btnServerSSLCert.UseVisualStyleBackColor = True
        '
        'chkEnableSSL
        '
        resources.ApplyResources(Me.chkEnableSSL, "chkEnableSSL")
        Me.chkEnableSSL.Checked = True
        Me.chkEnableSSL.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEnableSSL.Name = "chkEnableSSL"
        Me.chkEnableSSL.UseVisualStyleBackColor = True
        '
        'Label5
        '
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.Name = "Label5"
        '
        'txtSSLPort
        '
        resources.ApplyResources(Me.txtSSLPort, "txtSSLPort")
        Me.txtSSLPort.Name = "txtSSLPort"
        '
        'grbLetsEncrypt
        '
        Me.grbLetsEncrypt.Controls.Add(Me.Label2)
        Me.grbLetsEncrypt.Controls.Add(Me.btnClearLetsEncryptSettings)
        Me.grbLetsEncrypt.Controls.Add(Me.Label8)
        Me.grbLetsEncrypt.Controls.Add(Me.nudRenewalInterval)
        Me.grbLetsEncrypt.Controls.Add(Me.btnRenewLetsEncryptCert)
        Me.grbLetsEncrypt.Controls.Add(Me.txtLELog)
        Me.grbLetsEncrypt.Controls.Add(Me.Label7)
        Me.grbLetsEncrypt.Controls.Add(Me.txtLetsEncryptAdminEmail)
        Me.grbLetsEncrypt.Controls.Add(Me.Label6)
        Me.grbLetsEncrypt.Controls.Add(Me.txtServerDomainName)
        resources.ApplyResources(Me.grbLetsEncrypt, "grbLetsEncrypt")
        Me.grbLetsEncrypt.Name = "grbLetsEncrypt"
        Me.grbLetsEncrypt.TabStop = False
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'btnClearLetsEncryptSettings
        '
        resources.ApplyResources(Me.btnClearLetsEncryptSettings, "btnClearLetsEncryptSettings")
        Me.btnClearLetsEncryptSettings.Name = "btnClearLetsEncryptSettings"
        Me.btnClearLetsEncryptSettings.UseVisualStyleBackColor = True
        '
        'Label8
        '
        resources.ApplyResources(Me.Label8, "Label8")
        Me.Label8.Name = "Label8"
        '
        'nudRenewalInterval
        '
        resources.ApplyResources(Me.nudRenewalInterval, "nudRenewalInterval")
        Me.nudRenewalInterval.Name = "nudRenewalInterval"
        '
        'btnRenewLetsEncryptCert
        '
        resources.ApplyResources(Me.btnRenewLetsEncryptCert, "btnRenewLetsEncryptCert")
        Me.btnRenewLetsEncryptCert.Name = "btnRenewLetsEncryptCert"
        Me.btnRenewLetsEncryptCert.UseVisualStyleBackColor = True
        '
        'txtLELog
        '
        resources.ApplyResources(Me.txtLELog, "txtLELog")
        Me.txtLELog.Name = "txtLELog"
        '
        'Label7
        '
        resources.ApplyResources(Me.Label7, "Label7")
        Me.Label7.Name = "Label7"
        '
        'txtLetsEncryptAdminEmail
        '
        resources.ApplyResources(Me.txtLetsEncryptAdminEmail, "txtLetsEncryptAdminEmail")
        Me.txtLetsEncryptAdminEmail.Name = "txtLetsEncryptAdminEmail"
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.Name = "Label6"
        '
        'txtServerDomainName
        '
        resources.ApplyResources(Me.txtServerDomainName, "txtServerDomainName")
        Me.txtServerDomainName.Name = "txtServerDomainName"
        '
        'FlowLayoutPanel1
        '
        resources.ApplyResources(Me.FlowLayoutPanel1, "FlowLayoutPanel1")
        Me.FlowLayoutPanel1.Controls.Add(Me.GroupBox1)
        Me.FlowLayoutPanel1.Controls.Add(Me.grbSSL)
        Me.FlowLayoutPanel1.Controls.Add(Me.grbLetsEncrypt)
        Me.FlowLayoutPanel1.Controls.Add(Me.grbWebOccupancy)
        Me.FlowLayoutPanel1.Controls.Add(Me.GroupBox10)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lblServiceStatus)
        Me.GroupBox1.Controls.Add(Me.Label50)
        Me.GroupBox1.Controls.Add(Me.lblServiceHostName)
        Me.GroupBox1.Controls.Add(Me.txtServiceMachine)
        Me.GroupBox1.Controls.Add(Me.cboServiceType)
        Me.GroupBox1.Controls.Add(Me.txtServiceCertificateIdentity)
        Me.GroupBox1.Controls.Add(Me.btnSetupXPEServiceCertificate)
        Me.GroupBox1.Controls.Add(Me.Label79)
        Me.GroupBox1.Controls.Add(Me.chkValidateServiceCert)
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = False
        '
        'frmSvrGeneral
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmSvrGeneral"
        Me.grbWebOccupancy.ResumeLayout(False)
        Me.grbWebOccupancy.PerformLayout()
        Me.GroupBox10.ResumeLayout(False)
        Me.GroupBox10.PerformLayout()
        Me.grbSSL.ResumeLayout(False)
        Me.grbSSL.PerformLayout()
        Me.grbLetsEncrypt.ResumeLayout(False)
        Me.grbLetsEncrypt.PerformLayout()
        CType(Me.nudRenewalInterval, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnSetupXPEServiceCertificate As Button
    Friend WithEvents chkValidateServiceCert As CheckBox
    Friend WithEvents Label79 As Label
    Friend WithEvents txtServiceCertificateIdentity As TextBox
    Friend WithEvents Label50 As Label
    Friend WithEvents cboServiceType As ComboBox
    Friend WithEvents lblServiceHostName As Label
    Friend WithEvents txtServiceMachine As TextBox
    Friend WithEvents Label36 As Label
    Friend WithEvents txtPort As TextBox
    Public WithEvents lblServiceStatus As Label
    Friend WithEvents grbSSL As GroupBox
    Friend WithEvents chkAllowHTTPWhileSSL As CheckBox
    Friend WithEvents btnServerSSLCert As Button
    Friend WithEvents chkEnableSSL As CheckBox
    Friend WithEvents Label5 As Label
    Friend WithEvents txtSSLPort As TextBox
    Friend WithEvents grbWebOccupancy As GroupBox
    Friend WithEvents btnWebOccupancyCertificate As Button
    Friend WithEvents Label78 As Label
    Friend WithEvents txtWebOccupancyPort As TextBox
    Friend WithEvents GroupBox10 As GroupBox
    Friend WithEvents btnRESTSSLCert As Button
    Friend WithEvents chkEnableAuthentication As CheckBox
    Friend WithEvents chkEnableRESTHelp As CheckBox
    Friend WithEvents chkEnableREST As CheckBox
    Friend WithEvents Label45 As Label
    Friend WithEvents txtRESTPort As TextBox
    Friend WithEvents Label44 As Label
    Friend WithEvents txtRESTSSLPort As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents cboServiceHostname As ComboBox
    Friend WithEvents chkSSLWebSocket As CheckBox
    Friend WithEvents Label4 As Label
    Friend WithEvents txtWebsocketPushInterval As TextBox
    Friend WithEvents grbLetsEncrypt As GroupBox
    Friend WithEvents Label6 As Label
    Friend WithEvents txtServerDomainName As TextBox
    Friend WithEvents txtLELog As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents txtLetsEncryptAdminEmail As TextBox
    Friend WithEvents btnRenewLetsEncryptCert As Button
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents Label8 As Label
    Friend WithEvents nudRenewalInterval As NumericUpDown
    Friend WithEvents btnClearLetsEncryptSettings As Button
    Friend WithEvents Label9 As Label
    Friend WithEvents txtSSLCertThumbprint As TextBox
    Friend WithEvents chkEnableWebOccupancy As CheckBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents Label2 As Label
    Friend WithEvents chkUseLegacyHTTPServer As CheckBox
    Friend WithEvents Label3 As Label
    Friend WithEvents txtSSLCertInfo As TextBox
End Class
