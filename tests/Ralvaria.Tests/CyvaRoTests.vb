' Tests the REST data manager against a local HTTP host seeded from CyvaRoSeed.json. The tests
' edit and read that host's in-memory store through host.Store. They cover the setup form, a full
' sync into the program database with an outgoing badge transaction, and the connection status
' under a refused login and an unreachable server. They also cover the plug-in's own event
' endpoint. Each sync test starts the host on its own port and stops it in a Finally block.
Imports System.IO
Imports DataManagerBase
Imports Newtonsoft.Json.Linq
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

' 026 (CYVELIN REST) against stubs/CyvaRo, seeded with two badge holders and one permit holder.
Public Class CyvaRoTests

    ''' <summary>
    ''' PORT + 1 serves as the address with nothing listening in the status test.
    ''' </summary>
    Private Const PORT As Integer = 22160

    ''' <summary>
    ''' Each call parses the seed file from the test output folder, so every test starts from the
    ''' same fresh store.
    ''' </summary>
    Private Shared Function StartStandIn(iPort As Integer) As cCyvaRoHost
        Dim host As New cCyvaRoHost(JObject.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CyvaRoSeed.json"))))
        host.Start(iPort)
        Return host
    End Function

    ''' <summary>
    ''' Values are given as text, the form the saved settings take. The base path ends in a slash.
    ''' </summary>
    Private Shared Function Settings(iPort As Integer) As Hashtable
        Return New Hashtable From {{"base_path", "http://localhost:" & iPort & "/dwr/jsonp/"}, {"user_name", "xpe"}, {"password", "cyvelinpass"}, {"page_size", "1"}}
    End Function

    ''' <summary>
    ''' Joins the first column of every row with semicolons. For example, rows "a" and "b" give
    ''' "a;b", and no rows give an empty string.
    ''' </summary>
    Private Shared Function Joined(sSQL As String) As String
        Return String.Join(";", Rows(sSQL).Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString()))
    End Function

    <Fact>
    Public Sub SetupFormSavesTheServerSettings()
        ' The plug-in type is created by reflection from its data manager type, the same way the
        ' program loads it.
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.CYVELIN)), IDataManager)
        dm.SetSettings(ProwatchRESTDataManagerTests.NewSettings(DATAMANAGER_TYPE.CYVELIN, PORT), modDatabase.GlobalDb())
        Dim sBase = "http://localhost:" & PORT & "/dwr/jsonp/"
        ' RunSetupForm fills the named text boxes and clicks btnOk. Only the base path, user name
        ' and event address are checked afterwards.
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtServer", sBase}, {"txtUsername", "xpe"}, {"txtPassword", "pw"}, {"txt_eventIp", "http://localhost"}}, "btnOk"))
        ' The event address typed into txt_eventIp is saved under server_ip.
        Assert.Equal({sBase, "xpe", "http://localhost"}, {dm.GetSettings()("base_path"), dm.GetSettings()("user_name"), dm.GetSettings()("server_ip")})
    End Sub

    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndReadersIntoTheProgramDatabaseAndActivityReachesCyvelin()
        Dim host = StartStandIn(22920)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.CYVELIN, Settings(22920), guid)
            ' Alan's photo comes with its slashes escaped ("\/"): the backslashes are dropped before it is decoded.
            host.Store("badges")(1)("photoContent") = host.Store("badges")(0)("photoContent").ToString().Replace("/", "\/")
            ' The escaped photo must be placed in the store before this sync reads it.
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' ORDER BY 1 sorts by the joined text, so each expected string is in text order.
            Assert.Equal("B_1 Ada Lovelace;B_2 Alan Turing;P_9 Grace Hopper", Joined("SELECT external_id || ' ' || first_name || ' ' || last_name FROM users WHERE external_id IS NOT NULL ORDER BY 1"))
            ' IFNULL turns a valid badge's null reason into an empty string, leaving a trailing
            ' space, as in "5001 B_1 ".
            Assert.Equal("5001 B_1 ;5002 B_2 DISABLED;P9009 P_9 ", Joined("SELECT b.badge_no || ' ' || u.external_id || ' ' || IFNULL(b.invalid, '') FROM badges b JOIN users u ON u.id = b.user_id ORDER BY 1"))
            ' Both badge holders get a linked picture, including B_2 with the escaped photo, so
            ' the escaped form was decoded too.
            Assert.Equal("B_1;B_2", Joined("SELECT u.external_id FROM pictures p JOIN users u ON u.picture_id = p.id ORDER BY 1"))
            Assert.Equal("Gate A - 11 101;Gate B - 12 102", Joined("SELECT d.name || ' ' || r.external_id FROM doors d JOIN readers r ON r.id = d.external_entry_reader_id ORDER BY 1"))
            Assert.Equal("B_1 Group 11;B_1 Group 12;B_2 Group 12;P_9 Group 11", Joined("SELECT u.external_id || ' ' || g.name FROM groups_users gu JOIN users u ON u.id = gu.user_id JOIN groups g ON g.id = gu.group_id ORDER BY 1"))
            Assert.Equal("Group 11 101 Day shift;Group 12 102 Day shift", Joined("SELECT g.name || ' ' || r.external_id || ' ' || t.name FROM groups_readers gr JOIN groups g ON g.id = gr.group_id JOIN readers r ON r.id = gr.reader_id JOIN timezones t ON t.id = gr.timezone_id ORDER BY 1"))
            Assert.Equal("New Year_3", Joined("SELECT name FROM holidays WHERE external_id IS NOT NULL"))

            ' Ada badges in at Gate A: a badge transaction with her badge's id and version reaches the host.
            Dim dr = Rows("SELECT d.id, b.id AS badge_id FROM doors d, badges b WHERE d.external_id = '11' AND b.badge_no = '5001'").Rows(0)
            Dim act As New BadgeActivityData With {.door_id = CInt(dr("id")), .badge_id = CInt(dr("badge_id")), .badge_no = "5001", .entry_granted = True, .timestamp = Date.UtcNow}
            Dim sErr As String = ""
            ' The transaction is posted during AddActivity itself, so the host must already hold
            ' exactly one right after.
            Assert.Equal(ACTIVITY_RESULT.SUCCESS, edm.GetInternalDM(guid).AddActivity(act, Nothing, sErr))
            Dim jT = Assert.Single(host.Store("transactions"))
            ' The six fields are read in the listed order, each as text, and joined with spaces.
            Assert.Equal("1 2 11 101 T 01", String.Join(" ", {"badgeId", "badgeVersion", "terminalId", "readerId", "transactionType", "statusId"}.Select(Function(k) jT(k).ToString())))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAServerThatIsDownOrRefusesTheLogin()
        Dim host = StartStandIn(22921)
        ' The host's password differs from the one in the settings, so the first status check must
        ' fail.
        host.Store("account")("password") = "changed"
        Try
            Dim guid As Guid
            Dim htLogin = Settings(22921)
            ' The slash, question mark and hash check that the password reaches the host intact,
            ' since the later check only passes when it matches exactly.
            htLogin("password") = "cyvelin/pass?#1"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.CYVELIN, htLogin, guid)
            Assert.False(edm.GetConnectedStatus(guid, ""))
            host.Store("account")("password") = "cyvelin/pass?#1"
            ' The running data manager succeeds once the host's password matches, without being
            ' restarted.
            Assert.True(edm.GetConnectedStatus(guid, ""))
        Finally
            host.Stop()
        End Try
        ' NewSettings supplies the dm_guid read below. Nothing listens on PORT + 1.
        Dim ht = ProwatchRESTDataManagerTests.NewSettings(DATAMANAGER_TYPE.CYVELIN, PORT + 1)
        ht("base_path") = "http://localhost:" & (PORT + 1) & "/dwr/jsonp/"
        ' Built directly from the settings list, so the status check looks the data manager up by
        ' the dm_guid in ht.
        Dim edm2 As New cExternalDataManager(modDatabase.GlobalDb(), New List(Of Hashtable) From {ht}, Nothing, 0, 0)
        Assert.False(edm2.GetConnectedStatus(CType(ht("dm_guid"), Guid), ""))
    End Sub

    ' Watching runs the plug-in's own event endpoint: a badge CYVELIN posts there is looked up and its holder updated;
    ' a badge it does not hold is refused.
    <Fact>
    Public Sub ABadgeEventPostedToTheEventEndpointUpdatesItsHolder()
        Dim host = StartStandIn(22922)
        Try
            Dim guid As Guid
            Dim ht = Settings(22922)
            ' The plug-in's event endpoint listens on its own port, separate from the host's.
            ht("server_ip") = "localhost" : ht("server_port") = "22923"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.CYVELIN, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim dm = edm.GetInternalDM(guid)
            ' The inner Finally stops watching even when a post fails, so the endpoint's port is
            ' freed before the host stops.
            dm.StartWatchingTables()
            Try
                ' The name is changed in the host before the post, so the update can only come
                ' from the plug-in reading the badge again.
                host.Store("badges")(0)("lastName") = "Byron"
                Assert.Contains("Badge Update Success", cCyvaRoHost.PostEvent("http://localhost:22923/api/Event", "badgeId", 1))
                ' Badge 77 is not in the host's store. The error reply surfaces to the caller as a
                ' WebException.
                Assert.Throws(Of Net.WebException)(Function() cCyvaRoHost.PostEvent("http://localhost:22923/api/Event", "badgeId", 77))
            Finally
                dm.StopWatchingTables()
            End Try
            ' Checked after watching stops: the event's update must already be stored.
            Assert.Equal("Ada Byron", Joined("SELECT first_name || ' ' || last_name FROM users WHERE external_id = 'B_1'"))
        Finally
            host.Stop()
        End Try
    End Sub

End Class
