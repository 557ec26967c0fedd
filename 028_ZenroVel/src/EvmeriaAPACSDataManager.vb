' Links the local access system to an APACS server through its REST API. SetSettings loads
' connection, paging and sync options from a settings hashtable into instance fields. AddActivity
' turns one local badge or muster activity into an event JSON body and posts it to "/Event".
' GetActivitiesFromDM pulls Access events from the server page by page and maps each one to a
' local activity, using user, badge and door/reader lookups loaded once per run. Before any server
' work, SendXPressEntryActivitiesToDM, GetActivitiesFromDM and UpdateOccupancy check m_sSessionKey
' under m_oSessionLock and call BeginSession when it is empty.
Imports Ralvaria.Models
Imports Ralvaria.Utilities.cDb
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports RestSharp
Imports DataManagerBase
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Microsoft.AspNet.SignalR.Client
Imports System.Data.Common
Imports Ralvaria.Models.modXPEModelDataTypes

Partial Public Class EvmeriaAPACSDataManager : Inherits cBaseDataManager

    ''' <summary>
    ''' Default page size for the user, badge and activity queries; SetSettings can override each
    ''' per-query field separately.
    ''' </summary>
    Private Const PAGINATION_COUNT As Integer = 500         'How many users to pull at once
    Private Const PICTURES_UPDATE_COUNT As Integer = 100

    ''' <summary>
    ''' Per-instance page sizes seeded from the constants; GetActivitiesFromDM sends
    ''' ACTIVITIES_PER_QUERY as the filter Count on every page request.
    ''' </summary>
    Private USERS_PER_QUERY As Integer = PAGINATION_COUNT
    Private BADGES_PER_QUERY As Integer = PAGINATION_COUNT
    Private ACTIVITIES_PER_QUERY As Integer = PAGINATION_COUNT
    Private PICTURES_PER_UPDATE As Integer = PICTURES_UPDATE_COUNT

    Private m_sUserAgent As String = "SimpleTest/1.0"
    Private m_sApacsSession As String = ""

    Private m_sServer As String = ""
    Private m_sServerPort As String = ""
    Private m_sUserName As String = ""
    Private m_sPassword As String = ""
    Private m_bUseSsl As Boolean = True
    Private m_bOverlyVerboseAPIData As Boolean = False
    Private m_bDownloadPictures As Boolean = True
    Private m_bCreateDoors As Boolean = False
    Private m_bPullCompanies As Boolean = False
    Private m_bPullOnlyActiveBadges As Boolean = False
    Private m_bPullOnlyActiveUsers As Boolean = False
    Private m_bPullGlobalAPBZones As Boolean = False
    Private m_htUserCutomFields As New Hashtable

    Private m_sPartialImportName As String = ""
    Private m_sActivityImportName As String = ""

    ''' <summary>
    ''' Guards the check of m_sSessionKey; an empty key means no session is held, so callers start
    ''' one with BeginSession.
    ''' </summary>
    Private m_oSessionLock As Object = New Object
    Private m_sSessionKey As String = ""
    Private m_hubConn As HubConnection = Nothing
    Private m_EventSrvProxy As IHubProxy = Nothing
    Private m_tReconnect As Thread = Nothing
    Private m_bSoftwareEventsEnabled As Boolean = False

    Private m_bIgnoreSSLErrors As Boolean = False

    ''' <summary>
    ''' Returns one row per non-deleted door, with the names and ids of its two zones. Entry and
    ''' exit readers are left-joined only when they have an external id and are not deleted, so a
    ''' door without mapped readers still appears, with null reader columns. GetActivitiesFromDM
    ''' loads this once and passes it to MapActivityData for every record.
    ''' </summary>
    Const sSQLReadersXPE As String = "select r_exit.external_id as exitReader, r_exit.id as exitReaderId,r_exit.name as exitReaderName,
      r_entry.external_id as entryReader,r_entry.id as entryReaderId,r_entry.name as entryReaderName,
      d.id as doorId,d.zone_1_id,d.zone_2_id,(select name from zones where id = d.zone_1_id) as zone_1_name,
     (select name from zones where id = d.zone_2_id) as zone_2_name from doors d
     left join readers r_entry on r_entry.id= d.external_entry_reader_id and r_entry.external_id is not null and r_entry.deleted_at is null
     left join readers r_exit on d.external_exit_reader_id = r_exit.id and r_exit.external_id is not null and r_exit.deleted_at is null where d.deleted_at is null"

    Private m_lstTypeIds As String() = {
        "Cardholder", "CardIssue", "AANReader", "ASPReader", "AAN4Reader",
        "AccessLevel", "ApbArea", "LocalApbArea", "APBLink", "LocalApbAreaLink",
        "Holiday", "ZoneGroup", "TimeZone"
    }
    ''' <summary>
    ''' Subset of m_lstTypeIds listing the reader kinds.
    ''' </summary>
    Private m_lstTypeReaders As String() = {"AANReader", "ASPReader", "AAN4Reader"}
    ''' <summary>
    ''' Subset of m_lstTypeIds listing the two area kinds.
    ''' </summary>
    Private m_lstTypeAreas As String() = {"ApbArea", "LocalApbArea"}

    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Return modDataManagerEnums.DATAMANAGER_TYPE.EVMERIA_APACS
    End Function

    ''' <summary>
    ''' The base settings are applied first. Each key then overrides its field only when present, so
    ''' a missing key keeps the field's initial value. CStr, CBool and CInt throw on values that
    ''' cannot convert.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)

        If ht.Contains("server") Then m_sServer = CStr(ht.Item("server"))
        If ht.Contains("port") Then m_sServerPort = CStr(ht.Item("port"))
        If ht.Contains("user_name") Then m_sUserName = CStr(ht.Item("user_name"))
        If ht.Contains("password") Then m_sPassword = CStr(ht.Item("password"))
        If ht.Contains("use_ssl") Then m_bUseSsl = CBool(ht.Item("use_ssl"))
        ' The stored flag is the inverse of validate_ssl: validate_ssl True gives
        ' m_bIgnoreSSLErrors False.
        If ht.Contains("validate_ssl") Then Me.m_bIgnoreSSLErrors = CBool(Not ht.Item("validate_ssl"))
        If ht.Contains("verbose_api_data") Then m_bOverlyVerboseAPIData = CBool(ht.Item("verbose_api_data"))
        If ht.Contains("download_pictures") Then m_bDownloadPictures = CBool(ht.Item("download_pictures"))
        If ht.Contains("pull_companies") Then m_bPullCompanies = CBool(ht.Item("pull_companies"))
        If ht.Contains("pull_global_apb_zones") Then m_bPullGlobalAPBZones = CBool(ht.Item("pull_global_apb_zones"))
        If ht.Contains("create_doors") Then m_bCreateDoors = CBool(ht.Item("create_doors"))
        If ht.Contains("only_active_badges") Then m_bPullOnlyActiveBadges = CBool(ht.Item("only_active_badges"))
        If ht.Contains("only_active_users") Then m_bPullOnlyActiveUsers = CBool(ht.Item("only_active_users"))

        If ht.Contains("users_per_query") Then USERS_PER_QUERY = CInt(ht.Item("users_per_query"))
        If ht.Contains("badges_per_query") Then BADGES_PER_QUERY = CInt(ht.Item("badges_per_query"))
        If ht.Contains("activities_per_query") Then ACTIVITIES_PER_QUERY = CInt(ht.Item("activities_per_query"))
        If ht.Contains("pictures_per_update") Then PICTURES_PER_UPDATE = CInt(ht.Item("pictures_per_update"))

        ' The custom field map is cast to Hashtable, so a value of any other type throws
        ' InvalidCastException.
        If ht.Contains("custom_fields") Then m_htUserCutomFields = CType(m_htSettings.Item("custom_fields"), Hashtable)

    End Sub

    ''' <summary>
    ''' Opens the setup dialog with the current settings and the global connection, and returns its
    ''' result.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim frm As New frmEvmeriaAPACSDataManager
        Return frm.ShowEvmeriaAPACSDataSetup(m_htSettings, g_dbConn)
    End Function

    ''' <summary>
    ''' Pulls server events only when m_bActivitiesFromDM is set; otherwise returns False without
    ''' contacting the server.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean
        Dim bResult As Boolean = False
        If m_bActivitiesFromDM Then
            bResult = GetActivitiesFromDM(m_sLastDMActivity)
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Makes sure a session exists, then hands the send loop to the base class. When bResult is
    ''' False, the failure is logged with the BeginSession error text.
    ''' </summary>
    Public Overrides Function SendXPressEntryActivitiesToDM(sender As Object) As Boolean
        Dim bResult As Boolean

        Dim sErr As String = ""
        SyncLock m_oSessionLock
            If m_sSessionKey = "" Then
                bResult = BeginSession(sErr)
            End If
        End SyncLock
        If bResult Then
            bResult = MyBase.SendXPressEntryActivitiesToDM(sender)
        Else
            RaiseLoggedEvent("Error on begin session in SendXPressEntryActivitiesToDM: " & sErr, LOG_TYPE.ERROR)
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Builds one APACS event from a local activity and posts it. Alarm activities are never sent.
    ''' Validation failures return FAILED with sErr set, a database call returning Nothing returns
    ''' DB_ERROR, and any exception returns IGNORED.
    ''' </summary>
    Public Overrides Function AddActivity(ByVal activityData As ActivityData, sender As Object, ByRef sErr As String, Optional ByVal conn As DbConnection = Nothing, Optional ByVal trans As DbTransaction = Nothing) As ACTIVITY_RESULT
        If TypeOf activityData Is AlarmActivityData Then
            Return ACTIVITY_RESULT.IGNORED
        End If

        Dim result As ACTIVITY_RESULT = ACTIVITY_RESULT.IGNORED

        ' These values are the same for every event posted here: Type Access, TypeId Event,
        ' Acknowledge and Display 1, LongCardId and UUID 0.
        Dim sType As String = "Access"
        Dim sTypeId As String = "Event"
        Dim sCode As String = ""
        Dim sCause As String = ""
        Dim nAcknowledge As Integer = 1
        Dim nDisplay As Integer = 1
        Dim nLongCardId As Integer = 0
        Dim nUUID As Integer = 0

        ' Starting reader id; the door or muster branch below may replace it before the reader
        ' lookup.
        Dim sReaderId As String = CType(activityData.reader_id, String)

        Dim sBadgeNumber As String = activityData.badge_no
        ' Local time feeds both the Date string and DayOfWeek.
        Dim dTimestamp As Date = activityData.timestamp.ToLocalTime
        Dim bMuster As Boolean = False

        Dim sSQL As String = ""

        Try
            ' The badge number must be non-empty and parse as a Long. For example, "12345" passes
            ' and "12A45" fails. The original string, not the parsed number, is sent as CardId.
            If String.IsNullOrEmpty(sBadgeNumber) Then
                sErr = "Error sending activity to Evmeria. Empty badge number from activity"
                Return ACTIVITY_RESULT.FAILED
            Else
                Dim dNum As Long = 0
                If Not Long.TryParse(sBadgeNumber, dNum) Then
                    sErr = "Error sending activity to Evmeria. Badly formatted badge number from activity:" & sBadgeNumber
                    Return ACTIVITY_RESULT.FAILED
                End If
            End If

            Dim dr As DataRowCollection = Nothing

            ' Different start and end zones mean a movement, and the reader is resolved from the
            ' door or muster mapping. Equal zones are handled as muster (bMuster True) with
            ' reader_id used as it is.
            If activityData.zone_start_id <> activityData.zone_end_id Then
                bMuster = False
                ' An exact type comparison, so subclasses of BadgeActivityData or
                ' MusterActivityData match neither branch and keep reader_id.
                If activityData.GetType Is GetType(BadgeActivityData) Then
                    dr = g_dbConn.GetDataRowsBySQL("SELECT * from doors where id=" & activityData.door_id, conn, trans, sErr)
                    If dr Is Nothing Then Return ACTIVITY_RESULT.DB_ERROR
                    If dr.Count <> 1 Then
                        sErr = "Activity invalid doors data."
                        Return ACTIVITY_RESULT.FAILED
                    End If
                    ' Picks the reader by direction. For a door with zone_1_id 3 and zone_2_id 7,
                    ' ending in 7 uses the external entry reader, and ending in 3 uses the exit
                    ' reader. A null zone_2_id becomes -1 and so always selects the exit reader.
                    If Ralvaria.Utilities.modGeneral.NullToInteger(dr(0)("zone_2_id"), -1) = activityData.zone_end_id Then
                        sReaderId = Ralvaria.Utilities.modGeneral.NullToString(dr(0)("external_entry_reader_id"), "")
                    Else
                        sReaderId = Ralvaria.Utilities.modGeneral.NullToString(dr(0)("external_exit_reader_id"), "")
                    End If
                    If sReaderId = "" Then
                        sErr = "Activity invalid reader data."
                        Return ACTIVITY_RESULT.FAILED
                    End If
                ElseIf activityData.GetType Is GetType(MusterActivityData) Then
                    ' For a muster movement, reader_id must be a numeric local reader id whose row
                    ' carries external_muster_reader_id; that id then replaces reader_id.
                    Dim nMusterReaderId As Long = 0
                    If Not Long.TryParse(sReaderId, nMusterReaderId) Then
                        sErr = "Activity invalid reader data."
                        Return ACTIVITY_RESULT.FAILED
                    End If
                    dr = g_dbConn.GetDataRowsBySQL("SELECT * from readers where id=" & nMusterReaderId.ToString(), conn, trans, sErr)
                    If dr Is Nothing Then Return ACTIVITY_RESULT.DB_ERROR
                    If dr.Count <> 1 Then
                        sErr = "Muster Activity did not send. Please map External Muster reader to Handheld"
                        Return ACTIVITY_RESULT.FAILED
                    End If
                    sReaderId = Ralvaria.Utilities.modGeneral.NullToString(dr(0)("external_muster_reader_id"), "")
                    If String.IsNullOrEmpty(sReaderId) Then
                        sErr = "Muster Activity did not send. Please map External Muster reader to Handheld"
                        Return ACTIVITY_RESULT.FAILED
                    End If
                End If
            Else
                bMuster = True
            End If

            Dim sNotes As String = ""
            ' When notes contain "Badge", takes the second space-separated word; for example,
            ' "Badge 1234 read" gives "1234".
            If activityData.notes IsNot Nothing AndAlso activityData.notes.Contains("Badge") Then
                Dim sSplit As String() = activityData.notes.Split(" "c)
                sNotes = sSplit(1)
            End If

            ' Handheld movement: a grant maps to AccessGrant/NotDefine. For a denial, an unknown
            ' user (user_id below 1) gives Unknown whatever the notes say. Otherwise the
            ' upper-cased notes are tested in order and the first match wins. For example, "Badge
            ' expired" gives Expired, and text matching none of the phrases falls through to
            ' DeniedResp.
            If Not bMuster Then 'Handheld Event
                If activityData.entry_granted Then
                    sCode = "AccessGrant"
                    sCause = "NotDefine"
                Else
                    sCode = "AccessDenied"
                    Dim denyReason As String = NullToString(activityData.notes, "")
                    If activityData.user_id < 1 Then
                        sCause = "Unknown"
                    ElseIf denyReason.ToUpper.Contains("NOT ACTIVE YET") Then
                        sCause = "Unknown"
                    ElseIf denyReason.ToUpper.Contains("EXPIRED") Then
                        sCause = "Expired"
                    ElseIf denyReason.ToUpper.Contains("DENY ANTIPASSBACK") Then
                        sCause = "APB"
                    ElseIf denyReason.ToUpper.Contains("INVALID FACILITY CODE") Then
                        sCause = "WrongFacility"
                    ElseIf denyReason.ToUpper.Contains("NOT AT THIS TIME") Then
                        sCause = "ActiveZones"
                    ElseIf denyReason.ToUpper.Contains("DISABLED") Then
                        sCause = "DeniedResp"
                    ElseIf denyReason.ToUpper.Contains("LOST") Then
                        sCause = "DeniedResp"
                    ElseIf denyReason.ToUpper.Contains("INACTIVE") Then
                        sCause = "DeniedResp"
                    ElseIf denyReason.ToUpper.Contains("VALID BADGE") Then
                        sCause = "DeniedResp"
                    Else
                        sCause = "DeniedResp"
                    End If
                End If
            Else
                ' Muster path: the cause ignores the notes, giving GrantNoEntry for a grant and
                ' DeniedResp for a denial.
                If activityData.entry_granted Then
                    sCode = "AccessGrant"
                    sCause = "GrantNoEntry"
                Else
                    sCode = "AccessDenied"
                    sCause = "DeniedResp"
                End If

            End If

            ' The resolved id must be a numeric local reader id with a non-empty external_id. That
            ' external_id, passed through RemoveDMPrefix, becomes Source.Id, and the reader's
            ' external_data becomes Source.TypeId.
            Dim nSourceReaderId As Long = 0
            If Not Long.TryParse(sReaderId, nSourceReaderId) Then
                sErr = "Activity invalid reader data."
                Return ACTIVITY_RESULT.FAILED
            End If
            sSQL = "SELECT * from readers where id=" & nSourceReaderId.ToString() & " and external_id is not null and external_id != ''"
            dr = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)
            If dr Is Nothing Then Return ACTIVITY_RESULT.DB_ERROR
            If dr.Count <> 1 Then
                sErr = "Activity invalid external reader data."
                Return ACTIVITY_RESULT.FAILED
            End If
            Dim sSourceId As String = RemoveDMPrefix(Ralvaria.Utilities.modGeneral.NullToString(dr(0)("external_id"), ""))
            Dim sTypeReader As String = Ralvaria.Utilities.modGeneral.NullToString(dr(0)("external_data"), "")

            ' Starts as "-1" and is looked up only for user_id above 0. Because "-1" is non-empty,
            ' an activity with no user still carries a Person with Id -1.
            Dim sUserId As String = CType(-1, String)
            If activityData.user_id > 0 Then
                sSQL = "Select * from users where id = " & CType(activityData.user_id, String)
                dr = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)
                If dr Is Nothing Then Return ACTIVITY_RESULT.DB_ERROR
                If dr.Count <> 1 Then
                    sErr = "Activity invalid users data."
                    Return ACTIVITY_RESULT.FAILED
                End If
                sUserId = RemoveDMPrefix(Ralvaria.Utilities.modGeneral.NullToString(dr(0)("external_id"), ""))
            End If

            Dim eventdata As New EvmeriaEventPostData

            ' The F specifiers drop trailing zeros, and the decimal point too when the fraction is
            ' zero. For example, 09:15:30.25 prints as "09:15:30.25", and a whole second prints as
            ' "09:15:30".
            eventdata.Date = dTimestamp.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
            eventdata.Type = sType
            eventdata.Code = sCode
            eventdata.Cause = sCause
            eventdata.TypeId = sTypeId
            eventdata.CardId = sBadgeNumber
            eventdata.LongCardId = nLongCardId
            eventdata.UUID = nUUID
            eventdata.DayOfWeek = dTimestamp.DayOfWeek
            eventdata.Acknowledge = nAcknowledge
            eventdata.Display = nDisplay
            eventdata.Comment = activityData.notes

            ' Person is left out only when the looked-up external id, after RemoveDMPrefix, is
            ' empty.
            If Not String.IsNullOrEmpty(sUserId) Then
                Dim person As New EvmeriaEventPostData.EventPerson
                person.Id = sUserId
                eventdata.Person = person
            End If

            Dim source As New EvmeriaEventPostData.EventSource
            source.Id = sSourceId
            source.TypeId = sTypeReader
            eventdata.Source = source

            ' The return value of PostEvmeriaAPIData becomes this method's result, with sErr
            ' passed through.
            Dim sEventJson As String = JsonConvert.SerializeObject(eventdata)
            result = PostEvmeriaAPIData("/Event", sEventJson, sErr)

        Catch ex As Exception
            sErr = "Send Activity failed due to error: " & GetExceptionText(ex, 25)
            result = ACTIVITY_RESULT.IGNORED
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Fetches Access events from the server in pages of ACTIVITIES_PER_QUERY and maps each record
    ''' to a local activity. Each page's results are raised through RaiseActivitiesAdded. It returns
    ''' True only if every page request got a response and nothing threw.
    ''' </summary>
    Public Function GetActivitiesFromDM(sLastUpdate As String) As Boolean
        Dim bResult As Boolean = False
        Dim tblRows As DataTable = Nothing 'local rows
        Dim conn As DbConnection = Nothing
        ' Starts at 1 so the loop runs at least once; the first response's TotalCount replaces it.
        Dim nTotalActivityCount As Integer = 1 'total activity counts, assume one to start
        Dim nActivityCntr As Integer = 0 'how many activities we parse so far.


        Dim sErr As String = ""
        SyncLock m_oSessionLock
            If m_sSessionKey = "" Then
                bResult = BeginSession(sErr)
            End If
        End SyncLock
        ' Without a successful BeginSession here, the method returns False before touching the
        ' database or the server.
        If Not bResult Then Return False

        Try
            conn = g_dbConn.CreateDbConnection() 'Open Connection
            conn.Open()

            ' Users are keyed by external_id and badges by badge_no, so a duplicate key keeps the
            ' last row read. MapActivityData uses both tables to resolve server records to local
            ' ids.
            Dim dicLocalUsers As New Hashtable

            Dim ssqlUsers As String = "Select external_id, id, last_name, first_name FROM users WHERE external_id Is Not NULL "
            Dim dtUsers As DataTable = g_dbConn.GetDataTableBySQL(ssqlUsers, conn, Nothing, sErr)

            If Not dtUsers Is Nothing AndAlso dtUsers.Rows.Count > 0 Then
                For Each row As DataRow In dtUsers.Rows
                    Dim u As New UserData
                    u.id = CInt(row("id"))
                    u.first_name = row("first_name").ToString
                    u.last_name = row("last_name").ToString
                    u.external_id = row("external_id").ToString
                    dicLocalUsers.Item(row("external_id")) = u
                Next
            End If

            Dim dicLocalBadges As New Hashtable

            Dim ssqlBadges As String = "Select external_id, id, badge_no FROM badges WHERE external_id IS NOT NULL "
            Dim dtBadges As DataTable = g_dbConn.GetDataTableBySQL(ssqlBadges, conn, Nothing, sErr)

            If Not dtBadges Is Nothing AndAlso dtBadges.Rows.Count > 0 Then
                For Each row As DataRow In dtBadges.Rows
                    Dim badge As New BadgeData
                    badge.id = CInt(row("id"))
                    badge.badge_no = row("badge_no").ToString
                    badge.external_id = row("external_id").ToString
                    dicLocalBadges.Item(row("badge_no")) = badge
                Next
            End If

            ' Loaded once on the open connection and shared by every page.
            Dim dtRowsReadersXPE As DataTable = g_dbConn.GetDataTableBySQL(sSQLReadersXPE, conn, Nothing, sErr)

            ' Start is the count of records received so far. For example, with TotalCount 1200 and
            ' a page size of 500, requests start at 0, 500 and 1000, and the loop ends at 1200. An
            ' unparseable TotalCount becomes -1, which ends the loop.
            While nActivityCntr < nTotalActivityCount
                Dim Filter As New Evmeria.APACS.API.SimpleFilter
                Filter.Start = nActivityCntr
                Filter.Count = ACTIVITIES_PER_QUERY

                ' Restricts the query to events whose Type equals Access.
                Dim exp As New Evmeria.APACS.API.TApExpression
                With exp
                    .Property = "Type"
                    .Operation = "Eq"
                    .Value = "Access"
                End With
                Dim expnsList As New List(Of Evmeria.APACS.API.TApExpression)
                expnsList.Add(exp)
                Filter.Expressions = expnsList

                Dim filterSerialized As String = JsonConvert.SerializeObject(Filter)

                ' The filter JSON goes straight into the query string. A Nothing response sets the
                ' result to False and stops paging.
                Dim joApi As JObject = GetEvmeriaAPIData("/Event?filter=" & filterSerialized)
                Dim lstMappedActivities As New List(Of BaseData)
                If Not joApi Is Nothing Then
                    bResult = True
                    Dim Args As List(Of JToken) = joApi.Children.ToList()
                    ' Walks the response's top-level properties. TotalCount updates the loop
                    ' bound, and each non-null entry under Records is passed to MapActivityData.
                    For Each item As JProperty In Args
                        item.CreateReader()

                        Select Case item.Name
                            Case "TotalCount"
                                nTotalActivityCount = NullToInteger(item.Value.ToString, -1)
                            Case "Records"
                                Dim activities As Array = item.Value.ToArray()

                                If activities.Length > 0 Then
                                    ' The counter advances by the raw record count, including
                                    ' records that MapActivityData drops by returning Nothing.
                                    nActivityCntr = nActivityCntr + activities.Length

                                    For Each Value As JObject In item.Values
                                        If Not Value Is Nothing Then
                                            Dim a As Ralvaria.Models.BaseData
                                            a = MapActivityData(Value, dicLocalUsers, dicLocalBadges, dtRowsReadersXPE, conn)
                                            If Not a Is Nothing Then
                                                lstMappedActivities.Add(a)
                                            End If
                                        End If
                                    Next
                                End If
                        End Select
                    Next

                    ' Each page's mapped activities are raised as a separate batch, and only while
                    ' m_bActivitiesFromDM is set; the list is cleared afterwards.
                    If bResult AndAlso lstMappedActivities.Count > 0 AndAlso m_bActivitiesFromDM Then
                        RaiseActivitiesAdded(lstMappedActivities)
                        RaiseLoggedEvent("Activities Added", LOG_TYPE.WARNING)
                    End If

                    lstMappedActivities.Clear()

                Else
                    bResult = False
                    Exit While
                End If
            End While

        Catch ex As Exception
            bResult = False
            RaiseLoggedEvent("Error In Evmeria UpdateActivities:" & ex.Message, LOG_TYPE.ERROR)
        Finally
            If Not conn Is Nothing Then
                If conn.State <> Data.ConnectionState.Closed Then
                    conn.Close()
                    conn.Dispose()
                End If
                conn = Nothing
            End If
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Refreshes user occupancy from the server only when m_bPullOccupancy is set. The lock covers
    ''' only the session-key check, and BeginSession runs outside it. The start and finish lines are
    ''' logged at warning level with the local time.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
        RaiseLoggedEvent("Occupancy Update Begin:  " & Now.ToLongTimeString(), LOG_TYPE.WARNING)

        Dim bResult As Boolean = False

        Dim sErr As String = ""
        If m_bPullOccupancy Then
            Dim bNeedsSession As Boolean
            SyncLock m_oSessionLock
                bNeedsSession = m_sSessionKey = ""
            End SyncLock
            If bNeedsSession Then
                bResult = BeginSession(sErr)
            End If
            ' When bResult is False, UpdateUsersOccupancy is skipped and the failure line is
            ' logged.
            If bResult Then
                bResult = UpdateUsersOccupancy()
            End If

            If bResult Then
                RaiseLoggedEvent("Successfully Updated XPE Occupancy: " & Now.ToLongTimeString(), LOG_TYPE.WARNING)
            Else
                RaiseLoggedEvent("Failed to Update XPE Occupancy: " & Now.ToLongTimeString(), LOG_TYPE.ERROR)
            End If

        Else
            RaiseLoggedEvent("Occupancy Sync not enabled:  " & Now.ToLongTimeString(), LOG_TYPE.WARNING)
        End If

        RaiseLoggedEvent("Occupancy Update Finish:  " & Now.ToLongTimeString(), LOG_TYPE.WARNING)

        Return bResult
    End Function

End Class
