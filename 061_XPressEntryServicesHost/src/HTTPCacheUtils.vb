Imports Ralvaria.Utilities
Imports Ralvaria.Models

''' <summary>
''' Per-table cache of response CSV. The outer key is the table name, the inner key is the version
''' the handheld requested, and each record carries the version its data reached.
''' </summary>
Public Class SharedTableHTTPCache
    'This shared cache can be very problematic as it assumes clients are always making the same request, and that all clients are downloading the entire
    'table every call. IE:
    'request comes from handheld 1 with CompleteFromVersion N. Request comes from handheld 2 with CompleteFromVersion N. If request N worked and had 1000 records
    'Version N+1 is out for the next handheld. We build a new HTTP request starting with version N. This receives Version N+1.
    'Our cache will have:
    'N+1 -> Written at N version with 1000 records.
    'N -> Written at no version with 1001 records
    'Handheld 2 then makes a request with the version N+1(since it gets the 'last request version'). If they request at version N or N+1 it works and will then
    'download the most recent. However, if it requests the 'GetCombinedCache' at version N it will incorrectly return:
    'N -> Written at N+1 version with 2001 records (Note that it will be missing those first 1000 versions!)
    'It will then request the top of this with N+1 and it will have all data. This requires 2 requests for the newest info, but it likely would have been brought
    'up by a later version and maybe even a 3rd call. This can add a lot of extra server load and client bandwidth and delay. Beyond this, problems will even pop
    'up if we're only handing the most recent version which may be far less than the T-Sql max. 
    'The AllowShared switch better helps this call. The DM_SetDebugForCache(G.g_ServerConnection.oConn, - "WorkOrderItems", True) is helpful to enable when testing for
    'multiple clients pulling in work orders at the same time.
    Private Shared debugCache As New Collections.Generic.SynchronizedCollection(Of String)()
    ' Sql Table cache uses Table:OldVersion:FinalVersion when writing to the concurrent collection.
    Private Shared concurrentCache As New Collections.Concurrent.ConcurrentDictionary(Of String, Collections.Concurrent.ConcurrentDictionary(Of String, SharedCacheTableRecord))()
    Public Shared Sub SetDebugForCache(sTable As String, bEnabled As Boolean)
        If bEnabled = True Then
            ' Keeps each table name at most once.
            If debugCache.Contains(sTable) Then
                'Ignore
            Else
                debugCache.Add(sTable)
            End If
        Else
            ' Removes every copy, in case the name was added more than once.
            Do While debugCache.Contains(sTable)
                debugCache.Remove(sTable)
            Loop
        End If
    End Sub
    Public Shared Sub ClearAllCache()
        concurrentCache.Clear()
    End Sub
    Public Shared Sub PrintAllCaches()
        For Each sCurTable In concurrentCache.Keys
            WriteLogService(PrintTableCache(sCurTable), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, Ralvaria.Utilities.Logging.LOG_SOURCE.SERVICE)
        Next
    End Sub
    Public Shared Function GetCacheSize() As Long
        Dim iCacheSize As Long = 0
        For Each sCurTable In concurrentCache.Keys
            Dim oTableCache = concurrentCache.Item(sCurTable)
            For Each sRecVersion In oTableCache.Keys
                Dim sCacheRecord As SharedCacheTableRecord = oTableCache.Item(sRecVersion)
                ' Nothing entries add no size.
                If sCacheRecord Is Nothing = False Then
                    iCacheSize += sCacheRecord.Length
                End If
            Next
        Next
        Return iCacheSize
    End Function
    Public Shared Sub ClearOldCache(iNumMinutes As Integer)
        For Each sCurTable In concurrentCache.Keys
            Dim oTableCache As Collections.Concurrent.ConcurrentDictionary(Of String, SharedCacheTableRecord) = Nothing
            If concurrentCache.TryGetValue(sCurTable, oTableCache) = False Then Continue For
            Dim cacheKeysToRemove As New List(Of String)
            ' Expired keys are collected first and removed in a second pass.
            For Each sRecVersion In oTableCache.Keys
                Dim sCacheRecord As SharedCacheTableRecord = Nothing
                oTableCache.TryGetValue(sRecVersion, sCacheRecord)
                If sCacheRecord Is Nothing = False Then
                    ' An entry expires iNumMinutes after its created_at.
                    If sCacheRecord.created_at.AddMinutes(iNumMinutes) < Now Then
                        'Record is old.
                        cacheKeysToRemove.Add(sRecVersion)
                    End If
                End If
            Next
            For Each sOldRecVersion In cacheKeysToRemove
                Dim OldRec As SharedCacheTableRecord = Nothing
                ' TryRemove fails only while the key is present, so the loop ends once the key is
                ' gone, including when another thread removed it first. Sleep(0) yields between
                ' attempts.
                While oTableCache.TryRemove(sOldRecVersion, OldRec) = False
                    If oTableCache.ContainsKey(sOldRecVersion) = False Then
                        Exit While
                    End If
                    Threading.Thread.Sleep(0)
                End While
            Next
        Next
    End Sub
    ''' <summary>
    ''' Only called if both cache1 and cache 2 not nothing.
    ''' This assumes they both start with the same request version (of "")
    ''' </summary>
    ''' <param name="cache1"></param>
    ''' <param name="cache2"></param>
    Public Shared Function MergeCaches(cache1 As SharedCacheTableRecord, cache2 As SharedCacheTableRecord, Optional bPrintAllData As Boolean = False) As SharedCacheTableRecord

        ' Either record may be Nothing. In that case the other one is returned as it is.
        If cache1 Is Nothing AndAlso cache2 Is Nothing Then
            Return Nothing
        ElseIf cache1 Is Nothing Then
            Return cache2
        ElseIf cache2 Is Nothing Then
            Return cache1
        End If

        ' Versions are compared as text, so they only order correctly at a fixed width: "9" sorts
        ' after "10". The record with the lower version takes in the other's rows and its version.
        ' On a tie, cache1 is merged into cache2.
        If String.Compare(cache2.sUpdatedAtResponse, cache1.sUpdatedAtResponse) > 0 Then
            MergeCacheData(cache1.sbCSVData, cache1.iNumRecords, cache2.sbCSVData, cache2.iNumRecords)
            cache1.sUpdatedAtResponse = cache2.sUpdatedAtResponse
            Return cache1
        Else
            MergeCacheData(cache2.sbCSVData, cache2.iNumRecords, cache1.sbCSVData, cache1.iNumRecords)
            cache2.sUpdatedAtResponse = cache1.sUpdatedAtResponse
            Return cache2
        End If
    End Function
    ''' <summary>
    ''' The first row of each block is a header and is not matched. A row's id is the text before
    ''' its first comma. Rows in sbCacheTwo replace rows in sbCache with the same id, and all new
    ''' rows are added at the end. For example, main ids 1,2,3 merged with new ids 2,4 gives rows
    ''' 1,3,2,4 and iNumRecords 4.
    ''' </summary>
    Public Shared Function MergeCacheData(ByRef sbCache As System.Text.StringBuilder, ByRef iNumRecords As Integer, sbCacheTwo As System.Text.StringBuilder, iCacheTwoNumRecords As Integer, Optional bPrintAllData As Boolean = False) As Boolean
        Dim bSuccessful As Boolean = True
        Try

            ' With no main data, the second builder instance itself is taken over, not a copy of
            ' it.
            If sbCache Is Nothing OrElse sbCache.Length = 0 Then
                sbCache = sbCacheTwo
                iNumRecords = iCacheTwoNumRecords
                Return True
            End If
            If sbCacheTwo Is Nothing OrElse sbCacheTwo.Length = 0 Then
                'Shouldn't happen...
                Return True
            End If
            If bPrintAllData = True Then
                WriteLogService("Main Data:" & vbCrLf & sbCache.ToString(), Ralvaria.Utilities.Logging.LOG_TYPE.VERBOSE, Ralvaria.Utilities.Logging.LOG_SOURCE.SYSTEM)

                WriteLogService("Merging Data:" & vbCrLf & sbCacheTwo.ToString(), Ralvaria.Utilities.Logging.LOG_TYPE.VERBOSE, Ralvaria.Utilities.Logging.LOG_SOURCE.SYSTEM)
            End If

            Dim sAddData As String = sbCacheTwo.ToString()
            Dim AddRows(-1) As String
            If sAddData.Trim.Length > 0 Then
                AddRows = sAddData.Trim.Split(vbCrLf)
            End If
            For i As Integer = 0 To AddRows.Count - 1
                ' Each row is trimmed so leftover line-break characters or padding do not end up
                ' in the id or in the rejoined text.
                AddRows(i) = AddRows(i).Trim
            Next
            Dim htNewData As New Hashtable()
            For Each sCurNewData In AddRows.Skip(1)
                If String.IsNullOrWhiteSpace(sCurNewData) Then
                    Continue For
                End If
                ' A non-blank row with no comma makes IndexOf return -1, and Substring then throws
                ' out of this method.
                Dim sID As String = sCurNewData.Substring(0, sCurNewData.IndexOf(","))
                ' If the new data repeats an id, the table keeps the last one, but every new row
                ' is still appended below.
                htNewData.Item(sID) = sCurNewData
            Next
            Dim sMainData As String = sbCache.ToString().Trim
            Dim MainRows As New Generic.List(Of String)(sMainData.Split(vbCrLf))
            For i As Integer = 0 To MainRows.Count - 1
                MainRows(i) = MainRows(i).Trim
            Next
            Dim rowsToRemove As New Generic.List(Of String)
            For i As Integer = 1 To MainRows.Count - 1
                If String.IsNullOrWhiteSpace(MainRows(i)) Then
                    Continue For
                End If
                Dim sID As String = MainRows(i).Substring(0, MainRows(i).IndexOf(","))
                If htNewData.ContainsKey(sID) Then
                    rowsToRemove.Add(MainRows(i))
                End If
            Next

            For Each sOldRow In rowsToRemove
                MainRows.Remove(sOldRow)
            Next

            For Each sNewRow In AddRows.Skip(1)
                MainRows.Add(sNewRow)
            Next
            Dim sNewCache As String = String.Join(vbCrLf, MainRows)
            sbCache = New System.Text.StringBuilder(sNewCache)
            ' The count leaves out the header row.
            iNumRecords = MainRows.Count - 1
            If bPrintAllData = True Then
                WriteLogService("Merged Data:" & vbCrLf & sNewCache, Ralvaria.Utilities.Logging.LOG_TYPE.VERBOSE, Ralvaria.Utilities.Logging.LOG_SOURCE.SYSTEM)
            End If

        Catch ex As Exception
            bSuccessful = False
            ' The exception is passed on to the caller after the flag is set.
            Throw ex 'Throw to cause error - DO NOT ALLOW when normal functions are at 100%.
        End Try
        Return bSuccessful

    End Function
    Public Shared Function PrintTableCache(sTable As String) As String
        Dim sbOut As New Text.StringBuilder()
        If concurrentCache.ContainsKey(sTable) = False Then
            Return "Empty Cache"
        End If
        Dim oTableCache = concurrentCache.Item(sTable)

        Dim sKeys As New Generic.List(Of String)
        For Each sCurVersion In oTableCache.Keys
            sKeys.Add(sCurVersion)
        Next
        'Going to print these backwards:
        sKeys.Sort()
        ' Keys are sorted as text and reversed, so the highest version prints first.
        sKeys.Reverse()
        For Each sCurVersion In sKeys
            Dim Cache As SharedCacheTableRecord = oTableCache.Item(sCurVersion)
            sbOut.AppendLine(vbTab & sTable & " : " & sCurVersion & "(" & Cache.iNumRecords & ") -- " & Cache.sUpdatedAtResponse)
            sbOut.Append(vbCrLf)
            sbOut.Append(Cache.sbCSVData)
            sbOut.AppendLine(vbCrLf & "--------------------------------")
        Next
        Return sbOut.ToString
    End Function
    ''' <summary>
    ''' Called to Check Cache when we get the count from the database!
    ''' </summary>
    ''' <param name="sHandheldRequestedVersion"></param>
    ''' <param name="sServerMaxVersion">From count - if more data</param>
    ''' <param name="sTable"></param>
    ''' <returns></returns>
    Public Shared Function GetCombinedCache(sTable As String, sHandheldRequestedVersion As String, sServerMaxVersion As String) As SharedCacheTableRecord
        Dim sVersion As String = sHandheldRequestedVersion
        Dim CombinedCache As SharedCacheTableRecord = Nothing
        'Try to find the base version in the loop below:

        While True
            Dim OneRecord As SharedCacheTableRecord = CheckCachedVersion(sTable, sVersion)
            If OneRecord Is Nothing Then
                Exit While
            End If
            CombinedCache = MergeCaches(CombinedCache, OneRecord)
            'In case we hit the last record of this cache 'version' but the base cache did not have it...
            'Happens if we request 1048576 rows of info, but the most recent base updated version is 1084257 (from a 2nd request!)
            If CombinedCache.sUpdatedAtResponse = sServerMaxVersion Then
                Exit While
            End If

            ' After the first hit, CombinedCache is the stored dictionary record itself, so every
            ' later merge changes that cached entry in place. The entry for the requested version
            ' then holds the combined rows and the newer version.
            If CombinedCache.sUpdatedAtResponse = sVersion Then
                'Infinite loop protect...
                Exit While
            End If
            sVersion = CombinedCache.sUpdatedAtResponse
        End While
        Return CombinedCache
    End Function
    Private Shared Function CheckCachedVersion(sTable As String, sHandheldRequestedVersion As String) As SharedCacheTableRecord
        Dim RetRecord As SharedCacheTableRecord = Nothing
        'If they explicitly disable the CheckCacheVersion, return this...
        If g_Settings.EnableServerVersionCache = False Then
            Return RetRecord
        End If
        If concurrentCache.ContainsKey(sTable) = False Then
            Return Nothing
        End If
        Dim oTableCache = concurrentCache.Item(sTable)
        If oTableCache.ContainsKey(sHandheldRequestedVersion) Then
            Return oTableCache.Item(sHandheldRequestedVersion)
        End If
        Return Nothing

    End Function
    ''' <summary>
    ''' Stores a response under the version the handheld asked for. Nothing is stored when the cache
    ''' is off, when the data is empty, when the version did not move, or when the server version
    ''' sorts lower.
    ''' </summary>
    Public Shared Sub AddCacheVersionWithResponseVersion(sTable As String, sServerCurrentUpdatedAt As String, sHandheldRequestedVersion As String, ByRef sbRetInputFromTable As System.Text.StringBuilder, iNumRecords As Integer)
        Try
            If g_Settings.EnableServerVersionCache = False Then
                Return
            End If
            If sbRetInputFromTable Is Nothing OrElse sbRetInputFromTable.Length = 0 Then
                Return
            End If
            ' A request already at the server's newest version adds nothing new worth storing.
            If sServerCurrentUpdatedAt = sHandheldRequestedVersion Then
                'This is OK (when they request the version that matched the highest updated_at)
                Return
            End If
            If String.Compare(sServerCurrentUpdatedAt, sHandheldRequestedVersion) < 0 Then
                'If this happens - this means a database entry can be deleted and the server_updated does not update, thus it's actually possible to have an updated_at
                'lower than the requested version at. For hospital environments - it can mean an item was deleted from the front end db and this causes a problem:
                'Record deleted at 15, but they request version 14 (last update they got). Server Max updated_at version in database is 13. We don't want to set the
                'version to 13 because on a future call they would not see id=15 is missing. 
                Return
            End If
            ' The table's inner dictionary is created on its first stored response.
            If concurrentCache.ContainsKey(sTable) = False Then
                concurrentCache.TryAdd(sTable, New Collections.Concurrent.ConcurrentDictionary(Of String, SharedCacheTableRecord))
            End If
            Dim oTableCache = concurrentCache.Item(sTable)
            Dim Cache As New SharedCacheTableRecord(sbRetInputFromTable, iNumRecords, sServerCurrentUpdatedAt)
            oTableCache.AddOrUpdate(sHandheldRequestedVersion, Cache, Function(sInKey, oldCacheValue)
                                                                          'Can change this later when we have 3+ - keep most recent.
                                                                          If Cache.sUpdatedAtResponse >= oldCacheValue.sUpdatedAtResponse Then
                                                                              Return Cache
                                                                          Else
                                                                              Return oldCacheValue
                                                                          End If
                                                                      End Function)

        Catch ex As Exception
            WriteLogService("Error Adding Cache Version with Response:" & GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.CRITICAL, Ralvaria.Utilities.Logging.LOG_SOURCE.SERVICE)
        End Try
    End Sub
