' Stands in for the DMP Virtual Keypad REST hosts (api.<host>, od.<host>, logos.<host>) that 047 calls:
' JWT login, dealer panels, combined persons, credentials, user codes, doors, profiles and user photos,
' answered from a store seeded with a JSON file (DMPVirtualKeypadSeed.json) or through Load.
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Public Class cDMPVirtualKeypadHost
    Inherits cStandInHttps

    Public Store As New JObject
    Private m_htTokens As New Hashtable

    Public Sub Load(sJson As String)
        Store = JObject.Parse(sJson)
    End Sub

    Private Function Rows(sName As String, sField As String, sIDs As String) As JArray
        Dim lstIDs = sIDs.Split(","c).Select(Function(x) x.Trim()).ToList()
        Return New JArray(Store(sName).Where(Function(r) lstIDs.Contains(r(sField).ToString())))
    End Function

    Protected Overrides Function Answer(req As cRequest) As cReply
        Dim sHostPart = req.sHost.Split("."c)(0)
        If req.sMethod = "POST" AndAlso req.sPath = "/v4/login" AndAlso sHostPart = "api" Then
            If req.sBody = "" Then Return New cReply(400)
            Dim jLogin = JObject.Parse(req.sBody)
            Dim jAcct = Store("accounts").FirstOrDefault(Function(a) a("email").ToString() = jLogin("email")?.ToString() AndAlso a("password").ToString() = jLogin("password")?.ToString())
            If jAcct Is Nothing Then Return New cReply(401, "{""error"":""invalid credentials""}")
            Dim sJwt = Guid.NewGuid().ToString("N")
            SyncLock m_htTokens
                m_htTokens(sJwt) = jAcct
            End SyncLock
            Return Json(New With {.jwt = sJwt, .refresh_token = Guid.NewGuid().ToString("N"), .accessible_id = jAcct("accessible_id").ToString()})
        End If
        Dim sAuth = CStr(If(req.htHeaders("Authorization"), ""))
        If Not sAuth.StartsWith("Bearer ") OrElse Not m_htTokens.ContainsKey(sAuth.Substring(7)) Then Return New cReply(401)
        Dim m As Match = Regex.Match(req.sPath, "^/v2/dealers/([^/]+)/panels/([^/]+)$")
        If m.Success AndAlso sHostPart = "api" Then
            Dim lst = Store("panels").Where(Function(p) p("account_number").ToString() = m.Groups(2).Value).
                Select(Function(p) New JObject(New JProperty("panel", New JObject(New JProperty("id", p("id")), New JProperty("device_informations", New JArray(New JObject(New JProperty("site_id", p("site_id"))))))))).ToList()
            If lst.Count = 0 Then Return New cReply(404, "[]")
            Return New cReply(200, New JArray(lst).ToString())
        End If
        If sHostPart = "od" Then
            m = Regex.Match(req.sPath, "^/api/v1/persons/GetCombinedPersons/([^/]+)$")
            If m.Success Then Return New cReply(200, New JArray(Store("persons").Where(Function(p) p("customer_id").ToString() = m.Groups(1).Value)).ToString())
            m = Regex.Match(req.sPath, "^/api/v1/(panels|sites)\(([^)]*)\)/(vk\.GetCredentials|vk\.GetUserSecurityCodes|vk\.GetDoors|profiles)$")
            If m.Success Then
                Dim sTable = Choose(Array.IndexOf({"vk.GetCredentials", "vk.GetUserSecurityCodes", "vk.GetDoors", "profiles"}, m.Groups(3).Value) + 1, "credentials", "user_codes", "doors", "profiles")
                Dim sField = If(m.Groups(1).Value = "panels", "panel_id", "site_id")
                Return New cReply(200, New JObject(New JProperty("value", Rows(sTable, sField, m.Groups(2).Value))).ToString())
            End If
        End If
        m = Regex.Match(req.sPath, "^/Uploads/Users/([^/]+)/\1_320w_180h_max\.jpg$")
        If m.Success AndAlso sHostPart = "logos" AndAlso Store("photos")?(m.Groups(1).Value) IsNot Nothing Then
            Return New cReply(200) With {.sType = "image/jpeg", .baBody = Convert.FromBase64String(Store("photos")(m.Groups(1).Value).ToString())}
        End If
        Return New cReply(404)
    End Function
End Class

Public Module modDMPVirtualKeypadStandIn
    ' Usage: DMPVirtualKeypadStandIn.exe <port> [seed.json]
    Public Sub Main(args As String())
        Dim host As New cDMPVirtualKeypadHost
        host.Load(IO.File.ReadAllText(If(args.Length > 1, args(1), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DMPVirtualKeypadSeed.json"))))
        host.Start(CInt(args(0)))
        Console.WriteLine("DMP Virtual Keypad stand-in on 127.0.0.1:" & args(0) & " (HTTPS, and a CONNECT proxy for api./od./logos. names); Enter stops it")
        Console.ReadLine()
        host.Stop()
    End Sub
End Module
