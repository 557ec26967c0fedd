Imports DataManagerBase
Imports ProtegeStandIn
Imports Ralvaria.Models
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

Public Class ProtegeDataManagerTests

    Private Const PORT As Integer = 42600

    ' Site 1 with areas Outside (1) and Inside (2), door Front (1) from Outside into Inside, access level Staff (1) with
    ' entry through Front;
    ' Ada (card 12:1001, photo, Staff) and Alan (card 12:1002, disabled), seeded through the stand-in's own AddRecord.
    Private Shared Function StartStandIn(iPort As Integer) As cProtegeStandIn
        Dim host As New cProtegeStandIn("op", "pw")
        Dim lg As New ProtegeStandIn.GXWCF2.Logon With {.UserName = "op", .Password = "pw"}
        Dim lNew As Long, lErr As Long, sErr As String = ""
        For Each rec In {"103|<Site><Name>HQ</Name></Site>", "110|<Area><Name>Outside</Name></Area>", "110|<Area><Name>Inside</Name></Area>",
                         "102|<Door><Name>Front</Name><ControllerID>7</ControllerID><AreaInsideDoor>2</AreaInsideDoor><AreaOutsideDoor>1</AreaOutsideDoor></Door>",
                         "101|<AccessLevel><Name>Staff</Name><IncludeAllDoors>false</IncludeAllDoors><AccessLevelDoorGroupData><AccessLevelDoorGroupDataData><AccessLevelDoor>1</AccessLevelDoor><AccessDirection>2</AccessDirection></AccessLevelDoorGroupDataData></AccessLevelDoorGroupData></AccessLevel>",
                         "501|<Image><Data>" & Convert.ToBase64String(Jpeg()) & "</Data></Image>",
                         "100|<User><FirstName>Ada</FirstName><LastName>Lovelace</LastName><ImageID>1</ImageID><UserCardNumberGroupData><UserCardNumberGroupDataData><CardNumber>1001</CardNumber><FamilyNumber>12</FamilyNumber><CardDisabled>false</CardDisabled></UserCardNumberGroupDataData></UserCardNumberGroupData><UserAccessLevelGroupData><UserAccessLevelGroupDataData><UserAccessLevel>1</UserAccessLevel></UserAccessLevelGroupDataData></UserAccessLevelGroupData></User>",
                         "100|<User><FirstName>Alan</FirstName><LastName>Turing</LastName><ImageID>2147483647</ImageID><UserCardNumberGroupData><UserCardNumberGroupDataData><CardNumber>1002</CardNumber><FamilyNumber>12</FamilyNumber><CardDisabled>true</CardDisabled></UserCardNumberGroupDataData></UserCardNumberGroupData></User>"}
            Dim a = rec.Split("|"c)
            Assert.True(host.AddRecord(lg, CLng(a(0)), 1, a(1), lNew, lErr, sErr), sErr)
        Next
        host.Start(iPort)
        Return host
    End Function

    Private Shared Function Settings(iPort As Integer) As Hashtable
        Return New Hashtable From {{"RemoteAddress", "localhost"}, {"Port", CStr(iPort)}, {"UserName", "op"}, {"Password", "pw"}, {"EncryptPassword", True}, {"SiteID", "1"}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim host = StartStandIn(PORT)
        Try
            Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.PROTEGE)), IDataManager)
            Dim guid As Guid
            StartDataManager(DATAMANAGER_TYPE.PROTEGE, New Hashtable, guid)
            dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"RemoteAddress", "localhost"}, {"Port", CStr(PORT)}, {"UserName", "op"}, {"Password", "pw"}}, modDatabase.GlobalDb())
            Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtSitesID", "1"}, {"txtCredentialTypeID", "5"}, {"txtReports", "30:4"}}, "btnSaveAndClose"))
            Dim ht = dm.GetSettings()
            Assert.Equal("1", ht("SiteID"))
            Assert.Equal("5", ht("CredentialTypeIDs"))
            Assert.Equal("30:4", ht("ReportIDs"))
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
            ht("id_prefix") = "PG"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.PROTEGE, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal({"Ada Lovelace", "Alan Turing"}, Rows("SELECT first_name || ' ' || last_name AS n FROM users WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("n"))))
            Assert.Equal("1001 PG_1 ;1002 PG_2 Card Disabled", String.Join(";", Rows("SELECT b.badge_no, b.invalid, u.external_id FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no").Rows.Cast(Of DataRow)().Select(Function(r) r("badge_no") & " " & r("external_id") & " " & r("invalid").ToString())))
            Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.picture_id = p.id WHERE u.external_id = 'PG_1' AND length(p.picture) > 0").Rows.Count)
            Assert.Equal("Front Entry;Front Exit", String.Join(";", Rows("SELECT name FROM readers WHERE external_id IN ('PG_1_Entry','PG_1_Exit') ORDER BY name").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0)))))
            Assert.Equal("Outside Inside Front Entry Front Exit", String.Join(" ", Rows("SELECT z1.name, z2.name, ri.name, ro.name FROM doors d JOIN zones z1 ON z1.id = d.zone_1_id JOIN zones z2 ON z2.id = d.zone_2_id JOIN readers ri ON ri.id = d.external_entry_reader_id JOIN readers ro ON ro.id = d.external_exit_reader_id WHERE d.external_id = 'PG_1'").Rows(0).ItemArray))
            Assert.Equal(1, Rows("SELECT gu.id FROM groups_users gu JOIN users u ON u.id = gu.user_id JOIN groups g ON g.id = gu.group_id WHERE u.external_id = 'PG_1' AND g.name = 'Staff'").Rows.Count)
            Assert.Equal("Front Entry", Rows("SELECT r.name FROM groups_readers gr JOIN readers r ON r.id = gr.reader_id JOIN groups g ON g.id = gr.group_id WHERE g.name = 'Staff'").Rows(0)(0))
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
            ht("id_prefix") = "PG" : ht("sync_dm_activities") = True : ht("ReportIDs") = "30:4"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.PROTEGE, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim r = Rows("SELECT u.id AS user_id, d.id AS door_id, d.zone_1_id, d.zone_2_id FROM users u, doors d WHERE u.external_id = 'PG_1' AND d.external_id = 'PG_1'").Rows(0)
            Dim sErr As String = ""
            Assert.Equal(CInt(ACTIVITY_RESULT.SUCCESS), CInt(edm.GetInternalDM(guid).AddActivity(New BadgeActivityData With {.user_id = r("user_id"), .user_name = "Ada Lovelace", .door_id = r("door_id"),
                .zone_start_id = r("zone_1_id"), .zone_end_id = r("zone_2_id"), .entry_granted = True, .timestamp = Date.UtcNow}, Nothing, sErr)))
            Dim ev = host.Tables(cProtegeStandIn.EVENTS_TABLE).Values.Single()
            Assert.Equal("799 1 1 Front Entry 1 Staff", String.Join(" ", {"EventTypeID", "RecordIndex1", "RecordIndex2", "RecordName2", "RecordIndex3", "RecordName3"}.Select(Function(k) ev.Element(k).Value)))
            Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
            Assert.Equal("Lovelace, Ada Front Inside", String.Join(" ", Rows("SELECT a.user_name, d.name, z.name FROM badge_activities a JOIN users u ON u.id = a.user_id JOIN doors d ON d.id = a.door_id JOIN zones z ON z.id = a.zone_end_id").Rows.Cast(Of DataRow)().Single().ItemArray))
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
        host.Password = "other"
        Assert.False(edm.GetConnectedStatus(guid, ""))
        host.Stop()
        Assert.False(edm.GetConnectedStatus(guid, ""))
    End Sub

End Class
