Imports DataManagerBase
Imports IDenticard.APIClient
Imports Ralvaria.DatabaseSync
Imports XPressEntryServicesHost
Imports Xunit

' 044's sync reads the PremiSys SQL Server database (not available here); its setup form and its link to the PremiSys
' API (through the IDenticard SDK stand-in) are tested.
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

End Class
