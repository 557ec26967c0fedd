''' <summary>
''' Supplies the schema for the users, badges and badge_types tables and the indexes on them. The
''' table function returns a Hashtable that maps each table name to its parenthesised column list
''' only, so a caller must prefix the CREATE TABLE text and must not rely on the Hashtable's
''' iteration order. The index list holds complete statements that reference those tables, so they
''' can run only after the tables exist.
''' </summary>
Module modEntryFreedomSharedSQLStatements

    Public Function GetCreateUsersBadgesStatements() As Hashtable

        Dim statements As New Hashtable

        ' last_name uses COLLATE NOCASE, so name comparisons on that column ignore letter case.
        statements.Add("users", "(id INTEGER PRIMARY KEY, first_name VARCHAR(30), mi VARCHAR(5), last_name VARCHAR(30) COLLATE NOCASE, role_id INTEGER, employee_no VARCHAR(25), is_visitor BOOLEAN DEFAULT 0, is_host BOOLEAN DEFAULT 0, host_id INTEGER DEFAULT NULL, picture VARCHAR(55), company_id INTEGER, telephone VARCHAR(25) DEFAULT '',telephone_cell VARCHAR(25) DEFAULT '',email VARCHAR(55) DEFAULT '',start_date TICKS,end_date TICKS,user_field_name_1 VARCHAR(25) DEFAULT '',user_field_data_1 VARCHAR(55) DEFAULT '',user_field_name_2 VARCHAR(25) DEFAULT '',user_field_data_2 VARCHAR(55) DEFAULT '',user_field_name_3 VARCHAR(25) DEFAULT '',user_field_data_3 VARCHAR(55) DEFAULT '',user_field_name_4 VARCHAR(25) DEFAULT '',user_field_data_4 VARCHAR(55) DEFAULT '',user_field_data_5 VARCHAR(55) DEFAULT '',user_field_data_6 VARCHAR(55) DEFAULT '',watch_list_id INTEGER,created_locally BOOLEAN )")

        ' badge_no is also NOCASE, so a lookup of "ab12" matches a stored "AB12".
        statements.Add("badges", "(id INTEGER PRIMARY KEY, user_id INTEGER, badge_no VARCHAR(50) COLLATE NOCASE, facility_code VARCHAR(40), badge_type_id INTEGER(11), invalid VARCHAR(25) DEFAULT '', created_locally BOOLEAN )")

        statements.Add("badge_types", "(id INTEGER PRIMARY KEY, name VARCHAR(255) COLLATE NOCASE, is_uhf BOOLEAN, temporary BOOLEAN, visitor BOOLEAN, guest BOOLEAN )")

        Return statements

    End Function

    Public Function GetCreateUsersBadgesIndexes() As List(Of String)

        Dim indexes As New List(Of String)

        ' IF NOT EXISTS lets these statements run again against an existing database without
        ' failing.
        indexes.Add("CREATE INDEX IF NOT EXISTS users_name ON users(first_name,last_name)")
        indexes.Add("CREATE INDEX IF NOT EXISTS users_role_id ON users(role_id)")
        indexes.Add("CREATE INDEX IF NOT EXISTS users_employee_no ON users(employee_no)")
        indexes.Add("CREATE INDEX IF NOT EXISTS users_company_id ON users(company_id)")
        indexes.Add("CREATE INDEX IF NOT EXISTS users_created_locally ON users(created_locally)")
        indexes.Add("CREATE INDEX IF NOT EXISTS badges_user_id ON badges(user_id)")
        ' This pairs badge_no with user_id, so a lookup on both columns can be answered from this
        ' index.
        indexes.Add("CREATE INDEX IF NOT EXISTS badges_badge_no ON badges(badge_no,user_id)")
        indexes.Add("CREATE INDEX IF NOT EXISTS badges_badge_no_only ON badges(badge_no)")

        Return indexes

    End Function

End Module
