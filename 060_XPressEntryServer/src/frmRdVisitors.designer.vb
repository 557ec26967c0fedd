<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmRdVisitors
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRdVisitors))
        Me.chkWatchListForName = New System.Windows.Forms.CheckBox()
        Me.chkValidateScannedID = New System.Windows.Forms.CheckBox()
        Me.Label133 = New System.Windows.Forms.Label()
        Me.cboVisitorUserProfile = New System.Windows.Forms.ComboBox()
        Me.chkEnableMultipleOccupancy = New System.Windows.Forms.CheckBox()
        Me.chkEnableDestinationEntry = New System.Windows.Forms.CheckBox()
        Me.chkEnableExtendedFields = New System.Windows.Forms.CheckBox()
        Me.chkAssignTemporaryVisitorBadges = New System.Windows.Forms.CheckBox()
        Me.Label99 = New System.Windows.Forms.Label()
        Me.clbVisitorBadgeTypes = New System.Windows.Forms.CheckedListBox()
        Me.chkEnableIDScan = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'chkWatchListForName
        '
        resources.ApplyResources(Me.chkWatchListForName, "chkWatchListForName")
        Me.chkWatchListForName.Name = "chkWatchListForName"
        Me.chkWatchListForName.UseVisualStyleBackColor = True
        '
        'chkValidateScannedID
        '
        resources.ApplyResources(Me.chkValidateScannedID, "chkValidateVisitorID")
        Me.chkValidateScannedID.Name = "chkValidateVisitorID"
        Me.chkValidateScannedID.UseVisualStyleBackColor = True
        '
        'Label133
        '
        resources.ApplyResources(Me.Label133, "Label133")
        Me.Label133.Name = "Label133"
        '
        'cboVisitorUserProfile
        '
        Me.cboVisitorUserProfile.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboVisitorUserProfile.FormattingEnabled = True
        resources.ApplyResources(Me.cboVisitorUserProfile, "cboVisitorUserProfile")
        Me.cboVisitorUserProfile.Name = "cboVisitorUserProfile"
        '
        'chkEnableMultipleOccupancy
        '
        resources.ApplyResources(Me.chkEnableMultipleOccupancy, "chkEnableMultipleOccupancy")
        Me.chkEnableMultipleOccupancy.Name = "chkEnableMultipleOccupancy"
        Me.chkEnableMultipleOccupancy.UseVisualStyleBackColor = True
        '
        'chkEnableDestinationEntry
        '
        resources.ApplyResources(Me.chkEnableDestinationEntry, "chkEnableDestinationEntry")
        Me.chkEnableDestinationEntry.Name = "chkEnableDestinationEntry"
        Me.chkEnableDestinationEntry.UseVisualStyleBackColor = True
        '
        'chkEnableExtendedFields
        '
        resources.ApplyResources(Me.chkEnableExtendedFields, "chkEnableExtendedFields")
        Me.chkEnableExtendedFields.Name = "chkEnableExtendedFields"
        Me.chkEnableExtendedFields.UseVisualStyleBackColor = True
        '
        'chkAssignTemporaryVisitorBadges
        '
        resources.ApplyResources(Me.chkAssignTemporaryVisitorBadges, "chkAssignTemporaryVisitorBadges")
        Me.chkAssignTemporaryVisitorBadges.Checked = True
        Me.chkAssignTemporaryVisitorBadges.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAssignTemporaryVisitorBadges.Name = "chkAssignTemporaryVisitorBadges"
        Me.chkAssignTemporaryVisitorBadges.UseVisualStyleBackColor = True
        '
        'Label99
        '
        resources.ApplyResources(Me.Label99, "Label99")
        Me.Label99.Name = "Label99"
        '
        'clbVisitorBadgeTypes
        '
        Me.clbVisitorBadgeTypes.CheckOnClick = True
        Me.clbVisitorBadgeTypes.FormattingEnabled = True
        resources.ApplyResources(Me.clbVisitorBadgeTypes, "clbVisitorBadgeTypes")
        Me.clbVisitorBadgeTypes.Name = "clbVisitorBadgeTypes"
        '
        'chkEnableIDScan
        '
        resources.ApplyResources(Me.chkEnableIDScan, "chkEnableIDScan")
        Me.chkEnableIDScan.Name = "chkEnableIDScan"
        Me.chkEnableIDScan.UseVisualStyleBackColor = True
        '
        'frmRdVisitors
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.chkEnableIDScan)
        Me.Controls.Add(Me.chkWatchListForName)
        Me.Controls.Add(Me.clbVisitorBadgeTypes)
        Me.Controls.Add(Me.chkEnableDestinationEntry)
        Me.Controls.Add(Me.chkValidateScannedID)
        Me.Controls.Add(Me.chkEnableMultipleOccupancy)
        Me.Controls.Add(Me.Label99)
        Me.Controls.Add(Me.chkEnableExtendedFields)
        Me.Controls.Add(Me.Label133)
        Me.Controls.Add(Me.cboVisitorUserProfile)
        Me.Controls.Add(Me.chkAssignTemporaryVisitorBadges)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmRdVisitors"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents chkWatchListForName As CheckBox
    Friend WithEvents chkValidateScannedID As CheckBox
    Friend WithEvents Label133 As Label
    Friend WithEvents cboVisitorUserProfile As ComboBox
    Friend WithEvents chkEnableMultipleOccupancy As CheckBox
    Friend WithEvents chkEnableDestinationEntry As CheckBox
    Friend WithEvents chkEnableExtendedFields As CheckBox
    Friend WithEvents chkAssignTemporaryVisitorBadges As CheckBox
    Friend WithEvents Label99 As Label
    Friend WithEvents clbVisitorBadgeTypes As CheckedListBox
    Friend WithEvents chkEnableIDScan As CheckBox
End Class
