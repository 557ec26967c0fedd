' Stands in for the Gallagher Command Centre REST API (https://<hostname>:<port>/api) that 024 calls, with the
' "Authorization" header holding its api_key: GET /api (version and the features map of hrefs), the lists
' (cardholders, access_groups, access_zones, card_types, doors, schedules, personal_data_fields?name=) as
' {results:[...], next:{href}} pages of ?top= records from &pos=, the feeds events (?type=) and cardholders/changes
' (the store's "cardholder_changes") from ?pos= (the end without it), each page linking on, a cardholder's photo
' (cardholders/<id>/personal_data/<pdf id>), POST events (added to the events list) and POST
' cardholders/<id>/update_location (kept as the cardholder's "location"). It answers from its store
' (see GallagherSeed.json), where "{base}" in a record stands for https://<host>/api.
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Public Class cGallagherHost
    Inherits cStandInHttps

    Public Store As JObject

    Public Sub New(jStore As JObject)
        Store = jStore
    End Sub

    Private Shared Function Param(req As cRequest, sName As String) As String
        Dim m = Regex.Match("&" & req.sQuery, "&" & sName & "=([^&]*)")
        Return If(m.Success, Uri.UnescapeDataString(m.Groups(1).Value), Nothing)
    End Function

    Protected Overrides Function Answer(req As cRequest) As cReply
        If CStr(req.htHeaders("Authorization")) <> CStr(Store("api_key")) Then Return New cReply(401)
        Dim sBase = "https://" & CStr(req.htHeaders("Host")) & "/api"
        Dim sPath = req.sPath.TrimEnd("/"c).Substring(4).TrimStart("/"c)
        Dim jAns As JToken
        SyncLock Store
            Dim m = Regex.Match(sPath, "^cardholders/(\d+)/(personal_data/\d+|update_location)$")
            Dim jHolder = If(m.Success, Store("cardholders").FirstOrDefault(Function(c) CStr(c("id")) = m.Groups(1).Value), Nothing)
            If sPath = "" Then
                jAns = New JObject(New JProperty("version", Store("version")), New JProperty("features", New JObject(
                    From s In {"cardholders", "accessGroups", "accessZones", "cardTypes", "schedules", "doors", "personalDataFields", "events"}
                    Select New JProperty(s, New JObject(New JProperty(s, New JObject(New JProperty("href", "{base}/" & Regex.Replace(s, "([A-Z])", "_$1").ToLower()))))))))
                jAns("features")("cardholders")("changes") = New JObject(New JProperty("href", "{base}/cardholders/changes"))
            ElseIf req.sMethod = "POST" AndAlso sPath = "events" Then
                CType(Store("events"), JArray).Add(JObject.Parse(req.sBody))
                Return New cReply(201)
            ElseIf jHolder Is Nothing AndAlso m.Success Then
                Return New cReply(404)
            ElseIf req.sMethod = "POST" AndAlso m.Groups(2).Value = "update_location" Then
                jHolder("location") = JObject.Parse(req.sBody)("accessZone")
                Return New cReply(204)
            ElseIf m.Success Then
                If jHolder("photo") Is Nothing Then Return New cReply(404)
                Return New cReply(200) With {.sType = "image/jpeg", .baBody = Convert.FromBase64String(CStr(jHolder("photo")))}
            ElseIf sPath = "events" OrElse sPath = "cardholders/changes" Then
                ' Feeds: a read without pos starts at the end; a page holds what follows pos (events of the types
                ' asked) and links on to the end.
                Dim lst = CType(Store(If(sPath = "events", "events", "cardholder_changes")), JArray)
                Dim iPos = CInt(If(Param(req, "pos"), CStr(lst.Count)))
                Dim jPage = lst.Skip(iPos).Where(Function(e) Param(req, "type") Is Nothing OrElse Param(req, "type").Split(","c).Contains(CStr(e.SelectToken("type.id"))))
                jAns = New JObject(New JProperty(If(sPath = "events", "events", "results"), New JArray(jPage)), New JProperty("next", New JObject(New JProperty("href", "{base}/" & sPath & "?pos=" & lst.Count))))
            ElseIf TypeOf Store(sPath) Is JArray Then
                Dim lst = Store(sPath).Where(Function(r) Param(req, "name") Is Nothing OrElse CStr(r("name")) = Param(req, "name")).ToList()
                Dim iTop = CInt(If(Param(req, "top"), "1000")), iPos = CInt(If(Param(req, "pos"), "0"))
                Dim sKey = If(sPath = "events", "events", "results")
                jAns = New JObject(New JProperty(sKey, New JArray(lst.Skip(iPos).Take(iTop))))
                If iPos + iTop < lst.Count Then jAns("next") = New JObject(New JProperty("href", "{base}/" & sPath & "?" & Regex.Replace(req.sQuery, "&pos=\d*", "") & "&pos=" & (iPos + iTop)))
            Else
                Return New cReply(404)
            End If
        End SyncLock
        Return New cReply(200, jAns.ToString().Replace("{base}", sBase))
    End Function
End Class

Public Module modGallagherStandIn
    ' Usage: GallagherStandIn.exe <port> [seed.json]
    Public Sub Main(args As String())
        Dim host As New cGallagherHost(JObject.Parse(IO.File.ReadAllText(If(args.Length > 1, args(1), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GallagherSeed.json")))))
        host.Start(CInt(args(0)))
        Console.WriteLine("Gallagher stand-in on https://127.0.0.1:" & args(0) & "/api; Enter stops it")
        Console.ReadLine()
        host.Stop()
    End Sub
End Module
