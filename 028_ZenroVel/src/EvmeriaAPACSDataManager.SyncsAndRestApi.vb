' Runs the table syncs against the APACS REST API and manages the API session those syncs depend
' on. Each sync entry point first makes sure a session exists, then calls the per-table update
' steps in a fixed order and stops at the first step that fails. Every request builds a fresh
' RestSharp client with basic authentication and sends the user agent, a Base64 credential header
' and the current session header. BeginSession reuses a session key kept in the settings table,
' checks it with the heartbeat route and logs in again when it is gone, while login and logout
' write the key back to the settings and raise a state-change event. Failed calls are logged, and
' in verbose mode their JSON error body is parsed into the error classes of the API namespace.
Imports System.Net
Imports System.Net.Security
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports ZenroVel.Evmeria.APACS.API
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities.modGeneral
Imports RestSharp
Imports DataManagerBase

Partial Public Class EvmeriaAPACSDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Header names shared by the requests below; the session header is also read back from the
    ''' login response to capture the new session key.
    ''' </summary>
    Private Const HDR_APACS_AUTH As String = "Apacs.Auth"
    Private Const HDR_USER_AGENT As String = "User-Agent"
    Private Const HDR_APACS_SESSION As String = "Apacs.Session"

#Region "Tabel Updates"
    ''' <summary>
    ''' Runs the partial sync: companies (when enabled), groups, readers, zones, timezones,
    ''' intervals, holidays, group-reader-timezones and badge types, in that order, with no user,
    ''' badge or picture pass. bSuccess starts True, so when a session key is already held the login
    ''' is skipped and the chain runs, and each step runs only if every earlier one returned True.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        RaiseLoggedEvent("Partial Table Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.INFORMATION)
        Dim sSubAction As String = ""
        Dim bSuccess As Boolean = True
        Dim oGroupData As New List(Of BaseData)
        Dim oUserGroupData As New List(Of BaseData)
        Dim oUserData As New List(Of BaseData)
        Dim oBadgeData As New List(Of BaseData)
        Dim oZoneData As New List(Of BaseData)

        ' The lock keeps concurrent syncs from logging in at the same time; only the check and the
        ' login are inside it, and the updates run outside.
        SyncLock m_oSessionLock
            If m_sSessionKey = "" Then
                bSuccess = BeginSession(sSubAction)
            End If
        End SyncLock

        If bSuccess Then
            ' With company pulling off this step is skipped and bSuccess stays True, so the chain
            ' goes on.
            If m_bPullCompanies Then
                bSuccess = UpdateCompanies()
            End If

            If bSuccess Then
                bSuccess = UpdateGroups(oGroupData) 'Partial definately needs the groups, as they are used to filter what the user will be able to interact with
            End If

            If bSuccess Then
                bSuccess = UpdateReaders(oUserData, oBadgeData)
            End If

            If bSuccess Then
                bSuccess = UpdateZones(oZoneData)
            End If

            If bSuccess Then
                bSuccess = UpdateTimeZones()
            End If

            If bSuccess Then
                bSuccess = UpdateTimeZonesIntervals()
            End If

            If bSuccess Then
                bSuccess = UpdateHolidays()
            End If

            If bSuccess Then
                bSuccess = UpdateGroupReadersTimeZones()
            End If

            If bSuccess Then
                bSuccess = UpdateBadgeTypes()
            End If
        End If

        RaiseLoggedEvent("Partial Table Update Finish:  " & Now.ToLongTimeString, LOG_TYPE.INFORMATION)

        Return bSuccess
    End Function
    ''' <summary>
    ''' Runs the full sync: the same steps as the partial one, plus users before badge types, then
    ''' badges with user groups and, when picture download is on, pictures. The first step that
    ''' returns False stops all later ones and becomes the result.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        RaiseLoggedEvent("Full Table Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.INFORMATION)
        Dim sSubAction As String = ""
        Dim bSuccess As Boolean = True
        Dim oGroupData As New List(Of BaseData)
        ' oUserData is one list object passed to both UpdateUsers and UpdatePictures, so whatever
        ' UpdateUsers adds to it is what UpdatePictures receives.
        Dim oUserData As New List(Of BaseData)
        Dim oUserGroupData As New List(Of BaseData)
        Dim oBadgeData As New List(Of BaseData)
        Dim oPictureData As New List(Of BaseData)
        Dim oZoneData As New List(Of BaseData)

        SyncLock m_oSessionLock
            If m_sSessionKey = "" Then
                bSuccess = BeginSession(sSubAction)
            End If
        End SyncLock

        If bSuccess Then
            If m_bPullCompanies Then
                bSuccess = UpdateCompanies()
            End If

            If bSuccess Then
                bSuccess = UpdateGroups(oGroupData)
            End If

            If bSuccess Then
                bSuccess = UpdateReaders(oBadgeData, oPictureData)
            End If

            If bSuccess Then
                bSuccess = UpdateZones(oZoneData)
            End If

            If bSuccess Then
                bSuccess = UpdateTimeZones()
            End If

            If bSuccess Then
                bSuccess = UpdateTimeZonesIntervals()
            End If

            If bSuccess Then
                bSuccess = UpdateHolidays()
            End If

            If bSuccess Then
                bSuccess = UpdateGroupReadersTimeZones()
            End If

            If bSuccess Then
                bSuccess = UpdateUsers(oUserData)
            End If

            If bSuccess Then
                bSuccess = UpdateBadgeTypes()
            End If

            If bSuccess Then
                bSuccess = UpdateBadgesAndUserGroups()
            End If

            ' Pictures run last and only when m_bDownloadPictures is set; with it off the result
            ' is whatever the badge step returned.
            If bSuccess AndAlso m_bDownloadPictures Then
                bSuccess = UpdatePictures(oUserData)
            End If
        End If

        RaiseLoggedEvent("Full Table Update Finish:  " & Now.ToLongTimeString, LOG_TYPE.INFORMATION)

        Return bSuccess
    End Function

    ''' <summary>
    ''' Refreshes a single list chosen by listName, after the same session check as the syncs.
    ''' Unsupported lists return False with sErr naming the list, while disabled companies or
    ''' pictures only log a message and leave bSuccess True.
    ''' </summary>
    Public Overrides Function UpdateSingleTable(ByVal sender As Object, ByVal listName As DataManagerBase.modDataManagerEnums.LISTS, ByVal bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean
        Dim bSuccess As Boolean = False

        SyncLock m_oSessionLock
            If m_sSessionKey = "" Then
                bSuccess = BeginSession(sErr)
            End If
        End SyncLock

        If bSuccess Then
            Select Case listName
                Case DataManagerBase.modDataManagerEnums.LISTS.COMPANIES
                    If m_bPullCompanies Then
                        bSuccess = UpdateCompanies()
                    Else
                        RaiseLoggedEvent("Pulling companies is disabled", LOG_TYPE.INFORMATION)
                    End If
                Case DataManagerBase.modDataManagerEnums.LISTS.ACTIVITIES
                    bSuccess = UpdateActivities(sender)
                Case DataManagerBase.modDataManagerEnums.LISTS.GROUPS
                    Dim oGroupData As New List(Of BaseData)
                    bSuccess = UpdateGroups(oGroupData)
                Case DataManagerBase.modDataManagerEnums.LISTS.READERS
                    Dim oUserGroupData As New List(Of BaseData)
                    Dim oZoneData As New List(Of BaseData)
                    bSuccess = UpdateReaders(oUserGroupData, oZoneData)
                Case DataManagerBase.modDataManagerEnums.LISTS.USERS
                    Dim oUserData As New List(Of BaseData)
                    bSuccess = UpdateUsers(oUserData)
                Case DataManagerBase.modDataManagerEnums.LISTS.BADGES
                    bSuccess = UpdateBadges()
                Case DataManagerBase.modDataManagerEnums.LISTS.ZONES
                    Dim oZoneData As New List(Of BaseData)
                    bSuccess = UpdateZones(oZoneData)
                Case DataManagerBase.modDataManagerEnums.LISTS.GROUPS_READERS
                    bSuccess = UpdateGroupReadersTimeZones()
                Case DataManagerBase.modDataManagerEnums.LISTS.GROUPS_USERS
                    bSuccess = UpdateUserGroups()
                Case DataManagerBase.modDataManagerEnums.LISTS.TIMEZONES
                    bSuccess = UpdateTimeZones()
                Case DataManagerBase.modDataManagerEnums.LISTS.TIMEZONE_INTERVALS
                    bSuccess = UpdateTimeZonesIntervals()
                Case DataManagerBase.modDataManagerEnums.LISTS.HOLIDAYS
                    bSuccess = UpdateHolidays()
                Case DataManagerBase.modDataManagerEnums.LISTS.PICTURES
                    If m_bDownloadPictures Then
                        Dim oData As New List(Of BaseData)
                        ' Without a user sync in this call, the picture targets are rebuilt from
                        ' live users that have both an external ID and external data.
                        Dim sql As String = "SELECT id, external_id, external_data FROM users WHERE external_id IS NOT NULL AND external_data IS NOT NULL AND deleted_at IS NULL"
                        Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sql, Nothing, Nothing, "")
                        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                            For Each row As DataRow In dt.Rows
                                Dim oDataElement As New UserData

                                ' Null columns fall back to -1 and an empty string, although the
                                ' query already excludes null external IDs and data.
                                oDataElement.id = NullToInteger(row("id"), -1)
                                oDataElement.external_id = NullToString(row("external_id"), "")
                                oDataElement.external_data = NullToString(row("external_data"), "")

                                oData.Add(oDataElement)
                            Next
                        End If
                        ' UpdatePictures gets the list built above, which is empty when no user
                        ' row qualifies.
                        bSuccess = UpdatePictures(oData)
                    Else
                        RaiseLoggedEvent("Download pictures is disabled", LOG_TYPE.INFORMATION)
                    End If
                ' Any other LISTS value lands here and is reported back through sErr as the fixed
                ' text followed by the enum name.
                Case Else
                    bSuccess = False
                    sErr = "Single Table Update not supported for " & listName.ToString
            End Select
        End If
        Return bSuccess
    End Function
