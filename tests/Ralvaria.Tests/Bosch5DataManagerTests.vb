Imports System.IO
Imports System.Threading
Imports DataManagerBase
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Xunit

' 011 (and 009, BoschDataManagerTests) against the ACE SDK stand-in: the ACE server is a SQLite file seeded from
' stubs/BoschACE/BoschACESeed.sql (two persons with a card each, a company, an area, a door, an authorization).
Public Class Bosch5DataManagerTests

    Friend Shared Function NewAceServer() As String
        Dim sFile = Path.Combine(Path.GetTempPath(), "ace_" & Guid.NewGuid().ToString("N") & ".db3")
        W32_ACEInterface.modMain.CreateServer(sFile, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BoschACESeed.sql"))
        Return sFile
    End Function

    Friend Shared Function Settings(sServer As String, iEventPort As Integer) As Hashtable
        Return New Hashtable From {{"server", sServer}, {"username", "ACE_API"}, {"password", "ace"}, {"my_ip", "127.0.0.1"}, {"event_port", iEventPort}}
    End Function

    ' The worker thread syncs when asked; waits for sSQL to give sExpected.
    Friend Shared Function WaitFor(sSQL As String, sExpected As String) As String
        Dim sGot As String = ""
        For i = 1 To 150
            sGot = String.Join(";", Rows(sSQL).Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray)))
            If sGot = sExpected Then Exit For
            Thread.Sleep(200)
        Next
        Return sGot
    End Function

    ' Group users and group readers by their user, group and reader names.
    Friend Const GroupUsersSQL As String = "SELECT u.first_name, g.name FROM groups_users gu JOIN users u ON u.id = gu.user_id JOIN groups g ON g.id = gu.group_id WHERE gu.deleted_at IS NULL ORDER BY u.first_name"
    Friend Const GroupReadersSQL As String = "SELECT g.name, r.name FROM groups_readers gr JOIN groups g ON g.id = gr.group_id JOIN readers r ON r.id = gr.reader_id WHERE gr.deleted_at IS NULL"

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim guid As Guid
        Dim dm = StartDataManager(DATAMANAGER_TYPE.BOSCH_5_ACE, Settings("acehost", 41701), guid).GetInternalDM(guid)
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtServer", "/tmp/ace.db3"}, {"txtEventPort", "41702"}}, "btnClose"))
        Dim ht = dm.GetSettings()
        Assert.Equal({"/tmp/ace.db3", "ACE_API", "41702"}, {CStr(ht("server")), CStr(ht("username")), CStr(ht("event_port"))})
    End Sub

    <Fact>
    Public Sub FullSyncBringsUsersBadgesAndReadersIntoTheProgramDatabase()
        Dim guid As Guid
        Dim ht = Settings(NewAceServer(), 41703)
        ht("id_prefix") = "BF"
        Dim edm = StartDataManager(DATAMANAGER_TYPE.BOSCH_5_ACE, ht, guid)
        edm.GetInternalDM(guid).StartWatchingTables()
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        Assert.Equal("5001 Alice Anders Acme;5002 Bob Brandt Acme", WaitFor("SELECT b.badge_no, u.first_name, u.last_name, c.name FROM badges b JOIN users u ON u.id = b.user_id JOIN companies c ON c.id = u.company_id ORDER BY b.badge_no", "5001 Alice Anders Acme;5002 Bob Brandt Acme"))
        Assert.Equal("Front", WaitFor("SELECT name FROM readers WHERE external_id = 'BF_D1'", "Front"))
        Assert.Equal("Alice STAFF: Staff;Bob STAFF: Staff", WaitFor(GroupUsersSQL, "Alice STAFF: Staff;Bob STAFF: Staff"))
        Assert.Equal("STAFF: Staff Front", WaitFor(GroupReadersSQL, "STAFF: Staff Front"))
        edm.GetInternalDM(guid).StopWatchingTables()
    End Sub

End Class
