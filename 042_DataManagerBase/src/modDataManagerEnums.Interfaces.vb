Option Strict On
Option Explicit On
Imports Ralvaria.Models
Imports Ralvaria.MessageQueue

Public Interface IExternalDataManager
    ''' <summary>
    ''' DMGuid identifies which internal manager raised the event, and the same Guid is what
    ''' GetInternalDM and RunSync accept.
    ''' </summary>
    Event LoggedEvent(ByVal DMGuid As Guid, ByVal sData As String, ByVal level As Ralvaria.Utilities.Logging.LOG_TYPE)
    Sub LocalUserCreated(ByVal iUserID As Integer)
    Event ActivitiesCreated(ByVal lst As List(Of BaseData))
    Event SyncStatusChange(ByVal DMGuid As Guid, ByVal st As modXPEModelDataTypes.SyncType, ByVal bRunning As Boolean, ByVal bUpdateDone As Boolean)
    Event SettingsUpdatedFromDataManager(ByVal DMGuid As Guid, ByVal htSettings As Hashtable)

    Property NoSynchronousSyncs As Boolean
    Event TableStateChanged(ByVal DMGuid As Guid, ByVal sKey As String, ByVal sValue As String)
    Sub SendActivitySync()
    ''' <summary>
    ''' This interface does not inherit IDisposable, so a Using block will not accept it and
    ''' Dispose has to be called directly.
    ''' </summary>
    Sub Dispose()
    Sub RunSync(ByVal DMGuid As Guid, ByVal st As modXPEModelDataTypes.SyncType)
    Property WatchTables As Boolean
    ''' <summary>
    ''' WriteOnly, so the settings cannot be read back through this interface. Use GetSettings
    ''' on the internal manager returned by GetInternalDM instead.
    ''' </summary>
    WriteOnly Property SettingsList As List(Of Hashtable)
    Sub RaiseLoggedEvent(ByVal DMGuid As Guid, ByVal sVal As String, ByVal lvl As Ralvaria.Utilities.Logging.LOG_TYPE)
    Sub UsersLastZoneUpdatedHandler(ByVal sender As Object, ByVal lst As List(Of BaseData), ByVal bMoveInsideUsersOutsideIfNotInList As Boolean, ByVal iOutsideZoneID As Integer)
    ''' <summary>
    ''' Returns a Boolean result; on False, sErr holds the error text for the caller.
    ''' </summary>
    Function GetConnectedStatus(ByVal DMGuid As Guid, ByRef sErr As String) As Boolean
    Function GetInternalDM(ByVal DMGuid As Guid) As IDataManager
    Function Start(ByRef sErr As String) As Boolean
    Function SendLiveActivity(req As LiveActivityRequest, ByRef sErr As String) As LiveActivityResult
End Interface

Public Interface IDataManager
    Sub StopWatchingTables()
    Sub StartWatchingTables()
    Sub LocalUserCreated(ByVal iUserID As Integer)
    ''' <summary>
    ''' Returns the kind of connector, which callers can use to tell implementations apart
    ''' without type checks.
    ''' </summary>
    Function GetDataManagerType() As DATAMANAGER_TYPE
    Event LoggedEvent(ByVal DMGuid As Guid, ByVal sVal As String, ByVal lvl As Ralvaria.Utilities.Logging.LOG_TYPE)

    ''' <summary>
    ''' Deserialize a string and return a formatted object name and ID for logging 
    ''' </summary>
    Function GetDeserializedObjectEventText(ByVal obj As String) As String


    Event GroupsRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event GroupsUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event GroupsReadersRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event GroupsReadersUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event GroupsHolidaysRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event GroupsHolidaysUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event GroupsUsersRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event GroupsUsersUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event GroupsZonesRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event GroupsZonesUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event ZonesRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event ZonesUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event UDFsRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event UDFsUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))

    Event BadgeTypesRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event BadgeTypesUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event BadgesRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event BadgesUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))

    Event UsersRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    ''' <summary>
    ''' Unlike the other Updated events, this one also carries a profile number and a list of
    ''' ignored fields, so handlers for the plain (sender, list) events cannot be reused here.
    ''' </summary>
    Event UsersUpdated(sender As Object, m_iUserProfile As Integer, lst As List(Of Ralvaria.Models.BaseData), lstIgnoredFields As List(Of String))

    Event CompaniesRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event CompaniesUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))

    Event DoorsRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    ''' <summary>
    ''' DoorsUpdated also carries an ignored-field list, so it needs its own handler signature.
    ''' </summary>
    Event DoorsUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData), lstIgnoreFields As List(Of String))

    Event ReadersRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event ReadersUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))

    Event PicturesRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event PicturesUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))

    ''' <summary>
    ''' The parameter types (sender, list, Boolean, Integer) match UsersLastZoneUpdatedHandler
    ''' on IExternalDataManager, so that handler can be attached to this event with AddHandler.
    ''' </summary>
    Event UsersLastZoneUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData), bFullList As Boolean, iOutsideZoneID As Integer)

    Event ActivitiesAdded(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event XPEActivitiesSent(sender As Object, lst As List(Of Ralvaria.Models.BaseData))

    Event TimezonesRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event TimezonesUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event TimezoneIntervalsRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event TimezoneIntervalsUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event HolidaysRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event HolidaysUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))

    Event UsersZonesRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event UsersZonesUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))

    Event FingerprintsRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event FingerprintsUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event WatchListsRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event WatchListsUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))

    Event VehiclesRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event VehiclesUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event VehicleTypesRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event VehicleTypesUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))

    Event UserVehicleTypesUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event UserVehicleTypesRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))

    Event ValidationMessagesUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))
    Event ValidationMessagesRemoved(sender As Object, lst As List(Of Ralvaria.Models.BaseData))

#Region "Sync Functions"
    ''' <summary>
    ''' The event of the same name on IExternalDataManager takes a Guid rather than a sender, so
    ''' anything forwarding it must supply the manager's Guid.
    ''' </summary>
    Event TableStateChanged(ByVal sender As Object, sKey As String, sValue As String)
    Event RecordsAddedOrUpdated(sender As Object, lst As List(Of Ralvaria.Models.BaseData))

    ''' <summary>
    ''' Update all the activities for downloading to Live and return a boolean of whether it was successful or not
    ''' </summary>
    Function UpdateActivities(ByVal sender As Object) As Boolean

    ''' <summary>
    ''' Update all partial tables and return a boolean of whether it was successful or not
    ''' </summary>
    Function UpdatePartialTables(ByVal sender As Object) As Boolean

    ''' <summary>
    ''' Update all tables and return a boolean of whether it was successful or not
    ''' </summary>
    Function UpdateTables(ByVal sender As Object) As Boolean

    ''' <summary>
    ''' Update the zone occupancy numbers in the DM of users inside zones.  This function is only called when syncing to a physical database, it typically gets bypassed when syncing to another agent.
    ''' </summary>
    Function UpdateOccupancy(ByVal sender As Object) As Boolean

    ''' <summary>
    ''' Update custom tables in the specific DM.  Most of the DMs will not have custom tables; however in the DM xPress we have a couple of custom tables
    ''' </summary>
    Function UpdateCustomTables(ByVal sender As Object) As Boolean

    ''' <summary>
    ''' Send activities to the DM xPress so the local XPress data manager can use them for updating last zone status in real time.  Only used in agents that have a local data manager
    ''' </summary>
    Function SendXPressEntryActivitiesToDM(ByVal sender As Object) As Boolean
    ''' <summary>
    ''' oPreviousSyncData is Optional ByRef, so a caller that omits it passes a temporary and
    ''' anything the implementation writes back is lost. Pass a variable to keep that state
    ''' between calls.
    ''' </summary>
    Function UpdateSingleTable(ByVal sender As Object, ByVal listName As modDataManagerEnums.LISTS, ByVal bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean

    'Used when an individual table update is requested, generally caused by a comms send having a status update from Hub with only that table to update
#End Region


    Function GetSettings() As Hashtable
    Sub SetSettings(ByVal ht As Hashtable, ByVal dbConn As Ralvaria.Utilities.cDb)
    ''' <summary>
    ''' The value is passed as Object, but TableStateChanged carries a String, so it has to be
    ''' converted before the event is raised.
    ''' </summary>
    Sub RaiseTableStateChangedFromDataManager(ByVal sKey As String, ByVal oValue As Object)
    Function GetTableDataFields(ByVal lst As modDataManagerEnums.LISTS) As List(Of String)
    Function GetGenericAPIData(ByVal sTable As String, Optional ByRef sErr As String = "") As List(Of BaseData)

    ''' <summary>
    ''' Shows a Windows Forms dialog, so it has to be called from a UI thread.
    ''' </summary>
    Function ShowSettingsForm() As System.Windows.Forms.DialogResult
    Function GetStatus(ByRef sErr As String) As Boolean
    Function SendLiveActivity(req As LiveActivityRequest, ByRef sErr As String) As LiveActivityResult
    ''' <summary>
    ''' conn and trans default to Nothing so callers without an open connection can leave them
    ''' out. When both are given, the DbTransaction must belong to that same DbConnection.
    ''' </summary>
    Function AddActivity(obj As ActivityData, ByVal oSessionArgument As Object, ByRef sErr As String, Optional ByVal conn As System.Data.Common.DbConnection = Nothing, Optional ByVal trans As System.Data.Common.DbTransaction = Nothing) As modXPEModelDataTypes.ACTIVITY_RESULT
    ''' <summary>
    ''' Keys default to the "external_id" column, and null or blank keys are not checked unless
    ''' bCheckKeyNullOrBlank is True.
    ''' </summary>
    Function GetTableMappingsIntoHashTable(ByVal sTable As String, Optional ByVal sKeyName As String = "external_id", Optional ByVal bCheckKeyNullOrBlank As Boolean = False, Optional ByVal conn As System.Data.Common.DbConnection = Nothing, Optional ByVal trans As System.Data.Common.DbTransaction = Nothing) As Hashtable
    ''' <summary>
    ''' ModifyExternalRecord follows the same optional conn/trans pattern as AddActivity and
    ''' reports failure through sErr as well as the ACTIVITY_RESULT.
    ''' </summary>
    Function ModifyExternalRecord(ByVal obj As BaseData, oSessionArgument As Object, ByRef sErr As String, Optional ByVal conn As System.Data.Common.DbConnection = Nothing, Optional ByVal trans As System.Data.Common.DbTransaction = Nothing) As modXPEModelDataTypes.ACTIVITY_RESULT

End Interface
