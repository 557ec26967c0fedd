' Generates badge numbers, counts zone occupancy, reads single rows and pages of rows, caches user
' thumbnails in an ImageList, adds activity rows to a grid, supports mustering, and builds filter
' text for activity queries. Nearly every function builds SQL text from its arguments and the
' shared settings (g_Settings, g_iConnType, g_sConn) and runs it through the shared query helpers.
' A caller may pass an open connection and transaction to keep the work inside its own unit of
' work. GetRowFromID and FillImageListFromDB open a connection from g_sConn when given none, and
' they close only the connection they opened. AddSingleRecordToGrid uses GetRowFromID to load a
' user's small picture when the grid's picture column is visible.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports System.Drawing
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Utilities

Partial Module modXpressEntry

    ''' <summary>
    ''' Picks a random integer badge number not used by any non-deleted badge, drawn from
    ''' AutoGenerateMin up to but not including AutoGenerateMax. Returns "" when the query reports
    ''' an error or when no unused number is left.
    ''' </summary>
    Public Function AutoGenerateBadgeDecimal(conn As DbConnection, trans As DbTransaction) As String
        Dim sNewBadgeNo As String = ""
        Dim alCurrentBadgeNos As New List(Of Integer)
        Dim sErr As String = ""

        ' The range is interpolated from settings, and BETWEEN includes both ends, so a badge
        ' equal to AutoGenerateMax is loaded even though it can never be drawn.
        Dim dt As DataTable = GetDataTableBySQL("SELECT * FROM (SELECT CAST(badge_no AS INTEGER) as badge_no FROM badges WHERE badge_no Is NOT NULL And deleted_at Is NULL) a WHERE badge_no BETWEEN " & g_Settings.AutoGenerateMin & " AND " & g_Settings.AutoGenerateMax, conn, trans, sErr)
        ' An error from the helper comes back in sErr rather than as an exception, so the caller
        ' only sees an empty string.
        If sErr <> "" Then Return sNewBadgeNo
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            For Each row As DataRow In dt.Rows
                Dim iBadgeNo As Integer = -1
                'getDatatable already filtered out non-numeric
                Integer.TryParse(NullToString(row("badge_no"), ""), iBadgeNo)
                If iBadgeNo > -1 Then
                    alCurrentBadgeNos.Add(iBadgeNo)
                End If
            Next
        End If

        ' iTop is at least AutoGenerateMin + 1, so the capacity iTop - AutoGenerateMin is never
        ' below one. With Min 100 and Max 100, iTop is 101 and the only slot is 100.
        Dim iTop As Integer = Math.Max(g_Settings.AutoGenerateMax, g_Settings.AutoGenerateMin + 1)
        ' Only distinct used numbers below iTop count toward capacity. With Min 1 and Max 5 there
        ' are four slots (1 to 4), and if 1, 2, 3 and 4 are all taken the function returns "" even
        ' when 5 is free.
        If alCurrentBadgeNos.Distinct().Count(Function(x) x < iTop) >= iTop - g_Settings.AutoGenerateMin Then Return sNewBadgeNo
        Dim iNewBadgeNo As Integer = -1
        Dim generator As New Random()
        While iNewBadgeNo < 0
            ' Random.Next excludes its upper bound, so AutoGenerateMax itself is never drawn. A
            ' range with no unused number was turned away above, since the loop only exits once
            ' it draws one.
            iNewBadgeNo = generator.Next(g_Settings.AutoGenerateMin, g_Settings.AutoGenerateMax)
            If Not alCurrentBadgeNos.Contains(iNewBadgeNo) Then
                ' The Integer is converted implicitly to its decimal string.
                sNewBadgeNo = iNewBadgeNo
            Else
                iNewBadgeNo = -1
            End If
        End While

        Return sNewBadgeNo
    End Function

    ''' <summary>
    ''' Takes the highest badge by integer value and adds one to its first run of digits, keeping
    ''' any text before and after that run and the run's width. Returns "" when no badge exists or
    ''' the value has no digits.
    ''' </summary>
    Public Function GetNextAutoIncrementBadgeNo(conn As DbConnection, trans As DbTransaction) As String
        Dim sNewBadgeNo As String = ""
        Dim drc As DataRowCollection = Nothing
        If g_iConnType = DB_TYPES.SQLSERVER Then
            drc = GetDataRowsBySQL("SELECT CAST(badge_no AS INTEGER) as badge_no from badges where (ISNUMERIC(badge_no) = 1) AND badge_no Is Not NULL And deleted_at Is null order by CAST(badge_no AS INTEGER) DESC LIMIT 1", conn, trans, "", -1)
        Else
            'get most recent sort as string of digits
            drc = GetDataRowsBySQL("SELECT CAST(badge_no AS INTEGER) as badge_no from badges where badge_no Is Not NULL And deleted_at Is null order by CAST(badge_no AS INTEGER) DESC LIMIT 1", conn, trans, "", -1)
        End If

        ' When the first query yields no row collection, the plain string-sorted query is used,
        ' and its raw text can carry a prefix or suffix around the digits.
        If drc Is Nothing Then drc = GetDataRowsBySQL("SELECT badge_no from badges where deleted_at Is null order by badge_no DESC LIMIT 1", conn, trans, "", -1)


        If drc IsNot Nothing AndAlso drc.Count > 0 Then
            ' Any input containing a digit matches from position 0, because the leading \D* covers
            ' everything before the first digit. That lets group offsets double as offsets into
            ' m.Value. Example: "AB0099X" gives prefix "AB", digits "0099" and postfix "X".
            Dim s As String = "^(?:\D*)(\d+)(?:\D*)"
            Dim m As Match = Regex.Match(drc(0)("badge_no"), s)

            ' A value with no digit gives an empty match, so the user is shown a message and no
            ' number is produced.
            If m.Length = 0 Then
                MsgBox(GetLocalizedResource("modXpressEntry_1927_Error_One_of_your_badge_numbers_cant_be_matched_for_next_badge_number__Please_contact_supportralvariacom"))
                Return ""
            End If

            Dim prefix As String = m.Value.Substring(0, m.Groups(1).Index)
            ' The postfix is whatever follows the digit group inside the match. For "AB0099X", the
            ' group starts at 2 with length 4, so Substring(6, 1) is "X".
            Dim postfix As String = m.Value.Substring(m.Groups(1).Length + m.Groups(1).Index, m.Value.Length - m.Groups(1).Length - m.Groups(1).Index)

            'increment portion
            Dim iNumber As Double = CDbl(m.Groups(1).Value)
            ' The original digit count is kept so padding can restore it. "0099" becomes 100 and
            ' then "0100", while "999" grows to "1000" with no padding.
            Dim iLen As Integer = m.Groups(1).Length
            Dim sNewNumber As String = CStr(iNumber + 1)
            'add back any lost leading zeros
            If sNewNumber.Length < iLen Then
                For i = 0 To iLen - sNewNumber.Length - 1
                    sNewNumber = "0" & sNewNumber
                Next
            End If
            ' Continuing the example, the result is "AB0100X".
            sNewBadgeNo = prefix + sNewNumber + postfix
        End If

        Return sNewBadgeNo
    End Function

    ''' <summary>
    ''' Counts occupancy rows whose current zone is an inside zone (zone_outside = 0), skipping
    ''' deleted zones, users and occupancy rows. A negative iZoneID counts across all inside zones;
    ''' zero or higher restricts the count to that zone.
    ''' </summary>
    Public Function GetZoneOccupancy(iZoneID As Integer, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Integer
        Dim iOccupancy As Integer = 0
        Dim sSQL = "SELECT COUNT(user_occupancy.id) as count from zones INNER JOIN user_occupancy on user_occupancy.current_zone_id = zones.id
                                                                      INNER JOIN users on users.id=user_occupancy.id
                                                                      where zone_outside =0  AND zones.deleted_at IS NULL AND user_occupancy.deleted_at IS NULL AND 
                                                                        users.deleted_at IS NULL"

        If iZoneID >= 0 Then sSQL &= " AND zones.id = " & iZoneID

        Dim erc As DataRowCollection = GetDataRowsBySQL(sSQL, conn, trans, "", -1)
        If erc IsNot Nothing AndAlso erc.Count > 0 Then
            ' Stays 0 when no row comes back; the -1 is the fallback handed to NullToInteger for a
            ' null count.
            iOccupancy = NullToInteger(erc(0)("count"), -1)
        End If

        Return iOccupancy
    End Function

    ''' <summary>
    ''' Returns the first row of sTable whose id equals lID, limited to sFields, or Nothing when
    ''' there is no match or an error occurs. Errors are shown in a message box instead of being
    ''' thrown.
    ''' </summary>
    Public Function GetRowFromID(lID As Integer, sTable As String, Optional sFields As String = "*", Optional conn As DbConnection = Nothing) As DataRow
        Dim dt As New DataTable
        ' bConn records whether the caller owns the connection. Only a connection opened here is
        ' closed and disposed in Finally, so a caller's connection stays open.
        Dim bConn As Boolean = conn IsNot Nothing
        Try
            Dim sSQL As String = "Select " & sFields & " FROM " & sTable & " WHERE id =" & lID

            If Not bConn Then
                conn = NewDBConnection(g_sConn, -1)
                conn.Open()
            End If


            ' No transaction is attached to this adapter; the function has no transaction
            ' parameter.
            Dim da As DbDataAdapter = NewDbDataAdapter(sSQL, conn)
            da.Fill(dt)

            If dt.Rows.Count > 0 Then
                Return dt.Rows(0)
            End If

        Catch ex As Exception
            MsgBox("Error accessing database: " & ex.Message)
        Finally
            If Not bConn Then
                If conn IsNot Nothing AndAlso conn.State = ConnectionState.Open Then conn.Close()
                If conn IsNot Nothing Then conn.Dispose()
            End If
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Returns one page of rows as a DataSet. sWhere may be given with or without its leading
    ''' WHERE, so "id=5" becomes "WHERE id=5". An empty sFields selects all columns.
    ''' </summary>
    Public Function GetPaginatedDataSet(sTable As String, sFields As String, sWhere As String, sOrderBy As String, iLimit As Integer, iOffset As Integer, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As DataSet

        Dim sErr As String = ""
        Dim sSQL As String = ""
        Dim sSQL2 As String = ""
        Dim sLimit As String = ""
        Dim sOffset As String = ""

        If sFields = "" Then sFields = "*"

        ' The check trims and lowercases only for the test; the original text is kept.
        If sWhere <> "" AndAlso Not sWhere.Trim.ToLower.StartsWith("where") Then sWhere = "WHERE " & sWhere

        If iLimit > 0 Then sLimit = "LIMIT " & iLimit

        If iOffset > 0 Then sOffset = "OFFSET " & iOffset

        ' With no ordering given, users sort by last then first name, and every other table sorts
        ' by name, so that table needs a name column.
        If String.IsNullOrEmpty(sOrderBy) Then
            If sTable = "users" Then
                sOrderBy = "last_name ASC, first_name ASC"
            Else
                sOrderBy = "name"
            End If
        End If
        If sOrderBy <> "" Then
            sOrderBy = "ORDER BY " & sOrderBy
        End If

        ' A passed connection's concrete type decides the SQL dialect, overriding the global
        ' connection type, so a SQLite connection gets LIMIT/OFFSET even when the global type is
        ' SQL Server.
        Dim iConnType As DB_TYPES = g_iConnType
        If conn IsNot Nothing Then
            If TypeOf conn Is SQLiteConnection Then
                iConnType = DB_TYPES.SQLITE
            ElseIf TypeOf conn Is SqlConnection Then
                iConnType = DB_TYPES.SQLSERVER
            End If
        End If

        If sOffset <> "" AndAlso iConnType = DB_TYPES.SQLSERVER Then
            If String.IsNullOrEmpty(sOrderBy) Then
                sOrderBy = "ORDER BY name ASC"
            End If
            ' ROW_NUMBER starts at 1 and BETWEEN includes both ends. Offset 20 with limit 10
            ' selects rowNo 21 through 30.
            sSQL = ";WITH results AS(SELECT rowNo=ROW_NUMBER() OVER(" & sOrderBy & ")," & sFields & " FROM " & sTable & " " & sWhere &
                    ") SELECT * from results WHERE rowNo BETWEEN " & iOffset + 1 & " AND " & iOffset + iLimit
        Else
            ' Empty limit or offset parts leave only extra spaces in the text. With limit 10 and
            ' no offset this ends in "LIMIT 10".
            sSQL = "SELECT " & sFields & " FROM  " & sTable & " " & sWhere & " " & sOrderBy & " " & sLimit & " " & sOffset
        End If

        Return GetDataSetBySQL(sSQL, conn, trans, sErr)
    End Function
    'Returns the index of the image if exist or adds image to an ImageList and returns it's index.
    Public Function FillImageListFromDB(iEmpID As Integer, ils As ImageList, conn As DbConnection, trans As DbTransaction) As Integer
        Dim bConn As Boolean = conn IsNot Nothing
        Dim r As DbDataReader = Nothing
        Dim sThumbnailSQL As String

        ' The SQLite query casts the thumbnail to BLOB so the reader yields a byte array for the
        ' conversion below.
        If g_iConnType = DB_TYPES.SQLITE Then
            sThumbnailSQL = "SELECT CAST(pictures.thumbnail as BLOB) as thumbnail  FROM users left join pictures on users.picture_id = pictures.id WHERE users.id=@user_id AND thumbnail IS NOT NULL"
        Else
            sThumbnailSQL = "SELECT pictures.thumbnail as thumbnail FROM users left join pictures on users.picture_id = pictures.id WHERE users.id=@user_id AND thumbnail IS NOT NULL"
        End If
        Dim sKey As String = iEmpID.ToString
        Dim cmd As DbCommand = Nothing
        If ils.Images.ContainsKey(sKey) Then Return ils.Images.IndexOfKey(sKey)

        Dim p As DbParameter = NewDbParameter("user_id", DbType.Int32, iEmpID, -1)
        ' The key falls back to the blank face until a thumbnail is actually added. A failure or
        ' an empty result therefore returns the blank face's index, or -1 if that image was never
        ' added.
        sKey = "Blank Face"

        Try
            If Not bConn Then
                conn = NewDBConnection(g_sConn, -1)
                conn.Open()
            End If

            cmd = NewDbCommand(sThumbnailSQL, conn)
            cmd.Parameters.Add(p)
            If trans IsNot Nothing Then
                cmd.Transaction = trans
            End If

            r = cmd.ExecuteReader

            If r.HasRows Then
                While r.Read
                    Dim ba As Byte() = r("thumbnail")
                    ' An empty blob ends reading with the blank face in place, and sKey stays
                    ' "Blank Face".
                    If ba.Length = 0 Then
                        If (ils.Images.ContainsKey("Blank Face")) Then
                            Exit While
                        Else
                            ils.Images.Add("Blank Face", My.Resources.blank_face)
                            Exit While
                        End If
                    End If
                    Dim ms As New System.IO.MemoryStream(ba)
                    Dim resized As Image
                    Dim thumb As New Bitmap(ms)
                    Dim dims As New Size

                    sKey = iEmpID.ToString
                    If Not ils.Images.ContainsKey(sKey) Then
                        Dim resizedImgPosition As New Point()
                        ' Each ratio compares the source size to the list's image size. Dividing
                        ' both sides by the larger ratio fits the picture inside while keeping its
                        ' shape.
                        Dim newAspect As Double = thumb.Width / ils.ImageSize.Width
                        Dim newAspect2 As Double = thumb.Height / ils.ImageSize.Height
                        'it trys to resize by whichever aspect is greatest
                        If newAspect > newAspect2 Then
                            dims.Height = thumb.Height / newAspect
                            dims.Width = thumb.Width / newAspect
                            ' Example: a list size of 48x48 and a 96x64 thumbnail give ratios 2
                            ' and 1.33. The picture becomes 48x32 and is moved down (48-32)/2 = 8
                            ' pixels.
                            resizedImgPosition.Y = (ils.ImageSize.Height - dims.Height) / 2
                        Else
                            dims.Height = thumb.Height / newAspect2
                            dims.Width = thumb.Width / newAspect2
                            resizedImgPosition.X = (ils.ImageSize.Width - dims.Width) / 2
                        End If
                        resized = New Bitmap(thumb, dims)
                        Dim thumb2 As Bitmap
                        thumb2 = New Bitmap(ils.ImageSize.Width, ils.ImageSize.Height)

                        Dim g As Graphics = Graphics.FromImage(thumb2)
                        ' The canvas is painted white first, so the bands left by letterboxing are
                        ' white.
                        g.FillRectangle(Brushes.White, New Rectangle(0, 0, ils.ImageSize.Width, ils.ImageSize.Height))
                        g.DrawImage(resized, resizedImgPosition)

                        ils.Images.Add(iEmpID.ToString, thumb2)
                        g.Dispose()
                        resized.Dispose()
                    End If
                    thumb.Dispose()
                    ms.Dispose()
                End While
            Else
                If Not (ils.Images.ContainsKey("Blank Face")) Then
                    ils.Images.Add("Blank Face", My.Resources.blank_face)
                End If
            End If
            r.Close()

        Catch ex As Exception
        Finally
            If r IsNot Nothing AndAlso Not r.IsClosed Then r.Close()
            If Not bConn Then
                ' A connection opened here is closed through CloseCmdAndConn; with a caller's
                ' connection only the command is disposed.
                CloseCmdAndConn(cmd, conn)
            ElseIf cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return ils.Images.IndexOfKey(sKey)
    End Function

    ''' <summary>
    ''' Adds one activity as a grid row. Column 0 is the name, 1 the picture, 2 the local time, 3
    ''' and 4 the zones or the login state, 5 the door, 6 the reader and 7 the result. Returns False
    ''' after showing a message when anything throws.
    ''' </summary>
    Public Function AddSingleRecordToGrid(ByRef dgv As DataGridView, badgeAct As ActivityData, Optional bInsertAtIndex0 As Boolean = False,
                                          Optional bUpdateGrid As Boolean = True, Optional conn As DbConnection = Nothing, Optional pic As Byte() = Nothing) As Boolean
        Try
            Dim dgRow As New DataGridViewRow
            dgRow.CreateCells(dgv)

            Dim bWarn As Boolean = False
            Dim sWarn As String = ""
            ' A non-empty WARN value parsed from full_text marks a granted entry as a warning.
            sWarn = ParseURL(badgeAct.full_text, "WARN")
            If Not String.IsNullOrEmpty(sWarn) Then
                bWarn = True
            End If

            dgRow.Cells(0).Value = badgeAct.user_name
            ' An empty name or the "Unknown User" label is replaced with the badge number. Such a
            ' row turns yellow only when entry was denied, while known users turn orange when
            ' denied or warned.
            If dgRow.Cells(0).Value = "" OrElse dgRow.Cells(0).Value = "Unknown User" Then
                Dim sName As String = "Unknown Badge: " & badgeAct.badge_no
                dgRow.Cells(0).Value = sName

                If Not badgeAct.entry_granted Then
                    For Each c As DataGridViewCell In dgRow.Cells
                        c.Style.BackColor = Color.Yellow
                    Next
                End If
            Else
                If Not badgeAct.entry_granted OrElse bWarn Then
                    For Each c As DataGridViewCell In dgRow.Cells
                        c.Style.BackColor = Color.Orange
                    Next
                End If
            End If

            ' The picture lookup runs only when column 1 is visible, and bytes passed in pic skip
            ' it. The lookup goes from the user's picture_id to the tiny column, with the small
            ' blank face as the fallback.
            If dgv.Columns.Item(1).Visible Then
                If pic IsNot Nothing Then
                    dgRow.Cells(1).Value = pic
                Else
                    Dim drPic As DataRow = Nothing
                    Dim sThumbnailID As String = GetFieldFromID(badgeAct.user_id, "users", "picture_id", "", conn, Nothing, "id", "", True)
                    If sThumbnailID <> "" Then
                        If g_iConnType = DB_TYPES.SQLITE Then
                            drPic = GetRowFromID(CInt(sThumbnailID), "pictures", "CAST(tiny as BLOB) as tiny", conn)
                        Else
                            drPic = GetRowFromID(CInt(sThumbnailID), "pictures", "*", conn)
                        End If
                    End If
                    If drPic IsNot Nothing AndAlso drPic("tiny") IsNot DBNull.Value Then
                        dgRow.Cells(1).Value = drPic("tiny")
                    Else
                        dgRow.Cells(1).Value = My.Resources.small_blank_face
                    End If
                End If

            End If

            ' Stored times are converted to local time and formatted with the invariant culture,
            ' so the display format setting alone decides the text.
            dgRow.Cells(2).Value = badgeAct.timestamp.ToLocalTime.ToString(g_Settings.TimestampDisplayFormat, CultureInfo.InvariantCulture)

            ' Reader activity has no zones; columns 3 and 4 show Login until logged_out_at has a
            ' value.
            If TypeOf (badgeAct) Is ReaderActivityData Then
                If Not CType(badgeAct, ReaderActivityData).logged_out_at.HasValue Then
                    dgRow.Cells(3).Value = "Login"
                    dgRow.Cells(4).Value = ""
                Else
                    dgRow.Cells(3).Value = "Logout"
                    dgRow.Cells(4).Value = ""
                End If
            Else
                dgRow.Cells(3).Value = badgeAct.zone_start_name
                dgRow.Cells(4).Value = badgeAct.zone_end_name
            End If

            dgRow.Cells(5).Value = badgeAct.door_name
            dgRow.Cells(6).Value = badgeAct.reader_name
            ' A denial shows the notes, a warning shows its text, and a normal grant stores the
            ' Boolean True.
            If Not badgeAct.entry_granted Then
                dgRow.Cells(7).Value = badgeAct.notes
            Else
                If bWarn Then
                    dgRow.Cells(7).Value = "Warning: " & sWarn
                Else
                    dgRow.Cells(7).Value = True
                End If

            End If
            ' Inserting at index 0 puts the newest activity at the top.
            If bInsertAtIndex0 Then
                dgv.Rows.Insert(0, dgRow)

            Else
                dgv.Rows.Add(dgRow)
            End If
            If bUpdateGrid Then
                dgv.Update()
            End If
            dgRow = Nothing
            Return True
        Catch ex As Exception
            MsgBox("Failed to retrieve activity history from database: " & ex.Message)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' True only when exactly one open muster activity exists, meaning muster_id is null and the
    ''' row is not deleted. A site id of 0 or less checks all sites. LIMIT 2 is enough to tell one
    ''' row from several, so zero or two or more rows give False.
    ''' </summary>
    Public Function IsFirstMusterActivityForSite(iMusterSiteID As Integer, conn As DbConnection, trans As DbTransaction) As Boolean
        Dim bFirstActForSite As Boolean = False
        Dim sErr As String = ""
        Dim sExtraWhere = ""

        If iMusterSiteID > 0 Then
            sExtraWhere = " AND muster_site_id =" & iMusterSiteID
        End If
        Dim dt As DataTable = GetDataTableBySQL("SELECT id FROM muster_activities WHERE muster_id IS NULL AND deleted_at IS NULL " & sExtraWhere & " LIMIT 2 ", conn, trans, sErr)

        If dt IsNot Nothing AndAlso dt.Rows.Count = 1 Then
            bFirstActForSite = True
        End If
        Return bFirstActForSite
    End Function
    ''' <summary>
    ''' Sets muster_started to 1 on every reader with switch_to_muster set whose profile belongs to
    ''' the given mustering group. Returns UpdateRecord's result.
    ''' </summary>
    Public Function FlagReadersMusterStart(iMusterSiteID As Integer, conn As DbConnection, trans As DbTransaction) As Boolean
        Dim sErr As String = ""
        Dim sWhere As String = "WHERE switch_to_muster <> 0 AND 
                            profile_id IN(SELECT id FROM reader_profiles WHERE mustering_group_id=" & iMusterSiteID & ")"

        Dim sCols As New List(Of String)
        Dim sVals As New List(Of Object)

        sCols.Add("muster_started")
        sVals.Add(1)

        Return UpdateRecord(sCols, sVals, "readers", g_sConn, sWhere, -1, conn, trans, sErr, False)
    End Function
    ''' <summary>
    ''' Builds WHERE conditions without the WHERE keyword. A missing or empty list, or one
    ''' containing -1, means all inside zones; otherwise the listed zones are matched by current
    ''' zone.
    ''' </summary>
    Public Function GetFilteredActWhereStatement(lstZoneIDs As List(Of Integer), sFilterText As String) As String

        Dim sWhere As String = ""
        Dim sZoneOcc As String

        If lstZoneIDs Is Nothing OrElse lstZoneIDs.Count = 0 OrElse lstZoneIDs.Contains(-1) Then
            sWhere = "users.deleted_at IS NULL AND zones.zone_outside = 0"
        Else
            sZoneOcc = ""
            For Each iZoneID As Integer In lstZoneIDs
                ' Example: zones 3 and 7 produce "3,7," and then "3,7" once the trailing comma is
                ' trimmed.
                sZoneOcc &= iZoneID & ","
            Next

            sZoneOcc = sZoneOcc.TrimEnd(",")

            sWhere = "users.deleted_at Is NULL And user_occupancy.current_zone_id IN  (" & sZoneOcc & ")"
        End If
        If Not String.IsNullOrWhiteSpace(sFilterText) Then
            Dim sSafeFilter As String = sFilterText.Replace("'", "''")
            ' Single quotes are doubled so "O'Brien" stays inside the literal. Names match by full
            ' name or by prefix, and company and zone names match anywhere. The full name is
            ' joined with +.
            sWhere &= " And ((first_name + ' ' + last_name) LIKE '%" & sSafeFilter & "%' OR last_name Like '" & sSafeFilter & "%' OR first_name Like '" & sSafeFilter & "%' OR companies.name Like '%" & sSafeFilter & "%' OR zones.name Like '%" & sSafeFilter & "%') "
        End If

        Return sWhere
    End Function
    ''' <summary>
    ''' Returns a parenthesised condition matching the text anywhere in the full name (with or
    ''' without middle initial), last name, company, door, reader, start zone or end zone. The query
    ''' must define the c, door, reader, z1 and end_zone aliases. Nothing is treated as an empty
    ''' string.
    ''' </summary>
    Public Function GetActivitySQLFilterText(sFilterText As String)
        Dim sSafeFilter As String = If(sFilterText, "")
        If g_iConnType = DB_TYPES.MYSQL Then
            ' MySQL also reads backslash as an escape inside string literals, so backslashes are
            ' doubled before quotes; it joins names with CONCAT.
            sSafeFilter = sSafeFilter.Replace("\", "\\").Replace("'", "''")
            Return "((CONCAT(first_name, if(mi='' or mi IS NULL,' ', CONCAT(' ', mi, ' ')),last_name)) LIKE '%" & sSafeFilter & "%' OR (CONCAT(first_name,' ',last_name)) LIKE '%" & sSafeFilter & "%' OR last_name Like '%" & sSafeFilter & "%' OR c.name Like '%" & sSafeFilter & "%' OR  door.name Like '%" & sSafeFilter & "%' OR reader.name Like '%" & sSafeFilter & "%' OR z1.name Like '%" & sSafeFilter & "%' OR end_zone.name Like '%" & sSafeFilter & "%') "
        Else
            ' Other databases join names with || and use IFNULL, so only single quotes need
            ' doubling.
            sSafeFilter = sSafeFilter.Replace("'", "''")
            Return "((first_name || CASE WHEN (IFNULL(mi,'')='') THEN ' ' ELSE (' ' || mi || ' ') END || last_name) LIKE '%" & sSafeFilter & "%' OR ((first_name || ' ' || last_name)) LIKE '%" & sSafeFilter & "%' OR last_name Like '%" & sSafeFilter & "%' OR c.name Like '%" & sSafeFilter & "%' OR  door.name Like '%" & sSafeFilter & "%' OR reader.name Like '%" & sSafeFilter & "%' OR z1.name Like '%" & sSafeFilter & "%' OR end_zone.name Like '%" & sSafeFilter & "%') "
        End If
    End Function
End Module
