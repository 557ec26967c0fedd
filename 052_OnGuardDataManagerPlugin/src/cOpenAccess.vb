' Wraps the OnGuard OpenAccess REST API and its business-event bridge behind blocking calls.
' SignIn stores the credentials and the session token, and Send attaches that token to every
' request while it is non-empty. The query and post methods report host refusals through ByRef
' success and error values rather than by throwing. StartGetSubscriptionThread runs
' SubscriptionLoop on a background thread; Connect signs in again when the token is empty, creates
' a subscription with sFilter and starts a WebEventSubscriber. Events from the bridge arrive in
' OnBusinessEventReceived, which flattens them and raises the badge, cardholder or hardware event
' according to the object type.
Imports System.Net.Http
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports DataManagerBase.modDataManagerEnums
Imports Ralvaria.Models.modXPEModelDataTypes
Imports OnGuardDataManagerPlugin.EventSubscriber

' Client of the host's OpenAccess REST API (http://<remote_name>:<open_access_port>/api/access/onguard/openaccess/)
' and of its SignalR event bridge (business event subscriptions).
Public Class EventSubscription
    ''' <summary>
    ''' Property names are serialized as they stand, so they form the JSON body of the subscription
    ''' POST in Connect and are filled from item_list in ListEventSubscriptions.
    ''' </summary>
    Public Property id As Integer
    Public Property description As String
    Public Property filter As String
End Class

Public Class OpenAccessException
    Inherits Exception
    Public Sub New(sMsg As String)
        MyBase.New(sMsg)
    End Sub
End Class

Public Class cOpenAccess
    Implements IBusinessEventSubscriberHandler

    ''' <summary>
    ''' sDisplayErr also carries the success text, and Connect compares against that exact text, so
    ''' changing the message set in SignIn stops reconnects from signing in.
    ''' </summary>
    Public Class cSignInResult
        Public sDisplayErr As String
    End Class

    Private Const APPLICATION_ID As String = "XPressEntry"
    ''' <summary>
    ''' SubscriptionLoop waits HEARTBEAT_SECONDS * 10 steps of 100 ms, which is 300 steps or 30
    ''' seconds, between connection or heartbeat checks.
    ''' </summary>
    Private Const HEARTBEAT_SECONDS As Integer = 30

    Private m_sBaseUrl As String
    Private m_oHttp As HttpClient
    Private m_bTrace As Boolean
    Private m_sSubscriptionDescription As String
    ''' <summary>
    ''' Kept from the last SignIn so that Connect can sign in again after the token has been
    ''' cleared.
    ''' </summary>
    Private m_sUser As String, m_sPassword As String, m_sDirectoryID As String
    Private m_oSubscriber As WebEventSubscriber
    Private m_tSubscription As Thread
    ''' <summary>
    ''' Written by the caller's thread in Start and Stop, and read every 100 ms by SubscriptionLoop.
    ''' </summary>
    Private m_bStopSubscription As Boolean

    ''' <summary>
    ''' An empty value means signed out: Send then omits the Session-Token header, and Connect signs
    ''' in before subscribing.
    ''' </summary>
    Public mainSessionToken As String = ""
    ''' <summary>
    ''' Read by Connect on each subscribe or resubscribe, so a change takes effect only on the next
    ''' connection. The sFilter parameter of RequestInstances hides this field inside that method.
    ''' </summary>
    Public sFilter As String = ""
    Public sHeartbeatTimestamp As DateTime = DateTime.MinValue

    Public Event sTraceChanged(sTrace As String)
    ''' <summary>
    ''' Handlers may set sErr; OnBusinessEventReceived then reports it through WebEventErrorReceived
    ''' at level 1.
    ''' </summary>
    Public Event HardwareEventReceived(obj As Object, lType As LISTS, bRemoveEvent As Boolean, ByRef sErr As String, sUniqueExternalID As String)
    Public Event CardholderEventReceived(obj As Object, lType As LISTS, bRemoveEvent As Boolean, ByRef sErr As String, sUniqueExternalID As String)
    Public Event BadgeEventReceived(obj As Object, lType As LISTS, bRemoveEvent As Boolean, ByRef sErr As String, sUniqueExternalID As String)
    Public Event WebEventErrorReceived(sErr As String, iLogLevel As Integer)
    Public Event SubscriptionConnectionEstablished()

    Public Sub New(sRemoteName As String, sPort As String, bTrace As Boolean, iTimeoutSeconds As Integer, sSubscriptionDescription As String)
        m_sBaseUrl = "http://" & sRemoteName & ":" & sPort & "/api/access/onguard/openaccess/"
        m_bTrace = bTrace
        m_sSubscriptionDescription = sSubscriptionDescription
        m_oHttp = New HttpClient()
        ' A timeout of zero or less falls back to 30 seconds; for example, 0 gives a 30-second
        ' timeout.
        m_oHttp.Timeout = TimeSpan.FromSeconds(If(iTimeoutSeconds > 0, iTimeoutSeconds, 30))
    End Sub

    ' Sends one request; returns the answer's JSON (Nothing for an empty body) and whether the host accepted it.
    Private Function Send(method As HttpMethod, sPath As String, oBody As Object, ByRef bSuccess As Boolean, ByRef sErr As String) As JObject
        ' The version is appended with the right separator: "keepalive" becomes
        ' "keepalive?version=1.0" and "instances?type_name=X" becomes
        ' "instances?type_name=X&version=1.0".
        Dim req As New HttpRequestMessage(method, m_sBaseUrl & sPath & If(sPath.Contains("?"), "&", "?") & "version=1.0")
        req.Headers.Add("Application-Id", APPLICATION_ID)
        If mainSessionToken <> "" Then req.Headers.Add("Session-Token", mainSessionToken)
        If oBody IsNot Nothing Then req.Content = New StringContent(JsonConvert.SerializeObject(oBody), System.Text.Encoding.UTF8, "application/json")
        ' Blocking on .Result wraps network failures and timeouts in an AggregateException, which
        ' is why callers report If(ex.InnerException, ex).Message.
        Dim resp As HttpResponseMessage = m_oHttp.SendAsync(req).Result
        Dim sText As String = resp.Content.ReadAsStringAsync().Result
        ' An empty body gives Nothing. A body that is not a JSON object makes JObject.Parse throw,
        ' and that exception is left for the caller to catch.
        Dim j As JObject = If(String.IsNullOrWhiteSpace(sText), Nothing, JObject.Parse(sText))
        bSuccess = resp.IsSuccessStatusCode
        ' The host's error.message is preferred; otherwise the status is used, for example "404
        ' Not Found". sErr is left untouched on success.
        If Not bSuccess Then sErr = If(j IsNot Nothing AndAlso j.SelectToken("error.message") IsNot Nothing, CStr(j.SelectToken("error.message")), CStr(CInt(resp.StatusCode)) & " " & resp.ReasonPhrase)
        Return j
    End Function

    Private Shared Function Q(s As String) As String
        ' Nothing is escaped as an empty string, and reserved characters are percent-encoded, so a
        ' space becomes %20.
        Return Uri.EscapeDataString(If(s, ""))
    End Function

    Public Function SignIn(sUser As String, sPassword As String, sDirectoryID As String) As cSignInResult
        Dim r As New cSignInResult
        m_sUser = sUser : m_sPassword = sPassword : m_sDirectoryID = sDirectoryID
        Try
            Dim bOK As Boolean, sErr As String = ""
            ' The old token is cleared first so the authentication request goes out without a
            ' Session-Token header.
            mainSessionToken = ""
            Dim j = Send(HttpMethod.Post, "authentication", New With {.user_name = sUser, .password = sPassword, .directory_id = sDirectoryID}, bOK, sErr)
            If bOK Then
                mainSessionToken = CStr(j("session_token"))
                r.sDisplayErr = "Open Access Connection Success"
            Else
                r.sDisplayErr = "Open Access Sign In Failed: " & sErr
            End If
        Catch ex As Exception
            r.sDisplayErr = "Open Access Connection Failed: " & If(ex.InnerException, ex).Message
        End Try
        Return r
    End Function

    Public Sub SignOut()
        If mainSessionToken = "" Then Return
        Try
            ' Any result or failure is ignored, and the local token is cleared in either case.
            Send(HttpMethod.Delete, "authentication", Nothing, False, "")
        Catch ex As Exception
        End Try
        mainSessionToken = ""
    End Sub

    Public Function CheckValidSessionToken() As Boolean
        If mainSessionToken = "" Then Return False
        Try
            Dim bOK As Boolean
            ' A keepalive with the current token; any refusal or exception counts as an invalid
            ' session.
            Send(HttpMethod.Get, "keepalive", Nothing, bOK, "")
            Return bOK
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function RequestInstances(sType As String, iPageNum As Integer, iPageSize As Integer, sOrderBy As String, iPanelID As Integer, sFilter As String, ByRef bSuccess As Boolean, ByRef sErr As String, sVersion As String) As JObject
        ' page_size is sent only when it is positive, and order_by and filter only when they are
        ' non-empty.
        Dim sPath As String = "instances?type_name=" & Q(sType) & "&page_number=" & iPageNum & If(iPageSize > 0, "&page_size=" & iPageSize, "") &
            If(sOrderBy <> "", "&order_by=" & Q(sOrderBy), "") & If(sFilter <> "", "&filter=" & Q(sFilter), "")
        Try
            Return Send(HttpMethod.Get, sPath, Nothing, bSuccess, sErr)
        Catch ex As Exception
            bSuccess = False
            sErr = If(ex.InnerException, ex).Message
            Return Nothing
        End Try
    End Function

    ' Cardholders (or visitors) matching sFilter and sLastChangedFilter that hold a badge matching sBadgeFilter (when given).
    Public Function RequestCardholderAdvanced(sType As String, iPageNum As Integer, iPageSize As Integer, sOrderBy As String, iPanelID As Integer, sFilter As String, sBadgeFilter As String, sLastChangedFilter As String, ByRef bSuccess As Boolean, ByRef sErr As String) As JObject
        ' Blank filters are dropped and the rest are wrapped and joined. For example, "A=1" and
        ' "B>2" give "(A=1) AND (B>2)", while "A=1" and "" give "(A=1)".
        Dim sWhere As String = String.Join(" AND ", (From s In {sFilter, sLastChangedFilter} Where Not String.IsNullOrWhiteSpace(s) Select "(" & s.Trim() & ")"))
        Dim sPath As String = "cardholders?type_name=" & Q(sType) & "&page_number=" & iPageNum & If(iPageSize > 0, "&page_size=" & iPageSize, "") &
            If(sOrderBy <> "", "&order_by=" & Q(sOrderBy), "") & If(sWhere <> "", "&filter=" & Q(sWhere), "") & If(sBadgeFilter.Trim() <> "", "&badge_filter=" & Q(sBadgeFilter.Trim()), "")
        Try
            Return Send(HttpMethod.Get, sPath, Nothing, bSuccess, sErr)
        Catch ex As Exception
            bSuccess = False
            sErr = If(ex.InnerException, ex).Message
            Return Nothing
        End Try
    End Function

    ' Adds a logical source (iParentID -1) or a logical device of source iParentID; returns its ID or -1.
    Public Function PostOpenAccessInstancesToOnguard(sType As String, sName As String, ByRef sErr As String, iParentID As Integer) As Integer
        ' NAME is always sent; SOURCEID is added only for a device under a parent source.
        Dim pvm As New Dictionary(Of String, Object) From {{"NAME", sName}}
        If iParentID <> -1 Then pvm("SOURCEID") = iParentID
        Try
            Dim bOK As Boolean
            Dim j = Send(HttpMethod.Post, "instances", New With {.type_name = sType, .property_value_map = pvm}, bOK, sErr)
            ' The new ID is read from the returned property_value_map. On a refusal the method
            ' falls through to -1, with sErr set by Send.
            If bOK Then Return CInt(j.SelectToken("property_value_map.ID"))
        Catch ex As Exception
            sErr = If(ex.InnerException, ex).Message
        End Try
        Return -1
    End Function

    Private Function ExecuteIncomingEvent(pvm As Dictionary(Of String, Object), ByRef sErr As String) As ACTIVITY_RESULT
        Try
            Dim bOK As Boolean
            ' Results map as follows: ACT_SENT on success, ACT_ERR when the host refuses, and
            ' ACT_NOT_CONNECTED when the call throws, for example on a timeout.
            Send(HttpMethod.Post, "execute_method", New With {.type_name = "Lnl_IncomingEvent", .method_name = "SendIncomingEvent", .in_parameter_value_map = pvm}, bOK, sErr)
            Return If(bOK, ACTIVITY_RESULT.ACT_SENT, ACTIVITY_RESULT.ACT_ERR)
        Catch ex As Exception
            sErr = If(ex.InnerException, ex).Message
            Return ACTIVITY_RESULT.ACT_NOT_CONNECTED
        End Try
    End Function

    Public Function PostOpenAccessActivityToOnguard(sBadgeNo As String, sReaderName As String, bGranted As Boolean, sPanelName As String, sTime As String, sDesc As String, ByRef sErr As String) As ACTIVITY_RESULT
        Dim pvm As New Dictionary(Of String, Object) From {{"Source", sPanelName}, {"Device", sReaderName}, {"BadgeID", sBadgeNo}, {"Time", sTime}, {"Description", sDesc}}
        ' Exactly one of the two flags is set, so the event is either a grant or a deny.
        If bGranted Then pvm("IsAccessGrant") = True Else pvm("IsAccessDeny") = True
        Return ExecuteIncomingEvent(pvm, sErr)
    End Function

    Public Function PostOpenAccessAlarmActivityToOnguard(sLogicalSource As String, sLogicalDevice As String, sTime As String, sDesc As String, ByRef sErr As String) As Integer
        ' Neither a grant flag nor a deny flag is set, and the ACTIVITY_RESULT is returned as its
        ' Integer value.
        Return ExecuteIncomingEvent(New Dictionary(Of String, Object) From {{"Source", sLogicalSource}, {"Device", sLogicalDevice}, {"Time", sTime}, {"Description", sDesc}}, sErr)
    End Function

    ' Adds (Post) or removes (Delete) an access level assignment of a badge.
    Public Function SendXPEObjectToOnguard(sType As String, obj As Ralvaria.Models.BaseData, ht As Hashtable, ByRef sVal As String, method As HttpMethod) As ACTIVITY_RESULT
        ' The hashtable must hold group_external_id and badge_external_id. The method argument
        ' chooses between adding with Post and removing with Delete.
        Dim pvm As New Dictionary(Of String, Object) From {{"ACCESSLEVELID", ht("group_external_id")}, {"BADGEKEY", ht("badge_external_id")}}
        Try
            Dim bOK As Boolean
            Send(method, "instances", New With {.type_name = sType, .property_value_map = pvm}, bOK, sVal)
            ' Unlike ExecuteIncomingEvent, a refusal and an exception both give RESULT_ERROR here.
            Return If(bOK, ACTIVITY_RESULT.ACT_SENT, ACTIVITY_RESULT.RESULT_ERROR)
        Catch ex As Exception
            sVal = If(ex.InnerException, ex).Message
            Return ACTIVITY_RESULT.RESULT_ERROR
        End Try
    End Function

    ' Directories the host signs users in with (columns ID, Name).
    Public Function GetDirectories(ByRef sErr As String) As DataTable
        Try
            Dim bOK As Boolean
            Dim j = Send(HttpMethod.Get, "directories", Nothing, bOK, sErr)
            If Not bOK Then Return Nothing
            Dim dt As New DataTable
            dt.Columns.Add("ID") : dt.Columns.Add("Name")
            ' One row is added per item in item_list, with ID and Name read from its
            ' property_value_map.
            For Each it As JToken In j("item_list")
                dt.Rows.Add(CStr(it.SelectToken("property_value_map.ID")), CStr(it.SelectToken("property_value_map.Name")))
            Next
            Return dt
        Catch ex As Exception
            sErr = If(ex.InnerException, ex).Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This method has no error handling of its own, so exceptions reach the callers' Try blocks; a
    ''' host refusal gives Nothing.
    ''' </summary>
    Private Function ListEventSubscriptions(ByRef sErr As String) As List(Of EventSubscription)
        Dim bOK As Boolean
        Dim j = Send(HttpMethod.Get, "event_subscriptions", Nothing, bOK, sErr)
        If Not bOK Then Return Nothing
        Return j("item_list").ToObject(Of List(Of EventSubscription))()
    End Function

    ' The subscriptions whose description names XPressEntry, as "id: description".
    Public Function GetEventSubs(ByRef sErr As String) As List(Of String)
        Try
            Dim lst = ListEventSubscriptions(sErr)
            If lst Is Nothing Then Return Nothing
            ' The match ignores case, and a Nothing description counts as empty. An entry appears,
            ' for example, as "12: XPressEntry main".
            Return (From s In lst Where If(s.description, "").ToLower.Contains("xpressentry") Select s.id & ": " & s.description).ToList
        Catch ex As Exception
            sErr = If(ex.InnerException, ex).Message
            Return Nothing
        End Try
    End Function

    Public Sub DeleteEventSubs(ByRef sErr As String, Optional sDescription As String = "")
        ' The default is the constructor's description, which Connect subscribes with, so the
        ' default removes this instance's own subscriptions.
        If sDescription = "" Then sDescription = m_sSubscriptionDescription
        Try
            Dim lst = ListEventSubscriptions(sErr)
            If lst Is Nothing Then Return
            ' The description must match exactly, including case.
            For Each s In lst.Where(Function(x) x.description = sDescription)
                Dim bOK As Boolean
                Send(HttpMethod.Delete, "event_subscriptions?id=" & s.id, Nothing, bOK, sErr)
                ' The loop stops at the first refused delete, leaving the remaining subscriptions
                ' in place with sErr set.
                If Not bOK Then Return
            Next
        Catch ex As Exception
            sErr = If(ex.InnerException, ex).Message
        End Try
    End Sub

#Region "Business events"
    ' Subscribes with sFilter and keeps the event bridge connected; bCheckHeartbeat re-checks it every 30 seconds.
    Public Sub StartGetSubscriptionThread(bCheckHeartbeat As Boolean)
        ' The flag is reset first so that an earlier Stop does not end the new loop at once.
        m_bStopSubscription = False
        m_tSubscription = New Thread(Sub() SubscriptionLoop(bCheckHeartbeat))
        m_tSubscription.IsBackground = True
        m_tSubscription.Start()
    End Sub

    Private Function Connect() As Boolean
        Dim bOK As Boolean, sErr As String = ""
        ' Sign-in happens again only when the token is empty, which follows a sign-out or an
        ' expired heartbeat.
        If mainSessionToken = "" AndAlso Not SignIn(m_sUser, m_sPassword, m_sDirectoryID).sDisplayErr.Equals("Open Access Connection Success") Then Return False
        ' Each successful Connect creates a new subscription on the host; the returned JSON,
        ' including its id, is handed to the subscriber.
        Dim j = Send(HttpMethod.Post, "event_subscriptions", New EventSubscription With {.description = m_sSubscriptionDescription, .filter = sFilter}, bOK, sErr)
        If Not bOK Then
            RaiseEvent WebEventErrorReceived("OpenAccess subscription failed: " & sErr, 1)
            Return False
        End If
        ' The bridge URL is the API base plus "eventbridge", and the constructor's trace flag
        ' selects full or no SignalR tracing.
        m_oSubscriber = New WebEventSubscriber(m_sBaseUrl & "eventbridge", mainSessionToken, APPLICATION_ID, j.ToObject(Of EventSubscription)(), Me,
                                               If(m_bTrace, Microsoft.AspNet.SignalR.Client.TraceLevels.All, Microsoft.AspNet.SignalR.Client.TraceLevels.None))
        AddHandler m_oSubscriber.WebEventError, Sub(s, i) RaiseEvent WebEventErrorReceived(s, i)
        AddHandler m_oSubscriber.OnBusinessEventReceivedEvent, AddressOf OnBusinessEventReceived
        ' On failure the method returns False, and SubscriptionLoop tries again after its
        ' 30-second wait.
        If Not m_oSubscriber.StartReceiving() Then Return False
        sHeartbeatTimestamp = Now
        RaiseEvent SubscriptionConnectionEstablished()
        Return True
    End Function

    Private Sub SubscriptionLoop(bCheckHeartbeat As Boolean)
        Dim bConnected As Boolean = False
        ' Each pass either connects or, when heartbeat checking is on, checks the heartbeat.
        ' Without bCheckHeartbeat, a connected loop only waits until stopped.
        While Not m_bStopSubscription
            Try
                If Not bConnected Then
                    bConnected = Connect()
                ElseIf bCheckHeartbeat Then
                    Dim bExpired As Boolean = False
                    If m_oSubscriber.getHeartbeatStatus(bExpired) Then
                        sHeartbeatTimestamp = Now
                    Else
                        ' An expired heartbeat clears the token so that the next Connect signs in
                        ' again.
                        If bExpired Then mainSessionToken = ""
                        bConnected = False
                        ' The wait is skipped so that the reconnect runs at once.
                        Continue While
                    End If
                End If
            Catch ex As Exception
                ' Any exception marks the loop as disconnected, and the connection is retried
                ' after the wait.
                bConnected = False
                RaiseEvent WebEventErrorReceived("OpenAccess event bridge: " & If(ex.InnerException, ex).Message, 1)
            End Try
            ' The stop flag is checked every 100 ms, so a stop takes effect within about 100 ms
            ' instead of the full 30 seconds.
            For i As Integer = 1 To HEARTBEAT_SECONDS * 10
                If m_bStopSubscription Then Exit While
                Thread.Sleep(100)
            Next
        End While
    End Sub

    Public Sub StopGetSubscriptionThread()
        m_bStopSubscription = True
        ' The join waits up to 5 seconds and does not stop the subscriber. Call this before
        ' StopReceiveEvents; otherwise a running heartbeat check can fail and the loop reconnects.
        If m_tSubscription IsNot Nothing Then m_tSubscription.Join(5000)
        m_tSubscription = Nothing
    End Sub

    Public Sub StopReceiveEvents()
        If m_oSubscriber IsNot Nothing Then m_oSubscriber.StopReceiving()
        m_oSubscriber = Nothing
    End Sub

    ' Hands an event on with its new_properties/previous_properties flattened to "new_X"/"old_X".
    Private Sub OnBusinessEventReceived(eventProperties As IDictionary(Of String, Object)) Implements IBusinessEventSubscriberHandler.OnBusinessEventReceived
        Dim obj As New Dictionary(Of String, Object)
        For Each kv In eventProperties
            ' Only new_properties and previous_properties are flattened, and other keys are copied
            ' as they are. For example, {"new_properties": {"ID": 5}} becomes {"new_ID": 5}.
            Dim sPrefix As String = If(kv.Key = "new_properties", "new_", If(kv.Key = "previous_properties", "old_", ""))
            If sPrefix <> "" AndAlso kv.Value IsNot Nothing Then
                For Each p As JProperty In JObject.FromObject(kv.Value).Properties
                    obj(sPrefix & p.Name) = CType(p.Value, JValue)?.Value
                Next
            Else
                ' JValue wrappers are unwrapped to their plain .NET value.
                obj(kv.Key) = If(TypeOf kv.Value Is JValue, CType(kv.Value, JValue).Value, kv.Value)
            End If
        Next
        If m_bTrace Then RaiseEvent sTraceChanged("OpenAccess event: " & JsonConvert.SerializeObject(obj))
        Dim sErr As String = ""
        ' The operation "delete" is matched without regard to case. Hardware events always pass
        ' False.
        Dim bRemove As Boolean = CStr(If(obj.ContainsKey("software_event_operation"), obj("software_event_operation"), "")).ToLower = "delete"
        ' Events are routed by object type: Badge goes to BADGES, Cardholder and Visitor go to
        ' USERS, and any other type, or a missing one, goes to ACTIVITIES.
        Select Case CStr(If(obj.ContainsKey("software_event_object_type"), obj("software_event_object_type"), ""))
            Case "Badge"
                RaiseEvent BadgeEventReceived(obj, LISTS.BADGES, bRemove, sErr, "")
            Case "Cardholder", "Visitor"
                RaiseEvent CardholderEventReceived(obj, LISTS.USERS, bRemove, sErr, "")
            Case Else
                RaiseEvent HardwareEventReceived(obj, LISTS.ACTIVITIES, False, sErr, "")
        End Select
        If sErr <> "" Then RaiseEvent WebEventErrorReceived(sErr, 1)
    End Sub

    Private Sub OnConnectionLost() Implements IBusinessEventSubscriberHandler.OnConnectionLost
        ' This only reports the loss; reconnecting relies on the heartbeat check or an exception
        ' in SubscriptionLoop.
        RaiseEvent WebEventErrorReceived("OpenAccess event bridge lost its message bus connection", 2)
    End Sub

    Private Sub OnConnectionEstablished() Implements IBusinessEventSubscriberHandler.OnConnectionEstablished
        ' The timestamp is refreshed here without raising SubscriptionConnectionEstablished, which
        ' only Connect raises.
        sHeartbeatTimestamp = Now
    End Sub

    Private Sub OnExceptionRaised(exception As Exception) Implements IBusinessEventSubscriberHandler.OnExceptionRaised
        RaiseEvent WebEventErrorReceived("OpenAccess event bridge: " & If(exception.InnerException, exception).Message, 1)
    End Sub

    Private Sub OnManagementEvent(message As String) Implements IBusinessEventSubscriberHandler.OnManagementEvent
        ' Management messages are surfaced only when tracing is on.
        If m_bTrace Then RaiseEvent sTraceChanged("OpenAccess event bridge: " & message)
    End Sub
#End Region
End Class
