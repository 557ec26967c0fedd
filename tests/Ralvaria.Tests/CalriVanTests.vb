' Tests the data manager that reads a SQL Server host's views: its settings form, its status
' check, and its full and occupancy syncs. The form and status tests need no server. They point at
' a loopback port that either hangs up or has nothing listening. The sync theory starts a TDS
' server seeded from a SQL script and starts the data manager through the shared test helpers. It
' then polls the program database until each expected row set appears.
Imports System.IO
Imports DataManagerBase
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Xunit
Imports Ralvaria.Tests.SQLImportDataManagerTests

' The Director host is a SQL Server (T-SQL views): the SqlServerTds stand-in, seeded from
' stubs/SqlServerTds/Seeds/Teltavio_Director.sql. The form also runs against a port that hangs up, the status
' check against an address where nothing listens.
Public Class CalriVanTests

    <Fact>
    Public Sub SetupFormTestsTheConnectionAndSavesTheSettings()
        NewDatabases()
        Dim dm = NewDataManager(DATAMANAGER_TYPE.TELTAVIO, New Hashtable From {{"users_per_query", 50}})
        Dim sResult As String = ""
        ' The port hangs up on the connection (where nothing listens, SqlClient retries until its 15 s connect timeout).
        Dim lsn As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 21612)
        lsn.Start()
        ' Only one accept is posted, so only the first client that connects is hung up on.
        lsn.AcceptTcpClientAsync().ContinueWith(Sub(t) t.Result.Close())
        ' The callback drives the form that ShowSettingsForm opens. It types the server fields,
        ' tests the connection and reads the result before Save and Exit closes the form. Saving
        ' must give DialogResult.OK.
        Using WhenShown(Of CalriVan.frmTeltavioDataManager)(
            Sub(f)
                f.txtSQLServerName.Text = "127.0.0.1"
                ' With no instance name, the saved connection string must carry the server as
                ' host,port, which the last assertion checks.
                f.txtSQLServerInstance.Text = ""
                f.txtSQLServerPort.Text = "21612"
                f.txtDatabaseName.Text = "Director"
                f.chkPullSchedules.Checked = False
                f.btnTestConnect.PerformClick()
                sResult = f.txtResult.Text
                f.btnSaveAndExit.PerformClick()
            End Sub)
            Assert.Equal(DialogResult.OK, dm.ShowSettingsForm())
        End Using
        lsn.Stop()
        ' The hang-up makes the connection test fail, so the result text must begin with the
        ' failure message.
        Assert.StartsWith("Failed to connect", sResult)
        Dim ht = dm.GetSettings()
        ' users_per_query is not touched in the form, so the 50 given at creation must survive the
        ' save. pull_schedules follows the unchecked box. Both are compared as text.
        Assert.Equal({"50", "False"}, {CStr(ht("users_per_query")), CStr(ht("pull_schedules"))})
        Assert.Contains("127.0.0.1,21612", CStr(ht("connection_string")))
    End Sub

    <Fact>
    Public Sub GetStatusReportsADatabaseThatIsDown()
        NewDatabases()
        ' Connect Timeout=1 and no listener on this port keep the failing status check to about a
        ' second.
        Dim dm = NewDataManager(DATAMANAGER_TYPE.TELTAVIO, New Hashtable From {{"connection_string", "Server=127.0.0.1,21612;Database=Director;User Id=xpe;Password=x;Connect Timeout=1"}})
        Dim sErr As String = ""
        Assert.False(dm.GetStatus(sErr))
        Assert.Contains("Failed to connect to database", sErr)
    End Sub

    ' Once without and once with an id prefix: the first full sync links badges and group users to their users.
    <Theory>
    <InlineData("")>
    <InlineData("PX")>
    Public Sub FullSyncAndEventPullReadTheDirectorViews(p As String)
        ' Each run gets a fresh temporary data folder, so the two theory cases do not share rows.
        ' The connection string reads the port back from server.Port.
        Dim server As New SqlServerTds.TdsServer(0, Path.Combine(Path.GetTempPath(), "director_" & System.Guid.NewGuid().ToString("N")))
        server.Seed("Director", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Seeds", "Teltavio_Director.sql"))
        ' Schedules, badge activities and occupancy are switched on because the timezone and badge
        ' activity checks below depend on them.
        Dim ht As New Hashtable From {{"connection_string", "Server=127.0.0.1," & server.Port & ";Database=Director;User Id=xpe;Password=x"}, {"pull_schedules", True}, {"save_badge_activities", True}, {"pull_data_manager_occupancy", True}}
        ' The prefix is set only in the "PX" case. The expected rows are the same in both cases
        ' because every join goes through internal ids.
        If p <> "" Then ht("id_prefix") = p
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.TELTAVIO, ht, guid)
        Try
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' The reason is cut at its first colon, and ':' is appended so a reason without a
            ' colon is kept whole. For example, "User Expired:x" gives "User Expired". A valid
            ' badge gives an empty field, hence the double space after "3005 Hopper".
            Assert.Equal("3005 Hopper  Day Shift;3006 Dijkstra User Expired Night Shift;3099 Hopper Lost Day Shift", Bosch5DataManagerTests.WaitFor("SELECT b.badge_no, u.last_name, substr(b.invalid, 1, instr(b.invalid || ':', ':') - 1), g.name FROM badges b JOIN users u ON u.id = b.user_id JOIN groups_users gu ON gu.user_id = u.id JOIN groups g ON g.id = gu.group_id ORDER BY b.badge_no", "3005 Hopper  Day Shift;3006 Dijkstra User Expired Night Shift;3099 Hopper Lost Day Shift"))
            ' Only doors with an external id count, so only doors brought in by the sync are
            ' checked, together with the names of both their zones.
            Assert.Equal("Hall Door Yard Hall", Bosch5DataManagerTests.WaitFor("SELECT d.name, z1.name, z2.name FROM doors d JOIN zones z1 ON z1.id = d.zone_1_id JOIN zones z2 ON z2.id = d.zone_2_id WHERE d.external_id IS NOT NULL", "Hall Door Yard Hall"))
            Assert.Equal("Weekdays True False", Bosch5DataManagerTests.WaitFor("SELECT t.name, i.monday, i.sunday FROM timezone_intervals i JOIN timezones t ON t.id = i.timezone_id", "Weekdays True False"))
            ' The occupancy sync runs after the full sync because its activity row joins doors and
            ' zones that the full sync created.
            Assert.True(edm.RunSyncNow(guid, SyncType.OccupancySync))
            Assert.Equal("3005 Hall Door Hall", Bosch5DataManagerTests.WaitFor("SELECT a.badge_no, d.name, z.name FROM badge_activities a JOIN doors d ON d.id = a.door_id JOIN zones z ON z.id = a.zone_end_id", "3005 Hall Door Hall"))
        Finally
            ' The server is disposed even when an assertion fails, so its port and files are
            ' released.
            server.Dispose()
        End Try
    End Sub

End Class
