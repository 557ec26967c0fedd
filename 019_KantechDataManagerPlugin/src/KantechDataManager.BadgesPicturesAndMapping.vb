' Downloads badges, card records and card pictures from the SmartService HTTP interface as XML,
' and maps XML elements into the plugin's model objects (badges, companies, timezones, intervals,
' group readers). GetBadges pages through the card list, using the last mapped badge's external id
' as the next start value, and hands each row to KantechMapBadge with one open database
' connection. UpdatePicturesMultiThreaded splits the database's external ids into chunks, starts
' one BackgroundWorker per chunk, then polls the shared counters m_iTotalFull/m_iTotalPartial and
' the buffers m_lbdFull/m_lbdPartial (locked by m_olbdFull/m_olbdPartial), raising
' RaisePicturesUpdated in batches. The Removed helpers compare active database rows with freshly
' fetched lists to find records no longer present. GetBadges, GetCardWithAccessLevels and
' UpdatePicturesMultiThreaded return early when m_sSessionKey is empty, so a session must be
' established before they are called.
Imports DataManagerBase
Imports System.Xml
Imports System.Xml.Linq
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports System.Security.Cryptography.X509Certificates
Imports Ralvaria.Utilities.Logging
Imports System.ComponentModel
Imports System.Threading
Imports System.Net.Http
Imports System.Net.Http.Headers

Partial Public Class KantechDataManager
    Inherits cBaseDataManager

#Region "Variables"

    'Multithreading for pictures

#End Region 'Variables


#Region "Methods"

#Region "Badges"

    ''' <summary>
    ''' Pages through GetFind for componentId 5, ordered by card number, m_iBadgesPerCycle rows at a
    ''' time; each row's items become a field-name-to-value Hashtable mapped by KantechMapBadge.
    ''' Returns Nothing on an empty session key, an XML parse failure or any other exception. On an
    ''' invalid status partway through, it stops paging and returns the badges gathered so far.
    ''' </summary>
    Private Function GetBadges(ByRef sErr As String, ByRef iStatusID As Integer) As List(Of BaseData)
        Dim lRetList As New List(Of BaseData)

        If m_sSessionKey = "" Then
            sErr = "Empty Session Key"

            Return Nothing
        End If

        Dim sProtocol As String = "http://"


        If m_bUseHTTPS = True Then
            sProtocol = "https://"
        End If

        Dim sPathWithQuery As String = "/SmartService/GetFind?sdKey={0}&componentId=5&contains=0&ListStartValue={1}&numberToRead={2}&listIndex=CARDNUMBER"
        Dim iNumberOfRows As Integer = m_iBadgesPerCycle
        ' Index 0 is the session key, index 1 the start value (overwritten after each page), index
        ' 2 the page size; the integers are stored as strings for String.Format.
        Dim sArgs() As String = {m_sSessionKey, 0, iNumberOfRows}

        Dim dconn As Common.DbConnection = Nothing

        Try
            ' One connection stays open for the whole download so every KantechMapBadge call can
            ' reuse it; the Finally block closes it on every exit path.
            dconn = g_dbConn.CreateDbConnection("")
            dconn.Open()

            Dim iRowsGotten As Integer = 0
            Dim bComplete As Boolean = False

            While bComplete = False

                RaiseLoggedEvent(String.Format("Downloading {0} Badges Starting at Primary Key {1}", iNumberOfRows, sArgs(1)), LOG_TYPE.VERBOSE)

                Dim sFullPath As String = IIf(m_sURL.Contains(sProtocol), m_sURL, sProtocol & m_sURL) & String.Format(sPathWithQuery, sArgs)

                RaiseLoggedEvent("Full Path: " & sFullPath, LOG_TYPE.DEBUG)

                Dim xItemResponse As XElement = GetResponseFromRequestSimple(sFullPath, sErr, iStatusID, "GET", Nothing)

                ' Leaving the loop here skips the Catch, so the caller gets a partial list rather
                ' than Nothing.
                If Not StatusIsValid(iStatusID) Then
                    RaiseLoggedEvent("We may have not pulled all badges.  Badges will not be removed.  Smartlink error message- " & GetSmartLinkErrorMessage(iStatusID), LOG_TYPE.ERROR)
                    Exit While
                End If

                Dim iRowsGottenThisTime As Integer = 0

                Try


                    If xItemResponse.HasElements Then
                        For Each el As XElement In xItemResponse.Elements("SmartLinkDataRow")
                            Dim ht As New Hashtable
                            For Each el_item As XElement In el.Elements("item")

                                ' Only the first string and first value descendant of each item
                                ' are used. An item lacking either one, or a field name repeated
                                ' within a row (Hashtable.Add rejects duplicates), throws and ends
                                ' the whole call with Nothing through the Catch below.
                                Dim Fields As List(Of String) = (From s In el_item.Descendants("string")
                                    Select s.Value).ToList

                                Dim Values As List(Of String) = (From s In el_item.Descendants("value")
                                    Select s.Value).ToList

                                ht.Add(Fields(0), Values(0))
                            Next
                            Dim bdaccess As BaseData = KantechMapBadge(ht, dconn)
                            If bdaccess IsNot Nothing Then
                                lRetList.Add(bdaccess)
                            End If
                            ' Counted even when the mapper returned Nothing, so the page-size test
                            ' below reflects rows the server sent, not badges kept.
                            iRowsGottenThisTime = iRowsGottenThisTime + 1
                        Next
                    End If
                Catch ex As Exception
                    sErr = "Failed to Parse XML Card Document: " & ex.Message
                    Return Nothing
                End Try
                iRowsGotten = iRowsGotten + iRowsGottenThisTime


                ' A short page marks the end of the list. With 500 per cycle and 1200 cards, pages
                ' of 500, 500 and 200 arrive and the third one stops the loop.
                If iRowsGottenThisTime < iNumberOfRows Then
                    bComplete = True
                    If iRowsGottenThisTime > 0 Then
                        RaiseLoggedEvent("Downloaded " & iRowsGottenThisTime & " Badges(s). " & iRowsGotten & " Total.", LOG_TYPE.INFORMATION)
                    End If
                ElseIf iRowsGottenThisTime = iNumberOfRows Then
                    RaiseLoggedEvent("Downloaded " & iNumberOfRows & " Badges. " & iRowsGotten & " Total.", LOG_TYPE.INFORMATION)
                End If

                ' The next start value is the text before the first "_" of the last badge's
                ' external_id, e.g. "1234_5" gives 1234. An id without "_" makes Substring throw,
                ' which the outer Catch turns into Nothing. An empty list ends paging.
                If lRetList.Count > 0 Then
                    Dim sxmlExternalID As String = lRetList(lRetList.Count - 1).external_id
                    Dim sxmlExternalIDSub As String = sxmlExternalID.Substring(0, sxmlExternalID.IndexOf("_"))

                    sArgs(1) = NullToInteger(sxmlExternalIDSub, -1)
                Else
                    bComplete = True
                End If
            End While


        Catch ex As Exception
            RaiseLoggedEvent("Error in GetBadges: " & ex.Message, LOG_TYPE.ERROR)
            Return Nothing
        Finally
            If dconn IsNot Nothing Then
                If Not dconn.State = ConnectionState.Closed Then
                    dconn.Close()
                End If
                dconn = Nothing
            End If
        End Try
        Return lRetList
    End Function
#End Region ' Badges

    ''' <summary>
    ''' Requests one card by its external id through BuildURL. ShortReturn=1 is appended only when
    ''' bShortReturn is set. The raw XElement is returned unparsed, with the error text and status
    ''' passed back by reference.
    ''' </summary>
    Private Function GetCardWithAccessLevels(ByVal sExternalID As String, ByRef sErr As String, ByVal bShortReturn As Boolean, ByRef iErrorCode As Integer) As XElement
        If m_sSessionKey = "" Then
            sErr = "Empty Session Key"

            Return Nothing
        End If

        Dim sFullPath As String = "/SmartService/Cards/{0}?sdKey={1}"

        If bShortReturn = True Then
            sFullPath = sFullPath & "&ShortReturn=1"
        End If

        Dim sArgs() As String = {sExternalID, m_sSessionKey}

        Dim sURL As String = BuildURL(sFullPath, sArgs)

        RaiseLoggedEvent("Full Path: " & sURL, LOG_TYPE.DEBUG)

        Return GetResponseFromRequestSimple(sURL, sErr, iErrorCode, "GET", Nothing)
    End Function

    ''' <summary>
    ''' Fetches one card's picture and maps it with KantechMapPicture only when the status is valid
    ''' and a response came back; otherwise it logs and returns Nothing. sErr is local, so only the
    ''' status code reaches the caller.
    ''' </summary>
    Private Function KantechGetPicture(ByVal iExternalUser As Integer, ByRef iStatusID As Integer) As PictureData
        Dim pdRet As PictureData = Nothing

        Dim sErr As String = ""

        Dim sArgs() As String = {iExternalUser, m_sSessionKey}
        Dim sProtocol As String = "http://"


        If m_bUseHTTPS = True Then
            sProtocol = "https://"
        End If

        Dim sFullPath As String = "/SmartService/CardPictures/{0}?sdKey={1}"

        ' Same protocol rule as in GetBadges: m_sURL is used as-is when it already holds the
        ' protocol.
        Dim sURL As String = IIf(m_sURL.Contains(sProtocol), m_sURL, sProtocol & m_sURL) & String.Format(sFullPath, sArgs)
        Dim xReturn As XElement = GetResponseFromRequestSimple(sURL, sErr, iStatusID, "GET", Nothing)

        If StatusIsValid(iStatusID) AndAlso xReturn IsNot Nothing Then
            pdRet = KantechMapPicture(xReturn, iExternalUser)
        Else
            RaiseLoggedEvent("Failed to download picture: " & GetSmartLinkErrorMessage(iStatusID), LOG_TYPE.ERROR)
        End If


        Return pdRet
    End Function


    ''' <summary>
    ''' Moves data over multithreaded
    ''' </summary>
    ''' <param name="sSQL">The SQL command to execute</param>
    ''' <param name="sColumns">Column names</param>
    ''' <param name="iIncrement">Amount of records per thread</param>
    Private Function UpdatePicturesMultiThreaded(ByVal sSQL As String, ByVal sColumns() As String, ByVal iIncrement As Integer, synctype As SyncTypes, ByRef sErr As String) As Integer
        ' Returns 0 without starting any worker when there is no session; otherwise returns the
        ' shared counter for the sync type once all workers have finished.
        If m_sSessionKey = "" Then
            sErr = "Empty Session Key"
            Return 0
        End If

        ' Only the counter for the requested sync type is reset, so a full and a partial run keep
        ' separate totals.
        If synctype = SyncTypes.FullSync Then
            m_iTotalFull = 0
        Else
            m_iTotalPartial = 0
        End If

        Dim lBW As New List(Of BackgroundWorker)

        ' The query must return an external_id column; each row becomes one id handed to a worker.
        Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQL, Nothing, Nothing, "")
        If dt IsNot Nothing Then
            ' Worker count is the row count divided by iIncrement, rounded up: 1050 rows with an
            ' increment of 500 give 3 workers.
            Dim iLoops As Integer = Math.Ceiling(dt.Rows.Count / iIncrement)

            For i As Integer = 0 To iLoops - 1

                'initialize BackgroundWorker
                Dim bw As New BackgroundWorker()
                bw.WorkerReportsProgress = True
                bw.WorkerSupportsCancellation = True

                AddHandler bw.DoWork, New DoWorkEventHandler(AddressOf bw_DoWorkPicturesNew)
                AddHandler bw.ProgressChanged, New ProgressChangedEventHandler(AddressOf bw_ProgressChangedNew)
                AddHandler bw.RunWorkerCompleted, New RunWorkerCompletedEventHandler(AddressOf bw_RunWorkerCompletedNew)


                Dim lstIds As New List(Of Integer)()

                'Figure out the boundaries
                Dim iEndLoop As Integer = IIf(i < iLoops - 1, (i * iIncrement + iIncrement) - 1, dt.Rows.Count - 1)
                ' Chunk i covers rows i*iIncrement up to the next boundary minus one. The last
                ' chunk stops at the final row, so the example above gives rows 0–499, 500–999 and
                ' 1000–1049.
                For iy As Integer = (i * iIncrement) To iEndLoop
                    ' The data-manager prefix is stripped before conversion; ids that are not
                    ' numeric become -1.
                    lstIds.Add(NullToInteger(RemoveDMPrefix(NullToString(dt.Rows(iy)("external_id"), "")), -1))
                Next


                ' Each worker receives its own id list, the sync type and a reference to itself,
                ' so chunks share no id list.
                Dim args As New BackgroundWorkerToolBox()
                args.lstIds = lstIds
                args.SyncType = synctype
                args.bw = bw

                'Start background worker
                bw.RunWorkerAsync((args))
                lBW.Add(bw)
            Next

            ' bRunning becomes True only when no worker is busy, which ends the polling loop. An
            ' empty table sets it at once, so the loop is skipped.
            Dim bRunning As Boolean = False

            If dt.Rows.Count < 1 Then
                bRunning = True
            End If


            Dim iOldTotal As Integer = 0

            While bRunning = False
                ' The scan stops at the first busy worker; all workers must be idle for the loop
                ' to end.
                For Each b As BackgroundWorker In lBW
                    If b.IsBusy Then
                        bRunning = False
                        Exit For
                    Else
                        bRunning = True
                    End If
                Next

                ' Once all workers are idle, the loop still sleeps and runs one last progress and
                ' flush pass before exiting.
                If bRunning = True Then
                    Thread.Sleep(500)
                End If

                Dim iCurrentTotal As Integer = -1

                'Give update
                If synctype = SyncTypes.FullSync Then
                    iCurrentTotal = Interlocked.Read(m_iTotalFull)
                Else
                    iCurrentTotal = Interlocked.Read(m_iTotalPartial)
                End If

                ' The total is rounded down to a multiple of m_iIncrementPicture, so progress is
                ' logged only when a step is crossed: with a step of 100, 1234 becomes 1200 and
                ' logs once it exceeds the previous 1100.
                iCurrentTotal = CInt(Math.Floor(iCurrentTotal / m_iIncrementPicture) * m_iIncrementPicture)

                If iCurrentTotal > iOldTotal Then
                    RaiseLoggedEvent("Downloaded Pictures From " & iCurrentTotal & " Users", LOG_TYPE.INFORMATION)
                End If

                iOldTotal = iCurrentTotal

                Dim lMoveThese As List(Of BaseData) = Nothing

                'Dynamically Update things regardless of the thread status
                If synctype = SyncTypes.FullSync Then
                    ' The buffer is handed off only when it holds more than m_iUpdatePicturesPer
                    ' items. Copying and clearing inside the lock lets workers keep adding while
                    ' RaisePicturesUpdated runs outside it.
                    SyncLock (m_olbdFull)
                        If Not m_lbdFull.Count <= m_iUpdatePicturesPer Then
                            RaiseLoggedEvent("Updating " & m_lbdFull.Count & " pictures", LOG_TYPE.VERBOSE)
                            lMoveThese = New List(Of BaseData)
                            lMoveThese.AddRange(m_lbdFull)
                            m_lbdFull.Clear()
                        End If
                    End SyncLock
                Else
                    SyncLock (m_olbdPartial)
                        If Not m_lbdPartial.Count <= m_iUpdatePicturesPer Then
                            RaiseLoggedEvent("Updating " & m_lbdPartial.Count & " pictures", LOG_TYPE.VERBOSE)
                            lMoveThese = New List(Of BaseData)
                            lMoveThese.AddRange(m_lbdPartial)
                            m_lbdPartial.Clear()
                        End If
                    End SyncLock
                End If

                If lMoveThese IsNot Nothing Then
                    If lMoveThese.Count > 0 Then
                        RaisePicturesUpdated(lMoveThese)
                    End If
                End If

                ' A short pause between polls keeps this loop from spinning while workers
                ' download.
                Thread.Sleep(100)
            End While

            ' After all workers finish, whatever is left, even below the batch threshold, is
            ' flushed so no picture stays buffered.
            Dim lMoveTheseEnd As List(Of BaseData) = Nothing

            If synctype = SyncTypes.FullSync Then
                SyncLock (m_olbdFull)
                    If m_lbdFull.Count > 0 Then
                        RaiseLoggedEvent("Updating " & m_lbdFull.Count & " pictures", LOG_TYPE.VERBOSE)
                        lMoveTheseEnd = New List(Of BaseData)
                        lMoveTheseEnd.AddRange(m_lbdFull)
                        m_lbdFull.Clear()
                    End If
                End SyncLock
            Else
                SyncLock (m_olbdPartial)
                    If m_lbdPartial.Count > 0 Then
                        RaiseLoggedEvent("Updating " & m_lbdPartial.Count & " pictures", LOG_TYPE.VERBOSE)
                        lMoveTheseEnd = New List(Of BaseData)
                        lMoveTheseEnd.AddRange(m_lbdPartial)
                        m_lbdPartial.Clear()
                    End If
                End SyncLock
            End If

            If lMoveTheseEnd IsNot Nothing Then
                If lMoveTheseEnd.Count > 0 Then
                    RaisePicturesUpdated(lMoveTheseEnd)
                End If
            End If

            ' Workers are disposed only after the polling loop has confirmed none is busy.
            For Each b As BackgroundWorker In lBW
                b.Dispose()
            Next

            lBW.Clear()
        End If

        ' Interlocked.Read returns a Long that is narrowed to the Integer return value.
        If synctype = SyncTypes.FullSync Then
            Return Interlocked.Read(m_iTotalFull)
        Else
            Return Interlocked.Read(m_iTotalPartial)
        End If
    End Function

    ''' <summary>
    ''' Returns the user's active groups_users rows that have an external id matching no entry in
    ''' lGroupUserData, wrapped as GroupUserData, meaning links present locally but absent from the
    ''' fetched list. Returns Nothing when the query yields no collection, and an empty list when
    ''' every row matches.
    ''' </summary>
    Private Function GetGroupsUsersRemovedForUser(lGroupUserData As List(Of BaseData), iUserID As Integer, conn As Common.DbConnection, ByRef sErr As String) As List(Of BaseData)
        Dim lGroupUsersRemoved As List(Of BaseData) = Nothing

        Dim sSQL As String = "SELECT * FROM groups_users WHERE user_id=" & iUserID & " AND deleted_at IS NULL AND external_id IS NOT NULL"
        Dim drColl As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, Nothing, sErr)
        If drColl IsNot Nothing Then
            lGroupUsersRemoved = New List(Of BaseData)
            ' Iterating backwards lets RemoveAt drop matched rows without shifting the indexes
            ' still to be visited.
            For i As Integer = drColl.Count - 1 To 0 Step -1
                Dim dr As DataRow = drColl(i)
                Dim bFound As Boolean = False
                ' The loop variable is typed GroupUserData, so every element of lGroupUserData
                ' must be one or the cast throws.
                For Each gudata As GroupUserData In lGroupUserData
                    If dr("external_id") = gudata.external_id Then
                        bFound = True
                        Exit For
                    End If
                Next
                If bFound = True Then
                    drColl.RemoveAt(i)
                End If
            Next
            For Each dr As DataRow In drColl
                Dim guRemove As New GroupUserData(dr)
                lGroupUsersRemoved.Add(guRemove)
            Next
        End If
        Return lGroupUsersRemoved
    End Function

    ''' <summary>
    ''' Same diff as for group users, applied to the user's active badges: database badges whose
    ''' external id is not in lBadges are returned as BadgeData.
    ''' </summary>
    Private Function GetBadgesRemovedForUser(lBadges As List(Of BaseData), iUserID As Integer, conn As Common.DbConnection, ByRef sErr As String) As List(Of BaseData)
        Dim lBadgesRemoved As List(Of BaseData) = Nothing

        Dim sSQL As String = "SELECT * FROM badges WHERE user_id=" & iUserID & " AND deleted_at IS NULL AND external_id IS NOT NULL"
        Dim drColl As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, Nothing, sErr)
        If drColl IsNot Nothing Then
            lBadgesRemoved = New List(Of BaseData)
            ' Backwards iteration again keeps RemoveAt from disturbing unvisited indexes.
            For i As Integer = drColl.Count - 1 To 0 Step -1
                Dim dr As DataRow = drColl(i)
                Dim bFound As Boolean = False
                For Each badge As BadgeData In lBadges
                    If dr("external_id") = badge.external_id Then
                        bFound = True
                        Exit For
                    End If
                Next
                If bFound = True Then
                    drColl.RemoveAt(i)
                End If
            Next
            For Each dr As DataRow In drColl
                Dim bremove As New BadgeData(dr)
                lBadgesRemoved.Add(bremove)
            Next
        End If
        Return lBadgesRemoved
    End Function


    ''' <summary>
    ''' Maps the site data into companies
    ''' </summary>
    ''' <param name="xEl">The xml element containing the site data</param>
    ''' <returns>CompanyData</returns>
    Private Function KantechMapSites(ByVal xEl As XElement) As CompanyData
        ' The descendant axis reads the first ID at any depth; a missing ID, or an ID not listed
        ' in m_lsSiteIDs, yields Nothing, so only configured sites become companies.
        If xEl...<ID>.Value Is Nothing Then Return Nothing

        Dim id As String = xEl...<ID>.Value

        If Not m_lsSiteIDs.Contains(id) Then Return Nothing

        Dim cdRet As New CompanyData
        cdRet.external_id = xEl...<ID>.Value
        cdRet.name = xEl...<Description>.Value

        Return cdRet
    End Function

    ''' <summary>
    ''' Gets the timezone data from the xml element
    ''' </summary>
    ''' <param name="xEl">The xml element containing the timezone data</param>
    ''' <returns>TimezoneData</returns>
    Private Function KantechMapTimezone(ByVal xEl As XElement) As TimezoneData
        ' Elements without an ID descendant are skipped by returning Nothing; the description
        ' becomes the name.
        If xEl...<ID>.Value Is Nothing Then Return Nothing

        Dim tdRet As New TimezoneData
        tdRet.external_id = xEl...<ID>.Value
        tdRet.name = xEl...<Description>.Value

        Return tdRet
    End Function

    ''' <summary>
    ''' Maps the timezone data
    ''' </summary>
    ''' <param name="xEl">The xml element containing the timezone interval data</param>
    ''' <returns>TimezoneIntervalData</returns>
    ''' <remarks>Sunday(0) - Saturday(6)</remarks>
    Private Function KantechMapTimezoneInterval(ByVal xEl As XElement, ByVal sScheduleID As String, ByVal iTimezoneID As Integer) As TimezoneIntervalData
        ' Times are minutes since midnight placed on 1970-01-01. An end of 1440 or more is pulled
        ' back one millisecond so it stays within the day: 480 gives 08:00 and 1440 gives
        ' 23:59:59.999.
        If xEl...<IntervalID>.Value Is Nothing Then Return Nothing

        Dim tidRet As New TimezoneIntervalData

        Dim itimestart As Integer = xEl...<StartTime>.Value
        Dim itimeend As Integer = xEl...<EndTime>.Value

        tidRet.start_time = New Date(1970, 1, 1).AddMinutes(itimestart)
        Dim dEnd As Date = New Date(1970, 1, 1).AddMinutes(itimeend)
        If itimeend >= 1440 Then
            tidRet.end_time = dEnd.AddMilliseconds(-1)
        Else
            tidRet.end_time = dEnd
        End If

        tidRet.sunday = NullToBoolean(xEl...<Sunday>.Value)
        tidRet.monday = NullToBoolean(xEl...<Monday>.Value)
        tidRet.tuesday = NullToBoolean(xEl...<Tuesday>.Value)
        tidRet.wednesday = NullToBoolean(xEl...<Wednesday>.Value)
        tidRet.thursday = NullToBoolean(xEl...<Thursday>.Value)
        tidRet.friday = NullToBoolean(xEl...<Friday>.Value)
        tidRet.saturday = NullToBoolean(xEl...<Saturday>.Value)
        ' The external id joins the schedule id and interval id, e.g. "7_2", using -1 when the
        ' interval id is not numeric.
        tidRet.external_id = sScheduleID & "_" & NullToInteger(xEl...<IntervalID>.Value, -1)
        tidRet.timezone_id = iTimezoneID

        Return tidRet
    End Function

    ''' <summary>
    ''' Maps a group reader data
    ''' </summary>
    ''' <param name="xEl">The xml element containing the reader data</param>
    ''' <param name="sGroupExternalID">The group external id</param>
    ''' <param name="iGroupID">The group id</param>
    ''' <param name="conn">The database connection</param>
    ''' <returns>GroupReaderData</returns>
    Private Function KantechMapGroupReaderData(ByVal xEl As XElement, ByVal sGroupExternalID As String, ByVal iGroupID As Integer, ByVal conn As Common.DbConnection) As GroupReaderData
        ' ScheduleID is converted before the checks; a door-less element or a schedule id of zero
        ' or less is rejected.
        Dim iTimezoneID As Integer = xEl...<ScheduleID>.Value
        If xEl...<DoorID>.Value Is Nothing OrElse iTimezoneID <= 0 Then Return Nothing

        Dim iDoorID As Integer = xEl...<DoorID>.Value

        Dim gRet As New GroupReaderData
        ' The external id is group, door and schedule joined by "_", e.g. "G1_12_3". The reader
        ' and timezone ids are looked up by prefixed external id on the given connection, so those
        ' rows need to exist for the lookups to find them.
        gRet.external_id = sGroupExternalID & "_" & iDoorID & "_" & iTimezoneID
        gRet.reader_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & CStr(iDoorID), "readers", "external_id", 1, False, conn, Nothing, False)
        gRet.timezone_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & CStr(iTimezoneID), "timezones", "external_id", 1, False, conn, Nothing, False)
        gRet.group_id = iGroupID

        Return gRet
    End Function


#End Region ' Methods
End Class
