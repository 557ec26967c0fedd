' Reads pictures and cardholder records from the access-control system, either through its
' OpenAccess interface or a WMI query, and passes them on to the rest of the data manager. Picture
' updates send mapped records out in batches through RaisePicturesUpdated. The two multithreaded
' readers split a paged result set across BackgroundWorker threads, which put string payloads into
' one ConcurrentQueue per sync type. The data reader returns that queue for the caller to drain.
' The user reader drains it on the calling thread while it polls the workers, mapping each JSON
' record into BaseData. Both readers clear the queue before starting, and their failure and
' cancellation paths clear the sync type's no-failures flag through setNoSyncFailures.
Imports System.Data.Common
Imports System.Threading
Imports System.Collections.Concurrent
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports System.Management
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports System.ComponentModel
Imports DataManagerBase

Partial Public Class OnGuardDataManager
    Inherits cBaseDataManager


    ''' <summary>
    ''' Has two roles: the record interval for progress logging in the user reader, and the pause in
    ''' milliseconds taken once all workers are idle, before the final queue pass.
    ''' </summary>
    Private Const LOG_PRINT_COUNT As Integer = 500


    ''' <summary>
    ''' Fetches still pictures changed after sLastUpdate and reports them. Returns True once
    ''' iteration ends, even if some rows failed to map. Returns False on a failed connection or on
    ''' any exception outside the per-row handler.
    ''' </summary>
    Private Function UpdatePartialPictures(sLastUpdate As String) As Boolean
        Try

            Dim iCount As Integer = 0
            Dim sError As String = ""
            Dim objResult As Object = Nothing
            Dim lstObjects As New List(Of BaseData)

            If m_bUseOpenAccess Then
                ' sLastUpdate must parse as a date here; an empty or malformed value throws and
                ' reaches the outer handler, which logs and returns False.
                Dim dtPartialSync As DateTime = Convert.ToDateTime(sLastUpdate)
                ' The local UTC offset is appended as +hh:mm or -hh:mm.
                Dim sFormattedTimestamp As String = dtPartialSync.ToString(ISO_8601_FORMAT) & dtPartialSync.ToString("zzz")

                ' The timestamp is wrapped in double quotes inside the filter, e.g. LASTCHANGED >
                ' "<formatted time>+02:00" on a machine two hours ahead of UTC.
                Dim sOpenAccesFilter As String = "DATATYPE=0 AND OBJECTTYPE=1 AND LASTCHANGED > """ & sFormattedTimestamp & """"
                RaiseLoggedEvent("Management Query:  " & sOpenAccesFilter, LOG_TYPE.DEBUG)

                ' Results come back through objResult; the call asks for page 1 with the
                ' configured page size and passes False as its second argument.
                Me.GetOpenAccessData("Lnl_MultimediaObject", False, objResult, 1, Me.m_iPageSize, "", -1, sOpenAccesFilter, "1.0")
            Else
                ' WMI path: the same picture filter in WQL, with the timestamp passed as given in
                ' single quotes and not reformatted as on the OpenAccess path.
                Dim sSQL As String = "SELECT * FROM Lnl_MultimediaObject WHERE DATATYPE=0 AND OBJECTTYPE=1 "

                ' With no last-update value, every still picture matching the type filters is
                ' returned.
                If sLastUpdate <> "" Then
                    sSQL &= " AND LASTCHANGED > '" & sLastUpdate & "'"
                End If

                ' A null scope means the connection could not be made; sError carries the reason.
                Dim objScope As ManagementScope = TestScopeConnect(sError)
                If objScope Is Nothing Then
                    RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sError, LOG_TYPE.ERROR)
                    Return False
                End If

                Dim objquery As New ManagementObjectSearcher(objScope, New ObjectQuery(sSQL))
                objResult = objquery.Get()
                RaiseLoggedEvent("Management Query:  " & sSQL, LOG_TYPE.DEBUG)
            End If

            ' objResult is late-bound here: either the OpenAccess result or a
            ' ManagementObjectCollection, with each row indexed by column name.
            For Each objRw In objResult
                Try
                    lstObjects.Add(OnGuardMapPicture(objRw))

                    iCount += 1

                    ' Batches are flushed when the running count reaches 1, 101, 201 and so on.
                    ' The first event therefore carries one picture and later ones carry 100, and
                    ' the leftover after the loop is sent below.
                    If iCount Mod 100 = 1 Then
                        If lstObjects.Count > 0 Then
                            Me.RaisePicturesUpdated(lstObjects)
                            lstObjects.Clear()
                        End If

                        RaiseLoggedEvent("Lnl_MultimediaObject " & iCount, LOG_TYPE.DEBUG)
                    End If
                Catch ex As Exception
                    ' A row that fails to map is logged with its PERSONID and skipped; counting
                    ' and batching go on with the next row.
                    RaiseLoggedEvent("Lnl_MultimediaObject Add Failed: PERSONID= " & objRw("PERSONID"), LOG_TYPE.ERROR)
                End Try
            Next

            RaiseLoggedEvent("Lnl_MultimediaObject " & iCount, LOG_TYPE.DEBUG)

            ' Sends the remainder: 250 pictures give events of 1, 100 and 100, then 49 here.
            If lstObjects.Count > 0 Then
                Me.RaisePicturesUpdated(lstObjects)
            End If

            Return True
        Catch ex As Exception
            RaiseLoggedEvent("UpdatePartialPictures : " & sLastUpdate & " : " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Downloads every page of sType with a pool of workers and returns the shared queue they fill,
    ''' undrained. Returns Nothing on an empty result, a failed first request, an exception or a
    ''' cancellation. The filter, page size, order and panel are passed unchanged to each worker.
    ''' </summary>
    Private Function GetOpenAccessDataMultiThreaded(sType As String, bGetAllDataStartingFromPageNum As Boolean, _
                                Optional iPageNum As Integer = 1, Optional iPageSize As Integer = 20, _
                                Optional sORderBy As String = "", Optional iPanelID As Integer = -1, Optional sFilter As String = "", Optional synctype As SyncTypes = SyncTypes.FullSync) As ConcurrentQueue(Of String)
        ' Clearing before fetching the queue keeps payloads left from an earlier run of this sync
        ' type out of the new result.
        clearConcurrentQueue(synctype)
        Dim concurrentQueue As ConcurrentQueue(Of String) = getConcurrentQueue(synctype)

        Dim listBackgroundWorkers As New List(Of BackgroundWorker)
        Dim bSyncComplete As Boolean = False
        Dim iLastlogCount As Integer = 0

        Dim results As New List(Of BaseData)
        If iPageNum < 1 Then
            iPageNum = 1
        End If
        If iPageSize < 1 Then
            iPageSize = 20
        End If

        Dim iTotalPagecount As Integer = -1
        '' Get Total page and items only once.

        RaiseLoggedEvent("Downloading " & sType, LOG_TYPE.VERBOSE)
        Try
            Dim successd As Boolean = False
            Dim errorMessage As String = ""
            Dim lstResults As JObject
            ' This first request only reads total_pages; its items are not queued here, and the
            ' worker ranges below start at page 1 whatever iPageNum is.
            lstResults = m_cOpenAccess.RequestInstances(sType, iPageNum, iPageSize, sORderBy, iPanelID, sFilter, successd, errorMessage, "1.0")
            If successd Then
                iTotalPagecount = Integer.Parse(lstResults.SelectToken("total_pages"))
                ' A zero page count means there is nothing to sync: it returns Nothing without
                ' touching the failure flag.
                If iTotalPagecount = 0 Then
                    RaiseLoggedEvent(sType & " " & sFilter & " Returned Empty", LOG_TYPE.VERBOSE)
                    Return Nothing
                End If

            Else
                RaiseLoggedEvent("Failed to get " & sType & ".  Error Message: " & errorMessage, LOG_TYPE.ERROR)
                Return Nothing
            End If
        Catch ex As Exception

            ' An exception here, unlike the failed-request branch above, also clears the
            ' no-failures flag.
            setNoSyncFailures(synctype, False)
            RaiseLoggedEvent("Failed to get " & sType & ".  Error Message: " & ex.Message, LOG_TYPE.ERROR)
            'do not continue with sync 
            Return Nothing
        End Try


        '' Create BackGroundWorker Thread to run it on concurrent threads. 
        Dim currentpage As Integer = 0
        Dim tempthreadCount As Integer = 0

        ' Guards the division below; m_iThreadCount is rewritten to at least 1, which also applies
        ' to later calls.
        If m_iThreadCount < 1 Then
            m_iThreadCount = 1
        End If

        ' No more workers than pages are started: 3 pages with 8 threads configured gives 3
        ' workers.
        If iTotalPagecount >= m_iThreadCount Then
            tempthreadCount = m_iThreadCount
        Else
            tempthreadCount = iTotalPagecount
        End If

        For i As Integer = 1 To tempthreadCount
            Try
                Dim backgroundWorker1 As New BackgroundWorker()
                backgroundWorker1.WorkerReportsProgress = True
                backgroundWorker1.WorkerSupportsCancellation = True
                AddHandler backgroundWorker1.DoWork, New System.ComponentModel.DoWorkEventHandler(AddressOf bw_DoWork)
                AddHandler backgroundWorker1.ProgressChanged, New ProgressChangedEventHandler(AddressOf bw_ProgressChanged)
                Dim tBWToolBox As OpenAccessBWToolBox

                tBWToolBox.iStartpage = currentpage + 1
                ' Each worker takes a contiguous block of ceiling(total/threads) pages. With 10
                ' pages and 4 workers the blocks are 1-3, 4-6, 7-9 and 10-10. With 5 pages and 4
                ' workers they are 1-2, 3-4 and 5-5, and the fourth block starts at page 7, so no
                ' worker is created for it.
                tBWToolBox.iEndPage = currentpage + Math.Ceiling(iTotalPagecount / tempthreadCount)
                currentpage = tBWToolBox.iEndPage

                If tBWToolBox.iStartpage > iTotalPagecount Then
                    Continue For
                End If
                If tBWToolBox.iEndPage > iTotalPagecount Then
                    tBWToolBox.iEndPage = iTotalPagecount
                End If
                ' The last worker always ends at the final page, so no trailing pages are left
                ' unassigned.
                If i = tempthreadCount Then
                    tBWToolBox.iEndPage = iTotalPagecount
                End If
                tBWToolBox.SyncType = synctype
                tBWToolBox.bw = backgroundWorker1
                tBWToolBox.sType = sType
                tBWToolBox.iPageSize = iPageSize

                tBWToolBox.sOrderBy = sORderBy
                tBWToolBox.iPanelID = iPanelID
                tBWToolBox.sFilter = sFilter
                ' All workers share this one queue, which they add to while the polling loop below
                ' reads its length.
                tBWToolBox.concurrentQueue = concurrentQueue
                If m_bEnableOccupancyDebug Then
                    RaiseLoggedEvent("Thread " & i & ": Start Page: " & tBWToolBox.iStartpage & " End Page: " & tBWToolBox.iEndPage, LOG_TYPE.ERROR)
                End If
                ' The toolbox is passed as the DoWork argument; all workers share the bw_DoWork
                ' and bw_ProgressChanged handlers and get their own range and settings only
                ' through this argument.
                backgroundWorker1.RunWorkerAsync(tBWToolBox)

                listBackgroundWorkers.Add(backgroundWorker1)

            Catch ex As Exception

                ' A worker that cannot start leaves its block of pages unread; as the log notes,
                ' clearing the flag means data will not be deleted.
                RaiseLoggedEvent("Failed to start background worker.  Set to not delete data: " & ex.Message, LOG_TYPE.ERROR)
                setNoSyncFailures(synctype, False)
            End Try

        Next

        '' Keep checking the completion of all the uploading tasks
        '' Add any changes to the concurrentqueue then.
        Do Until bSyncComplete
            ' Each pass assumes completion and stops at the first busy worker. An empty worker
            ' list, e.g. when none started, ends the loop on the first pass.
            bSyncComplete = True
            For Each backgroundWorker1 As BackgroundWorker In listBackgroundWorkers
                If m_bCancelSync Then
                    If m_bEnableOccupancyDebug Then
                        RaiseLoggedEvent("Cancelling Background Worker Data Sync Thread", LOG_TYPE.ERROR)
                    End If
                    ' During cancellation, the workers checked before the first busy one are
                    ' signalled on this pass and later ones on following passes; the method only
                    ' returns once all are idle.
                    backgroundWorker1.CancelAsync()
                    ' dont delete events during cancel sync.
                    setNoSyncFailures(synctype, False)
                End If
                If backgroundWorker1.IsBusy Then
                    bSyncComplete = False
                    Exit For
                Else
                    bSyncComplete = True
                End If
            Next
            If bSyncComplete Then
                If m_bCancelSync Then
                    Return Nothing
                Else
                    ' Once all workers are idle, the thread waits LOG_PRINT_COUNT milliseconds
                    ' before the final progress check and the exit.
                    Thread.Sleep(LOG_PRINT_COUNT)
                End If
            End If
            If concurrentQueue.Count > 0 Then
                ' Progress is logged only when the queue length is an exact multiple of
                ' LOG_PRINT_PAGE_COUNT and differs from the last logged value, so repeated polls
                ' at the same length log once.
                If concurrentQueue.Count Mod LOG_PRINT_PAGE_COUNT = 0 Then
                    If iLastlogCount <> concurrentQueue.Count Then
                        RaiseLoggedEvent("Downloading " & sType & " Page: " & concurrentQueue.Count & "/" & iTotalPagecount, LOG_TYPE.VERBOSE)
                        iLastlogCount = concurrentQueue.Count
                    End If
                End If
            End If
            ' Pauses between polls so the loop does not spin while workers download.
            Thread.Sleep(100)
        Loop


        If concurrentQueue.Count > 0 Then
            RaiseLoggedEvent("Downloading " & sType & " Page: " & concurrentQueue.Count & "/" & iTotalPagecount, LOG_TYPE.VERBOSE)
        End If
        ' The queue is returned full; draining it is the caller's job.
        Return concurrentQueue
    End Function

    ''' <summary>
    ''' Downloads cardholders or visitors with a worker pool and maps each record into BaseData on
    ''' the calling thread while the workers run. Returns the mapped list. Returns Nothing when the
    ''' count request fails, finds no items or throws, or when the sync is cancelled. Mapping
    ''' failures clear the no-failures flag but do not stop the download.
    ''' </summary>
    Private Function GetOpenAccessUserMultiThreaded(ByVal sType As String, bGetAllDataStartingFromPageNum As Boolean, htEmployeeBadges As Hashtable,
                                 Optional iPageNum As Integer = 1, Optional iPageSize As Integer = 20, Optional sFilter As String = "", Optional sORderBy As String = "", Optional iPanelID As Integer = -1, Optional sLastUpdatedPartial As String = "", Optional synctype As SyncTypes = SyncTypes.FullSync) As List(Of BaseData)
        Dim listBackgroundWorkers As New List(Of BackgroundWorker)
        Dim bSyncComplete As Boolean = False
        Dim results As New List(Of BaseData)

        clearConcurrentQueue(synctype)
        Dim concurrentQueue As ConcurrentQueue(Of String) = getConcurrentQueue(synctype)
        If iPageNum < 1 Then
            iPageNum = 1
        End If
        If iPageSize < 1 Then
            iPageSize = 20
        End If
        Dim iPageCount As Integer = -1
        Dim iTotalItemsCount As Integer = -1

        RaiseLoggedEvent("Downloading " & sType, LOG_TYPE.VERBOSE)

        '    '' only get once and pass the pagecount and item count in each background class.
        Try
            Dim successd As Boolean = False
            Dim errorMessage As String = ""
            Dim bRecordState As Boolean = False
            Dim sStringBuilder As New StringBuilder

            ' Status and expiry filters apply to every type except lnl_visitor, which gets them
            ' only when m_bFilterApplyVisitors is set.
            If sType <> "lnl_visitor" OrElse m_bFilterApplyVisitors Then
                If m_bFilterActiveCardholders Then
                    sStringBuilder.Append("STATUS = 1")
                End If
                ' With both filters on, the text becomes STATUS = 1 AND DEACTIVATE > "..."; with
                ' only the expiry filter it starts with a space.
                If m_bFilterExpiredCardholders Then
                    If m_bFilterActiveCardholders Then
                        sStringBuilder.Append(" AND")
                    End If

                    Dim dtLimit As DateTime = Now.AddDays(-1 * m_iFilterExpiredCardholdersDays)

                    ' This keeps records whose DEACTIVATE is later than N days ago, N being
                    ' m_iFilterExpiredCardholdersDays. With 30, anyone deactivated within the
                    ' last 30 days or due to be deactivated later is kept. The local UTC
                    ' offset is appended as +hh:mm or -hh:mm.
                    sStringBuilder.Append(String.Format(" DEACTIVATE > ""{0}{1}""", dtLimit.ToString(ISO_8601_FORMAT), dtLimit.ToString("zzz")))

                End If
            End If

            Dim sLastChangedFilter As New StringBuilder
            If sLastUpdatedPartial <> "" Then
                ' sLastUpdatedPartial is inserted as given, without reformatting; the clause stays
                ' empty when no timestamp is supplied.
                sLastChangedFilter.Append(String.Format(" LASTCHANGED > ""{0}""", sLastUpdatedPartial))
            End If

            If m_bEnableOccupancyDebug Then
                RaiseLoggedEvent("Cardholder Query Request:" & sType & ", " & iPageNum & ", " & iPageSize & ", " & sFilter & ", " & sStringBuilder.ToString() & ", " & sLastChangedFilter.ToString(), LOG_TYPE.DEBUG)
            End If

            ' bRecordState and errorMessage are filled by this call; only the page and item totals
            ' are read from its result here.
            Dim lstCardholdersResults As JObject = m_cOpenAccess.RequestCardholderAdvanced(sType, iPageNum, iPageSize, sORderBy, iPanelID, sFilter, sStringBuilder.ToString(), sLastChangedFilter.ToString(), bRecordState, errorMessage)

            iPageCount = Integer.Parse(lstCardholdersResults.SelectToken("total_pages"))
            iTotalItemsCount = Integer.Parse(lstCardholdersResults.SelectToken("total_items"))

            If m_bEnableOccupancyDebug Then
                RaiseLoggedEvent(sType & " Total Pages: " & iPageCount, LOG_TYPE.DEBUG)
                RaiseLoggedEvent(sType & " Total Items: " & iTotalItemsCount, LOG_TYPE.DEBUG)
            End If


            ' An empty result is handled like a failed request and returns Nothing; unlike the
            ' exception path below, neither clears the no-failures flag.
            If iTotalItemsCount < 1 Then
                bRecordState = False
            End If

            If Not bRecordState Then
                If m_bEnableOccupancyDebug Then
                    RaiseLoggedEvent("Failed Cardholder Sync - Result Failed", LOG_TYPE.ERROR)
                End If
                RaiseLoggedEvent("Failed to get user count.  Error: " & errorMessage, LOG_TYPE.ERROR)
                Return Nothing
            End If
        Catch ex As Exception

            setNoSyncFailures(synctype, False)
            RaiseLoggedEvent("Failed Cardholder Sync - Result Exception", LOG_TYPE.ERROR)
            RaiseLoggedEvent("Failed to get user count.  Error: " & ex.Message, LOG_TYPE.ERROR)
            Return Nothing
        End Try

        Dim currentpage As Integer = 0
        Dim tempthreadCount As Integer = 0
        If m_iThreadCount < 1 Then
            m_iThreadCount = 1
        End If
        ' Uses the same worker sizing and page split as the data reader: 7 pages with 3 workers
        ' gives 1-3, 4-6 and 7-7.
        If iPageCount >= m_iThreadCount Then
            tempthreadCount = m_iThreadCount
        Else
            tempthreadCount = iPageCount
        End If
        If m_bEnableOccupancyDebug Then
            RaiseLoggedEvent("Starting Multithreading Sync", LOG_TYPE.DEBUG)
        End If

        For i As Integer = 1 To tempthreadCount
            Try
                Dim backgroundWorker1 As New BackgroundWorker()
                backgroundWorker1.WorkerReportsProgress = True
                backgroundWorker1.WorkerSupportsCancellation = True
                AddHandler backgroundWorker1.DoWork, New System.ComponentModel.DoWorkEventHandler(AddressOf bw_DoWork)
                AddHandler backgroundWorker1.ProgressChanged, New ProgressChangedEventHandler(AddressOf bw_ProgressChanged)
                Dim tBWToolBox As New OpenAccessBWToolBox

                tBWToolBox.iStartpage = currentpage + 1
                tBWToolBox.iEndPage = currentpage + Math.Ceiling(iPageCount / tempthreadCount)
                currentpage = tBWToolBox.iEndPage
                If tBWToolBox.iStartpage > iPageCount Then
                    Continue For
                End If
                If tBWToolBox.iEndPage > iPageCount Then
                    tBWToolBox.iEndPage = iPageCount
                End If
                If i = tempthreadCount Then
                    tBWToolBox.iEndPage = iPageCount
                End If
                tBWToolBox.SyncType = synctype
                tBWToolBox.bw = backgroundWorker1
                tBWToolBox.sType = sType
                tBWToolBox.iPageSize = iPageSize
                tBWToolBox.sOrderBy = sORderBy
                tBWToolBox.iPanelID = iPanelID
                tBWToolBox.sFilter = sFilter
                ' Workers here also receive the partial-sync timestamp, which the data reader does
                ' not pass.
                tBWToolBox.sPartialSyncTimeStamp = sLastUpdatedPartial
                tBWToolBox.concurrentQueue = concurrentQueue
                backgroundWorker1.RunWorkerAsync(tBWToolBox)

                listBackgroundWorkers.Add(backgroundWorker1)

            Catch ex As Exception
                RaiseLoggedEvent("Failed to start background worker.  Set to not delete data: " & ex.Message, LOG_TYPE.ERROR)
                setNoSyncFailures(synctype, False)
            End Try

        Next


        Dim objBadgeTypes As Hashtable = Nothing
        Dim dictLnlBadgeTypes As Hashtable = Nothing

        ' These lookup tables are built after the workers start, so this work overlaps the
        ' downloads; only the mapping below reads them, on this thread.
        If m_bEnableVehicleMappings Then
            objBadgeTypes = GetTableMappingsIntoHashTable("vehicle_types", "external_id", False, Nothing, Nothing)

            dictLnlBadgeTypes = New Hashtable

            Dim sBadgeTypeError As String = ""
            For Each rwBadge As DataRow In g_dbConn.GetDataRowsBySQL("SELECT id,external_id FROM badge_types WHERE deleted_at IS NULL and external_id IS NOT NULL and external_id <> ''", Nothing, Nothing, sBadgeTypeError)
                ' Maps each live badge type's id to its external_id after RemoveDMPrefix; the
                ' query excludes rows whose external_id is null or blank.
                dictLnlBadgeTypes(rwBadge("id")) = RemoveDMPrefix(NullToString(rwBadge("external_id"), ""))
            Next
        End If


        ' UDF lookups are cached in m_htGlobalUDFMappings across calls; a field whose lookup fails
        ' is not cached and is requested again on the next call.
        If m_lstCustomFieldMappingEnabled.Count > 0 Then
            For Each sUDFField As String In m_lstCustomFieldMappingEnabled
                If Not m_htGlobalUDFMappings.ContainsKey(sUDFField) Then
                    Dim htUDFMapData As New Hashtable()
                    Dim objLookup As Object = Nothing

                    Me.GetOpenAccessData("lnl_" & sUDFField, True, objLookup, 1, m_iPageSize, "", -1, "", "1.0")

                    If objLookup Is Nothing Then
                        RaiseLoggedEvent("Failed to retrieve data for UDF Field Mapping " & sUDFField, LOG_TYPE.ERROR)
                    Else
                        For Each rwLookup As DataRow In objLookup
                            ' Each lookup table maps a row's ID to its Name.
                            htUDFMapData.Add(rwLookup("ID"), rwLookup("Name"))
                        Next
                        m_htGlobalUDFMappings.Add(sUDFField, htUDFMapData)
                    End If
                End If
            Next
        End If


        Dim iCounter As Integer = 0
        '' Keep checking the completion of all the uploading tasks
        '' Add any changes to the concurrentqueue then.
        Do Until bSyncComplete
            ' Polls as in the data reader, except that queued payloads are drained and mapped on
            ' every pass instead of being left in the queue.
            bSyncComplete = True
            For Each backgroundWorker1 As BackgroundWorker In listBackgroundWorkers
                If m_bCancelSync Then
                    If m_bEnableOccupancyDebug Then
                        RaiseLoggedEvent("Cancelling Background Worker User Sync Thread", LOG_TYPE.ERROR)
                    End If
                    backgroundWorker1.CancelAsync()

                    ' dont delete events during cancel sync.
                    setNoSyncFailures(synctype, False)

                End If
                If backgroundWorker1.IsBusy Then
                    bSyncComplete = False
                    Exit For
                Else
                    bSyncComplete = True
                End If
            Next
            If bSyncComplete Then
                If m_bCancelSync Then
                    Return Nothing
                Else
                    Thread.Sleep(LOG_PRINT_COUNT)
                End If
            End If
            ' Enumerating a ConcurrentQueue walks a snapshot, so dequeuing inside the loop is
            ' allowed. Each step removes one payload from the head, and items that workers add
            ' meanwhile wait for the next pass.
            If concurrentQueue.Count > 0 Then
                'Add any changes to the queue. 
                For Each request In concurrentQueue


                    Dim tempStr As String = ""
                    Dim tempObject As JObject
                    concurrentQueue.TryDequeue(tempStr)
                    If Not tempStr Is Nothing AndAlso tempStr <> "" Then
                        ' Each payload is a JSON array of records whose fields sit under
                        ' property_value_map.
                        Dim tempJarry As JArray = JArray.Parse(tempStr)
                        For Each userObject As JObject In tempJarry
                            Try
                                tempObject = userObject.SelectToken("property_value_map")
                                ' Visitors are mapped with the visitor flag set and without the
                                ' vehicle, badge-type and employee-badge tables.
                                If sType = "lnl_visitor" Then
                                    results.AddRange(OnGuardOpenAccessMapUser(tempObject, m_sCompanyReference, m_sWatchListField, m_sVisitorIDField, m_sVisitCompanyField, "", True, m_bOnguardSyncEmail, m_bOnguardSyncPhoneNo, m_htGlobalUDFMappings, Nothing, Nothing, Nothing))
                                Else
                                    results.AddRange(OnGuardOpenAccessMapUser(tempObject, m_sCompanyReference, m_sWatchListField, m_sVisitorIDField, m_sVisitCompanyField, "", False, m_bOnguardSyncEmail, m_bOnguardSyncPhoneNo, m_htGlobalUDFMappings, objBadgeTypes, dictLnlBadgeTypes, htEmployeeBadges))
                                End If
                                ' Print Log for every 500 records.
                                If results.Count Mod LOG_PRINT_COUNT = 0 Then
                                    ' results can grow by more than one item per record, so the
                                    ' count can step past a multiple of 500 without logging.
                                    RaiseLoggedEvent("Downloading " & sType & " :" & results.Count & "/" & iTotalItemsCount, LOG_TYPE.VERBOSE)
                                End If
                                iCounter = iCounter + 1

                            Catch ex As Exception

                                ' A record that fails to map is skipped, and the rest of the
                                ' payload is still processed.
                                setNoSyncFailures(synctype, False)
                                RaiseLoggedEvent("Failed to Map Onguard User: " & ex.Message, LOG_TYPE.ERROR)
                            End Try
                        Next ' for each cardholder user in the list

                    End If
                Next
            End If
            ' No sleep after the final pass, as the loop is about to end.
            If bSyncComplete = False Then
                Thread.Sleep(100)
            End If
        Loop

        '' Sync Complete.
        '' Dequeue the remaining concurrentQueue

        If concurrentQueue.Count > 0 Then
            RaiseLoggedEvent("Updating " & concurrentQueue.Count & sType, LOG_TYPE.DEBUG)
        End If
        ' Drains whatever was left after the last polling pass, logging progress for each
        ' remaining record.
        For Each request In concurrentQueue
            Dim tempStr As String = ""
            Dim tempObject As JObject
            concurrentQueue.TryDequeue(tempStr)


            If Not tempStr Is Nothing AndAlso tempStr <> "" Then
                Dim tempJarry As JArray = JArray.Parse(tempStr)
                For Each userObject As JObject In tempJarry

                    Try
                        tempObject = userObject.SelectToken("property_value_map")
                        results.AddRange(OnGuardOpenAccessMapUser(tempObject, m_sCompanyReference, m_sWatchListField, m_sVisitorIDField, m_sVisitCompanyField, "", False, m_bOnguardSyncEmail, m_bOnguardSyncPhoneNo, m_htGlobalUDFMappings, objBadgeTypes, dictLnlBadgeTypes, htEmployeeBadges))
                        iCounter = iCounter + 1
                        RaiseLoggedEvent("Downloading " & sType & " :" & results.Count & "/" & iTotalItemsCount, LOG_TYPE.VERBOSE)

                    Catch ex As Exception

                        setNoSyncFailures(synctype, False)

                        RaiseLoggedEvent("Failed to Map Onguard User: " & ex.Message, LOG_TYPE.ERROR)
                    End Try
                Next ' for each cardholder user in the list

            End If

        Next

        ' The count logged is of mapped BaseData items against the server's total_items, and the
        ' two need not match one to one.
        RaiseLoggedEvent("Done Downloading " & sType & " :" & results.Count & "/" & iTotalItemsCount, LOG_TYPE.VERBOSE)
        ' The list is returned even if some records failed to map; those failures show only
        ' through the flag and the log.
        Return results
    End Function


End Class
