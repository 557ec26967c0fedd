' Keeps the base data manager in sync with a remote access-control REST API and its SignalR hub.
' Full and partial syncs pull readers, doors, schedules, access-profile groups, users, badges,
' group memberships and, optionally, pictures. Each becomes a record list that is raised through
' the base-class update and removal events. Local activities are posted back to the API as access
' events. Live "clocking" messages from the hub are first stored in a message queue or the
' database, then read back later and turned into activities under a shared lock. Every REST call
' shares one session token, which a timer renews; SetSettings must run first because it fills the
' address, credentials, time zone and activity window that everything else reads.
Imports System.Data.Common
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports DataManagerBase
Imports DataManagerBase.modDataManagerEnums
Imports Microsoft.AspNet.SignalR.Client
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging


Public Class SpicaDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' The one-argument overload always logs at ERROR level, so every single-argument call in this
    ''' class is an error entry; verbose and debug messages pass a LOG_TYPE explicitly.
    ''' </summary>
    Private Overloads Sub RaiseLoggedEvent(sVal As String)
        RaiseLoggedEvent(sVal, LOG_TYPE.ERROR)
    End Sub

    ''' <summary>
    ''' hubConn and EventSrvProxy are created by StartSignalRSubscription and set back to Nothing by
    ''' StopSignalRSubscription and CloseSignalRConn, so either may be Nothing between a stop and
    ''' the next start.
    ''' </summary>
    Private hubConn As HubConnection = Nothing
    Private EventSrvProxy As IHubProxy = Nothing
    ''' <summary>
    ''' Used only by RetrySoftwareEventConnection. Each retry assigns a new background thread here
    ''' and does not wait for the previous one.
    ''' </summary>
    Private m_tReconnect As Thread = Nothing
    ''' <summary>
    ''' Holds the inverse of the validate_ssl setting. When True, the SignalR path and the REST
    ''' clients both install certificate callbacks.
    ''' </summary>
    Private m_bIgnoreSSLErrors As Boolean = False

    Private m_sServerIP As String = "localhost"
    Private m_sSpaceApiGuid As String = ""
    Private m_sSpaceApiPort As String = ""

    Private m_sUserName As String = ""
    Private m_sPassword As String = ""

    ''' <summary>
    ''' Created once, after the first successful login, and never replaced afterwards. It calls
    ''' RenewSession every third of the session timeout; with the default 20 minutes that is
    ''' 20*60*1000/3 = 400000 ms, about 6.7 minutes.
    ''' </summary>
    Private tmr_APISessionRenew As Threading.Timer = Nothing
    Private m_bOverlyVerboseAPIData As Boolean = False
    ''' <summary>
    ''' Empty means no session. The data calls and UpdatePartialTables log in first when it is
    ''' empty, and any failed or malformed login resets it to empty.
    ''' </summary>
    Private m_sSessionToken As String = ""
    ''' <summary>
    ''' Session length in minutes. Zero or less keeps the renewal timer from being created.
    ''' </summary>
    Private m_sSessionTimeout As Integer = 20
    Private m_bEnableActivityStartTime As Boolean = False
    Private m_bEnablePictures As Boolean = False
    ''' <summary>
    ''' Start of the activity pull window used when enableActivitySyncHour is on. SetSettings
    ''' computes it once as now minus N hours, and nothing else in this class updates it, so that
    ''' window does not slide between pulls.
    ''' </summary>
    Private m_sActivityStartDate As Date = Date.Now()
    Private m_bEnableBadgeDetails As Boolean = False
    ''' <summary>
    ''' Batch size for RaisePicturesUpdated; PICTURES_PER_UPDATE is the fallback when the
    ''' pictures_per_update setting is absent.
    ''' </summary>
    Private m_iPicturesPerUpdate As Integer = 100
    Private PICTURES_PER_UPDATE As Integer = 100

    ''' <summary>
    ''' Time zone in which the API reports and accepts times. Incoming event times are converted
    ''' from it to UTC, and outgoing times from UTC into it. It starts as the machine's local zone,
    ''' and SetSettings replaces it from the timezoneinfo id.
    ''' </summary>
    Private m_serverTimezoneInfo As TimeZoneInfo = TimeZoneInfo.Local
    ''' <summary>
    ''' High-water mark of pulled activity times, taken from the UTC timestamps set by
    ''' MapActivityData. GetActivitiesFromDM starts from it when the fixed sync hour is off,
    ''' advances it past each newer activity and persists it as last_activity_timestamp, which
    ''' SetSettings restores.
    ''' </summary>
    Private m_lastActivityTimestamp As Date = Date.MinValue

    ''' <summary>
    ''' Numeric direction codes. AddActivity computes AccessIn (1) or AccessOut (2) from the door
    ''' zones, and MapActivityDataFromEvent keeps only events whose Direction is 1, 2 or 3.
    ''' </summary>
    Public Enum AccessDirection
        None = 0
        AccessIn = 1
        AccessOut = 2
        Pass = 3
    End Enum

    ''' <summary>
    ''' Login body posted by GetAPISessionToken. JsonConvert serializes all three public fields, so
    ''' Sid is sent as well, holding its empty default.
    ''' </summary>
    Public Class SpicaLogin
        Public Username As String = ""
        Public Password As String = ""
        Public Sid As String = ""

        Public Sub New(ByVal userid As String, pwd As String)
            Username = userid
            Password = pwd
        End Sub
    End Class

    ''' <summary>
    ''' The user-agent header is added only to the login request in GetAPISessionToken, not to the
    ''' data calls.
    ''' </summary>
    Private Const HDR_USER_AGENT As String = "User-Agent"
    Private m_sUserAgent As String = "XPressEntry/1.0"

    ''' <summary>
    ''' Lists every undeleted door with its entry and exit readers, left-joined and limited to
    ''' readers that have an external_id and are not deleted, plus both zone names. external_data is
    ''' aliased as exitReader/entryReader and external_id as exitReaderIdEx/entryReaderIdEx, so the
    ''' mappers can match either. Because the query ends in a WHERE clause, ProcessEvents can append
    ''' " and (...)" to narrow it to one reader.
    ''' </summary>
    Private sSQLReadersXPE As String = "select r_exit.external_data as exitReader,r_exit.external_id as exitReaderIdEx, r_exit.id as exitReaderId,r_exit.name as exitReaderName,
    r_entry.external_data as entryReader,r_entry.external_id as entryReaderIdEx, r_entry.id as entryReaderId,r_entry.name as entryReaderName,
    d.id as doorId,d.zone_1_id,d.zone_2_id,(select name from zones where id = d.zone_1_id) as zone_1_name,
    (select name from zones where id = d.zone_2_id) as zone_2_name from doors d
    left join readers r_entry on r_entry.id= d.external_entry_reader_id and r_entry.external_id is not null and r_entry.deleted_at is null
    left join readers r_exit on d.external_exit_reader_id = r_exit.id and r_exit.external_id is not null and r_exit.deleted_at is null where d.deleted_at is null"

    ''' <summary>
    ''' Shared, not per instance, so ProcessEventObj runs one event at a time across every instance
    ''' of this class in the process.
    ''' </summary>
    Private Shared ReadOnly _lockObject As New Object

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Function GetDataManagerType() As DATAMANAGER_TYPE
        Return DATAMANAGER_TYPE.SPICA
    End Function

    ''' <summary>
    ''' Copies each recognised key into its field and keeps the field's current value when a key is
    ''' absent. Typed keys rely on implicit late-bound conversion from the Hashtable value, so a
    ''' value that cannot convert throws out of this method. The activity start date and the picture
    ''' batch size are recomputed on every call.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)
        If ht.Contains("serverip") Then m_sServerIP = ht("serverip")
        If ht.Contains("username") Then m_sUserName = ht("username")
        If ht.Contains("password") Then m_sPassword = ht("password")
        If ht.Contains("spaceApiPort") Then m_sSpaceApiPort = ht("spaceApiPort")
        If ht.Contains("spaceApiGuid") Then m_sSpaceApiGuid = ht("spaceApiGuid")
        ' Integer.TryParse writes 0 on failure, and a timeout of 0 means no renewal timer is ever
        ' started.
        If ht.Contains("sessionTimeout") Then Integer.TryParse(ht("sessionTimeout"), m_sSessionTimeout)
        If ht.Contains("fetchBadgeDetails") Then m_bEnableBadgeDetails = ht("fetchBadgeDetails")
        If ht.Contains("enablePictures") Then m_bEnablePictures = ht("enablePictures")
        If ht.Contains("enableActivitySyncHour") Then m_bEnableActivityStartTime = ht("enableActivitySyncHour")
        ' Example: at 14:00 with enableActivitySyncHour on and activitySyncHour 6, the start is
        ' 08:00. With the flag off or the hour missing, it is 10:00 (4 hours back). The value
        ' passes through a formatted string before being stored as a Date.
        If m_bEnableActivityStartTime = True AndAlso ht.Contains("activitySyncHour") Then
            Dim iHours As Integer = ht("activitySyncHour")
            m_sActivityStartDate = DateAdd(DateInterval.Hour, -1 * iHours, Now).ToString("yyyy-MM-ddTHH:mm:ss.ffZ")
        Else
            m_sActivityStartDate = DateAdd(DateInterval.Hour, -4, Now).ToString("yyyy-MM-ddTHH:mm:ss.ffZ")
        End If
        If ht.Contains("overlyverbosedata") Then m_bOverlyVerboseAPIData = ht("overlyverbosedata")
        ' The stored flag is inverted: validate_ssl False means m_bIgnoreSSLErrors True.
        If ht.Contains("validate_ssl") Then m_bIgnoreSSLErrors = Not ht("validate_ssl")
        If ht.Contains("pictures_per_update") Then
            m_iPicturesPerUpdate = ht("pictures_per_update")
        Else
            m_iPicturesPerUpdate = PICTURES_PER_UPDATE
        End If

        ' A saved last_activity_timestamp resumes the pull where the previous run stopped. Without
        ' one, the first pull reaches 10 hours back.
        If ht.Contains("last_activity_timestamp") Then
            m_lastActivityTimestamp = NullToString(ht("last_activity_timestamp"), "")
        Else
            m_lastActivityTimestamp = DateAdd(DateInterval.Hour, -10, Date.Now())
        End If

        ' An empty or missing id keeps the current zone. FindSystemTimeZoneById throws on an
        ' unknown id, so a bad value aborts the remaining settings in this call.
        If ht.Contains("timezoneinfo") Then
            Dim sTimezoneInfo As String = NullToString(ht("timezoneinfo"), "")
            If Not String.IsNullOrEmpty(sTimezoneInfo) Then
                m_serverTimezoneInfo = TimeZoneInfo.FindSystemTimeZoneById(sTimezoneInfo)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Hands the shared settings table and global connection to the setup form and returns the
    ''' form's dialog result unchanged.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As System.Windows.Forms.DialogResult
        Dim settingsForm As New frmSpicaDataManager()

        ShowSettingsForm = settingsForm.ShowSpicaDataSetup(m_htSettings, g_dbConn)
    End Function

    ''' <summary>
    ''' Refuses to start, logging an error, unless this manager pulls activities or occupancy.
    ''' Otherwise the base watcher starts first, then the SignalR subscription.
    ''' </summary>
    Public Overrides Sub StartWatchingTables()

        If Me.m_bActivitiesFromDM = False And Me.m_bPullOccupancy = False Then
            RaiseLoggedEvent("Spica DM Needs to Pull Occupancy or Activites to Watch Tables")
            Return
        End If

        MyBase.StartWatchingTables()
        Me.StartSignalRSubscription()
    End Sub

    ''' <summary>
    ''' Only the SignalR subscription is stopped here; the base class's StopWatchingTables is not
    ''' called.
    ''' </summary>
    Public Overrides Sub StopWatchingTables()
        Me.StopSignalRSubscription()
    End Sub

