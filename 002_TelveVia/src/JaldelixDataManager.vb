' Synchronises access-control data from a REST server, whose routes all sit under /XMPRest, and
' from panels reached by HTTP POST, turning JSON into BaseData records that are raised through the
' base class. SetSettings must run first: it reads the settings table, rebuilds each CMMPanel from
' base64 and picks the master panel. The update methods pull pages through SendRequest, map each
' record, raise updates in batches, then raise the removals that GetDeletedRecords reports.
' Profiles and badge-group links come from the master panel in slices of 20. Badge activities go
' to the panel that owns the door.
Imports DataManagerBase
Imports Newtonsoft.Json
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports System.Net
Imports System.Net.Http
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports System.Runtime.Serialization
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Public Class JaldelixDataManager
    Inherits cBaseDataManager

#Region "Delegates"

    Public Delegate Function GetRecordCount(ByRef sErr As String) As Integer

    Public Delegate Function MapFunctionPartial(obj As JObject, ByRef dtPartial As Date) As BaseData

    Public Delegate Function MapFunction(obj As JObject) As BaseData

    ''' <summary>
    ''' Receives the open connection and transaction of the page being mapped, so its lookups run
    ''' inside that transaction; UpdateGenericTable passes MapBadgeData in this slot for badges.
    ''' </summary>
    Public Delegate Function MapFunctionWithDb(obj As JObject, conn As Common.DbConnection, trans As Common.DbTransaction) As BaseData

    Public Delegate Function MapFunctionPersData(obj As JObject, sBadge As String, conn As Common.DbConnection, trans As Common.DbTransaction) As BaseData

    ''' <summary>
    ''' One JSON record can yield several rows, such as one fingerprint per template or a group with
    ''' its timezones and reader links. UpdateGenericTable and UpdateGenericCMMTable both call it
    ''' with an open connection and transaction.
    ''' </summary>
    Public Delegate Function MapFunctionList(obj As JObject, conn As Common.DbConnection, trans As Common.DbTransaction) As List(Of BaseData)

    Public Delegate Function MapFunctionListPersData(obj As JObject, sBadge As String, conn As Common.DbConnection, trans As Common.DbTransaction) As List(Of BaseData)

    ''' <summary>
    ''' Receives a batch of mapped rows. Callers clear the same list right after the call returns,
    ''' so a handler that keeps the reference will later see it empty.
    ''' </summary>
    Public Delegate Sub RaiseFunction(data As List(Of BaseData))

    Public Delegate Function PullPersonData(ByRef sErr As String, sBadge As String) As JArray

    ''' <summary>
    ''' UpdateGenericTable calls this with page numbers that start at 1. A Nothing or empty array
    ''' ends its loop and makes the whole table sync report failure.
    ''' </summary>
    Public Delegate Function PullPaginatedData(ByRef sErr As String, iCurrentPage As Integer) As JArray

    ''' <summary>
    ''' The signature CMMPanel.SetLogDelegate stores; panel logging itself goes out through the
    ''' CMMRaiseLoggedEvent event.
    ''' </summary>
    Public Delegate Sub LogDelegate(sVal As String, lvl As Logging.LOG_TYPE)

#End Region

    ''' <summary>
    ''' Result of one panel POST. Post returns Success as True only for HTTP 200 with a body that
    ''' parsed as JSON or was empty. Data holds that parsed JObject or Nothing, and Message carries
    ''' whatever sErr held at the end of Post.
    ''' </summary>
    Public Class CMMResult
        Public Property Success As Boolean
        Public Property StatusCode As HttpStatusCode
        Public Property Message As String
        Public Property Data As Object

        ''' <summary>
        ''' A status of 0 stands for no HTTP status, as used when no panel or client could be
        ''' reached.
        ''' </summary>
        Public Sub New(bSuccess As Boolean,
                       Optional statusCode As HttpStatusCode = 0,
                       Optional sMessage As String = "",
                       Optional oData As Object = Nothing)
            Me.Success = bSuccess
            Me.StatusCode = statusCode
            Me.Message = sMessage
            Me.Data = oData
        End Sub

        Public Sub New()

        End Sub
    End Class

