' Pulls paged item lists from the remote access-control API through m_cOpenAccess, and refreshes
' zones and access-level groups from temporary tables. bw_DoWork runs on a BackgroundWorker and
' requests each page in its range, building cardholder and visitor filters from the m_bFilter
' flags. It hands every page's item_list to bw_ProgressChanged through ReportProgress, and that
' handler pushes the JSON text into the shared ConcurrentQueue. GetOpenAccessData pages
' synchronously into a DataTable, and ParseOpenAccessJSONItemList builds the same table shape from
' one queued string. UpdateZones and UpdateGroups map rows read from connTempTables, find
' deletions with GetDeletedRecords, and raise removal events before update events.
Imports System.Threading
Imports System.Data.Common
Imports System.Text

Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Forms
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities.modGeneral
Imports Newtonsoft.Json.Linq
Imports System.Collections.Concurrent

Partial Public Class OnGuardDataManager
    Inherits cBaseDataManager

#Region "Attributes"

#End Region

#Region "Private Methods"


#Region "Background Worker"

    Private Sub bw_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' Declared outside the Try so the Catch can still report a sync failure; if the argument
        ' cast fails, it stays SyncTypes.Other.
        Dim cSyncType As SyncTypes = SyncTypes.Other
        Try
            Dim cWorker As System.ComponentModel.BackgroundWorker
            Dim iStartpage As Integer
            Dim iPages As Integer
            ' e.Argument must be an OpenAccessBWToolBox; anything else throws
            ' InvalidCastException, which the Catch below handles.
            Dim cOA_BWTB = CType(e.Argument, OpenAccessBWToolBox)
            Dim iEndPage As Integer


            cWorker = cOA_BWTB.bw
            iStartpage = cOA_BWTB.iStartpage
            iEndPage = cOA_BWTB.iEndPage
            cSyncType = cOA_BWTB.SyncType
            Dim sType As String = cOA_BWTB.sType
            Dim iPageSize As Integer = cOA_BWTB.iPageSize
            Dim sOrderBy As String = cOA_BWTB.sOrderBy
            Dim iPanelID As Integer = cOA_BWTB.iPanelID
            Dim sFilter As String = cOA_BWTB.sFilter
            Dim sPartialSyncTimeStamp As String = cOA_BWTB.sPartialSyncTimeStamp
            Dim cQueue As ConcurrentQueue(Of String) = cOA_BWTB.concurrentQueue
            ' Starts True and becomes False at the first failed page, so every later progress
            ' report in this range carries False.
            Dim bState As Boolean = True

            Dim jArray_Cumulative As New List(Of JArray)

            ' The page range is inclusive and each pass makes one request; if iStartpage is
            ' greater than iEndPage, nothing is requested.
            For iPages = iStartpage To iEndPage
                Dim bResult As Boolean = False
                Dim sError As String = ""
                Dim jItem_Holder As Newtonsoft.Json.Linq.JObject

                ' Cardholders, and visitors when m_bLegacyAPI is off, go through
                ' RequestCardholderAdvanced with badge and last-changed filters; every other type
                ' goes through RequestInstances with version "1.0".
                If sType = "lnl_cardholder" OrElse (sType = "lnl_visitor" AndAlso Not m_bLegacyAPI) Then
                    Dim sbBadgeTypeFilter As New StringBuilder

                    '' this section added to default to only showing active cardholders
                    If sType <> "lnl_visitor" OrElse m_bFilterApplyVisitors Then
                        ' Example: with both filters on and 30 days configured, the clause reads
                        ' STATUS = 1 AND DEACTIVATE > "<now minus 30 days><offset>". Visitors get
                        ' these clauses only when m_bFilterApplyVisitors is set.
                        If m_bFilterActiveCardholders Then
                            sbBadgeTypeFilter.Append("STATUS = 1")
                        End If

                        If m_bFilterExpiredCardholders Then
                            If m_bFilterActiveCardholders Then
                                sbBadgeTypeFilter.Append(" AND")
                            End If

                            ' Records whose DEACTIVATE falls after this cutoff are kept, so
                            ' records that expired within the configured number of days still come
                            ' through; with 0 days the cutoff is the current time.
                            Dim expiredDays As Date = Now.AddDays(-1 * m_iFilterExpiredCardholdersDays)

                            ' The "zzz" format appends the local UTC offset, for example +02:00,
                            ' to the formatted timestamp.
                            sbBadgeTypeFilter.Append($" DEACTIVATE > ""{expiredDays.ToString(ISO_8601_FORMAT)}{expiredDays.ToString("zzz")}""")
                        End If
                    End If

                    Dim sbLastChangedFilter As New StringBuilder

                    ' An empty timestamp means a full sync, so no LASTCHANGED clause is added;
                    ' otherwise only records changed after that time are requested.
                    If sPartialSyncTimeStamp <> "" Then
                        sbLastChangedFilter.Append($" LASTCHANGED > ""{sPartialSyncTimeStamp}""")
                    End If

                    If m_bEnableOccupancyDebug Then RaiseLoggedEvent("Cardholder Request: Page: " & iPages & ", Badge Filter: " & sbBadgeTypeFilter.ToString, LOG_TYPE.Debug)

                    jItem_Holder = m_cOpenAccess.RequestCardholderAdvanced(
                        sType,
                        iPages,
                        iPageSize,
                        sOrderBy,
                        iPanelID,
                        sFilter,
                        sbBadgeTypeFilter.ToString,
                        sbLastChangedFilter.ToString,
                        bResult,
                        sError
                    )
                Else
                    jItem_Holder = m_cOpenAccess.RequestInstances(
                         sType,
                         iPages,
                         iPageSize,
                         sOrderBy,
                         iPanelID,
                         sFilter,
                         bResult,
                         sError,
                         "1.0"
                     )
                End If

                ' The success flag and a non-null response are both required before the page is
                ' used.
                If bResult AndAlso jItem_Holder IsNot Nothing Then
                    Dim itemCount As String = jItem_Holder.SelectToken("count")
                    ' Integer.Parse throws on a missing or non-numeric total_pages, which abandons
                    ' the rest of the range in the Catch.
                    Dim totalPages As Integer = Integer.Parse(jItem_Holder.SelectToken("total_pages"))

                    Dim jItems As JArray = jItem_Holder.SelectToken("item_list")

                    ' Each page is wrapped in its own single-element list, so every report carries
                    ' exactly one array.
                    Dim lstItems = New List(Of JArray)
                    lstItems.Add(jItems)

                    Dim bwState = New BackgroundWorkerUserState()
                    bwState.lstJson = lstItems
                    bwState.SyncType = cSyncType
                    bwState.bState = bState
                    bwState.concurrentQueue = cQueue

                    ' The percentage is always 0; only the user state matters, and
                    ' bw_ProgressChanged does the enqueuing from it.
                    cWorker.ReportProgress(0, bwState)
                    If iStartpage = iEndPage Then
                        For Each jItemArray In lstItems
                            jArray_Cumulative.Add(jItemArray)
                        Next
                    End If
                Else
                    RaiseLoggedEvent("Failed to download " & sType & ".  Error: " & sError, LOG_TYPE.Error)
                    bState = False

                    ' The failure is recorded, but the loop goes on to the next page instead of
                    ' stopping.
                    setNoSyncFailures(cSyncType, False)
                End If

                ' Adds a 50 ms pause between page requests.
                Thread.Sleep(50)
            Next
        Catch ex As Exception
            ' Any exception ends all remaining pages in this range, and the failure is recorded
            ' against the sync type.
            setNoSyncFailures(cSyncType, False)

            RaiseLoggedEvent("Error in Worker Thread: " & ex.Message, LOG_TYPE.Error)

            If m_bEnableOccupancyDebug Then RaiseLoggedEvent("Error in Worker Thread Exception Stack Trace: " & GetExceptionText(ex, 25), LOG_TYPE.Error)
        End Try
    End Sub

    Private Sub bw_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        Dim bwState As BackgroundWorkerUserState = CType(e.UserState, BackgroundWorkerUserState)
        Dim jArrays = bwState.lstJson
        Dim syncType As SyncTypes = bwState.SyncType
        Dim cQueue As ConcurrentQueue(Of String) = bwState.concurrentQueue

        ' Each JArray is serialized to JSON text; ParseOpenAccessJSONItemList turns such a string
        ' back into a DataTable.
        If jArrays IsNot Nothing And jArrays.Count > 0 Then
            For Each jItemArray In jArrays
                cQueue.Enqueue(jItemArray.ToString)
            Next
        End If
    End Sub

    Private Sub bw_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' The result is expected to be a BackgroundWorkerUserState; when it is Nothing, the
        ' handler returns without enqueuing anything.
        Dim bwState As BackgroundWorkerUserState = CType(e.Result, BackgroundWorkerUserState)
        If bwState Is Nothing Then Return
        Dim jArrays = bwState.lstJson
        Dim cSyncType = bwState.SyncType
        Dim cQueue = bwState.concurrentQueue
        If jArrays IsNot Nothing AndAlso jArrays.Count > 0 Then

            For Each jItemArray In jArrays
                cQueue.Enqueue(jItemArray.ToString)
            Next
        End If
    End Sub

