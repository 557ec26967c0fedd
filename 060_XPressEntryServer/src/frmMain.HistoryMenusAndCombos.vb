' Runs the activity-history pane of the main form: reversing a record's travel direction,
' exporting the history grid to CSV, choosing hidden columns, colouring rows after binding, sizing
' the filter panels, filling the filter lists from the database and resetting the filter controls.
' The direction flip reads the selected record by the ID in its grid row, swaps its zones in the
' database, re-runs pairing for that record and its paired record, mirrors the swap in the grid,
' then recounts occupancy and refills the grid. Filter lists are refilled only for filters whose
' checkbox is ticked, and the show-deleted box decides whether most of them include deleted rows.
' ResetAHControls unticks the filter checkboxes and collapses each filter panel back to its
' checkbox.
Imports System
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Windows.Forms
Imports System.Data
Imports System.Data.Common
Imports System.Math
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Forms.modFormFunctions
Imports XPressEntryAPIServiceInterface.modAPIInterface
Imports System.IO.Compression
Imports Ralvaria.Certificates
Imports Newtonsoft.Json
Imports Ralvaria.Utilities
Imports Ralvaria.Models


Partial Public Class frmMain
    Inherits Ralvaria.Forms.frmRTLBase

    Private Sub contextMenuItemFlipDirection_Click(sender As Object, e As EventArgs) Handles contextMenuItemFlipDirection.Click

        'ensure allowed

        If XPressEntry.modLoggedInUser.LoggedInUser.CanEdit = False Then
            ' CanEdit is checked again after the login prompt, so a user who logs in with edit
            ' rights there can carry on; the handler exits only if edit rights are still missing.
            GiveOptionToLogin(GetLocalizedResource("frmMain_8963_Only_administrators_can_reverse_travel_direction"))
            If XPressEntry.modLoggedInUser.LoggedInUser.CanEdit = False Then Exit Sub
        End If

        Dim sSql As String = ""
        Dim sErr As String = ""
        Dim tmpdata As DataRowCollection

        ' Nothing in the database changes unless the user answers Yes to this confirmation.
        Dim answer As MsgBoxResult = MsgBox(GetLocalizedResource("frmMain_8967_This_should_only_be_used_to_correct_a_SafetyAttendant_error_Are_you_sure_you_would_like_to_reverse_the_travel_direction_for_this_activity_record"), MsgBoxStyle.YesNo, "")
        ' The record ID comes from the "ID" cell of the selected row; Val turns text that isn't
        ' numeric into 0.
        Dim ID As Integer = Val(dgvActHistory.Item("ID", m_iSelectedRowIndex).Value)
        If answer = MsgBoxResult.Yes Then

            ' Flip the starting and ending zones in the database
            ' Read the current information in the record
            Try
                ' The full record is read before the update so that its original zones, user,
                ' grant state and paired ID are known.
                sSql = "SELECT * from badge_activities where id = " & ID
                tmpdata = GetDataRowsBySQL(sSql, Nothing, Nothing, sErr, -1)
                If tmpdata Is Nothing OrElse tmpdata.Count = 0 Then
                    MsgBox("Could not find badge activity with id: " & ID)
                    Exit Sub
                Else
                    ' A null zone id becomes -1. For example, start 3 and end 7 lead the UPDATE to
                    ' store start 7 and end 3.
                    Dim endZoneId As Integer = NullToInteger(tmpdata(0)("zone_end_id"), -1)
                    Dim startZoneId As Integer = NullToInteger(tmpdata(0)("zone_start_id"), -1)
                    Dim userId As Integer = NullToInteger(tmpdata(0)("user_id"), -1)
                    Dim entryGranted As Boolean = NullToBoolean(tmpdata(0)("entry_granted"))

                    'swap
                    sSql = "UPDATE badge_activities SET updated_at=NOW(), zone_start_id=" & endZoneId & ", zone_end_id=" & startZoneId & " WHERE id=" & ID
                    ' sErr is cleared before each call so a message from an earlier call is not
                    ' carried into this one.
                    sErr = ""
                    ExecuteNonQuery(sSql, sErr, Nothing, Nothing, 0)

                    sErr = ""
                    ' startZoneId still holds the value read before the swap, which is the
                    ' record's new end zone. In the example above, start 3 and end 7 become start
                    ' 7 and end 3, and 3 is passed here.
                    ProcessBadgeActivityPairing(ID, userId, startZoneId, entryGranted, Nothing, Nothing, sErr)

                    ' The paired ID is taken from the row read before the update; a null value
                    ' becomes -1 and skips the paired record.
                    Dim iPairedActivityId As Integer = NullToInteger(tmpdata(0)("paired_activity_id"), -1)

                    If iPairedActivityId <> -1 Then
                        sSql = "SELECT * from badge_activities where id = " & iPairedActivityId
                        sErr = ""
                        Dim tmpdata2 As DataRowCollection
                        tmpdata2 = GetDataRowsBySQL(sSql, Nothing, Nothing, sErr, -1)
                        If tmpdata2 IsNot Nothing AndAlso tmpdata2.Count > 0 Then
                            ' For the paired record, the same argument position receives that
                            ' record's zone_end_id, together with its own user and grant state.
                            startZoneId = NullToInteger(tmpdata2(0)("zone_end_id"), -1)
                            userId = NullToInteger(tmpdata2(0)("user_id"), -1)
                            entryGranted = NullToBoolean(tmpdata2(0)("entry_granted"))
                            sErr = ""
                            ProcessBadgeActivityPairing(iPairedActivityId, userId, startZoneId, entryGranted, Nothing, Nothing, sErr)
                        End If

                    End If

                    ' Swap the starting and ending zones shown in the grid
                    Dim sPairedStartingZone As String = dgvActHistory.Item("End " & g_Settings.NCZone & "", m_iSelectedRowIndex).Value
                    ' Both grid cells are read before either is written, because writing the start
                    ' cell first would lose its old value. The column names are built from
                    ' g_Settings.NCZone.
                    Dim sPairedEndingZone As String = dgvActHistory.Item("Start " & g_Settings.NCZone & "", m_iSelectedRowIndex).Value
                    dgvActHistory.Item("Start " & g_Settings.NCZone & "", m_iSelectedRowIndex).Value = sPairedStartingZone
                    dgvActHistory.Item("End " & g_Settings.NCZone & "", m_iSelectedRowIndex).Value = sPairedEndingZone

                    ' Zone occupancy is recomputed once the record's zones have changed.
                    UpdateZoneOccupancies(Nothing)

                    'refresh
                    Dim mainNode As TreeNode = FindHighlightedMainNode()

                    ' The grid is refilled from the highlighted tree node. The second argument is
                    ' the "first view selected" test only when the node's image index is 0 and is
                    ' False otherwise, and the record count is capped by the user setting.
                    FillFilteredActivity(mainNode, IIf(mainNode.ImageIndex = 0, cboFilterView.SelectedIndex = 0, False),
                                     My.Settings._filter_activity_max_records, Nothing)
                End If

            Catch ex As Exception
                ' Any exception from the read, the update or the refresh is shown in a message
                ' box.
                MsgBox(ex.Message)
            End Try

        End If

    End Sub

    Private Sub ExportDataAsCSVToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ExportDataAsCSVToolStripMenuItem1.Click
        SaveFileDialog1.Title = GetLocalizedResource("frmMain_10269_Save_Activity_as_CSV")
        SaveFileDialog1.Filter = "CSV Files(*.CSV)|*.CSV| All files (*.*)|*.*"
        If SaveFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' The export writes the whole dgvActHistory grid to the chosen file.
            ExportGridDataToCSV(SaveFileDialog1.FileName, dgvActHistory)
        End If
    End Sub

    ''' <summary>
    ''' Performs the same export as the handler above but is wired to a second menu item.
    ''' </summary>
    Private Sub ExportDataAsCSVToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExportDataAsCSVToolStripMenuItem.Click
        SaveFileDialog1.Title = GetLocalizedResource("frmMain_10269_Save_Activity_as_CSV")
        SaveFileDialog1.Filter = "CSV Files(*.CSV)|*.CSV| All files (*.*)|*.*"
        If SaveFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            ExportGridDataToCSV(SaveFileDialog1.FileName, dgvActHistory)
        End If
    End Sub

    ''' <summary>
    ''' This handler serves both set-visible-columns menu items.
    ''' </summary>
    Private Sub SetVisibleColumnsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SetVisibleColumnsToolStripMenuItem.Click, SetVisibleColumns2ToolStripMenuItem.Click
        Dim HiddenActivityColumnIndexes As List(Of Integer) = New List(Of Integer)
        ' The dialog fills the list with the indexes of hidden columns, and they are saved only
        ' when it returns OK.
        If My.Forms.frmSetVisiblecolumns.ShowSetVisibleColumns(dgvActHistory, HiddenActivityColumnIndexes) = Windows.Forms.DialogResult.OK Then
            Dim sCol As String = ""
            For Each iCol As Integer In HiddenActivityColumnIndexes
                sCol &= iCol & ","
            Next
            ' The indexes are joined into a comma list. For example, 2 and 5 give "2,5," and then
            ' "2,5" after the trim, while an empty list gives an empty string.
            sCol = sCol.TrimEnd(CChar(","))
            My.Settings._display_hidden_activity_columns = sCol

            ' The setting is saved first, and SetActivityViewHiddenColumns then applies the stored
            ' list to the grid.
            My.Settings.Save()
            SetActivityViewHiddenColumns()
        End If

    End Sub

    Private Sub chkShowDeleted_CheckedChanged(sender As Object, e As EventArgs) Handles chkAHShowDeleted.CheckedChanged
        ' Ticking or unticking the show-deleted box reloads the ticked filter lists with or
        ' without deleted rows.
        FillActivityHistoryComboboxes(chkAHShowDeleted.Checked)
    End Sub

    Private Sub cboAHUsers_KeyUp(sender As Object, e As KeyEventArgs) Handles cboAHUsers.KeyUp
        Dim cbo As ComboBox = CType(sender, ComboBox)
        If e.KeyCode = Keys.Enter Then
            ' Pressing Enter in the user combo opens its drop-down list.
            cbo.DroppedDown = True
        End If
    End Sub

    Private Sub dgvActHistory_DataBindingComplete(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewBindingCompleteEventArgs) Handles dgvActHistory.DataBindingComplete

        ' Red highlighting for deleted rows needs the show-deleted box ticked, the paired view off
        ' and a "Deleted" column present, so the "Deleted" cell is only looked up when the column
        ' exists.
        Dim deletedUsersExist As Boolean = chkAHShowDeleted.Checked AndAlso Not chkAHPairedActivities.Checked AndAlso dgvActHistory.Columns.Contains("Deleted")

        For Each row As Windows.Forms.DataGridViewRow In dgvActHistory.Rows

            ' Colours are applied in priority order: a deleted row is red, otherwise a denied row
            ' is orange, otherwise white. White also clears any colour left from an earlier
            ' binding.
            If deletedUsersExist AndAlso NullToString(row.Cells("Deleted").Value, "") = "Yes" Then
                row.DefaultCellStyle.BackColor = Color.Red
            ElseIf NullToString(row.Cells("Access Granted").Value, "") = "False" Then
                row.DefaultCellStyle.BackColor = Color.Orange
            Else
                row.DefaultCellStyle.BackColor = Color.White
            End If

        Next

    End Sub

    Private Sub FlowLayoutPanel2_Resize(sender As Object, e As EventArgs) Handles FlowLayoutPanel2.Resize
        For Each ctl As Control In FlowLayoutPanel2.Controls
            ' Each child is sized to the panel width minus 2, with a further 17 removed when the
            ' vertical scrollbar shows. For example, a panel 300 wide gives 298, or 281 with the
            ' scrollbar.
            Dim w As Integer = FlowLayoutPanel2.Width - 2
            If FlowLayoutPanel2.VerticalScroll.Visible Then
                w = w - 17
            End If
            ctl.Width = w
        Next
    End Sub

    Private Sub FillActivityHistoryComboboxes(ByVal bShowDeleted As Boolean)
        Dim dbConn As DbConnection = Nothing
        Dim dbCmd As DbCommand = Nothing
        Try
            ' One connection, opened with ReadOnlyString() appended to the connection string, is
            ' shared by every list fill and is closed in the Finally block.
            dbConn = NewDBConnection(g_sConn & ReadOnlyString())
            dbConn.Open()
            dbCmd = NewDbCommand("", dbConn)

            ' Each list is cleared and refilled only when its filter checkbox is ticked; unticked
            ' filters keep their current contents.
            If chkCompany.Checked Then
                cboAHCompanies.Items.Clear()
                If bShowDeleted Then
                    dbCmd.CommandText = "SELECT id,name FROM companies ORDER BY name"
                Else
                    dbCmd.CommandText = "SELECT id,name FROM companies WHERE deleted_at IS NULL ORDER BY name"
                End If
                Call FillComboOrListFromDbCmd(cboAHCompanies, dbCmd.CommandText, dbConn)
            End If

            If chkUser.Checked Then
                cboAHUsers.Items.Clear()
                ' The display name is last name, a comma, first name and then a space plus the
                ' middle initial; an empty or null mi adds nothing.
                Dim builder As String = "last_name || ', ' || first_name || CASE WHEN (mi='' or mi IS NULL) THEN '' WHEN mi != '' THEN ' ' || mi END"
                If bShowDeleted Then
                    dbCmd.CommandText = "SELECT id," & builder & " AS name FROM users ORDER BY last_name ASC, first_name ASC"
                Else
                    dbCmd.CommandText = "SELECT id," & builder & " AS name FROM users WHERE deleted_at IS NULL ORDER BY last_name ASC, first_name ASC"
                End If
                Call FillComboOrListFromDbCmd(cboAHUsers, dbCmd.CommandText, dbConn)
            End If

            If chkBadgeNo.Checked Then
                ' The badge filter is free text, so it is only emptied.
                txtAHBadge.Text = ""
            End If

            If chkReader.Checked Then
                cboAHReaders.Items.Clear()
                ' Readers exclude deleted rows whether or not bShowDeleted is set.
                dbCmd.CommandText = "SELECT id,name FROM readers WHERE deleted_at IS NULL ORDER BY name"
                Call FillComboOrListFromDbCmd(cboAHReaders, dbCmd.CommandText, dbConn)
            End If

            If chkDoor.Checked Then
                cboAHDoors.Items.Clear()
                If bShowDeleted Then
                    dbCmd.CommandText = "SELECT id,name FROM doors ORDER BY name"
                Else
                    dbCmd.CommandText = "SELECT id,name FROM doors WHERE deleted_at IS NULL ORDER BY name"
                End If
                Call FillComboOrListFromDbCmd(cboAHDoors, dbCmd.CommandText, dbConn)
            End If

            If chkZones.Checked Then
                lstAHZones.Items.Clear()
                'Always disp all but OUTSIDE
                If bShowDeleted Then
                    ' Zones with zone_outside = 1 are left out in both branches.
                    dbCmd.CommandText = "SELECT id,zones.name FROM zones WHERE zones.zone_outside <> 1 ORDER BY zones.name"
                Else
                    dbCmd.CommandText = "SELECT id,zones.name FROM zones WHERE deleted_at IS NULL AND zones.zone_outside <> 1 ORDER BY zones.name"
                End If
                Call FillComboOrListFromDbCmd(lstAHZones, dbCmd.CommandText, dbConn)
            End If

            If chkAHBadgeTypes.Checked Then
                cboAHBadgeTypes.Items.Clear()
                If bShowDeleted Then
                    dbCmd.CommandText = "SELECT id,name FROM badge_types ORDER BY name"
                Else
                    dbCmd.CommandText = "SELECT id,name FROM badge_types WHERE deleted_at IS NULL ORDER BY name"
                End If
                Call FillComboOrListFromDbCmd(cboAHBadgeTypes, dbCmd.CommandText, dbConn)
            End If

        Catch ex As Exception
            ' The message includes the command text that was running when the error occurred, if a
            ' command was created.
            MsgBox("FillAHCbos: " & If(dbCmd Is Nothing, "", dbCmd.CommandText) & vbNewLine & ex.Message)
        Finally
            ' The Finally block closes the command and connection on both success and error.
            CloseCmdAndConn(dbCmd, dbConn)
        End Try
    End Sub

    Private Sub ResetAHControls()

        chkCompany.Checked = False
        chkDate.Checked = False
        chkDoor.Checked = False
        chkZones.Checked = False
        chkReader.Checked = False
        chkUser.Checked = False
        chkBadgeNo.Checked = False
        chkAHBadgeTypes.Checked = False

        dtpAHFrom.Enabled = False
        dtpAHTo.Enabled = False

        ' Each panel shrinks to one pixel below its checkbox, hiding the filter controls under it.
        ' For example, a checkbox bottom of 20 gives a height of 21.
        pnlAHFilterDate.Height = chkDate.Bottom + 1
        pnlAHFilterCompany.Height = chkCompany.Bottom + 1
        pnlAHFilterDoor.Height = chkDoor.Bottom + 1
        pnlAHFilterZones.Height = chkZones.Bottom + 1
        pnlAHFilterReader.Height = chkReader.Bottom + 1
        pnlAHFilterUser.Height = chkUser.Bottom + 1
        pnlAHFilterBadge.Height = chkBadgeNo.Bottom + 1
        pnlAHFilterBadgeTypes.Height = chkAHBadgeTypes.Bottom + 1

        ' A SelectedIndex of -1 clears the selection, and each control is disabled to match its
        ' unticked checkbox.
        cboAHCompanies.SelectedIndex = -1
        cboAHCompanies.Enabled = False

        cboAHDoors.SelectedIndex = -1
        cboAHDoors.Enabled = False

        lstAHZones.SelectedIndex = -1
        lstAHZones.Enabled = False

        cboAHReaders.SelectedIndex = -1
        cboAHReaders.Enabled = False

        cboAHUsers.SelectedIndex = -1
        cboAHUsers.Enabled = False

        txtAHBadge.Text = ""
        txtAHBadge.Enabled = False

    End Sub

End Class
