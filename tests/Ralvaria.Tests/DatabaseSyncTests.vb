' Integration tests for the synchronisation layer, each working on new SQLite files under the temp
' folder. The first test builds a separate source database and points the module-level connection
' and create-statement table at a second file. It stores a startup import with two import steps
' and one export step, builds the import object from those rows, and runs it twice. After each run
' it checks the joined users and badges, the audit rows the triggers write, and the rows exported
' back to the source. The second test calls the generic row synchroniser directly and checks that
' a match by id reaches a dependent object.
Imports System.Data.SQLite
Imports System.IO
Imports Ralvaria.DatabaseSync
Imports Ralvaria.DatabaseSync.modDatabase
Imports Xunit

Public Class DatabaseSyncTests

    ' The column lists of 060 modDatabaseXPE.CreateTableStatementsSQLite for the tables the import touches.
    Private Const S_USERS As String = "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), external_data_2 VARCHAR(255), updated_at TICKS,deleted_at TICKS,guid VARCHAR(255),employee_no VARCHAR(55),active BOOLEAN DEFAULT 1 NOT NULL,first_name VARCHAR(255) COLLATE NOCASE,last_name VARCHAR(255) COLLATE NOCASE,mi VARCHAR(255),user_profile_id INTEGER(11),company_id INTEGER(11),email VARCHAR(255) DEFAULT '',telephone VARCHAR(255),created_by INTEGER(11),updated_by INTEGER(11),created_at TICKS,remember_token VARCHAR(255),remember_token_expires_at TICKS,picture_id INTEGER(11),drivers_license_number VARCHAR(255),drivers_license_state VARCHAR(255),telephone_cell VARCHAR(255),address_country VARCHAR(255),address_zip VARCHAR(255),address_city VARCHAR(255),address_state VARCHAR(255),title VARCHAR(255),salutation VARCHAR(255),gender VARCHAR(255),address_line_1 VARCHAR(255),address_line_2 VARCHAR(255),state VARCHAR(25),emergency_creation BOOLEAN DEFAULT 0 NOT NULL,start_date TICKS,end_date TICKS,watch_list_id INTEGER(11),is_visitor BOOLEAN DEFAULT 0 NOT NULL,is_host BOOLEAN DEFAULT 0 NOT NULL,host_id INTEGER DEFAULT NULL, nda_signed BOOLEAN DEFAULT 0 NOT NULL, raw_scan TEXT,fp1 BLOB,fp2 BLOB,id_image BLOB,last_form_field_response TICKS,client_settings_id INTEGER,default_entry_zone_id INTEGER,device_activation INTEGER,registration_expires_at TICKS)"
    ''' <summary>
    ''' user_id is a plain integer column with no foreign key, so a badge can be inserted first and
    ''' linked to its user afterwards by the badges step's post-SQL.
    ''' </summary>
    Private Const S_BADGES As String = "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), external_data_2 VARCHAR(255), updated_at TICKS,created_at TICKS,deleted_at TICKS,user_id INTEGER(11), badge_no VARCHAR(255) COLLATE NOCASE,raw_badge_data VARCHAR(255) COLLATE NOCASE,facility_code VARCHAR(40), badge_type_id INTEGER(11), badge_layout_id INTEGER(11),invalid VARCHAR(100) DEFAULT '',battery INTEGER(11) DEFAULT 0, activation_date TICKS, expiration_date TICKS,pin VARCHAR(40), pin_exempt BOOLEAN DEFAULT 0 NOT NULL,badge_field_data_1  VARCHAR(255),badge_field_data_2  VARCHAR(255),badge_field_data_3  VARCHAR(255))"

    <Fact>
    Public Sub StartupImportBringsUsersAndBadgesFromASecondDatabaseAndIsAudited()
        ' The GUID in "N" format makes the folder name unique per run, so both database files
        ' inside it start out absent and are created when first opened.
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "dbsync" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        ' The outside system: a personnel database with each employee's card.
        Dim sSource As String = "Data Source=" & Path.Combine(sDir, "personnel.db3")
        Using c As New SQLiteConnection(sSource)
            c.Open()
            ' employees is what both import steps read; roster starts empty and receives the
            ' export, its INTEGER PRIMARY KEY id being assigned on insert.
            For Each s As String In {"CREATE TABLE employees (emp_no TEXT, first TEXT, last TEXT, card TEXT)", "CREATE TABLE roster (id INTEGER PRIMARY KEY, external_id TEXT, first TEXT, last TEXT)",
                                     "INSERT INTO employees VALUES ('E1', 'Ada', 'Lovelace', '1001'), ('E2', 'Alan', 'Turing', '1002')"}
                Using cmd As New SQLiteCommand(s, c)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using

        ' The program's database, its tables, and the audit trail on users and badges.
        SetGlobalConnString("Data Source=" & Path.Combine(sDir, "xpe.db3"), DB_TYPES.SQLITE)
        ' The create-statement table is module-level state. Clearing it drops entries left by
        ' earlier work in the process; users and badges are then registered by hand, and
        ' AddCreateTableStatement adds the import tables' own statements.
        g_htTableCreateStatements.Clear()
        g_htTableCreateStatements("users") = S_USERS
        g_htTableCreateStatements("badges") = S_BADGES
        cStartupImportData.AddCreateTableStatement(g_htTableCreateStatements, g_htTableVersions)
        For Each sTable As String In {"users", "badges", "startup_import_databases", "startup_import_tables"}
            Assert.True(CreateTableIfNecessary(sTable), sTable)
        Next
        Assert.True(CreateAuditTrailTable("audit_trail"))
        ' sErr is passed by reference to each call and then serves as the assertion message. The
        ' two triggers are what later produce the INSERT and UPDATE rows read from audit_trail.
        Dim sErr As String = ""
        Assert.True(AddAuditTriggerForTable("users", "audit_trail", sErr), sErr)
        Assert.True(AddAuditTriggerForTable("badges", "audit_trail", sErr), sErr)

        ' The import as the import screen stores it: the source, then one row per table in order.
        Assert.Equal(1, ExecuteNonQuery("INSERT INTO startup_import_databases (id, name, enabled, connection_type, connection_string) VALUES (7, 'Personnel', 1, 'SQLite', @conn)", {NewDbParameter("conn", DbType.String, sSource)}, sErr))
        ' One parameterised statement serves both import steps. table_order runs users before
        ' badges, so the users that the badges post-SQL joins to already exist when it runs.
        Dim sTables As String = "INSERT INTO startup_import_tables (startup_import_id, table_order, table_name, import_sql, mapping, post_sql) VALUES (7, @order, @table, @sql, @map, @post)"
        ' The mapping is a flat list read in pairs, source column then target column: emp_no to
        ' external_id, first to first_name, last to last_name.
        Assert.Equal(1, ExecuteNonQuery(sTables, {NewDbParameter("order", DbType.Int32, 1), NewDbParameter("table", DbType.String, "users"),
            NewDbParameter("sql", DbType.String, "SELECT emp_no, first, last FROM employees"), NewDbParameter("map", DbType.String, "emp_no,external_id,first,first_name,last,last_name"),
            NewDbParameter("post", DbType.String, "")}, sErr))
        ' card is selected twice under two names because each pair uses one source column. card_id
        ' becomes the badge's external_id and card its badge_no. emp_no goes to external_data, the
        ' key the post-SQL matches against users.external_id to fill user_id.
        Assert.Equal(1, ExecuteNonQuery(sTables, {NewDbParameter("order", DbType.Int32, 2), NewDbParameter("table", DbType.String, "badges"),
            NewDbParameter("sql", DbType.String, "SELECT card AS card_id, card, emp_no FROM employees"), NewDbParameter("map", DbType.String, "card_id,external_id,card,badge_no,emp_no,external_data"),
            NewDbParameter("post", DbType.String, "UPDATE badges SET user_id = (SELECT id FROM users WHERE users.external_id = badges.external_data)")}, sErr))
        ' Then an export back to the source: the program's users as the personnel system's roster.
        Assert.Equal(1, ExecuteNonQuery("INSERT INTO startup_import_tables (startup_import_id, table_order, table_name, import_sql, mapping, is_export) VALUES (7, 3, 'roster', " &
            "'SELECT external_id, first_name, last_name FROM users', 'external_id,external_id,first_name,first,last_name,last', 1)", sErr))

        Dim oImport As cStartupImportData = modStartupImportHelpers.BuildStartupImportObjectFromSettings(7)
        Dim lstLog As New List(Of String)
        ' The level argument is ignored; the collected messages become the assertion message if
        ' the run fails.
        AddHandler oImport.LoggedEvent, Sub(s, lvl) lstLog.Add(s)
        Assert.True(oImport.RunFullImport(), String.Join(vbLf, lstLog))

        ' The inner join keeps only badges whose user_id the post-SQL filled, so two rows prove
        ' both the inserts and the link.
        Dim dtBadges As DataTable = GetDataTableBySQL("SELECT badges.badge_no, users.first_name, users.last_name FROM badges JOIN users ON users.id = badges.user_id ORDER BY badges.badge_no")
        Assert.Equal(2, dtBadges.Rows.Count)
        Assert.Equal({"1001", "Ada", "Lovelace"}, dtBadges.Rows(0).ItemArray.Select(Function(o) CStr(o)))
        Assert.Equal({"1002", "Alan", "Turing"}, dtBadges.Rows(1).ItemArray.Select(Function(o) CStr(o)))

        ' The audit trail holds each insert, with the new record.
        Dim dtAudit As DataTable = GetDataTableBySQL("SELECT table_name, action, data_new FROM audit_trail WHERE action = 'INSERT' ORDER BY id")
        ' Four INSERT rows in id order: the users step runs first, so rows 0 and 1 are users and
        ' rows 2 and 3 are badges.
        Assert.Equal(4, dtAudit.Rows.Count)
        Assert.Equal("users", dtAudit.Rows(0)("table_name"))
        ' data_new holds the new record as text with quoted 'column':'value' pairs, so a substring
        ' check on one pair is enough.
        Assert.Contains("'last_name':'Lovelace'", CStr(dtAudit.Rows(0)("data_new")))
        Assert.Equal("badges", dtAudit.Rows(2)("table_name"))
        Assert.Contains("'badge_no':'1001'", CStr(dtAudit.Rows(2)("data_new")))

        ' Run again after a change at the source: the record found by its external id is updated, not added again.
        Using c As New SQLiteConnection(sSource)
            c.Open()
            Using cmd As New SQLiteCommand("UPDATE employees SET last = 'Byron' WHERE emp_no = 'E1'", c)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Assert.True(modStartupImportHelpers.BuildStartupImportObjectFromSettings(7).RunFullImport())
        ' There are still two users in id order. The changed employee kept its row and took the
        ' new last name, which shows a match on external_id rather than a second insert.
        Assert.Equal({"Byron", "Turing"}, GetDataTableBySQL("SELECT last_name FROM users ORDER BY id").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
        Using c As New SQLiteConnection(sSource)
            c.Open()
            ' The export ran in both runs, yet the roster holds one row per employee and the first
            ' shows the new last name. This overload of GetDataTableBySQL reads through the given
            ' source connection rather than the global one.
            Assert.Equal({"E1 Byron", "E2 Turing"}, GetDataTableBySQL("SELECT external_id || ' ' || last FROM roster ORDER BY external_id", c).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
        End Using
        Dim dtUpdate As DataTable = GetDataTableBySQL("SELECT data_old, data_new FROM audit_trail WHERE table_name = 'users' AND action = 'UPDATE'")
        ' Exactly one UPDATE on users, for the renamed employee; its data_old and data_new show
        ' the last name before and after.
        Assert.Equal(1, dtUpdate.Rows.Count)
        Assert.Contains("'last_name':'Lovelace'", CStr(dtUpdate.Rows(0)("data_old")))
        Assert.Contains("'last_name':'Byron'", CStr(dtUpdate.Rows(0)("data_new")))
    End Sub

    <Fact>
    Public Sub SyncOfARowFoundByItsIdGivesItsDependentsThatId()
        Dim sConn As String = "Data Source=" & Path.Combine(Path.GetTempPath(), "dbsync" & Guid.NewGuid().ToString("N") & ".db3")
        Using c As New SQLiteConnection(sConn)
            c.Open()
            ' Ids 3 and 5 are given explicitly so that a users row with id 5 exists before the
            ' sync.
            For Each s As String In {"CREATE TABLE users " & S_USERS, "INSERT INTO users (id, last_name) VALUES (3, 'Turing'), (5, 'Lovelace')"}
                Using cmd As New SQLiteCommand(s, c)
                    cmd.ExecuteNonQuery()
                End Using
            Next

            ' A record synced by its id, as the service host syncs one it maps by id, with a badge waiting for the user's id.
            Dim oUser As New Models.UserData With {.id = 5, .last_name = "Byron"}
            Dim oBadge As New Models.BadgeData With {.badge_no = "1001"}
            ' The dependency names the badge's user_id, the field expected to receive the matched
            ' user's id.
            oUser.lstDependencies.Add(New Models.BaseDataDependency("user_id", oBadge))
            Dim dt As New DataTable
            dt.Columns.Add("id", GetType(Integer))
            dt.Columns.Add("last_name", GetType(String))
            Dim dr As DataRow = dt.Rows.Add(5, "Byron")
            Dim iChanged As Integer = 0, iID As Integer = -1, sErr As String = "", sExternalID As String = ""
            ' The mapping sends id and last_name to the same-named columns. iChanged, sErr, iID
            ' and sExternalID come back by reference, and oUser, the last argument, carries the
            ' dependency list to update.
            Assert.True(cSynchronizeGeneric.SynchronizeGeneric(dr, "users", "", New TableMapping(New List(Of String) From {"id", "last_name"}, New List(Of String) From {"id", "last_name"}), True, c, Nothing,
                iChanged, sErr, True, True, False, False, False, iID, False, True, "", sExternalID, 100, 80, New Utilities.cDb(sConn, "System.Data.SQLite"), oUser), sErr)

            ' One changed row and iID 5 mean the existing record was updated rather than given a
            ' new id; the badge then holds 5 in user_id.
            Assert.Equal(1, iChanged)
            Assert.Equal(5, iID)
            Assert.Equal(5, oBadge.user_id)
        End Using
    End Sub

End Class
