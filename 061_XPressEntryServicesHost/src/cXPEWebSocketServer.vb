' Accepts WebSocket connections on "/reader_stream/" over HTTP and/or HTTPS, registers each reader
' under the guid from its request URL, and periodically pushes a version string to every open
' socket. StartServer builds the listener, starts the version timer and runs an accept loop that
' hands each WebSocket request to ProcessRequest and answers other requests with 400.
' ProcessRequest checks the guid through CanReaderBeConnected, stores the connection in
' lstClients, raises ReaderStreamConnected and echoes incoming frames until close, then removes
' its own entry and raises ReaderStreamDisconnected. The timer callback and the echo loop share
' each connection's sendLock, so their sends on one socket never overlap.
Imports System.Web
Imports System.net
Imports System.Threading
Imports System.Net.Mail
Imports System.ServiceModel.Activation
Imports System.ServiceModel
Imports System.Text
Imports System.Data.Common
Imports Ralvaria.DatabaseSync
Imports System.Security.Cryptography
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports System.ServiceModel.Channels
Imports Certes
Imports System.Net.Sockets
Imports Ralvaria.Models
Imports ServiceModel.Cancellation
Imports System.Security.Permissions
Imports System.Security.Authentication
Imports Ralvaria.Controls.HttpMultipartParser
Imports Ralvaria.Alerts
Public Class cXPEWebSocketServer
    Implements IDisposable
    ''' <summary>
    ''' Nothing until StartServer creates it; each StartServer call builds a new listener.
    ''' </summary>
    Private webSocketListener As System.Net.HttpListener = Nothing
    ''' <summary>
    ''' A value of 0 or less makes StartServer skip the matching http or https prefix.
    ''' </summary>
    Private m_iPort As Integer = 30000
    Private m_iSSLPort As Integer = 30001
    ''' <summary>
    ''' Run counter: StartServer increments it and StopServer decrements it; the accept loop runs
    ''' only while it is above zero.
    ''' </summary>
    Private m_iRunning As Integer = 0
    Private LogInfo As WriteLogDelegate = Nothing
    ''' <summary>
    ''' Keyed by the guid taken from the connecting request's URL; the value holds that reader's
    ''' data, socket and send lock.
    ''' </summary>
    Private lstClients As System.Collections.Concurrent.ConcurrentDictionary(Of String, ReaderWebSocketConnection) = New System.Collections.Concurrent.ConcurrentDictionary(Of String, ReaderWebSocketConnection)
    ''' <summary>
    ''' Created disabled in the constructor; StartServer sets its due time and period, StopServer
    ''' disables it again.
    ''' </summary>
    Private tmrVersions As System.Threading.Timer = Nothing
    Private m_getVersion As GetCachedVersionDelegate = Nothing
    ''' <summary>
    ''' Used as both the first delay and the repeat period of the version timer, e.g. 1000 means a
    ''' push every second.
    ''' </summary>
    Private m_iSendingIntervalMS As Integer = 1000
    Public Delegate Function GetCachedVersionDelegate() As String
    Public Event ReaderStreamConnected(ByVal rData As ReaderData)
    Public Event ReaderStreamDisconnected(ByVal rData As ReaderData)
    Private Sub WriteLog(sMsg As String, iType As LOG_TYPE)
        If Not LogInfo Is Nothing Then
            LogInfo.Invoke(If(sMsg, ""), iType, LOG_SOURCE.System)
        End If
    End Sub
    ''' <summary>
    ''' Replaces the stored ReaderData of a registered connection so GetConnectedReaderStreams and
    ''' the disconnect event report the newer data. An unknown guid returns silently; a Nothing guid
    ''' or an entry removed between ContainsKey and Item throws, which the catch logs at debug
    ''' level.
    ''' </summary>
    Public Sub UpdateReaderStreamData(rData As ReaderData)
        If (rData Is Nothing) Then
            WriteLog("UpdateReaderStreamData called with empty ReaderData", LOG_TYPE.DEBUG)
            Return
        End If
        Try
            If Not lstClients.ContainsKey(rData.guid) Then Return
            Dim econn As ReaderWebSocketConnection = lstClients.Item(rData.guid)
            If econn IsNot Nothing Then
                econn.rData = rData
            Else
                WriteLog("Could not find attached client: " & rData.name & " -- " & If(rData.guid, ""), LOG_TYPE.DEBUG)
            End If
        Catch ex As Exception
            WriteLog("Could not find attached client: " & rData.name & " -- " & If(rData.guid, ""), LOG_TYPE.DEBUG)
        End Try
    End Sub
    Private Sub RaiseReaderStreamConnected(ByVal rData As ReaderData)
        RaiseEvent ReaderStreamConnected(rData)
    End Sub
    Private Sub RaiseReaderStreamDisconnected(ByVal rData As ReaderData)
        RaiseEvent ReaderStreamDisconnected(rData)
    End Sub
    ''' <summary>
    ''' Pairs a reader's data with its socket; sendLock has one permit so only one send runs on the
    ''' socket at a time.
    ''' </summary>
    Private Class ReaderWebSocketConnection
        Public rData As ReaderData
        Public webSocket As System.Net.WebSockets.WebSocket
        Public sendLock As New SemaphoreSlim(1, 1)
        Public Sub New(r As ReaderData, sock As System.Net.WebSockets.WebSocket)
            rData = r
            webSocket = sock
        End Sub

    End Class
    Public Sub New(iHTTPPort As Integer, iSSLPort As Integer, iSendingInterVal As Integer, getV As GetCachedVersionDelegate, logger As Ralvaria.Utilities.Logging.WriteLogDelegate)
        m_iPort = iHTTPPort
        m_iSSLPort = iSSLPort
        m_iSendingIntervalMS = iSendingInterVal
        LogInfo = logger
        m_getVersion = getV
        ' Due time and period are both Infinite so the callback never fires before StartServer;
        ' the state is Nothing, so each tick fetches the version through m_getVersion.
        tmrVersions = New System.Threading.Timer(AddressOf tcSendVersionToClients, Nothing, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
    End Sub
    ''' <summary>
    ''' Timer callback: with o Nothing it asks m_getVersion for the text, otherwise it sends CStr(o)
    ''' as given. Nothing is sent at all when no version delegate was supplied, even if o is set.
    ''' </summary>
    Public Sub tcSendVersionToClients(o As Object)
        If Not m_getVersion Is Nothing Then
            Dim sVer As String = ""
            If Not o Is Nothing Then
                sVer = CStr(o)
            Else
                sVer = m_getVersion.Invoke()
            End If
            Try
                If Not lstClients Is Nothing Then
                    If lstClients.Count > 0 Then
                        For Each srConn In lstClients.Keys
                            Dim c As ReaderWebSocketConnection = Nothing
                            If lstClients.TryGetValue(srConn, c) Then
                                If (Not c Is Nothing AndAlso c.webSocket.State = System.Net.WebSockets.WebSocketState.Open) Then
                                    Dim ob As Byte() = System.Text.UTF8Encoding.UTF8.GetBytes(sVer)
                                    ' Chained rather than awaited, so the timer thread returns at
                                    ' once; the lock is released in the final continuation whether
                                    ' the send succeeded or faulted, and faults are only logged.
                                    c.sendLock.WaitAsync().ContinueWith(Function(w) c.webSocket.SendAsync(New ArraySegment(Of Byte)(ob), System.Net.WebSockets.WebSocketMessageType.Text, True, System.Threading.CancellationToken.None)).Unwrap().ContinueWith(Sub(t)
                                        c.sendLock.Release()
                                        If t.IsFaulted Then WriteLog("Error in SendVersionToClients: " & modGeneral.GetExceptionText(t.Exception, 25), LOG_TYPE.DEBUG)
                                    End Sub)
                                End If
                            End If

                        Next
                    End If
                End If
            Catch ex As Exception
                WriteLog("Error in SendVersionToClients: " & modGeneral.GetExceptionText(ex, 25), LOG_TYPE.DEBUG)
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Builds a new list on each read, so callers get a snapshot; entries removed mid-scan are
    ''' skipped because TryGetValue leaves c Nothing.
    ''' </summary>
    Public ReadOnly Property GetConnectedReaderStreams() As List(Of ReaderData)
        Get
            Dim lst As New List(Of ReaderData)
            For Each srConn In lstClients.Keys
                Dim c As ReaderWebSocketConnection = Nothing
                lstClients.TryGetValue(srConn, c)
                If (Not c Is Nothing) Then lst.Add(c.rData)
            Next

            Return lst
        End Get
    End Property
    ''' <summary>
    ''' Matches on the stored rData.guid rather than the dictionary key; returns Nothing when no
    ''' connection matches.
    ''' </summary>
    Private Function findReaderSockByGUID(sGUID As String) As ReaderWebSocketConnection
        For Each srConn In lstClients.Keys
            Dim c As ReaderWebSocketConnection = Nothing
            lstClients.TryGetValue(srConn, c)
            If Not c Is Nothing AndAlso c.rData.guid = sGUID Then
                Return c
            End If
        Next
        Return Nothing
    End Function
    Public Sub StartServer()
        webSocketListener = New HttpListener()

        If (m_iPort > 0) Then webSocketListener.Prefixes.Add("http://+:" & CStr(Me.m_iPort) & "/reader_stream/")
        If (m_iSSLPort > 0) Then webSocketListener.Prefixes.Add("https://+:" & CStr(Me.m_iSSLPort) & "/reader_stream/")
        ' The timer is armed before the listener starts, so the first push comes one interval
        ' later, e.g. after 1000 ms.
        tmrVersions.Change(m_iSendingIntervalMS, m_iSendingIntervalMS)
        webSocketListener.Start()

        Dim web As String = "Listening for WebSocket Connections on " & vbNewLine
        For Each s In webSocketListener.Prefixes
            web &= s & vbNewLine
        Next
        WriteLog(web, LOG_TYPE.INFORMATION)
        ' Incremented before the loop task starts so its first condition check sees the server as
        ' running.
        Interlocked.Increment(m_iRunning)
        Task.Run(Async Sub()
                     Try
                         Do Until m_iRunning <= 0
                             Dim context = Await webSocketListener.GetContextAsync()

                             If context.Request.IsWebSocketRequest Then
                                 ' Each WebSocket session runs on its own task without being
                                 ' awaited, so the loop returns to GetContextAsync at once;
                                 ' session exceptions are discarded here.
                                 Task.Run(Async Function()
                                              Try
                                                  Await ProcessRequest(context)
                                              Catch ex As Exception
                                              End Try
                                          End Function)
                             Else
                                 Try
                                     context.Response.StatusCode = 400
                                     context.Response.Close()
                                 Catch ex As Exception
                                     WriteLog("Error refusing request: " & modGeneral.GetExceptionText(ex, 25), LOG_TYPE.ERROR)
                                 End Try
                             End If
                         Loop
                     Catch ex As Exception
                         ' After StopServer the pending GetContextAsync fails; since the counter
                         ' is then zero, that expected exception is not logged.
                         If m_iRunning > 0 Then WriteLog("WebSocket accept loop ended: " & modGeneral.GetExceptionText(ex, 25), LOG_TYPE.ERROR)
                     End Try
                 End Sub)
    End Sub
    Public Sub StopServer()
        ' Stops pushes first, then drops the run counter so the accept loop's catch stays quiet
        ' when the listener is stopped and aborted; errors from stopping, including a listener
        ' never started, are swallowed.
        tmrVersions.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        Interlocked.Decrement(m_iRunning)
        Try
            webSocketListener.Stop()
            webSocketListener.Abort()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns False when the handshake fails or the reader is rejected, True after a registered
    ''' session has ended and been cleaned up.
    ''' </summary>
    Private Async Function ProcessRequest(listenerContext As HttpListenerContext) As Task(Of Boolean)
        Dim webSocketContext As System.Net.WebSockets.WebSocketContext = Nothing
        Try
            ' A failed handshake is answered with HTTP 500 before any WebSocket exists.
            webSocketContext = Await listenerContext.AcceptWebSocketAsync(subProtocol:=Nothing)
        Catch e As Exception
            listenerContext.Response.StatusCode = 500
            listenerContext.Response.Close()
            Return False
        End Try
        If System.Environment.UserInteractive = True Then
            ConsoleWindow.SetForegroundColor(ConsoleColor.Yellow)
            Console.WriteLine("WebSocketconnection Requested on : " & webSocketContext.RequestUri.ToString)
            Console.WriteLine("                            from : " & listenerContext.Request.RemoteEndPoint.ToString)
            ConsoleWindow.SetForegroundColor(ConsoleColor.White)
        End If
        Dim sErr As String = ""
        ' Takes the "guid" value of the raw URL through ParseURL; an empty result rejects the
        ' connection.
        Dim sGUID As String = ParseURL(listenerContext.Request.RawUrl, "guid")
        Dim rData As ReaderData = Nothing
        If String.IsNullOrEmpty(sGUID) Then
            sErr = "Empty GUID"
            ' Delays the rejection reply to a request without guid by one second.
            Thread.Sleep(1000)
        End If
        Dim webSocket As System.Net.WebSockets.WebSocket = webSocketContext.WebSocket
        Dim rdc As ReaderWebSocketConnection = Nothing
        Try
            Dim receiveBuffer As Byte() = New Byte(1023) {}

            If String.IsNullOrEmpty(sErr) Then
                ' Default message; CanReaderBeConnected overwrites it for already-connected,
                ' not-found and DB-error cases and leaves it for any other reply.
                sErr = "Reader is already connected or needs a reader setup"
                Dim bCanConnect As Boolean = CanReaderBeConnected(sGUID, rData, sErr)
                If bCanConnect Then
                    rdc = New ReaderWebSocketConnection(rData, webSocket)
                    ' AddOrUpdate replaces any entry already stored under this guid with this
                    ' connection.
                    lstClients.AddOrUpdate(sGUID, rdc, Function(sk, c) rdc)
                    RaiseReaderStreamConnected(rData)
                Else

                    Await webSocket.CloseAsync(System.Net.WebSockets.WebSocketCloseStatus.NormalClosure, sErr, CancellationToken.None)
                    Return False
                End If
            Else
                ' For the empty-guid case the error text is sent as a text message before the
                ' close, whose description repeats it.
                If webSocket.State = System.Net.WebSockets.WebSocketState.Open Then
                    Dim ob As Byte() = System.Text.UTF8Encoding.UTF8.GetBytes(sErr)

                    Await webSocket.SendAsync(New ArraySegment(Of Byte)(ob, 0, ob.Count), System.Net.WebSockets.WebSocketMessageType.Text, True, System.Threading.CancellationToken.None)

                End If
                Await webSocket.CloseAsync(System.Net.WebSockets.WebSocketCloseStatus.NormalClosure, sErr, CancellationToken.None)
                Return False
            End If

            ' Echo loop: each received piece goes back with the same type and EndOfMessage flag,
            ' so messages longer than the 1024-byte buffer are echoed in pieces and still end
            ' correctly.
            While webSocket.State = System.Net.WebSockets.WebSocketState.Open
                Dim receiveResult As System.Net.WebSockets.WebSocketReceiveResult = Await webSocket.ReceiveAsync(New ArraySegment(Of [Byte])(receiveBuffer, 0, receiveBuffer.Length), System.Threading.CancellationToken.None)

                ' Taken per frame so an echo never interleaves with a version push from the timer.
                Await rdc.sendLock.WaitAsync()
                Try
                    ' Answering the client's close frame moves the socket out of Open, which ends
                    ' the loop.
                    If receiveResult.MessageType = System.Net.WebSockets.WebSocketMessageType.Close Then
                        Await webSocket.CloseAsync(System.Net.WebSockets.WebSocketCloseStatus.NormalClosure, "", System.Threading.CancellationToken.None)
                    ElseIf receiveResult.MessageType = System.Net.WebSockets.WebSocketMessageType.Text Then
                        Await webSocket.SendAsync(New ArraySegment(Of [Byte])(receiveBuffer, 0, receiveResult.Count), System.Net.WebSockets.WebSocketMessageType.Text, receiveResult.EndOfMessage, System.Threading.CancellationToken.None)
                    Else
                        Await webSocket.SendAsync(New ArraySegment(Of [Byte])(receiveBuffer, 0, receiveResult.Count), System.Net.WebSockets.WebSocketMessageType.Binary, receiveResult.EndOfMessage, System.Threading.CancellationToken.None)
                    End If
                Finally
                    rdc.sendLock.Release()
                End Try
                ' Pauses the session thread for 100 ms after each received frame.
                Thread.Sleep(100)
            End While
        Catch ex As Exception
        Finally
            If Not webSocket Is Nothing Then
                webSocket.Dispose()
            End If
        End Try
        ' Removes the pair only if the guid still maps to this same instance, so a newer
        ' connection that replaced this one under the same guid stays registered.
        If Not rdc Is Nothing Then
            Dim rcd As ReaderWebSocketConnection = Nothing
            ' Retries until the entry is removed. It stops early if the entry is already gone or
            ' belongs to another connection.
            Do Until DirectCast(lstClients, ICollection(Of KeyValuePair(Of String, ReaderWebSocketConnection))).Remove(New KeyValuePair(Of String, ReaderWebSocketConnection)(sGUID, rdc))
                If Not (lstClients.TryGetValue(sGUID, rcd) AndAlso rcd Is rdc) Then
                    Exit Do
                End If
                Thread.Sleep(1)
            Loop
            ' Reports the connection's latest rData, which UpdateReaderStreamData may have
            ' replaced during the session.
            RaiseReaderStreamDisconnected(rdc.rData)

        End If
        Return True

    End Function
    ''' <summary>
    ''' Rejects a guid that already has a live connection before looking the reader up; only an OK
    ''' lookup returns True, and rData is filled by the lookup call.
    ''' </summary>
    Private Function CanReaderBeConnected(sGUID As String, ByRef rData As ReaderData, ByRef sErr As String) As Boolean
        Dim bCanConnect = False
        If Not findReaderSockByGUID(sGUID) Is Nothing Then
            sErr = "Reader Is already connected"
            Return False
        End If
        Select Case XPressEntryHTTPAPI.GetReaderFromDBOrCacheByGUID(sGUID, rData)
            Case cXPressEntryHTTPAPI_eReply.OK
                bCanConnect = True
            Case cXPressEntryHTTPAPI_eReply.NotFound
                sErr = "Reader Not Found"
                bCanConnect = False
            Case cXPressEntryHTTPAPI_eReply.DBError
                sErr = "DB Error"
                bCanConnect = False
        End Select
        Return bCanConnect
    End Function
    ''' <summary>
    ''' Loads the first non-deleted readers row with this guid into rData. Returns True whenever
    ''' rData ends up non-Nothing, including a value passed in; any exception yields False, and the
    ''' connection is closed and disposed in every case.
    ''' </summary>
    Private Function FindReaderConnected(sGuid As String, ByRef rData As ReaderData) As Boolean
        Dim pName As DbParameter = NewDbParameter("guid", DbType.String, sGuid, -1)
        Dim oConnection As DbConnection = Nothing
        Dim sErr As String = ""
        Try
            oConnection = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
            oConnection.Open()
            ' The guid is bound as the @guid parameter, not concatenated into the SQL text.
            Dim cPass = NewDbCommand("SELECT * from readers where deleted_at IS NULL and guid=@guid", oConnection)
            cPass.Parameters.Add(pName)
            Dim rows As DataRowCollection = GetDataRowsByCommand(cPass, g_sConn, oConnection, sErr)
            If Not rows Is Nothing AndAlso rows.Count > 0 Then
                rData = New ReaderData(rows(0))
            End If
            If Not rData Is Nothing Then Return True
        Catch ex As Exception

        Finally
            If Not oConnection Is Nothing Then
                If oConnection.State = ConnectionState.Open Then oConnection.Close()
                oConnection.Dispose()
                oConnection = Nothing
            End If
        End Try
        Return False

    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Set after the first Dispose so repeated calls do not stop the server or dispose the timer
    ''' twice.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Stops the server before disposing the timer so no tick runs against a disposed timer
    ''' afterwards.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                StopServer()
                tmrVersions.Dispose()
                tmrVersions = Nothing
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
