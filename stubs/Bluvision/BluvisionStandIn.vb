' Stand-in for the Bluzone portal API (bluzone.io/portal/papis/v1/) that 035_BluvisionDataManagerPlugin calls with its
' bzid header: GET projects/{id}, projects/{id}/devices/beacons, projects/{id}/devices/blufis, projects/{id}/policies.
' It answers from its store: {"bzid", "projects": [{projectId, name, beacons: [{deviceId, name, status, configuration}],
' blufis: [{deviceId, name, latitude, longitude}], policies: [{policyId, name, locationId, metricType}]}]}, given as a
' JSON seed file or object. The plug-in's api_base_url setting points at http://localhost:<port>/portal/papis/v1/.
Imports System.Net
Imports Newtonsoft.Json.Linq

Public Class cBluvisionStandIn
    Inherits cStandInHttpListener

    Public Sub New(store As JObject)
        MyBase.New(store, True)
    End Sub

    Protected Overrides Function Answer(req As HttpListenerRequest, resp As HttpListenerResponse, sBody As String, ByRef iStatus As Integer) As Object
        If req.Headers("bzid") <> CStr(Store("bzid")) Then Return 401
        Dim sParts = req.Url.AbsolutePath.Trim("/"c).Split("/"c)
        If sParts.Length < 5 OrElse String.Join("/", sParts.Take(4)) <> "portal/papis/v1/projects" Then Return Nothing
        Dim project = CType(Store("projects"), JArray).FirstOrDefault(Function(p) CStr(p("projectId")) = sParts(4))
        If project Is Nothing Then Return Nothing
        Select Case String.Join("/", sParts.Skip(5))
            Case ""
                Return New JObject From {{"projectId", project("projectId")}, {"name", project("name")}}
            Case "devices/beacons"
                Return project("beacons")
            Case "devices/blufis"
                Return project("blufis")
            Case "policies"
                Return project("policies")
        End Select
        Return Nothing
    End Function

    Public Shared Sub Main(args As String())
        Dim store = If(args.Length > 1, JObject.Parse(IO.File.ReadAllText(args(1))), JObject.Parse("{""bzid"":"""",""projects"":[]}"))
        Dim host As New cBluvisionStandIn(store)
        host.Start(CInt(args(0)))
        Console.WriteLine("Bluzone stand-in on http://localhost:" & args(0) & "/portal/papis/v1/ ; Enter stops it")
        Console.ReadLine()
        host.Stop()
    End Sub
End Class
