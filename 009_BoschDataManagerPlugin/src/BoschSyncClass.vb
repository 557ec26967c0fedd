' Declares events that report log messages and lists of BaseData records that were updated or
' removed for companies, zones, UDFs, readers, doors and users, and pairs each event with a
' private method that raises it. The class also holds shared state: a settings Hashtable, three
' Thread fields, a connection string, two cDb fields, three callback delegates, a list of
' Bosch5ThreadedTCPClient objects and a TcpListener.
Imports TagData
Imports DataManagerBase
Imports System.Net.Sockets
Imports System.Data.SqlClient
Imports Ralvaria.Utilities
Imports Ralvaria.Models
Imports System.Threading

Partial Public Class BoschSyncClass

    ''' <summary>
    ''' Subscribers receive the message text together with its Logging.LOG_TYPE level, so they can
    ''' filter by severity.
    ''' </summary>
    Public Event RaiseloggedEventEvent As RaiseloggedEventEventEventHandler
    Public Event RaiseCompaniesUpdatedEvent As RaiseCompaniesUpdatedEventEventHandler
    Public Event RaiseCompaniesRemovedEvent As RaiseCompaniesRemovedEventEventHandler
    Public Event RaiseZonesUpdatedEvent As RaiseZonesUpdatedEventEventHandler
    Public Event RaiseZonesRemovedEvent As RaiseZonesRemovedEventEventHandler
    Public Event RaiseUDFsUpdatedEvent As RaiseUDFsUpdatedEventEventHandler
    Public Event RaiseUDFsRemovedEvent As RaiseUDFsRemovedEventEventHandler
    Public Event RaiseReadersUpdatedEvent As RaiseReadersUpdatedEventEventHandler
    Public Event RaiseReadersRemovedEvent As RaiseReadersRemovedEventEventHandler
    Public Event RaiseDoorsUpdatedEvent As RaiseDoorsUpdatedEventEventHandler
    Public Event RaiseDoorsRemovedEvent As RaiseDoorsRemovedEventEventHandler
    Public Event RaiseUsersUpdatedEvent As RaiseUsersUpdatedEventEventHandler

    'Full sync flag

    'Sync Thread
    Dim m_htSettings As Hashtable
    ''' <summary>
    ''' These three Thread fields are only declared here; nothing in this class part starts or joins
    ''' them.
    ''' </summary>
    Dim m_SyncThread As Thread
    Dim m_ReceiveEventThread As Thread

    Dim m_DatabaseConnString As String
    Dim m_BoschConn As cDb


    Dim g_dbconn As cDb

    Dim GetTableMappingsIntoHashTable As GetTableMappingsIntoHashTableDelegate

    Dim GetDeletedRecords As GetDeletedRecordsCallbackDelegate

    Dim GetChildDeletedRecords As GetChildDeletedRecordsCallbackDelegate

    Dim m_WatcherThread As Thread

    Dim ClientList As List(Of Bosch5ThreadedTCPClient)

    Dim listener As TcpListener

    Private Sub RaiseloggedEvent(sMsg As String, lvl As Logging.LOG_TYPE)
        ' If no handler is attached, RaiseEvent does nothing and the message is dropped.
        RaiseEvent RaiseloggedEventEvent(sMsg, lvl)
    End Sub

    ''' <summary>
    ''' Every handler receives the same list instance, so a change one handler makes to the list is
    ''' seen by the handlers that run after it.
    ''' </summary>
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

    Private Sub RaiseUDFsRemoved(lBaseData As List(Of BaseData))
        RaiseEvent RaiseUDFsRemovedEvent(lBaseData)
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
    ''' Users have only an updated event here, with no matching removed event.
    ''' </summary>
    Private Sub RaiseUsersUpdated(lBaseData As List(Of BaseData))
        RaiseEvent RaiseUsersUpdatedEvent(lBaseData)
    End Sub

End Class
