' Tests the PACOMGMS data manager against a SQLite GMS database that each seeding creates fresh
' and names in the GMS_DATABASE environment variable. SeedGms fills the GMS tables and
' SyncedDataManager seeds, starts the manager and runs a full sync. The tests then compare rows of
' the program's database, flattened by Value into one string. They cover the setup form, the full
' sync with an id prefix, a card read passing from PacomGmsListenerForXpe through the event file,
' an activity written into LOGDATA and pulled back, and the connected status.
Imports System.IO
Imports System.Threading
Imports DataManagerBase
Imports Pacom.Gms.EventDispatching
Imports Pacom.GMS_API.Database
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Xunit

' 016 against the GMS stand-in (a SQLite file named by GMS_DATABASE), with 025's listener writing the GMS events.
Public Class PacomGMSTests

    ' Two cardholders (Ada valid with a photo and a group, Alan blocked), two readers of site 1, a weekday timezone
    ' and the reader group that gives Ada's group the entry reader; one operator at workstation 3.
    Private Shared Sub SeedGms()
        ' The variable is set before any SqlDataAccess call, so the inserts below go to this new
        ' temp file. The status test shows that later calls also follow the variable's current
        ' value. The GUID in the name keeps two tests from sharing one database.
        Environment.SetEnvironmentVariable("GMS_DATABASE", Path.Combine(Path.GetTempPath(), "gms_" & Guid.NewGuid().ToString("N") & ".db3"))
        ' Card 1001 has status 1 (Valid) and access group 5, and card 1002 has status 2 (Blocked)
        ' and no group. Reader group 9 pairs site 1 reader 2 with timezone 4, and
        ' GLOBALACCESSGROUPCFG gives group 5 that reader group. That is why only "Lab In" reaches
        ' groups_readers. The operator row matches Settings.
        For Each sSQL In {"INSERT INTO carddetail (CardNumber, LastName, FirstName, PersonalID, ModDate, ModTime) VALUES (1001, 'Lovelace', 'Ada', 'E1', 20260101, 120000), (1002, 'Turing', 'Alan', 'E2', 20260102, 90000)",
                          "INSERT INTO CARDINFO VALUES (1001, 1, 20260101, 20301231, 1), (1002, 1, 20260101, 20301231, 2)",
                          "INSERT INTO cardcode VALUES (1001, '1001', 0, '12', 'P1'), (1002, '1002', 0, '12', 'P2')",
                          "INSERT INTO cardstatustypes VALUES (1, 'Valid'), (2, 'Blocked')", "INSERT INTO CARDTYPES VALUES (1, 'Staff')",
                          "INSERT INTO GLOBALACCESSGROUP VALUES (5, 'Lab staff')", "INSERT INTO CARDACCESSINFO VALUES (1001, 5, 0)",
                          "INSERT INTO SITE_READER VALUES (1, 2, 'Lab In'), (1, 3, 'Lab Out')",
                          "INSERT INTO GLOBALREADERGROUPCFG VALUES (9, 1, 2, 4)", "INSERT INTO GLOBALACCESSGROUPCFG VALUES (9, 5)",
                          "INSERT INTO TIMEZONES VALUES (4, 'Weekdays', 1, '08:00-18:00', '08:00-18:00', '08:00-18:00', '08:00-18:00', '08:00-18:00', '', '')",
                          "INSERT INTO OPERATORS VALUES ('op', 'pw', 3)"}
            ' ExecuteScalar only runs each insert; its result is ignored.
            SqlDataAccess.ExecuteScalar(CommandType.Text, sSQL)
        Next
        ' The photo is inserted through a parameter because Jpeg() returns binary data that cannot
        ' sit in the literal SQL above.
        Using conn = SqlDataAccess.OpenConnection(), cmd = conn.CreateCommand()
            cmd.CommandText = "INSERT INTO PHOTOS VALUES (1001, @img, '2026-01-01')"
            cmd.Parameters.AddWithValue("@img", Jpeg())
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' These credentials match the seeded OPERATORS row, so the login succeeds until the status
    ''' test changes the password.
    ''' </summary>
    Private Shared Function Settings() As Hashtable
        Return New Hashtable From {{"WorkstationId", "3"}, {"UserName", "op"}, {"Password", "pw"}}
    End Function

    ''' <summary>
    ''' Columns are joined with spaces and rows with semicolons. For example, rows (1001, Ada) and
    ''' (1002, Alan) give "1001 Ada;1002 Alan". No rows give "", which the polling loop waits on.
    ''' </summary>
    Private Shared Function Value(sSQL As String) As String
        Return String.Join(";", Rows(sSQL).Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray)))
    End Function

    ''' <summary>
    ''' Joins each badge activity to its badge, user and reader. The event-file test widens the
    ''' SELECT by inserting extra columns before " FROM".
    ''' </summary>
    Private Const sActivity = "SELECT b.badge_no, u.first_name, r.name, a.door_id FROM badge_activities a JOIN badges b ON b.id = a.badge_id JOIN users u ON u.id = a.user_id JOIN readers r ON r.id = a.reader_id"

    ''' <summary>
    ''' The guid comes back ByRef from StartDataManager so the caller can address the manager again.
    ''' A full sync returning False fails the test here. The internal manager is returned, not the
    ''' outer one.
    ''' </summary>
    Private Shared Function SyncedDataManager(ht As Hashtable, ByRef guid As Guid) As IDataManager
        SeedGms()
        Dim edm = StartDataManager(DATAMANAGER_TYPE.PACOMGMS, ht, guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        Return edm.GetInternalDM(guid)
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim guid As Guid
        ' No seeding is needed, because the form is only opened and saved.
        Dim dm = StartDataManager(DATAMANAGER_TYPE.PACOMGMS, Settings(), guid).GetInternalDM(guid)
        ' RunSetupForm types into the named boxes and clicks btnOK. WorkstationId is never typed,
        ' so the saved "3" is carried over from Settings.
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtUserName", "guard"}, {"txtEventLocationFile", "/tmp/gms/EventText.txt"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        Assert.Equal({"3", "guard", "/tmp/gms/EventText.txt"}, {ht("WorkstationId"), ht("UserName"), ht("EventLocationFile")})
    End Sub

    ' With an id prefix, as a second data manager has: the links find the stored rows by the prefixed ids.
    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndReadersIntoTheProgramDatabase()
        Dim guid As Guid
        Dim ht = Settings()
        ' With "GM", external ids become "GM_" plus the GMS id: "GM_0/1001" for a card holder and
        ' "GM_1_2" for site 1 reader 2.
        ht("id_prefix") = "GM"
        SyncedDataManager(ht, guid)
        Assert.Equal("GM_0/1001 Ada Lovelace E1;GM_0/1002 Alan Turing E2", Value("SELECT external_id, first_name, last_name, employee_no FROM users WHERE external_id IS NOT NULL ORDER BY external_id"))
        ' The blocked card carries its status name in invalid. The valid one has none, which
        ' COALESCE turns into "", leaving the trailing space in "1001 Ada ".
        Assert.Equal("1001 Ada ;1002 Alan Blocked", Value("SELECT b.badge_no, u.first_name, COALESCE(b.invalid, '') FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no"))
        Assert.Equal("Ada", Value("SELECT u.first_name FROM users u JOIN pictures p ON p.id = u.picture_id"))
        Assert.Equal("Lab staff Ada", Value("SELECT g.name, u.first_name FROM groups_users gu JOIN groups g ON g.id = gu.group_id JOIN users u ON u.id = gu.user_id"))
        ' A single row is expected: only group 5 has reader group 9, which holds only reader 2,
        ' under timezone 4.
        Assert.Equal("Lab staff Lab In Weekdays", Value("SELECT g.name, r.name, t.name FROM groups_readers gr JOIN groups g ON g.id = gr.group_id JOIN readers r ON r.id = gr.reader_id JOIN timezones t ON t.id = gr.timezone_id"))
        Assert.Equal("GM_1_2 Lab In;GM_1_3 Lab Out", Value("SELECT external_id, name FROM readers WHERE external_id IS NOT NULL ORDER BY external_id"))
    End Sub

    ' A card read that the GMS dispatcher hands to 025's listener is written to the event file, which 016 watches:
    ' it becomes a badge activity at the door of that reader.
    <Fact>
    Public Sub CardReadPassesThroughTheEventFileIntoTheProgramDatabase()
        ' The event file sits in its own new temp folder, so the listener and the manager share a
        ' path no other test uses.
        Dim sEventFile = Path.Combine(Path.GetTempPath(), "gms_events_" & Guid.NewGuid().ToString("N"), "EventText.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(sEventFile))
        Dim sListener = GetType(PacomGmsListenerForXpe).Assembly.Location
        ' The listener takes its event location from XPEEventLocation.xml beside its assembly. The
        ' test overwrites that file to point at sEventFile with MSMQ off, and the Finally block
        ' writes the saved text back.
        Dim sConfig = Path.Combine(Path.GetDirectoryName(sListener), "XPEEventLocation.xml")
        Dim sShipped = File.ReadAllText(sConfig)
        File.WriteAllText(sConfig, "<XPE><enableMSMQ>false</enableMSMQ><eventFilePath>" & sEventFile & "</eventFilePath></XPE>")
        Try
            Dim ht = Settings()
            ' The manager watches the same file the listener writes to.
            ht("EventLocationFile") = sEventFile
            ht("id_prefix") = "GM"
            Dim guid As Guid
            Dim dm = SyncedDataManager(ht, guid)
            ' Door 81 leads from zone 71 into 72, with the synced reader GM_1_2 as its entry
            ' reader, so a read at site 1 reader 2 resolves to this door.
            For Each sSQL In {"INSERT INTO zones (id, name) VALUES (71, 'Street'), (72, 'Lab')",
                              "INSERT INTO doors (id, name, zone_1_id, zone_2_id, external_entry_reader_id) SELECT 81, 'Lab Door', 71, 72, id FROM readers WHERE external_id = 'GM_1_2'"}
                ' The affected-row counts prove both zones went in and that the door's SELECT
                ' found the synced reader.
                Assert.Equal(If(sSQL.Contains("zones"), 2, 1), modDatabase.ExecuteNonQuery(sSQL, ""))
            Next
            ' Watching must be running before the event is dispatched, and the half-second pause
            ' gives the watcher time to start.
            dm.StartWatchingTables()
            Thread.Sleep(500)
            Dim dispatcher As New cEventDispatcher(sListener)
            ' Card "0/1001" at site 1 reader 2 matches GM_0/1001 and GM_1_2 once the prefix is
            ' added.
            Assert.True(dispatcher.Dispatch(New GMS_CARDACCESS_EVENT With {.CardID = GMS_CARD_ID.Parse("0/1001"), .SiteNo = 1, .ReaderNo = 2, .TxnType = 0, .TxnTime = DateTime.Now}))
            Dim sRow = ""
            ' The file is processed asynchronously, so the query is polled up to 50 times, 200 ms
            ' apart (about ten seconds), stopping at the first non-empty result.
            For i = 1 To 50
                sRow = Value(sActivity.Replace(" FROM", ", a.zone_end_id, a.entry_granted FROM"))
                If sRow <> "" Then Exit For
                Thread.Sleep(200)
            Next
            ' Zone 72 is the door's zone_2, the zone the entry leads into.
            Assert.Equal("1001 Ada Lab In 81 72 True", sRow)
            dm.StopWatchingTables()
        Finally
            ' Runs even when an assert fails, so later runs see the shipped configuration.
            File.WriteAllText(sConfig, sShipped)
        End Try
    End Sub

    ' The server's own activity is sent to GMS as a card read at the door's entry reader: a row of its log, which the
    ' activity pull brings back with the badge of its card.
    <Fact>
    Public Sub AddActivityReachesTheGmsLogAndComesBackWithItsBadge()
        Dim guid As Guid
        Dim ht = Settings()
        ' With sync_dm_activities on, UpdateActivities pulls activities from LOGDATA.
        ht("sync_dm_activities") = True
        ht("id_prefix") = "GM"
        Dim dm = SyncedDataManager(ht, guid)
        modDatabase.ExecuteNonQuery("INSERT INTO zones (id, name) VALUES (71, 'Street'), (72, 'Lab')", "")
        modDatabase.ExecuteNonQuery("INSERT INTO doors (id, name, zone_1_id, zone_2_id, external_entry_reader_id) SELECT 81, 'Lab Door', 71, 72, id FROM readers WHERE external_id = 'GM_1_2'", "")
        Dim act As New BadgeActivityData With {.badge_no = "1001", .user_id = 5, .door_id = 81, .zone_end_id = 72, .entry_granted = True, .timestamp = Date.UtcNow, .notes = ""}
        Dim sErr As String = ""
        ' AddActivity writes the activity as a row of the GMS LOGDATA table.
        Assert.Equal(ACTIVITY_RESULT.SUCCESS, dm.AddActivity(act, Nothing, sErr))
        ' fn_GetCardnumberFromGmsMsg rebuilds the card number from the row's D-columns.
        ' Assert.Single then requires exactly one log row: card 1001 with fc 5 and D1 0.
        Dim dt = SqlDataAccess.ExecuteDataset(CommandType.Text, "SELECT fn_GetCardnumberFromGmsMsg(D2, D3, D10, D11, D12_15), fc, D1 FROM LOGDATA").Tables(0)
        Assert.Equal("1001 5 0", String.Join(" ", Assert.Single(dt.Rows.Cast(Of DataRow)()).ItemArray))
        ' The pull maps that log row back to badge 1001, reader Lab In and door 81.
        Assert.True(dm.UpdateActivities(Nothing))
        Assert.Equal("1001 Ada Lab In 81", Value(sActivity))
        ' The next poll starts after that log row.
        Assert.Equal(CStr(SqlDataAccess.ExecuteScalar(CommandType.Text, "SELECT MAX(SeqNo) FROM LOGDATA")), CStr(dm.GetSettings()("last_activity")))
    End Sub

    <Fact>
    Public Sub GetStatusReportsAGmsThatIsDownOrRefusesTheOperator()
        ' Seeding comes before StartDataManager here, since the first status check needs the
        ' OPERATORS row.
        SeedGms()
        Dim guid As Guid, sErr As String = ""
        Dim edm = StartDataManager(DATAMANAGER_TYPE.PACOMGMS, Settings(), guid)
        ' sErr is passed as the assertion message, so a failed connection shows its reason.
        Assert.True(edm.GetConnectedStatus(guid, sErr), sErr)
        ' Changing the password makes the stored "pw" fail the operator login.
        SqlDataAccess.ExecuteScalar(CommandType.Text, "UPDATE OPERATORS SET Password = 'other'")
        Assert.False(edm.GetConnectedStatus(guid, ""))
        ' Pointing the variable at a missing folder makes the next status call fail to open the
        ' database.
        Environment.SetEnvironmentVariable("GMS_DATABASE", "/nonexistent/gms.db3")
        Assert.False(edm.GetConnectedStatus(guid, ""))
    End Sub

End Class
