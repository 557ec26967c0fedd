Imports System.IO
Imports AvigilonACMStandIn
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Xunit

' 003 against the ACM stand-in (stubs/AvigilonACM, its AvigilonACMSeed folder: areas Lobby/Lab, doors Lab Door/Lobby Door,
' access group Lab Access on Lab Door, role Staff holding it, Ada (1001, badge 5001, photo, Staff) and Alan (1002, visitor,
' badge 5002 lost)) on port 21720 (the sync tests on 23100-23103 and 24510, the plug-in's XML events port 28703, below the machine's ephemeral ports). The plug-in keeps its REST client for the life of an instance.
Public Class AvigilonACMDataManagerTests

    Private Const PG As String = "Host=localhost;Port=5432;Username=standin;Password=standin"

    Private Shared Function StartStandIn(Optional iPort As Integer = 21720) As cAvigilonACMStandIn
        Dim host As New cAvigilonACMStandIn(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AvigilonACMSeed"), "admin", "secret")
        host.Start(iPort)
        Return host
    End Function

    Private Shared Function Settings(Optional iPort As Integer = 21720) As Hashtable
        Return New Hashtable From {{"server_ip", "localhost"}, {"server_port", CStr(iPort)}, {"use_ssl", False}, {"username", "admin"}, {"password", "secret"}, {"xml_events_port", "21721"}}
    End Function

    Private Shared Function Values(sSQL As String) As String
        Return String.Join(";", Rows(sSQL).Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray)))
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim host = StartStandIn()
        Try
            Dim guid As Guid
            Dim dm = StartDataManager(DATAMANAGER_TYPE.AVIGILON_ACM, Settings(), guid).GetInternalDM(guid)
            Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtServerPort", "21722"}, {"txtPostGREDatabase", "acm"}}, "btnOK"))
            Dim ht = dm.GetSettings()
            Assert.Equal({"localhost", "21722", "acm"}, {CStr(ht("server_ip")), CStr(ht("server_port")), CStr(ht("postgre_database"))})
            ' A key without a control on the form comes back as it was.
            Assert.Equal(guid, ht("dm_guid"))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDown()
        Dim host = StartStandIn()
        Dim guid As Guid
        Dim dm = StartDataManager(DATAMANAGER_TYPE.AVIGILON_ACM, Settings(), guid).GetInternalDM(guid)
        Dim sErr As String = ""
        Assert.True(dm.GetStatus(sErr), sErr)
        host.Stop()
        Assert.False(dm.GetStatus(sErr))
    End Sub

    ' An entry through a door mapped to ACM reader "rdr-7" (stored with the id prefix) reaches the gateway found by GetStatus as a
    ' transaction naming that reader (400: granted locally, the default).
    <Fact>
    Public Sub AddActivityReachesTheStandIn()
        Dim host = StartStandIn()
        Try
            Dim guid As Guid
            Dim ht = Settings()
            ht("id_prefix") = "AV"
            Dim dm = StartDataManager(DATAMANAGER_TYPE.AVIGILON_ACM, ht, guid).GetInternalDM(guid)
            Assert.True(dm.GetStatus(""))
            Assert.Equal(1, Ralvaria.DatabaseSync.modDatabase.ExecuteNonQuery("INSERT INTO doors (id, name, zone_1_id, zone_2_id, external_id) VALUES (81, 'Lab Door', 1, 2, 'AV_rdr-7')", ""))
            Dim sErr As String = ""
            Dim act As New BadgeActivityData With {.door_id = 81, .zone_end_id = 2, .badge_no = "5001", .badge_id = 3, .entry_granted = True, .timestamp = New Date(2026, 1, 2, 3, 4, 5)}
            Assert.Equal(modXPEModelDataTypes.ACTIVITY_RESULT.SUCCESS, dm.AddActivity(act, Nothing, sErr))
            Dim t = Assert.Single(host.Transactions)
            Assert.Equal({"rdr-7", "5001", "20260102030405Z", "400"}, {t("evdn"), t("cardno"), t("transtime"), t("address")})
        Finally
            host.Stop()
        End Try
    End Sub

    ' With an id prefix the stored ids carry it, and the links are found through them.
    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsReadersDoorsAndZonesIntoTheProgramDatabase()
        Dim host = StartStandIn(23100)
        Try
            Dim guid As Guid
            Dim ht = Settings(23100)
            ht("id_prefix") = "AV"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.AVIGILON_ACM, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal("Ada Lovelace 5001  1;Alan Turing 5002 Lost 0", Values("SELECT u.first_name, u.last_name, b.badge_no, b.invalid, (SELECT COUNT(*) FROM pictures p WHERE p.id = u.picture_id AND length(p.picture) > 0) FROM users u JOIN badges b ON b.user_id = u.id ORDER BY b.badge_no"))
            Assert.Equal("Lab Door Lab Door Lobby Lab;Lobby Door Lobby Door Lab Lobby", Values("SELECT d.name, r.name, z1.name, z2.name FROM doors d JOIN readers r ON r.id = d.external_entry_reader_id JOIN zones z1 ON z1.id = d.zone_1_id JOIN zones z2 ON z2.id = d.zone_2_id ORDER BY d.name"))
            Assert.Equal("Lab Access Lab Door", Values("SELECT g.name, r.name FROM groups_readers gr JOIN groups g ON g.id = gr.group_id JOIN readers r ON r.id = gr.reader_id"))
            Assert.Equal("Ada Lab Access;Ada Role: Staff", Values("SELECT u.first_name, g.name FROM groups_users gu JOIN users u ON u.id = gu.user_id JOIN groups g ON g.id = gu.group_id ORDER BY g.name"))
        Finally
            host.Stop()
        End Try
    End Sub

    ' A custom sync of zones and of readers, run again after an area and a door are gone from the ACM, drops them: each run
    ' raises what its own pull holds, not that added to the pulls before it.
    <Fact>
    Public Sub ARepeatedSingleTableSyncDropsTheAreaAndDoorRemovedFromTheACM()
        Dim sSeed = Path.Combine(Path.GetTempPath(), "acm_" & System.Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sSeed)
        For Each sFile In {"areas.xml", "doors.xml"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AvigilonACMSeed", sFile), Path.Combine(sSeed, sFile))
        Next
        Dim host As New cAvigilonACMStandIn(sSeed, "admin", "secret")
        host.Start(23103)
        Try
            Dim guid As Guid
            Dim dm = StartDataManager(DATAMANAGER_TYPE.AVIGILON_ACM, Settings(23103), guid).GetInternalDM(guid)
            Dim sErr As String = ""
            For iRun = 1 To 2
                Assert.True(dm.UpdateSingleTable(Nothing, modDataManagerEnums.LISTS.ZONES, False, sErr), sErr)
                Assert.True(dm.UpdateSingleTable(Nothing, modDataManagerEnums.LISTS.READERS, False, sErr), sErr)
                host.Stop()
                File.WriteAllText(Path.Combine(sSeed, "areas.xml"), "<areas><area><dn>cn=a1,ou=areas,dc=plasec</dn><plasecName>Lobby</plasecName></area></areas>")
                File.WriteAllText(Path.Combine(sSeed, "doors.xml"), "<doors><door><dn>cn=d1,ou=doors,dc=plasec</dn><plasecName>Lab Door</plasecName><plasecdoorAccesscfg>1</plasecdoorAccesscfg></door></doors>")
                host = New cAvigilonACMStandIn(sSeed, "admin", "secret")
                host.Start(23103)
            Next
            Assert.Equal("Lobby", Values("SELECT name FROM zones WHERE deleted_at IS NULL AND external_id IS NOT NULL"))
            Assert.Equal("Lab Door", Values("SELECT name FROM doors WHERE deleted_at IS NULL AND external_id IS NOT NULL"))
        Finally
            host.Stop()
        End Try
    End Sub

    ' A granted entry the ACM pushes to the XML events port is queued and becomes a badge activity of Ada at the Lab Door's
    ' reader and zone, the synced rows carrying an id prefix.
    <Fact>
    Public Sub AnXMLEventOfTheEventsPortBecomesABadgeActivity()
        Dim host = StartStandIn(23102)
        Try
            Dim guid As Guid
            Dim ht = Settings(23102)
            ht("id_prefix") = "AV" : ht("xml_events_port") = "28703" : ht("enable_msmq") = True : ht("msmq_name") = ".\Private$\" & System.Guid.NewGuid().ToString("N")
            Dim edm = StartDataManager(DATAMANAGER_TYPE.AVIGILON_ACM, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim dm = DirectCast(edm.GetInternalDM(guid), cBaseDataManager)
            dm.StartWatchingTables()
            Threading.Thread.Sleep(500)
            Using tc As New Net.Sockets.TcpClient("127.0.0.1", 28703)
                Dim ba = Text.Encoding.ASCII.GetBytes("<EVENT><cn>e1</cn><plasectrxEvtypeaddress>8</plasectrxEvtypeaddress><plasectrxIdentityDN>cn=1001,ou=identities,dc=plasec</plasectrxIdentityDN>" &
                    "<plasectrxSourceDN>cn=d1,ou=doors,dc=plasec</plasectrxSourceDN><plasectrxCardno>5001</plasectrxCardno><plasectrxPaneldateUTC>20260102030405Z</plasectrxPaneldateUTC></EVENT>")
                tc.GetStream().Write(ba, 0, ba.Length)
                Dim sw = Stopwatch.StartNew()
                While Rows("SELECT id FROM badge_activities").Rows.Count = 0 AndAlso sw.ElapsedMilliseconds < 30000
                    Threading.Thread.Sleep(100)
                End While
            End Using
            dm.StopWatchingTables()
            Assert.Equal("Lovelace 5001 Lab Door Lab Door Lab", Values("SELECT u.last_name, b.badge_no, r.name, d.name, z.name FROM badge_activities a JOIN users u ON u.id = a.user_id " &
                "JOIN badges b ON b.id = a.badge_id JOIN readers r ON r.id = a.reader_id JOIN doors d ON d.id = a.door_id JOIN zones z ON z.id = a.zone_end_id"))
        Finally
            host.Stop()
        End Try
    End Sub

    ' The ACM with an id prefix and its transaction database (rpt_trx, with the rows of sRows), fully synced, then st run.
    ' Needs the local PostgreSQL with role standin/standin (CREATEDB), as .ci/run sets up.
    Private Shared Sub SyncWithTransactions(iPort As Integer, sRows As String, st As SyncType)
        cAvigilonACMStandIn.CreateTransactionDatabase(PG, "INSERT INTO rpt_trx (id, evtypeaddress, trxdateutc, trxdate, lastacc, loggeddateutc, identitydn, sourcedn, cardno, fullname) " & sRows)
        Dim host = StartStandIn(iPort)
        Try
            Dim guid As Guid
            Dim ht = Settings(iPort)
            For Each kv In {"postgre_ip_address=localhost", "postgre_port=5432", "postgre_database=standin_avigilonacm", "postgre_username=standin", "postgre_password=standin",
                            "sync_dm_activities=True", "pull_data_manager_occupancy=True", "id_prefix=AV"}
                ht(kv.Split("="c)(0)) = kv.Split("="c)(1)
            Next
            Dim edm = StartDataManager(DATAMANAGER_TYPE.AVIGILON_ACM, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            edm.RunSyncNow(guid, st)
        Finally
            host.Stop()
        End Try
    End Sub

    ' Granted entries (evtypeaddress 8) of the last day become badge activities at the reader's zone; a denied one (7) does not.
    <Fact>
    Public Sub TransactionsInRptTrxBecomeBadgeActivities()
        SyncWithTransactions(23101, "SELECT i, CASE WHEN i = 3 THEN 7 ELSE 8 END, extract(epoch from now())::bigint - 60 * i, NULL, NULL, extract(epoch from now())::bigint - 60 * i, " &
            "'cn=100' || i || ',ou=identities,dc=plasec', 'cn=d' || i || ',ou=doors,dc=plasec', '500' || i, 'Person ' || i FROM generate_series(1, 3) i", SyncType.DMActivitySync)
        Assert.Equal("5001 Lovelace Lab Door Lab True;5002 Turing Lobby Door Lobby True", Values("SELECT a.badge_no, u.last_name, r.name, z.name, a.entry_granted FROM badge_activities a JOIN users u ON u.id = a.user_id JOIN readers r ON r.id = a.reader_id JOIN zones z ON z.id = a.zone_end_id ORDER BY a.badge_no"))
    End Sub

    ' The occupancy pull puts each identity in the zone its door leads into, by its latest granted entry (Ada: Lobby Door,
    ' then Lab Door); a denied one (7, Alan) places nobody.
    <Fact>
    Public Sub OccupancySyncPutsEachIdentityInTheZoneOfItsLatestEntry()
        SyncWithTransactions(24510, "SELECT i, CASE WHEN i = 3 THEN 7 ELSE 8 END, extract(epoch from now())::bigint - 600 * (4 - i), i, i, 0, 'cn=100' || (1 + i / 3) || ',ou=identities,dc=plasec', " &
            "'cn=d' || (1 + i % 2) || ',ou=doors,dc=plasec', '', '' FROM generate_series(1, 3) i", SyncType.OccupancySync)
        Assert.Equal("Lovelace Lab Lab Door", Values("SELECT u.last_name, z.name, r.name FROM user_occupancy o JOIN users u ON u.id = o.id JOIN zones z ON z.id = o.current_zone_id JOIN readers r ON r.id = o.last_seen_reader_id"))
    End Sub

End Class
