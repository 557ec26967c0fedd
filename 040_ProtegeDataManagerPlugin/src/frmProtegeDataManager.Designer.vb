<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProtegeDataManager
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
        Me.txtRemoteAddress = New System.Windows.Forms.TextBox()
        Me.lblRemoteAddress = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.btnSaveAndClose = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtSitesID = New System.Windows.Forms.TextBox()
        Me.clbSites = New System.Windows.Forms.CheckedListBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtRecordGroupID = New System.Windows.Forms.TextBox()
        Me.clbRecordGroup = New System.Windows.Forms.CheckedListBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtResult = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.btnTryReload = New System.Windows.Forms.Button()
        Me.chkEncryptPassword = New System.Windows.Forms.CheckBox()
        Me.chkDebugPrintXML = New System.Windows.Forms.CheckBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.clbCredentialTypes = New System.Windows.Forms.CheckedListBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtCredentialTypeID = New System.Windows.Forms.TextBox()
        Me.chkEscapeSpecialChars = New System.Windows.Forms.CheckBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.chkUseHttps = New System.Windows.Forms.CheckBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtPath = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.txtReports = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'txtRemoteAddress
        '
        Me.txtRemoteAddress.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRemoteAddress.Location = New System.Drawing.Point(165, 6)
        Me.txtRemoteAddress.Name = "txtRemoteAddress"
        Me.txtRemoteAddress.Size = New System.Drawing.Size(303, 26)
        Me.txtRemoteAddress.TabIndex = 0
        '
        'lblRemoteAddress
        '
        Me.lblRemoteAddress.AutoSize = True
        Me.lblRemoteAddress.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRemoteAddress.Location = New System.Drawing.Point(12, 9)
        Me.lblRemoteAddress.Name = "lblRemoteAddress"
        Me.lblRemoteAddress.Size = New System.Drawing.Size(129, 20)
        Me.lblRemoteAddress.TabIndex = 1
        Me.lblRemoteAddress.Text = "Remote Address"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(12, 142)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(89, 20)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "User Name"
        '
        'txtUsername
        '
        Me.txtUsername.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtUsername.Location = New System.Drawing.Point(165, 139)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(303, 26)
        Me.txtUsername.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(12, 174)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(78, 20)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Password"
        '
        'txtPassword
        '
        Me.txtPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPassword.Location = New System.Drawing.Point(165, 171)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(303, 26)
        Me.txtPassword.TabIndex = 4
        '
        'btnSaveAndClose
        '
        Me.btnSaveAndClose.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSaveAndClose.Location = New System.Drawing.Point(741, 383)
        Me.btnSaveAndClose.Name = "btnSaveAndClose"
        Me.btnSaveAndClose.Size = New System.Drawing.Size(179, 35)
        Me.btnSaveAndClose.TabIndex = 6
        Me.btnSaveAndClose.Text = "Save And Close"
        Me.btnSaveAndClose.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(493, 6)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(45, 20)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Sites"
        '
        'txtSitesID
        '
        Me.txtSitesID.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSitesID.Location = New System.Drawing.Point(673, 3)
        Me.txtSitesID.Name = "txtSitesID"
        Me.txtSitesID.ReadOnly = True
        Me.txtSitesID.Size = New System.Drawing.Size(247, 26)
        Me.txtSitesID.TabIndex = 79
        '
        'clbSites
        '
        Me.clbSites.CheckOnClick = True
        Me.clbSites.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.clbSites.FormattingEnabled = True
        Me.clbSites.Location = New System.Drawing.Point(493, 35)
        Me.clbSites.Name = "clbSites"
        Me.clbSites.Size = New System.Drawing.Size(427, 67)
        Me.clbSites.TabIndex = 78
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(641, 6)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(26, 20)
        Me.Label4.TabIndex = 80
        Me.Label4.Text = "ID"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(641, 111)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(26, 20)
        Me.Label5.TabIndex = 84
        Me.Label5.Text = "ID"
        '
        'txtRecordGroupID
        '
        Me.txtRecordGroupID.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRecordGroupID.Location = New System.Drawing.Point(673, 108)
        Me.txtRecordGroupID.Name = "txtRecordGroupID"
        Me.txtRecordGroupID.ReadOnly = True
        Me.txtRecordGroupID.Size = New System.Drawing.Size(247, 26)
        Me.txtRecordGroupID.TabIndex = 83
        '
        'clbRecordGroup
        '
        Me.clbRecordGroup.CheckOnClick = True
        Me.clbRecordGroup.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.clbRecordGroup.FormattingEnabled = True
        Me.clbRecordGroup.Location = New System.Drawing.Point(493, 139)
        Me.clbRecordGroup.Name = "clbRecordGroup"
        Me.clbRecordGroup.Size = New System.Drawing.Size(427, 67)
        Me.clbRecordGroup.TabIndex = 82
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(493, 110)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(110, 20)
        Me.Label6.TabIndex = 81
        Me.Label6.Text = "Record Group"
        '
        'txtResult
        '
        Me.txtResult.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtResult.Location = New System.Drawing.Point(12, 325)
        Me.txtResult.Multiline = True
        Me.txtResult.Name = "txtResult"
        Me.txtResult.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtResult.Size = New System.Drawing.Size(456, 52)
        Me.txtResult.TabIndex = 85
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(12, 302)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(52, 20)
        Me.Label7.TabIndex = 86
        Me.Label7.Text = "Errors"
        '
        'btnTryReload
        '
        Me.btnTryReload.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnTryReload.Location = New System.Drawing.Point(290, 284)
        Me.btnTryReload.Name = "btnTryReload"
        Me.btnTryReload.Size = New System.Drawing.Size(178, 35)
        Me.btnTryReload.TabIndex = 87
        Me.btnTryReload.Text = "Reload"
        Me.btnTryReload.UseVisualStyleBackColor = True
        '
        'chkEncryptPassword
        '
        Me.chkEncryptPassword.AutoSize = True
        Me.chkEncryptPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.chkEncryptPassword.Location = New System.Drawing.Point(16, 209)
        Me.chkEncryptPassword.Name = "chkEncryptPassword"
        Me.chkEncryptPassword.Size = New System.Drawing.Size(151, 24)
        Me.chkEncryptPassword.TabIndex = 88
        Me.chkEncryptPassword.Text = "EncryptPassword"
        Me.chkEncryptPassword.UseVisualStyleBackColor = True
        '
        'chkDebugPrintXML
        '
        Me.chkDebugPrintXML.AutoSize = True
        Me.chkDebugPrintXML.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.chkDebugPrintXML.Location = New System.Drawing.Point(16, 269)
        Me.chkDebugPrintXML.Name = "chkDebugPrintXML"
        Me.chkDebugPrintXML.Size = New System.Drawing.Size(149, 24)
        Me.chkDebugPrintXML.TabIndex = 89
        Me.chkDebugPrintXML.Text = "Debug Print XML"
        Me.chkDebugPrintXML.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(493, 220)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(127, 20)
        Me.Label8.TabIndex = 90
        Me.Label8.Text = "Credential Types"
        '
        'clbCredentialTypes
        '
        Me.clbCredentialTypes.CheckOnClick = True
        Me.clbCredentialTypes.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.clbCredentialTypes.FormattingEnabled = True
        Me.clbCredentialTypes.Location = New System.Drawing.Point(493, 249)
        Me.clbCredentialTypes.Name = "clbCredentialTypes"
        Me.clbCredentialTypes.Size = New System.Drawing.Size(427, 67)
        Me.clbCredentialTypes.TabIndex = 91
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(641, 220)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(26, 20)
        Me.Label9.TabIndex = 93
        Me.Label9.Text = "ID"
        '
        'txtCredentialTypeID
        '
        Me.txtCredentialTypeID.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCredentialTypeID.Location = New System.Drawing.Point(673, 217)
        Me.txtCredentialTypeID.Name = "txtCredentialTypeID"
        Me.txtCredentialTypeID.ReadOnly = True
        Me.txtCredentialTypeID.Size = New System.Drawing.Size(247, 26)
        Me.txtCredentialTypeID.TabIndex = 92
        '
        'chkEscapeSpecialChars
        '
        Me.chkEscapeSpecialChars.AutoSize = True
        Me.chkEscapeSpecialChars.Checked = True
        Me.chkEscapeSpecialChars.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEscapeSpecialChars.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.chkEscapeSpecialChars.Location = New System.Drawing.Point(16, 239)
        Me.chkEscapeSpecialChars.Name = "chkEscapeSpecialChars"
        Me.chkEscapeSpecialChars.Size = New System.Drawing.Size(304, 24)
        Me.chkEscapeSpecialChars.TabIndex = 94
        Me.chkEscapeSpecialChars.Text = "Escape Special Characters In Activities"
        Me.chkEscapeSpecialChars.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(12, 41)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(38, 20)
        Me.Label10.TabIndex = 96
        Me.Label10.Text = "Port"
        '
        'txtPort
        '
        Me.txtPort.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPort.Location = New System.Drawing.Point(165, 38)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(303, 26)
        Me.txtPort.TabIndex = 95
        '
        'chkUseHttps
        '
        Me.chkUseHttps.AutoSize = True
        Me.chkUseHttps.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.chkUseHttps.Location = New System.Drawing.Point(16, 110)
        Me.chkUseHttps.Name = "chkUseHttps"
        Me.chkUseHttps.Size = New System.Drawing.Size(100, 24)
        Me.chkUseHttps.TabIndex = 97
        Me.chkUseHttps.Text = "Use Https"
        Me.chkUseHttps.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(12, 73)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(42, 20)
        Me.Label11.TabIndex = 99
        Me.Label11.Text = "Path"
        '
        'txtPath
        '
        Me.txtPath.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPath.Location = New System.Drawing.Point(165, 70)
        Me.txtPath.Name = "txtPath"
        Me.txtPath.Size = New System.Drawing.Size(303, 26)
        Me.txtPath.TabIndex = 98
        Me.txtPath.Text = "SecurityExpertSOAPService"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(493, 328)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(361, 20)
        Me.Label12.TabIndex = 103
        Me.Label12.Text = "Report IDs (Ex. ReportID:SiteID,ReportID:SiteID)"
        '
        'txtReports
        '
        Me.txtReports.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtReports.Location = New System.Drawing.Point(493, 351)
        Me.txtReports.Name = "txtReports"
        Me.txtReports.Size = New System.Drawing.Size(427, 26)
        Me.txtReports.TabIndex = 102
        '
        'frmProtegeDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(932, 428)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.txtReports)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.txtPath)
        Me.Controls.Add(Me.chkUseHttps)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.txtPort)
        Me.Controls.Add(Me.chkEscapeSpecialChars)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.txtCredentialTypeID)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.clbCredentialTypes)
        Me.Controls.Add(Me.chkDebugPrintXML)
        Me.Controls.Add(Me.chkEncryptPassword)
        Me.Controls.Add(Me.btnTryReload)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.txtResult)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtRecordGroupID)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtSitesID)
        Me.Controls.Add(Me.clbSites)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnSaveAndClose)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtUsername)
        Me.Controls.Add(Me.lblRemoteAddress)
        Me.Controls.Add(Me.txtRemoteAddress)
        Me.Controls.Add(Me.clbRecordGroup)
        Me.Name = "frmProtegeDataManager"
        Me.ShowIcon = False
        Me.Text = "Protege ICT Data Manager"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtRemoteAddress As TextBox
    Friend WithEvents lblRemoteAddress As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents txtUsername As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents btnSaveAndClose As Button
    Friend WithEvents Label3 As Label
    Friend WithEvents txtSitesID As TextBox
    Friend WithEvents clbSites As CheckedListBox
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents txtRecordGroupID As TextBox
    Friend WithEvents clbRecordGroup As CheckedListBox
    Friend WithEvents Label6 As Label
    Friend WithEvents txtResult As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents btnTryReload As Button
    Friend WithEvents chkEncryptPassword As CheckBox
    Friend WithEvents chkDebugPrintXML As CheckBox
    Friend WithEvents Label8 As Label
    Friend WithEvents clbCredentialTypes As CheckedListBox
    Friend WithEvents Label9 As Label
    Friend WithEvents txtCredentialTypeID As TextBox
    Friend WithEvents chkEscapeSpecialChars As CheckBox
    Friend WithEvents Label10 As Label
    Friend WithEvents txtPort As TextBox
    Friend WithEvents chkUseHttps As CheckBox
    Friend WithEvents Label11 As Label
    Friend WithEvents txtPath As TextBox
    Friend WithEvents Label12 As Label
    Friend WithEvents txtReports As TextBox
End Class
