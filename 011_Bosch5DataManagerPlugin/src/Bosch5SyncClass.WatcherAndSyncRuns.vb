' Runs the background sync loop and the TCP listeners that receive event messages pushed by the
' access engine. SyncThread logs in, optionally starts a listener thread and asks the engine to
' push events to m_sMyIP:m_iEventPort, then repeatedly polls the four request flags and runs the
' matching sync, counting failures and logging in again after them. The listener either accepts
' many connections, each served by a Bosch5ThreadedTCPClient whose callbacks feed
' OnProcessTcpData, or serves one connection at a time in WatcherThread. Both split received text
' into events, map them to activities and raise them to the host. Trouble in the watcher is passed
' through m_bWatcherThreadError, which the sync loop answers by stopping event distribution and
' logging out; the shared client list is guarded by bClientListSync, and the stop flags end both
' loops.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Partial Public Class Bosch5SyncClass


    'Delegates

    Private Sub SyncThread()
        ' The flag is set before login, so StopThread waits on this thread from its first moment;
        ' it is cleared at the end, after logout.
        m_bSyncThreadRunning = True
        Dim sErr As String = "" 'don't need ever, related to W32_ACE workaround as well
        Dim engine As New AccessEngine()
        ' A failed first login skips the whole loop, so the thread logs the error and ends without
        ' retrying; only logins after a first success are retried below.
        Dim bSuccess As Boolean = tryLogin(sErr, engine)
        If Not bSuccess Then
            RaiseloggedEvent("Failed to login: " + sErr + vbCrLf + "Please check your settings, press Save settings to try again.", Logging.LOG_TYPE.ERROR)
        Else
            Dim bSaveEventsStarted As Boolean = False
            If m_bActivitiesFromDM Then
                Try
                    ' The listener thread is started before the engine is asked to push events to
                    ' m_sMyIP:m_iEventPort.
                    StartThreadToWaitForTcpMessages()
                    ' CInt throws OverflowException when m_lLastEvent exceeds Integer.MaxValue,
                    ' and CUInt throws for a negative value; either is caught below, logged, and
                    ' stops the listener loop.
                    Dim iLastEvent As Integer = CInt(m_lLastEvent)
                    RaiseloggedEvent("Calling StartEventMessageDistribution for Log #" & iLastEvent & " on " & m_sMyIP & ":" & m_iEventPort.ToString, Logging.LOG_TYPE.DEBUG)
                    Dim iEventMode As Integer = 0
                    If engine.StartEventMessageDistribution(CUInt(iLastEvent), m_sMyIP, m_iEventPort.ToString, iEventMode) Then
                        bSaveEventsStarted = True
                    Else
                        RaiseloggedEvent("Failed to Start Event Message Distribution:" & engine.GetErrorString(engine.GetLastErrorCode()), Logging.LOG_TYPE.ERROR)
                        ' When the engine refuses, only the reference is cleared, so the abort
                        ' checks in StopThread skip the listener thread; the sync loop still runs.
                        m_WatcherThread = Nothing
                    End If
                Catch exc As Exception
                    RaiseloggedEvent("Failed to start event message distribution: " & exc.Message + vbCrLf + "Please check your settings, press Save settings to try again.", Logging.LOG_TYPE.ERROR)
                    ' This stops the listener loop but not the sync loop, which goes on below
                    ' running syncs without events.
                    m_bStopWatcherThread = True
                End Try
            End If
            ' A stop requested while logging in skips the loop and goes straight to stopping
            ' distribution and logging out.
            If Not m_bStopSyncThread Then
                RaiseloggedEvent("Entered Sync Thread", Logging.LOG_TYPE.DEBUG)
                ' Starting far in the past makes the one-hour reset below apply on every pass
                ' until the first failure is recorded.
                Dim dtLastFailure As Date = New Date(1970, 1, 1)
                Dim iSuccFailCount As Integer = 0
                ' UDFs are refreshed once per thread start, not before each sync.
                UpdateUDFs()
                While True
                    ' bSuccess means both "logged in" and "last step succeeded": any failed sync
                    ' or logout leaves it False, and the next pass drops the engine, creates a new
                    ' one and logs in again.
                    If Not bSuccess Then
                        If engine IsNot Nothing Then
                            engine = Nothing
                        End If
                        System.Threading.Thread.Sleep(100)
                        engine = New AccessEngine()
                        bSuccess = tryLogin(sErr, engine)
                        System.Threading.Thread.Sleep(100)
                        ' Distribution restarts from the current m_lLastEvent with mode 0; the
                        ' listener thread itself is not restarted here.
                        If m_bActivitiesFromDM And bSuccess Then
                            'Start receiving events
                            'First we need to make sure that we have a last event number
                            'and if not then start at 0(0 will mean only receiving new events going forward, X will mean get all events since X)
                            'If this is a service or a bat file with no last_event #, it will never receive a single event, only ones after it starts
                            bSaveEventsStarted = engine.StartEventMessageDistribution(CUInt(m_lLastEvent), m_sMyIP, m_iEventPort.ToString, 0)
                            If bSaveEventsStarted Then
                                RaiseloggedEvent("Successfully restarted event message distribution", Logging.LOG_TYPE.DEBUG)
                            Else
                                RaiseloggedEvent("Failed to Start Event Message Distribution- " & CInt(engine.GetLastErrorCode()), Logging.LOG_TYPE.ERROR)
                            End If
                        End If
                    End If
                    '1000 = 1 second
                    System.Threading.Thread.Sleep(200)
                    ' After five counted failures the counter is reset and a logout is tried; a
                    ' failed logout leaves bSuccess False and Continue While jumps to the next
                    ' pass, which logs in again.
                    If iSuccFailCount >= 5 Then
                        iSuccFailCount = 0
                        If bSuccess Then
                            bSuccess = tryLogout(sErr, engine)
                            If bSuccess = False Then Continue While
                        End If
                    End If
                    ' An hour without a new failure clears the counter. Example: failures at 09:00
                    ' and 10:30 each leave the count at 1, because at 10:01 the 09:00 failure is
                    ' over an hour old and the count drops to 0.
                    If dtLastFailure < Date.Now.AddHours(-1) Then
                        If iSuccFailCount > 0 Then iSuccFailCount = 0
                    End If
                    Try
                        ' Each flag is cleared before its sync runs, so a request set while the
                        ' sync is running stays set for the next pass.
                        If bFullSyncRequested Then
                            bFullSyncRequested = False
                            bSuccess = FullSync(engine)
                            If Not bSuccess Then
                                If Not m_bStopSyncThread Then
                                    iSuccFailCount += 1
                                    dtLastFailure = Date.Now
                                    RaiseloggedEvent("Full Sync Failed.  Failure Counter Set to " & CStr(iSuccFailCount), Logging.LOG_TYPE.DEBUG)
                                End If
                            End If
                        End If
                        ' Stop is checked between syncs; a sync cut short by a stop returns False,
                        ' and such failures are not counted.
                        If m_bStopSyncThread Then Exit While
                        If bPartialSyncRequested Then
                            bPartialSyncRequested = False
                            bSuccess = PartialSync(engine)
                            If Not bSuccess Then
                                If Not m_bStopSyncThread Then
                                    iSuccFailCount += 1
                                    dtLastFailure = Date.Now
                                    RaiseloggedEvent("Partial Sync Failed.  Failure Counter Set to " & CStr(iSuccFailCount), Logging.LOG_TYPE.DEBUG)
                                End If
                            End If
                        End If
                        If m_bStopSyncThread Then Exit While
                        If bOccupancySyncRequested Then
                            bOccupancySyncRequested = False
                            bSuccess = OccupancySync(engine)
                            If Not bSuccess Then
                                If Not m_bStopSyncThread Then
                                    iSuccFailCount += 1
                                    dtLastFailure = Date.Now
                                    RaiseloggedEvent("Activity Sync Failed.  Failure Counter Set to " & CStr(iSuccFailCount), Logging.LOG_TYPE.DEBUG)
                                End If
                            End If
                        End If
                        'moved this up to attempt to prevent the legacy DLL from failing on VERY rare occassions
                        'this seemed to fail without an exception caught. 
                        If bCustomSyncRequested Then
                            ' Cleared before the run, like the other request flags, so a new
                            ' request during the custom sync is kept.
                            bCustomSyncRequested = False
                            bSuccess = CustomSync(engine)
                            If Not bSuccess Then
                                If Not m_bStopSyncThread Then
                                    iSuccFailCount += 1
                                    dtLastFailure = Date.Now
                                    RaiseloggedEvent("Custom Sync Failed.  Failure Counter Set to " & CStr(iSuccFailCount), Logging.LOG_TYPE.DEBUG)
                                End If
                            End If
                        End If
                        If m_bStopSyncThread Then Exit While
                        ' A watcher error stops event distribution and logs out. Clearing
                        ' m_bWaitingForSyncThread releases WatcherThread, which spins on that flag
                        ' after an exception before dropping its client and restarting its
                        ' listener.
                        If m_bWatcherThreadError Then
                            m_bWatcherThreadError = False
                            engine.StopEventMessageDistribution()
                            bSuccess = Not tryLogout(sErr, engine)
                            If Not bSuccess Then engine = Nothing
                            m_bWaitingForSyncThread = False
                        End If
                    Catch exc As Exception
                        ' An exception counts as a failure but neither sets dtLastFailure nor
                        ' changes bSuccess; it also releases a waiting single-threaded watcher.
                        iSuccFailCount += 1
                        RaiseloggedEvent("Error during Sync Process.: " + exc.Message, Logging.LOG_TYPE.ERROR)
                        m_bWaitingForSyncThread = False
                    End Try
                End While
            End If
            ' Reached through Exit While on a stop request. Distribution is stopped only when the
            ' last start attempt succeeded, then the session is logged out.
            RaiseloggedEvent("Exited Sync Thread", Logging.LOG_TYPE.DEBUG)
            If bSaveEventsStarted Then
                If engine IsNot Nothing Then
                    engine.StopEventMessageDistribution()
                End If
            End If
            bSuccess = tryLogout(sErr, engine)
            engine = Nothing
        End If
        m_bSyncThreadRunning = False
    End Sub

    ''' <summary>
    ''' Any previous listener and its clients are shut down and the old thread object aborted before
    ''' a new thread is made. m_bMultiThreadedEvents picks the thread body, and a background thread
    ''' does not keep the process alive.
    ''' </summary>
    Private Sub StartThreadToWaitForTcpMessages()
        StopThreadToWaitForTcpMessages()
        If m_WatcherThread IsNot Nothing Then
            Try
                m_WatcherThread.Abort()
            Catch exc As Exception

            End Try
            m_WatcherThread = Nothing
        End If

        If m_bMultiThreadedEvents Then
            m_WatcherThread = New Thread(AddressOf ListenForWatcherThreadConnections)
            m_WatcherThread.Name = "BOSCH MULTI-THREADED LISTENER"
        Else
            m_WatcherThread = New Thread(AddressOf WatcherThread)
            m_WatcherThread.Name = "BOSCH SINGLE-THREADED LISTENER"

        End If
        m_WatcherThread.IsBackground = True
        m_WatcherThread.Start()

    End Sub


    ''' <summary>
    ''' Any exception ends the method silently, and the list removal after it is then skipped.
    ''' SyncLock is re-entrant, so this also works when the caller already holds bClientListSync.
    ''' </summary>
    Private Sub CloseClient(ByRef cClient As Bosch5ThreadedTCPClient)
        Try
            Dim ns As NetworkStream = cClient.TcpClient.GetStream()
            cClient.Connected = False
            cClient.TcpClient.Close()
            ns.Flush()
            ns.Close()
            SyncLock bClientListSync
                ClientList.Remove(cClient)
            End SyncLock
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Stopping the listener makes a blocked AcceptTcpClient throw SocketException in the listener
    ''' thread, which ends ListenForWatcherThreadConnections through its Catch. ClientList is set to
    ''' Nothing even on error and is rebuilt on the next accepted connection.
    ''' </summary>
    Private Sub StopThreadToWaitForTcpMessages()
        Try
            If listener IsNot Nothing Then
                listener.Stop()
            End If
        Catch exc As System.Net.Sockets.SocketException
        Finally
            listener = Nothing
        End Try
        Try
            SyncLock bClientListSync
                If ClientList IsNot Nothing AndAlso ClientList.Count <> 0 Then

                    ' Walks backwards because CloseClient removes each entry from the same list,
                    ' so the remaining indexes stay valid.
                    For iClient As Integer = ClientList.Count - 1 To 0 Step -1
                        Dim cClient As Bosch5ThreadedTCPClient = ClientList(iClient)

                        CloseClient(cClient)
                    Next
                End If

            End SyncLock
        Catch exc As System.Net.Sockets.SocketException
        Finally
            ClientList = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' FOR IW32ACE SDK - raise status message
    ''' </summary>
    ''' <param name="tc"></param>
    ''' <remarks></remarks>
    Private Sub OnClientConnect(ByVal tc As Bosch5ThreadedTCPClient)
        ' Used only for the log text; the remote endpoint is read only when the client and socket
        ' are present.
        Dim sRemoteIP As String = ""
        If tc IsNot Nothing AndAlso tc.TcpClient IsNot Nothing AndAlso tc.TcpClient.Client IsNot Nothing Then
            sRemoteIP = " from Remote IP:" & tc.TcpClient.Client.RemoteEndPoint.ToString
        End If
        RaiseloggedEvent("Watcher Client Connected" + sRemoteIP, Logging.LOG_TYPE.DEBUG)
    End Sub

    ''' <summary>
    ''' raise errors in sidebar - and try to kick off reconnect
    ''' </summary>
    ''' <param name="tc"></param>
    ''' <param name="sErrorMessage"></param>
    ''' <remarks></remarks>
    Private Sub OnClientError(ByVal tc As Bosch5ThreadedTCPClient, ByVal sErrorMessage As String)
        RaiseloggedEvent("Watcher Client Error" & ControlChars.NewLine & sErrorMessage, Logging.LOG_TYPE.ERROR)
        ' Only sets the flag; the sync loop acts on it on its next pass. In multi-threaded mode
        ' nothing waits on m_bWaitingForSyncThread here.
        m_bWatcherThreadError = True
    End Sub


    ''' <summary>
    ''' raise event that we've disconnected
    ''' </summary>
    ''' <param name="tc"></param>
    ''' <remarks></remarks>
    Private Sub OnClientDisconnect(ByVal tc As Bosch5ThreadedTCPClient)
        Dim sRemoteIP As String = ""
        If tc IsNot Nothing AndAlso tc.TcpClient IsNot Nothing AndAlso tc.TcpClient.Client IsNot Nothing Then
            sRemoteIP = " from Remote IP:" & tc.TcpClient.Client.RemoteEndPoint.ToString
        End If
        RaiseloggedEvent("Watcher Client Disconnected" + sRemoteIP, Logging.LOG_TYPE.DEBUG)

        'try to close gracefully.
        On Error Resume Next
        tc.Connected = False
        tc.TcpClient.Close()
        SyncLock bClientListSync
            ClientList.Remove(tc)
        End SyncLock

    End Sub

    'Recurrently called function during threaded TCP connection fun
    Private Sub OnProcessTcpData(ByVal tc As Bosch5ThreadedTCPClient, ByVal baData() As Byte, ByVal iReadLen As Integer)

        ' Messages are decoded as UTF-16. Each client keeps its own PreviousEventMessage, so a
        ' cut-off message is joined only with later data from the same connection.
        Dim sMessage As String = Encoding.Unicode.GetString(baData)

        sMessage = sMessage.Trim()

        If Not String.IsNullOrEmpty(tc.PreviousEventMessage) Then
            RaiseloggedEvent(CStr(tc.ClientNumber) & "Watcher Previous Message Prepended: " + tc.PreviousEventMessage + vbCrLf + "Incoming Message: " + sMessage, Logging.LOG_TYPE.DEBUG)
            sMessage = tc.PreviousEventMessage & sMessage
            tc.PreviousEventMessage = ""
        Else
            RaiseloggedEvent(CStr(tc.ClientNumber) & " Watcher Message: " + sMessage, Logging.LOG_TYPE.DEBUG)
        End If
        'sometimes the message contains more than one event, splitting like this is safe, as long as it's just added back on signaling. 
        Dim saMessages() As String = sMessage.Split(ControlChars.Cr)
        Dim StagedEvents As List(Of BaseData) = New List(Of BaseData)
        Dim LineCntr As Integer = 0
        'we changed the time window for accepting events, messages are dropped 5 minutes after they are received 
        'SO we need to make sure the last time examined and associated message does come in again the next iteration
        ' we also need to make sure if split in between messages, we store it and deal with it properly next iteration.
        ' There is some order related behavior that we want to maintain, when activities are inserted into the adds for the GUI
        ' it sends messages based on the last status,   we want to handle the latest status directive.

        Dim bSettingsChanged As Boolean = False

        For Each Message As String In saMessages
            LineCntr += 1
            If String.IsNullOrWhiteSpace(Message) Then
                Continue For
            End If

            ' True only for the last piece of the split. Example: "A" & Cr & "B" & Cr & "/lgnr..."
            ' gives three pieces, and the third has LineCntr 3 > 2. A trailing /lgnr piece with no
            ' host parameter is taken as cut off, saved, and put in front of the next read. Text
            ' that ends in Cr leaves an empty last piece, which is skipped, so nothing is saved.
            If LineCntr > saMessages.Count - 1 Then
                If Message.Trim().StartsWith("/lgnr") Then
                    If String.IsNullOrEmpty(ParseParameter(Message, "host")) Then
                        RaiseloggedEvent("Last Message on Stack Saved: " + Message, Logging.LOG_TYPE.DEBUG)
                        tc.PreviousEventMessage = Message
                        Continue For
                    End If
                End If
            End If

            Dim bSuccess As Boolean = False
            Dim ActivityToAdd As ActivityData = MapActivity(Message, bSuccess)
            ' Once any MapActivity call reports success the flag stays True for the rest of this
            ' batch.
            If Not bSettingsChanged Then bSettingsChanged = bSuccess

            If ActivityToAdd IsNot Nothing Then

                ' Only muster and badge activities are passed to the host; other mapped activities
                ' are dropped.
                If TypeOf ActivityToAdd Is MusterActivityData OrElse TypeOf ActivityToAdd Is BadgeActivityData Then
                    StagedEvents.Add(ActivityToAdd)
                End If
            End If
        Next
        ' The new last_event is written to the settings table and reported to the host only when
        ' at least one activity was staged in this batch.
        If bSettingsChanged AndAlso StagedEvents.Count > 0 Then
            m_htSettings("last_event") = m_lLastEvent
            RaiseTableStateChangedFromDataManager("last_event", CStr(m_lLastEvent))
        End If


        If StagedEvents.Count > 0 Then  'don't kick this off if it's nothing
            RaiseActivitiesAdded(StagedEvents)
        End If
    End Sub


    Private Sub ListenForWatcherThreadConnections()
        RaiseloggedEvent("Starting Watcher Thread On: " & m_sMyIP & ":" & CStr(m_iEventPort), Logging.LOG_TYPE.DEBUG)

        ' The listener binds all local addresses; m_sMyIP is only the address given to the engine
        ' and used in log text.
        Dim localEndPoint As IPEndPoint = New IPEndPoint(IPAddress.Any, m_iEventPort)
        listener = New TcpListener(localEndPoint)
        Try
            listener.Start()
            ' Set only after Start succeeds; if the port cannot be bound, the Catch logs it and
            ' Finally leaves the flag False.
            m_bWatcherThreadRunning = True
            While True
                If m_bStopWatcherThread Then
                    RaiseloggedEvent("Exited Bosch Watcher Thread", Logging.LOG_TYPE.DEBUG)
                    Exit While
                End If
                Thread.Sleep(50)
                ' AcceptTcpClient blocks, so the stop flag is seen only between connections; a
                ' shutdown that stops the listener ends the wait through the exception instead.
                If listener Is Nothing Then Exit While

                Dim tcp As TcpClient = listener.AcceptTcpClient
                If Not tcp.Connected Then Continue While

                Dim iClient = 0
                SyncLock bClientListSync
                    If ClientList Is Nothing Then
                        ClientList = New List(Of Bosch5ThreadedTCPClient)
                    End If
                    ' Numbers are Count + 1 at accept time, so they can repeat: with clients 1, 2
                    ' and 3 connected, if one disconnects the next new client gets 3 again.
                    iClient = ClientList.Count + 1
                End SyncLock
                Dim tc As New Bosch5ThreadedTCPClient(tcp, iClient)
                AddHandler tc.ClientConnect, AddressOf OnClientConnect
                AddHandler tc.ClientClose, AddressOf OnClientDisconnect
                AddHandler tc.ClientError, AddressOf OnClientError
                AddHandler tc.ProcessTcpData, AddressOf OnProcessTcpData
                SyncLock bClientListSync
                    If ClientList Is Nothing Then
                        ClientList = New List(Of Bosch5ThreadedTCPClient)
                    End If
                    ClientList.Add(tc)
                    ' The client thread starts while the lock is held and after the client is in
                    ' the list, so its close callback always finds it there to remove.
                    tc.ClientThread.Start()
                End SyncLock

            End While
        Catch exc As Exception
            RaiseloggedEvent("Error in watcher Thread: " + exc.Message, Logging.LOG_TYPE.ERROR)
        Finally
            If listener IsNot Nothing Then
                listener.Stop()
                listener = Nothing
            End If
            m_bWatcherThreadRunning = False
        End Try

    End Sub

    ''' <summary>
    ''' Serves one connection at a time with a 40-second receive timeout. A timeout makes Read throw
    ''' IOException, which goes through the error path below, so a connection that sends nothing for
    ''' 40 seconds leads to a logout and a new connection.
    ''' </summary>
    Private Sub WatcherThread()
        RaiseloggedEvent("Starting Watcher Thread On: " & m_sMyIP & ":" & CStr(m_iEventPort), Logging.LOG_TYPE.DEBUG)

        Dim localEndPoint As IPEndPoint = New IPEndPoint(IPAddress.Any, m_iEventPort)
        ' This local variable shadows the class field, so StopThreadToWaitForTcpMessages does not
        ' reach this listener; it ends when the stop flag is seen or an exception leaves the loop.
        Dim listener As TcpListener = New TcpListener(localEndPoint)
        Try
            listener.Start()
            m_bWatcherThreadRunning = True

            RaiseloggedEvent("Waiting for a connection... ", Logging.LOG_TYPE.DEBUG)
            Dim client As TcpClient = listener.AcceptTcpClient
            client.ReceiveTimeout = 1000 * 40
            Dim sPreviousEventMessage As String = ""
            While True
                If m_bStopWatcherThread Then
                    RaiseloggedEvent("Exited Bosch Watcher Thread", Logging.LOG_TYPE.DEBUG)
                    Exit While
                End If
                Try
                    If client IsNot Nothing AndAlso client.Connected Then
                        Dim baData As Byte() = New Byte(client.ReceiveBufferSize - 1) {}
                        Dim iReadLen As Integer = 0
                        Array.Clear(baData, 0, baData.Length)
                        ' Only the iReadLen bytes actually read are decoded below.
                        iReadLen = client.GetStream.Read(baData, 0, baData.Length)
                        ' A read of zero bytes means the peer closed the connection, so it is
                        ' released and the next connection is accepted.
                        If iReadLen = 0 Then client.Close() : client = Nothing : Continue While
                        Dim sMessage As String = Encoding.Unicode.GetString(baData, 0, iReadLen)

                        sMessage = sMessage.Trim()

                        ' The saved cut-off piece is joined to this read before splitting, the
                        ' same way OnProcessTcpData does it per client.
                        If Not String.IsNullOrEmpty(sPreviousEventMessage) Then
                            RaiseloggedEvent("Watcher Previous Message Prepended: " + sPreviousEventMessage + vbCrLf + "Incoming Message: " + sMessage, Logging.LOG_TYPE.DEBUG)
                            sMessage = sPreviousEventMessage & sMessage
                            sPreviousEventMessage = ""
                        Else
                            RaiseloggedEvent("Watcher Message: " + sMessage, Logging.LOG_TYPE.DEBUG)
                        End If
                        'sometimes the message contains more than one event, splitting like this is safe, as long as it's just added back on signaling. 
                        Dim saMessages() As String = sMessage.Split(ControlChars.Cr)
                        Dim StagedEvents As List(Of BaseData) = New List(Of BaseData)
                        Dim LineCntr As Integer = 0
                        'we changed the time window for accepting events, messages are dropped 5 minutes after they are received 
                        'SO we need to make sure the last time examined and associated message does come in again the next iteration
                        ' we also need to make sure if split in between messages, we store it and deal with it properly next iteration.
                        ' There is some order related behavior that we want to maintain, when activities are inserted into the adds for the GUI
                        ' it sends messages based on the last status,   we want to handle the latest status directive.

                        Dim bSettingsChanged As Boolean = False

                        For Each Message As String In saMessages
                            LineCntr += 1
                            If String.IsNullOrWhiteSpace(Message) Then
                                Continue For
                            End If

                            ' True only for the last piece; a trailing /lgnr piece without a host
                            ' parameter is held back for the next read.
                            If LineCntr > saMessages.Count - 1 Then
                                If Message.Trim().StartsWith("/lgnr") Then
                                    If String.IsNullOrEmpty(ParseParameter(Message, "host")) Then
                                        RaiseloggedEvent("Last Message on Stack Saved: " + Message, Logging.LOG_TYPE.DEBUG)
                                        sPreviousEventMessage = Message
                                        Continue For
                                    End If
                                End If
                            End If

                            Dim bSuccess As Boolean = False
                            Dim ActivityToAdd As ActivityData = MapActivity(Message, bSuccess)
                            If Not bSettingsChanged Then bSettingsChanged = bSuccess

                            If ActivityToAdd IsNot Nothing Then

                                If TypeOf ActivityToAdd Is MusterActivityData OrElse TypeOf ActivityToAdd Is BadgeActivityData Then
                                    StagedEvents.Add(ActivityToAdd)
                                End If
                            End If
                        Next
                        ' Writes and reports last_event only when this batch staged at least one
                        ' activity.
                        If bSettingsChanged AndAlso StagedEvents.Count > 0 Then
                            m_htSettings("last_event") = m_lLastEvent
                            RaiseTableStateChangedFromDataManager("last_event", CStr(m_lLastEvent))
                        End If


                        If StagedEvents.Count > 0 Then  'don't kick this off if it's nothing
                            RaiseActivitiesAdded(StagedEvents)
                        End If
                        'real activity list populated for event addition.
                    End If
                Catch exc As Exception
                    RaiseloggedEvent("Event Received but an error was thrown.  Continuing Loop.  Error: " & exc.Message & vbNewLine & Ralvaria.Utilities.GetExceptionText(exc, 25), Logging.LOG_TYPE.ERROR)
                    m_bWatcherThreadError = True
                    m_bWaitingForSyncThread = True
                    ' Blocks here until SyncThread's next pass handles the error and clears the
                    ' flag, then drops the client and restarts the listener.
                    While m_bWaitingForSyncThread
                        Thread.Sleep(100)
                    End While

                    If client IsNot Nothing Then
                        client.Client.Disconnect(True)
                        client.Client.Close()
                        client.Client.Dispose()
                        client.Close()
                        client.Dispose()
                        client = Nothing
                    End If
                    If listener IsNot Nothing Then
                        listener.Stop()
                        Thread.Sleep(50)
                        listener.Start()
                    End If
                End Try
                ' A client still connected is read again; otherwise the loop blocks waiting for a
                ' new connection.
                If client IsNot Nothing AndAlso client.Connected Then Continue While

                client = listener.AcceptTcpClient
                client.ReceiveTimeout = 1000 * 40
            End While
        Catch exc As Exception
            RaiseloggedEvent("Error in watcher Thread: " + exc.Message, Logging.LOG_TYPE.ERROR)
        Finally
            If listener IsNot Nothing Then
                listener.Stop()
                listener = Nothing
            End If
            m_bWatcherThreadRunning = False
        End Try

    End Sub

    ''' <summary>
    ''' FullSync and PartialSync differ only in the bPartial value passed to RunSync and in their
    ''' log text.
    ''' </summary>
    Private Function FullSync(ByVal engine As AccessEngine) As Boolean
        RaiseloggedEvent("Begin UpdateTables", Logging.LOG_TYPE.DEBUG)
        Dim bSuccess As Boolean
        bSuccess = RunSync(engine, False)
        RaiseloggedEvent("End UpdateTables", Logging.LOG_TYPE.DEBUG)
        Return bSuccess
    End Function
    ''' <summary>
    ''' The order matters because mappings read after one table are passed to later steps: companies
    ''' to users, zones to doors, time zones to groups, and groups with users to group membership.
    ''' After a failure the later steps are skipped but mappings are still read; a stop request
    ''' returns False between steps.
    ''' </summary>
    Private Function RunSync(ByVal engine As AccessEngine, ByVal bPartial As Boolean) As Boolean
        Dim bSuccess As Boolean = True

        If bSuccess Then bSuccess = UpdateCompanies(engine, bPartial)
        Dim htCompaniesMapping As Hashtable = GetTableMappingsIntoHashTable("companies")

        If m_bStopSyncThread Then Return False


        If bSuccess Then bSuccess = UpdateZones(engine, bPartial)
        Dim htZonesMapping As Hashtable = GetTableMappingsIntoHashTable("zones")

        If m_bStopSyncThread Then
            Return False
        End If

        If bSuccess Then bSuccess = UpdateReaders(engine, bPartial)
        If m_bStopSyncThread Then Return False
        If bSuccess Then bSuccess = UpdateDoors(engine, bPartial, htZonesMapping)
        If m_bStopSyncThread Then Return False

        Dim lsNewTimeZones As List(Of BaseData) = New List(Of BaseData)

        If bSuccess Then bSuccess = UpdateTimeZones(engine, bPartial, lsNewTimeZones)
        Dim htTimeZonesMapping As Hashtable = GetTableMappingsIntoHashTable("timezones")

        Dim staged_groups As List(Of BaseData) = New List(Of BaseData)
        If bSuccess Then bSuccess = UpdateGroups(engine, bPartial, staged_groups, htTimeZonesMapping)
        Dim htGroupsMapping As Hashtable = GetTableMappingsIntoHashTable("groups")
        If m_bStopSyncThread Then
            Return False
        End If

        If bSuccess Then bSuccess = UpdateGroupsReaders(engine, bPartial, staged_groups)
        If m_bStopSyncThread Then Return False

        If bSuccess Then
            ' Time zones are updated a second time into the same lsNewTimeZones list, which then
            ' feeds UpdateTimeZoneIntervals.
            bSuccess = UpdateTimeZones(engine, bPartial, lsNewTimeZones)
        End If
        If m_bStopSyncThread Then
            Return False
        End If

        If bSuccess Then bSuccess = UpdateTimeZoneIntervals(engine, bPartial, lsNewTimeZones)
        If m_bStopSyncThread Then Return False

        Dim lsNewHolidays As List(Of BaseData) = New List(Of BaseData)

        If bSuccess Then bSuccess = UpdateHolidays(engine, bPartial, lsNewHolidays)
        If m_bStopSyncThread Then Return False

        Dim staged_users As List(Of BaseData) = New List(Of BaseData)

        If bSuccess Then bSuccess = UpdateUsers(engine, bPartial, staged_users, htCompaniesMapping)
        'Get the mapping here.
        Dim htUserMapping As Hashtable = Nothing
        ' On a partial sync, or when no users were staged, htUserMapping stays Nothing for
        ' UpdateBadges and UpdateGroupsUsers.
        If bSuccess AndAlso staged_users.Count > 0 AndAlso Not bPartial Then
            htUserMapping = GetTableMappingsIntoHashTable("users")
        End If

        If m_bStopSyncThread Then Return False

        If bSuccess Then bSuccess = UpdateBadges(engine, bPartial, staged_users, htUserMapping)
        If m_bStopSyncThread Then Return False
        If bSuccess Then bSuccess = UpdateLockedOutBadges(engine)
        If m_bStopSyncThread Then Return False

        If bSuccess Then bSuccess = UpdateGroupsUsers(engine, bPartial, staged_users, htGroupsMapping, htUserMapping)
        If m_bStopSyncThread Then Return False

        ' Pictures are fetched only when download_pictures is set, and only after every earlier
        ' step succeeded.
        If bSuccess And m_bDownloadPictures Then bSuccess = UpdatePictures(engine, bPartial)

        Return bSuccess
    End Function

    Private Function PartialSync(ByVal engine As AccessEngine) As Boolean
        RaiseloggedEvent("Begin UpdatePartialTables", Logging.LOG_TYPE.DEBUG)
        Dim bSuccess As Boolean
        bSuccess = RunSync(engine, True)
        RaiseloggedEvent("End UpdatePartialTables", Logging.LOG_TYPE.DEBUG)
        Return bSuccess
    End Function

    ''' <summary>
    ''' Returns True without any work when occupancy pulling is off; a stop request makes it return
    ''' False.
    ''' </summary>
    Private Function OccupancySync(engine As AccessEngine) As Boolean
        RaiseloggedEvent("Begin UpdateOccupancy", Logging.LOG_TYPE.DEBUG)
        Dim bSuccess = True
        If m_bPullOccupancy Then
            If bSuccess Then bSuccess = UpdateOccupancy(engine)
        End If
        If m_bStopSyncThread Then Return False
        RaiseloggedEvent("End UpdateOccupancy", Logging.LOG_TYPE.DEBUG)
        Return bSuccess
    End Function

    ''' <summary>
    ''' With no custom tables it logs an error and returns False, which the sync loop counts as a
    ''' failure. Tables run in list order and the first failure ends the run, skipping the rest.
    ''' </summary>
    Private Function CustomSync(engine As AccessEngine) As Boolean
        RaiseloggedEvent("Begin UpdateCustomTables", Logging.LOG_TYPE.DEBUG)
        Dim bSuccess = False
        If m_lstCustomSyncTables Is Nothing OrElse m_lstCustomSyncTables.Count = 0 Then
            RaiseloggedEvent("NO CUSTOM TABLES SPECIFIED", Logging.LOG_TYPE.ERROR)
            'just leave
        Else
            Dim sErr As String = ""
            Dim refTable = Nothing
            For Each ctSync In m_lstCustomSyncTables
                bSuccess = UpdateSingleTable(engine, ctSync.iDMTable, ctSync.bPartial, sErr, refTable)
                If Not bSuccess Then
                    RaiseloggedEvent("Custom Table Error In " & ctSync.iDMTable.ToString() & " " & sErr, Logging.LOG_TYPE.ERROR)
                    Exit For
                End If
            Next
        End If

        If m_bStopSyncThread Then Return False
        RaiseloggedEvent("End UpdateCustomTables", Logging.LOG_TYPE.DEBUG)
        Return bSuccess
    End Function


#Region "Threaded Event Sync"

    'Declarations
#End Region

End Class
