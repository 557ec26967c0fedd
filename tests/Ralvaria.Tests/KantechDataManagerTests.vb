Imports System.IO
Imports DataManagerBase
Imports KantechStandIn
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

' 019 KantechDataManager against stubs/Kantech (the SmartLink service), logging in with EncryptUtil-encrypted credentials.
Public Class KantechDataManagerTests

    Private Const PORT As Integer = 42720

    Private Shared Function NewHost(iPort As Integer) As cKantechStandIn
        Dim host As New cKantechStandIn(XElement.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "KantechSeed.xml")))
        host.Start(iPort)
        Return host
    End Function

    Private Shared Function Settings(iPort As Integer) As Hashtable
        Return New Hashtable From {{"url", "localhost:" & iPort}, {"username", "smart"}, {"password", "link-pw"}, {"encrypt_login", True}, {"sites", "1"}}
    End Function

    <Fact>
    Public Sub SetupFormListsTheSitesAndSavesItsSettings()
        Dim host = NewHost(PORT)
        Try
            Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.KANTECH)), IDataManager)
            Dim guid As Guid
            StartDataManager(DATAMANAGER_TYPE.KANTECH, New Hashtable, guid)
            dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"url", "old.example"}}, modDatabase.GlobalDb())
            Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtServer", "localhost:" & PORT}, {"txtUserName", "smart"}, {"txtPassword", "link-pw"}, {"txtSites", "1,2"}}, "btnSaveAndCloseGeneral"))
            Dim ht = dm.GetSettings()
            Assert.Equal("localhost:" & PORT & " smart link-pw 1,2", ht("url") & " " & ht("username") & " " & ht("password") & " " & ht("sites"))
            Assert.Equal({"Head office", "Warehouse"}, dm.GetGenericAPIData("sites").Select(Function(b) b.external_data))
        Finally
            host.Stop()
        End Try
    End Sub

    ' With an id prefix, as a second data manager has: the links find the stored rows by the prefixed ids.
    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndReadersIntoTheProgramDatabase()
        Dim host = NewHost(PORT + 1)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 1)
            ht("id_prefix") = "KT"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.KANTECH, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal({"Ada Lovelace", "Alan Turing"}, Rows("SELECT first_name || ' ' || last_name AS n FROM users WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("n"))))
            Dim dtBadges = Rows("SELECT b.badge_no, b.facility_code, b.invalid, u.last_name FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no")
            Assert.Equal("1001 12  Lovelace;1002 12 USER STATE Expired Turing", String.Join(";", dtBadges.Rows.Cast(Of DataRow)().Select(Function(r) r("badge_no") & " " & r("facility_code") & " " & r("invalid").ToString() & " " & r("last_name"))))
            Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.picture_id = p.id WHERE u.last_name = 'Lovelace'").Rows.Count)
            Assert.Equal({"Back door (D2)", "Front door (D1)"}, Rows("SELECT name FROM readers WHERE external_id IS NOT NULL ORDER BY name").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))))
            Assert.Equal("Lovelace Staff", Rows("SELECT u.last_name || ' ' || g.name FROM groups_users gu JOIN users u ON u.id = gu.user_id JOIN groups g ON g.id = gu.group_id").Rows(0)(0))
            Assert.Equal({"Staff Back door (D2) Office hours", "Staff Front door (D1) Office hours"}, Rows("SELECT g.name || ' ' || r.name || ' ' || t.name FROM groups_readers gr JOIN groups g ON g.id = gr.group_id " &
                "JOIN readers r ON r.id = gr.reader_id JOIN timezones t ON t.id = gr.timezone_id ORDER BY 1").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))))
            Assert.Equal("Office hours", Rows("SELECT t.name FROM timezone_intervals i JOIN timezones t ON t.id = i.timezone_id").Rows(0)(0))
            Assert.Equal("Head office", Rows("SELECT name FROM companies WHERE external_id IS NOT NULL").Rows(0)(0))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AddActivityReachesTheStandIn()
        Dim host = NewHost(PORT + 2)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 2)
            ht("id_prefix") = "KT"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.KANTECH, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim iReader = CInt(Rows("SELECT id FROM readers WHERE name = 'Front door (D1)'").Rows(0)(0))
            Dim iUser = CInt(Rows("SELECT id FROM users WHERE last_name = 'Lovelace'").Rows(0)(0))
            ' The door a site sets up on the program's side, entered through the Front door reader.
            Dim iDoor = CInt(Rows("INSERT INTO doors (name, zone_1_id, zone_2_id, external_entry_reader_id, external_exit_reader_id) VALUES ('Front', 1, 2, " & iReader & ", " & iReader & "); SELECT last_insert_rowid()").Rows(0)(0))
            Dim act As New BadgeActivityData With {.user_id = iUser, .door_id = iDoor, .zone_start_id = 1, .zone_end_id = 2, .badge_no = "1001", .entry_granted = True, .notes = "", .timestamp = Date.UtcNow}
            Dim sErr = ""
            Assert.Equal(ACTIVITY_RESULT.DMA_SUCCESS, edm.GetInternalDM(guid).AddActivity(act, Nothing, sErr))
            Dim x = host.lstLoggedEvents.Single()
            Assert.Equal("203 101 11 Access Granted", x.<Event>.Value & " " & x.<Param1>.Value & " " & x.<Param2>.Value & " " & x.<Informations>.Value)
        Finally
            host.Stop()
        End Try
    End Sub

    ' GetStatus of this part is always True (nothing to check before a session); the connection the setup form
    ' tests is the site list, which comes back empty-handed from a stand-in that is down or refuses the login.
    <Fact>
    Public Sub TheSiteListReportsAStandInThatIsDownOrRefusesTheLogin()
        Dim host = NewHost(PORT + 3)
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.KANTECH)), IDataManager)
        Try
            Dim guid As Guid
            StartDataManager(DATAMANAGER_TYPE.KANTECH, New Hashtable, guid)
            Dim ht = Settings(PORT + 3)
            ht("dm_guid") = guid
            dm.SetSettings(ht, modDatabase.GlobalDb())
            Assert.Equal(2, dm.GetGenericAPIData("sites").Count)
            host.Store.@password = "other"
            Dim sErr = ""
            Assert.Null(dm.GetGenericAPIData("sites", sErr))
            Assert.Contains("Error Code = 1", sErr)
        Finally
            host.Stop()
        End Try
        Assert.Null(dm.GetGenericAPIData("sites"))
    End Sub

End Class
