' Stand-in for the Exos access-control server that 010_KabaExosDataManagerPlugin calls over HTTPS (the shared TLS
' front of stubs/DMPVirtualKeypad): POST /ExosAuth/api/v1/login {UserName, Password} answers an identifier, which
' /ExosApi/api/v1.0/ takes as the basic-auth password: languages, persons and accessRights as OData lists
' {value: [...]} ($expand, $filter with gt/lt/eq/ne joined by AND, $orderby, $skip, $top), and
' accessRights/accessRightDetails/{id} {Value: {AccessRightDetail, ChildAccessRights}}. Store: {"username",
' "password", "languages": [], "persons": [{PersonBaseData, PersonImageData, Badge: [], PersonAccessControlData}],
' "accessRights": [{AccessRightId, AccessRightType, DisplayName, ChildIds: []}]}.
Imports System.Web
Imports Newtonsoft.Json.Linq

Public Class cKabaExosStandIn
    Inherits cStandInHttps

    Public ReadOnly Store As JObject
    Private m_sIdentifier As String = ""
    Private Shared ReadOnly s_asNavigation As String() = {"PersonBaseData", "PersonImageData", "Badge", "PersonAccessControlData"}

    Public Sub New(store As JObject)
        Me.Store = store
    End Sub

    Private Shared Function Value(o As JToken, sPath As String) As JToken
        For Each s In sPath.Split("/"c)
            If o Is Nothing OrElse o.Type <> JTokenType.Object Then Return Nothing
            o = o(s)
        Next
        Return o
    End Function

    ' One clause "Path op literal"; dates compare as dates, the rest as text.
    Private Shared Function Matches(o As JToken, sClause As String) As Boolean
        Dim a = sClause.Trim().Trim("("c, ")"c).Split({" "c}, 3)
        Dim v = Value(o, a(0))
        Dim bNull = v Is Nothing OrElse v.Type = JTokenType.Null
        If a(2) = "null" Then Return If(a(1) = "ne", Not bNull, bNull)
        If bNull Then Return False
        Dim sLit = a(2).Trim("'"c), iCmp As Integer
        Dim dt1, dt2 As Date
        If Date.TryParse(CStr(v), dt1) AndAlso Date.TryParse(sLit, dt2) Then iCmp = dt1.CompareTo(dt2) Else iCmp = String.Compare(CStr(v), sLit)
        ' An operator other than gt, lt or eq falls to Case Else and tests inequality, so OData's
        ' ge and le mean "not equal" here rather than greater-or-equal and less-or-equal.
        Select Case a(1)
            Case "gt" : Return iCmp > 0
            Case "lt" : Return iCmp < 0
            Case "eq" : Return iCmp = 0
            Case Else : Return iCmp <> 0
        End Select
    End Function

    Private Function List(sName As String, q As Specialized.NameValueCollection) As JObject
        Dim lst As IEnumerable(Of JToken) = Store(sName)
        If q("$filter") IsNot Nothing Then
            Dim asClauses = Text.RegularExpressions.Regex.Split(q("$filter"), " AND ", Text.RegularExpressions.RegexOptions.IgnoreCase)
            lst = lst.Where(Function(o) asClauses.All(Function(c) Matches(o, c)))
        End If
        If q("$orderby") IsNot Nothing Then
            Dim sPath = q("$orderby").Split(" "c)(0)
            ' Keys compare as text, so a numeric key orders "10" before "9", unlike OData, which
            ' orders by the property's own type; " desc" then reverses the whole sorted sequence.
            lst = lst.OrderBy(Function(o) CStr(Value(o, sPath)))
            If q("$orderby").EndsWith(" desc") Then lst = lst.Reverse()
        End If
        lst = lst.Skip(CInt(If(q("$skip"), "0"))).Take(CInt(If(q("$top"), "100000")))
        Dim sExpand = If(q("$expand"), "*")
        Dim arr As New JArray
        For Each o As JObject In lst
            Dim c = CType(o.DeepClone(), JObject)
            For Each sNav In s_asNavigation
                If sExpand <> "*" AndAlso Not sExpand.Split(","c).Contains(sNav) Then c.Remove(sNav)
            Next
            arr.Add(c)
        Next
        Return New JObject From {{"value", arr}}
    End Function

    Protected Overrides Function Answer(req As cRequest) As cReply
        SyncLock Store
            If req.sPath = "/ExosAuth/api/v1/login" AndAlso req.sMethod = "POST" Then
                Dim o = JObject.Parse(req.sBody)
                If CStr(o("UserName")) <> CStr(Store("username")) OrElse CStr(o("Password")) <> CStr(Store("password")) Then Return New cReply(401)
                m_sIdentifier = Guid.NewGuid().ToString("N")
                Return New cReply(200, m_sIdentifier) With {.sType = "text/plain"}
            End If
            Const BASE As String = "/ExosApi/api/v1.0/"
            If Not req.sPath.StartsWith(BASE) Then Return New cReply(404)
            Dim sAuth = CStr(req.htHeaders("Authorization"))
            If m_sIdentifier = "" OrElse sAuth Is Nothing OrElse
               Text.Encoding.UTF8.GetString(Convert.FromBase64String(sAuth.Substring(6))).Split(":"c).Last() <> m_sIdentifier Then Return New cReply(401)
            Dim q = HttpUtility.ParseQueryString(req.sQuery)
            Dim sRoute = req.sPath.Substring(BASE.Length).TrimEnd("/"c)
            If sRoute.StartsWith("accessRights/accessRightDetails/") Then
                Dim r = Store("accessRights").FirstOrDefault(Function(x) CStr(x("AccessRightId")) = sRoute.Split("/"c).Last())
                If r Is Nothing Then Return New cReply(404)
                Dim children = New JArray(Store("accessRights").Where(Function(x) r("ChildIds").Any(Function(i) CStr(i) = CStr(x("AccessRightId")))))
                Return Json(New JObject From {{"Value", New JObject From {{"AccessRightDetail", r}, {"ChildAccessRights", children}}}})
            ElseIf Store(sRoute) IsNot Nothing Then
                Return Json(List(sRoute, q))
            End If
            Return New cReply(404)
        End SyncLock
    End Function

    ' KabaExosStandIn.exe <port> seed.json: serves HTTPS on 127.0.0.1 until Enter.
    Public Shared Sub Main(args As String())
        Dim host As New cKabaExosStandIn(JObject.Parse(IO.File.ReadAllText(args(1))))
        host.Start(CInt(args(0)))
        Console.WriteLine("Exos stand-in on https://localhost:" & args(0) & "/ ; Enter stops it")
        Console.ReadLine()
        host.Stop()
    End Sub
End Class
