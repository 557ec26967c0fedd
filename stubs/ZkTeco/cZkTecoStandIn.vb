' Stand-in for the access server: its REST API (http://localhost:<restPort>/api/..., access_token: person/getLargestPin,
' person/list, accLevel/list, reader/accList, PersArea/area/list, transaction/list, answering {"code":0,"data":...}), the device push
' protocol on <pushPort> (/iclock/cdata, /iclock/registry, /iclock/push, /iclock/ping; rtlog records and pings of a
' registered device are kept) and its PostgreSQL database (db "standin_zkteco_<id>", one per start, tables acc_door and acc_level_door). It keeps the
' persons, levels, readers, areas and transactions it is given (a JSON seed: {"persons":[..],"levels":[..],"readers":[..],"areas":[..],"transactions":[..]}).
Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Npgsql

Namespace Global.ZkTecoStandIn

    Public Class cZkTecoStandIn
        Public AccessToken As String
        Public ReadOnly Store As JObject
        ' Device serial no. -> registry code and session id; the rtlog lines each device sent.
        Public ReadOnly Devices As New Dictionary(Of String, String())
        Public ReadOnly RtLogs As New List(Of String)
        Public ReadOnly Pings As New List(Of String) ' serial numbers of the registered devices' pings, in turn
        Private ReadOnly m_lstListeners As New List(Of HttpListener)
        ' This start's database (so two starts on one machine do not share one) and the connection string that made it.
        Public Database As String
        Private m_sConn As String

        Public Sub New(sAccessToken As String, seed As JObject)
            AccessToken = sAccessToken : Store = seed
        End Sub

        ' Makes this start's database and its tables, keyed as the server keeps them; sConn names a role that may create databases.
        Public Sub CreateDatabase(sConn As String, sSQL As String)
            Database = "standin_zkteco_" & Guid.NewGuid().ToString("N") : m_sConn = sConn
            Using conn As New NpgsqlConnection(sConn & ";Pooling=false;Enlist=false;Database=postgres")
                conn.Open()
                Dim cmd = New NpgsqlCommand("CREATE DATABASE " & Database, conn)
                cmd.ExecuteNonQuery()
            End Using
            Using conn As New NpgsqlConnection(sConn & ";Pooling=false;Enlist=false;Database=" & Database)
                conn.Open()
                Dim cmd = New NpgsqlCommand("CREATE TABLE acc_door (id varchar(50) PRIMARY KEY, company_id varchar(50), door_no int, name varchar(100), dev_id varchar(50));" &
                                            "CREATE TABLE acc_level_door (id varchar(50) PRIMARY KEY, level_id varchar(50), door_id varchar(50));" & sSQL, conn)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Sub Start(iRestPort As Integer, iPushPort As Integer)
            For Each kv In {New KeyValuePair(Of Integer, Action(Of HttpListenerContext))(iRestPort, AddressOf ServeRest), New KeyValuePair(Of Integer, Action(Of HttpListenerContext))(iPushPort, AddressOf ServePush)}
                Dim l As New HttpListener
                l.Prefixes.Add("http://localhost:" & kv.Key & "/")
                l.Start()
                m_lstListeners.Add(l)
                Dim serve = kv.Value
                Threading.Tasks.Task.Run(Sub()
                                             While l.IsListening
                                                 Try
                                                     serve(l.GetContext())
                                                 Catch ex As Exception
                                                     ' Mono's closed listener still says it is listening; its GetContext throws ObjectDisposedException.
                                                     If Not l.IsListening OrElse TypeOf ex Is ObjectDisposedException Then Return
                                                 End Try
                                             End While
                                         End Sub)
            Next
        End Sub

        Public Sub [Stop]()
            For Each l In m_lstListeners
                l.Close()
            Next
            m_lstListeners.Clear()
            ' The database goes down with the host: its pooled connections are closed.
            NpgsqlConnection.ClearAllPools()
            If Database Is Nothing Then Return
            Using conn As New NpgsqlConnection(m_sConn & ";Pooling=false;Enlist=false;Database=postgres")
                conn.Open()
                Dim cmd = New NpgsqlCommand("DROP DATABASE IF EXISTS " & Database & " WITH (FORCE)", conn)
                cmd.ExecuteNonQuery()
            End Using
            Database = Nothing
        End Sub

        Private Shared Sub Reply(ctx As HttpListenerContext, iStatus As Integer, sBody As String, sType As String)
            Dim ab = Text.Encoding.UTF8.GetBytes(sBody)
            ctx.Response.StatusCode = iStatus
            ctx.Response.ContentType = sType
            ctx.Response.OutputStream.Write(ab, 0, ab.Length)
            ctx.Response.Close()
        End Sub

        Private Sub ServeRest(ctx As HttpListenerContext)
            Dim q = ctx.Request.QueryString
            ' A token given twice (in the route and as a parameter) counts by its first value.
            If q.GetValues("access_token")?(0) <> AccessToken Then
                Reply(ctx, 401, "{""code"":-1,""message"":""invalid access_token""}", "application/json")
                Return
            End If
            Dim sPath = ctx.Request.Url.AbsolutePath.ToLowerInvariant()
            Dim data As JToken
            Select Case sPath
                Case "/api/person/getlargestpin"
                    data = CStr(Store("persons").Select(Function(p) CLng(p("pin"))).DefaultIfEmpty(0).Max())
                Case "/api/person/list"
                    Dim iSize = CInt(q("pageSize")), iPage = CInt(q("pageNo"))
                    Dim persons = Store("persons").Where(Function(p) q("authAreaId") Is Nothing OrElse CStr(p("authAreaId")) = q("authAreaId"))
                    data = New JArray(persons.Skip((iPage - 1) * iSize).Take(iSize).Select(Function(p)
                                                                                               Dim o = CType(p.DeepClone(), JObject)
                                                                                               If q("PhotoStatus") Is Nothing Then o.Remove("personPhoto")
                                                                                               Return o
                                                                                           End Function))
                Case "/api/acclevel/list" : data = Store("levels")
                Case "/api/reader/acclist" : data = Store("readers")
                Case "/api/persarea/area/list" : data = Store("areas")
                Case "/api/transaction/list"
                    ' The transactions kept (eventTime "yyyy-MM-dd HH:mm:ss") from startDate (dd-MM-yyyy HH:mm:ss) on, in one page.
                    Dim dtStart = Date.ParseExact(q("startDate"), "dd-MM-yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                    data = New JArray(If(Store("transactions"), New JArray()).Where(Function(t) CDate(t("eventTime")) >= dtStart))
                Case Else
                    Reply(ctx, 404, "{""code"":-1,""message"":""not found""}", "application/json")
                    Return
            End Select
            Reply(ctx, 200, New JObject From {{"code", 0}, {"message", "success"}, {"data", data}}.ToString(), "application/json")
        End Sub

        ' The device side: an unknown device is told 406 until it registers; a registered one gets a session for its pushes.
        Private Sub ServePush(ctx As HttpListenerContext)
            ' The device's routes carry the request line's " HTTP/1.1" into the query; the serial number ends at the space.
            Dim sSN = ctx.Request.QueryString("SN")?.Split(" "c)(0)
            Dim sBody As String
            Using sr As New IO.StreamReader(ctx.Request.InputStream)
                sBody = sr.ReadToEnd()
            End Using
            SyncLock Devices
                Dim bKnown = sSN IsNot Nothing AndAlso Devices.ContainsKey(sSN)
                Select Case ctx.Request.Url.AbsolutePath.ToLowerInvariant()
                    Case "/iclock/registry"
                        Devices(sSN) = {Guid.NewGuid().ToString("N").Substring(0, 10), ""}
                        Reply(ctx, 200, "RegistryCode=" & Devices(sSN)(0) & vbLf & "Result=true", "text/plain")
                    Case "/iclock/push"
                        If Not bKnown Then
                            Reply(ctx, 406, "406", "text/plain")
                        Else
                            Devices(sSN)(1) = Guid.NewGuid().ToString("N")
                            Reply(ctx, 200, "ServerVersion=3.0" & vbLf & "SessionID=" & Devices(sSN)(1) & vbLf & "TimeoutSec=10", "text/plain")
                        End If
                    Case "/iclock/cdata"
                        If Not bKnown Then
                            Reply(ctx, 200, "406", "text/plain")
                        ElseIf ctx.Request.HttpMethod <> "POST" Then
                            Reply(ctx, 200, "OK", "text/plain")
                        ElseIf ctx.Request.Headers("SessionID") <> Devices(sSN)(1) Then
                            Reply(ctx, 401, "session", "text/plain")
                        Else
                            SyncLock RtLogs
                                RtLogs.AddRange(sBody.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries))
                            End SyncLock
                            Reply(ctx, 200, "OK", "text/plain")
                        End If
                    Case "/iclock/ping"
                        If bKnown Then Pings.Add(sSN)
                        Reply(ctx, If(bKnown, 200, 406), If(bKnown, "OK", "406"), "text/plain")
                    Case Else
                        Reply(ctx, 404, "", "text/plain")
                End Select
            End SyncLock
        End Sub

        ' ZkTecoStandIn.exe <restPort> <pushPort> <access_token> <seed.json> "<Host=..;Username=..;Password=..>" [doors.sql]
        Public Shared Sub Main(args() As String)
            Dim host As New cZkTecoStandIn(args(2), JObject.Parse(IO.File.ReadAllText(args(3))))
            host.CreateDatabase(args(4), If(args.Length > 5, IO.File.ReadAllText(args(5)), ""))
            host.Start(CInt(args(0)), CInt(args(1)))
            Console.WriteLine("ZkTeco stand-in: REST on " & args(0) & ", push on " & args(1) & ", database " & host.Database & "; Enter stops it.")
            Console.ReadLine()
            host.Stop()
        End Sub
    End Class
End Namespace
