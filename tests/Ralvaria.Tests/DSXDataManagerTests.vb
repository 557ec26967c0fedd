' Tests the data manager that reads two SQL Server databases, cardholder data and an event log,
' over TDS, plus pictures from an image folder. The form and status tests point at a loopback port
' with nothing listening. The theory seeds both databases and runs a full sync and an activity
' sync. It writes an activity back to the log and reads it straight from the server's SQLite file.
' Finally it drops the server during a later sync to check how failure is handled.
Imports System.IO
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Xunit
Imports Ralvaria.Tests.SQLImportDataManagerTests

' The DSX host is a SQL Server (AcsData/AcsLog, T-SQL on [dbo] tables): the SqlServerTds stand-in, seeded from
' stubs/SqlServerTds/Seeds/DSX_AcsData.sql and DSX_AcsLog.sql, plus an image folder. The form and the status check
' also run against an address where nothing listens.
Public Class DSXDataManagerTests

    ''' <summary>
    ''' Nothing listens on this port, and the one-second timeout keeps failing checks short. The
    ''' string is saved and compared verbatim.
    ''' </summary>
    Private Const S_DOWN As String = "Server=127.0.0.1,22390;Database=AcsData;User Id=xpe;Password=@Password;Connect Timeout=1"

    <Fact>
    Public Sub SetupFormTestsTheConnectionAndSavesTheSettings()
        NewDatabases()
        Dim dm = NewDataManager(DATAMANAGER_TYPE.DSX, New Hashtable From {{"DSXImagesPerQuery", 200}})
        Dim sResult As String = ""
        Using WhenShown(Of DSXDataManagerPlugin.frmDSXDataManager)(
            Sub(f)
                ' The images-per-query value given at creation shows in the numeric box as a
                ' Decimal.
                Assert.Equal(200D, f.nudImagesPerQuery.Value)
                f.txtDSXDbConnectionString.Text = S_DOWN
                f.txtDSXConnStrPassword.Text = "secret"
                f.chkDownloadPictures.Checked = True
                f.btnTestConnect.PerformClick()
                sResult = f.txtResult.Text
                f.btnSaveAndClose.PerformClick()
            End Sub)
            Assert.Equal(DialogResult.OK, dm.ShowSettingsForm())
        End Using
        Assert.StartsWith("Failed to connect", sResult)
        Dim ht = dm.GetSettings()
        ' The saved values are read as text in the order of the key list.
        Assert.Equal({S_DOWN, "secret", "True", "200"}, {"DSXDbConnectionString", "DSXConnStringPassword", "DSXDownloadPictures", "DSXImagesPerQuery"}.Select(Function(s) CStr(ht(s))))
    End Sub

    <Fact>
    Public Sub GetStatusReportsADatabaseThatIsDown()
        NewDatabases()
        Dim dm = NewDataManager(DATAMANAGER_TYPE.DSX, New Hashtable From {{"DSXDbConnectionString", S_DOWN}, {"DSXConnStringPassword", "secret"}})
        Dim sErr As String = ""
        Assert.False(dm.GetStatus(sErr))
        Assert.Contains("Failed to connect to database", sErr)
    End Sub

    ' Once without and once with an id prefix: the sent activity carries the reader's number.
    <Theory>
    <InlineData("")>
    <InlineData("PX")>
    Public Sub FullSyncActivitiesAndAddActivityGoThroughTheDsxDatabases(p As String)
        ' The same temporary folder holds the server's data and the pictures, and is given as
        ' DSXImageDirectory.
        Dim sDir = Path.Combine(Path.GetTempPath(), "dsx_" & System.Guid.NewGuid().ToString("N"))
        Dim server As New SqlServerTds.TdsServer(0, sDir)
        Dim sSeeds = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Seeds")
        server.Seed("AcsData", Path.Combine(sSeeds, "DSX_AcsData.sql"))
        server.Seed("AcsLog", Path.Combine(sSeeds, "DSX_AcsLog.sql"))
        ' The picture file goes into the image folder, where the picture download reads from. The
        ' check below expects Lovelace to end up with one picture.
        File.WriteAllBytes(Path.Combine(sDir, "ada.png"), Jpeg())
        Dim ht As New Hashtable From {{"DSXDbConnectionString", "Server=127.0.0.1," & server.Port & ";Database=AcsData;User Id=xpe;Password=@Password"}, {"DSXConnStringPassword", "secret"},
            {"DSXDownloadDoors", True}, {"DSXDownloadPictures", True}, {"DSXImageDirectory", sDir}, {"DSXHoursOfActivitiesDownload", 24}, {"sync_dm_activities", True}}
        If p <> "" Then ht("id_prefix") = p
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.DSX, ht, guid)
        Dim dm = edm.GetInternalDM(guid)
        ' Watching starts before the first sync and is stopped in the Finally block before the
        ' server is disposed.
        dm.StartWatchingTables()
        Try
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' substr keeps the first 10 characters of the invalid reason, which is exactly
            ' "EXPIRATION". A valid badge gives an empty field.
            Assert.Equal("2001 Lovelace ;2002 Turing EXPIRATION", Bosch5DataManagerTests.WaitFor("SELECT b.badge_no, u.last_name, substr(b.invalid, 1, 10) FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no", "2001 Lovelace ;2002 Turing EXPIRATION"))
            Assert.Equal("Ada Lab Staff", Bosch5DataManagerTests.WaitFor(Bosch5DataManagerTests.GroupUsersSQL, "Ada Lab Staff"))
            Assert.Equal("Lab Staff Lab In;Lab Staff Lab Out", Bosch5DataManagerTests.WaitFor(Bosch5DataManagerTests.GroupReadersSQL & " ORDER BY r.name", "Lab Staff Lab In;Lab Staff Lab Out"))
            Assert.Equal("Lab In Door Lab In", Bosch5DataManagerTests.WaitFor("SELECT d.name, r.name FROM doors d JOIN readers r ON r.id = d.external_entry_reader_id", "Lab In Door Lab In"))
            Assert.Equal("1", Bosch5DataManagerTests.WaitFor("SELECT COUNT(*) FROM users u JOIN pictures p ON p.id = u.picture_id WHERE u.last_name = 'Lovelace'", "1"))
            ' The activity sync reads the log database into badge_activities, joined here to its
            ' reader by name.
            Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
            Assert.Equal("Lovelace, Ada 2001 Lab In True", Bosch5DataManagerTests.WaitFor("SELECT a.user_name, a.badge_no, r.name, a.entry_granted FROM badge_activities a JOIN readers r ON r.id = a.reader_id", "Lovelace, Ada 2001 Lab In True"))
            Dim r = Rows("SELECT u.id AS user_id, d.id AS door_id, d.zone_2_id FROM users u, doors d WHERE u.last_name = 'Turing' AND d.name = 'Lab In Door'").Rows(0)
            ' The end zone is the door's second zone, and entry is denied, as for the expired
            ' badge.
            Dim act As New BadgeActivityData With {.user_id = r("user_id"), .badge_no = "2002", .door_id = r("door_id"), .zone_end_id = CInt(r("zone_2_id")), .entry_granted = False, .notes = "Expired", .timestamp = Date.UtcNow}
            Assert.Equal(ACTIVITY_RESULT.RES_SUCCESS, dm.AddActivity(act, Nothing, ""))
            ' The log is read directly from the server's SQLite file, bypassing TDS, to see the
            ' row exactly as written.
            Using conn As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & server.DbFile("AcsLog")), cmd = conn.CreateCommand()
                conn.Open()
                cmd.CommandText = "SELECT Loc, Event, Dev, Code, LName, FName FROM EvnLog WHERE Code = 2002"
                Using rd = cmd.ExecuteReader()
                    Assert.True(rd.Read())
                    ' Each column of the row is turned into text and the columns are joined with
                    ' spaces, in the selected order.
                    Assert.Equal("1 297 11 2002 Turing Alan", String.Join(" ", Enumerable.Range(0, rd.FieldCount).Select(Function(c) rd(c))))
                End Using
            End Using
            ' The DSX server goes down once the next full sync has begun: it fails, and the company stays.
            AddHandler dm.LoggedEvent, Sub(g, sVal, lvl)
                                           ' Clearing every SqlClient pool after disposing the
                                           ' server stops the sync from reusing an open pooled
                                           ' connection, so its next query really fails.
                                           If sVal = "Downloading Companies" Then server.Dispose() : SqlClient.SqlConnection.ClearAllPools()
                                       End Sub
            Assert.False(edm.RunSyncNow(guid, SyncType.FullSync))
            ' Exactly one live company with an external id remains, just as after the first sync.
            Assert.Equal(1, Rows("SELECT id FROM companies WHERE external_id IS NOT NULL AND deleted_at IS NULL").Rows.Count)
        Finally
            dm.StopWatchingTables()
            server.Dispose()
        End Try
    End Sub

End Class
