' Records a manual entry, exit or muster event for one user, chosen by typing a name or badge
' number instead of presenting a badge at a reader. Each keystroke in the search box restarts a
' timer, and when it fires the dropdown list is filled from the users, badges, companies and zones
' tables. Pressing Enter, clicking a row or clicking the enter image loads one user into the
' labels and rewrites the search box with that user's badge number. CompleteManualScan then
' re-resolves that badge, works out the door and zones from the current mode, and records the
' event through the shared entry/exit or muster helpers. m_CurrentMode, set only through SetMode,
' decides the colours, the instructions, the contents of the door/zone combo and which helper is
' called.
Imports System.Data.Common
Imports Ralvaria.Models
Imports Ralvaria.Forms
Imports Ralvaria.Utilities
Imports Ralvaria.DatabaseSync

''' <summary>
''' Works on the controls of its designer half and on globals such as g_Settings, g_sConn and
''' g_frmMainReference, whose main form's recent-activity grid and display are refreshed after each
''' recorded event.
''' </summary>
Public Class frmManualEnterExit

    Inherits frmRTLBase

    ''' <summary>
    ''' Set only around the text assignment in LoadUserFromDataRow, and checked both in TextChanged
    ''' and in the search timer's Tick, so a loaded badge number never opens the dropdown.
    ''' </summary>
    Private m_bProgrammaticallyChangingUser As Boolean = False ' Used to know when the txtManualSearch is programmatically changed rather than when a user is typing so we can ignore it
    Private m_bLoadingForm As Boolean = True
    ''' <summary>
    ''' Original bounds of picUser, captured once at load and passed to both image loaders, so every
    ''' photo or placeholder is placed against the same rectangle.
    ''' </summary>
    Private m_RectPic As Rectangle

    ''' <summary>
    ''' These three colours are the per-mode backgrounds returned by GetBackColor. Red is kept for
    ''' the fallback and for error messages.
    ''' </summary>
    Dim Color_Mode_Green As Color = Color.FromArgb(0, 206, 0)
    Dim Color_Mode_Blue As Color = Color.FromArgb(0, 150, 209)
    Dim Color_Mode_Yellow As Color = Color.FromArgb(252, 254, 116)
    ''' <summary>
    ''' Starts as entry mode to match the SetMode call in Load. Every mode-dependent branch in the
    ''' form reads this field.
    ''' </summary>
    Dim m_CurrentMode As EntryMode = EntryMode.MODE_ENTRY

    ''' <summary>
    ''' Sets the defaults before SetMode runs: empty user labels, a past time of today at 12:00 PM,
    ''' the saved auto-process choice and the first reader profile. SetMode fills the door combo and
    ''' shows the instructions. The clock timer starts afterwards.
    ''' </summary>
    Private Sub frmManualEnterExit_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblUserID.Text = ""
        lblUserDetails.Text = ""
        lblUserName.Text = ""

        dtpManualDate.Value = Now
        cboManualHour.SelectedItem = "12"
        cboManualMinute.SelectedItem = "00"
        cboManualAMPM.SelectedItem = "PM"
        m_RectPic = New Rectangle(picUser.Left, picUser.Top, picUser.Width, picUser.Height)
        ' Assigning Checked fires chkAutoProcess_CheckedChanged when the value differs, which
        ' writes the same value back to the settings and saves them.
        chkAutoProcess.Checked = My.Settings._manual_auto_process

        ' Reader profiles are only read during an entry-mode scan. When the list is empty nothing
        ' is selected and the permission check falls back to the "zones" validation.
        FillComboBoxFromDB(cboReaderProfile, "SELECT name, id FROM reader_profiles WHERE deleted_at IS NULL ORDER BY name ASC", "", False, -1, True, "name", Nothing, Nothing, False, False, "DO_NOT_INCLUDE", "DO_NOT_INCLUDE")
        If cboReaderProfile.Items.Count > 0 Then cboReaderProfile.SelectedIndex = 0

        ' Both overlays are brought to the front so the past-time panel and the search dropdown
        ' draw over the other controls when shown.
        pnlPastTime.BringToFront()
        lsvUsers.BringToFront()

        SetMode(EntryMode.MODE_ENTRY)

        tmrUpdateTime.Start()

        txtManualSearch.Select()

        m_bLoadingForm = False
    End Sub


    ''' <summary>
    ''' A click on the bare form dismisses the search dropdown, the same as Escape or losing focus.
    ''' </summary>
    Private Sub frmManualEnterExit_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
        ShowFilterBox(False)

    End Sub

    Private Sub btnManualEnterExit_Click(sender As Object, e As EventArgs) Handles btnManualEnterExit.Click

        CompleteManualScan()
    End Sub

    ''' <summary>
    ''' An empty box shows the hint label. Otherwise the whole text is selected, so typing replaces
    ''' the badge number left by the last load.
    ''' </summary>
    Private Sub txtManualSearch_GotFocus(sender As Object, e As EventArgs) Handles txtManualSearch.GotFocus
        If txtManualSearch.Text = "" Then
            lblEnterUser.Show()
        Else
            txtManualSearch.Select(0, txtManualSearch.Text.Length)
        End If
    End Sub

    ''' <summary>
    ''' Lets the arrow keys and Enter drive the dropdown list while focus stays in the text box. Up
    ''' and Down are marked handled so the caret does not move.
    ''' </summary>
    Private Sub txtManualSearch_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles txtManualSearch.KeyDown
        ' This is a numeric range of the Keys enum, so it covers letters, digits, navigation keys
        ' and F1 to F15 alike. Any of them hides the hint label.
        If e.KeyCode >= Keys.Space AndAlso e.KeyCode <= Keys.F15 Then
            lblEnterUser.Hide()
        End If

        Select Case e.KeyCode
            Case Keys.Down
                If lsvUsers.Visible Then
                    ' Down with nothing highlighted selects the first row. After that it moves one
                    ' row down and stops at the last row.
                    If lsvUsers.SelectedItems.Count = 0 Then 'No item is currently selected.

                        If lsvUsers.Items.Count > 0 Then lsvUsers.Items(0).Selected = True
                    ElseIf lsvUsers.SelectedIndices(0) < lsvUsers.Items.Count - 1 Then '  Selects the next item in the list, if not already at the bottom

                        lsvUsers.Items(lsvUsers.SelectedIndices(0) + 1).Selected = True
                    End If
                End If
                e.Handled = True
            Case Keys.Up
                If lsvUsers.Visible Then
                    If lsvUsers.SelectedItems.Count = 1 Then
                        ' Up on the first row clears the selection, so a following Enter falls
                        ' back to the sole-row or typed-badge rules below.
                        If lsvUsers.SelectedIndices(0) = 0 Then
                            lsvUsers.Items(0).Selected = False
                        ElseIf lsvUsers.SelectedIndices(0) > 0 Then
                            lsvUsers.Items(lsvUsers.SelectedIndices(0) - 1).Selected = True
                        End If
                    End If
                End If
                e.Handled = True
            Case Keys.Enter
                ' Suppressing the key press stops the Enter character from reaching the text box.
                e.SuppressKeyPress = True

                ' Resolution order: the highlighted row, then the only row when the list has
                ' exactly one, then the raw text as a badge number. For example, with one match
                ' shown and none highlighted, Enter loads that match.
                Dim bValidSelection As Boolean = False

                If lsvUsers.Visible AndAlso lsvUsers.SelectedItems.Count = 1 Then
                    bValidSelection = loadUserFromID(lsvUsers.Items(lsvUsers.SelectedIndices(0)).Tag)
                ElseIf lsvUsers.Visible AndAlso lsvUsers.Items.Count = 1 Then
                    bValidSelection = loadUserFromID(lsvUsers.Items(0).Tag)
                Else
                    bValidSelection = LoadUserFromBadge(txtManualSearch.Text)
                End If

                If bValidSelection AndAlso chkAutoProcess.Checked Then
                    ' The badge panel is repainted first because CompleteManualScan blocks the UI
                    ' thread with database work and a short sleep.
                    cpnlBadge.Refresh()

                    CompleteManualScan()
                    txtManualSearch.Focus()
                End If

                ' The dropdown closes after Enter whether or not a user was loaded.
                ShowFilterBox(False)

            Case Keys.Escape
                ShowFilterBox(False)
        End Select

        ' After any key, the highlighted row is scrolled into view so arrow navigation past the
        ' visible rows stays visible.
        If lsvUsers.Visible AndAlso lsvUsers.SelectedItems.Count = 1 Then
            lsvUsers.Items(lsvUsers.SelectedIndices(0)).EnsureVisible()
        End If

    End Sub

    ''' <summary>
    ''' Treats the typed text strictly as a badge number and skips the dropdown list. The scan runs
    ''' only when auto-process is on.
    ''' </summary>
    Private Sub picEnter_Click(sender As Object, e As EventArgs) Handles picEnter.Click
        ShowFilterBox(False)

        If LoadUserFromBadge(txtManualSearch.Text) Then
            If chkAutoProcess.Checked Then
                CompleteManualScan()
            End If
        End If

    End Sub



    ''' <summary>
    ''' A single handler covers the list losing focus, a click on the no-matches label and the
    ''' search box losing focus. Each of them closes the dropdown.
    ''' </summary>
    Private Sub UserSearch_LostFocus(sender As Object, e As EventArgs) Handles lsvUsers.LostFocus, lblNoMatches.Click, txtManualSearch.LostFocus
        ShowFilterBox(False)
    End Sub

    ''' <summary>
    ''' Debounce: every text change restarts the timer, so the database search runs only once typing
    ''' pauses for the timer's interval.
    ''' </summary>
    Private Sub txtManualSearch_TextChanged(sender As Object, e As EventArgs) Handles txtManualSearch.TextChanged
        tmrUserSearch.Stop()

        If m_bProgrammaticallyChangingUser = False Then tmrUserSearch.Start()

    End Sub
    ''' <summary>
    ''' The time label acts as a button only while the past-date option is selected.
    ''' </summary>
    Private Sub lblTime_Click(sender As Object, e As EventArgs) Handles lblTime.Click
        If rdbPastDate.Checked Then
            ShowPastTimeSelector()
        End If
    End Sub

    Private Sub pnlPastTime_LostFocus(sender As Object, e As EventArgs) Handles pnlPastTime.LostFocus
        ShowPastTimeSelector(False)
    End Sub


    ''' <summary>
    ''' Click is handled as well as CheckedChanged because clicking an already-checked radio button
    ''' raises no CheckedChanged, and the selector should still reopen.
    ''' </summary>
    Private Sub rdbPastDate_Click(sender As Object, e As EventArgs) Handles rdbPastDate.Click
        If rdbPastDate.Checked Then
            ShowPastTimeSelector()
            tmrUpdateTime.Stop()
        End If
    End Sub

    ''' <summary>
    ''' The live clock stops so the label keeps showing the chosen past time.
    ''' </summary>
    Private Sub rdbPastDate_CheckedChanged(sender As Object, e As EventArgs) Handles rdbPastDate.CheckedChanged
        If rdbPastDate.Checked Then
            ShowPastTimeSelector()
            tmrUpdateTime.Stop()

        End If

    End Sub

    ''' <summary>
    ''' The clock restarts and the label refreshes at once, instead of waiting for the next tick.
    ''' </summary>
    Private Sub rdbCurrentDate_CheckedChanged(sender As Object, e As EventArgs) Handles rdbCurrentDate.CheckedChanged
        If rdbCurrentDate.Checked Then
            ShowPastTimeSelector(False)
            tmrUpdateTime.Start()
            UpdateLblTime()
            txtManualSearch.Focus()
        End If
    End Sub


    Private Sub btnPastOk_Click(sender As Object, e As EventArgs) Handles btnPastOk.Click
        ShowPastTimeSelector(False)
        txtManualSearch.Focus()
    End Sub

    Private Sub lblEnterUser_Click(sender As Object, e As EventArgs) Handles lblEnterUser.Click
        txtManualSearch.Focus()
        lblEnterUser.Hide()
    End Sub

    ''' <summary>
    ''' The three mode images act as the mode switch. All mode state changes go through SetMode.
    ''' </summary>
    Private Sub picEntryMode_Click(sender As Object, e As EventArgs) Handles picEntryMode.Click
        SetMode(EntryMode.MODE_ENTRY)
    End Sub

    Private Sub picExitMode_Click(sender As Object, e As EventArgs) Handles picExitMode.Click
        SetMode(EntryMode.MODE_EXIT)
    End Sub

    Private Sub picMusterMode_Click(sender As Object, e As EventArgs) Handles picMusterMode.Click
        SetMode(EntryMode.MODE_MUSTER)
    End Sub
    ''' <summary>
    ''' Hover previews the coloured icon for a mode that is not active. The active mode's icon is
    ''' already coloured and is left untouched. The old image is disposed before it is replaced.
    ''' </summary>
    Private Sub picMusterMode_MouseEnter(sender As Object, e As EventArgs) Handles picMusterMode.MouseEnter
        If m_CurrentMode <> EntryMode.MODE_MUSTER Then
            If picMusterMode.Image IsNot Nothing Then
                picMusterMode.Image.Dispose()
            End If
            picMusterMode.Image = My.Resources.mode_muster_color
        End If

    End Sub

    ''' <summary>
    ''' On leave, the grey icon is put back unless this is the active mode.
    ''' </summary>
    Private Sub picMusterMode_MouseLeave(sender As Object, e As EventArgs) Handles picMusterMode.MouseLeave
        If m_CurrentMode <> EntryMode.MODE_MUSTER Then
            If picMusterMode.Image IsNot Nothing Then
                picMusterMode.Image.Dispose()
            End If
            picMusterMode.Image = My.Resources.mode_muster_grey
        End If

    End Sub

    ''' <summary>
    ''' Same hover rule as the muster icon, applied to the exit icon.
    ''' </summary>
    Private Sub picExitMode_MouseEnter(sender As Object, e As EventArgs) Handles picExitMode.MouseEnter
        If m_CurrentMode <> EntryMode.MODE_EXIT Then
            If picExitMode.Image IsNot Nothing Then
                picExitMode.Image.Dispose()
            End If
            picExitMode.Image = My.Resources.mode_exit_color
        End If

    End Sub

    Private Sub picExitMode_MouseLeave(sender As Object, e As EventArgs) Handles picExitMode.MouseLeave
        If m_CurrentMode <> EntryMode.MODE_EXIT Then
            If picExitMode.Image IsNot Nothing Then
                picExitMode.Image.Dispose()
            End If
            picExitMode.Image = My.Resources.mode_exit_grey
        End If

    End Sub

    ''' <summary>
    ''' Same hover rule applied to the entry icon.
    ''' </summary>
    Private Sub picEntryMode_MouseEnter(sender As Object, e As EventArgs) Handles picEntryMode.MouseEnter
        If m_CurrentMode <> EntryMode.MODE_ENTRY Then
            If picEntryMode.Image IsNot Nothing Then
                picEntryMode.Image.Dispose()
            End If
            picEntryMode.Image = My.Resources.mode_entry_color
        End If

    End Sub

    Private Sub picEntryMode_MouseLeave(sender As Object, e As EventArgs) Handles picEntryMode.MouseLeave
        If m_CurrentMode <> EntryMode.MODE_ENTRY Then
            If picEntryMode.Image IsNot Nothing Then
                picEntryMode.Image.Dispose()
            End If
            picEntryMode.Image = My.Resources.mode_entry_grey
        End If

    End Sub

    ''' <summary>
    ''' Only a click that lands on a row loads a user. Focus then goes back to the search box when
    ''' auto-process already recorded the event, or to the action button so the operator can
    ''' confirm.
    ''' </summary>
    Private Sub lsvUsers_MouseUp(sender As Object, e As MouseEventArgs) Handles lsvUsers.MouseUp

        Dim oItem As ListViewItem = lsvUsers.GetItemAt(e.X, e.Y)
        Dim oPoint As New Point
        oPoint.X = e.X
        oPoint.Y = e.Y

        If oItem IsNot Nothing Then
            If loadUserFromID(oItem.Tag) Then
                If chkAutoProcess.Checked Then
                    CompleteManualScan()
                End If
            End If
            If chkAutoProcess.Checked Then
                txtManualSearch.Focus()
            Else
                btnManualEnterExit.Focus()
            End If
        End If
    End Sub


    ''' <summary>
    ''' The checkbox state is saved to user settings at once, so the next time the form opens it
    ''' starts the same way.
    ''' </summary>
    Private Sub chkAutoProcess_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutoProcess.CheckedChanged
        My.Settings._manual_auto_process = chkAutoProcess.Checked

        My.Settings.Save()

        txtManualSearch.Focus()
    End Sub

    Private Sub cboManualManways_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboManwaysOrZones.SelectedIndexChanged
        txtManualSearch.Focus()
    End Sub
    ''' <summary>
    ''' Returns the background for m_CurrentMode. Red is returned only for a mode value outside the
    ''' three cases.
    ''' </summary>
    Private Function GetBackColor() As Color
        Dim cColor As Color = Color.Red
        Select Case m_CurrentMode
            Case EntryMode.MODE_ENTRY
                cColor = Color_Mode_Green
            Case EntryMode.MODE_EXIT
                cColor = Color_Mode_Blue
            Case EntryMode.MODE_MUSTER
                cColor = Color_Mode_Yellow
        End Select

        Return cColor
    End Function

    ''' <summary>
    ''' Runs the full manual scan. It checks that a user and a door/zone are chosen, re-resolves the
    ''' user from the badge number in the search box, and builds the timestamp. It finds the server
    ''' reader and derives the door and zones for the mode, checks permission in entry mode, and
    ''' records the event. Then it shows the outcome, refreshes the main form and reloads the user.
    ''' Every failure except declining the permission prompt ends in the red message at the bottom.
    ''' </summary>
    Private Sub CompleteManualScan()
        Dim sError As String = ""
        ' lblUserDetails is only filled by LoadUserFromDataRow, so an empty label means no user
        ' has been loaded yet.
        If lblUserDetails.Text = "" Then
            sError = GetLocalizedResource("frmManualEnterExit_320_Please_select_a_") + g_Settings.NCUser.ToLower()
        ElseIf cboManwaysOrZones.Text = "" Then
            If m_CurrentMode = EntryMode.MODE_MUSTER Then
                sError = GetLocalizedResource("frmManualEnterExit_320_Please_select_a_") + g_Settings.NCZone.ToLower() + "."
            Else
                sError = GetLocalizedResource("frmManualEnterExit_320_Please_select_a_") + g_Settings.NCDoor.ToLower() + "."
            End If
        Else
            '---If the badge or fob was blank then set the badge to be the badge of the selected/logged and selected employee
            If LoadUserFromBadge(txtManualSearch.Text) Then
                Dim bResult As Boolean = False
                Dim iUserID As Integer = -1
                Dim sFullName As String = ""
                Dim dtDate As Date = UtcNowForDBInsert()

                Dim iUserBadgeID As Integer
                Dim iServerReaderID As Integer
                Dim iEnterDoor As Integer 'doorid
                Dim iEnterZone As Integer = -1 'zoneid
                Dim iExitZone As Integer = -1

                Dim oActivity As ActivityData = Nothing

                ' The trimmed badge number is used in the badge query and is passed on as the
                ' alert text of the recorded activity.
                Dim sAlertText As String = txtManualSearch.Text.Trim
                Try
                    ' A return of -1 means no badge row gave a user id, which becomes the
                    ' not-found message.
                    iUserID = GetFieldFromField(txtManualSearch.Text, "badges", "user_id", -1, Nothing, Nothing, "badge_no", "")
                    If iUserID = -1 Then
                        sError = g_Settings.NCUser + GetLocalizedResource("frmManualEnterExit_354__Not_Found")
                    Else
                        ' Only a badge that is not deleted and whose user is not deleted
                        ' qualifies. Quotes are doubled before the text is placed in the SQL
                        ' literal.
                        Dim dtBadgeUser As DataTable = modDatabase.GetDataTableBySQL("SELECT b.id FROM badges b LEFT JOIN users u ON u.id = b.user_id WHERE u.deleted_at IS NULL AND b.deleted_at IS NULL AND b.badge_no ='" + sAlertText.Replace("'", "''") + "'", Nothing, Nothing, sError)
                        If dtBadgeUser IsNot Nothing AndAlso dtBadgeUser.Rows.Count >= 1 Then

                            ' When several rows match, the first one's badge id is used.
                            iUserBadgeID = NullToInteger(dtBadgeUser.Rows(0).Item("id"), -1)

                            ' This stays Nothing throughout and is handed as is to the permission
                            ' check.
                            Dim wiegandRO As cWiegandBadgeInput = Nothing

                            '--- Here comes a funky trick to make this individual badge read look like it was one activity in the badge table
                            Dim sSelectUsersSql As String = "SELECT * FROM badges INNER JOIN users on users.id=badges.user_id WHERE badges.id=" & iUserBadgeID & " AND badges.deleted_at IS NULL AND users.deleted_at IS NULL"
                            Dim sIgnoredError As String = ""
                            ' Item(0) throws when no row comes back. The outer Catch turns that
                            ' into an "Error:" message.
                            Dim drBadgeUser As DataRow = modDatabase.GetDataRowsBySQL(sSelectUsersSql, Nothing, Nothing, sIgnoredError, -1).Item(0)

                            '--- Get the user name
                            sFullName = GetFieldFromID(iUserID, "users", modDatabase.GetSQLForFullName(), "", Nothing, Nothing, "id", "", True)

                            '--- Get the Date
                            If rdbCurrentDate.Checked = False Then
                                ' The past time is rebuilt from the controls as local time. For
                                ' example, 2:30 PM on a UTC-5 machine becomes 19:30 after the
                                ' conversion below.
                                dtDate = CType(dtpManualDate.Text & " " & cboManualHour.Text & ":" & cboManualMinute.Text & ":00 " & cboManualAMPM.Text, Date)
                                dtDate = dtDate.ToUniversalTime()

                                ' The value is already UTC. Resetting Kind keeps the clock time
                                ' and drops the zone marker.
                                dtDate = DateTime.SpecifyKind(dtDate, DateTimeKind.Unspecified)
                            End If

                            '---- Get the Reader
                            sIgnoredError = ""
                            ' A return of -1 means no reader id came back. That stops the scan
                            ' with its own message.
                            iServerReaderID = FindOrCreateServerReader(Nothing, Nothing, sIgnoredError)
                            If iServerReaderID = -1 Then
                                sError = GetLocalizedResource("frmMain_10809_Error_creating_server_reader_record_in_database")
                            Else

                                '--- Get the Door/Manway
                                Dim oItem As ItemWithID = CType(cboManwaysOrZones.SelectedItem, ItemWithID)

                                '--- Set the door and zone
                                Select Case m_CurrentMode
                                    ' For door 7 with zone_1_id = 3 and zone_2_id = 4, entry gives
                                    ' enter zone 3 and exit zone 4. Exit mode swaps them to 4 and
                                    ' 3. A missing value falls back to "-1", which Val turns into
                                    ' -1.
                                    Case EntryMode.MODE_ENTRY
                                        iEnterDoor = CInt(oItem.ID)
                                        iEnterZone = CInt(Val(GetFieldFromID(iEnterDoor, "doors", "zone_1_id", CType(-1, String), Nothing, Nothing, "id", "", True)))
                                        iExitZone = CInt(Val(GetFieldFromID(iEnterDoor, "doors", "zone_2_id", CType(-1, String), Nothing, Nothing, "id", "", True)))
                                    Case EntryMode.MODE_EXIT
                                        iEnterDoor = CInt(oItem.ID)
                                        iEnterZone = CInt(Val(GetFieldFromID(iEnterDoor, "doors", "zone_2_id", CType(-1, String), Nothing, Nothing, "id", "", True)))
                                        iExitZone = CInt(Val(GetFieldFromID(iEnterDoor, "doors", "zone_1_id", CType(-1, String), Nothing, Nothing, "id", "", True)))
                                    Case EntryMode.MODE_MUSTER
                                        ' In muster mode the door comes from the server reader's
                                        ' record. The user's current zone is the zone being left,
                                        ' and the chosen muster point is the zone being entered.
                                        iEnterDoor = CInt(Val(GetFieldFromID(iServerReaderID, "readers", "door_id", CType(-1, String), Nothing, Nothing, "id", "", True)))
                                        Dim sCurrentZoneID As String = GetFieldFromID(iUserID, "users", "current_zone_id", CType(-1, String), Nothing, Nothing, "id", "", True)
                                        ' An empty current zone is treated as -1, the same as a
                                        ' missing one.
                                        If sCurrentZoneID = "" Then sCurrentZoneID = CType(-1, String)
                                        iEnterZone = CInt(Val(sCurrentZoneID))
                                        iExitZone = CInt(oItem.ID)
                                End Select

                                If m_CurrentMode = EntryMode.MODE_MUSTER Then

                                    ' The mustering group comes from the saved settings, not from
                                    ' this form.
                                    bResult = XPE_MusterUser(My.Settings.SelectedMusteringGroup, iEnterZone, iExitZone, dtDate, iUserID, sFullName, iUserBadgeID, sAlertText, iServerReaderID, oActivity, sError)
                                Else

                                    Dim bEnteringZone As Boolean = False

                                    If m_CurrentMode = EntryMode.MODE_ENTRY Then
                                        bEnteringZone = True

                                        '--- Check to see if the user has permission to enter the door.
                                        'Determine what validations this reader has to pass
                                        Dim sAlertCode As String = ""
                                        Dim iZoneCheck As Integer = -1
                                        ' Default validation set, used when no reader profile is
                                        ' selected or its row cannot be read.
                                        Dim sAllValidations As String = "zones"
                                        Dim oReaderProfile As Ralvaria.Forms.ItemWithID = CType(cboReaderProfile.SelectedItem, Ralvaria.Forms.ItemWithID)

                                        If oReaderProfile IsNot Nothing Then
                                            Dim sReaderProfileSQL As String = "SELECT verification_methods,event_duration_hours,event_error_message FROM reader_profiles WHERE id = " & oReaderProfile.ID & " AND deleted_at IS NULL"
                                            sIgnoredError = ""
                                            Dim dtReaderProfile As DataTable = GetDataTableBySQL(sReaderProfileSQL, Nothing, Nothing, sIgnoredError)

                                            If dtReaderProfile IsNot Nothing AndAlso dtReaderProfile.Rows.Count > 0 Then
                                                sAllValidations = dtReaderProfile.Rows(0).Item("verification_methods")
                                            End If
                                        End If


                                        ' Besides the allowed flag, the check fills sAlertCode
                                        ' with the reason and iZoneCheck with a zone. A zone of -1
                                        ' is reported separately below.
                                        Dim bIsAllowed As Boolean = cXPEValidations.VerifyUserPermission(iServerReaderID, sAlertCode, sAllValidations, drBadgeUser, iZoneCheck, wiegandRO, iEnterDoor, m_CurrentMode)

                                        If iZoneCheck = -1 Then
                                            sError = "ZONE NOT SET FOR SELECTED DOOR"
                                            ' Exit Try skips the recording step and the result
                                            ' text. sError is shown after the Try.
                                            Exit Try
                                        ElseIf bIsAllowed = False Then
                                            If MsgBox(GetLocalizedResource("frmManualEnterExit_436_This_user_does_not_have_access_permissions_at_this_door_Reason") & vbCrLf & sAlertCode + vbCrLf + GetLocalizedResource("frmManualEnterExit_437_Continue_anyway"), MsgBoxStyle.YesNo) = vbNo Then
                                                ' Answering No leaves the method at once: nothing is
                                                ' recorded and no message replaces the instructions.
                                                Exit Sub
                                            End If
                                        End If
                                    End If

                                    sFullName = GetFieldFromID(iUserID, "users", modDatabase.GetSQLForFullName(), "", Nothing, Nothing, "id", "", True)

                                    Dim oDB As DbConnection = Nothing

                                    ' The connection is closed and disposed in Finally, so it is
                                    ' released even when the helper throws. The exception text
                                    ' becomes sError.
                                    Try
                                        oDB = NewDBConnection(g_sConn)
                                        oDB.Open()

                                        ' bEnteringZone is True only in entry mode. That flag is
                                        ' what separates an entry from an exit for this helper.
                                        bResult = modXPEFormHelpers.XPE_EnterExitUser(iUserID, sFullName, iUserBadgeID, sAlertText, True, iServerReaderID, iEnterDoor, dtDate, bEnteringZone, oActivity, "Manual Entry", 1, "", "", sError, "MANUAL ENTRY FROM SERVER")
                                    Catch ex As Exception
                                        sError = ex.Message
                                        bResult = False
                                    Finally
                                        If oDB IsNot Nothing Then
                                            If oDB.State = ConnectionState.Open Then
                                                oDB.Close()
                                            End If

                                            Call oDB.Dispose()
                                        End If
                                    End Try

                                End If

                                Dim sEnterExitText As String = ""
                                Select Case m_CurrentMode
                                    Case EntryMode.MODE_ENTRY
                                        sEnterExitText = "Entered"
                                    Case EntryMode.MODE_EXIT
                                        sEnterExitText = "Exited"
                                    Case EntryMode.MODE_MUSTER
                                        sEnterExitText = "Mustered"
                                End Select

                                Dim sInstructionsAndResultsText As String = ""

                                ' Result text takes the form "Entered: <name>", then the door or
                                ' zone label with the chosen item, then "Date/Time:" in yyyy-MM-dd
                                ' HH:mm:ss. A failure prefixes "ERROR with ".
                                If bResult Then
                                    sInstructionsAndResultsText = sEnterExitText & ": " & lblUserName.Text & vbCrLf
                                Else
                                    sInstructionsAndResultsText = "ERROR with " & sEnterExitText & ": " & lblUserName.Text & vbCrLf
                                End If
                                Select Case m_CurrentMode
                                    Case EntryMode.MODE_ENTRY, EntryMode.MODE_EXIT
                                        sInstructionsAndResultsText += g_Settings.NCDoor
                                    Case EntryMode.MODE_MUSTER
                                        sInstructionsAndResultsText += g_Settings.NCZone
                                End Select

                                ' The time shown is dtDate as computed above. For a past time that
                                ' is the converted UTC value, not the local time that was entered.
                                sInstructionsAndResultsText = sInstructionsAndResultsText & ": " & cboManwaysOrZones.Text & vbCrLf &
                                       "Date/Time: " & Format(dtDate, "yyyy-MM-dd HH:mm:ss")

                                ' Clearing sError on success keeps the red message at the end from
                                ' replacing the result. On failure the result flashes first, and
                                ' then the error replaces it.
                                If bResult Then
                                    sError = ""
                                    DisplayInstructionsOrResults(GetBackColor(), sInstructionsAndResultsText, Color.Black, 50, True)
                                Else
                                    DisplayInstructionsOrResults(GetBackColor(), sInstructionsAndResultsText, Color.DarkRed, 50, True)
                                End If

                                Dim sUserCompanyID As String = GetFieldFromID(iUserID, "users", "company_id", "", Nothing, Nothing, "id", "", True)
                                Dim sUserCompanyName As String = ""
                                If sUserCompanyID <> "" AndAlso sUserCompanyID <> "-1" Then
                                    sUserCompanyName = GetFieldFromID(CInt(sUserCompanyID), "companies", "name", "", Nothing, Nothing, "id", "", True)
                                End If

                                XPE_UpdateCachedVersionsResponse()

                                ' Only entry and exit activities are added to the main form's
                                ' recent-activity grid and flagged as new. Muster activities are
                                ' not.
                                Select Case m_CurrentMode
                                    Case EntryMode.MODE_ENTRY, EntryMode.MODE_EXIT
                                        AddSingleRecordToGrid(g_frmMainReference.dgvRecentAct, oActivity, False, True, Nothing, Nothing)
                                        g_frmMainReference.lblAHNewRecords.Visible = True
                                End Select

                                g_frmMainReference.UpdateDisplay(False)

                                ' Reloading with bReloading True refreshes the labels, such as the
                                ' current zone, but keeps the search text and photo and shows no
                                ' help text.
                                loadUserFromID(iUserID, True)

                                txtManualSearch.Focus()

                                XPE_DataManagerSendActivitiesIfAvailable(Guid.Empty)
                            End If
                        Else

                            sError = GetLocalizedResource("frmManualEnterExit_361_Error_with_Badge")
                        End If
                    End If
                Catch ex As Exception

                    sError = "Error: " & ex.Message
                End Try
            End If

        End If

        ' The error path shows the red background with no beep.
        If sError <> "" Then
            DisplayInstructionsOrResults(Color.Red, sError, Color.Black, 50, False)
        End If
    End Sub

    ''' <summary>
    ''' Clears the label and paints it in cBlinkColor, forcing a repaint. It sleeps iMsBlink ms on
    ''' the UI thread, optionally beeps, and then shows the final text and colour. With iMsBlink = 0
    ''' there is no flash. SetMode uses that when it only refreshes the instructions.
    ''' </summary>
    Private Sub DisplayInstructionsOrResults(cColor As Color, sText As String, cBlinkColor As Color, Optional iMsBlink As Integer = 50, Optional bBeep As Boolean = True)
        If iMsBlink > 0 Then
            lblInstructionsAndResults.Text = ""
            lblInstructionsAndResults.BackColor = cBlinkColor
            lblInstructionsAndResults.Update()

            Threading.Thread.Sleep(iMsBlink)
        End If

        If bBeep Then
            Beep()
        End If

        lblInstructionsAndResults.Text = sText
        lblInstructionsAndResults.BackColor = cColor

        lblInstructionsAndResults.Update()
    End Sub

    ''' <summary>
    ''' Builds the prompt from localized fragments, the action button's current caption and the
    ''' configured user term in lower case. The verb depends on the mode.
    ''' </summary>
    Private Function GetInstructions() As String
        Dim sInstructions As String = GetLocalizedResource("frmManualEnterExit_579_Input_a_name_or_badge_below_and_click_") + btnManualEnterExit.Text + GetLocalizedResource("frmManualEnterExit_580__to_")
        Select Case m_CurrentMode
            Case EntryMode.MODE_ENTRY
                sInstructions = sInstructions + GetLocalizedResource("frmManualEnterExit_584_enter_the_") + g_Settings.NCUser.ToLower
            Case EntryMode.MODE_EXIT
                sInstructions = sInstructions + GetLocalizedResource("frmManualEnterExit_586_exit_the_") + g_Settings.NCUser.ToLower
            Case EntryMode.MODE_MUSTER
                sInstructions = sInstructions + GetLocalizedResource("frmManualEnterExit_588_muster_the_") + g_Settings.NCUser.ToLower
        End Select
        Return sInstructions
    End Function

    ''' <summary>
    ''' sID goes straight into the WHERE clause as users.id. Callers pass a list row's Tag or a user
    ''' id. Returns False when no row matches, leaving the labels unchanged.
    ''' </summary>
    Private Function loadUserFromID(ByVal sID As String, Optional bReloading As Boolean = False) As Boolean
        Dim bResult As Boolean = False

        Dim drUsers As DataRowCollection = GetUsersWhereLimit("users.id=" + sID, 1, Nothing)
        If drUsers.Count > 0 Then
            Dim dr As DataRow = drUsers(0)

            bResult = LoadUserFromDataRow(dr, bReloading)
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' An empty badge number does not search. It re-shows the instructions and returns False.
    ''' </summary>
    Private Function LoadUserFromBadge(ByVal sBadgeNo As String) As Boolean
        Dim bResult As Boolean = False
        If sBadgeNo = "" Then
            DisplayInstructionsOrResults(GetBackColor(), GetInstructions(), Color.Black, 50, True)
        Else
            ' An exact badge match is tried first. Otherwise this is a substring match, so "12"
            ' matches both "1234" and "5120". The first row by last name is taken, and for the
            ' substring match quotes are doubled before the text goes into SQL.
            Dim drUsers As DataRowCollection = GetUsersWhereLimit("badges.badge_no = @badge_no AND badges.deleted_at IS NULL AND users.deleted_at IS NULL", 1, Nothing, New List(Of DbParameter) From {modDatabase.NewDbParameter("@badge_no", DbType.String, sBadgeNo)})
            If drUsers.Count = 0 Then
                drUsers = GetUsersWhereLimit("badges.badge_no LIKE '%" + sBadgeNo.Replace("'", "''") + "%' AND badges.deleted_at IS NULL AND users.deleted_at IS NULL", 1, Nothing)
            End If

            ' A user is loaded only when some row comes back. Otherwise the not-found message is
            ' shown in red and False is returned.
            If drUsers.Count > 0 Then
                Dim dr As DataRow = drUsers(0)
                bResult = LoadUserFromDataRow(dr, False)
            Else
                Dim text As String = String.Format(GetLocalizedResource("frmManualEnterExit_621_Badge__0_not_found"), sBadgeNo)
                DisplayInstructionsOrResults(Color.Red, text, Color.Black, 50, True)
            End If

        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Copies one row from GetUsersWhereLimit into the labels. Unless reloading, it also rewrites
    ''' the search box with the badge number, loads the photo and, when auto-process is off, shows a
    ''' help prompt. Any exception is shown in a message box and returns False.
    ''' </summary>
    Private Function LoadUserFromDataRow(dr As DataRow, Optional bReloading As Boolean = False) As Boolean

        Dim bResult As Boolean = False
        Try
            Dim sName As String = NullToString(dr("name"), "")
            Dim sBadgeNo As String = NullToString(dr("badge_no"), "")
            Dim sCompany As String = NullToString(dr("company"), "")
            Dim sCurrentZone As String = ""
            ' Only a zone_outside value of exactly 0 shows a named zone. A NULL, such as a user
            ' with no occupancy row, maps to -1 and is shown as "Outside".
            If NullToInteger(dr("current_zone_outside"), -1) = 0 Then
                sCurrentZone = NullToString(dr("current_zone"), "")
            Else
                sCurrentZone = "Outside"
            End If

            lblUserName.Text = sName
            ' The current-zone line is left out only when the zone name is empty.
            lblUserDetails.Text = "Badge #: " + sBadgeNo + Chr(13) + "Company: " + sCompany + IIf(sCurrentZone = "", "", Chr(13) + "Current Zone: " + sCurrentZone)
            ' lblUserID holds the database id of the loaded user.
            lblUserID.Text = dr("id")

            '--- Now load picture
            If bReloading = False Then
                ' The flag suppresses the search timer while the badge number is written into the
                ' box. It is cleared right after so later typing searches again.
                m_bProgrammaticallyChangingUser = True
                txtManualSearch.Text = sBadgeNo
                m_bProgrammaticallyChangingUser = False

                ' When no stored photo loads, a blank-face placeholder is drawn into the same
                ' rectangle.
                If LoadImageFromDB(dr("id"), picUser, m_RectPic, Nothing, Nothing) = False Then
                    Dim pic As Bitmap = My.Resources.blank_face

                    setImageIntoPicRect(pic, picUser, m_RectPic)
                End If

                ' With auto-process on, the caller records the event right away, so the
                ' click-to-continue prompt only appears in manual mode.
                If chkAutoProcess.Checked = False Then
                    Dim sAction As String = ""

                    Select Case m_CurrentMode
                        Case EntryMode.MODE_ENTRY
                            sAction = "Enter"
                        Case EntryMode.MODE_EXIT
                            sAction = "Exit"
                        Case EntryMode.MODE_MUSTER
                            sAction = "Muster"
                    End Select
                    Dim sHelpText As String = g_Settings.NCUser + ": " + sName + vbCr + "Click '" + btnManualEnterExit.Text + "' to " + sAction + " " + g_Settings.NCUser
                    DisplayInstructionsOrResults(GetBackColor(), sHelpText, Color.Black, 50, True)
                End If 'True /False auto enter exit mode

            End If 'Reloading from database
            bResult = True
        Catch ex As Exception
            MsgBox("Error loading user: " & ex.Message)
            bResult = False
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Selects the computed full name, company, current zone and its outside flag, followed by
    ''' every joined column. The left joins keep users without a badge. For those rows
    ''' badges.deleted_at is NULL, so the callers' deleted filters let them through. A user with
    ''' several badges yields one row per badge. Rows are ordered by last name and capped at iLimit.
    ''' </summary>
    Private Function GetUsersWhereLimit(sWhere As String, iLimit As Integer, conn As DbConnection, Optional lstParams As List(Of DbParameter) = Nothing) As DataRowCollection
        Dim sql As String = "SELECT " & modDatabase.GetSQLForFullName() & " as name," &
                 "companies.name as company, zones.name as current_zone, zones.zone_outside as current_zone_outside" &
                 ", * FROM users " &
                 " LEFT JOIN user_occupancy on user_occupancy.id=users.id " &
                 " left join badges on badges.user_id=users.id " &
                 " left join companies on companies.id=users.company_id " &
                 " left join zones on zones.id=user_occupancy.current_zone_id" &
                 " WHERE " + sWhere + " ORDER BY last_name ASC " +
                 " LIMIT " & iLimit

        ' conn may be Nothing. Callers that pass a connection share it with their own follow-up
        ' queries.
        Return GetDataRowsBySQL(sql, lstParams, conn, Nothing)
    End Function

    ''' <summary>
    ''' Refills the dropdown with up to iUserLimit users matching sFilter across name, badge number,
    ''' employee number and company. One connection is shared by the query and every photo load.
    ''' Items are cleared before the query, so a failure leaves the list empty. The return value
    ''' says whether any row was added.
    ''' </summary>
    Public Function LoadUsersListView(sFilter As String, Optional iUserLimit As Integer = 10) As LIST_LOAD
        Dim iImageListKey As Integer = 0
        Dim lvItem As ListViewItem
        Dim conn As DbConnection = Nothing
        Try
            conn = NewDBConnection(g_sConn)
            conn.Open()

            lsvUsers.BeginUpdate()
            lsvUsers.Items.Clear()
            ilsUsers.Images.Clear()

            '------------------------------------------------------------------------------------
            ' Fill the listview
            '------------------------------------------------------------------------------------

            Dim sSqlWhere As String = ""
            Dim sqlList As New List(Of String)
            sqlList.Add("last_name")
            sqlList.Add("first_name")
            sqlList.Add("badge_no")
            sqlList.Add("employee_no")
            sqlList.Add("companies.name")
            ' CreateSqlWHERE builds the match condition from sFilter over these five columns. The
            ' deleted-record filters are then appended with or without a leading AND.
            sSqlWhere &= CreateSqlWHERE(sqlList, sFilter, False)
            If sSqlWhere = "" Then
                sSqlWhere += " users.deleted_at IS NULL AND badges.deleted_at IS NULL "
            Else
                sSqlWhere += " AND users.deleted_at IS NULL AND badges.deleted_at IS NULL"
            End If

            Dim drUsers As DataRowCollection = GetUsersWhereLimit(sSqlWhere, iUserLimit, conn)

            For i As Integer = 0 To drUsers.Count - 1
                ' Also caps the loop at iUserLimit, in line with the LIMIT in the query.
                If i > iUserLimit - 1 Then Exit For

                If drUsers(i).Item("id") IsNot DBNull.Value Then
                    iImageListKey = FillImageListFromDB(drUsers(i).Item("id"), ilsUsers, conn, Nothing)
                    ' Each text shown in the list is cut to its first 30 characters with Mid. The
                    ' Tag keeps the user id that loadUserFromID uses later.
                    lvItem = New ListViewItem(Mid(CStr(drUsers(i).Item("name")), 1, 30), iImageListKey)
                    lvItem.Tag = drUsers(i).Item("id")

                    lvItem.SubItems.Add(Mid("Badge #: " + NullToString(drUsers(i).Item("badge_no"), ""), 1, 30))

                    lvItem.SubItems.Add(Mid("Company: " + NullToString(drUsers(i).Item("company"), ""), 1, 30))

                    ' The zone sub-item is added only for users inside a zone, so rows can have
                    ' two or three sub-items.
                    If NullToInteger(drUsers(i).Item("current_zone_outside"), -1) = 0 Then
                        lvItem.SubItems.Add(Mid("Current Zone: " + NullToString(drUsers(i).Item("current_zone"), ""), 1, 30))
                    End If

                    lsvUsers.Items.Add(lvItem)
                End If
            Next

        Catch ex As Exception
            ' Error number 52 gets a message about the picture field. Every other error shows its
            ' number and description.
            If Err.Number = 52 Then
                MsgBox("Database " + g_Settings.NCUser + " picture field is corrupt." & vbCrLf & "Images can not display. For support contact" & vbCrLf & "the vendor at www.vendor.example")
            Else
                MsgBox("Error Loading Users: " & Err.Number & ", " & Err.Description & vbCrLf & "For support contact the vendor at www.vendor.example")
            End If
        Finally
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If

                conn.Dispose()
                conn = Nothing
            End If
            ' EndUpdate runs in Finally, so the list resumes painting even after an error.
            lsvUsers.EndUpdate()
        End Try

        If lsvUsers.Items.Count > 0 Then
            Return LIST_LOAD.LL_ACTIVITIES_EXIST
        Else
            Return LIST_LOAD.LL_NO_ACTIVITIES_EXIST
        End If
    End Function


    ''' <summary>
    ''' bShow = False closes the dropdown. It restores the hint when the box is empty, selects all
    ''' the text and stops any pending search so the list does not reopen. bShow = True searches the
    ''' typed text and shows either the matches or the no-matches label.
    ''' </summary>
    Private Sub ShowFilterBox(Optional bShow As Boolean = True)
        If txtManualSearch.Text = "" AndAlso bShow = False Then
            lblEnterUser.Show()
        End If

        If bShow = False Then
            lsvUsers.Hide()
            lblNoMatches.Hide()
            txtManualSearch.SelectAll()

            tmrUserSearch.Stop()
        Else
            '--- check if any text was typed in the filter field
            If txtManualSearch.Text <> "" Then
                lsvUsers.Show()

                ' Quotes are doubled before the filter reaches CreateSqlWHERE. Up to 10 users are
                ' listed.
                If LoadUsersListView(txtManualSearch.Text.Replace("'", "''"), 10) = LIST_LOAD.LL_NO_ACTIVITIES_EXIST Then
                    '--- there is text in the filter field, but no matching users
                    lblNoMatches.Show()
                    lblNoMatches.BringToFront()
                Else
                    lblNoMatches.Hide()
                End If
            Else
                lsvUsers.Hide()
                lblNoMatches.Hide()
            End If 'User typed text in the filter box
        End If
    End Sub


    ''' <summary>
    ''' Closing the panel refreshes the time label, so the chosen past time appears at once.
    ''' </summary>
    Private Sub ShowPastTimeSelector(Optional bShow As Boolean = True)
        pnlPastTime.Visible = bShow
        If bShow = False Then
            UpdateLblTime()
        End If
    End Sub


    ''' <summary>
    ''' Current time uses the pattern M/d/yyyy followed by hh:mm tt. Past time joins the picker's
    ''' short date with the hour, minute and AM/PM combos. With neither option checked the label
    ''' becomes empty.
    ''' </summary>
    Private Sub UpdateLblTime()
        Dim sDateTime As String = ""

        If rdbCurrentDate.Checked Then
            sDateTime = Format(Now(), "M/d/yyyy") & " " & Format(Now(), "hh:mm tt")
        ElseIf rdbPastDate.Checked Then
            sDateTime = dtpManualDate.Value.ToShortDateString() & " " & cboManualHour.Text & ":" & cboManualMinute.Text & " " & cboManualAMPM.Text
        End If

        lblTime.Text = sDateTime
    End Sub


    ''' <summary>
    ''' Switches the mode. All three icons are disposed and replaced, so exactly one is coloured.
    ''' The door/zone combo is refilled, showing only zones marked as muster points in muster mode.
    ''' The highlight panel, background and instructions are updated, the latter with no flash or
    ''' beep.
    ''' </summary>
    Private Sub SetMode(iMode As EntryMode)
        m_CurrentMode = iMode

        If picEntryMode.Image IsNot Nothing Then
            picEntryMode.Image.Dispose()
        End If

        If picExitMode.Image IsNot Nothing Then
            picExitMode.Image.Dispose()
        End If

        If picMusterMode.Image IsNot Nothing Then
            picMusterMode.Image.Dispose()
        End If

        Select Case iMode
            Case EntryMode.MODE_ENTRY
                picEntryMode.Image = My.Resources.mode_entry_color
                picExitMode.Image = My.Resources.mode_exit_grey
                picMusterMode.Image = My.Resources.mode_muster_grey
            Case EntryMode.MODE_EXIT
                picExitMode.Image = My.Resources.mode_exit_color
                picEntryMode.Image = My.Resources.mode_entry_grey
                picMusterMode.Image = My.Resources.mode_muster_grey
            Case EntryMode.MODE_MUSTER
                picMusterMode.Image = My.Resources.mode_muster_color
                picExitMode.Image = My.Resources.mode_exit_grey
                picEntryMode.Image = My.Resources.mode_entry_grey
        End Select

        If iMode = EntryMode.MODE_MUSTER Then
            lblManwayOrZone.Text = g_Settings.NCZone
            FillComboBoxFromDB(cboManwaysOrZones, "SELECT name, id FROM zones WHERE is_muster_point <> 0 AND deleted_at IS NULL", "", True, -1, True, "name", Nothing, Nothing, False, False, "DO_NOT_INCLUDE", "DO_NOT_INCLUDE")
        Else
            lblManwayOrZone.Text = g_Settings.NCDoor
            FillComboBoxFromDB(cboManwaysOrZones, "SELECT name, id FROM doors WHERE deleted_at IS NULL", "", True, -1, True, "name", Nothing, Nothing, False, False, "DO_NOT_INCLUDE", "DO_NOT_INCLUDE")
        End If

        pnlEntryHighlight.Visible = (iMode = EntryMode.MODE_ENTRY)
        pnlExitHighlight.Visible = (iMode = EntryMode.MODE_EXIT)
        pnlMusterHighlight.Visible = (iMode = EntryMode.MODE_MUSTER)

        ' The background is refreshed at once so the new mode colour shows before the instructions
        ' are redrawn.
        cpnlMain.BackColor = GetBackColor()
        cpnlMain.Refresh()
        DisplayInstructionsOrResults(GetBackColor(), GetInstructions(), Color.Black, 0, False)
        txtManualSearch.Focus()
    End Sub


    ''' <summary>
    ''' The timer is stopped first so it fires once per typing pause. The flag is checked again in
    ''' case a programmatic change started it.
    ''' </summary>
    Private Sub tmrUserSearch_Tick(sender As Object, e As EventArgs) Handles tmrUserSearch.Tick
        tmrUserSearch.Stop()
        If m_bProgrammaticallyChangingUser = False Then
            ShowFilterBox()
        End If
    End Sub

    ''' <summary>
    ''' Keeps the displayed current time fresh. This timer is stopped while a past date is selected.
    ''' </summary>
    Private Sub tmrUpdateTime_Tick(sender As Object, e As EventArgs) Handles tmrUpdateTime.Tick
        UpdateLblTime()
    End Sub

End Class
