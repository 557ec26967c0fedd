' Stands in for the EntraPass SmartLink service that 019 KantechDataManager talks to (http://<host>:<port>/SmartService/):
' Login (plain or EncryptUtil-encrypted credentials) hands out session keys, Logout ends them, every other call needs a
' live sdKey (else a StandardFault "Error Code = 62"); GET <path> answers the <Route path="..."> of its store, GetFind
' pages the card rows by PKDATA, POST Cards/0 adds the posted card as the next Cards/<id>, POST LogAndEvents/0 keeps the posted LogEventInfo in lstLoggedEvents. EventsAndStayAlive
' hands a session the <Events> rows added since its last poll (or its login), after the rows of its QuickReportMessages
' (the stored events of the asked period, then a row whose SRC is minus the report number); ListModifiedSince lists the
' routes of the asked component modified since the asked time.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web

Public Class cKantechStandIn
    Public Store As XElement
    Public ReadOnly lstLoggedEvents As New List(Of XElement)
    ' Per session key: how many <Events> rows it has read, and its report rows still to hand out.
    Private ReadOnly m_dicSessions As New Dictionary(Of String, Integer)
    Private ReadOnly m_dicReportRows As New Dictionary(Of String, List(Of XElement))
    Private m_iLastReport As Integer
    Private m_listener As HttpListener

    Public Sub New(xSeed As XElement)
        Store = xSeed
    End Sub

    Public Sub Start(iPort As Integer)
        m_listener = New HttpListener
        m_listener.Prefixes.Add("http://localhost:" & iPort & "/")
        m_listener.Start()
        m_listener.BeginGetContext(AddressOf OnContext, m_listener)
    End Sub

    Public Sub [Stop]()
        If m_listener IsNot Nothing Then m_listener.Close()
        m_listener = Nothing
    End Sub

    Private Sub OnContext(ar As IAsyncResult)
        Dim lis = DirectCast(ar.AsyncState, HttpListener)
        Dim ctx As HttpListenerContext
        Try
            ctx = lis.EndGetContext(ar)
            lis.BeginGetContext(AddressOf OnContext, lis)
        Catch ex As Exception
            Exit Sub
        End Try
        Dim iStatus = 200
        Dim x As XElement
        Try
            x = Answer(ctx.Request)
            If x Is Nothing Then iStatus = 404 : x = New XElement("NotFound")
        Catch ex As Exception
            iStatus = 500 : x = New XElement("Error", ex.Message)
        End Try
        Dim ba = Encoding.UTF8.GetBytes(x.ToString())
        ctx.Response.StatusCode = iStatus
        ctx.Response.ContentType = "application/xml"
        ctx.Response.OutputStream.Write(ba, 0, ba.Length)
        ctx.Response.Close()
    End Sub

    Private Shared Function Fault(sMessage As String, iCode As Integer) As XElement
        Return New XElement("StandardFault", New XElement("Message", sMessage & " Error Code = " & iCode))
    End Function

    Private Function Answer(req As HttpListenerRequest) As XElement
        Dim sPath = req.Url.AbsolutePath
        If Not sPath.StartsWith("/SmartService/") Then Return Nothing
        sPath = sPath.Substring("/SmartService/".Length)
        Dim q = HttpUtility.ParseQueryString(req.Url.Query)
        If sPath = "Login" Then
            Dim sUser = Store.@user, sPass = Store.@password
            If q("encrypted") = "1" Then
                Dim oUtil As New EntraPass.Util.EncryptUtil()
                sUser = oUtil.Encrypt(sUser, Store.@password) : sPass = oUtil.Encrypt(sPass, Store.@password)
            End If
            If q("userName") <> sUser OrElse q("password") <> sPass Then Return Fault("Invalid user name or password.", 1)
            Dim sKey = Guid.NewGuid().ToString("N")
            SyncLock m_dicSessions : m_dicSessions(sKey) = Store.Elements("Events").Elements().Count() : m_dicReportRows(sKey) = New List(Of XElement) : End SyncLock
            Return New XElement("LoginResult", New XElement("SessionKey", sKey))
        End If
        SyncLock m_dicSessions
            Dim sKey = q("sdKey")
            If sKey Is Nothing OrElse Not m_dicSessions.ContainsKey(sKey) Then Return Fault("Session key is not valid.", 62)
            If sPath = "Logout" Then m_dicSessions.Remove(sKey) : Return New XElement("Result", "OK")
            Dim lstEvents = Store.Elements("Events").Elements().ToList()
            If sPath = "EventsAndStayAlive" Then
                Dim xRows As New XElement("ArrayOfSmartLinkDataRow", m_dicReportRows(sKey), lstEvents.Skip(m_dicSessions(sKey)))
                m_dicSessions(sKey) = lstEvents.Count : m_dicReportRows(sKey).Clear()
                Return xRows
            End If
            If sPath = "QuickReportMessages" Then
                Dim dtFrom = Date.ParseExact(q("StartDate") & q("StartTime"), "yyyyMMddHH:mm:ss", Nothing), dtTo = Date.ParseExact(q("EndDate") & q("EndTime"), "yyyyMMddHH:mm:ss", Nothing)
                m_iLastReport += 1
                m_dicReportRows(sKey).AddRange(lstEvents.Where(Function(r) Date.Parse(RowValue(r, "DT", "Value")) >= dtFrom AndAlso Date.Parse(RowValue(r, "DT", "Value")) <= dtTo))
                m_dicReportRows(sKey).Add(<SmartLinkDataRow><item><key><string>SRC</string></key><Value><%= -m_iLastReport %></Value></item></SmartLinkDataRow>)
                Return New XElement("int", m_iLastReport)
            End If
        End SyncLock
        If req.HttpMethod = "POST" Then
            If sPath = "Cards/0" Then
                ' A new card gets the next card id and its own route.
                Using sr As New StreamReader(req.InputStream)
                    SyncLock Store
                        Dim iID = Store.Elements("Route").Where(Function(r) r.@path.StartsWith("Cards/")).Max(Function(r) CInt(r.@path.Substring(6))) + 1
                        Store.Add(New XElement("Route", New XAttribute("path", "Cards/" & iID), XElement.Parse(sr.ReadToEnd())))
                    End SyncLock
                End Using
                Return New XElement("Result", "OK")
            End If
            If sPath <> "LogAndEvents/0" Then Return Nothing
            Using sr As New StreamReader(req.InputStream)
                SyncLock lstLoggedEvents : lstLoggedEvents.Add(XElement.Parse(sr.ReadToEnd())) : End SyncLock
            End Using
            Return New XElement("Result", "OK")
        End If
        If sPath = "ListModifiedSince" Then
            Dim dtSince = Date.ParseExact(q("TagDate") & q("TagTime"), "yyyyMMddHH:mm", Nothing)
            Return New XElement("ArrayOfComponentInfo", Store.Elements("Route").Where(Function(r) r.@component = q("ComponentID") AndAlso Date.Parse(r.@modified) >= dtSince).
                Select(Function(r) <ComponentInfo><PkData><%= r.@path.Split("/"c).Last() %></PkData><StateInfo><%= If(r.@state, "Defined") %></StateInfo></ComponentInfo>))
        End If
        Dim xRoute = Store.Elements("Route").FirstOrDefault(Function(r) r.@path = sPath)
        If xRoute Is Nothing Then Return Fault("No record found.", 2)
        If sPath <> "GetFind" Then Return xRoute.Elements().First()
        ' Card rows after the PKDATA given, as many as asked for.
        Dim iStart = CInt(q("ListStartValue")), iCount = CInt(q("numberToRead"))
        Dim xList = xRoute.Elements().First()
        Return New XElement(xList.Name, xList.Elements().Where(Function(r) CInt(RowValue(r, "PKDATA", "value")) > iStart).Take(iCount))
    End Function

    ' The value of a SmartLinkDataRow's item named sName (card rows keep it in <value>, event rows in <Value>).
    Private Shared Function RowValue(xRow As XElement, sName As String, sValueElement As String) As String
        Return xRow.Elements("item").First(Function(i) i.<key>.<string>.Value = sName).Element(sValueElement).Value
    End Function

    Public Shared Sub Main(args As String())
        Dim iPort = If(args.Length > 0, CInt(args(0)), 8801)
        Dim host As New cKantechStandIn(XElement.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "KantechSeed.xml")))
        host.Start(iPort)
        Console.WriteLine("SmartLink stand-in on http://localhost:" & iPort & "/SmartService/; press Enter to stop")
        Console.ReadLine()
        host.Stop()
    End Sub
End Class
