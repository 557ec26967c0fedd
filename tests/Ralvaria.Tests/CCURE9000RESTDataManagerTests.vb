Imports System.IO
Imports CCURE9000RESTStandIn
Imports DataManagerBase
Imports Newtonsoft.Json.Linq
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

Public Class CCURE9000RESTDataManagerTests

    Private Const PORT As Integer = 21800

    Private Shared Function StartStandIn(iPort As Integer) As cCCURE9000StandIn
        Dim host As New cCCURE9000StandIn(JObject.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CCURE9000RESTSeed.json"))))
        host.Start(iPort)
        Return host
    End Function

    ' victorwebservice and the Connector both on the stand-in's port, over http, two people a page.
    Private Shared Function Settings(iPort As Integer) As Hashtable
        Return New Hashtable From {{"client_path", "localhost:" & iPort}, {"use_https", False}, {"connector_path", "localhost"}, {"connector_port", iPort},
                                   {"user_name", "apiuser"}, {"password", "ccurepass"}, {"client_version", "3.00"}, {"download_pictures", True},
                                   {"enable_pagination", True}, {"page_size", 1}, {"sync_xpe_activities", True}}
    End Function

    ' A plug-in call gets a minute, so a stand-in that never answers fails the test instead of holding up the run.
    Private Shared Function Within(Of T)(f As Func(Of T)) As T
        ' The call runs on a pool thread so the test thread can wait for it with a limit.
        Dim tsk = Task.Run(f)
        ' Wait returns False after 60000 ms, and that fails the assertion. An exception thrown by
        ' f surfaces here from Wait, wrapped in an AggregateException.
        Assert.True(tsk.Wait(60000), "no answer within a minute")
        Return tsk.Result
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        ' The plug-in is created from its type directly, so the form edits this instance and not
        ' the one StartDataManager registers.
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.CCURE9000REST)), IDataManager)
        Dim guid As Guid
        ' A data manager is started with empty settings only to obtain a guid, which is then
        ' handed to SetSettings as dm_guid.
        StartDataManager(DATAMANAGER_TYPE.CCURE9000REST, New Hashtable, guid)
        ' page_size and ignored_disabled are set here but have no control filled on the form. The
        ' final assertion checks that they come through a save unchanged.
        dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"client_path", "old.example"}, {"page_size", 50}, {"ignored_disabled", True}}, modDatabase.GlobalDb())
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtServer", "localhost:" & PORT}, {"txtUsername", "apiuser"}, {"txtConnectorServer", "127.0.0.1"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        ' The three fields typed on the form replace the old client_path and add a user name and
        ' connector path. page_size "50" and ignored_disabled "True" show that the untouched
        ' settings survive the save.
        Assert.Equal({"localhost:" & PORT, "apiuser", "127.0.0.1", "50", "True"}, {ht("client_path"), ht("user_name"), ht("connector_path"), CStr(ht("page_size")), CStr(ht("ignored_disabled"))})
    End Sub

    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndReadersIntoTheProgramDatabase()
        Dim host = StartStandIn(PORT + 1)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.CCURE9000REST, Settings(PORT + 1), guid)
            Assert.True(Within(Function() edm.RunSyncNow(guid, SyncType.FullSync)))
            ' Only rows with an external_id are compared, so users made locally are left out;
            ' ORDER BY 1 sorts on the joined string.
            Assert.Equal("5001 Ada Lovelace;5002 Alan Turing", String.Join(";", Rows("SELECT external_id || ' ' || first_name || ' ' || last_name FROM users WHERE external_id IS NOT NULL ORDER BY 1").Rows.Cast(Of DataRow)().Select(Function(r) r(0))))
            ' The administrator's card (personnel 1000) is not brought over; Alan's lost card comes marked.
            Assert.Equal("12345 5001 ;12346 5002 Lost", String.Join(";", Rows("SELECT b.badge_no || ' ' || u.external_id || ' ' || IFNULL(b.invalid, '') FROM badges b JOIN users u ON u.id = b.user_id ORDER BY 1").Rows.Cast(Of DataRow)().Select(Function(r) r(0))))
            ' Rows(0) takes the first picture joined to a user, and the assertion expects it to
            ' belong to person 5001.
            Assert.Equal("5001", Rows("SELECT u.external_id FROM pictures p JOIN users u ON u.picture_id = p.id").Rows(0)(0))
            ' Memberships with deleted_at set count as removed, so this lists only the live ones.
            Assert.Equal("5001 Staff;5002 Staff;5002 Stores", String.Join(";", Rows("SELECT u.external_id || ' ' || g.name FROM groups_users gu JOIN users u ON u.id = gu.user_id JOIN groups g ON g.id = gu.group_id WHERE gu.deleted_at IS NULL ORDER BY 1").Rows.Cast(Of DataRow)().Select(Function(r) r(0))))
            ' zone_1 and zone_2 are the two sides of each door. For example, Main Entrance runs
            ' from Outside to Lobby.
            Assert.Equal("Main Entrance Outside Lobby;Store Door Lobby Store room", String.Join(";", Rows("SELECT d.name || ' ' || z1.name || ' ' || z2.name FROM doors d JOIN zones z1 ON z1.id = d.zone_1_id JOIN zones z2 ON z2.id = d.zone_2_id WHERE d.external_id IS NOT NULL ORDER BY 1").Rows.Cast(Of DataRow)().Select(Function(r) r(0))))
            Assert.Equal("Staff Main In;Staff Main Out;Stores Store In;Stores Store Out", String.Join(";", Rows("SELECT g.name || ' ' || r.name FROM groups_readers gr JOIN groups g ON g.id = gr.group_id JOIN readers r ON r.id = gr.reader_id WHERE gr.deleted_at IS NULL ORDER BY 1").Rows.Cast(Of DataRow)().Select(Function(r) r(0))))
            ' A server that fails the count of people removes nobody.
            Dim jPersonnel = host.Store("objects")("Personnel")
            CType(host.Store("objects"), JObject).Remove("Personnel")
            ' The sync's result is not asserted here; the test only checks that the failed count
            ' left both people undeleted.
            Within(Function() edm.RunSyncNow(guid, SyncType.FullSync))
            ' Both seeded people still have deleted_at NULL, so the failed pull soft-deleted
            ' neither.
            Assert.Equal(2, Rows("SELECT id FROM users WHERE external_id IN ('5001', '5002') AND deleted_at IS NULL").Rows.Count)
            ' A server that fails the readers pull fails the full sync.
            host.Store("objects")("Personnel") = jPersonnel
            CType(host.Store("objects"), JObject).Remove("Reader")
            Assert.False(Within(Function() edm.RunSyncNow(guid, SyncType.FullSync)))
        Finally
            host.Stop()
        End Try
    End Sub

    ' With split sync on, a partial pull of group members brings only the changed pairs (none here); the unchanged ones stay.
    <Fact>
    Public Sub APartialSplitSyncOfGroupMembersKeepsTheUnchangedOnes()
        Dim host = StartStandIn(PORT + 6)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 6)
            ' split_sync is the only setting changed from the shared Settings hashtable.
            ht("split_sync") = True
            Dim edm = StartDataManager(DATAMANAGER_TYPE.CCURE9000REST, ht, guid)
            ' A full sync first fills groups_users, so the partial pull has existing pairs it
            ' could wrongly remove.
            Assert.True(Within(Function() edm.RunSyncNow(guid, SyncType.FullSync)))
            Dim sErr As String = ""
            ' sErr is the assertion message, so a failed table update reports the data manager's
            ' error text.
            Assert.True(Within(Function() edm.GetInternalDM(guid).UpdateSingleTable(Nothing, modDataManagerEnums.LISTS.GROUPS_USERS, True, sErr)), sErr)
            ' The same three pairs as after the full sync mean the partial pull soft-deleted none
            ' of them.
            Assert.Equal("5001 Staff;5002 Staff;5002 Stores", String.Join(";", Rows("SELECT u.external_id || ' ' || g.name FROM groups_users gu JOIN users u ON u.id = gu.user_id JOIN groups g ON g.id = gu.group_id WHERE gu.deleted_at IS NULL ORDER BY 1").Rows.Cast(Of DataRow)().Select(Function(r) r(0))))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AddActivityReachesTheConnector()
        Dim host = StartStandIn(PORT + 4)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.CCURE9000REST, Settings(PORT + 4), guid)
            Assert.True(Within(Function() edm.RunSyncNow(guid, SyncType.FullSync)))
            ' The Id lambda looks up the local row id for an external id. Rows(0) throws if that
            ' row was not synced.
            Dim Id = Function(sTable As String, sExt As String) CInt(Rows("SELECT id FROM " & sTable & " WHERE external_id = '" & sExt & "'").Rows(0)(0))
            ' Ada goes in through the main entrance, from outside into the lobby.
            Dim act As New BadgeActivityData With {.user_id = Id("users", "5001"), .door_id = Id("doors", "301"), .zone_start_id = Id("zones", "11"), .zone_end_id = Id("zones", "12"),
                                                   .badge_no = "12345", .entry_granted = True, .timestamp = Date.UtcNow}
            Dim sErr As String = ""
            Assert.Equal(ACTIVITY_RESULT.SUCCESS, Within(Function() edm.GetInternalDM(guid).AddActivity(act, Nothing, sErr)))
            Dim j = Assert.Single(host.Store("activities"))
            ' area_id is "12", the external id of the end zone (Lobby), not "11", the start zone.
            ' The user and door also arrive as their external ids 5001 and 301.
            Assert.Equal({"5001", "301", "12", "True", "12345"}, {CStr(j("user_id")), CStr(j("door_id")), CStr(j("area_id")), CStr(j("is_entry")), CStr(j("badge_no"))})
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDown()
        Dim host = StartStandIn(PORT + 3)
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.CCURE9000REST, Settings(PORT + 3), guid)
        Assert.True(Within(Function() edm.GetConnectedStatus(guid, "")))
        host.Stop()
        ' The same data manager, asked again after Stop, must now report the server as
        ' unreachable.
        Assert.False(Within(Function() edm.GetConnectedStatus(guid, "")))
    End Sub

    <Fact>
    Public Sub APersonChangedThroughTheHubIsSynced()
        Dim host = StartStandIn(PORT + 5)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.CCURE9000REST, Settings(PORT + 5), guid)
            Dim dm = edm.GetInternalDM(guid)
            ' Watching starts before the notification is pushed, so the change is picked up
            ' through the hub and not through a sync.
            dm.StartWatchingTables()
            ' No sync has run, so person 5001 exists locally only once this ObjectChanged
            ' notification has been handled.
            host.PushNotification(JObject.Parse("{'NotificationType':'ObjectChanged','ChangedProps':[{'_property':'LastName','_newValue':'Lovelace-King'}],'NotificationDSO':{'ObjectID':5001," &
                                                "'ClassType':'SoftwareHouse.NextGen.Common.SecurityObjects.Personnel','FirstName':'Ada','LastName':'Lovelace-King','MiddleName':''," &
                                                "'GUID':'a0000000-0000-4000-8000-000000005001','Disabled':false,'PersonnelTypeID':1,'CanHost':true,'LastModifiedTime':'2024-06-01T10:00:00'}}"))
            Dim sql = "SELECT last_name FROM users WHERE external_id = '5001'"
            Dim sw = Stopwatch.StartNew()
            ' The loop polls every 100 ms for up to 30 s, until the row appears.
            While Rows(sql).Rows.Count = 0 AndAlso sw.ElapsedMilliseconds < 30000
                Threading.Thread.Sleep(100)
            End While
            ' Watching is stopped before the assertion, so a failing assert does not leave the
            ' watcher running.
            dm.StopWatchingTables()
            ' If no row appeared, Rows(0) throws, and that also fails the test.
            Assert.Equal("Lovelace-King", Rows(sql).Rows(0)(0))
        Finally
            host.Stop()
        End Try
    End Sub

End Class
