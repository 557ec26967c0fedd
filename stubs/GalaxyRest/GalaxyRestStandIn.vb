' Stand-in for the Galaxy access-control REST API under /api that 033_GalaxyRestDataManagerPlugin calls: POST user/signon
' (gives a TokenGuid), then with parameters.userTokenGuid: cluster/get, customer/getlist, person/carddataformatlist,
' area/getlist, area/getoccupancy (an area's "People": PersonID, ReaderID, LastAccessTime), accessgroup/get(summarylist),
' door/getdoorlistbasic, schedules/listwithdetails, schedules/specialdates, person/getpersonslist (paged),
' door/getactivitiespage (paged, from a date), POST door/ralvariaevent (kept as an activity) and POST
' person/setcarddisabledstatus. It answers from its store: {"users", "clusters", "customers",
' "card_formats", "areas", "access_groups", "doors", "schedules", "special_dates", "people", "activities"}, the
' per-cluster lists keyed by LoopClusterID; given as a JSON seed file or object. A route put in Failing answers 500.
Imports System.Net
Imports Newtonsoft.Json.Linq

Public Class cGalaxyRestStandIn
    Inherits cStandInHttpListener
    Private m_lstTokens As New List(Of String)
    Public ReadOnly Failing As New List(Of String)

    Public Sub New(store As JObject)
        MyBase.New(store, True)
    End Sub

    Private Function Message(ByRef iStatus As Integer, iCode As Integer, sMsg As String) As JToken
        iStatus = iCode
        Return New JObject From {{"Message", sMsg}}
    End Function

    Private Function ByCluster(sList As String, sCluster As String) As JArray
        Return New JArray(Store(sList).Where(Function(o) CStr(o("LoopClusterID")) = sCluster))
    End Function

    Private Function Page(lst As IEnumerable(Of JToken), q As Specialized.NameValueCollection, sName As String) As JObject
        Dim iSize = CInt(q("parameters.pageSize")), iPage = CInt(q("parameters.pageNumber"))
        Return New JObject From {{"TotalItemCount", lst.Count()}, {sName, New JArray(lst.Skip((iPage - 1) * iSize).Take(iSize))}}
    End Function

    Protected Overrides Function Answer(req As HttpListenerRequest, resp As HttpListenerResponse, sBody As String, ByRef iStatus As Integer) As Object
        Dim body = If(sBody = "", Nothing, JToken.Parse(sBody))
        Dim sPath = req.Url.AbsolutePath.TrimEnd("/"c).ToLower()
        If Failing.Contains(sPath) Then Return Message(iStatus, 500, "Internal server error")
        If sPath = "/api/user/signon" Then
            Dim user = Store("users").FirstOrDefault(Function(u) CStr(u("UserName")) = CStr(body("UserName")) AndAlso CStr(u("Password")) = CStr(body("Password")))
            If user Is Nothing Then Return Message(iStatus, 401, "Invalid user name or password")
            m_lstTokens.Add(Guid.NewGuid().ToString())
            Return New JObject From {{"UserID", user("UserID")}, {"CustomerID", user("CustomerID")}, {"TokenGuid", m_lstTokens.Last()}}
        End If
        Dim q = req.QueryString
        If Not m_lstTokens.Contains(If(CStr(body?("UserTokenGuid")), q("parameters.userTokenGuid"))) Then Return Message(iStatus, 401, "Session expired")
        Dim sCluster = q("parameters.loopClusterId")
        Select Case sPath
            Case "/api/cluster/get" : Return Store("clusters")
            Case "/api/customer/getlist" : Return Store("customers")
            Case "/api/person/carddataformatlist" : Return Store("card_formats")
            Case "/api/area/getlist" : Return ByCluster("areas", sCluster)
            Case "/api/area/getoccupancy"
                Return New JArray(ByCluster("areas", sCluster).Where(Function(a) CStr(a("AreaNumber")) = q("parameters.areaNumber")).Select(Function(a) _
                    New JObject From {{"LoopClusterID", a("LoopClusterID")}, {"AreaNumber", a("AreaNumber")}, {"People", If(a("People"), New JArray)}}))
            Case "/api/accessgroup/get", "/api/accessgroup/getsummarylist" : Return ByCluster("access_groups", sCluster)
            Case "/api/door/getdoorlistbasic" : Return Store("doors")
            Case "/api/schedules/listwithdetails" : Return ByCluster("schedules", sCluster)
            Case "/api/schedules/specialdates" : Return New JObject From {{"SpecialDates", ByCluster("special_dates", sCluster)}}
            Case "/api/person/getpersonslist" : Return Page(Store("people"), q, "People")
            Case "/api/door/getactivitiespage"
                Dim dtFrom = Date.Parse(q("parameters.startingDateTime"))
                Return Page(Store("activities").Where(Function(a) Date.Parse(CStr(a("ActivityDateTime"))) >= dtFrom), q, "Events")
            Case "/api/door/ralvariaevent"
                If Store("doors").All(Function(d) CStr(d("DoorId")) <> CStr(body("ReaderId"))) Then Return Message(iStatus, 404, "Unknown reader")
                If Store("activities").Any(Function(a) CStr(a("SequenceNumber")) = CStr(body("SequenceNumber"))) Then Return Message(iStatus, 500, "Duplicate event")
                CType(Store("activities"), JArray).Add(New JObject From {{"DoorId", body("ReaderId")}, {"PersonId", body("PersonId")}, {"CardId", body("CardId")},
                    {"ActivityDateTime", body("ActivityDateTime")}, {"ActivityTypeCode", body("EventTypeCode")}, {"SequenceNumber", body("SequenceNumber")}})
                iStatus = 201
                Return Nothing
            Case "/api/person/setcarddisabledstatus"
                Dim person = Store("people").FirstOrDefault(Function(p) CStr(p("PersonID")) = CStr(body("PersonId")))
                Dim card = person?("Cards").FirstOrDefault(Function(c) CStr(c("CardID")) = CStr(body("CardId")))
                If card Is Nothing Then Return Message(iStatus, 404, "Unknown card")
                card("Disabled") = body("DisabledStatus")
                Return person
        End Select
        Return Message(iStatus, 404, "No such route")
    End Function

    ' GalaxyRestStandIn.exe <port> [seed.json]: serves until Enter.
    Public Shared Sub Main(args As String())
        Dim store = JObject.Parse(If(args.Length > 1, IO.File.ReadAllText(args(1)), "{}"))
        For Each s In {"users", "clusters", "customers", "card_formats", "areas", "access_groups", "doors", "schedules", "special_dates", "people", "activities"}
            If store(s) Is Nothing Then store(s) = New JArray
        Next
        Dim host As New cGalaxyRestStandIn(store)
        host.Start(CInt(args(0)))
        Console.WriteLine("Galaxy REST stand-in on http://localhost:" & args(0) & "/api ; Enter stops it")
        Console.ReadLine()
        host.Stop()
    End Sub
End Class
