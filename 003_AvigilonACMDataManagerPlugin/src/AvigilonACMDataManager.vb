Imports System.Data.Common
Imports System.Xml
Imports DataManagerBase
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Models.ActivityData
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Models
Imports System.Xml.Serialization
Imports System.Net.Sockets
Imports System.Net

Imports System.IO
Imports Ralvaria.Utilities.modGeneral
Imports RestSharp
Imports RestSharp.Authenticators
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports Npgsql
Imports Ralvaria.Forms
Imports System.Globalization
Imports System.Threading

''' <summary>
''' A data manager for one remote access-control server; all state below is per instance, including
''' the cached REST client and the TCP listener.
''' </summary>
Public Class AvigilonACMDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Host name or IP of the REST API. It is combined with the scheme and port by
    ''' BuildBaseAPIRoute.
    ''' </summary>
    Private m_sServerIP As String = ""
    Private m_sUsername As String = ""
    ''' <summary>
    ''' Used together with m_sUsername for HTTP basic authentication on every REST call.
    ''' </summary>
    Private m_sPassword As String = ""
    ''' <summary>
    ''' Chooses https or http for the base route; the port is not changed to match.
    ''' </summary>
    Private m_bUseSSL As Boolean = True
    ''' <summary>
    ''' When True, BuildRestClient installs IgnoreSSL as the certificate validation callback.
    ''' SetSettings stores the inverse of the validate_ssl_cert setting here.
    ''' </summary>
    Private m_bIgnoreSSLErrors As Boolean = True

    ''' <summary>
    ''' Appended as ":port" only when non-empty, so an empty value lets the scheme's default port
    ''' apply.
    ''' </summary>
    Private m_sServerPort As String = "443"
    ''' <summary>
    ''' Gates the extra logging of full requests, responses and pushed event messages.
    ''' </summary>
    Private m_bOverlyVerboseAPIData As Boolean = True
    ''' <summary>
    ''' Fallback zone IDs that MapDoorData gives a door whose area DN is missing or not found
    ''' locally; -1 or any value of zero or below turns the fallback off.
    ''' </summary>
    Private m_iDefaultFromZoneID As Integer = -1
    Private m_iDefaultToZoneID As Integer = -1
    ''' <summary>
    ''' Chooses which success code AddActivity reports for a granted entry.
    ''' </summary>
    Private m_bUseLocalGrantForSuccess As Boolean = True
    ''' <summary>
    ''' If non-empty, GetStatus looks for a gateway whose cn matches this value, compared with the
    ''' server's cn in lower case.
    ''' </summary>
    Private m_sSpecifiedGatewayCN As String = ""
    ''' <summary>
    ''' Gateway CN that GetStatus discovers and persists. AddActivity can't post transactions while
    ''' it is empty.
    ''' </summary>
    Private m_sActualGatewayCN As String = ""

    ''' <summary>
    ''' TCP port for pushed XML events. StartWatchingTables starts the listener only when this is
    ''' above zero.
    ''' </summary>
    Private m_iXMLPort As Integer = -1

    ''' <summary>
    ''' When True, a partial table update also runs the incremental identity sync.
    ''' </summary>
    Private m_bPartialUsers As Boolean = True

    ''' <summary>
    ''' PostgreSQL connection parts for the server's transaction database, used by the activity and
    ''' occupancy polls. Host, port and database must all be set before any query runs.
    ''' </summary>
    Private m_sPostGREIPAddress As String = ""
    Private m_sPostGREPort As String = ""
    Private m_sPostGREDatabase As String = ""
    Private m_sPostGREUsername As String = ""
    Private m_sPostGREPassword As String = ""

    ''' <summary>
    ''' Highest loggeddateutc value seen by UpdateActivities, kept as text. It is persisted through
    ''' the latest_loggeddateutc setting so polling resumes after a restart.
    ''' </summary>
    Private m_sLatestLoggedDateUTC As String = ""

    ''' <summary>
    ''' Custom field map: each key is an identity XML element name, and each value is either a
    ''' UserData property name or text containing "(UDF" with a slot number.
    ''' </summary>
    Private m_htCustomFields As New Hashtable
    ''' <summary>
    ''' Badge status code to display name. MapBadgeData reads it forward and BadgeDataToXML reads it
    ''' in reverse.
    ''' </summary>
    Private m_htBadgeStatus As New Hashtable

    ''' <summary>
    ''' Role DN to the list of GroupData the role grants. UpdateRoles builds it, and the identity
    ''' mappers read it to create group-user rows.
    ''' </summary>
    Private htRoles As Hashtable = Nothing
    ''' <summary>
    ''' Prefixed reader external ID to the zone a swipe at that reader leads into.
    ''' GetZonesForEachReader builds it and the activity mappers read it.
    ''' </summary>
    Private htReaderZones As Hashtable = Nothing

    ''' <summary>
    ''' Create statement and schema version for the local ACM_BadgeStatus table, passed to
    ''' CreateTableIfNecessary in SetSettings.
    ''' </summary>
    Private g_htOnGuardTableCreateStatements As New Hashtable
    Private g_htOnGuardTableVersions As New Hashtable

#Region "XML Event Listening"
    ''' <summary>
    ''' Lock object. Every read or write of ClientList happens inside SyncLock on it, because the
    ''' listener thread adds clients while disconnect callbacks on client threads remove them.
    ''' </summary>
    Private bClientListSync As New Object
    ''' <summary>
    ''' Connected push clients. It is created lazily by the listener and set to Nothing when the
    ''' listener is stopped.
    ''' </summary>
    Private ClientList As List(Of Bosch5ThreadedTCPClient)

    Private listener As TcpListener = Nothing
    Private m_WatcherThread As Thread = Nothing

    ''' <summary>
    ''' Running flags are set by the threads themselves. Stop flags are set by StopXMLEventServer
    ''' and polled by the watcher loop.
    ''' </summary>
    Private m_bSyncThreadRunning As Boolean = False
    Private m_bWatcherThreadRunning As Boolean = False
    Private m_bStopWatcherThread As Boolean = False
    Private m_bStopSyncThread As Boolean = False

    ''' <summary>
    ''' Set by OnClientError when any client reports an error.
    ''' </summary>
    Private m_bWatcherThreadError As Boolean = False
    Private m_bWaitingForSyncThread As Boolean = False

