' Stands in for the BioStar 2 REST API under https://<server>:<port>/api that 027 calls: POST /login (session in the
' bs-session-id header), GET users[/{id}] (with photos), cards/assigned, access_groups, access_levels, devices, doors,
' schedules, holiday_groups as "<Name>Collection" {total, rows} pages (limit/offset, limit 0 = all); POST events/search
' pages the stored events that meet the query's conditions, in its order. The /wsapi web socket: its first message names
' the session ("bs-session-id=<id>"); once POST events/start came with that session, each event AddEvent stores is sent
' to it as {"Event": {...}}.
' Answers come from the store (one list per route), seeded with BioStarSeed.json.
' cBioStarDatabase stands in for BioStar's MariaDB (biostar2_ac, where 027 writes activity logs): a throwaway
' mariadbd of the installed MariaDB on loopback, any user accepted.
Imports System.Diagnostics
Imports System.IO
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json.Linq

Public Class cBioStarHost
    Inherits cStandInHttps

    Public Store As JObject
    Private m_lstSessions As New List(Of String)
    Private ReadOnly m_lstStarted As New List(Of String)
    Private ReadOnly m_dicSockets As New Dictionary(Of String, Stream)

    Public Sub New(jStore As JObject)
        Store = jStore
    End Sub

    Protected Overrides Function Answer(req As cRequest) As cReply
        If Not req.sPath.StartsWith("/api/") Then Return New cReply(404)
        Dim a = req.sPath.Substring(5).Split("/"c)
        If req.sMethod = "POST" AndAlso a(0) = "login" Then
            Dim jBody = JToken.Parse(req.sBody)
            If jBody.Type = JTokenType.String Then jBody = JToken.Parse(jBody.ToString())
            Dim jUser = jBody("User")
            ' Only the one login in Store("account") is accepted here, whereas BioStar lets each
            ' of its operator accounts log in.
            If jUser?("login_id")?.ToString() <> Store("account")("login_id").ToString() OrElse jUser?("password")?.ToString() <> Store("account")("password").ToString() Then Return New cReply(401)
            Dim sSession = Guid.NewGuid().ToString("N")
            SyncLock m_lstSessions
                m_lstSessions.Add(sSession)
            End SyncLock
            Dim rep = Json(New JObject(New JProperty("User", New JObject(New JProperty("login_id", jUser("login_id"))))))
            rep.htHeaders("bs-session-id") = sSession
            Return rep
        End If
        If Not m_lstSessions.Contains(CStr(If(req.htHeaders("bs-session-id"), ""))) Then Return New cReply(401)
        If req.sMethod = "POST" AndAlso req.sPath = "/api/events/start" Then
            SyncLock m_dicSockets : m_lstStarted.Add(CStr(req.htHeaders("bs-session-id"))) : End SyncLock
            Return Json(New JObject(New JProperty("Response", New JObject(New JProperty("code", "0")))))
        End If
        If req.sMethod = "POST" AndAlso req.sPath = "/api/events/search" Then Return SearchEvents(JToken.Parse(req.sBody))
        If req.sMethod <> "GET" OrElse Store(a(0)) Is Nothing Then Return New cReply(404)
        If a(0) = "users" AndAlso a.Length > 1 Then
            Dim jUser = Store("users").FirstOrDefault(Function(u) u("user_id").ToString() = a(1))
            Return If(jUser Is Nothing, New cReply(404), Json(New JObject(New JProperty("User", jUser))))
        End If
        Dim lst = Store(a(0)).Where(Function(r) a.Length < 2 OrElse a(1) <> "assigned" OrElse CStr(r("is_assigned")) = "true").ToList()
        Dim q = HttpUtility.ParseQueryString(req.sQuery)
        Dim iLimit = CInt(Val(If(q("limit"), "0"))), iOffset = CInt(Val(If(q("offset"), "0")))
        Dim sName = String.Concat(a(0).TrimEnd("s"c).Split("_"c).Select(Function(w) Char.ToUpper(w(0)) & w.Substring(1))) & "Collection"
        Return Page(sName, lst, iLimit, iOffset)
    End Function

    Private Shared Function Page(sName As String, lst As List(Of JToken), iLimit As Integer, iOffset As Integer) As cReply
        Return Json(New JObject(New JProperty(sName, New JObject(New JProperty("total", lst.Count.ToString()),
                                New JProperty("rows", New JArray(lst.Skip(iOffset).Take(If(iLimit > 0, iLimit, lst.Count)).ToArray()))))))
    End Function

    ' Stores the event and sends it to every web socket whose session started events.
    Public Sub AddEvent(jEvent As JObject)
        CType(Store("events"), JArray).Add(jEvent)
        Dim ba = Encoding.UTF8.GetBytes(New JObject(New JProperty("Event", jEvent)).ToString())
        Dim baFrame = {CByte(&H81)}.Concat(If(ba.Length < 126, {CByte(ba.Length)}, {CByte(126), CByte(ba.Length >> 8), CByte(ba.Length And 255)})).Concat(ba).ToArray()
        SyncLock m_dicSockets
            For Each kv In m_dicSockets.Where(Function(k) m_lstStarted.Contains(k.Key))
                kv.Value.Write(baFrame, 0, baFrame.Length) : kv.Value.Flush()
            Next
        End SyncLock
    End Sub

    ' The web socket upgrade of /wsapi; reads the client's frames (the session message first) until it closes.
    Protected Overrides Function TakeOver(req As cRequest, s As Stream) As Boolean
        If req.sPath <> "/wsapi" Then Return False
        Dim sAccept = Convert.ToBase64String(SHA1.Create().ComputeHash(Encoding.ASCII.GetBytes(CStr(req.htHeaders("Sec-WebSocket-Key")) & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")))
        Dim baHead = Encoding.ASCII.GetBytes("HTTP/1.1 101 Switching Protocols" & vbCrLf & "Upgrade: websocket" & vbCrLf & "Connection: Upgrade" & vbCrLf & "Sec-WebSocket-Accept: " & sAccept & vbCrLf & vbCrLf)
        s.Write(baHead, 0, baHead.Length) : s.Flush()
        Dim sSession As String = Nothing
        Try
            Do
                Dim baHdr = ReadBytes(s, 2), iOp = baHdr(0) And 15, lLen As Long = baHdr(1) And 127
                If lLen = 126 Then lLen = BitConverter.ToUInt16(ReadBytes(s, 2).Reverse().ToArray(), 0)
                If lLen = 127 Then lLen = BitConverter.ToInt64(ReadBytes(s, 8).Reverse().ToArray(), 0)
                Dim baMask = If((baHdr(1) And 128) <> 0, ReadBytes(s, 4), {0, 0, 0, 0}), baData = ReadBytes(s, CInt(lLen))
                For i = 0 To baData.Length - 1 : baData(i) = baData(i) Xor baMask(i Mod 4) : Next
                ' A close frame ends the loop without a close frame sent back, and ping frames are
                ' read and dropped without a pong, unlike a standard WebSocket server such as
                ' BioStar's, which answers both.
                If iOp = 8 Then Exit Do
                Dim sText = Encoding.UTF8.GetString(baData)
                If iOp = 1 AndAlso sSession Is Nothing AndAlso sText.StartsWith("bs-session-id=") AndAlso m_lstSessions.Contains(sText.Substring(14)) Then
                    sSession = sText.Substring(14)
                    SyncLock m_dicSockets : m_dicSockets(sSession) = s : End SyncLock
                End If
            Loop
        Catch ex As IOException
        End Try
        If sSession IsNot Nothing Then SyncLock m_dicSockets : m_dicSockets.Remove(sSession) : End SyncLock
        Return True
    End Function

    Private Shared Function ReadBytes(s As Stream, iCount As Integer) As Byte()
        Dim ba(iCount - 1) As Byte, iRead = 0
        While iRead < iCount
            Dim n = s.Read(ba, iRead, iCount - iRead)
            If n <= 0 Then Throw New IOException("closed")
            iRead += n
        End While
        Return ba
    End Function

    ' The stored events whose column (a path such as "event_type_id.code") is, by the condition's operator, 3: between
    ' its two values, 7: one of its values; sorted by the first order.
    Private Function SearchEvents(jBody As JToken) As cReply
        If jBody.Type = JTokenType.String Then jBody = JToken.Parse(jBody.ToString())
        Dim jQuery = jBody("Query")
        Dim lst = Store("events").Where(Function(ev) jQuery("conditions").All(Function(c)
                    Dim v = CType(ev.SelectToken(c("column").ToString()), JValue), jValues = c("values").Cast(Of JValue)().ToList()
                    Return v IsNot Nothing AndAlso If(CInt(c("operator")) = 3, v.CompareTo(jValues(0)) >= 0 AndAlso v.CompareTo(jValues(1)) <= 0, jValues.Any(Function(x) x.ToString() = v.ToString()))
                End Function)).ToList()
        Dim jOrder = jQuery("orders")?.FirstOrDefault()
        If jOrder IsNot Nothing Then
            Dim fKey = Function(ev As JToken) CType(ev.SelectToken(jOrder("column").ToString()), JValue)
            lst = If(CBool(jOrder("descending")), lst.OrderByDescending(fKey), lst.OrderBy(fKey)).ToList()
        End If
        Return Page("EventCollection", lst, CInt(jQuery("limit")), CInt(jQuery("offset")))
    End Function
End Class

Public Class cBioStarDatabase
    Private m_proc As Process
    Private m_sDir As String

    Public Sub Start(iPort As Integer)
        m_sDir = Path.Combine(Path.GetTempPath(), "biostar_mdb_" & Guid.NewGuid().ToString("N"))
        Run("mariadb-install-db", "--no-defaults --datadir=" & m_sDir & " --auth-root-authentication-method=normal --skip-test-db --user=" & Environment.UserName)
        m_proc = Process.Start(New ProcessStartInfo("mariadbd", "--no-defaults --datadir=" & m_sDir & " --port=" & iPort & " --bind-address=127.0.0.1 --socket=" & m_sDir & "/sock --log-error=" & m_sDir & "/err.log --skip-grant-tables --innodb-buffer-pool-size=16M --user=" & Environment.UserName) With {.UseShellExecute = False})
        For i = 1 To 100
            Try
                Using cli As New TcpClient("127.0.0.1", iPort)
                End Using
                Using conn As New MySqlConnector.MySqlConnection("server=127.0.0.1;port=" & iPort & ";uid=root;pwd=")
                    conn.Open()
                    Dim cmd = New MySqlConnector.MySqlCommand("CREATE DATABASE biostar2_ac", conn)
                    cmd.ExecuteNonQuery()
                End Using
                Return
            Catch ex As Exception
                If i = 100 Then Throw
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Private Shared Sub Run(sFile As String, sArgs As String)
        Using p = Process.Start(New ProcessStartInfo(sFile, sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
        End Using
    End Sub

    Public Sub [Stop]()
        If m_proc IsNot Nothing AndAlso Not m_proc.HasExited Then m_proc.Kill()
        If m_proc IsNot Nothing Then m_proc.WaitForExit(5000)
        m_proc = Nothing
        If m_sDir IsNot Nothing AndAlso Directory.Exists(m_sDir) Then Directory.Delete(m_sDir, True)
    End Sub
End Class

Public Module modBioStarStandIn
    ' Usage: BioStarStandIn.exe <port> [<MariaDB port> [seed.json]]
    Public Sub Main(args As String())
        Dim host As New cBioStarHost(JObject.Parse(File.ReadAllText(If(args.Length > 2, args(2), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BioStarSeed.json")))))
        host.Start(CInt(args(0)))
        Dim db As New cBioStarDatabase
        If args.Length > 1 Then db.Start(CInt(args(1)))
        Console.WriteLine("BioStar stand-in on https://127.0.0.1:" & args(0) & "/api" & If(args.Length > 1, ", MariaDB biostar2_ac on 127.0.0.1:" & args(1), "") & "; Enter stops it")
        Console.ReadLine()
        host.Stop()
        db.Stop()
    End Sub
End Module
