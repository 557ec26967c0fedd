' Runs the ZKTECO data manager against a cZkTecoStandIn host, which serves a REST port and a push
' port fifty above it and, when asked, creates a PostgreSQL database holding the door tables. Each
' test starts a host with StartStandIn, points Settings at its ports and database name, starts the
' manager, and stops the host in Finally. Full sync must combine persons, levels and readers from
' the host with the door found only in the database. Added activities are checked in the host's
' RtLogs, and the activity pull reads its transactions collection.
Imports DataManagerBase
Imports Newtonsoft.Json.Linq
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit
Imports ZkTecoStandIn

' Needs the local PostgreSQL with role standin/standin (CREATEDB), as .ci/run sets up.
Public Class ZkTecoDataManagerTests

    ''' <summary>
    ''' The tests use PORT through PORT+5 as REST ports and 50 above each as push ports, so
    ''' 22620–22625 and 22670–22675 never overlap.
    ''' </summary>
    Private Const PORT As Integer = 22620
    Private Const PG As String = "Host=localhost;Port=5432;Username=standin;Password=standin"

    ' Access level Staff (L1) on door Front (D1, device DEV1) with reader R1; Ada (pin 101, card 1001, photo, Staff) and
    ' Alan (pin 102, card 1002).
    Private Shared Function StartStandIn(iPort As Integer, Optional bDatabase As Boolean = True) As cZkTecoStandIn
        ' Person p1 holds level L1 and p2 holds none. Reader R1 sits on door D1, which exists only
        ' in the database rows below.
        Dim host As New cZkTecoStandIn("tok", JObject.Parse("{""persons"":[
            {""id"":""p1"",""pin"":""101"",""name"":""Ada"",""lastName"":""Lovelace"",""email"":""ada@example.org"",""cardNo"":""1001"",""accStartTime"":""2024-01-01 00:00:00"",""accEndTime"":""2099-01-01 00:00:00"",""accLevelIds"":""L1"",""authAreaId"":""A1"",""personPhoto"":""" & Convert.ToBase64String(Jpeg()) & """},
            {""id"":""p2"",""pin"":""102"",""name"":""Alan"",""lastName"":""Turing"",""cardNo"":""1002"",""accLevelIds"":"""",""authAreaId"":""A1""}],
            ""levels"":[{""id"":""L1"",""name"":""Staff""}],""readers"":[{""id"":""R1"",""name"":""Front-1"",""readerNo"":1,""doorId"":""D1""}],""areas"":[{""id"":""A1"",""name"":""HQ""}]}"))
        ' Row D1 of acc_door names the door Front on device DEV1, and acc_level_door row LD1 puts
        ' it in level L1. Tests that pass bDatabase False get no database, and their Settings keep
        ' dbname empty.
        If bDatabase Then host.CreateDatabase(PG, "INSERT INTO acc_door VALUES ('D1', '1', 1, 'Front', 'DEV1'); INSERT INTO acc_level_door VALUES ('LD1', 'L1', 'D1');")
        host.Start(iPort, iPort + 50)
        Return host
    End Function

    Private Shared Function Settings(iPort As Integer, Optional sDbName As String = "") As Hashtable
        ' deviceNo DEV1 matches the device in the acc_door row, and access_token tok matches the
        ' token the host was built with. dbname takes the name the host reports through Database.
        Return New Hashtable From {{"hostURL", "localhost"}, {"restAPIPort", CStr(iPort)}, {"pushAPIPort", CStr(iPort + 50)}, {"deviceNo", "DEV1"}, {"username", "op"}, {"password", "pw"},
            {"access_token", "tok"}, {"timezoneinfo", "UTC"}, {"enabledbconnection", True}, {"dbserver", "localhost"}, {"dbport", "5432"}, {"dbuser", "standin"},
            {"dbpassword", "standin"}, {"dbname", sDbName}, {"get_photos", True}, {"rest_timeout", 5}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim host = StartStandIn(PORT, False)
        Try
            Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.ZKTECO)), IDataManager)
            Dim guid As Guid
            ' StartDataManager only registers a manager here; the form runs on the separately
            ' created instance after SetSettings.
            StartDataManager(DATAMANAGER_TYPE.ZKTECO, Settings(PORT), guid)
            dm.SetSettings(Settings(PORT), modDatabase.GlobalDb())
            Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtDeviceSerialNo", "DEV9"}, {"txtRestAPIPort", "8098"}, {"cboTimezoneInfo", "UTC"}}, "btnOK"))
            Dim ht = dm.GetSettings()
            ' hostURL and timezoneinfo keep their values, while deviceNo and restAPIPort take the
            ' typed ones.
            Assert.Equal("DEV9 8098 localhost UTC", ht("deviceNo") & " " & ht("restAPIPort") & " " & ht("hostURL") & " " & ht("timezoneinfo"))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsDoorsAndReadersIntoTheProgramDatabase()
        Dim host = StartStandIn(PORT + 1)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.ZKTECO, Settings(PORT + 1, host.Database), guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' employee_no comes from pin, so 101 and 102 follow the names.
            Assert.Equal({"Ada Lovelace 101", "Alan Turing 102"}, Rows("SELECT first_name || ' ' || last_name || ' ' || employee_no AS n FROM users WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("n"))))
            Assert.Equal("1001 p1;1002 p2", String.Join(";", Rows("SELECT b.badge_no, u.external_id FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no").Rows.Cast(Of DataRow)().Select(Function(r) r("badge_no") & " " & r("external_id"))))
            ' The picture must hold bytes from p1's personPhoto and be linked through
            ' users.picture_id.
            Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.picture_id = p.id WHERE u.external_id = 'p1' AND length(p.picture) > 0").Rows.Count)
            Assert.Equal("Front", Rows("SELECT name FROM doors WHERE external_id = 'D1'").Rows(0)(0))
            Assert.Equal(1, Rows("SELECT gu.id FROM groups_users gu JOIN users u ON u.id = gu.user_id JOIN groups g ON g.id = gu.group_id WHERE u.external_id = 'p1' AND g.name = 'Staff'").Rows.Count)
            ' Level L1 holds door D1 through acc_level_door, and reader R1 sits on D1, so group L1
            ' gets reader Front-1.
            Assert.Equal("Front-1", Rows("SELECT r.name FROM groups_readers gr JOIN readers r ON r.id = gr.reader_id JOIN groups g ON g.id = gr.group_id WHERE g.external_id = 'L1'").Rows(0)(0))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AddActivityRegistersTheDeviceAndReachesTheStandIn()
        Dim host = StartStandIn(PORT + 2)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.ZKTECO, Settings(PORT + 2, host.Database), guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim db = modDatabase.GlobalDb()
            ' Door D1's zone_2_id of 7 matches the activity's zone_end_id below.
            db.ExecuteNonQuery("UPDATE doors SET zone_2_id = 7 WHERE external_id = 'D1'")
            Dim r = Rows("SELECT u.id AS user_id, b.id AS badge_id, d.id AS door_id FROM users u JOIN badges b ON b.user_id = u.id, doors d WHERE u.external_id = 'p1' AND d.external_id = 'D1'").Rows(0)
            Dim sErr As String = ""
            Assert.Equal(CInt(ACTIVITY_RESULT.SUCCESS), CInt(edm.GetInternalDM(guid).AddActivity(New BadgeActivityData With {.id = 77, .user_id = r("user_id"), .badge_id = r("badge_id"), .badge_no = "1001",
                .door_id = r("door_id"), .zone_end_id = 7, .entry_granted = True, .timestamp = New Date(2024, 5, 1, 10, 0, 0, DateTimeKind.Utc)}, Nothing, sErr)))
            Dim sLog = String.Join(vbTab, host.RtLogs)
            ' The log line must carry the given UTC time unchanged, pin 101 of the badge's owner,
            ' card number 1001 written in hexadecimal as 3E9, and eventaddr 1. The activity's id
            ' 77 appears as index=77.
            Assert.Contains("time=2024-05-01 10:00:00" & vbTab & "pin=101" & vbTab & "cardno=3E9" & vbTab & "eventaddr=1", sLog)
            Assert.Contains("index=77", sLog)
            ' The heartbeat the plug-in's timer runs pings as the registered device.
            Assert.True(DirectCast(edm.GetInternalDM(guid), ZkTecoDataManagerPlugin.ZkTecoDataManager).GetHeartBeat())
            Assert.Equal({"DEV1"}, host.Pings)
        Finally
            host.Stop()
        End Try
    End Sub

    ' The activity pull reads the server's transactions of the last hours: Ada's card at reader Front-1 becomes her
    ' badge activity through the Front door; a repeated pull adds nothing.
    <Fact>
    Public Sub ActivityPullStoresTheServersTransactionsOnce()
        Dim host = StartStandIn(PORT + 4)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 4, host.Database)
            ht("sync_dm_activities") = True
            Dim edm = StartDataManager(DATAMANAGER_TYPE.ZKTECO, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' The transaction is dated five minutes back so it falls inside the pulled window of
            ' recent hours. Reader Front-1 and card 1001 lead to door Front and p1's badge.
            host.Store("transactions") = JArray.Parse("[{'id': 'T5', 'cardNo': '1001', 'name': 'Ada', 'lastName': 'Lovelace', 'readerName': 'Front-1', 'eventNumber': 0, 'eventName': 'Normal Verify Open', " &
                                                      "'eventTime': '" & Date.UtcNow.AddMinutes(-5).ToString("yyyy-MM-dd HH:mm:ss") & "'}]")
            Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
            ' The second pull sees the same transaction T5, and Assert.Single shows it was not
            ' stored again.
            Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
            Dim sql = "SELECT u.external_id || ' ' || b.badge_no || ' ' || d.name FROM badge_activities a JOIN users u ON u.id = a.user_id JOIN badges b ON b.id = a.badge_id JOIN doors d ON d.id = a.door_id"
            Assert.Equal("p1 1001 Front", CStr(Assert.Single(Rows(sql).Rows.Cast(Of DataRow)())(0)))
        Finally
            host.Stop()
        End Try
    End Sub

    ' A server in another time zone gives its local event time: the activity is stored at its UTC time, and once.
    <Fact>
    Public Sub ActivityPullInAnotherTimeZoneStoresTheUtcTimeOnce()
        Dim host = StartStandIn(PORT + 5)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 5, host.Database)
            ' Asia/Tokyo is UTC+9 all year, so the server's local string is dt plus nine hours.
            ' For dt 10:00 UTC the host sends 19:00, and the stored timestamp must read 10:00
            ' again.
            ht("sync_dm_activities") = True : ht("timezoneinfo") = "Asia/Tokyo"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.ZKTECO, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim dt = Date.UtcNow.AddMinutes(-5)
            host.Store("transactions") = JArray.Parse("[{'id': 'T6', 'cardNo': '1001', 'name': 'Ada', 'lastName': 'Lovelace', 'readerName': 'Front-1', 'eventNumber': 0, 'eventName': 'Normal Verify Open', " &
                                                      "'eventTime': '" & dt.AddHours(9).ToString("yyyy-MM-dd HH:mm:ss") & "'}]")
            Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
            Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
            ' Both sides are compared at whole seconds, since the event string carries no
            ' fractions.
            Assert.Equal(dt.ToString("yyyy-MM-dd HH:mm:ss"), CDate(Assert.Single(Rows("SELECT timestamp FROM badge_activities").Rows.Cast(Of DataRow)())(0)).ToString("yyyy-MM-dd HH:mm:ss"))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDownOrRefusesTheToken()
        ' A status check needs no database, so the host starts without one.
        Dim host = StartStandIn(PORT + 3, False)
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.ZKTECO, Settings(PORT + 3), guid)
        Try
            Assert.True(edm.GetConnectedStatus(guid, ""))
            ' Changing the host's token gets the manager's tok rejected. Once the host stops, the
            ' status is False as well.
            host.AccessToken = "other"
            Assert.False(edm.GetConnectedStatus(guid, ""))
        Finally
            host.Stop()
        End Try
        Assert.False(edm.GetConnectedStatus(guid, ""))
    End Sub

End Class
