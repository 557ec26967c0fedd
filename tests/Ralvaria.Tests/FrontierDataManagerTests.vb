' Tests the FRONTIER data manager against cFrontierHost, a local host seeded from
' FrontierSeed.json whose certificate the machine must trust. The tests cover the setup form,
' saved table state, full, partial and activity syncs with and without an id prefix, an activity
' sent back as a transaction, and the connected status. xUnit builds a new instance for each test,
' so the constructor trusts the host's certificate before every test and Dispose removes that
' trust afterwards. Each test that starts a host uses its own offset from PORT, so hosts never
' share a port. Results are read from the program database through Rows or from the host's Store.
Imports DataManagerBase
Imports FrontierStandIn
Imports Newtonsoft.Json.Linq
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

Public Class FrontierDataManagerTests
    Implements IDisposable

    ''' <summary>
    ''' Tests add 1 to 4 to this base. PORT + 3 never gets a host, and the setup form test only
    ''' types the address.
    ''' </summary>
    Private Const PORT As Integer = 21100

    Public Sub New()
        TrustStandInCert()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        UntrustStandInCert()
    End Sub

    ' The stand-in's seed (two people, one with a photo and a card in the Staff group; two doors), paged one record a time.
    Private Shared Function StartHost(iPort As Integer) As cFrontierHost
        Dim host As New cFrontierHost(JObject.Parse(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FrontierSeed.json"))))
        host.Start(iPort)
        Return host
    End Function

    ''' <summary>
    ''' The password has a default so the status test can pass a wrong one.
    ''' </summary>
    Private Shared Function Settings(iPort As Integer, Optional sPassword As String = "secret") As Hashtable
        Return New Hashtable From {{"ip_address", "localhost:" & iPort}, {"username", "admin"}, {"password", sPassword}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        ' The type comes from the plug-in registry and is created directly. The instance
        ' StartDataManager runs is used here only to obtain a guid the settings are tied to.
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.FRONTIER)), IDataManager)
        Dim guid As Guid
        StartDataManager(DATAMANAGER_TYPE.FRONTIER, New Hashtable, guid)
        dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"ip_address", "old.example"}}, modDatabase.GlobalDb())
        ' RunSetupForm types each value into the text box of that name and clicks btnOK. The
        ' settings must then hold the typed values, not the "old.example" address set first.
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtIPAddress", "127.0.0.1:" & PORT}, {"txtUsername", "admin"}, {"txtPassword", "pw"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        Assert.Equal({"127.0.0.1:" & PORT, "admin", "pw"}, {ht("ip_address"), ht("username"), ht("password")})
    End Sub

    ' A table state the host saves for a data manager (as on its sync) is read back by the next settings load and by the
    ' data manager itself.
    <Fact>
    Public Sub SavedTableStateIsReadBackByTheSettingsAndTheDataManager()
        Dim guid As Guid, sErr As String = ""
        StartDataManager(DATAMANAGER_TYPE.FRONTIER, New Hashtable, guid)
        modXpressEntry.g_Settings.DataManagerSettingsList = New List(Of Hashtable) From {New Hashtable From {{"dm_guid", guid}}}
        Assert.True(modDatabaseXPE.SaveDataManagerTableStatus("people_last_version", "2026-03-01T12:00:00Z", guid, Nothing, Nothing, sErr), sErr)
        ' A fresh cProgramSettings loaded from the database must show the saved value in its first
        ' entry. A new data manager given only the guid must also return it from GetSettings.
        Assert.Equal("2026-03-01T12:00:00Z", New cProgramSettings(modDatabase.GlobalDb()).DataManagerSettingsList(0)("people_last_version"))
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.FRONTIER)), IDataManager)
        dm.SetSettings(New Hashtable From {{"dm_guid", guid}}, modDatabase.GlobalDb())
        Assert.Equal("2026-03-01T12:00:00Z", dm.GetSettings()("people_last_version"))
    End Sub

    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndDoorsAndAnActivityGoesBack()
        Dim host = StartHost(PORT + 1)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.FRONTIER, Settings(PORT + 1), guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' Without a prefix the stored external ids are the host's own: people 101 and 102,
            ' with badges 1001 and 1002.
            Assert.Equal({"Ada Lovelace", "Alan Turing"}, Rows("SELECT first_name || ' ' || last_name AS n FROM users WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("n"))))
            Assert.Equal("1001 101;1002 102", String.Join(";", Rows("SELECT b.badge_no, u.external_id FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no").Rows.Cast(Of DataRow).Select(Function(r) r("badge_no") & " " & r("external_id"))))
            ' Only person 101 gets a linked picture, with picture_size 70.
            Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.picture_id = p.id WHERE u.external_id = '101' AND p.picture_size = 70").Rows.Count)
            ' Both doors must have, as their entry reader, the reader with their own external id.
            Assert.Equal(2, Rows("SELECT d.id FROM doors d JOIN readers r ON r.id = d.external_entry_reader_id WHERE d.external_id = r.external_id").Rows.Count)
            Assert.Equal(1, Rows("SELECT gr.id FROM groups_readers gr JOIN groups g ON g.id = gr.group_id JOIN readers r ON r.id = gr.reader_id WHERE g.name = 'Staff' AND r.external_id = '1'").Rows.Count)
            Assert.Equal(1, Rows("SELECT gu.id FROM groups_users gu JOIN users u ON u.id = gu.user_id WHERE u.external_id = '101'").Rows.Count)

            ' Ada enters through the Front door (into its zone 2): the entry reader's door gets the transaction.
            Dim dr = Rows("SELECT d.id AS door_id, u.id AS user_id, b.id AS badge_id FROM doors d, users u JOIN badges b ON b.user_id = u.id WHERE d.external_id = '1' AND u.external_id = '101'").Rows(0)
            ' Zone 7 becomes the door's zone 2 and the activity's end zone, so the move goes into
            ' zone 2 and counts as an entry. Rows(0) throws if the seed has no door 1 or user 101.
            modDatabase.ExecuteNonQuery("UPDATE doors SET zone_2_id = 7 WHERE id = " & dr("door_id"), "")
            Dim ba As New BadgeActivityData With {.door_id = dr("door_id"), .user_id = dr("user_id"), .badge_id = dr("badge_id"), .badge_no = "1001", .zone_end_id = 7, .entry_granted = True, .timestamp = Now}
            Dim sErr As String = ""
            ' AddActivity answers AT_VERSION here. The host must then hold exactly one
            ' transaction: door 1, credential 501, person 101, type 0, not egress.
            Assert.Equal(ACTIVITY_RESULT.AT_VERSION, edm.GetInternalDM(guid).AddActivity(ba, Nothing, sErr))
            Dim jTrans = CType(Assert.Single(host.Store("transactions")), JObject)
            Assert.Equal({1, 501, 101, 0}, {CInt(jTrans("doorID")), CInt(jTrans("credentialID")), CInt(jTrans("peopleID")), CInt(jTrans("type"))})
            Assert.False(CBool(jTrans("egress")))
        Finally
            host.Stop()
        End Try
    End Sub

    ' With an id prefix users, badges and group links carry it as their stored rows do: a repeated full sync and a
    ' partial one change and remove nothing, the picture links stay, and a pulled event finds its user, reader and door.
    <Fact>
    Public Sub SyncsWithAnIdPrefixKeepPictureLinksBadgesAndGroupsAndARepeatChangesNothing()
        Dim host = StartHost(PORT + 4)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 4)
            ' With the prefix "FR", every stored external id is "FR_" plus the host's id. Activity
            ' pulling is switched on for the DMActivitySync run at the end.
            ht("id_prefix") = "FR" : ht("sync_dm_activities") = True
            Dim edm = StartDataManager(DATAMANAGER_TYPE.FRONTIER, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim lstChanged As New List(Of BaseData)
            ' The handlers are attached after the first sync, so they record only what the
            ' repeated full sync and the partial sync add, update or remove; the list must stay
            ' empty.
            AddHandler edm.RecordsAddedOrUpdated, Sub(l) lstChanged.AddRange(l)
            AddHandler edm.RecordsRemoved, Sub(l) lstChanged.AddRange(l)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.True(edm.RunSyncNow(guid, SyncType.PartialDataSync))
            Assert.Empty(lstChanged)
            Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.picture_id = p.id WHERE u.external_id = 'FR_101' AND p.picture_size = 70").Rows.Count)
            ' Credential 501 of person 101 is stored as FR_501 and linked to FR_101. deleted_at IS
            ' NULL keeps soft-deleted badges and group links out of the counts.
            Assert.Equal("FR_501 FR_101;FR_502 FR_102", String.Join(";", Rows("SELECT b.external_id, u.external_id AS u FROM badges b JOIN users u ON u.id = b.user_id WHERE b.deleted_at IS NULL ORDER BY b.badge_no").Rows.Cast(Of DataRow).Select(Function(r) r(0) & " " & r(1))))
            Assert.Equal(1, Rows("SELECT gu.id FROM groups_users gu JOIN users u ON u.id = gu.user_id WHERE u.external_id = 'FR_101' AND gu.deleted_at IS NULL").Rows.Count)
            ' Ada's credential event, pulled, finds her and the Front door's reader and door by the prefixed ids.
            host.Store("events")(0)("eventDateTime") = Date.UtcNow.AddMinutes(-5).ToString("yyyy-MM-ddTHH:mm:ssZ")
            ' The first seeded event's time was just set to five minutes before now, in UTC. The
            ' pulled activity must join to FR_101, reader FR_1 and door FR_1, and the single
            ' expected string means exactly one activity row.
            Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
            Assert.Equal("FR_101 FR_1 FR_1", String.Join(";", Rows("SELECT u.external_id, r.external_id AS r, d.external_id AS d FROM badge_activities a JOIN users u ON u.id = a.user_id JOIN readers r ON r.id = a.reader_id JOIN doors d ON d.id = a.door_id").Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray))))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDownOrRefusesTheLogin()
        Dim host = StartHost(PORT + 2)
        ' The process-wide callback is saved and restored in Finally because it is cleared below
        ' and is shared by the whole process.
        Dim cb = Net.ServicePointManager.ServerCertificateValidationCallback
        Try
            Dim guid As Guid
            ' While the machine does not trust its certificate, the stand-in is refused (nor does ServicePointManager's
            ' callback, which another plug-in in the process may have set, decide it).
            UntrustStandInCert()
            Net.ServicePointManager.ServerCertificateValidationCallback = Nothing
            ' Each StartDataManager call starts a new data manager with its own settings and
            ' overwrites guid.
            Assert.False(StartDataManager(DATAMANAGER_TYPE.FRONTIER, Settings(PORT + 2), guid).GetConnectedStatus(guid, ""))
            TrustStandInCert()
            Assert.True(StartDataManager(DATAMANAGER_TYPE.FRONTIER, Settings(PORT + 2), guid).GetConnectedStatus(guid, ""))
            ' With the certificate trusted again, only the wrong password turns the status false.
            Assert.False(StartDataManager(DATAMANAGER_TYPE.FRONTIER, Settings(PORT + 2, "wrong"), guid).GetConnectedStatus(guid, ""))
        Finally
            Net.ServicePointManager.ServerCertificateValidationCallback = cb
            host.Stop()
        End Try
        Dim g2 As Guid
        ' No host ever listens on PORT + 3, so the status must be false for an unreachable
        ' address.
        Assert.False(StartDataManager(DATAMANAGER_TYPE.FRONTIER, Settings(PORT + 3), g2).GetConnectedStatus(g2, ""))
    End Sub

End Class
