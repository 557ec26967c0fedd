' Tests the PAXTON data manager against a Net2 server held in a SQLite file that NewServer builds
' for each test. The manager reaches it through the "address" setting. The tests also change it
' directly, through a raw SqliteConnection or through OemClient on port 8025 logged in as user 1.
' They cover the setup form, a full sync, a partial sync after edits, activities written and
' pulled, occupancy and the connected status. The pulls are also checked against the handle count
' on the program's database, so none leaves a connection open.
Imports System.IO
Imports DataManagerBase
Imports Microsoft.Data.Sqlite
Imports Paxton.Net2.OemClientLibrary
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Xunit

Public Class PaxtonDataManagerTests

    ' A Net2 server (stubs/Paxton) as a SQLite file seeded from PaxtonSeed.sql: Ada (photo, card 1001) and Alan (card
    ' 1002) on access level 1, ACU 1234567 with a door whose entry reader leads into "Office".
    Private Shared Function NewServer() As String
        ' Each call gets its own temp file, so tests never share server data.
        Dim sFile = Path.Combine(Path.GetTempPath(), "net2_" & Guid.NewGuid().ToString("N") & ".db3")
        ' Initializes the native SQLite provider before the first connection opens.
        SQLitePCL.Batteries_V2.Init()
        ' Pooling=False makes disposing really close the file, which the status test relies on
        ' when it deletes it.
        Using conn As New SqliteConnection("Data Source=" & sFile & ";Pooling=False"), cmd = conn.CreateCommand()
            conn.Open()
            ' The seed script and the photo update for UserID 5 run as one command, with the
            ' binary image bound to $p.
            cmd.CommandText = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PaxtonSeed.sql")) & "UPDATE Users SET Picture = $p WHERE UserID = 5;"
            cmd.Parameters.AddWithValue("$p", Jpeg())
            cmd.ExecuteNonQuery()
        End Using
        Return sFile
    End Function

    ''' <summary>
    ''' The credentials match the seeded operator. "net2" is also the password that
    ''' OemClient.AuthenticateUser uses below.
    ''' </summary>
    Private Shared Function Settings(sServer As String) As Hashtable
        Return New Hashtable From {{"address", sServer}, {"username", "System engineer"}, {"password", "net2"}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim sServer = NewServer()
        Dim guid As Guid
        Dim dm = StartDataManager(DATAMANAGER_TYPE.PAXTON, Settings(sServer), guid).GetInternalDM(guid)
        ' Only the user name and doors to monitor are typed. Address and password come from
        ' Settings, as the next assertion shows.
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtUserName", "ops"}, {"txtDoorsToMonitor", "1234567"}}, "btnOkay"))
        Dim ht = dm.GetSettings()
        Assert.Equal({sServer, "ops", "net2", "1234567"}, {ht("address"), ht("username"), ht("password"), ht("doors_to_monitor")})
        ' The port is saved as a Double with the default 8025, the same port the OemClient calls
        ' use.
        Assert.Equal(8025D, ht("port"))
    End Sub

    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsReadersAndDoorsIntoTheProgramDatabase()
        Dim guid As Guid
        Dim ht = Settings(NewServer())
        ht("id_prefix") = "PA"
        Dim edm = StartDataManager(DATAMANAGER_TYPE.PAXTON, ht, guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        ' external_id is the prefix, an underscore and the Net2 UserID. external_data holds access
        ' level 1.
        Assert.Equal("PA_5 Ada Lovelace 1;PA_6 Alan Turing 1", String.Join(";", Rows("SELECT external_id, first_name, last_name, external_data FROM users WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
        Assert.Equal("1001 PA_5;1002 PA_6", String.Join(";", Rows("SELECT b.badge_no, u.external_id FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no").Rows.Cast(Of DataRow)().Select(Function(r) r(0) & " " & r(1))))
        Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.picture_id = p.id WHERE u.external_id = 'PA_5'").Rows.Count)
        ' Both seeded users are on the one access level, so both join its group.
        Assert.Equal(2, Rows("SELECT gu.id FROM groups_users gu JOIN groups g ON g.id = gu.group_id WHERE g.name = 'All hours, all doors'").Rows.Count)
        Assert.Equal(2, Rows("SELECT gr.id FROM groups_readers gr JOIN readers r ON r.id = gr.reader_id JOIN groups g ON g.id = gr.group_id JOIN timezones t ON t.id = gr.timezone_id").Rows.Count)
        Assert.Equal(1, Rows("SELECT ti.id FROM timezone_intervals ti JOIN timezones t ON t.id = ti.timezone_id").Rows.Count)
        ' The door row carries the ACU address 1234567 in external_data_2. Its zone_2 is Office,
        ' its zone_1 is Outside, and its entry reader is "Front in".
        Assert.Equal("Front door 1234567 Office Outside Front in", String.Join(" ", Rows("SELECT d.name, d.external_data_2, z2.name, z1.name, r.name FROM doors d JOIN zones z2 ON z2.id = d.zone_2_id JOIN zones z1 ON z1.id = d.zone_1_id JOIN readers r ON r.id = d.external_entry_reader_id WHERE d.external_id IS NOT NULL").Rows(0).ItemArray))
    End Sub

    ' The partial sync brings the users changed since the last one: a rename, another access level, a card swapped.
    <Theory>
    <InlineData("")>
    <InlineData("PA_")>
    Public Sub PartialSyncBringsTheUsersChangedSinceTheLastSync(p As String)
        ' The setting gets "PA" without the underscore, yet the expected id is p & "6" ("6" or
        ' "PA_6"). This shows the manager adds the separator itself and adds nothing when there is
        ' no prefix.
        Dim sServer = NewServer()
        Dim guid As Guid
        Dim ht = Settings(sServer)
        If p <> "" Then ht("id_prefix") = p.TrimEnd("_"c)
        Dim edm = StartDataManager(DATAMANAGER_TYPE.PAXTON, ht, guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        Using conn As New SqliteConnection("Data Source=" & sServer & ";Pooling=False"), cmd = conn.CreateCommand()
            conn.Open()
            ' For UserID 6 this adds access level 2, swaps card 1002 for 2002, renames the user
            ' and stamps LastUpdated with the local time. The stamp is what marks the user as
            ' changed since the full sync.
            cmd.CommandText = "INSERT INTO AccessLevels VALUES (2, 'Office hours'); INSERT INTO AccessLevelDetail VALUES (2, 101, 1); UPDATE Cards SET CardNumber = 2002 WHERE UserID = 6;" &
                "UPDATE Users SET AccessLevelID = 2, Surname = 'Turing-Smith', LastUpdated = '" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "' WHERE UserID = 6"
            cmd.ExecuteNonQuery()
        End Using
        Assert.True(edm.RunSyncNow(guid, SyncType.PartialDataSync))
        ' Only rows without deleted_at count, so the single expected row shows that the old card
        ' and the level-1 group link are no longer live.
        Assert.Equal("Turing-Smith 2002 Office hours", String.Join(";", Rows("SELECT u.last_name, b.badge_no, g.name FROM users u JOIN badges b ON b.user_id = u.id AND b.deleted_at IS NULL JOIN groups_users gu ON gu.user_id = u.id AND gu.deleted_at IS NULL JOIN groups g ON g.id = gu.group_id WHERE u.external_id = '" & p & "6'").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
    End Sub

    <Fact>
    Public Sub AddActivityReachesTheStandIn()
        Dim sServer = NewServer()
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.PAXTON, Settings(sServer), guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        ' No id_prefix here, so the user's external id is the bare "5".
        Dim r = Rows("SELECT d.id, d.zone_2_id, u.id FROM doors d, users u WHERE d.external_id IS NOT NULL AND u.external_id = '5'").Rows(0)
        Dim c As New OemClient(sServer, 8025)
        c.AuthenticateUser(1, "net2")
        Dim sErr = ""
        Dim act As New BadgeActivityData With {.user_id = CInt(r(2)), .door_id = CInt(r(0)), .zone_start_id = 0, .zone_end_id = CInt(r(1)), .badge_no = "1001", .entry_granted = True, .timestamp = Date.UtcNow}
        ' The authenticated client is passed in, and the activity lands in that server's event
        ' log.
        Assert.Equal(ACTIVITY_RESULT.SUCCESS, edm.GetInternalDM(guid).AddActivity(act, c, sErr))
        ' Reads today's events, and Single requires that AddActivity produced exactly one.
        Dim ev = c.ViewEvents(10, Date.Today, Date.Today, "00:00:00", "23:59:59", True, False, False, False, False, "", "", "", "", "", 0).EventsList().Values.Single()
        ' The expected values are event type 20 from ACU 1234567, subaddress 1, for user 5 with
        ' card 1001.
        Assert.Equal({20, 1234567, 1, 5, 1001}, {ev.EventTypeEnumerated, ev.Address, ev.SubAddress, ev.UserId, ev.CardNumber})
        Assert.Equal("Front in", ev.DeviceName)
    End Sub

    ' From the event view, and from a query of the events view (lookup_activities_as_query).
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ActivitiesPulledFromTheEventViewLandAsBadgeActivities(bQuery As Boolean)
        Dim sServer = NewServer()
        Dim guid As Guid
        Dim ht = Settings(sServer)
        ' bQuery switches the pull between the event view and a query of the events view.
        ht("sync_dm_activities") = True : ht("id_prefix") = "PA" : ht("lookup_activities_as_query") = bQuery
        Dim edm = StartDataManager(DATAMANAGER_TYPE.PAXTON, ht, guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        Dim c As New OemClient(sServer, 8025)
        c.AuthenticateUser(1, "net2")
        ' Writes the event that UpdateActivities must pull: type 20 at ACU 1234567, subaddress 1,
        ' user "6" with card 1002.
        Assert.True(c.AddEventRecord(CType(20, EventViewEnums.Net2EventTypes), 0, 1234567, 1, "6", 1002, "", 0, -1, -1, -1))
        Dim sDb = New SqliteConnectionStringBuilder(Ralvaria.DatabaseSync.modDatabase.GlobalDb().ConnectionString).DataSource
        ' The handle count is taken before the pull so the one after can be compared with it.
        Dim iOpen = SQLImportDataManagerTests.OpenHandles(sDb)
        Assert.True(edm.GetInternalDM(guid).UpdateActivities(Nothing))
        ' The name arrives surname first. Office is the door's zone_2.
        Assert.Equal("Turing, Alan Office True", String.Join(" ", Rows("SELECT a.user_name, z.name, a.entry_granted FROM badge_activities a JOIN zones z ON z.id = a.zone_end_id").Rows.Cast(Of DataRow)().Single().ItemArray))
        ' The pull leaves no connection to the program's database open.
        Assert.Equal(iOpen, SQLImportDataManagerTests.OpenHandles(sDb))
    End Sub

    ' Occupancy pulled from the event view (pull_data_manager_occupancy): an entry puts its user in the zone behind the
    ' door, and the pull leaves no connection to the program's database open.
    <Fact>
    Public Sub OccupancyPulledFromTheEventViewPutsTheUserInTheZone()
        Dim sServer = NewServer()
        Dim guid As Guid
        Dim ht = Settings(sServer)
        ht("pull_data_manager_occupancy") = True
        Dim edm = StartDataManager(DATAMANAGER_TYPE.PAXTON, ht, guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        Dim c As New OemClient(sServer, 8025)
        c.AuthenticateUser(1, "net2")
        Assert.True(c.AddEventRecord(CType(20, EventViewEnums.Net2EventTypes), 0, 1234567, 1, "6", 1002, "", 0, -1, -1, -1))
        Dim sDb = New SqliteConnectionStringBuilder(Ralvaria.DatabaseSync.modDatabase.GlobalDb().ConnectionString).DataSource
        Dim iOpen = SQLImportDataManagerTests.OpenHandles(sDb)
        Assert.True(edm.GetInternalDM(guid).UpdateOccupancy(Nothing))
        ' WaitFor polls the query until it returns the expected string.
        Assert.Equal("Turing Office", Bosch5DataManagerTests.WaitFor("SELECT u.last_name, z.name FROM user_occupancy o JOIN users u ON u.id = o.id JOIN zones z ON z.id = o.current_zone_id", "Turing Office"))
        Assert.Equal(iOpen, SQLImportDataManagerTests.OpenHandles(sDb))
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDownOrRefusesTheLogin()
        Dim sServer = NewServer()
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.PAXTON, Settings(sServer), guid)
        Assert.True(edm.GetConnectedStatus(guid, ""))
        Using conn As New SqliteConnection("Data Source=" & sServer & ";Pooling=False"), cmd = conn.CreateCommand()
            conn.Open()
            cmd.CommandText = "UPDATE Operators SET Password = 'other'"
            cmd.ExecuteNonQuery()
        End Using
        Assert.False(edm.GetConnectedStatus(guid, ""))
        ' With the file gone, the next status call cannot reach the server at all.
        File.Delete(sServer)
        Assert.False(edm.GetConnectedStatus(guid, ""))
    End Sub

End Class
