<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRdPasswords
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRdPasswords))
        Me.txtPasswordSetZone = New System.Windows.Forms.TextBox()
        Me.chkNeedPassSetZone = New System.Windows.Forms.CheckBox()
        Me.txtPasswordFreedom = New System.Windows.Forms.TextBox()
        Me.chkNeedPassFreedom = New System.Windows.Forms.CheckBox()
        Me.txtPasswordEnroll = New System.Windows.Forms.TextBox()
        Me.chkNeedPassEnroll = New System.Windows.Forms.CheckBox()
        Me.txtPasswordVerification = New System.Windows.Forms.TextBox()
        Me.chkNeedPassVerification = New System.Windows.Forms.CheckBox()
        Me.txtPasswordMuster = New System.Windows.Forms.TextBox()
        Me.chkNeedPassMuster = New System.Windows.Forms.CheckBox()
        Me.txtPasswordEntryExit = New System.Windows.Forms.TextBox()
        Me.chkNeedPassEntryExit = New System.Windows.Forms.CheckBox()
        Me.txtPasswordActivity = New System.Windows.Forms.TextBox()
        Me.chkNeedPassActivity = New System.Windows.Forms.CheckBox()
        Me.txtPasswordOccupancy = New System.Windows.Forms.TextBox()
        Me.chkNeedPassOccupancy = New System.Windows.Forms.CheckBox()
        Me.chkShowPasswords = New System.Windows.Forms.CheckBox()
        Me.Label110 = New System.Windows.Forms.Label()
        Me.txtPasswordSetDoor = New System.Windows.Forms.TextBox()
        Me.chkNeedPassSetDoor = New System.Windows.Forms.CheckBox()
        Me.txtReaderSetupPassword = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtPasswordSearchUsers = New System.Windows.Forms.TextBox()
        Me.chkNeedPassSearchUsers = New System.Windows.Forms.CheckBox()
        Me.txtPasswordSettings = New System.Windows.Forms.TextBox()
        Me.chkNeedPassSettings = New System.Windows.Forms.CheckBox()
        Me.txtPasswordExitingApp = New System.Windows.Forms.TextBox()
        Me.chkNeedPassExitApp = New System.Windows.Forms.CheckBox()
        Me.txtPasswordLockscreen = New System.Windows.Forms.TextBox()
        Me.chkNeedPassLockscreen = New System.Windows.Forms.CheckBox()
        Me.txtPasswordLockMode = New System.Windows.Forms.TextBox()
        Me.chkNeedPassLockMode = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'txtPasswordSetZone
        '
        resources.ApplyResources(Me.txtPasswordSetZone, "txtPasswordSetZone")
        Me.txtPasswordSetZone.Name = "txtPasswordSetZone"
        '
        'chkNeedPassSetZone
        '
        resources.ApplyResources(Me.chkNeedPassSetZone, "chkNeedPassSetZone")
        Me.chkNeedPassSetZone.Name = "chkNeedPassSetZone"
        Me.chkNeedPassSetZone.UseVisualStyleBackColor = True
        '
        'txtPasswordFreedom
        '
        resources.ApplyResources(Me.txtPasswordFreedom, "txtPasswordFreedom")
        Me.txtPasswordFreedom.Name = "txtPasswordFreedom"
        '
        'chkNeedPassFreedom
        '
        resources.ApplyResources(Me.chkNeedPassFreedom, "chkNeedPassFreedom")
        Me.chkNeedPassFreedom.Name = "chkNeedPassFreedom"
        Me.chkNeedPassFreedom.UseVisualStyleBackColor = True
        '
        'txtPasswordEnroll
        '
        resources.ApplyResources(Me.txtPasswordEnroll, "txtPasswordEnroll")
        Me.txtPasswordEnroll.Name = "txtPasswordEnroll"
        '
        'chkNeedPassEnroll
        '
        resources.ApplyResources(Me.chkNeedPassEnroll, "chkNeedPassEnroll")
        Me.chkNeedPassEnroll.Name = "chkNeedPassEnroll"
        Me.chkNeedPassEnroll.UseVisualStyleBackColor = True
        '
        'txtPasswordVerification
        '
        resources.ApplyResources(Me.txtPasswordVerification, "txtPasswordVerification")
        Me.txtPasswordVerification.Name = "txtPasswordVerification"
        '
        'chkNeedPassVerification
        '
        resources.ApplyResources(Me.chkNeedPassVerification, "chkNeedPassVerification")
        Me.chkNeedPassVerification.Name = "chkNeedPassVerification"
        Me.chkNeedPassVerification.UseVisualStyleBackColor = True
        '
        'txtPasswordMuster
        '
        resources.ApplyResources(Me.txtPasswordMuster, "txtPasswordMuster")
        Me.txtPasswordMuster.Name = "txtPasswordMuster"
        '
        'chkNeedPassMuster
        '
        resources.ApplyResources(Me.chkNeedPassMuster, "chkNeedPassMuster")
        Me.chkNeedPassMuster.Name = "chkNeedPassMuster"
        Me.chkNeedPassMuster.UseVisualStyleBackColor = True
        '
        'txtPasswordEntryExit
        '
        resources.ApplyResources(Me.txtPasswordEntryExit, "txtPasswordEntryExit")
        Me.txtPasswordEntryExit.Name = "txtPasswordEntryExit"
        '
        'chkNeedPassEntryExit
        '
        resources.ApplyResources(Me.chkNeedPassEntryExit, "chkNeedPassEntryExit")
        Me.chkNeedPassEntryExit.Name = "chkNeedPassEntryExit"
        Me.chkNeedPassEntryExit.UseVisualStyleBackColor = True
        '
        'txtPasswordActivity
        '
        resources.ApplyResources(Me.txtPasswordActivity, "txtPasswordActivity")
        Me.txtPasswordActivity.Name = "txtPasswordActivity"
        '
        'chkNeedPassActivity
        '
        resources.ApplyResources(Me.chkNeedPassActivity, "chkNeedPassActivity")
        Me.chkNeedPassActivity.Name = "chkNeedPassActivity"
        Me.chkNeedPassActivity.UseVisualStyleBackColor = True
        '
        'txtPasswordOccupancy
        '
        resources.ApplyResources(Me.txtPasswordOccupancy, "txtPasswordOccupancy")
        Me.txtPasswordOccupancy.Name = "txtPasswordOccupancy"
        '
        'chkNeedPassOccupancy
        '
        resources.ApplyResources(Me.chkNeedPassOccupancy, "chkNeedPassOccupancy")
        Me.chkNeedPassOccupancy.Name = "chkNeedPassOccupancy"
        Me.chkNeedPassOccupancy.UseVisualStyleBackColor = True
        '
        'chkShowPasswords
        '
        resources.ApplyResources(Me.chkShowPasswords, "chkShowPasswords")
        Me.chkShowPasswords.Name = "chkShowPasswords"
        Me.chkShowPasswords.UseVisualStyleBackColor = True
        '
        'Label110
        '
        resources.ApplyResources(Me.Label110, "Label110")
        Me.Label110.Name = "Label110"
        '
        'txtPasswordSetDoor
        '
        resources.ApplyResources(Me.txtPasswordSetDoor, "txtPasswordSetDoor")
        Me.txtPasswordSetDoor.Name = "txtPasswordSetDoor"
        '
        'chkNeedPassSetDoor
        '
        resources.ApplyResources(Me.chkNeedPassSetDoor, "chkNeedPassSetDoor")
        Me.chkNeedPassSetDoor.Name = "chkNeedPassSetDoor"
        Me.chkNeedPassSetDoor.UseVisualStyleBackColor = True
        '
        'txtReaderSetupPassword
        '
        resources.ApplyResources(Me.txtReaderSetupPassword, "txtReaderSetupPassword")
        Me.txtReaderSetupPassword.Name = "txtReaderSetupPassword"
        '
        'Label8
        '
        resources.ApplyResources(Me.Label8, "Label8")
        Me.Label8.Name = "Label8"
        '
        'txtPasswordSearchUsers
        '
        resources.ApplyResources(Me.txtPasswordSearchUsers, "txtPasswordSearchUsers")
        Me.txtPasswordSearchUsers.Name = "txtPasswordSearchUsers"
        '
        'chkNeedPassSearchUsers
        '
        resources.ApplyResources(Me.chkNeedPassSearchUsers, "chkNeedPassSearchUsers")
        Me.chkNeedPassSearchUsers.Name = "chkNeedPassSearchUsers"
        Me.chkNeedPassSearchUsers.UseVisualStyleBackColor = True
        '
        'txtPasswordSettings
        '
        resources.ApplyResources(Me.txtPasswordSettings, "txtPasswordSettings")
        Me.txtPasswordSettings.Name = "txtPasswordSettings"
        '
        'chkNeedPassSettings
        '
        resources.ApplyResources(Me.chkNeedPassSettings, "chkNeedPassSettings")
        Me.chkNeedPassSettings.Name = "chkNeedPassSettings"
        Me.chkNeedPassSettings.UseVisualStyleBackColor = True
        '
        'txtPasswordExitingApp
        '
        resources.ApplyResources(Me.txtPasswordExitingApp, "txtPasswordExitingApp")
        Me.txtPasswordExitingApp.Name = "txtPasswordExitingApp"
        '
        'chkNeedPassExitApp
        '
        resources.ApplyResources(Me.chkNeedPassExitApp, "chkNeedPassExitApp")
        Me.chkNeedPassExitApp.Name = "chkNeedPassExitApp"
        Me.chkNeedPassExitApp.UseVisualStyleBackColor = True
        '
        'txtPasswordLockscreen
        '
        resources.ApplyResources(Me.txtPasswordLockscreen, "txtPasswordLockscreen")
        Me.txtPasswordLockscreen.Name = "txtPasswordLockscreen"
        '
        'chkNeedPassLockscreen
        '
        resources.ApplyResources(Me.chkNeedPassLockscreen, "chkNeedPassLockscreen")
        Me.chkNeedPassLockscreen.Name = "chkNeedPassLockscreen"
        Me.chkNeedPassLockscreen.UseVisualStyleBackColor = True
        '
        'txtPasswordLockMode
        '
        resources.ApplyResources(Me.txtPasswordLockMode, "txtPasswordLockMode")
        Me.txtPasswordLockMode.Name = "txtPasswordLockMode"
        '
        'chkNeedPassLockMode
        '
        resources.ApplyResources(Me.chkNeedPassLockMode, "chkNeedPassLockMode")
        Me.chkNeedPassLockMode.Name = "chkNeedPassLockMode"
        Me.chkNeedPassLockMode.UseVisualStyleBackColor = True
        '
        'frmRdPasswords
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.txtPasswordLockMode)
        Me.Controls.Add(Me.chkNeedPassLockMode)
        Me.Controls.Add(Me.txtPasswordLockscreen)
        Me.Controls.Add(Me.chkNeedPassLockscreen)
        Me.Controls.Add(Me.txtPasswordExitingApp)
        Me.Controls.Add(Me.chkNeedPassExitApp)
        Me.Controls.Add(Me.txtPasswordSettings)
        Me.Controls.Add(Me.chkNeedPassSettings)
        Me.Controls.Add(Me.txtPasswordSearchUsers)
        Me.Controls.Add(Me.chkNeedPassSearchUsers)
        Me.Controls.Add(Me.txtPasswordSetZone)
        Me.Controls.Add(Me.chkNeedPassSetZone)
        Me.Controls.Add(Me.txtPasswordFreedom)
        Me.Controls.Add(Me.chkNeedPassFreedom)
        Me.Controls.Add(Me.txtPasswordEnroll)
        Me.Controls.Add(Me.chkNeedPassEnroll)
        Me.Controls.Add(Me.txtPasswordVerification)
        Me.Controls.Add(Me.chkNeedPassVerification)
        Me.Controls.Add(Me.txtPasswordMuster)
        Me.Controls.Add(Me.chkNeedPassMuster)
        Me.Controls.Add(Me.txtPasswordEntryExit)
        Me.Controls.Add(Me.chkNeedPassEntryExit)
        Me.Controls.Add(Me.txtPasswordActivity)
        Me.Controls.Add(Me.chkNeedPassActivity)
        Me.Controls.Add(Me.txtPasswordOccupancy)
        Me.Controls.Add(Me.chkNeedPassOccupancy)
        Me.Controls.Add(Me.chkShowPasswords)
        Me.Controls.Add(Me.Label110)
        Me.Controls.Add(Me.txtPasswordSetDoor)
        Me.Controls.Add(Me.chkNeedPassSetDoor)
        Me.Controls.Add(Me.txtReaderSetupPassword)
        Me.Controls.Add(Me.Label8)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmRdPasswords"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtPasswordSetZone As TextBox
    Friend WithEvents chkNeedPassSetZone As CheckBox
    Friend WithEvents txtPasswordFreedom As TextBox
    Friend WithEvents chkNeedPassFreedom As CheckBox
    Friend WithEvents txtPasswordEnroll As TextBox
    Friend WithEvents chkNeedPassEnroll As CheckBox
    Friend WithEvents txtPasswordVerification As TextBox
    Friend WithEvents chkNeedPassVerification As CheckBox
    Friend WithEvents txtPasswordMuster As TextBox
    Friend WithEvents chkNeedPassMuster As CheckBox
    Friend WithEvents txtPasswordEntryExit As TextBox
    Friend WithEvents chkNeedPassEntryExit As CheckBox
    Friend WithEvents txtPasswordActivity As TextBox
    Friend WithEvents chkNeedPassActivity As CheckBox
    Friend WithEvents txtPasswordOccupancy As TextBox
    Friend WithEvents chkNeedPassOccupancy As CheckBox
    Friend WithEvents chkShowPasswords As CheckBox
    Friend WithEvents Label110 As Label
    Friend WithEvents txtPasswordSetDoor As TextBox
    Friend WithEvents chkNeedPassSetDoor As CheckBox
    Friend WithEvents txtReaderSetupPassword As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents txtPasswordSearchUsers As TextBox
    Friend WithEvents chkNeedPassSearchUsers As CheckBox
    Friend WithEvents txtPasswordSettings As TextBox
    Friend WithEvents chkNeedPassSettings As CheckBox
    Friend WithEvents txtPasswordExitingApp As TextBox
    Friend WithEvents chkNeedPassExitApp As CheckBox
    Friend WithEvents txtPasswordLockscreen As TextBox
    Friend WithEvents chkNeedPassLockscreen As CheckBox
    Friend WithEvents txtPasswordLockMode As TextBox
    Friend WithEvents chkNeedPassLockMode As CheckBox
End Class
