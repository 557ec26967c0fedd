' Wraps an HTTP JSON API behind two separate logins, dealer and virtual_keypad, each keeping its
' own JWT, refresh token and returned ID. Login must run first for whichever account a call uses,
' because AuthRequest stores the tokens and IDs that later routes and Bearer headers read.
' SetPanels and SetSites must also run before the panel- and site-scoped getters, which join those
' IDs into their routes. Each JSON call rebuilds the single HttpClient for the api, od or logos
' subdomain, and Request wraps every reply as a JObject with statusCode and response, while photos
' come back as raw bytes.
Imports System.Dynamic
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json.Linq

Public Class DMPVirtualKeypadClient

    ''' <summary>
    ''' The four token fields and the two ID fields are filled only by a successful AuthRequest.
    ''' sDealerID feeds the GetPanels route and sCustomerID feeds the GetPersons route.
    ''' </summary>
    Private sDealerJWT As String
    Private sDealerRefreshToken As String
    Private sVirtualKeypadJWT As String
    Private sVirtualKeypadRefreshToken As String
    Private sCustomerID As String
    Private sDealerID As String

    Private m_sHostname As String
    Private m_sDealerEmail As String
    Private m_sDealerPassword As String
    Private m_sVirtualKeypadEmail As String
    Private m_sVirtualKeypadPassword As String

    Private m_lstPanelAccounts As List(Of String)
    Private m_lstPanelIDs As List(Of String)
    Private m_lstSiteIDs As List(Of String)

    ''' <summary>
    ''' Replaced rather than reused whenever BuildInnerClient runs, so any header set on it lasts
    ''' only until the next rebuild.
    ''' </summary>
    Private _InnerClient As HttpClient  'Don't call this directly within module

    Public Const STATUS_CODE_OK As Integer = 200
    Public Const STATUS_CODE_BAD_REQUEST As Integer = 400
    Public Const STATUS_CODE_UNAUTHORIZED As Integer = 401
    Public Const STATUS_CODE_NOT_FOUND As Integer = 404
    Public Const STATUS_CODE_INTERNAL_SERVER_ERROR As Integer = 500

    ''' <summary>
    ''' Both values are sent in every login body, whichever account logs in.
    ''' </summary>
    Private Const MFA_TYPE As String = "text"
    Private Const SSO_CODE As String = "string"

    Public Sub New(
                   sHostname As String,
                   sDealerEmail As String,
                   sDealerPassword As String,
                   sVirtualKeypadEmail As String,
                   sVirtualKeypadPassword As String,
                   lstPanels As List(Of String)
                   )
        m_sHostname = sHostname
        m_sDealerEmail = sDealerEmail
        m_sDealerPassword = sDealerPassword
        m_sVirtualKeypadEmail = sVirtualKeypadEmail
        m_sVirtualKeypadPassword = sVirtualKeypadPassword

        m_lstPanelAccounts = lstPanels

        ' The client starts out pointed at the api subdomain.
        BuildInnerClient()
    End Sub

    Private Sub BuildInnerClient(Optional commTypeVal As commType = commType.api)
        ' Any exception here is swallowed, so the rebuild itself gives the caller no signal of
        ' failure.
        Try
            Dim sCommType As String
            If commTypeVal = commType.api Then
                sCommType = "api"
            ElseIf commTypeVal = commType.od Then
                sCommType = "od"
            Else
                sCommType = "logos"
            End If

            ' The previous client is disposed before it is replaced, so only one client is held at
            ' a time.
            If _InnerClient IsNot Nothing Then _InnerClient.Dispose()
            _InnerClient = New System.Net.Http.HttpClient()
            _InnerClient.BaseAddress = New Uri("https://" & sCommType & "." & m_sHostname)
            _InnerClient.DefaultRequestHeaders.Accept.Clear()
            _InnerClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
            _InnerClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("image/jpeg"))
            _InnerClient.DefaultRequestHeaders.Add("User-Agent", "XPressEntry")
        Catch ex As Exception

        End Try
    End Sub

    ' Should be called only after Login()
    Public Sub SetPanels(lstPanelIDs As List(Of String))
        m_lstPanelIDs = lstPanelIDs
    End Sub

    ' Should be called only after Login()
    Public Sub SetSites(lstSiteIDs As List(Of String))
        m_lstSiteIDs = lstSiteIDs
    End Sub

    ''' <summary>
    ''' Request rebuilds the client on every call anyway, so switching here mainly affects
    ''' imageRequest, which uses the current client as it is.
    ''' </summary>
    Public Sub ChangeCommType(commTypeVal As commType)
        BuildInnerClient(commTypeVal)
    End Sub

    Public Class ClientException
        Inherits Exception
        ''' <summary>
        ''' Carries the HTTP status code the exception stands for.
        ''' </summary>
        Public Property StatusCode As Integer
        Public Sub New(iStatusCode As Integer)
            StatusCode = iStatusCode
        End Sub
    End Class
