' Stands in for the Frontier access-control REST API (https://<ip_address>/api/v1/) that 049 calls: POST
' authentication/login (Basic), then with those credentials GET languages, doors, accessgroups, people (index pages
' {results:[{id, modifiedDateTime}], moreData, syncToken}, filters modifiedGTE/status/onlyAPITransAllowed),
' <model>/<id>/details, people/<id>/photo, credentials/events/CredentialAccept?startDate=, and POST
' transaction/credential (kept under "transactions"). Unknown or not logged-in credentials get 401.
' It answers from its store (see FrontierSeed.json): accounts, page_size, and the records of each model.
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Public Class cFrontierHost
    Inherits cStandInHttps

    Public Store As JObject
    Private m_lstSessions As New List(Of String)

    Public Sub New(jStore As JObject)
        Store = jStore
    End Sub

    Private Shared Function Query(req As cRequest) As Dictionary(Of String, String)
        Dim dic As New Dictionary(Of String, String)
        For Each s In req.sQuery.Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim a = s.Split({"="c}, 2)
            dic(Uri.UnescapeDataString(a(0))) = Uri.UnescapeDataString(If(a.Length > 1, a(1), "").Replace("+", " "))
        Next
        Return dic
    End Function

    ' One page of the index from the syncToken on (the token is the offset of the next page).
    Private Function Page(lst As IEnumerable(Of JToken), dic As Dictionary(Of String, String)) As cReply
        Dim iFrom = If(dic.ContainsKey("syncToken") AndAlso dic("syncToken") <> "", CInt(dic("syncToken")), 0)
        Dim iSize = CInt(If(Store("page_size"), 100))
        Dim arr = lst.ToList()
        Return Json(New With {.results = arr.Skip(iFrom).Take(iSize), .moreData = iFrom + iSize < arr.Count, .syncToken = CStr(iFrom + iSize)})
    End Function

    Protected Overrides Function Answer(req As cRequest) As cReply
        Dim sPath = req.sPath.Replace("/api/v1/", "")
        Dim sAuth = CStr(If(req.htHeaders("Authorization"), ""))
        SyncLock Store
            If req.sMethod = "POST" AndAlso sPath = "authentication/login" Then
                Dim a = Text.Encoding.UTF8.GetString(Convert.FromBase64String(sAuth.Replace("Basic ", ""))).Split({":"c}, 2)
                If CStr(Store("accounts")(a(0))) <> a(1) Then Return New cReply(401)
                m_lstSessions.Add(sAuth)
                Return Json(New With {.results = New JArray})
            End If
            If Not m_lstSessions.Contains(sAuth) Then Return New cReply(401)
            Dim dic = Query(req)
            If req.sMethod = "POST" AndAlso sPath = "transaction/credential" Then
                CType(Store("transactions"), JArray).Add(JObject.Parse(req.sBody))
                Return Json(New With {.results = New JArray})
            End If
            If sPath = "languages" Then Return Json(New With {.results = Store("languages")})
            If sPath = "credentials/events/CredentialAccept" Then
                Return Page(Store("events").Where(Function(e) Not dic.ContainsKey("startDate") OrElse String.CompareOrdinal(CDate(e("eventDateTime")).ToString("s"), dic("startDate")) >= 0), dic)
            End If
            Dim m = Regex.Match(sPath, "^(doors|accessgroups|people)(?:/(\d+)/(details|photo))?$")
            If Not m.Success Then Return New cReply(404)
            Dim lst = Store(m.Groups(1).Value).Cast(Of JObject)()
            If m.Groups(2).Success Then
                Dim jRec = lst.FirstOrDefault(Function(r) CStr(r("id")) = m.Groups(2).Value)
                If jRec Is Nothing Then Return New cReply(404)
                If m.Groups(3).Value = "photo" Then
                    If jRec("photo") Is Nothing Then Return New cReply(404)
                    Return New cReply(200) With {.sType = "image/jpeg", .baBody = Convert.FromBase64String(CStr(jRec("photo")))}
                End If
                Dim jDetail = CType(jRec.DeepClone(), JObject)
                jDetail.Remove("photo")
                Return Json(New With {.results = New JArray(jDetail)})
            End If
            If dic.ContainsKey("modifiedGTE") Then lst = lst.Where(Function(r) String.CompareOrdinal(CDate(r("modifiedDateTime")).ToString("s"), dic("modifiedGTE")) >= 0)
            If dic.ContainsKey("status") Then lst = lst.Where(Function(r) CStr(r("status")) = dic("status"))
            If dic.ContainsKey("onlyAPITransAllowed") Then lst = lst.Where(Function(r) r("apiTransAllowed") Is Nothing OrElse CBool(r("apiTransAllowed")))
            Return Page(lst.Select(Function(r) New JObject(New JProperty("id", r("id")), New JProperty("modifiedDateTime", r("modifiedDateTime")))), dic)
        End SyncLock
    End Function
End Class

Public Module modFrontierStandIn
    ' Usage: FrontierStandIn.exe <port> [seed.json]
    Public Sub Main(args As String())
        Dim host As New cFrontierHost(JObject.Parse(IO.File.ReadAllText(If(args.Length > 1, args(1), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FrontierSeed.json")))))
        host.Start(CInt(args(0)))
        Console.WriteLine("Frontier stand-in on https://127.0.0.1:" & args(0) & "/api/v1/; Enter stops it")
        Console.ReadLine()
        host.Stop()
    End Sub
End Module
