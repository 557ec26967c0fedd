' Tests the PREMISYS data manager against cIDenticardServer, which the test fills before Start.
' Its Logins, CardHolders, AccessGroups, CardGroups, Zones, Readers and Doors, together with the
' Cardholders and Cardholder_Card tables of Full, are filled this way. One test adds a
' SqlServerTds.TdsServer seeded from SQL scripts for the database-backed data. Every test starts
' the manager with Settings naming host premisys.test on three ports, and reads results with
' Bosch5DataManagerTests.WaitFor. Servers are stopped in Finally blocks, except in the status
' test, where stopping is the point.
Imports System.IO
Imports DataManagerBase
Imports IDenticard.API.Objects
Imports IDenticard.APIClient
Imports IDenticard.APIClient.TransactionAPI
Imports IDenticard.Common.DataContracts
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

' 044 reads the PremiSys API through the IDenticard SDK stand-in, and its group readers, journals and last accesses
' from the PremiSys SQL Server databases: the SqlServerTds stand-in, seeded from stubs/SqlServerTds/Seeds/PremiSys.sql
' and PremiSys_CardHolders.sql.
Public Class PremiSysDataManagerTests

    ''' <summary>
    ''' The three ports serve query, data and transaction calls, and timezoneinfo "UTC" sets how
    ''' times are read.
    ''' </summary>
    Private Shared Function Settings() As Hashtable
        Return New Hashtable From {{"server_ip", "premisys.test"}, {"query_port", "8001"}, {"data_port", "8002"}, {"transaction_port", "8003"}, {"username", "admin"}, {"password", "pw"}, {"timezoneinfo", "UTC"}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        ' The form is shown on a second instance of the manager type. StartDataManager runs only
        ' to obtain a guid, and SetSettings hands that guid and the program database to this
        ' instance.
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

    ' A full sync through the API with an id prefix, as a second data manager has: badges, picture, group users and the
    ' door find their user, group, zones and reader by the prefixed ids, and so does a watched card transaction.
    <Fact>
    Public Sub FullSyncWithAnIdPrefixLinksBadgesGroupsDoorsAndTransactions()
        Dim srv As New cIDenticardServer
        ' Logins maps a user name to its password. The status test changes it to refuse the login.
        srv.Logins("admin") = "pw"
        srv.CardHolders.Add(New IDCardHolder With {.CardHolderID = 7, .FirstName = "Ada", .LastName = "Lovelace"})
        srv.AccessGroups.Add(New IDAccessGroup With {.AccessGroupID = 3, .Name = "Staff"})
        ' Links holder 7, card 1001 and access group 3.
        srv.CardGroups.Add(Tuple.Create(7, 1001L, 3))
        ' Holder 7 gets a photo, and card "1001" is tied to holder 7 from today.
        srv.Full.Tables("Cardholders").Rows.Add(7, Jpeg(), DBNull.Value)
        srv.Full.Tables("Cardholder_Card").Rows.Add(7, "1001", Date.Today, DBNull.Value, True)
        srv.Zones(21) = "Street" : srv.Zones(22) = "Lab" : srv.Readers(31) = "Lab reader"
        ' Door 41 uses reader 31 and passes from area 21 (Street) into 22 (Lab). These become the
        ' door's zone_1 and zone_2.
        srv.Doors(41) = New Door With {.Node = New Node With {.NodeId = 41, .Name = "Lab door"}, .ReaderReaderId = 31, .AntiPassbackAreaInId = 21, .AntiPassbackAreaToId = 22}
        srv.Start("premisys.test")
        Try
            Dim guid As Guid
            Dim ht = Settings()
            ' "PS" makes the door's external id "PS_41". sync_dm_activities lets the watched
            ' transaction become a badge activity.
            ht("id_prefix") = "PS" : ht("sync_dm_activities") = True
            Dim edm = StartDataManager(DATAMANAGER_TYPE.PREMISYS, ht, guid)
            Assert.True(edm.GetConnectedStatus(guid, ""))
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal("1001 Lovelace Lovelace Staff", Bosch5DataManagerTests.WaitFor("SELECT b.badge_no, u.last_name, pu.last_name, g.name FROM badges b JOIN users u ON u.id = b.user_id " &
                "JOIN pictures p ON p.user_id = u.id JOIN users pu ON pu.picture_id = p.id JOIN groups_users gu ON gu.user_id = u.id JOIN groups g ON g.id = gu.group_id", "1001 Lovelace Lovelace Staff"))
            Assert.Equal("Street Lab Lab reader", Bosch5DataManagerTests.WaitFor("SELECT z1.name, z2.name, r.name FROM doors d JOIN zones z1 ON z1.id = d.zone_1_id JOIN zones z2 ON z2.id = d.zone_2_id " &
                "JOIN readers r ON r.id = d.external_entry_reader_id WHERE d.external_id = 'PS_41'", "Street Lab Lab reader"))
            Dim dm = edm.GetInternalDM(guid)
            dm.StartWatchingTables()
            ' SourceID "41" is the door's NodeId. The expected activity therefore shows the door's
            ' reader and the Lab zone it leads into.
            srv.AddTransaction(New TransactionDetails With {.Cardholder = New CardholderDetails With {.CardholderId = 7, .CardNumber = 1001, .FirstName = "Ada", .LastName = "Lovelace"},
                               .SourceID = "41", .SourceName = "Lab door", .Description = "Access Granted", .TransactionTime = Date.UtcNow, .GmtTime = Date.UtcNow})
            Assert.Equal("Lovelace Lab reader Lab", Bosch5DataManagerTests.WaitFor("SELECT u.last_name, r.name, z.name FROM badge_activities a JOIN users u ON u.id = a.user_id " &
                "JOIN readers r ON r.id = a.reader_id JOIN zones z ON z.id = a.zone_end_id", "Lovelace Lab reader Lab"))
            dm.StopWatchingTables()
        Finally
            srv.Stop()
        End Try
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
        ' Once the server is stopped, the status call throws EndpointNotFoundException instead of
        ' returning False.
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
        ' Port 0 lets the system choose a free port. server.Port then supplies it to dbserver
        ' below.
        Dim server As New SqlServerTds.TdsServer(0, Path.Combine(Path.GetTempPath(), "premisys_" & System.Guid.NewGuid().ToString("N")))
        Dim sSeeds = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Seeds")
        server.Seed("PremiSys", Path.Combine(sSeeds, "PremiSys.sql"))
        server.Seed("CardHolders", Path.Combine(sSeeds, "PremiSys_CardHolders.sql"))
        Dim ht = Settings()
        ' Each "key=value" pair is split on '=' into a setting. This turns on the database
        ' connection to the TDS server and the occupancy pull.
        For Each kv In {"enabledbconnection=True", "dbserver=127.0.0.1," & server.Port, "dbname=PremiSys", "dbuser=sa", "dbpassword=pw", "pull_data_manager_occupancy=True"}
            ht(kv.Split("="c)(0)) = kv.Split("="c)(1)
        Next
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.PREMISYS, ht, guid)
        Dim dm = edm.GetInternalDM(guid)
        ' Watching starts before the first sync, and the Finally block stops it.
        dm.StartWatchingTables()
        Try
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' Holder 8 is added only after the full sync, so card 808 can arrive only through the
            ' partial sync.
            srv.CardHolders.Add(New IDCardHolder With {.CardHolderID = 8, .FirstName = "Alan", .LastName = "Turing"})
            srv.Full.Tables("Cardholders").Rows.Add(8, DBNull.Value, DBNull.Value)
            srv.Full.Tables("Cardholder_Card").Rows.Add(8, "808", Date.Today, DBNull.Value, True)
            Assert.True(edm.RunSyncNow(guid, SyncType.PartialDataSync))
            ' Gate Out is the door's alternate reader, 32. This group-reader row comes from the
            ' seeded PremiSys database, since the server was given no group readers.
            Assert.Equal("Staff Gate Out Always", Bosch5DataManagerTests.WaitFor("SELECT g.name, r.name, t.name FROM groups_readers gr JOIN groups g ON g.id = gr.group_id JOIN readers r ON r.id = gr.reader_id JOIN timezones t ON t.id = gr.timezone_id", "Staff Gate Out Always"))
            Assert.Equal("707 Lovelace;808 Turing", Bosch5DataManagerTests.WaitFor("SELECT b.badge_no, u.last_name FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no", "707 Lovelace;808 Turing"))
            ' The occupancy sync places holder 7 in Yard, last seen at Gate In. Neither value was
            ' put in cIDenticardServer, so they come from the seeded databases.
            Assert.True(edm.RunSyncNow(guid, SyncType.OccupancySync))
            Assert.Equal("Lovelace Yard Gate In", Bosch5DataManagerTests.WaitFor("SELECT u.last_name, z.name, r.name FROM user_occupancy o JOIN users u ON u.id = o.id JOIN zones z ON z.id = o.current_zone_id JOIN readers r ON r.id = o.last_seen_reader_id", "Lovelace Yard Gate In"))
        Finally
            dm.StopWatchingTables()
            srv.Stop()
            server.Dispose()
        End Try
    End Sub

End Class
