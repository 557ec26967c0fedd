' Builds and refreshes the main form's tree of zones, the doors on their borders and the readers
' on those doors, and fills the activity and muster grids from the database. LoadActivityTreeView
' reads every row it needs over one read-only connection. It places top-level zones first, then
' nested zones level by level, and hangs doors and readers under each zone. Each node's image
' index gives its type and its Tag gives its id. CreateWhereSQLForFilteredAct turns the selected
' node into a WHERE clause for LoadDataGrid. The clicked node is kept in sOldNodeIndex so it can
' be selected again after a rebuild, and grid scroll and selection are saved in
' m_htScrollingIndexes before a reload and restored after it.
Imports System.Data.Common
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.ServiceModel
Imports System.Collections.Concurrent
Imports XPressEntryAPIServiceInterface
Imports XPressEntryAPIServiceInterface.modAPIInterface
Imports Ralvaria.Models
Imports System.Data.SqlTypes
Imports Ralvaria.DatabaseSync
Imports WeifenLuo.WinFormsUI.Docking
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Utilities
Imports Ralvaria.Forms.modImageProcessing
Imports XPressEntry
Imports Ralvaria.Forms
Imports Ralvaria.Controls.ListViewX
Imports Ralvaria.Email
Imports DataManagerBase
Imports XPressEntryServer.modXpressEntry
Imports Ralvaria.Utilities.modSecurity
Imports Newtonsoft.Json
Imports Ralvaria.Alerts

