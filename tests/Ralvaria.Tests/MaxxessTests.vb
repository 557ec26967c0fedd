' Tests the Maxxess data manager plug-in against a local server that answers API calls on one port
' and takes events on a second port, 50 above it. Seed builds that server's store, and Settings
' points the plug-in at both ports with the seed's credentials and its one template. Each test
' starts its own server on PORT plus an offset from 0 to 4, with the events port at that number
' plus 50. The tests cover the setup form, a full sync and a badges-only sync, UDF sync with an id
' prefix followed by a partial sync, an activity pushed to the events port, and connection status.
' Some tests edit host.Store between syncs to simulate changes made on the server's side.
Imports DataManagerBase
Imports MaxxessStandIn
Imports Newtonsoft.Json.Linq
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Xunit

Public Class MaxxessTests

    ''' <summary>
    ''' The API runs on PORT+n and events on PORT+50+n, so no two tests share either port.
    ''' </summary>
    Private Const PORT As Integer = 21040

    ' Ada (department Research, picture, badge 1001 active) and Alan (badge 1002 lost) on template "Standard";
    ' access level "Staff" on doors Front and Back, assigned to Ada.
    Private Shared Function Seed() As JObject
        ' The JPEG bytes go under EmpPicture keyed by p1, matching her pictureFile. p2 has an
        ' empty pictureFile and no EmpPicture entry.
        Dim ms As New IO.MemoryStream
        Using bmp As New Bitmap(8, 8)
            bmp.Save(ms, Imaging.ImageFormat.Jpeg)
        End Using
        ' BadgeStatus "2" (Lost) has isAllowed false, which is why badge 1002 later reads as
        ' invalid "Lost". Events starts empty, so the first event that appears is the one the
        ' activity test sent.
        Return JObject.Parse("{""username"":""admin"",""password"":""pw"",""ssl"":false,
            ""Department"":[{""deptId"":""d1"",""deptName"":""Research""}],
            ""Door"":[{""doorId"":""r1"",""doorAddress"":""1.1.1"",""doorName"":""Front"",""enable"":true},{""doorId"":""r2"",""doorAddress"":""1.1.2"",""doorName"":""Back"",""enable"":true}],
            ""AccessLevel"":[{""id"":""L1"",""name"":""Staff"",""enabled"":true}],
            ""AccessLevelItem"":{""L1"":[{""accessLevelId"":""L1"",""doorId"":""r1"",""assigned"":true},{""accessLevelId"":""L1"",""doorId"":""r2"",""assigned"":true}]},
            ""AccessLevelAssign"":{""L1"":[{""accessLevelId"":""L1"",""id"":""a1"",""cardholderId"":""p1"",""assigned"":true}]},
            ""Template"":[{""id"":1,""name"":""Standard""}],
            ""EmpPerson"":[
              {""templateName"":""Standard"",""personId"":""p1"",""firstName"":""Ada"",""lastName"":""Lovelace"",""middleName"":"""",""department"":""Research"",""pictureFile"":""p1.jpg"",
               ""modifyDate"":""2024-01-02T03:04:05"",""createDate"":""2024-01-01T00:00:00"",""allowed"":1,""startDate"":null,""expireDate"":null},
              {""templateName"":""Standard"",""personId"":""p2"",""firstName"":""Alan"",""lastName"":""Turing"",""middleName"":"""",""department"":null,""pictureFile"":"""",
               ""modifyDate"":""2024-01-03T03:04:05"",""createDate"":""2024-01-01T00:00:00"",""allowed"":1,""startDate"":null,""expireDate"":null}],
            ""EmpPicture"":{""p1"":""" & Convert.ToBase64String(ms.ToArray()) & """},
            ""BadgeStatus"":[{""value"":""1"",""name"":""Active"",""isAllowed"":true},{""value"":""2"",""name"":""Lost"",""isAllowed"":false}],
            ""EmpBadge"":[{""personId"":""p1"",""badgeId"":""b1"",""modifyDate"":""2024-01-02T03:04:05"",""expireDate"":""2030-01-01T00:00:00"",""badgeNumber"":""1001"",""badgeStatus"":""1"",""badgeType"":0},
                          {""personId"":""p2"",""badgeId"":""b2"",""modifyDate"":""2024-01-02T03:04:05"",""expireDate"":""2030-01-01T00:00:00"",""badgeNumber"":""1002"",""badgeStatus"":""2"",""badgeType"":0}],
            ""EmpPersonUDF"":[{""empPersonDTO"":{""personId"":""p1"",""firstName"":""Ada"",""allowed"":1},""udfDTO"":{""udfColumnList"":[{""colName"":""Shift"",""colValue"":""A""}]}}],
            ""Events"":[]}")
    End Function

    Private Shared Function Settings(iPort As Integer) As Hashtable
        ' events_port is iPort+50 to match the second port passed to host.Start. The template id
        ' and name match the seed's only template, and UDF sync is off unless a test turns it on.
        Return New Hashtable From {{"server_ip", "localhost"}, {"port", CStr(iPort)}, {"username", "admin"}, {"password", "pw"}, {"use_ssl", False},
                                   {"lstTemplateIDs", "1"}, {"lstTemplateNames", "Standard"}, {"page_size", 1}, {"events_port", CStr(iPort + 50)}, {"sync_cardholder_udf", False}}
    End Function

    <Fact>
    Public Sub SetupFormListsTemplatesAndSavesItsSettings()
        Dim host As New cMaxxessStandIn(Seed())
        host.Start(PORT, PORT + 50)
        Try
            Dim guid As Guid
            Dim dm = StartDataManager(DATAMANAGER_TYPE.MAXXESS, Settings(PORT), guid).GetInternalDM(guid)
            ' Only the username and the events port are typed in. The server, port and template
            ' fields must come back exactly as Settings gave them.
            Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtUsername", "ops"}, {"txtEventsPort", "1800"}}, "btnOK"))
            Dim ht = dm.GetSettings()
            Assert.Equal({"localhost", CStr(PORT), "ops", "1800", "1", "Standard"}, {ht("server_ip"), ht("port"), ht("username"), ht("events_port"), ht("lstTemplateIDs"), ht("lstTemplateNames")})
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub FullSyncBringsCompaniesUsersBadgesPicturesReadersAndGroupsIntoTheProgramDatabase()
        ' Alan's record has no "allowed" value: he stays a current cardholder.
        Dim jSeed = Seed()
        ' EmpPerson index 1 is p2.
        CType(jSeed("EmpPerson")(1), JObject).Remove("allowed")
        Dim host As New cMaxxessStandIn(jSeed)
        host.Start(PORT + 1, PORT + 51)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.MAXXESS, Settings(PORT + 1), guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' Each row reads as "id first last company". IFNULL turns p2's missing company into an
            ' empty string, hence the trailing space after "Turing".
            Assert.Equal("p1 Ada Lovelace Research;p2 Alan Turing ", String.Join(";", Rows("SELECT u.external_id, u.first_name, u.last_name, IFNULL(c.name, '') FROM users u LEFT JOIN companies c ON c.id = u.company_id WHERE u.external_id IS NOT NULL AND u.deleted_at IS NULL ORDER BY u.external_id").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
            ' invalid is empty for the allowed badge and holds the status name "Lost" for the
            ' disallowed one.
            Assert.Equal("1001 p1 ;1002 p2 Lost", String.Join(";", Rows("SELECT b.badge_no, u.external_id, IFNULL(b.invalid, '') FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
            Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.picture_id = p.id WHERE u.external_id = 'p1'").Rows.Count)
            ' Each reader keeps its door's address in external_data, for example "1.1.2 Back" for
            ' r2.
            Assert.Equal("1.1.1 Front;1.1.2 Back", String.Join(";", Rows("SELECT external_data, name FROM readers WHERE external_id IN ('r1','r2') ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
            ' The two assigned AccessLevelItem entries give Staff one groups_readers row per door.
            Assert.Equal(2, Rows("SELECT gr.id FROM groups_readers gr JOIN groups g ON g.id = gr.group_id WHERE g.name = 'Staff'").Rows.Count)
            Assert.Equal(1, Rows("SELECT gu.id FROM groups_users gu JOIN groups g ON g.id = gu.group_id JOIN users u ON u.id = gu.user_id WHERE g.name = 'Staff' AND u.external_id = 'p1'").Rows.Count)
            ' A sync of the badges list alone finds each badge's cardholder among the stored users, and takes Alan's badge's new status.
            host.Store("EmpBadge")(1)("badgeStatus") = "1"
            Dim sErr = ""
            ' Only the badges list is synced. On failure, sErr becomes the assertion message.
            Assert.True(edm.GetInternalDM(guid).UpdateSingleTable(Nothing, modDataManagerEnums.LISTS.BADGES, False, sErr), sErr)
            ' Badge 1002's status is now "1" (Active, allowed), so its invalid value is cleared.
            Assert.Equal("1001 p1 ;1002 p2 ", String.Join(";", Rows("SELECT b.badge_no, u.external_id, IFNULL(b.invalid, '') FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
        Finally
            host.Stop()
        End Try
    End Sub

    ' UDF sync on, with an id prefix: the "allowed" UDF the plug-in asks for at start is stored (as MX_allowed), each
    ' person's UDFs come from the paged UDF list, and the badges sync.
    <Fact>
    Public Sub FullSyncWithUDFsAndAnIdPrefixStoresEachPersonsUDFsAndTheBadges()
        Dim jSeed = Seed()
        ' p2 gets a UDF entry with Shift "B", so both people carry a Shift value.
        CType(jSeed("EmpPersonUDF"), JArray).Add(JObject.Parse("{""empPersonDTO"":{""personId"":""p2"",""allowed"":1},""udfDTO"":{""udfColumnList"":[{""colName"":""Shift"",""colValue"":""B""}]}}"))
        Dim host As New cMaxxessStandIn(jSeed)
        host.Start(PORT + 4, PORT + 54)
        Try
            Dim ht = Settings(PORT + 4)
            ht("sync_cardholder_udf") = True : ht("id_prefix") = "MX"
            ' The mapping's "Shift (UDF9)" is what makes the Shift values land under udf_id 9.
            ht("custom_fields_users") = New Hashtable From {{"UDF:Shift", "Shift (UDF9)"}}
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.MAXXESS, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' A row such as "MX_p2 9 B" reads as the prefixed external id, UDF slot 9 from the
            ' mapping, and its value. Slot 1 holds the "allowed" value 1.
            Assert.Equal("MX_p1 1 1;MX_p1 9 A;MX_p2 1 1;MX_p2 9 B", String.Join(";", Rows("SELECT u.external_id, uu.udf_id, uu.value FROM users_udfs uu JOIN users u ON u.id = uu.user_id ORDER BY u.external_id").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
            Assert.Equal("MX_allowed", Rows("SELECT external_id FROM udfs WHERE id = 1").Rows(0)(0))
            Assert.Equal("1001 MX_p1 ;1002 MX_p2 Lost", String.Join(";", Rows("SELECT b.badge_no, u.external_id, IFNULL(b.invalid, '') FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
            ' Alan's record and his badge change: a partial sync keeps each badge with its cardholder.
            host.Store("EmpPerson")(1)("modifyDate") = "2025-01-03T03:04:05"
            host.Store("EmpBadge")(1)("badgeStatus") = "1"
            ' p2's newer modifyDate marks him as changed, so the partial sync picks up his badge.
            ' Badge 1002 must stay with MX_p2 and lose its Lost status.
            Assert.True(edm.RunSyncNow(guid, SyncType.PartialDataSync))
            Assert.Equal("1001 MX_p1 ;1002 MX_p2 ", String.Join(";", Rows("SELECT b.badge_no, u.external_id, IFNULL(b.invalid, '') FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AddActivityReachesTheEventsPort()
        Dim host As New cMaxxessStandIn(Seed())
        host.Start(PORT + 2, PORT + 52)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.MAXXESS, Settings(PORT + 2), guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' Reader r2 is the Back door, whose address 1.1.2 is what the event must carry.
            Dim ba As New BadgeActivityData With {.reader_id = CInt(Rows("SELECT id FROM readers WHERE external_id = 'r2'").Rows(0)(0)), .door_id = 1, .badge_no = "1001",
                                                  .user_id = CInt(Rows("SELECT id FROM users WHERE external_id = 'p1'").Rows(0)(0)), .entry_granted = True,
                                                  .timestamp = New Date(2024, 5, 6, 7, 8, 9, DateTimeKind.Utc)}
            Dim sErr As String = ""
            ' For this plug-in, a delivered activity reports UPDATED.
            Assert.True(ACTIVITY_RESULT.UPDATED = edm.GetInternalDM(guid).AddActivity(ba, Nothing, sErr), sErr)
            Dim ev As JObject = Nothing
            ' Events arrive on the server's own thread, so the loop polls for up to about 5
            ' seconds (50 tries, 100 ms apart), locking the store it writes to. If nothing
            ' arrives, ev stays Nothing and the next assertion fails.
            For i = 1 To 50
                SyncLock host.Store
                    ev = host.Store("Events").FirstOrDefault()
                End SyncLock
                If ev IsNot Nothing Then Exit For
                Threading.Thread.Sleep(100)
            Next
            ' A granted entry is sent as status "10". The eventtime is the UTC timestamp converted
            ' to local time; for example, 07:08:09 UTC on a UTC+2 machine gives "2024-05-06
            ' 09:08:09".
            Assert.Equal({"BadgeRead", "1.1.2", "1001", "10", ba.timestamp.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss")},
                         {CStr(ev("type")), CStr(ev("address")), CStr(ev("badge")), CStr(ev("status")), CStr(ev("eventtime"))})
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDownOrRefusesTheLogin()
        Dim host As New cMaxxessStandIn(Seed())
        host.Start(PORT + 3, PORT + 53)
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.MAXXESS, Settings(PORT + 3), guid)
        Try
            Assert.True(edm.GetConnectedStatus(guid, ""))
            host.Store("password") = "other"
            ' The same manager is checked again after the password change, with no fresh manager
            ' started.
            Assert.False(edm.GetConnectedStatus(guid, ""))
        Finally
            host.Stop()
        End Try
        ' With the server stopped, the status is False, which covers the server-down case.
        Assert.False(edm.GetConnectedStatus(guid, ""))
    End Sub

End Class