#End Region
    ''' <summary>
    ''' Fetches one page, or with bGetAllDataStartingFromPageNum every page from iPageNum to the
    ''' reported last page, into drc. Returns False if the first response has zero items, if a
    ''' request fails, or if an exception occurs. On the invalidtypename path, drc is left
    ''' unassigned.
    ''' </summary>
    Private Function GetOpenAccessData(ByVal sType As String, ByVal bGetAllDataStartingFromPageNum As Boolean, ByRef drc As DataRowCollection, Optional ByVal iPageNum As Integer = 1, Optional ByVal iPageSize As Integer = 20, Optional ByVal sORderBy As String = "", Optional ByVal iPanelID As Integer = -1, Optional sWhere As String = "", Optional sVersionOverride As String = "1.0") As Boolean
        Dim dataSourceTable As New DataTable
        Dim bTableSet As Boolean = False
        Dim bGetNextPage As Boolean = True
        Dim iTotalItems As Integer = 0
        Dim iItemsProcessed As Integer = 0
        Dim bSuccess As Boolean = True
        ' Out-of-range arguments are clamped: page numbers below 1 become 1, and page sizes below
        ' 1 become 20.
        If iPageNum < 1 Then iPageNum = 1
        If iPageSize < 1 Then iPageSize = 20
        RaiseLoggedEvent(String.Concat("Downloading ", sType), LOG_TYPE.INFORMATION)

        Dim iItemCount As Integer = -1
        Dim iNumPages As Integer = -1
        Dim iTotalItems_TEST As Integer = -1

        While bGetNextPage
            Try
                Dim bResult As Boolean = False : Dim sError As String = "" : Dim iPagesInclusive As Integer = 1
                Dim jItem_Holder = m_cOpenAccess.RequestInstances(sType, iPageNum, iPageSize, sORderBy, iPanelID, sWhere, bResult, sError, sVersionOverride)
                If bResult Then
                    ' If count fails to parse, TryParse sets iItemCount to 0. Only the cumulative
                    ' total is checked, so an empty first page ends the call with False, but a
                    ' later empty page does not.
                    int32.TryParse(jItem_Holder.SelectToken("count"), iItemCount)
                    iItemsProcessed += iItemCount
                    If iItemsProcessed = 0 Then
                        RaiseLoggedEvent("0 " + sType + " objects", LOG_TYPE.INFORMATION)
                        drc = dataSourceTable.Rows
                        Return False
                    End If
                    ' The server's page_number overwrites the requested number, so paging
                    ' continues from the page the server says it returned.
                    Int32.TryParse(jItem_Holder.SelectToken("page_number"), iPageNum)
                    int32.TryParse(jItem_Holder.SelectToken("total_pages"), iNumPages)
                    iPagesInclusive = iNumPages
                    int32.TryParse(jItem_Holder.SelectToken("total_items"), iTotalItems_TEST)
                    iTotalItems = iTotalItems_TEST

                    Dim jItems As JArray = jItem_Holder.SelectToken("item_list")

                    ' Columns come only from the first item's property_value_map. A later item
                    ' carrying a property the first lacked makes the row assignment throw, and the
                    ' Catch turns that into a failed download.
                    For Each jItem_Holder_sub As JObject In jItems
                        Dim jItem As JObject = jItem_Holder_sub.SelectToken("property_value_map")
                        Dim row As DataRow

                        If Not bTableSet Then
                            Dim jProps As IList(Of String) = (From p In jItem.Properties Select p.Name).ToList
                            For Each jprop As String In jProps
                                dataSourceTable.Columns.Add(jprop)
                            Next

                            bTableSet = True
                        End If

                        row = dataSourceTable.NewRow

                        ' For multimedia objects, the "data" property holds a nested object, and
                        ' only that object's inner "data" value is stored in the column.
                        If sType.ToLower = "lnl_multimediaobject" Then '' JTOKEN List is not setting the value.
                            For Each jprop As JProperty In jItem.Properties
                                If jprop.Name.ToLower = "data" Then
                                    Dim jItem_sub As JObject = CType(jItem.Item("Data"), JObject)
                                    Dim bytedata = jItem_sub.GetValue("data")
                                    row("data") = bytedata
                                Else
                                    row(jprop.Name) = jItem.GetValue(jprop.Name)

                                End If
                            Next
                        Else  '' All others currently download
                            For Each jprop As JProperty In jItem.Properties
                                row(jprop.Name) = jItem.GetValue(jprop.Name)
                            Next

                        End If

                        dataSourceTable.Rows.Add(row)
                    Next

                    ' The progress line prints only when the running total is an exact multiple of
                    ' LOG_PRINT_COUNT, so some page sizes rarely hit it.
                    If iItemsProcessed Mod LOG_PRINT_COUNT = 0 Then
                        RaiseLoggedEvent("Downloading " & sType & ":" & iItemsProcessed & "/" & iTotalItems, LOG_TYPE.INFORMATION)
                    End If


                    ' Example: on page 3 of 5 the next request is page 4, and after page 5 the
                    ' loop stops. If total_pages failed to parse, it is 0 and only this page is
                    ' read.
                    If bGetAllDataStartingFromPageNum AndAlso iPageNum < iPagesInclusive Then
                        '' we increment the pageNunmber by 1 and pull and process that page.
                        iPageNum += 1
                    Else
                        bGetNextPage = False
                    End If
                Else
                    If jItem_Holder IsNot Nothing Then
                        ' A failed response may carry an error object. An invalid type name
                        ' returns False immediately; any other code falls through to the general
                        ' failure path.
                        Dim jError As JObject = jItem_Holder.SelectToken("error")
                        If jError IsNot Nothing Then
                            Dim sErrorCode As String = jError.SelectToken("code")

                            Select Case sErrorCode
                                Case "openaccess.general.invalidtypename" '' Class does not exist in Lenel
                                    RaiseLoggedEvent(sType & " Is not used in Onguard", LOG_TYPE.Error)
                                    Return False
                                Case Else
                            End Select
                        End If
                    End If
                    RaiseLoggedEvent("Failed to get " & sType & ". Error: " & sError, LOG_TYPE.Error)
                    bGetNextPage = False
                    bSuccess = False

                End If

            Catch ex As Exception
                ' The loop stops, but rows gathered from earlier pages are still returned through
                ' drc alongside False.
                RaiseLoggedEvent("OpenAccess " & sType & " Exception", LOG_TYPE.Error)
                RaiseLoggedEvent("OpenAccess " & sType & " Exception: " & GetExceptionText(ex, 25), LOG_TYPE.Debug)
                RaiseLoggedEvent("Please Check the OpenAccess Connection", LOG_TYPE.Error)

                If m_bEnableOccupancyDebug Then
                    RaiseLoggedEvent("Filter Check: " & sWhere, LOG_TYPE.VERBOSE)
                    RaiseLoggedEvent("Item Count Value Returned: " & iItemCount, LOG_TYPE.VERBOSE)
                    RaiseLoggedEvent("Num Pages Value Returned: " & iNumPages, LOG_TYPE.VERBOSE)
                    RaiseLoggedEvent("Total Items Value Returned: " & iTotalItems_TEST, LOG_TYPE.VERBOSE)
                End If

                bGetNextPage = False
                bSuccess = False
            End Try
        End While

        RaiseLoggedEvent("Done Downloading " & sType & ":" & iItemsProcessed & "/" & iTotalItems, LOG_TYPE.INFORMATION)
        drc = dataSourceTable.Rows
        Return bSuccess
    End Function

    ''' <summary>
    ''' sJson must be a JSON array of objects that each hold a property_value_map. An empty array
    ''' yields a table with no columns or rows.
    ''' </summary>
    Private Function ParseOpenAccessJSONItemList(ByVal sType As String, ByVal sJson As String) As DataTable
        Dim dataSourceTable As New DataTable
        Dim lstItems As JArray = JArray.Parse(sJson)
        Dim bTableSet As Boolean = False

        For Each jItem_Holder As JObject In lstItems
            Dim jItem As JObject = jItem_Holder.SelectToken("property_value_map")
            Dim row As DataRow

            If Not bTableSet Then
                Dim jProps As IList(Of String) = (From p In jItem.Properties Select p.Name).ToList
                For Each jprop As String In jProps
                    dataSourceTable.Columns.Add(jprop)
                Next

                bTableSet = True
            End If

            row = dataSourceTable.NewRow

            If sType.ToLower = "lnl_multimediaobject" Then '' JTOKEN List is not setting the value.
                For Each jprop As JProperty In jItem.Properties
                    If jprop.Name.ToLower = "data" Then
                        Dim jItem_sub As JObject = jItem.Item("Data")
                        Dim bytedata = jItem_sub.GetValue("data")
                        row("data") = bytedata
                    Else
                        row(jprop.Name) = jItem.GetValue(jprop.Name)

                    End If
                Next
            Else  '' All others currently download
                For Each jprop As JProperty In jItem.Properties
                    row(jprop.Name) = jItem.GetValue(jprop.Name)
                Next

            End If

            dataSourceTable.Rows.Add(row)
        Next

        Return dataSourceTable
    End Function

