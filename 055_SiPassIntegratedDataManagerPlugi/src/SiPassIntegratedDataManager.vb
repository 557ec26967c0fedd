' Pulls cardholders, badges, access groups, zones, access points, time schedules, portraits and
' occupancy from an HR REST API and a management REST API, and hands them to the shared data model
' by raising the base manager's updated and removed events. It also takes live messages from both
' APIs over SignalR. Session tokens live in fields and in My.Settings, and most request helpers
' read My.Settings, so a login or renewal must have stored a token before data calls. Live
' messages are stored raw, then routed later to ProcessEvents or ProcessMessage.
Imports System.Data.Common
Imports System.Threading
Imports System.Threading.Tasks
Imports DataManagerBase.modDataManagerEnums
Imports Microsoft.AspNet.SignalR.Client
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports RestSharp.Authenticators
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging


Partial Public Class SiPassIntegratedDataManager
    Inherits DataManagerBase.cBaseDataManager

#Region "Enums"
    ''' <summary>
    ''' Picks which server, base route, token and headers a request uses; BuildBaseAPIRoute and
    ''' every request helper branch on it.
    ''' </summary>
    Public Enum APIType
        HRAPI
        ManagementAPI
    End Enum
    ''' <summary>
    ''' Members number from 0 in declaration order, so AccessPoint is 2. MapGroupReaders compares an
    ''' access rule's integer "RuleType" with it and keeps only rules whose value is 2.
    ''' </summary>
    Public Enum AccessRuleType
        Unknown
        AccessPointGroup
        AccessPoint
        AccessLevel
        AccessGroup
        ExternalAreaPointGroup
        ExternalAreaPoint
        FloorPointGroup
        FloorPoint
        IntrusionAreaPointGroup
        IntrusionAreaPoint
        OfflineAccessGroup
        VenueBooking
    End Enum
    Public Enum MessageType
        ConfigurationChange
        Access
        StateChange
        Alarm
        Generic
        Service
        SubscriptionMessage
    End Enum
    ''' <summary>
    ''' The integer "type" of an HR change event is cast to this: Insert 0, Modify 1, Delete 2. A
    ''' missing value becomes -1 through the fallback passed to NullToInteger, matches no member,
    ''' and ProcessEvents then adds nothing.
    ''' </summary>
    Public Enum EventTypes
        Insert
        Modify
        Delete
        Unknown
    End Enum
    ''' <summary>
    ''' Numbering starts at 1, so EmployeeEvents is 1, EmployeeAccessPolicyEvents 2 and
    ''' EmployeeCredentialEvents 4. StartWatchingTables puts these in subscription routes through
    ''' String.Format, which writes the member name. StopWatchingTables joins them with &amp;, which
    ''' writes the number.
    ''' </summary>
    Public Enum HRSubscriptionTypes
        EmployeeEvents = 1
        EmployeeAccessPolicyEvents
        EmployeeWorkgroupsEvents
        EmployeeCredentialEvents
        WorkgroupEvents
        WorkgroupAccessPolicyEvents
        VenueEvents
        VenueAccessPolicyEvents
        HeartBeatEvents
    End Enum
    ''' <summary>
    ''' _Event is 0, so the management subscribe and unsubscribe routes end in
    ''' "messageSubscriptionType=0".
    ''' </summary>
    Public Enum MSSubscriptionTypes
        _Event
        Alarm
        SubscriptionEvent
    End Enum
    ''' <summary>
    ''' Codes read from a cardholder's "Status". MapBadges writes the member name into a badge's
    ''' invalid text for any code other than Valid or None, so 62 gives "Void".
    ''' </summary>
    Public Enum CardholderStatus
        None = 0

        Valid = 61

        Void = 62

        Expired = 63

        BeforeStartDate = 64

        WorkGroupVoid = 65
    End Enum
    Public Enum CardStatus
        Inactive = 0
        Active = 1
        DateBased = 2
    End Enum
    Public Enum EventStatus
        GoodAccess = 6
        Duress = 7
        SoftAntipassbackMode = 8
        HardAntipassbackMode = 9
        CardAtDisabled = 10
        GroupError = 11
        VoidCard = 12
        InvalidFacility = 13
        CardLimit = 14
        InvalidPIN = 15
        BadDailyCode = 16
        AccessToAntipassbackArea = 17
        AcessGranted = 34
        AccessNotGranted = 35
        HardAntipassbackError = 39
        SoftAntipassbackError = 40
        NotYetActive = 41
        CardExpired = 42
        TimeScheduleViolation = 43
        AccessDenied = 44
    End Enum
#End Region

#Region "Variables"
    ''' <summary>
    ''' One SignalR connection per API. StartSignalRSubscription creates them, and CloseSignalRConn
    ''' stops, disposes and clears them.
    ''' </summary>
    Private hubConnHR As HubConnection = Nothing
    Private hubConnMS As HubConnection = Nothing
    ''' <summary>
    ''' Hub proxies for the two connections. StopSignalRSubscription invokes "unsubscribe" on each
    ''' and sets it to Nothing.
    ''' </summary>
    Private EventSrvProxy As IHubProxy = Nothing
    Private EventSrvProxyMS As IHubProxy = Nothing
    ''' <summary>
    ''' Sent as a "clientUniqueId" header on authentication requests, HR data requests, picture
    ''' requests and the session-timeout request.
    ''' </summary>
    Private clientUniqueId As String = ""
    'setting variables
    Private m_sMSServer As String = "localhost"
    ''' <summary>
    ''' Defaults for the two server hosts. SetSettings overwrites them when the settings hold
    ''' hr_server_ip or ms_server_ip.
    ''' </summary>
    Private m_sHRServer As String = "localhost"
    ''' <summary>
    ''' Ports go into the base route as ":port". An empty value leaves the port out of the URL, and
    ''' the scheme's default port is used.
    ''' </summary>
    Private m_sHRPort As String = "8745"
    Private m_sMSPort As String = "8744"
    ''' <summary>
    ''' Credentials are serialized into the JSON body of a POST login. PostAPIData also sends them
    ''' as HTTP basic authentication.
    ''' </summary>
    Private m_sUsername As String = ""
    Private m_sPassword As String = ""
    ''' <summary>
    ''' True means certificate errors are accepted. SetSettings stores the inverse of the
    ''' "validate_ssl" setting.
    ''' </summary>
    Private m_bIgnoreSSLErrors As Boolean = False
    ''' <summary>
    ''' Current tokens, mirrored in My.Settings. APIAuthenticate writes both copies. The GET, DELETE
    ''' and array helpers read the My.Settings copy, while picture and timeout requests read the HR
    ''' field.
    ''' </summary>
    Private m_sHRAPIToken As String = ""
    Private m_sMSAPIToken As String = ""
    ''' <summary>
    ''' Declared as Object, so any value taken from the settings table is kept as given. It is
    ''' converted to a number where it is used in paging arithmetic and comparisons.
    ''' </summary>
    Private m_iPageSize As Object = 100
    ''' <summary>
    ''' RetrySoftwareEventConnection only reconnects while this is True, and StopWatchingTables sets
    ''' it to False.
    ''' </summary>
    Private m_bSoftwareEventsEnabled As Boolean = False
    ''' <summary>
    ''' When set, request routes, response bodies and received events are written to the debug log.
    ''' </summary>
    Private m_bOverlyVerboseAPIData As Boolean = False
    ''' <summary>
    ''' Controls whether UpdateTables runs UpdatePictures and whether ProcessEvents maps portraits
    ''' from live events.
    ''' </summary>
    Private m_bDownloadPictures As Boolean = True
    ''' <summary>
    ''' Gates every removal pass that runs after a sync.
    ''' </summary>
    Private m_bDeleteDataOnFullSync As Boolean = True
    'end setting variables
    Private m_getStatusLock As New Object
    Private m_db As cDb = Nothing
    ''' <summary>
    ''' StartWatchingTables fills these with the HR hub URL, the management hub URL and the HR hub
    ''' name; StartSignalRSubscription reads them.
    ''' </summary>
    Private msgUrl As String = ""
    Private msgUrlMS As String = ""
    Private msgHub As String = ""
    ''' <summary>
    ''' Renewal timers, created once by APILogin as soon as a session timeout is known.
    ''' </summary>
    Private tmr_HRAPISessionRenew As System.Threading.Timer = Nothing
    Private tmr_MSAPISessionRenew As System.Threading.Timer = Nothing
    ''' <summary>
    ''' Session lifetimes in seconds. The HR value comes from GetTimeoutData, and the management
    ''' value comes from the "SessionTimeout" field of the login response.
    ''' </summary>
    Private m_timeoutHRSession As Integer = 0
    Private m_timeoutMSSession As Integer = 0
    ''' <summary>
    ''' Query that returns one row per door not marked deleted, joined to its entry and exit readers
    ''' that have an external id, with the names of both zones looked up by subquery.
    ''' </summary>
    Private Const sSQLReadersXPE As String = "select r_exit.external_id as exitReader, r_exit.id as exitReaderId,r_exit.name as exitReaderName," & vbCrLf &
        "      r_entry.external_id as entryReader,r_entry.id as entryReaderId,r_entry.name as entryReaderName," & vbCrLf &
        "      d.id as doorId,d.zone_1_id,d.zone_2_id,(select name from zones where id = d.zone_1_id) as zone_1_name," & vbCrLf &
        "     (select name from zones where id = d.zone_2_id) as zone_2_name from doors d" & vbCrLf &
        "     left join readers r_entry on r_entry.id= d.external_entry_reader_id and r_entry.external_id is not null and r_entry.deleted_at is null" & vbCrLf &
        "     left join readers r_exit on d.external_exit_reader_id = r_exit.id and r_exit.external_id is not null and r_exit.deleted_at is null where d.deleted_at is null"
    ''' <summary>
    ''' Background thread created by RetrySoftwareEventConnection to run StartSignalRSubscription.
    ''' </summary>
    Private m_tReconnect As Thread = Nothing
    '-----Watch Table variables End
#End Region

#Region "Overrides"
    Public Overrides Function GetDataManagerType() As DATAMANAGER_TYPE
        Return DATAMANAGER_TYPE.SIPASS_INTEGRATED
    End Function
    ''' <summary>
    ''' Copies each recognised key from the settings table over the current value. Missing keys keep
    ''' what the field already holds, except pagesize, which falls back to 100.
    ''' </summary>
    Overrides Sub SetSettings(ByVal ht As Hashtable, ByVal dbConn As cDb)
        ' The base class stores the table and the connection before the plugin-specific keys are
        ' read.
        MyBase.SetSettings(ht, dbConn)
        If ht.Contains("hr_server_ip") Then
            m_sHRServer = ht.Item("hr_server_ip")
        End If
        If ht.Contains("ms_server_ip") Then
            m_sMSServer = ht.Item("ms_server_ip")
        End If
        If ht.Contains("hr_port") Then
            m_sHRPort = ht.Item("hr_port")
        End If
        If ht.Contains("ms_port") Then
            m_sMSPort = ht.Item("ms_port")
        End If
        If ht.Contains("userid") Then
            m_sUsername = ht.Item("userid")
        End If
        If ht.Contains("password") Then
            m_sPassword = ht.Item("password")
        End If
        If ht.Contains("clientUniqueId") Then
            clientUniqueId = ht.Item("clientUniqueId")
        End If
        If ht.Contains("validate_ssl") Then
            ' "validate_ssl" is inverted, so a True setting turns off the acceptance of
            ' certificate errors.
            m_bIgnoreSSLErrors = Not ht.Item("validate_ssl")
        End If
        If ht.Contains("pagesize") Then
            m_iPageSize = ht.Item("pagesize")
        Else
            m_iPageSize = 100
        End If
        If ht.Contains("download_pictures") Then
            m_bDownloadPictures = ht.Item("download_pictures")
        End If
        If ht.Contains("delete_data_on_full_sync") Then
            m_bDeleteDataOnFullSync = ht.Item("delete_data_on_full_sync")
        End If
        If ht.Contains("verbose_api_data") Then
            m_bOverlyVerboseAPIData = ht.Item("verbose_api_data")
        End If
        ' Tokens saved from an earlier run are restored, so the next call can try a renewal before
        ' logging in again.
        If Not String.IsNullOrEmpty(My.Settings.HRAPIToken) Then
            m_sHRAPIToken = My.Settings.HRAPIToken
        End If
        If Not String.IsNullOrEmpty(My.Settings.MSAPIToken) Then
            m_sMSAPIToken = My.Settings.MSAPIToken
        End If
    End Sub
    ''' <summary>
    ''' The form receives the current settings, the database connection and the HR token.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim frm As New frmSiPassIntegratedDataManager
        Return frm.ShowSiPassIntegratedDataSetup(m_htSettings, g_dbConn, m_sHRAPIToken)
    End Function
    ''' <summary>
    ''' Sync Activities
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function UpdateActivities(ByVal sender As Object) As Boolean
        ' Activity sync only logs and reports success, so the caller's schedule continues
        ' normally.
        RaiseLoggedEvent("Activity Sync Not Implemented:  " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)
        Return True 'Do nothing
    End Function
    ''' <summary>
    ''' Sync Partial Updates
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function UpdatePartialTables(ByVal sender As Object) As Boolean
        ' Partial sync. The management session is renewed first and the HR session only if that
        ' succeeds, and each table step runs only while all earlier steps succeeded.
        RaiseLoggedEvent("Partial Sync Update Begin:  " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)
        Dim bRet As Boolean = RenewMSSession()
        If bRet Then
            bRet = RenewHRSession()
            Dim lstMainUsers As New List(Of BaseData)
            Dim lstZones As New List(Of BaseData)
            Dim lstGroups As New List(Of BaseData)
            If bRet Then
                ' Zones come first. Groups, access points and time schedules are raised before
                ' UpdateGroupReaders, which reads their stored ids back from the database.
                bRet = UpdateZones(lstZones)
                If bRet Then
                    bRet = UpdateGroups(lstGroups)
                End If
                If bRet Then
                    ' The list passed here collects the doors built from access points, not users.
                    bRet = UpdateDoorsAndReaders(lstMainUsers)
                End If
                If bRet Then
                    bRet = UpdateTimezones()
                End If

                If bRet Then
                    ' Runs last because it maps group, reader and time schedule tokens through the
                    ' readers, groups and timezones tables written by the steps above.
                    bRet = UpdateGroupReaders()
                End If
                ' A failed step is logged, but the finish message is still written, and the False
                ' result goes back to the caller.
                If Not bRet Then
                    RaiseLoggedEvent("Partial Sync Update Failed:  " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)
                End If
                RaiseLoggedEvent("Partial Table Update Finish:  " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)
            Else
                RaiseLoggedEvent("Session Renewal Failed for HR API in Full Sync at :  " & Now.ToLongTimeString & " - Please restart API services", Logging.LOG_TYPE.ACTIONS)
            End If
        Else
            RaiseLoggedEvent("Session Renewal Failed for Management API in Full Sync at :  " & Now.ToLongTimeString & " - Please restart API services", Logging.LOG_TYPE.ACTIONS)
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Sync Tables
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function UpdateTables(ByVal sender As Object) As Boolean
        ' Full sync. After both sessions are renewed, it runs the whole partial sync, then users
        ' with badges and group memberships, then portraits when downloads are enabled.
        RaiseLoggedEvent("Full Table Update Begin:  " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)
        Dim bRet As Boolean = True
        bRet = RenewMSSession()
        If bRet Then
            bRet = RenewHRSession()
            Dim lstMainUsers As New List(Of BaseData)
            If bRet Then
                ' UpdatePartialTables renews both sessions a second time before it syncs zones,
                ' groups, doors, time schedules and group readers.
                bRet = UpdatePartialTables(sender)
                If bRet Then
                    ' Users run after the partial sync because MapGroupUsers resolves group ids
                    ' from the groups table that it fills.
                    bRet = UpdateUsersAndBadges(lstMainUsers)
                End If
                If bRet AndAlso m_bDownloadPictures Then
                    ' Portraits run after users because UpdatePictures reads each user's stored
                    ' portrait route from the users table.
                    bRet = UpdatePictures(lstMainUsers)
                End If
                RaiseLoggedEvent("Full Table Update Finish:  " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)
            Else
                RaiseLoggedEvent("Session Renewal Failed for HR API in Full Sync at :  " & Now.ToLongTimeString & " - Please restart API services", Logging.LOG_TYPE.ACTIONS)
            End If
        Else
            RaiseLoggedEvent("Session Renewal Failed for Management API in Full Sync at :  " & Now.ToLongTimeString & " - Please restart API services", Logging.LOG_TYPE.ACTIONS)
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Sync Occupancy
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function UpdateOccupancy(ByVal sender As Object) As Boolean
        ' Runs only when occupancy pulling is enabled and both sessions renew. It reports success
        ' to the caller even when the occupancy update fails, and the failure only reaches the
        ' log.
        RaiseLoggedEvent("Occupancy Update Begin:  " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)
        Dim sErr = ""
        If m_bPullOccupancy Then
            If RenewMSSession() Then
                If RenewHRSession() Then
                    If UpdateUsersOccupancy(sErr) Then
                        RaiseLoggedEvent("Successfully Updated XPE Occupancy: " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)
                    Else
                        RaiseLoggedEvent("Failed to Update XPE Occupancy: " & Now.ToLongTimeString, Logging.LOG_TYPE.ERROR)
                    End If
                Else
                    RaiseLoggedEvent("Session Renewal Failed for HR API in Full Sync at :  " & Now.ToLongTimeString & " - Please restart API services", Logging.LOG_TYPE.ACTIONS)
                End If
            Else
                RaiseLoggedEvent("Session Renewal Failed for Management API in Full Sync at :  " & Now.ToLongTimeString & " - Please restart API services", Logging.LOG_TYPE.ACTIONS)
            End If

        End If
        RaiseLoggedEvent("Occupancy Update Finish:  " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)
        Return True
    End Function
    ''' <summary>
    ''' Returns True when an access message must be skipped. That happens when it has no "CardId",
    ''' when a badge activity with the built external id exists, or when a row with the same badge
    ''' number and timestamp exists. Both lookups use the current UTC time from UtcNowForDBInsert,
    ''' not the message's EventDate. For example, card "1234", current ticks T and source "7" give
    ''' the external id "1234_T_7".
    ''' </summary>
    Private Function checkDuplicateMessage(ByVal message As JObject, ByVal conn As DbConnection) As Boolean
        Dim ts = modGeneral.NullToDate(message("EventDate"))
        Dim ts1 = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert
        Dim dt As DataTable
        Dim BadgeNo As String = message("CardId")
        Dim SourceId As String = message("SourceId")
        Dim bRet As Boolean = False

        ' A message without a card number counts as a duplicate, so ProcessMessage drops it
        ' without adding an activity.
        If String.IsNullOrEmpty(BadgeNo) Then
            bRet = True
        Else
            Dim Utcticks = NullToDate(ts1).Ticks
            Dim ExternalId As String = BadgeNo & "_" & Utcticks & "_" & SourceId
            ' Single quotes are doubled so the id can sit inside the SQL literal.
            Dim sSQL As String = "SELECT * FROM badge_activities WHERE deleted_at IS NULL AND external_id = '" & ExternalId.Replace("'", "''") & "'"
            ''Check in badge activties only
            Dim sErr As String = ""
            ' Runs on the caller's connection, so it sees the same database state as the rest of
            ' the message processing.
            dt = g_dbConn.GetDataTableBySQL(sSQL, conn, Nothing, sErr)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                ' duplicate record
                bRet = True
                RaiseLoggedEvent("SiPass Event Already Existing in badge_activities:  ", Logging.LOG_TYPE.ACTIONS)
            Else
                ' Case: 445
                Dim activityids As Integer = g_dbConn.ExecuteScalarQuery("SELECT id from badge_activities where badge_no='" & BadgeNo.Replace("'", "''") & "' AND timestamp='" & NullToDate(ts1).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF") & "'", "", conn, Nothing, "")
                If activityids > 0 Then
                    bRet = True
                End If

            End If
        End If

        Return bRet
    End Function
    ''' <summary>
    ''' Under the lock, the management session is checked first and the HR session second. An
    ''' existing token is renewed with a GET. If that renewal fails, the token is cleared in the
    ''' field and in My.Settings, and a POST login follows. Without a token, a POST login is made
    ''' directly.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = True
        SyncLock m_getStatusLock
            If String.IsNullOrEmpty(m_sMSAPIToken) Then
                'get the sipass token from db or from api if no token present
                bRet = APILogin(APIType.ManagementAPI, Method.POST, sErr)
                If bRet Then
                    sErr = ""
                End If
            Else
                ' Renew the session
                bRet = APILogin(APIType.ManagementAPI, Method.GET, sErr)
                If Not bRet Then
                    ' Session Expired Login Again
                    m_sMSAPIToken = ""
                    ' Both copies are cleared because APILogin reads the token from My.Settings.
                    ' An empty value sends it down the login branch.
                    My.Settings.MSAPIToken = ""
                    bRet = APILogin(APIType.ManagementAPI, Method.POST, sErr)
                End If
            End If

            If bRet AndAlso String.IsNullOrEmpty(m_sHRAPIToken) Then
                'get the sipass token from db or from api if no token present
                bRet = APILogin(APIType.HRAPI, Method.POST, sErr)
                If bRet Then
                    sErr = ""
                End If
            Else
                ' Renew the session
                bRet = APILogin(APIType.HRAPI, Method.GET, sErr)
                If Not bRet Then
                    ' Session Expired Login Again
                    m_sHRAPIToken = ""
                    My.Settings.HRAPIToken = ""
                    bRet = APILogin(APIType.HRAPI, Method.POST, sErr)
                End If
            End If
        End SyncLock
        Return bRet
    End Function

