' Converts event JSON from the access-control server into badge activity records, and wraps the
' REST and MySQL access the data manager uses. MapActivityData resolves each event's user, reader
' and event type against lookup tables supplied by the caller, and returns Nothing for events it
' does not score. The REST helpers all take the same per-instance RestClient from
' GetRestClientWithCookiesForEvent and share the fields m_sBsSessionID, m_sSessionCookie and
' m_timeoutSession. GetBioStarAPILogin has to succeed first, because it stores the session ID that
' later requests send in the bs-session-id header. It also starts a timer that keeps the session
' alive by calling RenewSession.
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports MySqlConnector
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports DataManagerBase
Imports System.Net.Security
Imports System.Net

Partial Public Class BioStarDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' htUsers holds UserData keyed by the external ID prefix plus the server's user ID, htBadges
    ''' holds BadgeData values, and each dtReaders row describes a door with its entry and exit
    ''' reader keys and two zones. If an exception is thrown, it is logged and whatever eventData
    ''' held at that moment is returned, so a partly filled record can come back.
    ''' </summary>
    Public Function MapActivityData(ByVal jsonObject As JObject, ByVal htUsers As Hashtable, ByVal htBadges As Hashtable, ByVal dtReaders As DataTable) As BaseData
        Dim eventData As ActivityData = Nothing

        'This function parses incoming events and generates them into the return data of ActivityData.

        Try
            If jsonObject IsNot Nothing Then
                ' -1 marks a value the event did not supply, and it still flows into the lookup
                ' keys and external_id. For example, a missing user gives the key prefix & "-1".
                Dim readerID As Integer = -1
                Dim userId As Integer = -1
                Dim badgeId As Integer = -1
                Dim iEventTypeID As Integer = -1
                Dim sEventType As String = ""
                Dim JDevice, JUser, JEvent As JObject

                JDevice = Nothing
                JUser = Nothing
                JEvent = Nothing

                ' Each section accepts either the plain key or its _id variant. The value must be
                ' a JSON object, because CType to JObject throws on a bare number and control then
                ' goes to the Catch.
                If jsonObject.ContainsKey("device") Then
                    JDevice = CType(jsonObject("device"), JObject)
                ElseIf jsonObject.ContainsKey("device_id") Then
                    JDevice = CType(jsonObject("device_id"), JObject)
                End If


                If JDevice IsNot Nothing Then
                    ' The device id is the reader key that is matched against dtReaders below.
                    readerID = NullToInteger(JDevice("id"), -1)
                    Dim tmp As String = NullToString(JDevice("name"), "")
                End If

                If jsonObject.ContainsKey("user") Then
                    JUser = CType(jsonObject("user"), JObject)

                ElseIf jsonObject.ContainsKey("user_id") Then
                    JUser = CType(jsonObject("user_id"), JObject)
                End If

                If JUser IsNot Nothing Then
                    ' The user's ID is read from user_id inside the user object, not from an id
                    ' field.
                    userId = NullToInteger(JUser("user_id"), -1)

                    If JUser.ContainsKey("name") Then
                        Dim tmpName As String = NullToString(JUser("name"), "")
                    End If
                End If

                If jsonObject.ContainsKey("event_type") Then
                    JEvent = CType(jsonObject("event_type"), JObject)
                ElseIf jsonObject.ContainsKey("event_type_id") Then
                    JEvent = CType(jsonObject("event_type_id"), JObject)
                End If

                If JEvent IsNot Nothing Then
                    ' code is the numeric event type that is tested against the
                    ' EventTypesAccessGranted and EventTypesAccessDenied enums at the end.
                    iEventTypeID = NullToInteger(JEvent("code"), -1)

                    If JEvent.ContainsKey("name") Then 'presently, use name only reliably given in base event data rather than cross-referencing types table
                        sEventType = NullToString(JEvent("name"), "")
                    End If

                End If

                ' The record is created before any lookup, so from here on a missing user or
                ' reader leaves default field values rather than a Nothing result.
                eventData = New BadgeActivityData


                If htUsers IsNot Nothing Then
                    ' The key joins GetExternalIDPrefix() with the numeric ID, for example prefix
                    ' & "42" for user 42. user_name is built as last name, a comma, then first
                    ' name, so a missing first name gives "Smith, ".
                    If htUsers.ContainsKey(GetExternalIDPrefix() & userId.ToString) Then
                        Dim u As New UserData
                        u = htUsers.Item(GetExternalIDPrefix() & userId.ToString)
                        If u IsNot Nothing Then
                            eventData.user_id = u.id
                            eventData.user_name = NullToString(u.last_name, "") & ", " & NullToString(u.first_name, "")
                        End If
                    End If
                End If

                If dtReaders IsNot Nothing Then
                    ' The reader is looked up first as a door's exit reader, and only the first
                    ' matching row is used. For an exit, the start zone comes from zone_2 and the
                    ' end zone from zone_1, which is the reverse of the entry case below.
                    Dim sFilt As String = "exitReader = '" & GetExternalIDPrefix() & readerID.ToString & "'"
                    Dim R As DataRow() = dtReaders.Select(sFilt)
                    If R.Length > 0 Then
                        eventData.reader_id = NullToInteger(R(0)("exitReaderId"), -1)
                        eventData.reader_name = NullToString(R(0)("exitReaderName"), "")
                        eventData.door_id = NullToInteger(R(0)("doorId"), -1)
                        eventData.zone_start_id = NullToInteger(R(0)("zone_2_id"), -1)
                        eventData.zone_end_id = NullToInteger(R(0)("zone_1_id"), -1)
                        eventData.zone_start_name = NullToString(R(0)("zone_2_name"), "")
                        eventData.zone_end_name = NullToString(R(0)("zone_1_name"), "")
                    Else
                        ' As a fallback, the same key is tried as an entry reader, which maps
                        ' start to zone_1 and end to zone_2. If neither lookup matches, the
                        ' reader, door and zone fields keep their defaults.
                        sFilt = "entryReader = '" & GetExternalIDPrefix() & readerID.ToString & "'"
                        R = dtReaders.Select(sFilt)
                        If R.Length > 0 Then
                            eventData.reader_id = NullToInteger(R(0)("entryReaderId"), -1)
                            eventData.reader_name = NullToString(R(0)("entryReaderName"), "")
                            eventData.door_id = NullToInteger(R(0)("doorId"), -1)
                            eventData.zone_start_id = NullToInteger(R(0)("zone_1_id"), -1)
                            eventData.zone_end_id = NullToInteger(R(0)("zone_2_id"), -1)
                            eventData.zone_start_name = NullToString(R(0)("zone_1_name"), "")
                            eventData.zone_end_name = NullToString(R(0)("zone_2_name"), "")
                        End If
                    End If
                Else
                    ' A warning is logged only when the table itself is missing; a reader ID with
                    ' no matching row is not logged.
                    RaiseLoggedEvent("Cannot map reader!!", LOG_TYPE.WARNING)
                End If


                ' htBadges must not be Nothing at this point, or the loop throws and the Catch
                ' returns the partial record. The first badge whose user_id equals the resolved
                ' user wins, in Hashtable enumeration order, which is unspecified. If no user was
                ' found, eventData.user_id still holds its default and is compared as it is.
                If eventData.badge_id < 1 Then
                    'We only get a user ID... We have to find the user's badge number from our loaded list.
                    For Each b As BadgeData In htBadges.Values
                        If b.user_id = eventData.user_id Then
                            eventData.badge_no = b.badge_no
                            eventData.badge_id = b.id
                            Exit For
                        End If
                    Next
                End If

                eventData.notes = sEventType

                ' The JToken is converted to a nullable Date, so a missing datetime key yields
                ' Nothing and leaves timestamp at its default. A parsed value of Unspecified kind
                ' is treated as local time when it is converted to UTC.
                Dim tLastEventTime As Date? = CType(jsonObject("datetime"), Date?)
                If tLastEventTime.HasValue Then
                    Dim tDateTime As Date = NullToDate(tLastEventTime).ToUniversalTime
                    eventData.timestamp = tDateTime
                End If

                ' external_id joins user, UTC timestamp ticks and reader, so user 42 at reader 7
                ' gives "42_<ticks>_7". Two events from the same user and reader at the same
                ' instant produce the same ID.
                eventData.external_id = userId & "_" & eventData.timestamp.Ticks & "_" & readerID
                Select Case iEventTypeID
                    ' These two codes are dropped even though each belongs to one of the granted
                    ' or denied enums, so this case must stay ahead of the IsDefined checks.
                    Case EventTypesAccessGranted.TA_DOOR_OPEN_BY_EXIT_BUTTON, EventTypesAccessDenied.TA_NOT_USED_TA_NOT_MATCH_AUTH_MODE
                        'Weird.. code can come up with door changing to lock, etc. which has no score.. So let's not score this.
                        eventData = Nothing
                    Case Else
                        ' Every other code is classified by the enum that defines it. A code that
                        ' neither enum defines makes the method return Nothing.
                        If [Enum].IsDefined(GetType(EventTypesAccessGranted), iEventTypeID) Then
                            eventData.entry_granted = True
                        ElseIf [Enum].IsDefined(GetType(EventTypesAccessDenied), iEventTypeID) Then
                            eventData.entry_granted = False

                        Else
                            eventData = Nothing 'We have a readerID... But it's not an event we care about.

                        End If
                End Select
            Else
                'Invalid data.
                eventData = Nothing
            End If
        Catch ex As Exception
            ' Only the exception message is logged, not the stack or the event content.
            RaiseLoggedEvent("Error in parsing events " & ex.Message, LOG_TYPE.ERROR)
        End Try

        Return eventData
    End Function

    Private Function BuildBaseAPIRoute(Optional ByVal usessl As Boolean = False) As String


        Return IIf(usessl = True, "https", "http") & "://" & m_sServer & IIf(m_bUseCloud, "", ":" & m_sServerPort) & "/api"




    End Function
    ''' <summary>
    ''' This runs on a thread-pool thread from the renewal timer, which discards both the Boolean
    ''' result and the status text.
    ''' </summary>
    Private Function RenewSession() As Boolean
        'Send off a request for a status info to keep the session live.
        Dim s As String = ""
        Return GetStatus(s)
    End Function

    ''' <summary>
    ''' Posts the serialized credentials to sAPIRoute and, on success, keeps whichever session token
    ''' the server returns. The token comes from the first cookie if there is one; otherwise it
    ''' comes from the bs-session-id header, and the Keep-Alive header supplies the session timeout.
    ''' </summary>
    Private Function GetBioStarAPILogin(ByVal sAPIRoute As String, Optional ByVal bEvents As Boolean = False) As Boolean
        Dim bOK As Boolean = False

        Dim sw As New Stopwatch
        sw.Start()

        Dim auth As Object

        auth = New BioStarSSLLogin(m_sUserName, m_sPassword)


        Dim client1 As RestClient = CType(GetRestClientWithCookiesForEvent(), RestClient)
        Dim request1 As New RestRequest(sAPIRoute, Method.POST)
        request1.AddHeader(HDR_USER_AGENT, m_sUserAgent)

        Dim JSON_LOGIN As String = JsonConvert.SerializeObject(auth)
        request1.AddJsonBody(JSON_LOGIN)

        If m_bOverlyVerboseAPIData Then
            RaiseLoggedEvent("API Query for " & sAPIRoute, LOG_TYPE.DEBUG)
        End If
        Dim resp1 As IRestResponse = client1.Execute(request1)

        If resp1.IsSuccessful Then
            bOK = True
            Dim headers As IList(Of Parameter) = resp1.Headers
            ' When a cookie is present, the header branch is skipped. m_timeoutSession is then not
            ' updated, and no renewal timer starts unless an earlier login set the timeout.
            If resp1.Cookies.Count > 0 Then
                m_sSessionCookie = resp1.Cookies(0).Value
            ElseIf resp1.Headers.Count > 0 Then
                Dim sess = resp1.Headers.FirstOrDefault(Function(h) h.Name = "bs-session-id")
                If sess IsNot Nothing Then
                    m_sBsSessionID = sess.Value.ToString
                End If

                Dim sessalive = resp1.Headers.FirstOrDefault(Function(h) h.Name = "Keep-Alive")
                If sessalive IsNot Nothing AndAlso sessalive.Value IsNot Nothing Then
                    Dim sessstring = sessalive.Value.ToString

                    If sessstring.Contains("=") Then
                        ' Takes the text after the first '=', so "timeout=20" gives 20.
                        ' NullToInteger is passed -1 as the fallback for text that does not
                        ' convert.
                        m_timeoutSession = NullToInteger(sessstring.Split("=")(1), -1)


                    End If
                End If

            End If
            If m_bOverlyVerboseAPIData Then
                RaiseLoggedEvent("Logged in (" & sw.ElapsedMilliseconds & "ms):" & vbCrLf & resp1.Content, LOG_TYPE.DEBUG)
            End If

            'start an apac session renewal timer to run at 1/3 of the timeout so we don't get flagged as disconnected
            If tmr_APISessionRenew Is Nothing AndAlso m_timeoutSession > 0 Then
                ' The timeout is treated as minutes: a timeout of 20 gives 20 × 60000 / 3 = 400000
                ' ms, about 6.7 minutes between renewals. The timer is created only once, so a
                ' later login with a different timeout keeps the first period.
                Dim renewalTime As Integer = CInt((m_timeoutSession * 60000) / 3)
                tmr_APISessionRenew = New Threading.Timer(Sub(o) RenewSession(), Nothing, renewalTime, renewalTime)
            End If
        Else
            ' The log line is assembled from the status, then the transport error message and the
            ' exception text when present, and the method returns False.
            Dim sErr As String = "Error Getting API Data: " & resp1.StatusDescription & " : " & resp1.StatusDescription
            If Not String.IsNullOrEmpty(resp1.ErrorMessage) Then
                sErr &= vbCrLf & resp1.ErrorMessage
            End If
            If resp1.ErrorException IsNot Nothing Then
                sErr &= vbCrLf & GetExceptionText(resp1.ErrorException, 25)
            End If
            RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
            bOK = False
        End If

        Return bOK

    End Function

    ''' <summary>
    ''' Posts a search body that the caller has already serialized, and returns the parsed response
    ''' or Nothing after an HTTP failure. A successful response whose body is not JSON makes
    ''' JObject.Parse throw to the caller.
    ''' </summary>
    Private Function GetBioStarAPIEvents(ByVal sAPIRoute As String, ByVal eventSearchData As String) As JObject
        Dim sw As New Stopwatch

        sw.Start()

        Dim client1 As RestClient = CType(GetRestClientWithCookiesForEvent(), RestClient)
        Dim request1 As New RestRequest(sAPIRoute, Method.POST)
        request1.AddHeader(HDR_USER_AGENT, m_sUserAgent)
        request1.AddHeader("bs-session-id", m_sBsSessionID)

        request1.AddJsonBody(eventSearchData)

        If m_bOverlyVerboseAPIData Then
            RaiseLoggedEvent("API Query for " & sAPIRoute, LOG_TYPE.DEBUG)
        End If
        Dim resp1 As IRestResponse = client1.Execute(request1)
        Dim JSONObject As JObject = Nothing

        If resp1.IsSuccessful Then
            Dim headers As IList(Of Parameter) = resp1.Headers
            If resp1.Cookies.Count > 0 Then
                m_sSessionCookie = resp1.Cookies(0).Value
            ElseIf resp1.Headers.Any(Function(h) h.Name = "bs-session-id") Then
                m_sBsSessionID = CStr(resp1.Headers.First(Function(h) h.Name = "bs-session-id").Value)
            End If
            JSONObject = JObject.Parse(resp1.Content)
            If m_bOverlyVerboseAPIData Then
                RaiseLoggedEvent("Logged in (" & sw.ElapsedMilliseconds & "ms):" & vbCrLf & resp1.Content, LOG_TYPE.DEBUG)
            End If
        Else
            Dim sErr As String = "Error Getting API Data: " & resp1.StatusDescription & " : " & resp1.StatusDescription
            If Not String.IsNullOrEmpty(resp1.ErrorMessage) Then
                sErr &= vbCrLf & resp1.ErrorMessage
            End If
            If resp1.ErrorException IsNot Nothing Then
                sErr &= vbCrLf & GetExceptionText(resp1.ErrorException, 25)
            End If
            RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
        End If
        Return JSONObject
    End Function

    ''' <summary>
    ''' Returns only whether the POST succeeded. The response body is logged in verbose mode but is
    ''' not parsed.
    ''' </summary>
    Public Function PostAddBioStarDevice(ByVal sAPIRoute As String, ByVal addDeviceData As String) As Boolean
        Dim bOK As Boolean = False
        Dim sw As New Stopwatch
        sw.Start()
        Dim client1 As RestClient = CType(GetRestClientWithCookiesForEvent(), RestClient)
        Dim request1 As New RestRequest(sAPIRoute, Method.POST)

        request1.AddHeader(HDR_USER_AGENT, m_sUserAgent)
        request1.AddHeader("bs-session-id", m_sBsSessionID)

        request1.AddJsonBody(addDeviceData)

        If m_bOverlyVerboseAPIData Then
            RaiseLoggedEvent("API Query for " & sAPIRoute, LOG_TYPE.DEBUG)
        End If
        Dim resp1 As IRestResponse = client1.Execute(request1)

        If resp1.IsSuccessful Then
            bOK = True
            Dim headers As IList(Of Parameter) = resp1.Headers
            If resp1.Cookies.Count > 0 Then
                m_sSessionCookie = resp1.Cookies(0).Value
            ElseIf resp1.Headers.Count > 0 Then
                ' This takes the second header by position rather than looking up bs-session-id by
                ' name, so the stored value depends on the order of the response headers.
                m_sBsSessionID = CStr(resp1.Headers(1).Value)
            End If
            If m_bOverlyVerboseAPIData Then
                RaiseLoggedEvent("Logged in (" & sw.ElapsedMilliseconds & "ms):" & vbCrLf & resp1.Content, LOG_TYPE.DEBUG)
            End If
        Else
            Dim sErr As String = "Error Posting API Data: " & resp1.StatusDescription & " : " & resp1.StatusDescription
            If Not String.IsNullOrEmpty(resp1.ErrorMessage) Then
                sErr &= vbCrLf & resp1.ErrorMessage
            End If
            If resp1.ErrorException IsNot Nothing Then
                sErr &= vbCrLf & GetExceptionText(resp1.ErrorException, 25)
            End If
            RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
            bOK = False
        End If
        Return bOK
    End Function

    ''' <summary>
    ''' When m_bIgnoreSSLErrors is set, this is assigned as the certificate validation callback, and
    ''' returning True accepts every server certificate.
    ''' </summary>
    Public Function IgnoreSSL() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The Static locals keep one client and one cookie jar per instance across calls, so cookies
    ''' from a login are sent on later requests. BaseUrl is reset on every call, so a changed
    ''' server, port or cloud setting takes effect without rebuilding the client.
    ''' </summary>
    Private Function GetRestClientWithCookies(Optional ByVal bEvents As Boolean = False) As IRestClient
        Static authClient As RestClient = Nothing
        Static authCookieJar As Net.CookieContainer = New Net.CookieContainer


        If authClient Is Nothing Then
            authClient = New RestClient(BuildBaseAPIRoute)
            authClient.CookieContainer = authCookieJar
            authClient.Timeout = -1 'never time out

            ' The SSL flag is read only when the client is first built, so changing
            ' m_bIgnoreSSLErrors afterwards does not affect this client.
            If m_bIgnoreSSLErrors Then
                authClient.RemoteCertificateValidationCallback = AddressOf IgnoreSSL
            End If


        End If
        authClient.BaseUrl = New Uri(BuildBaseAPIRoute)
        Return authClient

    End Function
    ''' <summary>
    ''' Follows the same pattern as GetRestClientWithCookies but with its own client and cookie jar.
    ''' It is always built on the https form of the route.
    ''' </summary>
    Private Function GetRestClientWithCookiesForEvent() As IRestClient
        Static authClientEvent As RestClient = Nothing
        Static authCookieJarEvent As Net.CookieContainer = New Net.CookieContainer


        If authClientEvent Is Nothing Then
            authClientEvent = New RestClient(BuildBaseAPIRoute(True))
            authClientEvent.CookieContainer = authCookieJarEvent
            authClientEvent.Timeout = -1 'never time out

            If m_bIgnoreSSLErrors Then
                authClientEvent.RemoteCertificateValidationCallback = AddressOf IgnoreSSL
            End If


        End If
        authClientEvent.BaseUrl = New Uri(BuildBaseAPIRoute(True))
        Return authClientEvent

    End Function

    ''' <summary>
    ''' Builds a request with no-cache, keep-alive and JSON Accept headers plus the user agent. It
    ''' does not add the bs-session-id header.
    ''' </summary>
    Private Function BuildRestRequest(ByVal sURL As String, Optional ByVal rType As Method = Method.GET) As RestRequest
        Dim request As New RestRequest(sURL, rType)
        request.AddHeader("Connection", "keep-alive")
        request.AddHeader("Pragma", "no-cache")
        request.AddHeader("Cache-Control", "no-cache")
        request.AddHeader("Accept", "application/json")
        request.AddHeader(HDR_USER_AGENT, m_sUserAgent)

        Return request
    End Function

    ''' <summary>
    ''' Sends a GET with the stored session ID and returns the parsed body, or Nothing after logging
    ''' a failure. It depends on an earlier successful login for m_sBsSessionID.
    ''' </summary>
    Private Function GetBioStarAPIData(ByVal sAPIRoute As String) As JObject

        Console.WriteLine("sAPIRoute: " & sAPIRoute)

        Dim sw As New Stopwatch

        sw.Start()

        Dim client1 As RestClient = CType(GetRestClientWithCookiesForEvent(), RestClient)
        Dim request1 As New RestRequest(sAPIRoute, Method.GET)
        request1.AddHeader(HDR_USER_AGENT, m_sUserAgent)
        request1.AddHeader("bs-session-id", m_sBsSessionID)

        If m_bOverlyVerboseAPIData Then
            RaiseLoggedEvent("API Query for " & sAPIRoute, LOG_TYPE.DEBUG)
        End If
        Dim resp1 As IRestResponse = client1.Execute(request1)

        If resp1.IsSuccessful Then
            If m_bOverlyVerboseAPIData Then
                RaiseLoggedEvent("Api Success in (" & sw.ElapsedMilliseconds & "ms):" & vbCrLf & resp1.Content, LOG_TYPE.DEBUG)
            End If

            Return JObject.Parse(resp1.Content)


        Else
            Dim sErr As String = "Error Getting API Data: " & resp1.StatusDescription & " : " & resp1.StatusDescription
            If Not String.IsNullOrEmpty(resp1.ErrorMessage) Then
                sErr &= vbCrLf & resp1.ErrorMessage
            End If
            If resp1.ErrorException IsNot Nothing Then
                sErr &= vbCrLf & GetExceptionText(resp1.ErrorException, 25)
            End If
            RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' With bEvents set, the call is a POST that carries the session header; without it, the call
    ''' is a plain GET with no session header. Success removes every double quote from the body, so
    ''' a JSON string body "ok" comes back as ok, and failure returns an empty string.
    ''' </summary>
    Private Function GetBioStarAPIStringData(ByVal sAPIRoute As String, Optional ByVal bEvents As Boolean = False) As String


        Console.WriteLine("sAPIRoute: " & sAPIRoute)

        Dim sw As New Stopwatch

        sw.Start()
        Dim client1 As RestClient = CType(GetRestClientWithCookiesForEvent, RestClient)
        ' IIf returns Object, so the chosen method is cast back to Method on the next line.
        Dim radio = IIf(bEvents, Method.POST, Method.GET)
        Dim request1 As New RestRequest(sAPIRoute, CType(radio, Method))
        request1.AddHeader(HDR_USER_AGENT, m_sUserAgent)
        If bEvents Then
            request1.AddHeader("bs-session-id", m_sBsSessionID)

        End If
        If m_bOverlyVerboseAPIData Then
            RaiseLoggedEvent("API Query for " & sAPIRoute, LOG_TYPE.DEBUG)
        End If
        Dim resp1 As IRestResponse = client1.Execute(request1)

        If resp1.IsSuccessful Then
            If m_bOverlyVerboseAPIData Then
                RaiseLoggedEvent("Api Success in (" & sw.ElapsedMilliseconds & "ms):" & vbCrLf & resp1.Content, LOG_TYPE.DEBUG)
            End If
            Return resp1.Content.ToString.Replace("""", "")

        Else
            Dim sErr As String = "Error Getting API Data: " & resp1.StatusDescription & " : " & resp1.StatusDescription
            If Not String.IsNullOrEmpty(resp1.ErrorMessage) Then
                sErr &= vbCrLf & resp1.ErrorMessage
            End If
            If resp1.ErrorException IsNot Nothing Then
                sErr &= vbCrLf & GetExceptionText(resp1.ErrorException, 25)
            End If
            RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Only builds the connection object and leaves opening it to the caller, so connection errors
    ''' surface when the caller opens it. Only a MySqlException thrown by the constructor is caught,
    ''' and sErr is left as it was in every other case.
    ''' </summary>
    Public Function ConnectToBioStarDB(ByRef sErr As String) As MySqlConnection
        Dim sConnString As String = "server=" + m_sDbserver + ";port=" + m_sDbport + ";uid=" + m_sDbuser + ";pwd=" + m_sDbpassword + ";database=" + m_sDbName

        Try
            Return New MySqlConnection(sConnString)
        Catch e As MySqlException
            sErr = "Failed to connect to Biostar due to error: " + vbCrLf + GetExceptionText(e, 25)
            Return Nothing
        End Try

    End Function

End Class