#End Region

#Region "DataBase Update Functions"


    ''' <summary>
    ''' Reads Lnl_Area from the temporary-table connection and maps each row to a ZoneData. Any
    ''' deletions are raised as removals first, then all zones are raised as updated. Returns False
    ''' only when an exception occurs.
    ''' </summary>
    Private Function UpdateZones(ByRef connTempTables As DbConnection) As Boolean
        Dim bSuccess As Boolean = True
        Dim lstZones As New List(Of BaseData)
        Dim lstDeletedZones As New List(Of BaseData)

        Dim drc As DataRowCollection = Nothing

        Try
            Dim sSQL As String = "SELECT * FROM Lnl_Area"
            Dim sError As String = ""

            ' Any error text from the query is captured in sError but does not affect the result.
            drc = g_dbConn.GetDataRowsBySQL(sSQL, connTempTables, Nothing, sError)

            For Each row As DataRow In drc
                Dim zone As ZoneData = OnGuardMapArea(row, m_bUseOnGuardHazardSafeAreas)
                lstZones.Add(zone)
            Next

            ' When the table is empty, the deletion check is skipped, so no zones are removed and
            ' no events are raised.
            If lstZones.Count > 0 Then
                lstDeletedZones = GetDeletedRecords("zones", lstZones, True, connTempTables)
            End If

            ' Removals are raised before updates.
            If lstDeletedZones.Count > 0 Then
                RaiseZonesRemoved(lstDeletedZones)
            End If

            If bSuccess And lstZones.Count > 0 Then
                RaiseZonesUpdated(lstZones)

            End If
        Catch ex As Exception
            RaiseLoggedEvent("UpdateZones Exception: " & GetExceptionText(ex, 25), LOG_TYPE.Error)
            bSuccess = False
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Reads Lnl_AccessLevel from the temporary-table connection and maps each row to a GroupData.
    ''' Returns False when the table is empty or an exception occurs.
    ''' </summary>
    Private Function UpdateGroups(ByRef connTempTables As DbConnection) As Boolean
        Dim bSuccess As Boolean = True
        Dim sSQL = "SELECT * FROM Lnl_AccessLevel"
        RaiseLoggedEvent("DB Query:  " & sSQL, LOG_TYPE.Debug)

        Dim lstGroups As New List(Of BaseData)
        Dim lstGroupsDeleted As New List(Of BaseData)

        Try
            For Each row As DataRow In g_dbConn.GetDataRowsBySQL(sSQL, connTempTables, Nothing, "")
                Dim group As GroupData = OnGuardMapGroup(row)
                lstGroups.Add(group)
            Next

            ' An empty result returns before GetDeletedRecords runs, so no group is removed and no
            ' update event is raised.
            If lstGroups.Count = 0 Then
                RaiseLoggedEvent("No Results Found in Lenel. Doing Nothing. ", LOG_TYPE.Error)
                Return False
            End If

            lstGroupsDeleted = GetDeletedRecords("groups", lstGroups, True, connTempTables)
        Catch ex As Exception
            RaiseLoggedEvent("Exception UpdateGroups: " & ex.Message, LOG_TYPE.Error)
            bSuccess = False
        End Try

        ' Removals are raised only when no exception occurred.
        If bSuccess And lstGroupsDeleted.Count > 0 Then
            RaiseGroupsRemoved(lstGroupsDeleted)
        End If

        ' Updates are raised for any groups mapped before an exception, even when bSuccess is
        ' False.
        If lstGroups.Count > 0 Then
            RaiseGroupsUpdated(lstGroups)
        End If

        Return bSuccess
    End Function

#End Region

End Class
