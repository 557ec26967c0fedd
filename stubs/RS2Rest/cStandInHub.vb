' Stands in for the SignalR 2 hub side of the outside REST hosts (022 RS2 "MessageHub", 056 Spica "NotificationHub",
' 004 CCURE "TypeNotificationHub", 052 OnGuard's event bridge, 054 Pro-Watch "PWEventService", 055 SiPass "MessageHub"):
' the served ASP.NET SignalR 2 server (Microsoft.AspNet.SignalR.Core on OWIN's HttpListener) at an HttpListener prefix
' ending in /signalr/, on its own loopback port behind an HTTPS front (which hands it the requests under /signalr) or
' beside a plain-HTTP stand-in on that one's port. Each serves only the hubs of its own stand-in's assembly.
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs
Imports Microsoft.AspNet.SignalR.Infrastructure
Imports Owin

Public Class cStandInHub
    Private m_resolver As DefaultDependencyResolver
    Private m_app As IDisposable
    Private m_iOpen As Integer ' requests in progress
    ' How many clients are in each group (joined through Join/Leave by the hubs of this process).
    Private Shared ReadOnly s_dicMembers As New Concurrent.ConcurrentDictionary(Of String, Integer)

    Public Shared Function Join(hub As Hub, sGroup As String) As Task
        Return hub.Groups.Add(hub.Context.ConnectionId, sGroup).ContinueWith(Sub(t) s_dicMembers.AddOrUpdate(sGroup, 1, Function(k, n) n + 1))
    End Function

    ' Answered at once: a client that stops right after asking (as 055 does) has aborted its connection before the
    ' removal is acknowledged, and the request would stay open until Stop gives up on it.
    Public Shared Function Leave(hub As Hub, sGroup As String) As Task
        s_dicMembers.AddOrUpdate(sGroup, 0, Function(k, n) Math.Max(n - 1, 0))
        hub.Groups.Remove(hub.Context.ConnectionId, sGroup)
        Return Task.FromResult(0)
    End Function

    Private Class cOwnAssembly
        Implements IAssemblyLocator
        Public Function GetAssemblies() As IList(Of Reflection.Assembly) Implements IAssemblyLocator.GetAssemblies
            Return {GetType(cStandInHub).Assembly}
        End Function
    End Class

    ' A new server has no clients yet: counts left by an earlier one in this process are dropped.
    Public Sub Start(sUrl As String)
        s_dicMembers.Clear()
        m_resolver = New DefaultDependencyResolver()
        m_resolver.Register(GetType(IAssemblyLocator), Function() New cOwnAssembly)
        m_app = Microsoft.Owin.Hosting.WebApp.Start(sUrl, Sub(app As IAppBuilder)
                                                               AppBuilderUseExtensions.Use(app, AddressOf Counted)
                                                               app.RunSignalR(New HubConfiguration With {.Resolver = m_resolver})
                                                           End Sub)
    End Sub

    ' Counts the requests in progress, so Stop can wait for them.
    Private Async Function Counted(ctx As Microsoft.Owin.IOwinContext, nxt As Func(Of Task)) As Task
        Threading.Interlocked.Increment(m_iOpen)
        Try
            Await nxt()
        Finally
            Threading.Interlocked.Decrement(m_iOpen)
        End Try
    End Function

    ' Calls sMethod(args) on the clients of hub THub that joined group sGroup (waiting up to 30 s for one to join).
    Public Sub Push(Of THub As IHub)(sGroup As String, sMethod As String, ParamArray args As Object())
        Dim sw = Stopwatch.StartNew()
        While s_dicMembers.GetOrAdd(sGroup, 0) = 0 AndAlso sw.ElapsedMilliseconds < 30000
            Threading.Thread.Sleep(50)
        End While
        Dim ctx = m_resolver.Resolve(Of IConnectionManager)().GetHubContext(Of THub)()
        CType(ctx.Clients.Group(sGroup), IClientProxy).Invoke(sMethod, args).Wait()
    End Sub

    ' Waits (3 s at most) for the requests in progress to end: the OWIN listener fails the process when one is cut off.
    Public Sub [Stop]()
        Dim sw = Stopwatch.StartNew()
        While m_iOpen > 0 AndAlso sw.ElapsedMilliseconds < 3000
            Threading.Thread.Sleep(50)
        End While
        If m_app IsNot Nothing Then m_app.Dispose()
        m_app = Nothing
    End Sub
End Class

' A hub whose clients call subscribe/unsubscribe for what is pushed to the group "subscribers".
Public MustInherit Class cSubscribersHub
    Inherits Hub

    Public Function Subscribe() As Task
        Return cStandInHub.Join(Me, "subscribers")
    End Function

    Public Function Unsubscribe() As Task
        Return cStandInHub.Leave(Me, "subscribers")
    End Function
End Class
