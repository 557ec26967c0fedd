Imports System.Data.Common
Imports Ralvaria.DatabaseSync

''' <summary>
''' The handheld's own database (the default data a new handheld starts from): a table per list the handheld downloads
''' (the lists of GetUpdatedAtForAllTables), with the server's SQLite columns, and the versions it holds of each list.
''' </summary>
Public Module modGenericXPEHandheldDBCreation

    Private ReadOnly m_saLists() As String = ("readers,reader_profiles,roles,doors,companies,fingerprints,groups,groups_zones,users_zones,zones,users,users_last_zone," &
        "messages,muster_activities,musters,muster_sites,muster_sites_muster_to_zones,muster_sites_monitored_zones,badges,groups_users,timezones," &
        "timezone_intervals,timezones_users,groups_readers,badge_types,events,events_users,events_groups,events_companies,events_zones,event_activities," &
        "holidays,groups_holidays,timezone_dates,activity_form_fields,watch_lists,udfs,users_udfs,badge_layouts,maps,map_views,map_view_objects," &
        "map_view_summaries,reader_locations,logins,logins_ntids,client_settings,user_access_count,validation_messages,vehicles,vehicle_types,users_vehicle_types").Split(","c)
    ' The insert commands UpdateDatabaseFromCSVFile prepares, one per table and column list, until DisposeAllHHCommands.
    Private ReadOnly m_dicCommands As New Dictionary(Of String, DbCommand)

    ''' <summary>Table name -> its parenthesised column list (as modDatabaseXPE's CreateTableStatementsSQLite gives them).</summary>
    Public Function GenerateXPEHandheldDatabaseTablesSQL() As Hashtable
        modDatabaseXPE.CreateTableStatementsSQLite()
        Dim ht As New Hashtable From {
            {"versions", "(id INTEGER PRIMARY KEY, name VARCHAR(255), version VARCHAR(255))"},
            {"users_last_zone", "(id INTEGER PRIMARY KEY, zone_id INTEGER(11), current_zone_timestamp TICKS, last_seen_reader_id INTEGER(11), last_seen_timestamp TICKS, updated_at TICKS, deleted_at TICKS)"}}
        For Each sList In m_saLists
            Dim sTable As String = If(sList = "roles", "user_profiles", sList)
            If Not ht.ContainsKey(sList) AndAlso g_htTableCreateStatements.ContainsKey(sTable) Then ht(sList) = g_htTableCreateStatements(sTable)
        Next
        Return ht
    End Function

    ''' <summary>The versions by list name, and each list by the updated_at its version is compared with (not the catalog's tables, which replace theirs).</summary>
    Public Function GetHandheldIndexes() As List(Of String)
        Dim lst As New List(Of String) From {"CREATE UNIQUE INDEX IF NOT EXISTS versions_name ON versions(name)"}
        For Each de As DictionaryEntry In GenerateXPEHandheldDatabaseTablesSQL()
            If CStr(de.Value).Contains("updated_at") AndAlso Not GetCreateUsersBadgesStatements().ContainsKey(de.Key) Then lst.Add("CREATE INDEX IF NOT EXISTS " & CStr(de.Key) & "_updated_at ON " & CStr(de.Key) & "(updated_at)")
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Loads a list's CSV as the server writes it (header line of column names unless bHasHeaders is False, then the table's
    ''' columns; commas in values sent as ';', line breaks as \r\n) into the table sTable on conn, replacing rows of the same
    ''' id; empty values go in as NULL. Runs in its own transaction when bDoTransaction and none is given; lblStatus shows
    ''' the progress. The arguments after bDoTransaction, oProgress and iReaderID are passed empty by the one caller.
    ''' </summary>
    Public Function UpdateDatabaseFromCSVFile(sFilePath As String, sTable As String, bHasHeaders As Boolean, lblStatus As Label, frm As Form, oProgress As Object, iReaderID As Integer,
                                              conn As DbConnection, trans As DbTransaction, ByRef sErr As String, bDoTransaction As Boolean, o12 As Object, o13 As Object, o14 As Object, b15 As Boolean) As Boolean
        Dim saLines() As String = IO.File.ReadAllLines(sFilePath)
        If saLines.Length = 0 Then Return True
        Dim lstFields As List(Of String) = GetTableFieldsList(sTable, conn)
        Dim saHead() As String = If(bHasHeaders, saLines(0).Split(","c), lstFields.ToArray())
        ' Only the columns the table has are loaded (the catalog's users/badges/badge_types keep fewer than the server's).
        Dim aiCols() As Integer = Enumerable.Range(0, saHead.Length).Where(Function(i) lstFields.Contains(saHead(i))).ToArray()
        Dim saCols() As String = aiCols.Select(Function(i) saHead(i)).ToArray()
        Dim sKey As String = sTable & "(" & String.Join(",", saCols) & ")"
        Dim cmd As DbCommand = Nothing
        If Not m_dicCommands.TryGetValue(sKey, cmd) Then
            cmd = conn.CreateCommand()
            cmd.CommandText = "INSERT OR REPLACE INTO " & sKey & " VALUES (" & String.Join(",", saCols.Select(Function(c, i) "@p" & i)) & ")"
            For i As Integer = 0 To saCols.Length - 1
                Dim p As DbParameter = cmd.CreateParameter()
                p.ParameterName = "@p" & i
                cmd.Parameters.Add(p)
            Next
            m_dicCommands(sKey) = cmd
        End If
        Dim tr As DbTransaction = If(bDoTransaction AndAlso trans Is Nothing, conn.BeginTransaction(), trans)
        cmd.Transaction = tr
        Try
            For iLine As Integer = If(bHasHeaders, 1, 0) To saLines.Length - 1
                If saLines(iLine) = "" Then Continue For
                Dim saVals() As String = saLines(iLine).Split(","c)
                For i As Integer = 0 To saCols.Length - 1
                    Dim s As String = If(aiCols(i) < saVals.Length, saVals(aiCols(i)).Replace("\r\n", vbCrLf), "")
                    cmd.Parameters(i).Value = If(s = "", DBNull.Value, CObj(s))
                Next
                cmd.ExecuteNonQuery()
                If lblStatus IsNot Nothing AndAlso iLine Mod 500 = 0 Then
                    lblStatus.Text = sTable & ": " & iLine & " / " & (saLines.Length - 1)
                    lblStatus.Update()
                End If
            Next
            If tr IsNot trans Then tr.Commit()
            Return True
        Catch ex As Exception
            If tr IsNot trans Then tr.Rollback()
            sErr = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The default data a new handheld starts from, as the HTTP server's lists give it: each list of GetUpdatedAtForAllTables
    ''' in full as "list.csv" (BuildCSVStringFromDRArray; fingerprints by BuildFingerprintCSVString), and headers.txt with
    ''' the versions as "&amp;list=version" (read back by ParseURL).
    ''' </summary>
    Public Function GetDefaultDataZip() As Ionic.Zip.ZipFile
        Dim sErr As String = ""
        Dim dtVersions As DataTable = GetUpdatedAtForAllTables(Nothing, Nothing, sErr)
        If dtVersions Is Nothing Then Throw New Exception(sErr)
        Dim zip As New Ionic.Zip.ZipFile(), sHeaders As String = ""
        For Each sList As String In dtVersions.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).Where(Function(s) s <> "users_offset")
            sHeaders &= "&" & sList & "=" & dtVersions.Rows(0)(sList).ToString()
            If sList = "fingerprints" Then
                zip.AddEntry("fingerprints.csv", XPressEntryServicesHost.modXpressEntry.BuildFingerprintCSVString("", zip, 0, Nothing, Nothing, sErr).ToString())
                Continue For
            End If
            Dim sSQL As String = "SELECT * FROM " & sList
            If sList = "roles" Then sSQL = "SELECT * FROM user_profiles"
            If sList = "users" Then sSQL = "SELECT *, user_profile_id AS role_id FROM users"
            If sList = "users_last_zone" Then sSQL = "SELECT id, current_zone_id AS zone_id, current_zone_timestamp, last_seen_reader_id, last_seen_timestamp, updated_at, deleted_at FROM user_occupancy"
            Dim dt As DataTable = GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
            If dt Is Nothing Then Throw New Exception(sList & ": " & sErr)
            zip.AddEntry(sList & ".csv", XPressEntryServicesHost.modXpressEntry.BuildCSVStringFromDRArray(dt.Rows, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray()).ToString())
        Next
        zip.AddEntry("headers.txt", sHeaders)
        Return zip
    End Function

    Public Sub DisposeAllHHCommands()
        For Each cmd In m_dicCommands.Values
            cmd.Dispose()
        Next
        m_dicCommands.Clear()
    End Sub
End Module
