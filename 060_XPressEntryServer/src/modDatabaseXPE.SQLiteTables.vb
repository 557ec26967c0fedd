' Fills two shared collections, keyed by table name, that describe the server's SQLite schema.
' g_htTableVersions maps each name to an integer version, and g_htTableCreateStatements maps the
' same name to the parenthesised column list for that table. CreateTableStatementsSQLite clears
' the statement collection and then sets the version and the definition in pairs, one table at a
' time. It finishes by calling AddXPTrackTables. The stored strings contain no CREATE TABLE
' keyword or table name, so whatever turns them into SQL must supply both around the text. The
' version collection is assigned by key and not cleared, so a second call overwrites its numbers
' in place.
Imports Ralvaria.DatabaseSync

Partial Module modDatabaseXPE

    ''' <summary>
    ''' Rebuilds the schema description on each call. The Clear must come before the first Add, and
    ''' AddXPTrackTables runs last, after every table below has been added. No column here declares
    ''' REFERENCES or FOREIGN KEY, so links such as user_id, zone_id or reader_id are plain integers
    ''' that SQLite does not check against the tables they name.
    ''' </summary>
    Public Sub CreateTableStatementsSQLite()
        ' Clearing first lets the method be called more than once. Add on a standard .NET
        ' Hashtable or Dictionary refuses a key that is already present, so a second call without
        ' this line would fail on "activity_attachments". g_htTableVersions is not cleared here,
        ' so a version entry whose table disappears from this list stays in that collection after
        ' a later call.
        g_htTableCreateStatements.Clear()
        ' The version is keyed by exactly the same string as the definition on the next line. A
        ' typo in either key leaves one table with a definition and no version, or a version and
        ' no definition. Numbers are set per table and differ widely, from 1 here to 68 for
        ' reader_profiles.
        g_htTableVersions("activity_attachments") = 1
        ' The value starts at "(" and ends at ")" and lists columns only. TICKS and BOOLEAN are
        ' not native SQLite types, so SQLite derives affinity from the type name. A name
        ' containing INT gets INTEGER; CHAR, CLOB or TEXT gets TEXT; BLOB gets BLOB; REAL, FLOA or
        ' DOUB gets REAL; anything else gets NUMERIC. So updated_at TICKS is NUMERIC, external_id
        ' VARCHAR(255) is TEXT with no length limit, and image BLOB keeps bytes unchanged.
        g_htTableCreateStatements.Add("activity_attachments", "(id INTEGER PRIMARY KEY, " &
                                 "external_id VARCHAR(255), " &
                                 "external_data VARCHAR(255), " &
                                 "updated_at TICKS, " &
                                 "deleted_at TICKS," &
                                 "created_at TICKS, " &
                                 "activity_id INTEGER(11), " &
                                 "activity_type INTEGER(4), " &
                                 "processed  BOOLEAN DEFAULT 0 NOT NULL, " &
                                 "image BLOB)")

        ' In this and most definitions, id INTEGER PRIMARY KEY makes id an alias of the SQLite
        ' rowid. An insert that leaves id out, or binds NULL, gets one above the largest id
        ' present. An insert that binds a non-integer id is rejected with a datatype mismatch.
        g_htTableVersions("client_settings") = 7
        ' name uses COLLATE NOCASE, so equality and ORDER BY on it ignore ASCII case: WHERE name =
        ' 'admin' also finds 'Admin'. NOCASE folds only the 26 ASCII letters, so accented letters
        ' still compare by case. Pieces may end in a comma with no space, because the comma alone
        ' separates column definitions. activity_columns and the enabled_* TEXT columns have no
        ' format imposed by the schema.
        g_htTableCreateStatements.Add("client_settings", "(id INTEGER PRIMARY KEY, " &
                                 "name VARCHAR(255) COLLATE NOCASE, " &
                                 "startup_page INTEGER DEFAULT 0," &
                                 "activity_columns TEXT," &
                                 "enabled_pages TEXT," &
                                 "layout_locked BOOLEAN NOT NULL DEFAULT 0," &
                                 "enabled_reports TEXT," &
                                 "enabled_bdf TEXT," &
                                 "enabled_muster_sites TEXT," &
                                 "allow_update_badge BOOLEAN DEFAULT 0," &
                                 "enabled_muster_dashboards TEXT," &
                                 "enabled_muster_dashboard_columns TEXT," &
                                 "updated_at TICKS, " &
                                 "deleted_at TICKS," &
                                 "created_at TICKS)")

        ' Fingerprint rows link to a person only through user_id, an unchecked integer, so
        ' deleting that person leaves these rows in place.
        g_htTableVersions("fingerprints") = 1
        ' template and raw_data have BLOB affinity, so byte arrays bound as parameters are stored
        ' unchanged. finger is a plain nullable INTEGER, so the table enforces no range of finger
        ' numbers. template_type is free text.
        g_htTableCreateStatements.Add("fingerprints", "(id INTEGER PRIMARY KEY, " &
                                 "external_id VARCHAR(255), " &
                                 "external_data VARCHAR(255), " &
                                 "external_data_2 VARCHAR(255), " &
                                 "finger INTEGER, " &
                                 "user_id INTEGER(11), " &
                                 "updated_at TICKS, " &
                                 "deleted_at TICKS," &
                                 "created_at TICKS, " &
                                 "template_type VARCHAR(255), " &
                                 "template BLOB, " &
                                 "raw_data BLOB)")

        ' Verification rows carry their own badge_no text as well as user_id, so a scan can be
        ' recorded even when user_id is left NULL.
        g_htTableVersions("verify_activities") = 2
        ' entry_granted and processed are NOT NULL DEFAULT 0. In SQLite a default applies only
        ' when the column is left out of the INSERT. Binding an explicit NULL to one of these
        ' columns makes the insert fail with a constraint error; it does not fall back to 0. Both
        ' flags are stored as the integers 0 and 1 under NUMERIC affinity.
        g_htTableCreateStatements.Add("verify_activities", "(id INTEGER PRIMARY KEY, " &
                                 "badge_no VARCHAR(255), " &
                                 "reader_id INTEGER(11), " &
                                 "user_id INTEGER(11), " &
                                 "entry_granted BOOLEAN DEFAULT 0 NOT NULL, " &
                                 "zone_id INTEGER(11), " &
                                 "processed BOOLEAN DEFAULT 0 NOT NULL," &
                                 "timestamp TICKS, " &
                                 "updated_at TICKS, " &
                                 "created_at TICKS, " &
                                 "deleted_at TICKS," &
                                 "notes TEXT)")

        g_htTableVersions("activities_for_data_managers") = 2
        ' dm_guid is declared GUID, which falls under NUMERIC affinity. A GUID bound as text does
        ' not parse as a number, so it is kept as text. A GUID bound as a blob stays a blob.
        ' Matching on the column therefore works only when reader and writer use the same form.
        ' activity_id and activity_type together point at a row in another activity table without
        ' any constraint.
        g_htTableCreateStatements.Add("activities_for_data_managers", "(id INTEGER PRIMARY KEY, " &
                                 "external_id VARCHAR(255), " &
                                 "external_data VARCHAR(255), " &
                                 "activity_id INTEGER(11), " &
                                 "activity_type INTEGER(11), " &
                                 "dm_guid GUID," &
                                 "processed BOOLEAN DEFAULT 0 NOT NULL," &
                                 "updated_at TICKS, " &
                                 "deleted_at TICKS," &
                                 "created_at TICKS )")

        ' The widest activity table. It records reader, door, user, badge, start and end zones and
        ' a paired activity alongside the processed flag that queues it.
        g_htTableVersions("badge_activities") = 7
        ' retry_count and vehicle_id default to 0 but allow NULL, unlike the NOT NULL boolean
        ' flags, so an explicit NULL is accepted there. company is VARCHAR(50), but SQLite does
        ' not truncate, so a 60-character company name is stored whole. The uneven indentation in
        ' the source sits outside the string literals and never reaches the SQL.
        g_htTableCreateStatements.Add("badge_activities", "(id INTEGER PRIMARY KEY, " &
                                 "external_id VARCHAR(255), " &
                                 "external_data VARCHAR(255), " &
                                 "reader_id INTEGER(11), " &
                                 "door_id INTEGER(11), " &
                                 "user_id INTEGER(11), " &
                                 "badge_id INTEGER(11), " &
                                         "entry_granted BOOLEAN DEFAULT 0 NOT NULL, " &
                                 "zone_start_id INTEGER(11), " &
                                 "zone_end_id INTEGER(11), " &
                                 "paired_activity_id INTEGER(11), " &
                                         "processed BOOLEAN DEFAULT 0 NOT NULL," &
                                 "retry_count INTEGER(11) DEFAULT 0," &
                                 "vehicle_id INTEGER DEFAULT 0," &
                                 "badge_no VARCHAR(255)," &
                                 "user_name VARCHAR(255)," &
                                 "updated_at TICKS, " &
                                 "created_at TICKS, " &
                                 "timestamp TICKS, " &
                                 "deleted_at TICKS," &
                                 "auto_exit BOOLEAN DEFAULT 0 NOT NULL," &
                                 "notes TEXT," &
                                 "reader_gps VARCHAR(255)," &
                                         "reader_gps_notes VARCHAR(255)," &
                                         "ignore_occupancy_update BOOLEAN DEFAULT 0 NOT NULL," &
                                         "company VARCHAR(50)," &
                                         "full_text TEXT)")

        ' Definitions of the questions that form_field_responses answers, with prompt, input type
        ' and validation settings per field.
        g_htTableVersions("activity_form_fields") = 3
        ' name is NOT NULL UNIQUE, so SQLite keeps an index on it, and a second row with the same
        ' name fails the insert. name has no COLLATE NOCASE, so 'Temp' and 'temp' are different
        ' names. is_required defaults to 1, the reverse of most flags here, so a field inserted
        ' without it reads as required.
        g_htTableCreateStatements.Add("activity_form_fields", "(id INTEGER PRIMARY KEY, " &
                                         "external_id VARCHAR(255), " &
                                         "external_data VARCHAR(255), " &
                                         "name VARCHAR(55) NOT NULL UNIQUE, " &
                                         "prompt VARCHAR(255), " &
                                         "input_field_type INTEGER DEFAULT 0, " &
                                         "field_type_data VARCHAR(255), " &
                                         "is_required BOOLEAN DEFAULT 1 NOT NULL, " &
                                         "support_bt_device BOOLEAN DEFAULT 0 NOT NULL, " &
                                         "validation_type INTEGER, " &
                                         "validation_success_value VARCHAR(255), " &
                                         "created_at TICKS, " &
                                         "updated_at TICKS, " &
                                         "deleted_at TICKS) ")

        g_htTableVersions("form_field_responses") = 4
        ' was_valid defaults to 1 and allows NULL, unlike the NOT NULL flags of the activity
        ' tables. Each response names a person (user_id), an activity (badge_activity_id) and the
        ' field it answers (activity_form_field_id). None of these links is enforced, so a
        ' response row stays when the field or activity it names is deleted.
        g_htTableCreateStatements.Add("form_field_responses", "(id INTEGER PRIMARY KEY, " &
                                         "user_id INTEGER, " &
                                         "badge_activity_id INTEGER, " &
                                         "activity_form_field_id INTEGER, " &
                                         "reader_id INTEGER, " &
                                         "value VARCHAR(255), " &
                                         "was_valid BOOLEAN DEFAULT 1, " &
                                         "invalid_reason VARCHAR(255), " &
                                         "created_at TICKS, " &
                                         "updated_at TICKS, " &
                                         "deleted_at TICKS) ")

        ' From here some definitions use VB multi-line string literals. The line breaks and
        ' leading spaces become part of the SQL text, and SQLite treats them as ordinary
        ' whitespace.
        g_htTableVersions("musters") = 2
        ' musters has no deleted_at column, unlike most tables in this method, so a query with
        ' WHERE deleted_at IS NULL against it fails with "no such column". muster_site_id defaults
        ' to -1, and date_start and date_end are TICKS with no check on their order.
        g_htTableCreateStatements.Add("musters", "(id INTEGER PRIMARY KEY, 
  name VARCHAR(255) COLLATE NOCASE,
  description TEXT,
  muster_site_id INTEGER DEFAULT -1,
  created_at TICKS,
  updated_at TICKS,
  date_start TICKS,
  date_end TICKS)")

        g_htTableVersions("map_views") = 1
        ' muster_site_id and map_id default to -1 rather than NULL, so a view inserted without
        ' them reads back -1. A query that tests IS NULL to find unlinked views will not match
        ' those rows.
        g_htTableCreateStatements.Add("map_views", "(id INTEGER PRIMARY KEY, 
  external_id VARCHAR(255),
  external_data VARCHAR(255),
  name VARCHAR(255) COLLATE NOCASE,
  muster_site_id INTEGER DEFAULT -1,
  map_id INTEGER DEFAULT -1,
  created_at TICKS,
  updated_at TICKS,
  deleted_at TICKS)")

        g_htTableVersions("map_view_objects") = 4
        ' Position, size, z_order and both color columns default to -1. foreColor and backColor
        ' have INTEGER affinity, so a color given as text that is not a number stays text.
        ' polygon_json is free TEXT that SQLite does not validate as JSON. fixed_location defaults
        ' to 1 while exclude_from_details defaults to 0.
        g_htTableCreateStatements.Add("map_view_objects", "(id INTEGER PRIMARY KEY, 
        external_id VARCHAR(255),
        external_data VARCHAR(255),
        name VARCHAR(255),
        exclude_from_details BOOLEAN DEFAULT 0,
        map_view_id INTEGER DEFAULT -1,
        record_type INTEGER DEFAULT -1,
        record_id INTEGER DEFAULT -1,
        fixed_location BOOLEAN DEFAULT 1, 
        map_loc_x INTEGER DEFAULT -1,
        map_loc_y INTEGER DEFAULT -1,
        height INTEGER DEFAULT -1,
        width INTEGER DEFAULT -1,
        z_order INTEGER DEFAULT -1,
        foreColor INTEGER DEFAULT -1,
        backColor INTEGER DEFAULT -1,
        polygon_json TEXT,
        child_map_view_id INTEGER DEFAULT -1,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("map_view_summaries") = 4
        ' query_sql holds SQL as plain TEXT. display_order defaults to 0, so summaries inserted
        ' without it tie, and rows sorted only by display_order come back in an unspecified order
        ' among themselves. child_map_view_id defaults to -1 like the other ids.
        g_htTableCreateStatements.Add("map_view_summaries", "(id INTEGER PRIMARY KEY,
        external_id VARCHAR(255),
        external_data VARCHAR(255),  
        map_view_id INTEGER DEFAULT -1,
        name VARCHAR(255) COLLATE NOCASE,
        query_sql TEXT,
        color INTEGER DEFAULT -1,
        child_map_view_id INTEGER DEFAULT -1,
        display_order INTEGER DEFAULT 0,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")


        g_htTableVersions("muster_sites") = 3
        ' admin_emails defaults to '' rather than NULL, so a row that omits it reads back an empty
        ' string. It has no NOT NULL, so an explicit NULL can still be stored.
        ' set_to_original_zone_on_finish is NOT NULL DEFAULT 0.
        g_htTableCreateStatements.Add("muster_sites", "(id INTEGER PRIMARY KEY, 
  external_id VARCHAR(255), 
  external_data VARCHAR(255),
  name VARCHAR(255) COLLATE NOCASE,
  admin_emails TEXT DEFAULT '',
  set_to_original_zone_on_finish BOOLEAN DEFAULT 0 NOT NULL,
  updated_at TICKS, 
  deleted_at TICKS,
  created_at TICKS 
  )")

        ' This table and the next two share one shape: a muster_site_id plus one other id, each
        ' defaulting to -1. No UNIQUE constraint covers the pair, so the same site and zone or
        ' reader can be linked twice.
        g_htTableVersions("muster_sites_monitored_zones") = 1
        g_htTableCreateStatements.Add("muster_sites_monitored_zones", "(id INTEGER PRIMARY KEY, 
  external_id VARCHAR(255), 
  external_data VARCHAR(255),
  muster_site_id INTEGER DEFAULT -1,
  zone_id INTEGER DEFAULT -1,
  updated_at TICKS, 
  deleted_at TICKS,
  created_at TICKS 
  )")

        ' Same columns as muster_sites_monitored_zones. Only the key string tells the two
        ' relationships apart, so renaming either key swaps which rows a consumer reads.
        g_htTableVersions("muster_sites_muster_to_zones") = 1
        g_htTableCreateStatements.Add("muster_sites_muster_to_zones", "(id INTEGER PRIMARY KEY, 
  external_id VARCHAR(255), 
  external_data VARCHAR(255),
  muster_site_id INTEGER DEFAULT -1,
  zone_id INTEGER DEFAULT -1,
  updated_at TICKS, 
  deleted_at TICKS,
  created_at TICKS 
  )")

        g_htTableVersions("muster_sites_readers") = 1
        ' Pairs a muster site with a reader_id instead of a zone_id, with the same -1 defaults as
        ' the two tables above.
        g_htTableCreateStatements.Add("muster_sites_readers", "(id INTEGER PRIMARY KEY, 
  external_id VARCHAR(255), 
  external_data VARCHAR(255),
  muster_site_id INTEGER DEFAULT -1,
  reader_id INTEGER DEFAULT -1,
  updated_at TICKS, 
  deleted_at TICKS,
  created_at TICKS 
  )")

        g_htTableVersions("groups") = 2
        ' The first literal holds five column definitions, and the comma after COLLATE NOCASE ends
        ' the name column before updated_at begins. is_default and allows_reader_login are NOT
        ' NULL flags. Nothing here limits is_default to one row, so several groups can be stored
        ' as default at once.
        g_htTableCreateStatements.Add("groups", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), external_data_2 VARCHAR(255), name VARCHAR(255) COLLATE NOCASE," &
                                          "updated_at TICKS, " &
                                          "deleted_at TICKS," &
                                          "created_at TICKS, " &
                                          "is_default BOOLEAN DEFAULT 0 NOT NULL," &
                                          "allows_reader_login BOOLEAN DEFAULT 0 NOT NULL)")

        g_htTableVersions("groups_users") = 2
        ' activation_date and expiration_date are TICKS, so NUMERIC affinity keeps numeric values
        ' as numbers. Range comparisons between rows give meaningful results only if every writer
        ' stores the same unit.
        g_htTableCreateStatements.Add("groups_users", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), external_data_2 VARCHAR(255), group_id INTEGER(11)," &
                              "user_id INTEGER(11)," &
                              "activation_date TICKS," &
                              "expiration_date TICKS," &
                                "updated_at TICKS, " &
                                "deleted_at TICKS," &
                                "created_at TICKS )")


        g_htTableVersions("groups_zones") = 2
        ' Joins a group to a zone under a timezone_id. The last piece packs three columns with no
        ' spaces, which SQLite accepts because commas separate column definitions.
        g_htTableCreateStatements.Add("groups_zones", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), external_data_2 VARCHAR(255), group_id INTEGER(11)," &
                              "zone_id INTEGER(11)," &
                              "timezone_id INTEGER(11)," &
                              "updated_at TICKS,deleted_at TICKS,created_at TICKS)")

        g_htTableVersions("users_zones") = 2
        ' Same layout as groups_zones, with user_id in place of group_id.
        g_htTableCreateStatements.Add("users_zones", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), external_data_2 VARCHAR(255), user_id INTEGER(11)," &
                                                    "zone_id INTEGER(11)," &
                                                    "timezone_id INTEGER(11)," &
                                                    "updated_at TICKS,deleted_at TICKS,created_at TICKS)")

        g_htTableVersions("messages") = 2
        ' acknowledged allows NULL with default 0. server_generated is INTEGER(11) rather than
        ' BOOLEAN; both are stored as integers, and SQLite ignores the (11) width. created_at
        ' comes after deleted_at in this table's column order, which matters only to code that
        ' reads columns by position.
        g_htTableCreateStatements.Add("messages", "(id INTEGER PRIMARY KEY, message_type INTEGER(11),content TEXT,created_by INTEGER(11)," &
                              "updated_at TICKS,deleted_at TICKS,created_at TICKS,acknowledged BOOLEAN DEFAULT 0,user_id INTEGER(11),door_id INTEGER(11),reader_id INTEGER(11),timestamp TICKS,server_generated INTEGER(11))")

        g_htTableVersions("download_files") = 3
        ' file_data is a BLOB, so whole files sit inside the row. version is TEXT, so comparing
        ' versions with < or ORDER BY is a string comparison: '10' sorts before '9'. file_type is
        ' VARCHAR(11), and that width is not enforced.
        g_htTableCreateStatements.Add("download_files", "(id INTEGER PRIMARY KEY, file_name VARCHAR(255),version VARCHAR(255),file_type VARCHAR(11),file_data BLOB,additional_arguments TEXT,updated_at TICKS,deleted_at TICKS,created_at TICKS)")

        g_htTableVersions("muster_activities") = 7
        ' entry_granted defaults to 1 here, not 0 as in badge_activities and verify_activities, so
        ' a muster row inserted without that column reads as granted. status and gps are free text
        ' that SQLite does not check for format. Both muster_id and muster_site_id are stored, and
        ' the schema does not check that they agree.
        g_htTableCreateStatements.Add("muster_activities", "(id INTEGER PRIMARY KEY, " &
                                     "external_id VARCHAR(255), " &
                                     "external_data VARCHAR(255), " &
                                     "muster_id INTEGER(11), " &
                                     "muster_site_id INTEGER(11), " &
                                     "reader_id INTEGER(11), " &
                                     "zone_start_id INTEGER(11), " &
                                     "zone_end_id INTEGER(11), " &
                                     "entry_granted BOOLEAN DEFAULT 1 NOT NULL," &
                                     "badge_no VARCHAR(255)," &
                                     "status VARCHAR(255)," &
                                     "user_id INTEGER(11), " &
                                     "user_name VARCHAR(255)," &
                                     "processed BOOLEAN DEFAULT 0 NOT NULL," &
                                     "gps VARCHAR(255)," &
                                     "updated_at TICKS," &
                                     "created_at TICKS," &
                                     "deleted_at TICKS," &
                                     "timestamp TICKS)")

        g_htTableVersions("reader_activities") = 1
        ' login_processed and logout_processed are separate NOT NULL flags defaulting to 0, so one
        ' row can be processed for login while still pending for logout. The table has no
        ' deleted_at column.
        g_htTableCreateStatements.Add("reader_activities", "(id INTEGER PRIMARY KEY, reader_id INTEGER(11),user_id INTEGER(11),door_id INTEGER(11),logged_in_at TICKS,logged_out_at TICKS,door_last_updated_at TICKS,reader_last_active_at TICKS,login_processed BOOLEAN DEFAULT 0 NOT NULL,logout_processed BOOLEAN DEFAULT 0 NOT NULL,created_at TICKS,updated_at TICKS)")

        g_htTableVersions("freedom_memory") = 1
        ' memory is declared VARBINARY. That name contains none of INT, CHAR, CLOB, TEXT, BLOB,
        ' REAL, FLOA or DOUB, so the column gets NUMERIC affinity. A byte array bound as a blob is
        ' still stored as a blob, because NUMERIC affinity does not convert blob values.
        g_htTableCreateStatements.Add("freedom_memory", "(id INTEGER PRIMARY KEY, rfid_reader_id INTEGER, memory VARBINARY, badges_on_board INTEGER, badge_length INTEGER, last_byte_read INTEGER, created_at TICKS,updated_at TICKS,deleted_at TICKS)")

        g_htTableVersions("reader_types") = 1
        ' min_antenna_number and max_antenna_number are separate nullable integers, and SQLite
        ' does not check that min is not above max. The leading space before name is only
        ' whitespace.
        g_htTableCreateStatements.Add("reader_types", "(id INTEGER PRIMARY KEY, " &
                                    " name VARCHAR(255) COLLATE NOCASE, " &
                                    "is_rfid_reader BOOLEAN DEFAULT 0 NOT NULL, " &
                                    "min_antenna_number INTEGER(11), " &
                                    "max_antenna_number INTEGER(11), " &
                                    "created_at TICKS, " &
                                    "updated_at TICKS, " &
                                    "deleted_at TICKS )")


        ' Most settings columns have a DEFAULT but no NOT NULL. A row inserted with only a name
        ' gets the default of each omitted column, while an explicit NULL is accepted and
        ' overrides the default. Some columns near the end, such as reauthentication_time and
        ' ocr_read_single_line, add NOT NULL, and an explicit NULL there makes the insert fail.
        g_htTableVersions("reader_profiles") = 68
        ' Defaults are stored with the affinity of their column. startup_mode gets the text
        ' 'ENTRY'. result_display_time gets '8000', which stays text under TEXT affinity.
        ' rfid_smoothing_coefficient gets 0.8 from .8 as a REAL. Adjacent pieces must be joined by
        ' a comma at the end of one or the start of the next; several pieces here start with ",",
        ' and dropping it would run two column definitions together.
        g_htTableCreateStatements.Add("reader_profiles", "(id INTEGER PRIMARY KEY, " &
                                 "external_id VARCHAR(255), external_data VARCHAR(255), " &
                                 "name VARCHAR(255) COLLATE NOCASE," &
                                 "created_at TICKS, " &
                                 "updated_at TICKS, " &
                                 "deleted_at TICKS, " &
                                "allow_user_set_manway BOOLEAN DEFAULT 1,set_manway_from_tags BOOLEAN DEFAULT 0,inactivity_time INTEGER DEFAULT 0,data_update_freq DOUBLE DEFAULT 0,startup_mode VARCHAR(255) DEFAULT 'ENTRY'," &
                                "check_wireless BOOLEAN DEFAULT 1,check_power_status BOOLEAN DEFAULT 1,disable_when_not_connected BOOLEAN DEFAULT 0,display_images BOOLEAN DEFAULT 1,report_non_employee_badges BOOLEAN DEFAULT 0," &
                                "report_non_employee_badge_action INTEGER DEFAULT 0,default_facility_code VARCHAR(255) DEFAULT '1',logo_file BLOB,use_logo_file BOOLEAN DEFAULT 0,logo_height INTEGER DEFAULT 0,enable_quitting BOOLEAN DEFAULT 1," &
                                "enable_musters BOOLEAN DEFAULT 0,disable_server_comms BOOLEAN DEFAULT 0,disable_login BOOLEAN DEFAULT 1,result_display_time VARCHAR(255) DEFAULT '8000',freedom_access BOOLEAN DEFAULT 0,activity_view BOOLEAN DEFAULT 0,occupancy_view BOOLEAN DEFAULT 0,default_wiegand_format VARCHAR(255) DEFAULT 'Wiegand26'," &
                                "enable_enrollment BOOLEAN DEFAULT 0,enrollment_only BOOLEAN DEFAULT 0,use_timekeeping BOOLEAN DEFAULT 0,hide_taskbar BOOLEAN DEFAULT 1,allow_user_toggle_taskbar BOOLEAN DEFAULT 0,use_fp_for_enroll BOOLEAN DEFAULT 0," &
                                " use_fp_for_verify BOOLEAN DEFAULT 0,use_barcode BOOLEAN DEFAULT 0,add_certificate BOOLEAN DEFAULT 0,add_certificate_only BOOLEAN DEFAULT 0,verify_certificate BOOLEAN DEFAULT 0,use_smartcard BOOLEAN DEFAULT 0,smartcard_type INTEGER(11) DEFAULT 0," &
                                "use_gao_reader BOOLEAN DEFAULT 0,use_iclass_reader BOOLEAN DEFAULT 0,use_pcsc_fascn_reader BOOLEAN DEFAULT 0,use_pcsc_mifare_reader BOOLEAN DEFAULT 0,pcsc_reader_format INTEGER DEFAULT 0," &
                                "daily_handheld_update BOOLEAN DEFAULT 0,database_password BOOLEAN DEFAULT 0,encrypt_database BOOLEAN DEFAULT 1,encrypt_database_with_password BOOLEAN DEFAULT 0,enable_verification BOOLEAN DEFAULT 0," &
                                "enable_entry_exit BOOLEAN DEFAULT 1,enable_auto_entry_exit BOOLEAN DEFAULT 0,enable_muster_only BOOLEAN DEFAULT 0,enable_biometric BOOLEAN DEFAULT 0,bio_match_to_index INTEGER DEFAULT -1,bio_engine_index INTEGER DEFAULT -1," &
                                "bio_sensor_index INTEGER DEFAULT -1,bio_match_type_index INTEGER DEFAULT -1,bio_template_type_index INTEGER DEFAULT -1,bio_credential_index INTEGER DEFAULT -1,bio_read_key VARCHAR(255),bio_write_key VARCHAR(255)," &
                                "bio_starting_page INTEGER DEFAULT 0,bio_application_id INTEGER DEFAULT 0,bio_number_of_pages INTEGER DEFAULT 0,bio_number_of_bytes INTEGER DEFAULT 0,bio_match_quality INTEGER DEFAULT 0,bio_require_pin BOOLEAN DEFAULT 0," &
                                "bio_scramble_pin BOOLEAN DEFAULT 0,display_verification_success TEXT,display_verification_user_not_found TEXT,display_verification_user_not_allowed TEXT,verification_methods VARCHAR(255) DEFAULT 'door_reader'," &
                                "allow_finishing_muster BOOLEAN DEFAULT 0,muster_enable_missing_search BOOLEAN DEFAULT 0,enable_reader_stream BOOLEAN DEFAULT 1,show_search_users BOOLEAN DEFAULT 1,update_lists_on_double_click BOOLEAN DEFAULT 1,mustering_group_id INTEGER DEFAULT -1," &
                                "setup_password VARCHAR(16) DEFAULT '',fascn_format TEXT,anti_passback_enabled BOOLEAN DEFAULT 0,anti_passback_ignore_exit BOOLEAN DEFAULT 0,use_big_keyboard BOOLEAN DEFAULT 1,manual_search_default VARCHAR(12) DEFAULT 'Last Name'," &
                                "custom_display_sql1 TEXT,custom_display_sql2 TEXT,custom_display_sql1_enabled BOOLEAN DEFAULT 0,custom_display_sql2_enabled BOOLEAN DEFAULT 0,custom_colors VARCHAR(255) DEFAULT '',muster_antipassback BOOLEAN DEFAULT 0,images_storage_location VARCHAR(255) DEFAULT ''," &
                                "search_employee_no_instead_of_badge_no BOOLEAN DEFAULT 0,lookup_user_by_badge_and_facility BOOLEAN DEFAULT 0,activity_photos BOOLEAN DEFAULT 0,fingerprint_lookup BOOLEAN DEFAULT 0,iris_lookup BOOLEAN DEFAULT 0,visitor_name_entry BOOLEAN DEFAULT 0," &
                                "destination_entry BOOLEAN DEFAULT 0,multiple_occupancy BOOLEAN DEFAULT 0,visitor_badge_types VARCHAR(255) DEFAULT '',enable_idscan_dotnet BOOLEAN DEFAULT 0,assign_temp_visitor_badges BOOLEAN DEFAULT 0,extended_visitor_fields BOOLEAN DEFAULT 0,visitor_profile_id INTEGER DEFAULT -1,check_watch_lists_for_address BOOLEAN DEFAULT 0,check_watch_lists_for_name BOOLEAN DEFAULT 0,mifare_key_a TEXT DEFAULT '',mifare_key_b TEXT DEFAULT '',mifare_settings TEXT DEFAULT '',power_off_interval INTEGER DEFAULT 0," &
                                "send_xpe_to_xpress_freedom BOOLEAN DEFAULT 0,allow_expiration_dates_in_format VARCHAR(55) DEFAULT '',need_pass_set_door BOOLEAN DEFAULT 0,need_pass_occupancy BOOLEAN DEFAULT 0,need_pass_activity BOOLEAN DEFAULT 0,need_pass_entry_exit BOOLEAN DEFAULT 0,need_pass_muster BOOLEAN DEFAULT 0,need_pass_verification BOOLEAN DEFAULT 0,need_pass_enroll BOOLEAN DEFAULT 0,need_pass_set_zone BOOLEAN DEFAULT 0,need_pass_freedom BOOLEAN DEFAULT 0,need_pass_search_users BOOLEAN DEFAULT 0," &
                                "pass_set_door VARCHAR(55) DEFAULT '',pass_occupancy VARCHAR(55) DEFAULT '',pass_activity VARCHAR(55) DEFAULT '',pass_entry_exit VARCHAR(55) DEFAULT '',pass_muster VARCHAR(55) DEFAULT '',pass_verification VARCHAR(55) DEFAULT ''," &
                                "pass_enroll VARCHAR(55) DEFAULT '',pass_set_zone VARCHAR(55) DEFAULT '',pass_freedom VARCHAR(55) DEFAULT '',pass_search_users VARCHAR(55) DEFAULT ''," &
                                "rfid_download_interval INTEGER DEFAULT 5,rfid_trend_interval_timeout INTEGER DEFAULT 4000,rfid_trend_percentage_threshold INTEGER DEFAULT 75,rfid_evaluation_interval INTEGER DEFAULT 1830,rfid_trend_threshold_min_scans INTEGER DEFAULT 50," &
                                "rfid_smoothing_coefficient DOUBLE DEFAULT .8,rfid_number_of_null_values_to_average_scans INTEGER DEFAULT 2,rfid_number_of_trailing_null_values_to_cut INTEGER DEFAULT 1,rfid_require_activity_from_both_entry_and_exit BOOLEAN DEFAULT 1,rfid_debug_rfid BOOLEAN DEFAULT 0," &
                                "image_row_height INTEGER DEFAULT 65,grid_row_height INTEGER DEFAULT 25,max_users_on_grid INTEGER DEFAULT 250,auto_exit_after_not_seen INTEGER DEFAULT 0,minimum_seconds_between_activities INTEGER DEFAULT 60,trend_evaluation_method INTEGER DEFAULT 0,difference_required_to_process DOUBLE DEFAULT .3," &
                                "override_intervals TEXT DEFAULT '',rfid_same_side_entry_check_under DOUBLE DEFAULT .5,rfid_outside_scans_to_average_for_same_side INTEGER DEFAULT 2,event_duration_hours INTEGER DEFAULT 0,event_error_message TEXT DEFAULT '',require_scan_for_badges BOOLEAN DEFAULT 0,culture_code VARCHAR(12) DEFAULT '',enable_events BOOLEAN DEFAULT 0,status_access_granted_entry TEXT DEFAULT '',status_access_granted_exit TEXT DEFAULT ''," &
                                "status_access_denied TEXT DEFAULT '',status_user_not_found TEXT DEFAULT '',barcode_only_numeric BOOLEAN DEFAULT 0,muster_remain_in_zone BOOLEAN DEFAULT 0,ssl_protocol INTEGER DEFAULT -1,allow_users_to_trust_certificates BOOLEAN DEFAULT 1,invalid_colors TEXT DEFAULT ''," &
                                "fp_max_retries INTEGER DEFAULT 0,parse_identiv_card_number BOOLEAN DEFAULT 0,identiv_formats VARCHAR(55) DEFAULT '',barcode_lookup_field VARCHAR(55) DEFAULT '',display_employee_no_instead BOOLEAN DEFAULT 0,require_biometric_on_exit BOOLEAN DEFAULT 0" &
                                ",allow_search_of_invalid_badge BOOLEAN DEFAULT 0,auto_search_users BOOLEAN DEFAULT 0,validate_biometric_from_card BOOLEAN DEFAULT 0,fingerprint_timeout INTEGER DEFAULT 10000,lock_device_after_minutes_not_connected_to_server INTEGER DEFAULT 0,disable_launcher BOOLEAN DEFAULT 0,notify_last_sync_mins INTEGER DEFAULT 0,disable_scan_mins INTEGER DEFAULT 0,wipe_handheld_mins INTEGER DEFAULT 0," &
                                "use_text_size BOOLEAN DEFAULT 0,text_size INTEGER DEFAULT 1,first_name_first BOOLEAN DEFAULT 0,last_name_first BOOLEAN DEFAULT 1,swipe_to_muster BOOLEAN DEFAULT 0,enable_grabba BOOLEAN DEFAULT 0,use_ocr_scan BOOLEAN DEFAULT 0,ocr_read_single_line BOOLEAN DEFAULT 1 NOT NULL,ocr_character_type_regex VARCHAR(55) DEFAULT '',barcode_regex VARCHAR(55) DEFAULT '',barcode_prefix VARCHAR(55) DEFAULT '',barcode_postfix VARCHAR(55) DEFAULT '',ocr_prefix VARCHAR(55) DEFAULT ''," &
                                "ocr_postfix VARCHAR(55) DEFAULT '',form_fields_displayed VARCHAR(255) DEFAULT '',form_field_title VARCHAR(55) DEFAULT 'Questionnaire',reader_validation_sounds VARCHAR(55) DEFAULT '1;2;3',reauthentication_time INTEGER DEFAULT 0 NOT NULL,activity_on_guard_log_in_out BOOLEAN DEFAULT 0 NOT NULL,disable_exit_mode BOOLEAN DEFAULT 0 NOT NULL,enable_form_field_on_entry BOOLEAN DEFAULT 0 NOT NULL,enable_form_field_on_exit BOOLEAN DEFAULT 0 NOT NULL,enable_multi_user_entry_exit BOOLEAN DEFAULT 0 NOT NULL,show_and_sort_by_last_reader_scan BOOLEAN DEFAULT 0 NOT NULL" &
                                ",muster_custom_list_sql TEXT DEFAULT NULL,muster_custom_display_sql TEXT DEFAULT NULL,muster_custom_list_alignment VARCHAR(255) DEFAULT '',muster_custom_list_size VARCHAR(15) DEFAULT '',custom_badge_layouts VARCHAR(255) DEFAULT '',sync_device_time_to_server BOOLEAN DEFAULT 0 NOT NULL" &
                                ",custom_access_granted_sound TEXT DEFAULT '',custom_access_denied_sound TEXT DEFAULT '',custom_user_not_found_sound TEXT DEFAULT '',custom_exit_granted_sound TEXT DEFAULT '',enable_validation_tts BOOLEAN DEFAULT 0 NOT NULL" &
                                ",soft_anti_passback_interval INTEGER DEFAULT 0,soft_anti_passback_enabled BOOLEAN DEFAULT 0,status_anti_passback TEXT DEFAULT '',status_soft_anti_passback TEXT DEFAULT ''" &
                                ",enable_multi_user_temperature_scan BOOLEAN DEFAULT 0 NOT NULL" &
                                ",enable_external_devices_setup BOOLEAN DEFAULT 0 NOT NULL,disable_form_field_prompt_hours INTEGER DEFAULT 0,check_date_field VARCHAR(55) DEFAULT '',check_date_message VARCHAR(255) DEFAULT '',prompt_form_field_once_daily BOOLEAN DEFAULT 0,json_settings TEXT DEFAULT ''" &
                                " )")

        g_htTableVersions("reader_profiles_json") = 1
        ' Carries only a name and one settings TEXT column defaulting to '', in contrast to the
        ' one-column-per-setting layout of reader_profiles. Nothing in the schema links rows of
        ' the two tables.
        g_htTableCreateStatements.Add("reader_profiles_json", "(id INTEGER PRIMARY KEY, " &
                                 "external_id VARCHAR(255), external_data VARCHAR(255), " &
                                 "name VARCHAR(255) COLLATE NOCASE,settings TEXT DEFAULT '',created_at TICKS, " &
                                 "updated_at TICKS, " &
                                 "deleted_at TICKS) ")

        g_htTableVersions("server_activities") = 2
        ' in_or_out and success allow NULL and default to 0. active is INTEGER(1), but the width
        ' does not limit values, so 2 or -1 would be stored as given. The table has no deleted_at
        ' column.
        g_htTableCreateStatements.Add("server_activities", "(id INTEGER PRIMARY KEY, user_id INTEGER(11),login VARCHAR(255),source_ip VARCHAR(255),source_app VARCHAR(255)," &
                              "in_or_out BOOLEAN DEFAULT 0,login_type INTEGER(11),success BOOLEAN DEFAULT 0,timestamp TICKS,booted_at TICKS,checked_in_at TICKS,created_at TICKS,updated_at TICKS,active INTEGER(1))")

        g_htTableVersions("zones") = 4
        ' is_hazard_area defaults to 1 while is_muster_point, is_inventory_area and zone_outside
        ' default to 0, so a zone inserted without flags reads as a hazard area. parent_zone_id
        ' DEFAULT NULL is the same as no default. Nothing stops a zone naming itself or a
        ' descendant as parent, so the schema alone does not rule out a cycle.
        g_htTableCreateStatements.Add("zones", "(id INTEGER PRIMARY KEY, " &
                                 "external_id VARCHAR(255), " &
                                 "external_data VARCHAR(255), " &
                                 "external_data_2 VARCHAR(255), " &
                                 "external_data_3 VARCHAR(255), " &
                                 "updated_at TICKS," &
                                 "deleted_at TICKS," &
                                 "created_at TICKS," &
                                 "name VARCHAR(255) COLLATE NOCASE," &
                                 "zone_outside BOOLEAN DEFAULT 0 NOT NULL," &
                                 "is_muster_point BOOLEAN DEFAULT 0 NOT NULL," &
                                 "is_hazard_area BOOLEAN DEFAULT 1 NOT NULL," &
                                 "is_inventory_area BOOLEAN DEFAULT 0 NOT NULL," &
                                 "polygon_json TEXT," &
                                 "polygon_color VARCHAR(255)," &
                                 "map_id INTEGER," &
                                 "description TEXT," &
                                 "zone_type_id INTEGER(11)," &
                                 "parent_zone_id INTEGER DEFAULT NULL, " &
                                 "address TEXT, " &
                                 "code VARCHAR(255))")

        g_htTableVersions("badge_types") = 2
        ' One column definition is split across two literals, and the trailing space after
        ' uses_default_facility_code keeps it apart from BOOLEAN. Without that space the text
        ' would read uses_default_facility_codeBOOLEAN. default_facility_code here is an INTEGER,
        ' while the same-named reader_profiles column is VARCHAR with default '1'.
        g_htTableCreateStatements.Add("badge_types", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255)," &
                                 "name VARCHAR(255) COLLATE NOCASE, description VARCHAR(255), is_uhf BOOLEAN DEFAULT 0 NOT NULL, uses_default_facility_code " &
                                 "BOOLEAN DEFAULT 0 NOT NULL, default_facility_code INTEGER, wiegand_format_name VARCHAR(255), temporary BOOLEAN DEFAULT 0 NOT NULL, " &
                                "visitor BOOLEAN DEFAULT 0 NOT NULL, guest BOOLEAN DEFAULT 0 NOT NULL, badges_contain_battery BOOLEAN DEFAULT 0 NOT NULL, " &
                                    "auto_exit_on_interval BOOLEAN DEFAULT 0 NOT NULL, auto_exit_interval INTEGER(11), created_at TICKS, updated_at TICKS, deleted_at TICKS )")

        g_htTableVersions("logins_ntids") = 1
        ' ntid uses COLLATE NOCASE, so 'ABC' and 'abc' match, while sid is compared
        ' case-sensitively. login_id is an unchecked integer, so several ntid rows can point at
        ' one login.
        g_htTableCreateStatements.Add("logins_ntids", "(id INTEGER PRIMARY KEY, login_id INTEGER(11), ntid VARCHAR(255) COLLATE NOCASE, sid VARCHAR(255), updated_at TICKS, created_at TICKS, deleted_at TICKS )")

        g_htTableVersions("activity_queue") = 2
        ' Queued messages are ordered by id. Without AUTOINCREMENT, SQLite gives a new row one
        ' above the largest id present, so ORDER BY id follows insertion order even if the top row
        ' was deleted and its id reused. There is no processed flag and no deleted_at column.
        g_htTableCreateStatements.Add("activity_queue", "(id INTEGER PRIMARY KEY, message TEXT,client VARCHAR(255),is_rfid BOOLEAN DEFAULT 0 NOT NULL, created_at TICKS,updated_at TICKS)")

        g_htTableVersions("timezones") = 4
        ' name is NOT NULL and NOCASE but not UNIQUE, so two timezones may share a name.
        ' issues_warning and enable_date_ranges are NOT NULL flags defaulting to 0.
        g_htTableCreateStatements.Add("timezones", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), name VARCHAR(255) NOT NULL COLLATE NOCASE, " &
                                     "description TEXT, issues_warning BOOLEAN DEFAULT 0 NOT NULL, warning_message VARCHAR(255), enable_date_ranges BOOLEAN DEFAULT 0 NOT NULL, " &
                                     "created_at TICKS, updated_at TICKS, deleted_at TICKS)")

        g_htTableVersions("timezone_intervals") = 1
        ' Each row is one time window with seven NOT NULL day flags defaulting to 0, so a window
        ' inserted without day flags reads 0 for all seven. start_time and end_time are TICKS, and
        ' the schema does not require start_time to be below end_time.
        g_htTableCreateStatements.Add("timezone_intervals", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), timezone_id INTEGER, " &
                                     "start_time TICKS, end_time TICKS, monday BOOLEAN DEFAULT 0 NOT NULL,tuesday BOOLEAN DEFAULT 0 NOT NULL,wednesday BOOLEAN DEFAULT 0 NOT NULL," &
                                     "thursday BOOLEAN DEFAULT 0 NOT NULL,friday BOOLEAN DEFAULT 0 NOT NULL,saturday BOOLEAN DEFAULT 0 NOT NULL," &
                                     "sunday BOOLEAN DEFAULT 0 NOT NULL,created_at TICKS, updated_at TICKS, deleted_at TICKS)")

        g_htTableVersions("timezones_users") = 1
        ' Adds external_status to the usual external_* columns and links a timezone to a user with
        ' two unchecked integers.
        g_htTableCreateStatements.Add("timezones_users", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), external_data_2 VARCHAR(255), " &
                                     "external_status VARCHAR(255), timezone_id INTEGER, user_id INTEGER, created_at TICKS, updated_at TICKS, deleted_at TICKS)")

        g_htTableVersions("groups_readers") = 1
        ' Carries external_data through external_data_3. It pairs a group with a reader, plus a
        ' timezone_id that allows NULL.
        g_htTableCreateStatements.Add("groups_readers", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), external_data_2 VARCHAR(255), external_data_3 VARCHAR(255), group_id INTEGER(11),reader_id INTEGER(11)," &
                              "timezone_id INTEGER(11),created_at TICKS,updated_at TICKS,deleted_at TICKS)")

        g_htTableVersions("alerts_muster_activities") = 1
        ' A join between alerts and muster_activities that also carries user_id. It has no
        ' external_* columns.
        g_htTableCreateStatements.Add("alerts_muster_activities", "(id INTEGER PRIMARY KEY, alert_id INTEGER,muster_activity_id INTEGER,user_id INTEGER,created_at TICKS,updated_at TICKS,deleted_at TICKS)")

        g_htTableVersions("pre_registration") = 2
        ' external_id is VARCHAR(55) here and VARCHAR(255) in most tables, and the length is not
        ' enforced either way. result is a plain INTEGER and image a BLOB. sponsor_id links to
        ' nothing SQLite checks.
        g_htTableCreateStatements.Add("pre_registration", "(id INTEGER PRIMARY KEY, external_id VARCHAR(55), external_data VARCHAR(255), sponsor_name VARCHAR(255), sponsor_id INTEGER, " &
                                     "visitor_first_name VARCHAR(55), visitor_last_name VARCHAR(55), visitor_email VARCHAR(55), arrival_date TICKS, " &
                                     "number_of_days INTEGER, image BLOB, result INTEGER, created_at TICKS, updated_at TICKS, deleted_at TICKS)")

        g_htTableVersions("twilio_messages_recieved") = 1
        ' The column names use PascalCase, unlike the snake_case used elsewhere. SQLite matches
        ' identifiers case-insensitively, so Sid and sid name the same column. Processed is NOT
        ' NULL DEFAULT 0, and Price is DOUBLE and so has REAL affinity.
        g_htTableCreateStatements.Add("twilio_messages_recieved", "(id INTEGER PRIMARY KEY, Sid VARCHAR(55), AccountSid VARCHAR(55), Body TEXT, DateCreated TICKS, DateSent TICKS, " &
                                     "DateUpdated TICKS, Direction VARCHAR(55), FromPhone VARCHAR(55), Price DOUBLE, Status VARCHAR(55), ToPhone VARCHAR(55), Processed BOOLEAN DEFAULT 0 NOT NULL, created_at TICKS, updated_at TICKS, deleted_at TICKS)")

        g_htTableVersions("external_users") = 7
        ' raw_card_scan is UNIQUE, but SQLite treats NULLs as distinct, so many rows can leave it
        ' NULL while two rows with the same scan text conflict. The ten user-defined name/value
        ' pairs are fixed columns, so an eleventh pair would need a new column. picture is
        ' VARBINARY with NUMERIC affinity, which keeps bound blobs unchanged.
        g_htTableCreateStatements.Add("external_users", "(id INTEGER PRIMARY KEY,first_name VARCHAR(55), last_name VARCHAR(55),employee_no VARCHAR(55),watch_list BOOLEAN DEFAULT 0 NOT NULL, " &
                                     "picture VARBINARY,company_name VARCHAR(255),raw_card_scan VARCHAR(55) UNIQUE,expiration_date TICKS,user_type VARCHAR(255)," &
                                     "mobile_phone VARCHAR(55)," &
                                     "udf_name_1 VARCHAR(55),udf_value_1 VARCHAR(255)," &
                                     "udf_name_2 VARCHAR(55),udf_value_2 VARCHAR(255)," &
                                     "udf_name_3 VARCHAR(55),udf_value_3 VARCHAR(255)," &
                                     "udf_name_4 VARCHAR(55),udf_value_4 VARCHAR(255)," &
                                     "udf_name_5 VARCHAR(55),udf_value_5 VARCHAR(255)," &
                                     "udf_name_6 VARCHAR(55),udf_value_6 VARCHAR(255)," &
                                     "udf_name_7 VARCHAR(55),udf_value_7 VARCHAR(255)," &
                                     "udf_name_8 VARCHAR(55),udf_value_8 VARCHAR(255)," &
                                     "udf_name_9 VARCHAR(55),udf_value_9 VARCHAR(255)," &
                                     "udf_name_10 VARCHAR(55),udf_value_10 VARCHAR(255))")

        g_htTableVersions("watch_lists") = 2
        ' A list inserted with only a name reads always_deny 0, play_sound 1 and vibrate 0, since
        ' play_sound is the only flag defaulting to 1. All three flags are NOT NULL.
        g_htTableCreateStatements.Add("watch_lists", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), always_deny BOOLEAN DEFAULT 0 NOT NULL, play_sound BOOLEAN DEFAULT 1 NOT NULL, vibrate BOOLEAN DEFAULT 0 NOT NULL, description TEXT, " &
                                     "name VARCHAR(255), created_at TICKS, updated_at TICKS, deleted_at TICKS)")

        g_htTableVersions("events") = 3
        ' ticketing_enabled and default_number_tickets are NOT NULL, and default_number_tickets
        ' defaults to 1. max_allowed_users defaults to 0 and allows NULL, while
        ' enable_max_users_validation is a separate flag, so the stored maximum and whether it is
        ' enabled live in different columns. parent_id is a nullable integer.
        g_htTableCreateStatements.Add("events", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), parent_id INTEGER,name VARCHAR(255), description TEXT, archived BOOLEAN BOOLEAN DEFAULT 0 NOT NULL," &
                                     "display_expected_users BOOLEAN DEFAULT 0 NOT NULL,single_scan_enabled BOOLEAN DEFAULT 0 NOT NULL,enable_max_users_validation BOOLEAN DEFAULT 0 NOT NULL,max_allowed_users INTEGER(11) DEFAULT 0,start_time TICKS, end_time TICKS, " &
                                     "ticketing_enabled BOOLEAN DEFAULT 0 NOT NULL, default_number_tickets INTEGER DEFAULT 1 NOT NULL, " &
                                     "created_at TICKS, updated_at TICKS, deleted_at TICKS)")

        ' This table and the next three are identical join shapes that attach an event to a zone,
        ' company, group or user by integer id. No UNIQUE constraint covers any pair.
        g_htTableVersions("events_zones") = 1
        g_htTableCreateStatements.Add("events_zones", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), external_data_2 VARCHAR(255), event_id INTEGER(11),zone_id INTEGER(11),updated_at TICKS,deleted_at TICKS,created_at TICKS)")

        ' events_companies has version 2 even though its columns match events_zones, which has
        ' version 1. Matching definitions do not imply matching version numbers.
        g_htTableVersions("events_companies") = 2
        g_htTableCreateStatements.Add("events_companies", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), external_data_2 VARCHAR(255), event_id INTEGER(11),company_id INTEGER(11),updated_at TICKS,deleted_at TICKS,created_at TICKS)")

        g_htTableVersions("events_groups") = 1
        ' Attaches an event to a group, with the same columns as events_zones.
        g_htTableCreateStatements.Add("events_groups", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), external_data_2 VARCHAR(255), event_id INTEGER(11),group_id INTEGER(11),updated_at TICKS,deleted_at TICKS,created_at TICKS)")

        g_htTableVersions("events_users") = 1
        ' Attaches an event to a single user, with the same columns as events_zones.
        g_htTableCreateStatements.Add("events_users", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), external_data_2 VARCHAR(255), event_id INTEGER(11),user_id INTEGER(11),updated_at TICKS,deleted_at TICKS,created_at TICKS)")

        g_htTableVersions("event_activities") = 2
        ' The `_` continuation puts & at the start of the second line. The comma that ends
        ' badge_no sits inside the first literal, so the join still separates the columns. valid
        ' is NOT NULL DEFAULT 0, and invalid_reason is free text stored next to it.
        g_htTableCreateStatements.Add("event_activities", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), event_id INTEGER(11), reader_id INTEGER(11), zone_id INTEGER(11), badge_no VARCHAR(255)," _
                                     & "badge_id INTEGER(11), valid BOOLEAN DEFAULT 0 NOT NULL,invalid_reason VARCHAR(255),user_id INTEGER(11), user_name VARCHAR(255),processed BOOLEAN DEFAULT 0 NOT NULL,updated_at TICKS,created_at TICKS,timestamp TICKS, deleted_at TICKS)")

        g_htTableVersions("software_event_queue") = 3
        ' retry_count has no default here, unlike badge_activities, so a row inserted without it
        ' holds NULL. Arithmetic such as retry_count + 1 then gives NULL, not 1. processed and
        ' remove_event are NOT NULL flags defaulting to 0.
        g_htTableCreateStatements.Add("software_event_queue", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), type VARCHAR(255), serialized_data TEXT, processed BOOLEAN DEFAULT 0 NOT NULL,retry_count INTEGER(11),last_error TEXT,serialized_data_mapped TEXT,remove_event BOOLEAN DEFAULT 0 NOT NULL,updated_at TICKS,created_at TICKS,deleted_at TICKS)")

        g_htTableVersions("holidays") = 1
        ' repeat_yearly is a NOT NULL flag. start_date and end_date are TICKS with no check on
        ' their order.
        g_htTableCreateStatements.Add("holidays", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), name VARCHAR(255),updated_at TICKS, deleted_at TICKS,created_at TICKS, " &
                                     "start_date TICKS, end_date TICKS, repeat_yearly BOOLEAN DEFAULT 0 NOT NULL, description TEXT)")

        g_htTableVersions("groups_holidays") = 2
        ' A three-way link among a group, a timezone and a holiday, all stored as unchecked
        ' integers.
        g_htTableCreateStatements.Add("groups_holidays", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), group_id INTEGER,timezone_id INTEGER,holiday_id INTEGER,updated_at TICKS, deleted_at TICKS,created_at TICKS)")

        g_htTableVersions("timezone_dates") = 1
        ' Date ranges keyed by timezone_id, stored next to the enable_date_ranges flag on
        ' timezones.
        g_htTableCreateStatements.Add("timezone_dates", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), timezone_id INTEGER,start_date TICKS, end_date TICKS, updated_at TICKS, deleted_at TICKS,created_at TICKS)")

        g_htTableVersions("badge_invalid_statuses") = 1
        ' A list of names only. badges.invalid is a VARCHAR(100) text column, not an integer id,
        ' so the schema does not connect badges to this table by id.
        g_htTableCreateStatements.Add("badge_invalid_statuses", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), name VARCHAR(255),updated_at TICKS, deleted_at TICKS,created_at TICKS) ")

        g_htTableVersions("udfs") = 3
        ' display_index defaults to 100 and user_profile_ids to ''. user_profile_ids is one TEXT
        ' column, so several profile ids can be kept only by packing them into that string.
        ' lookup_table, lookup_field and lookup_value are VARCHAR(50) text.
        g_htTableCreateStatements.Add("udfs", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), name VARCHAR(255) COLLATE NOCASE, display_index INTEGER DEFAULT 100, " &
                                                                         "user_profile_ids VARCHAR(255) DEFAULT '', " &
                                                                         "udf_type INTEGER DEFAULT 0, " &
                                                                         "show_globally BOOLEAN DEFAULT 0 NOT NULL, " &
                                                                         "show_status BOOLEAN DEFAULT 0 NOT NULL, " &
                                                                         "lookup_table VARCHAR(50), " &
                                                                         "lookup_field VARCHAR(50), " &
                                                                         "lookup_value VARCHAR(50), " &
                                                                         "updated_at TICKS,deleted_at TICKS,created_at TICKS)")

        g_htTableVersions("users_udfs") = 2
        ' value is VARCHAR(512), the widest VARCHAR declared in this method, though SQLite ignores
        ' the width. Each row pairs a user_id with a udf_id and holds the value and a status
        ' string.
        g_htTableCreateStatements.Add("users_udfs", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), user_id INTEGER, udf_id INTEGER, value VARCHAR(512), status VARCHAR(255), updated_at TICKS,deleted_at TICKS,created_at TICKS)")

        g_htTableVersions("datamanager_table_states") = 2
        ' name is UNIQUE COLLATE NOCASE, so 'Users' and 'users' collide. Inserting the second
        ' fails unless the statement uses INSERT OR REPLACE or an upsert. The spaces after "(" are
        ' harmless.
        g_htTableCreateStatements.Add("datamanager_table_states", "(  id INTEGER PRIMARY KEY, name VARCHAR(255) UNIQUE COLLATE NOCASE,value TEXT,dm_guid GUID,created_at TICKS,updated_at TICKS,deleted_at TICKS)")

        g_htTableVersions("startup_import_databases") = 2
        ' enabled, run_at_startup and run_as_activity are NOT NULL flags defaulting to 0.
        ' sync_order defaults to 0, so databases inserted without it tie when sorted. run_interval
        ' and connection_type are text, and last_run_at is TICKS.
        g_htTableCreateStatements.Add("startup_import_databases", "(id INTEGER PRIMARY KEY, " &
                                                                  "name VARCHAR(255) DEFAULT '',enabled BOOLEAN DEFAULT 0 NOT NULL,run_at_startup BOOLEAN DEFAULT 0 NOT NULL," &
                                                                  "run_as_activity BOOLEAN DEFAULT 0 NOT NULL,sync_order INTEGER DEFAULT 0,run_interval VARCHAR(255) DEFAULT '',connection_type VARCHAR(255) DEFAULT ''," &
                                                                  "connection_string TEXT DEFAULT '',test_query TEXT DEFAULT '',last_run_at TICKS,created_at TICKS,updated_at TICKS,deleted_at TICKS)")

        g_htTableVersions("startup_import_tables") = 4
        ' The three limiting_field / limiting_sql / limiting_default triples are fixed columns
        ' with '' defaults. check_data_for_updated_at defaults to 1, while query_with_datareader,
        ' is_export, is_picture and delete_missing_records default to 0. startup_import_id is an
        ' unchecked integer, and table_order defaults to 0.
        g_htTableCreateStatements.Add("startup_import_tables", "(id INTEGER PRIMARY KEY, table_order INTEGER(11) DEFAULT 0,startup_import_id INTEGER(11),table_id_prefix VARCHAR(255)" &
                                                               " DEFAULT '',table_name VARCHAR(255) DEFAULT '',import_sql TEXT DEFAULT '',limiting_field TEXT DEFAULT '',limiting_sql TEXT DEFAULT '',limiting_default TEXT DEFAULT ''" &
                                                               ",limiting_field_2 TEXT DEFAULT '',limiting_sql_2 TEXT DEFAULT '',limiting_default_2 TEXT DEFAULT '',limiting_field_3 TEXT DEFAULT ''" &
                                                               ",limiting_sql_3 TEXT DEFAULT '',limiting_default_3 TEXT DEFAULT ''" &
                                                               ",picture_import_params TEXT DEFAULT '',mapping TEXT DEFAULT '',post_sql TEXT DEFAULT '',pre_sql TEXT DEFAULT '',query_with_datareader BOOLEAN DEFAULT 0 NOT NULL," &
                                                               "check_data_for_updated_at BOOLEAN DEFAULT 1 NOT NULL,is_export BOOLEAN DEFAULT 0 NOT NULL,is_picture BOOLEAN DEFAULT 0 NOT NULL,delete_missing_records BOOLEAN DEFAULT 0 NOT NULL,external_id_field VARCHAR(255) DEFAULT '',created_at TICKS,updated_at TICKS,deleted_at TICKS)")

        g_htTableVersions("user_occupancy") = 1
        ' id is INTEGER(11) NOT NULL but not a PRIMARY KEY, so it is not a rowid alias. SQLite
        ' does not assign it, the writer must supply it, and two rows with the same id are
        ' accepted. The table still has its own hidden rowid.
        g_htTableCreateStatements.Add("user_occupancy", "(id INTEGER(11) NOT NULL, external_id VARCHAR(255), external_data VARCHAR(255), current_zone_id INTEGER(11), current_zone_timestamp TICKS,last_seen_reader_id INTEGER(11),last_seen_timestamp TICKS,created_at TICKS,updated_at TICKS,deleted_at TICKS)")

        g_htTableVersions("users") = 14
        ' first_name and last_name are NOCASE, so sorting by last_name places 'abc' and 'Abc'
        ' together. employee_no is plain VARCHAR(55), so matching on it is case-sensitive. active
        ' defaults to 1, is_visitor and is_host to 0, and host_id DEFAULT NULL is the same as no
        ' default. fp1, fp2 and id_image are BLOBs stored in the user row itself, while picture_id
        ' is an integer link.
        g_htTableCreateStatements.Add("users", "(id INTEGER PRIMARY KEY, " &
                                     "external_id VARCHAR(255), " &
                                     "external_data VARCHAR(255), " &
                                     "external_data_2 VARCHAR(255), " &
                                     "updated_at TICKS," &
                                     "deleted_at TICKS," &
                                     "guid VARCHAR(255)," &
                                     "employee_no VARCHAR(55)," &
                                     "active BOOLEAN DEFAULT 1 NOT NULL," &
                                     "first_name VARCHAR(255) COLLATE NOCASE," &
                                     "last_name VARCHAR(255) COLLATE NOCASE," &
                                     "mi VARCHAR(255)," &
                                     "user_profile_id INTEGER(11)," &
                                     "company_id INTEGER(11)," &
                                     "email VARCHAR(255) DEFAULT ''," &
                                     "telephone VARCHAR(255)," &
                                     "created_by INTEGER(11)," &
                                     "updated_by INTEGER(11)," &
                                     "created_at TICKS," &
                                     "remember_token VARCHAR(255)," &
                                     "remember_token_expires_at TICKS," &
                                     "picture_id INTEGER(11)," &
                                     "drivers_license_number VARCHAR(255)," &
                                     "drivers_license_state VARCHAR(255)," &
                                     "telephone_cell VARCHAR(255)," &
                                     "address_country VARCHAR(255)," &
                                     "address_zip VARCHAR(255)," &
                                     "address_city VARCHAR(255)," &
                                     "address_state VARCHAR(255)," &
                                     "title VARCHAR(255)," &
                                     "salutation VARCHAR(255)," &
                                     "gender VARCHAR(255)," &
                                     "address_line_1 VARCHAR(255)," &
                                     "address_line_2 VARCHAR(255)," &
                                     "state VARCHAR(25)," &
                                     "emergency_creation BOOLEAN DEFAULT 0 NOT NULL," &
                                     "start_date TICKS," &
                                     "end_date TICKS," &
                                     "watch_list_id INTEGER(11)," &
                                     "is_visitor BOOLEAN DEFAULT 0 NOT NULL," &
                                     "is_host BOOLEAN DEFAULT 0 NOT NULL," &
                                     "host_id INTEGER DEFAULT NULL, " &
                                     "nda_signed BOOLEAN DEFAULT 0 NOT NULL, " &
                                     "raw_scan TEXT," &
                                     "fp1 BLOB," &
                                     "fp2 BLOB," &
                                     "id_image BLOB," &
                                     "last_form_field_response TICKS," &
                                     "client_settings_id INTEGER," &
                                     "default_entry_zone_id INTEGER," &
                                     "device_activation INTEGER," &
                                     "registration_expires_at TICKS)")

        g_htTableVersions("badges") = 6
        ' badge_no and raw_badge_data are NOCASE, so a lookup on 'ab12' finds a badge stored as
        ' 'AB12'. Neither column is UNIQUE, so two badges can carry the same number. invalid is
        ' text defaulting to '', so a badge with no status set holds an empty string rather than
        ' NULL.
        g_htTableCreateStatements.Add("badges", "(id INTEGER PRIMARY KEY, " &
                                     "external_id VARCHAR(255), " &
                                     "external_data VARCHAR(255), " &
                                     "external_data_2 VARCHAR(255), " &
                                     "updated_at TICKS," &
                                     "created_at TICKS," &
                                     "deleted_at TICKS," &
                                     "user_id INTEGER(11)," &
                                     " badge_no VARCHAR(255) COLLATE NOCASE," &
                                     "raw_badge_data VARCHAR(255) COLLATE NOCASE," &
                                     "facility_code VARCHAR(40)," &
                                     " badge_type_id INTEGER(11)," &
                                     " badge_layout_id INTEGER(11)," &
                                     "invalid VARCHAR(100) DEFAULT ''," &
                                     "battery INTEGER(11) DEFAULT 0," &
                                     " activation_date TICKS," &
                                     " expiration_date TICKS," &
                                     "pin VARCHAR(40)," &
                                     " pin_exempt BOOLEAN DEFAULT 0 NOT NULL," &
                                     "badge_field_data_1  VARCHAR(255)," &
                                     "badge_field_data_2  VARCHAR(255)," &
                                     "badge_field_data_3  VARCHAR(255))")

        g_htTableVersions("badge_layouts") = 5
        ' external_data and external_data_2 are TEXT here instead of VARCHAR(255), but both map to
        ' TEXT affinity, so storage is the same. page_width defaults to 8.5 and page_height to 11.
        ' The margins and landscape are NOT NULL DEFAULT 0, and layout_type is NOT NULL DEFAULT 1.
        g_htTableCreateStatements.Add("badge_layouts", "(id INTEGER PRIMARY KEY, " &
                                     "external_id VARCHAR(255), " &
                                     "external_data TEXT, " &
                                    "external_data_2 TEXT, " &
                                     "updated_at TICKS," &
                                     "created_at TICKS," &
                                     "deleted_at TICKS," &
                                     "name VARCHAR(255), " &
                                     "top_margin DOUBLE NOT NULL DEFAULT 0, " &
                                     "left_margin DOUBLE NOT NULL DEFAULT 0, " &
                                     "landscape BOOLEAN NOT NULL DEFAULT 0, " &
                                     "page_width DOUBLE DEFAULT 8.5, " &
                                     "page_height DOUBLE DEFAULT 11, " &
                                     "badge_data TEXT, " &
                                     "query_string TEXT," &
                                     "query_string_client TEXT," &
                                     "type INTEGER," &
                                     "layout_type INTEGER NOT NULL DEFAULT 1)")

        g_htTableVersions("badge_layout_replace_text") = 2
        ' Maps an object_identifier to a badge_field / db_field pair under a badge_layout_id. The
        ' table has no external_data column. The layout link is unchecked, so rows stay if the
        ' layout row is deleted.
        g_htTableCreateStatements.Add("badge_layout_replace_text", "(id INTEGER PRIMARY KEY, " &
                                     "external_id VARCHAR(255), " &
                                     "updated_at TICKS," &
                                     "created_at TICKS," &
                                     "deleted_at TICKS," &
                                     "object_identifier INTEGER, " &
                                     "badge_field VARCHAR(55), " &
                                     "db_field VARCHAR(55), " &
                                     "badge_layout_id INTEGER)")

        g_htTableVersions("roles") = 12
        ' The permission columns are INTEGER(1) NOT NULL DEFAULT 0 rather than BOOLEAN. INTEGER(1)
        ' gets INTEGER affinity and BOOLEAN gets NUMERIC, so both end up as integers, and the (1)
        ' does not restrict values to 0 or 1. time_card_admin, receive_registration_email and
        ' is_inspector use BOOLEAN. enabled_features is free TEXT.
        g_htTableCreateStatements.Add("roles", "(id INTEGER PRIMARY KEY, " &
                                     "external_id VARCHAR(255), " &
                                     "external_data VARCHAR(255), " &
                                     "name VARCHAR(255) COLLATE NOCASE, " &
                                     "is_admin INTEGER(1) NOT NULL DEFAULT 0, " &
                                     "is_default INTEGER(1) NOT NULL DEFAULT 0, " &
                                     "can_enter_exit_users INTEGER(1) NOT NULL DEFAULT 0, " &
                                     "can_login_workforce INTEGER(1) NOT NULL DEFAULT 0, " &
                                     "can_add_records INTEGER(1) NOT NULL DEFAULT 0," &
                                     "can_change_settings INTEGER(1) NOT NULL DEFAULT 0, " &
                                     "can_check_inventory_in_and_out INTEGER(1) NOT NULL DEFAULT 0," &
                                     "can_delete_records INTEGER(1) NOT NULL DEFAULT 0," &
                                     "can_edit_records INTEGER(1) NOT NULL DEFAULT 0," &
                                     "can_set_badge_status INTEGER(1) NOT NULL DEFAULT 0," &
                                     "can_view_records INTEGER(1) NOT NULL DEFAULT 0," &
                                     "can_print_badges INTEGER(1) NOT NULL DEFAULT 0," &
                                     "client_settings_id INTEGER," &
                                     "time_card_admin BOOLEAN NOT NULL DEFAULT 0," &
                                     "receive_registration_email BOOLEAN NOT NULL DEFAULT 0,is_inspector BOOLEAN NOT NULL DEFAULT 0," &
                                     "enabled_features TEXT," &
                                     "updated_at TICKS," &
                                     "deleted_at TICKS," &
                                     "created_at TICKS)")


        g_htTableVersions("pictures") = 4
        ' picture is LONGVARBINARY, which has NUMERIC affinity, while thumbnail and tiny are BLOB;
        ' bound byte arrays are stored as blobs in all three. picture_size, thumbnail_size and
        ' tiny_size are separate integers that SQLite does not check against the blob lengths.
        ' file_type is VARCHAR(4), which is not enforced.
        g_htTableCreateStatements.Add("pictures", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), thumbnails_created BOOLEAN DEFAULT 0 NOT NULL, " &
                                 "picture_size INTEGER(11),thumbnail_size INTEGER(11),tiny_size INTEGER(11),file_type VARCHAR(4),file_timestamp TICKS,employee_no VARCHAR(255), " &
                                 "user_id INTEGER(11),updated_at TICKS,created_at TICKS,deleted_at TICKS,picture LONGVARBINARY,thumbnail BLOB,tiny BLOB)")

        g_htTableVersions("settings") = 2
        ' A name/value store in which name is UNIQUE and NOCASE, so 'Theme' and 'THEME' are the
        ' same key. value has TEXT affinity, so a number bound as an integer is converted and
        ' comes back as text: 5 is stored as '5'.
        g_htTableCreateStatements.Add("settings", "(  id INTEGER PRIMARY KEY, name VARCHAR(255) UNIQUE COLLATE NOCASE,value TEXT,created_at TICKS,updated_at TICKS,deleted_at TICKS)")

        g_htTableVersions("companies") = 3
        ' name is NOT NULL NOCASE, and vendor_no is NOCASE too. can_issue_to, has_users, is_mfg
        ' and is_vendor default to 1, so a company inserted with only a name has all four set. The
        ' runs of spaces inside these pieces are only whitespace.
        g_htTableCreateStatements.Add("companies", "(id INTEGER PRIMARY KEY, external_id VARCHAR(55), external_data VARCHAR(255), name VARCHAR(255) NOT NULL COLLATE NOCASE," &
                                    "code VARCHAR(55), address TEXT,address_2 TEXT,city VARCHAR(55),state VARCHAR(55),zip VARCHAR(55),country TEXT,email VARCHAR(55)," &
                                    "telephone VARCHAR(55),fax VARCHAR(55),contact VARCHAR(55),notes TEXT,can_issue_to BOOLEAN DEFAULT 1 NOT NULL,has_users    BOOLEAN DEFAULT 1 NOT NULL," &
                                    "is_mfg       BOOLEAN DEFAULT 1 NOT NULL,is_vendor    BOOLEAN DEFAULT 1 NOT NULL,vendor_no    VARCHAR(255) COLLATE NOCASE,created_by INTEGER(11)," &
                                    "updated_by INTEGER(11),created_at TICKS,updated_at TICKS,deleted_at TICKS)")

        g_htTableVersions("badge_layouts_companies") = 2
        ' Links a badge layout to a company and a role_id with an is_default flag. Nothing limits
        ' defaults to one per company or role.
        g_htTableCreateStatements.Add("badge_layouts_companies", "(  id INTEGER PRIMARY KEY, badge_layout_id INTEGER,company_id INTEGER,is_default BOOLEAN DEFAULT 0 NOT NULL,role_id INTEGER,created_at TICKS,updated_at TICKS,deleted_at TICKS)")

        g_htTableVersions("readers") = 16
        ' The freedom_port and freedom_success defaults are the strings '80' and '2', and TEXT
        ' affinity keeps them as text, so code reading them gets strings to parse. muster_to_zone
        ' defaults to -1, and xpt_rfid_assign_flag is NOT NULL DEFAULT 0. guid and credential are
        ' plain text columns with no uniqueness rule.
        g_htTableCreateStatements.Add("readers", "(id INTEGER PRIMARY KEY, " &
                                     "external_id VARCHAR(255), " &
                                     "external_data VARCHAR(255), " &
                                     "external_data_2 VARCHAR(255), " &
                                     "external_data_3 VARCHAR(255), " &
                                     "name VARCHAR(255) COLLATE NOCASE," &
                                     "updated_at TICKS," &
                                     "created_at TICKS," &
                                     "deleted_at TICKS," &
                                     "external_muster_reader_id INTEGER(11)," &
                                     "is_external_muster_reader BOOLEAN DEFAULT 0 NOT NULL," &
                                     "muster_to_zone INTEGER DEFAULT -1," &
                                     "rfid_reader_id INTEGER(11)," &
                                     "rfid_requires_pairing BOOLEAN DEFAULT 0 NOT NULL," &
                                     "enable_same_zone_entry BOOLEAN DEFAULT 0 NOT NULL," &
                                     "rfid_process_as_trend BOOLEAN DEFAULT 0 NOT NULL," &
                                     "rfid_entry_mode INTEGER(11)," &
                                     "rfid_asset_modes VARCHAR(40)," &
                                     "xpt_rfid_assign_flag INTEGER DEFAULT 0 NOT NULL," &
                                         "location_id INTEGER," &
                                         "antenna_port INTEGER," &
                                         "power INTEGER," &
                                         "credential VARCHAR(255)," &
                                         "guid VARCHAR(255)," &
                                     "door_id INTEGER(11)," &
                                     "zone_id INTEGER(11)," &
                                     "group_id INTEGER(11)," &
                                     "profile_id INTEGER(11)," &
                                     "card_and_pin_mode INTEGER(11)," &
                                     "server_reader BOOLEAN DEFAULT 0 NOT NULL," &
                                     "external_reader BOOLEAN DEFAULT 0 NOT NULL," &
                                     "freedom_name VARCHAR(255) DEFAULT 'Freedom Board'," &
                                     "freedom_key VARCHAR(16) DEFAULT 'RALVARIARALVARIA'," &
                                     "freedom_ip VARCHAR(255) DEFAULT ''," &
                                     "freedom_port VARCHAR(255) DEFAULT '80'," &
                                     "freedom_success VARCHAR(255) DEFAULT '2'," &
                                     "freedom_response_type VARCHAR(40)," &
                                     "freedom_relay_sense BOOLEAN DEFAULT 0 NOT NULL," &
                                     "freedom_debug BOOLEAN DEFAULT 0 NOT NULL," &
                                     "freedom_enqueue_requests BOOLEAN DEFAULT 1 NOT NULL, " &
                                     "switch_to_muster BOOLEAN DEFAULT 0 NOT NULL, " &
                                     "muster_mode BOOLEAN DEFAULT 0 NOT NULL, " &
                                     "id_scan_license TEXT," &
                                     "id_scan_mrz_license TEXT," &
                                     "timezone_info VARCHAR(40)," &
                                     "daylight_savings BOOLEAN DEFAULT 0 NOT NULL," &
                                     "rfid_rssi INTEGER(11))")

        g_htTableVersions("reader_status") = 1
        ' As in user_occupancy, id is NOT NULL but not the primary key, so the writer supplies it
        ' and duplicates are not refused. is_online is NOT NULL DEFAULT 0, and last_sync_version
        ' is TEXT.
        g_htTableCreateStatements.Add("reader_status", "(id INTEGER(11) NOT NULL, " &
                                                      "external_id VARCHAR(255), external_data VARCHAR(255), last_sync_version TEXT, last_synced_at TICKS,last_ip_address VARCHAR(255),is_online BOOLEAN DEFAULT 0 NOT NULL,created_at TICKS,updated_at TICKS,deleted_at TICKS)")


        g_htTableVersions("rfid_readers") = 6
        ' wait_to_send_alert_ms is NOT NULL with default 45000, while tag_collection_interval_ms
        ' and rssi_threshold have no default. update_interval and update_time are TICKS, and
        ' other_settings is free TEXT.
        g_htTableCreateStatements.Add("rfid_readers", "(id INTEGER PRIMARY KEY, external_id VARCHAR(55), external_data VARCHAR(255), name VARCHAR(55),rfid_reader_type_id INTEGER,ip_address VARCHAR(55),port INTEGER," _
                              & "com_port INTEGER,connection_mode VARCHAR(55),number_of_antennas INTEGER,only_known_badges BOOLEAN DEFAULT 0 NOT NULL,convert_tag_scans_to_decimal BOOLEAN DEFAULT 0 NOT NULL," _
                              & "rssi_threshold INTEGER,single_tag_mode BOOLEAN DEFAULT 0 NOT NULL,tag_collection_interval_ms INTEGER,update_interval TICKS,update_time TICKS,enabled BOOLEAN DEFAULT 0 NOT NULL," _
                              & "wait_to_send_alert_ms INTEGER DEFAULT 45000 NOT NULL, other_settings TEXT,mac_address VARCHAR(255),auth_key VARCHAR(255),created_at TICKS, updated_at TICKS, deleted_at TICKS)")

        g_htTableVersions("reports") = 2
        ' sqlquery holds SQL as TEXT, and header_image is a BLOB. name is NOT NULL NOCASE but not
        ' UNIQUE.
        g_htTableCreateStatements.Add("reports", "(id INTEGER PRIMARY KEY, name VARCHAR(255) NOT NULL COLLATE NOCASE, description TEXT, sqlquery TEXT, " &
                                 "report_title VARCHAR(255), header_image BLOB, created_at TICKS, updated_at TICKS, deleted_at TICKS)")

        g_htTableVersions("server_logs") = 3
        ' acknowledged defaults to 1 here, the reverse of messages and alarm_activities, where it
        ' defaults to 0. A log row inserted without that column therefore reads as acknowledged.
        ' source and type are integers, and data is free TEXT.
        g_htTableCreateStatements.Add("server_logs", "(id INTEGER PRIMARY KEY, " &
                                     "source INTEGER," &
                                     "type INTEGER," &
                                     "created_at TICKS," &
                                     "updated_at TICKS," &
                                     "deleted_at TICKS," &
                                     "acknowledged BOOLEAN DEFAULT 1 NOT NULL," &
                                     "data TEXT)")

        g_htTableVersions("doors") = 8
        ' access_direction is a NOT NULL flag defaulting to 1, and badge_id defaults to -1.
        ' zone_1_id, zone_2_id, printer_id and the external entry and exit reader ids are
        ' unchecked integers. gps_radius is an integer with no unit fixed by the schema.
        g_htTableCreateStatements.Add("doors", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), external_data_2 VARCHAR(255), updated_at TICKS, deleted_at TICKS, created_at TICKS, paired_external_data VARCHAR(255), name VARCHAR(255) COLLATE NOCASE," &
                              "badge_id INTEGER(11) DEFAULT -1,access_direction BOOLEAN DEFAULT 1 NOT NULL,gps_location VARCHAR(255),gps_radius INTEGER(11),zone_1_id INTEGER(11)," &
                              "zone_2_id INTEGER(11),printer_id INTEGER(11),external_entry_reader_id INTEGER(11),external_exit_reader_id INTEGER(11))")

        g_htTableVersions("alerts") = 3
        ' acknowledged_flags is INTEGER(11) defaulting to 0 rather than a BOOLEAN, so it holds
        ' whatever integer is written. alert_source is text and alert_source_type an integer.
        g_htTableCreateStatements.Add("alerts", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), name VARCHAR(255),description TEXT,alert_source VARCHAR(255),alert_source_type INTEGER," &
                                     " acknowledged_flags INTEGER(11) DEFAULT 0,timestamp TICKS,created_at TICKS,updated_at TICKS,deleted_at TICKS)")

        g_htTableVersions("badge_printers") = 3
        ' serialized_printerinfo is free TEXT, and name is NOT NULL NOCASE without UNIQUE.
        g_htTableCreateStatements.Add("badge_printers", "(id INTEGER PRIMARY KEY, name VARCHAR(255) NOT NULL COLLATE NOCASE, description TEXT, serialized_printerinfo TEXT, " &
                                     "created_at TICKS, updated_at TICKS, deleted_at TICKS)")

        g_htTableVersions("pending_authentications") = 1
        ' The key column is authentication_id, not id, so a query written against an id column
        ' finds none here. client_id is BINARY(32) NOT NULL. BINARY gives NUMERIC affinity, which
        ' leaves bound blobs unchanged, and the 32 is not enforced. The table has no timestamp
        ' columns.
        g_htTableCreateStatements.Add("pending_authentications", "(authentication_id INTEGER PRIMARY KEY, client_id BINARY(32) NOT NULL,mnemonic VARCHAR(255) NOT NULL, is_authenticated BOOLEAN DEFAULT 0 NOT NULL )")

        g_htTableVersions("client_certificates") = 1
        ' subject_name is NOT NULL but neither UNIQUE nor NOCASE. revoked is a NOT NULL flag
        ' defaulting to 0, and issue_date is TICKS. The table has no created_at, updated_at or
        ' deleted_at column.
        g_htTableCreateStatements.Add("client_certificates", "(id INTEGER PRIMARY KEY, subject_name VARCHAR(255) NOT NULL,revoked BOOLEAN DEFAULT 0 NOT NULL,issue_date TICKS)")

        g_htTableVersions("alarm_activities") = 1
        ' user_id, reader_id, door_id and enter_exit default to -1 rather than NULL, and source,
        ' description and gps_location default to ''. full_text TEXT appears here and in
        ' badge_activities.
        g_htTableCreateStatements.Add("alarm_activities", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), alarm_type INTEGER(11), acknowledged BOOLEAN DEFAULT 0 NOT NULL, source_type INTEGER(11), source VARCHAR(255) DEFAULT '', description TEXT DEFAULT '', user_id INTEGER(11) DEFAULT -1, reader_id INTEGER(11) DEFAULT -1, door_id INTEGER(11) DEFAULT -1, enter_exit INTEGER(11) DEFAULT -1" &
                                  ", gps_location VARCHAR(255) DEFAULT ''" &
                                  ", timestamp TICKS, updated_at TICKS, created_at TICKS, deleted_at TICKS, full_text TEXT) ")
