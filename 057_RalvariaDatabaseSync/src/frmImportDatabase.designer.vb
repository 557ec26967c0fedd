<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmImportDatabase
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmImportDatabase))
        Me.dgvImportTables = New System.Windows.Forms.DataGridView()
        Me.colEnabled = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colImportFrom = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colImportFromCount = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colStatus = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colImportTo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colImportToCount = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.chkWipeTargetDatabase = New System.Windows.Forms.CheckBox()
        Me.txtImportOutput = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblImportInfo = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtSQLiteLocation = New System.Windows.Forms.TextBox()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.btnRunImport = New System.Windows.Forms.Button()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.btnBuildImport = New System.Windows.Forms.Button()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.btnAddToGrid = New System.Windows.Forms.Button()
        Me.btnCreateSQLServerTables = New System.Windows.Forms.Button()
        CType(Me.dgvImportTables, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgvImportTables
        '
        Me.dgvImportTables.AllowUserToAddRows = False
        Me.dgvImportTables.AllowUserToDeleteRows = False
        resources.ApplyResources(Me.dgvImportTables, "dgvImportTables")
        Me.dgvImportTables.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgvImportTables.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvImportTables.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colEnabled, Me.colImportFrom, Me.colImportFromCount, Me.colStatus, Me.colImportTo, Me.colImportToCount})
        Me.dgvImportTables.Name = "dgvImportTables"
        '
        'colEnabled
        '
        Me.colEnabled.FillWeight = 10.0!
        resources.ApplyResources(Me.colEnabled, "colEnabled")
        Me.colEnabled.Name = "colEnabled"
        '
        'colImportFrom
        '
        Me.colImportFrom.FillWeight = 35.0!
        resources.ApplyResources(Me.colImportFrom, "colImportFrom")
        Me.colImportFrom.Name = "colImportFrom"
        Me.colImportFrom.ReadOnly = True
        '
        'colImportFromCount
        '
        Me.colImportFromCount.FillWeight = 10.0!
        resources.ApplyResources(Me.colImportFromCount, "colImportFromCount")
        Me.colImportFromCount.Name = "colImportFromCount"
        '
        'colStatus
        '
        Me.colStatus.FillWeight = 20.0!
        resources.ApplyResources(Me.colStatus, "colStatus")
        Me.colStatus.Name = "colStatus"
        Me.colStatus.ReadOnly = True
        '
        'colImportTo
        '
        Me.colImportTo.FillWeight = 35.0!
        resources.ApplyResources(Me.colImportTo, "colImportTo")
        Me.colImportTo.Name = "colImportTo"
        Me.colImportTo.ReadOnly = True
        '
        'colImportToCount
        '
        Me.colImportToCount.FillWeight = 10.0!
        resources.ApplyResources(Me.colImportToCount, "colImportToCount")
        Me.colImportToCount.Name = "colImportToCount"
        '
        'chkWipeTargetDatabase
        '
        resources.ApplyResources(Me.chkWipeTargetDatabase, "chkWipeTargetDatabase")
        Me.chkWipeTargetDatabase.Name = "chkWipeTargetDatabase"
        Me.chkWipeTargetDatabase.UseVisualStyleBackColor = True
        '
        'txtImportOutput
        '
        resources.ApplyResources(Me.txtImportOutput, "txtImportOutput")
        Me.txtImportOutput.Name = "txtImportOutput"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'lblImportInfo
        '
        resources.ApplyResources(Me.lblImportInfo, "lblImportInfo")
        Me.lblImportInfo.Name = "lblImportInfo"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'txtSQLiteLocation
        '
        resources.ApplyResources(Me.txtSQLiteLocation, "txtSQLiteLocation")
        Me.txtSQLiteLocation.Name = "txtSQLiteLocation"
        '
        'btnBrowse
        '
        resources.ApplyResources(Me.btnBrowse, "btnBrowse")
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'btnRunImport
        '
        resources.ApplyResources(Me.btnRunImport, "btnRunImport")
        Me.btnRunImport.Name = "btnRunImport"
        Me.btnRunImport.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        resources.ApplyResources(Me.SplitContainer1, "SplitContainer1")
        Me.SplitContainer1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.dgvImportTables)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label1)
        Me.SplitContainer1.Panel1.Controls.Add(Me.chkWipeTargetDatabase)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.txtImportOutput)
        Me.SplitContainer1.Panel2.Controls.Add(Me.lblImportInfo)
        '
        'btnBuildImport
        '
        resources.ApplyResources(Me.btnBuildImport, "btnBuildImport")
        Me.btnBuildImport.Name = "btnBuildImport"
        Me.btnBuildImport.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.txtSQLiteLocation)
        Me.Panel2.Controls.Add(Me.Label3)
        Me.Panel2.Controls.Add(Me.btnBrowse)
        resources.ApplyResources(Me.Panel2, "Panel2")
        Me.Panel2.Name = "Panel2"
        '
        'btnAddToGrid
        '
        resources.ApplyResources(Me.btnAddToGrid, "btnAddToGrid")
        Me.btnAddToGrid.Name = "btnAddToGrid"
        Me.btnAddToGrid.UseVisualStyleBackColor = True
        '
        'btnCreateSQLServerTables
        '
        resources.ApplyResources(Me.btnCreateSQLServerTables, "btnCreateSQLServerTables")
        Me.btnCreateSQLServerTables.Name = "btnCreateSQLServerTables"
        Me.btnCreateSQLServerTables.UseVisualStyleBackColor = True
        '
        'frmImportDatabase
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btnRunImport)
        Me.Controls.Add(Me.btnBuildImport)
        Me.Controls.Add(Me.btnCreateSQLServerTables)
        Me.Controls.Add(Me.btnAddToGrid)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Name = "frmImportDatabase"
        CType(Me.dgvImportTables, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dgvImportTables As System.Windows.Forms.DataGridView
    Friend WithEvents chkWipeTargetDatabase As System.Windows.Forms.CheckBox
    Friend WithEvents txtImportOutput As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblImportInfo As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtSQLiteLocation As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents btnRunImport As System.Windows.Forms.Button
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents btnAddToGrid As System.Windows.Forms.Button
    Friend WithEvents btnBuildImport As System.Windows.Forms.Button
    Friend WithEvents btnCreateSQLServerTables As System.Windows.Forms.Button
    Friend WithEvents colEnabled As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colImportFrom As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colImportFromCount As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colStatus As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colImportTo As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colImportToCount As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
