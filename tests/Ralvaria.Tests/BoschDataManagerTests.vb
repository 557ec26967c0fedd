Imports DataManagerBase
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Tests.Bosch5DataManagerTests
Imports Xunit

' 009 against the ACE SDK stand-in (see Bosch5DataManagerTests).
Public Class BoschDataManagerTests

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim guid As Guid
        Dim dm = StartDataManager(DATAMANAGER_TYPE.BOSCH_ACE, Settings("acehost", 41711), guid).GetInternalDM(guid)
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtServer", "/tmp/ace.db3"}, {"txtEventPort", "41712"}}, "btnClose"))
        Dim ht = dm.GetSettings()
        Assert.Equal({"/tmp/ace.db3", "ACE_API", "41712"}, {CStr(ht("server")), CStr(ht("username")), CStr(ht("event_port"))})
    End Sub

    <Fact>
    Public Sub FullSyncBringsUsersBadgesAndReadersIntoTheProgramDatabase()
        Dim guid As Guid
        Dim ht = Settings(NewAceServer(), 41713)
        ht("id_prefix") = "BA"
        Dim edm = StartDataManager(DATAMANAGER_TYPE.BOSCH_ACE, ht, guid)
        edm.GetInternalDM(guid).StartWatchingTables()
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        Assert.Equal("5001 Alice Anders Acme;5002 Bob Brandt Acme", WaitFor("SELECT b.badge_no, u.first_name, u.last_name, c.name FROM badges b JOIN users u ON u.id = b.user_id JOIN companies c ON c.id = u.company_id WHERE b.deleted_at IS NULL ORDER BY b.badge_no", "5001 Alice Anders Acme;5002 Bob Brandt Acme"))
        Assert.Equal("Front", WaitFor("SELECT name FROM readers WHERE external_id = 'BA_D1'", "Front"))
        Assert.Equal("Alice STAFF: Staff;Bob STAFF: Staff", WaitFor(GroupUsersSQL, "Alice STAFF: Staff;Bob STAFF: Staff"))
        Assert.Equal("STAFF: Staff Front", WaitFor(GroupReadersSQL, "STAFF: Staff Front"))
        edm.GetInternalDM(guid).StopWatchingTables()
    End Sub

End Class
