' Runs the ProwatchDTU data manager plug-in against a local DTU service that is built from a JSON
' seed. The settings, the query helper Q, the photo data, WatchWhile and the ACTIVITY and CHANGED
' queries all come from ProwatchRESTDataManagerTests. Each call to Settings therefore also swaps
' in a fresh SQLite program database. Each test starts its own host on PORT plus an offset, syncs
' through a cExternalDataManager, and checks the database. Several asserts run after the host is
' stopped, since they read only local data.
Imports DataManagerBase
Imports Newtonsoft.Json.Linq
Imports ProwatchDTUStandIn
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports XPressEntry
Imports Xunit

' 006 talks SOAP (BasicHttp, binding "prowatchDTUHttpBinding" from this assembly's config) to the ProwatchDTU stand-in.
Public Class ProwatchDTUDataManagerTests

    ''' <summary>
    ''' The tests use 22100 through 22106. 22101 is only typed into the setup form, and no server
    ''' runs there.
    ''' </summary>
    Private Const PORT As Integer = 22100

    ' Two areas joined by one gate (logical device L1, reader H1: In to Plant, Out to Yard), a clearance code on it,
    ' two cardholders with a card each, a photo for each.
    Private Shared Function Seed() As String
        ' Both cardholders get the same photo blob, taken from the REST tests' PNG constant.
        Dim sPhoto = "{'BlobType':{'Description':'Badge Photo'},'BlobValue':'" & ProwatchRESTDataManagerTests.PNG & "'}"
        Return "{'Login':'pw','Password':'secret','Version':{'DtuServiceVersion':'2.1','ProWatchVersion':'5.0'},
            'Areas':[{'AreaID':'A1','Description':'Plant','LogDevs':[{'AreaID':'A1','InOut':0,'LogDev':{'LogDevID':'L1','Description':'Gate'}}]},
                     {'AreaID':'A2','Description':'Yard','LogDevs':[{'AreaID':'A2','InOut':1,'LogDev':{'LogDevID':'L1','Description':'Gate'}}]}],
            'LogDevices':[{'LogDevID':'L1','Description':'Gate','LogDevHardware':[{'HardwareType':8,'HardwareID':'H1','HardwareDesc':'Gate reader','DeviceTypeDesc':'Main Reader'}]}],
            'Companies':[{'CompanyID':'C1','Description':'Acme'}], 'BadgeTypes':[{'BadgeTypeID':'T1','Description':'Employee'}],
            'ClearCodes':[{'ClearCodeID':'G1','Description':'All doors','LogDevs':[{'ClearCodeID':'G1','LogDev':{'LogDevID':'L1'}}]}],
            'Badges':[" & Person("B1", "Ada", "Lovelace", "1001") & "," & Person("B2", "Alan", "Turing", "1002") & "],
            'Blobs':[{'BadgeID':'B1','Blobs':[" & sPhoto & "]},{'BadgeID':'B2','Blobs':[" & sPhoto & "]}],
            'Occupants':[{'BadgeID':'B1','LogDevID':'L1','EventTime':'2024-06-01T09:30:00','Area':{'AreaID':'A1'}}]}"
    End Function

    Private Shared Function Person(sID As String, sFirst As String, sLast As String, sCard As String) As String
        ' Every card carries clearance code G1, so both cardholders join the "All doors" group.
        ' CardType T1 gives the Employee badge type.
        Return "{'BadgeID':'" & sID & "','FirstName':'" & sFirst & "','LastName':'" & sLast & "','IssueDate':'2020-01-01','ExpireDate':'2099-01-01','Cards':[{'CardNumber':'" & sCard &
               "','BadgeID':'" & sID & "','CardStatus':0,'PINExempt':false,'IssueDate':'2020-01-01','ExpireDate':'2099-01-01','CardType':{'BadgeTypeID':'T1'},'ClearanceCodes':[{'ClearCode':{'ClearCodeID':'G1'},'BadgeID':'" & sID & "','CardNumber':'" & sCard & "'}]}]}"
    End Function

    Private Shared Function Settings(iPort As Integer) As Hashtable
        ' Calls NewSettings, which also creates and selects a new empty database.
        Return ProwatchRESTDataManagerTests.NewSettings(DATAMANAGER_TYPE.PROWATCH_DTU, iPort)
    End Function

    Private Shared Function Q(sSQL As String) As Object
        Return ProwatchRESTDataManagerTests.Q(sSQL)
    End Function

    Private Shared Function NewManager(ht As Hashtable) As cExternalDataManager
        ' The manager holds only this one settings table, so the guid passed to its calls is
        ' always ht("dm_guid").
        Return New cExternalDataManager(modDatabase.GlobalDb(), New List(Of Hashtable) From {ht}, Nothing, 0, 0)
    End Function

    <Fact>
    Public Sub SetupFormSavesTheServerSettings()
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.PROWATCH_DTU)), IDataManager)
        Dim ht = Settings(PORT)
        ' Set before the form opens, to check that saving the form keeps the mapping.
        ht("customFields") = New Hashtable From {{"Title", "notes"}}
        dm.SetSettings(ht, modDatabase.GlobalDb())
        ' The boxes are set by control name and then btnOK is clicked. txtUserName is saved under
        ' the "login" key.
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtServer", "127.0.0.1"}, {"txtServerPort", "22101"}, {"txtUserName", "dtu"}}, "btnOK"))
        Assert.Equal({"127.0.0.1", "22101", "dtu"}, {dm.GetSettings()("server_ip"), dm.GetSettings()("server_port"), dm.GetSettings()("login")})
        ' No server answers here, and the saved custom-field mapping still comes back.
        Assert.Equal("notes", CType(dm.GetSettings()("customFields"), Hashtable)("Title"))
    End Sub

    <Fact>
    Public Sub FullSyncBringsCardholdersBadgesPicturesGroupsAndReaders()
        Dim ht = Settings(PORT + 2)
        ht("pull_data_manager_occupancy") = True
        Dim host As New cProwatchDTUStandIn(Seed())
        host.Start(PORT + 2)
        Try
            Dim edm = NewManager(ht)
            Assert.True(edm.RunSyncNow(CType(ht("dm_guid"), Guid), SyncType.FullSync))
            ' Occupancy runs after the full sync, so the occupant's badge and area already exist
            ' locally.
            Assert.True(edm.RunSyncNow(CType(ht("dm_guid"), Guid), SyncType.OccupancySync))
            ' Limited to the cardholders already here (stored with the id prefix), a full sync keeps them all.
            ht("full_sync_only_existing") = True
            Assert.True(NewManager(ht).RunSyncNow(CType(ht("dm_guid"), Guid), SyncType.FullSync))
            Assert.Equal(2, CInt(Q("SELECT count(*) FROM users WHERE external_id LIKE 'PW_%' AND deleted_at IS NULL")))
            ' A server that fails the clearance-code list unlinks no reader from its group.
            host.Store.ClearCodes = Nothing
            Assert.False(edm.RunSyncNow(CType(ht("dm_guid"), Guid), SyncType.FullSync))
        Finally
            host.Stop()
        End Try
        ' These queries run after the host is stopped and read only the program database.
        Assert.Equal("Ada Lovelace,Alan Turing", Q("SELECT group_concat(first_name || ' ' || last_name) FROM (SELECT * FROM users WHERE external_id LIKE 'PW_%' ORDER BY last_name)"))
        ' Badge type T1 is stored under its description, Employee.
        Assert.Equal("1001 Employee,1002 Employee", Q("SELECT group_concat(n) FROM (SELECT b.badge_no || ' ' || t.name AS n FROM badges b JOIN users u ON u.id = b.user_id JOIN badge_types t ON t.id = b.badge_type_id ORDER BY b.badge_no)"))
        Assert.Equal(2, CInt(Q("SELECT count(*) FROM groups_users gu JOIN groups g ON g.id = gu.group_id WHERE g.name = 'All doors'")))
        Assert.Equal(2, CInt(Q("SELECT count(*) FROM users u JOIN pictures p ON p.id = u.picture_id WHERE p.picture_size > 0")))
        ' Readers are keyed by hardware id (H1) in external_data.
        Assert.Equal("Gate reader", Q("SELECT name FROM readers WHERE external_data = 'H1'"))
        Assert.Equal(1, CInt(Q("SELECT count(*) FROM groups_readers gr JOIN readers r ON r.id = gr.reader_id JOIN groups g ON g.id = gr.group_id WHERE r.external_data = 'H1' AND g.name = 'All doors'")))
        Assert.Equal("Ada Plant", Q("SELECT u.first_name || ' ' || z.name FROM user_occupancy o JOIN users u ON u.id = o.id JOIN zones z ON z.id = o.current_zone_id"))
        ' In this plug-in the door is keyed by hardware id H1, while in the REST plug-in it is
        ' keyed by logical device L1.
        Assert.Equal("Yard>Plant", Q("SELECT z1.name || '>' || z2.name FROM doors d JOIN zones z1 ON z1.id = d.zone_1_id JOIN zones z2 ON z2.id = d.zone_2_id WHERE d.external_data = 'H1'"))
    End Sub

    <Fact>
    Public Sub AddActivityIssuesTheReaderEvent()
        Dim ht = Settings(PORT + 3)
        Dim host As New cProwatchDTUStandIn(Seed())
        host.Start(PORT + 3)
        Try
            Dim edm = NewManager(ht)
            Assert.True(edm.RunSyncNow(CType(ht("dm_guid"), Guid), SyncType.FullSync))
            Dim sErr As String = ""
            ' Takes zone_2 (Plant) as the end zone, so the activity is an entry through the gate.
            Dim rDoor = modDatabase.GetDataRowsBySQL("SELECT * FROM doors WHERE external_data = 'H1'")(0)
            Dim ba As New BadgeActivityData With {.door_id = rDoor("id"), .zone_end_id = rDoor("zone_2_id"), .badge_no = "1001", .entry_granted = True, .timestamp = Date.UtcNow,
                .user_id = CInt(Q("SELECT id FROM users WHERE first_name = 'Ada'")), .badge_id = CInt(Q("SELECT id FROM badges WHERE badge_no = '1001'"))}
            Assert.Equal(ACTIVITY_RESULT.SUCCESS, edm.GetInternalDM(CType(ht("dm_guid"), Guid)).AddActivity(ba, Nothing, sErr))
        Finally
            host.Stop()
        End Try
        ' The host's store keeps the events after Stop, so they can be read outside the Try.
        Dim ev = Assert.Single(host.Store.Events)
        ' A granted activity with card 1001 at H1 reaches the server as a HOST_GRANT event.
        Assert.Equal("1001 H1 HOST_GRANT", ev.CardNumber & " " & ev.HardwareID & " " & ev.EventType.ToString())
    End Sub

    ' An event of a watched code pushed through PWEventService (beside the DTU service) is queued and becomes Ada's
    ' badge activity at the gate reader and its door; a badge changed in the server's store, pushed by its data-change
    ' service (/PWDataService on signalr_data_change_port), is queued and synced: its cardholder and badge land.
    <Fact>
    Public Sub AnEventAndADataChangePushedWhileWatchingLand()
        Dim ht = Settings(PORT + 5)
        ' The event service shares the main port (PORT + 5) and data changes use PORT + 6.
        ' event_types "1" matches the pushed EventCode 1.
        ht("signalr_events_port") = CStr(PORT + 5) : ht("event_types") = "1" : ht("sync_dm_activities") = True : ht("signalr_data_change_port") = CStr(PORT + 6)
        Dim host As New cProwatchDTUStandIn(Seed())
        ' Both listeners have to be up before WatchWhile starts watching.
        host.Start(PORT + 5, PORT + 6)
        Try
            Dim dm = ProwatchRESTDataManagerTests.WatchWhile(ht, Sub()
                                                                     host.LiveEvents.PushEvent(JObject.Parse("{'EventID':'E7','EventCode':1,'EventDate':'2026-03-01T09:30:00','HardwareID':'H1'," &
                                                                         "'Badge':{'BadgeID':'B2','FirstName':'Alan','LastName':'Turing'},'Card':{'CardNumber':'1002'}}"))
                                                                     ' Brings in a cardholder and card that are not in
                                                                     ' the seed, so the CHANGED query can only match
                                                                     ' after the change is synced.
                                                                     host.ChangeBadge(Person("0x4233", "Grace", "Hopper", "1003"))
                                                                 End Sub, "SELECT 1 WHERE (SELECT count(*) FROM software_event_queue) = 2")
            dm.ProcessSoftwareEvents() ' what 042's software-event timer runs
            ' The activity lands at reader "Gate reader", and its door carries external_data H1.
            Assert.Equal("1002 Turing Gate reader H1", Q(ProwatchRESTDataManagerTests.ACTIVITY))
            Assert.Equal("Hopper 1003", Q(ProwatchRESTDataManagerTests.CHANGED))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAServerThatIsDownOrRefusesTheLogin()
        Dim ht = Settings(PORT + 4)
        ' The manager is built before the host starts, because building it needs no server.
        Dim edm = NewManager(ht)
        Dim host As New cProwatchDTUStandIn(Seed())
        host.Start(PORT + 4)
        Dim sErr As String = ""
        Assert.True(edm.GetConnectedStatus(CType(ht("dm_guid"), Guid), sErr))
        ' Changing the store's password makes the saved "secret" fail the login.
        host.Store.Password = "changed"
        Assert.False(edm.GetConnectedStatus(CType(ht("dm_guid"), Guid), sErr))
        host.Stop()
        Assert.False(edm.GetConnectedStatus(CType(ht("dm_guid"), Guid), sErr))
    End Sub

End Class