#End Region

    ''' <summary>
    ''' Checks connectivity with a login followed by an immediate logout, so success means a session
    ''' was begun and then ended.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = False

        SyncLock m_oSessionLock
            If m_sSessionKey = "" Then
                bSuccess = BeginSession(sErr)
            End If
        End SyncLock

        If bSuccess Then
            bSuccess = EndSession(sErr)
        End If

        Return bSuccess
    End Function

#Region "REST API Operations"
    Private Function BuildBaseAPIRoute() As String
        Return (IIf(m_bUseSsl, "https", "http") & "://" & m_sServer & IIf(String.IsNullOrEmpty(m_sServerPort), "", ":" & m_sServerPort) & "/api")
    End Function

    ''' <summary>
    ''' A new client is built for every request, carrying basic authentication from the stored user
    ''' name and password; the certificate callback is replaced only when m_bIgnoreSSLErrors is set,
    ''' otherwise the default validation applies.
    ''' </summary>
    Private Function BuildRestClient() As IRestClient
        Dim oRestClient = New RestClient(BuildBaseAPIRoute)
        oRestClient.Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(m_sUserName, m_sPassword)

        If m_bIgnoreSSLErrors Then
            oRestClient.RemoteCertificateValidationCallback = AddressOf IgnoreSSL
        End If

        Return oRestClient
    End Function

    ''' <summary>
    ''' Used as the certificate callback when SSL errors are to be ignored; returning True accepts
    ''' every server certificate regardless of chain or policy errors.
    ''' </summary>
    Public Function IgnoreSSL() As Boolean
        Return True
    End Function

    Private Function AcceptAllCertifications(ByVal sender As Object, ByVal certification As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return True
    End Function

    Private Function RejectUnsignedCertifications(ByVal sender As Object, ByVal certification As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Performs an authenticated GET on a route below /api and parses the body as a JSON object.
    ''' Returns Nothing on any unsuccessful response, which callers treat as a failed lookup; a
    ''' successful body that is not a JSON object makes JObject.Parse throw to the caller.
    ''' </summary>
    Private Function GetEvmeriaAPIData(sAPIRoute As String) As JObject
        If m_bOverlyVerboseAPIData Then
            RaiseLoggedEvent("API Query for " & sAPIRoute, LOG_TYPE.DEBUG)
        End If
        ' The stopwatch only feeds the timings shown in verbose log messages.
        Dim oStopWatch As Stopwatch = New Stopwatch()
        oStopWatch.Start()

        Dim oRestClient As RestClient = BuildRestClient()

        ' Redirects are not followed, so a 3xx answer is returned as is and, not being successful,
        ' yields Nothing.
        oRestClient.FollowRedirects = False

        Dim oRestRequest As RestRequest = New RestRequest(sAPIRoute, RestSharp.Method.GET)
        oRestRequest.AddHeader(HDR_USER_AGENT, m_sUserAgent)
        oRestRequest.AddHeader(HDR_APACS_SESSION, m_sApacsSession)
        ' The auth header carries the UTF-8 bytes of the user name, a colon and the password,
        ' Base64 encoded, in the same form as the basic authentication already set on the client.
        oRestRequest.AddHeader(HDR_APACS_AUTH, Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(String.Format("{0}:{1}", m_sUserName, m_sPassword))))

        Dim oResponse As IRestResponse = oRestClient.Execute(oRestRequest)

        If oResponse.IsSuccessful Then
            If m_bOverlyVerboseAPIData Then
                ' Image responses are logged with their timing only; the body is left out of the
                ' log.
                If (sAPIRoute.Contains("cardholderimage")) Then
                    RaiseLoggedEvent("Api Success in (" & oStopWatch.ElapsedMilliseconds & "ms):", LOG_TYPE.DEBUG)
                Else
                    RaiseLoggedEvent("Api Success in (" & oStopWatch.ElapsedMilliseconds & "ms):" & vbCrLf & oResponse.Content, LOG_TYPE.DEBUG)
                End If
            End If

            Return JObject.Parse(oResponse.Content)
        Else
            ' Error details and the parsed error body are logged only in verbose mode; otherwise
            ' the failure shows only through the Nothing result.
            If m_bOverlyVerboseAPIData Then
                Dim sDetails As String = "Error Getting API Data: " + oResponse.StatusDescription
                If Not String.IsNullOrEmpty(oResponse.ErrorMessage) Then
                    sDetails += vbCrLf + oResponse.ErrorMessage
                End If
                If Not oResponse.ErrorException Is Nothing Then
                    sDetails += vbCrLf + GetExceptionText(oResponse.ErrorException, 25)
                End If
                RaiseLoggedEvent(sDetails, LOG_TYPE.ERROR)
                HandleApiError(oResponse)
            End If

            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Logs a failed response's JSON body in the API's error shape. It first reads the body as
    ''' TApException; when ErrorCode is absent it reads it again as TApExceptionInfo. Both are
    ''' logged through their ToString, which puts indented JSON on its own line, and empty or
    ''' whitespace bodies log nothing.
    ''' </summary>
    Protected Sub HandleApiError(response As IRestResponse)
        Dim content As String = response.Content
        If (Not String.IsNullOrWhiteSpace(content)) Then

            Dim err As TApException = JsonConvert.DeserializeObject(Of TApException)(content)

            If (err.ErrorCode IsNot Nothing) Then
                RaiseLoggedEvent("API Error : " & err.ToString(), LOG_TYPE.ERROR)
            Else
                Dim errInfo As TApExceptionInfo = JsonConvert.DeserializeObject(Of TApExceptionInfo)(content)
                RaiseLoggedEvent("API Error : " & errInfo.ToString(), LOG_TYPE.ERROR)
            End If
        End If
    End Sub

    ''' <summary>
    ''' POSTs a JSON body and maps the outcome to an activity state: ACK on success, ERR for 500,
    ''' 404 and 401 with a message for the user, and STARTED with sErr set to the numeric status and
    ''' body for any other failure, so a 503 gives "503", a line feed, then the body.
    ''' </summary>
    Private Function PostEvmeriaAPIData(sAPIRoute As String, sJsonBody As String, ByRef sErr As String) As ACTIVITY_RESULT
        Dim eResult As ACTIVITY_RESULT = ACTIVITY_RESULT.STARTED
        RaiseLoggedEvent("Posting data to APACS server", LOG_TYPE.DEBUG)
        If m_bOverlyVerboseAPIData Then
            RaiseLoggedEvent("API Query for " & sAPIRoute, LOG_TYPE.DEBUG)
        End If
        Dim oStopWatch As Stopwatch = New Stopwatch()
        oStopWatch.Start()

        Dim oRestClient As RestClient = BuildRestClient()

        oRestClient.FollowRedirects = False

        Dim oRestRequest As RestRequest = New RestRequest(sAPIRoute, RestSharp.Method.POST)
        oRestRequest.AddHeader(HDR_USER_AGENT, m_sUserAgent)
        oRestRequest.AddHeader(HDR_APACS_SESSION, m_sApacsSession)
        oRestRequest.AddHeader(HDR_APACS_AUTH, Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(String.Format("{0}:{1}", m_sUserName, m_sPassword))))
        oRestRequest.AddJsonBody(sJsonBody)

        Dim oResponse As IRestResponse = oRestClient.Execute(oRestRequest)

        If oResponse.IsSuccessful Then
            eResult = ACTIVITY_RESULT.ACK
            If m_bOverlyVerboseAPIData Then
                RaiseLoggedEvent("Api Post Success in (" & oStopWatch.ElapsedMilliseconds & "ms):" & vbCrLf & oResponse.Content, LOG_TYPE.DEBUG)
            End If
        Else
            If oResponse.StatusCode = HttpStatusCode.InternalServerError Then
                sErr = "Internal server error"
                eResult = ACTIVITY_RESULT.ERR
            ElseIf oResponse.StatusCode = HttpStatusCode.NotFound Then
                sErr = "Failed to find server, please validate the server IP"
                eResult = ACTIVITY_RESULT.ERR
            ElseIf oResponse.StatusCode = HttpStatusCode.Unauthorized Then
                sErr = "Unauthorized, please validate username and password"
                eResult = ACTIVITY_RESULT.ERR
            Else
                sErr = CInt(oResponse.StatusCode) & vbLf & oResponse.Content
                eResult = ACTIVITY_RESULT.STARTED
            End If
            ' In verbose mode the detailed text replaces the status-specific sErr set above, while
            ' eResult keeps the value chosen from the status code.
            If m_bOverlyVerboseAPIData Then
                Dim sDetails As String = "Error Posting API Data: " + oResponse.StatusDescription + " : " + oResponse.StatusDescription
                If Not String.IsNullOrEmpty(oResponse.ErrorMessage) Then
                    sDetails += vbCrLf + oResponse.ErrorMessage
                End If
                If Not oResponse.ErrorException Is Nothing Then
                    sDetails += vbCrLf + GetExceptionText(oResponse.ErrorException, 25)
                End If

                sErr = sDetails
                HandleApiError(oResponse)
            End If
        End If
        Return eResult


    End Function

    ''' <summary>
    ''' Builds the JSON filter used in the filter query parameter: one expression comparing ppty
    ''' with value by operation, with Start and Count both 0. For example ("Id", "Eq", cardId) gives
    ''' the single-record ID filter the lookups use.
    ''' </summary>
    Public Function GetApiFilterData(ppty As String, operation As String, value As Object) As String
        Dim m = New Evmeria.APACS.API.SimpleFilter With {
            .Start = 0,
            .Count = 0
            }

        Dim exp = New Evmeria.APACS.API.TApExpression With {
            .Property = ppty,
            .Operation = operation,
            .Value = value
            }

        Dim l = New List(Of Evmeria.APACS.API.TApExpression) From {exp}
        m.Expressions = l

        Return JsonConvert.SerializeObject(m)
    End Function

    ''' <summary>
    ''' Logs in with credentials only, without a session header, and on success takes the new
    ''' session key from the Apacs.Session response header.
    ''' </summary>
    Private Function GetEvmeriaAPILogin(ByRef sErr As String, ByRef statusCode As String) As Boolean
        Dim sAPIRoute As String = "/global/permission/login"
        If m_bOverlyVerboseAPIData Then
            RaiseLoggedEvent("API Query for " & sAPIRoute, LOG_TYPE.DEBUG)
        End If

        Dim bSuccess As Boolean = False
        Dim oStopWatch As Stopwatch = New Stopwatch()
        oStopWatch.Start()
        Dim oRestClient As RestClient = BuildRestClient()

        Dim oRestRequest As RestRequest = New RestRequest(sAPIRoute, RestSharp.Method.GET)

        oRestClient.FollowRedirects = False

        oRestRequest.AddHeader(HDR_USER_AGENT, m_sUserAgent)
        oRestRequest.AddHeader(HDR_APACS_AUTH, Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(String.Format("{0}:{1}", m_sUserName, m_sPassword))))

        Dim oResponse As IRestResponse = oRestClient.Execute(oRestRequest)

        ' statusCode is filled for every response, failed or not, before success is checked, so
        ' BeginSession can inspect it after a failed login.
        statusCode = oResponse.StatusCode

        If oResponse.IsSuccessful Then
            bSuccess = True
            If m_bOverlyVerboseAPIData Then
                RaiseLoggedEvent("Logged in (" & oStopWatch.ElapsedMilliseconds & "ms):" & vbCrLf & oResponse.Content, LOG_TYPE.DEBUG)
            End If

            Me.m_sApacsSession = oResponse.Headers.ToList().Find(Function(p) p.Name = HDR_APACS_SESSION).Value.ToString()

            ' The key is stored in the settings table and announced through the state-change
            ' event, so a later BeginSession, which reads this setting first, can reuse it instead
            ' of logging in again.
            m_htSettings("active_session_keys_array") = m_sApacsSession
            RaiseTableStateChangedFromDataManager("active_session_keys_array", m_sApacsSession)


        Else
            Dim sDetails As String = "Error Getting API Data: " + oResponse.StatusDescription + " : " + oResponse.StatusDescription
            If Not String.IsNullOrEmpty(oResponse.ErrorMessage) Then
                sDetails += vbCrLf + oResponse.ErrorMessage
            End If
            If Not oResponse.ErrorException Is Nothing Then
                sDetails += vbCrLf + GetExceptionText(oResponse.ErrorException, 25)
            End If
            RaiseLoggedEvent(sDetails, LOG_TYPE.ERROR)
            bSuccess = False
            ' Only the login failure path copies the details into sErr for the caller.
            sErr = sDetails
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Ends the session given by sessionKey rather than reading the current one, so the caller
    ''' decides which key is closed.
    ''' </summary>
    Public Function GetEvmeriaAPILogout(ByRef sErr As String, sessionKey As String) As Boolean
        Dim sAPIRoute As String = "/global/permission/logout"
        If m_bOverlyVerboseAPIData Then
            RaiseLoggedEvent("API Query for " & sAPIRoute, LOG_TYPE.DEBUG)
        End If

        Dim bSuccess As Boolean = False
        Dim oStopWatch As Stopwatch = New Stopwatch()
        oStopWatch.Start()
        Dim oRestClient As RestClient = BuildRestClient()

        Dim oRestRequest As RestRequest = New RestRequest(sAPIRoute, RestSharp.Method.GET)

        oRestClient.FollowRedirects = False

        oRestRequest.AddHeader(HDR_USER_AGENT, m_sUserAgent)
        oRestRequest.AddHeader(HDR_APACS_AUTH, Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(String.Format("{0}:{1}", m_sUserName, m_sPassword))))
        oRestRequest.AddHeader(HDR_APACS_SESSION, sessionKey)

        Dim oResponse As IRestResponse = oRestClient.Execute(oRestRequest)

        If oResponse.IsSuccessful Then
            bSuccess = True
            If m_bOverlyVerboseAPIData Then
                RaiseLoggedEvent("Logged out (" & oStopWatch.ElapsedMilliseconds & "ms):" & vbCrLf & oResponse.Content, LOG_TYPE.DEBUG)
            End If

            ' On success the stored and announced session key becomes empty, which makes the next
            ' BeginSession log in afresh.
            m_sApacsSession = ""

            m_htSettings("active_session_keys_array") = m_sApacsSession
            RaiseTableStateChangedFromDataManager("active_session_keys_array", m_sApacsSession)
        Else
            Dim sDetails As String = "Error Getting API Data: " + oResponse.StatusDescription + " : " + oResponse.StatusDescription
            If Not String.IsNullOrEmpty(oResponse.ErrorMessage) Then
                sDetails += vbCrLf + oResponse.ErrorMessage
            End If
            If Not oResponse.ErrorException Is Nothing Then
                sDetails += vbCrLf + GetExceptionText(oResponse.ErrorException, 25)
            End If
            RaiseLoggedEvent(sDetails, LOG_TYPE.ERROR)
            bSuccess = False
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Heartbeat for the current session: only a 204 No Content answer counts as alive, so any
    ''' other status, 200 included, is reported as a lost session.
    ''' </summary>
    Private Function GetEvmeriaAPIHereIam(ByRef sErr As String, ByRef statusCode As String) As Boolean
        Dim sAPIRoute As String = "/hereiam"
        If m_bOverlyVerboseAPIData Then
            RaiseLoggedEvent("API Query for " & sAPIRoute, LOG_TYPE.DEBUG)
        End If

        Dim bSuccess As Boolean = False
        Dim oStopWatch As Stopwatch = New Stopwatch()
        oStopWatch.Start()
        Dim oRestClient As RestClient = BuildRestClient()

        Dim oRestRequest As RestRequest = New RestRequest(sAPIRoute, RestSharp.Method.GET)

        oRestClient.FollowRedirects = False

        oRestRequest.AddHeader(HDR_USER_AGENT, m_sUserAgent)
        oRestRequest.AddHeader(HDR_APACS_AUTH, Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(String.Format("{0}:{1}", m_sUserName, m_sPassword))))
        oRestRequest.AddHeader(HDR_APACS_SESSION, m_sApacsSession)

        Dim oResponse As IRestResponse = oRestClient.Execute(oRestRequest)

        statusCode = oResponse.StatusCode

        If oResponse.StatusCode = HttpStatusCode.NoContent Then  '204 
            bSuccess = True
            If m_bOverlyVerboseAPIData Then
                RaiseLoggedEvent("APACS Session Updated (" & oStopWatch.ElapsedMilliseconds & "ms):" & vbCrLf & oResponse.Content, LOG_TYPE.DEBUG)
            End If
        Else
            bSuccess = False
            If m_bOverlyVerboseAPIData Then
                RaiseLoggedEvent("Logged out from APACS server (" & oStopWatch.ElapsedMilliseconds & "ms):" & vbCrLf & oResponse.Content, LOG_TYPE.DEBUG)
            End If
        End If

        Return bSuccess
    End Function

#End Region

    '************************************** Evmeria APICS Session Functions *************************
    ''' <summary>
    ''' Log in to APACS System and get and store session key.
    ''' </summary>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    Public Function BeginSession(Optional ByRef sErr As String = "") As Boolean

        Dim bIsSessionOK As Boolean = False
        Dim tempStatusCode As Integer = -1
        ' A key saved in the settings replaces the in-memory value, so a session stored by an
        ' earlier login or cleared by a logout decides the path below.
        If m_htSettings.ContainsKey("active_session_keys_array") Then
            m_sApacsSession = m_htSettings("active_session_keys_array")
        End If

        ' With no key the code logs in directly; with a key it first checks it with the heartbeat.
        If m_sApacsSession = "" Then
            'No Session, need to login

            bIsSessionOK = GetEvmeriaAPILogin(sErr, tempStatusCode)
            If Not bIsSessionOK Then
                If tempStatusCode = 433 Then
                    'New password needs to be supplied to login
                End If
            End If

        Else
            'Check if there is an active session
            bIsSessionOK = GetEvmeriaAPIHereIam(sErr, tempStatusCode)
            ' A rejected or expired session falls through to one login attempt, whose result
            ' becomes the return value.
            If Not bIsSessionOK Then
                bIsSessionOK = GetEvmeriaAPILogin(sErr, tempStatusCode)
            End If
        End If

        Return bIsSessionOK
    End Function

    Public Function EndSession(Optional ByRef sErr As String = "") As Boolean

        ' Logs out the session key currently held in memory; the result is the logout result
        ' unchanged.
        Dim bSuccess As Boolean = GetEvmeriaAPILogout(sErr, m_sApacsSession)

        Return bSuccess
    End Function

End Class