#Region "Mapping Tables"

        g_htTableVersions("reader_locations") = 2
        ' location_lat_lng is a single TEXT column, so latitude and longitude are stored together
        ' in whatever text form the writer uses. The table has no separate numeric coordinate
        ' columns.
        g_htTableCreateStatements.Add("reader_locations", "(id INTEGER PRIMARY KEY, reader_id INTEGER(11),location_lat_lng TEXT, timestamp TICKS, created_at TICKS, updated_at TICKS, deleted_at TICKS) ")

        g_htTableVersions("maps") = 1
        ' height, width and meters_per_pixel are DECIMAL(10,5), which SQLite treats as NUMERIC
        ' affinity. The precision and scale are not enforced, so 1.123456789 keeps all its digits
        ' as a REAL. ba_image is LONGVARBINARY, and reference_points and
        ' clockwise_rotation_to_north_alignment are text defaulting to ''.
        g_htTableCreateStatements.Add("maps", "(id INTEGER PRIMARY KEY, " &
                                    "external_id VARCHAR(255), " &
                                    "external_data VARCHAR(255), " &
                                    "name VARCHAR(255) DEFAULT ''," &
                                    "description TEXT DEFAULT ''," &
                                    "height DECIMAL(10,5) DEFAULT 0," &
                                    "width DECIMAL(10,5) DEFAULT 0," &
                                    "google_map_json TEXT DEFAULT ''," &
                                    "reference_points TEXT DEFAULT ''," &
                                    "clockwise_rotation_to_north_alignment VARCHAR(255) DEFAULT ''," &
                                    "meters_per_pixel DECIMAL(10,5) DEFAULT 0," &
                                    "ba_image LONGVARBINARY," &
                                    "created_at TICKS," &
                                    "updated_at TICKS," &
                                    "deleted_at TICKS)")

        g_htTableVersions("user_access_count") = 1
        ' Holds a count per user for each (poly_table, poly_id) pair, with the three ids
        ' defaulting to -1 and count defaulting to 0. No UNIQUE constraint covers the triple, so
        ' two rows for the same user and target are accepted.
        g_htTableCreateStatements.Add("user_access_count", "(id INTEGER PRIMARY KEY, " &
                                    "poly_table INTEGER(11) DEFAULT -1, " &
                                    "poly_id INTEGER(11) DEFAULT -1, " &
                                    "user_id INTEGER(11) DEFAULT -1, " &
                                    "count INTEGER DEFAULT 0, " &
                                    "last_timestamp TICKS, " &
                                    "created_at TICKS, " &
                                    "updated_at TICKS, " &
                                    "deleted_at TICKS) ")
