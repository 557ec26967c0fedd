' Helpers for reader profiles, role permissions, badge conflicts, zone occupancy and timestamps. A
' reader's setting is found by resolving its profile_id to a reader_profiles row, falling back to
' the row named Default. Role checks read boolean flags from the roles table. Zone and occupancy
' functions query zones and user_occupancy and flatten the rows into CSV text with CRLF line
' endings. Many functions take an optional connection and transaction and pass them on to the data
' helpers, so they can run inside a caller's transaction.
Imports System.Data.Common
Imports System.Data.SQLite
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Security.Cryptography
Imports Ralvaria.Alerts
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.DatabaseSync
Imports XPressBadge.Controls.BadgeControl
Imports System.ServiceModel
Imports XPressBadge.Controls

Partial Public Module modXpressEntry

    ''' <summary>
    ''' Turns the text into bytes with StringToByteArray and Base64-encodes them. Nothing becomes ""
    ''' through NullToString first, and any exception returns "" instead of propagating.
    ''' </summary>
    Private Function Base64ForReaderProfile(sValue As String) As String
        Base64ForReaderProfile = ""
        Try
            Dim bA() As Byte = Nothing
            StringToByteArray(NullToString(sValue, ""), bA, -1)
            If bA IsNot Nothing Then
                Base64ForReaderProfile = Convert.ToBase64String(bA)
            End If
        Catch ex As Exception
            Base64ForReaderProfile = ""
        End Try
    End Function

    ''' <summary>
    ''' A null or zero-length array returns "" rather than the Base64 of no bytes.
    ''' </summary>
    Private Function Base64ForReaderProfile(ba() As Byte) As String
        Base64ForReaderProfile = ""
        Try
            If ba IsNot Nothing AndAlso ba.Length > 0 Then
                Base64ForReaderProfile = Convert.ToBase64String(ba)
            End If
        Catch ex As Exception
            Base64ForReaderProfile = ""
        End Try
    End Function

    ''' <summary>
    ''' Double.ToString follows the current culture, so a culture that uses a comma decimal
    ''' separator would give "2,5". The Replace below turns that into "2.5". If the conversion
    ''' throws, the result stays "0".
    ''' </summary>
    Private Function FormatDoubleForReaderProfile(obj As Object) As String
        FormatDoubleForReaderProfile = "0"
        Try
            FormatDoubleForReaderProfile = NullToDouble(obj, 0).ToString
        Catch ex As Exception

        End Try
        FormatDoubleForReaderProfile = FormatDoubleForReaderProfile.Replace(",", ".")
    End Function

    ''' <summary>
    ''' The profile_id is "-1" or empty when the reader uses the profile named Default. The raw
    ''' column value of the first matching profile row is returned and may be DBNull. sFieldName
    ''' must be a reader_profiles column. A missing profile row throws rather than returning a
    ''' default.
    ''' </summary>
    Public Function GetReaderSetting(iReaderID As Integer, sFieldName As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Object
        Dim sProfileID As String = GetFieldFromID(iReaderID, "readers", "profile_id", , conn, trans, "id")

        Dim drrProfiles As DataRowCollection

        'ID of -1 means Default
        If sProfileID <> "-1" AndAlso sProfileID <> "" Then
            drrProfiles = GetDataRows("reader_profiles", "id", sProfileID, conn, trans)
        Else
            drrProfiles = GetDataRows("reader_profiles", "name", "Default", conn, trans)
        End If

        If drrProfiles IsNot Nothing AndAlso drrProfiles.Count > 0 Then
            Return drrProfiles(0)(sFieldName)
        Else
            'if this happens, corrupted database...
            Throw New Exception("Bad Reader Profile")
        End If
    End Function

    ''' <summary>
    ''' True only when the role row exists and is_admin is set. An unknown id gives False.
    ''' </summary>
    Public Function SelectedRoleIsAdmin(sSelectedRoleID As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Boolean
        Dim drrRoles As DataRowCollection = GetDataRows("roles", "id", sSelectedRoleID, conn, trans)
        If drrRoles.Count > 0 AndAlso NullToBoolean(drrRoles(0)("is_admin")) = True Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Login is required if any of the four permission flags is set. A role with none of them, or
    ''' an unknown role id, needs no login.
    ''' </summary>
    Public Function SelectedRoleNeedsLogin(sSelectedRoleID As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Boolean
        Dim drrRoles As DataRowCollection = GetDataRows("roles", "id", sSelectedRoleID, conn, trans)
        If drrRoles.Count > 0 Then
            If NullToBoolean(drrRoles(0)("can_edit_records")) = True Then Return True
            If NullToBoolean(drrRoles(0)("can_view_records")) = True Then Return True
            If NullToBoolean(drrRoles(0)("can_enter_exit_users")) = True Then Return True
            If NullToBoolean(drrRoles(0)("is_admin")) = True Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Looks the role up by name rather than id and always uses the default connection. Admin
    ''' implies the right to edit.
    ''' </summary>
    Public Function SelectedRoleCanEdit(sSelectedRole As String) As Boolean
        Dim drrRoles As DataRowCollection = GetDataRows("roles", "name", sSelectedRole)
        If drrRoles.Count > 0 Then
            If NullToBoolean(drrRoles(0)("can_edit_records")) = True Then Return True
            If NullToBoolean(drrRoles(0)("is_admin")) = True Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' A badge counts as in use only when it is not deleted, is assigned to a user id above 0, and
    ''' that user is not deleted. The SQL dialect follows the type of the passed connection and
    ''' falls back to g_iConnType: SQLite needs LIMIT 1, while SQL Server needs TOP 1.
    ''' </summary>
    Public Function IsBadgeNumberInUse(sBadge As String, sUserID As String, ByRef sErr As String, conn As DbConnection, trans As DbTransaction) As Boolean
        Dim dbpCollection As New List(Of DbParameter)
        dbpCollection.Add(NewDbParameter("badge_no", DbType.String, sBadge))
        Dim sQueryString As String = ""
        Dim iConnType As DB_TYPES = g_iConnType
        If TypeOf (conn) Is SQLiteConnection Then iConnType = DB_TYPES.SQLITE
        If TypeOf (conn) Is SqlClient.SqlConnection Then iConnType = DB_TYPES.SQLSERVER
        If iConnType = DB_TYPES.SQLITE Then
            sQueryString = "SELECT * FROM badges WHERE deleted_at IS NULL AND (badge_no= @badge_no) AND user_id IS NOT NULL AND user_id > 0 AND (select deleted_at from users where users.id = badges.user_id LIMIT 1) IS NULL "
        Else
            sQueryString = "SELECT * FROM badges WHERE deleted_at IS NULL AND (badge_no= @badge_no) AND user_id IS NOT NULL AND user_id > 0 AND (select TOP 1 deleted_at from users where users.id = badges.user_id) IS NULL "
        End If
        ' Passing the user being edited excludes that user's own badges, so saving a user does not
        ' flag their existing badge as a conflict. Val gives 0 for non-numeric text.
        If sUserID <> "" Then
            sQueryString = sQueryString & " AND user_id <> @user_id"
            dbpCollection.Add(NewDbParameter("user_id", DbType.Int32, Val(sUserID)))
        End If
        Return DoRecordsExist(sQueryString, dbpCollection, conn, trans, sErr)
    End Function

    Public Function ExecuteBatchFile(batchFileName As String, argumentsToBatchFile() As String, Optional ByRef sErr As String = "") As Boolean
        ExecuteBatchFile = False

        Try
            ' Build up the string of arguments
            Dim arguments As String = String.Empty
            ' Each argument gets a leading space, so {"a","b"} becomes " a b".
            If Not argumentsToBatchFile Is Nothing Then
                Dim i As Integer
                For i = 0 To argumentsToBatchFile.Length - 1
                    arguments = arguments + " "
                    arguments = arguments + argumentsToBatchFile(i)
                Next
            End If

            ' Setup a new process to run the batch file
            ' Execute the batch file
            Using newProcess As Process = Process.Start(batchFileName, arguments)

            ' Blocks the caller until the process ends, checking every 500 ms. The exit code is
            ' not examined, so True only means the process started and finished.
            Do While Not newProcess.HasExited
                newProcess.WaitForExit(500)
            Loop
            If newProcess.HasExited Then
                Debug.Print("Finished Syncing...")
            End If
            End Using

            Return True
        Catch ex As Exception
            ' A start failure is reported through sErr and returns False.
            sErr = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counts non-deleted zones that are not outside zones and have at least one non-deleted
    ''' occupancy row. Any query error yields 0.
    ''' </summary>
    Public Function GetActiveZoneCount(Optional sZone As String = "12345644564646464") As Integer
        If sZone = "12345644564646464" Then
            sZone = GetLocalizedResource("frmMain_11382_All_") & g_Settings.NCPluralZone
        End If
        Try
            Return ExecuteScalarQuery("SELECT COUNT(*) from zones where deleted_at IS NULL AND 
                                      (select COUNT(current_zone_id) from user_occupancy where user_occupancy.current_zone_id=zones.id and user_occupancy.deleted_at IS NULL ) > 0 
                                       AND zone_outside <> 1")
        Catch ex As Exception
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Indexes 0 to 6 match those in ConvertCboFilterIndexToDate, and both must change together.
    ''' Any other index falls back to one day, as it does there.
    ''' </summary>
    Public Function GetNameFromCboFilterIndex(iIndex As Integer) As String
        GetNameFromCboFilterIndex = ""
        Select Case iIndex
            Case 0
                Return GetLocalizedResource("modXpressEntry_1102_5_Minutes")
            Case 1
                Return GetLocalizedResource("modXpressEntry_1104_15_Minutes")
            Case 2
                Return GetLocalizedResource("modXpressEntry_1106_Hour")
            Case 3
                Return GetLocalizedResource("modXpressEntry_1108_4_Hours")
            Case 4
                Return GetLocalizedResource("modXpressEntry_1110_12_Hours")
            Case 5
                Return GetLocalizedResource("modXpressEntry_1112_Day")
            Case 6
                Return GetLocalizedResource("modXpressEntry_1114_7_Days")
            Case Else
                Return GetLocalizedResource("modXpressEntry_1112_Day")
        End Select


    End Function

    ''' <summary>
    ''' Returns the start of the filter window relative to local Now. For example, index 3 gives
    ''' four hours ago.
    ''' </summary>
    Public Function ConvertCboFilterIndexToDate(iIndex As Integer) As DateTime
        Select Case iIndex
            Case 0
                Return DateAdd(DateInterval.Minute, -5, Now)
            Case 1
                Return DateAdd(DateInterval.Minute, -15, Now)
            Case 2
                Return DateAdd(DateInterval.Hour, -1, Now)
            Case 3
                Return DateAdd(DateInterval.Hour, -4, Now)
            Case 4
                Return DateAdd(DateInterval.Hour, -12, Now)
            Case 5
                Return DateAdd(DateInterval.Day, -1, Now)
            Case 6
                Return DateAdd(DateInterval.Day, -7, Now)
            Case Else
                Return DateAdd(DateInterval.Day, -1, Now)
        End Select


    End Function


    'if the text is in Admin (USERS), trim to just the name w/o the (USERS) appended (also trims the space)
    Public Function TrimOffOccupancy(sText As String) As Object
        ' For "Admin (USERS)", InStrRev finds "(" at 7, so 5 characters are kept: "Admin". This
        ' assumes exactly one space precedes the parenthesis. Text without "(" is returned
        ' unchanged.
        Dim iIndex As Integer = InStrRev(sText, "(", , CompareMethod.Text)
        If iIndex = 0 Then Return sText
        Return Ralvaria.Utilities.modByteFunctions.Left(sText, iIndex - 2)
    End Function

    Public Function BuildOccupantsCSVString(sZoneID As String) As String
        '
        ' Build CSV from DataRowCollection
        '
        BuildOccupantsCSVString = ""
        Dim sWhere As String = "zones.zone_outside <> 1"

        ' "all_equipment" and empty both mean all zones, shown as "-1".
        If sZoneID = "all_equipment" OrElse sZoneID = "" Then sZoneID = "-1"
        If Not (sZoneID = "-1" Or String.IsNullOrEmpty(sZoneID)) Then
            ' Val and CLng reduce the id to a number before it is concatenated into the SQL.
            sWhere = sWhere & " AND current_zone_id = " & CLng(Val(sZoneID))
        End If

        ' strftime makes this query SQLite-specific. timespan is the number of seconds since the
        ' user entered the current zone. Outside zones are excluded by sWhere.
        Dim sQuery As String = "SELECT zones.id as zone_id, CASE WHEN zones.name is not NULL THEN zones.name ELSE 'Not Found' END as current_zone ,users.first_name, users.last_name, user_occupancy.current_zone_id, strftime('%s','now') - strftime('%s',user_occupancy.current_zone_timestamp) as timespan 
      FROM USERS INNER JOIN user_occupancy on user_occupancy.id=users.id 
      LEFT JOIN zones on user_occupancy.current_zone_id = zones.id WHERE " & sWhere & " ORDER BY current_zone_timestamp DESC, name ASC"

        Dim drc As DataRowCollection

        Dim sErr As String = ""
        drc = GetDataRowsBySQL(sQuery, , , sErr)
        Try
            BuildOccupantsCSVString = "Time In " & g_Settings.NCZone & ",Employee" & vbCrLf
            If (drc.Count > 0) Then
                For i = 0 To drc.Count - 1
                    Dim ts As TimeSpan
                    ' All rows are kept for "-1". Otherwise only rows whose current_zone_id equals
                    ' the requested id are kept.
                    If sZoneID = "-1" OrElse (drc(i)("current_zone_id") = sZoneID) Then
                        Try
                            ' A timespan that cannot be turned into a TimeSpan counts as zero.
                            ts = New TimeSpan(0, 0, NullToInteger(drc(i)("timespan")))
                        Catch
                            ts = New TimeSpan(0)
                        End Try
                        ' Days are folded into hours, so 90061 seconds (1 day, 1 h, 1 min, 1 s)
                        ' prints as "25:01:01". Minutes and seconds are padded to two digits.
                        Dim sDifference As String = (ts.Hours + (ts.Days * 24)).ToString & ":" & ts.Minutes.ToString("0#") & ":" & ts.Seconds.ToString("0#")
                        BuildOccupantsCSVString += sDifference & "," & drc(i)("first_name") & " " & drc(i)("last_name") & vbCrLf
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any error, including a failed query, replaces the whole CSV with a localized error
            ' message.
            BuildOccupantsCSVString = GetLocalizedResource("modXpressEntry_1208_Error_loading_from_database")
        End Try
    End Function


    'list of current zone names
    Public Function BuildZoneCSVStringFromDT(ByRef iNumRecords As Integer, Optional bPrintHeaders As Boolean = True, Optional sSelect As String = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As String
        '
        ' Build CSV from DataRowCollection
        '
        BuildZoneCSVStringFromDT = ""
        ' sSelect is a raw SQL condition appended after WHERE, so callers must supply valid SQL.
        If sSelect <> "" Then sSelect = " WHERE " & sSelect
        iNumRecords = 0
        ' zone_occupancy counts the non-deleted occupancy rows per zone in a correlated subquery.
        Dim sQuery As String = "SELECT id,name,zone_outside,is_muster_point,is_hazard_area,parent_zone_id,deleted_at,
                                                      (SELECT COUNT(id) from user_occupancy where user_occupancy.deleted_at IS NULL AND current_zone_id=zones.id) as zone_occupancy

                                                      FROM zones " & sSelect
        Dim sError As String = ""
        Dim drc As DataRowCollection = GetDataRowsBySQL(sQuery, conn, trans, sError)
        Try
            ' iNumRecords is set even when no text is produced. The header is written only when
            ' there are rows, so an empty result gives "".
            iNumRecords = drc.Count
            If (drc.Count > 0) Then
                ' The header column order differs from the SELECT order. Each row below is written
                ' in header order, so the two must stay matched.
                If bPrintHeaders = True Then BuildZoneCSVStringFromDT = "id,name,zone_outside,is_muster_point,is_hazard_area,zone_occupancy,parent_zone_id,deleted_at" & vbCrLf

                GetZoneOccupancy(-1, conn, trans)

                For i = 0 To drc.Count - 1
                    ' Commas in zone names become semicolons so every line keeps eight fields.
                    BuildZoneCSVStringFromDT += drc(i)("id") & "," & NullToString(drc(i)("name"), "").Replace(",", ";") & "," & drc(i)("zone_outside") & "," & drc(i)("is_muster_point") & "," & drc(i)("is_hazard_area") & "," & drc(i)("zone_occupancy") & "," & drc(i)("parent_zone_id") & "," & drc(i)("deleted_at") & vbCrLf
                Next
            End If
        Catch ex As Exception
            ' Any failure replaces the output with a fixed, non-localized message.
            BuildZoneCSVStringFromDT = "Error loading from database"
        End Try
    End Function

    ''' <summary>
    ''' sUpdatedWhere is appended with no added space, so it must carry its own leading " WHERE
    ''' ...". LIMIT 1 requires a dialect that supports it.
    ''' </summary>
    Public Function GetLastUpdatedSingle(ByVal sTable As String, Optional ByVal sField As String = "updated_at", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByVal sUpdatedWhere As String = "") As String
        Dim w As New System.Diagnostics.Stopwatch
        w.Start()
        Dim sSQL As String = "SELECT " & sField & " FROM " & sTable & sUpdatedWhere & " ORDER BY " & sField & " DESC LIMIT 1"
        Dim drcTable As DataRowCollection = GetDataRowsBySQL(sSQL, conn, trans)
        ' No rows gives "". A DBNull value or an unparsable value gives 1970-01-01. FFFFFFF drops
        ' trailing zero fractions, and drops the point too when the fraction is zero, so a whole
        ' second prints as "...12:00:00".
        If drcTable IsNot Nothing AndAlso drcTable.Count > 0 Then
            Dim oDate As Object = drcTable(0)(sField)
            Try
                If oDate Is DBNull.Value Then
                    Return Format(New Date(1970, 1, 1), "yyyy-MM-dd HH:mm:ss.FFFFFFF")
                ElseIf TypeOf (oDate) Is DateTime Then
                    Return Format(oDate, "yyyy-MM-dd HH:mm:ss.FFFFFFF")
                Else
                    ' Non-Date values such as SQLite text are parsed with the current culture.
                    Return Format(Date.Parse(oDate), "yyyy-MM-dd HH:mm:ss.FFFFFFF")
                End If
            Catch ex As Exception
                Return Format(New Date(1970, 1, 1), "yyyy-MM-dd HH:mm:ss.FFFFFFF")
            End Try

        End If
        Return ""
    End Function

    ''' <summary>
    ''' sTable is used as the column name read from the first row.
    ''' </summary>
    Public Function GetLastUpdatedFromDataTable(ByVal sTable As String, dt As DataTable) As String
        If dt IsNot Nothing AndAlso dt.Rows IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Return Format(NullToDate(dt.Rows(0)(sTable)), "yyyy-MM-dd HH:mm:ss.FFFFFFF")
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Images are spread over folders by id mod 256, padded to three digits. For example, id 1000
    ''' gives folder "232", path "images/&lt;header&gt;/232/" and file "1000.jpg", and id 5 gives
    ''' folder "005".
    ''' </summary>
    Public Function GetPictureLocation(iImageID As Integer, sImageHeader As String, ByRef sImageLocation As String, ByRef sSubDir As String) As String
        Dim sDir As String = (iImageID Mod 256).ToString
        sSubDir = sDir.PadLeft(3, "0")
        sImageLocation = "images/" & sImageHeader & "/" & sSubDir & "/"
        Return iImageID & ".jpg"
    End Function
End Module
