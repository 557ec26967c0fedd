' Edits one data manager's settings inside a larger settings window and shows that manager's live
' log. LoadData finds this manager's entry in g_Settings.DataManagerSettingsList by GUID, clones
' it into m_DataManagerSettings and fills the controls. It then enables only the options the
' plugin type supports, using a static GetDMFeatures found by reflection. SaveData writes the
' controls back into that hashtable, resolves the ID prefix, swaps the entry into the global list
' and raises SetRecordDirty(False) and EnableOrUpdateDataManager. A timer drains this GUID's queue
' in g_dicDMLogQueue into the coloured log box, and shared helpers delete externally imported
' rows.
Imports XPressEntry
Imports DataManagerBase
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.DatabaseSync
Imports System.Reflection
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Forms
Imports Ralvaria.ScheduleTimer

''' <summary>
''' The host builds this form from a settings hashtable, calls LoadData before showing it and calls
''' SaveData to commit. Until SaveData runs, edits from the controls, the plugin setup dialog and
''' the custom sync dialog change only the cloned working table, not the global list.
''' </summary>
Public Class frmSingleDataMgr
    Implements ISubSettingsForm
    ''' <summary>
    ''' When True, DisplayDataManagerLoggedEvent returns at once. Events the timer has already
    ''' dequeued during that time are not shown later.
    ''' </summary>
    Private m_bPaused As Boolean = False
    ''' <summary>
    ''' Plugin instance made only for the setup dialog. Each click of the setup button creates a new
    ''' one that replaces it.
    ''' </summary>
    Private iDM As IDataManager = Nothing
    Private m_iDMType As DATAMANAGER_TYPE = 0
    Private m_db As cDb = Nothing
    ''' <summary>
    ''' Custom sync definition edited through frmDMCustomSync and written back under
    ''' custom_sync_settings on save.
    ''' </summary>
    Dim sCustomSyncSettings As String = ""
    ''' <summary>
    ''' Plugin Type resolved from m_iDMType in LoadData. When it is Nothing the whole form is
    ''' disabled and the setup button creates no instance.
    ''' </summary>
    Dim dmType As Type = Nothing
    ''' <summary>
    ''' Working copy of this manager's settings. It is a Hashtable.Clone of the global entry, which
    ''' is shallow so nested objects are shared, or a new table when no entry matches.
    ''' </summary>
    Dim m_DataManagerSettings As Hashtable

    ''' <summary>
    ''' True while LoadData fills the controls, so SettingsChanged does not mark the record dirty
    ''' for changes made by code.
    ''' </summary>
    Dim m_bFillingFields As Boolean
    ''' <summary>
    ''' Tells the host whether there are unsaved edits. It is raised True on user edits and the
    ''' setup or custom sync dialogs, and False after a save.
    ''' </summary>
    Public Event SetRecordDirty(bDirty As Boolean) Implements ISubSettingsForm.SetRecordDirty
    ''' <summary>
    ''' Carries the saved hashtable, together with this manager's GUID, to whoever handles the
    ''' event.
    ''' </summary>
    Public Event EnableOrUpdateDataManager(DMGuid As Guid, ht As Hashtable)

    ''' <summary>
    ''' Identity of this data manager. It is used to find its settings entry and its log queue, and
    ''' it is the argument to every sync-now call.
    ''' </summary>
    Private m_DMGuid As Guid = Guid.Empty

    Private m_sDMName As String = ""
    ''' <summary>
    ''' Prefix passed to the constructor. SaveDataManagerSettings compares the text box against it
    ''' to decide whether a prefix change must be applied, and falls back to it when no prefix is
    ''' stored.
    ''' </summary>
    Private m_sDMPrefix As String = ""
    Private m_iDMDeleteActivityInterval As DM_DeleteActivityInterval = 0
    Public ReadOnly Property GUID As Guid
        Get
            Return m_DMGuid
        End Get
    End Property
    ''' <summary>
    ''' Only copies identity values out of htSettings and shows nothing yet. LoadData may later
    ''' replace the type with the value stored in the global list.
    ''' </summary>
    Public Sub New(db As cDb, htSettings As Hashtable)

        ' This call is required by the designer.
        InitializeComponent()
        m_db = db
        m_iDMType = htSettings("data_manager_type")
        m_sDMName = htSettings("data_manager_name")
        m_sDMPrefix = htSettings("id_prefix")
        m_DMGuid = htSettings("dm_guid")

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Fills every control from the stored settings in a fixed order: plugin type, settings clone,
    ''' lookup combos from the database, saved values, type-specific adjustments, then feature-based
    ''' enabling. Missing keys fall back to unchecked boxes, empty intervals, unselected combos and
    ''' fixed numeric defaults.
    ''' </summary>
    Public Sub LoadData() Implements ISubSettingsForm.LoadData
        m_bFillingFields = True
        pnlDMPrefix.Visible = False
        ' Log polling starts before the type check, so errors queued for this GUID still appear
        ' even when the type lookup finds nothing.
        tmrShowDataManagerEvents.Enabled = True
        dmType = cDataManagePlugin.GetTypeForDataManager(m_iDMType)
        ' For an unknown type the form is disabled and the rest of the load is skipped, so the
        ' controls keep their designer values.
        If dmType Is Nothing Then
            Me.Enabled = False
            Exit Sub
        End If
        ' Matches on dm_guid and stops at the first match. The entry is cloned so that edits stay
        ' local until SaveData puts this table back into the list.
        For Each ht As Hashtable In g_Settings.DataManagerSettingsList
            If CType(ht("dm_guid"), Guid) = m_DMGuid Then
                m_DataManagerSettings = ht.Clone
                Exit For
            End If
        Next
        If m_DataManagerSettings IsNot Nothing Then
            ' The enable flag is read only when a matching entry exists. A new empty table leaves
            ' the checkbox as it is.
            chkEnableDataManager.Checked = m_DataManagerSettings("enable_data_manager")
        Else
            m_DataManagerSettings = New Hashtable
        End If
        If m_DataManagerSettings.ContainsKey("trace_log_file_name") Then
            txtTraceFileName.Text = m_DataManagerSettings("trace_log_file_name")
        Else
            txtTraceFileName.Text = ""
        End If
        ' A stored type, when present, overrides the constructor's value. It decides the
        ' type-specific branches below and is saved back as an Integer.
        If m_DataManagerSettings.ContainsKey("data_manager_type") Then m_iDMType = CInt(m_DataManagerSettings("data_manager_type"))
        lblDataManagerType.Text = "Type: " & m_iDMType.ToString
        'get the row for this datamanager
        'Populate the controls
        cboDefaultUserProfile.Items.Clear()
        If m_db IsNot Nothing Then
            ' A blank entry with ID -1 comes first so that "no profile" can be chosen. -1 is also
            ' what SaveDataManagerSettings writes when nothing is selected.
            cboDefaultUserProfile.Items.Add(New ItemWithID("", -1))
            ' Only profiles that are not soft-deleted are offered.
            Dim sql As String = "SELECT name, id FROM user_profiles WHERE deleted_at IS NULL"
            Dim dt As DataTable = m_db.GetDataTableBySQL(sql)
            If dt IsNot Nothing Then
                For Each r As DataRow In dt.Rows
                    Dim item As New ItemWithID(NullToString(r("name"), ""), NullToInteger(r("id"), -1))
                    cboDefaultUserProfile.Items.Add(item)
                Next
            End If
        End If

        cboDefaultOutsideArea.Items.Clear()
        If m_db IsNot Nothing Then
            ' Only outside zones that are not deleted, sorted by name.
            Dim rows As DataRowCollection = m_db.GetDataRowsBySQL("SELECT * from zones where zone_outside <> 0 AND deleted_at IS NULL ORDER BY name ASC")
            If rows IsNot Nothing Then
                For Each r As DataRow In rows
                    cboDefaultOutsideArea.Items.Add(New ItemWithID(NullToString(r("name"), ""), NullToInteger(r("id"), -1)))
                Next
            End If
            ' The blank -1 entry is inserted at index 0 after the sorted rows, so it stays first
            ' despite the ORDER BY.
            cboDefaultOutsideArea.Items.Insert(0, New ItemWithID("", -1))
        End If

        'make sure variables are initialized.
        If m_DataManagerSettings Is Nothing Then
            m_DataManagerSettings = New Hashtable
        End If

        If m_DataManagerSettings.ContainsKey("dm_watch_tables") Then
            chkDataManagerWatchTables.Checked = CBool(m_DataManagerSettings("dm_watch_tables"))
        Else
            chkDataManagerWatchTables.Checked = False
        End If
        If m_DataManagerSettings.ContainsKey("dm_no_synchronous_syncs") Then
            chkNoSynchronousSyncs.Checked = CBool(m_DataManagerSettings("dm_no_synchronous_syncs"))
        Else
            chkNoSynchronousSyncs.Checked = False
        End If

        If m_DataManagerSettings.ContainsKey("dm_default_user_profile") Then

            Dim iProfileID As Integer = NullToInteger(m_DataManagerSettings("dm_default_user_profile"), -1)
            ' SetComboEntry selects the item whose ID matches the stored value. A stored -1 lands
            ' on the blank row added above.
            ItemWithID.SetComboEntry(cboDefaultUserProfile, iProfileID)
        Else
            cboDefaultUserProfile.SelectedIndex = -1
        End If
        If m_DataManagerSettings.ContainsKey("default_outside_zone_id") Then
            ItemWithID.SetComboEntry(cboDefaultOutsideArea, NullToInteger(m_DataManagerSettings("default_outside_zone_id"), -1))
        Else
            cboDefaultOutsideArea.SelectedIndex = -1
        End If
        cboDeleteExternalActivityTimeFrame.Items.Clear()
        ' One item per enum member, with the member name as text and its value as ID, so the
        ' stored integer maps straight back through SetComboEntry.
        For Each e As DM_DeleteActivityInterval In [Enum].GetValues(GetType(DM_DeleteActivityInterval))
            cboDeleteExternalActivityTimeFrame.Items.Add(New ItemWithID(e.ToString, e))
        Next
        If m_DataManagerSettings.ContainsKey("dm_activity_delete_frequency") Then
            Dim iID As Integer = CType(NullToInteger(m_DataManagerSettings("dm_activity_delete_frequency"), -1), Integer)
            ItemWithID.SetComboEntry(cboDeleteExternalActivityTimeFrame, iID)
        Else
            cboDeleteExternalActivityTimeFrame.SelectedIndex = -1
        End If

        ' The prefix box is filled only for a non-empty stored prefix. If it stays empty, the save
        ' path treats it as not unique and keeps the old prefix.
        If m_DataManagerSettings.ContainsKey("id_prefix") Then
            If m_DataManagerSettings("id_prefix") <> "" Then
                txtDMPrefix.Text = CStr(m_DataManagerSettings("id_prefix"))
                txtDMPrefix.Visible = True
                lblDMPrefix.Visible = True
            End If
        End If

        cboMusterScannedUsers.Items.Clear()
        For Each e As MUSTER_SCANNED_USERS In [Enum].GetValues(GetType(MUSTER_SCANNED_USERS))
            ' Display text is the member name in lower case with underscores turned into spaces,
            ' so NEVER shows as never. With no stored value the first member is selected.
            cboMusterScannedUsers.Items.Add(New ItemWithID(e.ToString.ToLower.Replace("_", " "), e))
        Next
        If m_DataManagerSettings.ContainsKey("convert_act_to_muster_type") Then
            ItemWithID.SetComboEntry(cboMusterScannedUsers, CInt(m_DataManagerSettings("convert_act_to_muster_type")))
        Else
            cboMusterScannedUsers.SelectedIndex = 0
        End If
        ' Each interval box keeps the raw schedule string in Tag and a readable form in Text. Only
        ' Tag is saved, so Text is never parsed back.
        If m_DataManagerSettings.ContainsKey("dm_custom_sync_frequency") Then
            txtDMCustomSyncUpdateFrequency.Tag = m_DataManagerSettings("dm_custom_sync_frequency")
            txtDMCustomSyncUpdateFrequency.Text = BuildReadableIntervalString(CStr(m_DataManagerSettings("dm_custom_sync_frequency")))
        Else
            txtDMCustomSyncUpdateFrequency.Tag = ""
            txtDMCustomSyncUpdateFrequency.Text = ""
        End If

        ' Same Tag and Text pairing for the full sync interval. An empty Tag is saved as an empty
        ' string.
        If m_DataManagerSettings.ContainsKey("dm_full_sync_frequency") Then
            txtDMFullSyncUpdateFrequency.Tag = m_DataManagerSettings("dm_full_sync_frequency")
            txtDMFullSyncUpdateFrequency.Text = BuildReadableIntervalString(CStr(m_DataManagerSettings("dm_full_sync_frequency")))
        Else
            txtDMFullSyncUpdateFrequency.Tag = ""
            txtDMFullSyncUpdateFrequency.Text = ""
        End If

        If m_DataManagerSettings.ContainsKey("dm_partial_sync_frequency") Then
            txtDMPartialSyncUpdateFrequency.Tag = m_DataManagerSettings("dm_partial_sync_frequency")
            txtDMPartialSyncUpdateFrequency.Text = BuildReadableIntervalString(CStr(m_DataManagerSettings("dm_partial_sync_frequency")))
        Else
            txtDMPartialSyncUpdateFrequency.Tag = ""
            txtDMPartialSyncUpdateFrequency.Text = ""
        End If

        If m_DataManagerSettings.ContainsKey("dm_occupancy_sync_frequency") Then
            txtDMOccupancyUpdateFrequency.Tag = m_DataManagerSettings("dm_occupancy_sync_frequency")
            txtDMOccupancyUpdateFrequency.Text = BuildReadableIntervalString(CStr(m_DataManagerSettings("dm_occupancy_sync_frequency")))
        Else
            txtDMOccupancyUpdateFrequency.Tag = ""
            txtDMOccupancyUpdateFrequency.Text = ""
        End If

        If m_DataManagerSettings.ContainsKey("dm_activity_sync_frequency") Then
            txtDMActivityUpdateFrequency.Tag = m_DataManagerSettings("dm_activity_sync_frequency")
            txtDMActivityUpdateFrequency.Text = BuildReadableIntervalString(CStr(m_DataManagerSettings("dm_activity_sync_frequency")))
        Else
            txtDMActivityUpdateFrequency.Tag = ""
            txtDMActivityUpdateFrequency.Text = ""
        End If

        If m_DataManagerSettings.ContainsKey("msmq_loop_limit") Then
            ' Stored values are converted to Decimal for the NumericUpDown. A value outside the
            ' control's Minimum to Maximum range makes the Value setter throw
            ' ArgumentOutOfRangeException.
            nudMSMQLoopLimit.Value = CType(m_DataManagerSettings("msmq_loop_limit"), Decimal)
        Else
            nudMSMQLoopLimit.Value = 10
        End If


        If m_DataManagerSettings.ContainsKey("enable_msmq") Then
            chkEnableMessageQueue.Checked = CBool(m_DataManagerSettings("enable_msmq"))
        Else
            chkEnableMessageQueue.Checked = False
        End If

        If m_DataManagerSettings.ContainsKey("software_event_retry_count") Then
            nudSoftwareRetryCount.Value = CType(m_DataManagerSettings("software_event_retry_count"), Decimal)
        Else
            nudSoftwareRetryCount.Value = 3
        End If
        If m_DataManagerSettings.ContainsKey("msmq_name") Then
            txtMessageQueueName.Text = CStr(m_DataManagerSettings("msmq_name"))
        Else
            ' Default private queue path used when none is stored. It is written under msmq_name
            ' on the next save.
            txtMessageQueueName.Text = ".\Private$\DataManagerEvent"
        End If
        If m_DataManagerSettings.ContainsKey("retry_send_activities_count") Then
            nudRetrySendActivitiesCount.Value = CType(m_DataManagerSettings("retry_send_activities_count"), Decimal)
        Else
            nudRetrySendActivitiesCount.Value = 3
        End If

        If m_DataManagerSettings.ContainsKey("send_xpe_record_updates") Then
            chkSendXPERecords.Checked = CBool(m_DataManagerSettings("send_xpe_record_updates"))
        Else
            chkSendXPERecords.Checked = False
        End If
        If m_DataManagerSettings.ContainsKey("send_xpe_visitor_updates_only") Then
            chkSendVisitorsOnly.Checked = CBool(m_DataManagerSettings("send_xpe_visitor_updates_only"))
        Else
            chkSendVisitorsOnly.Checked = False
        End If
        If m_DataManagerSettings.ContainsKey("custom_sync_settings") Then
            sCustomSyncSettings = CStr(m_DataManagerSettings("custom_sync_settings"))
        Else
            sCustomSyncSettings = ""
        End If
        If m_DataManagerSettings.ContainsKey("sync_xpe_activities") Then
            chkSyncXPEActivities.Checked = CBool(m_DataManagerSettings("sync_xpe_activities"))
        Else
            chkSyncXPEActivities.Checked = False
        End If
        If m_DataManagerSettings.ContainsKey("send_xpe_live_activities") Then
            chkSendLiveActivities.Checked = CBool(m_DataManagerSettings("send_xpe_live_activities"))
        Else
            chkSendLiveActivities.Checked = False
        End If
        If m_DataManagerSettings.ContainsKey("sync_dm_activities") Then
            chkSyncDMActivities.Checked = CBool(m_DataManagerSettings("sync_dm_activities"))
        Else
            chkSyncDMActivities.Checked = False
        End If
        If m_DataManagerSettings.ContainsKey("pull_data_manager_occupancy") Then
            chkPullDataManagerOccupancy.Checked = CBool(m_DataManagerSettings("pull_data_manager_occupancy"))
        Else
            'check for old setting
            If m_iDMType = DATAMANAGER_TYPE.MEDITECH_ADT Then
                chkPullDataManagerOccupancy.Checked = CBool(m_DataManagerSettings("pull_data_manager_occupancy"))
            ElseIf m_iDMType = DATAMANAGER_TYPE.CSV_TEXT_FILE_IMPORT Then
                ' For CSV imports the older update_cardholder_occupancy flag is reused. If that
                ' key is absent too, the Hashtable returns Nothing and CBool turns it into False.
                chkPullDataManagerOccupancy.Checked = CBool(m_DataManagerSettings("update_cardholder_occupancy"))
            Else
                chkPullDataManagerOccupancy.Checked = False
            End If
        End If
        If m_DataManagerSettings.ContainsKey("dm_enable_delete_activities_timer") Then
            chkEnableDeleteDMActivities.Checked = CBool(m_DataManagerSettings("dm_enable_delete_activities_timer"))
        Else
            chkEnableDeleteDMActivities.Checked = False
        End If

        ' Captured after the checkbox is filled from the stored value, so the prompt below
        ' reflects what was saved.
        Dim bRet As Boolean = chkNoSynchronousSyncs.Checked
        ' For this type the prompt is shown on load while the option is unchecked. Yes checks the
        ' option and writes the key into the settings table.
        If m_iDMType = DATAMANAGER_TYPE.KEYSCAN_V_CLOUD Then
            If bRet = False Then
                If MsgBox("Setting for No Synchronous Syncs is not checked in the general tab.  This Is important for the Keyscan integration as multiple syncs should not run at the same time.  Select YES to check this option.  Select NO at your own risk.", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    m_DataManagerSettings("dm_no_synchronous_syncs") = True
                    chkNoSynchronousSyncs.Checked = True
                End If
            End If
        Else
            ' These types get the shared API client placed in the working settings, so the setup
            ' dialog's SetSettings receives it. SaveDataManagerSettings strips it again before the
            ' table is stored.
            If m_iDMType = DATAMANAGER_TYPE.OPENPATH Or m_iDMType = DATAMANAGER_TYPE.INDALA_READER_OPENPATH OrElse m_iDMType = DATAMANAGER_TYPE.MD5_PARDON_POINT Then
                m_DataManagerSettings("xpe_api_instance") = g_cXPEAPIServiceClient
            End If
        End If
        'now fill in the methods.
        Dim m As MethodInfo = dmType.GetMethod("GetDMFeatures", BindingFlags.Static Or BindingFlags.Public)
        ' GetDMFeatures is looked up as a public static method on the plugin type, then on its
        ' base type, then on the base of that. A feature table declared on a shared base class is
        ' therefore still found.
        If m Is Nothing Then
            m = dmType.BaseType.GetMethod("GetDMFeatures", BindingFlags.Static Or BindingFlags.Public)

            If m Is Nothing Then
                If dmType.BaseType.BaseType IsNot Nothing Then
                    m = dmType.BaseType.BaseType.GetMethod("GetDMFeatures", BindingFlags.Static Or BindingFlags.Public)
                End If
            End If
        End If
        If m IsNot Nothing Then
            ' Invoked with no instance and the plugin Type as its single argument. The returned
            ' Hashtable is keyed by DM_FEATURES values.
            Dim ht As Hashtable = m.Invoke(Nothing, {dmType})
            SetDataManagerFeatures(ht)
        Else
            ' Without a feature table, SetDataManagerFeatures applies its defaults.
            SetDataManagerFeatures(Nothing)
        End If

        ' Cleared last, so none of the control assignments above raised SetRecordDirty.
        m_bFillingFields = False
    End Sub
    ''' <summary>
    ''' Copies the control values into m_DataManagerSettings, resolves the ID prefix and replaces
    ''' this manager's entry in the global list. It returns the same table that now sits in the
    ''' list.
    ''' </summary>
    Private Function SaveDataManagerSettings() As Hashtable

        If m_iDMType = DATAMANAGER_TYPE.TIME_WATCH_API Then
            ' Only this type carries the global Wiegand format data in its own settings.
            m_DataManagerSettings("wiegand_formats") = g_Settings.WiegandFormatData
        End If
        m_DataManagerSettings("dm_guid") = m_DMGuid
        m_DataManagerSettings("data_manager_name") = m_sDMName
        m_DataManagerSettings("enable_data_manager") = chkEnableDataManager.Checked
        m_DataManagerSettings("data_manager_type") = CInt(m_iDMType)
        'make sure variables are initialized.
        If m_DataManagerSettings Is Nothing Then
            m_DataManagerSettings = New Hashtable
        End If

        m_DataManagerSettings("dm_watch_tables") = chkDataManagerWatchTables.Checked
        ' The Tags hold the raw interval strings, so a cleared interval is saved as an empty
        ' string.
        m_DataManagerSettings("dm_custom_sync_frequency") = txtDMCustomSyncUpdateFrequency.Tag
        m_DataManagerSettings("dm_full_sync_frequency") = txtDMFullSyncUpdateFrequency.Tag
        m_DataManagerSettings("dm_partial_sync_frequency") = txtDMPartialSyncUpdateFrequency.Tag
        m_DataManagerSettings("dm_occupancy_sync_frequency") = txtDMOccupancyUpdateFrequency.Tag
        m_DataManagerSettings("dm_activity_sync_frequency") = txtDMActivityUpdateFrequency.Tag
        m_DataManagerSettings("dm_no_synchronous_syncs") = chkNoSynchronousSyncs.Checked
        ' With nothing selected, the delete interval falls back to 0, the profile and outside zone
        ' to -1, and the muster type to NEVER.
        m_DataManagerSettings("dm_activity_delete_frequency") = CInt(ItemWithID.GetComboIDValue(cboDeleteExternalActivityTimeFrame, 0))
        m_DataManagerSettings("dm_default_user_profile") = ItemWithID.GetComboIDValue(cboDefaultUserProfile, -1)
        m_DataManagerSettings("default_outside_zone_id") = ItemWithID.GetComboIDValue(cboDefaultOutsideArea, -1)
        m_DataManagerSettings("convert_act_to_muster_type") = ItemWithID.GetComboIDValue(cboMusterScannedUsers, MUSTER_SCANNED_USERS.NEVER)
        m_DataManagerSettings("sync_xpe_activities") = chkSyncXPEActivities.Checked
        m_DataManagerSettings("send_xpe_live_activities") = chkSendLiveActivities.Checked
        m_DataManagerSettings("pull_data_manager_occupancy") = chkPullDataManagerOccupancy.Checked
        m_DataManagerSettings("sync_dm_activities") = chkSyncDMActivities.Checked
        m_DataManagerSettings("trace_log_file_name") = txtTraceFileName.Text
        m_DataManagerSettings("enable_msmq") = chkEnableMessageQueue.Checked
        m_DataManagerSettings("msmq_loop_limit") = nudMSMQLoopLimit.Value
        m_DataManagerSettings("dm_enable_delete_activities_timer") = chkEnableDeleteDMActivities.Checked
        m_DataManagerSettings("msmq_name") = txtMessageQueueName.Text
        m_DataManagerSettings("software_event_retry_count") = nudSoftwareRetryCount.Value
        m_DataManagerSettings("retry_send_activities_count") = nudRetrySendActivitiesCount.Value
        m_DataManagerSettings("custom_sync_settings") = sCustomSyncSettings
        m_DataManagerSettings("send_xpe_record_updates") = chkSendXPERecords.Checked
        m_DataManagerSettings("send_xpe_visitor_updates_only") = chkSendVisitorsOnly.Checked

        If m_DataManagerSettings.ContainsKey("xpe_api_instance") Then
            ' Runs after all control values are written, so the saved table never holds the API
            ' client object.
            m_DataManagerSettings.Remove("xpe_api_instance") 'VERY IMPORTANT! Cannot send a class object via a settings object or file.
        End If
        ' Finds this manager's position by dm_guid. iIndex stays -1 when no entry matches; the
        ' list is then left unchanged, although the table is still returned and sent out by
        ' SaveData.
        Dim dt As List(Of Hashtable) = g_Settings.DataManagerSettingsList
        Dim iIndex As Integer = -1
        Dim i As Integer = 0

        For Each ht As Hashtable In dt
            If ht("dm_guid") = m_DataManagerSettings("dm_guid") Then
                iIndex = i
                Exit For
            End If
            i = i + 1
        Next

        Dim bIsUnique As Boolean = True
        ' An empty prefix counts as not unique, so the stored prefix is kept.
        If txtDMPrefix.Text = "" Then
            bIsUnique = False
        End If

        ' The prefix is checked against every other data manager, and a match shows a message and
        ' keeps the old prefix. The entry with this GUID is skipped, so an unchanged prefix does
        ' not collide with itself.
        For Each ht As Hashtable In g_Settings.DataManagerSettingsList
            If txtDMPrefix.Text = ht("id_prefix") And m_DMGuid <> CType(ht("dm_guid"), Guid) Then
                bIsUnique = False
                MsgBox("All prefixes must be unique.")
                Exit For
            End If
        Next

        ' Only a unique, changed prefix is applied. UpdateDataManagerPrefix gets the old stored
        ' prefix and the new one, and its bRet decides whether the new one is kept. Example:
        ' stored A, typed B, and no other manager uses B; bRet True gives id_prefix B, while bRet
        ' False keeps A.
        If bIsUnique And m_sDMPrefix <> txtDMPrefix.Text Then
            Dim sNewPrefix As String = txtDMPrefix.Text
            ' Task.Run moves the awaited call to a pool thread, and the UI thread blocks on Result
            ' until it finishes, so the async work never waits on the UI thread.
            bIsUnique = Task.Run(Function() cBaseDataManager.UpdateDataManagerPrefix(m_DataManagerSettings("id_prefix"), sNewPrefix, m_db, Nothing, Nothing, g_Settings.DataManagerSettingsList).GetAwaiter.GetResult).Result.bRet
        End If
        If bIsUnique = True Then
            m_DataManagerSettings("id_prefix") = txtDMPrefix.Text
        End If
        ' When no prefix was ever stored, the constructor's prefix is used. The text box is then
        ' reset to whichever prefix was kept, so the user sees the result of the checks.
        If m_DataManagerSettings("id_prefix") Is Nothing Then
            m_DataManagerSettings("id_prefix") = m_sDMPrefix
        End If
        txtDMPrefix.Text = m_DataManagerSettings("id_prefix")
        ' Replaces the list entry with the edited table, so the global list now holds the same
        ' Hashtable instance this form keeps editing.
        If iIndex >= 0 AndAlso iIndex < g_Settings.DataManagerSettingsList.Count Then
            dt(iIndex) = m_DataManagerSettings
        End If

        g_Settings.DataManagerSettingsList = dt

        Return m_DataManagerSettings
    End Function
    ''' <summary>
    ''' Settings are committed to the global list first, then the dirty flag is cleared, then the
    ''' saved table goes out with this GUID to the EnableOrUpdateDataManager handler.
    ''' </summary>
    Public Sub SaveData() Implements ISubSettingsForm.SaveData

        Dim ht As Hashtable = SaveDataManagerSettings()
        RaiseEvent SetRecordDirty(False)
        RaiseEvent EnableOrUpdateDataManager(m_DMGuid, ht)
    End Sub

    Public Function GetForm() As Form Implements ISubSettingsForm.GetForm
        Return Me
    End Function

    ''' <summary>
    ''' Builds a fresh plugin instance, gives it the current working settings and its own database
    ''' connection, and shows the plugin's dialog. On OK the plugin's settings replace the working
    ''' table and the record is marked dirty, to be committed by SaveData.
    ''' </summary>
    Private Sub btnSetupDatamanager_Click(sender As Object, e As EventArgs) Handles btnSetupDatamanager.Click
        Try
            If m_iDMType <> DATAMANAGER_TYPE.None AndAlso dmType IsNot Nothing Then
                iDM = CType(Activator.CreateInstance(dmType), IDataManager)
            End If
        Catch ex As Exception
            ' Errors are queued under this GUID, so the timer shows them in this form's live log.
            addLogToDictionary(GUID, New DataManagerLogQueueEvent(GUID, $"Error Creating Data Manager Instance for Setting Settings {vbCrLf}{Ralvaria.Utilities.modGeneral.GetExceptionText(ex, 25)}", LOG_TYPE.Error))
        End Try
        If iDM IsNot Nothing Then

            'call set settings
            Try
                iDM.SetSettings(m_DataManagerSettings, New cDb(g_sConn, cDb.GetDbConnNameType(g_iConnType)))
            Catch ex As Exception
                addLogToDictionary(GUID, New DataManagerLogQueueEvent(GUID, $"Failed to initiate DataManager. {ex.Message}", LOG_TYPE.Error))
                Exit Sub
            End Try
        Else
            ' Reached when the type is None, unknown, or instance creation threw.
            addLogToDictionary(GUID, New DataManagerLogQueueEvent(GUID, "Couldn't Create Data Manager Type:" & m_iDMType.ToString, LOG_TYPE.Error))
            Exit Sub
        End If

        If iDM.ShowSettingsForm = DialogResult.OK Then
            ' The whole working table is replaced. Keys that this form manages are still
            ' overwritten from the controls when SaveDataManagerSettings runs.
            m_DataManagerSettings = iDM.GetSettings
            RaiseEvent SetRecordDirty(True)
        End If
    End Sub

    Private Sub btnSetActivityUpdateFrequency_Click(sender As Object, e As EventArgs) Handles btnSetActivityUpdateFrequency.Click
        SetIntervalToTextBox(txtDMActivityUpdateFrequency)
    End Sub

    Private Sub btnSetOccupancyUpdateFrequency_Click(sender As Object, e As EventArgs) Handles btnSetOccupancyUpdateFrequency.Click
        SetIntervalToTextBox(txtDMOccupancyUpdateFrequency)
    End Sub

    Private Sub btnSetPartialSyncUpdateFrequency_Click(sender As Object, e As EventArgs) Handles btnSetPartialSyncUpdateFrequency.Click
        SetIntervalToTextBox(txtDMPartialSyncUpdateFrequency)
    End Sub

    Private Sub btnSetFullSyncUpdateFrequency_Click(sender As Object, e As EventArgs) Handles btnSetFullSyncUpdateFrequency.Click
        SetIntervalToTextBox(txtDMFullSyncUpdateFrequency)
    End Sub

    Private Sub btnSetCustomSyncUpdateFrequency_Click(sender As Object, e As EventArgs) Handles btnSetCustomSyncUpdateFrequency.Click
        SetIntervalToTextBox(txtDMCustomSyncUpdateFrequency)
    End Sub

    Private Sub btnClearActivityUpdateFrequency_Click(sender As Object, e As EventArgs) Handles btnClearActivityUpdateFrequency.Click
        txtDMActivityUpdateFrequency.Tag = ""
        txtDMActivityUpdateFrequency.Text = ""
    End Sub

    Private Sub btnClearOccupancyUpdateFrequency_Click(sender As Object, e As EventArgs) Handles btnClearOccupancyUpdateFrequency.Click
        txtDMOccupancyUpdateFrequency.Tag = ""
        txtDMOccupancyUpdateFrequency.Text = ""
    End Sub

    Private Sub btnClearPartialSyncUpdateFrequency_Click(sender As Object, e As EventArgs) Handles btnClearPartialSyncUpdateFrequency.Click
        txtDMPartialSyncUpdateFrequency.Tag = ""
        txtDMPartialSyncUpdateFrequency.Text = ""
    End Sub

    Private Sub btnClearFullSyncUpdateFrequency_Click(sender As Object, e As EventArgs) Handles btnClearFullSyncUpdateFrequency.Click
        txtDMFullSyncUpdateFrequency.Tag = ""
        txtDMFullSyncUpdateFrequency.Text = ""
    End Sub

    Private Sub btnClearCustomSyncUpdateFrequency_Click(sender As Object, e As EventArgs) Handles btnClearCustomSyncUpdateFrequency.Click
        txtDMCustomSyncUpdateFrequency.Tag = ""
        txtDMCustomSyncUpdateFrequency.Text = ""
    End Sub

    ''' <summary>
    ''' Opens the schedule dialog on the box's current raw interval. On OK, the interval left in
    ''' sInterval goes into Tag and its readable form into Text; Cancel leaves both unchanged. dtAny
    ''' is not read afterwards.
    ''' </summary>
    Private Sub SetIntervalToTextBox(ByRef txt As TextBox)
        Dim dtAny As Date
        Dim sInterval As String = CStr(txt.Tag)
        Dim frmInterval As New Ralvaria.ScheduleTimer.frmScheduledInterval
        If frmInterval.ShowScheduleTimerInterval(sInterval, dtAny) = DialogResult.OK Then
            txt.Tag = sInterval
            txt.Text = BuildReadableIntervalString(sInterval)
        End If
    End Sub

    ''' <summary>
    ''' Each sync-now button only forwards this GUID to a global sync routine. The button's spinner
    ''' is driven separately through SyncStatusChanged.
    ''' </summary>
    Private Sub btnActivitySyncNow_Click(sender As Object, e As EventArgs) Handles btnActivitySyncNow.Click
        XPE_DataManagerActivitySync(m_DMGuid)
    End Sub

    Private Sub btnOccupancySyncNow_Click(sender As Object, e As EventArgs) Handles btnOccupancySyncNow.Click
        XPE_DataManagerOccupancySync(m_DMGuid)
    End Sub

    Private Sub btnPartialSyncNow_Click(sender As Object, e As EventArgs) Handles btnPartialSyncNow.Click
        XPE_DataManagerPartialSync(m_DMGuid)
    End Sub

    Private Sub btnFullSyncNow_Click(sender As Object, e As EventArgs) Handles btnFullSyncNow.Click
        XPE_DataManagerFullSync(m_DMGuid)
    End Sub

    Private Sub btnCustomSyncNow_Click(sender As Object, e As EventArgs) Handles btnCustomSyncNow.Click
        XPE_DataManagerCustomSync(m_DMGuid)
    End Sub

    Private Sub btnSendXPressEntryActivitiesNow_Click(sender As Object, e As EventArgs) Handles btnSendXPressEntryActivitiesNow.Click
        XPE_DataManagerSendActivitiesIfAvailable(m_DMGuid)
    End Sub

    ''' <summary>
    ''' Builds a parenthesised, comma-separated list of integer IDs for an IN clause, so rows with
    ''' ids 3 and 7 give (3,7). Each value must convert to Integer, and an empty table gives ().
    ''' </summary>
    Public Shared Function makeIdListForSQLFromDataRow(dt As DataTable, Optional sID As String = "id") As String
        Dim s As String = "("
        Dim Val As Integer
        Dim trimChars() As Char = {","c}
        For Each r As DataRow In dt.Rows
            Val = r(sID)
            s &= Val & ","
        Next
        s = s.TrimEnd(trimChars) & ")"
        Return s
    End Function
    ''' <summary>
    ''' A negative count is logged as a failed delete. Zero or more is logged as cleared: 12 rows in
    ''' zones gives "ZONES 12 records CLEARED". Both messages go to the application log and to this
    ''' GUID's data manager log.
    ''' </summary>
    Public Shared Sub PrintTableOperationResults(iCnt As Integer, thisGUID As Guid, sTable As String, sExtraInfo As String)
        If iCnt < 0 Then
            AddToAppSpecificDatabaseLog("Error Deleting: " & sTable & " : " & sExtraInfo, LOG_TYPE.Error, LOG_SOURCE.SYSTEM)
            DataManagerLoggedEventFromService(thisGUID, "Error Deleting: " & sTable & " : " & sExtraInfo, LOG_TYPE.Error)
        Else
            Dim sClearMsg As String = sTable.ToUpper & " " & iCnt & " records CLEARED"
            AddToAppSpecificDatabaseLog(sClearMsg, LOG_TYPE.ACTIONS, LOG_SOURCE.SYSTEM)
            DataManagerLoggedEventFromService(thisGUID, sClearMsg, LOG_TYPE.ACTIONS)
        End If


    End Sub
    ''' <summary>
    ''' Removes this manager's table states, then deletes every row with a non-empty external_id in
    ''' each table named by LISTS. The row filter is on external_id alone, not on the GUID, so
    ''' imported rows are removed whichever manager wrote them.
    ''' </summary>
    Public Shared Sub ClearExternalData(dmGUID As Guid, sPrefix As String)
        'first remove the datamanager table states
        Dim db As New cDb(g_sConn, cDb.GetDbConnNameType(g_iConnType))
        Dim trimChars() As Char = {","c} 'for trimming the final , in the sql list
        db.ExecuteNonQuery("DELETE FROM datamanager_table_states where dm_guid='" & dmGUID.ToString & "'")
        ' Enum member names double as table names. ALL is skipped and ACTIVITIES is redirected to
        ' badge_activities.
        For Each t As LISTS In [Enum].GetValues(GetType(LISTS))
            Dim sTable As String = t.ToString
            Dim sSQL, sSQLSelect, sExtraInfo As String
            sExtraInfo = ""
            ' Built before the ACTIVITIES rename, but only the Zones and Readers branches use it,
            ' and their names are unchanged.
            sSQLSelect = "SELECT id FROM " & sTable & " WHERE external_id Is Not NULL AND external_id <> ''"
            If t = LISTS.ACTIVITIES Then
                sTable = "badge_activities"
            ElseIf t = LISTS.ALL Then
                Continue For
            ElseIf t = LISTS.Zones Then
                ' Muster links to these zones are deleted before the zones themselves, because
                ' once the zone rows are gone their IDs can no longer be selected.
                Dim dtZones As DataTable = db.GetDataTableBySQL(sSQLSelect, , , sExtraInfo)
                If dtZones IsNot Nothing AndAlso dtZones.Rows.Count > 0 Then
                    Dim sIDList As String = makeIdListForSQLFromDataRow(dtZones)
                    Dim sql As String = "DELETE FROM muster_sites_monitored_zones WHERE zone_id in" & sIDList
                    Dim iCnt As Integer = db.ExecuteNonQuery(sql, sExtraInfo)
                    PrintTableOperationResults(iCnt, dmGUID, "muster_sites_monitored_zones", sExtraInfo)

                    sql = "DELETE FROM muster_sites_muster_to_zones WHERE zone_id in" & sIDList
                    iCnt = db.ExecuteNonQuery(sql, sExtraInfo)
                    PrintTableOperationResults(iCnt, dmGUID, "muster_sites_muster_to_zones", sExtraInfo)
                End If
            ElseIf t = LISTS.Readers Then
                Dim readerIds As HashSet(Of String)
                ' Same ordering for readers: muster links go first, then the reader rows at the
                ' end of the loop body.
                Dim dtReaders As DataTable = db.GetDataTableBySQL(sSQLSelect, , , sExtraInfo)
                If dtReaders IsNot Nothing AndAlso dtReaders.Rows.Count > 0 Then
                    readerIds = New HashSet(Of String)
                    Dim sIDList As String = makeIdListForSQLFromDataRow(dtReaders)
                    Dim sql As String = "DELETE FROM muster_sites_readers WHERE reader_id in" & sIDList
                    Dim iCnt As Integer = db.ExecuteNonQuery(sql, sExtraInfo)
                    PrintTableOperationResults(iCnt, dmGUID, "muster_sites_readers", sExtraInfo)
                End If
            End If
            ' Main delete for the table. It runs for every member except ALL, including Zones and
            ' Readers after their links are cleared.
            sSQL = "DELETE FROM " & sTable & " WHERE external_id Is Not NULL AND external_id <> ''"
            Dim iRet As Integer = db.ExecuteNonQuery(sSQL, sExtraInfo)
            PrintTableOperationResults(iRet, dmGUID, sTable, sExtraInfo)
        Next
    End Sub
    Private Sub btnClearExternalData_Click(sender As Object, e As EventArgs) Handles btnClearExternalData.Click
        If MsgBox("This will clear all external data from XPressEntry.  Are you sure?!", MsgBoxStyle.YesNo, "Confirm") = MsgBoxResult.Yes Then
            ClearExternalData(m_DMGuid, txtDMPrefix.Text)
        End If
    End Sub

    Public Delegate Sub DisplayDataManagerLoggedEventDelegate(lstDicEvents As List(Of DataManagerLogQueueEvent))
    ''' <summary>
    ''' Appends a batch of log events to the rich text box. When called from another thread it
    ''' marshals itself to the UI thread with a blocking Invoke.
    ''' </summary>
    Public Sub DisplayDataManagerLoggedEvent(lstDicEvents As List(Of DataManagerLogQueueEvent))
        If m_bPaused = True Then Exit Sub
        If Me.InvokeRequired Then
            Dim d As New DisplayDataManagerLoggedEventDelegate(AddressOf DisplayDataManagerLoggedEvent)
            Me.Invoke(d, New Object() {lstDicEvents})
        Else
            ' Past 5,000,000 characters the whole box is replaced by a marker line, so the control
            ' cannot grow without bound.
            If txtDataManagerLiveLog.Text.Length > 5000000 Then
                txtDataManagerLiveLog.Text = "Log Cleared"
            End If
            For Each evt In lstDicEvents
                Dim lvl As LOG_TYPE
                Dim sLog As String

                ' Events with an empty GUID count as global and show on every form; any other
                ' event shows only on the form with the matching GUID.
                If evt.DMGuid.Equals(Guid.Empty) OrElse evt.DMGuid = m_DMGuid Then
                    lvl = evt.Lvl
                    ' Each line is inserted at the start with its own colour, so newer lines
                    ' appear on top: a batch of A then B leaves B above A.
                    txtDataManagerLiveLog.Select(0, 0)
                    If lvl = LOG_TYPE.Error Then
                        txtDataManagerLiveLog.SelectionColor = Color.Red
                    ElseIf lvl = LOG_TYPE.Warning Then
                        txtDataManagerLiveLog.SelectionColor = Color.Orange
                    ElseIf lvl = LOG_TYPE.VERBOSE Then
                        txtDataManagerLiveLog.SelectionColor = Color.DarkGreen
                    ElseIf lvl = LOG_TYPE.DEBUG Then
                        txtDataManagerLiveLog.SelectionColor = Color.DarkBlue
                    Else
                        txtDataManagerLiveLog.SelectionColor = Color.Black
                    End If
                    sLog = evt.ToString()
                    txtDataManagerLiveLog.SelectedText = sLog & vbCrLf

                End If
            Next
            txtDataManagerLiveLog.Update()
        End If

    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        OpenFileDialog1.FileName = "DataManagerTraceLog.log"
        OpenFileDialog1.Filter = "Log Files (*.log)|*.log| All files (*.*)|*.*"
        OpenFileDialog1.CheckFileExists = False
        OpenFileDialog1.InitialDirectory = g_sPathData
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            If OpenFileDialog1.FileName <> "" Then
                txtTraceFileName.Text = OpenFileDialog1.FileName
            End If
        End If
    End Sub

    Private Sub btnPauseLog_Click(sender As Object, e As EventArgs) Handles btnPauseLog.Click
        m_bPaused = Not m_bPaused
        btnPauseLog.Text = IIf(m_bPaused, "Unpause", "Pause")
    End Sub
    ''' <summary>
    ''' Adds the event to this GUID's queue and creates the queue on first use. The timer tick is
    ''' the consumer.
    ''' </summary>
    Private Sub addLogToDictionary(dmGuid As Guid, evt As DataManagerLogQueueEvent)
        g_dicDMLogQueue.GetOrAdd(dmGuid, Function(k) New Concurrent.ConcurrentQueue(Of DataManagerLogQueueEvent)()).Enqueue(evt)

    End Sub

    ''' <summary>
    ''' Drains this GUID's queue into one list and shows it in a single call. count starts as a
    ''' snapshot, and when it reaches zero Count is read again, so events added during draining are
    ''' taken in the same tick. A failed TryDequeue sleeps 10 ms and retries without lowering count.
    ''' </summary>
    Private Sub tmrShowDataManagerEvents_Tick(sender As Object, e As EventArgs) Handles tmrShowDataManagerEvents.Tick


        Dim count As Integer = 0
        Dim cBackgroundDictionary As Concurrent.ConcurrentQueue(Of DataManagerLogQueueEvent) = Nothing
        cBackgroundDictionary = g_dicDMLogQueue.GetOrAdd(m_DMGuid, Function(k) New Concurrent.ConcurrentQueue(Of DataManagerLogQueueEvent)())
        count = cBackgroundDictionary.Count

        If count > 0 Then
            Dim lstLogEvents As New List(Of DataManagerLogQueueEvent)
            While count > 0
                Dim bdle As DataManagerLogQueueEvent = Nothing
                If Not cBackgroundDictionary.TryDequeue(bdle) Then
                    Threading.Thread.Sleep(10)
                Else
                    lstLogEvents.Add(bdle)
                    count -= 1
                    If count = 0 Then
                        count = cBackgroundDictionary.Count
                    End If
                End If

            End While

            If lstLogEvents.Count > 0 Then
                DisplayDataManagerLoggedEvent(lstLogEvents)
            End If
        End If

    End Sub

    ''' <summary>
    ''' One handler for all the listed controls. The m_bFillingFields flag set by LoadData keeps it
    ''' quiet while fields are filled.
    ''' </summary>
    Private Sub SettingsChanged(sender As Object, e As EventArgs) Handles chkEnableDataManager.CheckedChanged, txtDMPartialSyncUpdateFrequency.TextChanged, txtDMFullSyncUpdateFrequency.TextChanged, txtDMActivityUpdateFrequency.TextChanged, chkSyncDMActivities.CheckedChanged, chkSyncXPEActivities.CheckedChanged, txtTraceFileName.TextChanged, chkDataManagerWatchTables.CheckedChanged, txtDMOccupancyUpdateFrequency.TextChanged, chkPullDataManagerOccupancy.CheckedChanged, chkNoSynchronousSyncs.CheckedChanged, cboDefaultUserProfile.SelectedIndexChanged, txtDMPrefix.TextChanged, txtDMCustomSyncUpdateFrequency.TextChanged, cboDefaultOutsideArea.SelectedIndexChanged, chkSendXPERecords.CheckedChanged, chkSendVisitorsOnly.CheckedChanged, chkEnableDeleteDMActivities.CheckStateChanged, cboDeleteExternalActivityTimeFrame.SelectedIndexChanged, chkSendLiveActivities.CheckedChanged
        If m_bFillingFields Then Exit Sub
        RaiseEvent SetRecordDirty(True)
    End Sub

    ''' <summary>
    ''' "Visitors only" depends on sending records, so unchecking record sending also clears and
    ''' disables it. This runs alongside SettingsChanged for the same event.
    ''' </summary>
    Private Sub chkSendXPERecords_CheckedChanged(sender As Object, e As EventArgs) Handles chkSendXPERecords.CheckedChanged
        If Not chkSendXPERecords.Checked Then
            chkSendVisitorsOnly.Checked = False
        End If
        chkSendVisitorsOnly.Enabled = chkSendXPERecords.Checked
    End Sub
    ''' <summary>
    ''' Enables or shows controls according to the plugin's feature table. A missing feature key
    ''' keeps its default: most capabilities on; custom sync, live activities and the record-sending
    ''' panel off. A Nothing table applies all defaults.
    ''' </summary>
    Private Sub SetDataManagerFeatures(ht As Hashtable)
        Dim bCustomSyncEnabled As Boolean = True
        Dim bFullSyncEnabled As Boolean = True
        Dim bPartialSyncenabled As Boolean = True
        Dim bWatchTables As Boolean = True
        Dim boccupancyEnabled As Boolean = True
        Dim bActivitySyncEnabled As Boolean = True
        Dim bSendXPEActivitiesEnabled As Boolean = True
        Dim bsendXPERecoredsEnabled As Boolean = True
        Dim bsendXPERecordsEnableChange As Boolean = False
        Dim bSupportsCustomSync As Boolean = False
        Dim bSupportsLiveActivities As Boolean = False
        If ht IsNot Nothing Then
            If ht.ContainsKey(DM_FEATURES.SEND_ACTIVITIES_TO_DM) Then
                bSendXPEActivitiesEnabled = CBool(ht(DM_FEATURES.SEND_ACTIVITIES_TO_DM))
            End If
            If ht.ContainsKey(DM_FEATURES.SOFTWARE_EVENTS) Then
                bWatchTables = CBool(ht(DM_FEATURES.SOFTWARE_EVENTS))
            End If
            If ht.ContainsKey(DM_FEATURES.DATABASE_QUEUE) Then
                bCustomSyncEnabled = CBool(ht(DM_FEATURES.DATABASE_QUEUE))
            End If
            ' SEND_XPE_RECORDS feeds two flags. This one gates the message queue and event panels
            ' and defaults to True; the later one shows the sending panel and defaults to False.
            If ht.ContainsKey(DM_FEATURES.SEND_XPE_RECORDS) Then
                bsendXPERecoredsEnabled = CBool(ht(DM_FEATURES.SEND_XPE_RECORDS))
            End If
            If ht.ContainsKey(DM_FEATURES.ACTIVITY_SYNC) Then
                bActivitySyncEnabled = CBool(ht(DM_FEATURES.ACTIVITY_SYNC))
            End If
            If ht.ContainsKey(DM_FEATURES.OCCUPANCY_SYNC) Then
                boccupancyEnabled = CBool(ht(DM_FEATURES.OCCUPANCY_SYNC))
            End If
            If ht.ContainsKey(DM_FEATURES.PARTIAL_SYNC) Then
                bPartialSyncenabled = CBool(ht(DM_FEATURES.PARTIAL_SYNC))
            End If
            If ht.ContainsKey(DM_FEATURES.FULL_SYNC) Then
                bFullSyncEnabled = CBool(ht(DM_FEATURES.FULL_SYNC))
            End If
            If ht.ContainsKey(DM_FEATURES.CUSTOM_SYNC) Then
                bSupportsCustomSync = CBool(ht(DM_FEATURES.CUSTOM_SYNC))
            End If
            If ht.ContainsKey(DM_FEATURES.SEND_XPE_RECORDS) Then
                bsendXPERecordsEnableChange = CBool(ht(DM_FEATURES.SEND_XPE_RECORDS))
            End If
            If ht.ContainsKey(DM_FEATURES.SEND_LIVE_ACTIVITIES) Then
                bSupportsLiveActivities = CBool(ht(DM_FEATURES.SEND_LIVE_ACTIVITIES))
            End If
        End If
        chkSyncXPEActivities.Enabled = bSendXPEActivitiesEnabled
        chkSendLiveActivities.Enabled = bSupportsLiveActivities
        btnSendXPressEntryActivitiesNow.Enabled = bSendXPEActivitiesEnabled
        chkDataManagerWatchTables.Enabled = bWatchTables
        ' Example: SOFTWARE_EVENTS True, DATABASE_QUEUE False and SEND_XPE_RECORDS False disable
        ' the queue checkbox. Because False Or False is False, both software event panels are
        ' disabled too.
        chkEnableMessageQueue.Enabled = bWatchTables AndAlso bsendXPERecoredsEnabled
        pnlSoftwareEventLimit.Enabled = bWatchTables AndAlso (bCustomSyncEnabled Or bsendXPERecoredsEnabled)
        pnlSoftwareRetry.Enabled = bWatchTables AndAlso (bCustomSyncEnabled Or bsendXPERecoredsEnabled)
        chkSyncDMActivities.Enabled = bActivitySyncEnabled
        lblDownloadActivityUpdate.Enabled = bActivitySyncEnabled
        txtDMActivityUpdateFrequency.Enabled = bActivitySyncEnabled
        btnSetActivityUpdateFrequency.Enabled = bActivitySyncEnabled
        btnClearActivityUpdateFrequency.Enabled = bActivitySyncEnabled
        btnActivitySyncNow.Enabled = bActivitySyncEnabled
        chkPullDataManagerOccupancy.Enabled = boccupancyEnabled
        lblOccupancySyncUpdate.Enabled = boccupancyEnabled
        txtDMOccupancyUpdateFrequency.Enabled = boccupancyEnabled
        btnSetOccupancyUpdateFrequency.Enabled = boccupancyEnabled
        btnClearOccupancyUpdateFrequency.Enabled = boccupancyEnabled
        btnOccupancySyncNow.Enabled = boccupancyEnabled

        lblPartialSyncUpdate.Enabled = bPartialSyncenabled
        txtDMPartialSyncUpdateFrequency.Enabled = bPartialSyncenabled
        btnSetPartialSyncUpdateFrequency.Enabled = bPartialSyncenabled
        btnClearPartialSyncUpdateFrequency.Enabled = bPartialSyncenabled
        btnPartialSyncNow.Enabled = bPartialSyncenabled

        lblFullSyncUpdate.Enabled = bFullSyncEnabled
        txtDMFullSyncUpdateFrequency.Enabled = bFullSyncEnabled
        btnSetFullSyncUpdateFrequency.Enabled = bFullSyncEnabled
        btnClearFullSyncUpdateFrequency.Enabled = bFullSyncEnabled
        btnFullSyncNow.Enabled = bFullSyncEnabled

        pnlSendingRecords.Visible = bsendXPERecordsEnableChange
        chkSendVisitorsOnly.Visible = False 'no longer displaying this option

        'The custom sync will just be available from the data manager
        lblCustomSyncUpdate.Visible = bSupportsCustomSync
        txtDMCustomSyncUpdateFrequency.Visible = bSupportsCustomSync
        btnSetCustomSyncUpdateFrequency.Visible = bSupportsCustomSync
        btnClearCustomSyncUpdateFrequency.Visible = bSupportsCustomSync
        btnCustomSyncNow.Visible = bSupportsCustomSync
    End Sub

    ''' <summary>
    ''' Reloads the custom sync text from the working settings first, because the plugin dialog may
    ''' have replaced that table. On OK the result is stored in both places and the record is marked
    ''' dirty.
    ''' </summary>
    Private Sub EditCustomSyncToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EditCustomSyncToolStripMenuItem.Click
        If m_DataManagerSettings.ContainsKey("custom_sync_settings") Then
            sCustomSyncSettings = CStr(m_DataManagerSettings("custom_sync_settings"))
        End If
        Dim detailsForm As New frmDMCustomSync(sCustomSyncSettings)
        If detailsForm.ShowDialog = DialogResult.OK Then
            m_DataManagerSettings("custom_sync_settings") = detailsForm.GetResult
            sCustomSyncSettings = CStr(m_DataManagerSettings("custom_sync_settings"))
            RaiseEvent SetRecordDirty(True)
        End If
    End Sub
    Private Delegate Sub SyncStatusChangedDelegate(ByVal st As SyncType, ByVal bRunning As Boolean, ByVal bupdate As Boolean)
    ''' <summary>
    ''' Shows or clears a spinner on the button for the given sync type. From another thread it
    ''' posts itself with BeginInvoke, so the caller is not blocked. Sync types without a button
    ''' here are ignored.
    ''' </summary>
    Public Sub SyncStatusChanged(ByVal st As SyncType, ByVal bRunning As Boolean, ByVal bupdate As Boolean)
        If Me.InvokeRequired Then
            Dim d As New SyncStatusChangedDelegate(AddressOf SyncStatusChanged)
            Me.BeginInvoke(d, New Object() {st, bRunning, bupdate})
        Else
            Dim btnUpdate As Button = Nothing
            Select Case st
                Case SyncType.FullSync
                    btnUpdate = btnFullSyncNow
                Case SyncType.Custom
                    btnUpdate = btnCustomSyncNow
                Case SyncType.OccupancySync
                    btnUpdate = btnOccupancySyncNow
                Case SyncType.PartialDataSync
                    btnUpdate = btnPartialSyncNow
                Case SyncType.DMActivitySync
                    btnUpdate = btnActivitySyncNow
                Case SyncType.XPEActivitySync
                    btnUpdate = btnSendXPressEntryActivitiesNow
            End Select
            If btnUpdate IsNot Nothing Then
                If bRunning Then
                    btnUpdate.Image = My.Resources.spinner
                Else
                    btnUpdate.Image = Nothing
                End If
                ' Forces an immediate repaint, so the spinner change shows without waiting for the
                ' message loop.
                btnUpdate.Update()
                btnUpdate.Refresh()
                btnUpdate.Invalidate()
            End If
        End If
    End Sub
    Public Shared Sub ClearExternalBadgeActivities()
    End Sub


    Private Sub btnClearExternalBadgeActivity_Click(sender As Object, e As EventArgs) Handles btnClearExternalBadgeActivity.Click
        ' Asks for confirmation before starting the purge through the shared API client.
        If MsgBox("This will clear all external badge activities from the interval specified from XPressEntry.  Are you sure?!", MsgBoxStyle.YesNo, "Confirm") = MsgBoxResult.Yes Then
            Try
                ' The purge runs only when the API client exists. Any exception is logged and
                ' shown, so the panel stays usable.
                If g_cXPEAPIServiceClient IsNot Nothing Then
                    g_cXPEAPIServiceClient.RunActivityAndLogPurge(-1, -1)
                End If
            Catch ex As Exception
                addLogToDictionary(GUID, New DataManagerLogQueueEvent(GUID, $"Failed to clear external badge activities. {ex.Message}", LOG_TYPE.Error))
                MsgBox("Failed to clear external badge activities: " & ex.Message)
            End Try
        End If
    End Sub
End Class
