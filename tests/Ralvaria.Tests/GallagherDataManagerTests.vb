' Runs the GALLAGHER data manager against a cGallagherHost server, which StartHost builds from
' GallagherSeed.json, and checks the program database through Rows queries. The server uses a
' self-signed certificate, so the constructor trusts it and Dispose removes that trust. xUnit
' creates and disposes one class instance per test, so this happens around every test. Each test
' uses its own port offset from PORT, and each sync kind relies on an earlier full sync for the
' users, doors and zones it links to.
Imports DataManagerBase
Imports GallagherStandIn
Imports Newtonsoft.Json.Linq
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

Public Class GallagherDataManagerTests
    Implements IDisposable

    Private Const PORT As Integer = 21110

    ' The machine trusts the stand-in's self-signed certificate (made out to localhost), as a site trusts its server's.
    Public Sub New()
        TrustStandInCert()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        UntrustStandInCert()
    End Sub

    ' The stand-in's seed: Ada (photo, card 1001, group Staff) and Alan (disabled card 1002); door Front from Outside into Plant.
    Private Shared Function StartHost(iPort As Integer) As cGallagherHost
        ' The seed is read from the test's output directory, so GallagherSeed.json must be copied
        ' there with the build.
        Dim host As New cGallagherHost(JObject.Parse(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GallagherSeed.json"))))
        host.Start(iPort)
        Return host
    End Function

    ''' <summary>
    ''' The default key signs on; the status test passes GGL-API-KEY 2 to see a key refused.
    ''' </summary>
    Private Shared Function Settings(iPort As Integer, Optional sKey As String = "GGL-API-KEY 1111") As Hashtable
        Return New Hashtable From {{"hostname", "localhost"}, {"port", iPort}, {"apiKey", sKey}, {"paginationSize", 1}, {"photoFieldName", "Photo"}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.GALLAGHER)), IDataManager)
        Dim guid As Guid
        ' The engine started with an empty Hashtable is used only for the guid, which is handed to
        ' the bare plug-in as dm_guid.
        StartDataManager(DATAMANAGER_TYPE.GALLAGHER, New Hashtable, guid)
        dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"hostname", "old.example"}}, modDatabase.GlobalDb())
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtHostname", "127.0.0.1"}, {"txtPort", CStr(PORT)}, {"txtAPIKey", "k-9"}, {"txtPhotoFieldName", "Photo"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        ' The port typed into the form comes back as text, so it is compared with CStr(PORT).
        Assert.Equal({"127.0.0.1", CStr(PORT), "k-9", "Photo"}, {ht("hostname"), ht("port"), ht("apiKey"), ht("photoFieldName")})
    End Sub

    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndDoorsAndAnActivityGoesBack()
        Dim host = StartHost(PORT + 1)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.GALLAGHER, Settings(PORT + 1), guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal({"Ada Lovelace", "Alan Turing"}, Rows("SELECT first_name || ' ' || last_name AS n FROM users WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("n"))))
            ' Ada's active card leaves invalid empty, which gives the trailing space. Alan's
            ' disabled card reads Disabled (manually).
            Assert.Equal("1001 101 ;1002 102 Disabled (manually)", String.Join(";", Rows("SELECT b.badge_no, u.external_id, b.invalid FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no").Rows.Cast(Of DataRow).Select(Function(r) r("badge_no") & " " & r("external_id") & " " & r("invalid"))))
            ' The picture is found through users.picture_id, so the user row must point at it.
            Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.picture_id = p.id WHERE u.external_id = '101' AND p.picture_size = 70").Rows.Count)
            Assert.Equal(1, Rows("SELECT gu.id FROM groups_users gu JOIN groups g ON g.id = gu.group_id JOIN users u ON u.id = gu.user_id WHERE g.name = 'Staff' AND u.external_id = '101'").Rows.Count)
            Assert.Equal(1, Rows("SELECT gz.id FROM groups_zones gz JOIN zones z ON z.id = gz.zone_id WHERE z.name = 'Plant'").Rows.Count)
            ' Front's zone_1 must be Outside and its zone_2 must be Plant, or Rows(0) throws. This
            ' row supplies the activity's start and end zones.
            Dim dr = Rows("SELECT d.id AS door_id, d.zone_1_id, d.zone_2_id, u.id AS user_id FROM doors d JOIN zones z1 ON z1.id = d.zone_1_id JOIN zones z2 ON z2.id = d.zone_2_id, users u " &
                          "WHERE d.name = 'Front' AND z1.name = 'Outside' AND z2.name = 'Plant' AND u.external_id = '101'").Rows(0)

            ' Ada passes the Front door into the Plant: the event and her new location reach the stand-in.
            Dim ba As New BadgeActivityData With {.door_id = dr("door_id"), .user_id = dr("user_id"), .badge_no = "1001", .zone_start_id = dr("zone_1_id"), .zone_end_id = dr("zone_2_id"), .entry_granted = True, .timestamp = Now}
            Dim sErr As String = ""
            ' The activity names the badge by badge_no alone, and RESULT_OK is the result this
            ' plug-in returns on success.
            Assert.Equal(ACTIVITY_RESULT.RESULT_OK, edm.GetInternalDM(guid).AddActivity(ba, Nothing, sErr))
            Dim jEvent = CType(Assert.Single(host.Store("events")), JObject)
            Assert.EndsWith("/api/cardholders/101", CStr(jEvent("cardholder")("href")))
            Assert.EndsWith("/api/doors/401", CStr(jEvent("source")("href")))
            ' Door 401 is the seed's Front and zone 302 is its Plant, the zone the occupancy test
            ' below also puts a cardholder in. The cardholder's location moving there shows that
            ' the entry was applied to the cardholder as well.
            Assert.EndsWith("/api/access_zones/302", CStr(host.Store("cardholders")(0)("location")("href")))

            ' Staff loses its access to the Plant: the next full sync removes that group zone.
            host.Store("access_groups")(0)("access") = New JArray
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' Only the seed's group zone came from the server with an external_id, so emptying the
            ' group's access leaves no live one.
            Assert.Equal(0, Rows("SELECT id FROM groups_zones WHERE deleted_at IS NULL AND external_id IS NOT NULL").Rows.Count)
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDownOrRefusesTheKey()
        Dim host = StartHost(PORT + 2)
        Try
            Dim guid As Guid
            Assert.True(StartDataManager(DATAMANAGER_TYPE.GALLAGHER, Settings(PORT + 2), guid).GetConnectedStatus(guid, ""))
            ' The same running server accepts the default key and refuses GGL-API-KEY 2.
            Assert.False(StartDataManager(DATAMANAGER_TYPE.GALLAGHER, Settings(PORT + 2, "GGL-API-KEY 2"), guid).GetConnectedStatus(guid, ""))
        Finally
            host.Stop()
        End Try
        Dim g2 As Guid
        ' No server runs on PORT + 3, so a host that is down reads false.
        Assert.False(StartDataManager(DATAMANAGER_TYPE.GALLAGHER, Settings(PORT + 3), g2).GetConnectedStatus(g2, ""))
    End Sub

    ' The activity pull reads the cardholder change feed from where it stopped: a cardholder added since comes with its
    ' card, a renamed one takes the new name; the occupancy feed puts a cardholder whose entry event it reads into the
    ' event's zone.
    <Fact>
    Public Sub ChangeAndOccupancyFeedsBringNewCardholdersAndTheirZones()
        Dim host = StartHost(PORT + 5)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.GALLAGHER, Settings(PORT + 5), guid)
            ' Running each sync once first leaves the change feed and the occupancy reads at their
            ' current end, so only what is added below is new to the later pulls.
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
            Assert.True(edm.RunSyncNow(guid, SyncType.OccupancySync))
            ' The store is locked while it is edited because the running server reads it to serve
            ' requests.
            SyncLock host.Store
                ' {base} becomes the server's own base URL for this port, which is the form its
                ' other hrefs take.
                CType(host.Store("cardholder_changes"), JArray).Add(JObject.Parse("{'type': 'add', 'item': {'href': '{base}/cardholders/103'}, 'newValues': {'firstName': 'Grace', 'lastName': 'Hopper', " &
                                                                                  "'cards': [{'href': '{base}/cardholders/103/cards/c3', 'number': '1003', 'status': {'type': 'active'}}]}}".Replace("{base}", "https://localhost:" & (PORT + 5) & "/api")))
                ' The update carries only firstName, so the last name stays Lovelace.
                CType(host.Store("cardholder_changes"), JArray).Add(JObject.Parse("{'type': 'update', 'item': {'href': 'https://localhost:" & (PORT + 5) & "/api/cardholders/101'}, 'newValues': {'firstName': 'Augusta'}}"))
                CType(host.Store("events"), JArray).Add(JObject.Parse("{'type': {'id': '20001'}, 'time': '2026-03-02T08:00:00', 'cardholder': {'id': '102'}, 'entryAccessZone': {'id': '302'}}"))
            End SyncLock
            Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
            Assert.Equal("1003 Grace Hopper", CStr(Rows("SELECT b.badge_no || ' ' || u.first_name || ' ' || u.last_name FROM badges b JOIN users u ON u.id = b.user_id WHERE u.external_id = '103'").Rows(0)(0)))
            Assert.Equal("Augusta Lovelace", CStr(Rows("SELECT first_name || ' ' || last_name FROM users WHERE external_id = '101'").Rows(0)(0)))
            Assert.True(edm.RunSyncNow(guid, SyncType.OccupancySync))
            ' The entry event put cardholder 102 into zone 302, which is Plant.
            Assert.Equal("Plant", CStr(Rows("SELECT z.name FROM user_occupancy o JOIN users u ON u.id = o.id JOIN zones z ON z.id = o.current_zone_id WHERE u.external_id = '102'").Rows(0)(0)))
        Finally
            host.Stop()
        End Try
    End Sub

End Class