#End Region


    ''' <summary>
    ''' Tells the base framework which kind of data manager this is.
    ''' </summary>
    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Return modDataManagerEnums.DATAMANAGER_TYPE.AVIGILON_ACM
    End Function
    ''' <summary>
    ''' Copies settings into fields after the base class stores them. Keys that are present are
    ''' assigned through late-bound conversion, so a stored "True" string becomes a Boolean. Most
    ''' absent keys reset to a fixed default.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)

        If ht.ContainsKey("server_ip") Then
            m_sServerIP = ht("server_ip")
        Else
            m_sServerIP = "10.10.7.205"
        End If

        If ht.ContainsKey("server_port") Then
            m_sServerPort = ht("server_port")
        Else
            m_sServerPort = "443"
        End If

        If ht.ContainsKey("username") Then
            m_sUsername = ht("username")
        Else
            m_sUsername = ""
        End If

        If ht.ContainsKey("password") Then
            m_sPassword = ht("password")
        Else
            m_sPassword = ""
        End If

        If ht.ContainsKey("use_ssl") Then
            m_bUseSSL = ht("use_ssl")
        Else
            m_bUseSSL = True
        End If

        ' The stored setting says whether to validate certificates, so it is inverted before being
        ' kept as the ignore flag. With the key absent, certificates are validated.
        If ht.ContainsKey("validate_ssl_cert") Then
            m_bIgnoreSSLErrors = Not ht("validate_ssl_cert")
        Else
            m_bIgnoreSSLErrors = False
        End If


        If ht.ContainsKey("verbose_api_data") Then
            m_bOverlyVerboseAPIData = ht("verbose_api_data")
        Else
            m_bOverlyVerboseAPIData = False
        End If


        ' The zone, grant and gateway keys are applied only when present, so an absent key leaves
        ' the field at its current value rather than resetting it.
        If ht.ContainsKey("from_zone_id") Then
            m_iDefaultFromZoneID = NullToInteger(ht("from_zone_id"), -1)
        End If

        If ht.ContainsKey("to_zone_id") Then
            m_iDefaultToZoneID = NullToInteger(ht("to_zone_id"), -1)
        End If

        If ht.ContainsKey("use_local_grant_for_success") Then
            m_bUseLocalGrantForSuccess = NullToBoolean(ht("use_local_grant_for_success"))
        End If

        ' Restores the gateway CN that GetStatus last persisted, so AddActivity can post
        ' transactions before the first status check of this run.
        If ht.ContainsKey("actual_gateway_cn") Then
            m_sActualGatewayCN = NullToString(ht("actual_gateway_cn"), "")
        End If

        If ht.ContainsKey("partial_sync_users") Then
            m_bPartialUsers = ht("partial_sync_users")
        Else
            m_bPartialUsers = True
        End If

        ' A missing or non-numeric port becomes -1, which keeps the XML listener off.
        If ht.ContainsKey("xml_events_port") Then
            m_iXMLPort = NullToInteger(ht("xml_events_port"), -1)
        Else
            m_iXMLPort = -1
        End If

        If ht.ContainsKey("postgre_ip_address") Then
            m_sPostGREIPAddress = ht("postgre_ip_address")
        Else
            m_sPostGREIPAddress = ""
        End If

        If ht.ContainsKey("postgre_port") Then
            m_sPostGREPort = ht("postgre_port")
        Else
            m_sPostGREPort = ""
        End If
        ' Unlike the other PostgreSQL parts, the database name has a non-empty default, so
        ' PostGRESettingsSet depends only on host and port being given.
        If ht.ContainsKey("postgre_database") Then
            m_sPostGREDatabase = ht("postgre_database")
        Else
            m_sPostGREDatabase = "TransactionDB"
        End If

        If ht.ContainsKey("postgre_username") Then
            m_sPostGREUsername = ht("postgre_username")
        Else
            m_sPostGREUsername = ""
        End If

        If ht.ContainsKey("postgre_password") Then
            m_sPostGREPassword = ht("postgre_password")
        Else
            m_sPostGREPassword = ""
        End If

        ' Watermark for incremental activity polling. An empty value makes UpdateActivities fall
        ' back to the last 24 hours.
        If ht.ContainsKey("latest_loggeddateutc") Then
            m_sLatestLoggedDateUTC = ht("latest_loggeddateutc")
        Else
            m_sLatestLoggedDateUTC = ""
        End If

        'Set Our Custom Field Hash to no defined in Settings
        If m_htSettings.ContainsKey("CustomFields") Then
            m_htCustomFields = m_htSettings("CustomFields")
        End If

        ' Makes sure the local badge status table exists, then loads its rows into m_htBadgeStatus
        ' so badge status names resolve before the first sync from the server. A failure here is
        ' only logged and does not stop the settings from applying.
        Try
            'Ensure our Badge Status table is delt with
            g_htOnGuardTableVersions("ACM_BadgeStatus") = 0
            g_htOnGuardTableCreateStatements("ACM_BadgeStatus") = "(INTERNAL_ID INTEGER PRIMARY KEY, ID TEXT, NAME TEXT)"
            ' The cache is filled only when CreateTableIfNecessary reports True; otherwise
            ' m_htBadgeStatus keeps whatever it already held.
            If g_dbConn.CreateTableIfNecessary("ACM_BadgeStatus", g_htOnGuardTableCreateStatements("ACM_BadgeStatus"), g_htOnGuardTableVersions("ACM_BadgeStatus"), "") Then
                Dim sSql As String = ""
                If Not FillBadgeStatusFromDatabase(sSql) Then
                    MyBase.RaiseLoggedEvent("Error Filling Badge Statuses:" & sSql, LOG_TYPE.ERROR)
                End If
            End If
        Catch ex As Exception
            MyBase.RaiseLoggedEvent("Exception Filling Badge Statuses:" & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try

    End Sub


    ''' <summary>
    ''' Starts the base watcher, then either starts the XML push listener or, when no port is set,
    ''' stops one left from an earlier configuration.
    ''' </summary>
    Public Overrides Sub StartWatchingTables()
        MyBase.StartWatchingTables()
        If m_iXMLPort > 0 Then
            StartXMLEventServer(m_iXMLPort)
        Else
            StopXMLEventServer()
        End If
    End Sub

    ''' <summary>
    ''' Stops the push listener as well, so its port is released when watching ends.
    ''' </summary>
    Public Overrides Sub StopWatchingTables()
        MyBase.StopWatchingTables()
        StopXMLEventServer()
    End Sub
    ''' <summary>
    ''' Opens the setup form on the shared settings table and local database connection, and returns
    ''' the dialog result.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim frm As New frmAvigilonACMDataManager
        Return frm.ShowAvigilonACMDataSetup(m_htSettings, g_dbConn)
    End Function
#Region "PostGRE Functions"

    ''' <summary>
    ''' Only host, port and database are required. Username and password may be blank and are passed
    ''' through as they are.
    ''' </summary>
    Private Function PostGRESettingsSet() As Boolean
        If String.IsNullOrWhiteSpace(m_sPostGREIPAddress) OrElse
        String.IsNullOrWhiteSpace(m_sPostGREPort) OrElse
        String.IsNullOrWhiteSpace(m_sPostGREDatabase) Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Builds an Npgsql keyword connection string from the raw setting values, with no quoting.
    ''' </summary>
    Private Function BuildPostGREConnString() As String
        Return "Host=" & m_sPostGREIPAddress & ";" &
       "Port=" & m_sPostGREPort & ";" &
       "Username=" & m_sPostGREUsername & ";" &
       "Password=" & m_sPostGREPassword & ";" &
       "Database=" & m_sPostGREDatabase
    End Function
    ''' <summary>
    ''' Opens and closes a connection to prove the PostgreSQL settings work. On failure sErr gets
    ''' the exception text and the result is False.
    ''' </summary>
    Private Function PostGRETestConnect(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Try
            Dim connstring As String = BuildPostGREConnString()

            Using conn As New NpgsqlConnection(connstring)
                conn.Open()
                If conn.State = ConnectionState.Open Then
                    bRet = True
                End If
                conn.Close()
            End Using
        Catch ex As Exception
            bRet = False
            sErr = GetExceptionText(ex, 25)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Runs a query against the PostgreSQL database and returns the filled rows, or Nothing with
    ''' sErr set when anything throws. A caller-supplied connection is used as given and left open;
    ''' only a connection opened here is closed and disposed in Finally.
    ''' </summary>
    Public Function GetPgDataRowsBySQL(sSQL As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataRowCollection

        Dim bCreatedConnection As Boolean = True

        Dim adp As DbDataAdapter = Nothing
        Dim cmd As DbCommand = Nothing
        Try
            If conn Is Nothing Then
                Dim connstring As String = BuildPostGREConnString()

                ' bCreatedConnection starts True for a caller-supplied connection and is cleared
                ' only when this method opens its own, so the Finally block disposes only
                ' connections opened here.
                bCreatedConnection = False
                conn = New NpgsqlConnection(connstring)
                conn.Open()
            End If


            cmd = New NpgsqlCommand(sSQL, CType(conn, NpgsqlConnection))
            If trans IsNot Nothing Then
                cmd.Transaction = trans
            End If
            adp = New NpgsqlDataAdapter(CType(cmd, NpgsqlCommand))

            Dim dt As New DataTable
            adp.Fill(dt)

            ' The Finally block runs before the return completes, but the rows remain usable
            ' because the DataTable holds its data after the connection is gone.
            Return dt.Rows
        Catch ex As Exception
            sErr = ex.Message
        Finally
            If Not bCreatedConnection AndAlso conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
            End If
            If adp IsNot Nothing Then
                adp.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
        Return Nothing
    End Function

#End Region


#Region "Avigilon Data Communication Functions"

    Private Function BuildBaseAPIRoute() As String
        Return IIf(m_bUseSSL, "https", "http") & "://" & m_sServerIP & IIf(String.IsNullOrEmpty(m_sServerPort), "", ":" & m_sServerPort) & ""
    End Function
    'Static Client object--- one for ALL comms to prevent too many open sessions
    Private Function BuildRestClient() As IRestClient
        ' Static locals in an instance method live once per data manager instance. The client and
        ' cookie jar are built on the first call, so later changes to address, credentials or SSL
        ' settings don't reach them, and session cookies are reused across calls.
        Static client As RestClient = Nothing
        Static cookieJar As New CookieContainer()
        If client Is Nothing Then
            ' The TLS 1.2 choice is process-wide on ServicePointManager and affects every other
            ' HTTP connection in the process.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            client = New RestClient(BuildBaseAPIRoute())
            client.CookieContainer = cookieJar
            ' A timeout of -1 means requests wait without limit, so an unresponsive server blocks
            ' the calling thread.
            client.Timeout = -1

            If m_bIgnoreSSLErrors Then
                client.RemoteCertificateValidationCallback = AddressOf IgnoreSSL
            End If

            client.Authenticator = New HttpBasicAuthenticator(m_sUsername, m_sPassword)
        End If
        Return client
    End Function


    ''' <summary>
    ''' VB relaxed delegate conversion lets this parameterless function be assigned as the
    ''' certificate validation callback, so every certificate passes whatever the callback's
    ''' arguments are.
    ''' </summary>
    Public Function IgnoreSSL() As Boolean
        'Accepts any certificate; only used when certificate validation is turned off in the settings
        Return True
    End Function


    'Returns the string data for a response
    Private Function RESTAvigilonData(sAPIRoute As String, method As Method, sPostData As String, ByRef sLocationHeaderOut As String, ByRef sResponse As String, ByRef sErr As String) As ACTIVITY_RESULT
        ' Sends one request through the shared client and turns the RestSharp response into an
        ' activity result. On success sResponse gets the body and sLocationHeaderOut the Location
        ' header. A status of 0 (no HTTP response) or 500 maps to SERVER_NOT_AVAILABLE and any
        ' other failure to FAILED, so callers can tell an unreachable server from a rejected
        ' request.
        Dim sw As New Stopwatch()
        sw.Start()
        Dim client As RestClient = BuildRestClient()
        Dim request As RestRequest = New RestRequest(sAPIRoute, method)

        ' A body is attached only when one is given, so the DELETE calls with an empty string send
        ' no content type.
        If Not String.IsNullOrEmpty(sPostData) Then
            request.AddHeader("Content-Type", "application/xml")
            request.AddParameter("application/xml", sPostData, ParameterType.RequestBody)
        End If
        If m_bOverlyVerboseAPIData Then
            MyBase.RaiseLoggedEvent(method.ToString & " Request to :" & sAPIRoute & vbCrLf & "Data:" & vbCrLf & sPostData, LOG_TYPE.INFORMATION)
        End If
        Dim responseData = client.Execute(request)
        If responseData.IsSuccessful Then
            If m_bOverlyVerboseAPIData Then
                MyBase.RaiseLoggedEvent(method.ToString & " request Returned in (" & sw.ElapsedMilliseconds & "ms):" & vbCrLf & responseData.Content, LOG_TYPE.INFORMATION)
            End If

            ' ModifyExternalRecord reads the new record's ID from the Location header after a
            ' create, so it is copied whenever one is present.
            For Each header In responseData.Headers
                If header.Name = "Location" Then
                    sLocationHeaderOut = header.Value
                End If
            Next

            sResponse = responseData.Content
            Return ACTIVITY_RESULT.SUCCESS
        Else
            Dim iaResult As ACTIVITY_RESULT = ACTIVITY_RESULT.FAILED
            MyBase.RaiseLoggedEvent("Error " & method.ToString & " data to Avigilon API: " & responseData.StatusCode & ":" & responseData.StatusDescription & ":" & responseData.ErrorMessage, LOG_TYPE.ERROR)
            If responseData.StatusCode = 0 Then '0 is coding for "Not Verified"
                iaResult = ACTIVITY_RESULT.SERVER_NOT_AVAILABLE
                If responseData.ErrorException IsNot Nothing Then
                    sErr = responseData.ErrorMessage
                End If
            ElseIf responseData.StatusCode = System.Net.HttpStatusCode.InternalServerError Then '500
                iaResult = ACTIVITY_RESULT.SERVER_NOT_AVAILABLE
                sErr = "Server InternalServerError "
                If Not String.IsNullOrEmpty(responseData.ErrorMessage) Then
                    sErr &= ": " & responseData.ErrorMessage
                End If
            Else
                sErr = "Some other Error when sending. "
                If Not String.IsNullOrEmpty(responseData.ErrorMessage) Then
                    sErr &= ": " & responseData.ErrorMessage
                End If

                iaResult = ACTIVITY_RESULT.FAILED
            End If
            Return iaResult
        End If
    End Function
    'Just returns the Avigilon API data
    Private Function GetAvigilonAPIData(sAPIRoute As String) As XmlDocument

        ' Fetches a route and parses the body as XML. It returns Nothing and logs status, message
        ' and exception when the call fails.
        Dim sw As New Stopwatch()
        sw.Start()
        Dim client As RestClient = BuildRestClient()
        Dim request As RestRequest = New RestRequest(sAPIRoute, Method.GET)
        ' FollowRedirects is a property of the shared client, so setting it here also applies to
        ' every later request, including RESTAvigilonData.
        client.FollowRedirects = False
        request.AddHeader("Content-Type", "application/xml")
        If m_bOverlyVerboseAPIData Then
            MyBase.RaiseLoggedEvent("API Query for " & sAPIRoute, LOG_TYPE.INFORMATION)
        End If
        Dim responseData = client.Execute(request)
        Dim xd As XmlDocument = Nothing
        If responseData.IsSuccessful Then
            If m_bOverlyVerboseAPIData Then
                MyBase.RaiseLoggedEvent("Full XML Returned in (" & sw.ElapsedMilliseconds & "ms):" & vbCrLf & responseData.Content, LOG_TYPE.INFORMATION)
            End If
            ' XmlDocument.Load throws on content that is not well-formed XML. That exception is
            ' not caught here and goes to the caller.
            Using sReader As New StringReader(responseData.Content)
                xd = New XmlDocument
                xd.Load(sReader)
            End Using
        Else
            Dim sErr As String = "Error Getting API Data: " & responseData.StatusCode & " : " & responseData.StatusDescription
            If Not String.IsNullOrEmpty(responseData.ErrorMessage) Then
                sErr &= vbCrLf & responseData.ErrorMessage
            End If
            If responseData.ErrorException IsNot Nothing Then
                sErr &= vbCrLf & GetExceptionText(responseData.ErrorException, 25)
            End If
            MyBase.RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
            xd = Nothing
        End If
        Return xd

    End Function

#End Region


    ''' <summary>
    ''' Sends a local card swipe to the server as a generated transaction on the discovered gateway.
    ''' It finds the reader external ID from the muster reader or from the door row and its
    ''' direction, picks a grant or deny code, and posts the query-string command. The HTTP outcome
    ''' is mapped the same way as in RESTAvigilonData.
    ''' </summary>
    Public Overrides Function AddActivity(obj As ActivityData, sender As Object, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As ACTIVITY_RESULT
        Dim iaResult As ACTIVITY_RESULT = ACTIVITY_RESULT.FAILED
        If TypeOf (obj) Is AlarmActivityData Then
            'We are processing a security alarm response activity.
            'XPE cannot currently handle this task, so the request is rejected.
            Return ACTIVITY_RESULT.FAILED
        Else
            ' GetStatus fills m_sActualGatewayCN, and SetSettings restores it from the
            ' actual_gateway_cn setting.
            If String.IsNullOrEmpty(m_sActualGatewayCN) Then
                'We are unable to continue without this
                'The gateway CN is updated when we do the get status call
                sErr = "Gateway CN Not Found. Restart Service or Data Manager"
                Return ACTIVITY_RESULT.SERVER_NOT_AVAILABLE
            End If

            Dim sExternalReaderID As String = ""
            ' A muster swipe has no door, so the reader comes from the base class muster lookup;
            ' no reader leaves the ID empty and the check further down rejects the activity.
            If TypeOf (obj) Is MusterActivityData Then
                'We do cardswipe events at the Reader level from here
                Dim musterReader As ReaderData = MyBase.getExternalMusterReaderId(obj, conn, trans, sErr)
                If musterReader IsNot Nothing Then
                    sExternalReaderID = musterReader.external_id
                End If
            Else
                If obj.door_id <= 0 Then
                    sErr = "Invalid Door ID:-1"
                    Return ACTIVITY_RESULT.INVALID_DATA
                End If

                ' The door row decides the direction. The door ID is an integer, so concatenating
                ' it into the SQL is limited to numeric text.
                Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT * FROM DOORS where id=" & obj.door_id, conn, trans, sErr)
                If dr Is Nothing Then
                    Return ACTIVITY_RESULT.RECORD_NOT_FOUND
                ElseIf dr Is Nothing OrElse dr.Count = 0 Then
                    sErr = "Could not find door_id: " & obj.door_id & ":" & sErr
                    Return ACTIVITY_RESULT.INVALID_DATA
                Else
                    Dim iExternalReader As Integer = -1

                    ' A swipe that ends in the door's zone_2 is treated as an entry and any other
                    ' as an exit. For example, a door with zone_1_id 3 and zone_2_id 5 and an
                    ' activity whose zone_end_id is 5 takes the entry branch.
                    If NullToInteger(dr(0)("zone_2_id"), -1) = obj.zone_end_id Then 'This is an entry
                        Dim sReader = NullToString(dr(0)("external_entry_reader_id"), "")
                        If Not String.IsNullOrEmpty(sReader) Then
                            Integer.TryParse(sReader, iExternalReader)
                        End If
                        sExternalReaderID = RemoveDMPrefix(NullToString(dr(0)("external_id"), ""))
                    Else 'This must then be an exit
                        Dim sReader = NullToString(dr(0)("external_exit_reader_id"), "")
                        If Not String.IsNullOrEmpty(sReader) Then
                            Integer.TryParse(sReader, iExternalReader)
                        End If
                        ' For an exit, external_data holds the paired door DN that MapDoorData
                        ' stored. UpdateDoorsAndReaders gives every door node a reader with the
                        ' same DN, so that DN names the other side's reader.
                        sExternalReaderID = NullToString(dr(0)("external_data"), "")
                    End If

                    ' When the door row gave no ID but names a local reader row, the reader's own
                    ' external ID is used, with the data manager prefix removed.
                    If String.IsNullOrEmpty(sExternalReaderID) AndAlso iExternalReader > 0 Then
                        sExternalReaderID = RemoveDMPrefix(g_dbConn.GetFieldFromID(iExternalReader, "readers", "external_id", "", conn, trans, "id", "", True))
                    End If

                End If
            End If

            If String.IsNullOrEmpty(sExternalReaderID) Then
                sErr = "Error Reader ExternalID: " & sExternalReaderID & " not mapped to Avigilon"
                Return ACTIVITY_RESULT.INVALID_DATA
            End If


            Dim client As RestClient = BuildRestClient()
            ' For example, reader ID R, badge 1001 and a timestamp produce
            ' "evdn=R&typ=30&cardno=1001&transtime=" followed by 14 digits and "Z". The timestamp
            ' is formatted as stored, with no conversion to UTC.
            Dim sActivityCommand As String = "evdn=" & sExternalReaderID & "&typ=30&cardno=" & obj.badge_no & "&transtime=" & obj.timestamp.ToString("yyyyMMddHHmmss") & "Z"

            'Add the pass fail indicator depending on the result
            Dim sGrantCodeToSend As String = ""
            ' A granted swipe sends one of two success codes depending on the setting. A denied
            ' swipe picks its code from the badge ID and then from keywords in the notes.
            If obj.entry_granted Then
                If m_bUseLocalGrantForSuccess Then
                    sGrantCodeToSend = "400" 'Local Entry Granted
                Else
                    sGrantCodeToSend = "13" 'Cardholder Granted
                End If
            Else
                'Determine "Why"
                Dim sNotes = NullToString(obj.notes, "")
                ' An unknown badge is checked before the notes. The notes are upper-cased and
                ' tested in the order below, and the first match wins, so notes containing both
                ' EXPIRED and INACTIVE send the expired code.
                If obj.badge_id <= 0 Then
                    'User is unknown
                    sGrantCodeToSend = "300" 'Cardholder Not Enrolled 

                ElseIf sNotes.ToUpper.Contains("EXPIRED") Then
                    sGrantCodeToSend = "302" 'Expired

                ElseIf sNotes.ToUpper.Contains("INACTIVE") Then
                    sGrantCodeToSend = "309" 'Inactive

                ElseIf sNotes.ToUpper.Contains("NOT ACTIVE YET") Then
                    sGrantCodeToSend = "329" 'Activation Data is in the future

                ElseIf sNotes.ToUpper.Contains("NOT AT THIS TIME") Then
                    sGrantCodeToSend = "311" 'InTimePeriod

                ElseIf sNotes.ToUpper.Contains("DENY ANTIPASSBACK") Then
                    sGrantCodeToSend = "319" 'Anti-Passback

                ElseIf sNotes.ToUpper.Contains("INVALID FACILITY CODE") Then
                    sGrantCodeToSend = "314" 'Invalid Facility Code

                Else 'Default to some other failure to DENY
                    sGrantCodeToSend = "309" 'Inactive

                End If
            End If
            sActivityCommand &= "&address=" & sGrantCodeToSend

            ' The command travels in the query string of a POST to the gateway's
            ' generate_transaction route, with no request body.
            Dim request As RestRequest = New RestRequest("/gateways/" & m_sActualGatewayCN & "/generate_transaction.xml?" & sActivityCommand, Method.POST)
            client.FollowRedirects = False
            request.AddHeader("Content-Type", "application/xml")
            Dim response = client.Execute(request)
            ' Only HTTP 200 counts as success. Any other 2xx status, such as 201 or 204, is
            ' reported as SERVER_NOT_AVAILABLE.
            If response.IsSuccessful Then
                If response.StatusCode = System.Net.HttpStatusCode.OK Then
                    iaResult = ACTIVITY_RESULT.SUCCESS
                Else
                    iaResult = ACTIVITY_RESULT.SERVER_NOT_AVAILABLE
                End If
            Else
                If response.StatusCode = 0 Then '0 is coding for "Not Verified"
                    iaResult = ACTIVITY_RESULT.SERVER_NOT_AVAILABLE
                    If response.ErrorException IsNot Nothing Then
                        sErr = response.ErrorMessage
                    End If
                ElseIf response.StatusCode = System.Net.HttpStatusCode.InternalServerError Then '500
                    iaResult = ACTIVITY_RESULT.SERVER_NOT_AVAILABLE
                    sErr = "Server InternalServerError "
                    If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                        sErr &= ": " & response.ErrorMessage
                    End If
                Else
                    sErr = "Some other Error when sending. "
                    If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                        sErr &= ": " & response.ErrorMessage
                    End If

                    iaResult = ACTIVITY_RESULT.FAILED
                End If
            End If

            Return iaResult

        End If
    End Function


    ''' <summary>
    ''' Checks that the API answers with at least one gateway and records its CN for AddActivity.
    ''' When PostgreSQL is configured, the database must connect too. sErr carries readable details
    ''' for both checks; an exception returns False.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Try
            Dim xd As XmlDocument = GetAvigilonAPIData("/gateways.xml")
            If xd Is Nothing Then
                sErr = "No Response from API"
                Return False
            ElseIf xd.SelectSingleNode("gateways") IsNot Nothing AndAlso xd.SelectSingleNode("gateways").ChildNodes.Count > 0 Then
                Dim xGatewayNode As XmlNode = Nothing
                If String.IsNullOrEmpty(m_sSpecifiedGatewayCN) Then
                    'Just use the first one
                    xGatewayNode = xd.SelectSingleNode("gateways").FirstChild
                Else
                    MyBase.RaiseLoggedEvent("Gateway Was Specified as " & m_sSpecifiedGatewayCN, LOG_TYPE.INFORMATION)

                    For Each n As XmlNode In xd.SelectSingleNode("gateways")
                        ' The server's cn is lower-cased before comparing, so only a lower-case
                        ' m_sSpecifiedGatewayCN can match; otherwise the first gateway is used and
                        ' the miss is logged.
                        If n("cn").InnerText.ToLower.Equals(m_sSpecifiedGatewayCN) Then
                            xGatewayNode = n
                            Exit For
                        End If
                    Next
                    If xGatewayNode Is Nothing Then
                        xGatewayNode = xd.SelectSingleNode("gateways").FirstChild
                        MyBase.RaiseLoggedEvent("Specified Gateway(" & m_sSpecifiedGatewayCN & ") NOT Found. Using: " & xGatewayNode.OuterXml, LOG_TYPE.ERROR)
                    End If
                End If

                ' Takes the cn value from the gateway's entryDN. For example, "cn=abc,ou=gateways"
                ' gives "abc".
                Dim sActualFound As String = ParseForNamespaceField(xGatewayNode("entryDN").InnerText, "cn")
                ' A changed CN is pushed back as a setting, so SetSettings restores it on the next
                ' start.
                If Not String.IsNullOrEmpty(sActualFound) AndAlso (Not sActualFound.Equals(m_sActualGatewayCN)) Then
                    m_sActualGatewayCN = sActualFound
                    Me.RaiseTableStateChangedFromDataManager("actual_gateway_cn", m_sActualGatewayCN)
                End If

                sErr = "Gateway found" & vbCrLf & "entryDN:" & xGatewayNode("entryDN").InnerText & vbCrLf & " plasecName:" & xGatewayNode("plasecName").InnerText
                bRet = True

            End If

            If PostGRESettingsSet() Then
                Dim sPgErr As String = ""
                Dim bPostGRESuccess As Boolean = PostGRETestConnect(sPgErr)
                ' A PostgreSQL failure turns an otherwise good status into False, and its error
                ' text follows the gateway details in sErr.
                If bRet AndAlso Not bPostGRESuccess Then
                    bRet = False
                End If
                If bPostGRESuccess Then
                    sPgErr = "PostGRE Connection Success"
                End If
                sErr &= vbCrLf & sPgErr
            End If
        Catch ex As Exception
            bRet = False
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Returns whole seconds since the Unix epoch. DateTime subtraction compares ticks only, so dt
    ''' is measured as if it were UTC whatever its Kind; for example, one minute past the epoch
    ''' gives 60.
    ''' </summary>
    Private Function GetEpochSeconds(dt As DateTime) As Integer
        Static dt1970 As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        Dim d1 = (dt - dt1970)
        Return CInt(d1.TotalSeconds)
    End Function

    ''' <summary>
    ''' Polls the PostgreSQL transaction table for new granted badge events, maps each row to a
    ''' BadgeActivityData, raises them as one batch and advances the persisted watermark. It returns
    ''' False in every shown path; a failed query is only logged.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean
        Dim bRet As Boolean = False

        If Not m_bActivitiesFromDM Then
            Return False
        End If
        Dim sErr As String = ""

        Dim sPreviousDate = m_sLatestLoggedDateUTC
        ' With no usable watermark the filter falls back to rows logged in the last 86400 seconds,
        ' one day, measured by the database clock.
        Dim sFilter As String = " AND loggeddateutc > (extract(epoch from NOW()) - 86400) " 'Last 24 hours
        Dim dLatestLoggedDate As Decimal
        ' The watermark is placed into the SQL text only after it parses as a number, so a stored
        ' value that is not numeric falls back to the one-day filter.
        If Not String.IsNullOrEmpty(m_sLatestLoggedDateUTC) AndAlso Decimal.TryParse(m_sLatestLoggedDateUTC, NumberStyles.Float, CultureInfo.InvariantCulture, dLatestLoggedDate) Then
            sFilter = " AND loggeddateutc > " & m_sLatestLoggedDateUTC
        End If
        ' Event type address 8 is the same value MapXMLActivityData treats as granted. Rows come
        ' newest first.
        Dim sSQL As String = "
SELECT to_timestamp(trxdateutc) as trxdateutc_time, *
from rpt_trx
where evtypeaddress=8 " & sFilter & "
--Add a time filter here
ORDER BY  loggeddateutc DESC, identitydn
"
        MyBase.RaiseLoggedEvent("Querying for PostGRE Activities: " & sSQL, LOG_TYPE.INFORMATION)
        Dim dr As DataRowCollection = GetPgDataRowsBySQL(sSQL, Nothing, Nothing, sErr)
        If dr IsNot Nothing Then
            If dr.Count > 0 Then 'We found activities
                ' The reader-to-zone map is built once and reused. UpdatePartials rebuilds it
                ' after each table sync.
                If htReaderZones Is Nothing Then
                    htReaderZones = GetZonesForEachReader(Nothing, Nothing, sErr)
                End If
                GetTableMappingsIntoHashTable("zones", "external_id", False, Nothing, Nothing)
                Dim htUsers As Hashtable = GetTableMappingsIntoHashTable("users", "external_id", False, Nothing, Nothing)
                Dim htReaders As Hashtable = GetTableMappingsIntoHashTable("readers", "external_id", False, Nothing, Nothing)
                Dim lstActivities As New List(Of BaseData)
                For Each r As DataRow In dr
                    Dim sLatestLogDate = NullToString(r("loggeddateutc"), "")

                    Dim act As ActivityData = MapPostGreActivity(r, htUsers, htReaderZones, htReaders)
                    If act IsNot Nothing Then
                        lstActivities.Add(act)
                    End If

                    ' Both sides are strings, so this is a text comparison; it orders numbers with
                    ' the same digit count correctly ("105" is greater than "100").
                    If sLatestLogDate > m_sLatestLoggedDateUTC Then
                        m_sLatestLoggedDateUTC = sLatestLogDate
                    End If
                Next
                If lstActivities IsNot Nothing AndAlso lstActivities.Count > 0 Then
                    MyBase.RaiseActivitiesAdded(lstActivities)
                End If
                ' The watermark is persisted only when it moved, which avoids a settings write on
                ' every poll that found nothing new.
                If Not sPreviousDate = m_sLatestLoggedDateUTC Then
                    Me.RaiseTableStateChangedFromDataManager("latest_loggeddateutc", m_sLatestLoggedDateUTC)
                End If
            End If
        Else
            MyBase.RaiseLoggedEvent("PostGRE pull of activities failed: " & sErr, LOG_TYPE.ERROR)
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Finds each identity's latest granted event in the last day whose lastacc equals its
    ''' transaction date, maps it to the zone its reader leads into, and raises these as last-zone
    ''' updates matched by external ID.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
        Dim bRet As Boolean = False

        If Not m_bPullOccupancy Then
            Return False
        End If

        Dim sErr As String = ""

        ' DISTINCT ON keeps the first row per identitydn under the inner ORDER BY, which sorts by
        ' trxdateutc descending within each identity, so each identity keeps only its newest
        ' event. The outer query then sorts the survivors newest first.
        Dim sSql As String = "
--Occupancy query (sorta, we may still need to filter by date)
SELECT * FROM (
	SELECT  DISTINCT ON (identitydn)
	to_timestamp(trxdateutc) as trxdateutc, to_timestamp(lastacc) , identitydn,sourcedn
from rpt_trx
where evtypeaddress=8
	AND lastacc = trxdate 
AND trxdateutc > (extract(epoch from NOW()) - 86400)
ORDER BY identitydn, trxdateutc DESC

	) as t
ORDER BY trxdateutc DESC
"


        Dim dr As DataRowCollection = GetPgDataRowsBySQL(sSql, Nothing, Nothing, sErr)
        If dr IsNot Nothing Then

            Dim htReaders As Hashtable = GetTableMappingsIntoHashTable("readers", "external_id", False, Nothing, Nothing)
            Dim htUsers As Hashtable = GetTableMappingsIntoHashTable("users", "external_id", False, Nothing, Nothing)

            If htReaderZones Is Nothing Then
                htReaderZones = GetZonesForEachReader(Nothing, Nothing, sErr)
            End If

            Dim lstZones As New List(Of BaseData)

            For Each r As DataRow In dr

                ' Rows whose reader has no zone, or that have no identity, come back as Nothing
                ' and are skipped.
                Dim uz As UserLastZoneData = MapUserLastZoneData(r, htUsers, htReaders)
                If uz IsNot Nothing Then
                    lstZones.Add(uz)
                End If

            Next
            'This is the only one that will need to find by the external ID's
            If lstZones IsNot Nothing AndAlso lstZones.Count > 0 Then
                MyBase.RaiseUsersLastZoneUpdated(lstZones, False)
            End If
        Else
            MyBase.RaiseLoggedEvent("PostGRE pull of occupancy failed: " & sErr, LOG_TYPE.ERROR)
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Builds a map from reader external ID to the zone a swipe at that reader leads into. Entry
    ''' readers map to their door's zone_2 and exit readers to zone_1; deleted doors and readers and
    ''' readers without an external ID are excluded.
    ''' </summary>
    Protected Function GetZonesForEachReader(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Hashtable
        Dim htReaderZones As New Hashtable
        Dim sExtraSQL As String = ""
        ' When the data manager has an ID prefix, only readers whose external ID starts with it
        ' are included, with single quotes doubled for the LIKE literal.
        If Not String.IsNullOrEmpty(MyBase.GetExternalIDPrefix()) Then
            sExtraSQL = " and readers.external_id LIKE '" & Replace(MyBase.GetExternalIDPrefix, "'", "''") & "%' "
        End If
        Dim sSQL As String = "SELECT readers.external_id, doors.zone_2_id as zone_id 
                                      from readers 
                                      INNER JOIN doors on doors.external_entry_reader_id = readers.id 
                                      INNER JOIN zones on zones.id= doors.zone_2_id 
                                      WHERE doors.deleted_at IS NULL and readers.deleted_at IS NULL and readers.external_id IS NOT NULL " & sExtraSQL
        Dim sSQL_Exit As String = "SELECT readers.external_id, doors.zone_1_id as zone_id 
                                      from readers 
                                      INNER JOIN doors on doors.external_exit_reader_id = readers.id 
                                      INNER JOIN zones on zones.id= doors.zone_1_id 
                                      WHERE doors.deleted_at IS NULL and readers.deleted_at IS NULL and readers.external_id IS NOT NULL " & sExtraSQL
        ' The UNION merges entry and exit rows. For a door with zone_1 3 and zone_2 5, entry
        ' reader X maps to 5 and exit reader Y to 3; a reader listed twice keeps whichever row
        ' comes last.
        Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL & " UNION " & sSQL_Exit, conn, trans, sErr)
        If dr IsNot Nothing Then
            For Each r As DataRow In dr
                Dim iZoneID As Integer = NullToInteger(r("zone_id"), -1)
                ' Rows with no zone are left out, so a missing key in the map means "zone
                ' unknown".
                If iZoneID > 0 Then
                    htReaderZones((NullToString(r("external_id"), ""))) = iZoneID
                End If
            Next
        End If
        Return htReaderZones
    End Function

    ''' <summary>
    ''' Turns one PostgreSQL transaction row into a badge activity. Reader and user DNs are looked
    ''' up with the data manager prefix in the local mapping tables. It returns Nothing when the row
    ''' has no id.
    ''' </summary>
    Private Function MapPostGreActivity(dr As DataRow, htUsers As Hashtable, htReaderZones As Hashtable, htReaders As Hashtable) As ActivityData
        If htUsers Is Nothing Then
            MyBase.RaiseLoggedEvent("MapPostGreActivity Error: Users Hashtable is Empty", LOG_TYPE.ERROR)
        End If
        If htReaderZones Is Nothing Then
            MyBase.RaiseLoggedEvent("MapPostGreActivity Error: ReadersZones Hashtable is Empty", LOG_TYPE.ERROR)
        End If
        If htReaders Is Nothing Then
            MyBase.RaiseLoggedEvent("MapPostGreActivity Error: htReaders Hashtable is Empty", LOG_TYPE.ERROR)
        End If

        Dim ad As New BadgeActivityData

        Dim sUserExternalIdentifier As String = NullToString(dr("identitydn"), "")

        Dim sReaderExternalIdentifier As String = NullToString(dr("sourcedn"), "")
        Dim dt = NullToDate(dr("trxdateutc_time"))


        ad.external_id = NullToString(dr("id"), "")
        ad.timestamp = dt

        ' Every lookup key carries GetExternalIDPrefix, because local external IDs are stored with
        ' that prefix.
        If Not String.IsNullOrEmpty(sReaderExternalIdentifier) AndAlso htReaderZones.ContainsKey(GetExternalIDPrefix() & sReaderExternalIdentifier) Then
            ad.zone_end_id = CInt(htReaderZones(GetExternalIDPrefix() & sReaderExternalIdentifier))
        End If
        'Reader ID
        If Not String.IsNullOrEmpty(sReaderExternalIdentifier) AndAlso htReaders.ContainsKey(GetExternalIDPrefix() & sReaderExternalIdentifier) Then
            ad.reader_id = CInt(htReaders(GetExternalIDPrefix() & sReaderExternalIdentifier))
        End If

        ' The user key is not checked first; CInt of a missing entry (Nothing) gives 0, so an
        ' unknown identity gets user_id 0.
        If Not String.IsNullOrEmpty(sUserExternalIdentifier) Then
            ad.user_id = CInt(htUsers(GetExternalIDPrefix() & sUserExternalIdentifier))
        End If

        ad.badge_no = (NullToString(dr("cardno"), ""))
        ad.user_name = NullToString(dr("fullname"), "")
        ' The activity query selects only the granted event type, so every mapped row is marked
        ' granted.
        ad.entry_granted = True
        If String.IsNullOrEmpty(ad.external_id) Then
            Return Nothing
        End If

        Return ad
    End Function
    ''' <summary>
    ''' Maps an occupancy row to a user's current zone. It reads the htReaderZones field directly
    ''' rather than a parameter, so that field must be filled first, as UpdateOccupancy does.
    ''' </summary>
    Private Function MapUserLastZoneData(dr As DataRow, htUsers As Hashtable, htReaders As Hashtable) As UserLastZoneData
        Dim ud As New UserLastZoneData
        Dim sUserExternalIdentifier As String = NullToString(dr("identitydn"), "")

        Dim sReaderExternalIdentifier As String = NullToString(dr("sourcedn"), "")
        Dim dt = NullToDate(dr("trxdateutc"))
        ud.current_zone_timestamp = dt

        ' The same event time serves as both the zone entry time and the last-seen time.
        ud.last_seen_timestamp = dt

        'Zone  ID
        If Not String.IsNullOrEmpty(sReaderExternalIdentifier) AndAlso htReaderZones.ContainsKey(GetExternalIDPrefix() & sReaderExternalIdentifier) Then
            ud.current_zone_id = CInt(htReaderZones(GetExternalIDPrefix() & sReaderExternalIdentifier))
        End If
        'Reader ID
        If Not String.IsNullOrEmpty(sReaderExternalIdentifier) AndAlso htReaders.ContainsKey(GetExternalIDPrefix() & sReaderExternalIdentifier) Then
            ud.last_seen_reader_id = CInt(htReaders(GetExternalIDPrefix() & sReaderExternalIdentifier))
        End If

        If Not String.IsNullOrEmpty(sUserExternalIdentifier) Then
            ' The user is identified by the prefixed identity DN, not a local ID, which is why
            ' UpdateOccupancy raises the list for matching by external ID.
            ud.external_id = GetExternalIDPrefix() & sUserExternalIdentifier
        End If


        ' A row without an identity or a known zone is dropped, since there is nothing to place
        ' the user in.
        If String.IsNullOrEmpty(ud.external_id) OrElse ud.current_zone_id <= 0 Then
            Return Nothing
        End If

        Return ud
    End Function
    ''' <summary>
    ''' Runs the partial sync. Only the USERS table entries are marked busy around it, because that
    ''' is the only user data a partial run may touch. It always returns True; errors are only
    ''' logged.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        'Sync all our Base Records that need to be complete for Activities
        Dim sErr As String = ""
        MyBase.RaiseLoggedEvent("Partial Table Update Begin: " & " " & Now.ToLongTimeString, LOG_TYPE.ACTIONS)

        ' The busy flags are set before and cleared after the run; nothing else in the shown code
        ' reads them.
        For Each t In g_Tables
            If t.m_listEnum = modDataManagerEnums.LISTS.USERS Then
                t.m_busy = True
            End If
        Next
        UpdatePartials(True, sErr)
        MyBase.RaiseLoggedEvent("Partial Table Update Finish: " & " " & Now.ToLongTimeString, LOG_TYPE.ACTIONS)

        For Each t In g_Tables
            If t.m_listEnum = modDataManagerEnums.LISTS.USERS Then
                t.m_busy = False
            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' Full sync. Every table is marked busy, the base records are refreshed without the
    ''' incremental user step, and then the complete identity set is fetched so removals can be
    ''' detected. The identity step runs only if the base step succeeded.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        Dim bRet As Boolean = True
        Dim sErr As String = ""

        MyBase.RaiseLoggedEvent("Full Table Update Begin: " & " " & Now.ToLongTimeString, LOG_TYPE.ACTIONS)
        For Each t In g_Tables
            t.m_busy = True
        Next
        bRet = UpdatePartials(False, sErr)
        If bRet Then
            bRet = UpdateUsersBadgesPhotos(False, sErr)
        End If
        'Sync all our base records that need to be complete for Activities
        MyBase.RaiseLoggedEvent("Full Table Update Finish: " & " " & Now.ToLongTimeString, LOG_TYPE.ACTIONS)
        For Each t In g_Tables
            t.m_busy = False
        Next
        Return bRet
    End Function

    ''' <summary>
    ''' Refreshes one list on request. Doors, readers and zones are kept in Static lists across
    ''' calls so a groups refresh can reuse the doors from an earlier readers refresh.
    ''' </summary>
    Public Overrides Function UpdateSingleTable(ByVal sender As Object, ByVal listName As modDataManagerEnums.LISTS, ByVal bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean
        Static lstDoors As List(Of BaseData) = Nothing
        Static lstReaders As List(Of BaseData) = Nothing
        Static lstZones As List(Of BaseData) = Nothing
        Static lstGroups As List(Of BaseData) = Nothing
        Static lstGroupsReaders As List(Of BaseData) = Nothing

        Dim bRet As Boolean = True

        Select Case listName
            Case modDataManagerEnums.LISTS.READERS
                ' When no reader list is cached yet, the call first recurses with DOORS. That
                ' value has no branch in the Select below and returns True, so the
                ' doors-and-readers fetch that follows does the actual work.
                If lstReaders Is Nothing Then
                    bRet = UpdateSingleTable(sender, modDataManagerEnums.LISTS.DOORS, bPartial, sErr)
                End If
                If bRet Then
                    Dim lstNewReaders As List(Of BaseData) = Nothing, lstNewDoors As List(Of BaseData) = Nothing
                    bRet = UpdateDoorsAndReaders(sErr, lstNewReaders, lstNewDoors)
                    ' The cache is replaced only after a successful fetch, so a failed call keeps
                    ' the previous lists.
                    If bRet Then lstReaders = lstNewReaders : lstDoors = lstNewDoors
                End If
            Case modDataManagerEnums.LISTS.GROUPS
                ' Groups need the door list to build group-reader rows, so the readers branch runs
                ' first to fill it.
                If lstDoors Is Nothing Then
                    bRet = UpdateSingleTable(sender, modDataManagerEnums.LISTS.READERS, bPartial, sErr)
                End If
                If bRet Then
                    bRet = UpdateGroupsAndGroupsReaders(lstDoors, sErr)
                End If
            Case modDataManagerEnums.LISTS.USERS
                bRet = UpdateUsersBadgesPhotos(bPartial, sErr)
            ' Zones are cleared and rebuilt on every request.
            Case modDataManagerEnums.LISTS.ZONES
                lstZones = Nothing
                bRet = UpdateZones(sErr, lstZones)
            ' These lists have nothing to pull here, and they fall through with True.
            Case modDataManagerEnums.LISTS.BADGE_TYPES
            Case modDataManagerEnums.LISTS.ACTIVITIES
            Case modDataManagerEnums.LISTS.USERS_LAST_ZONE

        End Select

        Return bRet
    End Function

    ''' <summary>
    ''' Downloads the badge status lookup list, rebuilds m_htBadgeStatus from it, deletes local rows
    ''' whose code is gone and inserts or updates the rest in ACM_BadgeStatus. It returns False only
    ''' when the API gave no document.
    ''' </summary>
    Private Function UpdateBadgeStatusLookupTable(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Dim xd As XmlDocument = GetAvigilonAPIData("/udef_lists/badge_status.xml")
        If xd Is Nothing Then
            MyBase.RaiseLoggedEvent("Error Getting Badge Statuses from Avigilon", LOG_TYPE.ERROR)
            Return False
        ElseIf xd("lookups") IsNot Nothing Then
            m_htBadgeStatus.Clear()

            For Each n As XmlNode In xd.SelectSingleNode("lookups")
                Dim sName As String = ""
                If n("descriptions") IsNot Nothing Then
                    ' The display name is the first description's text, and entries with a blank
                    ' name are skipped. For example, a lookup stored as "3" with description
                    ' "Lost" becomes key "3", value "Lost".
                    sName = n("descriptions").FirstChild.InnerText
                End If

                If String.IsNullOrWhiteSpace(sName) Then
                    Continue For
                End If
                m_htBadgeStatus(n("plaseclookupValuetostore").InnerText) = sName
            Next

            'Clear any obsolete entries
            Dim sStringList As String = ""
            ' Stale rows are pruned only when at least one status came back, so an empty list from
            ' the server never empties the local table. Each code is quoted, with its quotes
            ' doubled, into the IN list.
            If m_htBadgeStatus.Keys.Count > 0 Then
                For Each k As String In m_htBadgeStatus.Keys
                    sStringList &= "'" & Replace(k, "'", "''") & "',"
                Next
                sStringList = sStringList.TrimEnd(","c)
                Dim sTempSQL As String = "DELETE from ACM_BadgeStatus where ID NOT IN (" & sStringList & ")"
                Dim sTempError As String = ""
                g_dbConn.ExecuteNonQuery(sTempSQL, sTempError)
            End If
            Dim lstDbFields As New List(Of String)
            Dim lstDbFieldValues As New List(Of Object)
            For Each s As String In (m_htBadgeStatus.Keys)
                Dim lstParams As New List(Of DbParameter)

                lstDbFields.Clear()
                lstDbFieldValues.Clear()

                lstDbFields.Add("ID")
                lstDbFieldValues.Add(s)

                lstDbFields.Add("NAME")
                lstDbFieldValues.Add(m_htBadgeStatus(s))
                '*************** Check if table already contains record ID (to avoid primary key violation) ****************

                lstParams.Add(g_dbConn.NewDbParameter("ID", DbType.String, s))
                ' Checks for an existing row by code first, so a repeated sync updates in place
                ' instead of inserting a duplicate.
                Dim iTempRecID As Integer = g_dbConn.ExecuteScalarQuery("SELECT INTERNAL_ID FROM ACM_BadgeStatus WHERE ID = @ID", lstParams, "")

                If iTempRecID > 0 Then
                    If g_dbConn.UpdateRecord(lstDbFields, lstDbFieldValues, "ACM_BadgeStatus", "", " WHERE INTERNAL_ID=" & iTempRecID, , , , sErr) < 0 Then
                        bRet = False
                        Exit For
                    End If
                Else
                    If Not g_dbConn.InsertRecord(lstDbFields, lstDbFieldValues, "ACM_BadgeStatus", , , , sErr) Then
                        bRet = False
                        Exit For
                    End If
                End If
            Next
            ' bRet is set to True after the loop whatever the loop did, and sErr keeps any message
            ' from a failed insert or update.
            bRet = True
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Loads the local copy of the badge status lookup into m_htBadgeStatus, adding to or
    ''' overwriting entries without clearing the table first.
    ''' </summary>
    Private Function FillBadgeStatusFromDatabase(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False

        Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT * from ACM_BadgeStatus", Nothing, Nothing, sErr)
        If dr IsNot Nothing Then
            For Each r As DataRow In dr
                m_htBadgeStatus(NullToString(r("ID"), "")) = NullToString(r("NAME"), "")
            Next
            bRet = True
        End If

        Return bRet
    End Function
#Region "Table Update Functions"
    ''' <summary>
    ''' Refreshes the base records that activities and identities depend on, in order, stopping at
    ''' the first failure. Badge statuses come first for MapBadgeData, zones before doors because
    ''' MapDoorData looks up zone IDs in the local zones table, and groups before roles because
    ''' UpdateRoles reads the local groups mapping.
    ''' </summary>
    Private Function UpdatePartials(bFromPartial As Boolean, ByRef sErr As String) As Boolean
        Dim bRet As Boolean = True

        'Build lists and populate from ACM API
        Dim lstReaders As New List(Of BaseData)
        Dim lstZones As New List(Of BaseData)
        Dim lstDoors As New List(Of BaseData)
        If bRet Then
            bRet = UpdateBadgeStatusLookupTable(sErr)
        End If
        If bRet Then
            bRet = UpdateZones(sErr, lstZones)
        End If

        If bRet Then
            bRet = UpdateDoorsAndReaders(sErr, lstReaders, lstDoors)
        End If

        If bRet Then
            bRet = UpdateGroupsAndGroupsReaders(lstDoors, sErr)
        End If

        'Wipe our ROLE record list
        If bRet Then
            bRet = UpdateRoles(sErr)
        End If

        ' The incremental identity step runs only on the partial path and only when the
        ' partial_sync_users setting allows it; the full path does identities separately.
        If bFromPartial AndAlso m_bPartialUsers Then
            If bRet Then
                bRet = UpdateUsersBadgesPhotos(True, sErr)
            End If
        End If
        ' The reader-to-zone map is rebuilt even after a failure, so mapping uses whatever doors
        ' and readers are stored now.
        htReaderZones = GetZonesForEachReader(Nothing, Nothing, sErr)
        Return bRet
    End Function
#End Region

#Region "XML Event Handling"
    ''' <summary>
    ''' Adapter for log callbacks that pass a level and source; the source is not used.
    ''' </summary>
    Private Sub WriteLog(sMsg As String, ilvl As LOG_TYPE, isrc As LOG_SOURCE)

        MyBase.RaiseLoggedEvent(sMsg, ilvl)

    End Sub
    ''' <summary>
    ''' Clears the stop flags that StopXMLEventServer set; otherwise a new watcher thread would see
    ''' the old stop request and exit at once.
    ''' </summary>
    Private Sub StartXMLEventServer(iPort As Integer)
        Try
            m_bStopSyncThread = False
            m_bStopWatcherThread = False
            m_bSyncThreadRunning = False
            m_bWatcherThreadRunning = False

            StartThreadToWaitForTcpMessages()

        Catch ex As Exception
            MyBase.RaiseLoggedEvent("Error Starting XML Events Handler" & vbCrLf & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try
    End Sub
    ''' <summary>
    ''' Closes any current listener and clients first, so the port is free before the new thread
    ''' binds it. Then it replaces any earlier watcher thread.
    ''' </summary>
    Private Sub StartThreadToWaitForTcpMessages()
        StopThreadToWaitForTcpMessages()
        If m_WatcherThread IsNot Nothing Then
            Try
                ' Abort is tried on the old thread, and any exception from it is ignored so
                ' start-up continues.
                m_WatcherThread.Abort()
            Catch ex As Exception
            End Try

            m_WatcherThread = Nothing
        End If
        m_WatcherThread = New Thread(New ThreadStart(AddressOf ListenForWatcherThreadConnections))
        m_WatcherThread.Name = "AVIGILON MULTI-THREADED LISTENER"
        ' A background thread doesn't keep the process alive if stopping times out.
        m_WatcherThread.IsBackground = True
        m_WatcherThread.Start()
    End Sub

    ''' <summary>
    ''' Logs the remote endpoint when the client's socket is still reachable.
    ''' </summary>
    Private Sub OnClientConnect(ByVal tc As Bosch5ThreadedTCPClient)
        Dim sIP As String = ""
        If tc IsNot Nothing AndAlso tc.TcpClient IsNot Nothing AndAlso tc.TcpClient.Client IsNot Nothing Then
            sIP = " from Remote IP:" & tc.TcpClient.Client.RemoteEndPoint.ToString
        End If

        MyBase.RaiseLoggedEvent("Watcher Client Connected" & sIP, LOG_TYPE.DEBUG)
    End Sub
    Private Sub OnClientError(ByVal tc As Bosch5ThreadedTCPClient, ByVal sErrorMessage As String)
        MyBase.RaiseLoggedEvent("Watcher Client Error" & vbCrLf & sErrorMessage, LOG_TYPE.ERROR)
        m_bWatcherThreadError = True
    End Sub
    ''' <summary>
    ''' Frames pushed bytes into complete &lt;EVENT&gt;...&lt;/EVENT&gt; messages and queues each
    ''' one. An unfinished tail is kept for the next read. For example,
    ''' "&lt;EVENT&gt;a&lt;/EVENT&gt;&lt;EVENT&gt;b" queues the first event and keeps
    ''' "&lt;EVENT&gt;b" until more data arrives.
    ''' </summary>
    Private Sub OnProcessTcpData(tc As Bosch5ThreadedTCPClient, baData() As Byte, iReadLen As Integer)
        ' The Static buffer belongs to the instance, so every connected client shares one
        ' partial-message buffer.
        Static sCurrentMessage As String = ""
        ' The whole buffer is decoded as ASCII; the read length is not applied.
        Dim sMessages As String = Text.Encoding.ASCII.GetString(baData)
        If Not String.IsNullOrEmpty(sCurrentMessage) Then
            sMessages = sCurrentMessage & sMessages
            sCurrentMessage = ""
        End If
        While Not String.IsNullOrEmpty(sMessages)
            'Parse each message that we get... If its not closed yet, hold it off till next time
            Dim sValidMessage As String = ""
            Dim iStartPtr As Integer = sMessages.IndexOf("<EVENT>")
            ' With no start tag left, the remaining text can never become a message and is
            ' dropped.
            If iStartPtr < 0 Then
                sMessages = ""
                Exit While
            End If
            Dim iEndPtr As Integer = sMessages.IndexOf("</EVENT>")
            If iEndPtr < 0 Then
                'Didnt get the full message, the rest is kept for the next read
                Exit While
            End If
            ' The slice runs from the start tag to the end of the first closing tag. Text before
            ' the start tag is discarded, and the rest after the closing tag stays in the loop.
            sValidMessage = sMessages.Substring(iStartPtr, iEndPtr - iStartPtr + "</EVENT>".Length)
            If sValidMessage <> "" Then
                sMessages = sMessages.Substring(iEndPtr + "</EVENT>".Length)
                'Add this message to the queue!
                If m_bOverlyVerboseAPIData Then
                    MyBase.RaiseLoggedEvent(tc.ClientNumber & " Watcher Message: " & sValidMessage, LOG_TYPE.INFORMATION)
                End If
                ' The message is only queued here. The base queue later calls
                ' ProcessMessageQueueSoftwareEventList, which parses it off this socket thread.
                Me.InsertSoftwareEventObjectIntoMessageQueue(sValidMessage, "", False)
            End If
        End While
        If Not String.IsNullOrEmpty(sMessages) Then
            sCurrentMessage &= sMessages
        End If
    End Sub
    ''' <summary>
    ''' On Error Resume Next skips any failing step, such as an already closed socket, so the client
    ''' is still removed from the list.
    ''' </summary>
    Private Sub OnClientDisconnect(ByVal tc As Bosch5ThreadedTCPClient)
        Dim sIP As String = ""
        On Error Resume Next
        If tc IsNot Nothing AndAlso tc.TcpClient IsNot Nothing AndAlso tc.TcpClient.Client IsNot Nothing Then
            sIP = " from Remote IP:" & tc.TcpClient.Client.RemoteEndPoint.ToString
        End If

        MyBase.RaiseLoggedEvent("Watcher Client Disconnected" & sIP, LOG_TYPE.DEBUG)
        tc.Connected = False
        tc.TcpClient.Close()

        SyncLock bClientListSync
            ClientList.Remove(tc)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Watcher thread body. It binds all interfaces on the XML port, accepts clients, and starts
    ''' one reader thread per client with its handlers attached. In Finally it stops the listener
    ''' and clears the running flag.
    ''' </summary>
    Private Sub ListenForWatcherThreadConnections()
        MyBase.RaiseLoggedEvent("Starting Watcher Thread On Port:" & m_iXMLPort, LOG_TYPE.INFORMATION)
        Dim local As IPEndPoint = New IPEndPoint(IPAddress.Any, m_iXMLPort)
        listener = New TcpListener(local)

        Try
            listener.Start()
            m_bWatcherThreadRunning = True
            While True
                ' The stop flag is checked only between accepts. A thread blocked in
                ' AcceptTcpClient is released when another thread stops the listener, which makes
                ' the accept throw into the Catch below.
                If m_bStopWatcherThread Then
                    MyBase.RaiseLoggedEvent("Exited Avigilon Watcher Thread", LOG_TYPE.ACTIONS)
                    Exit While
                End If
                Thread.Sleep(50)

                If listener Is Nothing Then 'The listener was stopped
                    Exit While
                End If
                Dim client As TcpClient = listener.AcceptTcpClient()
                If client.Connected Then
                    Dim iClientNumber As Integer = 0
                    SyncLock bClientListSync
                        If ClientList Is Nothing Then
                            ClientList = New List(Of Bosch5ThreadedTCPClient)
                        End If
                        ' Client numbers come from the list size, so a number can repeat after
                        ' earlier clients disconnect.
                        iClientNumber = ClientList.Count + 1
                    End SyncLock
                    Dim ClientItem As New Bosch5ThreadedTCPClient(client, iClientNumber)

                    ' Handlers are attached before the client thread starts, so no connect, data
                    ' or close event is raised without a handler.
                    AddHandler ClientItem.ClientConnect, AddressOf OnClientConnect
                    AddHandler ClientItem.ClientClose, AddressOf OnClientDisconnect
                    AddHandler ClientItem.ClientError, AddressOf OnClientError
                    AddHandler ClientItem.ProcessTcpData, AddressOf OnProcessTcpData


                    SyncLock bClientListSync
                        If ClientList Is Nothing Then
                            ClientList = New List(Of Bosch5ThreadedTCPClient)
                        End If
                        ClientList.Add(ClientItem)
                        ClientItem.ClientThread.Start()
                    End SyncLock

                End If
            End While
        Catch ex As Exception
            MyBase.RaiseLoggedEvent("Error in watcher Thread: " & ex.Message, LOG_TYPE.ERROR)
        Finally
            ' The thread clears the shared listener when it ends, which is also what
            ' StartThreadToWaitForTcpMessages checks.
            If listener IsNot Nothing Then
                listener.Stop()
                listener = Nothing
            End If
            m_bWatcherThreadRunning = False
        End Try
    End Sub

    ''' <summary>
    ''' Marks a client disconnected, closes its socket and stream, and removes it from the list. Any
    ''' exception is swallowed so shutdown continues.
    ''' </summary>
    Private Sub CloseClient(ByRef cClient As Bosch5ThreadedTCPClient)
        Try
            Dim ns As NetworkStream = cClient.TcpClient.GetStream()
            cClient.Connected = False
            cClient.TcpClient.Close()
            ns.Flush()
            ns.Close()

            ' This runs while StopThreadToWaitForTcpMessages already holds the same lock; Monitor
            ' locks are re-entrant on one thread, so the nested SyncLock doesn't deadlock.
            SyncLock bClientListSync
                ClientList.Remove(cClient)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Stops the listener, which releases a blocked accept, then closes every client. The client
    ''' list is always set to Nothing in Finally, including after the early Exit Sub.
    ''' </summary>
    Private Sub StopThreadToWaitForTcpMessages()

        Try
            If listener IsNot Nothing Then
                listener.Stop()
            End If
        Catch ex As SocketException

        Finally
            listener = Nothing
        End Try

        Try
            SyncLock bClientListSync
                If ClientList Is Nothing OrElse ClientList.Count = 0 Then
                    Exit Sub
                End If

                ' Walks backwards because CloseClient removes each entry from the list being
                ' walked.
                For iPos As Integer = ClientList.Count - 1 To 0 Step -1
                    Dim ClientItem As Bosch5ThreadedTCPClient = ClientList(iPos)
                    CloseClient(ClientItem)
                Next
            End SyncLock
        Catch ex As SocketException
        Finally
            ClientList = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Signals both threads to stop, closes the listener and clients, then waits about a second per
    ''' check for up to 35 checks while either running flag is set, logging every fifth second
    ''' before giving up.
    ''' </summary>
    Private Sub StopXMLEventServer()
        m_bStopSyncThread = True
        m_bStopWatcherThread = True

        StopThreadToWaitForTcpMessages()
        Dim iAbortCounter As Integer = 0
        Do While m_bWatcherThreadRunning Or m_bSyncThreadRunning
            iAbortCounter += 1
            If iAbortCounter > 35 Then
                Exit Do
            End If
            If iAbortCounter Mod 5 = 0 Then
                If m_bWatcherThreadRunning And m_bSyncThreadRunning Then
                    MyBase.RaiseLoggedEvent("Waiting to Stop Watcher and Sync Thread. Seconds past: " & iAbortCounter, LOG_TYPE.ACTIONS)
                ElseIf m_bWatcherThreadRunning Then
                    MyBase.RaiseLoggedEvent("Waiting to Stop Watcher Thread. Seconds past: " & iAbortCounter, LOG_TYPE.ACTIONS)
                ElseIf m_bSyncThreadRunning Then
                    MyBase.RaiseLoggedEvent("Waiting to Stop Sync Thread. Seconds past: " & iAbortCounter, LOG_TYPE.ACTIONS)
                End If
            End If
            Thread.Sleep(1000)
        Loop
    End Sub

    ''' <summary>
    ''' Returns the element name of a leaf node (no children or one text child) whose name starts
    ''' with PLASEC, compared in upper case. The recursive calls' results are not used, so a
    ''' container node always yields Nothing.
    ''' </summary>
    Private Function ProcessNode(node As XmlNode) As String
        'Terminate if terminal, otherwise keep going
        If Not node.HasChildNodes OrElse (node.ChildNodes.Count = 1 AndAlso TypeOf (node.FirstChild) Is XmlText) Then
            'terminal
            If node.Name.ToUpper.StartsWith("PLASEC") Then
                Return node.Name
            End If
        Else
            'node

            For Each n As XmlNode In node.ChildNodes
                ProcessNode(n)
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Lists identity field names by fetching one identity with user-defined fields included. It
    ''' returns its leaf PLASEC element names plus each child name under userDefined. The list
    ''' argument is not used, and any error leaves whatever was collected.
    ''' </summary>
    Public Overrides Function GetTableDataFields(ByVal lst As modDataManagerEnums.LISTS) As List(Of String)
        Dim lstRet As New List(Of String)

        'Call this once to get a pull a UDF list and set was UDF is turned on for this DB
        Dim sQueryPrefix As String = "include_udf=true&"
        Try
            Dim xdTemp As XmlDocument
            ' perpage=1 keeps the request small, since only the element names of one record are
            ' needed.
            xdTemp = GetAvigilonAPIData("/identities.xml?" & sQueryPrefix & "adv_search_and_or=%7C&adv_search_cnt=1&adv_search_exec_search=true&adv_search_field_0=&adv_search_field_1=&adv_search_udf_0=&adv_search_udf_1=&adv_search_val_0=&adv_search_val_1=&fnam=&group_id=&id=&identity_search_exec_search=true&lnam=&page=1&perpage=1&qck_search_and_or=%7C&quick_search=true&search_pattern_0=2&search_pattern_1=2&search_pattern_fnam=2&search_pattern_lnam=2&tkn=")
            If xdTemp IsNot Nothing Then
                If xdTemp("identities") IsNot Nothing Then
                    Dim xd As XmlNode = xdTemp.SelectSingleNode("identities").FirstChild
                    For Each x As XmlNode In xd.ChildNodes
                        Dim sProcessedName = ProcessNode(x)
                        If Not String.IsNullOrEmpty(sProcessedName) Then
                            lstRet.Add(sProcessedName)
                        End If
                        'We have a UserdDefined(List of fields linked to users) node. 
                        If x.Name = "userDefined" Then
                            For Each u As XmlNode In x.ChildNodes

                                lstRet.Add(u.Name)
                            Next
                        End If
                    Next
                End If
            End If

        Catch ex As Exception

        End Try
        Return lstRet
    End Function

    ''' <summary>
    ''' Called by the base message queue for each stored pushed message. It recovers the XML text
    ''' and adds any mapped records to lst.
    ''' </summary>
    Public Overrides Function ProcessMessageQueueSoftwareEventList(obj As Object, ByRef lst As List(Of BaseData), conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim sMsg As String = obj
        'Use this to get the XML data
        Dim sXML As String = DeserializeSoftwareEventObject(obj)

        Return ProcessXMLMessage(sXML, lst)
    End Function

    ''' <summary>
    ''' Maps a pushed &lt;EVENT&gt; swipe to a BadgeActivityData, resolving user, reader, door, zone
    ''' and badge through local lookups. It returns Nothing only when the root is missing or the
    ''' reader-zone map can't be built.
    ''' </summary>
    Private Function MapXMLActivityData(ByVal xd As XDocument) As ActivityData
        'First get the badge from which we will initiate the door and zone data
        If htReaderZones Is Nothing Then
            htReaderZones = GetZonesForEachReader(Nothing, Nothing, "")
            If htReaderZones Is Nothing Then
                Return Nothing
            End If
        End If


        Dim adBadge As BadgeActivityData = Nothing
        Dim xeRoot As XElement = xd.Element("EVENT")

        If xeRoot IsNot Nothing Then
            adBadge = New BadgeActivityData
            ' The cn element is read without a check, so an event missing it throws, and
            ' ProcessXMLMessage catches that and reports failure.
            adBadge.external_id = xeRoot.Element("cn").Value

            adBadge.full_text = xd.ToString
            Dim sUserExternalID As String = ""
            If xeRoot.Element("plasectrxIdentityDN") IsNot Nothing Then
                sUserExternalID = xeRoot.Element("plasectrxIdentityDN").Value
            End If

            Dim sReaderExternalID As String = ""
            If xeRoot.Element("plasectrxSourceDN") IsNot Nothing Then
                sReaderExternalID = xeRoot.Element("plasectrxSourceDN").Value
            End If
            Dim sBadgeNo As String = ""
            If xeRoot.Element("plasectrxCardno") IsNot Nothing Then
                sBadgeNo = xeRoot.Element("plasectrxCardno").Value
            End If
            Dim sEventTimestamp As String = ""
            If xeRoot.Element("plasectrxPaneldateUTC") IsNot Nothing Then
                sEventTimestamp = xeRoot.Element("plasectrxPaneldateUTC").Value
            End If
            ' A missing panel date leaves an empty string, which fails to parse and throws into
            ' the same handler.
            Dim dt As DateTime = MapXMLStringToDateTime(sEventTimestamp)

            Dim sUser As String = ""
            If xeRoot.Element("plasectrxLname") IsNot Nothing Then
                sUser = xeRoot.Element("plasectrxLname").Value
            End If

            ' The name is "Last, First"; with no last name it starts with ", ".
            If xeRoot.Element("plasectrxFname") IsNot Nothing Then
                sUser &= ", " & xeRoot.Element("plasectrxFname").Value
            End If

            Dim sPlasecCtrxEvtypeaddress As String = ""
            If xeRoot.Element("plasectrxEvtypeaddress") IsNot Nothing Then
                sPlasecCtrxEvtypeaddress = xeRoot.Element("plasectrxEvtypeaddress").Value.Trim
            End If

            adBadge.user_name = sUser

            adBadge.user_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & sUserExternalID, "users", "external_id", -1, True)
            adBadge.reader_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & sReaderExternalID, "readers", "external_id", -1, True)
            ' Door lookup uses the reader's DN, because UpdateDoorsAndReaders gives each door node
            ' a reader with the same DN, so a swipe source names both records.
            adBadge.door_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & sReaderExternalID, "doors", "external_id", -1, True)
            If htReaderZones.ContainsKey(GetExternalIDPrefix() & sReaderExternalID) Then
                adBadge.zone_end_id = CInt(htReaderZones(GetExternalIDPrefix() & sReaderExternalID))
            End If
            adBadge.badge_no = sBadgeNo
            ' Badges are matched by number with no prefix, unlike the prefixed external-ID lookups
            ' above.
            adBadge.badge_id = g_dbConn.GetIDFromField(sBadgeNo, "badges", "badge_no", -1, False)

            ' Type address 8 counts as granted; every other type that reaches this method, here 7,
            ' is a denial whose event name goes into notes.
            adBadge.entry_granted = (sPlasecCtrxEvtypeaddress = "8")
            adBadge.timestamp = dt
            If xeRoot.Element("plasectrxEventname") IsNot Nothing Then
                adBadge.notes = xeRoot.Element("plasectrxEventname").Value
            End If
        End If

        Return adBadge
    End Function
    ''' <summary>
    ''' Parses a 14-digit timestamp ending in a literal Z as UTC and returns it in local time. Text
    ''' containing a minus sign uses an offset-bearing format instead. ParseExact throws on text
    ''' that fits neither pattern.
    ''' </summary>
    Private Function MapXMLStringToDateTime(ByVal sValue As String) As DateTime
        Dim sFmt As String = "yyyyMMddHHmmssZ"
        If sValue.Contains("-") Then
            sFmt = "yyyyMMddHHmmsszzzz"
        End If

        Dim dt As DateTime = DateTime.ParseExact(sValue, sFmt, System.Globalization.CultureInfo.InvariantCulture)

        'Convert to local time
        Return dt.ToLocalTime
    End Function
    ''' <summary>
    ''' Dispatches one pushed XML event. Swipes become activities, identity, token and photo audit
    ''' events re-download or delete the affected identity, and anything else is ignored and counted
    ''' as handled. It returns False when parsing fails or an audit event names no identity.
    ''' </summary>
    Private Function ProcessXMLMessage(sMsg As String, ByRef Lst As List(Of BaseData)) As Boolean
        Dim bRet As Boolean = True
        Try
            Dim xd As XDocument = XDocument.Parse(sMsg)
            Dim xeMain As XElement = xd.Element("EVENT")
            ' Messages with no event type are accepted and dropped. A message without an EVENT
            ' root throws here and is caught below as a parse failure.
            If xeMain.Element("plasectrxEvtypeaddress") Is Nothing Then
                'We dont care, its not here
                Return True
            End If

            Dim sEventType As String = xeMain.Element("plasectrxEvtypeaddress").Value.Trim
            Dim sEventSubType As String = ""
            ' Type 13 without a message subtype can't be classified, so it is dropped as handled.
            If sEventType = "13" AndAlso xeMain.Element("plasectrxMsg") Is Nothing Then
                Return True
            End If
            If xeMain.Element("plasectrxMsg") IsNot Nothing Then
                sEventSubType = xeMain.Element("plasectrxMsg").Value.Trim
            End If

            If sEventType = "8" OrElse sEventType = "7" Then
                Dim ad As ActivityData = MapXMLActivityData(xd)
                If ad IsNot Nothing Then
                    'See if we ignore this
                    If ad.user_id <> -1 Then
                        Dim lstVerifyParams As New List(Of DbParameter)
                        lstVerifyParams.Add(g_dbConn.NewDbParameter("badge_no", DbType.String, ad.badge_no))
                        ' The timestamp goes into the SQL as text formatted to match how
                        ' badge_activities stores it, while the badge number is passed as a
                        ' parameter.
                        Dim sverify = "select id from badge_activities where badge_no=@badge_no AND timestamp='" & Format(ad.timestamp, "yyyy-MM-dd HH:mm:ss.FFFFFFF") & "'"
                        If g_dbConn.ExecuteScalarQuery(sverify, lstVerifyParams, "") > 0 Then
                            'Do Nothing
                            Return True
                        End If
                    End If

                    Lst.Add(ad)
                End If
            ElseIf sEventType = "13" AndAlso (sEventSubType = "plasecIdentity" OrElse sEventSubType = "plasecToken" OrElse sEventSubType = "plasecIdentitybinary") Then 'this is a user/audit event
                If m_bOverlyVerboseAPIData Then
                    MyBase.RaiseLoggedEvent("User Audit Event Detected:" & sMsg, LOG_TYPE.INFORMATION)
                End If
                Dim sExternalID As String = ""
                Dim sSourceDN As String = ""

                Dim sPlasecName As String = ""
                Dim bDeleted As Boolean = False
                If xeMain.Element("plasectrxEventname") IsNot Nothing Then
                    sPlasecName = xeMain.Element("plasectrxEventname").Value
                End If

                If sPlasecName = "Record deleted" Then
                    bDeleted = True
                End If

                If xeMain.Element("plasectrxSourceDN") IsNot Nothing Then
                    sSourceDN = xeMain.Element("plasectrxSourceDN").Value
                End If


                ' For a token event, a source DN such as "cn=T1,ou=tokens,cn=U1,..." matched on
                ' "ou=tokens,cn" gives "U1", the owning identity. Token and photo changes
                ' therefore re-download the whole owning identity.
                If sEventSubType = "plasecIdentity" Then
                    sExternalID = ParseForNamespaceField(sSourceDN, "cn")
                ElseIf sEventSubType = "plasecToken" Then
                    sExternalID = ParseForNamespaceField(sSourceDN, "ou=tokens,cn")
                ElseIf sEventSubType = "plasecIdentitybinary" Then
                    sExternalID = ParseForNamespaceField(sSourceDN, "ou=photos,cn")
                End If


                If Not String.IsNullOrEmpty(sExternalID) Then
                    If bDeleted Then
                        ' Deletion works on the full source DN, since the record type and the ID
                        ' to delete both come from it.
                        bRet = DeleteRowFromEvent(sSourceDN, Lst)
                    Else
                        bRet = DownloadAndUpdateSingleUserData(sExternalID, Lst)
                    End If
                Else
                    bRet = False
                End If

            Else
                If m_bOverlyVerboseAPIData Then
                    MyBase.RaiseLoggedEvent("Unknown XML Message Type " & vbCrLf & sMsg & vbCrLf & sMsg, LOG_TYPE.INFORMATION)
                End If
                Return True
            End If

        Catch ex As Exception
            bRet = False
            MyBase.RaiseLoggedEvent("Error Parsing XML Message " & vbCrLf & sMsg & vbCrLf & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try

        Return bRet
    End Function

#End Region
    ''' <summary>
    ''' Downloads all areas as zones, raises removals for local zones missing from the result, and
    ''' then raises updates. The comparison is skipped when the fetch failed, so an empty list is
    ''' never compared against the stored zones.
    ''' </summary>
    Private Function UpdateZones(ByRef sErr As String, ByRef lstZones As List(Of BaseData)) As Boolean
        Dim bRet As Boolean = False
        Try
            Dim xd As XmlDocument = GetAvigilonAPIData("/areas.xml")
            ' The caller's list is added to rather than replaced when one is passed in.
            If lstZones Is Nothing Then
                lstZones = New List(Of BaseData)
            End If

            If xd IsNot Nothing Then
                bRet = True

                If xd.SelectSingleNode("areas") IsNot Nothing Then
                    For Each nr As XmlNode In xd.SelectSingleNode("areas")
                        Dim zd As ZoneData = MapZoneData(nr)
                        If zd IsNot Nothing Then
                            lstZones.Add(zd)
                        End If
                    Next

                End If
            End If
        Catch ex As Exception
            bRet = False
            MyBase.RaiseLoggedEvent("Error Getting Areas:" & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try

        'Only take action if we were successful
        If bRet Then
            Dim lst As List(Of BaseData) = GetDeletedRecords("zones", lstZones)
            If lst.Count > 0 Then
                RaiseZonesRemoved(lst)
            End If
            If lstZones.Count > 0 Then
                RaiseZonesUpdated(lstZones)
            End If
        End If
        Return bRet

    End Function
    ''' <summary>
    ''' Zones are keyed by the area DN; a missing dn or plasecName element throws, which UpdateZones
    ''' catches.
    ''' </summary>
    Private Function MapZoneData(xd As XmlNode) As ZoneData
        Dim zd As New ZoneData
        zd.external_id = xd("dn").InnerText
        zd.name = xd("plasecName").InnerText
        Return zd
    End Function

    ''' <summary>
    ''' Downloads the readers route and raises reader removals and updates. UpdatePartials gets its
    ''' readers from UpdateDoorsAndReaders instead.
    ''' </summary>
    Private Function UpdateReaders(ByRef sErr As String, ByRef lstReaders As List(Of BaseData)) As Boolean
        Dim bRet As Boolean = False

        Dim xd As XmlDocument = GetAvigilonAPIData("/readers.xml")

        If lstReaders Is Nothing Then lstReaders = New List(Of BaseData)

        If xd IsNot Nothing Then
            bRet = True

            For Each rdr As XmlNode In xd.SelectSingleNode("readers")
                Dim rd As ReaderData = MapReaderData(rdr)
                If rd IsNot Nothing Then
                    lstReaders.Add(rd)
                End If
            Next


        End If

        'Only take action if we were successful
        If bRet Then
            Dim lst As List(Of BaseData) = GetDeletedRecords("readers", lstReaders)

            If lst.Count > 0 Then
                RaiseReadersRemoved(lst)
            End If
            If lstReaders.Count > 0 Then
                RaiseReadersUpdated(lstReaders)
            End If

        End If

        Return bRet


    End Function
    ''' <summary>
    ''' Rebuilds htRoles: for each installed role, the local groups for its access-group DNs plus
    ''' the role's own group row. DownloadAndUpdateSingleUserData and UpdateUsersBadgesPhotos expand
    ''' identity role DNs through it.
    ''' </summary>
    Private Function UpdateRoles(ByRef sErr As String) As Boolean
        'Stores roles data into a hashtable of GroupData list... We also must add in role data not within groups to correctly map
        Dim bRet As Boolean = True
        Try
            Dim htGroupMap As Hashtable = GetTableMappingsIntoHashTable("groups", "external_id")
            Dim xd As XmlDocument = GetAvigilonAPIData("/roles.xml")
            ' The table is replaced before the fetch, so a failed fetch leaves it empty rather
            ' than stale.
            htRoles = New Hashtable
            If Not xd Is Nothing AndAlso Not xd("roles") Is Nothing Then
                For Each xrole As XmlNode In xd.SelectSingleNode("roles")
                    ' A role with no plasecInstalled element counts as installed.
                    If xrole("plasecInstalled") Is Nothing OrElse xrole("plasecInstalled").InnerText = "TRUE" Then
                        'Find all groups within hashtable that we have matched

                        Dim lst As New List(Of GroupData)
                        If xrole("plasecroleAccessgroupDNs") IsNot Nothing Then
                            For Each uga As XmlNode In xrole.SelectSingleNode("plasecroleAccessgroupDNs")
                                If uga.InnerText IsNot Nothing Then
                                    Dim sExternalID As String = uga.InnerText
                                    ' Only access groups already stored locally with the prefixed
                                    ' DN are included, so groups must be synced before roles.
                                    If htGroupMap.ContainsKey(GetExternalIDPrefix() & sExternalID) Then
                                        Dim gd As New GroupData
                                        gd.id = CInt(htGroupMap(GetExternalIDPrefix() & sExternalID))
                                        gd.external_id = sExternalID
                                        lst.Add(gd)
                                    End If
                                End If
                            Next
                        End If

                        'Now create the dummy role group
                        Dim sExternalID1 = xrole("dn").InnerText
                        Dim gd1 As New GroupData
                        ' The role itself exists as a group row, added by
                        ' UpdateGroupsAndGroupsReaders with a "Role: " name. If that row is
                        ' missing, CInt of Nothing gives group ID 0.
                        gd1.id = CInt(htGroupMap(GetExternalIDPrefix() & sExternalID1))
                        gd1.external_id = sExternalID1
                        lst.Add(gd1)

                        'Add to our list
                        htRoles(xrole("dn").InnerText) = lst
                    End If
                Next
            End If

        Catch ex As Exception
            bRet = False
            MyBase.RaiseLoggedEvent("Error in UpdateRoles:" & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' A reader takes its DN and name from the node it is given, which UpdateDoorsAndReaders uses
    ''' to build one reader per door node.
    ''' </summary>
    Private Function MapReaderData(xd As XmlNode) As ReaderData
        Dim rd As New ReaderData
        rd.external_id = xd("dn").InnerText
        rd.name = xd("plasecName").InnerText
        Return rd
    End Function
    ''' <summary>
    ''' Returns Nothing for a role whose plasecroleActive is not exactly "TRUE"; a role without that
    ''' element throws.
    ''' </summary>
    Private Function MapRoleData(xd As XmlNode) As RoleData
        Dim rlD As New RoleData
        rlD.external_id = xd("dn").InnerText
        rlD.name = xd("plasecName").InnerText
        If xd("plasecroleActive").InnerText <> "TRUE" Then
            'Dont Use This Role
            Return Nothing
        End If

        Return rlD
    End Function
    ''' <summary>
    ''' Builds readers and doors from the doors route. Each door node yields a reader and a door
    ''' with the same DN, the reader is linked as the door's entry reader, and the reader of a
    ''' paired door is linked as its exit reader. It raises reader changes and then door changes.
    ''' </summary>
    Private Function UpdateDoorsAndReaders(ByRef sErr As String, ByRef lstReaders As List(Of BaseData), ByRef lstDoors As List(Of BaseData)) As Boolean
        Dim bRet As Boolean = False

        Dim xd As XmlDocument = GetAvigilonAPIData("/doors.xml")
        If lstDoors Is Nothing Then
            lstDoors = New List(Of BaseData)
        End If
        If lstReaders Is Nothing Then
            lstReaders = New List(Of BaseData)
        End If

        If xd IsNot Nothing Then
            bRet = True

            'Add the doors first
            For Each doornode As XmlNode In xd.SelectSingleNode("doors")
                Dim rd As ReaderData = MapReaderData(doornode)
                If Not rd Is Nothing Then
                    lstReaders.Add(rd)
                End If
                ' MapDoorData may reject a door by its access configuration. The reader is still
                ' kept but gets no dependency on it.
                Dim dd As DoorData = MapDoorData(doornode)
                If Not dd Is Nothing Then
                    If Not rd Is Nothing Then
                        'Add reader dependency
                        rd.lstDependencies.Add(New BaseDataDependency("external_entry_reader_id", dd))
                    End If
                    lstDoors.Add(dd)
                End If
            Next

            'Now Get the 2nd readers for Double reader doors
            For Each dd As DoorData In lstDoors
                If Not String.IsNullOrEmpty(dd.external_data) Then 'Paired Door External ID
                    For Each rd As ReaderData In lstReaders
                        If rd.external_id = dd.external_data Then
                            'This is the reader that we are the exit for
                            rd.lstDependencies.Add(New BaseDataDependency("external_exit_reader_id", dd))
                            Exit For
                        End If
                    Next
                End If
            Next

        End If

        'Only take action if we were successful
        If bRet Then
            Dim lst As List(Of BaseData) = GetDeletedRecords("readers", lstReaders)
            If lst.Count > 0 Then
                RaiseReadersRemoved(lst)
            End If
            If lstReaders.Count > 0 Then
                RaiseReadersUpdated(lstReaders)
            End If

            lst = GetDeletedRecords("doors", lstDoors)
            If lst.Count > 0 Then
                RaiseDoorsRemoved(lst)
            End If
            If lstDoors.Count > 0 Then
                RaiseDoorsUpdated(lstDoors)
            End If
        End If


        Return bRet

    End Function
    ''' <summary>
    ''' Maps a door node, resolving its two area DNs to local zone IDs and keeping the paired door
    ''' DN in external_data. Doors whose access configuration is present and not "0" or "1" are left
    ''' out.
    ''' </summary>
    Private Function MapDoorData(xd As XmlNode) As DoorData
        Dim dD As New DoorData
        dD.external_id = xd("dn").InnerText
        dD.name = xd("plasecName").InnerText

        If Not xd("plasecdoorAccesscfg") Is Nothing AndAlso Not String.IsNullOrEmpty(xd("plasecdoorAccesscfg").InnerText) _
            AndAlso xd("plasecdoorAccesscfg").InnerText <> "1" AndAlso xd("plasecdoorAccesscfg").InnerText <> "0" Then
            Return Nothing
        End If

        ' The about-area becomes zone_1, the side an exit leads to, and the in-area becomes
        ' zone_2, the side an entry leads to, matching how GetZonesForEachReader and AddActivity
        ' read them.
        If xd("plasecdoorApboutareaDN") IsNot Nothing Then
            'This is the zone next in (device point away from)...but we dont have readers for 1 side
            Dim sZoneExternalID1 As String = xd("plasecdoorApboutareaDN").InnerText

            If Not String.IsNullOrEmpty(sZoneExternalID1) Then
                dD.zone_1_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & sZoneExternalID1, "zones", "external_id", 1)
            End If
        End If
        If xd("plasecdoorApbinareaDN") IsNot Nothing Then
            Dim sZoneExternalID2 As String = xd("plasecdoorApbinareaDN").InnerText

            If Not String.IsNullOrEmpty(sZoneExternalID2) Then
                dD.zone_2_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & sZoneExternalID2, "zones", "external_id", 1)
            End If
        End If

        ' The configured fallback zones fill only the sides still at zero or below after the
        ' lookups.
        If dD.zone_1_id <= 0 AndAlso m_iDefaultFromZoneID > 0 Then
            dD.zone_1_id = m_iDefaultFromZoneID
        End If
        If dD.zone_2_id <= 0 AndAlso m_iDefaultToZoneID > 0 Then
            dD.zone_2_id = m_iDefaultToZoneID
        End If

        If xd("plasecdoorPaireddoorDN") IsNot Nothing Then
            dD.external_data = xd("plasecdoorPaireddoorDN").InnerText
        End If
        Return dD
    End Function


    ''' <summary>
    ''' Builds groups from access groups plus installed roles, and a group-reader row for each door
    ''' an access group covers. It raises group and then group-reader removals and updates, but only
    ''' if every fetch succeeded.
    ''' </summary>
    Private Function UpdateGroupsAndGroupsReaders(lstDoors As List(Of BaseData), ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False

        Dim xd As XmlDocument = GetAvigilonAPIData("/access_groups.xml")

        Dim lstGroups As New List(Of BaseData)
        Dim lstGroupsReaders As New List(Of BaseData)
        If xd IsNot Nothing Then
            bRet = True

            If xd.SelectSingleNode("access-groups") IsNot Nothing Then
                For Each groupNode As XmlNode In xd.SelectSingleNode("access-groups")
                    Dim gd As GroupData = MapGroupData(groupNode, lstDoors)

                    If gd IsNot Nothing Then
                        lstGroups.Add(gd)

                        If groupNode("plasecagroupDoorDNs") IsNot Nothing Then
                            For Each groupDoorNode As XmlNode In groupNode.SelectSingleNode("plasecagroupDoorDNs")
                                Dim sDoorExternalID As String = groupDoorNode.InnerText
                                'Now find this Reader
                                For Each dd As DoorData In lstDoors
                                    If dd.external_id = sDoorExternalID Then
                                        Dim gr As New GroupReaderData

                                        gr.external_id = gd.external_id & "_" & dd.external_id
                                        gr.reader_id = dd.external_entry_reader_id
                                        gd.lstDependencies.Add(New BaseDataDependency("group_id", gr))
                                        lstGroupsReaders.Add(gr)
                                    End If
                                    ' A door whose paired DN equals the group's door DN also adds
                                    ' a row for its exit reader, so both readers of a paired pair
                                    ' are granted.
                                    If Not String.IsNullOrEmpty(dd.external_data) AndAlso dd.external_data = sDoorExternalID Then
                                        Dim gr As New GroupReaderData

                                        gr.external_id = gd.external_id & "_" & dd.external_data
                                        gr.reader_id = dd.external_exit_reader_id
                                        gd.lstDependencies.Add(New BaseDataDependency("group_id", gr))
                                        lstGroupsReaders.Add(gr)
                                    End If

                                Next
                            Next
                        End If
                    End If
                Next
            End If

        End If

        'Get our roles if we were successful
        If bRet Then
            ' Roles also become groups, so identities can be tied to them through group-user rows.
            Dim xdRole As XmlDocument = GetAvigilonAPIData("/roles.xml")

            If xdRole IsNot Nothing Then
                bRet = True
                For Each groupNode As XmlNode In xdRole.SelectSingleNode("roles")
                    If groupNode("plasecInstalled") Is Nothing OrElse groupNode("plasecInstalled").InnerText = "TRUE" Then
                        Dim gd As GroupData = MapGroupData(groupNode, Nothing)
                        ' The "Role: " prefix tells these rows apart from access groups in the
                        ' local list; MapGroupData never returns Nothing here.
                        gd.name = "Role: " & gd.name
                        If gd IsNot Nothing Then
                            lstGroups.Add(gd)
                        End If
                    End If
                Next
            End If
        End If

        'Only take action if we were successful
        If bRet Then
            ' Groups are raised before group-readers so the readers' group_id dependencies can
            ' resolve.
            Dim lst As List(Of BaseData) = GetDeletedRecords("groups", lstGroups)
            If lst.Count > 0 Then
                RaiseGroupsRemoved(lst)
            End If
            If lstGroups.Count > 0 Then
                RaiseGroupsUpdated(lstGroups)
            End If
            'Process our Group Readers for Raise Add/Updates
            lst = GetDeletedRecords("groups_readers", lstGroupsReaders)
            If lst.Count > 0 Then
                RaiseGroupsReadersRemoved(lst)
            End If
            If lstGroupsReaders.Count > 0 Then
                RaiseGroupsReadersUpdated(lstGroupsReaders)
            End If
        End If


        Return bRet

    End Function
    ''' <summary>
    ''' Maps DN and name only. The list argument is created when Nothing but not otherwise used.
    ''' </summary>
    Private Function MapGroupData(xd As XmlNode, ByRef lstReaders As List(Of BaseData)) As GroupData
        Dim gd As New GroupData
        gd.external_id = xd("dn").InnerText
        gd.name = xd("plasecName").InnerText
        If lstReaders Is Nothing Then
            lstReaders = New List(Of BaseData)
        End If

        Return gd
    End Function
#Region "Single Change Event Database processors"
    ''' <summary>
    ''' Turns a deleted-record DN into one deletion record. A photo DN keeps only its owning
    ''' identity cn, because pictures are stored under the user's ID, while token and identity
    ''' deletions keep the full DN. The photo and token checks come first, so a DN holding several
    ''' markers goes to the most specific type.
    ''' </summary>
    Private Function DeleteRowFromEvent(sSourceDN As String, ByRef lst As List(Of BaseData)) As Boolean
        Dim bRet As Boolean = False
        Dim sTempExternalID As String = sSourceDN
        Dim bd As BaseData = Nothing
        If sSourceDN.Contains("ou=photos") Then
            sTempExternalID = ParseForNamespaceField(sSourceDN, "ou=photos,cn")
            bd = New PictureData()
            bd.external_id = sTempExternalID 'New Object we are deleting
            bd.deleted_at = Now.ToUniversalTime
            bRet = True
        ElseIf sSourceDN.Contains("ou=tokens") Then
            bd = New BadgeData()
            bd.external_id = sTempExternalID 'New Object we are deleting
            bd.deleted_at = Now.ToUniversalTime
            bRet = True
        ElseIf sSourceDN.Contains("ou=identities") Then
            bd = New UserData
            bd.external_id = sTempExternalID 'New Object we are deleting
            bd.deleted_at = Now.ToUniversalTime
            bRet = True
        End If
        If bd IsNot Nothing And bRet Then
            lst.Add(bd)
        End If

        Return bRet

    End Function

    ''' <summary>
    ''' Re-downloads one identity with its roles, tokens and photo and appends them to lst. It then
    ''' compares the local pictures, group-user rows and badges for that user and adds deletion
    ''' records for any the server no longer returned. A failed fetch is treated as nothing to do.
    ''' </summary>
    Private Function DownloadAndUpdateSingleUserData(sIdentity As String, ByRef lst As List(Of BaseData)) As Boolean
        Dim bRet As Boolean

        ' Role expansion needs htRoles, so it is loaded on first use when no table sync has built
        ' it.
        If htRoles Is Nothing Then
            UpdateRoles("")
        End If

        Dim xd As XmlDocument = GetAvigilonAPIData("/identities/" & sIdentity & ".xml")

        If xd Is Nothing Then
            bRet = True
        Else
            'Map the root identity element
            Dim xdIdentity As XmlNode = xd("identity")
            Dim ud As UserData = MapUserData(xdIdentity)

            Dim lstUserGroupRoles As New List(Of BaseData)
            Dim lstBadges As New List(Of BaseData)
            Dim lstPhotos As New List(Of BaseData)
            If Not ud Is Nothing Then
                lst.Add(ud)

                'Map their Roles
                If xdIdentity("plasecidentityRoleDNs") IsNot Nothing Then
                    For Each rl As XmlNode In xdIdentity.SelectSingleNode("plasecidentityRoleDNs")
                        If rl.InnerText IsNot Nothing Then
                            Dim sExternalID As String = rl.InnerText
                            If htRoles.ContainsKey(sExternalID) Then
                                Dim lstGroups As List(Of GroupData) = htRoles(sExternalID)
                                For Each gd As GroupData In lstGroups
                                    'For each group connected to this role add a GroupUserData object
                                    Dim gu As New GroupUserData
                                    ' The group-user ID is group DN, underscore, user DN, the same
                                    ' form the full sync uses, so both paths match the same local
                                    ' rows.
                                    gu.external_id = gd.external_id & "_" & ud.external_id
                                    gu.group_id = gd.id
                                    ud.lstDependencies.Add(New BaseDataDependency("user_id", gu))
                                    lst.Add(gu)
                                    lstUserGroupRoles.Add(gu)
                                Next
                            End If
                        End If
                    Next
                End If
                MyBase.RaiseLoggedEvent("Getting Badge/Photo Data for Identity : " & ud.external_id, LOG_TYPE.INFORMATION)
                'This is a Base user object.. lets get this guy's Badge and Picture data
                Dim sIdentity2 As String = ParseForNamespaceField(ud.external_id, "cn")
                Dim xdTokens As XmlDocument = GetAvigilonAPIData("/identities/" & sIdentity2 & "/tokens.xml")
                If xdTokens IsNot Nothing Then
                    If xdTokens("tokens") IsNot Nothing Then
                        For Each t As XmlNode In xdTokens.SelectSingleNode("tokens")
                            Dim bd As BadgeData = MapBadgeData(t, sIdentity2, m_htBadgeStatus)
                            If bd IsNot Nothing Then
                                ud.lstDependencies.Add(New BaseDataDependency("user_id", bd))
                                lst.Add(bd)
                                lstBadges.Add(bd)
                            End If
                        Next
                    End If
                End If

                Dim xdIdentityPhotos As XmlDocument = GetAvigilonAPIData("/identities/" & sIdentity2 & "/photos.xml")
                If xdIdentityPhotos IsNot Nothing AndAlso xdIdentityPhotos("objects") IsNot Nothing Then
                    Dim pd As PictureData = MapPictureData(xdIdentityPhotos)
                    If pd IsNot Nothing Then
                        ' The picture is keyed by the user's DN, which is also what the pictures
                        ' cleanup query below matches on.
                        pd.external_id = ud.external_id
                        ud.lstDependencies.Add(New BaseDataDependency("user_id", pd))
                        lst.Add(pd)
                        lstPhotos.Add(pd)
                    End If
                End If

                'Cleanup Code. Check our dependent objects for sanity
                Dim sSafeUserExternalID As String = Replace(ud.external_id, "'", "''")
                'Pictures
                Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL("
SELECT pictures.external_id from pictures
where pictures.external_id='" & sSafeUserExternalID & "' ")
                If dr IsNot Nothing Then
                    For Each r As DataRow In dr
                        'IF WE DONT SEE IT WITHIN OUR USER PICTURES LIST , DELETE IT
                        Dim bDelete As Boolean = False
                        For Each b As PictureData In lstPhotos
                            If b.external_id = NullToString(r("external_id"), "") Then
                                bDelete = True
                                Exit For
                            End If
                        Next
                        If Not bDelete Then
                            Dim pic As New PictureData
                            pic.external_id = NullToString(r("external_id"), "")
                            pic.deleted_at = Now.ToUniversalTime
                            lst.Add(pic)
                        End If
                    Next
                End If
                'GROUPS_USERS (ROLES)
                dr = g_dbConn.GetDataRowsBySQL("
SELECT groups_users.external_id from groups_users 
INNER join users on users.id=groups_users.user_id 
where groups_users.deleted_at IS NULL AND users.external_id='" & sSafeUserExternalID & "' ")
                If dr IsNot Nothing Then
                    For Each r As DataRow In dr
                        'IF WE DONT SEE IT WITHIN OUR USER ROLES LIST , DELETE IT
                        Dim bDelete As Boolean = False
                        For Each b As GroupUserData In lstUserGroupRoles
                            If b.external_id = NullToString(r("external_id"), "") Then
                                bDelete = True
                                Exit For
                            End If
                        Next
                        If Not bDelete Then
                            Dim groupUser As New GroupUserData
                            groupUser.external_id = NullToString(r("external_id"), "")
                            groupUser.deleted_at = Now.ToUniversalTime
                            lst.Add(groupUser)
                        End If
                    Next
                End If
                'Badges
                dr = g_dbConn.GetDataRowsBySQL("
SELECT badges.external_id from badges
INNER join users on users.id=badges.user_id 
where badges.deleted_at IS NULL AND users.external_id='" & sSafeUserExternalID & "' ")
                If dr IsNot Nothing Then
                    For Each r As DataRow In dr
                        'IF WE DONT SEE IT WITHIN OUR USER BADGES LIST , DELETE IT
                        Dim bDelete As Boolean = False
                        For Each b As BadgeData In lstBadges
                            If b.external_id = NullToString(r("external_id"), "") Then
                                bDelete = True
                                Exit For
                            End If
                        Next
                        If Not bDelete Then
                            Dim bd As New BadgeData
                            bd.external_id = NullToString(r("external_id"), "")
                            bd.deleted_at = Now.ToUniversalTime
                            lst.Add(bd)
                        End If
                    Next
                End If

                bRet = True
            Else
                bRet = False
            End If
        End If

        Return bRet

    End Function

#End Region
    'Paging seems broken on identities
    Private Function UpdateUsersBadgesPhotos(bPartial As Boolean, ByRef sErr As String) As Boolean
        ' Fetches active identities (the full set, or on partial runs only those modified since
        ' the latest stored timestamp) with their roles, tokens and photos, then raises users,
        ' badges, group-user rows and pictures. Removals are raised only on full runs, because a
        ' partial list is not the complete set.
        Dim bRet As Boolean = False

        Dim lstUsers As New List(Of BaseData)
        Dim lstBadges As New List(Of BaseData)
        Dim lstPictures As New List(Of BaseData)
        Dim lstGroupsUsers As New List(Of BaseData)

        Dim sTempUpdatedSinceDate As String = ""

        Dim sTempUDFPrefix As String = ""
        If ShouldIncludeUDF() Then
            sTempUDFPrefix = "include_udf=true&"
        End If

        Try
            ' The filter limits the full list to identities with status 1.
            Dim sTempAPIQuery As String = "/identities.xml?" & sTempUDFPrefix & "filter=(plasecIdstatus=1)"
            If bPartial Then
                'Try to find our latest User
                Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT MAX(external_data) from users where users.external_id IS NOT NULL and external_data IS NOT NULL and external_data <> '' ")
                If dr IsNot Nothing AndAlso dr.Count > 0 Then
                    sTempUpdatedSinceDate = NullToString(dr(0)(0), "")
                    If Not String.IsNullOrWhiteSpace(sTempUpdatedSinceDate) Then
                        Dim dtTmp As DateTime = MapXMLStringToDateTime(sTempUpdatedSinceDate)
                        ' The search compares dates only, so every identity changed on or after
                        ' that day comes back again, including ones already synced.
                        Dim sFormattedTime As String = dtTmp.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                        sTempAPIQuery = "/identities.xml?" & sTempUDFPrefix & "identity_search_exec_search=true&&adv_search_field_0=modifyTimestamp&adv_search_udf_0=Record%20Modification&adv_search_val_0=" & sFormattedTime & "&search_pattern_0=&adv_search_field_1=modifyTimestamp&adv_search_udf_1=Record%20Modification&adv_search_val_1=" & sFormattedTime & "&search_pattern_1=%3E=&adv_search_and_or=%7C&adv_search_cnt=1&adv_search_exec_search=true&quick_search=true&qck_search_and_or=%7C&lnam=&fnam=&tkn=&search_pattern_fnam=2&search_pattern_lnam=2&group_id=&id="
                    End If
                End If
            End If

            ' A partial run with no watermark does nothing and reports success; a full sync has to
            ' store timestamps first.
            If bPartial AndAlso String.IsNullOrWhiteSpace(sTempUpdatedSinceDate) Then
                Return True
            End If

            Dim xd As XmlDocument = GetAvigilonAPIData(sTempAPIQuery)

            If xd IsNot Nothing AndAlso xd("identities") IsNot Nothing Then
                bRet = True

                ' Each identity costs two more requests for tokens and photos; for example, 100
                ' identities make 201 calls in total.
                Dim iTotal As Integer = xd("identities").ChildNodes.Count
                Dim iCount As Integer = 0
                For Each n As XmlNode In xd.SelectSingleNode("identities")
                    iCount += 1
                    Dim ud As UserData = MapUserData(n)


                    If ud IsNot Nothing Then
                        'Look for roles and build user groups for these
                        If n("plasecidentityRoleDNs") IsNot Nothing Then
                            For Each rl As XmlNode In n.SelectSingleNode("plasecidentityRoleDNs")
                                If rl.InnerText IsNot Nothing Then
                                    Dim sExternalID As String = rl.InnerText
                                    ' Role expansion needs htRoles; it is loaded on first use if
                                    ' no table sync has filled it.
                                    If htRoles Is Nothing Then
                                        UpdateRoles("")
                                    End If
                                    If htRoles.ContainsKey(sExternalID) Then
                                        Dim lstGroups As List(Of GroupData) = htRoles(sExternalID)
                                        For Each gd As GroupData In lstGroups
                                            'For each group connected to this role add a GroupUserData object
                                            Dim gu As New GroupUserData

                                            gu.external_id = gd.external_id & "_" & ud.external_id
                                            ' The group and user DNs are also kept apart in
                                            ' external_data and external_data_2;
                                            ' ModifyExternalRecord reads the user DN from
                                            ' external_data_2.
                                            gu.external_data = gd.external_id
                                            gu.external_data_2 = ud.external_id
                                            gu.group_id = gd.id
                                            ud.lstDependencies.Add(New BaseDataDependency("user_id", gu))
                                            lstGroupsUsers.Add(gu)
                                        Next
                                    End If
                                End If
                            Next
                        End If

                        MyBase.RaiseLoggedEvent("Getting Badge/Photo Data for Identity (" & iCount & "/" & iTotal & "): " & ud.external_id, LOG_TYPE.INFORMATION)
                        lstUsers.Add(ud)

                        'This is a Base user object.. lets get this guy's Badge and Picture data
                        Dim sIdentity As String = ParseForNamespaceField(ud.external_id, "cn")
                        Dim xdTokens As XmlDocument = GetAvigilonAPIData("/identities/" & sIdentity & "/tokens.xml")
                        If xdTokens IsNot Nothing Then
                            If xdTokens("tokens") IsNot Nothing Then
                                For Each t As XmlNode In xdTokens.SelectSingleNode("tokens")
                                    Dim bd As BadgeData = MapBadgeData(t, sIdentity, m_htBadgeStatus)
                                    If bd IsNot Nothing Then
                                        ud.lstDependencies.Add(New BaseDataDependency("user_id", bd))
                                        lstBadges.Add(bd)
                                    End If
                                Next
                            End If
                        End If

                        Dim xdIdentityPhotos As XmlDocument = GetAvigilonAPIData("/identities/" & sIdentity & "/photos.xml")
                        If xdIdentityPhotos IsNot Nothing AndAlso xdIdentityPhotos("objects") IsNot Nothing Then
                            Dim pd As PictureData = MapPictureData(xdIdentityPhotos)
                            If pd IsNot Nothing Then
                                pd.external_id = ud.external_id
                                ud.lstDependencies.Add(New BaseDataDependency("user_id", pd))
                                lstPictures.Add(pd)
                            End If
                        End If

                    End If
                Next
            End If

        Catch ex As Exception
            MyBase.RaiseLoggedEvent("Error in identities sync: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            bRet = False
        End Try

        'Only take action if we were successful
        If bRet Then
            ' Only a full run has every current record, so only then are local users, group-user
            ' rows and badges missing from it treated as removed.
            If Not bPartial Then
                Dim lst As List(Of BaseData) = GetDeletedRecords("users", lstUsers)
                If lst.Count > 0 Then
                    RaiseUsersRemoved(lst)
                End If

                lst = GetDeletedRecords("groups_users", lstGroupsUsers)
                If lst.Count > 0 Then
                    RaiseGroupsUsersRemoved(lst)
                End If

                lst = GetDeletedRecords("badges", lstBadges)
                If lst.Count > 0 Then
                    RaiseBadgesRemoved(lst)
                End If
            End If
            If lstUsers.Count > 0 Then
                RaiseUsersUpdated(lstUsers, Nothing)
            End If
            If lstBadges.Count > 0 Then
                RaiseBadgesUpdated(lstBadges)
            End If
            If lstGroupsUsers.Count > 0 Then
                RaiseGroupsUsersUpdated(lstGroupsUsers)
            End If
            If lstPictures.Count > 0 Then
                'We can have pictures without a user ID
                RaisePicturesUpdated(lstPictures)
            End If
        End If


        Return bRet

    End Function

    ''' <summary>
    ''' Returns True when any mapped custom field key lacks "plasec", in any case, which marks it as
    ''' a user-defined field that the API only sends when asked.
    ''' </summary>
    Private Function ShouldIncludeUDF() As Boolean
        If m_htCustomFields IsNot Nothing AndAlso m_htCustomFields.Count > 0 Then
            For Each k As String In m_htCustomFields.Keys
                If Not k.ToLower.Contains("plasec") Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' Maps an identity node to UserData, keeping modifyTimestamp in external_data as the
    ''' partial-sync watermark. It then applies the custom field map: "(UDF" mappings fill numbered
    ''' slots in htCustomFields, and the others set a UserData property.
    ''' </summary>
    Private Function MapUserData(xd As XmlNode) As UserData
        If xd Is Nothing Then
            Return Nothing
        End If

        Dim ud As New UserData
        ud.external_id = xd("dn").InnerText

        If xd("plasecFname") IsNot Nothing Then
            ud.first_name = xd("plasecFname").InnerText
        End If
        If xd("plasecLname") IsNot Nothing Then
            ud.last_name = xd("plasecLname").InnerText
        End If

        If xd("plasecMI") IsNot Nothing Then
            ud.mi = xd("plasecMI").InnerText
        End If

        'This will be a "UTC" Time, but it does NOT end in a Z as per Avigilon
        If xd("modifyTimestamp") IsNot Nothing Then
            ud.external_data = xd("modifyTimestamp").InnerText 'We use this field to query by change date
        Else
            MyBase.RaiseLoggedEvent("IDENTITY RECORD DID NOT HAVE modifyTimestamp. USING NOW.", LOG_TYPE.ERROR)
            ' Without a server timestamp, the current UTC time is stored in the same
            ' 14-digit-plus-Z form.
            ud.external_data = Date.UtcNow.ToString("yyyyMMddhhmmss") & "Z"
        End If

        If xd("plasecTyp") IsNot Nothing Then
            ' Only the exact text "Visitor" marks a visitor; UserDataToXML writes that same text
            ' back.
            ud.is_visitor = xd("plasecTyp").InnerText.Equals("Visitor")
        End If

        If xd("plasecidentityDepartment") IsNot Nothing Then
            ud.external_data_2 = xd("plasecidentityDepartment").InnerText
        End If

        'Now loop through all our custom fields. IF not found, assume in a subtype
        Dim htCustomFieldValues As New Hashtable
        Dim sCustomFieldName As String = "" 'Used for debugging
        Try
            If m_htCustomFields IsNot Nothing AndAlso m_htCustomFields.Count > 0 Then


                For Each s As String In m_htCustomFields.Keys
                    sCustomFieldName = s
                    Dim sMappedField = CStr(m_htCustomFields(s))
                    If Not String.IsNullOrEmpty(s) AndAlso Not String.IsNullOrEmpty(sMappedField) Then
                        Dim sValue As String = ""

                        ' A field is read from the identity element first and then from its
                        ' userDefined child.
                        If xd(s) IsNot Nothing Then
                            sValue = xd(s).InnerText
                        ElseIf Not xd("userDefined") Is Nothing AndAlso Not xd("userDefined")(s) Is Nothing Then
                            sValue = xd("userDefined")(s).InnerText
                        End If

                        ' For example, a mapping value containing "(UDF3" gives slot 3 if
                        ' ParseUDFText returns "3". Empty values and non-numeric slots are
                        ' skipped.
                        If sMappedField.Contains("(UDF") Then
                            Dim sUDFVal = ParseUDFText(sMappedField)
                            If Not String.IsNullOrEmpty(sUDFVal) AndAlso Not String.IsNullOrEmpty(sValue) Then
                                Dim iUDFVal As Integer = -1
                                If Integer.TryParse(sUDFVal, iUDFVal) Then
                                    htCustomFieldValues(iUDFVal) = sValue
                                End If
                            End If
                        ElseIf Not xd(s) Is Nothing AndAlso Not String.IsNullOrEmpty(sValue) Then 'It must be a column on the base record if it doesnt have a (UDF# on it
                            SetUserCustomField(GetType(UserData), ud, sMappedField, sValue)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            MyBase.RaiseLoggedEvent("Failed to set Custom field for user: " & ud.id & ". " & sCustomFieldName & " field may not exist. Please Check AMAG database view columns to verify that field exists", LOG_TYPE.ERROR)
        End Try


        ud.htCustomFields = htCustomFieldValues

        Return ud
    End Function
    ''' <summary>
    ''' Maps a token node to BadgeData. The owning identity cn goes into external_data for later
    ''' REST routes, and invalid is set from the expiry and status fields.
    ''' </summary>
    Private Function MapBadgeData(xd As XmlNode, sUserCN As String, htBadgeStatus As Hashtable) As BadgeData
        If xd Is Nothing Then
            Return Nothing
        End If

        Dim bd As New BadgeData
        bd.external_id = xd("dn").InnerText
        bd.external_data = sUserCN
        If xd("plasecInternalnumber") IsNot Nothing Then
            bd.badge_no = xd("plasecInternalnumber").InnerText
        End If
        Dim sActivateTime As String = ""
        If xd("plasecActivatedate") IsNot Nothing Then
            sActivateTime = xd("plasecActivatedate").InnerText
        End If
        Dim sDeactivateTime As String = ""
        If xd("plasecDeactivatedate") IsNot Nothing Then
            sDeactivateTime = xd("plasecDeactivatedate").InnerText
        End If

        If Not String.IsNullOrEmpty(sActivateTime) Then
            bd.activation_date = MapXMLStringToDateTime(sActivateTime)
        End If
        If Not String.IsNullOrEmpty(sDeactivateTime) Then
            bd.expiration_date = MapXMLStringToDateTime(sDeactivateTime)
        End If

        Dim sTokenNoExpire As String = ""
        If xd("plasecTokennoexpire") IsNot Nothing Then
            sTokenNoExpire = xd("plasecTokennoexpire").InnerText
        End If

        ' Only when plasecTokennoexpire is exactly "FALSE" is the deactivate date checked against
        ' local now; a badge with no deactivate date is not marked expired.
        If Not String.IsNullOrEmpty(sTokenNoExpire) AndAlso sTokenNoExpire = "FALSE" Then

            If bd.expiration_date < Now Then
                bd.invalid = "Expired"
            End If
        End If

        Dim sTokenStatus As String = ""
        If xd("plasecTokenstatus") IsNot Nothing Then
            sTokenStatus = xd("plasecTokenstatus").InnerText
        End If

        ' Any status other than "1" replaces the invalid text with the cached status name,
        ' overriding "Expired".
        If Not String.IsNullOrEmpty(sTokenStatus) AndAlso Not sTokenStatus = "1" Then
            bd.invalid = CStr(htBadgeStatus(sTokenStatus))
        End If

        Return bd
    End Function

    ''' <summary>
    ''' Picks the photo marked primary ("true"), or else the first photo, and decodes its base64
    ''' binaryPhoto. Any missing element or bad base64 returns Nothing.
    ''' </summary>
    Private Function MapPictureData(xdUserPhotos As XmlNode) As PictureData
        Dim xdPic As XmlNode = Nothing
        Dim xdDefaultPic As XmlNode = Nothing
        If xdUserPhotos Is Nothing Then
            Return Nothing
        End If

        For Each xdP As XmlNode In xdUserPhotos.SelectSingleNode("objects")
            If Not xdP Is Nothing Then
                If xdDefaultPic Is Nothing Then
                    xdDefaultPic = xdP
                End If
                If Not xdP("plasecidentityPrimaryimage") Is Nothing AndAlso xdP("plasecidentityPrimaryimage").InnerText = "true" Then
                    xdPic = xdP
                    Exit For
                End If
            End If
        Next

        If xdPic Is Nothing AndAlso Not xdDefaultPic Is Nothing Then
            xdPic = xdDefaultPic
        End If

        'Make sure we actually got a pic, if not dont bother
        If xdPic Is Nothing Then
            Return Nothing
        End If

        Dim pd As New PictureData
        'No timestamp in XML picture DM
        Try
            pd.external_id = xdPic("dn").InnerText
            pd.external_data = xdPic("dn").InnerText 'In case we have to use it

            Dim bPic() As Byte = Nothing
            Try
                If Not xdPic("binaryPhoto") Is Nothing Then
                    bPic = System.Convert.FromBase64String(xdPic("binaryPhoto").InnerText)
                End If
            Catch ex As Exception
                bPic = Nothing
            End Try
            If Not bPic Is Nothing Then
                pd.picture = bPic
            Else
                pd = Nothing
            End If

        Catch ex As Exception
            pd = Nothing
        End Try

        Return pd
    End Function

#Region "Single Change Event Database processors"

    ''' <summary>
    ''' Builds an XML document with one root element and a child for each entry; callers send its
    ''' InnerXml as the request body.
    ''' </summary>
    Private Function CreateXMLCommand(sHeader As String, dParams As Dictionary(Of String, Object)) As XmlDocument
        'Make sure UDF is an attribute
        Dim xd As New XmlDocument
        Dim xParent As XmlElement = xd.CreateElement(sHeader)

        'Now Add all the children
        If Not dParams Is Nothing AndAlso dParams.Count > 0 Then
            For Each k As KeyValuePair(Of String, Object) In dParams
                CreateAndAppendChildElement(xd, k, xParent)
            Next
        End If
        xd.AppendChild(xParent)
        Return xd
    End Function


    ''' <summary>
    ''' This overload takes a list rather than a dictionary so the same key can repeat, as the
    ''' sel_member entries for a role update do, and can set one attribute on the root.
    ''' </summary>
    Private Function CreateXMLCommand(sHeader As String, sAttributeName As String, sAttributeValue As String, dParams As List(Of KeyValuePair(Of String, Object))) As XmlDocument
        'Make sure UDF is an attribute
        Dim xd As New XmlDocument
        Dim xParent As XmlElement = xd.CreateElement(sHeader)

        If Not sAttributeName Is Nothing Then
            xParent.SetAttribute(sAttributeName, sAttributeValue)
        End If

        'Now Add all the children
        If Not dParams Is Nothing AndAlso dParams.Count > 0 Then
            For Each k As KeyValuePair(Of String, Object) In dParams
                CreateAndAppendChildElement(xd, k, xParent)
            Next
        End If
        xd.AppendChild(xParent)
        Return xd
    End Function
    ''' <summary>
    ''' Writes one key as an element. A value that is itself a key/value pair nests, so key "a" with
    ''' value ("b","c") gives &lt;a&gt;&lt;b&gt;c&lt;/b&gt;&lt;/a&gt;; any other value becomes the
    ''' element text.
    ''' </summary>
    Private Sub CreateAndAppendChildElement(xmlDoc As XmlDocument, kv As KeyValuePair(Of String, Object), ByRef xmlParent As XmlElement)
        Dim xe As XmlElement = xmlDoc.CreateElement(kv.Key)
        If TypeOf (kv.Value) Is KeyValuePair(Of String, Object) Then
            'Recursively call this is an Object itself
            Dim kvChild As KeyValuePair(Of String, Object) = kv.Value
            CreateAndAppendChildElement(xmlDoc, kvChild, xe)
            xmlParent.AppendChild(xe)
        Else
            xe.InnerText = kv.Value
            xmlParent.AppendChild(xe)
        End If
    End Sub

    ''' <summary>
    ''' Builds a photo body marked primary and named after the local picture ID, with the bytes
    ''' base64-encoded.
    ''' </summary>
    Private Function PictureDataToXML(obj As PictureData) As String
        Dim dData As New Dictionary(Of String, Object)

        dData.Add("plasecidentityPrimaryimage", "TRUE")
        dData.Add("plasecidentityContentype", "image/jpeg")
        dData.Add("plasecidentityFilename", "picture" & obj.id.ToString)
        dData.Add("encoded_image", System.Convert.ToBase64String(obj.picture))

        Return CreateXMLCommand("photo", dData).InnerXml
    End Function
    ''' <summary>
    ''' Builds an identity body from the name parts and the visitor flag.
    ''' </summary>
    Private Function UserDataToXML(obj As UserData) As String
        Dim dData As New Dictionary(Of String, Object)

        dData.Add("plasecIdstatus", 1) 'Legacy value that either makes the record active, or hides it. We always "Active", if its deleted, it doesnt matter if its visible in ACM
        dData.Add("plasecLname", obj.last_name)
        dData.Add("plasecFname", obj.first_name)
        dData.Add("plasecMI", obj.mi)
        If obj.is_visitor Then
            dData.Add("plasecTyp", "Visitor")
        Else
            dData.Add("plasecTyp", "Employee")
        End If

        Return CreateXMLCommand("identity", dData).InnerXml
    End Function

    ''' <summary>
    ''' Builds a token body. An empty invalid text sends status "1". Otherwise the status code whose
    ''' cached name equals the invalid text is sent, and "2" when no name matches.
    ''' </summary>
    Private Function BadgeDataToXML(bd As BadgeData) As String
        Dim dData As New Dictionary(Of String, Object)

        If String.IsNullOrEmpty(bd.invalid) Then
            dData.Add("plasecTokenstatus", "1") 'Status
        Else 'Has a value
            Dim sStatusID As String = ""
            For Each k As String In m_htBadgeStatus.Keys

                If bd.invalid = m_htBadgeStatus(k) Then
                    sStatusID = k
                    Exit For
                End If
            Next
            If Not String.IsNullOrEmpty(sStatusID) Then
                dData.Add("plasecTokenstatus", sStatusID)
            Else
                dData.Add("plasecTokenstatus", "2")
            End If
        End If

        dData.Add("plasecInternalnumber", bd.badge_no)
        dData.Add("plasecEmbossednumber", bd.badge_no)

        ' Only dates that are set are sent, each as 14 digits plus Z.
        If bd.activation_date.HasValue Then
            dData.Add("plasecActivatedate", bd.activation_date.Value.ToString("yyyyMMddhhmmss") & "Z")
        End If
        If bd.expiration_date.HasValue Then
            dData.Add("plasecDeactivatedate", bd.expiration_date.Value.ToString("yyyyMMddhhmmss") & "Z")
        End If


        Return CreateXMLCommand("token", dData).InnerXml
    End Function

    ''' <summary>
    ''' Stores the server-assigned ID, and optionally external_data, on a local row. The table name
    ''' is built into the SQL while the values are parameters. A negative row count means failure.
    ''' </summary>
    Private Function UpdateLocalWithExternalID(iID As Integer, sExternalID As String, sTable As String, ByRef sErr As String, Optional sExternalData As String = "") As Boolean
        Dim lstParams As New List(Of DbParameter)
        Dim sExternaldataDBUpdate As String = ""
        lstParams.Add(g_dbConn.NewDbParameter("external_id", DbType.String, sExternalID))
        lstParams.Add(g_dbConn.NewDbParameter("id", DbType.Int32, iID))
        If Not String.IsNullOrWhiteSpace(sExternalData) Then
            sExternaldataDBUpdate = ", external_data=@external_data "
            lstParams.Add(g_dbConn.NewDbParameter("external_data", DbType.String, sExternalData))
        End If


        Dim iRet As Integer = g_dbConn.ExecuteNonQuery("UPDATE " & sTable & " set external_id=@external_id" & sExternaldataDBUpdate & " where id=@id", lstParams, sErr)
        Return iRet >= 0

    End Function
    ''' <summary>
    ''' Pushes a local change to the server by record type: users by POST, PUT and DELETE on
    ''' identities, photos and tokens under their owning identity, and group-user changes as a full
    ''' role list. Newly created records get their server IDs written back locally.
    ''' </summary>
    Public Overrides Function ModifyExternalRecord(ByVal obj As BaseData, ByVal oSessionArgument As Object, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As ACTIVITY_RESULT
        Dim iaResult As ACTIVITY_RESULT = ACTIVITY_RESULT.FAILED

        Dim sLocationOut As String = ""
        If obj Is Nothing Then
            'Not sure what we passed in. Just skip it
            MyBase.RaiseLoggedEvent("Error Modifying External Record: No data object passed", LOG_TYPE.ERROR)
            Return ACTIVITY_RESULT.INVALID_DATA

        End If
        Dim eType As modXPEModelDataTypes.UpdateType = obj.GetUpdateType()

        'Local Delete Handling
        If eType = UpdateType.DELETE_LOCAL Then
            'We have deleted the record locally already. Just bail as we CANNOT take a locally deleted record and do anything to it and send it remoter
            MyBase.RaiseLoggedEvent("Error Modifying External Record: Local Deleted Record", LOG_TYPE.ERROR)
            Return ACTIVITY_RESULT.INVALID_DATA
        End If

        Dim sIDEN As String = "" 'Name Space CN field for commands

        Dim sResponse As String = ""
        If TypeOf (obj) Is UserData Then
            ' An update or delete addresses the identity by the cn in its stored DN.
            sIDEN = ParseForNamespaceField(obj.external_id, "cn")

            Select Case eType
                Case UpdateType.CREATE
                    iaResult = RESTAvigilonData("identities.xml", Method.POST, UserDataToXML(obj), sLocationOut, sResponse, sErr)
                    If iaResult = ACTIVITY_RESULT.SUCCESS Then
                        ' After a create, the new identity ID is the last segment of the Location
                        ' header.
                        sIDEN = ParseLocationOut(sLocationOut)

                        'We need to update Identity to the New External ID, which is the response URI returned
                        Dim xdIdentity As XmlNode = GetAvigilonAPIData("/identities/" & sIDEN & ".xml").SelectSingleNode("identity")
                        Dim iID As Integer = obj.id
                        Dim ud As UserData = MapUserData(xdIdentity)
                        If ud IsNot Nothing Then
                            obj = ud
                            obj.id = iID
                        End If

                        UpdateLocalWithExternalID(iID, ud.external_id, "users", sErr)
                    End If
                Case UpdateType.DELETE_EXTERNAL
                    iaResult = RESTAvigilonData("identities/" & sIDEN & ".xml", Method.DELETE, "", sLocationOut, sResponse, sErr)
                Case UpdateType.UPDATE
                    iaResult = RESTAvigilonData("identities/" & sIDEN & ".xml", Method.PUT, UserDataToXML(obj), sLocationOut, sResponse, sErr)
                Case Else

            End Select


        ElseIf TypeOf (obj) Is PictureData Then
            ' The photo route needs the owner's cn. When the picture's own external ID gives none,
            ' it is taken from the owning user's stored DN.
            sIDEN = ParseForNamespaceField(obj.external_id, "cn")
            If String.IsNullOrEmpty(sIDEN) Then
                Dim pic As PictureData = CType(obj, PictureData)
                Dim lstParams As New List(Of DbParameter)
                lstParams.Add(g_dbConn.NewDbParameter("id", DbType.Int32, pic.user_id))
                Dim sTempExternalID As String = g_dbConn.GetFieldFromDB("SELECT external_id FROM users WHERE id=@id", lstParams, "", "external_id", "")
                sIDEN = ParseForNamespaceField(sTempExternalID, "cn")
            End If
            If String.IsNullOrWhiteSpace(sIDEN) Then
                Return ACTIVITY_RESULT.INVALID_DATA
            End If
            ' The photo's own cn comes from external_data, which MapPictureData and the create
            ' path fill with the photo DN.
            Dim sExtID As String = ParseForNamespaceField(obj.external_data, "cn")

            Select Case eType
                Case UpdateType.CREATE
                    iaResult = RESTAvigilonData("identities/" & sIDEN & "/photos.xml", Method.POST, PictureDataToXML(obj), sLocationOut, sResponse, sErr)
                    If iaResult <> ACTIVITY_RESULT.SUCCESS Then
                        Exit Select
                    End If

                    ' The new photo's ID is taken as the response text from its last "cn=" onward,
                    ' and the whole response is kept as external_data.
                    Dim sExternalPictureID As String = sResponse.Substring(sResponse.LastIndexOf("cn="))
                    UpdateLocalWithExternalID(obj.id, sExternalPictureID, "pictures", sErr, sResponse)

                Case UpdateType.DELETE_EXTERNAL
                    iaResult = RESTAvigilonData("identities/" & sIDEN & "/photos/" & sExtID & ".xml", Method.DELETE, "", sLocationOut, sResponse, sErr)
                Case UpdateType.UPDATE
                    'There is no update call for photos, so report success
                    iaResult = ACTIVITY_RESULT.SUCCESS

                Case Else

            End Select

        ElseIf TypeOf (obj) Is BadgeData Then
            ' Badges carry their owner's cn in external_data, as MapBadgeData sets it; only when
            ' it is empty is the owner looked up locally.
            sIDEN = obj.external_data
            If String.IsNullOrEmpty(sIDEN) Then
                Dim badge As BadgeData = CType(obj, BadgeData)
                Dim lstParams As New List(Of DbParameter)
                lstParams.Add(g_dbConn.NewDbParameter("id", DbType.Int32, badge.user_id))
                Dim sTempExternalID As String = g_dbConn.GetFieldFromDB("SELECT external_id FROM users WHERE id=@id", lstParams, "", "external_id", "")
                sIDEN = ParseForNamespaceField(sTempExternalID, "cn")
            End If
            Dim sTOKN As String = ParseForNamespaceField(obj.external_id, "cn")

            If String.IsNullOrWhiteSpace(sIDEN) Then
                Return ACTIVITY_RESULT.INVALID_DATA
            End If

            Select Case eType
                Case UpdateType.CREATE

                    iaResult = RESTAvigilonData("identities/" & sIDEN & "/tokens.xml", Method.POST, BadgeDataToXML(obj), sLocationOut, sResponse, sErr)

                    If iaResult <> ACTIVITY_RESULT.SUCCESS Then
                        Exit Select
                    End If

                    sTOKN = sLocationOut 'Return location, which is the Token ID. This is NOT the full token CN and a new lookup is required to get it

                    'Since we get an incomplete CN for the token here, we have to query the newly created data, then reset the new object
                    sTOKN = sTOKN.Substring(0, sTOKN.LastIndexOf("/"))
                    sTOKN = sTOKN.Substring(sTOKN.LastIndexOf("/") + 1)
                    ' For example, a Location ending in "/tokens/42/x" drops "/x" and then keeps
                    ' "42". That ID is fetched to learn the token's full DN.
                    Dim xdRetToken As XmlDocument = GetAvigilonAPIData("/identities/" & sIDEN & "/tokens/" & sTOKN & ".xml")

                    If xdRetToken Is Nothing Then
                        Exit Select
                    End If

                    Dim xTok As XmlNode = xdRetToken.SelectSingleNode("token")
                    If xTok Is Nothing Then Exit Select

                    Dim sRealDN As String = xTok("dn").InnerText

                    ' The full token DN becomes the local external ID and the owner cn is stored
                    ' again in external_data.
                    Me.UpdateLocalWithExternalID(obj.id, sRealDN, "badges", sErr, sIDEN)

                Case UpdateType.DELETE_EXTERNAL
                    iaResult = RESTAvigilonData("identities/" & sIDEN & "/tokens/" & sTOKN & ".xml", Method.DELETE, "", sLocationOut, sResponse, sErr)
                Case UpdateType.UPDATE
                    iaResult = RESTAvigilonData("identities/" & sIDEN & "/tokens/" & sTOKN & ".xml", Method.PUT, BadgeDataToXML(obj), sLocationOut, sResponse, sErr)


                Case Else
                    'Do Nothing

            End Select

        ElseIf TypeOf (obj) Is GroupUserData Then
            'This object holds the role record so we bring that up here
            Dim tmpL As GroupUserData = CType(obj, GroupUserData)
            ' The user's DN is read from external_data_2, where the identity sync stores it, and
            ' from the users table when it is empty.
            Dim sExternalRoleID As String = tmpL.external_data_2 'User external ID
            If String.IsNullOrEmpty(sExternalRoleID) Then
                Dim lstParams As New List(Of DbParameter)
                lstParams.Add(g_dbConn.NewDbParameter("id", DbType.Int32, tmpL.user_id))
                sExternalRoleID = g_dbConn.GetFieldFromDB("SELECT external_id FROM users WHERE id=@id", lstParams, "", "external_id", "")
            End If

            ' Every active local group of this user is read, so the PUT always sends the user's
            ' whole membership, not just the changed row.
            Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT groups.external_id as group_external_id From groups_users INNER JOIN groups on groups.id=groups_users.group_id where groups.deleted_at IS NULL AND groups_users.deleted_at IS NULL AND user_id=" & tmpL.user_id)
            If dr Is Nothing Then
                Return ACTIVITY_RESULT.INVALID_DATA
            End If
            Dim lstDataObjects As New List(Of KeyValuePair(Of String, Object))
            For Each r As DataRow In dr
                Dim sTempGroupID As String = NullToString(r("group_external_id"), "")
                If Not String.IsNullOrEmpty(sTempGroupID) Then
                    lstDataObjects.Add(New KeyValuePair(Of String, Object)("sel_member", sTempGroupID))
                End If
            Next

            ' Gives <sel_members type="array"> with one sel_member per group DN.
            Dim sCommand As String = CreateXMLCommand("sel_members", "type", "array", lstDataObjects).InnerXml

            sIDEN = ParseForNamespaceField(sExternalRoleID, "cn") 'This is our USER live ID. 

            If String.IsNullOrWhiteSpace(sIDEN) Then
                Return ACTIVITY_RESULT.INVALID_DATA
            End If


            iaResult = RESTAvigilonData("identities/" & sIDEN & "/update_roles.xml", Method.PUT, sCommand, sLocationOut, sResponse, sErr)

        End If

        Return iaResult
    End Function



    ''' <summary>
    ''' Returns the text between the first "field=" and the next comma. For example, "cn=abc,ou=x"
    ''' with "cn" gives "abc"; a compound key such as "ou=tokens,cn" picks the cn that follows that
    ''' segment. Missing fields give an empty string.
    ''' </summary>
    Private Function ParseForNamespaceField(sText As String, sField As String) As String
        Dim sRet As String = ""
        If sText.Contains(sField & "=") Then
            Dim iPtr As Integer = sText.IndexOf(sField & "=")
            iPtr += (sField & "=").Length
            Dim iPtr2 As Integer = sText.IndexOf(",", iPtr)

            sRet = sText.Substring(iPtr, iPtr2 - iPtr)
        End If
        Return sRet
    End Function


    ''' <summary>
    ''' Returns the text after the last slash, such as "17" from "/identities/17"; a slash at
    ''' position 0 or no slash gives an empty string.
    ''' </summary>
    Private Function ParseLocationOut(sData As String) As String
        Dim sRet As String = ""
        Dim iPtr As Integer = sData.LastIndexOf("/")
        If iPtr > 0 Then
            sRet = sData.Substring(iPtr + 1) 'We dont care about the last /, we just want an ID
        End If

        Return sRet
    End Function

    ''' <summary>
    ''' Returns the largest value of a field over linked, undeleted rows as text, or an empty string
    ''' unless exactly one row comes back.
    ''' </summary>
    Private Function GetTableLastUpdated(sTable As String, sField As String) As String
        Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL(String.Format("SELECT MAX(" & sField & ") as this_value from " & sTable & " where external_id IS NOT NULL AND  deleted_at is NULL AND (" & sField & " IS NOT NULL)"))
        Dim sRet As String = ""
        If Not dr Is Nothing AndAlso dr.Count = 1 Then
            sRet = NullToString(dr(0)(0), "")
        End If
        Return sRet

    End Function

#End Region

End Class
