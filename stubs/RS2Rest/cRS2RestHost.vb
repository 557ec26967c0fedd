' Stands in for the RS2 Access It! REST API (https://<serverip>:<port>/v1.0/) that 022 calls, with the "PublicKey"
' header and Basic credentials of its store: GET SystemInformation, the lists Sites, AccessLevels, Readers, Companies,
' Timezones, cardholders, cards (pages by the pgsize/offset headers, offset counting pages; ?filter= clauses
' "<field> eq|gt '<value>'" joined by AND), one record as a one-item list (<list>/<id>), a record's list
' (Sites/<id>/<list>, cardholders/<id>/Cards), Messages[/<after sequence number>] and POST Events (kept under "events"). It answers from its store
' (see RS2RestSeed.json). Its SignalR 2 hub "MessageHub" (/signalr, cStandInHub; the same credentials) pushes each message it is given
' (PushMessage, also kept under "messages") to the clients that called subscribe.
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Public Class cRS2RestHost
    Inherits cStandInHttpsHub

    Public Store As JObject
    Private Shared ReadOnly s_dicKeys As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"sites", "SiteID"}, {"accesslevels", "AccessLevelID"}, {"readers", "ReaderID"}, {"companies", "CompanyId"},
        {"timezones", "TimezoneId"}, {"cardholders", "CardholderId"}, {"cards", "CardId"}, {"messages", "MessageId"}}

    Public Sub New(jStore As JObject)
        Store = jStore
    End Sub

    Public Sub PushMessage(jMsg As JObject)
        SyncLock Store
            CType(Store("messages"), JArray).Add(jMsg)
        End SyncLock
        m_hub.Push(Of MessageHub)("subscribers", "newMessage", jMsg)
    End Sub

    Private Shared Function Field(r As JToken, sName As String) As String
        Return CStr(CType(r, JObject).GetValue(sName, StringComparison.OrdinalIgnoreCase))
    End Function

    ' True when the record meets every "<field> eq|gt '<value>'" clause of the filter.
    Private Shared Function Matches(r As JToken, sFilter As String) As Boolean
        For Each m As Match In Regex.Matches(sFilter, "(\w+) (eq|gt) '?([^' ]*)'?")
            Dim sVal = Field(r, m.Groups(1).Value)
            If sVal Is Nothing Then Return False
            If m.Groups(2).Value = "eq" AndAlso sVal <> m.Groups(3).Value Then Return False
            If m.Groups(2).Value = "gt" AndAlso CDate(sVal) <= CDate(m.Groups(3).Value) Then Return False
        Next
        Return True
    End Function

    ' True when the request's Basic credentials are an account's user name and password.
    Private Function Known(req As cRequest) As Boolean
        Dim sAuth = CStr(If(req.htHeaders("Authorization"), "")).Replace("Basic ", "")
        Dim a = Text.Encoding.UTF8.GetString(Convert.FromBase64String(sAuth)).Split({":"c}, 2)
        Return a.Length = 2 AndAlso CStr(Store("accounts")(a(0))) = a(1)
    End Function

    ' The hub takes only the clients the REST side would: the others are asked for Basic credentials (a client with
    ' credentials sends them when asked) and refused.
    Protected Overrides Function TakeOver(req As cRequest, s As IO.Stream) As Boolean
        If Not req.sPath.StartsWith("/signalr", StringComparison.OrdinalIgnoreCase) OrElse Known(req) Then Return False
        Dim ba = Text.Encoding.ASCII.GetBytes("HTTP/1.1 401 Unauthorized" & vbCrLf & "WWW-Authenticate: Basic realm=""MessageHub""" & vbCrLf &
                                              "Content-Length: 0" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        s.Write(ba, 0, ba.Length)
        s.Close()
        Return True
    End Function

    Protected Overrides Function Answer(req As cRequest) As cReply
        If CStr(req.htHeaders("PublicKey")) <> CStr(Store("public_key")) OrElse Not Known(req) Then Return New cReply(401)
        Dim p = req.sPath.Substring(req.sPath.IndexOf("/v1.0/") + 6).Trim("/"c).Split("/"c)
        SyncLock Store
            If req.sMethod = "POST" AndAlso p(0) = "Events" Then
                CType(Store("events"), JArray).Add(JObject.Parse(req.sBody))
                Return New cReply(201, "{}")
            End If
            If p(0) = "SystemInformation" Then Return New cReply(200, Store("system_information").ToString())
            Dim sList = If(p.Length = 3, p(2), p(0)).ToLower()
            If Not s_dicKeys.ContainsKey(sList) Then Return New cReply(404)
            Dim lst As IEnumerable(Of JToken) = Store(sList).ToList()
            If p.Length = 3 Then lst = lst.Where(Function(r) Field(r, s_dicKeys(p(0))) = p(1))
            If sList = "messages" Then
                Return New cReply(200, New JObject(New JProperty("Messages", New JArray(lst.Where(Function(r) p.Length = 1 OrElse CInt(Field(r, "SequenceNumber")) > CInt(p(1)))))).ToString())
            End If
            If p.Length = 2 Then Return New cReply(200, New JArray(lst.Where(Function(r) Field(r, s_dicKeys(sList)) = p(1))).ToString())
            Dim mf = Regex.Match(req.sQuery, "filter=([^&]*)")
            If mf.Success Then lst = lst.Where(Function(r) Matches(r, Uri.UnescapeDataString(mf.Groups(1).Value)))
            Dim iSize = CInt(Val(If(req.htHeaders("pgsize"), "0"))), iPage = CInt(Val(If(req.htHeaders("offset"), "0")))
            If iSize > 0 Then lst = lst.Skip(iSize * iPage).Take(iSize)
            Return New cReply(200, New JArray(lst).ToString())
        End SyncLock
    End Function
End Class

Public Class MessageHub
    Inherits cSubscribersHub
End Class

Public Module modRS2RestStandIn
    ' Usage: RS2RestStandIn.exe <port> [seed.json]   (its SignalR hub listens on <port>+1, reached through <port>/signalr)
    Public Sub Main(args As String())
        Dim host As New cRS2RestHost(JObject.Parse(IO.File.ReadAllText(If(args.Length > 1, args(1), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RS2RestSeed.json")))))
        host.Start(CInt(args(0)))
        host.StartHub(CInt(args(0)) + 1)
        Console.WriteLine("RS2 REST stand-in on https://127.0.0.1:" & args(0) & "/v1.0/; Enter stops it")
        Console.ReadLine()
        host.Stop()
    End Sub
End Module
