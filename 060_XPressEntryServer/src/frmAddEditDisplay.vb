''' <summary>
''' A settings page that shows display and add/edit options from the shared g_Settings object and
''' writes the user's choices back to it. LoadData copies each setting into a check box or the
''' pagination text box, while m_bFillingFields is set, so those changes do not count as user edits.
''' After loading, every edit reaches SettingsChanged, which raises SetRecordDirty(True). SaveData
''' first compares a subset of settings with the boxes to decide whether frmSettings1.bReloadFrmMain
''' must be set, then overwrites g_Settings from the controls. chkShowExternalID is enabled only
''' while chkShowExternalFlag is checked, both after loading and after each toggle.
''' </summary>
Public Class frmAddEditDisplay
    Implements ISubSettingsForm
    ''' <summary>
    ''' Starts True so that any control change made before the first LoadData completes is ignored
    ''' by SettingsChanged instead of marking the record dirty.
    ''' </summary>
    Private m_bFillingFields As Boolean = True
    Public Event SetRecordDirty(ByVal bDirty As Boolean) Implements ISubSettingsForm.SetRecordDirty

    Public Sub LoadData() Implements ISubSettingsForm.LoadData
        ' Each assignment below fires CheckedChanged or TextChanged, which is routed to
        ' SettingsChanged; without this flag, simply loading the page would raise SetRecordDirty.
        m_bFillingFields = True
        Me.chkShowBadgeTypesCRUD.Checked = g_Settings.ShowBadgeTypesCRUD
        Me.chkAllowEditingExternalData.Checked = g_Settings.AllowEditingofExternalData
        Me.chkShowExternalFlag.Checked = g_Settings.ShowExternalFlag
        Me.chkShowExternalID.Checked = g_Settings.bShowExternalIDs
        Me.chkShowDeletedRecords.Checked = g_Settings.ShowDeletedRecords
        Me.chkAllowGUIDSwitching.Checked = g_Settings.AllowGUIDSwitching
        Me.chkShowFacilityCode.Checked = g_Settings.ShowFacilityCodeInGrid
        Me.chkShowBadgeExternalID.Checked = g_Settings.ShowBadgeExternalIDInGrid
        Me.chkShowBadgePINInGrid.Checked = g_Settings.ShowBadgePINInGrid
        Me.chkWatchLists.Checked = g_Settings.WatchLists
        Me.chkShowReaderTimezones.Checked = g_Settings.ShowReaderTimezones
        Me.chkShowMerge.Checked = g_Settings.ShowReaderMerging
        Me.chkShowIDScan.Checked = g_Settings.ShowIDScanOptions
        Me.chkShowFreedomSettings.Checked = g_Settings.ShowFreedomReaderForm

        Me.chkShowRFID.Checked = g_Settings.ShowRFID
        Me.chkShowTimezones.Checked = g_Settings.ShowTimezones
        Me.chkShowHolidays.Checked = g_Settings.ShowHolidays
        Me.chkShowVisitorPreregistration.Checked = g_Settings.ShowPreRegistration
        Me.chkShowBadgeLayouts.Checked = g_Settings.ShowBadgeLayouts
        Me.chkShowMusterSites.Checked = g_Settings.ShowMusterSites
        Me.chkShowMaps.Checked = g_Settings.ShowMaps
        Me.chkShowVehicles.Checked = g_Settings.EnableVehicles
        Me.chkOnlyShowUsersToNonAdmin.Checked = g_Settings.OnlyShowUsersToNonAdmin
        Me.chkEmployeeNoUniqueness.Checked = g_Settings.EmployeeNoUnique
        Me.chkShowDoorGPSCoordinates.Checked = g_Settings.ShowDoorGPSCoordinates
        Me.chkShowGPSColumnsInActivityHistory.Checked = g_Settings.ShowGPSColumnsInActivityHistory

        Me.chkShowDoorExternalData2.Checked = g_Settings.ShowDoorExternalData2

        ' The setting is converted implicitly to text here, and this assignment also fires
        ' TextChanged while the filling flag is still set.
        Me.txtPaginationSize.Text = g_Settings.iPagination

        'used to control showing of badge defined fields
        Me.chkBoxShowBDF1.Checked = g_Settings.ShowBDF1
        Me.chkBoxShowBDF2.Checked = g_Settings.ShowBDF2
        Me.chkBoxShowBDF3.Checked = g_Settings.ShowBDF3

        ' Repeats the logic of chkShowExternalFlagCheckedChanged because CheckedChanged does not
        ' fire when the loaded value equals the box's current state, which would leave the enabled
        ' state out of step.
        If chkShowExternalFlag.Checked Then
            chkShowExternalID.Enabled = True
        Else
            chkShowExternalID.Enabled = False
        End If

        Me.chkEnableGenderField.Checked = g_Settings.EnableGenderField

        Me.chkEventHideCompanies.Checked = g_Settings.HideEventsCompaniesFilter
        Me.chkEventHideGroups.Checked = g_Settings.HideEventsGroupsFilter
        Me.chkEventHideUsers.Checked = g_Settings.HideEventsUsersFilter
        ' Cleared only after every field is filled, so only later user edits raise SetRecordDirty.
        m_bFillingFields = False
    End Sub

    Public Sub SaveData() Implements ISubSettingsForm.SaveData
        ' This comparison must run before the assignments below, because afterwards every setting
        ' would already equal its box. Only the settings listed here set the reload flag. For
        ' example, if ShowMaps was True and chkShowMaps is now unchecked, the flag is set.
        ' Changing ShowDeletedRecords or the pagination size alone does not set it.
        If ((g_Settings.ShowBadgeTypesCRUD <> Me.chkShowBadgeTypesCRUD.Checked) _
            OrElse (g_Settings.WatchLists <> Me.chkWatchLists.Checked) _
            OrElse (g_Settings.ShowFacilityCodeInGrid <> Me.chkShowFacilityCode.Checked) _
            OrElse (g_Settings.ShowBadgeExternalIDInGrid <> Me.chkShowBadgeExternalID.Checked) _
            OrElse g_Settings.ShowBadgePINInGrid <> Me.chkShowBadgePINInGrid.Checked _
            OrElse g_Settings.ShowRFID <> Me.chkShowRFID.Checked _
            OrElse g_Settings.ShowTimezones <> Me.chkShowTimezones.Checked _
            OrElse g_Settings.ShowHolidays <> Me.chkShowHolidays.Checked _
            OrElse g_Settings.ShowPreRegistration <> Me.chkShowVisitorPreregistration.Checked _
            OrElse g_Settings.ShowBadgeLayouts <> Me.chkShowBadgeLayouts.Checked _
            OrElse g_Settings.AllowEditingofExternalData <> Me.chkAllowEditingExternalData.Checked _
            OrElse g_Settings.ShowMusterSites <> Me.chkShowMusterSites.Checked _
            OrElse (g_Settings.ShowMaps <> Me.chkShowMaps.Checked) _
            OrElse (g_Settings.OnlyShowUsersToNonAdmin <> Me.chkOnlyShowUsersToNonAdmin.Checked) _
            OrElse (g_Settings.ShowBDF1 <> Me.chkBoxShowBDF1.Checked) _
            OrElse (g_Settings.ShowBDF2 <> Me.chkBoxShowBDF2.Checked) _
            OrElse (g_Settings.ShowBDF3 <> Me.chkBoxShowBDF3.Checked) _
            OrElse (g_Settings.EnableVehicles <> Me.chkShowVehicles.Checked)) Then
            'do rebuild main form because users don't see toolbar items based on these settings
            frmSettings1.bReloadFrmMain = True
        End If
        g_Settings.ShowBDF1 = Me.chkBoxShowBDF1.Checked
        g_Settings.ShowBDF2 = Me.chkBoxShowBDF2.Checked
        g_Settings.ShowBDF3 = Me.chkBoxShowBDF3.Checked
        g_Settings.ShowBadgeTypesCRUD = Me.chkShowBadgeTypesCRUD.Checked
        g_Settings.AllowEditingofExternalData = Me.chkAllowEditingExternalData.Checked
        g_Settings.ShowExternalFlag = Me.chkShowExternalFlag.Checked
        ' Saved from the box even while it is disabled, so its last checked state is kept when the
        ' external flag is turned off.
        g_Settings.bShowExternalIDs = Me.chkShowExternalID.Checked
        g_Settings.ShowDeletedRecords = Me.chkShowDeletedRecords.Checked
        g_Settings.AllowGUIDSwitching = Me.chkAllowGUIDSwitching.Checked
        g_Settings.ShowFacilityCodeInGrid = Me.chkShowFacilityCode.Checked
        g_Settings.ShowBadgeExternalIDInGrid = Me.chkShowBadgeExternalID.Checked
        g_Settings.ShowBadgePINInGrid = Me.chkShowBadgePINInGrid.Checked
        g_Settings.WatchLists = Me.chkWatchLists.Checked
        g_Settings.ShowReaderMerging = Me.chkShowMerge.Checked
        g_Settings.ShowReaderTimezones = Me.chkShowReaderTimezones.Checked
        g_Settings.ShowIDScanOptions = Me.chkShowIDScan.Checked
        g_Settings.ShowFreedomReaderForm = Me.chkShowFreedomSettings.Checked
        g_Settings.EmployeeNoUnique = Me.chkEmployeeNoUniqueness.Checked
        g_Settings.ShowDoorGPSCoordinates = Me.chkShowDoorGPSCoordinates.Checked
        g_Settings.ShowGPSColumnsInActivityHistory = Me.chkShowGPSColumnsInActivityHistory.Checked


        g_Settings.ShowRFID = Me.chkShowRFID.Checked
        g_Settings.ShowTimezones = Me.chkShowTimezones.Checked
        g_Settings.ShowHolidays = Me.chkShowHolidays.Checked
        g_Settings.ShowPreRegistration = Me.chkShowVisitorPreregistration.Checked
        g_Settings.ShowBadgeLayouts = Me.chkShowBadgeLayouts.Checked
        g_Settings.ShowMusterSites = Me.chkShowMusterSites.Checked
        g_Settings.ShowMaps = Me.chkShowMaps.Checked
        g_Settings.EnableVehicles = Me.chkShowVehicles.Checked
        g_Settings.OnlyShowUsersToNonAdmin = Me.chkOnlyShowUsersToNonAdmin.Checked
        g_Settings.ShowDoorExternalData2 = Me.chkShowDoorExternalData2.Checked

        ' The text normally holds the whole number of zero or more left by
        ' txtPaginationSize_LostFocus, and it is converted implicitly to the setting's type.
        g_Settings.iPagination = Me.txtPaginationSize.Text
        g_Settings.EnableGenderField = Me.chkEnableGenderField.Checked


        g_Settings.HideEventsCompaniesFilter = Me.chkEventHideCompanies.Checked
        g_Settings.HideEventsGroupsFilter = Me.chkEventHideGroups.Checked
        g_Settings.HideEventsUsersFilter = Me.chkEventHideUsers.Checked
    End Sub

    ''' <summary>
    ''' Returns the page itself so the caller can host it as a form.
    ''' </summary>
    Public Function GetForm() As System.Windows.Forms.Form Implements ISubSettingsForm.GetForm
        Return Me
    End Function

    Private Sub SettingsChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowBadgeTypesCRUD.CheckedChanged, txtPaginationSize.TextChanged, chkWatchLists.CheckedChanged, chkShowMerge.CheckedChanged _
                        , chkShowReaderTimezones.CheckedChanged, chkShowDeletedRecords.CheckedChanged _
                        , chkShowDoorExternalData2.CheckedChanged, chkShowGPSColumnsInActivityHistory.CheckedChanged _
                        , chkShowFacilityCode.CheckedChanged, chkShowBadgeExternalID.CheckedChanged _
                        , chkShowExternalFlag.CheckedChanged, chkShowExternalID.CheckedChanged _
                        , chkShowBadgePINInGrid.CheckedChanged, chkAllowEditingExternalData.CheckedChanged, chkAllowGUIDSwitching.CheckedChanged, chkBoxShowBDF1.CheckedChanged, chkBoxShowBDF2.CheckedChanged, chkBoxShowBDF3.CheckedChanged, chkShowIDScan.CheckedChanged, chkShowMaps.CheckedChanged, chkShowFreedomSettings.CheckedChanged, chkShowDoorGPSCoordinates.CheckedChanged, chkShowVehicles.CheckedChanged, chkEmployeeNoUniqueness.CheckedChanged, chkShowMusterSites.CheckedChanged, chkShowBadgeLayouts.CheckedChanged, chkShowVisitorPreregistration.CheckedChanged, chkShowHolidays.CheckedChanged, chkShowRFID.CheckedChanged, chkShowTimezones.CheckedChanged, chkEnableGenderField.CheckedChanged, chkOnlyShowUsersToNonAdmin.CheckedChanged, chkEventHideCompanies.CheckedChanged, chkEventHideGroups.CheckedChanged, chkEventHideUsers.CheckedChanged
        ' Set during LoadData, so programmatic fills stop here and only user edits mark the record
        ' dirty.
        If m_bFillingFields Then Exit Sub
        RaiseEvent SetRecordDirty(True)
    End Sub


    ''' <summary>
    ''' Runs in addition to SettingsChanged, which also handles this box. Unchecking the flag only
    ''' disables chkShowExternalID and leaves its checked state unchanged.
    ''' </summary>
    Private Sub chkShowExternalFlagCheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkShowExternalFlag.CheckedChanged
        If chkShowExternalFlag.Checked Then
            chkShowExternalID.Enabled = True
        Else
            chkShowExternalID.Enabled = False
        End If
    End Sub
    Private Sub txtPaginationSize_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPaginationSize.LostFocus
        ' Val reads the leading number and ignores the rest: "25 rows" gives 25 and "abc" gives 0.
        ' Assigning its Double result to an Integer rounds it, so "3.7" gives 4 and "2.5" gives 2.
        ' A value beyond the Integer range is limited to that range before the conversion.
        Dim dValue As Double = Val(txtPaginationSize.Text)
        ' Converting a Double outside the Integer range to an Integer throws OverflowException, so
        ' the value is limited first. For example, "99999999999" becomes 2147483647.
        If dValue > Integer.MaxValue Then dValue = Integer.MaxValue
        If dValue < Integer.MinValue Then dValue = Integer.MinValue
        ' Implicit narrowing with banker's rounding, as described above.
        Dim iValue As Integer = dValue
        ' Zero and negative results both become 0; for example, "-5" is shown as 0.
        If iValue <= 0 Then
            iValue = 0
        End If

        ' Writing a different text fires TextChanged and so marks the record dirty. For example,
        ' "25 rows" is replaced by "25". When the text is already normalized, it does not change,
        ' no event fires and the record is not marked dirty.
        txtPaginationSize.Text = iValue
    End Sub

    Private Sub Label42_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label42.Click

    End Sub
End Class
