' Edits the option table of a ProwatchDTUDataManager in a modal dialog and hands a rebuilt table
' back to the caller. ShowDataSetup stores the caller's table and database connection before
' showing the form. The load handler fills each control from its key, or from a fixed default when
' the key is missing, and fills the zone and custom-field lists from the local database. It then
' rebuilds the table from the controls and passes it to a test manager. BuildOptionsHashTable is
' the one place that turns controls back into keys, so its key names must match the ones the load
' handler reads.
Imports System.Data.Common
Imports DataManagerBase
Imports System.Data.SqlClient
Imports Ralvaria.Forms
Imports Ralvaria.Utilities
Imports Ralvaria.Models
Imports DataManagerBase.DataModels

Public Class frmProwatchDTUDataSetup
    ''' <summary>
    ''' Starts as the caller's table from ShowDataSetup, or Nothing on a first setup. Each run of
    ''' BuildOptionsHashTable replaces it with a new table, and ShowDataSetup hands the last one
    ''' back.
    ''' </summary>
    Private m_htOptions As Hashtable
    ''' <summary>
    ''' Local database connection set by ShowDataSetup. Used for the zone and UDF queries and passed
    ''' on to the test manager with the settings.
    ''' </summary>
    Private m_dbConn As cDb = Nothing
    Private m_bLoadingForm As Boolean = True
    ''' <summary>
    ''' Created on first use by CreateOrLoadTestConnect. The load handler calls that before
    ''' GetStatus, so the manager exists from then on.
    ''' </summary>
    Private _testProwatchDTU As ProwatchDTUDataManager = Nothing
    ''' <summary>
    ''' Shared by the load handler and btnDefaults_Click so both paths start from the same
    ''' connection defaults.
    ''' </summary>
    Private Const DEFAULT_SERVER As String = "localhost"
    Private Const DEFAULT_USERNAME As String = ""
    Private Const DEFAULT_PASSWORD As String = ""

    ''' <summary>
    ''' Each setting follows one pattern: use the stored value when its key exists, otherwise a
    ''' fixed default. Values come out of the Hashtable as Object and are converted implicitly to
    ''' the control's type. A stored number outside a NumericUpDown's Minimum and Maximum therefore
    ''' throws on assignment. With no stored table at all, btnDefaults_Click fills the controls
    ''' instead.
    ''' </summary>
    Private Sub frmProwatchDTUDataSetup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Stays empty unless the stored table holds a Hashtable under customFields; a value of any
        ' other type is ignored.
        Dim htCustomFields As Hashtable = New Hashtable

        If m_htOptions IsNot Nothing Then
            If m_htOptions.ContainsKey("server_ip") Then
                txtServer.Text = m_htOptions.Item("server_ip")
            Else
                txtServer.Text = DEFAULT_SERVER
            End If

            If m_htOptions.ContainsKey("server_port") Then
                txtServerPort.Text = m_htOptions.Item("server_port")
            Else
                ' Same default port that btnDefaults_Click writes.
                txtServerPort.Text = "8732"
            End If

            If m_htOptions.ContainsKey("login") Then
                txtUserName.Text = m_htOptions.Item("login")
            Else
                txtUserName.Text = DEFAULT_USERNAME
            End If

            If m_htOptions.ContainsKey("password") Then
                txtPassword.Text = m_htOptions.Item("password")
            Else
                txtPassword.Text = DEFAULT_PASSWORD
            End If

            ' Masks the password box; this line runs only when a stored table exists.
            txtPassword.PasswordChar = "*"

            If m_htOptions.ContainsKey("only_active_badges") Then
                chkOnlyActiveBadges.Checked = m_htOptions.Item("only_active_badges")
            Else
                chkOnlyActiveBadges.Checked = False
            End If

            If m_htOptions.ContainsKey("only_active_cards") Then
                chkOnlyActiveCards.Checked = m_htOptions.Item("only_active_cards")
            Else
                chkOnlyActiveCards.Checked = False
            End If

            If m_htOptions.ContainsKey("company_codes_filter") Then
                txtCompanyCodesFilter.Text = m_htOptions.Item("company_codes_filter")
            Else
                txtCompanyCodesFilter.Text = ""
            End If

            If m_htOptions.ContainsKey("clearance_codes_user") Then
                txtClearanceCodesUserFilter.Text = m_htOptions.Item("clearance_codes_user")
            Else
                txtClearanceCodesUserFilter.Text = ""
            End If

            If m_htOptions.ContainsKey("exclude_badges_starting_with") Then
                txtExcludeBadgeFilter.Text = m_htOptions.Item("exclude_badges_starting_with")
            Else
                txtExcludeBadgeFilter.Text = ""
            End If

            If m_htOptions.ContainsKey("area_name_filter") Then
                txtAreaNameFilter.Text = m_htOptions.Item("area_name_filter")
            Else
                txtAreaNameFilter.Text = ""
            End If

            If m_htOptions.ContainsKey("reader_name_filter") Then
                txtReadersNameFilter.Text = m_htOptions.Item("reader_name_filter")
            Else
                txtReadersNameFilter.Text = ""
            End If

            If m_htOptions.ContainsKey("clearance_code_name_filter") Then
                txtClearanceCodesNameFilter.Text = m_htOptions.Item("clearance_code_name_filter")
            Else
                txtClearanceCodesNameFilter.Text = ""
            End If

            If m_htOptions.ContainsKey("page_size") Then
                ' page_size is written back as nudPageSize.Value, a Decimal, so a saved value
                ' reads back in the same type; 500 matches the reset value.
                nudPageSize.Value = m_htOptions.Item("page_size")
            Else
                nudPageSize.Value = 500
            End If

            If m_htOptions.ContainsKey("disable_pictures") Then
                chkDisablePictures.Checked = m_htOptions.Item("disable_pictures")
            Else
                chkDisablePictures.Checked = False
            End If

            If m_htOptions.ContainsKey("last_name_filter") Then
                txtLastNameFilter.Text = m_htOptions.Item("last_name_filter")
            Else
                txtLastNameFilter.Text = ""
            End If

            If m_htOptions.ContainsKey("exclude_badge_field_name") Then
                txtExcludeBadgeFieldName.Text = m_htOptions.Item("exclude_badge_field_name")
            Else
                txtExcludeBadgeFieldName.Text = ""
            End If

            If m_htOptions.ContainsKey("reader_hardware_classes") Then
                txtReaderHardwareClassIDs.Text = m_htOptions.Item("reader_hardware_classes")
            Else
                txtReaderHardwareClassIDs.Text = ""
            End If

            If m_htOptions.ContainsKey("use_https") Then
                chkUseHTTPS.Checked = m_htOptions.Item("use_https")
            Else
                chkUseHTTPS.Checked = False
            End If

            If m_htOptions.ContainsKey("no_groups_data") Then
                chkNoGroupsData.Checked = m_htOptions.Item("no_groups_data")
            Else
                chkNoGroupsData.Checked = False
            End If

            If m_htOptions.ContainsKey("customFields") Then
                If TypeOf (m_htOptions("customFields")) Is Hashtable Then
                    htCustomFields = m_htOptions("customFields")
                End If
            End If


            If m_htOptions.ContainsKey("signalr_user") Then
                txtSignalRUser.Text = m_htOptions("signalr_user")
            Else
                txtSignalRUser.Text = ""
            End If

            If m_htOptions.ContainsKey("signalr_workstation") Then
                txtSignalRWorkstation.Text = m_htOptions("signalr_workstation")
            Else
                txtSignalRWorkstation.Text = ""
            End If

            If m_htOptions.ContainsKey("use_prowatch_doors") Then
                chkUseProwatchDoors.Checked = m_htOptions.Item("use_prowatch_doors")
            Else
                ' Unlike most switches, this one defaults to on when its key is missing, as do
                ' pull_unknown_users and both SignalR enabled flags.
                chkUseProwatchDoors.Checked = True
            End If

            If m_htOptions.ContainsKey("event_types") Then
                txtEventTypes.Text = m_htOptions.Item("event_types")
            Else
                txtEventTypes.Text = "500,501"
            End If

            If m_htOptions.ContainsKey("use_local_grants") Then
                chkUseLocalGrants.Checked = m_htOptions.Item("use_local_grants")
            Else
                chkUseLocalGrants.Checked = False
            End If

            If m_htOptions.ContainsKey("pull_unknown_users") Then
                chkPullUnknownBadges.Checked = m_htOptions.Item("pull_unknown_users")
            Else
                chkPullUnknownBadges.Checked = True
            End If

            If m_htOptions.ContainsKey("debug_logdev_info") Then
                chkDebugLogDevInfo.Checked = m_htOptions.Item("debug_logdev_info")
            Else
                chkDebugLogDevInfo.Checked = False
            End If

            If m_htOptions.ContainsKey("secondary_reader_names") Then
                ' Stored as one string of names separated by semicolons. The grid must be filled
                ' here, before BuildOptionsHashTable reads it back.
                SetSecondaryReaderNames(m_htOptions.Item("secondary_reader_names"))
            Else
                SetDefaultSecondaryReaderNames()
            End If

            If m_htOptions.ContainsKey("assume_zones_outside") Then
                chkAssumeZonesOutside.Checked = m_htOptions.Item("assume_zones_outside")
            Else
                chkAssumeZonesOutside.Checked = False
            End If

            If m_htOptions.ContainsKey("dtu_timeout") Then
                nudDTUTimeout.Value = m_htOptions.Item("dtu_timeout")
            Else
                nudDTUTimeout.Value = 120
            End If

            If m_htOptions.ContainsKey("server_time_offset") Then
                nudServerTimeOffset.Value = m_htOptions.Item("server_time_offset")
            Else
                nudServerTimeOffset.Value = 0
            End If

            If m_htOptions.ContainsKey("debug_occupancy") Then
                chkDebugOccupancy.Checked = m_htOptions.Item("debug_occupancy")
            Else
                chkDebugOccupancy.Checked = False
            End If

            If m_htOptions.ContainsKey("pictures_outside_users") Then
                chkPicturesOutsideUsers.Checked = m_htOptions.Item("pictures_outside_users")
            Else
                chkPicturesOutsideUsers.Checked = False
            End If

            If m_htOptions.ContainsKey("full_sync_only_existing") Then
                chkFullSyncOnlyExisting.Checked = m_htOptions.Item("full_sync_only_existing")
            Else
                chkFullSyncOnlyExisting.Checked = False
            End If

            If m_htOptions.ContainsKey("disable_pagination") Then
                chkDisablePagination.Checked = m_htOptions.Item("disable_pagination")
            Else
                chkDisablePagination.Checked = False
            End If

            If m_htOptions.ContainsKey("trace_signalr") Then
                chkTraceSignalR.Checked = m_htOptions.Item("trace_signalr")
            Else
                chkTraceSignalR.Checked = False
            End If


            If m_htOptions.ContainsKey("trace_signalr_data_changes") Then
                chkTraceSignalRData.Checked = m_htOptions.Item("trace_signalr_data_changes")
            Else
                chkTraceSignalRData.Checked = False
            End If

            If m_htOptions.ContainsKey("signalr_events_https") Then
                chkSignalREventsHTTPS.Checked = m_htOptions.Item("signalr_events_https")
            Else
                chkSignalREventsHTTPS.Checked = False
            End If

            If m_htOptions.ContainsKey("signalr_data_change_https") Then
                chkSignalRDataHTTPS.Checked = m_htOptions.Item("signalr_data_change_https")
            Else
                chkSignalRDataHTTPS.Checked = False
            End If

            If m_htOptions.ContainsKey("signalr_data_change_user") Then
                txtSignalRDataChangeUser.Text = m_htOptions.Item("signalr_data_change_user")
            Else
                txtSignalRDataChangeUser.Text = ""
            End If

            If m_htOptions.ContainsKey("signalr_data_change_port") Then
                txtSignalRDataChangePort.Text = m_htOptions.Item("signalr_data_change_port")
            Else
                txtSignalRDataChangePort.Text = "8736"
            End If

            If m_htOptions.ContainsKey("signalr_events_port") Then
                txtSignalREventsPort.Text = m_htOptions.Item("signalr_events_port")
            Else
                txtSignalREventsPort.Text = "8735"
            End If

            If m_htOptions.ContainsKey("signalr_events_enabled") Then
                chkEventsEnabled.Checked = m_htOptions.Item("signalr_events_enabled")
            Else
                chkEventsEnabled.Checked = True
            End If

            If m_htOptions.ContainsKey("signalr_data_changes_enabled") Then
                chkDataChangesEnabled.Checked = m_htOptions.Item("signalr_data_changes_enabled")
            Else
                chkDataChangesEnabled.Checked = True
            End If
            
        Else
            ' No stored table, so every control gets its default. On a form shown for the first
            ' time _testProwatchDTU is still Nothing here, so that call offers no server field
            ' list.
            btnDefaults_Click(Nothing, Nothing)
        End If

        ' Must run before CreateOrLoadTestConnect. This call checks zones from occupant_zones in
        ' the stored table, and BuildOptionsHashTable then rebuilds that key from the checked
        ' items. In the other order the saved zone list would come back empty.
        FillOccupancyAreas()

        m_bLoadingForm = False

        ' Replaces m_htOptions with a table built from the controls and passes it to the test
        ' manager, so the manager sees what the form shows.
        CreateOrLoadTestConnect()

        Dim sStatus As String = ""
        ' The cardholder field list comes from the server, so it is offered only when the server
        ' answers. The saved mappings are loaded either way, so OK keeps them.
        ' htCustomFields was read before m_htOptions was rebuilt.
        If _testProwatchDTU.GetStatus(sStatus) Then
            ' UDF definitions come from the local database, not the server, so both branches offer
            ' them.
            Dim udfs As List(Of UDFData) = GetListOfUDFs()

            CtlCustomFields1.LoadDictionaryOfCustomFields(htCustomFields, _
                                                          _testProwatchDTU.GetTableDataFields(DataManagerBase.modDataManagerEnums.LISTS.USERS), Nothing, udfs)
        Else
            CtlCustomFields1.LoadDictionaryOfCustomFields(htCustomFields, Nothing, Nothing, GetListOfUDFs())
        End If

    End Sub

    ''' <summary>
    ''' Lists every non-deleted zone that has an external_id, sorted by name. It then checks each
    ''' zone whose id appears in the comma-separated occupant_zones value; "3,7" checks the zones
    ''' with id 3 and 7. IDs are compared as whole strings, so " 3" does not match "3". Without that
    ''' key the list is only cleared.
    ''' </summary>
    Private Sub FillOccupancyAreas(Optional ht As Hashtable = Nothing)
        ' Cleared first so repeat calls from Test Connect do not add the zones twice.
        clbOccupancyAreas.Items.Clear()

        Dim dt As DataTable = Nothing

        If m_htOptions IsNot Nothing AndAlso m_htOptions.ContainsKey("occupant_zones") Then

            Dim asZoneList() As String = m_htOptions.Item("occupant_zones").split(",")

            Dim zoneList As List(Of String) = New List(Of String)(asZoneList)

            Try
                Dim sError As String = ""
                ' sError is not examined; when no table or no rows come back the list simply stays
                ' empty.
                dt = m_dbConn.GetDataTableBySQL("SELECT * FROM zones where deleted_at IS NULL and external_id IS NOT NULL ORDER BY name ASC", Nothing, Nothing, sError)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    For Each oRow As DataRow In dt.Rows
                        clbOccupancyAreas.Items.Add(New ItemWithID(NullToString(oRow.Item("name"), ""), NullToString(oRow.Item("id"), "")))
                    Next
                End If

                ' Checks are set after every row is added, so each index matches the list order.
                For iIndex As Integer = 0 To clbOccupancyAreas.Items.Count - 1
                    Dim oZoneItem As ItemWithID = clbOccupancyAreas.Items(iIndex)
                    If zoneList.Contains(oZoneItem.ID) Then
                        clbOccupancyAreas.SetItemChecked(iIndex, True)
                    End If
                Next

            Catch ex As Exception
                ' Any exception, including one from a connection that was never set, becomes a
                ' message box instead of ending the form load.
                MsgBox("Error Populating Zone Occupancy Info:" & vbCrLf & GetExceptionText(ex, 25))
            End Try

        End If

    End Sub


    ''' <summary>
    ''' Shows the message with the time, then flashes the label cyan and bold for 200 ms. Update
    ''' forces the repaint before Sleep blocks the UI thread; without it the flash would never be
    ''' drawn.
    ''' </summary>
    Private Sub ReportStatus(sStatus As String)
        lblStatus.Text = Now.ToLongTimeString & " : " & sStatus

        Dim prevColor As Color = lblStatus.BackColor
        Dim prevFont As Font = lblStatus.Font
        lblStatus.BackColor = Color.Cyan
        lblStatus.Font = New Font(prevFont, FontStyle.Bold)
        Me.Update()
        System.Threading.Thread.Sleep(200)

        lblStatus.BackColor = prevColor
        ' The bold font is disposed only after the label has switched back to its old font, so the
        ' label never holds a disposed font.
        Dim boldFont As Font = lblStatus.Font
        lblStatus.Font = prevFont
        boldFont.Dispose()
    End Sub

    ''' <summary>
    ''' Called by both the load handler and Test Connect. Each call rebuilds the options from the
    ''' current controls before handing them to the manager.
    ''' </summary>
    Private Sub CreateOrLoadTestConnect()
        If _testProwatchDTU Is Nothing Then
            _testProwatchDTU = New ProwatchDTUDataManager
        End If

        BuildOptionsHashTable()

        _testProwatchDTU.SetSettings(m_htOptions, m_dbConn)

    End Sub

    ''' <summary>
    ''' Builds a new table rather than editing the old one, so the caller's original table object is
    ''' left as it was. Every key the load handler reads is written here, plus occupant_zones.
    ''' </summary>
    Private Sub BuildOptionsHashTable()
        m_htOptions = New Hashtable

        m_htOptions.Item("server_ip") = txtServer.Text
        m_htOptions.Item("server_port") = txtServerPort.Text
        m_htOptions.Item("login") = txtUserName.Text
        m_htOptions.Item("password") = txtPassword.Text
        m_htOptions.Item("only_active_badges") = chkOnlyActiveBadges.Checked
        m_htOptions.Item("only_active_cards") = chkOnlyActiveCards.Checked
        m_htOptions.Item("company_codes_filter") = txtCompanyCodesFilter.Text
        m_htOptions.Item("clearance_codes_user") = txtClearanceCodesUserFilter.Text
        m_htOptions.Item("exclude_badges_starting_with") = txtExcludeBadgeFilter.Text
        m_htOptions.Item("area_name_filter") = txtAreaNameFilter.Text
        m_htOptions.Item("reader_name_filter") = txtReadersNameFilter.Text
        m_htOptions.Item("clearance_code_name_filter") = txtClearanceCodesNameFilter.Text
        m_htOptions.Item("page_size") = nudPageSize.Value
        m_htOptions.Item("disable_pictures") = chkDisablePictures.Checked
        m_htOptions.Item("last_name_filter") = txtLastNameFilter.Text
        m_htOptions.Item("exclude_badge_field_name") = txtExcludeBadgeFieldName.Text
        m_htOptions.Item("reader_hardware_classes") = txtReaderHardwareClassIDs.Text
        m_htOptions.Item("use_https") = chkUseHTTPS.Checked
        m_htOptions.Item("no_groups_data") = chkNoGroupsData.Checked
        ' customFields stores whatever the custom-field control returns; the load handler accepts
        ' it back only when it is a Hashtable.
        Dim hsFieldNames As HashSet(Of String) = Nothing
        m_htOptions.Item("customFields") = CtlCustomFields1.GetDictionaryOfCustomFields(hsFieldNames)
        m_htOptions.Item("use_prowatch_doors") = chkUseProwatchDoors.Checked
        m_htOptions.Item("use_local_grants") = chkUseLocalGrants.Checked
        m_htOptions.Item("pull_unknown_users") = chkPullUnknownBadges.Checked
        m_htOptions.Item("debug_logdev_info") = chkDebugLogDevInfo.Checked

        ' Joins the checked zone IDs. IDs 3 and 7 give "3,7," and TrimEnd leaves "3,7"; with none
        ' checked the result is an empty string.
        Dim sZoneList As String = ""
        For Each oItem As ItemWithID In clbOccupancyAreas.CheckedItems
            sZoneList &= oItem.ID & ","
        Next
        sZoneList = sZoneList.TrimEnd(",")

        m_htOptions.Item("occupant_zones") = sZoneList
        m_htOptions.Item("secondary_reader_names") = GetSecondaryReaderNames()
        m_htOptions.Item("assume_zones_outside") = chkAssumeZonesOutside.Checked
        ' NumericUpDown values are stored as Decimal, matching what the load handler assigns back.
        m_htOptions.Item("dtu_timeout") = nudDTUTimeout.Value
        m_htOptions.Item("server_time_offset") = nudServerTimeOffset.Value
        m_htOptions.Item("debug_occupancy") = chkDebugOccupancy.Checked
        m_htOptions.Item("pictures_outside_users") = chkPicturesOutsideUsers.Checked
        m_htOptions.Item("full_sync_only_existing") = chkFullSyncOnlyExisting.Checked

        m_htOptions.Item("disable_pagination") = chkDisablePagination.Checked

        m_htOptions.Item("signalr_events_port") = txtSignalREventsPort.Text
        m_htOptions.Item("signalr_events_https") = chkSignalREventsHTTPS.Checked

        m_htOptions.Item("signalr_user") = txtSignalRUser.Text
        m_htOptions.Item("signalr_workstation") = txtSignalRWorkstation.Text
        m_htOptions.Item("event_types") = txtEventTypes.Text
        m_htOptions.Item("trace_signalr") = chkTraceSignalR.Checked

        m_htOptions.Item("signalr_data_change_https") = chkSignalRDataHTTPS.Checked
        m_htOptions.Item("signalr_data_change_user") = txtSignalRDataChangeUser.Text
        m_htOptions.Item("trace_signalr_data_changes") = chkTraceSignalRData.Checked
        m_htOptions.Item("signalr_data_change_port") = txtSignalRDataChangePort.Text

        m_htOptions.Item("signalr_events_enabled") = chkEventsEnabled.Checked
        m_htOptions.Item("signalr_data_changes_enabled") = chkDataChangesEnabled.Checked
    End Sub

    ''' <summary>
    ''' Pushes the current form values to the test manager and asks it for status. On success the
    ''' custom-field control is reloaded with its own current mappings plus the server's user field
    ''' list, so edits on the form survive. The zone list is refilled from the freshly built
    ''' occupant_zones, which keeps the current checks. The service client is closed on both
    ''' outcomes.
    ''' </summary>
    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
        CreateOrLoadTestConnect()

        Dim sStatus As String = ""

        BuildOptionsHashTable()

        _testProwatchDTU.SetSettings(m_htOptions, m_dbConn)

        If _testProwatchDTU.GetStatus(sStatus) Then
            ReportStatus("Connection Success! " & sStatus)

            Dim udfs As List(Of UDFData) = GetListOfUDFs()

            Dim hsFieldNames As HashSet(Of String) = Nothing
            CtlCustomFields1.LoadDictionaryOfCustomFields(CtlCustomFields1.GetDictionaryOfCustomFields(hsFieldNames), _
                                                          _testProwatchDTU.GetTableDataFields(DataManagerBase.modDataManagerEnums.LISTS.USERS), Nothing, udfs)
            FillOccupancyAreas()
        Else
            ReportStatus("Connection Failure! " & vbCrLf & sStatus)
        End If
        _testProwatchDTU.CloseServiceClient()
    End Sub

    ''' <summary>
    ''' Rebuilds the options before closing so ShowDataSetup returns the edited values; setting
    ''' DialogResult closes the modal form.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        BuildOptionsHashTable()
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    ''' <summary>
    ''' Resets most controls to their defaults and clears the custom-field mappings; the zone list
    ''' is left as it is. The load handler also calls this with Nothing arguments when there is no
    ''' stored table. The server's user field list is offered only when a test manager already
    ''' exists.
    ''' </summary>
    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
        m_bLoadingForm = True

        txtServer.Text = DEFAULT_SERVER
        txtServerPort.Text = "8732"
        txtUserName.Text = DEFAULT_USERNAME
        txtPassword.Text = DEFAULT_PASSWORD
        chkOnlyActiveBadges.Checked = False
        chkOnlyActiveCards.Checked = False
        txtCompanyCodesFilter.Text = ""
        txtClearanceCodesUserFilter.Text = ""
        txtExcludeBadgeFilter.Text = ""
        txtAreaNameFilter.Text = ""
        txtReadersNameFilter.Text = ""
        nudPageSize.Value = 500
        chkDisablePictures.Checked = False
        chkUseHTTPS.Checked = False
        chkNoGroupsData.Checked = False
        txtLastNameFilter.Text = ""
        txtEventTypes.Text = "500,501"

        m_bLoadingForm = False

        txtReaderHardwareClassIDs.Text = ""
        txtSignalRUser.Text = ""
        txtSignalRWorkstation.Text = ""
        chkUseProwatchDoors.Checked = True
        chkUseLocalGrants.Checked = False
        chkPullUnknownBadges.Checked = True
        chkDebugLogDevInfo.Checked = False
        chkAssumeZonesOutside.Checked = False
        chkPicturesOutsideUsers.Checked = False
        chkFullSyncOnlyExisting.Checked = False
        nudDTUTimeout.Value = 120
        nudServerTimeOffset.Value = 0
        chkTraceSignalR.Checked = False
        chkDisablePagination.Checked = False

        ' Leaves the grid holding the single name Secondary Reader.
        SetDefaultSecondaryReaderNames()

        Dim udfs As List(Of UDFData) = GetListOfUDFs()

        If _testProwatchDTU IsNot Nothing Then
            CtlCustomFields1.LoadDictionaryOfCustomFields(New Hashtable, _
                                                          _testProwatchDTU.GetTableDataFields(DataManagerBase.modDataManagerEnums.LISTS.USERS), Nothing, udfs)
        Else
            CtlCustomFields1.LoadDictionaryOfCustomFields(New Hashtable, _
                                              Nothing, Nothing, udfs)
        End If

    End Sub

    ''' <summary>
    ''' Reads non-deleted UDF rows from the local database in display_index order and wraps each row
    ''' in a UDFData. When no table comes back the result is an empty list, not Nothing, so callers
    ''' can pass it straight to the custom-field control.
    ''' </summary>
    Public Function GetListOfUDFs() As List(Of UDFData)
        Dim udfs As List(Of UDFData) = New List(Of UDFData)
        Dim dt As DataTable

        Dim sError As String = ""
        dt = m_dbConn.GetDataTableBySQL("SELECT * FROM udfs WHERE deleted_at IS NULL ORDER BY display_index asc", Nothing, Nothing, sError)

        If dt IsNot Nothing Then
            For Each dr As DataRow In dt.Rows
                udfs.Add(New UDFData(dr))
            Next
        End If

        Return udfs
    End Function

    ''' <summary>
    ''' Splits on semicolons and skips empty pieces, so "A;;B;" gives the rows A and B. The grid is
    ''' bound to a fresh one-column table, replacing any earlier rows.
    ''' </summary>
    Private Sub SetSecondaryReaderNames(sValue As String)
        Dim dt As DataTable = New DataTable
        dt.Columns.Add("name")

        Dim names() As String = sValue.Split(";")
        For Each sName As String In names
            If Not String.IsNullOrEmpty(sName) Then
                Dim dr As DataRow = dt.NewRow
                dr("name") = sName
                dt.Rows.Add(dr)
            End If
        Next
        dgvSecondaryReaderTypes.DataSource = dt
    End Sub

    ''' <summary>
    ''' Reverses SetSecondaryReaderNames: rows A and B give "A;B". With no DataSource bound it falls
    ''' back to the single default name; a bound table with no rows gives an empty string.
    ''' </summary>
    Private Function GetSecondaryReaderNames() As String
        Dim dt As DataTable = dgvSecondaryReaderTypes.DataSource
        Dim sNames As String = ""
        If dt Is Nothing Then
            sNames = "Secondary Reader"
        Else
            For Each dr As DataRow In dt.Rows
                sNames &= dr("name") & ";"
            Next
        End If
        Return sNames.TrimEnd(";")
    End Function

    ''' <summary>
    ''' Uses the same one-column "name" table shape as SetSecondaryReaderNames, so
    ''' GetSecondaryReaderNames can read the grid after either call.
    ''' </summary>
    Private Sub SetDefaultSecondaryReaderNames()
        Dim dt As DataTable = New DataTable
        dt.Columns.Add("name")

        Dim dr As DataRow = dt.NewRow
        dr("name") = "Secondary Reader"
        dt.Rows.Add(dr)

        dgvSecondaryReaderTypes.DataSource = dt
    End Sub

    ''' <summary>
    ''' Stores the caller's table and connection before ShowDialog so the load handler can read
    ''' them. Afterwards htOptions is assigned the table as last rebuilt, whatever the dialog
    ''' result, so callers tell OK from cancel by the returned DialogResult.
    ''' </summary>
    Public Function ShowDataSetup(ByRef htOptions As Hashtable, db As cDb) As DialogResult
        m_htOptions = htOptions
        m_dbConn = db

        ShowDataSetup = Me.ShowDialog()

        htOptions = m_htOptions
    End Function

End Class
