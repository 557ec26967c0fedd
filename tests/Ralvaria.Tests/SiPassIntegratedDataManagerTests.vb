Imports System.IO
Imports DataManagerBase
Imports Newtonsoft.Json.Linq
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

' 055 against stubs/SiPass (HR and management hosts on two ports, one store seeded with two cardholders).
Public Class SiPassIntegratedDataManagerTests

    Private Const PORT As Integer = 21360

    Private Shared Function StartStandIns(iPort As Integer) As cSiPassHost()
        Dim hr As New cSiPassHost(JObject.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SiPassSeed.json"))))
        Dim ms As New cSiPassHost(hr.Store)
        hr.Start(iPort)
        ms.Start(iPort + 1)
        Return {hr, ms}
    End Function

    Private Shared Function Settings(iPort As Integer) As Hashtable
        Return New Hashtable From {{"hr_server_ip", "127.0.0.1"}, {"hr_port", CStr(iPort)}, {"ms_server_ip", "127.0.0.1"}, {"ms_port", CStr(iPort + 1)},
                                   {"userid", "xpe"}, {"password", "sipass"}, {"validate_ssl", False}}
    End Function

    Private Shared Function Joined(sSQL As String) As String
        Return String.Join(";", Rows(sSQL).Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString()))
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.SIPASS_INTEGRATED)), IDataManager)
        Dim guid As Guid
        StartDataManager(DATAMANAGER_TYPE.SIPASS_INTEGRATED, New Hashtable, guid)
        dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"hr_server_ip", "old.example"}, {"pagesize", 50}}, modDatabase.GlobalDb())
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtHRHostIP", "127.0.0.1"}, {"txtHRPort", CStr(PORT)}, {"txtUserID", "xpe"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        Assert.Equal({"127.0.0.1", CStr(PORT), "xpe", "50"}, {ht("hr_server_ip"), ht("hr_port"), ht("userid"), CStr(ht("pagesize"))})
    End Sub

    <Fact>
    Public Sub GetStatusReportsHostsThatAreDown()
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.SIPASS_INTEGRATED, New Hashtable From {{"hr_server_ip", "127.0.0.1"}, {"hr_port", CStr(PORT + 1)}, {"ms_server_ip", "127.0.0.1"},
                                   {"ms_port", CStr(PORT + 2)}, {"userid", "xpe"}, {"password", "p"}, {"validate_ssl", False}}, guid)
        Assert.False(edm.GetConnectedStatus(guid, ""))
    End Sub

    ' Once without and once with an id prefix (stored ids carry it; the ids sent to the host do not), each synced twice.
    <Theory>
    <InlineData("", 22900)>
    <InlineData("SP_", 22902)>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndReadersIntoTheProgramDatabase(p As String, iPort As Integer)
        Dim hosts = StartStandIns(iPort)
        Try
            Dim guid As Guid
            Dim ht = Settings(iPort)
            If p <> "" Then ht("id_prefix") = p.TrimEnd("_"c)
            Dim edm = StartDataManager(DATAMANAGER_TYPE.SIPASS_INTEGRATED, ht, guid)
            Dim cb = System.Net.ServicePointManager.ServerCertificateValidationCallback
            Assert.True(edm.Start(""))
            For i = 1 To 2
                Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Next
            Assert.Equal(String.Format("{0}c1 Ada Lovelace;{0}c2 Alan Turing", p), Joined("SELECT external_id || ' ' || first_name || ' ' || last_name FROM users WHERE external_id IS NOT NULL ORDER BY 1"))
            Assert.Equal(String.Format("7001 {0}c1 ;7002 {0}c2 Void", p), Joined("SELECT b.badge_no || ' ' || u.external_id || ' ' || IFNULL(b.invalid, '') FROM badges b JOIN users u ON u.id = b.user_id ORDER BY 1"))
            Assert.Equal(p & "c1", Joined("SELECT u.external_id FROM pictures p JOIN users u ON u.id = p.user_id AND u.picture_id = p.id"))
            Assert.Equal(String.Format("{0}ap1 Main entrance;{0}ap2 Warehouse", p), Joined("SELECT external_id || ' ' || name FROM readers WHERE external_id IS NOT NULL ORDER BY 1"))
            Assert.Equal(String.Format("{0}c1 Staff;{0}c1 Stores", p), Joined("SELECT u.external_id || ' ' || g.name FROM groups_users gu JOIN users u ON u.id = gu.user_id JOIN groups g ON g.id = gu.group_id ORDER BY 1"))
            Assert.Equal(String.Format("Staff {0}ap1 Office hours;Staff {0}ap2 Office hours;Stores {0}ap2 Office hours", p), Joined("SELECT g.name || ' ' || r.external_id || ' ' || t.name FROM groups_readers gr JOIN groups g ON g.id = gr.group_id JOIN readers r ON r.id = gr.reader_id JOIN timezones t ON t.id = gr.timezone_id WHERE gr.deleted_at IS NULL ORDER BY 1"))
            Assert.Equal("Lobby", Joined("SELECT name FROM zones WHERE external_id = '" & p & "z1'"))
            ' validate_ssl off lets this data manager's own requests through; the process's certificate check stays as it was.
            Assert.Same(cb, System.Net.ServicePointManager.ServerCertificateValidationCallback)
            ' A sync whose access group or time schedule request fails says so and keeps the groups or time zones.
            Dim jGroups = hosts(0).Store("AccessGroups")
            hosts(0).Store.Remove("AccessGroups")
            Assert.False(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal("Staff;Stores", Joined("SELECT name FROM groups WHERE external_id IS NOT NULL AND deleted_at IS NULL ORDER BY 1"))
            hosts(0).Store("AccessGroups") = jGroups
            hosts(0).Store.Remove("TimeSchedules")
            Assert.False(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal("Office hours", Joined("SELECT name FROM timezones WHERE external_id IS NOT NULL AND deleted_at IS NULL"))
            edm.Dispose()
        Finally
            hosts(0).Stop() : hosts(1).Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsHostsThatRefuseTheLogin()
        Dim hosts = StartStandIns(22902)
        hosts(0).Store("account")("password") = "changed"
        Try
            Dim guid As Guid
            Assert.False(StartDataManager(DATAMANAGER_TYPE.SIPASS_INTEGRATED, Settings(22902), guid).GetConnectedStatus(guid, ""))
        Finally
            hosts(0).Stop() : hosts(1).Stop()
        End Try
    End Sub

    ' While watching, a cardholder change pushed by the HR host's hub and two card reads pushed by the management host's
    ' are queued and processed (the renamed user; badge activities at the access points, with the card and its holder, and
    ' for a card nobody holds without them); the occupancy pull then puts the user in the zone of the cardholder's last
    ' anti-passback area. Once without and once with an id prefix (the host is asked for the cardholder without it).
    <Theory>
    <InlineData("", 22970)>
    <InlineData("PX_", 24500)>
    Public Sub MessagesPushedThroughTheHubsAreSyncedAndOccupancyFollows(p As String, iPort As Integer)
        Dim hosts = StartStandIns(iPort)
        hosts(0).StartHub(iPort + 2) : hosts(1).StartHub(iPort + 3)
        Try
            Dim guid As Guid
            Dim ht = Settings(iPort)
            ' The test starts the watch itself: a second one started by the data manager's thread would stay connected to the hubs, whose stop then waits on it.
            ht("sync_dm_activities") = True : ht("pull_data_manager_occupancy") = True : ht("dm_watch_tables") = False
            If p <> "" Then ht("id_prefix") = p.TrimEnd("_"c)
            Dim edm = StartDataManager(DATAMANAGER_TYPE.SIPASS_INTEGRATED, ht, guid)
            Assert.True(edm.Start(""))
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim dm = DirectCast(edm.GetInternalDM(guid), cBaseDataManager)
            dm.StartWatchingTables()
            Dim jAda = hosts(0).Store("Cardholders")(0)
            jAda("LastName") = "King"
            jAda("TraceDetails") = JObject.Parse("{'LastApbLocation':'Lobby','PointName':'Main entrance','CardLastUsed':'1-2-2026 08:00:00'}")
            hosts(0).PushMessage(JObject.Parse("{'EmployeeEventsInfo':{'type':1,'Id':'c1'}}"))
            hosts(1).PushMessage(JArray.Parse("[{'CardNumber':'7001','CardId':'7001','EventDate':'2026-02-01T08:00:00','SourceId':'ap1'}," &
                                              "{'CardNumber':'7999','CardId':'7999','EventDate':'2026-02-01T08:01:00','SourceId':'ap2'}]"))
            Dim sw = Stopwatch.StartNew()
            While Rows("SELECT id FROM software_event_queue").Rows.Count < 3 AndAlso sw.ElapsedMilliseconds < 30000
                Threading.Thread.Sleep(100)
            End While
            dm.StopWatchingTables()
            dm.ProcessSoftwareEvents() ' what 042's software-event timer runs
            Assert.Equal("Ada King", Joined("SELECT first_name || ' ' || last_name FROM users WHERE external_id = '" & p & "c1'"))
            Assert.Equal(String.Format("7001 {0}ap1 {0}c1 7001;7999 {0}ap2  ", p), Joined("SELECT a.badge_no || ' ' || r.external_id || ' ' || IFNULL(u.external_id, '') || ' ' || IFNULL(b.badge_no, '') FROM badge_activities a JOIN readers r ON r.id = a.reader_id LEFT JOIN users u ON u.id = a.user_id LEFT JOIN badges b ON b.id = a.badge_id ORDER BY 1"))
            Assert.True(edm.RunSyncNow(guid, SyncType.OccupancySync))
            Assert.Equal(p & "c1 Lobby", Joined("SELECT u.external_id || ' ' || z.name FROM user_occupancy o JOIN users u ON u.id = o.id JOIN zones z ON z.id = o.current_zone_id"))
            edm.Dispose()
        Finally
            hosts(0).Stop() : hosts(1).Stop()
        End Try
    End Sub

End Class
