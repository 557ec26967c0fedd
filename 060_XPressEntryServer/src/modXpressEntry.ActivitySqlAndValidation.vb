' Builds the activity query for the main view, checks that referenced badge, reader, door and zone
' ids exist, stamps a user's last-seen time, and records event activities while dropping
' duplicates. The query text depends on the global g_iConnType: SQLite gets four UNIONed sources
' and SQL Server gets badge activity only. SaveEventActivity runs its own input checks first, then
' ValidateData, a duplicate lookup, the INSERT and an identity lookup, in that order. Each of
' those steps receives the same conn and trans, so a caller that supplies a transaction keeps the
' whole save inside it.
Imports System.Data.Odbc
Imports System.Net.Mail
Imports Ralvaria.Alerts
Imports Ralvaria.Models
Imports Ralvaria.RFID
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Utilities
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports XPressReports

Partial Public Module modXpressEntry

    ''' <summary>
    ''' Builds the main-view activity query for the active database type and returns "" for any
    ''' other type. sWhere must be empty or a complete WHERE clause ending in whitespace, because
    ''' "AND" or "WHERE" is appended to it directly. It is repeated in every UNION branch, so it may
    ''' only use aliases common to all of them: ba, u, pictures, reader, door, c, z1 and end_zone.
    ''' </summary>
    Public Function GetActivitySQLForMainView(sWhere As String, dMoreRecentThan As Date, iRecordLimit As Integer) As String
        ' Stays "" when g_iConnType is neither SQLITE nor SQLSERVER, so callers get an empty
        ' string rather than an error for other database types.
        Dim sSQL = ""

        ' SQLite branch: badge activities, verify activities, reader logins and reader logouts are
        ' combined into one list. The final ORDER BY and LIMIT apply to the whole compound SELECT,
        ' so iRecordLimit caps the merged result rather than each branch. dMoreRecentThan is
        ' converted to UTC and formatted as "yyyy-MM-dd HH:mm:ss" text before being passed to
        ' datetime(), so stored timestamps are assumed to be UTC.
        If g_iConnType = DB_TYPES.SQLITE Then

            ' Column names come from the first SELECT: the same aliases as the SQL Server branch
            ' (user_name, door_name, ...). Every later branch must keep the same column count and order. UNION
            ' also drops rows that are identical across branches.
            sSQL = "SELECT ba.id as ba_id, CAST(pictures.tiny AS BLOB) as tiny, CASE WHEN ba.entry_granted THEN 'True' WHEN ba.notes IS NULL or ba.notes = '' THEN 'DENY' ELSE ba.notes END as Granted, u.id as id, " &
        " CASE WHEN u.id IS NULL THEN 'Unknown User' ELSE user_name END AS user_name, " &
        " door.name as door_name, reader.name as reader_name, z1.name as zone_start_name, " &
        " end_zone.name as zone_end_name, c.name as company_name, " &
        " ba.timestamp as timestamp, ba.badge_no as badge_no,u.picture_id " &
        "FROM badge_activities ba " &
        " LEFT JOIN users u ON ba.user_id=u.id " &
        " LEFT JOIN pictures ON u.picture_id=pictures.id " &
        " LEFT JOIN zones z1 ON ba.zone_start_id=z1.id " &
        " LEFT JOIN zones end_zone ON ba.zone_end_id=end_zone.id " &
        " LEFT JOIN readers reader ON ba.reader_id=reader.id " &
        " LEFT JOIN doors door ON ba.door_id=door.id " &
        " LEFT JOIN companies c ON u.company_id=c.id " &
        sWhere & IIf(Len(sWhere) = 0, "WHERE", "AND") &
        " ba.deleted_at IS NULL AND" &
        " timestamp  >= datetime('" & dMoreRecentThan.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss") & "')" &
        " UNION " &
        " SELECT ba.id as ba_id, CAST(pictures.tiny AS BLOB) as tiny, " &
        " CASE WHEN ba.entry_granted THEN 'True' WHEN ba.notes IS NULL or ba.notes = '' THEN 'DENY' ELSE ba.notes END as Granted, u.id as id, " &
        " last_name  || ', ' || first_name || CASE WHEN (mi='' or mi IS NULL) THEN '' WHEN mi != '' THEN ' ' || mi END AS user_name, " &
        " 'Verify Activity' as door_name, reader.name as reader_name, z1.name as zone_start_name, " &
        " z1.name as zone_end_name, c.name as company_name, " &
        " ba.timestamp as timestamp, ba.badge_no as badge_no,u.picture_id " &
        "FROM verify_activities ba " &
        " LEFT JOIN users u ON ba.user_id=u.id " &
        " LEFT JOIN pictures ON u.picture_id=pictures.id " &
        " LEFT JOIN zones z1 ON ba.zone_id=z1.id " &
        " LEFT JOIN zones end_zone ON ba.zone_id=end_zone.id " &
        " LEFT JOIN readers reader ON ba.reader_id=reader.id " &
        " LEFT JOIN doors door on door.id = reader.door_id " &
        " LEFT JOIN companies c ON u.company_id=c.id " &
        sWhere & IIf(Len(sWhere) = 0, "WHERE", "AND") &
        " ba.deleted_at IS NULL AND" &
        " timestamp >= datetime('" & dMoreRecentThan.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss") & "')" &
        " UNION " &
        " SELECT ba.id as ba_id, CAST(pictures.tiny AS BLOB) as tiny, 'True' as Granted, u.id as id, " &
        " last_name  || ', ' || first_name || CASE WHEN (mi='' or mi IS NULL) THEN '' WHEN mi != '' THEN ' ' || mi END AS user_name, " &
        " door.name as door_name, reader.name as reader_name, 'Login' as zone_start_name, " &
        " '' as zone_end_name, c.name as company_name, " &
        " ba.logged_in_at as timestamp, '' as badge_no,u.picture_id " &
        "FROM reader_activities ba " &
        " LEFT JOIN users u ON ba.user_id=u.id " &
        " LEFT JOIN pictures ON u.picture_id=pictures.id " &
        " LEFT JOIN doors as door ON ba.door_id=door.id " &
        " LEFT JOIN zones z1 ON door.zone_1_id=z1.id LEFT JOIN zones end_zone ON door.zone_2_id=end_zone.id " &
        " LEFT JOIN readers reader ON ba.reader_id=reader.id " &
        " LEFT JOIN companies c ON u.company_id=c.id " &
        sWhere & IIf(Len(sWhere) = 0, "WHERE", "AND") &
        " ba.logged_in_at IS NOT NULL AND " &
        " timestamp >= datetime('" & dMoreRecentThan.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss") & "')" &
        " UNION " &
        " SELECT ba.id as ba_id, CAST(pictures.tiny AS BLOB) as tiny, 'True' as Granted, u.id as id, " &
        " last_name  || ', ' || first_name || CASE WHEN (mi='' or mi IS NULL) THEN '' WHEN mi != '' THEN ' ' || mi END AS user_name, " &
        " door.name as door_name, reader.name as reader_name, 'Logout' as zone_start_name, " &
        " '' as zone_end_name, c.name as company_name, " &
        " ba.logged_out_at as timestamp, '' as badge_no,u.picture_id " &
        "  FROM reader_activities ba " &
        " LEFT JOIN users u ON ba.user_id=u.id " &
        " LEFT JOIN pictures ON u.picture_id=pictures.id " &
        " LEFT JOIN doors as door ON ba.door_id=door.id " &
        " LEFT JOIN zones z1 ON door.zone_1_id=z1.id LEFT JOIN zones end_zone ON door.zone_2_id=end_zone.id " &
        " LEFT JOIN readers reader ON ba.reader_id=reader.id " &
        " LEFT JOIN companies c ON u.company_id=c.id " &
        sWhere & IIf(Len(sWhere) = 0, "WHERE", "AND") &
        " ba.logged_out_at IS NOT NULL AND " &
        " timestamp >= datetime('" & dMoreRecentThan.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss") & "')" &
        " ORDER BY timestamp DESC LIMIT 0," & iRecordLimit

        ElseIf g_iConnType = DB_TYPES.SQLSERVER Then

            ' SQL Server branch: only badge_activities is read. TOP is applied after ORDER BY, so
            ' it returns the newest iRecordLimit rows. Notes starting with "WARN=" take priority
            ' over entry_granted. For example, "WARN=Door held" becomes "Warning: Door held",
            ' because SUBSTRING from position 6 skips the five-character prefix. The trailing ba.*
            ' adds every raw activity column, which the SQLite rows do not carry.
            sSQL = "SELECT TOP " & iRecordLimit & " ba.id as ba_id, pictures.tiny " & " as tiny, " &
                   "CASE WHEN ba.notes LIKE 'WARN=%' THEN 'Warning: ' + SUBSTRING(ba.notes,6,100) WHEN ba.entry_granted <> 0 THEN 'True' WHEN ba.notes IS NULL or ba.notes = '' THEN 'DENY' ELSE ba.notes END as Granted, u.id as id, " &
                   " CASE WHEN u.id IS NULL THEN 'Unknown User' ELSE user_name END AS user_name, " &
                   " door.name as door_name, reader.name as reader_name, z1.name as zone_start_name, " &
                   " end_zone.name as zone_end_name, c.name as company_name, ba.timestamp as timestamp, " &
                   " ba.badge_no as badge_no,u.picture_id, ba.* " &
                   " FROM badge_activities ba " &
                   " LEFT JOIN users u ON ba.user_id=u.id " &
                   " LEFT JOIN pictures ON u.picture_id=pictures.id " &
                   " LEFT JOIN zones z1 ON ba.zone_start_id=z1.id " &
                   " LEFT JOIN zones end_zone ON ba.zone_end_id=end_zone.id " &
                   " LEFT JOIN readers reader ON ba.reader_id=reader.id " &
                   " LEFT JOIN doors door ON ba.door_id=door.id " &
                   " LEFT JOIN companies c ON u.company_id=c.id " &
                   sWhere & IIf(Len(sWhere) = 0, "WHERE", "AND") &
                   " ba.deleted_at IS NULL AND" &
                   " ba.timestamp >= CAST('" & dMoreRecentThan.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss") & "' AS DATETIME)" &
                   " ORDER BY ba.timestamp DESC"

        End If
        ' Returns the assembled text only; nothing here executes it.
        Return sSQL
    End Function

    ''' <summary>
    ''' Each id equal to -1 is skipped without a query, so passing -1 for all five returns True.
    ''' Checks run in the order badge, reader, door, start zone and end zone. Once one fails,
    ''' bReturn is False and every later check is skipped. sErr is assigned rather than appended, so
    ''' it holds only the first failure's message and loses any text the caller passed in.
    ''' </summary>
    Public Function ValidateData(iBadgeID As Integer, iReaderID As Integer, iDoorID As Integer, iZoneID_1 As Integer, iZoneID_2 As Integer, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Boolean
        'Return true if all values are found to be valid

        Dim bReturn As Boolean = True

        If iBadgeID <> -1 Then
            bReturn = False
            ' An id exists when COUNT(id) is above zero. conn and trans are forwarded so the
            ' lookup can see rows written earlier in the caller's transaction.
            If ExecuteScalarQuery("SELECT COUNT(id) FROM badges where id = " & iBadgeID, , conn, trans) > 0 Then bReturn = True
            If bReturn = False Then
                sErr = "ValidateData: Invalid Badge ID"
            End If
        End If

        If iReaderID <> -1 And bReturn = True Then
            bReturn = False
            If ExecuteScalarQuery("SELECT COUNT(id) FROM readers where id = " & iReaderID, , conn, trans) > 0 Then bReturn = True
            If bReturn = False Then
                sErr = "ValidateData: Invalid Reader ID"
            End If
        End If

        If iDoorID <> -1 And bReturn = True Then
            bReturn = False
            If ExecuteScalarQuery("SELECT COUNT(id) FROM doors where id = " & iDoorID, , conn, trans) > 0 Then
                bReturn = True
            Else
                bReturn = False
            End If
            If bReturn = False Then
                ' The label comes from g_Settings.NCDoor rather than a fixed word; the zone
                ' messages below use g_Settings.NCZone the same way.
                sErr = "ValidateData: Invalid " & g_Settings.NCDoor & " ID"
            End If
        End If

        If iZoneID_1 <> -1 And bReturn = True Then
            bReturn = False
            If ExecuteScalarQuery("SELECT COUNT(id) FROM zones where id = " & iZoneID_1, , conn, trans) > 0 Then bReturn = True
            If bReturn = False Then
                sErr = "ValidateData: Invalid Start " & g_Settings.NCZone & " ID"
            End If
        End If

        If iZoneID_2 <> -1 And bReturn = True Then
            bReturn = False
            If ExecuteScalarQuery("SELECT COUNT(id) FROM zones where id = " & iZoneID_2, , conn, trans) > 0 Then bReturn = True
            If bReturn = False Then
                sErr = "ValidateData: Invalid End " & g_Settings.NCZone & " ID"
            End If
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' No return type is declared, so the function returns Object carrying whatever UpdateRecord
    ''' returns. The timestamp is converted to UTC, and the FFFFFFF specifier drops trailing zero
    ''' digits of the fraction: for example, 12:30:05.5000000 is written as "12:30:05.5".
    ''' </summary>
    Public Function UpdateLastSeenInZone(iUserId As Integer, dTimestamp As Date, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "")
        Dim sDateStr As String = Format(dTimestamp.ToUniversalTime, "yyyy-MM-dd HH:mm:ss.FFFFFFF")

        Dim col_names As New List(Of String)
        Dim col_values As New List(Of Object)

        col_names.Add("last_seen_timestamp")
        col_values.Add(sDateStr)

        col_names.Add("updated_at")
        col_values.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert)

        ' Updates only the users row whose id matches iUserId. updated_at uses the current
        ' database-insert time, not dTimestamp.
        Return UpdateRecord(col_names, col_values, "users", g_sConn, "WHERE id = " & iUserId, 0, conn, trans, sErr, False)
    End Function

    ' Saves an entry to the EventActivities table in XPressEntry
    Public Function SaveEventActivity(iEventID As Integer, iUserID As Integer, sUserName As String, iBadgeID As Integer, sBadgeNo As String, bValid As Boolean,
                                      iReaderID As Integer, iZoneID As Integer, sUnixTimeStamp As String, sMessage As String,
                                      conn As DbConnection, trans As DbTransaction, ByRef sErr As String, sFullData As String, ByRef iInsertedID As Integer) As Boolean

        Dim sSQL As String = ""
        Dim sCheckSQL As String = ""
        Dim bReturn As Boolean = False

        ' The integer form is embedded in the duplicate-check SQL text, while the INSERT passes
        ' bValid as a Boolean parameter.
        Dim iValid As Integer = IIf(bValid, 1, 0)

        ' A reader id of -1 is rejected before any database work. These early failures append to
        ' sErr, prefixed by the badge number, instead of replacing it.
        If iReaderID = -1 Then
            sErr = sErr & vbCrLf & sBadgeNo & ": Reader is not a valid reader"
            Return False
        End If

        ' Only the length is checked: anything with at least 19 characters, the length of
        ' "yyyy-MM-dd HH:mm:ss", passes without being parsed.
        If sUnixTimeStamp.Length < "yyyy-MM-dd HH:mm:ss".Length Then
            sErr = sErr & vbCrLf & sBadgeNo & ": Timestamp is invalid"
            Return False
        End If

        ' Check if User ID is valid
        If iUserID = -1 AndAlso sBadgeNo.Trim = "" Then
            ' Reached only when there is neither a user id nor a non-blank badge number; either
            ' one alone lets the save continue.
            sErr = sErr & vbCrLf & sBadgeNo & ": User is not a valid user and no badge specified"
            Return False
        End If

        Try
            ' Door and end zone are passed as -1, so only the badge, reader and zone are checked;
            ' a badge id of -1 also skips the badge check. On failure, ValidateData replaces sErr,
            ' and bReturn stays False, so nothing is inserted.
            bReturn = ValidateData(iBadgeID, iReaderID, -1, iZoneID, -1, conn, trans, sErr)
            If bReturn Then

                ' Matches every identifying column of an earlier row. For example, on SQL Server
                ' the text begins "SELECT TOP 1 id FROM event_activities"; on any other type it
                ' ends with " LIMIT 1". Only the timestamp is bound as a parameter; the integer
                ' ids are embedded in the text directly.
                sCheckSQL = "SELECT " & IIf(g_iConnType = DB_TYPES.SQLSERVER, "TOP 1 ", "") & "id FROM event_activities WHERE (event_id=" & iEventID & ") AND (badge_id=" & iBadgeID & ") AND (reader_id=" & iReaderID & ") AND (valid=" & iValid & ") AND (zone_id=" & iZoneID & ") AND (timestamp = @timestamp) AND (user_id=" & iUserID & ")" & IIf(g_iConnType = DB_TYPES.SQLSERVER, "", " LIMIT 1")
                Dim CheckParameters As New List(Of DbParameter)
                CheckParameters.Add(NewDbParameter("timestamp", DbType.String, sUnixTimeStamp))

                'work out if we have had this message before, if so drop it
                If DoRecordsExist(sCheckSQL, CheckParameters, conn, trans) Then
                    ' bReturn is still True from ValidateData, so a duplicate reports success,
                    ' leaves iInsertedID unchanged and writes nothing.
                    sErr = sErr & vbCrLf & "Duplicate entry....drop it, but return success"
                Else
                    ' One captured value fills both created_at and updated_at, so a new row always
                    ' starts with the two equal.
                    Dim dtTime As DateTime = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert
                    ' Save the event activity with DB parameters
                    Dim DbParameters As New List(Of DbParameter)
                    DbParameters.Add(NewDbParameter("event_id", DbType.Int32, iEventID))
                    DbParameters.Add(NewDbParameter("user_id", DbType.Int32, iUserID))
                    DbParameters.Add(NewDbParameter("user_name", DbType.String, sUserName))
                    DbParameters.Add(NewDbParameter("badge_id", DbType.Int32, iBadgeID))
                    DbParameters.Add(NewDbParameter("badge_no", DbType.String, sBadgeNo))
                    DbParameters.Add(NewDbParameter("valid", DbType.Boolean, bValid))
                    DbParameters.Add(NewDbParameter("invalid_reason", DbType.String, sMessage))
                    DbParameters.Add(NewDbParameter("reader_id", DbType.Int32, iReaderID))
                    DbParameters.Add(NewDbParameter("zone_id", DbType.Int32, iZoneID))
                    DbParameters.Add(NewDbParameter("timestamp", DbType.String, sUnixTimeStamp))
                    DbParameters.Add(NewDbParameter("created_at", DbType.DateTime, dtTime))
                    DbParameters.Add(NewDbParameter("updated_at", DbType.DateTime, dtTime))
                    sSQL = "INSERT INTO event_activities (event_id,user_id,user_name,badge_id,badge_no,valid,invalid_reason, reader_id,zone_id,timestamp,created_at,updated_at) VALUES " &
                       "(@event_id,@user_id,@user_name,@badge_id,@badge_no,@valid,@invalid_reason, @reader_id,@zone_id,@timestamp,@created_at,@updated_at)"

                    Dim bDisposeConn As Boolean = False
                    ' When the caller supplies no connection, one is opened from g_sConn for the
                    ' insert and closed in the Finally block. A caller's connection is left open
                    ' for the caller to manage.
                    If conn Is Nothing Then
                        bDisposeConn = True
                        conn = modDatabase.NewDBConnection(g_sConn)
                        conn.Open()
                    End If

                    Try

                    ' ExecuteNonQuery returns the affected-row count; only a positive count is
                    ' treated as a successful insert.
                    If modDatabase.ExecuteNonQuery(sSQL, DbParameters, sErr, conn, trans) > 0 Then
                        sErr = sErr & vbCrLf & "Record Inserted : " & sSQL
                        bReturn = True

                        ' The identity query uses the same conn that ran the INSERT, so the id
                        ' read back belongs to this insert rather than to one made on another
                        ' connection.
                        iInsertedID = ExecuteScalarQuery(SQL_LAST_INSERTED_IDENTITY(conn), g_sConn, conn, trans)
                    Else
                        sErr = sErr & vbCrLf & "SQL did not insert entry : " & sSQL
                        bReturn = False
                    End If

                    Finally
                    ' Runs whether the insert succeeded or threw, so a connection opened here is
                    ' released before any exception reaches the outer Catch.
                    If bDisposeConn Then
                        conn.Close()
                        conn.Dispose()
                        conn = Nothing
                    End If
                    End Try

                End If

            End If


        Catch ex As Exception

            ' Any exception in validation, the duplicate lookup or the insert ends here as False.
            ' sSQL is still "" if the failure came before the INSERT text was built.
            bReturn = False
            sErr = sErr & vbCrLf & "Save Event Activity : " & ex.Message & " : " & sSQL
        End Try


        ' True means the row was inserted or was found to be a duplicate; False means input or
        ' validation failed, the insert affected no rows, or an exception was caught.
        Return bReturn
    End Function

End Module
