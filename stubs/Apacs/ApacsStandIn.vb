' Stand-in for the APACS REST API under /api that 028_ZenroVel (EvmeriaAPACSDataManager) calls: GET global/permission/login
' (Apacs.Auth = base64 user:password, answers an Apacs.Session header), global/permission/logout, hereiam (204), and with
' the session cardholder, cardissue, cardholdergroup, accesslevel, timezone, treeobject, Event (?filter={Start, Count,
' Expressions: [{Property, Operation "Eq", Value}]} -> {TotalCount, Records}), cardholderimage/{id}?BlobId= and POST Event
' (kept). It answers from its store {"users", "cardholder", "cardissue", "cardholdergroup", "accesslevel", "timezone",
' "treeobject", "Event", "images" (blob id -> base64)}, given as a JSON seed file or object.
Imports System.Net
Imports Newtonsoft.Json.Linq

Public Class cApacsStandIn
    Inherits cStandInHttpListener
    Private m_lstSessions As New List(Of String)

    Public Sub New(store As JObject)
        MyBase.New(store, True)
    End Sub

    Protected Overrides Function Answer(req As HttpListenerRequest, resp As HttpListenerResponse, sBody As String, ByRef iStatus As Integer) As Object
        Dim body = If(sBody = "", Nothing, JToken.Parse(sBody))
        Dim sPath = req.Url.AbsolutePath.TrimEnd("/"c).Substring("/api".Length)
        Dim sSession = req.Headers("Apacs.Session")
        iStatus = 401
        If sPath = "/global/permission/login" Then
            Dim sAuth = Text.Encoding.UTF8.GetString(Convert.FromBase64String(If(req.Headers("Apacs.Auth"), "")))
            If Not Store("users").Any(Function(u) CStr(u("UserName")) & ":" & CStr(u("Password")) = sAuth) Then Return Nothing
            m_lstSessions.Add(Guid.NewGuid().ToString("N"))
            resp.Headers("Apacs.Session") = m_lstSessions.Last()
            iStatus = 200
            Return New JObject
        End If
        If Not m_lstSessions.Contains(sSession) Then Return Nothing
        iStatus = 200
        Select Case sPath
            Case "/global/permission/logout"
                m_lstSessions.Remove(sSession)
                Return New JObject
            Case "/hereiam"
                iStatus = 204
                Return Nothing
            Case "/Event"
                If req.HttpMethod = "POST" Then
                    body("Id") = Store("Event").Count() + 1
                    CType(Store("Event"), JArray).Add(body)
                    Return New JObject From {{"Id", body("Id")}}
                End If
        End Select
        If sPath.StartsWith("/cardholderimage/") Then
            Dim sImage = Store("images")(req.QueryString("BlobId"))
            If sImage Is Nothing Then iStatus = 404 : Return Nothing
            Return New JObject From {{"Type", "image/jpeg"}, {"Charset", "binary"}, {"Base64", sImage}}
        End If
        Dim lst = TryCast(Store(sPath.TrimStart("/"c)), JArray)
        If lst Is Nothing Then iStatus = 404 : Return Nothing
        ' The filter's "Eq" expressions select records by a top-level property; Start and Count give the page.
        Dim f = JObject.Parse(req.QueryString("filter"))
        Dim recs = lst.Where(Function(r) If(f("Expressions")?.Type = JTokenType.Array, f("Expressions"), New JArray).All(Function(x) CStr(r(CStr(x("Property")))) = CStr(x("Value")))).ToList()
        Return New JObject From {{"TotalCount", recs.Count}, {"Records", New JArray(recs.Skip(CInt(f("Start"))).Take(CInt(f("Count"))))}}
    End Function

    ' ApacsStandIn.exe <port> [seed.json]: serves until Enter.
    Public Shared Sub Main(args As String())
        Dim store = JObject.Parse(If(args.Length > 1, IO.File.ReadAllText(args(1)), "{}"))
        For Each s In {"users", "cardholder", "cardissue", "cardholdergroup", "accesslevel", "timezone", "treeobject", "Event"}
            If store(s) Is Nothing Then store(s) = New JArray
        Next
        If store("images") Is Nothing Then store("images") = New JObject
        Dim host As New cApacsStandIn(store)
        host.Start(CInt(args(0)))
        Console.WriteLine("APACS stand-in on http://localhost:" & args(0) & "/api ; Enter stops it")
        Console.ReadLine()
        host.Stop()
    End Sub
End Class
