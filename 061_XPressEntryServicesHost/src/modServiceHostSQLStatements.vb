' Builds SQL text for paged reads of badge activity, alerts, alarm activity and users, choosing
' SQLite or SQL Server syntax from g_iConnType. The SQL_ functions return an empty string for any
' other connection type. SQLite branches page with LIMIT and OFFSET. SQL Server branches number
' rows with ROW_NUMBER in a subquery and keep RowNum BETWEEN offset+1 AND offset+limit. Ids and
' filter text are concatenated into the query as given; the alarm description search is the
' exception and stays as an @description parameter for the caller to bind. SQL_GetUserStart reuses
' SQL_GetUsers to find one user's position in the sorted list.
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Utilities
Imports Ralvaria.Models

Public Module modServiceHostSQLStatements

    'REGION sql statements


    Public Function SQL_GetBadgeActivityDatatable(iLimit As Integer, iOffset As Integer, Optional sActivityExternalIDs As String = "", Optional bJoinReaderActivities As Boolean = False, Optional sAdditionalSelect As String = "") As String
        ' Returns the newest badge activity first. sAdditionalSelect is spliced directly after
        ' SELECT, so a non-empty value must end with a comma. sActivityExternalIDs goes verbatim
        ' inside IN (...), so it must already be a comma-separated list.
        Dim sQuery As String = ""
        Dim sExternalReaderIDsSQL As String = ""
        If String.IsNullOrEmpty(sActivityExternalIDs) = False Then
            sExternalReaderIDsSQL = "badge_in.external_id IN (" + sActivityExternalIDs + ") AND "
        End If
        ' SQLite converts the timestamp with DateTime(...,'localtime'). LIMIT is always emitted,
        ' and OFFSET only when it is positive.
        If g_iConnType = modDatabase.DB_TYPES.SQLITE Then
            sQuery = "SELECT " & sAdditionalSelect & " CASE WHEN badge_in.id Is NULL THEN -1 ELSE badge_in.id END AS id, badge_in.entry_granted, CASE WHEN badge_in.entry_granted = 0 THEN 'False' ELSE 'True' END as access_granted, CASE WHEN last_name IS NULL THEN '' ELSE last_name END ||', ' ||  CASE WHEN first_name IS NULL then '' ELSE first_name END || ' ' ||   CASE WHEN mi IS NULL THEN '' ELSE mi END  AS name, " &
        " companies.name as company_name,users.employee_no,badge_in.badge_no as badge_no, DateTime(badge_in.timestamp, 'localtime') AS timestamp, " &
        " zone_in.name AS zone_name, " &
        " zone_start.name AS zone_start, " &
        " door_in.name AS door_name, readers.id AS reader_id, readers.name AS reader_name,badge_in.id, badge_in.user_name, badge_in.badge_no, badge_in.notes, badge_in.auto_exit, badge_in.reader_id, badge_in.user_id, badge_in.updated_at " &
        "FROM badge_activities badge_in " &
        " LEFT JOIN users ON (users.id = badge_in.user_id) " &
        " LEFT JOIN badges ON (badges.id = badge_in.badge_id) LEFT JOIN companies ON (users.company_id = companies.id) " &
        " LEFT JOIN doors door_in ON (door_in.id = badge_in.door_id) " &
        " LEFT JOIN zones zone_start ON (zone_start.id = badge_in.zone_start_id) " &
        " LEFT JOIN zones zone_in ON (zone_in.id = badge_in.zone_end_id) " &
        " LEFT JOIN readers ON (badge_in.reader_id = readers.id) " &
        " WHERE " & sExternalReaderIDsSQL & "badge_in.deleted_at IS NULL " &
        " AND readers.deleted_at IS NULL " &
        " AND users.deleted_at IS NULL " &
        " order by badge_in.timestamp DESC " &
        " LIMIT " & iLimit

            If (iOffset > 0) Then
                sQuery += " OFFSET " & iOffset
            End If

        ElseIf g_iConnType = modDatabase.DB_TYPES.SQLSERVER Then

            ' The inner query numbers rows newest first. The outer query treats the stored
            ' timestamp as offset zero and shifts it to the server's current offset with
            ' SWITCHOFFSET. With iLimit 50 and iOffset 100, the window is RowNum 101 to 150.
            sQuery = "SELECT CONVERT(datetime,        SWITCHOFFSET(CONVERT(datetimeoffset,timestamp),        DATENAME(TzOffset, SYSDATETIMEOFFSET()))) AS timestamp, * FROM " &