End Class
''' <summary>
''' One flat dictionary for users keyed "version:offset", because user pages are read by id offset
''' rather than from the start.
''' </summary>
Public Class UsersTableHTTPCache
    'This class is different since the users table is not 'orderable' in the api currently. The users are processed 'paged' in order of ID. We do not always download
    'the users table from id=1. Thus, instead of caching based off of version only, we cache based off of Version:UsersOffset. This way both a version and the next row of data
    'can be checked in concurrent collection.

    'This is completely seperate from the shared caching class. 
    Private Shared concurrentCache As New Collections.Concurrent.ConcurrentDictionary(Of String, CachedUserTableRecord)()
    Public Shared Sub ClearCache()
        concurrentCache.Clear()
    End Sub
    Public Shared Sub PrintAllCaches()
        For Each sCurTable In concurrentCache.Keys
            WriteLogService(PrintSingleCache(sCurTable), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, Ralvaria.Utilities.Logging.LOG_SOURCE.SERVICE)
        Next
    End Sub
    Public Shared Function GetCacheSize() As Long
        Dim iCacheSize As Long = 0
        For Each sCurTable In concurrentCache.Keys
            Dim sCacheRecord = concurrentCache.Item(sCurTable)
            iCacheSize += sCacheRecord.Length
        Next
        Return iCacheSize
    End Function
    Public Shared Sub ClearOldCache(iNumMinutes As Integer)
        Dim cacheKeysToRemove As New List(Of String)
        For Each sCurTable In concurrentCache.Keys
            Dim sCacheRecord As CachedUserTableRecord = Nothing
            concurrentCache.TryGetValue(sCurTable, sCacheRecord)
            ' Same expiry rule as the shared cache, applied per version:offset key.
            If sCacheRecord Is Nothing = False Then
                If sCacheRecord.created_at.AddMinutes(iNumMinutes) < Now Then
                    'Record is old.
                    cacheKeysToRemove.Add(sCurTable)
                End If
            End If
        Next
        For Each sOldRecVersion In cacheKeysToRemove
            Dim OldRec As CachedUserTableRecord = Nothing
            concurrentCache.TryRemove(sOldRecVersion, OldRec)
        Next
    End Sub
    ''' <summary>
    ''' Called to Check Cache when we get the count from the database!
    ''' </summary>
    ''' <param name="sHandheldRequestedVersion"></param>
    ''' <param name="requestedUsersOffset"></param>
    ''' <param name="sServerMaxVersion">From count - if more data</param>
    ''' <param name="sServerMaxOffset"></param>
    ''' <returns></returns>
    Public Shared Function GetCombinedCache(sHandheldRequestedVersion As String, requestedUsersOffset As String, sServerMaxVersion As String, sServerMaxOffset As String) As CachedUserTableRecord
        Dim sVersion As String = sHandheldRequestedVersion
        Dim sOffset As String = requestedUsersOffset
        Dim CombinedCache As CachedUserTableRecord = Nothing
        'Try to find the base version in the loop below:
        While True
            Dim OneRecord As CachedUserTableRecord = CheckCachedVersion(sVersion, sOffset)
            If OneRecord Is Nothing Then
                Exit While
            End If
            CombinedCache = MergeCaches(CombinedCache, OneRecord)

            'Why do we need to compare both version and offset?
            If (CombinedCache.sUpdatedAtResponse = sServerMaxVersion AndAlso CombinedCache.sUsersOffset = sServerMaxOffset) OrElse (CombinedCache.sUpdatedAtResponse = sVersion AndAlso CombinedCache.sUsersOffset = sOffset) Then
                'Infinite loop protect... - redundant second condition to update 
                Exit While
            End If
            sVersion = CombinedCache.sUpdatedAtResponse
            ' The next lookup offset comes from iMoreData, not from sUsersOffset.
            sOffset = CombinedCache.iMoreData
            ' The walk ends after any record whose MoreDataEmpty is False, even if a later offset
            ' is cached.
            If OneRecord.MoreDataEmpty = False Then
                Exit While
            End If
        End While
        Return CombinedCache
    End Function
    ''' <summary>
    ''' Same rules as SharedTableHTTPCache.MergeCaches, and the offset moves along with the version.
    ''' </summary>
    Public Shared Function MergeCaches(cache1 As CachedUserTableRecord, cache2 As CachedUserTableRecord, Optional bPrintAllData As Boolean = False) As CachedUserTableRecord
        If cache1 Is Nothing AndAlso cache2 Is Nothing Then
            Return Nothing
        ElseIf cache1 Is Nothing Then
            Return cache2
        ElseIf cache2 Is Nothing Then
            Return cache1
        End If
        If String.Compare(cache2.sUpdatedAtResponse, cache1.sUpdatedAtResponse) > 0 Then
            SharedTableHTTPCache.MergeCacheData(cache1.sbCSVData, cache1.iNumRecords, cache2.sbCSVData, cache2.iNumRecords)
            cache1.sUpdatedAtResponse = cache2.sUpdatedAtResponse
            cache1.sUsersOffset = cache2.sUsersOffset
            Return cache1
        Else
            SharedTableHTTPCache.MergeCacheData(cache2.sbCSVData, cache2.iNumRecords, cache1.sbCSVData, cache1.iNumRecords)
            cache2.sUpdatedAtResponse = cache1.sUpdatedAtResponse
            cache2.sUsersOffset = cache1.sUsersOffset
            Return cache2
        End If
    End Function
    Public Shared Function CheckCachedVersion(sHandheldRequestedVersion As String, requestedUsersOffset As String) As CachedUserTableRecord
        If g_Settings.EnableServerVersionCache = False Then
            Return Nothing
        End If
        ' The key must be built exactly as in AddCacheVersion: version, a colon, then offset.
        If concurrentCache.ContainsKey(sHandheldRequestedVersion & ":" & requestedUsersOffset) = False Then
            Return Nothing
        End If
        Return concurrentCache.Item(sHandheldRequestedVersion & ":" & requestedUsersOffset)
    End Function
    Public Shared Sub AddCacheVersion(sServerCurrentUpdatedAt As String, sHandheldRequestedVersion As String, requestedUsersOffset As String, sbCSVOutput As System.Text.StringBuilder, iNumRecords As Integer, sOutputUsersOffset As String, sMoreData As String)

        Try
            If g_Settings.EnableServerVersionCache = False Then
                Return
            End If
            ' A non-numeric sMoreData makes CInt throw, so nothing is stored.
            Dim Cache As New CachedUserTableRecord(sbCSVOutput, iNumRecords, sServerCurrentUpdatedAt, sOutputUsersOffset, CInt(sMoreData))
            'Other option is to use "Dim oldversionColonOffset" in the update value
            Dim sVersionColonOffset = sHandheldRequestedVersion & ":" & requestedUsersOffset
            concurrentCache.AddOrUpdate(sVersionColonOffset, Cache,
               Function(oldversionColonOffset, oldCacheValue)
                   ' The stored response is replaced only when the new one reached the same or a
                   ' later version.
                   If Cache.sUpdatedAtResponse >= oldCacheValue.sUpdatedAtResponse Then
                       Return Cache
                   Else
                       Return oldCacheValue
                   End If
               End Function)

        Catch ex As Exception
            WriteLogService("Error Adding User Cache Version:" & GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.CRITICAL, Ralvaria.Utilities.Logging.LOG_SOURCE.SERVICE)
        End Try
    End Sub
    ''' <summary>
    ''' sVersion is the full "version:offset" key.
    ''' </summary>
    Public Shared Function PrintSingleCache(sVersion As String) As String
        Dim sbOut As New Text.StringBuilder()
        If concurrentCache.ContainsKey(sVersion) = False Then
            Return "Empty Cache"
        End If
        Dim Cache As CachedUserTableRecord = concurrentCache.Item(sVersion)
        sbOut.AppendLine(vbTab & sVersion & " : " & sVersion & "(" & Cache.iNumRecords & ") -- " & Cache.sUpdatedAtResponse)
        sbOut.Append(vbCrLf)
        sbOut.Append(Cache.sbCSVData)
        sbOut.AppendLine(vbCrLf & "--------------------------------")
        Return sbOut.ToString
    End Function
End Class
