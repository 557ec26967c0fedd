' Tests the data manager against a host started locally from a JSON seed, checking its setup form,
' a full sync and its connection status. Each test starts its own host, builds the data manager
' from Settings through the shared StartDataManager helper, and stops the host in a Finally. The
' seed's credentials equal the Settings defaults, so only an overridden secret makes the host
' refuse the client.
Imports DataManagerBase
Imports HoneywellMaxProStandIn
Imports Newtonsoft.Json.Linq
Imports Xunit

Public Class HoneywellMaxProDataManagerTests

    ''' <summary>
    ''' Base port; the tests use PORT, PORT + 1 and PORT + 2, so no two of them listen on the same
    ''' port.
    ''' </summary>
    Private Const PORT As Integer = 22800

    ' Two sites; Ada (photo, card 1001) and Alan (card 1002, inactive) at site S1, Grace at S2.
    Private Shared Function Seed() As JObject
        ' The first cardholder's photo is the Base64 text of Jpeg(), which the full sync later
        ' expects to find as one picture row for external id 5.
        Return JObject.Parse("{""user"":""ops"",""password"":""pw"",""apikey"":""k-1"",""client_id"":""cid"",""secret"":""sec"",
            ""sites"":[{""id"":""S1"",""name"":""Head office""},{""id"":""S2"",""name"":""Depot""}],
            ""cardholders"":[{""id"":""5"",""site"":""S1"",""firstName"":""Ada"",""lastName"":""Lovelace"",""cards"":[{""cardNumber"":""1001"",""active"":true}],""photo"":""" & Convert.ToBase64String(Jpeg()) & """},
                             {""id"":""6"",""site"":""S1"",""firstName"":""Alan"",""lastName"":""Turing"",""cards"":[{""cardNumber"":""1002"",""active"":false}]},
                             {""id"":""7"",""site"":""S2"",""firstName"":""Grace"",""lastName"":""Hopper"",""cards"":[{""cardNumber"":""1003"",""active"":true}]}]}")
    End Function

    ''' <summary>
    ''' sSecret defaults to the seed's secret, and the status test passes "other" to get a refused
    ''' client. selected_site S1 is why the full sync stores cardholders 5 and 6 but not 7.
    ''' </summary>
    Private Shared Function Settings(iPort As Integer, Optional sSecret As String = "sec") As Hashtable
        Return New Hashtable From {{"server_url", "http://localhost:" & iPort}, {"userid", "ops"}, {"password", "pw"}, {"apikey", "k-1"}, {"client_id", "cid"},
            {"secret", sSecret}, {"enable_data_protect", False}, {"selected_site", "S1"}, {"pagesize", 1}}
    End Function

    <Fact>
    Public Sub SetupFormListsSitesAndSavesItsSettings()
        Dim host As New cMaxProStandIn(Seed())
        host.Start(PORT)
        Try
            Dim guid As Guid
            Dim dm = StartDataManager(DATAMANAGER_TYPE.HONEYWELL_MAXPRO, Settings(PORT), guid).GetInternalDM(guid)
            ' Only the user name box is typed into; the check below shows that the password, site
            ' and URL keep the values Settings gave.
            Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtUserName", "ops2"}}, "btnOK"))
            Dim ht = dm.GetSettings()
            Assert.Equal({"ops2", "pw", "S1", "http://localhost:" & PORT}, {ht("userid"), ht("password"), ht("selected_site"), ht("server_url")})
            Assert.Equal(guid, ht("dm_guid"))
            ' With Data Protect on, the password is saved protected, and stays the same through a second visit.
            ht("enable_data_protect") = True
            Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtUserName", "ops"}}, "btnOK"))
            Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String), "btnOK"))
            Assert.NotEqual("pw", dm.GetSettings()("password"))
            Assert.True(dm.GetStatus(""))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub FullSyncBringsUsersBadgesAndPicturesOfTheSelectedSite()
        Dim host As New cMaxProStandIn(Seed())
        host.Start(PORT + 1)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.HONEYWELL_MAXPRO, Settings(PORT + 1), guid)
            Assert.True(edm.RunSyncNow(guid, Ralvaria.Models.modXPEModelDataTypes.SyncType.FullSync))
            Assert.Equal("5 Ada Lovelace;6 Alan Turing", String.Join(";", Rows("SELECT external_id, first_name, last_name FROM users WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
            ' Each badge gives its badge_no, its owner's external id and then invalid. The active
            ' card 1001 leaves invalid empty, giving "1001 5 " with a trailing space, and the
            ' inactive card 1002 shows Invalid.
            Assert.Equal("1001 5 ;1002 6 Invalid", String.Join(";", Rows("SELECT b.badge_no, u.external_id, b.invalid FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
            Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.picture_id = p.id WHERE u.external_id = '5'").Rows.Count)
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDownOrRefusesTheClient()
        Dim host As New cMaxProStandIn(Seed())
        host.Start(PORT + 2)
        Dim guid, g2 As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.HONEYWELL_MAXPRO, Settings(PORT + 2), guid)
        Try
            Assert.True(edm.GetConnectedStatus(guid, ""))
            ' A second data manager with secret "other", against the same running host, must
            ' report no connection while the first one reports one.
            Assert.False(StartDataManager(DATAMANAGER_TYPE.HONEYWELL_MAXPRO, Settings(PORT + 2, "other"), g2).GetConnectedStatus(g2, ""))
        Finally
            host.Stop()
        End Try
        ' This check comes after host.Stop, outside the Try: the same data manager that was
        ' connected now reports the host down.
        Assert.False(edm.GetConnectedStatus(guid, ""))
    End Sub

End Class
