' Stand-in for the Verkada cloud API that 018_VerkadaDataManagerPlugin calls: POST /token (x-api-key), and with the
' token (x-verkada-auth) GET access/v1/door/access_level, access/v1/doors, access/v1/access_users, .../user?user_id=,
' .../user/profile_photo?user_id=, events/v1/access?start_time=&page_size=&page_token=. It answers from its store:
' {"api_key", "access_members": [{user_id, full_name, email, cards[], access_groups[], photo (base64)}], "doors",
' "access_levels", "events": [{timestamp (ISO), event_type, event_info}]}, given as a JSON seed file or object.
Imports System.Web
Imports Newtonsoft.Json.Linq

Public Class cVerkadaStandIn
    Inherits cStandInHttps
    Public ReadOnly Store As JObject
    Private m_sToken As String = ""

    Public Sub New(store As JObject)
        Me.Store = store
    End Sub

    Private Function Member(sID As String) As JObject
        Return Store("access_members").FirstOrDefault(Function(m) CStr(m("user_id")) = sID)
    End Function

    Protected Overrides Function Answer(req As cRequest) As cReply
        Dim sPath = req.sPath.TrimEnd("/"c)
        SyncLock Store
            If sPath = "/token" AndAlso req.sMethod = "POST" Then
                If req.htHeaders("x-api-key") <> CStr(Store("api_key")) Then Return New cReply(401)
                ' Only the latest token is kept here, and it never expires; a token from Verkada's
                ' own API stays valid for 30 minutes.
                m_sToken = Guid.NewGuid().ToString("N")
                Return Json(New JObject From {{"token", m_sToken}})
            End If
            If m_sToken = "" OrElse req.htHeaders("x-verkada-auth") <> m_sToken Then Return New cReply(401)
            Dim q = HttpUtility.ParseQueryString(req.sQuery)
            Select Case sPath
                Case "/access/v1/door/access_level"
                    Return Json(New JObject From {{"access_levels", Store("access_levels")}})
                Case "/access/v1/doors"
                    Return Json(New JObject From {{"doors", Store("doors")}})
                Case "/access/v1/access_users"
                    Return Json(New JObject From {{"access_members", Store("access_members")}})
                Case "/access/v1/access_users/user"
                    Dim m = Member(q("user_id"))
                    If m IsNot Nothing Then Return Json(m)
                Case "/access/v1/access_users/user/profile_photo"
                    Dim m = Member(q("user_id"))
                    If m IsNot Nothing AndAlso m("photo") IsNot Nothing Then Return New cReply(200) With {.sType = "application/octet-stream", .baBody = Convert.FromBase64String(CStr(m("photo")))}
                Case "/events/v1/access"
                    Dim dtStart = DateTimeOffset.FromUnixTimeSeconds(CLng(q("start_time")))
                    Dim lst = Store("events").Where(Function(e) DateTimeOffset.Parse(CStr(e("timestamp"))) >= dtStart).ToList()
                    Dim iFrom = CInt(If(q("page_token"), "0")), iSize = CInt(q("page_size"))
                    Dim res As New JObject From {{"events", New JArray(lst.Skip(iFrom).Take(iSize))}}
                    If iFrom + iSize < lst.Count Then res("next_page_token") = CStr(iFrom + iSize)
                    Return Json(res)
            End Select
            Return New cReply(404)
        End SyncLock
    End Function

    ' VerkadaStandIn.exe <port> [seed.json]: serves until Enter.
    Public Shared Sub Main(args As String())
        Dim store = If(args.Length > 1, JObject.Parse(IO.File.ReadAllText(args(1))),
                       JObject.Parse("{""api_key"":"""",""access_members"":[],""doors"":[],""access_levels"":[],""events"":[]}"))
        Dim host As New cVerkadaStandIn(store)
        host.Start(CInt(args(0)))
        Console.WriteLine("Verkada stand-in on https://localhost:" & args(0) & "/ ; Enter stops it")
        Console.ReadLine()
        host.Stop()
    End Sub
End Class
