' Runs a text-command session with a server over TCP on a background thread and reconnects in a
' loop until disposed. The constructor resolves the host to an IPv4 endpoint and builds the
' thread, and StartThread runs RunClientThread. That loop connects, checks the greeting, logs in,
' then either sets an event filter or subscribes, and polls the stream, raising ProcessTcpData for
' each received chunk. Commands go out through SendData without waiting, or through
' SendDataWaitForResponse, which writes and then reads one chunk; both share TcpClient and the
' Connected flag. Dispose stops the loop, unsubscribes, logs out, aborts the thread and closes the
' socket.
Imports System.IO
Imports Ralvaria.Utilities.modGeneral
Imports System.Net.Sockets

Public Class AEOSNedapThreadedTCPClient
    Implements IDisposable

    Public Delegate Sub ProcessTcpDataEventHandler(sender As Object, baRecvBytes() As Byte, iReadLen As Integer)

    Public Event ProcessTcpData As ProcessTcpDataEventHandler

    Public Delegate Sub RawDataProcessedEventHandler(sender As Object, sMsg As String)

    Public Event RawDataProcessed As RawDataProcessedEventHandler

    Public Delegate Sub ClientConnectEventHandler(sender As Object)

    Public Event ClientConnect As ClientConnectEventHandler

    Public Delegate Sub ClientCloseEventHandler(sender As Object)

    Public Event ClientClose As ClientCloseEventHandler

    Public Delegate Sub ClientErrorEventHandler(sender As Object, sErr As String)

    Public Event ClientError As ClientErrorEventHandler

    ''' <summary>
    ''' Waits up to the 5-second read window and returns "" when not connected or when the exchange
    ''' throws.
    ''' </summary>
    Public Function SendActivity(ByVal sData As String) As String
        SendActivity = SendDataWaitForResponse(sData, 5)
    End Function

    ''' <summary>
    ''' Set to True only when the greeting holds the expected status text. SendData and
    ''' SendDataWaitForResponse do nothing while it is False, so a bad greeting also makes login
    ''' fail.
    ''' </summary>
    Public Connected As Boolean
    Public LoggedIn As Boolean
    Public IsReaderStream As Boolean

    Public TcpClient As TcpClient
    Public ClientThread As Threading.Thread
    ''' <summary>
    ''' Replaced by the constructor argument; RunClientThread turns a 0 into 5000 before building
    ''' the heartbeat window.
    ''' </summary>
    Private m_iHeartBeatValue As Integer = 60000


    Private m_sObjectName As String
    Private m_sUsername As String
    Private m_sPassword As String
    Private m_ipEndpoint As System.Net.IPEndPoint
    Private m_bSubscribe As Boolean = True
    Private m_bSendingEventsOnly As Boolean = False
    Private m_bVerbose As Boolean = False
    Private m_sEventFilter As String = ""
    ''' <summary>
    ''' Guards the outer reconnect loop: StartThread sets it and StopThread clears it, so no new
    ''' connection is attempted once disposal has begun.
    ''' </summary>
    Private bLoop As Boolean = False

    Sub New(sObjectName As String, sUsername As String, sPassword As String, bSubscribe As Boolean,
            bSendingEventsOnly As Boolean, sIPAddress As String, iPort As Integer, heartbeatTimeoutms As Integer, verbose As Boolean, Optional sEventFilter As String = "")
        m_sObjectName = sObjectName
        m_sUsername = sUsername
        m_sPassword = sPassword
        m_bSubscribe = bSubscribe
        m_bVerbose = verbose
        m_sEventFilter = sEventFilter

        TcpClient = New TcpClient
        'Resolve IP Address
        Dim oIPAddr As Net.IPAddress = Nothing
        Dim tHostAddresses() As Net.IPAddress
        tHostAddresses = Net.Dns.GetHostEntry(sIPAddress).AddressList()
        ' Every IPv4 entry overwrites the previous one, so the last IPv4 address in the list is
        ' the one used.
        For Each tAddress As Net.IPAddress In tHostAddresses
            If (tAddress.AddressFamily = AddressFamily.InterNetwork) Then
                oIPAddr = tAddress
            End If
        Next
        m_bSendingEventsOnly = bSendingEventsOnly
        m_iHeartBeatValue = heartbeatTimeoutms
        m_ipEndpoint = New Net.IPEndPoint(oIPAddr, iPort)

        ' The thread is only built here; StartThread must be called once to run it.
        ClientThread = New Threading.Thread(AddressOf RunClientThread)
        ClientThread.Priority = Threading.ThreadPriority.Normal
        ClientThread.IsBackground = True
        ' Hour, minute and second are joined without padding, so 9:05:07 gives "957".
        ClientThread.Name = "Nedap Client Thread " & Hour(Now) & Minute(Now) & Second(Now) & " " & oIPAddr.ToString
    End Sub

    Public Sub StartThread()
        bLoop = True
        ClientThread.Start()
    End Sub

    ''' <summary>
    ''' bLoop is cleared first so the loop does not reconnect. Unsubscribe is sent only when no
    ''' filter is set, matching the subscribe branch. The abort then surfaces in RunClientThread as
    ''' ThreadAbortException.
    ''' </summary>
    Private Sub StopThread()
        bLoop = False
        Dim sRet As String = ""
        If String.IsNullOrEmpty(m_sEventFilter) Then
            SendUnsubscribeCommand(sRet)
        End If
        SendLogoutCommand(sRet)
        ClientThread.Abort()
        ClientThread = Nothing
        CloseClienHttpConn()
    End Sub

    Private Sub RunClientThread()
        While bLoop
            Try

                If TcpClient.Connected = False Then
                    ' A closed TcpClient cannot be reused, so each reconnect builds a new one.
                    TcpClient = New TcpClient
                    TcpClient.Connect(m_ipEndpoint)
                End If
                Dim iReadLen As Integer

                ' A VB array bound is the upper index, so this holds ReceiveBufferSize + 1 bytes;
                ' reads fill at most ReceiveBufferSize.
                Dim baRecvBytes(TcpClient.ReceiveBufferSize) As Byte
                Dim ns As Net.Sockets.NetworkStream = TcpClient.GetStream()

                ' The first thing expected after connecting is the server greeting, read within
                ' the ~5 s window.
                Dim sResponse As String = ReadNetworkStreamDataWithTimeout(5)
                If (Not String.IsNullOrEmpty(sResponse)) Then
                    RaiseEvent RawDataProcessed(Me, sResponse & vbNewLine)
                End If

                If sResponse IsNot Nothing AndAlso sResponse.Contains("Status:connected to AEOS") Then
                    RaiseEvent ClientConnect(Me)
                    Connected = True
                Else
                    ' After a bad greeting Connected is False, so SendLoginData gets "" and
                    ' returns False. The inner loop is then skipped and Finally closes the socket
                    ' before the next attempt.
                    System.Threading.Thread.Sleep(1000)
                    RaiseEvent ClientError(Me, "Error on Connect. Invalid Response Received")
                    Connected = False
                End If

                'LOGIN
                Dim sErr As String
                sErr = ""
                ns.Flush()

                LoggedIn = SendLoginData(sErr)
                If LoggedIn = False Then
                    RaiseEvent ClientError(Me, "Error on Login.")
                End If
                ' A non-empty filter replaces subscribing with the filter command; both are sent
                ' only when m_bSubscribe is True.
                If Not String.IsNullOrEmpty(m_sEventFilter) Then

                    If m_bSubscribe = True Then
                        SendEventFilterCommand(sErr)
                    End If
                Else
                    'SUBSCRIBE
                    If m_bSubscribe = True Then
                        SendSubscribeCommand(sErr, m_iHeartBeatValue)
                    End If
                End If

                'If not closed send activity message 
                'default is as network ping
                Dim startTime As DateTime = Now()

                If m_iHeartBeatValue = 0 Then
                    m_iHeartBeatValue = 5000
                End If

                ' Adds 5 s of slack and converts to whole seconds: 60000 gives 65 s, and 0 (turned
                ' into 5000) gives 10 s.
                Dim heartbeatTimeSpan As TimeSpan = New TimeSpan(0, 0, CInt((m_iHeartBeatValue + 5000) / 1000))

                ' Runs until the server closes the session, a heartbeat is missed, or the socket
                ' drops.
                While Connected = True AndAlso LoggedIn = True AndAlso TcpClient.Connected AndAlso TcpClient.Client.Connected
                    If ns.DataAvailable OrElse TcpClient.Available > 0 Then

                        ' One read may hold part of a message or several messages; the chunk is
                        ' passed on as is, and any bytes reset the heartbeat timer.
                        iReadLen = ns.Read(baRecvBytes, 0, TcpClient.ReceiveBufferSize)
                        If iReadLen > 0 Then
                            startTime = Now()
                            Dim baReadBytes(iReadLen - 1) As Byte
                            Array.Copy(baRecvBytes, baReadBytes, iReadLen)
                            Dim sRead As String
                            ' The decoded text is used only for logging and the close check;
                            ' subscribers get baReadBytes, a copy of exactly iReadLen bytes.
                            sRead = ByteArrayToString(baRecvBytes, 0, iReadLen)
                            If Not String.IsNullOrWhiteSpace(sRead) Then
                                sRead = sRead.Replace(vbNewLine, "")
                                If m_bVerbose = True Then
                                    RaiseEvent RawDataProcessed(Me, m_sObjectName & " RECV: " & sRead & vbNewLine)
                                End If
                                ' A close marker clears both flags, ending the inner loop; Finally
                                ' then closes the socket if it is still connected.
                                If sRead.Contains("Closing connection") OrElse sRead.Contains("Event:BYE") Then
                                    RaiseEvent ClientError(Me, "Server Closed Connection.")
                                    Connected = False
                                    LoggedIn = False
                                Else
                                    RaiseEvent ProcessTcpData(Me, baReadBytes, iReadLen)
                                End If
                            End If
                        End If
                    Else
                        ' The heartbeat is checked only when subscribed, measured from the last
                        ' received data or from just after subscribing.
                        If m_bSubscribe AndAlso Now() - startTime > heartbeatTimeSpan Then
                            'And we missed our Heartbeat we should reconnect to the server here.
                            'Note I moved the heartbeat timeout value here to client side setting.
                            RaiseEvent ClientError(Me, "Heartbeat missed. Server has Dropped our Connection. Reconnecting.")
                            CloseClienHttpConn()
                            TcpClient = New TcpClient
                            ' Leaves the inner loop only; bLoop is still True, so the outer loop
                            ' reconnects.
                            Exit While
                        Else
                            System.Threading.Thread.Sleep(300)
                        End If
                    End If
                End While

            Catch exAbort As Threading.ThreadAbortException
                ' This abort comes from StopThread; .NET re-raises ThreadAbortException at the end
                ' of the Catch, so the outer loop does not continue.
                RaiseEvent ClientClose(Me)
                CloseClienHttpConn()
                TcpClient = New TcpClient
            Catch ex As Exception
                CloseClienHttpConn()
                RaiseEvent ClientError(Me, GetExceptionText(ex, 25))
                TcpClient = New TcpClient
            Finally
                ' Also runs after a normal exit from the inner loop and closes any socket still
                ' open before the next pass.
                If (Connected) OrElse (TcpClient IsNot Nothing AndAlso TcpClient.Client IsNot Nothing AndAlso TcpClient.Client.Connected) Then
                    RaiseEvent ClientClose(Me)
                    CloseClienHttpConn()
                    TcpClient = New TcpClient
                End If
            End Try
        End While

    End Sub

    Private Function SendLoginData(ByRef sRet As String) As Boolean

        ' When not subscribing, setEventGenerateConnection(true) is appended on the same line.
        ' Success is judged only by the "Response:true;" substring.
        Dim sCmd As String = "login(" & m_sUsername & "," & m_sPassword & ");"
        If m_bSubscribe = False Then
            sCmd += "setEventGenerateConnection(true);"
        End If
        sRet = SendDataWaitForResponse(sCmd & vbCr, 5)

        Return sRet.Contains("Response:true;")

    End Function

    Private Function SendSubscribeCommand(ByRef sRet As String, iCommandTimeoutMS As Integer) As Boolean
        ' Does not wait for a reply and always returns True; any reply arrives in the polling loop
        ' and reaches ProcessTcpData. The argument is the heartbeat in milliseconds.
        SendData("subscribeEvents(" & iCommandTimeoutMS & ");" & vbCrLf)
        Return True
    End Function

    Private Function SendUnsubscribeCommand(ByRef sRet As String) As Boolean
        ' Nothing was subscribed, so there is nothing to undo.
        If m_bSubscribe = False Then
            Return True
        End If
        sRet = SendDataWaitForResponse("unsubscribeEvents();" & vbCr, 5)
        Return sRet.Contains("Response: acknowledgement=off;")
    End Function

    Private Function SendLogoutCommand(ByRef sRet As String) As Boolean

        ' Uses a 1-second read window.
        sRet = SendDataWaitForResponse("logout();" & vbCr, 1)
        Return sRet.Contains("Response:;")
    End Function

    Private Function SendEventFilterCommand(ByRef sRet As String) As Boolean
        Dim sCmd As String
        Dim sTemp As String

        sTemp = "setRmiEventConnection(true);"
        ' Both commands go on one line; the reply is stored in sRet but not checked, and True is
        ' always returned.
        sTemp = sTemp & "setRmiEventFilter(" & m_sEventFilter & ");"
        sCmd = sTemp

        sRet = SendDataWaitForResponse(sCmd & vbCr, 5)

        Return True
    End Function

    'Close our client connection/close the stream
    Public Sub CloseClienHttpConn()

        ' Each step still runs if an earlier one throws (for example GetStream on an already
        ' closed client), so Connected is cleared and ClientClose is raised in every case.
        On Error Resume Next
        Dim NetStream As NetworkStream = TcpClient.GetStream()
        NetStream.Flush()
        TcpClient.Close()
        Connected = False
        RaiseEvent ClientClose(Me)
    End Sub

    Public Sub SendData(ByVal sData As String)

        If Connected = False Then
            Exit Sub
        End If

        Dim NetStream As NetworkStream = TcpClient.GetStream()
        Dim baSend() As Byte
        ' ASCII encoding turns any non-ASCII character into '?'.
        baSend = System.Text.Encoding.ASCII.GetBytes(sData)

        If m_bVerbose = True Then
            RaiseEvent RawDataProcessed(Me, m_sObjectName & " SENT DATA:" & sData & vbNewLine)
        End If

        NetStream.Write(baSend, 0, baSend.Length)

    End Sub

    Public Function SendDataWaitForResponse(ByVal sData As String, iTimeoutInSeconds As Integer) As String
        Dim sRead As String = ""
        Try
            If Not Connected Then
                Return ""
            End If

            Dim NetStream As NetworkStream = TcpClient.GetStream()
            Dim baSend() As Byte
            baSend = System.Text.Encoding.ASCII.GetBytes(sData)

            If m_bVerbose = True Then
                Dim sLogData As String = sData
                If Not String.IsNullOrEmpty(m_sPassword) Then
                    ' Replaces the password with asterisks in the logged copy only; the bytes sent
                    ' are unchanged.
                    sLogData = sLogData.Replace(m_sPassword, "****")
                End If
                RaiseEvent RawDataProcessed(Me, m_sObjectName & " SENT DATA:" & sLogData & vbNewLine)
            End If

            NetStream.Write(baSend, 0, baSend.Length)

            ' Only one chunk is read; a reply that is just a newline triggers one more read.
            sRead = ReadNetworkStreamDataWithTimeout(iTimeoutInSeconds)

            If sRead = vbNewLine Then
                sRead = ReadNetworkStreamDataWithTimeout(iTimeoutInSeconds)
            End If

            If m_bVerbose = True Then
                RaiseEvent RawDataProcessed(Me, m_sObjectName & " RECV DATA:" & sRead & vbNewLine)
            End If

        Catch ex As Exception
            ' Any failure, such as a write on a dropped socket, is reported as "".
            sRead = ""
        End Try

        Return sRead
    End Function

    Private Function ReadNetworkStreamDataWithTimeout(iTimeoutInSeconds As Integer) As String
        Dim sRet As String = ""
        Dim NetStream As NetworkStream = TcpClient.GetStream()
        Dim lEndTime As Date = Now
        ' Spins without sleeping until data arrives or the Seconds part of the elapsed time
        ' passes the timeout, so 5 waits about 6 s. If nothing has arrived by then, no Read
        ' is made and "" is returned.
        While NetStream.DataAvailable = False
            If (Now - lEndTime).Seconds > iTimeoutInSeconds Then
                Exit While
            End If
        End While

        Dim baRecvBytes(TcpClient.ReceiveBufferSize) As Byte
        Dim iReadLen As Integer = 0

        ' On timeout no read is made and "" is returned.
        If NetStream.DataAvailable Then
            iReadLen = NetStream.Read(baRecvBytes, 0, TcpClient.ReceiveBufferSize)
        End If

        If iReadLen > 0 Then
            sRet = ByteArrayToString(baRecvBytes, 0, iReadLen)
        End If

        Return sRet
    End Function

    ''' <summary>
    ''' Writes two uppercase hex digits per byte, with a space after each when AddSpaces is set:
    ''' {10, 255} gives "0A FF ". Empty input gives "".
    ''' </summary>
    Public Function ByteArrayToHexString(ByVal ba() As Byte, Optional AddSpaces As Boolean = False, Optional ByVal lLen As Long = -1, Optional ByVal lStart As Long = -1) As String

        Dim i As Integer
        Dim ByteStr As String

        If ba.Length = 0 Then
            ByteArrayToHexString = ""
            Exit Function
        End If

        If lStart = -1 Then lStart = LBound(ba)
        ' Defaults to the bytes from lStart to the end: 4 bytes with lStart 1 gives 3.
        If lLen = -1 Then lLen = UBound(ba) - LBound(ba) + 1 - lStart

        ByteStr = ""
        For i = lStart To (lStart + lLen - 1)
            If ba(i) < 16 Then
                ByteStr = ByteStr & "0" & Hex(ba(i))
            Else
                ByteStr = ByteStr & Hex(ba(i))
            End If

            If AddSpaces = True Then
                ByteStr = ByteStr & " "
            End If
        Next

        ByteArrayToHexString = ByteStr

    End Function

    Public Function ByteArrayToString(ba() As Byte, Optional iStart As Integer = 0, Optional iLength As Integer = -1) As String
        If ba Is Nothing Then Return ""
        ' A length below 1, including 0, means the rest of the array from iStart.
        If iLength < 1 Then iLength = ba.Length - iStart
        Return System.Text.Encoding.ASCII.GetString(ba, iStart, iLength)

    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' StopThread runs only on the first Dispose(True); later calls do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                StopThread()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class
