Imports System.Drawing.Imaging
Imports System.IO
Imports DataManagerBase
Imports JaldelixStandIn
Imports Newtonsoft.Json.Linq
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports TelveVia
Imports Xunit

Public Class TelveViaTests

    ''' <summary>
    ''' Offsets 1 to 7 from this base give each test its own port; the setup-form test only stores
    ''' PORT in the settings.
    ''' </summary>
    Private Const PORT As Integer = 21000

    ' Ada (PIN 0042, a picture and a fingerprint), Alan (short name only, card lost) and Grace (no card: three people
    ' make a last page half full); one profile "Staff" on readers 1-2 that both panel badges hold.
    Private Shared Function Seed() As JObject
        ' An 8×8 JPEG is built in memory and base64-encoded into the seed's Pictures entry. The
        ' Using block disposes the bitmap after saving, and the stream keeps the bytes for
        ' ToArray.
        Dim ms As New MemoryStream
        Using bmp As New Bitmap(8, 8)
            bmp.Save(ms, ImageFormat.Jpeg)
        End Using
        ' username and password match client_id and client_secret in Settings. Badge "5001" is
        ' padded with spaces, yet the synced badge_no and the trimmed identifier both read "5001".
        Return JObject.Parse("{""username"":""ABC"",""password"":""1234"",
            ""Pers"":[{""Badge6"":""100001"",""PersNo"":""E1"",""PreName"":""Ada"",""SurName"":""Lovelace"",""PINCode"":""0042"",""Emergency"":"""",""ObsoleteFlag"":""""},
                      {""Badge6"":""100002"",""PersNo"":""E2"",""ShortName"":""Turing Alan"",""PINCode"":""7"",""ObsoleteFlag"":""3""},
                      {""Badge6"":""100003"",""PersNo"":""E3"",""PreName"":""Grace"",""SurName"":""Hopper"",""PINCode"":""9"",""ObsoleteFlag"":""""}],
            ""ObsoleteReasons"":[{""Reason"":""3"",""AlarmText"":""Card lost""}],
            ""AW146"":[{""RecordID"":1,""Badge14"":""5001"",""Badge6"":""100001""},{""RecordID"":2,""Badge14"":""5002"",""Badge6"":""100002""}],
            ""Bio10"":[{""Badge6"":""100001"",""Templates"":[{""TemplateNumber"":1,""TemplateData"":""AQID""}]}],
            ""Pictures"":[{""Name"":""om100001.jpg"",""TimeStamp"":""2024-01-02T03:04:05"",""Image"":""" & Convert.ToBase64String(ms.ToArray()) & """}],
            ""AlarmTexts"":{""A"":[{""EventID"":0,""Message"":""~: Access granted""},{""EventID"":12,""Message"":""Badge blocked""}]},
            ""Prof2"":[{""Name"":""Staff"",""Lines"":[{""Weekdays"":""*****--"",""From"":""08:00"",""To"":""17:00"",""Readers"":""**"",""Flags"":""*-""}]}],
            ""Badges"":[{""Badge"":""5001          "",""Profiles"":[{""Name"":""Staff""}]},{""Badge"":""5002"",""Profiles"":[{""Name"":""Staff""}]}],
            ""Logbook"":[],""Activities"":[]}")
    End Function

    ' The XMP server and master panel "North" on one stand-in port.
    Private Shared Function Settings(iPort As Integer) As Hashtable
        ' Panel ID 0 on the same host and port as the server; Master is True.
        Dim panel As New JaldelixDataManager.CMMPanel With {.ID = 0, .Name = "North", .IP = "localhost", .Port = iPort, .Master = True}
        ' page_size 2 spreads the three people over two pages, the second holding one. lang_code
        ' "A" matches the key of the seed's AlarmTexts. cmm_list maps panel index 0 to the panel,
        ' serialized to base64.
        Return New Hashtable From {{"server_ip", "localhost"}, {"server_port", iPort}, {"use_https", False}, {"client_id", "ABC"}, {"client_secret", "1234"},
                                   {"page_size", 2}, {"lang_code", "A"}, {"cmm_list", New Hashtable From {{0, Ralvaria.Utilities.modGeneral.SerializeDatatoB64(panel)}}}}
    End Function

    ''' <summary>
    ''' Joins each row's fields with spaces and the rows with ";". An empty field still leaves its
    ''' space: ("5001", "100001", "") gives "5001 100001 ".
    ''' </summary>
    Private Shared Function Names(dt As DataTable) As String
        Return String.Join(";", dt.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray)))
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim guid As Guid
        ' Unlike the other form tests, the form here runs on the internal manager of a started
        ' instance, which already holds Settings.
        Dim dm = StartDataManager(DATAMANAGER_TYPE.JALDELIX, Settings(PORT), guid).GetInternalDM(guid)
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtServerIP", "127.0.0.1"}, {"txtUsername", "XYZ"}, {"txtLangCode", "B"}, {"txtBoardIP", "cmm.example"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        Assert.Equal({"127.0.0.1", "XYZ", "B", "cmm.example"}, {ht("server_ip"), ht("client_id"), ht("lang_code"), ht("cmm_ip")})
        ' The port comes back as a Decimal equal to PORT, not as the string it was entered as.
        Assert.Equal(CDec(PORT), ht("server_port"))
        Assert.False(CBool(ht("use_https")))
        ' The panel list survives the form unchanged: entry 0 still deserializes to North, while
        ' txtBoardIP lands in cmm_ip.
        Dim p = CType(Ralvaria.Utilities.modGeneral.DeSerializeDataFromB64(CType(ht("cmm_list"), Hashtable)(0)), JaldelixDataManager.CMMPanel)
        Assert.Equal("North", p.Name)
    End Sub

    ' Once without and once with an id prefix (stored ids carry it): badges, fingerprints, group users and readers find
    ' their user or reader by the prefixed ids.
    <Theory>
    <InlineData("", 1)>
    <InlineData("TV_", 6)>
    Public Sub FullSyncBringsUsersBadgesPicturesFingerprintsGroupsAndReadersIntoTheProgramDatabase(p As String, iPort As Integer)
        ' Ports PORT + 1 and PORT + 6 keep the two theory cases apart.
        Dim host As New cJaldelixStandIn(Seed())
        host.Start(PORT + iPort)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + iPort)
            If p <> "" Then ht("id_prefix") = p.TrimEnd("_"c)
            Dim edm = StartDataManager(DATAMANAGER_TYPE.JALDELIX, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' external_id is the prefixed Badge6. PIN "0042" is stored as 42 in external_data_2.
            ' Alan's ShortName "Turing Alan" yields first name Alan and last name Turing.
            Assert.Equal(String.Format("{0}100001 Ada Lovelace 42;{0}100002 Alan Turing 7;{0}100003 Grace Hopper 9", p), Names(Rows("SELECT external_id, first_name, last_name, external_data_2 FROM users WHERE external_id IS NOT NULL ORDER BY external_id")))
            ' Badge14 numbers reach users through Badge6. Alan's ObsoleteFlag 3 is looked up in
            ' ObsoleteReasons to give invalid = "Card lost", while Ada's empty flag leaves invalid
            ' empty, hence the trailing space.
            Assert.Equal(String.Format("5001 {0}100001 ;5002 {0}100002 Card lost", p), Names(Rows("SELECT b.badge_no, u.external_id, IFNULL(b.invalid, '') FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no")))
            Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.picture_id = p.id WHERE u.external_id = '" & p & "100001'").Rows.Count)
            Assert.Equal(1, Rows("SELECT f.id FROM fingerprints f JOIN users u ON u.id = f.user_id WHERE u.external_id = '" & p & "100001'").Rows.Count)
            ' Eight readers are expected for panel North, each external id starting with the
            ' prefix and "North_".
            Assert.Equal(8, Rows("SELECT id FROM readers WHERE external_id LIKE '" & p & "North_%'").Rows.Count)
            Assert.Equal(String.Format("{0}100001;{0}100002", p), Names(Rows("SELECT u.external_id FROM groups_users gu JOIN groups g ON g.id = gu.group_id JOIN users u ON u.id = gu.user_id WHERE g.name = 'Staff' ORDER BY 1")))
            ' Staff's single line has Readers "**", which covers readers 1 and 2, each with
            ' suffixes _0 and _1; that gives four links whose ids start with the prefix and
            ' "Staff_1_".
            Assert.Equal(String.Format("{0}North_1_0;{0}North_1_1;{0}North_2_0;{0}North_2_1", p), Names(Rows("SELECT r.external_id FROM groups_readers gr JOIN readers r ON r.id = gr.reader_id WHERE gr.external_id LIKE '" & p & "Staff_1_%' ORDER BY 1")))
        Finally
            host.Stop()
        End Try
    End Sub

    ' No fingerprint enrolled: the server still lists a Bio10 record for each person (counted at /Pers), so the sync ends.
    <Fact>
    Public Sub FullSyncEndsWhenNoFingerprintIsEnrolled()
        Dim jSeed = Seed()
        jSeed("Bio10") = New JArray
        Dim host As New cJaldelixStandIn(jSeed)
        host.Start(PORT + 5)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.JALDELIX, Settings(PORT + 5), guid)
            ' Runs on a task with a 60 s wait, so a sync that never ends fails the test instead of
            ' blocking it.
            Dim tk = Task.Run(Function() edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.True(tk.Wait(60000) AndAlso tk.Result)
            Assert.Equal(3, Rows("SELECT id FROM users WHERE external_id IS NOT NULL").Rows.Count)
            ' A server that keeps failing the second page of people ends the full sync as a failure and removes nobody.
            host.Store("Fail") = "Pers/All/page/2"
            tk = Task.Run(Function() edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.True(tk.Wait(60000) AndAlso Not tk.Result)
            Assert.Equal(3, Rows("SELECT id FROM users WHERE external_id IS NOT NULL AND deleted_at IS NULL").Rows.Count)
            ' Nor does one that fails the count of people (Grace stands on the second page).
            host.Store("Fail") = "Pers/DatabaseSize"
            ' A failed count of people must also leave all three users undeleted.
            Assert.False(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal(3, Rows("SELECT id FROM users WHERE external_id IS NOT NULL AND deleted_at IS NULL").Rows.Count)
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AddActivityReachesThePanelOfTheDoor()
        Dim host As New cJaldelixStandIn(Seed())
        host.Start(PORT + 2)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.JALDELIX, Settings(PORT + 2), guid)
            Dim dm = edm.GetInternalDM(guid)
            ' Builds readers and doors without a full sync; "North Door 3" must exist afterwards.
            Assert.True(dm.UpdatePartialTables(Nothing))
            Dim door = Rows("SELECT id, zone_2_id FROM doors WHERE name = 'North Door 3'").Rows(0)
            ' zone_end_id is the door's own zone_2_id, and full_text carries message_id 12.
            Dim ba As New BadgeActivityData With {.door_id = CInt(door(0)), .zone_end_id = CInt(door(1)), .badge_no = "5001", .entry_granted = True,
                                                  .timestamp = New Date(2024, 5, 6, 7, 8, 9, DateTimeKind.Utc), .full_text = "online=0&message_id=12"}
            Dim sErr As String = ""
            Assert.True(ACTIVITY_RESULT.SUCCESS = dm.AddActivity(ba, Nothing, sErr), sErr)
            Dim a = CType(Assert.Single(host.Store("Activities")), JObject)
            ' The panel gets door 3, the badge (padded, hence TrimEnd), SASAM "A0", Mode "2", and
            ' the timestamp converted to local time in "yyyy-MM-dd HH:mm:ss".
            Assert.Equal({"3", "5001", "A0", "2", ba.timestamp.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss")},
                         {CStr(a("Door")), CStr(a("identifier")).TrimEnd(), CStr(a("SASAM")), CStr(a("Mode")), CStr(a("TimeStamp"))})
        Finally
            host.Stop()
        End Try
    End Sub

    ' Live validation at the door's panel: a badge holding a profile is granted (message 0); another is refused with the
    ' panel's error code, which still counts as the panel's answer.
    <Fact>
    Public Sub SendLiveActivityGivesThePanelsAnswer()
        Dim jSeed = Seed()
        ' Removes the profiles of badge 5002, so only 5001 still holds Staff.
        CType(jSeed("Badges")(1), JObject)("Profiles") = New JArray
        Dim host As New cJaldelixStandIn(jSeed)
        host.Start(PORT + 4)
        Try
            Dim guid As Guid
            Dim dm = StartDataManager(DATAMANAGER_TYPE.JALDELIX, Settings(PORT + 4), guid).GetInternalDM(guid)
            Assert.True(dm.UpdatePartialTables(Nothing))
            Dim iDoor = CInt(Rows("SELECT id FROM doors WHERE name = 'North Door 1'").Rows(0)(0))
            Dim lst As New List(Of String)
            For Each sBadge In {"5001", "5002"}
                ' Both requests are exits at North Door 1; each answer's MessageID is read from
                ' its ResponseData JSON.
                Dim res = dm.SendLiveActivity(New LiveActivityRequest With {.badge_no = sBadge, .door_id = iDoor, .type = LiveActivityRequest.LiveActivityType.Exit}, "")
                lst.Add(res.StatusCode.ToString() & " " & CStr(JObject.Parse(res.ResponseData)("MessageID")))
            Next
            Assert.Equal({"SUCCESS 0", "SUCCESS 12"}, lst)
            Assert.Equal({"A1 1", "A1 1"}, host.Store("Activities").Select(Function(a) CStr(a("SASAM")) & " " & CStr(a("Mode"))))
        Finally
            host.Stop()
        End Try
    End Sub

    ' Occupancy walks the access logbook from the saved position, a record a run: record 0 puts Ada in the Lobby and Alan
    ' in the Lab, the next run reads record 1 and moves Ada to the Lab.
    <Fact>
    Public Sub OccupancyPutsEachPersonInTheRoomOfTheirLogbookEntries()
        Dim jSeed = Seed()
        ' Record 0 holds two entries and record 1 holds one, so the first run places two people
        ' and the second moves only Ada.
        jSeed("Logbook") = JArray.Parse("[{'Record':0,'Badge6':'100001','EntryDateTime':'2024-03-04T08:00:00','RoomName':'Lobby'},{'Record':0,'Badge6':'100002','EntryDateTime':'2024-03-04T08:05:00','RoomName':'Lab'}," &
                                        "{'Record':1,'Badge6':'100001','EntryDateTime':'2024-03-04T09:00:00','RoomName':'Lab'}]")
        Dim host As New cJaldelixStandIn(jSeed)
        host.Start(PORT + 7)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 7)
            ht("pull_data_manager_occupancy") = True
            Dim edm = StartDataManager(DATAMANAGER_TYPE.JALDELIX, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' Zones whose names match the logbook's RoomName values, added after the full sync.
            modDatabase.ExecuteNonQuery("INSERT INTO zones (id, name) VALUES (71, 'Lobby'), (72, 'Lab')", "")
            Dim sql = "SELECT u.external_id, z.name FROM user_occupancy o JOIN users u ON u.id = o.id JOIN zones z ON z.id = o.current_zone_id ORDER BY 1"
            Assert.True(edm.RunSyncNow(guid, SyncType.OccupancySync))
            Assert.Equal("100001 Lobby;100002 Lab", Names(Rows(sql)))
            ' The second run starts at the saved position and reads record 1; Alan, who has no
            ' newer entry, stays in the Lab.
            Assert.True(edm.RunSyncNow(guid, SyncType.OccupancySync))
            Assert.Equal("100001 Lab;100002 Lab", Names(Rows(sql)))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDown()
        Dim host As New cJaldelixStandIn(Seed())
        host.Start(PORT + 3)
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.JALDELIX, Settings(PORT + 3), guid)
        Try
            Assert.True(edm.GetConnectedStatus(guid, ""))
        Finally
            host.Stop()
        End Try
        Assert.False(edm.GetConnectedStatus(guid, ""))
    End Sub

End Class
