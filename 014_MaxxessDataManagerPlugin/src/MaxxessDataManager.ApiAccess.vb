' Fetches data from the REST API with RestSharp; each call builds a new client from the current
' server settings and GETs a route that FixAPIRoute has extended with the authToken and ipAddress
' query parameters. GetStatus runs the connection and SSL checks, then logs in and stores the
' token in m_sAuthToken, which FixAPIRoute reads. GetMaxxessAPIData and GetMaxxessEmpUDF call
' GetStatus once on a 401 response and then rebuild the route, so the retry carries the new token.
' GetMaxxessAPIData can also page through results, gathering every modelData item into a single
' JArray.
Imports RestSharp
Imports Ralvaria.Utilities

Partial Public Class MaxxessDataManager
    ''' <summary>
    ''' Returns the raw body bytes of a successful GET, or Nothing otherwise; there is no 401 retry
    ''' here. The log uses sAPIRoute, which does not yet hold the token.
    ''' </summary>
    Private Function GetMaxxessAPIObject(sAPIRoute As String) As Object
        Dim fullAPIRoute As String = FixAPIRoute(sAPIRoute)
        Dim response As IRestResponse = Nothing
        RaiseLoggedEvent("Getting API Object Data: " & sAPIRoute, Ralvaria.Utilities.Logging.LOG_TYPE.Debug)
        Dim client As RestClient = BuildRestClient()
        Dim request = New RestRequest(fullAPIRoute, Method.GET)
        response = client.Execute(request)
        If response.IsSuccessful Then
            RaiseLoggedEvent("Successful Query:" & sAPIRoute & vbCrLf & "ContentType:" & response.ContentType & vbCrLf & "LengthL: " & response.ContentLength, Ralvaria.Utilities.Logging.LOG_TYPE.Debug)
            Return response.RawBytes
        End If
        RaiseLoggedEvent("Error or no Result in Query:" & sAPIRoute & vbCrLf, Ralvaria.Utilities.Logging.LOG_TYPE.Debug)
        Return Nothing
    End Function

    ''' <summary>
    ''' The route already has a query string from FixAPIRoute, hence the leading "&amp;"; page 2
    ''' with m_iPageSize 100 adds "&amp;pageId=2&amp;pageSize=100".
    ''' </summary>
    Private Function AddPagination(sRoute As String, iPageNum As Integer) As String
        Return sRoute & String.Format("&pageId={0}&pageSize={1}", iPageNum, m_iPageSize)
    End Function

    ''' <summary>
    ''' Masks the token before URLs reach the log; returns the input unchanged when either the token
    ''' or the URL is empty.
    ''' </summary>
    Private Function HideAuthToken(sURL As String) As String
        If String.IsNullOrEmpty(m_sAuthToken) OrElse String.IsNullOrEmpty(sURL) Then Return sURL
        Return sURL.Replace(m_sAuthToken, "********")
    End Function

    ''' <summary>
    ''' Returns every gathered item, or Nothing if any request fails or throws, even after earlier
    ''' pages succeeded; sSortBy and sFilterBy are appended verbatim, so they need their own leading
    ''' "&amp;".
    ''' </summary>
    Private Function GetMaxxessAPIData(sAPIRoute As String, bPaginateTheData As Boolean, sSortBy As String, sFilterBy As String) As Newtonsoft.Json.Linq.JArray
        Dim fullAPIRoute As String = FixAPIRoute(sAPIRoute)
        Dim jArrayFullData As New Newtonsoft.Json.Linq.JArray
        Dim bRetData = True
        Dim iPageNumber As Integer = 1
        Dim response As IRestResponse = Nothing
        Dim bDoWhileData As Boolean = True
        Do While jArrayFullData IsNot Nothing AndAlso bRetData AndAlso bDoWhileData
            Try
                Dim client As RestClient = BuildRestClient()
                Dim newURL As String = fullAPIRoute
                If bPaginateTheData Then
                    newURL = AddPagination(fullAPIRoute, iPageNumber)
                End If
                newURL &= sSortBy & sFilterBy
                RaiseLoggedEvent("Getting API Data: " & HideAuthToken(newURL), Ralvaria.Utilities.Logging.LOG_TYPE.Debug)
                Dim request = New RestRequest(newURL, Method.GET)
                response = client.Execute(request)

                ' The old URL holds the stale token, so after GetStatus refreshes m_sAuthToken the
                ' route must be rebuilt; the retry happens once per page, and the status text is
                ' discarded.
                If response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                    ' Retry after re auth
                    Dim sErr As String = ""
                    GetStatus(sErr)
                    fullAPIRoute = FixAPIRoute(sAPIRoute)
                    newURL = fullAPIRoute
                    If bPaginateTheData Then
                        newURL = AddPagination(fullAPIRoute, iPageNumber)
                    End If
                    newURL &= sSortBy & sFilterBy
                    RaiseLoggedEvent("Getting API Data: " & HideAuthToken(newURL), Ralvaria.Utilities.Logging.LOG_TYPE.Debug)
                    request = New RestRequest(newURL, Method.GET)
                    response = client.Execute(request)
                End If

                If response.IsSuccessful Then

                    bRetData = True

                    RaiseLoggedEvent("Response from Query:" & response.Content & vbCrLf, Ralvaria.Utilities.Logging.LOG_TYPE.Debug)

                    ' Non-JSON content throws here; the Catch then ends the loop and the function
                    ' returns Nothing.
                    Dim jObjFullResults As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(response.Content)

                    If jObjFullResults.ContainsKey("data") AndAlso jObjFullResults("data").Item("modelData") IsNot Nothing Then
                        ' Each element is cast to JObject, so a non-object element throws into the
                        ' Catch.
                        For Each obj As Newtonsoft.Json.Linq.JObject In jObjFullResults("data").Item("modelData")
                            jArrayFullData.Add(obj)
                        Next
                        If bPaginateTheData Then 'badgestatus is set to not paginate since there aren't as many of them.
                            ' Paging stops once the gathered count reaches itemTotal or a page is
                            ' empty; with itemTotal 250 and a page size of 100, pages 1 and 2 give
                            ' 200 and paging continues, and page 3 brings the count to 250 and
                            ' stops it.
                            If jArrayFullData.Count >= jObjFullResults("data").Item("itemTotal").ToObject(Of Object)() OrElse Not jObjFullResults("data").Item("modelData").HasValues Then
                                bDoWhileData = False
                            Else
                                bDoWhileData = True
                            End If
                        Else
                            bDoWhileData = False
                        End If
                    Else
                        ' A successful response without data.modelData ends the loop but keeps
                        ' what was already gathered.
                        bDoWhileData = False
                    End If
                Else

                    RaiseLoggedEvent("Error in Query:" & sAPIRoute & vbCrLf & "StatusCode: " & response.StatusCode & " " & NullToString(response.StatusDescription, ""), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)

                    ' Clearing bRetData both ends the loop and makes the function discard all
                    ' pages.
                    bRetData = False

                End If
            Catch ex As Exception
                bDoWhileData = False
                bRetData = False
                RaiseLoggedEvent("Error Getting API Data:" & GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
            End Try
            ' The page number advances only after a successful request.
            If bRetData Then iPageNumber += 1
        Loop
        If Not bRetData Then
            Return Nothing
        End If
        Return jArrayFullData
    End Function

    ''' <summary>
    ''' Performs a single unpaged GET with the same one-time 401 retry; returns data.modelData, or
    ''' Nothing on any failure or exception.
    ''' </summary>
    Private Function GetMaxxessEmpUDF(sAPIRoute As String) As Newtonsoft.Json.Linq.JObject
        Dim fullAPIRoute As String = FixAPIRoute(sAPIRoute)
        Dim response As IRestResponse = Nothing
        Try
            Dim client As RestClient = BuildRestClient()
            Dim newURL As String = fullAPIRoute
            RaiseLoggedEvent("Getting API Data: " & HideAuthToken(newURL), Ralvaria.Utilities.Logging.LOG_TYPE.Debug)
            Dim request = New RestRequest(newURL, Method.GET)
            response = client.Execute(request)

            If response.StatusCode = Net.HttpStatusCode.Unauthorized Then
                ' Retry after re auth
                Dim sErr As String = ""
                GetStatus(sErr)
                fullAPIRoute = FixAPIRoute(sAPIRoute)
                newURL = fullAPIRoute
                RaiseLoggedEvent("Getting API Data: " & HideAuthToken(newURL), Ralvaria.Utilities.Logging.LOG_TYPE.Debug)
                request = New RestRequest(newURL, Method.GET)
                response = client.Execute(request)
            End If

            If response.IsSuccessful Then
                RaiseLoggedEvent("Response from Query:" & response.Content & vbCrLf, Ralvaria.Utilities.Logging.LOG_TYPE.Debug)
                Dim jObjFullResults As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(response.Content)
                If jObjFullResults.ContainsKey("data") AndAlso jObjFullResults("data").Item("modelData") IsNot Nothing Then
                    Return jObjFullResults("data").Item("modelData")
                End If
            Else
                RaiseLoggedEvent("Error in Query:" & sAPIRoute & vbCrLf & "StatusCode: " & response.StatusCode & " " & NullToString(response.StatusDescription, ""), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Error Getting API Data:" & GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Ensures a leading slash, then picks the separator: "Badges" becomes "/Badges?authToken=…",
    ''' and "Badges?x=1" becomes "/Badges?x=1&amp;authToken=…"; a route ending in "?" or "&amp;"
    ''' gets no separator.
    ''' </summary>
    Private Function FixAPIRoute(sAPIRoute As String) As String
        If Not sAPIRoute.StartsWith("/") Then sAPIRoute = "/" & sAPIRoute
        Dim lastBit As String = sAPIRoute
        Dim sSeperate = ""
        If lastBit.EndsWith("&") Then
            sSeperate = ""
        ElseIf lastBit.EndsWith("?") Then
            sSeperate = ""
        ElseIf lastBit.Contains("?") Then
            sSeperate = "&"
        Else
            sSeperate = "?"
        End If
        Return sAPIRoute & sSeperate & "authToken=" & Me.m_sAuthToken & "&ipAddress=" & Me.m_sServerIP & ""
    End Function

    Private Function BuildBaseAPIRoute() As String
        Return (IIf(m_bUseSSL, "https", "http")) & "://" & m_sServerIP & IIf(String.IsNullOrEmpty(m_sServerPort), "", ":" & m_sServerPort) & "/API/api"
    End Function

    ''' <summary>
    ''' Because a new client is built per call, changes that GetStatus makes to m_bUseSSL take
    ''' effect on the next request.
    ''' </summary>
    Private Function BuildRestClient() As IRestClient
        Dim client As RestClient = New RestSharp.RestClient(BuildBaseAPIRoute())
        If Me.m_bIgnoreSSLErrors Then
            client.RemoteCertificateValidationCallback = AddressOf IgnoreSSL
        End If
        Return client
    End Function

    ''' <summary>
    ''' Used as the certificate validation callback when m_bIgnoreSSLErrors is set, so every
    ''' certificate is accepted.
    ''' </summary>
    Public Function IgnoreSSL() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Three steps run in order (validate the connection, compare the server's SSL state with
    ''' m_bUseSSL, then log in), and login is attempted only if the first two pass; sErr receives a
    ''' message describing the result.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim bRetVal As Boolean = False
        Dim client As RestClient = BuildRestClient()
        Try

            Dim request = New RestSharp.RestRequest("/AuthService/ValidateConnection", Method.GET)
            client.FollowRedirects = False
            request.AddHeader("Content-Type", "application/json")
            Dim response As IRestResponse = client.Execute(request)

            ' The body must be exactly the JSON string "connected", quotes included.
            If response.IsSuccessful AndAlso response.Content = """connected""" Then
                request = New RestRequest("/AuthService/CheckSSL", Method.GET)
                response = client.Execute(request)
                ' Mismatches fail: the server reports SSL but the client is not using it, or the
                ' client uses SSL but the server does not report it. Without SSL on either side
                ' the check passes with a warning.
                If response.IsSuccessful AndAlso response.Content = "true" Then
                    If m_bUseSSL Then
                        bRetVal = True
                        sErr = "Connected and SSL is enabled."
                    Else
                        bRetVal = False
                        sErr = "SSL Enabled on Server. Set Client to Use SSL"
                    End If
                Else
                    If m_bUseSSL Then
                        bRetVal = False
                        sErr = "SSL NOT Enabled on Server. Set Client to NOT Use SSL"
                    Else
                        bRetVal = True

                        sErr = "SSL Is NOT Enabled on Server. It's strongly reccomended."
                    End If
                    ' This clears m_bUseSSL whenever the server does not report SSL, so later
                    ' clients built by BuildRestClient use http.
                    m_bUseSSL = False
                End If
            Else
                sErr = response.ErrorMessage
                bRetVal = False
            End If

            If bRetVal Then
                ' The login body is built from the stored username, password and server IP, sent
                ' as JSON.
                request = New RestSharp.RestRequest("/AuthService/Login", Method.POST)
                Dim jObj As New Newtonsoft.Json.Linq.JObject
                jObj.Add("username", Me.m_sUsername)
                jObj.Add("password", Me.m_sPassword)
                jObj.Add("ipAddress", Me.m_sServerIP)
                request.AddJsonBody(jObj.ToString)
                response = client.Execute(request)
                If response.IsSuccessful Then
                    Dim jReturn As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(response.Content)
                    ' The token is kept only if present and non-empty; FixAPIRoute then appends it
                    ' to every later data request.
                    If jReturn.ContainsKey("authToken") AndAlso Not String.IsNullOrEmpty(jReturn("authToken")) Then
                        m_sAuthToken = jReturn("authToken")
                        sErr = "Auth Token: " & Me.m_sAuthToken
                        bRetVal = True
                    Else
                        bRetVal = False
                        sErr = "Login Failed"
                    End If
                Else
                    bRetVal = False
                    sErr = "Login Failed"
                End If

            End If



        Catch ex As Exception
            ' Any exception yields False, with the exception text in sErr.
            bRetVal = False
            sErr = GetExceptionText(ex, 25)
        End Try

        Return bRetVal

    End Function

End Class
