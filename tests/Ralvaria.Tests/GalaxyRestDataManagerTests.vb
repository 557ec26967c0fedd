' Runs the GALAXY_REST data manager against a cGalaxyRestStandIn server built from Seed, then
' checks the program database through Rows queries. Each test starts its own server on a port
' offset from PORT. It gets an engine and a guid from StartDataManager and passes that guid to
' every later RunSyncNow, GetInternalDM or GetConnectedStatus call. A full sync must run first,
' because activity and occupancy syncs link to the users, badges, readers, doors and zones it
' creates.
Imports DataManagerBase
Imports GalaxyRestStandIn
Imports Newtonsoft.Json.Linq
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

Public Class GalaxyRestDataManagerTests

    ''' <summary>
    ''' The tests use PORT to PORT + 4, and no server is ever started on PORT + 3.
    ''' </summary>
    Private Const PORT As Integer = 21210

    ' Cluster 1 with one area, doors 101/102 and access group 5 (door 101 on schedule 1); Ada (card 31, photo, in group 5)
    ' and Alan (card 32, disabled); the 26-bit card format reads the badge number from CardParts.
    Private Shared Function Seed() As JObject
        ' The card template is filled with String.Replace, not String.Format, because the JSON's
        ' own braces would be taken as format items. For Ada, 31, 1001 and false give CardID 31
        ' and CardParts 12:1001, which the sync reads back as badge 1001 with facility code 12.
        ' Every card carries group 5, so both people join that group.
        Dim sCard = "{""CardID"":""{0}"",""Description"":""{1}"",""DataFormat"":""26"",""CardParts"":""12:{1}"",""Disabled"":{2},""Activation"":{""ActivationDate"":""""}," &
                    """Expiration"":{""ExpireDateTime"":"""",""Mode"":{""Mode"":0}},""AccessProfile"":{""ID"":3},""LoopsClusters"":[{""AccessGroup1"":{""GroupNumber"":5,""LoopID"":1}}]}"
        Return JObject.Parse("{""users"":[{""UserName"":""admin"",""Password"":""pw"",""UserID"":1,""CustomerID"":1}],
            ""clusters"":[{""ClusterId"":""1"",""ClusterName"":""Main""}], ""customers"":[],
            ""card_formats"":[{""FormatID"":""26"",""Description"":""Wiegand 26"",""UseFullCardCode"":false}],
            ""areas"":[{""LoopClusterID"":""1"",""AreaNumber"":1,""Name"":""Lobby"",""Notes"":""""}],
            ""access_groups"":[{""LoopClusterID"":""1"",""GroupNumber"":5,""Name"":""Staff"",""CrisisGroupNumber"":0,""Members"":[{""DoorId"":101,""ScheduleNumber"":1}]}],
            ""doors"":[{""DoorId"":101,""Name"":""Front"",""LoopClusterID"":""1""},{""DoorId"":102,""Name"":""Back"",""LoopClusterID"":""1""}],
            ""schedules"":[{""LoopClusterID"":""1"",""ScheduleNumber"":1,""Name"":""Always""}], ""special_dates"":[], ""activities"":[],
            ""people"":[{""PersonID"":""7"",""FirstName"":""Ada"",""LastName"":""Lovelace"",""Inactive"":false,""SmallPhoto"":""" & Convert.ToBase64String(Jpeg()) & """,""Cards"":[" & sCard.Replace("{0}", "31").Replace("{1}", "1001").Replace("{2}", "false") & "]},
                        {""PersonID"":""8"",""FirstName"":""Alan"",""LastName"":""Turing"",""Inactive"":false,""Cards"":[" & sCard.Replace("{0}", "32").Replace("{1}", "1002").Replace("{2}", "true") & "]}]}")
    End Function

    Private Shared Function Settings(iPort As Integer) As Hashtable
        ' A new Hashtable is built on each call, so a test can add id_prefix or other keys without
        ' affecting another test's settings.
        Return New Hashtable From {{"server_ip", "localhost"}, {"server_port", CStr(iPort)}, {"use_ssl", False}, {"user_name", "admin"}, {"password", "pw"},
                                   {"create_doors", True}, {"download_pictures", True}, {"api_query_size", 1}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.GALAXY_REST)), IDataManager)
        Dim guid As Guid
        StartDataManager(DATAMANAGER_TYPE.GALAXY_REST, New Hashtable, guid)
        ' server_ip starts as old, so the assert below shows that the form's value replaced it.
        dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"server_ip", "old"}}, modDatabase.GlobalDb())
        ' Each dictionary key names a form control that is filled before btnOK is pressed.
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtServerIP", "localhost"}, {"txtServerPort", CStr(PORT)}, {"txtUserName", "admin"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        Assert.Equal("localhost", ht("server_ip"))
        Assert.Equal(CStr(PORT), ht("server_port"))
        Assert.Equal("admin", ht("user_name"))
    End Sub

    ' With an id prefix the stored ids carry it, and the links are found through them.
    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndReadersIntoTheProgramDatabase()
        Dim host As New cGalaxyRestStandIn(Seed())
        host.Start(PORT)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT)
            ' With prefix GX, host ids are stored as GX_ plus the id: person 7 becomes GX_7, door
            ' 101 becomes reader GX_101 and door GX_1:101, and cluster 1 group 5 becomes GX_1:5.
            ht("id_prefix") = "GX"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.GALAXY_REST, ht, guid)
            ' The special date is added to the running server's store before the first sync, so it
            ' is the one prefixed holiday counted at the end.
            CType(host.Store("special_dates"), JArray).Add(JObject.Parse("{""LoopClusterID"":""1"",""DayTypeNumber"":1,""DayTypeName"":""Holiday"",""Title"":""New Year"",""CalendarDate"":""2025-01-01T00:00:00""}"))
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal("Ada Lovelace;Alan Turing", String.Join(";", Rows("SELECT first_name || ' ' || last_name FROM users WHERE external_id IN ('GX_7','GX_8') ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) r(0))))
            Dim dtBadges = Rows("SELECT b.badge_no, b.facility_code, b.invalid, u.external_id FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no")
            ' Ada's enabled card has an empty invalid value, which is why the expected string has
            ' two spaces. Alan's card had Disabled true and reads BADGE DISABLED.
            Assert.Equal("1001 12  GX_7;1002 12 BADGE DISABLED GX_8", String.Join(";", dtBadges.Rows.Cast(Of DataRow)().Select(Function(r) r("badge_no") & " " & r("facility_code") & " " & r("invalid").ToString() & " " & r("external_id"))))
            Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.id = p.user_id WHERE u.external_id = 'GX_7'").Rows.Count)
            Assert.Equal(2, Rows("SELECT id FROM readers WHERE external_id IN ('GX_101','GX_102')").Rows.Count)
            ' The name joins the cluster name and the group name: Main and Staff give Main:Staff.
            Assert.Equal("Main:Staff", Rows("SELECT name FROM groups WHERE external_id = 'GX_1:5'").Rows(0)(0))
            Assert.Equal(2, Rows("SELECT gu.id FROM groups_users gu JOIN groups g ON g.id = gu.group_id WHERE g.external_id = 'GX_1:5'").Rows.Count)
            ' Only door 101 is a group 5 member in the seed, so door 102 gets a reader but no
            ' group link.
            Assert.Equal(1, Rows("SELECT gr.id FROM groups_readers gr JOIN readers r ON r.id = gr.reader_id JOIN groups g ON g.id = gr.group_id WHERE r.external_id = 'GX_101' AND g.external_id = 'GX_1:5'").Rows.Count)
            ' A cluster list that fails after the sign-on fails the sync and removes none of the cluster's groups, zones or schedules.
            host.Failing.Add("/api/cluster/get")
            Assert.False(edm.RunSyncNow(guid, SyncType.FullSync))
            ' So does an area, schedule or special-dates list that fails for the cluster.
            For Each sRoute In {"/api/area/getlist", "/api/schedules/listwithdetails", "/api/schedules/specialdates"}
                ' The list is cleared first so that exactly one route fails on each pass, which
                ' shows that this route alone stops the sync.
                host.Failing.Clear() : host.Failing.Add(sRoute)
                Assert.False(edm.RunSyncNow(guid, SyncType.FullSync), sRoute)
            Next
            ' Each table still has exactly one live prefixed row from the first sync: the group,
            ' the Lobby area, the Always schedule and the special date. None of the failed lists
            ' marked any of them deleted.
            Assert.Equal("1 1 1 1", String.Join(" ", {"groups", "zones", "timezones", "holidays"}.Select(Function(t) Rows("SELECT id FROM " & t & " WHERE external_id LIKE 'GX_%' AND deleted_at IS NULL").Rows.Count)))
        Finally
            host.Stop()
        End Try
    End Sub

    ' With an id prefix: the ids posted are the host's, and the activity pulled back finds its user, badge, reader and door.
    <Fact>
    Public Sub AddActivityReachesTheStandInAndComesBackWithItsLinks()
        Dim host As New cGalaxyRestStandIn(Seed())
        host.Start(PORT + 1)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 1)
            ht("id_prefix") = "GX" : ht("sync_dm_activities") = True
            Dim edm = StartDataManager(DATAMANAGER_TYPE.GALAXY_REST, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' The door's zones are set here, as the program's door setup does (the sync leaves them alone).
            Assert.Equal(1, modDatabase.ExecuteNonQuery("UPDATE doors SET zone_1_id = 1, zone_2_id = 2 WHERE external_id = 'GX_1:101'", ""))
            ' This cross joins the door with Ada's user and badge; she has one badge, so row 0 is
            ' the only row.
            Dim dr = Rows("SELECT d.id AS door_id, u.id AS user_id, b.id AS badge_id FROM doors d, users u JOIN badges b ON b.user_id = u.id WHERE d.external_id = 'GX_1:101' AND u.external_id = 'GX_7'").Rows(0)
            Dim act As New BadgeActivityData With {.id = 55, .door_id = dr("door_id"), .user_id = dr("user_id"), .badge_id = dr("badge_id"), .zone_start_id = 1, .zone_end_id = 2,
                                                   .entry_granted = True, .timestamp = Date.UtcNow}
            Dim sErr As String = ""
            Assert.Equal(ACTIVITY_RESULT.ACK, edm.GetInternalDM(guid).AddActivity(act, Nothing, sErr))
            Dim posted = host.Store("activities").Single()
            ' The posted ids are the server's own, without the prefix: door 101, person 7 and
            ' CardID 31, not badge number 1001.
            Assert.Equal("101 7 31 AccessGranted", String.Join(" ", {"DoorId", "PersonId", "CardId", "ActivityTypeCode"}.Select(Function(k) CStr(posted(k)))))
            ' The same activity again is refused by the host as a duplicate, and not kept twice.
            Assert.NotEqual(ACTIVITY_RESULT.ACK, edm.GetInternalDM(guid).AddActivity(act, Nothing, sErr))
            ' The same act object is sent a second time, and the server's refusal text comes back
            ' in sErr.
            Assert.Equal("Duplicate event", sErr)
            Assert.Single(host.Store("activities"))
            Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
            ' After the pull the prefix is put back on, so the activity finds GX_7, badge 1001,
            ' reader GX_101 and door GX_1:101.
            Assert.Equal("GX_7 1001 GX_101 GX_1:101", String.Join(" ", Rows("SELECT u.external_id, b.badge_no, r.external_id, d.external_id FROM badge_activities a JOIN users u ON u.id = a.user_id " &
                "JOIN badges b ON b.id = a.badge_id JOIN readers r ON r.id = a.reader_id JOIN doors d ON d.id = a.door_id").Rows(0).ItemArray))
        Finally
            host.Stop()
        End Try
    End Sub

    ' With an id prefix: the person the host counts in an area is put in that area's zone, seen at its reader.
    <Fact>
    Public Sub OccupancySyncPutsEachPersonInTheZoneOfTheirArea()
        Dim oSeed = Seed()
        ' Alan, person 8, is counted in area 1 as seen at reader 102; area 1 of cluster 1 becomes
        ' zone GX_1:1.
        oSeed("areas")(0)("People") = JArray.Parse("[{""PersonID"":""8"",""ReaderID"":102,""LastAccessTime"":""2024-05-01T08:00:00""}]")
        Dim host As New cGalaxyRestStandIn(oSeed)
        host.Start(PORT + 4)
        Dim guid As Guid
        Dim ht = Settings(PORT + 4)
        ht("id_prefix") = "GX" : ht("pull_data_manager_occupancy") = True
        Dim edm = StartDataManager(DATAMANAGER_TYPE.GALAXY_REST, ht, guid)
        ' The result is captured before host.Stop, so the server stops before any assert can
        ' throw. AndAlso skips the occupancy sync if the full sync fails.
        Dim bSynced = edm.RunSyncNow(guid, SyncType.FullSync) AndAlso edm.RunSyncNow(guid, SyncType.OccupancySync)
        host.Stop()
        Assert.True(bSynced)
        Assert.Equal("GX_8 GX_1:1 GX_102", String.Join(" ", Rows("SELECT u.external_id, z.external_id, r.external_id FROM user_occupancy o JOIN users u ON u.id = o.id " &
            "JOIN zones z ON z.id = o.current_zone_id JOIN readers r ON r.id = o.last_seen_reader_id").Rows(0).ItemArray))
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDownOrRefusesTheLogin()
        Dim host As New cGalaxyRestStandIn(Seed())
        host.Start(PORT + 2)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.GALAXY_REST, Settings(PORT + 2), guid)
            Assert.True(edm.GetConnectedStatus(guid, ""))
            host.Store("users")(0)("Password") = "changed"
            ' The stored password has changed, so the next sign-on is refused and the status turns
            ' false.
            Assert.False(edm.GetConnectedStatus(guid, ""))
        Finally
            host.Stop()
        End Try
        Dim g2 As Guid
        ' Nothing listens on PORT + 3, so a host that is down reads false.
        Assert.False(StartDataManager(DATAMANAGER_TYPE.GALAXY_REST, Settings(PORT + 3), g2).GetConnectedStatus(g2, ""))
    End Sub

End Class
