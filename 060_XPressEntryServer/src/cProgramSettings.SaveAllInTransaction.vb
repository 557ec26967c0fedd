' Writes every program setting held in memory in m_SettingsVariables to the database as one
' all-or-nothing unit. SaveAllSettingsInTransaction opens a single connection from m_db and begins
' one transaction. It then passes that connection and transaction to SaveSettingToDB for each key
' and value, in a fixed sequence. The first call that returns False ends the method early: because
' that Return sits inside the Try, the Finally block still runs with bSuccess False and rolls back
' every write made so far. The transaction is committed only after all the calls succeed. The
' Finally block then disposes the transaction and closes and disposes the connection.
Imports Ralvaria.Utilities

Partial Public Class cProgramSettings

    ''' <summary>
    ''' Takes no arguments and returns nothing, so the outcome is settled inside the method and is
    ''' not passed back. Commit or rollback depends only on bSuccess when Finally runs. The method
    ''' reads m_db and m_SettingsVariables, which are fields of this partial class declared
    ''' elsewhere, and it changes neither of them.
    ''' </summary>
    Public Sub SaveAllSettingsInTransaction()
        'Save all settings

        Dim strMessage = ""
        ' This is the only flag Finally consults to choose between commit and rollback. It starts
        ' False so that any exit before the assignment at the end of the Try rolls back. That
        ' includes an early Return from a failed save and an exception thrown anywhere.
        Dim bSuccess = False

        ' Declared outside the Try and set to Nothing so the Finally block can tell whether the
        ' object was ever created. If CreateDbConnection throws, both this and the transaction
        ' stay Nothing, and Finally has nothing to clean up.
        Dim cn As System.Data.Common.DbConnection = Nothing
        ' Stays Nothing until BeginTransaction succeeds. When Open or BeginTransaction throws,
        ' Finally skips the commit/rollback branch entirely and only closes and disposes the
        ' connection.
        Dim tran As System.Data.Common.DbTransaction = Nothing
        Try
            ' The connection comes from m_db, and strMessage is handed along with the request. If
            ' this returns Nothing, the following Open raises a NullReferenceException, which the
            ' Catch turns into a rollback path with nothing to roll back.
            cn = m_db.CreateDbConnection(strMessage)
            ' ADO.NET needs an open connection before a transaction can be started on it, so Open
            ' must come before BeginTransaction.
            cn.Open()
            ' One transaction covers the whole batch. Every later save receives both cn and tran,
            ' so each write is enlisted in it, and the whole sequence becomes visible together on
            ' commit or vanishes together on rollback.
            tran = cn.BeginTransaction

            ' Every save follows the same shape: a key string, the value from m_SettingsVariables,
            ' strMessage, the shared connection, and the shared transaction. A False result ends
            ' the method. For example, if the fifth call (xpress_entry_server_ssl_port) fails, the
            ' four writes before it are rolled back and no later key is attempted.
            If Not SaveSettingToDB("wiegand_format_file_data", m_SettingsVariables.WiegandFormatData, strMessage, cn, tran) Then
                ' Return inside a Try still runs the Finally block. Since bSuccess is still False
                ' at this point, leaving here rolls the transaction back rather than committing a
                ' partial set.
                Return
            End If
            If Not SaveSettingToDB("create_emergency_user_at_muster", m_SettingsVariables.CreateEmergencyUserAtMuster, strMessage, cn, tran) Then
                Return
            End If
            ' Key strings do not always mirror the property names. Here the key has no leading
            ' "b", while the property is BAllowEditingExternalData. Neither name can be derived
            ' from the other, so both must be edited together when a setting is renamed.
            If Not SaveSettingToDB("allow_editing_external_data", m_SettingsVariables.BAllowEditingExternalData, strMessage, cn, tran) Then
                Return
            End If
            ' The server listening ports are saved one key each. The values go in exactly as held
            ' in memory, and any conversion to the stored form is left to SaveSettingToDB.
            If Not SaveSettingToDB("xpress_entry_server_port", m_SettingsVariables.XPressEntryServerPort, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("xpress_entry_server_ssl_port", m_SettingsVariables.XPressEntryServerSSLPort, strMessage, cn, tran) Then
                Return
            End If
            ' The websocket settings are saved as three keys: thumbprint, enabled flag and push
            ' interval. The thumbprint comes from SSLCertThumbprint, a property whose name does
            ' not mention websockets.
            If Not SaveSettingToDB("websocket_cert_thumbprint", m_SettingsVariables.SSLCertThumbprint, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("websocket_ssl_enabled", m_SettingsVariables.WebSocketSSL, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("websocket_push_interval", m_SettingsVariables.WebSocketPushInterval, strMessage, cn, tran) Then
                Return
            End If
            ' The general SSL flag and the allowance for plain HTTP while SSL is on are saved as
            ' separate keys. This method does not check whether the two values agree with each
            ' other.
            If Not SaveSettingToDB("ssl_enabled", m_SettingsVariables.SSLEnabled, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("allow_http_while_ssl", m_SettingsVariables.AllowHTTPWhileSSL, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("use_legacy_http_server", m_SettingsVariables.UseLegacyHTTPServer, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("xpress_entry_web_occupancy_port", m_SettingsVariables.WebOccupancyPort, strMessage, cn, tran) Then
                Return
            End If
            ' The badge auto-generation options follow: printing, turning generation off,
            ' incrementing, decimal versus hex, and a min/max range. Min and max are written as
            ' two independent keys, and any relation between them is not enforced here.
            If Not SaveSettingToDB("auto_print_on_enroll", m_SettingsVariables.AutoPrintOnEnroll, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("auto_generate_off", m_SettingsVariables.AutoGenerateOff, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("auto_increment_badge", m_SettingsVariables.AutoIncrementBadge, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("auto_generate_decimal", m_SettingsVariables.AutoGenerateDecimal, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("auto_generate_hex", m_SettingsVariables.AutoGenerateHex, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("auto_generate_min", m_SettingsVariables.AutoGenerateMin, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("auto_generate_max", m_SettingsVariables.AutoGenerateMax, strMessage, cn, tran) Then
                Return
            End If
            ' The list of user fields excluded from sync is saved in whatever form the property
            ' already holds. Unlike the UDF and size values further down, this one is passed with
            ' no conversion call.
            If Not SaveSettingToDB("user_fields_not_to_sync", m_SettingsVariables.UserFieldsNotToSync, strMessage, cn, tran) Then
                Return
            End If
            ' The generic key "limit" maps to Limit and "pagination" maps to IPagination. The key
            ' string alone identifies the stored value, so it must stay in step with wherever
            ' these settings are read back.
            If Not SaveSettingToDB("limit", m_SettingsVariables.Limit, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("pagination", m_SettingsVariables.IPagination, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("use_expiration_dtp", m_SettingsVariables.BUseExpirationDTP, strMessage, cn, tran) Then
                Return
            End If
            ' The auto-exit settings are saved as three keys: exit after a time, exit without
            ' activity and the badge type IDs. The key "auto_exit_without_activity" is shorter
            ' than its property, AutoExitWithoutBadgeActivity.
            If Not SaveSettingToDB("exit_user_after_time", m_SettingsVariables.ExitUserAfterTime, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("auto_exit_without_activity", m_SettingsVariables.AutoExitWithoutBadgeActivity, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("auto_exit_badge_type_ids", m_SettingsVariables.AutoExitBadgeTypeIDs, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("main_app_function", m_SettingsVariables.MainAppFunction, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("require_admin_to_add_edit", m_SettingsVariables.RequireAdminToAddEdit, strMessage, cn, tran) Then
                Return
            End If
            ' The ODS connection details (server, port, user, password, host) are written as five
            ' consecutive keys. If any one fails, none of the five persist, because they share the
            ' transaction with everything else.
            If Not SaveSettingToDB("ods_server", m_SettingsVariables.ODSServer, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("ods_server_port", m_SettingsVariables.ODSServerPort, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("ods_user", m_SettingsVariables.ODSUser, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("ods_pass", m_SettingsVariables.ODSPass, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("ods_host", m_SettingsVariables.ODSHost, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("require_reader_credentials", m_SettingsVariables.RequireReaderCredentials, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("default_badge_type", m_SettingsVariables.IDefaultBadgeType, strMessage, cn, tran) Then
                Return
            End If
            ' The nc_ keys hold display names in singular and plural pairs. Note that
            ' "nc_plural_company" is fed from NCPluralCompanies, so the key and property spellings
            ' differ here.
            If Not SaveSettingToDB("nc_door", m_SettingsVariables.NCDoor, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("nc_user", m_SettingsVariables.NCUser, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("nc_zone", m_SettingsVariables.NCZone, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("nc_company", m_SettingsVariables.NCCompany, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("nc_plural_door", m_SettingsVariables.NCPluralDoor, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("nc_plural_user", m_SettingsVariables.NCPluralUser, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("nc_plural_zone", m_SettingsVariables.NCPluralZone, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("nc_plural_company", m_SettingsVariables.NCPluralCompanies, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("nc_first_name", m_SettingsVariables.NCFirstName, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("nc_last_name", m_SettingsVariables.NCLastName, strMessage, cn, tran) Then
                Return
            End If
            ' The ten user-defined field values are converted with ToString before saving, while
            ' most other settings are passed as is. The stored value is therefore whatever text
            ' each object's ToString produces, and the keys are numbered xpe_ncudf1 to xpe_ncudf10
            ' in step with UDF1 to UDF10.
            If Not SaveSettingToDB("xpe_ncudf1", m_SettingsVariables.UDF1.ToString(), strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("xpe_ncudf2", m_SettingsVariables.UDF2.ToString(), strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("xpe_ncudf3", m_SettingsVariables.UDF3.ToString(), strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("xpe_ncudf4", m_SettingsVariables.UDF4.ToString(), strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("xpe_ncudf5", m_SettingsVariables.UDF5.ToString(), strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("xpe_ncudf6", m_SettingsVariables.UDF6.ToString(), strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("xpe_ncudf7", m_SettingsVariables.UDF7.ToString(), strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("xpe_ncudf8", m_SettingsVariables.UDF8.ToString(), strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("xpe_ncudf9", m_SettingsVariables.UDF9.ToString(), strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("xpe_ncudf10", m_SettingsVariables.UDF10.ToString(), strMessage, cn, tran) Then
                Return
            End If
            ' The three BDFWithType values are also stored through ToString, under the keys
            ' xpe_ncbdf1 to xpe_ncbdf3.
            If Not SaveSettingToDB("xpe_ncbdf1", m_SettingsVariables.BDFWithType1.ToString(), strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("xpe_ncbdf2", m_SettingsVariables.BDFWithType2.ToString(), strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("xpe_ncbdf3", m_SettingsVariables.BDFWithType3.ToString(), strMessage, cn, tran) Then
                Return
            End If
            ' The highlight switch is saved first, then three durations and three colors. Each
            ' pair shares a suffix, so duration_1 goes with color_1, and so on.
            If Not SaveSettingToDB("highlight_occupants", m_SettingsVariables.HighlightOccupants, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("occupant_highlight_duration_1", m_SettingsVariables.OccupantHighlightDuration_1, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("occupant_highlight_duration_2", m_SettingsVariables.OccupantHighlightDuration_2, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("occupant_highlight_duration_3", m_SettingsVariables.OccupantHighlightDuration_3, strMessage, cn, tran) Then
                Return
            End If
            ' ToArgb packs a color into one 32-bit Integer with alpha in the top byte. For
            ' example, opaque red has alpha 255, red 255, green 0 and blue 0, which gives
            ' &HFFFF0000, read as -65536 in a signed Integer. That integer is what gets stored,
            ' not a color name.
            If Not SaveSettingToDB("occupant_highlight_color_1", m_SettingsVariables.OccupantHighlightColor_1.ToArgb, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("occupant_highlight_color_2", m_SettingsVariables.OccupantHighlightColor_2.ToArgb, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("occupant_highlight_color_3", m_SettingsVariables.OccupantHighlightColor_3.ToArgb, strMessage, cn, tran) Then
                Return
            End If
            ' The database name is itself written as a setting row, through the same connection
            ' and transaction as the rest.
            If Not SaveSettingToDB("database_name", m_SettingsVariables.SDatabaseName, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("update_user_current_zone_on_verify", m_SettingsVariables.UpdateUserCurrentZoneOnVerify, strMessage, cn, tran) Then
                Return
            End If
            ' Five log levels are saved, one per component: data manager, desktop, RFID, service
            ' and handheld. Each has its own key, so a failure on any of them rolls back the whole
            ' batch like any other key.
            If Not SaveSettingToDB("data_manager_log_level", m_SettingsVariables.ILogLevelDataManager, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("desktop_log_level", m_SettingsVariables.ILogLevelDesktop, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("rfid_log_level", m_SettingsVariables.ILogLevelRFID, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("service_log_level", m_SettingsVariables.ILogLevelService, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("handheld_log_level", m_SettingsVariables.ILogLevelHandheld, strMessage, cn, tran) Then
                Return
            End If
            ' The data manager settings list is not passed directly. It is first run through
            ' modGeneral.SerializeDatatoB64, and the resulting text is what SaveSettingToDB
            ' receives. Changing the list's shape therefore affects this stored string.
            If Not SaveSettingToDB("data_manager_settings_list", modGeneral.SerializeDatatoB64(m_SettingsVariables.DataManagerSettingsList), strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("sync_data_manager_activities", m_SettingsVariables.SyncDataManagerActivities, strMessage, cn, tran) Then
                Return
            End If
            ' This value is written from the in-memory copy like every other key, so whatever
            ' m_SettingsVariables holds when the method runs replaces the stored value.
            If Not SaveSettingToDB("last_xpe_activity", m_SettingsVariables.LastXPEActivity, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("reader_default_data_filename", m_SettingsVariables.SReaderDefaultDataFilename, strMessage, cn, tran) Then
                Return
            End If
            ' The timestamp is passed as the raw property value. Its formatting for storage is
            ' left to SaveSettingToDB.
            If Not SaveSettingToDB("reader_default_data_timestamp", m_SettingsVariables.DtReaderDefaultDataTimestamp, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("http_timeout", m_SettingsVariables.IHttpTimeout, strMessage, cn, tran) Then
                Return
            End If
            ' The key "user_rn_exchange" is fed from BUseRNExchange, another spot where the key
            ' and property spellings differ.
            If Not SaveSettingToDB("freedom_key", m_SettingsVariables.SFreedomKey, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("user_rn_exchange", m_SettingsVariables.BUseRNExchange, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("enqueue_freedom_requests", m_SettingsVariables.BEnqueueFreedomRequests, strMessage, cn, tran) Then
                Return
            End If
            ' The four alert channel settings (messages, popups, email, text message) are saved as
            ' separate string keys.
            If Not SaveSettingToDB("alert_messages", m_SettingsVariables.SAlertMessages, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("alert_popups", m_SettingsVariables.SAlertPopups, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("alert_email", m_SettingsVariables.SAlertEmail, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("alert_text_message", m_SettingsVariables.SAlertTextMessage, strMessage, cn, tran) Then
                Return
            End If
            ' The display toggles for deleted records, external IDs and the external flag are
            ' saved here, followed by the employee number uniqueness flag.
            If Not SaveSettingToDB("show_deleted_records", m_SettingsVariables.BShowDeletedRecords, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_external_ids", m_SettingsVariables.BShowExternalIDs, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_external_flag", m_SettingsVariables.BShowExternalFlag, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("employee_no_uniqueness", m_SettingsVariables.BEmployeeNoUnique, strMessage, cn, tran) Then
                Return
            End If
            ' The log retention settings (maximum size, maximum age and purge interval in minutes)
            ' are saved together. This method applies no range checks to them.
            If Not SaveSettingToDB("max_log_size", m_SettingsVariables.IMaxLogSize, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("max_log_age", m_SettingsVariables.IMaxLogAge, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("log_purge_minutes", m_SettingsVariables.ILogPurgeMinutes, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("allow_guid_switching", m_SettingsVariables.BAllowGUIDSwitching, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_badge_types_crud", m_SettingsVariables.BShowBadgeTypesCRUD, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_bdf1", m_SettingsVariables.BShowBDF1, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_bdf2", m_SettingsVariables.BShowBDF2, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_bdf3", m_SettingsVariables.BShowBDF3, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_badge_numbers_in_occupancy_and_muster", m_SettingsVariables.ShowBadgeNumbersInOccupancyAndMuster, strMessage, cn, tran) Then
                Return
            End If
            ' The SMTP account and connection details come first. They are followed by four
            ' integer-backed options for authentication method, authentication option, SSL startup
            ' mode and security protocol, all stored in this order within the same transaction.
            If Not SaveSettingToDB("smtp_server", m_SettingsVariables.SSMTPServer, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("smtp_account_name", m_SettingsVariables.SSMTPAccountName, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("smtp_password", m_SettingsVariables.SSMTPPassword, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("smtp_port", m_SettingsVariables.SSMTPPort, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("smtp_from", m_SettingsVariables.SSMTPFrom, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("smtp_admin_email_address", m_SettingsVariables.SSMTPAdminEmailAddress, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("smtp_authentication_method", m_SettingsVariables.ISMTPAuthenticationMethod, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("smtp_authentication_option", m_SettingsVariables.ISMTPAuthenticationOption, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("smtp_ssl_startup_mode", m_SettingsVariables.ISMTPSslStartupMode, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("smtp_security_protocol", m_SettingsVariables.ISMTPSecurityProtocol, strMessage, cn, tran) Then
                Return
            End If
            ' The Twilio account, credentials, phone number, URL, download schedule time and SMS
            ' download flag are saved as six consecutive keys.
            If Not SaveSettingToDB("twilio_account_id", m_SettingsVariables.STwilioAccountId, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("twilio_auth", m_SettingsVariables.STwilioAuthentication, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("twilio_phone_number", m_SettingsVariables.STwilioPhoneNumber, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("twilio_url", m_SettingsVariables.STwilioUrl, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("twilio_download_schedule_time", m_SettingsVariables.STwilioDownloadScheduleTime, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("twilio_enable_sms_download", m_SettingsVariables.BTwilioEnableSMSDownload, strMessage, cn, tran) Then
                Return
            End If
            ' The notification texts and the muster notification switch are saved next. Three of
            ' these keys are response or cancel messages paired with the muster and SOS flows.
            If Not SaveSettingToDB("notification_muster_body", m_SettingsVariables.SNotificationMusterBody, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("notification_enable_muster", m_SettingsVariables.BNotificationEnableMuster, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("notification_muster_response", m_SettingsVariables.SNotificationMusterResponse, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("notification_sos_response", m_SettingsVariables.SNotificationSOSResponse, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("notification_muster_cancel", m_SettingsVariables.SNotificationMusterCancel, strMessage, cn, tran) Then
                Return
            End If
            ' The alert type chosen for each event (muster, RFID error, data manager error, panic)
            ' is stored under its own alert_type_ key.
            If Not SaveSettingToDB("alert_type_muster", m_SettingsVariables.IAlertTypeOnMuster, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("alert_type_rfid_error", m_SettingsVariables.IAlertTypeOnRFIDError, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("alert_type_dm_error", m_SettingsVariables.IAlertTypeOnDataManagerError, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("alert_type_panic", m_SettingsVariables.IAlertTypeOnPanic, strMessage, cn, tran) Then
                Return
            End If
            ' The RFID tuning values run from here through the Wiegand conversion flag. Note that
            ' "rfid_trend_interval" is fed from IRFIDTrendIntervalms, whose name carries a unit
            ' the key does not.
            If Not SaveSettingToDB("rfid_download_interval", m_SettingsVariables.IRFIDDownloadInterval, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("rfid_trend_interval", m_SettingsVariables.IRFIDTrendIntervalms, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("rfid_trend_percentage_threshold", m_SettingsVariables.IRFIDTrendPercentageThreshold, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("rfid_trend_threshold_min_scans", m_SettingsVariables.IRFIDTrendThresholdMinScans, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("rfid_smoothing_coefficient", m_SettingsVariables.DRFIDSmoothingCoefficient, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("rfid_evaluation_interval", m_SettingsVariables.IRFIDEvaluationInterval, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("rfid_evaluation_method", m_SettingsVariables.IRFIDEvaluationMethod, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("rfid_null_values_to_average_scans", m_SettingsVariables.IRFIDNullValuesToAverageScans, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("rfid_null_values_to_trim", m_SettingsVariables.IRFIDNullValuesToTrim, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("rfid_min_seconds_between_activities", m_SettingsVariables.IRFIDMinimumSecondsBetweenActivities, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("rfid_require_activity_from_entry_and_exit", m_SettingsVariables.BRFIDRequireActivityFromEntryAndExit, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("rfid_debug", m_SettingsVariables.BRFIDDebug, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("rfid_enable_wiegand_badge_conversion", m_SettingsVariables.BRFIDEnableWiegandBadgeConversion, strMessage, cn, tran) Then
                Return
            End If
            ' The display and caching toggles for the grids are saved here: last-seen time, server
            ' version cache, facility code, badge PIN and badge external ID.
            If Not SaveSettingToDB("display_time_since_last_seen_timestamp", m_SettingsVariables.BDisplayTimeSinceLastSeenTimeStamp, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("enable_server_version_cache", m_SettingsVariables.BEnableServerVersionCache, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_facility_code_in_grid", m_SettingsVariables.BShowFacilityCodeInGrid, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_badge_pin_in_grid", m_SettingsVariables.BShowBadgePINInGrid, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_badge_external_id_in_grid", m_SettingsVariables.BShowBadgeExternalIdInGrid, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("sync_users_without_badges", m_SettingsVariables.BSyncUsersWithoutBadges, strMessage, cn, tran) Then
                Return
            End If
            ' The key "enable_watch_lists" is fed from BWatchLists, so searching for the key text
            ' will not find the property.
            If Not SaveSettingToDB("enable_watch_lists", m_SettingsVariables.BWatchLists, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("interpret_raw_badge_enabled", m_SettingsVariables.BInterpretRawBadgeEnabled, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("interpret_raw_badge_seconds", m_SettingsVariables.IInterpretRawBadgeSeconds, strMessage, cn, tran) Then
                Return
            End If
            ' The service certificate is described by four keys: store name, store location, X509
            ' find type and find value. They are written together and persist or roll back
            ' together.
            If Not SaveSettingToDB("service_cert_store_name", m_SettingsVariables.ServiceCertStoreName, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("service_cert_store_location", m_SettingsVariables.ServiceCertStoreLocation, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("service_cert_x509_find_type", m_SettingsVariables.ServiceCertX509FindType, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("service_cert_find_value", m_SettingsVariables.ServiceCertFindValue, strMessage, cn, tran) Then
                Return
            End If
            ' The Mifare key A, key B and settings strings are saved unchanged from memory.
            If Not SaveSettingToDB("mifare_key_a", m_SettingsVariables.SMifareKeyA, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("mifare_key_b", m_SettingsVariables.SMifareKeyB, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("mifare_settings", m_SettingsVariables.SMifareSettings, strMessage, cn, tran) Then
                Return
            End If
            ' The muster email list, its enable flag and the muster report name are saved as three
            ' keys.
            If Not SaveSettingToDB("muster_emails", m_SettingsVariables.SMusterEmails, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("enable_muster_emails", m_SettingsVariables.BEnableMusterEmails, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("muster_report_name", m_SettingsVariables.SMusterReportName, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("print_visitor_badges_on_checkin", m_SettingsVariables.BPrintVisitorBadgesOnCheckin, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("badge_print_resolution", m_SettingsVariables.IBadgePrintResolution, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("fill_in_bad_badge_scans", m_SettingsVariables.BFillInBadBadgeScans, strMessage, cn, tran) Then
                Return
            End If
            ' The strict password flag and the expiration days are saved next to each other. The
            ' day count is stored as held, with no bounds applied here.
            If Not SaveSettingToDB("enforce_strict_password", m_SettingsVariables.BEnforceStrictPassword, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("password_expiration_days", m_SettingsVariables.IPasswordExpirationDays, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_door_gps_coordinates", m_SettingsVariables.BShowDoorGPSCoordinates, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_gps_columns_in_activity_history", m_SettingsVariables.BShowGPSColumnsInActivityHistory, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("time_between_email_batches", m_SettingsVariables.TimeBetweenEmailBatches, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("max_time_to_hold_email", m_SettingsVariables.IMaxTimeToHoldEmail, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("send_email_if_not_seen", m_SettingsVariables.ISendEmailIfNotSeen, strMessage, cn, tran) Then
                Return
            End If
            ' The data manager folder and the two default report locations are saved as paths
            ' exactly as held in memory.
            If Not SaveSettingToDB("data_manager_folder", m_SettingsVariables.DataManagerFolder, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("updated_default_report_location", m_SettingsVariables.UpdatedDefaultReportLocation, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("updated_default_report_files_location", m_SettingsVariables.UpdatedDefaultReportFilesLocation, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("thumbnail_quality", m_SettingsVariables.ThumbnailQuality, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("thumbnail_size", m_SettingsVariables.ThumbnailSize, strMessage, cn, tran) Then
                Return
            End If
            ' The handheld setup defaults are saved as five handheld_setup_ keys: device count,
            ' name prefix, door auto-creation, registration expiry and reader profile ID.
            If Not SaveSettingToDB("handheld_setup_number_devices", m_SettingsVariables.HandheldSetupNumberDevices, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("handheld_setup_prefix_name", m_SettingsVariables.HandheldSetupPrefixName, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("handheld_setup_auto_create_doors", m_SettingsVariables.HandheldSetupAutoCreateDoors, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("handheld_setup_registration_expires", m_SettingsVariables.HandheldSetupRegistrationExpires, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("handheld_setup_reader_profile_id", m_SettingsVariables.HandheldSetupReaderProfileID, strMessage, cn, tran) Then
                Return
            End If
            ' The server host name is saved first, then the registration-security flag and a run
            ' of show_ feature toggles.
            If Not SaveSettingToDB("server_hostname", m_SettingsVariables.ServerHostName, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("disable_less_secure_registration", m_SettingsVariables.DisableLessSecureRegistration, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_reader_merging", m_SettingsVariables.ShowReaderMerging, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_idscan_options", m_SettingsVariables.ShowIDScanOptions, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_reader_timezones", m_SettingsVariables.ShowReaderTimezones, strMessage, cn, tran) Then
                Return
            End If
            ' The timestamp display format string is saved as is, between the reader timezone
            ' toggle and the RFID toggle.
            If Not SaveSettingToDB("timestamp_display_format", m_SettingsVariables.TimestampDisplayFormat, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_rfid", m_SettingsVariables.ShowRFID, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_timezones", m_SettingsVariables.ShowTimezones, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_holidays", m_SettingsVariables.ShowHolidays, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_pre_registration", m_SettingsVariables.ShowPreRegistration, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_badge_layouts", m_SettingsVariables.ShowBadgeLayouts, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_muster_sites", m_SettingsVariables.ShowMusterSites, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_maps", m_SettingsVariables.ShowMaps, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("only_show_users_to_non_admin", m_SettingsVariables.OnlyShowUsersToNonAdmin, strMessage, cn, tran) Then
                Return
            End If
            ' The key "show_last_reader" is fed from ShowAndSortByLastReaderScan, another key that
            ' does not mirror its property name.
            If Not SaveSettingToDB("show_last_reader", m_SettingsVariables.ShowAndSortByLastReaderScan, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("allow_start_muster", m_SettingsVariables.AllowStartMuster, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("muster_users_in_muster_zones_on_start", m_SettingsVariables.MusterUsersInMusterZonesOnStart, strMessage, cn, tran) Then
                Return
            End If
            ' The three tile sizes are turned into text by SizeToString before saving. The stored
            ' form for each is whatever that helper returns, not the size object itself.
            If Not SaveSettingToDB("tile_image_size", SizeToString(m_SettingsVariables.TileImageSize), strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("muster_tile_size", SizeToString(m_SettingsVariables.MusterTileSize), strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("occupancy_tile_size", SizeToString(m_SettingsVariables.OccupancyTileSize), strMessage, cn, tran) Then
                Return
            End If
            ' The Let's Encrypt key, token, domains, email, account key and renewal period are
            ' saved as six consecutive keys inside the same transaction.
            If Not SaveSettingToDB("letsencrypt_key", m_SettingsVariables.LetsEncryptKey, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("letsencrypt_token", m_SettingsVariables.LetsEncryptToken, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("letsencrypt_domains", m_SettingsVariables.LetsEncryptDomains, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("letsencrypt_email", m_SettingsVariables.LetsEncryptEmail, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("letsencrypt_account_key", m_SettingsVariables.LetsEncryptAccountKey, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("letsencrypt_cert_renewal_period", m_SettingsVariables.LetsEncryptCertRenewalPeriod, strMessage, cn, tran) Then
                Return
            End If
            ' The auto-exit check interval and the maximum activity size are saved here, followed
            ' by the API v2 HTTP and HTTPS ports.
            If Not SaveSettingToDB("autoexit_check_in_seconds", m_SettingsVariables.AutoExitCheckInSeconds, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("max_activity_size", m_SettingsVariables.MaxActivitySize, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("api_v2_http_port", m_SettingsVariables.ApiV2HttpPort, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("api_v2_https_port", m_SettingsVariables.ApiV2HttpsPort, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("include_guid_in_dm_log", m_SettingsVariables.IncludeGUIDINDataManagerLog, strMessage, cn, tran) Then
                Return
            End If
            ' The zip file password is stored under its own key, taken directly from
            ' AES256ZipPassword.
            If Not SaveSettingToDB("aes256_zip_file_password", m_SettingsVariables.AES256ZipPassword, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("http_cache_age_limit", m_SettingsVariables.HTTPCacheAgeLimit, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("process_badge_activity_pairing", m_SettingsVariables.ProcessBadgeActivityPairing, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("require_sha256_credentials", m_SettingsVariables.RequireSHA256Credentials, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("validate_data", m_SettingsVariables.ValidateData, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("queue_reader_updates_for_handheld_status", m_SettingsVariables.QueueReaderUpdatesForHandheldStatus, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_door_external_data_2", m_SettingsVariables.BShowDoorExternalData2, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("disable_user_occupancy", m_SettingsVariables.BDisableUserOccupancy, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("process_alpha_numerical_badge", m_SettingsVariables.ProcessAlphaNumericalBadge, strMessage, cn, tran) Then
                Return
            End If
            ' The access count reset flag goes under "enable_user_access_count_reset", and its
            ' interval goes under "user_access_count_reset_time", fed from
            ' IUserAccessCountResetTimer.
            If Not SaveSettingToDB("enable_user_access_count_reset", m_SettingsVariables.BEnableUserAccessCountReset, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("user_access_count_reset_time", m_SettingsVariables.IUserAccessCountResetTimer, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("show_freedom_reader_form", m_SettingsVariables.BShowFreedomReaderForm, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("enable_vehicles", m_SettingsVariables.BEnableVehicles, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("enable_gender_field", m_SettingsVariables.BEnableGenderField, strMessage, cn, tran) Then
                Return
            End If
            ' The web path and the nginx options (easy setup, HTTP allowance and port, HTTPS use
            ' and port, certificate and key paths) are saved as a block. These properties use a
            ' lower-case prefix, unlike most others.
            If Not SaveSettingToDB("web_path", m_SettingsVariables.sWebPath, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("nginx_easy_setup", m_SettingsVariables.bNginxEasySetup, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("nginx_allow_http", m_SettingsVariables.bNginxAllowHttp, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("nginx_http_port", m_SettingsVariables.iNginxHttpPort, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("nginx_use_https", m_SettingsVariables.bNginxUseHttps, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("nginx_https_port", m_SettingsVariables.iNginxHttpsPort, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("nginx_certificate_path", m_SettingsVariables.sNginxCertificatePath, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("nginx_certificate_key_path", m_SettingsVariables.sNginxCertificateKeyPath, strMessage, cn, tran) Then
                Return
            End If
            ' The three events filter hide flags are the last keys saved. After this call
            ' succeeds, control falls through to the success flag.
            If Not SaveSettingToDB("hide_events_companies_filter", m_SettingsVariables.BHideEventsCompaniesFilter, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("hide_events_groups_filter", m_SettingsVariables.BHideEventsGroupsFilter, strMessage, cn, tran) Then
                Return
            End If
            If Not SaveSettingToDB("hide_events_users_filter", m_SettingsVariables.BHideEventsUsersFilter, strMessage, cn, tran) Then
                Return
            End If
            ' This line is reached only when every SaveSettingToDB call above has returned True.
            ' It is the only place bSuccess becomes True, which is what lets Finally commit.
            bSuccess = True
        Catch ex As Exception
            ' Any exception lands here, whether from CreateDbConnection, Open, BeginTransaction or
            ' a save. The flag is forced False so that Finally rolls back if a transaction exists.
            bSuccess = False
            ' The message from the exception replaces whatever text strMessage held from earlier
            ' calls.
            strMessage = ex.Message
        Finally
            ' The transaction is Nothing when the failure came before BeginTransaction finished.
            ' In that case there is nothing to commit or roll back, and only the connection
            ' cleanup below runs.
            If tran IsNot Nothing Then
                ' This is the single decision point. A True flag commits every key written above,
                ' and a False flag from an early Return or an exception rolls them all back.
                If bSuccess Then
                    'Commit
                    tran.Commit()

                Else

                    'Rollback
                    tran.Rollback()

                End If
                'Dispose tran
                tran.Dispose()
                ' Setting the transaction to Nothing after Dispose makes the final transaction
                ' check at the end of Finally skip its body on this path.
                tran = Nothing
            End If
            'Dispose cn
            If cn IsNot Nothing Then
                ' Close runs only when the connection is in the Open state. A connection whose
                ' Open call threw is still disposed on the next line.
                If cn.State = ConnectionState.Open Then cn.Close()
                cn.Dispose()
                ' Setting the connection to Nothing after disposal keeps later code in this block
                ' from touching the disposed object.
                cn = Nothing
            End If
            'Just as double secure, null the dispose again anyways!
            If tran IsNot Nothing Then
                tran.Dispose()
                tran = Nothing
            End If
        End Try

    End Sub


End Class
