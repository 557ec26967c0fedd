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
            Dim edm = StartDataManager(DATAMANAGER_TYPE.PROTEGE, Settings(PORT + 1), guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal({"Ada Lovelace", "Alan Turing"}, Rows("SELECT first_name || ' ' || last_name AS n FROM users WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("n"))))
            Assert.Equal("1001 1 ;1002 2 Card Disabled", String.Join(";", Rows("SELECT b.badge_no, b.invalid, u.external_id FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no").Rows.Cast(Of DataRow)().Select(Function(r) r("badge_no") & " " & r("external_id") & " " & r("invalid").ToString())))
            Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.picture_id = p.id WHERE u.external_id = '1' AND length(p.picture) > 0").Rows.Count)
            Assert.Equal("Front Entry;Front Exit", String.Join(";", Rows("SELECT name FROM readers WHERE external_id IN ('1_Entry','1_Exit') ORDER BY name").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0)))))
            Assert.Equal("Inside", Rows("SELECT z.name FROM doors d JOIN zones z ON z.id = d.zone_2_id WHERE d.external_id = '1'").Rows(0)(0))
            Assert.Equal(1, Rows("SELECT gu.id FROM groups_users gu JOIN users u ON u.id = gu.user_id JOIN groups g ON g.id = gu.group_id WHERE u.external_id = '1' AND g.name = 'Staff'").Rows.Count)
            Assert.Equal("Front Entry", Rows("SELECT r.name FROM groups_readers gr JOIN readers r ON r.id = gr.reader_id JOIN groups g ON g.id = gr.group_id WHERE g.name = 'Staff'").Rows(0)(0))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AddActivityReachesTheStandIn()
        Dim host = StartStandIn(PORT + 2)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.PROTEGE, Settings(PORT + 2), guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim r = Rows("SELECT u.id AS user_id, d.id AS door_id, d.zone_1_id, d.zone_2_id FROM users u, doors d WHERE u.external_id = '1' AND d.external_id = '1'").Rows(0)
            Dim sErr As String = ""
            Assert.Equal(CInt(ACTIVITY_RESULT.SUCCESS), CInt(edm.GetInternalDM(guid).AddActivity(New BadgeActivityData With {.user_id = r("user_id"), .user_name = "Ada Lovelace", .door_id = r("door_id"),
                .zone_start_id = r("zone_1_id"), .zone_end_id = r("zone_2_id"), .entry_granted = True, .timestamp = Date.UtcNow}, Nothing, sErr)))
            Dim ev = host.Tables(cProtegeStandIn.EVENTS_TABLE).Values.Single()
            Assert.Equal("799 1 1 Front Entry Staff", String.Join(" ", {"EventTypeID", "RecordIndex1", "RecordIndex2", "RecordName2", "RecordName3"}.Select(Function(k) ev.Element(k).Value)))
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
