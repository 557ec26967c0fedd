<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDMAddRemove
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
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.btnRemove = New System.Windows.Forms.Button()
        Me.lstInstalledDataManagers = New System.Windows.Forms.ListBox()
        Me.cboDataManagerType = New System.Windows.Forms.ComboBox()
        Me.Label58 = New System.Windows.Forms.Label()
        Me.cmsAllFeatures = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ShowAllFeaturesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtDMName = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblDMPrefix = New System.Windows.Forms.Label()
        Me.txtIDPrefix = New System.Windows.Forms.TextBox()
        Me.btnDataIntegrityCheck = New System.Windows.Forms.Button()
        Me.cmsAllFeatures.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnAdd
        '
        Me.btnAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAdd.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!)
        Me.btnAdd.Location = New System.Drawing.Point(375, 9)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(140, 33)
        Me.btnAdd.TabIndex = 0
        Me.btnAdd.Text = "Add"
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'btnRemove
        '
        Me.btnRemove.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRemove.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!)
        Me.btnRemove.Location = New System.Drawing.Point(522, 9)
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.Size = New System.Drawing.Size(140, 33)
        Me.btnRemove.TabIndex = 1
        Me.btnRemove.Text = "Remove"
        Me.btnRemove.UseVisualStyleBackColor = True
        '
        'lstInstalledDataManagers
        '
        Me.lstInstalledDataManagers.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstInstalledDataManagers.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!)
        Me.lstInstalledDataManagers.FormattingEnabled = True
        Me.lstInstalledDataManagers.ItemHeight = 18
        Me.lstInstalledDataManagers.Location = New System.Drawing.Point(15, 111)
        Me.lstInstalledDataManagers.Name = "lstInstalledDataManagers"
        Me.lstInstalledDataManagers.Size = New System.Drawing.Size(647, 148)
        Me.lstInstalledDataManagers.TabIndex = 2
        '
        'cboDataManagerType
        '
        Me.cboDataManagerType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboDataManagerType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDataManagerType.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!)
        Me.cboDataManagerType.FormattingEnabled = True
        Me.cboDataManagerType.Location = New System.Drawing.Point(67, 12)
        Me.cboDataManagerType.Name = "cboDataManagerType"
        Me.cboDataManagerType.Size = New System.Drawing.Size(263, 26)
        Me.cboDataManagerType.TabIndex = 94
        '
        'Label58
        '
        Me.Label58.AutoSize = True
        Me.Label58.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!)
        Me.Label58.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label58.Location = New System.Drawing.Point(9, 16)
        Me.Label58.Name = "Label58"
        Me.Label58.Size = New System.Drawing.Size(40, 18)
        Me.Label58.TabIndex = 95
        Me.Label58.Text = "Type"
        '
        'cmsAllFeatures
        '
        Me.cmsAllFeatures.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ShowAllFeaturesToolStripMenuItem})
        Me.cmsAllFeatures.Name = "cmsAllFeatures"
        Me.cmsAllFeatures.Size = New System.Drawing.Size(168, 26)
        '
        'ShowAllFeaturesToolStripMenuItem
        '
        Me.ShowAllFeaturesToolStripMenuItem.Name = "ShowAllFeaturesToolStripMenuItem"
        Me.ShowAllFeaturesToolStripMenuItem.Size = New System.Drawing.Size(167, 22)
        Me.ShowAllFeaturesToolStripMenuItem.Text = "Show All Features"
        '
        'txtDMName
        '
        Me.txtDMName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDMName.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!)
        Me.txtDMName.Location = New System.Drawing.Point(67, 60)
        Me.txtDMName.Name = "txtDMName"
        Me.txtDMName.Size = New System.Drawing.Size(263, 24)
        Me.txtDMName.TabIndex = 96
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!)
        Me.Label1.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label1.Location = New System.Drawing.Point(12, 63)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(48, 18)
        Me.Label1.TabIndex = 97
        Me.Label1.Text = "Name"
        '
        'lblDMPrefix
        '
        Me.lblDMPrefix.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDMPrefix.AutoSize = True
        Me.lblDMPrefix.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!)
        Me.lblDMPrefix.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblDMPrefix.Location = New System.Drawing.Point(361, 63)
        Me.lblDMPrefix.Name = "lblDMPrefix"
        Me.lblDMPrefix.Size = New System.Drawing.Size(45, 18)
        Me.lblDMPrefix.TabIndex = 99
        Me.lblDMPrefix.Text = "Prefix"
        Me.lblDMPrefix.Visible = False
        '
        'txtIDPrefix
        '
        Me.txtIDPrefix.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtIDPrefix.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!)
        Me.txtIDPrefix.Location = New System.Drawing.Point(420, 60)
        Me.txtIDPrefix.MaxLength = 25
        Me.txtIDPrefix.Name = "txtIDPrefix"
        Me.txtIDPrefix.Size = New System.Drawing.Size(242, 24)
        Me.txtIDPrefix.TabIndex = 98
        Me.txtIDPrefix.Visible = False
        '
        'btnDataIntegrityCheck
        '
        Me.btnDataIntegrityCheck.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDataIntegrityCheck.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!)
        Me.btnDataIntegrityCheck.Location = New System.Drawing.Point(408, 294)
        Me.btnDataIntegrityCheck.Name = "btnDataIntegrityCheck"
        Me.btnDataIntegrityCheck.Size = New System.Drawing.Size(254, 38)
        Me.btnDataIntegrityCheck.TabIndex = 100
        Me.btnDataIntegrityCheck.Text = "Check Data Integrity"
        Me.btnDataIntegrityCheck.UseVisualStyleBackColor = True
        '
        'frmDMAddRemove
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(674, 344)
        Me.Controls.Add(Me.btnDataIntegrityCheck)
        Me.Controls.Add(Me.lblDMPrefix)
        Me.Controls.Add(Me.txtIDPrefix)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtDMName)
        Me.Controls.Add(Me.cboDataManagerType)
        Me.Controls.Add(Me.Label58)
        Me.Controls.Add(Me.lstInstalledDataManagers)
        Me.Controls.Add(Me.btnRemove)
        Me.Controls.Add(Me.btnAdd)
        Me.Name = "frmDMAddRemove"
        Me.Text = "Add and Remove Data Managers"
        Me.cmsAllFeatures.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnAdd As Button
    Friend WithEvents btnRemove As Button
    Friend WithEvents lstInstalledDataManagers As ListBox
    Friend WithEvents cboDataManagerType As ComboBox
    Friend WithEvents Label58 As Label
    Friend WithEvents cmsAllFeatures As ContextMenuStrip
    Friend WithEvents ShowAllFeaturesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents txtDMName As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents lblDMPrefix As Label
    Friend WithEvents txtIDPrefix As TextBox
    Friend WithEvents btnDataIntegrityCheck As Button
End Class