#Region "CMM Components"

    ''' <summary>
    ''' JSON body posted by SendCompletedActivity for Mode "2" records. The badge is padded to 14
    ''' characters, SASAM is "A0" for entry and "A1" otherwise, and ErrorCode is filled only when
    ''' entry was not granted, so granted entries serialize it as null.
    ''' </summary>
    <Serializable()>
    Public Class JaldelixOfflineActivityData
        Public Property identifier As String
        Public Property PinCode As String
        Public Property SASAM As String
        Public Property Mode As String
        Public Property ErrorCode As String
        Public Property TimeStamp As String
    End Class

    ''' <summary>
    ''' Outcome of a live request. MessageID starts at -1 and becomes 0 on success or the panel's
    ''' ErrorCode on failure. Because of JsonIgnore, only Message and MessageID reach the JSON that
    ''' SendLiveActivity returns as ResponseData.
    ''' </summary>
    Public Class JaldelixLiveActivityResult
        Public Sub New()
            MessageID = -1
        End Sub

        <JsonIgnore>
        Public Property StatusCode As HttpStatusCode
        <JsonIgnore>
        Public Property sErr As String
        Public Property Message As String
        Public Property MessageID As Integer

    End Class

    ''' <summary>
    ''' Serialized as the panel request body, e.g.
    ''' {"Command":"GetTotals","IndexFrom":null,"IndexTo":null}. The index properties are strings,
    ''' so integer indexes assigned in GetCMMCommandForTable go out as JSON strings.
    ''' </summary>
    Public Class CMMCommand
        Property Command As String
        Property IndexFrom As String
        Property IndexTo As String

        Public Sub New(command As String)
            Me.Command = command
        End Sub
    End Class

    ''' <summary>
    ''' A panel definition stored in settings as base64 and rebuilt by SetSettings. Only the
    ''' DataMember properties travel with it; the connection, log delegate and verbose flag must be
    ''' set again after it is rebuilt.
    ''' </summary>
    <Serializable(), DataContract()>
    Public Class CMMPanel
        <DataMember()> Public Property ID As Integer = -1
        <DataMember()> Public Property Name As String = ""
        <DataMember()> Public Property IP As String = ""

        <DataMember()> Public Property Port As Integer = 80

        <DataMember()> Public Property HTTPS As Boolean = False
        <DataMember()> Public Property Master As Boolean = False
        ''' <summary>
        ''' Maps a doors row id to that door's name. LoadPanelDoors fills it lazily, and Post uses
        ''' the name's last character as the URL path segment.
        ''' </summary>
        <DataMember()> Public Property DoorIDs As Hashtable
        ''' <summary>
        ''' Excluded from serialization, so a rebuilt panel has no connection until SetDBConn is
        ''' called; until then LoadPanelDoors does nothing and DoorIDs stays as it was.
        ''' </summary>
        <NonSerialized()> Private dbConn As cDb

        Dim m_logDelegate As LogDelegate
        Dim m_bVerbose As Boolean

        Public Sub SetDBConn(conn As cDb)
            Me.dbConn = conn
        End Sub
        Public Sub SetLogDelegate(del As LogDelegate)
            m_logDelegate = del
        End Sub
        Public Sub SetVerbose(verbose As Boolean)
            m_bVerbose = verbose
        End Sub

        ''' <summary>
        ''' With no connection, LoadPanelDoors returns at once. SetSettings therefore calls
        ''' SetDBConn and LoadPanelDoors itself after each panel is rebuilt.
        ''' </summary>
        Public Sub New(Optional conn As cDb = Nothing)
            SetDBConn(conn)
            LoadPanelDoors()
        End Sub

        ''' <summary>
        ''' Finds this panel's doors by name prefix, matching the "{Name} Door {n}" names that
        ''' CreateReadersAndDoors gives. A panel named North matches North Door 1 to North Door 4
        ''' but not Northwest Door 1, since the pattern is "North Door%". Single quotes in the name
        ''' are doubled before being placed in the SQL text.
        ''' </summary>
        Public Sub LoadPanelDoors()
            Dim sSQL As String
            Dim sErr As String = ""
            Dim arrDoors As DataRowCollection
            If dbConn Is Nothing Then Exit Sub

            ' Once at least one door has been loaded, later calls skip the query. An empty table
            ' is rebuilt and queried again on every call, so doors created later are still picked
            ' up.
            If DoorIDs IsNot Nothing AndAlso DoorIDs.Count > 0 Then Exit Sub
            DoorIDs = New Hashtable
            sSQL = "SELECT id,name from doors where name like '" & If(Name, "").Replace("'", "''") & " Door%'"
            arrDoors = dbConn.GetDataRowsBySQL(sSQL, , , sErr)
            If arrDoors IsNot Nothing AndAlso arrDoors.Count > 0 Then
                For Each iRow As DataRow In arrDoors
                    DoorIDs.Add(CInt(iRow("id")), iRow("name"))
                Next
            End If
        End Sub

        Public Function BuildBaseURL() As String
            Dim sRet = ""

            If HTTPS Then
                sRet = String.Format("https://{0}:{1}", IP, Port)
            Else
                sRet = String.Format("http://{0}:{1}", IP, Port)
            End If

            Return sRet
        End Function

        ''' <summary>
        ''' Sends a live badge check to the door's path and reads the panel's verdict. A 200 reply
        ''' gives MessageID 0. Any other reply is read for Display and ErrorCode, and a reply
        ''' without ErrorCode returns Nothing, which SendLiveActivity reports as no panel response.
        ''' </summary>
        Public Function SendActivityToPanel(liveData As LiveActivityRequest, ByRef sErr As String, iTimeout As Integer) As JaldelixLiveActivityResult
            Dim poRet As New JaldelixLiveActivityResult
            Dim sBadgeID = liveData.badge_no
            Dim iDoorID = liveData.door_id
            Dim jRes As JObject = Nothing

            ' Badges are right-padded with spaces to 14 characters, e.g. "12345" gains nine
            ' spaces. Longer badges are sent unchanged.
            While sBadgeID.Length < 14
                sBadgeID += " "
            End While
            ' Mode "1" marks a live request, while SendCompletedActivity sends Mode "2". SASAM is
            ' "A0" only for Entry requests; every other type sends "A1".
            Dim sBadgeActivity As String = JsonConvert.SerializeObject(New With {.identifier = sBadgeID, .SASAM = If(liveData.type = LiveActivityRequest.LiveActivityType.Entry, "A0", "A1"), .Mode = "1"})
            ' With no command, Post sends sBadgeActivity as the body. The door id chooses the path
            ' segment, and the panel timeout bounds both waits inside Post.
            Dim res = Post(Nothing, sErr, sBadgeActivity, iTimeout, , iDoorID)
            poRet.StatusCode = res.StatusCode
            ' Post's message is kept only when no JSON came back; a JSON reply replaces it with
            ' Display and ErrorCode below.
            poRet.sErr = If(res.Data Is Nothing, res.Message, "")

            If res.Success Then
                poRet.MessageID = 0
                poRet.sErr = ""
            Else
                Try
                    ' When Post produced no JSON, Data is Nothing and FromObject throws. The catch
                    ' then returns poRet with the parse text and the status code from Post, which
                    ' SendLiveActivity maps by status.
                    jRes = JObject.FromObject(res.Data)
                Catch ex As Exception
                    poRet.sErr = "Error parsing response: " & GetExceptionText(ex)
                    Return poRet
                End Try
                poRet.Message = If(jRes.ContainsKey("Display"), CStr(jRes("Display")), Nothing)
                poRet.MessageID = If(jRes.ContainsKey("ErrorCode"), CInt(jRes("ErrorCode")), -1)
                ' A missing ErrorCode leaves -1, and the method returns Nothing instead of a
                ' result object.
                If poRet.MessageID < 0 Then
                    Return Nothing
                Else
                    poRet.sErr = ""
                End If
            End If
            Return poRet
        End Function

        ''' <summary>
        ''' Message ids in this list force the Mode "2" path in SendCompletedActivity even when the
        ''' activity was flagged online. The list includes 0.
        ''' </summary>
        Private Function GetOfflineFromMessageID(iMessageID As Integer) As Boolean
            Dim badMessages As New List(Of Integer)({0, 12, 13, 513, 514, 602, 603})
            Return badMessages.Contains(iMessageID)
        End Function

        ''' <summary>
        ''' Decides from the activity's full_text, parsed as a query string, whether the panel must
        ''' be told about the activity. For example "online=...&amp;message_id=12" with message 12
        ''' in GetOfflineFromMessageID's list posts a Mode "2" record. An online activity with an
        ''' unlisted id returns SUCCESS without any request.
        ''' </summary>
        Public Function SendCompletedActivity(ba As BadgeActivityData, ByRef sErr As String, bEntry As Boolean, Optional iTimeout As Integer = -1) As ACTIVITY_RESULT
            Dim sBadgeID = ba.badge_no
            Dim hashTextSA As System.Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(ba.full_text)
            ' A missing online key defaults to False, which also sends the activity down the Mode
            ' "2" path.
            Dim bOnline = NullToBoolean(hashTextSA("online"), False)
            Dim iMessageID = NullToInteger(hashTextSA("message_id"), -1)
            Dim bOff As Boolean = Not bOnline OrElse GetOfflineFromMessageID(iMessageID)


            While sBadgeID.Length < 14
                sBadgeID += " "
            End While
            If bOff Then
                Dim oaData As New JaldelixOfflineActivityData With {
                    .identifier = sBadgeID,
                    .SASAM = If(bEntry, "A0", "A1"),
                    .Mode = "2",
                    .TimeStamp = ba.timestamp.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss")
                }
                ' The check is a plain text search of full_text. Without message_id, nothing is
                ' posted and INVALID_DATA is returned.
                If Not (ba.full_text.Contains("message_id")) Then
                    sErr = "No message ID found"
                    Return ACTIVITY_RESULT.INVALID_DATA
                Else
                    ' The integer id is converted into the string ErrorCode property, so the panel
                    ' receives it as a JSON string such as "12".
                    If ba.entry_granted <> 1 Then
                        oaData.ErrorCode = iMessageID
                    End If
                    ' The timestamp is sent in the machine's local time, formatted as yyyy-MM-dd
                    ' HH:mm:ss.
                    Dim sOfflineBody As String = JsonConvert.SerializeObject(oaData)
                    Dim aRet As ACTIVITY_RESULT
                    ' Only the ByRef ACTIVITY_RESULT from Post matters here; the returned
                    ' CMMResult is discarded. Post maps both 200 and 401 to SUCCESS.
                    Post(Nothing, sErr, sOfflineBody, iTimeout, aRet, ba.door_id)
                    Return aRet
                End If
            Else
                Return ACTIVITY_RESULT.SUCCESS
            End If

        End Function

        ''' <summary>
        ''' Builds the panel URL, sends one JSON POST and returns its parsed reply. Through the
        ''' ByRef aRet it reports SUCCESS for 200 or 401, GENERAL_ERROR for other statuses or
        ''' unexpected exceptions, COMMUNICATION_ERROR for timeouts, missing content or
        ''' HttpRequestException, and INVALID_DATA for an empty body.
        ''' </summary>
        Public Function Post(command As CMMCommand,
                             ByRef sErr As String,
                             Optional sReqBody As String = "",
                             Optional iTimeout As Integer = -1,
                             Optional ByRef aRet As ACTIVITY_RESULT = ACTIVITY_RESULT.GENERAL_ERROR,
                             Optional doorId As Integer = -1) As CMMResult

            Dim bResult As Boolean = False
            Dim oRet As New CMMResult
            Dim sBaseURL As String
            ' Path used when no door is given or the door is not one of this panel's doors.
            Dim sDoorID As String = "/1"
            Dim jRes As JObject
            Dim resultCode As HttpStatusCode
            sBaseURL = BuildBaseURL()
            If doorId <> -1 Then
                LoadPanelDoors()
                If DoorIDs IsNot Nothing AndAlso DoorIDs.ContainsKey(doorId) Then
                    Dim sDoorName As String = CStr(DoorIDs(doorId))
                    ' The door number is the last character of the door name, so "North Door 3"
                    ' gives "/3". CreateReadersAndDoors only creates doors 1 to 4, so one
                    ' character is enough.
                    sDoorID = "/" & sDoorName.Last()
                End If

            End If
            sBaseURL += sDoorID
            jRes = Nothing
            resultCode = HttpStatusCode.OK
            ' The 100-continue handshake is switched off both process-wide and on this client's
            ' headers, so the body goes out with the first request.
            ServicePointManager.Expect100Continue = False
            ' A new handler and client are made for every call, and the Using block disposes the
            ' client when the call ends.
            Dim httpHandler As New HttpClientHandler()
            Try
                Using client As New HttpClient(httpHandler)

                    client.DefaultRequestHeaders.ExpectContinue = False
                    Dim request As HttpRequestMessage = New HttpRequestMessage(HttpMethod.Post, sBaseURL)
                    ' A command object takes precedence over sReqBody.
                    Dim sBody As String = If(command IsNot Nothing, JsonConvert.SerializeObject(command), sReqBody)
                    ' Returns before sending anything. Success keeps its default False, and the
                    ' returned Message is "Empty request body".
                    If String.IsNullOrEmpty(sBody) Then
                        aRet = ACTIVITY_RESULT.INVALID_DATA
                        oRet.StatusCode = HttpStatusCode.BadRequest
                        oRet.Message = "Empty request body"
                        Return oRet
                    Else
                        request.Content = New StringContent(sBody, System.Text.Encoding.UTF8, "application/json")
                        Dim poTask As Task(Of HttpResponseMessage)
                        Dim response As HttpResponseMessage

                        If m_bVerbose Then
                            RaiseEvent CMMRaiseLoggedEvent(sBody, Logging.LOG_TYPE.VERBOSE)
                        End If
                        ' ResponseHeadersRead makes the task finish once headers arrive; the body
                        ' is read separately below under its own wait.
                        poTask = client.SendAsync(request, HttpCompletionOption.ResponseHeadersRead)
                        ' Wait gives up after iTimeout milliseconds, and -1 means no limit. A task
                        ' that is still running, faulted or cancelled is reported as "Request
                        ' timeout" with COMMUNICATION_ERROR, so a refused connection produces the
                        ' same text as a slow panel.
                        poTask.Wait(iTimeout)
                        If poTask.IsFaulted OrElse poTask.IsCanceled OrElse poTask.Status <> TaskStatus.RanToCompletion Then
                            sErr = "Request timeout"
                            oRet.Message = sErr
                            oRet.StatusCode = HttpStatusCode.RequestTimeout
                            aRet = ACTIVITY_RESULT.COMMUNICATION_ERROR
                            Return oRet
                        End If
                        response = poTask.Result
                        ' The early return applies only to a non-200 reply that carries no
                        ' content; a non-200 reply with content goes on to be parsed so callers
                        ' can read its ErrorCode.
                        If Not response.StatusCode = HttpStatusCode.OK Then

                            If response Is Nothing OrElse response.Content Is Nothing Then
                                oRet.Message = "No content"
                                oRet.StatusCode = HttpStatusCode.InternalServerError
                                aRet = ACTIVITY_RESULT.COMMUNICATION_ERROR
                                Return oRet
                            End If
                        End If

                        Dim convertTask As Task(Of String) = response.Content.ReadAsStringAsync()
                        Dim sResp As String

                        ' The wait is bounded by the same timeout, but reading Result still blocks
                        ' until the body has been read.
                        convertTask.Wait(iTimeout)
                        sResp = convertTask.Result
                        If m_bVerbose Then
                            RaiseEvent CMMRaiseLoggedEvent(sResp, Logging.LOG_TYPE.VERBOSE)
                        End If
                        resultCode = response.StatusCode
                        bResult = resultCode = HttpStatusCode.OK
                        ' A 401 counts as SUCCESS for the activity result while the returned
                        ' CMMResult still has Success False, since Success requires 200.
                        aRet = If(bResult OrElse (resultCode = HttpStatusCode.Unauthorized), ACTIVITY_RESULT.SUCCESS, ACTIVITY_RESULT.GENERAL_ERROR)
                        ' An empty body leaves jRes Nothing, so a 200 with no body yields Success
                        ' True with no Data.
                        If Not String.IsNullOrEmpty(sResp) Then
                            Try
                                jRes = JObject.Parse(sResp)
                            Catch ex As Exception
                                bResult = False
                                oRet.Message = "Error parsing response: " & GetExceptionText(ex)
                                oRet.StatusCode = HttpStatusCode.InternalServerError
                            End Try
                        End If
                    End If

                End Using
            Catch ex As HttpRequestException
                sErr = "Error in CMMGenericPost: " & GetExceptionText(ex)
                bResult = False
                jRes = Nothing
                resultCode = HttpStatusCode.InternalServerError
                aRet = ACTIVITY_RESULT.COMMUNICATION_ERROR
            Catch ex As Exception
                sErr = "Error in CMMGenericPost: " & GetExceptionText(ex)
                bResult = False
                jRes = Nothing
                resultCode = HttpStatusCode.InternalServerError
                aRet = ACTIVITY_RESULT.GENERAL_ERROR
            End Try
            ' The result is built from the local flags; a parse failure shows up as Success False
            ' with the parsed data left Nothing.
            Return New CMMResult(bResult, resultCode, sErr, jRes)
        End Function

        'only List (GetBadges or GetProfiles) and totals can be successfully fetched from the CMM panel
        'so these are the only objects that will be attempted to be fetched here.
        Public Function GetObjectCount(sObj As String, ByRef sErr As String) As Integer
            ' Asks the panel for its totals. "groups_users" reads TotalBadges and every other name
            ' reads TotalProfiles, so {"TotalBadges":45} yields 45 for groups_users. A failed post
            ' or missing JSON returns -1.
            Dim totalsResult = Post(New CMMCommand("GetTotals"), sErr)
            Dim sCountField As String
            If Not totalsResult.Success Then
                Return -1
            End If

            Dim totals = CType(totalsResult.Data, JObject)
            If totals Is Nothing Then
                Return -1
            End If

            sCountField = If(sObj = "groups_users", "TotalBadges", "TotalProfiles")

            Return CInt(totals(sCountField))
        End Function
        ''' <summary>
        ''' Raised with the request body and the reply text when verbose is set; SetSettings routes
        ''' it to the data manager's RaiseLoggedEvent.
        ''' </summary>
        Public Event CMMRaiseLoggedEvent(sMsg As String, lvl As Logging.LOG_TYPE)
    End Class

#End Region

#Region "Form Level Variables"

    ''' <summary>
    ''' Both clients are replaced by GetRESTClient. SendRequest uses the XMP client with routes
    ''' relative to its BaseAddress.
    ''' </summary>
    Private m_HttpXMPClient As HttpClient = Nothing
    Private m_HttpCMMClient As HttpClient = Nothing
    ''' <summary>
    ''' Bearer token set by JaldelixRESTLogin or JaldelixRESTRefreshLogin and sent by SendRequest on
    ''' each authorized call.
    ''' </summary>
    Private m_APIKey As String = Nothing
    Private m_XMPServerIP As String = "localhost"
    Private m_XMPPort As Integer = DEFAULT_SERVER_PORT
    Private m_bXMPUseHTTPS As Boolean = True
    Private m_sUsername As String = "ABC"
    Private m_sPassword As String = "1234"
    ''' <summary>
    ''' Records per page for paged pulls; a value of 0 or less turns paging off in
    ''' UpdateGenericTable.
    ''' </summary>
    Private m_pageSize As Integer = DEFAULT_PAGE_SIZE
    Private m_accessToken As String = ""
    Private m_refreshToken As String = ""
    ''' <summary>
    ''' Token expiry compared with DateTime.UtcNow in SendRequest; Nothing until the first login.
    ''' </summary>
    Private m_expiration As Date? = Nothing
    Private m_bVerboseAPIData As Boolean = False
    ''' <summary>
    ''' Timeout in milliseconds passed to Post for live and completed activities.
    ''' </summary>
    Private m_iPanelRequestTimeout As Integer = DEFAULT_PANEL_TIMEOUT
    ''' <summary>
    ''' Panels keyed by the keys of the cmm_list setting; every door lookup walks its values.
    ''' </summary>
    Private m_dictCMMs As New Hashtable
    ''' <summary>
    ''' Panel used for status checks, totals and profile and badge pulls, and whose name builds
    ''' reader ids in MapGroupsReaders.
    ''' </summary>
    Private m_MasterCMM As CMMPanel
    Private m_sLangCode As String
    ''' <summary>
    ''' Newest picture timestamp seen; partial picture pulls ask only for pictures after it.
    ''' </summary>
    Private m_dtLastPictureSync As Date = Date.MinValue
    ''' <summary>
    ''' Logbook record and offset where UpdateOccupancy resumes. It is persisted as the tuple's
    ''' text, e.g. "(101, 0)", which SetSettings parses back.
    ''' </summary>
    Private m_iOccupancyPosition As (Integer, Integer) = (0, 0)
    ''' <summary>
    ''' Jaldelix status to validation status enumeration.
    ''' </summary>
    Public Enum LiveValidationStatus
        NONE = 0
        ACCEPTED = 1
        WAITING_FOR_BOTH = 2
        WAITING_FOR_FINGERPRINT = 3
        WAITING_FOR_PIN = 4
        LOW_SECURITY = 5
        HIGH_SECURITY = 6


    End Enum

    ' This dictionary maps the values from JALDELIX security reasons to the validation state
    Private ReadOnly SecurityReasons As New Dictionary(Of Integer, LiveValidationStatus) From {
    {0, LiveValidationStatus.ACCEPTED},
    {1, LiveValidationStatus.LOW_SECURITY},
    {4, LiveValidationStatus.LOW_SECURITY},
    {6, LiveValidationStatus.LOW_SECURITY},
    {7, LiveValidationStatus.LOW_SECURITY},
    {8, LiveValidationStatus.LOW_SECURITY},
    {9, LiveValidationStatus.LOW_SECURITY},
    {10, LiveValidationStatus.LOW_SECURITY},
    {11, LiveValidationStatus.LOW_SECURITY},
    {16, LiveValidationStatus.LOW_SECURITY},
    {17, LiveValidationStatus.LOW_SECURITY},
    {2, LiveValidationStatus.HIGH_SECURITY},
    {5, LiveValidationStatus.HIGH_SECURITY},
    {12, LiveValidationStatus.HIGH_SECURITY},
    {13, LiveValidationStatus.HIGH_SECURITY},
    {14, LiveValidationStatus.HIGH_SECURITY},
    {15, LiveValidationStatus.HIGH_SECURITY},
    {513, LiveValidationStatus.HIGH_SECURITY},
    {514, LiveValidationStatus.HIGH_SECURITY},
    {536, LiveValidationStatus.HIGH_SECURITY},
    {537, LiveValidationStatus.HIGH_SECURITY},
    {538, LiveValidationStatus.HIGH_SECURITY},
    {539, LiveValidationStatus.HIGH_SECURITY},
    {540, LiveValidationStatus.HIGH_SECURITY},
    {541, LiveValidationStatus.HIGH_SECURITY},
    {542, LiveValidationStatus.HIGH_SECURITY},
    {543, LiveValidationStatus.HIGH_SECURITY},
    {602, LiveValidationStatus.HIGH_SECURITY},
    {603, LiveValidationStatus.HIGH_SECURITY},
    {25, LiveValidationStatus.HIGH_SECURITY}
}

#End Region

