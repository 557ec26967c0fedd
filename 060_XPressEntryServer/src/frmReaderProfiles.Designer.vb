<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmReaderProfiles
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmReaderProfiles))
        Me.lstReaderProfiles = New System.Windows.Forms.ListBox()
        Me.lblReaderProfile = New System.Windows.Forms.Label()
        Me.txtProfileName = New System.Windows.Forms.TextBox()
        Me.btnNewProfile = New System.Windows.Forms.Button()
        Me.btnDeleteProfile = New System.Windows.Forms.Button()
        Me.grpReaderProfiles = New System.Windows.Forms.GroupBox()
        Me.lblRdrProfileError = New System.Windows.Forms.Label()
        Me.btnCloneProfile = New System.Windows.Forms.Button()
        Me.grpReaderProfiles.SuspendLayout()
        Me.SuspendLayout()
        '
        'lstReaderProfiles
        '
        resources.ApplyResources(Me.lstReaderProfiles, "lstReaderProfiles")
        Me.lstReaderProfiles.FormattingEnabled = True
        Me.lstReaderProfiles.Name = "lstReaderProfiles"
        '
        'lblReaderProfile
        '
        resources.ApplyResources(Me.lblReaderProfile, "lblReaderProfile")
        Me.lblReaderProfile.BackColor = System.Drawing.Color.Transparent
        Me.lblReaderProfile.Name = "lblReaderProfile"
        '
        'txtProfileName
        '
        resources.ApplyResources(Me.txtProfileName, "txtProfileName")
        Me.txtProfileName.BackColor = System.Drawing.Color.White
        Me.txtProfileName.Name = "txtProfileName"
        '
        'btnNewProfile
        '
        resources.ApplyResources(Me.btnNewProfile, "btnNewProfile")
        Me.btnNewProfile.BackColor = System.Drawing.Color.Transparent
        Me.btnNewProfile.Name = "btnNewProfile"
        Me.btnNewProfile.UseVisualStyleBackColor = False
        '
        'btnDeleteProfile
        '
        resources.ApplyResources(Me.btnDeleteProfile, "btnDeleteProfile")
        Me.btnDeleteProfile.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnDeleteProfile.Name = "btnDeleteProfile"
        Me.btnDeleteProfile.UseVisualStyleBackColor = False
        '
        'grpReaderProfiles
        '
        resources.ApplyResources(Me.grpReaderProfiles, "grpReaderProfiles")
        Me.grpReaderProfiles.Controls.Add(Me.lstReaderProfiles)
        Me.grpReaderProfiles.Controls.Add(Me.lblRdrProfileError)
        Me.grpReaderProfiles.Controls.Add(Me.btnCloneProfile)
        Me.grpReaderProfiles.Controls.Add(Me.lblReaderProfile)
        Me.grpReaderProfiles.Controls.Add(Me.btnNewProfile)
        Me.grpReaderProfiles.Controls.Add(Me.btnDeleteProfile)
        Me.grpReaderProfiles.Controls.Add(Me.txtProfileName)
        Me.grpReaderProfiles.Name = "grpReaderProfiles"
        Me.grpReaderProfiles.TabStop = False
        '
        'lblRdrProfileError
        '
        resources.ApplyResources(Me.lblRdrProfileError, "lblRdrProfileError")
        Me.lblRdrProfileError.ForeColor = System.Drawing.Color.Red
        Me.lblRdrProfileError.Name = "lblRdrProfileError"
        '
        'btnCloneProfile
        '
        resources.ApplyResources(Me.btnCloneProfile, "btnCloneProfile")
        Me.btnCloneProfile.BackColor = System.Drawing.Color.Transparent
        Me.btnCloneProfile.Name = "btnCloneProfile"
        Me.btnCloneProfile.UseVisualStyleBackColor = False
        '
        'frmReaderProfiles
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grpReaderProfiles)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmReaderProfiles"
        Me.grpReaderProfiles.ResumeLayout(False)
        Me.grpReaderProfiles.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lstReaderProfiles As ListBox
    Friend WithEvents lblReaderProfile As Label
    Friend WithEvents txtProfileName As TextBox
    Friend WithEvents btnNewProfile As Button
    Friend WithEvents btnDeleteProfile As Button
    Friend WithEvents grpReaderProfiles As GroupBox
    Friend WithEvents btnCloneProfile As Button
    Public WithEvents lblRdrProfileError As Label
End Class