#Region "SignalR Stuff"

    ''' <summary>
    ''' Opens the hub connection with the token header and routes NotificationHub "clocking"
    ''' messages to OnEventHandler. It then starts the connection and blocks until OnConnectionStart
    ''' has finished. It runs on the caller's thread at startup and on m_tReconnect after a
    ''' connection error. Exceptions are logged and end the attempt; retries come only from the
    ''' connection's Error event.
    ''' </summary>
    Private Sub StartSignalRSubscription()
        Try
            ' ServicePointManager's callback is process-wide, so once set it applies to every
            ' HttpWebRequest in the process, not only this connection.
            If m_bIgnoreSSLErrors Then ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptAllCertifications

            Dim sAPIURl = "https://" + m_sServerIP + ":" + Me.m_sSpaceApiPort + "/"
            RaiseLoggedEvent("Starting SignalR Connection to T&S API" + sAPIURl, LOG_TYPE.VERBOSE)
            hubConn = New HubConnection(sAPIURl)
            hubConn.Headers.Add(New KeyValuePair(Of String, String)("Authorization", "SpicaToken " + m_sSpaceApiGuid))
            ' ConnectionError is what drives reconnection: it stops this connection and schedules
            ' a restart on a new thread.
            AddHandler hubConn.Error, AddressOf ConnectionError
            ' A hub callback that blocks longer than 60 seconds is reported through the Error
            ' event, which in turn triggers the reconnect path.
            hubConn.DeadlockErrorTimeout = TimeSpan.FromSeconds(60)

            If hubConn Is Nothing Then Exit Sub

            EventSrvProxy = hubConn.CreateHubProxy("NotificationHub")
            If EventSrvProxy Is Nothing Then
                StopSignalRSubscription()
                Exit Sub
            End If
            ' Null JSON members are skipped. Serializer errors reach JsonSerializerError, which
            ' only logs them.
            EventSrvProxy.JsonSerializer.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
            AddHandler EventSrvProxy.JsonSerializer.Error, AddressOf JsonSerializerError

            Try
                ' Each "clocking" payload arrives as a JObject on a SignalR thread. An exception
                ' while registering the handler is swallowed, and the connection still starts.
                EventSrvProxy.On(Of JObject)("clocking", AddressOf OnEventHandler)

            Catch ex As Exception

            End Try

            ' ContinueWith runs OnConnectionStart whether Start succeeded or faulted. Wait then
            ' blocks until that continuation, including its wait of up to 10 seconds for Register,
            ' has completed.
            hubConn.Start().ContinueWith(
                    AddressOf OnConnectionStart
                ).Wait()

        Catch ex As Exception
            RaiseLoggedEvent("Error Starting up SignalR:" + modGeneral.GetExceptionText(ex))
        End Try
    End Sub

    ''' <summary>
    ''' A certificate with no policy errors passes. Otherwise it passes only when the sender is an
    ''' HttpWebRequest whose host equals m_sServerIP, ignoring case. Example: a self-signed
    ''' certificate served by "SERVER01" passes when m_sServerIP is "server01". The same certificate
    ''' on another host, or reported by a sender that is not an HttpWebRequest, fails.
    ''' </summary>
    Private Function AcceptAllCertifications(ByVal sender As Object, ByVal certification As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        If sslPolicyErrors = System.Net.Security.SslPolicyErrors.None Then Return True
        Dim webRequest As HttpWebRequest = TryCast(sender, HttpWebRequest)
        Return webRequest IsNot Nothing AndAlso webRequest.RequestUri IsNot Nothing AndAlso
            String.Equals(webRequest.RequestUri.Host, m_sServerIP, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' On success it asks the hub to Register for "clocking" and waits up to 10 seconds before
    ''' logging the start. On failure it only logs the task's exception; no reconnect is scheduled
    ''' from here.
    ''' </summary>
    Protected Sub OnConnectionStart(task As Task)

        If Not task.IsFaulted Then
            If EventSrvProxy IsNot Nothing Then
                EventSrvProxy.Invoke("Register", "clocking").Wait(TimeSpan.FromSeconds(10))
                RaiseLoggedEvent("SignalR Event Subscription Started", LOG_TYPE.VERBOSE)

            End If
        Else
            If task.Exception IsNot Nothing Then RaiseLoggedEvent("Error in OnConnectionStart:" + modGeneral.GetExceptionText(task.Exception))
        End If
    End Sub

    ''' <summary>
    ''' Logs the error, then runs RetrySoftwareEventConnection on the thread that raised the event.
    ''' That call includes a 2-second sleep before the restart thread is launched.
    ''' </summary>
    Private Sub ConnectionError(ByVal ex As Exception)
        RaiseLoggedEvent("Error On Event Connection: " + modGeneral.GetExceptionText(ex))

        'Reconnect after sometime.
        RetrySoftwareEventConnection()

    End Sub

    ''' <summary>
    ''' Logs the object the hub proxy's serializer was working on when it reported an error.
    ''' </summary>
    Private Sub JsonSerializerError(ByVal sender As Object, ByVal e As Newtonsoft.Json.Serialization.ErrorEventArgs)
        RaiseLoggedEvent("Error On Event Connection: " + "JSON serializer error: {0}" + e.CurrentObject.ToString)
    End Sub

    ''Event Handler for Clocking Event
    Private Sub OnEventHandler(ByVal EventPostData As Newtonsoft.Json.Linq.JObject)
        ' Stores the raw clocking payload for later processing: in the message queue when MSMQ is
        ' enabled, otherwise in the SOFTWARE_EVENTS list in the database. Both stores come back
        ' through ProcessMessageQueueSoftwareEventList or ProcessSoftwareEvent. A failed store is
        ' logged and the event is not retried here.
        Try
            Dim sErr As String = ""
            If m_bOverlyVerboseAPIData = True Then
                RaiseLoggedEvent("T&S API Event Received:  " + ((EventPostData).ToString), LOG_TYPE.VERBOSE)
            End If
            If m_bEnableMSMQ Then
                If InsertSoftwareEventObjectIntoMessageQueue(EventPostData, sErr, False) = False Then
                    RaiseLoggedEvent("Failed TypeOf insert software event into queue- " + sErr)

                End If
            Else
                If InsertSoftwareEventObjectIntoDatabase(EventPostData, LISTS.SOFTWARE_EVENTS, False, sErr) = False Then
                    RaiseLoggedEvent("Failed TypeOf insert software event into queue- " + sErr)

                End If
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Error in Event Handler:  " + ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Stops the current subscription, waits 2 seconds, then restarts it on a new background
    ''' thread. The caller, the connection's Error handler, is therefore not held up by the
    ''' restart's blocking Wait.
    ''' </summary>
    Private Sub RetrySoftwareEventConnection()
        RaiseLoggedEvent("Retrying SignalR connection", LOG_TYPE.VERBOSE)

        'Stop Subscription
        Me.StopSignalRSubscription()

        System.Threading.Thread.Sleep(2000)

        'Start Thread To reconnect.
        m_tReconnect = New Thread(AddressOf StartSignalRSubscription)
        m_tReconnect.Name = "Reconnect to SignalR"
        m_tReconnect.IsBackground = True
        m_tReconnect.Start()
    End Sub

    ''' <summary>
    ''' Detaches the error handler first so that shutting down cannot itself trigger a reconnect. It
    ''' then asks the hub to Unregister "clocking" and "updateProfilesFinished" without waiting on
    ''' those calls, drops the proxy and closes the connection. An exception while unregistering is
    ''' logged and does not skip CloseSignalRConn.
    ''' </summary>
    Private Sub StopSignalRSubscription()

        If hubConn IsNot Nothing Then
            RemoveHandler hubConn.Error, AddressOf ConnectionError
        End If

        Try
            If EventSrvProxy IsNot Nothing Then

                RaiseLoggedEvent("SignalR Event for API Subscription Stopped", LOG_TYPE.VERBOSE)
                EventSrvProxy.Invoke("Unregister", "clocking")

                EventSrvProxy.Invoke("Unregister", "updateProfilesFinished")

                EventSrvProxy = Nothing
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Error On StopSignalRSubscription : " & ex.ToString(), LOG_TYPE.ERROR)
        End Try

        CloseSignalRConn()
    End Sub

    ''' <summary>
    ''' Stops the connection with a 2-second timeout, disposes it and clears hubConn so the next
    ''' start builds a new one. Removing an already-removed handler has no effect, so repeating
    ''' StopSignalRSubscription's removal is harmless.
    ''' </summary>
    Private Sub CloseSignalRConn()
        Try
            If hubConn IsNot Nothing Then
                RemoveHandler hubConn.Error, AddressOf ConnectionError
                hubConn.Stop(TimeSpan.FromSeconds(2))

                If hubConn IsNot Nothing Then
                    hubConn.Dispose()
                    hubConn = Nothing
                End If
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Error On CloseSignalRConn", LOG_TYPE.ERROR)
        End Try
    End Sub
#End Region
#Region "Message Queue Methods"

    ''' <summary>
    ''' Message-queue consumer. The message holds the JSON text written by
    ''' SerializeSoftwareEventObject. Text that does not parse returns False with "Error in
    ''' Deserialization". Otherwise the event is processed under the shared lock, and any mapped
    ''' activity is appended to lstOut. conn and trans are not passed on; ProcessEvents runs its
    ''' lookups with a Nothing connection.
    ''' </summary>
    Public Overrides Function ProcessMessageQueueSoftwareEventList(obj As Object, ByRef lstOut As List(Of BaseData), conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        RaiseLoggedEvent("ProcessMessageQueueSoftwareEventList", LOG_TYPE.DEBUG)
        ProcessMessageQueueSoftwareEventList = True
        Dim bRet As Boolean = True

        'deserialize into object
        Dim eventObj As JObject = DeserializeSoftwareEventObject(obj)

        If eventObj Is Nothing Then
            sErr = "Error in Deserialization"
            Return False
        End If

        ProcessEventObj(eventObj, lstOut, bRet, sErr)

        Return bRet

    End Function

    ''' <summary>
    ''' Serializes ProcessEvents through the shared _lockObject and returns its result through the
    ''' ByRef bRet.
    ''' </summary>
    Private Sub ProcessEventObj(ByVal eventObj As JObject, ByRef lstOut As List(Of BaseData), ByRef bRet As Boolean, ByRef sErr As String)

        SyncLock _lockObject
            bRet = ProcessEvents(eventObj, lstOut, sErr)

        End SyncLock
    End Sub
    ''' <summary>
    ''' Turns one clocking payload into at most one ActivityData appended to lstResult. It first
    ''' builds a duplicate key and returns True, adding nothing, when badge_activities already holds
    ''' it. Otherwise it loads the badge by number, the user by prefixed external id and the door
    ''' rows for the reader, then hands everything to MapActivityDataFromEvent. Exceptions are
    ''' logged and give False.
    ''' </summary>
    Private Function ProcessEvents(ByVal eventData As Newtonsoft.Json.Linq.JObject, lstResult As List(Of BaseData), sErr As String) As Boolean
        ProcessEvents = True
        Dim bRet As Boolean = True
        Dim conn As DbConnection = Nothing
        Try
            Dim dtAccessEvent As Date = NullToDate(eventData("DateTime"))
            Dim sBadgeNo As String = NullToString(eventData("Badge"), "")
            Dim sReaderId As String = NullToString(eventData("ReaderId"), "")
            Dim sUserId As String = NullToString(eventData("UserId"), "")

            'convert the event time to UTC first
            Dim utcTimestamp As DateTime = TimeZoneInfo.ConvertTimeToUtc(dtAccessEvent, m_serverTimezoneInfo)
            Dim iTicks As Long = dtAccessEvent.ToUniversalTime().Ticks

            ' Example: badge 1234 at reader 7 gives "1234_<UTC time>_7". The time part comes from
            ' CStr, so its text follows the current culture's date format.
            Dim sActivityExternalId As String = sBadgeNo & "_" & CStr(utcTimestamp) & "_" & sReaderId

            ' Single quotes in the key are doubled before it is placed in the SQL literal.
            Dim sSQL As String = "SELECT * FROM badge_activities WHERE deleted_at IS NULL AND external_id = '" & sActivityExternalId.Replace("'", "''") & "'"

            Dim dtActivity As DataTable = g_dbConn.GetDataTableBySQL(sSQL, conn)

            ' The event is already recorded, so success is reported with an empty result and the
            ' caller raises no change for the repeat.
            If dtActivity IsNot Nothing AndAlso dtActivity.Rows.Count > 0 Then
                'record already exists in badge_activities table.
                bRet = True 'temp, assume success and do not raise events for this record
                RaiseLoggedEvent("T&S Event Already Existing in badge_activities:  ", LOG_TYPE.DEBUG)

                Return bRet
            End If


            'lookup the badge and user records
            Dim htBadges As New Hashtable
            Dim sSQLBadges As String = "Select top 1 external_id, id, badge_no , user_id FROM badges WHERE external_id Is Not NULL AND deleted_at IS NULL AND badge_no = '" & sBadgeNo.Replace("'", "''") & "'"
            ' SQL Server accepts "top 1". Any other provider gets the prefix stripped and " LIMIT
            ' 1" appended, giving "Select external_id, ... badge_no = '1234' LIMIT 1".
            If g_dbConn.ConnectionType <> "System.Data.SqlClient" Then sSQLBadges = sSQLBadges.Replace("Select top 1", "Select") & " LIMIT 1"
            Dim dtBadges As DataTable = g_dbConn.GetDataTableBySQL(sSQLBadges, conn)
            If dtBadges IsNot Nothing AndAlso dtBadges.Rows.Count > 0 Then
                For Each row As DataRow In dtBadges.Rows
                    Dim oBadge As New BadgeData
                    oBadge.id = NullToInteger(row("id"), -1)
                    oBadge.badge_no = NullToString(row("badge_no"), "")
                    oBadge.external_id = NullToString(row("external_id"), "")
                    oBadge.user_id = NullToInteger(row("user_id"), -1)
                    ' Keyed by badge number, which is how MapActivityDataFromEvent later looks it
                    ' up through htBadges(sBadgeNo).
                    htBadges(NullToString(row("badge_no"), "")) = oBadge
                Next
            End If

            Dim htUsers As New Hashtable
            ' Keyed by the stored external_id, which includes the prefix, matching the prefixed
            ' lookup in MapActivityDataFromEvent.
            Dim sSQLUsers As String = "Select external_id, id, last_name, first_name FROM users WHERE external_id Is Not NULL  AND deleted_at IS NULL AND external_id = '" & (GetExternalIDPrefix() & sUserId).Replace("'", "''") & "'"
            Dim dtUsers As DataTable = g_dbConn.GetDataTableBySQL(sSQLUsers, conn)
            If dtUsers IsNot Nothing AndAlso dtUsers.Rows.Count > 0 Then
                For Each row As DataRow In dtUsers.Rows
                    Dim oUser As New UserData
                    oUser.id = NullToInteger(row("id"), -1)
                    oUser.first_name = NullToString(row("first_name"), "")
                    oUser.last_name = NullToString(row("last_name"), "")
                    oUser.external_id = NullToString(row("external_id"), "")
                    htUsers(NullToString(row("external_id"), "")) = oUser
                Next
            End If

            'Map Readers and Doors to XPE
            Dim sSQLReaders As String = sSQLReadersXPE & " and ('" & sReaderId.Replace("'", "''") & "' in (r_exit.external_data, r_entry.external_data) or '" & (GetExternalIDPrefix() & sReaderId).Replace("'", "''") & "' in (r_exit.external_id, r_entry.external_id))"
            ' The appended clause keeps doors whose entry or exit reader has external_data equal
            ' to the raw reader id, or external_id equal to the prefixed id.
            ' MapActivityDataFromEvent then decides which side matched.
            Dim dtReaders As DataTable = g_dbConn.GetDataTableBySQL(sSQLReaders, conn)

            'Map Activity Data
            Dim oActivity As ActivityData = MapActivityDataFromEvent(eventData, htUsers, htBadges, dtReaders)
            ' Nothing comes back when the Direction is not 1, 2 or 3, so those events add nothing
            ' to the result.
            If oActivity IsNot Nothing Then
                lstResult.Add(oActivity)
            End If


        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error in OnChanged Event " + ex.Message)

        End Try

        Return bRet
    End Function

    Public Overrides Sub ProcessSoftwareEvents()
        MyBase.ProcessSoftwareEvents()
    End Sub

    ''' <summary>
    ''' Database-list path. obj must already be a JObject, because CType throws otherwise, and
    ''' lBaseData must be an existing list, because ProcessEvents adds to it. A non-empty result is
    ''' raised with RaiseMessageQueueDataChanged, whose result becomes the return value.
    ''' </summary>
    Public Overrides Function ProcessSoftwareEvent(obj As Object, lType As LISTS, ByRef lBaseData As List(Of BaseData), bRemoveEvent As Boolean, ByRef sErr As String) As Boolean
        Dim bRet As Boolean = True
        ProcessEventObj(CType(obj, JObject), lBaseData, bRet, sErr)
        If bRet AndAlso lBaseData.Count > 0 Then bRet = RaiseMessageQueueDataChanged(lBaseData)
        Return bRet
    End Function

    ''' <summary>
    ''' JObject.ToString produces the JSON text that DeserializeSoftwareEventObject later parses
    ''' back with JObject.Parse.
    ''' </summary>
    Public Overrides Function SerializeSoftwareEventObject(obj As Object) As String
        Dim jsonStr As String = obj.ToString()

        Return jsonStr
    End Function

    ''' <summary>
    ''' Returns Nothing for any text that is not a JSON object, which
    ''' ProcessMessageQueueSoftwareEventList reports as a deserialization error.
    ''' </summary>
    Protected Overrides Function DeserializeSoftwareEventObject(obj As String) As Object
        Dim jObj As JObject = Nothing

        Try
            jObj = JObject.Parse(obj)
        Catch ex As Exception

        End Try

        Return jObj
    End Function
#End Region

    ''' <summary>
    ''' Posts one local activity to the API as an AccessEvent. Badge activities take their reader
    ''' from the door: the entry reader with AccessIn when the activity ends in the door's zone_2,
    ''' otherwise the exit reader with AccessOut. Muster activities use getExternalMusterReaderId,
    ''' falling back to obj.reader_id, with direction 0. The chosen reader row supplies the ids for
    ''' the post. The result stays ERROR_COMMUNICATING unless the POST succeeds.
    ''' </summary>
    Public Overrides Function AddActivity(obj As ActivityData, args As Object, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As ACTIVITY_RESULT

        AddActivity = ACTIVITY_RESULT.ERROR_COMMUNICATING

        Dim sReaderId As String = ""
        Dim sControllerId As String = ""
        Dim sBadgeNo As String = ""

        Dim iDirection As Integer = 0

        If TypeOf obj Is BadgeActivityData Then
            'We opt to look up for the readerId based on door.
            If String.IsNullOrEmpty(obj.door_id) OrElse obj.door_id = -1 Then
                sErr = "Door Not Found from Activity"
                Return ACTIVITY_RESULT.ERROR_BAD_LOOKUP
            End If
            Dim rowsDoor As DataRowCollection

            rowsDoor = g_dbConn.GetDataRowsBySQL("SELECT * from doors where id=" & obj.door_id, conn, trans, sErr)
            ' A Nothing result is reported as ERROR_GETTING_DATA. No row, or more than one, is
            ' reported as ERROR_BAD_LOOKUP.
            If rowsDoor Is Nothing Then
                Return ACTIVITY_RESULT.ERROR_GETTING_DATA
            End If
            If rowsDoor Is Nothing OrElse rowsDoor.Count <> 1 Then
                sErr = "Door Not Found from Activity"
                Return ACTIVITY_RESULT.ERROR_BAD_LOOKUP
            Else

                ' Example: a door with zone_1_id 3 and zone_2_id 5. An activity ending in zone 5
                ' is an entry; one ending in zone 3, or any other zone, is treated as an exit.
                If NullToInteger(rowsDoor(0)("zone_2_id"), -1) = obj.zone_end_id Then
                    sReaderId = NullToString(rowsDoor(0)("external_entry_reader_id"), "")
                    iDirection = AccessDirection.AccessIn
                Else
                    sReaderId = NullToString(rowsDoor(0)("external_exit_reader_id"), "")
                    iDirection = AccessDirection.AccessOut
                End If

            End If
        ElseIf TypeOf obj Is MusterActivityData Then
            Dim myReader As ReaderData = getExternalMusterReaderId(obj, conn, trans, sErr)
            If myReader IsNot Nothing Then
                sReaderId = myReader.id
            Else
                sReaderId = obj.reader_id
            End If
        End If

        ' Activity types other than badge and muster also end here, since their reader id is never
        ' filled.
        If String.IsNullOrEmpty(sReaderId) Then
            sErr = "Reader External ID is Empty"
            Return ACTIVITY_RESULT.ERROR_BAD_LOOKUP
        End If

        Dim rowsReaders As DataRowCollection
        rowsReaders = g_dbConn.GetDataRowsBySQL("SELECT * from readers where id=" & sReaderId, conn, trans, sErr)

        If rowsReaders IsNot Nothing AndAlso rowsReaders.Count > 0 Then
            ' external_data holds the API's LegacyReaderId and external_data_2 its ControllerId,
            ' as stored by MapReaders. Whatever the local variable names suggest, they are posted
            ' as ReaderId and ControllerId respectively.
            sControllerId = NullToString(rowsReaders(0)("external_data"), "")
            sBadgeNo = NullToString(rowsReaders(0)("external_data_2"), "")
        Else
            sErr = "Reader Record not found from field id.  reader_id=" & sReaderId
            Return ACTIVITY_RESULT.ERROR_BAD_LOOKUP
        End If

        If String.IsNullOrEmpty(sControllerId) Then
            sErr = "Reader Record not found from field id.  reader_id=" & obj.reader_id
            Return ACTIVITY_RESULT.ERROR_BAD_LOOKUP
        End If


        Try
            ' Activity timestamps are UTC and are sent in server time without an offset. Example:
            ' 12:00 UTC with a UTC+2 server zone posts ...T14:00:00.
            Dim dt As DateTime = TimeZoneInfo.ConvertTimeFromUtc(obj.timestamp, m_serverTimezoneInfo)
            If PostActivityData("AccessEvent", obj.badge_no, dt.ToString("yyyy-MM-ddTHH:mm:ss"), sControllerId, iDirection, sBadgeNo) Then
                RaiseLoggedEvent("Activity Posted to Spica API", LOG_TYPE.DEBUG)
                AddActivity = ACTIVITY_RESULT.SUCCESS
            End If

        Catch ex As Exception
            sErr = ex.Message
            RaiseLoggedEvent("Exception Sending Activity: " & sErr, LOG_TYPE.ERROR)
            AddActivity = ACTIVITY_RESULT.ERROR_COMMUNICATING
        End Try

    End Function

#Region "DataManager Subscription Methods"

    ''' <summary>
    ''' Pushes local activities first through SendXPressEntryActivitiesToDM, then pulls from the
    ''' API. Only the pull's result changes the return value.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean
        UpdateActivities = True
        RaiseLoggedEvent("Activity Update Begin:  " & Now.ToLongTimeString(), LOG_TYPE.DEBUG)

        If Me.m_bActivitiesToDM Then
            Me.SendXPressEntryActivitiesToDM(sender)
        End If

        If Me.m_bActivitiesFromDM Then
            'get activities 
            UpdateActivities = GetActivitiesFromDM(m_sLastDMActivity)
        End If
        RaiseLoggedEvent("Activity Update Finish:  " & Now.ToLongTimeString(), LOG_TYPE.DEBUG)
    End Function

    ''' <summary>
    ''' Logs in first if there is no token, then syncs readers, schedules and groups in that order;
    ''' each step runs only while the previous one succeeded. Groups look up readers and timezones
    ''' in the local tables, which is why they come last. The method always returns True, so
    ''' UpdateTables goes on to users even after a partial failure.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        RaiseLoggedEvent("Partial Table Update Begin:  " & Now.ToLongTimeString(), LOG_TYPE.DEBUG)

        'First get the status of the API Connection if the SessionToken is uninitialized.
        UpdatePartialTables = True
        If String.IsNullOrEmpty(m_sSessionToken) Then UpdatePartialTables = GetStatus("")

        If UpdatePartialTables Then UpdatePartialTables = UpdateReaders()

        If UpdatePartialTables Then UpdatePartialTables = UpdateTimeZones()

        If UpdatePartialTables Then UpdatePartialTables = UpdateGroupsAndGroupsReaders()


        RaiseLoggedEvent("Partial Table Update Finish:  " & Now.ToLongTimeString(), LOG_TYPE.DEBUG)

        Return True
    End Function

    ''' <summary>
    ''' Full sync: partial tables, then users, badges (which need local user ids), group memberships
    ''' (which need users, groups and badges) and, when enabled, pictures. A failed step stops the
    ''' rest of the chain, yet True is always returned.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        UpdateTables = True
        RaiseLoggedEvent("Full Table Update Begin:  " & Now.ToLongTimeString(), LOG_TYPE.DEBUG)


        UpdateTables = UpdatePartialTables(sender)

        If UpdateTables Then UpdateTables = UpdateUsers()
        If UpdateTables Then UpdateTables = UpdateBadges()
        If UpdateTables Then UpdateTables = UpdateGroupsUsers()

        If UpdateTables AndAlso Me.m_bEnablePictures Then UpdateTables = UpdatePictures()

        RaiseLoggedEvent("Full Table Update Finish:  " & Now.ToLongTimeString(), LOG_TYPE.DEBUG)

        Return True
    End Function

#End Region


    ''' <summary>
    ''' Each /readers item yields a reader and a door with the same prefixed external id, the door
    ''' name prefixed with "dr_". The door is linked to its reader as an external_entry_reader_id
    ''' dependency. Removals are raised only after a successful, non-empty fetch, so an API outage
    ''' never deletes local readers or doors. Updates are raised for whatever was mapped before any
    ''' failure.
    ''' </summary>
    Private Function UpdateReaders() As Boolean
        Dim bRet As Boolean = True
        Dim lstReaders As New List(Of BaseData)
        Dim lstDeletedPointsReaders As New List(Of BaseData)
        ''get readers and doors 

        Try
            Dim jarrayData As JArray = GetAPIDataAsArray("/readers")

            If jarrayData IsNot Nothing AndAlso jarrayData.Count > 0 Then

                For Each itemResult As Newtonsoft.Json.Linq.JObject In jarrayData
                    Dim oReader As ReaderData = MapReaders(itemResult)

                    If oReader IsNot Nothing Then
                        lstReaders.Add(oReader)

                    End If

                    Dim oDoor As DoorData = MapDoors(itemResult)
                    If oDoor IsNot Nothing Then
                        lstDeletedPointsReaders.Add(oDoor)
                    End If

                    ' Attaches this item's door to its reader under the field name
                    ' external_entry_reader_id.
                    oReader.lstDependencies.Add(New BaseDataDependency("external_entry_reader_id", oDoor))
                Next
            Else
                bRet = False
            End If


        Catch ex As Exception
            bRet = False
            DatabaseLogger.AddToDatabaseLog("Error in Update Readers : " & ex.Message, LOG_TYPE.ERROR, LOG_SOURCE.DATA_MANAGER)
        End Try

        If bRet Then
            Dim deletedReaders = GetDeletedRecords("readers", lstReaders)
            If deletedReaders.Count > 0 Then Me.RaiseReadersRemoved(deletedReaders)

            Dim deletedPoints = GetDeletedRecords("doors", lstDeletedPointsReaders)
            If deletedPoints.Count > 0 Then Me.RaiseDoorsRemoved(deletedPoints)
        End If

        If lstReaders.Count > 0 Then Me.RaiseReadersUpdated(lstReaders)

        If lstDeletedPointsReaders.Count > 0 Then Me.RaiseDoorsUpdated(lstDeletedPointsReaders, New List(Of String) From {"zone_1_id", "zone_2_id", "external_exit_reader_id"})

        Return bRet
    End Function

    ''' <summary>
    ''' Each NamedAccessProfileGroup item becomes one group, and each of its IncludedPoints becomes
    ''' one or more group-reader records linked to the group as group_id dependencies. Reader ids
    ''' come from the readers table keyed by external_data (the LegacyReaderId), and schedule ids
    ''' from timezones keyed by external_id. Updates are raised first; removals only after a fully
    ''' successful fetch.
    ''' </summary>
    Private Function UpdateGroupsAndGroupsReaders() As Boolean 'Access Profiles in Spica API
        Dim bRet As Boolean = True
        Dim lstGroups As New List(Of BaseData)
        Dim lstGroupReaders As New List(Of BaseData)

        Try
            'Get external_data->id mapping
            Dim htReadersData As Hashtable = GetTableMappingsIntoHashTable("readers", "external_data")
            Dim htTimezone As Hashtable = GetTableMappingsIntoHashTable("timezones", "external_id")
            Dim jObjectData As JArray = GetAPIDataAsArray("/NamedAccessProfileGroup")
            If jObjectData IsNot Nothing AndAlso jObjectData.Count > 0 Then

                For Each itemResult As Newtonsoft.Json.Linq.JObject In jObjectData
                    Dim oGroup As GroupData = MapGroups(itemResult)
                    If oGroup IsNot Nothing Then
                        lstGroups.Add(oGroup)
                    End If
                    Dim jArrayReaders As Newtonsoft.Json.Linq.JArray = itemResult("IncludedPoints")
                    For Each itemResultGroupsReaders As Newtonsoft.Json.Linq.JObject In jArrayReaders
                        Dim lstGroupsReadersMapping As List(Of GroupReaderData) = MapGroupsReaders(NullToString(itemResult("GroupId"), ""), itemResultGroupsReaders, htReadersData, htTimezone)
                        If lstGroupsReadersMapping IsNot Nothing AndAlso lstGroupsReadersMapping.Count > 0 Then

                            lstGroupReaders.AddRange(lstGroupsReadersMapping)

                            For Each oGroupReaders In lstGroupsReadersMapping
                                oGroup.lstDependencies.Add(New BaseDataDependency("group_id", oGroupReaders))
                            Next

                        End If
                    Next
                Next
            Else
                bRet = False
            End If


        Catch ex As Exception
            bRet = False
            DatabaseLogger.AddToDatabaseLog("Error in Update GroupsReaders : " & ex.Message, LOG_TYPE.ERROR, LOG_SOURCE.DATA_MANAGER)
        End Try

        If lstGroups.Count > 0 Then Me.RaiseGroupsUpdated(lstGroups)

        If lstGroupReaders.Count > 0 Then Me.RaiseGroupsReadersUpdated(lstGroupReaders)
        ' Removal checks run only when every group was fetched and mapped without an exception.
        If bRet Then
            Dim deletedGroups = GetDeletedRecords("groups", lstGroups)
            If deletedGroups.Count > 0 Then Me.RaiseGroupsRemoved(deletedGroups)

            Dim deletedGrReaders = GetDeletedRecords("groups_readers", lstGroupReaders)
            If deletedGrReaders.Count > 0 Then Me.RaiseGroupsReadersRemoved(deletedGrReaders)
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Each AccessSchedule item becomes a timezone and, unless both its start and end minutes are
    ''' 0, one interval that shares the schedule Id as external_id and is linked as a timezone_id
    ''' dependency. Success starts False and is set only by a non-empty fetch. An empty list is
    ''' logged and returns False, which stops the remaining partial-table steps.
    ''' </summary>
    Private Function UpdateTimeZones() As Boolean
        Dim bRet As Boolean = False

        Try
            Dim lstTimezones As New List(Of BaseData)
            Dim lstTimezoneIntervals As New List(Of BaseData)
            Dim jArrAccessSchedule As JArray = GetAPIDataAsArray("/AccessSchedule")
            If jArrAccessSchedule IsNot Nothing AndAlso jArrAccessSchedule.Count > 0 Then
                bRet = True
                For Each jObjAccessSchedule As JObject In jArrAccessSchedule
                    If (jObjAccessSchedule IsNot Nothing) Then
                        Dim tzData As TimezoneData = MapTimezoneData(jObjAccessSchedule)
                        If tzData IsNot Nothing Then
                            lstTimezones.Add(tzData)

                            Dim tziData As TimezoneIntervalData = MapTimezoneIntervalData(jObjAccessSchedule)
                            If tziData IsNot Nothing Then
                                lstTimezoneIntervals.Add(tziData)

                                tzData.lstDependencies.Add(New BaseDataDependency("timezone_id", tziData))

                            End If
                        End If
                    End If
                Next

                If bRet Then

                    Dim deletedTimezones As List(Of BaseData) = GetDeletedRecords("timezones", lstTimezones)
                    If deletedTimezones.Count > 0 Then RaiseTimezonesRemoved(deletedTimezones)

                    Dim deletedTimezoneIntreval As List(Of BaseData) = GetDeletedRecords("timezone_intervals", lstTimezoneIntervals)
                    If deletedTimezoneIntreval.Count > 0 Then RaiseTimezonesRemoved(deletedTimezoneIntreval)

                End If

                ' Lists are cleared after raising, so the same records are not raised twice if
                ' more code is added below.
                If lstTimezones.Count > 0 Then
                    RaiseTimezonesUpdated(lstTimezones)
                    lstTimezones.Clear()

                End If

                If lstTimezoneIntervals.Count > 0 Then
                    RaiseTimezoneIntervalsUpdated(lstTimezoneIntervals)
                    lstTimezoneIntervals.Clear()
                End If
            Else
                'we returned zero access schedules which should not normally happen.
                bRet = False
                RaiseLoggedEvent("No Access Schedules recieved from API ", LOG_TYPE.DEBUG)
            End If

        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error in Update Timezones: " & ex.Message, LOG_TYPE.ERROR)

        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Maps every /users item. Removals are raised only after a successful, non-empty fetch;
    ''' updates are raised for whatever was mapped even when the fetch failed partway.
    ''' </summary>
    Private Function UpdateUsers() As Boolean 'Persons in Spica API
        Dim bRet As Boolean = True
        Dim lstUsers As New List(Of BaseData)

        Try

            Dim jarrayData As JArray = GetAPIDataAsArray("/users")

            If jarrayData IsNot Nothing AndAlso jarrayData.Count > 0 Then

                For Each itemResult As Newtonsoft.Json.Linq.JObject In jarrayData
                    Dim oUser As UserData = MapUsers(itemResult)
                    If oUser IsNot Nothing Then
                        lstUsers.Add(oUser)
                    End If
                Next
            Else
                bRet = False
            End If

        Catch ex As Exception
            bRet = False
            DatabaseLogger.AddToDatabaseLog("Error in Update Users : " & ex.Message, LOG_TYPE.ERROR, LOG_SOURCE.DATA_MANAGER)
        End Try

        If bRet Then
            'get user deleted records
            Dim deletedUsers = GetDeletedRecords("users", lstUsers)
            If deletedUsers.Count > 0 Then Me.RaiseUsersRemoved(deletedUsers)

        End If

        If lstUsers.Count > 0 Then Me.RaiseUsersUpdated(lstUsers)

        Return bRet
    End Function

    ''' <summary>
    ''' Each badge's owner is found in the local users table by prefixed API user id. Badges whose
    ''' user is missing are skipped by MapBadges, so badges must sync after users.
    ''' </summary>
    Private Function UpdateBadges() As Boolean
        Dim bRet As Boolean = True
        Dim lstBadges As New List(Of BaseData)

        Try

            Dim htUsersExtId As Hashtable = GetTableMappingsIntoHashTable("users", "external_id")

            Dim jarrayData As JArray = GetAPIDataAsArray("/AssignedBadge")

            If jarrayData IsNot Nothing AndAlso jarrayData.Count > 0 Then

                For Each itemResult As Newtonsoft.Json.Linq.JObject In jarrayData
                    Dim userId As String = NullToString(itemResult("UserId"), "")
                    ' A user that is not found gives Nothing, which MapBadges treats as empty and
                    ' skips.
                    Dim oBadge As BadgeData = MapBadges(itemResult, htUsersExtId(GetExternalIDPrefix() & userId))

                    If oBadge IsNot Nothing Then
                        lstBadges.Add(oBadge)
                    End If
                Next
            Else
                bRet = False
            End If

        Catch ex As Exception
            bRet = False
            DatabaseLogger.AddToDatabaseLog("Error in Update Badges : " & ex.Message, LOG_TYPE.ERROR, LOG_SOURCE.DATA_MANAGER)
        End Try

        If bRet Then
            'get badges deleted records
            Dim deletedBadges = GetDeletedRecords("badges", lstBadges)

            If deletedBadges.Count > 0 Then Me.RaiseBadgesRemoved(deletedBadges)
        End If

        'raise creates or updates for badges
        If lstBadges.Count > 0 Then Me.RaiseBadgesUpdated(lstBadges)


        Return bRet
    End Function

    ''' <summary>
    ''' Fetches one user record from the API for each local user with an external_id and reads its
    ''' Picture as a JSON array of byte values. Pictures are raised in batches of
    ''' m_iPicturesPerUpdate, with a final partial batch at the end. A failure for one user is
    ''' logged and the loop moves on. Removals are checked against references that carry only the
    ''' user's external_id.
    ''' </summary>
    Private Function UpdatePictures() As Boolean
        RaiseLoggedEvent("Picture Update Start", LOG_TYPE.DEBUG)

        Dim bRet As Boolean = True
        Dim lstUserPicturesData As New List(Of BaseData)
        Dim lstPictures As New List(Of BaseData)

        Dim dtActiveUsers As DataTable = Nothing

        Dim sSQL As String, sErr As String = ""
        Try

            sSQL = "Select external_id, id FROM users WHERE external_id is not null"
            ' A failed mapping query marks the step as failed and leaves dtActiveUsers as Nothing,
            ' so no pictures are fetched.
            dtActiveUsers = g_dbConn.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get user Mapping " & ex.Message)
        End Try

        Try
            Dim iCount As Integer = 0
            If dtActiveUsers IsNot Nothing AndAlso dtActiveUsers.Rows.Count > 0 Then

                For Each row As DataRow In dtActiveUsers.Rows

                    Dim userId As String = NullToString(row("external_id"), "")
                    If String.IsNullOrEmpty(userId) = False Then
                        iCount += 1
                        RaiseLoggedEvent("Downloading picture " & iCount.ToString & "/" & dtActiveUsers.Rows.Count.ToString, LOG_TYPE.VERBOSE)

                        Try
                            Dim jPictureInfo As JObject = GetAPIData(String.Format("/Users?id={0}", RemoveDMPrefix(userId)))

                            If jPictureInfo IsNot Nothing AndAlso jPictureInfo.ContainsKey("Picture") Then

                                Dim photo As Byte() = Nothing
                                If jPictureInfo("Picture") IsNot Nothing AndAlso TypeOf jPictureInfo("Picture") Is Newtonsoft.Json.Linq.JArray Then
                                    Dim picData As JArray = jPictureInfo("Picture")
                                    ' Each element is converted with CByte, so a value outside 0
                                    ' to 255 throws, and the inner catch skips that user's
                                    ' picture.
                                    photo = picData.Select(Function(x) CByte(x)).ToArray()
                                    If photo Is Nothing Then
                                        Continue For
                                    End If
                                    Dim oPicture As BaseData = MapPicture(photo, row("id"), row("external_id"))
                                    If oPicture IsNot Nothing Then
                                        lstPictures.Add(oPicture)

                                        Dim oPicReference = New PictureData() With {.external_id = oPicture.external_id}
                                        lstUserPicturesData.Add(oPicReference)

                                    Else
                                        RaiseLoggedEvent("Requested picture not found", LOG_TYPE.VERBOSE)
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            RaiseLoggedEvent("Failed to Get Picture for " & userId & ex.Message)
                        End Try

                        ' Example: with 100 per update and 250 pictures, two batches of 100 are
                        ' raised inside the loop and the last 50 after it.
                        If lstPictures.Count() >= m_iPicturesPerUpdate Then
                            RaisePicturesUpdated(lstPictures)
                            lstPictures.Clear()
                        End If

                    End If

                Next

                'get remaining pictures if any
                If lstPictures.Count > 0 Then
                    RaisePicturesUpdated(lstPictures)
                    lstPictures.Clear()
                End If

            End If

        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get Pictures Data " & ex.Message)
        End Try

        ' Raises any pictures still held when the outer catch stopped the loop early.
        If lstPictures IsNot Nothing AndAlso lstPictures.Count > 0 Then
            RaisePicturesUpdated(lstPictures)
            lstPictures.Clear()
        End If

        If bRet Then
            Dim deletedPictures = GetDeletedRecords("pictures", lstUserPicturesData, True)
            If deletedPictures IsNot Nothing AndAlso deletedPictures.Count > 0 Then Me.RaisePicturesRemoved(deletedPictures)
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Joins three local mappings with /AssignedBadgeProfile. Badge number leads to the badge's
    ''' external_data, the API user id stored by MapBadges. The prefixed user id leads to the local
    ''' user id, and the prefixed group id to the local group id. Each named profile group on a
    ''' badge with a known user becomes one group-user record. The mapping queries share one
    ''' connection closed in Finally, and a failure there skips the API call entirely.
    ''' </summary>
    Private Function UpdateGroupsUsers() As Boolean
        Dim bRet As Boolean = True
        Dim htUsers As New Hashtable
        Dim htGroups As New Hashtable

        Dim htUserBadges As New Hashtable
        Dim lstGroupedUsers As New List(Of BaseData)

        Dim conn As DbConnection = Nothing
        Try
            Dim sSqlSelect As String = ""
            Dim dtresult As DataTable

            conn = g_dbConn.CreateDbConnection()
            conn.Open()

            htUsers = GetTableMappingsIntoHashTable("users", "external_id", False, conn)
            htGroups = GetTableMappingsIntoHashTable("groups", "external_id", False, conn)

            'get user badge mapping          
            sSqlSelect = "Select badge_no, external_data FROM badges WHERE external_id Is Not NULL and deleted_at is null"
            dtresult = g_dbConn.GetDataTableBySQL(sSqlSelect, conn)

            If dtresult IsNot Nothing AndAlso dtresult.Rows.Count > 0 Then
                For Each row As DataRow In dtresult.Rows
                    ' Keyed by badge number; when two badges share a number, the later row
                    ' overwrites the earlier one.
                    htUserBadges(row("badge_no")) = NullToString(row("external_data"), "")
                Next
            End If

        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get User or Groups mappings: " & ex.Message)
        Finally
            If conn IsNot Nothing Then
                If conn.State <> Data.ConnectionState.Closed Then
                    conn.Close()
                    conn.Dispose()
                End If
                conn = Nothing
            End If

        End Try

        Try

            If bRet Then
                Dim jarrayData As JArray = GetAPIDataAsArray("/AssignedBadgeProfile")

                If jarrayData IsNot Nothing AndAlso jarrayData.Count > 0 Then

                    For Each itemResult As Newtonsoft.Json.Linq.JObject In jarrayData

                        Dim badgeNo As String = NullToString(itemResult("BadgeNumber"), "")

                        ' A badge number not found locally gives Nothing, and the IsNullOrEmpty
                        ' test below skips it.
                        Dim userId As String = htUserBadges(badgeNo)

                        If Not String.IsNullOrEmpty(userId) AndAlso htUsers.ContainsKey(GetExternalIDPrefix() & userId) Then
                            Dim XpeUserId As String = htUsers(GetExternalIDPrefix() & userId)

                            Dim jarrayUserGroups As JArray = itemResult("NamedProfileGroups")

                            If jarrayUserGroups IsNot Nothing AndAlso jarrayUserGroups.Count > 0 Then


                                For Each itemGroup In jarrayUserGroups
                                    Dim oGroupUser As GroupUserData = MapGroupsUsers(itemGroup, XpeUserId, htGroups)

                                    If oGroupUser IsNot Nothing Then
                                        lstGroupedUsers.Add(oGroupUser)
                                    End If
                                Next
                            End If
                        End If

                    Next

                    'raise changes
                    If lstGroupedUsers.Count > 0 Then
                        Me.RaiseGroupsUsersUpdated(lstGroupedUsers)
                    End If

                End If
            End If

        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get UserGroup Data " & ex.Message)
        End Try

        ' Removals run only when the mappings and the API pass both succeeded.
        If bRet Then
            'get deleted groups users.
            Dim deletedGroupsUsers As List(Of BaseData) = GetDeletedRecords("groups_users", lstGroupedUsers)
            If deletedGroupsUsers IsNot Nothing AndAlso deletedGroupsUsers.Count > 0 Then
                Me.RaiseGroupsUsersRemoved(deletedGroupsUsers)

                lstGroupedUsers.Clear()
            End If
        End If


        Return bRet
    End Function

    ''' <summary>
    ''' Pulls access events in two phases. First it loads every user and badge with an external_id,
    ''' plus the door/reader table, over one connection. Then it requests AccessEvent between the
    ''' window start and now, both in server time, and maps each item with MapActivityData. Mapped
    ''' activities are raised together, and the newest timestamp is saved for the next pull. A
    ''' failure in the first phase is logged, but the API call still runs with whatever lookups were
    ''' filled.
    ''' </summary>
    Public Function GetActivitiesFromDM(sLastUpdate As String) As Boolean

        GetActivitiesFromDM = True
        Dim serverConn As DbConnection = Nothing
        Dim dtBadges As DataTable = Nothing

        Dim htUsersExtId As New Hashtable
        Dim htBadgesExtId As New Hashtable
        Dim dtReaders As New DataTable

        Try
            Dim sSQL As String
            Dim dtUsers As DataTable

            serverConn = g_dbConn.CreateDbConnection()
            serverConn.Open()

            'Query Users and load into hash.

            sSQL = "Select external_id, id, last_name, first_name FROM users WHERE external_id Is Not NULL "

            dtUsers = g_dbConn.GetDataTableBySQL(sSQL, serverConn)

            If dtUsers IsNot Nothing AndAlso dtUsers.Rows.Count > 0 Then

                For Each row As DataRow In dtUsers.Rows
                    Dim oUser = New UserData()
                    oUser.id = NullToInteger(row("id"), -1)
                    oUser.first_name = NullToString(row("first_name"), "")
                    oUser.last_name = NullToString(row("last_name"), "")
                    oUser.external_id = NullToString(row("external_id"), "")
                    ' Users are keyed by prefixed external_id and badges, below, by their own
                    ' external_id; MapActivityData scans the badge values rather than looking them
                    ' up by key.
                    htUsersExtId(row("external_id")) = oUser
                Next
            End If


            'Query badges and load into hash.
            Dim sSQLBadges As String = "Select external_id, id, badge_no, user_id FROM badges WHERE external_id Is Not NULL "

            dtBadges = g_dbConn.GetDataTableBySQL(sSQLBadges, serverConn)

            If dtBadges IsNot Nothing AndAlso dtBadges.Rows.Count > 0 Then

                For Each row As DataRow In dtBadges.Rows

                    Dim oBadge = New BadgeData()
                    oBadge.id = NullToInteger(row("id"), -1)
                    oBadge.badge_no = NullToString(row("badge_no"), "")
                    oBadge.external_id = NullToString(row("external_id"), "")
                    oBadge.user_id = NullToInteger(row("user_id"), -1)

                    htBadgesExtId(row("external_id")) = oBadge
                Next
            End If

            dtReaders = g_dbConn.GetDataTableBySQL(sSQLReadersXPE, serverConn)

        Catch ex As Exception
            GetActivitiesFromDM = False
            RaiseLoggedEvent("Error In Spica UpdateActivities:" + ex.Message)
        Finally
            If serverConn IsNot Nothing Then
                If serverConn.State <> Data.ConnectionState.Closed Then
                    serverConn.Close()
                    serverConn.Dispose()
                End If
                serverConn = Nothing
            End If

        End Try

        'try/catch block just covers API call.  We need to pass any errors in mapping back to the event stream (Exceptions here with event us)
        Try
            Dim bDateTimeSet As Boolean = False

            Dim sStartDate As String = m_sActivityStartDate

            ' The end of the window is now in the server's zone. Example: 12:00 UTC with a UTC+1
            ' zone gives ...T13:00:00.
            Dim dtTerminalTime As DateTime = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, m_serverTimezoneInfo)
            Dim sEndDate As String = dtTerminalTime.ToString("yyyy-MM-ddTHH:mm:ss")

            ' Fixed-hour mode always restarts from m_sActivityStartDate. Otherwise the pull
            ' resumes from the last activity time seen.
            If m_bEnableActivityStartTime = True Then
                sStartDate = m_sActivityStartDate
            Else
                sStartDate = m_lastActivityTimestamp
            End If

            ' The stored start is converted from UTC into server time so that both ends of the
            ' query are in the same zone.
            Dim dtDateFrom As DateTime = TimeZoneInfo.ConvertTimeFromUtc(sStartDate, m_serverTimezoneInfo)
            Dim sDateFrom As String = dtDateFrom.ToString("yyyy-MM-ddTHH:mm:ss")

            Dim jarrayActivityData As JArray = GetAPIDataAsArray("AccessEvent?datefrom=" & sDateFrom & "&dateTo=" & sEndDate)
            Dim lstActivityChanges As New List(Of BaseData)

            If jarrayActivityData IsNot Nothing AndAlso jarrayActivityData.Count > 0 Then
                GetActivitiesFromDM = True

                For Each jObjActivityData As JObject In jarrayActivityData
                    Dim oActivity As ActivityData = MapActivityData(jObjActivityData, htUsersExtId, htBadgesExtId, dtReaders)
                    If oActivity IsNot Nothing Then
                        lstActivityChanges.Add(oActivity)
                        ' Example: activities at 08:00, 09:30 and 09:10 leave the mark at 09:30.
                        ' The value passes through ToString, so sub-second precision is dropped.
                        If oActivity.timestamp > m_lastActivityTimestamp Then
                            m_lastActivityTimestamp = oActivity.timestamp.ToString()
                            bDateTimeSet = True
                        End If
                    End If
                Next

                ' m_bActivitiesFromDM is checked again here, so this method can also be called
                ' directly without raising activities when pulling is off.
                If GetActivitiesFromDM AndAlso lstActivityChanges.Count > 0 AndAlso m_bActivitiesFromDM Then
                    RaiseActivitiesAdded(lstActivityChanges)
                    RaiseLoggedEvent("Activities Added", LOG_TYPE.DEBUG)
                End If
                lstActivityChanges.Clear()


                ' Persisted only when the mark moved and the pull succeeded, so SetSettings can
                ' resume from it on the next start.
                If bDateTimeSet Then
                    If GetActivitiesFromDM Then RaiseTableStateChangedFromDataManager("last_activity_timestamp", m_lastActivityTimestamp)
                End If



            Else
                ' An empty result counts as failure, so a window with no events returns False as
                ' well.
                RaiseLoggedEvent("Error in get activities from T&S : Empty Response from API", LOG_TYPE.ERROR)
                GetActivitiesFromDM = False
            End If


        Catch ex As Exception
            GetActivitiesFromDM = False
            RaiseLoggedEvent("Error in get activities from T&S : " + ex.Message, LOG_TYPE.ERROR)
        End Try

    End Function
#Region "Mapping Functions"

    ''' <summary>
    ''' external_id is the prefix plus the API Id. LegacyReaderId goes to external_data, which is
    ''' used to match events and group points. ControllerId goes to external_data_2, which
    ''' AddActivity posts back. A Nothing object returns Nothing.
    ''' </summary>
    Public Function MapReaders(ByVal jsonObject As Newtonsoft.Json.Linq.JObject) As ReaderData
        Try
            Dim oTerminalReader As New ReaderData

            If jsonObject IsNot Nothing Then
                oTerminalReader.external_id = GetExternalIDPrefix() & NullToString(jsonObject("Id"), "")
                oTerminalReader.name = NullToString(jsonObject("Name"), "")
                oTerminalReader.external_data = NullToString(jsonObject("LegacyReaderId"), "")
                oTerminalReader.external_data_2 = NullToString(jsonObject("ControllerId"), "")

                Return oTerminalReader
            End If
            Return Nothing

        Catch ex As Exception
            RaiseLoggedEvent("Error in MapReaders: " + ex.Message, LOG_TYPE.ERROR)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Shares the reader's prefixed external id; only the "dr_" name prefix tells the door apart.
    ''' </summary>
    Public Function MapDoors(ByVal jsonObject As Newtonsoft.Json.Linq.JObject) As DoorData
        Try
            Dim oDoor As New DoorData
            If jsonObject IsNot Nothing Then
                oDoor.external_id = GetExternalIDPrefix() & NullToString(jsonObject("Id"), "")
                oDoor.name = "dr_" & NullToString(jsonObject("Name"), "")
                Return oDoor
            End If
            Return Nothing

        Catch ex As Exception
            RaiseLoggedEvent("Error in MapDoors: " + ex.Message, LOG_TYPE.ERROR)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Groups use the prefixed GroupId as external_id, which is the key UpdateGroupsUsers later
    ''' uses to find the local group.
    ''' </summary>
    Public Function MapGroups(ByVal jsonObject As Newtonsoft.Json.Linq.JObject) As GroupData
        Try
            Dim oResult As New GroupData
            If jsonObject IsNot Nothing Then
                oResult.external_id = GetExternalIDPrefix() & NullToString(jsonObject("GroupId"), "")
                oResult.name = NullToString(jsonObject("GroupName"), "")

                Return oResult
            End If
            Return Nothing
        Catch ex As Exception
            RaiseLoggedEvent("Error in MapGroups: " + ex.Message, LOG_TYPE.ERROR)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Creates one record per schedule id in the point's Schedule array, each with external_id
    ''' prefix &amp; group &amp; "_" &amp; point &amp; "_" &amp; schedule. Example: group 5, point
    ''' 12 and schedules [1,3] give ids ending 5_12_1 and 5_12_3. An empty Schedule gives a single
    ''' record ending 5_12 with no timezone set. Records whose reader is not found locally fail the
    ''' reader_id &lt; 1 test and are dropped.
    ''' </summary>
    Public Function MapGroupsReaders(ByVal groupId As String, ByVal jsonObject As Newtonsoft.Json.Linq.JObject, htReaders As Hashtable, htTimezones As Hashtable) As List(Of GroupReaderData)
        Try
            Dim oResult As New List(Of GroupReaderData)
            If jsonObject IsNot Nothing Then
                Dim jArraySchedule As JArray = jsonObject("Schedule")
                If jArraySchedule.Count > 0 Then
                    For Each schedule As Integer In jArraySchedule.Select(Function(x) CInt(x)).ToArray()
                        Dim oGroupReader As New GroupReaderData
                        oGroupReader.external_id = GetExternalIDPrefix() & groupId & "_" & NullToString(jsonObject("PointId"), "") & "_" & schedule.ToString
                        oGroupReader.reader_id = htReaders(NullToString(jsonObject("PointId"), ""))

                        ' A schedule with no local timezone returns Nothing from the Hashtable,
                        ' which becomes 0 in this Integer.
                        Dim iTimezoneId As Integer = htTimezones(GetExternalIDPrefix() & schedule.ToString())
                        oGroupReader.timezone_id = iTimezoneId

                        If oGroupReader.reader_id < 1 Then
                            oGroupReader = Nothing
                        Else
                            oResult.Add(oGroupReader)
                        End If
                    Next

                Else
                    Dim oGroupReader As New GroupReaderData
                    oGroupReader.external_id = GetExternalIDPrefix() & groupId & "_" & NullToString(jsonObject("PointId"), "")
                    oGroupReader.reader_id = htReaders(NullToString(jsonObject("PointId"), ""))

                    If oGroupReader.reader_id < 1 Then
                        oGroupReader = Nothing
                    Else
                        oResult.Add(oGroupReader)
                    End If
                End If

                Return oResult
            End If
            Return Nothing
        Catch ex As Exception
            RaiseLoggedEvent("Error in MapGroupsReaders: " + ex.Message, LOG_TYPE.ERROR)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' FullName is split on single spaces: the first word becomes first_name and the last word
    ''' last_name, and any middle words are dropped. "First Middle Last" gives First and Last. A
    ''' single word becomes last_name only, and an empty name gives an empty last_name.
    ''' </summary>
    Public Function MapUsers(ByVal jsonObject As Newtonsoft.Json.Linq.JObject) As UserData
        Try
            Dim oResultUser As New UserData()
            If jsonObject IsNot Nothing Then
                oResultUser.external_id = GetExternalIDPrefix() & NullToString(jsonObject("Id"), "")

                Dim sParts As String() = NullToString(jsonObject("FullName"), "").Split(" ")
                If sParts.Count > 0 Then
                    If sParts.Count > 1 Then
                        oResultUser.first_name = sParts(0)
                        oResultUser.last_name = sParts(sParts.Length - 1)

                    Else
                        oResultUser.last_name = sParts(0)
                    End If
                End If

                Return oResultUser
            End If
            Return Nothing
        Catch ex As Exception
            RaiseLoggedEvent("Error in MapUsers: " + ex.Message, LOG_TYPE.ERROR)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Both values are converted implicitly from JSON tokens; external_id is the raw Id with no
    ''' prefix.
    ''' </summary>
    Public Function MapTimezoneData(ByVal jsonObject As Newtonsoft.Json.Linq.JObject) As TimezoneData
        Try
            Dim oResultTimezone As New TimezoneData()
            If jsonObject IsNot Nothing Then
                Dim sId As String = jsonObject("Id")
                Dim sName As String = jsonObject("Name")
                oResultTimezone.external_id = sId
                oResultTimezone.name = sName

                Return oResultTimezone
            End If
            Return Nothing
        Catch ex As Exception
            RaiseLoggedEvent("Error in MapTimezoneData: " + ex.Message, LOG_TYPE.ERROR)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Start and end are minute offsets from midnight, added to today's date. Example: 480 and 1020
    ''' give 08:00 and 17:00 today. Both 0 means no interval, and Nothing is returned. Each ValidDay
    ''' flag sets the matching weekday.
    ''' </summary>
    Private Function MapTimezoneIntervalData(ByVal jsonObject As Newtonsoft.Json.Linq.JObject) As BaseData
        Try
            If jsonObject IsNot Nothing Then

                Dim sId As String = jsonObject("Id")
                Dim oResultTimezoneInterval As New TimezoneIntervalData()
                oResultTimezoneInterval.external_id = sId

                Dim iStartTime As Double = jsonObject("StartInMinutes")
                Dim iEndTime As Double = jsonObject("EndInMinutes")

                If iStartTime = 0 AndAlso iEndTime = 0 Then
                    Return Nothing
                Else

                    Dim dtStartTime As Date = Date.Today
                    Dim dtEndTime As Date = Date.Today

                    dtStartTime = dtStartTime.AddMinutes(iStartTime)
                    dtEndTime = dtEndTime.AddMinutes(iEndTime)

                    oResultTimezoneInterval.start_time = dtStartTime
                    oResultTimezoneInterval.end_time = dtEndTime

                    oResultTimezoneInterval.sunday = NullToBoolean(jsonObject("ValidDaySunday"))
                    oResultTimezoneInterval.monday = NullToBoolean(jsonObject("ValidDayMonday"))
                    oResultTimezoneInterval.tuesday = NullToBoolean(jsonObject("ValidDayTuesday"))
                    oResultTimezoneInterval.wednesday = NullToBoolean(jsonObject("ValidDayWednesday"))
                    oResultTimezoneInterval.thursday = NullToBoolean(jsonObject("ValidDayThursday"))
                    oResultTimezoneInterval.friday = NullToBoolean(jsonObject("ValidDayFriday"))
                    oResultTimezoneInterval.saturday = NullToBoolean(jsonObject("ValidDaySaturday"))

                    Return oResultTimezoneInterval
                End If
            End If

            Return Nothing
        Catch ex As Exception
            RaiseLoggedEvent("Error Occured in Timezone Interval mapping!!" + ex.Message, LOG_TYPE.ERROR)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Needs a local user id, and without one the badge is skipped. external_id is the API UserId
    ''' &amp; "_" &amp; Badge, for example "42_1234". external_data keeps the API user id, which
    ''' UpdateGroupsUsers uses to get from a badge number to its user. ValidFrom and ValidTo are
    ''' parsed with DateTime.Parse in the current culture.
    ''' </summary>
    Private Function MapBadges(ByVal badgeJsonObject As Newtonsoft.Json.Linq.JObject, ByVal userId As String) As BaseData 'BadgeData
        Try

            If String.IsNullOrEmpty(userId) Then Return Nothing
            Dim oBadge As New BadgeData
            If badgeJsonObject IsNot Nothing Then
                oBadge.user_id = userId

                'We need to generate individual badge id.
                oBadge.badge_no = NullToString(badgeJsonObject("Badge"), "")

                oBadge.external_id = NullToString(badgeJsonObject("UserId"), "") & "_" & NullToString(badgeJsonObject("Badge"), "")
                oBadge.external_data = NullToString(badgeJsonObject("UserId"), "")

                Dim bActive As Boolean = NullToBoolean(badgeJsonObject("active"))

                Dim sStartDate As String = NullToString(badgeJsonObject("ValidFrom"), "")
                Dim sEndDate As String = NullToString(badgeJsonObject("ValidTo"), "")

                If Not String.IsNullOrEmpty(sStartDate) Then
                    oBadge.activation_date = DateTime.Parse(sStartDate)
                End If

                If Not String.IsNullOrEmpty(sEndDate) Then
                    oBadge.expiration_date = DateTime.Parse(sEndDate)

                    ' The string is converted to a Date for the comparison. An end earlier than
                    ' the current UTC time marks the badge "Expired".
                    If sEndDate < DateTime.UtcNow Then
                        oBadge.invalid = "Expired"
                    End If
                End If

                Return oBadge
            End If
            Return Nothing
        Catch ex As Exception
            RaiseLoggedEvent("Error in MapBadges: " + ex.Message, LOG_TYPE.ERROR)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' external_id is the API group id &amp; "_" &amp; local user id; group 7 and user 15 give
    ''' "7_15". group_id comes from the prefixed group-id lookup. An item without a GroupId returns
    ''' Nothing.
    ''' </summary>
    Private Function MapGroupsUsers(ByVal groupJsonObject As Newtonsoft.Json.Linq.JObject, ByVal userid As Integer, ByVal htgroups As Hashtable) As BaseData
        Try
            Dim oGroupUser As New GroupUserData

            If groupJsonObject IsNot Nothing Then

                If groupJsonObject.ContainsKey("GroupId") Then
                    Dim groupId As String = NullToString(groupJsonObject("GroupId"), "")

                    oGroupUser.user_id = userid
                    oGroupUser.external_id = groupId & "_" & oGroupUser.user_id
                    oGroupUser.group_id = htgroups(GetExternalIDPrefix() & groupId)
                Else
                    oGroupUser = Nothing
                End If

                Return oGroupUser
            End If

            Return Nothing
        Catch ex As Exception
            RaiseLoggedEvent("Error in MapGroupsUsers: " + ex.Message, LOG_TYPE.ERROR)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' An empty byte array returns Nothing, which UpdatePictures logs as "Requested picture not
    ''' found".
    ''' </summary>
    Private Function MapPicture(ByVal pictureBytes As Byte(), ByVal userId As String, userExternalId As String) As BaseData
        Try
            Dim oResult As New PictureData()
            If pictureBytes.Count > 0 Then
                oResult.user_id = userId
                oResult.picture = pictureBytes
                oResult.external_id = userExternalId
                Return oResult

            End If
            Return Nothing
        Catch ex As Exception
            RaiseLoggedEvent("Error in MapPicture: " + ex.Message, LOG_TYPE.ERROR)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Maps one pulled AccessEvent. User finds the local user by prefixed id. Reader is matched
    ''' against exitReader first and entryReader second, which sets the zone direction. The badge is
    ''' the first one in htBadges owned by that user, in Hashtable order, so it is arbitrary when a
    ''' user has several. AccessType Pass, AccessIn or AccessOut means granted and RejectedAccess
    ''' means denied; any other value returns Nothing.
    ''' </summary>
    Public Function MapActivityData(ByVal jsonObject As Newtonsoft.Json.Linq.JObject, htUsers As Hashtable, htBadges As Hashtable, dtReaders As DataTable) As BaseData
        Dim oActivity As ActivityData = Nothing

        Dim sReaderID As String
        Dim sPersonId As String
        Dim sEventType As String
        Dim sNotes As String = ""


        Try
            ' The "-1" defaults remain in the external id when the Reader or User key is absent.
            sReaderID = -1
            sPersonId = -1
            sEventType = ""
            sNotes = ""
            If jsonObject IsNot Nothing Then
                If jsonObject.ContainsKey("Reader") Then sReaderID = NullToString(jsonObject("Reader"), "")
                If jsonObject.ContainsKey("User") Then sPersonId = NullToString(jsonObject("User"), "")
                If jsonObject.ContainsKey("AccessType") Then sEventType = NullToString(jsonObject("AccessType"), "")
                If jsonObject.ContainsKey("Status") Then sNotes = NullToString(jsonObject("Status"), "")

                oActivity = New BadgeActivityData
                Dim oUserByExtId As UserData


                If htUsers IsNot Nothing AndAlso htUsers.ContainsKey(GetExternalIDPrefix() & sPersonId) Then
                    oUserByExtId = New UserData
                    oUserByExtId = CType(htUsers(GetExternalIDPrefix() & sPersonId), UserData)
                    If oUserByExtId IsNot Nothing Then
                        oActivity.user_id = oUserByExtId.id
                        oActivity.user_name = NullToString(oUserByExtId.last_name, "") & ", " & NullToString(oUserByExtId.first_name, "")
                    End If
                End If

                ''map reader to zone start and end
                If dtReaders IsNot Nothing Then
                    Dim sFilter As String
                    Dim rows As DataRow()
                    ' A match on the exit side means moving from zone_2 to zone_1, and an
                    ' entry-side match the reverse. Example: a door with zone_1 3 and zone_2 5 and
                    ' the reader on its exit side gives start 5 and end 3.
                    sFilter = "exitReader = '" & sReaderID & "'"
                    rows = dtReaders.Select(sFilter)

                    If rows.Length > 0 Then
                        oActivity.reader_id = NullToInteger(rows(0)("exitReaderId"), -1)
                        oActivity.reader_name = NullToString(rows(0)("exitReaderName"), "")

                        oActivity.door_id = NullToInteger(rows(0)("doorId"), -1)
                        oActivity.zone_start_id = NullToInteger(rows(0)("zone_2_id"), -1)
                        oActivity.zone_end_id = NullToInteger(rows(0)("zone_1_id"), -1)
                        oActivity.zone_start_name = NullToString(rows(0)("zone_2_name"), "")
                        oActivity.zone_end_name = NullToString(rows(0)("zone_1_name"), "")
                    Else
                        sFilter = "entryReader = '" & sReaderID & "'"
                        rows = dtReaders.Select(sFilter)

                        If rows.Length > 0 Then
                            oActivity.reader_id = NullToInteger(rows(0)("entryReaderId"), -1)
                            oActivity.reader_name = NullToString(rows(0)("entryReaderName"), "")

                            oActivity.door_id = NullToInteger(rows(0)("doorId"), -1)
                            oActivity.zone_start_id = NullToInteger(rows(0)("zone_1_id"), -1)
                            oActivity.zone_end_id = NullToInteger(rows(0)("zone_2_id"), -1)
                            oActivity.zone_start_name = NullToString(rows(0)("zone_1_name"), "")
                            oActivity.zone_end_name = NullToString(rows(0)("zone_2_name"), "")
                        End If
                    End If
                Else
                    RaiseLoggedEvent("Cannot map reader!!", LOG_TYPE.DEBUG)
                End If

                If oActivity.badge_id < 1 Then
                    For Each oBadgeDataRec As BadgeData In htBadges.Values
                        If oBadgeDataRec.user_id = oActivity.user_id Then
                            oActivity.badge_no = oBadgeDataRec.badge_no
                            oActivity.badge_id = oBadgeDataRec.id
                            Exit For
                        End If
                    Next
                End If

                oActivity.notes = sNotes


                ' A missing DateTime leaves the timestamp at its default. A present one is read as
                ' server time and converted to UTC; a parse failure is logged and also leaves the
                ' default.
                Dim dtAccessEvent As Nullable(Of DateTime) = jsonObject("DateTime")
                If dtAccessEvent.HasValue Then
                    Dim sTime As Object = jsonObject("DateTime")

                    If Not String.IsNullOrEmpty(Convert.ToString(sTime)) Then
                        Try
                            If TypeOf sTime Is DateTime Then
                                Dim utcTimestamp As DateTime = TimeZoneInfo.ConvertTimeToUtc(Convert.ToDateTime(sTime), m_serverTimezoneInfo)
                                oActivity.timestamp = utcTimestamp
                            Else
                                Dim utcTimestamp As DateTime = TimeZoneInfo.ConvertTimeToUtc(DateTime.Parse(sTime), m_serverTimezoneInfo)
                                oActivity.timestamp = utcTimestamp
                            End If
                        Catch ex As Exception
                            RaiseLoggedEvent("Error on mapping ActivityData - Timestamp parse error", LOG_TYPE.DEBUG)
                        End Try
                    End If
                End If

                ' Example: user 42 at reader 7 gives "42_<UTC ticks>_7".
                oActivity.external_id = sPersonId & "_" & oActivity.timestamp.Ticks & "_" & sReaderID

                ' These comparisons are case-sensitive, so "pass" in lower case is not recognised
                ' and returns Nothing.
                If sEventType.Equals("Pass") OrElse sEventType.Equals("AccessIn") OrElse sEventType.Equals("AccessOut") Then
                    oActivity.entry_granted = True
                ElseIf (sEventType.Equals("RejectedAccess")) Then
                    oActivity.entry_granted = False
                Else
                    oActivity = Nothing
                End If


                Return oActivity
            End If

            Return Nothing

        Catch ex As Exception
            RaiseLoggedEvent("Error in parsing events " & ex.Message, LOG_TYPE.ERROR)
        End Try

        Return oActivity
    End Function
#End Region
    ''' <summary>
    ''' Live clocking variant of MapActivityData. The reader is matched by prefixed external id or
    ''' raw external_data, exit side first, then entry side. The badge is looked up by number in
    ''' htBadges. Any DetailedAccessStatus text counts as a denial. Only a Direction of 1, 2 or 3
    ''' produces an activity; other values return Nothing.
    ''' </summary>
    Public Function MapActivityDataFromEvent(ByVal jsonObject As Newtonsoft.Json.Linq.JObject, htUsers As Hashtable, htBadges As Hashtable, dtReaders As DataTable) As BaseData
        Dim oActivity As ActivityData = Nothing

        Dim sReaderID As String
        Dim sPersonId As String
        Dim sBadgeNo As String
        Dim sDirection As String
        Dim sNotes As String = ""


        Try
            sReaderID = -1
            sPersonId = -1
            sBadgeNo = ""
            sDirection = ""
            sNotes = ""
            If jsonObject IsNot Nothing Then
                If jsonObject.ContainsKey("ReaderId") Then sReaderID = NullToString(jsonObject("ReaderId"), "")
                If jsonObject.ContainsKey("UserId") Then sPersonId = NullToString(jsonObject("UserId"), "")
                ' The integer is held as text and compared numerically below, so "2" = 2 is True,
                ' while the -1 default fails every test.
                If jsonObject.ContainsKey("Direction") Then sDirection = NullToInteger(jsonObject("Direction"), -1)
                If jsonObject.ContainsKey("DetailedAccessStatus") Then sNotes = NullToString(jsonObject("DetailedAccessStatus"), "")
                If jsonObject.ContainsKey("Badge") Then sBadgeNo = NullToString(jsonObject("Badge"), "")

                oActivity = New BadgeActivityData
                Dim oUserByExtId As UserData

                If htUsers IsNot Nothing AndAlso htUsers.ContainsKey(GetExternalIDPrefix() & sPersonId) Then
                    oUserByExtId = New UserData
                    oUserByExtId = CType(htUsers(GetExternalIDPrefix() & sPersonId), UserData)
                    If oUserByExtId IsNot Nothing Then
                        oActivity.user_id = oUserByExtId.id
                        oActivity.user_name = NullToString(oUserByExtId.last_name, "") & ", " & NullToString(oUserByExtId.first_name, "")
                    End If
                End If

                ''map reader to zone start and end
                If dtReaders IsNot Nothing Then
                    Dim sFilter As String
                    Dim rows As DataRow()
                    ' The prefixed form matches readers by external_id, and the raw form matches
                    ' them by external_data; either is enough.
                    sFilter = "exitReaderIdEx = '" & GetExternalIDPrefix() & sReaderID & "' OR exitReader = '" & sReaderID & "'"
                    rows = dtReaders.Select(sFilter)

                    If rows.Length > 0 Then
                        oActivity.reader_id = NullToInteger(rows(0)("exitReaderId"), -1)
                        oActivity.reader_name = NullToString(rows(0)("exitReaderName"), "")

                        oActivity.door_id = NullToInteger(rows(0)("doorId"), -1)
                        oActivity.zone_start_id = NullToInteger(rows(0)("zone_2_id"), -1)
                        oActivity.zone_end_id = NullToInteger(rows(0)("zone_1_id"), -1)
                        oActivity.zone_start_name = NullToString(rows(0)("zone_2_name"), "")
                        oActivity.zone_end_name = NullToString(rows(0)("zone_1_name"), "")
                    Else
                        sFilter = "entryReaderIdEx = '" & GetExternalIDPrefix() & sReaderID & "' OR entryReader = '" & sReaderID & "'"
                        rows = dtReaders.Select(sFilter)

                        If rows.Length > 0 Then
                            oActivity.reader_id = NullToInteger(rows(0)("entryReaderId"), -1)
                            oActivity.reader_name = NullToString(rows(0)("entryReaderName"), "")

                            oActivity.door_id = NullToInteger(rows(0)("doorId"), -1)
                            oActivity.zone_start_id = NullToInteger(rows(0)("zone_1_id"), -1)
                            oActivity.zone_end_id = NullToInteger(rows(0)("zone_2_id"), -1)
                            oActivity.zone_start_name = NullToString(rows(0)("zone_1_name"), "")
                            oActivity.zone_end_name = NullToString(rows(0)("zone_2_name"), "")
                        End If
                    End If
                Else
                    RaiseLoggedEvent("Cannot map reader!!", LOG_TYPE.DEBUG)
                End If

                If oActivity.badge_id < 1 Then

                    'lookup badge id 
                    Dim oBadgeData As BadgeData = htBadges(sBadgeNo)
                    If oBadgeData IsNot Nothing Then
                        oActivity.badge_no = oBadgeData.badge_no
                        oActivity.badge_id = oBadgeData.id
                    End If

                End If

                oActivity.notes = sNotes


                Dim dtAccessEvent As Nullable(Of DateTime) = jsonObject("DateTime")
                If dtAccessEvent.HasValue Then
                    Dim sTime As Object = jsonObject("DateTime")

                    If Not String.IsNullOrEmpty(Convert.ToString(sTime)) Then
                        Try
                            If TypeOf sTime Is DateTime Then
                                Dim utcTimestamp As DateTime = TimeZoneInfo.ConvertTimeToUtc(Convert.ToDateTime(sTime), m_serverTimezoneInfo)
                                oActivity.timestamp = utcTimestamp
                            Else
                                Dim utcTimestamp As DateTime = TimeZoneInfo.ConvertTimeToUtc(DateTime.Parse(sTime), m_serverTimezoneInfo)
                                oActivity.timestamp = utcTimestamp
                            End If
                        Catch ex As Exception
                            RaiseLoggedEvent("Error on mapping ActivityData - Timestamp parse error", LOG_TYPE.DEBUG)
                        End Try
                    End If
                End If

                oActivity.external_id = sPersonId & "_" & oActivity.timestamp.Ticks & "_" & sReaderID

                If Not String.IsNullOrEmpty(sNotes) Then
                    oActivity.entry_granted = False
                End If

                ' Example: Direction 1 with an empty DetailedAccessStatus is granted; Direction 2
                ' with any status text is denied.
                If sDirection = 1 OrElse sDirection = 2 OrElse sDirection = 3 Then
                    oActivity.entry_granted = String.IsNullOrEmpty(sNotes)
                Else
                    oActivity = Nothing
                End If


                Return oActivity
            End If

            Return Nothing

        Catch ex As Exception
            RaiseLoggedEvent("Error in parsing events " & ex.Message, LOG_TYPE.ERROR)
        End Try

        Return oActivity
    End Function
#Region "API Connection Methods"
    ''' <summary>
    ''' A status check is a fresh login. It is True whenever the session POST returns success, even
    ''' if the body is not the expected object, in which case the token is cleared. Exceptions give
    ''' False and put the message in sErr.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        GetStatus = False

        Try
            GetStatus = GetAPISessionToken("/Session/GetSession")

        Catch ex As Exception
            GetStatus = False
            sErr = ex.Message
            RaiseLoggedEvent("Error connecting to API : " + ex.Message, LOG_TYPE.ERROR)

        End Try

    End Function
    Private Function BuildBaseAPIRoute(ByVal SpaceAPI As Boolean) As String
        Dim sPort As String = m_sSpaceApiPort
        BuildBaseAPIRoute = IIf(SpaceAPI, "https", "http") & "://" & m_sServerIP & ":" & sPort & "/API"
    End Function

    ''' <summary>
    ''' Called from the renewal timer on a thread-pool thread; it replaces m_sSessionToken with the
    ''' new login's token.
    ''' </summary>
    Private Function RenewSession() As Boolean
        Return GetStatus("")
    End Function

    ''' <summary>
    ''' A new RestSharp client is built for every request, so each one picks up the current address,
    ''' port and SSL setting.
    ''' </summary>
    Private Function GetRestClient(Optional bSpaceAPI As Boolean = True) As IRestClient
        Dim options As New RestSharp.RestClient(BuildBaseAPIRoute(bSpaceAPI))
        If m_bIgnoreSSLErrors Then options.RemoteCertificateValidationCallback = AddressOf IgnoreSSL
        Return options
    End Function
    ''' <summary>
    ''' Serves as the RestSharp certificate callback through VB's relaxed delegate conversion, which
    ''' lets a parameterless function stand in; it accepts every certificate.
    ''' </summary>
    Public Function IgnoreSSL() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' POSTs the SpicaLogin JSON with the user-agent header and, for the space API, the bare
    ''' m_sSpaceApiGuid token. On success the body's Token becomes m_sSessionToken, and the renewal
    ''' timer starts if it is not already running. A non-success status clears the token and logs
    ''' the status, the error message and the exception text.
    ''' </summary>
    Private Function GetAPISessionToken(sAPIRoute As String, Optional bSpaceAPI As Boolean = True) As Boolean
        GetAPISessionToken = False 'assume fail
        Dim swRquest As New Stopwatch
        swRquest.Start()
        Dim sLogin As Object = New SpicaLogin(m_sUserName, m_sPassword)
        Dim client As RestSharp.RestClient = GetRestClient(bSpaceAPI)

        ' Trust the configured server's certificate only when SSL validation is turned off
        If m_bIgnoreSSLErrors Then
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptAllCertifications
        End If
        Dim request As RestSharp.RestRequest = New RestSharp.RestRequest(sAPIRoute, RestSharp.Method.POST)
        request.AddHeader(HDR_USER_AGENT, m_sUserAgent)

        If bSpaceAPI = True Then
            request.AddHeader("Authorization", "SpicaToken " & m_sSpaceApiGuid)
        End If

        Dim jsonObjectString As String = JsonConvert.SerializeObject(sLogin)
        request.AddJsonBody(jsonObjectString)

        If m_bOverlyVerboseAPIData Then RaiseLoggedEvent("API Query for " & sAPIRoute, LOG_TYPE.VERBOSE)

        Dim response As RestSharp.RestResponse = client.Execute(request)

        If response.IsSuccessful Then
            GetAPISessionToken = True
            Dim parsedResult As JToken = JToken.Parse(response.Content)

            ' Only a JSON object is accepted. An array or a scalar still returns True, but the
            ' token is cleared and the body is logged.
            If TypeOf parsedResult Is JObject Then

                Dim jsonObject As JObject = parsedResult
                m_sSessionToken = jsonObject("Token")

                RaiseLoggedEvent("Session token received", LOG_TYPE.VERBOSE)


                If tmr_APISessionRenew Is Nothing AndAlso m_sSessionTimeout > 0 Then
                    Dim iTimeOut As Integer = (m_sSessionTimeout * 60 * 1000) / 3

                    tmr_APISessionRenew = New Threading.Timer(Sub(o) RenewSession(), Nothing, iTimeOut, iTimeOut)
                End If
            Else
                m_sSessionToken = ""
                RaiseLoggedEvent("Unexpected response format: " & parsedResult.ToString(), LOG_TYPE.ERROR)

            End If
        Else
            Dim sErr As String = "Error Getting API Data: " & response.StatusDescription & " : " & response.StatusDescription

            m_sSessionToken = ""

            If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                sErr &= vbCrLf & response.ErrorMessage
            End If

            If response.ErrorException IsNot Nothing Then
                sErr &= vbCrLf & GetExceptionText(response.ErrorException)
            End If
            RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)

            GetAPISessionToken = False
        End If

    End Function

    ''' <summary>
    ''' Sends a GET with the header "SpicaToken guid:token", logging in first when the token is
    ''' empty; the request still goes out if that login fails. The body may be a JSON array or a
    ''' JSON string holding the array text. Any HTTP or parse failure returns Nothing, which callers
    ''' treat as an empty fetch.
    ''' </summary>
    Private Function GetAPIDataAsArray(sAPIRoute As String, Optional bSpaceAPI As Boolean = True) As Newtonsoft.Json.Linq.JArray
        Try
            Console.WriteLine("sAPIRoute: " & sAPIRoute)
            Dim swRquest As New Stopwatch
            swRquest.Start()

            Dim client As RestSharp.RestClient = GetRestClient(bSpaceAPI)
            Dim request As RestSharp.RestRequest = New RestSharp.RestRequest(sAPIRoute, RestSharp.Method.GET)
            Dim sHeaderAuth As String = ""

            If String.IsNullOrEmpty(m_sSessionToken) Then
                GetStatus("")
            End If

            sHeaderAuth = "SpicaToken " & m_sSpaceApiGuid & ":" + m_sSessionToken
            request.AddHeader("Authorization", sHeaderAuth)
            request.AddHeader("Accept", "Application/json")

            Dim response As RestSharp.RestResponse = client.Execute(request)
            If response.IsSuccessful Then
                If m_bOverlyVerboseAPIData Then RaiseLoggedEvent("Api Success in (" & swRquest.ElapsedMilliseconds & "ms):" & vbCrLf & response.Content, LOG_TYPE.VERBOSE)

                Dim sResponseContent As String = ""
                Try
                    ' Unwraps a JSON-encoded string first. If the body is already a plain array,
                    ' this throws and the raw content is parsed instead.
                    sResponseContent = JsonConvert.DeserializeObject(Of String)(response.Content)
                Catch ex As Exception
                    sResponseContent = response.Content
                End Try


                Return Newtonsoft.Json.Linq.JArray.Parse(sResponseContent)
            Else
                Dim sErr As String = "Error Getting API Data: " & response.StatusDescription & " : " & response.StatusDescription

                If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                    sErr &= vbCrLf & response.ErrorMessage
                End If

                If response.ErrorException IsNot Nothing Then
                    sErr &= vbCrLf & GetExceptionText(response.ErrorException)
                End If
                RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)

                Return Nothing
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Error in GetAPIDataAsObject : " + ex.Message, LOG_TYPE.ERROR)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Same request as GetAPIDataAsArray, except the body must be a JSON-encoded string holding an
    ''' object. No raw fallback is tried, so a plain object body fails to unwrap and Nothing is
    ''' returned.
    ''' </summary>
    Private Function GetAPIData(sAPIRoute As String, Optional bSpaceAPI As Boolean = True) As Newtonsoft.Json.Linq.JObject
        Try
            Console.WriteLine("sAPIRoute: " & sAPIRoute)
            Dim swRquest As New Stopwatch
            swRquest.Start()

            Dim client As RestSharp.RestClient = GetRestClient(bSpaceAPI)
            Dim request As RestSharp.RestRequest = New RestSharp.RestRequest(sAPIRoute, RestSharp.Method.GET)
            Dim sHeaderAuth As String = ""


            If String.IsNullOrEmpty(m_sSessionToken) Then
                GetStatus("")
            End If

            sHeaderAuth = "SpicaToken " & m_sSpaceApiGuid & ":" + m_sSessionToken
            request.AddHeader("Authorization", sHeaderAuth)
            request.AddHeader("Accept", "*/*")

            Dim response As RestSharp.RestResponse = client.Execute(request)

            If response.IsSuccessful Then
                If m_bOverlyVerboseAPIData Then RaiseLoggedEvent("Api Success in (" & swRquest.ElapsedMilliseconds & "ms):" & vbCrLf & response.Content, LOG_TYPE.VERBOSE)
                Return Newtonsoft.Json.Linq.JObject.Parse(JsonConvert.DeserializeObject(Of String)(NullToString(response.Content, "")))
            Else
                Dim sErr As String = "Error Getting API Data: " & response.StatusDescription & " : " & response.StatusDescription

                If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                    sErr &= vbCrLf & response.ErrorMessage
                End If

                If response.ErrorException IsNot Nothing Then
                    sErr &= vbCrLf & GetExceptionText(response.ErrorException)
                End If
                RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)

                Return Nothing
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Error in GetAPIDataAsObject : " + ex.Message, LOG_TYPE.ERROR)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sends a form-encoded POST of BadgeNumber, TimeStamp, ReaderId and ControllerId, with Online
    ''' True and AccessEventId fixed at "3". It returns True on any success status. An HTTP failure
    ''' or an exception is logged and returns False.
    ''' </summary>
    Private Function PostActivityData(sAPIRoute As String, sBadgeNo As String, timestamp As String, readerId As String, activityId As Integer, controllerId As String) As Boolean

        Dim bSuccess As Boolean = True

        Try
            Console.WriteLine("sAPIRoute: " & sAPIRoute)
            Dim swRquest As New Stopwatch
            swRquest.Start()

            Dim client As RestSharp.RestClient = GetRestClient()
            Dim request As RestSharp.RestRequest = New RestSharp.RestRequest(sAPIRoute, RestSharp.Method.POST)
            Dim sHeaderAuth As String = ""

            If String.IsNullOrEmpty(m_sSessionToken) Then
                GetStatus("")
            End If


            ' Uses the same "guid:token" header as the GET calls. A failed login leaves the token
            ' part empty, and the API's refusal is then logged as an HTTP failure.
            sHeaderAuth = "SpicaToken " & m_sSpaceApiGuid & ":" + m_sSessionToken
            request.AddHeader("Authorization", sHeaderAuth)
            request.AddHeader("Content-Type", "application/x-www-form-urlencoded")

            request.AddParameter("BadgeNumber", sBadgeNo)
            request.AddParameter("TimeStamp", timestamp)
            request.AddParameter("ReaderId", readerId)
            request.AddParameter("Online", True)
            request.AddParameter("AccessEventId", "3")
            request.AddParameter("ControllerId", controllerId)

            Dim response As RestSharp.RestResponse = client.Execute(request)

            If response.IsSuccessful Then
                If m_bOverlyVerboseAPIData Then RaiseLoggedEvent("Api Success in (" & swRquest.ElapsedMilliseconds & "ms):" & vbCrLf & response.Content, LOG_TYPE.VERBOSE)

                Return bSuccess
            Else
                Dim sErr As String = "Error Getting API Data: " & response.StatusDescription & " : " & response.StatusDescription

                bSuccess = False

                If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                    sErr &= vbCrLf & response.ErrorMessage
                End If

                If response.ErrorException IsNot Nothing Then
                    sErr &= vbCrLf & GetExceptionText(response.ErrorException)
                End If
                RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)

                Return bSuccess
            End If

        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Error in GetAPIDataAsObject : " + ex.Message, LOG_TYPE.ERROR)
            Return bSuccess
        End Try
    End Function
#End Region

End Class