#Region "Authorization"

    '   POST /v4/login
    Public Async Function Login(loginTypeVal As LoginType) As Task(Of Integer)
        Dim oLogin As cLogin

        ' Any login type other than dealer uses the virtual keypad credentials.
        If loginTypeVal = LoginType.dealer Then
            oLogin = New cLogin With {
                .email = m_sDealerEmail,
                .password = m_sDealerPassword,
                .mfa_type = MFA_TYPE,
                .sso_code = SSO_CODE
            }
        Else
            oLogin = New cLogin With {
                .email = m_sVirtualKeypadEmail,
                .password = m_sVirtualKeypadPassword,
                .mfa_type = MFA_TYPE,
                .sso_code = SSO_CODE
            }
        End If

        Dim oJSON As String = Newtonsoft.Json.JsonConvert.SerializeObject(oLogin)
        Dim content As StringContent = New StringContent(oJSON, System.Text.Encoding.UTF8, "application/json")
        Return Await AuthRequest("/v4/login", content, loginTypeVal)
    End Function

    '   POST /v4/login
    Private Async Function AuthRequest(sRoute As String, sBody As StringContent, loginTypeVal As LoginType) As Task(Of Integer)
        Dim request As HttpContent
        If sBody Is Nothing Then
            request = New ByteArrayContent(New Byte() {})
        Else
            request = sBody
        End If

        ' Rebuilding with the default sends every login to the api subdomain regardless of an
        ' earlier ChangeCommType. It also drops any Authorization header left from a previous
        ' request.
        BuildInnerClient()

        Dim response As HttpResponseMessage = Await _InnerClient.PostAsync(sRoute, request)
        ' Tokens are overwritten only on success. On failure the earlier tokens stay in place and
        ' only the status code comes back.
        If response.IsSuccessStatusCode Then
            Dim responseBody As String = response.Content.ReadAsStringAsync().Result
            Dim jsonMsg As JObject = JObject.Parse(responseBody)
            If loginTypeVal = LoginType.dealer Then
                ' The reply must contain jwt, refresh_token and accessible_id. A missing key
                ' yields Nothing, and calling ToString on it throws out of the method.
                sDealerJWT = jsonMsg("jwt").ToString
                sDealerRefreshToken = jsonMsg("refresh_token").ToString
                sDealerID = jsonMsg("accessible_id").ToString
            Else
                sVirtualKeypadJWT = jsonMsg("jwt").ToString
                sVirtualKeypadRefreshToken = jsonMsg("refresh_token").ToString
                sCustomerID = jsonMsg("accessible_id").ToString
            End If
        End If
        ' For example, a rejected password returns 401 and leaves the stored tokens unchanged.
        Return CInt(response.StatusCode)
    End Function

#End Region
#Region "API/V2"
    Public Async Function GetPanels(sPanelID As String) As Task(Of JObject)
        Dim jsonObj As JObject
        Dim sRoute As String

        ' The route uses the dealer ID, but the request is sent with the virtual_keypad token to
        ' the api host.
        sRoute = "/v2/dealers/" & sDealerID & "/panels/" & sPanelID
        jsonObj = Await Request(sRoute, commType.api, LoginType.virtual_keypad)

        Return jsonObj
    End Function
#End Region
#Region "6th day - MB-5777"
    Public Async Function GetPersons() As Task(Of JObject)
        Dim jsonObj As JObject
        Dim sRoute As String

        sRoute = "/api/v1/persons/GetCombinedPersons/" & sCustomerID
        jsonObj = Await Request(sRoute, commType.od, LoginType.virtual_keypad)

        Return jsonObj
    End Function
#End Region
#Region "6th day - MB-5776"
    Public Async Function GetCredentials() As Task(Of JObject)
        Dim jsonObj As JObject
        Dim sRoute As String
        Dim sPanelIDs As String

        ' SetPanels must have been called first. An empty list returns Nothing without sending a
        ' request. With IDs "12" and "34", the route becomes
        ' "/api/v1/panels(12,34)/vk.GetCredentials".
        If m_lstPanelIDs.Count > 0 Then
            sPanelIDs = String.Join(",", m_lstPanelIDs)
            sRoute = "/api/v1/panels(" & sPanelIDs & ")/vk.GetCredentials"
            jsonObj = Await Request(sRoute, commType.od, LoginType.virtual_keypad)

            Return jsonObj
        End If

        Return Nothing
    End Function
#End Region
#Region "7th day - MB-5778"
    Public Async Function GetUserSecurityCodes() As Task(Of JObject)
        Dim jsonObj As JObject
        Dim sRoute As String
        Dim sPanelIDs As String

        If m_lstPanelIDs.Count > 0 Then
            sPanelIDs = String.Join(",", m_lstPanelIDs)
            sRoute = "/api/v1/panels(" & sPanelIDs & ")/vk.GetUserSecurityCodes"
            ' This is the only od getter that authenticates with the dealer token instead of the
            ' virtual_keypad one.
            jsonObj = Await Request(sRoute, commType.od, LoginType.dealer)

            Return jsonObj
        End If

        Return Nothing
    End Function