#End Region

#Region "API Functions"
    ''' <summary>
    ''' Renews the HR session with the current token, sent both in the query string and as the
    ''' Authorization header. For an HR GET, APIAuthenticate checks the response but does not
    ''' replace the stored token.
    ''' </summary>
    Private Function RenewHRSession() As Boolean
        Dim sErr As String = ""
        Return APIAuthenticate("/Authentication?token=" & m_sHRAPIToken, m_sHRAPIToken, Method.GET, APIType.HRAPI, sErr)
    End Function

    ''' <summary>
    ''' Renews the management session. On success APIAuthenticate replaces the management token with
    ''' the response body, so later requests use the renewed value.
    ''' </summary>
    Private Function RenewMSSession() As Boolean
        Dim sErr As String = ""
        Return APIAuthenticate("/Authentication/Renew", m_sMSAPIToken, Method.GET, APIType.ManagementAPI, sErr)
    End Function
    ''' <summary>
    ''' Logs in or renews, depending on whether My.Settings holds a token for the chosen API. A
    ''' login POST sends the credentials as JSON. A renewal GET sends the token as the Authorization
    ''' header, and if the renewal fails, the setting is cleared and the function calls itself,
    ''' which then logs in. It then creates the renewal timers once their timeouts are known.
    ''' </summary>
    Public Function APILogin(ByVal api As APIType, method As RestSharp.Method, ByVal sErr As String) As Boolean
        Dim bRet As Boolean = True
        Dim currenttoken As String = ""
        ' Serializes to {"username":...,"password":...}. This body is used only when the POST
        ' login branch is taken.
        Dim LoginBaseObj = New With {.username = m_sUsername, .password = m_sPassword}
        If api = APIType.HRAPI Then
            currenttoken = My.Settings.HRAPIToken
        Else
            currenttoken = My.Settings.MSAPIToken
        End If
        Dim sJson As String = Newtonsoft.Json.JsonConvert.SerializeObject(LoginBaseObj)

        Dim loginroute As String = ""
        Dim Renewroute As String = ""
        ' The management API has separate login and renew routes. The HR API uses
        ' "/Authentication" for both and tells them apart by the HTTP method.
        If api = APIType.ManagementAPI Then
            loginroute = "/Authentication/Login"
            Renewroute = "/Authentication/Renew"
        Else
            loginroute = "/Authentication"
            Renewroute = "/Authentication"
        End If

        If String.IsNullOrEmpty(currenttoken) Then
            bRet = APIAuthenticate(loginroute, sJson, Method.POST, api, sErr)
            If api = APIType.HRAPI Then
                ' An HR login also fetches the HR session timeout, which must be known before the
                ' timer block below can create the HR renewal timer.
                GetTimeoutData(APIType.HRAPI)
            End If
        Else
            bRet = APIAuthenticate(Renewroute, currenttoken, Method.GET, api, sErr)
            If Not bRet Then

                ' Session Expired Login Again
                If api = APIType.HRAPI Then
                    currenttoken = ""
                    My.Settings.HRAPIToken = ""
                Else
                    currenttoken = ""
                    My.Settings.MSAPIToken = ""
                End If
                ' The setting is now empty, so the nested call takes the login branch and does not
                ' recurse again.
                APILogin(api, method, sErr)
            End If

        End If
        ' The period is a third of the session timeout, in milliseconds. For a 1200-second timeout
        ' this gives 1200*1000/3 = 400000 ms, so the timer fires every 400 s. Each timer is
        ' created once, so a later change in the timeout does not reschedule it. A timeout of 0 or
        ' less never starts a timer.
        If tmr_HRAPISessionRenew Is Nothing AndAlso m_timeoutHRSession > 0 Then
            Dim timeinterval As Integer = m_timeoutHRSession * 1000 / 3

            tmr_HRAPISessionRenew = New System.Threading.Timer(Sub() RenewHRSession(), Nothing, timeinterval, timeinterval)

        End If
        If tmr_MSAPISessionRenew Is Nothing AndAlso m_timeoutMSSession > 0 Then
            Dim timeinterval As Integer = m_timeoutMSSession * 1000 / 3
            tmr_MSAPISessionRenew = New System.Threading.Timer(Sub() RenewMSSession(), Nothing, timeinterval, timeinterval)
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Returns the HR token held in the field, which can differ from the My.Settings copy until the
    ''' next login stores both.
    ''' </summary>
    Public Function GetToken() As String
        Return m_sHRAPIToken
    End Function
    ''' <summary>
    ''' Reads all anti-passback areas from the management API in one request and maps each to a
    ''' zone. After each record it raises the zone list collected so far, so earlier zones are
    ''' raised again. iPage only appears in log messages.
    ''' </summary>
    Private Function UpdateZones(ByRef lstZones As List(Of BaseData), Optional ByVal bPartial As Boolean = False) As Boolean
        Dim bRet As Boolean = True
        Dim sErr As String = ""
        Dim zoneJsonResponse As JObject
        'Get the sipass token from db or from api if no token present
        Dim iPage As Integer = 0
        Try
            ' Logs in to the management API first if no token is held; the request below uses the
            ' My.Settings token.
            If String.IsNullOrEmpty(m_sMSAPIToken) Then
                bRet = APILogin(APIType.ManagementAPI, Method.POST, sErr)
            End If

            If bRet Then
                zoneJsonResponse = GetAPIData("/Antipassbackareas", APIType.ManagementAPI)
                If Not zoneJsonResponse Is Nothing Then
                    ' When the response has no "ResourceList", Count throws. The Catch then logs
                    ' the failure and returns False.
                    Dim zoneRecords As JArray = zoneJsonResponse("ResourceList")
                    If zoneRecords.Count > 0 Then
                        Dim totalrecordcount As Integer = zoneRecords.Count
                        iPage += 1
                        For Each zoneRecord As JObject In zoneRecords
                            If Not zoneRecord Is Nothing Then
                                Dim zone As ZoneData = MapZones(zoneRecord)
                                If Not zone Is Nothing Then
                                    lstZones.Add(zone)
                                End If
                                If lstZones.Count > 0 Then
                                    RaiseZonesUpdated(lstZones)
                                End If
                            End If
                        Next
                    End If
                Else
                    RaiseLoggedEvent("Failed to Download Zones.  Size- " & m_iPageSize & " Offset- " & iPage, LOG_TYPE.ERROR)
                    bRet = False
                End If
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Failed to Download Zones.  Size- " & m_iPageSize & " Offset- " & iPage & " message- " & ex.Message, LOG_TYPE.ERROR)
            bRet = False
        End Try
        ' If not a partial sync then make sure that all the links and data are current 
        If bRet AndAlso Not bPartial AndAlso m_bDeleteDataOnFullSync Then
            Dim lstRemove As List(Of BaseData) = GetDeletedRecords("zones", lstZones, True, Nothing)
            If lstRemove.Count > 0 Then
                RaiseZonesRemoved(lstRemove)
            End If
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Builds users, badges and group memberships page by page from the HR cardholder list. For
    ''' each user it maps credentials to badges, its own access rules to memberships, and the
    ''' access-policy rules of its primary workgroup, which costs one extra request per user. Each
    ''' page is raised and then cleared, and only id and external id copies are kept for the removal
    ''' pass at the end.
    ''' </summary>
    Private Function UpdateUsersAndBadges(ByRef lstMainUsers As List(Of BaseData), Optional ByVal bPartial As Boolean = False) As Boolean
        Dim bRet As Boolean = True
        Dim responseUserJsonObject As JObject = Nothing
        Dim lstBadges As New List(Of BaseData)
        Dim lstGroupUsers As New List(Of BaseData)
        Dim htCompanies As New Hashtable
        Dim htGroups As New Hashtable
        Dim dbConn As DbConnection = Nothing
        Dim stindex As Integer = 0
        Dim totalcount As Integer = 0
        Dim iSize As Integer = CInt(m_iPageSize)
        ' Mappings are loaded on a short-lived connection. htGroups turns an access rule token
        ' into a stored group id in MapGroupUsers.
        Try
            dbConn = g_dbConn.CreateDbConnection()
            dbConn.Open()
            htCompanies = GetTableMappingsIntoHashTable("companies", "external_id", False, dbConn, Nothing)
            htGroups = GetTableMappingsIntoHashTable("groups", "external_id", False, dbConn, Nothing)
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get Company Mapping " & ex.Message, LOG_TYPE.ERROR)
        Finally
            If Not dbConn Is Nothing Then
                If dbConn.State <> Data.ConnectionState.Closed Then
                    dbConn.Close()
                    dbConn.Dispose()
                End If
                dbConn = Nothing
            End If
        End Try

        ''Fetch Users
        Try
            ' An unpaged query used only to read "TotalCount", which sizes the paging loop. A
            ' missing count becomes -1, and the loop is then skipped.
            Dim sEndpoint As String = "/Cardholders?searchString=&appId=Cardholders&fields=FirstName,LastName,EmployeeNumber,BaseCardNumber,PrimaryWorkgroupName,StartDate,EndDate,Status,LastUpdatedDateTime&filterExpression={ 'Identifier': '', 'LogicalOperator': 0, 'FilterExpressions': [ { 'Identifier': '', 'LogicalOperator': 0,  'IsNegated': false } ], 'ConditionExpressions': [ { 'FieldName': 'FirstName','Value': '', 'ConditionalOperator': 2 }, ], 'IsNegated': false,}"
            Dim tempresponse = GetAPIData(sEndpoint, APIType.HRAPI)
            If Not tempresponse Is Nothing Then
                totalcount = modGeneral.NullToInteger(tempresponse("TotalCount"), -1)
                RaiseLoggedEvent("TOTAL NO OF USERS FROM SIPASS : " & totalcount, LOG_TYPE.ACTIONS)
            End If
            ' Fetch the workgrouptokens
            Dim htworkgrouptoken As New Dictionary(Of String, Integer)
            ' Maps workgroup names to tokens, because cardholders only carry
            ' "PrimaryWorkgroupName" while workgroup details are requested by token.
            sEndpoint = "/Workgroups"
            Dim tempJsonResponse = GetAPIData(sEndpoint, APIType.HRAPI)
            If Not tempJsonResponse Is Nothing Then
                Dim workgroupRecords As JArray = tempJsonResponse("Records")
                If Not workgroupRecords Is Nothing Then
                    For Each workgroupRecord As JObject In workgroupRecords
                        Dim workgroupexternalid As String = modGeneral.NullToString(workgroupRecord("Name"), "")
                        Dim workgroupToken As UInteger = modGeneral.NullToInteger(workgroupRecord("Token"), -1)
                        ' When two workgroups share a name, the first token is kept.
                        If Not htworkgrouptoken.Keys.Contains(workgroupexternalid) Then
                            htworkgrouptoken.Add(workgroupexternalid, workgroupToken)
                        End If
                    Next
                End If

            End If
            Dim lstUsers1 As New List(Of BaseData)
            Dim lstBadges1 As New List(Of BaseData)
            Dim lstGroupUsers1 As New List(Of BaseData)
            Dim requestpaylod As JObject
            requestpaylod = New JObject
            requestpaylod.Add("FieldName", "LastName")
            requestpaylod.Add("Value", "")
            requestpaylod.Add("SortingOrder", 0)

            ' Paging size should not be greater than the total number 
            If totalcount < m_iPageSize Then
                iSize = totalcount
            End If
            ' endIndex is cumulative. With 250 users and page size 100 the requests are 0–100,
            ' 100–200 and 200–250. The remaining count then drops to -50 and the loop ends.
            While totalcount > 0
                ' The sorting object is rendered with JObject.ToString and embedded in the query.
                ' The credential and access-rule field lists choose which nested arrays each
                ' record carries.
                sEndpoint = "/Cardholders?searchString=&appId=Cardholders&fields=FirstName,LastName,EmployeeNumber,BaseCardNumber,PrimaryWorkgroupName,StartDate,EndDate,Status,LastUpdatedDateTime&sortingOrder=" + requestpaylod.ToString + "&filterExpression={ 'Identifier': '', 'LogicalOperator': 0, 'FilterExpressions': [ { 'Identifier': '', 'LogicalOperator': 0,  'IsNegated': false } ], 'ConditionExpressions': [ { 'FieldName': 'FirstName','Value': '', 'ConditionalOperator': 2 }, ], 'IsNegated': false,}&startIndex=" & stindex & "&endIndex=" & iSize & "&credentialFields=CardNumber,Pin,ProfileId,ProfileName,StartDate,EndDate,FacilityCode&accessRulesFields=ObjectToken,ObjectName,RuleToken,TimeScheduleToken,RuleType,ControlModeId,StartDate"
                'get all the users from the api
                responseUserJsonObject = GetAPIData(sEndpoint, APIType.HRAPI)
                If Not responseUserJsonObject Is Nothing Then
                    Dim userRecords As JArray = responseUserJsonObject("Records")
                    If Not userRecords Is Nothing AndAlso userRecords.Count > 0 Then
                        For Each userJsonObject As JObject In userRecords
                            Dim tempuser As BaseData = MapUser(userJsonObject)
                            If Not tempuser Is Nothing Then
                                lstUsers1.Add(tempuser)
                                Dim badgeRecords As JArray = userJsonObject("Credentials")
                                ' Defaults to Valid when the record has no "Status". A present but
                                ' null value becomes -1, and MapBadges then writes no member name
                                ' as the invalid text.
                                Dim status As CardholderStatus = CardholderStatus.Valid
                                If userJsonObject.ContainsKey("Status") Then
                                    status = modGeneral.NullToInteger(userJsonObject("Status"), -1)
                                End If
                                If badgeRecords.Count > 0 Then
                                    For Each tempBadgeData As JObject In badgeRecords
                                        Dim tempBadge As BadgeData = MapBadges(tempBadgeData, tempuser.external_id, status)
                                        If Not tempBadge Is Nothing Then
                                            lstBadges1.Add(tempBadge)
                                            ' Each badge is attached to its user as a dependency
                                            ' under "user_id", so it travels with the user record
                                            ' that owns it.
                                            tempuser.lstDependencies.Add(New BaseDataDependency("user_id", tempBadge, ""))
                                        End If
                                    Next
                                End If
                                Dim groupaccessrecords As JArray = userJsonObject("AccessRules")
                                If groupaccessrecords.Count > 0 Then
                                    For Each tempBadgeData As JObject In groupaccessrecords
                                        Dim tempgroupuser As GroupUserData = MapGroupUsers(tempBadgeData, tempuser.external_id, htGroups)
                                        If Not tempgroupuser Is Nothing Then
                                            lstGroupUsers1.Add(tempgroupuser)
                                            tempuser.lstDependencies.Add(New BaseDataDependency("user_id", tempgroupuser, ""))
                                        End If
                                    Next
                                End If
                                ' The dictionary indexer throws KeyNotFoundException for a
                                ' workgroup name that /Workgroups did not return, and the outer
                                ' Catch then stops the whole user sync with False.
                                Dim Workgroupname As String = userJsonObject("PrimaryWorkgroupName")

                                Dim tokenid As Integer = htworkgrouptoken(Workgroupname)

                                'Once we got the token id calling the workgroup API
                                If tokenid > 0 Then
                                    ' The workgroup's "AccessPolicyRules" are mapped exactly like
                                    ' the user's own rules. A rule present in both lists therefore
                                    ' yields the same external id twice.
                                    sEndpoint = "/Workgroups?Workgroupid=" + tokenid.ToString
                                    Dim workgroupJsontoken = GetAPIData(sEndpoint, APIType.HRAPI)
                                    If Not workgroupJsontoken Is Nothing Then
                                        Dim workgrouprulerecord As JArray = workgroupJsontoken("AccessPolicyRules")
                                        If workgrouprulerecord Is Nothing Then
                                        Else
                                            For Each workgrouprulerecordObj As JObject In workgrouprulerecord
                                                Dim tempgroupuser As GroupUserData = MapGroupUsers(workgrouprulerecordObj, tempuser.external_id, htGroups)
                                                If Not tempgroupuser Is Nothing Then
                                                    lstGroupUsers1.Add(tempgroupuser)
                                                    tempuser.lstDependencies.Add(New BaseDataDependency("user_id", tempgroupuser, ""))
                                                End If

                                            Next
                                        End If
                                    End If
                                End If

                            End If
                        Next
                        ' iSize is the cumulative end index, so this logs the running total
                        ' requested, not the size of this page.
                        RaiseLoggedEvent("TOTAL NO OF USERS FETCHED : " & iSize, LOG_TYPE.ACTIONS)
                        'Once all the records has been retrieved then update the flags
                        totalcount = totalcount - m_iPageSize
                        stindex = stindex + m_iPageSize
                        If totalcount < m_iPageSize Then
                            iSize = iSize + totalcount
                        Else
                            iSize = iSize + m_iPageSize
                        End If
                        ' Only id and external id are copied into the lists used for the removal
                        ' pass, and the full objects are raised once per page.
                        If lstUsers1.Count > 0 Then
                            For Each mBaseData As BaseData In lstUsers1
                                Dim basedata As BaseData = New BaseData
                                basedata.id = mBaseData.id
                                basedata.external_id = mBaseData.external_id
                                lstMainUsers.Add(basedata)
                            Next
                            RaiseUsersUpdated(lstUsers1, Nothing)
                            RaiseLoggedEvent("Users added : " & lstUsers1.Count, LOG_TYPE.ACTIONS)
                        End If
                        If lstBadges1.Count > 0 Then
                            For Each mBaseData As BaseData In lstBadges1
                                Dim badgedata As BaseData = New BaseData
                                badgedata.id = mBaseData.id
                                badgedata.external_id = mBaseData.external_id
                                lstBadges.Add(badgedata)
                            Next
                            RaiseBadgesUpdated(lstBadges1)
                            RaiseLoggedEvent("Badges added : " & lstBadges1.Count, LOG_TYPE.ACTIONS)
                        End If
                        If lstGroupUsers1.Count > 0 Then
                            For Each mBaseData As BaseData In lstGroupUsers1
                                Dim GroupUserdata As BaseData = New BaseData
                                GroupUserdata.id = mBaseData.id
                                GroupUserdata.external_id = mBaseData.external_id
                                lstGroupUsers.Add(GroupUserdata)
                            Next
                            RaiseGroupsUsersUpdated(lstGroupUsers1)
                            RaiseLoggedEvent("GroupsUsers added : " & lstGroupUsers1.Count, LOG_TYPE.ACTIONS)
                        End If
                        ' After update clear these items from the old lists
                        lstUsers1.Clear()
                        ' The page lists are cleared so the next page's raise contains only its
                        ' own records.
                        lstBadges1.Clear()
                        lstGroupUsers1.Clear()
                    Else
                        'no userinfo
                        RaiseLoggedEvent("userRecords is nothing or 0 from start index  : " & stindex, LOG_TYPE.ERROR)
                        ' An empty page ends the loop and marks the sync as failed, which also
                        ' skips the removal pass.
                        totalcount = 0
                        bRet = False
                    End If
                Else
                    RaiseLoggedEvent("userJsonResponse is nothing from start index  : " & stindex, LOG_TYPE.ERROR)
                    'no users update event
                    bRet = False
                End If
            End While


        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get Users Data " & ex.Message, LOG_TYPE.ERROR)
        End Try

        'clear out deleted records
        If bRet AndAlso m_bDeleteDataOnFullSync Then
            Dim lstRemoves As List(Of BaseData) = GetDeletedRecords("users", lstMainUsers, True, Nothing)
            If Not lstRemoves Is Nothing AndAlso lstRemoves.Count > 0 Then
                RaiseUsersRemoved(lstRemoves)
            End If

            Dim lstRemovesBadges As List(Of BaseData) = GetDeletedRecords("badges", lstBadges, True, Nothing)
            If Not lstRemovesBadges Is Nothing AndAlso lstRemovesBadges.Count > 0 Then
                RaiseBadgesRemoved(lstRemovesBadges)
            End If

            Dim lstRemovesgroupuser As List(Of BaseData) = GetDeletedRecords("groups_users", lstGroupUsers, True, Nothing)
            If Not lstRemovesgroupuser Is Nothing AndAlso lstRemovesgroupuser.Count > 0 Then
                RaiseGroupsUsersRemoved(lstRemovesgroupuser)
            End If
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Requests the portrait of every stored user whose external_data is not empty, using that
    ''' value as a route, and raises all pictures in one batch. The removal pass compares pictures
    ''' against the ones fetched this time.
    ''' </summary>
    Private Function UpdatePictures(ByRef lstMainUsers As List(Of BaseData), Optional ByVal bPartial As Boolean = False) As Boolean
        Dim bRet As Boolean = True
        Dim responsePictureJsonObject As Byte()
        Dim lstPictures As New List(Of BaseData)
        Dim dbConn As DbConnection = Nothing
        Dim dtMaps As DataTable = Nothing
        Try
            ' external_data holds the "Potrait" value that MapUser stored, which serves as the
            ' picture route.
            dbConn = g_dbConn.CreateDbConnection()
            dbConn.Open()
            Dim sqlQuery As String
            sqlQuery = "Select external_id, id, external_data FROM users WHERE ISNULL(external_data,'') <> '' "
            dtMaps = g_dbConn.GetDataTableBySQL(sqlQuery, dbConn)
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get user Mapping " & ex.Message, LOG_TYPE.ERROR)
        Finally
            If Not dbConn Is Nothing Then
                If dbConn.State <> Data.ConnectionState.Closed Then
                    dbConn.Close()
                    dbConn.Dispose()
                End If
                dbConn = Nothing
            End If
        End Try
        Try
            ' If the mapping query failed, dtMaps is Nothing. The loop then throws, and the Catch
            ' returns False.
            For Each dr As DataRow In dtMaps.Rows
                If Not dr("external_data") Is Nothing Then
                    Dim url = dr("external_data").ToString
                    ' Replace is case-sensitive and strips "api/V1" because the HR base route
                    ' already ends in "/api/v1/hr/". For example, "api/V1/abc" becomes "/abc".
                    url = url.Replace("api/V1", "")
                    ' GetPictureData authorizes with the HR token field, not the My.Settings copy.
                    responsePictureJsonObject = GetPictureData(url, APIType.HRAPI)
                    Dim picture As PictureData = MapPicture(responsePictureJsonObject, dr("id"), dr("external_id"))
                    If Not picture Is Nothing Then
                        lstPictures.Add(picture)
                    End If
                End If
            Next
            ' Pictures are raised after the loop as one list, unlike users, which are raised per
            ' page.
            If Not lstPictures Is Nothing AndAlso lstPictures.Count > 0 Then
                RaisePicturesUpdated(lstPictures)
                RaiseLoggedEvent("Pictures added : " & lstPictures.Count, LOG_TYPE.ACTIONS)
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get Picture Data " & ex.Message, LOG_TYPE.ERROR)
        End Try
        'clear out deleted records
        If bRet AndAlso Not bPartial AndAlso m_bDeleteDataOnFullSync Then
            Dim lstRemoves As List(Of BaseData) = GetDeletedRecords("pictures", lstPictures, True, Nothing)
            If Not lstRemoves Is Nothing AndAlso lstRemoves.Count > 0 Then
                RaisePicturesRemoved(lstRemoves)
            End If
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Reads access groups of type 0 in a single request. Whatever was mapped is raised even when
    ''' the request fails, but removals only run after a successful request.
    ''' </summary>
    Private Function UpdateGroups(ByRef lstGroups As List(Of BaseData)) As Boolean
        Dim bRet As Boolean = True
        Dim groupJsonResponse As JObject
        Dim groupRecords As JArray
        Try
            groupJsonResponse = GetAPIData("/AccessGroups?type=0", APIType.HRAPI)
            If Not groupJsonResponse Is Nothing Then
                groupRecords = groupJsonResponse("Records")
                If Not groupRecords Is Nothing AndAlso groupRecords.Count > 0 Then
                    For Each groupRecord As JObject In groupRecords
                        Dim group As GroupData = MapGroups(groupRecord)
                        If Not group Is Nothing Then
                            lstGroups.Add(group)
                        End If
                    Next
                End If
            Else
                bRet = False
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get AccessGroup Data " & ex.Message, LOG_TYPE.ERROR)
        End Try

        ' Raised regardless of bRet, so a partial result from an exception part-way through still
        ' reaches the data model.
        If lstGroups.Count > 0 Then
            RaiseGroupsUpdated(lstGroups)
        End If

        'clear out deleted records
        If bRet AndAlso m_bDeleteDataOnFullSync Then
            Dim lstRemoves As List(Of BaseData) = GetDeletedRecords("groups", lstGroups, True, Nothing)
            If Not lstRemoves Is Nothing AndAlso lstRemoves.Count > 0 Then
                RaiseGroupsRemoved(lstRemoves)
            End If
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Pages through HR access points. Each point becomes a reader and a door with the same "Token"
    ''' as external id, and the reader carries the door as a dependency under
    ''' "external_entry_reader_id". Paging works as in UpdateUsersAndBadges, with a cumulative
    ''' endIndex.
    ''' </summary>
    Private Function UpdateDoorsAndReaders(ByRef lstDoors As List(Of BaseData), Optional ByVal bPartial As Boolean = False) As Boolean
        Dim bRet As Boolean = True
        Dim lstReaders As New List(Of BaseData)
        Dim readerJsonObject As JObject
        Dim readerJsonResponse As JObject
        Dim readerRecords As JArray
        Dim totalcount As Integer = 0
        Dim iStart As Integer = 0
        Dim iSize As Integer = 0
        Dim lstReaders1 As New List(Of BaseData)
        Dim lstDoors1 As New List(Of BaseData)
        Try
            ' An unpaged request used only for "TotalCount". A missing or failed count leaves the
            ' loop unrun and bRet True.
            Dim sEndpoint As String = "/AccessPoints?SearchString="
            Dim tempJsonResponse = GetAPIData(sEndpoint, APIType.HRAPI)

            If Not tempJsonResponse Is Nothing Then
                totalcount = modGeneral.NullToInteger(tempJsonResponse("TotalCount"), -1)
            End If

            ' Logs in to the management API when no management token exists. Its result is not
            ' used.
            If String.IsNullOrEmpty(m_sMSAPIToken) Then
                APILogin(APIType.ManagementAPI, Method.POST, "")
            End If

            ' Paging size should not be greater than the total number 
            iSize = m_iPageSize
            ' A total smaller than one page makes the first request end at the total.
            If totalcount < m_iPageSize Then
                iSize = totalcount
            End If

            While totalcount > 0
                ' Fetch the reader data 
                readerJsonResponse = GetAPIData("/AccessPoints?startIndex=" & iStart & "&endIndex=" & iSize & "&searchstring=", APIType.HRAPI)
                If Not readerJsonResponse Is Nothing Then
                    bRet = True
                    readerRecords = readerJsonResponse("Records")
                    If readerRecords.Count > 0 Then
                        For Each readerJsonObject In readerRecords
                            If Not readerJsonObject Is Nothing Then
                                Dim reader As ReaderData = MapReaderData(readerJsonObject)
                                If Not reader Is Nothing Then
                                    lstReaders.Add(reader)
                                    ' MapDoorFromReader returns Nothing only for a Nothing object,
                                    ' which was already excluded, so every reader here gets a
                                    ' door.
                                    Dim door As DoorData = MapDoorFromReader(readerJsonObject)

                                    If Not door Is Nothing Then
                                        lstDoors.Add(door)
                                    End If
                                    reader.lstDependencies.Add(New BaseDataDependency("external_entry_reader_id", door, ""))
                                End If
                                ' After each record the complete lists so far are raised and
                                ' copied again, so lstReaders1 and lstDoors1 accumulate repeated
                                ' id pairs.
                                If lstReaders.Count > 0 Then
                                    For Each mBaseData As BaseData In lstReaders
                                        Dim basedata As BaseData = New BaseData
                                        basedata.id = mBaseData.id
                                        basedata.external_id = mBaseData.external_id
                                        lstReaders1.Add(basedata)
                                    Next
                                    RaiseReadersUpdated(lstReaders)
                                End If
                                If lstDoors.Count > 0 Then
                                    For Each mBaseData As BaseData In lstDoors
                                        Dim basedata As BaseData = New BaseData
                                        basedata.id = mBaseData.id
                                        basedata.external_id = mBaseData.external_id
                                        lstDoors1.Add(basedata)
                                    Next
                                    RaiseDoorsUpdated(lstDoors, New List(Of String)({"zone_1_id", "zone_2_id", "external_exit_reader_id"}))
                                End If
                            End If
                        Next
                        ' Advances one page. A remaining count below a page extends endIndex to
                        ' the total, as in the user paging.
                        totalcount = totalcount - m_iPageSize
                        iStart = iStart + m_iPageSize
                        If totalcount < m_iPageSize Then
                            iSize = iSize + totalcount
                        Else
                            iSize = iSize + m_iPageSize
                        End If
                    Else
                        ' An empty page ends the loop but leaves bRet unchanged.
                        totalcount = 0
                    End If
                Else
                    RaiseLoggedEvent("Failed to Download Readers.  Size- " & m_iPageSize & " startindex- " & iStart, LOG_TYPE.ERROR)
                    bRet = False
                End If

            End While
        Catch ex As Exception
            RaiseLoggedEvent("Failed to Download Readers.  Size- " & m_iPageSize & " startindex- " & iStart & " message- " & ex.Message, LOG_TYPE.ERROR)
            bRet = False
        End Try

        ' If not a partial sync then make sure that all the links and data are current 
        If bRet AndAlso m_bDeleteDataOnFullSync Then
            ' Readers and doors that GetDeletedRecords returns against the collected ids are
            ' raised as removals. bPartial is not consulted here.
            Dim lstRemoves As List(Of BaseData) = GetDeletedRecords("readers", lstReaders1, True, Nothing)
            If lstRemoves.Count > 0 Then
                RaiseReadersRemoved(lstRemoves)
            End If

            lstRemoves = GetDeletedRecords("doors", lstDoors1, True, Nothing)
            If lstRemoves.Count > 0 Then
                RaiseDoorsRemoved(lstRemoves)
            End If
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' For each stored group, reads its access levels from the HR API. For each level it reads the
    ''' level detail, which holds a time schedule token and access rules, and keeps rules of type
    ''' AccessPoint as group-reader links. This costs one request per group plus one per access
    ''' level.
    ''' </summary>
    Private Function UpdateGroupReaders() As Boolean
        Dim bRet As Boolean = True
        Dim htGroupstoken As New Hashtable
        Dim htreaderstoken As New Hashtable
        Dim httimezonestoken As New Hashtable
        Dim lstGroupReaders As New List(Of BaseData)
        Dim dbConn As DbConnection = Nothing

        Try
            ' Readers, groups and timezones are loaded as external id to id tables. Lookups below
            ' add GetExternalIDPrefix, and route building removes it with RemoveDMPrefix.
            dbConn = g_dbConn.CreateDbConnection
            dbConn.Open()

            'Fetch all readers from xpe
            htreaderstoken = GetTableMappingsIntoHashTable("readers", "external_id", False, dbConn, Nothing)

            'Fetch all groups from Xpe
            htGroupstoken = GetTableMappingsIntoHashTable("groups", "external_id", False, dbConn, Nothing)

            'Fetch all timezones from Xpe
            httimezonestoken = GetTableMappingsIntoHashTable("timezones", "external_id", False, dbConn, Nothing)

        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get readers and groups Mapping from XPE " & ex.Message, LOG_TYPE.ERROR)

        Finally
            If Not dbConn Is Nothing Then
                If dbConn.State <> Data.ConnectionState.Closed Then
                    dbConn.Close()
                    dbConn.Dispose()

                End If
                dbConn = Nothing
            End If
        End Try

        Try
            ' Loop through each group from XPE
            For Each mapping As DictionaryEntry In htGroupstoken
                ' The route takes the group token without the data-manager prefix, while the
                ' prefixed key is kept as the group part of each link's external id.
                Dim response As JArray = Nothing
                ' Get the Accessgroup level from API for each group from XPE
                response = GetAPIDataAsArray("/AccessGroupAccessLevels/" & RemoveDMPrefix(mapping.Key.ToString), APIType.HRAPI, 0, 0)
                ' A failed or empty level list skips the group without failing the sync.
                If Not response Is Nothing AndAlso Not response Is Nothing AndAlso response.Count > 0 Then
                    For Each grouprecord As JObject In response
                        'as groupreadermodal only has  readerid and groupid and timezoneid fields,we are using the accesslevel api to get the timezoneid
                        Dim accesslevelresponse As JObject = Nothing
                        ' A Nothing response here throws on the next line, and the Catch ends the
                        ' loop for all remaining groups and returns False.
                        accesslevelresponse = GetAPIData("/AccessLevels/" & grouprecord("Id").ToString, APIType.HRAPI)
                        ' An unknown schedule token yields Nothing from the table, and CInt turns
                        ' that into 0.
                        Dim timezoneid As Integer = CInt(httimezonestoken(GetExternalIDPrefix() & accesslevelresponse("TimeScheduleToken").ToString))
                        Dim readerrecords As JArray = accesslevelresponse("AccessRule")
                        If Not readerrecords Is Nothing AndAlso readerrecords.Count > 0 Then
                            For Each readerrecord As JObject In readerrecords
                                'Map the groupreader
                                Dim tempgroupreader As GroupReaderData = MapGroupReaders(readerrecord, mapping.Key.ToString, CInt(mapping.Value.ToString), htreaderstoken, timezoneid)
                                ' Rules that are not of type AccessPoint come back as Nothing and
                                ' are left out.
                                If Not tempgroupreader Is Nothing Then
                                    lstGroupReaders.Add(tempgroupreader)
                                End If
                            Next
                        End If
                    Next
                End If

            Next
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get readergroups from API " & ex.Message, LOG_TYPE.ERROR)
        End Try

        ' Raised even after an exception, with whatever was collected.
        If lstGroupReaders.Count > 0 Then
            RaiseGroupsReadersUpdated(lstGroupReaders)
        End If

        'clear out deleted records
        If bRet AndAlso m_bDeleteDataOnFullSync Then
            ' Stored group readers that GetDeletedRecords returns against this run's links are
            ' raised as removals.
            Dim lstRemoves As List(Of BaseData) = GetDeletedRecords("groups_readers", lstGroupReaders, True, Nothing)
            If Not lstRemoves Is Nothing AndAlso lstRemoves.Count > 0 AndAlso m_bDeleteDataOnFullSync Then
                RaiseGroupsReadersRemoved(lstRemoves)
            End If
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Reads all time schedules in one array request. Only a failed request, which returns Nothing,
    ''' sets the result to False. A successful empty array still runs the removal pass with an empty
    ''' list.
    ''' </summary>
    Private Function UpdateTimezones() As Boolean
        Dim bRet As Boolean = True
        Dim lstTimezones As New List(Of BaseData)
        Dim lsttimezonesvalues As JArray = Nothing
        ' JSON that is not an array makes JArray.Parse throw out of this method to the caller.
        lsttimezonesvalues = GetAPIDataAsArray("/TimeSchedules", APIType.HRAPI, 0, 0)
        If Not lsttimezonesvalues Is Nothing AndAlso lsttimezonesvalues.Count > 0 Then
            For Each timezonerecord As JObject In lsttimezonesvalues
                Dim timezone As TimezoneData = MapTimezones(timezonerecord)
                If Not timezone Is Nothing Then
                    lstTimezones.Add(timezone)
                End If
            Next
        ElseIf lsttimezonesvalues Is Nothing Then
            ' A failed request skips the removal pass, so stored time schedules survive an outage.
            bRet = False
        End If
        If lstTimezones.Count > 0 Then
            RaiseTimezonesUpdated(lstTimezones)
        End If
        'clear out deleted records
        If bRet AndAlso m_bDeleteDataOnFullSync Then
            Dim lstRemoves As List(Of BaseData) = GetDeletedRecords("timezones", lstTimezones, True, Nothing)
            If Not lstRemoves Is Nothing AndAlso lstRemoves.Count > 0 AndAlso m_bDeleteDataOnFullSync Then
                RaiseTimezonesRemoved(lstRemoves)
            End If
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Loads readers and zones keyed by name and users keyed by external id. It then asks the HR
    ''' API for each user's trace details and maps the last reader and anti-passback zone. Results
    ''' are raised in batches, and an error for one user is logged without stopping the loop.
    ''' </summary>
    Private Function UpdateUsersOccupancy(ByRef sErr As String) As Boolean
        Dim bRet = True
        Dim htZoneExternal As New Hashtable
        Dim htReadersExternal As New Hashtable
        Dim htUsersExternal As New Hashtable
        Dim dbConn As DbConnection = Nothing
        Try
            dbConn = g_dbConn.CreateDbConnection()
            dbConn.Open()
            ' Readers and zones are keyed by name because trace details report names, not tokens.
            htReadersExternal = GetTableMappingsIntoHashTable("readers", "name", False, dbConn, Nothing)
            htZoneExternal = GetTableMappingsIntoHashTable("zones", "name", False, dbConn, Nothing)
            htUsersExternal = GetTableMappingsIntoHashTable("users", "external_id", False, dbConn, Nothing)
        Catch ex As Exception
            sErr = ex.Message
            bRet = False
        Finally
            If Not dbConn Is Nothing Then
                If dbConn.State <> Data.ConnectionState.Closed Then
                    dbConn.Close()
                    dbConn.Dispose()
                End If
                dbConn = Nothing
            End If
        End Try

        ' Get counts for batches and lists
        Dim iUserCount As Integer = htUsersExternal.Count
        ' The batch size is the user count capped at 500, so 1200 users are raised after users 500
        ' and 1000, and the last 200 after the loop.
        Dim iBatchSize As Integer = 500
        If iBatchSize > iUserCount Then
            iBatchSize = iUserCount
        End If
        Dim lstUserLastZones As New List(Of BaseData)
        Dim iCount As Integer = 0
        'Loop thru each user and update occupancy
        For Each user As DictionaryEntry In htUsersExternal
            ' The counter rises for every user, even one that yields no zone, so batches count
            ' users rather than mapped results.
            iCount = iCount + 1
            Try
                If Not String.IsNullOrEmpty(CStr(user.Key)) Then
                    ' The prefix is removed because the HR API expects the bare cardholder token.
                    Dim strAPI = "/Cardholders?id=" & RemoveDMPrefix(CStr(user.Key))
                    Dim temp = GetAPIData(strAPI, APIType.HRAPI)
                    ' Any user with trace details sets the result back to True, even after an
                    ' earlier mapping failure.
                    If Not temp Is Nothing AndAlso temp.ContainsKey("TraceDetails") Then
                        bRet = True
                        Dim traceData As JObject = temp("TraceDetails")
                        If Not traceData Is Nothing AndAlso traceData.HasValues Then
                            ' The user's key is passed as the external id and the mapped value as
                            ' the user id.
                            Dim userlastzone As UserLastZoneData = MapUserLastZone(traceData, htReadersExternal, htZoneExternal, CStr(user.Key), CStr(user.Value))
                            If Not userlastzone Is Nothing Then lstUserLastZones.Add(userlastzone)
                        End If
                    Else
                        DatabaseLogger.AddToDatabaseLog("Trace Details missing for user : " & user.Key, LOG_TYPE.ERROR)
                    End If
                End If
                ' A batch is raised only when it holds more than one result. Otherwise the counter
                ' keeps growing, and the next user that brings the list to two triggers the raise.
                If iCount > (iBatchSize - 1) AndAlso lstUserLastZones.Count > 1 Then
                    RaiseUsersLastZoneUpdated(lstUserLastZones, False)
                    lstUserLastZones.Clear()
                    iCount = 0
                    bRet = True
                End If
            Catch ex As Exception
                DatabaseLogger.AddToDatabaseLog("Error in fetching Occupancy for user : " & user.Key & " : " & ex.Message, LOG_TYPE.ERROR)
            End Try
        Next
        ' Whatever remains after the last full batch is raised here, including a single result.
        If lstUserLastZones.Count > 0 Then
            RaiseUsersLastZoneUpdated(lstUserLastZones, False)
        End If
        Return bRet
    End Function
