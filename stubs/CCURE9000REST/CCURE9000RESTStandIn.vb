' Stand-in for the C-CURE 9000 victorwebservice REST API that 004_CCURE9000RESTDataManager calls, and for its
' activity Connector service: POST /victorwebservice/api/Authenticate/Login (answers a session-id header) and Logout,
' api/Generic/Version and IsCCURELicensed, api/Objects/GetAllWithCriteria (TypeFullName, WhereClause of "Field op value"
' terms joined by AND, PageSize/PageNumber, CountOnly), api/v2/objects/PageCollection (ClearanceDoors, a TotalPages
' header row first), api/v2/Journal/FindInJournal and api/v2/CHUIDFormats (a header row first), all but Version and
' Login with the session-id header; the Connector's /api/activity (xpe_ccure header): GET answers when up, POST keeps
' the activity and answers {Result, Error}. Answers come from a JSON store: {"login", "version", "licensed", "connector_key",
' "objects": {"<type>": [...]}, "journal", "CHUIDFormats", "activities"}, seeded from CCURE9000RESTSeed.json.
' Its SignalR 2 hub "TypeNotificationHub" (/victorwebservice/signalr, cStandInHub) takes subscribeForNotifications and
' unsubscribeForNotifications (a session and a type's full name) and pushes each notification it is given
' (PushNotification: its NotificationDSO also goes into the store) as notifyTypeMessage to that DSO's ClassType.
Imports System.Net
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Public Class cCCURE9000StandIn
    Inherits cStandInHttpListener
    Private ReadOnly m_lstSessions As New List(Of String)
    Private ReadOnly m_hub As New cStandInHub

    Public Sub New(store As JObject)
        MyBase.New(store, True)
    End Sub

    Public Overloads Sub Start(iPort As Integer)
        MyBase.Start(iPort)
        m_hub.Start("http://localhost:" & iPort & "/victorwebservice/signalr/")
    End Sub

    Public Overrides Sub [Stop]()
        MyBase.Stop()
        m_hub.Stop()
    End Sub

    ' Keeps the notification's object in the store (in place of the one of its ObjectID) and pushes it to its type.
    Public Sub PushNotification(jNote As JObject)
        Dim jDso = CType(jNote("NotificationDSO"), JObject), sType = CStr(jDso("ClassType"))
        SyncLock Store
            Dim jList = CType(Store("objects")(sType.Substring(sType.LastIndexOf("."c) + 1)), JArray)
            Dim jOld = jList.FirstOrDefault(Function(o) CStr(o("ObjectID")) = CStr(jDso("ObjectID")))
            If jOld IsNot Nothing Then jOld.Replace(jDso.DeepClone()) Else jList.Add(jDso.DeepClone())
        End SyncLock
        m_hub.Push(Of TypeNotificationHub)(sType, "notifyTypeMessage", jNote)
    End Sub

    ' Every request is answered, a fault with 400 and its message.
    Protected Overrides Function Answer(req As HttpListenerRequest, resp As HttpListenerResponse, sBody As String, ByRef iStatus As Integer) As Object
        Try
            Return Route(req, sBody, resp)
        Catch ex As Exception
            iStatus = 400 : Return """" & ex.Message & """"
        End Try
    End Function

    Private Function Route(req As HttpListenerRequest, sBody As String, resp As HttpListenerResponse) As Object
        Dim sPath = req.Url.AbsolutePath
        If sPath = "/api/activity" Then
            If req.Headers("xpe_ccure") <> CStr(Store("connector_key")) Then Return 401
            If req.HttpMethod = "GET" Then Return """ready"""
            Dim jAct = JObject.Parse(sBody)
            CType(Store("activities"), JArray).Add(jAct)
            Dim bKnown = Rows("Personnel").Any(Function(p) CStr(p("ObjectID")) = CStr(jAct("user_id"))) AndAlso
                         Rows("Door").Any(Function(d) CStr(d("ObjectID")) = CStr(jAct("door_id")))
            Return New JObject From {{"Result", If(bKnown, "OK", "NAK")}, {"Error", If(bKnown, "", "unknown personnel or door")}}
        End If
        If Not sPath.StartsWith("/victorwebservice/api/") OrElse req.HttpMethod = "GET" AndAlso Not sPath.EndsWith("CHUIDFormats") Then Return 404
        Dim sRoute = sPath.Substring("/victorwebservice/api/".Length)
        If sRoute = "Generic/Version" Then Return """" & CStr(Store("version")) & """"
        If sRoute = "Authenticate/Login" Then
            Dim jLogin = JObject.Parse(sBody)
            If CStr(jLogin("<UserName>k__BackingField")) <> CStr(Store("login")("user")) OrElse CStr(jLogin("<Password>k__BackingField")) <> CStr(Store("login")("password")) Then Return 401
            Dim sSession = Guid.NewGuid().ToString()
            m_lstSessions.Add(sSession)
            resp.AddHeader("session-id", sSession)
            Return "true"
        End If
        If Not m_lstSessions.Contains(req.Headers("session-id")) Then Return 401
        Select Case sRoute
            Case "Authenticate/Logout"
                m_lstSessions.Remove(req.Headers("session-id"))
                Return "true"
            Case "Generic/IsCCURELicensed"
                Return If(CBool(Store("licensed")), "true", "false")
            Case "v2/CHUIDFormats"
                Return New JArray(New JObject From {{"Count", Store("CHUIDFormats").Count}}, Store("CHUIDFormats").Children())
            Case "v2/Journal/FindInJournal"
                Dim c = JObject.Parse(sBody)
                Dim lst = Store("journal").Where(Function(m) CDate(m("MessageUTC")) >= CDate(c("startDateTime")) AndAlso CDate(m("MessageUTC")) <= CDate(c("endDateTime")) AndAlso
                                                     (c("messageTypes") Is Nothing OrElse c("messageTypes").Any(Function(t) CStr(t) = CStr(m("MessageType"))))).ToList()
                Return New JArray(New JObject From {{"Count", lst.Count}}, lst)
            Case "v2/objects/PageCollection"
                Dim c = JObject.Parse(sBody)
                Dim lst = Rows(CStr(c("objectType"))).ToList()
                Dim iSize = CLng(c("pageSize")), iPage = CLng(c("pageNumber"))
                Dim res As New JArray(lst.Skip(CInt(Math.Min((iPage - 1) * iSize, Integer.MaxValue))).Take(CInt(Math.Min(iSize, Integer.MaxValue))))
                If iPage = 1 Then res.AddFirst(New JObject From {{"TotalPages", CInt(Math.Ceiling(lst.Count / CDbl(iSize)))}})
                Return res
            Case "Objects/GetAllWithCriteria"
                Dim c = JObject.Parse(sBody)
                Dim lst = Rows(CStr(c("TypeFullName"))).Where(Function(o) Matches(o, CStr(c("WhereClause")))).ToList()
                If c("CountOnly") IsNot Nothing AndAlso CBool(c("CountOnly")) Then Return CStr(lst.Count)
                If c("PageNumber") Is Nothing OrElse c("PageNumber").Type = JTokenType.Null Then Return New JArray(lst)
                Dim iSize = CLng(c("PageSize")), iPage = CLng(c("PageNumber"))
                Return New JArray(lst.Skip(CInt(Math.Min((iPage - 1) * iSize, Integer.MaxValue))).Take(CInt(Math.Min(iSize, Integer.MaxValue))))
        End Select
        Return 404
    End Function

    ' The objects of a type, named in full (SoftwareHouse....Door) or by the name after its last dot.
    Private Function Rows(sType As String) As IEnumerable(Of JObject)
        Dim j = Store("objects")(sType.Substring(sType.LastIndexOf("."c) + 1))
        If j Is Nothing Then Throw New ArgumentException("Unknown type " & sType)
        Return j.Children(Of JObject)()
    End Function

    Private Shared Function Matches(o As JObject, sWhere As String) As Boolean
        If String.IsNullOrWhiteSpace(sWhere) Then Return True
        For Each sTerm In Regex.Split(sWhere.Trim(), "\s+AND\s+", RegexOptions.IgnoreCase)
            Dim m = Regex.Match(sTerm, "^(\w+)\s*(is not null|>=|<=|<>|=|>|<|LIKE)\s*'?(.*?)'?$", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New ArgumentException("Bad where clause: " & sTerm)
            Dim v = o(m.Groups(1).Value), sOp = m.Groups(2).Value.ToUpper(), sVal = m.Groups(3).Value
            If v Is Nothing OrElse v.Type = JTokenType.Null OrElse v.ToString() = "" Then Return False
            If sOp = "IS NOT NULL" Then Continue For
            If sOp = "LIKE" Then
                If CStr(v).IndexOf(sVal.Trim("%"c), StringComparison.OrdinalIgnoreCase) < 0 Then Return False
                Continue For
            End If
            Dim iCmp As Integer, d As Double
            If v.Type = JTokenType.Date Then
                iCmp = CDate(v).CompareTo(Date.Parse(sVal))
            ElseIf v.Type = JTokenType.Boolean Then
                iCmp = CBool(v).CompareTo(sVal = "1" OrElse sVal.ToLower() = "true")
            ElseIf Double.TryParse(CStr(v), d) AndAlso Double.TryParse(sVal, Nothing) Then
                iCmp = d.CompareTo(Double.Parse(sVal))
            Else
                iCmp = String.Compare(CStr(v), sVal, StringComparison.OrdinalIgnoreCase)
            End If
            Dim bOk = If(sOp = "=", iCmp = 0, If(sOp = "<>", iCmp <> 0, If(sOp = ">=", iCmp >= 0, If(sOp = "<=", iCmp <= 0, If(sOp = ">", iCmp > 0, iCmp < 0)))))
            If Not bOk Then Return False
        Next
        Return True
    End Function

    ' CCURE9000RESTStandIn.exe <port> [seed.json]: victorwebservice and the Connector on one port, until Enter.
    Public Shared Sub Main(args As String())
        Dim host As New cCCURE9000StandIn(JObject.Parse(IO.File.ReadAllText(If(args.Length > 1, args(1), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CCURE9000RESTSeed.json")))))
        host.Start(CInt(args(0)))
        Console.WriteLine("CCURE 9000 stand-in on http://localhost:" & args(0) & "/victorwebservice and /api/activity; Enter stops it")
        Console.ReadLine()
        host.Stop()
    End Sub
End Class

Public Class TypeNotificationHub
    Inherits Microsoft.AspNet.SignalR.Hub

    Public Function SubscribeForNotifications(sSession As String, sType As String) As Task
        Return cStandInHub.Join(Me, sType)
    End Function

    Public Function UnsubscribeForNotifications(sSession As String, sType As String) As Task
        Return cStandInHub.Leave(Me, sType)
    End Function
End Class
