' Binds the visitor-related reader profile settings to this panel's controls: checkboxes, a
' user-profile combo and a checked list of badge types. LoadReaderProfile fills both lists from
' database queries and then copies values from a ReaderProfileData into the controls.
' SaveReaderProfile copies the controls back onto the same object. The m_bFillingFields flag is
' shared between loading and SettingsChanged, so that SetRecordDirty is raised for user edits but
' not while the form is being filled.
Imports System.Data.Common
Imports Ralvaria.Forms
Imports Ralvaria.Models
Public Class frmRdVisitors
    Implements ISubReaderProfileSettings

    ''' <summary>
    ''' True while LoadReaderProfile sets controls, so their change events are not reported as
    ''' edits.
    ''' </summary>
    Private m_bFillingFields As Boolean = False

    Public Event SetRecordDirty As ISubReaderProfileSettings.SetRecordDirtyEventHandler Implements ISubReaderProfileSettings.SetRecordDirty

    Public Sub SaveReaderProfile(updateCommand As DbCommand, ByRef profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.SaveReaderProfile

        ' Stays -1 when nothing is selected in the combo, and that -1 is what gets stored.
        Dim nProfileID As Integer = -1

        If (cboVisitorUserProfile.SelectedIndex >= 0) Then
            Dim item As ItemWithID = DirectCast(cboVisitorUserProfile.Items(cboVisitorUserProfile.SelectedIndex), ItemWithID)
            nProfileID = item.ID
        End If

        ' Checked badge IDs are joined with ";". For example, items with IDs 3 and 7 give "3;7;",
        ' which the trim turns into "3;7". No checked items give an empty string.
        Dim sBadgeTypes As String = ""

        For i As Integer = 0 To (clbVisitorBadgeTypes.Items.Count - 1)
            If (clbVisitorBadgeTypes.GetItemChecked(i)) Then
                sBadgeTypes &= clbVisitorBadgeTypes.Items(i).ID & ";"
            End If
        Next
        sBadgeTypes = sBadgeTypes.TrimEnd(";"c)


        profileObj.enable_idscan_dotnet = chkEnableIDScan.Checked
        profileObj.assign_temp_visitor_badges = chkAssignTemporaryVisitorBadges.Checked
        profileObj.extended_visitor_fields = chkEnableExtendedFields.Checked
        profileObj.destination_entry = chkEnableDestinationEntry.Checked
        profileObj.multiple_occupancy = chkEnableMultipleOccupancy.Checked
        profileObj.visitor_profile_id = nProfileID
        profileObj.validate_scanned_ids = chkValidateScannedID.Checked
        profileObj.check_watch_lists_for_name = chkWatchListForName.Checked
        profileObj.visitor_badge_types = sBadgeTypes

    End Sub
    Public Sub LoadReaderProfile(drProfile As DataRow, profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.LoadReaderProfile
        ' Set before any control is touched, because every Checked or SelectedIndex assignment
        ' below fires SettingsChanged.
        m_bFillingFields = True

        chkEnableDestinationEntry.Checked = profileObj.destination_entry
        chkEnableMultipleOccupancy.Checked = profileObj.multiple_occupancy
        chkEnableIDScan.Checked = profileObj.enable_idscan_dotnet
        chkAssignTemporaryVisitorBadges.Checked = profileObj.assign_temp_visitor_badges
        chkEnableExtendedFields.Checked = profileObj.extended_visitor_fields

        ' The combo is refilled with user profiles not marked deleted, ordered by name, before the
        ' stored id can be matched against its items.
        Ralvaria.DatabaseSync.modDatabase.FillComboBoxFromDB(cboVisitorUserProfile, "SELECT * from user_profiles where deleted_at IS NULL order by NAME ASC", Ralvaria.DatabaseSync.modDatabase.g_sConn, "id", "name", "DO_NOT_INCLUDE", "DO_NOT_INCLUDE", "", False, False, False, "")
        Dim nVisitorUserProfile As Integer = -1
        nVisitorUserProfile = profileObj.visitor_profile_id

        ' Cleared first so the selection left from an earlier load is not kept while SetComboEntry
        ' looks up the stored id.
        cboVisitorUserProfile.SelectedIndex = -1
        ItemWithID.SetComboEntry(cboVisitorUserProfile, nVisitorUserProfile, False)

        chkValidateScannedID.Checked = profileObj.validate_scanned_ids
        chkWatchListForName.Checked = profileObj.check_watch_lists_for_name


        ' The badge list is refilled with non-deleted badge types, so the checks below apply to
        ' the current items.
        Ralvaria.DatabaseSync.modDatabase.FillComboBoxFromDB(clbVisitorBadgeTypes, "SELECT id, name from badge_types where deleted_at IS NULl order by name ASC", "", False, -1, True, "name", Nothing, Nothing, False, True, "DO_NOT_INCLUDE", "DO_NOT_INCLUDE")
        clbVisitorBadgeTypes.ClearSelected()
        Dim sBadgetypes As String = profileObj.visitor_badge_types

        ' Reverses the save format: the stored string is split on ";" and each item is checked
        ' when its ID is among the parts. A null or empty string unchecks every item.
        If (String.IsNullOrEmpty(sBadgetypes) = False) Then

            Dim asBadgeTypes As String() = sBadgetypes.Split(";"c)

            Dim oBadgeArr As New ArrayList(asBadgeTypes)

            For i As Integer = 0 To clbVisitorBadgeTypes.Items.Count - 1
                Dim oBadgeType As ItemWithID = DirectCast(clbVisitorBadgeTypes.Items(i), ItemWithID)
                Dim bChecked As Boolean = oBadgeArr.Contains(oBadgeType.ID)
                clbVisitorBadgeTypes.SetItemChecked(i, bChecked)
            Next

        Else
            For i As Integer = 0 To clbVisitorBadgeTypes.Items.Count - 1
                clbVisitorBadgeTypes.SetItemChecked(i, False)
            Next
        End If


        m_bFillingFields = False
    End Sub

    ''' <summary>
    ''' Handles the events of all the panel's controls and marks the record dirty only when the
    ''' change did not come from LoadReaderProfile.
    ''' </summary>
    Private Sub SettingsChanged(sender As Object, e As EventArgs) Handles chkEnableIDScan.CheckedChanged, chkAssignTemporaryVisitorBadges.CheckedChanged, chkEnableExtendedFields.CheckedChanged, chkEnableDestinationEntry.CheckedChanged, chkEnableMultipleOccupancy.CheckedChanged, cboVisitorUserProfile.SelectedIndexChanged,
        chkWatchListForName.CheckedChanged, chkValidateScannedID.CheckedChanged, clbVisitorBadgeTypes.SelectedIndexChanged
        If (m_bFillingFields = False) Then
            RaiseEvent SetRecordDirty(True)
        End If
    End Sub
End Class