#End Region

#Region "API MAPING"
    ''' <summary>
    ''' Maps a cardholder record to UserData using "Token" as external id. The portrait route goes
    ''' into external_data and the primary workgroup name into external_data_2. Dates are written
    ''' with up to seven fractional digits, and the visitor flag comes from the "Attributes" object.
    ''' </summary>
    Private Function MapUser(ByVal userJsonObject As JObject) As BaseData
        Dim u As UserData = New UserData
        Dim starttime As DateTime, endtime As DateTime
        If Not userJsonObject Is Nothing Then
            'mapped
            u.first_name = userJsonObject("FirstName")
            u.last_name = userJsonObject("LastName")
            u.employee_no = userJsonObject("EmployeeNumber")

            'tobemapped
            u.external_id = userJsonObject("Token")
            ' The key is spelled "Potrait" here, and UpdatePictures later uses whatever this field
            ' holds as the picture route.
            u.external_data = userJsonObject("Potrait")
            u.external_data_2 = userJsonObject("PrimaryWorkgroupName")
            Dim status As Integer = userJsonObject("Status")
            ' An absent or empty StartDate leaves start_date at its default.
            If userJsonObject.ContainsKey("StartDate") AndAlso Not String.IsNullOrEmpty(userJsonObject("StartDate").ToString()) Then
                starttime = modGeneral.NullToDate(userJsonObject("StartDate"))
                u.start_date = starttime.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
            End If

            If userJsonObject.ContainsKey("EndDate") AndAlso Not String.IsNullOrEmpty(userJsonObject("EndDate").ToString()) Then
                'mapped
                endtime = modGeneral.NullToDate(userJsonObject("EndDate"))
                u.end_date = endtime.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
                ' The formatted string is converted back to a date for the comparison. The active
                ' flag is set only when an EndDate exists.
                If u.end_date < DateTime.Now Then
                    u.active = False
                Else
                    u.active = True
                End If
            End If

            ' Only a "Visitor" key inside "Attributes" changes is_visitor, and any other attribute
            ' is ignored.
            If userJsonObject.ContainsKey("Attributes") AndAlso Not userJsonObject("Attributes") Is Nothing Then
                Dim values As JObject = userJsonObject("Attributes")
                If values.ContainsKey("Visitor") Then
                    u.is_visitor = modGeneral.NullToBoolean(values("Visitor"))
                End If
            End If

            Return u
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Maps one credential into a badge whose external id joins the user token and card number, so
    ''' token "T1" with card "1234" gives "T1_1234". The invalid text comes from the cardholder
    ''' status, and an expiry in the past overrides it.
    ''' </summary>
    Private Function MapBadges(ByVal badgeJsonObject As JObject, ByVal userId As String, ByVal status As CardholderStatus) As BaseData
        Dim badgeData As New BadgeData
        If Not badgeJsonObject Is Nothing Then
            badgeData.badge_no = badgeJsonObject("CardNumber")
            badgeData.activation_date = badgeJsonObject("StartDate")
            badgeData.expiration_date = badgeJsonObject("EndDate")
            ' ProcessEvents builds credential removals as employee id plus card number, so those
            ' match only when the employee id equals the token used here.
            badgeData.external_id = userId & "_" & badgeJsonObject("CardNumber").ToString()
            ' Valid and None leave the badge valid with an empty invalid text.
            If status <> CardholderStatus.Valid AndAlso status <> CardholderStatus.None Then
                badgeData.invalid = System.Enum.GetName(GetType(CardholderStatus), status)
            Else
                badgeData.invalid = ""
            End If
            ' An expired credential gets the expiry text even when the cardholder status had
            ' already set another reason.
            If badgeData.expiration_date < DateTime.Now Then
                badgeData.invalid = "EXPIRATION DATE EXCEEDED: " & modGeneral.NullToDate(badgeJsonObject("EndDate")).ToShortDateString
            End If
            Return badgeData
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Builds a picture only from a non-empty byte array. A Nothing or empty download gives
    ''' Nothing, so UpdatePictures leaves that user out.
    ''' </summary>
    Private Function MapPicture(ByVal pictureBytes As Byte(), ByVal userId As String, userExternalId As String) As BaseData
        Dim pictureData As New PictureData
        If pictureBytes IsNot Nothing AndAlso pictureBytes.Count > 0 Then
            pictureData.user_id = userId
            pictureData.picture = pictureBytes
            pictureData.external_id = userExternalId
            Return pictureData
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Uses "Token" as external id and stores the group "Type" in external_data.
    ''' </summary>
    Private Function MapGroups(ByVal groupJsonObject As JObject) As BaseData
        Dim g As New GroupData
        If Not groupJsonObject Is Nothing Then
            'mapped
            g.name = groupJsonObject("Name")
            g.external_id = groupJsonObject("Token")
            g.external_data = groupJsonObject("Type")
            Return g
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' A reader uses the access point "Token" as external id and its "Name" unchanged.
    ''' </summary>
    Public Function MapReaderData(ByVal jsonObject As JObject) As ReaderData
        Dim readerData As New ReaderData
        If Not jsonObject Is Nothing Then
            'mapped
            Dim id As String = jsonObject("Token")
            Dim nametext As String = jsonObject("Name")
            readerData.external_id = id
            readerData.name = nametext
            Return readerData
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The door shares the reader's external id, and its name gets a "dr_" prefix, so point "Main"
    ''' gives door "dr_Main".
    ''' </summary>
    Public Function MapDoorFromReader(ByVal jsonObject As JObject) As DoorData
        Dim doorData As New DoorData
        If Not jsonObject Is Nothing Then
            'mapped
            Dim id As String = jsonObject("Token")
            Dim nametext As String = jsonObject("Name")
            doorData.external_id = id
            doorData.name = "dr_" & nametext
            Return doorData
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' The zone "Mode" goes into external_data; "Token" is the external id.
    ''' </summary>
    Private Function MapZones(ByVal zoneJsonObject As JObject) As BaseData
        Dim z As ZoneData = New ZoneData
        If Not zoneJsonObject Is Nothing Then
            'mapped
            z.name = zoneJsonObject("Name")
            z.external_id = zoneJsonObject("Token")
            z.external_data = zoneJsonObject("Mode")
            Return z
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Same shape as MapGroups: "Token" is the external id and "Type" goes into external_data.
    ''' </summary>
    Private Function MapTimezones(ByVal tzJsonObject As JObject) As BaseData
        Dim tz As TimezoneData = New TimezoneData
        If Not tzJsonObject Is Nothing Then
            'mapped
            tz.name = tzJsonObject("Name")
            tz.external_id = tzJsonObject("Token")
            tz.external_data = tzJsonObject("Type")
            Return tz
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Builds a membership whose external id is the user token plus "_" plus the rule's
    ''' "RuleToken". The group id is found through the prefixed token in htGroups.
    ''' </summary>
    Private Function MapGroupUsers(ByVal groupUserJsonObject As JObject, ByVal userExternalId As String, ByVal htGroups As Hashtable) As BaseData
        Dim groupUser As New GroupUserData
        ' groupUser was just created, so this branch always runs.
        If Not groupUser Is Nothing Then
            Dim groupToken As String = groupUserJsonObject("RuleToken").ToString
            groupUser.external_id = userExternalId & "_" & modGeneral.NullToString(groupUserJsonObject("RuleToken"), "")
            ' A token with no stored group gives Nothing, which CType turns into group id 0.
            groupUser.group_id = CType(htGroups(GetExternalIDPrefix() & groupToken), Integer)
            Return groupUser
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Keeps only rules of type AccessPoint (value 2). The external id joins the already prefixed
    ''' group external id with the reader token, and the reader id comes from the prefixed token.
    ''' </summary>
    Private Function MapGroupReaders(ByVal readerJsonObject As JObject, ByVal groupExternalId As String, ByVal groupid As Integer, ByVal htreader As Hashtable, ByVal timezoneid As Integer) As BaseData
        Dim groupReader As New GroupReaderData
        If Not readerJsonObject Is Nothing Then
            Dim ruletype As Integer = modGeneral.NullToInteger(readerJsonObject("RuleType"), -1)
            If ruletype = AccessRuleType.AccessPoint Then
                Dim readerToken As String = modGeneral.NullToString(readerJsonObject("ObjectToken"), "")
                groupReader.external_id = groupExternalId & "_" & readerToken
                groupReader.group_id = groupid
                groupReader.timezone_id = timezoneid
                ' An unknown reader token gives reader id 0.
                groupReader.reader_id = CType(htreader(GetExternalIDPrefix() & readerToken), Integer)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
        Return groupReader
    End Function

    ''' <summary>
    ''' Fills the user's last reader and current zone by name, then uses "CardLastUsed" for both
    ''' timestamps. A reader or zone name missing from the tables leaves that id unset.
    ''' </summary>
    Public Function MapUserLastZone(ByVal jsonObject As JObject, ByVal htReaders As Hashtable, ByVal htZone As Hashtable, ByVal userExternalId As String, ByVal userId As String) As UserLastZoneData
        Dim userLastzone As New UserLastZoneData
        If Not jsonObject Is Nothing AndAlso Not String.IsNullOrEmpty(userExternalId) Then
            'tobemapped
            userLastzone.external_id = userExternalId
            ' Both "LastApbLocation" and "PointName" must be present before either the reader or
            ' the zone is looked up.
            If jsonObject.ContainsKey("LastApbLocation") AndAlso jsonObject.ContainsKey("PointName") Then
                Dim lastseenApb As String = jsonObject("LastApbLocation")
                Dim lastseenReader As String = jsonObject("PointName")
                If Not htReaders Is Nothing AndAlso htReaders.ContainsKey(lastseenReader) Then
                    userLastzone.last_seen_reader_id = CInt(htReaders.Item(lastseenReader))
                End If
                If Not htZone Is Nothing AndAlso htZone.ContainsKey(lastseenApb) Then
                    userLastzone.current_zone_id = CInt(htZone.Item(lastseenApb))
                End If
            End If
            Dim time As New DateTime
            ' The text must match "d-M-yyyy HH:mm:ss" exactly. An empty or different value throws
            ' FormatException, which UpdateUsersOccupancy logs for that user.
            time = DateTime.ParseExact(modGeneral.NullToString(jsonObject("CardLastUsed"), ""), "d-M-yyyy HH:mm:ss", Nothing)
            ' ParseExact gives an unspecified kind, which ToUniversalTime treats as local time.
            time = time.ToUniversalTime
            userLastzone.last_seen_timestamp = time
            userLastzone.current_zone_timestamp = time
            Return userLastzone
        Else
            Return Nothing
        End If
    End Function