"(SELECT ROW_NUMBER() OVER (ORDER BY badge_in.timestamp DESC) as RowNum, " & sAdditionalSelect & " badge_in.entry_granted, CASE WHEN badge_in.entry_granted = 0 THEN 'False' ELSE 'True' END as access_granted, CASE WHEN last_name IS NULL THEN '' ELSE last_name END + ', ' +  CASE WHEN first_name IS NULL then '' ELSE first_name END + ' ' +  CASE WHEN mi IS NULL THEN '' ELSE mi END  AS name, companies.name as company_name,users.employee_no,zone_in.name AS zone_name, " &
" zone_start.name AS zone_start, " &
" door_in.name AS door_name, readers.name AS reader_name,badge_in.id, badge_in.user_name, badge_in.badge_no, badge_in.notes, badge_in.auto_exit, badge_in.user_id, badge_in.reader_id, badge_in.timestamp, badge_in.updated_at " &
"FROM badge_activities badge_in " &
" LEFT JOIN users ON (users.id = badge_in.user_id) " &
" LEFT JOIN badges ON (badges.id = badge_in.badge_id) LEFT JOIN companies ON (users.company_id = companies.id) " &
" LEFT JOIN doors door_in ON (door_in.id = badge_in.door_id) " &
" LEFT JOIN zones zone_start ON (zone_start.id = badge_in.zone_start_id) " &
" LEFT JOIN zones zone_in ON (zone_in.id = badge_in.zone_end_id) " &
" LEFT JOIN readers ON (badge_in.reader_id = readers.id) " &
" WHERE " & sExternalReaderIDsSQL & "(badge_in.deleted_at IS NULL) " &
" AND readers.deleted_at IS NULL " &
" AND users.deleted_at IS NULL) " &
"AS mytable WHERE RowNum BETWEEN " & (iOffset + 1) & " AND " & (iOffset + iLimit)
        End If
        Return sQuery
    End Function


    Public Function SQL_GetAlerts(iLimit As Integer, iOffset As Integer) As String
        ' SQLite orders by timestamp and adds LIMIT only when iLimit is positive, with OFFSET only
        ' inside that case. SQL Server orders by id and always applies the RowNum window, so
        ' iLimit must be positive there to return rows.
        Dim sQuery As String = ""

        If g_iConnType = modDatabase.DB_TYPES.SQLITE Then
            ' STRFTIME %f gives seconds with three decimals, and RTRIM strips trailing zeros, so
            ' 05.500 becomes 05.5.
            sQuery = "SELECT id, name, description, alert_source, acknowledged_flags, RTRIM(STRFTIME('%Y-%m-%d %H:%M:%f', timestamp,'localtime'),'0') as timestamp_local FROM alerts WHERE deleted_at IS NULL"
            sQuery &= " ORDER by timestamp DESC "

            If iLimit > 0 Then
                sQuery &= " LIMIT " & iLimit
                If iOffset > 0 Then
                    sQuery &= " OFFSET " & iOffset
                End If
            End If

        ElseIf g_iConnType = modDatabase.DB_TYPES.SQLSERVER Then
            ' timestamp_local comes from modDatabase.SQL_LOCALTIME. A limit of 20 and an offset of
            ' 40 select rows 41 to 60.
            sQuery = "SELECT id, name, description, alert_source, acknowledged_flags,timestamp_local FROM (SELECT ROW_NUMBER() OVER (ORDER BY id DESC) as RowNum, id, name, description, alert_source, acknowledged_flags, " & modDatabase.SQL_LOCALTIME("timestamp") & " as timestamp_local FROM alerts WHERE deleted_at IS NULL) as mytable WHERE RowNum BETWEEN " & (iOffset + 1) & " AND " & (iOffset + iLimit)
        End If

        Return sQuery
    End Function
    Public Function BuildAlarmsActivitySQLWhere(searchFilter As SearchFilterData) As String
        Dim sWhere As String = ""

        If searchFilter Is Nothing Then Return ""

        If String.IsNullOrEmpty(searchFilter.sFilterText) = False Then
            sWhere &= " (description LIKE @description) "
        End If

        If searchFilter.dtStart.HasValue AndAlso searchFilter.dtStart.HasValue Then
            If sWhere <> "" Then sWhere &= " AND "
            sWhere &= " (timestamp >= '" & searchFilter.dtStart.Value.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF") & "')"
        End If
        If searchFilter.dtEnd.HasValue AndAlso searchFilter.dtEnd.HasValue Then
            If sWhere <> "" Then sWhere &= " AND "
            sWhere &= " (timestamp <= '" & searchFilter.dtEnd.Value.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF") & "')"
        End If

        Return sWhere
    End Function

    Public Function SQL_GetAlarms(searchFilter As SearchFilterData) As String
        Dim sQuery As String = ""
        Dim sWhere As String = ""
        Dim iLimit As Integer = -1
        Dim iOffset As Integer = -1

        ' Pages count from zero: a page size of 25 and current page 2 give offset 50. Without a
        ' filter, both values stay -1, and SQLite then adds neither LIMIT nor OFFSET.
        If searchFilter IsNot Nothing Then
            iLimit = searchFilter.iPageSize
            iOffset = (searchFilter.iPageSize * searchFilter.iCurrentPage)
        End If


        sWhere = BuildAlarmsActivitySQLWhere(searchFilter)
        ' The builder's conditions follow deleted_at IS NULL, hence the AND prefix.
        If String.IsNullOrEmpty(sWhere) = False Then sWhere = " AND " & sWhere

        If g_iConnType = modDatabase.DB_TYPES.SQLITE Then

            Dim sLimit As String = ""
            Dim sOffset As String = ""

            If iLimit >= 0 Then sLimit = " LIMIT " & iLimit
            If iOffset >= 0 Then sOffset = " OFFSET " & iOffset

            sQuery = "SELECT id, alarm_type, source_type, source, description, acknowledged, RTRIM(STRFTIME('%Y-%m-%d %H:%M:%f', timestamp,'localtime'),'0') as timestamp FROM alarm_activities WHERE deleted_at IS NULL " & sWhere
            sQuery &= " ORDER by timestamp DESC "
            sQuery &= sLimit & sOffset
        ElseIf g_iConnType = modDatabase.DB_TYPES.SQLSERVER Then
            ' A negative offset becomes 0 and a limit below 1 becomes 100000000, so an unpaged
            ' request still fits the BETWEEN window. This branch orders by id, while SQLite orders
            ' by timestamp.
            If iOffset < 0 Then iOffset = 0
            If iLimit < 1 Then iLimit = 100000000
            sQuery = "SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY id DESC) as RowNum, alarm_activities.* FROM alarm_activities WHERE deleted_at IS NULL " & sWhere & ") as mytable WHERE RowNum BETWEEN " & (iOffset + 1) & " AND " & (iOffset + iLimit)

        End If

        Return sQuery
    End Function




    Public Function SQL_GetUsers(iID As Integer, iLimit As Integer, iOffset As Integer, sFilter As String) As String
        Dim sQuery As String = ""
        Dim sUserID As String = ""

        ' An iID of -1 means all users; any other value adds an id condition. sFilter is appended
        ' after AND without parentheses and may use the aliases u and up, plus b in the SQLite
        ' branch.
        If iID <> -1 Then sUserID = " And u.id = " & iID.ToString

        If String.IsNullOrEmpty(sFilter) = False Then
            sUserID &= " AND " & sFilter
        End If

        ' The badges join yields one row per badge, and DISTINCT merges only rows that are fully
        ' identical, including badge_no. A negative limit or offset omits that clause.
        If g_iConnType = modDatabase.DB_TYPES.SQLITE Then
            Dim sLimit As String = ""
            Dim sOffset As String = ""

            If iLimit >= 0 Then sLimit = " LIMIT " & iLimit
            If iOffset >= 0 Then sOffset = " OFFSET " & iOffset

            sQuery = "SELECT DISTINCT u.id AS user_id, u.first_name, u.last_name, u.start_date, u.end_date, b.badge_no, " &
