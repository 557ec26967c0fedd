Imports System.Text.RegularExpressions
Imports System.Data.Common
Imports System.Globalization
Imports Ralvaria.Utilities
Imports Ralvaria.DatabaseSync
Imports System.IO
Imports Ralvaria.Models
Imports System.ServiceModel
Imports XPressEntry.XPressEntryAPIServiceReference
Imports Ralvaria.Forms
Imports XPressEntryForms

Partial Public Module modXpressEntry

#Region "Public Declarations (e.g. global variables)"

    'Global Settings object


#End Region


#Region "Public Functions"

    Public Function AutoGenerateBadgeDecimal(conn As DbConnection, trans As DbTransaction) As String

        Dim sReturnVal As String = ""
        Dim lstInts As New List(Of Integer)
        Dim sErrMsg As String = ""

        ' all numeric badge numbers within the auto-generate range
        Dim dtBadges As DataTable = GetDataTableBySQL("SELECT * FROM (SELECT CAST(badge_no AS INTEGER) as badge_no FROM badges WHERE badge_no Is NOT NULL And deleted_at Is NULL) a WHERE badge_no BETWEEN " & g_Settings.AutoGenerateMin & " AND " & g_Settings.AutoGenerateMax, conn, trans, sErrMsg)
        If sErrMsg <> "" Then Return sReturnVal
        If dtBadges IsNot Nothing AndAlso dtBadges.Rows.Count > 0 Then
            For Each oRow As DataRow In dtBadges.Rows
                Dim iCurrentNo As Integer = -1
                Int32.TryParse(NullToString(oRow("badge_no"), ""), iCurrentNo)
                If iCurrentNo > -1 Then lstInts.Add(iCurrentNo) ' badge_no already exists
            Next
        End If

        Dim iTop As Integer = Math.Max(g_Settings.AutoGenerateMax, g_Settings.AutoGenerateMin + 1)
        If lstInts.Distinct().Count(Function(x) x < iTop) >= iTop - g_Settings.AutoGenerateMin Then Return sReturnVal
        Dim iNum As Integer = -1
        Dim rand As New Random()
        While iNum < 0

            ' Random.Next excludes its upper bound, so AutoGenerateMax itself is never issued.
            ' Numbers already in lstInts are redrawn until an unused one comes up.
            iNum = rand.Next(g_Settings.AutoGenerateMin, g_Settings.AutoGenerateMax)
            If lstInts.Contains(iNum) = False Then
                ' this is a unique badge
                sReturnVal = iNum
            Else
                ' badge number already exists in badge table - try again
                iNum = -1
            End If

        End While

        Return sReturnVal

    End Function

    Public Function GetNextAutoIncrementBadgeNo(conn As DbConnection, trans As DbTransaction) As String
        Dim sReturnVal As String = ""

        Dim oRows As DataRowCollection = Nothing

        ' gets the next badge that will be most likely be one greater than the highest badge number eg 34->35 1234->1235

        ' gets the highest badge number in sqlite db wth any leading 0's removed ie:  012345, 00200600 eg 012345 --> 12345
        If g_iConnType = DB_TYPES.SQLSERVER Then
            oRows = GetDataRowsBySQL("SELECT CAST(badge_no AS INTEGER) as badge_no from badges where (ISNUMERIC(badge_no) = 1) AND badge_no Is Not NULL And deleted_at Is null order by CAST(badge_no AS INTEGER) DESC LIMIT 1", conn, trans, "", -1)
        Else
            ' Only use this for firebird, postgres, and maybe others
            oRows = GetDataRowsBySQL("SELECT CAST(badge_no AS INTEGER) as badge_no from badges where badge_no Is Not NULL And deleted_at Is null order by CAST(badge_no AS INTEGER) DESC LIMIT 1", conn, trans, "", -1)
        End If

        ' Falls back when the numeric query fails. This query sorts badge_no as text, so "9" sorts
        ' above "10" and the top row may not hold the largest number.
        If oRows Is Nothing Then
            ' Do fail-safe query to find the highest badge number -- choose one (most of the time in sqlserver the first attempt works)
            oRows = GetDataRowsBySQL("SELECT badge_no from badges where deleted_at Is null order by badge_no DESC LIMIT 1", conn, trans, "", -1)
        End If

        If oRows IsNot Nothing Then
            If oRows.Count > 0 Then

                ' Extracts the non numeric prefix and suffix as well as the numeric badge part

                Dim sRegEx As String = "^(?:\D*)(\d+)(?:\D*)"

                ' ######## NOTE THE ORDER BY IN THE QUERY  
                ' For example, if the badge is ABC123DEF, the regex will match 123 in ABC123DEF

                Dim oMatches As Match = Regex.Match(oRows(0)("badge_no"), sRegEx)
                ' The match is empty when the top badge contains no digit at all. The caller then
                ' gets "" after the message box.
                If oMatches.Length = 0 Then
                    MsgBox(GetLocalizedResource("modXpressEntry_1927_Error_One_of_your_badge_numbers_cant_be_matched_for_next_badge_number__Please_contact_supportralvariacom"))
                    Return ""
                End If

                ' The match is anchored at the start, so the prefix is everything before the digit
                ' run and the suffix is the trailing non-digits. Example: "ABC0099DEF" gives
                ' prefix "ABC", digits "0099" and suffix "DEF", and the result is "ABC0100DEF".
                ' Only the first digit run is used: for "A12B34", "34" is not part of the match
                ' and is dropped.
                Dim sPrefix As String = oMatches.Value.Substring(0, oMatches.Groups(1).Index)

                Dim sSuffix As String = oMatches.Value.Substring(oMatches.Groups(1).Length + oMatches.Groups(1).Index)

                Dim dMaxNo As Double = oMatches.Groups(1).Value

                ' Number of numeric values in badge number
                Dim numDigits As Integer = oMatches.Groups(1).Length

                Dim sNewNo As String = CStr(dMaxNo + 1)

                ' Padding only restores the original digit width and never shortens. "0099"
                ' becomes "0100", but "999" becomes "1000" because the new number is wider.
                If sNewNo.Length < numDigits Then
                    ' zero-pad the beginning of the number because there are leading zeros 
                    For i As Integer = 0 To numDigits - sNewNo.Length - 1
                        sNewNo = "0" & sNewNo
                    Next
                End If
                sReturnVal = sPrefix & sNewNo & sSuffix
            End If
        End If

        Return sReturnVal

    End Function

    Public Function GetZoneOccupancy(iZoneID As Integer, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Integer
        Dim iReturnVal As Integer = 0
        ' Modified query will now use length(badge_no) > 0 -- to filter out blank badge numbers but not NULL numbers
        Dim sSQL As String = "SELECT COUNT(user_occupancy.id) as count from zones INNER JOIN user_occupancy on user_occupancy.current_zone_id = zones.id
                                                                      INNER JOIN users on users.id=user_occupancy.id
                                                                      where zone_outside =0  AND zones.deleted_at IS NULL AND user_occupancy.deleted_at IS NULL AND 
                                                                        users.deleted_at IS NULL"

        ' A negative zone id counts occupants across every inside zone.
        If iZoneID >= 0 Then
            sSQL &= " AND zones.id = " & iZoneID
        End If
        Dim oRows As DataRowCollection = GetDataRowsBySQL(sSQL, conn, trans, "", -1)
        If Not oRows Is Nothing AndAlso oRows.Count > 0 Then
            ' The result is 0 when the query returns no rows and -1 when the count is null.
            iReturnVal = NullToInteger(oRows(0)("count"), -1)
        End If

        Return iReturnVal
    End Function


    'This function returns the row of the given table whose id is lID.
    Public Function GetRowFromID(lID As Integer, sTable As String, Optional sFields As String = "*", Optional conn As DbConnection = Nothing) As DataRow
        Dim oDT As New DataTable

        'Prepare the DB query
        Dim bIsSharedConn As Boolean = (conn IsNot Nothing)
        Try
            Dim SQL As String = "Select " & sFields & " FROM " & sTable & " WHERE id =" & lID
            ' The function opens and disposes its own connection only when none is passed in. A
            ' shared connection is left in its current state.
            If Not bIsSharedConn Then
                conn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
                conn.Open()
            End If
            Dim da As DbDataAdapter = NewDbDataAdapter(SQL, conn)

            'Fill the datatable (dt) with the data from the db query.
            da.Fill(oDT)

            If oDT.Rows.Count > 0 Then
                Return oDT.Rows(0)
            End If
        Catch ex As Exception
            ' Errors are shown to the user, and Nothing is returned, just as when no row matches.
            MsgBox("Error accessing database: " & ex.Message)
        Finally
            If Not bIsSharedConn Then
                If conn IsNot Nothing Then
                    If conn.State = ConnectionState.Open Then conn.Close()
                    conn.Dispose()
                End If
            End If
        End Try
        Return Nothing
    End Function

    Public Function GetPaginatedDataSet(sTable As String, sFields As String, sWhere As String, sOrderBy As String, iLimit As Integer, iOffset As Integer, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As DataSet
        Dim sError As String = ""
        Dim sSQL As String = ""
        Dim sLimit As String = ""
        Dim sOffset As String = ""
        If sFields = "" Then sFields = "*"

        'prepare where clause
        If sWhere <> "" AndAlso Not sWhere.Trim.ToLower.StartsWith("where") Then
            sWhere = "WHERE " & sWhere
        End If

        If iLimit > 0 Then
            sLimit = "LIMIT " & iLimit
        End If

        If iOffset > 0 Then
            sOffset = "OFFSET " & iOffset
        End If

        If String.IsNullOrEmpty(sOrderBy) Then

            ' Tables other than users default to ordering by "name". A table without that column
            ' needs an explicit sOrderBy.
            If sTable = "users" Then
                sOrderBy = "last_name ASC, first_name ASC"
            Else
                sOrderBy = "name"
            End If
        End If
        If sOrderBy <> "" Then
            sOrderBy = "ORDER BY " & sOrderBy
        End If
        ' Determines what kind of DB is present (could pass in connection as parameter to circumvent this if needed)
        Dim iConnType As DB_TYPES = g_iConnType
        ' The type of a passed-in connection overrides the global connection type, so a SQLite
        ' connection works while the program runs against MSSQL.
        If conn IsNot Nothing Then
            If TypeOf conn Is System.Data.SQLite.SQLiteConnection Then
                iConnType = DB_TYPES.SQLITE
            ElseIf TypeOf conn Is SqlClient.SqlConnection Then
                iConnType = DB_TYPES.SQLSERVER
            End If
        End If

        ' Using a generic syntax, attaches certain parts of the SQL regardless of DB type
        If sOffset <> "" AndAlso iConnType = DB_TYPES.SQLSERVER Then
            ' Must use formal ROW_NUMBER syntax for MSSQL locate desired ranged of results
            ' Example:
            'WITH results AS(SELECT ROW_NUMBER() OVER ( ORDER BY ID ASC) rowNo, *  
            'FROM audit_logs) SELECT * from results WHERE rowNo BETWEEN 1 AND 100

            ' for MSSQL: make sure that sOrderbyClause has at least one thing passed in
            If String.IsNullOrEmpty(sOrderBy) Then sOrderBy = "ORDER BY name ASC"

            ' A T-SQL CTE must start a statement, hence the leading semicolon. ROW_NUMBER counts
            ' from 1 and BETWEEN includes both ends. Offset 100 with limit 50 filters rowNo
            ' BETWEEN 101 AND 150.
            sSQL = ";WITH results AS(" &
                "SELECT rowNo=ROW_NUMBER() OVER (" & sOrderBy & "),*" &
                " FROM " & sTable & " " & sWhere & ") " &
                "SELECT " & sFields & " from results WHERE rowNo BETWEEN " & iOffset + 1 & " AND " & iOffset + iLimit

        Else
            ' non MSSQL databases use the LIMIT / OFFSET syntax
            sSQL = "SELECT " & sFields & " FROM  " & sTable & " " & sWhere & " " & sOrderBy & " " & sLimit & " " & sOffset
        End If
        Return GetDataSetBySQL(sSQL, conn, trans, sError)
    End Function

    ' This gets an employee/visitor picture and adds it to the supplied image list, then returns: 
    '      an INDEX or KEY of an existing image in ils that corresponds to the empID, OR
    '      the Index or KEY of the newly-added picture ("Blank Face") from the database ils
    Public Function FillImageListFromDB(iEmpID As Integer, ils As ImageList, conn As DbConnection, trans As DbTransaction) As Integer

        Dim iSize As New Size
        Dim bSharingConnection As Boolean = (conn IsNot Nothing)
        Dim dr As DbDataReader = Nothing
        Dim cmdThumb As DbCommand = Nothing
        Dim sThumbQuery As String

        If g_iConnType = DB_TYPES.SQLITE Then
            ' On SQLite the thumbnail is cast to BLOB so that the reader returns a byte array for
            ' the assignment below.
            sThumbQuery = "SELECT CAST(pictures.thumbnail as BLOB) as thumbnail  FROM users left join pictures on users.picture_id = pictures.id WHERE users.id=@user_id AND thumbnail IS NOT NULL"
        Else
            sThumbQuery = "SELECT pictures.thumbnail as thumbnail FROM users left join pictures on users.picture_id = pictures.id WHERE users.id=@user_id AND thumbnail IS NOT NULL"
        End If

        ' try the user id first
        Dim sKey As String = iEmpID.ToString
        ' A picture already cached under the user id is reused without touching the database.
        If (ils.Images.ContainsKey(sKey)) Then
            ' return the INDEX of the item with name iEmpID
            Return ils.Images.IndexOfKey(sKey)
        End If
        Dim oUidParam As DbParameter = NewDbParameter("user_id", DbType.Int32, iEmpID, -1)

        ' From here the key points at the blank face. Any path that does not add the user's own
        ' picture returns the blank face index. If the blank face was never added, IndexOfKey
        ' returns -1.
        sKey = "Blank Face"

        Try
            If Not bSharingConnection Then
                ' We did not receive a DB connection, create a new connection
                conn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
                conn.Open()
            End If

            cmdThumb = NewDbCommand(sThumbQuery, conn)
            cmdThumb.Parameters.Add(oUidParam)
            ' The command joins the caller's transaction when one is given, so the read runs
            ' inside it.
            If trans IsNot Nothing Then cmdThumb.Transaction = trans
            dr = cmdThumb.ExecuteReader()

            If dr.HasRows Then
                ' the above query returns one column and one row (the thumbnail column for the matching user id)
                While dr.Read()
                    Dim binary() As Byte = dr("thumbnail")

                    ' An empty blob is treated like a missing picture. The blank face is added
                    ' only once.
                    If binary.Length = 0 Then
                        ' No picture for this user so add a blank face pic to the image list and return the INDEX of the item with name "Blank Face"
                        If (ils.Images.ContainsKey("Blank Face")) Then
                            ' Blank Face is already in the Image list -- do not add again
                            Exit While
                        End If
                        ils.Images.Add("Blank Face", My.Resources.blank_face)
                        Exit While
                    End If

                    Dim stream As New System.IO.MemoryStream(binary)
                    Dim bm As New Bitmap(stream)
                    sKey = iEmpID.ToString
                    If Not ils.Images.ContainsKey(sKey) Then
                        ' add the image to our image list
                        Dim p As New Point ' Image upper-left


                        ' here we make 3 efforts to make the images fit in our image list

                        Dim horizontalRatio As Double = bm.Width / ils.ImageSize.Width
                        ' The larger ratio decides the scale so the whole picture fits the list's
                        ' image size. Example: 200x100 into 64x64 gives ratios 3.125 and 1.5625,
                        ' so the picture becomes 64x32 and is drawn at Y = 16.
                        Dim verticalRatio As Double = bm.Height / ils.ImageSize.Height

                        If (horizontalRatio > verticalRatio) Then
                            ' scale the vertical up to fill
                            iSize.Height = bm.Height / horizontalRatio
                            iSize.Width = bm.Width / horizontalRatio
                            p.Y = (ils.ImageSize.Height - iSize.Height) / 2
                        Else
                            ' scale the horizontal up to fill
                            iSize.Height = bm.Height / verticalRatio
                            iSize.Width = bm.Width / verticalRatio
                            p.X = (ils.ImageSize.Width - iSize.Width) / 2
                        End If

                        Dim bm2 As New Bitmap(bm, iSize)
                        ' The picture sits centred on a white canvas of exactly the list's size,
                        ' so every entry has the same dimensions.
                        Dim bm3 As New Bitmap(ils.ImageSize.Width, ils.ImageSize.Height)
                        Dim g3 As Graphics = Graphics.FromImage(bm3)
                        g3.FillRectangle(Brushes.White, New Rectangle(0, 0, ils.ImageSize.Width, ils.ImageSize.Height))
                        g3.DrawImage(bm2, p)
                        ils.Images.Add(iEmpID.ToString, bm3)
                        g3.Dispose()
                        bm2.Dispose()
                    End If
                    bm.Dispose()
                    stream.Dispose()
                End While
            Else
                ' No picture for this user at all so add a blank face pic to the image list and return the INDEX of the item with name "Blank Face"
                If Not (ils.Images.ContainsKey("Blank Face")) Then ils.Images.Add("Blank Face", My.Resources.blank_face)
            End If

            ' The reader is closed before the connection is closed in the Finally block.
            dr.Close()

        Catch ex As Exception

        Finally
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then dr.Close()
            ' A connection passed in by the caller is left open. Only one opened here is closed.
            If Not bSharingConnection Then
                CloseCmdAndConn(cmdThumb, conn)
            ElseIf cmdThumb IsNot Nothing Then
                cmdThumb.Dispose()
            End If
        End Try

        Return ils.Images.IndexOfKey(sKey)
    End Function

    ' this function gets the 'tiny' picture from the db and adds it to the DataGridView and the dgvImageList
    ' This is for the setupuidwatchdialog and the activity history dialog
    Public Function AddSingleRecordToGrid(ByRef dgv As DataGridView, badgeAct As ActivityData, Optional bInsertAtIndex0 As Boolean = False, Optional bUpdateGrid As Boolean = True, Optional conn As DbConnection = Nothing, Optional pic As Byte() = Nothing) As Boolean
        Try
            Dim dgvr As New DataGridViewRow
            dgvr.CreateCells(dgv)

            ' Check Watchlist status
            Dim bIsWatchList As Boolean = False
            Dim sWarning As String = ""

            ' A WARN value in full_text marks the activity as a watchlist hit.
            sWarning = ParseURL(badgeAct.full_text, "WARN")
            If sWarning <> "" Then
                bIsWatchList = True
            End If
            ' End Check Watchlist status

            ' Caluclates and adds data to the cells
            dgvr.Cells(0).Value = badgeAct.user_name
            ' Unknown badges that were denied turn yellow. Known users who were denied, or who are
            ' on the watchlist, turn orange. Unknown badges that were granted keep the default
            ' colour.
            If dgvr.Cells(0).Value = "" OrElse dgvr.Cells(0).Value = "Unknown User" Then
                Dim sUnknownUser As String = "Unknown Badge: " & badgeAct.badge_no
                dgvr.Cells(0).Value = sUnknownUser
                If badgeAct.entry_granted = False Then
                    For Each c As DataGridViewCell In dgvr.Cells
                        c.Style.BackColor = Color.Yellow
                    Next
                End If
            ElseIf badgeAct.entry_granted = False OrElse bIsWatchList Then
                ' user recognized but not granted - Watchlist
                For Each c As DataGridViewCell In dgvr.Cells
                    c.Style.BackColor = Color.Orange
                Next
            End If
            ' The picture is looked up only while column 1 is shown, which avoids database reads
            ' for a hidden column.
            If dgv.Columns(1).Visible Then
                If pic Is Nothing Then
                    Dim sPicID As String = GetFieldFromID(badgeAct.user_id, "users", "picture_id", "", conn, Nothing, "id", "", True)
                    If sPicID <> "" Then
                        Dim dr As DataRow = Nothing
                        ' here we will use CAST(Picture as BLOB) to avoid byte incompatibility between sqlite and mysql  
                        If g_iConnType = DB_TYPES.SQLITE Then
                            dr = GetRowFromID(sPicID, "pictures", "CAST(tiny as BLOB) as tiny", conn)
                        Else
                            dr = GetRowFromID(sPicID, "pictures", "*", conn)
                        End If

                        If Not dr Is Nothing Then
                            If Not dr("tiny") Is DBNull.Value Then
                                ' the tiny image from the DB, made an Image for the cell
                                dgvr.Cells(1).Value = ByteArrayToImage(dr("tiny"))
                            Else
                                dgvr.Cells(1).Value = My.Resources.small_blank_face

                            End If
                        Else
                            dgvr.Cells(1).Value = My.Resources.small_blank_face
                        End If
                    Else
                        dgvr.Cells(1).Value = My.Resources.small_blank_face
                    End If
                Else
                    ' A caller that supplies the picture bytes skips the database lookup.
                    dgvr.Cells(1).Value = ByteArrayToImage(pic) ' the image cell takes an Image, not the raw bytes
                End If

            End If

            ' date/time
            dgvr.Cells(2).Value = badgeAct.timestamp.ToLocalTime.ToString(g_Settings.TimestampDisplayFormat, CultureInfo.InvariantCulture)

            ' zone in / zone out
            If TypeOf badgeAct Is ReaderActivityData Then
                ' Reader login rows have no zones. A null logged_out_at means a login.
                If DirectCast(badgeAct, ReaderActivityData).logged_out_at Is Nothing Then
                    dgvr.Cells(3).Value = "Login"
                    dgvr.Cells(4).Value = ""
                Else

                    dgvr.Cells(3).Value = "Logout"
                    dgvr.Cells(4).Value = ""
                End If
            Else
                dgvr.Cells(3).Value = badgeAct.zone_start_name
                dgvr.Cells(4).Value = badgeAct.zone_end_name
            End If

            dgvr.Cells(5).Value = badgeAct.door_name
            dgvr.Cells(6).Value = badgeAct.reader_name

            ' Column 7 holds the notes for a denied entry, the warning for a watchlist hit, and
            ' True otherwise.
            If badgeAct.entry_granted = False Then
                dgvr.Cells(7).Value = badgeAct.notes
            Else
                If bIsWatchList Then
                    dgvr.Cells(7).Value = "Warning: " & sWarning
                Else
                    dgvr.Cells(7).Value = True
                End If
            End If
            If bInsertAtIndex0 Then
                dgv.Rows.Insert(0, dgvr)
            Else
                dgv.Rows.Add(dgvr)
            End If
            If bUpdateGrid Then dgv.Update()
            dgvr = Nothing
            Return True
        Catch ex As Exception
            MsgBox("Failed to retrieve activity history from database: " & ex.Message)
            Return False
        End Try
    End Function

    Public Function IsFirstMusterActivityForSite(iMusterSiteID As Integer, conn As DbConnection, trans As DbTransaction) As Boolean
        Dim bResult As Boolean = False
        Dim sErrMsg As String = ""
        Dim sWhere As String = ""
        ' A site id of 0 or less checks open activities across all sites.
        If iMusterSiteID > 0 Then sWhere = " AND muster_site_id =" & iMusterSiteID
        ' LIMIT 2 is enough to tell exactly one open activity from several. True only when exactly
        ' one matches.
        Dim dt As DataTable = GetDataTableBySQL("SELECT id FROM muster_activities WHERE muster_id IS NULL AND deleted_at IS NULL " & sWhere & " LIMIT 2 ", conn, trans, sErrMsg)
        If dt IsNot Nothing AndAlso dt.Rows.Count = 1 Then bResult = True
        Return bResult
    End Function

    ' Sets all of this site's readers to set the muster_started flag to "started"
    Public Function FlagReadersMusterStart(iMusterSiteID As Integer, conn As DbConnection, trans As DbTransaction) As Boolean
        Dim sErrMsg As String = ""
        ' Only readers with switch_to_muster set, and whose profile belongs to this mustering
        ' group, are flagged.
        Dim sWhere As String = "WHERE switch_to_muster <> 0 AND 
                            profile_id IN(SELECT id FROM reader_profiles WHERE mustering_group_id=" & iMusterSiteID & ")"


        'Set reader.muster_started = 1 So that Client and Reader can sync Muster State properly
        'Prepare Fields and Values to be updated
        Dim lstFields As New List(Of String)
        Dim lstValues As New List(Of Object)

        lstFields.Add("muster_started")
        lstValues.Add(1)


        Return UpdateRecord(lstFields, lstValues, "readers", g_sConn, sWhere, -1, conn, trans, sErrMsg, False)
    End Function


    Public Function GetFilteredActWhereStatement(lstZoneIDs As List(Of Integer), sFilterText As String) As String
        Dim sWhere As String = ""
        Dim sIDs As String
        ' An empty or null list, or one containing -1, means all inside zones.
        If lstZoneIDs Is Nothing OrElse lstZoneIDs.Count = 0 OrElse lstZoneIDs.Contains(-1) Then
            sWhere = "users.deleted_at IS NULL AND zones.zone_outside = 0"
        Else
            sIDs = ""
            For Each id As Integer In lstZoneIDs
                sIDs &= id & ","
            Next
            sIDs = sIDs.TrimEnd(",")
            sWhere = "users.deleted_at Is NULL And user_occupancy.current_zone_id IN  (" & sIDs & ")"
        End If

        ' Quotes are doubled so the text stays inside the SQL string literal.
        If sFilterText IsNot Nothing Then sFilterText = sFilterText.Replace("'", "''")
        ' Skipped for blank text. The full name and the company and zone names match anywhere,
        ' while the last and first names match only as a prefix. The surrounding query must join
        ' users, zones, companies and user_occupancy.
        If Not String.IsNullOrWhiteSpace(sFilterText) Then sWhere &= " And ((first_name + ' ' + last_name) LIKE '%" & sFilterText & "%' OR last_name Like '" & sFilterText & "%' OR first_name Like '" & sFilterText & "%' OR companies.name Like '%" & sFilterText & "%' OR zones.name Like '%" & sFilterText & "%') "
        Return sWhere
    End Function

    ''' <summary>
    ''' The caller's query must define the aliases c, door, reader, z1 and end_zone.
    ''' </summary>
    Public Function GetActivitySQLFilterText(sFilterText As String) As Object
        If sFilterText IsNot Nothing Then sFilterText = sFilterText.Replace("'", "''")
        ' MySQL needs CONCAT. The other branch uses || concatenation. Both branches also match
        ' "first_name last_name" without the middle initial.
        If g_iConnType = DB_TYPES.MYSQL Then
            ' MySQL also treats backslash as an escape character inside string literals, so it is
            ' doubled too.
            If sFilterText IsNot Nothing Then sFilterText = sFilterText.Replace("\", "\\")
            Return "((CONCAT(first_name, if(mi='' or mi IS NULL,' ', CONCAT(' ', mi, ' ')),last_name)) LIKE '%" & sFilterText & "%' OR (CONCAT(first_name,' ',last_name)) LIKE '%" & sFilterText & "%' OR last_name Like '%" & sFilterText & "%' OR c.name Like '%" & sFilterText & "%' OR  door.name Like '%" & sFilterText & "%' OR reader.name Like '%" & sFilterText & "%' OR z1.name Like '%" & sFilterText & "%' OR end_zone.name Like '%" & sFilterText & "%') "
        Else
            Return "((first_name || CASE WHEN (IFNULL(mi,'')='') THEN ' ' ELSE (' ' || mi || ' ') END || last_name) LIKE '%" & sFilterText & "%' OR ((first_name || ' ' || last_name)) LIKE '%" & sFilterText & "%' OR last_name Like '%" & sFilterText & "%' OR c.name Like '%" & sFilterText & "%' OR  door.name Like '%" & sFilterText & "%' OR reader.name Like '%" & sFilterText & "%' OR z1.name Like '%" & sFilterText & "%' OR end_zone.name Like '%" & sFilterText & "%') "
        End If

    End Function
#End Region


End Module
