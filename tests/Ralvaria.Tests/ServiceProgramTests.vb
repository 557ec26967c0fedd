Imports System.IO
Imports System.Runtime.Serialization
Imports System.ServiceModel.Dispatcher
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Utilities
Imports XPressEntry
Imports XPressEntryAPIServiceInterface
Imports XPressEntryServicesHost
Imports Xunit

Public Class ServiceProgramTests

    ' Execute on a new SQLite database that the tool's config file names: the licence refuses the host, so
    ' Execute fails with no host. Behind the check, a host Execute would start is stopped by Cleanup.
    <Fact>
    Public Sub ExecuteStopsAtTheLicenceAndCleanupStopsTheHost()
        Dim sFile = Path.Combine(Path.GetTempPath(), "xpe_svc_" & Guid.NewGuid().ToString("N") & ".db3")
        modDatabase.SetGlobalConnString("Data Source=" & sFile, modDatabase.DB_TYPES.SQLITE)
        modXpressEntry.g_Settings = Nothing
        Dim sErr As String = ""
        Assert.True(modDatabaseXPE.CreateDatabaseTables(sErr, Nothing, False), sErr)
        Dim sIni = modGeneral.GetAndCreateAppDataPath(True) & modGlobalXPEINI.GLOBAL_INI_FILENAME
        Dim sOld As String = If(File.Exists(sIni), File.ReadAllText(sIni), Nothing)
        Dim svc As New XPressEntryService.XPressEntryService()
        Try
            modGlobalXPEINI.CreateAndSaveGlobalINIIfNotExists(True, "0,Data Source=" & sFile & vbCrLf & "0," & vbCrLf, sErr)
            modDatabase.SetGlobalConnString("", modDatabase.DB_TYPES.UNSPECIFIED)
            Assert.False(svc.Execute(Nothing))
            Assert.Equal("Data Source=" & sFile, modDatabase.g_sConn)
            Assert.Null(modServiceOnly.oXPEService)
        Finally
            If sOld Is Nothing Then File.Delete(sIni) Else File.WriteAllText(sIni, sOld)
        End Try

        modServiceOnly.oXPEService = DirectCast(FormatterServices.GetUninitializedObject(GetType(cXPEServiceHost)), cXPEServiceHost)
        Dim sh = modServiceOnly.oXPEService.StartServiceHost(29999, "")
        Assert.NotNull(sh)
        Try
            For Each cd As ChannelDispatcher In sh.ChannelDispatchers
                For Each ed In cd.Endpoints
                    ed.DispatchRuntime.InstanceProvider = New ServicesHostTests.cUnlicensedInstances()
                Next
            Next
            Assert.True(modServiceOnly.oXPEService.StartServerAndClasses(sErr), sErr)
            Using client As New cXPressEntryAPIServiceInterface("localhost", "admin", "<DEFAULT_ADMIN_PASSWORD>", "ServiceProgramTests", False, "", False)
                Assert.True(client.CheckServiceConnection(True, sErr) = CONNECTION_STATUS.SERVICE_CONNECTED, sErr)
            End Using
        Finally
            svc.Cleanup()
            modServiceOnly.oXPEService = Nothing
        End Try
        Using client As New cXPressEntryAPIServiceInterface("localhost", "admin", "", "ServiceProgramTests", False, "", False)
            Assert.False(client.CheckServiceConnection(True, sErr) = CONNECTION_STATUS.SERVICE_CONNECTED)
        End Using
    End Sub

End Class
