' Declares one part of a partial class that reports data changes through events and holds the
' state for sync work. A logging event carries a message and a level. Paired updated and removed
' events each carry a list of BaseData for one kind of record: companies, zones, UDFs, readers and
' doors. Private wrapper subs raise these events. Fields hold sync-request flags, a settings
' table, worker threads, database connections, callback delegates and a TCP listener with its
' client list.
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
    ''' Year-month-day with a 24-hour clock and three fractional-second digits, so two times within
    ''' the same second still format differently.
    ''' </summary>
    Private Const DATETIME_FORMAT As String = "yyyy-MM-dd HH:mm:ss.fff"

#Region "Events"

    ''' <summary>
    ''' Carries a message and a level; callers go through RaiseloggedEvent rather than raising it
    ''' directly.
    ''' </summary>
    Public Event RaiseloggedEventEvent As RaiseloggedEventEventEventHandler

    ''' <summary>
    ''' Updated and removed events come in pairs, so a handler can tell changed records from deleted
    ''' ones.
    ''' </summary>
    Public Event RaiseCompaniesUpdatedEvent(lBaseData As List(Of BaseData))
    Public Event RaiseCompaniesRemovedEvent(lBaseData As List(Of BaseData))

    Public Event RaiseZonesUpdatedEvent(lBaseData As List(Of BaseData))
    Public Event RaiseZonesRemovedEvent(lBaseData As List(Of BaseData))

    Public Event RaiseUDFsUpdatedEvent(lBaseData As List(Of BaseData))
    Public Event RaiseUDFsRemovedEvent(lBaseData As List(Of BaseData))

    Public Event RaiseReadersUpdatedEvent(lBaseData As List(Of BaseData))
    Public Event RaiseReadersRemovedEvent(lBaseData As List(Of BaseData))

    Public Event RaiseDoorsUpdatedEvent(lBaseData As List(Of BaseData))
    Public Event RaiseDoorsRemovedEvent(lBaseData As List(Of BaseData))

#End Region

    ''' <summary>
    ''' RaiseEvent works only inside the declaring class, so these wrappers are the entry points;
    ''' with no handler attached, RaiseEvent does nothing.
    ''' </summary>
    Private Sub RaiseloggedEvent(sMsg As String, lvl As Logging.LOG_TYPE)
        RaiseEvent RaiseloggedEventEvent(sMsg, lvl)
    End Sub
    Private Sub RaiseCompaniesUpdated(lBaseData As List(Of BaseData))
        RaiseEvent RaiseCompaniesUpdatedEvent(lBaseData)
    End Sub
    Private Sub RaiseCompaniesRemoved(lBaseData As List(Of BaseData))
        RaiseEvent RaiseCompaniesRemovedEvent(lBaseData)
    End Sub
    Private Sub RaiseZonesUpdated(lBaseData As List(Of BaseData))
        RaiseEvent RaiseZonesUpdatedEvent(lBaseData)
    End Sub
    Private Sub RaiseZonesRemoved(lBaseData As List(Of BaseData))
        RaiseEvent RaiseZonesRemovedEvent(lBaseData)
    End Sub
    Private Sub RaiseUDFsUpdated(lBaseData As List(Of BaseData))
        RaiseEvent RaiseUDFsUpdatedEvent(lBaseData)
    End Sub
    Private Sub RaiseReadersUpdated(lBaseData As List(Of BaseData))
        RaiseEvent RaiseReadersUpdatedEvent(lBaseData)
    End Sub
    Private Sub RaiseReadersRemoved(lBaseData As List(Of BaseData))
        RaiseEvent RaiseReadersRemovedEvent(lBaseData)
    End Sub
    Private Sub RaiseDoorsUpdated(lBaseData As List(Of BaseData))
        RaiseEvent RaiseDoorsUpdatedEvent(lBaseData)
    End Sub
    Private Sub RaiseDoorsRemoved(lBaseData As List(Of BaseData))
        RaiseEvent RaiseDoorsRemovedEvent(lBaseData)
    End Sub


    ''' <summary>
    ''' Each flag marks one kind of pending sync request, and all of them start False.
    ''' </summary>
    Private bFullSyncRequested As Boolean = False
    Private bPartialSyncRequested As Boolean = False
    Private bOccupancySyncRequested As Boolean = False
    Private bCustomSyncRequested As Boolean = False

    Private m_htSettings As Hashtable
    Private m_SyncThread As Threading.Thread
    Private m_ReceiveEventThread As Thread

    Private m_DatabaseConnString As String
    Private m_BoschConn As Ralvaria.Utilities.cDb

    Private g_dbconn As cDb
    Private m_lstCustomSyncTables As List(Of DataManagerBase.CustomSyncTable)


    ''' <summary>
    ''' Callbacks supplied from outside; invoking one while it is still Nothing throws a
    ''' NullReferenceException, so each must be assigned before use.
    ''' </summary>
    Private GetTableMappingsIntoHashTable As GetTableMappingsIntoHashTableDelegate
    Private GetDeletedRecords As GetDeletedRecordsCallbackDelegate
    Private GetChildDeletedRecords As GetChildDeletedRecordsCallbackDelegate



    Private m_WatcherThread As Thread


    ''' <summary>
    ''' Holds the threaded client objects for the TCP connections, next to the listener that accepts
    ''' them.
    ''' </summary>
    Private ClientList As List(Of Bosch5ThreadedTCPClient)
    Private listener As TcpListener


End Class
