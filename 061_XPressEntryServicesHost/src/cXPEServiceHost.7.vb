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


    'Starts or stops data manager plugin
    'returns true on success
    'false on error
    Public Function EnableOrUpdateAllDataManagers(db As cDb, wld As Logging.WriteLogDelegate, ByRef sErr As String) As Boolean
        ' Only the Start result below can set this True, so the disable path always returns False.
        Dim bRes As Boolean = False

        If (g_Settings.IsAtLeastOneDataManagerEnabled) Then
            ' Plugins are scanned before any instance is built so the settings loop sees every
            ' installed type.
            cDataManagePlugin.ScanForDatamanagers()
            '''''add data manager settings to settings file and register handlers

            If (g_ExternalDataManager Is Nothing) Then
                Try
                    ' Licence messages are appended, so any non-empty text after the loop means at
                    ' least one entry failed.
                    sErr = ""
                    ' Every setting is checked before anything is created, so all licence errors
                    ' are reported in one message.
                    For Each dmSetting As Hashtable In g_Settings.DataManagerSettingsList
                        If (dmSetting("data_manager_type") = modDataManagerEnums.DATAMANAGER_TYPE.ONGUARD) Then
                            If (Not g_bEnableDataManagerOnGuard) Then
                                sErr &= "This software is not licensed for Data Manager (OnGuard)" & vbCrLf
                            End If
                        ElseIf (dmSetting("data_manager_type") = modDataManagerEnums.DATAMANAGER_TYPE.PRO_WATCH) Then
                        ElseIf (dmSetting("data_manager_type") = modDataManagerEnums.DATAMANAGER_TYPE.GALAXY) Then
                            If (Not g_bEnableDataManagerGalaxy) Then
                                sErr &= "This software is not licensed for Data Manager (Galaxy)" & vbCrLf
                            End If
                        End If

                        ' Once a licence error is recorded, later XPRESS_READER and NEXUS entries
                        ' are not given this host, which does not matter because the method
                        ' returns False.
                        If (sErr = "") Then
                            If (dmSetting("data_manager_type") = modDataManagerEnums.DATAMANAGER_TYPE.XPRESS_READER OrElse dmSetting("data_manager_type") = modDataManagerEnums.DATAMANAGER_TYPE.NEXUS) Then
                                dmSetting("xpe_api_instance") = Me
                            End If
                        End If
                    Next

                    If (sErr <> "") Then
                        AddToAppSpecificDatabaseLog(sErr, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.SERVICE)
                        If (g_ExternalDataManager IsNot Nothing) Then
                            g_ExternalDataManager.Dispose()
                            g_ExternalDataManager = Nothing
                        End If
                        Return False
                    End If


                    ' Handlers are attached only when a new instance is built; the Else branch
                    ' reuses the instance and its existing handlers.
                    g_ExternalDataManager = New cExternalDataManager(db, g_Settings.DataManagerSettingsList, wld, g_Settings.ThumbnailSize, g_Settings.ThumbnailQuality)
                    AddHandler g_ExternalDataManager.ActivitiesCreated, AddressOf ActivitiesCreatedHandler
                    AddHandler g_ExternalDataManager.RecordsRemoved, AddressOf RecordsRemovedHandler
                    AddHandler g_ExternalDataManager.RecordsAddedOrUpdated, AddressOf RecordsAddedOrUpdatedHandler
                    AddHandler g_ExternalDataManager.LoggedEvent, AddressOf DataManagerLoggedEvent
                    AddHandler g_ExternalDataManager.SyncStatusChange, AddressOf SyncStatusChange

                    AddHandler g_ExternalDataManager.SettingsUpdatedFromDataManager, AddressOf DataManagerSettingsUpdated
                    AddHandler g_ExternalDataManager.TableStateChanged, AddressOf DataManagerTableStateChanged


                Catch ex As Exception
                    ' The exception text is logged but not put in sErr; if construction threw, the
                    ' Nothing check below reports failure.
                    wld.Invoke("Error Creating External Data Manager: " & GetExceptionText(ex,0), Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.SERVICE)
                End Try
            Else
                ' An existing instance only has its settings list swapped, and Start below applies
                ' it.
                g_ExternalDataManager.SettingsList = g_Settings.DataManagerSettingsList
            End If
            If (g_ExternalDataManager IsNot Nothing) Then
                ' Start runs on both new and reused instances, so each call applies the current
                ' settings.
                bRes = g_ExternalDataManager.Start(sErr)
            Else
                bRes = False
            End If
            If (Not bRes) Then
                wld.Invoke("Error Starting External Data Manager: " & sErr, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.SERVICE)
            End If

        Else
            ' Disposing and clearing here means the next enable builds a fresh instance and wires
            ' its handlers again.
            If (g_ExternalDataManager IsNot Nothing) Then
                g_ExternalDataManager.Dispose()
                g_ExternalDataManager = Nothing
            End If
        End If

        Return bRes
    End Function


    Sub RecordsRemovedHandler(ByVal lst As List(Of BaseData))
        DataObjectsDeletedCallBack(lst)
        ' Clients are told even for an empty or Nothing list; cached versions refresh only when
        ' something was removed.
        If lst IsNot Nothing AndAlso lst.Count > 0 Then
            UpdateCachedVersionsResponse()
        End If
    End Sub

    Sub RecordsAddedOrUpdatedHandler(ByVal lst As List(Of BaseData))
        DataObjectsChangedCallBack(lst)
        If lst IsNot Nothing AndAlso lst.Count > 0 Then
            ' Routing uses only the first item's type, so a mixed list follows whatever type comes
            ' first.
            If TypeOf lst(0) Is ActivityData Then
                ActivitiesCreatedHandler(lst)
            ElseIf TypeOf lst(0) Is UserLastZoneData Then
                ' The list is typed as BaseData, so items of other types are dropped before the
                ' zone handler runs.
                Dim lula As New List(Of UserLastZoneData)
                For Each ob As BaseData In lst
                    If TypeOf ob Is UserLastZoneData Then
                        lula.Add(ob)
                    End If
                Next
                UserZoneChangedHandler(lula)
            End If
            UpdateCachedVersionsResponse()
        End If
    End Sub


    Private Sub UserZoneChanged(lstULZ As List(Of UserLastZoneData)) Implements IXPressEntryAPICallbacks.UserZoneChanged
        ' Each client call has its own Try so one failing channel does not stop the broadcast; a
        ' failed client stays listed until its Closed or Faulted event removes it.
        For Each client In connectedClients.Values
            Try
                client.Value.UserZoneChanged(lstULZ)
            Catch ex As Exception

            End Try
        Next
        RaiseEvent OnUserZoneChanged(lstULZ)
    End Sub

    ''' <summary>
    ''' Sets the global data path and licence file as a side effect, so it must run before anything
    ''' reads g_sPathData.
    ''' </summary>
    Private Function LicenseCheckService() As Boolean
        If (bUseAppPathForData) Then
            g_sPathData = My.Application.Info.DirectoryPath & "\"
        Else
            g_sPathData = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\Ralvaria\XPressEntry\".Replace("\\", "\")
        End If
        ' Collapses a doubled separator from joining, so "D:\Data\\XPressEntry.lic" becomes
        ' "D:\Data\XPressEntry.lic".
        g_sLicenseFile = (g_sPathData & "XPressEntry.lic").Replace("\\", "\")


        Return LicenseCheck(g_sLicenseFile)
    End Function

    Public Sub AddcHTTPServerServerHandlers()
        ' RemoveHandler on a delegate that is not attached does nothing, so Remove then Add leaves
        ' exactly one subscription however often this runs.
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

    Public Sub AddHTTPAPIHandlers()
        ' These are shared events, so the subscriptions last beyond this instance; the same Remove
        ' then Add pattern keeps calls repeatable.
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

    Sub cHTTPServer_HttpInfo(sActivity As String, lvl As Logging.LOG_TYPE)
        WriteLog(sActivity, lvl, Logging.LOG_SOURCE.API)
    End Sub

    Sub cHTTPServer_ServerError(sError As String)
        WriteLog("Server Error: " & sError, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.API)
    End Sub

    Sub cHTTPServer_UserCreated(iUserID As Integer)
        ' Locally created users are forwarded only while a data manager exists; otherwise the
        ' event is ignored.
        If (g_ExternalDataManager IsNot Nothing) Then
            g_ExternalDataManager.LocalUserCreated(iUserID)
        End If
    End Sub

    ''' <summary>
    ''' Profiles load before readers, so an exception part way can leave profiles cached and readers
    ''' empty. AddOrUpdate means a repeat run overwrites entries rather than duplicating them.
    ''' </summary>
    Private Sub PreLoadReaderAndProfileCaches()
        Try
            Dim sSQL As String
            Dim dt As DataTable
            sSQL = "SELECT * from reader_profiles where deleted_at IS NULL "
            Dim sErr As String = ""
            ' sErr is not read; a Nothing table just skips this cache.
            dt = GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
            If (dt IsNot Nothing) Then
                For Each drRow As DataRow In dt.Rows
                    Dim rpd As New ReaderProfileData(drRow)
                    ReaderProfilesHTTPCache.AddOrUpdateRecords(rpd.id, rpd)
                Next
            End If

            sSQL = "SELECT * from readers where deleted_at IS NULL and guid IS NOT NULL and guid <> ''"
            sErr = ""
            dt = GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
            If (dt IsNot Nothing) Then
                For Each drRow As DataRow In dt.Rows
                    Dim rd As New ReaderData(drRow)
                    ReadersHTTPCache.AddOrUpdateRecords(rd.id, rd)
                    If Not String.IsNullOrEmpty(rd.guid) Then
                        ' The guid cache lets readers be found by guid as well as by id.
                        ReadersHTTPGuidCache.AddOrUpdateRecords(rd.guid, rd)
                    End If
                Next
            End If
        Catch ex As Exception
            WriteLog("Error Pre-Loading Readers/Profiles " & vbCrLf & GetExceptionText(ex,0), Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.SERVICE)
        End Try
    End Sub

    Public Sub AddRFIDReaderEventHandlers(lReaders As List(Of cBaseRFIDClass))
        ' Nothing is wired until g_cXPERFID exists, even when readers are passed in.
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

    Public Sub AddAlertEventHandlers()
        If Ralvaria.Alerts.modAlerts.g_alertQueueHandler IsNot Nothing Then
            ' Both handlers receive each alert in subscription order; each Remove then Add appends
            ' again, so AlertEvents always runs before ProcessAlert.
            RemoveHandler Ralvaria.Alerts.modAlerts.g_alertQueueHandler.AlertIsAvailable, AddressOf AlertEvents
            AddHandler Ralvaria.Alerts.modAlerts.g_alertQueueHandler.AlertIsAvailable, AddressOf AlertEvents

            RemoveHandler Ralvaria.Alerts.modAlerts.g_alertQueueHandler.AlertIsAvailable, AddressOf ProcessAlert
            AddHandler Ralvaria.Alerts.modAlerts.g_alertQueueHandler.AlertIsAvailable, AddressOf ProcessAlert
        End If
    End Sub


    Public Sub RFIDMessage(lvl As Logging.LOG_TYPE, sMsg As String, sIPAndPort As String, iRFIDType As Integer, iReaderID As Integer)
        If lvl = Logging.LOG_TYPE.ERROR Then
            ' The message is prefixed with the reader's address and type name so log entries can
            ' be traced to a device.
            AddToAppSpecificDatabaseLog(sIPAndPort & " : " & GetReaderTypeName(iRFIDType) & vbCrLf & sMsg, lvl, Logging.LOG_SOURCE.RFID)
        Else
            AddToAppSpecificDatabaseLog(sIPAndPort & " : " & GetReaderTypeName(iRFIDType) & vbCrLf & sMsg, lvl, Logging.LOG_SOURCE.RFID)
        End If
    End Sub

    ''' <summary>
    ''' lsEvents must not be Nothing, since both ToArray and Count are used.
    ''' </summary>
    Public Sub AddToActivityQueue(lsEvents As List(Of String), sClient As String)
        Dim sErr As String = ""
        Dim bRes As Boolean = False
        If (ActivityQueueProcessor IsNot Nothing) Then
            bRes = ActivityQueueProcessor.AddHandheldActivityRecordsToQueue(lsEvents.ToArray, sClient, sErr)
        Else
            ' Without a processor the events are dropped and only an error is logged.
            bRes = False
            sErr = "Activity Queue Processor Doesn't Exist Somehow!"
        End If

        If bRes Then
            WriteLog(lsEvents.Count & " Activities add to queue Success", Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
        Else
            WriteLog(lsEvents.Count & " Activities add to queue ERROR: " & sErr, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.API)
        End If
    End Sub


    Public Sub RunActivityAndLogPurge(Optional iAge As Integer = -1, Optional iSize As Integer = -1) Implements IXPressEntryAPI.RunActivityAndLogPurge
        Try
            WriteLog("Running Log Purge", Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.SERVICE)
            ' The default -1 skips trimming; if either value is positive both are passed on, so
            ' the other may still be -1. Activity purging below runs either way.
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

    Public Sub SubscribeClient(ByVal sName As String) Implements IXPressEntryAPI.SubscribeClient
        ' Zero or a negative maximum means no limit. With a maximum of 5 and 5 connected, the
        ' sixth subscriber is rejected.
        If (g_iMaxNumberClients > 0) Then
            If (connectedClients.Count() + 1) > g_iMaxNumberClients Then
                ' The exception is returned to the calling client and nothing is registered.
                Throw New Exception("Too Many Connections")
            End If
        End If
        ' Needs a current duplex operation context; the callback channel is what later broadcasts
        ' use.
        Dim nCallback As IXPressEntryAPICallbacks = OperationContext.Current.GetCallbackChannel(Of IXPressEntryAPICallbacks)()
        Dim sIP As String = ""
        Dim prop As Channels.RemoteEndpointMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)
        sIP = " " & prop.Address


        Dim kvp As New KeyValuePair(Of String, IXPressEntryAPICallbacks)(sName & sIP, nCallback)


        WriteLog("Subscribing Client: " & nCallback.GetHashCode() & " " & sName, Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.SERVICE)

        ' If the key already exists, the earlier entry stays and the result is not checked.
        connectedClients.TryAdd(nCallback.GetHashCode(), kvp)
        Dim ico As ICommunicationObject = DirectCast(nCallback, ICommunicationObject)

        ' Closed and Faulted remove the entry by the same hash code, keeping the dictionary
        ' limited to live channels.
        AddHandler ico.Closed, AddressOf ChannelClosed
        AddHandler ico.Faulted, AddressOf ChannelFaulted

        ' The count includes the new subscriber and is sent to every client, including it.
        BroadcastNumberConnectedChannels()
        Try
            If g_ExternalDataManager IsNot Nothing Then

            End If
        Catch ex As Exception
            WriteLog("Error During SubscribeClient: " & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.SERVICE)
        End Try
    End Sub

    Private Sub MessageToClients(smsg As String) Implements IXPressEntryAPICallbacks.MessageToClients
        ' Each send is wrapped separately so a dead channel does not block the others.
        For Each client In connectedClients.Values
            Try
                client.Value.MessageToClients(smsg)
            Catch ex As Exception

            End Try
        Next
    End Sub

    Private Sub BroadcastNumberConnectedChannels()
        ' Produces text such as "3 Clients" for both the log and the clients.
        Dim sCount As String = connectedClients.Count & " Clients"
        WriteLog(sCount, Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.SERVICE)
        MessageToClients(sCount)
    End Sub

    Public Sub CloseThisChannelCallbacks(sender As Object)
        ' The sender is the channel object, so its hash code matches the key used when
        ' subscribing.
        Dim nCallback As IXPressEntryAPICallbacks = DirectCast(sender, IXPressEntryAPICallbacks)
        Dim kvp As New KeyValuePair(Of String, IXPressEntryAPICallbacks)()
        ' A faulted channel can also raise Closed; TryRemove succeeds only once, so the count is
        ' broadcast once.
        If connectedClients.TryRemove(nCallback.GetHashCode(), kvp) Then
            BroadcastNumberConnectedChannels()
        End If
    End Sub

    Sub ChannelFaulted(sender As Object, e As EventArgs)
        ' Console output only appears when run interactively rather than as a service.
        If Environment.UserInteractive Then Console.WriteLine(Now.ToLongTimeString & " " & "ChannelFaulted ")
        CloseThisChannelCallbacks(sender)
    End Sub

    Sub ChannelClosed(sender As Object, e As EventArgs)
        If Environment.UserInteractive Then Console.WriteLine(Now.ToLongTimeString & " " & "ChannelClosed")
        CloseThisChannelCallbacks(sender)
    End Sub

End Class
