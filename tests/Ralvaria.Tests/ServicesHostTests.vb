Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Dispatcher
Imports DataManagerBase
Imports Ralvaria.DatabaseSync
Imports XPressEntry
Imports XPressEntryAPIServiceInterface
Imports XPressEntryServicesHost
Imports Xunit

Public Class ServicesHostTests

    ' The licence refuses, so a cXPEServiceHost made by its constructors throws: the tests make the
    ' host without them, as what lies behind the check, and the service's sessions get theirs the same way.
    Friend Class cUnlicensedInstances
        Implements IInstanceProvider
        Public Function GetInstance(ic As InstanceContext) As Object Implements IInstanceProvider.GetInstance
            Return FormatterServices.GetUninitializedObject(GetType(cXPEServiceHost))
        End Function
        Public Function GetInstance(ic As InstanceContext, msg As Message) As Object Implements IInstanceProvider.GetInstance
            Return GetInstance(ic)
        End Function
        Public Sub ReleaseInstance(ic As InstanceContext, o As Object) Implements IInstanceProvider.ReleaseInstance
        End Sub
    End Class

    ' A database made by the program's schema code: zone 7 holds Ada (user 5, badge 1001); zone 6 lies
    ' beside it and handheld reader 2 stands between them; saMore are a test's own rows.
    Private Shared Sub CreateDatabase(ParamArray saMore() As String)
        Dim sFile = Path.Combine(Path.GetTempPath(), "xpe_host_" & Guid.NewGuid().ToString("N") & ".db3")
        modDatabase.SetGlobalConnString("Data Source=" & sFile, modDatabase.DB_TYPES.SQLITE)
        modXpressEntry.g_Settings = Nothing
        Dim sErr As String = ""
        Assert.True(modDatabaseXPE.CreateDatabaseTables(sErr, Nothing, False), sErr)
        For Each sSQL In {"INSERT INTO zones (id, name) VALUES (7, 'Plant')", "INSERT INTO zones (id, name) VALUES (6, 'Yard')",
                          "INSERT INTO readers (id, name) VALUES (2, 'Gate handheld')",
                          "INSERT INTO users (id, first_name, last_name) VALUES (5, 'Ada', 'Lovelace')",
                          "INSERT INTO badges (id, user_id, badge_no) VALUES (3, 5, '1001')",
                          "INSERT INTO user_occupancy (id, current_zone_id, last_seen_timestamp) VALUES (5, 7, NOW())"}.Concat(saMore)
            Assert.Equal(1, modDatabase.ExecuteNonQuery(sSQL, sErr))
        Next
    End Sub

    ' A host as its constructor leaves it behind the licence check: logging through the log queue.
    Friend Shared Function NewHost() As cXPEServiceHost
        Dim host = DirectCast(FormatterServices.GetUninitializedObject(GetType(cXPEServiceHost)), cXPEServiceHost)
        Ralvaria.Utilities.Logging.LogQueueHandler.SetLogProcessedHandler(AddressOf host.ServerLogActivity, modDatabase.GlobalDb(), Nothing)
        Return host
    End Function

    Friend Shared Sub StopHost(host As cXPEServiceHost, client As cXPressEntryAPIServiceInterface)
        client.Dispose()
        host.StopServiceHost()
        Ralvaria.Utilities.Logging.LogQueueHandler.SetLogProcessedHandler(Nothing, Nothing, Nothing)
    End Sub

    ' StartServiceHost on its API port with the given session instances; the 008 client connected to it.
    Friend Shared Function StartHostAndConnect(host As cXPEServiceHost) As cXPressEntryAPIServiceInterface
        Dim sh As ServiceHost = host.StartServiceHost(29999)
        Assert.NotNull(sh)
        For Each cd As ChannelDispatcher In sh.ChannelDispatchers
            For Each ed In cd.Endpoints
                ed.DispatchRuntime.InstanceProvider = New cUnlicensedInstances()
            Next
        Next
        Dim client As New cXPressEntryAPIServiceInterface("localhost", "admin", "<DEFAULT_ADMIN_PASSWORD>", "ServicesHostTests", False, "", False)
        Dim sErr As String = ""
        Assert.True(client.CheckServiceConnection(True, sErr) = CONNECTION_STATUS.SERVICE_CONNECTED, sErr)
        Return client
    End Function

    <Fact>
    Public Sub HostAnswersZoneOccupancyThroughTheClient()
        CreateDatabase()
        Dim host = NewHost()
        Dim client = StartHostAndConnect(host)
        Try
            Assert.Equal(1, client.GetZoneOccupantCount(7))
            Assert.Equal(0, client.GetZoneOccupantCount(8))
        Finally
            StopHost(host, client)
        End Try
    End Sub

    <Fact>
    Public Sub ReaderActivityPostedToTheHostIsQueuedAndSaved()
        CreateDatabase()
        Dim host = NewHost()
        GetType(cXPEServiceHost).GetMethod("StartActivityQueueProcessor", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(host, Nothing)
        Dim client = StartHostAndConnect(host)
        Try
            client.AddToActivityQueue(New List(Of String) From {"request=access&user_id=5&badge_no=1001&reader_id=2&zone_start=7&zone_end=6&message_content=ALLOW&timestamp=2026-01-05 08:00:00"}, "handheld-1")
            Dim dt As DataTable = Nothing
            For i = 1 To 100
                Threading.Thread.Sleep(100)
                dt = modDatabase.GetDataTableBySQL("SELECT user_id, badge_no, reader_id, zone_start_id, zone_end_id, entry_granted FROM badge_activities")
                If dt.Rows.Count > 0 Then Exit For
            Next
            Dim row = Assert.Single(dt.Rows.Cast(Of DataRow))
            Assert.Equal({5, 2, 7, 6}, {CInt(row("user_id")), CInt(row("reader_id")), CInt(row("zone_start_id")), CInt(row("zone_end_id"))})
            Assert.Equal("1001", CStr(row("badge_no")))
            Assert.True(CBool(row("entry_granted")))
        Finally
            StopHost(host, client)
        End Try
        Assert.Equal(0, modDatabase.ExecuteScalarQuery("SELECT COUNT(*) FROM activity_queue"))
        Assert.Equal(6, modDatabase.ExecuteScalarQuery("SELECT current_zone_id FROM user_occupancy WHERE id = 5"))
    End Sub

    ' The legacy handheld server and the queue behind it, as the host starts them; reader 2 names itself with credential k2.
    Private Shared Function StartLegacyServer() As cXPEServiceHost
        Assert.Equal(1, modDatabase.ExecuteNonQuery("UPDATE readers SET credential = 'k2', guid = 'g2' WHERE id = 2"))
        modXpressEntry.g_Settings.UseLegacyHTTPServer = True
        Dim host = NewHost()
        For Each sStart In {"StartActivityQueueProcessor", "StartTCPIPServer"}
            GetType(cXPEServiceHost).GetMethod(sStart, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(host, Nothing)
        Next
        Return host
    End Function

    Private Shared Sub StopLegacyServer(host As cXPEServiceHost)
        GetType(cXPEServiceHost).GetMethod("StopTCPIPServer", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(host, Nothing)
        Ralvaria.Utilities.Logging.LogQueueHandler.SetLogProcessedHandler(Nothing, Nothing, Nothing)
    End Sub

    Private Shared Function HandheldURL() As String
        Return "http://localhost:" & modXpressEntry.g_Settings.ServerPort & "/?reader_id=2&credential=k2"
    End Function

    ' One POST of the lines, as the handheld sends them; back when the queue has taken them.
    Private Shared Sub PostAsHandheld(ParamArray saLines() As String)
        Using wc As New WebClient()
            Assert.Equal("OK", wc.UploadString(HandheldURL(), String.Join(vbLf, saLines)))
        End Using
        For i = 1 To 100
            If modDatabase.ExecuteScalarQuery("SELECT COUNT(*) FROM activity_queue") = 0 Then Return
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal(0, modDatabase.ExecuteScalarQuery("SELECT COUNT(*) FROM activity_queue"))
    End Sub

    ' The lines posted once to a legacy server started for them.
    Private Shared Sub PostToLegacyServer(ParamArray saLines() As String)
        Dim host = StartLegacyServer()
        Try
            PostAsHandheld(saLines)
        Finally
            StopLegacyServer(host)
        End Try
    End Sub

    ' The handheld HTTP API on the legacy server: the reader names itself with its setup credential, reads the
    ' versions, posts an access and an update of its user in one POST (both stay), and reads the lists whose names
    ' are not their tables, naming itself by its guid.
    <Fact>
    Public Sub HandheldPostsActivityOverHttp()
        CreateDatabase("INSERT INTO user_profiles (id, name, updated_at) VALUES (4, 'Guard', '2026-01-01 00:00:00')")
        Dim host = StartLegacyServer()
        Try
            Using wc As New WebClient()
                Assert.StartsWith("readers,reader_profiles,", wc.DownloadString(HandheldURL()))
                Dim ex = Assert.Throws(Of WebException)(Function() wc.DownloadString(HandheldURL().Replace("k2", "k3")))
                Assert.Equal(HttpStatusCode.Unauthorized, CType(ex.Response, HttpWebResponse).StatusCode)
            End Using
            PostAsHandheld("request=access&user_id=5&badge_no=1001&reader_id=2&zone_start=7&zone_end=6&message_content=ALLOW&timestamp=2026-01-05 08:00:00",
                           "request=update_user&id=5&first_name=Ada&last_name=King&role_id=1&company_id=0&badge_no=1001&reader_id=2&timestamp=2026-01-05 08:01:00")
            Assert.Equal(1, modDatabase.ExecuteScalarQuery("SELECT COUNT(*) FROM badge_activities WHERE badge_no = '1001' AND zone_end_id = 6"))
            Assert.Equal("King", modDatabase.GetFieldFromID(5, "users", "last_name"))
            Using wc As New WebClient()
                Dim sLists = wc.DownloadString("http://localhost:" & modXpressEntry.g_Settings.ServerPort & "/?reader_guid=g2&credential=k2&roles=2025-12-31&users_last_zone=2000-01-01&users_offset=4").Split({vbCrLf, vbLf}, StringSplitOptions.None)
                Assert.StartsWith("4,Guard,", sLists(Array.IndexOf(sLists, "#roles") + 2))
                Assert.EndsWith(",zone_id", sLists(Array.IndexOf(sLists, "#users_last_zone") + 1))
                Assert.EndsWith(",6", sLists(Array.IndexOf(sLists, "#users_last_zone") + 2))
                Assert.Contains(",King,", sLists(Array.IndexOf(sLists, "#users_offset") + 2))
            End Using
        Finally
            StopLegacyServer(host)
        End Try
    End Sub

    ' A handheld naming the reader of its setup data with its own guid is set up as that reader: the guid is stored, the
    ' host tells its windows (the Add Handheld Wizard counts it), and the handheld then names itself by the guid alone;
    ' another device cannot take the reader over.
    <Fact>
    Public Sub HandheldWithItsSetupIsRegisteredByItsGuid()
        CreateDatabase("INSERT INTO readers (id, name, credential) VALUES (8, 'Dock handheld', 'k8')")
        Dim host = StartLegacyServer()
        Dim lstSetUp As New List(Of String)
        AddHandler host.OnReaderSetupOccurred, Sub(r) lstSetUp.Add(r.name)
        Try
            Using wc As New WebClient()
                Dim sURL = "http://localhost:" & modXpressEntry.g_Settings.ServerPort & "/?"
                wc.DownloadString(sURL & "reader_id=8&credential=k8&reader_guid=dev-8")
                Assert.Equal({"Dock handheld"}, lstSetUp)
                Assert.Equal("dev-8", modDatabase.GetFieldFromID(8, "readers", "guid"))
                Assert.StartsWith("readers,", wc.DownloadString(sURL & "reader_guid=dev-8&credential=k8"))
                Dim ex = Assert.Throws(Of WebException)(Function() wc.DownloadString(sURL & "reader_id=8&credential=k8&reader_guid=dev-9"))
                Assert.Equal(HttpStatusCode.Unauthorized, CType(ex.Response, HttpWebResponse).StatusCode)
            End Using
        Finally
            StopLegacyServer(host)
        End Try
    End Sub

    ' A message line naming its user is saved with that user.
    <Fact>
    Public Sub HandheldMessageIsSavedWithItsUser()
        CreateDatabase()
        PostToLegacyServer("request=message&user_id=5&reader_id=2&message_type=2&message_content=Gate jammed&timestamp=2026-01-05 08:00:00")
        Assert.Equal(5, modDatabase.ExecuteScalarQuery("SELECT user_id FROM messages WHERE content = 'Gate jammed'"))
    End Sub

    ' A verify with update_user_current_zone_on_verify on and no data manager moves the user to the verify's zone.
    <Fact>
    Public Sub VerifyMovesTheUserWhenSetTo()
        CreateDatabase()
        modXpressEntry.g_Settings.UpdateUserCurrentZoneOnVerify = True
        PostToLegacyServer("request=verify&user_id=5&badge_no=1001&reader_id=2&zone_id=6&message_content=ALLOW&timestamp=2026-01-05 08:00:00")
        Assert.Equal(1, modDatabase.ExecuteScalarQuery("SELECT COUNT(*) FROM verify_activities WHERE user_id = 5 AND zone_id = 6"))
        Assert.Equal(6, modDatabase.ExecuteScalarQuery("SELECT current_zone_id FROM user_occupancy WHERE id = 5"))
    End Sub

    ' A reader that checks zones lets Ada through a door with no zone beyond it, as she may enter a zone.
    <Fact>
    Public Sub ZoneCheckAtADoorWithoutAZoneLetsInAUserWithAZone()
        CreateDatabase("INSERT INTO doors (id, name, zone_1_id) VALUES (4, 'Side door', 6)", "INSERT INTO users_zones (user_id, zone_id) VALUES (5, 7)")
        Dim sReason As String = ""
        Assert.True(cXPEValidations.VerifyUserPermission(2, sReason, "zones", FindUserRowFromBadgeNumber("1001"), -1, Nothing, 4, EntryMode.MODE_ENTRY), sReason)
    End Sub

    ' A muster line starts from the user's zone (user_occupancy), and finish_muster on the reader of the muster
    ' site watching that zone files the muster.
    <Fact>
    Public Sub MusterStartsFromTheUsersZoneAndFinishFilesIt()
        CreateDatabase("INSERT INTO muster_sites (id, name) VALUES (1, 'Plant muster')", "INSERT INTO muster_sites_monitored_zones (id, muster_site_id, zone_id) VALUES (1, 1, 7)",
                       "INSERT INTO reader_profiles (id, name, mustering_group_id) VALUES (3, 'Muster', 1)", "UPDATE readers SET profile_id = 3 WHERE id = 2")
        PostToLegacyServer("request=muster&user_id=5&badge_no=1001&first_name=Ada&last_name=Lovelace&reader_id=2&zone_id=6&timestamp=2026-01-05 08:00:00",
                           "request=finish_muster&reader_id=2&timestamp=2026-01-05 08:10:00")
        Assert.Equal(7, modDatabase.ExecuteScalarQuery("SELECT zone_start_id FROM muster_activities WHERE user_id = 5"))
        Assert.Equal(1, modDatabase.ExecuteScalarQuery("SELECT COUNT(*) FROM musters WHERE muster_site_id = 1"))
        ' With its zone no longer watched, the site's next muster is filed from every muster line.
        Assert.Equal(1, modDatabase.ExecuteNonQuery("UPDATE muster_sites_monitored_zones SET deleted_at = NOW()", ""))
        PostToLegacyServer("request=muster&user_id=5&badge_no=1001&first_name=Ada&last_name=Lovelace&reader_id=2&zone_id=6&timestamp=2026-01-05 09:00:00",
                           "request=finish_muster&reader_id=2&timestamp=2026-01-05 09:10:00")
        Assert.Equal(2, modDatabase.ExecuteScalarQuery("SELECT COUNT(*) FROM musters WHERE muster_site_id = 1"))
    End Sub

    ' A reader's /reader_stream on the legacy server stays open: it gets the versions, then the versions the service
    ' pushes when a reader_location line of the same reader is stored (on SQLite).
    <Fact>
    Public Sub LegacyReaderStreamGetsTheVersionsAReaderLocationChanges()
        CreateDatabase()
        Dim host = StartLegacyServer()
        Try
            Using tcp As New Net.Sockets.TcpClient("localhost", modXpressEntry.g_Settings.ServerPort)
                Dim ns = tcp.GetStream()
                Dim ba = Text.Encoding.ASCII.GetBytes("GET /reader_stream?reader_id=2&credential=k2 HTTP/1.1" & vbCrLf & "Host: localhost" & vbCrLf & vbCrLf)
                ns.Write(ba, 0, ba.Length)
                Dim rdr As New StreamReader(ns)
                Assert.Equal("HTTP/1.1 200 OK", rdr.ReadLine())
                Do Until rdr.ReadLine().StartsWith("readers,")
                Loop
                rdr.ReadLine()
                ' The server writes the versions, then keeps the stream.
                Threading.SpinWait.SpinUntil(Function() host.GetConnectedReaderStreams().Count > 0, 5000)
                Assert.Equal("Gate handheld", Assert.Single(host.GetConnectedReaderStreams()).name)
                PostAsHandheld("request=reader_location&reader_id=2&message_content=51.5,-0.12&timestamp=2026-01-05 08:00:00")
                Assert.StartsWith("readers,reader_profiles,", rdr.ReadLine())
            End Using
            Assert.Equal("51.5,-0.12", modDatabase.GetFieldFromField(2, "reader_locations", "location_lat_lng", "", Nothing, Nothing, "reader_id"))
        Finally
            StopLegacyServer(host)
        End Try
    End Sub

    ' Alerts texted through the SMS service at the twilio_url setting (the Twilio stand-in): a handheld's RFID alert,
    ' saved on the activity queue's transaction, reaches the RFID admins and the post after it is answered at once; a
    ' data manager error set to Text/SMS reaches the data-manager admins. (A panic alert shows a tray balloon, which
    ' under Mono can wait on the display while the queue's transaction is open.)
    <Fact>
    Public Sub AlertsAreTextedToTheirAdmins()
        CreateDatabase()
        For Each sSQL In {"UPDATE readers SET credential = 'k2' WHERE id = 2",
                          "INSERT INTO users (id, first_name, last_name, telephone_cell) VALUES (11, 'Pat', 'Page', '555-010-0011'), (12, 'Dee', 'Dunn', '555-010-0012')",
                          "INSERT INTO logins (username, user_id, alerts_on_panic, alerts_on_rfid, alerts_on_data_manager) VALUES ('pat', 11, 1, 1, 0), ('dee', 12, 0, 1, 1)"}
            Assert.True(modDatabase.ExecuteNonQuery(sSQL, "") > 0)
        Next
        Dim st = modXpressEntry.g_Settings
        st.UseLegacyHTTPServer = True
        st.AlertTypeOnMuster = -1 : st.AlertTypeOnRFIDError = 0 : st.AlertTypeOnDataManagerError = 0 : st.AlertTypeOnPanic = -1
        st.TwilioAccountID = "AC7" : st.TwilioAuthentication = "tok7" : st.TwilioPhoneNumber = "+15550100000" : st.TwilioUrl = "http://localhost:29996"
        Dim sms As New TwilioServiceStandIn.cTwilioServiceStandIn(Newtonsoft.Json.Linq.JObject.Parse("{accounts: [{sid: 'AC7', auth_token: 'tok7'}]}"))
        sms.Start(29996)
        Dim host = NewHost()
        Dim t As Type = GetType(cXPEServiceHost)
        t.GetMethod("StartActivityQueueProcessor", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(host, Nothing)
        t.GetMethod("StartTCPIPServer", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(host, Nothing)
        host.EnableOrUpdateAlertQueueManager(modDatabase.GlobalDb())
        Dim sURL = "http://localhost:" & st.ServerPort & "/?reader_id=2&credential=k2"
        Dim Texts = Function() sms.Store("messages").Select(Function(m) CStr(m("to")) & " " & CStr(m("body")).Split({vbCr, vbLf}, StringSplitOptions.None)(0)).OrderBy(Function(x) x).ToList()
        Try
            Using wc As New WebClient()
                Assert.Equal("OK", wc.UploadString(sURL, "request=rfid_alert&message_content=Tag lost&reader_id=2&timestamp=2026-01-05 08:00:00"))
                host.DataManagerLoggedEvent(Guid.NewGuid(), "Sync failed", Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                For i = 1 To 200
                    If Texts().Count >= 3 Then Exit For
                    Threading.Thread.Sleep(100)
                Next
                Dim sw = Stopwatch.StartNew()
                Assert.Equal("OK", wc.UploadString(sURL, "request=access&user_id=5&badge_no=1001&reader_id=2&zone_start=7&zone_end=6&message_content=ALLOW&timestamp=2026-01-05 08:01:00"))
                Assert.InRange(sw.ElapsedMilliseconds, 0, 5000)
            End Using
            Assert.Equal({"+15550100011 RFID Alert", "+15550100012 DataManager Error", "+15550100012 RFID Alert"}, Texts())
        Finally
            t.GetMethod("StopTCPIPServer", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(host, Nothing)
            Ralvaria.Alerts.modAlerts.g_alertQueueHandler.Close()
            Ralvaria.Alerts.modAlerts.g_alertQueueHandler = Nothing
            sms.Stop()
            Ralvaria.Utilities.Logging.LogQueueHandler.SetLogProcessedHandler(Nothing, Nothing, Nothing)
        End Try
    End Sub

    ' An alert emailed to an admin while the mail server refuses the first digest goes out in the next one.
    <Fact>
    Public Sub AlertEmailRefusedOnceGoesOutInTheNextDigest()
        CreateDatabase()
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim st = modXpressEntry.g_Settings
        st.SmtpServer = "127.0.0.1" : st.SmtpPort = CType(listener.LocalEndpoint, IPEndPoint).Port : st.SmtpFrom = "xpe@example.com" : st.SmtpSslStartupMode = MailBee.Security.SslStartupMode.Manual
        Dim lstLines As New List(Of String)
        Dim server = UtilitiesTests.ServeSmtp(listener, lstLines, 1)
        cEmailAlertQueue.UpdateAlertsSettings(300, 1)
        Try
            cEmailAlertQueue.AddtoEmailQueue(New List(Of KeyValuePair(Of Integer, String)) From {New KeyValuePair(Of Integer, String)(11, "pat@example.com")},
                                             New Ralvaria.Models.AlertData With {.name = "RFID Alert", .description = "Tag lost at the gate", .timestamp = Date.UtcNow})
            Assert.True(server.Wait(15000))
        Finally
            cEmailAlertQueue.UpdateAlertsSettings(300, 20)
            listener.Stop()
        End Try
        Assert.Contains("RCPT TO:<pat@example.com>", lstLines)
        Assert.Contains(lstLines, Function(s) s.Contains("Tag lost at the gate"))
    End Sub

    <Fact>
    Public Sub WebOccupancyAnswersOverHttp()
        CreateDatabase()
        Dim web As New cWebOccupancy()
        web.StartHost(29997, Nothing, Nothing)
        Try
            Using wc As New WebClient()
                Dim sCsv = wc.DownloadString("http://127.0.0.1:29997/7/download")
                Dim lines = sCsv.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Assert.Equal("First,Last,Time in Zone,Company,Badge #", lines(0))
                Assert.StartsWith("""Ada"",""Lovelace"",", lines(1))
                Assert.EndsWith(",""1001""", lines(1))
                Assert.Contains("attachment; filename=""Plant_", wc.ResponseHeaders("Content-Disposition"))
            End Using
        Finally
            web.StopHost()
        End Try
    End Sub

    ' 060's server calls (HTTP cache, data changes) reach the service, whose change comes back to the
    ' subscribed client; the settings reach the client with a data manager configured.
    <Fact>
    Public Sub ClientCallsReachTheServiceAndSettingsComeBack()
        CreateDatabase()
        modXpressEntry.g_Settings.DataManagerSettingsList = New List(Of Hashtable) From {New Hashtable From {{"data_manager_type", DATAMANAGER_TYPE.SAMPLE}, {"id_prefix", "S1"}}}
        Dim host = NewHost()
        Dim client = StartHostAndConnect(host)
        Try
            Dim got As New Threading.ManualResetEventSlim()
            Dim lstGot As List(Of Ralvaria.Models.BaseData) = Nothing
            AddHandler client.DataObjectsChanged, Sub(l)
                                                      lstGot = l
                                                      got.Set()
                                                  End Sub
            client.ClearHTTPServiceCache()
            client.SetDebugHTTPCacheForTable("zones", 1, True)
            client.UserLastZoneHasChanged(New List(Of Ralvaria.Models.UserLastZoneData) From {New Ralvaria.Models.UserLastZoneData() With {.id = 5, .current_zone_id = 6}})
            Assert.True(got.Wait(10000))
            Assert.Equal(6, DirectCast(Assert.Single(lstGot), Ralvaria.Models.UserLastZoneData).current_zone_id)
            Assert.Equal(DATAMANAGER_TYPE.SAMPLE, client.GetSettingsData().Settings.DataManagerSettingsList(0)("data_manager_type"))
        Finally
            StopHost(host, client)
        End Try
    End Sub

    ' A manual exit through the reader's door on SQLite: the exit goes to the door's outside zone, and
    ' each user's occupancy row is updated, or made when the user had none.
    <Fact>
    Public Sub ExitUserMovesUsersToTheOutsideZone()
        CreateDatabase()
        For Each sSQL In {"UPDATE zones SET zone_outside = 1 WHERE id = 6", "INSERT INTO doors (id, name, zone_1_id, zone_2_id) VALUES (4, 'North door', 6, 7)",
                          "UPDATE readers SET door_id = 4 WHERE id = 2", "INSERT INTO users (id, first_name, last_name) VALUES (9, 'Grace', 'Hopper')"}
            Assert.Equal(1, modDatabase.ExecuteNonQuery(sSQL, ""))
        Next
        Dim host = NewHost()
        Try
            For Each iUser In {5, 9}
                Dim sErr As String = ""
                Assert.True(host.ExitUser(iUser, 2, "Manual Exit", sErr), sErr)
            Next
        Finally
            Ralvaria.Utilities.Logging.LogQueueHandler.SetLogProcessedHandler(Nothing, Nothing, Nothing)
        End Try
        Dim dt = modDatabase.GetDataTableBySQL("SELECT user_id, door_id, zone_end_id FROM badge_activities ORDER BY user_id")
        Assert.Equal({5, 4, 6, 9, 4, 6}, dt.Rows.Cast(Of DataRow).SelectMany(Function(r) {CInt(r(0)), CInt(r(1)), CInt(r(2))}))
        Assert.Equal(2, modDatabase.ExecuteScalarQuery("SELECT COUNT(*) FROM user_occupancy WHERE current_zone_id = 6 AND id IN (5, 9)"))
    End Sub

    ' Alarms asked for with a search text: only those whose description holds the text come back, and are counted.
    <Fact>
    Public Sub AlarmsSearchedByTextAreFiltered()
        CreateDatabase("INSERT INTO alarm_activities (id, description, timestamp) VALUES (1, 'Gate held open', NOW())",
                       "INSERT INTO alarm_activities (id, description, timestamp) VALUES (2, 'Panic at the dock', NOW())")
        Dim host = NewHost()
        Try
            Dim filter As New Ralvaria.Models.SearchFilterData With {.sFilterText = "dock", .iPageSize = 10}
            Assert.Equal({"Panic at the dock"}, host.GetAlarms(filter).Select(Function(a) a.description))
            Assert.Equal(1, host.GetAlarmsCount(True, filter))
        Finally
            Ralvaria.Utilities.Logging.LogQueueHandler.SetLogProcessedHandler(Nothing, Nothing, Nothing)
        End Try
    End Sub

    ' A decimal badge number is drawn from the settings' range (its top left out) and skips those in use: Ada holds 1001,
    ' so 1001 to 1003 gives 1002, and 1001 to 1002, all in use, gives none.
    <Fact>
    Public Sub NextBadgeIsAnUnusedNumberOfTheRange()
        CreateDatabase()
        Dim host = NewHost()
        Try
            modXpressEntry.g_Settings.AutoIncrementBadge = False
            modXpressEntry.g_Settings.AutoGenerateDecimal = True
            modXpressEntry.g_Settings.AutoGenerateMin = 1001
            modXpressEntry.g_Settings.AutoGenerateMax = 1003
            Assert.Equal("1002", host.GetNextBadge())
            modXpressEntry.g_Settings.AutoGenerateMax = 1002
            ' On a thread of its own, as a draw that found no number would never end.
            Dim draw = Task.Run(Function() host.GetNextBadge())
            Assert.True(draw.Wait(10000))
            Assert.Equal("", draw.Result)
        Finally
            Ralvaria.Utilities.Logging.LogQueueHandler.SetLogProcessedHandler(Nothing, Nothing, Nothing)
        End Try
    End Sub

    ' Events listed with only the upcoming ones: an event still to come is there, one long over is not.
    <Fact>
    Public Sub OnlyUpcomingEventsListsTheEventStillToCome()
        CreateDatabase("INSERT INTO events (id, name, start_time, end_time) VALUES (1, 'Open day', '2090-05-01 08:00:00', '2090-05-01 17:00:00')",
                       "INSERT INTO events (id, name, start_time, end_time) VALUES (2, 'Audit', '2020-05-01 08:00:00', '2020-05-01 17:00:00')")
        Dim host = NewHost()
        Try
            Dim sErr As String = ""
            Dim lst = host.ListEvents("", False, True, sErr)
            Assert.True(lst IsNot Nothing, sErr)
            Assert.Equal({"Open day"}, lst.Select(Function(e) e.name))
        Finally
            Ralvaria.Utilities.Logging.LogQueueHandler.SetLogProcessedHandler(Nothing, Nothing, Nothing)
        End Try
    End Sub

    ' A negative limit asks GetUsersWithIncrement for every user, Ada among them.
    <Fact>
    Public Sub UsersWithIncrementGivesEveryUserForANegativeLimit()
        CreateDatabase()
        Dim host = NewHost()
        Try
            Dim iPage As Integer = 0, iTotal As Integer = 0, sErr As String = ""
            Dim lst = host.GetUsersWithIncrement(-1, -1, iPage, "", iTotal, sErr)
            Assert.Equal(modDatabase.ExecuteScalarQuery("SELECT COUNT(*) FROM users"), lst.Count)
            Assert.Contains(lst, Function(u) u.id = 5)
        Finally
            Ralvaria.Utilities.Logging.LogQueueHandler.SetLogProcessedHandler(Nothing, Nothing, Nothing)
        End Try
    End Sub

    ' The service's start path: handheld activity posted as text and as a form to its web host, the web
    ' occupancy pages from the views beside the program, a reader stream's status saved to reader_status,
    ' the data managers' activity send run on its timer.
    <Fact>
    Public Sub StartPathServesHandheldsAndOccupancyAndSavesReaderStatus()
        CreateDatabase()
        For Each sSQL In {"UPDATE zones SET is_hazard_area = 1 WHERE id = 7", "UPDATE readers SET credential = 'k2' WHERE id = 2"}
            Assert.Equal(1, modDatabase.ExecuteNonQuery(sSQL, ""))
        Next
        modXpressEntry.g_Settings.WebOccupancyPort = 29997
        modXpressEntry.g_Settings.AllowHTTPWhileSSL = True
        Dim host = NewHost()
        Dim client = StartHostAndConnect(host)
        Try
            Dim sErr As String = ""
            ' Mono's net.tcp leaves its listener's TransactionScope on the opening thread: the reports service opens (and closes) on
            ' a thread of its own, which ends with it (a pool thread would hand the scope on to later tasks' database connections).
            Assert.True(Task.Factory.StartNew(Function() host.StartServerAndClasses(sErr), TaskCreationOptions.LongRunning).Result, sErr)
            host.ReaderStreamConnected(New Ralvaria.Models.ReaderData With {.id = 2, .name = "Gate handheld"})
            modServiceOnly.g_ExternalDataManager = New cExternalDataManager(modDatabase.GlobalDb(), New List(Of Hashtable), Nothing, 100, 80)
            host.DataManagerActualSendActivitiesIfAvailable()
            Using wc As New WebClient()
                Assert.Contains("<h1>Zones</h1>", wc.DownloadString("http://127.0.0.1:29997/"))
                Dim sZone = wc.DownloadString("http://127.0.0.1:29997/7/")
                Assert.Contains("Plant (1)", sZone)
                Assert.Contains("Lovelace, Ada", sZone)
                Dim sTypes = {"text/plain", "application/x-www-form-urlencoded"}
                For i = 0 To 1
                    wc.Headers(HttpRequestHeader.ContentType) = sTypes(i)
                    Assert.Equal("OK", wc.UploadString("http://localhost:" & modXpressEntry.g_Settings.ServerPort & "/?reader_id=2&credential=k2",
                                                       $"request=access&user_id=5&badge_no=1001&reader_id=2&zone_start={7 - i}&zone_end={6 + i}&message_content=ALLOW&timestamp=2026-01-05 08:0{i}:00"))
                Next
            End Using
            For i = 1 To 150
                If modDatabase.ExecuteScalarQuery("SELECT COUNT(*) FROM reader_status WHERE id = 2 AND is_online <> 0") = 1 AndAlso
                   modDatabase.ExecuteScalarQuery("SELECT COUNT(*) FROM badge_activities WHERE badge_no = '1001'") = 2 Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Equal(1, modDatabase.ExecuteScalarQuery("SELECT COUNT(*) FROM reader_status WHERE id = 2 AND is_online <> 0"))
            Assert.Equal(2, modDatabase.ExecuteScalarQuery("SELECT COUNT(*) FROM badge_activities WHERE badge_no = '1001'"))
        Finally
            Task.Factory.StartNew(AddressOf host.StopXPressEntryServerAndClasses, TaskCreationOptions.LongRunning).Wait()
            StopHost(host, client)
        End Try
    End Sub

    <Fact>
    Public Sub DataManagerPluginIsFoundInTheProgramFolder()
        Dim t As Type = cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.SAMPLE)
        Assert.Equal("SampleDataManager", t.Name)
        Dim dm = DirectCast(Activator.CreateInstance(t), IDataManager)
        Assert.Equal(DATAMANAGER_TYPE.SAMPLE, dm.GetDataManagerType())
        Assert.Equal(t, XPressEntryServer.cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.SAMPLE))
    End Sub

    ' A line the plug-in logs reaches the host (and server_logs) once.
    <Fact>
    Public Sub PluginLogLineReachesTheHostOnce()
        CreateDatabase()
        Dim g = Guid.NewGuid()
        Dim edm As New cExternalDataManager(modDatabase.GlobalDb(modDatabase.g_sConn & ";Default Timeout=1"), New List(Of Hashtable) From {New Hashtable From {{"dm_guid", g}, {"data_manager_type", CInt(DATAMANAGER_TYPE.SAMPLE)}, {"enable_data_manager", True}}}, Nothing, 0, 0)
        Dim lst As New List(Of String)
        AddHandler edm.LoggedEvent, Sub(dg, s, l) lst.Add(s)
        DirectCast(edm.GetInternalDM(g), cBaseDataManager).RaiseLoggedEvent("Sample reached", Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION)
        Assert.Equal({"Sample reached"}, lst)

        ' A last-zone update that the database refuses, held by another writer past the host's one-second wait, is logged as an error.
        Using connOther = modDatabase.NewDBConnection(modDatabase.g_sConn, modDatabase.DB_TYPES.SQLITE)
            connOther.Open()
            modDatabase.ExecuteNonQuery("BEGIN EXCLUSIVE", "", connOther, Nothing)
            DirectCast(edm.GetInternalDM(g), cBaseDataManager).RaiseUsersLastZoneUpdated(New List(Of Ralvaria.Models.BaseData) From {New Ralvaria.Models.UserLastZoneData() With {.id = 5, .current_zone_id = 6}})
        End Using
        Assert.Contains(lst, Function(s) s.StartsWith("Error during Users Last Zone Mapping"))
    End Sub

    ' A panic alarm saved while a data manager runs is queued for it as an alarm activity.
    <Fact>
    Public Sub SavedAlarmIsQueuedForTheDataManager()
        CreateDatabase()
        Dim host = NewHost()
        modServiceOnly.g_ExternalDataManager = New cExternalDataManager(modDatabase.GlobalDb(), New List(Of Hashtable) From {New Hashtable From {{"dm_guid", Guid.NewGuid()}, {"data_manager_type", CInt(DATAMANAGER_TYPE.SAMPLE)}, {"enable_data_manager", True}}}, Nothing, 0, 0)
        Try
            Dim sErr As String = "", iID As Integer = -1
            Assert.True(host.SaveAlarmActivity(Ralvaria.Models.modXPEModelDataTypes.AlarmType.TYPE_PANIC, Ralvaria.Models.modXPEModelDataTypes.AlarmSourceType.USER_PANEL_COMMAND, "Gate handheld", 2, 0, 5, 1,
                                               "2026-01-05 08:00:00", "Panic Alert From Reader - Gate handheld", "", "", Nothing, Nothing, Nothing, sErr, iID), sErr)
            Assert.Equal(CInt(Ralvaria.Models.modXPEModelDataTypes.ActivityType.ALARM_ACTIVITY), modDatabase.ExecuteScalarQuery("SELECT activity_type FROM activities_for_data_managers WHERE activity_id = " & iID))
        Finally
            modServiceOnly.g_ExternalDataManager.Dispose()
            modServiceOnly.g_ExternalDataManager = Nothing
            Ralvaria.Utilities.Logging.LogQueueHandler.SetLogProcessedHandler(Nothing, Nothing, Nothing)
        End Try
    End Sub

    ' Auto exit without activity by hours and by badge type on one tick: Ada, in the plant past the hours, is moved to the
    ' outside zone and reported, though Grace, found by her visitor badge, has no zone time and so is not moved.
    <Fact>
    Public Sub AutoExitByHoursStaysWhenTheBadgeTypePassMovesNoOne()
        CreateDatabase("UPDATE user_occupancy SET current_zone_timestamp = datetime('now', '-3 hours') WHERE id = 5",
                       "INSERT INTO users (id, first_name, last_name) VALUES (9, 'Grace', 'Hopper')", "INSERT INTO badge_types (id, name, auto_exit_interval) VALUES (2, 'Visitor', 5)",
                       "INSERT INTO badges (id, user_id, badge_no, badge_type_id) VALUES (4, 9, '2002', 2)",
                       "INSERT INTO user_occupancy (id, current_zone_id, last_seen_timestamp) VALUES (9, 7, datetime('now', '-1 hours'))")
        modXpressEntry.g_Settings.ExitUserAfterTime = 2
        modXpressEntry.g_Settings.AutoExitBadgeTypeIDs = "2"
        modXpressEntry.g_Settings.AutoExitWithoutActivity = True
        Dim lstReported As New List(Of Integer)
        Dim processor As New cAutoExitProcessing(1, Nothing)
        AddHandler processor.UserLastZoneActivity, Sub(lst)
                                                       SyncLock lstReported
                                                           lstReported.AddRange(lst.Select(Function(z) z.id))
                                                       End SyncLock
                                                   End Sub
        Try
            For i = 1 To 50
                If modDatabase.ExecuteScalarQuery("SELECT current_zone_id FROM user_occupancy WHERE id = 5") <> 7 Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Threading.Thread.Sleep(300)
        Finally
            processor.StopAutoExitProcessor()
        End Try
        Assert.Equal(1, modDatabase.ExecuteScalarQuery("SELECT zones.zone_outside FROM user_occupancy JOIN zones ON zones.id = user_occupancy.current_zone_id WHERE user_occupancy.id = 5"))
        Assert.Equal(7, modDatabase.ExecuteScalarQuery("SELECT current_zone_id FROM user_occupancy WHERE id = 9"))
        SyncLock lstReported
            Assert.Contains(5, lstReported)
        End SyncLock
    End Sub

    ' Users asked for by group: only the members of the given group come back, not every user.
    <Fact>
    Public Sub UsersForGroupsGivesOnlyTheGroupsMembers()
        CreateDatabase("INSERT INTO groups (id, name) VALUES (40, 'Night shift')", "INSERT INTO users (id, first_name, last_name) VALUES (9, 'Grace', 'Hopper')",
                       "INSERT INTO groups_users (id, group_id, user_id) VALUES (40, 40, 9)")
        Dim host = NewHost()
        Try
            Dim sErr As String = ""
            Dim lst = host.GetUsersForGroups(New List(Of Integer) From {40}, sErr)
            Assert.True(lst IsNot Nothing, sErr)
            Assert.Equal({9}, lst.Select(Function(u) u.id))
        Finally
            Ralvaria.Utilities.Logging.LogQueueHandler.SetLogProcessedHandler(Nothing, Nothing, Nothing)
        End Try
    End Sub

    ' Badge activity paged one row at a time: the second page holds the older of the two activities.
    <Fact>
    Public Sub BadgeActivitySecondPageHoldsTheNextRow()
        CreateDatabase("INSERT INTO badge_activities (id, user_id, badge_no, timestamp) VALUES (1, 5, '1001', '2026-01-05 08:00:00')",
                       "INSERT INTO badge_activities (id, user_id, badge_no, timestamp) VALUES (2, 5, '1001', '2026-01-05 09:00:00')")
        Dim host = NewHost()
        Try
            Dim sErr As String = ""
            Dim dt = host.GetBadgeActivityDataTable(Ralvaria.Models.modXPEModelDataTypes.ApplicationDataTypes.TYPE_UNKNOWN_KEY, New List(Of Integer), "", New Date(2026, 1, 1), 1, 1, sErr)
            Assert.True(dt IsNot Nothing, sErr)
            Assert.Equal({1}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ba_id"))))
        Finally
            Ralvaria.Utilities.Logging.LogQueueHandler.SetLogProcessedHandler(Nothing, Nothing, Nothing)
        End Try
    End Sub

    ' A user's badge prints from the query of his profile's badge layout, or from the default query when the layout
    ' has none.
    <Fact>
    Public Sub BadgePrintsFromTheQueryOfTheUsersLayout()
        CreateDatabase("INSERT INTO badge_layouts (id, name, query_string) VALUES (1, 'Staff', 'SELECT badge_no AS printed_no FROM badges WHERE id = @badge_id')",
                       "INSERT INTO user_profiles (id, name, badge_layout_id) VALUES (4, 'Staff', 1)", "UPDATE users SET user_profile_id = 4 WHERE id = 5")
        Dim host = NewHost()
        Try
            Dim sErr As String = ""
            Dim dt = host.GetBadgePrintingDatatable(5, 3, sErr)
            Assert.True(dt IsNot Nothing, sErr)
            Assert.Equal("1001", Assert.Single(dt.Rows.Cast(Of DataRow))("printed_no"))
            ' A layout with no query of its own prints from the default query.
            Assert.Equal(1, modDatabase.ExecuteNonQuery("UPDATE badge_layouts SET query_string = NULL", ""))
            dt = host.GetBadgePrintingDatatable(5, 3, sErr)
            Assert.True(dt IsNot Nothing, sErr)
            Assert.Equal("Staff", Assert.Single(dt.Rows.Cast(Of DataRow))("user_profile_name"))
        Finally
            Ralvaria.Utilities.Logging.LogQueueHandler.SetLogProcessedHandler(Nothing, Nothing, Nothing)
        End Try
    End Sub

    ' A badge refused at the door and entered through EnterExitUser is saved as refused, and its user stays in his zone.
    <Fact>
    Public Sub RefusedBadgeEnteredAtADoorIsSavedRefused()
        CreateDatabase("INSERT INTO doors (id, name, zone_1_id, zone_2_id) VALUES (4, 'North door', 6, 7)")
        Dim host = NewHost()
        Try
            Dim sErr As String = "", act As Ralvaria.Models.BadgeActivityData = Nothing
            Assert.True(host.EnterExitUser(5, "Ada Lovelace", 3, "1001", False, 2, 4, #1/5/2026 8:00:00 AM#, True, act, "Access Denied", 1, "", "", sErr, ""), sErr)
        Finally
            Ralvaria.Utilities.Logging.LogQueueHandler.SetLogProcessedHandler(Nothing, Nothing, Nothing)
        End Try
        Assert.Equal(0, modDatabase.ExecuteScalarQuery("SELECT entry_granted FROM badge_activities WHERE user_id = 5"))
        Assert.Equal(7, modDatabase.ExecuteScalarQuery("SELECT current_zone_id FROM user_occupancy WHERE id = 5"))
    End Sub

    ' A reader profile whose name holds a comma and whose refusal message a line break keeps each field in its
    ' column of the reader profiles CSV (the service's and the server's alike): one line per profile, split at its commas.
    <Fact>
    Public Sub ReaderProfilesCsvKeepsTextInItsColumns()
        CreateDatabase("INSERT INTO reader_profiles (id, name, status_access_denied, updated_at) VALUES (3, 'Gate, North', 'Denied' || char(13) || char(10) || 'See the guard', '2026-01-05 08:00:00')")
        XPressEntryServer.modXpressEntry.g_Settings = New XPressEntryServer.cProgramSettings(modDatabase.GlobalDb())
        Dim sErr As String = ""
        For Each sb In {modXpressEntry.BuildReaderProfilesCSV("2026-01-01", 0, 2, Nothing, Nothing, sErr), XPressEntryServer.modXpressEntry.BuildReaderProfilesCSV("2026-01-01", 0, 2, Nothing, Nothing, sErr)}
            Assert.True(sb IsNot Nothing, sErr)
            Dim saLines = sb.ToString().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim saHead = saLines(0).Split(","c)
            Assert.All(saLines, Sub(s) Assert.Equal(saHead.Length, s.Split(","c).Length))
            Dim saRow = saLines.Single(Function(s) s.StartsWith("3,")).Split(","c)
            Assert.Equal("Gate; North", saRow(Array.IndexOf(saHead, "name")))
            Assert.Equal("Denied\r\nSee the guard", saRow(Array.IndexOf(saHead, "status_access_denied")))
        Next
    End Sub

End Class
