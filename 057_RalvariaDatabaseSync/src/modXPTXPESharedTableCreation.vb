Imports System.Data.Common
Imports Ralvaria.Utilities

Public Module modXPTXPESharedTableCreation

    ''' <summary>
    ''' Fills g_htTableVersions and g_htTableCreateStatements with one entry per shared table. Each
    ''' version is written through the indexer, which replaces any existing value. Each statement is
    ''' added with Add.
    ''' </summary>
    Public Sub RunSharedCreationStatements()

        ' Every column list here begins with id INTEGER PRIMARY KEY, which makes id an alias of
        ' the SQLite rowid. Every list ends with the record_dirty and record_created flags, both
        ' BOOLEAN DEFAULT 0 NOT NULL.
        g_htTableVersions("users") = 12
        ' Only the column list is stored, without CREATE TABLE or the table name. first_name and
        ' last_name use COLLATE NOCASE, so comparisons and sorting on them ignore ASCII case.
        g_htTableCreateStatements.Add("users", "(id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0,external_id VARCHAR(255), external_data VARCHAR(255), external_data_2 VARCHAR(255), updated_at TICKS,current_zone_id INTEGER(11), current_zone_timestamp TICKS,last_seen_reader_id INTEGER(11),last_seen_timestamp TICKS,zone_updated_at TICKS, current_room_id INTEGER(11),current_location_id INTEGER(11),deleted_at TICKS,guid VARCHAR(255),employee_no VARCHAR(55),active BOOLEAN DEFAULT 1 NOT NULL,first_name VARCHAR(255) COLLATE NOCASE,last_name VARCHAR(255) COLLATE NOCASE,mi VARCHAR(255),login VARCHAR(255),company_id INTEGER(11),email VARCHAR(255) DEFAULT '',telephone VARCHAR(255),crypted_password VARCHAR(40),salt VARCHAR(40),created_by INTEGER(11),updated_by INTEGER(11),created_at TICKS,role_id INTEGER(11),remember_token VARCHAR(255),remember_token_expires_at TICKS,picture_id INTEGER(11),drivers_license_number VARCHAR(255),drivers_license_state VARCHAR(255),telephone_cell VARCHAR(255),address_country VARCHAR(255),address_zip VARCHAR(255),address_city VARCHAR(255),address_state VARCHAR(255),title VARCHAR(255),salutation VARCHAR(255),gender VARCHAR(255),address_line_1 VARCHAR(255),address_line_2 VARCHAR(255),state VARCHAR(25),emergency_creation BOOLEAN DEFAULT 0 NOT NULL,start_date TICKS,end_date TICKS,watch_list_id INTEGER(11),alerts_on_data_manager BOOLEAN DEFAULT 0 NOT NULL,alerts_on_muster BOOLEAN DEFAULT 0 NOT NULL,alerts_on_rfid BOOLEAN DEFAULT 0 NOT NULL,alerts_on_panic BOOLEAN DEFAULT 0 NOT NULL,is_visitor BOOLEAN DEFAULT 0 NOT NULL,is_host BOOLEAN DEFAULT 0 NOT NULL,host_id INTEGER DEFAULT NULL, nda_signed BOOLEAN DEFAULT 0 NOT NULL, raw_scan TEXT,fp1 BLOB,fp2 BLOB,id_image BLOB,last_form_field_response TICKS,client_settings_id INTEGER,record_dirty BOOLEAN DEFAULT 0 NOT NULL,record_created BOOLEAN DEFAULT 0 NOT NULL)")

        g_htTableVersions("badges") = 4
        g_htTableCreateStatements.Add("badges", "(id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0,external_id VARCHAR(255), external_data VARCHAR(255), external_data_2 VARCHAR(255), updated_at TICKS,created_at TICKS,deleted_at TICKS,user_id INTEGER(11), badge_no VARCHAR(255) COLLATE NOCASE,raw_badge_data VARCHAR(255) COLLATE NOCASE,facility_code VARCHAR(40), badge_type_id INTEGER(11), badge_layout_id INTEGER(11),invalid VARCHAR(100) DEFAULT '',battery INTEGER(11) DEFAULT 0, activation_date TICKS, expiration_date TICKS,badge_field_data_1  VARCHAR(255),badge_field_data_2  VARCHAR(255),badge_field_data_3  VARCHAR(255),record_dirty BOOLEAN DEFAULT 0 NOT NULL,record_created BOOLEAN DEFAULT 0 NOT NULL)")

        g_htTableVersions("badge_layouts") = 4
        ' DOUBLE gives these columns REAL affinity. The page_width default of 8.5 and page_height
        ' default of 11 apply only when an insert leaves those columns out.
        g_htTableCreateStatements.Add("badge_layouts", "(id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0,external_id VARCHAR(255), external_data TEXT, external_data_2 TEXT, updated_at TICKS,created_at TICKS,deleted_at TICKS,name VARCHAR(255), top_margin DOUBLE NOT NULL DEFAULT 0, left_margin DOUBLE NOT NULL DEFAULT 0, landscape BOOLEAN NOT NULL DEFAULT 0, page_width DOUBLE DEFAULT 8.5, page_height DOUBLE DEFAULT 11, badge_data TEXT, query_string TEXT,query_string_client TEXT,type INTEGER,record_dirty BOOLEAN DEFAULT 0 NOT NULL,record_created BOOLEAN DEFAULT 0 NOT NULL)")
        g_htTableVersions("badge_layout_replace_text") = 2
        g_htTableCreateStatements.Add("badge_layout_replace_text", "(id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0,external_id VARCHAR(255), updated_at TICKS,created_at TICKS,deleted_at TICKS,object_identifier INTEGER, badge_field VARCHAR(55), db_field VARCHAR(55), badge_layout_id INTEGER,record_dirty BOOLEAN DEFAULT 0 NOT NULL,record_created BOOLEAN DEFAULT 0 NOT NULL)")

        g_htTableVersions("roles") = 9
        ' The permission flags are declared INTEGER(1) rather than BOOLEAN. The migration below
        ' therefore does not match them, although their NOT NULL DEFAULT 0 already keeps new rows
        ' free of NULLs.
        g_htTableCreateStatements.Add("roles", "(id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0,external_id VARCHAR(255), external_data VARCHAR(255), name VARCHAR(255) COLLATE NOCASE, is_admin INTEGER(1) NOT NULL DEFAULT 0, can_enter_exit_users INTEGER(1) NOT NULL DEFAULT 0, can_login_handheld INTEGER(1) NOT NULL DEFAULT 0, can_login_guard_app INTEGER(1) NOT NULL DEFAULT 0, can_add_records INTEGER(1) NOT NULL DEFAULT 0,can_change_settings INTEGER(1) NOT NULL DEFAULT 0, can_check_inventory_in_and_out INTEGER(1) NOT NULL DEFAULT 0,can_delete_records INTEGER(1) NOT NULL DEFAULT 0,can_edit_records INTEGER(1) NOT NULL DEFAULT 0,can_set_badge_status INTEGER(1) NOT NULL DEFAULT 0,can_view_records INTEGER(1) NOT NULL DEFAULT 0,can_print_badges INTEGER(1) NOT NULL DEFAULT 0,client_settings_id INTEGER,badge_layout_id INTEGER,updated_at TICKS,deleted_at TICKS,created_at TICKS,record_dirty BOOLEAN DEFAULT 0 NOT NULL,record_created BOOLEAN DEFAULT 0 NOT NULL)")

        g_htTableVersions("pictures") = 2
        g_htTableCreateStatements.Add("pictures", "(id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0,external_id VARCHAR(255), external_data VARCHAR(255), thumbnails_created BOOLEAN DEFAULT 0 NOT NULL, picture_size INTEGER(11),file_type VARCHAR(4),file_timestamp TICKS,employee_no VARCHAR(255), user_id INTEGER(11),updated_at TICKS,created_at TICKS,picture LONGVARBINARY,thumbnail BLOB,tiny BLOB,record_dirty BOOLEAN DEFAULT 0 NOT NULL,record_created BOOLEAN DEFAULT 0 NOT NULL)")

        ' Receives the same two collections, so any tables it registers are also iterated by the
        ' boolean migration. It runs here, after pictures and before settings.
        Ralvaria.DatabaseSync.cStartupImportData.AddCreateTableStatement(g_htTableCreateStatements, g_htTableVersions)
        g_htTableVersions("settings") = 2
        ' name is UNIQUE with NOCASE, so 'Timeout' and 'timeout' count as the same setting, and
        ' inserting the second one fails the constraint.
        g_htTableCreateStatements.Add("settings", "(  id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0,name VARCHAR(255) UNIQUE COLLATE NOCASE,value TEXT,created_at TICKS,updated_at TICKS,deleted_at TICKS,record_dirty BOOLEAN DEFAULT 0 NOT NULL,record_created BOOLEAN DEFAULT 0 NOT NULL)")
        g_htTableVersions("companies") = 3
        g_htTableCreateStatements.Add("companies", "(id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0,external_id VARCHAR(55), external_data VARCHAR(255), name VARCHAR(255) NOT NULL COLLATE NOCASE,code VARCHAR(55), address TEXT,address_2 TEXT,city VARCHAR(55),state VARCHAR(55),zip VARCHAR(55),country TEXT,email VARCHAR(55),telephone VARCHAR(55),fax VARCHAR(55),contact VARCHAR(55),notes TEXT,can_issue_to BOOLEAN DEFAULT 1 NOT NULL,has_users    BOOLEAN DEFAULT 1 NOT NULL,is_mfg       BOOLEAN DEFAULT 1 NOT NULL,is_vendor    BOOLEAN DEFAULT 1 NOT NULL,vendor_no    VARCHAR(255) COLLATE NOCASE,created_by INTEGER(11),updated_by INTEGER(11),created_at TICKS,updated_at TICKS,deleted_at TICKS,record_dirty BOOLEAN DEFAULT 0 NOT NULL,record_created BOOLEAN DEFAULT 0 NOT NULL)")
        g_htTableVersions("badge_layouts_companies") = 2
        g_htTableCreateStatements.Add("badge_layouts_companies", "(  id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0,badge_layout_id INTEGER,company_id INTEGER,is_default BOOLEAN DEFAULT 0 NOT NULL,role_id INTEGER,created_at TICKS,updated_at TICKS,deleted_at TICKS,record_dirty BOOLEAN DEFAULT 0 NOT NULL,record_created BOOLEAN DEFAULT 0 NOT NULL)")
        g_htTableVersions("readers") = 10
        ' xpt_rfid_assign_flag is INTEGER, not BOOLEAN, so the migration skips it. Only the
        ' columns typed BOOLEAN, such as rfid_requires_pairing and muster_mode, are matched.
        g_htTableCreateStatements.Add("readers", "(id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0,external_id VARCHAR(255), external_data VARCHAR(255), external_data_2 VARCHAR(255), name VARCHAR(255) COLLATE NOCASE,updated_at TICKS,created_at TICKS,deleted_at TICKS,external_muster_reader_id INTEGER(11),rfid_reader_id INTEGER(11),rfid_requires_pairing BOOLEAN DEFAULT 0 NOT NULL,enable_same_zone_entry BOOLEAN DEFAULT 0 NOT NULL,rfid_process_as_trend BOOLEAN DEFAULT 0 NOT NULL,rfid_entry_mode INTEGER(11),rfid_asset_modes VARCHAR(40),xpt_rfid_assign_flag INTEGER DEFAULT 0 NOT NULL,location_id INTEGER,antenna_port INTEGER,power INTEGER,credential VARCHAR(255),guid VARCHAR(255),door_id INTEGER(11),zone_id INTEGER(11),group_id INTEGER(11),profile_id INTEGER(11),server_reader BOOLEAN DEFAULT 0 NOT NULL,external_reader BOOLEAN DEFAULT 0 NOT NULL,freedom_name VARCHAR(255) DEFAULT 'Freedom Board',freedom_key VARCHAR(16) DEFAULT 'RALVARIARALVARIA',freedom_ip VARCHAR(255) DEFAULT '',freedom_port VARCHAR(255) DEFAULT '80',freedom_success VARCHAR(255) DEFAULT '2',freedom_response_type VARCHAR(40),freedom_relay_sense BOOLEAN DEFAULT 0 NOT NULL,freedom_debug BOOLEAN DEFAULT 0 NOT NULL,freedom_enqueue_requests BOOLEAN DEFAULT 1 NOT NULL, switch_to_muster BOOLEAN DEFAULT 0 NOT NULL, muster_mode BOOLEAN DEFAULT 0 NOT NULL, last_sync_version TEXT, last_synced_at TICKS,last_ip_address VARCHAR(255),id_scan_license TEXT,record_dirty BOOLEAN DEFAULT 0 NOT NULL,timezone_info VARCHAR(40),daylight_savings BOOLEAN DEFAULT 0 NOT NULL,record_created BOOLEAN DEFAULT 0 NOT NULL)")
        g_htTableVersions("rfid_readers") = 4
        g_htTableCreateStatements.Add("rfid_readers", "(id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0,external_id VARCHAR(55), name VARCHAR(55),rfid_reader_type_id INTEGER,ip_address VARCHAR(55),port INTEGER,com_port INTEGER,connection_mode VARCHAR(55),number_of_antennas INTEGER,only_known_badges BOOLEAN DEFAULT 0 NOT NULL,convert_tag_scans_to_decimal BOOLEAN DEFAULT 0 NOT NULL,rssi_threshold INTEGER,single_tag_mode BOOLEAN DEFAULT 0 NOT NULL,tag_collection_interval_ms INTEGER,update_interval TICKS,update_time TICKS,enabled BOOLEAN DEFAULT 0 NOT NULL,wait_to_send_alert_ms INTEGER DEFAULT 45000 NOT NULL, other_settings TEXT,created_at TICKS, updated_at TICKS, deleted_at TICKS,record_dirty BOOLEAN DEFAULT 0 NOT NULL,record_created BOOLEAN DEFAULT 0 NOT NULL)")
        g_htTableVersions("reports") = 2
        g_htTableCreateStatements.Add("reports", "(id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0,name VARCHAR(255) NOT NULL COLLATE NOCASE, description TEXT, sqlquery TEXT, report_title VARCHAR(255), header_image BLOB, created_at TICKS, updated_at TICKS, deleted_at TICKS,record_dirty BOOLEAN DEFAULT 0 NOT NULL,record_created BOOLEAN DEFAULT 0 NOT NULL)")
        g_htTableVersions("server_logs") = 3
        g_htTableCreateStatements.Add("server_logs", "(id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0,source INTEGER,type INTEGER,created_at TICKS,updated_at TICKS,deleted_at TICKS,acknowledged BOOLEAN DEFAULT 1 NOT NULL,data TEXT,record_dirty BOOLEAN DEFAULT 0 NOT NULL,record_created BOOLEAN DEFAULT 0 NOT NULL)")
        g_htTableVersions("doors") = 6
        ' badge_id defaults to -1 rather than NULL, so a door inserted without a badge fails an IS
        ' NULL test but matches badge_id = -1.
        g_htTableCreateStatements.Add("doors", "(id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0,external_id VARCHAR(255), external_data VARCHAR(255), external_data_2 VARCHAR(255), updated_at TICKS, deleted_at TICKS, created_at TICKS, paired_external_data VARCHAR(255), location_id INTEGER(11),name VARCHAR(255) COLLATE NOCASE,badge_id INTEGER(11) DEFAULT -1,access_direction BOOLEAN DEFAULT 1 NOT NULL,zone_1_id INTEGER(11),zone_2_id INTEGER(11),printer_id INTEGER(11),external_entry_reader_id INTEGER(11),external_exit_reader_id INTEGER(11),record_dirty BOOLEAN DEFAULT 0 NOT NULL,record_created BOOLEAN DEFAULT 0 NOT NULL)")
        g_htTableVersions("alerts") = 3
        g_htTableCreateStatements.Add("alerts", "(id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0,external_id VARCHAR(255), external_data VARCHAR(255), name VARCHAR(255),description TEXT,alert_source VARCHAR(255),alert_source_type INTEGER, acknowledged_flags INTEGER(11) DEFAULT 0,timestamp TICKS,created_at TICKS,updated_at TICKS,deleted_at TICKS,record_dirty BOOLEAN DEFAULT 0 NOT NULL,record_created BOOLEAN DEFAULT 0 NOT NULL)")
        g_htTableVersions("badge_printers") = 3
        g_htTableCreateStatements.Add("badge_printers", "(id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0,name VARCHAR(255) NOT NULL COLLATE NOCASE, description TEXT, serialized_printerinfo TEXT, created_at TICKS, updated_at TICKS, deleted_at TICKS,record_dirty BOOLEAN DEFAULT 0 NOT NULL,record_created BOOLEAN DEFAULT 0 NOT NULL)")
    End Sub
    ''' <summary>
    ''' Sets every NULL in a column declared BOOLEAN to 0 ("no") across all registered tables.
    ''' Running it again changes nothing once no NULLs remain. Returns False when the settings table
    ''' has no schema, a column listing cannot be read, an update fails or an error is raised.
    ''' </summary>
    Public Function RunMigrationConvertBooleanToNotNull() As Boolean
        ' Shared by the column listing and every update. It is cleared before each update so that
        ' only that update's error decides the result.
        Dim sError = ""
        Dim connMigrate As DbConnection = Nothing
        Try
            ' A dedicated connection is opened for the migration. The Finally block closes it
            ' whichever Return is taken.
            connMigrate = modDatabase.NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
            connMigrate.Open()

            ' If GetTableSchema gives an empty string for settings, no table is touched and False
            ' is returned.
            Dim settingSchema = modDatabase.GetTableSchema("settings", connMigrate)
            If settingSchema = "" Then
                Return False
            End If


            For Each tablename As String In g_htTableCreateStatements.Keys
                Dim drs = modDatabase.GetDataRowsBySQL("PRAGMA table_info(" & tablename & ");", connMigrate, Nothing, sError, -1)
                If drs Is Nothing Then
                    Return False
                End If
                For Each dr As DataRow In drs

                    Dim colName As String = NullToString(dr("name"), "")
                    Dim colType As String = NullToString(dr("type"), "")
                    ' StartsWith is case-sensitive and compares only the start of the declared
                    ' type. It matches the upper-case BOOLEAN used in every statement here,
                    ' whatever follows it.
                    If colType.StartsWith("BOOLEAN") Then
                        ' For users.active this builds "UPDATE users SET active=0 WHERE active IS
                        ' NULL ". Table and column names are concatenated into the SQL unquoted.
                        Dim sqlFixNull = "UPDATE " & tablename & " SET " & colName & "=0 WHERE " & colName & " IS NULL "
                        ' Without this reset, a message left by an earlier call in sError would
                        ' make a successful update look like a failure.
                        sError = ""
                        ' The affected-row count is not used. An update that finds no NULL rows is
                        ' a success like any other.
                        modDatabase.ExecuteNonQuery(sqlFixNull, sError, connMigrate, Nothing, 0)
                        ' Returning here skips the remaining columns and tables. Running the
                        ' migration again is harmless, because each update only changes rows that
                        ' are still NULL.
                        If sError <> "" Then
                            Return False
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            ' The exception text is shown to the user before False is returned. The Finally block
            ' still runs afterwards.
            MsgBox(ex.Message)
            Return False
        Finally
            ' The check is needed because NewDBConnection or Open may have thrown, leaving the
            ' connection Nothing or not open.
            If connMigrate IsNot Nothing AndAlso connMigrate.State = ConnectionState.Open Then
                connMigrate.Close()
            End If
        End Try
        ' True is reached only when every registered table was listed and every BOOLEAN update ran
        ' without reporting an error.
        Return True
    End Function

End Module
