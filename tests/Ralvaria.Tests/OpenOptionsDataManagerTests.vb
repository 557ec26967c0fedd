' Runs the OPEN_OPTIONS data manager against a service read from a JSON file. NewService copies
' the seed next to the test assembly into a fresh temporary file, adding a base64 photo for
' cardholder 1 and an optional edit. Settings passes that file's path as APIAddress with the key
' flex-key. Tests start the manager, run full, partial or activity syncs, and compare the program
' database, read through Rows, with the seed. Rewriting or deleting the file between calls changes
' what the service answers.
Imports System.IO
Imports DataManagerBase
Imports Newtonsoft.Json.Linq
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Xunit

Public Class OpenOptionsDataManagerTests

    ' The Flex service (stubs/OpenOptionsFlex) as a JSON file from OpenOptionsSeed.json: Ada (photo, credential 1001, level
    ' "Staff doors" and group "All staff") and Alan (1002, group only); a reader pair 5/6 into "Office" and reader 7.
    Private Shared Function NewService(Optional fEdit As Action(Of JObject) = Nothing) As String
        ' The seed is read from the test assembly's folder, so the seed file must be copied to the
        ' output directory.
        Dim o = JObject.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OpenOptionsSeed.json")))
        o("photos")("1") = Convert.ToBase64String(Jpeg())
        fEdit?.Invoke(o)
        ' A new file per call keeps one test's edits out of another's.
        Dim sFile = Path.Combine(Path.GetTempPath(), "flex_" & Guid.NewGuid().ToString("N") & ".json")
        File.WriteAllText(sFile, o.ToString())
        Return sFile
    End Function

    Private Shared Function Settings(sService As String) As Hashtable
        ' Turning on sync_dm_activities lets DMActivitySync fetch the service's events.
        Return New Hashtable From {{"APIAddress", sService}, {"APIKey", "flex-key"}, {"sync_dm_activities", True}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim sService = NewService()
        Dim guid As Guid
        ' The manager starts with a file that does not exist, and the form is then given the real
        ' service path and key.
        Dim dm = StartDataManager(DATAMANAGER_TYPE.OPEN_OPTIONS, Settings("nowhere.json"), guid).GetInternalDM(guid)
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtAddress", sService}, {"txtAPIKey", "flex-key"}, {"txtGroupIDs", "g:7"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        ' The group box's text is saved under GroupIds, the same key the group filter test sets
        ' directly.
        Assert.Equal({sService, "flex-key", "g:7"}, {ht("APIAddress"), ht("APIKey"), ht("GroupIds")})
    End Sub

    ' Once without and once with an id prefix (stored ids carry it; the ids parsed for the service's calls do not).
    <Theory>
    <InlineData("")>
    <InlineData("OO_")>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsReadersAndDoorsIntoTheProgramDatabase(p As String)
        Dim guid As Guid
        Dim ht = Settings(NewService())
        ' Example: p "OO_" stores the prefix "OO", and cardholder 1's external id becomes "OO_1";
        ' with p empty no prefix is set and the id stays "1".
        If p <> "" Then ht("id_prefix") = p.TrimEnd("_"c)
        Dim edm = StartDataManager(DATAMANAGER_TYPE.OPEN_OPTIONS, ht, guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        Assert.Equal(p & "1 Ada Lovelace Acme;" & p & "2 Alan Turing Acme", String.Join(";", Rows("SELECT u.external_id, u.first_name, u.last_name, c.name FROM users u JOIN companies c ON c.id = u.company_id ORDER BY u.external_id").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
        Assert.Equal("1001 " & p & "1;1002 " & p & "2", String.Join(";", Rows("SELECT b.badge_no, u.external_id FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no").Rows.Cast(Of DataRow)().Select(Function(r) r(0) & " " & r(1))))
        Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.picture_id = p.id WHERE u.external_id = '" & p & "1'").Rows.Count)
        Assert.Equal(String.Format("All staff {0}1;All staff {0}2;Staff doors {0}1", p), String.Join(";", Rows("SELECT g.name, u.external_id FROM groups_users gu JOIN groups g ON g.id = gu.group_id JOIN users u ON u.id = gu.user_id ORDER BY g.name, u.external_id").Rows.Cast(Of DataRow)().Select(Function(r) r(0) & " " & r(1))))
        ' Each group reaches only readers 5 and 7; the pair's other reader, 6, has no rows here.
        Assert.Equal(String.Format("All staff {0}5_2;All staff {0}7_2;Staff doors {0}5_2;Staff doors {0}7_2", p), String.Join(";", Rows("SELECT g.name, r.external_id FROM groups_readers gr JOIN groups g ON g.id = gr.group_id JOIN readers r ON r.id = gr.reader_id JOIN timezones t ON t.id = gr.timezone_id ORDER BY g.name, r.external_id").Rows.Cast(Of DataRow)().Select(Function(r) r(0) & " " & r(1))))
        ' Exactly two synced doors exist, both leading from zone Outside to Office.
        Assert.Equal("Front in / Front out Outside Office;Store Outside Office", String.Join(";", Rows("SELECT d.name, z1.name, z2.name FROM doors d JOIN zones z1 ON z1.id = d.zone_1_id JOIN zones z2 ON z2.id = d.zone_2_id WHERE d.external_id IS NOT NULL ORDER BY d.name").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
        ' Exactly one timezone interval covers Monday and Friday but not Sunday.
        Assert.Equal(1, Rows("SELECT id FROM timezone_intervals WHERE monday AND friday AND NOT sunday").Rows.Count)
    End Sub

    <Fact>
    Public Sub GroupIdsLimitTheGroupsPulled()
        Dim guid As Guid
        Dim ht = Settings(NewService())
        ht("GroupIds") = "g:7"
        Dim edm = StartDataManager(DATAMANAGER_TYPE.OPEN_OPTIONS, ht, guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        ' With GroupIds "g:7", only the group All staff is pulled, and its two members give the
        ' two groups_users rows.
        Assert.Equal("All staff", Rows("SELECT name FROM groups WHERE external_id IS NOT NULL").Rows.Cast(Of DataRow)().Single()(0))
        Assert.Equal(2, Rows("SELECT id FROM groups_users").Rows.Count)
    End Sub

    ' The partial sync brings a new cardholder with its card and group, and a card's dropped level goes.
    <Theory>
    <InlineData("")>
    <InlineData("OO_")>
    Public Sub PartialSyncBringsChangedCardholdersWithTheirGroups(p As String)
        Dim sService = NewService()
        Dim guid As Guid
        Dim ht = Settings(sService)
        If p <> "" Then ht("id_prefix") = p.TrimEnd("_"c)
        Dim edm = StartDataManager(DATAMANAGER_TYPE.OPEN_OPTIONS, ht, guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        ' sNow is one second ahead, so the edited records count as changed since the full sync.
        Dim o = JObject.Parse(File.ReadAllText(sService)), sNow = Date.Now.AddSeconds(1).ToString("s")
        CType(o("cardholders"), JArray).Add(JObject.Parse("{""ID"": 3, ""FirstName"": ""Grace"", ""LastName"": ""Hopper"", ""CompanyID"": 1, ""Active"": true, ""LastModified"": """ & sNow & """}"))
        CType(o("credentials"), JArray).Add(JObject.Parse("{""ID"": 12, ""CardholderID"": 3, ""CardNumber"": ""1003"", ""Active"": true, ""LastModified"": """ & sNow & """}"))
        o("cardholders")(0)("LastModified") = sNow
        ' Credential 12 joins group 7, and credential 10's levels are emptied, so cardholder 1
        ' loses Staff doors in the partial sync.
        o("credential_groups")("12") = JArray.Parse("[7]") : o("credential_levels")("10") = New JArray()
        File.WriteAllText(sService, o.ToString())
        Assert.True(edm.RunSyncNow(guid, SyncType.PartialDataSync))
        Assert.Equal("1003 " & p & "3", String.Join(";", Rows("SELECT b.badge_no, u.external_id FROM badges b JOIN users u ON u.id = b.user_id WHERE b.badge_no = '1003'").Rows.Cast(Of DataRow)().Select(Function(r) r(0) & " " & r(1))))
        ' Only memberships with no deleted_at are listed, so the dropped Staff doors row must be
        ' marked deleted, not left active.
        Assert.Equal(String.Format("All staff {0}1;All staff {0}2;All staff {0}3", p), String.Join(";", Rows("SELECT g.name, u.external_id FROM groups_users gu JOIN groups g ON g.id = gu.group_id JOIN users u ON u.id = gu.user_id WHERE gu.deleted_at IS NULL ORDER BY g.name, u.external_id").Rows.Cast(Of DataRow)().Select(Function(r) r(0) & " " & r(1))))
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("OO_")>
    Public Sub AccessEventsMoveTheCardholderIntoTheDoorsZone(p As String)
        ' This seeds one granted event, ID 100, by cardholder 1 with credential 10 at door 5.
        Dim sService = NewService(Sub(o) o("events") = JArray.Parse("[{""ID"": 100, ""Category"": 2, ""EventTime"": """ & Date.Now.ToString("s") & """, ""CardholderID"": 1, ""CredentialID"": 10, ""DoorID"": 5, ""Controller"": 2, ""Granted"": true}]"))
        Dim guid As Guid
        Dim ht = Settings(sService)
        If p <> "" Then ht("id_prefix") = p.TrimEnd("_"c)
        Dim edm = StartDataManager(DATAMANAGER_TYPE.OPEN_OPTIONS, ht, guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
        ' user_occupancy is keyed by user id, and door 5 leads into Office, so Office becomes the
        ' current zone.
        Assert.Equal("Office", Rows("SELECT z.name FROM user_occupancy o JOIN users u ON u.id = o.id JOIN zones z ON z.id = o.current_zone_id WHERE u.external_id = '" & p & "1'").Rows(0)(0))
        ' last_event keeps the ID of the last event read, which is 100 here.
        Assert.Equal("100", CStr(edm.GetInternalDM(guid).GetSettings()("last_event")))
    End Sub

    <Fact>
    Public Sub GetStatusReportsAServiceThatIsDownOrRefusesTheKey()
        Dim sService = NewService()
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.OPEN_OPTIONS, Settings(sService), guid)
        Assert.True(edm.GetConnectedStatus(guid, ""))
        ' Replacing the key in the file makes the service refuse the manager's flex-key; deleting
        ' the file afterwards leaves no service at all.
        File.WriteAllText(sService, File.ReadAllText(sService).Replace("flex-key", "other"))
        Assert.False(edm.GetConnectedStatus(guid, ""))
        File.Delete(sService)
        Assert.False(edm.GetConnectedStatus(guid, ""))
    End Sub

End Class
