' Runs the EVMERIA_APACS data manager against a local cApacsStandIn host, whose Store keeps the
' seeded JSON collections by name. Each test starts the host on its own port offset from PORT,
' starts the manager with Settings, runs syncs or status checks, and stops the host in Finally so
' the port is freed even when an assertion fails. Results are read back from the program database
' with SQL, and posted events are read from the host's Store.
Imports ApacsStandIn
Imports DataManagerBase
Imports Newtonsoft.Json.Linq
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

Public Class ZenroVelTests

    ''' <summary>
    ''' The tests take PORT, PORT+1, PORT+2 and PORT+4, one each, so no two hosts bind the same
    ''' port.
    ''' </summary>
    Private Const PORT As Integer = 21220

    ' Ada (card 4711, photo, access level Staff) and Alan (card 4712, inactive); Staff opens reader 401 on time zone Always.
    Private Shared Function Seed() As JObject
        ' The collections link by Id. Issue 2001 gives card 4711 to cardholder 1001 and grants
        ' access level 301, whose item ties tree object 401 to time zone 601. images maps photo Id
        ' 501 to the JPEG bytes in base64.
        Return JObject.Parse("{""users"":[{""UserName"":""op"",""Password"":""pw""}], ""cardholdergroup"":[], ""Event"":[],
            ""cardholder"":[{""Id"":1001,""FirstName"":""Ada"",""LastName"":""Lovelace"",""Photo"":{""Id"":501}},{""Id"":1002,""FirstName"":""Alan"",""LastName"":""Turing""}],
            ""cardissue"":[{""Id"":2001,""CardId"":4711,""Owner"":{""Id"":1001},""Active"":true,""IssueType"":""Permanent"",""AccessLevels"":[{""Id"":301}]},
                           {""Id"":2002,""CardId"":4712,""Owner"":{""Id"":1002},""Active"":false,""IssueType"":""Temporary"",""AccessLevels"":[]}],
            ""accesslevel"":[{""Id"":301,""Label"":""Staff"",""Items"":[{""Id"":1,""AccessObject"":{""Id"":401},""TimeZone"":{""Id"":601}}]}],
            ""timezone"":[{""Id"":601,""Label"":""Always"",""Intervals"":{""1"":{""StartHour"":0,""StartMinute"":0,""EndHour"":23,""EndMinute"":59,""DayWeek"":[1,2,3,4,5]}}}],
            ""treeobject"":[{""Id"":401,""TypeId"":""AANReader"",""Label"":""Front""},{""Id"":402,""TypeId"":""ASPReader"",""Label"":""Back""},
                            {""Id"":701,""TypeId"":""LocalApbArea"",""Label"":""Lobby""},{""Id"":801,""TypeId"":""Holiday"",""Label"":""New Year"",""Date"":""2030-01-01T00:00:00""}],
            ""images"":{""501"":""" & Convert.ToBase64String(Jpeg()) & """}}")
    End Function

    Private Shared Function Settings(iPort As Integer) As Hashtable
        ' user_name and password match the only entry in the seeded users collection, which the
        ' status test later changes.
        Return New Hashtable From {{"server", "localhost"}, {"port", CStr(iPort)}, {"use_ssl", False}, {"user_name", "op"}, {"password", "pw"}, {"create_doors", True}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        ' The form runs on an instance made directly from the plugin type. StartDataManager runs
        ' only to obtain a registered guid, which SetSettings passes in as dm_guid.
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.EVMERIA_APACS)), IDataManager)
        Dim guid As Guid
        StartDataManager(DATAMANAGER_TYPE.EVMERIA_APACS, New Hashtable, guid)
        dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"server", "old"}}, modDatabase.GlobalDb())
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txt_server", "localhost"}, {"txt_port", CStr(PORT)}, {"txt_user_name", "op"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        Assert.Equal("localhost " & PORT & " op", ht("server") & " " & ht("port") & " " & ht("user_name"))
        ' The form replaces server, port and user_name but keeps dm_guid, so the saved settings
        ' still point at the registered manager.
        Assert.Equal(guid, ht("dm_guid"))
    End Sub

    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndReadersIntoTheProgramDatabase()
        Dim host As New cApacsStandIn(Seed())
        host.Start(PORT)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.EVMERIA_APACS, Settings(PORT), guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal("Ada Lovelace;Alan Turing", String.Join(";", Rows("SELECT first_name || ' ' || last_name FROM users WHERE external_id IN ('1001','1002') ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) r(0))))
            ' Badge type names come from IssueType. Card 4712 belongs to an inactive issue, so its
            ' invalid column reads "INACTIVE BADGE". Card 4711's is empty, which is the double
            ' space in "4711  Permanent 1001".
            Dim dtBadges = Rows("SELECT b.badge_no, b.invalid, t.name, u.external_id FROM badges b JOIN users u ON u.id = b.user_id JOIN badge_types t ON t.id = b.badge_type_id ORDER BY b.badge_no")
            Assert.Equal("4711  Permanent 1001;4712 INACTIVE BADGE Temporary 1002", String.Join(";", dtBadges.Rows.Cast(Of DataRow)().Select(Function(r) r("badge_no") & " " & r("invalid").ToString() & " " & r("name") & " " & r("external_id"))))
            ' Only cardholder 1001 has a Photo, so exactly one picture row exists. Both the
            ' AANReader 401 and the ASPReader 402 become readers.
            Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.id = p.user_id WHERE u.external_id = '1001'").Rows.Count)
            Assert.Equal(2, Rows("SELECT id FROM readers WHERE external_id IN ('401','402')").Rows.Count)
            ' Access level 301 becomes group Staff with cardholder 1001 as a member. Its item on
            ' object 401 becomes a groups_readers row using time zone Always.
            Assert.Equal(1, Rows("SELECT gu.id FROM groups_users gu JOIN groups g ON g.id = gu.group_id JOIN users u ON u.id = gu.user_id WHERE g.name = 'Staff' AND u.external_id = '1001'").Rows.Count)
            Assert.Equal(1, Rows("SELECT gr.id FROM groups_readers gr JOIN readers r ON r.id = gr.reader_id JOIN timezones t ON t.id = gr.timezone_id WHERE r.external_id = '401' AND t.name = 'Always'").Rows.Count)

            ' A cardholder page that keeps failing ends the sync as failed instead of asking for it again forever.
            host.Store.Remove("cardholder")
            ' With the cardholder collection gone, every page request fails. Running the sync on a
            ' task with a 60 second wait makes endless retrying fail the test instead of hanging
            ' it.
            Dim tSync = Threading.Tasks.Task.Run(Function() edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.True(tSync.Wait(60000))
            Assert.False(tSync.Result)
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AddActivityReachesTheStandIn()
        Dim host As New cApacsStandIn(Seed())
        host.Start(PORT + 1)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.EVMERIA_APACS, Settings(PORT + 1), guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' The door's zones are set here, as the program's door setup does (the sync leaves them alone).
            Assert.Equal(1, modDatabase.ExecuteNonQuery("UPDATE doors SET zone_1_id = 1, zone_2_id = 2 WHERE external_id = '401'", ""))
            Dim dr = Rows("SELECT d.id AS door_id, u.id AS user_id FROM doors d, users u WHERE d.external_id = '401' AND u.external_id = '1001'").Rows(0)
            Dim act As New BadgeActivityData With {.door_id = dr("door_id"), .user_id = dr("user_id"), .badge_no = "4711", .zone_start_id = 1, .zone_end_id = 2,
                                                   .entry_granted = True, .timestamp = Date.UtcNow}
            Dim sErr As String = ""
            ' ACK means the event was accepted. The host's Event collection must then hold exactly
            ' one posting, whose Type, Code, CardId, Person and Source carry card 4711, cardholder
            ' 1001 and source 401.
            Assert.Equal(ACTIVITY_RESULT.ACK, edm.GetInternalDM(guid).AddActivity(act, Nothing, sErr))
            Dim posted = host.Store("Event").Single()
            Assert.Equal("Access AccessGrant 4711 1001 401", String.Join(" ", {posted("Type"), posted("Code"), posted("CardId"), posted("Person")("Id"), posted("Source")("Id")}.Select(Function(t) CStr(t))))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDownOrRefusesTheLogin()
        Dim host As New cApacsStandIn(Seed())
        host.Start(PORT + 2)
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.EVMERIA_APACS, Settings(PORT + 2), guid)
        Try
            Assert.True(edm.GetConnectedStatus(guid, ""))
            ' A changed stored password makes the manager's login fail. After host.Stop nothing
            ' answers, and that also reports False.
            host.Store("users")(0)("Password") = "changed"
            Assert.False(edm.GetConnectedStatus(guid, ""))
        Finally
            host.Stop()
        End Try
        Assert.False(edm.GetConnectedStatus(guid, ""))
    End Sub

    ' Ada's granted access at Front (into Lobby): the activity pull stores it with her badge, reader and door, and
    ' occupancy puts her in Lobby; both run again on the session they left open.
    <Fact>
    Public Sub ActivityPullAndOccupancyReadTheAccessEvents()
        Dim jSeed = Seed()
        ' One AccessGrant event, Id 9, for card 4711 of cardholder 1001 at source 401.
        jSeed("Event") = JArray.Parse("[{'Id': 9, 'Type': 'Access', 'Code': 'AccessGrant', 'Date': '2026-03-02T08:00:00', 'CardId': '4711', 'Person': {'Id': 1001}, 'Source': {'Id': 401}}]")
        Dim host As New cApacsStandIn(jSeed)
        host.Start(PORT + 4)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 4)
            ht("sync_dm_activities") = True : ht("pull_data_manager_occupancy") = True
            Dim edm = StartDataManager(DATAMANAGER_TYPE.EVMERIA_APACS, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' The door whose entry reader came from 401 gets Lobby (object 701) as its zone 2, so
            ' a grant at that reader counts as entering Lobby.
            modDatabase.ExecuteNonQuery("UPDATE doors SET zone_2_id = (SELECT id FROM zones WHERE external_id = '701') WHERE external_entry_reader_id = (SELECT id FROM readers WHERE external_id = '401')", "")
            ' Each sync type runs twice. Assert.Single below shows the second activity pull stored
            ' no duplicate of event 9, and occupancy still places cardholder 1001 in Lobby.
            For i = 1 To 2
                Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
                Assert.True(edm.RunSyncNow(guid, SyncType.OccupancySync))
            Next
            Assert.Equal("1001 4711 Front", CStr(Assert.Single(Rows("SELECT u.external_id || ' ' || b.badge_no || ' ' || r.name FROM badge_activities a JOIN users u ON u.id = a.user_id " &
                                                                    "JOIN badges b ON b.id = a.badge_id JOIN readers r ON r.id = a.reader_id JOIN doors d ON d.id = a.door_id").Rows.Cast(Of DataRow)())(0)))
            Assert.Equal("Lobby", CStr(Rows("SELECT z.name FROM user_occupancy o JOIN users u ON u.id = o.id JOIN zones z ON z.id = o.current_zone_id WHERE u.external_id = '1001'").Rows(0)(0)))
        Finally
            host.Stop()
        End Try
    End Sub

End Class
