' Builds the activity-list query for the main view and stores event badge scans after checking
' that the ids they reference exist. SaveEventActivity calls ValidateData for the badge, reader
' and start zone, then runs a duplicate lookup before inserting and reading back the new row id.
' UpdateLastSeenInZone writes a user's last-seen time through UpdateRecord. The shared setting
' g_iConnType picks the SQL dialect in each function, and g_Settings supplies the configured names
' for users, doors and zones. Every database helper accepts an optional connection and
' transaction, so a caller can run several of these steps on one connection.
Imports System.Data.Common
Imports XPressReports

Imports XPressEntry
Imports Ralvaria.DatabaseSync
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Utilities

Partial Public Module modXpressEntry

    ''' <summary>
    ''' Returns SQL text only; nothing is executed here. sWhere is pasted in as is and followed
    ''' directly by "AND", so it must carry its own WHERE keyword and a trailing space. For example,
    ''' "WHERE u.id = 5 " gives "WHERE u.id = 5 AND ba.deleted_at IS NULL", while an empty sWhere
    ''' gives "WHERE ba.deleted_at IS NULL". iOffset skips that many of the newest rows and
    ''' iRecordLimit caps how many rows come back.
    ''' </summary>
    Public Function GetActivitySQLForMainView(sWhere As String,
                                                   dMoreRecentThan As DateTime, iRecordLimit As Integer, Optional iOffset As Integer = 0) As String

        ' Stays empty when the connection type is neither SQLite nor SQL Server, so the caller
        ' receives an empty string.
        Dim sSQL As String = ""

        ' SQLite unions four sources: badge activities, verify activities, reader logins and
        ' reader logouts. Each SELECT yields the same columns in the same order so the UNION lines
        ' up, and the column headings come from the configured user, door and zone names. The
        ' ORDER BY and LIMIT apply to the whole union. For example, iOffset 50 and iRecordLimit 25
        ' give rows 51 to 75, newest first. UNION also drops rows that are identical across every
        ' column.
        If g_iConnType = DB_TYPES.SQLITE Then


            ' Granted shows 'True' when entry was granted, otherwise the notes text, or 'DENY'
            ' when the notes are empty or null. Verify rows use 'Verify Activity' as the door,
            ' find the door through the reader, and show their single zone as both start and end.
            ' Login and logout rows are always 'True', put 'Login' or 'Logout' in the start-zone
            ' column, and leave the end zone and badge number blank. The cutoff time is converted
            ' to UTC before formatting, so stored timestamps are compared as UTC.
            sSQL =
                "SELECT ba.id as ba_id, CAST(pictures.tiny AS BLOB) as tiny, CASE WHEN ba.entry_granted THEN 'True' WHEN ba.notes IS NULL or ba.notes = '' THEN 'DENY' ELSE ba.notes END as Granted, u.id as id, " _
                & " CASE WHEN u.id IS NULL THEN 'Unknown User' ELSE user_name END AS '" & g_Settings.NCUser & "', " _
                & " door.name as '" & g_Settings.NCDoor & "', reader.name as Reader, z1.name as 'Start " & g_Settings.NCZone & "', " _
                & " end_zone.name as 'End " & g_Settings.NCZone & "', c.name as 'Company', " _
                & " ba.timestamp as timestamp, ba.badge_no as badge_no,u.picture_id" _
                & " FROM badge_activities ba " _
                & " LEFT JOIN users u ON ba.user_id=u.id " _
                & " LEFT JOIN pictures ON u.picture_id=pictures.id " _
                & " LEFT JOIN zones z1 ON ba.zone_start_id=z1.id " _
                & " LEFT JOIN zones end_zone ON ba.zone_end_id=end_zone.id " _
                & " LEFT JOIN readers reader ON ba.reader_id=reader.id " _
                & " LEFT JOIN doors door ON ba.door_id=door.id " _
                & " LEFT JOIN companies c ON u.company_id=c.id " _
                & IIf(Len(sWhere) = 0, "WHERE", sWhere & "AND") & " ba.deleted_at IS NULL" _
                & " AND" _
                & " timestamp  >= datetime('" & dMoreRecentThan.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss") & "')" _
                & " UNION " _
                & " SELECT ba.id as ba_id, CAST(pictures.tiny AS BLOB) as tiny, " _
                & " CASE WHEN ba.entry_granted THEN 'True' WHEN ba.notes IS NULL or ba.notes = '' THEN 'DENY' ELSE ba.notes END as Granted, u.id as id, " _
                & " last_name  || ', ' || first_name || CASE WHEN (mi='' or mi IS NULL) THEN '' WHEN mi != '' THEN ' ' || mi END AS '" & g_Settings.NCUser & "', " _
                & " 'Verify Activity' as '" & g_Settings.NCDoor & "', reader.name as Reader, z1.name as 'Start " & g_Settings.NCZone & "', " _
                & " z1.name as 'End " & g_Settings.NCZone & "', c.name as 'Company', " _
                & " ba.timestamp as timestamp, ba.badge_no as badge_no,u.picture_id" _
                & " FROM verify_activities ba " _
                & " LEFT JOIN users u ON ba.user_id=u.id " _
                & " LEFT JOIN pictures ON u.picture_id=pictures.id " _
                & " LEFT JOIN zones z1 ON ba.zone_id=z1.id " _
                & " LEFT JOIN readers reader ON ba.reader_id=reader.id " _
                & " LEFT JOIN doors door on door.id = reader.door_id " _
                & " LEFT JOIN companies c ON u.company_id=c.id " _
                & IIf(Len(sWhere) = 0, "WHERE", sWhere & "AND") & " ba.deleted_at IS NULL" _
                & " AND" _
                & " timestamp >= datetime('" & dMoreRecentThan.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss") & "')" _
                & " UNION " _
                & " SELECT ba.id as ba_id, CAST(pictures.tiny AS BLOB) as tiny, 'True' as Granted, u.id as id, " _
                & " last_name  || ', ' || first_name || CASE WHEN (mi='' or mi IS NULL) THEN '' WHEN mi != '' THEN ' ' || mi END AS '" & g_Settings.NCUser & "', " _
                & " door.name as '" & g_Settings.NCDoor & "', reader.name as Reader, 'Login' as 'Start " & g_Settings.NCZone & "', " _
                & " '' as 'End " & g_Settings.NCZone & "', c.name as 'Company', " _
                & " ba.logged_in_at as timestamp, '' as badge_no,u.picture_id" _
                & " FROM reader_activities ba " _
                & " LEFT JOIN users u ON ba.user_id=u.id " _
                & " LEFT JOIN pictures ON u.picture_id=pictures.id " _
                & " LEFT JOIN doors as door ON ba.door_id=door.id " _
                & " LEFT JOIN readers reader ON ba.reader_id=reader.id " _
                & " LEFT JOIN companies c ON u.company_id=c.id " _
                & IIf(Len(sWhere) = 0, "WHERE", sWhere & "AND") & " ba.logged_in_at IS NOT NULL" _
                & " AND " _
                & " timestamp >= datetime('" & dMoreRecentThan.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss") & "')" _
                & " UNION " _
                & " SELECT ba.id as ba_id, CAST(pictures.tiny AS BLOB) as tiny, 'True' as Granted, u.id as id, " _
                & " last_name  || ', ' || first_name || CASE WHEN (mi='' or mi IS NULL) THEN '' WHEN mi != '' THEN ' ' || mi END AS '" & g_Settings.NCUser & "', " _
                & " door.name as '" & g_Settings.NCDoor & "', reader.name as Reader, 'Logout' as 'Start " & g_Settings.NCZone & "', " _
                & " '' as 'End " & g_Settings.NCZone & "', c.name as 'Company', " _
                & " ba.logged_out_at as timestamp, '' as badge_no,u.picture_id " _
                & "  FROM reader_activities ba " _
                & " LEFT JOIN users u ON ba.user_id=u.id " _
                & " LEFT JOIN pictures ON u.picture_id=pictures.id " _
                & " LEFT JOIN doors as door ON ba.door_id=door.id " _
                & " LEFT JOIN readers reader ON ba.reader_id=reader.id " _
                & " LEFT JOIN companies c ON u.company_id=c.id " _
                & IIf(Len(sWhere) = 0, "WHERE", sWhere & "AND") & " ba.logged_out_at IS NOT NULL" _
                & " AND " _
                & " timestamp >= datetime('" & dMoreRecentThan.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss") & "')" _
                & " ORDER BY timestamp DESC LIMIT " & iOffset & "," & iRecordLimit



        ElseIf g_iConnType = DB_TYPES.SQLSERVER Then

            ' The MSSQL branch covers badge activities only and uses fixed column aliases instead
            ' of the configured names. OFFSET and FETCH take the newest rows by timestamp after the
            ' offset, and ba.* adds every raw column after the named ones.
            sSQL =
                "SELECT ba.id as ba_id, pictures.tiny  as tiny, CASE WHEN ba.notes LIKE 'WARN=%' THEN " _
                & "'Warning: ' + SUBSTRING(ba.notes,6,100) WHEN ba.entry_granted <> 0 THEN 'True' WHEN ba.notes IS NULL or ba.notes = '' " _
                & "THEN 'DENY' ELSE ba.notes END as Granted, u.id as id, " _
                & " CASE WHEN u.id IS NULL THEN 'Unknown User' ELSE user_name END AS user_name, " _
                & " door.name as door_name, reader.name as reader_name, z1.name as zone_start_name, " _
                & " end_zone.name as zone_end_name, c.name as company_name, ba.timestamp as timestamp, " _
                & " ba.badge_no as badge_no,u.picture_id, ba.* " _
                & " FROM badge_activities ba " _
                & " LEFT JOIN users u ON ba.user_id=u.id " _
                & " LEFT JOIN pictures ON u.picture_id=pictures.id " _
                & " LEFT JOIN zones z1 ON ba.zone_start_id=z1.id " _
                & " LEFT JOIN zones end_zone ON ba.zone_end_id=end_zone.id " _
                & " LEFT JOIN readers reader ON ba.reader_id=reader.id " _
                & " LEFT JOIN doors door ON ba.door_id=door.id " _
                & " LEFT JOIN companies c ON u.company_id=c.id " _
                & IIf(Len(sWhere) = 0, "WHERE", sWhere & "AND") & " ba.deleted_at IS NULL" _
                & " AND" _
                & " ba.timestamp >= CAST('" & dMoreRecentThan.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss") & "' AS DATETIME)" _
                & " ORDER BY ba.timestamp DESC OFFSET " & iOffset & " ROWS FETCH NEXT " & iRecordLimit & " ROWS ONLY"

        End If

        ' Returns the SQL for the current dialect, or the empty string when no branch matched.
        Return sSQL
    End Function


    ''' <summary>
    ''' Each id of -1 means "not supplied" and is skipped. The checks run in a fixed order: badge,
    ''' reader, door, start zone, end zone. Once one check fails, bRet stays False, so each later
    ''' check is skipped because it requires bRet. For example, with a valid badge and reader 99
    ''' missing, sErr becomes "ValidateData: Invalid Reader ID" and the door and zones are never
    ''' queried. On failure sErr is assigned rather than appended, replacing any text the caller
    ''' passed in. On success sErr is left unchanged.
    ''' </summary>
    Public Function ValidateData(iBadgeID As Integer, iReaderID As Integer, iDoorID As Integer, iZoneID_1 As Integer,
                             iZoneID_2 As Integer, Optional conn As DbConnection = Nothing,
                             Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Boolean

        ' Starts True so that a call with every id set to -1 counts as valid.
        Dim bRet As Boolean = True

        ' if fields provided in call, then verify they have valid values

        If iBadgeID <> -1 Then
            bRet = False
            ' A row count above zero means the badge exists. The same COUNT test is used for every
            ' table below.
            If ExecuteScalarQuery("SELECT COUNT(id) FROM badges where id = " & iBadgeID, "", conn, trans, "") > 0 _
            Then bRet = True
            If Not bRet Then
                sErr = "ValidateData: Invalid Badge ID"
            End If
        End If

        If iReaderID <> -1 And bRet Then
            bRet = False
            If ExecuteScalarQuery("SELECT COUNT(id) FROM readers where id = " & iReaderID, "", conn, trans, "") > 0 _
            Then bRet = True
            If Not bRet Then
                sErr = "ValidateData: Invalid Reader ID"
            End If
        End If

        If iDoorID <> -1 And bRet Then
            bRet = False
            If ExecuteScalarQuery("SELECT COUNT(id) FROM doors where id = " & iDoorID, "", conn, trans, "") > 0 _
            Then
                bRet = True
            Else
                bRet = False
            End If
            If Not bRet Then
                ' The message uses the configured door name, so its wording follows site settings.
                sErr = "ValidateData: Invalid " & g_Settings.NCDoor & " ID"
            End If
        End If

        If iZoneID_1 <> -1 And bRet Then
            bRet = False
            If ExecuteScalarQuery("SELECT COUNT(id) FROM zones where id = " & iZoneID_1, "", conn, trans, "") > 0 _
            Then bRet = True
            If Not bRet Then
                ' Zone messages say "Start" or "End" with the configured zone name so the caller
                ' can tell which zone failed.
                sErr = "ValidateData: Invalid Start " & g_Settings.NCZone & " ID"
            End If
        End If

        If iZoneID_2 <> -1 And bRet Then
            bRet = False
            If ExecuteScalarQuery("SELECT COUNT(id) FROM zones where id = " & iZoneID_2, "", conn, trans, "") > 0 _
            Then bRet = True
            If Not bRet Then
                sErr = "ValidateData: Invalid End " & g_Settings.NCZone & " ID"
            End If
        End If


        Return bRet

    End Function

    ''' <summary>
    ''' Sets users.last_seen_timestamp and updated_at for the one user whose id matches, and returns
    ''' whatever UpdateRecord returns.
    ''' </summary>
    Public Function UpdateLastSeenInZone(iUserId As Integer, dTimestamp As DateTime,
                                     Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing,
                                     Optional ByRef sErr As String = "")

        ' The time is converted to UTC and stored as text with up to seven fractional-second
        ' digits. The F specifier drops trailing zeros, so 12:30:05.250 is written as
        ' "12:30:05.25".
        Dim sTSMS = Format(dTimestamp.ToUniversalTime(), "yyyy-MM-dd HH:mm:ss.FFFFFFF")
        Dim lFields As New List(Of String)
        Dim lValues As New List(Of Object)

        lFields.Add("last_seen_timestamp")
        lValues.Add(sTSMS)
        lFields.Add("updated_at")
        ' updated_at comes from the shared database UTC clock helper rather than from dTimestamp.
        lValues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert())

        ' The WHERE clause limits the update to the row with iUserId, using the caller's
        ' connection and transaction when they are supplied.
        Return UpdateRecord(lFields, lValues, "users", g_sConn, "WHERE id = " & iUserId, 0, conn, trans, sErr, False)
    End Function

    ''' <summary>
    ''' Returns True when a row is inserted, and also when an identical row already exists. sErr is
    ''' appended to line by line, and a successful insert adds a "Record Inserted" line. iInsertedID
    ''' is set only when a new row is actually inserted.
    ''' </summary>
    Public Function SaveEventActivity(iEventID As Integer, iUserID As Integer, sUserName As String,
                                      iBadgeID As Integer, sBadgeNo As String, bValid As Boolean, iReaderID As Integer,
                                      iZoneID As Integer, sUnixTimeStamp As String, sMessage As String,
                                      conn As DbConnection, trans As DbTransaction,
                                      ByRef sErr As String, sFullData As String, ByRef iInsertedID As Integer) As Boolean

        Dim bRet As Boolean
        Dim sSQL = ""
        ' The integer form is used in the duplicate lookup's literal comparison, while the insert
        ' passes bValid as a Boolean parameter.
        Dim iValid As Integer = IIf(bValid, 1, 0)

        ' These three guards reject bad input before any database access and leave iInsertedID
        ' untouched.
        If iReaderID = -1 Then
            sErr &= vbCrLf & sBadgeNo & ": Reader is not a valid reader"
            Return False
        End If

        ' Only the length is checked; the content is never parsed. Any text of at least 19
        ' characters, the length of the pattern, passes, while a 10-character date alone fails.
        If sUnixTimeStamp.Length < "yyyy-MM-dd HH:mm:ss".Length Then
            sErr &= vbCrLf & sBadgeNo & ": Timestamp is invalid"
            Return False
        End If

        ' A scan needs either a known user or a non-blank badge number. An unknown user with a
        ' badge number is accepted.
        If iUserID = -1 AndAlso sBadgeNo.Trim() = "" Then
            sErr &= vbCrLf & sBadgeNo & ": User is not a valid user and no badge specified"

            Return False
        End If

        Try

            ' The door and end zone are passed as -1 so ValidateData skips them. A badge id of -1
            ' is skipped as well.
            bRet = ValidateData(iBadgeID, iReaderID, -1, iZoneID, -1, conn, trans, sErr)

            ' When validation fails, bRet is False and control falls through to the return with
            ' ValidateData's message in sErr.
            If bRet Then

                ' Check for duplicate
                Dim sDupCheck As String =
                        "SELECT " & IIf(g_iConnType = DB_TYPES.SQLSERVER, "TOP 1 ", "") & "id FROM event_activities WHERE (event_id=" & iEventID & ")" &
                        " AND (badge_id=" & iBadgeID & ")" &
                        " AND (reader_id=" & iReaderID & ")" &
                        " AND (valid=" & iValid & ")" &
                        " AND (zone_id=" & iZoneID & ")" &
                        " AND (timestamp = @timestamp)" &
                        " AND (user_id=" & iUserID & ")" &
                        IIf(g_iConnType = DB_TYPES.SQLSERVER, "", " LIMIT 1")

                ' A duplicate must match the event, badge, reader, validity, zone, timestamp and
                ' user. The user name, badge number and message are not compared. TOP 1 or LIMIT 1
                ' is chosen to match the dialect.
                Dim lDupParams As New List(Of DbParameter)
                ' The timestamp goes in as the same string parameter the insert uses, so the
                ' lookup matches stored values exactly.
                lDupParams.Add(NewDbParameter("timestamp", DbType.String, sUnixTimeStamp, -1))

                If DoRecordsExist(sDupCheck, lDupParams, conn, trans, "") Then
                    sErr &= vbCrLf & "Duplicate entry....drop it, but return success"
                    ' Jumps past the insert with bRet still True from validation, so the caller
                    ' treats the duplicate as saved.
                    GoTo Get_Out : ' Pretend you are inserting it
                End If

                ' One value is taken so created_at and updated_at are identical on the new row.
                Dim dInserted As DateTime = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert()

                Dim lSQLParams As New List(Of DbParameter)
                lSQLParams.Add(NewDbParameter("event_id", DbType.Int32, iEventID, -1))
                lSQLParams.Add(NewDbParameter("user_id", DbType.Int32, iUserID, -1))
                lSQLParams.Add(NewDbParameter("user_name", DbType.String, sUserName, -1))
                lSQLParams.Add(NewDbParameter("badge_id", DbType.Int32, iBadgeID, -1))
                lSQLParams.Add(NewDbParameter("badge_no", DbType.String, sBadgeNo, -1))
                lSQLParams.Add(NewDbParameter("valid", DbType.Boolean, bValid, -1))
                lSQLParams.Add(NewDbParameter("invalid_reason", DbType.String, sMessage, -1))
                lSQLParams.Add(NewDbParameter("reader_id", DbType.Int32, iReaderID, -1))
                lSQLParams.Add(NewDbParameter("zone_id", DbType.Int32, iZoneID, -1))
                lSQLParams.Add(NewDbParameter("timestamp", DbType.String, sUnixTimeStamp, -1))
                lSQLParams.Add(NewDbParameter("created_at", DbType.DateTime, dInserted, -1))
                lSQLParams.Add(NewDbParameter("updated_at", DbType.DateTime, dInserted, -1))

                sSQL =
                    "INSERT INTO event_activities (event_id,user_id,user_name,badge_id,badge_no,valid,invalid_reason, " _
                    & "reader_id,zone_id,timestamp,created_at,updated_at) " _
                    & "VALUES (@event_id,@user_id,@user_name,@badge_id,@badge_no,@valid,@invalid_reason, " _
                    & "@reader_id,@zone_id,@timestamp,@created_at,@updated_at)"

                ' Opens a connection only when the caller gave none. The Finally block then closes
                ' and disposes only that connection, leaving a caller's connection open.
                Dim bCloseConn As Boolean = False
                If conn Is Nothing Then
                    bCloseConn = True
                    conn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
                    conn.Open()
                End If

                Try
                If ExecuteNonQuery(sSQL, lSQLParams, sErr, conn, trans) > 0 Then
                    sErr &= vbCrLf & "Record Inserted : " & sSQL
                    bRet = True

                    ' The new id is read on the same connection and transaction as the insert, so
                    ' the last-inserted-identity query reports this row.
                    iInsertedID = ExecuteScalarQuery(SQL_LAST_INSERTED_IDENTITY(conn), g_sConn, conn, trans, "")
                Else
                    ' A zero row count is treated as failure, and the SQL text is appended to sErr
                    ' for diagnosis.
                    sErr &= vbCrLf & "SQL did not insert entry : " & sSQL
                    bRet = False
                End If

                Finally
                If bCloseConn Then
                    conn.Close()
                    conn.Dispose()
                    ' Only the local parameter is cleared, since conn is passed by value.
                    conn = Nothing
                End If
                End Try
            End If

        Catch ex As Exception
            ' Any exception, including a failure to open the connection, gives False. The message
            ' and the SQL built so far are appended to sErr; the SQL is empty if the failure came
            ' before the insert text was built.
            bRet = False
            sErr &= (vbCrLf & "Save Event Activity : " & ex.Message & " : " & sSQL)
        End Try

' Reached by normal completion, by failed validation and by the duplicate jump; the guards at the
' top return before this point.
Get_Out:
        Return bRet
    End Function


End Module
