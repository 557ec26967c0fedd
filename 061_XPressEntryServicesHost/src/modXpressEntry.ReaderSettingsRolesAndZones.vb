' Provides module-level helpers for reader profile values, role permission checks, badge
' uniqueness, launching a batch file, zone and occupancy CSV exports, last-updated timestamps and
' image storage paths. Most functions read through the shared data helpers GetDataRows,
' GetDataRowsBySQL, DoRecordsExist and ExecuteScalarQuery. Several take an optional connection and
' transaction and pass them straight through, so a caller can run them inside its own transaction.
' GetNameFromCboFilterIndex and ConvertCboFilterIndexToDate share the same index numbering, so the
' two must change together. Timestamp results are strings in the "yyyy-MM-dd HH:mm:ss.FFFFFFF"
' pattern.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Certes
Imports Ralvaria.AWSSQS
Imports Ralvaria.Countable
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Encryption
Imports Ralvaria.RFID
Imports Ralvaria.Utilities

Imports Twilio
Imports Twilio.Rest.Api.V2010.Account
Imports Twilio.Rest.Verify.V2.Service
Imports XPressReportsBackend

Partial Public Module modXpressEntry
    ''' <summary>
    ''' Turns the text into bytes through StringToByteArray after NullToString, then encodes those
    ''' bytes as Base64. If no byte array comes back, or anything throws, the result is an empty
    ''' string.
    ''' </summary>
    Private Function Base64ForReaderProfile(sValue As String) As String
        Dim sBase64 As String = ""
        Try
            Dim ba() As Byte = Nothing
            StringToByteArray(NullToString(sValue), ba)
            If ba IsNot Nothing Then
                sBase64 = System.Convert.ToBase64String(ba)
            End If
        Catch ex As Exception
            sBase64 = ""
        End Try
        Return sBase64
    End Function
    ''' <summary>
    ''' A Nothing or zero-length array gives an empty string, and so does an encoding failure.
    ''' </summary>
    Private Function Base64ForReaderProfile(ba() As Byte) As String
        Dim sBase64 As String = ""
        Try
            If ba IsNot Nothing AndAlso ba.Length > 0 Then
                sBase64 = System.Convert.ToBase64String(ba)
            End If
        Catch ex As Exception
            sBase64 = ""
        End Try
        Return sBase64
    End Function
    ''' <summary>
    ''' NullToDouble falls back to 0 for a null value, and the initial "0" is kept if conversion
    ''' throws. ToString follows the current culture, so a value formatted as "1,5" is rewritten to
    ''' "1.5" before it is returned.
    ''' </summary>
    Private Function FormatDoubleForReaderProfile(obj As Object) As String
        Dim sDbl As String = "0"
        Try
            sDbl = NullToDouble(obj, 0).ToString()
        Catch ex As Exception

        End Try

        'Number always needs to be formatted as a string with a . not comma
        sDbl = sDbl.Replace(",", ".")
        Return sDbl
    End Function
    ''' <summary>
    ''' Uses the profile linked to the reader, or the profile named "Default" when the reader's
    ''' profile_id is "-1" or empty. Only the first matching row is read. If no profile row is
    ''' found, this throws instead of returning a default, so callers must catch it. Example: a
    ''' reader whose profile_id is 3 reads sFieldName from reader_profiles row id 3.
    ''' </summary>
    Public Function GetReaderSetting(iReaderID As Integer, sFieldName As String, Optional conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing) As Object
        ' The id is compared as text below, so a stored -1 must come back as the string "-1" to
        ' trigger the fallback.
        Dim iProfileID = CStr(GetFieldFromID(iReaderID, "readers", "profile_id", "", conn, trans))
        Dim dr As DataRowCollection
        If iProfileID <> "-1" AndAlso iProfileID <> "" Then
            dr = GetDataRows("reader_profiles", "id", iProfileID, conn, trans)
        Else
            dr = GetDataRows("reader_profiles", "name", "Default", conn, trans)
        End If

        If dr IsNot Nothing AndAlso dr.Count > 0 Then
            Return dr(0).Item(sFieldName)
        Else
            Throw New Exception("Bad Reader Profile")
        End If
    End Function

    ''' <summary>
    ''' Determines if the role is an admin role.
    ''' </summary>
    ''' <param name="sSelectedRoleID">The selected role identifier.</param>
    ''' <returns>bool</returns>
    Public Function SelectedRoleIsAdmin(sSelectedRoleID As String, Optional conn As System.Data.Common.DbConnection = Nothing, Optional trans As System.Data.Common.DbTransaction = Nothing) As Boolean
        ' Only the first matching role row is checked, and an unknown id gives False.
        Dim drRoles As DataRowCollection = GetDataRows("roles", "id", sSelectedRoleID, conn, trans)
        If (drRoles.Count > 0) AndAlso NullToBoolean(drRoles(0).Item("is_admin")) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Determines if selected role can login.
    ''' </summary>
    ''' <param name="sSelectedRoleID">The selected role identifier.</param>
    ''' <returns>bool</returns>
    Public Function SelectedRoleNeedsLogin(sSelectedRoleID As String, Optional conn As System.Data.Common.DbConnection = Nothing, Optional trans As System.Data.Common.DbTransaction = Nothing) As Boolean
        ' Any one of the three record or user permissions, or the admin flag, makes the role need
        ' a login. A role with none of these, or an unknown id, returns False.
        Dim drRoles As DataRowCollection = GetDataRows("roles", "id", sSelectedRoleID, conn, trans)
        If (drRoles.Count > 0) Then
            If NullToBoolean(drRoles(0).Item("can_edit_records")) Then Return True
            If NullToBoolean(drRoles(0).Item("can_view_records")) Then Return True
            If NullToBoolean(drRoles(0).Item("can_enter_exit_users")) Then Return True
            If (NullToBoolean(drRoles(0).Item("is_admin"))) Then Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Matches the role by name, not by id, and always runs on the default connection because no
    ''' connection or transaction is accepted.
    ''' </summary>
    Public Function SelectedRoleCanEdit(sSelectedRole As String) As Boolean
        Dim dr As DataRowCollection = GetDataRows("roles", "name", sSelectedRole)
        If (dr.Count > 0) Then
            If NullToBoolean(dr(0).Item("can_edit_records")) Then Return True
            If ((NullToBoolean(dr(0).Item("is_admin")))) Then Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns True when a non-deleted badge with this number belongs to a user whose id is
    ''' positive and whose user record is not deleted. When sUserID is given, that user's own badges
    ''' are excluded, so re-saving a user with their existing badge does not count as a clash. Query
    ''' errors come back through sErr.
    ''' </summary>
    Public Function IsBadgeNumberInUse(sBadge As String, sUserID As String, ByRef sErr As String, conn As Common.DbConnection, trans As Common.DbTransaction) As Boolean
        Dim cParams As New List(Of Common.DbParameter)
        cParams.Add(NewDbParameter("badge_no", DbType.String, sBadge))
        Dim sSQL As String = ""
        ' The SQL dialect follows the actual connection type and falls back to the global
        ' connection type when conn is Nothing or another provider. The only difference between
        ' the two queries is LIMIT for SQLite versus TOP for SQL Server.
        Dim iConn As DB_TYPES = g_iConnType
        If TypeOf (conn) Is System.Data.SQLite.SQLiteConnection Then
            iConn = DB_TYPES.SQLITE
        ElseIf TypeOf (conn) Is System.Data.SqlClient.SqlConnection Then
            iConn = DB_TYPES.SQLSERVER
        End If
        If iConn = DB_TYPES.SQLITE Then
            sSQL = "SELECT * FROM badges WHERE deleted_at IS NULL AND (badge_no= @badge_no) AND user_id IS NOT NULL AND user_id > 0 AND (select deleted_at from users where users.id = badges.user_id LIMIT 1) IS NULL "
        Else
            sSQL = "SELECT * FROM badges WHERE deleted_at IS NULL AND (badge_no= @badge_no) AND user_id IS NOT NULL AND user_id > 0 AND (select TOP 1 deleted_at from users where users.id = badges.user_id) IS NULL "
        End If
        If sUserID <> "" Then
            sSQL &= " AND user_id <> @user_id"
            ' Val reads the leading number, so text that is not numeric becomes 0. Because user_id
            ' must also be greater than 0, that exclusion then removes nothing.
            cParams.Add(NewDbParameter("user_id", DbType.Int32, CInt(Val(sUserID))))
        End If
        Return DoRecordsExist(sSQL, cParams, conn, trans, sErr)
    End Function

    'This executes input file as a .bat file
    Public Function ExecuteBatchFile(batchFileName As String, argumentsToBatchFile() As String, Optional ByRef sErr As String = "") As Boolean
        Dim bRet As Boolean = False
        Try
            ' Each argument is prefixed with one space and not quoted. For example, {"a","b c"}
            ' becomes " a b c", so an argument containing spaces arrives as separate arguments.
            Dim sParameters As String = String.Empty
            'Scroll though our arguments and append them to our BatchFileName

            If argumentsToBatchFile IsNot Nothing Then
                For i As Integer = 0 To argumentsToBatchFile.Length - 1

                    sParameters = sParameters & " "
                    sParameters = sParameters & argumentsToBatchFile(i)

                Next
            End If
            ' Launch our "Command"
            Using proc As Process = Process.Start(batchFileName, sParameters)
            ' The call blocks until the process ends, polling every 500 ms. The exit code is not
            ' examined, so a finished process always gives True.
            Do Until proc.HasExited = True
                proc.WaitForExit(500)
            Loop
            Dim bHasExited As Boolean = proc.HasExited
            End Using

            bRet = True
        Catch ex As Exception
            sErr = ex.Message
            ' A start failure, such as a missing file, returns False with the exception message in
            ' sErr.
            bRet = False
        End Try
        Return bRet
    End Function



    Public Function GetActiveZoneCount(Optional sZone As String = "12345644564646464") As Integer
        If sZone = "12345644564646464" Then
            ' When the default marker value is passed, it is replaced with the localized "All"
            ' label followed by the plural zone name.
            sZone = GetLocalizedResource("frmMain_11382_All_") & g_Settings.NCPluralZone
        End If
        Try
            ' Counts zones that are not deleted, not marked as outside, and that have at least one
            ' non-deleted occupancy row pointing at them. Any query error gives 0.
            Return CInt(ExecuteScalarQuery("SELECT COUNT(*) from zones where deleted_at IS NULL AND 
                                      (select COUNT(current_zone_id) from user_occupancy where user_occupancy.current_zone_id=zones.id and user_occupancy.deleted_at IS NULL ) > 0 
                                       AND zone_outside <> 1"))
        Catch ex As Exception
            Return 0
        End Try
    End Function
    Public Function GetNameFromCboFilterIndex(iIndex As Integer) As String
        Dim sRet As String = ""
        ' Indexes 0 to 6 give the labels for the windows used by ConvertCboFilterIndexToDate. Any
        ' other index gives the one-day label, matching that function's fallback.
        Select Case iIndex
            Case 0
                sRet = GetLocalizedResource("modXpressEntry_1102_5_Minutes")
            Case 1
                sRet = GetLocalizedResource("modXpressEntry_1104_15_Minutes")
            Case 2
                sRet = GetLocalizedResource("modXpressEntry_1106_Hour")
            Case 3
                sRet = GetLocalizedResource("modXpressEntry_1108_4_Hours")
            Case 4
                sRet = GetLocalizedResource("modXpressEntry_1110_12_Hours")
            Case 5
                sRet = GetLocalizedResource("modXpressEntry_1112_Day")
            Case 6
                sRet = GetLocalizedResource("modXpressEntry_1114_7_Days")
            Case Else
                sRet = GetLocalizedResource("modXpressEntry_1112_Day")
        End Select
        Return sRet
    End Function
    Public Function ConvertCboFilterIndexToDate(iIndex As Integer) As Date
        Dim dRet As DateTime
        ' Subtracts the selected window from the current local time. For example, index 3 at 14:00
        ' gives 10:00 the same day, and an index outside 0 to 6 gives one day back.
        Select Case iIndex
            Case 0
                dRet = DateAdd(DateInterval.Minute, -5, Date.Now)
            Case 1
                dRet = DateAdd(DateInterval.Minute, -15, Date.Now)
            Case 2
                dRet = DateAdd(DateInterval.Hour, -1, Date.Now)
            Case 3
                dRet = DateAdd(DateInterval.Hour, -4, Date.Now)
            Case 4
                dRet = DateAdd(DateInterval.Hour, -12, Date.Now)
            Case 5
                dRet = DateAdd(DateInterval.Day, -1, Date.Now)
            Case 6
                dRet = DateAdd(DateInterval.Day, -7, Date.Now)
            Case Else
                dRet = DateAdd(DateInterval.Day, -1, Now)
        End Select
        Return dRet
    End Function

    Public Function TrimOffOccupancy(sText As String)
        ' Finds the last "(" and keeps the text up to two characters before it, which also drops
        ' the separator in front of the parenthesis. For example, "Lobby (12)" finds "(" at
        ' position 7 and returns Left(text, 5) = "Lobby". Text without "(" is returned unchanged.
        Dim i = InStrRev(sText, "(", , CompareMethod.Text)
        If i = 0 Then
            Return sText
        Else
            Return (Left(sText, i - 2))
        End If
    End Function

    Public Function BuildOccupantsCSVString(sZoneID As String) As String
        Dim csv As String = ""
        Dim sadditionalWhere As String = "zones.zone_outside <> 1"
        ' "all_equipment" and an empty id both mean every zone, marked as -1. Any other id is
        ' parsed as a Long, and text that is not numeric becomes 0.
        If sZoneID = "all_equipment" OrElse sZoneID = "" Then sZoneID = "-1"
        If sZoneID <> "-1" AndAlso String.IsNullOrEmpty(sZoneID) = False Then
            Dim lZoneID As Long = 0
            Long.TryParse(sZoneID, lZoneID)
            sadditionalWhere &= " AND current_zone_id = " & lZoneID.ToString()
        End If


        Dim dt As DataRowCollection
        ' Relies on SQLite's strftime to compute the seconds since each occupant entered the zone.
        ' The query uses the default connection, excludes outside zones, and lists the most recent
        ' arrivals first.
        Dim sSQL As String = "SELECT zones.id as zone_id, CASE WHEN zones.name is not NULL THEN zones.name ELSE 'Not Found' END as current_zone ,users.first_name, users.last_name, user_occupancy.current_zone_id, strftime('%s','now') - strftime('%s',user_occupancy.current_zone_timestamp) as timespan 
      FROM USERS INNER JOIN user_occupancy on user_occupancy.id=users.id 
      LEFT JOIN zones on user_occupancy.current_zone_id = zones.id WHERE " & sadditionalWhere & " ORDER BY current_zone_timestamp DESC, name ASC"
        Dim sErr As String = ""
        dt = GetDataRowsBySQL(sSQL, Nothing, Nothing, sErr)
        Try
            csv = "Time In " & g_Settings.NCZone & ",Employee" & vbCrLf
            If dt.Count > 0 Then
                For i = 0 To dt.Count - 1
                    ' Rows are checked against the zone id again. With -1, every row passes.
                    If sZoneID = "-1" OrElse dt(i).Item("current_zone_id") = sZoneID Then
                        Dim ts As TimeSpan
                        Try
                            ' A null timespan falls back to -1 seconds, and a construction error
                            ' gives zero.
                            ts = New TimeSpan(0, 0, NullToInteger(dt(i).Item("timespan"), -1))
                        Catch ex As Exception
                            ts = New TimeSpan(0)
                        End Try
                        ' Days are folded into the hour count so stays longer than a day do not
                        ' wrap. For example, 90061 seconds is 1 day 1:01:01 and prints as
                        ' "25:01:01".
                        Dim sTimespan As String = (ts.Hours + ts.Days * 24).ToString & ":" & ts.Minutes.ToString("0#") & ":" & ts.Seconds.ToString("0#")
                        csv &= sTimespan & "," & dt(i).Item("first_name") & " " & dt(i).Item("last_name") & vbCrLf
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any failure while building, including an empty result object, replaces the whole CSV
            ' with the localized error text.
            csv = GetLocalizedResource("modXpressEntry_1208_Error_loading_from_database")

        End Try
        Return csv
    End Function

    Public Function BuildZoneCSVStringFromDT(ByRef iNumRecords As Integer, Optional bPrintHeaders As Boolean = True, Optional sSelect As String = "", Optional conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing) As String
        Dim csv As String = ""
        ' sSelect is inserted as raw SQL after WHERE, so callers supply a complete condition.
        If sSelect <> "" Then sSelect = " WHERE " & sSelect
        iNumRecords = 0
        Dim dt As DataRowCollection
        Dim sSQL As String = "SELECT id,name,zone_outside,is_muster_point,is_hazard_area,parent_zone_id,deleted_at,
                                                      (SELECT COUNT(id) from user_occupancy where user_occupancy.deleted_at IS NULL AND current_zone_id=zones.id) as zone_occupancy

                                                      FROM zones " & sSelect
        Dim sErr As String = ""
        dt = GetDataRowsBySQL(sSQL, conn, trans, sErr)
        Try
            ' iNumRecords is reset to 0 first and set to the row count only when the query returns
            ' rows.
            iNumRecords = dt.Count
            If dt.Count > 0 Then
                ' The header is written only when there are rows. Its column order matches the row
                ' concatenation below, not the SELECT order.
                If bPrintHeaders Then csv = "id,name,zone_outside,is_muster_point,is_hazard_area,zone_occupancy,parent_zone_id,deleted_at" & vbCrLf
                GetZoneOccupancy(-1, conn, trans)
                For i = 0 To dt.Count - 1
                    ' Commas in zone names become semicolons so every row keeps the same number of
                    ' columns.
                    csv &= dt(i).Item("id") & "," & NullToString(dt(i).Item("name"), "").Replace(",", ";") & "," & dt(i).Item("zone_outside") & "," & dt(i).Item("is_muster_point") & "," & dt(i).Item("is_hazard_area") & "," & dt(i).Item("zone_occupancy") & "," & dt(i).Item("parent_zone_id") & "," & dt(i).Item("deleted_at") & vbCrLf

                Next
            End If
        Catch ex As Exception
            ' Any failure replaces the output with a fixed error string, and iNumRecords keeps
            ' whatever value it had reached.
            csv = "Error loading from database"

        End Try
        Return csv
    End Function


    ''' <summary>
    ''' Gets the last updated timestamp from a table.
    ''' </summary>
    ''' <param name="sTable">The table to query.</param>
    ''' <param name="sField">The field to query. Gets updated_at by default.</param>
    ''' <param name="conn">Optional: An existing db connection.</param>
    ''' <param name="trans">Optional: An existing transaction.</param>
    ''' <returns>String - The last updated date in the table according sField specified, or an empty string if error occurred.</returns>
    ''' <remarks>Formatted for mysql and xp1000 fetchupdated commands)</remarks>
    Public Function GetLastUpdatedSingle(sTable As String, Optional sField As String = "updated_at", Optional conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing, Optional sUpdatedWhere As String = "") As String
        Dim s As New Stopwatch
        s.Start()
        ' sUpdatedWhere is appended directly after the table name, so it must begin with " WHERE"
        ' or be empty. The query takes the newest sField value using LIMIT 1 syntax.
        Dim sSQL As String = "SELECT " & sField & " FROM " & sTable & sUpdatedWhere & " ORDER BY " & sField & " DESC LIMIT 1"
        Dim oDT As DataRowCollection
        Dim sErr As String = ""
        oDT = GetDataRowsBySQL(sSQL, conn, trans, sErr)
        If oDT IsNot Nothing AndAlso oDT.Count > 0 Then
            Dim uVal As Object = oDT(0).Item(sField)
            Try
                ' A null value, or a value that cannot be parsed as a date, is reported as
                ' 1970-01-01 rather than as an error. No rows or a failed query gives an empty
                ' string.
                If uVal Is DBNull.Value Then Return Format(New Date(1970, 1, 1), "yyyy-MM-dd HH:mm:ss.FFFFFFF")
                If TypeOf (uVal) Is Date Then Return Format(uVal, "yyyy-MM-dd HH:mm:ss.FFFFFFF")
                Return Format(Date.Parse(CStr(uVal)), "yyyy-MM-dd HH:mm:ss.FFFFFFF")
            Catch ex As Exception
                Return Format(New Date(1970, 1, 1), "yyyy-MM-dd HH:mm:ss.FFFFFFF")
            End Try
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Gets the latest updated time from a table fetched from a database.
    ''' </summary>
    ''' <param name="sTable">The column holding the timestamp.</param>
    ''' <param name="dt">The result from a database</param>
    ''' <returns>Date of the most recently modified row</returns>
    Public Function GetLastUpdatedFromDataTable(sTable As String, dt As DataTable) As String
        If dt IsNot Nothing AndAlso dt.Rows IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            ' Only the first row is read, so the caller must pass rows already sorted newest
            ' first. sTable is used as the column name.
            Return Format(NullToDate(dt.Rows(0).Item(sTable)), "yyyy-MM-dd HH:mm:ss.FFFFFFF")
        Else
            Return ""
        End If
    End Function


    Public Function GetPictureLocation(iImageID As Integer, sImageHeader As String, ByRef sImageLocation As String, ByRef sSubDir As String) As String
        ' Images are spread across 256 subfolders by the id modulo 256, padded to three digits.
        ' For example, id 1000 gives 1000 mod 256 = 232, so sSubDir is "232", sImageLocation is
        ' "images/<header>/232/" and the return value is "1000.jpg". Id 5 gives the subfolder
        ' "005".
        Dim sIDStr = (iImageID Mod 256).ToString
        sSubDir = sIDStr.PadLeft(3, "0"c)
        sImageLocation = "images/" & sImageHeader & "/" & sSubDir & "/"
        Return (iImageID & ".jpg")
    End Function

End Module
