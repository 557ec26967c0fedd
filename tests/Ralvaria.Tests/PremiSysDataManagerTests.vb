Imports System.IO
Imports DataManagerBase
Imports IDenticard.API.Objects
Imports IDenticard.APIClient
Imports IDenticard.Common.DataContracts
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.DatabaseSync
Imports XPressEntryServicesHost
Imports Xunit

' 044 reads the PremiSys API through the IDenticard SDK stand-in, and its group readers, journals and last accesses
' from the PremiSys SQL Server databases: the SqlServerTds stand-in, seeded from stubs/SqlServerTds/Seeds/PremiSys.sql
' and PremiSys_CardHolders.sql.
Public Class PremiSysDataManagerTests

    Private Shared Function Settings() As Hashtable
        Return New Hashtable From {{"server_ip", "premisys.test"}, {"query_port", "8001"}, {"data_port", "8002"}, {"transaction_port", "8003"}, {"username", "admin"}, {"password", "pw"}, {"timezoneinfo", "UTC"}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.PREMISYS)), IDataManager)
        Dim guid As Guid
        StartDataManager(DATAMANAGER_TYPE.PREMISYS, Settings(), guid)
        dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"timezoneinfo", "UTC"}}, modDatabase.GlobalDb())
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtServerIP", "localhost"}, {"txtQueryPort", "8001"}, {"txtUserName", "admin"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        Assert.Equal("localhost", ht("server_ip"))
        Assert.Equal("8001", ht("query_port"))
        Assert.Equal("admin", ht("username"))
    End Sub

    <Fact>
    Public Sub GetStatusReportsAServerThatRefusesTheLoginOrIsDown()
        Dim srv As New cIDenticardServer
        srv.Logins("admin") = "pw"
        srv.Start("premisys.test")
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.PREMISYS, Settings(), guid)
        Assert.True(edm.GetConnectedStatus(guid, ""))
        srv.Logins("admin") = "changed"
        Assert.False(edm.GetConnectedStatus(guid, ""))
        srv.Stop()
        Assert.ThrowsAny(Of ServiceModel.EndpointNotFoundException)(Function() edm.GetConnectedStatus(guid, ""))
    End Sub

    <Fact>
    Public Sub GroupReadersJournalsAndOccupancyComeFromThePremiSysDatabase()
        Dim srv As New cIDenticardServer
        srv.Logins("admin") = "pw"
        srv.AccessGroups.Add(New IDAccessGroup With {.AccessGroupID = 10, .SiteID = 1, .Name = "Staff"})
        srv.Zones(50) = "Street" : srv.Zones(51) = "Yard" : srv.TimeZones(40) = "Always"
        srv.Readers(31) = "Gate In" : srv.Readers(32) = "Gate Out"
        srv.Doors(30) = New Door With {.Node = New Node With {.NodeId = 30, .Name = "Gate"}, .ReaderReaderId = 31, .AltReaderReaderId = 32, .AntiPassbackAreaInId = 50, .AntiPassbackAreaToId = 51}
        srv.CardHolders.Add(New IDCardHolder With {.CardHolderID = 7, .FirstName = "Ada", .LastName = "Lovelace"})
        srv.Full.Tables("Cardholders").Rows.Add(7, DBNull.Value, DBNull.Value)
        srv.Full.Tables("Cardholder_Card").Rows.Add(7, "707", Date.Today, DBNull.Value, True)
        srv.CardGroups.Add(Tuple.Create(7, 707L, 10))
        srv.Start("premisys.test")
        Dim server As New SqlServerTds.TdsServer(0, Path.Combine(Path.GetTempPath(), "premisys_" & System.Guid.NewGuid().ToString("N")))
        Dim sSeeds = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Seeds")
        server.Seed("PremiSys", Path.Combine(sSeeds, "PremiSys.sql"))
        server.Seed("CardHolders", Path.Combine(sSeeds, "PremiSys_CardHolders.sql"))
        Dim ht = Settings()
        For Each kv In {"enabledbconnection=True", "dbserver=127.0.0.1," & server.Port, "dbname=PremiSys", "dbuser=sa", "dbpassword=pw", "pull_data_manager_occupancy=True"}
            ht(kv.Split("="c)(0)) = kv.Split("="c)(1)
        Next
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.PREMISYS, ht, guid)
        Dim dm = edm.GetInternalDM(guid)
        dm.StartWatchingTables()
        Try
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            srv.CardHolders.Add(New IDCardHolder With {.CardHolderID = 8, .FirstName = "Alan", .LastName = "Turing"})
            srv.Full.Tables("Cardholders").Rows.Add(8, DBNull.Value, DBNull.Value)
            srv.Full.Tables("Cardholder_Card").Rows.Add(8, "808", Date.Today, DBNull.Value, True)
            Assert.True(edm.RunSyncNow(guid, SyncType.PartialDataSync))
            Assert.Equal("Staff Gate Out Always", Bosch5DataManagerTests.WaitFor("SELECT g.name, r.name, t.name FROM groups_readers gr JOIN groups g ON g.id = gr.group_id JOIN readers r ON r.id = gr.reader_id JOIN timezones t ON t.id = gr.timezone_id", "Staff Gate Out Always"))
            Assert.Equal("707 Lovelace;808 Turing", Bosch5DataManagerTests.WaitFor("SELECT b.badge_no, u.last_name FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no", "707 Lovelace;808 Turing"))
            Assert.True(edm.RunSyncNow(guid, SyncType.OccupancySync))
            Assert.Equal("Lovelace Yard Gate In", Bosch5DataManagerTests.WaitFor("SELECT u.last_name, z.name, r.name FROM user_occupancy o JOIN users u ON u.id = o.id JOIN zones z ON z.id = o.current_zone_id JOIN readers r ON r.id = o.last_seen_reader_id", "Lovelace Yard Gate In"))
        Finally
            dm.StopWatchingTables()
            srv.Stop()
            server.Dispose()
        End Try
    End Sub

End Class
