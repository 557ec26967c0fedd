' Tests the Kaba Exos data manager plug-in against a local HTTPS server built from the JSON that
' Seed returns, on a loopback port. xUnit builds the class anew for each test, so the constructor
' trusts the server's certificate before every test and Dispose removes that trust afterwards.
' Each test starts its own server on PORT plus its own offset, and Settings points the plug-in at
' that port with the seed's credentials. The tests cover the setup form, a full sync read back
' from the database tables, and connection status when the server is down, refuses the login or is
' not trusted.
Imports DataManagerBase
Imports KabaExosStandIn
Imports Newtonsoft.Json.Linq
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Xunit

Public Class KabaExosTests
    Implements IDisposable

    ''' <summary>
    ''' Base port. The tests use offsets 0 to 3, so no two of them bind the same port.
    ''' </summary>
    Private Const PORT As Integer = 21010

    ' The machine trusts the stand-in's self-signed certificate (made out to localhost), as a site trusts its server's.
    Public Sub New()
        TrustStandInCert()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        UntrustStandInCert()
    End Sub

    ' Ada (picture, badge 1001, last seen in grid "Plant") and Alan (badge 1002); profile "Staff" holding grid "Plant"
    ' (listed after it: the plug-in links a profile only to grids it has already read).
    Private Shared Function Seed() As JObject
        ' The 8x8 JPEG is encoded as base64 into p1's Image field so the sync has picture bytes to
        ' store. p2's Image is null, which covers the no-picture case.
        Dim ms As New IO.MemoryStream
        Using bmp As New Bitmap(8, 8)
            bmp.Save(ms, Imaging.ImageFormat.Jpeg)
        End Using
        ' The seed's username "api" and password "pw" match Settings, so the login succeeds until
        ' a test changes the stored password.
        Return JObject.Parse("{""username"":""api"",""password"":""pw"",""languages"":[{""Code"":""en""}],
            ""persons"":[
              {""PersonBaseData"":{""PersonId"":""p1"",""FirstName"":""Ada"",""LastName"":""Lovelace"",""PersonalNumber"":""E1"",""LastChangeDate"":""2024-01-02T03:04:05""},
               ""PersonImageData"":{""Image"":""" & Convert.ToBase64String(ms.ToArray()) & """},
               ""Badge"":[{""BadgeIdInternal"":""b1"",""BadgeName"":""1001"",""ValidFrom"":""2024-01-01T00:00:00"",""ValidTo"":""2030-01-01T00:00:00""}],
               ""PersonAccessControlData"":{""LastAccessDate"":""2024-03-04T05:06:07"",""LastAccessGridId"":""z1""}},
              {""PersonBaseData"":{""PersonId"":""p2"",""FirstName"":""Alan"",""LastName"":""Turing"",""PersonalNumber"":""E2"",""LastChangeDate"":""2024-01-03T03:04:05""},
               ""PersonImageData"":{""Image"":null},
               ""Badge"":[{""BadgeIdInternal"":""b2"",""BadgeName"":""1002"",""ValidFrom"":null,""ValidTo"":null}],
               ""PersonAccessControlData"":{""LastAccessDate"":null,""LastAccessGridId"":null}}],
            ""accessRights"":[{""AccessRightId"":""z1"",""AccessRightType"":""AccessGrid"",""DisplayName"":""Plant"",""ChildIds"":[]},
                              {""AccessRightId"":""g1"",""AccessRightType"":""Profile"",""DisplayName"":""Staff"",""ChildIds"":[""z1""]}]}")
    End Function

    Private Shared Function Settings(iPort As Integer) As Hashtable
        Return New Hashtable From {{"server_ip", "localhost:" & iPort}, {"username", "api"}, {"password", "pw"}, {"pull_data_manager_occupancy", True}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim guid As Guid
        ' No server is started here. The setup form is driven only by filling its named text boxes
        ' and pressing btnOK.
        Dim dm = StartDataManager(DATAMANAGER_TYPE.KABA_EXOS, Settings(PORT), guid).GetInternalDM(guid)
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtServerIP", "127.0.0.1:" & PORT}, {"txtUsername", "ops"}, {"txtPassword", " pw "}}, "btnOK"))
        Dim ht = dm.GetSettings()
        ' The password " pw " keeps its spaces through the save, so the form must store it
        ' untrimmed.
        Assert.Equal({"127.0.0.1:" & PORT, "ops", " pw "}, {ht("server_ip"), ht("username"), ht("password")})
        ' detail_processing_size is never typed in, yet it reads back as the Decimal 200.
        Assert.Equal(200D, ht("detail_processing_size"))
    End Sub

    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndZonesIntoTheProgramDatabase()
        Dim host As New cKabaExosStandIn(Seed())
        host.Start(PORT + 1)
        Try
            Dim guid As Guid
            Dim edm = StartDataManager(DATAMANAGER_TYPE.KABA_EXOS, Settings(PORT + 1), guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' The external_id filter limits the check to synced people; each row reads as "id
            ' first last", for example "p1 Ada Lovelace".
            Assert.Equal({"p1 Ada Lovelace", "p2 Alan Turing"}, Rows("SELECT external_id || ' ' || first_name || ' ' || last_name AS n FROM users WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("n"))))
            ' Each badge number is paired with its owner's external id, so "1001 p1;1002 p2" shows
            ' every badge linked to the right person.
            Assert.Equal("1001 p1;1002 p2", String.Join(";", Rows("SELECT b.badge_no, u.external_id FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no").Rows.Cast(Of DataRow)().Select(Function(r) r(0) & " " & r(1))))
            Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.picture_id = p.id WHERE u.external_id = 'p1'").Rows.Count)
            ' The profile-to-grid link arrives as one groups_zones row. That row exists because z1
            ' precedes g1 in accessRights.
            Assert.Equal(1, Rows("SELECT gz.id FROM groups_zones gz JOIN groups g ON g.id = gz.group_id JOIN zones z ON z.id = gz.zone_id WHERE g.name = 'Staff' AND z.name = 'Plant'").Rows.Count)
            ' p1's LastAccessGridId z1 becomes her current zone, which is named Plant.
            Assert.Equal("Plant", Rows("SELECT z.name FROM user_occupancy o JOIN users u ON u.id = o.id JOIN zones z ON z.id = o.current_zone_id WHERE u.external_id = 'p1'").Rows(0)(0))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDownOrRefusesTheLogin()
        Dim host As New cKabaExosStandIn(Seed())
        host.Start(PORT + 2)
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.KABA_EXOS, Settings(PORT + 2), guid)
        Try
            Assert.True(edm.GetConnectedStatus(guid, ""))
            ' After the password is changed, a second manager (g2) is started, so its check makes
            ' a fresh login rather than reusing the first manager's state.
            host.Store("password") = "other"
            Dim g2 As Guid
            Assert.False(StartDataManager(DATAMANAGER_TYPE.KABA_EXOS, Settings(PORT + 2), g2).GetConnectedStatus(g2, ""))
        Finally
            host.Stop()
        End Try
        ' Once the server is stopped, the first manager reports False too, which covers the
        ' server-down case.
        Assert.False(edm.GetConnectedStatus(guid, ""))
    End Sub

    ' A server whose certificate the machine does not trust gets no login (nor ServicePointManager's callback, which
    ' another plug-in in the process may have set, decides it).
    <Fact>
    Public Sub GetStatusRefusesAServerWhoseCertificateIsNotTrusted()
        ' Trust is removed before this server starts, so its certificate is untrusted for the
        ' whole test.
        UntrustStandInCert()
        Dim host As New cKabaExosStandIn(Seed())
        host.Start(PORT + 3)
        ' ServicePointManager's callback is process-wide. It is cleared so that no callback set
        ' elsewhere can accept the certificate, and it is restored in Finally so later tests see
        ' it unchanged.
        Dim cb = Net.ServicePointManager.ServerCertificateValidationCallback
        Net.ServicePointManager.ServerCertificateValidationCallback = Nothing
        Try
            Dim guid As Guid
            Assert.False(StartDataManager(DATAMANAGER_TYPE.KABA_EXOS, Settings(PORT + 3), guid).GetConnectedStatus(guid, ""))
        Finally
            Net.ServicePointManager.ServerCertificateValidationCallback = cb
            host.Stop()
        End Try
    End Sub

End Class
