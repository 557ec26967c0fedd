' Stands in for the CYVELIN access-control REST host that 026 calls under <base_path> (e.g. http://localhost:<port>/dwr/jsonp/):
' JwtLookup/createJwt/{user}/{password}/xpressentryuser ([fingerprint, jwt], "[]" for an unknown login), and with the
' Bearer jwt XPressEntryLookup/getPagedBadges|getPagedPermits (page, itemsPerPage), getTerminals, getTimeRanges,
' getCalendars (replies {"reply": {"objects", "totalPages"}}), processBadgeTransaction|processPermitTransaction (kept
' in "transactions"; statusId "01" for a known badge id or permit barcode, "03" else), getBadgeDetails|getPermitDetails
' (badgeId|permitId: {"reply": {"object"}}). Posts events to the plug-in's event endpoint. Seeded with CyvaRoSeed.json.
Imports System.Web
Imports Newtonsoft.Json.Linq

Public Class cCyvaRoHost
    Inherits cStandInHttps

    Public Store As JObject
    Private m_lstJwts As New List(Of String)

    Public Sub New(jStore As JObject)
        Store = jStore
    End Sub

    Private Shared Function Reply(jReply As JObject) As cReply
        Return Json(New JObject(New JProperty("reply", jReply)))
    End Function

    Protected Overrides Function Answer(req As cRequest) As cReply
        Dim i = req.sPath.IndexOf("/JwtLookup/createJwt/")
        If i >= 0 Then
            Dim a = req.sPath.Substring(i + 21).Split("/"c).Select(Function(s) HttpUtility.UrlDecode(s)).ToArray()
            If a(0) <> Store("account")("user").ToString() OrElse a(1) <> Store("account")("password").ToString() Then Return New cReply(200, "[]" & vbLf)
            Dim sJwt = Guid.NewGuid().ToString("N")
            SyncLock m_lstJwts
                m_lstJwts.Add(sJwt)
            End SyncLock
            Return Json(New JArray(Guid.NewGuid().ToString("N"), sJwt))
        End If
        i = req.sPath.IndexOf("/XPressEntryLookup/")
        If i < 0 Then Return New cReply(404)
        If Not m_lstJwts.Contains(CStr(If(req.htHeaders("Authorization"), "")).Replace("Bearer ", "")) Then Return New cReply(401)
        Dim sOp = req.sPath.Substring(i + 19).TrimEnd("/"c)
        Dim q = HttpUtility.ParseQueryString(req.sQuery)
        Select Case sOp
            Case "getPagedBadges", "getPagedPermits"
                Dim lst = Store(If(sOp = "getPagedBadges", "badges", "permits"))
                Dim iSize = CInt(Val(If(q("itemsPerPage"), "0")))
                If iSize <= 0 Then iSize = Math.Max(lst.Count(), 1)
                Dim iPage = Math.Max(CInt(Val(If(q("page"), "1"))), 1)
                Return Reply(New JObject(New JProperty("objects", New JArray(lst.Skip((iPage - 1) * iSize).Take(iSize).ToArray())), New JProperty("totalPages", CInt(Math.Ceiling(lst.Count() / iSize)))))
            Case "getBadgeDetails", "getPermitDetails"
                Dim sKey = If(sOp = "getBadgeDetails", "badgeId", "permitId")
                Dim jO = Store(If(sOp = "getBadgeDetails", "badges", "permits")).FirstOrDefault(Function(b) b("id").ToString() = q(sKey))
                Return Reply(New JObject(New JProperty("object", If(jO, JValue.CreateNull()))))
            Case "getTerminals", "getTimeRanges", "getCalendars"
                Return Reply(New JObject(New JProperty("objects", Store(Char.ToLower(sOp(3)) & sOp.Substring(4)))))
            Case "processBadgeTransaction", "processPermitTransaction"
                Dim jT = JToken.Parse(req.sBody)
                If jT.Type = JTokenType.String Then jT = JToken.Parse(jT.ToString())
                Dim bKnown = If(sOp = "processBadgeTransaction", Store("badges").Any(Function(b) b("id").ToString() = CStr(jT("badgeId"))), Store("permits").Any(Function(p) p("barcodeId").ToString() = CStr(jT("barcodeId"))))
                SyncLock Store
                    CType(Store("transactions"), JArray).Add(jT)
                End SyncLock
                Return Reply(New JObject(New JProperty("statusId", If(bKnown, "01", "03"))))
        End Select
        Return New cReply(404)
    End Function

    ' As CYVELIN tells XPressEntry of a changed badge or permit: {"badgeId": n} or {"permitId": n} posted to its event
    ' endpoint (http://<server_ip>:<server_port>/api/Event). Gives the endpoint's answer.
    Public Shared Function PostEvent(sEventUrl As String, sKey As String, iId As Integer) As String
        Using wc As New Net.WebClient()
            wc.Headers(Net.HttpRequestHeader.ContentType) = "application/json"
            Return wc.UploadString(sEventUrl, New JObject(New JProperty(sKey, iId)).ToString())
        End Using
    End Function
End Class

Public Module modCyvaRoStandIn
    ' Usage: CyvaRoStandIn.exe <port> [seed.json] [event url]; a line "badgeId <n>" or "permitId <n>" posts that event.
    Public Sub Main(args As String())
        Dim host As New cCyvaRoHost(JObject.Parse(IO.File.ReadAllText(If(args.Length > 1, args(1), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CyvaRoSeed.json")))))
        host.Start(CInt(args(0)))
        Console.WriteLine("CYVELIN stand-in on http://localhost:" & args(0) & "/dwr/jsonp/; an empty line stops it")
        Dim sLine = Console.ReadLine()
        Do While Not String.IsNullOrEmpty(sLine) AndAlso args.Length > 2
            Console.WriteLine(cCyvaRoHost.PostEvent(args(2), sLine.Split(" "c)(0), CInt(sLine.Split(" "c)(1))))
            sLine = Console.ReadLine()
        Loop
        host.Stop()
    End Sub
End Module