#Region "Overrides"

    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Return modDataManagerEnums.DATAMANAGER_TYPE.JALDELIX
    End Function

    ''' <summary>
    ''' Rebuilds the XMP client and checks the version route; the version check runs only if the
    ''' client was built.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Return GetRESTClient(sErr) AndAlso JaldelixRESTGetVersion(sErr)
    End Function

    ''' <summary>
    ''' GetRESTClient with the panel flag rebuilds the panel client from the master's URL; when no
    ''' master is set that URL is empty and the method returns its error.
    ''' </summary>
    Public Function GetCMMStatus() As CMMResult
        Dim sErr As String = ""
        If GetRESTClient(sErr, True) Then

            If m_MasterCMM Is Nothing Then
                Return New CMMResult(False, 0, "No master panel found.")
            End If

            ' With iTimeout left at -1, Post's waits have no time limit.
            Return m_MasterCMM.Post(New CMMCommand("GetTotals"), sErr, , , ACTIVITY_RESULT.GENERAL_ERROR)
        Else
            Return New CMMResult(False, 0, sErr)
        End If
    End Function

    ''' <summary>
    ''' The form receives this manager together with its settings table and connection.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim frmJaldelix As New frmJaldelixDataSetup()
        Return frmJaldelix.ShowJaldelixDataSetup(Me, m_htSettings, g_dbConn)
    End Function

    ''' <summary>
    ''' Every key is optional; a missing key keeps the previous or default value. After the base
    ''' call the values are read from m_htSettings, then panels are rebuilt and a master panel is
    ''' chosen.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)

        ' Trailing slashes are removed because BuildBaseXMPURL appends ":port" directly after the
        ' host.
        If m_htSettings.ContainsKey("server_ip") Then m_XMPServerIP = m_htSettings("server_ip").ToString.TrimEnd("/"c)
        If m_htSettings.ContainsKey("client_id") Then m_sUsername = CStr(m_htSettings("client_id"))
        If m_htSettings.ContainsKey("client_secret") Then m_sPassword = CStr(m_htSettings("client_secret"))
        ' A value that NullToInteger gives as 0 or less turns paging off in UpdateGenericTable.
        If m_htSettings.ContainsKey("page_size") Then m_pageSize = NullToInteger(m_htSettings("page_size"))
        If m_htSettings.ContainsKey("access_token") Then m_accessToken = CStr(m_htSettings("access_token"))
        If m_htSettings.ContainsKey("server_port") Then m_XMPPort = CInt(m_htSettings("server_port"))
        If m_htSettings.ContainsKey("use_https") Then m_bXMPUseHTTPS = CBool(m_htSettings("use_https"))
        If m_htSettings.ContainsKey("verbose_api_data") Then m_bVerboseAPIData = CBool(m_htSettings("verbose_api_data"))
        If m_htSettings.ContainsKey("panel_request_timeout") Then m_iPanelRequestTimeout = CInt(m_htSettings("panel_request_timeout"))
        If m_htSettings.ContainsKey("last_picture_sync") Then m_dtLastPictureSync = CDate(m_htSettings("last_picture_sync"))

        If m_htSettings.ContainsKey("lang_code") Then m_sLangCode = CStr(m_htSettings("lang_code"))
        If m_htSettings.ContainsKey("occupancy_position") Then
            ' Parses the tuple text saved by UpdateOccupancy: "(101, 0)" loses its parentheses,
            ' splits on the comma and becomes (101, 0). Text with fewer than two numbers throws
            ' here.
            Dim sValues = CStr(m_htSettings("occupancy_position")).Trim("("c, ")"c).Split(","c)
            Dim parsed As Integer() = sValues.Select(Function(s As String) Integer.Parse(s.Trim())).ToArray()
            m_iOccupancyPosition = (parsed(0), parsed(1))
        End If
        If m_htSettings.ContainsKey("cmm_list") Then

            ' A panel list that is present but empty only logs an error; any panels already in
            ' m_dictCMMs stay.
            Dim cmmList As Hashtable = CType(m_htSettings("cmm_list"), Hashtable)
            If cmmList IsNot Nothing Then
                If cmmList.Count = 0 Then
                    RaiseLoggedEvent("Please add CMM panels in Setup form", Logging.LOG_TYPE.ERROR)
                End If
                For Each de As DictionaryEntry In cmmList
                    ' Each value is a base64 string that DeSerializeDataFromB64 turns back into a
                    ' CMMPanel. The connection and verbose flag are not part of that string, so
                    ' they are set again here.
                    Dim oCommPanel As CMMPanel = CType(DeSerializeDataFromB64(CStr(de.Value)), CMMPanel)
                    oCommPanel.SetDBConn(Me.g_dbConn)
                    oCommPanel.LoadPanelDoors()
                    ' Removing before adding keeps one subscription per panel when the same object
                    ' is handled twice.
                    RemoveHandler oCommPanel.CMMRaiseLoggedEvent, AddressOf RaiseLoggedEvent
                    AddHandler oCommPanel.CMMRaiseLoggedEvent, AddressOf RaiseLoggedEvent
                    oCommPanel.SetVerbose(m_bVerboseAPIData)
                    ' Assigning by key replaces a panel with the same key instead of adding a
                    ' duplicate.
                    m_dictCMMs(de.Key) = oCommPanel
                Next
            End If
        End If

        ' The first panel with Master set, in Hashtable order, becomes master.
        If m_dictCMMs.Count > 0 Then
            For Each cmm As CMMPanel In m_dictCMMs.Values
                If cmm.Master Then
                    m_MasterCMM = cmm
                    Exit For
                End If
            Next
            ' When no panel has Master set, the entry stored under key 0 is used; without such an
            ' entry m_MasterCMM stays Nothing.
            If m_MasterCMM Is Nothing Then m_MasterCMM = CType(m_dictCMMs(0), CMMPanel)
        End If

    End Sub

    ''' <summary>
    ''' Only panel profiles are pulled here; MapAccessProfiles turns each profile into a group, its
    ''' timezones and intervals, and its reader links.
    ''' </summary>
    Private Function UpdatePartialCMMTables() As CMMResult
        Dim result = New CMMResult() With {.Success = True}

        If result.Success Then
            result = UpdateGenericCMMTable("profiles", AddressOf MapAccessProfiles)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Readers and doors are raised first; MapGroupsReaders later looks reader ids up by the
    ''' external ids built there. Validation messages follow only after the profile pull succeeds.
    ''' </summary>
    Private Function RunPartialUpdate(bPartial As Boolean, ByRef sErr As String) As Boolean
        Dim ret = False

        CreateReadersAndDoors()
        Dim partialResult As CMMResult = UpdatePartialCMMTables()
        ' UpdateGenericCMMTable returns Nothing after an exception, which leaves ret False and
        ' sErr unchanged.
        If partialResult IsNot Nothing Then
            ret = partialResult.Success
            sErr = partialResult.Message
        End If

        If ret Then ret = UpdateValidationMessages(sErr)
        Return ret
    End Function

    ''' <summary>
    ''' Only logs; the return value is the caller's indication of success.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        Dim sErr As String = ""
        Dim ret As Boolean = RunPartialUpdate(True, sErr)

        If Not ret Then
            RaiseLoggedEvent("Error In Partial Update: " & sErr, Logging.LOG_TYPE.ERROR)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' The order matters: badges look users up by external id, and groups_users joins users with
    ''' badges by badge_no, so users and badges must be in place first. The first failing step stops
    ''' the chain and its sErr is logged.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean

        Dim retVal = False
        Dim sErr As String = ""
        retVal = RunPartialUpdate(False, sErr)

        If retVal Then
            'reader updated event gets raised in CreateReadersAndDoors
            retVal = UpdateGenericTable(sErr, "users", False,
                                    AddressOf RaiseUsersUpdated, AddressOf RaiseUsersRemoved, AddressOf JaldelixRESTGetAllPersons, Nothing, Nothing, Nothing)
        End If

        If retVal Then
            retVal = UpdateGenericTable(sErr, "badges", False,
                                        AddressOf RaiseBadgesUpdated, AddressOf RaiseBadgesRemoved, AddressOf JaldelixRESTGetAllBadges, Nothing, Nothing, AddressOf MapBadgeData)
        End If

        If retVal Then
            ' A full run pulls every picture and also raises removals.
            retVal = UpdatePictures(sErr, False)
        End If

        If retVal Then
            retVal = UpdateGenericTable(sErr, "fingerprints", False,
                                    AddressOf RaiseFingerPrintsUpdated, AddressOf RaiseFingerPrintsRemoved, AddressOf JaldelixRESTGetAllFingerprints, Nothing, AddressOf MapFingerprintData, Nothing)
        End If
        If retVal Then
            ' The groups_users step takes its error text from the panel result only, so on failure
            ' sErr may not say which step stopped.
            retVal = UpdateGenericCMMTable("groups_users", AddressOf MapBadges).Success
        End If

        If Not retVal Then
            RaiseLoggedEvent("Error In Full Update: " & sErr, Logging.LOG_TYPE.ERROR)
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Returns True only when at least one message was mapped, so an empty reply fails a partial
    ''' update. Removals are raised from the same message list either way.
    ''' </summary>
    Private Function UpdateValidationMessages(sErr As String) As Boolean
        Dim bRet = False
        Dim bHasChanges As Boolean = False
        Dim sAllMessages As New List(Of BaseData)

        ' The language code comes from the lang_code setting.
        Dim aMessages As JArray = JaldelixRESTGetMessages(sErr, m_sLangCode)

        If aMessages Is Nothing Then Return False
        For Each msg As JObject In aMessages
            Dim msgData = DirectCast(MapValidationMessageData(msg), ValidationMessageData)
            If msgData IsNot Nothing Then
                sAllMessages.Add(msgData)
            End If
        Next
        ' All messages go out in a single batch; no paging is involved.
        If sAllMessages.Count > 0 Then
            RaiseValidationMessagesUpdated(sAllMessages)
            bHasChanges = True
        End If

        Dim deletedValidationCodes As List(Of BaseData) = GetDeletedRecords("validation_messages", sAllMessages, True)
        If deletedValidationCodes IsNot Nothing AndAlso deletedValidationCodes.Count > 0 Then
            RaiseValidationMessagesRemoved(deletedValidationCodes)
        End If

        bRet = bHasChanges

        Return bRet
    End Function

    ''' <summary>
    ''' Walks the logbook from the stored (record, offset) and raises each page's last-zone rows.
    ''' Each page is mapped inside its own transaction. The new position is saved only when every
    ''' page succeeded, so a failed run resumes from the old position next time.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
        ' Returns success without work when the base class has occupancy pulling switched off.
        If Not m_bPullOccupancy Then Return True
        Dim sErr As String = ""
        Dim bSuccess As Boolean = True
        Dim bHasMore As Boolean = True
        Dim lstAllUserLastZones As List(Of BaseData)

        Dim nextPosition As Integer
        Dim offset As Integer

        lstAllUserLastZones = New List(Of BaseData)
        nextPosition = m_iOccupancyPosition.Item1
        offset = m_iOccupancyPosition.Item2

        Dim currentPosition = nextPosition
        Dim sqlConn As Common.DbConnection = Nothing
        Dim sqlTrans As Common.DbTransaction = Nothing
        Dim bReachedTheEnd As Boolean = False
        Try
            ' Starting at (100, 0), entries reporting NextRecord 100 keep the position and update
            ' offset from their Offset field. The first entry reporting 101 is still mapped, then
            ' offset resets to 0 and the page stops, so a following request asks for record 101,
            ' offset 0.
            While bHasMore
                Dim logs As JArray = JaldelixRESTGetLogbookEntries(sErr, nextPosition, offset)
                If logs Is Nothing Then
                    bSuccess = False
                    Exit While
                ElseIf Not logs.HasValues Then
                    Exit While
                End If

                ' OCCUPANCY_PAGE_SIZE is the page size of JaldelixRESTGetLogbookEntries. A short page
                ' is the last one.
                If logs.Count < OCCUPANCY_PAGE_SIZE Then bHasMore = False
                bSuccess = True
                Try
                    Try
                        ' The transaction covers the zone lookups in MapUserLastZoneData for this
                        ' page only.
                        sqlConn = g_dbConn.CreateDbConnection()
                        sqlConn.Open()
                        sqlTrans = sqlConn.BeginTransaction()
                        For Each log As JObject In logs
                            ' A null NextRecord marks the end of the log; the entry is still
                            ' mapped before the loop stops.
                            If log.ContainsKey("NextRecord") AndAlso log("NextRecord").Type <> JTokenType.Null Then
                                currentPosition = NullToInteger(log("NextRecord"), -1)
                            ElseIf log("NextRecord").Type = JTokenType.Null Then
                                bReachedTheEnd = True
                            End If
                            If log.ContainsKey("Offset") AndAlso log("Offset").Type <> JTokenType.Null Then offset = NullToInteger(log("Offset"), -1)
                            Dim userLast = DirectCast(MapUserLastZoneData(log, sqlConn, sqlTrans), UserLastZoneData)
                            lstAllUserLastZones.Add(userLast)
                            If currentPosition > nextPosition OrElse bReachedTheEnd Then
                                offset = 0
                                Exit For
                            End If
                        Next

                        ' Commit happens before the page's rows are raised below.
                        If sqlTrans IsNot Nothing Then sqlTrans.Commit()

                    Catch ex As Exception
                        bSuccess = False
                        If sqlTrans IsNot Nothing Then sqlTrans.Rollback()

                    End Try
                Finally
                    If sqlTrans IsNot Nothing Then sqlTrans.Dispose()
                    If sqlConn IsNot Nothing Then sqlConn.Dispose()
                End Try

                If Not bSuccess Then Exit While
                ' Math.Max keeps the resume point from moving backwards when no entry reported a
                ' later record.
                nextPosition = Math.Max(currentPosition, nextPosition)

                If lstAllUserLastZones.Count > 0 Then
                    ' Rows are raised per page, after the transaction has been disposed.
                    RaiseUsersLastZoneUpdated(lstAllUserLastZones, False)
                    lstAllUserLastZones.Clear()
                End If
            End While
        Catch ex As Exception
            bSuccess = False
            sErr = "Exception in UpdateOccupancy: " & GetExceptionText(ex)
        End Try
        If bSuccess Then
            ' Persisted as ValueTuple text, e.g. "(101, 0)", the form SetSettings parses.
            m_iOccupancyPosition = (nextPosition, offset)
            RaiseTableStateChangedFromDataManager("occupancy_position", m_iOccupancyPosition.ToString())
        Else
            RaiseLoggedEvent("Occupancy Update Failed with error: " & sErr, Logging.LOG_TYPE.ERROR)
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Validates the request, finds the panel owning the door and translates the panel's HTTP
    ''' status into a LiveActivityResult. Any exception becomes NO_PANEL_RESPONSE with the exception
    ''' text in both sErr and ResponseData.
    ''' </summary>
    Public Overrides Function SendLiveActivity(req As LiveActivityRequest, ByRef sErr As String) As LiveActivityResult
        Dim result As New LiveActivityResult
        Dim liveRes As JaldelixLiveActivityResult = Nothing
        Dim oPanel As CMMPanel = Nothing

        Try
            ' A door id of -1 is rejected here; other ids are checked only by the panel lookup
            ' below.
            If req.door_id = -1 Then
                result.ResponseData = "Invalid door data"
                result.StatusCode = LiveActivityResult.ResultCode.INVALID_REQUEST
                Return result
            End If
            If String.IsNullOrEmpty(req.badge_no) Then
                result.ResponseData = "Invalid badge data"
                result.StatusCode = LiveActivityResult.ResultCode.INVALID_REQUEST
                Return result
            End If

            If m_dictCMMs Is Nothing OrElse m_dictCMMs.Count < 1 Then
                result.ResponseData = "No panels added in setup form"
                result.StatusCode = LiveActivityResult.ResultCode.BAD_GATEWAY
                Return result
            End If

            ' The first panel whose DoorIDs has the door id as a key is used; each panel's doors
            ' are loaded on demand first.
            For Each oPan As CMMPanel In m_dictCMMs.Values
                oPan.LoadPanelDoors()
                If oPan.DoorIDs.Contains(req.door_id) Then
                    oPanel = oPan
                    Exit For
                End If
            Next

            If oPanel Is Nothing Then
                result.StatusCode = LiveActivityResult.ResultCode.INVALID_REQUEST
                result.ResponseData = "No CMM Panel found for door ID " & req.door_id
                Return result
            End If

            ' Returns Nothing when the panel answered without an ErrorCode, handled as no panel
            ' response below.
            liveRes = oPanel.SendActivityToPanel(req, sErr, m_iPanelRequestTimeout)

            If liveRes Is Nothing Then
                result.StatusCode = LiveActivityResult.ResultCode.NO_PANEL_RESPONSE
                result.ResponseData = "No response data from panel"
            Else
                ' Post also sets RequestTimeout when its own wait fails, and InternalServerError
                ' on exceptions or a non-200 reply without content, so these cases land in
                ' PANEL_ERROR too.
                Select Case liveRes.StatusCode
                    Case HttpStatusCode.OK, HttpStatusCode.Unauthorized
                        result.StatusCode = LiveActivityResult.ResultCode.SUCCESS
                        ' A 401 counts as success like 200; the response data is the JSON of
                        ' Message and MessageID only, e.g. {"Message":null,"MessageID":0}.
                        result.ResponseData = JsonConvert.SerializeObject(liveRes)
                    Case HttpStatusCode.InternalServerError, HttpStatusCode.RequestTimeout
                        'internal server error is sent by cmm panel when it wants to say the reader is offline
                        'request timeout is sent from cmm panel to the cloud when the reader is offline
                        result.StatusCode = LiveActivityResult.ResultCode.PANEL_ERROR
                        result.ResponseData = "Panel error: " & liveRes.sErr
                        Return result
                    Case HttpStatusCode.BadRequest
                        result.StatusCode = LiveActivityResult.ResultCode.INVALID_REQUEST
                        result.ResponseData = "Panel error: " & liveRes.sErr
                    Case Else
                        result.StatusCode = LiveActivityResult.ResultCode.NO_PANEL_RESPONSE
                        result.ResponseData = "Unknown error: " & liveRes.sErr
                End Select
            End If
        Catch ex As Exception
            result.StatusCode = LiveActivityResult.ResultCode.NO_PANEL_RESPONSE
            sErr = "Exception in Send Live Activity: " & GetExceptionText(ex)
            result.ResponseData = sErr
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Sends a completed activity to the panel owning its door and returns Post's activity result.
    ''' Direction comes from the doors row: when the door's zone_2_id equals the activity's
    ''' zone_end_id, the activity is sent as entry ("A0"). For a door with zones 5 and 7, an
    ''' activity ending in zone 7 is an entry.
    ''' </summary>
    Public Overrides Function AddActivity(obj As ActivityData, oSessionArgument As Object, ByRef sErr As String, Optional conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing) As ACTIVITY_RESULT
        Dim ar As ACTIVITY_RESULT = ACTIVITY_RESULT.GENERAL_ERROR
        Dim iDoorID As Integer = obj.door_id
        Dim oPanel As CMMPanel = Nothing
        Dim iZoneEndId = obj.zone_end_id
        Dim bZone2IsFrom As Boolean = False
        ' Without Exit For, the last panel listing the door wins if several do.
        For Each oPan As CMMPanel In m_dictCMMs.Values
            oPan.LoadPanelDoors()
            If oPan.DoorIDs.Contains(iDoorID) Then
                oPanel = oPan
            End If
        Next
        ' Ids of 0 or less fail with INVALID_DATA before any database query.
        If iDoorID <= 0 Then
            sErr = "Invalid door data"
            Return ACTIVITY_RESULT.INVALID_DATA
        End If
        Dim sSQL = "select * from doors where doors.id = " & iDoorID
        ' Nothing from the query is reported as DESERIALIZE_ERROR, while an empty result is
        ' INVALID_DATA.
        Dim arrDoors As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL)
        If arrDoors Is Nothing Then Return ACTIVITY_RESULT.DESERIALIZE_ERROR
        If arrDoors.Count < 1 Then
            sErr = "Invalid door data"
            Return ACTIVITY_RESULT.INVALID_DATA
        End If
        ' Comparison of the row value with the zone id; any value other than zone_end_id makes the
        ' activity an exit.
        bZone2IsFrom = arrDoors(0)("zone_2_id") = iZoneEndId

        If oPanel Is Nothing Then
            sErr = "No CMM Panel found for door ID " & iDoorID
            Return ar
        End If
        ' The panel timeout bounds both waits in Post.
        ar = oPanel.SendCompletedActivity(obj, sErr, bZone2IsFrom, m_iPanelRequestTimeout)
        Return ar
    End Function

    ''' <summary>
    ''' Pull next version of data from source, handles partial conversion
    ''' </summary>
    ''' <param name="listName">Name of the list</param>
    ''' <param name="bPartial">T/F for if the update should be a partial update</param>
    ''' <returns>T/F For success</returns>
    ''' <remarks></remarks>
    Public Overrides Function UpdateSingleTable(sender As Object, listName As modDataManagerEnums.LISTS, bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean
        ' Runs one sync step for the chosen list. Partial mode only affects pictures; every other
        ' table is pulled in full.
        Dim bRet As Boolean = True

        Try
            Select Case listName  ' Switch statement to do various updates
                Case modDataManagerEnums.LISTS.USERS
                    If bRet Then
                        bRet = UpdateGenericTable(sErr, "users", False,
                                    AddressOf RaiseUsersUpdated, AddressOf RaiseUsersRemoved, AddressOf JaldelixRESTGetAllPersons, Nothing, Nothing, Nothing)
                    End If
                Case modDataManagerEnums.LISTS.BADGES
                    If bRet Then
                        bRet = UpdateGenericTable(sErr, "badges", False,
                                                    AddressOf RaiseBadgesUpdated, AddressOf RaiseBadgesRemoved, AddressOf JaldelixRESTGetAllBadges, Nothing, Nothing, AddressOf MapBadgeData)
                    End If
                Case modDataManagerEnums.LISTS.PICTURES
                    ' The boolean result is ignored, but a failure leaves text in sErr, which the
                    ' Finally block turns into False.
                    UpdatePictures(sErr, bPartial)
                Case modDataManagerEnums.LISTS.FINGERPRINTS
                    If bRet Then
                        bRet = UpdateGenericTable(sErr, "fingerprints", False,
                                                AddressOf RaiseFingerPrintsUpdated, AddressOf RaiseFingerPrintsRemoved, AddressOf JaldelixRESTGetAllFingerprints, Nothing, AddressOf MapFingerprintData, Nothing)
                    End If
                Case modDataManagerEnums.LISTS.GROUPS_USERS
                    If bRet Then
                        bRet = UpdateGenericCMMTable("groups_users", AddressOf MapBadges).Success
                    End If
                ' Both lists are rebuilt together, since each door owns an entry and an exit
                ' reader.
                Case modDataManagerEnums.LISTS.DOORS, modDataManagerEnums.LISTS.READERS
                    CreateReadersAndDoors()
                    bRet = True
                ' All four lists come from the same profile pull, so asking for any one of them
                ' refreshes all of them.
                Case modDataManagerEnums.LISTS.TIMEZONES, modDataManagerEnums.LISTS.TIMEZONE_INTERVALS, modDataManagerEnums.LISTS.GROUPS, modDataManagerEnums.LISTS.GROUPS_READERS
                    If bRet Then bRet = UpdatePartialCMMTables().Success
                Case modDataManagerEnums.LISTS.VALIDATION_MESSAGES
                    If bRet Then bRet = UpdateValidationMessages(sErr)
                Case Else
                    sErr = String.Format("Custom sync Not supported For table {0}", listName)
                    bRet = False
            End Select
        Catch ex As Exception
            bRet = False
            sErr = "Exception In Custom Sync: " & GetExceptionText(ex)
        Finally
            ' Any text in sErr forces False, including text that was already in sErr when the
            ' caller passed it in.
            If Not String.IsNullOrEmpty(sErr) Then bRet = False
        End Try
        Return bRet
    End Function
#End Region

#Region "Helper methods"

    ''' <summary>
    ''' Chooses between the REST server address and the master panel's address.
    ''' </summary>
    Private Function BuildBaseURL(Optional bCMM As Boolean = False)
        If Not bCMM Then
            Return BuildBaseXMPURL()
        Else
            Return BuildBaseCMMURL()
        End If
    End Function

    Private Function BuildBaseXMPURL() As String
        Dim ssl As String = If(m_bXMPUseHTTPS, "https", "http") & "://"
        Return $"{ssl}{m_XMPServerIP}:{m_XMPPort}"
    End Function

    ''' <summary>
    ''' Returns an empty string when there is no master panel, which GetRESTClient reports as an
    ''' empty address.
    ''' </summary>
    Private Function BuildBaseCMMURL() As String
        If m_MasterCMM Is Nothing Then Return ""
        Return m_MasterCMM.BuildBaseURL()
    End Function

    ''' <summary>
    ''' Disposes the current client for the chosen target and always stores a new one, even when the
    ''' address fails validation. The return value is True only for a non-empty address that
    ''' Uri.TryCreate accepts.
    ''' </summary>
    Private Function GetRESTClient(ByRef sErr As String, Optional bCMM As Boolean = False) As Boolean
        Dim bRet As Boolean = False
        Dim poUri As Uri = Nothing
        Dim sBaseURL As String = BuildBaseURL(bCMM)
        Dim poHttp As HttpClient = If(bCMM, m_HttpCMMClient, m_HttpXMPClient)

        Try
            ' The old client is disposed before the new one exists, so any request still using it
            ' will fail.
            If poHttp IsNot Nothing Then
                poHttp.Dispose()
            End If
            If String.IsNullOrEmpty(sBaseURL) Then
                sErr = "Please enter a non-empty Server IP Address."
            ElseIf Not Uri.TryCreate(sBaseURL, UriKind.RelativeOrAbsolute, poUri) Then
                sErr = "Please enter a valid Server IP Address."
            Else
                bRet = True
            End If
            ' Manual certificate options mean no client certificate is picked from the store
            ' automatically.
            Dim handler = New HttpClientHandler() With {.ClientCertificateOptions = ClientCertificateOption.Manual}

            poHttp = New HttpClient(handler) With {.BaseAddress = poUri}

            If bCMM Then
                m_HttpCMMClient = poHttp
            Else
                m_HttpXMPClient = poHttp

            End If
        Catch ex As Exception
            bRet = False
            sErr = "Error in creating HTTP client: " & GetExceptionText(ex)
        End Try
        Return bRet

    End Function

    ''' <summary>
    ''' Generates four doors per panel, each with an entry and an exit reader, and raises them along
    ''' with removals of records no longer generated. A panel named North yields readers "North
    ''' Reader 1 Entry" (external id North_1_0) and "North Reader 1 Exit" (North_1_1), plus door
    ''' "North Door 1" (North_1), repeated up to 4.
    ''' </summary>
    Public Sub CreateReadersAndDoors()
        Dim lstGeneratedReaders As New List(Of BaseData)
        Dim lstGeneratedDoors As New List(Of BaseData)

        If m_dictCMMs Is Nothing Then Exit Sub
        For Each plPan As DictionaryEntry In m_dictCMMs
            Dim cmm_name As String = CType(plPan.Value, CMMPanel).Name

            ' The count of 4 fixes which door numbers LoadPanelDoors and Post can find for a
            ' panel.
            For i = 1 To 4
                Dim rd1 As New ReaderData With {
                    .name = String.Format("{0} Reader ", cmm_name) & CStr(i) & " Entry"
                }

                ' Suffix _0 marks entry and _1 exit; MapGroupsReaders builds the same pattern from
                ' the master panel's name.
                rd1.external_id = String.Format("{0}_{1}_0", cmm_name, CStr(i))

                Dim rd2 As New ReaderData With {
                    .name = String.Format("{0} Reader ", cmm_name) & CStr(i) & " Exit"
                }
                rd2.external_id = String.Format("{0}_{1}_1", cmm_name, CStr(i))

                Dim new_door = New DoorData With {
                    .name = String.Format("{0} Door ", cmm_name) & CStr(i)
                }

                new_door.external_id = String.Format("{0}_{1}", cmm_name, CStr(i))
                ' Zones already stored for a door with this external id are kept, so a regenerated
                ' door does not lose its zone settings; -1 means no stored value and falls back to
                ' the defaults below.
                new_door.zone_1_id = NullToInteger(g_dbConn.GetFieldFromField(new_door.external_id, "doors", "zone_1_id", "", , , "external_id"), -1)
                new_door.zone_2_id = NullToInteger(g_dbConn.GetFieldFromField(new_door.external_id, "doors", "zone_2_id", "", , , "external_id"), -1)
                If new_door.zone_1_id = -1 Then
                    new_door.zone_1_id = ZONE_DEFAULTS.ROOM_IN
                End If
                If new_door.zone_2_id = -1 Then
                    new_door.zone_2_id = ZONE_DEFAULTS.ROOM_OUT
                End If
                lstGeneratedDoors.Add(new_door)
                ' Each reader depends on its door, so the door's id is written into the door's
                ' entry or exit reader field.
                rd1.lstDependencies.Add(New BaseDataDependency("external_entry_reader_id", new_door, ""))
                rd2.lstDependencies.Add(New BaseDataDependency("external_exit_reader_id", new_door, ""))
                lstGeneratedReaders.Add(rd1)
                lstGeneratedReaders.Add(rd2)
            Next
        Next
        ' The list is complete across all panels, so readers of a panel removed from settings are
        ' reported as removed.
        If lstGeneratedReaders.Count > 0 Then
            RaiseReadersUpdated(lstGeneratedReaders)

            'every time we add readers we should check for the deleted data and raise an event
            Dim readersRemoved As List(Of BaseData) = GetDeletedRecords("readers", lstGeneratedReaders, True)

            If readersRemoved IsNot Nothing AndAlso readersRemoved.Count > 0 Then
                RaiseReadersRemoved(readersRemoved)
            End If
        End If

        ' Door removals are computed the same way as reader removals, against every door generated
        ' for every panel.
        If lstGeneratedDoors.Count > 0 Then
            RaiseDoorsUpdated(lstGeneratedDoors)

            Dim doorsRemoved As List(Of BaseData) = GetDeletedRecords("doors", lstGeneratedDoors, True)

            If doorsRemoved IsNot Nothing AndAlso doorsRemoved.Count > 0 Then
                RaiseDoorsRemoved(doorsRemoved)
            End If
        End If

    End Sub

#End Region

#Region "REST functions"
    ''' <summary>
    ''' Uses the XMP client directly with the full route and no authorization, so GetRESTClient must
    ''' have run first, as GetStatus ensures.
    ''' </summary>
    Private Function JaldelixRESTGetVersion(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Dim sRoute As String = "/XMPRest/APIInfo/VersionInfo"
        Dim sLogMsg As String
        Try
            Dim request As HttpRequestMessage = New HttpRequestMessage(HttpMethod.Get, sRoute)
            If m_bVerboseAPIData Then
                sLogMsg = "Checking API alive at route " & sRoute
                RaiseLoggedEvent(sLogMsg, Logging.LOG_TYPE.VERBOSE)
            End If
            ' Only the status code counts; the body is not read.
            bRet = m_HttpXMPClient.SendAsync(request).GetAwaiter.GetResult().StatusCode = HttpStatusCode.OK
        Catch ex As Exception
            bRet = False
            sErr = "Exception in XMP Get Version: " & GetExceptionText(ex)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Logs in with the configured client id and secret. SendRequest is called without
    ''' authorization, so it skips its own login step and cannot recurse into this method. A reply
    ''' missing one of the three fields throws and returns False.
    ''' </summary>
    Private Function JaldelixRESTLogin(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Dim sRoute As String = "/Authorization/PlainLogin"
        Try
            Dim sJson As String = JsonConvert.SerializeObject(New With {.username = m_sUsername, .password = m_sPassword})
            Dim jRes As JObject = CType(SendRequest(HttpMethod.Post, sRoute, sErr, False, sJson), JObject)
            If jRes IsNot Nothing Then
                bRet = True
                ' The token, its expiry and the refresh token are replaced together; SendRequest
                ' reuses them until the expiry passes.
                m_APIKey = jRes("AccessToken").ToString
                m_expiration = jRes("Expiration").ToObject(Of Date)
                m_refreshToken = jRes("RefreshToken").ToString
            End If
        Catch ex As Exception
            bRet = False
            sErr = "Error in get status: " & GetExceptionText(ex)
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Exchanges the refresh token for a new token set, storing the same three fields as a full
    ''' login.
    ''' </summary>
    Private Function JaldelixRESTRefreshLogin(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        ' Without a refresh token this fails at once, so callers fall back to JaldelixRESTLogin.
        If String.IsNullOrEmpty(m_refreshToken) Then
            Return False
        End If
        Dim sRoute As String = "/XMPRestAuthorization/RefreshToken"
        Try
            ' Sent without authorization, like the login request.
            Dim sJson As String = JsonConvert.SerializeObject(New With {.RefreshToken = m_refreshToken})
            Dim jRes As JObject = CType(SendRequest(HttpMethod.Post, sRoute, sErr, False, sJson), JObject)
            If jRes IsNot Nothing Then
                bRet = True
                m_APIKey = jRes("AccessToken").ToString
                m_expiration = jRes("Expiration").ToObject(Of Date)
                m_refreshToken = jRes("RefreshToken").ToString
            End If
        Catch ex As Exception
            bRet = False
            sErr = "Error in refresh login: " & GetExceptionText(ex)
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Builds a table from obsolete reason code to alarm text, e.g.
    ''' {"Reason":"3","AlarmText":"Lost"} gives result("3") = "Lost". Entries with empty text are
    ''' skipped. A failed request returns an empty table, so MapUserData then stores raw flags.
    ''' </summary>
    Private Function JaldelixRESTGetObsoleteReasons(ByRef sErr As String) As Hashtable
        Dim result As New Hashtable()
        Dim sRoute As String = "/Pers/ObsoleteReasons"
        Dim oRes As JObject = CType(SendRequest(HttpMethod.Get, sRoute, sErr), JObject)

        If oRes IsNot Nothing Then
            Dim oData = oRes("ObsoleteReasons")
            If oData IsNot Nothing AndAlso oData.Type = JTokenType.Array Then
                ' The loop casts each array item to JObject; a non-object item throws out of this
                ' method.
                For Each oPer As JObject In CType(oRes("ObsoleteReasons"), IEnumerable(Of JToken))
                    If CStr(oPer("AlarmText")) <> "" Then
                        result(NullToString(oPer("Reason"), "")) = NullToString(oPer("AlarmText"), "")
                    End If
                Next
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the record count for a table, or -1 when the table is unknown, the request fails or
    ''' the reply has no Used field. Most tables read Used from "{route}/DatabaseSize", e.g. badges
    ''' asks "/AW146/DatabaseSize".
    ''' </summary>
    Private Function JaldelixRESTGetRecordCount(ByRef sErr As String, tableName As String, Optional dtPartial As Date = Nothing) As Integer
        Dim iRet As Integer = -1
        Dim sRoute As String = ""
        Dim sAPIRoute As String = "/DatabaseSize"
        Dim oRes As JToken

        ' users, fingerprints and groups_users all count persons, so fingerprint paging is based
        ' on the number of persons.
        Select Case tableName
            Case "users", "fingerprints", "groups_users"
                sRoute = "/Pers"
            Case "badges"
                sRoute = "/AW146"
            Case "groups"
                sRoute = "/Prof2"
            Case "readers"
                sRoute = "/Point"
            Case "pictures"
                sRoute = "/Graphics/MobilePicture/FileList"
                ' A default date (Date.MinValue) sends no from filter, so the count covers every
                ' picture.
                If dtPartial > Date.MinValue Then
                    sRoute &= "?from=" & dtPartial.ToString("yyyy-MM-ddTHH:mm:ss")
                End If
            Case Else
                Return -1
        End Select

        sAPIRoute = If(tableName = "pictures", sRoute, sRoute & sAPIRoute)

        oRes = SendRequest(HttpMethod.Get, sAPIRoute, sErr)
        If oRes Is Nothing Then Return -1

        ' For pictures the count is the number of entries in the file list itself.
        If tableName = "pictures" Then
            iRet = oRes.Count
        ElseIf CType(oRes, JObject).ContainsKey("Used") Then
            iRet = NullToInteger(oRes("Used"))
        End If

        Return iRet
    End Function
    'gets the latest messages from jaldelix
    Private Function JaldelixRESTGetMessages(ByRef sErr As String, lang As String) As JArray
        ' The language code becomes the last path segment.
        Dim sRoute As String = $"/Alarm/Texts/{lang}"
        Return CType(SendRequest(HttpMethod.Get, sRoute, sErr), JArray)
    End Function

    ''' <summary>
    ''' The server pages from 1, matching UpdateGenericTable's starting page.
    ''' </summary>
    Private Function JaldelixRESTGetAllBadges(ByRef sErr As String, currentPage As Integer) As JArray
        Dim sRoute As String = $"/AW146/All/page/{currentPage}/pageSize/{m_pageSize}"
        Return CType(SendRequest(HttpMethod.Get, sRoute, sErr), JArray)
    End Function

    Private Function JaldelixRESTGetPictureFileList(ByRef sErr As String, bPartial As Boolean) As JArray
        Dim sRoute As String = "/Graphics/MobilePicture/FileList"
        ' Unlike the count request, the from filter is always sent; a full pull sends
        ' Date.MinValue in the same yyyy-MM-ddTHH:mm:ss format.
        Dim dtPartial As Date = If(bPartial, GetLastSyncByTable("pictures"), Date.MinValue)
        sRoute &= "?from=" & dtPartial.ToString("yyyy-MM-ddTHH:mm:ss")
        Return CType(SendRequest(HttpMethod.Get, sRoute, sErr), JArray)
    End Function

    Private Function JaldelixRESTGetPictureFromFile(ByRef sErr As String, file As JObject) As JObject
        If file Is Nothing Then Return Nothing
        ' The Name of a file-list entry selects the picture; MapPictureFromFile later turns the
        ' same name into the external id.
        Dim filename As String = CType(file("Name"), String)
        Dim sRoute As String = $"/Graphics/ByFilename/{filename}"
        Return CType(SendRequest(HttpMethod.Get, sRoute, sErr), JObject)
    End Function

    Private Function JaldelixRESTGetLogbookEntries(ByRef sErr As String, record As Integer, offset As Integer) As JArray
        Dim sRoute As String = "/Logbook/Access/List"

        If record > -1 AndAlso offset > -1 Then
            ' Both parameters must be 0 or greater to page. OCCUPANCY_PAGE_SIZE is the page length
            ' that UpdateOccupancy tests for.
            sRoute &= $"/record/{record}/offset/{offset}/number/{OCCUPANCY_PAGE_SIZE}"
        End If
        Return CType(SendRequest(HttpMethod.Get, sRoute, sErr), JArray)
    End Function

    ''' <summary>
    ''' Called with -1 it asks for the whole list without paging.
    ''' </summary>
    Private Function JaldelixRESTGetAllPersons(ByRef sErr As String, Optional currentPage As Integer = -1) As JArray
        Dim sRoute As String = "/Pers/All"
        If currentPage > -1 AndAlso m_pageSize > -1 Then
            sRoute &= $"/page/{currentPage}/pageSize/{m_pageSize}"
        End If
        Return CType(SendRequest(HttpMethod.Get, sRoute, sErr), JArray)
    End Function

    Private Function JaldelixRESTGetAllFingerprints(ByRef sErr As String, currentPage As Integer) As JArray
        ' The page size is fixed at 15 regardless of page_size; UpdateGenericTable uses the same
        ' 15 to count pages.
        Dim sRoute As String = $"/BIO/Bio10/All/page/{currentPage}/pageSize/15"
        Return CType(SendRequest(HttpMethod.Get, sRoute, sErr), JArray)
    End Function


    ''' <summary>
    ''' Only pictures keep a sync time; every other table gets Date.MinValue.
    ''' </summary>
    Private Function GetLastSyncByTable(tableName As String) As Date
        Select Case tableName
            Case "pictures"
                Return m_dtLastPictureSync
        End Select
        Return Date.MinValue
    End Function

    ''' <summary>
    ''' Stores and persists only the picture time; calls for other tables do nothing.
    ''' </summary>
    Private Sub UpdateLastSyncByTable(tableName As String, dtPartial As Date)
        Select Case tableName
            Case "pictures"
                m_dtLastPictureSync = dtPartial
                RaiseTableStateChangedFromDataManager("last_picture_sync", dtPartial)
        End Select
    End Sub

    ''' <summary>
    ''' Pulls the picture file list, fetches each picture separately, and raises them in batches of
    ''' 2000. Pictures that fail to fetch or have no image are skipped, not counted as failures. The
    ''' newest TimeStamp seen becomes the next partial start: starting at T0 and pulling pictures
    ''' stamped T1 and later T2 saves T2.
    ''' </summary>
    Private Function UpdatePictures(ByRef sErr As String, bPartial As Boolean) As Boolean
        Dim sAllPictures = New List(Of BaseData)
        Dim lstAllPicturesExternalIDs = New List(Of BaseData)
        Dim bSuccess As Boolean = False
        Dim total As Integer = 0

        ' A full run starts from Date.MinValue, so the saved time after it is the newest picture's
        ' stamp.
        Dim dtPartial As Date = If(bPartial, GetLastSyncByTable("pictures"), Date.MinValue)
        Dim sMessage As String = "Begin pictures update."
        If bPartial Then
            sMessage &= " Pulling pictures created since " & dtPartial.ToString("O") & "."
        End If

        RaiseLoggedEvent(sMessage, Logging.LOG_TYPE.VERBOSE)
        Dim total_to_add As Integer = JaldelixRESTGetRecordCount(sErr, "pictures", dtPartial)
        ' Only a partial run with a count of exactly 0 stops early; a failed count of -1 goes on
        ' to the list request and shows as the total in progress messages.
        If bPartial AndAlso total_to_add = 0 Then
            RaiseLoggedEvent("No new pictures to pull.", Logging.LOG_TYPE.VERBOSE)
            Return True
        End If
        Try
            Dim pictures As JArray = JaldelixRESTGetPictureFileList(sErr, bPartial)
            If pictures IsNot Nothing AndAlso pictures.Count > 0 Then
                ' Each entry costs one more request, so the run makes one call per listed file.
                For Each picFile As JObject In pictures
                    Dim picResults As JObject = JaldelixRESTGetPictureFromFile(sErr, picFile)

                    If picResults Is Nothing Then
                        Continue For
                    End If

                    Dim pd = MapPictureFromFile(picResults)
                    If pd Is Nothing Then
                        Continue For
                    End If

                    sAllPictures.Add(pd)
                    lstAllPicturesExternalIDs.Add(New BaseData With {.external_id = pd.external_id})
                    ' The saved time moves only forward, whatever order the pictures arrive in.
                    Dim picTime = NullToDate(picResults("TimeStamp"))
                    If picTime > dtPartial Then dtPartial = picTime
                    total += 1
                    If total Mod 100 = 0 Then
                        RaiseLoggedEvent("Pulled " & total & "/" & total_to_add & " pictures", Logging.LOG_TYPE.VERBOSE)
                    End If
                    ' A batch is raised every 2000 pictures and the list is reused, so memory
                    ' holds at most one batch.
                    If total Mod 2000 = 0 AndAlso sAllPictures.Count > 0 Then
                        RaisePicturesUpdated(sAllPictures)
                        sAllPictures.Clear()
                    End If
                Next
            End If

            If sAllPictures.Count > 0 Then
                RaisePicturesUpdated(sAllPictures)
            End If

            ' Removals only make sense against a complete list, so partial runs skip them.
            If Not bPartial Then
                ' handle delete of rows
                Dim deletedPics As List(Of BaseData) = GetDeletedRecords("pictures", lstAllPicturesExternalIDs, True)
                If deletedPics IsNot Nothing AndAlso deletedPics.Count > 0 Then
                    RaisePicturesRemoved(deletedPics)
                End If
            End If

            bSuccess = True
            ' The sync time is saved only when the whole run finished without an exception.
            UpdateLastSyncByTable("pictures", dtPartial)
        Catch ex As Exception
            bSuccess = False
            sErr = "Error in update pictures: " & GetExceptionText(ex)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Pulls a table page by page, maps each record, raises updates in batches of 2000 and, on a
    ''' full successful run, raises the removals GetDeletedRecords reports. Users go through
    ''' MapUserData. Otherwise a database mapper wins over a plain mapper, which wins over a list
    ''' mapper. Callers pass their mappers by position: MapBadgeData as mapFuncDB and
    ''' MapFingerprintData as mapFuncList.
    ''' </summary>
    Private Function UpdateGenericTable(ByRef sErr As String, tableName As String, bPartial As Boolean,
                                         raiseUpdated As RaiseFunction,
                                         raiseRemoved As RaiseFunction,
                                         Optional pullPaginated As PullPaginatedData = Nothing,
                                         Optional mapFunction As MapFunction = Nothing,
                                         Optional mapFuncList As MapFunctionList = Nothing,
                                         Optional mapFuncDB As MapFunctionWithDb = Nothing) As Boolean

        Dim bRet As Boolean = False
        ' Paging needs a positive page size and a pull function; without paging the Do loop runs
        ' exactly once.
        Dim bIsPaginated = (m_pageSize > 0) AndAlso (pullPaginated IsNot Nothing)

        Dim oJson As JArray = Nothing
        Dim currentPage As Integer = 1
        Dim lstData As List(Of BaseData) = New List(Of BaseData)
        Dim lstAllExternalIDs As New List(Of BaseData)

        Dim iCount As Integer = 0
        Dim totalCount As Integer = -1
        Dim pageCount As Integer = -1
        Dim htReasons As New Hashtable
        Dim sqlConn As Common.DbConnection = Nothing
        Dim sqlTrans As Common.DbTransaction = Nothing
        Dim bHasConnection = False

        ' Fingerprints are always pulled 15 per page, matching the fixed page size in
        ' JaldelixRESTGetAllFingerprints. Here it is used only to compute the page count.
        Dim pageSize As Integer = If(tableName = "fingerprints", 15, m_pageSize)
        Dim dtPartial As Date = Nothing
        If bPartial Then dtPartial = GetLastSyncByTable(tableName)

        Try
            RaiseLoggedEvent("Begin Update " & tableName, Logging.LOG_TYPE.DEBUG)
            totalCount = JaldelixRESTGetRecordCount(sErr, tableName, dtPartial)
            ' If the count request fails (-1), the pages cannot be counted, so nothing is pulled
            ' and nothing removed.
            If bIsPaginated AndAlso totalCount < 0 Then Exit Try
            ' Pages run from 1 while currentPage is less than pageCount, so the +1 makes the last
            ' page inclusive: 45 records at page size 20 give Ceiling(2.25) = 3, pageCount 4, and
            ' pages 1, 2 and 3 are pulled. A count of 0 still pulls page 1 once, and that empty
            ' page makes the result False.
            If bIsPaginated Then pageCount = CInt(Math.Ceiling(totalCount / pageSize)) + 1
            If tableName = "pictures" Then pageCount = 1
            ' The reason table is fetched once per run and shared by every user record.
            If tableName = "users" Then
                htReasons = JaldelixRESTGetObsoleteReasons(sErr)
            End If
            Do
                oJson = pullPaginated(sErr, currentPage)
                If oJson IsNot Nothing AndAlso oJson.HasValues Then
                    If Not bRet Then bRet = True

                    Try
                        Try
                            ' A connection and transaction are opened per page only for mappers
                            ' that query the database; the Finally below disposes both whether the
                            ' page commits or rolls back.
                            If (mapFuncDB IsNot Nothing) OrElse (mapFuncList IsNot Nothing) Then
                                bHasConnection = True
                                sqlConn = g_dbConn.CreateDbConnection()
                                sqlConn.Open()
                                sqlTrans = sqlConn.BeginTransaction
                            End If
                            For Each jo As JObject In oJson
                                Dim rowData As BaseData = Nothing
                                ' check if we have a map that uses a list
                                If tableName = "users" Then
                                    ' MapUserData clears the row on failure, so a user that fails
                                    ' to map is dropped without stopping the page.
                                    MapUserData(jo, htReasons, rowData, sErr)
                                Else
                                    ' Every mapped row also adds a bare BaseData with the same
                                    ' external id to the list used later for removal checks.
                                    If mapFuncDB IsNot Nothing Then
                                        rowData = mapFuncDB(jo, sqlConn, sqlTrans)
                                    ElseIf mapFunction IsNot Nothing Then
                                        rowData = mapFunction(jo)
                                    ElseIf mapFuncList IsNot Nothing Then
                                        Dim lstChildren = mapFuncList(jo, sqlConn, sqlTrans)
                                        If lstChildren IsNot Nothing AndAlso lstChildren.Count > 0 Then
                                            lstData.AddRange(lstChildren)
                                            For Each c In lstChildren
                                                lstAllExternalIDs.Add(New BaseData With {
                                                    .external_id = c.external_id
                                                })
                                            Next
                                        End If
                                    End If
                                End If
                                If rowData IsNot Nothing Then
                                    lstData.Add(rowData)
                                    lstAllExternalIDs.Add(New BaseData With {.external_id = rowData.external_id})
                                End If
                                iCount += 1

                            Next
                            ' The page counter advances only after the whole page mapped without
                            ' an exception.
                            currentPage += 1
                            If iCount Mod m_pageSize = 0 Then
                                RaiseLoggedEvent("Mapped " & tableName & " " & iCount & " / " & totalCount, Logging.LOG_TYPE.DEBUG)
                            End If
                            ' Committing per page keeps each page's lookups in their own short
                            ' transaction.
                            If bHasConnection AndAlso sqlTrans IsNot Nothing Then sqlTrans.Commit()
                        Catch ex As Exception
                            bRet = False
                            sErr = "Exception in UpdateGeneric for table " & tableName & ": " & GetExceptionText(ex)
                            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
                        End Try
                    Finally
                        If sqlTrans IsNot Nothing Then
                            sqlTrans.Dispose()
                            sqlTrans = Nothing
                        End If
                        If sqlConn IsNot Nothing Then
                            sqlConn.Dispose()
                            sqlConn = Nothing
                        End If
                    End Try

                    ' The check runs once per page, so a batch is raised only when the running
                    ' count lands exactly on a multiple of 2000. Page size 100 raises every 20
                    ' pages, while 15-record fingerprint pages go from 1995 to 2010 and pass it,
                    ' leaving one batch after the loop.
                    If iCount Mod 2000 = 0 AndAlso lstData.Count > 0 Then
                        raiseUpdated(lstData)
                        lstData.Clear()
                    End If
                Else
                    ' An empty or missing page ends the loop and marks the sync failed, which also
                    ' suppresses removals below.
                    bRet = False
                End If
            Loop While bRet AndAlso bIsPaginated AndAlso (currentPage < pageCount)

            If lstData.Count > 0 Then
                raiseUpdated(lstData)
                lstData.Clear()
            End If

            ' Removals need both success and a full run, because a partial list would make
            ' unchanged rows look deleted.
            If bRet And Not bPartial Then ' handle delete of rows
                Dim rowsToBeDeleted As List(Of BaseData) = GetDeletedRecords(tableName, lstAllExternalIDs, True)
                If rowsToBeDeleted.Count > 0 Then raiseRemoved(rowsToBeDeleted)
            End If
            If bRet Then
                ' Only pictures record a sync time here; other tables leave UpdateLastSyncByTable
                ' with nothing to do.
                UpdateLastSyncByTable(tableName, dtPartial)
            End If
        Catch ex As Exception
            sErr = "Exception in update " & tableName & ":" & GetExceptionText(ex)
            bRet = False
        End Try
        RaiseLoggedEvent("End Update " & tableName, Logging.LOG_TYPE.DEBUG)
        Return bRet
    End Function

#End Region

#Region "CMM functions"
    ''' <summary>
    ''' Builds the panel command for one slice, e.g. ("profiles", 1, 20) serializes as
    ''' {"Command":"GetProfiles","IndexFrom":"1","IndexTo":"20"}. Unknown table names return
    ''' Nothing.
    ''' </summary>
    Private Function GetCMMCommandForTable(sTable As String, Optional indexFrom As Integer = -1, Optional indexTo As Integer = -1) As CMMCommand
        Select Case sTable
            Case "profiles"
                Return New CMMCommand("GetProfiles") With {.IndexFrom = indexFrom, .IndexTo = indexTo}

            Case "totals"
                Return New CMMCommand("GetTotals")

            Case "groups_users"
                Return New CMMCommand("GetBadges") With {.IndexFrom = indexFrom, .IndexTo = indexTo}
        End Select

        Return Nothing
    End Function

    ''' <summary>
    ''' Reads a list from the master panel in slices of 20 indexes, maps each entry with mapList,
    ''' and raises the mapped rows through RaiseMessageQueueDataChanged every 1000 indexes and at
    ''' the end. Typed lists kept on the side drive the removal checks. Returns the last slice's
    ''' result, or Nothing after an exception.
    ''' </summary>
    Private Function UpdateGenericCMMTable(sTable As String, Optional mapList As MapFunctionList = Nothing) As CMMResult
        Dim cmmRes As New CMMResult With {.Success = False}
        Dim sErr = ""
        Dim currentIndex As Integer = 1
        Dim totalCount As Integer = -1
        Dim lstData As New List(Of BaseData)
        Dim sqlConn As Common.DbConnection = Nothing
        Dim sqlTrans As Common.DbTransaction = Nothing

        Dim lstGroups As New List(Of BaseData)
        Dim lstGroupsUsers As New List(Of BaseData)
        Dim lstGroupsReaders As New List(Of BaseData)
        Dim lstTimeZones As New List(Of BaseData)
        Dim lstTimeZoneIntervals As New List(Of BaseData)

        Try
            ' One connection serves every slice; its transactions are passed to the mapper for
            ' lookups.
            sqlConn = g_dbConn.CreateDbConnection()
            sqlConn.Open()
            sqlTrans = sqlConn.BeginTransaction()
            ' With no master panel this throws, and the catch returns Nothing.
            totalCount = m_MasterCMM.GetObjectCount(sTable, sErr)

            If totalCount = -1 Then
                cmmRes.Message = sErr
                Return cmmRes
            End If

            ' Indexes are 1-based and inclusive up to the total. With a total of 0 the loop does
            ' not run and the returned result keeps Success False.
            While currentIndex <= totalCount
                ' For a total of 45, slices are 1 to 20, 21 to 40, then 41 to 45, because at index
                ' 41 the total is below 41 + 19 and the size becomes 45 - 41 + 1 = 5.
                Dim sliceSize As Integer = If(totalCount < currentIndex + 19, totalCount - currentIndex + 1, 20)

                Dim cmd As CMMCommand = GetCMMCommandForTable(sTable, currentIndex, currentIndex + sliceSize - 1)
                If cmd Is Nothing Then
                    cmmRes.Message = "No command found for table: " & sTable
                    Return cmmRes
                End If

                ' Each slice replaces cmmRes, so a failed slice is skipped silently unless it is
                ' the last one.
                cmmRes = m_MasterCMM.Post(cmd, sErr)
                If cmmRes.Success AndAlso cmmRes.Data IsNot Nothing Then
                    Dim jsonArr As JArray = Nothing
                    Dim jsonObj As JObject = CType(cmmRes.Data, JObject)
                    ' Badge lists arrive under Badges and profile lists under Profiles; any other
                    ' reply yields no entries.
                    If jsonObj.ContainsKey("Badges") Then
                        jsonArr = CType(jsonObj("Badges"), JArray)
                    ElseIf jsonObj.ContainsKey("Profiles") Then
                        jsonArr = CType(jsonObj("Profiles"), JArray)
                    End If

                    If jsonArr IsNot Nothing AndAlso jsonArr.Count > 0 Then
                        For Each o As JObject In jsonArr
                            Dim lst = mapList(o, sqlConn, sqlTrans)
                            If lst IsNot Nothing Then
                                For Each bd In lst
                                    ' Only these four types are sorted out for removal checks;
                                    ' every row, including group-user rows, still goes into
                                    ' lstData.
                                    If bd IsNot Nothing AndAlso TypeOf bd Is GroupData Then
                                        lstGroups.Add(bd)
                                    ElseIf bd IsNot Nothing AndAlso TypeOf bd Is TimezoneData Then
                                        lstTimeZones.Add(bd)
                                    ElseIf bd IsNot Nothing AndAlso TypeOf bd Is TimezoneIntervalData Then
                                        lstTimeZoneIntervals.Add(bd)
                                    ElseIf bd IsNot Nothing AndAlso TypeOf bd Is GroupReaderData Then
                                        lstGroupsReaders.Add(bd)
                                    End If
                                Next
                                If lst IsNot Nothing AndAlso lst.Count > 0 Then lstData.AddRange(lst)
                            End If
                        Next
                    End If
                End If
                currentIndex += sliceSize
                ' Slices of 20 move currentIndex to 21, 41, ... 1001, so a flush happens after
                ' every 1000 indexes; a short last slice can end off that grid and leave the rest
                ' for the flush after the loop.
                If (currentIndex - 1) Mod 1000 = 0 Then
                    RaiseLoggedEvent($"Processed {currentIndex - 1} / {totalCount}", Logging.LOG_TYPE.VERBOSE)
                    sqlTrans?.Dispose()
                    If lstData.Count > 0 Then
                        RaiseMessageQueueDataChanged(lstData)
                        ' For badge lists every mapped row is kept for the groups_users removal
                        ' check; profile rows are tracked by the typed lists instead.
                        If Not sTable = "profiles" Then
                            lstGroupsUsers.AddRange(lstData)
                        End If
                        lstData.Clear()
                    End If
                    sqlTrans = sqlConn.BeginTransaction()
                End If
            End While

            sqlTrans?.Dispose()

            If lstData.Count > 0 Then
                RaiseMessageQueueDataChanged(lstData)
                If Not sTable = "profiles" Then
                    lstGroupsUsers.AddRange(lstData)
                End If
                lstData.Clear()
            End If

            ' Removal checks run only when the last slice succeeded, and use the same connection.
            If cmmRes.Success Then
                If sTable = "profiles" Then
                    'groups
                    Dim removedGroups = GetDeletedRecords("groups", lstGroups, True, sqlConn)
                    Dim removedTimezones = GetDeletedRecords("timezones", lstTimeZones, True, sqlConn)
                    Dim removedIntervals = GetDeletedRecords("timezone_intervals", lstTimeZoneIntervals, True, sqlConn)
                    Dim removedGroupsReaders = GetDeletedRecords("groups_readers", lstGroupsReaders, True, sqlConn)
                    If removedGroups IsNot Nothing AndAlso removedGroups.Count > 0 Then
                        RaiseGroupsRemoved(removedGroups)
                    End If
                    If removedTimezones IsNot Nothing AndAlso removedTimezones.Count > 0 Then
                        RaiseTimezonesRemoved(removedTimezones)
                    End If
                    If removedIntervals IsNot Nothing AndAlso removedIntervals.Count > 0 Then
                        RaiseTimezoneIntervalsRemoved(removedIntervals)
                    End If
                    If removedGroupsReaders IsNot Nothing AndAlso removedGroupsReaders.Count > 0 Then
                        RaiseGroupsReadersRemoved(removedGroupsReaders)
                    End If
                Else
                    ' Compares against every group-user row mapped during the run, not just the
                    ' last batch.
                    Dim deletedGroupsUsers = GetDeletedRecords("groups_users", lstGroupsUsers, True, sqlConn)
                    If deletedGroupsUsers IsNot Nothing AndAlso deletedGroupsUsers.Count > 0 Then RaiseGroupsUsersRemoved(deletedGroupsUsers)
                End If
            End If

        Catch ex As Exception
            sqlTrans?.Dispose()
            If sqlConn IsNot Nothing Then
                If sqlConn.State = ConnectionState.Open Then sqlConn.Close()
                sqlConn.Dispose()
            End If
            sqlConn = Nothing
            sqlTrans = Nothing
            ' Returning Nothing tells callers an exception occurred; they must check for Nothing
            ' before reading Success.
            cmmRes = Nothing
        Finally
            If sqlConn IsNot Nothing Then sqlConn.Dispose()
        End Try

        Return cmmRes
    End Function

    ''' <summary>
    ''' Turns a REST reply into sErr and an activity result: 200 clears sErr with SUCCESS, 400 is
    ''' INVALID_DATA with the body text, 401 is COMMUNICATION_ERROR, and other codes map to
    ''' GENERAL_ERROR. SendRequest spots the 401 case by comparing the exact message text.
    ''' </summary>
    Private Sub ParseAPIResponse(response As HttpResponseMessage, ByRef sErr As String, Optional ByRef aRet As ACTIVITY_RESULT = ACTIVITY_RESULT.GENERAL_ERROR)
        If response Is Nothing Then
            sErr = "No response"
            Return
        End If

        ' The body is read before the status is checked, so it can be quoted in the 400 and
        ' default messages.
        Dim sResp As String = response.Content.ReadAsStringAsync().GetAwaiter.GetResult()

        ' Only 200 clears sErr; any earlier text is overwritten on every path.
        If (response.StatusCode = HttpStatusCode.OK) Then
            sErr = ""
            aRet = ACTIVITY_RESULT.SUCCESS
        ElseIf response.StatusCode = 0 Then
            aRet = ACTIVITY_RESULT.COMMUNICATION_ERROR
            sErr = "Failed to communicate with server, please validate server IP address and try again."
        ElseIf response.StatusCode = HttpStatusCode.BadRequest Then
            aRet = ACTIVITY_RESULT.INVALID_DATA
            If String.IsNullOrEmpty(sResp) Then sErr = "Failed to authenticate with no response" Else sErr = "Failed to authenticate with response: " & sResp
        ElseIf response.StatusCode = HttpStatusCode.Unauthorized Then
            aRet = ACTIVITY_RESULT.COMMUNICATION_ERROR
            ' SendRequest compares against this exact text to decide on a re-login; changing one
            ' without the other stops the retry.
            sErr = "Wrong or missing authentication parameters, please validate setup form credentials."
        ElseIf response.StatusCode = HttpStatusCode.InternalServerError Then
            aRet = ACTIVITY_RESULT.GENERAL_ERROR
            sErr = "Unexpected internal server error, check application logs"
        Else
            aRet = ACTIVITY_RESULT.GENERAL_ERROR
            sErr = "Authentication failed with status: " & CInt(response.StatusCode) & " and response: " & sResp
        End If

        'OK
        '400 when login is incorrect
        '401 when TOKEN is incorrect
        '404 when data is missing on the server
        '500 in case of internal bug
    End Sub

    ''' <summary>
    ''' Header value for authorized REST calls.
    ''' </summary>
    Private Function GetBearerToken() As String
        Return "Bearer " & m_APIKey
    End Function

    ''' <summary>
    ''' Sends one REST call under /XMPRest and returns the parsed JObject or JArray, or Nothing on
    ''' error, empty body or exception. Authorized calls log in or refresh first as needed; a 401
    ''' reply triggers one refresh-or-login and exactly one retry. Exception text is put in sErr
    ''' only when verbose logging is on.
    ''' </summary>
    Private Function SendRequest(method As HttpMethod, sRoute As String, ByRef sErr As String, Optional bRequiresAuthorization As Boolean = True, Optional sBody As String = Nothing, Optional ByRef aRet As ACTIVITY_RESULT = ACTIVITY_RESULT.SUCCESS) As JToken
        Dim oResponse As HttpResponseMessage = Nothing
        Dim jResult As JToken = Nothing
        Dim sResp As String = ""
        ' Callers pass routes without the prefix, e.g. "/Pers/All" becomes "/XMPRest/Pers/All".
        sRoute = "/XMPRest" & sRoute
        Dim sLogMsg As String = method.ToString & " " & sRoute
        Try
            ' The client is built on first use; GetStatus rebuilds it on demand.
            If m_HttpXMPClient Is Nothing AndAlso Not GetRESTClient(sErr) Then Return Nothing
            Dim bLoginOK As Boolean = Not bRequiresAuthorization
            ' A stored token is reused while its expiration is still in the future. Requests
            ' that need no authorization skip login altogether, which keeps JaldelixRESTLogin
            ' from recursing into itself.
            If m_APIKey IsNot Nothing AndAlso m_expiration IsNot Nothing AndAlso m_expiration > DateTime.UtcNow Then bLoginOK = True

            ' With no stored token a full login runs; with an expired one the refresh token is
            ' tried first and a full login second.
            If bRequiresAuthorization AndAlso String.IsNullOrEmpty(m_APIKey) Then
                bLoginOK = JaldelixRESTLogin(sErr)
            ElseIf bRequiresAuthorization AndAlso m_expiration IsNot Nothing AndAlso m_expiration <= DateTime.UtcNow Then
                ' refresh login or try other login
                If Not String.IsNullOrEmpty(m_refreshToken) Then
                    bLoginOK = JaldelixRESTRefreshLogin(sErr)
                    If Not bLoginOK Then bLoginOK = JaldelixRESTLogin(sErr)
                End If
            End If

            If Not bLoginOK Then
                RaiseLoggedEvent("Failed to authorize to REST API: " & sErr, Logging.LOG_TYPE.ERROR)
                Return Nothing
            End If

            ' The request is sent through m_HttpXMPClient with a relative route; the client is
            ' built above when neither GetStatus nor an earlier request has built it.
            Dim request As HttpRequestMessage = New HttpRequestMessage(method, sRoute)

            ' Login and refresh calls send no bearer header.
            If bRequiresAuthorization Then request.Headers.Add("Authorization", GetBearerToken())
            If Not String.IsNullOrEmpty(sBody) Then request.Content = New StringContent(sBody, System.Text.Encoding.UTF8, "application/json")
            If m_bVerboseAPIData Then
                Dim sSendMsg As String = "Sending Request: " & sLogMsg
                If Not String.IsNullOrEmpty(sBody) Then sSendMsg &= " with content: " & sBody
                RaiseLoggedEvent(sSendMsg, Logging.LOG_TYPE.VERBOSE)
            End If

            'this is request
            oResponse = m_HttpXMPClient.SendAsync(request).GetAwaiter.GetResult()


            ' The status decides sErr, which then gates the retry and the parse below.
            ParseAPIResponse(oResponse, sErr, aRet)
            If m_bVerboseAPIData Then
                sResp = If(oResponse IsNot Nothing, oResponse.Content.ReadAsStringAsync.GetAwaiter.GetResult(), "No response")
                If sErr <> "" Then
                    RaiseLoggedEvent("Failed Response: " & oResponse.StatusCode & " with content: " & vbCrLf & sResp, Logging.LOG_TYPE.VERBOSE)
                Else
                    RaiseLoggedEvent("Successful Response: " & oResponse.StatusCode & " with content: " & vbCrLf & sResp, Logging.LOG_TYPE.VERBOSE)
                End If


            End If

            'if request failed with login expired, refresh token and try again
            If bRequiresAuthorization AndAlso sErr = "Wrong or missing authentication parameters, please validate setup form credentials." Then
                ' Clearing sErr lets the outcome of the refresh, login and retry alone decide
                ' whether the reply is parsed.
                sErr = ""    'tries again and clears errors
                ' Refresh is tried first; a full login runs only if the refresh fails.
                Dim bRet As Boolean = JaldelixRESTRefreshLogin(sErr)
                If Not bRet Then bRet = JaldelixRESTLogin(sErr)
                If bRet Then
                    If m_bVerboseAPIData Then
                        Dim sRetryMsg As String = "Sending Request: " & sLogMsg
                        If Not String.IsNullOrEmpty(sBody) Then sRetryMsg &= " with content: " & sBody
                        RaiseLoggedEvent(sRetryMsg, Logging.LOG_TYPE.VERBOSE)
                    End If
                    ' A new request message is built because an HttpRequestMessage cannot be sent
                    ' twice.
                    Dim retryRequest As HttpRequestMessage = New HttpRequestMessage(method, sRoute)

                    If bRequiresAuthorization Then retryRequest.Headers.Add("Authorization", GetBearerToken())
                    If Not String.IsNullOrEmpty(sBody) Then retryRequest.Content = New StringContent(sBody, System.Text.Encoding.UTF8, "application/json")
                    Dim retryResponse As HttpResponseMessage = m_HttpXMPClient.SendAsync(retryRequest).GetAwaiter.GetResult()
                    If retryResponse IsNot Nothing AndAlso retryResponse.StatusCode = HttpStatusCode.OK Then
                        oResponse = retryResponse
                    Else
                        ParseAPIResponse(retryResponse, sErr, aRet)
                        oResponse = retryResponse
                    End If
                    If m_bVerboseAPIData Then
                        sResp = If(oResponse IsNot Nothing, oResponse.Content.ReadAsStringAsync.GetAwaiter.GetResult(), "No response")
                        If sErr <> "" Then
                            RaiseLoggedEvent("Failed Response: " & oResponse.StatusCode & " with content: " & vbCrLf & sResp, Logging.LOG_TYPE.VERBOSE)
                        Else
                            RaiseLoggedEvent("Successful Response: " & oResponse.StatusCode & " with content: " & vbCrLf & sResp, Logging.LOG_TYPE.VERBOSE)
                        End If
                    End If
                End If
            End If
            ' A reply is parsed only when no error text remains, so a non-200 reply never returns
            ' data.
            If oResponse IsNot Nothing AndAlso sErr = "" Then
                sResp = oResponse.Content.ReadAsStringAsync().GetAwaiter.GetResult()
                ' A 200 reply with an empty body returns Nothing, which callers treat like a
                ' failure.
                If String.IsNullOrEmpty(sResp) Then Return Nothing
                jResult = JToken.Parse(sResp)
            Else
                jResult = Nothing
            End If
        Catch ex As Exception
            jResult = Nothing
            ' Without verbose logging, sErr keeps whatever text it already held.
            If m_bVerboseAPIData Then sErr = "Exception in Send Request: " & sRoute & vbCrLf & GetExceptionText(ex)
        End Try
        Return jResult

    End Function

#End Region

#Region "Map functions"


    ''' <summary>
    ''' Maps a person record into UserData through the ByRef ud and returns False when mapping
    ''' fails. The external id is the prefix plus Badge6, the same key MapBadgeData,
    ''' MapFingerprintData and MapUserLastZoneData use to find this user.
    ''' </summary>
    Private Function MapUserData(cardholder As JObject, htReasons As Hashtable, ByRef ud As UserData, ByRef sErr As String) As Boolean
        Dim result As Boolean = True
        Dim sFirstName, sLastName As String

        If cardholder Is Nothing Then
            ud = Nothing
            sErr = "Failed to map user: Cardholder is null"
            Return False
        End If

        sFirstName = NullToString(cardholder("PreName"), "")
        sLastName = NullToString(cardholder("SurName"), "")
        ' With both names empty, ShortName is split on whitespace, taking the last word as first
        ' name and the first word as last name: "Lastname Firstname" gives first "Firstname", last
        ' "Lastname".
        If sFirstName = "" AndAlso sLastName = "" Then
            Dim sShortName = NullToString(cardholder("ShortName"), "")
            If sShortName <> "" Then
                Dim sNames = sShortName.Split()
                If sNames.Count > 0 Then
                    sFirstName = sNames.Last()
                    sLastName = sNames.First()
                End If
            End If
        End If
        Try
            ' external_data_2 joins the PIN, with leading zeros removed, and Emergency: PINCode
            ' "0042" and Emergency "7" give "427". MapBadgeData copies this value to each badge as
            ' its pin.
            ud = New UserData With {
                    .external_id = GetExternalIDPrefix() & NullToString(cardholder("Badge6"), ""),
                    .employee_no = NullToString(cardholder("PersNo"), ""),
                    .first_name = sFirstName,
                    .last_name = sLastName,
                    .external_data_2 = NullToString(cardholder("PINCode"), "").TrimStart("0"c) & NullToString(cardholder("Emergency"), "")
           }
            ' The flag is translated through the obsolete-reason table when listed, e.g. "3"
            ' becomes "Lost"; an unlisted non-blank flag is stored as is. MapBadgeData copies the
            ' result to the badge's invalid field.
            Dim sObsolete As String = NullToString(cardholder("ObsoleteFlag"), "")
            If htReasons.ContainsKey(sObsolete) Then
                ud.external_data = CStr(htReasons(sObsolete))
            ElseIf Not String.IsNullOrWhiteSpace(sObsolete) Then
                ud.external_data = sObsolete
            End If

            If cardholder("ValidFrom") IsNot Nothing AndAlso cardholder("ValidFrom").Type <> JTokenType.Null Then
                ' Validity dates are converted to UTC; null or missing values leave the dates
                ' unset.
                ud.start_date = NullableToDate(cardholder("ValidFrom"))?.ToUniversalTime()
            End If

            If cardholder("ValidUntil") IsNot Nothing AndAlso cardholder("ValidUntil").Type <> JTokenType.Null Then
                ud.end_date = NullableToDate(cardholder("ValidUntil"))?.ToUniversalTime()
            End If

        Catch ex As Exception
            ud = Nothing
            result = False
            sErr = "Exception In MapUserData: " & GetExceptionText(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Maps a badge record, linking it to the user whose external id is the prefix plus Badge6.
    ''' That user's PIN and obsolete text are copied onto the badge, so users must be synced before
    ''' badges.
    ''' </summary>
    Private Function MapBadgeData(objBadge As JObject, conn As Common.DbConnection, trans As Common.DbTransaction) As BaseData
        If objBadge Is Nothing Then Return Nothing

        ' RecordID becomes the external id, Badge14 the badge number and Badge6 the key back to
        ' the user.
        Dim vBadge As New BadgeData With {
                    .external_id = objBadge("RecordID").ToString,
                    .badge_no = CStr(objBadge("Badge14")),
                    .external_data = CStr(objBadge("Badge6"))
        }

        If objBadge("ValidFrom") IsNot Nothing AndAlso objBadge("ValidFrom").Type <> JTokenType.Null Then
            vBadge.activation_date = NullableToDate(objBadge("ValidFrom"))?.ToUniversalTime()
        End If

        If objBadge("ValidUntil") IsNot Nothing AndAlso objBadge("ValidUntil").Type <> JTokenType.Null Then
            vBadge.expiration_date = NullableToDate(objBadge("ValidUntil"))?.ToUniversalTime()
        End If

        ' All lookups run inside the page's transaction from UpdateGenericTable.
        vBadge.user_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & vBadge.external_data, "users", "external_id", 1, , conn, trans, False)

        ' Reads the values MapUserData stored: external_data_2 holds the PIN and external_data the
        ' obsolete text.
        vBadge.pin = g_dbConn.GetFieldFromID(vBadge.user_id, "users", "external_data_2", "", conn, trans)
        vBadge.invalid = g_dbConn.GetFieldFromID(vBadge.user_id, "users", "external_data", "", conn, trans)
        Return vBadge
    End Function

    ''' <summary>
    ''' Maps one picture reply into PictureData; a missing or null Data.Image returns Nothing and
    ''' the picture is skipped.
    ''' </summary>
    Private Function MapPictureFromFile(objPicture As JObject) As BaseData

        Dim vPicture As New PictureData
        Dim column As JToken = objPicture("Data")("Image")
        If column Is Nothing OrElse column.Type = JTokenType.Null Then
            Return Nothing
        End If

        Dim sName As String = NullToString(objPicture("Name"), "")
        ' expect om in file names
        ' expect .jpg in file names
        sName = sName.Replace(".jpg", "").Replace("om", "")
        ' The name has every ".jpg" and every "om" removed, so "om1234.jpg" becomes external id
        ' "1234".
        vPicture.external_id = sName
        ' The image text must be base64; any other text throws, which ends the picture run in
        ' UpdatePictures.
        vPicture.picture = Convert.FromBase64String(NullToString(column, ""))
        Return vPicture
    End Function

    ''' <summary>
    ''' Produces one fingerprint row per template. A person without templates returns Nothing, which
    ''' UpdateGenericTable treats as no rows.
    ''' </summary>
    Private Function MapFingerprintData(objBadge As JObject, conn As Common.DbConnection, trans As Common.DbTransaction) As List(Of BaseData)
        Dim lstPrints As New List(Of BaseData)
        Dim arrTemplates As JArray
        arrTemplates = CType(objBadge("Templates"), JArray)
        If arrTemplates Is Nothing OrElse Not arrTemplates.HasValues Then Return Nothing
        Dim badge_no = CStr(objBadge("Badge6"))

        For Each prints As JObject In arrTemplates
            Dim vPrints As New FingerprintData()
            ' External id is Badge6, an underscore and the template number, e.g. "1234_2".
            vPrints.external_id = badge_no & "_" & NullToString(prints("TemplateNumber"))
            vPrints.template = Convert.FromBase64String(NullToString(prints("TemplateData")))
            ' The owner is found by the same prefixed Badge6 key that MapUserData gives users.
            vPrints.user_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & badge_no, "users", "external_id", 1, False, conn, trans, False)
            lstPrints.Add(vPrints)
        Next
        Return lstPrints
    End Function

    ''' <summary>
    ''' Maps an alarm text into a validation message whose id and external id are both the EventID
    ''' (-1 when missing).
    ''' </summary>
    Private Function MapValidationMessageData(objMessage As JObject) As BaseData
        Dim vErrorCode As New ValidationMessageData()
        Dim code As Integer = NullToInteger(objMessage("EventID"), -1)

        vErrorCode.external_id = code
        vErrorCode.message_id = code
        ' Leading tildes, colons and whitespace are stripped: "~: Access denied" becomes "Access
        ' denied".
        vErrorCode.message = Regex.Replace(NullToString(objMessage("Message"), ""), "^[~:\s]+", "")
        ' Stores the LiveValidationStatus as an integer, e.g. code 2 maps to HIGH_SECURITY and is
        ' stored as 6; codes not in SecurityReasons store 0.
        vErrorCode.external_data = If(SecurityReasons.ContainsKey(code), CInt(SecurityReasons(code)), 0)
        Return vErrorCode
    End Function

    ''' <summary>
    ''' Maps a logbook entry into the user's last zone; entry time doubles as last-seen time.
    ''' </summary>
    Private Function MapUserLastZoneData(logEntry As JObject, conn As Common.DbConnection, trans As Common.DbTransaction) As BaseData
        Dim ulLast As New UserLastZoneData()

        ulLast.external_id = GetExternalIDPrefix() & NullToString(logEntry("Badge6"), "")
        ulLast.current_zone_timestamp = NullToDate(logEntry("EntryDateTime"))
        ulLast.last_seen_timestamp = ulLast.current_zone_timestamp
        ' The zone is matched by RoomName against zones.name, inside the page's transaction.
        ulLast.current_zone_id = g_dbConn.GetIDFromField(NullToString(logEntry("RoomName"), ""), "zones", "name", 1, False, conn, trans, False)
        Return ulLast
    End Function

    ''' <summary>
    ''' Build a list of Timezone, timezone intervals, group/readers connectors from a Jaldelix profile record
    ''' </summary>
    ''' <param name="objProf">Jaldelix profile record</param>
    ''' <returns>List of generated Timezone, timezone intervals, group/readers objects</returns>
    Private Function MapTimezoneData(objProf As JObject) As List(Of BaseData)
        ' Builds one timezone and one interval per profile line, both named "{profile}_{line}",
        ' with the interval as a dependency of its timezone. Any exception is logged and the
        ' method returns Nothing.
        Dim lstReturn As New List(Of BaseData)
        Dim lstTimeZones As New List(Of TimezoneData)
        Dim lstTimeZoneIntervals As New List(Of TimezoneIntervalData)
        Try
            Dim profileName As String = CStr(objProf("Name"))
            Dim timezoneArr As JArray = CType(objProf("Lines"), JArray)
            If timezoneArr IsNot Nothing AndAlso timezoneArr.HasValues Then
                For tzNum As Integer = 0 To timezoneArr.Count - 1
                    Dim tz As JObject = CType(timezoneArr(tzNum), JObject)
                    ' Weekdays holds one character per day starting with Monday, "*" meaning
                    ' active: "*****--" enables Monday to Friday. A string shorter than seven
                    ' characters throws when the days are read below.
                    Dim dayFromString As String = CStr(tz("Weekdays"))
                    Dim bDays = New List(Of Boolean)()
                    For Each ch In dayFromString
                        If CStr(ch) = "*" Then
                            bDays.Add(True)
                        Else
                            bDays.Add(False)
                        End If
                    Next

                    Dim timezone As TimezoneData = New TimezoneData With {
                        .name = $"{profileName}_{tzNum + 1}"
                    }

                    ' This "{profile}_{n}" id, with n starting at 1, is what MapGroupsReaders
                    ' matches to attach flags and reader links.
                    timezone.external_id = $"{profileName}_{tzNum + 1}"
                    lstTimeZones.Add(timezone)

                    ' From and To are converted with CDate, so they must be text CDate
                    ' understands.
                    Dim tzInterval As TimezoneIntervalData = New TimezoneIntervalData() With {
                            .external_id = $"{profileName}_{tzNum + 1}",
                            .start_time = CDate(tz("From")),
                            .end_time = CDate(tz("To")),
                            .monday = bDays(0),
                            .tuesday = bDays(1),
                            .wednesday = bDays(2),
                            .thursday = bDays(3),
                            .friday = bDays(4),
                            .saturday = bDays(5),
                            .sunday = bDays(6)
                        }
                    lstTimeZoneIntervals.Add(tzInterval)
                    ' The timezone depends on its interval, which supplies its timezone_id.
                    timezone.lstDependencies.Add(New BaseDataDependency("timezone_id", tzInterval, ""))
                Next
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Exception in map timezone: " & GetExceptionText(ex), Logging.LOG_TYPE.ERROR)
            lstTimeZones = Nothing
            lstTimeZoneIntervals = Nothing
            lstReturn = Nothing
        End Try
        If lstTimeZones IsNot Nothing Then lstReturn.AddRange(lstTimeZones)
        If lstTimeZoneIntervals IsNot Nothing AndAlso lstTimeZoneIntervals.Count > 0 Then lstReturn.AddRange(lstTimeZoneIntervals)

        Return lstReturn
    End Function

    ''' <summary>
    ''' Build list of groups readers connectors using the jaldelix profile record and current timezones list.
    ''' </summary>
    ''' <param name="objProfile">Jaldelix profile record</param>
    ''' <param name="lstTz">List of created timezones from</param>
    ''' <returns></returns>
    Private Function MapGroupsReaders(objProfile As JObject, lstTz As List(Of BaseData), conn As Common.DbConnection, trans As Common.DbTransaction) As List(Of BaseData)
        ' For each profile line, attaches flags to that line's timezone and creates reader links
        ' for each reader marked "*". Reader position n maps to the master panel's entry and exit
        ' readers for door n+1.
        Dim lstReturn As New List(Of BaseData)

        Dim profileName As String = NullToString(objProfile("Name"), "")
        Dim lstLines As JArray = CType(objProfile("Lines"), JArray)

        If lstLines Is Nothing OrElse Not lstLines.HasValues Then Return lstReturn

        For lineNumber As Integer = 0 To lstLines.Count - 1

            ' Readers and Flags are position strings where "*" marks a selected slot.
            Dim lineReaders As String = NullToString(lstLines(lineNumber)("Readers"), "")
            Dim lineFlags As String = NullToString(lstLines(lineNumber)("Flags"), "")
            Dim flagString = ""
            Dim matchedTimezone As TimezoneData = lstTz.OfType(Of TimezoneData).Where(Function(matchTz) matchTz.external_id = $"{profileName}_{lineNumber + 1}").FirstOrDefault()

            ' Flag positions marked "*" are joined with colons: "*-*" gives "0:2". No marks give
            ' an empty string.
            For flagSlot As Integer = 0 To lineFlags.Length - 1
                If lineFlags(flagSlot) = "*" Then
                    flagString &= flagSlot & ":"
                End If
            Next
            flagString = flagString.TrimEnd(":"c)

            ' Relies on MapTimezoneData having made a timezone with the same "{profile}_{line}"
            ' id; without one this line throws.
            matchedTimezone.external_data = flagString

            For readerNumber As Integer = 0 To lineReaders.Length - 1

                If lineReaders(readerNumber) = "*" Then
                    Dim grp_rd As New GroupReaderData()
                    grp_rd.external_id = $"{profileName}_{lineNumber + 1}_{readerNumber + 1}_0"
                    ' Reader ids are found by the prefix plus the master panel's name and the same
                    ' _n_0 and _n_1 suffixes CreateReadersAndDoors uses, so those readers must
                    ' exist first.
                    grp_rd.reader_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & m_MasterCMM.Name & "_" & readerNumber + 1 & "_0", "readers", "external_id", 1, False, conn, trans, False)
                    matchedTimezone.lstDependencies.Add(New BaseDataDependency("timezone_id", grp_rd, ""))
                    lstReturn.Add(grp_rd)
                    Dim grp_rd2 As New GroupReaderData()
                    grp_rd2.external_id = $"{profileName}_{lineNumber + 1}_{readerNumber + 1}_1"
                    grp_rd2.reader_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & m_MasterCMM.Name & "_" & readerNumber + 1 & "_1", "readers", "external_id", 1, False, conn, trans, False)
                    matchedTimezone.lstDependencies.Add(New BaseDataDependency("timezone_id", grp_rd2, ""))
                    lstReturn.Add(grp_rd2)
                End If
            Next
        Next

        Return lstReturn
    End Function

    ''' <summary>
    ''' Turns one panel badge into group-user rows, one per permanent profile and one per temporary
    ''' profile. Returns Nothing when the badge has no profiles of either kind or no Badge value.
    ''' </summary>
    Private Function MapBadges(objBadge As JObject, conn As Common.DbConnection, trans As Common.DbTransaction) As List(Of BaseData)
        Dim lstBd As New List(Of BaseData)

        If objBadge Is Nothing Then Return Nothing

        ' A badge is mapped when either profile list has entries.
        If objBadge("Profiles") Is Nothing OrElse Not objBadge("Profiles").HasValues Then
            If objBadge("TempProfiles") Is Nothing OrElse Not objBadge("TempProfiles").HasValues Then Return Nothing
        End If

        ' A blank badge number cannot be matched to a user, so the badge is dropped.
        If String.IsNullOrEmpty(NullToString(objBadge("Badge"), "")) Then Return Nothing

        If objBadge("Profiles") IsNot Nothing AndAlso objBadge("Profiles").Count > 0 Then
            For Each prof As JObject In objBadge("Profiles")
                Dim groupUser As New GroupUserData()
                ' The group is found by profile name, matching the name MapGroup uses as both name
                ' and external id.
                groupUser.group_id = g_dbConn.GetIDFromField(NullToString(prof("Name"), ""), "groups", "name", 1, False, conn, trans, False)
                ' Trailing spaces are trimmed from the panel's badge before it is matched with
                ' badge_no; SendActivityToPanel pads outgoing badges to 14 characters.
                Dim sSQL As String = "SELECT users.external_id, users.id from users inner join badges " &
                                        "on badges.user_id = users.id where badge_no = '" &
                                        NullToString(objBadge("Badge"), "").TrimEnd().Replace("'", "''") & "'"
                Dim usersArr As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans)
                If usersArr IsNot Nothing AndAlso usersArr.Count > 0 Then
                    groupUser.user_id = CInt(usersArr(0)("id"))
                    ' External id joins profile and user, e.g. profile "Staff" and user external
                    ' id "X1" give "Staff_X1". Rows whose badge has no matching user get no id and
                    ' are skipped below.
                    groupUser.external_id = NullToString(prof("Name"), "") & "_" & NullToString(usersArr(0)("external_id"), "")
                End If

                If Not String.IsNullOrEmpty(groupUser.external_id) Then
                    lstBd.Add(groupUser)
                End If
            Next
        End If

        If objBadge("TempProfiles") IsNot Nothing AndAlso objBadge("TempProfiles").Count > 0 Then
            ' Temporary profiles are added even when no user matched, and get no external id.
            For Each prof As JObject In objBadge("TempProfiles")
                Dim groupUser As New GroupUserData()
                groupUser.group_id = g_dbConn.GetIDFromField(NullToString(prof("Name"), ""), "groups", "name", 1, False, conn, trans, False)
                Dim sSQL As String = "SELECT id from users inner join badges on badges.user_id = users.id where badge_no = '" &
                                        NullToString(objBadge("Badge"), "").TrimEnd().Replace("'", "''") & "'"
                Dim usersArr As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans)
                If usersArr IsNot Nothing AndAlso usersArr.Count > 0 Then
                    groupUser.user_id = CInt(usersArr(0)("id"))
                End If

                ' Validity dates are copied only when the profile is flagged Temporary, and are
                ' converted to UTC.
                If NullToBoolean(prof("Temporary"), False) Then
                    If prof("ValidFrom") IsNot Nothing AndAlso prof("ValidFrom").Type <> JTokenType.Null Then
                        groupUser.activation_date = NullableToDate(prof("ValidFrom"))?.ToUniversalTime()
                    End If

                    If prof("ValidUntil") IsNot Nothing AndAlso prof("ValidUntil").Type <> JTokenType.Null Then
                        groupUser.expiration_date = NullableToDate(prof("ValidUntil"))?.ToUniversalTime()
                    End If
                End If

                lstBd.Add(groupUser)
            Next
        End If

        Return lstBd
    End Function

    ''' <summary>
    ''' Expands one profile into its group, timezones with intervals, and group-reader links, in
    ''' that order. Timezones must be mapped first because MapGroupsReaders attaches its links to
    ''' them.
    ''' </summary>
    Private Function MapAccessProfiles(objProfile As JObject, conn As Common.DbConnection, trans As Common.DbTransaction) As List(Of BaseData)
        Dim lstbd As List(Of BaseData) = New List(Of BaseData)
        Dim actualGroup As GroupData = MapGroup(objProfile)
        If actualGroup IsNot Nothing Then lstbd.Add(actualGroup)
        Dim lst_timezones As List(Of BaseData) = MapTimezoneData(objProfile)
        If lst_timezones IsNot Nothing AndAlso lst_timezones.Count > 0 Then lstbd.AddRange(lst_timezones)
        Dim lstGrpRds = MapGroupsReaders(objProfile, lst_timezones, conn, trans)
        If lstGrpRds IsNot Nothing AndAlso lstGrpRds.Count > 0 Then
            For Each grp_rd As GroupReaderData In lstGrpRds
                ' The group depends on each of its reader links, supplying their group_id.
                actualGroup.lstDependencies.Add(New BaseDataDependency("group_id", grp_rd, ""))
            Next
            lstbd.AddRange(lstGrpRds)
        End If
        Return lstbd
    End Function
    ''' <summary>
    ''' The profile name serves as both name and external id; MapBadges looks groups up by this
    ''' name.
    ''' </summary>
    Private Function MapGroup(objProf As JObject) As BaseData
        Dim gp As New GroupData
        gp.name = NullToString(objProf("Name"), "")
        gp.external_id = gp.name

        Return gp
    End Function
#End Region
End Class
