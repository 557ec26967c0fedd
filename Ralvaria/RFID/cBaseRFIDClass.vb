' Runs one background thread per reader that checks the link at a fixed interval, opens a TCP
' client or serial port when the link is down, and raises ConnectionEstablished only when the
' state changes. Start and Stop own that thread and a stop event, which also serves as the
' interval timer. OpenLink, IsLinkUp and CloseLink share the m_Tcp and m_Serial fields. Events
' raised from the loop run on the connection thread, not on the caller's thread.
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Threading
Imports Ralvaria.Utilities.Logging

Namespace RFID

    ' One RFID reader. While enabled it keeps a connection to the reader (TCP, or a serial port when
    ' iConnectionType is 1) on its own thread, reconnects when the link drops, and reports each change
    ' of state. Reading tags and commanding the reader take a driver for the reader's type.
    Public Class cBaseRFIDClass
        Implements IDisposable

        ''' <summary>
        ''' Fires on every state change, including DISABLED and Try_Connect, and carries the new
        ''' ConnectionStatus as an Integer.
        ''' </summary>
        Public Event ConnectionEstablished(iConnectionStatus As Integer, localId As Integer)
        Public Event RelayActuated(iRFIDReaderID As Integer, bSuccess As Boolean, bOn As Boolean, iPort As Integer, sErr As String)
        Public Event RFIDMessage(lvl As LOG_TYPE, sMsg As String, sIPAndPort As String, iRFIDType As Integer, iReaderID As Integer)
        Public Event RFIDAlert(sTitle As String, sMessage As String, sSource As String, iSourceType As Integer, bSendNow As Boolean, iID As Integer)

        Public Info As RFIDReaderInfo
        Public Personel As New List(Of RFIDUserInfo)

        Private m_State As ConnectionStatus = ConnectionStatus.DISABLED
        Private m_Thread As Thread = Nothing
        Private m_Stop As New ManualResetEvent(False)
        Private m_Tcp As TcpClient = Nothing
        Private m_Serial As SerialPort = Nothing

        Public Sub New(oInfo As RFIDReaderInfo)
            Info = oInfo
        End Sub

        Public ReadOnly Property State As ConnectionStatus
            Get
                Return m_State
            End Get
        End Property

        Public Function Address() As String
            ' Connection type 1 with port 3 and baud 9600 gives "COM3 9600"; any other type gives
            ' the IP address and TCP port joined by a colon.
            Return If(Info.iConnectionType = 1, "COM" & Info.iComPort & " " & Info.iBaudRate, Info.sIPAddress & ":" & Info.iTCPPort)
        End Function

        Public Sub Start()
            If m_Thread IsNot Nothing AndAlso m_Thread.IsAlive Then Return
            ' Cleared so that a thread started after Stop does not see the old signal and exit at
            ' once.
            m_Stop.Reset()
            m_Thread = New Thread(AddressOf ConnectionLoop) With {.IsBackground = True, .Name = "RFID reader " & Info.iRFIDReaderID}
            m_Thread.Start()
        End Sub

        Public Sub [Stop]()
            m_Stop.Set()
            CloseLink()
            ' Skipped on the connection thread itself, because a thread cannot wait for its own
            ' end; from any other thread it waits up to 5 seconds.
            If m_Thread IsNot Nothing AndAlso m_Thread IsNot Thread.CurrentThread Then m_Thread.Join(5000)
            m_Thread = Nothing
            SetState(ConnectionStatus.DISABLED)
        End Sub

        Private Sub ConnectionLoop()
            Dim iFailures As Integer = 0
            ' A keep-alive timeout of 0 or less falls back to 3000 ms between checks.
            Dim iWaitMS As Integer = If(Info.iKeepAliveTimeout > 0, Info.iKeepAliveTimeout, 3000)
            ' The body runs before the first wait, so the first connect attempt is immediate.
            ' WaitOne returns True once Stop signals, which ends the loop, or False after iWaitMS,
            ' which runs another pass.
            Do
                If Not Info.bEnabled Then
                    SetState(ConnectionStatus.DISABLED)
                ElseIf IsLinkUp() Then
                    iFailures = 0
                    SetState(ConnectionStatus.CONNECTED)
                Else
                    CloseLink()
                    SetState(ConnectionStatus.Try_Connect)
                    Dim sErr As String = ""
                    If OpenLink(sErr) Then
                        iFailures = 0
                        SetState(ConnectionStatus.CONNECTED)
                        Message(LOG_TYPE.INFORMATION, "Connected to " & Info.sReaderName)
                    Else
                        iFailures += 1
                        ' Logs ERROR only on the attempt equal to the threshold: with a threshold
                        ' of 5, attempts 1 to 4 and 6 onward log at DEBUG. A threshold of 0 keeps
                        ' every attempt at DEBUG, and a successful connection resets the count.
                        Message(If(Info.iLinkDownThreshold > 0 AndAlso iFailures = Info.iLinkDownThreshold, LOG_TYPE.ERROR, LOG_TYPE.DEBUG),
                                "Cannot connect to " & Info.sReaderName & " (attempt " & iFailures & "): " & sErr)
                    End If
                End If
            Loop Until m_Stop.WaitOne(iWaitMS)
            CloseLink()
        End Sub

        ' Reports the link state now; a link found down is opened again by the connection thread.
        Public Sub CheckConnection()
            If m_Thread Is Nothing OrElse Not Info.bEnabled Then Return
            SetState(If(IsLinkUp(), ConnectionStatus.CONNECTED, ConnectionStatus.Try_Connect))
        End Sub

        Private Function OpenLink(ByRef sErr As String) As Boolean
            Try
                If Info.iConnectionType = 1 Then
                    ' A baud rate of 0 or less falls back to 9600.
                    m_Serial = New SerialPort("COM" & Info.iComPort, If(Info.iBaudRate > 0, Info.iBaudRate, 9600))
                    m_Serial.Open()
                Else
                    m_Tcp = New TcpClient
                    ' Errors from the connect task arrive wrapped in AggregateException, so the
                    ' catch uses InnerException's message when there is one.
                    If Not m_Tcp.ConnectAsync(Info.sIPAddress, Info.iTCPPort).Wait(5000) Then Throw New TimeoutException("no answer")
                End If
                Return True
            Catch ex As Exception
                sErr = If(ex.InnerException, ex).Message
                ' Clears half-opened objects so that IsLinkUp reports the link as down on the next
                ' pass.
                CloseLink()
                Return False
            End Try
        End Function

        ' A TCP link is down once the reader closed it (readable with nothing to read).
        Private Function IsLinkUp() As Boolean
            Try
                If m_Serial IsNot Nothing Then Return m_Serial.IsOpen
                If m_Tcp Is Nothing OrElse Not m_Tcp.Connected Then Return False
                Return Not (m_Tcp.Client.Poll(0, SelectMode.SelectRead) AndAlso m_Tcp.Client.Available = 0)
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Sub CloseLink()
            Try
                If m_Tcp IsNot Nothing Then m_Tcp.Close()
                If m_Serial IsNot Nothing Then m_Serial.Close()
            Catch ex As Exception
            End Try
            ' Set to Nothing even if Close threw, so the next OpenLink starts from new objects.
            m_Tcp = Nothing
            m_Serial = Nothing
        End Sub

        Private Sub SetState(newState As ConnectionStatus)
            ' The loop sets CONNECTED on every healthy pass, but the event is raised only once for
            ' that state.
            If m_State = newState Then Return
            m_State = newState
            RaiseEvent ConnectionEstablished(CInt(newState), Info.iRFIDReaderID)
        End Sub

        Public Sub Message(lvl As LOG_TYPE, sMsg As String)
            RaiseEvent RFIDMessage(lvl, sMsg, Address(), CInt(Info.iTypeId), Info.iRFIDReaderID)
        End Sub

        Public Sub ActuateRelay(bOn As Boolean, iPort As Integer, iSeconds As Integer)
            ' Always reports bSuccess False with the reader type's name from GetReaderTypeName;
            ' the shown code sends no relay command.
            RaiseEvent RelayActuated(Info.iRFIDReaderID, False, bOn, iPort, "Relay control needs a driver for " & GetReaderTypeName(Info.iTypeId) & " readers")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub
    End Class

End Namespace
