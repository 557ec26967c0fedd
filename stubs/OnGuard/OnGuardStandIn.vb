' Stand-in for the access-control host's OpenAccess REST API that 052_OnGuardDataManagerPlugin calls
' (http://localhost:<port>/api/access/onguard/openaccess/...): authentication (POST sign-in, DELETE sign-out),
' keepalive, directories, instances (GET paged with a filter, POST adds, DELETE removes), cardholders (instances of
' people holding a badge that matches badge_filter), execute_method (kept in "executed_methods") and
' event_subscriptions. It answers from its store: {"user_name", "password", "directories": [{ID, Name}],
' "instances": {"<type>": [{property: value}]}, "executed_methods": [], "event_subscriptions": []}, given as a
' JSON seed file or object. Filters are the host's WMI-like expressions (NAME = "x" AND ID > 3). Its event bridge,
' the SignalR 2 hub "Outbound" (<api>/eventbridge/signalr, cStandInHub), takes ModifySubscription (answering the
' subscription), ConnectionHeartbeat and StopSubscription, and pushes each business event it is given (PushEvent, also
' kept in "business_events") as OnBusinessEventReceived.
Imports System.Net
Imports Newtonsoft.Json.Linq

Public Class cOnGuardStandIn
    Inherits cStandInHttpListener
    Private ReadOnly m_hsTokens As New HashSet(Of String)
    Private Const API As String = "/api/access/onguard/openaccess/"
    Private ReadOnly m_hub As New cStandInHub

    Public Sub New(store As JObject)
        MyBase.New(store, True)
        For Each k In {"directories", "executed_methods", "event_subscriptions"}
            If Store(k) Is Nothing Then Store(k) = New JArray
        Next
        If Store("instances") Is Nothing Then Store("instances") = New JObject
    End Sub

    Public Overloads Sub Start(iPort As Integer)
        MyBase.Start(iPort)
        m_hub.Start("http://localhost:" & iPort & API & "eventbridge/signalr/")
    End Sub

    Public Overrides Sub [Stop]()
        MyBase.Stop()
        m_hub.Stop()
    End Sub

    Public Sub PushEvent(jEvent As JObject)
        SyncLock Store
            If Store("business_events") Is Nothing Then Store("business_events") = New JArray
            CType(Store("business_events"), JArray).Add(jEvent)
        End SyncLock
        m_hub.Push(Of Outbound)("subscribers", "OnBusinessEventReceived", jEvent)
    End Sub

    Private Shared Function Err(sMsg As String) As JObject
        Return New JObject From {{"error", New JObject From {{"message", sMsg}}}}
    End Function

    Private Function Instances(sType As String) As JArray
        Dim p = CType(Store("instances"), JObject).Properties().FirstOrDefault(Function(x) String.Equals(x.Name, sType, StringComparison.OrdinalIgnoreCase))
        If p IsNot Nothing Then Return p.Value
        Dim ja As New JArray
        Store("instances")(sType) = ja
        Return ja
    End Function

    ' The instances of sType that match a filter such as: PERSONID = 17 AND ((TYPE=2) OR (TYPE=5)), NAME = "x".
    Private Shared Function Matching(ja As JArray, sFilter As String) As List(Of JObject)
        Dim lst = ja.Cast(Of JObject)().ToList()
        If String.IsNullOrWhiteSpace(sFilter) Then Return lst
        Dim dt As New DataTable
        dt.Columns.Add("__i", GetType(Integer))
        For i As Integer = 0 To lst.Count - 1
            Dim r = dt.NewRow() : r("__i") = i
            For Each p In lst(i).Properties()
                If Not dt.Columns.Contains(p.Name) Then dt.Columns.Add(p.Name, If(p.Value.Type = JTokenType.Integer, GetType(Long), GetType(String)))
                If p.Value.Type <> JTokenType.Null AndAlso p.Value.Type <> JTokenType.Object Then r(p.Name) = CType(p.Value, JValue).Value
            Next
            dt.Rows.Add(r)
        Next
        Dim sExpr = Text.RegularExpressions.Regex.Replace(sFilter.Replace("!=", "<>"), """([^""]*)""", "'$1'")
        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(sExpr, "\b([A-Za-z_]+)\s*(=|<|>|<>|<=|>=|\bIN\b|\bLIKE\b)", Text.RegularExpressions.RegexOptions.IgnoreCase)
            If Not dt.Columns.Contains(m.Groups(1).Value) Then dt.Columns.Add(m.Groups(1).Value, GetType(String))
        Next
        Return dt.Select(sExpr).Select(Function(r) lst(CInt(r("__i")))).ToList()
    End Function

    Private Shared Function Page(sType As String, lst As List(Of JObject), q As Specialized.NameValueCollection) As JObject
        Dim iPage As Integer = If(q("page_number") Is Nothing, 1, CInt(q("page_number")))
        Dim iSize As Integer = If(q("page_size") Is Nothing, Math.Max(lst.Count, 1), CInt(q("page_size")))
        Dim items = lst.Skip((iPage - 1) * iSize).Take(iSize).Select(Function(o) New JObject From {{"property_value_map", o}})
        Return New JObject From {{"type_name", sType}, {"page_number", iPage}, {"page_size", iSize}, {"total_pages", CInt(Math.Ceiling(lst.Count / iSize))},
                                 {"total_items", lst.Count}, {"count", items.Count()}, {"item_list", New JArray(items)}}
    End Function

    Protected Overrides Function Answer(req As HttpListenerRequest, resp As HttpListenerResponse, sBody As String, ByRef iStatus As Integer) As Object
        Try
            Return Route(req, If(sBody = "", Nothing, JObject.Parse(sBody)), iStatus)
        Catch ex As Exception
            iStatus = 400 : Return Err(ex.Message)
        End Try
    End Function

    Private Function Route(req As HttpListenerRequest, body As JObject, ByRef iStatus As Integer) As JObject
        Dim sPath As String = req.Url.AbsolutePath
        If Not sPath.StartsWith(API) Then iStatus = 404 : Return Err("Not found")
        sPath = sPath.Substring(API.Length)
        Dim q = req.QueryString
        ' Sign-in in this stub checks only the store's one user_name and password and ignores any
        ' directory_id in the body, whereas OpenAccess authenticates the user against the
        ' directory that directory_id names.
        If sPath = "authentication" AndAlso req.HttpMethod = "POST" Then
            If CStr(body("user_name")) <> CStr(Store("user_name")) OrElse CStr(body("password")) <> CStr(Store("password")) Then iStatus = 401 : Return Err("Invalid user name or password")
            Dim sToken = Guid.NewGuid().ToString("N")
            m_hsTokens.Add(sToken)
            Return New JObject From {{"session_token", sToken}}
        ElseIf sPath = "directories" Then
            Return New JObject From {{"item_list", New JArray(Store("directories").Select(Function(d) New JObject From {{"property_value_map", d}}))}}
        End If
        ' Only the Session-Token header is checked in this stub; OpenAccess also rejects a request
        ' without its Application-Id header, which nothing here reads.
        If Not m_hsTokens.Contains(If(req.Headers("Session-Token"), "")) Then iStatus = 401 : Return Err("openaccess.general.invalidsessiontoken")
        Select Case sPath & " " & req.HttpMethod
            Case "authentication DELETE"
                m_hsTokens.Remove(req.Headers("Session-Token"))
                Return New JObject
            ' Tokens here stay valid until sign-out, so keepalive only answers an empty object;
            ' OpenAccess ends an idle session, and keepalive is what keeps it open.
            Case "keepalive GET"
                Return New JObject
            Case "instances GET"
                Return Page(q("type_name"), Matching(Instances(q("type_name")), q("filter")), q)
            Case "cardholders GET"
                Dim hsHolders As New HashSet(Of String)(Matching(Instances("Lnl_Badge"), q("badge_filter")).Select(Function(b) CStr(b("PERSONID"))))
                Dim lst = Matching(Instances(q("type_name")), q("filter"))
                If Not String.IsNullOrWhiteSpace(q("badge_filter")) Then lst = lst.Where(Function(p) hsHolders.Contains(CStr(p("ID")))).ToList()
                Return Page(q("type_name"), lst, q)
            Case "instances POST"
                Dim ja = Instances(CStr(body("type_name")))
                Dim pvm = CType(body("property_value_map"), JObject)
                If pvm("ID") Is Nothing Then pvm("ID") = ja.Select(Function(o) CLng(If(o("ID"), 0))).DefaultIfEmpty(0).Max() + 1
                ja.Add(pvm)
                Return New JObject From {{"type_name", body("type_name")}, {"property_value_map", pvm}}
            Case "instances DELETE"
                Dim ja = Instances(CStr(body("type_name")))
                Dim pvm = CType(body("property_value_map"), JObject)
                Dim found = ja.Cast(Of JObject)().Where(Function(o) pvm.Properties().All(Function(p) CStr(o(p.Name)) = CStr(p.Value))).ToList()
                If found.Count = 0 Then iStatus = 404 : Return Err("Instance not found")
                found.ForEach(Sub(o) o.Remove())
                Return New JObject
            Case "execute_method POST"
                CType(Store("executed_methods"), JArray).Add(body)
                Return New JObject From {{"type_name", body("type_name")}, {"property_value_map", New JObject}}
            Case "event_subscriptions GET"
                Return New JObject From {{"item_list", Store("event_subscriptions").DeepClone()}}
            Case "event_subscriptions POST"
                Dim ja = CType(Store("event_subscriptions"), JArray)
                body("id") = ja.Select(Function(o) CInt(o("id"))).DefaultIfEmpty(0).Max() + 1
                ja.Add(body)
                Return body
            Case "event_subscriptions DELETE"
                Dim s = Store("event_subscriptions").FirstOrDefault(Function(o) CStr(o("id")) = q("id"))
                If s Is Nothing Then iStatus = 404 : Return Err("Subscription not found")
                s.Remove()
                Return New JObject
        End Select
        iStatus = 404
        Return Err("Not found")
    End Function
End Class

Public Class Outbound
    Inherits Microsoft.AspNet.SignalR.Hub

    Public Function ModifySubscription(connectionInfo As JObject, subscription As JObject) As Task(Of JObject)
        Return cStandInHub.Join(Me, "subscribers").ContinueWith(Function(t) subscription)
    End Function

    Public Sub ConnectionHeartbeat(connectionInfo As JObject, subscription As JObject)
    End Sub

    Public Function StopSubscription() As Task
        Return cStandInHub.Leave(Me, "subscribers")
    End Function
End Class

Module modMain
    ' OnGuardStandIn <port> [seed.json]
    Sub Main(args As String())
        Dim host As New cOnGuardStandIn(If(args.Length > 1, JObject.Parse(IO.File.ReadAllText(args(1))), New JObject))
        host.Start(If(args.Length > 0, CInt(args(0)), 42200))
        Console.WriteLine("OpenAccess stand-in on http://localhost:" & If(args.Length > 0, args(0), "42200") & "/ - Enter stops it")
        Console.ReadLine()
        host.Stop()
    End Sub
End Module
