' Serves muster, event and role-privilege requests for the service host by running SQL through
' modDatabase and turning the rows into model objects. GetMusters and the event loaders build
' MusterData or EventData from each row, and FillEventData attaches an event's users, groups,
' companies and zones with four more queries that can share one caller-supplied connection.
' BuildMusterSQL only composes the query for users scanned or still missing in the open muster,
' shaping it by g_iConnType and reading the shared UDF list under g_UDFLockObject. DeleteEvent and
' DeleteEventActivities soft-delete by stamping deleted_at, check edit rights first, and call
' EventModified in a Finally block once past their early checks.
Imports Ralvaria
Imports Ralvaria.DatabaseSync
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Models
Imports Ralvaria.RFID
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Utilities.Logging
Imports System.Data.Common
Imports System.ServiceModel
Imports XPressEntry
Imports Ralvaria.DatabaseSync.Azure
Imports Humanizer
Imports Newtonsoft.Json

Partial Public Class cXPEServiceHost
    Implements IXPressEntryAPI
    Implements IXPressEntryAPICallbacks
    Implements IXPressEntryCommonAPI

    'Twilio DOWNLOADER

    'User Defined Fields

    Public Function GetMusters(ByRef sErr As String) As List(Of MusterData) Implements IXPressEntryAPI.GetMusters
        WriteLog("GetMusters", LOG_TYPE.INFORMATION, LOG_SOURCE.DESKTOP)
        ' Stays Nothing when the query gives back no table, so callers can tell a failed query
        ' from an empty list of musters.
        Dim l_m As List(Of MusterData) = Nothing
        ' Newest musters come first because rows are ordered by created_at descending.
        Dim dt As DataTable = modDatabase.GetDataTableBySQL("SELECT * from musters order by created_at DESC", Nothing, Nothing, sErr)
        If dt IsNot Nothing Then
            l_m = New List(Of MusterData)
            For Each row As DataRow In dt.Rows
                l_m.Add(New MusterData(row))
            Next
        End If
        Return l_m
    End Function

    ''' <summary>
    ''' Returns SQL text without running it, and returns an empty string for any type other than
    ''' SCANNED_USERS and MISSING_USERS. sUserFilter has its quotes doubled before use, but
    ''' sDateFilter is pasted in as a raw predicate, so it must already be valid SQL. iLimit becomes
    ''' TOP n on SQL Server or LIMIT n elsewhere.
    ''' </summary>
    Public Function BuildMusterSQL(iType As MUSTER_INFO_TYPE, sUserFilter As String, sReaderFilter As String, sDateFilter As String,
                                   iLimit As Integer, iMusterID As Integer, iMusterSiteID As Integer, bIncludeUsersFields As Boolean) As String
        Dim sSQL As String = ""

        Dim sMusterSiteFilter As String = ""
        ' The site filter applies only for a positive site ID. Scanned users are matched on the
        ' site stored with each activity, while missing users are matched on their current zone.
        ' GetMusterFilterZones must therefore return a parenthesised list, because its text
        ' follows IN directly.
        If iMusterSiteID > 0 Then
            If iType = MUSTER_INFO_TYPE.SCANNED_USERS Then
                sMusterSiteFilter = String.Format(" AND muster_activities.muster_site_id = {0} ", iMusterSiteID)
            Else
                sMusterSiteFilter = " AND user_occupancy.current_zone_id in " & GetMusterFilterZones(False, iMusterSiteID, Nothing, Nothing, "") & " "
            End If
        End If

        Dim sUserFilterForSQL As String = ""
        ' The user filter text searches the first name, last name and company name, plus any badge
        ' number. For example, "O'Neil" becomes "O''Neil" and produces badge_no LIKE '%O''Neil%'.
        If sUserFilter <> "" Then
            Dim saFieldList As New List(Of String)
            saFieldList.Add("users.first_name")
            saFieldList.Add("users.last_name")
            saFieldList.Add("companies.name")
            sUserFilterForSQL = "AND (" & CreateSqlWHERE(saFieldList, sUserFilter.Replace("'", "''"), False)
            ' The closing "))" ends both exists( and the "AND (" opened above, so CreateSqlWHERE's
            ' output must have balanced parentheses. Any undeleted badge of the user that contains
            ' the text anywhere counts as a match.
            sUserFilterForSQL = sUserFilterForSQL & " OR exists(select id from badges where badges.deleted_at IS NULL and badges.user_id = users.id and badges.badge_no LIKE '%" & sUserFilter.Replace("'", "''") & "%'))"
        End If

        'Now apply date filter
        If Not String.IsNullOrEmpty(sDateFilter) Then
            ' The date predicate is appended to the user-filter string, so it reaches both query
            ' types even when sUserFilter is empty.
            sUserFilterForSQL &= " AND (" & sDateFilter & ")"
        End If

        Select Case iType
            Case MUSTER_INFO_TYPE.SCANNED_USERS 'we get all the users who have been scanned prior to this muster ending
                ' Only activities with a NULL muster_id and no deleted_at are read, so one row
                ' comes back per person scanned in the muster that is still open.
                If g_iConnType = DB_TYPES.SQLSERVER Then
                    ' On SQL Server every selected column is wrapped in MAX because of the GROUP
                    ' BY added below. The row limit is applied through TOP here rather than
                    ' through LIMIT.
                    sSQL = "SELECT TOP " & iLimit & " 'VERIFIED' as status,MAX(muster_activities.timestamp) as timestamp, MAX(muster_activities.user_id) as user_id, " &
                           "MAX(muster_activities.badge_no) as user_badge_no,MAX(muster_activities.badge_no) as badge_no,MAX(CASE WHEN muster_activities.entry_granted = 1 THEN 1 ELSE 0 END) as entry_granted,MAX(readers.name) as reader_name, MAX(user_name) as user_name," &
                           "MAX(users.first_name) as first_name, MAX(users.last_name)  as last_name,MAX(users.picture_id) as picture_id," &
                           "MAX(user_occupancy.current_zone_timestamp) as zone_updated_at,MAX(user_occupancy.last_seen_timestamp) as last_seen_timestamp, " &
                           "MAX(zones.name) as current_zone_name,  MAX(z2.name) as came_from_zone_name, MAX(z3.name) as scanned_zone_name, " &
                           "MAX(muster_activities.id) as id, MAX(muster_activities.external_id) as external_id,MAX(muster_activities.external_id) as external_data, MAX(zone_start_id) as zone_start_id,MAX(zone_end_id) as zone_end_id,MAX(reader_id) as reader_id," &
                           "MAX(companies.name) as company_name,MAX(muster_site_id) as muster_site_id,MAX(muster_id) as muster_id " &
                           " from muster_activities " &
                           "LEFT JOIN users on users.id = muster_activities.user_id AND users.deleted_at IS NULL " &
                           "LEFT JOIN user_occupancy on users.id = user_occupancy.id " &
                           "LEFT JOIN companies on companies.id = users.company_id AND companies.deleted_at IS NULL " &
                           "LEFT JOIN badges on users.id = badges.user_id AND badges.deleted_at IS NULL " &
                           "LEFT JOIN zones on zones.id = user_occupancy.current_zone_id AND zones.deleted_at IS NULL " &
                           "LEFT JOIN zones z2 on z2.id = muster_activities.zone_start_id AND z2.deleted_at IS NULL " &
                           "LEFT JOIN zones z3 on z3.id = muster_activities.zone_end_id AND z3.deleted_at IS NULL " &
                           "LEFT JOIN readers on readers.id = muster_activities.reader_id " &
                           "WHERE muster_id IS NULL AND muster_activities.deleted_at IS NULL "
                Else
                    ' The non-SQL Server branch selects plain, non-aggregated columns alongside
                    ' GROUP BY, which SQLite allows. It also pulls in every muster_activities
                    ' column.
                    sSQL = "SELECT 'VERIFIED' as status,muster_activities.timestamp as timestamp,muster_activities.entry_granted as entry_granted,muster_activities.*, muster_activities.badge_no as user_badge_no, readers.name as reader_name, user_name as [user_name]," &
                           "users.first_name, users.last_name,users.picture_id, users.emergency_creation, " &
                           "user_occupancy.current_zone_timestamp as zone_updated_at,user_occupancy.last_seen_timestamp as last_seen_timestamp, " &
                           "companies.name as company_name, " &
                           " zones.name as current_zone_name,  z2.name as came_from_zone_name, z3.name as scanned_zone_name " &
                           " from muster_activities " &
                           "LEFT JOIN users on users.id = muster_activities.user_id AND users.deleted_at IS NULL " &
                           "LEFT JOIN user_occupancy on users.id = user_occupancy.id " &
                           "LEFT JOIN companies on companies.id = users.company_id AND companies.deleted_at IS NULL " &
                           "LEFT JOIN badges on users.id = badges.user_id AND badges.deleted_at IS NULL " &
                           "LEFT JOIN zones on zones.id = user_occupancy.current_zone_id AND zones.deleted_at IS NULL " &
                           "LEFT JOIN zones z2 on z2.id = muster_activities.zone_start_id AND z2.deleted_at IS NULL " &
                           "LEFT JOIN zones z3 on z3.id = muster_activities.zone_end_id AND z3.deleted_at IS NULL " &
                           "LEFT JOIN readers on readers.id = muster_activities.reader_id " &
                           "WHERE muster_id IS NULL AND muster_activities.deleted_at IS NULL "
                End If

                If sUserFilterForSQL <> "" Then
                    sSQL &= sUserFilterForSQL
                End If

                If sMusterSiteFilter <> "" Then
                    sSQL = sSQL & sMusterSiteFilter
                End If

                If g_iConnType = DB_TYPES.SQLSERVER Then
                    ' The grouping key is user_id as text. When user_id is -1, badge_no is used
                    ' instead, so each unknown badge gets its own row. For example, two scans by
                    ' user 7 give one row, while scans with user_id -1 on badges A1 and B2 give
                    ' two rows.
                    sSQL &= " GROUP BY CASE WHEN (CONVERT(varchar(55), muster_activities.user_id) = '-1') THEN " &
                            "CONVERT(varchar(55), muster_activities.badge_no) ELSE CONVERT(VARCHAR(55), muster_activities.user_id) END
                    ORDER BY MAX(muster_activities.timestamp) DESC, MAX(users.last_name) ASC, MAX(users.first_name) ASC "
                Else
                    ' This branch groups by user_id alone.
                    sSQL = sSQL & " GROUP BY muster_activities.user_id ORDER BY muster_activities.timestamp DESC, users.last_name ASC, users.first_name ASC"
                End If

                ' Only SQLite gets LIMIT here, because the SQL Server text already carries TOP.
                If g_iConnType = DB_TYPES.SQLITE Then
                    sSQL = sSQL & " LIMIT " & iLimit
                End If
            ' Missing users are those standing in a hazard-area zone (is_hazard_area <> 0) who
            ' have no undeleted activity in the open muster.
            Case MUSTER_INFO_TYPE.MISSING_USERS

                'We will select all USERS we expected to see but haven't yet
                Dim sUDFSelects As String = ""
                ' g_UDF is shared state, so it is read under g_UDFLockObject; this stops other
                ' code holding that lock from changing the list while it is walked.
                SyncLock g_UDFLockObject
                    sUDFSelects = BuildUserUDFQueries(g_UDF)
                End SyncLock

                ' Every UDF subquery ends with a comma, so sUDFSelects can sit directly before the
                ' badge column. Status is fixed to 'UNVERIFIED' and the timestamp comes from the
                ' user's zone entry time. When bIncludeUsersFields is set, users.* is added to the
                ' selected columns.
                sSQL = "SELECT 'UNVERIFIED' as status,user_occupancy.current_zone_timestamp as timestamp, 0 as entry_granted, users.id as user_id, " & sUDFSelects &
                       "(SELECT TOP 1 badge_no from badges where badges.user_id=users.id and badges.deleted_at IS NULL) as user_badge_no, " &
                       GetSQLForFullName() & " as user_name,users.first_name, users.last_name, users.emergency_creation, " &
                       "user_occupancy.*," &
                       "readers.name as last_seen_reader_name,  " &
                       "zones.name as current_zone_name" &
                       IIf(bIncludeUsersFields, ", users.* ", "") &
                       " from users " &
                       "LEFT JOIN user_occupancy on users.id=user_occupancy.id " &
                       "LEFT join zones on user_occupancy.current_zone_id = zones.id And zones.deleted_at Is NULL " &
                       "LEFT JOIN companies on companies.id = users.company_id  " &
                       "LEFT JOIN readers on readers.id = user_occupancy.last_seen_reader_id " &
                       "WHERE zones.id Is Not NULL And zones.is_hazard_area <> 0 And users.deleted_at Is NULL And  " &
                       "(Not EXISTS(SELECT id FROM muster_activities m2 WHERE muster_id Is NULL And " &
                       "m2.user_id = users.id And m2.deleted_at IS NULL))"

                If sUserFilterForSQL <> "" Then
                    sSQL &= sUserFilterForSQL
                End If

                If sMusterSiteFilter <> "" Then
                    sSQL = sSQL & sMusterSiteFilter
                End If

                ' The ShowAndSortByLastReaderScan setting switches the sort key from zone entry
                ' time to the user's last reader scan. Ties are broken by last name, then first
                ' name.
                If g_Settings.ShowAndSortByLastReaderScan Then
                    sSQL = sSQL & " ORDER BY user_occupancy.last_seen_timestamp DESC, users.last_name ASC, users.first_name ASC LIMIT " & iLimit
                Else
                    sSQL = sSQL & " ORDER BY user_occupancy.current_zone_timestamp DESC, users.last_name ASC, users.first_name ASC LIMIT " & iLimit
                End If

        End Select

        Return sSQL

    End Function

    ''' <summary>
    ''' Produces one correlated subquery per UDF, each aliased udf_&lt;id&gt; and followed by a
    ''' comma. For example, UDF ids 3 and 8 give "(...udf_id=3) as udf_3,(...udf_id=8) as udf_8,". A
    ''' Nothing or empty list gives "". The outer query must have users in its FROM clause, because
    ''' each subquery refers to users.id.
    ''' </summary>
    Public Shared Function BuildUserUDFQueries(udfs As List(Of UDFData)) As String
        Dim sUDFSelects As String = ""
        If udfs IsNot Nothing Then
            For Each udf As UDFData In udfs
                sUDFSelects &= "(select TOP 1 value from users_udfs " &
                                "LEFT JOIN udfs ON udfs.id = users_udfs.udf_id " &
                                "where users_udfs.deleted_at IS NULL AND udfs.deleted_at IS NULL AND users_udfs.user_id=users.id AND users_udfs.udf_id=" & udf.id & ") as udf_" & udf.id & ","
            Next
        End If
        Return sUDFSelects
    End Function

    Public Sub DownloadSMSDataNow() Implements IXPressEntryAPI.DownloadSMSDataNow
        ' Does nothing when no Twilio listener has been created.
        If g_cTwilioListener IsNot Nothing Then
            g_cTwilioListener.DownloadNow()
        End If
    End Sub

    '*************************** EVENTS

    Public Function DeleteEvent(iEventID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.DeleteEvent
        ' Failing the login check returns before anything is changed, and EventModified is not
        ' called.
        If Not CanLoginEditData(sErr, Nothing) Then
            Return False
        End If

        Dim bSuccess As Boolean = False

        ' The event row must actually change, so an unknown ID returns False and the child tables
        ' are left alone.
        Dim sSQL As String = "UPDATE events set deleted_at=NOW(),updated_at=NOW() where id=" & iEventID
        If ExecuteNonQuery(sSQL, sErr, Nothing, Nothing, 0) > 0 Then
            bSuccess = True
        End If

        If bSuccess Then
            ' Child tables count only a negative result as failure, so an event with no zones
            ' still succeeds. Each later step runs only while every earlier step has succeeded.
            sSQL = "UPDATE events_zones set deleted_at=NOW(),updated_at=NOW() where event_id=" & iEventID
            If ExecuteNonQuery(sSQL, sErr, Nothing, Nothing, 0) < 0 Then
                bSuccess = False
            End If
        End If

        If bSuccess Then
            sSQL = "UPDATE events_companies set deleted_at=NOW(),updated_at=NOW() where event_id=" & iEventID
            If ExecuteNonQuery(sSQL, sErr, Nothing, Nothing, 0) < 0 Then
                bSuccess = False
            End If
        End If

        If bSuccess Then
            sSQL = "UPDATE events_groups set deleted_at=NOW(),updated_at=NOW() where event_id=" & iEventID
            If ExecuteNonQuery(sSQL, sErr, Nothing, Nothing, 0) < 0 Then
                bSuccess = False
            End If
        End If

        If bSuccess Then
            sSQL = "UPDATE events_users set deleted_at=NOW(),updated_at=NOW() where event_id=" & iEventID
            If ExecuteNonQuery(sSQL, sErr, Nothing, Nothing, 0) < 0 Then
                bSuccess = False
            End If
        End If

        If bSuccess Then
            sSQL = "UPDATE event_activities set deleted_at=NOW(),updated_at=NOW() where event_id=" & iEventID
            If ExecuteNonQuery(sSQL, sErr, Nothing, Nothing, 0) < 0 Then
                bSuccess = False
            End If
        End If

        ' The Finally block calls EventModified after the return value is fixed, whether bSuccess
        ' is True or False.
        Try
            Return bSuccess
        Finally
            EventModified(iEventID)
        End Try

    End Function

    Public Function DeleteEventActivities(lstActivityIDs As List(Of Integer), ByRef sErr As String) As Boolean Implements IXPressEntryAPI.DeleteEventActivities
        If Not CanLoginEditData(sErr, Nothing) Then
            Return False
        End If

        Dim bSuccess As Boolean = False

        ' An empty or Nothing list returns False without touching the database or calling
        ' EventModified.
        If lstActivityIDs Is Nothing OrElse lstActivityIDs.Count = 0 Then
            Return False
        End If

        ' The IDs are joined into a comma-separated list for IN (...). For example, {4, 9, 12}
        ' becomes "4,9,12" once the trailing comma is trimmed.
        Dim sActivityIDLIST As String = ""
        For Each iActivityID As Integer In lstActivityIDs
            sActivityIDLIST &= iActivityID.ToString & ","
        Next
        sActivityIDLIST = sActivityIDLIST.TrimEnd(","c)

        Dim sSQL As String = "UPDATE event_activities set deleted_at=NOW(),updated_at=NOW() where id IN (" & sActivityIDLIST & ")"
        ' Success means at least one listed activity row was updated.
        If ExecuteNonQuery(sSQL, sErr, Nothing, Nothing, 0) > 0 Then
            bSuccess = True
        End If

        ' Runs after the soft delete, and the SELECT does not filter on deleted_at, so the rows
        ' just marked are still found. Only one event_id is taken, so just that event is reported
        ' to EventModified.
        Dim iEventID As Integer = ExecuteScalarQuery("SELECT event_id from event_activities where id IN (" & sActivityIDLIST & ") LIMIT 1", "", Nothing, Nothing, "")

        Try
            Return bSuccess
        Finally
            EventModified(iEventID)
        End Try

    End Function

    Public Function ListEvents(sSearchVal As String, bIncludeArchived As Boolean, bOnlyUpcomingEvents As Boolean, ByRef sErr As String) As List(Of EventData) Implements IXPressEntryAPI.ListEvents
        Dim oTable As DataTable = Nothing
        Dim l_e As List(Of EventData) = New List(Of EventData)
        Dim oConn As DbConnection = Nothing

        Try
            Dim sWHERE, sORDERBY As String
            ' Undeleted events only, sorted by start time ascending.
            sWHERE = "WHERE deleted_at Is NULL "
            sORDERBY = " ORDER BY start_time ASC "

            Dim lParams As New List(Of DbParameter)

            If Not String.IsNullOrWhiteSpace(sSearchVal) Then
                ' This is a prefix match through a bound parameter. For example, "Gal" becomes
                ' "Gal%".
                lParams.Add(modDatabase.NewDbParameter("name", DbType.String, sSearchVal & "%"))
                sWHERE = sWHERE & " And name Like @name"
            End If
            If Not bIncludeArchived Then
                sWHERE = sWHERE & " And archived = 0"
            End If
            If bOnlyUpcomingEvents Then
                ' Keeps events that have not ended and that started less than 24 hours ago or have
                ' yet to start.
                sWHERE = sWHERE & " And (NOW() < DateTime(start_time, '+24 hours') AND NOW() < end_time) "
            End If

            ' One connection is opened here and handed to FillEventData, so every per-event child
            ' query reuses it.
            oConn = modDatabase.NewDBConnection(g_sConn)
            oConn.Open()

            oTable = modDatabase.GetDataTableBySQL("SELECT * FROM events  " & sWHERE & sORDERBY, lParams, oConn, Nothing, sErr)
            If oTable IsNot Nothing Then
                For Each oRow As DataRow In oTable.Rows
                    Dim ed As EventData = New EventData(oRow)
                    ' Rows that produce an id of -1 are skipped; FillEventData would return
                    ' Nothing for them.
                    If ed IsNot Nothing AndAlso ed.id <> -1 Then
                        ed = FillEventData(ed, sErr, oConn) 'attach users, zones, companies & groups
                        l_e.Add(ed)
                    End If
                Next
            End If

        Catch ex As Exception
            ' Any exception discards the partial list, so the caller gets Nothing and the error
            ' text in sErr.
            l_e = Nothing
            sErr = GetExceptionText(ex)
        Finally
            ' The connection is closed and disposed on every path, including after an exception.
            If oConn IsNot Nothing Then
                If oConn.State = ConnectionState.Open Then
                    oConn.Close()
                End If
                oConn.Dispose()
                oConn = Nothing
            End If
        End Try

        Return l_e

    End Function


    ''' <summary>
    ''' Returns Nothing when no events row has the given ID.
    ''' </summary>
    Public Function LoadEvent(iEventID As Integer, ByRef sErr As String) As EventData Implements IXPressEntryAPI.LoadEvent
        WriteLog("LoadEvent " & iEventID, LOG_TYPE.INFORMATION, LOG_SOURCE.DESKTOP)
        Dim oRow As DataRow = modDatabase.GetDataRowFromTable(iEventID, "events", "", sErr, Nothing, Nothing)
        Dim ed As EventData = Nothing
        If oRow IsNot Nothing Then
            ed = New EventData(oRow)
            ' Passes Nothing as the connection, so connection handling for the child queries is
            ' left to modDatabase.
            ed = FillEventData(ed, sErr, Nothing) 'attach users, zones, companies & groups
        End If
        Return ed
    End Function

    ''' <summary>
    ''' Returns Nothing for id -1. Otherwise it adds to ed's own users, groups, companies and zones
    ''' lists without clearing them, and returns the same object. Each list keeps only links whose
    ''' own row and join row are both undeleted.
    ''' </summary>
    Private Function FillEventData(ByRef ed As EventData, ByRef sErr As String, conn As DbConnection) As EventData
        Dim iEventID As Integer = ed.id
        If iEventID = -1 Then Return Nothing
        WriteLog("FillEventData " & iEventID, LOG_TYPE.INFORMATION, LOG_SOURCE.DESKTOP)

        Dim sWhere As String = " WHERE users.deleted_at IS NULL AND events_users.deleted_at IS NULL AND event_id=" & iEventID
        Dim dr As DataRowCollection = modDatabase.GetDataRowsBySQL("SELECT * FROM users " &
                                                                   " INNER JOIN events_users on events_users.user_id = users.id " &
                                                                   sWhere &
                                                                   " ORDER BY users.last_name ASC ", conn, Nothing, sErr)
        If dr IsNot Nothing Then
            For Each row As DataRow In dr
                ed.users.Add(New UserData(row))
            Next
        End If

        sWhere = " WHERE groups.deleted_at IS NULL AND events_groups.deleted_at IS NULL AND event_id=" & iEventID
        ' user_count counts the group's undeleted groups_users links.
        Dim drg As DataRowCollection = modDatabase.GetDataRowsBySQL("SELECT *, " &
                                                                    "(select count(users.id) from users inner join groups_users on groups_users.user_id = users.id " &
                                                                    "             where groups_users.deleted_at IS NULL AND groups_users.group_id=groups.id) as user_count " &
                                                                    " FROM groups " &
                                                                    " INNER JOIN events_groups on events_groups.group_id = groups.id " &
                                                                    sWhere &
                                                                    " ORDER BY groups.name ASC ", conn, Nothing, sErr)
        If drg IsNot Nothing Then
            For Each row As DataRow In drg
                Dim gdata As GroupData = New GroupData(row)
                ' The subquery count is read separately, and NullToInteger converts the raw column
                ' value.
                gdata.user_count = NullToInteger(row("user_count"))
                ed.groups.Add(gdata)
            Next
        End If

        sWhere = " WHERE companies.deleted_at IS NULL AND events_companies.deleted_at IS NULL AND event_id=" & iEventID
        ' A company's user_count counts its undeleted users by company_id.
        Dim drc As DataRowCollection = modDatabase.GetDataRowsBySQL("SELECT *, " &
                                                                    "(select count(users.id) from USERS where users.deleted_at IS NULL AND users.company_id=companies.id) as user_count " &
                                                                    " FROM companies " &
                                                                    " INNER JOIN events_companies on events_companies.company_id = companies.id " &
                                                                    sWhere &
                                                                    " ORDER BY companies.name ASC ", conn, Nothing, sErr)
        If drc IsNot Nothing Then
            For Each row As DataRow In drc
                Dim cdata As CompanyData = New CompanyData(row)
                cdata.user_count = NullToInteger(row("user_count"))
                ed.companies.Add(cdata)
            Next
        End If

        sWhere = " WHERE zones.deleted_at IS NULL AND events_zones.deleted_at IS NULL AND event_id=" & iEventID
        Dim drz As DataRowCollection = modDatabase.GetDataRowsBySQL("SELECT * FROM zones " &
                                                                   " INNER JOIN events_zones on events_zones.zone_id = zones.id " &
                                                                   sWhere &
                                                                   " ORDER BY zones.name ASC ", conn, Nothing, sErr)
        If drz IsNot Nothing Then
            For Each row As DataRow In drz
                ed.zones.Add(New ZoneData(row))
            Next
        End If

        Return ed
    End Function

    ''' <summary>
    ''' An admin login may edit any role. A login that can edit may change only roles that are not
    ''' admin. For example, an editor checking a role with is_admin True gets False and the
    ''' privilege message in sErr. A missing role or a missing login also returns False, each with
    ''' its own message.
    ''' </summary>
    Private Function CheckLoginEditPrivilegesOnRole(ByRef sErr As String, roleToCheck As RoleData) As Boolean
        If roleToCheck Is Nothing Then
            sErr = "Error in CheckLoginEditPrivileges: Role being checked is nothing"
            Return False
        End If

        Dim loggedInRole As LoggedInUserRoleData = GetLoggedInRole() 'Get the current user's role to determine if they have EDIT privs

        If loggedInRole Is Nothing Then
            sErr = "Unable to retrieve current login for privilege check."
            Return False
        End If

        Dim bEditPriv As Boolean = loggedInRole.IsAdmin() OrElse (loggedInRole.CanEdit() AndAlso Not roleToCheck.is_admin)
        If Not bEditPriv Then
            sErr = "Current login lacks required privileges to edit this data object."
        End If
        Return bEditPriv

    End Function


End Class
