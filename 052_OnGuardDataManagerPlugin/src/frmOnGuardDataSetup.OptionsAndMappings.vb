' Collects the setup dialog's connection, sync and mapping choices into the shared m_htOptions
' hashtable and pushes them into a test data manager kept in _testConnect. BuildOptionsHashTable
' is the hub: the OK and test buttons call it, and CreateOrLoadTestConnect calls it before every
' remote query, so the test object always sees the current UI values. The segment, picture and
' mapping buttons all go through CreateOrLoadTestConnect first, then call the data manager.
' Mappings move between the list view and a flat comma string through SerializeCustomMappings and
' DeSerializeCustomMappings. The remaining handlers enable or disable controls so that only the
' settings for the chosen connection mode can be edited.
Option Explicit On
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Data
Imports Ralvaria.Utilities
Imports Newtonsoft.Json
Imports Microsoft.AspNet.SignalR.Client
Imports Ralvaria.Forms.cCardreaderDetails
Imports Ralvaria.Forms
Imports System.Text

Partial Public Class frmOnGuardDataSetup
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Joins the IDs of the checked items into a comma string, reading each item's ID late-bound.
    ''' For example, if the items with IDs 4 and 9 are checked, the result is "4,9", and if nothing
    ''' is checked it is "".
    ''' </summary>
    Private Function BuildChecklistToStringIDs(ByVal clb As CheckedListBox) As String

        Dim lstenabledIDs As New List(Of Integer)
        For i = 0 To clb.Items.Count - 1
            If clb.GetItemChecked(i) = True Then
                lstenabledIDs.Add(clb.Items(i).ID)
            End If
        Next

        If lstenabledIDs Is Nothing Then Return ""

        Dim ids As Integer() = lstenabledIDs.ToArray
        If ids Is Nothing Then Return ""

        Return String.Join(",", ids)

    End Function

    ''' <summary>
    ''' Reverse of the checklist join: splits on commas and keeps only the entries that parse as
    ''' integers, so "1,,x,3" gives {1, 3}. The input must not be Nothing, because Split is called
    ''' on it directly.
    ''' </summary>
    Private Function ParseLstOfIntegers(ByVal sList As String) As List(Of Integer)
        Dim lstOfIDs As New List(Of Integer)

        Dim splits() As String = sList.Split(",")

        For Each s In splits
            If Not String.IsNullOrEmpty(s) Then
                Dim iVal As Integer = -1
                If Integer.TryParse(s, iVal) = True Then
                    lstOfIDs.Add(iVal)
                End If
            End If
        Next

        Return lstOfIDs

    End Function

    ''' <summary>
    ''' Validation failure is signalled by a missing key rather than a return value.
    ''' BuildOptionsHashTable returns before it stores "subscription_description" when the name
    ''' check fails, and DialogResult.None keeps the dialog open.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        'convert a full set of settings to a hashtable
        BuildOptionsHashTable()
        If Not m_htOptions.ContainsKey("subscription_description") Then
            Me.DialogResult = DialogResult.None
            Return
        End If

        'everything's proper, so our dialog result is 'ok'
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Replaces m_htOptions with a fresh table on every call, so a key set by an earlier call never
    ''' survives.
    ''' </summary>
    Private Sub BuildOptionsHashTable()

        ' Filled by the custom-fields control through its ByRef argument, then joined below into
        ' "customFieldsMappingEnabled".
        Dim lstSuccessFields As New HashSet(Of String)

        'fill a hashtable with our options
        'create the settings for the dialog
        m_htOptions = New Hashtable
        m_htOptions("use_login") = chkUseUserInfo.Checked
        m_htOptions("user") = txtUsername.Text
        m_htOptions("remote_name") = txtRemoteName.Text
        m_htOptions("remote_namespace") = txtNamespace.Text
        m_htOptions("namespace") = BuildNamespaceString()
        m_htOptions("companies_list") = txtCustomList.Text
        m_htOptions("companies_reference") = txtCustomReference.Text
        m_htOptions("large_user_table") = chkLargeUserSet.Checked
        m_htOptions("custom_mappings") = SerializeCustomMappings(lsvFieldMappingsCardHolder)
        m_htOptions("enable_data_protect") = chkDataProtect.Checked
        m_htOptions("open_access_port") = nudOpenAccessPort.Value
        ' The stored password value comes from the base data manager's helper, which receives the
        ' data-protect flag and the current test connection object.
        m_htOptions("password") = DataManagerBase.cBaseDataManager.SavePasswordField(chkDataProtect.Checked, Me.txtPassword.Text, Me._testConnect)
        m_htOptions("large_data_step_size") = txtLargeDataStepSize.Text
        m_htOptions("large_data_failure_count") = txtLargeDataFailureCount.Text
        m_htOptions("software_events") = chkSoftwareEvents.Checked
        m_htOptions("in_memory_temp_tables") = chkInMemoryTempTables.Checked
        m_htOptions("upload_attachments") = chkUploadAttachments.Checked
        m_htOptions("occupancy_segments") = BuildChecklistToStringIDs(clbSelectedSegments)
        m_htOptions("badge_types_filter") = BuildChecklistToStringIDs(clbBadgeTypes)
        m_htOptions("exclude_badge_types") = chkExcludeSelectedBadges.Checked
        m_htOptions("onguard_hazard_safe_areas") = chkUseOnGuardHazardSafeAreas.Checked
        m_htOptions("only_cardholders_with_badges") = chkCardholdersWithBadges.Checked
        m_htOptions("sync_user_phone_no") = chkSyncPhoneNo.Checked
        m_htOptions("sync_user_email") = chkSyncEmail.Checked
        m_htOptions("cardholder_segment") = chkCardholderSegment.Checked
        m_htOptions("visitor_segment") = chkVisitorSegment.Checked
        m_htOptions("reader_segment") = chkSegmentReader.Checked
        m_htOptions("accesslevel_segment") = chkSegmentAccessLevel.Checked
        m_htOptions("enable_occupancy_debug") = chkOccupancyDebug.Checked
        m_htOptions("sync_employee_id") = chkSyncEmployeeID.Checked
        m_htOptions("get_occupancies") = chkOccupancy.Checked
        m_htOptions("ignore_empty_area") = chkIgnoreEmptyArea.Checked
        m_htOptions("get_activities") = chkActivities.Checked
        m_htOptions("new_pictures_function") = chkNewPicturesFunction.Checked
        m_htOptions("send_visitors") = chkSendVisitors.Checked
        m_htOptions("watch_list_field") = txtWatchList.Text
        m_htOptions("watch_list_table") = txtWatchListTable.Text
        m_htOptions("visit_host_id") = txtVisitHostID.Text
        m_htOptions("visitor_id_field") = txtVisitorIDField.Text
        m_htOptions("visitor_company_field") = txtVisitorCompanyField.Text
        m_htOptions("badge_and_person_software_events") = chkBadgeAndPersonSoftwareEvents.Checked
        m_htOptions("activity_software_events") = chkActivitySoftwareEvents.Checked
        m_htOptions("download_activity_timer") = nudLastNumHours.Value
        m_htOptions("ignore_last_dm_sync_hours") = chkIgnoreLastDMSyncHours.Checked
        m_htOptions("send_login_activities") = chkSendLoginActivities.Checked
        m_htOptions("dataconduit_source_name") = txtDataconduITSourceName.Text
        m_htOptions("dataconduit_door_prefix") = txtDataconduITDoorPrefix.Text
        m_htOptions("alarm_logical_source_name") = txtAlarmLogicalSourceName.Text
        m_htOptions("alarm_logical_device_reader_prefix") = txtAlarmLogicalDeviceReaderPrefix.Text
        m_htOptions("async_event_handling") = chkAsyncEventHandling.Checked
        m_htOptions("badge_deactivation") = chkBadgeDeactivation.Checked
        m_htOptions("cardholders_no_visitors") = chkCardholdersOnlyNoVisitors.Checked
        m_htOptions("software_event_retry_count") = nudRetryCount.Value
        m_htOptions("days_between_software_event_cleanup") = nudDaysBeforeSoftwareEventRemoval.Value
        m_htOptions("delete_software_events_upon_processing") = chkDeleteSoftwareEventsUponProcessing.Checked
        m_htOptions("trace_software_events_openaccess") = chkTraceSoftwareEvents.Checked
        m_htOptions("legacy_api") = chkLegacy.Checked
        ' Is the bound "ID" member of the selected directory, because cmbDirectory_DropDown sets
        ' ValueMember before it binds the list.
        m_htOptions("open_access_directory_id") = cmbDirectory.SelectedValue
        If cmbDirectory.SelectedItem IsNot Nothing Then
            m_htOptions("open_access_directory_name") = cmbDirectory.SelectedItem.ToString
        End If
        m_htOptions("open_access_login") = radioBtnOpenAccess.Checked


        ' Thread counts above 16 are clamped to 16, so a spinner value of 20 is stored as 16.
        Dim iMaxOpenAccessThreads As Integer = 16
        If nudThreadCount.Value > iMaxOpenAccessThreads Then
            m_htOptions("thread_count") = iMaxOpenAccessThreads
        Else
            m_htOptions("thread_count") = nudThreadCount.Value
        End If

        ' Unlike the thread count, page sizes above 100 are not clamped to 100. They are replaced
        ' with DEFAULT_PAGE_SIZE, so 150 becomes DEFAULT_PAGE_SIZE.
        Dim iMaxOpenAccessPageSize As Integer = 100
        If nudPageSize.Value > iMaxOpenAccessPageSize Then
            m_htOptions("page_size") = DEFAULT_PAGE_SIZE
        Else
            m_htOptions("page_size") = nudPageSize.Value
        End If

        'Test Value
        If nudPictureQuerySize.Value > iMaxOpenAccessPageSize Then
            ' The picture query size uses the same 100 limit and the same DEFAULT_PAGE_SIZE
            ' fallback as the page size.
            m_htOptions("picture_query_size") = DEFAULT_PAGE_SIZE
        Else
            m_htOptions("picture_query_size") = nudPictureQuerySize.Value
        End If

        m_htOptions("sync_fingerprints_from_onguard") = chkSyncFingerprintsFromOnGuard.Checked
        m_htOptions("fingerprint_type_ids") = txtFingerprintTypeIDs.Text
        m_htOptions("dont_send_access_grant_or_deny") = chkDontSendAccessGrantOrDeny.Checked
        m_htOptions("subscribe_to_soft_apb_events") = chkSoftAPBEvents.Checked
        m_htOptions("customFields") = GetDictionaryOfCustomFields(Me.ctlCustomFields, lstSuccessFields)

        ' Builds a comma list of the field names the control reported, with a comma after every
        ' name except the one returned by Last. For example, {"A", "B"} gives "A,B".
        Dim sb As New StringBuilder
        If lstSuccessFields.Count > 0 Then
            For Each field As String In lstSuccessFields
                sb.Append(field)
                If Not field Is lstSuccessFields.Last Then
                    sb.Append(",")
                End If
            Next

        End If
        m_htOptions("customFieldsMappingEnabled") = sb.ToString
        ' Passing Nothing here means no success-field names are collected for badge fields.
        m_htOptions("customBadgeFields") = GetDictionaryOfCustomFields(Me.ctlOnguardCustomBadgeFields, Nothing)
        m_htOptions("filter_active_cardholders") = chkFilterActiveBadge.Checked
        m_htOptions("filter_expired_cardholders") = chkFilterExpiredBadges.Checked
        m_htOptions("filter_active_cardholders_days") = nudFilterExpiredDateDays.Value
        m_htOptions("filter_apply_visitors") = chkApplyFilterVisitors.Checked
        m_htOptions("check_heartbeat") = Me.chkCheckHeartbeat.Checked
        m_htOptions("enable_record_deletion") = Me.chkDeleteRecords.Checked
        m_htOptions("enable_record_deletion") = Me.chkDeleteRecords.Checked
        m_htOptions("request_timeout") = nudTimeout.Value

        m_htOptions("enable_vehicle_mappings") = chkEnableVehiclesFromBadgeTypes.Checked
        m_htOptions("vehicle_types_filter") = BuildChecklistToStringIDs(clbVehicleBadgeTypes)
        m_htOptions("vehicle_lic_plate_field") = txtVehicleLicPlate.Text
        m_htOptions("vehicle_type_field") = txtVehicleType.Text
        m_htOptions("vehicle_id_field") = txtVehicleID.Text
        m_htOptions("vehicle_company_name") = txtVehicleCompanyName.Text


        'gender restricted access mappings
        m_htOptions("enable_user_gender_mappings") = chkEnableUserGenderSync.Checked
        m_htOptions("gender_field") = txtUserGenderField.Text.Trim
        m_htOptions("value_male") = txtUserGenderFieldMale.Text.Trim
        m_htOptions("value_female") = txtUserGenderFieldFemale.Text.Trim

        m_htOptions("access_denied_events") = chkAccessDeniedEvents.Checked
        ' Case-insensitive check on the subscription name. Returning here leaves
        ' "subscription_description" and the two keys after it unset, and callers test for that
        ' missing key to detect the failure.
        If txtSubName.Text.ToLower.Contains("xpressentry") = False Then
            MsgBox("Subscription Description must contain XPressEntry in name")
            Return
        End If
        m_htOptions("subscription_description") = txtSubName.Text
        m_htOptions("custom_access_levels") = chkCustomAccessLevelAssignmentsForSRS.Checked
        m_htOptions("badge_invalid_override") = txtBadgeInvalidOverride.Text

    End Sub

    ''' <summary>
    ''' Builds the full namespace and also refreshes lblFullNamespace as a side effect. Remote name
    ''' "srv1" with namespace "root\x" gives "\\srv1\root\x". An empty namespace appends
    ''' DEFAULT_NAMESPACE, and an empty remote name leaves off the "\\host\" prefix.
    ''' </summary>
    Private Function BuildNamespaceString() As String
        Dim sNameSpace As String = ""

        'build the namespace
        If Me.txtRemoteName.Text <> "" Then
            sNameSpace = "\\" & Me.txtRemoteName.Text & "\"
        End If

        If Me.txtNamespace.Text = "" Then
            sNameSpace &= DEFAULT_NAMESPACE
        Else
            sNameSpace &= Me.txtNamespace.Text
        End If
        lblFullNamespace.Text = "Full Namespace: " & sNameSpace

        Return sNameSpace
    End Function

    Private Sub chkUseUserInfo_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkUseUserInfo.CheckedChanged
        'enable username and password based on chk box
        Me.txtUsername.Enabled = chkUseUserInfo.Checked
        Me.txtPassword.Enabled = chkUseUserInfo.Checked
    End Sub

    Private Sub txtNamespace_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNamespace.TextChanged
        ' Called only for its label update; the returned string is discarded here.
        BuildNamespaceString()
    End Sub

    ''' <summary>
    ''' Creates the data manager lazily on first use, then always rebuilds the options and passes
    ''' them in, so each test uses the current form values. A failed name check inside
    ''' BuildOptionsHashTable still lets SetSettings run, with the last keys missing.
    ''' </summary>
    Private Sub CreateOrLoadTestConnect()
        If _testConnect Is Nothing Then _testConnect = New OnGuardDataManager

        BuildOptionsHashTable()

        _testConnect.SetSettings(m_htOptions, m_dbConn)
    End Sub

    Private Sub btnTestConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestConnect.Click
        Dim sError As String = ""

        Me.Cursor = Cursors.WaitCursor

        ' This call is the gate: it stops before any connection attempt if the name check failed.
        ' CreateOrLoadTestConnect then rebuilds the same options again.
        BuildOptionsHashTable()
        If Not m_htOptions.ContainsKey("subscription_description") Then
            Me.Cursor = Cursors.Default
            Exit Sub
        End If
        CreateOrLoadTestConnect()
        Dim bConnected As Boolean = _testConnect.GetStatus(sError)
        Dim strType As String = ""
        If radioBtnOpenAccess.Checked Then
            strType = "OpenAccess "
        Else
            strType = "DataConduit "
        End If
        If bConnected = True Then
            ' The mappings group is enabled only after a successful connection, because mapping
            ' field lists are fetched through the same connection.
            grbMappings.Enabled = True
            ReportStatus(strType & "Connection Success")
        Else
            grbMappings.Enabled = False
            ReportStatus(strType & "Connection Failure " & vbCrLf & sError)
        End If

        Me.Cursor = Cursors.Default
    End Sub
    'REPORTS STATUS MESAGES IN THE FORM'S STATUS LABEL
    Private Sub ReportStatus(ByVal sStatus As String)
        'Report Cursory Status in the status label if a message is passed
        lblStatus.Text = Now.ToLongTimeString() & " : " & sStatus

        'The status label will 'blink' when there is new status
        Dim clrPrevious As Color = lblStatus.BackColor
        ' Keeps the previous font so it can be restored. The bold copy created below is disposed
        ' once it is swapped out.
        Dim fntPrevious As Font = lblStatus.Font
        lblStatus.BackColor = Color.Cyan
        lblStatus.Font = New Font(fntPrevious, FontStyle.Bold)
        ' Forces a repaint before the 200 ms sleep so the highlight actually shows. The sleep
        ' blocks the UI thread for that long.
        Me.Update()
        System.Threading.Thread.Sleep(200)
        lblStatus.BackColor = clrPrevious
        Dim fntBold As Font = lblStatus.Font
        lblStatus.Font = fntPrevious
        fntBold.Dispose()
    End Sub


    ''' <summary>
    ''' Resets only the controls listed here. The checklists, directory choice, cardholder mappings
    ''' and the other controls not named keep their current values.
    ''' </summary>
    Private Sub btnDefaults_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDefaults.Click
        'restore to default settings
        txtRemoteName.Text = ""
        txtNamespace.Text = DEFAULT_NAMESPACE
        txtCustomList.Text = DEFAULT_COMPANIES_LIST
        txtCustomReference.Text = DEFAULT_COMPANIES_REFERENCE
        txtVisitHostID.Text = ""
        txtVisitorCompanyField.Text = ""
        txtWatchList.Text = ""
        txtWatchListTable.Text = ""
        chkInMemoryTempTables.Checked = True
        chkLargeUserSet.Checked = False
        chkSendLoginActivities.Checked = False
        chkSoftwareEvents.Checked = True
        chkUseOnGuardHazardSafeAreas.Checked = True
        chkCardholdersWithBadges.Checked = False
        chkSyncPhoneNo.Checked = False
        chkSyncEmail.Checked = False
        chkCardholderSegment.Checked = False
        chkVisitorSegment.Checked = False
        chkNewPicturesFunction.Checked = False
        chkActivitySoftwareEvents.Checked = True
        chkBadgeAndPersonSoftwareEvents.Checked = True
        nudLastNumHours.Value = 16

        nudThreadCount.Value = 5
        nudPageSize.Value = 100
        nudPictureQuerySize.Value = 100

        txtDataconduITSourceName.Text = ""
        txtDataconduITDoorPrefix.Text = ""
        chkAsyncEventHandling.Checked = True
        chkBadgeDeactivation.Checked = True
        chkCardholdersOnlyNoVisitors.Checked = False

        'fingerprints
        chkSyncFingerprintsFromOnGuard.Checked = False
        txtFingerprintTypeIDs.Text = ""

        chkDontSendAccessGrantOrDeny.Checked = False
        chkSoftAPBEvents.Checked = False
        chkOccupancyDebug.Checked = False
        chkDataProtect.Checked = True
        chkDeleteRecords.Checked = True
        chkEnableVehiclesFromBadgeTypes.Checked = False
        ' The vehicle defaults are cardholder column names used as the source fields for vehicle
        ' data.
        txtVehicleLicPlate.Text = "SSNO"
        txtVehicleType.Text = "ADDRESS"
        txtVehicleID.Text = "MIDNAME"
        txtVehicleCompanyName.Text = DEFAULT_COMPANIES_REFERENCE

        'gender
        chkEnableUserGenderSync.Checked = False
        txtUserGenderField.Text = ""
        txtUserGenderFieldMale.Text = ""
        txtUserGenderFieldFemale.Text = ""
    End Sub

    ''' <summary>
    ''' Fills the source-field combo from the remote cardholder field list. Exceptions are
    ''' swallowed, and the combo is cleared only when a list comes back, so a failed fetch keeps the
    ''' previous entries.
    ''' </summary>
    Private Sub BuildCardholderMappings()
        CreateOrLoadTestConnect()

        'get all the destination columns
        Dim lstFields As List(Of String) = Nothing
        Try
            lstFields = _testConnect.GetCardholderFields()
        Catch ex As Exception
        End Try


        If Not lstFields Is Nothing Then
            cboSourceFields.Items.Clear()
            For Each sField As String In lstFields
                cboSourceFields.Items.Add(sField)
            Next
        End If

    End Sub

    Private Sub btnRefreshMappings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefreshMappings.Click
        BuildCardholderMappings()
    End Sub

    ''' <summary>
    ''' Each destination may be mapped only once, but the same source can feed several destinations.
    ''' Both combo texts must be non-empty.
    ''' </summary>
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click

        'add the source and destination columns to database
        If cboSourceFields.Text = "" OrElse cboDestinationFields.Text = "" Then
            MsgBox("Select a source AND a destination please")
        Else

            Dim itemFound As ListViewItem = Nothing
            If Me.FindDestinationKey(cboDestinationFields.Text, itemFound) = False Then
                'no dup so add the mapping
                Dim newItem As New ListViewItem(Me.cboSourceFields.Text)
                newItem.SubItems.Add(Me.cboDestinationFields.Text)
                lsvFieldMappingsCardHolder.Items.Add(newItem)
            Else
                MsgBox("Destination Field Already Mapped")
            End If
        End If

    End Sub
    ''' <summary>
    ''' Linear scan comparing the second column (the destination) by exact, case-sensitive text.
    ''' Returns on the first match, and itemFound is left untouched when nothing matches.
    ''' </summary>
    Private Function FindDestinationKey(ByVal sKey As String, ByRef itemFound As ListViewItem) As Boolean
        FindDestinationKey = False

        For Each item As ListViewItem In lsvFieldMappingsCardHolder.Items
            If item.SubItems(1).Text = sKey Then
                FindDestinationKey = True
                itemFound = item
                Exit Function
            End If
        Next
    End Function
    Private Sub lsvFieldMappingsCardHolder_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles lsvFieldMappingsCardHolder.Resize
        'First column will equal half of the width of the listview
        'the 2 px is for the border of the listview 1px for Left ,1 px for right
        Dim colWidth As Integer

        ' The Double result is rounded when it is assigned to an Integer. A width of 301 gives
        ' 148.5, which rounds to even, so 148. Every column gets this width.
        colWidth = Me.lsvFieldMappingsCardHolder.Width / 2 - 2
        For Each column As ColumnHeader In lsvFieldMappingsCardHolder.Columns
            column.Width = colWidth
        Next

    End Sub

    ''' <summary>
    ''' GetLocalTableStructure opens a connection into conn when none is passed, so this method owns
    ''' and disposes it. On failure an empty table comes back, so the combo is cleared and left
    ''' empty.
    ''' </summary>
    Private Sub FillComboWithLocalColumns(ByRef cbo As ComboBox, ByVal sTableName As String)
        Dim dt As DataTable = Nothing
        Dim conn As System.Data.Common.DbConnection = Nothing
        dt = GetLocalTableStructure(sTableName, conn)
        If conn IsNot Nothing Then conn.Dispose()
        If dt Is Nothing = False Then
            cbo.Items.Clear()
            For Each col As DataColumn In dt.Columns
                cbo.Items.Add(col.ColumnName)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the list view from a mapping string parsed by the mapping class, one row per source
    ''' and destination pair. An empty or Nothing string leaves the existing rows as they are.
    ''' </summary>
    Private Sub DeSerializeCustomMappings(ByRef lsvFieldMappingsCardHolder As ListView, ByVal sMappings As String)

        Dim mappings As OnGuardTableMapping
        Dim lviItem As ListViewItem

        Dim i As Integer

        If String.IsNullOrEmpty(sMappings) = False Then
            mappings = New OnGuardTableMapping(sMappings)
            lsvFieldMappingsCardHolder.Items.Clear()
            For i = 0 To mappings.getSize - 1
                lviItem = New ListViewItem(mappings.getSource(i))
                lviItem.SubItems.Add(mappings.getDestination(i))
                lsvFieldMappingsCardHolder.Items.Add(lviItem)
            Next
        End If

    End Sub
    ''' <summary>
    ''' Flattens rows into source,destination pairs: rows A→B and C→D give "A,B,C,D". TrimEnd strips
    ''' every trailing comma, not only the last one.
    ''' </summary>
    Private Function SerializeCustomMappings(ByVal lsvFieldMappingsCardHolder As ListView) As String
        SerializeCustomMappings = ""

        For Each item As ListViewItem In lsvFieldMappingsCardHolder.Items
            SerializeCustomMappings &= item.SubItems(0).Text & "," & item.SubItems(1).Text & ","
        Next
        SerializeCustomMappings = SerializeCustomMappings.TrimEnd(",")

    End Function

    ''' <summary>
    ''' Starts from an empty DataTable, so invalid names, connection errors and query errors all
    ''' return an empty table rather than Nothing.
    ''' </summary>
    Private Function GetLocalTableStructure(ByVal sTable As String, Optional ByRef conn As System.Data.Common.DbConnection = Nothing) As DataTable
        GetLocalTableStructure = New DataTable
        Dim dr As System.Data.Common.DbDataReader = Nothing
        Try
            'only plain table names may be put into the query
            If String.IsNullOrEmpty(sTable) OrElse Not System.Text.RegularExpressions.Regex.IsMatch(sTable, "^[A-Za-z0-9_.]+$") Then Exit Function

            ' When the caller passes no connection, the one opened here goes back through the
            ' ByRef parameter for the caller to dispose.
            If conn Is Nothing Then
                'create a connection to the dbase
                conn = m_dbConn.CreateDbConnection("")
                conn.Open()
            End If

            'created a reader
            dr = m_dbConn.NewDbCommand("SELECT * FROM " & sTable & " LIMIT 0", conn).ExecuteReader()
            GetLocalTableStructure.Load(dr)

        Catch ex As Exception
        Finally
            ' Closes the reader even when the query throws. The connection is left open for the
            ' caller.
            If dr IsNot Nothing Then dr.Close()
        End Try

    End Function

    ''' <summary>
    ''' The step size and failure count can be edited only while the large-data option is checked.
    ''' </summary>
    Private Sub chkLargeUserSet_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkLargeUserSet.CheckedChanged
        'if we are doing large data sets
        If chkLargeUserSet.Checked = True Then
            'allow the user to change these
            txtLargeDataStepSize.Enabled = True
            txtLargeDataFailureCount.Enabled = True
        Else
            'disallow the user to change these
            txtLargeDataStepSize.Enabled = False
            txtLargeDataFailureCount.Enabled = False
        End If

    End Sub

    Private Sub btnUpdateSegmentList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdateSegmentList.Click

        ' Cleared before the fetch, so a failed fetch leaves the list empty.
        clbSelectedSegments.Items.Clear()

        CreateOrLoadTestConnect()

        Dim sError As String = ""

        Dim lstSegments As List(Of ItemWithID) = Nothing
        If _testConnect.GetAndUpdateSegmentsList(lstSegments, Nothing, sError) = True Then

            For Each zone As ItemWithID In lstSegments
                ' Re-checks each segment whose ID is in m_lstSegments, which keeps earlier
                ' selections across refreshes.
                clbSelectedSegments.Items.Add(zone, m_lstSegments.Contains(CType(zone.ID, Integer)))
            Next

        End If
    End Sub

    'check all the pictures to see if they are up to date
    Private Sub btnCheckPictures_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sError As String

        If MsgBox("This will check all users against the OnGuard system and see if their pictures are up to date. This can take a while", _
                 MsgBoxStyle.YesNo, _
                 "Are you Sure?") = MsgBoxResult.Yes Then

            sError = ""
            CreateOrLoadTestConnect()
            If _testConnect.GetStatus(sError) = True Then
                ' Only users who are not soft-deleted and who have an external ID are sent for the
                ' picture check.
                Dim sSQL As String = "SELECT external_id from users where deleted_at IS NULL and external_id IS NOT NULL"
                Dim drs As DataRowCollection = m_dbConn.GetDataRowsBySQL(sSQL, Nothing, Nothing, sError)

                Dim lstIds As New List(Of String)
                For Each dr As DataRow In drs
                    ' NullToString turns a database null into "", so every row adds one string to
                    ' the list.
                    lstIds.Add(Ralvaria.Utilities.modGeneral.NullToString(dr.Item("external_id"), ""))
                Next

                If _testConnect.CheckForUpdatedPicturesAndUpdate(lstIds, sError) Then
                    MsgBox("Success " & vbCrLf & sError)
                Else
                    MsgBox("Failure:" & vbCrLf & sError)
                End If
            Else
                MsgBox("Error Connecting: " & sError)

            End If

        End If
    End Sub

    'grab all the pictures from the server
    Private Sub btnFullPicturesUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sError As String

        If MsgBox("This will grab ALL pictures from OnGuard. This can take a while", _
                 MsgBoxStyle.YesNo, _
                 "Are you Sure?") = MsgBoxResult.Yes Then

            sError = ""
            CreateOrLoadTestConnect()
            If _testConnect.GetStatus(sError) = True Then
                ' The success message shows sError, but UpdateAllPictures is not given sError, so
                ' the text comes from the earlier GetStatus call.
                If _testConnect.UpdateAllPictures() Then
                    MsgBox("Success " & vbCrLf & sError)
                Else
                    MsgBox("Failure:" & vbCrLf & sError)
                End If
            Else
                MsgBox("Error Connecting: " & sError)

            End If

        End If
    End Sub

    Private Sub cmbDirectory_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbDirectory.DropDown
        Dim strErrors As String = ""
        ' A new client is built each time the list drops down, using the current host, port, trace
        ' flag and timeout, so edits to those fields take effect at once.
        m_openAccess = New cOpenAccess(Me.txtRemoteName.Text, nudOpenAccessPort.Value.ToString, chkTraceSoftwareEvents.Checked, nudTimeout.Value, "XPressEntry Watcher")
        Dim lstDirectories = m_openAccess.GetDirectories(strErrors)
        ' On error the previous DataSource stays bound and only the status label reports the
        ' problem.
        If lstDirectories Is Nothing OrElse strErrors IsNot "" Then
            ReportStatus("Error loading Directories. " & strErrors)
            Exit Sub
        End If
        ' The member names are set before DataSource so that SelectedValue yields the directory ID
        ' that BuildOptionsHashTable saves.
        cmbDirectory.DisplayMember = "Name"
        cmbDirectory.ValueMember = "ID"

        cmbDirectory.DataSource = lstDirectories
    End Sub

    ''' <summary>
    ''' CheckedChanged fires both when this button is checked and when it is unchecked, and the
    ''' argument passed is fixed either way.
    ''' </summary>
    Private Sub radioBtnDataConduit_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radioBtnDataConduit.CheckedChanged
        ShowOpenAccessOrDataConduitSettings(False)
    End Sub

    Private Sub radioBtnOpenAccess_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radioBtnOpenAccess.CheckedChanged
        ShowOpenAccessOrDataConduitSettings(True)
    End Sub
    ''' <summary>
    ''' Toggles the two groups of mode-specific controls as a pair, so exactly one mode's controls
    ''' are editable at a time.
    ''' </summary>
    Private Sub ShowOpenAccessOrDataConduitSettings(ByVal bOpenAccess As Boolean)

        chkUseUserInfo.Enabled = Not bOpenAccess
        chkAsyncEventHandling.Enabled = Not bOpenAccess
        grpboxDataConduit.Enabled = Not bOpenAccess

        cmbDirectory.Enabled = bOpenAccess
        LblDirectory.Enabled = bOpenAccess
        lblPageSize.Enabled = bOpenAccess
        lblNumThreads.Enabled = bOpenAccess
        nudPageSize.Enabled = bOpenAccess
        nudPictureQuerySize.Enabled = bOpenAccess
        grpboxOpenAccess.Enabled = bOpenAccess
        nudThreadCount.Enabled = bOpenAccess

        If bOpenAccess = True Then
            ' In this mode the username and password are always editable. In the other mode they
            ' follow chkUseUserInfo, the same as its CheckedChanged handler.
            txtUsername.Enabled = bOpenAccess
            txtPassword.Enabled = bOpenAccess
        Else
            txtUsername.Enabled = chkUseUserInfo.Checked
            txtPassword.Enabled = chkUseUserInfo.Checked
        End If

    End Sub

    Private Sub chkDeleteSoftwareEventsUponProcessing_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkDeleteSoftwareEventsUponProcessing.CheckedChanged
        ' The day count can be edited only while immediate deletion after processing is off.
        nudDaysBeforeSoftwareEventRemoval.Enabled = Not chkDeleteSoftwareEventsUponProcessing.Checked

    End Sub

    ''' <summary>
    ''' Forwards to the control. The HashSet is passed ByRef so the control can fill it, and Nothing
    ''' is accepted when no field names are needed.
    ''' </summary>
    Private Function GetDictionaryOfCustomFields(ctl As ctlOnguardCustomFields, ByRef lstConvertCustomIDtoValue As HashSet(Of String)) As Hashtable
        Return ctl.GetDictionaryOfCustomFields(lstConvertCustomIDtoValue)
    End Function


End Class
