' Stands in for the Spica time-and-attendance REST API under https://<server>:<port>/API that 056 calls:
' session login (SpicaToken guid, then guid:token), readers, access profile groups, access schedules, users
' (and a user's picture), assigned badges and badge profiles, access events (read and posted). Answers come
' from a store seeded with SpicaSeed.json or through Load; GET bodies are JSON strings holding JSON, as 056 reads them.
' Its SignalR 2 hub "NotificationHub" (/signalr, cStandInHub) pushes the clockings it is given (PushClocking) to the
' clients that registered for "clocking".
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class cSpicaHost
    Inherits cStandInHttpsHub

    Public Store As New JObject
    Private m_lstTokens As New List(Of String)


    Public Sub PushClocking(jClocking As JObject)
        m_hub.Push(Of NotificationHub)("clocking", "clocking", jClocking)
    End Sub

    Public Sub Load(sJson As String)
        Store = JObject.Parse(sJson)
    End Sub

    Private Shared Function Encoded(j As JToken) As cReply
        Return New cReply(200, JsonConvert.SerializeObject(j.ToString(Formatting.None)))
    End Function

    Protected Overrides Function Answer(req As cRequest) As cReply
        If Not req.sPath.StartsWith("/API/", StringComparison.OrdinalIgnoreCase) Then Return New cReply(404)
        Dim sRoute = req.sPath.Substring(5).ToLower()
        Dim sAuth = CStr(If(req.htHeaders("Authorization"), ""))
        Dim sGuid = Store("account")("guid").ToString()
        If req.sMethod = "POST" AndAlso sRoute = "session/getsession" Then
            If sAuth <> "SpicaToken " & sGuid Then Return New cReply(401)
            Dim jBody As JToken = JToken.Parse(req.sBody)
            If jBody.Type = JTokenType.String Then jBody = JToken.Parse(jBody.ToString())
            If jBody("Username")?.ToString() <> Store("account")("username").ToString() OrElse jBody("Password")?.ToString() <> Store("account")("password").ToString() Then Return New cReply(401)
            Dim sToken = Guid.NewGuid().ToString("N")
            SyncLock m_lstTokens
                m_lstTokens.Add(sToken)
            End SyncLock
            Return Json(New With {.Token = sToken})
        End If
        Dim a = sAuth.Replace("SpicaToken ", "").Split(":"c)
        If a.Length <> 2 OrElse a(0) <> sGuid OrElse Not m_lstTokens.Contains(a(1)) Then Return New cReply(401)
        Dim q = HttpUtility.ParseQueryString(req.sQuery)
        Dim sKey = Store.Properties().FirstOrDefault(Function(p) p.Name.ToLower() = sRoute)?.Name
        If req.sMethod = "POST" AndAlso sRoute = "accessevent" Then
            Dim f = HttpUtility.ParseQueryString(req.sBody)
            Dim jEvent As New JObject
            For Each k As String In f.Keys
                jEvent(k) = f(k)
            Next
            SyncLock Store
                CType(Store("AccessEvent"), JArray).Add(jEvent)
            End SyncLock
            Return New cReply(200, "true")
        End If
        If req.sMethod <> "GET" Then Return New cReply(405)
        If sRoute = "users" AndAlso q("id") IsNot Nothing Then
            Dim sPic = Store("pictures")(q("id"))
            If sPic Is Nothing Then Return New cReply(404)
            Return Encoded(New JObject(New JProperty("Id", q("id")), New JProperty("Picture", New JArray(Convert.FromBase64String(sPic.ToString()).Select(Function(b) CInt(b))))))
        End If
        If sRoute = "accessevent" Then
            Dim dFrom = Date.Parse(q("datefrom")), dTo = Date.Parse(q("dateTo"))
            Return Encoded(New JArray(Store("AccessEvent").Where(Function(e) Date.Parse(e("TimeStamp").ToString()) >= dFrom AndAlso Date.Parse(e("TimeStamp").ToString()) <= dTo)))
        End If
        If sKey Is Nothing OrElse Store(sKey).Type <> JTokenType.Array Then Return New cReply(404)
        Return Encoded(Store(sKey))
    End Function
End Class

Public Class NotificationHub
    Inherits Microsoft.AspNet.SignalR.Hub

    Public Function Register(sEvent As String) As Task
        Return cStandInHub.Join(Me, sEvent)
    End Function

    Public Function Unregister(sEvent As String) As Task
        Return cStandInHub.Leave(Me, sEvent)
    End Function
End Class

Public Module modSpicaStandIn
    ' Usage: SpicaStandIn.exe <port> [seed.json]   (its SignalR hub listens on <port>+1, reached through <port>/signalr)
    Public Sub Main(args As String())
        Dim host As New cSpicaHost
        host.Load(IO.File.ReadAllText(If(args.Length > 1, args(1), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SpicaSeed.json"))))
        host.Start(CInt(args(0)))
        host.StartHub(CInt(args(0)) + 1)
        Console.WriteLine("Spica stand-in on https://127.0.0.1:" & args(0) & "/API; Enter stops it")
        Console.ReadLine()
        host.Stop()
    End Sub
End Module
