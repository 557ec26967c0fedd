' Keeps the settings, public events and thread lifecycle for the sync class. The constructor and
' SetSettings copy values from an options hashtable into fields. StartThread launches a sync
' thread that logs in to an AccessEngine, can start a TCP listener thread and ask the engine to
' push events to it, then loops over the three sync request flags. Shutdown works through shared
' boolean flags that each thread sets itself, with up to about 35 seconds of waiting before an
' abort. Listener client errors reach the sync thread only through m_bWatcherThreadError, which
' makes it log out so the next iteration logs in again.
Imports BoschDataManagerPlugin.W32ACEInterfaceNameSpace
Imports System.IO
Imports Ralvaria.Utilities
Imports System.Collections.Generic
Imports Ralvaria.Models
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Threading
Imports System.Net.Sockets
Imports System.Drawing

Partial Public Class BoschSyncClass
    Public Event RaisePicturesUpdatedEvent(ByVal lBaseData As List(Of BaseData))

    ''' <summary>
    ''' Each private Raise* wrapper below only raises its matching public event, so code in the
    ''' class can fire events without using RaiseEvent directly.
    ''' </summary>
    Private Sub RaisePicturesUpdated(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaisePicturesUpdatedEvent(lBaseData)
    End Sub

    Public Event RaiseUsersLastZoneUpdatedEvent(ByVal lBaseData As List(Of BaseData))

    Private Sub RaiseUsersLastZoneUpdated(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseUsersLastZoneUpdatedEvent(lBaseData)
    End Sub

    Public Event RaiseActivitiesAddedEvent(ByVal lBaseData As List(Of BaseData))

    Private Sub RaiseActivitiesAdded(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseActivitiesAddedEvent(lBaseData)
    End Sub

    Public Event RaiseSendActivitiesdEvent(ByVal sender As Object)

    Private Sub RaiseSendActivities(ByVal sender As Object)
        RaiseEvent RaiseSendActivitiesdEvent(sender)
    End Sub

    Public Event RaiseTableStateChangedFromDataManagerEvent(ByVal sKey As String, ByVal sValue As String)

    Private Sub RaiseTableStateChangedFromDataManager(ByVal sKey As String, ByVal sValue As String)
        RaiseEvent RaiseTableStateChangedFromDataManagerEvent(sKey, sValue)
    End Sub

    ''' <summary>
    ''' Request flags are set from outside through the properties below and read and cleared by the
    ''' sync loop on its own thread; they have no locking, so a request is just a flag that the loop
    ''' polls about every 200 ms.
    ''' </summary>
    Private bFullSyncRequested As Boolean = False
    Private bPartialSyncRequested As Boolean = False
    Private bActivitySyncRequested As Boolean = False

    Public Property FullSyncRequested As Boolean
        Get
            Return bFullSyncRequested
        End Get
        Set(value As Boolean)
            bFullSyncRequested = value
        End Set
    End Property

    Public Property PartialSyncRequested As Boolean
        Get
            Return bPartialSyncRequested
        End Get
        Set(value As Boolean)
            bPartialSyncRequested = value
        End Set
    End Property

    Public Property ActivitySyncRequested As Boolean
        Get
            Return bActivitySyncRequested
        End Get
        Set(value As Boolean)
            bActivitySyncRequested = value
        End Set
    End Property


    Dim m_server As String = ""
    Dim m_username As String = ""
    Dim m_password As String = ""
    Dim m_bUseDbConn As Boolean = False
    Dim m_bUseCardCode As Boolean = False
    Dim m_bTrimCard As Boolean = False
    Dim m_sLastTimestampFormat As String = "yyyy-MM-dd HH:mm:ss"
    Dim m_sPictureURL As String = "http://images.example/mgt/AccessEngine/CardholderImages/"
    ''' <summary>
    ''' Defaults to one day before the current UTC time when no "last_activity_sync" setting is
    ''' supplied.
    ''' </summary>
    Dim m_dtLastActivitySync As Date = Date.UtcNow.AddDays(-1)
    Dim m_iMinNumHours As Integer = 4 'This sets the last data opening time in H and captures activities since the last options file save   (to get activities since database last updated options)
    ''' <summary>
    ''' Event log number that StartEventMessageDistribution resumes from; it is passed again when
    ''' event distribution is restarted after a re-login.
    ''' </summary>
    Dim m_lLastEvent As Long = 0

    Dim m_sMyIP As String = "10.10.32.38" 'This is the ip of your windows machine in a AD.  The ACE server is ALWAYS the FIRST DOMAIN CONTROLLER
    Dim m_sMusterReaderIdentifier As String = "muster"
    Dim m_bMusterReaderIdentifierStartsWith As Boolean = False
    ''' <summary>
    ''' Chooses which listener method the watcher thread runs, and also whether StopThread tears
    ''' down the TCP listener and clients itself.
    ''' </summary>
    Dim m_bMultiThreadedEvents As Boolean = True
    ''' <summary>
    ''' m_bActivitiesFromDM is what turns on the TCP listener and engine event distribution in
    ''' SyncThread; both flags come only from the constructor, not from the settings hashtable.
    ''' </summary>
    Dim m_bActivitiesToDM As Boolean = False
    Dim m_bActivitiesFromDM As Boolean = False
    Dim m_iEventPort As Integer = 1235


    'Sent into Constructor, allowing us to call back into BaseStationSyncClass

    Dim m_bSyncThreadRunning As Boolean = False
    ''' <summary>
    ''' Each thread sets its own Running flag, and StopThread and WaitToStopThread poll these flags;
    ''' the Stop flags are the requests that the running threads check.
    ''' </summary>
    Dim m_bWatcherThreadRunning As Boolean = False
    Dim m_bStopWatcherThread As Boolean = False
    Dim m_bStopSyncThread As Boolean = False
    Dim m_bWatcherThreadError As Boolean = False
    ''' <summary>
    ''' Cleared by the sync loop after a watcher-error logout and after any caught sync exception.
    ''' </summary>
    Dim m_bWaitingForSyncThread As Boolean = False


    'Threaded Client TCP IP implementation
    Dim bClientListSync As New Object

    Dim htUDFs As Hashtable = New Hashtable
    Dim m_sIDPrefix As String = ""

    ''' <summary>
    ''' Stores the callbacks and database connection before calling SetSettings, so each field read
    ''' from htOptions is filled before any thread is started.
    ''' </summary>
    Public Sub New(ByVal htOptions As Hashtable, ByVal bActivitiesToDM As Boolean, ByVal bActivitiesFromDM As Boolean, ByVal getDeletedRecordsCallback As GetDeletedRecordsCallbackDelegate, ByVal getChildDeletedRecordsCallback As GetChildDeletedRecordsCallbackDelegate, ByVal getGetTableMappingsIntoHashTable As GetTableMappingsIntoHashTableDelegate, ByVal dbconn As cDb)
        m_bActivitiesToDM = bActivitiesToDM
        m_bActivitiesFromDM = bActivitiesFromDM
        GetDeletedRecords = getDeletedRecordsCallback
        GetChildDeletedRecords = getChildDeletedRecordsCallback
        GetTableMappingsIntoHashTable = getGetTableMappingsIntoHashTable
        m_htSettings = htOptions
        g_dbconn = dbconn
        SetSettings(m_htSettings)
    End Sub

    ''' <summary>
    ''' Only keys that are present overwrite a field, so a missing key keeps the earlier value or
    ''' the field default; values are assigned through late binding and must convert to the field's
    ''' type.
    ''' </summary>
    Public Sub SetSettings(ByVal htOptions As Hashtable)
        m_htSettings = htOptions

        If m_htSettings.Contains("DbConnectionString") Then
            m_DatabaseConnString = m_htSettings("DbConnectionString")
        End If

        If m_htSettings.Contains("ConnStringPassword") Then
            ' Substitutes the "@Password" placeholder in the connection string with the configured
            ' password wrapped in single quotes; this only works when DbConnectionString supplied
            ' the placeholder.
            m_DatabaseConnString = m_DatabaseConnString.Replace("@Password", "'" & m_htSettings("ConnStringPassword") & "'")
        End If

        If m_htSettings.ContainsKey("server") Then m_server = m_htSettings("server")
        If m_htSettings.ContainsKey("username") Then m_username = m_htSettings("username")
        If m_htSettings.ContainsKey("password") Then m_password = m_htSettings("password")
        If m_htSettings.ContainsKey("send_activities_over_database") Then m_bUseDbConn = m_htSettings("send_activities_over_database")
        If m_htSettings.ContainsKey("trim_card") Then m_bTrimCard = m_htSettings("trim_card")
        If m_htSettings.ContainsKey("use_card_code") Then m_bUseCardCode = m_htSettings("use_card_code")

        If m_htSettings.ContainsKey("picture_url") Then m_sPictureURL = m_htSettings("picture_url")

        If m_htSettings.ContainsKey("last_activity_sync") Then m_dtLastActivitySync = m_htSettings("last_activity_sync")
        If m_htSettings.ContainsKey("min_hours_of_activities_to_pull") Then m_iMinNumHours = m_htSettings("min_hours_of_activities_to_pull")

        If m_htSettings.ContainsKey("last_event") Then m_lLastEvent = m_htSettings("last_event")
        If m_htSettings.ContainsKey("my_ip") Then m_sMyIP = m_htSettings("my_ip")

        If m_htSettings.ContainsKey("event_port") Then m_iEventPort = m_htSettings("event_port")
        If m_htSettings.ContainsKey("muster_reader_identifier") Then m_sMusterReaderIdentifier = m_htSettings("muster_reader_identifier")
        If m_htSettings.ContainsKey("muster_reader_identifier_starts_with") Then m_bMusterReaderIdentifierStartsWith = m_htSettings("muster_reader_identifier_starts_with")
        If m_htSettings.ContainsKey("mt_events") Then m_bMultiThreadedEvents = m_htSettings("mt_events")
        ' A non-empty prefix gets an underscore appended, so "site" becomes "site_"; an empty or
        ' missing value leaves m_sIDPrefix as it was.
        If NullToString(m_htSettings("id_prefix"), "") <> "" Then m_sIDPrefix = m_htSettings("id_prefix") & "_"
    End Sub

    ''' <summary>
    ''' Running flags are reset here and set again by the thread itself, so StopThread called right
    ''' after start may see False before the thread has marked itself running.
    ''' </summary>
    Public Sub StartThread()
        m_bStopSyncThread = False
        m_bStopWatcherThread = False
        m_bSyncThreadRunning = False
        m_bWatcherThreadRunning = False
        m_SyncThread = New Thread(AddressOf SyncThread)
        m_SyncThread.Name = "Bosch Sync Thread"
        m_SyncThread.Start()
    End Sub

    ''' <summary>
    ''' Sets both stop flags, closes the TCP listener and its clients in multi-threaded mode, then
    ''' polls once per second until both threads report stopped.
    ''' </summary>
    Public Sub StopThread()
        m_bStopSyncThread = True
        m_bStopWatcherThread = True

        If m_bMultiThreadedEvents Then
            StopThreadToWaitForTcpMessages()
        End If


        Dim iTries As Integer = 0
        While m_bWatcherThreadRunning Or m_bSyncThreadRunning
            iTries = iTries + 1
            ' With one-second sleeps this gives up after roughly 35 seconds; every fifth try logs
            ' which threads are still running, and iTries stands for seconds waited.
            If iTries > 35 Then
                'give up waiting
                Exit While
            ElseIf iTries Mod 5 = 0 Then
                If (m_bWatcherThreadRunning And m_bSyncThreadRunning) Then
                    RaiseloggedEvent("Waiting to Stop Watcher and Sync Thread. Seconds past: " & iTries, Logging.LOG_TYPE.INFORMATION)
                ElseIf m_bWatcherThreadRunning Then
                    RaiseloggedEvent("Waiting to Stop Watcher Thread. Seconds past: " & iTries, Logging.LOG_TYPE.INFORMATION)
                ElseIf m_bSyncThreadRunning Then
                    RaiseloggedEvent("Waiting to Stop Sync Thread. Seconds past: " & iTries, Logging.LOG_TYPE.INFORMATION)
                End If
            End If

            Thread.Sleep(1000)


        End While

        ' Any thread still marked running after the wait is forcibly aborted.
        If Not m_WatcherThread Is Nothing Then
            If m_bWatcherThreadRunning Then
                RaiseloggedEvent("Watcher Thread did not stop.  Aborting now. This may require a service restart", Logging.LOG_TYPE.ERROR)
                m_WatcherThread.Abort()
            End If
        End If

        If Not m_SyncThread Is Nothing Then
            If m_bSyncThreadRunning Then
                RaiseloggedEvent("Sync Thread did not stop.  Aborting now.", Logging.LOG_TYPE.INFORMATION)
                m_SyncThread.Abort()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same wait-then-abort sequence as StopThread, but it does not set the stop flags or close TCP
    ''' clients, so the caller must already have asked the threads to stop.
    ''' </summary>
    Private Sub WaitToStopThread()
        Dim iTries As Integer = 0
        While m_bWatcherThreadRunning Or m_bSyncThreadRunning

            iTries = iTries + 1
            If iTries > 35 Then
                'give up waiting
                Exit While
            ElseIf iTries Mod 5 = 0 Then
                If (m_bWatcherThreadRunning And m_bSyncThreadRunning) Then
                    RaiseloggedEvent("Waiting to Stop Watcher and Sync Threads", Logging.LOG_TYPE.INFORMATION)
                ElseIf m_bWatcherThreadRunning Then
                    RaiseloggedEvent("Waiting to Stop Watcher Threads", Logging.LOG_TYPE.INFORMATION)
                ElseIf m_bSyncThreadRunning Then
                    RaiseloggedEvent("Waiting to Stop Sync Threads", Logging.LOG_TYPE.INFORMATION)
                End If
            End If
            Thread.Sleep(1000)

        End While

        If Not m_WatcherThread Is Nothing Then
            If m_bWatcherThreadRunning Then
                RaiseloggedEvent("Watcher Thread did not stop.  Aborting now.", Logging.LOG_TYPE.INFORMATION)
                m_WatcherThread.Abort()
            End If
        End If

        If Not m_SyncThread Is Nothing Then
            If m_bSyncThreadRunning Then
                RaiseloggedEvent("Sync Thread did not stop.  Aborting now.  This may require a service restart", Logging.LOG_TYPE.ERROR)
                m_SyncThread.Abort()
            End If
        End If

    End Sub

    ''' <summary>
    ''' If the first login fails the thread logs the error and ends without retrying; only a later
    ''' StartThread tries again.
    ''' </summary>
    Private Sub SyncThread()
        m_bSyncThreadRunning = True

        Dim sError As String = ""
        Dim engine As AccessEngine = New AccessEngine()
        Dim bIsLoggedIn As Boolean = tryLogin(sError, engine)
        If bIsLoggedIn = False Then
            RaiseloggedEvent("Failed to login: " & sError & vbCrLf &
                             "Please check your settings, press Save settings to try again.", Logging.LOG_TYPE.ERROR)
        Else

            Dim bEventWatcherSetUp As Boolean = False
            If (m_bActivitiesFromDM) Then
                Try

                    'Master list of Clients and List   AND BOSSCH thread watcher
                    StartThreadToWaitForTcpMessages()

                    ' The Long last-event number is narrowed to Integer for this call.
                    Dim iLastEvent As Integer = m_lLastEvent
                    Dim iStreamID As Integer = 0
                    RaiseloggedEvent("Calling StartEventMessageDistribution for Log #" & iLastEvent & " on " & m_sMyIP & ":" & m_iEventPort.ToString, Logging.LOG_TYPE.DEBUG)
                    ' Asks the engine to send event messages from iLastEvent onward to m_sMyIP on
                    ' m_iEventPort, where the listener thread started just above is waiting.
                    If engine.StartEventMessageDistribution(iLastEvent, m_sMyIP, m_iEventPort.ToString, iStreamID) Then
                        bEventWatcherSetUp = True
                    Else
                        RaiseloggedEvent("Failed to Start Event Message Distribution:" & engine.GetLastErrorCode, Logging.LOG_TYPE.ERROR)
                        m_WatcherThread = Nothing
                    End If
                Catch ex As Exception
                    RaiseloggedEvent("Failed to start event message distribution: " & ex.Message & vbCrLf &
                                     "Please check your settings, press Save settings to try again.", Logging.LOG_TYPE.ERROR)
                    ' An exception while starting distribution sets only the watcher stop flag;
                    ' the sync loop below still runs.
                    m_bStopWatcherThread = True
                End Try

            End If

            ' StopThread may already have been called during login and setup, in which case the
            ' loop is skipped and cleanup runs at once.
            If Not m_bStopSyncThread Then

                RaiseloggedEvent("Entered Sync Thread", Logging.LOG_TYPE.INFORMATION)
                ' Holds the time of the latest counted sync failure; the 1970 start means the
                ' one-hour reset check passes until a failure is recorded.
                Dim dtLastQueueProcessed As Date = New DateTime(1970, 1, 1)

                Dim iFailCount As Integer = 0

                UpdateUDFs()

                While True

                    ' Rebuilds the engine whenever a sync step, logout or watcher error has left
                    ' bIsLoggedIn False, and restarts event distribution from m_lLastEvent if
                    ' activities come from the engine.
                    If Not bIsLoggedIn Then

                        'Make sure to close out SDK instance.
                        If Not engine Is Nothing Then
                            engine.Dispose()
                            engine = Nothing
                        End If

                        Thread.Sleep(100)
                        engine = New AccessEngine()
                        bIsLoggedIn = tryLogin(sError, engine)

                        Thread.Sleep(100)

                        If m_bActivitiesFromDM And bIsLoggedIn Then
                            bEventWatcherSetUp = engine.StartEventMessageDistribution(m_lLastEvent, m_sMyIP, m_iEventPort.ToString, 0)
                            If bEventWatcherSetUp Then
                                RaiseloggedEvent("Successfully restarted event message distribution", Logging.LOG_TYPE.INFORMATION)
                            Else
                                RaiseloggedEvent("Failed to Start Event Message Distribution", Logging.LOG_TYPE.ERROR)
                            End If
                        End If
                    End If

                    Thread.Sleep(200)
                    ' After five counted failures the counter resets and the result of tryLogout
                    ' goes into bIsLoggedIn; when that is False the iteration restarts so the
                    ' block above logs in again.
                    If iFailCount >= 5 Then
                        iFailCount = 0
                        If bIsLoggedIn Then
                            bIsLoggedIn = tryLogout(sError, engine)
                            If bIsLoggedIn = False Then
                                Continue While
                            End If
                        End If
                    End If

                    ' Failures older than an hour are forgiven: for example two failures with the
                    ' latest at 10:00 leave the count at 2, and an iteration after 11:00 resets it
                    ' to 0 before reaching five.
                    If dtLastQueueProcessed < DateTime.Now.AddHours(-1) Then
                        If iFailCount > 0 Then
                            iFailCount = 0
                        End If
                    End If

                    Try

                        If bFullSyncRequested Then
                            ' Each flag is cleared before its sync runs, so a request made while
                            ' the sync is in progress triggers one more run on a later iteration.
                            bFullSyncRequested = False
                            ' The sync result is stored as the login state; False counts as a
                            ' failure unless shutdown is underway, and it also forces a re-login
                            ' at the top of the next iteration.
                            bIsLoggedIn = FullSync(engine)
                            If bIsLoggedIn = False And Not m_bStopSyncThread Then
                                iFailCount += 1
                                dtLastQueueProcessed = DateTime.Now
                                RaiseloggedEvent("Full Sync Failed.  Failure Counter Set to " & iFailCount, Logging.LOG_TYPE.DEBUG)
                            End If
                        End If

                        ' Stop is checked between each sync step so shutdown does not wait for the
                        ' remaining requested syncs.
                        If m_bStopSyncThread Then Exit While

                        If bPartialSyncRequested Then
                            bPartialSyncRequested = False
                            bIsLoggedIn = PartialSync(engine)
                            If bIsLoggedIn = False And Not m_bStopSyncThread Then
                                iFailCount += 1
                                dtLastQueueProcessed = DateTime.Now
                                RaiseloggedEvent("Paritial Sync Failed.  Failure Counter Set to " & iFailCount, Logging.LOG_TYPE.DEBUG)
                            End If
                        End If

                        If m_bStopSyncThread Then Exit While

                        If bActivitySyncRequested Then
                            bActivitySyncRequested = False
                            bIsLoggedIn = ActivitySync(engine)
                            If bIsLoggedIn = False And Not m_bStopSyncThread Then
                                iFailCount += 1
                                dtLastQueueProcessed = DateTime.Now
                                RaiseloggedEvent("Activity Sync Failed.  Failure Counter Set to " & iFailCount, Logging.LOG_TYPE.DEBUG)
                            End If
                        End If

                        If m_bStopSyncThread Then Exit While

                        ' Set by OnClientError on a listener thread; stopping distribution and
                        ' logging out here, and dropping the engine when bIsLoggedIn ends up
                        ' False, makes the next iteration create a new engine and restart
                        ' distribution.
                        If (m_bWatcherThreadError) Then
                            m_bWatcherThreadError = False
                            engine.StopEventMessageDistribution()

                            bIsLoggedIn = Not tryLogout(sError, engine)
                            If bIsLoggedIn = False Then
                                engine.Dispose()
                                engine = Nothing
                            End If
                            'Just logged out, EventMessageDistribution should be off, and so should its watchers
                            m_bWaitingForSyncThread = False
                        End If

                    Catch ex As Exception
                        ' Exceptions count toward the five-failure logout but do not update
                        ' dtLastQueueProcessed, so they are not covered by the one-hour reset
                        ' timing.
                        iFailCount += 1
                        RaiseloggedEvent("Error during Sync Process.: " & ex.Message, Logging.LOG_TYPE.ERROR)
                        m_bWaitingForSyncThread = False
                    End Try
                End While

            End If

            'Cleanup
            RaiseloggedEvent("Exited Sync Thread", Logging.LOG_TYPE.INFORMATION)

            ' Distribution is stopped only when it was set up during the initial start, and it
            ' happens before logout and disposal.
            If bEventWatcherSetUp AndAlso Not engine Is Nothing Then
                engine.StopEventMessageDistribution()
            End If

            bIsLoggedIn = tryLogout(sError, engine)
            engine.Dispose()
            engine = Nothing
        End If

        m_bSyncThreadRunning = False

    End Sub

#Region "Watcher Thread"
    ''' <summary>
    ''' Clears any earlier listener, clients and watcher thread before starting a new one, so
    ''' repeated calls leave a single watcher thread.
    ''' </summary>
    Private Sub StartThreadToWaitForTcpMessages()
        StopThreadToWaitForTcpMessages() 'Just in Case of a stale instance, clear the thread queue

        'Leaving this for the Thread's cleanup to call RemoveEventMessageDistribution stuff Methods
        'REMOVE Reference to .NET's Old dead thread.  It will get cleared by Garbage Collector on its own
        If (Not m_WatcherThread Is Nothing) Then
            Try
                m_WatcherThread.Abort()
            Catch ex As Exception
                'Do Nothing
            End Try
            m_WatcherThread = Nothing
        End If

        ' Multi-threaded mode runs ListenForWatcherThreadConnections; otherwise the
        ' single-threaded WatcherThread method is used.
        If m_bMultiThreadedEvents Then
            m_WatcherThread = New Thread(AddressOf ListenForWatcherThreadConnections)
            m_WatcherThread.Name = "BOSCH MULTI-THREADED LISTENER"
        Else
            m_WatcherThread = New Thread(AddressOf WatcherThread)
            m_WatcherThread.Name = "BOSCH SINGLE-THREADED LISTENER"
        End If
        m_WatcherThread.IsBackground = True 'Make sure that even if this program forgets when it closes, the background thread won't keep the program open
        m_WatcherThread.Start()

    End Sub

    ''' <summary>
    ''' The stream is fetched before the client is closed so it can still be flushed and closed
    ''' afterwards; any exception is swallowed and skips the removal from ClientList.
    ''' </summary>
    Private Sub CloseClient(ByRef cClient As Bosch5ThreadedTCPClient)
        Try
            Dim stream As NetworkStream = cClient.TcpClient.GetStream
            cClient.Connected = False
            cClient.TcpClient.Close()
            stream.Flush()
            stream.Close()

            'Release from Master Client list
            SyncLock bClientListSync
                ClientList.Remove(cClient)
            End SyncLock
        Catch ex As Exception
            'do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Stops the listener and closes each connected client, then sets both listener and ClientList
    ''' to Nothing, so the listening code has to create them again.
    ''' </summary>
    Private Sub StopThreadToWaitForTcpMessages()

        Try
            If Not listener Is Nothing Then
                listener.Stop()
            End If
        Catch ex As SocketException
            ' Do nothing
        Finally
            listener = Nothing
        End Try

        Try
            'Clean Up any clients that are connected and closed tcp after a thread if abort (Shutdown)
            SyncLock bClientListSync 'syncLock isn't very important here, but putting it here in case the multi-threaded mode later had this thread access the clientlist object later 
                If Not ClientList Is Nothing AndAlso ClientList.Count > 0 Then
                    ' Walks backwards because CloseClient removes entries from ClientList, and
                    ' removing while counting forward would skip clients.
                    For ic As Integer = ClientList.Count - 1 To 0 Step -1
                        Dim client As Bosch5ThreadedTCPClient = ClientList(ic)
                        CloseClient(client)
                    Next
                End If
            End SyncLock
        Catch ex As SocketException
            'do Nothing
        Finally
            ' Only SocketException is caught, but the Finally blocks still clear the listener and
            ' list when other exceptions propagate.
            ClientList = Nothing
        End Try
    End Sub

    Private Sub OnClientConnect(ByVal tc As Bosch5ThreadedTCPClient)
        Dim sDetails As String = ""
        ' The remote endpoint is added to the log line only when the client and its socket are
        ' present.
        If Not tc Is Nothing AndAlso Not tc.TcpClient Is Nothing AndAlso Not tc.TcpClient.Client Is Nothing Then
            sDetails = " from Remote IP:" & tc.TcpClient.Client.RemoteEndPoint.ToString
        End If

        RaiseloggedEvent("Watcher Client Connected" & sDetails, Logging.LOG_TYPE.DEBUG)
    End Sub

    Private Sub OnClientError(ByVal tc As Bosch5ThreadedTCPClient, ByVal sErrorMessage As String)
        'Paralell Scheme.  pass all errors frmo here to Main thread
        RaiseloggedEvent("Watcher Client Error" & vbCrLf & sErrorMessage, Logging.LOG_TYPE.ERROR)
        ' This flag is the only path from a listener client error to the sync thread, which reacts
        ' on its next loop iteration.
        m_bWatcherThreadError = True
    End Sub
#End Region

End Class
