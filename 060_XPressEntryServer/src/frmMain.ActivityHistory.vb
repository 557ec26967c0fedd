' Runs the activity history tab of the main form and the admin menus around it. Each filter
' checkbox fills its own combo or list from the database and resizes its panel.
' SearchActivityHistory then turns the checked filters into one query and binds the result to
' dgvActHistory. The grid's right-click menu marks a badge activity deleted or restores it,
' re-runs pairing for it and for its paired activity, and refreshes occupancy and the grid;
' m_iSelectedRowIndex, set by grid clicks, tells those handlers which row to act on. The form also
' docks the service-client forms into their tab panels once per client, handles the muster tile
' menu and log in/out, and keeps a muster site's link rows in step with a ListBox selection.
Option Explicit On
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports Microsoft.VisualBasic.PowerPacks
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports XPressEntry
Imports XPressEntryAPIServiceInterface
Imports Ralvaria.Alerts
Imports Newtonsoft.Json
Imports Ralvaria.Email
Imports XPressEntryServer.ctlBadgeActivityHistory
Imports System.Text
Imports Ralvaria.Encryption
Imports System.IO.Ports
Imports Ralvaria.Controls.ListViewX
Imports Ralvaria.RFID
Imports XPressEntryForms
Imports XPressEntryDatabaseTool
Imports System.Collections.Generic

