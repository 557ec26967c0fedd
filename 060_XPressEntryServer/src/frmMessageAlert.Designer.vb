<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMessageAlert
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMessageAlert))
        Me.gbTextMessageSettings = New System.Windows.Forms.GroupBox()
        Me.chkEnableTwilioSMSDownload = New System.Windows.Forms.CheckBox()
        Me.txttwilioDownloadFrequency = New System.Windows.Forms.TextBox()
        Me.btnClearDownloadFrequency = New System.Windows.Forms.Button()
        Me.btnSetDownloadFrequency = New System.Windows.Forms.Button()
        Me.btnDownloadSMSNow = New System.Windows.Forms.Button()
        Me.Label104 = New System.Windows.Forms.Label()
        Me.txtTwilioAccountId = New System.Windows.Forms.TextBox()
        Me.lblTwilioAuth = New System.Windows.Forms.Label()
        Me.txtTwilioAuth = New System.Windows.Forms.TextBox()
        Me.txtTwilioPhoneNumber = New System.Windows.Forms.TextBox()
        Me.lblTwilioAccount = New System.Windows.Forms.Label()
        Me.lblTwilioPhoneNumber = New System.Windows.Forms.Label()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.gbTextMessageSettings.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbTextMessageSettings
        '
        Me.gbTextMessageSettings.Controls.Add(Me.chkEnableTwilioSMSDownload)
        Me.gbTextMessageSettings.Controls.Add(Me.txttwilioDownloadFrequency)
        Me.gbTextMessageSettings.Controls.Add(Me.btnClearDownloadFrequency)
        Me.gbTextMessageSettings.Controls.Add(Me.btnSetDownloadFrequency)
        Me.gbTextMessageSettings.Controls.Add(Me.btnDownloadSMSNow)
        Me.gbTextMessageSettings.Controls.Add(Me.Label104)
        Me.gbTextMessageSettings.Controls.Add(Me.txtTwilioAccountId)
        Me.gbTextMessageSettings.Controls.Add(Me.lblTwilioAuth)
        Me.gbTextMessageSettings.Controls.Add(Me.txtTwilioAuth)
        Me.gbTextMessageSettings.Controls.Add(Me.txtTwilioPhoneNumber)
        Me.gbTextMessageSettings.Controls.Add(Me.lblTwilioAccount)
        Me.gbTextMessageSettings.Controls.Add(Me.lblTwilioPhoneNumber)
        resources.ApplyResources(Me.gbTextMessageSettings, "gbTextMessageSettings")
        Me.gbTextMessageSettings.Name = "gbTextMessageSettings"
        Me.gbTextMessageSettings.TabStop = False
        '
        'chkEnableTwilioSMSDownload
        '
        resources.ApplyResources(Me.chkEnableTwilioSMSDownload, "chkEnableTwilioSMSDownload")
        Me.chkEnableTwilioSMSDownload.Name = "chkEnableTwilioSMSDownload"
        Me.chkEnableTwilioSMSDownload.UseVisualStyleBackColor = True
        '
        'txttwilioDownloadFrequency
        '
        resources.ApplyResources(Me.txttwilioDownloadFrequency, "txttwilioDownloadFrequency")
        Me.txttwilioDownloadFrequency.Name = "txttwilioDownloadFrequency"
        Me.txttwilioDownloadFrequency.ReadOnly = True
        '
        'btnClearDownloadFrequency
        '
        resources.ApplyResources(Me.btnClearDownloadFrequency, "btnClearDownloadFrequency")
        Me.btnClearDownloadFrequency.Name = "btnClearDownloadFrequency"
        Me.btnClearDownloadFrequency.UseVisualStyleBackColor = False
        '
        'btnSetDownloadFrequency
        '
        resources.ApplyResources(Me.btnSetDownloadFrequency, "btnSetDownloadFrequency")
        Me.btnSetDownloadFrequency.Name = "btnSetDownloadFrequency"
        Me.btnSetDownloadFrequency.UseVisualStyleBackColor = False
        '
        'btnDownloadSMSNow
        '
        resources.ApplyResources(Me.btnDownloadSMSNow, "btnDownloadSMSNow")
        Me.btnDownloadSMSNow.Name = "btnDownloadSMSNow"
        Me.btnDownloadSMSNow.UseVisualStyleBackColor = False
        '
        'Label104
        '
        resources.ApplyResources(Me.Label104, "Label104")
        Me.Label104.Name = "Label104"
        '
        'txtTwilioAccountId
        '
        resources.ApplyResources(Me.txtTwilioAccountId, "txtTwilioAccountId")
        Me.txtTwilioAccountId.Name = "txtTwilioAccountId"
        '
        'lblTwilioAuth
        '
        resources.ApplyResources(Me.lblTwilioAuth, "lblTwilioAuth")
        Me.lblTwilioAuth.Name = "lblTwilioAuth"
        '
        'txtTwilioAuth
        '
        resources.ApplyResources(Me.txtTwilioAuth, "txtTwilioAuth")
        Me.txtTwilioAuth.Name = "txtTwilioAuth"
        '
        'txtTwilioPhoneNumber
        '
        resources.ApplyResources(Me.txtTwilioPhoneNumber, "txtTwilioPhoneNumber")
        Me.txtTwilioPhoneNumber.Name = "txtTwilioPhoneNumber"
        '
        'lblTwilioAccount
        '
        resources.ApplyResources(Me.lblTwilioAccount, "lblTwilioAccount")
        Me.lblTwilioAccount.Name = "lblTwilioAccount"
        '
        'lblTwilioPhoneNumber
        '
        resources.ApplyResources(Me.lblTwilioPhoneNumber, "lblTwilioPhoneNumber")
        Me.lblTwilioPhoneNumber.Name = "lblTwilioPhoneNumber"
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.gbTextMessageSettings)
        resources.ApplyResources(Me.FlowLayoutPanel1, "FlowLayoutPanel1")
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        '
        'frmMessageAlert
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmMessageAlert"
        Me.gbTextMessageSettings.ResumeLayout(False)
        Me.gbTextMessageSettings.PerformLayout()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents gbTextMessageSettings As GroupBox
    Friend WithEvents chkEnableTwilioSMSDownload As CheckBox
    Friend WithEvents btnClearDownloadFrequency As Button
    Friend WithEvents btnSetDownloadFrequency As Button
    Friend WithEvents btnDownloadSMSNow As Button
    Friend WithEvents txttwilioDownloadFrequency As TextBox
    Friend WithEvents Label104 As Label
    Friend WithEvents txtTwilioAccountId As TextBox
    Friend WithEvents lblTwilioAuth As Label
    Friend WithEvents txtTwilioAuth As TextBox
    Friend WithEvents txtTwilioPhoneNumber As TextBox
    Friend WithEvents lblTwilioAccount As Label
    Friend WithEvents lblTwilioPhoneNumber As Label
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
End Class