#End Region
#Region "8th day - MB-5780"
    Public Async Function GetDoors() As Task(Of JObject)
        Dim jsonObj As JObject
        Dim sRoute As String
        Dim sSiteIDs As String

        ' SetSites must have been called first. An empty site list returns Nothing and sends no
        ' request.
        If m_lstSiteIDs.Count > 0 Then
            sSiteIDs = String.Join(",", m_lstSiteIDs)
            sRoute = "/api/v1/sites(" & sSiteIDs & ")/vk.GetDoors"
            jsonObj = Await Request(sRoute, commType.od, LoginType.virtual_keypad)

            Return jsonObj
        End If

        Return Nothing
    End Function
#End Region
#Region "9th day - MB-5781"
    Public Async Function GetGroups() As Task(Of JObject)
        Dim jsonObj As JObject
        Dim sRoute As String
        Dim sSiteIDs As String

        If m_lstSiteIDs.Count > 0 Then
            sSiteIDs = String.Join(",", m_lstSiteIDs)
            sRoute = "/api/v1/sites(" & sSiteIDs & ")/profiles"
            jsonObj = Await Request(sRoute, commType.od, LoginType.virtual_keypad)

            Return jsonObj
        End If

        Return Nothing
    End Function
#End Region
#Region "10th day - MB-5782"
    Public Async Function GetPhoto(sUUID As String) As Task(Of Byte())
        Dim photo() As Byte
        Dim sSiteIDs As String

        ' The photo request is still gated on a non-empty site list, even though its route uses
        ' only the UUID.
        If m_lstSiteIDs.Count > 0 Then
            Dim sRoute As String

            sSiteIDs = String.Join(",", m_lstSiteIDs)
            ' A UUID of "u1" gives "/Uploads/Users/u1/u1_320w_180h_max.jpg".
            sRoute = "/Uploads/Users/" & sUUID & "/" & sUUID & "_320w_180h_max.jpg"
            photo = Await imageRequest(sRoute)

            Return photo
        End If

        Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' Callers always get a JObject, never an exception: the "statusCode" field holds an int and
    ''' the "response" field holds the parsed body, an empty object, or raw text.
    ''' </summary>
    Private Async Function Request(sRoute As String, Optional commTypeVal As commType = commType.api, Optional loginTypeVal As LoginType = LoginType.virtual_keypad) As Task(Of JObject)
        Dim iStatusCode As Integer
        Dim sResult As String = Nothing
        Dim jsonObj As JObject

        Try
            ' The rebuild discards the previous client's headers, so the Bearer header has to be
            ' set after it.
            BuildInnerClient(commTypeVal)

            If loginTypeVal = LoginType.dealer Then
                _InnerClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", sDealerJWT)
            Else
                _InnerClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", sVirtualKeypadJWT)
            End If

            Dim response As HttpResponseMessage = Await _InnerClient.GetAsync(sRoute)
            iStatusCode = CType(response.StatusCode, Int32)

            sResult = Await response.Content.ReadAsStringAsync()

            ' A body that is not valid JSON throws here and lands in the Catch, as does one that
            ' parses to a plain value rather than an object or array.
            Dim jContainer As JContainer = JToken.Parse(sResult)

            jsonObj = New JObject(New JProperty("statusCode", iStatusCode), New JProperty("response", jContainer))
        Catch ex As Exception
            ' The status is still 0 when GetAsync itself failed, which is reported as 404 with an
            ' empty object. A known status with an empty body keeps that status. Any other parse
            ' failure is reported as 500, with the raw text as the response.
            If iStatusCode = 0 Then
                jsonObj = New JObject(New JProperty("statusCode", DMPVirtualKeypadClient.STATUS_CODE_NOT_FOUND), New JProperty("response", New JObject()))
            ElseIf iStatusCode <> 0 AndAlso (sResult Is Nothing OrElse sResult = "") Then
                jsonObj = New JObject(New JProperty("statusCode", iStatusCode), New JProperty("response", New JObject()))
            Else
                jsonObj = New JObject(New JProperty("statusCode", DMPVirtualKeypadClient.STATUS_CODE_INTERNAL_SERVER_ERROR), New JProperty("response", sResult))
            End If
        End Try

        Return jsonObj
    End Function

    Private Async Function imageRequest(sRoute As String) As Task(Of Byte())
        ' The client is not rebuilt here, so the request goes to whichever subdomain the last
        ' BuildInnerClient chose, with the virtual_keypad token.
        _InnerClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", sVirtualKeypadJWT)

        Try
            Dim response As HttpResponseMessage = Await _InnerClient.GetAsync(sRoute)
            ' Only a 200 reply returns bytes. Any other status, or any exception, ends in Nothing.
            If response.StatusCode = HttpStatusCode.OK Then
                Dim image As Byte() = Await response.Content.ReadAsByteArrayAsync()

                Return image
            End If
        Catch ex As Exception
            'Doing nothing intentionally as there is no way to get the picture for no picture.
        End Try

        Return Nothing
    End Function
End Class