Partial Public Class frmMain
    Inherits Ralvaria.Forms.frmRTLBase

    ''' <summary>
    ''' Rebuilds the whole tree from scratch, so any expand or collapse the user did is lost.
    ''' Occupancy counts come from non-deleted user_occupancy rows, and the root shows the sum over
    ''' the zones that are displayed.
    ''' </summary>
    Public Sub LoadActivityTreeView()
        Dim iUserTotal As Integer
        Dim Connection As DbConnection = Nothing
        Try
            Connection = NewDBConnection(g_sConn & ReadOnlyString)
            Connection.Open()
            trvZonesDoors.Nodes.Clear()
            ' The root uses image 0, the zone type, with Tag -1. This lets GetListOfSubZones and
            ' CreateWhereSQLForFilteredAct treat it as the zone meaning all zones. Its text is set
            ' only once the total is known.
            g_EquipmentTreeNode = New TreeNode("", 0, 0)
            g_EquipmentTreeNode.Tag = -1
            trvZonesDoors.Nodes.Add(g_EquipmentTreeNode)

            ' A zone counts as top level when it has no parent, when its parent id is zero or
            ' below, or when its parent is deleted. A zone whose parent was deleted therefore
            ' moves up to the root.
            Dim drcZonesTopLevelOnly As DataRowCollection = GetDataRowsBySQL("SELECT id,name,zone_outside,parent_zone_id,(SELECT COUNT(id) from user_occupancy where user_occupancy.deleted_at IS NULL AND current_zone_id=zones.id) as zone_occupancy FROM zones WHERE zones.deleted_at IS NULL and (parent_zone_id IS NULL OR parent_zone_id <= 0 OR EXISTS (SELECT z2.id from zones z2 where z2.id = zones.parent_zone_ID and z2.deleted_at IS NOT NULL)) ORDER by name ASC", Connection)
            ' This is the complement of the query above: zones whose parent exists and is not
            ' deleted. These rows are placed under their parent by the loop further down.
            Dim drcZonesNotTopLevel As DataRowCollection = GetDataRowsBySQL("SELECT id,name,zone_outside,parent_zone_id,(SELECT COUNT(id) from user_occupancy where user_occupancy.deleted_at IS NULL AND current_zone_id=zones.id) as zone_occupancy FROM zones WHERE zones.deleted_at IS NULL AND parent_zone_id IS NOT NULL AND parent_zone_id > 0 AND EXISTS (SELECT z1.id from zones z1 where z1.id=zones.parent_zone_id AND z1.deleted_at IS NULL) ORDER by name ASC", Connection)
            ' All doors are loaded once and are filtered per zone inside AddDoorNodesToZoneNode.
            Dim drcDoors As DataRowCollection = GetDataRowsBySQL("SELECT * FROM doors WHERE doors.deleted_at IS NULL", Connection)
            Dim sSubQuery As String = ""

            ' SQL Server takes TOP 1, while the other branch uses LIMIT 1 to keep only the name of
            ' the open session's user.
            If g_iConnType = DB_TYPES.SQLSERVER Then
                sSubQuery = "(SELECT TOP 1 " & GetSQLForFullName() & " FROM reader_activities            INNER JOIN users on users.id=reader_activities.user_id         WHERE users.deleted_at IS NULL AND reader_activities.reader_id=readers.id AND logged_out_at IS NULL   ORDER BY logged_out_at DESC) as logged_in_user_name"
            Else
                sSubQuery = "(SELECT " & GetSQLForFullName() & " FROM reader_activities            INNER JOIN users on users.id=reader_activities.user_id         WHERE users.deleted_at IS NULL AND reader_activities.reader_id=readers.id AND logged_out_at IS NULL   ORDER BY logged_out_at Desc LIMIT 1) as logged_in_user_name"
            End If
            ' A reader's open session is its reader_activities row with no logged_out_at.
            ' current_user_id comes back null when no session is open, and such readers get no
            ' node.
            Dim sScheduledReadersSQLQueryChunk As String = "readers.*, (SELECT user_id FROM reader_activities WHERE reader_id=readers.id AND logged_out_at IS NULL LIMIT 1) as current_user_id, (SELECT ra.updated_at FROM reader_activities ra WHERE ra.reader_id=readers.id AND logged_out_at IS NULL ORDER BY logged_out_at Desc LIMIT 1) AS last_checked_in_at, reader_profiles.*, " & sSubQuery
            Dim drcReaders As DataRowCollection = GetDataRowsBySQL("SELECT " & sScheduledReadersSQLQueryChunk & " FROM readers  INNER JOIN reader_profiles On reader_profiles.id = readers.profile_id  WHERE readers.deleted_at Is NULL", Connection)

            ' When no top-level zone rows are returned, the method returns here. Nested zones are
            ' not added, the root keeps its empty text and the selection is not restored. The
            ' Finally block still closes the connection.
            If drcZonesTopLevelOnly IsNot Nothing AndAlso drcZonesTopLevelOnly.Count > 0 Then
                For Each datrZone As DataRow In drcZonesTopLevelOnly
                    ' DO NOT show any outside zones - those are handled from the map.
                    ' Show exit zones from here, just not outside ones
                    If Not CBool(datrZone.Item("zone_outside")) Then
                        ' A null occupancy counts as 0. Only zones that are shown add to the root
                        ' total.
                        Dim iOccupancy As Integer = NullToInteger(datrZone.Item("zone_occupancy"), 0)
                        iUserTotal += iOccupancy
                        Dim tnZone As TreeNode = New TreeNode("", 0, 0)
                        tnZone.Tag = datrZone.Item("id")
                        Call AddDoorNodesToZoneNode(drcDoors, drcReaders, tnZone, CInt(datrZone.Item("id")), Connection)
                        ' The "Name (count)" form matters: SetZoneNodesOccupancy later finds the
                        ' count by the last " (" in this text.
                        tnZone.Text = NullToString(datrZone.Item("name"), "") & " (" & iOccupancy & ")"
                        g_EquipmentTreeNode.Nodes.Add(tnZone)
                    End If
                Next
            Else
                Exit Sub
            End If

            ' Now add child zones
            Dim i As Integer = 0
            Dim iSkipped As Integer = 0
            ' Each pass attaches a child zone only once its parent's node is already in the tree.
            ' Rows whose parent is not there yet are kept and retried on a later pass. This lets
            ' zones nested several levels deep be added in any row order. Once every row left has
            ' been skipped since the last one was added, their parents are never shown (an outside
            ' zone, a zone under one, or a loop of parents), so those rows are left out.
            While drcZonesNotTopLevel.Count > iSkipped
                ' Worked example: rows [B with parent A, A with parent T], where T is top level.
                ' At i=0, B's parent is missing, so i=1 and iSkipped=1. A is then found under T,
                ' added and removed, and iSkipped is reset to 0. Since i=1 equals the count of 1,
                ' i wraps to 0. B now finds A, is added, and the count drops to 0, which ends the
                ' loop.
                Dim drv As DataRow = drcZonesNotTopLevel(i)
                ' DO NOT show any outside zones - those are handled from the map.
                ' Exit zones are shown from here, just not outside ones.
                If CBool(drv.Item("zone_outside")) Then
                    ' Removing the row moves the next row into index i, so i is not advanced.
                    ' iSkipped is also left alone, since the number of rows left has already gone
                    ' down.
                    drcZonesNotTopLevel.RemoveAt(i)
                Else
                    ' The search covers the whole tree under the root, so a parent placed at any
                    ' depth is found. Ids are compared as strings, so an Integer Tag matches the
                    ' database value.
                    Dim tnNodeTopParent As TreeNode = FindNodeByTypeAndTag(g_EquipmentTreeNode, TREEVIEW_NODE.ZONE, drv.Item("parent_zone_id"))
                    If tnNodeTopParent Is Nothing Then
                        ' The parent tree node hasn't been inserted into the tree yet, so try the next record...
                        i += 1
                        iSkipped += 1
                    Else
                        Dim iOccupancy As Integer = NullToInteger(drv.Item("zone_occupancy"), 0)
                        iUserTotal += iOccupancy
                        Dim tnZone As TreeNode = New TreeNode(NullToString(drv.Item("name"), "") & " (" & iOccupancy & ")", 0, 0)
                        tnZone.Tag = drv.Item("id")
                        tnNodeTopParent.Nodes.Add(tnZone)
                        Call AddDoorNodesToZoneNode(drcDoors, drcReaders, tnZone, CInt(drv.Item("id")), Connection)
                        ' Removing the row shrinks the in-memory collection, which drops the row
                        ' from the retry set. Resetting iSkipped gives every remaining row another
                        ' chance, because this new node may be the parent they were waiting for.
                        drcZonesNotTopLevel.RemoveAt(i)
                        iSkipped = 0
                    End If
                End If
                ' This wraps i back to the first row after the last row has been tried, or after a
                ' removal leaves i past the end.
                If i >= drcZonesNotTopLevel.Count Then
                    i = 0
                End If
            End While
            g_EquipmentTreeNode.Text = "All " & g_Settings.NCPluralZone & " (" & iUserTotal & ")"
            g_EquipmentTreeNode.Expand()

            ' Only the root, the top-level zones and their direct child zones are expanded. Deeper
            ' zones, doors and readers stay collapsed.
            For Each tnTopZone As TreeNode In g_EquipmentTreeNode.Nodes
                tnTopZone.Expand()
                For Each tnChildZone As TreeNode In tnTopZone.Nodes
                    tnChildZone.Expand()
                Next
            Next


            ' The selection is restored last, once every zone, door and reader node exists,
            ' because the saved key may name a node of any of these types.
            m_bReloadingTreeView = True
            trvZonesDoors.SelectedNode = FindHighlightedMainNode()
            m_bReloadingTreeView = False

        Catch ex As Exception
            ' The error is shown in a message box, and any nodes added before the failure stay in
            ' the tree.
            MsgBox(GetLocalizedResource("frmMain_3635_Error_loading_zonesdoors__") & ex.Message)
        Finally
            If Connection IsNot Nothing Then
                If Connection.State = ConnectionState.Open Then
                    Connection.Close()
                End If
                Connection.Dispose()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Can be called from any thread. Off the UI thread it queues itself with BeginInvoke and
    ''' returns before the tree has been rebuilt.
    ''' </summary>
    Public Sub ReloadActivityTreeView()
        If InvokeRequired Then
            BeginInvoke(New ReloadActivityTreeViewDelegate(AddressOf ReloadActivityTreeView))
            Exit Sub
        End If
        LoadActivityTreeView()
    End Sub

    Private Sub btnRefreshTreeView_Click(sender As Object, e As EventArgs) Handles btnRefreshTreeView.Click
        LoadActivityTreeView()
    End Sub

    ''' <summary>
    ''' The node the user selected, kept in sOldNodeIndex as "ImageIndex_Tag" so it is found again
    ''' after the tree is rebuilt; the root node when there is none.
    ''' </summary>
    Private Function FindHighlightedMainNode() As TreeNode
        ' Example: "1_42" gives type 1 (door) and tag "42". An empty or malformed key does not
        ' split into two parts, so the root is returned. The root's own key "0_-1" also ends at
        ' the root, because the search never checks the node it starts from.
        Dim aKey() As String = sOldNodeIndex.Split("_"c)
        Dim tn As TreeNode = Nothing
        If aKey.Length = 2 AndAlso g_EquipmentTreeNode IsNot Nothing Then tn = FindNodeByTypeAndTag(g_EquipmentTreeNode, CType(CInt(aKey(0)), TREEVIEW_NODE), aKey(1))
        Return If(tn, g_EquipmentTreeNode)
    End Function

    ' The node type is the node's image index (zone 0, door 1, reader 2).
    Private Function FindNodeByTypeAndTag(ByVal tnParent As TreeNode, ByVal eType As TREEVIEW_NODE, ByVal oTag As Object) As TreeNode
        ' The search is depth-first in tree order, and the first match wins. Both tags are
        ' compared as strings, so 5 and "5" are equal.
        For Each tn As TreeNode In tnParent.Nodes
            If tn.ImageIndex = eType AndAlso CStr(tn.Tag) = CStr(oTag) Then Return tn
            Dim tnFound As TreeNode = FindNodeByTypeAndTag(tn, eType, oTag)
            If tnFound IsNot Nothing Then Return tnFound
        Next
        Return Nothing
    End Function

    ' Adds the zone of tnZone and of every zone below it; the root adds -1 (all zones).
    Private Sub GetListOfSubZones(ByVal tnZone As TreeNode, ByRef lstZones As List(Of Integer))
        ' Recursion stops at door and reader nodes, so only zone ids are collected. The list is in
        ' tree order, starting with the node passed in.
        If tnZone Is Nothing OrElse tnZone.ImageIndex <> TREEVIEW_NODE.ZONE Then Exit Sub
        lstZones.Add(CInt(tnZone.Tag))
        For Each tn As TreeNode In tnZone.Nodes
            GetListOfSubZones(tn, lstZones)
        Next
    End Sub

    ''' <summary>
    ''' Returns "" when there is neither a node nor filter text. Otherwise the clause ends in a
    ''' space so the caller can append to it. Example: zone 3 with sub-zone 7 gives "WHERE
    ''' (end_zone.id IN (3,7) OR z1.id IN (3,7)) ". The aliases door, reader, end_zone and z1 must
    ''' match the query built by GetActivitySQLForMainView.
    ''' </summary>
    Private Function CreateWhereSQLForFilteredAct(ByVal tnSelectedNode As TreeNode, ByVal sFilterText As String) As String
        Dim sSQL As String = ""
        If tnSelectedNode IsNot Nothing Then
            Select Case tnSelectedNode.ImageIndex
                Case TREEVIEW_NODE.DOOR
                    ' CInt on the Tag means only an integer is ever spliced into the SQL text for
                    ' door and reader nodes.
                    sSQL = "WHERE door.id IN (" & CInt(tnSelectedNode.Tag) & ")"
                Case TREEVIEW_NODE.READER
                    sSQL = "WHERE reader.id IN (" & CInt(tnSelectedNode.Tag) & ")"
                Case TREEVIEW_NODE.ZONE
                    Dim lstZones As New List(Of Integer)
                    GetListOfSubZones(tnSelectedNode, lstZones)
                    ' The root (-1) stands for all zones, so it adds no zone filter.
                    If Not lstZones.Contains(-1) Then sSQL = "WHERE (end_zone.id IN (" & String.Join(",", lstZones) & ") OR z1.id IN (" & String.Join(",", lstZones) & "))"
            End Select
        End If
        ' Filter text becomes its own WHERE clause, or is joined with AND to the node clause.
        If Not String.IsNullOrEmpty(sFilterText) Then sSQL = If(sSQL = "", "WHERE ", sSQL & " AND ") & CStr(GetActivitySQLFilterText(sFilterText))
        Return If(sSQL = "", "", sSQL & " ")
    End Function

    ''' <summary>
    ''' Puts each zone's current occupancy into its node's text, "Name (count)", and the total of the
    ''' zones shown into the root node, as LoadActivityTreeView does.
    ''' </summary>
    Public Sub UpdateZoneOccupancies(Optional ByVal conn As DbConnection = Nothing)
        ' Nothing is done before the tree has been built once.
        If g_EquipmentTreeNode Is Nothing Then Exit Sub
        ' One grouped query returns a count per current_zone_id. The optional connection is passed
        ' through unchanged.
        Dim dt As DataTable = GetDataTableBySQL("SELECT current_zone_id, COUNT(id) AS zone_occupancy FROM user_occupancy WHERE deleted_at IS NULL GROUP BY current_zone_id", conn, Nothing, "")
        If dt Is Nothing Then Exit Sub
        Dim iTotal As Integer = 0
        SetZoneNodesOccupancy(g_EquipmentTreeNode, dt, iTotal)
        g_EquipmentTreeNode.Text = "All " & g_Settings.NCPluralZone & " (" & iTotal & ")"
    End Sub

    ''' <summary>
    ''' Walks zone nodes only, depth first, adding each shown zone's count into iTotal through
    ''' ByRef. Zones not in the tree, such as outside zones, add nothing to the total.
    ''' </summary>
    Private Sub SetZoneNodesOccupancy(ByVal tnParent As TreeNode, ByVal dt As DataTable, ByRef iTotal As Integer)
        For Each tn As TreeNode In tnParent.Nodes
            If tn.ImageIndex = TREEVIEW_NODE.ZONE Then
                Dim iOccupancy As Integer = 0
                ' Each zone scans every grouped row. A zone with no matching row gets 0.
                For Each r As DataRow In dt.Rows
                    If NullToInteger(r("current_zone_id"), -1) = CInt(tn.Tag) Then iOccupancy = NullToInteger(r("zone_occupancy"), 0)
                Next
                iTotal += iOccupancy
                ' Example: "Lobby (3)" has " (" at position 6, so the name kept is "Lobby" and the
                ' text becomes "Lobby (4)". This relies on every zone node's text ending in "
                ' (n)", as both builders write it.
                tn.Text = Mid(tn.Text, 1, InStrRev(tn.Text, " (") - 1) & " (" & iOccupancy & ")"
                SetZoneNodesOccupancy(tn, dt, iTotal)
            End If
        Next
    End Sub

    ' Reader nodes are coloured by inactivity when the tree is built, so the tree is rebuilt.
    Private Sub UpdateColorOfReaderNodes(ByVal conn As DbConnection)
        LoadActivityTreeView()
    End Sub

    ' A left click selects the node and shows its activity; a right click on a zone opens its menu.
    Private Sub trvZonesDoors_MouseClick(sender As Object, e As MouseEventArgs) Handles trvZonesDoors.MouseClick
        ' Clicks that land on empty space in the tree are ignored.
        Dim tn As TreeNode = trvZonesDoors.GetNodeAt(e.X, e.Y)
        If tn Is Nothing Then Exit Sub
        If e.Button = MouseButtons.Right Then
            If tn.ImageIndex = TREEVIEW_NODE.ZONE Then
                ' Right-click does not change the selection. It only stores the zone id for the
                ' context menu, and the root stores -1.
                m_iClickedTrvZoneID = CInt(tn.Tag)
                cmnuTrvZones.Show(trvZonesDoors, e.Location)
            End If
        Else
            trvZonesDoors.SelectedNode = tn
            ' Saves the "ImageIndex_Tag" key that FindHighlightedMainNode uses after the next
            ' rebuild.
            sOldNodeIndex = tn.ImageIndex & "_" & CStr(tn.Tag)
            ' The second argument is True only for zone nodes and only while the first entry of
            ' cboFilterView is selected. The record limit comes from user settings.
            FillFilteredActivity(tn, CType(IIf(tn.ImageIndex = 0, (cboFilterView.SelectedIndex = 0), False), Boolean), My.Settings._filter_activity_max_records, Nothing)
        End If
    End Sub

    ' Exits every user inside the zone clicked in the tree and its sub-zones (the root: all zones).
    Private Sub mnuSendAllOutside_Click(sender As Object, e As EventArgs) Handles mnuSendAllOutside.Click
        ' The root is taken directly because FindNodeByTypeAndTag never matches the node it starts
        ' from, so Tag -1 would not be found.
        Dim tnZone As TreeNode = If(m_iClickedTrvZoneID = -1, g_EquipmentTreeNode, FindNodeByTypeAndTag(g_EquipmentTreeNode, TREEVIEW_NODE.ZONE, m_iClickedTrvZoneID))
        ' The confirmation names the zone node's text, including its current count, followed by
        ' the menu item's text.
        If tnZone Is Nothing OrElse Not ConfirmDialog(tnZone.Text & ": " & mnuSendAllOutside.Text & "?") Then Exit Sub
        Dim lstZones As New List(Of Integer)
        ' For the root the list holds -1 followed by every shown zone id.
        GetListOfSubZones(tnZone, lstZones)
        Dim drc As DataRowCollection = GetDataRowsBySQL("SELECT user_occupancy.id FROM user_occupancy INNER JOIN users ON users.id = user_occupancy.id INNER JOIN zones ON zones.id = user_occupancy.current_zone_id WHERE user_occupancy.deleted_at IS NULL AND " & GetFilteredActWhereStatement(lstZones, ""))
        If drc Is Nothing Then Exit Sub
        ' The exits are recorded against the reader that FindOrCreateServerReader returns.
        Dim iReaderID As Integer = FindOrCreateServerReader(, , "")
        Dim sErr As String = ""
        For Each r As DataRow In drc
            ' One exit call is made per open occupancy row, each with the same reader and the same
            ' localized note.
            XPE_ExitUser(CInt(r("id")), iReaderID, GetLocalizedResource("frmMain_8922_Exited_manually_on_Server"), sErr)
        Next
    End Sub

    ''' <summary>
    ''' A door is added under every zone it borders, so a door between two shown zones appears
    ''' twice. Only readers with an open session are listed. A reader is painted red once its time
    ''' since last_checked_in_at reaches its inactivity_time setting, taken as minutes. A setting of
    ''' 0 disables the check.
    ''' </summary>
    Private Sub AddDoorNodesToZoneNode(ByVal doorRows As DataRowCollection, ByVal readerRows As DataRowCollection, ByRef tnZoneNode As TreeNode, ByVal iZoneID As Integer, ByVal conn As DbConnection)
        Dim iThis As Integer
        For Each doorRow As DataRow In doorRows
            ' A null zone id becomes -1, so that side of the door matches no zone row id.
            iThis = NullToInteger(doorRow.Item("zone_1_id"), -1)
            If iThis = iZoneID OrElse NullToInteger(doorRow.Item("zone_2_id"), -1) = iZoneID Then
                Dim tnDoor As TreeNode = New TreeNode(NullToString(doorRow.Item("name"), ""), 1, 1)
                tnDoor.Tag = doorRow.Item("id")
                tnZoneNode.Nodes.Add(tnDoor)

                If readerRows IsNot Nothing AndAlso readerRows.Count > 0 Then
                    For Each readerRow As DataRow In readerRows
                        ' Ids are compared as text. A null current_user_id turns into "", which
                        ' leaves out readers with no open session.
                        If readerRow("door_id").ToString.Equals(doorRow("id").ToString) AndAlso Not (readerRow("current_user_id").ToString.Equals("")) Then
                            Dim tnReader As TreeNode = New TreeNode(NullToString(readerRow.Item("name"), ""), 2, 2)
                            tnReader.Tag = readerRow.Item("id")
                            ' The inactivity setting is read for each reader over the tree's
                            ' connection while it is being built.
                            Dim inactiveTime As Integer = CInt(GetReaderSetting(CInt(readerRow.Item("id")), "inactivity_time", conn, Nothing))
                            If CStr(readerRow("last_checked_in_at").ToString) <> "" And inactiveTime <> 0 Then
                                Dim tsTimeInReader As TimeSpan = UtcNowForDBInsert().Subtract(readerRow("last_checked_in_at"))
                                ' Days, hours and minutes are folded into whole minutes and
                                ' seconds are dropped. Example: 1 day 2 h 5 min 50 s gives 1440 +
                                ' 120 + 5 = 1565.
                                Dim timeInLong As Long = tsTimeInReader.Hours * 60
                                timeInLong += tsTimeInReader.Minutes
                                timeInLong += tsTimeInReader.Days * 24 * 60
                                If timeInLong >= inactiveTime Then
                                    tnReader.ForeColor = Color.Red
                                End If
                            End If
                            Dim sUserName As String = NullToString(readerRow.Item("logged_in_user_name"), "")

                            Dim sTooltip As String = ""
                            ' Readers whose session user has no name get an empty tooltip.
                            If Not String.IsNullOrEmpty(sUserName) Then
                                sTooltip = GetLocalizedResource("frmMain_2078_Logged_In_") + sUserName
                            End If

                            tnReader.ToolTipText = sTooltip
                            tnDoor.Nodes.Add(tnReader)
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Refills the five muster columns from GetMusterActivitySQL, using the cutoff converted to UTC
    ''' and the saved mustering group. The scroll position is saved before the grid is cleared.
    ''' Afterwards it is shifted by the change in row count, so the same rows stay in view. Example:
    ''' 10 rows before and 13 after, with row 4 at the top, puts row 7 at the top.
    ''' </summary>
    Public Sub LoadMusterDataGrid(ByVal dgv As DataGridView, ByVal dMoreRecentThan As DateTime, Optional ByVal sWhere As String = "", Optional ByVal iRecordLimit As Integer = 200, Optional ByVal bShowImages As Boolean = False)
        Dim Connection As DbConnection = Nothing
        Dim DataReader As Common.DbDataReader = Nothing
        Dim sSQLCmd As String
        Dim Command As Common.DbCommand = Nothing

        Try

            Dim iRowCountAtStart As Integer = 0

            If dgv.Rows IsNot Nothing Then
                iRowCountAtStart = dgv.Rows.Count
            End If

            Connection = NewDBConnection(g_sConn & ReadOnlyString)
            Connection.Open()

            sSQLCmd = GetMusterActivitySQL(sWhere, dMoreRecentThan.ToUniversalTime, iRecordLimit, My.Settings.SelectedMusteringGroup, bShowImages)

            StoreDataGridScrollPosition(dgv)

            Command = NewDbCommand(sSQLCmd, Connection)
            DataReader = Command.ExecuteReader

            ' Re-zero
            dgv.Rows.Clear()

            ' Holds five values, indexes 0 to 4, one per grid column. The same array is filled
            ' again for each row.
            Dim rowObject(4) As Object

            dgv.Columns(0).HeaderText = g_Settings.NCUser
            dgv.Columns(1).HeaderText = GetLocalizedResource("frmMain_2994_Badge_")

            dgv.Columns(2).HeaderText = g_Settings.NCUser + GetLocalizedResource("frmMain_3890__Image")
            dgv.Columns(2).Visible = bShowImages

            dgv.Columns(3).HeaderText = GetLocalizedResource("frmMain_3892_Time_Stamp")
            dgv.Columns(4).HeaderText = GetLocalizedResource("frmMain_3004_Reader")

            If DataReader.HasRows = True Then
                While DataReader.Read()
                    ' The user column is read by a column named with the NCUser setting text, so
                    ' the muster query must alias the name that way.
                    rowObject(0) = NullToString(DataReader.Item(g_Settings.NCUser), "")
                    rowObject(1) = NullToString(DataReader.Item("badge_no"), "")

                    ' A row with no thumbnail gets the blank-face resource image.
                    If DataReader.Item("tiny") Is DBNull.Value Then
                        rowObject(2) = My.Resources.small_blank_face
                    Else
                        rowObject(2) = DataReader.Item("tiny")
                    End If

                    ' The timestamp is converted to local time and formatted. If that fails, the
                    ' raw value is shown as text.
                    Try
                        Dim dDBTimestamp As DateTime = NullToDate(DataReader.Item("timestamp"))
                        rowObject(3) = Format(dDBTimestamp.ToLocalTime, g_Settings.TimestampDisplayFormat)
                    Catch ex As Exception
                        rowObject(3) = NullToString(DataReader.Item("timestamp"), "")
                    End Try
                    rowObject(4) = NullToString(DataReader.Item("Reader"), "")
                    ' A False result from AddSingleRecordToMusterGrid stops reading any further
                    ' rows.
                    If Not AddSingleRecordToMusterGrid(dgv, rowObject, False) Then
                        Exit While
                    End If
                End While

                ' Refreshing and restoring the scroll position happen only when rows came back. An
                ' empty result leaves the grid cleared.
                dgv.Refresh()
                DataReader.Close()

                Call ReStoreDataGridScrollPosition(dgv, dgv.Rows.Count - iRowCountAtStart)
            End If
        Catch ex As Exception
            MsgBox(GetLocalizedResource("frmMain_3928_Failed_to_retrieve_activity_history_from_database_") & ex.Message)
        Finally
            ' The grid is made visible even after an error, and CloseCmdAndConn releases the
            ' command and the connection.
            dgv.Visible = True
            CloseCmdAndConn(Command, Connection)
        End Try
    End Sub

    ''' <summary>
    ''' Entries are keyed by the grid's Name, so grids that share a name share one entry. The lock
    ''' guards the shared table.
    ''' </summary>
    Private Sub StoreDataGridScrollPosition(ByVal dgv As DataGridView)
        Dim scrollingInfo As ScrollingInfo = New ScrollingInfo(dgv.FirstDisplayedScrollingRowIndex, dgv.SelectedRows)
        SyncLock m_htScrollingIndexes.SyncRoot
            m_htScrollingIndexes(dgv.Name) = scrollingInfo
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reapplies the saved top row and selected rows, each moved down by iNumInserted. With no
    ''' saved entry the grid is left as it is.
    ''' </summary>
    Private Sub ReStoreDataGridScrollPosition(ByVal dgv As DataGridView, ByVal iNumInserted As Integer)
        Dim scrollingInfo As ScrollingInfo = Nothing
        SyncLock m_htScrollingIndexes.SyncRoot
            If (m_htScrollingIndexes.ContainsKey(dgv.Name)) Then
                scrollingInfo = DirectCast(m_htScrollingIndexes(dgv.Name), ScrollingInfo)
            End If
        End SyncLock

        If scrollingInfo IsNot Nothing Then
            ' A shifted index below zero leaves the scroll position where the refill put it.
            If scrollingInfo.FirstDisplayedScrollingIndex + iNumInserted >= 0 Then
                dgv.FirstDisplayedScrollingRowIndex = scrollingInfo.FirstDisplayedScrollingIndex + iNumInserted
            End If

            ' With no saved selection, any selection made by the refill is cleared.
            If scrollingInfo.SelectedRows.Count > 0 Then
                dgv.ClearSelection()


                For Each iRow As Integer In scrollingInfo.SelectedRows
                    ' Only shifted indexes from 1 up to the last existing row are selected again.
                    If (iRow + iNumInserted < dgv.Rows.Count And iRow + iNumInserted > 0) Then
                        dgv.Rows(iRow + iNumInserted).Selected = True
                    End If
                Next
            Else
                dgv.ClearSelection()
            End If
        Else
            ' No scrolling info saved - this behaviour is only used for Filtered Activity at the moment.
        End If
    End Sub

    ''' <summary>
    ''' Uses the caller's connection when one is given. Otherwise it opens a read-only connection of
    ''' its own, and in that case alone it closes it, disposes it and resets conn to Nothing. Rows
    ''' are built as BadgeActivityData and passed, with thumbnail bytes, to AddSingleRecordToGrid.
    ''' </summary>
    Public Sub LoadDataGrid(ByVal tnSelectedNode As TreeNode, ByVal dgv As DataGridView, ByVal dMoreRecentThan As DateTime, ByVal sFilterText As String, ByVal iRecordLimit As Integer, ByVal bShowImages As Boolean, Optional ByVal bLoading As Boolean = False, Optional ByRef conn As DbConnection = Nothing)
        Dim bOurOwnConnection As Boolean = False
        Dim DataReader As Common.DbDataReader = Nothing
        Dim Command As Common.DbCommand = Nothing

        Try
            If conn Is Nothing Then
                bOurOwnConnection = True
                conn = NewDBConnection(g_sConn & ReadOnlyString)
                conn.Open()
            End If

            Dim j As Integer
            j = dgv.Rows.Count

            StoreDataGridScrollPosition(dgv)

            ' The query already ends in its own ORDER BY.
            Dim strSQL As String = GetActivitySQLForMainView(CreateWhereSQLForFilteredAct(tnSelectedNode, sFilterText), dMoreRecentThan, iRecordLimit)
            Command = NewDbCommand(strSQL, conn)
            DataReader = Command.ExecuteReader

            ' Re-zero
            dgv.Rows.Clear()

            dgv.Columns(0).HeaderText = g_Settings.NCUser
            dgv.Columns(0).DataPropertyName = "user_name"

            dgv.Columns(1).HeaderText = g_Settings.NCUser & GetLocalizedResource("frmMain_3890__Image")
            dgv.Columns(1).DataPropertyName = "tiny"
            dgv.Columns(1).Visible = bShowImages

            dgv.Columns(2).HeaderText = GetLocalizedResource("frmMain_3892_Time_Stamp")
            dgv.Columns(2).DataPropertyName = "timestamp"

            dgv.Columns(3).HeaderText = GetLocalizedResource("frmMain_4041_Start_") & g_Settings.NCZone & ""
            dgv.Columns(3).DataPropertyName = "zone_start_name"

            dgv.Columns(4).HeaderText = GetLocalizedResource("frmMain_4042_End_") & g_Settings.NCZone & ""
            dgv.Columns(4).DataPropertyName = "zone_end_name"

            dgv.Columns(5).HeaderText = g_Settings.NCDoor
            dgv.Columns(5).DataPropertyName = "door_name"

            ' Column 6 is made visible and column 8 hidden each time, whatever another load left
            ' them as.
            dgv.Columns(6).Visible = True
            dgv.Columns(6).HeaderText = GetLocalizedResource("frmMain_3004_Reader")
            dgv.Columns(6).DataPropertyName = "reader_name"

            dgv.Columns(7).HeaderText = GetLocalizedResource("frmMain_4046_Entry_Granted")
            dgv.Columns(7).Visible = True

            dgv.Columns(8).Visible = False

            If DataReader.HasRows = True Then
                While DataReader.Read()
                    Dim userActivity As BadgeActivityData = New BadgeActivityData()
                    userActivity.user_name = NullToString(DataReader.Item("user_name"), "")

                    Dim sImage As Byte() = Nothing
                    ' Both branches yield bytes: the placeholder image is converted with
                    ' ImageToByteArray.
                    If DataReader.Item("tiny") Is DBNull.Value Then
                        sImage = ImageToByteArray(My.Resources.small_blank_face)
                    Else
                        sImage = DataReader.Item("tiny")
                    End If

                    ' If the timestamp cannot be read, the field keeps its default value.
                    Try
                        userActivity.timestamp = NullToDate(DataReader.Item("timestamp"))
                    Catch ex As Exception
                    End Try

                    userActivity.zone_start_name = NullToString(DataReader.Item("zone_start_name"), "")
                    userActivity.badge_no = NullToString(DataReader.Item("badge_no"), "")
                    userActivity.zone_end_name = NullToString(DataReader.Item("zone_end_name"), "")
                    userActivity.door_name = NullToString(DataReader.Item("door_name"), "")
                    userActivity.reader_name = NullToString(DataReader.Item("reader_name"), "")
                    ' Entry counts as granted only when the Granted column's text is exactly
                    ' "True".
                    userActivity.entry_granted = (NullToString(DataReader.Item("Granted"), "") = "True")
                    ' A null id becomes -1.
                    userActivity.user_id = NullToInteger(DataReader.Item("id"), -1)
                    userActivity.notes = NullToString(DataReader.Item("Granted"), "")

                    If Not AddSingleRecordToGrid(dgv, userActivity, False, False, conn, sImage) Then
                        Exit While
                    End If
                End While

                ' An offset of 0 restores the same row positions, because the grid is refilled in
                ' full rather than added to.
                ReStoreDataGridScrollPosition(dgv, 0)

                dgv.Refresh()
                DataReader.Close()

            End If

        Catch ex As Exception
            MsgBox(GetLocalizedResource("frmMain_3928_Failed_to_retrieve_activity_history_from_database_") & ex.Message)
        Finally
            dgv.Visible = True
            ' A connection passed in by the caller is never closed here and is handed back as it
            ' was.
            If bOurOwnConnection And conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
            If Command IsNot Nothing Then
                Command.Dispose()
                Command = Nothing
            End If
        End Try

    End Sub

    Private Sub UpdateUsersTimeInside()
        ' Shows time in zone in the list view when images are on, and in the grid view otherwise.
        If chkShowImagesFilteredAct.Checked Then
            UpdateUsersTimeInside_ListView(False)
        Else
            UpdateUsersTimeInside_DataGridView()
        End If
    End Sub

    ''' <summary>
    ''' Refreshes each list item's last-seen text, its time-in-zone text and its highlight. With
    ''' bAddingTimeInZoneForFirstTime it first inserts an empty subitem at 3 when last-seen is
    ''' displayed, or at 2 when it is not, to make room.
    ''' </summary>
    Private Sub UpdateUsersTimeInside_ListView(Optional ByVal bAddingTimeInZoneForFirstTime As Boolean = False)
        'SUSPEND LAYOUT
        lsvFilteredAct.SuspendLayout()

        Dim lvi As ListViewItem
        Dim dTimestamp As DateTime
        For Each lvi In lsvFilteredAct.Items

            'ADD SUBITEM
            If bAddingTimeInZoneForFirstTime Then
                If g_Settings.DisplayTimeSinceLastSeenTimestamp Then
                    lvi.SubItems.Insert(3, New ListViewItem.ListViewSubItem())
                Else
                    lvi.SubItems.Insert(2, New ListViewItem.ListViewSubItem())
                End If
            End If

            If g_Settings.DisplayTimeSinceLastSeenTimestamp Then
                'IF DISPLAY TIMESTAMP CHECKED, DISPLAY "Last Seen"
                dTimestamp = m_LastSeenDictionary.Item(lvi.Tag)
                ' The text is cut to its first 35 characters.
                lvi.SubItems(2).Text = Mid(GetLocalizedResource("frmMain_4297_Last_Seen_") & Format(dTimestamp.ToLocalTime, g_Settings.TimestampDisplayFormat), 1, 35)
            End If

            'TIME IN ZONE (SUBITEM 3), Sub item 2 is time since last seen.
            Dim sTimeStamp As String = lvi.SubItems(1).Tag
            If sTimeStamp <> "" AndAlso IsDate(sTimeStamp) Then
                Dim dTimeStampAsDate As DateTime = NullToDate(sTimeStamp).ToLocalTime

                Dim tsTimeInZone As TimeSpan = DateTime.Now.Subtract(dTimeStampAsDate)
                ' Days are folded into hours. Example: 1 day 3 h 4 min 5 s gives "27:04:05". Hours
                ' are padded to at least two digits.
                Dim sString As String = (tsTimeInZone.Hours + tsTimeInZone.Days * 24).ToString("00") & ":" & tsTimeInZone.Minutes.ToString("0#") & ":" & tsTimeInZone.Seconds.ToString("0#")

                If g_Settings.DisplayTimeSinceLastSeenTimestamp Then
                    lvi.SubItems(3).Text = GetLocalizedResource("frmMain_4154_Time_In_") & g_Settings.NCZone & ": " & sString
                Else
                    lvi.SubItems(2).Text = GetLocalizedResource("frmMain_4154_Time_In_") & g_Settings.NCZone & ": " & sString
                End If

                If g_Settings.HighlightOccupants Then
                    ' Bands are tested from the highest to the lowest, so the longest band reached
                    ' wins. Example: thresholds of 1, 4 and 8 hours with 5 h inside give color 2.
                    ' Below every threshold the colour is left unchanged.
                    If tsTimeInZone.TotalHours >= g_Settings.OccupantHighlightDuration_3 Then
                        lvi.BackColor = g_Settings.OccupantHighlightColor_3
                    ElseIf tsTimeInZone.TotalHours >= g_Settings.OccupantHighlightDuration_2 Then
                        lvi.BackColor = g_Settings.OccupantHighlightColor_2
                    ElseIf tsTimeInZone.TotalHours >= g_Settings.OccupantHighlightDuration_1 Then
                        lvi.BackColor = g_Settings.OccupantHighlightColor_1
                    End If
                Else
                    'RESET HIGHLIGHT
                    lvi.BackColor = Color.Transparent
                End If
            End If
        Next

        'RESUME LAYOUT
        lsvFilteredAct.ResumeLayout()

    End Sub
End Class
