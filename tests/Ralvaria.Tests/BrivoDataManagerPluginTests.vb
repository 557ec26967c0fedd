' Runs the BRIVO data manager against cBrivoStandIn, a local HTTP host whose JSON store, built by
' Seed, answers the auth and API urls given in Settings. Each test starts the host on its own port
' and starts a data manager. It logs in through GetConnectedStatus, runs full, activity or
' occupancy syncs, and reads the program database through Value. Several tests then edit the
' host's store by removing an access point or credentials, changing the password or posting an
' event, and sync or watch again to see how the manager reacts. host.Stop in Finally frees each
' port.
Imports System.Drawing
Imports System.IO
Imports BrivoStandIn
Imports DataManagerBase
Imports Newtonsoft.Json.Linq
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

Public Class BrivoDataManagerPluginTests

    ''' <summary>
    ''' This is the base port. Tests add offsets from 1 to 9, or use 24100, so each host and webhook
    ''' listens on a port of its own.
    ''' </summary>
    Private Const PORT As Integer = 21410

    ' Two users with a card each (Ada with a photo, Alan suspended), one site, two access points, a weekday
    ' schedule, one group (Ada) opening the lab door on that schedule, and one granted access event.
    Private Shared Function Seed() As JObject
        ' A 4x4 PNG is stored base64-encoded as users/1/photo, so only user 1 should end up with a
        ' picture row.
        Dim ms As New MemoryStream
        Using bmp As New Bitmap(4, 4)
            bmp.Save(ms, Imaging.ImageFormat.Png)
        End Using
        ' In this card template, {0} is the credential id and {1} the card number. Replace fills
        ' them, because String.Format would choke on the JSON's own braces.
        Dim sCard = "[{""id"":{0},""credentialFormat"":{""id"":100},""fieldValues"":[{""name"":""facility_code"",""value"":""12""},{""name"":""card_number"",""value"":""{1}""}]}]"
        ' Store keys under api mirror API paths relative to api_url, such as groups/7/users or
        ' schedules/41, so editing a key changes what that endpoint returns. The top-level client,
        ' key and user fields are what a login is checked against.
        Return JObject.Parse("{""client_id"":""xpe"",""client_secret"":""s-1"",""api_key"":""k-1"",""username"":""admin"",""password"":""pw"",""api"":{
            ""groups"":[{""id"":7,""name"":""Lab staff""}], ""sites"":[{""id"":1,""siteName"":""HQ""}],
            ""schedules"":[{""id"":41,""name"":""Weekdays"",""siteName"":""HQ""}],
            ""schedules/41"":{""id"":41,""scheduleBlocks"":{""monday"":[{""start"":""08:00"",""end"":""18:00""}],""friday"":[{""start"":""08:00"",""end"":""12:00""}]}},
            ""access-points"":[{""id"":31,""name"":""Lab Door""},{""id"":32,""name"":""Front Door""}],
            ""groups/7/access/access-points"":[{""accessPoint"":{""id"":31},""schedule"":{""id"":41}}],
            ""credentials/formats"":[{""id"":100,""name"":""Standard 26 Bit""}],
            ""users"":[{""id"":1,""firstName"":""Ada"",""middleName"":"""",""lastName"":""Lovelace"",""suspended"":false},{""id"":2,""firstName"":""Alan"",""middleName"":""M"",""lastName"":""Turing"",""suspended"":true}],
            ""users/1/credentials"":" & sCard.Replace("{0}", "11").Replace("{1}", "1001") & ",""users/2/credentials"":" & sCard.Replace("{0}", "12").Replace("{1}", "1002") & ",
            ""users/1/photo"":""" & Convert.ToBase64String(ms.ToArray()) & """, ""groups/7/users"":[{""id"":1}],
            ""events/access"":[{""uuid"":""e1"",""occurred"":""" & Date.UtcNow.AddMinutes(-5).ToString("o") & """,""actor"":{""id"":1,""name"":""Ada Lovelace""},
                ""eventData"":{""credentialObjectId"":11},""securityAction"":{""securityActionId"":2004,""exception"":false,""action"":""Access Granted""},
                ""eventObject"":{""id"":31},""site"":{""id"":1,""siteName"":""HQ""}}],
            ""event-subscriptions"":[]}}")
    End Function

    ''' <summary>
    ''' These credentials match Seed's login fields. sync_dm_activities is on so activity syncs and
    ''' webhook events are stored as badge_activities.
    ''' </summary>
    Private Shared Function Settings(iPort As Integer) As Hashtable
        Return New Hashtable From {{"auth_url", "http://localhost:" & iPort & "/"}, {"api_url", "http://localhost:" & iPort & "/v1/api/"}, {"api_key", "k-1"},
                                   {"client_id", "xpe"}, {"client_secret", "s-1"}, {"admin_username", "admin"}, {"admin_password", "pw"}, {"sync_dm_activities", True}}
    End Function

    ''' <summary>
    ''' Flattens rows the way WaitFor does: fields are joined by a space and rows by ';'. A NULL
    ''' field becomes an empty string, which leaves trailing spaces such as in '1001 12 1 Standard
    ''' 26 Bit '.
    ''' </summary>
    Private Shared Function Value(sSQL As String) As String
        Return String.Join(";", Rows(sSQL).Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray)))
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        ' The plugin type is created directly so its setup form can run. StartDataManager only
        ' registers a manager and yields the guid that SetSettings ties this instance to through
        ' dm_guid.
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.BRIVO)), IDataManager)
        Dim guid As Guid
        StartDataManager(DATAMANAGER_TYPE.BRIVO, New Hashtable, guid)
        ' Nothing listens on PORT+9. The test only checks that the form saves the typed fields
        ' while keeping api_url and the sites filter '1,40' unchanged.
        dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"api_url", "http://localhost:" & PORT + 9 & "/v1/api/"}, {"sites", "1,40"}}, modDatabase.GlobalDb())
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtAPIKey", "k-9"}, {"txtUsername", "admin"}, {"txtClientID", "xpe"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        ' The saved site filter comes back as it was.
        Assert.Equal({"k-9", "admin", "xpe", "http://localhost:" & PORT + 9 & "/v1/api/", "1,40"}, {ht("api_key"), ht("admin_username"), ht("client_id"), ht("api_url"), ht("sites")})
    End Sub

    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsReadersAndDoorsIntoTheProgramDatabase()
        ' Each test builds a fresh store from Seed, so edits made by one test never reach another.
        Dim host As New cBrivoStandIn(Seed())
        host.Start(PORT)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.BRIVO, Settings(PORT), guid)
            ' The server checks the connection (which logs in) before it syncs; a sync refreshes that login.
            Assert.True(edm.GetConnectedStatus(guid, ""))
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' external_id IS NOT NULL limits the check to users the sync brought in.
            Assert.Equal("1 Ada Lovelace;2 Alan Turing", Value("SELECT external_id, first_name, last_name FROM users WHERE external_id IS NOT NULL ORDER BY external_id"))
            ' Both badges take facility code 12 from the credential fields and the format name
            ' from credentials/formats. Only the suspended user's badge gets invalid set to User
            ' Suspended.
            Assert.Equal("1001 12 1 Standard 26 Bit ;1002 12 2 Standard 26 Bit User Suspended", Value("SELECT b.badge_no, b.facility_code, u.external_id, t.name, b.invalid FROM badges b JOIN users u ON u.id = b.user_id JOIN badge_types t ON t.id = b.badge_type_id ORDER BY b.badge_no"))
            Assert.Equal("1", Value("SELECT u.external_id FROM users u JOIN pictures p ON p.id = u.picture_id"))
            ' Each access point becomes a door whose entry reader carries the same name.
            Assert.Equal("Front Door Front Door;Lab Door Lab Door", Value("SELECT d.name, r.name FROM doors d JOIN readers r ON r.id = d.external_entry_reader_id ORDER BY d.name"))
            ' The group's access-point entry links reader 31 to the timezone built from schedule
            ' 41.
            Assert.Equal("Lab staff Lab Door Weekdays", Value("SELECT g.name, r.name, t.name FROM groups_readers gr JOIN groups g ON g.id = gr.group_id JOIN readers r ON r.id = gr.reader_id JOIN timezones t ON t.id = gr.timezone_id"))
            Assert.Equal("Lab staff 1", Value("SELECT g.name, u.external_id FROM groups_users gu JOIN groups g ON g.id = gu.group_id JOIN users u ON u.id = gu.user_id"))
            Assert.Equal("HQ", Value("SELECT name FROM zones WHERE external_id = '1'"))
            ' Schedule 41 has one block on monday and one on friday, hence two live intervals.
            Assert.Equal(2, Rows("SELECT id FROM timezone_intervals WHERE deleted_at IS NULL").Rows.Count)
            ' An access point removed from Brivo takes its door with it on the next sync.
            CType(host.Store("api")("access-points"), JArray).RemoveAt(1)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal("Lab Door", Value("SELECT name FROM doors WHERE deleted_at IS NULL AND external_id IS NOT NULL"))
        Finally
            host.Stop()
        End Try
    End Sub

    ' A user's credentials that cannot be read fail the sync, and do not take that user's badge away.
    <Fact>
    Public Sub FullSyncKeepsTheBadgesOfAUserWhoseCredentialsCannotBeRead()
        Dim host As New cBrivoStandIn(Seed())
        host.Start(PORT + 5)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.BRIVO, Settings(PORT + 5), guid)
            ' The first sync must succeed before the credentials go, so that badge 1002 exists to
            ' be kept.
            Assert.True(edm.GetConnectedStatus(guid, "") AndAlso edm.RunSyncNow(guid, SyncType.FullSync))
            ' Without this key, user 2's credentials request fails. The sync returns False, and
            ' both badges are still undeleted afterwards.
            CType(host.Store("api"), JObject).Remove("users/2/credentials")
            Assert.False(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal("1001;1002", Value("SELECT badge_no FROM badges WHERE deleted_at IS NULL ORDER BY badge_no"))
        Finally
            host.Stop()
        End Try
    End Sub

    ' With an id prefix the stored ids carry it: the API paths take them without it, a repeated sync changes nothing, and
    ' doors, group readers and pulled activities find their rows by the prefixed ids.
    <Fact>
    Public Sub FullSyncWithAnIdPrefixBringsBadgesPicturesGroupsDoorsAndActivitiesAndARepeatChangesNothing()
        Dim host As New cBrivoStandIn(Seed())
        host.Start(PORT + 4)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 4)
            ' With prefix BV, Brivo id 1 is stored as BV_1, while API paths such as
            ' users/1/credentials still use the bare id.
            ht("id_prefix") = "BV"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.BRIVO, ht, guid)
            Assert.True(edm.GetConnectedStatus(guid, ""))
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim lstChanged As New List(Of Ralvaria.Models.BaseData)
            ' The handlers are attached only after the first sync, so only the repeat sync's
            ' changes are collected, and none are expected.
            AddHandler edm.RecordsAddedOrUpdated, Sub(l) lstChanged.AddRange(l)
            AddHandler edm.RecordsRemoved, Sub(l) lstChanged.AddRange(l)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Empty(lstChanged)
            Assert.Equal("1001 BV_1 Standard 26 Bit;1002 BV_2 Standard 26 Bit", Value("SELECT b.badge_no, u.external_id, t.name FROM badges b JOIN users u ON u.id = b.user_id JOIN badge_types t ON t.id = b.badge_type_id ORDER BY b.badge_no"))
            Assert.Equal("BV_1", Value("SELECT u.external_id FROM users u JOIN pictures p ON p.id = u.picture_id"))
            Assert.Equal("Lab staff BV_1", Value("SELECT g.name, u.external_id FROM groups_users gu JOIN groups g ON g.id = gu.group_id JOIN users u ON u.id = gu.user_id"))
            Assert.Equal("Front Door Front Door;Lab Door Lab Door", Value("SELECT d.name, r.name FROM doors d JOIN readers r ON r.id = d.external_entry_reader_id ORDER BY d.name"))
            Assert.Equal("Lab staff Lab Door Weekdays", Value("SELECT g.name, r.name, t.name FROM groups_readers gr JOIN groups g ON g.id = gr.group_id JOIN readers r ON r.id = gr.reader_id JOIN timezones t ON t.id = gr.timezone_id"))
            ' The seeded event names actor 1, credential 11, access point 31 and site 1. Each is
            ' matched through its prefixed id to fill the activity's user, badge, door and zone.
            Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
            Assert.Equal("BV_1 1001 Lab Door HQ", Value("SELECT u.external_id, b.badge_no, d.name, z.name FROM badge_activities a JOIN users u ON u.id = a.user_id JOIN badges b ON b.id = a.badge_id JOIN doors d ON d.id = a.door_id JOIN zones z ON z.id = a.zone_end_id"))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ActivitySyncBringsTheAccessEventsIntoTheProgramDatabase()
        Dim host As New cBrivoStandIn(Seed())
        host.Start(PORT + 1)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.BRIVO, Settings(PORT + 1), guid)
            ' The server checks the connection (which logs in) before it syncs; a sync refreshes that login.
            Assert.True(edm.GetConnectedStatus(guid, ""))
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
            ' external_id takes the event uuid, and notes takes the security action's text.
            Assert.Equal("e1 Ada Lovelace True Access Granted 1 1001 Lab Door HQ", Value("SELECT a.external_id, a.user_name, a.entry_granted, a.notes, u.external_id, b.badge_no, d.name, z.name FROM badge_activities a " &
                                                                                "JOIN users u ON u.id = a.user_id JOIN badges b ON b.id = a.badge_id JOIN doors d ON d.id = a.door_id JOIN zones z ON z.id = a.zone_end_id"))
        Finally
            host.Stop()
        End Try
    End Sub

    ' Occupancy reads the access events: each actor goes into the zone of the event's site; with an id prefix as without.
    <Fact>
    Public Sub OccupancySyncPutsEachActorInTheZoneOfTheEventsSite()
        Dim host As New cBrivoStandIn(Seed())
        host.Start(24100)
        Try
            ' Both passes share one host and one program database, each with a fresh data manager.
            ' The same single row is expected after each, so site 1 resolves to zone HQ with or
            ' without a prefix.
            For Each sPrefix In {"", "BV"}
                Dim guid As Guid
                Dim ht = Settings(24100)
                ht("id_prefix") = sPrefix
                Dim edm = StartDataManager(DATAMANAGER_TYPE.BRIVO, ht, guid)
                ' AndAlso stops at the first False, so a failed login or full sync fails the
                ' assert before the occupancy sync runs.
                Assert.True(edm.GetConnectedStatus(guid, "") AndAlso edm.RunSyncNow(guid, SyncType.FullSync) AndAlso edm.RunSyncNow(guid, SyncType.OccupancySync))
                Assert.Equal("Lovelace HQ", Value("SELECT u.last_name, z.name FROM user_occupancy o JOIN users u ON u.id = o.id JOIN zones z ON z.id = o.current_zone_id"))
            Next
        Finally
            host.Stop()
        End Try
    End Sub

    ' Watching serves the webhook and subscribes it; an access event the stand-in posts there becomes a badge activity;
    ' stopping removes the subscription.
    <Fact>
    Public Sub WatchingSubscribesTheWebhookAndAPostedEventBecomesABadgeActivity()
        Dim host As New cBrivoStandIn(Seed())
        host.Start(PORT + 6)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 6)
            ' The webhook listens on PORT+7 under the route brivo. The external name followed by
            ' the route is the url the subscription must carry.
            ht("event_server_port") = CStr(PORT + 7) : ht("event_server_route") = "brivo" : ht("event_server_external_name") = "http://localhost:" & (PORT + 7) & "/"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.BRIVO, ht, guid)
            Assert.True(edm.GetConnectedStatus(guid, "") AndAlso edm.RunSyncNow(guid, SyncType.FullSync))
            Dim dm = edm.GetInternalDM(guid)
            ' StartWatchingTables registers the subscription. The full sync before it supplies the
            ' user, badge and doors the posted event refers to.
            dm.StartWatchingTables()
            Assert.Equal("http://localhost:" & (PORT + 7) & "/brivo", CStr(Assert.Single(host.Store("api")("event-subscriptions"))("url")))
            ' The event names access point 32, so the activity must land on the front door, not on
            ' the lab door of the seeded event.
            host.PushEvent(JObject.Parse("{'uuid':'e2','objectType':'ACCESS_POINT','occurred':'" & Date.UtcNow.ToString("o") & "','actor':{'id':1,'name':'Ada Lovelace'},'eventData':{'credentialObjectId':11}," &
                                         "'securityAction':{'securityActionId':2004,'exception':false,'action':'Access Granted'},'eventObject':{'id':32},'site':{'id':1}}"))
            ' The result is polled because the posted event is handled on the webhook's side. The
            ' stop comes before the assert, so the subscription is removed even if the wait times
            ' out.
            Dim sGot = Bosch5DataManagerTests.WaitFor("SELECT u.last_name, d.name, a.badge_no, a.entry_granted FROM badge_activities a JOIN users u ON u.id = a.user_id JOIN doors d ON d.id = a.door_id", "Lovelace Front Door 1001 True")
            dm.StopWatchingTables()
            Assert.Equal("Lovelace Front Door 1001 True", sGot)
            ' Once watching stops, the host's subscription list must be empty again.
            Assert.Empty(host.Store("api")("event-subscriptions"))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDownOrRefusesTheLogin()
        Dim host As New cBrivoStandIn(Seed())
        host.Start(PORT + 2)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.BRIVO, Settings(PORT + 2), guid)
            Assert.True(edm.GetConnectedStatus(guid, ""))
            ' Changing the store's password makes the next login fail, and GetConnectedStatus
            ' passes the host's Bad credentials text back through sErr.
            host.Store("password") = "other"
            Dim sErr As String = ""
            Assert.False(edm.GetConnectedStatus(guid, sErr))
            Assert.Contains("Bad credentials", sErr)
        Finally
            host.Stop()
        End Try
        Dim g2 As Guid
        ' Nothing listens on PORT+3, so a manager pointed there reports not connected.
        Assert.False(StartDataManager(DATAMANAGER_TYPE.BRIVO, Settings(PORT + 3), g2).GetConnectedStatus(g2, ""))
    End Sub

End Class
