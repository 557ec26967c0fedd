Imports System.IO
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

' 013 against the SMS SDK stand-in (stubs/SMS): the SMS database is SQL Server's, here the SqlServerTds stand-in over
' <dir>/SMS.db3, seeded from SMSSeed.sql (two cardholders with a badge each, two areas, readers, a timezone, an area
' access, the procedure gsp_InsertCrdHistory). Its GetStatus reports True by design (the code tests no connection).
Public Class CalleTraTests

    Private Shared Function Settings(sDir As String, Optional iPort As Integer = 0) As Hashtable
        ' db_hostname joins host and port with a comma. iPort defaults to 0 for the setup-form
        ' test, which opens no connection.
        Return New Hashtable From {{"sp_hostname", "localhost"}, {"db_hostname", "127.0.0.1," & iPort}, {"db_name", "SMS"}, {"data_directory", sDir}}
    End Function

    ' A SQL Server stand-in over a new folder holding the seeded SMS database.
    Private Shared Function StartSms(ByRef sDir As String) As SqlServerTds.TdsServer
        ' Each call gets its own folder, named with a fresh guid in "N" form, so tests never share
        ' a database file.
        sDir = Path.Combine(Path.GetTempPath(), "sms_" & System.Guid.NewGuid().ToString("N"))
        ' The server is given port 0 and the folder; the tests read its actual port from
        ' server.Port.
        Dim server As New SqlServerTds.TdsServer(0, sDir)
        ' server.DbFile("SMS") names the database file that the seed script is applied to.
        modMain.CreateDatabase(server.DbFile("SMS"), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SMSSeed.sql"))
        Return server
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim guid As Guid
        ' The data directory "/tmp/sms" only fills the form; nothing here reads or creates it.
        Dim dm = StartDataManager(DATAMANAGER_TYPE.ZENBEBEX, Settings("/tmp/sms"), guid).GetInternalDM(guid)
        ' The two typed fields replace db_name and data_directory; btnOkay saves them.
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtDBName", "SMS2"}, {"txtDataDirectory", "/tmp/sms2"}}, "btnOkay"))
        Dim ht = dm.GetSettings()
        ' sp_hostname keeps its value from Settings. default_zone was never set and reads back as
        ' "-1".
        Assert.Equal({"localhost", "SMS2", "/tmp/sms2", "-1"}, {CStr(ht("sp_hostname")), CStr(ht("db_name")), CStr(ht("data_directory")), CStr(ht("default_zone"))})
        ' Cancel leaves the stored settings and reports the cancel.
        Assert.Equal(DialogResult.Cancel, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtDBName", "SMS3"}}, "btnCancel"))
        ' The earlier value SMS2 is still stored, so the cancelled edit to SMS3 was dropped.
        Assert.Equal("SMS2", CStr(dm.GetSettings()("db_name")))
    End Sub

    ' With an id prefix, as a second data manager has: the links and a pulled card read find the stored rows by the
    ' prefixed ids.
    <Fact>
    Public Sub FullSyncBringsUsersBadgesReadersTimezonesAndUserZonesIntoTheProgramDatabase()
        Dim sDir As String = Nothing
        Dim server = StartSms(sDir)
        ' One card read is added with the current local time: device 31, area 22, cardholder 3,
        ' encoded id 1001. The activity sync at the end then has a record to pull.
        File.WriteAllText(Path.Combine(sDir, "seed.sql"), "INSERT INTO CrdHistory (TrnHisID, TransactionDateTime, TransactionCodeID, SystemID, ControllerID, DeviceID, AreaID, CardholderID, EncodedID, IssueCode, CardreadData, KeyboardData, FloorNumber, SPMessageType) " &
                          "VALUES (71, '" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "', 1, 0, 5, 31, 22, 3, '1001', 1, 0, 0, 0, 0)")
        ' The extra script runs against the same database file that was seeded.
        modMain.CreateDatabase(server.DbFile("SMS"), Path.Combine(sDir, "seed.sql"))
        Dim guid As Guid
        Dim ht = Settings(sDir, server.Port)
        ' With id_prefix "CT", external ids are stored with the prefix, so the door from device 31
        ' is found as "CT_31".
        ht("id_prefix") = "CT" : ht("download_doors") = True : ht("sync_dm_activities") = True
        Dim edm = StartDataManager(DATAMANAGER_TYPE.ZENBEBEX, ht, guid)
        Dim dm = edm.GetInternalDM(guid)
        ' Watching starts before the sync and stops in Finally, even when an assertion fails.
        dm.StartWatchingTables()
        Try
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' Columns are joined by spaces and rows by ";". The first badge has an empty invalid
            ' column, so its part ends in a space, while the second is marked BLOCKED.
            Assert.Equal("1001 Ada Lovelace ;1002 Alan Turing BLOCKED", Bosch5DataManagerTests.WaitFor("SELECT b.badge_no, u.first_name, u.last_name, b.invalid FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no", "1001 Ada Lovelace ;1002 Alan Turing BLOCKED"))
            ' The single area access arrives as one users_zones row tying the Lab zone, a user and
            ' the Always timezone.
            Assert.Equal("Lab Lovelace Always", Bosch5DataManagerTests.WaitFor("SELECT z.name, u.last_name, t.name FROM users_zones uz JOIN zones z ON z.id = uz.zone_id JOIN users u ON u.id = uz.user_id JOIN timezones t ON t.id = uz.timezone_id", "Lab Lovelace Always"))
            Assert.Equal("Back Reader;Front Reader", Bosch5DataManagerTests.WaitFor("SELECT name FROM readers WHERE external_id IS NOT NULL ORDER BY name", "Back Reader;Front Reader"))
            ' Exactly one interval of Always is on Mondays and off Sundays.
            Assert.Equal("1 Always", Bosch5DataManagerTests.WaitFor("SELECT COUNT(*), t.name FROM timezone_intervals i JOIN timezones t ON t.id = i.timezone_id WHERE monday = 1 AND sunday = 0", "1 Always"))
            ' The door is named after its entry reader, Front Reader, and its second zone is Lab.
            Assert.Equal("Front Reader Door Front Reader Lab", Bosch5DataManagerTests.WaitFor("SELECT d.name, r.name, z.name FROM doors d JOIN readers r ON r.id = d.external_entry_reader_id JOIN zones z ON z.id = d.zone_2_id WHERE d.external_id = 'CT_31'", "Front Reader Door Front Reader Lab"))
            ' The activity sync pulls the CrdHistory row inserted above.
            Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
            ' Device 31 and area 22 resolve to the Front Reader reader and the Lab end zone,
            ' through the prefixed ids.
            Assert.Equal("Lovelace 1001 Front Reader Lab", Bosch5DataManagerTests.WaitFor("SELECT u.last_name, b.badge_no, r.name, z.name FROM badge_activities a JOIN users u ON u.id = a.user_id JOIN badges b ON b.id = a.badge_id JOIN readers r ON r.id = a.reader_id JOIN zones z ON z.id = a.zone_end_id", "Lovelace 1001 Front Reader Lab"))
        Finally
            dm.StopWatchingTables()
            server.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub PartialPullAndSentActivityGoThroughTheSqlServerDatabase()
        Dim sDir As String = Nothing
        Dim server = StartSms(sDir)
        Dim ht = Settings(sDir, server.Port)
        ht("partial_database_pull") = True
        ht("download_doors") = True
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.ZENBEBEX, ht, guid)
        Dim dm = edm.GetInternalDM(guid)
        dm.StartWatchingTables()
        Try
            ' This test runs only the partial sync, with partial_database_pull on.
            Assert.True(edm.RunSyncNow(guid, SyncType.PartialDataSync))
            Assert.Equal("1001 Lovelace;1002 Turing", Bosch5DataManagerTests.WaitFor("SELECT b.badge_no, u.last_name FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no", "1001 Lovelace;1002 Turing"))
            ' The result is not asserted. The door row that the next query reads must exist before
            ' it runs.
            Bosch5DataManagerTests.WaitFor("SELECT COUNT(*) FROM doors d JOIN readers r ON r.id = d.external_entry_reader_id WHERE r.name = 'Front Reader'", "1")
            ' The comma join pairs the user with the Front Reader door, and Rows(0) takes that
            ' single pair.
            Dim r = Rows("SELECT u.id AS user_id, d.id AS door_id, d.zone_2_id FROM users u, doors d JOIN readers r ON r.id = d.external_entry_reader_id WHERE u.last_name = 'Lovelace' AND r.name = 'Front Reader'").Rows(0)
            ' zone_end_id is the door's second zone, and user_name is the text expected in
            ' CardholderName.
            Dim act As New BadgeActivityData With {.id = 9, .user_id = r("user_id"), .user_name = "Ada Lovelace", .badge_no = "1001", .door_id = r("door_id"), .zone_end_id = r("zone_2_id"), .entry_granted = True, .timestamp = Date.UtcNow, .notes = ""}
            Assert.Equal(ACTIVITY_RESULT.ACTIVITY_RESULT_SUCCESS, dm.AddActivity(act, Nothing, ""))
            Dim sRow As String = ""
            For i = 1 To 50
                ' A new connection each pass reads what the server has written by then.
                Using conn As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & server.DbFile("SMS")), cmd = conn.CreateCommand()
                    conn.Open()
                    cmd.CommandText = "SELECT TransactionCodeID, DeviceID, AreaID, CardholderID, EncodedID, CardholderName FROM CrdHistory"
                    Using rd = cmd.ExecuteReader()
                        If rd.Read() Then sRow = String.Join(" ", Enumerable.Range(0, rd.FieldCount).Select(Function(c) rd(c)))
                    End Using
                End Using
                If sRow <> "" Then Exit For
                Threading.Thread.Sleep(200)
            Next
            ' The stored row holds code 1, device 31, area 22, cardholder 3 and encoded id 1001.
            ' These are the database's own ids for the door, zone and person, not the local ones.
            Assert.Equal("1 31 22 3 1001 Ada Lovelace", sRow)
        Finally
            dm.StopWatchingTables()
            server.Dispose()
        End Try
    End Sub

End Class
