' Loads the plugin's settings from a hashtable into member fields, reports connection status, and
' pushes pending activity attachments out. SetSettings calls the base class first, then reads each
' key, falling back to a default when the key is absent. It then keeps the whole table, makes sure
' the LNL_UpdatedUsers tracking table exists, and refreshes user-defined fields. GetStatus only
' forwards to TestConnect. SendAttachmentsToDM reads unprocessed attachments from the local
' database, uploads them one by one, and marks each row processed after a successful upload.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Data.SqlClient

Imports Newtonsoft.Json
Imports System.Runtime.Serialization.Formatters.Binary
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports OnGuardDataManagerPlugin.OnGuardRestAPI
Imports System.Data.OleDb

Partial Public Class OnGuardDataManager
    Inherits cBaseDataManager

#Region "Variables"
#End Region

#Region "DM Interface"
#Region "Support"
    ''' <summary>
    ''' The base implementation runs first, so the fields it sets are in place before the
    ''' plugin-specific keys are read. No Try block wraps this method. A CBool or CInt conversion
    ''' that fails on a badly formed value throws out of SetSettings, and every setting after it is
    ''' left unassigned.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)

        ' remote_name and namespace have no Else branch. When either key is missing, the field
        ' keeps the value it already held instead of being reset.
        If ht.Contains("remote_name") Then m_sRemoteName = CStr(ht("remote_name"))
        If ht.Contains("namespace") Then m_sJustNamespace = CStr(ht("namespace"))
        ' use_login falls back to False. The user key below has no default, so a login name from
        ' an earlier call survives when the key is absent.
        If ht.Contains("use_login") Then
            m_bWMIUseLogin = CBool(ht("use_login"))
        Else
            m_bWMIUseLogin = False
        End If

        If ht.Contains("user") Then m_sWMILogin = CStr(ht("user"))
        ' The port is stored as a string and falls back to "8080" when the key is missing.
        If ht.Contains("open_access_port") Then m_sOpenAccessPort = CStr(ht("open_access_port")) Else m_sOpenAccessPort = "8080"


        ' The data-protection flag must be read before the password line, because
        ' LoadPasswordField receives it to decide how to treat the stored password text.
        Dim bDataEnabled As Boolean = False
        ' Grab the enable data protection flag
        If ht.ContainsKey("enable_data_protect") Then bDataEnabled = CBool(ht("enable_data_protect"))

        ' A missing password key yields an empty password rather than keeping an earlier one.
        If ht.ContainsKey("password") Then m_sWMIPassword = LoadPasswordField(bDataEnabled, CStr(ht("password")), Me) Else m_sWMIPassword = ""

        If ht.Contains("companies_list") Then m_sCompanyMapping = CStr(ht("companies_list")) Else m_sCompanyMapping = ""
        If ht.Contains("companies_reference") Then m_sCompanyReference = CStr(ht("companies_reference")) Else m_sCompanyReference = ""
        ' Several switches here default to True when absent. These include software events and,
        ' further down, hazard safe areas, occupancies, activities and the phone, email and
        ' employee-number syncs. Leaving one of these keys out turns that feature on.
        If ht.Contains("software_events") Then m_bUseSoftwareEvents = CBool(ht("software_events")) Else m_bUseSoftwareEvents = True
        If ht.Contains("large_user_table") Then m_bLargeUserData = CBool(ht("large_user_table")) Else m_bLargeUserData = False
        ' The large-data settings fall back to a step size of 20000 and a failure count of 3. CInt
        ' rounds a fractional string, so "2.5" becomes 2.
        If ht.Contains("large_data_step_size") Then m_LargeDataStepSize = CInt(ht("large_data_step_size")) Else m_LargeDataStepSize = 20000
        If ht.Contains("large_data_failure_count") Then m_LargeDataFailureCount = CInt(ht("large_data_failure_count")) Else m_LargeDataFailureCount = 3

        If ht.Contains("upload_attachments") Then
            m_bUploadAttachments = CBool(ht("upload_attachments"))
        Else
            m_bUploadAttachments = False
        End If

        ' The occupancy segments arrive as a comma-separated string of integers. For example,
        ' "3,,7,x" becomes [3, 7]. When the key is missing, the list is empty rather than Nothing,
        ' so later code can loop over it without a null check.
        If ht.Contains("occupancy_segments") Then
            m_lstOccupancySegments = ParseLstOfIntegers(CStr(ht("occupancy_segments")))
        Else
            m_lstOccupancySegments = New List(Of Integer)
        End If
        If ht.Contains("exclude_badge_types") Then m_bExcludeSelectedBadgeTypes = CBool(ht("exclude_badge_types")) Else m_bExcludeSelectedBadgeTypes = False
        ' The badge type filter uses the same integer-list parsing. exclude_badge_types decides
        ' whether these IDs are kept or left out. Both default to empty or False.
        If ht.Contains("badge_types_filter") Then m_lstBadgeTypeFilter = ParseLstOfIntegers(CStr(ht("badge_types_filter"))) Else m_lstBadgeTypeFilter = New List(Of Integer)
        If ht.Contains("only_cardholders_with_badges") Then m_bOnlyCardholdersWithBadges = CBool(ht("only_cardholders_with_badges")) Else m_bOnlyCardholdersWithBadges = False

        If ht.Contains("onguard_hazard_safe_areas") Then
            m_bUseOnGuardHazardSafeAreas = CBool(ht("onguard_hazard_safe_areas"))
        Else
            m_bUseOnGuardHazardSafeAreas = True
        End If

        If ht.ContainsKey("get_occupancies") Then m_bOnGuardOccupancies = (CBool(ht("get_occupancies"))) Else m_bOnGuardOccupancies = True

        If ht.ContainsKey("ignore_empty_area") Then m_bOnguardIgnoreEmptyArea = (CBool(ht("ignore_empty_area"))) Else m_bOnguardIgnoreEmptyArea = True

        If ht.ContainsKey("sync_user_phone_no") Then m_bOnguardSyncPhoneNo = (CBool(ht("sync_user_phone_no"))) Else m_bOnguardSyncPhoneNo = True
        If ht.ContainsKey("sync_user_email") Then m_bOnguardSyncEmail = (CBool(ht("sync_user_email"))) Else m_bOnguardSyncEmail = True
        If ht.ContainsKey("sync_employee_id") Then m_bOnguardSyncEmployeeNo = (CBool(ht("sync_employee_id"))) Else m_bOnguardSyncEmployeeNo = True

        If ht.ContainsKey("get_activities") Then m_bOnGuardActivities = (CBool(ht("get_activities"))) Else m_bOnGuardActivities = True

        If ht.ContainsKey("send_visitors") Then m_bSendXPEVisitors = CBool(ht("send_visitors")) Else m_bSendXPEVisitors = False
        If ht.ContainsKey("watch_list_field") Then m_sWatchListField = CStr(ht("watch_list_field")) Else m_sWatchListField = ""
        If ht.ContainsKey("watch_list_table") Then m_sWatchListTable = CStr(ht("watch_list_table")) Else m_sWatchListTable = ""

        If ht.ContainsKey("visit_host_id") Then m_sVisitHostID = CStr(ht("visit_host_id")) Else m_sVisitHostID = ""
        If ht.ContainsKey("cardholder_segment") Then m_bCardholderSegment = CBool(ht("cardholder_segment")) Else m_bCardholderSegment = False
        If ht.ContainsKey("visitor_segment") Then m_bVisitorSegment = CBool(ht("visitor_segment")) Else m_bVisitorSegment = False
        If ht.ContainsKey("accesslevel_segment") Then m_bAccessLevelSegment = CBool(ht("accesslevel_segment")) Else m_bAccessLevelSegment = False
        If ht.ContainsKey("reader_segment") Then m_bReaderSegment = CBool(ht("reader_segment")) Else m_bReaderSegment = False

        If ht.ContainsKey("visitor_company_field") Then m_sVisitCompanyField = CStr(ht("visitor_company_field")) Else m_sVisitCompanyField = ""
        If ht.ContainsKey("send_login_activities") Then m_bLoginActivitiesToDM = CBool(ht("send_login_activities")) Else m_bLoginActivitiesToDM = False

        If ht.ContainsKey("dataconduit_source_name") Then m_sDataConduITSourceName = CStr(ht("dataconduit_source_name")) Else m_sDataConduITSourceName = ""
        If ht.ContainsKey("dataconduit_door_prefix") Then m_sDataConduITDoorPrefix = CStr(ht("dataconduit_door_prefix")) Else m_sDataConduITDoorPrefix = ""


        If ht.ContainsKey("alarm_logical_source_name") Then m_sAlarmLogicalSourceName = CStr(ht("alarm_logical_source_name")) Else m_sAlarmLogicalSourceName = ""
        If ht.ContainsKey("alarm_logical_device_reader_prefix") Then m_sAlarmLogicalDeviceReaderPrefix = CStr(ht("alarm_logical_device_reader_prefix")) Else m_sAlarmLogicalDeviceReaderPrefix = ""


        If ht.ContainsKey("new_pictures_function") Then m_bUseNewPicturesFunction = CBool(ht("new_pictures_function")) Else m_bUseNewPicturesFunction = False

        If ht.ContainsKey("visitor_id_field") Then m_sVisitorIDField = CStr(ht("visitor_id_field")) Else m_sVisitorIDField = ""
        If ht.ContainsKey("badge_and_person_software_events") Then m_bBadgeAndPersonSoftwareEvents = CBool(ht("badge_and_person_software_events")) Else m_bBadgeAndPersonSoftwareEvents = True
        If ht.ContainsKey("activity_software_events") Then m_bActivitySoftwareEvents = CBool(ht("activity_software_events")) Else m_bActivitySoftwareEvents = True

        ' The download activity timer defaults to 16, and async_event_handling defaults to True.
        If ht.ContainsKey("download_activity_timer") Then m_iDownloadAcitivtyTimer = CInt(ht("download_activity_timer")) Else m_iDownloadAcitivtyTimer = 16
        If ht.ContainsKey("ignore_last_dm_sync_hours") Then m_bIngoreDMLastHours = CBool(ht("ignore_last_dm_sync_hours")) Else m_bIngoreDMLastHours = False
        If ht.ContainsKey("async_event_handling") Then m_bAsyncTableWatcher = CBool(ht("async_event_handling")) Else m_bAsyncTableWatcher = True

        If ht.ContainsKey("badge_deactivation") Then m_bBadgeDeactivation = CBool(ht("badge_deactivation")) Else m_bBadgeDeactivation = True

        If ht.ContainsKey("cardholders_no_visitors") Then m_bCardholdersNoVisitors = CBool(ht("cardholders_no_visitors")) Else m_bCardholdersNoVisitors = False

        ' The software-event cleanup interval defaults to 14. Deleting software events after
        ' processing defaults to True.
        If ht.ContainsKey("days_between_software_event_cleanup") Then m_iDaysBetweenSoftwareEventCleanup = CInt(ht("days_between_software_event_cleanup")) Else m_iDaysBetweenSoftwareEventCleanup = 14
        If ht.ContainsKey("delete_software_events_upon_processing") Then m_bDeleteSoftwareEvents = CBool(ht("delete_software_events_upon_processing")) Else m_bDeleteSoftwareEvents = True

        If ht.ContainsKey("open_access_directory_id") Then m_sDirectoryID = CStr(ht("open_access_directory_id")) Else m_sDirectoryID = ""
        If ht.ContainsKey("open_access_login") Then m_bUseOpenAccess = CBool(ht("open_access_login")) Else m_bUseOpenAccess = False
        ' With no explicit setting, the thread count is 1, and the page and picture query sizes
        ' are both 100.
        If ht.ContainsKey("thread_count") Then m_iThreadCount = CInt(ht("thread_count")) Else m_iThreadCount = 1
        If ht.ContainsKey("page_size") Then m_iPageSize = CInt(ht("page_size")) Else m_iPageSize = 100
        If ht.ContainsKey("picture_query_size") Then m_iPictureQuerySize = CInt(ht("picture_query_size")) Else m_iPictureQuerySize = 100
        If ht.ContainsKey("sync_fingerprints_from_onguard") Then m_bsync_fingerprints_from_onguard = CBool(ht("sync_fingerprints_from_onguard")) Else m_bsync_fingerprints_from_onguard = False
        If ht.ContainsKey("fingerprint_type_ids") Then m_sfingerprint_type_ids = CStr(ht("fingerprint_type_ids")) Else m_sfingerprint_type_ids = ""
        If ht.ContainsKey("dont_send_access_grant_or_deny") Then m_bDontSendAccessGrantOrDeny = CBool(ht("dont_send_access_grant_or_deny")) Else m_bDontSendAccessGrantOrDeny = False

        ' This is only for the open access API plugin
        If ht.ContainsKey("last_subscription_id") Then m_sSubscriptionID = CStr(ht("last_subscription_id")) Else m_sSubscriptionID = ""
        If ht.ContainsKey("enable_occupancy_debug") Then m_bEnableOccupancyDebug = CBool(ht("enable_occupancy_debug")) Else m_bEnableOccupancyDebug = False
        ' customFields replaces the stored user-field table only when the value really is a
        ' Hashtable. Any other value, or a missing key, leaves the previous table untouched.
        If ht.Contains("customFields") AndAlso TypeOf (ht("customFields")) Is Hashtable Then
            m_CustomUserFields = CType(ht("customFields"), Hashtable)
        End If

        If ht.Contains("customFieldsMappingEnabled") Then
            Dim sMappings As String = CStr(ht("customFieldsMappingEnabled"))
            ' The mapping list is split on commas without trimming, so "a, b" stores "a" and " b".
            ' Duplicate names collapse into one entry, because the result is a HashSet. An empty
            ' string leaves the existing set unchanged.
            If sMappings <> "" Then m_lstCustomFieldMappingEnabled = New HashSet(Of String)(sMappings.Split(","c))
        End If

        ' customBadgeFields follows the same rule as customFields: it is replaced only when the
        ' value is a Hashtable.
        If ht.Contains("customBadgeFields") AndAlso TypeOf (ht("customBadgeFields")) Is Hashtable Then
            m_CustomBadgeFields = CType(ht("customBadgeFields"), Hashtable)
        End If

        ' SW-1726 SJPASS
        If ht.ContainsKey("enable_sjpass") Then m_bEnableSJPass = CBool(ht("enable_sjpass")) Else m_bEnableSJPass = False
        ' sjpass_server and sjpass_key have no Else branch, so earlier values persist when these
        ' keys are absent.
        If ht.ContainsKey("sjpass_server") Then m_sSJPassServer = CStr(ht("sjpass_server"))
        If ht.ContainsKey("sjpass_key") Then m_sSJPassKey = CStr(ht("sjpass_key"))
        If ht.ContainsKey("filter_active_cardholders") Then m_bFilterActiveCardholders = CBool(ht("filter_active_cardholders")) Else m_bFilterActiveCardholders = False
        If ht.ContainsKey("filter_expired_cardholders") Then m_bFilterExpiredCardholders = CBool(ht("filter_expired_cardholders")) Else m_bFilterExpiredCardholders = False
        ' The key filter_active_cardholders_days feeds m_iFilterExpiredCardholdersDays, with a
        ' default of 365.
        If ht.ContainsKey("filter_active_cardholders_days") Then m_iFilterExpiredCardholdersDays = CInt(ht("filter_active_cardholders_days")) Else m_iFilterExpiredCardholdersDays = 365
        If ht.ContainsKey("filter_apply_visitors") Then m_bFilterApplyVisitors = CBool(ht("filter_apply_visitors")) Else m_bFilterApplyVisitors = False

        If ht.ContainsKey("check_heartbeat") Then m_bCheckHeartbeat = CBool(ht("check_heartbeat")) Else m_bCheckHeartbeat = True
        If ht.ContainsKey("trace_software_events_openaccess") Then m_bTraceSoftwareEventsOpenAccess = CBool(ht("trace_software_events_openaccess")) Else m_bTraceSoftwareEventsOpenAccess = True
        If ht.ContainsKey("legacy_api") Then m_bLegacyAPI = CBool(ht("legacy_api")) Else m_bLegacyAPI = False

        If ht.ContainsKey("enable_record_deletion") Then m_bEnableDeleteRecords = CBool(ht("enable_record_deletion")) Else m_bEnableDeleteRecords = True
        ' The request timeout defaults to 30.
        If ht.ContainsKey("request_timeout") Then m_iRequestTimeout = CInt(ht("request_timeout")) Else m_iRequestTimeout = 30

        If ht.ContainsKey("enable_vehicle_mappings") Then m_bEnableVehicleMappings = CBool(ht("enable_vehicle_mappings")) Else m_bEnableVehicleMappings = False
        ' The vehicle type filter is parsed like the badge filter. The vehicle field names default
        ' to empty strings.
        If ht.ContainsKey("vehicle_types_filter") Then m_lstVehicleTypeFilter = ParseLstOfIntegers(CStr(ht("vehicle_types_filter"))) Else m_lstVehicleTypeFilter = New List(Of Integer)
        If ht.ContainsKey("vehicle_lic_plate_field") Then m_sVehicleLicPlateField = CStr(ht("vehicle_lic_plate_field")) Else m_sVehicleLicPlateField = ""
        If ht.ContainsKey("vehicle_type_field") Then m_sVehicleTypeField = CStr(ht("vehicle_type_field")) Else m_sVehicleTypeField = ""
        If ht.ContainsKey("vehicle_id_field") Then m_sVehicleIDField = CStr(ht("vehicle_id_field")) Else m_sVehicleIDField = ""
        If ht.ContainsKey("vehicle_company_name") Then m_sVehicleCompanyNameField = CStr(ht("vehicle_company_name")) Else m_sVehicleCompanyNameField = ""

        ' When no description is configured, the subscription description falls back to a fixed
        ' text.
        If ht.ContainsKey("subscription_description") Then m_sSubscriptionDescription = CStr(ht("subscription_description")) Else m_sSubscriptionDescription = "XPressEntry Watcher"

        If ht.ContainsKey("enable_user_gender_mappings") Then m_bEnableUserGenderMappings = CBool(ht("enable_user_gender_mappings")) Else m_bEnableUserGenderMappings = False
        If ht.ContainsKey("gender_field") Then m_sGenderField = CStr(ht("gender_field")) Else m_sGenderField = ""
        If ht.ContainsKey("value_male") Then m_sGenderValueMale = CStr(ht("value_male")) Else m_sGenderValueMale = ""
        If ht.ContainsKey("value_female") Then m_sGenderValueFemale = CStr(ht("value_female")) Else m_sGenderValueFemale = ""
        ' custom_access_levels has no Else branch, so the field keeps its current value when the
        ' key is missing.
        If ht.ContainsKey("custom_access_levels") Then m_bCustomAccessLevelsForSRS = CBool(ht("custom_access_levels"))
        If ht.ContainsKey("subscribe_to_soft_apb_events") Then
            m_bSubscribeToSoftAPBEvents = CBool(ht("subscribe_to_soft_apb_events"))
        Else
            m_bSubscribeToSoftAPBEvents = False
        End If
        If ht.ContainsKey("access_denied_events") Then m_bAccessDeniedEvents = CBool(ht("access_denied_events")) Else m_bAccessDeniedEvents = False
        If ht.ContainsKey("badge_invalid_override") Then m_sBadgeInvalidOverride = CStr(ht("badge_invalid_override")) Else m_sBadgeInvalidOverride = ""

        'Note in Settings more then just the settings are kept.

        m_htSettings = ht

        'Create a lnl table so we know who changed. Logic hasn't changed yet, but not also watching the LNL table.
        g_htOnGuardTableVersions("LNL_UpdatedUsers") = 0
        ' The table version (0) and the column definition are stored in the shared global
        ' hashtables under the table name. The next call reads both back from there, so these two
        ' entries must be set before it runs.
        g_htOnGuardTableCreateStatements("LNL_UpdatedUsers") = "(ID INTEGER PRIMARY KEY, PERSONID INTEGER)"
        ' CreateTableIfNecessary receives the stored definition and version. The users-update
        ' timer starts only when that call returns True, using LOG_PRINT_PAGE_COUNT as its
        ' argument.
        If g_dbConn.CreateTableIfNecessary("LNL_UpdatedUsers", CStr(g_htOnGuardTableCreateStatements("LNL_UpdatedUsers")), CInt(g_htOnGuardTableVersions("LNL_UpdatedUsers")), "", Nothing, Nothing, Nothing, Nothing) Then
            StartUsersUpdateTimer(LOG_PRINT_PAGE_COUNT)
        End If

        ' UpdateUDFs is given a list with the single name "WatchListField". A failure there is
        ' only logged, so SetSettings still finishes normally.
        Dim colWatchLists As New List(Of String)
        colWatchLists.Add("WatchListField") 'Need to trim.
        Dim sUPDATEError As String = ""
        If Not UpdateUDFs(sUPDATEError, colWatchLists, Nothing, Nothing, Nothing) Then
            RaiseLoggedEvent("Failed update UDFs: " & sUPDATEError, LOG_TYPE.ERROR)
        End If

    End Sub

    ''' <summary>
    ''' Splits the text on commas, skips empty pieces, and keeps only the pieces Integer.TryParse
    ''' accepts. That parse tolerates spaces around a number, so "1, 2,,abc,4" yields [1, 2, 4].
    ''' Text with no valid numbers returns an empty list, never Nothing.
    ''' </summary>
    Private Function ParseLstOfIntegers(ByVal sList As String) As List(Of Integer)
        Dim lstNumbers = New List(Of Integer)
        Dim sParts = sList.Split(","c)
        For Each sNumber In sParts
            If Not String.IsNullOrEmpty(sNumber) Then
                Dim i As Integer = -1
                If Integer.TryParse(sNumber, i) Then lstNumbers.Add(i)
            End If
        Next
        Return lstNumbers
    End Function

    ''' <summary>
    ''' The status result and the error text both come straight from TestConnect, which fills sErr
    ''' on failure.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Return TestConnect(sErr)
    End Function

    ''' <summary>
    ''' Uploads pending attachments in query order and stops at the first failure. Rows that were
    ''' not uploaded stay unprocessed and are picked up again on the next call. Any exception is
    ''' logged rather than thrown, and the Finally block always releases the connection.
    ''' </summary>
    Private Sub SendAttachmentsToDM()
        Dim dbConnection As Common.DbConnection = Nothing
        Dim sError As String = ""
        Try
            ' A dedicated connection is opened for the select. The Finally block below closes and
            ' disposes it on every path.
            dbConnection = g_dbConn.CreateDbConnection("")
            dbConnection.Open()

            ' This selects type-1 attachments that are unprocessed and not soft-deleted. It
            ' returns the attachment ID, the image, the user IDs and all user columns for
            ' UploadAttachmentToOnGuard. The users.external_ID IS NOT NULL condition drops every
            ' row without a matched user, despite the LEFT JOINs.
            Dim sqlStatement As String = "SELECT a.id as attachment_id, a.image as image, ba.user_id as user_id, users.external_id as user_external_id, users.* " & _
                                         "FROM activity_attachments a " & _
                                         "LEFT JOIN badge_activities ba on ba.id = a.activity_id " & _
                                         "LEFT JOIN users on ba.user_id = users.id " & _
                                         "where a.activity_type = 1 AND a.processed=0 and a.deleted_at IS NULL AND users.external_ID IS NOT NULL "

            Dim rows As DataRowCollection = g_dbConn.GetDataRowsBySQL(sqlStatement, dbConnection, Nothing, sError)
            Dim bSuccess As Boolean = True

            For Each row As DataRow In rows
                ' The error text is reset for each row, so a logged message describes only the row
                ' that failed.
                sError = ""
                bSuccess = UploadAttachmentToOnGuard(row, sError)
                If bSuccess Then
                    ' Update of the attachments table
                    g_dbConn.ExecuteNonQuery(CStr("UPDATE activity_attachments set processed=1 WHERE id=" & row("attachment_id")), "", Nothing, Nothing)
                Else
                    RaiseLoggedEvent(sError, LOG_TYPE.ERROR)
                    ' Leaving the loop here keeps the remaining rows at processed=0. Rows already
                    ' uploaded stay marked as processed.
                    Exit For
                End If
            Next

            ' The count is logged only when no row failed. For example, five successful rows log
            ' "5 uploaded to OnGuard". If row 3 fails, only the error is logged, even though rows
            ' 1 and 2 were marked.
            If bSuccess AndAlso rows.Count > 0 Then
                RaiseLoggedEvent(rows.Count & " uploaded to OnGuard", LOG_TYPE.INFORMATION)
            End If

        Catch ex As Exception
            ' Any exception from opening the connection, the query or an upload ends the whole
            ' run. GetExceptionText formats it for the log.
            RaiseLoggedEvent(modGeneral.GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        Finally
            ' The connection is closed if it is open, then disposed and cleared, whether the loop
            ' finished, stopped early or threw.
            If dbConnection IsNot Nothing Then
                If dbConnection.State = ConnectionState.Open Then dbConnection.Close()
                dbConnection.Dispose()
                dbConnection = Nothing
            End If
        End Try
    End Sub

#End Region

#End Region
End Class
