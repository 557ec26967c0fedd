' Holds one reader profile, the settings a reader runs with, as a record of reader_profiles.
' Fields without FieldNotSynchronized are table columns, and every field this class declares,
' columns included, can also be carried in the json_settings column. Fill reads the columns
' through BaseData, then takes each setting from json_settings when the row gives no value for it.
' SerializedJsonSettings writes all settings back as one JSON object. GetSettingFields picks the
' fields both use, and the CompanyColors entries of company_validation_colors travel inside that
' JSON.
Imports System.Runtime.Serialization

Namespace Models

    <Serializable, DataContract, ParentTable("reader_profiles")>
    Public Class ReaderProfileData
        Inherits BaseData
        ''' <summary>
        ''' Boolean columns go through BaseData's conversion: the string "1" or "true" in any case
        ''' is True, any other string is False, and a number is True when it is not 0.
        ''' </summary>
        <DataMember> Public activity_on_guard_log_in_out As Boolean
        <DataMember> Public activity_photos As Boolean
        <DataMember> Public activity_view As Boolean
        <DataMember> Public allow_finishing_muster As Boolean
        <DataMember> Public allow_search_of_invalid_badge As Boolean
        <DataMember> Public allow_user_set_manway As Boolean
        <DataMember> Public allow_users_to_trust_certificates As Boolean
        <DataMember> Public anti_passback_enabled As Boolean
        <DataMember> Public anti_passback_ignore_exit As Boolean
        <DataMember> Public assign_temp_visitor_badges As Boolean
        <DataMember> Public auto_search_users As Boolean
        ''' <summary>
        ''' This field and most other marked ones are stored cut to 55 characters by their
        ''' MaxStringLength.
        ''' </summary>
        <DataMember, MaxStringLength(iLength:=55)> Public barcode_lookup_field As String
        <DataMember> Public barcode_only_numeric As Boolean
        <DataMember, MaxStringLength(iLength:=55)> Public barcode_postfix As String
        <DataMember, MaxStringLength(iLength:=55)> Public barcode_prefix As String
        <DataMember, MaxStringLength(iLength:=55)> Public barcode_regex As String
        ''' <summary>
        ''' An Integer column that arrives as another numeric or string type is converted with
        ''' Convert.ChangeType in the invariant culture, so a value outside Integer range throws.
        ''' </summary>
        <DataMember> Public bio_application_id As Integer
        <DataMember> Public bio_credential_index As Integer
        <DataMember> Public bio_engine_index As Integer
        <DataMember> Public bio_match_quality As Integer
        <DataMember> Public bio_match_to_index As Integer
        <DataMember> Public bio_match_type_index As Integer
        <DataMember> Public bio_number_of_bytes As Integer
        <DataMember> Public bio_number_of_pages As Integer
        <DataMember> Public bio_read_key As String
        <DataMember> Public bio_require_pin As Boolean
        <DataMember> Public bio_scramble_pin As Boolean
        <DataMember> Public bio_sensor_index As Integer
        <DataMember> Public bio_starting_page As Integer
        <DataMember> Public bio_template_type_index As Integer
        <DataMember> Public bio_write_key As String
        <DataMember, MaxStringLength(iLength:=55)> Public check_date_field As String
        <DataMember> Public check_date_message As String
        <DataMember> Public check_watch_lists_for_name As Boolean
        ''' <summary>
        ''' A created_at read from a numeric column is taken as ticks; one read from a string is
        ''' parsed in the invariant culture.
        ''' </summary>
        <DataMember> Public created_at As Date
        ''' <summary>
        ''' Stored cut to 12 characters.
        ''' </summary>
        <DataMember, MaxStringLength(iLength:=12)> Public culture_code As String
        <DataMember> Public custom_access_denied_sound As String
        <DataMember> Public custom_access_granted_sound As String
        <DataMember> Public custom_badge_layouts As String
        <DataMember> Public custom_colors As String
        ''' <summary>
        ''' Has no length cap, and SerializedJsonSettings copies it into the JSON along with every
        ''' other column setting.
        ''' </summary>
        <DataMember> Public custom_display_sql1 As String
        <DataMember> Public custom_display_sql1_enabled As Boolean
        <DataMember> Public custom_display_sql2 As String
        <DataMember> Public custom_display_sql2_enabled As Boolean
        <DataMember> Public custom_exit_granted_sound As String
        <DataMember> Public custom_user_not_found_sound As String
        ''' <summary>
        ''' Double columns are converted in the invariant culture, so a string value must use a dot
        ''' as its decimal mark.
        ''' </summary>
        <DataMember> Public data_update_freq As Double
        <DataMember> Public default_facility_code As String
        <DataMember> Public default_wiegand_format As String
        <DataMember> Public destination_entry As Boolean
        <DataMember> Public difference_required_to_process As Double
        <DataMember> Public disable_exit_mode As Boolean
        <DataMember> Public disable_form_field_prompt_hours As Integer
        <DataMember> Public disable_launcher As Boolean
        <DataMember> Public disable_login As Boolean
        <DataMember> Public disable_scan_mins As Integer
        <DataMember> Public display_employee_no_instead As Boolean
        <DataMember> Public display_images As Boolean
        <DataMember> Public enable_auto_entry_exit As Boolean
        <DataMember> Public enable_biometric As Boolean
        <DataMember> Public enable_enrollment As Boolean
        <DataMember> Public enable_entry_exit As Boolean
        <DataMember> Public enable_events As Boolean
        <DataMember> Public enable_external_devices_setup As Boolean
        <DataMember> Public enable_form_field_on_entry As Boolean
        <DataMember> Public enable_form_field_on_exit As Boolean
        <DataMember> Public enable_grabba As Boolean
        <DataMember> Public enable_idscan_dotnet As Boolean
        <DataMember> Public enable_multi_user_entry_exit As Boolean
        <DataMember> Public enable_multi_user_temperature_scan As Boolean
        <DataMember> Public enable_musters As Boolean
        <DataMember> Public enable_quitting As Boolean
        <DataMember> Public enable_reader_stream As Boolean
        <DataMember> Public enable_validation_tts As Boolean
        <DataMember> Public enable_verification As Boolean
        <DataMember> Public encrypt_database As Boolean
        <DataMember> Public encrypt_database_with_password As Boolean
        <DataMember> Public event_duration_hours As Integer
        <DataMember> Public event_error_message As String
        <DataMember> Public extended_visitor_fields As Boolean
        <DataMember> Public fascn_format As String
        <DataMember> Public fingerprint_lookup As Boolean
        <DataMember> Public fingerprint_timeout As Integer
        <DataMember> Public first_name_first As Boolean
        <DataMember, MaxStringLength(iLength:=55)> Public form_field_title As String
        <DataMember> Public form_fields_displayed As String
        <DataMember> Public fp_max_retries As Integer
        <DataMember> Public freedom_access As Boolean
        <DataMember> Public grid_row_height As Integer
        <DataMember, MaxStringLength(iLength:=55)> Public identiv_formats As String
        <DataMember> Public image_row_height As Integer
        <DataMember> Public images_storage_location As String
        <DataMember> Public inactivity_time As Integer
        <DataMember> Public invalid_colors As String
        <DataMember> Public iris_lookup As Boolean
        <DataMember> Public last_name_first As Boolean
        <DataMember> Public lock_device_after_minutes_not_connected_to_server As Integer
        ''' <summary>
        ''' BaseData's equality compares this field byte by byte. It is written into json_settings
        ''' as a Base64 string, which Fill turns back into bytes.
        ''' </summary>
        <DataMember> Public logo_file As Byte()
        <DataMember> Public logo_height As Integer
        <DataMember> Public lookup_user_by_badge_and_facility As Boolean
        <DataMember> Public max_users_on_grid As Integer
        <DataMember> Public mifare_key_a As String
        <DataMember> Public mifare_key_b As String
        <DataMember> Public mifare_settings As String
        <DataMember> Public minimum_seconds_between_activities As Integer
        <DataMember> Public multiple_occupancy As Boolean
        <DataMember> Public muster_antipassback As Boolean
        <DataMember> Public muster_custom_display_sql As String
        <DataMember> Public muster_custom_list_alignment As String
        ''' <summary>
        ''' A string capped at 15 characters, not a number.
        ''' </summary>
        <DataMember, MaxStringLength(iLength:=15)> Public muster_custom_list_size As String
        <DataMember> Public muster_custom_list_sql As String
        <DataMember> Public muster_enable_missing_search As Boolean
        <DataMember> Public muster_remain_in_zone As Boolean
        <DataMember> Public mustering_group_id As Integer
        ''' <summary>
        ''' Like the other string columns, a NULL name and "" count as the same value when
        ''' BaseData's equality compares two profiles.
        ''' </summary>
        <DataMember> Public name As String
        <DataMember> Public need_pass_activity As Boolean
        <DataMember> Public need_pass_enroll As Boolean
        <DataMember> Public need_pass_entry_exit As Boolean
        <DataMember> Public need_pass_freedom As Boolean
        <DataMember> Public need_pass_muster As Boolean
        <DataMember> Public need_pass_occupancy As Boolean
        <DataMember> Public need_pass_search_users As Boolean
        <DataMember> Public need_pass_set_door As Boolean
        <DataMember> Public need_pass_set_zone As Boolean
        <DataMember> Public need_pass_verification As Boolean
        <DataMember> Public notify_last_sync_mins As Integer
        <DataMember> Public occupancy_view As Boolean
        <DataMember, MaxStringLength(iLength:=55)> Public ocr_character_type_regex As String
        <DataMember, MaxStringLength(iLength:=55)> Public ocr_postfix As String
        <DataMember, MaxStringLength(iLength:=55)> Public ocr_prefix As String
        <DataMember> Public ocr_read_single_line As Boolean
        <DataMember> Public override_intervals As String
        <DataMember> Public parse_identiv_card_number As Boolean
        <DataMember, MaxStringLength(iLength:=55)> Public pass_activity As String
        <DataMember, MaxStringLength(iLength:=55)> Public pass_enroll As String
        <DataMember, MaxStringLength(iLength:=55)> Public pass_entry_exit As String
        <DataMember, MaxStringLength(iLength:=55)> Public pass_freedom As String
        <DataMember, MaxStringLength(iLength:=55)> Public pass_muster As String
        <DataMember, MaxStringLength(iLength:=55)> Public pass_occupancy As String
        <DataMember, MaxStringLength(iLength:=55)> Public pass_search_users As String
        <DataMember, MaxStringLength(iLength:=55)> Public pass_set_door As String
        <DataMember, MaxStringLength(iLength:=55)> Public pass_set_zone As String
        <DataMember, MaxStringLength(iLength:=55)> Public pass_verification As String
        <DataMember> Public prompt_form_field_once_daily As Boolean
        <DataMember, MaxStringLength(iLength:=55)> Public reader_validation_sounds As String
        <DataMember> Public reauthentication_time As Integer
        <DataMember> Public require_biometric_on_exit As Boolean
        <DataMember> Public require_scan_for_badges As Boolean
        <DataMember> Public result_display_time As String
        <DataMember> Public rfid_debug_rfid As Boolean
        <DataMember> Public rfid_download_interval As Integer
        <DataMember> Public rfid_evaluation_interval As Integer
        <DataMember> Public rfid_number_of_null_values_to_average_scans As Integer
        <DataMember> Public rfid_number_of_trailing_null_values_to_cut As Integer
        <DataMember> Public rfid_outside_scans_to_average_for_same_side As Integer
        <DataMember> Public rfid_require_activity_from_both_entry_and_exit As Boolean
        <DataMember> Public rfid_same_side_entry_check_under As Double
        <DataMember> Public rfid_smoothing_coefficient As Double
        <DataMember> Public rfid_trend_interval_timeout As Integer
        <DataMember> Public rfid_trend_percentage_threshold As Integer
        <DataMember> Public rfid_trend_threshold_min_scans As Integer
        <DataMember> Public search_employee_no_instead_of_badge_no As Boolean
        <DataMember> Public set_manway_from_tags As Boolean
        ''' <summary>
        ''' Stored cut to 16 characters.
        ''' </summary>
        <DataMember, MaxStringLength(iLength:=16)> Public setup_password As String
        <DataMember> Public show_and_sort_by_last_reader_scan As Boolean
        <DataMember> Public show_search_users As Boolean
        <DataMember> Public smartcard_type As Integer
        <DataMember> Public soft_anti_passback_enabled As Boolean
        <DataMember> Public soft_anti_passback_interval As Integer
        <DataMember> Public ssl_protocol As Integer
        <DataMember> Public startup_mode As String
        <DataMember> Public status_access_denied As String
        <DataMember> Public status_access_granted_entry As String
        <DataMember> Public status_access_granted_exit As String
        <DataMember> Public status_anti_passback As String
        <DataMember> Public status_soft_anti_passback As String
        <DataMember> Public status_user_not_found As String
        <DataMember> Public swipe_to_muster As Boolean
        <DataMember> Public sync_device_time_to_server As Boolean
        <DataMember> Public text_size As Integer
        ''' <summary>
        ''' Holds an emEvaluationMethod value as a plain Integer.
        ''' </summary>
        <DataMember> Public trend_evaluation_method As Integer
        <DataMember> Public use_barcode As Boolean
        <DataMember> Public use_fp_for_enroll As Boolean
        <DataMember> Public use_fp_for_verify As Boolean
        <DataMember> Public use_logo_file As Boolean
        <DataMember> Public use_ocr_scan As Boolean
        <DataMember> Public use_smartcard As Boolean
        <DataMember> Public use_text_size As Boolean
        <DataMember> Public use_timekeeping As Boolean
        <DataMember> Public validate_biometric_from_card As Boolean
        <DataMember> Public verification_methods As String
        <DataMember> Public visitor_badge_types As String
        <DataMember> Public visitor_name_entry As Boolean
        <DataMember> Public visitor_profile_id As Integer
        <DataMember> Public wipe_handheld_mins As Integer
        ''' <summary>
        ''' Holds the JSON made by SerializedJsonSettings. It is left out of that JSON itself, so it
        ''' never nests.
        ''' </summary>
        <DataMember> Public json_settings As String
        ''' <summary>
        ''' From here on the fields are not columns of reader_profiles. They are read from
        ''' json_settings, or from the row only when a query joins them in and bAllFields is set.
        ''' BaseData's equality ignores them.
        ''' </summary>
        <DataMember, FieldNotSynchronized> Public activity_wipe_time As Integer
        <DataMember, FieldNotSynchronized> Public allow_change_muster_site As Boolean
        <DataMember, FieldNotSynchronized> Public bio_algorithm As Integer
        <DataMember, FieldNotSynchronized> Public bio_extractor_type As Integer
        <DataMember, FieldNotSynchronized> Public bio_matcher_type As Integer
        ''' <summary>
        ''' Not convertible, so Fill rebuilds it by serializing the parsed JSON array again and
        ''' deserializing the text as List(Of CompanyColors). It stays Nothing when the JSON lacks
        ''' it or holds null.
        ''' </summary>
        <DataMember, FieldNotSynchronized> Public company_validation_colors As List(Of CompanyColors)
        <DataMember, FieldNotSynchronized> Public confirm_reader_logout As Boolean
        <DataMember, FieldNotSynchronized> Public custom_present_badge As String
        ''' <summary>
        ''' Initial values such as this 1, online_timeout 2000,
        ''' server_connection_check_time_interval 10 and small_img_size 200 stay in place when
        ''' json_settings lacks the name or holds null for it.
        ''' </summary>
        <DataMember, FieldNotSynchronized> Public device_time_sync_max_difference As Integer = 1
        <DataMember, FieldNotSynchronized> Public disable_muster_zone_setting As Boolean
        <DataMember, FieldNotSynchronized> Public doors_selected As String
        <DataMember, FieldNotSynchronized> Public enable_entry_exit_item As Boolean
        <DataMember, FieldNotSynchronized> Public enable_gender_filter As Boolean
        <DataMember, FieldNotSynchronized> Public enable_live_validation As Boolean
        <DataMember, FieldNotSynchronized> Public enable_location_tracking As Boolean
        <DataMember, FieldNotSynchronized> Public enable_panic_alert As Boolean
        <DataMember, FieldNotSynchronized> Public enable_random_challenge As Boolean
        <DataMember, FieldNotSynchronized> Public enable_small_img As Boolean
        <DataMember, FieldNotSynchronized> Public enable_vehicle_multi_scan As Boolean
        <DataMember, FieldNotSynchronized> Public hard_anti_passback_interval As Integer
        <DataMember, FieldNotSynchronized> Public ignore_messages As Boolean
        <DataMember, FieldNotSynchronized> Public keep_device_screen_on As Boolean
        <DataMember, FieldNotSynchronized> Public live_validation_type As Integer
        <DataMember, FieldNotSynchronized> Public max_activity_size As Integer
        <DataMember, FieldNotSynchronized> Public max_scan_history_count As Integer
        <DataMember, FieldNotSynchronized> Public multi_user_submit_from_external As Boolean
        <DataMember, FieldNotSynchronized> Public muster_auto_logout_enabled As Boolean
        <DataMember, FieldNotSynchronized> Public need_pass_exit_app As Boolean
        <DataMember, FieldNotSynchronized> Public need_pass_lock_mode As Boolean
        <DataMember, FieldNotSynchronized> Public need_pass_lockscreen As Boolean
        <DataMember, FieldNotSynchronized> Public need_pass_settings As Boolean
        <DataMember, FieldNotSynchronized> Public online_timeout As Integer = 2000
        <DataMember, FieldNotSynchronized> Public override_denied_access_in_events As Boolean
        <DataMember, FieldNotSynchronized> Public panic_alert_settings As String
        <DataMember, FieldNotSynchronized> Public pass_exit_app As String
        <DataMember, FieldNotSynchronized> Public pass_lock_mode As String
        <DataMember, FieldNotSynchronized> Public pass_lockscreen As String
        <DataMember, FieldNotSynchronized> Public pass_settings As String
        ''' <summary>
        ''' Not-synchronized settings without an initial value, like this one, read 0, False or
        ''' Nothing when the JSON lacks them.
        ''' </summary>
        <DataMember, FieldNotSynchronized> Public pin_retry_count As Integer
        <DataMember, FieldNotSynchronized> Public random_challenge_pct As Integer
        <DataMember, FieldNotSynchronized> Public reader_login_by_group As Boolean
        <DataMember, FieldNotSynchronized> Public require_badge_on_enroll As Boolean
        <DataMember, FieldNotSynchronized> Public require_valid_badge_for_access As Boolean
        <DataMember, FieldNotSynchronized> Public send_full_pictures As Boolean
        <DataMember, FieldNotSynchronized> Public send_only_sha256_credential As Boolean
        <DataMember, FieldNotSynchronized> Public server_connection_check_time_interval As Integer = 10
        <DataMember, FieldNotSynchronized> Public server_connection_status_colors As String
        <DataMember, FieldNotSynchronized> Public server_offline_display_buffer_time As Integer
        <DataMember, FieldNotSynchronized> Public set_doors_based_on_handheld_gps_location As Boolean
        <DataMember, FieldNotSynchronized> Public show_search_filter As Boolean
        <DataMember, FieldNotSynchronized> Public small_img_size As Integer = 200
        <DataMember, FieldNotSynchronized> Public uhf_epc_parse As Boolean
        <DataMember, FieldNotSynchronized> Public uhf_validation As Boolean
        <DataMember, FieldNotSynchronized> Public uhf_validation_code As String
        ''' <summary>
        ''' The JSON name is matched by this exact spelling, capital S included, because Fill looks
        ''' it up with ContainsKey on the parsed dictionary.
        ''' </summary>
        <DataMember, FieldNotSynchronized> Public use_custom_colors_for_server_connection_Status As Boolean
        <DataMember, FieldNotSynchronized> Public use_mrz_scan As Boolean
        <DataMember, FieldNotSynchronized> Public user_access_count_validation_settings As String
        <DataMember, FieldNotSynchronized> Public validate_scanned_ids As Boolean
        <DataMember, FieldNotSynchronized> Public zkteco_1n_match_threshold As Integer
        <DataMember, FieldNotSynchronized> Public zkteco_debug As Boolean
        <DataMember, FieldNotSynchronized> Public zkteco_enabled As Boolean
        <DataMember, FieldNotSynchronized> Public zkteco_liveness_score As Integer
        ''' <summary>
        ''' Every field above is saved into and read back from json_settings by its field name, so
        ''' renaming a field loses its stored value.
        ''' </summary>
        <DataMember, FieldNotSynchronized> Public zkteco_min_face_quality As Integer

        ''' <summary>trend_evaluation_method</summary>
        Public Enum emEvaluationMethod
            ''' <summary>
            ''' trend_evaluation_method is a plain Integer, so compare it with these values through
            ''' CInt. The field itself can hold other numbers.
            ''' </summary>
            emCenterOfMass = 0
            emSmoothing = 1
        End Enum

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            ' Fill resolves to the override below, so both constructors read json_settings as well
            ' as the columns.
            Fill(dr)
            ' FillNotSynchronized sets only names the row holds with a value, and the JSON step
            ' skips exactly those names, so the two never set the same field.
            If bAllFields Then FillNotSynchronized(dr)
        End Sub

        ''' <summary>The columns, then the settings kept only in json_settings.</summary>
        Public Overrides Sub Fill(dr As DataRow)
            ' Columns come first, so json_settings itself is loaded from the row before it is
            ' parsed.
            MyBase.Fill(dr)
            ' A NULL, missing or empty json_settings leaves every setting at its column value or
            ' initial value.
            If String.IsNullOrEmpty(json_settings) Then Exit Sub
            Dim js As New Web.Script.Serialization.JavaScriptSerializer
            ' A JSON object arrives as this dictionary, with its values as .NET primitives or
            ' nested collections.
            Dim ht As Dictionary(Of String, Object) = js.DeserializeObject(json_settings)
            For Each f As Reflection.FieldInfo In GetSettingFields()
                ' A JSON value is used only when it is not null and the row has no usable value
                ' for that name, so a non-NULL column always wins. Example: a row with text_size
                ' 12 and JSON 14 keeps 12; with the column NULL it takes 14.
                If ht.ContainsKey(f.Name) AndAlso ht(f.Name) IsNot Nothing AndAlso (Not dr.Table.Columns.Contains(f.Name) OrElse IsDBNull(dr(f.Name))) Then
                    Dim o As Object = ht(f.Name)
                    If f.FieldType Is GetType(Byte()) Then
                        ' SerializedJsonSettings writes byte arrays as Base64, so this restores
                        ' them.
                        o = Convert.FromBase64String(o)
                    ElseIf TypeOf o Is IConvertible Then
                        ' Numbers, strings and booleans are converted to the field's type in the
                        ' invariant culture; for example, a JSON 2000 is read as Integer for
                        ' online_timeout.
                        o = Convert.ChangeType(o, f.FieldType, Globalization.CultureInfo.InvariantCulture)
                    Else
                        ' Anything else, such as the array behind company_validation_colors, is
                        ' turned back into JSON text and deserialized straight into the field's
                        ' type.
                        o = js.Deserialize(js.Serialize(o), f.FieldType)
                    End If
                    ' SetValue needs the object to match the field's type, which is why every
                    ' branch above converts first; a boxed Long would not go into an Integer
                    ' field.
                    f.SetValue(Me, o)
                End If
            Next
        End Sub

        ''' <summary>Every setting of the profile as one JSON object (what json_settings holds).</summary>
        Public Function SerializedJsonSettings() As String
            ' Column settings are included as well as the others, so the JSON holds a full copy of
            ' the profile's settings.
            Dim ht As New Dictionary(Of String, Object)
            For Each f As Reflection.FieldInfo In GetSettingFields()
                Dim o As Object = f.GetValue(Me)
                ' Byte arrays become Base64 strings, the form Fill converts back. Other values,
                ' Nothing included, go in as they are, and Nothing comes out as JSON null.
                ht(f.Name) = If(TypeOf o Is Byte(), Convert.ToBase64String(o), o)
            Next
            ' MaxJsonLength is raised to its maximum so a large logo_file or long SQL text does
            ' not make the serializer throw.
            Return New Web.Script.Serialization.JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}.Serialize(ht)
        End Function

        Private Function GetSettingFields() As IEnumerable(Of Reflection.FieldInfo)
            ' The DeclaringType test leaves out BaseData's fields, such as id and lstDependencies,
            ' and any fields a subclass adds. The name test keeps json_settings out of its own
            ' JSON. Fill and SerializedJsonSettings both use this same set.
            Return Me.GetType.GetFields.Where(Function(f) f.DeclaringType Is GetType(ReaderProfileData) AndAlso f.Name <> "json_settings")
        End Function
    End Class

    ''' <summary>The validation colors and messages a reader shows for one company's users; one entry per company.</summary>
    <Serializable, DataContract>
    Public Class CompanyColors
        ''' <summary>
        ''' The only value that Equals and GetHashCode look at; it is -1 until set.
        ''' </summary>
        <DataMember> Public company_id As Integer = -1
        <DataMember> Public company_name As String
        <DataMember> Public valid_fore As Integer
        <DataMember> Public valid_back As Integer
        <DataMember> Public invalid_fore As Integer
        <DataMember> Public invalid_back As Integer
        <DataMember> Public granted_message As String
        <DataMember> Public denied_message As String

        Public Overrides Function Equals(obj As Object) As Boolean
            ' Two entries for the same company are equal whatever their colors or messages, so
            ' list searches and dictionaries treat them as one company.
            Return TypeOf obj Is CompanyColors AndAlso CType(obj, CompanyColors).company_id = company_id
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Matches Equals, which compares company_id only.
            Return company_id
        End Function
    End Class
End Namespace
