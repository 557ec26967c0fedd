' Connects the HTTP server, HTTP API, RFID reader and alert queue events to this host's logging,
' cache and broadcast handlers, and passes notifications on to the clients in connectedClients.
' Each wiring method removes a handler before adding it, so calling it again still leaves one
' subscription per event. Broadcasts go through connectedClients, whose values are pairs carrying
' an IXPressEntryAPICallbacks channel; a client that throws is skipped so the rest are still
' reached. The same class also sets the license and data paths, preloads reader and profile caches
' from the database, hands handheld activities to the queue processor and runs purges.
Imports System.ServiceModel
Imports System.Collections.Concurrent
Imports Ralvaria.RFID.modRFIDHelpers
Imports System.IO
Imports Ralvaria.RFID
Imports XPressEntry
Imports System.Web
Imports Ralvaria.DatabaseSync.modDatabase
Imports System.Windows.Controls
Imports Ralvaria.Utilities
Imports Ralvaria.Models
Imports DataManagerBase
Imports System.Security
Imports Ralvaria.SecureStorage
Imports Ralvaria.Email
Imports MailBee
Imports Ralvaria.ScheduleTimer
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Encryption
Imports System.Security.Cryptography
Imports Twilio
Imports QRCoder
Imports Newtonsoft.Json.Linq
Imports System.ServiceModel.Description
Imports System.ServiceModel.Web
Imports System.ServiceModel.Channels
Imports System.Linq
Imports System.Collections
Imports XPressEntryServicesHost.HTTPServer

