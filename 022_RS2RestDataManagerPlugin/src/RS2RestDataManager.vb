' Keeps a local access-control database in step with a remote access-control REST API, and posts
' locally recorded badge activities back to it as events. Table updates pull several lists in this
' order: access levels, readers with a door per reader, companies, timezones, intervals,
' cardholders with pictures, cards and access-level links. The order matters because later mappers
' resolve local ids through external_id hashtables built from rows that earlier steps produced.
' Incoming transactions arrive either by polling /Messages or through a SignalR hub, and both
' routes run ProcessMessage to filter, deduplicate and map them. Sync watermarks live in
' m_htSettings and are announced so that later runs resume from them.
Imports DataManagerBase
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports System.IO
Imports Ralvaria.Models
Imports Ralvaria.Forms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports System.Data.Common
Imports System.Windows.Forms
Imports Microsoft.AspNet.SignalR.Client
Imports System.Threading
Imports RestSharp

''' <summary>
''' Everything mapped here leaves the class through the inherited Raise... methods (users, badges,
''' groups, readers, activities and so on). The class itself reads the local database with SELECT
''' queries but issues no inserts or updates of its own.
''' </summary>
Public Class RS2RestDataManager : Inherits cBaseDataManager

    Const HDR_USER_AGENT As String = "User-Agent"
    Const PAGINATION_COUNT As Integer = 500
    ''' <summary>
    ''' Returns one row per non-deleted door, with its entry and exit reader plus both zone ids and,
    ''' through subqueries, their names. The readers are joined from the door's
    ''' external_entry_reader_id and external_exit_reader_id to readers.id, and only non-deleted
    ''' readers that carry an external_id are kept. Because these are left joins, a door with no
    ''' usable reader still yields a row with null reader columns. MapActivityData searches this
    ''' table by exitReader and entryReader, and MapUserLastZone searches it by entryReaderId.
    ''' </summary>
    Const sSQLReadersXPE As String = "select r_exit.external_id as exitReader, r_exit.id as exitReaderId,r_exit.name as exitReaderName,
      r_entry.external_id as entryReader,r_entry.id as entryReaderId,r_entry.name as entryReaderName,
      d.id as doorId,d.zone_1_id,d.zone_2_id,(select name from zones where id = d.zone_1_id) as zone_1_name,
     (select name from zones where id = d.zone_2_id) as zone_2_name from doors d
     left join readers r_entry on r_entry.id= d.external_entry_reader_id and r_entry.external_id is not null and r_entry.deleted_at is null
     left join readers r_exit on d.external_exit_reader_id = r_exit.id and r_exit.external_id is not null and r_exit.deleted_at is null where d.deleted_at is null"
    ''' <summary>
    ''' Set by StartWatchingTables and cleared first thing by StopWatchingTables.
    ''' RetrySoftwareEventConnection reads it both before and after its two-second pause, so a stop
    ''' issued during that pause prevents a new SignalR connection from being started.
    ''' </summary>
    Dim m_bSoftwareEventsEnabled As Boolean = False

    ''' <summary>
    ''' Event codes that MapActivityData treats as a granted entry. An incoming EventType found
    ''' neither here nor in accesDeniedType leaves entry_granted at the value a new
    ''' BadgeActivityData starts with.
    ''' </summary>
    Private accessGrantedType() As EventType = New EventType() {
         EventType.etAccessGranted, EventType.etAccessGrantedAPBViolation,
         EventType.etAccessGrantedDoorNotUsed, EventType.etAccessGrantedDoorUnlocked,
         EventType.etAccessGrantedDoubleCard, EventType.etAccessGrantedDoubleCardUncontrolled,
         EventType.etAccessGrantedElevatorDispatched, EventType.etAccessGrantedUnderDuress,
         EventType.etAccessGrantedUnderDuressDoorNotUsed}

    ''' <summary>
    ''' Event codes that MapActivityData treats as a denied entry. This array is checked only after
    ''' the granted list fails to match.
    ''' </summary>
    Private accesDeniedType() As EventType = New EventType() {
         EventType.etAccessDeniedAAMTimeout, EventType.etAccessDeniedAPBViolation,
         EventType.etAccessDeniedAreaDisabled, EventType.etAccessDeniedAreaFull,
         EventType.etAccessDeniedAuthenticationFailure, EventType.etAccessDeniedBiometricVerifyError,
         EventType.etAccessDeniedCardExpired, EventType.etAccessDeniedCardInactive,
         EventType.etAccessDeniedCardNotYetActive, EventType.etAccessDeniedDoorLocked,
         EventType.etAccessDeniedElevatorFloorNotAuthorized, EventType.etAccessDeniedElevatorFloorNotServed,
         EventType.etAccessDeniedElevatorTimeout, EventType.etAccessDeniedElevatorUnknownError,
         EventType.etAccessDeniedInvalidFacCode, EventType.etAccessDeniedInvalidIssueLevel,
         EventType.etAccessDeniedMantrapBusy, EventType.etAccessDeniedNo2ndCard,
         EventType.etAccessDeniedNoAccess, EventType.etAccessDeniedNoBiometricDevice,
         EventType.etAccessDeniedNoBiometricRecord, EventType.etAccessDeniedNoEscortCardPresented,
         EventType.etAccessDeniedUnauthorizedAssets, EventType.etAccessDeniedUnderDuress,
         EventType.etAccessDeniedUnknownCard, EventType.etAccessDeniedUseLimit,
         EventType.etAccessDeniedWrongPIN, EventType.etAccessDeniedWrongTime}

    Private m_sUserAgent As String = "XPressEntry"

    Private m_sApacsSession As String = ""
    ''' <summary>
    ''' Host name of the remote server. It forms the REST base route and the SignalR URL, and it is
    ''' the host that AcceptAllCertifications compares request URIs against.
    ''' </summary>
    Private m_sServer As String = ""
    ''' <summary>
    ''' Optional port. When it is empty, no ":port" part is added to the REST or SignalR URL, so the
    ''' default https port is used.
    ''' </summary>
    Private m_sServerPort As String = ""
    ''' <summary>
    ''' Sent as the PublicKey header on each GET and POST built in the Communication region.
    ''' SetSettings loads it through LoadPasswordField, honouring bEnableProtect.
    ''' </summary>
    Private m_sApiToken As String = ""
    ''' <summary>
    ''' Used together with m_sUsername for HTTP basic authentication on REST calls, and as the
    ''' network credential of the SignalR connection.
    ''' </summary>
    Private m_sPassword As String = ""
    Private m_sUsername As String = ""
    ''' <summary>
    ''' Rows requested per page through the pgsize header. It is also the threshold that keeps the
    ''' paging loops going: a page shorter than this ends the loop. SetSettings sets it to 50 when
    ''' there is no pagesize setting.
    ''' </summary>
    Private m_iPageSize As Integer = 0
    ''' <summary>
    ''' "-1" means all sites: routes stay unscoped and incoming messages are not filtered. Any other
    ''' value is a SiteId. In that case groups, readers and timezones are fetched from
    ''' /Sites/{id}/..., and ProcessMessage drops transactions from other sites.
    ''' </summary>
    Private m_sSelectedSite As String = "-1"
    ''' <summary>
    ''' Highest message SequenceNumber turned into an activity so far, persisted as last_activity.
    ''' While it is 0, polling requests /Messages? without a position; once it is above 0, polling
    ''' requests /Messages/{id}.
    ''' </summary>
    Private m_iLastActivityID As Integer = 0
    Private m_dtLastPartialUpdate As Date = Date.MinValue
    ''' <summary>
    ''' LastModified watermarks for partial cardholder and card downloads, persisted as
    ''' last_user_updated and last_badge_updated. The update methods replace them only when they see
    ''' a newer LastModified.
    ''' </summary>
    Private m_dtLastUserUpdatedTime As Date = Date.MinValue
    Private m_dtLastBadgeUpdatedTime As Date = Date.MinValue
    ''' <summary>
    ''' Time zone in which the server reports and expects local timestamps. Incoming EventDate and
    ''' LastTimeUsed values are converted from it to UTC, and AddActivity converts outgoing UTC
    ''' timestamps back into it. Defaults to the machine's local zone.
    ''' </summary>
    Private m_serverTimezoneInfo As TimeZoneInfo = TimeZoneInfo.Local

    ''' <summary>
    ''' Created anew by each StartSignalRSubscription call. StopSignalRSubscription and
    ''' CloseSignalRConn unsubscribe, stop and dispose them, then set them back to Nothing.
    ''' </summary>
    Private hubConn As HubConnection = Nothing
    Private EventSrvProxy As IHubProxy = Nothing

    ''' <summary>
    ''' True when the validate_ssl setting is False. It decides whether BuildRestClient and
    ''' StartSignalRSubscription install their certificate callbacks.
    ''' </summary>
    Private m_bIgnoreSSLErrors As Boolean = False

    Private m_sFullImportName As String = "DEFAULT"
    Private m_sPartialImportName As String = ""
    Private m_sActivityImportName As String = ""

    ''' <summary>
    ''' When set, request routes, response bodies, POST bodies and error contents are written to the
    ''' verbose log.
    ''' </summary>
    Private m_bOverlyVerboseAPIData As Boolean = False

    ''' <summary>
    ''' Read from enable_data_protect before the API token and password, because LoadPasswordField
    ''' needs it to decide how those stored values are read.
    ''' </summary>
    Private bEnableProtect As Boolean
    ''' <summary>
    ''' When set, cardholder downloads add the filter CardholderStatus eq 1, and 1 is
    ''' CardStatus.Active.
    ''' </summary>
    Private m_bActiveCardholdersOnly As Boolean = False

    ''' <summary>
    ''' Maps a column name under a cardholder's UserColumns to a target. The target is either a
    ''' UserData field name or text containing "(UDF" that names a custom-field number.
    ''' SetUDFsForUser applies the map from within MapUser.
    ''' </summary>
    Private m_htUserCustomFields As New Hashtable

    ''' <summary>
    ''' Background thread started by RetrySoftwareEventConnection to reopen the SignalR connection;
    ''' only the most recent one is referenced here.
    ''' </summary>
    Dim m_tReconnect As System.Threading.Thread = Nothing

#Region "Overridden Database Manager Functions"

    ''' <summary>
    ''' Values of a message's MessageType. ProcessMessage maps only Transaction (0) and passes over
    ''' the other kinds.
    ''' </summary>
    Public Enum MessageTypes
        Transaction = 0
        Alarm = 1
        ReaderChangeOfState = 2
        InputChangeOfState = 3
        OutputChangeOfState = 4
        IpLocksetChangeOfState = 5

    End Enum

    ' Swagger Events enumerator 
    Public Enum EventType
        ''' <summary>
        ''' Codes in the 600s are granted and codes in the 700s are denied. AddActivity sends one of
        ''' these as EventType in the POST body, and MapActivityData compares an incoming EventType
        ''' against the two arrays built from them.
        ''' </summary>
        etAccessGranted = 601
        etAccessGrantedAPBViolation = 602
        etAccessGrantedUnderDuress = 603
        etAccessGrantedDoorNotUsed = 604
        etAccessGrantedAPBViolationDoorNotUsed = 605
        etAccessGrantedUnderDuressDoorNotUsed = 606
        etAccessGrantedDoorUnlocked = 607
        etAccessGrantedDoubleCard = 608
        etAccessGrantedDoubleCardUncontrolled = 609
        etAccessGrantedElevatorDispatched = 610

        etAccessDeniedNoAccess = 701
        etAccessDeniedInvalidFacCode = 702
        etAccessDeniedUnknownCard = 703
        etAccessDeniedCardInactive = 704
        etAccessDeniedCardNotYetActive = 705
        etAccessDeniedCardExpired = 706
        etAccessDeniedWrongTime = 707
        etAccessDeniedWrongPIN = 708
        etAccessDeniedAPBViolation = 709
        etAccessDeniedUnderDuress = 710
        etAccessDeniedNo2ndCard = 711
        etAccessDeniedAreaFull = 712
        etAccessDeniedAreaDisabled = 713
        etAccessDeniedInvalidIssueLevel = 714
        etAccessDeniedUseLimit = 715
        etAccessDeniedUnauthorizedAssets = 716
        etAccessDeniedBiometricVerifyError = 717
        etAccessDeniedNoBiometricRecord = 718
        etAccessDeniedNoBiometricDevice = 719
        etAccessDeniedNoEscortCardPresented = 720
        etAccessDeniedDoorLocked = 721
        etAccessDeniedElevatorFloorNotServed = 722
        etAccessDeniedElevatorFloorNotAuthorized = 723
        etAccessDeniedElevatorTimeout = 724
        etAccessDeniedElevatorUnknownError = 725
        etAccessDeniedMantrapBusy = 726
        etAccessDeniedAAMTimeout = 727
        etAccessDeniedAuthenticationFailure = 728

    End Enum

    ' Swagger Sources enumerator 
    Public Enum SourceType
        ''' <summary>
        ''' Members take implicit values starting at 0, so stAcr, the only source AddActivity sends,
        ''' is 6 in the serialized body.
        ''' </summary>
        stUndefined
        stSystem
        stSCP
        stSIO
        stMP
        stCP
        stAcr
        stTimeZone
        stProcedure
        stTrigger
        stArea
        stOperator
    End Enum

    ''' <summary>
    ''' Compared numerically with CardholderStatus and CardStatus from the API: Inactive is 0,
    ''' Active is 1 and DateBased is 2. DateBased records take their validity from their active and
    ''' expire dates.
    ''' </summary>
    Public Enum CardStatus
        Inactive
        Active
        DateBased
    End Enum

    '' <summary>
    ''  Returns the specific data manager type as set by enum. A unique id should also be added to the DATAMANAGER_TYPE
    ''  enum in the DataManagerBase project. 
    '' </summary>
    '' <returns></returns>
    '' <remarks></remarks>
    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Return modDataManagerEnums.DATAMANAGER_TYPE.RS2_REST
    End Function

    ''' <summary>
    ''' Reads connection and behaviour settings from ht after the base class has processed them. The
    ''' watermark keys last_activity, last_user_updated and last_badge_updated, and the
    ''' custom_fields_users map, are read from m_htSettings instead, so they take whatever the base
    ''' call left there.
    ''' </summary>
    Public Overrides Sub SetSettings(ByVal ht As Hashtable, ByVal dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)
        ' Must come before the token and password lines, because LoadPasswordField receives
        ' bEnableProtect.
        If ht.ContainsKey("enable_data_protect") Then
            bEnableProtect = ht("enable_data_protect")
        End If
        If (ht.Contains("full_import")) Then m_sFullImportName = ht("full_import")

        If (ht.Contains("serverip")) Then m_sServer = ht("serverip")
        If (ht.Contains("port")) Then m_sServerPort = ht("port")
        If (ht.Contains("api_token")) Then m_sApiToken = LoadPasswordField(bEnableProtect, ht("api_token"), Me)
        ' The setting says whether to validate, so it is inverted: validate_ssl = True gives
        ' m_bIgnoreSSLErrors = False.
        If (ht.Contains("validate_ssl")) Then m_bIgnoreSSLErrors = Not ht("validate_ssl")
        If (ht.Contains("username")) Then m_sUsername = ht("username")
        If (ht.Contains("password")) Then m_sPassword = LoadPasswordField(bEnableProtect, ht("password"), Me)

        ' Example: with no pagesize setting the page size is 50. If a download then returns pages
        ' of 50, 50 and 20 rows, the 20-row page ends the loop.
        If (ht.Contains("pagesize")) Then
            m_iPageSize = ht("pagesize")
        Else
            m_iPageSize = 50
        End If

        ' Restores the last processed message sequence number, so polling resumes after it rather
        ' than from the start.
        If (m_htSettings.ContainsKey("last_activity")) Then
            m_iLastActivityID = m_htSettings("last_activity")
        End If

        If ht.Contains("selected_site") Then
            m_sSelectedSite = ht("selected_site")
        Else
            m_sSelectedSite = "-1"
        End If

        ' Without a stored watermark, the start point is ten years before now, so the first
        ' partial run fetches anything modified within the last ten years. The same applies to
        ' cards below.
        If (m_htSettings.ContainsKey("last_user_updated")) Then
            m_dtLastUserUpdatedTime = m_htSettings("last_user_updated")
        Else
            m_dtLastUserUpdatedTime = DateAdd(DateInterval.Year, -10, DateTime.Now())
        End If

        If (m_htSettings.ContainsKey("last_badge_updated")) Then
            m_dtLastBadgeUpdatedTime = m_htSettings("last_badge_updated")
        Else
            m_dtLastBadgeUpdatedTime = DateAdd(DateInterval.Year, -10, DateTime.Now())
        End If

        ' An empty value keeps the machine's local zone. A non-empty id goes to
        ' TimeZoneInfo.FindSystemTimeZoneById, which throws for an id the system does not know.
        ' Nothing here catches that exception, so it reaches the caller of SetSettings.
        If ht.Contains("timezoneinfo") Then
            Dim tzid As String = NullToString(ht("timezoneinfo"), "")
            If Not String.IsNullOrEmpty(tzid) Then
                m_serverTimezoneInfo = TimeZoneInfo.FindSystemTimeZoneById(tzid)
            End If
        End If
        If ht.Contains("verbose_api_data") Then
            m_bOverlyVerboseAPIData = ht("verbose_api_data")
        Else
            m_bOverlyVerboseAPIData = False
        End If

        If ht.Contains("active_cardholders_only") Then
            m_bActiveCardholdersOnly = ht("active_cardholders_only")
        Else
            m_bActiveCardholdersOnly = False
        End If

        ' Presence is tested on ht, but the map is taken from m_htSettings. Without the key,
        ' m_htUserCustomFields keeps its previous value, which is initially an empty Hashtable.
        If ht.Contains("custom_fields_users") Then
            m_htUserCustomFields = m_htSettings("custom_fields_users")
        End If
    End Sub

    '' <summary>
    '' Shows the settings form to setup the connection to the database 
    '' Should be standard as all fields should be included. Can override if needed
    '' </summary>
    '' <returns>Dialog Result for setting if the saving was pressed or the form was cancelled out of.</returns>
    '' <remarks></remarks>
    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim f As New frmRS2RestDataManager
        Return f.ShowRS2RestDataSetup(m_htSettings, Me, g_dbConn)
    End Function

    ''' <summary>
    ''' Pushes local activities first, and pulls remote ones only if the push succeeded or was not
    ''' enabled. The pull position comes from m_iLastActivityID; GetActivitiesFromDM does not use
    ''' the string it is given.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean
        Dim bSuccess As Boolean = True
        RaiseLoggedEvent("Activity Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.VERBOSE)
        If m_bActivitiesToDM Then
            bSuccess = SendXPressEntryActivitiesToDM(sender)
        End If
        If bSuccess And m_bActivitiesFromDM Then
            bSuccess = GetActivitiesFromDM(m_sLastDMActivity)
        End If
        RaiseLoggedEvent("Activity Update Finish:  " & Now.ToLongTimeString, LOG_TYPE.VERBOSE)
        Return bSuccess
    End Function

#End Region

#Region "Activities"

    ''' <summary>
    ''' Description: Pulls activities from DM. Any activites in here should be tested to ensure that the multi-line activities are accounted for. 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetActivitiesFromDM(ByVal sLastUpdate As String) As Boolean

        ' A null response means the GET failed (it has already been logged), and AddMessages
        ' returns False for it.
        Dim jsonResponse As JObject = Nothing
        ' Example: with m_iLastActivityID = 1500 the route is /Messages/1500. With 0 the route is
        ' /Messages?, and the server chooses which messages to return.
        If m_iLastActivityID > 0 Then
            jsonResponse = GetRS2APIDataAsObject(String.Format("/Messages/{0}", m_iLastActivityID))
        Else
            jsonResponse = GetRS2APIDataAsObject("/Messages?")
        End If

        Return AddMessages(jsonResponse)

    End Function

    ''' <summary>
    ''' Processes the messages of one poll in order, stopping at the first that fails. It then hands
    ''' the mapped activities to the host in a single RaiseActivitiesAdded call. The last_activity
    ''' watermark is written back and announced after the loop even if it did not change.
    ''' </summary>
    Private Function AddMessages(ByVal jsonResponse As JObject) As Boolean
        Dim bSuccess As Boolean = True
        Dim lstMainActivities As New List(Of BaseData)
        Dim iLastEventID As Integer = -1
        If jsonResponse Is Nothing Then Return False

        ' The Messages property is re-parsed from its text into a JArray. Each element must be an
        ' object, since the loop variable is typed JObject.
        Dim jrMainQuery As JArray = JArray.Parse(jsonResponse("Messages").ToString)

        If jrMainQuery IsNot Nothing Then
            For Each jsonEvent As JObject In jrMainQuery
                ' After a failure the loop exits, so later messages in this batch are not mapped.
                ' The watermark then reflects only the messages handled before the failure.
                If bSuccess Then
                    bSuccess = ProcessMessage(jsonEvent, lstMainActivities, iLastEventID)
                    ' iLastEventID is shared across the loop and is set only when ProcessMessage
                    ' maps an activity. Skipped messages (another site, a duplicate, a
                    ' non-transaction) therefore leave it as it was. The comparison keeps the
                    ' watermark from moving backwards.
                    If iLastEventID > m_iLastActivityID Then
                        m_iLastActivityID = iLastEventID
                    End If
                Else
                    Exit For
                End If
            Next
            m_htSettings("last_activity") = m_iLastActivityID
            RaiseTableStateChangedFromDataManager("last_activity", m_iLastActivityID)
        End If

        If lstMainActivities.Count > 0 Then
            RaiseActivitiesAdded(lstMainActivities)
            RaiseLoggedEvent("Activities Added", LOG_TYPE.VERBOSE)
        End If

        lstMainActivities.Clear()

        Return bSuccess
    End Function

    ''' <summary>
    ''' Description: If this data manager is set to pull activities, then this function must map the activities. If pulling is disabled, 
    ''' then this should be an empty function.
    ''' </summary>
    ''' <param name="jsonObject"></param>
    ''' <param name="htUsers"></param>
    ''' <param name="htBadges"></param>
    ''' <param name="dtReaders"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MapActivityData(jsonObject As JObject,
                                    htUsers As Hashtable, htBadges As Hashtable, dtReaders As DataTable) As BaseData
        ' Maps one message to a BadgeActivityData. Users, badges and readers are resolved through
        ' the given lookups, keyed by GetExternalIDPrefix() plus the remote id. A lookup that
        ' misses leaves that field at its default and does not stop the mapping. Returns Nothing
        ' only when jsonObject is Nothing.
        Dim activityData As BadgeActivityData = Nothing

        If jsonObject IsNot Nothing Then
            activityData = New BadgeActivityData

            ' Card, cardholder, source and event fields sit in the Transaction sub-object, while
            ' SequenceNumber is read from the top level further down.
            Dim msg As JObject = jsonObject("Transaction")
            Dim sUserID As String = msg("CardholderId")
            Dim sBadgeID As String = msg("CardId")
            Dim sBadgeNumber As String = msg("CardNumber")
            Dim sSourceId As String = msg("SourceId")
            Dim sCardHolder As String = msg("Cardholder")
            Dim sCardNumber As String = msg("CardNumber")
            Dim sReaderLocationName As String = msg("Location")

            ' user_id and user_name are set only when the cardholder is known locally; an unknown
            ' cardholder keeps the default user_id.
            If htUsers IsNot Nothing AndAlso htUsers.ContainsKey(GetExternalIDPrefix() & sUserID) Then
                Dim iUserID As Integer = CInt(htUsers(GetExternalIDPrefix() & sUserID))
                activityData.user_id = iUserID
                activityData.user_name = sCardHolder
            End If

            ' The source reader is looked up first as a door's exit reader and then as its entry
            ' reader. Leaving by the exit reader runs from zone_2 to zone_1, while passing the
            ' entry reader runs from zone_1 to zone_2. Example: for a door with zone_1_id 3 and
            ' zone_2_id 7, its exit reader gives start 7 and end 3, and its entry reader gives
            ' start 3 and end 7.
            If dtReaders IsNot Nothing Then
                ' The search value carries the same prefix as the stored readers.external_id,
                ' because exitReader and entryReader hold those stored external ids.
                Dim sSearchExp As String = "exitReader = '" & GetExternalIDPrefix() & sSourceId & "'"
                Dim foundRows() As System.Data.DataRow
                foundRows = dtReaders.Select(sSearchExp)
                If foundRows.Length > 0 Then
                    activityData.reader_id = NullToInteger(foundRows(0)("exitReaderId"), -1)
                    activityData.door_id = NullToInteger(foundRows(0)("doorId"), -1)
                    activityData.zone_start_id = NullToInteger(foundRows(0)("zone_2_id"), -1)
                    activityData.zone_end_id = NullToInteger(foundRows(0)("zone_1_id"), -1)
                    activityData.zone_start_name = NullToString(foundRows(0)("zone_2_name"), "")
                    activityData.zone_end_name = NullToString(foundRows(0)("zone_1_name"), "")
                Else
                    'if we couldn't find any exit doors then search based on entry
                    sSearchExp = "entryReader = '" & GetExternalIDPrefix() & sSourceId & "'"
                    foundRows = dtReaders.Select(sSearchExp)
                    If foundRows.Length > 0 Then
                        activityData.reader_id = NullToInteger(foundRows(0)("entryReaderId"), -1)
                        activityData.door_id = NullToInteger(foundRows(0)("doorId"), -1)
                        activityData.zone_start_id = NullToInteger(foundRows(0)("zone_1_id"), -1)
                        activityData.zone_end_id = NullToInteger(foundRows(0)("zone_2_id"), -1)
                        activityData.zone_start_name = NullToString(foundRows(0)("zone_1_name"), "")
                        activityData.zone_end_name = NullToString(foundRows(0)("zone_2_name"), "")
                    End If
                End If
                ' Covers both an unmatched reader and a door with no zone on the destination side.
                ' The end zone is forced to -1, and the activity is flagged so that occupancy is
                ' not updated from it.
                If activityData.zone_end_id <= 0 Then
                    activityData.zone_end_id = -1
                    activityData.ignore_occupancy_update = True
                    RaiseLoggedEvent("Map Activity: Card " & activityData.badge_no & " Ignore Empty Area", LOG_TYPE.VERBOSE)
                End If
            Else
                RaiseLoggedEvent("Cannot map reader!!", LOG_TYPE.VERBOSE)
            End If

            ' badge_no and badge_id are filled only for cards known locally. sBadgeNumber and
            ' sCardNumber both read the same CardNumber field.
            If htBadges IsNot Nothing AndAlso htBadges.ContainsKey(GetExternalIDPrefix() & sBadgeID) Then
                activityData.badge_no = sCardNumber
                activityData.badge_id = CInt(htBadges(GetExternalIDPrefix() & sBadgeID))
            End If

            activityData.notes = msg("Description")

            ' EventDate is server-local time. It is converted to UTC with m_serverTimezoneInfo so
            ' that it matches the UTC timestamp checkDuplicateMessage derives from the same field.
            Dim evtDate As DateTime? = msg("EventDate")
            If evtDate.HasValue Then
                Dim evt As Date = NullToDate(evtDate)
                activityData.timestamp = TimeZoneInfo.ConvertTimeToUtc(evt, m_serverTimezoneInfo)
            End If
            'This is a pseudo unique ID since it will be different everytime and this id is what we used to send it back to RS2
            activityData.external_data = jsonObject("SequenceNumber")
            ' The key is CardId, UTC ticks and SourceId joined by underscores, the same form
            ' checkDuplicateMessage builds. A transaction received once by polling and once over
            ' SignalR therefore gives identical keys. Example: card "12", source "5" and ticks
            ' 638000000000000000 give "12_638000000000000000_5". The SequenceNumber stored just
            ' above in external_data is what ProcessMessage parses into the watermark.
            activityData.external_id = sBadgeID & "_" & activityData.timestamp.Ticks & "_" & sSourceId
            ' EventType arrives as text and is matched against the granted list first, then the
            ' denied list. A code in neither list leaves entry_granted untouched.
            Dim sType As String = msg("EventType")
            If accessGrantedType.Contains(sType) Then
                activityData.entry_granted = True
            ElseIf accesDeniedType.Contains(sType) Then
                activityData.entry_granted = False
            End If

        End If

        Return activityData
    End Function

    ''' <summary>
    ''' Returns True when the message should be skipped. A message without a CardId counts as a
    ''' duplicate, so such transactions are not imported. Otherwise the message counts as already
    ''' stored if a non-deleted badge_activities row has the same CardId_ticks_SourceId external_id.
    ''' For a numeric CardId, a row whose badge_no equals it at the same UTC timestamp also counts.
    ''' </summary>
    Private Function checkDuplicateMessage(message As JObject, conn As DbConnection) As Boolean
        Dim msg As JObject = message("Transaction")

        ' Converted to UTC the same way as in MapActivityData, so the ticks in both keys agree for
        ' the same message.
        Dim date1 As DateTime = TimeZoneInfo.ConvertTimeToUtc(NullToDate(msg("EventDate")), m_serverTimezoneInfo)
        Dim cardId As String = CStr(msg("CardId"))
        Dim sourceId As String = CStr(msg("SourceId"))

        If String.IsNullOrEmpty(cardId) Then
            Return True
        End If
        Dim utcTicks As Long = NullToDate(date1).Ticks
        Dim sExternalID As String = cardId & "_" & utcTicks & "_" & sourceId

        ' Single quotes in the key are doubled before it is embedded in the SQL literal.
        Dim sSQLCheckDuplicatExtID As String =
            "SELECT * FROM badge_activities WHERE deleted_at IS NULL AND external_id = '" & sExternalID.Replace("'", "''") & "'"
        Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQLCheckDuplicatExtID, conn, Nothing, "")
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            RaiseLoggedEvent("RS2 Event Already Existing in badge_activities:  ", LOG_TYPE.VERBOSE)
            Return True
        End If

        Dim lCardNo As Long
        If Long.TryParse(cardId, lCardNo) Then
            ' The timestamp literal uses up to seven fractional digits (FFFFFFF drops trailing
            ' zeros), matching the precision of DateTime ticks.
            Dim sSQLCheck As String = "SELECT id from badge_activities where badge_no=" & lCardNo & " AND timestamp='" & Format(NullToDate(date1), "yyyy-MM-dd HH:mm:ss.FFFFFFF") & "'"
            Dim iTotalDupRecords As Integer = g_dbConn.ExecuteScalarQuery(sSQLCheck, "", conn, Nothing, "")
            If iTotalDupRecords > 0 Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Handles one message. It opens its own connection and loads the cardholder and badge mappings
    ''' and the reader/door table. For a non-duplicate Transaction in the selected site, it appends
    ''' the mapped activity and sets iLastEventID to its SequenceNumber. Skipped messages still
    ''' return True; an exception, such as a non-numeric SequenceNumber, returns False. The
    ''' connection is closed in Finally.
    ''' </summary>
    Public Function ProcessMessage(ByVal jsonResponse As JObject, ByRef lstActivities As List(Of BaseData), ByRef iLastEventID As Integer) As Boolean
        Dim bSuccess As Boolean = True
        Dim conn As DbConnection = Nothing
        Dim itemLimit As Integer = m_iPageSize + 1

        conn = g_dbConn.CreateDbConnection("")
        conn.Open()
        Try
            Dim htCardholders As New Hashtable
            ' The mappings and the reader table are reloaded on each call, so a message sees
            ' users, badges and readers that the table updates wrote before it.
            htCardholders = GetTableMappingsIntoHashTable("users", "external_id", False, conn, Nothing)
            Dim htBadges As New Hashtable
            htBadges = GetTableMappingsIntoHashTable("badges", "external_id", False, conn, Nothing)

            Dim dtReaders As DataTable = g_dbConn.GetDataTableBySQL(sSQLReadersXPE, conn, Nothing, "")
            ' MessageType is compared numerically with MessageTypes.Transaction (0); other message
            ' kinds produce no activity.
            If CInt(jsonResponse("MessageType")) = MessageTypes.Transaction Then
                '   Loop Through If There Are Multiple Sites If Site Selected Will Faster Return 
                If Not m_sSelectedSite.Equals("-1") AndAlso Not CType(jsonResponse("Transaction"), JObject)("SiteId").ToString().Trim().Equals(m_sSelectedSite) Then
                    Return bSuccess
                End If
                If checkDuplicateMessage(jsonResponse, conn) Then
                    Return bSuccess
                End If
                Dim activity As BaseData = MapActivityData(jsonResponse, htCardholders, htBadges, dtReaders)
                If activity IsNot Nothing Then
                    lstActivities.Add(activity)
                    ' external_data holds the SequenceNumber set in MapActivityData. Integer.Parse
                    ' throws if it is not an integer, which lands in the Catch and makes the call
                    ' return False.
                    iLastEventID = Integer.Parse(activity.external_data)
                End If
            End If
        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Error In RS2 UpdateActivities:" & ex.Message, LOG_TYPE.ERROR)
        Finally
            If conn IsNot Nothing Then
                If conn.State <> Data.ConnectionState.Closed Then
                    conn.Close()
                    conn.Dispose()
                End If
                conn = Nothing
            End If
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Sends one local activity to the remote /Events endpoint. It checks the badge number and
    ''' picks the remote reader, then turns the outcome and deny notes into an EventType. It reads
    ''' the reader, user and badge rows for their remote ids and posts the serialized body. Missing
    ''' or ambiguous rows give ACTIVITY_RESULT_UNRECOVERABLE, failed queries give
    ''' DATABASE_QUERY_FAIL, and exceptions give TEMPORARY_FAIL with the exception text in sErr.
    ''' </summary>
    Public Overrides Function AddActivity(activityData As ActivityData, sender As Object, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As modXPEModelDataTypes.ACTIVITY_RESULT
        RaiseLoggedEvent("Sending Activity", LOG_TYPE.VERBOSE)
        '' This function allows you to have a single access control to write out to the back end database server.
        '' Otherwise, simply look up data you need in the object for your data manager to send a single line activity. 

        Dim urlPath As String = "/Events"

        Dim ACTIVITY_RESULT As modXPEModelDataTypes.ACTIVITY_RESULT

        Dim action As Integer
        Dim sReaderID As String = activityData.reader_id
        Dim sReaderName As String = activityData.reader_name
        ' Badge numbers that are empty, non-numeric or not positive become -1 or less, and the
        ' activity is rejected as unrecoverable. Example: "00123" gives 123 and proceeds; "" gives
        ' -1 and stops here.
        Dim iBadgeNo As Integer = NullToInteger(activityData.badge_no, -1)
        If iBadgeNo <= 0 Then
            RaiseLoggedEvent("Cannot send an activity with invalid badge no to Access IT.", LOG_TYPE.WARNING)
            Return modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_RESULT_UNRECOVERABLE
        End If
        Dim iFacilityCode As Integer
        Dim UserName As String = NullToString(activityData.user_name, "")
        ' The activity's UTC timestamp is converted into the server's local time, which is the
        ' form the posted EventDate uses.
        Dim timestamp As Date = TimeZoneInfo.ConvertTimeFromUtc(activityData.timestamp, m_serverTimezoneInfo)
        Dim bIsMuster As Boolean = False
        Dim sSQL As String = ""

        Try
            bIsMuster = TypeOf activityData Is MusterActivityData

            If TypeOf activityData Is BadgeActivityData Then
                ' The door row decides which reader the event is reported against, so exactly one
                ' row must come back for the door id.
                sSQL = "SELECT * from doors where id=" & activityData.door_id
                RaiseLoggedEvent("DB Query: " & sSQL, LOG_TYPE.VERBOSE)
                Dim rDoors As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)
                If rDoors Is Nothing Then
                    Return modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_RESULT_DATABASE_QUERY_FAIL
                End If
                If rDoors.Count <> 1 Then
                    sErr = "Activity invalid doors data."
                    Return modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_RESULT_UNRECOVERABLE
                End If

                ' Example: for a door with zone_1_id 3 and zone_2_id 7, an activity ending in zone
                ' 7 is reported on the door's external_entry_reader_id, and one ending in zone 3
                ' on its external_exit_reader_id.
                If NullToInteger(rDoors(0)("zone_2_id"), -1) = activityData.zone_end_id Then
                    'request from map of entry vs exit priority 1 is entry 2 is exit 
                    sReaderID = NullToString(rDoors(0)("external_entry_reader_id"), "")
                Else
                    sReaderID = NullToString(rDoors(0)("external_exit_reader_id"), "")
                End If
            ElseIf bIsMuster Then
                ' For muster activities, the reader's external_muster_reader_id is used when it is
                ' positive; otherwise the activity's own reader id is kept.
                Dim iMusterReaderId As Integer = g_dbConn.GetFieldFromDB("readers", "id = " & activityData.reader_id, g_dbConn.ConnectionString, "external_muster_reader_id", Nothing, conn, trans)
                If iMusterReaderId > 0 Then
                    sReaderID = iMusterReaderId
                Else
                    sReaderID = activityData.reader_id
                End If
            End If

            Dim message As String = ""
            If TypeOf activityData Is BadgeActivityData Then
                ' Deny reasons are matched in order against the upper-cased notes, and the first
                ' match wins; a missing user (user_id below 1) outranks any text. Example: notes
                ' "Badge expired" contain "EXPIRED" and give etAccessDeniedCardExpired (706).
                ' "Badge lost" gives etAccessDeniedUnknownCard (703). Unmatched text keeps
                ' etAccessDeniedNoAccess (701) with the message "Access Denied".
                If activityData.entry_granted Then
                    action = EventType.etAccessGranted
                    message = "Access Granted"
                Else
                    action = EventType.etAccessDeniedNoAccess
                    message = "Access Denied No Access"
                    Dim sDenyError As String = NullToString(activityData.notes, "")
                    If activityData.user_id < 1 Then
                        action = EventType.etAccessDeniedUnknownCard
                        message = "Access Denied Unknown Card"
                    ElseIf sDenyError.ToUpper.Contains("NOT ACTIVE YET") Then
                        action = EventType.etAccessDeniedDoorLocked
                        message = "Access Denied Door Locked"
                    ElseIf sDenyError.ToUpper.Contains("EXPIRED") Then
                        action = EventType.etAccessDeniedCardExpired
                        message = "Access Denied Card Expired"
                    ElseIf sDenyError.ToUpper.Contains("DENY ANTIPASSBACK") Then
                        action = EventType.etAccessDeniedAPBViolation
                        message = "Access Denied APB Violation"
                    ElseIf sDenyError.ToUpper.Contains("INVALID FACILITY CODE") Then
                        action = EventType.etAccessDeniedInvalidFacCode
                        message = "Access Denied Invalid Fac Code"
                    ElseIf sDenyError.ToUpper.Contains("NOT AT THIS TIME") Then
                        action = EventType.etAccessDeniedWrongTime
                        message = "Access Denied Wrong Time"
                    ElseIf sDenyError.ToUpper.Contains("DISABLED") Then
                        action = EventType.etAccessDeniedNoAccess
                        message = "Access Denied No Access"
                    ElseIf sDenyError.ToUpper.Contains("LOST") Then
                        action = EventType.etAccessDeniedUnknownCard
                        message = "Access Denied Unknown Card"
                    ElseIf sDenyError.ToUpper.Contains("INACTIVE") Then
                        action = EventType.etAccessDeniedCardInactive
                        message = "Access Denied Card Inactive"
                    Else
                        action = EventType.etAccessDeniedNoAccess
                        message = "Access Denied"
                    End If
                End If
            Else
                ' Activities that are not badge activities, muster ones included, use only the
                ' granted/denied flag.
                If activityData.entry_granted Then
                    action = EventType.etAccessGranted
                    message = "Access Granted"
                Else
                    ' Authentication fail is the only base event we would give for filtering purposes.
                    action = EventType.etAccessDeniedAuthenticationFailure
                    message = "Access Denied"
                End If
            End If

            ' sReaderID is empty when the chosen reader column of the door row is null.
            If sReaderID = "" Then
                sErr = "Activity invalid door missing reader."
                Return modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_RESULT_UNRECOVERABLE
            End If

            ' The chosen reader must resolve to exactly one local row. Its external_data, which
            ' MapReaderData filled with the reader's SiteID, becomes the event's SiteId, and its
            ' name becomes EventLocation.
            sSQL = "Select * from readers where id = " & sReaderID
            Dim rTestReaders As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)
            If rTestReaders Is Nothing Then
                Return modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_RESULT_DATABASE_QUERY_FAIL
            End If
            If rTestReaders.Count <> 1 Then
                sErr = "Activity invalid readers data."
                Return modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_RESULT_UNRECOVERABLE
            End If
            Dim sExternalReaderId As String = RemoveDMPrefix(NullToString(rTestReaders(0)("external_id"), ""))
            Dim sZoneId As String = NullToString(rTestReaders(0)("external_data"), "")
            sReaderName = NullToString(rTestReaders(0)("name"), "")
            Dim sUserExternalId As String = ""
            ' With a known user, the remote cardholder id and the name sent come from the users
            ' row (first and last name), replacing the activity's user_name.
            If activityData.user_id > 0 Then
                sSQL = "Select * from users where id = " & activityData.user_id
                Dim rTestCardholders As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)
                If rTestCardholders Is Nothing Then
                    Return modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_RESULT_DATABASE_QUERY_FAIL
                End If
                If rTestCardholders.Count <> 1 Then
                    sErr = "Activity invalid users data."
                    Return modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_RESULT_UNRECOVERABLE
                End If
                sUserExternalId = RemoveDMPrefix(NullToString(rTestCardholders(0)("external_id"), ""))
                UserName = NullToString(rTestCardholders(0)("first_name"), "") & " " & NullToString(rTestCardholders(0)("last_name"), "")
            End If

            Dim sCardId As String = ""
            ' The badge must match exactly one non-deleted row, narrowed to the activity's user
            ' when there is one. Its remote card id and facility code go into the body.
            If Not String.IsNullOrEmpty(activityData.badge_no) Then
                sSQL = "SELECT * FROM badges WHERE badge_no = '" & activityData.badge_no.Replace("'", "''") & "' AND deleted_at IS NULL"
                If activityData.user_id > 0 Then
                    sSQL &= " AND user_id = " & activityData.user_id
                End If
                Dim rTestCards As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)
                If rTestCards Is Nothing Then
                    Return modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_RESULT_DATABASE_QUERY_FAIL
                End If
                If rTestCards.Count <> 1 Then
                    sErr = "Activity invalid badges data."
                    Return modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_RESULT_UNRECOVERABLE
                End If
                sCardId = RemoveDMPrefix(NullToString(rTestCards(0)("external_id"), ""))
                iFacilityCode = NullToInteger(rTestCards(0)("facility_code"), -1)
            End If

            ' EventDate is server-local with up to seven fractional digits, SourceType is stAcr
            ' (6), and CardNumber is the numeric badge number parsed above. AnnunciationType and
            ' Priority are fixed values.
            Dim sJsonBody As String = JsonConvert.SerializeObject(New RS2EventPostData With {.SiteId = sZoneId, .EventType = action, .EventDate = timestamp.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF"), .SourceType = SourceType.stAcr, .AnnunciationType = 1, .Priority = 0, .EventDescription = message, .Cardholder = UserName, .CardId = sCardId, .CardNumber = iBadgeNo, .CardholderId = sUserExternalId, .FacilityCode = iFacilityCode, .EventLocation = sReaderName})

            ' PostRS2APIData fills sErr on failure and returns SUCCESS, FAIL for an HTTP 500, or
            ' TEMPORARY_FAIL for other failures.
            ACTIVITY_RESULT = PostRS2APIData(urlPath, sJsonBody, sErr)
            If m_bOverlyVerboseAPIData Then
                RaiseLoggedEvent("Post Data: " & sJsonBody, LOG_TYPE.VERBOSE)
            End If
        Catch ex As Exception
            ACTIVITY_RESULT = modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_RESULT_TEMPORARY_FAIL
            sErr = "Send Activity Failed " & vbNewLine & GetExceptionText(ex, 25)
        End Try


        Return ACTIVITY_RESULT

    End Function

#End Region

#Region "Table Updates"

    ''' <summary>
    ''' Refreshes groups, readers, companies, timezones and intervals in full, then cardholders,
    ''' cards and access-level links in partial mode. Each step runs only while every earlier step
    ''' succeeded.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        RaiseLoggedEvent("Partial Table Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.VERBOSE)
        Dim bSuccess As Boolean
        bSuccess = True

        Dim lstMainUsers As New List(Of BaseData)
        Dim lstMainBadges As New List(Of BaseData)
        Dim lstMainGroups As New List(Of BaseData)
        Dim lstMainReaders As New List(Of BaseData)
        Dim lstMainDoors As New List(Of BaseData)

        ' Dependent Tables. If Groups Was Updated.. Partial Groups are updated then all the dependent tables will updated as well 
        Dim lstMainGroupsUsers As New List(Of BaseData)
        Dim lstMainGroupsReaders As New List(Of BaseData)
        If bSuccess Then bSuccess = UpdateGroups(lstMainGroups)

        If bSuccess Then bSuccess = UpdateReaders(lstMainReaders, lstMainDoors)

        If bSuccess Then bSuccess = UpdateCompanies()
        If bSuccess Then bSuccess = UpdateTimeZones()
        If bSuccess Then bSuccess = UpdateTimeZonesIntervals()

        ' All Final Tables LIKE Users , Badges  etc.. must be last tables on partial due dependency 
        If bSuccess Then bSuccess = UpdateUsersAndPictures(lstMainUsers, True)
        If bSuccess Then bSuccess = UpdateBadges(lstMainBadges, True)
        ' Receives the users and cards gathered by the two calls above and rebuilds access-level
        ' links only for their cardholders. It empties both lists.
        If bSuccess Then bSuccess = UpdateUserGroups(lstMainBadges, lstMainUsers, True)

        RaiseLoggedEvent("Partial Table Update Finish:  " & Now.ToLongTimeString, LOG_TYPE.VERBOSE)
        Return True
    End Function

    ''' <summary>
    ''' Full refresh: checks connectivity first, then runs the same chain as the partial update in
    ''' full mode, with removal detection. Finally it fetches the reader/timezone grants of each
    ''' locally mapped access level. A failing step stops the steps after it, and the combined
    ''' result is returned.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean


        RaiseLoggedEvent("Full Table Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.VERBOSE)

        Dim sErr As String = ""
        Dim bSuccess As Boolean = True

        Dim lstMainUsers As New List(Of BaseData)
        Dim lstMainBadges As New List(Of BaseData)
        Dim lstMainGroups As New List(Of BaseData)
        Dim lstMainReaders As New List(Of BaseData)
        Dim lstMainDoors As New List(Of BaseData)

        ' Dependent Tables
        Dim lstMainGroupsUsers As New List(Of BaseData)
        Dim lstMainGroupsReaders As New List(Of BaseData)

        ' GetStatus requests SystemInformation; if the server is unreachable, nothing else runs.
        bSuccess = GetStatus(sErr)

        Dim lstMainZones As New List(Of BaseData)

        If bSuccess Then bSuccess = UpdateGroups(lstMainGroups)

        If bSuccess Then bSuccess = UpdateReaders(lstMainReaders, lstMainDoors)

        If bSuccess Then bSuccess = UpdateCompanies()
        If bSuccess Then bSuccess = UpdateTimeZones()
        If bSuccess Then bSuccess = UpdateTimeZonesIntervals()

        ' All Final Tables LIKE Users , Badges  etc.. must be last tables on partial due dependency 
        Dim lstMainCardHolderGroupAccess As New List(Of BaseData)
        If bSuccess Then bSuccess = UpdateUsersAndPictures(lstMainUsers)
        If bSuccess Then bSuccess = UpdateBadges(lstMainBadges)
        If bSuccess Then bSuccess = UpdateUserGroups(lstMainBadges, lstMainUsers)
        ' Full Group Reader Update is Required For Full Updates
        If bSuccess Then bSuccess = UpdateGroupReadersTimeZones()

        RaiseLoggedEvent("Full Table Update Finish:  " & Now.ToLongTimeString, LOG_TYPE.VERBOSE)


        Return bSuccess
    End Function

    ''' <summary>
    ''' Refreshes one list after a connectivity check. bPartial is not consulted, so users and cards
    ''' are fetched in full mode, including removal detection. A list without a matching case under
    ''' Case Else returns False with an explanatory sErr.
    ''' </summary>
    Public Overrides Function UpdateSingleTable(sender As Object, listName As modDataManagerEnums.LISTS, bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean

        Dim bSuccess As Boolean = False
        bSuccess = GetStatus(sErr)

        If bSuccess Then
            bSuccess = False
            Select Case listName

                Case modDataManagerEnums.LISTS.GROUPS
                    Dim lstMainGroups As New List(Of BaseData)
                    bSuccess = UpdateGroups(lstMainGroups)

                Case modDataManagerEnums.LISTS.READERS
                    Dim lstMainReaders As New List(Of BaseData)
                    Dim lstMainDoors As New List(Of BaseData)
                    bSuccess = UpdateReaders(lstMainReaders, lstMainDoors)

                Case modDataManagerEnums.LISTS.USERS
                    Dim lstMainUsers As New List(Of BaseData)
                    bSuccess = UpdateUsersAndPictures(lstMainUsers)

                Case modDataManagerEnums.LISTS.BADGES
                    Dim lstMainBadges As New List(Of BaseData)
                    bSuccess = UpdateBadges(lstMainBadges)

                Case modDataManagerEnums.LISTS.GROUPS_READERS
                    bSuccess = UpdateGroupReadersTimeZones()

                Case modDataManagerEnums.LISTS.TIMEZONES
                    bSuccess = UpdateTimeZones()

                Case modDataManagerEnums.LISTS.TIMEZONE_INTERVALS
                    bSuccess = UpdateTimeZonesIntervals()

                Case modDataManagerEnums.LISTS.GROUPS_USERS

                Case Else
                    bSuccess = False
                    sErr = "Single Table Update not supported for " & listName.ToString
            End Select
        End If

        Return bSuccess

    End Function

    ''' <summary>
    ''' Reachability test: a GET of SystemInformation, relative to the /v1.0/ base, that returns a
    ''' parsable JSON object counts as connected. HTTP failures return Nothing and exceptions are
    ''' caught, and both give False. sErr is not written.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = False
        Dim bConnected As Boolean = False
        Dim client As RestClient = BuildRestClient()
        Try
            If GetRS2APIDataAsObject("SystemInformation") IsNot Nothing Then
                bConnected = True
            End If
            If bConnected Then
                bSuccess = True
            Else
                bSuccess = False
            End If
        Catch ex As Exception
            bSuccess = False
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Entry point for messages taken from the host's queue. The stored string is deserialized back
    ''' into the message object, and ProcessMessage appends any activity to lstOut. The watermark is
    ''' advanced and announced when it grew. The return value reflects deserialization only;
    ''' ProcessMessage logs its own failures.
    ''' </summary>
    Public Overrides Function ProcessMessageQueueSoftwareEventList(obj As Object, ByRef lstOut As List(Of BaseData), conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        RaiseLoggedEvent("ProcessMessageQueueSoftwareEventList", LOG_TYPE.VERBOSE)
        Dim bSuccess As Boolean = True
        Dim jsonMessage As JObject = CType(DeserializeSoftwareEventObject(CStr(obj)), JObject)
        If jsonMessage Is Nothing Then
            sErr = "Error in Deserialization"
            Return False
        End If

        Dim iLastEventID As Integer = m_iLastActivityID
        ProcessMessage(jsonMessage, lstOut, iLastEventID)
        If iLastEventID > m_iLastActivityID Then
            m_iLastActivityID = iLastEventID
            m_htSettings("last_activity") = m_iLastActivityID
            RaiseTableStateChangedFromDataManager("last_activity", m_iLastActivityID)
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Downloads cardholders page by page, mapping each to a user and its first image to a picture.
    ''' Users and pictures are raised per page, and the newest LastModified is then stored as the
    ''' new watermark. Full, successful runs also compare against local users and pictures to raise
    ''' removals.
    ''' </summary>
    Private Function UpdateUsersAndPictures(ByRef lstMainUsers As List(Of BaseData), Optional ByVal bPartial As Boolean = False) As Boolean
        Dim bSuccess As Boolean = True
        Dim jrMainQuery As JArray = Nothing
        Dim lstMainPictures As New List(Of BaseData)
        ' Starting at the page size makes the loop run at least once. iOffset counts pages (0, 1,
        ' 2 and so on) and is sent in the offset header. If the pages returned hold 50, 50 and 20
        ' rows, the 20-row page ends the loop. If the last page is full, one more request must
        ' come back short or empty.
        Dim iItemsReturned As Integer = m_iPageSize
        Dim iOffset As Integer = 0
        Dim htCompanyMapping As New Hashtable
        Dim dtMaxCardholderDate As Date = Date.MinValue
        Dim lstUsers As New List(Of BaseData)(m_iPageSize)
        Dim lstPictures As New List(Of BaseData)(m_iPageSize)
        Try

            ' A failure here is logged and marks the run as failed, but downloading continues,
            ' with cardholders left without a company.
            Using conn As DbConnection = g_dbConn.CreateDbConnection("")
                conn.Open()
                htCompanyMapping = GetTableMappingsIntoHashTable("companies", "external_id", False, conn, Nothing)
            End Using
        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Failed to Get Company Mapping " & ex.Message, LOG_TYPE.ERROR)
        End Try

        Try

            Dim sSearchFilter As String = ""
            sSearchFilter = ""
            If m_bActiveCardholdersOnly Then
                sSearchFilter = "CardholderStatus eq 1"
            End If

            Dim sFilter As String = ""
            If bPartial Then
                ' Partial runs filter by LastModified greater than the stored watermark, formatted
                ' with up to seven fractional digits, combined with the active-only condition.
                sFilter = String.Format("filter=LastModified gt '{0}' AND {1}", m_dtLastUserUpdatedTime.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF"), sSearchFilter)
            Else
                sFilter = sSearchFilter
            End If

            While (iItemsReturned >= m_iPageSize)
                jrMainQuery = GetRS2APIDataAsArray(String.Format("/cardholders?includeAllData=true&{0}", sFilter), m_iPageSize, iOffset)
                ' A failed request returns Nothing. The loop then ends and the run counts as
                ' failed, which also suppresses removal detection below.
                If jrMainQuery IsNot Nothing AndAlso TypeOf jrMainQuery Is JArray Then
                    For Each item As JObject In jrMainQuery
                        Dim user As BaseData = MapUser(item, htCompanyMapping)
                        If user IsNot Nothing Then
                            lstUsers.Add(user)
                            If dtMaxCardholderDate < NullToDate(item("LastModified")) Then
                                dtMaxCardholderDate = NullToDate(item("LastModified"))
                            End If
                            ' Only the first image is considered. MapPictureData returns Nothing
                            ' unless it is type 1 with valid base64 data. The picture is linked to
                            ' its user through a user_id dependency, and an id-only copy is kept
                            ' for the later removal comparison.
                            Dim userJsonImages As JArray = item("Images")
                            If userJsonImages.Count > 0 Then
                                Dim jsonImage As JObject = CType(userJsonImages(0), JObject)
                                'Picture
                                If jsonImage IsNot Nothing Then
                                    Dim pic As PictureData = MapPictureData(jsonImage, user.external_id)
                                    If pic IsNot Nothing Then
                                        lstPictures.Add(pic)
                                        user.lstDependencies.Add(New BaseDataDependency("user_id", pic, ""))
                                        Dim remove_pic As New PictureData
                                        remove_pic.external_id = pic.external_id
                                        lstMainPictures.Add(remove_pic)
                                    End If
                                End If
                            End If
                        End If
                    Next

                    iItemsReturned = jrMainQuery.Count
                    iOffset += 1

                    If lstUsers.Count > 0 Then
                        RaiseUsersUpdated(lstUsers, Nothing)
                        RaiseLoggedEvent("Users added : " & iOffset * iItemsReturned, LOG_TYPE.VERBOSE)
                    End If
                    If lstPictures.Count > 0 Then
                        RaisePicturesUpdated(lstPictures)
                    End If
                    ' Per-page lists are moved into the caller's list and cleared, so the next
                    ' page starts empty. lstMainUsers later feeds removal detection and
                    ' UpdateUserGroups.
                    lstMainUsers.AddRange(lstUsers)
                    lstUsers.Clear()
                    lstPictures.Clear()
                Else
                    iItemsReturned = 0
                    bSuccess = False
                End If
            End While
            ' The watermark moves only after all pages are read, and only forward. An exception
            ' before this point leaves it unchanged.
            If dtMaxCardholderDate > m_dtLastUserUpdatedTime Then
                m_dtLastUserUpdatedTime = dtMaxCardholderDate
                m_htSettings("last_user_updated") = m_dtLastUserUpdatedTime
                RaiseTableStateChangedFromDataManager("last_user_updated", m_dtLastUserUpdatedTime)
            End If

        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Failed to Get Users Data " & ex.Message, LOG_TYPE.ERROR)
        End Try

        ' Removal detection needs the complete set of remote records, so it runs only after a
        ' successful full download.
        If bSuccess AndAlso Not bPartial Then

            Dim lstMainUsersRemoved As List(Of BaseData) = GetDeletedRecords("users", lstMainUsers, True, Nothing)
            If (lstMainUsersRemoved IsNot Nothing) AndAlso (lstMainUsersRemoved.Count > 0) Then
                RaiseUsersRemoved(lstMainUsersRemoved)
            End If
            Dim lstMainPicturesRemoved As List(Of BaseData) = GetDeletedRecords("pictures", lstMainPictures, True, Nothing)

            If lstMainPicturesRemoved IsNot Nothing AndAlso lstMainPicturesRemoved.Count > 0 Then
                RaisePicturesRemoved(lstMainPicturesRemoved)
            End If
        End If

        Return bSuccess

    End Function

    ''' <summary>
    ''' Description: Uses /timezones to get timezone mapping and then calls Get on /timezones/{id} to return weekly times
    ''' </summary>
    ''' <returns></returns>
    Private Function UpdateTimeZonesIntervals() As Boolean
        ' For each locally known timezone, it fetches /Timezones/{id} and maps each entry of
        ' Intervals, linking it to the local timezone id. A failed or empty response is passed
        ' over. A first element that cannot be used as an object marks the run as failed.
        Dim bSuccess As Boolean = True
        Dim lstMainTimezoneIntervals As New List(Of BaseData)
        Dim htTimezones As New Hashtable
        Try
            Using conn As DbConnection = g_dbConn.CreateDbConnection("")
                conn.Open()
                htTimezones = GetTableMappingsIntoHashTable("timezones", "external_id", False, conn, Nothing)
            End Using
            For Each timezone As DictionaryEntry In htTimezones
                ' Mapping keys are stored external ids carrying the local prefix, which
                ' RemoveDMPrefix strips before they go into the route.
                Dim jrTimezone = GetRS2APIDataAsArray("/Timezones/" & RemoveDMPrefix(timezone.Key.ToString), 0, 0)
                If jrTimezone IsNot Nothing AndAlso jrTimezone.Count > 0 Then
                    Dim jsonTimezone As JObject = CType(jrTimezone.Item(0), JObject)
                    If jsonTimezone IsNot Nothing Then
                        Dim jArrTimeZoneInterval = CType(jsonTimezone.Item("Intervals"), JArray)
                        If jArrTimeZoneInterval IsNot Nothing Then
                            For Each jsonTimeZoneInterval As JObject In jArrTimeZoneInterval
                                Dim timezoneInterval As BaseData = MapTimezoneIntervalData(jsonTimeZoneInterval, timezone)
                                If timezoneInterval IsNot Nothing Then
                                    lstMainTimezoneIntervals.Add(timezoneInterval)
                                End If
                            Next
                        End If
                    Else
                        bSuccess = False
                    End If
                End If
            Next
        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Failed to Get TimezoneInterval Data " & ex.Message, LOG_TYPE.ERROR)
        End Try

        ' Removals are raised only after a fully successful pass, and before the updates. Updates
        ' gathered before a failure are still raised.
        If bSuccess Then
            Dim lstMainTimezoneIntervalsRemoved As List(Of BaseData) = GetDeletedRecords("timezone_intervals", lstMainTimezoneIntervals, True, Nothing)
            If lstMainTimezoneIntervalsRemoved.Count > 0 Then
                RaiseTimezoneIntervalsRemoved(lstMainTimezoneIntervalsRemoved)
            End If
        End If

        If lstMainTimezoneIntervals.Count > 0 Then
            RaiseTimezoneIntervalsUpdated(lstMainTimezoneIntervals)
            lstMainTimezoneIntervals.Clear()
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' For each locally known access level, it fetches /AccessLevels/{id} and maps each
    ''' AccessLevelDetails entry into a group–reader–timezone grant, resolving all three to local
    ''' ids. A failed request marks the run as failed, so no removals are raised, yet the grants
    ''' already collected are still raised as updates.
    ''' </summary>
    Private Function UpdateGroupReadersTimeZones() As Boolean
        Dim bSuccess As Boolean = True
        Dim lstMainGroupReaders As New List(Of BaseData)
        Dim htGroups = New Hashtable
        Dim htReaders = New Hashtable
        Dim htTimezones = New Hashtable
        Try
            Using conn As DbConnection = g_dbConn.CreateDbConnection("")
                conn.Open()
                htGroups = GetTableMappingsIntoHashTable("groups", "external_id", False, conn, Nothing)
                htReaders = GetTableMappingsIntoHashTable("readers", "external_id", False, conn, Nothing)
                htTimezones = GetTableMappingsIntoHashTable("timezones", "external_id", False, conn, Nothing)
            End Using

            For Each key In htGroups
                Dim jrGroupReader = GetRS2APIDataAsArray("/AccessLevels/" + RemoveDMPrefix(key.Key), 0, 0)
                If jrGroupReader IsNot Nothing AndAlso TypeOf jrGroupReader Is JArray Then
                    If jrGroupReader.Count > 0 Then
                        Dim jrGroupReaderTimeZones = CType(CType(jrGroupReader(0), JObject)("AccessLevelDetails"), JArray)
                        If jrGroupReaderTimeZones.Count > 0 Then
                            For Each jsonGroupReaderTimeZone As JObject In jrGroupReaderTimeZones
                                Dim grouputimezone As BaseData = MapGroupReadersTimeZones(jsonGroupReaderTimeZone, htGroups, htReaders, htTimezones)
                                If grouputimezone IsNot Nothing Then
                                    lstMainGroupReaders.Add(grouputimezone)
                                End If
                            Next
                        End If
                    End If
                Else
                    bSuccess = False
                End If
            Next
        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Failed to Get Reader Groups: " & ex.Message, LOG_TYPE.ERROR)
        End Try
        If bSuccess Then
            Dim lstMainGroupReadersRemoved As List(Of BaseData) = GetDeletedRecords("groups_readers", lstMainGroupReaders, True, Nothing)
            If lstMainGroupReadersRemoved.Count > 0 Then
                RaiseGroupsReadersRemoved(lstMainGroupReadersRemoved)
                lstMainGroupReadersRemoved.Clear()
            End If
        End If
        If lstMainGroupReaders.Count > 0 Then
            RaiseGroupsReadersUpdated(lstMainGroupReaders)
            lstMainGroupReaders.Clear()
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Rebuilds cardholder-to-access-level links for the cardholders in lstUsers plus the
    ''' cardholders of the cards in lstBadges. For each, /Cardholders/{id} gives the direct levels
    ''' and /Cards/{id} gives each card's levels. Both become GroupUserData with external_id
    ''' userExternalId_levelId. Existing non-deleted groups_users rows not produced this time are
    ''' raised as removed; in partial mode only the visited cardholders' rows are considered.
    ''' </summary>
    Private Function UpdateUserGroups(ByRef lstBadges As List(Of BaseData), ByRef lstUsers As List(Of BaseData), Optional ByVal bPartial As Boolean = False) As Boolean
        Dim htUsers As New Hashtable
        Dim htGroups As New Hashtable
        Dim bSuccess As Boolean = True
        Dim jrMainQueryCard As JArray = Nothing
        Dim jrMainQueryCardholderAccessLevel As JArray = Nothing
        Dim lstMainGroupUser As New List(Of BaseData)
        Dim lstCardHolders As New List(Of Integer)
        Dim iUserId As Integer = -1
        Dim lstMainGroupUserRemoved As New List(Of BaseData)
        Dim hsPartialGroupIDS As New HashSet(Of String)
        Dim sSql As String = ""

        Try
            Using conn As DbConnection = g_dbConn.CreateDbConnection("")
                conn.Open()
                htUsers = GetTableMappingsIntoHashTable("users", "external_id", False, conn, Nothing)
                htGroups = GetTableMappingsIntoHashTable("groups", "external_id", False, conn, Nothing)
                sSql = "Select external_id, external_data, external_data_2, id, user_id,group_id FROM groups_users WHERE external_id Is Not NULL AND deleted_at IS NULL"
                Dim dtCardholderGroupAccess As DataTable = g_dbConn.GetDataTableBySQL(sSql, conn, Nothing, "")
            End Using
            ' User Group Partial Has to Be Step 1 As We NEED IDs of the partially updates users Records 
            Dim iMaxArraySize As Integer = 1000
            ' The lists are walked in slices of 1000 through Skip/Take, and each entry still
            ' reaches the set. The HashSet collapses a cardholder named by several users or cards
            ' into one request.
            Dim iUDSize As Integer = lstUsers.Count - 1

            For i = 0 To iUDSize Step iMaxArraySize
                Dim lstTempUsers As IEnumerable(Of BaseData) = lstUsers.Skip(i).Take(iMaxArraySize)
                For Each usr In lstTempUsers
                    hsPartialGroupIDS.Add(usr.external_id)
                Next
            Next
            ' Both lists are passed ByRef and are emptied for the caller.
            lstUsers.Clear()

            Dim iABSize As Integer = lstBadges.Count - 1
            For i = 0 To iABSize Step iMaxArraySize
                Dim lstTempBadges As IEnumerable(Of BaseData) = lstBadges.Skip(i).Take(iMaxArraySize)
                For Each bdg In lstTempBadges
                    Dim sBadgeUserID As String = NullToString(bdg.external_data, "")
                    If Not String.IsNullOrEmpty(sBadgeUserID) Then
                        ' A card's external_data holds its CardholderId (set in MapBadges), so a
                        ' cardholder whose card changed is revisited even when the cardholder
                        ' record did not change.
                        hsPartialGroupIDS.Add(sBadgeUserID)
                    End If
                Next
            Next
            lstBadges.Clear()

            For Each sUserID As String In hsPartialGroupIDS
                jrMainQueryCardholderAccessLevel = GetRS2APIDataAsArray("/Cardholders/" & sUserID, 0, 0)
                If jrMainQueryCardholderAccessLevel IsNot Nothing AndAlso TypeOf jrMainQueryCardholderAccessLevel Is JArray Then
                    If jrMainQueryCardholderAccessLevel.Count > 0 Then
                        Dim jsonUserAccessLevels As JObject = CType(jrMainQueryCardholderAccessLevel(0), JObject)
                        ' A cardholder with no local mapping yields CInt(Nothing), which is 0, as
                        ' the user id.
                        iUserId = CInt(htUsers(GetExternalIDPrefix() & sUserID))
                        Dim jrCardholderAccessLevels = CType(jsonUserAccessLevels("CardholderAccessLevels"), JArray)
                        If jrCardholderAccessLevels.Count > 0 Then
                            'User Access Levels
                            For Each jsonCardholderAccessLevel As JObject In jrCardholderAccessLevels
                                Dim cardholderAccess As GroupUserData = CType(MapGroupUsersData(jsonCardholderAccessLevel, "Cardholder", iUserId, sUserID, htGroups), GroupUserData)
                                ''to avoid dublicate accesslevels added 
                                If Not lstMainGroupUser.Contains(cardholderAccess) AndAlso (cardholderAccess IsNot Nothing) Then
                                    lstMainGroupUser.Add(cardholderAccess)
                                End If
                            Next
                        End If

                        ' Badges Access Levels 
                        Dim jrCardholderCards = CType(jsonUserAccessLevels("CardholderCards"), JArray)
                        If jrCardholderCards IsNot Nothing AndAlso jrCardholderCards.Count > 0 Then
                            For Each cardholderCard In jrCardholderCards
                                Dim sCardID As String = cardholderCard.Item("CardId").ToString
                                jrMainQueryCard = GetRS2APIDataAsArray("/Cards/" & sCardID, 0, 0)
                                If jrMainQueryCard IsNot Nothing AndAlso TypeOf jrMainQueryCard Is JArray Then
                                    If jrMainQueryCard.Count > 0 Then
                                        Dim jsonCardAccessLevels As JObject = CType(jrMainQueryCard(0), JObject)
                                        Dim jrBadgeAccessLevels = CType(jsonCardAccessLevels("CardAccessLevels"), JArray)
                                        If jrBadgeAccessLevels IsNot Nothing AndAlso jrBadgeAccessLevels.Count > 0 Then
                                            For Each badgeAccess As JToken In jrBadgeAccessLevels
                                                ' Card-level entries use the card's own CardholderId
                                                ' in their key and are tagged CardAccess in
                                                ' external_data.
                                                Dim cardAccess As GroupUserData = CType(MapGroupUsersData(CType(badgeAccess, JObject), "Card", iUserId, jsonCardAccessLevels("CardholderId").ToString(), htGroups), GroupUserData)
                                                ''to avoid dublicate accesslevels added 
                                                If Not lstMainGroupUser.Contains(cardAccess) AndAlso (cardAccess IsNot Nothing) Then
                                                    lstMainGroupUser.Add(cardAccess)
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            Next

                        End If
                        ' Partial runs collect the local ids they visit, so that the removal query
                        ' below is scoped to them.
                        If bPartial Then
                            lstCardHolders.Add(iUserId)
                        End If
                    Else
                        bSuccess = False
                    End If
                Else
                    RaiseLoggedEvent("Failed to Download Card Access Info for User : " & sUserID, LOG_TYPE.ERROR)
                    bSuccess = False
                End If
            Next

            Dim dtUserGroups As DataTable
            If bPartial Then
                sSql = String.Format("Select * from groups_users where external_id is not null and deleted_at is null and user_id in ({0}) ", String.Join(",", lstCardHolders))
            Else
                sSql = "Select * from groups_users where external_id is not null and deleted_at is null"
            End If
            dtUserGroups = g_dbConn.GetDataTableBySQL(sSql, Nothing, Nothing, "")
            Dim hsExistingGroupsUsers As New HashSet(Of String)
            ' Stored groups_users external ids carry the local prefix, so the ids produced here
            ' are prefixed before comparison. Example: cardholder 45 and access level 9 give 45_9,
            ' which is compared as the prefix followed by 45_9.
            For Each foundbadge As BaseData In lstMainGroupUser
                If foundbadge IsNot Nothing Then hsExistingGroupsUsers.Add(GetExternalIDPrefix() & foundbadge.external_id)
            Next
            If dtUserGroups IsNot Nothing Then
                For Each dr As DataRow In dtUserGroups.Rows
                    Dim sExternalID As String = dr("external_id")
                    If Not hsExistingGroupsUsers.Contains(sExternalID) Then
                        Dim b As New BaseData
                        b.external_id = sExternalID
                        lstMainGroupUserRemoved.Add(b)
                    End If
                Next
            End If
            ' Updates are raised even after a failed request, but removals only when every
            ' cardholder was read. Otherwise the links of an unread cardholder would be missing
            ' from the comparison set.
            If lstMainGroupUser.Count > 0 Then
                RaiseGroupsUsersUpdated(lstMainGroupUser)
            End If
            If bSuccess Then
                If lstMainGroupUserRemoved IsNot Nothing AndAlso lstMainGroupUserRemoved.Count > 0 Then
                    RaiseGroupsUsersRemoved(lstMainGroupUserRemoved)
                End If
            End If

        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Failed to Get Badges " & ex.Message, LOG_TYPE.ERROR)
            Return bSuccess
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Downloads access levels in one unpaged request, from /AccessLevels or, with a site selected,
    ''' from /Sites/{id}/AccessLevels. They are mapped to groups keyed by AccessLevelID, with the
    ''' SiteID in external_data.
    ''' </summary>
    Private Function UpdateGroups(ByRef lstGroups As List(Of BaseData)) As Boolean
        Dim bSuccess As Boolean = True
        Dim jrMainQuery As JArray = Nothing
        If m_sSelectedSite.Equals("-1") Then
            jrMainQuery = GetRS2APIDataAsArray("/AccessLevels", 0, 0)
        Else
            jrMainQuery = GetRS2APIDataAsArray(String.Format("/Sites/{0}/AccessLevels", m_sSelectedSite), 0, 0)
        End If

        If jrMainQuery IsNot Nothing AndAlso TypeOf jrMainQuery Is JArray Then
            If jrMainQuery.Count > 0 Then
                For Each item As JObject In jrMainQuery
                    Dim group As GroupData = MapGroupData(item)
                    If group IsNot Nothing Then
                        lstGroups.Add(group)
                    End If
                Next
            End If
        Else
            bSuccess = False
        End If

        ' Removals are detected only after a successful download, and are raised before the
        ' updates.
        If bSuccess Then
            Dim lstMainGroupsRemoved As List(Of BaseData) = GetDeletedRecords("groups", lstGroups, True, Nothing)
            If lstMainGroupsRemoved.Count > 0 Then
                RaiseGroupsRemoved(lstMainGroupsRemoved)
            End If
        End If
        If lstGroups.Count > 0 Then
            RaiseGroupsUpdated(lstGroups)
        End If

        Return bSuccess

    End Function

    ''' <summary>
    ''' Downloads readers page by page, site-scoped when a site is selected. Each mapped reader also
    ''' yields a door with the same external id, linked through an external_entry_reader_id
    ''' dependency. Readers and doors are raised per page. After a successful run, local readers and
    ''' doors absent from the download are raised as removed.
    ''' </summary>
    Private Function UpdateReaders(ByRef lstMainReaders As List(Of BaseData), ByRef lstMainDoors As List(Of BaseData)) As Boolean
        ' Starts as False and becomes True with the first successful page; a later failure sets it
        ' back to False and ends the loop.
        Dim bSuccess As Boolean = False
        Dim jrMainQuery As JArray = Nothing
        Dim iItemsReturned As Integer = m_iPageSize
        Dim iOffset As Integer = 0
        Dim lstReaders As New List(Of BaseData)(m_iPageSize)
        Dim lstDoors As New List(Of BaseData)(m_iPageSize)
        While (iItemsReturned >= m_iPageSize)
            Try
                If m_sSelectedSite.Equals("-1") Then
                    jrMainQuery = GetRS2APIDataAsArray("/Readers", m_iPageSize, iOffset)
                Else
                    jrMainQuery = GetRS2APIDataAsArray(String.Format("/Sites/{0}/Readers", m_sSelectedSite), m_iPageSize, iOffset)
                End If
                If jrMainQuery IsNot Nothing AndAlso TypeOf jrMainQuery Is JArray Then
                    bSuccess = True
                    If jrMainQuery.Count > 0 Then
                        iItemsReturned = jrMainQuery.Count
                        iOffset += 1
                        For Each item As JObject In jrMainQuery
                            If item IsNot Nothing Then
                                Dim r As ReaderData = MapReaderData(item)
                                If r IsNot Nothing Then
                                    lstReaders.Add(r)
                                    Dim door As DoorData = MapDoorFromReader(item)
                                    If door IsNot Nothing Then
                                        lstDoors.Add(door)
                                    End If
                                    r.lstDependencies.Add(New BaseDataDependency("external_entry_reader_id", door, ""))
                                End If
                            End If
                        Next
                        If lstReaders.Count > 0 Then
                            RaiseReadersUpdated(lstReaders)
                            lstMainReaders.AddRange(lstReaders)
                            lstReaders.Clear()
                        End If
                        If lstDoors.Count > 0 Then
                            ' The door update passes zone_1_id, zone_2_id and
                            ' external_exit_reader_id to the base class as a column list.
                            RaiseDoorsUpdated(lstDoors, New List(Of String)(New String() {"zone_1_id", "zone_2_id", "external_exit_reader_id"}))
                            lstMainDoors.AddRange(lstDoors)
                            lstDoors.Clear()
                        End If
                    Else
                        iItemsReturned = 0
                    End If
                Else
                    RaiseLoggedEvent("Failed to Download Readers.  Size- " & m_iPageSize & " Offset- " & iOffset, LOG_TYPE.ERROR)
                    bSuccess = False
                    iItemsReturned = 0
                End If
            Catch ex As Exception
                RaiseLoggedEvent("Failed to Download Readers.  Size- " & m_iPageSize & " Offset- " & iOffset & " message- " & ex.Message, LOG_TYPE.ERROR)
                bSuccess = False
                iItemsReturned = 0
            End Try
        End While
        If bSuccess Then
            Dim lstMainReadersRemoved As List(Of BaseData) = GetDeletedRecords("readers", lstMainReaders, True, Nothing)
            If lstMainReadersRemoved.Count > 0 Then
                RaiseReadersRemoved(lstMainReadersRemoved)
            End If
            Dim lstMainDoorsRemoved As List(Of BaseData) = GetDeletedRecords("doors", lstMainDoors, True, Nothing)
            If lstMainDoorsRemoved.Count > 0 Then
                RaiseDoorsRemoved(lstMainDoorsRemoved)
            End If

        End If

        Return bSuccess

    End Function

    ''' <summary>
    ''' Downloads companies in one unpaged request, raising removals after a success and then
    ''' updates. UpdateUsersAndPictures later resolves CompanyId through the companies mapping these
    ''' rows produce.
    ''' </summary>
    Private Function UpdateCompanies() As Boolean
        Dim bSuccess As Boolean = True
        Dim lstMainCompanies As New List(Of BaseData)
        Dim jrMainQuery As JArray = GetRS2APIDataAsArray("/Companies", 0, 0)

        If jrMainQuery IsNot Nothing AndAlso TypeOf jrMainQuery Is JArray Then
            If jrMainQuery.Count > 0 Then
                For Each item As JObject In jrMainQuery
                    If item IsNot Nothing Then
                        Dim company As CompanyData = MapCompanyData(item)
                        If company IsNot Nothing Then
                            lstMainCompanies.Add(company)
                        End If
                    End If
                Next
            End If
        Else
            bSuccess = False
        End If

        If bSuccess Then
            Dim lstMainCompaniesRemoved As List(Of BaseData) = GetDeletedRecords("companies", lstMainCompanies, True, Nothing)
            If lstMainCompaniesRemoved.Count > 0 Then
                RaiseCompaniesRemoved(lstMainCompaniesRemoved)
            End If
        End If

        If lstMainCompanies.Count > 0 Then
            RaiseCompaniesUpdated(lstMainCompanies)
            lstMainCompanies.Clear()
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Follows the same pattern as UpdateGroups, but for timezones: one unpaged request,
    ''' site-scoped when a site is selected, then removals after a success and then updates.
    ''' UpdateTimeZonesIntervals works from the local timezones these produce.
    ''' </summary>
    Private Function UpdateTimeZones() As Boolean
        Dim bSuccess As Boolean = True
        Dim lstMainTimezones As New List(Of BaseData)
        Dim jrMainQuery As JArray = Nothing
        If m_sSelectedSite.Equals("-1") Then
            jrMainQuery = GetRS2APIDataAsArray("/Timezones", 0, 0)
        Else
            jrMainQuery = GetRS2APIDataAsArray(String.Format("/Sites/{0}/Timezones", m_sSelectedSite), 0, 0)
        End If

        If jrMainQuery IsNot Nothing AndAlso TypeOf jrMainQuery Is JArray Then
            If jrMainQuery.Count > 0 Then
                For Each item As JObject In jrMainQuery
                    If item IsNot Nothing Then
                        Dim timezone As TimezoneData = MapTimezoneData(item)
                        If timezone IsNot Nothing Then
                            lstMainTimezones.Add(timezone)
                        End If
                    End If
                Next
            End If
        Else
            bSuccess = False
        End If

        If bSuccess Then
            Dim lstMainTimezonesRemoved As List(Of BaseData) = GetDeletedRecords("timezones", lstMainTimezones, True, Nothing)
            If lstMainTimezonesRemoved.Count > 0 Then
                RaiseTimezonesRemoved(lstMainTimezonesRemoved)
            End If
        End If

        If lstMainTimezones.Count > 0 Then
            RaiseTimezonesUpdated(lstMainTimezones)
            lstMainTimezones.Clear()
        End If

        Return bSuccess

    End Function

    ''' <summary>
    ''' Downloads cards page by page, filtered by LastModified in partial mode. Each card is mapped
    ''' against a table of local users, which gives it a user id and possibly an invalid reason.
    ''' Cards are raised per page, and the card watermark advances after each page, so progress from
    ''' earlier pages survives a later failure. Full, successful runs then raise removals.
    ''' </summary>
    Private Function UpdateBadges(ByRef lstMainBadges As List(Of BaseData), Optional ByVal bPartial As Boolean = False) As Boolean
        Dim htBadgeTypes As New Hashtable
        Dim odicGroupMapping As New Hashtable
        Dim htDoors As New Hashtable
        Dim bSuccess As Boolean = True
        Dim jrMainQuery As JArray = Nothing
        Dim iItemsReturned As Integer = m_iPageSize
        Dim iOffset As Integer = 0

        Dim lstBadges As New List(Of BaseData)
        Dim lstBadgeGroups As New List(Of BaseData)

        Dim dtMaxCardholderDate As Date = Date.MinValue

        Dim dtUsers As DataTable = Nothing
        Dim htUserCards As New Hashtable

        Try
            Using conn As DbConnection = g_dbConn.CreateDbConnection("")
                conn.Open()
                htBadgeTypes = GetTableMappingsIntoHashTable("badge_types", "external_id", False, conn, Nothing)

                ' The local user table is keyed by the stored external_id, which carries the local
                ' prefix; MapBadges looks up each card's CardholderId with that prefix added.
                Dim sSql As String = "Select external_id, id, active FROM users WHERE external_id Is Not NULL "
                dtUsers = g_dbConn.GetDataTableBySQL(sSql, conn, Nothing, "")
                If dtUsers IsNot Nothing AndAlso dtUsers.Rows.Count > 0 Then
                    For Each drUser As DataRow In dtUsers.Rows
                        Dim userData As New UserData
                        userData.id = NullToInteger(drUser("id"), -1)
                        userData.external_id = NullToString(drUser("external_id"), "")
                        userData.active = NullToString(drUser("active"), "")
                        htUserCards(drUser("external_id")) = userData
                    Next
                End If
            End Using

            While (iItemsReturned >= m_iPageSize)
                If bPartial Then
                    jrMainQuery = GetRS2APIDataAsArray(String.Format("/cards?filter=LastModified gt '{0}'", m_dtLastBadgeUpdatedTime.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")), m_iPageSize, iOffset)
                Else
                    jrMainQuery = GetRS2APIDataAsArray("/cards", m_iPageSize, iOffset)
                End If
                If jrMainQuery IsNot Nothing AndAlso TypeOf jrMainQuery Is JArray Then
                    If jrMainQuery.Count > 0 Then
                        For Each item As JObject In jrMainQuery
                            Dim sCardholderId As String = CStr(item.GetValue("CardholderId", StringComparison.OrdinalIgnoreCase))
                            Dim badge As BadgeData = MapBadges(item, htUserCards, htBadgeTypes)
                            If badge IsNot Nothing Then
                                lstBadges.Add(badge)
                                If dtMaxCardholderDate < NullToDate(item("LastModified")) Then
                                    dtMaxCardholderDate = NullToDate(item("LastModified"))
                                End If
                            End If
                        Next
                        iItemsReturned = jrMainQuery.Count
                        iOffset += 1

                        If dtMaxCardholderDate > m_dtLastBadgeUpdatedTime Then
                            m_dtLastBadgeUpdatedTime = dtMaxCardholderDate
                            m_htSettings("last_badge_updated") = m_dtLastBadgeUpdatedTime
                            RaiseTableStateChangedFromDataManager("last_badge_updated", m_dtLastBadgeUpdatedTime)
                        End If

                        If lstBadges.Count > 0 Then
                            RaiseBadgesUpdated(lstBadges)
                            lstMainBadges.AddRange(lstBadges)
                            lstBadges.Clear()
                        End If
                    Else
                        iItemsReturned = 0
                    End If
                Else
                    RaiseLoggedEvent("Failed to Download Cards.  Size- " & m_iPageSize & " Offset- " & iOffset, LOG_TYPE.ERROR)
                    bSuccess = False
                    iItemsReturned = 0
                End If

            End While

            If bSuccess AndAlso Not bPartial Then

                Dim lstMainBadgesRemoved As List(Of BaseData) = GetDeletedRecords("badges", lstMainBadges, True, Nothing)
                If (lstMainBadgesRemoved IsNot Nothing) AndAlso (lstMainBadgesRemoved.Count > 0) Then
                    RaiseBadgesRemoved(lstMainBadgesRemoved)
                End If
            End If

        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Failed to Get Badges " & ex.Message, LOG_TYPE.ERROR)
            Return bSuccess
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Runs the occupancy pull when it is enabled and reports the outcome only in the log; the
    ''' caller receives True whatever happened.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
        RaiseLoggedEvent("Occupancy Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.VERBOSE)
        Dim bSuccess As Boolean
        If m_bPullOccupancy Then
            bSuccess = UpdateUsersOccupancy()
            If bSuccess Then
                RaiseLoggedEvent("Successfully Updated XPE Occupancy: " & Now.ToLongTimeString, LOG_TYPE.VERBOSE)
            Else
                RaiseLoggedEvent("Failed to Update XPE Occupancy: " & Now.ToLongTimeString, LOG_TYPE.ERROR)
            End If
        End If
        RaiseLoggedEvent("Occupancy Update Finish:  " & Now.ToLongTimeString, LOG_TYPE.VERBOSE)
        Return True
    End Function

    ''' <summary>
    ''' For each locally mapped user, it fetches the cardholder's cards, turns each card's last
    ''' granted use into a last-zone record and keeps the most recent one. It then raises all
    ''' records together. Returns True when at least one request succeeded and at least one record
    ''' was produced.
    ''' </summary>
    Private Function UpdateUsersOccupancy() As Boolean
        Dim bSuccess As Boolean = False
        Dim htXPEUsers As New Hashtable
        Dim htXPEReaders As New Hashtable
        Dim htXPEZones As New Hashtable

        Dim conn As DbConnection = Nothing
        Dim lstMainUsersLastZones As New List(Of BaseData)
        Try
            Dim dtReaders As DataTable
            conn = g_dbConn.CreateDbConnection("")
            conn.Open()
            htXPEUsers = GetTableMappingsIntoHashTable("users", "external_id", True, conn, Nothing)
            ' Readers are keyed by name, because a card's LastPlaceUsed names the reader rather
            ' than giving its id.
            htXPEReaders = GetTableMappingsIntoHashTable("readers", "name", False, conn, Nothing)
            htXPEZones = GetTableMappingsIntoHashTable("zones", "external_id", False, conn, Nothing)
            '' Grab the readers, go from firstLast as this will be used by Last_Seen
            dtReaders = g_dbConn.GetDataTableBySQL(sSQLReadersXPE, conn, Nothing, "")
            For Each drUser As DictionaryEntry In htXPEUsers
                Dim jrReaders As JArray = GetRS2APIDataAsArray(String.Format("/cardholders/{0}/Cards", RemoveDMPrefix(drUser.Key)), 0, 0)
                If jrReaders IsNot Nothing AndAlso TypeOf jrReaders Is JArray Then
                    bSuccess = True
                    Dim userLZ As UserLastZoneData = Nothing
                    For Each jrReader As JObject In jrReaders
                        If jrReader IsNot Nothing Then
                            Dim tmp As UserLastZoneData = MapUserLastZone(jrReader, htXPEReaders, htXPEZones, dtReaders)
                            If tmp IsNot Nothing Then
                                ' Keeps the record with the latest current_zone_timestamp.
                                ' Example: one card last used at 08:00 and another at 09:30 leave
                                ' the 09:30 record.
                                If userLZ IsNot Nothing AndAlso tmp.current_zone_timestamp > userLZ.current_zone_timestamp Then
                                    userLZ = tmp
                                ElseIf userLZ Is Nothing Then
                                    userLZ = tmp
                                End If
                            End If
                        End If
                    Next
                    If userLZ IsNot Nothing Then
                        lstMainUsersLastZones.Add(userLZ)
                    End If
                End If
            Next
            If lstMainUsersLastZones.Count > 0 Then
                RaiseUsersLastZoneUpdated(lstMainUsersLastZones, False)
                lstMainUsersLastZones.Clear()
            Else
                bSuccess = False
            End If

        Catch ex As Exception
            bSuccess = False
        Finally
            If conn IsNot Nothing Then
                If conn.State <> Data.ConnectionState.Closed Then
                    conn.Close()
                    conn.Dispose()
                End If
                conn = Nothing
            End If
        End Try
        Return bSuccess
    End Function

#Region "Mappings"

    ''' <summary>
    ''' Builds a UserData from a cardholder. Status 0 is inactive, 1 is active, and 2 (DateBased) is
    ''' active while the expire date is still ahead. Example: a DateBased cardholder whose expire
    ''' date was yesterday gets active = False. The company is resolved through the companies
    ''' mapping, and UserColumns fill the custom fields.
    ''' </summary>
    Private Function MapUser(userJsonObject As JObject, htCompanies As Hashtable) As BaseData

        Dim newUser As New UserData

        If userJsonObject IsNot Nothing Then

            newUser.first_name = userJsonObject("FirstName")
            newUser.last_name = userJsonObject("LastName")
            newUser.mi = userJsonObject("MiddleInitial")
            newUser.external_id = userJsonObject("CardholderId")

            Dim sId As String = userJsonObject("CompanyId")
            If sId IsNot Nothing AndAlso htCompanies.Count > 0 AndAlso htCompanies.ContainsKey(GetExternalIDPrefix() & sId) Then
                newUser.company_id = NullToInteger(htCompanies(GetExternalIDPrefix() & sId), -1)
            End If

            Dim iStatus As Integer = CInt(userJsonObject("CardholderStatus"))
            If iStatus = CardStatus.DateBased Then

                If Not String.IsNullOrEmpty(userJsonObject("CardholderActiveDate").ToString()) Then
                    newUser.start_date = CDate(NullToDate(userJsonObject("CardholderActiveDate")).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF"))
                End If
                If Not String.IsNullOrEmpty(userJsonObject("CardholderExpireDate").ToString()) Then
                    newUser.end_date = CDate(NullToDate(userJsonObject("CardholderExpireDate")).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF"))
                End If

                If newUser.end_date < DateTime.Now Then
                    newUser.active = False
                Else
                    newUser.active = True
                End If
            ElseIf iStatus = CardStatus.Inactive Then
                newUser.active = False
            Else
                newUser.active = True
            End If
            ' Custom fields are applied only when the cardholder carries UserColumns, as it does
            ' in the includeAllData download.
            If userJsonObject.ContainsKey("UserColumns") Then
                Dim userJColumns As JObject = CType(userJsonObject("UserColumns"), JObject)
                Call SetUDFsForUser(newUser, m_htUserCustomFields, userJColumns)
            End If

            Return newUser
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Handles each configured column whose target is non-blank and whose value exists in
    ''' UserColumns. A target containing "(UDF" is turned into a number by ParseUDFText, and the
    ''' non-empty value is stored under that number. Any other target is the name of a UserData
    ''' field, which is set by reflection. The resulting table replaces ud.htCustomFields even when
    ''' it ends up empty.
    ''' </summary>
    Private Sub SetUDFsForUser(ByRef ud As UserData, htTypeFields As Hashtable, jObjectFields As JObject)
        If jObjectFields IsNot Nothing AndAlso jObjectFields.Count > 0 Then
            If htTypeFields IsNot Nothing AndAlso htTypeFields.Count > 0 Then
                Dim ht As New Hashtable
                Dim t As Type = GetType(UserData)
                For Each skey As String In htTypeFields.Keys
                    If Not String.IsNullOrWhiteSpace(skey) Then
                        Dim sval As String = htTypeFields(skey)
                        If Not String.IsNullOrWhiteSpace(sval) Then
                            Dim Value As String = CStr(jObjectFields(skey))
                            If Value IsNot Nothing Then
                                If sval.Contains("(UDF") Then
                                    Dim sUDFStr As String = cBaseDataManager.ParseUDFText(sval)
                                    If Not String.IsNullOrEmpty(sUDFStr) Then
                                        Dim iUDFNo As Integer = -1
                                        Int32.TryParse(sUDFStr, iUDFNo)
                                        If Value IsNot Nothing AndAlso Not String.IsNullOrEmpty(NullToString(Value, "")) Then
                                            ht(iUDFNo) = Value
                                        End If
                                    End If
                                Else
                                    t.GetField(sval).SetValue(ud, Value)
                                End If
                            End If
                        End If
                    End If
                Next
                ud.htCustomFields = ht
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only images of ImageType 1 become pictures. ImageData is decoded from base64, and
    ''' undecodable data or another image type gives Nothing. The picture shares the user's external
    ''' id and keeps ImageID in external_data.
    ''' </summary>
    Public Function MapPictureData(userImageJsonResponse As JObject, idExternal As String) As PictureData
        Dim newPicture As New PictureData
        newPicture.external_id = idExternal
        If CInt(userImageJsonResponse.Item("ImageType")) = 1 Then
            newPicture.external_data = userImageJsonResponse.Item("ImageID")
            Dim bytes As Byte() = Nothing
            Try
                bytes = Convert.FromBase64String(userImageJsonResponse.Item("ImageData"))
            Catch ex As Exception
                bytes = Nothing
            End Try
            If bytes IsNot Nothing Then
                newPicture.picture = bytes
            Else
                newPicture = Nothing
            End If
        Else
            newPicture = Nothing
        End If
        Return newPicture
    End Function

    ''' <summary>
    ''' Access levels become groups, with SiteID stored in external_data.
    ''' </summary>
    Public Function MapGroupData(jsonObject As JObject) As GroupData
        Dim newGroup As New GroupData
        If jsonObject IsNot Nothing Then
            newGroup.external_id = jsonObject.Item("AccessLevelID")
            newGroup.name = jsonObject.Item("AccessLevelName")
            newGroup.external_data = jsonObject.Item("SiteID")
            Return newGroup
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The key userExternalId_levelId identifies a link whichever way it was granted. external_data
    ''' records CardholderAccess or CardAccess, and external_data_2 holds the level id. group_id is
    ''' set only when the level is known locally. Exceptions are logged and give Nothing.
    ''' </summary>
    Private Function MapGroupUsersData(jsonObject As JObject, source As String, userId As String, userExternalId As String,
                                      htGroups As Hashtable) As BaseData
        Dim groupUser As GroupUserData = Nothing
        Try
            If jsonObject IsNot Nothing Then
                groupUser = New GroupUserData

                Dim sAccessLevelId As String = jsonObject.Item("AccessLevelID")

                Dim sGroupUserExternalID As String = userExternalId & "_" & sAccessLevelId

                If source.Equals("Cardholder") Then
                    groupUser.external_data = "CardholderAccess"
                Else
                    groupUser.external_data = "CardAccess"
                End If

                groupUser.external_id = sGroupUserExternalID
                groupUser.external_data_2 = sAccessLevelId
                groupUser.user_id = userId
                If htGroups IsNot Nothing AndAlso htGroups.ContainsKey(GetExternalIDPrefix() & sAccessLevelId) Then
                    groupUser.group_id = htGroups(GetExternalIDPrefix() & sAccessLevelId)
                End If
            End If
        Catch ex As Exception
            groupUser = Nothing
            RaiseLoggedEvent("Error Occured in Groups Users mapping!!" & ex.Message, LOG_TYPE.ERROR)
        End Try
        Return groupUser
    End Function

    ''' <summary>
    ''' SiteID is stored in external_data; AddActivity later sends it as the event's SiteId.
    ''' </summary>
    Public Function MapReaderData(jsonObject As JObject) As ReaderData
        Dim newReader As New ReaderData
        If jsonObject IsNot Nothing Then
            Dim ExternalID As String = jsonObject.Item("ReaderID")
            Dim name As String = jsonObject.Item("ReaderName")
            Dim Site As String = jsonObject.Item("SiteID")

            newReader.external_id = ExternalID
            newReader.name = name
            newReader.external_data = Site

            Return newReader
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Maps one AccessLevelDetails entry, keyed by AccessLevelDetailID, to local group, reader and
    ''' timezone ids. An id missing from its mapping leaves that field at its default. Exceptions
    ''' give Nothing without logging.
    ''' </summary>
    Private Function MapGroupReadersTimeZones(jsonObject As JObject, htGroups As Hashtable, htReaders As Hashtable, htTimezones As Hashtable) As GroupReaderData
        Dim newGroupReader As GroupReaderData = Nothing
        Try
            If jsonObject IsNot Nothing Then
                Dim sAccessLevelId As String = jsonObject.Item("AccessLevelID")
                newGroupReader = New GroupReaderData
                newGroupReader.external_id = jsonObject.Item("AccessLevelDetailID")
                If htGroups.ContainsKey(GetExternalIDPrefix() & sAccessLevelId) Then
                    newGroupReader.group_id = htGroups(GetExternalIDPrefix() & sAccessLevelId)
                End If
                Dim sReaderID As String = jsonObject.Item("ReaderID")
                Dim sTimeZoneID As String = jsonObject.Item("TimezoneID")
                If htReaders.ContainsKey(GetExternalIDPrefix() & sReaderID) Then
                    newGroupReader.reader_id = htReaders(GetExternalIDPrefix() & sReaderID)
                End If
                If htTimezones.ContainsKey(GetExternalIDPrefix() & sTimeZoneID) Then
                    newGroupReader.timezone_id = htTimezones(GetExternalIDPrefix() & sTimeZoneID)
                End If
                Return newGroupReader
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Each reader gets a door that uses the reader's id as its external id and the reader name
    ''' prefixed with "dr_".
    ''' </summary>
    Public Function MapDoorFromReader(jsonObject As JObject) As DoorData
        Dim newDoor As New DoorData
        If jsonObject IsNot Nothing Then
            Dim ReaderExternalID As String = jsonObject.Item("ReaderID")
            Dim name As String = jsonObject.Item("ReaderName")
            newDoor.external_id = ReaderExternalID
            newDoor.name = "dr_" & name


            Return newDoor
        Else
            Return Nothing
        End If
    End Function

    Public Function MapCompanyData(jsonObject As JObject) As CompanyData
        Dim newCompany As New CompanyData
        If jsonObject IsNot Nothing Then
            Dim id As String = jsonObject.Item("CompanyId")
            Dim name As String = jsonObject.Item("CompanyName")
            newCompany.external_id = id
            newCompany.name = name
            Return newCompany
        Else
            Return Nothing
        End If

    End Function

    Public Function MapTimezoneData(jsonObject As JObject) As TimezoneData
        Dim newTimezone As New TimezoneData
        If jsonObject IsNot Nothing Then
            Dim extID As String = jsonObject.Item("TimezoneId")
            Dim name As String = jsonObject.Item("TimezoneName")
            Dim siteID As String = jsonObject.Item("SiteId")
            newTimezone.external_id = extID
            newTimezone.name = name
            newTimezone.external_data = siteID
            Return newTimezone
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Start and end times are parsed as DateTimeOffset and only their DateTime part is kept, so
    ''' the clock time is used as written and the offset is dropped. Day flags go through
    ''' NullToBoolean. Parse failures are logged and give Nothing.
    ''' </summary>
    Private Function MapTimezoneIntervalData(jsonObject As JObject, timezone As DictionaryEntry) As TimezoneIntervalData
        Try
            If jsonObject IsNot Nothing Then
                Dim timezoneExtID As String = timezone.Key.ToString
                Dim newTimezoneInterval As New TimezoneIntervalData
                newTimezoneInterval.external_id = jsonObject.Item("IntervalId")
                newTimezoneInterval.timezone_id = timezone.Value
                Dim startTimeDTOffset As DateTimeOffset = DateTimeOffset.Parse(NullToString(jsonObject.Item("StartTime"), ""))
                Dim startTime As DateTime = startTimeDTOffset.DateTime
                Dim endTimeDTOffset As DateTimeOffset = DateTimeOffset.Parse(NullToString(jsonObject.Item("EndTime"), ""))
                Dim endTime As DateTime = endTimeDTOffset.DateTime
                newTimezoneInterval.start_time = startTime
                newTimezoneInterval.end_time = endTime
                newTimezoneInterval.sunday = NullToBoolean(jsonObject.Item("Sunday"))
                newTimezoneInterval.monday = NullToBoolean(jsonObject.Item("Monday"))
                newTimezoneInterval.tuesday = NullToBoolean(jsonObject.Item("Tuesday"))
                newTimezoneInterval.wednesday = NullToBoolean(jsonObject.Item("Wednesday"))
                newTimezoneInterval.thursday = NullToBoolean(jsonObject.Item("Thursday"))
                newTimezoneInterval.friday = NullToBoolean(jsonObject.Item("Friday"))
                newTimezoneInterval.saturday = NullToBoolean(jsonObject.Item("Saturday"))
                Return newTimezoneInterval
            Else
                Return Nothing
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Error Occured in Timezone Interval mapping!!" & ex.Message, LOG_TYPE.ERROR)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Maps a card. The invalid reason is first set from the local user, then overwritten by the
    ''' card's own status. Inactive gives "INACTIVE BADGE ", and DateBased with a past expiry gives
    ''' "EXPIRATION DATE EXCEEDED: " plus the date. Example: a card with status 0 belonging to an
    ''' inactive user ends up with "INACTIVE BADGE ".
    ''' </summary>
    Public Function MapBadges(jsonObject As JObject, htusers As Hashtable, Optional htBadgeTypes As Hashtable = Nothing) As BadgeData

        Dim newBadge As New BadgeData
        Try
            If jsonObject IsNot Nothing Then
                Dim extId As String = NullToString(jsonObject("CardId"), "")
                Dim badgeNo As String = NullToString(jsonObject("CardNumber"), "")
                newBadge.external_id = extId
                newBadge.badge_no = badgeNo
                ' CardStatus is converted from text to Integer. A missing value makes the
                ' conversion throw, so the card is logged and Nothing is returned.
                Dim status As Integer = NullToString(jsonObject("CardStatus"), "")
                If status = CardStatus.DateBased Then
                    newBadge.activation_date = CDate(NullToDate(jsonObject("ActiveDate")).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF"))
                    newBadge.expiration_date = CDate(NullToDate(jsonObject("ExpireDate")).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF"))
                End If
                Dim cardHolderID = NullToString(jsonObject("CardholderId"), "")
                newBadge.external_data = cardHolderID
                newBadge.facility_code = NullToString(jsonObject("FacilityCode"), "")

                If htusers IsNot Nothing AndAlso htusers.ContainsKey(GetExternalIDPrefix() & cardHolderID) Then
                    Dim u As New UserData
                    ' The lookup values are the UserData objects that UpdateBadges built from the
                    ' users table.
                    u = htusers.Item(GetExternalIDPrefix() & cardHolderID)
                    newBadge.user_id = u.id
                    If u.active = False Then
                        newBadge.invalid = "INACTIVE USER "
                    End If
                End If

                If status = CardStatus.Inactive Then
                    newBadge.invalid = "INACTIVE BADGE "
                ElseIf status = CardStatus.DateBased Then
                    If newBadge.expiration_date < DateTime.Now Then
                        newBadge.invalid = "EXPIRATION DATE EXCEEDED: " & NullToDate(jsonObject("ExpireDate")).ToShortDateString
                    End If
                End If

            Else
                newBadge = Nothing
            End If
        Catch ex As Exception
            newBadge = Nothing
            RaiseLoggedEvent("Error Occured in User Badge mapping!!" & ex.Message, LOG_TYPE.ERROR)
        End Try

        Return newBadge
    End Function

    ''' <summary>
    ''' Description: maps occupancy lastzone information from jason file
    ''' </summary>
    ''' <param name="jsonObject">object returned by API</param>
    ''' <param name="htReaders">hashtable from reader ext id to id</param>
    ''' <param name="htZone">hashtable ext zone id to id</param>
    ''' <param name="dtReaders">datatable with all readers info mapped for zones and doors.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MapUserLastZone(jsonObject As JObject,
                                    htReaders As Hashtable, htZone As Hashtable, dtReaders As DataTable) As UserLastZoneData
        ' Only a card whose last activity was "Access Granted" with a positive use count counts;
        ' other cards give Nothing. If the last use has a time and a reader name known locally,
        ' the zone is set to zone_2 of the door whose entry reader it is. An unknown reader name
        ' returns the record carrying only external_id.
        Dim userLZ As New UserLastZoneData
        If jsonObject IsNot Nothing Then
            userLZ.external_id = GetExternalIDPrefix() & CStr(jsonObject.Item("CardholderId"))

            Dim iUseCount As Integer = jsonObject.Item("UseCount")
            Dim sLastPlaceUsed As String = jsonObject.Item("LastPlaceUsed")
            Dim sLastActivity As String = jsonObject.Item("LastActivity")

            If iUseCount <= 0 OrElse sLastActivity <> "Access Granted" Then
                Return Nothing
            End If

            Dim dtLastTimeUsed As DateTime? = jsonObject("LastTimeUsed")?.ToObject(Of DateTime?)()
            If dtLastTimeUsed.HasValue AndAlso dtLastTimeUsed > DateTime.MinValue AndAlso Not String.IsNullOrEmpty(sLastPlaceUsed) Then
                If htReaders Is Nothing OrElse Not htReaders.ContainsKey(sLastPlaceUsed) Then
                    Return userLZ
                End If
                ' Example: LastPlaceUsed "Front" maps to reader id 12, which finds the door whose
                ' entry reader is 12, and the user is placed in that door's zone_2.
                Dim sSearchExp As String = "entryReaderId = '" & htReaders(sLastPlaceUsed) & "'"
                Dim foundRows() As System.Data.DataRow
                foundRows = dtReaders.Select(sSearchExp)
                If foundRows.Length > 0 Then
                    userLZ.current_zone_timestamp = TimeZoneInfo.ConvertTimeToUtc(dtLastTimeUsed.Value, m_serverTimezoneInfo)
                    userLZ.current_zone_id = NullToInteger(foundRows(0)("zone_2_id"), -1)
                    userLZ.last_seen_reader_id = CInt(htReaders(sLastPlaceUsed))
                    userLZ.last_seen_timestamp = userLZ.current_zone_timestamp
                End If
            Else
                userLZ = Nothing
            End If
        Else
            userLZ = Nothing
        End If
        Return userLZ
    End Function

#End Region

#End Region

#Region "Access Watchers"

    ''' <summary>
    ''' Watching requires either pulling activities from the server or pulling occupancy to be
    ''' enabled; otherwise it logs and returns. The flag is set before the SignalR start so that
    ''' retries triggered during the start are allowed.
    ''' </summary>
    Public Overrides Sub StartWatchingTables()
        If Not (m_bActivitiesFromDM Or m_bPullOccupancy) Then
            RaiseLoggedEvent("RS2 DM Needs to Pull Occupancy or Activites to Watch Tables", LOG_TYPE.ERROR)
            Return
        End If
        m_bSoftwareEventsEnabled = True
        MyBase.StartWatchingTables()
        StartSignalRSubscription()
    End Sub

    ''' <summary>
    ''' The flag is cleared before the teardown so that a pending retry does not reconnect.
    ''' </summary>
    Public Overrides Sub StopWatchingTables()
        m_bSoftwareEventsEnabled = False
        StopSignalRSubscription()
        MyBase.StopWatchingTables()
    End Sub

    ''' <summary>
    ''' Opens the SignalR connection to the server's /signalr path with the configured credentials.
    ''' It wires the error and receive handlers, creates the MessageHub proxy and starts the
    ''' connection, blocking until OnConnectionStart has run. Errors are logged and not rethrown.
    ''' </summary>
    Private Sub StartSignalRSubscription()
        Dim sUrl As String
        Try


            If m_bIgnoreSSLErrors Then
                ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptAllCertifications
            End If

            ' The scheme expression yields https in both branches; the port is added only when one
            ' is configured.
            sUrl = IIf(True, "https", "http") & "://" & m_sServer & IIf(String.IsNullOrEmpty(m_sServerPort), "", ":" & m_sServerPort) & "/signalr"
            Dim headers As New Dictionary(Of String, String)

            RaiseLoggedEvent("Starting SignalR Connection to " & sUrl, LOG_TYPE.VERBOSE)
            hubConn = New HubConnection(sUrl)
            hubConn.Credentials = New NetworkCredential(m_sUsername, m_sPassword)

            AddHandler hubConn.Error, AddressOf ConnectionError
            ' Each raw message on the connection goes to OnEventHandler, which extracts the event
            ' and runs it through ProcessMessage.
            AddHandler hubConn.Received, AddressOf OnEventHandler

            If hubConn Is Nothing Then Exit Sub
            EventSrvProxy = hubConn.CreateHubProxy("MessageHub")

            If EventSrvProxy Is Nothing Then
                StopSignalRSubscription()
                Exit Sub
            End If
            EventSrvProxy.JsonSerializer.NullValueHandling = NullValueHandling.Ignore
            AddHandler EventSrvProxy.JsonSerializer.Error, AddressOf JsonSerializerError

            RaiseLoggedEvent("SignalR Connection Created and Attempting to Connect to Server", LOG_TYPE.VERBOSE)
            ' Wait blocks until the start task and its continuation finish, so the subscribe call
            ' or the retry has been issued by the time this returns.
            hubConn.Start().ContinueWith(AddressOf OnConnectionStart).Wait()
        Catch ex As Exception
            RaiseLoggedEvent("Error Starting up SignalR:" & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try
    End Sub

    ''' <summary>
    ''' On success it asks the hub to subscribe; on failure it logs the error and schedules a
    ''' reconnect.
    ''' </summary>
    Protected Sub OnConnectionStart(task As Task)
        If (task.IsFaulted = False) Then
            If EventSrvProxy IsNot Nothing Then
                EventSrvProxy.Invoke("subscribe")
                RaiseLoggedEvent("SignalR Event Subscription Started", LOG_TYPE.VERBOSE)
            End If
        Else
            If task.Exception IsNot Nothing Then
                RaiseLoggedEvent("Error in OnConnectionStart:" & GetExceptionText(task.Exception, 25), LOG_TYPE.ERROR)
            End If
            RetrySoftwareEventConnection()
        End If
    End Sub

    ''' <summary>
    ''' Detaches the error handler first, so errors raised during the teardown do not reach
    ''' ConnectionError. It then asks the hub to unsubscribe, ignoring errors, and closes the
    ''' connection.
    ''' </summary>
    Private Sub StopSignalRSubscription()
        If hubConn IsNot Nothing Then
            RemoveHandler hubConn.Error, AddressOf ConnectionError
        End If

        Try
            If EventSrvProxy IsNot Nothing Then
                RaiseLoggedEvent("SignalR Event Subscription Stopped", LOG_TYPE.VERBOSE)
                EventSrvProxy.Invoke("unsubscribe")
                EventSrvProxy = Nothing
            End If
        Catch ex As Exception
        End Try

        CloseSignalRConn()

    End Sub

    ''' <summary>
    ''' Connection errors are logged and turned into a reconnect attempt.
    ''' </summary>
    Private Sub ConnectionError(ex As Exception)
        Try
            RaiseLoggedEvent("Error On Event Connection: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)

            RetrySoftwareEventConnection()

        Catch e As Exception
            RaiseLoggedEvent("Error On Event Connection : Retry Connection Error" & e.ToString, LOG_TYPE.ERROR)

        End Try
    End Sub

    Private Sub JsonSerializerError(sender As Object, e As Newtonsoft.Json.Serialization.ErrorEventArgs)
        RaiseLoggedEvent("Error On Event Connection: JSON serializer error: {0}" & e.CurrentObject.ToString, LOG_TYPE.ERROR)
    End Sub

    ''' <summary>
    ''' Tears the connection down, waits two seconds and, if watching is still enabled, starts
    ''' StartSignalRSubscription on a named background thread. This keeps its blocking start from
    ''' holding the thread that reported the error.
    ''' </summary>
    Private Sub RetrySoftwareEventConnection()
        If m_bSoftwareEventsEnabled Then

            RaiseLoggedEvent("Retrying SignalR connection", LOG_TYPE.VERBOSE)
            StopSignalRSubscription()
            Thread.Sleep(2000)
            If m_bSoftwareEventsEnabled Then
                m_tReconnect = New System.Threading.Thread(New ThreadStart(AddressOf StartSignalRSubscription))
                m_tReconnect.Name = "Reconnect to SignalR"
                m_tReconnect.IsBackground = True
                m_tReconnect.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stops the connection with a two-second timeout and disposes it; errors are swallowed so the
    ''' shutdown continues.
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
        End Try
    End Sub

#End Region

#Region "Messages from Web Service."

    ''' <summary>
    ''' The queued form of an event object is its ToString text; DeserializeSoftwareEventObject
    ''' reverses this.
    ''' </summary>
    Public Overrides Function SerializeSoftwareEventObject(obj As Object) As String
        Return obj.ToString()
    End Function

    ''' <summary>
    ''' Hub frames carry the message as the first element of their "A" array. That object is
    ''' returned, or Nothing after a logged parse error.
    ''' </summary>
    Protected Overrides Function DeserializeSoftwareEventObject(obj As String) As Object
        Dim userJsonObject As JObject = Nothing
        Try
            userJsonObject = CType(CType(JObject.Parse(obj).Item("A"), JToken), JArray).Item(0)
        Catch ex As Exception
            RaiseLoggedEvent("Exception in DeserializeSoftwareEventObject : " & ex.Message, LOG_TYPE.ERROR)
        End Try
        Return userJsonObject
    End Function

    ''' <summary>
    ''' Parses the raw hub frame, takes the first element of its "A" array as the message and passes
    ''' it to ProcessEvents. Exceptions are logged and dropped.
    ''' </summary>
    Private Sub OnEventHandler(RS2EventPostData As JToken)
        RaiseLoggedEvent("RS2 Event Received:  " & RS2EventPostData.ToString, LOG_TYPE.VERBOSE)
        Try
            Dim sErr As String = ""
            Dim json As JObject = CType(CType(JToken.Parse(RS2EventPostData.ToString).Item("A"), JArray).Item(0), JObject)
            ProcessEvents(json, sErr)
        Catch ex As Exception
            RaiseLoggedEvent("Exception in OnEventHandler : " & ex.Message, LOG_TYPE.ERROR)
        End Try
    End Sub

    ''' <summary>
    ''' Runs one pushed message through ProcessMessage and advances and announces the watermark, as
    ''' the polling path does. Any resulting activity is raised through RaiseMessageQueueDataChanged
    ''' rather than RaiseActivitiesAdded.
    ''' </summary>
    Private Function ProcessEvents(jsonResponse As JObject, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = False
        Dim lstEventActivties As New List(Of BaseData)
        Try
            ''RS2 Messages Are in A Format... 
            Dim iLastEventID As Integer = m_iLastActivityID
            bSuccess = ProcessMessage(jsonResponse, lstEventActivties, iLastEventID)
            If iLastEventID > m_iLastActivityID Then
                m_iLastActivityID = iLastEventID
                m_htSettings("last_activity") = m_iLastActivityID
                RaiseTableStateChangedFromDataManager("last_activity", m_iLastActivityID)
            End If
            If bSuccess AndAlso lstEventActivties.Count > 0 Then
                RaiseMessageQueueDataChanged(lstEventActivties)
            End If

        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Error in OnChanged Event " & ex.Message, LOG_TYPE.ERROR)
        End Try

        Return bSuccess
    End Function

#End Region

#Region "Additional Form and Imports"

    ''' <summary>
    ''' Lists the field names a cardholder offers, so that users can be mapped to custom fields. It
    ''' requests one cardholder with includeAllData and takes its top-level property names except
    ''' UserColumns and CardholderCards, then the names inside UserColumns. Other lists give an
    ''' empty list; failures are logged and return whatever was collected.
    ''' </summary>
    Public Overrides Function GetTableDataFields(iList As modDataManagerEnums.LISTS) As List(Of String)
        Dim lstFields As New List(Of String)
        Try
            RaiseLoggedEvent("Grabbing users data to get Custom Fields ", LOG_TYPE.VERBOSE)
            Select Case iList
                Case modDataManagerEnums.LISTS.USERS
                    Dim jrUsers As JArray = GetRS2APIDataAsArray("/cardholders?includeAllData=true", 1, 1)
                    If jrUsers IsNot Nothing AndAlso jrUsers.Count > 0 Then
                        Dim jsonUser As JObject = CType(jrUsers.First, JObject)
                        For Each prop As JProperty In jsonUser.Properties()
                            If Not prop.Name.Equals("UserColumns") AndAlso Not prop.Name.Equals("CardholderCards") Then
                                lstFields.Add(prop.Name)
                            End If
                        Next
                        Dim jsonUserColumns As JObject = CType(jsonUser("UserColumns"), JObject)
                        If jsonUserColumns IsNot Nothing Then
                            For Each prop As JProperty In jsonUserColumns.Properties()
                                lstFields.Add(prop.Name.ToString())
                            Next
                        End If
                    Else
                        DatabaseLogger.AddToDatabaseLog("Error in GetTableDataFields : No badges found ", LOG_TYPE.ERROR, LOG_SOURCE.DATA_MANAGER)
                    End If
                    Return lstFields
                Case Else
                    Return New List(Of String)
            End Select
        Catch ex As Exception
            DatabaseLogger.AddToDatabaseLog("Error in GetTableDataFields : " & ex.Message, LOG_TYPE.ERROR, LOG_SOURCE.DATA_MANAGER)
        End Try
        Return lstFields
    End Function

    ''' <summary>
    ''' Builds the site choices (name with id) from /Sites, skipping entries without a SiteID; a
    ''' failed request gives an empty list.
    ''' </summary>
    Public Function GetAllSites() As List(Of ItemWithID)

        Dim lstUsers As New List(Of ItemWithID)
        Dim jrGroups As JArray = GetRS2APIDataAsArray("/Sites", 0, 0)

        If jrGroups IsNot Nothing AndAlso TypeOf jrGroups Is JArray Then
            For Each jsonSite As JObject In jrGroups
                If jsonSite("SiteID") IsNot Nothing Then
                    lstUsers.Add(New ItemWithID(CStr(jsonSite("SiteName")), CStr(jsonSite("SiteID"))))
                End If
            Next
        End If

        Return lstUsers
    End Function

#End Region

#Region "Communication"

    '' Data must be disposed properly after reading after this function call. 
    Private Function GetRS2APIDataAsArray(sAPIRoute As String, Optional pagesize As Integer = 0, Optional offset As Integer = 0) As JArray
        ' Issues one authenticated GET relative to the /v1.0/ base and parses the body as a JSON
        ' array. The pgsize and offset headers are added only when positive, so the first page is
        ' requested without an offset header. An unsuccessful response is logged with its error
        ' details and gives Nothing. A successful body that is not a JSON array makes JArray.Parse
        ' throw to the caller.
        Console.WriteLine("sAPIRoute: " & sAPIRoute)

        Dim response As JArray

        Dim timer As New Stopwatch : timer.Start()

        Dim client As RestClient = BuildRestClient()
        client.FollowRedirects = True
        Dim request As RestRequest = New RestRequest(sAPIRoute, Method.GET)
        request.AddHeader("PublicKey", m_sApiToken)
        request.AddHeader("Accept", "Application/json")
        If pagesize > 0 Then
            request.AddHeader("pgsize", pagesize)
        End If
        If offset > 0 Then
            request.AddHeader("offset", offset)
        End If
        Dim authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(m_sUsername, m_sPassword)
        authenticator.Authenticate(client, request)

        If m_bOverlyVerboseAPIData Then
            RaiseLoggedEvent("API Query for " & sAPIRoute, LOG_TYPE.VERBOSE)
        End If

        Dim restResponse As IRestResponse = client.Execute(request)
        If restResponse.IsSuccessful Then
            If m_bOverlyVerboseAPIData Then
                RaiseLoggedEvent("Api Success in (" & timer.ElapsedMilliseconds & "ms):" & vbNewLine & restResponse.Content, LOG_TYPE.VERBOSE)
            End If
            response = JArray.Parse(restResponse.Content)
        Else
            Dim sErr As String = "Error Getting API Data: " & restResponse.StatusDescription & " : " & restResponse.StatusDescription
            If Not String.IsNullOrEmpty(restResponse.ErrorMessage) Then
                sErr &= vbNewLine & restResponse.ErrorMessage
            End If
            If restResponse.ErrorException IsNot Nothing Then sErr &= vbNewLine & GetExceptionText(restResponse.ErrorException, 25)
            RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
            response = Nothing
        End If
        Return response

    End Function

    Private Function GetRS2APIDataAsObject(sAPIRoute As String) As JObject
        ' Makes the same request as GetRS2APIDataAsArray but without paging headers, and parses
        ' the body as a JSON object.
        Console.WriteLine("sAPIRoute: " & sAPIRoute)

        Dim response As JObject

        Dim timer As New Stopwatch : timer.Start()

        Dim client As RestClient = BuildRestClient()
        client.FollowRedirects = True
        Dim request As RestRequest = New RestRequest(sAPIRoute, Method.GET)
        request.AddHeader("PublicKey", m_sApiToken)
        request.AddHeader("Accept", "Application/json")
        Dim authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(m_sUsername, m_sPassword)
        authenticator.Authenticate(client, request)
        Dim restResponse As IRestResponse = client.Execute(request)
        If restResponse.IsSuccessful Then
            If m_bOverlyVerboseAPIData Then
                RaiseLoggedEvent("Api Success in (" & timer.ElapsedMilliseconds & "ms):" & vbNewLine & restResponse.Content, LOG_TYPE.VERBOSE)
            End If
            response = JObject.Parse(restResponse.Content)
        Else
            Dim sErr As String = "Error Getting API Data: " & restResponse.StatusDescription & " : " & restResponse.StatusDescription
            If Not String.IsNullOrEmpty(restResponse.ErrorMessage) Then
                sErr &= vbNewLine & restResponse.ErrorMessage
            End If
            If restResponse.ErrorException IsNot Nothing Then sErr &= vbNewLine & GetExceptionText(restResponse.ErrorException, 25)
            RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
            response = Nothing
        End If
        Return response

    End Function

    ''' <summary>
    ''' save access it activity to rs2 messages.
    ''' </summary>
    ''' <param name="sAPIRoute"></param>
    ''' <param name="sJsonBody"></param>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    Private Function PostRS2APIData(sAPIRoute As String, sJsonBody As String, ByRef sErr As String) As modXPEModelDataTypes.ACTIVITY_RESULT
        ' Posts the JSON body with redirects disabled. A successful status gives SUCCESS, HTTP 500
        ' gives FAIL, and any other failure gives TEMPORARY_FAIL. On failure, sErr receives the
        ' status text and error details. The result is assigned through the function name, which
        ' is Visual Basic's implicit return value.
        Console.WriteLine("sAPIPostRoute: " & sAPIRoute)

        Dim timer As New Stopwatch : timer.Start()

        Dim client As RestClient = BuildRestClient()
        client.FollowRedirects = False
        Dim request As RestRequest = New RestRequest(sAPIRoute, Method.POST)
        request.AddHeader("PublicKey", m_sApiToken)
        request.AddHeader("Accept", "Application/json")
        Dim authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(m_sUsername, m_sPassword)
        authenticator.Authenticate(client, request)
        request.AddJsonBody(sJsonBody)
        If m_bOverlyVerboseAPIData Then
            RaiseLoggedEvent("API Query for " & sAPIRoute, LOG_TYPE.VERBOSE)
        End If

        Dim restResponse As IRestResponse = client.Execute(request)
        If restResponse.IsSuccessful Then
            PostRS2APIData = modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_RESULT_SUCCESS
            If m_bOverlyVerboseAPIData Then
                RaiseLoggedEvent("Api Post Success in (" & timer.ElapsedMilliseconds & "ms):" & vbNewLine & restResponse.Content, LOG_TYPE.VERBOSE)
            End If
        Else
            PostRS2APIData = modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_RESULT_TEMPORARY_FAIL
            If restResponse.StatusCode = HttpStatusCode.InternalServerError Then
                PostRS2APIData = modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_RESULT_FAIL
            End If
            Dim sErrPostData As String = "Error Posting API Data: " & restResponse.StatusDescription & " : " & restResponse.StatusDescription
            If Not String.IsNullOrEmpty(restResponse.ErrorMessage) Then
                sErrPostData &= vbNewLine & restResponse.ErrorMessage
            End If
            If restResponse.ErrorException IsNot Nothing Then
                sErrPostData &= vbNewLine & GetExceptionText(restResponse.ErrorException, 25)
            End If
            sErr = sErrPostData
            Dim sContent As String = restResponse.Content
            If m_bOverlyVerboseAPIData Then
                RaiseLoggedEvent("Error Details from API : " & vbNewLine & restResponse.Content, LOG_TYPE.VERBOSE)
            End If
        End If

    End Function

    Private Function BuildBaseAPIRoute() As String
        Return "https://" & m_sServer & IIf(String.IsNullOrEmpty(m_sServerPort), "", ":" & m_sServerPort) & "/v1.0/"
    End Function

    ' This function is needed to build a client there are two types of clients one 
    ' with ingore SSL and One Without 
    ' This is because with ignore SSL errors, it can not check 
    ' Therefore it ignores the errors.. Skipping functions that need SSL 
    Private Function BuildRestClient() As IRestClient

        ' A new client is built for each request from the base route, with the certificate
        ' callback attached when validation is turned off in the settings.
        Dim client As RestClient = New RestClient(BuildBaseAPIRoute)
        If m_bIgnoreSSLErrors Then
            client.RemoteCertificateValidationCallback = AddressOf IgnoreSSL
        End If
        Return client
    End Function

#End Region

#Region "SSL Communication"

    Public Function IgnoreSSL() As Boolean
        Return m_bIgnoreSSLErrors
    End Function

    Private Function AcceptAllCertifications(sender As Object, certification As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Dim webRequest As HttpWebRequest = TryCast(sender, HttpWebRequest)
        If m_bIgnoreSSLErrors AndAlso webRequest IsNot Nothing AndAlso webRequest.RequestUri IsNot Nothing AndAlso
            String.Equals(webRequest.RequestUri.Host, m_sServer, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    Private Function RejectUnsignedCertifications(sender As Object, certification As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return False
    End Function

#End Region

End Class
