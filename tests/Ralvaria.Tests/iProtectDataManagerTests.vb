' Checks the iProtect data manager from end to end against a local ciProtectStandIn host. Each
' test seeds that host's tables with SQL, starts the host, and then starts the manager with
' settings that point at the host's URL. It then runs a sync or a status check and reads the
' results back from the program database with SQL. Each test that starts a host gives it its own
' port and stops it in a Finally block.
Imports DataManagerBase
Imports iProtectStandIn
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

Public Class iProtectDataManagerTests

    ''' <summary>
    ''' Base port. The hosts started here run on PORT plus 1, 2, 4 or 5, so each test has its own
    ''' endpoint; the setup form test only writes PORT into a URL.
    ''' </summary>
    Private Const PORT As Integer = 28610

    ' Areas Outside (1) and Inside (2), reader Front (5) from Outside into Inside in reader group Staff doors (10), key group
    ' Staff (20) on Inside; Ada (photo, card 1001 valid) and Alan (card 1002 not valid), seeded through the stand-in's SQL.
    Private Shared Function StartStandIn(iPort As Integer) As ciProtectStandIn
        ' These credentials match the username and password in Settings, so the login succeeds
        ' until a test changes host.Password.
        Dim host As New ciProtectStandIn("op", "pw")
        ' The photo goes in as an X'..' hex blob literal: BitConverter.ToString gives
        ' dash-separated byte pairs, and removing the dashes leaves bare hex digits. Key 32 has
        ' ENDDATE 2024-02-01 and VALID 0, which the full sync test expects to become an invalid
        ' badge.
        host.Execute("CREATE TABLE IEDATA (VERSION TEXT); INSERT INTO IEDATA VALUES ('8.04');" &
            "CREATE TABLE PERSON (PERSONID INTEGER PRIMARY KEY, NAME TEXT, FIRSTNAME TEXT, HOMECITY TEXT, HOMEZIP TEXT, VISITOR INTEGER, HOMEADDRESSCOUNTRY TEXT, HOMEADDRESS TEXT, DEPARTMENTID INTEGER, BINARYOBJECTID BLOB);" &
            "INSERT INTO PERSON VALUES (1, 'Lovelace', 'Ada', 'London', 'N1', 0, 'UK', '12 St James Sq', 3, X'" & BitConverter.ToString(Jpeg()).Replace("-", "") & "');" &
            "INSERT INTO PERSON VALUES (2, 'Turing', 'Alan', 'Wilmslow', 'SK9', 0, 'UK', '43 Adlington Rd', 3, NULL);" &
            "CREATE TABLE CARDCLASS (CARDCLASSID INTEGER, CARDCLASSNAME TEXT); INSERT INTO CARDCLASS VALUES (4, 'Staff card');" &
            "CREATE TABLE ACCESSKEY (ACCESSKEYID INTEGER, RCN TEXT, PERSONID INTEGER, STARTDATE TEXT, ENDDATE TEXT, EXPIRATIONDATE TEXT, CARDCLASSID INTEGER, VALID INTEGER);" &
            "INSERT INTO ACCESSKEY VALUES (31, '1001', 1, '2024-01-01', '2099-01-01', '2099-01-01', 4, 1), (32, '1002', 2, '2024-01-01', '2024-02-01', '2024-02-01', 4, 0);" &
            "CREATE TABLE AREA (AREAID INTEGER, NAME TEXT, AREATYPE INTEGER); INSERT INTO AREA VALUES (1, 'Outside', 0), (2, 'Inside', 1);" &
            "CREATE TABLE READER (READERID INTEGER, NAME TEXT, AREAIN INTEGER, AREAOUT INTEGER, LASTACCESSTRANSID INTEGER); INSERT INTO READER VALUES (5, 'Front', 1, 2, 0);" &
            "CREATE TABLE READERGROUP (READERGROUPID INTEGER, NAME TEXT); INSERT INTO READERGROUP VALUES (10, 'Staff doors');" &
            "CREATE TABLE KEYGROUP (KEYGROUPID INTEGER, NAME TEXT); INSERT INTO KEYGROUP VALUES (20, 'Staff');" &
            "CREATE TABLE RDRGROUPRDR (RDRGROUPRDRID INTEGER, READERID INTEGER, READERGROUPID INTEGER); INSERT INTO RDRGROUPRDR VALUES (100, 5, 10);" &
            "CREATE TABLE AREAKEYGROUP (AREAKEYGROUPID INTEGER, AREAID INTEGER, KEYGROUPID INTEGER); INSERT INTO AREAKEYGROUP VALUES (200, 2, 20);" &
            "CREATE TABLE TIMEZONE (TIMEZONEID INTEGER, NAME TEXT, ACTIVE INTEGER); CREATE TABLE HOLIDAY (HOLIDAYID INTEGER, NAME TEXT);")
        ' The tables are seeded before Start, so the manager's first request already finds them.
        host.Start(iPort)
        Return host
    End Function

    Private Shared Function Settings(iPort As Integer) As Hashtable
        ' The pagesize of 1 lets each page hold one row, so the two-row PERSON and ACCESSKEY
        ' tables span more than one page.
        Return New Hashtable From {{"ip_address", "http://localhost:" & iPort & "/Webcontrols"}, {"username", "op"}, {"password", "pw"}, {"pagesize", 1}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        ' Builds its own plugin instance from the type registered for IPROTECT; the manager that
        ' StartDataManager runs only supplies the guid.
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.IPROTECT)), IDataManager)
        Dim guid As Guid
        ' The guid comes back through the ByRef argument and is passed into SetSettings so this
        ' instance is tied to it.
        StartDataManager(DATAMANAGER_TYPE.IPROTECT, New Hashtable, guid)
        ' The old URL is set first, so the asserted new URL can only come from the form.
        dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"ip_address", "http://old.example/Webcontrols"}}, modDatabase.GlobalDb())
        ' Fills the form's text boxes by control name, presses btnOK, and expects OK back.
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtip_address", "http://localhost:" & PORT & "/Webcontrols"}, {"txtusername", "op"}, {"txtpassword", "pw"}, {"txtpagesize", "50"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        Assert.Equal("http://localhost:" & PORT & "/Webcontrols", ht("ip_address"))
        ' Joining the values as strings lets the check pass whether pagesize is stored as text or
        ' as a number.
        Assert.Equal("op pw 50", ht("username") & " " & ht("password") & " " & ht("pagesize"))
    End Sub

    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndReadersIntoTheProgramDatabase()
        Dim host = StartStandIn(PORT + 1)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 1)
            ' With prefix "IP", source ids become external ids such as IP_1 for PERSONID 1 and
            ' IP_5 for READERID 5.
            ht("id_prefix") = "IP"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.IPROTECT, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal({"Ada Lovelace", "Alan Turing"}, Rows("SELECT first_name || ' ' || last_name AS n FROM users WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("n"))))
            Dim dtBadges = Rows("SELECT b.badge_no, u.external_id, bt.name, b.invalid FROM badges b JOIN users u ON u.id = b.user_id LEFT JOIN badge_types bt ON bt.id = b.badge_type_id ORDER BY b.badge_no")
            ' The badge type name comes from CARDCLASS 4 through a LEFT JOIN; ToString turns a
            ' missing name into an empty string.
            Assert.Equal("1001 IP_1 Staff card;1002 IP_2 Staff card", String.Join(";", dtBadges.Rows.Cast(Of DataRow)().Select(Function(r) r("badge_no") & " " & r("external_id") & " " & r("name").ToString())))
            ' Rows are ordered by badge_no, so row 1 is badge 1002, the expired and not valid key.
            Assert.StartsWith("EXPIRATION DATE EXCEEDED", dtBadges.Rows(1)("invalid").ToString())
            ' Only Ada was seeded with a photo, and the length check shows that bytes really
            ' arrived.
            Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.picture_id = p.id WHERE u.external_id = 'IP_1' AND length(p.picture) > 0").Rows.Count)
            Assert.Equal("Front", Rows("SELECT name FROM readers WHERE external_id = 'IP_5'").Rows(0)(0))
            ' READER 5 has AREAIN 1 (Outside) and AREAOUT 2 (Inside), which map to the door's
            ' zone_1 and zone_2.
            Assert.Equal("Outside Inside", Rows("SELECT z1.name || ' ' || z2.name FROM doors d JOIN zones z1 ON z1.id = d.zone_1_id JOIN zones z2 ON z2.id = d.zone_2_id WHERE d.external_id = 'IP_5'").Rows(0)(0))
            ' IP_10 sorts before IP_20, so the reader group comes before the key group.
            Assert.Equal("Staff doors;Staff", String.Join(";", Rows("SELECT name FROM groups WHERE external_id IN ('IP_10','IP_20') ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0)))))
            Assert.Equal(1, Rows("SELECT gr.id FROM groups_readers gr JOIN readers r ON r.id = gr.reader_id JOIN groups g ON g.id = gr.group_id WHERE r.external_id = 'IP_5' AND g.external_id = 'IP_10'").Rows.Count)
            Assert.Equal(1, Rows("SELECT gz.id FROM groups_zones gz JOIN zones z ON z.id = gz.zone_id JOIN groups g ON g.id = gz.group_id WHERE z.name = 'Inside' AND g.external_id = 'IP_20'").Rows.Count)
        Finally
            ' Stopping in Finally frees the port even when an assertion fails.
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ActivityPullFindsTheReaderAndDoorOfAnAccess()
        Dim host = StartStandIn(PORT + 4)
        ' TRANSVIEW is added after Start, and the running host still serves it. The access text
        ' names reader Front and card 1001.
        host.Execute("CREATE TABLE TRANSVIEW (TRANSID INTEGER, TEXT TEXT, TRANSTYPE INTEGER, TIME TEXT);" &
            "INSERT INTO TRANSVIEW VALUES (300, 'Access => Reader: Front, Card: 1001, Person: Lovelace, Card number presentation: Staff card', 1, '2024-06-01 09:30:00');")
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.IPROTECT, Settings(PORT + 4), guid)
            ' The full sync must run first, so that the reader, door and badge already exist when
            ' the activity is matched; AndAlso skips the activity sync if the full sync fails.
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync) AndAlso edm.RunSyncNow(guid, SyncType.DMActivitySync))
            ' The expected door name is the reader name with a "dr_" prefix.
            Assert.Equal("Front dr_Front 1001", Rows("SELECT r.name || ' ' || d.name || ' ' || a.badge_no FROM badge_activities a JOIN readers r ON r.id = a.reader_id JOIN doors d ON d.id = a.door_id").Rows(0)(0))
        Finally
            host.Stop()
        End Try
    End Sub

    ' Occupancy asks each zone's area for the keys in it: Ada's key is Inside since 09:30, last read at the Front reader.
    <Fact>
    Public Sub OccupancyPutsUsersInTheAreaTheirKeyIsIn()
        Dim host = StartStandIn(PORT + 5)
        ' Key 31 is in area 2 (Inside), while key 32 is in area 3, which is not seeded. That is
        ' why only IP_1 is expected. Both keys were last read at reader 5.
        host.Execute("CREATE TABLE ACCESSKEYVIEW (ACCESSKEYID INTEGER, PERSONID INTEGER, AREANR INTEGER, AREANRTIME TEXT, LASTCARDUSAGE TEXT);" &
            "INSERT INTO ACCESSKEYVIEW VALUES (31, 1, 2, '2024-06-01 09:30:00', '2024-06-01 09:30:00'), (32, 2, 3, '2024-06-01 09:00:00', '2024-06-01 09:00:00');" &
            "CREATE TABLE READERACCESSKEY (ACCESSKEYID INTEGER, READERID INTEGER); INSERT INTO READERACCESSKEY VALUES (31, 5), (32, 5);")
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 5)
            ' Occupancy is pulled only when pull_data_manager_occupancy is set, and the prefix
            ' makes the user appear as IP_1.
            ht("id_prefix") = "IP" : ht("pull_data_manager_occupancy") = True
            Dim edm = StartDataManager(DATAMANAGER_TYPE.IPROTECT, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync) AndAlso edm.RunSyncNow(guid, SyncType.OccupancySync))
            ' String.Join over the rows makes any extra occupancy row show up as a mismatch.
            Assert.Equal("IP_1 Inside Front", String.Join(";", Rows("SELECT u.external_id || ' ' || z.name || ' ' || r.name FROM user_occupancy o JOIN users u ON u.id = o.id JOIN zones z ON z.id = o.current_zone_id " &
                "JOIN readers r ON r.id = o.last_seen_reader_id").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0)))))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDownOrRefusesTheLogin()
        Dim host = StartStandIn(PORT + 2)
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.IPROTECT, Settings(PORT + 2), guid)
        Try
            ' With the wrong password the login is refused, so the status is False even though the
            ' host is up.
            host.Password = "other" ' first: a session once open stays open
            Assert.False(edm.GetConnectedStatus(guid, ""))
            host.Password = "pw"
            ' Once the password matches again, the same manager reports that it is connected.
            Assert.True(edm.GetConnectedStatus(guid, ""))
        Finally
            host.Stop()
        End Try
        ' After Stop nothing answers on the port, so the status is False even though a session was
        ' opened earlier.
        Assert.False(edm.GetConnectedStatus(guid, ""))
    End Sub

End Class
