' Pulls authorization, time-model, holiday and picture data out of the access engine and turns it
' into BaseData records, which are handed on through the Raise...Updated and Raise...Removed
' calls. Each Update function runs ACEQuery selects, maps each fetched row with a matching Map...
' helper, and returns a success flag that the caller can check. A full sync queries everything and
' works out deletions with GetDeletedRecords over the complete result. A partial sync either
' restricts the query to the parent records passed in, then scopes deletions with
' GetChildDeletedRecords, or selects only rows changed since GetTableLastUpdated, with no
' deletions. Local lookup tables are read through the shared g_dbconn, and every step reports
' progress and errors through RaiseloggedEventEvent.
Imports System.Data.Common
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Imports W32_ACEInterface

Partial Public Class BoschSyncClass

    'Class level variables

    'Global database connection - the TRANSACTION ONLY- 

#Region " Users "

    ''' <summary>
    ''' Collects group-user links from the AUTHPERPERSON and AUTHPERVISITOR tables, sending users
    ''' and visitors to separate queries by is_visitor. htGroupsLookup and htUserLookup may be
    ''' passed as Nothing and are then loaded on the first successful query. Because they are passed
    ''' ByVal, the loaded tables are not returned to the caller. Returns False if any batch query
    ''' fails or an exception is thrown.
    ''' </summary>
    Private Function UpdateGroupsUsers(ByRef engine As AccessEngine, bPartial As Boolean, lUsers As List(Of BaseData), htGroupsLookup As Hashtable, htUserLookup As Hashtable) As Boolean

        Dim bSuccess As Boolean = True
        RaiseEvent RaiseloggedEventEvent("Begin Update Groups Users", LOG_TYPE.DEBUG)

        ' A partial sync with no users has nothing to scope the query by, so it returns success
        ' without querying or raising deletions.
        If bPartial And lUsers.Count = 0 Then Return True

        Try
            Dim lGroupsUsers As New List(Of BaseData)


            Using q As New ACEQuery(engine)
                Dim sUserSQL As String = ""
                Dim sVisSQL As String = ""
                Dim sWhereUsers As String = ""
                Dim sWhereVisitors As String = ""
                Dim iIndex As Integer = 0
                Dim iBatchSize As Integer = 100
                Dim iCount As Integer = 0

                'ACE needs to be split in 2 queries.
                While iIndex < lUsers.Count
                    ' In a partial sync each pass consumes the next block of users. Because the
                    ' loop runs i from 0 to iBatchSize inclusive, up to 101 ids go into each pair
                    ' of IN clauses, and iIndex carries the position into the next pass.
                    If bPartial Then
                        sWhereUsers = ""
                        sWhereVisitors = ""

                        For i = 0 To iBatchSize
                            If iIndex >= lUsers.Count Then Exit For

                            Dim oUser As UserData = CType(lUsers(iIndex), UserData)
                            If oUser.is_visitor Then
                                ' Single quotes are doubled so an external_id such as O'Neil
                                ' becomes 'O''Neil' inside the IN list.
                                sWhereVisitors &= "'" & Replace(oUser.external_id, "'", "''") & "',"
                            Else
                                sWhereUsers &= "'" & Replace(oUser.external_id, "'", "''") & "',"
                            End If

                            iIndex += 1
                        Next

                        'Strip the last comma
                        sWhereVisitors = sWhereVisitors.Trim(",")
                        sWhereUsers = sWhereUsers.Trim(",")

                        sUserSQL = "persid IN (" & sWhereUsers & ")"
                        sVisSQL = "persid IN (" & sWhereVisitors & ")"
                    Else
                        ' In a full sync the where strings stay empty, so each table is selected
                        ' in one pass with no filter. Setting iIndex to the end makes the outer
                        ' loop stop after that pass.
                        iIndex = lUsers.Count
                    End If

                    ' Skipped in a partial batch that holds only visitors, because an empty IN ()
                    ' list would be sent otherwise.
                    If Not bPartial OrElse Not String.IsNullOrEmpty(sWhereUsers) Then

                        RaiseEvent RaiseloggedEventEvent("AuthPerPerson Query : " & sUserSQL, LOG_TYPE.DEBUG)
                        Dim ret As API_RETURN_CODES_CS = q.Select("ID, PERSID, AUTHID", "authperperson", sUserSQL)
                        If ret = API_RETURN_CODES_CS.API_S_SUCCESS Then
                            RaiseEvent RaiseloggedEventEvent("AuthPerPerson Query Success", LOG_TYPE.DEBUG)

                            ' The lookup tables are loaded only once, on the first successful
                            ' query. Later batches reuse them.
                            If htGroupsLookup Is Nothing Then
                                htGroupsLookup = GetTableMappingsIntoHashTable("groups")
                            End If

                            If htUserLookup Is Nothing Then
                                htUserLookup = GetTableMappingsIntoHashTable("users")
                            End If

                            While q.FetchNextRow
                                iCount += 1

                                ' MapGroupsUsers reads the current row of q and returns Nothing
                                ' when it cannot map the row, so unmapped links are dropped.
                                Dim groupsuser = MapGroupsUsers(q, htUserLookup, htGroupsLookup)
                                If Not groupsuser Is Nothing Then lGroupsUsers.Add(groupsuser)

                                If iCount Mod 100 = 0 Then
                                    RaiseEvent RaiseloggedEventEvent("Downloaded " & iCount & " AuthorizationsPerPerson", LOG_TYPE.DEBUG)
                                End If
                            End While

                            ' This empty branch has no effect; iCount keeps counting across both
                            ' tables and all batches.
                            If iCount = 0 Then
                                'no errors and no records - table is empty or a batchsize < 100 is returning no records for an id range
                            End If
                        Else
                            ' The failure is recorded, but the loop keeps going with the remaining
                            ' batches. Any later success does not reset bSuccess.
                            bSuccess = False
                            RaiseEvent RaiseloggedEventEvent("Failed to query AuthPerPerson for groups_users. Error message: " & ret.ToString, LOG_TYPE.ERROR)
                        End If
                    End If


                    'only do this if either we are not doing a partial update OR
                    'if we have got a visitor in the partial update to do this one
                    'no point doing a second query with nothing on the in clause
                    If Not bPartial OrElse Not String.IsNullOrEmpty(sWhereVisitors) Then

                        RaiseEvent RaiseloggedEventEvent("AuthPerVisitor Query : " & sVisSQL, LOG_TYPE.DEBUG)
                        Dim ret As API_RETURN_CODES_CS = q.Select("ID, PERSID, AUTHID", "AUTHPERVISITOR", sVisSQL)
                        If ret = API_RETURN_CODES_CS.API_S_SUCCESS Then
                            RaiseEvent RaiseloggedEventEvent("AuthPerVisitor Query Success", LOG_TYPE.DEBUG)

                            If htGroupsLookup Is Nothing Then
                                htGroupsLookup = GetTableMappingsIntoHashTable("groups")
                            End If

                            If htUserLookup Is Nothing Then
                                htUserLookup = GetTableMappingsIntoHashTable("users")
                            End If

                            While q.FetchNextRow
                                iCount += 1

                                Dim groupsuser = MapGroupsUsers(q, htUserLookup, htGroupsLookup)
                                If Not groupsuser Is Nothing Then lGroupsUsers.Add(groupsuser)

                                If iCount Mod 100 = 0 Then
                                    RaiseEvent RaiseloggedEventEvent("Downloaded " & iCount & " AuthorizationsPerPerson", LOG_TYPE.DEBUG)
                                End If
                            End While

                            If iCount = 0 Then
                                'no errors and no records - table is empty or a batchsize < 100 is returning no records for an id range
                            End If
                        Else
                            bSuccess = False
                            RaiseEvent RaiseloggedEventEvent("Failed to query AuthPerVisitor for groups_users. Error message: " & ret.ToString, LOG_TYPE.ERROR)
                        End If
                    End If

                End While
            End Using

            'send any deletes 
            If bSuccess Then
                If bPartial Then

                    ' Deletions are worked out only among links belonging to the users passed in,
                    ' compared against the links that were just fetched.
                    Dim lDeletedRecords = GetChildDeletedRecords("groups_users", lUsers, lGroupsUsers, "external_data", True)
                    If lDeletedRecords.Count > 0 Then
                        RaiseGroupsUsersRemoved(lDeletedRecords)
                    End If
                Else
                    ' In a full sync, any stored groups_users record that is missing from the
                    ' fetched list is reported as removed.
                    Dim lDeletedRecords = GetDeletedRecords("groups_users", lGroupsUsers)
                    If lDeletedRecords.Count > 0 Then
                        RaiseGroupsUsersRemoved(lDeletedRecords)
                    End If
                End If
            End If

            ' Updates are raised for whatever was collected, even if a batch query failed. Only
            ' deletions depend on bSuccess.
            If lGroupsUsers.Count > 0 Then
                RaiseGroupsUsersUpdated(lGroupsUsers)
            End If

        Catch ex As Exception
            RaiseEvent RaiseloggedEventEvent("Failed to update groups users: " & ex.Message, LOG_TYPE.ERROR)
            bSuccess = False
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Builds group-to-reader links by joining rcpperauth to devicesingroup on device group id.
    ''' Each authorization then yields one row per device in its group, along with the direction. A
    ''' partial sync queries only the groups passed in, in blocks. Reader and group lookups come
    ''' from the local database and are loaded lazily on the first fetched row.
    ''' </summary>
    Private Function UpdateGroupsReaders(engine As AccessEngine, bPartial As Boolean, lGroups As List(Of BaseData)) As Boolean

        Dim bSuccess As Boolean = False
        RaiseEvent RaiseloggedEventEvent("Begin Update Groups Readers", LOG_TYPE.DEBUG)
        ' dbconn is passed to GetDataTableBySQL. If it is non-Nothing by the end, the Finally
        ' block closes and disposes it.
        Dim dbconn As DbConnection = Nothing
        Dim dbOpenError As String = ""
        Dim lGroupsReaders As New List(Of BaseData)

        Dim htGroups As Hashtable = Nothing
        Dim htReaders As Hashtable = Nothing


        Dim iCountAll As Integer = 0
        ' The loop runs i from 0 to iBatchSize, so each partial batch holds up to 51 group ids.
        Dim iBatchSize As Integer = 50

        'First catch on short circuiting the partial.
        If bPartial And lGroups.Count = 0 Then
            Return True
        End If

        Try

            'doing the readers and the groups in batches as theres a potentially huge amount of data here
            Dim bLastQuery As Boolean = False
            ' A new ACEQuery is created for every batch. A full sync makes exactly one pass with
            ' an empty where clause, and a partial sync loops until every group is consumed or a
            ' query fails.
            While True
                Using q As New ACEQuery(engine)
                    Dim sGroupsReadersSQL As String = ""
                    If bPartial Then

                        Dim sWhereGroups As String = ""
                        For i = 0 To iBatchSize
                            If iCountAll >= lGroups.Count Then Exit For

                            Dim oGroup As BaseData = lGroups(iCountAll)
                            sWhereGroups &= "'" & Replace(oGroup.external_id, "'", "''") & "',"
                            iCountAll += 1
                        Next

                        sWhereGroups = sWhereGroups.Trim(",")

                        sGroupsReadersSQL = "rc.authid IN (" & sWhereGroups & ")"
                    End If

                    ' This is a LEFT JOIN, so an authorization whose device group has no devices
                    ' still returns a row, with a null devid.
                    Dim ret As API_RETURN_CODES_CS = q.Select("rc.authid, dig.devid, rc.direction", "rcpperauth rc LEFT JOIN devicesingroup dig ON dig.devgroupid=rc.devgroupid ", sGroupsReadersSQL)

                    If ret <> API_RETURN_CODES_CS.API_S_SUCCESS Then
                        bSuccess = False
                        RaiseEvent RaiseloggedEventEvent("Failed to query groups readers. Error message: " & ret.ToString, LOG_TYPE.ERROR)
                    Else
                        ' bSuccess reflects only the latest batch. Because a failure ends the loop
                        ' in a partial sync, reaching the end with True means every batch
                        ' succeeded.
                        bSuccess = True

                        RaiseEvent RaiseloggedEventEvent("Rcpperauth Query Success", LOG_TYPE.DEBUG)
                        Dim iCount As Integer = 0


                        'Doing the lookup tables on the first go round
                        While q.FetchNextRow
                            iCount += 1
                            'always recache readers tables as they could have changed ( even in full sync incase a partial pucked them up)
                            If htGroups Is Nothing Then
                                htGroups = New Hashtable
                                Dim strGroupsSQL As String = "SELECT id, external_id, external_data FROM groups WHERE external_id IS NOT NULL AND deleted_at IS NULL"
                                ' Only groups that are not deleted and that carry an external_id
                                ' are cached, keyed by external_id. A row whose group is not in
                                ' the cache is left for MapGroupsReaders to handle.
                                Dim groupstable As DataTable = g_dbconn.GetDataTableBySQL(strGroupsSQL, dbconn, Nothing, dbOpenError)

                                If Not groupstable Is Nothing AndAlso groupstable.Rows.Count > 0 Then
                                    For Each groupsrow As DataRow In groupstable.Rows
                                        Dim group As New GroupData
                                        group.id = CInt(groupsrow("id"))
                                        group.external_id = CStr(groupsrow("external_id"))
                                        ' A null external_data is stored as the string "-1".
                                        group.external_data = CStr(NullToInteger(groupsrow("external_data"), -1))
                                        htGroups(groupsrow("external_id")) = group

                                    Next

                                End If

                            End If

                            'building a hhashtable of readers for the update
                            If htReaders Is Nothing Then
                                htReaders = New Hashtable
                                ' Readers are cached keyed by external_id, so MapGroupsReaders can
                                ' resolve the devid of each row to a local reader.
                                Dim strReadersSQL As String = "SELECT id, external_id, external_data, external_data_2 FROM readers WHERE external_id IS NOT NULL AND deleted_at IS NULL"
                                Dim readerstable As DataTable = g_dbconn.GetDataTableBySQL(strReadersSQL, dbconn, Nothing, dbOpenError)

                                If Not readerstable Is Nothing AndAlso readerstable.Rows.Count > 0 Then
                                    Dim iReaderId As Integer
                                    For Each readersrow As DataRow In readerstable.Rows
                                        Dim reader As New ReaderData
                                        iReaderId = NullToInteger(readersrow("id"), -1)
                                        reader.id = iReaderId
                                        reader.external_id = NullToString(readersrow("external_id"), "")

                                        'importantly- we are storing the HINST property in EXT_DT_2. if it exists
                                        'on a reader, it means we "own" that reader
                                        reader.external_data_2 = NullToString(readersrow("external_data_2"), "")

                                        'need to split the EXT_DT_2 field out into two parts. If there is a pipe in the ext_dt_2 field string
                                        'then the ext_dt field is gonna be in the ext_dt_2 field
                                        If reader.external_data_2.Contains("|") Then

                                            Dim sData = reader.external_data_2.Split("|")

                                            'Set ext_dt to whatever was after the pipe
                                            Dim sNewExtDataId As String = sData(0)
                                            reader.external_data = sData(1)

                                            reader.external_data_2 = sNewExtDataId

                                        End If

                                        htReaders(readersrow("external_id")) = reader
                                    Next
                                End If

                            End If

                            ' MapGroupsReaders returns Nothing for rows it cannot map, and those
                            ' rows are skipped.
                            Dim groupsreader = MapGroupsReaders(q, htReaders, htGroups)
                            If Not groupsreader Is Nothing Then lGroupsReaders.Add(groupsreader)

                            If iCount Mod 100 = 0 Then
                                RaiseEvent RaiseloggedEventEvent("Downloaded " & iCount & " Groups Readers", LOG_TYPE.DEBUG)
                            End If
                        End While


                    End If

                    ' A partial sync stops on the first failed batch or once every group has been
                    ' consumed. A full sync always stops after its single pass.
                    If bPartial Then
                        If Not bSuccess Then Exit While
                        If iCountAll >= lGroups.Count Then Exit While
                    Else
                        Exit While
                    End If

                End Using
            End While

            ' Unlike UpdateGroupsUsers, both the deletions and the updates are raised only when
            ' every executed query succeeded.
            If bSuccess Then
                If Not bPartial Then
                    Dim lDeletedRecords = GetDeletedRecords("groups_readers", lGroupsReaders)
                    If lDeletedRecords.Count > 0 Then
                        RaiseGroupsReadersRemoved(lDeletedRecords)
                    End If
                Else
                    ' Deletions are limited to links whose parent group is one of the groups that
                    ' were passed in.
                    Dim lDeletedRecords = GetChildDeletedRecords("groups_readers", lGroups, lGroupsReaders, "external_data", True)
                    If lDeletedRecords.Count > 0 Then
                        RaiseGroupsReadersRemoved(lDeletedRecords)
                    End If
                End If

                If lGroupsReaders.Count > 0 Then
                    RaiseGroupsReadersUpdated(lGroupsReaders)
                End If
            End If

        Catch ex As Exception
            RaiseEvent RaiseloggedEventEvent("Failed to update groups readers: " & ex.Message, LOG_TYPE.ERROR)
            bSuccess = False
        Finally
            If Not dbconn Is Nothing Then
                If dbconn.State <> ConnectionState.Closed Then dbconn.Close()
                dbconn.Dispose()
                dbconn = Nothing
            End If

        End Try

        Return bSuccess

    End Function

#End Region


#Region " Timezones "

    ''' <summary>
    ''' Reads time models and raises them as timezones. lTimezones is ByRef, and the caller's list
    ''' receives every mapped record, including anything already in it. Those existing items also
    ''' count toward the deletion comparison and the update event.
    ''' </summary>
    Private Function UpdateTimeZones(engine As AccessEngine, bPartial As Boolean, ByRef lTimezones As List(Of BaseData)) As Boolean

        Dim bSuccess As Boolean = False
        RaiseEvent RaiseloggedEventEvent("Begin Update TimeZones", LOG_TYPE.DEBUG)
        Dim dbconn As DbConnection = Nothing

        Try

            Using q As New ACEQuery(engine)
                Dim sTimeZoneSQL As String = ""

                If bPartial Then
                    ' A partial sync selects only models created or updated after the last-updated
                    ' value stored for the local timezones table. The quotes in that value are
                    ' doubled before it is placed in the literal.
                    Dim sLastUpdated As String = Replace(GetTableLastUpdated("timezones", "external_data"), "'", "''")
                    sTimeZoneSQL = "DATEUPDATED > '" & sLastUpdated & "' OR DATECREATED > '" & sLastUpdated & "'"
                End If

                Dim ret As API_RETURN_CODES_CS = q.Select("*", "timemodels", sTimeZoneSQL)
                If ret <> API_RETURN_CODES_CS.API_S_SUCCESS Then
                    bSuccess = False
                    RaiseEvent RaiseloggedEventEvent("Failed to query timezones. Error message: " & ret.ToString, LOG_TYPE.ERROR)
                Else
                    RaiseEvent RaiseloggedEventEvent("Time Model Query Success", LOG_TYPE.DEBUG)
                    Dim iCount As Integer = 0
                    While q.FetchNextRow

                        iCount += 1
                        Dim timezone = MapTimezones(q)
                        If Not timezone Is Nothing Then lTimezones.Add(timezone)

                        If iCount Mod 100 = 0 Then
                            RaiseEvent RaiseloggedEventEvent("Downloaded " & iCount & " timezones", LOG_TYPE.DEBUG)
                        End If

                    End While

                    ' Deletions need the complete remote set, so they are computed only in a full
                    ' sync. A partial sync never removes timezones.
                    If Not bPartial Then
                        Dim lDeletedRecords = GetDeletedRecords("timezones", lTimezones)
                        If lDeletedRecords.Count > 0 Then
                            RaiseTimezonesRemoved(lDeletedRecords)
                        End If
                    End If

                    If lTimezones.Count > 0 Then
                        RaiseTimezonesUpdated(lTimezones)
                    End If

                    ' Success is set only after the query, the mapping and the events have all
                    ' finished without an exception.
                    bSuccess = True
                End If
            End Using

        Catch ex As Exception
            RaiseEvent RaiseloggedEventEvent("Failed to update timezones: " & ex.Message, LOG_TYPE.ERROR)
            bSuccess = False
        Finally
            If Not dbconn Is Nothing Then
                If dbconn.State <> ConnectionState.Closed Then dbconn.Close()
                dbconn.Dispose()
                dbconn = Nothing
            End If

        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Reads the day models attached to each time model through DMPERTM and expands each joined row
    ''' into timezone interval records. Existing local intervals and timezones are matched by
    ''' external_id. The timezone mapping only sees timezones already present in the local timezones
    ''' table when this runs.
    ''' </summary>
    Private Function UpdateTimeZoneIntervals(engine As AccessEngine, bPartial As Boolean, lTimezones As List(Of BaseData)) As Boolean

        Dim bSuccess As Boolean = False
        RaiseEvent RaiseloggedEventEvent("Begin Update TimeZone Intervals", LOG_TYPE.DEBUG)
        Dim dbconn As DbConnection = Nothing

        Try

            Using q As New ACEQuery(engine)
                Dim sDaymodelSQL As String = ""

                If bPartial Then
                    Dim sLastUpdated As String = Replace(GetTableLastUpdated("timezones", "external_data"), "'", "''")
                    ' The changed-since filter reuses the last-updated value of the timezones
                    ' table rather than that of timezone_intervals.
                    sDaymodelSQL = "DATEUPDATED > '" & sLastUpdated & "' OR DATECREATED > '" & sLastUpdated & "'"
                End If

                ' Each day model carries up to three begin and end pairs, INTERVAL1B/E through
                ' INTERVAL3B/E, which is why one row can map to several intervals.
                Dim ret As API_RETURN_CODES_CS = q.Select("DMPERTM.TMID,DAYMODELSAC.DMID,DAYMODELSAC.NAME,DAYMODELSAC.DESCRIPTION,DAYMODELSAC.INTERVAL1B,DAYMODELSAC.INTERVAL1E,DAYMODELSAC.INTERVAL2B,DAYMODELSAC.INTERVAL2E,DAYMODELSAC.INTERVAL3B,DAYMODELSAC.INTERVAL3E", "DMPERTM LEFT JOIN DAYMODELSAC ON DAYMODELSAC.DMID = DMPERTM.DMID", sDaymodelSQL)
                If ret <> API_RETURN_CODES_CS.API_S_SUCCESS Then
                    bSuccess = False
                    RaiseEvent RaiseloggedEventEvent("Failed to query timezones intervals. Error message: " & ret.ToString, LOG_TYPE.ERROR)

                Else
                    RaiseEvent RaiseloggedEventEvent("Timezone Interval Query Success", LOG_TYPE.DEBUG)

                    ' Existing interval records, keyed by external_id, so MapTimezonesIntervals
                    ' can match incoming intervals to stored ones.
                    Dim htTimezoneIntervalMapping As New Hashtable
                    Dim sTimezoneIntervalQuery As String = "SELECT * FROM timezone_intervals WHERE external_id IS NOT NULL"
                    Dim dtIntervals As DataTable = g_dbconn.GetDataTableBySQL(sTimezoneIntervalQuery)
                    If Not dtIntervals Is Nothing AndAlso dtIntervals.Rows.Count > 0 Then
                        For Each oRow As DataRow In dtIntervals.Rows
                            Dim oDt As New TimezoneIntervalData
                            oDt.Fill(oRow)
                            htTimezoneIntervalMapping(oDt.external_id) = oDt
                        Next
                    End If

                    ' Old mapping for the timezoneintervals
                    Dim htTimezoneMapping As New Hashtable
                    Dim sTimezoneQuery As String = "SELECT id, external_id FROM timezones WHERE external_id IS NOT NULL"
                    Dim dtTimezone As DataTable = g_dbconn.GetDataTableBySQL(sTimezoneQuery)
                    If Not dtTimezone Is Nothing AndAlso dtTimezone.Rows.Count > 0 Then
                        For Each oRow As DataRow In dtTimezone.Rows
                            htTimezoneMapping(oRow("external_id")) = oRow("id")
                        Next
                    End If

                    Dim lTimezoneIntervals As New List(Of BaseData)
                    Dim icount2 As Integer = 0

                    While q.FetchNextRow
                        icount2 += 1
                        'return an array of timezoneintervals
                        Dim lNewTimezoneIntervals = MapTimezonesIntervals(q, htTimezoneMapping, htTimezoneIntervalMapping)
                        If lNewTimezoneIntervals IsNot Nothing AndAlso lNewTimezoneIntervals.Count > 0 Then lTimezoneIntervals.AddRange(lNewTimezoneIntervals)

                        If icount2 Mod 100 = 0 Then
                            RaiseEvent RaiseloggedEventEvent("Downloaded " & icount2 & " timezones", LOG_TYPE.DEBUG)
                        End If
                    End While


                    ' Interval deletions are computed only in a full sync, when every interval has
                    ' been fetched.
                    If Not bPartial Then
                        Dim lDeletedRecords = GetDeletedRecords("timezone_intervals", lTimezoneIntervals)
                        If lDeletedRecords.Count > 0 Then
                            RaiseTimezoneIntervalsRemoved(lDeletedRecords)
                        End If
                    End If

                    If lTimezoneIntervals.Count > 0 Then
                        RaiseTimezoneIntervalsUpdated(lTimezoneIntervals)
                    End If

                    bSuccess = True

                End If

            End Using

        Catch ex As Exception
            RaiseEvent RaiseloggedEventEvent("Failed to update timezones intervals: " & ex.Message, LOG_TYPE.ERROR)
            bSuccess = False
        Finally
            If Not dbconn Is Nothing Then
                If dbconn.State <> ConnectionState.Closed Then dbconn.Close()
                dbconn.Dispose()
                dbconn = Nothing
            End If

        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Mirrors UpdateTimeZones for the specialdays table. The ByRef lHolidays gets every mapped
    ''' holiday added to it, and those records are raised as updated.
    ''' </summary>
    Private Function UpdateHolidays(engine As AccessEngine, bPartial As Boolean, ByRef lHolidays As List(Of BaseData)) As Boolean

        Dim bSuccess As Boolean = False
        RaiseEvent RaiseloggedEventEvent("Begin Update Holidays", LOG_TYPE.DEBUG)
        Dim dbconn As DbConnection = Nothing

        Try

            Using q As New ACEQuery(engine)
                Dim sHolidaySQL As String = ""

                If bPartial Then
                    ' A partial sync selects only special days created or updated after the
                    ' holidays table's last-updated value. The quotes in that value are doubled
                    ' before it is placed in the SQL literal.
                    Dim sLastUpdated As String = Replace(GetTableLastUpdated("holidays", "external_data"), "'", "''")
                    sHolidaySQL = "DATEUPDATED > '" & sLastUpdated & "' OR DATECREATED > '" & sLastUpdated & "'"
                End If

                Dim ret As API_RETURN_CODES_CS = q.Select("*", "specialdays", sHolidaySQL)
                If ret <> API_RETURN_CODES_CS.API_S_SUCCESS Then
                    bSuccess = False
                    RaiseEvent RaiseloggedEventEvent("Failed to query holidays. Error message: " & ret.ToString, LOG_TYPE.ERROR)
                Else
                    RaiseEvent RaiseloggedEventEvent("Special Day Query Success", LOG_TYPE.DEBUG)
                    Dim iCount As Integer = 0
                    While q.FetchNextRow

                        iCount += 1
                        Dim holiday = MapHolidays(q)
                        If Not holiday Is Nothing Then lHolidays.Add(holiday)

                        If iCount Mod 100 = 0 Then
                            RaiseEvent RaiseloggedEventEvent("Downloaded " & iCount & " holidays", LOG_TYPE.DEBUG)
                        End If

                    End While

                    ' A partial sync never removes holidays. Only a full sync compares the local
                    ' holidays against the complete remote set.
                    If Not bPartial Then
                        Dim lDeletedRecords = GetDeletedRecords("holidays", lHolidays)
                        If lDeletedRecords.Count > 0 Then
                            RaiseHolidaysRemoved(lDeletedRecords)
                        End If
                    End If

                    If lHolidays.Count > 0 Then
                        RaiseHolidaysUpdated(lHolidays)
                    End If

                    bSuccess = True

                End If

            End Using

        Catch ex As Exception
            RaiseEvent RaiseloggedEventEvent("Failed to update holidays: " & ex.Message, LOG_TYPE.ERROR)
            bSuccess = False
        Finally
            If Not dbconn Is Nothing Then
                If dbconn.State <> ConnectionState.Closed Then dbconn.Close()
                dbconn.Dispose()
                dbconn = Nothing
            End If

        End Try

        Return bSuccess

    End Function

