' Keeps a local database in step with an external access-control system reached through SMS_API,
' and writes locally recorded badge activity back into that system. One background thread owns the
' API connection. Other threads set the four request flags or enqueue activities, and each loop
' pass runs the full, partial, activity and occupancy syncs in that order, then drains the
' activity queue. Each sync fetches source records through API lists or direct SQL on the API's
' SQL connection, maps them to BaseData objects with hashtables of local external_id to id, and
' reports the results only through events, so the handlers do the storing. Watermarks for users,
' badges, user zones and events move forward as newer rows arrive and are returned through the
' state-change event under the same keys SetSettings reads.
Imports SMS
Imports System.Threading
Imports Ralvaria.Models
Imports Ralvaria.Utilities.modGeneral
Imports System.IO
Imports System.Drawing
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports System.Collections.Concurrent

''' <summary>
''' Holds the settings, watermarks, request flags and activity queue that the caller's thread and
''' the sync thread share. The SMS_API instance lives only inside SyncThread and is passed down as a
''' parameter to every sync and fetch method, so none of them may be called from another thread.
''' </summary>
Public Class cZenbebexSyncClass
#Region "Events"
    ''' <summary>
    ''' Every log line from this class, including those raised on the sync thread, leaves through
    ''' this event with a LOG_TYPE level. The class writes no log of its own.
    ''' </summary>
    Public Event RaiseloggedEvent As RaiseloggedEventEventEventHandler

    ''' <summary>
    ''' Each table has an Updated and a Removed event, each raised through a private helper. Update
    ''' lists hold mapped BaseData subclasses. Removal lists built in partial syncs hold bare
    ''' BaseData objects that carry only external_id, which is enough to identify the record.
    ''' </summary>
    Public Event RaiseCompaniesUpdatedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseCompaniesUpdated(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseCompaniesUpdatedEvent(lBaseData)
    End Sub

    Public Event RaiseCompaniesRemovedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseCompaniesRemoved(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseCompaniesRemovedEvent(lBaseData)
    End Sub

    Public Event RaiseZonesUpdatedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseZonesUpdated(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseZonesUpdatedEvent(lBaseData)
    End Sub

    Public Event RaiseZonesRemovedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseZonesRemoved(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseZonesRemovedEvent(lBaseData)
    End Sub

    Public Event RaiseUDFsUpdatedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseUDFsUpdated(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseUDFsUpdatedEvent(lBaseData)
    End Sub

    Public Event RaiseUDFsRemovedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseUDFsRemoved(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseUDFsRemovedEvent(lBaseData)
    End Sub

    Public Event RaiseReadersUpdatedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseReadersUpdated(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseReadersUpdatedEvent(lBaseData)
    End Sub

    Public Event RaiseReadersRemovedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseReadersRemoved(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseReadersRemovedEvent(lBaseData)
    End Sub

    Public Event RaiseDoorsUpdatedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseDoorsUpdated(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseDoorsUpdatedEvent(lBaseData)
    End Sub

    Public Event RaiseDoorsRemovedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseDoorsRemoved(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseDoorsRemovedEvent(lBaseData)
    End Sub

    Public Event RaiseUsersUpdatedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseUsersUpdated(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseUsersUpdatedEvent(lBaseData)
    End Sub

    Public Event RaiseUsersRemovedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseUsersRemoved(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseUsersRemovedEvent(lBaseData)
    End Sub

    Public Event RaiseBadgesUpdatedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseBadgesUpdated(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseBadgesUpdatedEvent(lBaseData)
    End Sub

    Public Event RaiseBadgesRemovedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseBadgesRemoved(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseBadgesRemovedEvent(lBaseData)
    End Sub

    Public Event RaiseGroupsUpdatedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseGroupsUpdated(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseGroupsUpdatedEvent(lBaseData)
    End Sub

    Public Event RaiseGroupsRemovedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseGroupsRemoved(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseGroupsRemovedEvent(lBaseData)
    End Sub

    Public Event RaiseGroupsUsersUpdatedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseGroupsUsersUpdated(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseGroupsUsersUpdatedEvent(lBaseData)
    End Sub

    Public Event RaiseGroupsUsersRemovedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseGroupsUsersRemoved(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseGroupsUsersRemovedEvent(lBaseData)
    End Sub

    Public Event RaiseGroupsReadersUpdatedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseGroupsReadersUpdated(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseGroupsReadersUpdatedEvent(lBaseData)
    End Sub

    Public Event RaiseGroupsReadersRemovedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseGroupsReadersRemoved(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseGroupsReadersRemovedEvent(lBaseData)
    End Sub

    Public Event RaiseTimezonesUpdatedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseTimezonesUpdated(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseTimezonesUpdatedEvent(lBaseData)
    End Sub

    Public Event RaiseTimezonesRemovedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseTimezonesRemoved(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseTimezonesRemovedEvent(lBaseData)
    End Sub

    Public Event RaiseTimezoneIntervalsUpdatedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseTimezoneIntervalsUpdated(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseTimezoneIntervalsUpdatedEvent(lBaseData)
    End Sub

    Public Event RaiseTimezoneIntervalsRemovedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseTimezoneIntervalsRemoved(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseTimezoneIntervalsRemovedEvent(lBaseData)
    End Sub

    Public Event RaiseHolidaysRemovedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseHolidaysRemoved(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseHolidaysRemovedEvent(lBaseData)
    End Sub

    Public Event RaiseHolidaysUpdatedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseHolidaysUpdated(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseHolidaysUpdatedEvent(lBaseData)
    End Sub

    Public Event RaiseUsersZonesRemovedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseUsersZonesRemoved(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseUsersZonesRemovedEvent(lBaseData)
    End Sub

    Public Event RaiseUsersZonesUpdatedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseUsersZonesUpdated(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseUsersZonesUpdatedEvent(lBaseData)
    End Sub

    ''' <summary>
    ''' Raised from UpdateUsers in batches of at most m_iPicturesPerBatch. The same list instance is
    ''' cleared and reused after each raise, so a handler that keeps the list must copy it.
    ''' </summary>
    Public Event RaisePicturesUpdatedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaisePicturesUpdated(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaisePicturesUpdatedEvent(lBaseData)
    End Sub

    ''' <summary>
    ''' Raised by the occupancy sync with the objects that the mapUserLastZone callback built, one
    ''' for each door transaction that mapped to something.
    ''' </summary>
    Public Event RaiseUsersLastZoneUpdatedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseUsersLastZoneUpdated(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseUsersLastZoneUpdatedEvent(lBaseData)
    End Sub

    ''' <summary>
    ''' Raised by the activity sync with the objects that the mapBadgeActivity callback built from
    ''' door transactions.
    ''' </summary>
    Public Event RaiseActivitiesAddedEvent(ByVal lBaseData As List(Of BaseData))
    Private Sub RaiseActivitiesAdded(ByVal lBaseData As List(Of BaseData))
        RaiseEvent RaiseActivitiesAddedEvent(lBaseData)
    End Sub

    Public Event RaiseSendActivitiesdEvent(ByVal sender As Object)
    Private Sub RaiseSendActivities(ByVal sender As Object)
        RaiseEvent RaiseSendActivitiesdEvent(sender)
    End Sub

    ''' <summary>
    ''' Carries watermark updates. The key is last_user_updated_at, last_badge_updated_at,
    ''' last_user_zone_updated_at or last_event_time, the same keys SetSettings reads back, and the
    ''' DateTime value is converted implicitly to a string when passed.
    ''' </summary>
    Public Event RaiseTableStateChangedFromDataManagerEvent(ByVal sKey As String, ByVal sValue As String)
    Private Sub RaiseTableStateChangedFromDataManager(ByVal sKey As String, ByVal sValue As String)
        RaiseEvent RaiseTableStateChangedFromDataManagerEvent(sKey, sValue)
    End Sub

    ''' <summary>
    ''' Used by HandleAPITransaction to forward door-access transactions that the API pushes while
    ''' event subscription is on.
    ''' </summary>
    Public Event AddTransactionToMessageQueueEvent(ByVal t As Transaction)
    Private Sub AddTransactionToMessageQueue(ByVal t As Transaction)
        RaiseEvent AddTransactionToMessageQueueEvent(t)
    End Sub

#End Region

    ''' <summary>
    ''' Threshold for the activity and occupancy syncs. With more door transactions than this (6 or
    ''' more), the lookup tables are loaded in full before mapping. With 5 or fewer, the hashtables
    ''' stay Nothing and lookups are left to the callbacks.
    ''' </summary>
    Private Const iLOAD_INDIVIDUALLY_IF_GREATER As Integer = 5


    ''' <summary>
    ''' Settings copied from the options table. SetSettings overwrites a field only when its key is
    ''' present, so a key missing from a later call keeps the earlier value. The three table
    ''' watermarks are the exception.
    ''' </summary>
    Private m_htSettings As Hashtable = Nothing
    Private m_sSPHostName As String = ""
    Private m_sDBHostName As String = ""
    Private m_sDBName As String = ""
    Private m_sDBLogin As String = ""
    Private m_sPassword As String = ""
    Private m_sDataDirectory As String = ""
    Private m_bUseBackgroundThread As Boolean = False
    ''' <summary>
    ''' Local zone id used for door sides that have no zone. A value of 0 or below turns this fill
    ''' off in UpdateDoors.
    ''' </summary>
    Private m_iDefaultZone As Integer
    Private m_bDownloadPictures As Boolean
    ''' <summary>
    ''' When True, users, badges and user zones are read with direct SQL, so partial syncs can
    ''' filter by ModifiedDateTime. When False, they come from API.DB lists and a partial sync skips
    ''' users and badges entirely.
    ''' </summary>
    Private m_bDoDBQuery As Boolean = False
    Private m_bSubscribeToEvents As Boolean = False
    Private m_bDownloadDoors As Boolean = False
    ''' <summary>
    ''' Upper bound on the number of pictures in one RaisePicturesUpdatedEvent; the default is 100.
    ''' </summary>
    Private m_iPicturesPerBatch As Integer = 100
    ''' <summary>
    ''' Limits the full user query to cardholders with an active badge. In partial syncs it turns
    ''' users without an active badge, and badges without an active cardholder, into removals.
    ''' </summary>
    Private m_bOnlyCardholdersWithBadges As Boolean = False
    Private m_bActivitiesToDM As Boolean = False
    Private m_bActivitiesFromDM As Boolean = False
    Private m_bPullOccupancy As Boolean = False

    ''' <summary>
    ''' Factory for local database connections. Each sync opens its own short-lived connection from
    ''' it, while source-side SQL runs on API.DB.SQLConnection through a new cDb.
    ''' </summary>
    Private g_dbconn As Ralvaria.Utilities.cDb = Nothing

    ''' <summary>
    ''' Thread control. StopThread sets the stop flag and SyncThread polls it between steps.
    ''' SyncThread sets the running flag on entry and clears it on exit, and StopThread and
    ''' WaitToStopThread poll that flag.
    ''' </summary>
    Private m_SyncThread As Thread = Nothing
    Private m_bSyncThreadRunning As Boolean = False 'whether this is currently "running"
    Private m_bStopSyncThread As Boolean = False ' flag for requesting a "stop"
    Private m_bWaitingForSyncThread As Boolean = False

    ''' <summary>
    ''' Watermarks: the newest source timestamps already handled. Partial and transaction queries
    ''' use them as lower bounds, and they only move forward as newer rows are mapped.
    ''' </summary>
    Private m_dtLastEventTime As DateTime
    Private m_dtLastUserUpdatedAt As DateTime
    Private m_dtLastBadgeUpdatedAt As DateTime
    Private m_dtLastUserZoneUpdatedAt As DateTime

    ''' <summary>
    ''' Callbacks from the host. GetDeletedRecords receives a table name and the freshly mapped list
    ''' and returns the records to report as removed. The two map callbacks turn a transaction into
    ''' an activity record or a last-zone record.
    ''' </summary>
    Private GetDeletedRecords As GetDeletedRecordsCallbackDelegate = Nothing
    Private mapBadgeActivity As mapBadgeActivityDelegate = Nothing
    Private mapUserLastZone As mapUserLastZoneDelegate = Nothing
    ' The data manager's own GetExternalIDPrefix and RemoveDMPrefix, set by it: stored rows carry its id prefix.
    Public GetExternalIDPrefix As Func(Of String) = Function() ""
    Public RemoveDMPrefix As Func(Of String, String) = Function(sId) sId


    ''' <summary>
    ''' Written by other threads, and read and cleared by the sync thread. Each flag is cleared just
    ''' before its sync runs, so a request made during that run is picked up on the next loop pass
    ''' instead of being lost.
    ''' </summary>
    Private bFullSyncRequested As Boolean = False
    Private bPartialSyncRequested As Boolean = False
    Private bActivitySyncRequested As Boolean = False
    Private bOccupancySyncRequested As Boolean = False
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

    Public Property OccupancySyncRequested As Boolean
        Get
            Return bOccupancySyncRequested
        End Get
        Set(value As Boolean)
            bOccupancySyncRequested = value
        End Set
    End Property

    ''' <summary>
    ''' Activities waiting to be written back to the source system. Any thread may enqueue; only the
    ''' sync thread dequeues.
    ''' </summary>
    Private m_ActivityQueue As ConcurrentQueue(Of ActivityData) = New ConcurrentQueue(Of ActivityData)

    ''' <summary>
    ''' Queues an activity for the sync thread and returns at once. Success means only that the
    ''' activity was queued; the result of sending it is logged later by SendActivity.
    ''' </summary>
    Public Function EnqueueActivity(ByVal ad As Ralvaria.Models.ActivityData, ByRef sErr As String) As modXPEModelDataTypes.ACTIVITY_RESULT
        Dim retval As Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT = Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_RESULT_SUCCESS

        Try
            m_ActivityQueue.Enqueue(ad)
        Catch ex As Exception
            sErr = "Failed to enqueue activity due to error: " & vbCrLf & Ralvaria.Utilities.modGeneral.GetExceptionText(ex, 25)
            retval = modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_RESULT_ERROR
        End Try
        Return retval
    End Function

    'The SMS Api is not threadsafe, so only one api call can be processed at a time
    'This lock ensures only one api call is done at a time, so request queueing
    Private m_oAPI As Object = New Object()
    ''' <summary>
    ''' Lower bound for every watermark. Earlier values, such as a default DateTime, are raised to
    ''' this before they are used in a SQL parameter or a transaction query.
    ''' </summary>
    Private NEW_DT As New DateTime(1970, 1, 1)


    ''' <summary>
    ''' Stores the host callbacks and the connection factory, then applies the options through
    ''' SetSettings. The sync thread is not started here; StartThread must be called separately.
    ''' </summary>
    Public Sub New(ByVal htOptions As Hashtable, ByVal bActivitiesToDM As Boolean, ByVal bActivitiesFromDM As Boolean, ByVal bOccupancyFromDM As Boolean, ByVal dbconn As Ralvaria.Utilities.cDb, ByVal getDeleted As GetDeletedRecordsCallbackDelegate, ByVal mapBadgeActivity As mapBadgeActivityDelegate, ByVal mapUserLastZone As mapUserLastZoneDelegate)

        Me.GetDeletedRecords = getDeleted
        Me.m_bActivitiesToDM = bActivitiesToDM
        Me.m_bActivitiesFromDM = bActivitiesFromDM
        Me.m_bPullOccupancy = bOccupancyFromDM
        Me.m_htSettings = htOptions
        Me.g_dbconn = dbconn
        Me.mapBadgeActivity = mapBadgeActivity
        Me.mapUserLastZone = mapUserLastZone
        SetSettings(Me.m_htSettings)
    End Sub

    ''' <summary>
    ''' Option values are read straight from the Hashtable and converted implicitly, so a value of
    ''' the wrong type throws here. The user, badge and user-zone watermarks fall back to a default
    ''' DateTime when their key is absent, which the partial queries then raise to NEW_DT.
    ''' last_event_time is left unchanged when absent.
    ''' </summary>
    Public Sub SetSettings(ByVal htOptions As Hashtable)
        m_htSettings = htOptions
        If htOptions.ContainsKey("sp_hostname") Then m_sSPHostName = htOptions("sp_hostname")
        If htOptions.ContainsKey("db_hostname") Then m_sDBHostName = htOptions("db_hostname")
        If htOptions.ContainsKey("db_name") Then m_sDBName = htOptions("db_name")
        If htOptions.ContainsKey("db_login") Then m_sDBLogin = htOptions("db_login")
        If htOptions.ContainsKey("password") Then m_sPassword = htOptions("password")
        If htOptions.ContainsKey("data_directory") Then m_sDataDirectory = htOptions("data_directory")


        ' A null default_zone becomes -1, which UpdateDoors treats as no default.
        If htOptions.ContainsKey("default_zone") Then m_iDefaultZone = NullToInteger(htOptions("default_zone"), -1)
        If htOptions.ContainsKey("download_pictures") Then m_bDownloadPictures = htOptions("download_pictures")
        If htOptions.ContainsKey("partial_database_pull") Then m_bDoDBQuery = htOptions("partial_database_pull")

        If htOptions.ContainsKey("last_user_updated_at") Then
            m_dtLastUserUpdatedAt = htOptions("last_user_updated_at")
        Else
            m_dtLastUserUpdatedAt = New DateTime()
        End If

        If htOptions.ContainsKey("last_badge_updated_at") Then
            m_dtLastBadgeUpdatedAt = htOptions("last_badge_updated_at")
        Else
            m_dtLastBadgeUpdatedAt = New DateTime()
        End If

        If htOptions.ContainsKey("last_user_zone_updated_at") Then
            m_dtLastUserZoneUpdatedAt = htOptions("last_user_zone_updated_at")
        Else
            m_dtLastUserZoneUpdatedAt = New DateTime()
        End If

        If htOptions.ContainsKey("last_event_time") Then
            m_dtLastEventTime = htOptions("last_event_time")
        End If

        If htOptions.ContainsKey("subscribe_to_events") Then m_bSubscribeToEvents = htOptions("subscribe_to_events")
        If htOptions.ContainsKey("download_doors") Then m_bDownloadDoors = htOptions("download_doors")

        If htOptions.ContainsKey("pictures_per_batch") Then m_iPicturesPerBatch = htOptions("pictures_per_batch")
        If htOptions.ContainsKey("only_cardholders_with_badges") Then m_bOnlyCardholdersWithBadges = htOptions("only_cardholders_with_badges")

    End Sub

    ''' <summary>
    ''' Starts a new sync thread after clearing both flags. m_bSyncThreadRunning becomes True only
    ''' when SyncThread's first statement runs, so it reads False for the short time between Start
    ''' and that point.
    ''' </summary>
    Public Sub StartThread()

        m_bStopSyncThread = False
        m_bSyncThreadRunning = False
        m_SyncThread = New Thread(AddressOf SyncThread)
        m_SyncThread.Name = "Zenbebex Sync Thread"
        m_SyncThread.Start()

    End Sub

    ''' <summary>
    ''' Sets the stop flag, then polls once a second for up to 35 seconds, logging every fifth
    ''' second. A thread still running after that is aborted. Example: a thread that ends after 12
    ''' seconds produces log lines at 5 and 10 seconds, and the method then returns without
    ''' aborting.
    ''' </summary>
    Public Sub StopThread()

        Dim iWait As Integer = 0
        m_bStopSyncThread = True
        While m_bSyncThreadRunning
            iWait += 1
            If iWait > 35 Then Exit While
            If iWait Mod 5 = 0 Then
                If m_bSyncThreadRunning Then
                    RaiseEvent RaiseloggedEvent("Waiting to Stop Sync Thread. Seconds passed: " & iWait, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                End If
            End If
            Thread.Sleep(1000)
        End While

        If Me.m_SyncThread IsNot Nothing Then
            If m_bSyncThreadRunning Then
                RaiseEvent RaiseloggedEvent("Sync Thread did not stop.  Aborting now.", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                m_SyncThread.Abort()
            End If
        End If

    End Sub


    ''' <summary>
    ''' Body of the sync thread. It opens the API, then loops until it sees the stop flag. Each pass
    ''' runs every requested sync once, drains the activity queue and sleeps 200 ms. The API object
    ''' is created, restarted and closed only here, which keeps all API use on this one thread.
    ''' </summary>
    Private Sub SyncThread()
        m_bSyncThreadRunning = True

        Dim API As SMS_API = Nothing
        Dim iRet As SMSAPIReturnCode

        iRet = OpenAPI(API)
        If Not iRet = SMSAPIReturnCode.LBAPI_SUCCESS Then

            RaiseEvent RaiseloggedEvent("Failed to Connect to Zenbebex Services: " & SMS_API.ReturnCodeToString(iRet), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
            ' CloseAPI sets the ByRef variable to Nothing, so the second CloseAPI after this If
            ' does nothing on this path.
            CloseAPI(API)
        Else
            RaiseEvent RaiseloggedEvent("Successfully Connected to Zenbebex Services", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)

            ' Failed sync runs and caught exceptions add to the same counter, which is not reset
            ' on success. Failed runs trigger a restart once the count passes 5; a caught
            ' exception triggers one once it reaches 3.
            Dim iConsErrors As Integer = 0 'restart the API after 5 consecutive errors
            Do
                Try

                    If bFullSyncRequested Then
                        bFullSyncRequested = False
                        If Not RunFullSync(API) Then iConsErrors += 1
                    End If
                    ' The stop flag is checked after every step, so a stop request waits at most
                    ' for the step in progress.
                    If m_bStopSyncThread Then Exit Do
                    If bPartialSyncRequested Then
                        bPartialSyncRequested = False
                        If Not RunPartialSync(API) Then iConsErrors += 1
                    End If
                    If m_bStopSyncThread Then Exit Do
                    If bActivitySyncRequested Then
                        bActivitySyncRequested = False
                        If Not RunActivitySync(API) Then iConsErrors += 1
                    End If
                    If m_bStopSyncThread Then Exit Do
                    If bOccupancySyncRequested Then
                        bOccupancySyncRequested = False
                        If Not RunOccupancySync(API) Then iConsErrors += 1
                    End If
                    If m_bStopSyncThread Then Exit Do

                    ' The queue is drained completely before the next stop check, so a long queue
                    ' delays stopping. The Boolean that SendActivity returns is ignored; its
                    ' outcome appears only in the log.
                    If m_ActivityQueue.Count > 0 Then

                        While m_ActivityQueue.Count > 0
                            Dim ad As ActivityData = Nothing
                            If m_ActivityQueue.TryDequeue(ad) Then
                                SendActivity(API, ad)
                            Else
                                RaiseEvent RaiseloggedEvent("Failed to dequeue Activity", Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                            End If
                        End While
                    End If
                    If m_bStopSyncThread Then Exit Do

                    Thread.Sleep(200)

                    If iConsErrors > 5 Then
                        iConsErrors = 0
                        RaiseEvent RaiseloggedEvent("Zenbebex Sync Attempting Reconnect", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                        ' RestartAPI replaces the ByRef API variable, so later passes use the new
                        ' connection.
                        RestartAPI(API)
                    End If

                Catch ex As Exception
                    ' Exceptions that escape a sync method land here. The loop continues after
                    ' logging, so one bad pass does not end the thread.
                    RaiseEvent RaiseloggedEvent("Zenbebex Sync Error: " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                    iConsErrors += 1
                    If iConsErrors >= 3 Then
                        iConsErrors = 0
                        RaiseEvent RaiseloggedEvent("Zenbebex Sync Attempting Reconnect", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                        RestartAPI(API)
                    End If

                End Try
            Loop
        End If

        ' Reached after a stop request or after a failed first connect. The running flag is
        ' cleared only after the API is closed, so a waiting caller sees it drop only once
        ' shutdown is complete.
        CloseAPI(API)

        m_bSyncThreadRunning = False

    End Sub

    ''' <summary>
    ''' Handles transactions that the API pushes while event subscription is enabled. Transactions
    ''' whose high code part is 2 or less are forwarded to the message queue event; the rest are
    ''' only noted in the debug log.
    ''' </summary>
    Private Sub HandleAPITransaction(ByVal t As Transaction)
        RaiseEvent RaiseloggedEvent("HandleAPITransaction", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
        If t.transactionCode.transactionCodeHi <= 2 Then 'only processing door access
            AddTransactionToMessageQueue(t)
        End If
    End Sub

    Private Sub HandleAPIException(ByVal args As ExceptionArgs)
        RaiseEvent RaiseloggedEvent("HandleAPIException: " & args.ExceptionMessage, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
    End Sub


    ''' <summary>
    ''' Runs every table update in a fixed order and stops at the first failure. Users come before
    ''' badges because badges look up local user ids. Zones and readers come before doors and user
    ''' zones, which map source ids through those local tables. Timezones come before intervals and
    ''' user zones for the same reason. Pictures and occupancy are not part of this run.
    ''' </summary>
    Private Function RunFullSync(ByVal API As SMS_API) As Boolean
        RaiseEvent RaiseloggedEvent("Running Full Sync", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
        Dim bRet = True

        If bRet Then bRet = UpdateUsers(API, False)
        If bRet Then bRet = UpdateBadges(API, False)
        ' Zones and readers use a plain mapper and no related hash. A removal event is passed, so
        ' GetDeletedRecords is consulted for both.
        If bRet Then bRet = UpdateGenericTable(API, "zones", AddressOf GetZones, AddressOf MapZones, Nothing, Nothing, "", AddressOf RaiseZonesUpdated, AddressOf RaiseZonesRemoved)
        If bRet Then bRet = UpdateGenericTable(API, "readers", AddressOf GetDevices, AddressOf MapReaders, Nothing, Nothing, "", AddressOf RaiseReadersUpdated, AddressOf RaiseReadersRemoved)
        If Me.m_bDownloadDoors Then
            If bRet Then bRet = UpdateDoors(API)
        End If
        If bRet Then bRet = UpdateGenericTableDatabase(API, "timezones", AddressOf GetTimezones, AddressOf MapTimezones, Nothing, Nothing, "", AddressOf RaiseTimezonesUpdated, AddressOf RaiseTimezonesRemoved)
        ' Intervals use the related mapper together with a hash of the local timezones table, so
        ' each interval's TimezoneID maps to a local timezone id.
        If bRet Then bRet = UpdateGenericTableDatabase(API, "timezone_intervals", AddressOf GetTimezoneIntervals, Nothing, AddressOf MapTimezoneIntervals, AddressOf CreateHash, "timezones", AddressOf RaiseTimezoneIntervalsUpdated, AddressOf RaiseTimezoneIntervalsRemoved)
        If bRet Then bRet = UpdateUserZones(API, False)
        'other functions, such as pictures, occupancy, etc will be handled automatically

        RaiseEvent RaiseloggedEvent("Full Sync Completed", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
        Return bRet
    End Function

    ''' <summary>
    ''' Same order as the full sync, but users, badges and user zones read only rows changed since
    ''' their watermarks. Users and badges are skipped when direct SQL is off. Zones, readers, doors
    ''' and timezones are always reloaded in full. With direct SQL off, the user-zone step loads the
    ''' whole API access list but reports no removals.
    ''' </summary>
    Private Function RunPartialSync(ByVal API As SMS_API) As Boolean

        RaiseEvent RaiseloggedEvent("Running Partial Sync", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
        Dim bRet = True

        If m_bDoDBQuery Then

            If bRet Then bRet = UpdateUsers(API, True)
            If bRet Then bRet = UpdateBadges(API, True)

        End If

        If bRet Then bRet = UpdateGenericTable(API, "zones", AddressOf GetZones, AddressOf MapZones, Nothing, Nothing, "", AddressOf RaiseZonesUpdated, AddressOf RaiseZonesRemoved)
        If bRet Then bRet = UpdateGenericTable(API, "readers", AddressOf GetDevices, AddressOf MapReaders, Nothing, Nothing, "", AddressOf RaiseReadersUpdated, AddressOf RaiseReadersRemoved)
        If Me.m_bDownloadDoors Then
            If bRet Then bRet = UpdateDoors(API)
        End If
        If bRet Then bRet = UpdateGenericTableDatabase(API, "timezones", AddressOf GetTimezones, AddressOf MapTimezones, Nothing, Nothing, "", AddressOf RaiseTimezonesUpdated, AddressOf RaiseTimezonesRemoved)
        If bRet Then bRet = UpdateGenericTableDatabase(API, "timezone_intervals", AddressOf GetTimezoneIntervals, Nothing, AddressOf MapTimezoneIntervals, AddressOf CreateHash, "timezones", AddressOf RaiseTimezoneIntervalsUpdated, AddressOf RaiseTimezoneIntervalsRemoved)
        If bRet Then bRet = UpdateUserZones(API, True)
        'other functions, such as pictures, occupancy, etc will be handled automatically

        RaiseEvent RaiseloggedEvent("Partial Sync Completed", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
        Return bRet
    End Function

    ''' <summary>
    ''' Reads door transactions since the event watermark and raises them as activities. Returns
    ''' False only when mapping throws.
    ''' </summary>
    Private Function RunActivitySync(ByVal API As SMS_API) As Boolean

        RaiseEvent RaiseloggedEvent("Running Activity Sync", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
        Dim bRet = True

        If bRet Then bRet = UpdateActivities(API)

        Return bRet
    End Function

    ''' <summary>
    ''' Uses the same transaction window as the activity sync and raises last-zone records. Both
    ''' syncs advance the shared event watermark, so after one runs, the other starts from the later
    ''' time.
    ''' </summary>
    Private Function RunOccupancySync(ByVal API As SMS_API) As Boolean

        RaiseEvent RaiseloggedEvent("Running Occupancy Sync", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
        Dim bRet = True

        If bRet Then bRet = UpdateUsersLastZones(API)

        Return bRet
    End Function

    ''' <summary>
    ''' Writes one local activity into the source system. It looks up the door's readers and zones
    ''' locally, picks the side that matches the direction of travel, and inserts a history row
    ''' through a stored procedure on the API's SQL connection. It then announces that row with
    ''' API.SendTransaction using the new history id. Returns True only when SendTransaction
    ''' succeeds.
    ''' </summary>
    Private Function SendActivity(ByVal API As SMS_API, ByVal actData As ActivityData) As Boolean
        Dim bRet As Boolean = False
        Dim sErr As String = ""
        Dim bSuccess As Boolean = False
        RaiseEvent RaiseloggedEvent("Sending Activity id: " & actData.id, Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION)

        Dim dbconn As System.Data.Common.DbConnection = Nothing
        Try

            dbconn = Me.g_dbconn.CreateDbConnection()
            dbconn.Open()

            Dim sReaderExtData As String = ""
            Dim sReaderExtId As String = ""
            Dim sZoneExtId As String = ""

            ' An activity with no door id stops here with False before any query. The Finally
            ' below still closes the connection opened above.
            If String.IsNullOrEmpty(actData.door_id) OrElse actData.door_id = -1 Then
                sErr = "Door Not Found from Activity"
                bRet = False
                Return bRet
            End If

            ' Returns one row per door: the entry and exit readers, joined through the door's
            ' external reader columns, and the zones on each side. zone_2_id is selected so the
            ' direction can be decided.
            Dim sSQL As String = "SELECT r1.external_id as r1_external_id, r1.external_data as r1_external_data,
                                r2.external_id as r2_external_id, r2.external_data as r2_external_data,
                                z1.external_id as z1_external_id, z2.external_id as z2_external_id,
                                d.zone_2_id 
                                FROM doors d
                                LEFT JOIN readers r1 ON r1.id = d.external_entry_reader_id 
                                LEFT JOIN readers r2 ON r2.id = d.external_exit_reader_id 
                                LEFT JOIN zones z1 ON z1.id = d.zone_1_id 
                                LEFT JOIN zones z2 ON z2.id = d.zone_2_id 
                                where d.id=" & actData.door_id

            Dim drs As DataRowCollection = Me.g_dbconn.GetDataRowsBySQL(sSQL, dbconn, Nothing, sErr)
            ' Anything other than exactly one row counts as door not found.
            If drs Is Nothing OrElse drs.Count <> 1 Then
                sErr = "Door Not Found from Activity: " & sErr
                bRet = False
                Return bRet
            End If

            ' Direction decides which side is used. Example: for a door with zone_1 = 4 and zone_2
            ' = 7, an activity ending in zone 7 uses the entry reader and zone 7's external id.
            ' One ending in zone 4, or any zone other than 7, uses the exit reader and zone 4's
            ' external id.
            If NullToInteger(drs(0)("zone_2_id"), -1) = actData.zone_end_id Then
                sReaderExtId = NullToString(drs(0)("r1_external_id"), "")
                sReaderExtData = NullToString(drs(0)("r1_external_data"), "")
                sZoneExtId = NullToString(drs(0)("z2_external_id"), "")
            Else
                sReaderExtId = NullToString(drs(0)("r2_external_id"), "")
                sReaderExtData = NullToString(drs(0)("r2_external_data"), "")
                sZoneExtId = NullToString(drs(0)("z1_external_id"), "")
            End If

            ' The cardholder's local users.external_id, with the prefix still attached.
            ' RemoveDMPrefix strips it before parsing.
            Dim sCardHolderExtId As String = Me.g_dbconn.GetFieldFromID(actData.user_id, "users", "external_id", "", dbconn, Nothing, "id", "", True)

            ' Fields of the source transaction record. Fields not derived from the activity keep
            ' these fixed values: system 0, issue code 1, and zero card-read, keyboard, floor and
            ' reserved data.
            Dim iTrnHisID As Integer = -1
            Dim iTransCodeId As Integer = 0
            Dim iSystemId As Integer = 0
            Dim iControllerId As Integer = 0
            Dim iAreaId As Integer = -1
            Dim iDeviceId As Integer = -1
            Dim icardholderId As Integer = 0
            Dim iIssueCode As Integer = 1
            Dim iCardreadData As Integer = 0
            Dim iKeyboardData As Integer = 0
            Dim iFloorNumber As Integer = 0
            Dim iReserved As Integer = 0
            Dim sEncodedId As String = CStr(0)
            Dim lEncodedId As Long = 0
            ' The activity timestamp is converted to local time before it is written and sent.
            Dim dtTransDate As Date = actData.timestamp.ToLocalTime
            Dim sName As String = actData.user_name

            ' Stored external ids carry the data manager prefix; stripping it recovers the
            ' source's numeric ids. The controller id comes from the reader's external_data, which
            ' MapReaders fills with the device's parentID.
            Int32.TryParse(RemoveDMPrefix(sReaderExtId), iDeviceId)
            Int32.TryParse(RemoveDMPrefix(sZoneExtId), iAreaId)
            Int32.TryParse(sReaderExtData, iControllerId)
            Int32.TryParse(RemoveDMPrefix(sCardHolderExtId), icardholderId)
            ' The badge number goes to the stored procedure as text and to SendTransaction as a
            ' number. A badge number that does not parse leaves lEncodedId at 0.
            sEncodedId = actData.badge_no
            Int64.TryParse(actData.badge_no, lEncodedId)
            ' The first matching rule sets the result code. A granted entry is AccessGranted.
            ' Otherwise, no matched local user (user_id below 1) means not in controller memory.
            ' Otherwise, notes that mention expired in any letter case mean expired. Anything else
            ' means area not permitted.
            If actData.entry_granted Then
                iTransCodeId = TRANSACTION_CODE_IDS.AccessGranted
            ElseIf actData.user_id < 1 Then
                iTransCodeId = TRANSACTION_CODE_IDS.AccessDeniedBadgeNotInControllerMemory
            ElseIf actData.notes.ToLower.Contains("expired") Then
                iTransCodeId = TRANSACTION_CODE_IDS.AccessDeniedBadgeHasExpired
            Else
                iTransCodeId = TRANSACTION_CODE_IDS.AccessDeniedAccessToAreaNotPermitted
            End If


            ' The history row is written only when both the area id and the device id are
            ' non-negative. Otherwise iTrnHisID stays -1 and the failure branch below logs it.
            If iAreaId > -1 And iDeviceId > -1 Then
                Dim dbconn2 As New cDb
                Dim paramList2 As New List(Of System.Data.Common.DbParameter)
                Dim iTrnHisIDParam As Integer = 0
                Dim iAssignedAreaID As Integer = 0
                ' TrnHisID and AssignedAreaID are output parameters. TrnHisID must stay first in
                ' the list, because its value is read back through index 0 after the call.
                paramList2.Add(Me.g_dbconn.NewDbParameter("TrnHisID", DbType.Int32, iTrnHisIDParam))
                paramList2(paramList2.Count - 1).Direction = ParameterDirection.Output
                paramList2.Add(Me.g_dbconn.NewDbParameter("AssignedAreaID", DbType.Int32, iAssignedAreaID))
                paramList2(paramList2.Count - 1).Direction = ParameterDirection.Output
                paramList2.Add(Me.g_dbconn.NewDbParameter("TransactionDateTime", DbType.DateTime, dtTransDate))
                paramList2.Add(Me.g_dbconn.NewDbParameter("TransactionCodeID", DbType.Int32, iTransCodeId))
                paramList2.Add(Me.g_dbconn.NewDbParameter("SystemID", DbType.Int32, iSystemId))
                paramList2.Add(Me.g_dbconn.NewDbParameter("ControllerID", DbType.Int32, iControllerId))
                paramList2.Add(Me.g_dbconn.NewDbParameter("DeviceID", DbType.Int32, iDeviceId))
                paramList2.Add(Me.g_dbconn.NewDbParameter("AreaID", DbType.Int32, iAreaId))
                paramList2.Add(Me.g_dbconn.NewDbParameter("CardholderID", DbType.Int32, icardholderId))
                paramList2.Add(Me.g_dbconn.NewDbParameter("EncodedID", DbType.String, sEncodedId))
                paramList2.Add(Me.g_dbconn.NewDbParameter("IssueCode", DbType.Int32, iIssueCode))
                paramList2.Add(Me.g_dbconn.NewDbParameter("CardreadData", DbType.Int32, iCardreadData))
                paramList2.Add(Me.g_dbconn.NewDbParameter("KeyboardData", DbType.Int32, iKeyboardData))
                paramList2.Add(Me.g_dbconn.NewDbParameter("FloorNumber", DbType.Int32, iFloorNumber))
                paramList2.Add(Me.g_dbconn.NewDbParameter("CardholderName", DbType.String, sName))
                sSQL = "dbo.[gsp_InsertCrdHistory]"
                ' Runs on the API's own SQL connection through a new cDb, not on the local
                ' connection opened above, so the row lands in the source database.
                dbconn2.ExecuteStoredProcedure(sSQL, paramList2, sErr, API.DB.SQLConnection, Nothing)
                iTrnHisID = paramList2(0).Value
            End If

            ' Only a positive history id leads to SendTransaction. CUInt throws for a badge number
            ' outside the UInt32 range, and the Catch below logs that as a failed transaction.
            If iTrnHisID > 0 Then
                Dim r As SMSAPIReturnCode = API.SendTransaction(iTrnHisID, iTransCodeId, iSystemId, iAreaId, iControllerId, iDeviceId, icardholderId, iIssueCode, iCardreadData, iKeyboardData, iFloorNumber, iReserved, CUInt(lEncodedId), dtTransDate)

                If r = SMSAPIReturnCode.LBAPI_SUCCESS Then
                    RaiseEvent RaiseloggedEvent("Successfully Added Transaction id " & iTrnHisID, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                    bSuccess = True
                Else
                    RaiseEvent RaiseloggedEvent("Failed to Add transaction id " & iTrnHisID & "- " & SMS_API.ReturnCodeToString(r), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                    bSuccess = False
                End If
            Else
                RaiseEvent RaiseloggedEvent("Failed to add transaction to database: " & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                bSuccess = False
            End If
        Catch ex As Exception
            RaiseEvent RaiseloggedEvent("Failed to Add Transaction: " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
            bSuccess = False
        Finally
            ' Runs on every path, including the early Returns above, so the local connection is
            ' always closed and disposed.
            If dbconn IsNot Nothing Then
                If Not dbconn.State = ConnectionState.Closed Then dbconn.Close()
                dbconn.Dispose()
                dbconn = Nothing
            End If
        End Try

        bRet = bSuccess

        Return bRet

    End Function

    ''' <summary>
    ''' Common flow for tables read as API object lists. It fetches through GetDataFunction, then
    ''' maps each object. When a related mapper is given, it first opens a local connection and
    ''' builds the related hash; otherwise it uses the plain mapper. Nothing results are dropped,
    ''' and removals and updates are raised. A Nothing fetch is logged and returns False. An empty
    ''' list still reaches GetDeletedRecords but raises no update event.
    ''' </summary>
    Private Function UpdateGenericTable(ByVal API As SMS_API, ByVal sTable As String,
            ByVal GetDataFunction As GetDataFunctionDelegate,
            ByVal MapDataFunction As MapDataFunctionDelegate,
            ByVal MapDataFunctionRelated As MapDataFunctionRelatedDelegate,
            ByVal CreateRelatedDataHash As createRelatedDataHashDelegate,
            ByVal sRelatedDataTable As String,
            ByVal RecordsUpdated As RecordsUpdatedDelegate,
            ByVal RecordsDeleted As RecordsUpdatedDelegate) As Boolean

        Dim bRet As Boolean = True
        Dim lDBO As New List(Of BaseData)
        Dim lDeletedDBO As List(Of BaseData) = Nothing
        Dim dbconn As System.Data.Common.DbConnection = Nothing
        Dim htRelatedData As Hashtable = Nothing
        Try

            Dim lData As List(Of DBObject) = GetDataFunction.Invoke(API)
            Dim o As BaseData

            If lData IsNot Nothing Then

                If MapDataFunctionRelated IsNot Nothing Then
                    dbconn = Me.g_dbconn.CreateDbConnection()
                    dbconn.Open()
                    If CreateRelatedDataHash IsNot Nothing Then
                        htRelatedData = CreateRelatedDataHash.Invoke(sRelatedDataTable, dbconn)
                    End If
                End If

                For Each d As DBObject In lData

                    o = Nothing
                    If MapDataFunctionRelated IsNot Nothing Then
                        o = MapDataFunctionRelated.Invoke(d, htRelatedData, dbconn)

                    Else
                        o = MapDataFunction.Invoke(d)
                    End If
                    If o IsNot Nothing Then
                        lDBO.Add(o)
                    End If
                Next

                ' Removals are computed only when a removal event is supplied, and they are always
                ' raised before the updates.
                If RecordsDeleted IsNot Nothing Then
                    lDeletedDBO = GetDeletedRecords.Invoke(sTable, lDBO)
                    If lDeletedDBO IsNot Nothing AndAlso lDeletedDBO.Count > 0 Then RecordsDeleted.Invoke(lDeletedDBO)
                End If
                If lDBO IsNot Nothing AndAlso lDBO.Count > 0 Then RecordsUpdated.Invoke(lDBO)

            Else
                RaiseEvent RaiseloggedEvent("Failed to get " & sTable & " data", Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                bRet = False

            End If

        Catch ex As Exception
            RaiseEvent RaiseloggedEvent("Failed to Update " & sTable & ": " & Ralvaria.Utilities.modGeneral.GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
            bRet = False
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' DataTable version of UpdateGenericTable, for tables read by direct SQL. Unlike that method,
    ''' it always calls GetDeletedRecords, so RecordsDeleted must be supplied whenever that call can
    ''' return records; invoking a Nothing delegate throws, and the Catch turns that into a False
    ''' result.
    ''' </summary>
    Private Function UpdateGenericTableDatabase(ByVal API As SMS_API, ByVal sTable As String,
            ByVal GetDataFunction As GetDataFunctionDatabaseDelegate,
            ByVal MapDataFunction As MapDataFunctionDatabbaseDelegate,
            ByVal MapDataFunctionRelated As MapDataFunctionRelatedDatabaseDelegate,
            ByVal CreateRelatedDataHash As createRelatedDataHashDelegate,
            ByVal sRelatedDataTable As String,
            ByVal RecordsUpdated As RecordsUpdatedDelegate,
            ByVal RecordsDeleted As RecordsUpdatedDelegate) As Boolean

        Dim bRet As Boolean = True
        Dim lDBO As New List(Of BaseData)
        Dim lDeletedDBO As List(Of BaseData) = Nothing
        Dim dbconn As System.Data.Common.DbConnection = Nothing
        Dim htRelatedData As Hashtable = Nothing
        Try

            Dim lData As DataTable = GetDataFunction.Invoke(API)
            Dim o As BaseData

            If lData IsNot Nothing Then

                If MapDataFunctionRelated IsNot Nothing Then
                    dbconn = Me.g_dbconn.CreateDbConnection()
                    dbconn.Open()
                    If CreateRelatedDataHash IsNot Nothing Then
                        htRelatedData = CreateRelatedDataHash.Invoke(sRelatedDataTable, dbconn)
                    End If
                End If

                For Each d As DataRow In lData.Rows

                    o = Nothing
                    If MapDataFunctionRelated IsNot Nothing Then
                        o = MapDataFunctionRelated.Invoke(d, htRelatedData, dbconn)

                    Else
                        o = MapDataFunction.Invoke(d)
                    End If
                    If o IsNot Nothing Then
                        lDBO.Add(o)
                    End If
                Next

                lDeletedDBO = GetDeletedRecords.Invoke(sTable, lDBO)
                If lDeletedDBO IsNot Nothing AndAlso lDeletedDBO.Count > 0 Then RecordsDeleted.Invoke(lDeletedDBO)
                If lDBO IsNot Nothing AndAlso lDBO.Count > 0 Then RecordsUpdated.Invoke(lDBO)

            Else
                RaiseEvent RaiseloggedEvent("Failed to get " & sTable & " data", Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                bRet = False

            End If

        Catch ex As Exception
            RaiseEvent RaiseloggedEvent("Failed to Update " & sTable & ": " & Ralvaria.Utilities.modGeneral.GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
            bRet = False
        End Try

        Return bRet
    End Function


    ''' <summary>
    ''' Loads users either by direct SQL, with the ModifiedDateTime watermark and removal detection
    ''' per row, or from the API's cardholder list. It raises removals and then updates, and finally
    ''' builds picture records in batches. Returns True only when a user list was obtained. The
    ''' watermark is reported through the state event only if it moved.
    ''' </summary>
    Private Function UpdateUsers(ByVal API As SMS_API, ByVal bPartial As Boolean) As Boolean
        Dim lBaseData As List(Of BaseData) = Nothing
        Dim lDeleted As List(Of BaseData) = Nothing
        Dim lPictures As List(Of BaseData) = New List(Of BaseData)

        ' Snapshot of the watermark at entry. It is compared at the end to decide whether a state
        ' change must be raised.
        Dim dtLastUserUpdatedAt As DateTime = m_dtLastUserUpdatedAt

        Dim sErr As String = ""
        Dim bReturn As Boolean = False
        Try

            Dim lData As List(Of Cardholder) = Nothing
            If m_bDoDBQuery Then

                Dim dtRet As DataTable = GetUsers(API, bPartial, sErr)
                If dtRet IsNot Nothing Then
                    lBaseData = New List(Of BaseData)
                    lDeleted = New List(Of BaseData)

                    For Each dr As DataRow In dtRet.Rows
                        If dr("ModifiedDateTime") IsNot Nothing Then
                            Dim dtModified As DateTime = dr("ModifiedDateTime")
                            ' Moves the watermark forward to the newest ModifiedDateTime in this
                            ' result, in full runs as well as partial ones.
                            If (m_dtLastUserUpdatedAt = dtModified And m_dtLastUserUpdatedAt.Millisecond < dtModified.Millisecond) Or m_dtLastUserUpdatedAt < dtModified Then m_dtLastUserUpdatedAt = dtModified
                        End If
                        Dim bIgnore As Boolean = False
                        ' Only partial runs decide removals row by row. Deleted cardholders are
                        ' removed, and so are cardholders whose ActiveColumn is null or below 1
                        ' when only_cardholders_with_badges is set. ActiveColumn is the MAX of the
                        ' joined active-badge cardholder id.
                        If bPartial Then
                            bIgnore = NullToBoolean(dr("DeleteFlag"))
                            If bIgnore = False AndAlso m_bOnlyCardholdersWithBadges Then
                                bIgnore = NullToInteger(dr("ActiveColumn"), -1) < 1
                            End If
                        End If

                        If bIgnore Then
                            'the BaseData object is enough information to know which records to delete
                            Dim bd As New BaseData
                            bd.external_id = NullToInteger(dr("CardholderId"), -1)
                            lDeleted.Add(bd)
                        Else
                            Dim o As BaseData = MapUser(dr)
                            If o IsNot Nothing Then lBaseData.Add(o)
                        End If

                    Next

                Else
                    RaiseEvent RaiseloggedEvent("Failed to get users from DB: " & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                End If


            Else
                'access database only
                lData = API.DB.GetCardholders(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                If lData IsNot Nothing Then
                    lBaseData = New List(Of BaseData)
                    For Each d As Cardholder In lData
                        Dim o As BaseData = MapUser(d)
                        If o IsNot Nothing Then lBaseData.Add(o)
                    Next
                End If
            End If


            ' Full runs ask GetDeletedRecords to compare against everything just loaded. Partial
            ' runs use the rows flagged above instead.
            If Not bPartial Then
                If lBaseData IsNot Nothing Then
                    lDeleted = GetDeletedRecords.Invoke("users", lBaseData)
                    If lDeleted IsNot Nothing AndAlso lDeleted.Count > 0 Then RaiseUsersRemoved(lDeleted)
                End If
            Else
                If lDeleted IsNot Nothing AndAlso lDeleted.Count > 0 Then RaiseUsersRemoved(lDeleted)
            End If

            If lBaseData IsNot Nothing Then

                If lBaseData IsNot Nothing AndAlso lBaseData.Count > 0 Then RaiseUsersUpdated(lBaseData)

                ' Example: 250 users with picture files and a batch size of 100 produce three
                ' events, with 100, 100 and 50 pictures.
                For Each u As BaseData In lBaseData
                    Dim p As BaseData = MapPicture(u)
                    If p IsNot Nothing Then lPictures.Add(p)
                    If lPictures.Count >= m_iPicturesPerBatch Then
                        RaisePicturesUpdated(lPictures)
                        lPictures.Clear()
                    End If
                Next
                If lPictures.Count > 0 Then RaisePicturesUpdated(lPictures)


                If m_dtLastUserUpdatedAt > dtLastUserUpdatedAt Then RaiseTableStateChangedFromDataManager("last_user_updated_at", m_dtLastUserUpdatedAt)
                bReturn = True
            End If
        Catch ex As Exception
            RaiseEvent RaiseloggedEvent("Error Updating Users: " & GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Follows the same pattern as UpdateUsers, but for badges. Each badge is linked to a local
    ''' user id through a users hash keyed by prefixed external_id. It is marked BLOCKED when that
    ''' user's external_data_2, the source Blocked value, is true. Returns False when the direct
    ''' query fails or an exception occurs.
    ''' </summary>
    Private Function UpdateBadges(ByVal API As SMS_API, ByVal bPartial As Boolean) As Boolean
        Dim bRet As Boolean = True
        Dim sErr As String = ""
        Dim lBaseData As New List(Of BaseData)
        Dim lDeleted As List(Of BaseData) = Nothing


        Dim dbconn As System.Data.Common.DbConnection = Nothing
        Dim htUsers As Hashtable = Nothing

        Dim dtLastBadgeUpdatedAt As DateTime = m_dtLastBadgeUpdatedAt

        Try
            dbconn = Me.g_dbconn.CreateDbConnection(sErr)
            dbconn.Open()

            ' Whole local user rows keyed by external_id, so MapBadge gets both the id and the
            ' blocked flag without a query for each badge.
            htUsers = UserDataHash(dbconn)

            If m_bDoDBQuery Then
                Dim dtRet As DataTable = GetBadges(API, bPartial, sErr)

                If dtRet IsNot Nothing Then
                    lDeleted = New List(Of BaseData)
                    For Each dr As DataRow In dtRet.Rows
                        If dr("ModifiedDateTime") IsNot Nothing Then
                            Dim dtModified As DateTime = dr("ModifiedDateTime")
                            ' The badge watermark moves only forward, to the newest
                            ' ModifiedDateTime seen in this result.
                            If m_dtLastBadgeUpdatedAt < dtModified Then m_dtLastBadgeUpdatedAt = dtModified
                        End If
                        Dim bIgnore As Boolean = False
                        If bPartial Then
                            bIgnore = NullToBoolean(dr("DeleteFlag"))
                            ' In partial runs with only_cardholders_with_badges set, a badge whose
                            ' CardholderID is null or below 1 (no active cardholder) is reported
                            ' as removed.
                            If bIgnore = False AndAlso Me.m_bOnlyCardholdersWithBadges Then
                                bIgnore = NullToInteger(dr("CardholderID"), -1) < 1
                            End If
                        End If

                        If bIgnore Then
                            'the BaseData object is enough information to know which records to delete
                            Dim d As New BaseData
                            d.external_id = NullToInteger(dr("BadgeID"), -1)
                            lDeleted.Add(d)
                        Else
                            Dim b As BaseData = MapBadge(dr, htUsers, dbconn)
                            If b IsNot Nothing Then lBaseData.Add(b)
                        End If
                    Next
                Else
                    RaiseEvent RaiseloggedEvent("Failed to get badges from DB: " & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                    Return False
                End If

            Else
                ' On the API path, a Nothing credential list leaves lBaseData as the empty list
                ' created at the top.
                Dim l As List(Of Credential) = API.DB.GetCredentials(Nothing, Nothing, Nothing, Nothing)
                If l IsNot Nothing Then
                    lBaseData = New List(Of BaseData)
                    For Each d As Credential In l
                        Dim b As BaseData = MapBadge(d, htUsers, dbconn)
                        If b IsNot Nothing Then lBaseData.Add(b)
                    Next
                End If
            End If

            If Not bPartial Then

                If lBaseData IsNot Nothing Then
                    lDeleted = GetDeletedRecords.Invoke("badges", lBaseData)
                    If lDeleted IsNot Nothing AndAlso lDeleted.Count > 0 Then RaiseBadgesRemoved(lDeleted)
                End If
            Else
                If lDeleted IsNot Nothing AndAlso lDeleted.Count > 0 Then RaiseBadgesRemoved(lDeleted)
            End If

            If lBaseData IsNot Nothing AndAlso lBaseData.Count > 0 Then RaiseBadgesUpdated(lBaseData)
            If m_dtLastBadgeUpdatedAt > dtLastBadgeUpdatedAt Then RaiseTableStateChangedFromDataManager("last_badge_updated_at", m_dtLastBadgeUpdatedAt)
            bRet = True
        Catch ex As Exception

            ' On failure, the local connection is closed here before the error is logged.
            If dbconn IsNot Nothing AndAlso Not dbconn.State = ConnectionState.Closed Then
                dbconn.Close()
                dbconn.Dispose()

            End If

            RaiseEvent RaiseloggedEvent("Failed to Update badges: " & Ralvaria.Utilities.modGeneral.GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
            bRet = False
        End Try
        Return bRet

    End Function

    ''' <summary>
    ''' Builds one door from each source device. The door shares the device's id, uses the reader
    ''' made from the same device as its entry reader, and takes the device's area as zone 2. Door
    ''' sides that are still empty then get the default zone. Returns True whenever the device list
    ''' was fetched, whatever was mapped.
    ''' </summary>
    Private Function UpdateDoors(ByVal API As SMS_API) As Boolean
        Dim lData As List(Of DBObject) = Nothing
        Dim lBaseData As New List(Of BaseData)
        Dim lDeleted As List(Of BaseData) = Nothing
        Dim dbconn As System.Data.Common.DbConnection = Nothing

        Dim bRet = False

        Try

            dbconn = Me.g_dbconn.CreateDbConnection()
            dbconn.Open()
            lData = GetDevices(API)
            If lData IsNot Nothing Then

                'gather needed data
                Dim htZone As Hashtable = CreateHash("zones", dbconn)
                Dim htReader As Hashtable = CreateHash("readers", dbconn)


                Dim cnt = 0

                'map data
                For Each o As DBObject In lData
                    cnt = cnt + 1
                    Dim Door As BaseData = MapDoor(o, htReader, htZone, dbconn)
                    If Door IsNot Nothing Then lBaseData.Add(Door)
                Next

                ' Removals are computed from the mapped doors before the default-zone fill, which
                ' changes only zone ids.
                lDeleted = GetDeletedRecords.Invoke("doors", lBaseData)
                If lDeleted IsNot Nothing AndAlso lDeleted.Count > 0 Then RaiseDoorsRemoved(lDeleted)
                If lBaseData IsNot Nothing Then
                    ' Example: with default zone 3, a door mapped with zone_2 = 9 and zone_1 = 0
                    ' leaves with zone_1 = 3 and zone_2 = 9. With default zone -1, both sides stay
                    ' as mapped.
                    If m_iDefaultZone > 0 Then
                        'does not make sense to have doors with no zone, even the front door 
                        'needs to be assigned to either the inside or the outside zone 
                        'in Zenbebex they have 1 zone that contains all doors, which is "0".
                        'So you could assume that 'zone 0 contains zone 1' by default

                        For Each d As DoorData In lBaseData
                            If d.zone_1_id <= 0 Then d.zone_1_id = m_iDefaultZone
                            If d.zone_2_id <= 0 Then d.zone_2_id = m_iDefaultZone
                        Next
                    End If
                    ' This update event is raised even when the list is empty.
                    RaiseDoorsUpdated(lBaseData)
                End If
                bRet = True
            End If
        Catch ex As Exception

            bRet = False
            RaiseEvent RaiseloggedEvent("Error Updating Doors: " & GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        Finally
            If dbconn IsNot Nothing Then
                If Not dbconn.State = ConnectionState.Closed Then dbconn.Close()
                dbconn.Dispose()
                dbconn = Nothing
            End If
        End Try


        Return bRet
    End Function

    ''' <summary>
    ''' Loads the assignments of users to zones. Source cardholder, area and timezone ids are mapped
    ''' to local ids through three hashtables built up front. Partial direct-SQL runs treat deleted
    ''' rows, rows without a cardholder and blocked rows as removals keyed by AreaAccessID.
    ''' </summary>
    Private Function UpdateUserZones(ByVal API As SMS_API, ByVal bPartial As Boolean) As Boolean
        Dim dbconn As System.Data.Common.DbConnection = Nothing
        Dim sErr As String = ""

        Dim lBaseData As New List(Of BaseData)
        Dim lDeleted As List(Of BaseData) = Nothing

        Dim bReturn As Boolean = False
        Dim dtLastUserZoneUpdatedAt As DateTime = m_dtLastUserZoneUpdatedAt

        Try
            dbconn = Me.g_dbconn.CreateDbConnection()
            dbconn.Open()

            'gather data
            Dim htUsers As Hashtable = CreateHash("users", dbconn)
            Dim htZones As Hashtable = CreateHash("zones", dbconn)
            Dim htTimezones As Hashtable = CreateHash("timezones", dbconn)

            If m_bDoDBQuery Then
                Dim dtRet As DataTable = GetAreaAccesses(API, bPartial, sErr)
                If dtRet IsNot Nothing Then
                    lDeleted = New List(Of BaseData)
                    For Each dr As DataRow In dtRet.Rows
                        If dr("ModifiedDateTime") IsNot Nothing Then
                            Dim dtModified As DateTime = dr("ModifiedDateTime")
                            If m_dtLastUserZoneUpdatedAt < dtModified Then m_dtLastUserZoneUpdatedAt = dtModified
                        End If
                        ' Full direct-SQL runs already filter out deleted rows in SQL. A flagged
                        ' row that still appears goes into lDeleted, which the full-run branch
                        ' below then replaces with the GetDeletedRecords result.
                        Dim bIgnore As Boolean = NullToBoolean(dr("DeleteFlag"))
                        If bPartial Then
                            bIgnore = NullToBoolean(dr("DeleteFlag"))
                            If bIgnore = False Then bIgnore = NullToInteger(dr("CardholderID"), -1) < 1
                            If bIgnore = False Then bIgnore = NullToBoolean(dr("Blocked"))
                        End If


                        If bIgnore Then
                            'the BaseData object is enough information to know which records to delete
                            Dim d As New BaseData
                            d.external_id = NullToInteger(dr("AreaAccessID"), -1)
                            lDeleted.Add(d)
                        Else
                            ' MapUsersZones returns Nothing for blocked rows, and those rows are
                            ' dropped.
                            Dim o As BaseData = MapUsersZones(dr, htUsers, htZones, htTimezones)
                            If o IsNot Nothing Then lBaseData.Add(o)
                        End If

                    Next
                Else
                    RaiseEvent RaiseloggedEvent("Failed to get Users Zones from DB: " & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                    Return False
                End If

            Else
                'Use access DB

                'map all data
                Dim l As List(Of AreaAccess) = GetAreaAccesses(API)
                If l IsNot Nothing Then
                    Dim cnt = 0
                    For Each aa As AreaAccess In l
                        cnt = cnt + 1
                        Dim o As BaseData = MapUsersZones(aa, htUsers, htZones, htTimezones)
                        If o IsNot Nothing Then lBaseData.Add(o)
                    Next
                End If
            End If

            If Not bPartial Then
                If lBaseData IsNot Nothing Then
                    lDeleted = GetDeletedRecords.Invoke("users_zones", lBaseData)
                    If lDeleted IsNot Nothing AndAlso lDeleted.Count > 0 Then RaiseUsersZonesRemoved(lDeleted)
                End If
            Else
                If lDeleted IsNot Nothing AndAlso lDeleted.Count > 0 Then RaiseUsersZonesRemoved(lDeleted)
            End If

            If lBaseData IsNot Nothing AndAlso lBaseData.Count > 0 Then RaiseUsersZonesUpdated(lBaseData)
            If m_dtLastUserZoneUpdatedAt > dtLastUserZoneUpdatedAt Then RaiseTableStateChangedFromDataManager("last_user_zone_updated_at", m_dtLastUserZoneUpdatedAt)
            bReturn = True
        Catch ex As Exception

            RaiseEvent RaiseloggedEvent("Error Updating Users Zones: " & GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try

        Return bReturn
    End Function

    'Get badge_activities
    Private Function UpdateActivities(ByVal API As SMS_API) As Boolean

        Dim bReturn = False
        Dim sErr As String = ""

        Dim lBaseData As New List(Of BaseData)
        ' Raises a default watermark to NEW_DT. GetTransactions then starts from the later of this
        ' value and one day ago.
        If m_dtLastEventTime < NEW_DT Then
            m_dtLastEventTime = NEW_DT
        End If

        'get the transactions
        Dim lData As List(Of DBObject) = GetTransactions(API)
        Dim lDoorTransaction As New List(Of ZenbebexTransaction)


        ' Keeps only transactions whose high code part is 2 or less, the same filter
        ' HandleAPITransaction applies to pushed transactions.
        For Each vdbo As DBObject In lData
            Dim trans As Transaction = vdbo
            Dim vt As New ZenbebexTransaction(trans)
            If vt.transCodeHi <= 2 Then
                lDoorTransaction.Add(vt)
            End If
        Next

        Dim htUser As Hashtable = Nothing
        Dim htBadge As Hashtable = Nothing
        Dim htreader As Hashtable = Nothing
        Dim htZone As Hashtable = Nothing

        Dim dbconn As System.Data.Common.DbConnection = Nothing
        bReturn = True
        If lDoorTransaction.Count > 0 Then
            Try
                dbconn = Me.g_dbconn.CreateDbConnection(sErr)
                dbconn.Open()
                ' Example: with 5 door transactions, all four hashtables reach the callback as
                ' Nothing. With 6, users, badges (keyed by badge_no), zones and readers are each
                ' loaded once.
                If lDoorTransaction.Count > iLOAD_INDIVIDUALLY_IF_GREATER Then
                    'Get the needed hash tables
                    htUser = CreateHash("users", dbconn)
                    htBadge = CreateBadgesHash(dbconn)
                    htZone = CreateHash("zones", dbconn)
                    htreader = CreateHash("readers", dbconn)
                End If

                Dim bNewTime As Boolean = False
                For Each dt As ZenbebexTransaction In lDoorTransaction
                    Dim d As BaseData = mapBadgeActivity.Invoke(dt, htUser, htBadge, htreader, htZone, dbconn)

                    If d IsNot Nothing Then
                        ' Only strictly later timestamps move the watermark. Transactions that map
                        ' to Nothing never move it.
                        If dt.timestamp > m_dtLastEventTime Then
                            bNewTime = True
                            m_dtLastEventTime = dt.timestamp
                        End If
                        lBaseData.Add(d)
                    End If

                Next
                If bNewTime Then RaiseTableStateChangedFromDataManager("last_event_time", m_dtLastEventTime)
                If lBaseData.Count > 0 Then RaiseActivitiesAdded(lBaseData)

            Catch ex As Exception
                RaiseEvent RaiseloggedEvent("Failed to update badge_activities: " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                bReturn = False
            End Try

        End If
        Return bReturn
    End Function

    'Get user_last_zone and update or insert every user
    Private Function UpdateUsersLastZones(ByVal API As SMS_API) As Boolean

        Dim bReturn = False
        Dim sErr As String = ""

        If m_dtLastEventTime < NEW_DT Then
            m_dtLastEventTime = NEW_DT
        End If

        Dim lBaseData As New List(Of BaseData)
        'get the transactions
        Dim lData As List(Of DBObject) = GetTransactions(API)
        Dim lDoorTransaction As New List(Of ZenbebexTransaction)


        For Each vdbo As DBObject In lData
            Dim trans As Transaction = vdbo
            Dim vt As New ZenbebexTransaction(trans)
            If vt.transCodeHi <= 2 Then
                lDoorTransaction.Add(vt)
            End If
        Next

        Dim htreader As Hashtable = Nothing
        Dim htZone As Hashtable = Nothing

        Dim dbconn As System.Data.Common.DbConnection = Nothing
        bReturn = True
        If lDoorTransaction.Count > 0 Then
            Try
                dbconn = Me.g_dbconn.CreateDbConnection(sErr)
                dbconn.Open()
                If lDoorTransaction.Count > iLOAD_INDIVIDUALLY_IF_GREATER Then
                    'Get the needed hash tables
                    htZone = CreateHash("zones", dbconn)
                    htreader = CreateHash("readers", dbconn)
                End If

                Dim bNewTime As Boolean = False
                For Each dt As ZenbebexTransaction In lDoorTransaction
                    Dim d As BaseData = mapUserLastZone.Invoke(dt, htreader, htZone, dbconn)

                    If d IsNot Nothing Then
                        If dt.timestamp > m_dtLastEventTime Then
                            bNewTime = True
                            m_dtLastEventTime = dt.timestamp
                        End If
                        lBaseData.Add(d)
                    End If

                Next
                If bNewTime Then RaiseTableStateChangedFromDataManager("last_event_time", m_dtLastEventTime)
                If lBaseData.Count > 0 Then RaiseUsersLastZoneUpdated(lBaseData)

            Catch ex As Exception
                RaiseEvent RaiseloggedEvent("Failed to update badge_activities: " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                bReturn = False
            Finally
                If dbconn IsNot Nothing Then
                    If Not dbconn.State = ConnectionState.Closed Then dbconn.Close()
                    dbconn.Dispose()
                    dbconn = Nothing
                End If
            End Try

        End If
        Return bReturn

    End Function
    ''' <summary>
    ''' Builds the cardholder query on the source database: one grouped row per cardholder, filtered
    ''' by the user watermark in partial runs.
    ''' </summary>
    Private Function GetUsers(ByVal API As SMS_API, ByVal bPartial As Boolean, ByRef sErr As String) As DataTable
        Dim paramList As New List(Of System.Data.Common.DbParameter)
        Dim sSQL = ""
        Dim sGroupBy As String = "GROUP BY ac.CardholderID "

        ' Groups by CardholderID and takes MAX of every column, so a cardholder with several
        ' active badges still yields one row. ActiveColumn is null when the cardholder has no
        ' active badge. Cardholder ids of 2 and below are always left out.
        sSQL = " SELECT MAX(ac.CardholderID) as CardholderID, MAX(ac.lastname) as LastName, 
                          MAX(ac.FirstName) as FirstName, MAX(ac.Image) as Image, MAX(CONVERT(int, ac.Blocked)) as Blocked, 
                          MAX(ac.Expiration) as Expiration, MAX(ac.Activation) as Activation,
                          MAX(ab.CardHolderId) as ActiveColumn, MAX(CONVERT(int, ac.DeleteFlag)) as DeleteFlag, 
                          MAX(ac.ModifiedDateTime) as ModifiedDateTime
                          FROM [dbo].[Cardholder] ac
                          LEFT JOIN [dbo].[vw_CardholderActiveBadge] ab ON ac.CardholderID = ab.CardholderID 
                          WHERE ac.CardholderId > 2 "
        ' Partial runs fetch every row modified after the watermark, deleted rows included, so
        ' they can become removals. Full runs fetch only cardholders that are not deleted,
        ' optionally only those with an active badge.
        If bPartial Then
            If Me.m_dtLastUserUpdatedAt < NEW_DT Then
                Me.m_dtLastUserUpdatedAt = NEW_DT
            End If
            'add new parameter
            Dim strModified As String = Format(m_dtLastUserUpdatedAt, "yyyy-MM-dd HH:mm:ss.fff")
            paramList.Add(Me.g_dbconn.NewDbParameter("Modified", DbType.DateTime, strModified))
            sSQL = sSQL & " AND ac.ModifiedDateTime > @Modified "
        Else    'full sync
            If m_bOnlyCardholdersWithBadges Then
                sSQL = sSQL & " AND ac.DeleteFlag = 0 AND ab.CardholderId IS NOT NULL "
            Else
                sSQL = sSQL & " AND ac.DeleteFlag = 0 "
            End If
        End If
        sSQL = sSQL & sGroupBy
        Dim dbconn2 As New cDb

        ' Runs on the API's SQL connection with a new cDb, so it reads the source database, not
        ' the local one.
        Return dbconn2.GetDataTableBySQL(sSQL, paramList, API.DB.SQLConnection, Nothing, sErr)

    End Function
    ''' <summary>
    ''' Returns every badge with its active cardholder link, if any. Partial runs take rows modified
    ''' after the badge watermark; full runs take only badges that are not deleted and have an
    ''' active cardholder.
    ''' </summary>
    Private Function GetBadges(ByVal API As SMS_API, ByVal bPartial As Boolean, ByRef sErr As String) As DataTable
        Dim sSQL = "SELECT Badge.*, ActiveBadge.CardholderID FROM [dbo].[Badge]  
                     LEFT JOIN [dbo].[ActiveBadge] ON Badge.BadgeID = ActiveBadge.BadgeID
                     WHERE Badge.BadgeID > 0 "

        Dim paramList As New List(Of System.Data.Common.DbParameter)
        If bPartial Then
            If Me.m_dtLastBadgeUpdatedAt < NEW_DT Then
                Me.m_dtLastBadgeUpdatedAt = NEW_DT
            End If
            Dim strModified As String = Format(m_dtLastBadgeUpdatedAt, "yyyy-MM-dd HH:mm:ss.fff")
            paramList.Add(Me.g_dbconn.NewDbParameter("Modified", DbType.DateTime, strModified))
            sSQL = sSQL & " AND [ModifiedDateTime] > @Modified "
        Else
            sSQL = sSQL & " AND [DeleteFlag] = 0 AND ActiveBadge.CardholderID IS NOT NULL "
        End If
        Dim dbconn2 As New cDb
        Return dbconn2.GetDataTableBySQL(sSQL, paramList, API.DB.SQLConnection, Nothing, sErr)

    End Function
    ''' <summary>
    ''' API-list variant that returns credentials as DBObject. A Nothing result from the API gives
    ''' an empty list.
    ''' </summary>
    Private Function GetBadges(ByVal API As SMS_API) As List(Of DBObject)
        Dim l As New List(Of DBObject)
        Dim lData As List(Of Credential) = API.DB.GetCredentials(Nothing, Nothing, Nothing, Nothing)
        If lData IsNot Nothing Then l.AddRange(lData)
        Return l
    End Function
    ''' <summary>
    ''' Source areas as DBObject; a Nothing result from the API gives an empty list, which the
    ''' generic update treats as success.
    ''' </summary>
    Private Function GetZones(ByVal API As SMS_API) As List(Of DBObject)

        Dim l As New List(Of DBObject)
        Dim lData As List(Of Area) = API.DB.GetAreas(Nothing, Nothing, Nothing)
        If lData IsNot Nothing Then l.AddRange(lData)
        Return l
    End Function
    ''' <summary>
    ''' Passes 1 as the fourth filter of GetDevices. This one device list feeds both readers and
    ''' doors.
    ''' </summary>
    Private Function GetDevices(ByVal API As SMS_API) As List(Of DBObject)
        Dim l As New List(Of DBObject)
        Dim lData As List(Of Device) = API.DB.GetDevices(Nothing, Nothing, Nothing, 1, Nothing, Nothing)
        If lData IsNot Nothing Then l.AddRange(lData)

        Return l
    End Function

    ''' <summary>
    ''' Returns area accesses of cardholders that hold an active badge, one row per AreaAccessID,
    ''' sorted by that id. sGroupBy is empty, so the grouping comes from sOrderBy. Partial runs
    ''' filter on the user-zone watermark; full runs drop deleted and blocked rows.
    ''' </summary>
    Private Function GetAreaAccesses(ByVal API As SMS_API, ByVal bPartial As Boolean, ByRef sErr As String) As DataTable

        Dim paramList As New List(Of System.Data.Common.DbParameter)
        Dim sSqL As String = ""
        Dim sOrderBy As String = ""
        Dim sGroupBy As String = ""


        sOrderBy = " GROUP BY aa.AreaAccessID
                     ORDER BY MAX(aa.AreaAccessID)  "

        sSqL = "SELECT MAX(aa.AreaAccessID) as AreaAccessID, MAX(aa.CardholderID) as CardholderID, 
                         MAX(aa.AreaID) as AreaID, MAX(aa.TimezoneID) as TimezoneID, MAX(CONVERT(INT, aa.DeleteFlag)) as DeleteFlag,
                         MAX(aa.ModifiedDateTime) as ModifiedDateTime, MAX(CONVERT(INT, aa.Blocked)) as Blocked
                         FROM [dbo].[AreaAccess] aa
                         INNER JOIN [dbo].[ActiveBadge] ab ON ab.CardholderID = aa.CardholderID	
                         WHERE aa.CardholderId > 2 "

        If bPartial Then
            If Me.m_dtLastUserZoneUpdatedAt < NEW_DT Then
                Me.m_dtLastUserZoneUpdatedAt = NEW_DT
            End If
            Dim strModified As String = Format(m_dtLastUserZoneUpdatedAt, "yyyy-MM-dd HH:mm:ss.fff")
            paramList.Add(Me.g_dbconn.NewDbParameter("Modified", DbType.DateTime, strModified))
            sSqL = sSqL & " AND [ModifiedDateTime] > @Modified "
        Else
            sSqL = sSqL & " AND DeleteFlag=0 AND Blocked=0 AND ab.CardholderID IS NOT NULL "
        End If
        sSqL = sSqL & sGroupBy
        sSqL = sSqL & sOrderBy
        Dim dbconn2 As New cDb
        Return dbconn2.GetDataTableBySQL(sSqL, paramList, API.DB.SQLConnection, Nothing, sErr)

    End Function
    ''' <summary>
    ''' API path: the full area access list, or Nothing when the API returns Nothing, in which case
    ''' no user zones are mapped.
    ''' </summary>
    Private Function GetAreaAccesses(ByVal API As SMS_API) As List(Of AreaAccess)
        Return API.DB.GetAreaAccesses(Nothing, Nothing, Nothing)
    End Function
    ''' <summary>
    ''' Reads timezones from the vw_TimezoneUse view on the source database. sErr is local, so a
    ''' failed query shows only as a Nothing result, which UpdateGenericTableDatabase logs as a
    ''' failure.
    ''' </summary>
    Private Function GetTimezones(ByVal API As SMS_API) As DataTable
        Dim sErr = ""
        Dim sSQL As String = "SELECT TimezoneID, Caption FROM vw_TimezoneUse "

        Dim dbconn2 As New cDb
        Return dbconn2.GetDataTableBySQL(sSQL, API.DB.SQLConnection, Nothing, sErr)

    End Function

    ''' <summary>
    ''' Reads intervals that are not deleted. All columns are read because MapTimezoneIntervals
    ''' needs the interval times and all seven day flags.
    ''' </summary>
    Private Function GetTimezoneIntervals(ByVal API As SMS_API) As DataTable

        Dim sErr = ""
        Dim sSQL As String = "SELECT * FROM TimezoneInterval WHERE DeleteFlag = 0 "

        Dim dbconn2 As New cDb
        Return dbconn2.GetDataTableBySQL(sSQL, API.DB.SQLConnection, Nothing, sErr)
    End Function

    ''' <summary>
    ''' The window starts at the later of one day ago and the event watermark. Example: if the last
    ''' event was three days ago, reading starts at now minus one day; if it was ten minutes ago,
    ''' reading starts there. Never returns Nothing.
    ''' </summary>
    Private Function GetTransactions(ByVal API As SMS_API) As List(Of DBObject)

        Dim dtStart As DateTime = DateTime.Now.AddDays(-1)
        If m_dtLastEventTime > dtStart Then
            dtStart = m_dtLastEventTime
        End If
        Dim lBaseData As New List(Of DBObject)
        Dim lData As List(Of Transaction) = API.DB.GetTransactions(dtStart, Nothing, Nothing, Nothing, Nothing)
        If lData IsNot Nothing Then lBaseData.AddRange(lData)

        Return lBaseData

    End Function

    ''' <summary>
    ''' Maps an API cardholder. external_data holds the portrait file name that MapPicture later
    ''' reads. external_data_2 holds the blocked flag that MapBadge reads back to mark badges
    ''' BLOCKED.
    ''' </summary>
    Private Function MapUser(ByVal c As Cardholder) As BaseData
        Dim u As UserData = Nothing
        If c IsNot Nothing Then
            u = New UserData()
            u.external_id = c.cardholderID
            u.external_data = c.portraitPath
            u.external_data_2 = c.blocked
            u.first_name = c.firstname
            u.last_name = c.lastname
            u.end_date = c.expiration
            u.start_date = c.activation
        End If

        Return u
    End Function
    ''' <summary>
    ''' DataRow version for the direct-SQL path. Null text columns become empty strings, and the
    ''' dates go through NullToDate.
    ''' </summary>
    Private Function MapUser(ByVal dr As DataRow) As BaseData
        Dim u As UserData = Nothing
        If dr IsNot Nothing Then
            u = New UserData()
            u.external_id = NullToString(dr("CardholderID"), "")
            u.external_data = NullToString(dr("Image"), "")
            u.external_data_2 = NullToString(dr("Blocked"), "")
            u.first_name = NullToString(dr("FirstName"), "")
            u.last_name = NullToString(dr("LastName"), "")
            u.end_date = NullToDate(dr("Expiration"))
            u.start_date = NullToDate(dr("Activation"))
        End If

        Return u
    End Function
    ''' <summary>
    ''' Builds a picture record from the portrait file named in external_data. The subfolder is the
    ''' number before the first dot, modulo 64, under the Portraits folder of the data directory.
    ''' Example: 1234.jpg is read from Portraits\18\1234.jpg, since 1234 mod 64 = 18. Returns
    ''' Nothing when pictures are off, the file is missing or the image cannot be read.
    ''' </summary>
    Private Function MapPicture(ByVal ud As BaseData) As BaseData

        Dim p As PictureData = Nothing
        Dim sPictureFile As String = ""
        If ud.external_data IsNot Nothing AndAlso Not String.IsNullOrEmpty(ud.external_data) Then
            Dim iFolder As Integer = CInt(ud.external_data.Split(CChar("."))(0)) Mod 64
            sPictureFile = m_sDataDirectory & "\Portraits\" & iFolder & "\" & ud.external_data
        End If
        If m_bDownloadPictures AndAlso Not String.IsNullOrEmpty(sPictureFile) AndAlso IO.File.Exists(sPictureFile) Then
            Try
                ' The bytes are decoded into an Image and re-encoded by ImageToByteArray, so a
                ' file that is not a valid image fails here and is logged rather than passed on.
                Dim byteBLOBData As Byte() = Ralvaria.Forms.modImageProcessing.ImageToByteArray(Image.FromStream(New MemoryStream(File.ReadAllBytes(sPictureFile))))
                If byteBLOBData IsNot Nothing Then
                    p = New PictureData
                    p.external_id = ud.external_id
                    p.picture = byteBLOBData
                End If
            Catch ex As Exception
                RaiseEvent RaiseloggedEvent("Failed to get image from cardholder: " & ex.Message & " Cardholder External ID-" & ud.external_id, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
            End Try
        End If

        Return p
    End Function
    ''' <summary>
    ''' Takes the local user from the hash when present. Otherwise it falls back to two queries for
    ''' this badge on the local database, one for the user id and one for the blocked flag. invalid
    ''' is either BLOCKED or empty, and no facility code is set.
    ''' </summary>
    Private Function MapBadge(ByVal c As Credential, ByVal htUser As Hashtable, ByVal conn As System.Data.Common.DbConnection) As BaseData
        Dim b As BadgeData = Nothing

        If c IsNot Nothing Then
            b = New BadgeData()
            b.external_id = c.badgeID
            b.badge_no = c.encodedID

            If htUser IsNot Nothing AndAlso htUser.ContainsKey(GetExternalIDPrefix() & NullToString(c.cardholderID, "")) Then
                Dim ud As UserData = htUser(GetExternalIDPrefix() & NullToString(c.cardholderID, ""))
                b.user_id = ud.id
                b.invalid = IIf(NullToBoolean(ud.external_data_2), "BLOCKED", "")
            Else
                b.user_id = Me.g_dbconn.GetIDFromField(GetExternalIDPrefix() & c.cardholderID.ToString, "users", "external_id", 1, False, conn, Nothing, False)
                Dim bInvalid As Boolean = NullToBoolean(Me.g_dbconn.GetFieldFromField(GetExternalIDPrefix() & c.cardholderID.ToString, "users", "external_data_2", "", conn, Nothing, "external_id", ""))
                b.invalid = IIf(bInvalid, "BLOCKED", "")

            End If



        End If

        Return b
    End Function
    ''' <summary>
    ''' DataRow version; it also copies IssueCode into facility_code and otherwise resolves the user
    ''' the same way as the Credential version.
    ''' </summary>
    Private Function MapBadge(ByVal dr As DataRow, ByVal htUser As Hashtable, ByVal conn As System.Data.Common.DbConnection) As BaseData
        Dim b As BadgeData = Nothing

        If dr IsNot Nothing Then
            b = New BadgeData()
            b.external_id = NullToString(dr("BadgeID"), "")
            b.badge_no = NullToString(dr("EncodedID"), "")
            b.facility_code = NullToString(dr("IssueCode"), "")

            If htUser IsNot Nothing AndAlso htUser.ContainsKey(GetExternalIDPrefix() & NullToString(dr("CardholderID"), "")) Then
                Dim ud As UserData = htUser(GetExternalIDPrefix() & NullToString(dr("CardholderID"), ""))
                b.user_id = ud.id
                b.invalid = IIf(NullToBoolean(ud.external_data_2), "BLOCKED", "")
            Else
                'We may need to again load the htUsers table
                'If not found there, then we need to search the database
                b.user_id = Me.g_dbconn.GetIDFromField(GetExternalIDPrefix() & NullToString(dr("CardholderID"), ""), "users", "external_id", 1, False, conn, Nothing, False)
                Dim bInvalid As Boolean = NullToBoolean(Me.g_dbconn.GetFieldFromField(GetExternalIDPrefix() & NullToString(dr("CardholderID"), ""), "users", "external_data_2", "", conn, Nothing, "external_id", ""))
                b.invalid = IIf(bInvalid, "BLOCKED", "")
            End If

        End If

        Return b
    End Function
    ''' <summary>
    ''' The area caption becomes the zone name and the area id its external id.
    ''' </summary>
    Private Function MapZones(ByVal o As DBObject) As BaseData
        Dim z As ZoneData = Nothing

        If o IsNot Nothing Then
            Dim a As Area = o
            z = New ZoneData()
            z.name = a.caption
            z.external_id = a.areaID

        End If

        Return z
    End Function
    ''' <summary>
    ''' parentID is kept in external_data because SendActivity sends it back as the controller id.
    ''' </summary>
    Private Function MapReaders(ByVal o As DBObject) As BaseData
        Dim r As ReaderData = Nothing

        If o IsNot Nothing Then
            Dim d As Device = o
            r = New ReaderData()
            r.name = d.caption
            r.external_id = d.deviceID
            r.external_data = d.parentID
        End If

        Return r
    End Function
    ''' <summary>
    ''' Takes reader and zone ids from the hashtables when present and from queries for this door
    ''' otherwise. Both hashtables must be non-Nothing, since ContainsKey is called on them
    ''' directly.
    ''' </summary>
    Private Function MapDoor(ByVal o As DBObject, ByVal htReader As Hashtable, ByVal htZone As Hashtable, ByVal conn As System.Data.Common.DbConnection) As BaseData
        Dim door As DoorData = Nothing

        If o IsNot Nothing Then
            Dim d As Device = o
            door = New DoorData()
            door.name = d.caption & " Door"
            door.external_id = d.deviceID
            If htReader.ContainsKey(GetExternalIDPrefix() & NullToString(d.deviceID, "")) Then
                door.external_entry_reader_id = htReader(GetExternalIDPrefix() & NullToString(d.deviceID, ""))
            Else
                door.external_entry_reader_id = Me.g_dbconn.GetIDFromField(GetExternalIDPrefix() & d.deviceID, "readers", "external_id", 1, False, conn, Nothing, False)
            End If
            If htZone.ContainsKey(GetExternalIDPrefix() & NullToString(d.areaID, "")) Then
                door.zone_2_id = htZone(GetExternalIDPrefix() & NullToString(d.areaID, ""))
            Else
                door.zone_2_id = Me.g_dbconn.GetIDFromField(GetExternalIDPrefix() & d.areaID, "zones", "external_id", 1, False, conn, Nothing, False)
            End If
        End If

        Return door
    End Function

    ''' <summary>
    ''' Skips blocked accesses. An id missing from a hashtable comes back from the indexer as
    ''' Nothing instead of throwing.
    ''' </summary>
    Private Function MapUsersZones(ByVal o As DBObject, ByVal htUser As Hashtable, ByVal htZone As Hashtable, ByVal htTimezones As Hashtable) As BaseData
        Dim uz As UserZoneData = Nothing

        If o IsNot Nothing Then
            Dim aa As AreaAccess = o
            If Not aa.blocked Then
                uz = New UserZoneData
                uz.external_id = aa.areaAccessID
                uz.zone_id = htZone(GetExternalIDPrefix() & NullToString(aa.areaID, ""))
                uz.user_id = htUser(GetExternalIDPrefix() & NullToString(aa.cardholderID, ""))
                uz.timezone_id = htTimezones(GetExternalIDPrefix() & NullToString(aa.timezoneID, ""))
            End If

        End If

        Return uz

    End Function
    ''' <summary>
    ''' DataRow version of the same mapping, reading the blocked flag and ids from the grouped area
    ''' access row.
    ''' </summary>
    Private Function MapUsersZones(ByVal dr As DataRow, ByVal htUser As Hashtable, ByVal htZone As Hashtable, ByVal htTimezones As Hashtable) As BaseData
        Dim uz As UserZoneData = Nothing

        If dr IsNot Nothing Then
            If Not NullToBoolean(dr("Blocked")) Then
                uz = New UserZoneData
                uz.external_id = NullToString(dr("AreaAccessID"), "")
                uz.zone_id = htZone(GetExternalIDPrefix() & NullToString(dr("AreaID"), ""))
                uz.user_id = htUser(GetExternalIDPrefix() & NullToString(dr("CardholderID"), ""))
                uz.timezone_id = htTimezones(GetExternalIDPrefix() & NullToString(dr("TimezoneID"), ""))
            End If

        End If

        Return uz

    End Function
    ''' <summary>
    ''' Maps a timezone row to its source id and caption.
    ''' </summary>
    Private Function MapTimezones(ByVal dr As DataRow) As BaseData
        Dim t As TimezoneData = Nothing

        If dr IsNot Nothing Then
            t = New TimezoneData
            t.external_id = NullToString(dr("TimezoneID"), "")
            t.name = NullToString(dr("Caption"), "")
        End If

        Return t
    End Function
    ''' <summary>
    ''' Keeps only the time of day of each interval bound, placed on one fixed calendar day so
    ''' intervals compare by time alone. Example: an IntervalStart of 08:30:15 on any date becomes
    ''' 08:30:15 on that fixed day. Rows whose timezone has no local record (id not above 0) are
    ''' dropped.
    ''' </summary>
    Private Function MapTimezoneIntervals(ByVal dr As DataRow, ByVal htTimezones As Hashtable, ByVal conn As System.Data.Common.DbConnection) As BaseData
        Dim ti As TimezoneIntervalData = Nothing
        If dr IsNot Nothing Then

            'we need to first determine the timezone ID for the related timezone
            'to save time, attempt to first get this from the timezones hash, then conn
            Dim iTimezoneId As Integer = -1
            If htTimezones.ContainsKey(GetExternalIDPrefix() & NullToString(dr("TimezoneID"), "")) Then
                iTimezoneId = htTimezones(GetExternalIDPrefix() & NullToString(dr("TimezoneID"), ""))
            Else
                iTimezoneId = Me.g_dbconn.GetIDFromField(GetExternalIDPrefix() & NullToInteger(dr("TimezoneID"), -1), "timezones", "external_id", 1, False, Nothing, Nothing, False)
            End If

            If iTimezoneId > 0 Then
                ti = New TimezoneIntervalData
                ti.timezone_id = iTimezoneId
                ti.external_id = NullToString(dr("TimezoneIntervalID"), "")

                Dim dtStart As DateTime = NullToDate(dr("IntervalStart"))
                Dim dtStop As DateTime = NullToDate(dr("IntervalStop"))
                ti.start_time = New DateTime(2021, 1, 1, dtStart.Hour, dtStart.Minute, dtStart.Second)
                ti.end_time = New DateTime(2021, 1, 1, dtStop.Hour, dtStop.Minute, dtStop.Second)
                ti.sunday = NullToBoolean(dr("Sunday"), False)
                ti.monday = NullToBoolean(dr("Monday"), False)
                ti.tuesday = NullToBoolean(dr("Tuesday"), False)
                ti.wednesday = NullToBoolean(dr("Wednesday"), False)
                ti.thursday = NullToBoolean(dr("Thursday"), False)
                ti.friday = NullToBoolean(dr("Friday"), False)
                ti.saturday = NullToBoolean(dr("Saturday"), False)

            End If


        End If
        Return ti
    End Function

#Region "Open and Close API"

    ''' <summary>
    ''' Creates an API from the stored connection settings, wires the handlers, sets a 30-second
    ''' command timeout and connects. If construction or Connect throws, the error is logged and the
    ''' initial code is returned. Callers treat that code as failure because it is not
    ''' LBAPI_SUCCESS. api may already be assigned when Connect fails, which is why callers still
    ''' call CloseAPI.
    ''' </summary>
    Private Function OpenAPI(ByRef api As SMS_API) As SMSAPIReturnCode
        Dim SMSAPIConnReturnCode As SMSAPIReturnCode = CType(-20, SMSAPIReturnCode)
        Try
            api = New SMS_API(m_sSPHostName, m_sDBHostName, m_sDBName, m_sDBLogin, m_sPassword, m_sDataDirectory, False, "XPressEntry Server")
            If Me.m_bSubscribeToEvents Then
                AddHandler api.OnTransaction, AddressOf HandleAPITransaction
            End If
            AddHandler api.OnException, AddressOf HandleAPIException
            api.DB.commandTimeoutInSeconds = 30
            SMSAPIConnReturnCode = api.Connect

        Catch ex As Exception
            RaiseEvent RaiseloggedEvent("Error in Sync Thread: " & GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try
        Return SMSAPIConnReturnCode
    End Function

    ''' <summary>
    ''' Undoes OpenAPI and leaves the caller's variable Nothing. The handlers removed here must
    ''' match those added there, including the conditional OnTransaction handler, so
    ''' m_bSubscribeToEvents should not change between the two calls.
    ''' </summary>
    Private Sub CloseAPI(ByRef api As SMS_API)

        If api IsNot Nothing Then
            If Me.m_bSubscribeToEvents Then
                RemoveHandler api.OnTransaction, AddressOf HandleAPITransaction
            End If

            RemoveHandler api.OnException, AddressOf HandleAPIException

            api.Disconnect()
            api.Dispose()
            api = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Closes the API, waits 10 seconds, then reopens it into the same ByRef variable. The Boolean
    ''' result appears only in the log, because SyncThread does not read it. After a failed reopen,
    ''' the loop keeps using whatever OpenAPI left in the variable until the next restart.
    ''' </summary>
    Private Function RestartAPI(ByRef API As SMS_API)
        Dim bRet As Boolean = False

        Try
            CloseAPI(API)

            Thread.Sleep(10000)
            Dim iret As SMSAPIReturnCode

            iret = OpenAPI(API)
            If Not iret = SMSAPIReturnCode.LBAPI_SUCCESS Then
                RaiseEvent RaiseloggedEvent("Critical Error. Failed to Connect to Zenbebex Services: " & SMS_API.ReturnCodeToString(iret), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
            Else
                bRet = True
                RaiseEvent RaiseloggedEvent("Successfully Reconnected To Zenbebex Services", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
            End If

        Catch ex As Exception
            RaiseEvent RaiseloggedEvent("Critical Error. Exiting Zenbebex Sync: " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try

        Return bRet
    End Function
#End Region

    ''' <summary>
    ''' Waits as StopThread does, with up to 35 one-second polls and a log line every fifth second,
    ''' but does not set the stop flag. It returns early only if the thread was already asked to
    ''' stop or ends on its own, and afterwards aborts a thread that is still running.
    ''' </summary>
    Private Sub WaitToStopThread()

        Dim iWait As Integer = 0
        While m_bSyncThreadRunning
            iWait += 1
            If iWait > 35 Then Exit While
            If iWait Mod 5 = 0 Then
                If m_bSyncThreadRunning Then
                    RaiseEvent RaiseloggedEvent("Waiting to Stop Watcher and Sync Threads", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                ElseIf m_bSyncThreadRunning Then
                    RaiseEvent RaiseloggedEvent("Waiting to Stop Sync Threads", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                End If
            End If
            Thread.Sleep(1000)
        End While

        If Me.m_SyncThread IsNot Nothing Then
            If m_bSyncThreadRunning Then
                RaiseEvent RaiseloggedEvent("Sync Thread did not stop.  Aborting now.  This may require a service restart", Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                m_SyncThread.Abort()
            End If
        End If
    End Sub


#Region "Hash Functions"
    ''' <summary>
    ''' Maps the external_id of each live local row, with its stored prefix, to the row's id. When
    ''' external_ids repeat, the last row read wins. Returns Nothing when the query fails.
    ''' </summary>
    Private Function CreateHash(ByVal sTable As String, ByVal conn As System.Data.Common.DbConnection) As Hashtable
        Dim sErr As String = ""
        Dim sSQL As String = "SELECT id, external_id FROM " & sTable & " WHERE deleted_at IS NULL AND external_id IS NOT NULL"
        Dim dt As DataTable = Me.g_dbconn.GetDataTableBySQL(sSQL, conn, Nothing, sErr)
        Dim ht As Hashtable = Nothing
        If dt IsNot Nothing Then
            ht = New Hashtable
            For Each dr As DataRow In dt.Rows
                ht(NullToString(dr("external_id"), "")) = NullToInteger(dr("id"), -1)
            Next
        Else
            RaiseEvent RaiseloggedEvent("Failed to get " & sTable & " hash from database: " & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End If

        Return ht
    End Function

    ''' <summary>
    ''' Keyed by badge_no instead of external_id. The activity callback receives it as htBadge.
    ''' </summary>
    Private Function CreateBadgesHash(ByVal conn As System.Data.Common.DbConnection) As Hashtable
        Dim sErr As String = ""
        Dim sSQL As String = "SELECT id, badge_no FROM badges WHERE deleted_at IS NULL AND external_id IS NOT NULL"
        Dim dt As DataTable = Me.g_dbconn.GetDataTableBySQL(sSQL, conn, Nothing, sErr)
        Dim ht As Hashtable = Nothing
        If dt IsNot Nothing Then
            ht = New Hashtable
            For Each dr As DataRow In dt.Rows
                ht(NullToString(dr("badge_no"), "")) = NullToInteger(dr("id"), -1)
            Next
        Else
            RaiseEvent RaiseloggedEvent("Failed to get badge_no hash from database: " & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End If

        Return ht
    End Function


    ''' <summary>
    ''' Unlike CreateHash, the values are whole UserData objects, and a failed query returns an
    ''' empty table instead of Nothing.
    ''' </summary>
    Private Function UserDataHash(ByVal conn As System.Data.Common.DbConnection) As Hashtable
        Dim ht As New Hashtable
        Dim sErr As String = ""
        Dim sSQL As String = "SELECT * FROM users WHERE external_id IS NOT NULL AND deleted_at IS NULL"
        Dim dt As DataTable = Me.g_dbconn.GetDataTableBySQL(sSQL, conn, Nothing, sErr)
        If dt IsNot Nothing Then
            For Each dr As DataRow In dt.Rows
                ht(NullToString(dr("external_id"), "")) = New UserData(dr)
            Next
        Else
            RaiseEvent RaiseloggedEvent("Failed to Get Users Hash: " & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End If

        Return ht
    End Function

#End Region

#Region "Delegates"

    Public Delegate Sub RaiseloggedEventEventEventHandler(ByVal sMsg As String, ByVal lvl As Ralvaria.Utilities.Logging.LOG_TYPE)

    Private Delegate Function GetDataFunctionDatabaseDelegate(ByVal API As SMS_API) As DataTable
    Private Delegate Function GetDataFunctionDelegate(ByVal API As SMS_API) As List(Of DBObject)
    Private Delegate Function createRelatedDataHashDelegate(ByVal sTable As String, ByVal conn As System.Data.Common.DbConnection) As Object
    ''' <summary>
    ''' Signature the host supplies for removal detection. It receives the table name (users,
    ''' badges, users_zones, doors or a generic table name) and the freshly mapped list.
    ''' </summary>
    Public Delegate Function GetDeletedRecordsCallbackDelegate(ByVal sTable As String, ByVal lBData As List(Of BaseData)) As List(Of BaseData)
    Public Delegate Function mapBadgeActivityDelegate(ByVal vt As ZenbebexTransaction, ByVal htUsers As Hashtable, ByVal htBadge As Hashtable, ByVal htReader As Hashtable, ByVal htZone As Hashtable, ByVal conn As System.Data.Common.DbConnection) As Object
    Public Delegate Function mapUserLastZoneDelegate(ByVal vt As ZenbebexTransaction, ByVal htReader As Hashtable, ByVal htZone As Hashtable, ByVal conn As System.Data.Common.DbConnection) As Object

    Private Delegate Function MapDataFunctionDelegate(ByVal o As DBObject) As BaseData
    Private Delegate Function MapDataFunctionRelatedDelegate(ByVal o As DBObject, ByVal ht As Hashtable, ByVal conn As System.Data.Common.DbConnection) As Object
    Private Delegate Function MapDataFunctionDatabbaseDelegate(ByVal dr As DataRow) As BaseData

    Private Delegate Function MapDataFunctionRelatedDatabaseDelegate(ByVal dr As DataRow, ByVal ht As Hashtable, ByVal conn As System.Data.Common.DbConnection) As Object
    Public Delegate Sub RecordsUpdatedDelegate(ByVal lst As List(Of BaseData))
    Public Delegate Sub RecordsDeletedDelegate(ByVal lst As List(Of BaseData))

    ''' <summary>
    ''' Transaction code ids written to the history stored procedure and to SendTransaction.
    ''' SendActivity picks one for each activity.
    ''' </summary>
    Private Enum TRANSACTION_CODE_IDS

        AccessGranted = 1
        AccessDeniedBadgeNotInControllerMemory = 12
        AccessDeniedBadgeHasExpired = 17
        AccessDeniedAccessToAreaNotPermitted = 20
    End Enum
#End Region

End Class