"u.*" &
"FROM users u " &
"LEFT JOIN badges b ON u.id = b.user_id " &
"LEFT JOIN user_profiles up ON up.id = u.user_profile_id " &
"WHERE u.deleted_at Is NULL " & sUserID & " " &
"ORDER by u.last_name ASC, u.first_name ASC"

            sQuery &= sLimit & sOffset
        ElseIf g_iConnType = modDatabase.DB_TYPES.SQLSERVER Then
            ' Same defaults as SQL_GetAlarms: a negative offset becomes 0 and a limit below 1
            ' becomes 100000000. This branch does not join badges.
            If iOffset < 0 Then iOffset = 0
            If iLimit < 1 Then iLimit = 100000000

            sQuery = "Select * FROM " &
"(SELECT ROW_NUMBER() OVER (ORDER BY u.last_name ASC, u.first_name ASC) as RowNum, " &
"u.id AS user_id, " &
"/*(SELECT TOP 1 badge_no FROM badges WHERE badges.user_id = u.id And deleted_at Is NULL) as badge_no, */ " &
"u.* " &
"From users u " &
"LEFT JOIN user_profiles up ON up.id = u.user_profile_id " &
"Where  u.deleted_at Is NULL " & sUserID &
" ) AS mytable WHERE RowNum BETWEEN " & (iOffset + 1) & " AND " & (iOffset + iLimit)
        End If

        Return sQuery
    End Function


    Public Function SQL_GetUsersCount(Optional sFilter As String = "") As String
        Dim sQuery As String = ""

        Dim sFilterSQL As String = ""

        ' The filter is wrapped in parentheses so that an OR inside it stays grouped.
        ' COUNT(DISTINCT u.id) counts a user with several badges only once.
        If String.IsNullOrEmpty(sFilter) = False Then
            sFilterSQL &= " AND (" & sFilter & ")"
        End If

        If g_iConnType = modDatabase.DB_TYPES.SQLITE Then
            sQuery = "SELECT COUNT(DISTINCT u.id) as user_count " &
