' Builds the reader-profile download for one reader as CSV text: a header row of column names,
' then one row per reader profile changed after a given timestamp. The reader row is loaded first,
' because its freedom key and its Mifare key encryption feed every profile row. Each row mixes
' values from the profile row, from global server settings (credentials, Wiegand data, timestamp
' format, websocket port) and from separate muster-site lookups run per row. Free text either goes
' through CsvTextForReaderProfile, which replaces commas and line breaks, or through
' Base64ForReaderProfile, so every value stays inside its own column.
Imports System.Data.Common
Imports System.Text
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Utilities

Partial Public Module modXpressEntry
    
    ''' <summary>
    ''' Returns Nothing with sErr set when the reader id does not match exactly one row. It also
    ''' returns Nothing when the profile query gives no row collection; in that case iNumRecords is
    ''' left as the caller passed it. Otherwise it returns the header plus one line per changed
    ''' profile, newest first, and sets iNumRecords to the number of data lines. All queries use the
    ''' caller's connection and transaction.
    ''' </summary>
    Function BuildReaderProfilesCSV(sUpdatedAt As String, ByRef iNumRecords As Integer, iReaderID As Integer, conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As StringBuilder
        Dim datasourceReader As ReaderData = Nothing

        ' The reader row supplies per-reader values (freedom key, Mifare key encryption) that are
        ' the same on every profile line.
        Dim sSQL = "SELECT * FROM READERS WHERE id=@id"
        Dim oParams As New List(Of DbParameter) From {
            NewDbParameter("id", DbType.Int32, iReaderID)
            }
        ' An empty string is passed as the error argument, so any error text from this lookup is
        ' not kept; sErr gets the fixed message below instead.
        Dim drsReader = GetDataRowsBySQL(sSQL, oParams, conn, trans, "")
        ' Zero rows and duplicate rows are both treated as not found, so the caller never gets a
        ' CSV built against the wrong reader.
        If drsReader Is Nothing OrElse drsReader.Count <> 1 Then
            sErr = "Can not find reader id: " & iReaderID
            Return Nothing
        End If

        datasourceReader = New ReaderData(drsReader(0))
        
        Dim sb As New StringBuilder
        Dim oProfileParams As New List(Of DbParameter) From {
            NewDbParameter("updated_at", DbType.String, sUpdatedAt)
            }
        ' The filter is strict, so a profile whose updated_at equals sUpdatedAt is not sent again.
        ' The parameter is bound as a string, so the comparison depends on how the database
        ' compares that text with the column.
        Dim drs As DataRowCollection = GetDataRowsBySQL("SELECT * FROM READER_PROFILES WHERE updated_at > @updated_at ORDER BY updated_at DESC", oProfileParams, conn, trans, sErr)
        If drs IsNot Nothing Then
            ' This header is the contract for the rows below. Each name matches one appended value
            ' in the same order, so a new column needs both a name here and an Append at the
            ' matching position. Several names (data_update_freq_dbl, require_credentials,
            ' wiegand_file_b64, freedom_port, mustering_site_zones, muster_site_id) are filled
            ' from computed or global values rather than a same-named profile column.
            Dim sFields = "id,name,allow_user_set_manway,set_manway_from_tags,inactivity_time,data_update_freq,data_update_freq_dbl" & _
                        ",startup_mode,check_wireless,check_power_status,disable_when_not_connected,display_images,report_non_employee_badges" & _
                        ",report_non_employee_badge_action,default_facility_code,use_logo_file,logo_height,enable_quitting,enable_musters" & _
                        ",disable_server_comms,disable_login,result_display_time,freedom_access,activity_view,occupancy_view,freedom_port" & _
                        ",default_wiegand_format,enable_enrollment,enrollment_only,use_timekeeping,hide_taskbar,allow_user_toggle_taskbar" & _
                        ",require_credentials,logo_file,wiegand_file_b64,use_fp_for_verify,use_fp_for_enroll,use_barcode,setup_password" & _
                        ",use_iclass_reader,use_pcsc_fascn_reader,use_pcsc_mifare_reader,pcsc_reader_format,daily_handheld_update" & _
                        ",enable_verification,enable_events,enable_entry_exit,enable_auto_entry_exit,enable_muster_only" & _
                        ",display_verification_success,display_verification_user_not_found,display_verification_user_not_allowed" & _
                        ",enable_biometric,bio_match_to_index,bio_engine_index,bio_sensor_index,bio_match_type_index,bio_template_type_index" & _
                        ",bio_credential_index,bio_read_key,bio_write_key,bio_starting_page,bio_application_id,bio_number_of_pages" & _
                        ",bio_number_of_bytes,bio_match_quality,bio_require_pin,bio_scramble_pin,use_gao_reader,fascn_format,anti_passback_enabled" & _
                        ",anti_passback_ignore_exit,use_big_keyboard,manual_search_default,use_smartcard,smartcard_type,verification_methods" & _
                        ",allow_finishing_muster,muster_enable_missing_search,enable_reader_stream,encrypt_database,encrypt_database_with_password" & _
                        ",custom_display_sql1_enabled,custom_display_sql2_enabled,custom_display_sql1,custom_display_sql2,custom_colors,invalid_colors" & _
                        ",muster_antipassback,images_storage_location,search_employee_no_instead_of_badge_no,lookup_user_by_badge_and_facility" & _
                        ",activity_photos,fingerprint_lookup,iris_lookup,visitor_name_entry,destination_entry,multiple_occupancy,visitor_badge_types" & _
                        ",freedom_key,mifare_key_a,mifare_key_b,mifare_settings,show_search_users,update_lists_on_double_click" & _
                        ",power_off_interval,notify_last_sync_mins,disable_scan_mins,wipe_handheld_mins,send_xpe_to_xpress_freedom,allow_expiration_dates_in_format" & _
                        ",need_pass_set_door,need_pass_occupancy,need_pass_activity,need_pass_entry_exit,need_pass_muster,need_pass_verification" & _
                        ",need_pass_enroll,need_pass_set_zone,need_pass_freedom,need_pass_search_users,pass_set_door,pass_occupancy,pass_activity" & _
                        ",pass_entry_exit,pass_muster,pass_verification,pass_enroll,pass_set_zone,pass_freedom,pass_search_users,rfid_download_interval" & _
                        ",rfid_trend_interval_timeout,rfid_trend_percentage_threshold,rfid_evaluation_interval" & _
                        ",rfid_trend_threshold_min_scans,rfid_smoothing_coefficient,rfid_number_of_null_values_to_average_scans" & _
                        ",rfid_number_of_trailing_null_values_to_cut,rfid_require_activity_from_both_entry_and_exit,rfid_debug_rfid" & _
                        ",image_row_height,grid_row_height,max_users_on_grid,auto_exit_after_not_seen,minimum_seconds_between_activities" & _
                        ",trend_evaluation_method,difference_required_to_process,override_intervals,rfid_same_side_entry_check_under" & _
                        ",rfid_outside_scans_to_average_for_same_side,event_duration_hours,event_error_message,require_scan_for_badges,culture_code" & _
                        ",status_access_granted_entry,status_access_granted_exit,status_access_denied,status_user_not_found,mustering_site_zones" & _
                        ",mustering_site_zone_name,muster_site_id,enable_idscan_dotnet,assign_temp_visitor_badges,extended_visitor_fields" & _
                        ",check_watch_lists_for_address,check_watch_lists_for_name,barcode_only_numeric,muster_remain_in_zone,ssl_protocol" & _
                        ",allow_users_to_trust_certificates,fp_max_retries,parse_identiv_card_number,identiv_formats,barcode_lookup_field,display_employee_no_instead" & _
                        ",require_biometric_on_exit,allow_search_of_invalid_badge,auto_search_users,validate_biometric_from_card,fingerprint_timeout" & _
                        ",lock_device_after_minutes_not_connected_to_server,disable_launcher,use_text_size,text_size" & _
                        ",first_name_first,last_name_first,swipe_to_muster" & _
                        ",enable_grabba,use_ocr_scan,ocr_read_single_line,ocr_character_type_regex,barcode_regex,barcode_prefix" & _
                        ",barcode_postfix,ocr_prefix,ocr_postfix,form_fields_displayed,form_field_title,reader_validation_sounds" & _
                        ",reauthentication_time,activity_on_guard_log_in_out,disable_exit_mode,enable_form_field_on_entry,enable_form_field_on_exit,enable_multi_user_entry_exit" & _
                        ",show_and_sort_by_last_reader_scan,custom_badge_layouts,muster_custom_list_sql,muster_custom_display_sql,timestamp_display_format" & _
                        ",websocket_port,websocket_ssl,muster_custom_list_alignment,muster_custom_list_size,sync_device_time_to_server,custom_access_granted_sound" & _
                        ",custom_access_denied_sound,custom_user_not_found_sound,custom_exit_granted_sound,enable_validation_tts" & _
                        ",soft_anti_passback_interval,soft_anti_passback_enabled,status_anti_passback,status_soft_anti_passback" & _
                        ",enable_multi_user_temperature_scan,enable_external_devices_setup,disable_form_field_prompt_hours,check_date_message" & _
                        ",check_date_field,prompt_form_field_once_daily,json_settings,deleted_at"

            ' The header row ends with CRLF like the data rows, so line-based readers see the same
            ' terminator on every line.
            sb.Append(sFields & vbCrLf)

            ' The count is reset only here, so it reflects data rows only, never the header.
            iNumRecords = 0
            For Each dr As DataRow In drs
                iNumRecords += 1

                ' Columns appended with a bare dr(...) & "," go out as the value's default text
                ' form: booleans as True/False, numbers as stored. A DBNull concatenates as
                ' nothing, which leaves an empty column.
                sb.Append(dr("id") & ",")
                sb.Append(CsvTextForReaderProfile(dr("name")) & ",")
                sb.Append(dr("allow_user_set_manway") & ",")
                sb.Append(dr("set_manway_from_tags") & ",")
                sb.Append(dr("inactivity_time") & ",")

                ' The same column is sent twice: here as an integer with -1 for null, and next as
                ' a double through FormatDoubleForReaderProfile, matching the header pair
                ' data_update_freq and data_update_freq_dbl.
                Dim iDataUpdateFreq As Integer = NullToInteger(dr("data_update_freq"), -1)
                sb.Append(iDataUpdateFreq & ",")
                sb.Append(FormatDoubleForReaderProfile(dr("data_update_freq")) & ",")

                sb.Append(CsvTextForReaderProfile(dr("startup_mode")) & ",")
                sb.Append(dr("check_wireless") & ",")
                sb.Append(dr("check_power_status") & ",")
                sb.Append(dr("disable_when_not_connected") & ",")
                sb.Append(dr("display_images") & ",")
                sb.Append(dr("report_non_employee_badges") & ",")
                sb.Append(dr("report_non_employee_badge_action") & ",")
                sb.Append(CsvTextForReaderProfile(dr("default_facility_code")) & ",")
                sb.Append(dr("use_logo_file") & ",")
                sb.Append(dr("logo_height") & ",")
                sb.Append(dr("enable_quitting") & ",")
                sb.Append(dr("enable_musters") & ",")
                sb.Append(dr("disable_server_comms") & ",")
                sb.Append(dr("disable_login") & ",")
                ' result_display_time is passed through the CSV text cleaner rather than appended
                ' raw, so a comma in the stored value cannot shift the later columns.
                sb.Append(CsvTextForReaderProfile(dr("result_display_time")) & ",")
                sb.Append(dr("freedom_access") & ",")
                sb.Append(dr("activity_view") & ",")
                ' After occupancy_view, the freedom_port column is written as the fixed text 8080
                ' instead of a value from the profile row.
                sb.Append(dr("occupancy_view") & ",")
                
                'REMOVED
                sb.Append("8080" & ",")

                sb.Append(CsvTextForReaderProfile(dr("default_wiegand_format")) & ",")
                sb.Append(dr("enable_enrollment") & ",")
                sb.Append(dr("enrollment_only") & ",")
                sb.Append(dr("use_timekeeping") & ",")
                sb.Append(dr("hide_taskbar") & ",")
                sb.Append(dr("allow_user_toggle_taskbar") & ",")

                ' require_credentials is taken from the global server setting, not the profile, so
                ' every row in this CSV carries the same value.
                sb.Append(g_Settings.RequireReaderCredentials & ",")

                ' The logo bytes are sent only when use_logo_file is set. Otherwise the logo_file
                ' column is empty, but its comma is still written so the column count stays fixed.
                If CBool(dr("use_logo_file")) Then
                    Dim bLogo As Byte() = Nothing
                    ' A null logo leaves bLogo as Nothing, and Base64ForReaderProfile is called
                    ' with Nothing in that case.
                    If dr("logo_file") IsNot DBNull.Value Then bLogo = CType(dr("logo_file"), Byte())
                    sb.Append(Base64ForReaderProfile(bLogo) & ",")
                Else
                    sb.Append(",")
                End If
                ' wiegand_file_b64 comes from global settings rather than the profile.
                ' NullToString turns a missing setting into an empty string before encoding.
                sb.Append(Base64ForReaderProfile(NullToString(g_Settings.WiegandFormatData, "")) & ",")

                sb.Append(dr("use_fp_for_verify") & ",")
                sb.Append(dr("use_fp_for_enroll") & ",")
                sb.Append(dr("use_barcode") & ",")
                sb.Append(CsvTextForReaderProfile(dr("setup_password")) & ",")

                sb.Append(dr("use_iclass_reader") & ",")
                sb.Append(dr("use_pcsc_fascn_reader") & ",")
                sb.Append(dr("use_pcsc_mifare_reader") & ",")
                sb.Append(dr("pcsc_reader_format") & ",")
                sb.Append(dr("daily_handheld_update") & ",")
                sb.Append(dr("enable_verification") & ",")
                sb.Append(dr("enable_events") & ",")
                sb.Append(dr("enable_entry_exit") & ",")
                sb.Append(dr("enable_auto_entry_exit") & ",")
                sb.Append(dr("enable_muster_only") & ",")
                ' These display-message texts go through Base64ForReaderProfile instead of
                ' CsvTextForReaderProfile, so their commas and line breaks are not changed to ';',
                ' \r or \n.
                sb.Append(Base64ForReaderProfile(NullToString(dr("display_verification_success"), "")) & ",")
                sb.Append(Base64ForReaderProfile(NullToString(dr("display_verification_user_not_found"), "")) & ",")
                sb.Append(Base64ForReaderProfile(NullToString(dr("display_verification_user_not_allowed"), "")) & ",")

                sb.Append(dr("enable_biometric") & ",")
                ' Null biometric indexes and sizes become -1, not 0. For example, a DBNull
                ' bio_engine_index is sent as -1, while a DBNull power_off_interval further down
                ' is sent as 0.
                sb.Append(NullToInteger(dr("bio_match_to_index"), -1) & ",")
                sb.Append(NullToInteger(dr("bio_engine_index"), -1) & ",")
                sb.Append(NullToInteger(dr("bio_sensor_index"), -1) & ",")
                sb.Append(NullToInteger(dr("bio_match_type_index"), -1) & ",")
                sb.Append(NullToInteger(dr("bio_template_type_index"), -1) & ",")
                sb.Append(NullToInteger(dr("bio_credential_index"), -1) & ",")
                sb.Append(CsvTextForReaderProfile(dr("bio_read_key")) & ",") 'Keep the commas directly after to handle if they're empty.
                sb.Append(CsvTextForReaderProfile(dr("bio_write_key")) & ",") 'Keep the commas directly after to handle if they're empty.
                sb.Append(NullToInteger(dr("bio_starting_page"), -1) & ",")
                sb.Append(NullToInteger(dr("bio_application_id"), -1) & ",")
                sb.Append(NullToInteger(dr("bio_number_of_pages"), -1) & ",")
                sb.Append(NullToInteger(dr("bio_number_of_bytes"), -1) & ",")
                sb.Append(NullToInteger(dr("bio_match_quality"), -1) & ",")
                sb.Append(dr("bio_require_pin") & ",")
                sb.Append(dr("bio_scramble_pin") & ",")


                sb.Append(dr("use_gao_reader") & ",")
                ' fascn_format, like the custom SQL texts below, is Base64-encoded so its content
                ' is not altered by the CSV text replacement.
                sb.Append(Base64ForReaderProfile(NullToString(dr("fascn_format"), "")) & ",")
                sb.Append(dr("anti_passback_enabled") & ",")
                sb.Append(dr("anti_passback_ignore_exit") & ",")
                sb.Append(dr("use_big_keyboard") & ",")
                sb.Append(CsvTextForReaderProfile(dr("manual_search_default")) & ",")
                sb.Append(dr("use_smartcard") & ",")
                sb.Append(dr("smartcard_type") & ",")
                sb.Append(CsvTextForReaderProfile(dr("verification_methods")) & ",")
                sb.Append(dr("allow_finishing_muster") & ",")
                ' Some boolean columns go through NullToBoolean and others are appended raw. A raw
                ' null boolean becomes an empty column, while these always produce the helper's
                ' boolean text.
                sb.Append(NullToBoolean(dr("muster_enable_missing_search")) & ",")
                sb.Append(dr("enable_reader_stream") & ",")
                sb.Append(dr("encrypt_database") & ",")
                sb.Append(dr("encrypt_database_with_password") & ",")
                sb.Append(dr("custom_display_sql1_enabled") & ",")
                sb.Append(dr("custom_display_sql2_enabled") & ",")
                sb.Append(Base64ForReaderProfile(NullToString(dr("custom_display_sql1"), "")) & ",")
                sb.Append(Base64ForReaderProfile(NullToString(dr("custom_display_sql2"), "")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("custom_colors")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("invalid_colors")) & ",")
                sb.Append(dr("muster_antipassback") & ",")
                sb.Append(CsvTextForReaderProfile(dr("images_storage_location")) & ",")
                sb.Append(NullToBoolean(dr("search_employee_no_instead_of_badge_no")) & ",")
                sb.Append(NullToBoolean(dr("lookup_user_by_badge_and_facility")) & ",")
                sb.Append(dr("activity_photos") & ",")
                sb.Append(dr("fingerprint_lookup") & ",")
                sb.Append(dr("iris_lookup") & ",")
                sb.Append(dr("visitor_name_entry") & ",")
                sb.Append(dr("destination_entry") & ",")
                sb.Append(dr("multiple_occupancy") & ",")
                sb.Append(CsvTextForReaderProfile(dr("visitor_badge_types")) & ",")
                ' The freedom key belongs to the requesting reader, not to the profile, so every
                ' profile line in this CSV carries the same key.
                Dim sFreedomKey = datasourceReader.freedom_key
                ' When the reader has no key (Nothing or ""), a fixed fallback string is sent
                ' instead, so the column is never empty.
                If String.IsNullOrEmpty(sFreedomKey) Then sFreedomKey = "PLACEHOLDERKEY16"
                sb.Append(CsvTextForReaderProfile(sFreedomKey) & ",")
                ' Both Mifare keys are passed through EncryptMifareKey with the reader row, so the
                ' value sent depends on the requesting reader. A null key is handed over as "".
                sb.Append(EncryptMifareKey(datasourceReader, NullToString(dr("mifare_key_a"), "")) & ",")
                sb.Append(EncryptMifareKey(datasourceReader, NullToString(dr("mifare_key_b"), "")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("mifare_settings")) & ",")
                sb.Append(dr("show_search_users") & ",")
                sb.Append(dr("update_lists_on_double_click") & ",")
                ' These minute and interval counts use 0 as the null default rather than -1.
                sb.Append(NullToInteger(dr("power_off_interval"), 0) & ",")
                sb.Append(NullToInteger(dr("notify_last_sync_mins"), 0) & ",")
                sb.Append(NullToInteger(dr("disable_scan_mins"), 0) & ",")
                sb.Append(NullToInteger(dr("wipe_handheld_mins"), 0) & ",")
                sb.Append(NullToBoolean(dr("send_xpe_to_xpress_freedom")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("allow_expiration_dates_in_format")) & ",")
                ' The need_pass_* flags come first, followed by the pass_* texts in the same order
                ' of screens, matching the header.
                sb.Append(NullToBoolean(dr("need_pass_set_door")) & ",")
                sb.Append(NullToBoolean(dr("need_pass_occupancy")) & ",")
                sb.Append(NullToBoolean(dr("need_pass_activity")) & ",")
                sb.Append(NullToBoolean(dr("need_pass_entry_exit")) & ",")
                sb.Append(NullToBoolean(dr("need_pass_muster")) & ",")
                sb.Append(NullToBoolean(dr("need_pass_verification")) & ",")
                sb.Append(NullToBoolean(dr("need_pass_enroll")) & ",")
                sb.Append(NullToBoolean(dr("need_pass_set_zone")) & ",")
                sb.Append(NullToBoolean(dr("need_pass_freedom")) & ",")
                sb.Append(NullToBoolean(dr("need_pass_search_users")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("pass_set_door")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("pass_occupancy")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("pass_activity")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("pass_entry_exit")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("pass_muster")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("pass_verification")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("pass_enroll")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("pass_set_zone")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("pass_freedom")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("pass_search_users")) & ",")

                'RFID Settings
                sb.Append(NullToInteger(dr("rfid_download_interval"), -1) & ",")
                ' The RFID integer settings default to -1 on null. The smoothing coefficient is
                ' the only fractional value in this group and goes through
                ' FormatDoubleForReaderProfile.
                sb.Append(NullToInteger(dr("rfid_trend_interval_timeout"), -1) & ",")
                sb.Append(NullToInteger(dr("rfid_trend_percentage_threshold"), -1) & ",")
                sb.Append(NullToInteger(dr("rfid_evaluation_interval"), -1) & ",")
                sb.Append(NullToInteger(dr("rfid_trend_threshold_min_scans"), -1) & ",")
                sb.Append(FormatDoubleForReaderProfile(dr("rfid_smoothing_coefficient")) & ",")
                sb.Append(NullToInteger(dr("rfid_number_of_null_values_to_average_scans"), -1) & ",")
                sb.Append(NullToInteger(dr("rfid_number_of_trailing_null_values_to_cut"), -1) & ",")
                sb.Append(NullToBoolean(dr("rfid_require_activity_from_both_entry_and_exit")) & ",")
                sb.Append(NullToBoolean(dr("rfid_debug_rfid")) & ",")

                'Even more settings.
                sb.Append(NullToInteger(dr("image_row_height"), -1) & ",")
                ' In this group, difference_required_to_process and the two rfid_same_side/outside
                ' values are written as doubles; the rest are integers defaulting to -1.
                sb.Append(NullToInteger(dr("grid_row_height"), -1) & ",")
                sb.Append(NullToInteger(dr("max_users_on_grid"), -1) & ",")
                sb.Append(NullToInteger(dr("auto_exit_after_not_seen"), -1) & ",")
                sb.Append(NullToInteger(dr("minimum_seconds_between_activities"), -1) & ",")
                sb.Append(NullToInteger(dr("trend_evaluation_method"), -1) & ",")
                sb.Append(FormatDoubleForReaderProfile(dr("difference_required_to_process")) & ",")
                ' override_intervals is free text, so its commas become ';'. A consumer that
                ' splits it on commas has to split on ';' instead.
                sb.Append(CsvTextForReaderProfile(dr("override_intervals")) & ",")
                sb.Append(FormatDoubleForReaderProfile(dr("rfid_same_side_entry_check_under")) & ",")
                sb.Append(FormatDoubleForReaderProfile(dr("rfid_outside_scans_to_average_for_same_side")) & ",")
                sb.Append(NullToInteger(dr("event_duration_hours"), -1) & ",")
                sb.Append(CsvTextForReaderProfile(dr("event_error_message")) & ",")
                sb.Append(NullToBoolean(dr("require_scan_for_badges")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("culture_code")) & ",")
                ' The four status message texts are cleaned like other text, so a comma in a
                ' message arrives as ';'.
                sb.Append(CsvTextForReaderProfile(dr("status_access_granted_entry")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("status_access_granted_exit")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("status_access_denied")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("status_user_not_found")) & ",")

                ' Muster data is looked up per profile row through mustering_group_id, with -1
                ' when it is null. It fills the three header columns mustering_site_zones,
                ' mustering_site_zone_name and muster_site_id.
                Dim iMusteringSiteID = NullToInteger(dr("mustering_group_id"), -1)
                Dim sMusteringSiteZoneName = ""
                Dim sMusteringMonitoredZones = "-1"
                ' The end zone is the zone_id from a non-deleted muster-to-zone link of this site,
                ' with "-1" when no value is found. The site id is an Integer, so the text joined
                ' into the filter is digits and an optional minus sign.
                Dim sZoneEndId As String = GetFieldFromDB("muster_sites_muster_to_zones", " deleted_at IS NULL AND muster_site_id=" & iMusteringSiteID, g_sConn, "zone_id", "-1", conn, trans)
                ' LEFT JOIN keeps the site row even when it has no monitored zones; zone_id is
                ' then null and is skipped in the loop below.
                Dim sSQL2 = "SELECT mg.name, msmz.zone_id 
                              FROM muster_sites mg 
                              LEFT JOIN muster_sites_monitored_zones msmz ON msmz.muster_site_id = mg.id AND msmz.deleted_at IS NULL 
                              WHERE mg.id = " & iMusteringSiteID & " AND mg.deleted_at IS NULL"
                Dim sbMusterZones As New StringBuilder
                Dim drsMusteringGroups = GetDataTableBySQL(sSQL2, conn, trans, sErr)
                ' With no site row or a failed query, the name stays "" and the zone list stays
                ' "-1".
                If drsMusteringGroups IsNot Nothing AndAlso drsMusteringGroups.Rows.Count > 0 Then
                    For Each drSite As DataRow In drsMusteringGroups.Rows
                        ' The site name repeats on every joined row; only the first non-empty one
                        ' is kept.
                        If String.IsNullOrEmpty(sMusteringSiteZoneName) Then
                            sMusteringSiteZoneName = NullToString(drSite("name"), "")
                        End If
                        ' Only positive zone ids are collected, each followed by ';'. Null or
                        ' non-positive ids are dropped.
                        If NullToInteger(drSite("zone_id"), -1) > 0 Then sbMusterZones.Append(NullToString(drSite("zone_id"), "")).Append(";")
                    Next
                    ' The trailing ';' is removed and the list is wrapped in parentheses. For
                    ' example, zones 4 and 9 build "4;9;", which becomes "(4;9)".
                    If sbMusterZones.Length > 0 Then
                        sbMusterZones.Remove(sbMusterZones.Length - 1, 1)
                        sMusteringMonitoredZones = "(" & sbMusterZones.ToString & ")"
                    End If
                End If
                ' This column is one query-string-like value. With end zone 12 and zones 4 and 9
                ' it reads zone_end_id=12&zone_list=(4;9), and with nothing found it reads
                ' zone_end_id=-1&zone_list=-1. The list uses ';' so it never adds a CSV column.
                sb.Append("zone_end_id=" & sZoneEndId & "&zone_list=" & sMusteringMonitoredZones & ",")
                sb.Append(CsvTextForReaderProfile(sMusteringSiteZoneName) & ",")
                ' The resolved site id is written even when no site row was found, so -1 here
                ' means the profile had no mustering group.
                sb.Append(iMusteringSiteID & ",")
                sb.Append(NullToBoolean(dr("enable_idscan_dotnet")) & ",")
                sb.Append(NullToBoolean(dr("assign_temp_visitor_badges")) & ",")
                sb.Append(NullToBoolean(dr("extended_visitor_fields")) & ",")
                sb.Append(NullToBoolean(dr("check_watch_lists_for_address")) & ",")
                sb.Append(NullToBoolean(dr("check_watch_lists_for_name")) & ",")
                sb.Append(NullToBoolean(dr("barcode_only_numeric")) & ",")
                sb.Append(NullToBoolean(dr("muster_remain_in_zone")) & ",")
                sb.Append(NullToInteger(dr("ssl_protocol"), -1) & ",")
                sb.Append(NullToBoolean(dr("allow_users_to_trust_certificates")) & ",")
                sb.Append(NullToInteger(dr("fp_max_retries"), 0) & ",")
                sb.Append(NullToBoolean(dr("parse_identiv_card_number")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("identiv_formats")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("barcode_lookup_field")) & ",")
                sb.Append(NullToBoolean(dr("display_employee_no_instead")) & ",")
                sb.Append(NullToBoolean(dr("require_biometric_on_exit")) & ",")
                sb.Append(NullToBoolean(dr("allow_search_of_invalid_badge")) & ",")
                sb.Append(NullToBoolean(dr("auto_search_users")) & ",")
                sb.Append(NullToBoolean(dr("validate_biometric_from_card")) & ",")
                sb.Append(NullToInteger(dr("fingerprint_timeout"), 0) & ",")
                sb.Append(NullToInteger(dr("lock_device_after_minutes_not_connected_to_server"), 0) & ",")
                sb.Append(NullToBoolean(dr("disable_launcher")) & ",")
                sb.Append(NullToBoolean(dr("use_text_size")) & ",")
                sb.Append(NullToInteger(dr("text_size"), -1) & ",")
                sb.Append(NullToBoolean(dr("first_name_first")) & ",")
                sb.Append(NullToBoolean(dr("last_name_first")) & ",")
                sb.Append(NullToBoolean(dr("swipe_to_muster")) & ",")
                sb.Append(NullToBoolean(dr("enable_grabba")) & ",")
                sb.Append(NullToBoolean(dr("use_ocr_scan")) & ",")
                ' ocr_read_single_line is appended raw, unlike its neighbours, so a null value
                ' leaves this column empty.
                sb.Append(dr("ocr_read_single_line") & ",")
                sb.Append(CsvTextForReaderProfile(dr("ocr_character_type_regex")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("barcode_regex")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("barcode_prefix")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("barcode_postfix")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("ocr_prefix")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("ocr_postfix")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("form_fields_displayed")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("form_field_title")) & ",")
                ' reader_validation_sounds is sent as cleaned text; commas inside it arrive as
                ' ';'.
                sb.Append(CsvTextForReaderProfile(dr("reader_validation_sounds")) & ",") 'Do NOT Base64!
                sb.Append(NullToInteger(dr("reauthentication_time"), 0) & ",")
                sb.Append(NullToBoolean(dr("activity_on_guard_log_in_out")) & ",")
                sb.Append(NullToBoolean(dr("disable_exit_mode")) & ",")
                sb.Append(NullToBoolean(dr("enable_form_field_on_entry")) & ",")
                sb.Append(NullToBoolean(dr("enable_form_field_on_exit")) & ",")
                sb.Append(NullToBoolean(dr("enable_multi_user_entry_exit")) & ",")
                sb.Append(NullToBoolean(dr("show_and_sort_by_last_reader_scan")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("custom_badge_layouts")) & ",")
                ' The custom muster SQL texts are Base64-encoded, keeping their commas and line
                ' breaks as stored.
                sb.Append(Base64ForReaderProfile(NullToString(dr("muster_custom_list_sql"), "")) & ",")
                sb.Append(Base64ForReaderProfile(NullToString(dr("muster_custom_display_sql"), "")) & ",")
                ' The timestamp format comes from global settings, not the profile, and is
                ' Base64-encoded.
                sb.Append(Base64ForReaderProfile(NullToString(g_Settings.TimestampDisplayFormat, "")) & ",")
                ' The port depends on the global WebSocketSSL flag. With SSL on, the column holds
                ' ServerSSLPort; with SSL off, ServerPort. IIf evaluates both settings either way.
                sb.Append(IIf(g_Settings.WebSocketSSL, g_Settings.ServerSSLPort, g_Settings.ServerPort) & ",")
                ' websocket_ssl follows the same global flag, so the port and SSL columns always
                ' agree within a row.
                sb.Append(NullToBoolean(g_Settings.WebSocketSSL) & ",")
                sb.Append(CsvTextForReaderProfile(dr("muster_custom_list_alignment")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("muster_custom_list_size")) & ",")
                sb.Append(NullToBoolean(dr("sync_device_time_to_server")) & ",")
                ' The custom sound columns are cleaned text like the other free-text values, so a
                ' comma in a sound name arrives as ';'.
                sb.Append(CsvTextForReaderProfile(dr("custom_access_granted_sound")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("custom_access_denied_sound")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("custom_user_not_found_sound")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("custom_exit_granted_sound")) & ",")
                sb.Append(NullToBoolean(dr("enable_validation_tts")) & ",")
                sb.Append(NullToInteger(dr("soft_anti_passback_interval"), 0) & ",")
                sb.Append(NullToBoolean(dr("soft_anti_passback_enabled")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("status_anti_passback")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("status_soft_anti_passback")) & ",")
                sb.Append(NullToBoolean(dr("enable_multi_user_temperature_scan")) & ",")
                sb.Append(NullToBoolean(dr("enable_external_devices_setup")) & ",")
                ' disable_form_field_prompt_hours defaults to -1 on null, unlike
                ' reauthentication_time and the other minute counts that default to 0.
                sb.Append(NullToInteger(dr("disable_form_field_prompt_hours"), -1) & ",")
                sb.Append(CsvTextForReaderProfile(dr("check_date_message")) & ",")
                sb.Append(CsvTextForReaderProfile(dr("check_date_field")) & ",")
                sb.Append(NullToBoolean(dr("prompt_form_field_once_daily")) & ",")

                ' An empty or null json_settings column is replaced by JSON serialized from a
                ' ReaderProfileData built on the same row, so this column is filled from the row's
                ' own values in that case.
                Dim sJson = NullToString(dr("json_settings"), "")
                If String.IsNullOrEmpty(sJson) Then sJson = New ReaderProfileData(dr).SerializedJsonSettings
                ' The JSON is Base64-encoded, so its commas and quotes cannot break the CSV
                ' columns.
                sb.Append(Base64ForReaderProfile(sJson) & ",")
                ' deleted_at is the last column: no trailing comma, and CRLF ends the row. The
                ' query does not exclude deleted profiles, so they are sent with this timestamp
                ' filled in.
                sb.Append(dr("deleted_at") & vbCrLf)
            Next
        Else
            ' A missing row collection turns the whole result into Nothing, so the caller gets
            ' neither a header nor a count for this case.
            sb = Nothing
        End If

        Return sb

    End Function

    ''' <summary>
    ''' A text value as one field of the reader profiles CSV, as the other lists send text: commas as ';' and line
    ''' breaks as the text \r and \n, so the value stays in its column and its row on one line.
    ''' </summary>
    Private Function CsvTextForReaderProfile(o As Object) As String
        ' Null becomes "". For example, "Gate 1, North" becomes "Gate 1; North", and a value
        ' holding a CR LF pair becomes the four characters \r\n, so the row stays on one line.
        Return NullToString(o, "").Replace(",", ";").Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Function

  
End Module
