' Tests the SQL import data manager plug-in from end to end. Each test builds a new SQLite program
' database and a seeded source database in a unique temp folder. It then registers import
' definitions that read that source over SQLite, ODBC or a TDS server, loads the plug-in by its
' type and drives its settings form, full sync, partial sync or status check. The connection
' string and g_Settings are process-wide, so NewDatabases must run before NewDataManager, which
' binds the plug-in to GlobalDb(). Helpers read results back as space-joined rows, count open file
' handles and answer modal forms from a timer.
Imports System.IO
Imports DataManagerBase
Imports Ralvaria.DatabaseSync
Imports Ralvaria.DatabaseSync.modDatabase
Imports RS2DatabaseStandIn
Imports XPressEntry
Imports XPressEntryServicesHost
Imports Xunit

Public Class SQLImportDataManagerTests

    ' The program's database (its own schema code) and the outside database: the stand-in seeded with two people of
    ' two companies at two sites. Import 1 reads it through SQLite, import 2 through ODBC (SQLite's ODBC driver).
    Friend Shared Function NewDatabases() As cRS2Database
        ' A new folder per call keeps tests from sharing files; the "N" format gives 32 hex digits
        ' with no dashes.
        Dim sDir = Path.Combine(Path.GetTempPath(), "sqlimport_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        ' The global connection is switched to the new file before the schema is created, so
        ' CreateDatabaseTables and every later query use it.
        SetGlobalConnString("Data Source=" & Path.Combine(sDir, "xpe.db3"), DB_TYPES.SQLITE)
        ' Cleared so that no settings object from an earlier test carries over to this database.
        modXpressEntry.g_Settings = Nothing
        Dim sErr As String = ""
        Assert.True(modDatabaseXPE.CreateDatabaseTables(sErr, Nothing, False), sErr)
        Dim rs2 As New cRS2Database
        rs2.Start(Path.Combine(sDir, "rs2.db3"))
        ' In each array the first item names the table and the rest are its column values in
        ' order, so {"Cards", "1001", 1} adds card 1001 for cardholder 1.
        For Each a In {({"SITES", 1, "Main"}), ({"SITES", 2, "North"}), ({"Companies", 1, "Acme"}), ({"Companies", 2, "Globex"}),
                       ({"Cardholders", 1, "Ada", "Lovelace", 1}), ({"Cardholders", 2, "Alan", "Turing", 2}), ({"Cards", "1001", 1}), ({"Cards", "1002", 2}),
                       ({"Readers", 1, "Front Door", 1}), ({"Readers", 2, "Dock Door", 2})}
            rs2.AddRow(CStr(a(0)), a.Skip(1).ToArray())
        Next
        ' Read Only=True opens the source so that import 1 cannot write to it.
        AddImport(1, "SQLite", "Data Source=" & rs2.FileName & ";Read Only=True")
        ' The same file is read through the SQLite ODBC driver, so import 2 exercises the ODBC
        ' path.
        AddImport(2, "ODBC", "Driver={SQLite3};Database=" & rs2.FileName)
        Return rs2
    End Function

    ' Import 3 reads the same source as SQL Server's, through the SqlServerTds stand-in over the source's folder.
    Friend Shared Function AddSqlServerImport(rs2 As cRS2Database) As SqlServerTds.TdsServer
        ' The port is read back from the server after construction, so the connection string
        ' carries whatever port it actually listens on.
        Dim server As New SqlServerTds.TdsServer(0, Path.GetDirectoryName(rs2.FileName))
        AddImport(3, "SQLServer", "Server=127.0.0.1," & server.Port & ";Database=rs2;User Id=sa;Password=x")
        Return server
    End Function

    ' An import as the import screen stores it: users, their cards (joined to them by post_sql) and readers.
    Private Shared Sub AddImport(iID As Integer, sType As String, sConn As String)
        Dim sErr As String = ""
        Assert.Equal(1, ExecuteNonQuery("INSERT INTO startup_import_databases (id, name, enabled, connection_type, connection_string, test_query) VALUES (@id, @name, 1, @type, @conn, 'SELECT COUNT(*) FROM Cardholders')",
            {NewDbParameter("id", DbType.Int32, iID), NewDbParameter("name", DbType.String, sType & " import"), NewDbParameter("type", DbType.String, sType), NewDbParameter("conn", DbType.String, sConn)}, sErr))
        Dim iOrder As Integer = 0
        ' Each array holds the table, the import SQL, the mapping as pairs of source column and
        ' target column, and post_sql. For badges, the cardholder id lands in external_data, and
        ' post_sql sets user_id by matching it to users.external_id.
        For Each a In {({"users", "SELECT CardholderID, FirstName, LastName FROM Cardholders", "CardholderID,external_id,FirstName,first_name,LastName,last_name", ""}),
                       ({"badges", "SELECT Cards.CardNumber AS card_id, Cards.CardNumber, Cards.CardholderID FROM Cards", "card_id,external_id,CardNumber,badge_no,CardholderID,external_data",
                         "UPDATE badges SET user_id = (SELECT id FROM users WHERE users.external_id = badges.external_data)"}),
                       ({"readers", "SELECT ReaderID, ReaderName FROM Readers", "ReaderID,external_id,ReaderName,name", ""})}
            ' table_order starts at 1 and follows array order, so users import before badges and
            ' the badges' post_sql finds them.
            iOrder += 1
            Assert.Equal(1, ExecuteNonQuery("INSERT INTO startup_import_tables (startup_import_id, table_order, table_name, import_sql, mapping, post_sql) VALUES (@id, @order, @table, @sql, @map, @post)",
                {NewDbParameter("id", DbType.Int32, iID), NewDbParameter("order", DbType.Int32, iOrder), NewDbParameter("table", DbType.String, a(0)),
                 NewDbParameter("sql", DbType.String, a(1)), NewDbParameter("map", DbType.String, a(2)), NewDbParameter("post", DbType.String, a(3))}, sErr))
        Next
    End Sub

    ' The plug-in as 061's cDataManagePlugin finds it in the program's folder, given its settings.
    Friend Shared Function NewDataManager(eType As DATAMANAGER_TYPE, ht As Hashtable) As IDataManager
        ' The type comes from the host's lookup and is built with its parameterless constructor.
        ' SetSettings hands it the current global database, so the databases must already exist.
        Dim dm = DirectCast(Activator.CreateInstance(XPressEntryServicesHost.cDataManagePlugin.GetTypeForDataManager(eType)), IDataManager)
        dm.SetSettings(ht, GlobalDb())
        Return dm
    End Function

    Friend Shared Function RowTexts(sSQL As String) As String()
        ' Each row becomes its values joined by single spaces; for example, badge 1001 of Ada
        ' Lovelace gives "1001 Ada Lovelace".
        Return GetDataTableBySQL(sSQL).Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray()
    End Function

    ''' <summary>
    ''' libc's readlink resolves a /proc/self/fd entry to the path it points at, so this helper only
    ''' works on Linux.
    ''' </summary>
    <Runtime.InteropServices.DllImport("libc")>
    Private Shared Function readlink(sPath As String, buf As Byte(), iSize As IntPtr) As IntPtr
    End Function

    ' How many of this process's open files (Linux' /proc/self/fd) are sFile: each open SQLite connection holds one.
    Friend Shared Function OpenHandles(sFile As String) As Integer
        ' One 4096-byte buffer is reused for every entry. readlink adds no terminator, so only the
        ' first n bytes are decoded, and entries returning zero or -1 are skipped.
        Dim buf(4095) As Byte
        Return Directory.GetFiles("/proc/self/fd").Count(Function(s)
                                                             Dim n = readlink(s, buf, New IntPtr(buf.Length)).ToInt32()
                                                             Return n > 0 AndAlso Text.Encoding.UTF8.GetString(buf, 0, n) = sFile
                                                         End Function)
    End Function

    ' Plays the user once a form of type T is up.
    Friend Shared Function WhenShown(Of T As Form)(act As Action(Of T)) As Timer
        ' A WinForms timer is used because ShowSettingsForm blocks in a modal loop; its Tick still
        ' runs on the UI thread inside that loop.
        Dim tmr As New Timer With {.Interval = 200}
        AddHandler tmr.Tick, Sub()
                                 For Each f In Application.OpenForms.OfType(Of T)().ToList()
                                     ' Stopped before the action runs, so the action runs once
                                     ' even if the form is still open on the next tick.
                                     tmr.Stop()
                                     act(f)
                                 Next
                             End Sub
        tmr.Start()
        Return tmr
    End Function

    <Fact>
    Public Sub SetupFormSavesTheChosenImports()
        NewDatabases()
        ' Setting 2 preselects the ODBC import. The combo lists NONE first, then the imports, so
        ' index 1 picks import 1.
        Dim dm = NewDataManager(DATAMANAGER_TYPE.SQL_IMPORT, New Hashtable From {{"full_import_name", 2}})
        Using WhenShown(Of SQLImportDataManagerPlugin.frmSQLImportDataManager)(
            Sub(f)
                Assert.Equal({"NONE", "SQLite import", "ODBC import"}, f.cboFullImport.Items.Cast(Of Object).Select(Function(o) o.ToString()))
                Assert.Equal("ODBC import", f.cboFullImport.Text)
                f.cboFullImport.SelectedIndex = 1
                f.cboActivityImport.SelectedIndex = 2
                f.btnOK.PerformClick()
            End Sub)
            Assert.Equal(DialogResult.OK, dm.ShowSettingsForm())
        End Using
        Dim ht = dm.GetSettings()
        ' The partial import was never chosen and reads back as -1, while indexes 1 and 2 came
        ' back as import ids 1 and 2.
        Assert.Equal({1, -1, 2}, {ht("full_import_name"), ht("partial_import_name"), ht("activity_import_name")}.Select(Function(o) CInt(o)))
    End Sub

    <Fact>
    Public Sub FullSyncBringsUsersBadgesAndReadersOverSQLite()
        NewDatabases()
        Dim dm = NewDataManager(DATAMANAGER_TYPE.SQL_IMPORT, New Hashtable From {{"full_import_name", 1}})
        ' The badge-to-user join in the next check passes only if post_sql linked each badge to
        ' its imported user.
        Assert.True(dm.UpdateTables(Nothing))
        Assert.Equal({"1001 Ada Lovelace", "1002 Alan Turing"}, RowTexts("SELECT b.badge_no, u.first_name, u.last_name FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no"))
        ' The filter external_id IS NOT NULL keeps only readers that carry an imported id.
        Assert.Equal({"1 Front Door", "2 Dock Door"}, RowTexts("SELECT external_id, name FROM readers WHERE external_id IS NOT NULL ORDER BY external_id"))
    End Sub

    <Fact>
    Public Sub FullSyncReadsASqlServerSource()
        ' Using disposes of the TDS server once the sync has been checked.
        Using server = AddSqlServerImport(NewDatabases())
            Dim dm = NewDataManager(DATAMANAGER_TYPE.SQL_IMPORT, New Hashtable From {{"full_import_name", 3}})
            Assert.True(dm.UpdateTables(Nothing))
            Assert.Equal({"1001 Ada Lovelace", "1002 Alan Turing"}, RowTexts("SELECT b.badge_no, u.first_name, u.last_name FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no"))
        End Using
    End Sub

    <Fact>
    Public Sub PartialSyncReadsTheSourceOverOdbc()
        NewDatabases()
        Dim dm = NewDataManager(DATAMANAGER_TYPE.SQL_IMPORT, New Hashtable From {{"partial_import_name", 2}})
        Assert.True(dm.UpdatePartialTables(Nothing))
        Assert.Equal({"1001 Lovelace", "1002 Turing"}, RowTexts("SELECT b.badge_no, u.last_name FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no"))
    End Sub

    ' An import chosen for the full sync and since deleted on the import screen: the sync fails and leaves no
    ' connection to the program's database open.
    <Fact>
    Public Sub FullSyncOfADeletedImportFailsAndClosesTheDatabase()
        Dim sDb = Path.Combine(Path.GetDirectoryName(NewDatabases().FileName), "xpe.db3")
        ' Id 7 matches no import row, since only ids 1 and 2 were added.
        Dim dm = NewDataManager(DATAMANAGER_TYPE.SQL_IMPORT, New Hashtable From {{"full_import_name", 7}})
        ' Counted just before the sync, so the comparison measures only what the failed sync left
        ' open.
        Dim iBefore = OpenHandles(sDb)
        Assert.False(dm.UpdateTables(Nothing))
        Assert.Equal(iBefore, OpenHandles(sDb))
    End Sub

    <Fact>
    Public Sub GetStatusReportsASourceThatIsDown()
        Dim rs2 = NewDatabases()
        Dim dm = NewDataManager(DATAMANAGER_TYPE.SQL_IMPORT, New Hashtable From {{"full_import_name", 1}})
        Assert.True(dm.GetStatus(""))
        ' Once the source is stopped, the same import that reported true must report false.
        rs2.Stop()
        Assert.False(dm.GetStatus(""))
    End Sub

End Class
