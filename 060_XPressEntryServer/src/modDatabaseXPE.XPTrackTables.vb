' Registers the table definitions for item tracking, inspections, sensors, time cards, OAuth and
' job queues by filling two module-level collections keyed by table name. For each table,
' g_htTableVersions gets a schema version number and g_htTableCreateStatements gets the column
' list in parentheses. The column list has no CREATE TABLE prefix and no table name, so whatever
' builds the tables must join the key and the value itself. AddXPTrackTables only writes these
' entries and opens no database, and both collections must exist before it runs. No statement
' declares a REFERENCES clause, so links between tables rest only on column names such as item_id.
Imports System.Reflection
Imports System.Data.SQLite
Imports System.Timers
Imports XPressEntryAPIServiceInterface
Imports XPressEntryServer.Models
Imports Ralvaria.DatabaseSync
Imports Ralvaria.DatabaseSync.Utility
Imports Ralvaria.Email
Imports Ralvaria.Utilities
Imports System.IO.Compression
Imports Twilio
Imports System.Net.Mail
Imports XPressBadge.VM
Imports XPressBadge.Controls
Imports System.Data.Common
Imports XPressEntry.Responses

Partial Module modDatabaseXPE

    ''' <summary>
    ''' Adds one entry per table to each collection: the version first, then the column list under
    ''' the same key. Versions are set by indexer assignment, which replaces any existing value.
    ''' Statements go through Add, which on the standard .NET keyed collections throws when the key
    ''' is already present. The routine therefore expects g_htTableCreateStatements to hold none of
    ''' these names beforehand.
    ''' </summary>
    Private Sub AddXPTrackTables()
        ' acknowledged is NOT NULL with DEFAULT 0, so an insert that omits it stores 0, while an
        ' explicit NULL is rejected by the constraint; acknowledged_at and acknowledged_by have no
        ' default and stay NULL until written.
        g_htTableVersions("alerts_history") = 1
        ' TICKS is not an SQLite type name, and under SQLite's affinity rules a declared type
        ' containing none of INT, CHAR, CLOB, TEXT, BLOB, REAL, FLOA or DOUB gets NUMERIC
        ' affinity. These columns therefore accept whatever is written and enforce no range.
        g_htTableCreateStatements.Add("alerts_history", "(id INTEGER PRIMARY KEY, alert_type_id INTEGER DEFAULT 0,alert_source_name VARCHAR(50), alert_source_id INTEGER DEFAULT 0, alert_detail TEXT DEFAULT '',acknowledged BOOLEAN DEFAULT 0 NOT NULL,created_at TICKS,updated_at TICKS,acknowledged_at TICKS,acknowledged_by INTEGER)")

        ' key is a non-integer PRIMARY KEY, so unlike the INTEGER PRIMARY KEY ids elsewhere it is
        ' not an alias of the rowid. SQLite enforces its uniqueness but assigns no value, so every
        ' insert must supply one.
        g_htTableVersions("api_tokens") = 1
        ' Multi-line string literals keep their line breaks and leading spaces inside the SQL
        ' text; SQLite reads them as whitespace, so the layout can change freely as long as the
        ' commas and the closing parenthesis stay in place.
        g_htTableCreateStatements.Add("api_tokens", "(key UNIQUEIDENTIFIER PRIMARY KEY,
        token TEXT,
        expiry TICKS,
        created_at TICKS,
        updated_at TICKS)")

        ' islink is a NOT NULL flag defaulting to 0, and each row has both a uri column and a data
        ' column; nothing in the definition ties the flag to which of the two is filled.
        g_htTableVersions("attachments") = 1
        ' LONGVARBINARY contains none of SQLite's affinity keywords, so data gets NUMERIC
        ' affinity; values written as BLOBs are still stored unchanged, because SQLite never
        ' converts a BLOB to another storage class.
        g_htTableCreateStatements.Add("attachments", "(id INTEGER PRIMARY KEY, name VARCHAR(255),uri VARCHAR(255), tags VARCHAR(255), islink BOOLEAN DEFAULT 0 NOT NULL,data LONGVARBINARY,created_at TICKS,updated_at TICKS,deleted_at TICKS)")

        g_htTableVersions("attachment_owners") = 1
        ' Each row ties attachment_id to a row named by foreign_table and foreign_id. The two ids
        ' are NOT NULL with DEFAULT 0 and foreign_table has a text default, so an insert that
        ' omits them succeeds with defaults instead of failing.
        g_htTableCreateStatements.Add("attachment_owners", "(id INTEGER PRIMARY KEY, attachment_id INTEGER DEFAULT 0 NOT NULL,foreign_id INTEGER DEFAULT 0 NOT NULL, foreign_table VARCHAR(255) DEFAULT '', details TEXT,created_at TICKS,updated_at TICKS,deleted_at TICKS)")

        g_htTableVersions("badge_layouts_catalog_items") = 1
        ' Apart from the key, is_default is the only NOT NULL column; badge_layout_id,
        ' catalog_item_id and item_type_id may all be NULL, and with no UNIQUE clause the same
        ' pair can be linked twice.
        g_htTableCreateStatements.Add("badge_layouts_catalog_items", "(id INTEGER PRIMARY KEY, badge_layout_id INTEGER,catalog_item_id INTEGER, is_default BOOLEAN DEFAULT 0 NOT NULL, item_type_id INTEGER,created_at TICKS,updated_at TICKS,deleted_at TICKS)")

        g_htTableVersions("catalog_details") = 1
        ' catalog_item_id attaches each row to a catalog item, and item_details points back here
        ' through catalog_detail_id, so one row here can be matched by a value row for each item.
        g_htTableCreateStatements.Add("catalog_details", "(id INTEGER PRIMARY KEY, 
        external_id VARCHAR(255), 
        catalog_item_id INTEGER,
        name VARCHAR(255),
        default_value VARCHAR(255),
        control_type VARCHAR(255),
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        ' catalog_items and incidents are the only two tables registered at version 2; every other
        ' table here is at version 1. Changing a column list without changing its number leaves
        ' g_htTableVersions reporting the old number for the new definition.
        g_htTableVersions("catalog_items") = 2
        ' category is kept beside category_id, and manufacturer_name beside manufacturer_id, and
        ' nothing keeps each pair in step. msrp and cost are DOUBLE, which takes REAL affinity, so
        ' amounts are stored as binary floating point.
        g_htTableCreateStatements.Add("catalog_items", "(id INTEGER PRIMARY KEY,     
        external_id VARCHAR(255), 
        description VARCHAR(255),
        mfg_part_url VARCHAR(255),
        vendor_part_url VARCHAR(255),
        recommended_stock_no VARCHAR(255),
        unit_of_measure VARCHAR(255),
        manufacturer_id INTEGER, 
        manufacturer_model VARCHAR(255),
        manufacturer_name VARCHAR(255),
        default_check_in_interval VARCHAR(255),
        category VARCHAR(255),
        category_id INTEGER,
        msrp DOUBLE,
        cost DOUBLE, 
        upc VARCHAR(255),
        catalog_item_picture_id INTEGER,
        inspection_interval VARCHAR(255),
        default_item_type INTEGER,
        badge_layout_id INTEGER,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("catalog_items_defects") = 1
        ' Join rows between catalog_items and defects; with no UNIQUE clause the same
        ' catalog_item_id and defect_id pair may occur more than once, so readers cannot assume
        ' one row per pair.
        g_htTableCreateStatements.Add("catalog_items_defects", "(id INTEGER PRIMARY KEY,   
        external_id VARCHAR(255), 
        standard_name VARCHAR(255),
        catalog_item_id INTEGER,
        defect_id INTEGER,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("catalog_item_inspection_intervals") = 1
        ' inspection_interval is VARCHAR, which takes TEXT affinity, so SQL compares it as text;
        ' item_inspections refers back to these rows through catalog_item_inspection_interval_id.
        g_htTableCreateStatements.Add("catalog_item_inspection_intervals", "(id INTEGER PRIMARY KEY,        
        name VARCHAR(255),
        catalog_item_id INTEGER,
        inspection_interval VARCHAR(255),
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("catalog_item_pictures") = 1
        ' picture is declared LONGVARBINARY while thumbnail and tiny are BLOB; thumbnails_created
        ' is NOT NULL with DEFAULT 0, so a row inserted without it reads as 0 until updated. The
        ' layout matches item_pictures except for the owner column.
        g_htTableCreateStatements.Add("catalog_item_pictures", "(id INTEGER PRIMARY KEY,    
        external_id VARCHAR(255), 
        external_data VARCHAR(255),
        thumbnails_created BOOLEAN DEFAULT 0 NOT NULL,
        picture_size INTEGER,
        file_type VARCHAR(255),
        file_timestamp TICKS,
        catalog_item_id INTEGER,
        picture LONGVARBINARY,
        thumbnail BLOB,
        tiny BLOB,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("categories") = 1
        ' SQLite does not enforce the length in VARCHAR(255), so longer text is stored whole.
        ' external_id, name and code carry no UNIQUE clause, so the table accepts duplicates.
        g_htTableCreateStatements.Add("categories", "(id INTEGER PRIMARY KEY,
        external_id VARCHAR(255), 
        name VARCHAR(255),
        code VARCHAR(255),
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("defects") = 1
        ' description is TEXT while the other text columns are VARCHAR(255); in SQLite both take
        ' TEXT affinity, so the difference lies only in the declared type.
        g_htTableCreateStatements.Add("defects", "(id INTEGER PRIMARY KEY, 
        external_id VARCHAR(255), 
        name VARCHAR(255),
        description TEXT,
        inspection_method VARCHAR(255),
        out_of_service_criteria VARCHAR(255),
        control_type VARCHAR(255),
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("departments") = 1
        ' floor and building take TEXT affinity, so numeric-looking values compare as text: '10'
        ' sorts before '9' because '1' is less than '9'.
        g_htTableCreateStatements.Add("departments", "(id INTEGER PRIMARY KEY,    
        external_id VARCHAR(255), 
        name VARCHAR(255),
        code VARCHAR(255),
        description VARCHAR(255),
        floor VARCHAR(255),
        building VARCHAR(255),
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("devices") = 1
        ' device_id is a separate integer from the id key, and fcm_token has no uniqueness, so the
        ' same token can appear on several rows.
        g_htTableCreateStatements.Add("devices", "(id INTEGER PRIMARY KEY,   
        user_id INTEGER,
        device_id INTEGER,
        fcm_token VARCHAR(255),
        name VARCHAR(255),
        os VARCHAR(255),
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("incidents") = 2
        ' requested_by and assigned_to are INTEGER while updated_by is VARCHAR(255), so the three
        ' person columns do not share a type; image is TEXT rather than a binary type.
        g_htTableCreateStatements.Add("incidents", "(id INTEGER PRIMARY KEY,        
        description TEXT,
        type VARCHAR(255),
        requested_by INTEGER,
        severity VARCHAR(255),
        status VARCHAR(255),
        assigned_to INTEGER,
        muster_activity_id INTEGER,
        zone_id INTEGER,
        gps VARCHAR(255),
        image TEXT,
        updated_by VARCHAR(255),
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("inspections") = 1
        ' Each row carries both an integer inspection_result and a text result, plus an integer
        ' item_status; no CHECK clause limits these integers to any range.
        g_htTableCreateStatements.Add("inspections", "(id INTEGER PRIMARY KEY,     
        external_id VARCHAR(255), 
        item_id INTEGER,
        zone_id INTEGER,
        inspection_result INTEGER,
        item_status INTEGER,
        item_inspection_id INTEGER,
        result VARCHAR(255),
        comments VARCHAR(255),
        inspected_at TICKS,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("inspections_inspectors") = 1
        ' Join rows between inspections and inspectors, with an external_id of their own; no
        ' uniqueness is declared on the pair.
        g_htTableCreateStatements.Add("inspections_inspectors", "(id INTEGER PRIMARY KEY,     
        external_id VARCHAR(255), 
        inspection_id INTEGER,
        inspector_id INTEGER,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("inspections_item_inspections") = 1
        ' Links inspections to item_inspections by id pair, with no uniqueness on the pair.
        g_htTableCreateStatements.Add("inspections_item_inspections", "(id INTEGER PRIMARY KEY,   
        inspection_id INTEGER,
        item_inspection_id INTEGER,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("inspection_defects") = 1
        ' Links an inspection to each defect recorded against it; a defect repeated for one
        ' inspection produces a second row.
        g_htTableCreateStatements.Add("inspection_defects", "(id INTEGER PRIMARY KEY,        
        inspection_id INTEGER,
        defect_id INTEGER,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("inspection_results") = 1
        ' Lookup rows with name and description only.
        g_htTableCreateStatements.Add("inspection_results", "(id INTEGER PRIMARY KEY,   
        name VARCHAR(255),
        description VARCHAR(255),
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("issued_items") = 1
        ' entity_type names the kind of holder and entity_id its id, so the pair must be read
        ' together; quantity has no default and stays NULL if omitted.
        g_htTableCreateStatements.Add("issued_items", "(id INTEGER PRIMARY KEY,  
        item_id INTEGER,
        quantity INTEGER,
        note VARCHAR(255),
        belongs_to_zone_id INTEGER,
        entity_type VARCHAR(255),
        entity_id INTEGER,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        ' The widest definition here: its optional columns have no defaults and stay NULL when an
        ' insert leaves them out. The exceptions are the five NOT NULL flags rented, billable,
        ' record_weight, verification_required and is_container, which fall back to 0.
        g_htTableVersions("items") = 1
        ' ncudf1 through ncudf20 are twenty identical VARCHAR(255) columns. on_hand and
        ' total_count also exist per zone in items_zones, and no CHECK keeps low_level,
        ' target_level and high_level in any order.
        g_htTableCreateStatements.Add("items", "(id INTEGER PRIMARY KEY,    
        external_id VARCHAR(255),
        parent_id INTEGER,
        catalog_item_id INTEGER,
        stock_no VARCHAR(255),
        description TEXT,
        alternate_stock_no VARCHAR(255),
        serial_number VARCHAR(255),
        issued_to_user_id INTEGER,
        issued_to_company_id INTEGER,
        department_id INTEGER,
        shortcut_no VARCHAR(255),
        zone_id INTEGER,
        gps_latitude VARCHAR(255),
        gps_longitude VARCHAR(255),
        gps_altitude VARCHAR(255),
        job_id INTEGER,
        purchase_date TICKS,
        installed_on TICKS,
        warranty_exp TICKS,
        depreciation_years DOUBLE,
        requested_reorder_at TICKS,
        reordered_qty INTEGER,
        vendor_id INTEGER,
        vendor_part_no VARCHAR(255),
        next_inspection_date TICKS,
        rented BOOLEAN DEFAULT 0 NOT NULL,
        hourly_rate DOUBLE,
        daily_rate DOUBLE,
        weekly_rate DOUBLE,
        monthly_rate DOUBLE,
        billable BOOLEAN DEFAULT 0 NOT NULL,
        record_weight BOOLEAN DEFAULT 0 NOT NULL,
        last_purchase_price DOUBLE,
        last_cost_per_unit DOUBLE,
        last_seen_reader_id INTEGER,
        last_seen_location_id INTEGER,
        last_counted_at TICKS,
        notes VARCHAR(255),
        status INTEGER,
        ncudf1 VARCHAR(255),
        ncudf2 VARCHAR(255),
        ncudf3 VARCHAR(255),
        ncudf4 VARCHAR(255),
        ncudf5 VARCHAR(255),
        ncudf6 VARCHAR(255),
        ncudf7 VARCHAR(255),
        ncudf8 VARCHAR(255),
        ncudf9 VARCHAR(255),
        ncudf10 VARCHAR(255),
        ncudf11 VARCHAR(255),
        ncudf12 VARCHAR(255),
        ncudf13 VARCHAR(255),
        ncudf14 VARCHAR(255),
        ncudf15 VARCHAR(255),
        ncudf16 VARCHAR(255),
        ncudf17 VARCHAR(255),
        ncudf18 VARCHAR(255),
        ncudf19 VARCHAR(255),
        ncudf20 VARCHAR(255),
        status_note VARCHAR(255),
        item_type INTEGER,
        verification_required BOOLEAN DEFAULT 0 NOT NULL,
        total_count INTEGER,
        on_hand INTEGER,
        badge_layout_id INTEGER,
        consignment_count INTEGER,
        low_level INTEGER,
        target_level INTEGER,
        high_level INTEGER,
        is_container BOOLEAN DEFAULT 0 NOT NULL,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("items_tracking_groups") = 1
        ' qty has no default and no range check, so a row with a NULL or negative quantity is
        ' accepted.
        g_htTableCreateStatements.Add("items_tracking_groups", "(id INTEGER PRIMARY KEY,       
        external_id VARCHAR(255), 
        external_data VARCHAR(255), 
        tracking_group_id INTEGER,
        item_id INTEGER,
        qty INTEGER,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("items_zones") = 1
        ' Holds on_hand and total_count per item and zone pair, and marker_json is stored as plain
        ' TEXT without any JSON validation in the definition.
        g_htTableCreateStatements.Add("items_zones", "(id INTEGER PRIMARY KEY,        
        item_id INTEGER,
        zone_id INTEGER,
        on_hand INTEGER,
        total_count INTEGER,
        marker_json TEXT,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("item_activities") = 1
        ' from_entity_id with from_entity_type, and to_entity_id with to_entity_type, each form a
        ' pair naming a row by kind and id. weight is DOUBLE, while due_date and return_date use
        ' TICKS.
        g_htTableCreateStatements.Add("item_activities", "(id INTEGER PRIMARY KEY,   
        external_id VARCHAR(255), 
        item_id INTEGER,
        item_activity_type_id INTEGER,
        activity_source_id INTEGER,
        transaction_no INTEGER,
        reader_id INTEGER,
        due_date TICKS,
        return_date TICKS,
        weight DOUBLE,
        data VARCHAR(255),
        quantity INTEGER,
        tracking_number VARCHAR(255),
        notes VARCHAR(255),
        operator_id INTEGER,
        signature_id INTEGER,
        from_entity_id INTEGER,
        from_entity_type VARCHAR(255),
        to_entity_id INTEGER,
        to_entity_type VARCHAR(255),
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("item_details") = 1
        ' Stores one value per item against a catalog_details row through catalog_detail_id; value
        ' is text whatever the detail's control_type is.
        g_htTableCreateStatements.Add("item_details", "(id INTEGER PRIMARY KEY,   
        external_id VARCHAR(255), 
        catalog_detail_id INTEGER,
        item_id INTEGER,
        value VARCHAR(255),
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("item_inspections") = 1
        ' next_inspection_date here is per interval, while items also has its own
        ' next_inspection_date column, and the definition does not keep the two in step.
        g_htTableCreateStatements.Add("item_inspections", "(id INTEGER PRIMARY KEY,   
        catalog_item_inspection_interval_id INTEGER,
        item_id INTEGER,
        next_inspection_date TICKS,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("item_layouts") = 1
        ' landscape and zpl_status default to 1, unlike most flags in this routine, which default
        ' to 0; omitting them on insert yields 1.
        g_htTableCreateStatements.Add("item_layouts", "(id INTEGER PRIMARY KEY,     
        external_id VARCHAR(255), 
        external_data VARCHAR(255), 
        external_data_2 VARCHAR(255), 
        name VARCHAR(255),
        top_margin DOUBLE,
        left_margin DOUBLE,
        landscape BOOLEAN DEFAULT 1 NOT NULL,
        page_width DOUBLE,
        page_height DOUBLE,
        badge_data TEXT,
        zpl_command TEXT,
        zpl_status BOOLEAN DEFAULT 1 NOT NULL,
        status VARCHAR(255),
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("item_notes") = 1
        ' A note may carry inspection_id, transaction_id and item_id together or any of them
        ' alone, since all three are nullable.
        g_htTableCreateStatements.Add("item_notes", "(id INTEGER PRIMARY KEY,        
        external_id VARCHAR(255),
        note VARCHAR(255),
        inspection_id INTEGER,
        transaction_id INTEGER,
        item_id INTEGER,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("item_pictures") = 1
        ' Same layout as catalog_item_pictures, with item_id as the owner column in place of
        ' catalog_item_id.
        g_htTableCreateStatements.Add("item_pictures", "(id INTEGER PRIMARY KEY,        
        external_id VARCHAR(255),
        external_data VARCHAR(255),
        thumbnails_created BOOLEAN DEFAULT 0 NOT NULL,
        picture_size INTEGER,
        file_type VARCHAR(255),
        file_timestamp TICKS,
        item_id INTEGER,
        picture LONGVARBINARY,
        thumbnail BLOB,
        tiny BLOB,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("item_statuses") = 1
        ' okay is NOT NULL and defaults to 0, so a status inserted without it reads as not okay.
        g_htTableCreateStatements.Add("item_statuses", "(id INTEGER PRIMARY KEY,        
        external_id VARCHAR(255),
        name VARCHAR(255),
        okay BOOLEAN DEFAULT 0 NOT NULL,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("jobs") = 1
        ' parent_job_id refers to another row of jobs, and nothing in the definition prevents a
        ' job from naming itself or forming a cycle.
        g_htTableCreateStatements.Add("jobs", "(id INTEGER PRIMARY KEY, 
        external_id VARCHAR(255),
        name VARCHAR(255),
        description TEXT,
        company_id INTEGER,
        parent_job_id INTEGER,
        code VARCHAR(255),
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("manufacturer_sensor_types") = 1
        ' alert_min_defined and alert_max_defined are NOT NULL flags defaulting to 0, kept apart
        ' from the nullable alert_min_value and alert_max_value; sensors repeats the same four
        ' columns.
        g_htTableCreateStatements.Add("manufacturer_sensor_types", "(id INTEGER PRIMARY KEY,        
        name VARCHAR(255),
        unit_id INTEGER,
        alert_min_value DOUBLE,
        alert_max_value DOUBLE,
        manufacturer_id INTEGER,
        transform_function VARCHAR(255),
        range_min DOUBLE,
        range_max DOUBLE,
        default_time_range VARCHAR(255),
        alert_min_defined BOOLEAN DEFAULT 0 NOT NULL,
        alert_max_defined BOOLEAN DEFAULT 0 NOT NULL,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("measurement_units") = 1
        ' Lookup rows pairing a name with its symbol.
        g_htTableCreateStatements.Add("measurement_units", "(id INTEGER PRIMARY KEY,  
        name VARCHAR(255),
        symbol VARCHAR(255),
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("migrations") = 1
        ' Holds no created_at, updated_at or deleted_at columns, unlike nearly every other table
        ' here.
        g_htTableCreateStatements.Add("migrations", "(id INTEGER PRIMARY KEY,        
        migration VARCHAR(255),
        batch INTEGER
        )")

        g_htTableVersions("oauth_access_tokens") = 1
        ' id is VARCHAR(100) with no PRIMARY KEY clause, so this definition puts no uniqueness on
        ' it, and each row keeps SQLite's hidden rowid as its key.
        g_htTableCreateStatements.Add("oauth_access_tokens", "(id VARCHAR(100),
        user_id INTEGER,
        client_id UNIQUEIDENTIFIER,
        name VARCHAR(255),
        scopes TEXT,
        revoked BOOLEAN DEFAULT 0 NOT NULL,
        created_at TICKS,
        updated_at TICKS,
        expires_at TICKS)")

        g_htTableVersions("oauth_auth_codes") = 1
        ' Like oauth_access_tokens, id has no PRIMARY KEY clause, and expires_at is the only time
        ' column.
        g_htTableCreateStatements.Add("oauth_auth_codes", "(id VARCHAR(100), 
        user_id INTEGER,
        client_id UNIQUEIDENTIFIER,
        scopes TEXT,
        revoked BOOLEAN DEFAULT 0 NOT NULL,
        expires_at TICKS
        )")

        g_htTableVersions("oauth_clients") = 1
        ' id is a UNIQUEIDENTIFIER PRIMARY KEY, so uniqueness is enforced but no value is
        ' generated; the three flags are NOT NULL with DEFAULT 0.
        g_htTableCreateStatements.Add("oauth_clients", "(id UNIQUEIDENTIFIER PRIMARY KEY,
        user_id INTEGER,
        name VARCHAR(255),
        secret VARCHAR(255),
        provider VARCHAR(255),
        redirect TEXT,
        personal_access_client BOOLEAN DEFAULT 0 NOT NULL,
        password_client BOOLEAN DEFAULT 0 NOT NULL,
        revoked BOOLEAN DEFAULT 0 NOT NULL,
        role_id INTEGER,
        created_at TICKS,
        updated_at TICKS
        )")

        g_htTableVersions("oauth_personal_access_clients") = 1
        ' client_id holds the same declared type as oauth_clients.id, which is how a row here is
        ' matched to a client.
        g_htTableCreateStatements.Add("oauth_personal_access_clients", "(id INTEGER PRIMARY KEY, 
        client_id UNIQUEIDENTIFIER,
        created_at TICKS,
        updated_at TICKS)")

        g_htTableVersions("oauth_refresh_tokens") = 1
        ' access_token_id is VARCHAR(100), the same declared type as oauth_access_tokens.id; id
        ' again has no PRIMARY KEY clause.
        g_htTableCreateStatements.Add("oauth_refresh_tokens", "(id VARCHAR(100),   
        access_token_id VARCHAR(100),
        revoked BOOLEAN DEFAULT 0 NOT NULL,
        expires_at TICKS)")

        g_htTableVersions("password_resets") = 1
        ' Holds only created_at as a time column, with no updated_at or deleted_at.
        g_htTableCreateStatements.Add("password_resets", "(id INTEGER PRIMARY KEY,   
        email VARCHAR(255),
        token VARCHAR(255),
        created_at TICKS)")

        g_htTableVersions("pay_periods") = 1
        ' start_date and end_date are TICKS, and no CHECK keeps start_date before end_date.
        g_htTableCreateStatements.Add("pay_periods", "(id INTEGER PRIMARY KEY,        
        name VARCHAR(255),
        start_date TICKS,
        end_date TICKS,
        last_badge_activity_id INTEGER,
        status INTEGER,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("pay_period_intervals") = 1
        ' is_running defaults to 1, so an interval inserted without it reads as running.
        g_htTableCreateStatements.Add("pay_period_intervals", "(id INTEGER PRIMARY KEY,        
        start_date TICKS,
        next_date TICKS,
        day_interval INTEGER,
        is_running BOOLEAN DEFAULT 1 NOT NULL,
        created_at TICKS,
        updated_at TICKS)")

        g_htTableVersions("readers_rfid_rules") = 1
        ' Join rows between readers and rfid_rules with no uniqueness on the pair.
        g_htTableCreateStatements.Add("readers_rfid_rules", "(id INTEGER PRIMARY KEY,   
        reader_id INTEGER,
        rule_id INTEGER,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("reader_status_emails") = 1
        ' reader_id is VARCHAR here, so it takes TEXT affinity, unlike the INTEGER reader_id
        ' columns elsewhere; comparisons between the two follow SQLite's affinity rules.
        g_htTableCreateStatements.Add("reader_status_emails", "(id INTEGER PRIMARY KEY,    
        reader_id VARCHAR(255),
        reader_status_id INTEGER,
        status VARCHAR(255),
        email_status VARCHAR(255),
        to_email VARCHAR(255),
        from_email VARCHAR(255),
        subject VARCHAR(255),
        guid VARCHAR(255),
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("rfid_rules") = 1
        ' required_from_id and to_id are plain integers with no declared target table.
        g_htTableCreateStatements.Add("rfid_rules", "(id INTEGER PRIMARY KEY,
        name VARCHAR(255),
        activity_type INTEGER,
        required_from_id INTEGER,
        to_id INTEGER,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("sensors") = 1
        ' Unlike most tables here, sensors has no deleted_at column; last_alert_sent uses TICKS.
        g_htTableCreateStatements.Add("sensors", "(id INTEGER PRIMARY KEY,      
        sensor_hub_id INTEGER,
        sensor_group_id INTEGER,
        mfg_sensor_type_id INTEGER,
        item_id INTEGER,
        location_id INTEGER,
        description VARCHAR(255),
        last_alert_sent TICKS,
        sensor_id VARCHAR(255),
        alert_min_value DOUBLE,
        alert_max_value DOUBLE,
        alert_changed BOOLEAN DEFAULT 0 NOT NULL,
        data_type VARCHAR(255),
        alert_min_defined BOOLEAN DEFAULT 0 NOT NULL,
        alert_max_defined BOOLEAN DEFAULT 0 NOT NULL,
        created_at TICKS,
        updated_at TICKS)")

        g_htTableVersions("sensor_events") = 1
        ' iso_timestamp and end_iso_timestamp are VARCHAR, so they order correctly as text only if
        ' every value uses the same fixed-width format.
        g_htTableCreateStatements.Add("sensor_events", "(id INTEGER PRIMARY KEY,     
        sensor_id INTEGER,
        name VARCHAR(255),
        iso_timestamp VARCHAR(255),
        end_iso_timestamp VARCHAR(255),
        created_at TICKS,
        updated_at TICKS)")

        g_htTableVersions("sensor_groups") = 1
        ' Only a name and two timestamps; sensors points here through sensor_group_id.
        g_htTableCreateStatements.Add("sensor_groups", "(id INTEGER PRIMARY KEY,
        name VARCHAR(255),
        created_at TICKS,
        updated_at TICKS)")

        g_htTableVersions("sensor_hubs") = 1
        ' token is plain text with no uniqueness, and last_push uses TICKS.
        g_htTableCreateStatements.Add("sensor_hubs", "(id INTEGER PRIMARY KEY,
        item_id INTEGER,
        name VARCHAR(255),
        token VARCHAR(255),
        last_push TICKS,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("time_cards") = 1
        ' total_time is text while total_day is an integer, so SQL sums over total_time would act
        ' on text, not on durations.
        g_htTableCreateStatements.Add("time_cards", "(id INTEGER PRIMARY KEY, 
        approved_by INTEGER,
        pay_period_id INTEGER,
        user_id INTEGER,
        total_day INTEGER,
        total_time VARCHAR(255),
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("time_card_activities") = 1
        ' badge_activity_in_id and badge_activity_out_id name the two activities bounding each
        ' row, and is_ignored and is_manual are NOT NULL flags defaulting to 0.
        g_htTableCreateStatements.Add("time_card_activities", "(id INTEGER PRIMARY KEY,
        pay_period_id INTEGER,
        user_id INTEGER,
        type INTEGER,
        badge_activity_in_id INTEGER,
        badge_activity_out_id INTEGER,
        time_in TICKS,
        time_out TICKS,
        total_time VARCHAR(255),
        is_ignored BOOLEAN DEFAULT 0 NOT NULL,
        is_manual BOOLEAN DEFAULT 0 NOT NULL,
        notes TEXT,
        submitted_by INTEGER,
        approved_by INTEGER,
        created_by INTEGER,
        updated_by INTEGER,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("tracking_groups") = 1
        ' tracking_group_type_id points to tracking_group_types; tag_no has no uniqueness.
        g_htTableCreateStatements.Add("tracking_groups", "(id INTEGER PRIMARY KEY,
        external_id VARCHAR(255),
        external_data VARCHAR(255),
        name VARCHAR(255),
        tag_no VARCHAR(255),
        tracking_group_type_id INTEGER,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("tracking_group_types") = 1
        ' Lookup rows for kinds of tracking group.
        g_htTableCreateStatements.Add("tracking_group_types", "(id INTEGER PRIMARY KEY,      
        external_id VARCHAR(255),
        external_data VARCHAR(255),
        name VARCHAR(255),
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("transactions") = 1
        ' timestamp is a column name here, stored with TICKS beside the usual created_at and
        ' updated_at.
        g_htTableCreateStatements.Add("transactions", "(id INTEGER PRIMARY KEY,
        external_id VARCHAR(255),
        operator_id INTEGER,
        signature_id INTEGER,
        timestamp TICKS,
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("user_attempts") = 1
        ' failed_attempts has no default, so a new row reads NULL rather than 0 until it is
        ' written.
        g_htTableCreateStatements.Add("user_attempts", "(id INTEGER PRIMARY KEY,        
        user_id INTEGER,
        failed_attempts INTEGER,
        blocked_until TICKS,
        last_attempt_at TICKS,
        created_at TICKS,
        updated_at TICKS)")

        g_htTableVersions("user_codes") = 1
        ' code has no uniqueness and expires_at has no default.
        g_htTableCreateStatements.Add("user_codes", "(id INTEGER PRIMARY KEY,      
        user_id INTEGER,
        code VARCHAR(255),
        expires_at TICKS,
        created_at TICKS,
        updated_at TICKS)")

        g_htTableVersions("user_settings") = 1
        ' nav_sort_order and user_setting are TEXT, and user_id has no UNIQUE clause, so one user
        ' may have several rows.
        g_htTableCreateStatements.Add("user_settings", "(id INTEGER PRIMARY KEY,  
        nav_sort_order TEXT,
        user_id INTEGER,
        user_setting TEXT,
        muster_view_type VARCHAR(255),
        occupancy_view_type VARCHAR(255),
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS)")

        g_htTableVersions("queues") = 1
        ' reserved_at, available_at and created_at are declared INTEGER rather than TICKS, so they
        ' take INTEGER affinity unlike the time columns elsewhere.
        g_htTableCreateStatements.Add("queues", "(id INTEGER PRIMARY KEY,  
        queue VARCHAR(255),
        payload TEXT,
        attempts INTEGER,
        reserved_at INTEGER,
        available_at INTEGER,
        created_at INTEGER)")

        g_htTableVersions("failed_jobs") = 1
        ' failed_at is the only time column, and every other column here is TEXT.
        g_htTableCreateStatements.Add("failed_jobs", "(id INTEGER PRIMARY KEY,  
        connection TEXT,
        queue TEXT,
        payload TEXT,
        exception TEXT,
        failed_at TICKS)")

        g_htTableVersions("dynamic_reports") = 1
        ' roles and users default to the text '[]' rather than NULL, so a report inserted without
        ' them still has a value in both columns.
        g_htTableCreateStatements.Add("dynamic_reports", "(id INTEGER PRIMARY KEY,  
        title VARCHAR(255),
        description VARCHAR(255),
        view_source VARCHAR(255),
        config_fields TEXT,
        config_conditions TEXT,
        config_sorts TEXT,
        user_id INTEGER,
        type VARCHAR(55),
        roles VARCHAR(255) DEFAULT '[]',
        users VARCHAR(255) DEFAULT '[]',
        created_at TICKS,
        updated_at TICKS,
        deleted_at TICKS
        )")
    End Sub

End Module
