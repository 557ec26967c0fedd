' Runs the BOSCH_ACE data manager against an ACE server kept in a SQLite file, reusing the
' Bosch5DataManagerTests helpers Settings, NewAceServer, WaitFor, AceExecute, SqlConnString and
' SqlRows through the shared import. Each test starts a data manager on its own event port, starts
' a full sync, then polls the program database with WaitFor, because the sync and the event watch
' run on worker threads. Events arrive either as rows inserted into ace_events or as raw Unicode
' bytes written to the event port. StartWatchingTables must come before them, and
' StopWatchingTables ends each watching test.
Imports DataManagerBase
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Tests.Bosch5DataManagerTests
Imports Xunit

' 009 against the ACE SDK stand-in (see Bosch5DataManagerTests).
Public Class BoschDataManagerTests

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim guid As Guid
        ' Nothing connects to port 21711 here. The form test only checks that the typed
        ' txtEventPort value 21712 replaces it, while the username from Settings survives the
        ' form.
        Dim dm = StartDataManager(DATAMANAGER_TYPE.BOSCH_ACE, Settings("acehost", 21711), guid).GetInternalDM(guid)
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtServer", "/tmp/ace.db3"}, {"txtEventPort", "21712"}}, "btnClose"))
        Dim ht = dm.GetSettings()
        Assert.Equal({"/tmp/ace.db3", "ACE_API", "21712"}, {CStr(ht("server")), CStr(ht("username")), CStr(ht("event_port"))})
    End Sub

    ' The watch takes the ACE server's event lines as they come: Bob's card at the Front reader, after the sync.
    <Fact>
    Public Sub FullSyncBringsUsersBadgesAndReadersIntoTheProgramDatabaseAndTheWatchStoresACEEvents()
        Dim guid As Guid
        Dim sAce = NewAceServer()
        Dim ht = Settings(sAce, 21713)
        ' With the BA prefix, the ACE door D1 is looked up as BA_D1 below. sync_dm_activities is
        ' set so the watched events are stored as badge_activities.
        ht("id_prefix") = "BA" : ht("sync_dm_activities") = True
        Dim edm = StartDataManager(DATAMANAGER_TYPE.BOSCH_ACE, ht, guid)
        edm.GetInternalDM(guid).StartWatchingTables()
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        ' deleted_at IS NULL keeps badges soft-deleted by the later syncs in this test out of the
        ' expected string.
        Assert.Equal("5001 Alice Anders Acme;5002 Bob Brandt Acme", WaitFor("SELECT b.badge_no, u.first_name, u.last_name, c.name FROM badges b JOIN users u ON u.id = b.user_id JOIN companies c ON c.id = u.company_id WHERE b.deleted_at IS NULL ORDER BY b.badge_no", "5001 Alice Anders Acme;5002 Bob Brandt Acme"))
        Assert.Equal("Front", WaitFor("SELECT name FROM readers WHERE external_id = 'BA_D1'", "Front"))
        Assert.Equal("Alice STAFF: Staff;Bob STAFF: Staff", WaitFor(GroupUsersSQL, "Alice STAFF: Staff;Bob STAFF: Staff"))
        Assert.Equal("STAFF: Staff Front", WaitFor(GroupReadersSQL, "STAFF: Staff Front"))
        Using conn As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & sAce), cmd = conn.CreateCommand()
            conn.Open()
            ' The event line names person P2, card K2, card number 5002 and device D1, so it must
            ' match the synced user, badge and Front reader to be stored.
            cmd.CommandText = "INSERT INTO ace_events VALUES (7, '05.03.24-10:15:00.000 /acev id=7|persid=P2|cardid=K2|cardno=5002|devid=D1|state=1')"
            cmd.ExecuteNonQuery()
        End Using
        Const ActivitySQL = "SELECT u.first_name, b.badge_no, r.name, a.entry_granted FROM badge_activities a JOIN users u ON u.id = a.user_id JOIN badges b ON b.id = a.badge_id JOIN readers r ON r.id = a.reader_id"
        Assert.Equal("Bob 5002 Front True", WaitFor(ActivitySQL, "Bob 5002 Front True"))
        ' A second panel connection's unfinished logon line stays with that connection: Alice's card, sent after it, is stored.
        Dim evSaved As New Threading.ManualResetEventSlim()
        AddHandler edm.GetInternalDM(guid).LoggedEvent, Sub(g, sMsg, l) If sMsg.StartsWith("Last Message on Stack Saved") Then evSaved.Set()
        Using cli As New Net.Sockets.TcpClient("127.0.0.1", 21713)
            ' The logon line has no closing carriage return, so it stays pending on this second
            ' connection. The test waits for the log message that it was saved before sending
            ' more.
            Dim ba = Text.Encoding.Unicode.GetBytes("/lgnr id=5|state=1")
            cli.GetStream().Write(ba, 0, ba.Length)
            Assert.True(evSaved.Wait(10000))
            ' Event 8 comes after the pending line and must still be read on the server's own
            ' connection. The WHERE below limits the check to badge 5001, because event 7's
            ' activity for 5002 is also stored.
            AceExecute(sAce, "INSERT INTO ace_events VALUES (8, '05.03.24-10:16:00.000 /acev id=8|persid=P1|cardid=K1|cardno=5001|devid=D1|state=1')")
            Assert.Equal("Alice 5001 Front True", WaitFor(ActivitySQL & " WHERE b.badge_no = '5001'", "Alice 5001 Front True"))
        End Using
        ' Bob is locked out (Alice's lockout has ended); a lockout query that the server then fails clears no lockout: the sync fails, his badge stays marked.
        AceExecute(sAce, "INSERT INTO LOCKOUTS VALUES ('L2', 'P2', 'Barred', '20000101', '29991231', '01.01.2020 10:00:00')")
        ' L1's period lies wholly in the past and L2's end lies far ahead, so only badge 5002
        ' should be marked.
        AceExecute(sAce, "INSERT INTO LOCKOUTS VALUES ('L1', 'P1', 'Expired', '20000101', '20001231', '01.01.2000 10:00:00')")
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        Const BadgesSQL = "SELECT badge_no, invalid FROM badges WHERE deleted_at IS NULL ORDER BY badge_no"
        ' invalid holds LOCKOUT: plus the reason for a current lockout and is empty otherwise,
        ' which gives the trailing space in '5001 '.
        Assert.Equal("5001 ;5002 LOCKOUT:Barred", WaitFor(BadgesSQL, "5001 ;5002 LOCKOUT:Barred"))
        Dim evFailed As New Threading.ManualResetEventSlim()
        AddHandler edm.GetInternalDM(guid).LoggedEvent, Sub(g, sMsg, l) If sMsg.StartsWith("Full Sync Failed") Then evFailed.Set()
        ' Renaming LOCKID breaks the lockout query. RunSyncNow still returns True here, so the
        ' failure is detected through the logged Full Sync Failed message.
        AceExecute(sAce, "ALTER TABLE LOCKOUTS RENAME COLUMN LOCKID TO LOCKNO")
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        Assert.True(evFailed.Wait(30000))
        ' This is read once, after the failure is logged. Badge 5002 must still carry its mark,
        ' which shows that a failed lockout read clears nothing.
        Assert.Equal("5001 ;5002 LOCKOUT:Barred", String.Join(";", Rows(BadgesSQL).Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
        edm.GetInternalDM(guid).StopWatchingTables()
    End Sub

    ' The event goes to the BIS event log database (SqlServerTds, Seeds/BISEventLog.sql) by Ralvaria_insertEvent.
    <Fact>
    Public Sub SentActivityIsWrittenByTheEventLogProcedure()
        Dim server = StartSqlServer("BISEventLog")
        Dim guid As Guid
        Dim ht = Settings(NewAceServer(), 21714)
        ' DbConnectionString and ConnStringPassword point this manager at the BISEventLog
        ' database, and sync_xpe_activities makes AddActivity write program activities there.
        ht("DbConnectionString") = SqlConnString(server, "BISEventLog") : ht("ConnStringPassword") = "ace" : ht("sync_xpe_activities") = True
        Dim edm = StartDataManager(DATAMANAGER_TYPE.BOSCH_ACE, ht, guid)
        Dim dm = edm.GetInternalDM(guid)
        dm.StartWatchingTables()
        Try
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' The sync runs on its own thread: wait for Bob's badge and the door both.
            Const BobAndDoorSQL = "FROM users u JOIN badges b ON b.user_id = u.id, doors d WHERE u.first_name = 'Bob' AND d.external_id = 'G1'"
            ' The result is ignored. The call only blocks until the join finds one row, so that
            ' Rows(0) below exists.
            WaitFor("SELECT COUNT(*) " & BobAndDoorSQL, "1")
            Dim r = Rows("SELECT u.id AS user_id, b.id AS badge_id, d.id AS door_id, d.zone_2_id " & BobAndDoorSQL).Rows(0)
            ' entry_granted False is expected as accessGranted 0. The door's zone_2_id, used as
            ' zone_end_id, shows up as the Lobby area name and id A1 in the event row.
            Dim act As New Ralvaria.Models.BadgeActivityData With {.user_id = r("user_id"), .badge_id = r("badge_id"), .badge_no = "5002", .door_id = r("door_id"), .zone_end_id = r("zone_2_id"), .entry_granted = False, .timestamp = Date.UtcNow}
            ' This manager answers Success for a written activity, where the BOSCH_5_ACE test
            ' expects OK.
            Assert.Equal(ACTIVITY_RESULT.Success, dm.AddActivity(act, Nothing, ""))
            Assert.Equal("AccessEngine.Devices.Front.Event 0 Bob Brandt K2 P2 000000005002 Lobby Area A1", SqlRows(server, "BISEventLog", "SELECT address, accessGranted, firstName, lastName, cardId, persId, cardNo, areaName, areaId FROM Events"))
        Finally
            ' The Finally block stops the watch and disposes the SQL Server listener even when an
            ' assertion fails, so the event port and the listener are released.
            dm.StopWatchingTables()
            server.Dispose()
        End Try
    End Sub

End Class
