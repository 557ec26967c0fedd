' Stands in for the access-control server's REST API under /pwapi/ (basic authentication): version, areas and their
' occupants, companies, badge types, clearance codes, logical devices, time zones, badge fields, badges with cards
' (paged, or those whose LastModified lies between two times), badge photos (one by one, and paged as "blobs"), and reader events posted to events/reader. It answers from the JSON store it is seeded with
' (a seed file: an object holding those lists, "photos" by badge ID, optional "login"/"password") and keeps the
' events it is given in the store's "events" list. Its live events (PWEventService, cPWEventsHub) are served on the same
' port under /pwevents/signalr; its data changes (cPWDataService, /PWDataService) on a port of their own: a badge given
' to ChangeBadge replaces the one with its BadgeID (or is added) and goes to the subscribers as a change of BADGE.
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

Public Class cProwatchRESTHost
    Inherits cStandInHttpListener

    Public ReadOnly LiveEvents As New cPWEventsHub
    Public ReadOnly DataChanges As New cPWDataService

    Public Sub New(oSeed As JObject)
        MyBase.New(oSeed)
        If Store("events") Is Nothing Then Store("events") = New JArray
    End Sub

    ' iDataChangePort: the data-change service's port (0: not served).
    Public Overloads Sub Start(iPort As Integer, Optional iDataChangePort As Integer = 0)
        MyBase.Start(iPort)
        LiveEvents.Start("http://localhost:" & iPort & "/")
        If iDataChangePort <> 0 Then DataChanges.Start(iDataChangePort)
    End Sub

    Public Overrides Sub [Stop]()
        MyBase.Stop()
        LiveEvents.Stop()
        DataChanges.Stop()
    End Sub

    Public Sub ChangeBadge(jBadge As JObject)
        SyncLock Store
            Dim lst = List("badges")
            lst.Where(Function(x) CStr(x("BadgeID")) = CStr(jBadge("BadgeID"))).ToList().ForEach(Sub(x) x.Remove())
            lst.Add(jBadge)
        End SyncLock
        DataChanges.Changed("BADGE", CStr(jBadge("BadgeID")))
    End Sub

    Private Function List(sName As String) As JArray
        Dim p = Store.Properties().FirstOrDefault(Function(x) String.Equals(x.Name, sName, StringComparison.OrdinalIgnoreCase))
        Return If(p Is Nothing, New JArray, CType(p.Value, JArray))
    End Function

    Protected Overrides Function Answer(req As HttpListenerRequest, resp As HttpListenerResponse, sBody As String, ByRef iStatus As Integer) As Object
        Try
            Dim sAuth = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(CStr(Store("login")) & ":" & CStr(Store("password"))))
            Dim a = req.Url.AbsolutePath.Trim("/"c).Split("/"c).Select(Function(s) Uri.UnescapeDataString(s).Trim().ToLowerInvariant()).ToArray()
            If Store("login") IsNot Nothing AndAlso req.Headers("Authorization") <> sAuth Then Return 401
            If a.Length < 2 OrElse a(0) <> "pwapi" Then Return 404
            If req.HttpMethod = "POST" AndAlso String.Join("/", a.Skip(1)) = "events/reader" Then
                Dim t = JToken.Parse(sBody)
                If t.Type = JTokenType.String Then t = JToken.Parse(CStr(t))
                List("events").Add(t)
                Return New JObject
            End If
            Return Lookup(a.Skip(1).ToArray())?.ToString(Newtonsoft.Json.Formatting.None)
        Catch ex As Exception
            Return 500
        End Try
    End Function

    ' a: the path below /pwapi/, lower case.
    Private Function Lookup(a As String()) As JToken
        Select Case a(0)
            Case "version"
                Return Store("version")
            Case "areas"
                If a.Length = 3 AndAlso a(2) = "occupants" Then
                    Dim area = List("areas").FirstOrDefault(Function(x) CStr(x("AreaID")).ToLowerInvariant() = a(1))
                    Return If(area Is Nothing, Nothing, If(area("Occupants"), New JArray))
                End If
                Return List("areas")
            Case "hwclass"
                Return New JArray(List("logdevs").Where(Function(x) CStr(x("HwClass")) = a(1)))
            Case "badges"
                If a.Length = 5 AndAlso a(2) = "paging" Then
                    Dim iSize = CInt(a(3)), iPage = CInt(a(4))
                    Return New JArray(List(If(a(1) = "blobs", "blobs", "badges")).Skip((iPage - 1) * iSize).Take(iSize))
                ElseIf a.Length = 4 AndAlso a(1) = "modified" Then
                    Dim dtFrom = Date.Parse(a(2).ToUpperInvariant()), dtTo = Date.Parse(a(3).ToUpperInvariant())
                    Return New JArray(List("badges").Where(Function(x) x("LastModified") IsNot Nothing AndAlso x.Value(Of Date)("LastModified") >= dtFrom AndAlso x.Value(Of Date)("LastModified") <= dtTo))
                ElseIf a.Length = 3 AndAlso a(2) = "photo" Then
                    Dim p = CType(Store("photos"), JObject)?.Properties().FirstOrDefault(Function(x) x.Name.ToLowerInvariant() = a(1))
                    Return If(p Is Nothing, Nothing, p.Value)
                ElseIf a.Length = 3 AndAlso (a(2) = "true" OrElse a(2) = "false") Then ' badges/<BadgeID>/<with cards>
                    Return New JArray(List("badges").Where(Function(x) CStr(x("BadgeID")).ToLowerInvariant() = a(1)))
                End If
                Return List("badges")
            Case Else
                Dim p = Store.Properties().FirstOrDefault(Function(x) x.Name.ToLowerInvariant() = a(0))
                Return If(p Is Nothing, Nothing, p.Value)
        End Select
    End Function
End Class

Public Module modMain
    Public Sub Main(args As String())
        Dim host As New cProwatchRESTHost(JObject.Parse(IO.File.ReadAllText(args(1))))
        host.Start(CInt(args(0)), If(args.Length > 2, CInt(args(2)), 0))
        Console.WriteLine("Listening on http://localhost:" & args(0) & "/pwapi/ - Enter to stop")
        Console.ReadLine()
        host.Stop()
    End Sub
End Module
