' Stand-in for the Jaldelix XMP REST server and its CMM door panels that 002_TelveVia calls, both on one loopback
' port: /XMPRest/... (PlainLogin and RefreshToken hand out bearer tokens; Pers, AW146, BIO/Bio10 pages; */DatabaseSize;
' Pers/ObsoleteReasons; Graphics/MobilePicture/FileList and Graphics/ByFilename/{f}; Alarm/Texts/{lang};
' Logbook/Access/List) and the panel's POST /{door} (Command GetTotals/GetProfiles/GetBadges, or a badge activity,
' which it keeps in "Activities"). Store: {"username","password","Pers":[],"ObsoleteReasons":[],"AW146":[],"Bio10":[],
' "Pictures":[{Name,TimeStamp,Image}],"AlarmTexts":{lang:[]},"Prof2":[],"Badges":[],"Logbook":[{Record,...}],"Activities":[]}; an
' optional "Fail" (the start of an XMP route, e.g. "Pers/All/page/2") makes those requests fail with 500.
Imports System.Net
Imports Newtonsoft.Json.Linq

Public Class cJaldelixStandIn
    Inherits cStandInHttpListener
    Private m_sToken As String = "", m_sRefresh As String = ""

    Public Sub New(store As JObject)
        MyBase.New(store, True)
        m_sHosts = {"localhost", "127.0.0.1"}
    End Sub

    Protected Overrides Function Answer(req As HttpListenerRequest, resp As HttpListenerResponse, sBody As String, ByRef iStatus As Integer) As Object
        Dim res As JToken = Nothing, path = req.Url.AbsolutePath.Trim("/"c).Split("/"c)
        If path(0) = "XMPRest" Then
            iStatus = Xmp(req, path.Skip(1).ToArray(), sBody, res)
        Else
            iStatus = Panel(path(0), JObject.Parse(sBody), res)
        End If
        Return res
    End Function

    Private Function Tokens() As JObject
        m_sToken = Guid.NewGuid().ToString("N")
        m_sRefresh = Guid.NewGuid().ToString("N")
        Return New JObject From {{"AccessToken", m_sToken}, {"Expiration", Date.UtcNow.AddHours(1)}, {"RefreshToken", m_sRefresh}}
    End Function

    ' Items of a list, page n (from 1) of the given size; the whole list without paging.
    Private Function Page(arr As JArray, p As String()) As JArray
        Dim i = Array.IndexOf(p, "page")
        If i < 0 Then Return arr
        Dim iSize = CInt(p(i + 3))
        Return New JArray(arr.Skip((CInt(p(i + 1)) - 1) * iSize).Take(iSize))
    End Function

    Private Function Xmp(req As HttpListenerRequest, p As String(), sBody As String, ByRef res As JToken) As Integer
        Dim sRoute = String.Join("/", p)
        If sRoute = "APIInfo/VersionInfo" Then
            res = New JObject From {{"Version", "stand-in"}}
            Return 200
        ElseIf sRoute = "Authorization/PlainLogin" Then
            Dim o = JObject.Parse(sBody)
            If CStr(o("username")) <> CStr(Store("username")) OrElse CStr(o("password")) <> CStr(Store("password")) Then Return 400
            res = Tokens()
            Return 200
        ElseIf sRoute = "XMPRestAuthorization/RefreshToken" Then
            If m_sRefresh = "" OrElse CStr(JObject.Parse(sBody)("RefreshToken")) <> m_sRefresh Then Return 401
            res = Tokens()
            Return 200
        End If
        If m_sToken = "" OrElse req.Headers("Authorization") <> "Bearer " & m_sToken Then Return 401
        If Store("Fail") IsNot Nothing AndAlso sRoute.StartsWith(CStr(Store("Fail"))) Then Return 500
        If p.Length = 2 AndAlso p(1) = "DatabaseSize" Then
            res = New JObject From {{"Used", CType(Store(p(0)), JArray).Count}}
        ElseIf sRoute = "Pers/ObsoleteReasons" Then
            res = New JObject From {{"ObsoleteReasons", Store("ObsoleteReasons")}}
        ElseIf sRoute.StartsWith("Pers/All") OrElse sRoute.StartsWith("AW146/All") Then
            res = Page(Store(p(0)), p)
        ElseIf sRoute.StartsWith("BIO/Bio10/All") Then
            ' One record per person, with empty Templates where none is enrolled.
            res = Page(New JArray(Store("Pers").Select(Function(x) If(Store("Bio10").FirstOrDefault(Function(b) CStr(b("Badge6")) = CStr(x("Badge6"))),
                                                                    New JObject From {{"Badge6", x("Badge6")}, {"Templates", New JArray}}))), p)
        ElseIf sRoute = "Graphics/MobilePicture/FileList" Then
            Dim dtFrom As Date = If(req.QueryString("from") Is Nothing, Date.MinValue, Date.Parse(req.QueryString("from")))
            res = New JArray(Store("Pictures").Where(Function(f) CDate(f("TimeStamp")) > dtFrom).
                             Select(Function(f) New JObject From {{"Name", f("Name")}, {"TimeStamp", f("TimeStamp")}}))
        ElseIf sRoute.StartsWith("Graphics/ByFilename/") Then
            Dim f = Store("Pictures").FirstOrDefault(Function(x) CStr(x("Name")) = p(2))
            If f Is Nothing Then Return 404
            res = New JObject From {{"Name", f("Name")}, {"TimeStamp", f("TimeStamp")}, {"Data", New JObject From {{"Image", f("Image")}}}}
        ElseIf sRoute.StartsWith("Alarm/Texts/") Then
            res = Store("AlarmTexts")(p(2))
            If res Is Nothing Then Return 404
        ElseIf sRoute.StartsWith("Logbook/Access/List") Then
            ' Entries in logbook order, each in its "Record"; record/r/offset/o starts at entry o of record r. Each entry
            ' tells where the next stands (NextRecord, Offset); the last has no NextRecord.
            Dim lst = Store("Logbook").ToList()
            Dim arr As New JArray
            For i = 0 To lst.Count - 1
                Dim r = CInt(lst(i)("Record")), k = lst.Take(i).Count(Function(x) CInt(x("Record")) = r)
                If p.Length > 8 AndAlso (r < CInt(p(4)) OrElse r = CInt(p(4)) AndAlso k < CInt(p(6))) Then Continue For
                If p.Length > 8 AndAlso arr.Count = CInt(p(8)) Then Exit For
                Dim e = CType(lst(i).DeepClone(), JObject), bLast = i + 1 = lst.Count OrElse CInt(lst(i + 1)("Record")) <> r
                e("NextRecord") = If(i + 1 < lst.Count, If(bLast, lst(i + 1)("Record"), r), JValue.CreateNull())
                e("Offset") = If(bLast, 0, k + 1)
                arr.Add(e)
            Next
            res = arr
        Else
            Return 404
        End If
        Return 200
    End Function

    ' A panel door: list commands answer from the store (indexes from 1, inclusive); a badge activity is kept, and a
    ' live one (Mode 1) is granted when the badge holds a profile, else refused with 401 and an ErrorCode.
    Private Function Panel(sDoor As String, o As JObject, ByRef res As JToken) As Integer
        Dim sCmd = CStr(o("Command"))
        If sCmd = "GetTotals" Then
            res = New JObject From {{"TotalBadges", CType(Store("Badges"), JArray).Count}, {"TotalProfiles", CType(Store("Prof2"), JArray).Count}}
        ElseIf sCmd = "GetProfiles" OrElse sCmd = "GetBadges" Then
            Dim sKey = If(sCmd = "GetBadges", "Badges", "Prof2")
            Dim iFrom = CInt(o("IndexFrom"))
            res = New JObject From {{sKey.Replace("Prof2", "Profiles"), New JArray(Store(sKey).Skip(iFrom - 1).Take(CInt(o("IndexTo")) - iFrom + 1))}}
        ElseIf sCmd IsNot Nothing Then
            Return 400
        Else
            o("Door") = sDoor
            CType(Store("Activities"), JArray).Add(o)
            res = New JObject
            If CStr(o("Mode")) = "1" Then
                Dim b = Store("Badges").FirstOrDefault(Function(x) CStr(x("Badge")).Trim() = CStr(o("identifier")).Trim())
                If b Is Nothing OrElse Not b("Profiles").HasValues Then
                    res = New JObject From {{"Display", "Badge not allowed"}, {"ErrorCode", 12}}
                    Return 401
                End If
                res("Display") = "Access granted"
            End If
        End If
        Return 200
    End Function

    ' JaldelixStandIn.exe <port> seed.json: serves until Enter.
    Public Shared Sub Main(args As String())
        Dim host As New cJaldelixStandIn(JObject.Parse(IO.File.ReadAllText(args(1))))
        host.Start(CInt(args(0)))
        Console.WriteLine("Jaldelix stand-in on http://localhost:" & args(0) & "/ ; Enter stops it")
        Console.ReadLine()
        host.Stop()
    End Sub
End Class
