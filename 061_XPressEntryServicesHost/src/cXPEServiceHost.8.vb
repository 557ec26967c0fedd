Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports XPressEntry
Imports XPressEntry.modGeneral
Imports XPressEntry.cXPEServiceHost
Imports Ralvaria.Utilities
Imports Ralvaria.DatabaseSync
Imports Ralvaria.RFID.modRFID
Imports Ralvaria.Alerts
Imports System.Data.SQLite

Partial Class cXPEServiceHost
    Implements IXPressEntryAPI
    Implements IXPressEntryAPICallbacks
    Implements IXPressEntryCommonAPI


#Region "XPressEntryCallBackAPI"

    Public Sub UnsubscribeClient() Implements IXPressEntryAPI.UnsubscribeClient
        If Environment.UserInteractive Then Console.WriteLine(Now.ToLongTimeString & " UnsubscribeClient")
        Dim oConnection As IXPressEntryAPICallbacks = OperationContext.Current.GetCallbackChannel(Of IXPressEntryAPICallbacks)()
        WriteLog("Unsubscribing Client: " & CStr(oConnection.GetHashCode()), Logging.LOG_TYPE.DATABASE, Logging.LOG_SOURCE.DESKTOP)
        ' The callback channel is closed before the caller's identity is read. A failure reading
        ' the identity is logged and does not undo the unsubscribe.
        CloseThisChannelCallbacks(oConnection)
        Dim sLoggedIn As String = ""

        Try : sLoggedIn = OperationContext.Current.ServiceSecurityContext.PrimaryIdentity.Name
        Catch ex As Exception
            AddToAppSpecificDatabaseLog("Error Clearing Logged in user: '" & sLoggedIn & "'", Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.DESKTOP)
        End Try
    End Sub
    ''' <summary>
    ''' A failed DeserializeHash reloads every setting from the database and restarts no server or
    ''' timer. Only a successful one applies the sent values and restarts what the changed keys
    ''' touch. Both paths then refresh Twilio, the alert queue, email alerts, RFID and the
    ''' saved-settings broadcast.
    ''' </summary>
    Public Sub XPESettingsUpdated(proSettings As cSettingsVariables) Implements IXPressEntryAPI.XPESettingsUpdated, IXPressEntryCommonAPI.SettingsUpdated
        WriteLog("XPESettingsUpdated Called", Logging.LOG_TYPE.DATABASE, Logging.LOG_SOURCE.DESKTOP)
        Dim sHash As String = ""
        Dim HashChangeSuccess As Boolean = proSettings.DeserializeHash(sHash)
        Dim dbCon As New cDb(g_sConn, cDb.GetDbConnNameType(g_iConnType))
        If HashChangeSuccess = False Then
            g_Settings = New cProgramSettings(dbCon)
        Else
            g_Settings = New cProgramSettings(dbCon, proSettings)
            ' A change to UseLegacyHTTPServer restarts all three servers. XPressEntryServerPort
            ' restarts both the legacy and the WebSocket server. SSLCertThumbprint and
            ' AllowHTTPWhileSSL restart both the WebSocket and the HTTPS server.
            Dim bLegacyHTTPSettingChanged = proSettings.GetChangedSettings.ContainsKey("XPressEntryServerPort") OrElse proSettings.GetChangedSettings.ContainsKey("UseLegacyHTTPServer")
            Dim bHTTPSvrSettingChanged = proSettings.GetChangedSettings.ContainsKey("XPressEntryServerSSLPort") OrElse proSettings.GetChangedSettings.ContainsKey("XPressEntryServerPort") OrElse
                proSettings.GetChangedSettings.ContainsKey("WebSocketSSL") OrElse proSettings.GetChangedSettings.ContainsKey("SSLCertThumbprint") OrElse proSettings.GetChangedSettings.ContainsKey("AllowHTTPWhileSSL") OrElse proSettings.GetChangedSettings.ContainsKey("UseLegacyHTTPServer")
            Dim bHTTPSSettingChanged = proSettings.GetChangedSettings.ContainsKey("XPressEntryServerSSLPort") OrElse proSettings.GetChangedSettings.ContainsKey("SSLEnabled") OrElse proSettings.GetChangedSettings.ContainsKey("SSLCertThumbprint") OrElse proSettings.GetChangedSettings.ContainsKey("AllowHTTPWhileSSL") OrElse proSettings.GetChangedSettings.ContainsKey("UseLegacyHTTPServer")
            Dim bHTTPCacheSettingChanged = proSettings.GetChangedSettings.ContainsKey("UserFieldsNotToSync") OrElse proSettings.GetChangedSettings.ContainsKey("Limit")
            Dim bHTTPCacheTimerSettingChanged = proSettings.GetChangedSettings.ContainsKey("HTTPCacheAgeLimit")
            Dim bAutoCheckOutTimerSettingChanged = proSettings.GetChangedSettings.ContainsKey("AutoExitCheckInSeconds")
            Dim bLogTimerSettingChanged = proSettings.GetChangedSettings.ContainsKey("ILogPurgeMinutes")
            Dim bLetsEncryptTimerSettingChanged = proSettings.GetChangedSettings.ContainsKey("LetsEncryptCertRenewalPeriod")
            Dim bUserAccessCountTimerSettingChanged = proSettings.GetChangedSettings.ContainsKey("BEnableUserAccessCountReset") OrElse proSettings.GetChangedSettings.ContainsKey("IUserAccessCountResetTimer")
            ' Each server restart has its own Try, so a failure on one still lets the others and
            ' the timers below be updated. The failure is only logged, and that server may stay
            ' stopped until the service restarts.
            Try
                If bLegacyHTTPSettingChanged Then
                    StopTCPIPServer()
                    StartTCPIPServer()
                End If
            Catch ex As Exception
                WriteLog("Error While Setting Legacy HTTP Port. Restart Service" & vbCrLf & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.DESKTOP)
            End Try
            Try
                If bHTTPSvrSettingChanged Then
                    StopWebSocketServer()
                    StartWebSocketServer()
                End If
            Catch ex As Exception
                WriteLog("Error While Setting Websocket Port. Restart Service" & vbCrLf & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.DESKTOP)
            End Try
            Try
                If bHTTPSSettingChanged Then
                    StopHTTPSServer()
                    StartHTTPSServer()
                End If
            Catch ex As Exception
                WriteLog("Error While Setting HTTPS Port. Restart Service" & vbCrLf & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.DESKTOP)
            End Try
            ' These timer updates are outside any Try. An exception here leaves the method before
            ' the alert, email and RFID settings below are applied.
            If bAutoCheckOutTimerSettingChanged Then StartAutoExitProcesser()
            If bLogTimerSettingChanged Then SetLogLimitsTimer()
            If bLetsEncryptTimerSettingChanged Then StartLetsEncryptRenewalTimer(False)
            If bHTTPCacheSettingChanged Then XPressEntryHTTPAPI.ClearHttpServiceCache()
            If bHTTPCacheTimerSettingChanged Then XPressEntryHTTPAPI.SetCacheTimer()
            If bUserAccessCountTimerSettingChanged Then SetUserAccessCountResetTimer()
        End If
        EnableOrUpdateTwilioManager()
        EnableOrUpdateAlertQueueManager(dbCon)
        cEmailAlertQueue.UpdateAlertsSettings(g_Settings.MaxTimeToHoldEmail, g_Settings.SendEmailIfNotSeen)


        ' RFID settings are pushed only when the RFID component exists. Otherwise they apply the
        ' next time it is created from g_Settings.
        If g_cXPERFID IsNot Nothing Then
            g_cXPERFID.UpdateRFIDSettings(g_Settings.RFIDDownloadInterval, g_Settings.RFIDDTrendIntervalms, g_Settings.RFIDTrendPercentageThreshold, g_Settings.RFIDTrendThresholdMinScans, g_Settings.RfidSmoothingCoefficient, g_Settings.RFIDEvaluationInterval, g_Settings.RFIDNullValuesToAverageScans, g_Settings.RFIDRequireActivityFromEntryAndExit, g_Settings.RFIDNullValuesToTrim, g_Settings.RFIDEvaluationMethod, g_Settings.RFIDDebug)
        End If

        SettingsSaved(g_Settings.AllVariables)
    End Sub
    Public Sub ServerActivityData(lActivityData As List(Of Ralvaria.Models.ActivityData)) Implements IXPressEntryAPI.ServerActivityData
        WriteLog("ServerActivityData Called", Logging.LOG_TYPE.DATABASE, Logging.LOG_SOURCE.DESKTOP)
        ActivityCreatedCallback(lActivityData)
    End Sub
    Public Sub XPEUDFsUpdated(lUDFs As List(Of Ralvaria.Models.UDFData)) Implements IXPressEntryAPI.XPEUDFsUpdated
        WriteLog("XPEUDFsUpdated Called", Logging.LOG_TYPE.DATABASE, Logging.LOG_SOURCE.DESKTOP)
        UDFsUpdated(lUDFs)
    End Sub
    Public Sub UsersHistoryClicked(sfilter As String) Implements IXPressEntryAPI.UsersHistoryClicked
        WriteLog("UsersHistoryClicked Called", Logging.LOG_TYPE.DATABASE, Logging.LOG_SOURCE.DESKTOP)
        ' Each client call is wrapped in an empty Catch so one failed callback channel cannot stop
        ' the broadcast. A failing client is not removed from connectedClients here.
        For Each Connection In connectedClients.Values
            Try
                Connection.Value.OnUserHistoryClicked(sfilter)
            Catch ex As Exception
            End Try
        Next
        ' The in-process event is raised only after every client has been called.
        RaiseEvent OnUserHistoryClicked(sfilter)
    End Sub
    Public Sub ShowErrorMessage(smsg As String) Implements IXPressEntryAPI.ShowErrorMessage
        Dim oConnection As IXPressEntryAPICallbacks = Nothing
        Try
            If OperationContext.Current IsNot Nothing Then
                oConnection = OperationContext.Current.GetCallbackChannel(Of IXPressEntryAPICallbacks)()
            End If
            ' When there is no current operation context, this call throws and the Catch below
            ' logs it.
            oConnection.OnShowErrorMessage(smsg)
        Catch ex As Exception
            WriteLog("Error during Show Error Message Pop Up! " & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.SYSTEM)
        End Try
    End Sub
    Public Sub UpdateCachedVersionsResponse() Implements IXPressEntryAPI.UpdateCachedVersionsResponse, IXPressEntryCommonAPI.UpdateCachedVersionsResponse
        CachedVersionsHandler.UpdateCachedVersionsResponse()
    End Sub
    Public Sub RunStartupImportIfRequired() Implements IXPressEntryAPI.RunStartupImportIfRequired, IXPressEntryCommonAPI.RunStartupImportIfRequired
        RunStartupImportsOnFrontEndLoad()
    End Sub
    ''' <summary>
    ''' Returns Nothing when neither server is running or reports any stream. HTTP-server streams
    ''' come first, then WebSocket streams. Only the WebSocket entries get their reader_status
    ''' refreshed from the status manager.
    ''' </summary>
    Public Function GetConnectedReaderStreams() As List(Of Ralvaria.Models.ReaderData) Implements IXPressEntryAPI.GetConnectedReaderStreams
        Dim lReaders As List(Of Ralvaria.Models.ReaderData)
        lReaders = Nothing
        If cHTTPServer IsNot Nothing Then
            lReaders = cHTTPServer.GetConnectedReaderStreams
        End If

        If oXPEWebSocketServer IsNot Nothing Then
            Dim lReadersWebSocket = oXPEWebSocketServer.GetConnectedReaderStreams
            If lReadersWebSocket IsNot Nothing Then
                For Each r In lReadersWebSocket
                    If oReaderStatusManager IsNot Nothing Then
                        r.reader_status = oReaderStatusManager.GetReaderStatus(r.id)
                    End If
                Next
                If lReaders Is Nothing Then lReaders = New List(Of Ralvaria.Models.ReaderData)
                lReaders.AddRange(lReadersWebSocket)
            End If
        End If
        Return lReaders
    End Function
    Public Sub LoggedEventCallbackToClients(DMGuid As Guid, sEvent As String, lvl As Logging.LOG_TYPE) Implements IXPressEntryCommonAPI.DataManagerLoggedEvent
        For Each Connection In connectedClients.Values
            Try
                Connection.Value.DataManagerLoggedEvent(DMGuid, sEvent, lvl)
            Catch ex As Exception
            End Try
        Next
    End Sub
    Public Sub DataManagerLoggedEvent(DMGuid As Guid, sEvent As String, lvl As Logging.LOG_TYPE) Implements IXPressEntryCommonAPI.DataManagerLoggedEvent2
        ' LOG_TYPE values are compared as numbers, and an event is logged and forwarded only up to
        ' the DataManager log level. The alert below is raised for every ERR event whenever
        ' alerting is enabled, even when the log level filters it out.
        If g_Settings.LogLevelDataManager >= lvl Then
            WriteLog(IIf(g_Settings.IncludeGUIDINDataManagerLog, DMGuid.ToString & " : ", "") & sEvent, lvl, Logging.LOG_SOURCE.DATA_MANAGER)
            LoggedEventCallbackToClients(DMGuid, sEvent, lvl)
        End If
        If lvl = Logging.LOG_TYPE.ERROR AndAlso g_Settings.AlertTypeOnDataManagerError <> 0 Then modAlerts.AddNewAlert("DataManager Error", sEvent, "XPressEntry DataManager", modAlerts.ALERT_SOURCE_TYPES.XPressEntry, False, -1)
    End Sub
    Public Sub LetsEncryptCallbackToClients(sEvent As String, lvl As Logging.LOG_TYPE) Implements IXPressEntryCommonAPI.LetsEncryptLoggedEvent
        For Each Connection In connectedClients.Values
            Try
                Connection.Value.LetsEncryptLoggedEvent(sEvent, lvl)
            Catch ex As Exception
            End Try
        Next
    End Sub
    Public Sub LetsEncryptLoggedEvent(sEvent As String, lvl As Logging.LOG_TYPE) Implements IXPressEntryCommonAPI.LetsEncryptLoggedEventService
        ' Let's Encrypt events use the DataManager log level for the local log, but clients always
        ' receive them whatever the level.
        If g_Settings.LogLevelDataManager >= lvl Then
            WriteLog("Let's Encrypt: " & sEvent, lvl, Logging.LOG_SOURCE.DESKTOP)
        End If
        LetsEncryptCallbackToClients(sEvent, lvl)
    End Sub
    Public Sub ZoneOccupanciesChanged() Implements IXPressEntryAPI.ZoneOccupanciesChanged
        WriteLog("ZoneOccupanciesChangedHandler()", Logging.LOG_TYPE.DATABASE, Logging.LOG_SOURCE.DATA_MANAGER)
        For Each Connection In connectedClients.Values
            Try
                Connection.Value.ZoneOccupanciesChanged()
            Catch ex As Exception
            End Try
        Next
        ' Occupancy changes alter the cached versions response, so it is rebuilt after clients are
        ' told.
        UpdateCachedVersionsResponse()
    End Sub
    Public Sub UpdateUIFromRFIDReaderChanges(iConnectionStatus As Integer, localId As Integer) Implements IXPressEntryAPI.UpdateUIFromRFIDReaderChanges
        ' Any status other than the three listed leaves the log text empty. Clients still receive
        ' the raw integer.
        Dim iStatus = ""
        Select Case iConnectionStatus
            Case ConnectionStatus.DISABLED
                iStatus = "Disabled"
            Case ConnectionStatus.Try_Connect
                iStatus = "Trying to Connect"
            Case ConnectionStatus.CONNECTED
                iStatus = "Connected"
        End Select
        WriteLog("UpdateUiFromDownloadLists(" & iStatus & "," & localId & ")", Logging.LOG_TYPE.DATABASE, Logging.LOG_SOURCE.RFID)
        For Each Connection In connectedClients.Values
            Try
                Connection.Value.UpdateUIFromRFIDReaderChanges(iConnectionStatus, localId)
            Catch ex As Exception
            End Try
        Next
    End Sub
    Public Sub UpdateUIActuateRelay(iRFIDReaderID As Integer, bSuccess As Boolean, bOn As Boolean, iPort As Integer, sErr As String) Implements IXPressEntryAPI.UpdateUIActuateRelay
        WriteLog("UpdateUiActuateRelay:ReaderId:" & iRFIDReaderID & " Success:" & bSuccess & IIf(bOn = True, " Relay ON", " Relay OFF") & " Antenna Port:" & iPort & " Error:" & IIf(sErr = "", "None", sErr), Logging.LOG_TYPE.DATABASE, Logging.LOG_SOURCE.RFID)
        For Each Connection In connectedClients.Values
            Try
                Connection.Value.UpdateUIActuateRelay(iRFIDReaderID, bSuccess, bOn, iPort, sErr)
            Catch ex As Exception
            End Try
        Next
    End Sub
    Private Sub AllListsRequestMadeHandler(iReaderID As Integer, sListName As String, sClientEndpoint As String)
        ' Does nothing if the reader status manager has not been created.
        If oReaderStatusManager IsNot Nothing Then oReaderStatusManager.ReaderStatusChanged(iReaderID, sListName, sClientEndpoint)
    End Sub
    Public Sub ServerLogActivity(lstLM As List(Of Logging.LogEntry)) Implements IXPressEntryAPI.ServerLogActivity
        For Each Connection In connectedClients.Values
            Try
                Connection.Value.ServerLogActivity(lstLM)
            Catch ex As Exception
            End Try
        Next

    End Sub
    Public Sub UpdateUiFromFreedomBoardUpdated(iRFID As Integer, iBadges As Integer, iBadgeLength As Integer, iCurrentINdex As Integer) Implements IXPressEntryAPI.UpdateUiFromFreedomBoardUpdated
        For Each Connection In connectedClients.Values
            Try
                Connection.Value.UpdateUiFromFreedomBoardUpdated(iRFID, iBadges, iBadgeLength, iCurrentINdex)
            Catch ex As Exception
            End Try
        Next

    End Sub
    Public Sub AlertEvents(lstAlerts As List(Of Ralvaria.Models.AlertData), iQueueCount As Integer) Implements IXPressEntryAPICallbacks.AlertEvents, IXPressEntryAPI.AlertEvents
        For Each Connection In connectedClients.Values
            Try
                Connection.Value.AlertEvents(lstAlerts, iQueueCount)
            Catch ex As Exception
            End Try
        Next
        RaiseEvent OnAlertEvents(lstAlerts, iQueueCount)
    End Sub
    Public Sub ReaderStreamConnected(rData As Ralvaria.Models.ReaderData) Implements IXPressEntryAPI.ReaderStreamConnected
        ' A null reader is only logged. Neither the status manager nor the clients nor the local
        ' event hear of it.
        If rData Is Nothing Then
            WriteLog("Error Empty Reader Data in ReaderStreamConnected", Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.DESKTOP)
            Exit Sub
        End If
        ' The status manager is marked connected before clients are told, so a client that queries
        ' the status on this call sees the new state.
        If oReaderStatusManager IsNot Nothing Then oReaderStatusManager.ReaderConnected(rData.id, True, Nothing)
        WriteLog("ReaderStreamConnected: " & rData.name & "-" & rData.guid, Logging.LOG_TYPE.DATABASE, Logging.LOG_SOURCE.DESKTOP)
        For Each Connection In connectedClients.Values
            Try
                ' Each client is called on its own task, so a slow or dead client does not hold up
                ' the others or this caller. Delivery order is not fixed, and the local event
                ' below may fire before any client has received the call. The outer Try only
                ' covers scheduling the task.
                Task.Run(Sub()
                             Try
                                 Connection.Value.ReaderStreamConnected(rData)
                             Catch ex As Exception
                             End Try
                         End Sub)
            Catch ex As Exception
            End Try
        Next
        RaiseEvent OnReaderStreamConnected(rData)
    End Sub
    Public Sub ReaderStreamDisconnected(rData As Ralvaria.Models.ReaderData) Implements IXPressEntryAPI.ReaderStreamDisconnected
        If rData Is Nothing Then
            WriteLog("Error Empty Reader Data in ReaderStreamDisconnected", Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.DESKTOP)
            Exit Sub
        End If
        ' The reader is marked disconnected before the broadcast, for the same reason as in
        ' ReaderStreamConnected.
        If oReaderStatusManager IsNot Nothing Then oReaderStatusManager.ReaderConnected(rData.id, False, Nothing)

        WriteLog("ReaderStreamDisconnected: " & rData.name & "-" & rData.guid, Logging.LOG_TYPE.DATABASE, Logging.LOG_SOURCE.DESKTOP)
        For Each oConnection In connectedClients.Values
            Try
                Task.Run(Sub()
                             Try
                                 oConnection.Value.ReaderStreamDisconnected(rData)
                             Catch ex As Exception
                             End Try
                         End Sub)
            Catch ex As Exception
            End Try
        Next
        ' The connected-status update runs in the background on modRFID.g_cXPERFID, the
        ' module-level instance, not the shared g_cXPERFID field of this class.
        Task.Run(Sub() modRFID.g_cXPERFID.UpdateConnectedStatus(rData.serial_number))
        RaiseEvent OnReaderStreamDisconnected(rData)
    End Sub
    Public Sub ReaderDoorChanged(r As Ralvaria.Models.ReaderData) Implements IXPressEntryAPI.ReaderDoorChanged
        Dim sReader = ""
        If r IsNot Nothing Then
            ' The WebSocket server's copy of the stream is updated before the broadcast, so later
            ' GetConnectedReaderStreams calls reflect the new door state. A null reader is ignored
            ' without a log entry.
            If oXPEWebSocketServer IsNot Nothing Then oXPEWebSocketServer.UpdateReaderStreamData(r)
            sReader = r.name

            WriteLog("ReaderDoorChanged: " & sReader, Logging.LOG_TYPE.DATABASE, Logging.LOG_SOURCE.DESKTOP)
            For Each oConnection In connectedClients.Values
                Try
                    oConnection.Value.ReaderDoorChanged(r)
                Catch ex As Exception
                End Try
            Next
            RaiseEvent OnReaderDoorChanged(r)
        End If
    End Sub

    Public Sub ReaderStatusChanged(lst As List(Of Ralvaria.Models.ReaderStatusData)) Implements IXPressEntryAPI.ReaderStatusChanged
        ' A null list is dropped silently. An empty list is still forwarded.
        If lst IsNot Nothing Then
            For Each oConnection In connectedClients.Values
                Try
                    oConnection.Value.ReaderStatusChanged(lst)
                Catch ex As Exception
                End Try
            Next
            RaiseEvent OnReaderStatusChanged(lst)
        End If
    End Sub
    Public Sub ReaderSetupOccurred(rdr As Ralvaria.Models.ReaderData) Implements IXPressEntryAPI.ReaderSetupOccurred
        For Each Connection In connectedClients.Values
            Try
                Connection.Value.ReaderSetupOccurred(rdr)
            Catch ex As Exception
            End Try
        Next
        RaiseEvent OnReaderSetupOccurred(rdr)
        ' Reader setup changes the cached versions response, so it is rebuilt after the broadcast
        ' and local event.
        UpdateCachedVersionsResponse()
    End Sub
#End Region
End Class
