Imports System.IO
Imports DataManagerBase
Imports Newtonsoft.Json.Linq
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

' 027 against stubs/BioStar: the https REST host (seeded with two people) and a throwaway MariaDB biostar2_ac.
Public Class BioStarDataManagerTests
    Implements IDisposable

    Private Const PORT As Integer = 22120

    ' The machine trusts the stand-in's self-signed certificate (made out to localhost), as a site trusts its server's.
    Public Sub New()
        TrustStandInCert()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        UntrustStandInCert()
    End Sub

    Private Shared Function StartStandIn(iPort As Integer) As cBioStarHost
        Dim host As New cBioStarHost(JObject.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BioStarSeed.json"))))
        host.Start(iPort)
        Return host
    End Function

    ' The server named as its certificate names it: once that certificate is trusted, Mono's TLS check reports an IP as a name mismatch.
    Private Shared Function Settings(iPort As Integer) As Hashtable
        Return New Hashtable From {{"server", "localhost"}, {"port", CStr(iPort)}, {"userid", "admin"}, {"password", "biostar"}, {"download_fingerprints", False},
                                   {"dbserver", "127.0.0.1"}, {"dbport", "22950"}, {"dbuser", "root"}, {"dbpassword", ""}, {"dbname", "biostar2_ac"}}
    End Function

    Private Shared Function Joined(sSQL As String) As String
        Return String.Join(";", Rows(sSQL).Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString()))
    End Function

    <Fact>
    Public Sub SetupFormSavesTheServerSettings()
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.BIOSTAR)), IDataManager)
        dm.SetSettings(ProwatchRESTDataManagerTests.NewSettings(DATAMANAGER_TYPE.BIOSTAR, PORT), modDatabase.GlobalDb())
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txt_server", "127.0.0.1"}, {"txt_port", CStr(PORT)}, {"txt_dbname", "biostar2_ac"}}, "btnOK"))
        Assert.Equal({"127.0.0.1", CStr(PORT), "biostar2_ac", "admin"}, {dm.GetSettings()("server"), dm.GetSettings()("port"), dm.GetSettings()("dbname"), dm.GetSettings()("userid")})
    End Sub

    ' With an id prefix, as a second data manager has: the links find the stored rows by the prefixed ids and the
    ' activity reaches BioStar with its ids; a card of a type the program skips does not keep the badge paging going.
    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndDoorsIntoTheProgramDatabaseAndActivityReachesTheBioStarDatabase()
        Dim host = StartStandIn(22910)
        CType(host.Store("cards"), JArray).Add(JObject.Parse("{""id"": ""13"", ""card_id"": ""7004"", ""display_card_id"": ""12-7004"", ""card_type"": {""id"": ""9"", ""name"": ""Mobile""}, ""is_assigned"": ""false""}"))
        ' A holiday over New Year's Eve and Day keeps both days; the seed's, given by its start alone, ends where it starts.
        CType(host.Store("holiday_groups")(0)("holidays"), JArray).Add(JObject.Parse("{""id"": ""2"", ""start_date"": ""2026-12-31T00:00:00"", ""end_date"": ""2027-01-01T00:00:00"", ""repeat_interval"": 0}"))
        Dim db As New cBioStarDatabase
        Try
            db.Start(22950)
            Dim guid As Guid
            Dim ht = Settings(22910)
            ht("id_prefix") = "BS"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.BIOSTAR, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal("BS_1 Ada Lovelace;BS_2 Alan Turing", Joined("SELECT external_id || ' ' || first_name || ' ' || last_name FROM users WHERE external_id IS NOT NULL ORDER BY 1"))
            Assert.Equal("7001 BS_1 ;7002 BS_2 Disabled User", Joined("SELECT b.badge_no || ' ' || u.external_id || ' ' || IFNULL(b.invalid, '') FROM badges b JOIN users u ON u.id = b.user_id ORDER BY 1"))
            Assert.Equal("BS_1", Joined("SELECT u.external_id FROM pictures p JOIN users u ON u.id = p.user_id"))
            Assert.Equal("BS_1 Staff;BS_2 Staff;BS_2 Stores", Joined("SELECT u.external_id || ' ' || g.name FROM groups_users gu JOIN users u ON u.id = gu.user_id JOIN groups g ON g.id = gu.group_id ORDER BY 1"))
            Assert.Equal("Front BS_541531001 BS_541531002;Store BS_541531003 ", Joined("SELECT d.name || ' ' || r1.external_id || ' ' || IFNULL(r2.external_id, '') FROM doors d JOIN readers r1 ON r1.id = d.external_entry_reader_id LEFT JOIN readers r2 ON r2.id = d.external_exit_reader_id WHERE d.external_id IS NOT NULL ORDER BY 1"))
            Assert.Equal("Staff BS_541531001;Staff BS_541531002;Staff BS_541531003;Stores BS_541531003", Joined("SELECT g.name || ' ' || r.external_id FROM groups_readers gr JOIN groups g ON g.id = gr.group_id JOIN readers r ON r.id = gr.reader_id WHERE gr.deleted_at IS NULL ORDER BY 1"))
            Assert.Equal("Always", Joined("SELECT name FROM timezones WHERE external_id = 'BS_1'"))
            Assert.Equal("BS_1_0_1 Always", Joined("SELECT i.external_id || ' ' || t.name FROM timezone_intervals i JOIN timezones t ON t.id = i.timezone_id"))
            Assert.Equal("Public_0 0;Public_1 1", Joined("SELECT name || ' ' || CAST(julianday(end_date) - julianday(start_date) AS INTEGER) FROM holidays WHERE external_id IS NOT NULL ORDER BY 1"))

            ' Ada badges in at the front door, whose far side the program maps to zone 7: its entry reader logs it.
            Dim dr = Rows("SELECT d.id, u.id AS user_id, b.id AS badge_id FROM doors d, users u JOIN badges b ON b.user_id = u.id WHERE d.external_id = 'BS_1' AND u.external_id = 'BS_1'").Rows(0)
            Dim sErr As String = ""
            Assert.Equal(1, modDatabase.ExecuteNonQuery("UPDATE doors SET zone_2_id = 7 WHERE id = " & dr("id"), sErr))
            Dim act As New BadgeActivityData With {.door_id = CInt(dr("id")), .zone_end_id = 7, .user_id = CInt(dr("user_id")), .badge_id = CInt(dr("badge_id")), .badge_no = "7001", .entry_granted = True, .timestamp = Date.UtcNow}
            Assert.Equal(ACTIVITY_RESULT.AlreadySent, edm.GetInternalDM(guid).AddActivity(act, Nothing, sErr))
            Using conn As New MySqlConnector.MySqlConnection("server=127.0.0.1;port=22950;uid=root;pwd=;database=biostar2_ac")
                conn.Open()
                Using rdr = New MySqlConnector.MySqlCommand("SELECT USRID, DEVUID, EVT, DRUID FROM t_lg" & Now.ToString("yyyyMM"), conn).ExecuteReader()
                    Assert.True(rdr.Read())
                    Assert.Equal("1 541531001 4102 1", String.Join(" ", rdr(0), rdr(1), rdr(2), rdr(3)))
                End Using
            End Using
        Finally
            host.Stop()
            db.Stop()
        End Try
    End Sub

    ' An access granted (code 4096) to user 1 (Ada) at the given device.
    Private Shared Function AccessEvent(dt As Date, sDevice As String) As JObject
        Return New JObject From {{"id", dt.Ticks.ToString()}, {"datetime", dt}, {"device_id", New JObject From {{"id", sDevice}}},
            {"user_id", New JObject From {{"user_id", "1"}}}, {"event_type_id", New JObject From {{"code", "4096"}}}}
    End Function

    Private Const ActivitySQL As String = "SELECT u.last_name || ' ' || b.badge_no || ' ' || r.name || ' ' || d.name FROM badge_activities a JOIN users u ON u.id = a.user_id " &
                                          "JOIN badges b ON b.id = a.badge_id JOIN readers r ON r.id = a.reader_id JOIN doors d ON d.id = a.door_id"

    ' The watch opens the /wsapi web socket, starts the events of its session, and stores each event sent on it.
    ' The server's certificate is trusted, as the watch needs it to be once another plug-in in the process has set
    ' ServicePointManager's callback: the web socket's TLS check then asks that callback alone (Spica's and Prowatch
    ' DTU's refuse this socket an untrusted certificate).
    <Fact>
    Public Sub WatchStoresTheEventsSentOnTheWebSocket()
        Dim host = StartStandIn(22913)
        TrustStandInCert()
        Try
            Dim guid As Guid
            Dim ht = Settings(22913)
            ht("sync_dm_activities") = True : ht("ssl_cert") = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "standin.pfx") : ht("id_prefix") = "BS"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.BIOSTAR, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            edm.GetInternalDM(guid).StartWatchingTables()
            ' Live events go only to a socket whose session has POSTed events/start, which the plug-in does once it is open.
            Dim lstStarted = CType(host.GetType().GetField("m_lstStarted", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(host), ICollection)
            For i = 1 To 150
                If lstStarted.Count > 0 Then Exit For
                Threading.Thread.Sleep(200)
            Next
            host.AddEvent(AccessEvent(Date.UtcNow, "541531003"))
            Assert.Equal("Lovelace 7001 Store in Store", Bosch5DataManagerTests.WaitFor(ActivitySQL, "Lovelace 7001 Store in Store"))
            ' Alan leaves Stores: the user-changed event (8704) that follows removes that membership of his.
            CType(host.Store("users")(1)("access_groups"), JArray).RemoveAt(1)
            host.AddEvent(New JObject From {{"id", "2"}, {"datetime", Date.UtcNow}, {"user_id", New JObject From {{"user_id", "2"}}}, {"event_type_id", New JObject From {{"code", "8704"}}}})
            Assert.Equal("Staff", Bosch5DataManagerTests.WaitFor("SELECT g.name FROM groups_users gu JOIN groups g ON g.id = gu.group_id JOIN users u ON u.id = gu.user_id WHERE u.external_id = 'BS_2' AND gu.deleted_at IS NULL", "Staff"))
            edm.GetInternalDM(guid).StopWatchingTables()
        Finally
            host.Stop()
            UntrustStandInCert()
        End Try
    End Sub

    ' Neither the login nor the watch's web socket reaches a server whose certificate is not trusted (nor does
    ' ServicePointManager's callback, which another plug-in in the process may have set, decide it).
    <Fact>
    Public Sub WatchSendsNothingToAServerWhoseCertificateIsNotTrusted()
        UntrustStandInCert()
        Dim lstLines As New List(Of String)
        Dim lis = CalraViaTests.StartUntrustedTls(22914, lstLines)
        Dim cb = Net.ServicePointManager.ServerCertificateValidationCallback
        Net.ServicePointManager.ServerCertificateValidationCallback = Nothing
        Try
            Dim guid As Guid
            Dim ht = Settings(22914)
            ht("sync_dm_activities") = True : ht("ssl_cert") = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "standin.pfx")
            Dim dm = StartDataManager(DATAMANAGER_TYPE.BIOSTAR, ht, guid).GetInternalDM(guid)
            dm.StartWatchingTables()
            dm.StopWatchingTables()
            Assert.Empty(lstLines)
        Finally
            Net.ServicePointManager.ServerCertificateValidationCallback = cb
            lis.Stop()
        End Try
    End Sub

    ' The activity pull searches the granted and denied events of the last 24 hours: Ada's card at the Front door's entry
    ' reader becomes her activity through that door, also when the event carries a name of its own; an older event stays out.
    <Fact>
    Public Sub ActivityPullStoresTheSearchedEventsWithUserBadgeReaderAndDoor()
        Dim host = StartStandIn(22912)
        Try
            For Each dt In {Date.UtcNow.AddHours(-2), Date.UtcNow.AddHours(-30)}
                CType(host.Store("events"), JArray).Add(AccessEvent(dt, "541531001"))
            Next
            host.Store("events")(0)("name") = "Access granted"
            Dim guid As Guid
            Dim ht = Settings(22912)
            ht("sync_dm_activities") = True
            Dim edm = StartDataManager(DATAMANAGER_TYPE.BIOSTAR, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
            Assert.Equal("Lovelace 7001 Front in Front", Joined(ActivitySQL))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAServerThatIsDownOrRefusesTheLogin()
        Dim host = StartStandIn(22911)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.BIOSTAR, Settings(22911), guid)
            Assert.True(edm.GetConnectedStatus(guid, ""))
            host.Store("account")("password") = "changed"
            Assert.False(edm.GetConnectedStatus(guid, ""))
        Finally
            host.Stop()
        End Try
        Dim ht = ProwatchRESTDataManagerTests.NewSettings(DATAMANAGER_TYPE.BIOSTAR, PORT + 1)
        ht("server") = "localhost" : ht("port") = CStr(PORT + 1)
        Dim edm2 As New cExternalDataManager(modDatabase.GlobalDb(), New List(Of Hashtable) From {ht}, Nothing, 0, 0)
        Assert.False(edm2.GetConnectedStatus(CType(ht("dm_guid"), Guid), ""))
    End Sub

End Class
