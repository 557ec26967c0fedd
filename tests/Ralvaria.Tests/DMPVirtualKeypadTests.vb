' Tests the keypad data manager against a local HTTPS host that the program reaches through its
' proxy. WithStandIn loads the seed, starts the host, points https_proxy at it and trusts its
' certificate. It then runs the given function and undoes all of that in its Finally block, so
' each use gets a fresh host on its own port. The tests cover the setup form, two full syncs with
' an id prefix, and status checks with a good login, a bad login and no listener.
Imports System.IO
Imports System.Net
Imports DataManagerBase
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

' 047 calls https://api.<host>, od.<host> and logos.<host>: the stand-in answers them as this machine's proxy
' (the program's default proxy, https_proxy), its certificate trusted by the user's root store for the test.
Public Class DMPVirtualKeypadTests

    ''' <summary>
    ''' The tests use PORT through PORT + 3, one port for each host run plus one with nothing
    ''' listening.
    ''' </summary>
    Private Const PORT As Integer = 21300

    ''' <summary>
    ''' Only the keypad password varies, so a refused login can be set up with everything else
    ''' unchanged.
    ''' </summary>
    Private Shared Function Settings(sPassword As String) As Hashtable
        Return New Hashtable From {{"hostname", "dmp.test"}, {"dealer_email", "dealer@example.com"}, {"dealer_password", "dealerpass"},
                                   {"virtual_keypad_email", "keypad@example.com"}, {"virtual_keypad_password", sPassword}, {"panel_account_numbers", "1001"}}
    End Function

    ''' <summary>
    ''' The Finally block reverses the setup steps. Clearing https_proxy keeps later tests from
    ''' going through a stopped host.
    ''' </summary>
    Private Shared Function WithStandIn(Of T)(iPort As Integer, f As Func(Of T)) As T
        Dim host As New cDMPVirtualKeypadHost
        host.Load(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DMPVirtualKeypadSeed.json")))
        host.Start(iPort)
        Environment.SetEnvironmentVariable("https_proxy", "http://127.0.0.1:" & iPort)
        TrustStandInCert()
        Try
            ' The function's result is returned only after the cleanup below has run.
            Return f()
        Finally
            UntrustStandInCert()
            Environment.SetEnvironmentVariable("https_proxy", Nothing)
            host.Stop()
        End Try
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        ' Created by reflection and never started itself. It only shares the guid of the data
        ' manager started below.
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.DMP_Virtual_Keypad)), IDataManager)
        Dim guid As Guid
        ' Starts a data manager with empty settings so a registered guid exists for dm's settings.
        StartDataManager(DATAMANAGER_TYPE.DMP_Virtual_Keypad, New Hashtable, guid)
        ' panel_account_numbers is not among the fields the form fills, so "1001,1002" must
        ' survive the save. The hostname is replaced.
        dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"hostname", "old.example"}, {"panel_account_numbers", "1001,1002"}}, modDatabase.GlobalDb())
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtHostname", "dmp.test"}, {"txtDealerEmail", "dealer@example.com"}, {"txtVirtualKeypadPassword", "keypadpass"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        Assert.Equal({"dmp.test", "dealer@example.com", "keypadpass", "1001,1002"}, {ht("hostname"), ht("dealer_email"), ht("virtual_keypad_password"), ht("panel_account_numbers")})
    End Sub

    ' With an id prefix the stored ids carry it, the links are found through them, and a second sync adds no rows.
    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndDoorsIntoTheProgramDatabase()
        Dim guid As Guid
        Dim ht = Settings("keypadpass")
        ht("id_prefix") = "DV"
        Dim edm = StartDataManager(DATAMANAGER_TYPE.DMP_Virtual_Keypad, ht, guid)
        ' Both syncs run against the same host. AndAlso runs the second only if the first
        ' succeeded.
        Assert.True(WithStandIn(PORT, Function() edm.RunSyncNow(guid, SyncType.FullSync) AndAlso edm.RunSyncNow(guid, SyncType.FullSync)))
        ' Ordered by external id, so DV_11 comes before DV_12.
        Assert.Equal({"Ada King Lovelace", "Alan Turing"}, Rows("SELECT first_name || ' ' || last_name AS n FROM users WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("n"))))
        Dim dtBadges = Rows("SELECT b.badge_no, u.external_id FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no")
        Assert.Equal("123456 DV_11;654321 DV_12", String.Join(";", dtBadges.Rows.Cast(Of DataRow)().Select(Function(r) r("badge_no") & " " & r("external_id"))))
        ' The join requires the picture's external id to equal the user's, so each picture carries
        ' its user's prefixed id.
        Assert.Equal(2, Rows("SELECT p.id FROM pictures p JOIN users u ON u.picture_id = p.id AND u.external_id = p.external_id").Rows.Count)
        ' Doors and readers are stored under the same prefixed external ids.
        Assert.Equal(2, Rows("SELECT id FROM doors WHERE external_id IN ('DV_d1','DV_d2')").Rows.Count)
        Assert.Equal(2, Rows("SELECT id FROM readers WHERE external_id IN ('DV_d1','DV_d2')").Rows.Count)
        Assert.Equal("Night;Staff", String.Join(";", Rows("SELECT name FROM groups WHERE external_id IS NOT NULL ORDER BY name").Rows.Cast(Of DataRow)().Select(Function(r) r(0))))
        Assert.Equal(3, Rows("SELECT id FROM groups_readers").Rows.Count)
        ' Three rows in all, and three live rows with a valid group and reader, show the second
        ' sync neither duplicated nor soft-deleted any link.
        Assert.Equal(3, Rows("SELECT gr.id FROM groups_readers gr JOIN groups g ON g.id = gr.group_id JOIN readers r ON r.id = gr.reader_id WHERE gr.deleted_at IS NULL").Rows.Count)
        ' DV_12 belongs to two groups and DV_11 to one.
        Assert.Equal("DV_11 Staff;DV_12 Night;DV_12 Staff", String.Join(";", Rows("SELECT u.external_id || ' ' || g.name FROM groups_users gu JOIN users u ON u.id = gu.user_id JOIN groups g ON g.id = gu.group_id WHERE gu.deleted_at IS NULL ORDER BY 1").Rows.Cast(Of DataRow)().Select(Function(r) r(0))))
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDownOrRefusesTheLogin()
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.DMP_Virtual_Keypad, Settings("keypadpass"), guid)
        ' A correct login against a fresh host reports connected.
        Assert.True(WithStandIn(PORT + 1, Function() edm.GetConnectedStatus(guid, "")))
        Dim g2 As Guid
        Dim edm2 = StartDataManager(DATAMANAGER_TYPE.DMP_Virtual_Keypad, Settings("wrong"), g2)
        Dim sErr As String = ""
        ' A wrong keypad password fails, and the error text names the refused login.
        Assert.False(WithStandIn(PORT + 2, Function() edm2.GetConnectedStatus(g2, sErr)))
        Assert.Contains("Virtual Keypad Login: Unauthorized", sErr)
        ' Nothing listens on PORT + 3, so the data manager with the good login must also report
        ' not connected.
        Environment.SetEnvironmentVariable("https_proxy", "http://127.0.0.1:" & (PORT + 3))
        Try
            Assert.False(edm.GetConnectedStatus(guid, sErr))
        Finally
            Environment.SetEnvironmentVariable("https_proxy", Nothing)
        End Try
    End Sub

End Class