#End Region

#Region "Login and Roles"

        g_htTableVersions("logins") = 1
        ' encryption_method has a CHECK limiting it to 0 or 1. Inserting 2 fails with a constraint
        ' error, while NULL passes, because a CHECK that evaluates to NULL does not count as a
        ' failure. approved_by is NOT NULL DEFAULT -1 and user_added defaults to 1. username is
        ' neither UNIQUE nor NOCASE in this schema.
        g_htTableCreateStatements.Add("logins", "(id INTEGER PRIMARY KEY, username VARCHAR(255)," &
                               "first_name VARCHAR(255) COLLATE NOCASE," &
                               "last_name VARCHAR(255) COLLATE NOCASE," &
                               "email VARCHAR(255) DEFAULT ''," &
                               "password VARCHAR(60)," &
                               "salt VARCHAR(40)," &
                               "encryption_method INTEGER CHECK (encryption_method IN (0,1))," &
                               "role_id INTEGER, " &
                               "approved_by INTEGER DEFAULT -1 NOT NULL," &
                               "user_added BOOLEAN DEFAULT 1 NOT NULL," &
                               "user_id INTEGER," &
                               "added_from VARCHAR(255) COLLATE NOCASE," &
                               "is_revoked BOOLEAN DEFAULT 0 NOT NULL," &
                               "is_denied BOOLEAN DEFAULT 0 NOT NULL," &
                               "pw_creation_date TICKS," &
                                 "alerts_on_data_manager BOOLEAN DEFAULT 0 NOT NULL," &
                                 "alerts_on_muster BOOLEAN DEFAULT 0 NOT NULL," &
                                 "alerts_on_rfid BOOLEAN DEFAULT 0 NOT NULL," &
                                 "alerts_on_panic BOOLEAN DEFAULT 0 NOT NULL," &
                               "created_at TICKS," &
                               "updated_at TICKS," &
                               "deleted_at TICKS) ")

        g_htTableVersions("user_profiles") = 2
        ' can_login_handheld and is_default allow NULL, while is_handheld_admin is NOT NULL; all
        ' three default to 0. badge_layout_id is an unchecked integer.
        g_htTableCreateStatements.Add("user_profiles", "(id INTEGER PRIMARY KEY, name VARCHAR(255) COLLATE NOCASE, " &
                                  "can_login_handheld BOOLEAN DEFAULT 0, " &
                                  "badge_layout_id INTEGER," &
                                  "is_default BOOLEAN DEFAULT 0, " &
                                    "is_handheld_admin BOOLEAN DEFAULT 0 NOT NULL, " &
                                    "updated_at TICKS," &
                                    "created_at TICKS," &
                                  "deleted_at TICKS) ")

