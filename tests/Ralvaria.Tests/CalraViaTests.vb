Imports CALLARELMultiAccessStandIn
Imports DataManagerBase
Imports Newtonsoft.Json.Linq
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

Public Class CalraViaTests

    Private Const PORT As Integer = 21400

    ' Two cardholders of one company with a badge each, two zones joined by a door with an entry and an exit reader,
    ' a weekday timezone and one access rule (entry reader, inner zone) given to Ada's badge.
    Private Shared Function Seed() As JObject
        Return JObject.Parse("{""client_id"":""xpe"",""client_secret"":""s-1"",
            ""cardholder"":[{""userId"":1,""firstName"":""Ada"",""lastName"":""Lovelace"",""companyId"":""7"",""companyName"":""Analytical"",""activeStatus"":1},
                            {""userId"":2,""firstName"":""Alan"",""lastName"":""Turing"",""companyId"":""7"",""companyName"":""Analytical"",""activeStatus"":0,""disabledStatusMotivation"":""Left""}],
            ""badge"":[{""badgeId"":11,""userId"":1,""badgeNumber"":""1001"",""status"":""Active""},{""badgeId"":12,""userId"":2,""badgeNumber"":""1002"",""status"":""Inactive""}],
            ""zone"":[{""zoneId"":1,""zoneName"":""Street"",""isOutsideZone"":true},{""zoneId"":2,""zoneName"":""Lab""}],
            ""reader"":[{""readerId"":21,""readerName"":""Lab In"",""doorId"":31,""zoneId"":2},{""readerId"":22,""readerName"":""Lab Out"",""isExitReader"":true,""doorId"":31,""zoneId"":1}],
            ""door"":[{""doorId"":31,""doorName"":""Lab Door"",""startZoneId"":1,""endZoneId"":2}],
            ""timezone"":[{""timezoneId"":41,""timezoneName"":""Weekdays"",""startTime"":""08:00"",""endTime"":""18:00"",""mon"":true,""fri"":true}],
            ""accessRule"":[{""ruleId"":51,""ruleName"":""Lab staff"",""rule"":[{""readerId"":21,""zoneId"":2,""timezoneId"":41}]}],
            ""badgeRule"":[{""badgeId"":11,""ruleId"":51}]}")
    End Function

    Private Shared Function Settings(iPort As Integer) As Hashtable
        Return New Hashtable From {{"server_ip", "localhost"}, {"server_port", iPort}, {"use_https", False}, {"client_id", "xpe"},
                                   {"client_secret", "s-1"}, {"page_size", 100}, {"verbose_api_data", False}}
    End Function

    Private Shared Function Value(sSQL As String) As String
        ' Columns are joined by spaces and rows by ";". A DBNull column turns into an empty
        ' string, which is why "1001 1 " ends in a space.
        Return String.Join(";", Rows(sSQL).Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray)))
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        ' The form is run on a directly created instance, and the started data manager only
        ' supplies the guid.
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.CALLAREL_MULTIACCESS)), IDataManager)
        Dim guid As Guid
        StartDataManager(DATAMANAGER_TYPE.CALLAREL_MULTIACCESS, New Hashtable, guid)
        ' The stored settings hold only dm_guid and an old server_ip, so server_port is unset
        ' before the form opens.
        dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"server_ip", "old.example"}}, modDatabase.GlobalDb())
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtServerIP", "localhost"}, {"txtClientID", "xpe"}, {"txtClientSecret", "s-9"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        Assert.Equal({"localhost", "xpe", "s-9"}, {ht("server_ip"), ht("client_id"), ht("client_secret")})
        ' The port was never typed, yet it reads back as 9443 stored as a Double, so the form
        ' saves a default.
        Assert.Equal(9443D, ht("server_port"))
    End Sub

    <Fact>
    Public Sub FullSyncBringsUsersBadgesReadersDoorsAndGroupsIntoTheProgramDatabase()
        Dim host As New cMultiAccessStandIn(Seed())
        host.Start(PORT)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.CALLAREL_MULTIACCESS, Settings(PORT), guid)
            ' The server checks the connection (which logs in) before it syncs.
            Assert.True(edm.GetConnectedStatus(guid, ""))
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' activeStatus 1 becomes active True and 0 becomes False.
            Assert.Equal("Ada Lovelace True;Alan Turing False", Value("SELECT first_name, last_name, active FROM users WHERE external_id IS NOT NULL ORDER BY external_id"))
            ' The company is keyed by the cardholder's companyId "7".
            Assert.Equal("Analytical", Value("SELECT name FROM companies WHERE external_id = '7'"))
            ' Badge 1002's status Inactive is stored as invalid DISABLED, while the active badge
            ' leaves invalid empty.
            Assert.Equal("1001 1 ;1002 2 DISABLED", Value("SELECT b.badge_no, u.external_id, b.invalid FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no"))
            ' The door runs from startZone Street to endZone Lab. Its entry reader is Lab In (21),
            ' not the exit reader Lab Out.
            Assert.Equal("Lab Door Street Lab Lab In", Value("SELECT d.name, z1.name, z2.name, r.name FROM doors d JOIN zones z1 ON z1.id = d.zone_1_id JOIN zones z2 ON z2.id = d.zone_2_id JOIN readers r ON r.id = d.external_entry_reader_id"))
            ' Access rule 51 becomes group Lab staff, holding reader Lab In, zone Lab and timezone
            ' Weekdays.
            Assert.Equal("Lab staff Lab In Lab Weekdays", Value("SELECT g.name, r.name, z.name, t.name FROM groups g JOIN groups_readers gr ON gr.group_id = g.id JOIN readers r ON r.id = gr.reader_id JOIN groups_zones gz ON gz.group_id = g.id JOIN zones z ON z.id = gz.zone_id JOIN timezones t ON t.id = gr.timezone_id"))
            ' The badgeRule ties badge 11 to rule 51, so only the badge's owner, user 1, joins the
            ' group.
            Assert.Equal("Lab staff 1", Value("SELECT g.name, u.external_id FROM groups_users gu JOIN groups g ON g.id = gu.group_id JOIN users u ON u.id = gu.user_id"))
        Finally
            host.Stop()
        End Try
    End Sub

    ' Once without and once with an id prefix: the activity carries the ids the panel knows (without it).
    <Theory>
    <InlineData("", 1)>
    <InlineData("CV_", 4)>
    Public Sub AddActivityReachesTheStandIn(p As String, iPort As Integer)
        Dim host As New cMultiAccessStandIn(Seed())
        host.Start(PORT + iPort)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + iPort)
            ' "CV_" is stored as prefix "CV", and the door's external id is then expected as
            ' "CV_31".
            If p <> "" Then ht("id_prefix") = p.TrimEnd("_"c)
            Dim edm = StartDataManager(DATAMANAGER_TYPE.CALLAREL_MULTIACCESS, ht, guid)
            ' The server checks the connection (which logs in) before it syncs.
            Assert.True(edm.GetConnectedStatus(guid, ""))
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' The comma join pairs badge 1001 with door 31 (prefixed or not). Rows(0) throws if
            ' either row is missing.
            Dim r = Rows("SELECT b.id AS badge_id, d.id AS door_id, d.external_entry_reader_id FROM badges b, doors d WHERE b.badge_no = '1001' AND d.external_id = '" & p & "31'").Rows(0)
            Dim act As New BadgeActivityData With {.id = 5, .badge_id = r("badge_id"), .badge_no = "1001", .door_id = r("door_id"), .reader_id = r("external_entry_reader_id"),
                                                   .entry_granted = True, .timestamp = Date.UtcNow, .notes = "handheld"}
            Dim sErr As String = ""
            Assert.Equal(ACTIVITY_RESULT.SUCCESS, edm.GetInternalDM(guid).AddActivity(act, Nothing, sErr))
            ' Assert.Single fails unless exactly one activity was stored.
            Dim sent = Assert.Single(host.Store("activity"))
            Assert.Equal("11 1001 31 21 True handheld", String.Join(" ", New String() {sent("badgeId"), sent("badgeNumber"), sent("doorId"), sent("readerId"), sent("activityResult"), sent("activityNotes")}))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AnEventPushedThroughTheHubSyncsTheChangedCardholder()
        Dim host As New cMultiAccessStandIn(Seed())
        host.Start(PORT + 4)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.CALLAREL_MULTIACCESS, Settings(PORT + 4), guid)
            Assert.True(edm.GetConnectedStatus(guid, ""))
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim dm = edm.GetInternalDM(guid)
            dm.StartWatchingTables()
            host.Store("cardholder")(0)("lastName") = "Byron"
            Dim sql = "SELECT last_name FROM users WHERE external_id = '1' AND last_name = 'Byron'"
            Dim sw = Stopwatch.StartNew()
            ' The update event is pushed again each second for up to 15 s, until the changed row
            ' appears. One event that is not picked up therefore does not fail the test.
            While Rows(sql).Rows.Count = 0 AndAlso sw.ElapsedMilliseconds < 15000
                host.PushEvent(JObject.Parse("{'EventType':'update','Entity':'cardholder','UserId':1}"))
                Threading.Thread.Sleep(1000)
            End While
            dm.StopWatchingTables()
            ' The row must be present; the loop alone ends either way.
            Assert.Equal(1, Rows(sql).Rows.Count)
        Finally
            host.Stop()
        End Try
    End Sub

    ' An HTTPS server whose certificate (the stand-ins' standin.pfx, made out to localhost) the machine does not trust;
    ' it keeps the first line of each request that reaches it through TLS.
    Friend Shared Function StartUntrustedTls(iPort As Integer, lstLines As List(Of String)) As Net.Sockets.TcpListener
        ' The certificate comes from standin.pfx next to the test assembly and is opened with an
        ' empty password.
        Dim cert As New Security.Cryptography.X509Certificates.X509Certificate2(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "standin.pfx"), "")
        ' The listener binds to loopback only.
        Dim lis As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, iPort)
        lis.Start()
        ' The background thread serves one connection at a time, until the listener is stopped.
        Dim th As New Threading.Thread(Sub()
                                           Try
                                               While True
                                                   Using cli = lis.AcceptTcpClient(), ssl As New Net.Security.SslStream(cli.GetStream())
                                                       Try
                                                           ' A client that connects and then sends nothing
                                                           ' releases the loop after 5 s instead of holding it.
                                                           cli.ReceiveTimeout = 5000
                                                           ssl.AuthenticateAsServer(cert)
                                                           ' Only a client that finishes the handshake can
                                                           ' deliver a line, so an entry here means a request
                                                           ' crossed TLS.
                                                           Dim sLine = New IO.StreamReader(ssl).ReadLine()
                                                           ' The lock guards the list, which the test thread
                                                           ' reads while this thread may still be adding.
                                                           SyncLock lstLines : lstLines.Add(sLine) : End SyncLock
                                                       Catch ex As IO.IOException
                                                       Catch ex As Security.Authentication.AuthenticationException
                                                       End Try
                                                   End Using
                                               End While
                                           Catch ex As Exception
                                           End Try
                                       End Sub) With {.IsBackground = True}
        th.Start()
        ' The listener is returned so the caller can stop it, which also ends the thread.
        Return lis
    End Function

    ' Neither the REST login nor the hub sends a request to a server whose certificate is not trusted (nor does
    ' ServicePointManager's callback, which another plug-in in the process may have set, decide it).
    <Fact>
    Public Sub AServerWhoseCertificateIsNotTrustedGetsNoRequest()
        UntrustStandInCert()
        Dim lstLines As New List(Of String)
        Dim lis = StartUntrustedTls(PORT + 5, lstLines)
        ' The callback is process-wide, so it is saved, cleared for this test and restored in
        ' Finally.
        Dim cb = Net.ServicePointManager.ServerCertificateValidationCallback
        Net.ServicePointManager.ServerCertificateValidationCallback = Nothing
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 5)
            ' The same settings with https go to the untrusted listener on PORT + 5.
            ht("use_https") = True
            Dim edm = StartDataManager(DATAMANAGER_TYPE.CALLAREL_MULTIACCESS, ht, guid)
            Assert.False(edm.GetConnectedStatus(guid, ""))
            Dim dm = edm.GetInternalDM(guid)
            ' The hub gets 3 s to try to connect before watching stops.
            dm.StartWatchingTables()
            Threading.Thread.Sleep(3000)
            dm.StopWatchingTables()
            ' No request line got through TLS from the login or from the hub.
            Assert.Empty(lstLines)
        Finally
            Net.ServicePointManager.ServerCertificateValidationCallback = cb
            lis.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDownOrRefusesTheSecret()
        Dim host As New cMultiAccessStandIn(Seed())
        host.Start(PORT + 2)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.CALLAREL_MULTIACCESS, Settings(PORT + 2), guid)
            Dim sErr As String = ""
            ' sErr is the assertion message, so a failed check shows the reported error.
            Assert.True(edm.GetConnectedStatus(guid, sErr), sErr)
            Dim ht = Settings(PORT + 2)
            ht("client_secret") = "other"
            Dim g1 As Guid
            Assert.False(StartDataManager(DATAMANAGER_TYPE.CALLAREL_MULTIACCESS, ht, g1).GetConnectedStatus(g1, ""))
        Finally
            host.Stop()
        End Try
        Dim g2 As Guid
        ' Nothing listens on PORT + 3, so this status check finds no server.
        Assert.False(StartDataManager(DATAMANAGER_TYPE.CALLAREL_MULTIACCESS, Settings(PORT + 3), g2).GetConnectedStatus(g2, ""))
    End Sub

End Class
