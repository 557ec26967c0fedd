' Tests of the database tool's table creation and migration, data-manager id prefixes, the
' external_users path and several form handlers, each against a new temporary SQLite file.
' UseNewSQLiteDb points the module-level connection globals at that file and clears the loaded
' settings. CreateTables runs creation and migration, and StoredDBVersion reads the version back
' through a fresh settings object; most tests call them in that order. Form handlers and helpers
' are private, so they are reached by reflection. Click puts back the shared config file the
' handlers write.
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports Ralvaria.Certificates
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Utilities
Imports XPressEntryDatabaseTool
Imports Xunit

Public Class DatabaseToolTests

    ' A new SQLite file becomes the program's database, with no settings loaded yet.
    Private Shared Function UseNewSQLiteDb() As String
        ' Only a path is built here; SQLite creates the file when a connection first opens it, and
        ' the GUID keeps each test's file separate.
        Dim sFile = IO.Path.Combine(IO.Path.GetTempPath(), "xpressentry_tool_" & Guid.NewGuid().ToString("N") & ".db3")
        modDatabase.g_sConn = "Data Source=" & sFile & ";"
        modDatabase.g_iConnType = modDatabase.DB_TYPES.SQLITE
        ' Clearing g_Settings drops any settings object still tied to the previous test's
        ' database.
        modXpressEntry.g_Settings = Nothing
        Return sFile
    End Function

    ' As the tool's migration worker does, with the status lines kept instead of shown.
    Private Shared Sub CreateTables()
        Dim sErr As String = ""
        Dim lstStatus As New List(Of String)
        ' Each status line and its splash flag go to the lambda, which keeps the text and ignores
        ' the flag, so nothing is shown; sErr carries any failure into the assertion.
        Assert.True(modDatabaseXPE.CreateDatabaseTables(sErr, Sub(sMsg, bSplash) lstStatus.Add(sMsg), False), sErr)
    End Sub

    Private Shared Function StoredDBVersion() As Integer
        ' A new settings object over a new cDb reads the version stored in the database rather
        ' than the cached g_Settings, so it shows what a later start would see.
        Return New cProgramSettings(New cDb(modDatabase.g_sConn, cDb.GetDbConnNameType(modDatabase.g_iConnType))).DBVersion
    End Function

    ' Runs a handler of the tool's form; the config file it writes is put back as it was.
    Private Shared Sub Click(frm As frmMainDatabaseTool, sHandler As String)
        ' The config path is the app data path, created if needed, plus the global ini name. Its
        ' earlier contents are kept, or Nothing if the file was absent.
        Dim sIni = modGeneral.GetAndCreateAppDataPath(True) & modGlobalXPEINI.GLOBAL_INI_FILENAME
        Dim sOld As String = If(IO.File.Exists(sIni), IO.File.ReadAllText(sIni), Nothing)
        Try
            ' Handlers are private instance methods, found by name with NonPublic Or Instance and
            ' called with a Nothing sender and empty EventArgs. A misspelt name makes GetMethod
            ' return Nothing and the call throw.
            GetType(frmMainDatabaseTool).GetMethod(sHandler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, {Nothing, EventArgs.Empty})
        Finally
            ' Finally runs even when the handler throws: a file that did not exist before is
            ' deleted, otherwise its old text is written back.
            If sOld Is Nothing Then IO.File.Delete(sIni) Else IO.File.WriteAllText(sIni, sOld)
        End Try
    End Sub

    <Fact>
    Public Sub CreateDatabaseTablesMakesANewSQLiteDatabase()
        UseNewSQLiteDb()
        CreateTables()
        ' A new file is built straight to the newest schema, so the stored version equals
        ' CURRENTMAXDBVERSION.
        Assert.Equal(modDatabaseXPE.CURRENTMAXDBVERSION, StoredDBVersion())
        Using conn = modDatabase.NewDBConnection(modDatabase.g_sConn, modDatabase.DB_TYPES.SQLITE)
            conn.Open()
            For Each sTable In {"users", "badges", "readers", "settings"}
                ' Each table must appear exactly once in sqlite_master with type 'table'.
                Assert.Equal(1, CInt(modDatabase.ExecuteScalarQuery("SELECT COUNT(*) FROM sqlite_master WHERE type='table' AND name='" & sTable & "'", "", conn, Nothing, "")))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub CreateDatabaseTablesMigratesAnOlderDatabase()
        UseNewSQLiteDb()
        ' The database is first created at the newest version, then altered back by the statements
        ' below.
        CreateTables()
        ' As version 324 left it: users.role_id (335 renames it, rebuilding users under its view), no user_profiles,
        ' a column that 334 drops, a role that 335 makes a user profile, and a user; no trigger naming user_profiles.
        For Each sSQL In {"ALTER TABLE users RENAME COLUMN user_profile_id TO role_id", "UPDATE versions SET version = '13' WHERE name = 'users'",
                          "DROP TRIGGER external_users_create", "DROP TRIGGER external_users_update_role", "DROP TABLE user_profiles", "DELETE FROM versions WHERE name = 'user_profiles'",
                          "ALTER TABLE users ADD application_id INTEGER", "ALTER TABLE roles ADD badge_layout_id INTEGER", "ALTER TABLE roles ADD can_login_handheld BOOLEAN",
                          "INSERT INTO roles (id, name, badge_layout_id, can_login_handheld) VALUES (40, 'Guard', 3, 1)",
                          "INSERT INTO users (first_name, last_name, external_id, role_id) VALUES ('Grace', 'Hopper', '', 40)"}
            ' Results of 0 or more pass, since the DDL statements change no rows; the failing
            ' statement is the message.
            Assert.True(modDatabase.ExecuteNonQuery(sSQL) >= 0, sSQL)
        Next
        ' Setting DBVersion through the loaded settings stores 324 in the database. Clearing
        ' g_Settings then makes StoredDBVersion and the second CreateTables read the stored value.
        modXpressEntry.g_Settings.DBVersion = 324
        modXpressEntry.g_Settings = Nothing
        Assert.Equal(324, StoredDBVersion())
        ' This run starts from the stored 324 and migrates up to CURRENTMAXDBVERSION.
        CreateTables()
        Assert.Equal(modDatabaseXPE.CURRENTMAXDBVERSION, StoredDBVersion())
        Dim dt = modDatabase.GetDataTableBySQL("SELECT * FROM users WHERE last_name = 'Hopper'")
        Assert.Equal(1, dt.Rows.Count)
        ' After migration the dropped column is gone and the empty external_id has become NULL.
        ' Profile 40 sits in the renamed column, and role 40 is now a user profile keeping badge
        ' layout 3.
        Assert.False(dt.Columns.Contains("application_id"))
        Assert.True(IsDBNull(dt.Rows(0)("external_id")))
        Assert.Equal(40, CInt(dt.Rows(0)("user_profile_id")))
        Assert.Equal(3, CInt(modDatabase.ExecuteScalarQuery("SELECT badge_layout_id FROM user_profiles WHERE id = 40 AND name = 'Guard'")))
    End Sub

    ' A data manager given a prefix beside another (as Settings > Data Managers does) renames its stored ids on SQLite
    ' (CONCAT), leaving the ids with the other manager's prefix.
    <Fact>
    Public Sub DataManagerPrefixRenamesItsStoredIds()
        UseNewSQLiteDb()
        CreateTables()
        ' Three stored ids: a plain '7' on one user and on a badge, and 'HR_9', which already has
        ' the other manager's prefix.
        For Each sSQL In {"INSERT INTO users (first_name, last_name, external_id) VALUES ('Ada', 'Lovelace', '7')", "INSERT INTO users (first_name, last_name, external_id) VALUES ('Alan', 'Turing', 'HR_9')",
                          "INSERT INTO badges (badge_no, external_id) VALUES ('1007', '7')"}
            Assert.Equal(1, modDatabase.ExecuteNonQuery(sSQL))
        Next
        Dim db As New cDb(modDatabase.g_sConn, cDb.GetDbConnNameType(modDatabase.g_iConnType))
        ' UpdateDataManagerPrefix is asynchronous, so Task.Run(...).Result waits for its result
        ' pair. The prefix goes from "" to "N", and the list holds the settings of the other
        ' manager, whose prefix is HR.
        Dim res = Task.Run(Function() DataManagerBase.cBaseDataManager.UpdateDataManagerPrefix("", "N", db, Nothing, Nothing, New List(Of Hashtable) From {New Hashtable From {{"id_prefix", "HR"}}})).Result
        Assert.True(res.bRet, res.sErr)
        ' Worked result: '7' becomes 'N_7' in users and badges while 'HR_9' is untouched. UNION
        ' ALL keeps the duplicate, and ORDER BY 1 sorts as text, so HR_9 comes first.
        Assert.Equal({"HR_9", "N_7", "N_7"}, modDatabase.GetDataTableBySQL("SELECT external_id FROM users WHERE external_id IS NOT NULL UNION ALL SELECT external_id FROM badges ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
    End Sub

    ' A row written to external_users of a new database becomes its user (profile, company) and badge.
    <Fact>
    Public Sub ExternalUsersRowBecomesAUserWithABadge()
        UseNewSQLiteDb()
        CreateTables()
        ' Only this insert is made. The user, profile, company and badge come from triggers on
        ' external_users that CreateTables installs; the migration test drops two of them by name.
        Assert.Equal(1, modDatabase.ExecuteNonQuery("INSERT INTO external_users (first_name, last_name, company_name, raw_card_scan, user_type) VALUES ('Ada', 'Lovelace', 'Analytical', '4242', 'Admin')"))
        ' Inner joins need every link set: the profile from user_type, the company from
        ' company_name and the badge from raw_card_scan.
        Dim dr = modDatabase.GetDataTableBySQL("SELECT u.last_name, p.name, c.name, b.badge_no FROM users u JOIN user_profiles p ON p.id = u.user_profile_id " &
                                               "JOIN companies c ON c.id = u.company_id JOIN badges b ON b.user_id = u.id WHERE u.external_id IS NOT NULL").Rows(0)
        Assert.Equal({"Lovelace", "Admin", "Analytical", "4242"}, dr.ItemArray.Select(Function(o) CStr(o)))
    End Sub

    <Fact>
    Public Sub ImportDatabaseListsTheSQLiteTablesAndFollowsToSQLServer()
        Dim sSource = UseNewSQLiteDb()
        ' Three of the program's tables, not all: the form logs each table by rewriting its whole log box, which Mono measures anew each time.
        For Each sTable In {"users", "badges", "readers"}
            ' CREATE TABLE reports 0 changed rows, which is what the assertion expects.
            Assert.Equal(0, modDatabase.ExecuteNonQuery("CREATE TABLE " & sTable & " (id INTEGER PRIMARY KEY)"))
        Next
        ' The import copies into the SQL Server database the tool is set to; none answers here.
        modDatabase.g_sConn = "Server=127.0.0.1,1;Database=XPressEntry;User Id=sa;Password=x;Connect Timeout=1"
        modDatabase.g_iConnType = modDatabase.DB_TYPES.SQLSERVER
        Dim frm As New frmImportDatabase
        Dim lstTables As New List(Of String), sLog As String = ""
        ' Shown fires once the form is up. The handler copies the grid's second column and the log
        ' text, then closes the form so the test can go on.
        AddHandler frm.Shown, Sub()
                                  For Each r As DataGridViewRow In frm.dgvImportTables.Rows
                                      lstTables.Add(CStr(r.Cells(1).Value))
                                  Next
                                  sLog = frm.txtImportOutput.Text
                                  frm.Close()
                              End Sub
        ' The source is the SQLite file made above and the target is the SQL Server global;
        ' CreateDatabaseTables is passed as the routine for building the target's tables.
        frm.ShowForm("Data Source=" & sSource & ";", AddressOf modDatabaseXPE.CreateDatabaseTables)
        Assert.Contains("users", lstTables)
        ' The unreachable target shows as an error line in the log and leaves the run button
        ' disabled.
        Assert.Contains("Error Adding Import", sLog)
        Assert.False(frm.btnRunImport.Enabled)
    End Sub

    <Fact>
    Public Sub CreateCertificateSetsTheServiceCertificate()
        UseNewSQLiteDb()
        CreateTables()
        Dim frm As New frmMainDatabaseTool
        ' The handler creates a certificate and stores how to find it in g_Settings, which is read
        ' back below.
        Click(frm, "btnCreateCertificate_Click")
        Dim s = modXpressEntry.g_Settings
        Assert.Equal(CInt(StoreLocation.LocalMachine), s.ServiceCertStoreLocation)
        Assert.Equal(CInt(X509FindType.FindByThumbprint), s.ServiceCertX509FindType)
        ' The stored find value is the thumbprint, so looking it up returns the same certificate,
        ' and the label names it.
        Dim cert = modCertificate.GetCertificate(s.ServiceCertFindValue)
        Assert.Equal(s.ServiceCertFindValue, cert.Thumbprint)
        Assert.Equal("Certificate Exists: " & s.ServiceCertFindValue, frm.lblCertificateExists.Text)
    End Sub

    <Fact>
    Public Sub SetServiceCertificateFromStoreTakesTheDialogsChoice()
        UseNewSQLiteDb()
        CreateTables()
        Dim sName = "XPEToolStore" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' A new self-signed certificate under a random subject name, so the search by subject
        ' finds this test's certificate.
        Dim cert = CreateSelfSignedCertificate(sName, "SHA256", 2048)
        Dim s = modXpressEntry.g_Settings
        ' These settings are what the store dialog searches with when the handler opens it.
        s.ServiceCertStoreLocation = StoreLocation.LocalMachine
        s.ServiceCertStoreName = StoreName.My
        s.ServiceCertX509FindType = X509FindType.FindBySubjectName
        s.ServiceCertFindValue = sName
        ' Plays the user: once the store dialog is up, it takes the certificate it found.
        Dim tmr As New Timer With {.Interval = 200}
        AddHandler tmr.Tick, Sub()
                                 For Each f As Form In Application.OpenForms
                                     If TypeOf f Is frmSetupSSLCertificate Then
                                         tmr.Stop()
                                         CType(f, frmSetupSSLCertificate).btnUseCertificate.PerformClick()
                                         Exit For
                                     End If
                                 Next
                             End Sub
        tmr.Start()
        Dim frm As New frmMainDatabaseTool
        Click(frm, "btnSetServiceCertFromStore_Click")
        tmr.Dispose()
        ' Check looks the choice up as stored, so it stays chosen.
        Assert.Equal(sName, s.ServiceCertFindValue)
        Assert.Equal(CInt(X509FindType.FindBySubjectName), s.ServiceCertX509FindType)
        Assert.Equal("Certificate Exists: " & sName, frm.lblCertificateExists.Text)
        Assert.Equal(CInt(StoreName.My), s.ServiceCertStoreName)
        ' The global ini text, split on CRLF, holds the chosen subject name on its third line.
        Assert.Equal(sName, frm.GetGlobalINIText().Split({vbCrLf}, StringSplitOptions.None)(2))
    End Sub

    ' Change Database to another SQLite file: the dialog hands back the file typed or browsed to.
    <Fact>
    Public Sub ChangeDatabaseDialogHandsBackTheSQLiteFileChosen()
        UseNewSQLiteDb()
        Dim sSecond = IO.Path.Combine(IO.Path.GetTempPath(), "xpe_second_" & Guid.NewGuid().ToString("N") & ".db3")
        ' Copies of the globals are passed, and ShowSetDialogInfo writes the chosen connection
        ' back into sConn by reference.
        Dim sConn = modDatabase.g_sConn, iType = modDatabase.g_iConnType
        Using dlg As New frmDBInfo
            ' On Shown the handler types the second file's path and clicks Finished, acting as the
            ' user.
            AddHandler dlg.Shown, Sub()
                                      dlg.txtSQLiteLocation.Text = sSecond
                                      dlg.btnFinished.PerformClick()
                                  End Sub
            Assert.Equal(DialogResult.OK, dlg.ShowSetDialogInfo(sConn, iType))
        End Using
        ' The result has the same "Data Source=...;" shape that UseNewSQLiteDb builds.
        Assert.Equal("Data Source=" & sSecond & ";", sConn)
    End Sub

    ' Set Nginx writes the web folder's nginx.conf from the templates shipped with the tool, with the port set.
    <Fact>
    Public Sub SetNginxWritesNginxConfWithThePort()
        UseNewSQLiteDb()
        CreateTables()
        ' The folder path ends in a backslash because the paths below are joined by plain
        ' concatenation with Windows separators.
        Dim sWeb = IO.Path.Combine(IO.Path.GetTempPath(), "xpe_web_" & Guid.NewGuid().ToString("N")) & "\"
        IO.Directory.CreateDirectory(sWeb & "nginx\conf")
        IO.Directory.CreateDirectory(sWeb & "www")
        ' An empty conf file for the handler to overwrite, and a .env whose CENTRAL_DOMAIN value
        ' is expected in server_name.
        IO.File.WriteAllText(sWeb & "nginx\conf\nginx.conf", "")
        IO.File.WriteAllText(sWeb & "www\.env", "CENTRAL_DOMAIN=gate.example" & vbLf)
        Dim frm As New frmMainDatabaseTool
        frm.txtXPEWebPath.Text = sWeb
        ' The private TestPathAndOpen is invoked by reflection with one empty-string argument,
        ' after the web path is set and before the handler runs.
        frm.GetType().GetMethod("TestPathAndOpen", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, {""})
        frm.chkAllowHttp.Checked = True
        frm.nudHTTPPort.Value = 8123
        Click(frm, "btnSetNginx_Click")
        Dim sConf = IO.File.ReadAllText(sWeb & "nginx\conf\nginx.conf")
        ' The numeric box's port appears in the listen line and the .env domain in server_name;
        ' the port is also stored in g_Settings.
        Assert.Contains("listen 8123;", sConf)
        Assert.Contains("server_name gate.example;", sConf)
        Assert.Equal(8123, modXpressEntry.g_Settings.NginxHttpPort)
    End Sub

    ' Save Import Settings scripts the import tables' rows, whose PRAGMA table_info mixes NULL and text defaults.
    <Fact>
    Public Sub SaveImportSettingsScriptsTheImportRows()
        UseNewSQLiteDb()
        CreateTables()
        ' Only name is given, so the other columns take their defaults; the second argument is the
        ' error text.
        Assert.Equal(1, modDatabase.ExecuteNonQuery("INSERT INTO startup_import_databases (name) VALUES ('Payroll')", ""))
        Dim sFile = IO.Path.GetTempFileName()
        Using conn = modDatabase.NewDBConnection(modDatabase.g_sConn, modDatabase.DB_TYPES.SQLITE), writer As New IO.StreamWriter(sFile)
            conn.Open()
            ' The sqlite_master row gives the table's name, type and CREATE statement, which the
            ' scripting method receives as its table list.
            Dim dt = modDatabase.GetDataTableBySQL("SELECT name, type, sql FROM sqlite_master WHERE name = 'startup_import_databases'", conn, Nothing)
            Dim frm As New Ralvaria.DatabaseSync.frmImportExportData
            ' The private writer method gets the writer, that table list, the open connection and
            ' two flags. Leaving the Using block closes the writer, flushing the file before it is
            ' read.
            frm.GetType().GetMethod("WriteSpecificTableWithOptions", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, {writer, dt, conn, False, True})
        End Using
        Assert.Contains("'Payroll'", IO.File.ReadAllText(sFile))
    End Sub

End Class
