Imports System.IO
Imports DataManagerBase
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

' 013 against the SMS SDK stand-in (stubs/SMS): the SMS database is a SQLite file <db_name>.db3 in the data directory,
' seeded from SMSSeed.sql (two cardholders with a badge each, two areas, readers, a timezone, an area access).
' Its GetStatus reports True by design (the code tests no connection), and its activity send runs the SQL Server
' stored procedure gsp_InsertCrdHistory, so neither is tested here.
Public Class CalleTraTests

    Private Shared Function Settings(sDir As String) As Hashtable
        Return New Hashtable From {{"sp_hostname", "localhost"}, {"db_hostname", "localhost"}, {"db_name", "SMS"}, {"data_directory", sDir}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim guid As Guid
        Dim dm = StartDataManager(DATAMANAGER_TYPE.ZENBEBEX, Settings("/tmp/sms"), guid).GetInternalDM(guid)
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtDBName", "SMS2"}, {"txtDataDirectory", "/tmp/sms2"}}, "btnOkay"))
        Dim ht = dm.GetSettings()
        Assert.Equal({"localhost", "SMS2", "/tmp/sms2"}, {CStr(ht("sp_hostname")), CStr(ht("db_name")), CStr(ht("data_directory"))})
    End Sub

    ' With an id prefix, as a second data manager has: the links and a pulled card read find the stored rows by the
    ' prefixed ids.
    <Fact>
    Public Sub FullSyncBringsUsersBadgesReadersTimezonesAndUserZonesIntoTheProgramDatabase()
        Dim sDir = Path.Combine(Path.GetTempPath(), "sms_" & System.Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        modMain.CreateDatabase(Path.Combine(sDir, "SMS.db3"), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SMSSeed.sql"))
        File.AppendAllText(Path.Combine(sDir, "seed.sql"), "INSERT INTO CrdHistory VALUES (71, '" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "', 1, 0, 5, 31, 22, 3, '1001', 1, 0, 0, 0, 0)")
        modMain.CreateDatabase(Path.Combine(sDir, "SMS.db3"), Path.Combine(sDir, "seed.sql"))
        Dim guid As Guid
        Dim ht = Settings(sDir)
        ht("id_prefix") = "CT" : ht("download_doors") = True : ht("sync_dm_activities") = True
        Dim edm = StartDataManager(DATAMANAGER_TYPE.ZENBEBEX, ht, guid)
        Dim dm = edm.GetInternalDM(guid)
        dm.StartWatchingTables()
        Try
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal("1001 Ada Lovelace ;1002 Alan Turing BLOCKED", Bosch5DataManagerTests.WaitFor("SELECT b.badge_no, u.first_name, u.last_name, b.invalid FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no", "1001 Ada Lovelace ;1002 Alan Turing BLOCKED"))
            Assert.Equal("Lab Lovelace Always", Bosch5DataManagerTests.WaitFor("SELECT z.name, u.last_name, t.name FROM users_zones uz JOIN zones z ON z.id = uz.zone_id JOIN users u ON u.id = uz.user_id JOIN timezones t ON t.id = uz.timezone_id", "Lab Lovelace Always"))
            Assert.Equal("Back Reader;Front Reader", Bosch5DataManagerTests.WaitFor("SELECT name FROM readers WHERE external_id IS NOT NULL ORDER BY name", "Back Reader;Front Reader"))
            Assert.Equal("1 Always", Bosch5DataManagerTests.WaitFor("SELECT COUNT(*), t.name FROM timezone_intervals i JOIN timezones t ON t.id = i.timezone_id WHERE monday = 1 AND sunday = 0", "1 Always"))
            Assert.Equal("Front Reader Door Front Reader Lab", Bosch5DataManagerTests.WaitFor("SELECT d.name, r.name, z.name FROM doors d JOIN readers r ON r.id = d.external_entry_reader_id JOIN zones z ON z.id = d.zone_2_id WHERE d.external_id = 'CT_31'", "Front Reader Door Front Reader Lab"))
            Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
            Assert.Equal("Lovelace 1001 Front Reader Lab", Bosch5DataManagerTests.WaitFor("SELECT u.last_name, b.badge_no, r.name, z.name FROM badge_activities a JOIN users u ON u.id = a.user_id JOIN badges b ON b.id = a.badge_id JOIN readers r ON r.id = a.reader_id JOIN zones z ON z.id = a.zone_end_id", "Lovelace 1001 Front Reader Lab"))
        Finally
            dm.StopWatchingTables()
        End Try
    End Sub

End Class
