' Exercises three XPressEntry pieces without any data manager. The first is the license check,
' which must refuse every file and key. The second is change tracking in cSettingsVariables across
' a DataContractSerializer round trip. The third is how cRFIDManager reports reader connection
' states against a loopback TCP listener. Each RFID test creates and starts a manager, hands it
' reader records, accepts the reader's connection, drops the peer, and polls GetReaderState
' through WaitFor until the state changes; Dispose then ends the manager.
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
        ' A file with key=value content, a missing file and a literal key are all refused, and
        ' g_bLicenseValid stays False after each refusal.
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
        ' Assignments made while m_bloading is True are not counted as changes, so DeserializeHash
        ' returns False at first. Only the SSLEnabled assignment made after loading is counted.
        settings.m_bloading = True
        settings.SSLEnabled = False
        settings.XPressEntryServerSSLPort = 30001
        settings.m_bloading = False
        Assert.False(settings.DeserializeHash(sErr))

        settings.SSLEnabled = True
        Assert.True(settings.SerializeHash(sErr))
        Dim ser As New DataContractSerializer(GetType(SettingsData))
        Dim ms As New MemoryStream
        ' SettingsData wraps the settings for the serializer. Reading back from position 0 yields
        ' the copy a receiving service would get, whose changed-settings set must survive the
        ' trip.
        ser.WriteObject(ms, New SettingsData(settings))
        ms.Position = 0
        Dim received As cSettingsVariables = CType(ser.ReadObject(ms), SettingsData).Settings

        Assert.True(received.DeserializeHash(sErr))
        Assert.True(received.GetChangedSettings.ContainsKey("SSLEnabled"))
        Assert.False(received.GetChangedSettings.ContainsKey("XPressEntryServerSSLPort"))
        Assert.True(received.SSLEnabled)
    End Sub

    ' A reader is CONNECTED while its TCP peer listens and Try_Connect once the link drops.
    <Fact>
    Public Sub RFIDManager_ReportsReaderConnection()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' Port 0 lets the OS pick a free port, which is read back from LocalEndpoint.
        Dim iPort As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim mgr As New modRFIDManager.cRFIDManager(Nothing, 5, RFID_FILTER_MODE.Deduplicate, Nothing, 1000, 50, 3, 2, 0.5D, 1000, False, 1, 0, False)
        Dim iPersonelRequests As Integer = 0
        AddHandler mgr.SetPersonelToMatch, Sub() iPersonelRequests += 1
        mgr.Start()
        Dim info As New modXPEXPTSharedRFID.RFIDReaderInfo With {.iRFIDReaderID = 7, .sReaderName = "Gate", .bEnabled = True, .iConnectionType = 0,
            .sIPAddress = "127.0.0.1", .iTCPPort = iPort, .iKeepAliveTimeout = 200, .iTypeId = RFID_READER_TYPES.Impinj}
        ' One new reader record yields one new reader, which connects out to the listener;
        ' AcceptTcpClient blocks until that connection arrives.
        Dim lNew = mgr.UpdateOrCreateReaderThreadsFromDatabase(New List(Of modXPEXPTSharedRFID.RFIDReaderInfo) From {info}, False)
        Assert.Single(lNew)
        Dim peer As TcpClient = listener.AcceptTcpClient()
        Dim sIP As String = ""
        Assert.True(WaitFor(Function() mgr.GetReaderState(7, sIP) = ConnectionStatus.CONNECTED))
        Assert.Equal("127.0.0.1:" & iPort, sIP)
        ' Two SetPersonelToMatch requests are expected by the time the reader reports CONNECTED.
        Assert.Equal(2, iPersonelRequests)

        peer.Close()
        listener.Stop()
        ' With iKeepAliveTimeout at 200 ms, the dropped peer is noticed within WaitFor's window
        ' and the reader returns to Try_Connect. After Dispose the reader is unknown and
        ' GetReaderState returns -1.
        Assert.True(WaitFor(Function() mgr.GetReaderState(7, sIP) = ConnectionStatus.Try_Connect))
        mgr.Dispose()
        Assert.Equal(-1, mgr.GetReaderState(7, sIP))
    End Sub

    ' A device's stream dropping makes the readers listed under its serial (rfid_readers.mac_address) report their link at once.
    <Fact>
    Public Sub RFIDManager_UpdateConnectedStatusChecksTheDevicesReaders()
        Dim db As New Ralvaria.Utilities.cDb("Data Source=" & Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".db3"), "System.Data.SQLite")
        db.ExecuteNonQuery("CREATE TABLE rfid_readers (id INTEGER PRIMARY KEY, mac_address VARCHAR(255), deleted_at TICKS)")
        db.ExecuteNonQuery("INSERT INTO rfid_readers (id, mac_address) VALUES (3, 'SN-1')")
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim mgr As New modRFIDManager.cRFIDManager(db, 5, RFID_FILTER_MODE.Deduplicate, Nothing, 1000, 50, 3, 2, 0.5D, 1000, False, 1, 0, False)
        ' Constructing the manager publishes it as modRFID.g_cXPERFID, and Dispose clears it
        ' again, as the last assertion checks.
        Assert.Same(mgr, modRFID.g_cXPERFID)
        mgr.Start()
        mgr.UpdateOrCreateReaderThreadsFromDatabase(New List(Of modXPEXPTSharedRFID.RFIDReaderInfo) From {New modXPEXPTSharedRFID.RFIDReaderInfo With {
            .iRFIDReaderID = 3, .bEnabled = True, .iConnectionType = 0, .sIPAddress = "127.0.0.1", .iTCPPort = CType(listener.LocalEndpoint, IPEndPoint).Port, .iKeepAliveTimeout = 60000}}, False)
        Dim peer As TcpClient = listener.AcceptTcpClient()
        Dim sIP As String = ""
        Assert.True(WaitFor(Function() mgr.GetReaderState(3, sIP) = ConnectionStatus.CONNECTED))
        peer.Close()
        listener.Stop()
        Thread.Sleep(300)
        ' SN-2 matches no rfid_readers row, so reader 3 stays CONNECTED. SN-1 is reader 3's
        ' mac_address, so that call makes reader 3 check its link, which reports Try_Connect.
        modRFID.g_cXPERFID.UpdateConnectedStatus("SN-2")
        Assert.Equal(CInt(ConnectionStatus.CONNECTED), mgr.GetReaderState(3, sIP))
        modRFID.g_cXPERFID.UpdateConnectedStatus("SN-1")
        Assert.Equal(CInt(ConnectionStatus.Try_Connect), mgr.GetReaderState(3, sIP))
        mgr.Dispose()
        Assert.Null(modRFID.g_cXPERFID)
    End Sub

    ''' <summary>
    ''' Polls f every 100 ms, up to 50 times (about 5 seconds). Returns True as soon as f holds and
    ''' False on timeout.
    ''' </summary>
    Private Shared Function WaitFor(f As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To 50
            If f() Then Return True
            Thread.Sleep(100)
        Next
        Return False
    End Function

End Class
