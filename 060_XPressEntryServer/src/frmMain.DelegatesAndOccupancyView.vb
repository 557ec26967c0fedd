' Declares the delegate signatures and a column enum that frmMain uses, and builds the occupancy
' view. LoadOccupancyView reads the users currently placed in the selected zone and its sub-zones,
' in a single query whose SQL matches the connection's database type. It then fills either
' lsvFilteredAct or dgvFilteredAct, depending on bListView. In both branches the rows are rebuilt
' from scratch, and a time-inside update runs once the rows are added.
Imports Ralvaria.Forms
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Controls.ListViewX
Imports XPressEntry
Imports Ralvaria.Utilities
Imports System.Data.SQLite
Imports System.Data.Common
Imports Ralvaria.RFID
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Email
Imports XPressEntryAPIServiceInterface
Imports Newtonsoft.Json
Imports XPressEntryForms
Imports XPressReports
Imports Ralvaria.ServerUtilities
Imports XPressEntryDatabaseTool
Imports Ralvaria.Models

Partial Public Class frmMain
    Inherits frmRTLBase

    Public Delegate Sub RunReportMenuDelegate()

    Public Delegate Sub PrintReportDelegate()

    Public Delegate Sub SetTabPageDelegate(ByVal iTab As Integer)

    Public Delegate Sub RunUpdateDisplayAsyncDelegate(ByVal bForceUpdate As Boolean)

    Public Delegate Sub DisplayServiceStateDelegate(oState As Integer, sErr As String)
    Public Delegate Sub AlarmUpdatedDelegate(lst As List(Of AlarmActivityData))
    Public Delegate Sub UserHistoryClickedDelegate(sUserId As String)

    Public Delegate Sub ReaderStreamDelegate(rData As ReaderData)

    Public Delegate Sub ActivityCreatedHandlerDelegate(lstInfo As List(Of ActivityData))
    Public Delegate Sub AlarmCreatedHandlerDelegate(alarmData As AlarmActivityData)
    Public Delegate Sub ReloadActivityTreeViewDelegate()
    Public Delegate Sub SettingsChangedDelegate(settings As cSettingsVariables)
    Public Delegate Sub ShowErrorMessageDelegate(smsg As String)
    Public Delegate Sub SyncStatusChangedDelegate(DMGuid As Guid, st As modXPEModelDataTypes.SyncType, bRunning As Boolean, bupdate As Boolean)
    Public Delegate Sub UserZoneChangedHandlerDelegate(lst As List(Of UserLastZoneData))

    Private Delegate Sub ZoneOccupanciesChangedDelegate()
    Private Delegate Sub RefreshZoneOccupanciesDelegate()

    ''' <summary>
    ''' The values count up from NAME = 0, so ZONE_ID is 1, ID is 2, TIMEZONE_NAME is 3 and
    ''' TIMEZONE_ID is 4.
    ''' </summary>
    Private Enum USERS_ZONES_COLS As Integer
        NAME = 0
        ZONE_ID
        ID
        TIMEZONE_NAME
        TIMEZONE_ID
    End Enum


    Private Delegate Sub ServerLogActivityDelegate(lstLM As List(Of LogEntry))


    Public Async Function LoadOccupancyView(bListView As Boolean, tnSelectedNode As TreeNode, ByVal iNodeImgIndex As Integer, ByVal sFilter As String, ByVal iLimit As Integer, ByVal conn As DbConnection) As Task
        Dim i As Integer
        Dim dtActiveOccUsers As DataTable
        Dim dref As DataRowCollection
        Dim newitm As ListViewItem
        Dim newsubitm As ListViewItem.ListViewSubItem

        ' The SQL dialect starts from the global connection type. It is replaced by the runtime
        ' type of a passed connection, so the query matches the database actually queried. A null
        ' connection, or one of any other type, keeps the global value.
        Dim tb = g_iConnType
        If conn IsNot Nothing Then
            If TypeOf conn Is SQLiteConnection Then
                tb = DB_TYPES.SQLITE
            ElseIf TypeOf conn Is SqlClient.SqlConnection Then
                tb = DB_TYPES.SQLSERVER
            End If
        End If

        Dim Zones As List(Of Integer) = New List(Of Integer)
        GetListOfSubZones(tnSelectedNode, Zones)    ' Get a list of all parent + sub zones here
        ' When neither the zone list nor the filter produces a condition, sWhere is empty and the
        ' query runs with no WHERE clause.
        Dim sWhere As String = GetFilteredActWhereStatement(Zones, sFilter)

        Dim sWhereClause As String = ""
        If Not String.IsNullOrEmpty(sWhere) Then sWhereClause = $" WHERE {sWhere} "

        Dim sLimit As String = ""
        Dim sTopRows As String = ""
        If Not String.IsNullOrEmpty(iLimit) Then
            ' SQL Server takes the row cap as TOP right after SELECT. Other databases take it as
            ' LIMIT at the end, so only one of the two strings is ever non-empty.
            If tb = DB_TYPES.SQLSERVER Then sTopRows = $" TOP {iLimit} " Else sLimit = $" LIMIT {iLimit} "
        End If

        Dim s_sql As String = ""
        ' The correlated subquery picks the badge from the user's newest badge activity that is
        ' not deleted. The INNER JOIN keeps only users with an occupancy row, while the LEFT JOINs
        ' keep users that have no zone or company. Sorting by newest zone entry means a row cap
        ' keeps the most recent arrivals.
        s_sql = "SELECT" & sTopRows & " users.id, users.id as user_id," &
                If(tb = DB_TYPES.SQLSERVER, " (select TOP 1 badge_no from badge_activities where user_id=users.id and deleted_at IS NULL order by timestamp DESC) as badge_no,", " (select badge_no from badge_activities where user_id=users.id and deleted_at IS NULL order by timestamp DESC LIMIT 1) as badge_no,") &
                    GetSQLForFullName() & " as name, current_zone_timestamp, last_seen_timestamp, zones.name as current_zone, " &
                    " companies.name as company_name  " &
                    "  from users  " &
                    "INNER JOIN user_occupancy on user_occupancy.id=users.id  " &
                    "LEFT JOIN zones on user_occupancy.current_zone_id= zones.id  " &
                    "LEFT JOIN companies on companies.id = users.company_id " &
                    sWhereClause &
                    " ORDER BY user_occupancy.current_zone_timestamp DESC " &
                        sLimit
        dtActiveOccUsers = GetDataTableBySQL(s_sql, conn, Nothing, "")

        dref = Nothing
        ' If the query returned no table, dref stays Nothing and both branches end with an empty
        ' display.
        If Not dtActiveOccUsers Is Nothing Then dref = dtActiveOccUsers.Rows

        If bListView Then
            ' load the listview version of the display:
            Try
                ' BeginUpdate stops repainting while the list is rebuilt, and the Finally block's
                ' EndUpdate resumes it even after an error.
                lsvFilteredAct.BeginUpdate()
                lsvFilteredAct.Items.Clear()
                ' The last-seen map is cleared with the items, so users who have left the zone
                ' keep no entry.
                m_LastSeenDictionary.Clear()
                Try
                    If Not dref Is Nothing Then
                        Dim iLogoIdx As Integer = 0

                        ' collect the udfs that are shown globally:
                        Dim sUdfSQL As String = "SELECT id FROM udfs WHERE show_globally <> 0 "
                        Dim dtGlobalUdfs As DataTable = GetDataTableBySQL(sUdfSQL, conn, Nothing, "")
                        Dim sGlobalUdfIds As String = ""
                        ' The comma-joined ids are only checked for emptiness further down, to
                        ' decide whether the per-user custom field query runs at all.
                        For Each rUdf As DataRow In dtGlobalUdfs.Rows
                            If Not String.IsNullOrEmpty(NullToString(rUdf.Item("id"), "")) Then
                                sGlobalUdfIds = sGlobalUdfIds & NullToString(rUdf.Item("id"), "") & ","
                            End If
                        Next

                        For i = 0 To dref.Count - 1
                            ' Rows with a null id are skipped entirely and get no item.
                            If dref(i).Item("id") IsNot DBNull.Value Then
                                iLogoIdx = FillImageListFromDB(dref(i).Item("id"), ilsFilteredAct, conn, Nothing)
                                ' Mid keeps at most the first 35 characters of the name, so a
                                ' 40-character name shows only its first 35.
                                newitm = New ListViewItem(Mid(dref(i).Item("name"), 1, 35), iLogoIdx)
                                newitm.Name = dref(i).Item("id").ToString

                                Dim lastSeenTime As DateTime = NullToDate(dref(i).Item("last_seen_timestamp"))

                                Dim newsubitmTwo As ListViewItem.ListViewSubItem

                                Dim DateAdded = NullToDate(dref(i).Item("current_zone_timestamp"))

                                newsubitm = New ListViewItem.ListViewSubItem
                                ' The tag keeps the raw entry timestamp, while the text holds the
                                ' localized, formatted and truncated display form.
                                newsubitm.Tag = DateAdded
                                newsubitm.Text = Mid(GetLocalizedResource("frmMain_4297_Entered_") & Format(DateAdded.ToLocalTime(), g_Settings.TimestampDisplayFormat), 1, 35)
                                newitm.SubItems.Add(newsubitm)
                                ' This sub-item and the ones below are added only when enabled or
                                ' non-empty. A sub-item's position therefore depends on the
                                ' setting and on which values the user has.
                                If g_Settings.DisplayTimeSinceLastSeenTimestamp Then
                                    newsubitmTwo = New ListViewItem.ListViewSubItem
                                    newsubitmTwo.Text = Mid(GetLocalizedResource("frmMain_4297_Last_Seen_") & Format(lastSeenTime.ToLocalTime(), g_Settings.TimestampDisplayFormat), 1, 35)
                                    newitm.SubItems.Add(newsubitmTwo)
                                End If

                                If NullToString(dref(i).Item("badge_no"), "") <> "" Then
                                    newitm.SubItems.Add(Mid(GetLocalizedResource("frmMain_4289_Badge__") & NullToString(dref(i).Item("badge_no"), ""), 1, 35))
                                End If
                                If NullToString(dref(i).Item("company_name"), "") <> "" Then
                                    newitm.SubItems.Add(Mid(GetLocalizedResource("frmMain_4290_Company_") & NullToString(dref(i).Item("company_name"), ""), 1, 35))
                                End If
                                If NullToString(dref(i).Item("current_zone"), "") <> "" Then
                                    newitm.SubItems.Add(Mid(g_Settings.NCZone & ": " & NullToString(dref(i).Item("current_zone"), ""), 1, 35))
                                End If

                                If Not String.IsNullOrEmpty(sGlobalUdfIds) Then
                                    Dim sSQL As String = "SELECT uu.value, udfs.name " +
                                        "FROM udfs " +
                                        "LEFT JOIN users_udfs uu ON uu.udf_id = udfs.id " +
                                        "WHERE udfs.deleted_at IS NULL AND uu.deleted_at IS NULL AND udfs.show_globally <> 0 AND uu.user_id = " & CStr(NullToInteger(dref(i).Item("id"), -1))
                                    Dim dt = GetDataTableBySQL(sSQL, conn, Nothing, "")
                                    If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                                        For Each r As DataRow In dt.Rows
                                            Dim sName As String = NullToString(r.Item("name"), "")
                                            Dim sValue As String = NullToString(r.Item("value"), "")

                                            If Not String.IsNullOrEmpty(sValue) Then
                                                ' Each custom field with a non-empty value becomes
                                                ' its own "name: value" sub-item.
                                                newitm.SubItems.Add($"{sName}: {sValue}")
                                            End If
                                        Next
                                    End If
                                End If

                                Dim iUserId As Integer = NullToInteger(dref(i).Item("id"), -1)
                                ' The item tag holds the integer user id, and the item Name holds
                                ' the same id as text.
                                newitm.Tag = iUserId
                                ' Whether the key is new or already present, the stored value ends
                                ' up as this row's last-seen time.
                                m_LastSeenDictionary.AddOrUpdate(iUserId, lastSeenTime, Function(k As Integer, olddate As DateTime) lastSeenTime)
                                lsvFilteredAct.Items.Add(newitm)
                            End If
                        Next
                    End If

                Catch ex As Exception
                    ' An error while building items is reported here, but execution still reaches
                    ' the time-inside update and EndUpdate.
                    MsgBox(GetLocalizedResource("frmMain_4318_Error_Loading_ListView_") & ex.Message)
                End Try
                ' Time-inside values are refreshed only when at least one item was loaded.
                If lsvFilteredAct.Items.Count > 0 Then UpdateUsersTimeInside_ListView(True)
            Catch vX As Exception
                If Err.Number = 52 Then
                    MsgBox(GetLocalizedResource("frmMain_3243_Database_picture_field_is_corruptImages_can_not_display_For_support_contactRalvaria_at_wwwRalvariacom"), , Nothing)
                Else
                    MsgBox(GetLocalizedResource("frmMain_3141_Error_Loading_Records_") & vX.Message & vbNewLine & GetLocalizedResource("frmMain_3142_For_support_contact_Ralvaria_at_wwwRalvariacom"), , Nothing)
                End If
            Finally
                lsvFilteredAct.EndUpdate()
            End Try
        Else
            Try
                ' load the datagridview version of the display:
                Dim lastScrollPos As Integer = dgvFilteredAct.Rows.Count
                ' The scroll position must be saved before Rows.Clear resets it.
                StoreDataGridScrollPosition(dgvFilteredAct)

                With dgvFilteredAct
                    .SuspendLayout()
                    .Rows.Clear()

                    ' Header captions are set again on every load, so changes to the naming
                    ' settings and localization take effect.
                    .Columns(0).HeaderText = g_Settings.NCUser
                    .Columns(2).HeaderText = GetLocalizedResource("frmMain_4346_Badge")
                    .Columns(3).HeaderText = GetLocalizedResource("frmMain_1274_Company")
                    .Columns(4).HeaderText = g_Settings.NCZone
                    .Columns(5).HeaderText = GetLocalizedResource("frmMain_4185_Time_Entered")
                    .Columns(6).HeaderText = GetLocalizedResource("frmMain_4351_Time_in_Zone")

                    ' Column 6 (time in zone) is shown, and columns 7 and 8 are hidden. Column 8
                    ' still carries the user id.
                    .Columns(6).Visible = True
                    .Columns(7).Visible = False
                    .Columns(8).Visible = False

                    If Not dref Is Nothing Then
                        For i = 0 To dref.Count - 1
                            If dref(i).Item("id") IsNot DBNull.Value Then
                                Dim newrow As DataGridViewRow

                                newrow = New DataGridViewRow()
                                newrow.CreateCells(dgvFilteredAct)
                                newrow.Cells(0).Value = dref(i).Item("name").ToString
                                ' Column 1 is left empty for every row.
                                newrow.Cells(1).Value = Nothing
                                newrow.Cells(2).Value = dref(i).Item("badge_no").ToString
                                newrow.Cells(3).Value = dref(i).Item("company_name").ToString
                                newrow.Cells(4).Value = dref(i).Item("current_zone").ToString
                                ' Entered time:
                                newrow.Cells(5).Tag = NullToDate(dref(i).Item("current_zone_timestamp"))
                                newrow.Cells(5).Value = Format(Date.Parse(newrow.Cells(5).Tag).ToLocalTime(), g_Settings.TimestampDisplayFormat)
                                ' user id used to track time in zone
                                newrow.Cells(8).Value = dref(i).Item("id").ToString
                                .Rows.Add(newrow)
                            End If
                        Next
                    End If
                    ' Time-in-zone is computed only after every row has been added.
                    UpdateUsersTimeInside_DataGridView()
                    ' The restore receives the change in row count. For example, 10 rows before
                    ' and 13 after passes 3.
                    ReStoreDataGridScrollPosition(dgvFilteredAct, dgvFilteredAct.Rows.Count - lastScrollPos)
                    .Refresh()
                    ' Layout resumes after the refresh, matching the SuspendLayout made before the
                    ' rows were cleared.
                    .ResumeLayout()
                End With
            Catch ex As Exception
                ' Any failure in the grid branch is reported with the exception message, and the
                ' method then returns normally.
                MsgBox(GetLocalizedResource("frmMain_4401_Failed_to_retrieve_occupancy_records_") & ex.Message)
            End Try
        End If
        Return
    End Function


End Class
