Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports BCrypt.Net
Imports DataManagerBase
Imports Newtonsoft.Json
Imports Ralvaria.Certificates
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Encryption
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMainDatabaseTool
	Inherits System.Windows.Forms.Form

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	Friend WithEvents chkUseHttps As CheckBox
	Friend WithEvents btnSetServiceCertFromStore As Button
	''' <summary>
	''' Value is a Decimal and follows the same range rule. Convert it to an integer before using it
	''' as a port.
	''' </summary>
	Friend WithEvents nudSSLPort As NumericUpDown
	Friend WithEvents nudHTTPPort As NumericUpDown
	Friend WithEvents lblSSLPort As Label
	Friend WithEvents lblHTTPPort As Label
	Friend WithEvents chkAllowHttp As CheckBox
	Friend WithEvents pnlNginxEasy As Panel
	Friend WithEvents txtNginxConf As TextBox
	Friend WithEvents txtNginxCertificateKeyPath As TextBox
	Friend WithEvents txtNginxCertificatePath As TextBox
	Friend WithEvents chkAllowHTTPWhileSSL As CheckBox
	Friend WithEvents Label8 As Label
	Friend WithEvents txtHttpPort As TextBox
	Friend WithEvents ToolTip1 As ToolTip
	Friend WithEvents tlpSaveCancel As TableLayoutPanel
	Friend WithEvents Panel8 As Panel
	Friend WithEvents btnSaveCertificates As Button
	Friend WithEvents lblSaveCertificates As Label
	Friend WithEvents Panel7 As Panel
	Friend WithEvents btnCancelCertificate As Button
	Friend WithEvents lblCancelCertificates As Label
	Friend WithEvents cboServiceHostname As ComboBox
	Friend WithEvents Label5 As Label
	Friend WithEvents lblWebPathError As Label
	Friend WithEvents SetTableVersionToolStripMenuItem As ToolStripMenuItem
	Friend WithEvents PictureBox3 As PictureBox
	Friend WithEvents PictureBox1 As PictureBox
	Friend WithEvents PictureBox2 As PictureBox
	Friend WithEvents PictureBox4 As PictureBox
	Friend WithEvents Label14 As Label
	Friend WithEvents txtSSLCertInfo As TextBox
	Friend WithEvents chLog As ColumnHeader
	Friend WithEvents cboEventSource As ComboBox

	Private m_cENV As cWebEnvHelpers

	Private XPressEntryEventLog As EventLog
	Private WebConsoleEventLog As EventLog

	Private Const sRunAsAdminWarningMessage As String = "Some Functionality is Disabled when not running as Administrator"

	''' <summary>
	''' The name of the Windows Service that runs the database syncronizer
	''' </summary>
	''' <remarks>The value must match the name of the service as it is registered.
	''' To find it, look in services.msc for XPressEntryService and find the long name of the service.</remarks>
	Public Const XPE_SERVICE_NAME As String = "XPressEntryService"

	''' <summary>
	''' The name of the Windows Service that hosts web content and APIs
	''' </summary>
	Public Const XPE_WEB_SERVICE_NAME As String = "XPressEntryWebService"
	''' <summary>
	''' The name of the Windows Service that hosts web server environments
	''' </summary>
	Public Const XPE_WEB_HOST_NAME As String = "XPressEntryWebHost"

	''' <summary>
	''' The name of the Windows Service that runs the Queue
	''' </summary>
	Public Const XPE_WEB_QUEUE_NAME As String = "XPressEntryQueue"

	Private Const DB_CONNECTION_TYPE As String = "sqlsrv"

	''' <summary>
	''' Stays Nothing until assigned. A form shown modelessly is disposed once the user closes it,
	''' so test IsDisposed before showing this reference again.
	''' </summary>
	Private m_frmImportExportData As Ralvaria.DatabaseSync.frmImportExportData

End Class
