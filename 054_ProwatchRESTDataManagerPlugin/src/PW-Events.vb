Imports System.Threading
Imports Honeywell.ProWatch.Audit.DataModels
Imports Honeywell.ProWatch.DataService
Imports Microsoft.AspNetCore.SignalR.Client
Imports HoneywellAccess.ProWatch.PWDataModel.DataContracts
Imports Microsoft.AspNet.SignalR.Client
Imports Microsoft.Extensions.Logging
Imports Newtonsoft.Json.Linq
Imports Ralvaria.Utilities
Public Class ProwatchDataChangeSubscription
    Dim signalRDataChangeHubConn As Microsoft.AspNetCore.SignalR.Client.HubConnection = Nothing
    Private m_sSignalRDataChangeUserName As String = ""
    Public Event OnAuditLogDataChange(o As List(Of AuditLog))
    Private RaiseLoggedEvent As RaiseLoggedEventDelegate = Nothing
    Public Delegate Sub RaiseLoggedEventDelegate(sVal As String, lvl As Logging.LOG_TYPE)
    Private m_tReconnectSignalREvents As Thread = Nothing
    Public Sub New(sURL As String, sSignalRDataChangeUserName As String, loggedEventHandler As RaiseLoggedEventDelegate, bTrace As Boolean)
        RaiseLoggedEvent = loggedEventHandler
        m_sSignalRDataChangeUserName = sSignalRDataChangeUserName
        ' With automatic reconnect the client retries dropped connections on its own and raises
        ' Reconnected only after a retry succeeds.
        Dim hubConnBuilder = New HubConnectionBuilder().WithUrl(sURL).WithAutomaticReconnect()
        If (bTrace) Then
            hubConnBuilder.ConfigureLogging(Sub(logging) logging.SetMinimumLevel(Microsoft.Extensions.Logging.LogLevel.Trace).AddConsole().AddEventLog())
        End If
        signalRDataChangeHubConn = hubConnBuilder.Build()
        ' A reconnected ASP.NET Core SignalR connection gets a new connection ID, so the
        ' server-side subscription has to be requested again for notifications to keep arriving.
        AddHandler signalRDataChangeHubConn.Reconnected, AddressOf ResubscribeOnReconnected
    End Sub
    Public Function Subscribe() As Boolean
        Subscribe = False
        Try
            ' The start blocks the caller until the connection is up or has failed;
            ' ConfigureAwait(False) keeps the blocking wait from depending on a captured
            ' synchronization context.
            signalRDataChangeHubConn.StartAsync().ConfigureAwait(False).GetAwaiter().GetResult()
            ' The handler is registered before the Subscribe request is sent, so no audit-log
            ' batch pushed in response to that request can arrive without a handler.
            signalRDataChangeHubConn.On(Of List(Of AuditLog))("OnAuditLogDataChange", AddressOf AuditLogDataChangedHandler)
            ' The filter names only the "AuditLog" entity, which matches the single
            ' "OnAuditLogDataChange" handler registered above.
            Dim subscriptionFilter = New DataServiceSubscriptionFilter(m_sSignalRDataChangeUserName, New String() {"AuditLog"})
            signalRDataChangeHubConn.InvokeAsync("Subscribe", subscriptionFilter).ConfigureAwait(False).GetAwaiter().GetResult()
            ' True is returned only if both the start and the Subscribe invocation complete; any
            ' exception from either is logged with GetExceptionText(ex, 25) and gives False.
            Subscribe = True
        Catch ex As Exception
            RaiseLoggedEvent("Error Subscribing Data Changes: " & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
            Subscribe = False
        End Try
    End Function
    ''' <summary>
    ''' Stop failures are swallowed. The field is cleared only when stopping succeeds, so a later
    ''' call can try again.
    ''' </summary>
    Public Sub Close()
        If (Not IsNothing(signalRDataChangeHubConn)) Then
            Try
                signalRDataChangeHubConn.StopAsync().ConfigureAwait(False).GetAwaiter().GetResult()
                signalRDataChangeHubConn.DisposeAsync()
                signalRDataChangeHubConn = Nothing
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' This runs on a SignalR client thread, so subscribers to OnAuditLogDataChange run on that
    ''' thread too.
    ''' </summary>
    Private Sub AuditLogDataChangedHandler(al As List(Of AuditLog))
        RaiseEvent OnAuditLogDataChange(al)
    End Sub
    ''' <summary>
    ''' Returning the invocation task lets the client observe when the re-subscription completes or
    ''' fails.
    ''' </summary>
    Private Function ResubscribeOnReconnected(connectionId As String) As Task
        Return signalRDataChangeHubConn.InvokeAsync("Subscribe", New DataServiceSubscriptionFilter(m_sSignalRDataChangeUserName, New String() {"AuditLog"}))
    End Function

    Private Sub RetrySignalRDataConnection()
        RaiseLoggedEvent("Retrying SignalR Data Changes Connection", Logging.LOG_TYPE.INFORMATION)
        Close()
        Thread.Sleep(2000)
        Subscribe()
    End Sub
End Class

Public Class ProwatchEventSubscription
    Private signalREventHubConn As Microsoft.AspNet.SignalR.Client.HubConnection = Nothing
    Private EventSrvProxy As Microsoft.AspNet.SignalR.Client.IHubProxy = Nothing
    ''' <summary>
    ''' User, workstation, URL and trace flag are kept so the connection and proxy can be rebuilt
    ''' identically after a retry.
    ''' </summary>
    Dim m_sSignalREventsUser As String
    Dim m_sSignalREventsWorkstation As String
    Private m_sEventsURL As String
    Private m_bEventsTrace As Boolean
    Public Event OnProwatchEvent(p As PwEvent)
    Private RaiseLoggedEvent As RaiseLoggedEventDelegate = Nothing
    Private m_tReconnectSignalREvents As Thread = Nothing
    Public Delegate Sub RaiseLoggedEventDelegate(sVal As String, lvl As Logging.LOG_TYPE)
    Public Sub New(sURL As String, sSignalREventsUser As String, sSignalREventsWorkstation As String, loggedEventHandler As RaiseLoggedEventDelegate, bTrace As Boolean)
        RaiseLoggedEvent = loggedEventHandler
        m_sSignalREventsUser = sSignalREventsUser
        m_sSignalREventsWorkstation = sSignalREventsWorkstation
        m_sEventsURL = sURL
        m_bEventsTrace = bTrace
        signalREventHubConn = New Microsoft.AspNet.SignalR.Client.HubConnection(sURL)
        If (bTrace = True) Then
            signalREventHubConn.TraceLevel = Microsoft.AspNet.SignalR.Client.TraceLevels.All
            signalREventHubConn.TraceWriter = System.Console.Out
        End If
    End Sub
    Public Sub Subscribe()
        StartSignalREventSubscription()
    End Sub
    Public Sub Close()
        CloseSignalREventsConn()
    End Sub

    Private Sub StartSignalREventSubscription()
        Try
            ' Close and retries set the connection to Nothing, so a new one is built here from the
            ' stored URL and trace setting.
            If IsNothing(signalREventHubConn) Then
                signalREventHubConn = New Microsoft.AspNet.SignalR.Client.HubConnection(m_sEventsURL)
                If (m_bEventsTrace = True) Then
                    signalREventHubConn.TraceLevel = Microsoft.AspNet.SignalR.Client.TraceLevels.All
                    signalREventHubConn.TraceWriter = System.Console.Out
                End If
            End If
            ' The handler is removed again whenever the connection is stopped, so repeated
            ' restarts do not stack duplicate Error handlers.
            AddHandler signalREventHubConn.Error, AddressOf SignalREventsConnectionErrorHandler
            ' Classic SignalR needs hub proxies and their handlers to be created before Start is
            ' called.
            EventSrvProxy = signalREventHubConn.CreateHubProxy("PWEventService")
            If (Not String.IsNullOrEmpty(m_sSignalREventsUser)) Then
                ' Proxy state values travel with every hub invocation, which is how the server
                ' learns the user and workstation for "subscribe".
                EventSrvProxy.Item("userName") = CType(m_sSignalREventsUser, JToken)
            End If
            If (Not String.IsNullOrEmpty(m_sSignalREventsWorkstation)) Then
                EventSrvProxy.Item("wrkstName") = CType(m_sSignalREventsWorkstation, JToken)
            End If
            EventSrvProxy.On(Of PwEvent)("onProwatchEvent", AddressOf ProwatchEventHandler)
            RaiseLoggedEvent("SignalR Events Connection Created and Attempting to Connect to Server", Logging.LOG_TYPE.INFORMATION)
            ' Wait blocks until the continuation has finished, including the server "subscribe"
            ' call. Exceptions thrown inside it surface here as an AggregateException and are
            ' logged below.
            signalREventHubConn.Start.ContinueWith(AddressOf OnSignalREventsConnectionStart).Wait()
        Catch ex As Exception
            RaiseLoggedEvent("Error Starting up SignalR:" & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
        End Try
    End Sub
    Private Sub StopSignalREventsSubscription()
        If Not IsNothing(signalREventHubConn) Then
            RemoveHandler signalREventHubConn.Error, AddressOf SignalREventsConnectionErrorHandler
        End If
        Try
            If Not IsNothing(EventSrvProxy) Then
                RaiseLoggedEvent("SignalR Event Subscription Stopped", Logging.LOG_TYPE.INFORMATION)
                ' The "unsubscribe" call is not awaited, so the connection may be stopped before
                ' it reaches the server.
                EventSrvProxy.Invoke("unsubscribe")
                EventSrvProxy = Nothing
            End If
        Catch ex As Exception

        End Try
        CloseSignalREventsConn()
    End Sub

    Private Sub CloseSignalREventsConn()
        Try
            If (Not IsNothing(signalREventHubConn)) Then
                RemoveHandler signalREventHubConn.Error, AddressOf SignalREventsConnectionErrorHandler
                ' Stop waits at most two seconds for a graceful shutdown before the connection is
                ' disposed.
                signalREventHubConn.Stop(TimeSpan.FromSeconds(2))
                signalREventHubConn.Dispose()
                signalREventHubConn = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ProwatchEventHandler(pw As PwEvent)
        RaiseEvent OnProwatchEvent(pw)
    End Sub
    ''' <summary>
    ''' This runs as the continuation of Start. A faulted start leads straight into a full retry,
    ''' which starts again from inside this continuation.
    ''' </summary>
    Protected Sub OnSignalREventsConnectionStart(task As Task)
        If Not (task.IsFaulted) Then
            If Not IsNothing(EventSrvProxy) Then
                EventSrvProxy.Invoke("subscribe").Wait()
                RaiseLoggedEvent("SignalR Event Subscription Started", Logging.LOG_TYPE.INFORMATION)
            End If
        Else
            If (Not IsNothing(task.Exception)) Then
                RaiseLoggedEvent("Error in OnConnectionStart:" & GetExceptionText(task.Exception, 25), Logging.LOG_TYPE.ERROR)
            End If
            RetrySignalREventConnection()
        End If
    End Sub
    'General Connection Error Handling
    Private Sub SignalREventsConnectionErrorHandler(ex As Exception)
        'SignalR Exception occurred
        RaiseLoggedEvent("Error On Event Connection: " & modGeneral.GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
        'Try to restart subscription to PW Service events
        Try
            RetrySignalREventConnection()
        Catch ex1 As Exception
            RaiseLoggedEvent("Error Restarting Event Connection: " & modGeneral.GetExceptionText(ex1, 25), Logging.LOG_TYPE.ERROR)
        End Try
    End Sub
    ''' <summary>
    ''' A retry always fully tears down and rebuilds the connection and proxy rather than restarting
    ''' the old connection, with a two-second pause in between.
    ''' </summary>
    Private Sub RetrySignalREventConnection()
        RaiseLoggedEvent("Retrying SignalR Events Connection", Logging.LOG_TYPE.INFORMATION)
        ' The stop removes the Error handler first, so shutting down the faulted connection does
        ' not set off another retry.
        StopSignalREventsSubscription()
        Thread.Sleep(2000)
        StartSignalREventSubscription()
    End Sub

End Class
