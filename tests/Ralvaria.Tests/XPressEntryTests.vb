Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Serialization
Imports System.Threading
Imports Ralvaria.RFID
Imports XPressEntry
Imports Xunit

Public Class XPressEntryTests

    <Fact>
    Public Sub LicenseCheck_RefusesEveryFileAndKey()
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "XPressEntry.lic")
        File.WriteAllText(sFile, "Company=Test" & vbCrLf & "Feature = Readers-5")
        Assert.False(modXPressEntryLicense.LicenseCheck(sFile))
        Assert.False(modXPressEntryLicense.g_bLicenseValid)
        Assert.Equal("", modXPressEntryLicense.g_sLicenseCompany)
        Assert.False(modXPressEntryLicense.LicenseCheck(sFile & ".missing"))
        Assert.False(modXPressEntryLicense.LicenseDataCheck("ABCD-1234-EFGH"))
        Assert.False(modXPressEntryLicense.g_bLicenseValid)
    End Sub

    ' The settings a client saves reach the service over WCF with the names of the changed settings.
    <Fact>
    Public Sub Settings_CarryTheirChangesAcrossTheWire()
        Dim settings As New cSettingsVariables
        Dim sErr As String = ""
        settings.m_bloading = True
        settings.SSLEnabled = False
        settings.XPressEntryServerSSLPort = 30001
        settings.m_bloading = False
        Assert.False(settings.DeserializeHash(sErr))

        settings.SSLEnabled = True
        Assert.True(settings.SerializeHash(sErr))
        Dim ser As New DataContractSerializer(GetType(SettingsData))
        Dim ms As New MemoryStream
        ser.WriteObject(ms, New SettingsData(settings))
        ms.Position = 0
        Dim received As cSettingsVariables = CType(ser.ReadObject(ms), SettingsData).Settings

        Assert.True(received.DeserializeHash(sErr))
        Assert.True(received.GetChangedSettings.ContainsKey("SSLEnabled"))
        Assert.False(received.GetChangedSettings.ContainsKey("XPressEntryServerSSLPort"))
        Assert.True(received.SSLEnabled)
    End Sub

    ' A reader is Connected while its TCP peer listens and TryingToConnect once the link drops.
    <Fact>
    Public Sub RFIDManager_ReportsReaderConnection()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim iPort As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim mgr As New modRFIDManager.cRFIDManager(Nothing, 5, RFID_FILTER_MODE.Deduplicate, Nothing, 1000, 50, 3, 2, 0.5D, 1000, False, 1, 0, False)
        Dim iPersonelRequests As Integer = 0
        AddHandler mgr.SetPersonelToMatch, Sub() iPersonelRequests += 1
        mgr.Start()
        Dim info As New modXPEXPTSharedRFID.RFIDReaderInfo With {.iRFIDReaderID = 7, .sReaderName = "Gate", .bEnabled = True, .iConnectionType = 0,
            .sIPAddress = "127.0.0.1", .iTCPPort = iPort, .iKeepAliveTimeout = 200, .iTypeId = RFID_READER_TYPES.Impinj}
        Dim lNew = mgr.UpdateOrCreateReaderThreadsFromDatabase(New List(Of modXPEXPTSharedRFID.RFIDReaderInfo) From {info}, False)
        Assert.Single(lNew)
        Dim peer As TcpClient = listener.AcceptTcpClient()
        Dim sIP As String = ""
        Assert.True(WaitFor(Function() mgr.GetReaderState(7, sIP) = RFIDReaderStatus.Connected))
        Assert.Equal("127.0.0.1:" & iPort, sIP)
        Assert.Equal(2, iPersonelRequests)

        peer.Close()
        listener.Stop()
        Assert.True(WaitFor(Function() mgr.GetReaderState(7, sIP) = RFIDReaderStatus.TryingToConnect))
        mgr.Dispose()
        Assert.Equal(-1, mgr.GetReaderState(7, sIP))
    End Sub

    Private Shared Function WaitFor(f As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To 50
            If f() Then Return True
            Thread.Sleep(100)
        Next
        Return False
    End Function

End Class
