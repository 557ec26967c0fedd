' Turns database rows into comma-separated text for syncing users, fingerprints, whole tables,
' loaded row collections or the result of any SQL query. Each builder writes a header line first,
' then one CRLF-separated line per row. Most builders replace commas inside values with semicolons
' and line breaks with spaces or escape text, so each record stays on one line. The user and
' fingerprint builders work on a caller's connection and transaction when one is given and leave
' it open; otherwise they open their own connection from g_sConn plus ReadOnlyString and close it.
' User paging is keyed on updated_at and id, and the last values are handed back through ByRef
' parameters so the next call carries on after them.
Imports System.Data.Common
Imports Ionic.Zip
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Utilities

Partial Public Module modXpressEntry

#Region "Build CSV strings"
    ''' <summary>
    ''' Returns one page of users ordered by updated_at then id, starting after the point given by
    ''' sVersion and sLastUserID. sOutputVersion and sLastAddedUserID receive the values of the last
    ''' row written, and iNumRecords counts the rows, so a caller can pass those values back in to
    ''' get the next page. rp must not be Nothing, because its verification_methods are read before
    ''' the Try block.
    ''' </summary>
    Public Function BuildUserCSVString(ByVal sVersion As String, ByVal sLastUserID As String, ByVal bShowImages As Boolean, ByRef iNumRecords As Integer, ByRef sOutputVersion As String, ByRef sLastAddedUserID As String, ByVal bIsDefaultDataRequest As Boolean, ByVal conn As System.Data.Common.DbConnection, ByVal trans As System.Data.Common.DbTransaction, ByVal rp As ReaderProfileData) As System.Text.StringBuilder
        Dim sSQL As String = "", returnString As New System.Text.StringBuilder, sOrdering As String = "", arrUserFieldsNotToSync As New Generic.List(Of String)

        ' An empty last ID becomes "0", so the first page for a version starts with any id above
        ' 0.
        If String.IsNullOrEmpty(sLastUserID) Then sLastUserID = "0"

        Dim qParamaters As New List(Of DbParameter)
        qParamaters.Add(NewDbParameter("version", DbType.String, sVersion, -1))
        qParamaters.Add(NewDbParameter("id", DbType.String, sLastUserID, -1))

        sSQL = "SELECT COUNT(id) from users where updated_at=@version AND id > @id"

        If g_Settings.SyncUsersWithoutBadges = False Then
            sSQL = sSQL & " AND ((SELECT badges.id from badges where badges.user_id = users.id LIMIT 1) IS NOT NULL)"
        End If

        ' This LIMIT clause is appended only for non-SQL Server connections; SQL Server gets a TOP
        ' and RowNum wrapper instead.
        sOrdering = " LIMIT " & g_Settings.Limit

        ' Entries shorter than two characters are dropped. The rest are compared exactly against
        ' the header names in the row loop, and a matching column is written empty but keeps its
        ' separator.
        If g_Settings.UserFieldsNotToSync IsNot Nothing Then
            Dim saSplitFields() As String = g_Settings.UserFieldsNotToSync.Split(",")
            For Each item As String In saSplitFields
                If item IsNot Nothing AndAlso item.Length > 1 Then
                    arrUserFieldsNotToSync.Add(item)
                End If
            Next
        End If

        iNumRecords = 0

        '//NO Temp tables!
        '//-1 = unknown type
        '//0 = MySQL
        '//1=SQLite
        '//2=SQL Server Compact Edition
        '//3=SQL Server
        '//4=MS SQL server
        '//5=SQL server 2012+
        Dim picSQL = ""
        ' SQLite casts the thumbnail to BLOB, so the picture column comes back as bytes and its
        ' length can be tested in the row loop.
        If g_iConnType = DB_TYPES.SQLITE Then
            picSQL = "CAST(pictures.thumbnail as BLOB) as picture,"
        Else
            picSQL = "thumbnail as picture,"
        End If

        Dim sRowNum As String = ""
        ' RowNum exists only for the SQL Server paging wrapper built below, which filters on it;
        ' default data requests skip both.
        If g_iConnType = DB_TYPES.SQLSERVER And bIsDefaultDataRequest = False Then
            sRowNum = ", ROW_NUMBER() OVER (ORDER BY USERS.UPDATED_AT ASC, USERS.ID ASC) AS RowNum"
        End If

        ' This order sets the CSV column order, and each name is also used to read the matching
        ' reader column. picture is read only when bShowImages is True, so removing it from the
        ' SELECT below is harmless.
        Dim sHeaders() As String = New String() {"id", "first_name", "mi", "last_name", "gender", "role_id", "picture", "company_id", "employee_no", "watch_list_id", "telephone", "telephone_cell", "email", "is_visitor", "is_host", "host_id", "end_date", "start_date", "last_form_field_response", "updated_at", "deleted_at"}

        '//DateFormat
        Dim Use24Hour As Boolean = False
        ' If the reader profile lists "user_start_end_time", dates use CONVERT style 120
        ' (yyyy-mm-dd hh:mi:ss); otherwise they use style 105 (dd-mm-yyyy, date only).
        If rp.verification_methods IsNot Nothing Then Use24Hour = rp.verification_methods.Contains("user_start_end_time")

        sSQL = "SELECT users.id, users.first_name, users.mi as mi, users.last_name, users.gender, users.user_profile_id as role_id, " & picSQL & "users.company_id, users.employee_no,users.watch_list_id,telephone,telephone_cell,email, users.is_visitor, users.is_host, users.host_id,CONVERT(varchar, start_date, " + If(Use24Hour, "120", "105") + ") as start_date,
                  CONVERT(varchar, end_date, " + If(Use24Hour, "120", "105") + ") as end_date, users.last_form_field_response, users.updated_at, users.deleted_at " & sRowNum & " FROM users LEFT JOIN pictures on pictures.id = users.picture_id"

        ' Both removals match the exact text built above, so any change to the picture expression
        ' or the join text must be mirrored here.
        If Not bShowImages Then
            sSQL = sSQL.Replace(picSQL, "")
            sSQL = sSQL.Replace("LEFT JOIN pictures on pictures.id = users.picture_id", "")
        End If

        ' The version is trimmed before it is tested for emptiness and bound as a parameter, so a
        ' version made only of whitespace gives a full load.
        sVersion = sVersion.Trim

        Dim extraWhere = ""
        If g_Settings.SyncUsersWithoutBadges = False Then
            If g_iConnType = DB_TYPES.SQLSERVER Then
                extraWhere = " WHERE ((SELECT TOP 1 badges.id from badges where badges.user_id = users.id) IS NOT NULL)"
            Else
                extraWhere = " WHERE ((SELECT badges.id from badges where badges.user_id = users.id LIMIT 1) IS NOT NULL)"
            End If
        End If
        ' The (1=1) placeholder lets the version filter below always begin with AND.
        If String.IsNullOrEmpty(extraWhere) Then extraWhere = " WHERE (1=1) "

        If sVersion <> "" Then
            ' Keyset condition: if the last page ended at timestamp V with id 40, the next call
            ' returns the rows at V with an id above 40 and then all later timestamps. Rows that
            ' share one timestamp can therefore span pages without being skipped or repeated.
            sSQL = sSQL & extraWhere & " AND ((users.updated_at = @version AND users.id > @id)  OR (users.updated_at > @version)) "
        Else
            sSQL = sSQL & extraWhere
        End If

        sSQL = sSQL & " ORDER BY users.updated_at ASC, users.id ASC"

        If g_iConnType = DB_TYPES.SQLSERVER Then 'MS SQL Server
            If bIsDefaultDataRequest = False Then
                ' The count argument of 1 rewrites only the first "SELECT ", so the TOP 1 subquery
                ' for badges stays untouched. With Limit 500 the query becomes "SELECT * FROM
                ' (SELECT TOP 500 users.id, ... ORDER BY ...) As UsersTest WHERE UsersTest.RowNum
                ' BETWEEN 0 AND 500".
                sSQL = New System.Text.RegularExpressions.Regex("SELECT ").Replace(sSQL, "SELECT * FROM (SELECT TOP " & g_Settings.Limit & " ", 1)
                sSQL = sSQL & ") As UsersTest WHERE UsersTest.RowNum BETWEEN 0 AND " & g_Settings.Limit.ToString()
            End If
        Else
            sSQL = sSQL & sOrdering
        End If

        Dim dr As System.Data.Common.DbDataReader = Nothing
        Dim oCmd As System.Data.Common.DbCommand = Nothing
        ' Records whether the caller owns the connection, so the Finally block closes only a
        ' connection this method opened.
        Dim bPassedInConnection As Boolean = False

        Try
            If conn IsNot Nothing Then
                bPassedInConnection = True
            Else
                conn = NewDBConnection(g_sConn & ReadOnlyString, -1)
                conn.Open()
            End If
            oCmd = NewDbCommand(sSQL, conn)
            ' Attaching the caller's transaction lets this read run inside that transaction.
            If trans IsNot Nothing Then oCmd.Transaction = trans
            If sVersion <> "" Then
                ' Parameters are bound only when the SQL contains @version and @id, which happens
                ' only for a non-empty version.
                oCmd.Parameters.Add(NewDbParameter("version", DbType.String, sVersion, -1))
                oCmd.Parameters.Add(NewDbParameter("id", DbType.String, sLastUserID, -1))
            End If

            dr = oCmd.ExecuteReader
            ' The header line goes in before any row, so the builder is never empty by the time a
            ' record starts.
            For i As Integer = 0 To sHeaders.Length - 1
                Dim s As String = If(i <> sHeaders.Length - 1, ",", "")
                returnString.Append(sHeaders(i) & s)
            Next
            While (dr.Read())
                iNumRecords += 1
                For i As Integer = 0 To sHeaders.Length - 1
                    ' An excluded column writes only its separator, so every line keeps as many
                    ' columns as the header.
                    If arrUserFieldsNotToSync.Contains(sHeaders(i)) Then
                        returnString.Append(If(i <> sHeaders.Length - 1, ",", ""))
                    Else
                        ' A line break is added when column 0 is written, which starts each record
                        ' on its own line after the header.
                        If returnString.Length > 0 And i = 0 Then
                            returnString.Append(vbCrLf)
                        End If

                        If sHeaders(i) = "picture" Then
                            ' Only a path is written for a picture, made from GetPictureLocation's
                            ' sPath and its return value, never the image bytes. The trailing
                            ' comma is always correct because picture is never the last header.
                            If bShowImages AndAlso dr(sHeaders(i)) IsNot DBNull.Value AndAlso dr(sHeaders(i)).length > 0 Then
                                Dim sPath As String = "", sDBPath As String = ""
                                Dim sLoc As String = GetPictureLocation(CInt(dr("id")), sHeaders(i), sPath, sDBPath)
                                returnString.Append(sPath & sLoc & ",")
                            Else
                                returnString.Append(",")
                            End If
                        Else
                            '//Remove commas and line breaks from variable-length strings
                            If sHeaders(i) = "user_field_name_1" Then
                                returnString.Append(g_Settings.NCUDF1.sName.Replace(",", ";").Replace(vbCrLf, " "))
                                returnString.Append(If(i <> sHeaders.Length - 1, ",", ""))
                            ElseIf sHeaders(i) = "user_field_name_2" Then
                                returnString.Append(g_Settings.NCUDF2.sName.Replace(",", ";").Replace(vbCrLf, " "))
                                returnString.Append(If(i <> sHeaders.Length - 1, ",", ""))
                            ElseIf sHeaders(i) = "user_field_name_3" Then
                                returnString.Append(g_Settings.NCUDF3.sName.Replace(",", ";").Replace(vbCrLf, " "))
                                returnString.Append(If(i <> sHeaders.Length - 1, ",", ""))
                            ElseIf sHeaders(i) = "user_field_name_4" Then
                                returnString.Append(g_Settings.NCUDF4.sName.Replace(",", ";").Replace(vbCrLf, " "))
                                returnString.Append(If(i <> sHeaders.Length - 1, ",", ""))
                            Else '//Every other field
                                Dim strData As String = ""
                                ' A NULL value becomes an empty field. In other values commas
                                ' become semicolons and CRLF pairs become spaces.
                                If dr(sHeaders(i)) IsNot DBNull.Value Then
                                    strData = dr(sHeaders(i))
                                Else
                                    strData = ""
                                End If
                                returnString.Append(strData.ToString.Replace(",", ";").Replace(vbCrLf, " "))
                                returnString.Append(If(i <> sHeaders.Length - 1, ",", ""))
                            End If
                        End If
                    End If

                Next
                ' The format keeps fractional seconds and trims trailing zeros, so
                ' 12:00:00.5000000 becomes "...12:00:00.5". That precision lets the equality test
                ' on updated_at match on the next call. Because rows are in ascending order, the
                ' last row read sets the output values.
                If dr("updated_at") IsNot DBNull.Value Then
                    Dim sVer As String = NullToDate(dr("updated_at")).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
                    sOutputVersion = sVer
                End If
                sLastAddedUserID = CStr(dr("id"))
            End While
            If dr IsNot Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                    dr = Nothing
                End If
            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown. The caller gets the header, any rows written
            ' before the failure and the count so far.
            AddToAppSpecificDatabaseLog("Error in BuildUserCSVString: " & vbCrLf & modGeneral.GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.DESKTOP)
        Finally
            If dr IsNot Nothing Then
                If Not dr.IsClosed Then dr.Close()
                dr = Nothing
            End If
            If Not bPassedInConnection Then
                '//Dispose of connections and commands
                CloseCmdAndConn(oCmd, conn)
            End If
        End Try
        Return returnString
    End Function
    ''' <summary>
    ''' Returns all fingerprints updated strictly after sVersion, ordered by updated_at, with each
    ''' template Base64-encoded inline. On any error it logs, fills sErr and returns Nothing.
    ''' </summary>
    Public Function BuildFingerprintCSVString(ByVal sVersion As String, ByRef oZipFile As ZipFile, ByRef iNumRecords As Integer, ByVal conn As System.Data.Common.DbConnection, ByVal trans As System.Data.Common.DbTransaction, ByRef sErr As String) As System.Text.StringBuilder
        Dim sb As New System.Text.StringBuilder, dr As System.Data.Common.DbDataReader = Nothing, oCmd As System.Data.Common.DbCommand = Nothing,
            sSQL As String = "SELECT id, user_id, finger, CAST(template as BLOB) as template, template_type, deleted_at FROM fingerprints "
        ' A version equal to the format pattern text itself is treated as no version, which gives
        ' a full load.
        If sVersion = "yyyy-MM-dd HH:mm:ss.FFFFFFF" Then sVersion = ""

        iNumRecords = 0
        If sVersion <> "" Then
            '//FORMAT is '10/23/2018 4:43:17 PM' for MySQL (it doesn't like leading zeroes for hours or months. It breaks the query.)
            If g_iConnType = DB_TYPES.MYSQL Then '//MySQL
                sSQL += "WHERE updated_at > STR_TO_DATE(@version,'%m/%e/%Y %r') ORDER BY updated_at ASC"
            Else
                ' Databases other than MySQL compare updated_at directly with the string
                ' parameter.
                sSQL += "WHERE updated_at > @version ORDER BY updated_at ASC"
            End If
        Else : sSQL = sSQL & "ORDER BY updated_at ASC"
        End If

        Dim bPassedInConnection As Boolean = False

        Try
            If conn IsNot Nothing Then
                bPassedInConnection = True
            Else
                conn = NewDBConnection(g_sConn & ReadOnlyString, -1)
                conn.Open()
            End If
            oCmd = NewDbCommand(sSQL, conn)
            If trans IsNot Nothing Then oCmd.Transaction = trans
            ' The parameter is added only when the WHERE clause contains @version.
            If sVersion <> "" Then oCmd.Parameters.Add(NewDbParameter("version", DbType.String, sVersion, -1))
            dr = oCmd.ExecuteReader

            ' The header has seven columns. raw_data is always written empty by the second of the
            ' two commas that follow the template.
            sb.Append("id,user_id,finger,template,raw_data,template_type,deleted_at")
            While (dr.Read())
                iNumRecords += 1
                If sb.Length > 0 Then sb.Append(vbCrLf)
                sb.Append(dr("id").ToString & ",")
                sb.Append(dr("user_id").ToString & ",")
                sb.Append(dr("finger").ToString & ",")

                ' A NULL template leaves the template field empty, and the two commas still keep
                ' the column count.
                If dr("template") IsNot DBNull.Value Then
                    Dim b() As Byte = CType(dr("template"), Byte())
                    '//This will get base64 encoded and sent directly instead of as a file attachment
                    sb.Append(Convert.ToBase64String(b))
                End If
                sb.Append(",")
                sb.Append(",")
                sb.Append(dr("template_type").ToString & ",")
                sb.Append(dr("deleted_at").ToString)
            End While
        Catch ex As Exception
            AddToAppSpecificDatabaseLog(GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.DESKTOP)
            ' sErr and the log get the same text, and the Nothing result tells the caller to read
            ' sErr.
            sErr = GetExceptionText(ex, 25)
            sb = Nothing
        Finally
            '//Dispose of connections and commands
            If dr IsNot Nothing Then dr.Close()
            If Not bPassedInConnection Then
                '//Dispose of connections and commands
                CloseCmdAndConn(oCmd, conn)
            End If
        End Try
        Return sb
    End Function
    ''' <summary>
    ''' Builds CSV from one table through GetDataTableBySQL. saFieldHeaders supply the header names
    ''' and the column names read back from each row, while saFieldValues supply the SELECT
    ''' expressions. When sUpdatedAt is given, only rows updated after it are included. It returns
    ''' Nothing with sErr set on failure.
    ''' </summary>
    Public Function BuildCSVStringFromTable(ByVal sTable As String, ByVal saFieldHeaders() As String, ByRef iNumRecords As Integer, ByRef iTotalRecords As Integer, ByVal bPrintHeaders As Boolean, ByVal sUpdatedAt As String, ByVal conn As System.Data.Common.DbConnection, ByVal trans As System.Data.Common.DbTransaction, ByRef sErr As String, ByVal saFieldValues() As String,
                                                Optional ByVal rp As ReaderProfileData = Nothing) As System.Text.StringBuilder
        ' Without separate select expressions, the header names are selected directly.
        If saFieldValues Is Nothing Then saFieldValues = saFieldHeaders
        Dim sb As New System.Text.StringBuilder
        Try
            Dim sHeaderlist As String = ""
            If bPrintHeaders Then
                '//Print header of our fields first
                For i As Integer = 0 To saFieldHeaders.Length - 1
                    sb.Append(saFieldHeaders(i) & If(i <> saFieldHeaders.Length - 1, ",", ""))
                Next
            End If

            '//Build our field list for the table loads, which will be stored in the array
            For i As Integer = 0 To saFieldValues.Length - 1
                ' The select list joins the values with commas and no spaces. The ",deleted_at"
                ' replacement for membership tables relies on this format.
                sHeaderlist &= saFieldValues(i) & If(i <> saFieldValues.Length - 1, ",", "")
            Next

            Dim sWhere As String = ""
            '//NO temp tables
            '//First pick up records needing an update
            If g_iConnType = DB_TYPES.SQLITE Or g_iConnType = DB_TYPES.SQLSERVER Then sWhere = If(sUpdatedAt <> "", " WHERE updated_at > '" & sUpdatedAt.Replace("'", "''") & "'", "")
            If g_iConnType = DB_TYPES.ODBC Then If sUpdatedAt <> "" Then sWhere = " WHERE updated_at > DATETIME('" & sUpdatedAt.Replace("'", "''") & "')"

            Dim sSQLWhere As String = ""
            If sUpdatedAt <> "" Then sSQLWhere = sWhere
            Dim sSQL As String = "SELECT " & sHeaderlist & " FROM "
            ' For badges the select list is replaced by a fixed column list. deleted_at is
            ' derived: the badge's own deleted_at if set, NULL if a live user or a live door still
            ' holds the badge, and the current time otherwise, so orphaned badges are sent as
            ' deleted. saFieldHeaders must name columns from this fixed list.
            If sTable = "badges" Then
                If g_iConnType = DB_TYPES.SQLITE Then
                    sSQL = "SELECT CASE WHEN badges.deleted_at IS NOT NULL THEN badges.deleted_at WHEN (select id from users where users.id = badges.user_id and users.deleted_at IS NULL LIMIT 1) IS NOT NULL THEN NULL " &
                            " WHEN (select id from doors where doors.badge_id = badges.id and doors.deleted_at IS NULL LIMIT 1) IS NOT NULL THEN NULL " &
                            " ELSE NOW() END as deleted_at, badges.id, badges.user_id, badges.badge_no, badges.badge_type_id,badges.pin,badges.pin_exempt, badges.activation_date, badges.expiration_date, badges.invalid, badges.facility_code, badges.badge_field_data_1 FROM "
                Else
                    sSQL = "SELECT CASE WHEN badges.deleted_at IS NOT NULL THEN badges.deleted_at WHEN (select TOP 1 id from users where users.id = badges.user_id and users.deleted_at IS NULL) IS NOT NULL THEN NULL " &
                     " WHEN (select TOP 1 id from doors where doors.badge_id = badges.id and doors.deleted_at IS NULL) IS NOT NULL THEN NULL " &
                     " ELSE GETUTCDATE() END as deleted_at, badges.id, badges.user_id, badges.badge_no, badges.badge_type_id,badges.pin,badges.pin_exempt, CONVERT(varchar, badges.activation_date, 120) as activation_date, CONVERT(varchar, badges.expiration_date, 120) as expiration_date, badges.invalid, badges.facility_code, badges.badge_field_data_1 FROM "
                End If

                ' The filter is qualified for the badges query, for example " WHERE updated_at >
                ' 'x'" becomes " WHERE badges.updated_at > 'x'".
                sSQLWhere = sSQLWhere.Replace("updated_at", "badges.updated_at")
            ElseIf sTable = "groups_users" Or sTable = "timezones_users" Or sTable = "users_zones" Then
                ' For membership tables the plain deleted_at column is removed and a derived one
                ' is appended. It keeps the row's own deleted_at, is NULL while the linked user is
                ' live, and otherwise uses the current time. The removal needs deleted_at to be
                ' preceded by a comma, so it must not come first in the list.
                sSQL = "SELECT " & sHeaderlist.Replace(",deleted_at", "") & ", CASE WHEN deleted_at IS NOT NULL THEN deleted_at WHEN (select id from users where users.id = " & sTable & ".user_id and users.deleted_at IS NULL) IS NOT NULL THEN NULL ELSE CURRENT_TIMESTAMP END as deleted_at FROM "

            ElseIf sTable = "logins" Then
                ' For logins, client_settings_id is looked up from the role the login points at
                ' instead of being read from logins.
                sSQL = "SELECT " & sHeaderlist.Replace("client_settings_id", "(select top 1 client_settings_id from roles where roles.id=logins.role_id) as client_settings_id ") & " FROM "
            End If

            ' Only the table name changes here, because the select list has already been built; a
            ' request for roles reads user_profiles.
            If sTable = "roles" Then sTable = "user_profiles"

            Dim dt As System.Data.DataTable = GetDataTableBySQL(sSQL & sTable & sSQLWhere, conn, trans, sErr)
            Dim drw As System.Data.DataRowCollection = dt.Rows
            If drw IsNot Nothing Then
                ' iNumRecords is the number of rows loaded; an empty table leaves just the header,
                ' or an empty string when no header was printed.
                iNumRecords = drw.Count
                If drw.Count > 0 Then
                    For r As Integer = 0 To drw.Count - 1
                        For i As Integer = 0 To saFieldHeaders.Length - 1
                            If sb.Length > 0 And i = 0 Then sb.Append(vbCrLf)
                            ' The Base64 test looks up the column name by position i, while the
                            ' value is read by header name, so the select list order must line up
                            ' with saFieldHeaders.
                            If modDatabase.alBase64Fields.Contains(dt.Columns(i).ColumnName) Then
                                Try
                                    Dim o As Object = drw(r)(saFieldHeaders(i))
                                    Dim dtype As Type = o.GetType()
                                    ' id_scan columns that hold a non-empty string with no "{" are
                                    ' written as escaped text. Other strings are Base64-encoded
                                    ' from UTF-8, byte values are encoded directly, and NULL
                                    ' leaves the field empty. Any failure inside also leaves the
                                    ' field empty but still writes the separator.
                                    If dt.Columns(i).ColumnName.Contains("id_scan") AndAlso dtype Is GetType(String) AndAlso modGeneral.NullToString(o, "") <> "" AndAlso o.ToString.Contains("{") = False Then
                                        sb.Append(drw(r)(saFieldHeaders(i)).ToString.Replace(",", ";").Replace(vbCr, "\r").Replace(vbLf, "\n"))
                                    Else
                                        Dim b() As Byte = Nothing
                                        If dtype Is GetType(String) Then
                                            b = System.Text.Encoding.UTF8.GetBytes(drw(r)(saFieldHeaders(i)))
                                        ElseIf dtype IsNot GetType(DBNull) Then
                                            b = CType(drw(r)(saFieldHeaders(i)), Byte())
                                        End If
                                        If b IsNot Nothing Then
                                            sb.Append(Convert.ToBase64String(b))
                                        End If
                                    End If
                                Catch ex As Exception
                                    '//Ignore
                                End Try
                            Else
                                ' Commas become semicolons, and CR and LF become the two-character
                                ' texts \r and \n, so multi-line values stay on one CSV line.
                                sb.Append(drw(r)(saFieldHeaders(i)).ToString.Replace(",", ";").Replace(vbCr, "\r").Replace(vbLf, "\n"))
                            End If
                            sb.Append(If(i <> saFieldHeaders.Length - 1, ",", ""))
                        Next
                    Next
                End If
            Else : sb = Nothing
            End If


        Catch ex As Exception
            ' When the query itself failed, sErr already holds its reason and the missing table throws here.
            If sErr = "" Then sErr = GetExceptionText(ex, 25)
            AddToAppSpecificDatabaseLog(sErr, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.DESKTOP)
            ' Nothing tells the caller to read sErr, which holds the query error or the exception
            ' text.
            sb = Nothing
        End Try

        Return sb
    End Function
    ''' <summary>
    ''' Writes already-loaded rows as CSV, reading each field by name from saFields. Only CRLF pairs
    ''' are escaped as the text \r\n, so a lone CR or LF passes through. On any error the whole
    ''' output is replaced by an error message instead of Nothing, so callers must tell the two
    ''' apart by the content.
    ''' </summary>
    Public Function BuildCSVStringFromDRArray(ByVal dr As System.Data.DataRowCollection, ByVal saFields() As String, Optional ByVal bPrintHeaders As Boolean = True) As System.Text.StringBuilder
        Dim sb As New System.Text.StringBuilder
        Try
            If bPrintHeaders Then
                '//Print header of our fields first
                For i As Integer = 0 To saFields.Length - 1
                    sb.Append(saFields(i) & If(i <> saFields.Length - 1, ",", ""))
                Next
            End If
            If dr.Count > 0 Then
                For r As Integer = 0 To dr.Count - 1
                    For i As Integer = 0 To saFields.Length - 1
                        If sb.Length > 0 And i = 0 Then sb.Append(vbCrLf)
                        sb.Append(dr(r)(saFields(i)).ToString.Replace(",", ";").Replace(vbCrLf, "\r\n"))
                        sb.Append(If(i <> saFields.Length - 1, ",", ""))
                    Next
                Next
            End If
        Catch ex As Exception
            sb = New System.Text.StringBuilder
            sb.Append("Error loading from database")
        End Try
        Return sb
    End Function
    ''' <summary>
    ''' Runs any SQL on its own new connection and returns the result as a string, with column names
    ''' as the header. Values are written as they are, without the comma or line-break replacement
    ''' the other builders use. A failure to open the connection happens before the Try and reaches
    ''' the caller.
    ''' </summary>
    Public Function BuildCSVString(ByVal sSQL As String, Optional ByVal bPrintHeaders As Boolean = True) As String
        Dim sReturn As String = ""
        Dim conn As DbConnection = NewDBConnection(g_sConn & ReadOnlyString, -1)
        conn.Open()
        Dim dr As DbDataReader

        Try
            Dim cmd As DbCommand = NewDbCommand(sSQL, conn)
            dr = cmd.ExecuteReader

            ' A query that returns no rows yields an empty string, even when headers were
            ' requested.
            If dr.HasRows Then
                If bPrintHeaders Then
                    '//Print header of our fields first
                    For i As Integer = 0 To dr.FieldCount - 1
                        sReturn += dr.GetName(i) & If(i <> dr.FieldCount - 1, ",", "")
                    Next
                End If
                While dr.Read
                    For i As Integer = 0 To dr.FieldCount - 1
                        If sReturn.Length > 0 And i = 0 Then sReturn += vbCrLf
                        ' DBNull.ToString gives an empty string, so NULL values become empty
                        ' fields.
                        sReturn += NullToString(dr(i).ToString, "") & If(i <> dr.FieldCount - 1, ",", "")
                    Next
                End While
            End If
            dr = Nothing
            cmd.Dispose()
            cmd = Nothing
        Catch ex As Exception
            ' On a query error the partial text is dropped and only the message is returned. The
            ' connection is still closed below.
            sReturn = "Error loading from database"
        End Try
        conn.Close()
        conn.Dispose()
        conn = Nothing
        Return sReturn
    End Function
#End Region
    ''' <summary>
    ''' Counts messages that are neither acknowledged nor server-generated, with NULL in either flag
    ''' counting as 0. An extra clause is ANDed in inside parentheses as raw SQL. This count uses
    ''' g_sConn without ReadOnlyString. On an error it shows a message box and returns 0.
    ''' </summary>
    Public Function GetNewMsgsCount(Optional ByVal sExtraWhereClause As String = "") As Integer
        Dim conn As DbConnection = Nothing, dr As DbDataReader = Nothing, oCmd As DbCommand = Nothing,
            sSQL As String = ""
        GetNewMsgsCount = 0
        Try
            sSQL = "Select count(id) as RecordCount FROM messages m WHERE (acknowledged IS NULL or acknowledged = 0) AND (server_generated IS NULL or server_generated = 0)"
            If sExtraWhereClause <> "" Then sSQL = sSQL & " AND (" & sExtraWhereClause & ")"
            conn = NewDBConnection(g_sConn, -1)
            conn.Open()
            oCmd = NewDbCommand(sSQL, conn)
            dr = oCmd.ExecuteReader
            If dr.Read Then GetNewMsgsCount = CInt(dr("RecordCount"))
            dr.Close()
        Catch ex As Exception
            MsgBox("Error accessing database: " & ex.Message)
        Finally
            '//Dispose of connections and commands
            CloseCmdAndConn(oCmd, conn)
        End Try
    End Function

    Public Function AutoGenerateBadgeHex(ByVal conn As DbConnection, ByVal trans As DbTransaction) As String
        Return ""
    End Function
End Module
