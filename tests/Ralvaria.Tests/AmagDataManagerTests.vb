Imports DataManagerBase
Imports Xunit
Imports Ralvaria.Tests.SQLImportDataManagerTests

' The AMAG host is a SQL Server (T-SQL on its own databases): the form and the status check run against a SQL Server
' address where nothing listens, the full sync and AddActivity against the SqlServerTds stand-in.
Public Class AmagDataManagerTests

    Private Const S_DOWN As String = "Server=127.0.0.1,21611;Database=multiMAX;User Id=xpe;Password=@Password;Connect Timeout=1"

    <Fact>
    Public Sub SetupFormTestsTheConnectionAndSavesTheSettings()
        NewDatabases()
        Dim dm = NewDataManager(DATAMANAGER_TYPE.AMAG, New Hashtable From {{"SoftwareEdition", 3}, {"FilterLostBadges", True}})
        Dim sStatus As String = ""
        Using WhenShown(Of AmagDataManagerPlugin.frmAMAGDMSetupNew)(
            Sub(f)
                Assert.Equal(3D, CType(f.m_dicFields("SoftwareEdition"), NumericUpDown).Value)
                f.m_dicFields("DbConnectionString").Text = S_DOWN
                f.m_dicFields("ConnStringPassword").Text = "secret"
                CType(f.m_dicFields("HoursBefore"), NumericUpDown).Value = 4
                f.btnTestConnect.PerformClick()
                sStatus = f.lblStatus.Text
                f.btnOK.PerformClick()
            End Sub)
            Assert.Equal(DialogResult.OK, dm.ShowSettingsForm())
        End Using
        Assert.Contains("Connection Failure!", sStatus)
        Dim ht = dm.GetSettings()
        Assert.Equal({S_DOWN, "secret", "3", "4", "True"}, {"DbConnectionString", "ConnStringPassword", "SoftwareEdition", "HoursBefore", "FilterLostBadges"}.Select(Function(s) CStr(ht(s))))
    End Sub

    <Fact>
    Public Sub GetStatusReportsADatabaseThatIsDown()
        NewDatabases()
        Dim dm = NewDataManager(DATAMANAGER_TYPE.AMAG, New Hashtable From {{"DbConnectionString", S_DOWN}, {"ConnStringPassword", "secret"}})
        Dim sErr As String = ""
        Assert.False(dm.GetStatus(sErr))
        Assert.Contains("Failed to connect to database", sErr)
    End Sub

    ' On the SqlServerTds stand-in (multiMAX, multiMaxImport; Seeds/*.sql): the full sync brings the cardholders
    ' with cards not lost, their badges, companies, readers (device type 82), time codes and groups, and a sent
    ' activity lands in multiMaxImport's TxnImportTable; the activity pull runs the site's query over the transactions
    ' of the last hours after the highest TxnID: a card's entry at the door's reader lands, a card without badge not.
    ' Once without and once with an id prefix: users keep their company, group users and readers their groups.
    ' The pool holds one connection, so a connection a step leaves open makes the next step's open time out.
    <Theory>
    <InlineData("")>
    <InlineData("PX_")>
    Public Sub FullSyncSentAndPulledActivitiesGoThroughTheSqlServerDatabases(p As String)
        Dim server = Bosch5DataManagerTests.StartSqlServer("multiMAX", "multiMaxImport")
        Dim guid As Guid
        Dim ht As New Hashtable From {{"DbConnectionString", Bosch5DataManagerTests.SqlConnString(server, "multiMAX") & ";Max Pool Size=1"}, {"ConnStringPassword", "secret"}, {"FilterLostBadges", True}, {"SoftwareEdition", 2},
            {"sync_dm_activities", True}, {"HoursOfActivitiesDownload", 24}, {"ActivityPullQuery", "SELECT TxnID, DateTimeOfTxn, CardID, DeviceID, ResponseMnemonic FROM [multiMAX].[dbo].[ViewTxnTable] WHERE TxnID > {0} AND DateTimeOfTxn > DATEADD(hour, -{1}, GETDATE()) ORDER BY TxnID"}}
        If p <> "" Then ht("id_prefix") = p.TrimEnd("_"c)
        Dim edm = StartDataManager(DATAMANAGER_TYPE.AMAG, ht, guid)
        Dim dm = edm.GetInternalDM(guid)
        dm.StartWatchingTables()
        Try
            Assert.True(edm.RunSyncNow(guid, Ralvaria.Models.modXPEModelDataTypes.SyncType.FullSync))
            Assert.Equal("4401 Grace Hopper Northwind", Bosch5DataManagerTests.WaitFor("SELECT b.badge_no, u.first_name, u.last_name, c.name FROM badges b JOIN users u ON u.id = b.user_id JOIN companies c ON c.id = u.company_id WHERE b.deleted_at IS NULL", "4401 Grace Hopper Northwind"))
            Assert.Equal("Gate In;Gate Out", Bosch5DataManagerTests.WaitFor("SELECT name FROM readers WHERE external_id IS NOT NULL ORDER BY name", "Gate In;Gate Out"))
            Assert.Equal("Grace Gate In Weekdays;Grace Gates Weekdays;Grace Staff", Bosch5DataManagerTests.WaitFor(Bosch5DataManagerTests.GroupUsersSQL & ", g.name", "Grace Gate In Weekdays;Grace Gates Weekdays;Grace Staff"))
            Const sGroupReaders = "Gate In Weekdays Gate In;Gates Weekdays Gate In;Gates Weekdays Gate Out;Staff Gate In;Staff Gate Out"
            Assert.Equal(sGroupReaders, Bosch5DataManagerTests.WaitFor(Bosch5DataManagerTests.GroupReadersSQL & " ORDER BY g.name, r.name", sGroupReaders))
            ' The door is the program's own: its entry reader is the synced Gate In.
            Rows("UPDATE doors SET external_entry_reader_id = (SELECT id FROM readers WHERE name = 'Gate In') WHERE name = 'Test Door'")
            Dim r = Rows("SELECT u.id AS user_id, b.id AS badge_id, d.id AS door_id, d.zone_2_id FROM users u JOIN badges b ON b.user_id = u.id, doors d WHERE d.name = 'Test Door'").Rows(0)
            Dim act As New Ralvaria.Models.BadgeActivityData With {.user_id = r("user_id"), .badge_id = r("badge_id"), .badge_no = "4401", .door_id = r("door_id"), .zone_end_id = r("zone_2_id"), .entry_granted = True, .timestamp = Date.UtcNow, .notes = ""}
            Dim sErr As String = ""
            Assert.True(Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.SUCCESS = dm.AddActivity(act, Nothing, sErr), sErr)
            Assert.Equal("Gate In Grace Hopper 11", Bosch5DataManagerTests.SqlRows(server, "multiMaxImport", "SELECT WhereField, FirstName, LastName, DeviceID FROM TxnImportTable"))
            Assert.True(edm.RunSyncNow(guid, Ralvaria.Models.modXPEModelDataTypes.SyncType.DMActivitySync))
            Assert.Equal(p & "2 Hopper 4401 Gate In Test Door True", Bosch5DataManagerTests.WaitFor("SELECT a.external_id, u.last_name, b.badge_no, r.name, d.name, a.entry_granted FROM badge_activities a JOIN users u ON u.id = a.user_id JOIN badges b ON b.id = a.badge_id JOIN readers r ON r.id = a.reader_id JOIN doors d ON d.id = a.door_id", p & "2 Hopper 4401 Gate In Test Door True"))
        Finally
            dm.StopWatchingTables()
            server.Dispose()
        End Try
    End Sub

    ' The partial sync reads the cardholders multiMAXExport's DataExportTable stamped since the last partial sync
    ' (within a day) and brings those, with their badges, and the rest of the lists; it keeps the newest stamp.
    <Fact>
    Public Sub PartialSyncBringsTheCardholdersExportedSinceTheLastSync()
        Dim server = Bosch5DataManagerTests.StartSqlServer("multiMAX", "multiMAXExport")
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.AMAG, New Hashtable From {{"DbConnectionString", Bosch5DataManagerTests.SqlConnString(server, "multiMAX")}, {"ConnStringPassword", "secret"}, {"SoftwareEdition", 2}, {"UsersPerQuery", 50}}, guid)
        Try
            Assert.True(edm.RunSyncNow(guid, Ralvaria.Models.modXPEModelDataTypes.SyncType.PartialDataSync))
            Assert.Equal("4401 Grace Hopper Northwind", Bosch5DataManagerTests.WaitFor("SELECT b.badge_no, u.first_name, u.last_name, c.name FROM badges b JOIN users u ON u.id = b.user_id JOIN companies c ON c.id = u.company_id", "4401 Grace Hopper Northwind"))
            Assert.Equal("Gate In;Gate Out", Bosch5DataManagerTests.WaitFor("SELECT name FROM readers WHERE external_id IS NOT NULL ORDER BY name", "Gate In;Gate Out"))
            Assert.True(CDate(edm.GetInternalDM(guid).GetSettings()("last_partial_sync")) > Date.Now.AddHours(-2))
        Finally
            server.Dispose()
        End Try
    End Sub

End Class
