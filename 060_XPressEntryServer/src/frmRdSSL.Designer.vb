<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRdSSL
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRdSSL))
        Me.chkTLS11 = New System.Windows.Forms.CheckBox()
        Me.chkTLS1 = New System.Windows.Forms.CheckBox()
        Me.chkSSL3 = New System.Windows.Forms.CheckBox()
        Me.lblProtocolWarning = New System.Windows.Forms.Label()
        Me.chkAllowUsersToTrustCertificates = New System.Windows.Forms.CheckBox()
        Me.chkUseRebex = New System.Windows.Forms.CheckBox()
        Me.chkTLS12 = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'chkTLS11
        '
        resources.ApplyResources(Me.chkTLS11, "chkTLS11")
        Me.chkTLS11.Name = "chkTLS11"
        Me.chkTLS11.UseVisualStyleBackColor = True
        '
        'chkTLS1
        '
        resources.ApplyResources(Me.chkTLS1, "chkTLS1")
        Me.chkTLS1.Name = "chkTLS1"
        Me.chkTLS1.UseVisualStyleBackColor = True
        '
        'chkSSL3
        '
        resources.ApplyResources(Me.chkSSL3, "chkSSL3")
        Me.chkSSL3.Name = "chkSSL3"
        Me.chkSSL3.UseVisualStyleBackColor = True
        '
        'lblProtocolWarning
        '
        resources.ApplyResources(Me.lblProtocolWarning, "lblProtocolWarning")
        Me.lblProtocolWarning.ForeColor = System.Drawing.Color.Red
        Me.lblProtocolWarning.Name = "lblProtocolWarning"
        '
        'chkAllowUsersToTrustCertificates
        '
        resources.ApplyResources(Me.chkAllowUsersToTrustCertificates, "chkAllowUsersToTrustCertificates")
        Me.chkAllowUsersToTrustCertificates.Name = "chkAllowUsersToTrustCertificates"
        Me.chkAllowUsersToTrustCertificates.UseVisualStyleBackColor = True
        '
        'chkUseRebex
        '
        resources.ApplyResources(Me.chkUseRebex, "chkUseRebex")
        Me.chkUseRebex.Name = "chkUseRebex"
        Me.chkUseRebex.UseVisualStyleBackColor = True
        '
        'chkTLS12
        '
        resources.ApplyResources(Me.chkTLS12, "chkTLS12")
        Me.chkTLS12.Name = "chkTLS12"
        Me.chkTLS12.UseVisualStyleBackColor = True
        '
        'frmRdSSL
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.chkTLS11)
        Me.Controls.Add(Me.chkTLS1)
        Me.Controls.Add(Me.chkSSL3)
        Me.Controls.Add(Me.lblProtocolWarning)
        Me.Controls.Add(Me.chkAllowUsersToTrustCertificates)
        Me.Controls.Add(Me.chkUseRebex)
        Me.Controls.Add(Me.chkTLS12)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmRdSSL"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents chkTLS11 As CheckBox
    Friend WithEvents chkTLS1 As CheckBox
    Friend WithEvents chkSSL3 As CheckBox
    Friend WithEvents lblProtocolWarning As Label
    Friend WithEvents chkAllowUsersToTrustCertificates As CheckBox
    Friend WithEvents chkUseRebex As CheckBox
    Friend WithEvents chkTLS12 As CheckBox
End Class