Partial Public Class frmMain
    Inherits Ralvaria.Forms.frmRTLBase

    ''' <summary>
    ''' Makes the live link rows of muster site iInsertedID in sTable match the IDs in lbSelected.
    ''' It first marks deleted the live rows whose sFieldName value is not selected, then reads the
    ''' rows still live and inserts one for each selected ID not among them. Example: live rows hold
    ''' 3 and 5 and the selection is 5 and 7, so row 3 gets deleted_at, row 5 is left alone and a
    ''' row for 7 is inserted. Every step runs on the given conn and trans.
    ''' </summary>
    Private Function SaveRelatedMusterSiteData(ByVal iInsertedID As Integer, ByVal sTable As String, ByVal lbSelected As ListBox, ByVal conn As DbConnection,
                                               ByVal trans As DbTransaction, ByVal sErr As String, ByVal sFieldName As String)
        ' Stays empty when nothing is selected, so the update below then marks every live row of
        ' the site deleted.
        Dim sDelete As String = "" 'starts with 'AND' 
        'start with deleting any that are no longer selected
        Dim sIDList As Text.StringBuilder = New System.Text.StringBuilder
        Dim sDeleteDoors As String
        If lbSelected.Items.Count > 0 Then
            sIDList.Append(" AND " & sFieldName & " NOT IN(")
            For Each item As ItemWithID In lbSelected.Items
                sIDList.Append(item.ID).Append(",")
            Next
            ' Drops the comma the loop leaves after the last ID, so " AND field NOT IN(3,5,"
            ' becomes " AND field NOT IN(3,5".
            sIDList.Remove(sIDList.Length - 1, 1)
            sIDList.Append(")")
            sDelete = sIDList.ToString
        End If
        ' Only rows with deleted_at IS NULL are touched, so rows deleted earlier keep their first
        ' deleted_at.
        sDeleteDoors = "UPDATE " & sTable & " SET updated_at=NOW(), deleted_at=NOW() WHERE deleted_at IS NULL 
                                           AND muster_site_id=" & iInsertedID & sDelete
        ExecuteNonQuery(sDeleteDoors, sErr, conn, trans)

        'create a list of those already there
        Dim thelist As New List(Of Integer)
        ' Read after the update, inside the same transaction, so the list holds only the links
        ' that survived it.
        Dim dt As DataTable = GetDataTableBySQL("SELECT id, " & sFieldName & ", muster_site_id FROM " &
                                                    sTable &
                                            " WHERE deleted_at IS NULL AND muster_site_id=" & iInsertedID, conn, trans, sErr)
        Dim dr As DataRow
        ' A null or empty table leaves the list empty, and then every selected item is inserted.
        If Not dt Is Nothing Then
            If dt.Rows.Count > 0 Then
                For Each dr In dt.Rows
                    thelist.Add(CInt(dr(sFieldName)))
                Next
            End If
        End If
        'If already there, do nothing, but if not there, add
        For Each sng As ItemWithID In lbSelected.Items
            ' Skipping IDs already present keeps a single live row per selected ID.
            If Not thelist.Contains(sng.ID) Then
                Dim rfields As New List(Of String)
                Dim rfieldinfo As New List(Of Object)
                rfields.Add(sFieldName)
                rfields.Add("muster_site_id")
                rfields.Add("created_at")
                rfields.Add("updated_at")
                rfieldinfo.Add(CInt(sng.ID))
                rfieldinfo.Add(iInsertedID)
                rfieldinfo.Add(UtcNowForDBInsert())
                rfieldinfo.Add(UtcNowForDBInsert())
                ' Field names and values are paired by position, so both lists must be built in
                ' the same order.
                modDatabase.InsertRecord(rfields, rfieldinfo, sTable, modDatabase.g_sConn, 0, conn, trans, sErr)
            End If
        Next
        Return Nothing
    End Function

#Region "History load"
    Private Sub btnHistorySearch_Click(sender As Object, e As EventArgs) Handles btnHistorySearch.Click
        ' The Static flag survives between clicks and blocks a second search from starting while
        ' one is running; Finally clears it so an exception does not leave the button dead.
        Static bSearching As Boolean = False
        If Not bSearching Then
            bSearching = True
            Try
                SearchActivityHistory()
            Catch ex As Exception
                AddToAppSpecificDatabaseLog("btnHistorySearch_Click: " & GetExceptionText(ex), LOG_TYPE.ERROR)
                MsgBox(ex.Message)
            Finally
                bSearching = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Clears every control whose type is exactly TextBox, so controls derived from TextBox keep
    ''' their text; with bRecurse it also walks into child containers at any depth.
    ''' </summary>
    Private Sub ClearTextBoxes(ByRef container As Control, ByVal bRecurse As Boolean)
        Dim ctlChild As Control
        For Each ctlChild In container.Controls
            If ctlChild.GetType() Is GetType(TextBox) Then
                ctlChild.Text = String.Empty
            End If
            If (bRecurse = True) AndAlso ctlChild.HasChildren Then Call ClearTextBoxes(ctlChild, bRecurse)
        Next
    End Sub

    ''' <summary>
    ''' The panel grows to show both date pickers when the filter is on and shrinks back to the
    ''' checkbox when it is off; the +2 and +1 are spacing below the last visible control.
    ''' </summary>
    Private Sub chkDate_CheckedChanged(sender As Object, e As EventArgs) Handles chkDate.CheckedChanged
        dtpAHFrom.Enabled = chkDate.Checked
        dtpAHTo.Enabled = chkDate.Checked
        If chkDate.Checked = True Then
            pnlAHFilterDate.Height = dtpAHTo.Bottom + 2
        Else
            pnlAHFilterDate.Height = chkDate.Bottom + 1
        End If
    End Sub

    ''' <summary>
    ''' The company list is reloaded each time the filter is switched on, so it follows the Show
    ''' Deleted setting, and the earlier choice is selected again by ID when it is still listed.
    ''' </summary>
    Private Sub chkCompany_CheckedChanged(sender As Object, e As EventArgs) Handles chkCompany.CheckedChanged
        cboAHCompanies.Enabled = chkCompany.Checked
        If chkCompany.Checked = True Then
            ' Captured before Clear, which would otherwise drop the selection.
            Dim olddata As ItemWithID = cboAHCompanies.SelectedItem
            cboAHCompanies.Items.Clear()
            Dim sSQL As String = ""
            If chkAHShowDeleted.Checked = True Then
                sSQL = "SELECT id,name FROM companies ORDER BY name"
            Else
                sSQL = "SELECT id,name FROM companies WHERE deleted_at IS NULL ORDER BY name"
            End If
            FillComboOrListFromDbCmd(cboAHCompanies, sSQL)
            If Not olddata Is Nothing Then
                ItemWithID.SetComboEntry(cboAHCompanies, olddata.ID)
            End If
            pnlAHFilterCompany.Height = cboAHCompanies.Bottom + 2
        Else
            pnlAHFilterCompany.Height = chkCompany.Bottom + 1
        End If
    End Sub

    ''' <summary>
    ''' Reloads the user combo when the filter is switched on, keeping the earlier choice by ID.
    ''' Load errors are only logged; the panel is resized either way.
    ''' </summary>
    Private Sub chkUser_CheckedChanged(sender As Object, e As EventArgs) Handles chkUser.CheckedChanged
        cboAHUsers.Enabled = chkUser.Checked
        If chkUser.Checked = True Then
            '***START FILL CONTROL when checked
            Dim olddata As ItemWithID = Me.cboAHUsers.SelectedItem
            cboAHUsers.Items.Clear()
            ' Builds the display name in SQL as "last, first" plus a space and the middle initial
            ' only when mi is non-empty. For example, last "A", first "B", mi "C" gives "A, B C",
            ' while an empty or null mi gives "A, B".
            Dim sSQL As String = "last_name || ', ' || first_name || CASE WHEN (mi='' or mi IS NULL) THEN '' WHEN mi != '' THEN ' ' || mi END"
            Try
                Dim sCmd As String = ""
                If chkAHShowDeleted.Checked = True Then
                    sCmd = "SELECT id," & sSQL & " AS name FROM users ORDER BY last_name ASC"
                Else
                    sCmd = "SELECT id," & sSQL & " AS name FROM users WHERE deleted_at IS NULL ORDER BY last_name ASC"
                End If
                FillComboOrListFromDbCmd(cboAHUsers, sCmd)
                If Not olddata Is Nothing Then
                    ItemWithID.SetComboEntry(cboAHUsers, olddata.ID)
                End If
                ' Focus moves to the combo so a user can be picked at once.
                cboAHUsers.Focus()
            Catch ex As Exception
                AddToAppSpecificDatabaseLog(GetLocalizedResource("frmMain_8650_Error_loading_users_for_Activity_History_filter_") & GetExceptionText(ex), LOG_TYPE.ERROR)
            End Try
            pnlAHFilterUser.Height = cboAHUsers.Bottom + 2
        Else
            pnlAHFilterUser.Height = chkUser.Bottom + 1
        End If
    End Sub

    ''' <summary>
    ''' The badge text is emptied each time the filter is switched on, so an old value is never
    ''' searched by accident.
    ''' </summary>
    Private Sub chkBadgeNo_CheckedChanged(sender As Object, e As EventArgs) Handles chkBadgeNo.CheckedChanged
        txtAHBadge.Enabled = chkBadgeNo.Checked
        If chkBadgeNo.Checked = True Then
            txtAHBadge.Text = ""
            pnlAHFilterBadge.Height = txtAHBadge.Bottom + 2
        Else
            pnlAHFilterBadge.Height = chkBadgeNo.Bottom + 1
        End If
    End Sub

    ''' <summary>
    ''' The zone list allows several choices, all used by the search. Zones with zone_outside = 1
    ''' are never offered.
    ''' </summary>
    Private Sub chkZones_CheckedChanged(sender As Object, e As EventArgs) Handles chkZones.CheckedChanged
        lstAHZones.Enabled = chkZones.Checked
        If chkZones.Checked = True Then
            '***START FILL CONTROL
            pnlAHFilterZones.Height = lstAHZones.Bottom + 2
            Dim olddata As ItemWithID = Me.lstAHZones.SelectedItem
            lstAHZones.Items.Clear()
            Dim sCmd As String = ""
            If chkAHShowDeleted.Checked = True Then
                sCmd = "SELECT id,zones.name FROM zones WHERE zones.zone_outside <> 1 ORDER BY zones.name"
            Else
                sCmd = "SELECT id,zones.name FROM zones WHERE deleted_at IS NULL AND zones.zone_outside <> 1 ORDER BY zones.name"
            End If
            FillComboOrListFromDbCmd(lstAHZones, sCmd)
            If Not olddata Is Nothing Then
                ' SelectedItem gives only one item, so at most one earlier zone choice is selected
                ' again after the reload.
                lstAHZones.SelectedIndex = ItemWithID.GetListEntryIndex(olddata, lstAHZones)
            End If
        Else
            pnlAHFilterZones.Height = chkZones.Bottom + 1
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the company filter: reload on check, honour Show Deleted, reselect the
    ''' earlier door by ID.
    ''' </summary>
    Private Sub chkDoor_CheckedChanged(sender As Object, e As EventArgs) Handles chkDoor.CheckedChanged
        cboAHDoors.Enabled = chkDoor.Checked
        If chkDoor.Checked = True Then
            '***START FILL CONTROL
            Dim olddata As ItemWithID = Me.cboAHDoors.SelectedItem
            cboAHDoors.Items.Clear()
            Dim sSQL As String = ""
            If chkAHShowDeleted.Checked = True Then
                sSQL = "SELECT id,name FROM doors ORDER BY name"
            Else
                sSQL = "SELECT id,name FROM doors WHERE deleted_at IS NULL ORDER BY name"
            End If
            FillComboOrListFromDbCmd(cboAHDoors, sSQL)
            If Not olddata Is Nothing Then
                ItemWithID.SetComboEntry(cboAHDoors, olddata.ID)
            End If
            pnlAHFilterDoor.Height = cboAHDoors.Bottom + 2
        Else
            pnlAHFilterDoor.Height = chkDoor.Bottom + 1
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for readers.
    ''' </summary>
    Private Sub chkReader_CheckedChanged(sender As Object, e As EventArgs) Handles chkReader.CheckedChanged
        cboAHReaders.Enabled = chkReader.Checked
        If chkReader.Checked = True Then
            '***START FILL CONTROL
            Dim olddata As ItemWithID = Me.cboAHReaders.SelectedItem
            cboAHReaders.Items.Clear()
            Dim sSQL As String = ""
            If chkAHShowDeleted.Checked = True Then
                sSQL = "SELECT id,name FROM readers ORDER BY name"
            Else
                sSQL = "SELECT id,name FROM readers WHERE deleted_at IS NULL ORDER BY name"
            End If
            FillComboOrListFromDbCmd(cboAHReaders, sSQL)
            If Not olddata Is Nothing Then
                ItemWithID.SetComboEntry(cboAHReaders, olddata.ID)
            End If
            pnlAHFilterReader.Height = cboAHReaders.Bottom + 2
        Else
            pnlAHFilterReader.Height = chkReader.Bottom + 1
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for badge types.
    ''' </summary>
    Private Sub chkAHBadgeTypes_CheckedChanged(sender As Object, e As EventArgs) Handles chkAHBadgeTypes.CheckedChanged
        cboAHBadgeTypes.Enabled = chkAHBadgeTypes.Checked
        If chkAHBadgeTypes.Checked = True Then
            '***START FILL CONTROL
            Dim olddata As ItemWithID = Me.cboAHBadgeTypes.SelectedItem
            cboAHBadgeTypes.Items.Clear()
            Dim sSQL As String = ""
            If chkAHShowDeleted.Checked = True Then
                sSQL = "SELECT id,name FROM badge_types ORDER BY name"
            Else
                sSQL = "SELECT id,name FROM badge_types WHERE deleted_at IS NULL ORDER BY name"
            End If
            FillComboOrListFromDbCmd(cboAHBadgeTypes, sSQL)
            If Not olddata Is Nothing Then
                ItemWithID.SetComboEntry(cboAHBadgeTypes, olddata.ID)
            End If
            pnlAHFilterBadgeTypes.Height = cboAHBadgeTypes.Bottom + 2
        Else
            pnlAHFilterBadgeTypes.Height = chkAHBadgeTypes.Bottom + 1
        End If
    End Sub

    Private Sub btnPrintActivity_Click(sender As Object, e As EventArgs) Handles btnPrintActivity.Click
        MsgBox("Reporting not yet implemented")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Looks a grid column up by its Name, which for bound columns is the SQL alias.
    ''' </summary>
    Private Function FindColumn(ByVal sString As String) As DataGridViewColumn
        Return dgvActHistory.Columns(sString)
    End Function

    ''' <summary>
    ''' In the unpaired view, a right-click on a selected data cell opens the edit menu, offering
    ''' Restore for a row marked deleted and Delete otherwise. In the paired view, any right-click
    ''' opens the export menu instead. Header clicks give an index of -1 and are ignored in the
    ''' unpaired view.
    ''' </summary>
    Private Sub dgvActHistory_MouseClick(sender As Object, e As MouseEventArgs) Handles dgvActHistory.MouseClick
        If chkAHPairedActivities.Checked = False Then
            Dim hitTest As DataGridView.HitTestInfo = dgvActHistory.HitTest(e.X, e.Y)
            If hitTest.ColumnIndex <> -1 AndAlso
            hitTest.RowIndex <> -1 Then
                If e.Button = MouseButtons.Right Then
                    'if right click, check if row is selected
                    If dgvActHistory.Rows(hitTest.RowIndex).Selected Then
                        Dim row = dgvActHistory.Rows(hitTest.RowIndex)
                        ' The Deleted column exists only when Show Deleted was on for the search,
                        ' so Contains is checked before reading the cell.
                        If chkAHShowDeleted.Checked AndAlso
                                dgvActHistory.Columns.Contains("Deleted") AndAlso
                                row.Cells("Deleted").Value = "Yes" Then
                            contextMenuItemDelete.Visible = False
                            contextMenuItemRestore.Visible = True
                        Else
                            contextMenuItemRestore.Visible = False
                            contextMenuItemDelete.Visible = True
                        End If
                        'If row is selected, show the contextmenu strip 
                        Dim where As Point = New Point(e.X, e.Y)
                        ' Remembered so the Delete and Restore handlers know which row the menu
                        ' was opened on.
                        m_iSelectedRowIndex = hitTest.RowIndex
                        cmsEditActivity.Show(dgvActHistory, where)
                    End If
                End If
            End If
        Else
            If e.Button = MouseButtons.Right Then
                Dim where As Point = New Point(e.X, e.Y)
                cmsExportData.Show(dgvActHistory, where)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only admins may delete. A non-admin is offered a login, and the rights are checked again
    ''' after it. The record is marked through deleted_at, which Restore can undo.
    ''' </summary>
    Private Sub contextMenuItemDelete_Click(sender As Object, e As EventArgs) Handles contextMenuItemDelete.Click
        If LoggedInUser.IsAdmin = False Then
            GiveOptionToLogin(GetLocalizedResource("frmMain_8792_Only_administrators_can_delete_activity_records"))
            If LoggedInUser.IsAdmin = False Then Exit Sub
        End If
        If MsgBox(GetLocalizedResource("frmMain_8796_This_should_only_be_used_to_correct_a_SafetyAttendant_error_Are_you_sure_you_would_like_to_permanently_delete_this_activity_record"),
           vbYesNo, "") = vbYes Then
            Dim sSQL As String = ""
            ' The ID cell of the row saved by the mouse or cell click; Val turns an empty cell
            ' into 0, which finds no record.
            Dim iActID As Integer = Val(dgvActHistory.Item("ID", m_iSelectedRowIndex).Value)
            Dim dReader As DataRowCollection = Nothing
            Dim sErr As String = ""
            Try
                Dim sBadgeActSQL As String = "SELECT * from badge_activities where id = " & iActID
                ' The row is read before the update so its zone, user, grant and paired ID are at
                ' hand for the pairing calls.
                dReader = GetDataRowsBySQL(sBadgeActSQL, Nothing, Nothing, sErr)

                If dReader Is Nothing OrElse dReader.Count = 0 Then
                    MsgBox(GetLocalizedResource("frmMain_8808_Could_not_find_badge_activity_with_id_") & iActID)
                    Exit Sub
                End If

                sSQL = "UPDATE badge_activities SET deleted_at=NOW(), updated_at=NOW() WHERE id = " & iActID
                ExecuteNonQuery(sSQL, "")

                Dim iZoneEndID As Integer = NullToInteger(dReader(0).Item("zone_end_id"), -1)
                Dim iUserID As Integer = NullToInteger(dReader(0).Item("user_id"), -1)
                Dim bEntryGranted As Boolean = NullToBoolean(dReader(0).Item("entry_granted"))
                ' Pairing is worked out again for this activity now that its deleted state has
                ' changed.
                ProcessBadgeActivityPairing(iActID, iUserID, iZoneEndID, bEntryGranted, Nothing, Nothing, "")

                Dim iPairedActivityID = NullToInteger(dReader(0).Item("paired_activity_id"), -1)
                ' -1 means the activity has no partner. When it has one, the partner's pairing is
                ' worked out again too, because it may have pointed at this activity.
                If iPairedActivityID <> -1 Then
                    Dim sPairedBadgeActSQL As String = "SELECT * from badge_activities where id = " & iPairedActivityID
                    sErr = ""
                    Dim dPairedReader As DataRowCollection = GetDataRowsBySQL(sPairedBadgeActSQL, Nothing, Nothing, sErr)

                    If dPairedReader IsNot Nothing AndAlso dPairedReader.Count > 0 Then
                        iZoneEndID = NullToInteger(dPairedReader(0).Item("zone_end_id"), -1)
                        iUserID = NullToInteger(dPairedReader(0).Item("user_id"), -1)
                        bEntryGranted = NullToBoolean(dPairedReader(0).Item("entry_granted"))
                        ProcessBadgeActivityPairing(iPairedActivityID, iUserID, iZoneEndID, bEntryGranted, Nothing, Nothing, "")
                    End If
                End If

                lblAHRecordCount.Text = GetLocalizedResource("frmMain_8831_Record_Count_") & dgvActHistory.Rows.Count
                ' Zone occupancy is rebuilt after pairing changed, since who is inside depends on
                ' the paired activities.
                FillZoneOccupancyFromUsersDT()
                UpdateZoneOccupancies()

                ' Reloads the grid so the change and the new pairings show, and resets the record
                ' count from the new result.
                SearchActivityHistory()
            Catch ex As Exception
                AddToAppSpecificDatabaseLog("contextMenuItemDelete_Click: " & GetExceptionText(ex), LOG_TYPE.ERROR)
                MsgBox(ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the delete handler, but clears deleted_at; the same admin check and pairing refresh
    ''' apply to the activity and its partner.
    ''' </summary>
    Private Sub contextMenuItemRestore_Click(sender As Object, e As EventArgs) Handles contextMenuItemRestore.Click
        If LoggedInUser.IsAdmin = False Then
            GiveOptionToLogin(GetLocalizedResource("frmMain_8792_Only_administrators_can_delete_activity_records"))
            If LoggedInUser.IsAdmin = False Then Exit Sub
        End If
        If MsgBox(GetLocalizedResource("frmMain_8855_This_should_only_be_used_to_correct_a_SafetyAttendant_error_Are_you_sure_you_would_like_to_restore_this_activity_record"),
           vbYesNo, "") = vbYes Then
            Dim sSQL As String = ""
            Dim iActID As Integer = Val(dgvActHistory.Item("ID", m_iSelectedRowIndex).Value)
            Dim dReader As DataRowCollection = Nothing
            Dim sErr As String = ""
            Try
                Dim sBadgeActSQL As String = "SELECT * from badge_activities where id = " & iActID
                dReader = GetDataRowsBySQL(sBadgeActSQL, Nothing, Nothing, sErr)

                If dReader Is Nothing OrElse dReader.Count = 0 Then
                    MsgBox(GetLocalizedResource("frmMain_8808_Could_not_find_badge_activity_with_id_") & iActID)
                    Exit Sub
                End If
                ' Clearing deleted_at puts the record back into searches that hide deleted rows.
                sSQL = "UPDATE badge_activities SET deleted_at=NULL, updated_at=NOW() WHERE id = " & iActID
                ExecuteNonQuery(sSQL, "")

                Dim iZoneEndID As Integer = NullToInteger(dReader(0).Item("zone_end_id"), -1)
                Dim iUserID As Integer = NullToInteger(dReader(0).Item("user_id"), -1)
                Dim bEntryGranted As Boolean = NullToBoolean(dReader(0).Item("entry_granted"))
                ProcessBadgeActivityPairing(iActID, iUserID, iZoneEndID, bEntryGranted, Nothing, Nothing, "")

                Dim iPairedActivityID = NullToInteger(dReader(0).Item("paired_activity_id"), -1)
                If iPairedActivityID <> -1 Then
                    Dim sPairedBadgeActSQL As String = "SELECT * from badge_activities where id = " & iPairedActivityID
                    sErr = ""
                    Dim dPairedReader As DataRowCollection = GetDataRowsBySQL(sPairedBadgeActSQL, Nothing, Nothing, sErr)

                    If dPairedReader IsNot Nothing AndAlso dPairedReader.Count > 0 Then
                        iZoneEndID = NullToInteger(dPairedReader(0).Item("zone_end_id"), -1)
                        iUserID = NullToInteger(dPairedReader(0).Item("user_id"), -1)
                        bEntryGranted = NullToBoolean(dPairedReader(0).Item("entry_granted"))
                        ProcessBadgeActivityPairing(iPairedActivityID, iUserID, iZoneEndID, bEntryGranted, Nothing, Nothing, "")
                    End If
                End If

                lblAHRecordCount.Text = GetLocalizedResource("frmMain_8831_Record_Count_") & dgvActHistory.Rows.Count
                FillZoneOccupancyFromUsersDT()
                UpdateZoneOccupancies()

                SearchActivityHistory()
            Catch ex As Exception
                AddToAppSpecificDatabaseLog("contextMenuItemRestore_Click: " & GetExceptionText(ex), LOG_TYPE.ERROR)
                MsgBox(ex.Message)
            End Try
        End If
    End Sub
#End Region

#Region "History search"
    ''' <summary>
    ''' Fills the activity history grid with the badge activities the checked filters select, newest
    ''' first, up to the count chosen in cboAHMaxRecords. The paired view puts each activity and the
    ''' later one paired with it on one row.
    ''' </summary>
    Private Sub SearchActivityHistory()
        ' WHERE conditions are joined with AND; parameters are kept in the order their names are
        ' handed out.
        Dim lstWhere As New List(Of String)
        Dim lstParams As New List(Of DbParameter)
        ' Adds "field = @pN" only when the filter is on and a value exists, so a combo with
        ' nothing chosen adds no condition. N is the current parameter count, which keeps names
        ' unique: with the date filter on, "from" and "to" take slots 0 and 1, so the first filter
        ' added here becomes @p2.
        Dim AddFilter = Sub(bOn As Boolean, sField As String, eType As DbType, oValue As Object)
                            If bOn AndAlso oValue IsNot Nothing Then
                                lstWhere.Add(sField & " = @p" & lstParams.Count)
                                lstParams.Add(NewDbParameter("p" & lstParams.Count, eType, oValue, -1))
                            End If
                        End Sub
        If Not chkAHShowDeleted.Checked Then lstWhere.Add("ba.deleted_at IS NULL")
        If chkDate.Checked Then
            ' A half-open range: To gets one extra day so the whole To day counts. The same From
            ' and To day covers local midnight to the next local midnight, both converted to UTC.
            lstWhere.Add("ba.timestamp >= @from AND ba.timestamp < @to")
            lstParams.Add(NewDbParameter("from", DbType.DateTime, dtpAHFrom.Value.Date.ToUniversalTime, -1))
            lstParams.Add(NewDbParameter("to", DbType.DateTime, dtpAHTo.Value.Date.AddDays(1).ToUniversalTime, -1))
        End If
        AddFilter(chkCompany.Checked, "users.company_id", DbType.Int32, ItemWithID.GetComboIDValue(cboAHCompanies))
        AddFilter(chkUser.Checked, "ba.user_id", DbType.Int32, ItemWithID.GetComboIDValue(cboAHUsers))
        ' The badge filter needs both the checkbox and non-empty text.
        AddFilter(chkBadgeNo.Checked AndAlso txtAHBadge.Text <> "", "ba.badge_no", DbType.String, txtAHBadge.Text)
        AddFilter(chkDoor.Checked, "ba.door_id", DbType.Int32, ItemWithID.GetComboIDValue(cboAHDoors))
        AddFilter(chkReader.Checked, "ba.reader_id", DbType.Int32, ItemWithID.GetComboIDValue(cboAHReaders))
        AddFilter(chkAHBadgeTypes.Checked, "badges.badge_type_id", DbType.Int32, ItemWithID.GetComboIDValue(cboAHBadgeTypes))
        If chkZones.Checked AndAlso lstAHZones.SelectedItems.Count > 0 Then
            ' Selected zone IDs are joined as integers into an IN list; an activity matches when
            ' it starts or ends in any chosen zone. With the filter on but no zone chosen, no zone
            ' condition is added.
            Dim sIDs As String = String.Join(",", lstAHZones.SelectedItems.Cast(Of ItemWithID).Select(Function(z) CInt(z.ID)))
            lstWhere.Add("(ba.zone_start_id IN (" & sIDs & ") OR ba.zone_end_id IN (" & sIDs & "))")
        End If
        ' Keeps activities with no partner, or whose partner is later, so each pair shows once as
        ' its earlier activity. Example: an 08:00 activity paired with a 17:00 one keeps its row
        ' with Time Out 17:00, while the 17:00 row fails 08:00 > 17:00 and is dropped.
        If chkAHPairedActivities.Checked Then lstWhere.Add("(pa.id IS NULL OR pa.timestamp > ba.timestamp)")
        ' Non-numeric or empty text gives 0, which leaves out TOP and returns all matching rows.
        Dim iMax As Integer = CInt(Val(cboAHMaxRecords.Text))
        ' Column titles use the configurable names for user, zone and door. The paired view adds a
        ' Time Out column, and the Deleted column appears only when Show Deleted is on, which the
        ' right-click handler relies on. Newest activities come first.
        Dim sSQL As String = "SELECT" & If(iMax > 0, " TOP " & iMax, "") & " ba.id AS ID, " & GetSQLForFullName() & " AS '" & g_Settings.NCUser & "', ba.badge_no AS Badge, ba.timestamp AS " &
            If(chkAHPairedActivities.Checked, "'Time In', pa.timestamp AS 'Time Out', ", "Timestamp, ") &
            "z1.name AS 'Start " & g_Settings.NCZone & "', z2.name AS 'End " & g_Settings.NCZone & "', doors.name AS '" & g_Settings.NCDoor & "', readers.name AS Reader, companies.name AS Company, " &
            "CASE WHEN ba.entry_granted <> 0 THEN 'True' ELSE 'False' END AS 'Access Granted'" &
            If(chkAHShowDeleted.Checked, ", CASE WHEN ba.deleted_at IS NULL THEN 'No' ELSE 'Yes' END AS Deleted", "") &
            " FROM badge_activities ba LEFT JOIN users ON users.id = ba.user_id LEFT JOIN companies ON companies.id = users.company_id" &
            " LEFT JOIN badges ON badges.id = ba.badge_id LEFT JOIN zones z1 ON z1.id = ba.zone_start_id LEFT JOIN zones z2 ON z2.id = ba.zone_end_id" &
            " LEFT JOIN doors ON doors.id = ba.door_id LEFT JOIN readers ON readers.id = ba.reader_id LEFT JOIN badge_activities pa ON pa.id = ba.paired_activity_id" &
            If(lstWhere.Count = 0, "", " WHERE " & String.Join(" AND ", lstWhere)) & " ORDER BY ba.timestamp DESC"
        Dim sErr As String = ""
        ' Nothing means the query failed; the error is logged and the grid keeps its earlier data.
        Dim dt As DataTable = GetDataTableBySQL(sSQL, lstParams, Nothing, Nothing, sErr)
        If dt Is Nothing Then
            AddToAppSpecificDatabaseLog("SearchActivityHistory: " & sErr, LOG_TYPE.ERROR)
            Exit Sub
        End If
        ' Binding makes new columns, so the hidden-column setting is applied again right after.
        dgvActHistory.DataSource = dt
        SetActivityViewHiddenColumns()
        lblAHRecordCount.Text = GetLocalizedResource("frmMain_8831_Record_Count_") & dt.Rows.Count
        lblAHNewRecords.Visible = False
    End Sub

    ' Hides the activity history columns listed (by index) in the saved setting.
    Private Sub SetActivityViewHiddenColumns()
        ' The setting is a comma-separated list of column indexes, such as "0,3" to hide the first
        ' and fourth columns. A missing setting becomes "", whose one empty entry matches no
        ' index. Because the match is by index, the extra Time Out column in the paired view
        ' shifts which columns a given index hides.
        Dim lstHidden As List(Of String) = If(My.Settings._display_hidden_activity_columns, "").Split(","c).ToList
        For Each col As DataGridViewColumn In dgvActHistory.Columns
            col.Visible = Not lstHidden.Contains(CStr(col.Index))
        Next
    End Sub

    Private Sub cboAHMaxRecords_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboAHMaxRecords.SelectedIndexChanged
        ' Searches again only after the form has loaded and a search has already filled the grid.
        If Not m_bLoadingForm AndAlso dgvActHistory.DataSource IsNot Nothing Then SearchActivityHistory()
    End Sub

    ' The row clicked is the one the edit menu items act on.
    Private Sub dgvActHistory_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvActHistory.CellClick
        ' Header clicks have RowIndex -1 and keep the earlier row.
        If e.RowIndex >= 0 Then m_iSelectedRowIndex = e.RowIndex
    End Sub
#End Region

#Region "Admin ad-hoc"

    ' The user clicked (a muster tile, or a row of the activity views) is edited on the edit tab.
    Private Sub EditUserToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EditUserToolStripMenuItem.Click, EntryExitEditUserToolStripMenuItem.Click
        ' The sender picks the source: the muster tile menu uses the muster form's selected user,
        ' and the entry/exit menu uses m_iSelectedUserID.
        Dim iUserID As Integer = If(sender Is EditUserToolStripMenuItem AndAlso g_frmMuster IsNot Nothing, g_frmMuster.SelectedUserID, m_iSelectedUserID)
        tcMainTabs.SelectedTab = tabEdit
        If g_frmAddEditInfo IsNot Nothing Then g_frmAddEditInfo.EditUser(iUserID)
    End Sub

    ' Muster User: the tile's user is mustered in the zone they are in, by the server's reader, as a manual muster is.
    Private Sub MusterUserToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MusterUserToolStripMenuItem.Click
        ' Reads the user's current zone and a live badge; with several live badges, the first row
        ' returned is used.
        Dim iUserID As Integer = g_frmMuster.SelectedUserID, sErr As String = "", act As ActivityData = Nothing
        Dim dr As DataRow = modDatabase.GetDataTableBySQL("SELECT uo.current_zone_id, b.id AS badge_id, b.badge_no FROM users u LEFT JOIN user_occupancy uo ON uo.id = u.id " &
            "LEFT JOIN badges b ON b.user_id = u.id AND b.deleted_at IS NULL WHERE u.id = @id", {modDatabase.NewDbParameter("id", DbType.Int32, iUserID)}).Rows(0)
        ' -1 when the user has no occupancy row; the same zone is passed as both start and end.
        Dim iZoneID As Integer = NullToInteger(dr("current_zone_id"), -1)
        ' The muster is done through the server's own reader, and any failure text is shown to the
        ' operator.
        If Not XPE_MusterUser(My.Settings.SelectedMusteringGroup, iZoneID, iZoneID, modDatabase.UtcNowForDBInsert(), iUserID, modDatabase.GetFieldFromID(iUserID, "users", modDatabase.GetSQLForFullName(), "", Nothing, Nothing, "id", "", True),
                              NullToInteger(dr("badge_id"), -1), NullToString(dr("badge_no"), ""), FindOrCreateServerReader(Nothing, Nothing, ""), act, sErr) Then MsgBox(sErr)
    End Sub

    ' Text User: the muster text goes to the tile's user.
    Private Sub TextUserToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TextUserToolStripMenuItem.Click
        ' Builds the same user_id and telephone_cell table that TextMusterUsers expects, for the
        ' one selected user.
        TextMusterUsers(modDatabase.GetDataTableBySQL("SELECT id AS user_id, telephone_cell FROM users WHERE id = @id", {modDatabase.NewDbParameter("id", DbType.Int32, g_frmMuster.SelectedUserID)}))
    End Sub

    ' Text Missing Users: the muster text goes to the current muster's missing users who have not answered it.
    Private Sub mnuTextMissingUsers_Click(sender As Object, e As EventArgs) Handles mnuTextMissingUsers.Click
        ' With no service client, or no list returned, the table stays empty and no text is sent.
        ' Integer.MaxValue is passed as the count.
        Dim sErr As String = "", dt As New DataTable
        dt.Columns.Add("user_id", GetType(Integer))
        dt.Columns.Add("telephone_cell")
        For Each u In If(g_cXPEAPIServiceClient?.GetMissingMusterUsers(My.Settings.SelectedMusteringGroup, "", Integer.MaxValue, sErr), New List(Of UserData))
            dt.Rows.Add(u.id, u.telephone_cell)
        Next
        TextMusterUsers(dt)
    End Sub

    ' Sends the muster text to the rows' users (user_id, telephone_cell) on a background worker.
    Private Sub TextMusterUsers(dt As DataTable)
        ' The sending runs on a background worker, so the form stays responsive. The rows and the
        ' worker itself are handed to SendMusterTextMessageFromBackgroundWorker, and the worker
        ' allows progress reports and cancellation.
        Dim bw As New System.ComponentModel.BackgroundWorker With {.WorkerReportsProgress = True, .WorkerSupportsCancellation = True}
        AddHandler bw.DoWork, Sub() SendMusterTextMessageFromBackgroundWorker(dt.Rows.Cast(Of Object).ToList(), bw)
        bw.RunWorkerAsync()
    End Sub

    ' The service client the docked forms were made with.
    Private m_oDockedClient As cXPressEntryAPIServiceInterface = Nothing

    ''' <summary>
    ''' Makes the edit, muster, events, alarms and questionnaire forms, once the service client is connected, and docks each in
    ''' its tab's panel (anew for a new client: the Log In box disposes the old one); the muster tiles take the muster list menu
    ''' and Finish Muster is finished here.
    ''' </summary>
    Friend Sub DockAddEditAndMusterForms()
        Dim sErr As String = ""
        ' Does nothing without a client, when this client's forms are already docked, or when the
        ' service is not connected, so calling it again is harmless.
        If g_cXPEAPIServiceClient Is Nothing OrElse g_cXPEAPIServiceClient Is m_oDockedClient OrElse g_cXPEAPIServiceClient.CheckServiceConnection(False, sErr) <> modXPEDataTypes.CONNECTION_STATUS.SERVICE_CONNECTED Then Exit Sub
        For Each frm As Form In {g_frmAddEditInfo, g_frmMuster, g_frmEvents, g_frmAlarms, g_frmQuestionnaire}
            ' The old forms are disposed before new ones replace the shared references; ?. skips
            ' any that were never made.
            frm?.Dispose()
        Next
        ' Recorded so the check above skips the rebuild until a different client appears.
        m_oDockedClient = g_cXPEAPIServiceClient
        g_frmAddEditInfo = New frmAddEditInfo(g_cXPEAPIServiceClient, g_Settings.AllVariables)
        ' The muster tiles get the muster list context menu, whose handlers are in this file.
        g_frmMuster = New frmMuster(g_cXPEAPIServiceClient, g_Settings.AllVariables) With {.UserContextMenu = cmsMusterList}
        g_frmEvents = New frmEvents(g_cXPEAPIServiceClient, g_Settings.AllVariables)
        g_frmAlarms = New frmAlarms(g_cXPEAPIServiceClient, g_Settings.AllVariables)
        g_frmQuestionnaire = New frmQuestionnaire(g_cXPEAPIServiceClient, g_Settings.AllVariables)
        ' The muster form's Finish Muster button is handled by FinishMuster here.
        AddHandler g_frmMuster.FinishMusterClicked, AddressOf FinishMuster
        For Each kv In {New KeyValuePair(Of Form, Control)(g_frmAddEditInfo, DockPanelAddEdit), New KeyValuePair(Of Form, Control)(g_frmMuster, DockPanelMuster),
                        New KeyValuePair(Of Form, Control)(g_frmEvents, DockPanelEvents), New KeyValuePair(Of Form, Control)(g_frmAlarms, DockPanelAlarms),
                        New KeyValuePair(Of Form, Control)(g_frmQuestionnaire, DockPanelQuestionnaire)}
            ' TopLevel must be False before a form can be added as a child control; it then fills
            ' its panel without a border.
            kv.Key.TopLevel = False
            kv.Key.FormBorderStyle = FormBorderStyle.None
            kv.Key.Dock = DockStyle.Fill
            kv.Value.Controls.Add(kv.Key)
            kv.Key.Show()
        Next
    End Sub

    ' Finishes the muster of this computer's muster site as a new muster, or adds it to one chosen, by dlgFinishMuster.
    Private Sub FinishMuster(sender As Object, e As EventArgs)
        Dim sErr As String = "", md As MusterData = Nothing
        Using dlg As New dlgFinishMuster
            ' The dialog lists existing musters and suggests a name made from the current local
            ' time in the "g" format; any result but OK cancels.
            If dlg.ShowFinishMusterDialog(g_cXPEAPIServiceClient.GetMusters(sErr), "Muster " & Now.ToString("g"), "", md) <> DialogResult.OK Then Exit Sub
        End Using
        ' A positive md.id adds the finish to that existing muster; otherwise a new muster is made
        ' with the name and description given.
        If Not g_cXPEAPIServiceClient.FinishMuster(My.Settings.SelectedMusteringGroup, md.id, md.name, md.description, md.id > 0, sErr) Then MsgBox(sErr)
        ' The muster view is refreshed whether or not finishing succeeded.
        g_frmMuster.FillFilteredMuster()
    End Sub

    ' Logs out the login in use, or asks for one.
    Private Sub LogInOut()
        ' A login ID of -1 means nobody is logged in, so the menu toggles between logging out and
        ' asking for a login.
        If LoggedInUser.LoginID() <> -1 Then
            LoggedInUser.ClearLogin()
            SetLoginInfoToForm(False)
        Else
            ' A nonzero result means a login happened; docking is tried again because the login
            ' may have brought a new connected client.
            If frmLogin.ShowFormLogin(AddressOf SetLoginInfoToForm) <> 0 Then DockAddEditAndMusterForms()
        End If
    End Sub

    Private Sub SetLoginInfoToForm(bLoggedIn As Boolean)
        mnuLogin.Text = If(bLoggedIn, "Log Out (" & LoggedInUser.GetName() & ")", "Log In")
    End Sub

    Private Sub ExitUserToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitUserToolStripMenuItem.Click
        ' Exiting a user needs edit rights. A user without them is offered a login, and the rights
        ' are checked again after it.
        If LoggedInUser.CanEdit = False Then
            GiveOptionToLogin(GetLocalizedResource("frmMain_8912_Only_administrators_can_manually_exit_a_user"))
            If LoggedInUser.CanEdit = False Then Exit Sub
        End If
        If MsgBox(GetLocalizedResource("frmMain_8916_Are_you_sure_you_would_like_to_Exit_this_") & modXpressEntry.g_Settings.NCUser &
                  GetLocalizedResource("frmMain_8916_1__from_All_") & modXpressEntry.g_Settings.NCPluralZone & GetLocalizedResource("frmMain_8916_2"), vbYesNo, "") = vbYes Then
            Dim sErr As String = ""
            Try
                ' Exits m_iSelectedUserID from all zones through the server's reader, recording a
                ' fixed reason text; exceptions are only logged.
                XPE_ExitUser(m_iSelectedUserID, FindOrCreateServerReader(, , ""), GetLocalizedResource("frmMain_8922_Exited_manually_on_Server"),
                                               sErr)
            Catch ex As Exception
                AddToAppSpecificDatabaseLog("ExitUserToolStripMenuItem_Click: " & ex.Message, LOG_TYPE.ERROR)
            End Try
        End If
    End Sub

#End Region

End Class
