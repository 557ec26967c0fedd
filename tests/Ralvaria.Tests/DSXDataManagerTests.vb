Imports DataManagerBase
Imports Xunit
Imports Ralvaria.Tests.SQLImportDataManagerTests

' The DSX host is a SQL Server (AcsData/AcsLog, T-SQL on [dbo] tables), which does not run here: the form and the
' status check run for real, against a SQL Server address where nothing listens.
Public Class DSXDataManagerTests

    Private Const S_DOWN As String = "Server=127.0.0.1,42390;Database=AcsData;User Id=xpe;Password=@Password;Connect Timeout=3"

    <Fact>
    Public Sub SetupFormTestsTheConnectionAndSavesTheSettings()
        NewDatabases()
        Dim dm = NewDataManager(DATAMANAGER_TYPE.DSX, New Hashtable From {{"DSXImagesPerQuery", 200}})
        Dim sResult As String = ""
        Using WhenShown(Of DSXDataManagerPlugin.frmDSXDataManager)(
            Sub(f)
                Assert.Equal(200D, f.nudImagesPerQuery.Value)
                f.txtDSXDbConnectionString.Text = S_DOWN
                f.txtDSXConnStrPassword.Text = "secret"
                f.chkDownloadPictures.Checked = True
                f.btnTestConnect.PerformClick()
                sResult = f.txtResult.Text
                f.btnSaveAndClose.PerformClick()
            End Sub)
            Assert.Equal(DialogResult.OK, dm.ShowSettingsForm())
        End Using
        Assert.StartsWith("Failed to connect", sResult)
        Dim ht = dm.GetSettings()
        Assert.Equal({S_DOWN, "secret", "True", "200"}, {"DSXDbConnectionString", "DSXConnStringPassword", "DSXDownloadPictures", "DSXImagesPerQuery"}.Select(Function(s) CStr(ht(s))))
    End Sub

    <Fact>
    Public Sub GetStatusReportsADatabaseThatIsDown()
        NewDatabases()
        Dim dm = NewDataManager(DATAMANAGER_TYPE.DSX, New Hashtable From {{"DSXDbConnectionString", S_DOWN}, {"DSXConnStringPassword", "secret"}})
        Dim sErr As String = ""
        Assert.False(dm.GetStatus(sErr))
        Assert.Contains("Failed to connect to database", sErr)
    End Sub

End Class