#End Region

#Region " Vehicle tables "

        g_htTableVersions("users_vehicle_types") = 1
        ' Links a user to a vehicle type with two unchecked integers and no UNIQUE constraint on
        ' the pair.
        g_htTableCreateStatements.Add("users_vehicle_types", "(id INTEGER PRIMARY KEY, " &
                                     "external_id VARCHAR(255), " &
                                     "external_data VARCHAR(255), " &
                                     "external_data_2 VARCHAR(255), " &
                                     "user_id INTEGER, " &
                                     "vehicle_type_id INTEGER, " &
                                     "updated_at TICKS," &
                                     "deleted_at TICKS," &
                                     "created_at TICKS)")

        g_htTableVersions("vehicles") = 2
        ' invalid is free text, as in badges. license_plate and tag_no are neither UNIQUE nor
        ' NOCASE, so lookups on them are case-sensitive, and two vehicles may share a plate.
        g_htTableCreateStatements.Add("vehicles", "(id INTEGER PRIMARY KEY, " &
                                     "external_id VARCHAR(255), " &
                                     "external_data VARCHAR(255), " &
                                     "external_data_2 VARCHAR(255), " &
                                     "name VARCHAR(255), " &
                                     "vehicle_type_id INTEGER, " &
                                     "license_plate VARCHAR(255), " &
                                     "tag_no VARCHAR(255), " &
                                     "invalid VARCHAR(255), " &
                                     "company_name VARCHAR(255), " &
                                     "vehicle_id_number VARCHAR(255), " &
                                     "updated_at TICKS," &
                                     "deleted_at TICKS," &
                                     "created_at TICKS)")

        g_htTableVersions("vehicle_types") = 1
        ' A list of vehicle type names with the usual external_* columns. vehicles and
        ' users_vehicle_types point at it only through integer vehicle_type_id values.
        g_htTableCreateStatements.Add("vehicle_types", "(id INTEGER PRIMARY KEY, " &
                                     "external_id VARCHAR(255), " &
                                     "external_data VARCHAR(255), " &
                                     "external_data_2 VARCHAR(255), " &
                                     "name VARCHAR(255), " &
                                     "updated_at TICKS," &
                                     "deleted_at TICKS," &
                                     "created_at TICKS)")

#End Region

        g_htTableVersions("validation_messages") = 1
        ' message_id is VARCHAR(255) and separate from the integer id, so both a text key and the
        ' rowid exist for each message. This block ends each line with `_` and starts the next
        ' with &.
        g_htTableCreateStatements.Add("validation_messages", "(id INTEGER PRIMARY KEY, " _
                                     & "external_id VARCHAR(255), " _
                                     & "message_id VARCHAR(255), " _
                                     & "external_data VARCHAR(255), " _
                                     & "message VARCHAR(255), " _
                                     & "updated_at TICKS," _
                                     & "deleted_at TICKS," _
                                     & "created_at TICKS)")

#Region " X-Press Track "

        ' Runs after the Clear and after every table above. If it adds to
        ' g_htTableCreateStatements with Add, a table name already used in this method would raise
        ' a duplicate-key error. Whatever it places there is removed again by the Clear at the
        ' start of the next call.
        AddXPTrackTables()

#End Region

    End Sub

End Module
