' Tests of the access-control data manager against a service whose data is kept in a JSON file.
' NewService fills a store with an instance, a login, event types, readers on one controller, a
' schedule, an access level, a local area, a holiday and two people. It saves the store to a temp
' file and returns the path, which Settings supplies as the base address. Each test starts a
' manager through StartDataManager and runs one or more syncs or calls, then queries the program
' database or reads the file back. Tests that change service data deserialize the file, edit the
' store and save it before the manager starts.
Imports System.IO
Imports DataManagerBase
Imports Feenics.Keep.WebApi.Model
Imports Feenics.Keep.WebApi.Wrapper
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

Public Class FeenicsDataManagerTests

    ' A Keep instance with Ada (ID photo, card 1001, badge type Staff, access level Lobby) and Alan (card 1002, disabled),
    ' readers r1/r2 on controller c1, Lobby holding r1 on schedule s1, one local area, one holiday.
    Private Shared Function NewService() As String
        ' The instance's common name is the same value Settings passes as the instance name.
        Dim st As New cKeepStore With {.InstanceName = "QuickStart", .Instance = New InstanceInfo With {.Key = "i1", .CommonName = "QuickStart", .Href = "/api/f/i1"}}
        ' The admin login Settings uses; passing another password is how the status test gets a
        ' refused login.
        st.Users("admin") = "adminpass"
        st.Apps.Add(New AppInfo With {.Key = "app1", .ApiKey = "MercuryService"})
        ' The app key ties both event types to the app above. et1 is the granted type and et2 the
        ' denied one, and the activity tests check which key an event carries.
        st.EventTypes.Add(New EventTypeInfo With {.Key = "et1", .AppKey = "app1", .CommonName = "Access Granted", .Nickname = "mercury:granted"})
        st.EventTypes.Add(New EventTypeInfo With {.Key = "et2", .AppKey = "app1", .CommonName = "Access Denied", .Nickname = "mercury:denied"})
        st.BadgeTypes.Add(New BadgeTypeInfo With {.Key = "bt1", .CommonName = "Staff"})
        st.Controllers.Add(New ControllerInfo With {.Key = "c1", .CommonName = "Panel"})
        ' Two readers on controller c1. Only r1 is in the access level, while r2 serves as the
        ' last-used and live-event reader.
        st.Readers.Add(New MercuryReaderInfo With {.Key = "r1", .CommonName = "Front In", .ControllerKey = "c1"})
        st.Readers.Add(New MercuryReaderInfo With {.Key = "r2", .CommonName = "Front Out", .ControllerKey = "c1"})
        ' One duration of 9 hours from a fixed start time; the 24-hour test overwrites Duration on
        ' this entry.
        st.Schedules.Add(New ScheduleInfo With {.Key = "s1", .CommonName = "Weekdays", .ScheduleDurations = {New ScheduleDurationItem With {.StartingAt = New Date(2024, 1, 1, 8, 0, 0), .Duration = TimeSpan.FromHours(9), .DayMask = 62}}})
        ' The single entry pairs reader r1 with schedule s1, which the full sync turns into a
        ' groups_readers row with a timezone.
        st.AccessLevels.Add(New AccessLevelInfo With {.Key = "al1", .CommonName = "Lobby", .AccessLevelEntries = {New AccessLevelEntryItem With {.ReaderId = "r1", .ScheduleId = "s1"}}})
        ' The local area on c1 becomes the zone the occupancy test expects a person in.
        st.LocalAreas.Add(New LocalAreaInfo With {.Key = "la1", .CommonName = "Inside", .ControllerKey = "c1"})
        st.HolidayDays.Add(New HolidayDayInfo With {.Key = "h1", .CommonName = "New Year", .DayOfHoliday = New Date(2025, 1, 1)})
        ' p1 links to badge type bt1 and access level al1, has an email, and has one card active
        ' from a year ago to a year ahead; its encoded number 1001 is what becomes badge_no.
        st.People.Add(New PersonInfo With {.Key = "p1", .CommonName = "Ada Lovelace", .GivenName = "Ada", .Surname = "Lovelace", .Addresses = {New EmailAddressInfo With {.MailTo = "ada@example.org"}},
                      .ObjectLinks = {New ObjectLinkItem With {.Relation = "BadgeType", .LinkedObjectKey = "bt1"}, New ObjectLinkItem With {.Relation = "AccessLevel", .LinkedObjectKey = "al1"}},
                      .CardAssignments = {New CardAssignmentInfo With {.Key = "ca1", .EncodedCardNumber = 1001, .DisplayCardNumber = "12-1001", .ActiveOn = Date.Today.AddYears(-1), .ExpiresOn = Date.Today.AddYears(1)}}})
        ' p2 has no links, no email and a disabled card 1002, yet still yields a user and a badge.
        st.People.Add(New PersonInfo With {.Key = "p2", .CommonName = "Alan Turing", .GivenName = "Alan", .Surname = "Turing",
                      .CardAssignments = {New CardAssignmentInfo With {.Key = "ca2", .EncodedCardNumber = 1002, .ActiveOn = Date.Today.AddYears(-1), .ExpiresOn = Date.Today.AddYears(1), .IsDisabled = True}}})
        ' The photo is owned by p1 through OwnerKey and ends up linked by users.picture_id.
        st.Images.Add(New ImageInfo With {.Key = "img1", .OwnerKey = "p1", .Category = "ID Photo", .Image = Jpeg()})
        ' Each call writes its own file, so tests do not share service data.
        Dim sFile = Path.Combine(Path.GetTempPath(), "feenics_" & Guid.NewGuid().ToString("N") & ".json")
        st.Save(sFile)
        Return sFile
    End Function

    Private Shared Function Settings(sService As String, Optional sPassword As String = "adminpass") As Hashtable
        ' feenics_create_doors is set so the sync makes doors, which the AddActivity test looks up
        ' by reader.
        Return New Hashtable From {{"feenics_base_address", sService}, {"feenics_instance_name", "QuickStart"}, {"feenics_user_name", "admin"}, {"feenics_password", sPassword}, {"feenics_create_doors", True}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        ' The plugin type for this manager is created by reflection and used through IDataManager;
        ' StartDataManager supplies a guid, which is passed in as dm_guid.
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.FEENICS)), IDataManager)
        Dim guid As Guid
        StartDataManager(DATAMANAGER_TYPE.FEENICS, New Hashtable, guid)
        dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"feenics_base_address", "old"}}, modDatabase.GlobalDb())
        ' RunSetupForm fills the named text boxes and clicks OK; GetSettings must then hold the
        ' typed values, replacing 'old'.
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtBaseAddress", "/srv/keep.json"}, {"txtInstanceName", "Site"}, {"txtUserName", "ops"}, {"txtPassword", "pw"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        Assert.Equal("/srv/keep.json Site ops pw", String.Join(" ", ht("feenics_base_address"), ht("feenics_instance_name"), ht("feenics_user_name"), ht("feenics_password")))
    End Sub

    ' With an id prefix the stored ids carry it, and the links are found through them.
    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndReadersIntoTheProgramDatabase()
        Dim guid As Guid
        Dim ht = Settings(NewService())
        ' With prefix FE, every stored external id becomes FE_ plus the service key.
        ht("id_prefix") = "FE"
        ' StartDataManager returns the host and fills guid by reference; the guid picks this
        ' manager in later calls.
        Dim edm = StartDataManager(DATAMANAGER_TYPE.FEENICS, ht, guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        ' Worked rows: p1 gives FE_p1 with its email, while p2 has no email, so its row ends in a
        ' space.
        Assert.Equal("FE_p1 Ada Lovelace ada@example.org;FE_p2 Alan Turing ", String.Join(";", Rows("SELECT external_id, first_name, last_name, email FROM users WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
        ' The left join keeps the second badge even without a badge type, so its row ends in a
        ' space; both badges find their users through the prefixed ids.
        Assert.Equal("1001 FE_p1 Staff;1002 FE_p2 ", String.Join(";", Rows("SELECT b.badge_no, u.external_id, bt.name FROM badges b JOIN users u ON u.id = b.user_id LEFT JOIN badge_types bt ON bt.id = b.badge_type_id ORDER BY b.badge_no").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
        ' Exactly one picture row is linked by users.picture_id, from p1's photo.
        Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.picture_id = p.id WHERE u.external_id = 'FE_p1'").Rows.Count)
        ' Both readers are stored, whether or not an access level holds them.
        Assert.Equal(2, Rows("SELECT id FROM readers WHERE external_id IN ('FE_r1','FE_r2')").Rows.Count)
        ' The access level becomes a group named after it, and p1's link to it becomes a
        ' groups_users row.
        Assert.Equal("Lobby", Rows("SELECT name FROM groups WHERE external_id = 'FE_al1'").Rows(0)(0))
        Assert.Equal(1, Rows("SELECT gu.id FROM groups_users gu JOIN users u ON u.id = gu.user_id JOIN groups g ON g.id = gu.group_id WHERE u.external_id = 'FE_p1' AND g.external_id = 'FE_al1'").Rows.Count)
        ' The reader and schedule pair becomes a groups_readers row whose timezone carries the
        ' prefixed schedule key.
        Assert.Equal(1, Rows("SELECT gr.id FROM groups_readers gr JOIN readers r ON r.id = gr.reader_id JOIN timezones t ON t.id = gr.timezone_id WHERE r.external_id = 'FE_r1' AND t.external_id = 'FE_s1'").Rows.Count)
    End Sub

    <Fact>
    Public Sub AScheduleOf24HoursBecomesAnIntervalOfADay()
        Dim sService = NewService()
        ' The file is read back with type names honoured; the schedule's duration is set to 24
        ' hours and the store saved before the manager starts.
        Dim st = Newtonsoft.Json.JsonConvert.DeserializeObject(Of cKeepStore)(File.ReadAllText(sService), New Newtonsoft.Json.JsonSerializerSettings With {.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto})
        st.Schedules(0).ScheduleDurations(0).Duration = TimeSpan.FromHours(24)
        st.Save(sService)
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.FEENICS, Settings(sService), guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        ' No prefix is set in this test, so the timezone's external id is the bare key s1.
        Dim r = Rows("SELECT i.start_time, i.end_time FROM timezone_intervals i JOIN timezones t ON t.id = i.timezone_id WHERE t.external_id = 's1'").Rows(0)
        ' Worked case: a start at 08:00 plus 24 hours ends at 08:00 the next day, so end minus
        ' start must come to a full day.
        Assert.Equal(TimeSpan.FromHours(24), CDate(r(1)) - CDate(r(0)))
    End Sub

    ' With an id prefix the event links the ids the service knows.
    <Fact>
    Public Sub AddActivityReachesTheServiceAsAPublishedEvent()
        Dim sService = NewService()
        Dim guid As Guid
        Dim ht = Settings(sService)
        ht("id_prefix") = "FE"
        Dim edm = StartDataManager(DATAMANAGER_TYPE.FEENICS, ht, guid)
        ' The full sync must run first so the door, reader and user rows queried below exist.
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        ' The door behind r1, its zone_2_id and p1's user are found through the prefixed keys; the
        ' comma join puts them in one row.
        Dim r = Rows("SELECT d.id, d.zone_2_id, u.id FROM doors d JOIN readers rd ON rd.id = d.external_entry_reader_id, users u WHERE rd.external_id = 'FE_r1' AND u.external_id = 'FE_p1'").Rows(0)
        Dim sErr As String = ""
        ' A granted activity on that door for badge 1001; a NULL zone_2_id becomes -1 through
        ' NullToInteger.
        Dim act As New BadgeActivityData With {.door_id = CInt(r(0)), .zone_end_id = Ralvaria.Utilities.NullToInteger(r(1), -1), .user_id = CInt(r(2)), .badge_no = "1001", .entry_granted = True, .timestamp = Date.UtcNow}
        ' AddActivity goes to the internal manager the host holds under guid and must return
        ' ACCEPTED.
        Assert.Equal(ACTIVITY_RESULT.ACCEPTED, edm.GetInternalDM(guid).AddActivity(act, Nothing, sErr))
        ' The store read back must hold exactly one event, since Single throws on none or several.
        Dim ev = Newtonsoft.Json.JsonConvert.DeserializeObject(Of cKeepStore)(File.ReadAllText(sService), New Newtonsoft.Json.JsonSerializerSettings With {.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto}).Events.Single()
        Assert.Equal("et1", ev.EventTypeKey)
        ' The links carry the service's own keys without FE_, and the Controller link is left out,
        ' so reader r1, person p1 and event type et1 are compared in order.
        Assert.Equal("Reader r1;Person p1;PublishingEventType et1", String.Join(";", ev.ObjectLinks.Where(Function(l) l.Relation <> "Controller").Select(Function(l) l.Relation & " " & l.LinkedObjectKey)))
    End Sub

    <Fact>
    Public Sub ActivitySyncBringsTheAccessEventsOfTheService()
        Dim sService = NewService()
        Dim st = Newtonsoft.Json.JsonConvert.DeserializeObject(Of cKeepStore)(File.ReadAllText(sService), New Newtonsoft.Json.JsonSerializerSettings With {.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto})
        ' A denied event five minutes old, at reader r1 for p2, is added to the service before the
        ' manager starts.
        st.Events.Add(New EventMessageData With {.EventTypeKey = "et2", .OccurredOn = Date.UtcNow.AddMinutes(-5), .MessageLong = "denied",
                      .ObjectLinks = {New ObjectLinkItem With {.Relation = "Reader", .LinkedObjectKey = "r1"}, New ObjectLinkItem With {.Relation = "Person", .LinkedObjectKey = "p2", .CommonName = "Alan Turing"},
                                      New ObjectLinkItem With {.Relation = "PublishingEventType", .CommonName = "Access Denied", .LinkedObjectKey = "et2"}}})
        st.Save(sService)
        Dim guid As Guid
        Dim ht = Settings(sService)
        ' sync_dm_activities enables the activity pull; the full sync runs first so the event's
        ' person and reader have local rows.
        ht("sync_dm_activities") = True : ht("id_prefix") = "FE"
        Dim edm = StartDataManager(DATAMANAGER_TYPE.FEENICS, ht, guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        ' The activity pull is a separate sync type, run after the full sync.
        Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
        Dim dt = Rows("SELECT a.entry_granted, u.external_id, r.external_id AS reader FROM badge_activities a JOIN users u ON u.id = a.user_id LEFT JOIN readers r ON r.id = a.reader_id")
        ' Exactly one activity row, not granted, for FE_p2 at FE_r1; Single throws if there are
        ' more.
        Assert.Equal("False FE_p2 FE_r1", String.Join(" ", CBool(dt.Rows.Cast(Of DataRow)().Single()(0)), dt.Rows(0)(1), dt.Rows(0)(2)))
    End Sub

    ' With an id prefix: the occupancy pull puts each person the service lists in a local area in that area's zone, last
    ' seen at the reader of the card's last use.
    <Fact>
    Public Sub OccupancySyncPutsEachPersonInTheLocalAreaOfTheService()
        Dim sService = NewService()
        Dim st = Newtonsoft.Json.JsonConvert.DeserializeObject(Of cKeepStore)(File.ReadAllText(sService), New Newtonsoft.Json.JsonSerializerSettings With {.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto})
        ' p1 gets an extra link to local area la1, and its card's last use is set to five minutes
        ' ago at reader r2.
        st.People(0).ObjectLinks = st.People(0).ObjectLinks.Append(New ObjectLinkItem With {.Relation = "LocalArea", .LinkedObjectKey = "la1"}).ToArray()
        st.People(0).CardAssignments(0).LastUsed = New LastUsedItem With {.LastUsedOn = Date.UtcNow.AddMinutes(-5), .Reader = "r2"}
        st.Save(sService)
        Dim guid As Guid
        Dim ht = Settings(sService)
        ' pull_data_manager_occupancy enables the occupancy pull.
        ht("pull_data_manager_occupancy") = True : ht("id_prefix") = "FE"
        Dim edm = StartDataManager(DATAMANAGER_TYPE.FEENICS, ht, guid)
        ' AndAlso skips the occupancy sync when the full sync fails.
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync) AndAlso edm.RunSyncNow(guid, SyncType.OccupancySync))
        ' One occupancy row: p1 is in the zone named after the local area, last seen at the
        ' prefixed r2.
        Assert.Equal("FE_p1 Inside FE_r2", String.Join(";", Rows("SELECT u.external_id, z.name, r.external_id FROM user_occupancy o JOIN users u ON u.id = o.id JOIN zones z ON z.id = o.current_zone_id " &
            "LEFT JOIN readers r ON r.id = o.last_seen_reader_id").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
    End Sub

    ' The live-event listener: an event the service keeps after the watch starts is queued in the program database, and
    ' the software-event run stores it with its user and reader (with an id prefix).
    <Fact>
    Public Sub AnEventRaisedToTheListenerIsQueuedAndBecomesABadgeActivity()
        Dim ht = Settings(NewService())
        ht("sync_dm_activities") = True : ht("id_prefix") = "FE"
        ' The base address Settings gave is the service file's path, which is edited again below.
        Dim sService = CStr(ht("feenics_base_address")), guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.FEENICS, ht, guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        ' The internal manager is cast to cBaseDataManager to reach the watch and software-event
        ' methods.
        Dim dm = DirectCast(edm.GetInternalDM(guid), cBaseDataManager)
        ' Watching starts before the event is written, so the event is newer than the start of the
        ' watch.
        dm.StartWatchingTables()
        Dim st = Newtonsoft.Json.JsonConvert.DeserializeObject(Of cKeepStore)(File.ReadAllText(sService), New Newtonsoft.Json.JsonSerializerSettings With {.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto})
        st.Events.Add(New EventMessageData With {.EventTypeKey = "et1", .OccurredOn = Date.UtcNow, .MessageLong = "granted",
                      .ObjectLinks = {New ObjectLinkItem With {.Relation = "Reader", .LinkedObjectKey = "r2"}, New ObjectLinkItem With {.Relation = "Person", .LinkedObjectKey = "p1", .CommonName = "Ada Lovelace"},
                                      New ObjectLinkItem With {.Relation = "PublishingEventType", .CommonName = "Access Granted", .LinkedObjectKey = "et1"}}})
        st.Save(sService)
        ' WaitFor, from another manager's tests, is given the queue count query and the value "1",
        ' and returns the value it saw. The assertion comes after StopWatchingTables, so the
        ' watcher is stopped before any failure.
        Dim sQueued = Bosch5DataManagerTests.WaitFor("SELECT count(*) FROM software_event_queue", "1")
        dm.StopWatchingTables()
        dm.ProcessSoftwareEvents() ' what 042's software-event timer runs
        Assert.Equal("1", sQueued)
        ' The queued event becomes one granted activity for FE_p1 at FE_r2.
        Dim dt = Rows("SELECT a.entry_granted, u.external_id, r.external_id AS reader FROM badge_activities a JOIN users u ON u.id = a.user_id LEFT JOIN readers r ON r.id = a.reader_id")
        Assert.Equal("True FE_p1 FE_r2", String.Join(" ", CBool(dt.Rows.Cast(Of DataRow)().Single()(0)), dt.Rows(0)(1), dt.Rows(0)(2)))
    End Sub

    <Fact>
    Public Sub GetStatusReportsAServiceThatIsDownOrRefusesTheLogin()
        Dim sService = NewService()
        Dim guid, g2, g3 As Guid
        ' Three managers over one file: the right login connects and a wrong password does not.
        Assert.True(StartDataManager(DATAMANAGER_TYPE.FEENICS, Settings(sService), guid).GetConnectedStatus(guid, ""))
        Assert.False(StartDataManager(DATAMANAGER_TYPE.FEENICS, Settings(sService, "wrong"), g2).GetConnectedStatus(g2, ""))
        File.Delete(sService)
        ' After the file is deleted, the same settings no longer connect.
        Assert.False(StartDataManager(DATAMANAGER_TYPE.FEENICS, Settings(sService), g3).GetConnectedStatus(g3, ""))
    End Sub

End Class
