' Tests the RS2 REST data manager against a local cRS2RestHost built from RS2RestSeed.json, going
' through StartDataManager and, for a given guid, its GetInternalDM. Each test starts its own host
' on its own port and stops it in Finally, so no two hosts share a listener. The tests cover
' saving the settings form, a full sync into the program tables, an activity sent back as an
' event, status reports, messages pushed through the hub, and the message pull with occupancy.
' During a test, host.Store is edited to change what the host accepts or returns, for example its
' public key, an account password, its messages or its cards.
Imports DataManagerBase
Imports Newtonsoft.Json.Linq
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports RS2RestStandIn
Imports XPressEntryServicesHost
Imports Xunit

Public Class RS2RestDataManagerTests

    ''' <summary>
    ''' The tests add offsets 1, 2, 4 and 6 to this base; the hub theory uses 23000 and 23002 and
    ''' puts each hub on the port one above, so every listener gets a port of its own.
    ''' </summary>
    Private Const PORT As Integer = 21120

    ' The stand-in's seed: Ada (photo, card 1001, access level Staff) and Alan (inactive, card 1002 with Staff); readers Front and Back.
    Private Shared Function StartHost(iPort As Integer) As cRS2RestHost
        ' The seed is read from the test output directory, so RS2RestSeed.json has to be copied
        ' there.
        Dim host As New cRS2RestHost(JObject.Parse(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RS2RestSeed.json"))))
        host.Start(iPort)
        Return host
    End Function

    ''' <summary>
    ''' The key pk-1 and the account api/secret are what the seeded host accepts. A test that
    ''' changes host.Store("public_key") or an account password therefore makes these same settings
    ''' fail. pagesize 1 makes the lists come back one record per page.
    ''' </summary>
    Private Shared Function Settings(iPort As Integer) As Hashtable
        Return New Hashtable From {{"serverip", "127.0.0.1"}, {"port", CStr(iPort)}, {"api_token", "pk-1"}, {"username", "api"}, {"password", "secret"},
                                   {"enable_data_protect", False}, {"validate_ssl", False}, {"pagesize", 1}, {"timezoneinfo", "UTC"}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        ' dm is a fresh instance made from the plugin type. StartDataManager is called only to get
        ' a registered guid, which is passed to SetSettings as dm_guid.
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.RS2_REST)), IDataManager)
        Dim guid As Guid
        StartDataManager(DATAMANAGER_TYPE.RS2_REST, New Hashtable, guid)
        dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"serverip", "old.example"}, {"enable_data_protect", False}, {"pagesize", 20}, {"timezoneinfo", "UTC"}}, modDatabase.GlobalDb())
        ' The form fields are set by control name and then btnOK is clicked. pagesize 20 and
        ' timezoneinfo, which were given only through SetSettings, must survive the save, while
        ' the earlier serverip is replaced.
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtServerIP", "127.0.0.1"}, {"txtAPIPort", CStr(PORT)}, {"txtAPIToken", "pk-9"}, {"txtUsername", "api"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        Assert.Equal({"127.0.0.1", CStr(PORT), "pk-9", "api", "20", "UTC"}, {ht("serverip"), ht("port"), ht("api_token"), ht("username"), CStr(ht("pagesize")), ht("timezoneinfo")})
    End Sub

    ' Once without and once with an id prefix (stored ids carry it; the API paths and the sent event do not).
    <Theory>
    <InlineData("", 1)>
    <InlineData("RR_", 4)>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndReadersAndAnActivityGoesBack(p As String, iPort As Integer)
        Dim host = StartHost(PORT + iPort)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + iPort)
            ' id_prefix is given without its underscore, and the stored ids gain prefix plus "_".
            ' For example, "RR" turns cardholder H1 into RR_H1.
            If p <> "" Then ht("id_prefix") = p.TrimEnd("_"c)
            Dim edm = StartDataManager(DATAMANAGER_TYPE.RS2_REST, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' The rows are ordered by external_id, so H1 comes first. The second user has no
            ' company, so IFNULL leaves a trailing space.
            Assert.Equal({"Ada Lovelace Acme", "Alan Turing "}, Rows("SELECT u.first_name || ' ' || u.last_name || ' ' || IFNULL(c.name, '') AS n FROM users u LEFT JOIN companies c ON c.id = u.company_id WHERE u.external_id IS NOT NULL ORDER BY u.external_id").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("n"))))
            ' Each badge becomes "number owner-id invalid", and only the inactive cardholder's
            ' card 1002 is marked. With p = "RR_" the expected text is "1001 RR_H1 ;1002 RR_H2
            ' INACTIVE BADGE ".
            Assert.Equal(String.Format("1001 {0}H1 ;1002 {0}H2 INACTIVE BADGE ", p), String.Join(";", Rows("SELECT b.badge_no, u.external_id, IFNULL(b.invalid, '') AS invalid FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no").Rows.Cast(Of DataRow).Select(Function(r) r("badge_no") & " " & r("external_id") & " " & r("invalid"))))
            Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.picture_id = p.id WHERE u.external_id = '" & p & "H1' AND p.picture_size = 70").Rows.Count)
            ' Both cardholders, the inactive one included, must be members of the Staff group.
            Assert.Equal(String.Format("{0}H1;{0}H2", p), String.Join(";", Rows("SELECT u.external_id FROM groups_users gu JOIN groups g ON g.id = gu.group_id JOIN users u ON u.id = gu.user_id WHERE g.name = 'Staff' ORDER BY u.external_id").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0)))))
            ' The Front reader must be linked to Staff through a timezone named Always that has at
            ' least one interval row.
            Assert.Equal(1, Rows("SELECT gr.id FROM groups_readers gr JOIN readers r ON r.id = gr.reader_id JOIN groups g ON g.id = gr.group_id JOIN timezones t ON t.id = gr.timezone_id WHERE r.name = 'Front' AND g.name = 'Staff' AND t.name = 'Always' AND EXISTS (SELECT 1 FROM timezone_intervals i WHERE i.timezone_id = t.id)").Rows.Count)
            ' The door whose entry reader is R1 is cross-joined with user H1, so Rows(0) holds
            ' both ids for the activity below.
            Dim dr = Rows("SELECT d.id AS door_id, u.id AS user_id FROM doors d JOIN readers r ON r.id = d.external_entry_reader_id, users u WHERE r.external_id = '" & p & "R1' AND u.external_id = '" & p & "H1'").Rows(0)

            ' Ada is let in at the Front reader: the event reaches the stand-in.
            modDatabase.ExecuteNonQuery("UPDATE doors SET zone_2_id = 7 WHERE id = " & dr("door_id"), "")
            ' zone_end_id 7 matches the zone_2_id that was just written on this door.
            Dim ba As New BadgeActivityData With {.door_id = dr("door_id"), .user_id = dr("user_id"), .badge_no = "1001", .zone_end_id = 7, .entry_granted = True, .timestamp = Date.UtcNow}
            Dim sErr As String = ""
            Assert.Equal(ACTIVITY_RESULT.ACTIVITY_RESULT_SUCCESS, edm.GetInternalDM(guid).AddActivity(ba, Nothing, sErr))
            ' Assert.Single also proves that the activity produced exactly one event on the host.
            Dim jEvent = CType(Assert.Single(host.Store("events")), JObject)
            ' Even in the "RR_" run the event carries the unprefixed S1, H1 and K1, because the
            ' prefix exists only in the stored ids.
            Assert.Equal({"S1", "H1", "K1", "Front", "601"}, {CStr(jEvent("SiteId")), CStr(jEvent("CardholderId")), CStr(jEvent("CardId")), CStr(jEvent("EventLocation")), CStr(jEvent("EventType"))})
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDownOrRefusesTheKey()
        Dim host = StartHost(PORT + 2)
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.RS2_REST, Settings(PORT + 2), guid)
        Try
            ' With the seeded key pk-1 accepted, the status is connected.
            Assert.True(edm.GetConnectedStatus(guid, ""))
            ' The host now expects pk-2 while the data manager still sends pk-1, so the same check
            ' must report not connected.
            host.Store("public_key") = "pk-2"
            Assert.False(edm.GetConnectedStatus(guid, ""))
        Finally
            host.Stop()
        End Try
        ' After the host has stopped, the status check has to return False instead of throwing.
        Assert.False(edm.GetConnectedStatus(guid, ""))
    End Sub

    <Theory>
    <InlineData("", 23000)>
    <InlineData("RR_", 23002)>
    Public Sub AMessagePushedThroughTheHubBecomesABadgeActivity(p As String, iPort As Integer)
        Dim host = StartHost(iPort)
        ' The hub listens one port above the REST host, which is why the InlineData ports are two
        ' apart.
        host.StartHub(iPort + 1)
        Try
            Dim guid As Guid
            Dim ht = Settings(iPort)
            ' This test sets sync_dm_activities True so that a pushed message can become a badge
            ' activity.
            ht("sync_dm_activities") = True
            If p <> "" Then ht("id_prefix") = p.TrimEnd("_"c)
            Dim edm = StartDataManager(DATAMANAGER_TYPE.RS2_REST, ht, guid)
            ' The full sync runs first so that user H1, badge 1001 and reader R1 already exist for
            ' the pushed activity to join to.
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim dm = edm.GetInternalDM(guid)
            ' While the host refuses the data manager's password, its hub takes no subscriber and nothing is stored; once
            ' the password is taken again, the reconnected data manager gets the message.
            host.Store("accounts")("api") = "changed"
            dm.StartWatchingTables()
            ' The push runs on a task so the test can keep polling the database while PushMessage
            ' waits; tPush.Wait below joins it.
            Dim tPush = Task.Run(Sub() host.PushMessage(JObject.Parse("{'MessageId':1,'MessageType':0,'SequenceNumber':41,'Transaction':{'SiteId':'S1','CardholderId':'H1','CardId':'K1','CardNumber':'1001'," &
                                           "'SourceId':'R1','Cardholder':'Ada Lovelace','Location':'Front','Description':'Granted','EventDate':'2026-02-01T08:00:00','EventType':'601'}}")))
            ' For these three seconds the host refuses the password, so no badge activity may be
            ' stored yet.
            Threading.Thread.Sleep(3000)
            Assert.Equal(0, Rows("SELECT id FROM badge_activities").Rows.Count)
            host.Store("accounts")("api") = "secret"
            Dim sql = "SELECT b.badge_no || ' ' || u.external_id || ' ' || r.external_id || ' ' || a.external_data FROM badge_activities a JOIN users u ON u.id = a.user_id JOIN badges b ON b.id = a.badge_id JOIN readers r ON r.id = a.reader_id"
            Dim sw = Stopwatch.StartNew()
            ' After the password is restored, the test polls every 100 ms for up to 30 s to give
            ' the data manager time to reconnect and store the activity.
            While Rows(sql).Rows.Count = 0 AndAlso sw.ElapsedMilliseconds < 30000
                Threading.Thread.Sleep(100)
            End While
            dm.StopWatchingTables()
            tPush.Wait()
            ' external_data holds the message's SequenceNumber 41, and the stored user and reader
            ' ids carry the prefix when one is set.
            Assert.Equal(String.Format("1001 {0}H1 {0}R1 41", p), CStr(Assert.Single(Rows(sql).Rows.Cast(Of DataRow)())(0)))
        Finally
            host.Stop()
        End Try
    End Sub

    ' With an id prefix: the message pull stores a message after the last one read with its user, badge and reader;
    ' occupancy asks each cardholder's cards and puts them in the zone beyond the reader their card was last let in at.
    <Fact>
    Public Sub MessagePullAndOccupancyReadTheMessagesAndTheCardsLastPlaceUsed()
        Dim host = StartHost(PORT + 6)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 6)
            ' last_activity 40 marks message 40 as already read. Of the two messages added below,
            ' only 41 should then be stored.
            ht("id_prefix") = "RR" : ht("sync_dm_activities") = True : ht("pull_data_manager_occupancy") = True : ht("last_activity") = 40
            Dim edm = StartDataManager(DATAMANAGER_TYPE.RS2_REST, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' The Lab zone is created and every door's zone_2_id is set to it, so occupancy can
            ' only place a user in Lab.
            modDatabase.ExecuteNonQuery("INSERT INTO zones (id, name) VALUES (71, 'Lab')", "")
            modDatabase.ExecuteNonQuery("UPDATE doors SET zone_2_id = 71", "")
            ' host.Store is locked while it is edited so the running host does not serve a store
            ' that is only half changed.
            SyncLock host.Store
                For Each n In {40, 41}
                    CType(host.Store("messages"), JArray).Add(JObject.Parse("{'MessageId':" & n & ",'MessageType':0,'SequenceNumber':" & n & ",'Transaction':{'SiteId':'S1','CardholderId':'H2','CardId':'K2'," &
                                                                           "'CardNumber':'1002','SourceId':'R2','Location':'Back','EventDate':'2026-02-0" & (n - 38) & "T08:00:00','EventType':'601'}}"))
                Next
                Dim jCard = CType(host.Store("cards")(0), JObject)
                ' The first seeded card is given a last place of Back with a granted access, which
                ' is what OccupancySync reads.
                jCard("UseCount") = 3 : jCard("LastPlaceUsed") = "Back" : jCard("LastActivity") = "Access Granted" : jCard("LastTimeUsed") = "2026-02-03T09:00:00"
            End SyncLock
            ' DMActivitySync pulls the messages.
            Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
            ' Only message 41, after the last_activity of 40, becomes an activity, with
            ' RR_-prefixed user and reader ids.
            Assert.Equal("1002 RR_H2 RR_R2 41", CStr(Assert.Single(Rows("SELECT b.badge_no || ' ' || u.external_id || ' ' || r.external_id || ' ' || a.external_data FROM badge_activities a JOIN users u ON u.id = a.user_id JOIN badges b ON b.id = a.badge_id JOIN readers r ON r.id = a.reader_id").Rows.Cast(Of DataRow)())(0)))
            ' The cardholder whose card was last used at Back is placed in the zone beyond that
            ' door, which is Lab.
            Assert.True(edm.RunSyncNow(guid, SyncType.OccupancySync))
            Assert.Equal("Lab", CStr(Rows("SELECT z.name FROM user_occupancy o JOIN users u ON u.id = o.id JOIN zones z ON z.id = o.current_zone_id WHERE u.external_id = 'RR_H1'").Rows(0)(0)))
            ' A message pull that the host refuses is a failed pull.
            host.Store("public_key") = "pk-2"
            ' After the host's key changes to pk-2, UpdateActivities must return False.
            Assert.False(edm.GetInternalDM(guid).UpdateActivities(Nothing))
        Finally
            host.Stop()
        End Try
    End Sub

End Class
