' Accepts TCP connections and gives each one a ThreadedClient. That client's ProcessHttpData event
' parses the request by hand, passes it to XPressEntryHTTPAPI.ProcessWebRequestFunction and writes
' one response with Connection: close. A successful /reader_stream request keeps its socket
' instead: it is recorded in m_lstStreams with its ReaderData, and PushToStreams writes every
' CachedVersionChanged payload to each recorded socket. ClientClose removes the entry, and
' StopServer unhooks the version handler and closes the stream sockets, which ends their blocking
' reads.
Imports System.IdentityModel.Selectors
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Ralvaria.Models
Imports Ralvaria.Utilities.Logging

''' <summary>
''' The legacy handheld server: plain HTTP on a TcpListener, one ThreadedClient per request, answered by
''' XPressEntryHTTPAPI. A reader's "/reader_stream" request is its stream while that connection lasts: the versions, then each change.
''' </summary>
Public Class HTTPServer
    Private m_iPort As Integer
    Private m_oListener As TcpListener
    ''' <summary>
    ''' Request handling adds entries, ClientClose removes them and PushToStreams enumerates them,
    ''' so all three touch this map.
    ''' </summary>
    Private m_lstStreams As New ConcurrentDictionary(Of ThreadedClient, ReaderData)

    Public Event HttpInfo(sActivity As String, lvl As LOG_TYPE)
    Public Event ServerError(sError As String)
    Public Event UserCreated(iUserID As Integer)
    Public Event ServerActivityData(lst As List(Of ActivityData))
    Public Event ServerLogActivity(lst As List(Of LogEntry))
    Public Event ReaderStreamConnected(rData As ReaderData)
    Public Event ReaderStreamDisconnected(rData As ReaderData)
    Public Event ReaderSetupOccurred(rdr As ReaderData)
    Public Event HandheldSetupNumberDevicesChanged(iCount As Integer)

    Public Sub New(iPort As Integer, oAuth As UserNamePasswordValidator)
        m_iPort = iPort
    End Sub

    Public Sub StartServer()
        m_oListener = New TcpListener(IPAddress.Any, m_iPort)
        m_oListener.Start()
        ' The listener travels as the async state, and AcceptClient queues the next accept itself,
        ' so one accept is pending at a time.
        m_oListener.BeginAcceptTcpClient(AddressOf AcceptClient, m_oListener)
        AddHandler XPressReports.CachedVersionsHandler.CachedVersionChanged, AddressOf PushToStreams
        RaiseEvent HttpInfo("Legacy HTTP server listening on port " & m_iPort, LOG_TYPE.INFORMATION)
    End Sub

    Public Sub StopServer()
        If m_oListener IsNot Nothing Then m_oListener.Stop()
        m_oListener = Nothing
        ' Once the handler is removed no more pushes happen. Closing each stream socket then ends
        ' the read loop in ProcessHttpData.
        RemoveHandler XPressReports.CachedVersionsHandler.CachedVersionChanged, AddressOf PushToStreams
        For Each tc In m_lstStreams.Keys
            tc.TcpClient.Close()
        Next
    End Sub

    Public Function GetConnectedReaderStreams() As List(Of ReaderData)
        Return m_lstStreams.Values.ToList()
    End Function

    Private Sub AcceptClient(ar As IAsyncResult)
        Dim oListener As TcpListener = ar.AsyncState
        Try
            ' Handlers are attached before the thread starts, so no data or close event is raised
            ' unhandled.
            Dim tc As New ThreadedClient(oListener.EndAcceptTcpClient(ar))
            AddHandler tc.ProcessHttpData, AddressOf ProcessHttpData
            AddHandler tc.ClientClose, AddressOf ClientClose
            AddHandler tc.ClientError, Sub(c, sErr) RaiseEvent ServerError(sErr)
            tc.ClientThread.Start()
            oListener.BeginAcceptTcpClient(AddressOf AcceptClient, oListener)
        Catch ex As ObjectDisposedException
            ' StopServer closed the listener.
        End Try
    End Sub

    ''' <summary>Reads the request (request line, headers, body), answers it through XPressEntryHTTPAPI.</summary>
    Private Sub ProcessHttpData(tc As ThreadedClient, baRecvBytes() As Byte)
        Dim sReq As String = Encoding.UTF8.GetString(baRecvBytes)
        Dim iHeadEnd As Integer = sReq.IndexOf(vbCrLf & vbCrLf)
        ' The header block is the text before the first blank line. For "GET /a HTTP/1.1\r\nHost:
        ' x\r\n\r\n" the lines are "GET /a HTTP/1.1" and "Host: x". Without a blank line the whole
        ' text is headers and no body is set.
        Dim saLines() As String = sReq.Substring(0, If(iHeadEnd < 0, sReq.Length, iHeadEnd)).Split({vbCrLf}, StringSplitOptions.None)
        Dim saFirst() As String = saLines(0).Split(" "c)
        ' Request_Filename keeps any query string. A request line with no space gives "/" as the
        ' path.
        Dim http As New XPressReports.HttpData With {.Request_Method = saFirst(0), .Request_Filename = If(saFirst.Length > 1, saFirst(1), "/"), .Request_Headers = New Hashtable(StringComparer.OrdinalIgnoreCase),
            .Request_RemoteIP = CType(tc.TcpClient.Client.RemoteEndPoint, IPEndPoint).Address.ToString(), .Request_ID = Now.ToString("yyyyMMddHHmmssfff_") & New Random().Next}
        Dim baMore(4095) As Byte
        For Each sLine In saLines.Skip(1)
            ' The name is the text before the first colon. Lines with no colon, or a colon at
            ' position 0, are skipped, and a repeated header keeps its last value.
            If sLine.IndexOf(":"c) > 0 Then http.Request_Headers(sLine.Substring(0, sLine.IndexOf(":"c)).Trim()) = sLine.Substring(sLine.IndexOf(":"c) + 1).Trim()
        Next
        If iHeadEnd >= 0 Then
            ' The client read takes what arrived first; the rest of a Content-Length body is read here.
            Dim lstBody As New List(Of Byte)(baRecvBytes.Skip(Encoding.UTF8.GetByteCount(sReq.Substring(0, iHeadEnd + 4))))
            ' A missing or non-numeric Content-Length counts as 0, so only bytes already received
            ' form the body. With a length of 100 and 60 body bytes in hand, reads continue until
            ' at least 100 arrive or the peer stops sending.
            Do While lstBody.Count < Ralvaria.Utilities.modGeneral.NullToInteger(http.Request_Headers("Content-Length"), 0)
                Dim iRead As Integer = tc.TcpClient.GetStream().Read(baMore, 0, baMore.Length)
                If iRead <= 0 Then Exit Do
                lstBody.AddRange(baMore.Take(iRead))
            Loop
            http.Request_Body = lstBody.ToArray()
        End If
        ' The response status, content type and body are read back from the same HttpData object.
        XPressReports.XPressEntryHTTPAPI.ProcessWebRequestFunction(http)
        Dim sBody As String = If(http.Response_Body Is Nothing, "", Encoding.UTF8.GetString(http.Response_Body))
        ' The reason phrase is the enum name, so 404 gives "NotFound". The blank line ending the
        ' head is added by whichever branch sends.
        Dim sHead As String = "HTTP/1.1 " & http.Response_Number & " " & CType(http.Response_Number, HttpStatusCode).ToString() & vbCrLf & "Content-Type: " & http.Response_ContentType & vbCrLf
        ' Any status other than 200 on /reader_stream is sent as an ordinary closed response.
        If http.Response_Number = 200 AndAlso http.Request_Filename.StartsWith("/reader_stream") Then
            ' A stream is answered with the versions and stays open, each change of them pushed (PushToStreams), until the reader closes it.
            Dim iQuery As Integer = http.Request_Filename.IndexOf("?"c)
            ' For "/reader_stream?id=5" the reader is looked up from "id=5".
            Dim rData = XPressReports.XPressEntryHTTPAPI.FindReader(Web.HttpUtility.ParseQueryString(If(iQuery < 0, "", http.Request_Filename.Substring(iQuery + 1))))
            tc.IsReaderStream = True
            WriteToStream(tc, sHead & vbCrLf & sBody)
            ' The stream is recorded only after the initial versions are written, so pushed
            ' changes always follow them.
            m_lstStreams(tc) = rData
            RaiseEvent ReaderStreamConnected(rData)
            ' A timeout of 0 means no limit: incoming bytes are discarded until the reader closes
            ' or StopServer closes the socket.
            tc.TcpClient.ReceiveTimeout = 0
            Try
                Do While tc.TcpClient.GetStream().Read(baMore, 0, baMore.Length) > 0
                Loop
            Catch ex As Exception
                ' StopServer closed it.
            End Try
            ' Nothing more is sent here. The entry leaves m_lstStreams only through ClientClose.
            Return
        End If
        tc.SendData(sHead & "Content-Length: " & Encoding.UTF8.GetByteCount(sBody) & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & sBody)
    End Sub

    ''' <summary>One piece of a stream, ended by a line break (the versions end with none).</summary>
    Private Sub WriteToStream(tc As ThreadedClient, sText As String)
        Dim ba() As Byte = Encoding.UTF8.GetBytes(sText & vbCrLf)
        tc.TcpClient.GetStream().Write(ba, 0, ba.Length)
    End Sub

    ''' <summary>The versions, when they change, to every open reader stream.</summary>
    Private Sub PushToStreams(oVersions As Object)
        ' A failed write to one reader is reported, and the remaining streams still receive the
        ' push. The failing entry stays in the map.
        For Each tc In m_lstStreams.Keys
            Try
                WriteToStream(tc, CStr(oVersions))
            Catch ex As Exception
                RaiseEvent ServerError("Reader stream push failed: " & ex.Message)
            End Try
        Next
    End Sub

    Private Sub ClientClose(tc As ThreadedClient)
        Dim rData As ReaderData = Nothing
        ' TryRemove raises the disconnect event only for clients that were streams, and only once.
        If m_lstStreams.TryRemove(tc, rData) Then RaiseEvent ReaderStreamDisconnected(rData)
    End Sub
End Class
