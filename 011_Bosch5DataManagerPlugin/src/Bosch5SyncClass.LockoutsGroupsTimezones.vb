' Pulls lockouts, authorizations, authorization-to-person links, authorization-to-reader links and
' time models from the access engine through ACEQuery. Lockouts are written straight into the
' local BADGES table. Every other kind is mapped into model records and handed on by raising the
' class's removed and updated events. Partial runs of groups and timezones filter on a
' last-updated value read from the local table. Partial runs of the link syncs take a parent list
' from the caller and query it in batches. Full runs read everything and ask GetDeletedRecords for
' local rows the engine no longer returns.
Imports System.Net
Imports System.Threading
Imports Ralvaria.Utilities

Imports W32_ACEInterface
Imports System.Data.Common
Imports System.Net.Http

Partial Public Class Bosch5SyncClass

#Region "Generic lockout sync"
    ''' <summary>
    ''' Marks local badges of people locked out today with "LOCKOUT:&lt;cause&gt;" and clears that
    ''' mark from badges whose lockout no longer appears. Returns False, changing no badge, if the
    ''' lockout query fails, and False if any database step throws.
    ''' </summary>
    Private Function UpdateLockedOutBadges(ByRef engine As AccessEngine) As Boolean

        ' The result starts True and only a failed lockout query or a caught exception turns it
        ' False; the begin and end log lines bracket every path except the early exit on a failed
        ' query.
        UpdateLockedOutBadges = True
        RaiseLoggedEvent("Begin Update Lockouts", Logging.LOG_TYPE.VERBOSE)
        ' These three columns are what LockoutData reads from the current row; PERSID becomes the
        ' matching key against a badge's external_data_2 and CAUSEOFLOCK the text stored after
        ' "LOCKOUT:".
        Dim sArgs As String = "LOCKID, PERSID, CAUSEOFLOCK"
        Dim sTable As String = "LOCKOUTS"
        ' The date is an eight-digit year-month-day string, quoted as in the card query's lockout
        ' test, so comparing it with LOCKEDFROM and LOCKEDUNTIL keeps day order.
        Dim today As String = Format(Now, "yyyyMMdd")
        ' Both bounds are inclusive, so a lockout whose LOCKEDFROM or LOCKEDUNTIL equals today's
        ' string is treated as active today.
        Dim sWhere As String = String.Format("LOCKEDFROM <= '{0}' AND LOCKEDUNTIL >= '{1}'", today, today)
        Try
            Dim persids As New List(Of LockoutData)
            ' persidsToLockout maps PERSID to cause for lookups, while persids keeps every row in
            ' query order for batching; with a duplicate PERSID the later row's cause overwrites
            ' the earlier one, and the list holds both.
            Dim persidsToLockout As New Hashtable
            Dim rc As API_RETURN_CODES_CS
            Using qv As New ACEQuery(engine)
                RaiseLoggedEvent("Querying Todays Lockouts: SELECT " & sArgs & " FROM " & sTable & " WHERE " & sWhere, Logging.LOG_TYPE.DEBUG)
                rc = qv.Select(sArgs, sTable, sWhere)
                If rc <> API_RETURN_CODES_CS.API_S_SUCCESS Then
                    UpdateLockedOutBadges = False
                    RaiseLoggedEvent("Failed to query Lockouts. Error message: " & rc.ToString, Logging.LOG_TYPE.CRITICAL)
                    Exit Function
                Else
                    UpdateLockedOutBadges = True
                    RaiseLoggedEvent("Lockout Query Success", Logging.LOG_TYPE.DEBUG)
                End If
                Dim count As Integer = 0
                ' Each fetched row is wrapped in a LockoutData built from the query's current
                ' position, so it must be read before the next FetchNextRow moves on.
                Do While qv.FetchNextRow()
                    count += 1
                    Dim lock As New LockoutData(qv)
                    persidsToLockout(lock.PERSID) = lock.CAUSEOFLOCK
                    persids.Add(lock)
                Loop
            End Using
            Dim toClear As List(Of Ralvaria.Models.BadgeData)
            ' This clearing pass looks only at live badges that already carry a lockout mark and
            ' have an external_id.
            Dim dr As DataRowCollection = g_dbconn.GetDataRowsBySQL("SELECT * FROM BADGES where invalid LIKE 'LOCKOUT:%' and deleted_at IS NULL and external_id IS NOT NULL", Nothing, Nothing, "")
            toClear = New List(Of Ralvaria.Models.BadgeData)
            If dr IsNot Nothing AndAlso dr.Count > 0 Then
                For Each row As DataRow In dr
                    Dim sLockoutKey As String = modGeneral.NullToString(row("external_data_2"), "")
                    ' A badge whose PERSID is still in today's set keeps its mark and its stored
                    ' cause as they are; only badges whose key is missing are reset to an empty
                    ' invalid value.
                    If Not persidsToLockout.ContainsKey(sLockoutKey) Then
                        g_dbconn.ExecuteNonQuery("UPDATE BADGES set invalid='', updated_at=NOW() WHERE deleted_at IS NULL AND id=" & modGeneral.NullToString(row("id"), ""), "", Nothing, Nothing)
                    End If
                Next
            End If
            ' PERSIDs go into IN lists of at most 50, because the inner loop runs 0 To 49; for
            ' example 120 lockouts give batches of 50, 50 and 20.
            Dim index As Integer = 0
            Do While index < persids.Count
                Dim selectstring As String = ""
                For bcount = 0 To 49
                    If index >= persids.Count Then
                        Exit For
                    End If
                    Dim lock As LockoutData = persids(index)
                    ' Single quotes are doubled inside each quoted value, so a PERSID of O'B
                    ' becomes 'O''B' in the list.
                    selectstring &= "'" & Replace(lock.PERSID, "'", "''") & "',"
                    index = index + 1
                Next
                ' The outer loop only runs while unread lockouts remain, so each batch has at
                ' least one value and the trailing comma is the only one removed.
                selectstring = selectstring.TrimEnd(",")
                ' Only badges not already marked are picked up; under SQL's NULL rules a badge
                ' whose invalid column is NULL is not matched by NOT LIKE and is skipped.
                dr = g_dbconn.GetDataRowsBySQL("SELECT * FROM badges WHERE deleted_at IS NULL AND invalid NOT LIKE 'LOCKOUT:%'  AND external_data_2 IN (" & selectstring & ")", Nothing, Nothing, "")
                If dr IsNot Nothing AndAlso dr.Count > 0 Then
                    For Each row As DataRow In dr
                        ' The cause is looked up by the badge's own external_data_2, and the
                        ' invalid = '' condition leaves any badge carrying some other invalid
                        ' value unchanged.
                        g_dbconn.ExecuteNonQuery("UPDATE BADGES set invalid='LOCKOUT:" & Replace(CStr(persidsToLockout(modGeneral.NullToString(row("external_data_2"), ""))), "'", "''") & "', updated_at=NOW() WHERE invalid = '' AND deleted_at IS NULL AND id=" & modGeneral.NullToString(row("id"), ""), "", Nothing, Nothing)
                    Next
                End If

            Loop
        Catch e As Exception
            RaiseLoggedEvent("Error Updating Lockouts: " & GetExceptionText(e, 25), Logging.LOG_TYPE.CRITICAL)
            ' The end-of-run log line is still written after an exception, because it sits after
            ' the Try block.
            UpdateLockedOutBadges = False
        End Try
        RaiseLoggedEvent("End Update Lockouts", Logging.LOG_TYPE.VERBOSE)

    End Function
#End Region
#Region "Partial downloads"

#End Region
    ''' <summary>
    ''' Returns child rows in a local table whose parent column holds one of the given parent
    ''' external_ids but whose external_id is absent from lstData. For example, with parents A and
    ''' B, local children x, y and z and lstData holding x and z, the result is a single record for
    ''' y carrying only its external_id.
    ''' </summary>
    Function GetChildDeletedRecordsF(sTable As String,
                         lstParentRecords As List(Of Ralvaria.Models.BaseData),
                         lstData As List(Of Ralvaria.Models.BaseData),
                         sParentFieldMapping As String,
                         bParentFieldQuotes As Boolean,
                         Optional bCheckDeletedAt As Boolean = True,
                         Optional conn As DbConnection = Nothing) As List(Of Ralvaria.Models.BaseData)
        Dim lst As New List(Of Ralvaria.Models.BaseData)
        ' With no mapping column or no parents there is nothing to filter on, so an empty list is
        ' returned and no query with an empty IN list is built.
        If String.IsNullOrEmpty(sParentFieldMapping) OrElse lstParentRecords Is Nothing OrElse lstParentRecords.Count = 0 Then Return lst

        ' Build parent ID list
        Dim parentIds As String = ""
        For Each r In lstParentRecords
            ' With quoting on, each id is wrapped in single quotes with inner quotes doubled, as
            ' in 'A','B'; with quoting off, ids go in raw, as in 12,15, which suits numeric parent
            ' columns.
            parentIds &= IIf(bParentFieldQuotes, "'", "") & IIf(bParentFieldQuotes, Replace(r.external_id, "'", "''"), r.external_id) & IIf(bParentFieldQuotes, "'", "") & ","
        Next
        parentIds = parentIds.TrimEnd(",")

        ' Build query
        Dim selectstring As String = "SELECT id, external_id from " & sTable & " WHERE external_id is not null AND external_id <> '' AND " & sParentFieldMapping & " IN (" & parentIds & ")"
        If bCheckDeletedAt Then
            selectstring &= " AND deleted_at IS NULL "
        End If
        RaiseLoggedEvent("DB Query for deleted records: " & selectstring, Logging.LOG_TYPE.DEBUG)

        ' Query DB
        Dim existingIds As New HashSet(Of String)
        Dim sErr As String = ""
        ' When the query yields Nothing, the method returns an empty list, so a failed lookup
        ' reports no deletions rather than treating every child as deleted.
        Dim drs As DataRowCollection = g_dbconn.GetDataRowsBySQL(selectstring, conn, Nothing, sErr)

        If drs IsNot Nothing Then
            ' Null entries in lstData are skipped; the set holds only the external_ids the engine
            ' returned.
            For Each item In lstData
                If item IsNot Nothing Then
                    existingIds.Add(item.external_id)
                End If
            Next

            ' Check if returned record from DB are present in Access DB
            For Each row As DataRow In drs
                If Not existingIds.Contains(CStr(row("external_id"))) Then ' If not found, queue a deleted record
                    lst.Add(New Ralvaria.Models.BaseData With {.external_id = CStr(row("external_id"))})
                End If
            Next
        End If

        Return lst
    End Function

    ''' <summary>
    ''' Appends mapped authorizations to the caller's lGroups, so any items already in the list are
    ''' also included in the deletion check and the updated event. Returns True only when the engine
    ''' query succeeded and nothing threw.
    ''' </summary>
    Private Function UpdateGroups(ByRef engine As AccessEngine, bPartial As Boolean, ByRef lGroups As List(Of Ralvaria.Models.BaseData), htTimezoneLookup As Hashtable) As Boolean
        UpdateGroups = False
        RaiseLoggedEvent("Begin Update Groups", Logging.LOG_TYPE.VERBOSE)
        Dim conn As DbConnection = Nothing
        Dim sErr As String = ""

        Try
            Using qv As New ACEQuery(engine)
                Dim rc As API_RETURN_CODES_CS
                Dim sWhere = ""
                If bPartial Then
                    ' The cut-off is the last-updated value GetTableLastUpdated reports for the
                    ' groups table's external_data_2 column, inserted as a quoted string.
                    Dim lastUpdated As String = GetTableLastUpdated("groups", "external_data_2")

                    ' The OR pair is parenthesised, so the clause stays a single condition: a row
                    ' created or changed after the cut-off qualifies.
                    sWhere = "(DATEUPDATED > '" & lastUpdated & "' OR DATECREATED > '" & lastUpdated & "')"
                End If
                rc = qv.Select("*", "Authorizations", sWhere)
                If rc = API_RETURN_CODES_CS.API_S_SUCCESS Then
                    RaiseLoggedEvent("Authorization Query Success", Logging.LOG_TYPE.VERBOSE)
                    Dim count As Integer = 0
                    Do While qv.FetchNextRow()
                        count += 1
                        ' MapGroups may return Nothing for a row, and such rows are left out of
                        ' lGroups while still counting toward the progress total.
                        Dim g As Ralvaria.Models.BaseData = MapGroups(qv, htTimezoneLookup)
                        If g IsNot Nothing Then
                            lGroups.Add(g)
                        End If
                        If count Mod 100 = 0 Then
                            RaiseLoggedEvent("Downloaded " & count & " groups", Logging.LOG_TYPE.INFORMATION)
                        End If
                    Loop
                    ' Removal detection runs only on a full read, when lGroups holds every
                    ' authorization the engine returned.
                    If Not bPartial Then
                        Dim lDeleted As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords.Invoke("groups", lGroups)
                        If lDeleted.Count > 0 Then
                            ' Removals are raised before updates, and each event fires only when
                            ' its list is non-empty.
                            RaiseGroupsRemoved(lDeleted)
                        End If
                    End If
                    If lGroups.Count > 0 Then
                        RaiseGroupsUpdated(lGroups)
                    End If
                    UpdateGroups = True
                Else
                    UpdateGroups = False
                    RaiseLoggedEvent("Failed to query groups. Error message: " & rc.ToString(), Logging.LOG_TYPE.CRITICAL)
                End If
            End Using
        Catch e As Exception
            RaiseLoggedEvent("Failed to update groups: " & e.Message, Logging.LOG_TYPE.CRITICAL)
            UpdateGroups = False
        Finally
            If conn IsNot Nothing Then
                If conn.State <> 0 Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Collects authorization links for users from AUTHPERPERSON and, for visitors, AUTHPERVISITOR,
    ''' raises removals and then updates, and returns False if any engine query failed or an
    ''' exception was caught.
    ''' </summary>
    Private Function UpdateGroupsUsers(ByRef engine As AccessEngine, bPartial As Boolean, lUsers As List(Of Ralvaria.Models.BaseData), _
                                       htGroupsLookup As Hashtable, htUserLookup As Hashtable) As Boolean
        UpdateGroupsUsers = True
        RaiseLoggedEvent("Begin Update Groups Users", Logging.LOG_TYPE.VERBOSE)
        Dim sWhere As String = ""
        ' A partial run with no changed users has nothing to fetch and reports success without
        ' opening a query.
        If bPartial And lUsers.Count = 0 Then
            Return True
        End If
        Try
            Dim lGroupsUsers As New List(Of Ralvaria.Models.BaseData)
            Using qv As New ACEQuery(engine)
                Dim rc As API_RETURN_CODES_CS
                Dim sPWhere As String = ""
                Dim sVWhere As String = ""
                Dim sPids As String = ""
                Dim sVids As String = ""
                Dim iCurrentIdx As Integer = 0
                Dim iSelectBatchSize As Integer = 100
                Dim iGroupsUsersFound As Integer = 0
                Do While iCurrentIdx < lUsers.Count
                    If bPartial Then
                        sPids = ""
                        sVids = ""
                        ' The range 0 To iSelectBatchSize is inclusive, so each partial batch
                        ' takes up to 101 users; 250 users give batches of 101, 101 and 48.
                        For uc As Integer = 0 To iSelectBatchSize
                            If iCurrentIdx >= lUsers.Count Then Exit For
                            ' Each list item is converted to UserData; an item of another type
                            ' throws, is caught below, and makes the whole call return False.
                            Dim u As Ralvaria.Models.UserData = lUsers.Item(iCurrentIdx)
                            ' Visitors and persons are kept in separate id lists, because their
                            ' links live in different engine tables.
                            If u.is_visitor Then
                                sVids = sVids & "'" & Replace(u.external_id, "'", "''") & "',"
                            Else
                                sPids = sPids & "'" & Replace(u.external_id, "'", "''") & "',"
                            End If
                            iCurrentIdx = iCurrentIdx + 1
                        Next
                        sVids = sVids.Trim(",")
                        sPids = sPids.Trim(",")
                        sPWhere = "persid IN (" & sPids & ")"
                        sVWhere = "persid IN (" & sVids & ")"
                    Else
                        ' In a full run the index jumps to the end, so the loop body runs once
                        ' with empty where clauses and reads every row of both tables.
                        iCurrentIdx = lUsers.Count
                    End If
                    ' A partial batch holding only visitors skips the person query, so no empty IN
                    ' list is sent; the visitor query below follows the same rule.
                    If Not bPartial OrElse Not String.IsNullOrEmpty(sPids) Then

                        RaiseLoggedEvent("AuthPerPerson Query : " & sPWhere, Logging.LOG_TYPE.DEBUG)
                        rc = qv.Select("ID, PERSID, AUTHID", "authperperson", sPWhere)

                        If rc = API_RETURN_CODES_CS.API_S_SUCCESS Then
                            RaiseLoggedEvent("AuthPerPerson Query Success", Logging.LOG_TYPE.VERBOSE)
                            ' Lookups the caller passed as Nothing are loaded from local mappings
                            ' on the first successful query; the parameters are ByVal, so these
                            ' loaded tables stay within this call.
                            If htGroupsLookup Is Nothing Then
                                htGroupsLookup = GetTableMappingsIntoHashTable.Invoke("groups")
                            End If
                            If htUserLookup Is Nothing Then
                                htUserLookup = GetTableMappingsIntoHashTable.Invoke("users")
                            End If
                            Do While qv.FetchNextRow
                                iGroupsUsersFound += 1
                                Dim ug As Ralvaria.Models.BaseData = MapGroupsUsers(qv, htUserLookup, htGroupsLookup)
                                If ug IsNot Nothing Then
                                    lGroupsUsers.Add(ug)
                                End If
                                If iGroupsUsersFound Mod 100 = 0 Then
                                    RaiseLoggedEvent("Downloaded " & iGroupsUsersFound & " AuthorizationsPerPerson", Logging.LOG_TYPE.INFORMATION)
                                End If
                            Loop
                        Else
                            ' A failed query marks the result False but does not stop the loop, so
                            ' later batches and the visitor query still run.
                            UpdateGroupsUsers = False
                            RaiseLoggedEvent("Failed to query AuthPerPerson for groups_users. Error message: " & rc.ToString, Logging.LOG_TYPE.CRITICAL)
                        End If
                    End If

                    If Not bPartial OrElse Not String.IsNullOrEmpty(sVids) Then
                        RaiseLoggedEvent("AuthPerVisitor Query : " & sVWhere, Logging.LOG_TYPE.DEBUG)
                        rc = qv.Select("ID, PERSID, AUTHID", "AUTHPERVISITOR", sVWhere)
                        If rc = API_RETURN_CODES_CS.API_S_SUCCESS Then
                            RaiseLoggedEvent("AuthPerVisitor Query Success", Logging.LOG_TYPE.VERBOSE)
                            If htGroupsLookup Is Nothing Then
                                htGroupsLookup = GetTableMappingsIntoHashTable.Invoke("groups")
                            End If
                            If htUserLookup Is Nothing Then
                                htUserLookup = GetTableMappingsIntoHashTable.Invoke("users")
                            End If
                            Do While qv.FetchNextRow
                                iGroupsUsersFound += 1
                                Dim ug As Ralvaria.Models.BaseData = MapGroupsUsers(qv, htUserLookup, htGroupsLookup)
                                If ug IsNot Nothing Then
                                    lGroupsUsers.Add(ug)
                                End If
                                If iGroupsUsersFound Mod 100 = 0 Then
                                    RaiseLoggedEvent("Downloaded " & iGroupsUsersFound & " AuthorizationsPerPerson", Logging.LOG_TYPE.INFORMATION)
                                End If
                            Loop
                        Else
                            UpdateGroupsUsers = False
                            RaiseLoggedEvent("Failed to query AuthPerVisitor for groups_users. Error message: " & rc.ToString, Logging.LOG_TYPE.CRITICAL)

                        End If
                    End If

                Loop
            End Using

            ' The flag is False if any query failed, and deletions are worked out only while it is
            ' True.
            If UpdateGroupsUsers Then
                If bPartial Then
                    ' In partial mode, deletions are looked for only among groups_users rows whose
                    ' external_data matches one of the given users, with ids quoted.
                    Dim lDeleted As List(Of Ralvaria.Models.BaseData) = GetChildDeletedRecords.Invoke("groups_users", lUsers, lGroupsUsers, "external_data", True)
                    If lDeleted.Count > 0 Then
                        RaiseGroupsUsersRemoved(lDeleted)
                    End If
                Else
                    Dim lDeleted As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords.Invoke("groups_users", lGroupsUsers)
                    If lDeleted.Count > 0 Then
                        RaiseGroupsUsersRemoved(lDeleted)
                    End If
                End If
            End If

            ' Collected links are raised as updated even when some query failed, because this step
            ' sits outside the success check.
            If lGroupsUsers.Count > 0 Then
                RaiseGroupsUsersUpdated(lGroupsUsers)
            End If

        Catch e As Exception
            RaiseLoggedEvent("Failed to update groups users: " & e.Message, Logging.LOG_TYPE.CRITICAL)
            UpdateGroupsUsers = False
        End Try
    End Function
    ''' <summary>
    ''' Collects authorization-to-reader links by joining RCPPERAUTH to DEVICESINGROUP, maps them
    ''' against local groups and readers, and raises removals and then updates only when querying
    ''' succeeded.
    ''' </summary>
    Private Function UpdateGroupsReaders(engine As AccessEngine, bPartial As Boolean, lGroups As List(Of Ralvaria.Models.BaseData)) As Boolean
        UpdateGroupsReaders = False
        RaiseLoggedEvent("Begin Update Groups Readers", Logging.LOG_TYPE.VERBOSE)
        Dim conn As DbConnection = Nothing
        Dim sErr As String = ""
        Dim lGroupsReaders As New List(Of Ralvaria.Models.BaseData)
        Dim htGroups As Hashtable = Nothing
        Dim htReaders As Hashtable = Nothing
        Dim currentidx As Integer = 0
        ' The inclusive range 0 To selectbatchsize takes up to 51 groups per batch, so 120 groups
        ' give batches of 51, 51 and 18.
        Dim selectbatchsize As Integer = 50
        If bPartial And lGroups.Count = 0 Then
            Return True
        End If

        Try
            ' Each pass opens a new ACEQuery; leaving through Exit Do or Continue Do ends the
            ' Using block and disposes that query before the next pass.
            Do
                Using qv As New ACEQuery(engine)
                    Dim rc As API_RETURN_CODES_CS
                    Dim sWhere As String = ""
                    If bPartial Then
                        Dim sGroupids As String = ""
                        For i = 0 To selectbatchsize
                            If currentidx >= lGroups.Count Then Exit For
                            Dim g As Ralvaria.Models.BaseData = lGroups.Item(currentidx)
                            sGroupids &= "'" & Replace(g.external_id, "'", "''") & "',"
                            currentidx += 1
                        Next

                        sGroupids = sGroupids.Trim(",")
                        sWhere = "rc.authid IN (" & sGroupids & ")"
                    End If
                    ' The LEFT JOIN keeps authorizations whose device group has no devices, so
                    ' dig.devid can be NULL in a returned row.
                    rc = qv.Select("rc.authid, dig.devid, rc.direction", "rcpperauth rc LEFT JOIN devicesingroup dig ON dig.devgroupid=rc.devgroupid ", sWhere)
                    If rc <> API_RETURN_CODES_CS.API_S_SUCCESS Then
                        UpdateGroupsReaders = False
                        RaiseLoggedEvent("Failed to query groups readers. Error message: " & rc.ToString(), Logging.LOG_TYPE.CRITICAL)
                    Else
                        UpdateGroupsReaders = True
                        RaiseLoggedEvent("Rcpperauth Query Success", Logging.LOG_TYPE.VERBOSE)
                        Dim affectedcount As Integer = 0
                        Do While qv.FetchNextRow()
                            affectedcount += 1
                            ' Both lookups are filled on the first fetched row and reused for
                            ' every later batch; when no row is fetched, neither is ever loaded.
                            If htGroups Is Nothing Then
                                htGroups = New Hashtable
                                Dim gsql As String = "SELECT id, external_id, external_data FROM groups WHERE external_id IS NOT NULL AND deleted_at IS NULL"
                                Dim gdt As DataTable = g_dbconn.GetDataTableBySQL(gsql, conn, Nothing, sErr)
                                If gdt IsNot Nothing Then
                                    If gdt.Rows.Count > 0 Then
                                        For Each row As DataRow In gdt.Rows
                                            Dim grp As New Ralvaria.Models.GroupData
                                            grp.id = row("id")
                                            grp.external_id = CStr(row("external_id"))
                                            ' A null external_data becomes -1, so a group with no
                                            ' stored value can be told apart.
                                            grp.external_data = NullToInteger(row("external_data"), -1)
                                            htGroups(row("external_id")) = grp
                                        Next
                                    End If
                                End If
                            End If
                            If htReaders Is Nothing Then
                                htReaders = New Hashtable
                                Dim rsql As String = "SELECT id, external_id, external_data, external_data_2 FROM readers WHERE external_id IS NOT NULL AND deleted_at IS NULL"
                                Dim rdt As DataTable = g_dbconn.GetDataTableBySQL(rsql, conn, Nothing, sErr)
                                If rdt IsNot Nothing Then
                                    If rdt.Rows.Count > 0 Then
                                        For Each row As DataRow In rdt.Rows
                                            Dim rdr As New Ralvaria.Models.ReaderData
                                            rdr.id = NullToInteger(row("id"), -1)
                                            rdr.external_id = NullToString(row("external_id"), "")
                                            rdr.external_data_2 = NullToString(row("external_data_2"), "")
                                            ' A value such as "R1|5" is split so that
                                            ' external_data_2 becomes "R1" and external_data
                                            ' becomes "5"; any parts after the second are ignored.
                                            If rdr.external_data_2.Contains("|") Then
                                                Dim split As String() = rdr.external_data_2.Split("|")
                                                Dim reader As String = split(0)
                                                rdr.external_data = split(1)
                                                rdr.external_data_2 = reader
                                            End If
                                            htReaders(row("external_id")) = rdr
                                        Next
                                    End If
                                End If
                            End If
                            Dim lr As Ralvaria.Models.BaseData = MapGroupsReaders(qv, htReaders, htGroups)
                            If lr IsNot Nothing Then
                                lGroupsReaders.Add(lr)
                            End If
                            If affectedcount Mod 100 = 0 Then
                                RaiseLoggedEvent("Downloaded " & affectedcount & " Groups Readers", Logging.LOG_TYPE.INFORMATION)
                            End If
                        Loop
                    End If
                    ' A partial run stops at the first failed batch and otherwise continues while
                    ' groups remain; a full run always leaves after its single pass.
                    If bPartial Then
                        If Not UpdateGroupsReaders Then Exit Do
                        If currentidx < lGroups.Count Then Continue Do
                    End If
                    Exit Do
                End Using
            Loop
            ' The flag reflects the last pass, so removals and updates are raised only when that
            ' pass succeeded.
            If UpdateGroupsReaders Then
                If Not bPartial Then
                    Dim lDeleted As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords.Invoke("groups_readers", lGroupsReaders)
                    If lDeleted.Count > 0 Then
                        RaiseGroupsReadersRemoved(lDeleted)
                    End If
                Else
                    ' In partial mode, removal detection is limited to groups_readers rows whose
                    ' external_data matches one of the given groups, with ids quoted.
                    Dim lDeleted As List(Of Ralvaria.Models.BaseData) = GetChildDeletedRecords.Invoke("groups_readers", lGroups, lGroupsReaders, "external_data", True)
                    If lDeleted.Count > 0 Then
                        RaiseGroupsReadersRemoved(lDeleted)
                    End If
                End If

                If lGroupsReaders.Count > 0 Then
                    RaiseGroupsReadersUpdated(lGroupsReaders)
                End If
            End If

        Catch e As Exception
            RaiseLoggedEvent("Failed to update groups readers: " & e.Message, Logging.LOG_TYPE.CRITICAL)
            UpdateGroupsReaders = False
        Finally
            If conn IsNot Nothing Then
                If conn.State <> 0 Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads time models from the engine, mapped into timezone records and appended to the caller's
    ''' lTimezones. Follows the same pattern as UpdateGroups: a partial run filters on the last
    ''' update, removals are found only on a full run, and removals are raised before updates.
    ''' </summary>
    Private Function UpdateTimeZones(engine As AccessEngine, bPartial As Boolean, ByRef lTimezones As List(Of Ralvaria.Models.BaseData)) As Boolean
        UpdateTimeZones = False
        RaiseLoggedEvent("Begin Update TimeZones", Logging.LOG_TYPE.VERBOSE)
        Dim conn As DbConnection = Nothing
        Dim sErr As String = ""

        Try
            Using qv As New ACEQuery(engine)
                Dim date_now = Date.Now
                Dim rc As API_RETURN_CODES_CS
                Dim sWhere = ""
                If bPartial Then
                    ' Unlike groups, the cut-off for timezones comes from the local table's
                    ' external_data column.
                    Dim lastUpdated As String = GetTableLastUpdated("timezones", "external_data")

                    ' Only one condition is present here, so the unparenthesised OR pair selects
                    ' rows created or changed after the cut-off.
                    sWhere = "DATEUPDATED > '" & lastUpdated & "' OR DATECREATED > '" & lastUpdated & "'"
                End If
                rc = qv.Select("*", "timemodels", sWhere)
                If rc = API_RETURN_CODES_CS.API_S_SUCCESS Then
                    RaiseLoggedEvent("Time Model Query Success", Logging.LOG_TYPE.VERBOSE)
                    Dim count As Integer = 0
                    Do While qv.FetchNextRow()
                        count += 1
                        ' MapTimezones needs no lookup table, and rows it maps to Nothing are
                        ' dropped from the list.
                        Dim t As Ralvaria.Models.BaseData = MapTimezones(qv)
                        If t IsNot Nothing Then
                            lTimezones.Add(t)
                        End If
                        If count Mod 100 = 0 Then
                            RaiseLoggedEvent("Downloaded " & count & " timezones", Logging.LOG_TYPE.INFORMATION)
                        End If
                    Loop
                    ' Deletions are derived only on a full read, when lTimezones holds every time
                    ' model returned.
                    If Not bPartial Then
                        Dim lDeleted As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords.Invoke("timezones", lTimezones)
                        If lDeleted.Count > 0 Then
                            RaiseTimezonesRemoved(lDeleted)
                        End If
                    End If
                    If lTimezones.Count > 0 Then
                        RaiseTimezonesUpdated(lTimezones)
                    End If
                    UpdateTimeZones = True
                Else
                    UpdateTimeZones = False
                    RaiseLoggedEvent("Failed to query timezones. Error message: " & rc.ToString(), Logging.LOG_TYPE.CRITICAL)
                End If
            End Using
        Catch e As Exception
            RaiseLoggedEvent("Failed to update timezones: " & e.Message, Logging.LOG_TYPE.CRITICAL)
            UpdateTimeZones = False
        Finally
            If conn IsNot Nothing Then
                If conn.State <> 0 Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try

    End Function

End Class
