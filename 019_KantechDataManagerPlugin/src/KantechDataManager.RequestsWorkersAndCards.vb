' Talks to a SmartLink web service over HTTP or HTTPS to fetch card pictures, delete and post
' cards, and poll access events, then maps the XML replies into data objects. Each request builds
' its URL from m_sURL, the HTTPS flag and the session key, and goes through
' GetResponseFromRequestSimple. The status code it writes back is judged by StatusIsValid and
' turned into text by GetSmartLinkErrorMessage. Picture downloads run on a BackgroundWorker: the
' DoWork handler hands batches to ReportProgress and the remainder to e.Result, and the progress
' and completion handlers add both to the full or partial list under a lock. eventThread polls
' events in a loop until m_bExitThread is set, raising one last-zone update per downloaded batch.
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Threading
Imports System.Xml
Imports Advantage.Data.Provider
Imports DataManagerBase
Imports EntraPassUtility
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports WebRequest = System.Net.WebRequest
Imports WebResponse = System.Net.WebResponse

Partial Public Class KantechDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Returns Nothing when the element is missing or has no direct LastAccessDoorId child.
    ''' Otherwise it returns a UserLastZoneData whose timestamps are always set, but whose
    ''' current_zone_id is set only when a door row matches.
    ''' </summary>
    Private Function KantechMapUserLastZone(xEl As XElement, conn As Common.DbConnection) As UserLastZoneData
        Dim sErr As String = ""
        Dim pUserLastZone As UserLastZoneData = Nothing
        If xEl IsNot Nothing AndAlso (xEl.Elements("LastAccessDoorId").Any) Then
            pUserLastZone = New UserLastZoneData
            ' The presence check looks at direct children, but the value is read from the first
            ' descendant of that name, so this relies on the id sitting directly under xEl.
            Dim iLastDoorID As Integer = xEl.Descendants("LastAccessDoorId").Value
            ' The reported door id is matched against the external ids of both the exit and the
            ' entry reader. Only the first matching row is used, so if two doors share that
            ' external id the result depends on row order.
            Dim door = g_dbConn.GetDataTableBySQL("SELECT d.id, d.zone_1_id, d.zone_2_id, d.external_entry_reader_id, d.external_exit_reader_id, rExit.external_id as exit_external, rEntry.external_id as entry_external" _
            + " FROM doors d LEFT JOIN readers rExit ON d.external_exit_reader_id = rExit.id" _
            + " LEFT JOIN readers rEntry ON d.external_entry_reader_id = rEntry.id" _
            + " WHERE (rExit.external_id = " & iLastDoorID & " OR rEntry.external_id = " & iLastDoorID & ")", conn, Nothing, sErr)
            If door IsNot Nothing AndAlso door.Rows.Count > 0 Then
                ' A missing exit reader gives a NULL exit_external, which becomes -1 and so never
                ' equals a real door id. For example, with LastAccessDoorId 7 and a row whose
                ' exit_external is 7, the user is placed in zone_1_id. If only entry_external is
                ' 7, exit_external reads as -1 and the user goes to zone_2_id.
                Dim iExit As Integer = NullToInteger(door.Rows(0)("exit_external"), -1)
                If iExit = iLastDoorID Then
                    pUserLastZone.current_zone_id = door.Rows(0)("zone_1_id")
                Else
                    pUserLastZone.current_zone_id = door.Rows(0)("zone_2_id")
                End If
            End If

            ' TryParse leaves MinValue on failure. ToUniversalTime then treats the
            ' unspecified-kind value as local time, and both timestamps get the same converted
            ' instant.
            Dim dtZoneEnter As DateTime = DateTime.MinValue
            Date.TryParse(xEl.Descendants("LastAccessDateTime").Value, dtZoneEnter)
            pUserLastZone.current_zone_timestamp = dtZoneEnter.ToUniversalTime
            pUserLastZone.last_seen_timestamp = dtZoneEnter.ToUniversalTime
        End If

        Return pUserLastZone
    End Function
    ''' <summary>
    ''' sArgs fills the {n} placeholders in sExtension. For example,
    ''' "/SmartService/Cards/{0}?sdKey={1}" with {"42", key} appends "/SmartService/Cards/42?sdKey="
    ''' plus the key. The scheme is prefixed only when m_sURL does not already contain the scheme
    ''' chosen by m_bUseHTTPS.
    ''' </summary>
    Private Function BuildURL(sExtension As String, sArgs As String()) As String
        Dim sProtocol As String = "http://"
        If m_bUseHTTPS Then sProtocol = "https://"
        Return (IIf(m_sURL.Contains(sProtocol), m_sURL, sProtocol & m_sURL) & String.Format(sExtension, sArgs))
    End Function

    ''' <summary>
    ''' Blocks the calling thread until DownloadPageAsync finishes, then parses the body. iErrorCode
    ''' is written only when a reply parses (via CheckErrorMessage) or when the server cannot be
    ''' reached, so callers preset it (for example -1) to know what they will read otherwise.
    ''' </summary>
    Private Function GetResponseFromRequestSimple(sUri As String, ByRef sErr As String, ByRef iErrorCode As Integer, Optional sMethodType As String = "GET", Optional xmlPostData As XDocument = Nothing) As XElement
        Dim xResponse As XElement = Nothing
        Try
            Dim task As Task(Of String) = DownloadPageAsync(sUri, sMethodType, xmlPostData)
            Dim sRet As String = task.GetAwaiter().GetResult()

            If Not String.IsNullOrEmpty(sRet) Then
                Try
                    xResponse = XElement.Parse(sRet)
                    iErrorCode = CheckErrorMessage(xResponse, sErr)

                Catch ex As Exception
                    ' On a parse failure the raw server text goes into sErr to aid diagnosis, and
                    ' iErrorCode is left as the caller set it.
                    sErr = "Failed to Parse XML Document: " & ex.Message & vbCrLf & "Response From Server: " & sRet
                    Return Nothing
                End Try

            Else
                sErr = "No Response Returned"
                Return Nothing
            End If

        Catch ex3 As Exception
            ' A connection refusal is recognised only by this exact inner-exception message. Any
            ' other failure leaves iErrorCode untouched and just fills sErr.
            If ex3.InnerException IsNot Nothing AndAlso ex3.InnerException.Message = "Unable to connect to the remote server" Then
                sErr = "Failed to communicate with Smartlink Service"
                iErrorCode = StatusCodes.SMARTLINK_NO_SERVER_CONNECTION
            Else
                sErr = "Faild to " & sMethodType & ": " & ex3.Message
            End If
        End Try

        ' Only replies that parsed are logged. Failed requests surface through sErr instead.
        If m_bEnableVerboseLogging AndAlso xResponse IsNot Nothing Then RaiseLoggedEvent("Response: " & xResponse.ToString, LOG_TYPE.VERBOSE)

        Return xResponse
    End Function
    ' Send a request using the specified method
    Private Function SendRequest(method As HttpMethod, sUri As String, Optional ByRef sErr As String = "") As XElement
        ' Returns Nothing on any failure, with the messages of up to three nested inner exceptions
        ' written into sErr, one per line.
        Dim xml As XElement = Nothing
        Try
            Using client = New HttpClient()
                ' A fixed 10-second limit. A timeout surfaces as an exception from .Result and
                ' ends in the general catch.
                client.Timeout = TimeSpan.FromSeconds(10)
                Using request = New HttpRequestMessage()
                    request.RequestUri = New Uri(sUri)
                    request.Method = method
                    ' POST and PUT carry an empty UTF-8 body labelled application/xml. Other
                    ' methods send no content.
                    If method = HttpMethod.Post OrElse method = HttpMethod.Put Then
                        request.Content = New StringContent("", System.Text.Encoding.UTF8, "application/xml")
                    End If
                    Using response = client.SendAsync(request).Result
                        ' A non-2xx status throws here, so an error body from the server is never
                        ' parsed or returned.
                        response.EnsureSuccessStatusCode()
                        xml = XElement.Parse(response.Content.ReadAsStringAsync().Result)
                    End Using
                End Using
            End Using

        Catch ex As System.UriFormatException
            sErr = ex.Message
            If ex.InnerException IsNot Nothing Then
                sErr &= vbCrLf & "Inner Exception: " & ex.InnerException.Message
                If ex.InnerException.InnerException IsNot Nothing Then
                    sErr &= vbCrLf & "Inner Inner Exception: " & ex.InnerException.InnerException.Message
                End If
            End If
        Catch ex As Exception
            sErr = ex.Message
            If ex.InnerException IsNot Nothing Then
                sErr &= vbCrLf & "Inner Exception: " & ex.InnerException.Message
                If ex.InnerException.InnerException IsNot Nothing Then
                    sErr &= vbCrLf & "Inner Inner Exception: " & ex.InnerException.InnerException.Message
                    If ex.InnerException.InnerException.InnerException IsNot Nothing Then
                        sErr &= vbCrLf & "Inner Inner Inner Exception: " & ex.InnerException.InnerException.InnerException.Message
                    End If
                End If
            End If
        End Try
        Return xml
    End Function
    ''' <summary>
    ''' Expects e.Argument to be a BackgroundWorkerToolBox that carries the worker, the ids to fetch
    ''' and the sync type. Each id is fetched as one request, in list order.
    ''' </summary>
    Private Sub bw_DoWorkPicturesNew(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim vArg = e.Argument
        Dim bwToolBoxObject As BackgroundWorkerToolBox = If(vArg Is Nothing, Nothing, CType(vArg, BackgroundWorkerToolBox))
        Dim bw As BackgroundWorker = bwToolBoxObject.bw
        Dim lstIds As List(Of Integer) = bwToolBoxObject.lstIds
        Dim SyncType As SyncTypes = bwToolBoxObject.SyncType
        Dim lPictures As New List(Of BaseData)
        Dim sURI As String = "/SmartService/CardPictures/{0}?sdKey={1}"
        Dim iStatus As Integer
        Dim sErr As String = ""
        Dim m_asArguement(1) As String
        ' Returning here leaves e.Result as Nothing, and bw_RunWorkerCompletedNew checks for that.
        If m_sSessionKey = "" Then
            sErr = "Empty Session Key"
            Return
        End If
        Dim dt As New DataTable()
        dt.Columns.Add("ImageBuffer")
        dt.Columns.Add("PictureType")
        dt.Columns.Add("ImageLength")
        dt.Columns.Add("PictureVersion")
        dt.Columns.Add("ExternalUserID")

        Dim iCount As Integer = 0
        For Each iID As Integer In lstIds
            m_asArguement(0) = iID
            m_asArguement(1) = m_sSessionKey
            Dim sProtocol As String = "http://"
            If m_bUseHTTPS Then sProtocol = "https://"
            ' Reset before each request because GetResponseFromRequestSimple may not overwrite it,
            ' and a code left over from the previous id would otherwise be reused.
            iStatus = -1
            Dim sSmartURL As String = (IIf(m_sURL.Contains(sProtocol), m_sURL, sProtocol & m_sURL) & String.Format(sURI, m_asArguement))
            Dim xmlPic As XElement = GetResponseFromRequestSimple(sSmartURL, sErr, iStatus)
            ' Any positive status is treated as a failure. The id is logged and skipped, and the
            ' loop moves on to the next one.
            If Not StatusIsValid(iStatus) Then
                RaiseLoggedEvent("Failed to get picture id " & iID & ". " & GetSmartLinkErrorMessage(iStatus), LOG_TYPE.ERROR)
            Else
                Try
                    Dim bdPic As PictureData = KantechMapPicture(xmlPic, iID)


                    If bdPic IsNot Nothing Then lPictures.Add(bdPic)
                    ' Counts successful mappings, including ones that produced Nothing. For
                    ' example, with m_iIncrementPicture = 50 and 120 good ids, batches are
                    ' reported after the 50th and 100th, and the last 20 go out through e.Result.
                    iCount += 1

                    If iCount Mod m_iIncrementPicture = 0 Then
                        ' The batch is copied because lPictures is cleared right after
                        ' ReportProgress. The progress handler runs later, on another thread, so
                        ' without the copy it could see an empty list.
                        Dim lPictureArr As New List(Of BaseData)
                        For Each bdPicture In lPictures
                            lPictureArr.Add(bdPicture)
                        Next
                        ' skip empty lists
                        If lPictureArr.Count > 0 Then
                            Dim bwUserState As New BackgroundWorkerUserState
                            bwUserState.lPictures = lPictureArr
                            bwUserState.SyncType = SyncType
                            bw.ReportProgress(0, bwUserState)
                        End If
                        lPictures.Clear()
                    End If
                Catch ex As Exception
                    sErr = "Failed to Parse XML Picture Document: " & ex.Message
                    ' A mapping exception stops the whole job, and pictures still held in
                    ' lPictures are not returned, because e.Result stays Nothing.
                    Return
                End Try

            End If
        Next

        ' Carries whatever is left after the last full batch. It may be empty, and the completion
        ' handler accepts an empty list.
        Dim bwReturnObjectState As New BackgroundWorkerUserState
        bwReturnObjectState.lPictures = lPictures
        bwReturnObjectState.SyncType = SyncType
        e.Result = bwReturnObjectState
    End Sub
    ''' <summary>
    ''' Progress and completion handlers must stay in step, since both feed the same lists and
    ''' totals. FullSync goes to the full list and every other sync type to the partial list.
    ''' </summary>
    Private Sub bw_ProgressChangedNew(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs)
        ' Receives the copied batches from bw_DoWorkPicturesNew. The lock serialises updates with
        ' the completion handler and with other code that uses the same list.
        Dim bwUserState As BackgroundWorkerUserState = CType(e.UserState, BackgroundWorkerUserState)
        Dim lPictures As List(Of BaseData) = bwUserState.lPictures
        Dim SyncType As SyncTypes = bwUserState.SyncType

        If lPictures Is Nothing Then Return
        If SyncType = SyncTypes.FullSync Then
            SyncLock m_olbdFull
                If lPictures.Count > 0 Then
                    ' The running total is raised by exactly the number of items appended, so the
                    ' counter and the list length grow together.
                    System.Threading.Interlocked.Add(m_iTotalFull, lPictures.Count)
                    m_lbdFull.AddRange(lPictures)
                End If

                ' The count is logged even when it is zero.
                RaiseLoggedEvent("Range Added Picture Count:" & lPictures.Count, LOG_TYPE.DEBUG)
            End SyncLock
        Else
            SyncLock m_olbdPartial
                If lPictures.Count > 0 Then
                    System.Threading.Interlocked.Add(m_iTotalPartial, lPictures.Count)
                    m_lbdPartial.AddRange(lPictures)
                End If
                RaiseLoggedEvent("Range Added Picture Count:" & lPictures.Count, LOG_TYPE.DEBUG)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Appends the final remainder in the same way as the progress handler. Reading e.Result
    ''' rethrows if the DoWork handler raised an exception.
    ''' </summary>
    Private Sub bw_RunWorkerCompletedNew(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Dim bwUserState As BackgroundWorkerUserState = CType(e.Result, BackgroundWorkerUserState)
        ' Nothing means DoWork returned early, either because of an empty session key or a mapping
        ' failure, so there is nothing to add.
        If bwUserState Is Nothing Then Return

        Dim lPictures As List(Of BaseData) = bwUserState.lPictures
        Dim SyncType As SyncTypes = bwUserState.SyncType

        If lPictures Is Nothing Then Return
        If SyncType = SyncTypes.FullSync Then
            SyncLock m_olbdFull
                If lPictures.Count > 0 Then
                    System.Threading.Interlocked.Add(m_iTotalFull, lPictures.Count)
                    m_lbdFull.AddRange(lPictures)
                End If

                RaiseLoggedEvent("Range Added Picture Count:" & lPictures.Count, LOG_TYPE.DEBUG)
            End SyncLock
        Else
            SyncLock m_olbdPartial
                If lPictures.Count > 0 Then

                    System.Threading.Interlocked.Add(m_iTotalPartial, lPictures.Count)
                    m_lbdPartial.AddRange(lPictures)
                End If
                RaiseLoggedEvent("Range Added Picture Count:" & lPictures.Count, LOG_TYPE.DEBUG)
            End SyncLock
        End If
    End Sub
    ''' <summary>
    ''' Sends one DELETE per user row with a non-empty external_id. iCardsDeleted is ByRef and grows
    ''' from the caller's starting value, counting only replies whose first node is the text OK.
    ''' </summary>
    Public Function DeleteAllCards(Optional ByRef sErr As String = "", Optional ByRef iCardsDeleted As Integer = 0) As Boolean
        Dim bSuccess As Boolean = True
        If m_sSessionKey = "" Then
            sErr = "Empty Session Key"
            Return False
        End If
        Dim sURI As String = "/SmartService/Cards/{0}?sdKey={1}"
        Dim asArguments(1) As String
        Dim sSQL = "SELECT external_id FROM users"
        ' If the query fails, dt is Nothing, and the method returns False without sending any
        ' request.
        Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQL, , , sErr)

        If dt IsNot Nothing Then
            For Each row As DataRow In dt.Rows
                If NullToString(row("external_id"), "") = "" Then
                    Continue For
                End If
                asArguments(0) = row("external_id")
                asArguments(1) = m_sSessionKey
                Dim sProtocol As String = "http://"
                If m_bUseHTTPS Then sProtocol = "https://"
                Dim sSmartURL As String = (IIf(m_sURL.Contains(sProtocol), m_sURL, sProtocol & m_sURL) & String.Format(sURI, asArguments))
                Dim xmlDeleteCard As XElement = GetResponseFromRequestSimple(sSmartURL, sErr, -1, "DELETE")

                Try
                    ' A Nothing reply or one with no nodes throws here. That ends the loop at once
                    ' and returns False, even if earlier users were already deleted.
                    If xmlDeleteCard.Nodes.First.ToString = "OK" Then
                        iCardsDeleted += 1
                    End If
                Catch ex As Exception
                    bSuccess = False
                    sErr = ex.Message
                    Return bSuccess
                End Try
            Next
        Else
            bSuccess = False
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Returns 1 when the POST reply's first node reads OK, and -1 when the session cannot be made
    ''' or the reply is anything else.
    ''' </summary>
    Public Function PushAllCards(ByRef sErr As String) As Integer
        Dim bSuccess As Boolean = True
        bSuccess = TestSessionAndCreateIfNeeded(False, sErr)
        If Not bSuccess Then
            Return -1
        End If
        Dim iStartAt As Integer = 5000
        Dim xmlPostAccess As XDocument = Nothing
        Dim asArguments(0) As String

        Try
            xmlPostAccess = New XDocument()
            ' The range has a single value, so exactly one CARD, numbered "5000:30000", is built.
            ' An XDocument accepts only one root element, so a second CARD added here would throw
            ' on Add.
            For ctr2 = 30000 To 30000
                Dim sCardNumber As String = iStartAt & ":" & ctr2
                Dim xe As New XElement("CARD")
                Dim xe1 As New XElement("CardAccessLevels")
                xe1.Add(New XElement("GatewaySiteID", 118))
                xe1.Add(New XElement("AccessLevelID", 155))
                xe1.Add(New XElement("State", "Added"))
                xe.Add(xe1)
                xe.Add(New XElement("CardNumber", sCardNumber))
                xe.Add(New XElement("CardNumber1", sCardNumber))
                xe.Add(New XElement("DisplayCardNumber1", True))
                xe.Add(New XElement("UserName", "Test User" & ctr2))

                xe.Add(New XElement("StartDate", "2019-04-10 14:28:00"))
                xe.Add(New XElement("UsingEndDate", False))
                xe.Add(New XElement("UsingEndDate1", False))
                xe.Add(New XElement("CardState", "Valid"))
                xe.Add(New XElement("CardState1", "Valid"))
                xe.Add(New XElement("Trace", False))
                xe.Add(New XElement("Trace1", False))
                xe.Add(New XElement("WaitForKeypad", False))
                xe.Add(New XElement("PriviledgeOperation", False))
                xe.Add(New XElement("DisablePassback", False))
                xe.Add(New XElement("ExtendedDelay", False))
                xe.Add(New XElement("MultiSwipe", False))
                xe.Add(New XElement("UsingCardCount", False))
                xe.Add(New XElement("ManualCardCount", False))
                xe.Add(New XElement("CardAccessGroup", -1))
                xe.Add(New XElement("CardType", -1))
                xe.Add(New XElement("CardFilter", -1))
                xe.Add(New XElement("Badging", -1))
                xe.Add(New XElement("BadgeRequest", False))
                xe.Add(New XElement("State", "Added"))
                xe.Add(New XElement("DeleteCardId", False))
                xe.Add(New XElement("SaveAsCardId", -1))
                xmlPostAccess.Add(xe)
            Next
            ' Id 0 in the path is used for this POST, with the card data sent in the body.
            Dim sURI As String = "/SmartService/Cards/0?sdKey={0}"
            asArguments(0) = m_sSessionKey

            Dim sProtocol As String = "http://"
            If m_bUseHTTPS Then sProtocol = "https://"
            Dim iResult As Integer = -1
            Dim sSmartURL As String = (IIf(m_sURL.Contains(sProtocol), m_sURL, sProtocol & m_sURL) & String.Format(sURI, asArguments))
            Dim xmlAddCard As XElement = GetResponseFromRequestSimple(sSmartURL, sErr, iResult, "POST", xmlPostAccess)

            Try
                If xmlAddCard.Nodes.First.ToString <> "OK" Then
                    bSuccess = False
                End If

            Catch ex As Exception
                bSuccess = False
            End Try
        Catch ex As Exception

        End Try
        ' An exception while building or sending leaves bSuccess unchanged, so the result then
        ' depends only on the session check.
        Return If(bSuccess, 1, -1)
    End Function
    ''' <summary>
    ''' Status codes above zero are failures. Zero and negative values pass, including the -1 that
    ''' callers preset when no code was written.
    ''' </summary>
    Private Function StatusIsValid(iStatusID As Integer)
        Dim bValid As Boolean = True
        If iStatusID > 0 Then
            bValid = False
        End If

        Return bValid
    End Function
    Private Function GetSmartLinkErrorMessage(iStatusMessage As Integer) As String
        Dim sErr As String = ""
        ' The enum name, with underscores turned into spaces, forms the prefix. A code with no
        ' enum member prints as its digits, and known codes also get a description. For example,
        ' 36 becomes the enum text followed by ": Invalid Command".
        sErr = CType(iStatusMessage, StatusCodes).ToString.Replace("_", " ")
        Select Case iStatusMessage
            Case 0
                sErr &= ": Command Success"
            Case 10
                sErr &= ": Operator must be first connected"
            Case 36
                sErr &= ": Invalid Command"
            Case 39
                sErr &= ": The ""command="" keyword is invalid within the command."
            Case 40
                sErr &= ": Timeout while processing the command by the serial port"
            Case 48
                sErr &= ": The component doesn't exist"
            Case 42
                sErr &= ": The operator doesn't have the security level for this command"
            Case 164
                sErr &= ": Related to Password Rules Option"
            Case 165
                sErr &= ": Related to Password Rules Option"
            Case 166
                sErr &= ": Related to Password Rules Option"
            Case 168
                sErr &= ": Related to AccessLevel schedules"
            Case 176
                sErr &= ": When the MAC address of a Connection does not begin with 00-50-f9"
            Case 177
                sErr &= ": When the phone number contains a character other than numbers and one of the following- +*,;-#"
            Case 180
                sErr &= ": A parameter in the URL is empty"
            Case 181
                sErr &= ": Tenant code already exists"
            Case 186
                sErr &= ": The specified LDAPReference was not found in the database"
            Case 187
                sErr &= ": An operator with this LDAPReference value already exists"
            Case 188
                sErr &= ": Operator already exists"
            Case 189
                sErr &= ": Operator Name or Operator Login Name is invalid"
            Case 190
                sErr &= ": Active"
            Case 191
                sErr &= ": Command or Parameter is invalid for this operator"
            Case 192
                sErr &= ": " & vbTab & "Smartlink connection was resetted"
            Case 193
                sErr &= ": Mandatory field is empty"
            Case 194
                sErr &= ": Invalid XML character"
            Case 195
                sErr &= ": Gateway request cannot be process on a disconnected device"
            Case 196
                sErr &= ": No commissioning for the specified device"
            Case 197
                sErr &= ": Go Pass failed"
            Case 198
                sErr &= ": Operation not allowed"
        End Select
        Return sErr
    End Function
    ''' <summary>
    ''' Runs until m_bExitThread is seen or the first session check fails. m_bThreadRunning brackets
    ''' the whole run, including the failure paths.
    ''' </summary>
    Private Sub eventThread()
        m_bThreadRunning = True
        Try
            Dim sError As String = ""
            ' The session is checked only once. bConfigured never changes inside the loop, so a
            ' later session loss shows up only as error statuses on each pass.
            Dim bConfigured As Boolean = TestSessionAndCreateIfNeeded(False, sError)


            While bConfigured

                Try
                    Dim iStatus As Integer = -1
                    Dim bGotOldestEvent As Boolean = False
                    Dim dDownloadedEvents As XElement = DownloadEvents(sError, iStatus)
                    If StatusIsValid(iStatus) AndAlso dDownloadedEvents IsNot Nothing Then

                        Dim iNumLogs = dDownloadedEvents.Elements("SmartLinkDataRow").Count()
                        RaiseLoggedEvent("Downloaded " & iNumLogs & " events", LOG_TYPE.DEBUG)
                        ' An empty batch marks that no older events remain. The flag is passed to
                        ' KantechMapEvent for every row in the batch.
                        If dDownloadedEvents.Elements("SmartLinkDataRow").Count() = 0 Then
                            bGotOldestEvent = True
                        End If


                        ' One connection is shared by all rows of a batch. All mapped users are
                        ' collected first and raised in a single update rather than one event per
                        ' row.
                        Using conn As Common.DbConnection = g_dbConn.CreateDbConnection()
                            Dim pUserLastZones As New List(Of BaseData)

                            For Each xeDownload As XElement In dDownloadedEvents.Elements("SmartLinkDataRow")
                                Dim pUser = KantechMapEvent(xeDownload, 0, conn, bGotOldestEvent, False)
                                If pUser IsNot Nothing Then
                                    pUserLastZones.Add(pUser)
                                End If
                            Next
                            If pUserLastZones.Count > 0 Then
                                RaiseUsersLastZoneUpdated(pUserLastZones, False)
                            End If
                        End Using
                    End If
                    ' Checked only after a pass that did not throw, and before the sleep, so a
                    ' stop request can take up to one wait period plus one download.
                    If m_bExitThread Then Exit While

                Catch ex As Exception
                    ' An error in a pass is logged, and polling continues after the usual wait.
                    RaiseLoggedEvent("Error in message thread- " & ex.Message, LOG_TYPE.ERROR)
                End Try
                ' Sets the polling interval. It applies whether or not the pass downloaded
                ' anything.
                Thread.Sleep(m_iThreadWait)
            End While

            If Not bConfigured Then
                RaiseLoggedEvent("Failed to create table watching session.  Please check login and press save to restart watcher", LOG_TYPE.ERROR)
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Failed to start message thread: " & ex.Message, LOG_TYPE.ERROR)
        End Try

        m_bThreadRunning = False
    End Sub
End Class
