' Handles the setup form's option checkboxes, the alarm-device and subscription buttons, and the
' form's Load event. Load copies the saved option table m_htOptions into the controls through a
' key-to-control map. It then restores the password, the chosen directory, the field mappings, the
' ID checklists and the custom fields, and finally applies the OpenAccess or DataConduit enable
' state. The buttons work through the shared _testConnect object and report its status text in
' message boxes. The lists m_lstSegments, m_lstBadgeTypes and m_lstVehicleTypes are parsed before
' the checklists are filled, because they decide which items start checked.
Imports Ralvaria.Forms
Imports Ralvaria.Utilities.modGeneral
Partial Public Class frmOnGuardDataSetup
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The day label and counter are editable only while the expired-badge filter is ticked.
    ''' </summary>
    Private Sub chkFilterExpiredBadges_CheckedChanged(sender As Object, e As EventArgs) Handles chkFilterExpiredBadges.CheckedChanged
        lblExpiredDate.Enabled = chkFilterExpiredBadges.Checked
        nudFilterExpiredDateDays.Enabled = chkFilterExpiredBadges.Checked
    End Sub

    ''' <summary>
    ''' Checks the prefix, asks for confirmation, and rebuilds the connection from the current
    ''' control values. It then checks the connection status before creating the logical source and
    ''' devices.
    ''' </summary>
    Private Sub btnAlarmCreateLogicalSourceAndDevice_Click(sender As Object, e As EventArgs) Handles btnAlarmCreateLogicalSourceAndDevice.Click

        ' One status string is shared by both calls, so each message box shows the text left by
        ' the last call that ran.
        Dim _status As String = ""

        ' Only an exactly empty prefix is rejected; whitespace passes.
        If txtAlarmLogicalDeviceReaderPrefix.Text = "" Then
            MsgBox("Please add Logical Device Reader Prefix")
            Exit Sub
        End If

        If MsgBox("This will create a Logical Devices for all readers", vbYesNo, "Are you Sure?") = vbYes Then

            ' The connection is created or loaded only after the user confirms.
            CreateOrLoadTestConnect()

            ' Devices are created only if the status check succeeds; _status then carries that
            ' call's message.
            If _testConnect.GetStatus(_status) Then

                ' The message shown on either branch is the text this call wrote into _status.
                If _testConnect.CreateLogicalSourceAndDevices(_status) Then
                    MsgBox("Success :" & _status)
                Else
                    MsgBox("Failure:" & vbCrLf & _status)
                End If

            Else
                MsgBox("Error Connecting: " & _status)
            End If

        End If

    End Sub

    ''' <summary>
    ''' The vehicle group can be edited only while vehicle mapping is ticked.
    ''' </summary>
    Private Sub chkEnableVehiclesFromBadgeTypes_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableVehiclesFromBadgeTypes.CheckedChanged
        grbVehicles.Enabled = chkEnableVehiclesFromBadgeTypes.Checked
        ' Defaults are filled only into empty fields, so an existing mapping is kept. This runs on
        ' both check and uncheck.
        If String.IsNullOrEmpty(txtVehicleLicPlate.Text) Then
            txtVehicleLicPlate.Text = "SSNO"
        End If
        If String.IsNullOrEmpty(txtVehicleType.Text) Then
            txtVehicleType.Text = "ADDRESS"
        End If
        If String.IsNullOrEmpty(txtVehicleID.Text) Then
            txtVehicleID.Text = "MIDNAME"
        End If

    End Sub

    ''' <summary>
    ''' Uses _testConnect as it stands, without rebuilding its settings from the controls.
    ''' </summary>
    Private Sub btnDeleteSubscription_Click(sender As Object, e As EventArgs) Handles btnDeleteSubscription.Click
        Dim result As MsgBoxResult
        ' ToLower makes the check case-insensitive, so only descriptions containing "xpressentry"
        ' in any casing can be deleted.
        If txtSubName.Text.ToLower.Contains("xpressentry") = False Then
            MsgBox("Subscription Description must contain XPressEntry")
            Exit Sub
        End If
        result = MsgBox("This will delete the OpenAccess Business Event Subscription with description " & txtSubName.Text & ". This may affect other XPressEntry subscriptions. Are you sure you want to continue?", MsgBoxStyle.YesNo, "Delete Subscription")

        If result = MsgBoxResult.Yes Then
            Dim status As String = ""
            ' status starts empty and is passed to both calls in turn.
            _testConnect.GetStatus(status)
            _testConnect.deleteSubscription(status, txtSubName.Text)
            ' Success is judged only by status being empty after deleteSubscription; the result of
            ' GetStatus is not checked.
            If status.Equals("") Then
                MessageBox.Show("Subscription with Description " & txtSubName.Text & " Deleted")
            Else
                MessageBox.Show("Error Deleting Subscription: " & status)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Lists the subscriptions reported by _testConnect, one per line.
    ''' </summary>
    Private Sub btnCheckSubscriptions_Click(sender As Object, e As EventArgs) Handles btnCheckSubscriptions.Click
        Dim msg As String = ""
        Dim subscriptionList As List(Of String) = _testConnect.getSubscription(msg)
        ' A Nothing list and an empty list are both reported as an error, with msg holding the
        ' reason.
        If subscriptionList Is Nothing OrElse subscriptionList.Count = 0 Then
            MsgBox("Error Retrieving List of Subscriptions related to XPressEntry: " & msg)
            Exit Sub
        End If
        Dim subList As String = ""
        ' Every name gets a trailing line break, so "A" and "B" give "A", newline, "B", newline.
        For Each s As String In subscriptionList
            subList += s & vbCrLf
        Next
        MsgBox("List of Subscriptions related to XPressEntry: " & vbCrLf & subList)
    End Sub

    ''' <summary>
    ''' The gender field picker can be used only while gender sync is ticked.
    ''' </summary>
    Private Sub chkEnableUserGenderSync_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableUserGenderSync.CheckedChanged
        cboUserGenderFields.Enabled = chkEnableUserGenderSync.Checked
    End Sub

    ''' <summary>
    ''' Shared by three checkboxes. The visitor filter option is enabled only when visitors aren't
    ''' excluded and at least one badge filter is on. The expired-badge box also fires the handler
    ''' for its day controls, so both handlers run on each change.
    ''' </summary>
    Private Sub chkFilterActiveBadge_CheckedChanged(sender As Object, e As EventArgs) Handles chkCardholdersOnlyNoVisitors.CheckedChanged, chkFilterActiveBadge.CheckedChanged, chkFilterExpiredBadges.CheckedChanged
        ' If visitors are allowed and only the active filter is ticked, the result is True. If
        ' no-visitors is ticked, the result stays False whatever the badge filters are.
        Dim visitorEnabled As Boolean = False
        If Not chkCardholdersOnlyNoVisitors.Checked Then
            If chkFilterActiveBadge.Checked OrElse chkFilterExpiredBadges.Checked Then
                visitorEnabled = True
            End If
        End If

        chkApplyFilterVisitors.Enabled = visitorEnabled
    End Sub

    ' Shows the data manager's saved options (m_htOptions, as BuildOptionsHashTable writes them) in the controls;
    ' a control whose key is not saved keeps its own default.
    Private Sub frmOnGuardDataSetup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' A new table means a first-time setup shows every control at its own default, and
        ' ContainsKey below has a table to run on.
        If m_htOptions Is Nothing Then m_htOptions = New Hashtable
        ' The keys match those that BuildOptionsHashTable writes. Keys that need special handling
        ' (password, directory, mappings, ID lists, custom fields) are left out and restored after
        ' the loop.
        Dim htControls As New Dictionary(Of String, Control) From {
            {"access_denied_events", chkAccessDeniedEvents}, {"accesslevel_segment", chkSegmentAccessLevel}, _
            {"activity_software_events", chkActivitySoftwareEvents}, {"alarm_logical_device_reader_prefix", txtAlarmLogicalDeviceReaderPrefix}, _
            {"alarm_logical_source_name", txtAlarmLogicalSourceName}, {"async_event_handling", chkAsyncEventHandling}, _
            {"badge_and_person_software_events", chkBadgeAndPersonSoftwareEvents}, {"badge_deactivation", chkBadgeDeactivation}, _
            {"badge_invalid_override", txtBadgeInvalidOverride}, {"cardholder_segment", chkCardholderSegment}, _
            {"cardholders_no_visitors", chkCardholdersOnlyNoVisitors}, {"check_heartbeat", chkCheckHeartbeat}, {"companies_list", txtCustomList}, _
            {"companies_reference", txtCustomReference}, {"custom_access_levels", chkCustomAccessLevelAssignmentsForSRS}, _
            {"dataconduit_door_prefix", txtDataconduITDoorPrefix}, {"dataconduit_source_name", txtDataconduITSourceName}, _
            {"days_between_software_event_cleanup", nudDaysBeforeSoftwareEventRemoval}, _
            {"delete_software_events_upon_processing", chkDeleteSoftwareEventsUponProcessing}, _
            {"dont_send_access_grant_or_deny", chkDontSendAccessGrantOrDeny}, {"download_activity_timer", nudLastNumHours}, _
            {"enable_data_protect", chkDataProtect}, {"enable_occupancy_debug", chkOccupancyDebug}, {"enable_record_deletion", chkDeleteRecords}, _
            {"enable_user_gender_mappings", chkEnableUserGenderSync}, {"enable_vehicle_mappings", chkEnableVehiclesFromBadgeTypes}, _
            {"exclude_badge_types", chkExcludeSelectedBadges}, {"filter_active_cardholders", chkFilterActiveBadge}, _
            {"filter_active_cardholders_days", nudFilterExpiredDateDays}, {"filter_apply_visitors", chkApplyFilterVisitors}, _
            {"filter_expired_cardholders", chkFilterExpiredBadges}, {"fingerprint_type_ids", txtFingerprintTypeIDs}, _
            {"gender_field", txtUserGenderField}, {"get_activities", chkActivities}, {"get_occupancies", chkOccupancy}, _
            {"ignore_empty_area", chkIgnoreEmptyArea}, {"ignore_last_dm_sync_hours", chkIgnoreLastDMSyncHours}, _
            {"in_memory_temp_tables", chkInMemoryTempTables}, {"large_data_failure_count", txtLargeDataFailureCount}, _
            {"large_data_step_size", txtLargeDataStepSize}, {"large_user_table", chkLargeUserSet}, {"legacy_api", chkLegacy}, _
            {"new_pictures_function", chkNewPicturesFunction}, {"onguard_hazard_safe_areas", chkUseOnGuardHazardSafeAreas}, _
            {"only_cardholders_with_badges", chkCardholdersWithBadges}, {"open_access_login", radioBtnOpenAccess}, _
            {"open_access_port", nudOpenAccessPort}, {"page_size", nudPageSize}, {"picture_query_size", nudPictureQuerySize}, _
            {"reader_segment", chkSegmentReader}, {"remote_name", txtRemoteName}, {"remote_namespace", txtNamespace}, {"request_timeout", nudTimeout}, _
            {"send_login_activities", chkSendLoginActivities}, {"send_visitors", chkSendVisitors}, {"software_event_retry_count", nudRetryCount}, _
            {"software_events", chkSoftwareEvents}, {"subscribe_to_soft_apb_events", chkSoftAPBEvents}, {"subscription_description", txtSubName}, _
            {"sync_employee_id", chkSyncEmployeeID}, {"sync_fingerprints_from_onguard", chkSyncFingerprintsFromOnGuard}, _
            {"sync_user_email", chkSyncEmail}, {"sync_user_phone_no", chkSyncPhoneNo}, {"thread_count", nudThreadCount}, _
            {"trace_software_events_openaccess", chkTraceSoftwareEvents}, {"upload_attachments", chkUploadAttachments}, {"use_login", chkUseUserInfo}, _
            {"user", txtUsername}, {"value_female", txtUserGenderFieldFemale}, {"value_male", txtUserGenderFieldMale}, _
            {"vehicle_company_name", txtVehicleCompanyName}, {"vehicle_id_field", txtVehicleID}, {"vehicle_lic_plate_field", txtVehicleLicPlate}, _
            {"vehicle_type_field", txtVehicleType}, {"visit_host_id", txtVisitHostID}, {"visitor_company_field", txtVisitorCompanyField}, _
            {"visitor_id_field", txtVisitorIDField}, {"visitor_segment", chkVisitorSegment}, {"watch_list_field", txtWatchList}, _
            {"watch_list_table", txtWatchListTable}}
        ' A missing key and a key holding Nothing are treated alike, and that control is left
        ' unchanged.
        For Each kv In htControls
            If Not m_htOptions.ContainsKey(kv.Key) OrElse m_htOptions(kv.Key) Is Nothing Then Continue For
            Dim v As Object = m_htOptions(kv.Key)
            ' CheckBox is tested before the other types. Setting Checked here raises that box's
            ' CheckedChanged handler when the value changes, so dependent controls are enabled to
            ' match.
            If TypeOf kv.Value Is CheckBox Then
                CType(kv.Value, CheckBox).Checked = CBool(v)
            ElseIf TypeOf kv.Value Is RadioButton Then
                CType(kv.Value, RadioButton).Checked = CBool(v)
                ' The only RadioButton in the map is the OpenAccess one, so a saved False selects
                ' DataConduit instead.
                radioBtnDataConduit.Checked = Not CBool(v)
            ElseIf TypeOf kv.Value Is NumericUpDown Then
                ' A saved value outside the control's Minimum to Maximum range makes setting Value
                ' throw.
                CType(kv.Value, NumericUpDown).Value = CDec(v)
            Else
                ' Any other control, such as a text box, gets the value as text.
                kv.Value.Text = CStr(v)
            End If
        Next
        ' This runs after the loop, so chkDataProtect already holds the saved setting that
        ' LoadPasswordField is given.
        If _testConnect IsNot Nothing AndAlso m_htOptions.ContainsKey("password") Then
            txtPassword.Text = DataManagerBase.cBaseDataManager.LoadPasswordField(chkDataProtect.Checked, CStr(m_htOptions("password")), _testConnect)
        End If
        ' The combo gets one item built from the saved ID and name, so SelectedValue returns the
        ' saved ID without contacting the server. Opening the drop-down replaces it with a fresh
        ' list.
        If NullToString(m_htOptions("open_access_directory_id"), "") <> "" Then
            cmbDirectory.DisplayMember = "Name"
            cmbDirectory.ValueMember = "ID"
            cmbDirectory.DataSource = New List(Of ItemWithID) From {New ItemWithID(NullToString(m_htOptions("open_access_directory_name"), ""), m_htOptions("open_access_directory_id"))}
        End If
        ' The mappings fall back to "", which leaves the current list rows in place.
        DeSerializeCustomMappings(lsvFieldMappingsCardHolder, NullToString(m_htOptions("custom_mappings"), ""))
        ' The saved strings fall back to "" when absent, so each list then comes out empty.
        m_lstSegments = ParseLstOfIntegers(NullToString(m_htOptions("occupancy_segments"), ""))
        m_lstBadgeTypes = ParseLstOfIntegers(NullToString(m_htOptions("badge_types_filter"), ""))
        m_lstVehicleTypes = ParseLstOfIntegers(NullToString(m_htOptions("vehicle_types_filter"), ""))
        ' The segment and badge type lists come from the tables the last sync kept (none before the first sync).
        If m_dbConn IsNot Nothing Then
            ' Both badge-type checklists read the same table, but each one is checked against its
            ' own saved ID list.
            For Each lst In {New With {.clb = clbSelectedSegments, .sTable = "Lnl_Segment", .ids = m_lstSegments},
                             New With {.clb = clbBadgeTypes, .sTable = "Lnl_BadgeType", .ids = m_lstBadgeTypes},
                             New With {.clb = clbVehicleBadgeTypes, .sTable = "Lnl_BadgeType", .ids = m_lstVehicleTypes}}
                ' An empty error string is passed in, and a Nothing result skips only that
                ' checklist.
                Dim rows As DataRowCollection = m_dbConn.GetDataRowsBySQL("SELECT ID, NAME FROM " & lst.sTable, Nothing, Nothing, "")
                If rows Is Nothing Then Continue For
                For Each dr As DataRow In rows
                    ' A null ID becomes -1, so it is shown unchecked unless -1 is in the saved
                    ' list.
                    Dim iID As Integer = NullToInteger(dr("ID"), -1)
                    ' The item is added already checked when its ID is in the saved list.
                    lst.clb.Items.Add(New ItemWithID(NullToString(dr("NAME"), ""), iID), lst.ids.Contains(iID))
                Next
            Next
        End If
        ' Empty pieces are dropped, so "a,,b" gives the set {a, b}.
        Dim lstMappingEnabled As New HashSet(Of String)(NullToString(m_htOptions("customFieldsMappingEnabled"), "").Split({","c}, StringSplitOptions.RemoveEmptyEntries))
        ' TryCast gives Nothing when the stored value is missing or not a Hashtable, and an empty
        ' table is used instead.
        ctlCustomFields.LoadDictionaryOfCustomFieldsGeneric(If(TryCast(m_htOptions("customFields"), Hashtable), New Hashtable), "users", Nothing, Nothing)
        ' The mapping checkboxes are applied after the fields are loaded, so they have rows to
        ' mark.
        ctlCustomFields.LoadCustomFieldMappingCheckbox(lstMappingEnabled)
        ctlOnguardCustomBadgeFields.LoadDictionaryOfCustomFieldsGeneric(If(TryCast(m_htOptions("customBadgeFields"), Hashtable), New Hashtable), "badges", Nothing, Nothing)
        ' The enable state is applied directly from the final radio choice, since CheckedChanged
        ' runs only when a value actually changed.
        ShowOpenAccessOrDataConduitSettings(radioBtnOpenAccess.Checked)
        ' The namespace label is refreshed from the restored remote name and namespace.
        BuildNamespaceString()
    End Sub

End Class
