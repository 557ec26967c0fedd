' Tests the plug-in data manager whose server is a JSON file in a temp folder, read and written as
' a cVelocityStore. NewServer writes a seeded store and returns its folder, and Settings turns
' that folder into the plug-in's settings. StartDataManager from modPluginTestHost then gives a
' fresh program database and a cExternalDataManager for those settings. Each test runs RunSyncNow
' and checks the program tables through Rows, or reads the file back with Store to see what the
' plug-in wrote there. Each StartDataManager call moves the shared global connection to a new
' database.
Imports System.IO
Imports DataManagerBase
Imports Newtonsoft.Json
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports VelocityAdapter
Imports VelocityAdapter.Credential
Imports VelocityAdapter.People
Imports VelocityDoorGroups.Doors
Imports VelocityDoorGroups.MasterDoors
Imports VelocityDoorGroups.Readers
Imports XPressEntryServicesHost
Imports Xunit

Public Class VelocityDataManagerTests

    ' A Velocity server (its JSON file) with Ada (photo, card 1001 in door group 1 and master door group 7) and Alan
    ' (card 1002, deactivated); readers 1 and 2 in door group 1, which master door group 7 holds.
    Private Shared Function NewServer(Optional sPassword As String = "") As String
        Dim sDir = Path.Combine(Path.GetTempPath(), "velocity_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        ' The store's Password is what the status test later changes, so that the configured
        ' password no longer matches.
        Dim st As New cVelocityStore With {.Password = sPassword}
        st.People.Add(New cPerson With {.PersonID = 1, .FirstName = "Ada", .LastName = "Lovelace", .PhotoID = 1, .Photo = Jpeg(), .Version = Now})
        st.People.Add(New cPerson With {.PersonID = 2, .FirstName = "Alan", .LastName = "Turing", .Version = Now})
        Dim c1 As New cCredential With {.CredentialID = 11, .PersonID = 1, .MATCH = "1001", .CardData = "26:12:1001"}
        ' This credential carries two functions, one for door group 1 and one for master door
        ' group 7. The full sync expects the first person in both groups.
        c1.Functions.Add(New VelocityAdapter.CredentialFunctions.cAccessFunction With {.CredentialFunctionID = 1, .GroupType = ObjectTypes.FunctionGroup, .GroupId = 1})
        c1.Functions.Add(New VelocityAdapter.CredentialFunctions.cAccessFunction With {.CredentialFunctionID = 2, .GroupType = ObjectTypes.MasterDoorGroup, .GroupId = 7})
        st.Credentials.Add(c1)
        st.Credentials.Add(New cCredential With {.CredentialID = 12, .PersonID = 2, .MATCH = "1002", .fDeactivated = True})
        st.Readers.Add(New cReader With {.ReaderID = 1, .ReaderName = "Front In", .DoorName = "Front", .Address = "1.1.1.1.1.R", .ReaderIndex = 1})
        st.Readers.Add(New cReader With {.ReaderID = 2, .ReaderName = "Front Out", .DoorName = "Front", .Address = "1.1.1.1.2.R", .ReaderIndex = 2})
        st.DoorGroups.Add(New cDoorGroup With {.DoorGroupID = 1, .DoorGroupName = "Lobby", .ReaderIDs = New List(Of Integer) From {1, 2}})
        ' Master group 7 holds door group 1, so both groups reach readers 1 and 2. These make the
        ' four groups_readers rows the full sync counts.
        st.MasterDoorGroups.Add(New cMasterDoorGroup With {.MasterDoorGroupID = 7, .MasterDoorGroupName = "All doors", .DoorGroupIDs = New List(Of Integer) From {1}})
        File.WriteAllText(Path.Combine(sDir, "Velocity.json"), JsonConvert.SerializeObject(st))
        Return sDir
    End Function

    ''' <summary>
    ''' SQLServerInstance carries the server folder; the empty CustomFields table is the entry one
    ''' test removes.
    ''' </summary>
    Private Shared Function Settings(sServer As String, Optional sPassword As String = "") As Hashtable
        Return New Hashtable From {{"SQLServerInstance", sServer}, {"DatabaseName", "Velocity"}, {"Password", sPassword}, {"CustomFields", New Hashtable}}
    End Function

    Private Shared Function Store(sServer As String) As cVelocityStore
        ' Reads the file afresh on every call, so it shows what the plug-in has written since.
        Return JsonConvert.DeserializeObject(Of cVelocityStore)(File.ReadAllText(Path.Combine(sServer, "Velocity.json")))
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        ' The plug-in is made straight from its registered type, so the setup form runs on it with
        ' no cExternalDataManager in between.
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.VELOCITY)), IDataManager)
        Dim guid As Guid
        ' Called only for the fresh database and the guid; the manager it returns is not used.
        StartDataManager(DATAMANAGER_TYPE.VELOCITY, New Hashtable, guid)
        dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"SQLServerInstance", "old"}}, modDatabase.GlobalDb())
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtSQLServerInstance", "/srv/velocity"}, {"txtDatabaseName", "Velocity"}, {"txtPassword", "pw"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        ' Joined with spaces to check all three saved values in one assertion; "old" must have
        ' been replaced.
        Assert.Equal("/srv/velocity Velocity pw", String.Join(" ", ht("SQLServerInstance"), ht("DatabaseName"), ht("Password")))
        dm.SetSettings(ht, modDatabase.GlobalDb()) ' what the form saved loads (its empty boxes among them)
    End Sub

    ' With CreateDoorForEachReader each reader gets a door between the set zones; the ids carry the prefix.
    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsReadersAndDoorsIntoTheProgramDatabase()
        Dim guid As Guid
        Dim ht = Settings(NewServer())
        ' Zones go in as text. The prefix appears in the stored ids joined with an underscore, so
        ' person 1 becomes VE_1.
        ht("CreateDoorForEachReader") = True : ht("Zone1") = "3" : ht("Zone2") = "4" : ht("id_prefix") = "VE"
        Dim edm = StartDataManager(DATAMANAGER_TYPE.VELOCITY, ht, guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        Assert.Equal("VE_1 Ada Lovelace;VE_2 Alan Turing", String.Join(";", Rows("SELECT external_id, first_name, last_name FROM users WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
        ' The first badge's invalid column is empty, hence the trailing space in its part.
        Assert.Equal("1001 VE_1 ;1002 VE_2 Deactivated", String.Join(";", Rows("SELECT b.badge_no, u.external_id, b.invalid FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
        Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.picture_id = p.id WHERE u.external_id = 'VE_1'").Rows.Count)
        Assert.Equal(2, Rows("SELECT id FROM readers WHERE external_id IN ('VE_1','VE_2')").Rows.Count)
        Assert.Equal("Front In 3 4;Front Out 3 4", String.Join(";", Rows("SELECT r.name, d.zone_1_id, d.zone_2_id FROM doors d JOIN readers r ON r.id = d.external_entry_reader_id ORDER BY r.name").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
        ' Master group 7 gets VE_MASTER_7, which keeps its id apart from door group 1's VE_1.
        Assert.Equal("VE_1 Lobby;VE_MASTER_7 All doors", String.Join(";", Rows("SELECT external_id, name FROM groups WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
        Assert.Equal(4, Rows("SELECT gr.id FROM groups_readers gr JOIN groups g ON g.id = gr.group_id JOIN readers r ON r.id = gr.reader_id WHERE gr.deleted_at IS NULL").Rows.Count)
        ' Two live memberships for the first person, one from each of the credential's two
        ' functions.
        Assert.Equal(2, Rows("SELECT gu.id FROM groups_users gu JOIN users u ON u.id = gu.user_id JOIN groups g ON g.id = gu.group_id WHERE u.external_id = 'VE_1' AND gu.deleted_at IS NULL").Rows.Count)
    End Sub

    ' Settings saved with no custom fields entry still sync.
    <Fact>
    Public Sub FullSyncRunsWithNoCustomFieldsSetting()
        Dim guid As Guid
        Dim ht = Settings(NewServer())
        ht.Remove("CustomFields")
        Dim edm = StartDataManager(DATAMANAGER_TYPE.VELOCITY, ht, guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        Assert.Equal(2, Rows("SELECT id FROM users WHERE external_id IS NOT NULL").Rows.Count)
    End Sub

    <Fact>
    Public Sub AddActivityReachesTheServerAsAnIntegratedEvent()
        Dim sServer = NewServer()
        Dim guid As Guid
        Dim ht = Settings(sServer)
        ht("id_prefix") = "VE"
        Dim edm = StartDataManager(DATAMANAGER_TYPE.VELOCITY, ht, guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        ' Ada came in (to the door's zone 2) at reader 1.
        Dim db = modDatabase.GlobalDb()
        ' This sync makes no doors, so door 50 is inserted by hand with reader VE_1 as its entry
        ' reader.
        db.ExecuteNonQuery("INSERT INTO doors (id, name, zone_1_id, zone_2_id, external_entry_reader_id) SELECT 50, 'Front', 1, 2, id FROM readers WHERE external_id = 'VE_1'")
        ' Activity 77 ties together the first person, their badge, reader VE_1 and door 50,
        ' granted, from zone 1 to zone 2.
        db.ExecuteNonQuery("INSERT INTO badge_activities (id, user_id, badge_id, reader_id, door_id, zone_start_id, zone_end_id, entry_granted, timestamp) " &
                           "SELECT 77, u.id, b.id, r.id, 50, 1, 2, 1, '2024-05-01 10:00:00' FROM users u JOIN badges b ON b.user_id = u.id, readers r WHERE u.external_id = 'VE_1' AND r.external_id = 'VE_1'")
        Dim sErr As String = ""
        ' The object passed carries only id 77, the grant and a time. Yet the transaction below
        ' names the reader and the person, which only the row inserted above holds.
        Assert.Equal(ACTIVITY_RESULT.SUCCESS, edm.GetInternalDM(guid).AddActivity(New BadgeActivityData With {.id = 77, .entry_granted = True, .timestamp = Date.UtcNow}, Nothing, sErr))
        ' Single also asserts that exactly one transaction was written to the server file.
        Dim t = Store(sServer).Transactions.Single()
        Assert.Equal("54003 Front In Ada Lovelace ENTRY", String.Join(" ", t.EventID, t.Address, t.P1, t.P2))
    End Sub

    <Fact>
    Public Sub GetStatusReportsAServerThatIsDownOrRefusesThePassword()
        Dim sServer = NewServer("secret")
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.VELOCITY, Settings(sServer, "secret"), guid)
        Assert.True(edm.GetConnectedStatus(guid, ""))
        Dim sFile = Path.Combine(sServer, "Velocity.json")
        ' Replacing the quoted value in the file leaves the server expecting a password the
        ' settings do not send.
        File.WriteAllText(sFile, File.ReadAllText(sFile).Replace("""secret""", """other"""))
        Assert.False(edm.GetConnectedStatus(guid, ""))
        ' With the folder gone the server cannot be reached at all, which must also read as not
        ' connected.
        Directory.Delete(sServer, True)
        Assert.False(edm.GetConnectedStatus(guid, ""))
    End Sub

End Class
