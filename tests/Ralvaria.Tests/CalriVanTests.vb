Imports DataManagerBase
Imports Xunit
Imports Ralvaria.Tests.SQLImportDataManagerTests

' The Director host is a SQL Server (T-SQL views), which does not run here: the form and the status check run for
' real, against a SQL Server address where nothing listens.
Public Class CalriVanTests

    <Fact>
    Public Sub SetupFormTestsTheConnectionAndSavesTheSettings()
        NewDatabases()
        Dim dm = NewDataManager(DATAMANAGER_TYPE.TELTAVIO, New Hashtable From {{"users_per_query", 50}})
        Dim sResult As String = ""
        Using WhenShown(Of CalriVan.frmTeltavioDataManager)(
            Sub(f)
                f.txtSQLServerName.Text = "127.0.0.1"
                f.txtSQLServerInstance.Text = ""
                f.txtSQLServerPort.Text = "41612"
                f.txtDatabaseName.Text = "Director"
                f.chkPullSchedules.Checked = False
                f.btnTestConnect.PerformClick()
                sResult = f.txtResult.Text
                f.btnSaveAndExit.PerformClick()
            End Sub)
            Assert.Equal(DialogResult.OK, dm.ShowSettingsForm())
        End Using
        Assert.StartsWith("Failed to connect", sResult)
        Dim ht = dm.GetSettings()
        Assert.Equal({"50", "False"}, {CStr(ht("users_per_query")), CStr(ht("pull_schedules"))})
        Assert.Contains("127.0.0.1,41612", CStr(ht("connection_string")))
    End Sub

    <Fact>
    Public Sub GetStatusReportsADatabaseThatIsDown()
        NewDatabases()
        Dim dm = NewDataManager(DATAMANAGER_TYPE.TELTAVIO, New Hashtable From {{"connection_string", "Server=127.0.0.1,41612;Database=Director;User Id=xpe;Password=x;Connect Timeout=3"}})
        Dim sErr As String = ""
        Assert.False(dm.GetStatus(sErr))
        Assert.Contains("Failed to connect to database", sErr)
    End Sub

End Class
