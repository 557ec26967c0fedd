Imports System.Data.SqlClient
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.MessageQueue

Partial Public MustInherit Class cBaseDataManager
    Implements IDataManager

#Region "Public Declarations"
    Public Const ACTIVITY_LIMIT As Integer = 100 'This is the limit sent to ReportData
#End Region

    'A guid used to identify this data manager
    Protected g_dbConn As cDb

    'Hashtable holding settings (applies to each private implmentation)
    Protected m_htSettings As Hashtable
    'True if the DM wants to send activities to the central system
    Protected m_bActivitiesToDM As Boolean
    Protected m_bActivitiesFromDM As Boolean
    'True to request that occupancy information for reader is sent from ReportData
    Protected m_bPullOccupancy As Boolean
    'This is stored in the registry and is the sequence # of the last activity sent from the DM

    'A prefix for the DM.  Adds flexibility for multiple DMs.

    'The software service will retry than most of the data managers to account for DB availability.
    '  Does not apply to UCM.

    'UDF caching

#Region "Message Queue"
#End Region

    ''' <summary>
    ''' HH gives a 24-hour clock and fff three digits of milliseconds, so 1:05:09.007 in the
    ''' afternoon is written as 13:05:09.007; hh would give 01 and lose which half of the day it
    ''' was.
    ''' </summary>
    Protected Const DATE_FORMAT_MS As String = "yyyy-MM-dd HH:mm:ss.fff"

    'Retry count for sending activities to XPE.

    ''' <summary>The list of Temp tables to be synced up with the DB App.
    ''' </summary>
    Protected m_lstCustomSyncTables As List(Of CustomSyncTable)

    ''' <summary>
    ''' A System.Threading.Timer runs its callback on a thread-pool thread, so a new callback can
    ''' start while the previous one is still running if the work outlasts the period; any shared
    ''' state it touches needs synchronising.
    ''' </summary>
    Protected Friend tmrProcessSoftwareEvents As System.Threading.Timer
    Private msgQProcessor As DataManagerMessageQueueHandler

#Region "Event Declarations"

    ''' <summary>
    ''' Visual Basic lets only the declaring class raise these events, so a derived connector cannot
    ''' call RaiseEvent on them directly; any raising has to go through a member of this class. Each
    ''' event is bound by Implements to its IDataManager counterpart, so names and handler types
    ''' must stay matched to the interface.
    ''' </summary>
    Public Event RecordsAddedOrUpdated As IDataManager.RecordsAddedOrUpdatedEventHandler _
            Implements IDataManager.RecordsAddedOrUpdated

    Public Event TableStateChanged As IDataManager.TableStateChangedEventHandler _
            Implements IDataManager.TableStateChanged

    Public Event ActivitiesAdded As IDataManager.ActivitiesAddedEventHandler _
            Implements IDataManager.ActivitiesAdded

    Public Event BadgeTypesRemoved As IDataManager.BadgeTypesRemovedEventHandler _
            Implements IDataManager.BadgeTypesRemoved

    Public Event BadgeTypesUpdated As IDataManager.BadgeTypesUpdatedEventHandler _
            Implements IDataManager.BadgeTypesUpdated

    Public Event BadgesRemoved As IDataManager.BadgesRemovedEventHandler _
            Implements IDataManager.BadgesRemoved

    Public Event BadgesUpdated As IDataManager.BadgesUpdatedEventHandler _
            Implements IDataManager.BadgesUpdated

    Public Event CompaniesRemoved As IDataManager.CompaniesRemovedEventHandler _
            Implements IDataManager.CompaniesRemoved

    Public Event CompaniesUpdated As IDataManager.CompaniesUpdatedEventHandler _
            Implements IDataManager.CompaniesUpdated

    Public Event DoorsRemoved As IDataManager.DoorsRemovedEventHandler _
            Implements IDataManager.DoorsRemoved
    Public Event DoorsUpdated As IDataManager.DoorsUpdatedEventHandler _
            Implements IDataManager.DoorsUpdated

    Public Event GroupsRemoved As IDataManager.GroupsRemovedEventHandler _
            Implements IDataManager.GroupsRemoved

    Public Event GroupsUpdated As IDataManager.GroupsUpdatedEventHandler _
            Implements IDataManager.GroupsUpdated

    Public Event GroupsUsersRemoved As IDataManager.GroupsUsersRemovedEventHandler _
           Implements IDataManager.GroupsUsersRemoved

    Public Event GroupsUsersUpdated As IDataManager.GroupsUsersUpdatedEventHandler _
            Implements IDataManager.GroupsUsersUpdated

#End Region


    '______________________________________________________________________
#Region "DataManager Functions"

    ''' <summary>
    ''' Every concrete connector must supply these, since the class is MustInherit and cannot be
    ''' created on its own.
    ''' </summary>
    Public MustOverride Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE Implements IDataManager.GetDataManagerType
    ''' <summary>
    ''' The Boolean is the result; sErr is ByRef so an implementation can hand error text back to
    ''' the caller.
    ''' </summary>
    Public MustOverride Function GetStatus(ByRef sErr As String) As Boolean Implements IDataManager.GetStatus

    Public MustOverride Function ShowSettingsForm() As DialogResult Implements IDataManager.ShowSettingsForm

#End Region


End Class
