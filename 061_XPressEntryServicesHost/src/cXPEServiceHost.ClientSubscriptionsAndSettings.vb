' Registers clients on duplex callback channels, applies settings that a client pushes, and
' handles log events from a data manager. SubscribeClient enforces the licensed client limit,
' stores the caller's callback in connectedClients keyed by its hash code, and hooks the channel's
' Closed and Faulted events so that ChannelClosed, ChannelFaulted and UnsubscribeClient all reach
' CloseThisChannelCallbacks. XPESettingsUpdated rebuilds g_Settings, restarts only the servers and
' timers whose setting keys changed, then updates the shared alert, email and RFID settings.
' DataManagerLoggedEvent filters by level, raises an alert on errors and relays every event to
' clients.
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

Public Partial Class cXPEServiceHost
    Implements IXPressEntryAPI
    Implements IXPressEntryAPICallbacks
    Implements IXPressEntryCommonAPI

#Region "IXPressEntryAPI.vb"
    'Implements IXPressEntryAPI
    'Below are the functions available for the client to call
    Public Sub SubscribeClient(sName As String) Implements IXPressEntryAPI.SubscribeClient
        ' Without message security (Mono's net.tcp) the login of the call's header is checked as the session's
        ' first call: a refusal thrown here reaches the client as a fault.
        If OperationContext.Current.IncomingMessageProperties.Security Is Nothing Then m_ServiceAuth.ValidateCallHeader()
        ' A limit of zero or less means no limit. With a limit of 5 and 5 clients already
        ' connected, 5 + 1 > 5, so the sixth subscriber gets this exception and is never added.
        If modXPressEntryLicense.g_iMaxNumberClients > 0 Then
            If connectedClients.Count + 1 > modXPressEntryLicense.g_iMaxNumberClients Then
                Throw New Exception("Too Many Connections")
            End If
        End If
        Dim icallback = OperationContext.Current.GetCallbackChannel(Of IXPressEntryAPICallbacks)
        Dim sIP As String = ""

        Dim oOperationContext = OperationContext.Current
        Dim messageProperties = oOperationContext.IncomingMessageProperties
        ' The indexer yields Nothing when the property is absent, so the cast and the
        ' null-conditional below need no separate check.
        Dim endpointProperty = CType(messageProperties(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)
        sIP = " " & endpointProperty?.Address ' Mono's net.tcp gives no remote endpoint property

        Dim callBackPair As New KeyValuePair(Of String, IXPressEntryAPICallbacks)(sName & sIP, icallback)

        WriteLog("Subscribing Client: " & icallback.GetHashCode() & " " & sName, LOG_TYPE.DEBUG, LOG_SOURCE.SERVICE)
        ' TryAdd returns False without error when the hash code is already present, so a repeated
        ' subscribe on the same channel keeps the first entry while the count below is still
        ' broadcast.
        connectedClients.TryAdd(icallback.GetHashCode(), callBackPair)

        ' The callback proxy is also the channel object, so its lifetime events can be hooked
        ' here.
        Dim ioN As ICommunicationObject = CType(icallback, ICommunicationObject)
        AddHandler ioN.Closed, AddressOf ChannelClosed
        AddHandler ioN.Faulted, AddressOf ChannelFaulted

        ' Runs after the add, so the broadcast count includes the new client.
        BroadcastNumberConnectedChannels()

        ' A failure reading the global is only logged; the subscription already made stays in
        ' place.
        Try
            'Makes sure the client can log errors
            Dim deb = g_ExternalDataManager
        Catch ex As Exception
            WriteLog("Error During SubscribeClient: " & GetExceptionText(ex), LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        End Try
    End Sub

    ''' <summary>
    ''' Both channel events and UnsubscribeClient go through the same cleanup. The console line
    ''' appears only when running interactively, not as a service.
    ''' </summary>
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
        ' Passes the callback itself, which is the same object the Closed and Faulted events hand
        ' over as sender.
        CloseThisChannelCallbacks(icallback)
        Dim sMsg As String = ""
        Try
            ' If there is no security context or identity, the failure goes to the database log
            ' with sMsg still empty.
            sMsg = OperationContext.Current.ServiceSecurityContext.PrimaryIdentity.Name
        Catch ex As Exception
            AddToAppSpecificDatabaseLog("Error Clearing Logged in user: '" & sMsg & "'", LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        End Try
    End Sub

    Public Sub XPESettingsUpdated(proSettings As cSettingsVariables) Implements IXPressEntryAPI.XPESettingsUpdated, IXPressEntryCommonAPI.SettingsUpdated
        WriteLog("XPESettingsUpdated Called", LOG_TYPE.DEBUG, LOG_SOURCE.SERVICE)
        Dim sErr As String = ""
        ' DeserializeHash decides the path. On failure, settings are reloaded from the database
        ' alone and none of the restart checks below run, but the updates after End If still run.
        Dim bok As Boolean = proSettings.DeserializeHash(sErr)
        Dim db As cDb = New cDb(g_sConn, cDb.GetDbConnNameType(g_iConnType))
        If bok = False Then
            g_Settings = New cProgramSettings(db)
        Else
            g_Settings = New cProgramSettings(db, proSettings)

            ' Each flag tests the keys reported by GetChangedSettings. Changing only
            ' XPressEntryServerPort sets this flag and the WebSocket flag but not the HTTPS one,
            ' so the legacy TCP and WebSocket servers restart while HTTPS keeps running.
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

            ' Each restart has its own Try, so a failure in one server does not stop the others
            ' from restarting. The operator is told through the log to restart the service.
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

            ' These timer and cache updates have no Try, so an exception here ends the call and
            ' skips the shared updates after End If.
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

        ' Runs on both paths, using whichever g_Settings was just built.
        EnableOrUpdateTwilioManager()
        EnableOrUpdateAlertQueueManager(db)
        cEmailAlertQueue.UpdateAlertsSettings(g_Settings.MaxTimeToHoldEmail, g_Settings.SendEmailIfNotSeen)
        ' RFID settings are pushed only when an RFID instance exists. Otherwise the new values are
        ' simply held in g_Settings.
        If g_cXPERFID IsNot Nothing Then
            g_cXPERFID.UpdateRFIDSettings(g_Settings.RFIDDownloadInterval, g_Settings.RFIDDTrendIntervalms, g_Settings.RFIDTrendPercentageThreshold, g_Settings.RFIDTrendThresholdMinScans, g_Settings.RfidSmoothingCoefficient, g_Settings.RFIDEvaluationInterval, g_Settings.RFIDNullValuesToAverageScans, g_Settings.RFIDRequireActivityFromEntryAndExit, g_Settings.RFIDNullValuesToTrim, g_Settings.RFIDEvaluationMethod, g_Settings.RFIDDebug)
        End If


        ' Called last, with the full variable set of the rebuilt settings.
        Me.SettingsSaved(g_Settings.AllVariables)
    End Sub


#End Region

#Region "IXPressEntryAPICallbacks.vb"
    Public Sub DataManagerLoggedEvent(DMGuid As Guid, sEvent As String, lvl As LOG_TYPE) Implements IXPressEntryAPICallbacks.DataManagerLoggedEvent, IXPressEntryCommonAPI.DataManagerLoggedEvent2
        ' The event is written only when the configured data-manager level is at least lvl,
        ' compared as enum values.
        If g_Settings.LogLevelDataManager >= lvl Then
            ' The GUID prefix is optional, so one setting controls whether lines from different
            ' data managers can be told apart.
            WriteLog(IIf(g_Settings.IncludeGUIDINDataManagerLog, DMGuid.ToString & " : ", "") & sEvent, lvl, LOG_SOURCE.DATA_MANAGER)
        End If
        If lvl = LOG_TYPE.ERROR Then
            ' An alert type of -1 turns off alerts for data-manager errors; any other value raises
            ' one for each error event.
            If g_Settings.AlertTypeOnDataManagerError <> -1 Then
                AddNewAlert("DataManager Error", sEvent, "XPressEntry DataManager", ALERT_SOURCE_TYPES.DATAMANAGER_ERROR)
            End If
        End If
        ' Relayed to clients whatever the log-level filter above decided.
        LoggedEventCallbackToClients(DMGuid, sEvent, lvl)
    End Sub


#End Region

End Class
