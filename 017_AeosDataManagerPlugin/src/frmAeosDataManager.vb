' Shows a settings dialog for a data manager plugin. It reads local lists (custom fields, doors,
' readers, badge types, zones) through a cDb connection, fills its controls from an options
' Hashtable or from built-in defaults, and writes the controls back into a new Hashtable.
' ShowAeosDataSetup must set the table and the connection before ShowDialog, because Load reads
' both. BuildOptionsHashTable is the one path from controls to options, and Load, the test button
' and OK all use it. IP badge mappings and socket interfaces are child controls in two flow
' panels, stored as XML records that each end in a backspace character.
Imports System.IO
Imports System.Xml.Serialization
Imports DataManagerBase.modDataManagerTypeHelper
Imports DataManagerBase.modDataManagerEnums
Imports Ralvaria
Imports Ralvaria.Models
Imports Ralvaria.Forms
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Utilities


Public Class frmAeosDataManager
    ''' <summary>
    ''' Option keys and values exchanged with the caller. It is Nothing when the caller has no saved
    ''' settings, and it is replaced by a new table on every BuildOptionsHashTable call.
    ''' </summary>
    Private m_htOptions As Hashtable
    ''' <summary>
    ''' Set only by ShowAeosDataSetup. When it is Nothing, Load skips every query, so the door,
    ''' reader and badge-type lists stay unfilled.
    ''' </summary>
    Private m_dbConn As cDb = Nothing
    ''' <summary>
    ''' Starts True. Load and btnDefaults_Click clear it when they finish, and btnDefaults_Click
    ''' raises it while it resets the controls.
    ''' </summary>
    Private m_bLoadingForm As Boolean = True
    ''' <summary>
    ''' The font that ReportStatus last created for lblStatus. ReportStatus compares against it to
    ''' decide which old font it may dispose.
    ''' </summary>
    Private m_fntStatus As Font = Nothing
    ''' <summary>
    ''' Defaults used when an option key is missing and by the Defaults button. DEFAULT_PORT is
    ''' assigned to text boxes through implicit conversion.
    ''' </summary>
    Const DEFAULT_SERVER As String = "localhost"
    Const DEFAULT_PORT As Integer = 8443
    Const DEFAULT_USERNAME As String = "administrator"
    Const DEFAULT_PASSWORD As String = "aeosrules"
    ''' <summary>
    ''' Readers with a guid, doors and badge types with an external_id, loaded in Load. Each list is
    ''' passed by reference to every mapping and socket-interface control created later.
    ''' </summary>
    Private m_lstReaders As List(Of ReaderData)
    Private m_lstDoors As List(Of DoorData)
    ''' <summary>
    ''' Created here so the Defaults button can loop over it when Load never replaced it, which
    ''' happens when no database connection is set.
    ''' </summary>
    Private m_lstBadgeTypes As New List(Of BadgeTypeData)

    ''' <summary>
    ''' One data manager, created lazily by CreateOrLoadTestConnect and reused by the test button so
    ''' that each test gets the latest settings.
    ''' </summary>
    Private testNedapDM As AeosDataManager = Nothing
    Const DEFAULT_AEOS_NAME As String = "Aeos Data Manager"

    ''' <summary>
    ''' Runs in a fixed order. Database lists come first, because the custom-field, IP badge and
    ''' socket-interface loaders need them. Options or defaults come next, then zones. Last, the
    ''' options table is rebuilt from the controls and handed to the test data manager.
    ''' </summary>
    Private Sub frmAeosDataManager_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Start at -1 so that, without stored values, neither zone combo gets a selection in the
        ' zone loop below.
        Dim outsideAreaID As Integer = -1
        Dim insideAreaID As Integer = -1

        Dim udfList As New List(Of UDFData)
        ''get the custom fields names
        If m_dbConn IsNot Nothing Then
            ' Only rows that are not soft-deleted are read, here and in the door, reader,
            ' badge-type and zone queries.
            Dim strSQL As String = "SELECT * FROM udfs WHERE deleted_at IS NULL"
            Dim dt As DataTable = m_dbConn.GetDataTableBySQL(strSQL, Nothing, Nothing, "")
            If dt IsNot Nothing Then
                For Each dRow As DataRow In dt.Rows
                    udfList.Add(New UDFData(dRow))
                Next
            End If

            ' Lists are rebuilt on each load, so mapping controls made afterwards see the current
            ' database rows.
            m_lstDoors = New List(Of DoorData)
            Dim dtDoors As DataTable = m_dbConn.GetDataTableBySQL("SELECT * FROM doors where deleted_at IS NULL ORDER BY name ASC", Nothing, Nothing, "")
            For Each drDoors As DataRow In dtDoors.Rows
                m_lstDoors.Add(New DoorData(drDoors))
            Next

            m_lstReaders = New List(Of ReaderData)
            Dim dtReaders As DataTable = m_dbConn.GetDataTableBySQL("SELECT * FROM readers where guid IS NOT NULL AND deleted_at IS NULL ORDER BY name ASC", Nothing, Nothing, "")
            For Each drReaders As DataRow In dtReaders.Rows
                m_lstReaders.Add(New ReaderData(drReaders))
            Next

            m_lstBadgeTypes = New List(Of BadgeTypeData)
            ' The default card type combo holds each badge type's internal id. The identifier-type
            ' checklist further down holds external_id instead.
            cboDefaultCardType.Items.Clear()
            Dim dtBadgeTypes As DataTable = m_dbConn.GetDataTableBySQL("SELECT * FROM badge_types where external_id IS NOT NULL AND deleted_at IS NULL ORDER BY name ASC", Nothing, Nothing, "")
            For Each drBadgeType As DataRow In dtBadgeTypes.Rows
                Dim oBadgeType As New BadgeTypeData(drBadgeType)
                m_lstBadgeTypes.Add(oBadgeType)
                cboDefaultCardType.Items.Add(New ItemWithID(oBadgeType.name, CStr(oBadgeType.id)))
            Next

        End If

        If m_htOptions IsNot Nothing Then
            If m_htOptions.ContainsKey("server_ip") Then
                ' txtServer is filled before LoadIPBadgeSettings and LoadSocketInterfaceSettings
                ' run, because both pass its text to every control they create.
                txtServer.Text = m_htOptions("server_ip")
            Else
                txtServer.Text = DEFAULT_SERVER
            End If
            If m_htOptions.ContainsKey("server_port") Then
                txtServerPort.Text = m_htOptions("server_port")
            Else
                txtServerPort.Text = DEFAULT_PORT
            End If
            If m_htOptions.ContainsKey("login") Then
                txtUserName.Text = m_htOptions("login")
            Else
                txtUserName.Text = DEFAULT_USERNAME
            End If
            If m_htOptions.ContainsKey("password") Then
                txtPassword.Text = m_htOptions("password")
            Else
                txtPassword.Text = DEFAULT_PASSWORD
            End If
            If m_htOptions.ContainsKey("enable_paging") Then
                chkEnableUserPaging.Checked = m_htOptions("enable_paging")
            Else
                chkEnableUserPaging.Checked = True
            End If

            If m_htOptions.ContainsKey("page_size") Then
                nudPageSize.Value = m_htOptions("page_size")
            Else
                nudPageSize.Value = 100
            End If

            ''load custom fields
            If m_htOptions.ContainsKey("emp_fields") Then
                ctlCustomUserFields.LoadDictionaryOfCustomFields(m_htOptions("emp_fields"), Nothing, GetFieldsForDataType(GetType(UserData), True, True), udfList)
            Else
                ctlCustomUserFields.LoadDictionaryOfCustomFields(ctlCustomUserFields.GetDictionaryOfCustomFields(Nothing), Nothing, GetFieldsForDataType(GetType(UserData), True, True), udfList)
            End If


            If m_htOptions.ContainsKey("visitor_fields") Then
                ctlCustomVisitorFields.LoadDictionaryOfCustomFields(m_htOptions("visitor_fields"), Nothing, GetFieldsForDataType(GetType(UserData), True, True), udfList)
            Else
                ctlCustomVisitorFields.LoadDictionaryOfCustomFields(ctlCustomVisitorFields.GetDictionaryOfCustomFields(Nothing), Nothing, GetFieldsForDataType(GetType(UserData), True, True), udfList)
            End If

            If m_htOptions.ContainsKey("contractor_fields") Then
                ctlCustomContractorFields.LoadDictionaryOfCustomFields(m_htOptions("contractor_fields"), Nothing, GetFieldsForDataType(GetType(UserData), True, True), udfList)
            Else
                ctlCustomContractorFields.LoadDictionaryOfCustomFields(ctlCustomContractorFields.GetDictionaryOfCustomFields(Nothing), Nothing, GetFieldsForDataType(GetType(UserData), True, True), udfList)
            End If
            If m_htOptions.ContainsKey("events_port") Then
                txtEventsPort.Text = m_htOptions("events_port")
            Else
                txtEventsPort.Text = "8035"
            End If
            If m_htOptions.ContainsKey("valid_access_events") Then
                txtvalid_access_events.Text = m_htOptions("valid_access_events")
            Else
                txtvalid_access_events.Text = "1015"
            End If
            If m_htOptions.ContainsKey("auto_assign_entrance_areas") Then
                chkAutoAssignEntranceAreas.Checked = m_htOptions("auto_assign_entrance_areas")
            Else
                chkAutoAssignEntranceAreas.Checked = False
            End If

            If m_htOptions.ContainsKey("outside_area_id") Then
                ' Only remembered here. The matching zone item is selected after the zone combos
                ' are filled at the end of Load.
                outsideAreaID = CInt(m_htOptions("outside_area_id"))
            End If

            If m_htOptions.ContainsKey("inside_area_id") Then
                insideAreaID = CInt(m_htOptions("inside_area_id"))
            End If

            If m_htOptions.ContainsKey("debug_data") Then
                chkDebugData.Checked = CBool(m_htOptions("debug_data"))
            Else
                chkDebugData.Checked = False
            End If

            If m_htOptions.ContainsKey("activity_timeout") Then
                nudActivityTimeout.Value = CDec(m_htOptions("activity_timeout"))
            Else
                nudActivityTimeout.Value = 600
            End If

            ' The stored string holds backspace-terminated XML records, and LoadIPBadgeSettings
            ' adds one mapping control per record. An empty string adds nothing.
            If m_htOptions.ContainsKey("ip_badge_settings") Then
                Dim sSettings As String = CStr(m_htOptions("ip_badge_settings"))
                If Not String.IsNullOrEmpty(sSettings) Then
                    LoadIPBadgeSettings(sSettings)
                End If
            End If

            If m_htOptions.ContainsKey("socket_interface_settings") Then
                Dim sSettings As String = CStr(m_htOptions("socket_interface_settings"))
                If Not String.IsNullOrEmpty(sSettings) Then
                    LoadSocketInterfaceSettings(sSettings)
                End If
            End If

            If m_htOptions.ContainsKey("default_identifier_type") Then
                Dim defaultIdentifierType As Integer = CInt(m_htOptions("default_identifier_type"))
                ' Selects the combo entry whose id matches the stored value, which is a badge
                ' type's internal id as written by BuildOptionsHashTable.
                ItemWithID.SetComboEntry(cboDefaultCardType, defaultIdentifierType, False)
            End If

            If m_htOptions.ContainsKey("verbose_tcp") Then
                chkVerboseTCPInterface.Checked = CBool(m_htOptions("verbose_tcp"))
            Else
                chkVerboseTCPInterface.Checked = False
            End If

            If m_htOptions.ContainsKey("use_ip_badge") Then
                chkUseIPBadge.Checked = CBool(m_htOptions("use_ip_badge"))
            Else
                chkUseIPBadge.Checked = False
            End If

            If m_htOptions.ContainsKey("ip_badge_fallback_to_socket_interface") Then
                chkIPBadgeFallback.Checked = CBool(m_htOptions("ip_badge_fallback_to_socket_interface"))
            Else
                chkIPBadgeFallback.Checked = False
            End If

            ' The two transport checkboxes always hold opposite values. Setting chkUseSockets here
            ' also fires its CheckedChanged handler, which sets chkUseIPBadge to the same value it
            ' already has.
            If chkUseIPBadge.Checked Then
                chkUseSockets.Checked = False
            Else
                chkUseSockets.Checked = True
            End If

            If m_htOptions.ContainsKey("events_user_search_limit") Then
                nudUserSearchLimit.Value = CDec(m_htOptions("events_user_search_limit"))
            Else
                nudUserSearchLimit.Value = 5
            End If

            If m_htOptions.ContainsKey("modification_date_filter_mins") Then
                nudMinsForModificationDateFilter.Value = CDec(m_htOptions("modification_date_filter_mins"))
            Else
                nudMinsForModificationDateFilter.Value = 0
            End If

            If m_htOptions.ContainsKey("download_pictures_in_events") Then
                chkDownloadPicturesInEvents.Checked = CBool(m_htOptions("download_pictures_in_events"))
            Else
                chkDownloadPicturesInEvents.Checked = True
            End If

            If m_htOptions.ContainsKey("send_socket_activities_to_access_points") Then
                chkSendSocketsToAccessPoints.Checked = CBool(m_htOptions("send_socket_activities_to_access_points"))
            Else
                chkSendSocketsToAccessPoints.Checked = False
            End If

            If m_htOptions.ContainsKey("process_users_in_badge_issue_events") Then
                chkProcessUsersInBadgeIssueEvents.Checked = CBool(m_htOptions("process_users_in_badge_issue_events"))
            Else
                chkProcessUsersInBadgeIssueEvents.Checked = True
            End If

            If m_htOptions.ContainsKey("pull_contact_persons_for_users") Then
                chkPullContactPersons.Checked = CBool(m_htOptions("pull_contact_persons_for_users"))
            Else
                chkPullContactPersons.Checked = False
            End If

            If m_htOptions.ContainsKey("enable_event_filter") Then
                chkEnableEventsFilter.Checked = CBool(m_htOptions("enable_event_filter"))
            Else
                chkEnableEventsFilter.Checked = False
            End If

            If m_htOptions.ContainsKey("event_filter") Then
                txtEventFilter.Text = CStr(m_htOptions("event_filter"))

            Else
                txtEventFilter.Text = ""
            End If

            If m_htOptions.ContainsKey("enable_user_event_filter") Then
                chkUserEventFilter.Checked = CBool(m_htOptions("enable_user_event_filter"))

            Else
                chkUserEventFilter.Checked = False
            End If

            If m_htOptions.ContainsKey("user_event_filter") Then
                Dim userEventFIlterType As String = CStr(m_htOptions("user_event_filter"))
                ' Assigned through Text rather than SelectedItem, so a stored value that is not in
                ' the list still appears in the box.
                cboUserEventFilter.Text = userEventFIlterType
            End If

            If m_htOptions.ContainsKey("process_profile_update_events") Then
                chkProcessProfileUpdateEvents.Checked = CBool(m_htOptions("process_profile_update_events"))
            Else

                chkProcessProfileUpdateEvents.Checked = False
            End If

            'QM-549
            If chkUserEventFilter.Checked Then
                cboUserEventFilter.Enabled = True
            Else
                cboUserEventFilter.Enabled = False
            End If
            'QM-549
            If chkEnableEventsFilter.Checked Then
                txtEventFilter.Enabled = True
                lblEventFilterName.Enabled = True
            Else
                txtEventFilter.Enabled = False
                lblEventFilterName.Enabled = False
            End If

            If m_htOptions.ContainsKey("delete_user_in_badge_delete_events") Then
                chkDeleteUserInBadgeDeleteEvents.Checked = CBool(m_htOptions("delete_user_in_badge_delete_events"))
            Else
                chkDeleteUserInBadgeDeleteEvents.Checked = False
            End If

            If m_htOptions.ContainsKey("search_users_in_events_with_name") Then
                chkEventsUserSearchWithName.Checked = CBool(m_htOptions("search_users_in_events_with_name"))
            Else
                chkEventsUserSearchWithName.Checked = True
            End If


            ' Runs after the user-event-filter block, so the Enabled states it sets on those
            ' controls override the ones set above.
            SetEnableUserSearchFilter(chkEventsUserSearchWithName.Checked)


            ' The checklist is rebuilt from m_lstBadgeTypes. Stored ids are external_id values
            ' joined by backspaces, for example "3<BS>7<BS>", which splits into "3", "7" and ""
            ' and checks only the types with external_id 3 or 7.
            ckbIdentifierTypes.Items.Clear()
            If m_htOptions.ContainsKey("identifier_types_selected") Then
                Dim identifierTypesSelected As String = CStr(m_htOptions("identifier_types_selected"))
                If Not String.IsNullOrEmpty(identifierTypesSelected) Then
                    Dim itemChecked As Boolean = False
                    Dim identifierTypesSelectedSplit As String() = identifierTypesSelected.Split(vbBack)
                    For Each identifierType As BadgeTypeData In m_lstBadgeTypes
                        If identifierTypesSelectedSplit.Contains(identifierType.external_id.ToString) Then
                            itemChecked = True
                        Else
                            itemChecked = False
                        End If
                        ckbIdentifierTypes.Items.Add(New ItemWithID(identifierType.name, identifierType.external_id), itemChecked)
                    Next


                Else
                    For Each identifierType As BadgeTypeData In m_lstBadgeTypes
                        ckbIdentifierTypes.Items.Add(New ItemWithID(identifierType.name, identifierType.external_id), True)
                    Next
                End If
            Else
                For Each identifierType As BadgeTypeData In m_lstBadgeTypes
                    ckbIdentifierTypes.Items.Add(New ItemWithID(identifierType.name, identifierType.external_id), True)
                Next
            End If


        Else
            ' With no options table, the controls are reset to the Defaults-button values instead.
            btnDefaults_Click(Nothing, Nothing)
        End If

        ' Masking is set in code, so the password box is masked whichever path Load took above.
        txtPassword.PasswordChar = "*"

        ''get the zones
        If m_dbConn IsNot Nothing Then
            Dim dt As DataTable = m_dbConn.GetDataTableBySQL("SELECT * FROM zones WHERE deleted_at IS NULL ORDER BY name ASC", Nothing, Nothing, "")

            If dt IsNot Nothing Then
                cboOutsideArea.Items.Clear()
                cboInsideArea.Items.Clear()

                Dim outsideAreaToSelect As ItemWithID = Nothing
                Dim insideAreaToSelect As ItemWithID = Nothing

                For Each dr As DataRow In dt.Rows

                    ' The outside and inside combos each get their own ItemWithID instance built
                    ' from the same row, so each combo owns separate item objects.
                    Dim outsideAreaItem As New ItemWithID(NullToString(dr("name"), ""), CStr(dr("id")))

                    cboOutsideArea.Items.Add(outsideAreaItem)

                    ' A row whose id matches the stored outside or inside area becomes that
                    ' combo's selection after the loop, once all items exist.
                    If NullToInteger(dr("id"), -1) = outsideAreaID Then
                        outsideAreaToSelect = outsideAreaItem
                    End If

                    Dim insideAreaItem As New ItemWithID(NullToString(dr("name"), ""), CStr(dr("id")))

                    cboInsideArea.Items.Add(insideAreaItem)

                    If NullToInteger(dr("id"), -1) = insideAreaID Then
                        insideAreaToSelect = insideAreaItem
                    End If


                Next

                If outsideAreaToSelect IsNot Nothing Then
                    cboOutsideArea.SelectedItem = outsideAreaToSelect
                End If

                If insideAreaToSelect IsNot Nothing Then
                    cboInsideArea.SelectedItem = insideAreaToSelect
                End If

            End If
        End If

        ' CreateOrLoadTestConnect rebuilds m_htOptions from the controls just filled. From here
        ' on, the caller's original table is no longer referenced by this form.
        m_bLoadingForm = False

        ''make sure there's at least a default test connect control befor loading
        CreateOrLoadTestConnect()

    End Sub


    ''' <summary>
    ''' Shows a timestamped message in lblStatus. Success is cyan with bold black text. Failure is
    ''' red regular text on the default background.
    ''' </summary>
    Private Sub ReportStatus(bStatus As Boolean, sStatus As String)


        lblStatus.Text = Now.ToLongTimeString + " : " + sStatus
        Dim fntOld As Font = lblStatus.Font

        If bStatus Then
            lblStatus.BackColor = Color.Cyan
            lblStatus.ForeColor = Color.Black
            lblStatus.Font = New Font(lblStatus.Font.FontFamily, lblStatus.Font.Size, FontStyle.Bold)
        Else
            lblStatus.BackColor = Drawing.Color.Empty
            lblStatus.ForeColor = Color.Red
            lblStatus.Font = New Font(lblStatus.Font.FontFamily, lblStatus.Font.Size, FontStyle.Regular)
        End If
        ' Only a font made here is disposed; the label's first font may be the form's own.
        If fntOld Is m_fntStatus Then fntOld.Dispose()
        m_fntStatus = lblStatus.Font


    End Sub


    ''' <summary>
    ''' Creates the data manager once, then rebuilds the options table from the controls and passes
    ''' it, with the database connection, through SetSettings.
    ''' </summary>
    Private Sub CreateOrLoadTestConnect()

        If testNedapDM Is Nothing Then
            testNedapDM = New AeosDataManager()
        End If

        BuildOptionsHashTable()

        testNedapDM.SetSettings(m_htOptions, m_dbConn)


    End Sub

    ''' <summary>
    ''' Collects every control value into a new Hashtable under the keys Load reads. Numeric
    ''' controls are stored as Decimal, and zone and card-type combos store their selected id or -1
    ''' when nothing is selected.
    ''' </summary>
    Private Sub BuildOptionsHashTable()

        m_htOptions = New Hashtable

        m_htOptions("server_ip") = txtServer.Text

        Dim nPort As Integer = DEFAULT_PORT
        ' The TryParse result is ignored. The value in nPort after the call is what gets stored.
        Integer.TryParse(txtServerPort.Text, nPort)

        m_htOptions("server_port") = nPort

        m_htOptions("login") = txtUserName.Text
        m_htOptions("password") = txtPassword.Text
        m_htOptions("enable_paging") = chkEnableUserPaging.Checked
        m_htOptions("page_size") = nudPageSize.Value

        ' Custom fields are stored as the dictionaries the controls return, not as strings. They
        ' go back into LoadDictionaryOfCustomFields unchanged on the next Load.
        m_htOptions("emp_fields") = ctlCustomUserFields.GetDictionaryOfCustomFields(Nothing)
        m_htOptions("visitor_fields") = ctlCustomVisitorFields.GetDictionaryOfCustomFields(Nothing)
        m_htOptions("contractor_fields") = ctlCustomContractorFields.GetDictionaryOfCustomFields(Nothing)


        m_htOptions("events_port") = txtEventsPort.Text
        m_htOptions("valid_access_events") = txtvalid_access_events.Text

        m_htOptions("outside_area_id") = ItemWithID.GetComboIDValue(cboOutsideArea, -1)
        m_htOptions("inside_area_id") = ItemWithID.GetComboIDValue(cboInsideArea, -1)
        m_htOptions("auto_assign_entrance_areas") = chkAutoAssignEntranceAreas.Checked
        m_htOptions("debug_data") = chkDebugData.Checked
        ' These four helpers flatten the panel controls and the checklist into backspace-delimited
        ' strings, so the whole table holds simple values apart from the field dictionaries.
        m_htOptions("ip_badge_settings") = GetAllIPbadgeMappings()
        m_htOptions("socket_interface_settings") = GetAllSocketInterfaceSettings()
        m_htOptions("activity_timeout") = nudActivityTimeout.Value
        m_htOptions("default_identifier_type") = ItemWithID.GetComboIDValue(cboDefaultCardType, -1)
        m_htOptions("verbose_tcp") = chkVerboseTCPInterface.Checked
        m_htOptions("use_ip_badge") = chkUseIPBadge.Checked
        m_htOptions("ip_badge_fallback_to_socket_interface") = chkIPBadgeFallback.Checked
        m_htOptions("identifier_types_selected") = GetAllIdentifierTypesSelected()
        m_htOptions("events_user_search_limit") = nudUserSearchLimit.Value
        m_htOptions("download_pictures_in_events") = chkDownloadPicturesInEvents.Checked
        m_htOptions("pull_contact_persons_for_users") = chkPullContactPersons.Checked
        m_htOptions("send_socket_activities_to_access_points") = chkSendSocketsToAccessPoints.Checked
        m_htOptions("process_users_in_badge_issue_events") = chkProcessUsersInBadgeIssueEvents.Checked
        m_htOptions("enable_event_filter") = chkEnableEventsFilter.Checked
        m_htOptions("event_filter") = txtEventFilter.Text
        m_htOptions("enable_user_event_filter") = chkUserEventFilter.Checked
        m_htOptions("process_profile_update_events") = chkProcessProfileUpdateEvents.Checked
        m_htOptions("modification_date_filter_mins") = nudMinsForModificationDateFilter.Value

        m_htOptions("search_users_in_events_with_name") = chkEventsUserSearchWithName.Checked

        ' Uses SelectedItem, so text typed into the combo that matches no list item is stored as
        ' an empty string.
        Dim userEventFilterType As Object = cboUserEventFilter.SelectedItem

        If userEventFilterType IsNot Nothing Then
            Dim userEventFilterTypeString As String = userEventFilterType.ToString
            m_htOptions("user_event_filter") = userEventFilterTypeString

        Else
            m_htOptions("user_event_filter") = ""
        End If


        m_htOptions("delete_user_in_badge_delete_events") = chkDeleteUserInBadgeDeleteEvents.Checked

    End Sub
    ''' <summary>
    ''' Pushes the current control values to the data manager and asks it for a status. On success,
    ''' the three custom-field controls are reloaded with the remote field lists for users, visitors
    ''' and contractors.
    ''' </summary>
    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click

        CreateOrLoadTestConnect()
        Dim sStatus As String = ""

        BuildOptionsHashTable()

        testNedapDM.SetSettings(m_htOptions, m_dbConn)

        lblStatus.ForeColor = Color.Black
        lblStatus.BackColor = Drawing.Color.Empty
        lblStatus.Text = Now.ToLongTimeString + " : Connecting..."
        ' Forces a repaint so "Connecting..." shows before GetStatus, which runs on the UI thread.
        Me.Update()

        ' GetStatus fills sStatus by reference. That text is appended to the success or failure
        ' message.
        If testNedapDM.GetStatus(sStatus) Then
            ReportStatus(True, "Connection Success! " + sStatus)
            ''now update the rest of the tabs
            ctlCustomUserFields.LoadDictionaryOfCustomFields(ctlCustomUserFields.GetDictionaryOfCustomFields(), testNedapDM.GetTableDataFields(LISTS.UDFS), GetFieldsForDataType(GetType(UserData)))
            ctlCustomVisitorFields.LoadDictionaryOfCustomFields(ctlCustomVisitorFields.GetDictionaryOfCustomFields(), testNedapDM.GetTableDataFields(LISTS.VISITOR_UDF), GetFieldsForDataType(GetType(UserData)))
            ctlCustomContractorFields.LoadDictionaryOfCustomFields(ctlCustomContractorFields.GetDictionaryOfCustomFields(), testNedapDM.GetTableDataFields(LISTS.CONTRACTOR_UDF), GetFieldsForDataType(GetType(UserData)))

        Else
            ReportStatus(False, "Connection Failure! " & vbCrLf & sStatus)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the options table from the controls before closing, so ShowAeosDataSetup hands back
    ''' the values the user sees.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click

        BuildOptionsHashTable()

        DialogResult = DialogResult.OK

    End Sub

    ''' <summary>
    ''' Also called from Load with both arguments Nothing. Server and user settings go back to the
    ''' constants, and both mapping panels are emptied. Custom fields, zone selections and the
    ''' transport checkboxes are left as they are.
    ''' </summary>
    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
        m_bLoadingForm = True
        txtServer.Text = DEFAULT_SERVER
        txtServerPort.Text = DEFAULT_PORT
        txtUserName.Text = DEFAULT_USERNAME
        txtPassword.Text = DEFAULT_PASSWORD

        txtEventsPort.Text = 8035
        txtvalid_access_events.Text = "1015"
        chkEnableUserPaging.Checked = False
        nudPageSize.Value = 50
        flpIPBadgeList.Controls.Clear()
        flpSocketInterfaces.Controls.Clear()
        cboDefaultCardType.SelectedIndex = -1
        nudActivityTimeout.Value = 600
        chkVerboseTCPInterface.Checked = False
        chkIPBadgeFallback.Checked = True
        ckbIdentifierTypes.Items.Clear()
        ' Uses m_lstBadgeTypes, which is only filled in Load when a database connection is
        ' set; without it the list stays empty. Every identifier type comes back checked.
        For Each identifierType As BadgeTypeData In m_lstBadgeTypes
            ckbIdentifierTypes.Items.Add(New ItemWithID(identifierType.name, identifierType.external_id), True)
        Next

        nudUserSearchLimit.Value = 5
        chkDownloadPicturesInEvents.Checked = True
        chkSendSocketsToAccessPoints.Checked = False
        chkProcessUsersInBadgeIssueEvents.Checked = True
        chkPullContactPersons.Checked = False
        chkEnableEventsFilter.Checked = False
        txtEventFilter.Text = ""
        chkUserEventFilter.Checked = False
        chkProcessProfileUpdateEvents.Checked = False
        nudMinsForModificationDateFilter.Value = 0
        chkEventsUserSearchWithName.Checked = True
        m_bLoadingForm = False
    End Sub

    ''' <summary>
    ''' Entry point for the caller. The table and connection are stored before ShowDialog, so Load
    ''' can use them. On return, the caller's ByRef table is replaced with m_htOptions for every
    ''' dialog result, because Load has already rebuilt it from the controls.
    ''' </summary>
    Public Function ShowAeosDataSetup(ByRef htOptions As Hashtable, db As cDb) As DialogResult

        m_htOptions = htOptions
        m_dbConn = db

        ShowAeosDataSetup = ShowDialog()

        htOptions = m_htOptions

    End Function

    ''' <summary>
    ''' Adds an empty socket-interface row that shares the badge-type list and the current server
    ''' text.
    ''' </summary>
    Private Sub btnAddSocketInterface_Click(sender As Object, e As EventArgs) Handles btnAddSocketInterface.Click
        Dim newLine As New ctlSocketInterface(m_lstBadgeTypes, txtServer.Text)
        flpSocketInterfaces.Controls.Add(newLine)
    End Sub

    ''' <summary>
    ''' Serializes each row's SocketInterfaceModel to XML and ends each record with a backspace
    ''' character. Two rows give "xml1&lt;BS&gt;xml2&lt;BS&gt;", and a row whose GetData returns
    ''' Nothing adds nothing.
    ''' </summary>
    Private Function GetAllSocketInterfaceSettings() As String
        GetAllSocketInterfaceSettings = ""
        ' For Each casts every panel child to ctlSocketInterface, so the panel must hold only that
        ' control type.
        For Each oSocketInterface As ctlSocketInterface In flpSocketInterfaces.Controls
            Dim socketInterfaceData As SocketInterfaceModel = oSocketInterface.GetData()
            If socketInterfaceData IsNot Nothing Then
                Dim s As New XmlSerializer(GetType(SocketInterfaceModel))
                Using writer As StringWriter = New StringWriter()
                    s.Serialize(writer, socketInterfaceData)
                    GetAllSocketInterfaceSettings = GetAllSocketInterfaceSettings & writer.ToString & vbBack

                End Using
            End If
        Next

    End Function

    ''' <summary>
    ''' Joins the id of every checked item, which is the badge type's external_id, with a trailing
    ''' backspace after each. No checked items gives an empty string, and Load treats that as all
    ''' selected.
    ''' </summary>
    Private Function GetAllIdentifierTypesSelected() As String

        GetAllIdentifierTypesSelected = ""

        For i As Integer = 0 To ckbIdentifierTypes.Items.Count - 1

            Dim oItem As Object = ckbIdentifierTypes.Items(i)

            If ckbIdentifierTypes.GetItemChecked(i) Then
                ' oItem is declared as Object, so reading id is resolved by late binding at run
                ' time.
                GetAllIdentifierTypesSelected = GetAllIdentifierTypesSelected & oItem.id.ToString & vbBack
            End If

        Next

    End Function


    ''' <summary>
    ''' Reverses GetAllSocketInterfaceSettings: splits on backspace, trims, and skips blank pieces
    ''' such as the empty one after the final terminator. Each remaining piece is deserialized into
    ''' a new row.
    ''' </summary>
    Private Sub LoadSocketInterfaceSettings(sSettings As String)
        For Each line As String In sSettings.Split(vbBack)

            line = line.Trim

            If Not String.IsNullOrWhiteSpace(line) Then
                Dim oNewLine As New ctlSocketInterface(m_lstBadgeTypes, txtServer.Text)
                Try
                    Dim s As New XmlSerializer(GetType(SocketInterfaceModel))

                    Dim textReader As New StringReader(line)
                    ' A piece that fails to deserialize or load shows a message. Its control is
                    ' not added, and the remaining pieces are still processed.
                    Dim socketInterface As SocketInterfaceModel = DirectCast(s.Deserialize(textReader), SocketInterfaceModel)
                    oNewLine.LoadData(socketInterface)
                    flpSocketInterfaces.Controls.Add(oNewLine)

                Catch ex As Exception
                    MsgBox("Error loading line: " + line + vbCrLf + ex.Message)

                End Try

            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds an empty IP badge mapping row that shares the server text and the badge-type, door and
    ''' reader lists.
    ''' </summary>
    Private Sub btnAddMapping_Click(sender As Object, e As EventArgs) Handles btnAddMapping.Click

        Dim newLine As New ctlIPBadgeSelection(txtServer.Text, m_lstBadgeTypes, m_lstDoors, m_lstReaders)
        flpIPBadgeList.Controls.Add(newLine)


    End Sub


    ''' <summary>
    ''' Works like GetAllSocketInterfaceSettings for IPBadgeInterfaceModel: one XML record per
    ''' mapping control, each followed by a backspace, with rows whose GetData returns Nothing left
    ''' out.
    ''' </summary>
    Private Function GetAllIPbadgeMappings() As String

        GetAllIPbadgeMappings = ""
        For Each ipBadgeMap As ctlIPBadgeSelection In flpIPBadgeList.Controls
            Dim ipBadgeInterface As IPBadgeInterfaceModel = ipBadgeMap.GetData()
            If ipBadgeInterface IsNot Nothing Then

                Dim s As New XmlSerializer(GetType(IPBadgeInterfaceModel))
                Using writer As StringWriter = New StringWriter()
                    s.Serialize(writer, ipBadgeInterface)
                    GetAllIPbadgeMappings = GetAllIPbadgeMappings & writer.ToString & vbBack

                End Using

            End If

        Next

    End Function

    ''' <summary>
    ''' Reverses GetAllIPbadgeMappings. Blank pieces are skipped, and a bad piece shows a message
    ''' without stopping the rest.
    ''' </summary>
    Private Sub LoadIPBadgeSettings(sSettings As String)

        For Each line As String In sSettings.Split(vbBack)

            line = line.Trim

            If Not String.IsNullOrWhiteSpace(line) Then
                Dim oNewLine As New ctlIPBadgeSelection(txtServer.Text, m_lstBadgeTypes, m_lstDoors, m_lstReaders)
                Try
                    Dim s As New XmlSerializer(GetType(IPBadgeInterfaceModel))

                    Dim textReader As New StringReader(line)
                    Dim ipInterface As IPBadgeInterfaceModel = DirectCast(s.Deserialize(textReader), IPBadgeInterfaceModel)
                    oNewLine.LoadData(ipInterface)
                    flpIPBadgeList.Controls.Add(oNewLine)

                Catch ex As Exception
                    MsgBox("Error loading line: " + line + vbCrLf + ex.Message)

                End Try

            End If
        Next

    End Sub

    ''' <summary>
    ''' The instructions picture covers the whole form. Clicking it hides it again.
    ''' </summary>
    Private Sub pbMappings_Click(sender As Object, e As EventArgs) Handles pbMappings.Click
        pbMappings.Hide()
    End Sub

    ''' <summary>
    ''' Stretches the picture box over the full client area and brings it to the front, so it covers
    ''' every other control until it is clicked.
    ''' </summary>
    Private Sub lblInstructions_Click(sender As Object, e As EventArgs) Handles lblIdentifierTypeInstructions.Click
        pbMappings.Show()
        pbMappings.Location = New Point(0, 0)
        pbMappings.Height = ClientSize.Height
        pbMappings.Width = ClientSize.Width
        pbMappings.BringToFront()
    End Sub

    ''' <summary>
    ''' This handler and chkUseSockets_CheckedChanged keep the two boxes opposite. Each change
    ''' triggers the other handler once, which stops there because it only sets a value the box
    ''' already has.
    ''' </summary>
    Private Sub chkUseIPBadge_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseIPBadge.CheckedChanged
        If chkUseIPBadge.Checked Then
            chkUseSockets.Checked = False
        Else
            chkUseSockets.Checked = True
        End If
    End Sub

    Private Sub chkUseSockets_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseSockets.CheckedChanged
        If chkUseSockets.Checked Then
            chkUseIPBadge.Checked = False
        Else

            chkUseIPBadge.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Keeps the user event filter combo usable only while its checkbox is checked.
    ''' </summary>
    Private Sub chkProfileEventFilter_CheckedChanged(sender As Object, e As EventArgs) Handles chkUserEventFilter.CheckedChanged
        If chkUserEventFilter.Checked Then
            cboUserEventFilter.Enabled = True
        Else
            cboUserEventFilter.Enabled = False
        End If

    End Sub

    Private Sub chkEnableEventsFilter_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableEventsFilter.CheckedChanged
        If chkEnableEventsFilter.Checked Then
            txtEventFilter.Enabled = True
            lblEventFilterName.Enabled = True
        Else
            txtEventFilter.Enabled = False
            lblEventFilterName.Enabled = False

        End If
    End Sub

    Private Sub chkEventsUserSearchWithName_CheckedChanged(sender As Object, e As EventArgs) Handles chkEventsUserSearchWithName.CheckedChanged
        SetEnableUserSearchFilter(chkEventsUserSearchWithName.Checked)

    End Sub

    ''' <summary>
    ''' Enables or disables all the user-search controls as a group. The user event filter combo is
    ''' included, so enabling the group turns it on whatever chkUserEventFilter shows.
    ''' </summary>
    Private Sub SetEnableUserSearchFilter(enable As Boolean)

        If enable Then
            chkUserEventFilter.Enabled = True
            cboUserEventFilter.Enabled = True
            nudUserSearchLimit.Enabled = True
            nudMinsForModificationDateFilter.Enabled = True
            lblEventUserLimit.Enabled = True
            lblModificationRangeFilter.Enabled = True
            chkDeleteUserInBadgeDeleteEvents.Enabled = True
        Else
            chkUserEventFilter.Enabled = False
            cboUserEventFilter.Enabled = False
            nudUserSearchLimit.Enabled = False
            nudMinsForModificationDateFilter.Enabled = False
            lblEventUserLimit.Enabled = False
            lblModificationRangeFilter.Enabled = False
            chkDeleteUserInBadgeDeleteEvents.Enabled = False
        End If


    End Sub

End Class
