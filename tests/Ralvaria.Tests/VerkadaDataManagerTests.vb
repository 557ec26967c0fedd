' Holds the helpers the plug-in tests share, and the tests for a plug-in that reads a cloud
' access-control API over HTTPS. StartDataManager readies each test's own SQLite program database,
' points the global connection at it and builds a cExternalDataManager for one settings table.
' Rows, Jpeg and RunSetupForm serve the test bodies. VerkadaDataManagerTests seeds a local host
' object from a JObject and starts it on PORT plus an offset that differs between tests. The
' constructor and Dispose put the host's certificate into the user trust store around each test
' and take it out again.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports DataManagerBase
Imports Newtonsoft.Json.Linq
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models.modXPEModelDataTypes
Imports VerkadaStandIn
Imports XPressEntry
Imports XPressEntryServicesHost
Imports Xunit

' A plug-in run as the server runs it: 061's cExternalDataManager finds it through cDataManagePlugin and writes what it
' syncs into the program's SQLite database, made by the program's schema code.
Friend Module modPluginTestHost
    ' The schema code builds the first database of a run (seconds: hundreds of statements, each synced to disk); later
    ' ones start as a copy of it, which the same code then finds up to date.
    Private s_sBuiltDb As String

    ''' <summary>
    ''' Returns the manager, and through guid the id it was set up under. It also writes dm_guid,
    ''' the type as an integer and the enable flag into the caller's table, so later reads of ht see
    ''' them.
    ''' </summary>
    Function StartDataManager(eType As DATAMANAGER_TYPE, ht As Hashtable, ByRef guid As Guid) As cExternalDataManager
        Dim sFile = Path.Combine(Path.GetTempPath(), "xpe_dm_" & System.Guid.NewGuid().ToString("N") & ".db3")
        If s_sBuiltDb IsNot Nothing Then File.Copy(s_sBuiltDb, sFile)
        modDatabase.SetGlobalConnString("Data Source=" & sFile, modDatabase.DB_TYPES.SQLITE)
        ' Cleared before the schema code runs, so settings held for a previous test's database are
        ' not kept.
        modXpressEntry.g_Settings = Nothing
        Dim sErr As String = ""
        Assert.True(modDatabaseXPE.CreateDatabaseTables(sErr, Nothing, False), sErr)
        ' Both statements after Then belong to the one-line If. The copy to sFile & ".built"
        ' therefore happens once, right after the first database is built, and later calls copy
        ' from it.
        If s_sBuiltDb Is Nothing Then s_sBuiltDb = sFile & ".built" : File.Copy(sFile, s_sBuiltDb)
        guid = System.Guid.NewGuid()
        ht("dm_guid") = guid : ht("data_manager_type") = CInt(eType) : ht("enable_data_manager") = True
        Return New cExternalDataManager(modDatabase.GlobalDb(), New List(Of Hashtable) From {ht}, Nothing, 0, 0)
    End Function

    ' A small photo as outside systems hand them out.
    Function Jpeg() As Byte()
        Using bmp As New Bitmap(8, 8), ms As New MemoryStream
            bmp.Save(ms, Imaging.ImageFormat.Jpeg)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' A query that gives Nothing fails the test at once, with sErr as the message.
    ''' </summary>
    Function Rows(sSQL As String) As DataTable
        Dim sErr As String = ""
        Rows = modDatabase.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
        Assert.True(Rows IsNot Nothing, sErr)
    End Function

    ' Mono's TLS reads trust from the user's store that cert-sync fills: the HTTPS stand-ins' standin.pfx goes in there
    ' for a test, and its entries go again afterwards.
    Private Function StandInCert() As X509Certificate2
        Return New X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "standin.pfx"), "")
    End Function

    Sub TrustStandInCert()
        Dim sPem = Path.Combine(Path.GetTempPath(), "dm_standin.pem")
        ' Writes the certificate as PEM: the DER bytes in base64, broken into lines, between the
        ' BEGIN and END markers.
        File.WriteAllText(sPem, "-----BEGIN CERTIFICATE-----" & vbLf & Convert.ToBase64String(StandInCert().RawData, Base64FormattingOptions.InsertLineBreaks) & vbLf & "-----END CERTIFICATE-----" & vbLf)
        ' cert-sync adds the certificate to the current user's store. Waiting for the process to
        ' exit puts the trust in place before the test makes its first HTTPS call.
        Process.Start(New ProcessStartInfo("cert-sync", "--quiet --user " & sPem) With {.UseShellExecute = False}).WaitForExit()
    End Sub

    Sub UntrustStandInCert()
        Dim baCert = StandInCert().RawData, sB64 = Convert.ToBase64String(baCert)
        Dim sTrust = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".config/.mono")
        For Each sFile In Directory.GetFiles(sTrust, "*", SearchOption.AllDirectories)
            ' AndAlso binds tighter than OrElse. A file is deleted if it is a ".0" file whose
            ' text, with line feeds removed, holds the first 200 base64 characters of the
            ' certificate, or a ".cer" file byte-equal to it.
            If sFile.EndsWith(".0") AndAlso File.ReadAllText(sFile).Replace(vbLf, "").Contains(sB64.Substring(0, 200)) OrElse
               sFile.EndsWith(".cer") AndAlso File.ReadAllBytes(sFile).SequenceEqual(baCert) Then File.Delete(sFile)
        Next
    End Sub

    ' Plays the user of a plug-in's setup form: once it shows, fills the named text boxes and clicks the named buttons ("," between them), in turn.
    Function RunSetupForm(dm As IDataManager, dicText As Dictionary(Of String, String), sButton As String) As DialogResult
        ' The timer starts before ShowSettingsForm, because the filling is done from its ticks
        ' while the settings form is up.
        Dim tmr As New Timer With {.Interval = 200}
        AddHandler tmr.Tick, Sub()
                                 For Each f As Form In Application.OpenForms
                                     ' Only a modal form counts. The timer stops at the first one,
                                     ' so the boxes are filled and the buttons clicked once.
                                     If f.Modal Then
                                         tmr.Stop()
                                         For Each kv In dicText
                                             ' Find also searches child controls and the first
                                             ' match is used, so a box inside a panel is found.
                                             f.Controls.Find(kv.Key, True)(0).Text = kv.Value
                                         Next
                                         For Each sBtn In sButton.Split(","c)
                                             CType(f.Controls.Find(sBtn, True)(0), Button).PerformClick()
                                         Next
                                         Exit For
                                     End If
                                 Next
                             End Sub
        tmr.Start()
        RunSetupForm = dm.ShowSettingsForm()
        tmr.Dispose()
    End Function
