' Receives notifications from the desktop front end, the data manager and the RFID layer, and
' passes each one on to every callback channel held in connectedClients. Each client call sits in
' its own empty Try/Catch, so one failing client never stops delivery to the rest. Many handlers
' then raise a matching local event, and some also refresh the cached versions response after
' broadcasting. Reader connect and disconnect notices also update oReaderStatusManager, and
' GetConnectedReaderStreams merges the reader lists held by the HTTP and web socket servers.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports XPressEntry
Imports XPressEntry.modGeneral
Imports XPressEntry.cXPEServiceHost
Imports Ralvaria.Utilities
Imports Ralvaria.DatabaseSync
Imports Ralvaria.RFID.modRFID
Imports Ralvaria.RFID
Imports Ralvaria.Alerts
Imports System.Data.SQLite

Partial Class cXPEServiceHost
    Implements IXPressEntryAPI
    Implements IXPressEntryAPICallbacks
    Implements IXPressEntryCommonAPI


#Region "XPressEntryCallBackAPI"

    ''' <summary>
    ''' The activity list is not broadcast here; after logging, it goes straight to
    ''' ActivityCreatedCallback.
    ''' </summary>
    Public Sub ServerActivityData(lActivityData As List(Of Ralvaria.Models.ActivityData)) Implements IXPressEntryAPI.ServerActivityData
        WriteLog("ServerActivityData Called", Logging.LOG_TYPE.DATABASE, Logging.LOG_SOURCE.DESKTOP)
        ActivityCreatedCallback(lActivityData)
    End Sub
    Public Sub XPEUDFsUpdated(lUDFs As List(Of Ralvaria.Models.UDFData)) Implements IXPressEntryAPI.XPEUDFsUpdated
        WriteLog("XPEUDFsUpdated Called", Logging.LOG_TYPE.DATABASE, Logging.LOG_SOURCE.DESKTOP)
        UDFsUpdated(lUDFs)
    End Sub
    ''' <summary>
    ''' Clients are notified before the local event is raised, so local handlers run only after
    ''' every client call has returned or failed.
    ''' </summary>
    Public Sub UsersHistoryClicked(sfilter As String) Implements IXPressEntryAPI.UsersHistoryClicked
        WriteLog("UsersHistoryClicked Called", Logging.LOG_TYPE.DATABASE, Logging.LOG_SOURCE.DESKTOP)
        For Each Connection In connectedClients.Values
            Try
                Connection.Value.OnUserHistoryClicked(sfilter)
            Catch ex As Exception
            End Try
        Next
        RaiseEvent OnUserHistoryClicked(sfilter)
    End Sub
    ''' <summary>
    ''' Only the channel of the client making the current call is notified, not all connected
    ''' clients. Outside an operation context oConnection stays Nothing, and the resulting exception
    ''' is caught and logged below.
    ''' </summary>
    Public Sub ShowErrorMessage(smsg As String) Implements IXPressEntryAPI.ShowErrorMessage
        Dim oConnection As IXPressEntryAPICallbacks = Nothing
        Try
            If OperationContext.Current IsNot Nothing Then
                oConnection = OperationContext.Current.GetCallbackChannel(Of IXPressEntryAPICallbacks)()
            End If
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
    ''' Combines the readers from both servers, with HTTP readers first and web socket readers
    ''' appended. For example, 2 HTTP readers and 3 web socket readers return a list of 5. The
    ''' result is Nothing when neither server exists or neither has a list.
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
                    ' Only web socket readers get their status overwritten from the status
                    ' manager; HTTP readers keep whatever status their server reported.
                    If oReaderStatusManager IsNot Nothing Then
                        r.reader_status = oReaderStatusManager.GetReaderStatus(r.id)
                    End If
                Next
                ' The list is created here because the HTTP server may be absent or may have
                ' returned Nothing.
                If lReaders Is Nothing Then lReaders = New List(Of Ralvaria.Models.ReaderData)
                lReaders.AddRange(lReadersWebSocket)
            End If
        End If
        Return lReaders
    End Function
    Public Sub LoggedEventCallbackToClients(DMGuid As Guid, sEvent As String, lvl As Logging.LOG_TYPE) Implements IXPressEntryAPICallbacks.LoggedEventCallbackToClients
        For Each Connection In connectedClients.Values
            Try
                Connection.Value.DataManagerLoggedEvent(DMGuid, sEvent, lvl)
            Catch ex As Exception
            End Try
        Next
    End Sub
    Public Sub LetsEncryptCallbackToClients(sEvent As String, lvl As Logging.LOG_TYPE) Implements IXPressEntryAPICallbacks.LetsEncryptCallbackToClients
        For Each Connection In connectedClients.Values
            Try
                Connection.Value.LetsEncryptLoggedEvent(sEvent, lvl)
            Catch ex As Exception
            End Try
        Next
    End Sub
    ''' <summary>
    ''' The log line is written only when LogLevelDataManager is at least lvl. The broadcast to
    ''' clients happens regardless of that setting.
    ''' </summary>
    Public Sub LetsEncryptLoggedEvent(sEvent As String, lvl As Logging.LOG_TYPE) Implements IXPressEntryCommonAPI.LetsEncryptLoggedEventService, IXPressEntryAPICallbacks.LetsEncryptLoggedEvent
        If g_Settings.LogLevelDataManager >= lvl Then
            WriteLog("Let's Encrypt: " & sEvent, lvl, Logging.LOG_SOURCE.DESKTOP)
        End If
        LetsEncryptCallbackToClients(sEvent, lvl)
    End Sub
    ''' <summary>
    ''' Clients are told first, then the cached versions response is refreshed, so both clients and
    ''' cached readers see the change.
    ''' </summary>
    Public Sub ZoneOccupanciesChanged() Implements IXPressEntryAPICallbacks.ZoneOccupanciesChanged
        WriteLog("ZoneOccupanciesChangedHandler()", Logging.LOG_TYPE.DATABASE, Logging.LOG_SOURCE.DATA_MANAGER)
        For Each Connection In connectedClients.Values
            Try
                Connection.Value.ZoneOccupanciesChanged()
            Catch ex As Exception
            End Try
        Next
        UpdateCachedVersionsResponse()
    End Sub
    Public Sub UpdateUIFromRFIDReaderChanges(iConnectionStatus As Integer, localId As Integer) Implements IXPressEntryAPICallbacks.UpdateUIFromRFIDReaderChanges
        ' iStatus stays an empty string for any status not listed. It is used only in the log
        ' text, while clients receive the raw integer.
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
    Public Sub UpdateUIActuateRelay(iRFIDReaderID As Integer, bSuccess As Boolean, bOn As Boolean, iPort As Integer, sErr As String) Implements IXPressEntryAPICallbacks.UpdateUIActuateRelay
        ' Both IIf branches are always evaluated. Each operand here is a simple string, so that
        ' has no side effect.
        WriteLog("UpdateUiActuateRelay:ReaderId:" & iRFIDReaderID & " Success:" & bSuccess & IIf(bOn = True, " Relay ON", " Relay OFF") & " Antenna Port:" & iPort & " Error:" & IIf(sErr = "", "None", sErr), Logging.LOG_TYPE.DATABASE, Logging.LOG_SOURCE.RFID)
        For Each Connection In connectedClients.Values
            Try
                Connection.Value.UpdateUIActuateRelay(iRFIDReaderID, bSuccess, bOn, iPort, sErr)
            Catch ex As Exception
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Passes list-request details to the status manager. The request is ignored while no status
    ''' manager exists.
    ''' </summary>
    Private Sub AllListsRequestMadeHandler(iReaderID As Integer, sListName As String, sClientEndpoint As String)
        If oReaderStatusManager IsNot Nothing Then oReaderStatusManager.ReaderStatusChanged(iReaderID, sListName, sClientEndpoint)
    End Sub
    ''' <summary>
    ''' Log entries are only forwarded to clients; no local event is raised and nothing is written
    ''' to the log here.
    ''' </summary>
    Public Sub ServerLogActivity(lstLM As List(Of Logging.LogEntry)) Implements IXPressEntryAPICallbacks.ServerLogActivity
        For Each Connection In connectedClients.Values
            Try
                Connection.Value.ServerLogActivity(lstLM)
            Catch ex As Exception
            End Try
        Next

    End Sub
    ''' <summary>
    ''' A pure fan-out with no logging and no local event, so only connected clients see board
    ''' progress.
    ''' </summary>
    Public Sub UpdateUiFromFreedomBoardUpdated(iRFID As Integer, iBadges As Integer, iBadgeLength As Integer, iCurrentINdex As Integer) Implements IXPressEntryAPICallbacks.UpdateUiFromFreedomBoardUpdated
        For Each Connection In connectedClients.Values
            Try
                Connection.Value.UpdateUiFromFreedomBoardUpdated(iRFID, iBadges, iBadgeLength, iCurrentINdex)
            Catch ex As Exception
            End Try
        Next

    End Sub
    ''' <summary>
    ''' Implements both the API and callback interfaces, so alerts from either side follow the same
    ''' path: every client first, then the local event.
    ''' </summary>
    Public Sub AlertEvents(lstAlerts As List(Of Ralvaria.Models.AlertData), iQueueCount As Integer) Implements IXPressEntryAPICallbacks.AlertEvents, IXPressEntryAPI.AlertEvents
        For Each Connection In connectedClients.Values
            Try
                Connection.Value.AlertEvents(lstAlerts, iQueueCount)
            Catch ex As Exception
            End Try
        Next
        RaiseEvent OnAlertEvents(lstAlerts, iQueueCount)
    End Sub
    ''' <summary>
    ''' A Nothing reader is logged and dropped before any state changes. Otherwise the status
    ''' manager records the reader as connected before any client hears of it.
    ''' </summary>
    Public Sub ReaderStreamConnected(rData As Ralvaria.Models.ReaderData) Implements IXPressEntryAPICallbacks.ReaderStreamConnected
        If rData Is Nothing Then
            WriteLog("Error Empty Reader Data in ReaderStreamConnected", Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.DESKTOP)
            Exit Sub
        End If
        If oReaderStatusManager IsNot Nothing Then oReaderStatusManager.ReaderConnected(rData.id, True, Nothing)
        WriteLog("ReaderStreamConnected: " & rData.name & "-" & rData.guid, Logging.LOG_TYPE.DATABASE, Logging.LOG_SOURCE.DESKTOP)
        For Each Connection In connectedClients.Values
            Try
                ' Each client call runs on its own task so a slow callback cannot hold up the
                ' loop. The outer Try only guards scheduling; callback errors are swallowed inside
                ' the task.
                Task.Run(Sub()
                             Try
                                 Connection.Value.ReaderStreamConnected(rData)
                             Catch ex As Exception
                             End Try
                         End Sub)
            Catch ex As Exception
            End Try
        Next
        ' The event is raised without waiting for the client tasks, so local handlers may run
        ' before some clients have been notified.
        RaiseEvent OnReaderStreamConnected(rData)
    End Sub
    Public Sub ReaderStreamDisconnected(rData As Ralvaria.Models.ReaderData) Implements IXPressEntryAPI.ReaderStreamDisconnected, IXPressEntryAPICallbacks.ReaderStreamDisconnected
        If rData Is Nothing Then
            WriteLog("Error Empty Reader Data in ReaderStreamDisconnected", Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.DESKTOP)
            Exit Sub
        End If
        ' Marks the reader as disconnected first, mirroring the connect path.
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
        ' Refreshes the RFID layer's connection state by serial number on a background task.
        ' Neither this nor the client tasks are awaited before the event is raised.
        Task.Run(Sub() modRFID.g_cXPERFID.UpdateConnectedStatus(rData.serial_number))
        RaiseEvent OnReaderStreamDisconnected(rData)
    End Sub
    Public Sub ReaderStatusChanged(lst As List(Of Ralvaria.Models.ReaderStatusData)) Implements IXPressEntryAPICallbacks.ReaderStatusChanged
        ' A Nothing list is ignored entirely: nothing is broadcast and no event is raised.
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
    Public Sub ReaderSetupOccurred(rdr As Ralvaria.Models.ReaderData) Implements IXPressEntryAPI.ReaderSetupOccurred, IXPressEntryAPICallbacks.ReaderSetupOccurred
        ' rdr is not checked for Nothing here, unlike the connect and disconnect handlers, so it
        ' is passed on as given.
        For Each Connection In connectedClients.Values
            Try
                Connection.Value.ReaderSetupOccurred(rdr)
            Catch ex As Exception
            End Try
        Next
        RaiseEvent OnReaderSetupOccurred(rdr)
        ' Runs after the local event, so handlers of OnReaderSetupOccurred still see the cached
        ' response from before the setup.
        UpdateCachedVersionsResponse()
    End Sub
#End Region
End Class
