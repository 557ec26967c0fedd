Imports System.IO
Imports DataManagerBase
Imports KantechStandIn
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Utilities
Imports XPressEntryServicesHost
Imports Xunit

' 019 KantechDataManager against stubs/Kantech (the SmartLink service), logging in with EncryptUtil-encrypted credentials.
Public Class KantechDataManagerTests

    Private Const PORT As Integer = 22720

    Private Shared Function NewHost(iPort As Integer) As cKantechStandIn
        Dim host As New cKantechStandIn(XElement.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "KantechSeed.xml")))
        host.Start(iPort)
        Return host
    End Function

    Private Shared Function Settings(iPort As Integer) As Hashtable
        Return New Hashtable From {{"url", "localhost:" & iPort}, {"username", "smart"}, {"password", "link-pw"}, {"encrypt_login", True}, {"sites", "1"}}
    End Function

    <Fact>
    Public Sub SetupFormListsTheSitesAndSavesItsSettings()
        Dim host = NewHost(PORT)
        Try
            Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.KANTECH)), IDataManager)
            Dim guid As Guid
            StartDataManager(DATAMANAGER_TYPE.KANTECH, New Hashtable, guid)
            dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"url", "old.example"}}, modDatabase.GlobalDb())
            Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtServer", "localhost:" & PORT}, {"txtUserName", "smart"}, {"txtPassword", "link-pw"}, {"txtSites", "1,2"}}, "btnSaveAndCloseGeneral"))
            Dim ht = dm.GetSettings()
            Assert.Equal("localhost:" & PORT & " smart link-pw 1,2", ht("url") & " " & ht("username") & " " & ht("password") & " " & ht("sites"))
            Assert.Equal({"Head office", "Warehouse"}, dm.GetGenericAPIData("sites").Select(Function(b) b.external_data))
        Finally
            host.Stop()
        End Try
    End Sub

    ' With an id prefix, as a second data manager has: the links find the stored rows by the prefixed ids.
    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndReadersIntoTheProgramDatabase()
        Dim host = NewHost(PORT + 1)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 1)
            ht("id_prefix") = "KT"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.KANTECH, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal({"Ada Lovelace", "Alan Turing"}, Rows("SELECT first_name || ' ' || last_name AS n FROM users WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("n"))))
            Dim dtBadges = Rows("SELECT b.badge_no, b.facility_code, b.invalid, u.last_name FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no")
            Assert.Equal("1001 12  Lovelace;1002 12 USER STATE Expired Turing", String.Join(";", dtBadges.Rows.Cast(Of DataRow)().Select(Function(r) r("badge_no") & " " & r("facility_code") & " " & r("invalid").ToString() & " " & r("last_name"))))
            Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.picture_id = p.id WHERE u.last_name = 'Lovelace'").Rows.Count)
            Assert.Equal({"Back door (D2)", "Front door (D1)"}, Rows("SELECT name FROM readers WHERE external_id IS NOT NULL ORDER BY name").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))))
            Assert.Equal("Lovelace Staff", Rows("SELECT u.last_name || ' ' || g.name FROM groups_users gu JOIN users u ON u.id = gu.user_id JOIN groups g ON g.id = gu.group_id").Rows(0)(0))
            Assert.Equal({"Staff Back door (D2) Office hours", "Staff Front door (D1) Office hours"}, Rows("SELECT g.name || ' ' || r.name || ' ' || t.name FROM groups_readers gr JOIN groups g ON g.id = gr.group_id " &
                "JOIN readers r ON r.id = gr.reader_id JOIN timezones t ON t.id = gr.timezone_id ORDER BY 1").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))))
            Assert.Equal("Office hours", Rows("SELECT t.name FROM timezone_intervals i JOIN timezones t ON t.id = i.timezone_id").Rows(0)(0))
            Assert.Equal("Head office", Rows("SELECT name FROM companies WHERE external_id IS NOT NULL").Rows(0)(0))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AddActivityReachesTheStandIn()
        Dim host = NewHost(PORT + 2)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 2)
            ht("id_prefix") = "KT"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.KANTECH, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim iReader = CInt(Rows("SELECT id FROM readers WHERE name = 'Front door (D1)'").Rows(0)(0))
            Dim iUser = CInt(Rows("SELECT id FROM users WHERE last_name = 'Lovelace'").Rows(0)(0))
            ' The door a site sets up on the program's side, entered through the Front door reader.
            Dim iDoor = CInt(Rows("INSERT INTO doors (name, zone_1_id, zone_2_id, external_entry_reader_id, external_exit_reader_id) VALUES ('Front', 1, 2, " & iReader & ", " & iReader & "); SELECT last_insert_rowid()").Rows(0)(0))
            Dim act As New BadgeActivityData With {.user_id = iUser, .door_id = iDoor, .zone_start_id = 1, .zone_end_id = 2, .badge_no = "1001", .entry_granted = True, .notes = "", .timestamp = Date.UtcNow}
            Dim sErr = ""
            Assert.Equal(ACTIVITY_RESULT.DMA_SUCCESS, edm.GetInternalDM(guid).AddActivity(act, Nothing, sErr))
            Dim x = host.lstLoggedEvents.Single()
            Assert.Equal("203 101 11 Access Granted", x.<Event>.Value & " " & x.<Param1>.Value & " " & x.<Param2>.Value & " " & x.<Informations>.Value)
        Finally
            host.Stop()
        End Try
    End Sub

    ' An access event as the SmartLink service logs it: card 101 (Ada) at door 11 (the Front door) of site 1.
    Private Shared Function DoorEvent(dt As Date, sUUID As String) As XElement
        Dim dic As New Dictionary(Of String, String) From {{"ENUM", "203"}, {"SITE", "1"}, {"P1OBJ", "5"}, {"P1ID", "101"}, {"P1TXT", "Ada Lovelace"},
            {"P2OBJ", "12"}, {"P2ID", "11"}, {"P2TXT", "Front door (D1)"}, {"DT", dt.ToString("s")}, {"UUID", sUUID}}
        Return <SmartLinkDataRow><%= dic.Select(Function(kv) <item><key><string><%= kv.Key %></string></key><Value><%= kv.Value %></Value></item>) %></SmartLinkDataRow>
    End Function

    ' A full sync, then the door a site sets up on the program's side: its exit reader, the Front door one, leads into the
    ' Lobby, its entry reader the Back door one.
    Private Shared Function SyncAndAddFrontDoor(iPort As Integer, htMore As Hashtable) As KeyValuePair(Of Guid, cExternalDataManager)
        Dim guid As Guid
        Dim ht = Settings(iPort)
        ht("event_ids_to_process") = "203"
        For Each k In htMore.Keys : ht(k) = htMore(k) : Next
        Dim edm = StartDataManager(DATAMANAGER_TYPE.KANTECH, ht, guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        Dim iReader = Rows("SELECT id FROM readers WHERE name = 'Front door (D1)'").Rows(0)(0)
        Rows("INSERT INTO zones (id, name) VALUES (51, 'Lobby'), (52, 'Street'); INSERT INTO doors (name, zone_1_id, zone_2_id, external_entry_reader_id, external_exit_reader_id) " &
             "SELECT 'Front', 51, 52, id, " & iReader & " FROM readers WHERE name = 'Back door (D2)'; SELECT 1")
        Return New KeyValuePair(Of Guid, cExternalDataManager)(guid, edm)
    End Function

    ' Runs the activity pull; its one stored activity as "id user badge reader door".
    Private Shared Function PullTheActivity(kv As KeyValuePair(Of Guid, cExternalDataManager)) As String
        Assert.True(kv.Value.RunSyncNow(kv.Key, SyncType.DMActivitySync))
        Dim dt = Rows("SELECT a.external_id, u.last_name, b.badge_no, r.name, d.name FROM badge_activities a JOIN users u ON u.id = a.user_id LEFT JOIN badges b ON b.id = a.badge_id " &
                      "JOIN readers r ON r.id = a.reader_id LEFT JOIN doors d ON d.id = a.door_id")
        Return String.Join(" ", Assert.Single(dt.Rows.Cast(Of DataRow)()).ItemArray)
    End Function

    ' The watch reads the events the service logs from now on: Ada's card at the Front door puts her in the Lobby. It
    ' leaves no connection to the program's database open.
    <Fact>
    Public Sub WatchPutsTheCardholderInTheZoneOfTheDoorEvent()
        Dim host = NewHost(PORT + 4)
        Try
            Dim kv = SyncAndAddFrontDoor(PORT + 4, New Hashtable From {{"time_between_watcher_check", 200}})
            Dim sDb = New Microsoft.Data.Sqlite.SqliteConnectionStringBuilder(modDatabase.GlobalDb().ConnectionString).DataSource
            Dim iOpen = SQLImportDataManagerTests.OpenHandles(sDb)
            kv.Value.GetInternalDM(kv.Key).StartWatchingTables()
            host.Store.<Events>.First().Add(DoorEvent(Date.Now, "E-1"))
            Assert.Equal("Lovelace Lobby", Bosch5DataManagerTests.WaitFor("SELECT u.last_name, z.name FROM user_occupancy o JOIN users u ON u.id = o.id JOIN zones z ON z.id = o.current_zone_id", "Lovelace Lobby"))
            kv.Value.GetInternalDM(kv.Key).StopWatchingTables()
            Assert.Equal(iOpen, SQLImportDataManagerTests.OpenHandles(sDb))
        Finally
            host.Stop()
        End Try
    End Sub

    ' The activity pull asks for a report of the last hours and reads its events until the report's end; the event's card
    ' is the cardholder, whose badge the activity carries, and its reader the one read, also as the cardholder's last seen.
    ' The pull leaves no connection to the program's database open.
    <Fact>
    Public Sub ActivityPullStoresTheReportedEventsWithUserBadgeReaderAndDoor()
        Dim host = NewHost(PORT + 5)
        Try
            host.Store.<Events>.First().Add(DoorEvent(Date.Now.AddHours(-1), "E-2"), DoorEvent(Date.Now.AddHours(-9), "E-3"))
            Dim kv = SyncAndAddFrontDoor(PORT + 5, New Hashtable From {{"sync_dm_activities", True}})
            Dim sDb = New Microsoft.Data.Sqlite.SqliteConnectionStringBuilder(modDatabase.GlobalDb().ConnectionString).DataSource
            Dim iOpen = SQLImportDataManagerTests.OpenHandles(sDb)
            Assert.Equal("E-2 Lovelace 1001 Front door (D1) Front", PullTheActivity(kv))
            Assert.Equal(iOpen, SQLImportDataManagerTests.OpenHandles(sDb))
            Assert.Equal("Front door (D1)", Rows("SELECT r.name FROM user_occupancy o JOIN readers r ON r.id = o.last_seen_reader_id").Rows(0)(0))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub OccupancySyncPutsTheCardholderInTheZoneOfTheReportedEvent()
        Dim host = NewHost(PORT + 6)
        Try
            host.Store.<Events>.First().Add(DoorEvent(Date.Now.AddMinutes(-20), "E-4"))
            Dim kv = SyncAndAddFrontDoor(PORT + 6, New Hashtable From {{"pull_data_manager_occupancy", True}})
            Assert.True(kv.Value.RunSyncNow(kv.Key, SyncType.OccupancySync))
            Assert.Equal("Lobby", Rows("SELECT z.name FROM user_occupancy o JOIN zones z ON z.id = o.current_zone_id").Rows(0)(0))
        Finally
            host.Stop()
        End Try
    End Sub

    ' With the Advantage data source the activity pull reads the archive view with the site's query instead (here a
    ' SQLite file through the Advantage stand-in); rows before the last day stay out.
    <Fact>
    Public Sub ActivityPullReadsTheArchiveThroughTheAdvantageProvider()
        Dim host = NewHost(PORT + 8)
        Try
            Dim sFile = Path.Combine(Path.GetTempPath(), "kantech_archive_" & Guid.NewGuid().ToString("N") & ".db3")
            Dim db As New cDb("Data Source=" & sFile, "System.Data.SQLite")
            db.ExecuteNonQuery("CREATE TABLE vwArchive (PkSequence INTEGER, DateTime TEXT, Data1Object INTEGER, FkData1 INTEGER, Data2Object INTEGER, FkData2 INTEGER)")
            db.ExecuteNonQuery("INSERT INTO vwArchive VALUES (7001, '" & Date.Now.AddMinutes(-30).ToString("yyyy-MM-dd HH:mm:ss") & "', 5, 102, 12, 11), (7000, '" & Date.Now.AddDays(-2).ToString("yyyy-MM-dd HH:mm:ss") & "', 5, 101, 12, 11)")
            Assert.Equal("7001 Turing 1002 Front door (D1) ", PullTheActivity(SyncAndAddFrontDoor(PORT + 8, New Hashtable From {{"sync_dm_activities", True}, {"use_advantage_data_source", True},
                {"odbc_connection_string", "Data Source=" & sFile}, {"activity_sql", "SELECT * FROM vwArchive WHERE Data1Object = 5 AND Data2Object = 12 AND DateTime > '{0}'"}})))
        Finally
            host.Stop()
        End Try
    End Sub

    ' The partial sync asks which cards changed since the last sync and brings only those.
    <Fact>
    Public Sub PartialSyncBringsTheCardsModifiedSinceTheLastSync()
        Dim host = NewHost(PORT + 7)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.KANTECH, Settings(PORT + 7), guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            For Each xCard In host.Store.<Route>.Where(Function(r) r.@path.StartsWith("Cards/"))
                xCard.<Card>.<UserName>.Value &= "-Smith"
            Next
            host.Store.<Route>.First(Function(r) r.@path = "Cards/102").@modified = Date.Now.ToString("s")
            Assert.True(edm.RunSyncNow(guid, SyncType.PartialDataSync))
            Assert.Equal("Lovelace;Turing-Smith", String.Join(";", Rows("SELECT last_name FROM users WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) r(0))))
        Finally
            host.Stop()
        End Try
    End Sub

    ' A session key the service no longer knows (here one it never handed out) is stale: the download renews the session
    ' once and retries with the new key, which the service takes.
    <Fact>
    Public Sub DownloadEventsRenewsAStaleSessionAndRetriesWithTheNewKey()
        Dim host = NewHost(PORT + 9)
        Try
            Dim guid As Guid
            StartDataManager(DATAMANAGER_TYPE.KANTECH, New Hashtable, guid)
            Dim dm As Object = Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.KANTECH))
            Dim ht = Settings(PORT + 9)
            ht("dm_guid") = guid
            dm.SetSettings(ht, modDatabase.GlobalDb())
            dm.GetType().GetField("m_sSessionKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(dm, "stale")
            Dim sErr = ""
            Dim iStatus = -1
            Dim xEl As XElement = dm.DownloadEvents(sErr, iStatus)
            Assert.Equal("ArrayOfSmartLinkDataRow", xEl.Name.LocalName)
            Assert.Equal(-1, iStatus)
        Finally
            host.Stop()
        End Try
    End Sub

    ' GetStatus of this part is always True (nothing to check before a session); the connection the setup form
    ' tests is the site list, which comes back empty-handed from a stand-in that is down or refuses the login.
    <Fact>
    Public Sub TheSiteListReportsAStandInThatIsDownOrRefusesTheLogin()
        Dim host = NewHost(PORT + 3)
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.KANTECH)), IDataManager)
        Try
            Dim guid As Guid
            StartDataManager(DATAMANAGER_TYPE.KANTECH, New Hashtable, guid)
            Dim ht = Settings(PORT + 3)
            ht("dm_guid") = guid
            dm.SetSettings(ht, modDatabase.GlobalDb())
            Assert.Equal(2, dm.GetGenericAPIData("sites").Count)
            ' A card push that the service takes reports 1, not the -1 of a failed session.
            Assert.Equal(1, CInt(CObj(dm).PushAllCards("")))
            Assert.Equal("5000:30000", host.Store.Elements("Route").Single(Function(r) r.@path = "Cards/103").<CARD>.<CardNumber>.Value)
            host.Store.@password = "other"
            Dim sErr = ""
            Assert.Null(dm.GetGenericAPIData("sites", sErr))
            Assert.Contains("Error Code = 1", sErr)
        Finally
            host.Stop()
        End Try
        Assert.Null(dm.GetGenericAPIData("sites"))
        ' A card push that does not reach the service fails.
        Assert.Equal(-1, CInt(CObj(dm).PushAllCards("")))
    End Sub

End Class
