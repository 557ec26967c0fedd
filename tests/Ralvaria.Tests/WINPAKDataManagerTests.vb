' Drives the WINPAK data manager against a server directory that holds a single winpak.json. Each
' test builds a fresh directory, starts the manager with settings that point at it, and then
' checks one of three things: what the setup form saves, what a full or occupancy sync writes to
' the program database, or what the connected status reports. Settings picks account 1 and already
' syncs sub-account 11 alone, so the expected rows come only from that sub-account.
' StartDataManager fills guid, and every later call addresses the manager through that same guid.
Imports System.IO
Imports DataManagerBase
Imports Ralvaria.DatabaseSync
Imports Xunit

Public Class WINPAKDataManagerTests

    ' A WIN-PAK server as the NCIHelperLib stand-in's store: account 1 with sub-accounts 11 and 12; Ada (active card
    ' 1001) and Alan (card 1002, inactive) in 11, Grace (card 1003) in 12.
    Private Shared Function NewServer() As String
        ' A GUID in "N" form gives each test its own directory, so no test reads another's
        ' winpak.json.
        Dim sDir = Path.Combine(Path.GetTempPath(), "winpak_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        File.WriteAllText(Path.Combine(sDir, "winpak.json"), "{""operators"":{""ops"":""pw""},
            ""accounts"":[{""id"":1,""name"":""Main""},{""id"":11,""name"":""North"",""parent_id"":1},{""id"":12,""name"":""South"",""parent_id"":1}],
            ""cardholders"":[{""id"":5,""account_id"":11,""first_name"":""Ada"",""last_name"":""Lovelace""},{""id"":6,""account_id"":11,""first_name"":""Alan"",""last_name"":""Turing""},
                             {""id"":7,""account_id"":12,""first_name"":""Grace"",""last_name"":""Hopper""}],
            ""cards"":[{""card_number"":""1001"",""cardholder_id"":5,""status"":1},{""card_number"":""1002"",""cardholder_id"":6,""status"":0},{""card_number"":""1003"",""cardholder_id"":7,""status"":1}]}")
        Return sDir
    End Function

    ''' <summary>
    ''' The ops/pw login matches the operators entry in NewServer. The two sub-account settings are
    ''' parallel comma-separated lists, so the name at position i pairs with the id at position i.
    ''' </summary>
    Private Shared Function Settings(sDir As String) As Hashtable
        Return New Hashtable From {{"username", "ops"}, {"password", "pw"}, {"directory", sDir}, {"accountID", 1}, {"sSubAccountNames", "North"}, {"sSubAccountIDs", "11"}}
    End Function

    <Fact>
    Public Sub SetupFormListsSubAccountsAndSavesItsSettings()
        Dim guid As Guid
        Dim dm = StartDataManager(DATAMANAGER_TYPE.WINPAK, Settings(NewServer()), guid).GetInternalDM(guid)
        ' South is added to the synced sub-accounts beside North.
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtLogin", "ops2"}, {"cmbSubAccount", "South"}}, "btnAddSubAccount,btnOK"))
        Dim ht = dm.GetSettings()
        Assert.Equal({"ops2", "Main", "South", "North,South", "11,12"}, {ht("username"), ht("accountName"), ht("subaccountName"), ht("sSubAccountNames"), ht("sSubAccountIDs")})
    End Sub

    ' Defaults clears the login, and the only synced sub-account is removed: both are saved so.
    <Fact>
    Public Sub SetupFormSavesClearedFieldsAndAnEmptiedSubAccountList()
        Dim guid As Guid
        Dim dm = StartDataManager(DATAMANAGER_TYPE.WINPAK, Settings(NewServer()), guid).GetInternalDM(guid)
        ' Removing North empties the list. The saved settings must then lack sSubAccountIDs
        ' altogether rather than hold an empty string.
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"lstSubAccounts", "North"}}, "btnRemoveSubAccount,btnDefaults,btnOK"))
        Dim ht = dm.GetSettings()
        Assert.Equal({"", "", False}, {ht("username"), ht("password"), ht.ContainsKey("sSubAccountIDs")})
    End Sub

    <Fact>
    Public Sub FullSyncBringsTheCardHoldersAndCardsOfTheSyncedSubAccounts()
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.WINPAK, Settings(NewServer()), guid)
        ' Sub-account 11 holds cardholders 5 and 6, so cardholder 7 of sub-account 12 must not
        ' appear. Card 1002 has status 0 and is stored with invalid "Invalid". Active card 1001
        ' leaves invalid empty, which is the trailing space in "1001 5 ".
        Assert.True(edm.RunSyncNow(guid, Ralvaria.Models.modXPEModelDataTypes.SyncType.FullSync))
        Assert.Equal("5 Ada Lovelace;6 Alan Turing", String.Join(";", Rows("SELECT external_id, first_name, last_name FROM users WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
        Assert.Equal("1001 5 ;1002 6 Invalid", String.Join(";", Rows("SELECT b.badge_no, u.external_id, b.invalid FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
    End Sub

    <Fact>
    Public Sub OccupancySyncRunsTheChosenOccupancyImport()
        Dim sSource = Path.Combine(NewServer(), "areas.db3")
        ' Batteries_V2.Init loads the native SQLite provider before the first connection.
        ' Pooling=False makes the connection truly close when the Using block ends, so no pooled
        ' handle keeps areas.db3 open.
        SQLitePCL.Batteries_V2.Init()
        Using conn As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & sSource & ";Pooling=False"), cmd = conn.CreateCommand()
            conn.Open()
            cmd.CommandText = "CREATE TABLE Areas (AreaID INTEGER, AreaName TEXT); INSERT INTO Areas VALUES (1, 'Lobby'), (2, 'Lab');"
            cmd.ExecuteNonQuery()
        End Using
        Dim ht = Settings(Path.GetDirectoryName(sSource))
        ' occupancy_sync_import names id 3, the startup_import_databases row inserted below, and
        ' that is the import the occupancy sync runs.
        ht("occupancy_sync_import") = 3
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.WINPAK, ht, guid)
        Dim sErr = ""
        modDatabase.ExecuteNonQuery("INSERT INTO startup_import_databases (id, name, enabled, connection_type, connection_string) VALUES (3, 'WIN-PAK areas', 1, 'SQLite', @c)", {modDatabase.NewDbParameter("c", DbType.String, "Data Source=" & sSource)}, sErr)
        ' mapping pairs source and target columns in turn: AreaID goes to external_id and AreaName
        ' to name, so zones receives 1 Lobby and 2 Lab.
        modDatabase.ExecuteNonQuery("INSERT INTO startup_import_tables (startup_import_id, table_order, table_name, import_sql, mapping) VALUES (3, 1, 'zones', 'SELECT AreaID, AreaName FROM Areas', 'AreaID,external_id,AreaName,name')", sErr)
        ' sErr serves as the assertion message, so a failed insert or sync shows its error text.
        Assert.True(edm.RunSyncNow(guid, Ralvaria.Models.modXPEModelDataTypes.SyncType.OccupancySync), sErr)
        Assert.Equal("1 Lobby;2 Lab", String.Join(";", Rows("SELECT external_id, name FROM zones WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
    End Sub

    <Fact>
    Public Sub GetStatusReportsAServerThatIsDownOrRefusesTheLogin()
        Dim sDir = NewServer()
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.WINPAK, Settings(sDir), guid)
        Assert.True(edm.GetConnectedStatus(guid, ""))
        Dim sFile = Path.Combine(sDir, "winpak.json")
        ' A changed password in the file makes the ops/pw login fail. Deleting the whole directory
        ' afterwards covers a server that is gone.
        File.WriteAllText(sFile, File.ReadAllText(sFile).Replace("""ops"":""pw""", """ops"":""other"""))
        Assert.False(edm.GetConnectedStatus(guid, ""))
        Directory.Delete(sDir, True)
        Assert.False(edm.GetConnectedStatus(guid, ""))
    End Sub

End Class
