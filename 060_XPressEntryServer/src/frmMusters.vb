' Edits the mustering settings of a reader profile. LoadReaderProfile copies a ReaderProfileData
' object into check boxes, text boxes and a muster-site combo box, and SaveReaderProfile copies
' those controls back into the object. While loading, the shared m_bFillingFields flag is set so
' that the change handlers, which otherwise raise SetRecordDirty(True), stay silent as code fills
' the controls. The combo box is refilled from the muster_sites table on every load, and the
' stored site id is mapped to a list index. Sample buttons put example SQL into the custom list
' and detail text boxes.
Imports Ralvaria.Models
Imports Ralvaria.Forms
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Utilities

Public Class frmMusters : Implements ISubReaderProfileSettings

    ''' <summary>
    ''' Raised with True when the user changes any muster control, signalling unsaved edits in the
    ''' profile.
    ''' </summary>
    Public Event SetRecordDirty(ByVal bDirty As Boolean) Implements ISubReaderProfileSettings.SetRecordDirty

    ''' <summary>
    ''' True only for the duration of LoadReaderProfile, so programmatic control changes do not mark
    ''' the record dirty.
    ''' </summary>
    Private m_bFillingFields As Boolean = False

    Public Sub SaveReaderProfile(updateCommand As System.Data.Common.DbCommand, ByRef profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.SaveReaderProfile
        ' -1 means no site; it is kept when the combo has no selection, for example after the
        ' clear button, so mustering_group_id is then saved as -1.
        Dim iSelectedMusterSiteNo As Integer = -1

        ' Every combo item is an ItemWithID, because LoadReaderProfile fills the list that way.
        If Not (Me.cboMusterSite.SelectedItem Is Nothing) Then iSelectedMusterSiteNo = CType(Me.cboMusterSite.SelectedItem, ItemWithID).ID


        'use settings from data object
        If Not (profileObj Is Nothing) Then
            With profileObj

                .allow_finishing_muster = Me.chkAllowFinishingMuster.Checked
                .muster_remain_in_zone = Me.chkMusterRemainInZone.Checked
                .muster_enable_missing_search = Me.chkEnableMissingSearch.Checked
                .mustering_group_id = iSelectedMusterSiteNo
                .show_and_sort_by_last_reader_scan = Me.chkShowAndSortByLastReaderScan.Checked

                .muster_custom_list_sql = Me.txtMusterCustomListSQL.Text
                .muster_custom_display_sql = Me.txtMusterCustomDetailSQL.Text
                .muster_custom_list_alignment = Me.txtMusterCustomListAlignment.Text
                .muster_custom_list_size = Me.txtMusterCustomListSize.Text
                .swipe_to_muster = Me.chkSwipetoMuster.Checked
                .allow_change_muster_site = Me.chkAllowChangeMusterSite.Checked


                .muster_auto_logout_enabled = Me.chkMusterAutoLogoutEnabled.Checked

                .disable_muster_zone_setting = Me.chkDisableMusterZoneSettings.Checked

            End With
        End If

    End Sub

    Public Sub LoadReaderProfile(drProfile As System.Data.DataRow, profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.LoadReaderProfile
        ' Set before any control is touched, because each assignment below fires SettingsChanged.
        m_bFillingFields = True

        Dim iSelectedMusterSite As Integer = -1
        Dim iFoundMusterSite As Integer = -1

        If Not (profileObj Is Nothing) Then

            ' A null id becomes -1, and any value not greater than 0 leaves the combo without a
            ' selection.
            iFoundMusterSite = modGeneral.NullToInteger(profileObj.mustering_group_id, -1)

            Me.chkAllowFinishingMuster.Checked = modGeneral.NullToBoolean(profileObj.allow_finishing_muster)
            Me.chkMusterRemainInZone.Checked = modGeneral.NullToBoolean(profileObj.muster_remain_in_zone, False)
            Me.chkEnableMissingSearch.Checked = modGeneral.NullToBoolean(profileObj.muster_enable_missing_search, False)
            Me.txtMusterCustomListSQL.Text = modGeneral.NullToString(profileObj.muster_custom_list_sql, "")
            Me.txtMusterCustomDetailSQL.Text = modGeneral.NullToString(profileObj.muster_custom_display_sql, "")
            Me.txtMusterCustomListAlignment.Text = modGeneral.NullToString(profileObj.muster_custom_list_alignment, "")
            Me.txtMusterCustomListSize.Text = modGeneral.NullToString(profileObj.muster_custom_list_size, "")

            Me.chkMusterAutoLogoutEnabled.Checked = modGeneral.NullToBoolean(profileObj.muster_auto_logout_enabled)
            Me.chkShowAndSortByLastReaderScan.Checked = modGeneral.NullToBoolean(profileObj.show_and_sort_by_last_reader_scan)

            ' These three fields are read directly, without the null conversion used above.
            Me.chkSwipetoMuster.Checked = profileObj.swipe_to_muster
            Me.chkAllowChangeMusterSite.Checked = profileObj.allow_change_muster_site

            Me.chkDisableMusterZoneSettings.Checked = profileObj.disable_muster_zone_setting

        End If

        ' Runs on every load, even when profileObj is Nothing, listing sites by name and leaving
        ' out rows with deleted_at set.
        FillComboBoxFromDB(Me.cboMusterSite, "SELECT id, name from muster_sites where deleted_at IS NULl order by name ASC", "", False, -1, True, "name", Nothing, Nothing, False, True, "", "DO_NOT_INCLUDE")
        ' Linear search from id to index: if site id 7 is the third item, iSelectedMusterSite
        ' becomes 2; if the id is absent, the index stays -1 and the combo shows nothing.
        If iFoundMusterSite > 0 Then
            For i As Integer = 0 To Me.cboMusterSite.Items.Count - 1 Step 1
                If CType(Me.cboMusterSite.Items(i), ItemWithID).ID = iFoundMusterSite Then
                    iSelectedMusterSite = i
                    Exit For
                End If
            Next
        End If

        ' This fires SelectedIndexChanged, but the flag is still True, so no dirty event follows.
        Me.cboMusterSite.SelectedIndex = iSelectedMusterSite


        ' Cleared last so that later edits by the user mark the record dirty.
        m_bFillingFields = False

    End Sub

    Private Sub btnClearMusteringGroup_Click(sender As Object, e As EventArgs) Handles btnClearMusteringGroup.Click
        ' Also fires SelectedIndexChanged when a site was selected; the explicit raise below
        ' covers the case where the index was already -1.
        Me.cboMusterSite.SelectedIndex = -1
        If Not (m_bFillingFields) Then RaiseEvent SetRecordDirty(True)
    End Sub

    ''' <summary>
    ''' A single handler for every editable control, so a new control needs its event added to this
    ''' Handles list to mark the record dirty.
    ''' </summary>
    Private Sub SettingsChanged(sender As Object, e As EventArgs) Handles chkAllowFinishingMuster.CheckedChanged,
                                                                            chkMusterRemainInZone.CheckedChanged,
                                                                            chkEnableMissingSearch.CheckedChanged,
                                                                            cboMusterSite.SelectedIndexChanged,
                                                                            txtMusterCustomListSQL.TextChanged,
                                                                            chkShowAndSortByLastReaderScan.CheckedChanged,
                                                                            chkMusterAutoLogoutEnabled.CheckedChanged,
                                                                            txtMusterCustomDetailSQL.TextChanged,
                                                                            txtMusterCustomListAlignment.TextChanged,
                                                                            txtMusterCustomListSize.TextChanged,
                                                                            chkSwipetoMuster.CheckedChanged,
                                                                            chkAllowChangeMusterSite.CheckedChanged,
                                                                            chkDisableMusterZoneSettings.CheckedChanged


        If Not (m_bFillingFields) Then RaiseEvent SetRecordDirty(True)
    End Sub

    Private Sub btnClearListSQL_Click(sender As Object, e As EventArgs) Handles btnClearListSQL.Click
        ' Clearing the text fires TextChanged, which goes through SettingsChanged, so no separate
        ' dirty event is raised here.
        Me.txtMusterCustomListSQL.Text = ""

    End Sub

    Private Sub btnClearDetailSQL_Click(sender As Object, e As EventArgs) Handles btnClearDetailSQL.Click
        Me.txtMusterCustomDetailSQL.Text = ""
    End Sub

    Private Sub btnSampleListSQL_Click(sender As Object, e As EventArgs) Handles btnSampleListSQL.Click
        ' SQLite-style sample: joins the upper-cased name, the local zone timestamp and the zone
        ' name with a trailing number trimmed, so "Lobby (12)" becomes "Lobby " after the three
        ' RTRIM calls.
        Me.txtMusterCustomListSQL.Text = "SELECT UPPER(users.last_name) || ', ' || UPPER(users.first_name)   " & vbCrLf &
            "|| x'0d0a' || strftime('%m/%d/%Y %H:%M:%S',DATETIME(current_zone_timestamp, 'localtime'))" & vbCrLf &
            "|| x'0d0a' || RTRIM(RTRIM(RTRIM(zones.name,')'),'0123456789'),'(')"

    End Sub

    Private Sub btnSampleDetailSQL_Click(sender As Object, e As EventArgs) Handles btnSampleDetailSQL.Click
        ' Sample detail query: name plus one badge number per user, the subquery taking the first
        ' match through LIMIT 1.
        Me.txtMusterCustomDetailSQL.Text = "SELECT users.last_name || ', ' || users.first_name" & vbCrLf &
            "|| x'0d0a' " & vbCrLf &
            "||  (SELECT badge_no from badges where badges.user_id=users.id LIMIT 1)" & vbCrLf &
            "FROM users"

    End Sub


End Class
