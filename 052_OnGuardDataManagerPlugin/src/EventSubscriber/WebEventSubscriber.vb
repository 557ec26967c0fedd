' Keeps a SignalR connection to a hub named "Outbound" at a given URI, sends a session token, an
' application id and a subscription to it, and passes on what the hub pushes back.
' GetWebEventBridgeProxy builds the connection on first use, registers the client callbacks and
' blocks until Start finishes. StartReceiving, StopReceiving and getHeartbeatStatus all go through
' it, so whichever runs first opens the connection. Hub callbacks go either to the injected
' IBusinessEventSubscriberHandler or out through this class's events. Failures surface through
' WebEventError or the handler's OnExceptionRaised.
Imports Microsoft.AspNet.SignalR.Client
Imports System.Threading.Tasks

Namespace EventSubscriber
    Class WebEventSubscriber

        ''' <summary>
        ''' Sent as an argument of ModifySubscription and ConnectionHeartbeat, so its public fields
        ''' are what the hub receives.
        ''' </summary>
        Class ConnectionInfo
            Public SessionToken As String
            Public ApplicationId As String
        End Class

        Private webEventBridgeUri As String
        ''' <summary>
        ''' Must match the hub name on the server, or CreateHubProxy points at nothing.
        ''' </summary>
        Private Const HubName As String = "Outbound"

        ''' <summary>
        ''' Stays Nothing until the first proxy request; GetConnectionState reports Disconnected for
        ''' that case.
        ''' </summary>
        Private connection As HubConnection
        Private subscription As EventSubscription
        ''' <summary>
        ''' A Nothing value tells GetWebEventBridgeProxy to build a new connection; StartReceiving
        ''' clears it on failure so the next call reconnects.
        ''' </summary>
        Private webEventBridgeProxy As IHubProxy
        Private businessEventSubscriberHandler As IBusinessEventSubscriberHandler
        Private openAccessConnectionInfo As ConnectionInfo
        ''' <summary>
        ''' Any value other than None turns on full tracing to the console, not just the chosen
        ''' level.
        ''' </summary>
        Private traceLevel As TraceLevels = TraceLevels.None

        Public Event OnBusinessEventReceivedEvent(eventProperties As IDictionary(Of String, Object))
        Public Event OnConnectionLost()
        Public Event WebEventError(sErr As String, iLogLevel As Integer)

        ''' <summary>
        ''' Only stores values; no network traffic happens until a method needs the proxy.
        ''' </summary>
        Public Sub New(webEventBridgeUri As String, openAccessSessionToken As String, openAccessApplicationId As String, subscription As EventSubscription, businessEventSubscriberHandler As IBusinessEventSubscriberHandler, Optional traceLevel As TraceLevels = TraceLevels.None)
            Me.webEventBridgeUri = webEventBridgeUri
            Me.openAccessConnectionInfo = New ConnectionInfo With {
                    .SessionToken = openAccessSessionToken,
                    .ApplicationId = openAccessApplicationId
                }
            Me.subscription = subscription
            Me.businessEventSubscriberHandler = businessEventSubscriberHandler
            Me.traceLevel = traceLevel
        End Sub

        Public Function StartReceiving() As Boolean

            Dim bResult As Boolean

            Try
                ' The invocation is not awaited: True means the request went out, and the hub's
                ' reply is handled later in OnModifySubscription.
                Me.GetWebEventBridgeProxy().Invoke(Of EventSubscription)("ModifySubscription", openAccessConnectionInfo, subscription).ContinueWith(AddressOf OnModifySubscription)
                bResult = True

            Catch ex As Exception
                RaiseEvent WebEventError("Error StartReceiving OpenAccess Watcher. Please Check Web Event Services", 1)
                ' Dropping the proxy and disposing the connection forces a fresh connection on the
                ' next call.
                Me.webEventBridgeProxy = Nothing
                If Me.connection IsNot Nothing Then
                    Me.connection.Dispose()
                End If
                bResult = False
            End Try

            Return bResult

        End Function


        Public Sub StopReceiving()
            Try
                ' Unlike the other calls, StopSubscription carries no connection info; its outcome
                ' is checked in OnStopSubscription.
                Me.GetWebEventBridgeProxy().Invoke("StopSubscription").ContinueWith(AddressOf OnStopSubscription)
            Catch ex As Exception
                RaiseEvent WebEventError("Error StopReceiving OpenAccess Watcher: " & ex.ToString, 8)
            End Try
        End Sub

        ''' <summary>
        ''' Blocks the caller until the heartbeat finishes. No As clause is given, so the Boolean
        ''' comes back boxed as Object.
        ''' </summary>
        Public Function getHeartbeatStatus(ByRef bIsSessionTokenExpired As Boolean)
            Try
                Dim task As Task = Me.GetWebEventBridgeProxy().Invoke("ConnectionHeartbeat", openAccessConnectionInfo, subscription)
                ' Wait rethrows a faulted invocation as AggregateException, which falls to the
                ' general Catch where the hub error is inspected.
                task.Wait()

                Return Not task.IsFaulted
            Catch ex As OpenAccessException
                ' Leaves bIsSessionTokenExpired at whatever value the caller passed in.
                Return False
            Catch ex As Exception
                ' The flag is only assigned on this path, so callers should initialise it before
                ' the call.
                bIsSessionTokenExpired = IsSessionTokenExpiredException(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Looks at the exception and one level down, since Wait wraps the HubException in an
        ''' AggregateException; deeper nesting is not found. The match is a substring test on the
        ''' ErrorData text.
        ''' </summary>
        Private Function IsSessionTokenExpiredException(ByVal e As Exception) As Boolean
            Dim hubExc As HubException = Nothing

            If TypeOf e Is HubException Then
                hubExc = DirectCast(e, HubException)
            ElseIf TypeOf e.InnerException Is HubException Then
                hubExc = DirectCast(e.InnerException, HubException)
            End If

            If hubExc IsNot Nothing AndAlso hubExc.ErrorData IsNot Nothing Then
                Return hubExc.ErrorData.ToString().Contains("openaccess.general.invalidsessiontoken")
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Runs as a continuation after ModifySubscription. It replaces the stored subscription
        ''' with the server's copy, so later heartbeats send that version.
        ''' </summary>
        Private Sub OnModifySubscription(task As Task(Of EventSubscription))
            Dim subs As EventSubscription
            If task.IsFaulted Then
                Me.businessEventSubscriberHandler.OnExceptionRaised(task.Exception)
            Else
                subs = task.Result
                Me.subscription = subs
            End If
        End Sub

        Private Sub OnStopSubscription(task As Task)
            If task.IsFaulted Then
                Me.businessEventSubscriberHandler.OnExceptionRaised(task.Exception)
            End If
        End Sub


        Protected Function GetWebEventBridgeProxy() As IHubProxy
            If Me.webEventBridgeProxy Is Nothing Then

                ' Every callback is registered through the proxy before Start, as the SignalR
                ' client requires.
                connection = New HubConnection(Me.webEventBridgeUri)
                If traceLevel <> TraceLevels.None Then
                    connection.TraceLevel = TraceLevels.All
                    connection.TraceWriter = Console.Out
                End If

                AddHandler connection.Closed, AddressOf ConnectionClosed
                AddHandler connection.[Error], AddressOf ConnectionError

                Me.webEventBridgeProxy = connection.CreateHubProxy(HubName)

                ' These names must match the client methods the hub calls; an unmatched name is
                ' simply never invoked.
                Me.webEventBridgeProxy.[On](Of IDictionary(Of String, Object))("OnBusinessEventReceived", AddressOf Me.OnBusinessEventReceived)
                Me.webEventBridgeProxy.[On](Of String)("OnExceptionRaised", AddressOf Me.OnExceptionRaised)
                Me.webEventBridgeProxy.[On]("OnConnectionFromMessageBusLost", AddressOf Me.OnConnectionFromMessageBusLost)
                Me.webEventBridgeProxy.[On]("OnConnectionToMessageBusEstablished", AddressOf Me.OnConnectionToMessageBusEstablished)

                Me.webEventBridgeProxy.[On](Of String)("OnManagementEvent", AddressOf Me.OnManagementEvent)

                ' The continuation absorbs a failed Start, so Wait returns normally and the proxy
                ' stays set even when the connection did not open.
                connection.Start().ContinueWith(New Action(Of Task)(AddressOf Me.OnConnectionStart)).Wait()
            End If

            Return Me.webEventBridgeProxy
        End Function

        ''' <summary>
        ''' Needs a connection already created by GetWebEventBridgeProxy. If there is none, the
        ''' failure is caught and False is returned. Start is awaited before StartReceiving
        ''' runs.
        ''' </summary>
        Public Function ConnectionStart() As Boolean
            Try
                connection.Start().Wait()
                Return StartReceiving()
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Sub ConnectionClosed()
            ' Prints only in an interactive session; a service run gets no output here.
            If Environment.UserInteractive Then
                Console.WriteLine("Connection Closed")
            End If
        End Sub

        Private Sub ConnectionError(e As Exception)
            ' WebEventError is raised only in interactive mode, so connection errors go unreported
            ' here when running as a service.
            If Environment.UserInteractive Then
                RaiseEvent WebEventError("Connection Error. Please Check Web Event Services", 1)
            End If
        End Sub

        Public Function GetConnectionState() As Microsoft.AspNet.SignalR.Client.ConnectionState
            If Me.connection Is Nothing Then
                Return Microsoft.AspNet.SignalR.Client.ConnectionState.Disconnected
            Else
                Return Me.connection.State
            End If
        End Function

        Protected Sub OnManagementEvent(message As String)
            Me.businessEventSubscriberHandler.OnManagementEvent(message)
        End Sub

        Protected Overridable Sub OnBusinessEventReceived(eventProperties As IDictionary(Of String, Object))
            RaiseEvent OnBusinessEventReceivedEvent(eventProperties)
        End Sub

        Protected Overridable Sub OnExceptionRaised(message As String)
            ' Wrapping the message in an AggregateException hands the handler the same type it
            ' receives from faulted tasks.
            Me.businessEventSubscriberHandler.OnExceptionRaised(New AggregateException(New Exception() {New Exception(message)}))
        End Sub

        ''' <summary>
        ''' The handler is notified before the class event is raised.
        ''' </summary>
        Protected Overridable Sub OnConnectionFromMessageBusLost()
            Me.businessEventSubscriberHandler.OnConnectionLost()
            RaiseEvent OnConnectionLost()
        End Sub

        Protected Overridable Sub OnConnectionToMessageBusEstablished()
            Me.businessEventSubscriberHandler.OnConnectionEstablished()
        End Sub

        ''' <summary>
        ''' A failed Start is reported as a management message string rather than as an exception.
        ''' </summary>
        Protected Sub OnConnectionStart(task As Task)
            If task.IsFaulted AndAlso task.Exception IsNot Nothing Then
                OnManagementEvent(task.Exception.Message)
            End If
        End Sub

    End Class
End Namespace
