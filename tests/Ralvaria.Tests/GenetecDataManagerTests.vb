' Runs the GENETEC data manager against a directory held in a JSON file written by NewDirectory,
' and, for the RIO tests, against a cGenetecRIOStandIn server. The directory file is both input
' and output. Tests edit it to add door activities or rename a cardholder, Genetec.Sdk.Engine.Push
' sends events tied to it, and raised custom events are read back from it. Each test makes its own
' file, runs a full sync before any activity or event check, and reads results with Rows. The RIO
' tests trust the RIO server's certificate and remove that trust in Finally.
Imports System.IO
Imports DataManagerBase
Imports Newtonsoft.Json.Linq
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

Public Class GenetecDataManagerTests

    ' The Security Center Directory (stubs/Genetec) as a JSON file: Ada (photo, Wiegand 26 card 12/1001) and Alan (CSN
    ' card 1234ABCD) on access rule "Staff" (schedule "Office hours", both sides of door "Front"), custom event "XPE Granted";
    ' a spare card 12/1002 belongs to no one.
    Private Shared Function NewDirectory() As String
        ' A new file is made on each call in the temp folder, named with a hex Guid, so tests
        ' never share a directory.
        Dim sFile = Path.Combine(Path.GetTempPath(), "gsc_" & Guid.NewGuid().ToString("N") & ".json")
        ' The JSON has no spaces after its colons, and the rename test's String.Replace relies on
        ' matching that exact text. Entities refer to each other by guid: the access rule lists
        ' both cardholders and both access points, each access point names its door and side, and
        ' the spare card has no cardholder.
        File.WriteAllText(sFile, "{""users"":[{""name"":""admin"",""password"":""pw""}], ""custom_events"":[{""id"":101,""name"":""XPE Granted""}], ""entities"":[
          {""guid"":""00000000-0000-0000-0000-0000000000a1"",""type"":""Cardholder"",""name"":""Ada"",""first_name"":""Ada"",""last_name"":""Lovelace"",""picture"":""" & Convert.ToBase64String(Jpeg()) & """,""access_rules"":[""00000000-0000-0000-0000-0000000000e1""]},
          {""guid"":""00000000-0000-0000-0000-0000000000a2"",""type"":""Cardholder"",""name"":""Alan"",""first_name"":""Alan"",""last_name"":""Turing"",""access_rules"":[""00000000-0000-0000-0000-0000000000e1""]},
          {""guid"":""00000000-0000-0000-0000-0000000000c1"",""type"":""Credential"",""name"":""Ada card"",""cardholder"":""00000000-0000-0000-0000-0000000000a1"",""format"":{""kind"":""standard"",""facility"":12,""card"":1001}},
          {""guid"":""00000000-0000-0000-0000-0000000000c2"",""type"":""Credential"",""name"":""Alan card"",""cardholder"":""00000000-0000-0000-0000-0000000000a2"",""format"":{""kind"":""csn32"",""card"":305441741}},
          {""guid"":""00000000-0000-0000-0000-0000000000c3"",""type"":""Credential"",""name"":""Spare card"",""format"":{""kind"":""standard"",""facility"":12,""card"":1002}},
          {""guid"":""00000000-0000-0000-0000-0000000000e1"",""type"":""AccessRule"",""name"":""Staff"",""members"":[""00000000-0000-0000-0000-0000000000a1"",""00000000-0000-0000-0000-0000000000a2""],
           ""access_points"":[""00000000-0000-0000-0000-0000000000b1"",""00000000-0000-0000-0000-0000000000b2""],""schedule"":""00000000-0000-0000-0000-0000000000f1""},
          {""guid"":""00000000-0000-0000-0000-0000000000f1"",""type"":""Schedule"",""name"":""Office hours"",""coverage"":{""start"":""08:00"",""end"":""17:00"",""days"":[1,2,3,4,5]}},
          {""guid"":""00000000-0000-0000-0000-0000000000d1"",""type"":""Door"",""name"":""Front"",""door_sides"":[""00000000-0000-0000-0000-0000000000b1"",""00000000-0000-0000-0000-0000000000b2""]},
          {""guid"":""00000000-0000-0000-0000-0000000000b1"",""type"":""AccessPoint"",""name"":""In"",""door"":""00000000-0000-0000-0000-0000000000d1"",""side"":""Alpha""},
          {""guid"":""00000000-0000-0000-0000-0000000000b2"",""type"":""AccessPoint"",""name"":""Out"",""door"":""00000000-0000-0000-0000-0000000000d1"",""side"":""Omega""},
          {""guid"":""00000000-0000-0000-0000-000000000051"",""type"":""Area"",""name"":""Office""}]}")
        Return sFile
    End Function

    Private Shared Function Settings(sDirectory As String, Optional sPassword As String = "pw") As Hashtable
        ' cardholder_event names the custom event to raise, matching the directory's XPE Granted
        ' with id 101. RIO stays off unless a test turns it on.
        Return New Hashtable From {{"server", sDirectory}, {"username", "admin"}, {"password", sPassword}, {"rio_enabled", False}, {"cardholder_event", "XPE Granted"}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.GENETEC)), IDataManager)
        Dim guid As Guid
        ' The engine started with an empty Hashtable is used only for the guid, which is passed to
        ' the bare plug-in as dm_guid.
        StartDataManager(DATAMANAGER_TYPE.GENETEC, New Hashtable, guid)
        dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"server", "old.json"}, {"rio_enabled", False}}, modDatabase.GlobalDb())
        Dim sDirectory = NewDirectory()
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtServer", sDirectory}, {"txtUsername", "admin"}, {"txtPassword", "pw"}, {"txtCardholderEvent", "XPE Granted"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        ' rio_enabled is compared through ToString, so it reads False whether it is stored as a
        ' Boolean or as text.
        Assert.Equal({sDirectory, "admin", "pw", "XPE Granted", "False"}, {ht("server"), ht("username"), ht("password"), ht("cardholder_event"), ht("rio_enabled").ToString()})
        ' Applying the saved settings and then checking the status shows that they are enough to
        ' log on to the new directory file.
        dm.SetSettings(ht, modDatabase.GlobalDb())
        Assert.True(dm.GetStatus(""))
    End Sub

    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsReadersAndDoorsIntoTheProgramDatabase()
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.GENETEC, Settings(NewDirectory()), guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        ' Badges are joined to users, so the spare card, which has no cardholder, is absent. Ada's
        ' standard card gives badge 1001 with facility 12. Alan's csn32 card gives badge 1234ABCD
        ' with no facility code, which IFNULL turns into the trailing empty item.
        Assert.Equal("Ada Lovelace 1001 12;Alan Turing 1234ABCD ", String.Join(";", Rows("SELECT u.first_name, u.last_name, b.badge_no, IFNULL(b.facility_code, '') FROM users u JOIN badges b ON b.user_id = u.id ORDER BY u.first_name").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
        ' The picture is matched to Ada through a shared external_id rather than through a user
        ' id.
        Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.external_id = p.external_id WHERE u.first_name = 'Ada'").Rows.Count)
        Assert.Equal(2, Rows("SELECT gu.id FROM groups_users gu JOIN groups g ON g.id = gu.group_id WHERE g.name = 'Staff' AND gu.deleted_at IS NULL").Rows.Count)
        ' Each access point becomes a reader named door : access point, and the access rule links
        ' both readers to the group.
        Assert.Equal({"Front : In", "Front : Out"}, Rows("SELECT r.name FROM groups_readers gr JOIN readers r ON r.id = gr.reader_id ORDER BY r.name").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))))
        ' The Alpha side, In, becomes the door's entry reader, and the Omega side, Out, becomes
        ' its exit reader.
        Assert.Equal("Front Front : In Front : Out", String.Join(" ", Rows("SELECT d.name, ri.name, ro.name FROM doors d JOIN readers ri ON ri.id = d.external_entry_reader_id JOIN readers ro ON ro.id = d.external_exit_reader_id").Rows(0).ItemArray))
        ' The Office hours schedule with days 1 to 5 yields one interval that covers Monday and
        ' not Sunday.
        Assert.Equal(1, Rows("SELECT id FROM timezone_intervals WHERE monday = 1 AND sunday = 0").Rows.Count)
    End Sub

    <Fact>
    Public Sub AddActivityRaisesTheCustomEventInTheDirectory()
        Dim sDirectory = NewDirectory()
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.GENETEC, Settings(sDirectory), guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        ' This cross joins Ada's user and badge with the one synced door; external_entry_reader_id
        ' is that door's In reader.
        Dim r = Rows("SELECT u.id, b.id, d.id, d.external_entry_reader_id FROM users u JOIN badges b ON b.user_id = u.id, doors d WHERE u.first_name = 'Ada' AND d.external_id IS NOT NULL").Rows(0)
        Dim sErr = ""
        Dim act As New BadgeActivityData With {.user_id = CInt(r(0)), .badge_id = CInt(r(1)), .badge_no = "1001", .door_id = CInt(r(2)), .reader_id = CInt(r(3)), .entry_granted = True, .timestamp = Date.UtcNow}
        Assert.Equal(ACTIVITY_RESULT.ADDED_ACTIVITY, edm.GetInternalDM(guid).AddActivity(act, Nothing, sErr))
        ' The file is read again from disk because raising the event writes it into the file's
        ' raised_events list. Single fails unless exactly one event was raised.
        Dim ev = JObject.Parse(File.ReadAllText(sDirectory))("raised_events").Single()
        ' Custom event 101 is the directory's XPE Granted, the source is Ada's cardholder guid,
        ' and the message names the cardholder, badge number, reader and door.
        Assert.Equal({"101", "00000000-0000-0000-0000-0000000000a1", "Cardholder: Ada Lovelace Badge: 1001 Reader: Front : In Door: Front"}, {CStr(ev("custom_event_id")), CStr(ev("source")), CStr(ev("message"))})
    End Sub

    ' With an id prefix: Ada's card granted at the door's "In" side lands on her, her badge, that reader and the door.
    <Fact>
    Public Sub PulledDoorActivityCarriesItsUserBadgeReaderAndDoor()
        Dim sDirectory = NewDirectory()
        Dim guid As Guid
        Dim ht = Settings(sDirectory)
        ' With prefix GE the synced ids carry it, and sync_dm_activities lets DMActivitySync pull
        ' the file's door activities.
        ht("id_prefix") = "GE" : ht("sync_dm_activities") = True
        Dim edm = StartDataManager(DATAMANAGER_TYPE.GENETEC, ht, guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        Dim j = JObject.Parse(File.ReadAllText(sDirectory))
        ' The activity is added after the full sync and dated five minutes back. It names door d1,
        ' access point b1 (In), credential c1 and Ada, all by guid.
        j("door_activities") = New JArray(New JObject From {{"Timestamp", Now.AddMinutes(-5)}, {"EventType", 1}, {"SourceGuid", "00000000-0000-0000-0000-0000000000d1"},
            {"APGuid", "00000000-0000-0000-0000-0000000000b1"}, {"CredentialGuid", "00000000-0000-0000-0000-0000000000c1"}, {"CardholderGuid", "00000000-0000-0000-0000-0000000000a1"}})
        ' The activity is written back so that the directory, which is read from this file, holds
        ' the new door activity.
        File.WriteAllText(sDirectory, j.ToString())
        Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
        ' Exactly one activity was pulled, and it is linked through the prefixed ids to Ada, badge
        ' 1001, reader Front : In and door Front.
        Assert.Equal("Ada 1001 Front : In Front", String.Join(" ", Rows("SELECT u.first_name, b.badge_no, r.name, d.name FROM badge_activities a JOIN users u ON u.id = a.user_id JOIN badges b ON b.id = a.badge_id JOIN readers r ON r.id = a.reader_id JOIN doors d ON d.id = a.door_id").Rows.Cast(Of DataRow)().Single().ItemArray))
    End Sub

    ' While the host watches: Alan's card granted at the door's "Out" side, pushed by the Directory, is queued and becomes
    ' his activity at that reader; Ada renamed in the Directory and pushed as changed is queued and synced.
    <Fact>
    Public Sub EventsPushedByTheDirectoryWhileWatchingAreQueuedAndLandAsActivityAndChangedUser()
        Dim sDirectory = NewDirectory()
        Dim guid As Guid
        Dim ht = Settings(sDirectory)
        ht("sync_dm_activities") = True : ht("cardholder_events") = True
        Dim edm = StartDataManager(DATAMANAGER_TYPE.GENETEC, ht, guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        Dim dm = DirectCast(edm.GetInternalDM(guid), cBaseDataManager)
        ' Both pushes below happen between StartWatchingTables and StopWatchingTables.
        dm.StartWatchingTables()
        ' This pushes Alan's credential c2 granted at access point b2, the Out side of Front, one
        ' minute ago.
        Genetec.Sdk.Engine.Push(sDirectory, JObject.Parse("{'type':'AccessGranted','source':'00000000-0000-0000-0000-0000000000a2','timestamp':'" & Now.AddMinutes(-1).ToString("o") & "',
            'access_point':'00000000-0000-0000-0000-0000000000b2','door_side':'00000000-0000-0000-0000-0000000000b2','credentials':['00000000-0000-0000-0000-0000000000c2']}"))
        ' The file is edited before the push, so the changed cardholder read after it has the last
        ' name King. The Replace depends on the compact text that NewDirectory wrote.
        File.WriteAllText(sDirectory, File.ReadAllText(sDirectory).Replace("""last_name"":""Lovelace""", """last_name"":""King"""))
        Genetec.Sdk.Engine.Push(sDirectory, JObject.Parse("{'entity':'00000000-0000-0000-0000-0000000000a1'}"))
        dm.StopWatchingTables()
        ' The queue holds one entry per push in push order: the activity first, then the user
        ' change.
        Assert.Equal({CInt(LISTS.ACTIVITIES), CInt(LISTS.USERS)}, Rows("SELECT type FROM software_event_queue ORDER BY id").Rows.Cast(Of DataRow)().Select(Function(r) CInt(r(0))))
        dm.ProcessSoftwareEvents() ' what 042's software-event timer runs
        ' Processing the queue turns Alan's event into one activity at the Out reader, with his
        ' badge 1234ABCD.
        Assert.Equal("Alan 1234ABCD Front : Out Front", String.Join(" ", Rows("SELECT u.first_name, b.badge_no, r.name, d.name FROM badge_activities a JOIN users u ON u.id = a.user_id JOIN badges b ON b.id = a.badge_id JOIN readers r ON r.id = a.reader_id JOIN doors d ON d.id = a.door_id").Rows.Cast(Of DataRow)().Single().ItemArray))
        Assert.Equal("King", CStr(Rows("SELECT last_name FROM users WHERE first_name = 'Ada'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub AnActivityWithRIOEnabledGoesToTheRIOServerAsAnOfflineDecision()
        ' The RIO server has one rio/riopw login and one interface, Front, which is the name the
        ' Front door is sent under.
        Dim rio As New GenetecRIOStandIn.cGenetecRIOStandIn(JObject.Parse("{""users"":[{""name"":""rio"",""password"":""riopw""}],""interfaces"":[""Front""],""updates"":[]}"))
        rio.Start(22510)
        TrustStandInCert()
        Try
            Dim guid As Guid, ht = Settings(NewDirectory())
            ht("rio_enabled") = True : ht("rio_server") = "localhost:22510" : ht("rio_username") = "rio" : ht("rio_password") = "riopw"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.GENETEC, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim r = Rows("SELECT u.id, b.id, d.id, d.external_entry_reader_id FROM users u JOIN badges b ON b.user_id = u.id, doors d WHERE u.first_name = 'Ada' AND d.external_id IS NOT NULL").Rows(0)
            ' rio_door_list takes the program's id for the synced door, which is known only after
            ' the full sync, so the settings are applied again.
            ht("rio_door_list") = CStr(r(2))
            edm.GetInternalDM(guid).SetSettings(ht, modDatabase.GlobalDb())
            Dim sErr = ""
            Dim act As New BadgeActivityData With {.user_id = CInt(r(0)), .badge_id = CInt(r(1)), .badge_no = "1001", .door_id = CInt(r(2)), .reader_id = CInt(r(3)), .entry_granted = True, .timestamp = Date.UtcNow, .full_text = "scan?enter_exit=1&raw_badge_data=0x1A0307D3"}
            Assert.Equal(ACTIVITY_RESULT.ADDED_ACTIVITY, edm.GetInternalDM(guid).AddActivity(act, Nothing, sErr))
            Dim x = XElement.Parse(CStr(rio.Store("updates").Single()))
            ' The update XML must have exactly one element of each listed name, compared in the
            ' order listed; Single fails if one is missing or repeated.
            Assert.Equal({"Front", "R1", "26", "000307D3", "True"}, {"Interface", "Reader", "BitCount", "CardCode", "Granted"}.Select(Function(s) x.Descendants(s).Single().Value))
            ' With rio_accept_untrusted_cert, RIO is reached (on a new connection) although the machine no longer trusts its
            ' certificate, and the process's own certificate check stays as it was.
            Dim cb = System.Net.ServicePointManager.ServerCertificateValidationCallback
            UntrustStandInCert()
            ht("rio_server") = "127.0.0.1:22510" : ht("rio_accept_untrusted_cert") = True
            edm.GetInternalDM(guid).SetSettings(ht, modDatabase.GlobalDb())
            Assert.Equal(ACTIVITY_RESULT.ADDED_ACTIVITY, edm.GetInternalDM(guid).AddActivity(act, Nothing, sErr))
            ' There are now two updates, one from each AddActivity call.
            Assert.Equal(2, rio.Store("updates").Count())
            Assert.Same(cb, System.Net.ServicePointManager.ServerCertificateValidationCallback)
        Finally
            ' The trust is removed again in Finally, so the machine stops trusting the certificate
            ' even if an assert fails before the earlier UntrustStandInCert.
            UntrustStandInCert()
            rio.Stop()
        End Try
    End Sub

    ' Started by the host with RIO on, the plug-in posts each door of rio_door_list to RIO as connected, a round a second
    ' (rio_reader_timeout 0), until the host stops it.
    <Fact>
    Public Sub WithRIOEnabledTheRunningPluginPostsItsDoorsAsConnectedUntilStopped()
        Dim rio As New GenetecRIOStandIn.cGenetecRIOStandIn(JObject.Parse("{""users"":[{""name"":""rio"",""password"":""riopw""}],""interfaces"":[""Front""],""updates"":[]}"))
        ' This returns a copy of the posted updates taken under the store's lock, because the
        ' running plug-in posts while the test thread polls.
        Dim Updates = Function()
                          SyncLock rio.Store
                              Return rio.Store("updates").Values(Of String)().ToArray()
                          End SyncLock
                      End Function
        rio.Start(24700)
        TrustStandInCert()
        Try
            Dim guid As Guid, ht = Settings(NewDirectory())
            ht("rio_enabled") = True : ht("rio_server") = "localhost:24700" : ht("rio_username") = "rio" : ht("rio_password") = "riopw" : ht("rio_all_doors_online") = True
            Dim edm = StartDataManager(DATAMANAGER_TYPE.GENETEC, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' This is the synced door's program id, which is known only after the full sync.
            ht("rio_door_list") = CStr(Rows("SELECT id FROM doors WHERE external_id IS NOT NULL").Rows(0)(0))
            ' Start runs the plug-in from SettingsList, so the door list must be put there first.
            edm.SettingsList = New List(Of Hashtable) From {ht}
            edm.Start("")
            Dim sw = Stopwatch.StartNew()
            ' The loop polls every 100 ms, for up to 10 seconds, until the first update is posted.
            While Updates().Length = 0 AndAlso sw.ElapsedMilliseconds < 10000 : Threading.Thread.Sleep(100) : End While
            ' Dispose stops the running plug-in; its first post must mark the Front interface as
            ' connected.
            edm.Dispose()
            Assert.Equal("<Request><BusUpdate><SetConnected><Interface>Front</Interface><IsConnected>True</IsConnected></SetConnected></BusUpdate></Request>", Updates().FirstOrDefault())
            Dim iPosted = Updates().Length
            ' 2.5 seconds spans more than two one-second rounds, so an unchanged count shows that
            ' posting stopped with Dispose.
            Threading.Thread.Sleep(2500)
            Assert.Equal(iPosted, Updates().Length)
        Finally
            UntrustStandInCert()
            rio.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsADirectoryThatIsDownOrRefusesTheLogon()
        Dim sDirectory = NewDirectory()
        Dim guid, g2 As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.GENETEC, Settings(sDirectory), guid)
        Assert.True(edm.GetConnectedStatus(guid, ""))
        ' A second engine on the same file with the wrong password is refused.
        Assert.False(StartDataManager(DATAMANAGER_TYPE.GENETEC, Settings(sDirectory, "wrong"), g2).GetConnectedStatus(g2, ""))
        ' Once the file is deleted, the first engine, which was connected before, reads false.
        File.Delete(sDirectory)
        Assert.False(edm.GetConnectedStatus(guid, ""))
    End Sub

End Class
