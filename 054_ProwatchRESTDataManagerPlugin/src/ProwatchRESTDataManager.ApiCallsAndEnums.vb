' Sends REST calls to the server's /pwapi/ route and holds the enums and post-data class used with
' them. Every request starts in BuildRestClient, which takes the base URL, timeout and certificate
' settings from the shared m_ fields, then gets HTTP basic credentials from m_slogin and
' m_sPassword. The GET helpers return a parsed JObject or JArray, or the raw text. When a request
' is not successful they log a CRITICAL event and return Nothing; PostAPIData instead returns an
' ACTIVITY_RESULT and passes the error text back by reference. GetPathWithODataParams adds OData
' filter and expand clauses, built from the badge and custom-field settings, to a route, and
' GetEmptyBaseDataForAuditLog turns an audit log row into an empty record that carries only its
' external id.
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Honeywell.ProWatch.Audit.DataModels
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities.modGeneral
Imports System.Data.Common
Imports RestSharp
Imports RestSharp.Authenticators
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security


Partial Public Class ProwatchRESTDataManager
    Inherits cBaseDataManager
#Region "Config Fields"
#End Region
#Region "Badge Type Lookup Dictionary Functionality"
    ''' <summary>
    ''' Rebuilds m_dicBadgeTypes from the badge_types mapping table, keyed on external_id. The
    ''' dictionary is cleared first, so types that are no longer in the table do not survive a
    ''' refill.
    ''' </summary>
    Private Sub FillBadgeTypesLookupDictionary(ByVal conn As DbConnection,
                                      ByVal trans As DbTransaction)

        RaiseLoggedEvent("Filling Badge Types Lookup Table", LOG_TYPE.DEBUG)
        Dim ht As Hashtable = GetTableMappingsIntoHashTable("badge_types", "external_id", False, conn, trans)
        m_dicBadgeTypes.Clear()
        For Each sKey As String In ht.Keys
            m_dicBadgeTypes.Item(sKey) = ht.Item(sKey)
        Next


    End Sub
#End Region
#Region "API Calls"

    Private Function BuildBaseAPIRoute() As String
        Return IIf(m_bUseHttps, "https://", "http://") & m_sServerIP & IIf(String.IsNullOrEmpty(m_sServerPort), "", ":" + m_sServerPort) & "/pwapi/"
    End Function
    ''' <summary>
    ''' Every API helper starts from this, so the timeout and certificate settings apply to all
    ''' calls.
    ''' </summary>
    Private Function BuildRestClient() As IRestClient
        Dim apiClient As RestClient = New RestClient(BuildBaseAPIRoute)
        ' The setting is in seconds and RestSharp takes milliseconds, so 30 becomes 30000. A value
        ' of zero or less leaves the library defaults in place.
        If m_iRESTTimeout > 0 Then
            apiClient.Timeout = m_iRESTTimeout * 1000
            apiClient.ReadWriteTimeout = m_iRESTTimeout * 1000
        End If

        ' The callback is only attached when the flag is on, so without it the default certificate
        ' checks apply.
        If m_bIgnoreSSLErrors Then
            apiClient.RemoteCertificateValidationCallback = AddressOf IgnoreSSL
        End If
        Return apiClient

    End Function
    ''' <summary>
    ''' Returns the same flag that decides whether BuildRestClient attaches it, so whenever it is
    ''' attached it answers True.
    ''' </summary>
    Public Function IgnoreSSL() As Boolean
        'Return True if invalid cert is okay. 
        Return m_bIgnoreSSLErrors
    End Function
    ''' <summary>
    ''' Accepts every certificate, whatever errors sslPolicyErrors reports.
    ''' </summary>
    Private Function AcceptAllCertifications(ByVal sender As Object, ByVal certification As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Rejects every certificate, whatever the chain or policy errors.
    ''' </summary>
    Private Function RejectUnsignedCertifications(ByVal sender As Object, ByVal certification As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Turns the key text into its ASCII bytes and renders them as hex with a "0x" prefix, so each
    ''' character of the key becomes one byte of the hex string.
    ''' </summary>
    Private Function ConvertAuditLogKeyToString(ascData As String) As String
        Dim bData() = modByteFunctions.StringToByteArrayASCII(ascData)
        Return "0x" & modByteFunctions.ByteArrayToHexString(bData, False, -1L, -1L)
    End Function
    ''' <summary>
    ''' Maps an audit log row to an empty record of the matching kind that carries only external_id,
    ''' and deleted_at for some deletes. Table names that are not listed fall to Case Else and
    ''' return Nothing, so callers must check for Nothing.
    ''' </summary>
    Private Function GetEmptyBaseDataForAuditLog(ByVal al As AuditLog) As BaseData
        Dim resultBaseData As BaseData = Nothing
        Select Case al.TableName
            Case "BADGE_C"
                resultBaseData = New BadgeData
                ' Unlike the other cases, Key2 is used as it stands, without hex conversion.
                resultBaseData.external_id = al.Key2


                If al.Operation = AuditLogOperation.Delete Then
                    resultBaseData.deleted_at = al.AuditTime
                End If
            Case "BADGE_CC"

                '1: badge_id, String_32, Not Null
                '2: company_code, Integer, Not Null
                '3: site_code, String_10, Not Null

                Dim badge_id As String = ConvertAuditLogKeyToString(al.Key1)
                ' The company code is already a plain integer value, so it is not hex-converted
                ' like the other two keys.
                Dim company_code As String = al.Key2
                Dim site_code As String = ConvertAuditLogKeyToString(al.Key3)
                ' The composite id is site_badge_company. For example, a site key of "0x01", a
                ' badge key of "0xAB" and company 5 give "0x01_0xAB_5".
                Dim external_id As String = site_code & "_" & badge_id & "_" & company_code

                resultBaseData = New GroupUserData
                resultBaseData.external_id = external_id

                If al.Operation = AuditLogOperation.Delete Then
                    resultBaseData.deleted_at = al.AuditTime
                End If

            ' All of these badge tables share Key1 as the badge id, so a change to any of them
            ' comes out as the same UserData. deleted_at is not set here even when the row is a
            ' delete.
            Case "BADGE", "BADGE_V", "BADGE_CERT", "BADGE_CL", "BADGE_K", "BADGE_SCC"

                resultBaseData = New UserData
                resultBaseData.external_id = ConvertAuditLogKeyToString(al.Key1)
                'note that some details are thrown away here (which is for the best. V is an extension table that contains pictures, Cert is for smart card data, CL is MobileCredentialData?)
                'note that BADGE_SCC probably contains schedule info
            Case "BLOBS"

                'key1: blob_id 4 bytes hex string
                resultBaseData = New PictureData
                resultBaseData.external_id = ConvertAuditLogKeyToString(al.Key1)
            Case Else

        End Select
        Return resultBaseData

    End Function
    ''' <summary>
    ''' Only the codes this code compares against are named. Delete is checked in
    ''' GetEmptyBaseDataForAuditLog, so other operation codes are treated as updates there.
    ''' </summary>
    Private Enum AuditLogOperation
        Update = 2
        Delete = 4
    End Enum


    ''' <summary>
    ''' Does a GET with basic auth and parses the body as a single JSON object. There is no Try
    ''' here, so a body that is not a JSON object raises to the caller. A request that is not
    ''' successful returns Nothing.
    ''' </summary>
    Private Function GetAPIDataAsObject(sAPIRoute As String) As Newtonsoft.Json.Linq.JObject
        Console.WriteLine("sAPIRoute: " & sAPIRoute)
        ' The timer starts before the client is built, so the logged time covers setup as well as
        ' the round trip.
        Dim sw As New Stopwatch
        sw.Start()
        Dim apiClient As RestClient = BuildRestClient()
        ' Redirects are followed for reads. PostAPIData turns this off.
        apiClient.FollowRedirects = True
        Dim apiRequest As New RestRequest(sAPIRoute, Method.GET)
        apiRequest.AddHeader("Accept", "Application/json")

        Dim authenticator As IAuthenticator
        authenticator = New HttpBasicAuthenticator(m_slogin, m_sPassword)
        ' Credentials are applied to this one request. Each helper builds a new client and
        ' authenticator on every call.
        authenticator.Authenticate(apiClient, apiRequest)

        Dim response As IRestResponse = apiClient.Execute(apiRequest)

        If response.IsSuccessful Then
            If m_bOverlyVerboseAPIData Then
                RaiseLoggedEvent("Api Success in (" & sw.ElapsedMilliseconds & "ms):" & vbCrLf & response.Content, LOG_TYPE.DEBUG)
            End If
            Return Newtonsoft.Json.Linq.JObject.Parse(response.Content)

        Else
            Dim sError As String = "Error Getting API Data: " & response.StatusCode & " : " & response.StatusDescription
            If Not String.IsNullOrEmpty(response.ErrorMessage) Then sError &= vbCrLf & response.ErrorMessage
            If response.ErrorException IsNot Nothing Then sError &= vbCrLf & GetExceptionText(response.ErrorException, 25)
            RaiseLoggedEvent(sError, LOG_TYPE.CRITICAL)
            Return Nothing
        End If


    End Function
    ''' <summary>
    ''' Does a GET and parses the body as a JSON array. Callers can tell the results apart: an empty
    ''' array means the server sent an empty body or the literal null, while Nothing means the
    ''' request failed or the parse threw.
    ''' </summary>
    Private Function GetAPIDataAsArray(sAPIRoute As String, Optional pagesize As Integer = 0, Optional offset As Integer = 0) As Newtonsoft.Json.Linq.JArray
        Console.WriteLine("sAPIRoute: " & sAPIRoute)
        Dim sw As New Stopwatch
        sw.Start()
        Dim apiClient As RestClient = BuildRestClient()
        apiClient.FollowRedirects = True
        Dim apiRequest As New RestRequest(sAPIRoute, Method.GET)

        Dim authenticator As IAuthenticator
        authenticator = New HttpBasicAuthenticator(m_slogin, m_sPassword)
        authenticator.Authenticate(apiClient, apiRequest)

        If m_bOverlyVerboseAPIData Then RaiseLoggedEvent("API Query for " & sAPIRoute, LOG_TYPE.DEBUG)
        Dim sError As String = ""
        Dim response As IRestResponse = apiClient.Execute(apiRequest)
        Try

            ' Also requires Content not to be Nothing. A successful response with no content
            ' object goes to the error branch and returns Nothing.
            If response.IsSuccessful AndAlso response.Content IsNot Nothing Then
                If m_bOverlyVerboseAPIData Then
                    RaiseLoggedEvent("Api Success in (" & sw.ElapsedMilliseconds & "ms):" & vbCrLf & response.Content, LOG_TYPE.DEBUG)
                End If

                ' Check for null or empty content before parsing
                If String.IsNullOrWhiteSpace(response.Content) OrElse response.Content.Trim().ToLower() = "null" Then
                    RaiseLoggedEvent("API returned null or empty content", LOG_TYPE.WARNING)
                    Return New Newtonsoft.Json.Linq.JArray() ' Return empty array instead of parsing null
                End If

                Return Newtonsoft.Json.Linq.JArray.Parse(response.Content)

            Else
                sError = "Error Getting API Data: " & response.StatusCode & " : " & response.StatusDescription
                If Not String.IsNullOrEmpty(response.ErrorMessage) Then sError &= vbCrLf & response.ErrorMessage
                If response.ErrorException IsNot Nothing Then sError &= vbCrLf & GetExceptionText(response.ErrorException, 25)
                RaiseLoggedEvent(sError, LOG_TYPE.CRITICAL)
                Return Nothing
            End If
        Catch ex As Exception
            ' A parse failure reaches this point with a successful response, so the raw content is
            ' logged to show what could not be parsed.
            If response IsNot Nothing AndAlso response.IsSuccessful Then sError = "Content:" & NullToString(response.Content, "")
            RaiseLoggedEvent("Error in GetAPIDataAsArray " & sAPIRoute & vbCrLf & sError & vbCrLf & GetExceptionText(ex, 25), LOG_TYPE.CRITICAL)

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the raw body text on success with no parsing, and Nothing on failure. No Accept
    ''' header is set here, unlike the object and post helpers.
    ''' </summary>
    Private Function GetAPIDataAsString(sAPIRoute As String, Optional pagesize As Integer = 0, Optional offset As Integer = 0) As String
        Console.WriteLine("sAPIRoute: " & sAPIRoute)
        Dim sw As New Stopwatch
        sw.Start()
        Dim apiClient As RestClient = BuildRestClient()
        apiClient.FollowRedirects = True
        Dim apiRequest As New RestRequest(sAPIRoute, Method.GET)

        Dim authenticator As IAuthenticator
        authenticator = New HttpBasicAuthenticator(m_slogin, m_sPassword)
        authenticator.Authenticate(apiClient, apiRequest)

        If m_bOverlyVerboseAPIData Then RaiseLoggedEvent("API Query for " & sAPIRoute, LOG_TYPE.DEBUG)

        Dim response As IRestResponse = apiClient.Execute(apiRequest)
        If response.IsSuccessful Then
            Return response.Content
        Else
            Dim sError As String = "Error Getting API Data: " & response.StatusCode & " : " & response.StatusDescription
            If Not String.IsNullOrEmpty(response.ErrorMessage) Then sError &= vbCrLf & response.ErrorMessage
            If response.ErrorException IsNot Nothing Then sError &= vbCrLf & GetExceptionText(response.ErrorException, 25)
            RaiseLoggedEvent(sError, LOG_TYPE.CRITICAL)
            Return Nothing
        End If


    End Function
    ''' <summary>
    ''' POSTs a JSON body and returns SUCCESS or FAIL. sErr is only written on failure, so on
    ''' success the caller's value is left unchanged.
    ''' </summary>
    Private Function PostAPIData(sAPIRoute As String, sJsonBody As String, ByRef sErr As String) As ACTIVITY_RESULT
        Console.WriteLine("sAPIPostRoute: " & sAPIRoute)
        Dim sw As New Stopwatch
        sw.Start()
        Dim apiClient As RestClient = BuildRestClient()
        ' Redirects are not followed. A redirect status is outside the 2xx range that IsSuccessful
        ' accepts, so it ends up as FAIL.
        apiClient.FollowRedirects = False
        Dim apiRequest As New RestRequest(sAPIRoute, Method.POST)
        apiRequest.AddHeader("Accept", "Application/json")
        Dim authenticator As IAuthenticator
        authenticator = New HttpBasicAuthenticator(m_slogin, m_sPassword)
        authenticator.Authenticate(apiClient, apiRequest)
        ' The JSON text is sent as the request body with the application/json content type.
        apiRequest.AddParameter("application/json", sJsonBody, ParameterType.RequestBody)


        If m_bOverlyVerboseAPIData Then RaiseLoggedEvent("API Query for " & sAPIRoute, LOG_TYPE.DEBUG)

        Dim response As IRestResponse = apiClient.Execute(apiRequest)
        Dim ResultStatus As ACTIVITY_RESULT = ACTIVITY_RESULT.FAIL
        If response.IsSuccessful Then
            ResultStatus = ACTIVITY_RESULT.SUCCESS
            If m_bOverlyVerboseAPIData Then
                RaiseLoggedEvent("Api Post Success in (" & sw.ElapsedMilliseconds & "ms):" & vbCrLf & response.Content, LOG_TYPE.DEBUG)
            End If

        Else
            ResultStatus = ACTIVITY_RESULT.FAIL
            Dim sError As String = "Error Posting API Data: " & response.StatusCode & " : " & response.StatusDescription
            If Not String.IsNullOrEmpty(response.ErrorMessage) Then sError &= vbCrLf & response.ErrorMessage
            If response.ErrorException IsNot Nothing Then sError &= vbCrLf & GetExceptionText(response.ErrorException, 25)
            ' The response body is only logged in verbose mode. The status and error text go back
            ' through sErr instead of being logged here.
            If m_bOverlyVerboseAPIData Then RaiseLoggedEvent("Api Post Error in (" & sw.ElapsedMilliseconds & "ms):" & vbCrLf & response.Content, LOG_TYPE.DEBUG)
            sErr = sError

        End If

        Return ResultStatus
    End Function
    ''' <summary>
    ''' Builds one "$filter=" clause by joining each enabled condition with " and ". For example,
    ''' active badges plus a last-name prefix of "O'B" gives "$filter=BadgeStatus/Description eq
    ''' 'ACTIVE' and startswith(LastName,'O''B')". Returns an empty string when nothing is enabled.
    ''' </summary>
    Private Function GetFilterStringForBadgesAndUsers() As String
        Dim filterString = ""
        If m_bOnlyActiveBadges Then
            RaiseLoggedEvent("Filtering Active Badges Only", LOG_TYPE.DEBUG)

            ' Create proper OData filter syntax
            Dim badgeStatusFilter As String = "BadgeStatus/Description eq 'ACTIVE'"
            filterString = "$filter=" & badgeStatusFilter
        End If

        ' Use $filter= which allows filtering in SelectMany collections
        ' $select has the same limitation as $expand regarding SelectMany collections
        If m_bOnlyActiveCards Then
            RaiseLoggedEvent("Filtering Active Cards Only", LOG_TYPE.DEBUG)

            ' Create proper OData filter syntax  
            Dim activeCardFilter As String = "Cards/any(c: cast(c/CardStatus, 'Edm.String') eq '0')"
            If String.IsNullOrEmpty(filterString) Then
                filterString = "$filter=" & activeCardFilter
            Else
                filterString &= " and " & activeCardFilter
            End If
        End If

        ' Add LastName filtering if specified
        If Not String.IsNullOrEmpty(m_sLastNameFilter) Then
            RaiseLoggedEvent("Filtering Last Name Starts With " & m_sLastNameFilter, LOG_TYPE.DEBUG)

            ' Create LastName starts-with filter
            Dim lastNameFilter As String = String.Format("startswith(LastName,'{0}')", m_sLastNameFilter.Replace("'", "''"))
            If String.IsNullOrEmpty(filterString) Then
                filterString = "$filter=" & lastNameFilter
            Else
                filterString &= " and " & lastNameFilter
            End If
        End If

        ' Add CompanyID filtering if specified
        Dim aryCompanyCodes As String() = m_sCompanyCodesFilter.Split(","c)

        If aryCompanyCodes.Length > 0 Then
            Dim companyFilters As New List(Of String)

            For Each codeValue As String In aryCompanyCodes
                If Not String.IsNullOrWhiteSpace(codeValue) Then
                    RaiseLoggedEvent("Adding Company Code filter for: " & codeValue, LOG_TYPE.DEBUG)
                    companyFilters.Add(String.Format("Cards/any(c: c/Company/Description eq '{0}')", codeValue.Trim.Replace("'", "''")))
                End If
            Next

            ' Codes are combined with OR, so a card in any listed company matches. The group is
            ' parenthesised when it follows other clauses, so "A, B" appended gives "and
            ' (Cards/any(... 'A') or Cards/any(... 'B'))".
            If companyFilters.Count > 0 Then
                Dim companyFilterClause As String = String.Join(" or ", companyFilters)
                If String.IsNullOrEmpty(filterString) Then
                    filterString = "$filter=" & companyFilterClause
                Else
                    filterString &= " and (" & companyFilterClause & ")"
                End If
            End If
        End If

        Return filterString
    End Function

    ''' <summary>
    ''' Only returns an $expand clause when custom fields are mapped. The nested filter limits
    ''' CustomBadgeFields to the mapped column names, for example "Dept" and "Title" become
    ''' "ColumnName eq 'Dept' or ColumnName eq 'Title'". With no mapped fields it returns an empty
    ''' string, and no expand is added at all.
    ''' </summary>
    Private Function GetMappedCustomFieldFilterForBadges() As String
        If m_htUserCustomFields.Count > 0 Then
            Dim customFieldAttributeList As New List(Of String)
            Dim sCustomFieldFilter As String = ""
            For Each customFIeldKey In m_htUserCustomFields.Keys
                Dim sKey As String = customFIeldKey.ToString()
                If Not String.IsNullOrWhiteSpace(customFIeldKey) Then
                    customFieldAttributeList.Add(String.Format("ColumnName eq '{0}'", sKey.Trim.Replace("'", "''")))
                End If
            Next
            If customFieldAttributeList.Count > 0 Then
                Dim sCustomFieldFiltering = String.Join(" or ", customFieldAttributeList)
                sCustomFieldFilter = "$filter=" & sCustomFieldFiltering
            End If

            Return String.Format("$expand=BadgeStatus,Cards,CustomBadgeFields($select=ColumnName,TextValue;{0})", sCustomFieldFilter)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Puts the filter first and the expand second, separated by "&amp;", after a "?". For example,
    ''' "badges" becomes "badges?$filter=...&amp;$expand=...". The route is left unchanged when both
    ''' parts are empty. The values are not URL-encoded here.
    ''' </summary>
    Private Function GetPathWithODataParams(path As String) As String

        Dim sFilterString As String = GetFilterStringForBadgesAndUsers()
        Dim sCustomFilterString As String = GetMappedCustomFieldFilterForBadges()
        Dim listParams As New List(Of String)
        If Not String.IsNullOrEmpty(sFilterString) Then
            listParams.Add(sFilterString)
        End If
        If Not String.IsNullOrEmpty(sCustomFilterString) Then
            listParams.Add(sCustomFilterString)
        End If
        If listParams.Count > 0 Then
            path &= "?" & String.Join("&", listParams)
        End If
        Return path

    End Function
#End Region

    ''' <summary>
    ''' Active is 0, and the active-card filter compares CardStatus against the string '0' to match
    ''' it.
    ''' </summary>
    Public Enum pwCardStatus
        Active = 0
        Disabled = 1
        Lost = 2
        Stolen = 3
        Terminated = 4
        Unaccounted = 5
        Void = 6
        Expired = 7
        AutoDisable = 8
        CustomCardStatus = 9
    End Enum

    ''' <summary>
    ''' Each RTN_ member equals its base counterpart plus 10000; for example, RTN_PANEL_POWER_LOSS
    ''' is 10200 for PANEL_POWER_LOSS at 200.
    ''' </summary>
    Public Enum pwEventMessageType
        None = 0
        EVLOG_THRESHOLD_LIMIT = 1
        DATABASE_ADD = 2
        DATABASE_UPDATE = 3
        DATABASE_DELETE = 4
        DATABASE_QUERY = 5
        Operator_LogOn = 6
        Operator_Logoff = 7
        PROCEDURE_ISSUED = 19
        CardValidationFailed = 41
        CardValidationPassed = 42
        DTU_MESSAGE = 43
        PIVClassPAMMessage = 44
        PIVClassCertMgrActivated = 45
        PIVClassCertMgrRevoked = 46
        PIVClassCertMgrError = 47
        PIVClassValidationPassed = 48
        PIVClassValidationFailed = 49
        PIVClassReaderMessage = 655
        DOWNLOAD_REQUEST = 50
        CHANNEL_COMM_BREAK = 100
        CHANNEL_STARTED = 105
        CHANNEL_SUCCESSFULL = 106
        CHANNEL_FAILED = 107
        CHANNEL_SIGNON_SUCCESS = 109
        CHANNEL_SIGNON_FAILED = 110
        CHANNEL_DISCONNECT_COMPLETE = 114
        PANEL_POWER_LOSS = 200
        PANEL_TAMPER = 202
        PANEL_OFFLINE = 203
        PANEL_RESTART = 204
        PANEL_LOCAL_ACCESS = 205
        PANEL_BUFFER_FULL = 212
        SUBPANEL_POWER_LOSS = 300
        SUBPANEL_BATTERY_LOW = 301
        SUBPANEL_TAMPER_ALARM = 302
        SUBPANEL_OFFLINE = 303
        SUBPANEL_COMMS_DISABLED = 304
        SUBPANEL_INVALID_ID = 305
        SUBPANEL_CMD_LONG = 306
        UNKNOWN_CARD = 400
        VOID_CARD = 401
        EXPIRED_CARD = 402
        CARD_TRACE = 403
        HOST_DENY = 404
        RESTRICT_READER = 405
        LOSTCARD_ATTEMPT = 406
        STOLEN_ATTEMPT = 407
        UNACCT_ATTEMPT = 408
        DEACT_ATTEMPT = 409
        TERMINATED_ATTEMPT = 410
        INVALID_CARD_TIMEZONE = 411
        INVALID_READER_TIMEZONE = 412
        INVALID_PIN = 413
        INVALID_FACILITY_CODE = 414
        INVALID_ISSUE = 415
        INVALID_TO = 416
        INVALID_INXIT = 417
        INVALID_THREAT = 418
        ANTIPASSBACK_VIOLATION = 419
        RDR_LOCKED_ATTEMPT = 423
        RDR_SECOND_CARD_MISSING = 426
        RDR_USE_LIMIT = 429
        RDR_EXIT_GRANTED = 435
        RDR_EXIT_DENIED = 436
        RDR_COMM_FAIL = 448
        HOST_DENY_VERIFICATION = 451
        LOCAL_GRANT = 500
        HOST_GRANT = 501
        EXEC_PRIV = 502
        RDR_TIMEDOVERRIDE_ENABLED = 503
        RDR_TIMEDOVERRIDE_DISABLED = 504
        RDR_TIMEDOVERRIDE_EXPIRED = 507
        RDR_UNLOCKED_ATTEMPT = 508
        SOFT_ANTIPASSBACK_VIOLATION_NOT_USED = 512
        SOFT_ANTIPASSBACK_VIOLATION = 513
        LOCAL_GRANT_DURESS_USED = 514
        LOCAL_GRANT_DOOR_NOT_USED = 515
        HOST_GRANT_VERIFICATION = 517
        LOCAL_GRANT_IN_PROGRESS = 518
        HOST_GRANT_IN_PROGRESS = 519
        RDR_DISABLED = 600
        RDR_UNLOCKED = 601
        RDR_LOCKED = 602
        HOST_GRANT_USED = 613
        INPUT_ALARM = 900
        INPUT_SHORT = 901
        INPUT_OPEN = 902
        INPUT_HELD_PAST_SHUNT = 903
        INPUT_TROUBLE = 904
        INPUT_MASKED_ENTRY_DELAY = 905
        INPUT_MASKED_EXIT_DELAY = 906
        INPUT_FAULT = 907
        INPUT_STATUS_UNKNOWN = 908
        INPUT_DISCONNECTED = 910
        MONITOR_INPUT_ALARM = 911
        OUTPUT_ACTIVE = 950
        RTN_PANEL_POWER_LOSS = 10200
        RTN_PANEL_TAMPER = 10202
        RTN_PANEL_OFFLINE = 10203
        RTN_PANEL_LOCAL_ACCESS = 10205
        RTN_SUBPANEL_BATTERY_LOW = 10301
        RTN_RDR_COMM_FAIL = 10448
        RTN_INPUT_ALARM = 10900
        RTN_INPUT_SHORT = 10901
        RTN_INPUT_OPEN = 10902
        RTN_INPUT_HELD_PAST_SHUNT = 10903
        RTN_INPUT_TROUBLE = 10904
        RTN_INPUT_FAULT = 10907
        RTN_OUTPUT_ACTIVE = 10950
    End Enum

    ''' <summary>
    ''' Values run without gaps from 0 to 33 in declaration order.
    ''' </summary>
    Public Enum pwFilterCardField
        BadgeID = 0
        BadgeLastName = 1
        BadgeFirstName = 2
        BadgeMiddleInit = 3
        BadgeIssueDate = 4
        BadgeExpireDate = 5
        BadgeTypeID = 6
        BadgeTypeDesc = 7
        BadgeStatusID = 8
        BadgeStatusDesc = 9
        BadgeCustom = 10
        CardNumber = 11
        CardPINCode = 12
        CardIssueDate = 13
        CardExpireDate = 14
        CardStatus = 15
        CardCompanyID = 16
        CardCompanyDesc = 17
        CardLastChangeDate = 18
        CardTrace = 19
        CardPINExempt = 20
        CardGuardTour = 21
        CardADA = 22
        CardVIP = 23
        CardUserLevel = 24
        CardAutoDisableDays = 25
        CardUseCount = 26
        CardNumberOfAttempts = 27
        CardParadeText = 28
        CardNotes = 29
        CardNumberExt = 30
        CardReturnDate = 31
        CardLastPrintDate = 32
        CardPrintCount = 33
    End Enum

    ''' <summary>
    ''' In is bracketed because In is a keyword in Visual Basic. Internal is 0 even though it is
    ''' listed last.
    ''' </summary>
    Public Enum pwInOutReader
        [In] = 1
        Out = 2
        Internal = 0
    End Enum

    Public Enum pwTransStatus
        Success = 0
        Fail = 1
    End Enum

    Public Enum pwHardwareType
        Reader = 8
    End Enum

    Public Enum pwInOutConfiguration
        SingleSidedReader = 1
        DoubleSidedReader = 2
    End Enum
End Class

''' <summary>
''' Holds the plain public fields for an event post. EventDate is held as text, so its format is set
''' by whoever fills it before serialising.
''' </summary>
Friend Class PwEventPostData
    Public HardwareID As String
    Public EventDate As String
    Public EventType As Integer
    Public Message As String
    Public CardNumber As String
End Class
