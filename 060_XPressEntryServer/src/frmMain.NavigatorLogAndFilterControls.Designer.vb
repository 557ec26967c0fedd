Imports Ralvaria.Devices
Imports Ralvaria.Forms
Imports Ralvaria.Utilities
Imports XPressEntry.Services

Partial Class frmMain
    Inherits Ralvaria.Forms.frmRTLBase
    Friend WithEvents BindingNavigatorMovePreviousItem As System.Windows.Forms.ToolStripButton
    Friend WithEvents BindingNavigatorSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents BindingNavigatorPositionItem As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents BindingNavigatorSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents BindingNavigatorMoveNextItem As System.Windows.Forms.ToolStripButton
    Friend WithEvents BindingNavigatorMoveLastItem As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsSeparator1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsSeparator2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsSeparator3 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsServiceStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsSeparator4 As ToolStripStatusLabel
    Friend WithEvents dtpLogDateEnd As DateTimePicker
    Friend WithEvents chkLogEndDate As CheckBox
    Friend WithEvents nudLogContext As NumericUpDown
    Friend WithEvents Label73 As Label
    Friend WithEvents rtbServerLogData As RichTextBox
    Friend WithEvents btnLogExport As Button
    Friend WithEvents tsReaderStatuses As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TextUserToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MusterMissingDataBindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents MusterScannedDataBindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents cmsMusterHeader As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAdvancedReports As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FlowLayoutPanel2 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents pnlAHFilterDate As System.Windows.Forms.Panel
    Friend WithEvents pnlAHFiltersSearchBottom As System.Windows.Forms.Panel
    Friend WithEvents pnlAHFilterCompany As System.Windows.Forms.Panel
    Friend WithEvents pnlAHFilterUser As System.Windows.Forms.Panel
    Friend WithEvents pnlAHFilterZones As System.Windows.Forms.Panel
    Friend WithEvents pnlAHFilterDoor As System.Windows.Forms.Panel
    Friend WithEvents pnlAHFilterReader As System.Windows.Forms.Panel
    Friend WithEvents pnlAHFilterBadgeTypes As System.Windows.Forms.Panel
    Friend WithEvents chkAHBadgeTypes As System.Windows.Forms.CheckBox
    Friend WithEvents cboAHBadgeTypes As System.Windows.Forms.ComboBox
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents mnuEntryExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMuster As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTextMissingUsers As ToolStripMenuItem
    Friend WithEvents tsLblActivitySync As ToolStripStatusLabel
    Friend WithEvents tsLblPartial As ToolStripStatusLabel
    Friend WithEvents tsLblFull As ToolStripStatusLabel
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents lblMessagesUser As Label
    Friend WithEvents txtMsgName As TextBox
    Friend WithEvents lblMessagesDoor As Label
    Friend WithEvents txtMsgDoor As TextBox
    Friend WithEvents Label41 As Label
    Friend WithEvents Label38 As Label
    Friend WithEvents txtMsgDate As TextBox
    Friend WithEvents txtMsgHandheld As TextBox
    Friend WithEvents Label141 As Label
    Friend WithEvents pnlMessageFileInfo As Panel
    Friend WithEvents pnlCustomMessage As Panel
    Friend WithEvents clbMessageReaders As CheckedListBox
    Friend WithEvents cboMessageFileName As ComboBox


End Class
