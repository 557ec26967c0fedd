' Stand-in for the MaxPro cloud HTTP API that 046_HoneywellMaxProDataManagerPlugin calls: POST /oauth/token (form:
' grant_type=password, username, password, client_id, client_secret; header apikey) and, with "Bearer <token>",
' GET /api/sites, /api/sites/{id}/cardholders?start=&count=, /api/cardholders/{id}/photo. It answers from its store:
' {"user", "password", "apikey", "client_id", "secret", "sites": [{id, name}], "cardholders": [{id, site, firstName,
' lastName, cards: [{cardNumber, active}], photo (base64)}]}, given as a JSON seed file or object.
Imports System.Net
Imports Newtonsoft.Json.Linq

Public Class cMaxProStandIn
    Inherits cStandInHttpListener
    Private m_sToken As String = ""

    Public Sub New(store As JObject)
        MyBase.New(store)
    End Sub

    Protected Overrides Function Answer(req As HttpListenerRequest, resp As HttpListenerResponse, sBody As String, ByRef iStatus As Integer) As Object
        Dim sPath = req.Url.AbsolutePath.TrimEnd("/"c)
        Dim parts = sPath.Split("/"c)
        If sPath = "/oauth/token" AndAlso req.HttpMethod = "POST" Then
            Dim f = Web.HttpUtility.ParseQueryString(sBody)
            If req.Headers("apikey") <> CStr(Store("apikey")) OrElse f("grant_type") <> "password" OrElse f("username") <> CStr(Store("user")) OrElse
               f("password") <> CStr(Store("password")) OrElse f("client_id") <> CStr(Store("client_id")) OrElse f("client_secret") <> CStr(Store("secret")) Then Return 401
            m_sToken = Guid.NewGuid().ToString("N")
            Return New JObject From {{"access_token", m_sToken}, {"token_type", "Bearer"}}
        End If
        If m_sToken = "" OrElse req.Headers("Authorization") <> "Bearer " & m_sToken Then Return 401
        If sPath = "/api/sites" Then Return Store("sites")
        If parts.Length = 5 AndAlso parts(2) = "sites" AndAlso parts(4) = "cardholders" Then
            Dim lst = Store("cardholders").Where(Function(c) CStr(c("site")) = parts(3)).ToList()
            Dim iStart = CInt(req.QueryString("start")), iCount = CInt(req.QueryString("count"))
            Return New JObject From {{"total", lst.Count}, {"cardholders", New JArray(lst.Skip(iStart).Take(iCount).Select(Function(c) New JObject(CType(c, JObject).Properties().Where(Function(p) p.Name <> "photo"))))}}
        End If
        If parts.Length = 5 AndAlso parts(2) = "cardholders" AndAlso parts(4) = "photo" Then
            Dim c = Store("cardholders").FirstOrDefault(Function(x) CStr(x("id")) = parts(3))
            If c Is Nothing OrElse c("photo") Is Nothing Then Return Nothing
            Return Convert.FromBase64String(CStr(c("photo")))
        End If
        Return Nothing
    End Function

    ' HoneywellMaxProStandIn.exe <port> [seed.json]: serves until Enter.
    Public Shared Sub Main(args As String())
        Dim store = If(args.Length > 1, JObject.Parse(IO.File.ReadAllText(args(1))),
                       JObject.Parse("{""user"":"""",""password"":"""",""apikey"":"""",""client_id"":"""",""secret"":"""",""sites"":[],""cardholders"":[]}"))
        Dim host As New cMaxProStandIn(store)
        host.Start(CInt(args(0)))
        Console.WriteLine("MaxPro stand-in on http://localhost:" & args(0) & "/ ; Enter stops it")
        Console.ReadLine()
        host.Stop()
    End Sub
End Class