Partial Public Class cXPEServiceHost
    Implements IXPressEntryAPI, IXPressEntryAPICallbacks, IXPressEntryCommonAPI




    ''' <summary>
    ''' Sends the zone list to each connected client in turn, swallowing each client's exception so
    ''' one broken channel cannot stop the rest. The local OnUserZoneChanged event is raised only
    ''' after every client has been tried.
    ''' </summary>
    Private Sub UserZoneChanged(lstULZ As List(Of UserLastZoneData)) Implements IXPressEntryAPICallbacks.UserZoneChanged
        For Each client In connectedClients.Values
            Try
                client.Value.UserZoneChanged(lstULZ)
            Catch ex As Exception

            End Try
        Next
        RaiseEvent OnUserZoneChanged(lstULZ)
    End Sub

    ''' <summary>
    ''' Sets the global data folder and license file path as a side effect, so code that reads
    ''' g_sPathData or g_sLicenseFile depends on this having run first.
    ''' </summary>
    Private Function LicenseCheckService() As Boolean
        If (bUseAppPathForData) Then
            g_sPathData = My.Application.Info.DirectoryPath & "\"
        Else
            ' Replace binds to the literal alone, not to the joined path, so doubled separators in
            ' the full path are only collapsed when the license file name is built below.
            g_sPathData = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\Ralvaria\XPressEntry\".Replace("\\", "\")
        End If
        g_sLicenseFile = (g_sPathData & "XPressEntry.lic").Replace("\\", "\")


        Return LicenseCheck(g_sLicenseFile)
    End Function

    ''' <summary>
    ''' Calling RemoveHandler on a delegate that is not subscribed does nothing in VB, so this
    ''' remove-then-add pattern can be repeated without stacking duplicate handlers. The method ends
    ''' by refreshing the cached versions response.
    ''' </summary>
    Public Sub AddcHTTPServerServerHandlers()
        RemoveHandler cHTTPServer.HttpInfo, AddressOf cHTTPServer_HttpInfo
        AddHandler cHTTPServer.HttpInfo, AddressOf cHTTPServer_HttpInfo

        RemoveHandler cHTTPServer.ServerActivityData, AddressOf ActivityCreatedCallback
        RemoveHandler cHTTPServer.ServerError, AddressOf cHTTPServer_ServerError
        RemoveHandler cHTTPServer.UserCreated, AddressOf cHTTPServer_UserCreated
        RemoveHandler cHTTPServer.ServerLogActivity, AddressOf ServerLogActivity

        AddHandler cHTTPServer.ServerActivityData, AddressOf ActivityCreatedCallback
        AddHandler cHTTPServer.ServerError, AddressOf cHTTPServer_ServerError
        AddHandler cHTTPServer.UserCreated, AddressOf cHTTPServer_UserCreated
        AddHandler cHTTPServer.ServerLogActivity, AddressOf ServerLogActivity

        RemoveHandler cHTTPServer.ReaderStreamConnected, AddressOf ReaderStreamConnected
        AddHandler cHTTPServer.ReaderStreamConnected, AddressOf ReaderStreamConnected

        RemoveHandler cHTTPServer.ReaderStreamDisconnected, AddressOf ReaderStreamDisconnected
        AddHandler cHTTPServer.ReaderStreamDisconnected, AddressOf ReaderStreamDisconnected

        RemoveHandler cHTTPServer.ReaderSetupOccurred, AddressOf ReaderSetupOccurred
        AddHandler cHTTPServer.ReaderSetupOccurred, AddressOf ReaderSetupOccurred

        RemoveHandler cHTTPServer.HandheldSetupNumberDevicesChanged, AddressOf HandheldSetupNumberDevicesChanged
        AddHandler cHTTPServer.HandheldSetupNumberDevicesChanged, AddressOf HandheldSetupNumberDevicesChanged

        UpdateCachedVersionsResponse()
    End Sub

    ''' <summary>
    ''' Uses the same wiring as the cHTTPServer method, but it has no reader stream connect or
    ''' disconnect events and adds the AllListsRequestMade handler.
    ''' </summary>
    Public Sub AddHTTPAPIHandlers()
        RemoveHandler XPressEntryHTTPAPI.HttpInfo, AddressOf cHTTPServer_HttpInfo
        AddHandler XPressEntryHTTPAPI.HttpInfo, AddressOf cHTTPServer_HttpInfo

        RemoveHandler XPressEntryHTTPAPI.ServerActivityData, AddressOf ActivityCreatedCallback
        RemoveHandler XPressEntryHTTPAPI.ServerError, AddressOf cHTTPServer_ServerError
        RemoveHandler XPressEntryHTTPAPI.UserCreated, AddressOf cHTTPServer_UserCreated
        RemoveHandler XPressEntryHTTPAPI.ServerLogActivity, AddressOf ServerLogActivity

        AddHandler XPressEntryHTTPAPI.ServerActivityData, AddressOf ActivityCreatedCallback
        AddHandler XPressEntryHTTPAPI.ServerError, AddressOf cHTTPServer_ServerError
        AddHandler XPressEntryHTTPAPI.UserCreated, AddressOf cHTTPServer_UserCreated
        AddHandler XPressEntryHTTPAPI.ServerLogActivity, AddressOf ServerLogActivity


        RemoveHandler XPressEntryHTTPAPI.ReaderSetupOccurred, AddressOf ReaderSetupOccurred
        AddHandler XPressEntryHTTPAPI.ReaderSetupOccurred, AddressOf ReaderSetupOccurred

        RemoveHandler XPressEntryHTTPAPI.HandheldSetupNumberDevicesChanged, AddressOf HandheldSetupNumberDevicesChanged
        AddHandler XPressEntryHTTPAPI.HandheldSetupNumberDevicesChanged, AddressOf HandheldSetupNumberDevicesChanged

        RemoveHandler XPressEntryHTTPAPI.AllListsRequestMade, AddressOf AllListsRequestMadeHandler
        AddHandler XPressEntryHTTPAPI.AllListsRequestMade, AddressOf AllListsRequestMadeHandler

        UpdateCachedVersionsResponse()
    End Sub

    ''' <summary>
    ''' Writes HTTP info to the log under the API source, using the level the caller passed in.
    ''' </summary>
    Sub cHTTPServer_HttpInfo(sActivity As String, lvl As Logging.LOG_TYPE)
        WriteLog(sActivity, lvl, Logging.LOG_SOURCE.API)
    End Sub

    Sub cHTTPServer_ServerError(sError As String)
        WriteLog("Server Error: " & sError, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.API)
    End Sub

    ''' <summary>
    ''' Passes the new local user ID to the external data manager when one is configured; otherwise
    ''' the notice is dropped.
    ''' </summary>
    Sub cHTTPServer_UserCreated(iUserID As Integer)
        If (g_ExternalDataManager IsNot Nothing) Then
            g_ExternalDataManager.LocalUserCreated(iUserID)
        End If
    End Sub

    ''' <summary>
    ''' Fills the HTTP caches at startup. Any exception stops the rest of the load and is logged,
    ''' but entries already added stay in the caches.
    ''' </summary>
    Private Sub PreLoadReaderAndProfileCaches()
        Try
            Dim sSQL As String
            Dim dt As DataTable
            sSQL = "SELECT * from reader_profiles where deleted_at IS NULL "
            Dim sErr As String = ""
            ' A Nothing table skips that section silently; sErr is reset but never inspected.
            dt = GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
            If (dt IsNot Nothing) Then
                For Each drRow As DataRow In dt.Rows
                    Dim rpd As New ReaderProfileData(drRow)
                    ReaderProfilesHTTPCache.AddOrUpdateRecords(rpd.id, rpd)
                Next
            End If

            ' Readers with a null or empty guid are left out here, and the check below repeats
            ' that rule before the guid cache is filled. Each kept reader goes into both the id
            ' cache and the guid cache.
            sSQL = "SELECT * from readers where deleted_at IS NULL and guid IS NOT NULL and guid <> ''"
            sErr = ""
            dt = GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
            If (dt IsNot Nothing) Then
                For Each drRow As DataRow In dt.Rows
                    Dim rd As New ReaderData(drRow)
                    ReadersHTTPCache.AddOrUpdateRecords(rd.id, rd)
                    If Not String.IsNullOrEmpty(rd.guid) Then
                        ReadersHTTPGuidCache.AddOrUpdateRecords(rd.guid, rd)
                    End If
                Next
            End If
        Catch ex As Exception
            WriteLog("Error Pre-Loading Readers/Profiles " & vbCrLf & GetExceptionText(ex,0), Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.SERVICE)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing unless g_cXPERFID is set and a list is given. Each reader's alerts go straight
    ''' to modAlerts.AddNewAlert rather than through a handler in this class.
    ''' </summary>
    Public Sub AddRFIDReaderEventHandlers(lReaders As List(Of cBaseRFIDClass))
        If g_cXPERFID IsNot Nothing Then
            If lReaders IsNot Nothing Then
                For Each rd In lReaders
                    RemoveHandler rd.ConnectionEstablished, AddressOf UpdateUIFromRFIDReaderChanges
                    AddHandler rd.ConnectionEstablished, AddressOf UpdateUIFromRFIDReaderChanges

                    RemoveHandler rd.RelayActuated, AddressOf UpdateUIActuateRelay
                    AddHandler rd.RelayActuated, AddressOf UpdateUIActuateRelay

                    RemoveHandler rd.RFIDMessage, AddressOf RFIDMessage
                    AddHandler rd.RFIDMessage, AddressOf RFIDMessage

                    RemoveHandler rd.RFIDAlert, AddressOf Ralvaria.Alerts.modAlerts.AddNewAlert
                    AddHandler rd.RFIDAlert, AddressOf Ralvaria.Alerts.modAlerts.AddNewAlert
                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' AlertEvents and ProcessAlert both listen to AlertIsAvailable. Since both are removed and
    ''' re-added in this order, AlertEvents is always invoked before ProcessAlert for each alert.
    ''' </summary>
    Public Sub AddAlertEventHandlers()
        If Ralvaria.Alerts.modAlerts.g_alertQueueHandler IsNot Nothing Then
            RemoveHandler Ralvaria.Alerts.modAlerts.g_alertQueueHandler.AlertIsAvailable, AddressOf AlertEvents
            AddHandler Ralvaria.Alerts.modAlerts.g_alertQueueHandler.AlertIsAvailable, AddressOf AlertEvents

            RemoveHandler Ralvaria.Alerts.modAlerts.g_alertQueueHandler.AlertIsAvailable, AddressOf ProcessAlert
            AddHandler Ralvaria.Alerts.modAlerts.g_alertQueueHandler.AlertIsAvailable, AddressOf ProcessAlert
        End If
    End Sub


    Public Sub RFIDMessage(lvl As Logging.LOG_TYPE, sMsg As String, sIPAndPort As String, iRFIDType As Integer, iReaderID As Integer) Implements IXPressEntryAPI.RFIDMessage
        If lvl = Logging.LOG_TYPE.ERROR Then
            AddToAppSpecificDatabaseLog(sIPAndPort & " : " & GetReaderTypeName(iRFIDType) & vbCrLf & sMsg, lvl, Logging.LOG_SOURCE.RFID)
        Else
            AddToAppSpecificDatabaseLog(sIPAndPort & " : " & GetReaderTypeName(iRFIDType) & vbCrLf & sMsg, lvl, Logging.LOG_SOURCE.RFID)
        End If
    End Sub

    ''' <summary>
    ''' lsEvents must not be Nothing, because ToArray and Count are called on it without a check.
    ''' The outcome is only logged; the caller gets no result back.
    ''' </summary>
    Public Sub AddToActivityQueue(lsEvents As List(Of String), sClient As String) Implements IXPressEntryAPI.AddToActivityQueue
        Dim sErr As String = ""
        Dim bRes As Boolean = False
        If (ActivityQueueProcessor IsNot Nothing) Then
            bRes = ActivityQueueProcessor.AddHandheldActivityRecordsToQueue(lsEvents.ToArray, sClient, sErr)
        Else
            bRes = False
            sErr = "Activity Queue Processor Doesn't Exist Somehow!"
        End If

        If bRes Then
            WriteLog(lsEvents.Count & " Activities add to queue Success", Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
        Else
            WriteLog(lsEvents.Count & " Activities add to queue ERROR: " & sErr, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.API)
        End If
    End Sub


    ''' <summary>
    ''' The defaults of -1 skip size and age trimming. If either value is positive, both are passed
    ''' on as given; for example iAge=30 with iSize=-1 calls ApplyMaxLogSizes(30, -1). The activity
    ''' purge runs whether or not trimming happened.
    ''' </summary>
    Public Sub RunActivityAndLogPurge(Optional iAge As Integer = -1, Optional iSize As Integer = -1) Implements IXPressEntryAPI.RunActivityAndLogPurge
        Try
            WriteLog("Running Log Purge", Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.SERVICE)
            If (iAge > 0 OrElse iSize > 0) Then
                ApplyMaxLogSizes(iAge, iSize)
            End If
            If g_ExternalDataManager IsNot Nothing Then
                g_ExternalDataManager.PurgeActivities()
            End If
        Catch ex As Exception
            WriteLog("Error Running Activity and Log Purge: " & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.SERVICE)
        End Try
    End Sub

    ''' <summary>
    ''' Each client is tried in turn, and a failure is ignored so the others still get the message.
    ''' </summary>
    Private Sub MessageToClients(smsg As String) Implements IXPressEntryAPICallbacks.MessageToClients
        For Each client In connectedClients.Values
            Try
                client.Value.MessageToClients(smsg)
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' With three entries in connectedClients, "3 Clients" is both logged and sent to every client.
    ''' </summary>
    Private Sub BroadcastNumberConnectedChannels()
        Dim sCount As String = connectedClients.Count & " Clients"
        WriteLog(sCount, Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.SERVICE)
        MessageToClients(sCount)
    End Sub

    ''' <summary>
    ''' DirectCast throws if sender does not implement IXPressEntryAPICallbacks. The entry is looked
    ''' up by the callback's hash code, so this removal only finds clients that were stored under
    ''' that key.
    ''' </summary>
    Public Sub CloseThisChannelCallbacks(sender As Object)
        Dim nCallback As IXPressEntryAPICallbacks = DirectCast(sender, IXPressEntryAPICallbacks)
        Dim kvp As New KeyValuePair(Of String, IXPressEntryAPICallbacks)()
        ' The count is broadcast only when an entry was actually removed, so a second close event
        ' for the same channel does not broadcast again.
        If connectedClients.TryRemove(nCallback.GetHashCode(), kvp) Then
            BroadcastNumberConnectedChannels()
        End If
    End Sub

End Class
