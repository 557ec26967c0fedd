' Stand-in for the RIO (external integration) HTTPS endpoint that 050 GenetecDataManager's RIODevice calls at
' https://{rio_server}: POST /Login ("username=..&password=.." as text) answers "Login successful" with an
' .AUTHENTICATION cookie; PUT /ExternalIntegrations/xpressentry (Request/RioBus/Interfaces) sets the interfaces;
' POST /ExternalIntegrations/xpressentry/Update (Request/BusUpdate: OfflineDecision, SetConnected, StatusKeepalive)
' keeps the update and answers "OK" with the cookie again; an unknown interface gets 404, a request without a live
' cookie 302 to /Login. Store (JSON): {"users":[{"name","password"}], "interfaces":[name], "updates":[xml]}.
Imports System.IO
Imports System.Xml.Linq
Imports Newtonsoft.Json.Linq

Public Class cGenetecRIOStandIn
    Inherits cStandInHttps
    Public ReadOnly Store As JObject
    Private ReadOnly m_lstCookies As New List(Of String)

    Public Sub New(store As JObject)
        Me.Store = store
    End Sub

    Protected Overrides Function Answer(req As cRequest) As cReply
        SyncLock Store
            If req.sMethod = "POST" AndAlso req.sPath = "/Login" Then
                Dim q = Web.HttpUtility.ParseQueryString(req.sBody)
                If Not Store("users").Any(Function(u) CStr(u("name")) = q("username") AndAlso CStr(u("password")) = q("password")) Then Return Text("Login failed")
                m_lstCookies.Add(Guid.NewGuid().ToString("N"))
                Return Text("Login successful", m_lstCookies.Last())
            End If
            Dim sCookie = Split(CStr(If(req.htHeaders("Cookie"), "")), ".AUTHENTICATION=").Last().Split(";"c)(0)
            If Not m_lstCookies.Contains(sCookie) Then
                Dim rep As New cReply(302)
                rep.htHeaders("Location") = "/Login"
                Return rep
            End If
            Dim x = XElement.Parse(req.sBody)
            If req.sMethod = "PUT" AndAlso req.sPath = "/ExternalIntegrations/xpressentry" Then
                Store("interfaces") = New JArray(x...<Address>.Select(Function(a) a.Value))
            ElseIf req.sMethod = "POST" AndAlso req.sPath = "/ExternalIntegrations/xpressentry/Update" Then
                Dim sIface = x...<Interface>.FirstOrDefault()?.Value
                If sIface IsNot Nothing AndAlso Not Store("interfaces").Values(Of String).Contains(sIface) Then Return New cReply(404, "Unknown interface " & sIface)
                CType(Store("updates"), JArray).Add(x.ToString(SaveOptions.DisableFormatting))
            Else
                Return New cReply(404)
            End If
            Return Text("OK", sCookie)
        End SyncLock
    End Function

    Private Shared Function Text(sText As String, Optional sCookie As String = Nothing) As cReply
        Dim rep As New cReply(200, sText) With {.sType = "text/plain"}
        If sCookie IsNot Nothing Then rep.htHeaders("Set-Cookie") = ".AUTHENTICATION=" & sCookie & "; path=/"
        Return rep
    End Function

    Public Shared Sub Main(args As String())
        Dim host As New cGenetecRIOStandIn(JObject.Parse(File.ReadAllText(args(1))))
        host.Start(CInt(args(0)))
        Console.WriteLine("RIO stand-in on https://localhost:" & args(0) & "/; Enter stops it.")
        Console.ReadLine()
        host.Stop()
    End Sub
End Class
