<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCreateForm
    Inherits Ralvaria.Forms.frmRTLBase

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCreateForm))
        Me.mnuStrip = New System.Windows.Forms.MenuStrip()
        Me.SaveLayoutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CloseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCreate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLabel = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTextBox = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPictureBox = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRemoveHighlightedControl = New System.Windows.Forms.ToolStripMenuItem()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.lstElements = New System.Windows.Forms.ListBox()
        Me.lblControlNames = New System.Windows.Forms.Label()
        Me.pgEx = New PropertyGridEx.PropertyGridEx()
        Me.lblProperties = New System.Windows.Forms.Label()
        Me.pnlFormPanel = New System.Windows.Forms.Panel()
        Me.tmrDebug = New System.Windows.Forms.Timer(Me.components)
        Me.mnuStrip.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuStrip
        '
        Me.mnuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SaveLayoutToolStripMenuItem, Me.mnuCreate})
        resources.ApplyResources(Me.mnuStrip, "mnuStrip")
        Me.mnuStrip.Name = "mnuStrip"
        '
        'SaveLayoutToolStripMenuItem
        '
        Me.SaveLayoutToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CloseToolStripMenuItem})
        Me.SaveLayoutToolStripMenuItem.Name = "SaveLayoutToolStripMenuItem"
        resources.ApplyResources(Me.SaveLayoutToolStripMenuItem, "SaveLayoutToolStripMenuItem")
        '
        'CloseToolStripMenuItem
        '
        Me.CloseToolStripMenuItem.Name = "CloseToolStripMenuItem"
        resources.ApplyResources(Me.CloseToolStripMenuItem, "CloseToolStripMenuItem")
        '
        'mnuCreate
        '
        Me.mnuCreate.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuLabel, Me.mnuTextBox, Me.mnuPictureBox, Me.mnuRemoveHighlightedControl})
        Me.mnuCreate.Name = "mnuCreate"
        resources.ApplyResources(Me.mnuCreate, "mnuCreate")
        '
        'mnuLabel
        '
        Me.mnuLabel.Name = "mnuLabel"
        resources.ApplyResources(Me.mnuLabel, "mnuLabel")
        '
        'mnuTextBox
        '
        Me.mnuTextBox.Name = "mnuTextBox"
        resources.ApplyResources(Me.mnuTextBox, "mnuTextBox")
        '
        'mnuPictureBox
        '
        Me.mnuPictureBox.Name = "mnuPictureBox"
        resources.ApplyResources(Me.mnuPictureBox, "mnuPictureBox")
        '
        'mnuRemoveHighlightedControl
        '
        Me.mnuRemoveHighlightedControl.Name = "mnuRemoveHighlightedControl"
        resources.ApplyResources(Me.mnuRemoveHighlightedControl, "mnuRemoveHighlightedControl")
        '
        'SplitContainer1
        '
        resources.ApplyResources(Me.SplitContainer1, "SplitContainer1")
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.SplitContainer2)
        '
        'SplitContainer1.Panel2
        '
        resources.ApplyResources(Me.SplitContainer1.Panel2, "SplitContainer1.Panel2")
        Me.SplitContainer1.Panel2.BackColor = System.Drawing.Color.White
        Me.SplitContainer1.Panel2.Controls.Add(Me.pnlFormPanel)
        '
        'SplitContainer2
        '
        resources.ApplyResources(Me.SplitContainer2, "SplitContainer2")
        Me.SplitContainer2.Name = "SplitContainer2"
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.lstElements)
        Me.SplitContainer2.Panel1.Controls.Add(Me.lblControlNames)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.pgEx)
        Me.SplitContainer2.Panel2.Controls.Add(Me.lblProperties)
        '
        'lstElements
        '
        Me.lstElements.AllowDrop = True
        resources.ApplyResources(Me.lstElements, "lstElements")
        Me.lstElements.FormattingEnabled = True
        Me.lstElements.Name = "lstElements"
        '
        'lblControlNames
        '
        Me.lblControlNames.BackColor = System.Drawing.Color.LemonChiffon
        Me.lblControlNames.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.lblControlNames, "lblControlNames")
        Me.lblControlNames.Name = "lblControlNames"
        '
        'pgEx
        '
        '
        'pgEx.DocCommentDescription
        '
        Me.pgEx.DocCommentDescription.AutoEllipsis = True
        Me.pgEx.DocCommentDescription.Cursor = System.Windows.Forms.Cursors.Default
        Me.pgEx.DocCommentDescription.Location = CType(resources.GetObject("pgEx.DocCommentDescription.Location"), System.Drawing.Point)
        Me.pgEx.DocCommentDescription.Name = ""
        Me.pgEx.DocCommentDescription.Size = CType(resources.GetObject("pgEx.DocCommentDescription.Size"), System.Drawing.Size)
        Me.pgEx.DocCommentDescription.TabIndex = CType(resources.GetObject("pgEx.DocCommentDescription.TabIndex"), Integer)
        Me.pgEx.DocCommentImage = Nothing
        '
        'pgEx.DocCommentTitle
        '
        Me.pgEx.DocCommentTitle.Cursor = System.Windows.Forms.Cursors.Default
        Me.pgEx.DocCommentTitle.Font = CType(resources.GetObject("pgEx.DocCommentTitle.Font"), System.Drawing.Font)
        Me.pgEx.DocCommentTitle.Location = CType(resources.GetObject("pgEx.DocCommentTitle.Location"), System.Drawing.Point)
        Me.pgEx.DocCommentTitle.Name = ""
        Me.pgEx.DocCommentTitle.Size = CType(resources.GetObject("pgEx.DocCommentTitle.Size"), System.Drawing.Size)
        Me.pgEx.DocCommentTitle.TabIndex = CType(resources.GetObject("pgEx.DocCommentTitle.TabIndex"), Integer)
        Me.pgEx.DocCommentTitle.UseMnemonic = False
        resources.ApplyResources(Me.pgEx, "pgEx")
        Me.pgEx.Name = "pgEx"
        '
        'pgEx.ToolStrip
        '
        Me.pgEx.ToolStrip.AccessibleName = resources.GetString("pgEx.ToolStrip.AccessibleName")
        Me.pgEx.ToolStrip.AccessibleRole = System.Windows.Forms.AccessibleRole.ToolBar
        Me.pgEx.ToolStrip.AllowMerge = False
        Me.pgEx.ToolStrip.AutoSize = CType(resources.GetObject("pgEx.ToolStrip.AutoSize"), Boolean)
        Me.pgEx.ToolStrip.CanOverflow = False
        Me.pgEx.ToolStrip.Dock = CType(resources.GetObject("pgEx.ToolStrip.Dock"), System.Windows.Forms.DockStyle)
        Me.pgEx.ToolStrip.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.pgEx.ToolStrip.Location = CType(resources.GetObject("pgEx.ToolStrip.Location"), System.Drawing.Point)
        Me.pgEx.ToolStrip.Name = ""
        Me.pgEx.ToolStrip.Padding = CType(resources.GetObject("pgEx.ToolStrip.Padding"), System.Windows.Forms.Padding)
        Me.pgEx.ToolStrip.Size = CType(resources.GetObject("pgEx.ToolStrip.Size"), System.Drawing.Size)
        Me.pgEx.ToolStrip.TabIndex = CType(resources.GetObject("pgEx.ToolStrip.TabIndex"), Integer)
        Me.pgEx.ToolStrip.TabStop = True
        Me.pgEx.ToolStrip.Text = resources.GetString("pgEx.ToolStrip.Text")
        '
        'lblProperties
        '
        Me.lblProperties.BackColor = System.Drawing.Color.LemonChiffon
        Me.lblProperties.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.lblProperties, "lblProperties")
        Me.lblProperties.Name = "lblProperties"
        '
        'pnlFormPanel
        '
        Me.pnlFormPanel.BackColor = System.Drawing.SystemColors.Control
        Me.pnlFormPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.pnlFormPanel, "pnlFormPanel")
        Me.pnlFormPanel.Name = "pnlFormPanel"
        '
        'tmrDebug
        '
        Me.tmrDebug.Enabled = True
        Me.tmrDebug.Interval = 1000
        '
        'frmCreateForm
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.mnuStrip)
        Me.MainMenuStrip = Me.mnuStrip
        Me.Name = "frmCreateForm"
        Me.mnuStrip.ResumeLayout(False)
        Me.mnuStrip.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuStrip As MenuStrip
    Friend WithEvents SaveLayoutToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents mnuCreate As ToolStripMenuItem
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents SplitContainer2 As SplitContainer
    Friend WithEvents lstElements As ListBox
    Friend WithEvents lblControlNames As Label
    Friend WithEvents lblProperties As Label
    Friend WithEvents mnuLabel As ToolStripMenuItem
    Friend WithEvents mnuTextBox As ToolStripMenuItem
    Friend WithEvents mnuPictureBox As ToolStripMenuItem
    Friend WithEvents pgEx As PropertyGridEx.PropertyGridEx
    Friend WithEvents mnuRemoveHighlightedControl As ToolStripMenuItem
    Friend WithEvents tmrDebug As Timer
    Friend WithEvents CloseToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents pnlFormPanel As Panel
End Class
