Imports System.IO
Imports DataManagerBase
Imports Newtonsoft.Json.Linq
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

Public Class SpicaDataManagerTests

    Private Const PORT As Integer = 21330

    ''' <summary>
    ''' Reads the seed from the test output directory before listening, so the host already holds
    ''' the seeded records when the first request arrives; the caller must Stop it.
    ''' </summary>
    Private Shared Function StartStandIn(iPort As Integer) As cSpicaHost
        Dim host As New cSpicaHost
        host.Load(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SpicaSeed.json")))
        host.Start(iPort)
        Return host
    End Function

    ''' <summary>
    ''' The full-sync test expects a picture row with enablePictures on; validate_ssl False switches
    ''' off certificate checks.
    ''' </summary>
    Private Shared Function Settings(iPort As Integer) As Hashtable
        Return New Hashtable From {{"serverip", "127.0.0.1"}, {"spaceApiPort", CStr(iPort)}, {"spaceApiGuid", "5f1e2d3c-0000-4000-8000-00000000a001"},
                                   {"username", "xpe"}, {"password", "spicapass"}, {"validate_ssl", False}, {"enablePictures", True}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        ' The form runs on a fresh plugin instance; StartDataManager with empty settings only
        ' supplies a guid for it to point at.
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.SPICA)), IDataManager)
        Dim guid As Guid
        StartDataManager(DATAMANAGER_TYPE.SPICA, New Hashtable, guid)
        ' sessionTimeout has no text box in the dictionary below, so it should come back unchanged
        ' as "20"; serverip "old.example" should be replaced by the entered value.
        dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"serverip", "old.example"}, {"sessionTimeout", 20}}, modDatabase.GlobalDb())
        ' Keys are control names whose text is set before btnOK is pressed; OK is the only answer
        ' accepted.
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtServerIP", "127.0.0.1"}, {"txtSpaceAPI", CStr(PORT)}, {"txtUserName", "xpe"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        ' A table saved before the certificate setting existed keeps certificates checked, as the manager does.
        Assert.Equal({"127.0.0.1", CStr(PORT), "xpe", "20", "True"}, {ht("serverip"), ht("spaceApiPort"), ht("username"), CStr(ht("sessionTimeout")), CStr(ht("validate_ssl"))})
    End Sub

    ' With an id prefix the stored ids carry it, and the links are found through them.
    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndReadersIntoTheProgramDatabaseAndActivityReachesSpica()
        Dim host = StartStandIn(PORT)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT)
            ' Given without the underscore: the stored ids below read "SP_u1", so the manager adds
            ' "_" between prefix and host id.
            ht("id_prefix") = "SP"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.SPICA, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' Ordered by external_id, so SP_u1 (Ada) comes before SP_u2 (Alan).
            Assert.Equal({"Ada Lovelace", "Alan Turing"}, Rows("SELECT first_name || ' ' || last_name AS n FROM users WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("n"))))
            Assert.Equal("5001 SP_u1;5002 SP_u2", String.Join(";", Rows("SELECT b.badge_no || ' ' || u.external_id FROM badges b JOIN users u ON u.id = b.user_id ORDER BY 1").Rows.Cast(Of DataRow)().Select(Function(r) r(0))))
            Assert.Equal("SP_u1", Rows("SELECT u.external_id FROM pictures p JOIN users u ON u.picture_id = p.id").Rows(0)(0))
            Assert.Equal(2, Rows("SELECT id FROM readers WHERE external_id IN ('SP_r1','SP_r2')").Rows.Count)
            Assert.Equal("Office hours", Rows("SELECT t.name FROM groups_readers gr JOIN timezones t ON t.id = gr.timezone_id WHERE t.external_id = 'SP_7'").Rows(0)(0))
            ' Three reader links in all, and each joins a group and a reader that both exist.
            Assert.Equal(3, Rows("SELECT gr.id FROM groups_readers gr JOIN groups g ON g.id = gr.group_id JOIN readers r ON r.id = gr.reader_id WHERE gr.deleted_at IS NULL").Rows.Count)
            Assert.Equal("SP_u1 Staff;SP_u2 Staff;SP_u2 Stores", String.Join(";", Rows("SELECT u.external_id || ' ' || g.name FROM groups_users gu JOIN users u ON u.id = gu.user_id JOIN groups g ON g.id = gu.group_id ORDER BY 1").Rows.Cast(Of DataRow)().Select(Function(r) r(0))))

            ' Ada badges in at the main entrance door, whose far side the program maps to zone 7.
            Dim iDoor = CInt(Rows("SELECT id FROM doors WHERE external_id = 'SP_r1'").Rows(0)(0))
            Dim sErr As String = ""
            ' Exactly one row must change, proving the door exists; zone_2_id 7 matches the
            ' zone_end_id of the activity below.
            Assert.Equal(1, modDatabase.ExecuteNonQuery("UPDATE doors SET zone_2_id = 7 WHERE id = " & iDoor, sErr))
            Dim act As New BadgeActivityData With {.door_id = iDoor, .zone_end_id = 7, .badge_no = "5001", .timestamp = Date.UtcNow}
            Assert.Equal(ACTIVITY_RESULT.SUCCESS, edm.GetInternalDM(guid).AddActivity(act, Nothing, sErr))
            Dim jEvent = Assert.Single(host.Store("AccessEvent"))
            ' The event names the badge and the host's own reader and controller ids, 101 and C1,
            ' not the prefixed SP_r1.
            Assert.Equal({"5001", "101", "C1"}, {jEvent("BadgeNumber").ToString(), jEvent("ReaderId").ToString(), jEvent("ControllerId").ToString()})
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDownOrRefusesTheLogin()
        Dim host = StartStandIn(PORT + 1)
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.SPICA, Settings(PORT + 1), guid)
        Try
            ' Order matters: connected while the login works, refused after the stored password
            ' changes, and down once the host has stopped.
            Assert.True(edm.GetConnectedStatus(guid, ""))
            host.Store("account")("password") = "changed"
            Assert.False(edm.GetConnectedStatus(guid, ""))
        Finally
            host.Stop()
        End Try
        Assert.False(edm.GetConnectedStatus(guid, ""))
    End Sub

    ' A clocking pushed through the hub is queued in the program database (or in the message queue with enable_msmq)
    ' and becomes a badge activity of Ada and her badge, synced before with an id prefix, at the synced reader and its door, named by Id or LegacyReaderId;
    ' one that gives a reason (DetailedAccessStatus) is a refused one.
    <Fact>
    Public Sub AClockingPushedThroughTheHubIsQueuedAndBecomesABadgeActivity()
        ' Both passes reuse ports 23010/23011; the Finally below stops the host before the next
        ' pass binds them again.
        For Each bMsmq In {False, True}
        Dim host = StartStandIn(23010)
        host.StartHub(23011)
        Try
            Dim guid As Guid
            Dim ht = Settings(23010)
            ' A new private queue name on each run keeps messages from an earlier run out of this
            ' one.
            ht("sync_dm_activities") = True : ht("enable_msmq") = bMsmq : ht("id_prefix") = "SP" : ht("msmq_name") = ".\Private$\" & System.Guid.NewGuid().ToString("N")
            Dim edm = StartDataManager(DATAMANAGER_TYPE.SPICA, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim dm = DirectCast(edm.GetInternalDM(guid), cBaseDataManager)
            dm.StartWatchingTables()
            ' The queue path names the reader by the host's 101 and the direct path by r1; the
            ' final assertion expects both to resolve to SP_r1.
            host.PushClocking(JObject.Parse("{'DateTime':'2026-02-01T08:00:00','Badge':'5001','ReaderId':'" & If(bMsmq, "101", "r1") & "','UserId':'u1','Direction':1}"))
            ' A minute later she is refused there, the clocking giving the reason.
            host.PushClocking(JObject.Parse("{'DateTime':'2026-02-01T08:01:00','Badge':'5001','ReaderId':'" & If(bMsmq, "101", "r1") & "','UserId':'u1','Direction':1,'DetailedAccessStatus':'Outside schedule'}"))
            Dim sActivity = "SELECT u.external_id || ' ' || b.badge_no || ' ' || r.external_id || ' ' || d.name || ' ' || a.entry_granted FROM badge_activities a JOIN users u ON u.id = a.user_id JOIN badges b ON b.id = a.badge_id JOIN readers r ON r.id = a.reader_id JOIN doors d ON d.id = a.door_id ORDER BY a.timestamp"
            ' Without the queue, the wait is for two queued software events, which are processed
            ' below; with it, the wait is for the two badge activities themselves, and no
            ' processing call is made.
            Dim sql = If(bMsmq, sActivity, "SELECT serialized_data FROM software_event_queue WHERE type = " & CInt(LISTS.SOFTWARE_EVENTS) & " ORDER BY id")
            Dim sw = Stopwatch.StartNew()
            ' Polls every 100 ms for up to 30 s; on timeout the assertions below fail rather than
            ' hang.
            While Rows(sql).Rows.Count < 2 AndAlso sw.ElapsedMilliseconds < 30000
                Threading.Thread.Sleep(100)
            End While
            dm.StopWatchingTables()
            If Not bMsmq Then
                ' The queued record holds the clocking as pushed, with unprefixed ids.
                Dim jClocking = JObject.Parse(CStr(Rows(sql).Rows(0)(0)))
                Assert.Equal({"5001", "r1", "u1"}, {CStr(jClocking("Badge")), CStr(jClocking("ReaderId")), CStr(jClocking("UserId"))})
                dm.ProcessSoftwareEvents() ' what 042's software-event timer runs
            End If
            ' Ordered by timestamp: the 08:00 clocking is granted (1), and the 08:01 one with a
            ' DetailedAccessStatus is refused (0).
            Assert.Equal({"SP_u1 5001 SP_r1 dr_Main entrance 1", "SP_u1 5001 SP_r1 dr_Main entrance 0"}, Rows(sActivity).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))))
        Finally
            host.Stop()
        End Try
        Next
    End Sub

End Class
