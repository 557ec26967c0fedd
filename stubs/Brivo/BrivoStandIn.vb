' Stand-in for the Brivo OAuth and REST hosts that 031_BrivoDataManagerPlugin calls (its auth_url and api_url settings):
' POST oauth/token?grant_type=password&username=&password= | grant_type=refresh_token&refresh_token= (HTTP basic client
' id/secret, header api-key) -> {access_token, refresh_token}; with "Authorization: Bearer <token>" and api-key, under
' v1/api/: GET <path>?offset=&pageSize= of a list -> {data, count}, of a record -> the record, of users/<id>/photo -> the
' picture's bytes; POST/PUT/DELETE event-subscriptions[/<id>]. It answers from its store {"client_id", "client_secret",
' "api_key", "username", "password", "api": {"<path>": list, record or base64 photo}}, given as a JSON seed file or object.
' PushEvent keeps an access event and posts it to the url of each event subscription.
Imports System.Net
Imports Newtonsoft.Json.Linq

Public Class cBrivoStandIn
    Inherits cStandInHttpListener
    Private Const API As String = "/v1/api/"
    Private m_sToken As String = "", m_sRefresh As String = ""

    Public Sub New(store As JObject)
        MyBase.New(store)
    End Sub

    Protected Overrides Function Answer(req As HttpListenerRequest, resp As HttpListenerResponse, sBody As String, ByRef iStatus As Integer) As Object
        Dim sPath = req.Url.AbsolutePath
        Dim q = req.QueryString
        If sPath = "/oauth/token" AndAlso req.HttpMethod = "POST" Then
            Dim sBasic = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(CStr(Store("client_id")) & ":" & CStr(Store("client_secret"))))
            Dim bGrant As Boolean
            If q("grant_type") = "password" Then
                bGrant = q("username") = CStr(Store("username")) AndAlso q("password") = CStr(Store("password"))
            Else
                bGrant = m_sRefresh <> "" AndAlso q("refresh_token") = m_sRefresh
            End If
            If req.Headers("Authorization") <> "Basic " & sBasic OrElse req.Headers("api-key") <> CStr(Store("api_key")) OrElse Not bGrant Then
                iStatus = 401
                Return New JObject From {{"error", "invalid_grant"}, {"error_description", "Bad credentials"}}
            End If
            m_sToken = Guid.NewGuid().ToString("N") : m_sRefresh = Guid.NewGuid().ToString("N")
            Return New JObject From {{"access_token", m_sToken}, {"refresh_token", m_sRefresh}}
        End If
        If Not sPath.StartsWith(API) Then iStatus = 404 : Return Nothing
        If m_sToken = "" OrElse req.Headers("Authorization") <> "Bearer " & m_sToken OrElse req.Headers("api-key") <> CStr(Store("api_key")) Then
            iStatus = 401 : Return New JObject From {{"message", "Unauthorized"}}
        End If
        Dim data = CType(Store("api"), JObject)
        Dim sKey = sPath.Substring(API.Length).Trim("/"c)
        Select Case req.HttpMethod
            Case "POST"
                Dim o = JObject.Parse(sBody)
                Dim lst = CType(data(sKey), JArray)
                o("id") = If(lst.Count = 0, 1, lst.Max(Function(r) CInt(r("id"))) + 1)
                lst.Add(o)
                Return o
            Case "PUT", "DELETE"
                Dim i = sKey.LastIndexOf("/"c)
                Dim lst = CType(data(sKey.Substring(0, Math.Max(i, 0))), JArray)
                Dim old = lst?.FirstOrDefault(Function(r) CStr(r("id")) = sKey.Substring(i + 1))
                If old Is Nothing Then iStatus = 404 : Return New JObject From {{"message", "Not found"}}
                If req.HttpMethod = "DELETE" Then old.Remove() : Return 200
                Dim o = JObject.Parse(sBody)
                o("id") = old("id")
                old.Replace(o)
                Return o
        End Select
        Dim t = data(sKey)
        If t Is Nothing Then iStatus = 404 : Return New JObject From {{"message", "Not found"}}
        If t.Type = JTokenType.String Then resp.ContentType = "image/jpeg" : Return Convert.FromBase64String(CStr(t))
        If t.Type <> JTokenType.Array Then Return t
        Dim iOffset = If(q("offset") Is Nothing, 0, CInt(q("offset")))
        Dim iSize = If(q("pageSize") Is Nothing, 100, CInt(q("pageSize")))
        Dim rows = t.Cast(Of JObject)()
        If q("filter") IsNot Nothing AndAlso q("filter").StartsWith("occurred__gt:") Then
            Dim dAfter = Date.Parse(q("filter").Substring(13), Nothing, Globalization.DateTimeStyles.AdjustToUniversal)
            rows = rows.Where(Function(r) CDate(r("occurred")).ToUniversalTime() > dAfter)
        End If
        Return New JObject From {{"data", New JArray(rows.Skip(iOffset).Take(iSize))}, {"count", rows.Count()}}
    End Function

    ' An access event: kept under events/access and posted as JSON to the url of each event subscription.
    Public Sub PushEvent(jEvent As JObject)
        Dim lstUrls As List(Of String)
        SyncLock Store
            CType(Store("api")("events/access"), JArray).Add(jEvent)
            lstUrls = Store("api")("event-subscriptions").Select(Function(s) CStr(s("url"))).ToList()
        End SyncLock
        For Each sUrl In lstUrls
            Using wc As New WebClient
                wc.Headers(HttpRequestHeader.ContentType) = "application/json"
                wc.UploadString(sUrl, jEvent.ToString())
            End Using
        Next
    End Sub
End Class

Module modMain
    ' BrivoStandIn.exe <port> <seed.json>: auth_url http://localhost:<port>/, api_url http://localhost:<port>/v1/api/
    Sub Main(args As String())
        Dim host As New cBrivoStandIn(JObject.Parse(IO.File.ReadAllText(args(1))))
        host.Start(CInt(args(0)))
        Console.WriteLine("Brivo stand-in on http://localhost:" & args(0) & "/ - Enter stops it")
        Console.ReadLine()
        host.Stop()
    End Sub
End Module