End Module

Public Class VerkadaDataManagerTests
    Implements IDisposable

    ''' <summary>
    ''' Base port. The tests add the offsets 0, 1, 3, 4 and 5, so no two of them start a host on the
    ''' same port.
    ''' </summary>
    Private Const PORT As Integer = 21200

    ''' <summary>
    ''' xUnit makes a new instance for each test, so the certificate is trusted before every test
    ''' and removed after it by Dispose.
    ''' </summary>
    Public Sub New()
        TrustStandInCert()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        UntrustStandInCert()
    End Sub

    ' Two people with a card each (Ada with a photo), two doors, one access level holding both doors and Ada's group.
    Private Shared Function Seed() As JObject
        ' The api_key matches the one in Settings. The second person's card is inactive and has no
        ' groups, and level L1 joins group g1 with both doors. The one event, five minutes old, is
        ' the first person's accepted card at d1, with input "12|1001": the seed card's facility
        ' code and number joined by a bar.
        Return JObject.Parse("{""api_key"":""k-1"",
            ""access_members"":[
              {""user_id"":""u1"",""full_name"":""Ada Lovelace"",""email"":""ada@example.org"",""has_profile_photo"":true,""photo"":""" & Convert.ToBase64String(Jpeg()) & """,
               ""cards"":[{""card_id"":""c1"",""card_number"":""1001"",""facility_code"":""12"",""active"":true}],""access_groups"":[{""group_id"":""g1""}]},
              {""user_id"":""u2"",""full_name"":""Alan Turing"",""has_profile_photo"":false,
               ""cards"":[{""card_id"":""c2"",""card_number"":""1002"",""facility_code"":""12"",""active"":false}],""access_groups"":[]}],
            ""doors"":[{""door_id"":""d1"",""name"":""Front"",""acu_id"":""a1"",""acu_name"":""ACU 1""},{""door_id"":""d2"",""name"":""Back"",""acu_id"":""a1"",""acu_name"":""ACU 2""}],
            ""access_levels"":[{""access_level_id"":""L1"",""name"":""Staff"",""access_groups"":[""g1""],""doors"":[""d1"",""d2""]}],
            ""events"":[{""timestamp"":""" & DateTime.UtcNow.AddMinutes(-5).ToString("o") & """,""event_type"":""door_keycard_entered_accepted"",
                         ""event_info"":{""entityId"":""d1"",""userId"":""u1"",""userName"":""Ada Lovelace"",""accepted"":true,""inputValue"":""12|1001""}}]}")
    End Function

    Private Shared Function Settings(iPort As Integer) As Hashtable
        Return New Hashtable From {{"api_host", "localhost:" & iPort}, {"api_key", "k-1"}, {"sync_dm_activities", True}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.VERKADA)), IDataManager)
        Dim guid As Guid
        StartDataManager(DATAMANAGER_TYPE.VERKADA, New Hashtable, guid)
        dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"api_host", "old.example"}}, modDatabase.GlobalDb())
        ' Page size is typed as text and comes back as the string "20" under page_size.
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtAPIHost", "http://localhost:" & PORT}, {"txtAPIKey", "k-9"}, {"txtPageSize", "20"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        Assert.Equal("http://localhost:" & PORT, ht("api_host"))
        Assert.Equal("k-9", ht("api_key"))
        Assert.Equal("20", ht("page_size"))
    End Sub

    ' Once without and once with an id prefix (stored ids carry it; the API's user ids do not).
    <Theory>
    <InlineData("", 0)>
    <InlineData("VK_", 4)>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndDoorsIntoTheProgramDatabase(p As String, iPort As Integer)
        Dim host As New cVerkadaStandIn(Seed())
        ' Once started, the host is stopped by Finally even when an assertion fails.
        host.Start(PORT + iPort)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + iPort)
            ' The setting is the prefix without its underscore: "VK_" gives "VK". Stored ids
            ' reading "VK_u1" then show that the plug-in adds the underscore itself.
            If p <> "" Then ht("id_prefix") = p.TrimEnd("_"c)
            Dim edm = StartDataManager(DATAMANAGER_TYPE.VERKADA, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal({"Ada Lovelace", "Alan Turing"}, Rows("SELECT first_name || ' ' || last_name AS n FROM users WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("n"))))
            Dim dtBadges = Rows("SELECT b.badge_no, b.invalid, u.external_id FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no")
            Assert.Equal(String.Format("1001 {0}u1;1002 {0}u2", p), String.Join(";", dtBadges.Rows.Cast(Of DataRow)().Select(Function(r) r("badge_no") & " " & r("external_id"))))
            Assert.Equal(1, Rows("SELECT p.id FROM pictures p JOIN users u ON u.id = p.user_id WHERE u.external_id = '" & p & "u1'").Rows.Count)
            Assert.Equal(2, Rows(String.Format("SELECT id FROM doors WHERE external_id IN ('{0}d1','{0}d2')", p)).Rows.Count)
            ' Each door yields both a door and a reader under the door's id.
            Assert.Equal(2, Rows(String.Format("SELECT id FROM readers WHERE external_id IN ('{0}d1','{0}d2')", p)).Rows.Count)
            Assert.Equal("Staff", Rows("SELECT name FROM groups WHERE external_id = '" & p & "L1'").Rows(0)(0))
            Assert.Equal(1, Rows("SELECT gu.id FROM groups_users gu JOIN users u ON u.id = gu.user_id WHERE u.external_id = '" & p & "u1'").Rows.Count)
            ' The level's two doors are linked to its group through their readers, with one live
            ' row each.
            Assert.Equal(String.Format("Staff {0}d1;Staff {0}d2", p), String.Join(";", Rows("SELECT g.name, r.external_id FROM groups_readers gr JOIN groups g ON g.id = gr.group_id JOIN readers r ON r.id = gr.reader_id WHERE gr.deleted_at IS NULL ORDER BY r.external_id").Rows.Cast(Of DataRow)().Select(Function(r) r(0) & " " & r(1))))
            ' A second sync with nothing changed at the host leaves the access level's doors untouched.
            Dim sBefore = String.Join(";", Rows("SELECT updated_at FROM groups_readers ORDER BY id").Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString()))
            Threading.Thread.Sleep(20)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' The first read takes every row and this one only live rows, so equal text also means
            ' no link was removed.
            Assert.Equal(sBefore, String.Join(";", Rows("SELECT updated_at FROM groups_readers WHERE deleted_at IS NULL ORDER BY id").Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString())))
        Finally
            host.Stop()
        End Try
    End Sub

    <Theory>
    <InlineData("", 3)>
    <InlineData("VK_", 5)>
    Public Sub ActivitySyncBringsTheDoorEventsOfTheCloud(p As String, iPort As Integer)
        Dim host As New cVerkadaStandIn(Seed())
        host.Start(PORT + iPort)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + iPort)
            If p <> "" Then ht("id_prefix") = p.TrimEnd("_"c)
            Dim edm = StartDataManager(DATAMANAGER_TYPE.VERKADA, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' An earlier event that cannot be mapped (the facility part of its input value is no number) holds back none of the others.
            CType(host.Store("events"), JArray).Insert(0, JObject.Parse("{""timestamp"":""" & DateTime.UtcNow.AddMinutes(-6).ToString("o") & """,""event_type"":""door_keycard_entered_accepted"",
                ""event_info"":{""entityId"":""d2"",""userId"":""u2"",""accepted"":true,""inputValue"":""HID|1002""}}"))
            Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
            Dim dt = Rows("SELECT a.entry_granted, u.external_id, r.external_id AS reader, b.badge_no FROM badge_activities a JOIN users u ON u.id = a.user_id LEFT JOIN readers r ON r.id = a.reader_id LEFT JOIN badges b ON b.id = a.badge_id")
            ' Exactly one row: the first person's event made it in, and the unmappable one added
            ' nothing to the join.
            Assert.Equal(1, dt.Rows.Count)
            Assert.Equal(String.Format("{0}u1 {0}d1 1001", p), dt.Rows(0)("external_id") & " " & dt.Rows(0)("reader").ToString() & " " & dt.Rows(0)("badge_no").ToString())
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDownOrRefusesTheKey()
        Dim host As New cVerkadaStandIn(Seed())
        host.Start(PORT + 1)
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.VERKADA, Settings(PORT + 1), guid)
        Try
            Assert.True(edm.GetConnectedStatus(guid, ""))
            ' The host now expects another key, so the configured k-1 is refused.
            host.Store("api_key") = "other"
            Assert.False(edm.GetConnectedStatus(guid, ""))
        Finally
            host.Stop()
        End Try
        ' After Stop nothing listens on the port, which must also read as not connected.
        Assert.False(edm.GetConnectedStatus(guid, ""))
    End Sub

End Class
