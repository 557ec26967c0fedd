' Runs the main form's activity and messages panels. The filtered activity view is shown either as
' an image list, filled by LoadFilteredActivityListView, or as a grid, and a saved checkbox
' setting decides which is visible. Each refresh goes through FillFilteredActivity with the saved
' record limit. The two settings panels copy saved values into their controls when opened and
' write them back only on Save, which then reloads the matching view. Acknowledging messages
' writes to the database and re-queries the message and alarm counts that the status bar label
' shows. Files added for download are stored as records, and picking one fills its default install
' arguments.
Option Explicit On

Imports Ralvaria.utilities.Logging
Imports Ralvaria.models.shared

Imports XPressEntryAPIServiceInterface


Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Utilities.General

Imports Ralvaria.Forms
Imports Ralvaria.Forms.modFormFunctions
Imports Newtonsoft.Json

Imports System.Runtime.InteropServices

Partial Public Class frmMain
    Inherits Ralvaria.Forms.frmRTLBase

    ''' <summary>
    ''' Refreshes the elapsed-time column of the filtered activity grid from each row's sign-in
    ''' time. The sign-in string is held in the Tag of the "time entered" cell, not in its Value,
    ''' and the elapsed time is written to the cell just to its right.
    ''' </summary>
    Private Sub UpdateUsersTimeInside_DataGridView()
        '------------------
        'Update all fields with timestamps in them that are for users who's time record view is on
        '------------------
        Dim i As Integer
        Dim fldTimeInField As DataGridViewColumn
        Dim dSign_In As DateTime
        Dim tTimeInside As TimeSpan

        If dgvFilteredAct.RowCount > 0 Then

            'Find the index of the field that has the time in constant
            For Each fldTimeInField In dgvFilteredAct.Columns
                ' If no header matches, i stays 0, so the Tag of the first column is read and the
                ' second column is written.
                If fldTimeInField.HeaderText = GetLocalizedResource("frmMain_4185_Time_Entered") Then i = fldTimeInField.Index
            Next

            'Loop through every user, calculate the time spent on premises, and fill the cell with that value
            For Each cDGVRow As DataGridViewRow In dgvFilteredAct.Rows

                Dim sTimeSignedInString As String = CStr(cDGVRow.Cells(i).Tag)

                ' A blank or unparsable Tag leaves that row's elapsed cell unchanged.
                If sTimeSignedInString IsNot Nothing AndAlso sTimeSignedInString <> "" AndAlso IsDate(sTimeSignedInString) Then

                    ' The stored time is converted to local time so that it can be subtracted from
                    ' DateTime.Now, which is local.
                    dSign_In = NullToDate(sTimeSignedInString).ToLocalTime

                    tTimeInside = DateTime.Now.Subtract(dSign_In)

                    ' Whole days are folded into the hours so that stays longer than a day still
                    ' read correctly. For example, 1 day 2 h 5 min 7 s gives 26 + "05" + "07",
                    ' shown as "26:05:07". A negative span, from a sign-in time in the future,
                    ' gives negative parts.
                    Dim sTimeSpent As String = (tTimeInside.Hours + tTimeInside.Days * 24).ToString("00") & ":" & tTimeInside.Minutes.ToString("0#") & ":" & tTimeInside.Seconds.ToString("0#")

                    Try
                        ' This fails when the time column is the last one and i + 1 does not
                        ' exist. The exception is swallowed, so that row simply gets no elapsed
                        ' value.
                        cDGVRow.Cells(i + 1).Value = sTimeSpent
                    Catch ex As Exception
                        'Catching a wrong datagrid column names
                    End Try

                End If

            Next

        End If

    End Sub
    ''' <summary>
    ''' Fills lsv with activity rows for the selected tree node, filter text, start time and record
    ''' limit, and returns whether any rows were added. When conn is Nothing, a read-only connection
    ''' is opened here and closed in Finally. A caller's connection is used but left open. Row
    ''' images are added to ils, and the height of ils picks the item layout.
    ''' </summary>
    Public Function LoadFilteredActivityListView(ByVal tnSelectedNode As TreeNode, ByRef lsv As ListView, ByVal ils As ImageList, ByVal dMoreRecentThan As DateTime, ByVal sFilterText As String, ByVal iRecordLimit As Integer, ByVal conn As System.Data.Common.DbConnection) As LIST_LOAD
        Dim NewItem As ListViewItem
        Dim dt As DataTable = Nothing
        Dim iNewImage As Integer = 0

        Dim sSQL As String = ""
        Dim bCreatedConnection As Boolean = False

        ' The default result stands if the query fails, because the Catch block does not set a
        ' result.
        LoadFilteredActivityListView = LIST_LOAD.LL_NO_ACTIVITIES_EXIST
        sSQL = GetActivitySQLForMainView(CreateWhereSQLForFilteredAct(tnSelectedNode, sFilterText), dMoreRecentThan, iRecordLimit)

        Try

            If conn Is Nothing Then
                bCreatedConnection = True
                ' ReadOnlyString is appended to the global connection string so that this query
                ' runs on a read-only connection.
                conn = NewDBConnection(g_sConn & ReadOnlyString, DB_TYPES.UNSPECIFIED)
                conn.Open()
            End If


            dt = GetDataTableBySQL(sSQL, conn, Nothing, "")

            ' The list is cleared even when the query returns no table, so old rows never stay on
            ' screen.
            lsv.Items.Clear()
            If dt IsNot Nothing Then
                lsv.BeginUpdate()
                lsv.SuspendLayout()

                For Each row As DataRow In dt.Rows
                    ' Rows with a null id are skipped entirely, because both the image lookup and
                    ' the item Tag need the id.
                    If row("id") IsNot DBNull.Value Then
                        'Add the image
                        iNewImage = FillImageListFromDB(CInt(row("id")), ils, conn, Nothing)
                        ' The plain item holds only the name, cut to 35 characters. The 50-pixel
                        ' branch replaces this item, and the 100-pixel branch adds sub items to
                        ' it.
                        NewItem = New ListViewItem(Mid(NullToString(row("user_name"), ""), 1, 35), iNewImage)

                        Dim sTimestamp As String = ""
                        Try
                            ' The timestamp is parsed, converted to local time and formatted with
                            ' the display setting. Any parse or format failure falls back to the
                            ' raw database text.
                            sTimestamp = Format(Date.Parse(Format(row("timestamp"), "")).ToLocalTime, g_Settings.TimestampDisplayFormat)
                        Catch ex As Exception
                            sTimestamp = CType(NullToString(row("timestamp"), ""), String)
                        End Try

                        'Add the sub items
                        If ils.ImageSize.Height = 50 Then
                            ' Each field gets 35 spaces appended and is then cut to a fixed width
                            ' (45 or 35), so the fields line up in columns. For example, a
                            ' 10-character name becomes exactly 45 characters.
                            Dim Name_WithSpaces As String = Mid(NullToString(row("user_name"), "") & "                                   ", 1, 45)
                            Dim Timestamp_WithSpaces As String = Mid(sTimestamp & "                                   ", 1, 35)
                            Dim Door_WithSpaces As String = Mid(g_Settings.NCDoor & ": " & NullToString(row("door_name"), "") & "                                   ", 1, 45)
                            Dim Reader_WithSpaces As String = Mid(GetLocalizedResource("reader_colon") & NullToString(row("reader_name"), "") & "                                   ", 1, 35)
                            Dim ZoneStart_WithSpaces As String = Mid(GetLocalizedResource("frmMain_4041_Start_") & g_Settings.NCZone & ": " & NullToString(row("zone_start_name"), "") & "                                   ", 1, 45)
                            Dim ZoneEnd_WithSpaces As String = Mid(GetLocalizedResource("frmMain_4042_End_") & g_Settings.NCZone & ": " & NullToString(row("zone_end_name"), "") & "                                   ", 1, 35)

                            ' In the 50-pixel layout, pairs of padded fields are packed into the
                            ' item text and two sub items.
                            NewItem = New ListViewItem(Name_WithSpaces & "  " & Timestamp_WithSpaces, iNewImage)
                            NewItem.SubItems.Add(Door_WithSpaces & "  " & Reader_WithSpaces)
                            NewItem.SubItems.Add(ZoneStart_WithSpaces & "  " & ZoneEnd_WithSpaces)
                        ElseIf ils.ImageSize.Height = 100 Then
                            ' In the 100-pixel layout, each field gets its own sub item, cut to 35
                            ' characters. Any other image height leaves only the name.
                            NewItem.SubItems.Add(Mid(sTimestamp, 1, 35))
                            NewItem.SubItems.Add(Mid(GetLocalizedResource("frmMain_4041_Start_") & g_Settings.NCZone & ": " & NullToString(row("zone_start_name"), ""), 1, 35))
                            NewItem.SubItems.Add(Mid(GetLocalizedResource("frmMain_4042_End_") & g_Settings.NCZone & ": " & NullToString(row("zone_end_name"), ""), 1, 35))
                            NewItem.SubItems.Add(Mid(g_Settings.NCDoor & ": " & NullToString(row("door_name"), ""), 1, 35))
                            NewItem.SubItems.Add(Mid(GetLocalizedResource("reader_colon") & NullToString(row("reader_name"), ""), 1, 35))
                        End If

                        ' The row id in the Tag is what the right-click handler reads as the
                        ' selected user.
                        NewItem.Tag = row("id")

                        lsv.Items.Add(NewItem)
                    End If
                Next
                lsv.EndUpdate()
                lsv.ResumeLayout()
            End If

            ' The result depends on the items actually added, so a table whose rows all have null
            ' ids still reports no activities.
            If lsv.Items.Count > 0 Then
                LoadFilteredActivityListView = LIST_LOAD.LL_ACTIVITIES_EXIST
            Else
                LoadFilteredActivityListView = LIST_LOAD.LL_NO_ACTIVITIES_EXIST
            End If

        Catch ex As Exception
            ' Err.Number 52 gets its own message, about a corrupt picture field. Every other error
            ' shows the exception text.
            If Err.Number = 52 Then
                MsgBox(GetLocalizedResource("frmMain_3243_Database_picture_field_is_corruptImages_can_not_display_For_support_contactRalvaria_at_wwwRalvariacom"))
            Else
                MsgBox(GetLocalizedResource("frmMain_4506_Error_Loading_Activity_Records_") & ex.Message & vbNewLine & GetLocalizedResource("frmMain_3142_For_support_contact_Ralvaria_at_wwwRalvariacom"))
            End If

        Finally
            ' Only a connection created above is closed and disposed. A connection passed in by
            ' the caller is never touched here.
            If bCreatedConnection AndAlso conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Hides the filtered settings panel. With bSaveSettings, it persists the panel values and
    ''' switches between list view and grid. With bUpdateDisplay, it reloads the filtered activity
    ''' for the highlighted node.
    ''' </summary>
    Private Sub grbFilteredActivityLostFocus(ByVal bSaveSettings As Boolean, ByVal bUpdateDisplay As Boolean)
        grbFilteredSettings.Visible = False

        If bSaveSettings Then
            lsvFilteredAct.Visible = chkShowImagesFilteredAct.Checked
            dgvFilteredAct.Visible = (chkShowImagesFilteredAct.Checked = False)

            My.Settings._filter_activity_time_constant = cboFilteredTimeFilter.SelectedIndex
            ' Val turns non-numeric text into 0, for example "abc" gives 0. The LostFocus handler
            ' normally restores a positive value before Save is clicked.
            My.Settings._filter_activity_max_records = CInt(Val(txtFilteredMaxRecords.Text))
            My.Settings._display_filtered_activity_images = chkShowImagesFilteredAct.Checked
            My.Settings.Save()

            ' The flag stops cboFilterView_SelectedIndexChanged from reloading while item 1's
            ' caption is replaced with the new time window name.
            m_bFillingFields = True
            cboFilterView.Items.Item(1) = GetLocalizedResource("frmMain_4597_Activity_") & GetNameFromCboFilterIndex(My.Settings._filter_activity_time_constant) & ")"
            m_bFillingFields = False
        End If

        If bUpdateDisplay Then
            Dim tnSelected As TreeNode = FindHighlightedMainNode()
            ' The flag passed on is True only when the highlighted node has image index 0 and the
            ' filter view combo is on its first entry.
            FillFilteredActivity(tnSelected, CType(IIf(tnSelected.ImageIndex = 0, (cboFilterView.SelectedIndex = 0), False), Boolean), My.Settings._filter_activity_max_records, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Hides the recent settings panel. On save, it persists the values and reloads the recent grid
    ''' with the new time window and limit. Without save, nothing is reloaded.
    ''' </summary>
    Private Sub grbRecentFilterLostFocus(ByVal bSaveSettings As Boolean)
        grbRecentSettings.Visible = False

        If bSaveSettings Then
            My.Settings._recent_activity_time_constant = cboRecentFilterTime.SelectedIndex
            My.Settings._recent_activity_max_records = CInt(Val(txtRecentMaxRecords.Text))
            My.Settings._display_recent_activity_images = chkShowImagesRecentAct.Checked
            My.Settings.Save()

            ' The rows are cleared before LoadDataGrid refills the grid.
            dgvRecentAct.Rows.Clear()

            LoadDataGrid(Nothing, dgvRecentAct, ConvertCboFilterIndexToDate(My.Settings._recent_activity_time_constant), "", My.Settings._recent_activity_max_records, chkShowImagesRecentAct.Checked, False, Nothing)
            lblRecentAct.Text = GetLocalizedResource("frmMain_1010_Activity_Occurring_in_Last_") & GetNameFromCboFilterIndex(My.Settings._recent_activity_time_constant)
        End If

    End Sub
    ''' <summary>
    ''' Clears the filter and reloads. The check skips the reload when the filter is already off,
    ''' that is, when the text is empty and the label is hidden.
    ''' </summary>
    Private Sub TurnFilterOff()
        Dim tnSelected As TreeNode

        If txtFilterText.Text <> "" Or lblFilterOn.Visible = True Then
            lblFilterOn.Visible = False
            txtFilterText.Text = ""

            lblFilterOn.Text = GetLocalizedResource("frmMain_4666_Filtered_on")

            tnSelected = FindHighlightedMainNode()
            Call FillFilteredActivity(tnSelected, CType(IIf(tnSelected.ImageIndex = 0, (cboFilterView.SelectedIndex = 0), False), Boolean), My.Settings._filter_activity_max_records, Nothing)
        End If

    End Sub
    ''' <summary>
    ''' Applies the text in txtFilterText as the activity filter. Empty text is treated as clearing
    ''' the filter.
    ''' </summary>
    Private Sub TurnFilterOn()
        Dim tnSelected As TreeNode

        If txtFilterText.Text = "" Then
            TurnFilterOff()

        ElseIf InStr(txtFilterText.Text, "'") > 0 OrElse InStr(txtFilterText.Text, """") > 0 Then
            Call MsgBox(GetLocalizedResource("frmMain_4678_Filter_contains_invalid_characters"))
            SetFocusToTextBox(txtFilterText)

        Else
            ' The label shows the active filter text and stays visible until TurnFilterOff hides
            ' it.
            lblFilterOn.Text = GetLocalizedResource("frmMain_4681_Filtered_on_") & txtFilterText.Text
            lblFilterOn.Visible = True
            tnSelected = FindHighlightedMainNode()
            Call FillFilteredActivity(tnSelected, CType(IIf(tnSelected.ImageIndex = 0, (cboFilterView.SelectedIndex = 0), False), Boolean), My.Settings._filter_activity_max_records, Nothing)
        End If

    End Sub

    Private Sub btnFilterOn_Click(sender As Object, e As EventArgs) Handles btnFilterOn.Click
        TurnFilterOn()
    End Sub

    Private Sub btnFilterClear_Click(sender As Object, e As EventArgs) Handles btnFilterClear.Click, contextMenuItemClearFilter.Click
        TurnFilterOff()
    End Sub

    Private Sub txtFilterText_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtFilterText.KeyPress
        ' Marking the key handled stops the text box from processing the Enter key itself, so
        ' Enter only applies the filter.
        If e.KeyChar = ChrW(Keys.Enter) Then
            e.Handled = True
            TurnFilterOn()
        End If
    End Sub

    Private Sub lblFilterOn_MouseClick(sender As Object, e As MouseEventArgs) Handles lblFilterOn.MouseClick
        ' The menu opened here holds the clear-filter item, which is wired to
        ' btnFilterClear_Click.
        If e.Button = MouseButtons.Right Then cmsFilterOff.Show(lblFilterOn, e.Location)
    End Sub

    Private Sub btnFilteredSettings_Click(sender As Object, e As EventArgs) Handles btnFilteredSettings.Click
        ' Loading the saved values each time the panel opens means that Cancel, which saves
        ' nothing, shows the stored settings again on the next open.
        cboFilteredTimeFilter.SelectedIndex = My.Settings._filter_activity_time_constant
        txtFilteredMaxRecords.Text = CStr(My.Settings._filter_activity_max_records)
        grbFilteredSettings.Visible = True
        grbFilteredSettings.BringToFront()
    End Sub

    Private Sub btnFilteredSettingsSave_Click(sender As Object, e As EventArgs) Handles btnFilteredSettingsSave.Click
        grbFilteredActivityLostFocus(True, True)
    End Sub

    Private Sub btnFilteredSettingsCancel_Click(sender As Object, e As EventArgs) Handles btnFilteredSettingsCancel.Click
        ' Cancel only hides the panel. Nothing is saved or reloaded.
        grbFilteredActivityLostFocus(False, False)
    End Sub

    Private Sub btnRecentSettings_Click(sender As Object, e As EventArgs) Handles btnRecentSettings.Click
        ' The recent panel is loaded from the saved values in the same way as the filtered panel.
        cboRecentFilterTime.SelectedIndex = My.Settings._recent_activity_time_constant
        txtRecentMaxRecords.Text = CStr(My.Settings._recent_activity_max_records)
        grbRecentSettings.Visible = True
        grbRecentSettings.BringToFront()
    End Sub

    Private Sub btnRecentSettingsSave_Click(sender As Object, e As EventArgs) Handles btnRecentSettingsSave.Click
        grbRecentFilterLostFocus(True)
    End Sub

    Private Sub btnRecentSettingsCancel_Click(sender As Object, e As EventArgs) Handles btnRecentSettingsCancel.Click
        grbRecentFilterLostFocus(False)
    End Sub

    ' A max-records entry that is not a positive number falls back to the saved value.
    Private Sub txtFilteredMaxRecords_LostFocus(sender As Object, e As EventArgs) Handles txtFilteredMaxRecords.LostFocus
        ' Val returns 0 for non-numeric text, so "abc" and "-5" both bring back the saved limit.
        If Val(txtFilteredMaxRecords.Text) <= 0 Then txtFilteredMaxRecords.Text = CStr(My.Settings._filter_activity_max_records)
    End Sub

    Private Sub txtRecentMaxRecords_LostFocus(sender As Object, e As EventArgs) Handles txtRecentMaxRecords.LostFocus
        If Val(txtRecentMaxRecords.Text) <= 0 Then txtRecentMaxRecords.Text = CStr(My.Settings._recent_activity_max_records)
    End Sub

    ''' <summary>
    ''' The guard flags ignore changes made while the form loads or while fields are filled in code.
    ''' A user change is saved at once and the view is reloaded without saving the panel again.
    ''' </summary>
    Private Sub chkShowImagesFilteredAct_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowImagesFilteredAct.CheckedChanged
        If m_bLoadingForm Or m_bFillingFields Then Exit Sub
        lsvFilteredAct.Visible = chkShowImagesFilteredAct.Checked
        dgvFilteredAct.Visible = Not chkShowImagesFilteredAct.Checked
        My.Settings._display_filtered_activity_images = chkShowImagesFilteredAct.Checked
        My.Settings.Save()
        grbFilteredActivityLostFocus(False, True)
    End Sub

    ''' <summary>
    ''' A change of view reloads the filtered activity without saving anything. Caption edits under
    ''' m_bFillingFields are ignored.
    ''' </summary>
    Private Sub cboFilterView_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboFilterView.SelectedIndexChanged
        If m_bLoadingForm Or m_bFillingFields Then Exit Sub
        grbFilteredActivityLostFocus(False, True)
    End Sub

    Private Sub chkShowImagesRecentAct_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowImagesRecentAct.CheckedChanged
        If m_bLoadingForm Or m_bFillingFields Then Exit Sub
        My.Settings._display_recent_activity_images = chkShowImagesRecentAct.Checked
        My.Settings.Save()
        ' The refresh handler is reused so that the recent grid is reloaded with the new image
        ' setting.
        btnExitEntryActivityRefresh_Click(sender, e)
    End Sub

    Private Sub btnExitEntryActivityRefresh_Click(sender As Object, e As EventArgs) Handles btnExitEntryActivityRefresh.Click
        ' The recent grid always reloads from the saved time window and limit, not from values
        ' still unsaved in the panel, and with the checkbox's current image setting.
        LoadDataGrid(Nothing, dgvRecentAct, ConvertCboFilterIndexToDate(My.Settings._recent_activity_time_constant), "", My.Settings._recent_activity_max_records, chkShowImagesRecentAct.Checked, False, Nothing)
    End Sub

    Private Sub btnRefreshEntryExit_Click(sender As Object, e As EventArgs) Handles btnRefreshEntryExit.Click
        UpdateDisplay(True)
    End Sub

    ' A right click on a listed user opens the exit menu for that user; Exit is offered only in the
    ' occupancy view, where each row is a user inside.
    Private Sub dgvFilteredAct_MouseClick(sender As Object, e As MouseEventArgs) Handles dgvFilteredAct.MouseClick
        Dim hti As DataGridView.HitTestInfo = dgvFilteredAct.HitTest(e.X, e.Y)
        If e.Button = MouseButtons.Right AndAlso hti.RowIndex >= 0 Then
            ' The user id is read from grid column 8. Val gives 0 for an empty or non-numeric
            ' cell, and an id of 0 makes the menu's Opening handler cancel.
            m_iSelectedUserID = CInt(Val(dgvFilteredAct.Rows(hti.RowIndex).Cells(8).Value))
            ContextMenuStripExitUser.Show(dgvFilteredAct, e.Location)
        End If
    End Sub

    Private Sub lsvFilteredAct_MouseClick(sender As Object, e As MouseEventArgs) Handles lsvFilteredAct.MouseClick
        Dim lvi As ListViewItem = lsvFilteredAct.GetItemAt(e.X, e.Y)
        If e.Button = MouseButtons.Right AndAlso lvi IsNot Nothing Then
            ' The list item's Tag holds the row id set in LoadFilteredActivityListView.
            m_iSelectedUserID = CInt(Val(lvi.Tag))
            ContextMenuStripExitUser.Show(lsvFilteredAct, e.Location)
        End If
    End Sub

    Private Sub ContextMenuStripExitUser_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStripExitUser.Opening
        ExitUserToolStripMenuItem.Visible = Not m_bHideExitUser
        ' The menu does not open when no valid id is selected.
        e.Cancel = (m_iSelectedUserID <= 0)
    End Sub

    ' The status bar shows the unread messages, or the unacknowledged alarms while there are any
    ' (a click then opens the alarms tab).
    Private Sub UpdateMessagesAlert()
        ' Messages count as unread when acknowledged is 0 or NULL. Alarms, below, count only when
        ' acknowledged is exactly 0.
        m_NumMessages = ExecuteScalarQuery("SELECT COUNT(id) FROM messages WHERE deleted_at IS NULL AND (acknowledged = 0 OR acknowledged IS NULL)")
        UpdateAlarmsCount()
    End Sub

    Private Sub UpdateAlarmsCount()
        m_NumAlarms = ExecuteScalarQuery("SELECT COUNT(id) FROM alarm_activities WHERE deleted_at IS NULL AND acknowledged = 0")
        ' Alarms take priority on the label. For example, 2 alarms and 5 messages show the alarm
        ' tab name with 2 in red, and 0 alarms with 0 messages show the messages tab name with 0
        ' in the normal text colour.
        m_bAlarmsTabOn = m_NumAlarms > 0
        tslblMessages.Text = If(m_bAlarmsTabOn, tabAlarms.Text & ": " & m_NumAlarms, tabMessages.Text & ": " & m_NumMessages)
        tslblMessages.ForeColor = If(m_bAlarmsTabOn OrElse m_NumMessages > 0, Color.Red, SystemColors.ControlText)
    End Sub

    Private Sub tslblMessages_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tslblMessages.Click
        If m_bAlarmsTabOn Then
            tcMainTabs.SelectTab(tabAlarms)
        Else
            tcMainTabs.SelectTab(tabMessages)
        End If
    End Sub

    ''' <summary>
    ''' Bolds rows whose bound acknowledged value is False. The bold font is created once and cached
    ''' in fMessagesBold. Acknowledged rows get the regular font in the selection handler, not here.
    ''' </summary>
    Private Sub dgvMessages_CellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs) Handles dgvMessages.CellFormatting

        If fMessagesBold Is Nothing Then fMessagesBold = New Font(dgvMessages.DefaultCellStyle.Font, FontStyle.Bold)

        If dgvMessages.Rows(e.RowIndex).DataBoundItem("acknowledged") = False Then
            dgvMessages.Rows(e.RowIndex).DefaultCellStyle.Font = fMessagesBold
        End If

    End Sub

    Private Sub dgvMessages_MouseUp(sender As Object, e As MouseEventArgs) Handles dgvMessages.MouseUp
        Dim dgvr As DataGridViewRow = Nothing

        ' A right click on a row offers only the action opposite to the row's current state. A
        ' click outside the rows opens no menu.
        If e.Button = MouseButtons.Right Then
            Dim hti As DataGridView.HitTestInfo = dgvMessages.HitTest(e.Location.X, e.Location.Y)

            If hti.RowIndex >= 0 Then dgvr = dgvMessages.Rows(hti.RowIndex)

            If dgvr IsNot Nothing Then

                If Not dgvr.DataBoundItem("acknowledged") Then
                    MarkAcknowledgedToolStripMenuItem.Visible = True
                    MarkUnacknowledgedToolStripMenuItem.Visible = False

                Else
                    MarkAcknowledgedToolStripMenuItem.Visible = False
                    MarkUnacknowledgedToolStripMenuItem.Visible = True
                End If
                cmsMessages.Show(dgvMessages, e.Location.X, e.Location.Y)

            End If

        End If
    End Sub

    ''' <summary>
    ''' Shows the first selected message in the detail boxes. Every selected, unacknowledged message
    ''' is then marked acknowledged in the database and in the bound row, and the status bar counts
    ''' are refreshed.
    ''' </summary>
    Private Sub dgvMessages_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles dgvMessages.SelectionChanged
        Dim sSQL As String = ""

        Try

            If (dgvMessages.SelectedRows.Count = 0) Then Return
            ' The stored message_type number is cast to the enum so that
            ' ConvertMessageTypeToString can give its display name.
            Dim m_type As modXPEControlMessages.XPE_CONTROL_MESSAGES = CType(dgvMessages.SelectedRows(0).DataBoundItem("message_type"), modXPEControlMessages.XPE_CONTROL_MESSAGES)

            txtMsgType.Text = modXPEControlMessages.ConvertMessageTypeToString(m_type)
            txtMsgContent.Text = dgvMessages.SelectedRows(0).DataBoundItem("content").ToString
            Dim m_timestamp As DateTime = dgvMessages.SelectedRows(0).DataBoundItem("timestamp")
            txtMsgDate.Text = m_timestamp.ToLocalTime.ToString
            txtMsgDoor.Text = dgvMessages.SelectedRows(0).DataBoundItem("door").ToString
            txtMsgHandheld.Text = dgvMessages.SelectedRows(0).DataBoundItem("reader").ToString
            txtMsgName.Text = dgvMessages.SelectedRows(0).DataBoundItem("user_name").ToString

            For i = 0 To dgvMessages.SelectedRows.Count - 1
                ' Only rows not yet acknowledged are written, so selecting an acknowledged message
                ' sends no update.
                If dgvMessages.SelectedRows(i).DataBoundItem("acknowledged") <> True Then
                    Dim m_id As Integer = CType(dgvMessages.SelectedRows(i).DataBoundItem("id"), Integer)
                    sSQL = "UPDATE messages SET acknowledged=1, updated_at=NOW() WHERE id=" & m_id
                    ExecuteNonQuery(sSQL, "", Nothing, Nothing, 0)
                    dgvMessages.SelectedRows(i).DefaultCellStyle.Font = New Font(dgvMessages.DefaultCellStyle.Font, FontStyle.Regular)
                    ' Updating the bound row keeps the grid consistent with the database without
                    ' reloading it.
                    dgvMessages.SelectedRows(i).DataBoundItem("acknowledged") = True
                End If
            Next

            UpdateMessagesAlert()

        Catch ex As Exception
            ' Any failure while showing or acknowledging messages is logged, not shown to the
            ' user.
            AddToAppSpecificDatabaseLog(GetExceptionText(ex, 25), LOG_TYPE.ERROR, LOG_SOURCE.DESKTOP)
        End Try
    End Sub


    ''' <summary>
    ''' Clears the message details and fills the message type and reader lists if they are empty. It
    ''' then binds dgvMessages to a query of all messages joined to readers, doors and users,
    ''' filtered by the saved search where clause when one is set. The SQL text depends on the
    ''' global database type.
    ''' </summary>
    Public Sub LoadMessagesTab()
        Dim conn As System.Data.Common.DbConnection = Nothing
        Dim sSQL As String = ""
        Dim sFilterWhere As String
        Dim sCaseClause As String

        Try
            txtMsgContent.Text = ""
            txtMsgDate.Text = ""
            txtMsgDoor.Text = ""
            txtMsgHandheld.Text = ""
            txtMsgName.Text = ""
            ' The type list is filled once, with a fixed set of sendable message types. The file
            ' combo is filled at the same time.
            If cboMessageType.Items.Count = 0 Then
                For Each mt In {XPE_CONTROL_MESSAGES.CUSTOM_MESSAGE, XPE_CONTROL_MESSAGES.INSTALL_HH_SOFTWARE, XPE_CONTROL_MESSAGES.RESTART_SOFTWARE, XPE_CONTROL_MESSAGES.RESTART_HH, XPE_CONTROL_MESSAGES.UPLOAD_AND_CHECK_HH_DB, XPE_CONTROL_MESSAGES.VACUUM_HH_DATABASE, XPE_CONTROL_MESSAGES.RUN_SCRIPT, XPE_CONTROL_MESSAGES.REMOTE_CONTROL, XPE_CONTROL_MESSAGES.RUN_SQL, XPE_CONTROL_MESSAGES.RUN_SCALAR_SQL, XPE_CONTROL_MESSAGES.UPLOAD_FILE, XPE_CONTROL_MESSAGES.DB_INTEGRITY_CHECK, XPE_CONTROL_MESSAGES.DB_RESET_AND_UPDATE, XPE_CONTROL_MESSAGES.RESEND_BADGE_ACTIVITIES}
                    cboMessageType.Items.Add(New ItemWithID(modXPEControlMessages.ConvertMessageTypeToString(mt), mt))
                Next
                FillMessagesFileCombo()
            End If
            ' Item 0 sends to every reader; a reader list being checked is kept.
            If clbMessageReaders.CheckedIndices.Count = 0 Then FillComboBoxFromDB(clbMessageReaders, "SELECT id, name FROM readers WHERE deleted_at IS NULL ORDER BY name", "", False, -1, True, "name", Nothing, Nothing, False, False, "Everyone", "DO_NOT_INCLUDE")

            sFilterWhere = ""
            If m_dicMessageSearchFilterParameters IsNot Nothing Then
                If m_dicMessageSearchFilterParameters.ContainsKey("WhereClause") Then
                    If m_dicMessageSearchFilterParameters("WhereClause") <> "" Then
                        ' No space follows WHERE, so the stored clause must begin with one. For
                        ' example, " m.acknowledged = 0" gives " WHERE m.acknowledged = 0".
                        sFilterWhere = " WHERE" & m_dicMessageSearchFilterParameters("WhereClause")
                    End If
                End If
            End If

            ' Builds a CASE expression that maps every enum value to its display name in SQL. A
            ' type number with no matching value falls back to the message content.
            sCaseClause = " CASE "
            For Each messageType As modXPEControlMessages.XPE_CONTROL_MESSAGES In [Enum].GetValues(GetType(modXPEControlMessages.XPE_CONTROL_MESSAGES))
                sCaseClause &= "WHEN m.message_type = " & messageType & " THEN '" & modXPEControlMessages.ConvertMessageTypeToString(messageType) & "'  "
            Next
            sCaseClause &= " ELSE m.content END as message_type_name, "

            ' Only the SQLite branch uses aliases such as user_name, reader and door, which the
            ' selection handler reads. For any other database type, sSQL stays empty.
            If g_iConnType = DB_TYPES.SQLITE Then
                sSQL = "SELECT m.id as id, m.message_type, " & sCaseClause &
                    " m.content as content, last_name || ', ' || first_name || CASE WHEN (mi='' or mi IS NULL) THEN '' WHEN mi != '' THEN ' ' || mi END AS user_name," &
                    "r.name as reader, d.name as door, datetime(timestamp, 'localtime') as timestamp, m.acknowledged as acknowledged" &
                    " FROM messages m LEFT JOIN readers r ON m.reader_id=r.id LEFT JOIN doors d ON m.door_id=d.id LEFT JOIN users u ON m.user_id=u.id" & sFilterWhere &
                    " ORDER BY timestamp DESC"
            ElseIf g_iConnType = DB_TYPES.MYSQL Then
                sSQL = "SELECT *, CONCAT(last_name,', ',first_name, if(mi='' or mi IS NULL,'', CONCAT(' ', mi))) AS FullName," &
                    " r.name as 'Reader', d.name as 'Door', timestamp, acknowledged" &
                    " FROM ((messages m LEFT JOIN readers r ON m.reader_id=r.id) LEFT JOIN doors d ON m.door_id=d.id) LEFT JOIN users u ON m.user_id=u.id" & sFilterWhere &
                    " ORDER BY timestamp DESC"
            ElseIf g_iConnType = DB_TYPES.POSTGRESQL Then
                sSQL = "SELECT " & sCaseClause &
                    " *, last_name || ', ' || first_name || CASE WHEN (mi='' or mi IS NULL) THEN '' WHEN mi != '' THEN ' ' || mi END AS FullName," &
                    "r.name as 'Reader', d.name as 'Door', timestamp, acknowledged" &
                    " FROM messages m LEFT JOIN readers r ON m.reader_id=r.id LEFT JOIN doors d ON m.door_id=d.id LEFT JOIN users u ON m.user_id=u.id" & sFilterWhere &
                    " ORDER BY m.timestamp DESC"
            End If

            Dim dBold As New Font(dgvMessages.DefaultCellStyle.Font, FontStyle.Bold)
            Dim dRegular As New Font(dgvMessages.DefaultCellStyle.Font, FontStyle.Regular)

            ' With column generation turned off, the grid keeps its designer columns when the new
            ' table is bound.
            dgvMessages.AutoGenerateColumns = False
            ' conn is Nothing here, so connection handling is left to GetDataTableBySQL. Any
            ' exception is swallowed and the grid keeps its previous data.
            dgvMessages.DataSource = GetDataTableBySQL(sSQL, conn, Nothing, "")

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Stores a chosen installer or package file in download_files, then refreshes the file combo,
    ''' which is refreshed even when the insert fails.
    ''' </summary>
    Private Sub btnAddFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddFile.Click
        Dim fd As OpenFileDialog = New OpenFileDialog()

        fd.Filter = "Android APK File(*.apk)|*.apk|Windows Installer Files (*.msi)|*.msi|All files (*.*)|*.*"

        If (fd.ShowDialog() = DialogResult.OK) Then

            Dim strFileName As String = fd.FileName

            'Check if this file exist
            If (System.IO.File.Exists(strFileName)) Then

                Dim byData As Byte() = Nothing
                Dim sResult As String
                ' The whole file is read into memory and saved as the file_data value.
                byData = System.IO.File.ReadAllBytes(strFileName)
                Dim Fields As List(Of String) = New List(Of String)
                Dim FieldValues As List(Of Object) = New List(Of Object)
                ' The name is taken after the last backslash and the extension after the last dot.
                ' For example, "C:\dl\Tool.v3.apk" gives "Tool.v3.apk" and "apk".
                Dim sFileName As String = strFileName.Substring(strFileName.LastIndexOf("\") + 1)
                Dim sFileExtension As String = strFileName.Substring(strFileName.LastIndexOf(".") + 1)

                ' The version text is everything after the first dot of the name. For example,
                ' "Tool.v3.apk" gives "v3.apk", which ParseDigits then reduces.
                Dim sFileVersion As String = sFileName.Substring(sFileName.IndexOf(".") + 1)

                Fields.Add("file_name")
                FieldValues.Add(sFileName)

                Fields.Add("additional_arguments")
                FieldValues.Add(txtAdditionArguments.Text)

                ' Fields and FieldValues are paired by position. Each branch below adds exactly
                ' one version value, which keeps the two lists aligned.
                Fields.Add("version")

                ' Add for MSI special handler.  Legacy files such as the android 'apk' should
                '   just keep the sFileVersion from the file name, but if a Windows installer
                '   file (msi) is updated then we will lose this when the version has reached
                '   10 or more.  For example, at version 2.9 the file naming will be 
                '   RalvariaForcefield_2.9.apk, but tick to 3.0, this will be named
                '   RalvariaForcefield_3.0.apk, when Sorted numerically, 3.0 appears before 2.9
                '   Therefore for MSI files we will open and read the ProductVersion field following
                '   the code for GET-MSI-VERSION-NUMBER.txt
                '   https://docs.microsoft.com/en-us/windows/win32/msi/query-version-number
                If sFileExtension.ToLower.EndsWith("msi") Then
                    ' For MSI files, the ProductVersion property is read from the installer. If it
                    ' is empty, the digits from the file name are used instead.
                    Dim sMSIVersionLookup As String = GetMsiInfo(strFileName, "ProductVersion")

                    If String.IsNullOrEmpty(sMSIVersionLookup) Then
                        sMSIVersionLookup = ParseDigits(sFileVersion)
                    End If
                    FieldValues.Add(sMSIVersionLookup)
                Else
                    FieldValues.Add(ParseDigits(sFileVersion))
                End If

                Fields.Add("file_type")
                FieldValues.Add(sFileExtension)

                Fields.Add("file_data")
                FieldValues.Add(byData)

                Fields.Add("updated_at")
                ' Both timestamps use the same UTC helper, so a new record starts with equal
                ' created and updated times.
                FieldValues.Add(UtcNowForDBInsert)

                Fields.Add("created_at")
                FieldValues.Add(UtcNowForDBInsert)

                sResult = ""
                If InsertRecord(Fields, FieldValues, "download_files", g_sConn, 0, Nothing, Nothing, sResult, True, -1) = False Then
                    MsgBox(GetLocalizedResource("frmMain_17008_Error_Adding_File_") & sResult)
                End If

                FillMessagesFileCombo()
            Else
                MsgBox(GetLocalizedResource("frmMain_17015_Could_Not_Find_File_") & strFileName)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Loads the chosen download file's record and shows its stored install arguments. MSI and CAB
    ''' files always get fixed arguments instead, whatever was stored.
    ''' </summary>
    Private Sub cboMessageFileName_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboMessageFileName.SelectedIndexChanged
        Dim drc As DataRowCollection
        Dim sSQL As String
        Dim sResult As String = ""
        Dim tdcItem As ItemWithID = CType(cboMessageFileName.SelectedItem, ItemWithID)
        If tdcItem IsNot Nothing Then

            sSQL = "SELECT * from download_files where id=" & tdcItem.ID
            drc = GetDataRowsBySQL(sSQL, Nothing, Nothing, sResult, -1)
            If drc IsNot Nothing AndAlso drc.Count > 0 Then

                Dim sFileType As String

                sFileType = NullToString(drc(0)("file_type"), "")

                txtAdditionArguments.Text = NullToString(drc(0)("additional_arguments"), "")

                ' The type check ignores case, so "MSI" and "msi" both get /passive.
                If sFileType.ToLower = "msi" Then
                    txtAdditionArguments.Text = "/passive"
                ElseIf sFileType.ToLower = "cab" Then
                    txtAdditionArguments.Text = "/noui"
                End If

            End If
        End If
    End Sub

End Class
