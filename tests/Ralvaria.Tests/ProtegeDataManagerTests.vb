' Runs the Protege data manager plug-in end to end against a locally hosted service seeded with
' one small site. StartStandIn fills the host's tables and starts it on a port of its own,
' Settings builds the plug-in settings that match it, and StartDataManager hands back a manager
' and its guid. The tests drive that manager with RunSyncNow and then read the program database
' through Rows. Where a test changes the host's tables, it does so between two syncs so that the
' second sync sees the change. Most tests stop the host in a Finally block, which frees the port
' even when an assertion fails.
Imports DataManagerBase
Imports ProtegeStandIn
Imports Ralvaria.Models
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

Public Class ProtegeDataManagerTests

    ''' <summary>
    ''' Base listening port. The other tests use PORT + 1 through PORT + 4, and the partial-sync
    ''' theory uses 24300 or 24302, so no two tests bind the same port.
    ''' </summary>
    Private Const PORT As Integer = 22600

    ' Site 1 with areas Outside (1) and Inside (2), doors Front (1) and Back (2) from Outside into Inside, schedule Office
    ' hours (1: weekdays 08-17 and Saturday 09-12), door group Rear (1: Back on Office hours), access level Staff (1) with
    ' entry through Front and both ways through Rear (on Office hours), area group Floor (1: Inside);
    ' Ada (card 12:1001, photo, Staff, Floor) and Alan (card 12:1002, disabled), seeded through the stand-in's own AddRecord.
    Private Shared Function StartStandIn(iPort As Integer) As cProtegeStandIn
        ' The credentials "op"/"pw" must match those in Settings. The status test later changes
        ' host.Password to get a refused logon.
        Dim host As New cProtegeStandIn("op", "pw")
        Dim lg As New ProtegeStandIn.GXWCF2.Logon With {.UserName = "op", .Password = "pw"}
        Dim lNew As Long, lErr As Long, sErr As String = ""
        For Each rec In {"103|<Site><Name>HQ</Name></Site>", "110|<Area><Name>Outside</Name></Area>", "110|<Area><Name>Inside</Name></Area>",
                         "102|<Door><Name>Front</Name><ControllerID>7</ControllerID><AreaInsideDoor>2</AreaInsideDoor><AreaOutsideDoor>1</AreaOutsideDoor></Door>",
                         "102|<Door><Name>Back</Name><ControllerID>7</ControllerID><AreaInsideDoor>2</AreaInsideDoor><AreaOutsideDoor>1</AreaOutsideDoor></Door>",
                         "107|<Schedule><Name>Office hours</Name><Monday>true</Monday><Friday>true</Friday><StartTime>08:00</StartTime><EndTime>17:00</EndTime><Saturday1>true</Saturday1><StartTime1>09:00</StartTime1><EndTime1>12:00</EndTime1></Schedule>",
                         "106|<DoorGroup><Name>Rear</Name><DoorGroupData><DoorGroupDataData><Door>2</Door><Schedule>1</Schedule></DoorGroupDataData></DoorGroupData></DoorGroup>",
                         "101|<AccessLevel><Name>Staff</Name><IncludeAllDoors>false</IncludeAllDoors><AccessLevelDoorGroupData><AccessLevelDoorGroupDataData><AccessLevelDoor>1</AccessLevelDoor><Schedule>1</Schedule><AccessDirection>2</AccessDirection></AccessLevelDoorGroupDataData></AccessLevelDoorGroupData>" &
                         "<AccessLevelDoorGroupGroupData><AccessLevelDoorGroupGroupDataData><AccessLevelDoorGroup>1</AccessLevelDoorGroup><Schedule>1</Schedule><AccessDirection>1</AccessDirection></AccessLevelDoorGroupGroupDataData></AccessLevelDoorGroupGroupData></AccessLevel>",
                         "112|<AreaGroup><Name>Floor</Name><AreaGroupData><AreaGroupDataData><Area>2</Area></AreaGroupDataData></AreaGroupData></AreaGroup>",
                         "501|<Image><Data>" & Convert.ToBase64String(Jpeg()) & "</Data></Image>",
                         "100|<User><FirstName>Ada</FirstName><LastName>Lovelace</LastName><ImageID>1</ImageID><UserCardNumberGroupData><UserCardNumberGroupDataData><CardNumber>1001</CardNumber><FamilyNumber>12</FamilyNumber><CardDisabled>false</CardDisabled></UserCardNumberGroupDataData></UserCardNumberGroupData><UserAccessLevelGroupData><UserAccessLevelGroupDataData><UserAccessLevel>1</UserAccessLevel></UserAccessLevelGroupDataData></UserAccessLevelGroupData>" &
                         "<UserAreaGroupGroupData><UserAreaGroupGroupDataData><UserAreaGroup>1</UserAreaGroup></UserAreaGroupGroupDataData></UserAreaGroupGroupData></User>",
                         "100|<User><FirstName>Alan</FirstName><LastName>Turing</LastName><ImageID>2147483647</ImageID><UserCardNumberGroupData><UserCardNumberGroupDataData><CardNumber>1002</CardNumber><FamilyNumber>12</FamilyNumber><CardDisabled>true</CardDisabled></UserCardNumberGroupDataData></UserCardNumberGroupData></User>"}
            ' The XML holds no bar, so a(1) is the whole record.
            Dim a = rec.Split("|"c)
            ' sErr is passed as the assertion message, so a rejected seed record shows the host's
            ' reason.
            Assert.True(host.AddRecord(lg, CLng(a(0)), 1, a(1), lNew, lErr, sErr), sErr)
        Next
        ' The host is started only after seeding, so the first request already sees every record.
        host.Start(iPort)
        Return host
    End Function

    Private Shared Function Settings(iPort As Integer) As Hashtable
        ' SiteID "1" is the one site seeded above. UserName and Password must equal the host's
        ' logon, or the status test's first check would fail.
        Return New Hashtable From {{"RemoteAddress", "localhost"}, {"Port", CStr(iPort)}, {"UserName", "op"}, {"Password", "pw"}, {"EncryptPassword", True}, {"SiteID", "1"}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim host = StartStandIn(PORT)
        Try
            ' Creates the plug-in type that is registered for PROTEGE directly. The manager from
            ' StartDataManager is used only for its guid.
            Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.PROTEGE)), IDataManager)
            Dim guid As Guid
            ' Starts with empty settings just to obtain a guid, which SetSettings then receives as
            ' dm_guid.
            StartDataManager(DATAMANAGER_TYPE.PROTEGE, New Hashtable, guid)
            dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"RemoteAddress", "localhost"}, {"Port", CStr(PORT)}, {"UserName", "op"}, {"Password", "pw"}}, modDatabase.GlobalDb())
            ' RunSetupForm fills the named text boxes and clicks btnSaveAndClose. The asserts
            ' below show where each box lands: txtSitesID in SiteID, txtCredentialTypeID in
            ' CredentialTypeIDs, txtReports in ReportIDs.
            Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtSitesID", "1"}, {"txtCredentialTypeID", "5"}, {"txtReports", "30:4"}}, "btnSaveAndClose"))
            Dim ht = dm.GetSettings()
            Assert.Equal("1", ht("SiteID"))
            Assert.Equal("5", ht("CredentialTypeIDs"))
            Assert.Equal("30:4", ht("ReportIDs"))
            ' Port is not filled on the form, so this shows the value given to SetSettings
            ' survives the save.
            Assert.Equal(CStr(PORT), ht("Port"))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndDoorsIntoTheProgramDatabase()
        Dim host = StartStandIn(PORT + 1)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 1)
            ' With prefix "PG", a server record with id n is stored with external id PG_n. The
            ' queries below rely on this.
            ht("id_prefix") = "PG"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.PROTEGE, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' Only synced users have an external_id, and ordering by it puts PG_1 (Ada) before
            ' PG_2 (Alan).
            Assert.Equal({"Ada Lovelace", "Alan Turing"}, Rows("SELECT first_name || ' ' || last_name AS n FROM users WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("n"))))
            ' invalid is empty for Ada's enabled card, which leaves a space before the ";". It is
            ' "Card Disabled" for Alan, whose card has CardDisabled true.
            Assert.Equal("1001 PG_1 ;1002 PG_2 Card Disabled", String.Join(";", Rows("SELECT b.badge_no, b.invalid, u.external_id FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no").Rows.Cast(Of DataRow)().Select(Function(r) r("badge_no") & " " & r("external_id") & " " & r("invalid").ToString())))
            ' Only Ada has an image. Alan's ImageID points at no record, so he is not expected
            ' here.
            Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.picture_id = p.id WHERE u.external_id = 'PG_1' AND length(p.picture) > 0").Rows.Count)
            ' Each door becomes two readers, with external ids suffixed _Entry and _Exit and names
            ' that add Entry or Exit to the door name.
            Assert.Equal("Front Entry;Front Exit", String.Join(";", Rows("SELECT name FROM readers WHERE external_id IN ('PG_1_Entry','PG_1_Exit') ORDER BY name").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0)))))
            ' zone_1 comes from the door's AreaOutsideDoor (Outside) and zone_2 from
            ' AreaInsideDoor (Inside).
            Assert.Equal("Outside Inside Front Entry Front Exit", String.Join(" ", Rows("SELECT z1.name, z2.name, ri.name, ro.name FROM doors d JOIN zones z1 ON z1.id = d.zone_1_id JOIN zones z2 ON z2.id = d.zone_2_id JOIN readers ri ON ri.id = d.external_entry_reader_id JOIN readers ro ON ro.id = d.external_exit_reader_id WHERE d.external_id = 'PG_1'").Rows(0).ItemArray))
            ' The Staff access level becomes a group, and Ada's UserAccessLevel makes her a member
            ' of it.
            Assert.Equal(1, Rows("SELECT gu.id FROM groups_users gu JOIN users u ON u.id = gu.user_id JOIN groups g ON g.id = gu.group_id WHERE u.external_id = 'PG_1' AND g.name = 'Staff'").Rows.Count)
            ' Front was granted directly with AccessDirection 2 and yields only its entry reader.
            ' Back came through door group Rear with direction 1 and yields both readers. All
            ' three take the Office hours timezone, and ORDER BY 1 sorts them by reader name.
            Assert.Equal("Back Entry Office hours;Back Exit Office hours;Front Entry Office hours", String.Join(";", Rows("SELECT r.name, IFNULL(t.name, '') FROM groups_readers gr JOIN readers r ON r.id = gr.reader_id JOIN groups g ON g.id = gr.group_id LEFT JOIN timezones t ON t.id = gr.timezone_id WHERE g.name = 'Staff' ORDER BY 1").Rows.Cast(Of DataRow)().Select(Function(r) r(0) & " " & r(1))))
            ' The schedule's two sets of fields become two intervals. The plain fields give 08:00
            ' to 17:00 on Monday and Friday, and the fields suffixed 1 give 09:00 to 12:00 on
            ' Saturday.
            Assert.Equal("08:00 17:00 True True False;09:00 12:00 False False True", String.Join(";", Rows("SELECT strftime('%H:%M', i.start_time), strftime('%H:%M', i.end_time), i.monday, i.friday, i.saturday FROM timezone_intervals i JOIN timezones t ON t.id = i.timezone_id WHERE t.name = 'Office hours' ORDER BY 1").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
            ' Single expects exactly one row that joins a group to both a zone and a user. Area
            ' group Floor supplies zone Inside and member PG_1; the Staff group has no zones, so
            ' it adds no row.
            Assert.Equal("Floor Inside PG_1", String.Join(" ", Rows("SELECT g.name, z.name, u.external_id FROM groups g JOIN groups_zones gz ON gz.group_id = g.id JOIN zones z ON z.id = gz.zone_id JOIN groups_users gu ON gu.group_id = g.id JOIN users u ON u.id = gu.user_id").Rows.Cast(Of DataRow)().Single().ItemArray))
        Finally
            host.Stop()
        End Try
    End Sub

    ' The partial sync finds the users modified since the last sync (Ada) and brings only those, and ends; Ada's replaced
    ' card and dropped access level go, with an id prefix or without.
    <Theory>
    <InlineData("")>
    <InlineData("PX")>
    Public Sub PartialSyncBringsTheUsersModifiedSinceTheLastSync(sPrefix As String)
        ' The port comes from the prefix length, so "" gives 24300 and "PX" gives 24302, keeping
        ' the two theory cases apart.
        Dim host = StartStandIn(24300 + sPrefix.Length)
        Try
            Dim guid As Guid
            Dim ht = Settings(24300 + sPrefix.Length)
            ht("id_prefix") = sPrefix
            Dim edm = StartDataManager(DATAMANAGER_TYPE.PROTEGE, ht, guid)
            ' The full sync comes first, so the partial sync has a last-sync point to compare
            ' against.
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            host.Tables(100)(2).Element("LastName").Value = "Smith"
            host.Tables(100)(1).Element("LastName").Value = "Byron"
            host.Tables(100)(1).Descendants("CardNumber").Single().Value = "1003"
            host.Tables(100)(1).Element("UserAccessLevelGroupData").Remove()
            ' A LastModified one minute ago, in the sortable "s" format, falls after the full sync
            ' and marks only Ada as changed.
            host.Tables(100)(1).Add(New XElement("LastModified", Date.Now.AddMinutes(-1).ToString("s")))
            ' Runs on a task with a 60-second wait, so a partial sync that never ends fails the
            ' test instead of hanging it.
            Dim sync = Task.Run(Function() edm.RunSyncNow(guid, SyncType.PartialDataSync))
            Assert.True(sync.Wait(60000) AndAlso sync.Result)
            ' Ada's record is taken again (Byron), while Alan keeps Turing, not the unsynced
            ' Smith.
            Assert.Equal("Byron;Turing", String.Join(";", Rows("SELECT last_name FROM users WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) r(0))))
            ' Card 1001 is soft-deleted and 1003 added. Alan's 1002 is untouched.
            Assert.Equal("1002;1003", String.Join(";", Rows("SELECT badge_no FROM badges WHERE deleted_at IS NULL ORDER BY badge_no").Rows.Cast(Of DataRow)().Select(Function(r) r(0))))
            ' Dropping Ada's access level soft-deletes her Staff membership, and her Floor
            ' membership remains.
            Assert.Equal("Floor", String.Join(";", Rows("SELECT g.name FROM groups_users gu JOIN groups g ON g.id = gu.group_id WHERE gu.deleted_at IS NULL").Rows.Cast(Of DataRow)().Select(Function(r) r(0))))
        Finally
            host.Stop()
        End Try
    End Sub

    ' With an id prefix the event carries the server's ids, and pulled back it lands on the user and door.
    <Fact>
    Public Sub AddActivityReachesTheStandIn()
        Dim host = StartStandIn(PORT + 2)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 2)
            ' ReportIDs "30:4" is the value the setup form saved in the first test.
            ht("id_prefix") = "PG" : ht("sync_dm_activities") = True : ht("ReportIDs") = "30:4"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.PROTEGE, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' Users and doors both number from 1 on the server, so PG_1 picks Ada and the Front
            ' door.
            Dim r = Rows("SELECT u.id AS user_id, d.id AS door_id, d.zone_1_id, d.zone_2_id FROM users u, doors d WHERE u.external_id = 'PG_1' AND d.external_id = 'PG_1'").Rows(0)
            Dim sErr As String = ""
            ' Going from zone_1 (Outside) to zone_2 (Inside) with entry granted is an entry
            ' through Front. Both sides are converted to Integer before comparing.
            Assert.Equal(CInt(ACTIVITY_RESULT.SUCCESS), CInt(edm.GetInternalDM(guid).AddActivity(New BadgeActivityData With {.user_id = r("user_id"), .user_name = "Ada Lovelace", .door_id = r("door_id"),
                .zone_start_id = r("zone_1_id"), .zone_end_id = r("zone_2_id"), .entry_granted = True, .timestamp = Date.UtcNow}, Nothing, sErr)))
            ' Single fails unless the call wrote exactly one event.
            Dim ev = host.Tables(cProtegeStandIn.EVENTS_TABLE).Values.Single()
            ' The event carries the server's ids, not PG_ ones: user 1, Front's entry reader as
            ' record 1 named "Front Entry", and access level 1 named Staff.
            Assert.Equal("799 1 1 Front Entry 1 Staff", String.Join(" ", {"EventTypeID", "RecordIndex1", "RecordIndex2", "RecordName2", "RecordIndex3", "RecordName3"}.Select(Function(k) ev.Element(k).Value)))
            ' Pulling activities back stores user_name in the server's "Last, First" form. This
            ' differs from the "Ada Lovelace" that was pushed, which shows the row came from the
            ' pull.
            Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
            Assert.Equal("Lovelace, Ada Front Inside", String.Join(" ", Rows("SELECT a.user_name, d.name, z.name FROM badge_activities a JOIN users u ON u.id = a.user_id JOIN doors d ON d.id = a.door_id JOIN zones z ON z.id = a.zone_end_id").Rows.Cast(Of DataRow)().Single().ItemArray))
        Finally
            host.Stop()
        End Try
    End Sub

    ' Occupancy reads the event log: a granted entry puts Ada inside the Back door, a granted exit puts Alan outside Front.
    <Fact>
    Public Sub OccupancyPutsUsersInTheZonesOfTheirGrantedEvents()
        Dim host = StartStandIn(PORT + 4)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 4)
            ht("pull_data_manager_occupancy") = True : ht("ReportIDs") = "30:4"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.PROTEGE, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim lNew As Long, lErr As Long, sErr As String = ""
            ' Each entry is "event type|RecordIndex1 (user)|RecordIndex2 (door)|time". Alan's
            ' later event of the third type leaves him at Front Exit, so occupancy does not simply
            ' follow the latest event.
            For Each sEvent In {"799|1|2|2026-03-02T08:00:00", "892|2|1|2026-03-02T08:05:00", "783|2|2|2026-03-02T08:10:00"}
                Dim a = sEvent.Split("|"c)
                ' The events go straight into the host's event table after the full sync, so the
                ' users, doors and zones they name already exist locally.
                Assert.True(host.AddRecord(New ProtegeStandIn.GXWCF2.Logon With {.UserName = "op", .Password = "pw"}, cProtegeStandIn.EVENTS_TABLE, 1,
                                           $"<Event><EventTypeID>{a(0)}</EventTypeID><RecordIndex1>{a(1)}</RecordIndex1><RecordIndex2>{a(2)}</RecordIndex2><EventDateTime>{a(3)}</EventDateTime></Event>", lNew, lErr, sErr), sErr)
            Next
            Assert.True(edm.RunSyncNow(guid, SyncType.OccupancySync))
            ' The current zone follows the reader's side: Back Entry leads into Inside and Front
            ' Exit out to Outside.
            Assert.Equal("1 Inside Back Entry;2 Outside Front Exit", String.Join(";", Rows("SELECT u.external_id, z.name, r.name FROM user_occupancy o JOIN users u ON u.id = o.id JOIN zones z ON z.id = o.current_zone_id JOIN readers r ON r.id = o.last_seen_reader_id ORDER BY 1").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDownOrRefusesTheLogon()
        Dim host = StartStandIn(PORT + 3)
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.PROTEGE, Settings(PORT + 3), guid)
        Assert.True(edm.GetConnectedStatus(guid, ""))
        ' The host now expects a different password, so the manager's saved "pw" is refused.
        host.Password = "other"
        Assert.False(edm.GetConnectedStatus(guid, ""))
        ' This test has no Finally block. Stopping the host here is what makes the last check see
        ' a server that is down.
        host.Stop()
        Assert.False(edm.GetConnectedStatus(guid, ""))
    End Sub

End Class
