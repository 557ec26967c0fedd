' Stands in for the two SiPass integrated REST hosts that 055 calls: the HR API under https://<host>:<port>/api/v1/hr/
' (login, session renewal and timeout, cardholders with credentials and access rules, workgroups, access groups and
' their access levels, access points, time schedules, portraits) and the management API under /api/management/v1/
' (login, renewal, anti-passback areas). One instance per port; both may share a store (New cSiPassHost(other.Store)).
' Answers come from the store, seeded with SiPassSeed.json; a login is refused unless it names the store's account.
' Message subscriptions (HR MessageSubscription/<type>, management Messages/Subscribe, kept in "subscriptions" until
' deleted) name the SignalR 2 hub "MessageHub" (/signalr, cStandInHub, on port+1 behind it), which pushes each message
' it is given (PushMessage, as JSON text) as acceptMessage to every connected client.
Imports System.Web
Imports Newtonsoft.Json.Linq

''' <summary>
''' Serves imitation HR and management REST routes from the JSON Store. A POST to Authentication
''' checks the body, which may also arrive as a JSON string holding JSON, against Store account and
''' issues a new token. Every other request must carry that token as its Authorization header, and a
''' token works only on the instance that issued it. A subscription request removes any equal entry
''' from Store subscriptions and adds it back unless the method is DELETE. Other non-GET requests
''' get 405, Page cuts lists by startIndex and endIndex, and unknown routes get 404.
''' </summary>
Public Class cSiPassHost
    Inherits cStandInHttpsHub

    Public Store As JObject
    Private m_lstTokens As New List(Of String)

    Public Sub New(jStore As JObject)
        Store = jStore
        If Store("subscriptions") Is Nothing Then Store("subscriptions") = New JArray
    End Sub

    Public Sub PushMessage(jMsg As JToken)
        m_hub.Push(Of MessageHub)("subscribers", "acceptMessage", jMsg.ToString(Newtonsoft.Json.Formatting.None))
    End Sub

    Private Shared Function Page(jList As JToken, q As Specialized.NameValueCollection) As cReply
        Dim iStart = CInt(Val(If(q("startIndex"), "0")))
        Dim iEnd = If(q("endIndex") Is Nothing, jList.Count(), CInt(Val(q("endIndex"))))
        Return Json(New JObject(New JProperty("TotalCount", jList.Count()), New JProperty("Records", New JArray(jList.Skip(iStart).Take(iEnd - iStart)))))
    End Function

    Protected Overrides Function Answer(req As cRequest) As cReply
        Dim bHR = req.sPath.StartsWith("/api/v1/hr/", StringComparison.OrdinalIgnoreCase)
        If Not bHR AndAlso Not req.sPath.StartsWith("/api/management/v1/", StringComparison.OrdinalIgnoreCase) Then Return New cReply(404)
        Dim a = req.sPath.Substring(If(bHR, 11, 19)).Split("/"c)
        Dim q = HttpUtility.ParseQueryString(req.sQuery)
        Dim sAuth = CStr(If(req.htHeaders("Authorization"), ""))
        If req.sMethod = "POST" AndAlso a(0) = "Authentication" Then
            Dim jBody = JToken.Parse(req.sBody)
            If jBody.Type = JTokenType.String Then jBody = JToken.Parse(jBody.ToString())
            If jBody("username")?.ToString() <> Store("account")("username").ToString() OrElse jBody("password")?.ToString() <> Store("account")("password").ToString() Then Return New cReply(401)
            Dim sToken = Guid.NewGuid().ToString("N")
            SyncLock m_lstTokens
                m_lstTokens.Add(sToken)
            End SyncLock
            If bHR Then Return Json(New JObject(New JProperty("Token", sToken)))
            Return Json(New JObject(New JProperty("AuthenticationToken", sToken), New JProperty("SessionTimeout", Store("SessionTimeout"))))
        End If
        If Not m_lstTokens.Contains(sAuth) Then Return New cReply(401)
        Dim sSub = If(bHR, If(a(0) = "MessageSubscription", If(a.Length > 1, a(1), q("subscriptionType")), Nothing),
                      If(a(0) = "Messages", q("messageSubscriptionType"), Nothing))
        If sSub IsNot Nothing Then
            SyncLock Store
                Dim jSubs = CType(Store("subscriptions"), JArray)
                jSubs.Where(Function(j) CStr(j) = sSub).ToList().ForEach(Sub(j) j.Remove())
                If req.sMethod = "DELETE" Then Return Json(True)
                jSubs.Add(sSub)
            End SyncLock
            Dim sUrl = "https://" & CStr(req.htHeaders("Host")) & "/"
            Return Json(If(bHR, CType(New JObject(New JProperty("Url", sUrl), New JProperty("MessageHub", "MessageHub")), JToken), sUrl))
        End If
        If req.sMethod <> "GET" Then Return New cReply(405)
        Select Case a(0)
            Case "Authentication"
                If a.Length > 1 AndAlso a(1) = "SessionTimeout" Then Return Json(Store("SessionTimeout"))
                If bHR Then Return Json(New JObject(New JProperty("Token", sAuth)))
                Return Json(sAuth)
            Case "Antipassbackareas"
                Return Json(New JObject(New JProperty("ResourceList", Store("Antipassbackareas"))))
        End Select
        If Not bHR Then Return New cReply(404)
        Select Case a(0)
            Case "Cardholders"
                If a.Length > 2 AndAlso a(2) = "Portrait" Then
                    Dim sPic = Store("Portraits")(a(1))
                    If sPic Is Nothing Then Return New cReply(404)
                    Return New cReply(200) With {.sType = "image/jpeg", .baBody = Convert.FromBase64String(sPic.ToString())}
                End If
                If q("id") IsNot Nothing Then
                    Dim jHolder = Store("Cardholders").FirstOrDefault(Function(c) c("Token").ToString() = q("id"))
                    Return If(jHolder Is Nothing, New cReply(404), Json(jHolder))
                End If
                Return Page(Store("Cardholders"), q)
            Case "AccessPoints"
                Return Page(Store("AccessPoints"), q)
            Case "Workgroups"
                If q("Workgroupid") Is Nothing Then Return Json(New JObject(New JProperty("Records", Store("Workgroups"))))
                Dim jGroup = Store("Workgroups").FirstOrDefault(Function(w) w("Token").ToString() = q("Workgroupid"))
                Return If(jGroup Is Nothing, New cReply(404), Json(jGroup))
            Case "AccessGroups"
                Return Json(New JObject(New JProperty("Records", New JArray(Store("AccessGroups").Where(Function(g) q("type") Is Nothing OrElse g("Type").ToString() = q("type"))))))
            Case "AccessGroupAccessLevels"
                Dim jGroup = Store("AccessGroups").FirstOrDefault(Function(g) g("Token").ToString() = a(1))
                Return If(jGroup Is Nothing, New cReply(404), Json(jGroup("AccessLevels")))
            Case "AccessLevels"
                Dim jLevel = Store("AccessLevels").FirstOrDefault(Function(l) l("Id").ToString() = a(1))
                Return If(jLevel Is Nothing, New cReply(404), Json(jLevel))
            Case "TimeSchedules"
                Return If(Store("TimeSchedules") Is Nothing, New cReply(404), Json(Store("TimeSchedules")))
        End Select
        Return New cReply(404)
    End Function
End Class

Public Class MessageHub
    Inherits cSubscribersHub

    Public Overrides Function OnConnected() As Task
        Return cStandInHub.Join(Me, "subscribers")
    End Function
End Class

Public Module modSiPassStandIn
    ' Usage: SiPassStandIn.exe <hr port> <management port> [seed.json]   (their hubs listen on each port+1)
    Public Sub Main(args As String())
        Dim hr As New cSiPassHost(JObject.Parse(IO.File.ReadAllText(If(args.Length > 2, args(2), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SiPassSeed.json")))))
        Dim ms As New cSiPassHost(hr.Store)
        hr.Start(CInt(args(0)))
        ms.Start(CInt(args(1)))
        hr.StartHub(CInt(args(0)) + 1)
        ms.StartHub(CInt(args(1)) + 1)
        Console.WriteLine("SiPass stand-in: HR https://127.0.0.1:" & args(0) & "/api/v1/hr/, management https://127.0.0.1:" & args(1) & "/api/management/v1/; Enter stops it")
        Console.ReadLine()
        hr.Stop()
        ms.Stop()
    End Sub
End Module