#End Region

#Region "API Request Functions"

    ''' <summary>
    ''' Used as the RestSharp certificate callback only when errors are ignored. At that point the
    ''' flag is True, so every certificate is accepted.
    ''' </summary>
    Public Function IgnoreSSL() As Boolean
        Return m_bIgnoreSSLErrors
    End Function
    Private Function BuildBaseAPIRoute(ByVal api As APIType) As String
        If api = APIType.HRAPI Then
            Return "https://" & m_sHRServer & IIf(String.IsNullOrEmpty(m_sHRPort), "", ":" & m_sHRPort) & "/api/v1/hr/"
        ElseIf api = APIType.ManagementAPI Then
            Return "https://" & m_sMSServer & IIf(String.IsNullOrEmpty(m_sMSPort), "", ":" & m_sMSPort) & "/api/management/v1/"
        End If
    End Function
    ''' <summary>
    ''' A new client is built for every request, and certificate errors are accepted per client when
    ''' the setting asks for it.
    ''' </summary>
    Private Function BuildRestClient(ByVal api As APIType) As IRestClient
        Dim client As New RestClient(BuildBaseAPIRoute(api))
        If m_bIgnoreSSLErrors Then
            client.RemoteCertificateValidationCallback = AddressOf IgnoreSSL
        End If
        Return client
    End Function
    ''' <summary>
    ''' Installed process-wide on ServicePointManager by StartSignalRSubscription, so it affects
    ''' every HTTPS connection in the process, not just SignalR.
    ''' </summary>
    Private Function AcceptAllCertifications(ByVal sender As Object, ByVal certification As Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As Net.Security.SslPolicyErrors) As Boolean
        Return True '' whatever happened just accept it
    End Function

    ''' <summary>
    ''' Authenticates to the SiPass system to retrieve the API Token.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function APIAuthenticate(ByVal sAPIRoute As String, sParam As String, sMethod As Method, ByVal api As APIType, ByRef sErr As String) As Boolean
        ' POST sends sParam as a JSON body for a login, and GET sends it as the Authorization
        ' header for a renewal. On success, a management renewal replaces the token with the
        ' quoted response body, and a login stores the token text before the first colon in the
        ' field and My.Settings. A failure builds sErr from the status, body, base URL and error
        ' details, logs it and returns False.
        Dim bRet As Boolean = True
        RaiseLoggedEvent("sAPIPostRoute: " & sAPIRoute, Logging.LOG_TYPE.DEBUG)

        Dim timer = New Stopwatch
        timer.Start()
        Dim restClient As RestClient = BuildRestClient(api)
        ' Redirects are not followed for authentication, while the data helpers follow them.
        restClient.FollowRedirects = False
        Dim request As IRestRequest

        request = New RestRequest(sAPIRoute)
        If sMethod.Equals(Method.POST) Then
            request.Method = Method.POST
            request.AddJsonBody(sParam)
            If m_bOverlyVerboseAPIData Then RaiseLoggedEvent("Request for new login at " & Now & " : " & sAPIRoute, LOG_TYPE.DEBUG)
        Else
            If m_bOverlyVerboseAPIData Then RaiseLoggedEvent("Request for session renewal at " & Now & ": " & sAPIRoute, LOG_TYPE.DEBUG)
            request.Method = Method.GET
            ' For renewals the token itself is the Authorization header, with no scheme prefix.
            request.AddHeader("Authorization", sParam)
        End If
        request.AddHeader("clientUniqueId", clientUniqueId)
        request.AddHeader("Content-Type", "Application/json")
        request.AddHeader("Accept-Language", "English")

        If m_bOverlyVerboseAPIData Then RaiseLoggedEvent("API Query for " & sAPIRoute, LOG_TYPE.DEBUG)
        Dim response As IRestResponse = restClient.Execute(request)
        If response.IsSuccessful Then
            If m_bOverlyVerboseAPIData Then RaiseLoggedEvent("Response for session renewal at " & Now & ": " & response.Content, LOG_TYPE.DEBUG)
            bRet = True
            ' Management renewal returns the token as a quoted string rather than JSON, so the
            ' quotes are trimmed. For "\"abc\"" the stored token is abc.
            If sMethod = Method.GET AndAlso api = APIType.ManagementAPI Then
                'Management API Renewal sends back data in different fomrat
                m_sMSAPIToken = response.Content
                m_sMSAPIToken = m_sMSAPIToken.Trim(""""c)
                My.Settings.MSAPIToken = m_sMSAPIToken
            Else
                ' A body that is not JSON, or that lacks the token field, throws out of this
                ' method to the caller.
                Dim loginsessiondata As JObject = JObject.Parse(response.Content)
                Dim tokenname As String = ""
                If api = APIType.HRAPI Then
                    tokenname = "Token"
                Else
                    tokenname = "AuthenticationToken"
                End If
                If Not loginsessiondata Is Nothing AndAlso Not String.IsNullOrEmpty(loginsessiondata(tokenname).ToString()) Then
                    If sMethod = Method.POST Then
                        ' A new login
                        If api = APIType.HRAPI Then
                            ' Only the part before the first colon is kept, so "abc:123" stores
                            ' "abc".
                            My.Settings.HRAPIToken = CStr(loginsessiondata(tokenname).ToString()).Split(":"c)(0)
                            m_sHRAPIToken = My.Settings.HRAPIToken
                        ElseIf api = APIType.ManagementAPI Then
                            My.Settings.MSAPIToken = CStr(loginsessiondata(tokenname).ToString()).Split(":"c)(0)
                            m_sMSAPIToken = My.Settings.MSAPIToken
                            ' Only the management login response supplies the session timeout. The
                            ' HR timeout comes from GetTimeoutData.
                            m_timeoutMSSession = modGeneral.NullToInteger(loginsessiondata("SessionTimeout"))
                        End If

                    End If
                End If
            End If
        Else
            ' sErr is ByRef, so the caller receives the message that is also logged here.
            bRet = False
            sErr = "Error Posting API Data at " & Now & ": " & response.StatusDescription & " : " & response.Content & " : " & restClient.BaseUrl.ToString
            If response.ErrorMessage IsNot Nothing Then
                sErr = sErr & vbCrLf & response.ErrorMessage
            End If
            If response.ErrorException IsNot Nothing Then
                sErr = sErr & vbCrLf & GetExceptionText(response.ErrorException, 25)
            End If
            RaiseLoggedEvent(sErr, Logging.LOG_TYPE.ERROR)
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' GETs a route and parses the body as a JSON array. It returns Nothing on an unsuccessful
    ''' response, and a body that is not an array throws to the caller.
    ''' </summary>
    Private Function GetAPIDataAsArray(sAPIRoute As String, api As APIType, Optional pagesize As Integer = 0, Optional offset As Integer = 0) As JArray
        Console.WriteLine("sAPIRoute: " & sAPIRoute)

        Dim timer = New Stopwatch
        timer.Start()
        Dim restClient As RestClient = BuildRestClient(api)
        restClient.FollowRedirects = True
        Dim lstJObject As JArray

        Dim request As IRestRequest = New RestRequest(sAPIRoute, Method.GET)
        request.AddHeader("Content-Type", "application/json")
        ' The HR API also needs the clientUniqueId header, while the management API receives only
        ' the token.
        If api = APIType.HRAPI Then
            request.AddHeader("Authorization", My.Settings.HRAPIToken)
            request.AddHeader("clientUniqueId", clientUniqueId)
        Else
            request.AddHeader("Authorization", My.Settings.MSAPIToken)
        End If

        request.AddHeader("Language", "English")

        Dim response As IRestResponse = restClient.Execute(request)
        ' IsSuccessful requires a 2xx status and a completed transport.
        If response.IsSuccessful Then
            lstJObject = JArray.Parse(response.Content)
        Else
            Dim sErr As String = "Error Getting API Data: " & response.StatusDescription & " : " & response.StatusDescription
            If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                sErr = sErr & vbCrLf & response.ErrorMessage
            End If
            If response.ErrorException IsNot Nothing Then
                sErr = sErr & vbCrLf & GetExceptionText(response.ErrorException, 25)
            End If
            RaiseLoggedEvent(sErr, Logging.LOG_TYPE.ERROR)
            lstJObject = Nothing
        End If
        Return lstJObject
    End Function
    ''' <summary>
    ''' GETs a route and parses the body as a JSON object. It returns Nothing when the request
    ''' fails, when the body is not an object (logged as a warning), or on any exception, which is
    ''' not logged.
    ''' </summary>
    Private Function GetAPIData(sAPIRoute As String, api As APIType) As JObject
        Try
            Console.WriteLine("sAPIRoute: " & sAPIRoute)

            Dim JObject As JObject = Nothing
            Dim restClient As RestClient = BuildRestClient(api)
            restClient.FollowRedirects = True

            Dim request As IRestRequest = New RestRequest(sAPIRoute, Method.GET)
            request.AddHeader("Content-Type", "application/json")
            ' Tokens are taken from My.Settings, so this works only after APIAuthenticate has
            ' stored them there.
            If api = APIType.HRAPI Then
                request.AddHeader("Authorization", My.Settings.HRAPIToken)
                request.AddHeader("clientUniqueId", clientUniqueId)
            Else
                request.AddHeader("Authorization", My.Settings.MSAPIToken)
            End If

            request.AddHeader("Language", "English")

            Dim response As IRestResponse = restClient.Execute(request)
            If response.IsSuccessful Then
                If m_bOverlyVerboseAPIData Then RaiseLoggedEvent("Api Success : " & vbCrLf & response.Content, LOG_TYPE.DEBUG)
                Try
                    ' A body that is a JSON array fails here too, so array endpoints must use
                    ' GetAPIDataAsArray.
                    JObject = JObject.Parse(response.Content)
                Catch ex As Exception
                    RaiseLoggedEvent("Cannot Parse Json" & vbCrLf & response.Content, LOG_TYPE.WARNING)
                End Try
                Return JObject
            Else
                Dim sErr As String = "Error Getting API Data: " & response.StatusDescription & " : " & response.StatusDescription
                If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                    sErr = sErr & vbCrLf & response.ErrorMessage
                End If
                If response.ErrorException IsNot Nothing Then
                    sErr = sErr & vbCrLf & GetExceptionText(response.ErrorException, 25)
                End If
                RaiseLoggedEvent(sErr, Logging.LOG_TYPE.ERROR)
            End If
            Return Nothing
        Catch ex As Exception
            Dim sErr As String = "Error Getting API Data: " & ex.Message
            ' The exception text is built but not logged, and the caller only sees Nothing.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw response body, Nothing on an unsuccessful response and an empty string on an
    ''' exception. Callers test with IsNullOrEmpty to cover both.
    ''' </summary>
    Private Function GetAPIDataAsString(sAPIRoute As String, api As APIType) As String
        Try
            Console.WriteLine("sAPIRoute: " & sAPIRoute)

            Dim restClient As RestClient = BuildRestClient(api)
            restClient.FollowRedirects = True

            Dim request As IRestRequest = New RestRequest(sAPIRoute, Method.GET)
            request.AddHeader("Content-Type", "application/json")
            If api = APIType.HRAPI Then
                request.AddHeader("Authorization", My.Settings.HRAPIToken)
                request.AddHeader("clientUniqueId", clientUniqueId)
            Else
                request.AddHeader("Authorization", My.Settings.MSAPIToken)
            End If
            request.AddHeader("Language", "English")

            Dim response As IRestResponse = restClient.Execute(request)
            If response.IsSuccessful Then
                If m_bOverlyVerboseAPIData Then RaiseLoggedEvent("Api Success : " & vbCrLf & response.Content, LOG_TYPE.DEBUG)

                Return response.Content
            Else
                Dim sErr As String = "Error Getting API Data: " & response.StatusDescription & " : " & response.StatusDescription
                If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                    sErr = sErr & vbCrLf & response.ErrorMessage
                End If
                If response.ErrorException IsNot Nothing Then
                    sErr = sErr & vbCrLf & GetExceptionText(response.ErrorException, 25)
                End If
                RaiseLoggedEvent(sErr, Logging.LOG_TYPE.ERROR)
            End If
            Return Nothing
        Catch ex As Exception
            Dim sErr As String = "Error Getting API Data: " & ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Sends a DELETE with the same headers as the GET helpers and returns whether the response was
    ''' successful.
    ''' </summary>
    Private Function DELETEAPIData(sAPIRoute As String, api As APIType) As Boolean
        Dim bRet As Boolean = True
        Console.WriteLine("sAPIRoute: " & sAPIRoute)

        Dim restClient As RestClient = BuildRestClient(api)
        restClient.FollowRedirects = True

        Dim request As IRestRequest = New RestRequest(sAPIRoute, Method.DELETE)
        request.AddHeader("Content-Type", "application/json")
        If api = APIType.HRAPI Then
            request.AddHeader("Authorization", My.Settings.HRAPIToken)
            request.AddHeader("clientUniqueId", clientUniqueId)
        Else
            request.AddHeader("Authorization", My.Settings.MSAPIToken)
        End If
        request.AddHeader("Language", "English")

        Dim response As IRestResponse = restClient.Execute(request)
        If response.IsSuccessful Then
            If m_bOverlyVerboseAPIData Then RaiseLoggedEvent("Api Delete Call Success :" & vbCrLf & response.Content, LOG_TYPE.DEBUG)
            bRet = True
        Else
            bRet = False

            Dim sErr As String = "Error Deleting API Data: " & response.StatusDescription & " : " & response.StatusDescription
            If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                sErr = sErr & vbCrLf & response.ErrorMessage
            End If
            If response.ErrorException IsNot Nothing Then
                sErr = sErr & vbCrLf & GetExceptionText(response.ErrorException, 25)
            End If
            RaiseLoggedEvent(sErr, Logging.LOG_TYPE.ERROR)
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' GETs a route and returns the raw response bytes for a portrait. Failures are logged and give
    ''' Nothing.
    ''' </summary>
    Private Function GetPictureData(sAPIRoute As String, api As APIType) As Byte()
        Try
            Console.WriteLine("sAPIRoute: " & sAPIRoute)
            Dim timer = New Stopwatch
            timer.Start()
            Dim restClient As RestClient = BuildRestClient(api)
            restClient.FollowRedirects = True

            Dim request As IRestRequest = New RestRequest(sAPIRoute, Method.GET)
            request.AddHeader("clientUniqueId", clientUniqueId)
            request.AddHeader("Content-Type", "application/json")
            ' Uses the HR token field and always sends clientUniqueId, whatever the api argument
            ' says.
            request.AddHeader("Authorization", m_sHRAPIToken)

            request.AddHeader("Language", "English")

            Dim response As IRestResponse = restClient.Execute(request)
            If response.IsSuccessful Then
                Return response.RawBytes
            Else
                Dim sErr As String = "Error Getting API Data: " & response.StatusDescription & " : " & response.StatusDescription
                If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                    sErr = sErr & vbCrLf & response.ErrorMessage
                End If
                If response.ErrorException IsNot Nothing Then
                    sErr = sErr & vbCrLf & GetExceptionText(response.ErrorException, 25)
                End If
                RaiseLoggedEvent(sErr, Logging.LOG_TYPE.ERROR)
                Return Nothing
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Error in calling Picture API", LOG_TYPE.ERROR)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads the HR session timeout into m_timeoutHRSession and always returns Nothing. It uses the
    ''' token field that the just-completed HR login set.
    ''' </summary>
    Private Function GetTimeoutData(ByVal api As APIType) As Byte()
        Try
            Dim sSessionTimeout = "/Authentication/SessionTimeout"
            Console.WriteLine("sAPIRoute: " & sSessionTimeout)
            Dim timer = New Stopwatch
            timer.Start()
            Dim restClient As RestClient = BuildRestClient(api)
            restClient.FollowRedirects = True

            Dim request As IRestRequest = New RestRequest(sSessionTimeout, Method.GET)
            request.AddHeader("clientUniqueId", clientUniqueId)
            request.AddHeader("Content-Type", "application/json")
            request.AddHeader("Authorization", m_sHRAPIToken)

            request.AddHeader("Language", "English")

            Dim response As IRestResponse = restClient.Execute(request)
            If response.IsSuccessful Then
                ' A body that is not a number is stored through the -1 fallback, and APILogin
                ' creates no timer for a value of 0 or less.
                m_timeoutHRSession = modGeneral.NullToInteger(response.Content, -1)
                Return Nothing
            Else
                Dim sErr As String = "Error Getting API Data: " & response.StatusDescription & " : " & response.StatusDescription
                If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                    sErr = sErr & vbCrLf & response.ErrorMessage
                End If
                If response.ErrorException IsNot Nothing Then
                    sErr = sErr & vbCrLf & GetExceptionText(response.ErrorException, 25)
                End If
                RaiseLoggedEvent(sErr, Logging.LOG_TYPE.ERROR)
                Return Nothing
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Error in calling Session Timeout", LOG_TYPE.ERROR)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Posts a JSON body with HTTP basic authentication built from the stored user name and
    ''' password, rather than a session token.
    ''' </summary>
    Private Function PostAPIData(sAPIRoute As String, sJsonBody As String, api As APIType) As Boolean
        Console.WriteLine("sAPIPostRoute: " & sAPIRoute)
        Dim timer = New Stopwatch
        timer.Start()
        Dim restClient As RestClient = BuildRestClient(api)
        restClient.FollowRedirects = False

        Dim request As IRestRequest
        request = New RestRequest(sAPIRoute, Method.POST)
        request.AddHeader("Accept", "Application/json")
        Dim authenticator As New HttpBasicAuthenticator(m_sUsername, m_sPassword)
        authenticator.Authenticate(restClient, request)

        request.AddJsonBody(sJsonBody)
        Dim response As IRestResponse = restClient.Execute(request)
        If response.IsSuccessful Then
            Return True
        Else
            Dim bRet As Boolean = False
            Dim sErr As String = "Error Posting API Data: " & response.StatusDescription & " : " & response.StatusDescription
            If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                sErr = sErr & vbCrLf & response.ErrorMessage
            End If
            If response.ErrorException IsNot Nothing Then
                sErr = sErr & vbCrLf & GetExceptionText(response.ErrorException, 25)
            End If
            RaiseLoggedEvent(sErr, Logging.LOG_TYPE.ERROR)
            Return bRet
        End If
    End Function
    ''' <summary>
    ''' Needs either activity or occupancy pulling enabled. After GetStatus has logged in, it starts
    ''' base watching, subscribes to HR employee, credential and access-policy messages and to
    ''' management events, then opens the SignalR hubs with the URLs those subscriptions return.
    ''' </summary>
    Public Overrides Sub StartWatchingTables()
        Dim sErr As String = ""
        ' Returns before any subscription when neither activity nor occupancy pulling is on.
        If Not (m_bActivitiesFromDM Or m_bPullOccupancy) Then
            RaiseLoggedEvent("SiPass DM Needs to Pull Occupancy or Activites to Watch Tables", LOG_TYPE.ERROR)
            Return
        End If
        ' GetStatus makes sure both tokens are valid, because the subscription requests read them
        ' from My.Settings.
        If GetStatus(sErr) Then
            MyBase.StartWatchingTables()


            ' String.Format renders the enum with ToString, so the route is
            ' "/MessageSubscription/EmployeeEvents".
            Dim sApiRoute = String.Format("/MessageSubscription/{0}", HRSubscriptionTypes.EmployeeEvents)
            Dim streturn = GetAPIData(sApiRoute, APIType.HRAPI)
            sApiRoute = String.Format("/MessageSubscription/{0}", HRSubscriptionTypes.EmployeeCredentialEvents)
            streturn = GetAPIData(sApiRoute, APIType.HRAPI)
            sApiRoute = String.Format("/MessageSubscription/{0}", HRSubscriptionTypes.EmployeeAccessPolicyEvents)
            Dim signalRsubmessge = GetAPIData(sApiRoute, APIType.HRAPI)
            ' The management subscription returns the hub URL as a quoted string, trimmed before
            ' use.
            Dim managementsubmessage = GetAPIDataAsString("/Messages/Subscribe?messageSubscriptionType=" & MSSubscriptionTypes._Event, APIType.ManagementAPI)
            If Not streturn Is Nothing Then
                ' The HR hub URL and hub name are read from the access-policy subscription's
                ' response.
                msgUrl = CStr(signalRsubmessge("Url"))
                msgHub = CStr(signalRsubmessge("MessageHub"))
            End If
            If Not String.IsNullOrEmpty(managementsubmessage) Then
                msgUrlMS = managementsubmessage.Trim(""""c)
            End If

            ' If either URL stayed empty, HubConnection fails inside StartSignalRSubscription,
            ' which logs the exception.
            StartSignalRSubscription()
        End If
    End Sub

    ''' <summary>
    ''' Stops base watching, removes the three HR subscriptions and the management event
    ''' subscription, turns off reconnect attempts, then closes both hubs.
    ''' </summary>
    Public Overrides Sub StopWatchingTables()
        MyBase.StopWatchingTables()

        ' Clean up the HR api subscriptions
        DELETEAPIData("/MessageSubscription?subscriptionType=" & HRSubscriptionTypes.EmployeeEvents, APIType.HRAPI)

        ' Each route carries the subscription type's number, so this one ends in
        ' "subscriptionType=4".
        DELETEAPIData("/MessageSubscription?subscriptionType=" & HRSubscriptionTypes.EmployeeCredentialEvents, APIType.HRAPI)

        DELETEAPIData("/MessageSubscription?subscriptionType=" & HRSubscriptionTypes.EmployeeAccessPolicyEvents, APIType.HRAPI)


        'Clean up the management api subscriptions
        DELETEAPIData("/Messages/UnSubscribe?messageSubscriptionType=" & MSSubscriptionTypes._Event, APIType.ManagementAPI)

        ' Cleared before the hubs close, so a pending RetrySoftwareEventConnection does not start
        ' them again.
        m_bSoftwareEventsEnabled = False
        StopSignalRSubscription()
    End Sub
#End Region

#Region "SignalR Subscription"
    ''' <summary>
    ''' Opens the management hub first and the HR hub second. Each waits synchronously for its
    ''' start, and each sends the matching token in an Authorization header. An exception in the
    ''' management part skips the HR part, because both share one Try.
    ''' </summary>
    Private Sub StartSignalRSubscription()
        Try

            ' This callback applies to the whole process through ServicePointManager, not only to
            ' these connections.
            If m_bIgnoreSSLErrors Then
                Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptAllCertifications
            End If
            ' Start the connection
            Dim _sAPIBaseEventRoute As String = msgUrlMS
            ' The management hub URL comes from the subscribe response read in
            ' StartWatchingTables.
            RaiseLoggedEvent("Starting SignalR Connection to MS API" & _sAPIBaseEventRoute, LOG_TYPE.DEBUG)
            ''System management api
            hubConnMS = New HubConnection(_sAPIBaseEventRoute)
            ' The management hub uses the token field, and the HR hub below uses the My.Settings
            ' copy.
            hubConnMS.Headers.Add("Authorization", m_sMSAPIToken)
            AddHandler hubConnMS.Error, AddressOf ConnectionErrorMS
            ' Raw messages arrive through Received, and OnConnectionStartMS also routes the hub's
            ' "acceptMessage" calls to the same handler.
            AddHandler hubConnMS.Received, AddressOf OnMSEventHandler
            If Not hubConnMS Is Nothing Then
                ' The management hub name is fixed, while the HR hub name comes from the
                ' subscription response.
                EventSrvProxyMS = hubConnMS.CreateHubProxy("MessageHub")
                If EventSrvProxyMS Is Nothing Then
                    StopSignalRSubscription()
                    Return
                End If
                EventSrvProxyMS.JsonSerializer.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                AddHandler EventSrvProxyMS.JsonSerializer.Error, AddressOf JsonSerializerError

                RaiseLoggedEvent("SignalR Connection Created to Management API and Attempting to Connect to Server", LOG_TYPE.DEBUG)
                ' Wait blocks the caller until the start continuation has run, so the hub method
                ' handler is in place before the HR hub starts.
                hubConnMS.Start.ContinueWith(AddressOf OnConnectionStartMS).Wait()
            End If

            'HRAPI
            Dim _HRAPIBaseEventRoute As String = msgUrl
            ' This dictionary is never filled or passed on.
            Dim additionalHeaders As New Dictionary(Of String, String)
            RaiseLoggedEvent("Starting SignalR Connection to HR API " & _HRAPIBaseEventRoute, LOG_TYPE.DEBUG)
            hubConnHR = New HubConnection(_HRAPIBaseEventRoute)
            ' The HR token is read from My.Settings, which APIAuthenticate keeps in step with the
            ' field.
            hubConnHR.Headers.Add("Authorization", My.Settings.HRAPIToken)
            AddHandler hubConnHR.Error, AddressOf ConnectionError
            AddHandler hubConnHR.Received, AddressOf OnEventHandler
            If Not hubConnHR Is Nothing Then
                ' msgHub comes from the HR subscription's "MessageHub" field.
                EventSrvProxy = hubConnHR.CreateHubProxy(msgHub)
                If EventSrvProxy Is Nothing Then
                    StopSignalRSubscription()
                    Return
                End If
                EventSrvProxy.JsonSerializer.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                AddHandler EventSrvProxy.JsonSerializer.Error, AddressOf JsonSerializerError

                RaiseLoggedEvent("SignalR Connection Created to HR API and Attempting to Connect to Server", LOG_TYPE.DEBUG)
                ' Blocks the same way as the management start, so this method returns only after
                ' both hubs have tried to connect.
                hubConnHR.Start.ContinueWith(AddressOf OnConnectionStart).Wait()
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Error Starting up SignalR:" & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try

    End Sub

    ''' <summary>
    ''' Continuation of the HR hub start. If the start did not fault, HR "acceptMessage" calls are
    ''' routed to OnEventHandler. A faulted start is only logged.
    ''' </summary>
    Protected Sub OnConnectionStart(task As Task)
        If Not task.IsFaulted Then
            If EventSrvProxy IsNot Nothing Then
                ' Registered only after a successful start, so a failed connection gets no hub
                ' method handler.
                EventSrvProxy.On(Of String)("acceptMessage", AddressOf OnEventHandler)
                RaiseLoggedEvent("SignalR Event Subscription Started", LOG_TYPE.DEBUG)
            End If
        Else
            If task.Exception IsNot Nothing Then
                RaiseLoggedEvent("Error in OnConnectionStart:" & GetExceptionText(task.Exception, 25), LOG_TYPE.ERROR)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same as OnConnectionStart, but for the management hub and OnMSEventHandler.
    ''' </summary>
    Protected Sub OnConnectionStartMS(task As Task)
        If Not task.IsFaulted Then
            If EventSrvProxyMS IsNot Nothing Then
                EventSrvProxyMS.On(Of String)("acceptMessage", AddressOf OnMSEventHandler)
                RaiseLoggedEvent("SignalR Event Subscription Started", LOG_TYPE.DEBUG)
            End If
        Else
            If task.Exception IsNot Nothing Then
                RaiseLoggedEvent("Error in OnConnectionStart:" & GetExceptionText(task.Exception, 25), LOG_TYPE.ERROR)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only logs the HR connection error. Reconnecting is left to RetrySoftwareEventConnection.
    ''' </summary>
    Private Sub ConnectionError(ByVal ex As Exception)
        Try
            RaiseLoggedEvent("Error On Event Connection: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        Catch tmrex As Exception
            RaiseLoggedEvent("Error On Event Connection : Retry Connection Error" & tmrex.ToString(), LOG_TYPE.ERROR)
        End Try
    End Sub
    ''' <summary>
    ''' Management counterpart of ConnectionError, which also only logs.
    ''' </summary>
    Private Sub ConnectionErrorMS(ByVal ex As Exception)
        Try
            RaiseLoggedEvent("Error On Event Connection: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        Catch tmrex As Exception
            RaiseLoggedEvent("Error On Event Connection : Retry Connection Error" & tmrex.ToString(), LOG_TYPE.ERROR)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches error handlers first, so errors during shutdown are not logged as connection
    ''' failures. It then asks each hub proxy to unsubscribe and closes both connections.
    ''' </summary>
    Private Sub StopSignalRSubscription()
        If Not hubConnHR Is Nothing Then RemoveHandler hubConnHR.Error, AddressOf ConnectionError
        If Not hubConnMS Is Nothing Then RemoveHandler hubConnMS.Error, AddressOf ConnectionErrorMS

        Try
            If Not EventSrvProxy Is Nothing Then
                RaiseLoggedEvent("SignalR Event for HR API Subscription Stopped", LOG_TYPE.DEBUG)
                ' Invoke returns a task that is not awaited, so the unsubscribe may still be in
                ' progress when the connection is stopped.
                EventSrvProxy.Invoke("unsubscribe")
                EventSrvProxy = Nothing
            End If
            If Not EventSrvProxyMS Is Nothing Then
                RaiseLoggedEvent("SignalR Event for MS API Subscription Stopped", LOG_TYPE.DEBUG)
                EventSrvProxyMS.Invoke("unsubscribe")
                EventSrvProxyMS = Nothing
            End If
        Catch tmrex As Exception
            RaiseLoggedEvent("Error On StopSignalRSubscription : " & tmrex.ToString(), LOG_TYPE.ERROR)
        End Try

        ' Runs even when unsubscribing threw, so the connections are always stopped.
        CloseSignalRConn()
    End Sub

    ''' <summary>
    ''' The message keeps the literal "{0}" because the text is concatenated, not formatted.
    ''' </summary>
    Private Sub JsonSerializerError(sender As Object, e As Newtonsoft.Json.Serialization.ErrorEventArgs)
        RaiseLoggedEvent("Error On Event Connection: JSON serializer error: {0}" & e.CurrentObject.ToString(), LOG_TYPE.ERROR)
    End Sub
    ''' <summary>
    ''' Stops both hubs, waits two seconds, and restarts them on a background thread, but only while
    ''' software events are enabled.
    ''' </summary>
    Private Sub RetrySoftwareEventConnection()
        If m_bSoftwareEventsEnabled Then
            RaiseLoggedEvent("Retrying SignalR connection", LOG_TYPE.DEBUG)
            ' The old connections are closed before the pause so the new ones do not run beside
            ' them.
            StopSignalRSubscription()
            'Allow to recover
            Threading.Thread.Sleep(2000)

            ' Checked again after the pause because StopWatchingTables may have cleared the flag
            ' in the meantime.
            If m_bSoftwareEventsEnabled Then
                m_tReconnect = New Thread(AddressOf StartSignalRSubscription)
                m_tReconnect.Name = "Reconnect to SignalR"
                m_tReconnect.IsBackground = True
                m_tReconnect.Start()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Stops each hub with a two-second timeout, disposes it and clears the field. Any exception is
    ''' swallowed so shutdown always completes.
    ''' </summary>
    Private Sub CloseSignalRConn()
        Try
            If Not hubConnHR Is Nothing Then
                ' Note:  Can crash Sipass server case 77861
                RemoveHandler hubConnHR.Error, AddressOf ConnectionError
                ' The Error handler is removed before Stop, so errors raised while stopping are
                ' not logged.
                hubConnHR.Stop(TimeSpan.FromSeconds(2))
                If Not hubConnHR Is Nothing Then
                    hubConnHR.Dispose()
                    hubConnHR = Nothing
                End If
            End If
            If Not hubConnMS Is Nothing Then
                ' Note:  Can crash Sipass server case 77861
                RemoveHandler hubConnMS.Error, AddressOf ConnectionErrorMS
                hubConnMS.Stop(TimeSpan.FromSeconds(2))
                If Not hubConnMS Is Nothing Then
                    hubConnMS.Dispose()
                    hubConnMS = Nothing
                End If
            End If
        Catch tmrex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The object is the JObject built by the event handlers, so ToString gives its JSON text.
    ''' </summary>
    Public Overrides Function SerializeSoftwareEventObject(obj As Object) As String
        Return obj.ToString
    End Function

    ''' <summary>
    ''' This should handle incoming json events for scheduled and realtime events
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function DeserializeSoftwareEventObject(obj As String) As Object
        ' Returns the parsed JObject, or Nothing after logging when the text is not a JSON object.
        Dim jeventResponse As JObject = Nothing
        Try
            jeventResponse = JObject.Parse(obj)
        Catch jsonex As Exception
            RaiseLoggedEvent("Exception in DeserializeSoftwareEventObject : " & jsonex.Message, LOG_TYPE.ERROR)
        End Try
        Return jeventResponse
    End Function
    ''' <summary>
    ''' Receives an HR hub message, drops heartbeats and stores the JSON for later processing,
    ''' either in the message queue or in the database, as chosen by m_bEnableMSMQ.
    ''' </summary>
    Private Sub OnEventHandler(SiPassEventPostData As JToken)
        Try
            Dim sErr As String = ""
            If m_bOverlyVerboseAPIData Then RaiseLoggedEvent("SiPass HR API Event Received:  " & SiPassEventPostData.ToString, LOG_TYPE.DEBUG)
            ' Text that is not a JSON object throws here and is logged by the Catch.
            Dim jsonPostObj As JObject = JObject.Parse(CStr(SiPassEventPostData))
            ' An object with an "H" key is treated as a heartbeat and not stored.
            If jsonPostObj.ContainsKey("H") Then
                ' heartbeat though json shows the s, didnt get any sample
                Return
            End If

            ' The message is stored unprocessed. Mapping happens later in
            ' ProcessMessageQueueSoftwareEventList or ProcessSoftwareEvent.
            If m_bEnableMSMQ Then
                If Not InsertSoftwareEventObjectIntoMessageQueue(jsonPostObj, sErr, False) Then
                    RaiseLoggedEvent("Failed TypeOf insert software event into queue- " & sErr, LOG_TYPE.ERROR)
                End If
            Else
                If Not InsertSoftwareEventObjectIntoDatabase(jsonPostObj, LISTS.ACTIVITIES, False, sErr, "", False) Then
                    RaiseLoggedEvent("Failed TypeOf insert software event into queue- " & sErr, LOG_TYPE.ERROR)
                End If
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Error in Event Handler:  " & ex.Message, LOG_TYPE.ERROR)
        End Try
    End Sub
    ''' <summary>
    ''' Routes a queued message. Messages with HR change info go to ProcessEvents, access messages
    ''' with "CardNumber" go to ProcessMessage, and anything else is accepted without output.
    ''' </summary>
    Public Overrides Function ProcessMessageQueueSoftwareEventList(obj As Object, ByRef lstOut As List(Of BaseData), conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bRet As Boolean = True
        Dim objEvent As Object = DeserializeSoftwareEventObject(obj)
        Dim jsonInsert As JObject = JObject.Parse(objEvent.ToString)
        ' When several info keys are present, credential info is handled first, then employee
        ' info, then access-policy info, and only one of them is processed.
        If jsonInsert.ContainsKey("EmployeeCredentialEventInfo") OrElse jsonInsert.ContainsKey("EmployeeEventsInfo") OrElse jsonInsert.ContainsKey("EmployeeAccessPolicyEventsInfo") Then
            If Not jsonInsert Is Nothing AndAlso Not jsonInsert("EmployeeCredentialEventInfo") Is Nothing Then
                Dim jjson As JObject
                jjson = DirectCast(JToken.Parse(jsonInsert("EmployeeCredentialEventInfo").ToString), JObject)
                bRet = ProcessEvents(jjson, lstOut, bRet, sErr, conn, trans, HRSubscriptionTypes.EmployeeCredentialEvents)
            ElseIf Not jsonInsert Is Nothing AndAlso Not jsonInsert("EmployeeEventsInfo") Is Nothing Then
                Dim jjson As JObject
                jjson = DirectCast(JToken.Parse(jsonInsert("EmployeeEventsInfo").ToString), JObject)
                bRet = ProcessEvents(jjson, lstOut, bRet, sErr, conn, trans, HRSubscriptionTypes.EmployeeEvents)
            ElseIf Not jsonInsert Is Nothing AndAlso Not jsonInsert("EmployeeAccessPolicyEventsInfo") Is Nothing Then
                Dim jjson As JObject
                jjson = DirectCast(JToken.Parse(jsonInsert("EmployeeAccessPolicyEventsInfo").ToString), JObject)
                bRet = ProcessEvents(jjson, lstOut, bRet, sErr, conn, trans, HRSubscriptionTypes.EmployeeAccessPolicyEvents)
            End If
        ElseIf jsonInsert.ContainsKey("CardNumber") Then
            bRet = ProcessMessage(jsonInsert, lstOut, bRet, sErr, conn, trans)
        Else
            ' Nothing can be processed
            bRet = True
        End If
        If Not bRet Then
            RaiseLoggedEvent("Error Processing Software Event:" & sErr, LOG_TYPE.ERROR)
        End If

        Return bRet
    End Function
    ''' <summary>
    ''' Processes a stored event on its own connection, routing it the same way as the queue path.
    ''' It then raises the mapped records when mapping succeeded and always runs post-processing,
    ''' whose result it returns. A Nothing event is logged and counts as handled.
    ''' </summary>
    Public Overrides Function ProcessSoftwareEvent(ByVal obj As Object, ByVal lType As LISTS, ByRef lBaseData As List(Of BaseData), ByVal bRemoveEvent As Boolean, ByRef sErr As String) As Boolean
        RaiseLoggedEvent("ProcessSoftwareEvent", LOG_TYPE.ACTIONS)
        Dim bRet As Boolean = True
        If obj Is Nothing Then
            RaiseLoggedEvent("Error ProcessSoftwareEvent : " & sErr, LOG_TYPE.ERROR)
            Return True
        End If
        ' A non-JSON payload throws here, before the Try.
        Dim jsonInsert As JObject = JObject.Parse(obj.ToString)
        If lBaseData Is Nothing Then
            lBaseData = New List(Of BaseData)
        End If
        Dim dbConn As DbConnection = Nothing
        Dim dbTrans As DbTransaction = Nothing
        Try

            ' ProcessEvents opens its own connection and does not use this one, while
            ' ProcessMessage runs its queries on it.
            dbConn = g_dbConn.CreateDbConnection()
            dbConn.Open()
            ' The dispatch order matches the queue path, credential info first.
            If jsonInsert.ContainsKey("EmployeeCredentialEventInfo") OrElse jsonInsert.ContainsKey("EmployeeEventsInfo") OrElse jsonInsert.ContainsKey("EmployeeAccessPolicyEventsInfo") Then
                If Not jsonInsert Is Nothing AndAlso Not jsonInsert("EmployeeCredentialEventInfo") Is Nothing Then
                    Dim jjson As JObject
                    jjson = DirectCast(JToken.Parse(jsonInsert("EmployeeCredentialEventInfo").ToString), JObject)
                    bRet = ProcessEvents(jjson, lBaseData, bRet, sErr, dbConn, dbTrans, HRSubscriptionTypes.EmployeeCredentialEvents)
                ElseIf Not jsonInsert Is Nothing AndAlso Not jsonInsert("EmployeeEventsInfo") Is Nothing Then
                    Dim jjson As JObject
                    jjson = DirectCast(JToken.Parse(jsonInsert("EmployeeEventsInfo").ToString), JObject)
                    bRet = ProcessEvents(jjson, lBaseData, bRet, sErr, dbConn, dbTrans, HRSubscriptionTypes.EmployeeEvents)
                ElseIf Not jsonInsert Is Nothing AndAlso Not jsonInsert("EmployeeAccessPolicyEventsInfo") Is Nothing Then
                    Dim jjson As JObject
                    jjson = DirectCast(JToken.Parse(jsonInsert("EmployeeAccessPolicyEventsInfo").ToString), JObject)
                    bRet = ProcessEvents(jjson, lBaseData, bRet, sErr, dbConn, dbTrans, HRSubscriptionTypes.EmployeeAccessPolicyEvents)
                End If
            Else
                ' Unlike the queue path, every non-HR message goes to ProcessMessage without a
                ' "CardNumber" check.
                bRet = ProcessMessage(jsonInsert, lBaseData, bRet, sErr, dbConn, dbTrans)
            End If
        Catch ex As Exception
            ' An exception is logged, but bRet keeps its earlier value, so post-processing still
            ' runs on whatever was mapped.
            RaiseLoggedEvent("Failed to map SiPass Software event: " & ex.Message, LOG_TYPE.ERROR)
        Finally
            If Not dbTrans Is Nothing Then
                dbTrans.Dispose()
                dbTrans = Nothing
            End If
            If Not dbConn Is Nothing Then
                If dbConn.State <> Data.ConnectionState.Closed Then
                    dbConn.Close()
                    dbConn.Dispose()
                End If
                dbConn = Nothing
            End If
        End Try

        ' Call the post processing items (what was mapped is raised, as the message queue's path does)
        If bRet Then RaiseMessageQueueDataChanged(lBaseData)
        ' The post-processing result replaces bRet, so it decides the return value.
        bRet = PostProcessMessageQueueEvents(lBaseData)
        Return bRet
    End Function
    ''' <summary>
    ''' Receives a management hub message, which arrives as a JSON array. Each element is stored for
    ''' later processing. Messages that are not arrays are ignored.
    ''' </summary>
    Private Sub OnMSEventHandler(SiPassEventPostData As JToken)
        If m_bOverlyVerboseAPIData Then RaiseLoggedEvent("SiPass Management API Event Received:  " & SiPassEventPostData.ToString, LOG_TYPE.DEBUG)
        Try
            Dim sErr As String = ""
            Dim objToken As JToken = JToken.Parse(CStr(SiPassEventPostData))
            ' Text that is not JSON throws here and is logged by the Catch.
            If objToken.Type = JTokenType.Array Then

                Dim jArrayResponse As JArray = TryCast(objToken, JArray)

                If jArrayResponse.Count > 0 Then
                    For Each jArElement As JObject In jArrayResponse
                        ' A heartbeat element ends the whole handler, so elements after it in the
                        ' same array are not stored.
                        If jArElement.ContainsKey("H") Then
                            ' heartbeat though json shows the s, didnt get any sample
                            Return
                        End If
                        ' Elements go to the same queue or table as HR events, and the later
                        ' processing tells them apart by their keys.
                        If m_bEnableMSMQ Then
                            If Not InsertSoftwareEventObjectIntoMessageQueue(jArElement, sErr, False) Then
                                RaiseLoggedEvent("Failed TypeOf insert software event into queue- " & sErr, LOG_TYPE.ERROR)
                            End If
                        Else
                            If Not InsertSoftwareEventObjectIntoDatabase(jArElement, LISTS.ACTIVITIES, False, sErr, "", False) Then
                                RaiseLoggedEvent("Failed TypeOf insert software event into queue- " & sErr, LOG_TYPE.ERROR)
                            End If
                        End If
                    Next
                End If

            End If
        Catch ex As Exception
            RaiseLoggedEvent("Error in Event Handler:  " & ex.Message, LOG_TYPE.ERROR)
        End Try
    End Sub
    Public Overrides Sub ProcessSoftwareEvents()
        MyBase.ProcessSoftwareEvents()
    End Sub
    ''' <summary>A management API access message (card at a point): a badge activity unless checkDuplicateMessage knows it.</summary>
    Private Function ProcessMessage(ByVal jMessage As JObject, ByRef lstOut As List(Of BaseData), bRet As Boolean, ByRef sErr As String, ByVal conn As DbConnection, ByVal trans As DbTransaction) As Boolean
        ' Returning bRet unchanged on a duplicate counts the message as handled without producing
        ' an activity.
        Try
            If checkDuplicateMessage(jMessage, conn) Then Return bRet
            Dim act As New BadgeActivityData
            act.badge_no = modGeneral.NullToString(jMessage("CardNumber"), "")
            ' The badge is found by number in the badges table, and the current badge_id is passed
            ' as the default when no row matches.
            act.badge_id = g_dbConn.GetIDFromField(act.badge_no, "badges", "badge_no", act.badge_id, False, conn, trans)
            ' The user comes from the badge row's user_id, and the activity keeps its own default
            ' when the badge has none.
            act.user_id = modGeneral.NullToInteger(g_dbConn.GetFieldFromID(act.badge_id, "badges", "user_id", "", conn, trans), act.user_id)
            act.timestamp = modGeneral.NullToDate(jMessage("EventDate")).ToUniversalTime()
            ' Built from the event's UTC ticks, so card "1234", ticks T and source "7" give
            ' "1234_T_7".
            act.external_id = act.badge_no & "_" & act.timestamp.Ticks & "_" & modGeneral.NullToString(jMessage("SourceId"), "")
            ' The reader mapping is reloaded for every message, and an unknown source yields -1.
            act.reader_id = modGeneral.NullToInteger(GetTableMappingsIntoHashTable("readers", "external_id", False, conn, trans)(GetExternalIDPrefix() & modGeneral.NullToString(jMessage("SourceId"), "")), -1)
            lstOut.Add(act)
        Catch ex As Exception
            sErr = ex.Message
            bRet = False
        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' Turns one HR change event into records in lstOut. Employee inserts and modifies fetch the
    ''' full cardholder and add the user, then portraits, badges and group memberships. Employee,
    ''' credential and access-policy deletions add one record with deleted_at set. Other
    ''' combinations add nothing.
    ''' </summary>
    Private Function ProcessEvents(ByVal jObject As JObject, ByRef lstOut As List(Of BaseData), bRet As Boolean, sErr As String, ByVal conn As DbConnection, ByVal trans As DbTransaction, type As HRSubscriptionTypes) As Boolean
        Dim lstUsers As New List(Of BaseData)
        Dim lstPictures As New List(Of BaseData)
        Dim lstBadges As New List(Of BaseData)
        Dim lstGroupUsers As New List(Of BaseData)
        Dim htGroups As New Hashtable
        ' Map the group tokens to external ids
        Try
            ' A fresh connection replaces the passed-in one, which is ByVal, so the caller's
            ' connection stays open and untouched.
            conn = g_dbConn.CreateDbConnection()
            conn.Open()
            htGroups = GetTableMappingsIntoHashTable("groups", "external_id", False, conn, Nothing)
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get Company Mapping " & ex.Message, LOG_TYPE.ERROR)
        Finally
            If Not conn Is Nothing Then
                If conn.State <> Data.ConnectionState.Closed Then
                    conn.Close()
                    conn.Dispose()
                End If
                conn = Nothing
            End If
        End Try
        Try
            ' The event's "type" chooses the action. A missing value becomes -1, which matches no
            ' branch.
            Dim insertDelFlag As EventTypes = modGeneral.NullToInteger(jObject("type"), -1)
            If type = HRSubscriptionTypes.EmployeeEvents Then
                ' Inserts and modifies are handled the same way, by reading the whole cardholder
                ' again rather than applying the changed fields.
                If insertDelFlag = EventTypes.Insert OrElse insertDelFlag = EventTypes.Modify Then
                    Dim userid As String = modGeneral.NullToString(jObject("Id"), "")
                    ' The Id from the event is sent as the cardholder id, and the same value is
                    ' used below as the portrait's external id.
                    Dim strAPIEndPoint = "/Cardholders?id=" & userid
                    Dim Jsonvalue = GetAPIData(strAPIEndPoint, APIType.HRAPI)
                    If Not Jsonvalue Is Nothing Then
                        Dim muser As UserData
                        muser = DirectCast(MapUser(Jsonvalue), UserData)
                        If Not muser Is Nothing Then
                            ' The portrait arrives inline in the cardholder record. The JToken
                            ' conversion reads its base64 text as bytes.
                            If Jsonvalue.ContainsKey("CardholderPortrait") AndAlso m_bDownloadPictures Then
                                ' A portrait that is missing or not valid base64 throws, and the
                                ' Catch turns that into a logged failure.
                                Dim picturebytes() As Byte = CType(Jsonvalue("CardholderPortrait"), Byte())
                                Dim mpicture As PictureData = DirectCast(MapPicture(picturebytes, -1, userid), PictureData)
                                If Not mpicture Is Nothing Then
                                    muser.lstDependencies.Add(New BaseDataDependency("user_id", mpicture, ""))
                                    lstPictures.Add(mpicture)
                                End If
                            End If
                            If Jsonvalue.ContainsKey("Credentials") Then
                                ' The status defaults to Valid, as in the full sync, so badges of
                                ' a cardholder without "Status" stay valid.
                                Dim status As CardholderStatus = CardholderStatus.Valid
                                If Jsonvalue.ContainsKey("Status") Then
                                    status = modGeneral.NullToInteger(Jsonvalue("Status"), -1)
                                End If
                                Dim groupcredentialrecords As JArray = Jsonvalue("Credentials")
                                If Not groupcredentialrecords Is Nothing AndAlso groupcredentialrecords.Count > 0 Then
                                    For Each badegrecord As JObject In groupcredentialrecords
                                        Dim mbadgedata As BadgeData = DirectCast(MapBadges(badegrecord, muser.external_id, status), BadgeData)
                                        If Not mbadgedata Is Nothing Then
                                            lstBadges.Add(mbadgedata)
                                            muser.lstDependencies.Add(New BaseDataDependency("user_id", mbadgedata, ""))
                                        End If
                                    Next
                                End If
                            End If
                            If Jsonvalue.ContainsKey("AccessRules") Then
                                Dim groupaccessrecords As JArray = Jsonvalue("AccessRules")
                                If groupaccessrecords.Count > 0 Then
                                    For Each groupuserrecord As JObject In groupaccessrecords
                                        Dim mgroupuserdata As GroupUserData = DirectCast(MapGroupUsers(groupuserrecord, muser.external_id, htGroups), GroupUserData)
                                        If Not mgroupuserdata Is Nothing Then
                                            lstGroupUsers.Add(mgroupuserdata)
                                            muser.lstDependencies.Add(New BaseDataDependency("user_id", mgroupuserdata, ""))
                                        End If
                                    Next
                                End If
                            End If
                            ' Live events read workgroup rules from "PrimaryWorkGroupAccessRule"
                            ' in the same response, while the full sync requests the workgroup
                            ' separately.
                            If Jsonvalue.ContainsKey("PrimaryWorkGroupAccessRule") Then
                                Dim workgroupaccessrecords As JArray = Jsonvalue("PrimaryWorkGroupAccessRule")
                                If workgroupaccessrecords.Count > 0 Then
                                    For Each groupuserrecord As JObject In workgroupaccessrecords
                                        Dim mgroupuserdata As GroupUserData = DirectCast(MapGroupUsers(groupuserrecord, muser.external_id, htGroups), GroupUserData)
                                        If Not mgroupuserdata Is Nothing Then
                                            lstGroupUsers.Add(mgroupuserdata)
                                            muser.lstDependencies.Add(New BaseDataDependency("user_id", mgroupuserdata, ""))
                                        End If
                                    Next
                                End If
                            End If

                            ' The user is added first, ahead of its pictures, badges and
                            ' memberships, which also hang from it as dependencies.
                            lstUsers.Add(muser)
                            'user changes
                            lstOut.AddRange(lstUsers)
                            If lstPictures.Count > 0 Then
                                lstOut.AddRange(lstPictures)
                            End If
                            If lstBadges.Count > 0 Then
                                lstOut.AddRange(lstBadges)
                            End If
                            If lstGroupUsers.Count > 0 Then
                                lstOut.AddRange(lstGroupUsers)
                            End If
                        End If
                    End If
                ElseIf insertDelFlag = EventTypes.Delete Then
                    'Delete flag event processing
                    Dim userid As String = modGeneral.NullToString(jObject("Id"), "")
                    ' A deleted employee is passed on as a user with only the external id and a
                    ' deletion time.
                    Dim muser = New UserData
                    muser.external_id = userid
                    muser.deleted_at = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert()
                    Dim list As New List(Of BaseData) From {muser}
                    ' user removal event
                    lstOut.AddRange(list)
                End If
            ElseIf type = HRSubscriptionTypes.EmployeeCredentialEvents Then
                'Employee Credential Event
                If insertDelFlag = EventTypes.Delete Then
                    'Delete flag event processing
                    Dim delbadgeData As New BadgeData
                    ' The removal's external id joins the employee id with the card number from
                    ' "old". Both must be above zero, so employee 15 with card 1234 gives
                    ' "15_1234".
                    Dim delemployeeid As Integer = modGeneral.NullToInteger(jObject("employeeId"), -1)
                    If jObject.ContainsKey("old") Then
                        ' Card numbers that do not fit an Integer, or that are missing, come back
                        ' at or below zero, and no removal is added.
                        Dim delcardnumber As Integer = modGeneral.NullToInteger(DirectCast(jObject("old"), JObject)("CardNumber"), -1)
                        If delemployeeid > 0 AndAlso delcardnumber > 0 Then
                            delbadgeData.external_id = delemployeeid & "_" & delcardnumber
                            delbadgeData.deleted_at = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert()
                            Dim list As New List(Of BaseData) From {delbadgeData}
                            ' badge removal event
                            lstOut.AddRange(list)
                        End If
                    End If
                End If
            ElseIf type = HRSubscriptionTypes.EmployeeAccessPolicyEvents Then
                'Employee Access Policy Event
                If insertDelFlag = EventTypes.Delete Then
                    'Delete flag event processing
                    Dim delgroupuser As New GroupUserData
                    ' The membership removal joins "objectId" with the "resourceId" from "old", in
                    ' the user-and-rule external id form that MapGroupUsers uses.
                    Dim delemployeeid As Integer = modGeneral.NullToInteger(jObject("objectId"), -1)
                    If jObject.ContainsKey("old") Then
                        Dim delcardnumber As Integer = modGeneral.NullToInteger(DirectCast(jObject("old"), JObject)("resourceId"), -1)
                        If delemployeeid > 0 AndAlso delcardnumber > 0 Then
                            ' With objectId 15 and resourceId 8 the record removed is "15_8".
                            delgroupuser.external_id = delemployeeid & "_" & delcardnumber
                            delgroupuser.deleted_at = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert()
                            Dim list As New List(Of BaseData) From {delgroupuser}
                            ' group user removal event
                            lstOut.AddRange(list)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error in processing Event " & ex.Message, LOG_TYPE.ERROR)
        End Try

        Return bRet
    End Function

#End Region

End Class
