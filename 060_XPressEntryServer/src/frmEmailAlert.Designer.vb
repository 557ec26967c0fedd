<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEmailAlert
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmEmailAlert))
        Me.gbEmail = New System.Windows.Forms.GroupBox()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.Label97 = New System.Windows.Forms.Label()
        Me.txtServerName = New System.Windows.Forms.TextBox()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.btnFillForGmail = New System.Windows.Forms.Button()
        Me.btnSendTestEmail = New System.Windows.Forms.Button()
        Me.picTesting = New System.Windows.Forms.PictureBox()
        Me.Label92 = New System.Windows.Forms.Label()
        Me.txtSMTPPort = New System.Windows.Forms.TextBox()
        Me.Panel10 = New System.Windows.Forms.Panel()
        Me.Label98 = New System.Windows.Forms.Label()
        Me.txtSMTPUserAccount = New System.Windows.Forms.TextBox()
        Me.Panel9 = New System.Windows.Forms.Panel()
        Me.Label96 = New System.Windows.Forms.Label()
        Me.txtSMTPPassword = New System.Windows.Forms.TextBox()
        Me.Panel11 = New System.Windows.Forms.Panel()
        Me.Label90 = New System.Windows.Forms.Label()
        Me.cboAuthMethods = New System.Windows.Forms.ComboBox()
        Me.Panel8 = New System.Windows.Forms.Panel()
        Me.Label91 = New System.Windows.Forms.Label()
        Me.cboAuthOptions = New System.Windows.Forms.ComboBox()
        Me.Panel7 = New System.Windows.Forms.Panel()
        Me.Label89 = New System.Windows.Forms.Label()
        Me.cboSecurityProtocol = New System.Windows.Forms.ComboBox()
        Me.Panel6 = New System.Windows.Forms.Panel()
        Me.Label93 = New System.Windows.Forms.Label()
        Me.cboSslStartupModes = New System.Windows.Forms.ComboBox()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.txtSMTPFrom = New System.Windows.Forms.TextBox()
        Me.Label95 = New System.Windows.Forms.Label()
        Me.Panel13 = New System.Windows.Forms.Panel()
        Me.Label94 = New System.Windows.Forms.Label()
        Me.txtEmailTestRecipient = New System.Windows.Forms.TextBox()
        Me.Panel12 = New System.Windows.Forms.Panel()
        Me.Label88 = New System.Windows.Forms.Label()
        Me.txtTesting = New System.Windows.Forms.TextBox()
        Me.tmrSendingEmail = New System.Windows.Forms.Timer(Me.components)
        Me.gbEmail.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.Panel5.SuspendLayout()
        Me.Panel3.SuspendLayout()
        CType(Me.picTesting, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel10.SuspendLayout()
        Me.Panel9.SuspendLayout()
        Me.Panel11.SuspendLayout()
        Me.Panel8.SuspendLayout()
        Me.Panel7.SuspendLayout()
        Me.Panel6.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.Panel13.SuspendLayout()
        Me.Panel12.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbEmail
        '
        resources.ApplyResources(Me.gbEmail, "gbEmail")
        Me.gbEmail.Controls.Add(Me.FlowLayoutPanel1)
        Me.gbEmail.Name = "gbEmail"
        Me.gbEmail.TabStop = False
        '
        'FlowLayoutPanel1
        '
        resources.ApplyResources(Me.FlowLayoutPanel1, "FlowLayoutPanel1")
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel5)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel3)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel10)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel9)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel11)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel8)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel7)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel6)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel4)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel13)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel12)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        '
        'Panel5
        '
        Me.Panel5.Controls.Add(Me.Label97)
        Me.Panel5.Controls.Add(Me.txtServerName)
        resources.ApplyResources(Me.Panel5, "Panel5")
        Me.Panel5.Name = "Panel5"
        '
        'Label97
        '
        resources.ApplyResources(Me.Label97, "Label97")
        Me.Label97.Name = "Label97"
        '
        'txtServerName
        '
        Me.txtServerName.AcceptsReturn = True
        Me.txtServerName.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.txtServerName.Cursor = System.Windows.Forms.Cursors.IBeam
        resources.ApplyResources(Me.txtServerName, "txtServerName")
        Me.txtServerName.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtServerName.Name = "txtServerName"
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.btnFillForGmail)
        Me.Panel3.Controls.Add(Me.btnSendTestEmail)
        Me.Panel3.Controls.Add(Me.picTesting)
        Me.Panel3.Controls.Add(Me.Label92)
        Me.Panel3.Controls.Add(Me.txtSMTPPort)
        resources.ApplyResources(Me.Panel3, "Panel3")
        Me.Panel3.Name = "Panel3"
        '
        'btnFillForGmail
        '
        resources.ApplyResources(Me.btnFillForGmail, "btnFillForGmail")
        Me.btnFillForGmail.BackColor = System.Drawing.Color.FromArgb(CType(CType(242, Byte), Integer), CType(CType(242, Byte), Integer), CType(CType(237, Byte), Integer))
        Me.btnFillForGmail.Name = "btnFillForGmail"
        Me.btnFillForGmail.UseVisualStyleBackColor = False
        '
        'btnSendTestEmail
        '
        resources.ApplyResources(Me.btnSendTestEmail, "btnSendTestEmail")
        Me.btnSendTestEmail.BackColor = System.Drawing.Color.FromArgb(CType(CType(242, Byte), Integer), CType(CType(242, Byte), Integer), CType(CType(237, Byte), Integer))
        Me.btnSendTestEmail.Name = "btnSendTestEmail"
        Me.btnSendTestEmail.UseVisualStyleBackColor = False
        '
        'picTesting
        '
        Me.picTesting.Image = My.Resources.Resources.loading2
        resources.ApplyResources(Me.picTesting, "picTesting")
        Me.picTesting.Name = "picTesting"
        Me.picTesting.TabStop = False
        '
        'Label92
        '
        resources.ApplyResources(Me.Label92, "Label92")
        Me.Label92.Name = "Label92"
        '
        'txtSMTPPort
        '
        Me.txtSMTPPort.AcceptsReturn = True
        Me.txtSMTPPort.BackColor = System.Drawing.SystemColors.Window
        Me.txtSMTPPort.Cursor = System.Windows.Forms.Cursors.IBeam
        resources.ApplyResources(Me.txtSMTPPort, "txtSMTPPort")
        Me.txtSMTPPort.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtSMTPPort.Name = "txtSMTPPort"
        '
        'Panel10
        '
        Me.Panel10.Controls.Add(Me.Label98)
        Me.Panel10.Controls.Add(Me.txtSMTPUserAccount)
        resources.ApplyResources(Me.Panel10, "Panel10")
        Me.Panel10.Name = "Panel10"
        '
        'Label98
        '
        resources.ApplyResources(Me.Label98, "Label98")
        Me.Label98.Name = "Label98"
        '
        'txtSMTPUserAccount
        '
        Me.txtSMTPUserAccount.AcceptsReturn = True
        Me.txtSMTPUserAccount.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.txtSMTPUserAccount.Cursor = System.Windows.Forms.Cursors.IBeam
        resources.ApplyResources(Me.txtSMTPUserAccount, "txtSMTPUserAccount")
        Me.txtSMTPUserAccount.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtSMTPUserAccount.Name = "txtSMTPUserAccount"
        '
        'Panel9
        '
        Me.Panel9.Controls.Add(Me.Label96)
        Me.Panel9.Controls.Add(Me.txtSMTPPassword)
        resources.ApplyResources(Me.Panel9, "Panel9")
        Me.Panel9.Name = "Panel9"
        '
        'Label96
        '
        resources.ApplyResources(Me.Label96, "Label96")
        Me.Label96.Name = "Label96"
        '
        'txtSMTPPassword
        '
        Me.txtSMTPPassword.AcceptsReturn = True
        Me.txtSMTPPassword.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.txtSMTPPassword.Cursor = System.Windows.Forms.Cursors.IBeam
        resources.ApplyResources(Me.txtSMTPPassword, "txtSMTPPassword")
        Me.txtSMTPPassword.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtSMTPPassword.Name = "txtSMTPPassword"
        '
        'Panel11
        '
        Me.Panel11.Controls.Add(Me.Label90)
        Me.Panel11.Controls.Add(Me.cboAuthMethods)
        resources.ApplyResources(Me.Panel11, "Panel11")
        Me.Panel11.Name = "Panel11"
        '
        'Label90
        '
        resources.ApplyResources(Me.Label90, "Label90")
        Me.Label90.Name = "Label90"
        '
        'cboAuthMethods
        '
        Me.cboAuthMethods.BackColor = System.Drawing.SystemColors.Window
        Me.cboAuthMethods.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboAuthMethods.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cboAuthMethods, "cboAuthMethods")
        Me.cboAuthMethods.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboAuthMethods.Name = "cboAuthMethods"
        '
        'Panel8
        '
        Me.Panel8.Controls.Add(Me.Label91)
        Me.Panel8.Controls.Add(Me.cboAuthOptions)
        resources.ApplyResources(Me.Panel8, "Panel8")
        Me.Panel8.Name = "Panel8"
        '
        'Label91
        '
        resources.ApplyResources(Me.Label91, "Label91")
        Me.Label91.Name = "Label91"
        '
        'cboAuthOptions
        '
        Me.cboAuthOptions.BackColor = System.Drawing.SystemColors.Window
        Me.cboAuthOptions.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboAuthOptions.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cboAuthOptions, "cboAuthOptions")
        Me.cboAuthOptions.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboAuthOptions.Name = "cboAuthOptions"
        '
        'Panel7
        '
        Me.Panel7.Controls.Add(Me.Label89)
        Me.Panel7.Controls.Add(Me.cboSecurityProtocol)
        resources.ApplyResources(Me.Panel7, "Panel7")
        Me.Panel7.Name = "Panel7"
        '
        'Label89
        '
        resources.ApplyResources(Me.Label89, "Label89")
        Me.Label89.Name = "Label89"
        '
        'cboSecurityProtocol
        '
        Me.cboSecurityProtocol.BackColor = System.Drawing.SystemColors.Window
        Me.cboSecurityProtocol.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboSecurityProtocol.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cboSecurityProtocol, "cboSecurityProtocol")
        Me.cboSecurityProtocol.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboSecurityProtocol.Name = "cboSecurityProtocol"
        '
        'Panel6
        '
        Me.Panel6.Controls.Add(Me.Label93)
        Me.Panel6.Controls.Add(Me.cboSslStartupModes)
        resources.ApplyResources(Me.Panel6, "Panel6")
        Me.Panel6.Name = "Panel6"
        '
        'Label93
        '
        resources.ApplyResources(Me.Label93, "Label93")
        Me.Label93.Name = "Label93"
        '
        'cboSslStartupModes
        '
        Me.cboSslStartupModes.BackColor = System.Drawing.SystemColors.Window
        Me.cboSslStartupModes.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboSslStartupModes.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cboSslStartupModes, "cboSslStartupModes")
        Me.cboSslStartupModes.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboSslStartupModes.Name = "cboSslStartupModes"
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.txtSMTPFrom)
        Me.Panel4.Controls.Add(Me.Label95)
        resources.ApplyResources(Me.Panel4, "Panel4")
        Me.Panel4.Name = "Panel4"
        '
        'txtSMTPFrom
        '
        Me.txtSMTPFrom.AcceptsReturn = True
        Me.txtSMTPFrom.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.txtSMTPFrom.Cursor = System.Windows.Forms.Cursors.IBeam
        resources.ApplyResources(Me.txtSMTPFrom, "txtSMTPFrom")
        Me.txtSMTPFrom.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtSMTPFrom.Name = "txtSMTPFrom"
        '
        'Label95
        '
        resources.ApplyResources(Me.Label95, "Label95")
        Me.Label95.Name = "Label95"
        '
        'Panel13
        '
        Me.Panel13.Controls.Add(Me.Label94)
        Me.Panel13.Controls.Add(Me.txtEmailTestRecipient)
        resources.ApplyResources(Me.Panel13, "Panel13")
        Me.Panel13.Name = "Panel13"
        '
        'Label94
        '
        resources.ApplyResources(Me.Label94, "Label94")
        Me.Label94.Name = "Label94"
        '
        'txtEmailTestRecipient
        '
        Me.txtEmailTestRecipient.AcceptsReturn = True
        Me.txtEmailTestRecipient.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.txtEmailTestRecipient.Cursor = System.Windows.Forms.Cursors.IBeam
        resources.ApplyResources(Me.txtEmailTestRecipient, "txtEmailTestRecipient")
        Me.txtEmailTestRecipient.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtEmailTestRecipient.Name = "txtEmailTestRecipient"
        '
        'Panel12
        '
        Me.Panel12.Controls.Add(Me.Label88)
        Me.Panel12.Controls.Add(Me.txtTesting)
        resources.ApplyResources(Me.Panel12, "Panel12")
        Me.Panel12.Name = "Panel12"
        '
        'Label88
        '
        resources.ApplyResources(Me.Label88, "Label88")
        Me.Label88.Name = "Label88"
        '
        'txtTesting
        '
        resources.ApplyResources(Me.txtTesting, "txtTesting")
        Me.txtTesting.Name = "txtTesting"
        '
        'tmrSendingEmail
        '
        Me.tmrSendingEmail.Interval = 250
        '
        'frmEmailAlert
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.gbEmail)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmEmailAlert"
        Me.gbEmail.ResumeLayout(False)
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.Panel5.ResumeLayout(False)
        Me.Panel5.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        CType(Me.picTesting, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel10.ResumeLayout(False)
        Me.Panel10.PerformLayout()
        Me.Panel9.ResumeLayout(False)
        Me.Panel9.PerformLayout()
        Me.Panel11.ResumeLayout(False)
        Me.Panel11.PerformLayout()
        Me.Panel8.ResumeLayout(False)
        Me.Panel8.PerformLayout()
        Me.Panel7.ResumeLayout(False)
        Me.Panel7.PerformLayout()
        Me.Panel6.ResumeLayout(False)
        Me.Panel6.PerformLayout()
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        Me.Panel13.ResumeLayout(False)
        Me.Panel13.PerformLayout()
        Me.Panel12.ResumeLayout(False)
        Me.Panel12.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents gbEmail As GroupBox
    Public WithEvents txtEmailTestRecipient As TextBox
    Private WithEvents Label94 As Label
    Public WithEvents txtSMTPUserAccount As TextBox
    Public WithEvents txtSMTPPort As TextBox
    Public WithEvents txtServerName As TextBox
    Public WithEvents txtSMTPFrom As TextBox
    Public WithEvents txtSMTPPassword As TextBox
    Private WithEvents Label98 As Label
    Private WithEvents Label97 As Label
    Friend WithEvents picTesting As PictureBox
    Private WithEvents Label96 As Label
    Private WithEvents Label95 As Label
    Friend WithEvents txtTesting As TextBox
    Public WithEvents cboAuthMethods As ComboBox
    Friend WithEvents btnFillForGmail As Button
    Private WithEvents Label93 As Label
    Private WithEvents Label88 As Label
    Public WithEvents cboAuthOptions As ComboBox
    Public WithEvents cboSecurityProtocol As ComboBox
    Public WithEvents cboSslStartupModes As ComboBox
    Private WithEvents Label89 As Label
    Private WithEvents Label92 As Label
    Private WithEvents Label90 As Label
    Private WithEvents Label91 As Label
    Friend WithEvents btnSendTestEmail As Button
    Friend WithEvents tmrSendingEmail As Timer
    Friend WithEvents Panel3 As Panel
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents Panel5 As Panel
    Friend WithEvents Panel4 As Panel
    Friend WithEvents Panel9 As Panel
    Friend WithEvents Panel8 As Panel
    Friend WithEvents Panel7 As Panel
    Friend WithEvents Panel6 As Panel
    Friend WithEvents Panel13 As Panel
    Friend WithEvents Panel10 As Panel
    Friend WithEvents Panel11 As Panel
    Friend WithEvents Panel12 As Panel
End Class
