Imports DataManagerBase
Imports Xunit
Imports Ralvaria.Tests.SQLImportDataManagerTests

' The AMAG host is a SQL Server (T-SQL on its own databases), which does not run here: the form and the status
' check run for real, against a SQL Server address where nothing listens.
Public Class AmagDataManagerTests

    Private Const S_DOWN As String = "Server=127.0.0.1,41611;Database=multiMAX;User Id=xpe;Password=@Password;Connect Timeout=3"

    <Fact>
    Public Sub SetupFormTestsTheConnectionAndSavesTheSettings()
        NewDatabases()
        Dim dm = NewDataManager(DATAMANAGER_TYPE.AMAG, New Hashtable From {{"SoftwareEdition", 3}, {"FilterLostBadges", True}})
        Dim sStatus As String = ""
        Using WhenShown(Of AmagDataManagerPlugin.frmAMAGDMSetupNew)(
            Sub(f)
                Assert.Equal(3D, CType(f.m_dicFields("SoftwareEdition"), NumericUpDown).Value)
                f.m_dicFields("DbConnectionString").Text = S_DOWN
                f.m_dicFields("ConnStringPassword").Text = "secret"
                CType(f.m_dicFields("HoursBefore"), NumericUpDown).Value = 4
                f.btnTestConnect.PerformClick()
                sStatus = f.lblStatus.Text
                f.btnOK.PerformClick()
            End Sub)
            Assert.Equal(DialogResult.OK, dm.ShowSettingsForm())
        End Using
        Assert.Contains("Connection Failure!", sStatus)
        Dim ht = dm.GetSettings()
        Assert.Equal({S_DOWN, "secret", "3", "4", "True"}, {"DbConnectionString", "ConnStringPassword", "SoftwareEdition", "HoursBefore", "FilterLostBadges"}.Select(Function(s) CStr(ht(s))))
    End Sub

    <Fact>
    Public Sub GetStatusReportsADatabaseThatIsDown()
        NewDatabases()
        Dim dm = NewDataManager(DATAMANAGER_TYPE.AMAG, New Hashtable From {{"DbConnectionString", S_DOWN}, {"ConnStringPassword", "secret"}})
        Dim sErr As String = ""
        Assert.False(dm.GetStatus(sErr))
        Assert.Contains("Failed to connect to database", sErr)
    End Sub

End Class
