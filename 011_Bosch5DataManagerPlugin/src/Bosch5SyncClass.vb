Imports System.Data.Odbc
Imports ACE
Imports System.Threading
Imports System.Net.Sockets
Imports CKFP
Imports System.Collections.Generic
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports DataManagerBase.modDataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports DataManagerBase

Partial Public Class Bosch5SyncClass

    ''' <summary>
    ''' HH is the 24-hour clock and fff keeps milliseconds, so 13:05:07.250 formats as
    ''' "13:05:07.250" and two times in the same second still format differently.
    ''' </summary>
    Private Const DATETIME_FORMAT As String = "yyyy-MM-dd HH:mm:ss.fff"

#Region "Events"

    ''' <summary>
    ''' RaiseEvent on any of these with no handlers attached does nothing, and attached handlers run
    ''' on the thread that raises the event, so a slow handler holds up that sync or worker thread.
    ''' </summary>
    Public Event RaiseloggedEvent(sMsg As String, lvl As Logging.LOG_TYPE)

    Public Event RaiseCompaniesUpdated(lBaseData As List(Of BaseData))
    Public Event RaiseCompaniesRemoved(lBaseData As List(Of BaseData))

    Public Event RaiseZonesUpdated(lBaseData As List(Of BaseData))
    Public Event RaiseZonesRemoved(lBaseData As List(Of BaseData))

    Public Event RaiseUDFsUpdated(lBaseData As List(Of BaseData))
    Public Event RaiseUDFsRemoved(lBaseData As List(Of BaseData))

    Public Event RaiseReadersUpdated(lBaseData As List(Of BaseData))
    Public Event RaiseReadersRemoved(lBaseData As List(Of BaseData))

    Public Event RaiseDoorsUpdated(lBaseData As List(Of BaseData))
    Public Event RaiseDoorsRemoved(lBaseData As List(Of BaseData))

    Public Event RaiseUsersUpdated As RaiseUsersUpdatedEventHandler
    Public Event RaiseUsersRemoved As RaiseUsersRemovedEventHandler

    Public Event RaiseBadgesUpdated As RaiseBadgesUpdatedEventHandler
    Public Event RaiseBadgesRemoved As RaiseBadgesRemovedEventHandler

    Public Event RaiseGroupsUpdated As RaiseGroupsUpdatedEventHandler
    Public Event RaiseGroupsRemoved As RaiseGroupsRemovedEventHandler

    Public Event RaiseGroupsUsersUpdated As RaiseGroupsUsersUpdatedEventHandler
    Public Event RaiseGroupsUsersRemoved As RaiseGroupsUsersRemovedEventHandler

    Public Event RaiseGroupsReadersUpdated As RaiseGroupsReadersUpdatedEventHandler
    Public Event RaiseGroupsReadersRemoved As RaiseGroupsReadersRemovedEventHandler

    Public Event RaiseTimezonesUpdated As RaiseTimezonesUpdatedEventHandler
    Public Event RaiseTimezonesRemoved As RaiseTimezonesRemovedEventHandler

    Public Event RaiseTimezoneIntervalsUpdated As RaiseTimezoneIntervalsUpdatedEventHandler
    Public Event RaiseTimezoneIntervalsRemoved As RaiseTimezoneIntervalsRemovedEventHandler

    Public Event RaiseHolidaysRemoved As RaiseHolidaysRemovedEventHandler
    Public Event RaiseHolidaysUpdated As RaiseHolidaysUpdatedEventHandler

    Public Event RaisePicturesUpdated As RaisePicturesUpdatedEventHandler
    Public Event RaisePicturesRemoved As RaisePicturesRemovedEventHandler

    Public Event RaiseUsersLastZoneUpdated As RaiseUsersLastZoneUpdatedEventHandler

    Public Event RaiseActivitiesAdded As RaiseActivitiesAddedEventHandler
    Public Event RaiseSendActivitiesd As RaiseSendActivitiesdEventHandler

    Public Event RaiseTableStateChangedFromDataManager As RaiseTableStateChangedFromDataManagerEventHandler

#End Region


    ''' <summary>
    ''' Each sync type has its own flag, so more than one kind of sync can be requested at the same
    ''' time.
    ''' </summary>
    Private bFullSyncRequested As Boolean = False
    Private bPartialSyncRequested As Boolean = False
    Private bOccupancySyncRequested As Boolean = False
    Private bCustomSyncRequested As Boolean = False

    ''' <summary>
    ''' A Hashtable gives back Object, so each setting must be cast to its type when it is read.
    ''' </summary>
    Private m_htSettings As Hashtable
    Private m_SyncThread As Threading.Thread
    Private m_ReceiveEventThread As Thread

    Private m_DatabaseConnString As String
    Private m_BoschConn As Ralvaria.Utilities.cDb

    Private g_dbconn As cDb
    Private m_lstCustomSyncTables As List(Of DataManagerBase.CustomSyncTable)


    ''' <summary>
    ''' These fields hold delegates, so invoking one while it is Nothing throws a
    ''' NullReferenceException.
    ''' </summary>
    Private GetTableMappingsIntoHashTable As GetTableMappingsIntoHashTableDelegate
    Private GetDeletedRecords As GetDeletedRecordsCallbackDelegate
    Private GetChildDeletedRecords As GetChildDeletedRecordsCallbackDelegate



    Private m_WatcherThread As Thread


    ''' <summary>
    ''' List(Of T) does not synchronise its own access, so threads that share this list must lock
    ''' around it.
    ''' </summary>
    Private ClientList As List(Of Bosch5ThreadedTCPClient)
    Private listener As TcpListener


End Class
