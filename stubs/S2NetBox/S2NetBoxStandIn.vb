' Stand-in for the NetBox XML API that 038_S2DataManagerPlugin posts to {server_url}goforms/nbapi:
' <NETBOX-API sessionid><COMMAND name><PARAMS/></COMMAND></NETBOX-API>, answered with
' <NETBOX sessionid><RESPONSE command><CODE>SUCCESS|FAIL</CODE>[ERRMSG] items [NEXTKEY]</RESPONSE></NETBOX>.
' Login/Logout/GetAPIVersion/SwitchPartition keep sessions; lists are paged by STARTFROMKEY/NEXTKEY (offsets).
' Store (XML, S2NetBoxSeed.xml): <S2 username password version pagesize> with PARTITIONS, CARDFORMATS, PORTALS,
' READERS, ACCESSLEVELS (KEY, NAME, DETAILS...), ACCESSLEVELGROUPS (KEY, NAME, ACCESSLEVEL/KEY), TIMESPECGROUPS,
' TIMESPECS, READERGROUPS, PEOPLE (PERSON with PARTITIONKEY, LASTMOD, DELETED), PICTURES (PICTURE PERSONID=),
' ACCESSES (ACCESS LOGID); InsertActivity adds an ACTIVITY of its PARAMS to ACTIVITIES. GET upload/pics/<PICTUREURL>
' serves a person's picture file (its PICTURES text) to a session.
Imports System.IO
Imports System.Net
Imports System.Xml

