' Runs the ONGUARD data manager against a cOnGuardStandIn host seeded from JSON and, in the tests
' that set a namespace, against WMI namespaces created on the local machine. Each test starts the
' manager with StartDataManager and a settings Hashtable and checks GetConnectedStatus. It then
' runs syncs, pushes host events or edits the host's Store, and reads the program database through
' Rows to see what arrived. Pushed events and watched WMI changes arrive on other threads, so
' those tests poll software_event_queue under a Stopwatch limit before processing or asserting.
' Every test that starts a host stops it in Finally, which releases its port.
Imports DataManagerBase
Imports Newtonsoft.Json.Linq
Imports OnGuardStandIn
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

Public Class OnGuardDataManagerTests

    ''' <summary>
    ''' This is the base port; the host tests add offsets 1 to 6, one per test, so no two hosts
    ''' listen on the same port.
    ''' </summary>
    Private Const PORT As Integer = 22200

    ' Two cardholders with an employee badge each (Alan's is lost; Ada's opens the Staff level's Front reader), the
    ' OpenAccess sign-in and one directory.
    Private Shared Function Seed() As JObject
        ' Badge 11 (ID 1001) belongs to person 1 with STATUS 1, and badge 12 (ID 1002) belongs to
        ' person 2 with STATUS 2; Lnl_BadgeStatus names these Active and Lost. The one level
        ' assignment gives level 5 to badge 11, and level 5 reaches reader 1 of panel 1.
        Return JObject.Parse("{""user_name"":""sa"",""password"":""pw"",""directories"":[{""ID"":""id-1"",""Name"":""Internal""}],
            ""instances"":{
              ""Lnl_Cardholder"":[{""ID"":1,""FIRSTNAME"":""Ada"",""LASTNAME"":""Lovelace"",""SSNO"":""E1"",""LASTCHANGED"":""2024-01-01T10:00:00""},
                                 {""ID"":2,""FIRSTNAME"":""Alan"",""LASTNAME"":""Turing"",""SSNO"":""E2"",""LASTCHANGED"":""2024-01-01T10:00:00""}],
              ""Lnl_Badge"":[{""BADGEKEY"":11,""ID"":1001,""PERSONID"":1,""STATUS"":1,""TYPE"":1,""ACTIVATE"":""2024-01-01T00:00:00"",""DEACTIVATE"":""2099-01-01T00:00:00"",""LASTCHANGED"":""2024-01-01T10:00:00""},
                             {""BADGEKEY"":12,""ID"":1002,""PERSONID"":2,""STATUS"":2,""TYPE"":1,""ACTIVATE"":""2024-01-01T00:00:00"",""DEACTIVATE"":""2099-01-01T00:00:00"",""LASTCHANGED"":""2024-01-01T10:00:00""}],
              ""Lnl_BadgeType"":[{""ID"":1,""NAME"":""Employee"",""BadgeTypeClass"":0}],
              ""Lnl_Panel"":[{""ID"":1,""NAME"":""Panel 1"",""SEGMENTID"":0}],
              ""Lnl_Reader"":[{""PANELID"":1,""READERID"":1,""NAME"":""Front""}],
              ""Lnl_AccessLevel"":[{""ID"":5,""NAME"":""Staff"",""SEGMENTID"":0}],
              ""Lnl_AccessLevelReaderAssignment"":[{""ACCESSLEVELID"":5,""PANELID"":1,""READERID"":1,""TIMEZONEID"":1}],
              ""Lnl_AccessLevelAssignment"":[{""ACCESSLEVELID"":5,""BADGEKEY"":11,""ACTIVATE"":null,""DEACTIVATE"":null}],
              ""Lnl_BadgeStatus"":[{""ID"":1,""NAME"":""Active""},{""ID"":2,""NAME"":""Lost""}]}}")
    End Function

    ''' <summary>
    ''' The user and password match the seed's user_name and password, and the directory id matches
    ''' its one directory, so the sign-in succeeds until a test changes the host's password.
    ''' Occupancies and activities stay off unless a test sets them.
    ''' </summary>
    Private Shared Function Settings(iPort As Integer) As Hashtable
        Return New Hashtable From {{"remote_name", "localhost"}, {"open_access_port", CStr(iPort)}, {"open_access_login", True}, {"user", "sa"}, {"password", "pw"},
                                   {"open_access_directory_id", "id-1"}, {"cardholders_no_visitors", True}, {"get_occupancies", False}, {"get_activities", False}}
    End Function

    <Fact>
    Public Sub SetupFormShowsTheSavedOptionsAndSavesThem()
        ' This instance is made straight from the type registered for ONGUARD and gets the running
        ' manager's guid through its dm_guid setting.
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.ONGUARD)), IDataManager)
        Dim guid As Guid
        StartDataManager(DATAMANAGER_TYPE.ONGUARD, New Hashtable, guid)
        dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"remote_name", "old.example"}, {"open_access_port", 22299}, {"open_access_login", True},
                                          {"subscription_description", "XPressEntry Plant"}, {"page_size", 50}}, modDatabase.GlobalDb())
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtRemoteName", "localhost"}, {"txtUsername", "sa"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        ' The form edits only the remote name and the user, so port 22299, the login flag, the
        ' subscription description and page size 50 must come back as stored, compared as strings
        ' after CStr.
        Assert.Equal({"localhost", "sa", "22299", "True", "XPressEntry Plant", "50"},
                     {ht("remote_name"), ht("user"), CStr(ht("open_access_port")), CStr(ht("open_access_login")), ht("subscription_description"), CStr(ht("page_size"))})
        dm.SetSettings(ht, modDatabase.GlobalDb()) ' saved in OpenAccess mode, the large-data boxes hold their defaults
    End Sub

    <Fact>
    Public Sub FullSyncBringsUsersAndBadgesAndAnActivityReachesTheStandIn()
        ' With an id prefix; Front enters area Lobby, where Ada's logged event of ten minutes ago puts her.
        Dim jSeed = Seed()
        ' Lnl_ReaderEntersArea refers to reader 1 of panel 1 and to area 5 by key strings. The
        ' logged event is at panel 1, device 1, with card 1001 of person 1, so the activity should
        ' land at reader Front in zone Lobby, which the badge_activities assert checks.
        jSeed("instances")("Lnl_Area") = JArray.Parse("[{""ID"":5,""NAME"":""Lobby"",""AREATYPE"":0}]")
        jSeed("instances")("Lnl_ReaderEntersArea") = JArray.Parse("[{""READER"":""Lnl_Reader.PanelID=1,ReaderID=1"",""AREA"":""Lnl_Area.ID=5""}]")
        jSeed("instances")("lnl_loggedEvent") = New JArray(New JObject From {{"SERIALNUMBER", 1}, {"PANELID", 1}, {"DEVICEID", 1}, {"ACCESSRESULT", 2}, {"CARDNUMBER", 1001}, {"PERSONID", 1}, {"TIME", Now.AddMinutes(-10).ToString("s")}})
        Dim host As New cOnGuardStandIn(jSeed)
        host.Start(PORT + 1)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 1)
            ' get_activities and sync_dm_activities are both turned on so the DMActivitySync below
            ' fetches the seeded logged event.
            ht("id_prefix") = "OG" : ht("get_activities") = True : ht("sync_dm_activities") = True
            ht("thread_count") = 0 ' a stored 0 downloads on one thread
            Dim edm = StartDataManager(DATAMANAGER_TYPE.ONGUARD, ht, guid)
            ' The server's status poll makes the data manager's OpenAccess client before any sync.
            Assert.True(edm.GetConnectedStatus(guid, ""))
            ' The full sync runs on a task with a 60 second limit, so a hang fails the test
            ' instead of blocking it. AndAlso runs the activity sync only after the full sync has
            ' returned True.
            Dim tSync = Task.Run(Function() edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.True(tSync.Wait(60000) AndAlso tSync.Result AndAlso edm.RunSyncNow(guid, SyncType.DMActivitySync))
            ' Single fails the test unless exactly one badge activity was stored.
            Assert.Equal("Ada Front Lobby", String.Join(" ", Rows("SELECT u.first_name, r.name, z.name FROM badge_activities a JOIN users u ON u.id = a.user_id JOIN readers r ON r.id = a.reader_id JOIN zones z ON z.id = a.zone_end_id").Rows.Cast(Of DataRow).Single().ItemArray))
            Assert.Equal({"Ada Lovelace", "Alan Turing"}, Rows("SELECT first_name || ' ' || last_name AS n FROM users WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("n"))))
            ' Example: badge 1001 joins employee E1 with an empty invalid column, giving "1001 E1
            ' ", and badge 1002 joins E2 with the status name Lost, giving "1002 E2 Lost".
            ' Ordering by badge number fixes the order of the two parts.
            Assert.Equal("1001 E1 ;1002 E2 Lost", String.Join(";", Rows("SELECT b.badge_no, u.employee_no, b.invalid FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no").Rows.Cast(Of DataRow).Select(Function(r) r("badge_no") & " " & r("employee_no") & " " & r("invalid"))))

            ' Level Staff becomes a group of the same name, and its assignment to badge 11 makes
            ' E1 a member.
            Assert.Equal(1, Rows("SELECT gu.id FROM groups_users gu JOIN groups g ON g.id = gu.group_id JOIN users u ON u.id = gu.user_id WHERE g.name = 'Staff' AND u.employee_no = 'E1'").Rows.Count)
            ' The synced reader keeps its panel's name in external_data, and the outgoing event
            ' below sends that name as Source.
            Assert.Equal(1, Rows("SELECT id FROM readers WHERE name = 'Front' AND external_data = 'Panel 1'").Rows.Count)

            ' Ada's badge at a door whose entry reader is the synced "Front" of "Panel 1" goes to the host as an incoming event.
            Dim sErr As String = ""
            Dim iReader = Rows("SELECT id FROM readers WHERE name = 'Front'").Rows(0)(0)
            ' Zone ids 1 and 2 are used as they stand. The door's external entry reader is the
            ' synced reader's id written as text, which links the activity below to panel 1's
            ' Front.
            Assert.True(modDatabase.GlobalDb().ExecuteNonQuery("INSERT INTO doors (name, zone_1_id, zone_2_id, external_entry_reader_id) VALUES ('Front', 1, 2, '" & iReader & "')", sErr) > 0, sErr)
            Dim ba As New BadgeActivityData With {.door_id = Rows("SELECT id FROM doors WHERE name = 'Front'").Rows(0)(0), .badge_no = "1001", .zone_start_id = 1, .zone_end_id = 2, .entry_granted = True, .timestamp = Now}
            ' ACT_SENT is the result expected once the activity has been handed to the host, which
            ' then lists the call in its executed_methods store.
            Assert.Equal(ACTIVITY_RESULT.ACT_SENT, edm.GetInternalDM(guid).AddActivity(ba, Nothing, sErr))
            ' Index 0 is read, so the test relies on this being the first method the host
            ' recorded.
            Dim ev = host.Store("executed_methods")(0)
            Assert.Equal({"SendIncomingEvent", "Panel 1", "Front", "1001", "True"},
                         {CStr(ev("method_name")), CStr(ev("in_parameter_value_map")("Source")), CStr(ev("in_parameter_value_map")("Device")), CStr(ev("in_parameter_value_map")("BadgeID")), CStr(ev("in_parameter_value_map")("IsAccessGrant"))})

            ' Alan's badge now comes without its DEACTIVATE, and the badge read stops there: the full sync and the badge list's
            ' own sync say so, and neither takes the badge that was not read for one deleted on the host.
            CType(host.Store("instances")("Lnl_Badge")(1), JObject).Remove("DEACTIVATE")
            Assert.False(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.False(edm.GetInternalDM(guid).UpdateSingleTable(Nothing, DataManagerBase.modDataManagerEnums.LISTS.BADGE_TYPES, False, sErr))
            ' Two undeleted rows mean that neither failed sync soft-deleted badge 12.
            Assert.Equal(2, Rows("SELECT id FROM badges WHERE deleted_at IS NULL").Rows.Count)
        Finally
            host.Stop()
        End Try
    End Sub

    ' A hardware event pushed through the event bridge is queued and becomes a badge activity of Ada's badge at the synced
    ' reader (the plug-in names no door for it).
    <Fact>
    Public Sub AnEventPushedThroughTheEventBridgeBecomesABadgeActivity()
        Dim host As New cOnGuardStandIn(Seed())
        host.Start(PORT + 3)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 3)
            ' Only the DM activity sync flag is added here; get_activities stays False from
            ' Settings, so the activity can come only from the pushed event.
            ht("sync_dm_activities") = True
            Dim edm = StartDataManager(DATAMANAGER_TYPE.ONGUARD, ht, guid)
            Assert.True(edm.GetConnectedStatus(guid, ""))
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim dm = DirectCast(edm.GetInternalDM(guid), cBaseDataManager)
            dm.StartWatchingTables()
            host.PushEvent(JObject.Parse("{'business_event_class':'hardware_event','serial_number':77,'controller_id':1,'device_id':1,'access_granted_entry_made':true,'badge_id':1001,'timestamp':1769932800000}"))
            Dim sw = Stopwatch.StartNew()
            ' This polls every 100 ms for up to 30 seconds because the event is queued on another
            ' thread; a timeout leaves the queue empty, and the assert below then fails.
            While Rows("SELECT id FROM software_event_queue").Rows.Count = 0 AndAlso sw.ElapsedMilliseconds < 30000
                Threading.Thread.Sleep(100)
            End While
            ' Watching stops before processing, so nothing new is queued while
            ' ProcessSoftwareEvents reads the queue.
            dm.StopWatchingTables()
            dm.ProcessSoftwareEvents() ' what 042's software-event timer runs
            ' Example: the stored external id "77_1" is the serial number 77 followed by a 1, the
            ' value that both controller_id and device_id carry here. Controller 1, device 1 is
            ' the synced reader Front.
            Assert.Equal("1001 E1 Front 77_1", CStr(Assert.Single(Rows("SELECT a.badge_no || ' ' || u.employee_no || ' ' || r.name || ' ' || a.external_id FROM badge_activities a JOIN users u ON u.id = a.user_id JOIN readers r ON r.id = a.reader_id").Rows.Cast(Of DataRow)())(0)))
        Finally
            host.Stop()
        End Try
    End Sub

    ' A badge change pushed through the event bridge, with the SRS custom access levels on, reaches the badge even
    ' though the badge's holder has no custom field values.
    <Fact>
    Public Sub ABadgeChangeWithCustomAccessLevelsOnReachesABadgeWithoutCustomFields()
        Dim host As New cOnGuardStandIn(Seed())
        host.Start(PORT + 5)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 5)
            ht("custom_access_levels") = True
            Dim edm = StartDataManager(DATAMANAGER_TYPE.ONGUARD, ht, guid)
            Assert.True(edm.GetConnectedStatus(guid, ""))
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim dm = DirectCast(edm.GetInternalDM(guid), cBaseDataManager)
            dm.StartWatchingTables()
            ' The modify event keeps BADGEKEY 11 but carries ID 1005, so the existing badge is
            ' matched by its key and given a new badge number.
            host.PushEvent(JObject.Parse("{'business_event_class':'software_event','software_event_object_type':'Badge','software_event_operation':'modify','new_properties':{'BADGEKEY':11,'ID':1005,'PERSONID':1,'STATUS':1,'TYPE':1,'ACTIVATE':1704067200000,'DEACTIVATE':4070908800000,'LASTCHANGED':'2024-02-01T10:00:00'}}"))
            Dim sw = Stopwatch.StartNew()
            While Rows("SELECT id FROM software_event_queue").Rows.Count = 0 AndAlso sw.ElapsedMilliseconds < 30000
                Threading.Thread.Sleep(100)
            End While
            dm.StopWatchingTables()
            dm.ProcessSoftwareEvents()
            ' The query has no deleted_at filter, so Single proves that the change replaced badge
            ' 1001's number rather than adding a second badge for E1.
            Assert.Equal("1005", CStr(Assert.Single(Rows("SELECT b.badge_no FROM badges b JOIN users u ON u.id = b.user_id WHERE u.employee_no = 'E1'").Rows.Cast(Of DataRow)())(0)))
        Finally
            host.Stop()
        End Try
    End Sub

    ' With OpenAccess, a fingerprint check of everyone (no list of people) finds Ada's fingerprint on the host and keeps it.
    <Fact>
    Public Sub AFingerprintCheckOfEveryoneBringsTheHostsFingerprints()
        Dim jSeed = Seed()
        ' OBJECTTYPE 8 matches the fingerprint_type_ids set below, and PERSONID 1 ties the object
        ' to the first cardholder.
        jSeed("instances")("Lnl_MultimediaObject") = JArray.Parse("[{""PERSONID"":1,""OBJECTTYPE"":8,""DATATYPE"":2,""LASTCHANGED"":""2024-01-01T10:00:00"",""Data"":{""data"":""AQID""}}]")
        Dim host As New cOnGuardStandIn(jSeed)
        host.Start(PORT + 6)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 6)
            ht("fingerprint_type_ids") = "8"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.ONGUARD, ht, guid)
            Assert.True(edm.GetConnectedStatus(guid, ""))
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim sErr As String = ""
            ' The call is late bound through CObj, and passing Nothing for the list of people
            ' makes it check everyone.
            Assert.True(CObj(edm.GetInternalDM(guid)).CheckForUpdatedFingerprintsAndUpdate(Nothing, sErr), sErr)
            Assert.Equal("1_2 Ada", CStr(Assert.Single(Rows("SELECT f.external_id || ' ' || u.first_name FROM fingerprints f JOIN users u ON u.id = f.user_id").Rows.Cast(Of DataRow)())(0)))
        Finally
            host.Stop()
        End Try
    End Sub

    ' The full sync's read of the synced users fails (the table is away just then): the sync says so, and the
    ' picture check of a user queued afterwards still runs.
    <Fact>
    Public Sub AFullSyncWhoseUserReadFailsStillChecksQueuedUsersAfterwards()
        Dim host As New cOnGuardStandIn(Seed())
        host.Start(PORT + 4)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 4)
            ' new_pictures_function is on; the wait below depends on the queued user being picked
            ' up and removed from LNL_UpdatedUsers.
            ht("new_pictures_function") = True
            Dim edm = StartDataManager(DATAMANAGER_TYPE.ONGUARD, ht, guid)
            Assert.True(edm.GetConnectedStatus(guid, ""))
            AddHandler DirectCast(edm.GetInternalDM(guid), cBaseDataManager).LoggedEvent,
                Sub(g, sMsg, l)
                    ' When the log shows the full sync's read of users' external ids, the users
                    ' table is renamed away, so that read fails while the sync is running.
                    If sMsg.StartsWith("SQL Query: SELECT external_id from users") Then modDatabase.GlobalDb().ExecuteNonQuery("ALTER TABLE users RENAME TO users_away")
                End Sub
            Assert.False(edm.RunSyncNow(guid, SyncType.FullSync))
            ' The table is restored before a user is queued, so the later check can write to users
            ' again.
            modDatabase.GlobalDb().ExecuteNonQuery("ALTER TABLE users_away RENAME TO users")
            modDatabase.GlobalDb().ExecuteNonQuery("INSERT INTO LNL_UpdatedUsers (PERSONID) VALUES (1)")
            Dim sw = Stopwatch.StartNew()
            ' This polls for up to 20 seconds until the queued row is gone; a row still there
            ' means the check stopped after the failed sync.
            While Rows("SELECT ID FROM LNL_UpdatedUsers").Rows.Count > 0 AndAlso sw.ElapsedMilliseconds < 20000
                Threading.Thread.Sleep(200)
            End While
            Assert.Equal(0, Rows("SELECT ID FROM LNL_UpdatedUsers").Rows.Count)
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDownOrRefusesTheLogin()
        Dim host As New cOnGuardStandIn(Seed())
        host.Start(PORT + 2)
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.ONGUARD, Settings(PORT + 2), guid)
        Try
            Assert.True(edm.GetConnectedStatus(guid, ""))
            ' The password is changed in the host's live Store, so the next sign-in is refused.
            host.Store("password") = "other"
            Assert.False(edm.GetConnectedStatus(guid, ""))
        Finally
            host.Stop()
        End Try
        ' After Stop nothing listens on the port, so the status is False for a host that is down.
        Assert.False(edm.GetConnectedStatus(guid, ""))
    End Sub

    ' DataConduIT's watcher sees a badge made and then deleted on the host: the deletion is queued as a removal.
    <Fact>
    Public Sub ABadgeDeletedOnTheHostIsQueuedAsARemoval()
        Dim guid As Guid
        ' A WMI namespace takes the place of the port settings here, and activity_software_events
        ' is turned off.
        Dim edm = StartDataManager(DATAMANAGER_TYPE.ONGUARD, New Hashtable From {{"remote_name", "localhost"}, {"namespace", "\\localhost\root\OnGuard"}, {"activity_software_events", False}}, guid)
        ' The namespace is created before watching starts, by putting a __Namespace instance named
        ' OnGuard into root.
        Dim ns = New Management.ManagementClass(New Management.ManagementScope("\\localhost\root", Nothing), New Management.ManagementPath("__Namespace"), Nothing).CreateInstance()
        ns("Name") = "OnGuard"
        ns.Put()
        Dim dm = DirectCast(edm.GetInternalDM(guid), cBaseDataManager)
        dm.StartWatchingTables()
        Dim badge = New Management.ManagementClass(New Management.ManagementScope("\\localhost\root\OnGuard", Nothing), New Management.ManagementPath("Lnl_Badge"), Nothing).CreateInstance()
        badge("BADGEKEY") = 21 : badge("ID") = 2001 : badge("PERSONID") = 1
        Dim sw = Stopwatch.StartNew()
        While Rows("SELECT id FROM software_event_queue").Rows.Count = 0 AndAlso sw.ElapsedMilliseconds < 30000
            badge.Put() ' again until the watcher, which starts on a thread of its own, has seen it
            Threading.Thread.Sleep(200)
        End While
        badge.Delete()
        sw.Restart()
        ' After the delete, this waits up to 10 seconds for a queued row with remove_event set.
        While Rows("SELECT id FROM software_event_queue WHERE remove_event <> 0").Rows.Count = 0 AndAlso sw.ElapsedMilliseconds < 10000
            Threading.Thread.Sleep(100)
        End While
        dm.StopWatchingTables()
        ' Exactly one removal must be queued, even though the badge was put several times.
        Assert.Equal(1, Rows("SELECT id FROM software_event_queue WHERE remove_event <> 0").Rows.Count)
    End Sub

    <Fact>
    Public Sub DataConduITStatusReportsTheNamespaceAndAHostThatIsDown()
        Dim guid As Guid
        Dim ht As New Hashtable From {{"remote_name", "localhost"}, {"namespace", "\\localhost\root\OnGuard"}}
        Dim edm = StartDataManager(DATAMANAGER_TYPE.ONGUARD, ht, guid)
        ' The host's namespace is made as WMI makes one: a __Namespace put into root.
        Dim ns = New Management.ManagementClass(New Management.ManagementScope("\\localhost\root", Nothing), New Management.ManagementPath("__Namespace"), Nothing).CreateInstance()
        ns("Name") = "OnGuard"
        ns.Put()
        Assert.True(edm.GetConnectedStatus(guid, ""))
        ' Names under .invalid never resolve, so this namespace path points at a host that cannot
        ' be reached.
        ht("namespace") = "\\onguard-down.invalid\root\OnGuard"
        ' SetSettings on the internal data manager applies the changed namespace; the Hashtable is
        ' the same one the manager was started with.
        edm.GetInternalDM(guid).SetSettings(ht, modDatabase.GlobalDb())
        Assert.False(edm.GetConnectedStatus(guid, ""))
    End Sub
End Class
