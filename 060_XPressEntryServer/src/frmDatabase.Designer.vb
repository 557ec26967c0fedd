<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDatabase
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
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.btnChangeDatabase = New System.Windows.Forms.Button()
        Me.txtDbConnectionString = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.txtDBType = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.grpReportSettings = New System.Windows.Forms.GroupBox()
        Me.btnWipeDefaultReports = New System.Windows.Forms.Button()
        Me.Label160 = New System.Windows.Forms.Label()
        Me.btnChangeUpdatedDefaultReportFilesLocation = New System.Windows.Forms.Button()
        Me.txtUpdatedDefaultReportLocation = New System.Windows.Forms.TextBox()
        Me.txtUpdatedDefaultReportFilesLocation = New System.Windows.Forms.TextBox()
        Me.btnChangeUpdatedDefaultReportLocation = New System.Windows.Forms.Button()
        Me.Label159 = New System.Windows.Forms.Label()
        Me.pnlSQLiteOptions = New System.Windows.Forms.Panel()
        Me.btnShrinkDB = New System.Windows.Forms.Button()
        Me.btnShowDbFolder = New System.Windows.Forms.Button()
        Me.GroupBox4.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.grpReportSettings.SuspendLayout()
        Me.pnlSQLiteOptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox4
        '
        Me.GroupBox4.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox4.Controls.Add(Me.Panel3)
        Me.GroupBox4.Controls.Add(Me.pnlSQLiteOptions)
        Me.GroupBox4.Controls.Add(Me.Panel2)
        Me.GroupBox4.Location = New System.Drawing.Point(2, 2)
        Me.GroupBox4.Margin = New System.Windows.Forms.Padding(2)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Padding = New System.Windows.Forms.Padding(2)
        Me.GroupBox4.Size = New System.Drawing.Size(667, 157)
        Me.GroupBox4.TabIndex = 24
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Database"
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.btnChangeDatabase)
        Me.Panel3.Controls.Add(Me.txtDbConnectionString)
        Me.Panel3.Controls.Add(Me.Label3)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel3.Location = New System.Drawing.Point(2, 46)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(663, 66)
        Me.Panel3.TabIndex = 2
        '
        'btnChangeDatabase
        '
        Me.btnChangeDatabase.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnChangeDatabase.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnChangeDatabase.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnChangeDatabase.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnChangeDatabase.Location = New System.Drawing.Point(3, 23)
        Me.btnChangeDatabase.Name = "btnChangeDatabase"
        Me.btnChangeDatabase.Size = New System.Drawing.Size(94, 36)
        Me.btnChangeDatabase.TabIndex = 3
        Me.btnChangeDatabase.Text = "Change Database"
        Me.btnChangeDatabase.UseVisualStyleBackColor = False
        '
        'txtDbConnectionString
        '
        Me.txtDbConnectionString.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.txtDbConnectionString.BackColor = System.Drawing.Color.White
        Me.txtDbConnectionString.Location = New System.Drawing.Point(140, 6)
        Me.txtDbConnectionString.Margin = New System.Windows.Forms.Padding(2)
        Me.txtDbConnectionString.Multiline = True
        Me.txtDbConnectionString.Name = "txtDbConnectionString"
        Me.txtDbConnectionString.ReadOnly = True
        Me.txtDbConnectionString.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtDbConnectionString.Size = New System.Drawing.Size(508, 53)
        Me.txtDbConnectionString.TabIndex = 0
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label3.Location = New System.Drawing.Point(3, 8)
        Me.Label3.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(91, 13)
        Me.Label3.TabIndex = 33
        Me.Label3.Text = "Connection String"
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.txtDBType)
        Me.Panel2.Controls.Add(Me.Label4)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(2, 15)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(663, 31)
        Me.Panel2.TabIndex = 0
        '
        'txtDBType
        '
        Me.txtDBType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDBType.BackColor = System.Drawing.Color.White
        Me.txtDBType.Location = New System.Drawing.Point(140, 5)
        Me.txtDBType.Name = "txtDBType"
        Me.txtDBType.ReadOnly = True
        Me.txtDBType.Size = New System.Drawing.Size(508, 20)
        Me.txtDBType.TabIndex = 1
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label4.Location = New System.Drawing.Point(5, 8)
        Me.Label4.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(80, 13)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Database Type"
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.GroupBox4)
        Me.FlowLayoutPanel1.Controls.Add(Me.grpReportSettings)
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(688, 438)
        Me.FlowLayoutPanel1.TabIndex = 150
        '
        'grpReportSettings
        '
        Me.grpReportSettings.Controls.Add(Me.btnWipeDefaultReports)
        Me.grpReportSettings.Controls.Add(Me.Label160)
        Me.grpReportSettings.Controls.Add(Me.btnChangeUpdatedDefaultReportFilesLocation)
        Me.grpReportSettings.Controls.Add(Me.txtUpdatedDefaultReportLocation)
        Me.grpReportSettings.Controls.Add(Me.txtUpdatedDefaultReportFilesLocation)
        Me.grpReportSettings.Controls.Add(Me.btnChangeUpdatedDefaultReportLocation)
        Me.grpReportSettings.Controls.Add(Me.Label159)
        Me.grpReportSettings.Location = New System.Drawing.Point(3, 164)
        Me.grpReportSettings.Name = "grpReportSettings"
        Me.grpReportSettings.Size = New System.Drawing.Size(664, 117)
        Me.grpReportSettings.TabIndex = 4
        Me.grpReportSettings.TabStop = False
        Me.grpReportSettings.Text = "SQL Reports"
        '
        'btnWipeDefaultReports
        '
        Me.btnWipeDefaultReports.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnWipeDefaultReports.Location = New System.Drawing.Point(141, 77)
        Me.btnWipeDefaultReports.Name = "btnWipeDefaultReports"
        Me.btnWipeDefaultReports.Size = New System.Drawing.Size(227, 32)
        Me.btnWipeDefaultReports.TabIndex = 4
        Me.btnWipeDefaultReports.Text = "Wipe Current Default Reports"
        Me.btnWipeDefaultReports.UseVisualStyleBackColor = True
        '
        'Label160
        '
        Me.Label160.AutoSize = True
        Me.Label160.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label160.Location = New System.Drawing.Point(4, 28)
        Me.Label160.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label160.Name = "Label160"
        Me.Label160.Size = New System.Drawing.Size(87, 13)
        Me.Label160.TabIndex = 53
        Me.Label160.Text = "Reports SQL File"
        Me.Label160.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'btnChangeUpdatedDefaultReportFilesLocation
        '
        Me.btnChangeUpdatedDefaultReportFilesLocation.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnChangeUpdatedDefaultReportFilesLocation.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnChangeUpdatedDefaultReportFilesLocation.Location = New System.Drawing.Point(569, 51)
        Me.btnChangeUpdatedDefaultReportFilesLocation.Name = "btnChangeUpdatedDefaultReportFilesLocation"
        Me.btnChangeUpdatedDefaultReportFilesLocation.Size = New System.Drawing.Size(80, 23)
        Me.btnChangeUpdatedDefaultReportFilesLocation.TabIndex = 3
        Me.btnChangeUpdatedDefaultReportFilesLocation.Text = "Change"
        Me.btnChangeUpdatedDefaultReportFilesLocation.UseVisualStyleBackColor = True
        '
        'txtUpdatedDefaultReportLocation
        '
        Me.txtUpdatedDefaultReportLocation.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtUpdatedDefaultReportLocation.Location = New System.Drawing.Point(141, 25)
        Me.txtUpdatedDefaultReportLocation.Name = "txtUpdatedDefaultReportLocation"
        Me.txtUpdatedDefaultReportLocation.Size = New System.Drawing.Size(422, 20)
        Me.txtUpdatedDefaultReportLocation.TabIndex = 0
        '
        'txtUpdatedDefaultReportFilesLocation
        '
        Me.txtUpdatedDefaultReportFilesLocation.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtUpdatedDefaultReportFilesLocation.Location = New System.Drawing.Point(141, 51)
        Me.txtUpdatedDefaultReportFilesLocation.Name = "txtUpdatedDefaultReportFilesLocation"
        Me.txtUpdatedDefaultReportFilesLocation.Size = New System.Drawing.Size(422, 20)
        Me.txtUpdatedDefaultReportFilesLocation.TabIndex = 2
        '
        'btnChangeUpdatedDefaultReportLocation
        '
        Me.btnChangeUpdatedDefaultReportLocation.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnChangeUpdatedDefaultReportLocation.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnChangeUpdatedDefaultReportLocation.Location = New System.Drawing.Point(569, 23)
        Me.btnChangeUpdatedDefaultReportLocation.Name = "btnChangeUpdatedDefaultReportLocation"
        Me.btnChangeUpdatedDefaultReportLocation.Size = New System.Drawing.Size(80, 23)
        Me.btnChangeUpdatedDefaultReportLocation.TabIndex = 1
        Me.btnChangeUpdatedDefaultReportLocation.Text = "Change"
        Me.btnChangeUpdatedDefaultReportLocation.UseVisualStyleBackColor = True
        '
        'Label159
        '
        Me.Label159.AutoSize = True
        Me.Label159.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label159.Location = New System.Drawing.Point(4, 54)
        Me.Label159.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label159.Name = "Label159"
        Me.Label159.Size = New System.Drawing.Size(111, 13)
        Me.Label159.TabIndex = 52
        Me.Label159.Text = "Reports Files SQL File"
        Me.Label159.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'pnlSQLiteOptions
        '
        Me.pnlSQLiteOptions.Controls.Add(Me.btnShrinkDB)
        Me.pnlSQLiteOptions.Controls.Add(Me.btnShowDbFolder)
        Me.pnlSQLiteOptions.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlSQLiteOptions.Location = New System.Drawing.Point(2, 112)
        Me.pnlSQLiteOptions.Name = "pnlSQLiteOptions"
        Me.pnlSQLiteOptions.Size = New System.Drawing.Size(663, 43)
        Me.pnlSQLiteOptions.TabIndex = 3
        '
        'btnShrinkDB
        '
        Me.btnShrinkDB.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnShrinkDB.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnShrinkDB.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnShrinkDB.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnShrinkDB.Location = New System.Drawing.Point(554, 7)
        Me.btnShrinkDB.Name = "btnShrinkDB"
        Me.btnShrinkDB.Size = New System.Drawing.Size(94, 28)
        Me.btnShrinkDB.TabIndex = 34
        Me.btnShrinkDB.Text = "Shrink DB"
        Me.btnShrinkDB.UseVisualStyleBackColor = False
        '
        'btnShowDbFolder
        '
        Me.btnShowDbFolder.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnShowDbFolder.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnShowDbFolder.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnShowDbFolder.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnShowDbFolder.Location = New System.Drawing.Point(454, 7)
        Me.btnShowDbFolder.Name = "btnShowDbFolder"
        Me.btnShowDbFolder.Size = New System.Drawing.Size(94, 28)
        Me.btnShowDbFolder.TabIndex = 35
        Me.btnShowDbFolder.Text = "Show DB Folder"
        Me.btnShowDbFolder.UseVisualStyleBackColor = False
        '
        'frmDatabase
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(688, 438)
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmDatabase"
        Me.Text = " "
        Me.GroupBox4.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.grpReportSettings.ResumeLayout(False)
        Me.grpReportSettings.PerformLayout()
        Me.pnlSQLiteOptions.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents txtDBType As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents txtDbConnectionString As TextBox
    Friend WithEvents grpReportSettings As GroupBox
    Friend WithEvents btnWipeDefaultReports As Button
    Friend WithEvents Label160 As Label
    Friend WithEvents btnChangeUpdatedDefaultReportFilesLocation As Button
    Friend WithEvents txtUpdatedDefaultReportLocation As TextBox
    Friend WithEvents txtUpdatedDefaultReportFilesLocation As TextBox
    Friend WithEvents btnChangeUpdatedDefaultReportLocation As Button
    Friend WithEvents Label159 As Label
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Panel3 As Panel
    Friend WithEvents btnChangeDatabase As Button
    Friend WithEvents pnlSQLiteOptions As Panel
    Friend WithEvents btnShrinkDB As Button
    Friend WithEvents btnShowDbFolder As Button
End Class
