Imports Ralvaria.Forms

Partial Public Class frmImportExportData
    Inherits frmRTLBase

    Friend WithEvents spltConImportExport As System.Windows.Forms.SplitContainer
    Friend WithEvents pnlData As System.Windows.Forms.Panel
    Friend WithEvents grbSpecificImport As System.Windows.Forms.GroupBox
    Friend WithEvents splSpecific As System.Windows.Forms.SplitContainer
    Friend WithEvents GroupBox10 As System.Windows.Forms.GroupBox
    Friend WithEvents btnAboutExternalIds As System.Windows.Forms.Button
    Friend WithEvents btnAutoMapColumns As System.Windows.Forms.Button
    Friend WithEvents lsvFieldMappings As System.Windows.Forms.ListView
    Friend WithEvents chSource As System.Windows.Forms.ColumnHeader
    Friend WithEvents chDestination As System.Windows.Forms.ColumnHeader
    Friend WithEvents cboDestinationFields As System.Windows.Forms.ComboBox
    Friend WithEvents Label45 As System.Windows.Forms.Label
    Friend WithEvents btnAddMapping As System.Windows.Forms.Button
    Friend WithEvents Label46 As System.Windows.Forms.Label
    Friend WithEvents cboSourceFields As System.Windows.Forms.ComboBox
    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents btnImportSelected As System.Windows.Forms.Button
    Friend WithEvents btnRunStartupImportNow As System.Windows.Forms.Button
    Friend WithEvents grbSelectImport As System.Windows.Forms.GroupBox
    Friend WithEvents pnlResults As System.Windows.Forms.Panel
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
    Friend WithEvents lblRowsReturned As System.Windows.Forms.Label
    Friend WithEvents lblLog As System.Windows.Forms.Label
    Friend WithEvents btnSelectImport As System.Windows.Forms.Button
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents DataSourceMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents CopyDataSourceToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RemoveDSToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmsImportExportList As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents TablesContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyDSTableToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MoveDSTableToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FieldMappingsContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents RemoveToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RemoveAllToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ImportToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveImportSettingsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LoadImportSettingsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtExternalIDFieldName As System.Windows.Forms.TextBox
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents rtbSyncTablePostSQL As System.Windows.Forms.RichTextBox
    Friend WithEvents dgvSourceData As System.Windows.Forms.DataGridView
    Friend WithEvents Label44 As System.Windows.Forms.Label
    Friend WithEvents rtbSyncTablePreSQL As System.Windows.Forms.RichTextBox
    Friend WithEvents btnStartupRunPre As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents cboImportTables As System.Windows.Forms.ComboBox
    Public WithEvents btnAddTable As Button
    Friend WithEvents Label51 As Label
End Class
