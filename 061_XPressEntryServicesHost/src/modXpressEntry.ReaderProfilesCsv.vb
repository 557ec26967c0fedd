' Builds the reader profiles sync payload as CSV text for one reader. It first confirms the reader
' exists, then reads every reader profile changed after a given timestamp and writes one header
' line plus one line per profile. Most fields come straight from the profile row. Some come from
' elsewhere: the reader record supplies the freedom key and the Mifare key encryption, global
' settings supply the credentials flag, Wiegand data, timestamp format and websocket port, and
' muster site tables are queried for each row. Text goes through CsvTextForReaderProfile and
' larger or multi-line values through Base64ForReaderProfile, so each profile stays on one line
' whose column order matches the header.
Imports System.Text
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.General
Imports System.Management
Imports System.Reflection
Imports Ralvaria.Models
Imports Ralvaria.RFID
Imports System.Data.Common
Imports Ralvaria.Email
Imports Ralvaria.DatabaseSync
Imports Ralvaria.DatabaseSync.Database
Imports Ralvaria.Hardware
Imports System.IO.Compression
Imports Ralvaria.IdentiverIdentity
Imports System.Data.SQLite

Partial Public Module modXpressEntry

#Region "CSV Sync"

    ''' <summary>
    ''' Returns Nothing when the reader id does not match exactly one READERS row, with sErr set, or
    ''' when the profiles query gives no row collection. Otherwise it returns the CSV, and
    ''' iNumRecords holds the number of profile lines written. Conn and trans are handed to every
    ''' query helper, including the muster lookups done for each profile, so the caller decides the
    ''' connection and transaction all reads share.
    ''' </summary>
    Public Function BuildReaderProfilesCSV(ByVal sUpdatedAt As String, ByRef iNumRecords As Integer, ByVal iReaderID As Integer, ByVal Conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As StringBuilder

        Dim sRval As StringBuilder
        Dim reader As ReaderData = Nothing


        Dim sSQL = "SELECT * FROM READERS WHERE id=@id"
        Dim lstParams = New List(Of DbParameter) From {NewDbParameter("id", DbType.Int32, iReaderID)}
        Dim drReaders As DataRowCollection
        drReaders = GetDataRowsBySQL(sSQL, lstParams, Conn, trans)

        ' A missing id and more than one matching row are both reported as not found. The reader
        ' row is needed further down for its freedom_key and for EncryptMifareKey.
        If drReaders Is Nothing OrElse drReaders.Count <> 1 Then
            sErr = "Can not find reader id: " & iReaderID
            sRval = Nothing
        Else
            ' This one ReaderData is reused for every profile line, so reader-specific columns
            ' hold the same reader's values on each line.
            reader = New ReaderData(drReaders(0))
            sRval = New StringBuilder

            Dim dr As DataRowCollection
            ' A Nothing timestamp is sent as an empty string parameter. The parameter is
            ' DbType.String, so updated_at is compared to it as a string, and rows come back
            ' newest first because of ORDER BY updated_at DESC.
            Dim lstProfileParams = New List(Of DbParameter) From {NewDbParameter("updated_at", DbType.String, If(sUpdatedAt, ""))}
            dr = GetDataRowsBySQL("SELECT * FROM READER_PROFILES WHERE updated_at > @updated_at ORDER BY updated_at DESC", lstProfileParams, Conn, trans, sErr)
            If dr IsNot Nothing Then
                ' The column names must be in the exact order the loop appends values. Any column
                ' added, removed or moved here must be changed at the same position in the loop,
                ' or every later field on the line falls under the wrong heading.
                ' data_update_freq_dbl, mustering_site_zones, mustering_site_zone_name and
                ' muster_site_id are filled from values derived in the loop rather than read under
                ' those names.
                Dim sHeading As String =
                    "id,name,allow_user_set_manway,set_manway_from_tags,inactivity_time,data_update_freq,data_update_freq_dbl,startup_mode,check_wireless," &
                    "check_power_status,disable_when_not_connected,display_images,report_non_employee_badges,report_non_employee_badge_action,default_facility_code," &
                    "use_logo_file,logo_height,enable_quitting,enable_musters,disable_server_comms,disable_login,result_display_time,freedom_access,activity_view," &
                    "occupancy_view,freedom_port,default_wiegand_format,enable_enrollment,enrollment_only,use_timekeeping,hide_taskbar,allow_user_toggle_taskbar," &
                    "require_credentials,logo_file,wiegand_file_b64,use_fp_for_verify,use_fp_for_enroll,use_barcode,setup_password,use_iclass_reader," &
                    "use_pcsc_fascn_reader,use_pcsc_mifare_reader,pcsc_reader_format,daily_handheld_update,enable_verification,enable_events,enable_entry_exit," &
                    "enable_auto_entry_exit,enable_muster_only,display_verification_success,display_verification_user_not_found,display_verification_user_not_allowed," &
                    "enable_biometric,bio_match_to_index,bio_engine_index,bio_sensor_index,bio_match_type_index,bio_template_type_index,bio_credential_index,bio_read_key," &
                    "bio_write_key,bio_starting_page,bio_application_id,bio_number_of_pages,bio_number_of_bytes,bio_match_quality,bio_require_pin,bio_scramble_pin," &
                    "use_gao_reader,fascn_format,anti_passback_enabled,anti_passback_ignore_exit,use_big_keyboard,manual_search_default,use_smartcard,smartcard_type," &
                    "verification_methods,allow_finishing_muster,muster_enable_missing_search,enable_reader_stream,encrypt_database,encrypt_database_with_password," &
                    "custom_display_sql1_enabled,custom_display_sql2_enabled,custom_display_sql1,custom_display_sql2,custom_colors,invalid_colors,muster_antipassback," &
                    "images_storage_location,search_employee_no_instead_of_badge_no,lookup_user_by_badge_and_facility,activity_photos,fingerprint_lookup,iris_lookup," &
                    "visitor_name_entry,destination_entry,multiple_occupancy,visitor_badge_types,freedom_key,mifare_key_a,mifare_key_b,mifare_settings,show_search_users," &
                    "update_lists_on_double_click,power_off_interval,notify_last_sync_mins,disable_scan_mins,wipe_handheld_mins,send_xpe_to_xpress_freedom," &
                    "allow_expiration_dates_in_format,need_pass_set_door,need_pass_occupancy,need_pass_activity,need_pass_entry_exit,need_pass_muster,need_pass_verification," &
                    "need_pass_enroll,need_pass_set_zone,need_pass_freedom,need_pass_search_users,pass_set_door,pass_occupancy,pass_activity,pass_entry_exit,pass_muster," &
                    "pass_verification,pass_enroll,pass_set_zone,pass_freedom,pass_search_users,rfid_download_interval,rfid_trend_interval_timeout," &
                    "rfid_trend_percentage_threshold,rfid_evaluation_interval,rfid_trend_threshold_min_scans,rfid_smoothing_coefficient,rfid_number_of_null_values_to_average_scans," &
                    "rfid_number_of_trailing_null_values_to_cut,rfid_require_activity_from_both_entry_and_exit,rfid_debug_rfid,image_row_height,grid_row_height,max_users_on_grid," &
                    "auto_exit_after_not_seen,minimum_seconds_between_activities,trend_evaluation_method,difference_required_to_process,override_intervals," &
                    "rfid_same_side_entry_check_under,rfid_outside_scans_to_average_for_same_side,event_duration_hours,event_error_message,require_scan_for_badges,culture_code," &
                    "status_access_granted_entry,status_access_granted_exit,status_access_denied,status_user_not_found,mustering_site_zones,mustering_site_zone_name,muster_site_id," &
                    "enable_idscan_dotnet,assign_temp_visitor_badges,extended_visitor_fields,check_watch_lists_for_address,check_watch_lists_for_name,barcode_only_numeric," &
                    "muster_remain_in_zone,ssl_protocol,allow_users_to_trust_certificates,fp_max_retries,parse_identiv_card_number,identiv_formats,barcode_lookup_field," &
                    "display_employee_no_instead,require_biometric_on_exit,allow_search_of_invalid_badge,auto_search_users,validate_biometric_from_card,fingerprint_timeout," &
                    "lock_device_after_minutes_not_connected_to_server,disable_launcher,use_text_size,text_size,first_name_first,last_name_first,swipe_to_muster," &
                    "enable_grabba,use_ocr_scan,ocr_read_single_line,ocr_character_type_regex,barcode_regex,barcode_prefix,barcode_postfix,ocr_prefix," &
                    "ocr_postfix,form_fields_displayed,form_field_title,reader_validation_sounds,reauthentication_time,activity_on_guard_log_in_out," &
                    "disable_exit_mode,enable_form_field_on_entry,enable_form_field_on_exit,enable_multi_user_entry_exit,show_and_sort_by_last_reader_scan," &
                    "custom_badge_layouts,muster_custom_list_sql,muster_custom_display_sql,timestamp_display_format,websocket_port,websocket_ssl," &
                    "muster_custom_list_alignment,muster_custom_list_size,sync_device_time_to_server,custom_access_granted_sound,custom_access_denied_sound," &
                    "custom_user_not_found_sound,custom_exit_granted_sound,enable_validation_tts,soft_anti_passback_interval,soft_anti_passback_enabled," &
                    "status_anti_passback,status_soft_anti_passback,enable_multi_user_temperature_scan,enable_external_devices_setup," &
                    "disable_form_field_prompt_hours,check_date_message,check_date_field,prompt_form_field_once_daily,json_settings,deleted_at"

                ' The header ends with CRLF, the same terminator each data line uses after its
                ' last field.
                sRval.Append(sHeading & vbCrLf)
                ' Counts one per profile row appended. If the query returns an empty collection,
                ' the count stays 0 and the result holds only the header line.
                iNumRecords = 0
                For Each r As DataRow In dr
                    iNumRecords += 1
                    ' Every field is followed by a comma except deleted_at, the last one, which is
                    ' followed by CRLF. Values written as plain r(...) are appended as the row
                    ' holds them; wrapped ones get a fallback, escaping or encoding.
                    sRval.Append(r("id") & ",")
                    sRval.Append(CsvTextForReaderProfile(r("name")) & ",")
                    sRval.Append(r("allow_user_set_manway") & ",")
                    sRval.Append(r("set_manway_from_tags") & ",")
                    sRval.Append(r("inactivity_time") & ",")

                    'Weird data_update_freq
                    Dim iDataUpdateFreq As Integer = NullToInteger(r("data_update_freq"), -1)
                    ' data_update_freq fills two columns. First it is written as an integer, with
                    ' -1 passed as NullToInteger's fallback; then the same source value goes
                    ' through FormatDoubleForReaderProfile for the data_update_freq_dbl column.
                    sRval.Append(iDataUpdateFreq & ",")

                    sRval.Append(FormatDoubleForReaderProfile(r("data_update_freq")) & ",")

                    sRval.Append(CsvTextForReaderProfile(r("startup_mode")) & ",")
                    sRval.Append(r("check_wireless") & ",")
                    sRval.Append(r("check_power_status") & ",")
                    sRval.Append(r("disable_when_not_connected") & ",")
                    sRval.Append(r("display_images") & ",")
                    sRval.Append(r("report_non_employee_badges") & ",")
                    sRval.Append(r("report_non_employee_badge_action") & ",")
                    sRval.Append(CsvTextForReaderProfile(r("default_facility_code")) & ",")
                    sRval.Append(r("use_logo_file") & ",")
                    sRval.Append(r("logo_height") & ",")
                    sRval.Append(r("enable_quitting") & ",")
                    sRval.Append(r("enable_musters") & ",")
                    sRval.Append(r("disable_server_comms") & ",")
                    sRval.Append(r("disable_login") & ",")
                    sRval.Append(CsvTextForReaderProfile(r("result_display_time")) & ",")
                    sRval.Append(r("freedom_access") & ",")
                    sRval.Append(r("activity_view") & ",")
                    sRval.Append(r("occupancy_view") & ",")

                    'Unknown freedom port data - what is this used for...
                    sRval.Append("8080,")

                    sRval.Append(CsvTextForReaderProfile(r("default_wiegand_format")) & ",")
                    sRval.Append(r("enable_enrollment") & ",")
                    sRval.Append(r("enrollment_only") & ",")
                    sRval.Append(r("use_timekeeping") & ",")
                    sRval.Append(r("hide_taskbar") & ",")
                    sRval.Append(r("allow_user_toggle_taskbar") & ",")

                    ' This column and wiegand_file_b64 a few fields later come from global
                    ' settings, not from the profile row. Every profile line in one payload
                    ' therefore carries the same values for them.
                    sRval.Append(g_Settings.RequireReaderCredentials & ",")

                    ' logo_file is filled only when the row's use_logo_file is true. A true flag
                    ' with a DBNull logo passes Nothing to Base64ForReaderProfile. A false flag
                    ' leaves the column empty but keeps its comma, so later columns do not shift.
                    If r("use_logo_file") Then
                        Dim b() As Byte = Nothing
                        If r("logo_file") IsNot DBNull.Value Then
                            b = CType(r("logo_file"), Byte())
                        End If
                        sRval.Append(Base64ForReaderProfile(b) & ",")
                    Else
                        sRval.Append(",")
                    End If

                    'will just use current wiegand defaults - these can be updated at 12/13 anyway...
                    sRval.Append(Base64ForReaderProfile(NullToString(g_Settings.WiegandFormatData)) & ",")
                    sRval.Append(r("use_fp_for_verify") & ",")
                    sRval.Append(r("use_fp_for_enroll") & ",")
                    sRval.Append(r("use_barcode") & ",")
                    sRval.Append(CsvTextForReaderProfile(r("setup_password")) & ",")
                    sRval.Append(r("use_iclass_reader") & ",")
                    sRval.Append(r("use_pcsc_fascn_reader") & ",")
                    sRval.Append(r("use_pcsc_mifare_reader") & ",")
                    sRval.Append(r("pcsc_reader_format") & ",")
                    sRval.Append(r("daily_handheld_update") & ",")
                    sRval.Append(r("enable_verification") & ",")
                    sRval.Append(r("enable_events") & ",")
                    sRval.Append(r("enable_entry_exit") & ",")
                    sRval.Append(r("enable_auto_entry_exit") & ",")
                    sRval.Append(r("enable_muster_only") & ",")
                    ' These verification messages go through Base64ForReaderProfile instead of
                    ' CsvTextForReaderProfile. Their commas and line breaks therefore skip the
                    ' ';', \r and \n substitution used for plain text fields.
                    sRval.Append(Base64ForReaderProfile(NullToString(r("display_verification_success"))) & ",")
                    sRval.Append(Base64ForReaderProfile(NullToString(r("display_verification_user_not_found"))) & ",")
                    sRval.Append(Base64ForReaderProfile(NullToString(r("display_verification_user_not_allowed"))) & ",")
                    sRval.Append(r("enable_biometric") & ",")
                    ' The biometric numbers pass -1 as NullToInteger's fallback, while some later
                    ' numeric columns pass 0. Keep each column's fallback as it is when editing,
                    ' since the value written for a null differs by column.
                    sRval.Append(NullToInteger(r("bio_match_to_index"), -1) & ",")
                    sRval.Append(NullToInteger(r("bio_engine_index"), -1) & ",")
                    sRval.Append(NullToInteger(r("bio_sensor_index"), -1) & ",")
                    sRval.Append(NullToInteger(r("bio_match_type_index"), -1) & ",")
                    sRval.Append(NullToInteger(r("bio_template_type_index"), -1) & ",")
                    sRval.Append(NullToInteger(r("bio_credential_index"), -1) & ",")
                    ' The biometric keys are sent as escaped text, so a comma in a key reaches the
                    ' client as ';'.
                    sRval.Append(CsvTextForReaderProfile(r("bio_read_key")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("bio_write_key")) & ",")
                    sRval.Append(NullToInteger(r("bio_starting_page"), -1) & ",")
                    sRval.Append(NullToInteger(r("bio_application_id"), -1) & ",")
                    sRval.Append(NullToInteger(r("bio_number_of_pages"), -1) & ",")
                    sRval.Append(NullToInteger(r("bio_number_of_bytes"), -1) & ",")
                    sRval.Append(NullToInteger(r("bio_match_quality"), -1) & ",")
                    sRval.Append(r("bio_require_pin") & ",")
                    sRval.Append(r("bio_scramble_pin") & ",")
                    sRval.Append(r("use_gao_reader") & ",")
                    sRval.Append(Base64ForReaderProfile(NullToString(r("fascn_format"))) & ",")
                    sRval.Append(r("anti_passback_enabled") & ",")
                    sRval.Append(r("anti_passback_ignore_exit") & ",")
                    sRval.Append(r("use_big_keyboard") & ",")
                    sRval.Append(CsvTextForReaderProfile(r("manual_search_default")) & ",")
                    sRval.Append(r("use_smartcard") & ",")
                    sRval.Append(r("smartcard_type") & ",")
                    sRval.Append(CsvTextForReaderProfile(r("verification_methods")) & ",")
                    sRval.Append(r("allow_finishing_muster") & ",")
                    ' NullToBoolean's result is concatenated as True or False text, the same form
                    ' a Boolean column appended directly would give.
                    sRval.Append(NullToBoolean(r("muster_enable_missing_search")) & ",")
                    sRval.Append(r("enable_reader_stream") & ",")
                    sRval.Append(r("encrypt_database") & ",")
                    sRval.Append(r("encrypt_database_with_password") & ",")
                    sRval.Append(r("custom_display_sql1_enabled") & ",")
                    sRval.Append(r("custom_display_sql2_enabled") & ",")
                    sRval.Append(Base64ForReaderProfile(NullToString(r("custom_display_sql1"))) & ",")
                    sRval.Append(Base64ForReaderProfile(NullToString(r("custom_display_sql2"))) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("custom_colors")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("invalid_colors")) & ",")
                    sRval.Append(r("muster_antipassback") & ",")
                    sRval.Append(CsvTextForReaderProfile(r("images_storage_location")) & ",")
                    sRval.Append(NullToBoolean(r("search_employee_no_instead_of_badge_no")) & ",")
                    sRval.Append(NullToBoolean(r("lookup_user_by_badge_and_facility")) & ",")
                    sRval.Append(r("activity_photos") & ",")
                    sRval.Append(r("fingerprint_lookup") & ",")
                    sRval.Append(r("iris_lookup") & ",")
                    sRval.Append(r("visitor_name_entry") & ",")
                    sRval.Append(r("destination_entry") & ",")
                    sRval.Append(r("multiple_occupancy") & ",")
                    sRval.Append(CsvTextForReaderProfile(r("visitor_badge_types")) & ",")
                    ' freedom_key is taken from the reader record, not the profile, so the same
                    ' profile line can differ between readers. When the reader's key is empty or
                    ' Nothing, the fixed literal assigned below is sent instead.
                    Dim sTemp As String = reader.freedom_key
                    If String.IsNullOrEmpty(sTemp) Then
                        sTemp = "DEFAULT_KEY_HERE"
                    End If
                    sRval.Append(CsvTextForReaderProfile(sTemp) & ",")

                    ' Both Mifare keys are passed together with the reader record to
                    ' EncryptMifareKey, and its result is appended as returned, without the CSV
                    ' text escaping used on neighbouring text fields.
                    sRval.Append(EncryptMifareKey(reader, NullToString(r("mifare_key_a"))) & ",")
                    sRval.Append(EncryptMifareKey(reader, NullToString(r("mifare_key_b"))) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("mifare_settings")) & ",")
                    sRval.Append(r("show_search_users") & ",")
                    sRval.Append(r("update_lists_on_double_click") & ",")
                    ' These interval and minute fields pass 0 as the null fallback rather than -1.
                    sRval.Append(NullToInteger(r("power_off_interval"), 0) & ",")
                    sRval.Append(NullToInteger(r("notify_last_sync_mins"), 0) & ",")
                    sRval.Append(NullToInteger(r("disable_scan_mins"), 0) & ",")
                    sRval.Append(NullToInteger(r("wipe_handheld_mins"), 0) & ",")
                    sRval.Append(NullToBoolean(r("send_xpe_to_xpress_freedom")) & ",")

                    sRval.Append(CsvTextForReaderProfile(r("allow_expiration_dates_in_format")) & ",")
                    ' The need_pass_* flags and the pass_* values that follow share one order of
                    ' screens, matching the heading: set door, occupancy, activity, entry/exit,
                    ' muster, verification, enroll, set zone, freedom, search users.
                    sRval.Append(NullToBoolean(r("need_pass_set_door")) & ",")
                    sRval.Append(NullToBoolean(r("need_pass_occupancy")) & ",")
                    sRval.Append(NullToBoolean(r("need_pass_activity")) & ",")
                    sRval.Append(NullToBoolean(r("need_pass_entry_exit")) & ",")
                    sRval.Append(NullToBoolean(r("need_pass_muster")) & ",")
                    sRval.Append(NullToBoolean(r("need_pass_verification")) & ",")
                    sRval.Append(NullToBoolean(r("need_pass_enroll")) & ",")
                    sRval.Append(NullToBoolean(r("need_pass_set_zone")) & ",")
                    sRval.Append(NullToBoolean(r("need_pass_freedom")) & ",")
                    sRval.Append(NullToBoolean(r("need_pass_search_users")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("pass_set_door")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("pass_occupancy")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("pass_activity")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("pass_entry_exit")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("pass_muster")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("pass_verification")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("pass_enroll")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("pass_set_zone")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("pass_freedom")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("pass_search_users")) & ",")
                    ' The RFID counts and intervals pass -1 as the null fallback. The fractional
                    ' ones are formatted by FormatDoubleForReaderProfile, as data_update_freq_dbl
                    ' is.
                    sRval.Append(NullToInteger(r("rfid_download_interval"), -1) & ",")
                    sRval.Append(NullToInteger(r("rfid_trend_interval_timeout"), -1) & ",")
                    sRval.Append(NullToInteger(r("rfid_trend_percentage_threshold"), -1) & ",")
                    sRval.Append(NullToInteger(r("rfid_evaluation_interval"), -1) & ",")
                    sRval.Append(NullToInteger(r("rfid_trend_threshold_min_scans"), -1) & ",")
                    sRval.Append(FormatDoubleForReaderProfile(r("rfid_smoothing_coefficient")) & ",")
                    sRval.Append(NullToInteger(r("rfid_number_of_null_values_to_average_scans"), -1) & ",")
                    sRval.Append(NullToInteger(r("rfid_number_of_trailing_null_values_to_cut"), -1) & ",")
                    sRval.Append(NullToBoolean(r("rfid_require_activity_from_both_entry_and_exit")) & ",")
                    sRval.Append(NullToBoolean(r("rfid_debug_rfid")) & ",")
                    sRval.Append(NullToInteger(r("image_row_height"), -1) & ",")
                    sRval.Append(NullToInteger(r("grid_row_height"), -1) & ",")
                    sRval.Append(NullToInteger(r("max_users_on_grid"), -1) & ",")
                    sRval.Append(NullToInteger(r("auto_exit_after_not_seen"), -1) & ",")
                    sRval.Append(NullToInteger(r("minimum_seconds_between_activities"), -1) & ",")
                    sRval.Append(NullToInteger(r("trend_evaluation_method"), -1) & ",")
                    sRval.Append(FormatDoubleForReaderProfile(r("difference_required_to_process")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("override_intervals")) & ",")
                    sRval.Append(FormatDoubleForReaderProfile(r("rfid_same_side_entry_check_under")) & ",")
                    sRval.Append(FormatDoubleForReaderProfile(r("rfid_outside_scans_to_average_for_same_side")) & ",")
                    sRval.Append(NullToInteger(r("event_duration_hours"), -1) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("event_error_message")) & ",")
                    sRval.Append(NullToBoolean(r("require_scan_for_badges")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("culture_code")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("status_access_granted_entry")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("status_access_granted_exit")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("status_access_denied")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("status_user_not_found")) & ",")

                    ' The three muster columns come from the profile's mustering_group_id, used
                    ' here as a muster site id, with -1 as the fallback when it is null. Each
                    ' profile line runs two more queries below, so the work grows with the number
                    ' of profiles returned.
                    Dim iSiteID As Integer = NullToInteger(r("mustering_group_id"), -1)
                    Dim sSiteName As String = ""
                    Dim sSiteEndID As String = "-1"
                    ' GetFieldFromDB reads zone_id from the site's muster-to-zone rows where
                    ' deleted_at is null, with "-1" passed as its default. The result becomes
                    ' zone_end_id in the output.
                    Dim sMusterEndId = CStr(GetFieldFromDB("muster_sites_muster_to_zones", " deleted_at IS NULL AND muster_site_id=" & iSiteID, g_sConn, "zone_id", "-1", Conn, trans))
                    ' The LEFT JOIN keeps the site row even when it has no monitored zones, so the
                    ' site name can still be read. Such a row has a null zone_id and adds nothing
                    ' to the zone list.
                    Dim sSQLMuster As String = "SELECT mg.name, msmz.zone_id " & vbCrLf &
                        "                              FROM muster_sites mg " & vbCrLf &
                        "                              LEFT JOIN muster_sites_monitored_zones msmz ON msmz.muster_site_id = mg.id AND msmz.deleted_at IS NULL " & vbCrLf &
                        "                              WHERE mg.id = " & iSiteID & " AND mg.deleted_at IS NULL"
                    Dim sSiteZones As New StringBuilder
                    Dim drSites As DataTable
                    drSites = GetDataTableBySQL(sSQLMuster, Conn, trans, sErr)
                    If drSites IsNot Nothing AndAlso drSites.Rows.Count > 0 Then
                        For Each rSite As DataRow In drSites.Rows
                            ' Every row shares mg.id, so the name is read from the first row with
                            ' a non-empty name and later rows only add zones.
                            If String.IsNullOrEmpty(sSiteName) Then
                                sSiteName = NullToString(rSite("name"))
                            End If
                            ' Only positive zone ids are listed. A null zone_id falls back to -1
                            ' and is skipped, and so is 0.
                            If NullToInteger(rSite("zone_id"), -1) > 0 Then
                                sSiteZones.Append(NullToString(rSite("zone_id"))).Append(";")
                            End If
                        Next
                        ' Example: monitored zones 4 and 7 build "4;7;". The trailing ';' is
                        ' removed and the list becomes "(4;7)". With no positive zone, sSiteEndID
                        ' stays "-1".
                        If sSiteZones.Length > 0 Then
                            sSiteZones.Remove(sSiteZones.Length - 1, 1)
                            sSiteEndID = "(" & sSiteZones.ToString & ")"
                        End If
                    End If

                    ' Example: end zone 12 with monitored zones 4 and 7 writes
                    ' zone_end_id=12&zone_list=(4;7) as the mustering_site_zones field. The field
                    ' needs no escaping because the zone list uses ';' instead of commas.
                    sRval.Append("zone_end_id=" & sMusterEndId & "&zone_list=" & sSiteEndID & ",")
                    sRval.Append(CsvTextForReaderProfile(sSiteName) & ",")
                    ' The site id is written even when it is the -1 fallback, and in that case the
                    ' site name beside it stays empty unless the query finds a row.
                    sRval.Append(iSiteID & ",")

                    sRval.Append(NullToBoolean(r("enable_idscan_dotnet")) & ",")
                    sRval.Append(NullToBoolean(r("assign_temp_visitor_badges")) & ",")
                    sRval.Append(NullToBoolean(r("extended_visitor_fields")) & ",")
                    sRval.Append(NullToBoolean(r("check_watch_lists_for_address")) & ",")
                    sRval.Append(NullToBoolean(r("check_watch_lists_for_name")) & ",")
                    sRval.Append(NullToBoolean(r("barcode_only_numeric")) & ",")
                    sRval.Append(NullToBoolean(r("muster_remain_in_zone")) & ",")
                    ' ssl_protocol uses -1 as its null fallback, while fp_max_retries two fields
                    ' later uses 0.
                    sRval.Append(NullToInteger(r("ssl_protocol"), -1) & ",")
                    sRval.Append(NullToBoolean(r("allow_users_to_trust_certificates")) & ",")
                    sRval.Append(NullToInteger(r("fp_max_retries"), 0) & ",")
                    sRval.Append(NullToBoolean(r("parse_identiv_card_number")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("identiv_formats")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("barcode_lookup_field")) & ",")
                    sRval.Append(NullToBoolean(r("display_employee_no_instead")) & ",")
                    sRval.Append(NullToBoolean(r("require_biometric_on_exit")) & ",")
                    sRval.Append(NullToBoolean(r("allow_search_of_invalid_badge")) & ",")
                    sRval.Append(NullToBoolean(r("auto_search_users")) & ",")
                    sRval.Append(NullToBoolean(r("validate_biometric_from_card")) & ",")
                    sRval.Append(NullToInteger(r("fingerprint_timeout"), 0) & ",")
                    sRval.Append(NullToInteger(r("lock_device_after_minutes_not_connected_to_server"), 0) & ",")
                    sRval.Append(NullToBoolean(r("disable_launcher")) & ",")
                    sRval.Append(NullToBoolean(r("use_text_size")) & ",")
                    sRval.Append(NullToInteger(r("text_size"), -1) & ",")
                    sRval.Append(NullToBoolean(r("first_name_first")) & ",")
                    sRval.Append(NullToBoolean(r("last_name_first")) & ",")
                    sRval.Append(NullToBoolean(r("swipe_to_muster")) & ",")
                    sRval.Append(NullToBoolean(r("enable_grabba")) & ",")
                    sRval.Append(NullToBoolean(r("use_ocr_scan")) & ",")
                    ' ocr_read_single_line is appended as the row holds it, unlike the
                    ' NullToBoolean flags around it.
                    sRval.Append(r("ocr_read_single_line") & ",")
                    sRval.Append(CsvTextForReaderProfile(r("ocr_character_type_regex")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("barcode_regex")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("barcode_prefix")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("barcode_postfix")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("ocr_prefix")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("ocr_postfix")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("form_fields_displayed")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("form_field_title")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("reader_validation_sounds")) & ",")
                    sRval.Append(NullToInteger(r("reauthentication_time"), 0) & ",")
                    sRval.Append(NullToBoolean(r("activity_on_guard_log_in_out")) & ",")
                    sRval.Append(NullToBoolean(r("disable_exit_mode")) & ",")
                    sRval.Append(NullToBoolean(r("enable_form_field_on_entry")) & ",")
                    sRval.Append(NullToBoolean(r("enable_form_field_on_exit")) & ",")
                    sRval.Append(NullToBoolean(r("enable_multi_user_entry_exit")) & ",")
                    sRval.Append(NullToBoolean(r("show_and_sort_by_last_reader_scan")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("custom_badge_layouts")) & ",")
                    ' The muster custom SQL goes through Base64ForReaderProfile, like the custom
                    ' display SQL earlier, so its commas and line breaks skip the text
                    ' substitution.
                    sRval.Append(Base64ForReaderProfile(NullToString(r("muster_custom_list_sql"))) & ",")
                    sRval.Append(Base64ForReaderProfile(NullToString(r("muster_custom_display_sql"))) & ",")
                    ' The timestamp format, websocket port and websocket SSL flag come from global
                    ' settings, so they are the same on every profile line.
                    sRval.Append(Base64ForReaderProfile(NullToString(g_Settings.TimestampDisplayFormat)) & ",")
                    ' IIf picks ServerSSLPort when WebSocketSSL is true and ServerPort otherwise.
                    ' For example, with SSL on, an SSL port of 9001 and a plain port of 9000, the
                    ' column is 9001. IIf evaluates both port arguments either way.
                    sRval.Append(IIf(g_Settings.WebSocketSSL, g_Settings.ServerSSLPort, g_Settings.ServerPort) & ",")
                    sRval.Append(NullToBoolean(g_Settings.WebSocketSSL) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("muster_custom_list_alignment")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("muster_custom_list_size")) & ",")
                    sRval.Append(NullToBoolean(r("sync_device_time_to_server")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("custom_access_granted_sound")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("custom_access_denied_sound")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("custom_user_not_found_sound")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("custom_exit_granted_sound")) & ",")
                    sRval.Append(NullToBoolean(r("enable_validation_tts")) & ",")
                    ' The soft anti-passback interval passes 0 as the null fallback, while
                    ' disable_form_field_prompt_hours below passes -1.
                    sRval.Append(NullToInteger(r("soft_anti_passback_interval"), 0) & ",")
                    sRval.Append(NullToBoolean(r("soft_anti_passback_enabled")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("status_anti_passback")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("status_soft_anti_passback")) & ",")
                    sRval.Append(NullToBoolean(r("enable_multi_user_temperature_scan")) & ",")
                    sRval.Append(NullToBoolean(r("enable_external_devices_setup")) & ",")
                    sRval.Append(NullToInteger(r("disable_form_field_prompt_hours"), -1) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("check_date_message")) & ",")
                    sRval.Append(CsvTextForReaderProfile(r("check_date_field")) & ",")
                    sRval.Append(NullToBoolean(r("prompt_form_field_once_daily")) & ",")

                    ' When json_settings is empty or null, the JSON is built instead from a
                    ' ReaderProfileData made of the same row, so this column is filled from the
                    ' row's other values.
                    Dim sSettingsJson = NullToString(r("json_settings"))
                    If String.IsNullOrEmpty(sSettingsJson) Then
                        Dim data = New ReaderProfileData(r)
                        sSettingsJson = data.SerializedJsonSettings()
                    End If
                    ' The JSON is passed through Base64ForReaderProfile rather than
                    ' CsvTextForReaderProfile, so its commas and line breaks skip the text
                    ' substitution.
                    sRval.Append(Base64ForReaderProfile(sSettingsJson) & ",")
                    ' deleted_at is the last column and is followed by CRLF instead of a comma,
                    ' which ends this profile's line.
                    sRval.Append(r("deleted_at") & vbCrLf)
                Next
            Else
                ' A Nothing row collection makes the whole result Nothing even though the reader
                ' was found. An empty collection instead returns only the header.
                sRval = Nothing
            End If
            ' This branch is the only one that assigns the result. In the not-found branch the
            ' function's return value stays at its default, Nothing.
            BuildReaderProfilesCSV = sRval
        End If

    End Function

    ''' <summary>
    ''' A text value as one field of the reader profiles CSV, as the other lists send text: commas as ';' and line
    ''' breaks as the text \r and \n, so the value stays in its column and its row on one line.
    ''' </summary>
    Private Function CsvTextForReaderProfile(o As Object) As String
        ' Example: "a,b" followed by CRLF and then "c" becomes "a;b\r\nc", with the line break
        ' written as the four characters \r\n. A null or DBNull value goes through NullToString
        ' first. A ';' already in the text looks the same as one made from a comma.
        Return NullToString(o).Replace(",", ";").Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Function

#End Region

End Module
