' Tests the GALAXY data manager against cGalaxyStandIn, a local net.tcp host whose Store tables
' are filled in code. The tests cover the setup form, a full sync with an id prefix, the occupancy
' sync, pushing program users up when master, sending activities, and the connected status.
' StartStandIn fills one loop with an area, two readers, an access group on a schedule and two
' cardholders, then starts listening. Each test uses its own port above PORT, and most stop the
' host in Finally. Results are checked by querying the program database through Rows or by reading
' the host's Store tables.
Imports DataManagerBase
Imports GalaxyStandIn
Imports Ralvaria.Models
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

Public Class GalaxyDataManagerTests

    Private Const PORT As Integer = 21900

    ' Loop 1 with area 1, readers 101/102 and access group 5 (reader 101 on schedule 1, 08:00-17:00); Ada (card 11, photo,
    ' in group 5, last seen in area 1) and Alan (card 12, disabled).
    Private Shared Function StartStandIn(iPort As Integer) As cGalaxyStandIn
        Dim host As New cGalaxyStandIn
        ' dtMod, one day before now, is the modification time of every seeded row.
        Dim t = host.Store.Tables, dtMod = Date.Now.AddDays(-1)
        t("CARDHOLDERS").Rows.Add(1, "C1", "Ada", "Lovelace", "", "", "", "", "", "", "", "ada@example.org", False, dtMod, Jpeg(), dtMod)
        t("CARDHOLDERS").Rows.Add(2, "C2", "Alan", "Turing", "", "", "", "", "", "", "", "", False, dtMod, Nothing, Nothing)
        t("CARDS").Rows.Add(11, 1, "1001", 12, "", False, Nothing, Nothing, "", dtMod)
        ' Rows.Add fills columns by position. The True in this card row is the disabled flag,
        ' which the sync stores as "Disabled" in badges.invalid.
        t("CARDS").Rows.Add(12, 2, "1002", 12, "", True, Nothing, Nothing, "", dtMod)
        t("ACCESS_GROUPS").Rows.Add(5, 1, "Staff", "Main")
        t("AREAS").Rows.Add(1, 1, "Lobby", "Main")
        ' Twelve bytes per day: indexes 4 to 7 are 255, index 8 is 240 and the rest are 0. The
        ' same array is used for all seven days, which is why the interval check expects monday
        ' and sunday both true.
        Dim day = Enumerable.Range(0, 12).Select(Function(i) CByte(If(i >= 4 AndAlso i < 8, 255, If(i = 8, 240, 0)))).ToArray()
        t("SCHEDULES").Rows.Add(1, 1, "Office hours", day, day, day, day, day, day, day)
        t("READERS").Rows.Add(101, "Front", 1)
        t("READERS").Rows.Add(102, "Back", 1)
        ' Group 5 on loop 1 gets reader 101 on schedule 1; reader 102 is linked to no group.
        t("ACCESS_GROUP_READERS").Rows.Add(5, 1, 101, 1)
        t("ACCESS_GROUP_AREAS").Rows.Add(5, 1, 1, 1)
        t("CARDHOLDER_ACCESS_GROUPS").Rows.Add(1, 5, 1, dtMod)
        t("CARDHOLDER_ACCESS_GROUPS").Rows.Add(2, 5, 1, dtMod)
        ' Cardholder 1 was last seen an hour ago in area 1 of loop 1, which OccupancySync turns
        ' into a current zone.
        t("LAST_ACCESS").Rows.Add(1, Date.Now.AddHours(-1), 1, 1)
        host.Start(iPort)
        Return host
    End Function

    Private Shared Function Settings(iPort As Integer) As Hashtable
        Return New Hashtable From {{"service_endpoint", "net.tcp://localhost:" & iPort & "/galaxy_api"}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.GALAXY)), IDataManager)
        Dim guid As Guid
        StartDataManager(DATAMANAGER_TYPE.GALAXY, New Hashtable, guid)
        dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"service_endpoint", "old"}}, modDatabase.GlobalDb())
        ' The values typed into txtServiceLocation and txtUsername must come back as
        ' service_endpoint and server_username, replacing "old".
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtServiceLocation", "net.tcp://localhost:" & PORT & "/galaxy_api"}, {"txtUsername", "svc"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        Assert.Equal("net.tcp://localhost:" & PORT & "/galaxy_api", ht("service_endpoint"))
        Assert.Equal("svc", ht("server_username"))
    End Sub

    ' With an id prefix, as a second data manager has: the links and the occupancy find the stored rows by the
    ' prefixed ids.
    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndReadersIntoTheProgramDatabase()
        Dim host = StartStandIn(PORT + 1)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 1)
            ht("id_prefix") = "GX"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.GALAXY, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' With the prefix "GX", every external id is "GX_" plus the host's id, so cardholder 1
            ' is stored as GX_1.
            Assert.Equal("Ada Lovelace;Alan Turing", String.Join(";", Rows("SELECT first_name || ' ' || last_name FROM users WHERE external_id IN ('GX_1','GX_2') ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) r(0))))
            Dim dtBadges = Rows("SELECT b.badge_no, b.invalid, b.external_id FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no")
            ' A badge id joins the card id and the cardholder id: card 11 of holder 1 becomes
            ' GX_11_1. The first card's invalid value is empty, hence the double space.
            Assert.Equal("1001  GX_11_1;1002 Disabled GX_12_2", String.Join(";", dtBadges.Rows.Cast(Of DataRow)().Select(Function(r) r("badge_no") & " " & r("invalid").ToString() & " " & r("external_id"))))
            Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.picture_id = p.id WHERE u.external_id = 'GX_1'").Rows.Count)
            Assert.Equal(2, Rows("SELECT id FROM readers WHERE external_id IN ('GX_101','GX_102')").Rows.Count)
            ' Groups, zones and timezones are keyed by id and loop, as in "GX_5:1". Group Staff on
            ' Main is named "Staff : Main" and area Lobby becomes zone "Main : Lobby".
            Assert.Equal("Staff : Main", Rows("SELECT name FROM groups WHERE external_id = 'GX_5:1'").Rows(0)(0))
            ' Both cardholders are linked to group 5, including the holder of the disabled card.
            Assert.Equal(2, Rows("SELECT gu.id FROM groups_users gu JOIN groups g ON g.id = gu.group_id JOIN users u ON u.id = gu.user_id WHERE g.external_id = 'GX_5:1'").Rows.Count)
            Assert.Equal("Office hours", Rows("SELECT t.name FROM groups_readers gr JOIN readers r ON r.id = gr.reader_id JOIN groups g ON g.id = gr.group_id JOIN timezones t ON t.id = gr.timezone_id WHERE r.external_id = 'GX_101'").Rows(0)(0))
            Assert.Equal("Main : Lobby", Rows("SELECT z.name FROM groups_zones gz JOIN zones z ON z.id = gz.zone_id JOIN groups g ON g.id = gz.group_id WHERE g.external_id = 'GX_5:1'").Rows(0)(0))
            ' Schedule 1's day mask (quarter hours 08:00-17:00) is one interval on every weekday.
            Assert.Equal("GX_00000000FFFFFFFFF0000000:1:1:1 True True", String.Join(";", Rows("SELECT i.external_id, i.monday, i.sunday FROM timezone_intervals i JOIN timezones t ON t.id = i.timezone_id WHERE t.external_id = 'GX_1:1'").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
            ' OccupancySync reads LAST_ACCESS and puts GX_1 in the zone made from area 1.
            Assert.True(edm.RunSyncNow(guid, SyncType.OccupancySync))
            Assert.Equal("Main : Lobby", Rows("SELECT z.name FROM user_occupancy o JOIN users u ON u.id = o.id JOIN zones z ON z.id = o.current_zone_id WHERE u.external_id = 'GX_1'").Rows(0)(0))
        Finally
            host.Stop()
        End Try
    End Sub

    ' As master the program pushes its own people up before it syncs: a person entered on the program's side becomes a
    ' Galaxy cardholder (by the common id, the user's id) with her card.
    <Fact>
    Public Sub FullSyncAsMasterPushesTheProgramsUsersAndBadgesToGalaxy()
        Dim host = StartStandIn(PORT + 5)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 5)
            ' The string "12" in fc_to_send matches the facility code of the badge inserted below.
            ht("is_master") = True : ht("fc_to_send") = "12"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.GALAXY, ht, guid)
            ' The user is inserted without an external id; last_insert_rowid returns its id, which
            ' must come back as the new cardholder's COMMON_ID.
            Dim iUser = Rows("INSERT INTO users (first_name, last_name) VALUES ('Grace', 'Hopper'); SELECT last_insert_rowid()").Rows(0)(0)
            Rows("INSERT INTO badges (user_id, badge_no, facility_code) VALUES (" & iUser & ", '2001', 12); SELECT 1")
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim holder = host.Store.Tables("CARDHOLDERS").Select("COMMON_ID = '" & iUser & "'").Single()
            Assert.Equal("Grace Hopper", holder("FIRST_NAME") & " " & holder("LAST_NAME"))
            ' The pushed card is found by the new cardholder's EMPLOYEE_ID and must carry badge
            ' number 2001 as ID_CODE_26W and facility code 12.
            Assert.Equal("2001 12", String.Join(";", host.Store.Tables("CARDS").Select("EMPLOYEE_ID = " & holder("EMPLOYEE_ID")).Select(Function(r) r("ID_CODE_26W") & " " & r("FACILITY_CODE"))))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AddActivityReachesTheStandIn()
        Dim host = StartStandIn(PORT + 2)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 2)
            ht("id_prefix") = "GX"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.GALAXY, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim db = modDatabase.GlobalDb()
            ' A door into zone GX_1:1, with reader GX_101 as its entry reader, and activity 77 for
            ' GX_1 through that door are written straight to the database.
            db.ExecuteNonQuery("INSERT INTO doors (name, zone_1_id, zone_2_id, external_entry_reader_id) SELECT 'Front', 0, z.id, r.id FROM zones z, readers r WHERE z.external_id = 'GX_1:1' AND r.external_id = 'GX_101'")
            db.ExecuteNonQuery("INSERT INTO badge_activities (id, user_id, badge_id, door_id, zone_start_id, zone_end_id, entry_granted, timestamp) " &
                               "SELECT 77, u.id, b.id, d.id, 0, d.zone_2_id, 1, '2024-05-01 10:00:00' FROM users u JOIN badges b ON b.user_id = u.id, doors d WHERE u.external_id = 'GX_1' AND d.name = 'Front'")
            Dim sErr As String = ""
            ' Only the id is passed, yet the host receives employee 1, card 11, reader 101 and
            ' sequence 77. The data manager therefore reads row 77, strips the GX prefix and uses
            ' the activity id as the sequence number.
            Assert.Equal(ACTIVITY_RESULT.RESULT_SUCCESS, edm.GetInternalDM(guid).AddActivity(New BadgeActivityData With {.id = 77}, Nothing, sErr))
            Dim sent = host.Store.Tables("ACTIVITIES").Rows(0)
            Assert.Equal("1 11 101 77", String.Join(" ", {"EMPLOYEE_ID", "CARD_ID", "READER_ID", "SEQUENCE_NUMBER"}.Select(Function(k) sent(k))))
            ' The same activity again is refused by the host.
            Assert.NotEqual(ACTIVITY_RESULT.RESULT_SUCCESS, edm.GetInternalDM(guid).AddActivity(New BadgeActivityData With {.id = 77}, Nothing, sErr))
            ' A denied activity goes with another transaction code than a granted one.
            db.ExecuteNonQuery("INSERT INTO badge_activities (id, user_id, badge_id, door_id, zone_start_id, zone_end_id, entry_granted, timestamp) SELECT 78, user_id, badge_id, door_id, 0, zone_end_id, 0, timestamp FROM badge_activities WHERE id = 77")
            ' Activity 78 is a copy of 77 with entry_granted set to 0.
            Assert.Equal(ACTIVITY_RESULT.RESULT_SUCCESS, edm.GetInternalDM(guid).AddActivity(New BadgeActivityData With {.id = 78}, Nothing, sErr))
            Assert.NotEqual(sent("TRANSACTION_CODE"), host.Store.Tables("ACTIVITIES").Rows(1)("TRANSACTION_CODE"))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDown()
        Dim host = StartStandIn(PORT + 3)
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.GALAXY, Settings(PORT + 3), guid)
        ' The same data manager is asked before and after the host stops, so the status must be
        ' checked on each call, not kept from startup.
        Assert.True(edm.GetConnectedStatus(guid, ""))
        host.Stop()
        Assert.False(edm.GetConnectedStatus(guid, ""))
    End Sub

End Class
