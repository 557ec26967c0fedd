' Stand-in for the access-control server that 014_MaxxessDataManagerPlugin calls: REST under /API/api
' (AuthService/ValidateConnection, CheckSSL, Login -> authToken (empty for a wrong login), which every other GET carries as authToken=) answering
' lists as {data: {modelData: [...], itemTotal}} (pageId from 1 and pageSize, templateName=, filterBy=field|from,
' sortBy=field|ASC/DESC), EmpPicture/id/{id} as the picture's bytes, EmpPersonUdf/{i} as the i-th record (404 past the end); and a TCP
' listener on the events port taking <EVENTS><BadgeRead .../></EVENTS>, kept in "Events". Store: {"username",
' "password", "ssl", "Department", "Door", "AccessLevel", "Template", "BadgeStatus", "EmpPerson", "EmpBadge",
' "EmpPersonUDF": [], "AccessLevelAssign"/"AccessLevelItem": {levelId: []}, "EmpPicture": {personId: base64}, "Events": []}.
Imports System.Net
Imports System.Net.Sockets
Imports Newtonsoft.Json.Linq

Public Class cMaxxessStandIn
    Inherits cStandInHttpListener
    Private m_events As TcpListener
    Private m_sToken As String = ""

    Public Sub New(store As JObject)
        MyBase.New(store)
    End Sub

    Public Overloads Sub Start(iPort As Integer, iEventsPort As Integer)
        MyBase.Start(iPort)
        m_events = New TcpListener(IPAddress.Loopback, iEventsPort)
        m_events.Start()
        m_events.BeginAcceptTcpClient(AddressOf OnEvents, Nothing)
    End Sub

    Public Overrides Sub [Stop]()
        MyBase.Stop()
        m_events.Stop()
    End Sub

    Private Sub OnEvents(ar As IAsyncResult)
        Dim cli As TcpClient
        Try
            cli = m_events.EndAcceptTcpClient(ar)
            m_events.BeginAcceptTcpClient(AddressOf OnEvents, Nothing)
        Catch ex As Exception
            Return
        End Try
        Using cli
            Dim x = XElement.Parse(New IO.StreamReader(cli.GetStream(), Text.Encoding.ASCII).ReadToEnd())
            SyncLock Store
                For Each e In x.Elements()
                    Dim o As New JObject From {{"type", e.Name.LocalName}}
                    For Each a In e.Attributes()
                        o(a.Name.LocalName) = a.Value
                    Next
                    CType(Store("Events"), JArray).Add(o)
                Next
            End SyncLock
        End Using
    End Sub

    Private Shared Function Data(o As JToken, Optional iTotal As Integer = 0) As JObject
        Return New JObject From {{"data", New JObject From {{"modelData", o}, {"itemTotal", iTotal}}}}
    End Function

    ' A field of a listed record as the query writes it (dates as yyyy-MM-ddTHH:mm:ss); a UDF record's are its person's.
    Private Shared Function Field(o As JToken, sName As String) As String
        Dim v = If(o("empPersonDTO"), o)(sName)
        Return If(v IsNot Nothing AndAlso v.Type = JTokenType.Date, v.ToObject(Of Date)().ToString("s"), CStr(v))
    End Function

    Protected Overrides Function Answer(req As HttpListenerRequest, resp As HttpListenerResponse, sBody As String, ByRef iStatus As Integer) As Object
        Dim p = req.Url.AbsolutePath.Substring("/API/api/".Length).TrimEnd("/"c).Split("/"c)
        Dim q = req.QueryString
        Select Case String.Join("/", p).ToLower()
            Case "authservice/validateconnection"
                Return """connected"""
            Case "authservice/checkssl"
                Return If(CBool(Store("ssl")), "true", "false")
            Case "authservice/login"
                Dim o = JObject.Parse(JToken.Parse(sBody).ToString())
                If CStr(o("username")) <> CStr(Store("username")) OrElse CStr(o("password")) <> CStr(Store("password")) Then Return New JObject From {{"authToken", ""}}
                m_sToken = Guid.NewGuid().ToString("N")
                Return New JObject From {{"authToken", m_sToken}}
        End Select
        If m_sToken = "" OrElse q("authToken") <> m_sToken Then Return 401
        Dim sName = Store.Properties().Select(Function(x) x.Name).FirstOrDefault(Function(n) n.ToLower() = p(0).ToLower())
        If sName = "EmpPicture" Then
            Dim s = Store(sName)(p(2))
            If s Is Nothing Then Return 404
            Return Convert.FromBase64String(CStr(s))
        ElseIf sName = "EmpPersonUDF" AndAlso p.Length > 1 Then
            If CInt(p(1)) >= Store(sName).Count() Then Return 404
            Return Data(Store(sName)(CInt(p(1))))
        ElseIf sName Is Nothing Then
            Return 404
        End If
        Dim lst As IEnumerable(Of JToken) = If(p.Length > 1, Store(sName)(p(1)), Store(sName))
        If lst Is Nothing Then Return Data(New JArray)
        If q("templateName") IsNot Nothing Then lst = lst.Where(Function(o) CStr(o("templateName")) = q("templateName"))
        If q("filterBy") IsNot Nothing Then
            Dim f = q("filterBy").Split("|"c)
            lst = lst.Where(Function(o) String.CompareOrdinal(Field(o, f(0)), f(1)) >= 0)
        End If
        If q("sortBy") IsNot Nothing Then
            Dim s = q("sortBy").Split("|"c)
            lst = If(s(1).ToUpper() = "DESC", lst.OrderByDescending(Function(o) Field(o, s(0))), lst.OrderBy(Function(o) Field(o, s(0))))
        End If
        Dim iTotal = lst.Count()
        If q("pageId") IsNot Nothing Then lst = lst.Skip((CInt(q("pageId")) - 1) * CInt(q("pageSize"))).Take(CInt(q("pageSize")))
        Return Data(New JArray(lst.ToList()), iTotal)
    End Function

    ' MaxxessStandIn.exe <port> <events port> seed.json: serves until Enter.
    Public Shared Sub Main(args As String())
        Dim host As New cMaxxessStandIn(JObject.Parse(IO.File.ReadAllText(args(2))))
        host.Start(CInt(args(0)), CInt(args(1)))
        Console.WriteLine("Maxxess stand-in on http://localhost:" & args(0) & "/API/api, events on port " & args(1) & " ; Enter stops it")
        Console.ReadLine()
        host.Stop()
    End Sub
End Class
