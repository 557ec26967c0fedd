Imports System.IO
Imports System.Threading
Imports DataManagerBase
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Xunit

' 011 (and 009, BoschDataManagerTests) against the ACE SDK stand-in: the ACE server is a SQLite file seeded from
' stubs/BoschACE/BoschACESeed.sql (two persons with a card each, a company, an area, a door, an authorization).
Public Class Bosch5DataManagerTests

    Friend Shared Function NewAceServer() As String
        Dim sFile = Path.Combine(Path.GetTempPath(), "ace_" & Guid.NewGuid().ToString("N") & ".db3")
        W32_ACEInterface.modMain.CreateServer(sFile, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BoschACESeed.sql"))
        Return sFile
    End Function

    Friend Shared Function Settings(sServer As String, iEventPort As Integer) As Hashtable
        Return New Hashtable From {{"server", sServer}, {"username", "ACE_API"}, {"password", "ace"}, {"my_ip", "127.0.0.1"}, {"event_port", iEventPort}}
    End Function

    ' The worker thread syncs when asked; waits for sSQL to give sExpected.
    Friend Shared Function WaitFor(sSQL As String, sExpected As String) As String
        Dim sGot As String = ""
        For i = 1 To 150
            sGot = String.Join(";", Rows(sSQL).Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray)))
            If sGot = sExpected Then Exit For
            Thread.Sleep(200)
        Next
        Return sGot
    End Function

    ' A SQL Server stand-in over a new folder holding the named databases, each seeded from SqlServerTds' Seeds/<name>.sql.
    Friend Shared Function StartSqlServer(ParamArray sDatabases As String()) As SqlServerTds.TdsServer
        Dim server As New SqlServerTds.TdsServer(0, Path.Combine(Path.GetTempPath(), "sqlsrv_" & Guid.NewGuid().ToString("N")))
        For Each sDb In sDatabases
            server.Seed(sDb, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Seeds", sDb & ".sql"))
        Next
        Return server
    End Function

    Friend Shared Function SqlConnString(server As SqlServerTds.TdsServer, sDb As String) As String
        Return "Server=127.0.0.1," & server.Port & ";Database=" & sDb & ";User Id=sa;Password=@Password;Connect Timeout=5"
    End Function

    ' The rows of sSQL on a stand-in database's file, as WaitFor gives them.
    Friend Shared Function SqlRows(server As SqlServerTds.TdsServer, sDb As String, sSQL As String) As String
        Using conn As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & server.DbFile(sDb)), cmd = conn.CreateCommand()
            conn.Open()
            cmd.CommandText = sSQL
            Dim dt As New DataTable()
            dt.Load(cmd.ExecuteReader())
            Return String.Join(";", dt.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray)))
        End Using
    End Function

    ' Group users and group readers by their user, group and reader names.
    Friend Const GroupUsersSQL As String = "SELECT u.first_name, g.name FROM groups_users gu JOIN users u ON u.id = gu.user_id JOIN groups g ON g.id = gu.group_id WHERE gu.deleted_at IS NULL ORDER BY u.first_name"
    Friend Const GroupReadersSQL As String = "SELECT g.name, r.name FROM groups_readers gr JOIN groups g ON g.id = gr.group_id JOIN readers r ON r.id = gr.reader_id WHERE gr.deleted_at IS NULL"

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim guid As Guid
        Dim dm = StartDataManager(DATAMANAGER_TYPE.BOSCH_5_ACE, Settings("acehost", 21701), guid).GetInternalDM(guid)
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtServer", "/tmp/ace.db3"}, {"txtEventPort", "21702"}}, "btnClose"))
        Dim ht = dm.GetSettings()
        Assert.Equal({"/tmp/ace.db3", "ACE_API", "21702"}, {CStr(ht("server")), CStr(ht("username")), CStr(ht("event_port"))})
    End Sub

    ' Alice's lockout ended in 2020, Bob's covers today: only Bob's badge is marked locked out.
    <Fact>
    Public Sub FullSyncBringsUsersBadgesAndReadersIntoTheProgramDatabase()
        Dim guid As Guid
        Dim sAce = NewAceServer()
        AceExecute(sAce, "INSERT INTO LOCKOUTS VALUES ('L1', 'P1', 'Lost', '20200101', '20200131', '01.01.2020 10:00:00'), ('L2', 'P2', 'Barred', '20000101', '29991231', '01.01.2020 10:00:00')")
        Dim ht = Settings(sAce, 21703)
        ht("id_prefix") = "BF" : ht("sync_dm_activities") = True
        Dim edm = StartDataManager(DATAMANAGER_TYPE.BOSCH_5_ACE, ht, guid)
        edm.GetInternalDM(guid).StartWatchingTables()
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        Assert.Equal("5001 Alice Anders Acme;5002 Bob Brandt Acme", WaitFor("SELECT b.badge_no, u.first_name, u.last_name, c.name FROM badges b JOIN users u ON u.id = b.user_id JOIN companies c ON c.id = u.company_id ORDER BY b.badge_no", "5001 Alice Anders Acme;5002 Bob Brandt Acme"))
        Assert.Equal("Front", WaitFor("SELECT name FROM readers WHERE external_id = 'BF_D1'", "Front"))
        Assert.Equal("Alice STAFF: Staff;Bob STAFF: Staff", WaitFor(GroupUsersSQL, "Alice STAFF: Staff;Bob STAFF: Staff"))
        Assert.Equal("STAFF: Staff Front", WaitFor(GroupReadersSQL, "STAFF: Staff Front"))
        Assert.Equal("5001 ;5002 LOCKOUT:Barred", WaitFor("SELECT badge_no, invalid FROM badges ORDER BY badge_no", "5001 ;5002 LOCKOUT:Barred"))
        ' A second panel connection's unfinished logon line stays with that connection: Alice's card, sent after it, is stored.
        Dim evSaved As New ManualResetEventSlim()
        AddHandler edm.GetInternalDM(guid).LoggedEvent, Sub(g, sMsg, l) If sMsg.StartsWith("Last Message on Stack Saved") Then evSaved.Set()
        Using cli As New Net.Sockets.TcpClient("127.0.0.1", 21703)
            Dim ba = Text.Encoding.Unicode.GetBytes("/lgnr id=5|state=1")
            cli.GetStream().Write(ba, 0, ba.Length)
            Assert.True(evSaved.Wait(10000))
            AceExecute(sAce, "INSERT INTO ace_events VALUES (8, '05.03.24-10:16:00.000 /acev id=8|persid=P1|cardid=K1|cardno=5001|devid=D1|state=1')")
            Assert.Equal("Alice 5001 Front True", WaitFor("SELECT u.first_name, b.badge_no, r.name, a.entry_granted FROM badge_activities a JOIN users u ON u.id = a.user_id JOIN badges b ON b.id = a.badge_id JOIN readers r ON r.id = a.reader_id", "Alice 5001 Front True"))
        End Using
        ' A lockout query that the server fails clears no lockout: the sync fails and Bob's badge stays marked.
        Dim evFailed As New ManualResetEventSlim()
        AddHandler edm.GetInternalDM(guid).LoggedEvent, Sub(g, sMsg, l) If sMsg.StartsWith("Full Sync Failed") Then evFailed.Set()
        AceExecute(sAce, "ALTER TABLE LOCKOUTS RENAME COLUMN LOCKID TO LOCKNO")
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        Assert.True(evFailed.Wait(30000))
        Assert.Equal("5001 ;5002 LOCKOUT:Barred", String.Join(";", Rows("SELECT badge_no, invalid FROM badges ORDER BY badge_no").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
        edm.GetInternalDM(guid).StopWatchingTables()
    End Sub

    Friend Shared Sub AceExecute(sAce As String, sSQL As String)
        Using conn As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & sAce), cmd = conn.CreateCommand()
            conn.Open()
            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' With one listener (mt_events off), when the ACE server closes its event connection the watch takes the next.
    <Fact>
    Public Sub SingleListenerTakesANewEventConnectionAfterTheServerClosesItsOwn()
        Dim guid As Guid
        Dim sAce = NewAceServer()
        Dim ht = Settings(sAce, 21706)
        ht("id_prefix") = "BS" : ht("sync_dm_activities") = True : ht("mt_events") = False
        Dim edm = StartDataManager(DATAMANAGER_TYPE.BOSCH_5_ACE, ht, guid)
        Dim dm = edm.GetInternalDM(guid)
        dm.StartWatchingTables()
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        Assert.Equal("5001;5002", WaitFor("SELECT b.badge_no FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no", "5001;5002"))
        ' The stand-in server stops sending, and closes its connection, once its event table is gone.
        AceExecute(sAce, "ALTER TABLE ace_events RENAME TO ace_events_gone")
        Thread.Sleep(1000)
        Using cli As New Net.Sockets.TcpClient("127.0.0.1", 21706)
            Dim ba = Text.Encoding.Unicode.GetBytes("05.03.24-10:15:00.000 /acev id=7|persid=P2|cardid=K2|cardno=5002|devid=D1|state=1" & vbCr)
            cli.GetStream().Write(ba, 0, ba.Length)
            Const ActivitySQL = "SELECT u.first_name, b.badge_no, r.name, a.entry_granted FROM badge_activities a JOIN users u ON u.id = a.user_id JOIN badges b ON b.id = a.badge_id JOIN readers r ON r.id = a.reader_id"
            Assert.Equal("Bob 5002 Front True", WaitFor(ActivitySQL, "Bob 5002 Front True"))
            ' Closing this connection once the stop is asked lets the watch see the stop (the stop runs on a thread of
            ' its own, which a busy thread pool cannot hold back).
            Dim thStop As New Thread(Sub() dm.StopWatchingTables())
            thStop.Start()
            Thread.Sleep(500)
            cli.Close()
            thStop.Join()
        End Using
    End Sub

    ' The form's database tests: with the event log database missing, both are tested and only that one fails.
    <Fact>
    Public Sub FormTestsBothSqlServerDatabases()
        Dim server = StartSqlServer("acedb")
        Dim guid As Guid
        Dim dm = StartDataManager(DATAMANAGER_TYPE.BOSCH_5_ACE, Settings("acehost", 21705), guid).GetInternalDM(guid)
        Dim sResult As String = ""
        Using SQLImportDataManagerTests.WhenShown(Of Bosch5DataManagerPlugin.frmBosch5DataManager)(
            Sub(f)
                Dim c = Function(sName As String) f.Controls.Find(sName, True)(0)
                c("txtACEDbConnectionString").Text = SqlConnString(server, "acedb")
                c("txtEventLogDbConnectionString").Text = SqlConnString(server, "BISEventLog")
                CType(c("btnTestACEDb"), Button).PerformClick()
                sResult = c("txtResult").Text
                CType(c("btnTestBothDBs"), Button).PerformClick()
                sResult &= "|" & c("txtResult").Text
                CType(c("btnClose"), Button).PerformClick()
            End Sub)
            Assert.Equal(DialogResult.OK, dm.ShowSettingsForm())
        End Using
        server.Dispose()
        Assert.StartsWith("Successfully connected to ACEDB!|" & vbCrLf & "Failed to connect to EventLog database with error:", sResult)
        Assert.Contains("Cannot open database ""BISEventLog""", sResult)
    End Sub

    ' The SQL Server side (acedb, BISEventLog): the full sync pulls the photos of persons not deleted, and a granted
    ' activity writes its event and the person's new area through the two procedures. Each database's pool holds one
    ' connection, so one left open makes the next open time out.
    <Fact>
    Public Sub PicturesAndASentActivityGoThroughTheSqlServerDatabases()
        Dim server = StartSqlServer("acedb", "BISEventLog")
        Dim guid As Guid
        Dim ht = Settings(NewAceServer(), 21704)
        ht("ACEDbConnectionString") = SqlConnString(server, "acedb") & ";Max Pool Size=1" : ht("ACEDbConnStringPassword") = "ace"
        ht("EventLogDbConnectionString") = SqlConnString(server, "BISEventLog") & ";Max Pool Size=1" : ht("EventLogDbConnStringPassword") = "ace"
        ht("download_pictures") = True : ht("sync_xpe_activities") = True
        Dim edm = StartDataManager(DATAMANAGER_TYPE.BOSCH_5_ACE, ht, guid)
        Dim dm = edm.GetInternalDM(guid)
        dm.StartWatchingTables()
        Try
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal("Alice 287", WaitFor("SELECT u.first_name, p.picture_size FROM pictures p JOIN users u ON u.picture_id = p.id", "Alice 287"))
            Dim r = Rows("SELECT u.id AS user_id, b.id AS badge_id, d.id AS door_id, d.zone_2_id FROM users u JOIN badges b ON b.user_id = u.id, doors d WHERE u.first_name = 'Alice' AND d.external_id = 'G1'").Rows(0)
            Dim act As New Ralvaria.Models.BadgeActivityData With {.user_id = r("user_id"), .badge_id = r("badge_id"), .badge_no = "5001", .door_id = r("door_id"), .zone_end_id = r("zone_2_id"), .entry_granted = True, .timestamp = Date.UtcNow}
            ' The settings saved again: with activities sent, both databases' procedures are checked first.
            dm.SetSettings(dm.GetSettings(), Ralvaria.DatabaseSync.modDatabase.GlobalDb())
            Assert.Equal(ACTIVITY_RESULT.OK, dm.AddActivity(act, Nothing, ""))
            Assert.Equal("AccessEngine.Devices.Front.Event 1 Alice Anders K1 P1 000000005001 Lobby Area A1", SqlRows(server, "BISEventLog", "SELECT address, accessGranted, firstName, lastName, cardId, persId, cardNo, areaName, areaId FROM Events"))
            Assert.Equal("P1 A1", SqlRows(server, "acedb", "SELECT PERSID, AREAID FROM ""bsuser.currentaccessstate"" WHERE AREAID IS NOT NULL"))
            ' The next activity finds both connections given back.
            Assert.Equal(ACTIVITY_RESULT.OK, dm.AddActivity(act, Nothing, ""))
        Finally
            dm.StopWatchingTables()
            server.Dispose()
        End Try
    End Sub

End Class
