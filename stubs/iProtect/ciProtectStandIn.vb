' Stand-in for the access-control server's web front end (http://localhost:<port>/Webcontrols): the form login
' POST j_security_check (j_username/j_password, a JSESSIONID cookie) and POST xmlsql, which runs the <query><sql> it is
' given on the server's database and answers <ROWSET><ROW>..</ROW></ROWSET> as text/xml (<ERROR><DESCRIPTION> on a
' fault, the login page as text/html without a session). The database is SQLite (tables PERSON, ACCESSKEY, CARDCLASS,
' READER, AREA, ...), seeded through its own SQL; binary columns are answered in hex.
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports Microsoft.Data.Sqlite

Namespace Global.iProtectStandIn

    Public Class ciProtectStandIn
        Public UserName As String, Password As String
        Private ReadOnly m_db As SqliteConnection
        Private ReadOnly m_sessions As New HashSet(Of String)
        Private m_listener As HttpListener

        Public Sub New(sUserName As String, sPassword As String)
            UserName = sUserName : Password = sPassword
            SQLitePCL.Batteries_V2.Init()
            m_db = New SqliteConnection("Data Source=:memory:")
            m_db.Open()
        End Sub

        Public Sub Start(iPort As Integer)
            m_listener = New HttpListener
            m_listener.Prefixes.Add("http://localhost:" & iPort & "/Webcontrols/")
            m_listener.Start()
            Threading.Tasks.Task.Run(Sub() Serve(m_listener))
        End Sub

        Public Sub [Stop]()
            m_listener.Close()
        End Sub

        ' Runs SQL on the server's database; a query's rows come back as ROWSET XML.
        Public Function Execute(sSQL As String) As XElement
            SyncLock m_db
                ' The server's paging is "OFFSET n LIMIT m"; SQLite wants LIMIT first.
                sSQL = Regex.Replace(sSQL, "OFFSET\s+(\d+)\s+LIMIT\s+(\d+)", "LIMIT $2 OFFSET $1", RegexOptions.IgnoreCase)
                Using cmd = m_db.CreateCommand()
                    cmd.CommandText = sSQL
                    Using rdr = cmd.ExecuteReader()
                        Dim xRet As New XElement("ROWSET")
                        While rdr.Read()
                            Dim xRow As New XElement("ROW")
                            For i = 0 To rdr.FieldCount - 1
                                If rdr.IsDBNull(i) Then Continue For
                                Dim o = rdr.GetValue(i)
                                xRow.Add(New XElement(rdr.GetName(i), If(TypeOf o Is Byte(), BitConverter.ToString(CType(o, Byte())).Replace("-", ""), o)))
                            Next
                            xRet.Add(xRow)
                        End While
                        Return xRet
                    End Using
                End Using
            End SyncLock
        End Function

        Private Sub Serve(listener As HttpListener)
            While listener.IsListening
                Dim ctx As HttpListenerContext
                Try
                    ctx = listener.GetContext()
                Catch ex As Exception
                    Return
                End Try
                Dim sBody As String
                Using sr As New IO.StreamReader(ctx.Request.InputStream)
                    sBody = sr.ReadToEnd()
                End Using
                Dim sType = "text/xml", sReply As String
                Dim sSession = ctx.Request.Cookies("JSESSIONID")?.Value
                If ctx.Request.Url.AbsolutePath.EndsWith("/j_security_check") Then
                    Dim form = Web.HttpUtility.ParseQueryString(sBody)
                    If form("j_username") = UserName AndAlso form("j_password") = Password Then
                        sSession = Guid.NewGuid().ToString("N")
                        SyncLock m_sessions
                            m_sessions.Add(sSession)
                        End SyncLock
                        ctx.Response.AppendCookie(New Cookie("JSESSIONID", sSession, "/"))
                        sReply = "<LOGIN>OK</LOGIN>"
                    Else
                        sType = "text/html" : sReply = "<html><body>Login failed</body></html>"
                    End If
                ElseIf sSession Is Nothing OrElse Not m_sessions.Contains(sSession) Then
                    sType = "text/html" : sReply = "<html><body><form action=""j_security_check"" method=""post""></form></body></html>"
                Else
                    Try
                        sReply = Execute(XElement.Parse(sBody).Element("sql").Value).ToString()
                    Catch ex As Exception
                        sReply = New XElement("ROWSET", New XElement("ERROR", New XElement("DESCRIPTION", ex.Message))).ToString()
                    End Try
                End If
                Dim abReply = Text.Encoding.UTF8.GetBytes(sReply)
                ctx.Response.ContentType = sType & "; charset=UTF-8"
                ctx.Response.OutputStream.Write(abReply, 0, abReply.Length)
                ctx.Response.Close()
            End While
        End Sub

        ' iProtectStandIn.exe <port> <user> <password> [seed.sql]
        Public Shared Sub Main(args() As String)
            Dim host As New ciProtectStandIn(args(1), args(2))
            If args.Length > 3 Then host.Execute(IO.File.ReadAllText(args(3)))
            host.Start(CInt(args(0)))
            Console.WriteLine("iProtect stand-in on http://localhost:" & args(0) & "/Webcontrols; Enter stops it.")
            Console.ReadLine()
            host.Stop()
        End Sub
    End Class
End Namespace
