' Wraps a REST integration API for an access-control server. It builds an HttpClient from the
' configured server address, logs in with a client ID and secret to get an access token, then
' issues paged GET requests for tables, GETs single records by id and POSTs activity records.
' GetStatus must run before any other call, because only GetClient (which it calls) creates
' m_Client; until then SendRequest's call on m_Client throws and is reported through sErr. Every
' request passes through SendRequest, which adds the app and token headers, logs traffic when
' verbose, and on an unauthorized reply fetches a new token and resends once. A mock-server mode,
' chosen by SetServerIP, drops the base route and treats 404 as success for login and activity
' posts.
Imports Ralvaria.Utilities
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports Newtonsoft.Json
Imports CalraVia.CALLARELMultiAccessObjects
Imports Ralvaria.Utilities.Logging
Imports System.Text
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Public Class CALLARELMultiAccessAPI

    ''' <summary>
    ''' Appended to the login route and embedded in the token header name, so the token header sent
    ''' is DIT_XPE_TKACC.
    ''' </summary>
    Private Const APP_CODE = "XPE"
    Private Const DIT_APP_HEADER_KEY As String = "DIT_APP"
    Private Const DIT_APP_HEADER_VALUE As String = "XPE"
    ''' <summary>
    ''' Prefixed to every route outside mock mode, so for example the badge endpoint becomes
    ''' /CALLARELApi/api/XPEIntegration/badge relative to the client's base address.
    ''' </summary>
    Private Const API_BASE_ROUTE As String = "/CALLARELApi/api/XPEIntegration"

    ''' <summary>
    ''' Filled by GetAccessToken or SetAccessToken; while empty, SendRequest refuses every non-login
    ''' request outside mock mode.
    ''' </summary>
    Private AccessToken As String = ""

    Private Const ROUTE_GET_CARDHOLDERS As String = "/cardholder"
    Private Const ROUTE_GET_BADGES As String = "/badge"
    Private Const ROUTE_GET_READERS As String = "/reader"
    Private Const ROUTE_GET_ZONES As String = "/zone"
    Private Const ROUTE_GET_DOORS As String = "/door"
    Private Const ROUTE_GET_TIMEZONES As String = "/timezone"
    Private Const ROUTE_GET_ACCESS_RULES As String = "/accessRule"
    Private Const ROUTE_GET_BADGE_RULES As String = "/badgeRule"
    Private Const ROUTE_POST_SEND_ACTIVITY As String = "/activity"

    ''' <summary>
    ''' SendRequest searches routes for this text to leave out the token headers and to keep the
    ''' login body and response out of verbose logs.
    ''' </summary>
    Private Const ROUTE_POST_LOGIN As String = "/getAccessToken"

    Public ServerIP As String = "localhost"
    Public ClientId As String = "YOUR_CLIENT_ID"
    Public ClientSecret As String = "YOUR_CLIENT_SECRET"
    ''' <summary>
    ''' A value of zero or less makes GetObjectData send no page and size query, so the server's
    ''' default paging applies.
    ''' </summary>
    Public PageSize As Integer = 100
    ''' <summary>
    ''' Set only by SetServerIP; when True, routes lose API_BASE_ROUTE, token checks and headers are
    ''' skipped, and 404 counts as success for login and activity posts.
    ''' </summary>
    Private m_bMockServer As Boolean = False

    Private m_Client As HttpClient = Nothing
    Private m_bVerboseAPIData As Boolean = False
    Private m_dm As CALLARELMultiAccessDataManager = Nothing
    Public Sub New(dm As CALLARELMultiAccessDataManager, serverIP As String)
        SetServerIP(serverIP)
        m_dm = dm
    End Sub
    Public Sub New(dm As CALLARELMultiAccessDataManager, serverIP As String, clientID As String, clientSecret As String, pageSize As Integer, verbose As Boolean)
        SetServerIP(serverIP)
        SetPageSize(pageSize)
        SetClientID(clientID)
        SetClientSecret(clientSecret)
        SetVerboseAPIData(verbose)
        m_dm = dm
    End Sub

    ''' <summary>
    ''' Mock mode is chosen by an exact string match against one fixed address; any other value,
    ''' including a trailing slash variant, selects the real API. The current client is disposed
    ''' here, and a new one is built only by GetClient.
    ''' </summary>
    Public Sub SetServerIP(serverIP As String)
        Me.ServerIP = serverIP
        If serverIP = "https://mock-server.example" Then
            m_bMockServer = True
        Else
            m_bMockServer = False
        End If
        If m_Client IsNot Nothing Then
            m_Client.Dispose()
        End If
    End Sub

    Public Sub SetClientID(clientID As String)
        Me.ClientId = clientID
    End Sub

    Public Sub SetClientSecret(clientSecret As String)
        Me.ClientSecret = clientSecret
    End Sub

    Public Sub SetPageSize(pageSize As Integer)
        Me.PageSize = pageSize
    End Sub

    Public Sub SetAccessToken(accessToken As String)
        Me.AccessToken = accessToken
    End Sub

    Public Sub SetVerboseAPIData(bVerbose As Boolean)
        m_bVerboseAPIData = bVerbose
    End Sub

    ''' <summary>
    ''' Checks the settings in order and reports only the first failure in sErr. The handler and
    ''' client are built after the checks whatever their outcome, so the return value, not m_Client,
    ''' tells whether the settings passed; an exception while building gives False with its text.
    ''' </summary>
    Private Function GetClient(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Dim validURI As Uri = Nothing
        Try
            If m_Client IsNot Nothing Then
                m_Client.Dispose()
            End If

            If String.IsNullOrEmpty(ServerIP) Then
                sErr = "Please enter a non-empty Server IP Address."
            ElseIf Not Uri.TryCreate(ServerIP, UriKind.Absolute, validURI) Then
                sErr = "Please enter a valid Server IP Address."
            ElseIf String.IsNullOrEmpty(ClientId) Then
                sErr = "Please enter a non-empty Client ID."
            ElseIf String.IsNullOrEmpty(ClientSecret) Then
                sErr = "Please enter a non-empty Client Secret."
            Else
                bRet = True
            End If

            'Accept the server certificate only when the platform's check finds no fault in it
            Dim handler As HttpClientHandler = New HttpClientHandler() With {
                    .ClientCertificateOptions = ClientCertificateOption.Manual
                }
            handler.ServerCertificateCustomValidationCallback = Function(httpRequestMessage As HttpRequestMessage, cert As X509Certificate2, cetChain As X509Chain, policyErrors As SslPolicyErrors) policyErrors = SslPolicyErrors.None

            m_Client = New HttpClient(handler)
            m_Client.BaseAddress = validURI
        Catch ex As Exception
            bRet = False
            sErr = "Error in creating HTTP client: " & GetExceptionText(ex, 25)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Maps local table names to API endpoints; several tables share one endpoint, e.g. users and
    ''' companies both read /cardholder, and timezones and timezone_intervals both read /timezone.
    ''' Unknown names return the marker "UNKNOWN", which GetObjectData checks before sending
    ''' anything.
    ''' </summary>
    Private Function GetRouteFromTable(sTable As String) As String
        Dim route As String = If(m_bMockServer, "", API_BASE_ROUTE)

        Select Case sTable
            Case "users", "companies"
                route += ROUTE_GET_CARDHOLDERS
            Case "badges"
                route += ROUTE_GET_BADGES
            Case "readers"
                route += ROUTE_GET_READERS
            Case "zones"
                route += ROUTE_GET_ZONES
            Case "doors"
                route += ROUTE_GET_DOORS
            Case "timezones", "timezone_intervals"
                route += ROUTE_GET_TIMEZONES
            Case "groups"
                route += ROUTE_GET_ACCESS_RULES
            Case "groups_users"
                route += ROUTE_GET_BADGE_RULES
            Case Else
                route = "UNKNOWN"
        End Select

        Return route
    End Function

    ''' <summary>
    ''' Reads the body and maps the status code to an ACTIVITY_RESULT and a message; an OK status
    ''' clears sErr, so callers can treat an empty sErr as success.
    ''' </summary>
    Private Sub ParseAPIResponse(response As HttpResponseMessage, ByRef sErr As String, Optional ByRef aRet As ACTIVITY_RESULT = ACTIVITY_RESULT.OTHER)
        Dim content As String = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
        If response.StatusCode = HttpStatusCode.OK Then
            sErr = ""
            aRet = ACTIVITY_RESULT.SUCCESS
        ElseIf response.StatusCode = 0 Then
            aRet = ACTIVITY_RESULT.UNAUTHORIZED
            sErr = "Failed to communicate with server, please validate server IP address and try again."
        ElseIf response.StatusCode = HttpStatusCode.BadRequest Then
            aRet = ACTIVITY_RESULT.INVALID
            If String.IsNullOrEmpty(content) Then
                sErr = "Failed to authenticate with no response"
            Else
                sErr = "Failed to authenticate with response: " & content
            End If
        ElseIf response.StatusCode = HttpStatusCode.Unauthorized Then
            aRet = ACTIVITY_RESULT.UNAUTHORIZED
            ' SendRequest compares sErr against this exact text to detect a 401 and trigger its
            ' token refresh, so editing it here breaks the retry.
            sErr = "Wrong or missing authentication parameters, please validate setup form credentials."
        ElseIf response.StatusCode = HttpStatusCode.InternalServerError Then
            aRet = ACTIVITY_RESULT.OTHER
            sErr = "Unexpected internal server error, check application logs"
        Else
            aRet = ACTIVITY_RESULT.OTHER
            sErr = "Authentication failed with status: " & response.StatusCode & " and response: " & content
        End If
    End Sub

    ''' <summary>
    ''' Serializes the client ID and secret and posts them to the login route with the app code
    ''' appended. On 200 the access_token field becomes the shared token and is passed to the data
    ''' manager; in mock mode a 404 yields the token TEST.
    ''' </summary>
    Private Function GetAccessToken(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Try
            sErr = ""
            Dim postData As SCSMALoginPostData = New SCSMALoginPostData(Me.ClientId, Me.ClientSecret)
            Dim json As String = Newtonsoft.Json.JsonConvert.SerializeObject(postData)
            Dim route = If(m_bMockServer, "/getAccessToken/" & APP_CODE, API_BASE_ROUTE & ROUTE_POST_LOGIN & "/" & APP_CODE)

            ' login is True so no token is required and SendRequest will not start a recursive
            ' refresh if login itself returns 401.
            Dim response As HttpResponseMessage = SendRequest(HttpMethod.Post, route, sErr, True, json)
            If response Is Nothing Then
                Return False
            End If


            If response.StatusCode = HttpStatusCode.OK Then
                bRet = True
                Dim parsedObj = JsonConvert.DeserializeObject(Of JObject)(response.Content.ReadAsStringAsync().GetAwaiter().GetResult(), settings)
                AccessToken = parsedObj("access_token").ToString()
                m_dm?.SetAccessToken(AccessToken)
            ElseIf m_bMockServer AndAlso response.StatusCode = HttpStatusCode.NotFound Then
                AccessToken = "TEST"
                m_dm?.SetAccessToken(AccessToken)
                bRet = True
            Else
                ' Only sErr is used here; the result code is passed as a literal and not kept.
                ParseAPIResponse(response, sErr, ACTIVITY_RESULT.OTHER)
            End If
        Catch ex As Exception
            bRet = False
            sErr = "Error in get status: " & GetExceptionText(ex, 25)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Builds a new client, probes the session, and falls back to logging in when either step
    ''' fails. A failed settings check also falls through to the login attempt, whose sErr replaces
    ''' the earlier message.
    ''' </summary>
    Public Function GetStatus(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = GetClient(sErr)

        If bRet Then
            bRet = CheckSessionAlive(sErr)
        End If

        If bRet Then
            Return True
        Else
            If IsNothing(m_dm) = False AndAlso Me.m_bVerboseAPIData Then
                m_dm.RaiseLoggedEvent("Session not found to be alive with error: " + sErr, Logging.LOG_TYPE.WARNING)
            End If
            bRet = GetAccessToken(sErr)
            Return bRet
        End If
    End Function

    'Format in ISO 8601
    Private Function formatactivitytimestamp(timestamp As Date)
        'Timestamp format from live data is as follows "2023-08-24T17:40:13.889011Z"
        Return timestamp.ToLocalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffffffzzz")
    End Function

    ''' <summary>
    ''' Turns ActivityData into the posted payload; the nullable value carries ad.badge_id only when
    ''' it is positive, so 0 or negative ids are sent as null.
    ''' </summary>
    Public Function AddActivity(ad As Ralvaria.Models.ActivityData, ByRef sErr As String) As ACTIVITY_RESULT
        Dim aRet As ACTIVITY_RESULT = ACTIVITY_RESULT.OTHER
        Dim badge_no As Integer? = Nothing
        If ad.badge_id > 0 Then
            badge_no = ad.badge_id
        End If

        Dim postData As SCSMAActivityData = New SCSMAActivityData(ad.id, formatactivitytimestamp(ad.timestamp), ad.badge_no, ad.entry_granted, ad.door_id, ad.reader_id, badge_no, ad.notes)
        Dim json As String = Newtonsoft.Json.JsonConvert.SerializeObject(postData)
        Dim route = If(m_bMockServer, ROUTE_POST_SEND_ACTIVITY, API_BASE_ROUTE & ROUTE_POST_SEND_ACTIVITY)

        Dim response As HttpResponseMessage = SendRequest(HttpMethod.Post, route, sErr, False, json)
        If (response Is Nothing) Then
            ' Reached when SendRequest gave no response (no token or an exception); -1 is returned
            ' as the result with sErr already set by SendRequest.
            Return -1
        End If
        If response.StatusCode = HttpStatusCode.OK Then
            aRet = ACTIVITY_RESULT.SUCCESS
        ElseIf m_bMockServer AndAlso response.StatusCode = HttpStatusCode.NotFound Then
            aRet = ACTIVITY_RESULT.SUCCESS
        Else
            ' aRet is passed by reference, so the mapped code becomes the result, e.g. a 400 reply
            ' returns INVALID.
            ParseAPIResponse(response, sErr, aRet)
        End If
        Return aRet
    End Function

    ''' <summary>
    ''' Sends one request synchronously and returns the response, or Nothing when there is no token
    ''' or an exception occurs, with sErr set. The login flag skips the token check and the
    ''' refresh-and-retry.
    ''' </summary>
    Private Function SendRequest(method As HttpMethod, sRoute As String, ByRef sErr As String, Optional login As Boolean = False, Optional sBody As String = Nothing) As HttpResponseMessage
        Dim hrmRet As HttpResponseMessage = Nothing
        Try
            If login = False AndAlso String.IsNullOrEmpty(AccessToken) AndAlso m_bMockServer = False Then
                sErr = "No access token present."
                Return Nothing
            End If
            Dim httpRequestMessage As New HttpRequestMessage(method, sRoute)
            ' Token headers go on every non-login route outside mock mode, even when the caller
            ' passed login as True, as CheckSessionAlive does.
            If Not m_bMockServer AndAlso sRoute.Contains(ROUTE_POST_LOGIN) = False Then
                httpRequestMessage.Headers.Add(DIT_APP_HEADER_KEY, APP_CODE)
                httpRequestMessage.Headers.Add($"DIT_{APP_CODE}_TKACC", AccessToken)
            End If
            If String.IsNullOrEmpty(sBody) = False Then
                httpRequestMessage.Content = New StringContent(sBody, Encoding.UTF8, "application/json")
            End If

            If Me.m_bVerboseAPIData Then
                Dim logLine As String = "Sending Request: " & Me.ServerIP & httpRequestMessage.RequestUri.ToString()
                ' The login body holds the client secret, so it is never written to the log.
                If String.IsNullOrEmpty(sBody) = False AndAlso sRoute.Contains(ROUTE_POST_LOGIN) = False Then
                    logLine += " with content: " & sBody
                End If
                If IsNothing(m_dm) = False Then
                    m_dm.RaiseLoggedEvent(logLine, LOG_TYPE.VERBOSE)
                End If
            End If

            ' Blocks the calling thread until the response arrives; all callers in this class are
            ' synchronous.
            hrmRet = m_Client.SendAsync(httpRequestMessage).GetAwaiter().GetResult()
            If hrmRet Is Nothing Then
                Return Nothing
            End If

            If Me.m_bVerboseAPIData Then
                Dim sContent As String = hrmRet.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                If sRoute.Contains(ROUTE_POST_LOGIN) Then
                    sContent = "[access token response hidden]"
                End If
                If IsNothing(m_dm) = False Then
                    m_dm.RaiseLoggedEvent("Response: " & hrmRet.StatusCode & " with content: " & vbCrLf & sContent, LOG_TYPE.VERBOSE)
                End If
            End If

            ' Called for every response so that sErr is cleared on success and set on failure;
            ' callers still check StatusCode themselves.
            ParseAPIResponse(hrmRet, sErr)
            ' A 401 on a normal request means the token expired; one new token is fetched and the
            ' request is sent again. If the login fails, the original 401 response is returned
            ' with the login error in sErr.
            If login = False AndAlso sErr = "Wrong or missing authentication parameters, please validate setup form credentials." Then
                sErr = ""
                'Try getting a new access token
                If GetAccessToken(sErr) Then
                    If Me.m_bVerboseAPIData Then
                        Dim logLine As String = "Sending Request: " & Me.ServerIP & httpRequestMessage.RequestUri.ToString()
                        If String.IsNullOrEmpty(sBody) = False Then
                            logLine += " with content: " & sBody
                        End If
                        If IsNothing(m_dm) = False Then
                            m_dm.RaiseLoggedEvent(logLine, LOG_TYPE.VERBOSE)
                        End If
                    End If
                    ' HttpClient will not send a request message twice, so a new message is built
                    ' with the refreshed token and the same body.
                    httpRequestMessage = New HttpRequestMessage(method, sRoute)
                    If Not m_bMockServer AndAlso login = False Then
                        httpRequestMessage.Headers.Add(DIT_APP_HEADER_KEY, APP_CODE)
                        httpRequestMessage.Headers.Add($"DIT_{APP_CODE}_TKACC", AccessToken)
                    End If
                    If String.IsNullOrEmpty(sBody) = False Then
                        httpRequestMessage.Content = New StringContent(sBody, Encoding.UTF8, "application/json")
                    End If
                    Dim newHrmRet As HttpResponseMessage = m_Client.SendAsync(httpRequestMessage).GetAwaiter().GetResult()
                    If Me.m_bVerboseAPIData Then
                        Dim sContent As String = newHrmRet.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                        If IsNothing(m_dm) = False Then
                            m_dm.RaiseLoggedEvent("Response: " & newHrmRet.StatusCode & " with content: " & vbCrLf & sContent, LOG_TYPE.VERBOSE)
                        End If
                    End If
                    ' The retried response is returned either way; on failure sErr is set from it,
                    ' so callers get the second attempt's status.
                    If (newHrmRet IsNot Nothing AndAlso newHrmRet.StatusCode = HttpStatusCode.OK) Then
                        Return newHrmRet
                    Else
                        ParseAPIResponse(newHrmRet, sErr)
                        Return newHrmRet
                    End If
                End If
            End If
        Catch ex As Exception
            ' The message includes the route so a failure can be traced to its endpoint.
            hrmRet = Nothing
            sErr = "Exception in Send Request: " & sRoute & vbCrLf & modGeneral.GetExceptionText(ex, 25)
        End Try
        Return hrmRet
    End Function

    ''' <summary>
    ''' Probes the token by asking for the first cardholder page of size one, e.g.
    ''' /CALLARELApi/api/XPEIntegration/cardholder?page=1&amp;size=1. login is True so an empty
    ''' token does not stop the call and no refresh is attempted; GetStatus handles login itself.
    ''' </summary>
    Private Function CheckSessionAlive(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Dim sRoute As String = If(m_bMockServer, ROUTE_GET_CARDHOLDERS, API_BASE_ROUTE & ROUTE_GET_CARDHOLDERS)
        'Add one page params to the check alive request to reduce payload
        sRoute += $"?page={1}&size={1}"
        Try

            Dim response As HttpResponseMessage = SendRequest(HttpMethod.Get, sRoute, sErr, True, Nothing)
            If response Is Nothing Then
                Return False
            End If

            If response.StatusCode = HttpStatusCode.OK Then
                bRet = True
            Else
                bRet = False
                If response.StatusCode = HttpStatusCode.Unauthorized Then
                    ' A 401 here is reported as an expired session instead of the generic
                    ' credentials message.
                    sErr = "Session has expired, please re-authenticate."
                Else
                    ParseAPIResponse(response, sErr)
                End If
            End If

        Catch ex As Exception
            bRet = False
            sErr = "Exception in Check Alive Session: " & GetExceptionText(ex, 25)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' DateParseHandling.None keeps date strings in responses as text instead of converting them to
    ''' DateTime.
    ''' </summary>
    Private settings As JsonSerializerSettings = New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None}

    ''' <summary>
    ''' Fetches one page of a table. pageInfo is read for CurrentPage and then replaced by the
    ''' server's pagingInfo, so a caller loops by advancing CurrentPage until the paging data says
    ''' to stop. For example, CurrentPage 2 with PageSize 100 requests ?page=2&amp;size=100. On
    ''' failure pageInfo becomes Nothing and sErr is prefixed with the table name.
    ''' </summary>
    Public Function GetObjectData(sTable As String, ByRef pageInfo As SCSMAPageInfo, ByRef sErr As String, ByRef lstObjects As JArray) As Boolean
        Dim bRet As Boolean = False
        Try
            Dim sRoute As String = GetRouteFromTable(sTable)
            If sRoute = "UNKNOWN" Then
                sErr = "Attempted to pull data from unmapped table: " & sTable
                Return False
            End If

            If PageSize > 0 Then
                sRoute += $"?page={pageInfo.CurrentPage}&size={PageSize}"
            End If

            Dim response As HttpResponseMessage = SendRequest(HttpMethod.Get, sRoute, sErr)
            If response Is Nothing Then
                Return False
            End If

            If response.StatusCode = HttpStatusCode.OK Then
                bRet = True
                Dim parsedObj = JsonConvert.DeserializeObject(Of JObject)(response.Content.ReadAsStringAsync().GetAwaiter().GetResult(), settings)
                ' If data or pagingInfo is missing from the reply, the conversion below throws and
                ' the catch returns False even though bRet was already True.
                lstObjects = parsedObj("data")
                Dim pagingInfoObject As JObject = parsedObj("pagingInfo")
                pageInfo = pagingInfoObject.ToObject(Of SCSMAPageInfo)()
            Else
                pageInfo = Nothing
                bRet = False
                ParseAPIResponse(response, sErr)
                sErr = $"Failed to get {sTable}. Error: " & sErr
            End If
        Catch ex As Exception
            bRet = False
            sErr = $"Exception in get {sTable}: " & GetExceptionText(ex, 25)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Builds the query from ids by position: cardholder, badge and accessRule read ids(0);
    ''' badgeRule needs ids(0) as the badge and ids(1) as the rule. An unknown type gives an empty
    ''' query, and too few ids throw, which the caller's catch reports.
    ''' </summary>
    Private Function BuildQueryParams(ids As List(Of Integer), type As String)
        Dim route = ""
        Select Case type
            Case "cardholder"
                Dim id = ids(0)
                route += $"?userId={id}"
            Case "badge"
                Dim id = ids(0)
                route += $"?badgeId={id}"
            Case "badgeRule"
                Dim badgeId = ids(0)
                Dim ruleId = ids(1)
                route += $"?badgeId={badgeId}&ruleId={ruleId}"
            Case "accessRule"
                Dim ruleId = ids(0)
                route += $"?ruleId={ruleId}"
        End Select
        Return route
    End Function

    ''' <summary>
    ''' type serves both as the path segment and as the query selector, so {5, 9} with badgeRule
    ''' requests /CALLARELApi/api/XPEIntegration/badgeRule?badgeId=5&amp;ruleId=9. obj is set only
    ''' when data holds exactly one element; zero or several matches still return True with obj
    ''' unchanged.
    ''' </summary>
    Public Function GenericGetObjectByIDs(ids As List(Of Integer), type As String, ByRef obj As JObject, ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Dim dataArray As JArray = Nothing
        Try
            Dim sRoute As String = If(m_bMockServer, "", API_BASE_ROUTE)
            sRoute += $"/{type}"
            sRoute &= BuildQueryParams(ids, type)

            Dim response As HttpResponseMessage = SendRequest(HttpMethod.Get, sRoute, sErr, False, Nothing)
            If response Is Nothing Then
                Return False
            End If

            If response.StatusCode = HttpStatusCode.OK Then
                bRet = True
                Dim parsedObj = JsonConvert.DeserializeObject(Of JObject)(response.Content.ReadAsStringAsync().GetAwaiter().GetResult(), settings)
                dataArray = parsedObj("data")
                If IsNothing(dataArray) = False AndAlso dataArray.Count = 1 Then
                    obj = dataArray(0)
                End If
            Else
                ParseAPIResponse(response, sErr)
            End If
        Catch ex As Exception
            ' bRet stays False here, and sErr names the requested type.
            sErr = $"Exception in get {type}: " & GetExceptionText(ex, 25)
        End Try
        Return bRet
    End Function
End Class
