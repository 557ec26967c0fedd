' Declares the instance state and the designer-generated controls for the main window of this
' partial frmMain class, which derives from Ralvaria.Forms.frmRTLBase. The fields cover a selected
' row index, flags, filter parameters, counters, drawing rectangles, fonts and timestamps. Option
' Explicit and Option Strict require every variable to be declared and rule out implicit narrowing
' conversions and late binding.
Option Explicit On
Option Strict On
Imports XPressEntry
Imports XPressEntryAPIServiceInterface.SQL
Imports XPressEntryAPIServiceInterface.Classes
Imports XPressEntryAPIServiceInterface
Imports Ralvaria.Utilities.XPress
Imports Ralvaria.Utilities.Classes
Imports Microsoft.VisualBasic.PowerPacks
Imports System.Net.Mail
Imports System.Threading
Imports Ralvaria.Email
Imports System.Collections.Generic
Imports Ralvaria.Utilities
Imports Ralvaria.Models
Imports XPressReports
Imports XPressBadge.Controls
Imports XPressBadge.VM.Messages
Imports Ralvaria.Models.Enums
Imports System.Media
Imports Ralvaria.Utilities.License
Imports Ralvaria.ScheduleTimer
Imports Ralvaria.Controls.ListViewX

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmMain
    Inherits Ralvaria.Forms.frmRTLBase

    Private m_iSelectedRowIndex As Integer
    ''' <summary>
    ''' Dim at class level is Private, the same access as the explicit Private field above it.
    ''' </summary>
    Dim m_bFillingFields As Boolean
    Dim m_bUserEditingOwnInfo As Boolean
    Dim m_objSelectedUserRole As Ralvaria.Forms.ItemWithID
    Private NodeToolTip As ToolTip
    Dim m_sEmpIDToViewHistoryOf As String
    ''' <summary>
    ''' Declared without New, so it stays Nothing until something assigns a dictionary to it.
    ''' </summary>
    Dim m_dicMessageSearchFilterParameters As Dictionary(Of String, String)
    Dim m_NumMessages As Integer
    Dim m_NumAlarms As Integer
    ''' <summary>
    ''' Both Rectangle fields are structures, so each starts as Rectangle.Empty (X, Y, width and
    ''' height all 0) until it is assigned.
    ''' </summary>
    Dim m_picScannedDetailsRect, m_picMissingDetailsRect As Rectangle
    ''' <summary>
    ''' A DateTime field starts at DateTime.MinValue, not at the current time, until it is set.
    ''' </summary>
    Dim m_dtLastActivity As DateTime

    ''' <summary>
    ''' In VB, Date and DateTime are the same type, so this field also starts at DateTime.MinValue.
    ''' </summary>
    Dim dLastUpdateTime As Date
    Dim rootRecurseTN As TreeNode
    Dim fMessagesBold As Font

    ''' <summary>
    ''' A System.Threading.Timer runs its callback on a thread-pool thread. Keeping it in a field
    ''' holds a reference so it is not garbage-collected. Code in its callback that touches controls
    ''' must marshal back to the UI thread.
    ''' </summary>
    Private tmrUpdateZoneOccupancy As Threading.Timer

    ''' <summary>
    ''' A Const is fixed when the code is compiled. Its unit is seconds, so an API that takes
    ''' milliseconds needs 2 * 1000 = 2000.
    ''' </summary>
    Const UpdateTimerInSeconds As Integer = 2

    ''' <summary>
    ''' This container holds designer-created components so they can be disposed together with the
    ''' form.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets methods bind to these controls' events through Handles clauses. Assigning a
    ''' new object to one of these fields moves those bindings to the new object.
    ''' </summary>
    Friend WithEvents DataGridViewTextBoxColumn39 As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn40 As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn41 As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn42 As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn43 As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn44 As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn45 As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn46 As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents tsmiTestWiegand As Windows.Forms.ToolStripMenuItem
    Friend WithEvents AddHandheldWizardToolStripMenuItem As Windows.Forms.ToolStripMenuItem
    Friend WithEvents chkDate As Windows.Forms.CheckBox
    Friend WithEvents Panel16 As Windows.Forms.Panel
    Friend WithEvents DataGridViewTextBoxColumn47 As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn48 As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn49 As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents tsLblOccupancySync As Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tabQuestionnaire As Windows.Forms.TabPage
    Friend WithEvents pnlLogTop As Windows.Forms.Panel
    Friend WithEvents DataGridViewTextBoxColumn1 As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewImageColumn1 As Windows.Forms.DataGridViewImageColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn6 As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn7 As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn50 As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn51 As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents pnlResendActivity As Windows.Forms.Panel
    Friend WithEvents dtpActStartDate As Windows.Forms.DateTimePicker
    Friend WithEvents lblActStartDate As Windows.Forms.Label
    Friend WithEvents dtpActEndDate As Windows.Forms.DateTimePicker
    Friend WithEvents Label42 As Windows.Forms.Label
    Friend WithEvents Panel2 As Windows.Forms.Panel
    Friend WithEvents pnlErrorMessage As Ralvaria.Controls.CustomPanel
    Friend WithEvents btnAcknowledge As Windows.Forms.Button
    Friend WithEvents lblErrorHeader As Windows.Forms.Label
    Friend WithEvents rtbErrorMessage As Windows.Forms.RichTextBox
    ''' <summary>
    ''' Windows.Forms timers raise Tick on the UI thread, unlike the threading timer declared above.
    ''' </summary>
    Friend WithEvents tmrErrorClosing As Windows.Forms.Timer
    Friend WithEvents tsbtnShowError As Windows.Forms.ToolStripDropDownButton
    Friend WithEvents tmrErrorOpenning As Windows.Forms.Timer
    Friend WithEvents DataGridViewTextBoxColumn3 As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn4 As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn8 As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn10 As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents CustomPanel1 As Ralvaria.Controls.CustomPanel
    ''' <summary>
    ''' DockPanelSuite docking hosts. Each one holds its own set of dockable content.
    ''' </summary>
    Friend WithEvents DockPanelAddEdit As WeifenLuo.WinFormsUI.Docking.DockPanel
    Friend WithEvents DockPanelEvents As WeifenLuo.WinFormsUI.Docking.DockPanel
    Friend WithEvents DockPanelQuestionnaire As WeifenLuo.WinFormsUI.Docking.DockPanel
    Friend WithEvents DockPanelMuster As WeifenLuo.WinFormsUI.Docking.DockPanel
    Friend WithEvents tabAlarms As TabPage
    Friend WithEvents DockPanelAlarms As WeifenLuo.WinFormsUI.Docking.DockPanel
    Friend WithEvents VS2015LightTheme1 As WeifenLuo.WinFormsUI.Docking.VS2015LightTheme

End Class
