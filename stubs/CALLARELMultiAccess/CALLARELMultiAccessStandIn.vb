' Stand-in for the CALLAREL MultiAccess panel's XPE integration REST API that 015_CalraVia calls, under
' /CALLARELApi/api/XPEIntegration: POST getAccessToken/XPE {client_id, client_secret} -> {access_token}; with the token
' (header DIT_XPE_TKACC) GET cardholder|badge|reader|zone|door|timezone|accessRule|badgeRule|activity?page=&size=
' [&userId=&badgeId=&ruleId=] -> {data, pagingInfo {pageNo, pageSize, pageCount, totalRecordCount}} and POST activity.
' It answers from its store {"client_id", "client_secret", "<entity>": [records as the panel sends them]}, a JSON seed.
' Its ASP.NET Core SignalR hub /CALLARELApi/api/messages/xpehub (cStandInCoreHub: JSON hub protocol on the long-polling
' transport) pushes each event given to PushEvent as "RalvariaEvents".
Imports System.Net
Imports Newtonsoft.Json.Linq

Public Class cMultiAccessStandIn
    Inherits cStandInHttpListener
    Private Const BASE As String = "/CALLARELApi/api/XPEIntegration/"
    Private Const HUB_PATH As String = "/CALLARELApi/api/messages/xpehub"
    Private m_sToken As String = ""
    Private ReadOnly m_hub As cStandInCoreHub

    Public Sub New(store As JObject)
        MyBase.New(store)
        m_hub = New cStandInCoreHub(store)
    End Sub

    Protected Overrides Function Answer(req As HttpListenerRequest, resp As HttpListenerResponse, sBody As String, ByRef iStatus As Integer) As Object
        Dim sPath = req.Url.AbsolutePath
        If sPath.StartsWith(HUB_PATH) Then Return m_hub.Answer(req, sBody)
        If Not sPath.StartsWith(BASE) Then Return 404
        Dim sEntity = sPath.Substring(BASE.Length)
        If req.HttpMethod = "POST" AndAlso sEntity = "getAccessToken/XPE" Then
            Dim login = JObject.Parse(sBody)
            If CStr(login("client_id")) <> CStr(Store("client_id")) OrElse CStr(login("client_secret")) <> CStr(Store("client_secret")) Then Return 401
            m_sToken = Guid.NewGuid().ToString("N")
            Return New JObject From {{"access_token", m_sToken}}
        End If
        If m_sToken = "" OrElse req.Headers("DIT_XPE_TKACC") <> m_sToken OrElse req.Headers("DIT_APP") <> "XPE" Then Return 401
        If req.HttpMethod = "POST" AndAlso sEntity = "activity" Then
            If Store("activity") Is Nothing Then Store("activity") = New JArray
            CType(Store("activity"), JArray).Add(JObject.Parse(sBody))
            Return New JObject
        End If
        If req.HttpMethod <> "GET" OrElse Store(sEntity) Is Nothing Then Return 404
        ' Filters are the record's own fields (userId, badgeId, ruleId); page and size cut the list.
        Dim lst = Store(sEntity).Cast(Of JObject)().ToList()
        For Each sKey As String In req.QueryString.AllKeys
            If sKey <> "page" AndAlso sKey <> "size" Then
                Dim sVal = req.QueryString(sKey)
                lst = lst.Where(Function(r) CStr(r(sKey)) = sVal).ToList()
            End If
        Next
        Dim iSize = If(req.QueryString("size") Is Nothing, Math.Max(lst.Count, 1), CInt(req.QueryString("size")))
        Dim iPage = If(req.QueryString("page") Is Nothing, 1, CInt(req.QueryString("page")))
        Return New JObject From {{"data", New JArray(lst.Skip((iPage - 1) * iSize).Take(iSize))},
                                 {"pagingInfo", New JObject From {{"pageNo", iPage}, {"pageSize", iSize},
                                     {"pageCount", CInt(Math.Ceiling(lst.Count / iSize))}, {"totalRecordCount", lst.Count}}}}
    End Function

    ' Sends an event (the panel's SCSMAEventData JSON) to every hub connection.
    Public Sub PushEvent(jEvent As JObject)
        m_hub.Push("RalvariaEvents", New JArray(jEvent.ToString(Newtonsoft.Json.Formatting.None)))
    End Sub
End Class

Module modMain
    ' CALLARELMultiAccessStandIn.exe <port> <seed.json>
    Sub Main(args As String())
        Dim host As New cMultiAccessStandIn(JObject.Parse(IO.File.ReadAllText(args(1))))
        host.Start(CInt(args(0)))
        Console.WriteLine("CALLAREL MultiAccess stand-in on http://localhost:" & args(0) & "/ - Enter stops it")
        Console.ReadLine()
        host.Stop()
    End Sub
End Module
