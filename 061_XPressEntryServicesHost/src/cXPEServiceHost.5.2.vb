Imports System.Collections.Concurrent
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports Ralvaria.Alerts.modAlerts
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.RFID
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports XPressEntry

<System.ComponentModel.DesignerCategory("code")>
<ServiceBehavior(IncludeExceptionDetailInFaults:=True, UseSynchronizationContext:=False, InstanceContextMode:=InstanceContextMode.PerSession, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Partial Class cXPEServiceHost
    Implements IXPressEntryAPI
    Implements IXPressEntryAPICallbacks
    Implements IXPressEntryCommonAPI

    ''' <summary>
    ''' RemoveHandler before each AddHandler keeps this safe to call more than once. Removing a
    ''' handler that is not attached does nothing, and without it every extra call would attach
    ''' another copy, so each alert would reach clients and ProcessAlert several times. Nothing
    ''' is attached while g_alertQueueHandler is Nothing.
    ''' </summary>
    Public Sub AddAlertEventHandlers()
        If g_alertQueueHandler IsNot Nothing Then
            RemoveHandler g_alertQueueHandler.AlertIsAvailable, AddressOf AlertEvents
            AddHandler g_alertQueueHandler.AlertIsAvailable, AddressOf AlertEvents
            RemoveHandler g_alertQueueHandler.AlertIsAvailable, AddressOf modXpressEntry.ProcessAlert
            AddHandler g_alertQueueHandler.AlertIsAvailable, AddressOf modXpressEntry.ProcessAlert
        End If
    End Sub

    Public Sub RFIDMessage(lvl As LOG_TYPE, sMsg As String, sIPAndPort As String, iRFIDType As Integer, iReaderID As Integer) Implements IXPressEntryAPI.RFIDMessage
        If lvl = LOG_TYPE.ERROR Then
            AddToAppSpecificDatabaseLog($"{sIPAndPort} : {modRFIDHelpers.GetReaderTypeName(iRFIDType)}{vbNewLine}{sMsg}", lvl, LOG_SOURCE.RFID)
        Else
            AddToAppSpecificDatabaseLog($"{sIPAndPort} : {modRFIDHelpers.GetReaderTypeName(iRFIDType)}{vbNewLine}{sMsg}", lvl, LOG_SOURCE.RFID)
        End If
    End Sub

    Public Sub AddToActivityQueue(lsEvents As List(Of String), sClient As String) Implements IXPressEntryAPI.AddToActivityQueue
        Dim sErrMsg As String = ""
        Dim bSuccess As Boolean = False
        If ActivityQueueProcessor IsNot Nothing Then
            ' lsEvents must not be Nothing, because ToArray and Count are called on it. The
            ' outcome is only logged and never returned to the caller.
            bSuccess = ActivityQueueProcessor.AddHandheldActivityRecordsToQueue(lsEvents.ToArray, sClient, sErrMsg)
        Else
            bSuccess = False
            sErrMsg = "Activity Queue Processor Doesn't Exist Somehow!"
        End If
        If bSuccess = True Then
            WriteLog(lsEvents.Count & " Activities add to queue Success", LOG_TYPE.DEBUG, LOG_SOURCE.API)
        Else
            WriteLog(lsEvents.Count & " Activities add to queue ERROR: " & sErrMsg, LOG_TYPE.ERROR, LOG_SOURCE.API)
        End If
    End Sub

#Region "IXPressEntryAPI.vb"
    'Implements IXPressEntryAPI
    'Below are the functions available for the client to call
    Public Sub SubscribeClient(sName As String) Implements IXPressEntryAPI.SubscribeClient
        ' A limit of zero or less means unlimited. With a limit of 5 and 5 clients connected,
        ' 5 + 1 > 5 rejects the sixth.
        If modXPressEntryLicense.g_iMaxNumberClients > 0 Then
            If connectedClients.Count + 1 > modXPressEntryLicense.g_iMaxNumberClients Then
                Throw New Exception("Too Many Connections")
            End If
        End If
        Dim icallback = OperationContext.Current.GetCallbackChannel(Of IXPressEntryAPICallbacks)
        Dim sIP As String = ""

        Dim oOperationContext = OperationContext.Current
        Dim messageProperties = oOperationContext.IncomingMessageProperties
        Dim endpointProperty = CType(messageProperties(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)
        sIP = " " & endpointProperty.Address.ToString()

        ' The stored name is the client name, a space, then the remote address.
        Dim callBackPair As New KeyValuePair(Of String, IXPressEntryAPICallbacks)(sName & sIP, icallback)

        WriteLog("Subscribing Client: " & icallback.GetHashCode() & " " & sName, LOG_TYPE.DEBUG, LOG_SOURCE.SERVICE)
        ' Entries are keyed by the callback channel's hash code, and CloseThisChannelCallbacks
        ' removes them by the same key. If a key is already present, TryAdd keeps the existing
        ' entry and this one is dropped.
        connectedClients.TryAdd(icallback.GetHashCode(), callBackPair)

        ' When the channel closes or faults, its entry is removed, so later broadcasts stop
        ' targeting it.
        Dim ioN As ICommunicationObject = CType(icallback, ICommunicationObject)
        AddHandler ioN.Closed, AddressOf ChannelClosed
        AddHandler ioN.Faulted, AddressOf ChannelFaulted

        ' The new client is already in the dictionary, so it also receives the count.
        BroadcastNumberConnectedChannels()

        ' A failure here is only logged, and the client stays subscribed.
        Try
            'Makes sure the client can log errors
            Dim deb = g_ExternalDataManager
        Catch ex As Exception
            WriteLog("Error During SubscribeClient: " & GetExceptionText(ex), LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        End Try
    End Sub

    Private Sub BroadcastNumberConnectedChannels()
        ' For example, "3 Clients". The count is taken after the add or remove that triggered
        ' it.
        Dim sMsg As String = connectedClients.Count & " Clients"
        WriteLog(sMsg, LOG_TYPE.DEBUG, LOG_SOURCE.SERVICE)
        Me.MessageToClients(sMsg)
    End Sub

    Public Sub CloseThisChannelCallbacks(sender As Object)
        Dim icallback = DirectCast(sender, IXPressEntryAPICallbacks)
        Dim pair As New KeyValuePair(Of String, IXPressEntryAPICallbacks)()
        ' TryRemove returns False when the entry is already gone, for example on the Closed
        ' event after UnsubscribeClient. The count is then broadcast only once per client.
        ' pair is only an out slot.
        If connectedClients.TryRemove(icallback.GetHashCode(), pair) Then
            BroadcastNumberConnectedChannels()
        End If
    End Sub

    Public Sub ChannelFaulted(sender As Object, e As EventArgs)
        If Environment.UserInteractive Then
            Console.WriteLine(Now.ToLongTimeString & " ChannelFaulted ")
        End If
        CloseThisChannelCallbacks(sender)
    End Sub

    Public Sub ChannelClosed(sender As Object, e As EventArgs)
        If Environment.UserInteractive Then
            Console.WriteLine(Now.ToLongTimeString & " ChannelClosed")
        End If
        CloseThisChannelCallbacks(sender)
    End Sub

    Public Sub UnsubscribeClient() Implements IXPressEntryAPI.UnsubscribeClient
        If Environment.UserInteractive Then
            Console.WriteLine(Now.ToLongTimeString & " UnsubscribeClient")
        End If
        Dim icallback = OperationContext.Current.GetCallbackChannel(Of IXPressEntryAPICallbacks)

        WriteLog("Unsubscribing Client: " & icallback.GetHashCode(), LOG_TYPE.DEBUG, LOG_SOURCE.SERVICE)
        ' Removing the entry here means the Closed event that follows finds nothing, so it
        ' neither removes nor broadcasts again.
        CloseThisChannelCallbacks(icallback)
        Dim sMsg As String = ""
        Try
            sMsg = OperationContext.Current.ServiceSecurityContext.PrimaryIdentity.Name
        Catch ex As Exception
            AddToAppSpecificDatabaseLog("Error Clearing Logged in user: '" & sMsg & "'", LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        End Try
    End Sub

    Public Sub XPESettingsUpdated(proSettings As cSettingsVariables) Implements IXPressEntryAPI.XPESettingsUpdated
        WriteLog("XPESettingsUpdated Called", LOG_TYPE.DEBUG, LOG_SOURCE.SERVICE)
        Dim sErr As String = ""
        Dim bok As Boolean = proSettings.DeserializeHash(sErr)
        Dim db As cDb = New cDb(g_sConn, cDb.GetDbConnNameType(g_iConnType))
        If bok = False Then
            g_Settings = New cProgramSettings(db)
        Else
            ' g_Settings is replaced before the restarts below, and before the managers and
            ' RFID settings read from it.
            g_Settings = New cProgramSettings(db, proSettings)

            ' A key can appear in several flags. A change to UseLegacyHTTPServer restarts all
            ' three servers, while a change to XPressEntryServerPort restarts the legacy and
            ' WebSocket servers but not HTTPS.
            Dim bLegacyHTTPServerPortChanged =
                proSettings.GetChangedSettings.ContainsKey($"{"XPressEntryServerPort"}") OrElse
                proSettings.GetChangedSettings.ContainsKey($"{"UseLegacyHTTPServer"}")

            Dim bWebSocketRestartNeeded =
                proSettings.GetChangedSettings.ContainsKey($"{"XPressEntryServerSSLPort"}") OrElse
                proSettings.GetChangedSettings.ContainsKey($"{"XPressEntryServerPort"}") OrElse
                proSettings.GetChangedSettings.ContainsKey($"{"WebSocketSSL"}") OrElse
                proSettings.GetChangedSettings.ContainsKey($"{"SSLCertThumbprint"}") OrElse
                proSettings.GetChangedSettings.ContainsKey($"{"AllowHTTPWhileSSL"}") OrElse
                proSettings.GetChangedSettings.ContainsKey($"{"UseLegacyHTTPServer"}")

            Dim bHTTPSWebServerRestartNeeded =
                proSettings.GetChangedSettings.ContainsKey($"{"XPressEntryServerSSLPort"}") OrElse
                proSettings.GetChangedSettings.ContainsKey($"{"SSLEnabled"}") OrElse
                proSettings.GetChangedSettings.ContainsKey($"{"SSLCertThumbprint"}") OrElse
                proSettings.GetChangedSettings.ContainsKey($"{"AllowHTTPWhileSSL"}") OrElse
                proSettings.GetChangedSettings.ContainsKey($"{"UseLegacyHTTPServer"}")

            Dim bClearWebCacheRequired =
                proSettings.GetChangedSettings.ContainsKey($"{"UserFieldsNotToSync"}") OrElse
                proSettings.GetChangedSettings.ContainsKey($"{"Limit"}")

            Dim bWebServiceCacheTimerUpdateNeeded =
                proSettings.GetChangedSettings.ContainsKey($"{"HTTPCacheAgeLimit"}")

            Dim bAutoExitCheckInSecondsChanged =
                    proSettings.GetChangedSettings.ContainsKey($"{"AutoExitCheckInSeconds"}")

            Dim bILogPurgeMinutesChanged =
                    proSettings.GetChangedSettings.ContainsKey($"{"ILogPurgeMinutes"}")

            Dim bLetsEncryptCertRenewalPeriodChanged =
                    proSettings.GetChangedSettings.ContainsKey($"{"LetsEncryptCertRenewalPeriod"}")

            Dim bUserAccessCountTimerChanged =
                    proSettings.GetChangedSettings.ContainsKey($"{"BEnableUserAccessCountReset"}") OrElse
                    proSettings.GetChangedSettings.ContainsKey($"{"IUserAccessCountResetTimer"}")

            ' Each restart has its own Try, so a failure in one server does not stop the
            ' others from restarting. If Start throws after Stop has run, the log asks for a
            ' service restart.
            Try
                If bLegacyHTTPServerPortChanged Then
                    StopTCPIPServer()
                    StartTCPIPServer()
                End If
            Catch ex As Exception
                WriteLog("Error While Setting Legacy HTTP Port. Restart Service" & vbNewLine & GetExceptionText(ex), LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
            End Try

            Try
                If bWebSocketRestartNeeded Then
                    StopWebSocketServer()
                    StartWebSocketServer()
                End If
            Catch ex As Exception
                WriteLog("Error While Setting Websocket Port. Restart Service" & vbNewLine & GetExceptionText(ex), LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
            End Try

            Try
                If bHTTPSWebServerRestartNeeded Then
                    StopHTTPSServer()
                    StartHTTPSServer()
                End If
            Catch ex As Exception
                WriteLog("Error While Setting HTTPS Port. Restart Service" & vbNewLine & GetExceptionText(ex), LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
            End Try

            ' These timer updates are outside any Try. An exception here reaches the caller as
            ' a fault and skips the manager updates and SettingsSaved below.
            If bAutoExitCheckInSecondsChanged Then
                StartAutoExitProcesser()
            End If
            If bILogPurgeMinutesChanged Then
                SetLogLimitsTimer()
            End If
            If bLetsEncryptCertRenewalPeriodChanged Then
                StartLetsEncryptRenewalTimer(False)
            End If
            If bClearWebCacheRequired Then
                XPressEntryHTTPAPI.ClearHttpServiceCache()
            End If
            If bWebServiceCacheTimerUpdateNeeded Then
                XPressEntryHTTPAPI.SetCacheTimer()
            End If
            If bUserAccessCountTimerChanged Then
                'reset if count timer was started or turned off
                SetUserAccessCountResetTimer()
            End If
        End If

        ' These run after both branches, so managers pick up settings reloaded from the
        ' database as well as ones sent by the client.
        EnableOrUpdateTwilioManager()
        EnableOrUpdateAlertQueueManager(db)
        cEmailAlertQueue.UpdateAlertsSettings(g_Settings.MaxTimeToHoldEmail, g_Settings.SendEmailIfNotSeen)
        ' RFID settings are pushed only when the RFID component exists.
        If g_cXPERFID IsNot Nothing Then
            g_cXPERFID.UpdateRFIDSettings(g_Settings.RFIDDownloadInterval, g_Settings.RFIDDTrendIntervalms, g_Settings.RFIDTrendPercentageThreshold, g_Settings.RFIDTrendThresholdMinScans, g_Settings.RfidSmoothingCoefficient, g_Settings.RFIDEvaluationInterval, g_Settings.RFIDNullValuesToAverageScans, g_Settings.RFIDRequireActivityFromEntryAndExit, g_Settings.RFIDNullValuesToTrim, g_Settings.RFIDEvaluationMethod, g_Settings.RFIDDebug)
        End If


        ' Clients are told only after every change above has been applied.
        Me.SettingsSaved(g_Settings.AllVariables)
    End Sub

    Public Sub ServerActivityData(lActivityData As List(Of ActivityData)) Implements IXPressEntryAPI.ServerActivityData
        WriteLog("XPESettingsUpdated Called", LOG_TYPE.DEBUG, LOG_SOURCE.SERVICE)
        Me.ActivityCreatedCallback(lActivityData)
    End Sub

    Public Sub XPEUDFsUpdated(lUDFs As List(Of UDFData)) Implements IXPressEntryAPI.XPEUDFsUpdated
        WriteLog("XPESettingsUpdated Called", LOG_TYPE.DEBUG, LOG_SOURCE.SERVICE)
        UDFsUpdated(lUDFs)
    End Sub

    Public Sub UsersHistoryClicked(sfilter As String) Implements IXPressEntryAPI.UsersHistoryClicked
        WriteLog("UsersHistoryClicked Called", LOG_TYPE.DEBUG, LOG_SOURCE.SERVICE)
        ' A failing client is ignored, so the rest of the clients and the local
        ' OnUserHistoryClicked event are still reached.
        For Each cbPair As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
            Try
                cbPair.Value.OnUserHistoryClicked(sfilter)
            Catch ex As Exception
                'Handled in Error Manager
            End Try
        Next
        RaiseEvent OnUserHistoryClicked(sfilter)
    End Sub

    Public Sub ShowErrorMessage(smsg As String) Implements IXPressEntryAPI.ShowErrorMessage
        Dim icallback As IXPressEntryAPICallbacks = Nothing
        Try
            ' Outside a service call there is no context, so icallback stays Nothing. The call
            ' below then throws, and that is only logged.
            If OperationContext.Current IsNot Nothing Then
                icallback = OperationContext.Current.GetCallbackChannel(Of IXPressEntryAPICallbacks)
            End If
            icallback.OnShowErrorMessage(smsg)
        Catch ex As Exception
            WriteLog("Error during Show Error Message Pop Up! " & GetExceptionText(ex), LOG_TYPE.ERROR, LOG_SOURCE.UNKNOWN)
        End Try
    End Sub


    Public Sub UpdateCachedVersionsResponse() Implements IXPressEntryAPI.UpdateCachedVersionsResponse
        CachedVersionsHandler.UpdateCachedVersionsResponse()
    End Sub

    Public Sub RunStartupImportIfRequired() Implements IXPressEntryAPI.RunStartupImportIfRequired
        RunStartupImportsOnFrontEndLoad()
    End Sub

    Public Function GetConnectedReaderStreams() As List(Of ReaderData) Implements IXPressEntryAPI.GetConnectedReaderStreams
        ' Returns Nothing when neither server exists or neither returns a list. Callers must
        ' handle Nothing as well as an empty list.
        Dim lReaders As List(Of ReaderData) = Nothing
        If cHTTPServer IsNot Nothing Then
            lReaders = cHTTPServer.GetConnectedReaderStreams()
        End If
        If oXPEWebSocketServer IsNot Nothing Then
            Dim lWebSocketReaders As List(Of ReaderData) = oXPEWebSocketServer.GetConnectedReaderStreams()
            If lWebSocketReaders IsNot Nothing Then
                ' WebSocket readers are appended after any HTTP server readers.
                If lReaders Is Nothing Then lReaders = New List(Of ReaderData)
                lReaders.AddRange(lWebSocketReaders)
            End If
        End If

        Return lReaders
    End Function

#End Region

#Region "IXPressEntryAPICallbacks.vb"
    'Implements IXPressEntryAPICallbacks
    'This is where we define the stuff we can send back to the host
    Private Sub MessageToClients(ByVal smsg As String) Implements IXPressEntryAPICallbacks.MessageToClients
        ' Reading ConcurrentDictionary.Values gives a snapshot, so a channel removed by
        ' ChannelClosed or ChannelFaulted during this loop does not break it. Errors from a
        ' dead channel are ignored because that channel's Closed or Faulted handler removes
        ' its entry.
        For Each cbPair As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
            Try
                cbPair.Value.MessageToClients(smsg)
            Catch ex As Exception
            End Try
        Next
    End Sub

    Public Sub LoggedEventCallbackToClients(DMGuid As Guid, sEvent As String, lvl As LOG_TYPE) Implements IXPressEntryAPICallbacks.LoggedEventCallbackToClients

        For Each cbPair As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
            Try
                cbPair.Value.DataManagerLoggedEvent(DMGuid, sEvent, lvl)
            Catch ex As Exception
            End Try
        Next
    End Sub

    Public Sub DataManagerLoggedEvent(DMGuid As Guid, sEvent As String, lvl As LOG_TYPE) Implements IXPressEntryAPI.DataManagerLoggedEvent
        If g_Settings.LogLevelDataManager >= lvl Then
            WriteLog(IIf(g_Settings.IncludeGUIDINDataManagerLog, DMGuid.ToString & " : ", "") & sEvent, lvl, LOG_SOURCE.DATA_MANAGER)
        End If
        If lvl = LOG_TYPE.ERROR Then
            ' Only ERR events raise an alert, and only when alerting on DataManager errors is
            ' not set to None.
            If g_Settings.AlertTypeOnDataManagerError <> AlertOptions.None Then
                AddNewAlert("DataManager Error", sEvent, "XPressEntry DataManager", ALERT_SOURCE_TYPES.Internal)
            End If
        End If
        LoggedEventCallbackToClients(DMGuid, sEvent, lvl)
    End Sub

    Public Sub LetsEncryptCallbackToClients(sEvent As String, lvl As LOG_TYPE) Implements IXPressEntryAPICallbacks.LetsEncryptCallbackToClients
        For Each cbPair As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
            Try
                cbPair.Value.LetsEncryptLoggedEvent(sEvent, lvl)
            Catch ex As Exception
            End Try
        Next
    End Sub

    Public Sub LetsEncryptLoggedEvent(sEvent As String, lvl As LOG_TYPE) Implements IXPressEntryAPI.LetsEncryptLoggedEvent
        ' Let's Encrypt events are filtered by the DataManager log level, not a setting of
        ' their own.
        If g_Settings.LogLevelDataManager >= lvl Then
            WriteLog("Let's Encrypt: " & sEvent, lvl, LOG_SOURCE.SERVICE)
        End If

        LetsEncryptCallbackToClients(sEvent, lvl)
    End Sub

    Public Sub ZoneOccupanciesChanged() Implements IXPressEntryAPI.ZoneOccupanciesChanged
        WriteLog("ZoneOccupanciesChangedHandler()", LOG_TYPE.DEBUG, LOG_SOURCE.DATA_MANAGER)
        For Each cbPair As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
            Try
                cbPair.Value.ZoneOccupanciesChanged()
            Catch ex As Exception
            End Try
        Next

        ' Cached versions are refreshed after clients are told, whether or not any client call
        ' failed.
        UpdateCachedVersionsResponse()
    End Sub


    Sub UpdateUIFromRFIDReaderChanges(iConnectionStatus As Integer, localId As Integer) Implements IXPressEntryAPI.UpdateUIFromRFIDReaderChanges
        Dim sNewStatus As String = ""
        ' A status outside these three leaves the text empty in the log. Clients still receive
        ' the raw integer.
        Select Case iConnectionStatus
            Case RFIDReaderStatus.Disabled
                sNewStatus = "Disabled"
            Case RFIDReaderStatus.TryingToConnect
                sNewStatus = "Trying to Connect"
            Case RFIDReaderStatus.Connected
                sNewStatus = "Connected"

        End Select
        WriteLog("UpdateUiFromDownloadLists(" & sNewStatus & "," & localId & ")", LOG_TYPE.DEBUG, LOG_SOURCE.RFID)

        For Each cbPair As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
            Try
                cbPair.Value.UpdateUIFromRFIDReaderChanges(iConnectionStatus, localId)
            Catch ex As Exception
            End Try
        Next


    End Sub

    Sub UpdateUIActuateRelay(iRFIDReaderID As Integer, bSuccess As Boolean, bOn As Boolean, iPort As Integer, sErr As String) Implements IXPressEntryAPI.UpdateUIActuateRelay
        WriteLog("UpdateUiActuateRelay:ReaderId:" & iRFIDReaderID & " Success:" & bSuccess & IIf(bOn = True, " Relay ON", " Relay OFF") & " Antenna Port:" & iPort & " Error:" & IIf(sErr = "", "None", sErr), LOG_TYPE.DEBUG, LOG_SOURCE.RFID)
        For Each cbPair As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
            Try
                cbPair.Value.UpdateUIActuateRelay(iRFIDReaderID, bSuccess, bOn, iPort, sErr)
            Catch ex As Exception
            End Try
        Next
    End Sub

    Sub ServerLogActivity(lstLM As List(Of Logging.LogEntry)) Implements IXPressEntryAPI.ServerLogActivity
        'just passthrough
        For Each cbPair As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
            Try
                cbPair.Value.ServerLogActivity(lstLM)
            Catch ex As Exception
            End Try
        Next
    End Sub

    Sub UpdateUiFromFreedomBoardUpdated(iRFID As Integer, iBadges As Integer, iBadgeLength As Integer, iCurrentINdex As Integer) Implements IXPressEntryAPI.UpdateUiFromFreedomBoardUpdated
        For Each cbPair As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
            Try
                cbPair.Value.UpdateUiFromFreedomBoardUpdated(iRFID, iBadges, iBadgeLength, iCurrentINdex)
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Attached to the alert queue by AddAlertEventHandlers. Clients are notified first, then
    ''' OnAlertEvents is raised for in-process listeners.
    ''' </summary>
    Sub AlertEvents(lstAlerts As List(Of AlertData), iQueueCount As Integer)
        For Each cbPair As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
            Try
                cbPair.Value.AlertEvents(lstAlerts, iQueueCount)
            Catch ex As Exception
            End Try
        Next
        RaiseEvent OnAlertEvents(lstAlerts, iQueueCount)
    End Sub

    Public Sub ReaderStreamConnected(rData As ReaderData) Implements IXPressEntryAPI.ReaderStreamConnected
        ' A Nothing reader is logged and dropped. No client is called and
        ' OnReaderStreamConnected is not raised.
        If rData Is Nothing Then
            WriteLog("Error Empty Reader Data in ReaderStreamConnected", LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
            Return
        End If
        WriteLog("ReaderStreamConnected: " & rData.name & "-" & rData.guid, LOG_TYPE.DEBUG, LOG_SOURCE.SERVICE)
        For Each cbPair As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
            Try
                cbPair.Value.ReaderStreamConnected(rData)
            Catch ex As Exception
            End Try
        Next
        RaiseEvent OnReaderStreamConnected(rData)
    End Sub
#End Region

End Class