#End Region

#Region "Pictures"


    ''' <summary>
    ''' Downloads one JPEG per user through GetPicture and raises the mapped pictures in a single
    ''' batch at the end. bSuccess is never set to False, so this always returns True, and a failed
    ''' download for one user is only logged.
    ''' </summary>
    Private Function UpdatePictures(bPartial As Boolean, lUsers As List(Of BaseData)) As Boolean

        RaiseEvent RaiseloggedEventEvent("Updating Pictures", LOG_TYPE.DEBUG)
        Dim bSuccess As Boolean = True

        Dim lPictureData As New List(Of BaseData)
        Dim lUserIds As New List(Of String)

        ' A partial sync fetches pictures only for the users passed in. A full sync fetches them
        ' for every local user that has an external_id and is not deleted.
        If bPartial Then
            For Each oUser As BaseData In lUsers
                lUserIds.Add(oUser.external_id)
            Next
        Else
            ' Get the ids to hammer.
            Dim sSQL As String = "Select external_id FROM users WHERE deleted_at Is NULL And external_id Is Not NULL"
            Dim sError As String = ""
            ' If the query returns no rows or Nothing, lUserIds stays empty. No pictures are
            ' fetched and no event is raised.
            Dim dtUsers As DataTable = g_dbconn.GetDataTableBySQL(sSQL, Nothing, Nothing, sError)
            If Not dtUsers Is Nothing AndAlso dtUsers.Rows.Count > 0 Then
                For Each oUserRow As DataRow In dtUsers.Rows
                    lUserIds.Add(NullToString(oUserRow("external_id"), ""))
                Next
            End If
        End If


        Dim lc As Integer = 0
        For Each oID As String In lUserIds

            ' Progress is logged before each fetch, at 0, 100, 200 and so on, so the first message
            ' reads "Pulled 0/N".
            If (lc Mod 100 = 0) Then RaiseEvent RaiseloggedEventEvent("Pulled " & lc & "/" & lUserIds.Count & " pictures", LOG_TYPE.DEBUG)

            ' Example: an external id of 123 fetches m_sPictureURL followed by "123.jpg", so
            ' m_sPictureURL must already end with any separator it needs.
            Dim sPictureLocation As String = m_sPictureURL & oID & ".jpg"
            Dim t As Task(Of Byte()) = GetPicture(sPictureLocation)

            Dim iCount As Integer = 0
            ' The task is polled every 50 ms, so pictures are fetched one at a time on this
            ' thread.
            While Not t.IsCompleted And Not t.IsCanceled
                Threading.Thread.Sleep(50)
                iCount += 1
            End While

            Try
                ' If the task faulted or was cancelled, reading Result throws. The Catch below
                ' logs the error and moves on to the next user.
                Dim Picture As Byte() = t.Result
                ' A picture must have more than one byte. A Nothing or single-byte result is
                ' treated as missing.
                If (Not Picture Is Nothing) AndAlso (Picture.Length > 1) Then
                    Dim oPicture As BaseData = MapPicture(Picture, oID)

                    If Not oPicture Is Nothing Then
                        lPictureData.Add(oPicture)
                    End If
                Else
                    RaiseEvent RaiseloggedEventEvent("Picture Is nothing.  User external Id- " & oID, LOG_TYPE.DEBUG)
                End If

            Catch ex As Exception
                RaiseEvent RaiseloggedEventEvent("Error Getting picture. User external Id- " & oID & " Error: " & ex.Message, LOG_TYPE.DEBUG)
            End Try

            lc += 1

        Next

        If Not lPictureData Is Nothing AndAlso lPictureData.Count > 0 Then
            RaisePicturesUpdated(lPictureData)
        End If

        Return bSuccess

    End Function

#End Region

End Class