Public Class cS2NetBoxStandIn
    Public ReadOnly Store As XmlDocument
    Private m_listener As HttpListener
    Private ReadOnly m_dicSessions As New Dictionary(Of String, String) ' session id -> partition key
    Private Shared ReadOnly s_dicLists As New Dictionary(Of String, String()) From {
        {"GetPartitions", {"PARTITIONS", "PARTITION"}}, {"GetCardFormats", {"CARDFORMATS", "CARDFORMAT"}}, {"GetPortals", {"PORTALS", "PORTAL"}},
        {"GetReaders", {"READERS", "READER"}}, {"GetAccessLevelGroups", {"ACCESSLEVELGROUPS", "ACCESSLEVELGROUP"}}, {"GetTimeSpecGroups", {"TIMESPECGROUPS", "TIMESPECGROUP"}},
        {"GetTimeSpecs", {"TIMESPECS", "TIMESPEC"}}, {"GetReaderGroups", {"READERGROUPS", "READERGROUP"}}, {"SearchPersonData", {"PEOPLE", "PERSON"}},
        {"GetAccessLevels", {"ACCESSLEVELS", "ACCESSLEVEL"}}, {"GetAccessHistory", {"ACCESSES", "ACCESS"}}}

    Public Sub New(store As XmlDocument)
        Me.Store = store
    End Sub

    Public Sub Start(iPort As Integer)
        m_listener = New HttpListener
        m_listener.Prefixes.Add("http://localhost:" & iPort & "/")
        m_listener.Start()
        m_listener.BeginGetContext(AddressOf OnRequest, Nothing)
    End Sub

    Public Sub [Stop]()
        m_listener.Close()
    End Sub

    Private Sub OnRequest(ar As IAsyncResult)
        Dim ctx As HttpListenerContext
        Try
            ctx = m_listener.EndGetContext(ar)
            m_listener.BeginGetContext(AddressOf OnRequest, Nothing)
        Catch ex As Exception
            Return
        End Try
        Dim body As Byte() = {}
        If ctx.Request.Url.AbsolutePath.TrimEnd("/"c).EndsWith("goforms/nbapi") Then
            Dim req As New XmlDocument
            req.LoadXml(New StreamReader(ctx.Request.InputStream).ReadToEnd())
            SyncLock Store
                body = Text.Encoding.UTF8.GetBytes(Answer(req).OuterXml)
            End SyncLock
            ctx.Response.ContentType = "text/xml"
        ElseIf ctx.Request.Url.AbsolutePath.StartsWith("/upload/pics/") Then
            Dim sPic As String = Nothing
            SyncLock Store
                ctx.Response.StatusCode = PictureFile(Uri.UnescapeDataString(ctx.Request.Url.AbsolutePath.Substring(13)), ctx.Request.Headers("Cookie"), sPic)
            End SyncLock
            body = Text.Encoding.ASCII.GetBytes(If(sPic, ""))
        Else
            ctx.Response.StatusCode = 404
        End If
        ctx.Response.OutputStream.Write(body, 0, body.Length)
        ctx.Response.Close()
    End Sub

    Private Function Answer(req As XmlDocument) As XmlDocument
        Dim cmd As XmlElement = req.DocumentElement("COMMAND")
        Dim sName As String = cmd.GetAttribute("name")
        Dim sSession As String = req.DocumentElement.GetAttribute("sessionid")
        Dim P = Function(s As String) If(cmd("PARAMS")?(s)?.InnerText, "")
        Dim doc As New XmlDocument
        Dim root = doc.AppendChild(doc.CreateElement("NETBOX"))
        Dim resp As XmlElement = root.AppendChild(doc.CreateElement("RESPONSE"))
        resp.SetAttribute("command", sName)
        Dim Add = Sub(sEl As String, sText As String) resp.AppendChild(doc.CreateElement(sEl)).InnerText = sText
        Dim sErr As String = ""
        If sName = "Login" Then
            If P("USERNAME") = Store.DocumentElement.GetAttribute("username") AndAlso P("PASSWORD") = Store.DocumentElement.GetAttribute("password") Then
                sSession = Guid.NewGuid().ToString("N")
                m_dicSessions(sSession) = "1"
            Else
                sErr = "Login failed"
            End If
        ElseIf Not m_dicSessions.ContainsKey(sSession) Then
            sErr = "Invalid session"
        Else
            Select Case sName
                Case "Logout" : m_dicSessions.Remove(sSession)
                Case "GetAPIVersion" : Add("APIVERSION", Store.DocumentElement.GetAttribute("version"))
                Case "SwitchPartition"
                    If Store.SelectSingleNode("/S2/PARTITIONS/PARTITION[KEY='" & P("PARTITIONKEY") & "']") Is Nothing Then sErr = "Partition not found" Else m_dicSessions(sSession) = P("PARTITIONKEY")
                Case "GetAccessLevel"
                    Dim al = Store.SelectSingleNode("/S2/ACCESSLEVELS/ACCESSLEVEL[KEY='" & P("ACCESSLEVELKEY") & "']")
                    If al Is Nothing Then sErr = "not found" Else For Each d As XmlNode In al.SelectNodes("DETAILS") : resp.AppendChild(doc.ImportNode(d, True)) : Next
                Case "GetAccessLevelGroup"
                    Dim alg = Store.SelectSingleNode("/S2/ACCESSLEVELGROUPS/ACCESSLEVELGROUP[KEY='" & P("ACCESSLEVELGROUPKEY") & "']")
                    If alg Is Nothing Then sErr = "not found" Else For Each a As XmlNode In alg.SelectNodes("ACCESSLEVEL") : resp.AppendChild(doc.ImportNode(a, True)) : Next
                Case "GetPicture"
                    Dim pic = Store.SelectSingleNode("/S2/PICTURES/PICTURE[@PERSONID='" & P("PERSONID") & "']")
                    If pic Is Nothing Then sErr = "not found" Else Add("PICTURE", pic.InnerText)
                Case "InsertActivity"
                    Dim lst = If(Store.DocumentElement("ACTIVITIES"), Store.DocumentElement.AppendChild(Store.CreateElement("ACTIVITIES")))
                    Dim act = lst.AppendChild(Store.CreateElement("ACTIVITY"))
                    For Each prm As XmlNode In cmd("PARAMS").ChildNodes : act.AppendChild(Store.ImportNode(prm, True)) : Next
                Case Else
                    If Not s_dicLists.ContainsKey(sName) Then
                        sErr = "Unknown command " & sName
                    Else
                        Dim a = s_dicLists(sName)
                        Dim items = Store.SelectNodes("/S2/" & a(0) & "/" & a(1)).Cast(Of XmlElement).Where(Function(e) Wanted(e, sName, P, m_dicSessions(sSession))).ToList()
                        Dim iSize = If(Store.DocumentElement.HasAttribute("pagesize"), CInt(Store.DocumentElement.GetAttribute("pagesize")), 100)
                        Dim iStart = If(P("STARTFROMKEY") = "", 0, CInt(P("STARTFROMKEY")))
                        For Each e In items.Skip(iStart).Take(iSize)
                            If sName = "GetAccessLevels" Then Add("ACCESSLEVEL", e("KEY").InnerText) Else resp.AppendChild(doc.ImportNode(e, True))
                        Next
                        Add("NEXTKEY", If(iStart + iSize < items.Count, CStr(iStart + iSize), "-1"))
                    End If
            End Select
        End If
        resp.PrependChild(doc.CreateElement("CODE")).InnerText = If(sErr = "", "SUCCESS", "FAIL")
        If sErr <> "" Then Add("ERRMSG", sErr) Else CType(root, XmlElement).SetAttribute("sessionid", sSession)
        Return doc
    End Function

    ' upload/pics/<PICTUREURL> to a session's ".sessionId" cookie: the picture of the person with that PICTUREURL, as the
    ' base64 text kept in PICTURES.
    Private Function PictureFile(sName As String, sCookie As String, ByRef sPic As String) As Integer
        If Not m_dicSessions.ContainsKey(If(sCookie, "").Replace(".sessionId=", "").Trim()) Then Return 401
        Dim person = Store.SelectSingleNode("/S2/PEOPLE/PERSON[PICTUREURL='" & sName & "']")
        sPic = Store.SelectSingleNode("/S2/PICTURES/PICTURE[@PERSONID='" & person?("PERSONID")?.InnerText & "']")?.InnerText
        Return If(sPic Is Nothing, 404, 200)
    End Function

    ' The filters a list command takes: persons by DELETED, partition (ALLPARTITIONS FALSE) and OLDESTLASTMOD; history after AFTERLOGID.
    Private Shared Function Wanted(e As XmlElement, sName As String, P As Func(Of String, String), sPartition As String) As Boolean
        If sName = "SearchPersonData" Then
            If (If(e("DELETED")?.InnerText, "FALSE") = "TRUE") <> (P("DELETED") = "TRUE") Then Return False
            If P("ALLPARTITIONS") = "FALSE" AndAlso If(e("PARTITIONKEY")?.InnerText, "1") <> sPartition Then Return False
            If P("OLDESTLASTMOD") <> "" AndAlso DateTime.Parse(If(e("LASTMOD")?.InnerText, "2000-01-01")) < DateTime.Parse(P("OLDESTLASTMOD")) Then Return False
        ElseIf sName = "GetAccessHistory" Then
            Return CInt(e("LOGID").InnerText) > CInt(If(P("AFTERLOGID") = "", "0", P("AFTERLOGID")))
        End If
        Return True
    End Function

    Public Shared Sub Main(args As String())
        Dim store As New XmlDocument
        store.Load(If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "S2NetBoxSeed.xml")))
        Dim host As New cS2NetBoxStandIn(store)
        host.Start(CInt(args(0)))
        Console.WriteLine("NetBox stand-in on http://localhost:" & args(0) & "/goforms/nbapi; Enter stops it.")
        Dim board As New cFreedomBoardStandIn(If(args.Length > 3, args(3), "0123456789ABCDEF"))
        If args.Length > 2 Then board.Start(CInt(args(2)))
        Console.ReadLine()
        host.Stop()
        If args.Length > 2 Then board.Stop()
    End Sub
End Class