"FROM users u " &
" LEFT JOIN badges b ON b.user_id = u.id " &
" LEFT JOIN user_profiles up ON up.id = u.user_profile_id " &
" WHERE u.deleted_at Is NULL " & sFilterSQL &
" ORDER by u.last_name ASC, u.first_name ASC"

        ElseIf g_iConnType = modDatabase.DB_TYPES.SQLSERVER Then
            sQuery = "SELECT COUNT(DISTINCT u.id) as user_count " &
"FROM users u " &
" LEFT JOIN badges b ON b.user_id = u.id " &
" LEFT JOIN user_profiles up ON up.id = u.user_profile_id " &
" WHERE u.deleted_at Is NULL " & sFilterSQL

        End If
        Return sQuery
    End Function

    Public Function SQL_GetUserStart(iUserID As Integer, sFilter As String) As String
        Dim sQuery As String = ""

        ' Wraps the unpaged user query (all -1 arguments) and picks the row for iUserID. On SQL
        ' Server, RowNum is the user's 1-based position in last-name, first-name order, so the
        ' third user listed yields 3. SQLite reads rowid instead.
        If g_iConnType = modDatabase.DB_TYPES.SQLSERVER Then
            sQuery = "SELECT RowNum FROM (" & SQL_GetUsers(-1, -1, -1, sFilter) & ") as row WHERE user_id = " & iUserID
        ElseIf g_iConnType = modDatabase.DB_TYPES.SQLITE Then
            sQuery = "SELECT rowid FROM (" & SQL_GetUsers(-1, -1, -1, sFilter) & ") as row WHERE user_id = " & iUserID
        End If

        Return sQuery
    End Function


    'ENDREGION

End Module
