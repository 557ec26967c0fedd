' Tests the S2 data manager against a local cS2NetBoxStandIn host that serves a copy of
' S2NetBoxSeed.xml. Each test edits the seed before starting the host, or edits host.Store while
' it runs, and then checks the program tables through Value. Each test uses its own port offset
' from PORT and stops its host in Finally. One test adds a cFreedomBoardStandIn to check that an
' activity in freedom mode goes to the door's board instead of to NetBox.
Imports System.IO
Imports System.Xml
Imports DataManagerBase
Imports Newtonsoft.Json.Linq
Imports Ralvaria.DatabaseSync
Imports S2NetBoxStandIn
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

' 038 against stubs/S2NetBox (NetBox XML API on loopback), seeded from S2NetBoxSeed.xml (paged one record at a time).
Public Class S2DataManagerTests

    ''' <summary>
    ''' The tests use offsets 1, 2, 4, 5, 6 and 9 from this base.
    ''' </summary>
    Private Const PORT As Integer = 22300

    ''' <summary>
    ''' Assigning to the function name returns the document. Each call loads a new copy, so one
    ''' test's XML edits stay out of the others.
    ''' </summary>
    Private Shared Function Seed() As XmlDocument
        Seed = New XmlDocument
        Seed.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "S2NetBoxSeed.xml"))
    End Function

    Private Shared Function Settings(iPort As Integer) As Hashtable
        ' Every test sends activities (sync_xpe_activities True). The admin/secret login is what
        ' the seeded host accepts until a test changes its password attribute.
        Return New Hashtable From {{"server_url", "http://localhost:" & iPort & "/"}, {"username", "admin"}, {"password", "secret"}, {"sync_xpe_activities", True}}
    End Function

    ''' <summary>
    ''' Columns are joined with spaces and rows with ";". A DBNull converts to an empty string, so
    ''' rows ("Back In") and ("Front In") give "Back In;Front In", and a null email leaves "Alan
    ''' Turing ".
    ''' </summary>
    Private Shared Function Value(sSQL As String) As String
        Return String.Join(";", Rows(sSQL).Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray)))
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim guid As Guid
        ' The form is run on the internal data manager that StartDataManager registered under this
        ' guid.
        Dim dm = StartDataManager(DATAMANAGER_TYPE.S2, New Hashtable, guid).GetInternalDM(guid)
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtServerURL", "http://localhost:" & PORT + 9 & "/"}, {"txtUsername", "admin"}, {"txtPassword", "pw"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        Assert.Equal({"http://localhost:" & PORT + 9 & "/", "admin", "pw"}, {CStr(ht("server_url")), CStr(ht("username")), CStr(ht("password"))})
    End Sub

    ' With an id prefix, and access level Staff opening the back reader too.
    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndReadersIntoTheProgramDatabase()
        Dim doc As XmlDocument = Seed()
        Dim details As XmlElement = doc.SelectSingleNode("/S2/ACCESSLEVELS/ACCESSLEVEL/DETAILS")
        ' The first access level's DETAILS entry is cloned with READERKEY 12, so Staff opens a
        ' second reader as well.
        CType(details.ParentNode.AppendChild(details.Clone()), XmlElement)("READERKEY").InnerText = "12"
        Dim host As New cS2NetBoxStandIn(doc)
        host.Start(PORT)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT)
            ' The prefix "NB" turns person p1 into NB_p1 in the stored ids.
            ht("id_prefix") = "NB"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.S2, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal("Ada Lovelace ada@example.org;Alan Turing ", Value("SELECT first_name, last_name, email FROM users WHERE external_id IS NOT NULL ORDER BY last_name"))
            ' Card 1002 comes in with invalid "Lost", and card 1001 has no invalid value.
            Assert.Equal("1001 Lovelace ;1002 Turing Lost", Value("SELECT b.badge_no, u.last_name, b.invalid FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no"))
            Assert.Equal("Back In;Front In", Value("SELECT name FROM readers WHERE deleted_at IS NULL ORDER BY name"))
            Assert.Equal("Back Back In;Front Front In", Value("SELECT d.name, r.name FROM doors d JOIN readers r ON r.id = d.external_entry_reader_id WHERE d.external_id IS NOT NULL ORDER BY d.name"))
            Assert.Equal("Staff Lovelace", Value("SELECT g.name, u.last_name FROM groups_users gu JOIN groups g ON g.id = gu.group_id JOIN users u ON u.id = gu.user_id"))
            ' S2 hands its ids without the prefix: a repeat changes no user, and Ada keeps her picture link, the level both readers.
            Dim lstChanged As New List(Of BaseData)
            ' Every record raised by the repeated sync is collected. No UserData among them means
            ' the prefixed stored ids were matched to the unprefixed S2 ids.
            AddHandler edm.RecordsAddedOrUpdated, Sub(l) lstChanged.AddRange(l)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Empty(lstChanged.OfType(Of UserData))
            Assert.Equal("NB_p1", Value("SELECT u.external_id FROM users u JOIN pictures p ON p.id = u.picture_id"))
            ' Only links that are not deleted count, and both groups must still reach both readers
            ' after the second sync.
            Assert.Equal("Everyone Back In;Everyone Front In;Staff Back In;Staff Front In", Value("SELECT g.name, r.name FROM groups_readers gr JOIN groups g ON g.id = gr.group_id JOIN readers r ON r.id = gr.reader_id WHERE gr.deleted_at IS NULL ORDER BY g.name, r.name"))
        Finally
            host.Stop()
        End Try
    End Sub

    ' large_picture: each picture is the file upload/pics/<PICTUREURL>, fetched on the session.
    <Fact>
    Public Sub FullSyncWithLargePictureFetchesEachPictureFile()
        Dim host As New cS2NetBoxStandIn(Seed())
        host.Start(PORT + 4)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 4)
            ht("large_picture") = True
            Assert.True(StartDataManager(DATAMANAGER_TYPE.S2, ht, guid).RunSyncNow(guid, SyncType.FullSync))
            ' The stored picture is the fetched file, so its byte length is checked instead of the
            ' picture link.
            Assert.Equal("Lovelace 286", Value("SELECT u.last_name, length(p.picture) FROM users u JOIN pictures p ON p.id = u.picture_id"))
        Finally
            host.Stop()
        End Try
    End Sub

    ' A user partition that cannot be switched to (here the first of two) removes none of its persons or cards.
    <Fact>
    Public Sub FullSyncKeepsThePersonsOfAPartitionItCannotSwitchTo()
        Dim doc As XmlDocument = Seed()
        ' Partition 2 is added along with person p3 in it, who holds card 1003.
        doc.SelectSingleNode("/S2/PARTITIONS").InnerXml &= "<PARTITION><KEY>2</KEY><NAME>Annex</NAME></PARTITION>"
        doc.SelectSingleNode("/S2/PEOPLE").InnerXml &= "<PERSON><PERSONID>p3</PERSONID><FIRSTNAME>Grace</FIRSTNAME><LASTNAME>Hopper</LASTNAME><PICTUREURL></PICTUREURL><CONTACTPHONE></CONTACTPHONE><CONTACTEMAIL></CONTACTEMAIL>" &
            "<PARTITIONKEY>2</PARTITIONKEY><ACCESSCARDS><ACCESSCARD><HOTSTAMP>1003</HOTSTAMP><ENCODEDNUM>1003</ENCODEDNUM><CARDFORMAT>26 bit</CARDFORMAT><CARDEXPDATE></CARDEXPDATE>" &
            "<DISABLED>0</DISABLED><CARDSTATUS>Active</CARDSTATUS></ACCESSCARD></ACCESSCARDS><ACCESSLEVELS/></PERSON>"
        Dim host As New cS2NetBoxStandIn(doc)
        host.Start(PORT + 6)
        Try
            Dim guid As Guid, ht = Settings(PORT + 6)
            ' Partition 2 is listed first, so removing it from the host below makes the first of
            ' the two partitions unreachable.
            ht("partitions") = "2,1"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.S2, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim oLastSync = edm.GetInternalDM(guid).GetSettings()("last_sync")
            host.Store.SelectSingleNode("/S2/PARTITIONS").RemoveChild(host.Store.SelectSingleNode("/S2/PARTITIONS/PARTITION[KEY='2']"))
            ' The result is not asserted, because this pass cannot switch to partition 2.
            edm.RunSyncNow(guid, SyncType.FullSync)
            ' Nor does the pass move last_sync on, so the next partial sync still asks for that partition's changes.
            Assert.Equal(oLastSync, edm.GetInternalDM(guid).GetSettings()("last_sync"))
            ' p3 and card 1003 must still be there and not deleted.
            Assert.Equal("Hopper 1003", Value("SELECT u.last_name, b.badge_no FROM users u JOIN badges b ON b.user_id = u.id WHERE u.first_name = 'Grace' AND u.deleted_at IS NULL AND b.deleted_at IS NULL"))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AddActivityReachesTheStandIn()
        Dim host As New cS2NetBoxStandIn(Seed())
        host.Start(PORT + 1)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.S2, Settings(PORT + 1), guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim dm = edm.GetInternalDM(guid)
            ' The server logs in through its send of pending activities; each activity then goes on that session.
            Assert.True(dm.SendXPressEntryActivitiesToDM(Nothing))
            Dim r = Rows("SELECT u.id AS user_id, d.id AS door_id, d.zone_2_id FROM users u, doors d WHERE u.last_name = 'Lovelace' AND d.name = 'Front'").Rows(0)
            Dim act As New BadgeActivityData With {.id = 9, .user_id = r("user_id"), .badge_no = "1001", .door_id = r("door_id"), .zone_end_id = r("zone_2_id"), .entry_granted = True, .timestamp = Date.UtcNow, .notes = ""}
            Dim sErr As String = ""
            ' A result of 0 is success, and sErr is shown as the failure message.
            Assert.True(CInt(dm.AddActivity(act, Nothing, sErr)) = 0, sErr)
            Dim sent As XmlElement = host.Store.SelectSingleNode("/S2/ACTIVITIES/ACTIVITY")
            ' The sent activity carries the unprefixed person p1, reader 11, portal 5, and the
            ' card's encoded number and format.
            Assert.Equal("ACCESSGRANTED p1 11 5 1001 26 bit", String.Join(" ", {"ACTIVITYTYPE", "PERSONID", "READERKEY", "PORTALKEY", "ENCODEDNUM", "CARDFORMAT"}.Select(Function(s As String) sent(s).InnerText)))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AnActivityInFreedomModeGoesAsWiegandToTheDoorsBoard()
        ' The board is started with the same key that is written on the reader row below.
        Dim host As New cS2NetBoxStandIn(Seed()), board As New cFreedomBoardStandIn("K3y!freedom-0042")
        host.Start(PORT + 4) : board.Start(PORT + 5)
        Try
            Dim guid As Guid, ht = Settings(PORT + 4)
            ht("use_freedom_mode") = True
            Dim edm = StartDataManager(DATAMANAGER_TYPE.S2, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' The update must touch exactly one reader, giving Front In the board's host, port and
            ' key.
            Assert.Equal(1, modDatabase.ExecuteNonQuery("UPDATE readers SET freedom_ip = 'localhost', freedom_port = '" & PORT + 5 & "', freedom_key = 'K3y!freedom-0042', freedom_relay_sense = 1 WHERE name = 'Front In'", ""))
            ' The board grants this raw value, and the activity's full_text carries the same value
            ' as raw_badge_data.
            CType(board.Store("granted"), JArray).Add("0x1A02F40DAC")
            Dim r = Rows("SELECT u.id AS user_id, d.id AS door_id, d.zone_2_id FROM users u, doors d WHERE u.last_name = 'Lovelace' AND d.name = 'Front'").Rows(0)
            Dim act As New BadgeActivityData With {.id = 9, .user_id = r("user_id"), .badge_no = "1001", .door_id = r("door_id"), .zone_end_id = r("zone_2_id"), .entry_granted = True, .timestamp = Date.UtcNow, .notes = "", .full_text = "scan?raw_badge_data=0x1A02F40DAC"}
            Dim sErr As String = ""
            Assert.True(CInt(edm.GetInternalDM(guid).AddActivity(act, Nothing, sErr)) = 0, sErr)
            ' The board must have received exactly one entry read of that value.
            Assert.Equal({"entry 0x1A02F40DAC"}, board.Store("reads").Values(Of String))
            ' In freedom mode NetBox must receive no activity at all.
            Assert.Null(host.Store.SelectSingleNode("/S2/ACTIVITIES/ACTIVITY"))
        Finally
            host.Stop() : board.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDownOrRefusesTheLogin()
        Dim host As New cS2NetBoxStandIn(Seed())
        host.Start(PORT + 2)
        Dim guid As Guid
        Dim dm = StartDataManager(DATAMANAGER_TYPE.S2, Settings(PORT + 2), guid).GetInternalDM(guid)
        Try
            Dim sErr As String = ""
            Assert.True(dm.GetStatus(sErr), sErr)
            ' The host now expects a different password, so the admin/secret login is refused.
            host.Store.DocumentElement.SetAttribute("password", "other")
            Assert.False(dm.GetStatus(sErr))
        Finally
            host.Stop()
        End Try
        ' Once the host has stopped, the status check returns False.
        Assert.False(dm.GetStatus(""))
    End Sub

End Class
