' Runs the ProwatchREST data manager plug-in against a local REST host seeded from a JObject, and
' shares its helpers with the DTU tests. NewSettings points the program at a new temporary SQLite
' file and returns plug-in settings that match the seed. NewManager wraps those settings in a
' cExternalDataManager, and Q reads the first cell of a query. WhenDialogShows and WatchWhile
' cover the two cases that need waiting: a modal setup form and pushed live data. Each test syncs,
' optionally pushes events or changes, and then asserts on database rows.
Imports System.IO
Imports DataManagerBase
Imports Newtonsoft.Json.Linq
Imports ProwatchREST
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Utilities
Imports XPressEntryServicesHost
Imports XPressEntry
Imports Xunit

Public Class ProwatchRESTDataManagerTests

    ''' <summary>
    ''' The tests use 21500 through 21511, one port or pair of ports per test, so hosts never
    ''' collide.
    ''' </summary>
    Private Const PORT As Integer = 21500
    ''' <summary>
    ''' Base64 photo data that the seeds use as BlobValue, here and in the DTU tests.
    ''' </summary>
    Friend Const PNG As String = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNk+M9QDwADhgGAWjR9awAAAABJRU5ErkJggg=="

    ' Two areas joined by one gate (reader H1), a clearance code on it, two cardholders with a card each.
    Friend Shared Function Seed() As JObject
        Return JObject.Parse("{'login':'pw','password':'secret','version':{'Version':'5.0'},
            'areas':[{'AreaID':'A1','Description':'Plant','LogDevs':[{'InOut':1,'LogDev':{'LogDevID':'L1','Description':'Gate'}}]},
                     {'AreaID':'A2','Description':'Yard','LogDevs':[{'InOut':2,'LogDev':{'LogDevID':'L1','Description':'Gate'}}]}],
            'logdevs':[{'LogDevID':'L1','Description':'Gate','LogDevHardware':[{'HardwareType':8,'HardwareID':'H1','HardwareDesc':'Gate reader'}]}],
            'Companies':[{'CompanyID':'C1','Description':'Acme'}], 'BadgeTypes':[{'BadgeTypeID':'T1','Description':'Employee'}], 'BadgeFields':[],
            'Timezones':[{'TimeZoneID':'Z1','Description':'Always','Schedules':[{'InUse':true,'TimeZoneID':'Z1','StartTime':'2000-01-01T00:00:00','StopTime':'2000-01-01T23:59:00','Monday':true}]}],
            'clearcodes':[{'ClearCodeID':'G1','Description':'All doors','LogDevs':[{'ClearCodeID':'G1','LogDev':{'LogDevID':'L1'},'TimeZone':{'TimeZoneID':'Z1'}}]}],
            'badges':[" & Person("B1", "Ada", "Lovelace", "1001") & "," & Person("B2", "Alan", "Turing", "1002") & "],
            'blobs':[{'BadgeID':'B1','Blobs':[{'BlobType':{'Description':'Badge Photo'},'BlobValue':'" & PNG & "'}]},{'BadgeID':'B2','Blobs':[{'BlobType':{'Description':'Badge Photo'},'BlobValue':'" & PNG & "'}]}]}")
    End Function

    Private Shared Function Person(sID As String, sFirst As String, sLast As String, sCard As String) As String
        ' Unlike the DTU version, the card has no CardType or PINExempt.
        Return "{'BadgeID':'" & sID & "','FirstName':'" & sFirst & "','LastName':'" & sLast & "','IssueDate':'2020-01-01','ExpireDate':'2099-01-01','Cards':[{'CardNumber':'" & sCard &
               "','BadgeID':'" & sID & "','CardStatus':0,'IssueDate':'2020-01-01','ExpireDate':'2099-01-01','ClearanceCodes':[{'ClearCode':{'ClearCodeID':'G1'},'BadgeID':'" & sID & "','CardNumber':'" & sCard & "'}]}]}"
    End Function

    ' The program's database and the plug-in's settings as the host keeps them.
    Friend Shared Function NewSettings(iType As DATAMANAGER_TYPE, iPort As Integer) As Hashtable
        ' A new GUID in "N" form makes a unique file name, so every call starts from an empty
        ' database.
        Dim sFile = Path.Combine(Path.GetTempPath(), "xpe_pw_" & Guid.NewGuid().ToString("N") & ".db3")
        modDatabase.SetGlobalConnString("Data Source=" & sFile, modDatabase.DB_TYPES.SQLITE)
        modXpressEntry.g_Settings = Nothing
        Dim sErr As String = ""
        ' Builds every program table in the new database. sErr explains any failure.
        Assert.True(modDatabaseXPE.CreateDatabaseTables(sErr, Nothing, False), sErr)
        ' With id_prefix "PW", the synced cardholders show up as external ids "PW_...", which the
        ' LIKE 'PW_%' queries rely on. Each call gets a new dm_guid.
        Return New Hashtable From {{"dm_guid", Guid.NewGuid()}, {"data_manager_type", CInt(iType)}, {"enable_data_manager", True}, {"id_prefix", "PW"},
            {"dm_watch_tables", False}, {"server_ip", "localhost"}, {"server_port", CStr(iPort)}, {"login", "pw"}, {"password", "secret"}, {"page_size", 50}, {"use_prowatch_doors", True}}
    End Function

    Friend Shared Function Q(sSQL As String) As Object
        ' Reads row 0, column 0, so callers only use it with queries that return a row.
        Return modDatabase.GetDataRowsBySQL(sSQL)(0)(0)
    End Function

    Private Shared Function NewManager(ht As Hashtable) As cExternalDataManager
        Return New cExternalDataManager(modDatabase.GlobalDb(), New List(Of Hashtable) From {ht}, Nothing, 0, 0)
    End Function

    ' Clicks a form's button once the plug-in's setup dialog is up.
    Friend Shared Sub WhenDialogShows(Of T As Form)(act As Action(Of T))
        ' This is a Windows Forms timer, so Tick runs on the UI thread's message loop. The modal
        ' loop of ShowSettingsForm keeps pumping it while the dialog is open.
        Dim tmr As New Timer With {.Interval = 200}
        AddHandler tmr.Tick, Sub()
                                 Dim f = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                                 ' Polls every 200 ms until a form of type T is open.
                                 If f Is Nothing Then Return
                                 ' The timer stops before act runs, so a later tick cannot act on
                                 ' the form a second time.
                                 tmr.Stop()
                                 act(f)
                             End Sub
        ' Started before the caller shows the dialog, because ShowSettingsForm blocks until the
        ' dialog closes.
        tmr.Start()
    End Sub

    <Fact>
    Public Sub SetupFormSavesTheServerSettings()
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.PROWATCH_REST)), IDataManager)
        dm.SetSettings(NewSettings(DATAMANAGER_TYPE.PROWATCH_REST, PORT), modDatabase.GlobalDb())
        WhenDialogShows(Of ProwatchRESTDataManagerPlugin.frmProwatchRESTDataManager)(Sub(f)
                                                                                       f.txtServer.Text = "127.0.0.1"
                                                                                       f.txtServerPort.Text = "21501"
                                                                                       f.btnOK.PerformClick()
                                                                                   End Sub)
        ' Returns only after the timer's click has closed the form.
        Assert.Equal(DialogResult.OK, dm.ShowSettingsForm())
        ' The login was not touched on the form, so it keeps "pw" from NewSettings.
        Assert.Equal({"127.0.0.1", "21501", "pw"}, {dm.GetSettings()("server_ip"), dm.GetSettings()("server_port"), dm.GetSettings()("login")})
    End Sub

    ' The settings are those the setup form saves (its page size among them).
    <Fact>
    Public Sub FullSyncBringsCardholdersBadgesPicturesGroupsAndReaders()
        Dim ht = NewSettings(DATAMANAGER_TYPE.PROWATCH_REST, PORT + 2)
        ' With page_size removed, whatever page size the sync uses comes from the form's save.
        ht.Remove("page_size")
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.PROWATCH_REST)), IDataManager)
        dm.SetSettings(ht, modDatabase.GlobalDb())
        WhenDialogShows(Of ProwatchRESTDataManagerPlugin.frmProwatchRESTDataManager)(Sub(f) f.btnOK.PerformClick())
        Assert.Equal(DialogResult.OK, dm.ShowSettingsForm())
        ' From here on the test syncs with the settings exactly as the plug-in saved them.
        ht = dm.GetSettings()
        Dim host As New cProwatchRESTHost(Seed())
        host.Start(PORT + 2)
        Try
            Assert.True(NewManager(ht).RunSyncNow(CType(ht("dm_guid"), Guid), SyncType.FullSync))
        Finally
            host.Stop()
        End Try
        Assert.Equal("Ada Lovelace,Alan Turing", Q("SELECT group_concat(first_name || ' ' || last_name) FROM (SELECT * FROM users WHERE external_id LIKE 'PW_%' ORDER BY last_name)"))
        Assert.Equal("1001,1002", Q("SELECT group_concat(badge_no) FROM (SELECT b.badge_no FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no)"))
        Assert.Equal(2, CInt(Q("SELECT count(*) FROM groups_users gu JOIN groups g ON g.id = gu.group_id WHERE g.name = 'All doors'")))
        ' The group-reader link takes its timezone from the clearance code's TimeZone Z1.
        Assert.Equal("All doors Gate reader Always", Q("SELECT g.name || ' ' || r.name || ' ' || t.name FROM groups_readers gr JOIN groups g ON g.id = gr.group_id JOIN readers r ON r.id = gr.reader_id JOIN timezones t ON t.id = gr.timezone_id"))
        ' The join demands that the picture and the user point at each other.
        Assert.Equal(2, CInt(Q("SELECT count(*) FROM users u JOIN pictures p ON p.id = u.picture_id AND p.user_id = u.id WHERE p.picture_size > 0")))
        Assert.Equal("Gate reader", Q("SELECT name FROM readers WHERE external_data = 'H1'"))
        ' In this plug-in the door is keyed by logical device L1. Its zone_2 is Plant, the area
        ' with InOut 1.
        Assert.Equal("Plant", Q("SELECT z.name FROM doors d JOIN zones z ON z.id = d.zone_2_id WHERE d.external_data = 'L1'"))
    End Sub

    ' A badge's custom field mapped to a user-defined field becomes its cardholder's value of that field; one mapped to a
    ' user's own field, and a badge property so mapped, become those fields.
    <Fact>
    Public Sub FullSyncStoresAMappedCustomFieldAsTheCardholdersUDF()
        Dim ht = NewSettings(DATAMANAGER_TYPE.PROWATCH_REST, PORT + 11)
        ' Creates UDF 3, which the mapping value "Department (UDF3)" names by its id.
        Assert.Equal(1, modDatabase.ExecuteNonQuery("INSERT INTO udfs (id, name) VALUES (3, 'Department')"))
        ' Keys are badge custom column names or badge properties (Email). Values are either a UDF
        ' or a user column.
        ht("customFields") = New Hashtable From {{"DEPT", "Department (UDF3)"}, {"PHONE", "telephone"}, {"Email", "email"}}
        Dim oSeed = Seed()
        ' Only the first badge (Ada) gets custom fields, so the query below expects a single row.
        oSeed("badges")(0)("CustomBadgeFields") = JArray.Parse("[{'ColumnName':'DEPT','TextValue':'Research'},{'ColumnName':'PHONE','TextValue':'555-0199'}]")
        oSeed("badges")(0)("Email") = "ada@example.org"
        Dim host As New cProwatchRESTHost(oSeed)
        host.Start(PORT + 11)
        Try
            Assert.True(NewManager(ht).RunSyncNow(CType(ht("dm_guid"), Guid), SyncType.FullSync))
        Finally
            host.Stop()
        End Try
        Assert.Equal("Lovelace Research 555-0199 ada@example.org", Q("SELECT group_concat(u.last_name || ' ' || uu.value || ' ' || u.telephone || ' ' || u.email) FROM users_udfs uu JOIN users u ON u.id = uu.user_id WHERE uu.udf_id = 3"))
    End Sub

    <Fact>
    Public Sub AddActivityPostsTheReaderEvent()
        Dim ht = NewSettings(DATAMANAGER_TYPE.PROWATCH_REST, PORT + 3)
        Dim host As New cProwatchRESTHost(Seed())
        host.Start(PORT + 3)
        Try
            Dim edm = NewManager(ht)
            Assert.True(edm.RunSyncNow(CType(ht("dm_guid"), Guid), SyncType.FullSync))
            Dim sErr As String = ""
            ' Looks up the door by L1, the key this plug-in uses.
            Dim rDoor = modDatabase.GetDataRowsBySQL("SELECT * FROM doors WHERE external_data = 'L1'")(0)
            Dim ba As New BadgeActivityData With {.door_id = rDoor("id"), .zone_end_id = rDoor("zone_2_id"), .badge_no = "1001", .entry_granted = True, .timestamp = Date.UtcNow,
                .user_id = CInt(Q("SELECT id FROM users WHERE first_name = 'Ada'")),
                .badge_id = CInt(Q("SELECT id FROM badges WHERE badge_no = '1001'"))}
            Assert.Equal(ACTIVITY_RESULT.SUCCESS, edm.GetInternalDM(CType(ht("dm_guid"), Guid)).AddActivity(ba, Nothing, sErr))
        Finally
            host.Stop()
        End Try
        ' The host keeps posted events in its store under "events". Single requires exactly one.
        Dim ev = Assert.Single(CType(host.Store("events"), JArray))
        Assert.Equal({"1001", "H1"}, {CStr(ev("CardNumber")), CStr(ev("HardwareID"))})
    End Sub

    ''' <summary>
    ''' Returns the first activity as badge, last name, reader and the door's external_data, which
    ''' is L1 here and H1 for DTU.
    ''' </summary>
    Friend Const ACTIVITY As String = "SELECT a.badge_no || ' ' || u.last_name || ' ' || r.name || ' ' || d.external_data FROM badge_activities a " &
                                      "JOIN users u ON u.id = a.user_id JOIN readers r ON r.id = a.reader_id JOIN doors d ON d.id = a.door_id"

    ' Syncs, and watches while pushEvent runs until sWaitSQL finds a row (30 s at most); the plug-in.
    Friend Shared Function WatchWhile(ht As Hashtable, pushEvent As Action, sWaitSQL As String) As cBaseDataManager
        Dim edm = NewManager(ht)
        Assert.True(edm.RunSyncNow(CType(ht("dm_guid"), Guid), SyncType.FullSync))
        ' The cast gives access to StartWatchingTables and ProcessSoftwareEvents.
        Dim dm = DirectCast(edm.GetInternalDM(CType(ht("dm_guid"), Guid)), cBaseDataManager)
        ' Watching starts before the push, so the listeners are up when the data arrives.
        dm.StartWatchingTables()
        pushEvent()
        Dim sw = Stopwatch.StartNew()
        ' Polls every 100 ms for up to 30 s. A timeout does not fail anything here, so the
        ' caller's assertions catch it.
        While modDatabase.GetDataRowsBySQL(sWaitSQL).Count = 0 AndAlso sw.ElapsedMilliseconds < 30000
            Threading.Thread.Sleep(100)
        End While
        ' Rows already queued stay in the database for the caller to process.
        dm.StopWatchingTables()
        Return dm
    End Function

    ' An event of a watched code pushed through PWEventService (on the stand-in's port) is queued in the program database
    ' (or the message queue with enable_msmq) and becomes Ada's badge activity at the gate reader and its door.
    <Fact>
    Public Sub AnEventPushedThroughTheEventServiceBecomesABadgeActivity()
        ' The same port is reused on each pass, which works because the Finally block stops the
        ' host first. Each pass also gets a new database and a unique queue name.
        For Each bMsmq In {False, True}
        Dim ht = NewSettings(DATAMANAGER_TYPE.PROWATCH_REST, PORT + 5)
        ' Data changes are turned off so that only the event is pushed. event_types "1" matches
        ' EventCode 1.
        ht("signalr_events_port") = CStr(PORT + 5) : ht("event_types") = "1" : ht("sync_dm_activities") = True : ht("enable_msmq") = bMsmq : ht("signalr_data_changes_enabled") = False : ht("msmq_name") = ".\Private$\" & Guid.NewGuid().ToString("N")
        Dim host As New cProwatchRESTHost(Seed())
        host.Start(PORT + 5)
        Try
            ' With MSMQ the wait is for the activity itself, since no ProcessSoftwareEvents call
            ' follows. Without it the wait is for the queued row.
            Dim dm = WatchWhile(ht, Sub() host.LiveEvents.PushEvent(JObject.Parse("{'EventID':'E9','EventCode':1,'EventDate':'2026-02-01T08:00:00','HardwareID':'H1'," &
                                                                        "'Badge':{'BadgeID':'B1','FirstName':'Ada','LastName':'Lovelace'},'Card':{'CardNumber':'1001'}}")), If(bMsmq, ACTIVITY, "SELECT id FROM software_event_queue"))
            If Not bMsmq Then dm.ProcessSoftwareEvents() ' what 042's software-event timer runs
            Assert.Equal("1001 Lovelace Gate reader L1", Q(ACTIVITY))
        Finally
            host.Stop()
        End Try
        Next
    End Sub

    ' An event that carries only its card (no badge) becomes the activity of the card's holder, with that badge.
    <Fact>
    Public Sub AnEventWithOnlyACardBecomesTheCardholdersBadgeActivity()
        Dim ht = NewSettings(DATAMANAGER_TYPE.PROWATCH_REST, PORT + 10)
        ht("signalr_events_port") = CStr(PORT + 10) : ht("event_types") = "1" : ht("sync_dm_activities") = True : ht("enable_msmq") = False : ht("signalr_data_changes_enabled") = False
        Dim host As New cProwatchRESTHost(Seed())
        host.Start(PORT + 10)
        Try
            ' The pushed event has no Badge object, only the card number.
            Dim dm = WatchWhile(ht, Sub() host.LiveEvents.PushEvent(JObject.Parse("{'EventID':'E9','EventCode':1,'EventDate':'2026-02-01T08:00:00','HardwareID':'H1','Card':{'CardNumber':'1001'}}")), "SELECT id FROM software_event_queue")
            dm.ProcessSoftwareEvents()
            Assert.Equal("1001 Lovelace Gate reader L1", Q(ACTIVITY))
            ' The activity's badge_id is resolved from the card number.
            Assert.Equal("1001", Q("SELECT b.badge_no FROM badge_activities a JOIN badges b ON b.id = a.badge_id"))
        Finally
            host.Stop()
        End Try
    End Sub

    ' A badge changed in the server's store is pushed by its data-change service (/PWDataService on signalr_data_change_port),
    ' queued in the program database and synced: its cardholder and badge land.
    <Fact>
    Public Sub ABadgeChangePushedThroughTheDataServiceIsSynced()
        Dim ht = NewSettings(DATAMANAGER_TYPE.PROWATCH_REST, PORT + 8)
        ' The event service is turned off, and data changes use a second port, PORT + 9.
        ht("signalr_data_change_port") = CStr(PORT + 9) : ht("signalr_events_enabled") = False : ht("sync_dm_activities") = True
        Dim host As New cProwatchRESTHost(Seed())
        host.Start(PORT + 8, PORT + 9)
        Try
            ' This host takes a JObject, while the DTU host takes the raw string.
            Dim dm = WatchWhile(ht, Sub() host.ChangeBadge(JObject.Parse(Person("0x4233", "Grace", "Hopper", "1003"))), "SELECT id FROM software_event_queue")
            dm.ProcessSoftwareEvents() ' what 042's software-event timer runs
            Assert.Equal("Hopper 1003", Q(CHANGED))
        Finally
            host.Stop()
        End Try
    End Sub

    Friend Const CHANGED As String = "SELECT u.last_name || ' ' || b.badge_no FROM users u JOIN badges b ON b.user_id = u.id WHERE u.first_name = 'Grace'"

    ' A partial sync asks once for the badges modified since the last sync, and brings only those.
    <Fact>
    Public Sub PartialSyncBringsTheBadgesModifiedSinceTheLastSync()
        Dim ht = NewSettings(DATAMANAGER_TYPE.PROWATCH_REST, PORT + 7)
        ' The last sync is one day back. Only Alan's badge (index 1) gets a LastModified, set one
        ' hour ago, so it is newer.
        ht("last_changed_sync") = Now.AddDays(-1)
        Dim oSeed = Seed()
        oSeed("badges")(1)("LastModified") = Now.AddHours(-1).ToString("s")
        Dim host As New cProwatchRESTHost(oSeed)
        host.Start(PORT + 7)
        ' No full sync ran first, so the empty database can receive only what the partial sync
        ' brings. The host is stopped before the asserts.
        Dim bSynced = NewManager(ht).RunSyncNow(CType(ht("dm_guid"), Guid), SyncType.PartialDataSync)
        host.Stop()
        Assert.True(bSynced)
        ' Only Alan lands. Ada, whose badge has no LastModified, is not brought.
        Assert.Equal("Alan Turing", Q("SELECT group_concat(first_name || ' ' || last_name) FROM users WHERE external_id LIKE 'PW_%'"))
    End Sub

    <Fact>
    Public Sub GetStatusReportsAServerThatIsDown()
        Dim ht = NewSettings(DATAMANAGER_TYPE.PROWATCH_REST, PORT + 4)
        Dim edm = NewManager(ht)
        Dim host As New cProwatchRESTHost(Seed())
        host.Start(PORT + 4)
        Dim sErr As String = ""
        Assert.True(edm.GetConnectedStatus(CType(ht("dm_guid"), Guid), sErr))
        host.Stop()
        ' After Stop nothing answers on the port, so the status turns False.
        Assert.False(edm.GetConnectedStatus(CType(ht("dm_guid"), Guid), sErr))
    End Sub

End Class
