Imports System.IO
Imports System.Xml.Linq
Imports System.Xml.Serialization
Imports AeosDataManagerPlugin
Imports AeosStandIn
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Utilities.modGeneral
Imports XPressEntryServicesHost
Imports Xunit

' 017 AeosDataManager against stubs/Aeos: the SOAP service over HTTPS (the stand-in's self-signed certificate, made out
' to localhost, is trusted here as a site would trust its server's: so the check passes whatever certificate callback
' another plug-in in the process has set) and the TCP event socket the socket interface pushes to.
Public Class AeosDataManagerTests
    Implements IDisposable

    Private Const PORT As Integer = 22700

    Public Sub New()
        TrustStandInCert()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        UntrustStandInCert()
    End Sub

    Private Shared Function NewHost(iPort As Integer) As cAeosStandIn
        Dim host As New cAeosStandIn(XElement.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AeosSeed.xml")))
        host.Start(iPort)
        Return host
    End Function

    Private Shared Function Settings(iPort As Integer) As Hashtable
        Return New Hashtable From {{"server_ip", "localhost"}, {"server_port", iPort}, {"login", "admin"}, {"password", "aeos-pw"}, {"events_port", iPort + 50}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.AEOS)), IDataManager)
        Dim guid As Guid
        StartDataManager(DATAMANAGER_TYPE.AEOS, New Hashtable, guid)
        dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"server_ip", "old.example"}}, modDatabase.GlobalDb())
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtServer", "localhost"}, {"txtServerPort", CStr(PORT)}, {"txtUserName", "op"}, {"txtPassword", "pw-9"}, {"txtEventsPort", "8036"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        Assert.Equal("localhost", ht("server_ip"))
        Assert.Equal(PORT, CInt(ht("server_port")))
        Assert.Equal("op pw-9 8036", ht("login") & " " & ht("password") & " " & ht("events_port"))
    End Sub

    ' With an id prefix, as a second data manager has: the links and a pulled event (its carrier, badge and reader) find
    ' the stored rows by the prefixed ids.
    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndReadersIntoTheProgramDatabase()
        Dim host = NewHost(PORT + 1)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 1)
            ht("id_prefix") = "AE" : ht("sync_dm_activities") = True : ht("process_profile_update_events") = True
            ' Ada holds Alan's entrance group and rule as well.
            host.Store.Descendants(cAeosStandIn.NS + "AuthorisationOnline").First().Add(XElement.Parse("<EntranceGroupAuthorisation xmlns=""http://www.nedap.com/aeosws/schema""><Enabled>true</Enabled><Id>73</Id><EntranceGroupId>51</EntranceGroupId><RuleId>2</RuleId></EntranceGroupAuthorisation>"))
            Dim edm = StartDataManager(DATAMANAGER_TYPE.AEOS, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal({"Ada Lovelace", "Alan Turing"}, Rows("SELECT first_name || ' ' || last_name AS n FROM users WHERE external_id IS NOT NULL AND deleted_at IS NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("n"))))
            Dim dtBadges = Rows("SELECT b.badge_no, u.last_name, b.invalid FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no")
            Assert.Equal("1001 Lovelace ;1002 Turing BLOCKED", String.Join(";", dtBadges.Rows.Cast(Of DataRow)().Select(Function(r) r("badge_no") & " " & r("last_name") & " " & r("invalid").ToString())))
            Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.id = p.user_id WHERE u.last_name = 'Lovelace'").Rows.Count)
            Assert.Equal(2, Rows("SELECT id FROM readers WHERE deleted_at IS NULL AND external_id IS NOT NULL").Rows.Count)
            Assert.Equal("Front", Rows("SELECT name FROM doors WHERE external_entry_reader_id > 0 AND external_exit_reader_id <> external_entry_reader_id").Rows(0)(0))
            Assert.Equal({"Main doors", "Staff"}, Rows("SELECT name FROM groups WHERE external_id IS NOT NULL AND deleted_at IS NULL ORDER BY name").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))))
            Assert.Equal({"Lovelace Main doors", "Lovelace Staff", "Turing Main doors"}, Rows("SELECT u.last_name || ' ' || g.name FROM groups_users gu JOIN users u ON u.id = gu.user_id JOIN groups g ON g.id = gu.group_id ORDER BY 1").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))))
            ' A profile update event for Ada keeps her links with their groups.
            Dim sErr = ""
            Assert.True(DirectCast(edm.GetInternalDM(guid), AeosDataManager).ProcessSoftwareEvent("Event:GE|1|2|3|Front in|1416|20260105|101200|system|Update|Lovelace, Ada|Profile|", LISTS.SOFTWARE_EVENTS, Nothing, False, sErr))
            Assert.Equal({"Lovelace Main doors", "Lovelace Staff", "Turing Main doors"}, Rows("SELECT u.last_name || ' ' || g.name FROM groups_users gu JOIN users u ON u.id = gu.user_id JOIN groups g ON g.id = gu.group_id ORDER BY 1").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))))
            Assert.Equal({"Main doors Front in", "Main doors Front out", "Staff Front in Office hours", "Staff Front out Office hours"}, Rows("SELECT g.name || ' ' || r.name || COALESCE(' ' || t.name, '') FROM groups_readers gr JOIN groups g ON g.id = gr.group_id " &
                "JOIN readers r ON r.id = gr.reader_id LEFT JOIN timezones t ON t.id = gr.timezone_id ORDER BY 1").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))))
            ' The activity pull asks for the events from the last hours on: the seed's older event stays out.
            host.Store.Elements().First(Function(a) a.@request = "EventSearchInfo").Add(XElement.Parse("<Event xmlns=""http://www.nedap.com/aeosws/schema""><Id>801</Id><DateTime>" & Date.UtcNow.ToString("s") &
                                          "</DateTime><EventTypeId>5</EventTypeId><AccesspointId>31</AccesspointId><CarrierId>101</CarrierId><IdentifierId>301</IdentifierId></Event>"))
            Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
            Assert.Equal("AE_801 Lovelace 1001 Front in Front 1", Assert.Single(Rows("SELECT a.external_id || ' ' || u.last_name || ' ' || b.badge_no || ' ' || r.name || ' ' || d.name || ' ' || a.entry_granted FROM badge_activities a " &
                                                         "JOIN users u ON u.id = a.user_id JOIN badges b ON b.id = a.badge_id JOIN readers r ON r.id = a.reader_id JOIN doors d ON d.id = a.door_id").Rows.Cast(Of DataRow)())(0))
            ' A zone search that gets no answer fails the sync and leaves the stored zones in place.
            host.Store.Elements().First(Function(a) a.@request = "EntranceZoneSearchInfo").Remove()
            Assert.False(edm.RunSyncNow(guid, SyncType.PartialDataSync))
            Assert.Equal(2, Rows("SELECT id FROM zones WHERE external_id IS NOT NULL AND deleted_at IS NULL").Rows.Count)
        Finally
            host.Stop()
        End Try
    End Sub

    ' Occupancy asks, zone by zone, who is present there now; with an id prefix as without.
    <Fact>
    Public Sub OccupancyPutsEachCarrierInTheZoneTheServerReports()
        Dim host = NewHost(PORT + 5)
        Try
            For Each sPrefix In {"", "AE"}
                Dim guid As Guid
                Dim ht = Settings(PORT + 5)
                ht("pull_data_manager_occupancy") = True : ht("id_prefix") = sPrefix
                Dim edm = StartDataManager(DATAMANAGER_TYPE.AEOS, ht, guid)
                Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
                Assert.True(edm.RunSyncNow(guid, SyncType.OccupancySync))
                Assert.Equal({"Lovelace Office", "Turing Outside"}, Rows("SELECT u.last_name || ' ' || z.name FROM user_occupancy o JOIN users u ON u.id = o.id JOIN zones z ON z.id = o.current_zone_id ORDER BY 1").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))))
            Next
        Finally
            host.Stop()
        End Try
    End Sub

    ' A visitor's profile update, as the event socket hands it on: with the visitor filter the visitor is looked up by
    ' name among those modified within the minutes after the event, and that one is stored.
    <Fact>
    Public Sub VisitorProfileEventBringsTheVisitorModifiedInItsWindow()
        Dim host = NewHost(PORT + 6)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 6)
            ht("process_profile_update_events") = True : ht("enable_user_event_filter") = True : ht("user_event_filter") = "Visitor" : ht("modification_date_filter_mins") = 10
            Dim edm = StartDataManager(DATAMANAGER_TYPE.AEOS, ht, guid)
            Dim sErr = ""
            Assert.True(DirectCast(edm.GetInternalDM(guid), AeosDataManager).ProcessSoftwareEvent("Event:GE|1|2|3|Front in|1416|20260105|101200|system|Update|Hopper, Grace|Profile|", LISTS.SOFTWARE_EVENTS, Nothing, False, sErr))
            Assert.Equal("501 Grace Hopper", CStr(Assert.Single(Rows("SELECT external_id || ' ' || first_name || ' ' || last_name FROM users WHERE external_id IS NOT NULL").Rows.Cast(Of DataRow)())(0)))
            ' Two new visitors of one name in the window, each with a template: each link is stored with its own visitor.
            For Each sId In {"503", "504"}
                host.Store.Elements().First(Function(a) a.@request = "VisitorSearchInfo").Add(XElement.Parse("<Visitor xmlns=""http://www.nedap.com/aeosws/schema""><VisitorInfo><Id>" & sId & "</Id><LastName>Byron</LastName><FirstName>Ada</FirstName>" &
                    "<CarrierType>Visitor</CarrierType><ArrivalDateTime>2026-01-05T10:00:00</ArrivalDateTime><LeaveDateTime>2026-01-05T18:00:00</LeaveDateTime><ModificationDate>2026-01-05T10:17:00</ModificationDate></VisitorInfo></Visitor>"))
                host.Store.Elements().First(Function(a) a.@request = "CarrierIdProfile").Add(XElement.Parse("<ProfileResult xmlns=""http://www.nedap.com/aeosws/schema""><CarrierId>" & sId & "</CarrierId><AuthorisationOnline>" &
                    "<TemplateAuthorisation><Enabled>true</Enabled><Id>7" & sId & "</Id><TemplateId>61</TemplateId><RuleId>1</RuleId></TemplateAuthorisation></AuthorisationOnline></ProfileResult>"))
            Next
            Assert.True(DirectCast(edm.GetInternalDM(guid), AeosDataManager).ProcessSoftwareEvent("Event:GE|1|2|3|Front in|1416|20260105|101200|system|Update|Byron, Ada|Profile|", LISTS.SOFTWARE_EVENTS, Nothing, False, sErr))
            Assert.Equal({"503 T61_1_503", "504 T61_1_504"}, Rows("SELECT u.external_id || ' ' || gu.external_id FROM groups_users gu JOIN users u ON u.id = gu.user_id ORDER BY 1").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))))
        Finally
            host.Stop()
        End Try
    End Sub

    ' After a full sync, sets under sKey the interface that mk makes for the row of badge 1001 (id, badge_type_id) and the
    ' Front door (door_id, zone_2_id), runs sBeforeSQL if given, and adds that badge's entry through the door.
    Private Shared Function AddEntryThrough(ht As Hashtable, sKey As String, mk As Func(Of DataRow, Object), Optional sBeforeSQL As String = Nothing) As ACTIVITY_RESULT
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.AEOS, ht, guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        Dim r = Rows("SELECT b.id, b.badge_type_id, d.id AS door_id, d.zone_2_id FROM badges b, doors d WHERE b.badge_no = '1001' AND d.external_id IS NOT NULL").Rows(0)
        Dim oModel = mk(r)
        Using sw As New StringWriter
            Call New XmlSerializer(oModel.GetType()).Serialize(sw, oModel)
            ht(sKey) = sw.ToString() & vbBack
        End Using
        Dim dm = edm.GetInternalDM(guid)
        dm.SetSettings(ht, modDatabase.GlobalDb())
        Dim act As New BadgeActivityData With {.badge_id = CInt(r("id")), .badge_no = "1001", .door_id = CInt(r("door_id")), .zone_end_id = NullToInteger(r("zone_2_id"), -1), .entry_granted = True, .timestamp = Date.UtcNow}
        Dim sErr = ""
        If sBeforeSQL IsNot Nothing Then modDatabase.ExecuteNonQuery(sBeforeSQL, sErr)
        AddEntryThrough = dm.AddActivity(act, Nothing, sErr)
        ht("sync_xpe_activities") = False
        dm.SetSettings(ht, modDatabase.GlobalDb())
    End Function

    <Fact>
    Public Sub AddActivityReachesTheStandInThroughTheSocketInterface()
        Dim host = NewHost(PORT + 2)
        host.StartEvents(PORT + 3)
        Try
            Dim ht = Settings(PORT + 2)
            ht("sync_xpe_activities") = True
            Assert.Equal(ACTIVITY_RESULT.RESULT_SUCCESS, AddEntryThrough(ht, "socket_interface_settings", Function(r) New SocketInterfaceModel("localhost", "AEPU1", CStr(PORT + 3), "admin", "aeos-pw", "C", CStr(r("badge_type_id")))))
            Dim sEvent = host.lstCreatedEvents.Single()
            Assert.StartsWith("AEOS|210|AEPU1:Front|1015|", sEvent)
            Assert.Contains("|C1001|", sEvent)
            ' Two socket interfaces, the server refusing one's login: the settings report it, whichever is tried first.
            Dim guid As Guid
            Dim dm = StartDataManager(DATAMANAGER_TYPE.AEOS, Settings(PORT + 2), guid).GetInternalDM(guid)
            Dim lstLog As New List(Of String)
            AddHandler DirectCast(dm, cBaseDataManager).LoggedEvent, Sub(g, sMsg, l) lstLog.Add(sMsg)
            For Each sRefused In {"A", "B"}
                ht("socket_interface_settings") = ""
                For Each sType In {"A", "B"}
                    Using sw As New StringWriter
                        Call New XmlSerializer(GetType(SocketInterfaceModel)).Serialize(sw, New SocketInterfaceModel("localhost", "AEPU1", CStr(PORT + 3), "admin", If(sType = sRefused, "other", "aeos-pw"), "C", sType))
                        ht("socket_interface_settings") &= sw.ToString() & vbBack
                    End Using
                Next
                lstLog.Clear()
                ht("sync_xpe_activities") = True
                dm.SetSettings(ht, modDatabase.GlobalDb())
                Assert.Contains("Error Logging into InterfaceServer", lstLog)
            Next
            ht("sync_xpe_activities") = False
            dm.SetSettings(ht, modDatabase.GlobalDb())
        Finally
            host.StopEvents()
            host.Stop()
        End Try
    End Sub

    ' A door query that fails (here its table is gone) is a database failure, which the activity push retries later.
    <Fact>
    Public Sub AddActivityThroughTheSocketInterfaceLeavesAFailedDoorQueryToTheRetry()
        Dim host = NewHost(PORT + 10)
        host.StartEvents(PORT + 11)
        Try
            Dim ht = Settings(PORT + 10)
            ht("sync_xpe_activities") = True
            Assert.Equal(ACTIVITY_RESULT.RESULT_DBFAILURE, AddEntryThrough(ht, "socket_interface_settings", Function(r) New SocketInterfaceModel("localhost", "AEPU1", CStr(PORT + 11), "admin", "aeos-pw", "C", CStr(r("badge_type_id"))),
                "ALTER TABLE doors RENAME TO doors_gone"))
            Assert.Empty(host.lstCreatedEvents)
        Finally
            host.StopEvents()
            host.Stop()
        End Try
    End Sub

    ' The watch logs in on the event socket and subscribes: an access event the server sends there is queued, and becomes
    ' the carrier's badge activity at its reader and door, into the door's zone.
    <Fact>
    Public Sub WatchStoresTheAccessEventsSentOnTheEventSocket()
        Dim host = NewHost(PORT + 7)
        host.StartEvents(PORT + 57)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 7)
            ht("sync_dm_activities") = True
            Dim edm = StartDataManager(DATAMANAGER_TYPE.AEOS, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' The door leads from Outside into the Office, as set on the doors screen.
            Assert.Equal(1, modDatabase.ExecuteNonQuery("UPDATE doors SET zone_1_id = (SELECT id FROM zones WHERE name = 'Outside'), zone_2_id = (SELECT id FROM zones WHERE name = 'Office') WHERE name = 'Front'", ""))
            Assert.True(edm.Start(""))
            For i = 1 To 150
                If host.lstSubscribers.Count > 0 Then Exit For
                Threading.Thread.Sleep(200)
            Next
            host.AddEvent("Event:GE|7|1|0|AEPU1:Front in|1015|20260105|101200|Card 0001001|Lovelace, Ada||1|101|")
            Assert.Equal("1", Bosch5DataManagerTests.WaitFor("SELECT count(*) FROM software_event_queue", "1"))
            Dim dm = DirectCast(edm.GetInternalDM(guid), AeosDataManager)
            dm.StopWatchingTables()
            dm.ProcessSoftwareEvents() ' what 042's software-event timer runs
            Assert.Equal("Lovelace 1001 Front in Front Office", CStr(Assert.Single(Rows("SELECT u.last_name || ' ' || b.badge_no || ' ' || r.name || ' ' || d.name || ' ' || z.name FROM badge_activities a " &
                "JOIN users u ON u.id = a.user_id JOIN badges b ON b.id = a.badge_id JOIN readers r ON r.id = a.reader_id JOIN doors d ON d.id = a.door_id JOIN zones z ON z.id = a.zone_end_id").Rows.Cast(Of DataRow)())(0)))
        Finally
            host.StopEvents()
            host.Stop()
        End Try
    End Sub

    ' With IP badges on, an activity goes as a badge frame to the IP badge reader mapped to its door, direction and badge
    ' type, with the mapping's prefix and zero padding.
    <Fact>
    Public Sub AddActivitySendsTheBadgeToTheIPBadgeReaderOfItsDoor()
        Dim host = NewHost(PORT + 8)
        host.StartIPBadgeReader(PORT + 9, True)
        Try
            Dim ht = Settings(PORT + 8)
            ht("use_ip_badge") = True
            Assert.Equal(ACTIVITY_RESULT.RESULT_SUCCESS, AddEntryThrough(ht, "ip_badge_settings", Function(r) New IPBadgeInterfaceModel("ENTRY", CStr(r("door_id")), True, "localhost", CStr(PORT + 9), CStr(r("badge_type_id")), "C", 6)))
            For i = 1 To 50
                If host.lstIPBadges.Count > 0 Then Exit For
                Threading.Thread.Sleep(200)
            Next
            Assert.Equal("C001001", Assert.Single(host.lstIPBadges))
        Finally
            host.StopEvents()
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDownOrRefusesTheLogin()
        Dim host = NewHost(PORT + 4)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.AEOS, Settings(PORT + 4), guid)
            Assert.True(edm.GetConnectedStatus(guid, ""))
            host.Store.@password = "other"
            Assert.False(edm.GetConnectedStatus(guid, ""))
        Finally
            host.Stop()
        End Try
        Dim g2 As Guid
        Assert.False(StartDataManager(DATAMANAGER_TYPE.AEOS, Settings(PORT + 5), g2).GetConnectedStatus(g2, ""))
    End Sub

End Class
