<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLogin
    Inherits Global.Ralvaria.Forms.frmRTLBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmLogin))
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.btnLogin = New System.Windows.Forms.Button()
        Me.chkAdvancedOptions = New System.Windows.Forms.CheckBox()
        Me.grbAdvancedOptions = New System.Windows.Forms.GroupBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtServiceIdentity = New System.Windows.Forms.TextBox()
        Me.chkValidateServiceIdentity = New System.Windows.Forms.CheckBox()
        Me.txtErrorMessage = New System.Windows.Forms.TextBox()
        Me.cmsShowHideError = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ShowErrorToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowFormToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtServiceHost = New System.Windows.Forms.TextBox()
        Me.lblError = New System.Windows.Forms.Label()
        Me.grbAdvancedOptions.SuspendLayout()
        Me.cmsShowHideError.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtUserName
        '
        resources.ApplyResources(Me.txtUserName, "txtUserName")
        Me.txtUserName.Name = "txtUserName"
        '
        'lblUser
        '
        resources.ApplyResources(Me.lblUser, "lblUser")
        Me.lblUser.BackColor = System.Drawing.Color.Transparent
        Me.lblUser.Name = "lblUser"
        '
        'lblPassword
        '
        resources.ApplyResources(Me.lblPassword, "lblPassword")
        Me.lblPassword.BackColor = System.Drawing.Color.Transparent
        Me.lblPassword.Name = "lblPassword"
        '
        'txtPassword
        '
        resources.ApplyResources(Me.txtPassword, "txtPassword")
        Me.txtPassword.Name = "txtPassword"
        '
        'btnLogin
        '
        resources.ApplyResources(Me.btnLogin, "btnLogin")
        Me.btnLogin.Name = "btnLogin"
        Me.btnLogin.UseVisualStyleBackColor = True
        '
        'chkAdvancedOptions
        '
        resources.ApplyResources(Me.chkAdvancedOptions, "chkAdvancedOptions")
        Me.chkAdvancedOptions.Name = "chkAdvancedOptions"
        Me.chkAdvancedOptions.UseVisualStyleBackColor = True
        '
        'grbAdvancedOptions
        '
        resources.ApplyResources(Me.grbAdvancedOptions, "grbAdvancedOptions")
        Me.grbAdvancedOptions.Controls.Add(Me.Label2)
        Me.grbAdvancedOptions.Controls.Add(Me.txtServiceIdentity)
        Me.grbAdvancedOptions.Controls.Add(Me.chkValidateServiceIdentity)
        Me.grbAdvancedOptions.Name = "grbAdvancedOptions"
        Me.grbAdvancedOptions.TabStop = False
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Name = "Label2"
        '
        'txtServiceIdentity
        '
        resources.ApplyResources(Me.txtServiceIdentity, "txtServiceIdentity")
        Me.txtServiceIdentity.Name = "txtServiceIdentity"
        '
        'chkValidateServiceIdentity
        '
        resources.ApplyResources(Me.chkValidateServiceIdentity, "chkValidateServiceIdentity")
        Me.chkValidateServiceIdentity.Name = "chkValidateServiceIdentity"
        Me.chkValidateServiceIdentity.UseVisualStyleBackColor = True
        '
        'txtErrorMessage
        '
        Me.txtErrorMessage.ContextMenuStrip = Me.cmsShowHideError
        resources.ApplyResources(Me.txtErrorMessage, "txtErrorMessage")
        Me.txtErrorMessage.Name = "txtErrorMessage"
        '
        'cmsShowHideError
        '
        Me.cmsShowHideError.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ShowErrorToolStripMenuItem, Me.ShowFormToolStripMenuItem})
        Me.cmsShowHideError.Name = "cmsShowHideError"
        resources.ApplyResources(Me.cmsShowHideError, "cmsShowHideError")
        '
        'ShowErrorToolStripMenuItem
        '
        Me.ShowErrorToolStripMenuItem.Name = "ShowErrorToolStripMenuItem"
        resources.ApplyResources(Me.ShowErrorToolStripMenuItem, "ShowErrorToolStripMenuItem")
        '
        'ShowFormToolStripMenuItem
        '
        Me.ShowFormToolStripMenuItem.Name = "ShowFormToolStripMenuItem"
        resources.ApplyResources(Me.ShowFormToolStripMenuItem, "ShowFormToolStripMenuItem")
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Name = "Label1"
        '
        'txtServiceHost
        '
        resources.ApplyResources(Me.txtServiceHost, "txtServiceHost")
        Me.txtServiceHost.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.txtServiceHost.Name = "txtServiceHost"
        Me.txtServiceHost.ReadOnly = True
        '
        'lblError
        '
        resources.ApplyResources(Me.lblError, "lblError")
        Me.lblError.Name = "lblError"
        '
        'frmLogin
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ContextMenuStrip = Me.cmsShowHideError
        Me.Controls.Add(Me.grbAdvancedOptions)
        Me.Controls.Add(Me.chkAdvancedOptions)
        Me.Controls.Add(Me.btnLogin)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.txtServiceHost)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lblUser)
        Me.Controls.Add(Me.txtUserName)
        Me.Controls.Add(Me.lblError)
        Me.Controls.Add(Me.txtErrorMessage)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmLogin"
        Me.grbAdvancedOptions.ResumeLayout(False)
        Me.grbAdvancedOptions.PerformLayout()
        Me.cmsShowHideError.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtUserName As TextBox
    Friend WithEvents lblUser As Label
    Friend WithEvents lblPassword As Label
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents btnLogin As Button
    Friend WithEvents chkAdvancedOptions As CheckBox
    Friend WithEvents grbAdvancedOptions As GroupBox
    Friend WithEvents Label1 As Label
    Friend WithEvents txtServiceHost As TextBox
    Friend WithEvents chkValidateServiceIdentity As CheckBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txtServiceIdentity As TextBox
    Friend WithEvents lblError As Label
    Friend WithEvents txtErrorMessage As TextBox
    Friend WithEvents cmsShowHideError As ContextMenuStrip
    Friend WithEvents ShowErrorToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ShowFormToolStripMenuItem As ToolStripMenuItem
End Class
