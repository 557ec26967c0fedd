' Declares the setup form's controls and private state: WithEvents control fields, an options
' Hashtable, a database connection, default constants and integer lists for segments, badge types
' and vehicle types. Each field starts as Nothing until code elsewhere assigns it.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmOnGuardDataSetup
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Because these fields are WithEvents, any handler with a Handles clause for a field is
    ''' rehooked whenever a new control is assigned to that field.
    ''' </summary>
    Friend WithEvents chkDeleteRecords As CheckBox
    Friend WithEvents nudTimeout As NumericUpDown
    Friend WithEvents lblTimeout As Label
    Friend WithEvents chkExcludeSelectedBadges As CheckBox
    Friend WithEvents groupOASubscription As GroupBox
    Friend WithEvents btnCheckSubscriptions As Button
    Friend WithEvents lblSubName As Label
    Friend WithEvents txtSubName As TextBox
    Friend WithEvents btnDeleteSubscription As Button
    Friend WithEvents grbVehicles As GroupBox
    Friend WithEvents txtVehicleType As TextBox
    Friend WithEvents Label28 As Label
    Friend WithEvents txtVehicleID As TextBox
    Friend WithEvents Label27 As Label
    Friend WithEvents txtVehicleLicPlate As TextBox
    Friend WithEvents Label26 As Label
    Friend WithEvents clbVehicleBadgeTypes As CheckedListBox
    Friend WithEvents txtVehicleCompanyName As TextBox
    Friend WithEvents Label29 As Label
    ''' <summary>
    ''' Despite its prefix, this field is typed as a GroupBox, not a ComboBox.
    ''' </summary>
    Friend WithEvents cboUserGenderFields As GroupBox
    Friend WithEvents Label30 As Label
    Friend WithEvents Label31 As Label
    Friend WithEvents txtUserGenderFieldMale As TextBox
    Friend WithEvents txtUserGenderFieldFemale As TextBox
    Friend WithEvents txtUserGenderField As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents chkEnableUserGenderSync As CheckBox
    Friend WithEvents chkEnableVehiclesFromBadgeTypes As CheckBox
    Friend WithEvents chkSoftAPBEvents As CheckBox
    Friend WithEvents chkApplyFilterVisitors As CheckBox
    Friend WithEvents chkFilterExpiredBadges As CheckBox
    Friend WithEvents grpCustomAccessLevelAssignments As GroupBox
    Friend WithEvents chkCustomAccessLevelAssignmentsForSRS As CheckBox
    Friend WithEvents chkAccessDeniedEvents As CheckBox
    Friend WithEvents Label32 As Label
    Friend WithEvents txtBadgeInvalidOverride As TextBox

    ''' <summary>
    ''' Hashtable keys and values are Object, so every read needs a cast, and a missing key returns
    ''' Nothing rather than throwing.
    ''' </summary>
    Private m_htOptions As Hashtable
    Private m_dbConn As Ralvaria.Utilities.cDb

    Private Const DEFAULT_NAME As String = ""
    ''' <summary>
    ''' VB string literals have no escape sequences, so the backslash is stored as a single literal
    ''' character.
    ''' </summary>
    Private Const DEFAULT_NAMESPACE As String = "root\onguard"
    Private Const DEFAULT_DONWLOAD_ACTIVITY_TIMER As Integer = 16
    Private Const DEFAULT_THREAD_COUNT As Integer = 5
    Private Const DEFAULT_PAGE_SIZE As Integer = 100
    Private Const DEFAULT_COMPANIES_LIST As String = "Department"
    Private Const DEFAULT_COMPANIES_REFERENCE As String = "DEPT"
    ''' <summary>
    ''' These three lists stay Nothing until assigned, so calling a list method before then throws
    ''' NullReferenceException.
    ''' </summary>
    Private m_lstSegments As List(Of Integer)
    Private m_lstBadgeTypes As List(Of Integer)
    Private m_lstVehicleTypes As List(Of Integer)
    Private _testConnect As OnGuardDataManager
    Private m_openAccess As cOpenAccess
End Class
