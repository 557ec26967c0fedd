' Stands in for the HTTPS front of the outside REST hosts (shared by the stand-ins of 047, 055, 056):
' TLS on loopback with the self-signed standin.pfx, one request per connection; a CONNECT first line
' (a client whose default proxy is this server) opens a tunnel, so host names like api.<x> end up here too.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

Public MustInherit Class cStandInHttps
    Private m_listener As TcpListener
    Private m_cert As X509Certificate2
    ' Port of the plain-HTTP SignalR 2 hub on loopback (cStandInHub) that takes the requests under /signalr; 0: none.
    Public iHubPort As Integer

    Public Class cRequest
        Public sMethod, sPath, sQuery, sHost, sBody As String
        Public htHeaders As New Hashtable(StringComparer.OrdinalIgnoreCase)
    End Class

    Public Class cReply
        Public iStatus As Integer = 200
        Public sType As String = "application/json"
        Public baBody As Byte() = {}
        Public htHeaders As New Hashtable
        Public Sub New(iCode As Integer, Optional sText As String = "")
            iStatus = iCode
            baBody = Encoding.UTF8.GetBytes(sText)
        End Sub
    End Class

    Protected MustOverride Function Answer(req As cRequest) As cReply

    ' A stand-in that keeps the connection for itself (a web socket upgrade) serves it here and returns True.
    Protected Overridable Function TakeOver(req As cRequest, s As Stream) As Boolean
        Return False
    End Function

    Public Sub Start(iPort As Integer)
        Dim sPfx = Path.Combine(Path.GetDirectoryName(GetType(cStandInHttps).Assembly.Location), "standin.pfx")
        m_cert = New X509Certificate2(sPfx, "")
        m_listener = New TcpListener(IPAddress.Loopback, iPort)
        m_listener.Start()
        Dim th As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        th.Start(m_listener)
    End Sub

    Public Sub [Stop]()
        If m_listener IsNot Nothing Then m_listener.Stop()
        m_listener = Nothing
    End Sub

    Private Sub AcceptLoop(o As Object)
        Dim lis = DirectCast(o, TcpListener)
        Try
            While True
                Dim cli = lis.AcceptTcpClient()
                Dim th As New Thread(AddressOf Serve) With {.IsBackground = True}
                th.Start(cli)
            End While
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Serve(o As Object)
        Using cli = DirectCast(o, TcpClient)
            Try
                Dim s As Stream = cli.GetStream()
                Dim b(0) As Byte
                cli.Client.Receive(b, SocketFlags.Peek)
                ' A CONNECT head is read and thrown away, so the tunnel always ends at this server
                ' whatever host and port it names, where a proxy would connect on to that host; no
                ' other standard HTTP method starts with C.
                If b(0) = AscW("C"c) Then
                    ReadHead(s)
                    Dim ok = Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                    s.Write(ok, 0, ok.Length)
                    cli.Client.Receive(b, SocketFlags.Peek)
                End If
                If b(0) = &H16 Then
                    Dim ssl As New SslStream(s)
                    ssl.AuthenticateAsServer(m_cert, False, System.Security.Authentication.SslProtocols.Tls12 Or System.Security.Authentication.SslProtocols.Tls11 Or System.Security.Authentication.SslProtocols.Tls, False)
                    s = ssl
                End If
                Dim lstHead = ReadHead(s)
                Dim req As New cRequest
                Dim a = lstHead(0).Split(" "c)
                req.sMethod = a(0)
                Dim sUrl = a(1)
                If sUrl.StartsWith("http") Then sUrl = New Uri(sUrl).PathAndQuery
                Dim i = sUrl.IndexOf("?"c)
                req.sPath = If(i < 0, sUrl, sUrl.Substring(0, i))
                req.sQuery = If(i < 0, "", sUrl.Substring(i + 1))
                For Each sLine In lstHead.Skip(1)
                    Dim j = sLine.IndexOf(":"c)
                    If j > 0 Then req.htHeaders(sLine.Substring(0, j).Trim()) = sLine.Substring(j + 1).Trim()
                Next
                req.sHost = Split(CStr(If(req.htHeaders("Host"), "")), ":")(0)
                ' Only Content-Length sizes the body: a request sent with Transfer-Encoding
                ' chunked, which HTTP/1.1 servers must accept, gets an empty sBody here and its
                ' chunks stay unread.
                Dim iLen = CInt(Val(If(req.htHeaders("Content-Length"), "0")))
                Dim baBody(iLen - 1) As Byte
                Dim iRead = 0
                While iRead < iLen
                    Dim n = s.Read(baBody, iRead, iLen - iRead)
                    If n <= 0 Then Exit While
                    iRead += n
                End While
                req.sBody = Encoding.UTF8.GetString(baBody, 0, iRead)
                If TakeOver(req, s) Then Return
                If iHubPort > 0 AndAlso req.sPath.StartsWith("/signalr", StringComparison.OrdinalIgnoreCase) Then
                    PipeToHub(s, lstHead, baBody, iRead)
                    Return
                End If
                Dim rep As cReply
                Try
                    rep = Answer(req)
                Catch ex As Exception
                    rep = New cReply(500, ex.Message)
                End Try
                ' The reason phrase is the HttpStatusCode enum name, such as NotFound for 404
                ' rather than the standard Not Found, and just the number again for a code the
                ' enum lacks.
                Dim sHead = "HTTP/1.1 " & rep.iStatus & " " & CType(rep.iStatus, HttpStatusCode).ToString() & vbCrLf &
                            "Content-Type: " & rep.sType & vbCrLf & "Content-Length: " & rep.baBody.Length & vbCrLf & "Connection: close" & vbCrLf &
                            String.Concat(rep.htHeaders.Keys.Cast(Of String)().Select(Function(k) k & ": " & CStr(rep.htHeaders(k)) & vbCrLf)) & vbCrLf
                Dim baHead = Encoding.ASCII.GetBytes(sHead)
                s.Write(baHead, 0, baHead.Length)
                s.Write(rep.baBody, 0, rep.baBody.Length)
                s.Flush()
                s.Close()
            Catch ex As Exception
            End Try
        End Using
    End Sub

    ' Hands one request to the hub (host and connection headers set for it) and streams its answer back until it ends.
    Private Sub PipeToHub(s As Stream, lstHead As List(Of String), baBody As Byte(), iLen As Integer)
        Using hub As New TcpClient("127.0.0.1", iHubPort)
            Dim hs = hub.GetStream()
            Dim sHead = lstHead(0) & vbCrLf & "Host: 127.0.0.1:" & iHubPort & vbCrLf & "Connection: close" & vbCrLf &
                        String.Concat(lstHead.Skip(1).Where(Function(l) Not l.StartsWith("Host:", StringComparison.OrdinalIgnoreCase) AndAlso Not l.StartsWith("Connection:", StringComparison.OrdinalIgnoreCase)).Select(Function(l) l & vbCrLf)) & vbCrLf
            Dim baHead = Encoding.ASCII.GetBytes(sHead)
            hs.Write(baHead, 0, baHead.Length)
            hs.Write(baBody, 0, iLen)
            Dim buf(8191) As Byte
            Dim n = hs.Read(buf, 0, buf.Length)
            While n > 0
                s.Write(buf, 0, n)
                s.Flush()
                n = hs.Read(buf, 0, buf.Length)
            End While
        End Using
        s.Close()
    End Sub

    Private Shared Function ReadHead(s As Stream) As List(Of String)
        Dim lst As New List(Of String)
        Dim sb As New StringBuilder
        While True
            Dim c = s.ReadByte()
            If c < 0 Then Throw New IOException("connection closed")
            If c = 10 Then
                Dim sLine = sb.ToString().TrimEnd(ChrW(13))
                sb.Clear()
                If sLine = "" Then Return lst
                lst.Add(sLine)
            Else
                sb.Append(ChrW(c))
            End If
        End While
        Return lst
    End Function

    Protected Shared Function Json(o As Object, Optional iStatus As Integer = 200) As cReply
        Return New cReply(iStatus, Newtonsoft.Json.JsonConvert.SerializeObject(o))
    End Function
End Class
