' Pulls doors, persons, cards, lockouts and authorizations from the access engine through ACEQuery
' and reconciles them with the local database reached through g_dbconn, reporting results by
' raising updated and removed events. Each Update function does either a full pull or a partial
' pull. After a full pull, GetDeletedRecords compares the fetched list with local rows to find
' removals. A partial pull is filtered by GetTableLastUpdated, which reads the newest sync stamp
' stored in a local column. UpdateUsers appends to a list the caller owns, and UpdateBadges takes
' a user list whose external ids it batches into its card queries. UpdateLockedOutBadges writes
' lockout state straight into the local badges table instead of raising events.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Windows.Forms
Imports BoschDataManagerPlugin.BoschSyncClass
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities.WindowsNativeMethods
Imports cAlarmDeviceMapping = DataManagerBase.modCIDDeviceMapping.cAlarmDeviceMapping

Partial Public Class BoschSyncClass

#Region "Abstract Stuff"
#End Region

#Region "UpdateDoors"
    ''' <summary>
    ''' Returns True only when the devicegroups query succeeds and the rows are processed without
    ''' exception; a failed query or any exception is logged and yields False. Doors are gathered
    ''' into one list so the removal diff and the single DoorsUpdated event both see the whole
    ''' result set.
    ''' </summary>
    Private Function UpdateDoors(ByRef engine As AccessEngine, bPartial As Boolean, htZones As Hashtable) As Boolean
        Dim bResult As Boolean = False
        Dim sMsg As String = ""
        RaiseLoggedEvent("Begin Update Doors", LOG_TYPE.DEBUG)
        Dim listDoors As New List(Of BaseData)
        Try
            Using q As New ACEQuery(engine)
                Dim sSearch As String = ""
                If bPartial Then
                    ' A partial sync fetches only device groups changed or created after the
                    ' newest stamp in the local doors.external_data column, as formatted by
                    ' GetTableLastUpdated.
                    Dim sLastDate As String = GetTableLastUpdated("doors", "external_data")

                    sSearch &= " DATEUPDATED > '" & sLastDate & "' OR DATECREATED > '" & sLastDate & "'"
                End If

                Dim sStartTime As Date = DateTime.Now
                Dim intRes As API_RETURN_CODES_CS = q.Select("devgroupid,devgroup,type,description,displaytext,parameters,dateupdated,datecreated,direction,orderno", "devicegroups", sSearch)
                If intRes = API_RETURN_CODES_CS.API_S_SUCCESS Then
                    RaiseLoggedEvent("Door Query Success", LOG_TYPE.DEBUG)
                    Dim nCounter As Integer = 0

                    'Load readers from DotNet to map accordingly
                    Dim hReaders As New Hashtable
                    Dim sSQL As String = "SELECT id, external_id, external_data_2 FROM readers WHERE external_id IS NOT NULL AND deleted_at IS NULL"
                    Dim dtReaders As DataTable = g_dbconn.GetDataTableBySQL(sSQL, Nothing, Nothing, sMsg)
                    If Not dtReaders Is Nothing Then
                        For Each rw As DataRow In dtReaders.Rows
                            Dim rData As New ReaderData
                            rData.id = rw.Item("id")
                            rData.external_id = NullToString(rw.Item("external_id"), "")
                            rData.external_data_2 = NullToString(rw.Item("external_data_2"), "")

                            ' Readers are grouped by the text before the first pipe in
                            ' external_data_2, and the text after it is kept in external_data.
                            ' Readers whose external_data_2 has no pipe never enter the lookup
                            ' handed to MapDoors. Example: "DG7|2" files the reader under key
                            ' "DG7" with external_data "2".
                            If rData.external_data_2.Contains("|") Then
                                Dim parts As String() = rData.external_data_2.Split("|"c)
                                Dim sItemName As String = parts(0)
                                rData.external_data = parts(1)

                                ' Several readers may share one key, so each key holds a list that
                                ' grows as matching rows arrive.
                                If hReaders.ContainsKey(sItemName) = True Then
                                    Dim hList As List(Of ReaderData) = hReaders.Item(sItemName)
                                    hList.Add(rData)
                                    hReaders.Item(sItemName) = hList
                                Else
                                    Dim hList As New List(Of ReaderData)
                                    hList.Add(rData)
                                    hReaders.Item(sItemName) = hList
                                End If
                            End If
                        Next
                    End If

                    While q.FetchNextRow()
                        nCounter += 1
                        ' One device group row can yield several door records, so MapDoors returns
                        ' a list; a Nothing result adds nothing.
                        Dim _doors As List(Of BaseData) = MapDoors(q, htZones, hReaders)
                        If Not _doors Is Nothing Then
                            listDoors.AddRange(_doors)
                        End If

                        If nCounter Mod 100 = 0 Then RaiseLoggedEvent("Downloaded " & nCounter & " doors", LOG_TYPE.DEBUG)
                    End While

                    ' Only a full pull contains every current door, so only then can local doors
                    ' absent from the list be treated as removed; after a partial pull every
                    ' unchanged door would look removed.
                    If bPartial = False Then
                        Dim deletedRecords As List(Of BaseData) = GetDeletedRecords("doors", listDoors)
                        If deletedRecords.Count > 0 Then
                            RaiseDoorsRemoved(deletedRecords)
                        End If
                    End If

                    ' An empty result raises no DoorsUpdated event, while removals found above are
                    ' still reported.
                    If listDoors.Count > 0 Then
                        RaiseDoorsUpdated(listDoors)
                    End If
                    bResult = True
                Else
                    bResult = False
                    RaiseLoggedEvent("Failed to query doors. Error message: " & intRes.ToString, LOG_TYPE.ERROR)
                End If
            End Using
        Catch ex As Exception
            RaiseLoggedEvent("Failed to update doors: " & ex.Message, LOG_TYPE.ERROR)
            bResult = False
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Builds the partial-sync watermark: the largest non-null sField value among linked,
    ''' non-deleted rows of sTable, or 1970-01-01 when there is no such row or the value is empty.
    ''' </summary>
    Private Function GetTableLastUpdated(ByVal sTable As String, ByVal sField As String) As String
        Const INCREMENT_SECS As Integer = 1
        Dim dtLast As DateTime = New DateTime(1970, 1, 1)
        Dim sSQL As String = String.Format("SELECT MAX(" & sField & ") as this_value from " & sTable & " where external_id IS NOT NULL AND  deleted_at is NULL AND (" & sField & " IS NOT NULL)")    '2016-08-24 09:59:07.370
        Dim rw As DataRowCollection = g_dbconn.GetDataRowsBySQL(sSQL, Nothing, Nothing, "")
        If Not rw Is Nothing Then
            If rw.Count = 1 Then
                Dim sValue As String = NullToString(rw(0).Item(0), "")
                If sValue <> "" Then
                    DateTime.TryParse(sValue, dtLast)
                End If
            End If
        End If

        ' Setting the kind to Unspecified makes ToUniversalTime treat the stored value as local
        ' time and shift it by the machine's offset. Example: a stored 10:00:00 on a UTC+2 host
        ' becomes 10:00:01 after the increment and is returned as 08:00:01 UTC.
        dtLast = New DateTime(dtLast.Ticks, DateTimeKind.Unspecified)

        'Increment the date by one second to avoid dupes from previous sync
        dtLast = dtLast.AddSeconds(INCREMENT_SECS)

        Return Format(dtLast.ToUniversalTime, Me.m_sLastTimestampFormat)
    End Function
#End Region

#Region "Update Users"
    ''' <summary>
    ''' Appends mapped persons to the caller's lPersons rather than replacing it, so the caller sees
    ''' them after return. True means the query succeeded and processing finished without exception.
    ''' </summary>
    Private Function UpdateUsers(ByRef engine As AccessEngine, bPartial As Boolean, ByRef lPersons As List(Of BaseData), htCompaniesLookup As Hashtable) As Boolean
        Dim bResult As Boolean = False
        RaiseLoggedEvent("Begin Update Users", LOG_TYPE.DEBUG)
        Try
            Using q As New ACEQuery(engine)
                ' Deleted persons and visitors whose authorization has ended are skipped. Persons
                ' without a visitors row still pass, because the left join leaves AUTHUNTIL null.
                Dim sSearch As String =
                    "p.DATEDELETED IS NULL AND (V.AUTHUNTIL >= GETDATE() OR V.AUTHUNTIL IS NULL) "

                If bPartial Then
                    ' A partial sync compares engine update and create dates against the newest
                    ' users.external_data_2 stamp.
                    Dim sLastDate As String = GetTableLastUpdated("users", "external_data_2")
                    sSearch &= " AND (p.DATEUPDATED > '" & sLastDate & "' OR p.DATECREATED > '" & sLastDate & "')"
                End If

                Dim sStartTime As Date = DateTime.Now
                Dim intRes As API_RETURN_CODES_CS = q.Select("p.firstname,p.lastname,p.persid,p.persno,p.companyid,p.department,p.dateupdated,p.datecreated,v.visid,v.VISITEDPID,v.ATTENDANTID, " &
                     "ap.TMID, v.ATTENDANTID,v.AUTHFROM,v.AUTHUNTIL",
                     "persons p LEFT JOIN visitors v ON v.persid = p.persid " &
                     "LEFT JOIN ACPERSONS ap ON ap.PERSID=p.PERSID",
                     sSearch)

                If intRes = API_RETURN_CODES_CS.API_S_SUCCESS Then
                    RaiseLoggedEvent("Person Query Success", LOG_TYPE.DEBUG)
                    Dim nCounter As Integer = 0
                    While q.FetchNextRow()
                        nCounter += 1

                        Dim _user As BaseData = MapUser(q, htCompaniesLookup)
                        If Not _user Is Nothing Then
                            lPersons.Add(_user)
                        End If

                        If nCounter Mod 100 = 0 Then RaiseLoggedEvent("Downloaded " & nCounter & " users", LOG_TYPE.DEBUG)
                    End While
                    ' Removal detection runs only on a full pull, since only then does lPersons
                    ' hold every current person.
                    If bPartial = False Then
                        Dim deletedRecords As List(Of BaseData) = GetDeletedRecords("users", lPersons)
                        If deletedRecords.Count > 0 Then
                            RaiseUsersRemoved(deletedRecords)
                        End If
                    End If

                    Dim htUserMappings As Hashtable = Nothing
                    ' The user mapping table is read after every successful query, before the list
                    ' is checked for visitors.
                    If htUserMappings Is Nothing Then htUserMappings = GetTableMappingsIntoHashTable("users")

                    'Update Host mapping if needed
                    If lPersons.Count > 0 Then
                        Dim bHasVisitors As Boolean = False
                        ' Both loops cast each entry to UserData, so lPersons must hold only
                        ' UserData items.
                        For Each _user As UserData In lPersons
                            If _user.is_visitor Then
                                bHasVisitors = True
                                Exit For
                            End If
                        Next

                        If bHasVisitors Then

                            For Each _user As UserData In lPersons
                                If _user.is_visitor Then
                                    ' A visitor's host is found by looking up its external_data in
                                    ' the user mapping. When the key is absent, the Hashtable
                                    ' returns Nothing and CInt turns that into 0.
                                    _user.host_id = CInt(htUserMappings.Item(_user.external_data))
                                End If
                            Next
                        End If

                        'Raise event to notify that users have been updated
                        RaiseUsersUpdated(lPersons)
                    End If
                    bResult = True
                Else
                    bResult = False
                    RaiseLoggedEvent("Failed to query users. Error message: " & intRes.ToString, LOG_TYPE.ERROR)
                End If
            End Using
        Catch ex As Exception
            RaiseLoggedEvent("Failed to update users: " & ex.Message, LOG_TYPE.ERROR)
            bResult = False
        End Try
        Return bResult
    End Function
#End Region
#Region "Update Badges"

    ''' <summary>
    ''' Pulls cards in one query on a full sync, or in repeated batches on a partial sync, with
    ''' every pass adding to the same card lists. htUserLookup is ByRef, so a mapping table loaded
    ''' here is handed back to the caller for reuse.
    ''' </summary>
    Private Function UpdateBadges(ByRef engine As AccessEngine, bPartial As Boolean, lUsers As List(Of BaseData), ByRef htUserLookup As Hashtable) As Boolean
        Dim bResult As Boolean = False
        RaiseLoggedEvent("Begin Update Badges", LOG_TYPE.DEBUG)
        Dim listCards As New List(Of BaseData)
        ' bPartial is changed inside the loop, so its starting value is kept here to decide after
        ' the loop whether a removal diff is needed.
        Dim bRemovedNeeded As Boolean = bPartial

        Dim conn As DbConnection = Nothing
        Dim sLastDate As String = ""

        Dim listDeletedCards As New List(Of BaseData)

        Try
            Dim i As Integer = 0
            Dim steps = 50
            Dim lCards As New List(Of BaseData)

            ' The loop ends in one of three ways. A full pull sets i to the user count and runs
            ' once. A partial pull with no users clears bPartial after building its query and also
            ' runs once. A partial pull with users repeats until no more user ids are collected
            ' and Exit While is taken.
            While i <= lUsers.Count - 1 OrElse bPartial = True
                Dim Person_ID_String = ""


                If bPartial = True AndAlso lUsers.Count > 0 Then
                    Dim Users_Cards_IDs = ""

                    ' Each pass collects at most steps + 1 user external_ids into a comma list for
                    ' the persid IN clause, doubling single quotes inside each id and wrapping it
                    ' in quotes.
                    For j = 0 To steps
                        If j + i >= lUsers.Count Then Exit For
                        Dim user = CType(lUsers(j + i), UserData)
                        Users_Cards_IDs = Users_Cards_IDs & "'" & Replace(user.external_id, "'", "''") & "',"
                        i += 1
                    Next

                    Users_Cards_IDs = Users_Cards_IDs.Trim(",")

                    If String.IsNullOrEmpty(Users_Cards_IDs) Then Exit While

                    ' Adding the batch's persons with OR returns every card of those persons, even
                    ' when the card itself is older than the watermark.
                    Person_ID_String = " OR c.persid IN (" & Users_Cards_IDs & ")"
                Else
                    i = lUsers.Count
                End If

                Using q As New ACEQuery(engine)
                    Dim sStartTime As Date = DateTime.Now
                    ' REPLACE_DELETED is a placeholder inside the parentheses. A partial pull
                    ' turns it into a clause that also returns cards deleted since the watermark,
                    ' so they can be seen as deleted; a full pull removes it. Cards with a
                    ' blacklist row carrying remarks are returned even when deleted.
                    Dim sSearch As String = "(c.DATEDELETED IS NULL OR b.remarks IS NOT NULL REPLACE_DELETED)"

                    If bPartial = True Then
                        sLastDate = GetTableLastUpdated("badges", "external_data")

                        sSearch &= " AND ((c.DATEUPDATED > '" & sLastDate & "' OR c.DATECREATED > '" & sLastDate & "' OR b.DATECREATED > '" & sLastDate & "')"
                        If String.IsNullOrEmpty(Person_ID_String) Then
                            sSearch &= ")"
                        Else
                            sSearch &= Person_ID_String & ")"
                        End If

                        ' With no users there is nothing to batch, so clearing bPartial makes this
                        ' the last pass while keeping the partial filters already built.
                        If lUsers.Count = 0 Then bPartial = False

                        sSearch = sSearch.Replace("REPLACE_DELETED", "OR c.DATEDELETED > '" & sLastDate & "'")

                    Else
                        sSearch = sSearch.Replace("REPLACE_DELETED", "")
                    End If

                    'Get lockedout cards too for the view
                    Dim dtToday As String = Format(Now(), "yyyyMMdd")
                    ' Dates are compared as yyyyMMdd strings, which order the same way as the
                    ' dates. The subquery returns the cause of the newest lockout active today for
                    ' the card's person, or null.
                    Dim sWhereAlwaysTrue = $"(LOCKEDFROM <= '{dtToday}' AND LOCKEDUNTIL >= '{dtToday}')"
                    Dim sSelectLock = $"(SELECT TOP 1 l.CAUSEOFLOCK FROM LOCKOUTS l WHERE {sWhereAlwaysTrue} AND l.persid = C.persid order by l.DATECREATED DESC) as LOCKEDOUT"
                    Dim sFields = "c.*, " & sSelectLock & ", b.remarks"
                    Dim sTable = "cards c LEFT JOIN blacklist b ON b.cardid=c.cardid"

                    RaiseLoggedEvent("Querying Cards: SELECT " & sFields & " FROM " & sTable & " WHERE " & sSearch, LOG_TYPE.DATABASE)
                    Dim intRes As API_RETURN_CODES_CS = q.Select(sFields, sTable, sSearch)

                    ' bResult is reassigned on every pass, so after the loop it reflects the query
                    ' of the final pass.
                    If Not intRes = API_RETURN_CODES_CS.API_S_SUCCESS Then
                        bResult = False
                        RaiseLoggedEvent("Failed to query cards. Error message: " & intRes.ToString, LOG_TYPE.ERROR)
                    Else
                        bResult = True
                        RaiseLoggedEvent("Badge Query Success", LOG_TYPE.DEBUG)
                    End If

                    Dim nCounter As Integer = 0
                    While q.FetchNextRow()
                        nCounter += 1
                        Dim _card As BaseData = MapBadge(q)
                        ' Cards whose mapped record carries a deleted_at are kept apart from live
                        ' cards. Only live cards get user ids and are sent in BadgesUpdated.
                        If Not String.IsNullOrEmpty(_card.deleted_at) Then
                            listDeletedCards.Add(_card)
                        ElseIf _card IsNot Nothing Then
                            listCards.Add(_card)
                        End If
                        If nCounter Mod 100 = 0 Then RaiseLoggedEvent("Downloaded " & nCounter & " Badges", LOG_TYPE.DEBUG)
                    End While
                End Using
            End While

            If bResult = True Then

                If listCards.Count > 0 Then
                    ' The lookup is keyed by m_sIDPrefix plus the card's external_data_2, and a
                    ' card with no matching entry is flagged below.
                    If htUserLookup Is Nothing Then htUserLookup = GetTableMappingsIntoHashTable("users")

                    'mapping users and cards
                    For Each _card As BadgeData In listCards

                        If htUserLookup.ContainsKey(m_sIDPrefix & _card.external_data_2) Then
                            _card.user_id = CType(htUserLookup.Item(m_sIDPrefix & _card.external_data_2), Integer)
                        Else
                            _card.user_id = -1 ' An error code flag that indicates that this user is not found in our table
                        End If
                    Next
                End If

                ' As with doors and users, the removal diff runs only for a full pull, judged by
                ' the starting value of bPartial.
                If bRemovedNeeded = False Then
                    Dim deletedRecords As List(Of BaseData) = GetDeletedRecords("badges", listCards)
                    If deletedRecords.Count > 0 Then
                        RaiseBadgesRemoved(deletedRecords)
                    End If
                End If

                If listCards.Count > 0 Then
                    RaiseBadgesUpdated(listCards)
                End If

            End If

        Catch ex As Exception
            RaiseLoggedEvent("Failed to update users: " & ex.Message, LOG_TYPE.ERROR)
            bResult = False
        Finally

            If Not conn Is Nothing Then
                If conn.State <> ConnectionState.Closed Then conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Syncs lockouts active today from the engine into the local badges.invalid column. Badges
    ''' whose person no longer has an active lockout are cleared, and badges of locked-out persons
    ''' are marked "LOCKOUT:" followed by the cause. Returns False if the lockout query fails or an
    ''' exception occurs.
    ''' </summary>
    Private Function UpdateLockedOutBadges(ByRef engine As AccessEngine) As Boolean
        Dim bResult As Boolean = True

        RaiseLoggedEvent("Begin Update Lockouts", LOG_TYPE.DEBUG)

        Dim sFields As String = "LOCKID, PERSID, CAUSEOFLOCK"
        Dim sTable As String = "LOCKOUTS"
        Dim dtToday As String = Format(Now(), "yyyyMMdd")
        Dim sWhereAlwaysTrue = $"LOCKEDFROM <= '{dtToday}' AND LOCKEDUNTIL >= '{dtToday}'"

        Try

            Dim lstLockouts As New List(Of LockoutData)
            Dim htLockedOutBadges As New Hashtable
            Using q As New ACEQuery(engine)
                'Get lockedout cards and build the lockouts list
                Dim intRes As API_RETURN_CODES_CS

                RaiseLoggedEvent("Querying Todays Lockouts: SELECT " & sFields & " FROM " & sTable & " WHERE " & sWhereAlwaysTrue, LOG_TYPE.DATABASE)
                intRes = q.Select(sFields, sTable, sWhereAlwaysTrue)

                If intRes <> API_RETURN_CODES_CS.API_S_SUCCESS Then
                    bResult = False
                    RaiseLoggedEvent("Failed to query Lockouts. Error message: " & intRes.ToString, LOG_TYPE.ERROR)
                    ' Returning here skips the "End Update Lockouts" log line.
                    Return False
                Else
                    bResult = True
                    RaiseLoggedEvent("Lockout Query Success", LOG_TYPE.DATABASE)
                End If

                Dim nCounter As Integer = 0
                While (q.FetchNextRow())
                    nCounter += 1
                    Dim _lockedout As New LockoutData(q)
                    ' Keyed by PERSID, so when a person has several active lockouts, the last row
                    ' fetched sets the cause.
                    htLockedOutBadges.Item(_lockedout.PERSID) = _lockedout.CAUSEOFLOCK
                    lstLockouts.Add(_lockedout)
                End While
            End Using

            Dim sError As String = ""

            'Get all locked out badges
            Dim rwResults As DataRowCollection
            rwResults = g_dbconn.GetDataRowsBySQL("SELECT * FROM BADGES where invalid LIKE 'LOCKOUT:%' and deleted_at IS NULL and external_id IS NOT NULL", Nothing, Nothing, sError)
            Dim lstLockedOutDN As New List(Of BadgeData)

            If Not rwResults Is Nothing AndAlso rwResults.Count > 0 Then
                For Each rw As DataRow In rwResults
                    Dim sExternalData = NullToString(rw.Item("external_data_2"), "")
                    ' The badge's external_data_2 is matched against lockout PERSID values. A
                    ' marked badge whose person has no lockout active today is made valid again.
                    If Not htLockedOutBadges.ContainsKey(sExternalData) Then
                        'Make the lockedout badge active
                        g_dbconn.ExecuteNonQuery("UPDATE BADGES set invalid='', updated_at=NOW() WHERE deleted_at IS NULL AND id=" & NullToString(rw.Item("id"), ""), "", Nothing, Nothing)
                    End If
                Next
            End If

            Dim q_counter As Integer = 0
            ' Persons are sent 50 at a time (j from 0 to 49) to keep each IN list bounded. The
            ' counter advances once per lockout, so 120 lockouts give passes of 50, 50 and 20.
            While q_counter < lstLockouts.Count
                Dim sPersIds As String = ""
                For j = 0 To 49
                    If q_counter >= lstLockouts.Count Then Exit For
                    Dim oLockout = lstLockouts(q_counter)
                    sPersIds &= "'" & Replace(oLockout.PERSID, "'", "''") & "',"
                    q_counter += 1
                Next
                sPersIds = sPersIds.TrimEnd(",")


                rwResults = g_dbconn.GetDataRowsBySQL($"SELECT * FROM badges WHERE deleted_at IS NULL AND invalid NOT LIKE 'LOCKOUT:%'  AND external_data_2 IN ({sPersIds})", Nothing, Nothing, "")
                If Not rwResults Is Nothing AndAlso rwResults.Count > 0 Then
                    For Each rw As DataRow In rwResults
                        ' The update touches only badges whose invalid is empty, so a badge
                        ' invalid for another reason keeps that reason instead of being marked as
                        ' locked out. The cause is looked up again by external_data_2, with its
                        ' quotes doubled.
                        g_dbconn.ExecuteNonQuery("UPDATE BADGES set invalid='LOCKOUT:" & Replace(Convert.ToString(htLockedOutBadges(NullToString(rw.Item("external_data_2"), ""))), "'", "''") & "', updated_at=NOW() WHERE invalid = '' AND deleted_at IS NULL AND id=" & NullToString(rw.Item("id"), ""), "", Nothing, Nothing)
                    Next
                End If

            End While

        Catch ex As Exception
            RaiseLoggedEvent("Error Updating Lockouts: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            bResult = False
        End Try

        RaiseLoggedEvent("End Update Lockouts", LOG_TYPE.DEBUG)
        Return bResult
    End Function

    ''' <summary>
    ''' Finds local child rows that belong to the given parents but are missing from lstData, and
    ''' returns them as bare BaseData records carrying only external_id. Returns an empty list when
    ''' no mapping column or no parents are given, or when the query returns Nothing.
    ''' </summary>
    Public Function GetChildDeletedRecordsF(ByVal sTable As String, ByVal lstParentRecords As List(Of BaseData), lstData As List(Of BaseData), ByVal sParentFieldMapping As String, bParentFieldQuotes As Boolean, Optional ByVal bCheckDeletedAt As Boolean = True, Optional ByVal conn As DbConnection = Nothing) As List(Of BaseData)
        Dim listResult As New List(Of BaseData)

        If String.IsNullOrEmpty(sParentFieldMapping) OrElse lstParentRecords Is Nothing OrElse lstParentRecords.Count = 0 Then
            Return listResult
        End If

        Dim sParents As String = ""
        For Each oParent As BaseData In lstParentRecords
            ' bParentFieldQuotes decides whether parent ids go into the IN list as quoted strings
            ' or as bare values; quotes inside an id are doubled either way.
            sParents &= IIf(bParentFieldQuotes, "'", "") & Replace(oParent.external_id, "'", "''") & IIf(bParentFieldQuotes, "'", "") & ","
        Next
        sParents = sParents.TrimEnd(",")

        Dim sSQL As String = "SELECT id, external_id from " & sTable & " WHERE external_id is not null AND external_id <> '' AND " & sParentFieldMapping & " IN (" & sParents & ")"
        ' With bCheckDeletedAt false, rows already soft-deleted locally are also compared and can
        ' be returned again.
        If bCheckDeletedAt Then sSQL &= " AND deleted_at IS NULL "

        RaiseLoggedEvent("DB Query for deleted records: " & sSQL, LOG_TYPE.DATABASE)

        Dim listExternalIDs As HashSet(Of String) = New HashSet(Of String)
        Dim rwUsersData As DataRowCollection
        rwUsersData = g_dbconn.GetDataRowsBySQL(sSQL, conn, Nothing, "")
        If Not rwUsersData Is Nothing Then

            'List of external_data fields that exist, so we can find out which ones have been removed
            For Each _data As BaseData In lstData
                If Not _data Is Nothing Then listExternalIDs.Add(_data.external_id)
            Next

            ' Example: parents P1 and P2 own local children A, B and C, and lstData holds A and C,
            ' so only B is returned.
            For Each rw As DataRow In rwUsersData
                If Not listExternalIDs.Contains(rw("external_id")) Then
                    Dim _user As New BaseData
                    _user.external_id = rw("external_id")
                    listResult.Add(_user)
                End If
            Next

        End If

        Return listResult
    End Function

#End Region

#Region "Authorizations"
    ''' <summary>
    ''' Appends mapped authorizations to the caller's lGroups. Raises GroupsRemoved after a full
    ''' pull and GroupsUpdated when the list is non-empty, and returns True only when the query
    ''' succeeds without exception.
    ''' </summary>
    Private Function UpdateGroups(ByRef engine As AccessEngine, bPartial As Boolean, ByRef lGroups As List(Of BaseData), htTimezoneLookup As Hashtable) As Boolean
        Dim bResult As Boolean = False
        RaiseLoggedEvent("Begin Update Groups", LOG_TYPE.DEBUG)
        Dim conn As DbConnection = Nothing
        Try
            Using q As New ACEQuery(engine)
                Dim sSearch As String = ""

                If bPartial Then
                    ' A partial sync uses the newest groups.external_data_2 stamp as the cutoff
                    ' for engine update and create dates.
                    Dim sLastDate As String = GetTableLastUpdated("groups", "external_data_2")

                    sSearch = "(DATEUPDATED > '" & sLastDate & "' OR DATECREATED > '" & sLastDate & "')"
                End If

                Dim intRes As API_RETURN_CODES_CS = q.Select("*", "Authorizations", sSearch)

                If intRes = API_RETURN_CODES_CS.API_S_SUCCESS Then
                    RaiseLoggedEvent("Authorization Query Success", LOG_TYPE.DEBUG)
                    Dim nCounter As Integer = 0
                    While q.FetchNextRow()
                        nCounter += 1
                        ' MapGroups receives the timezone lookup, and a Nothing result is left out
                        ' of lGroups.
                        Dim _group As BaseData = MapGroups(q, htTimezoneLookup)
                        If Not _group Is Nothing Then
                            lGroups.Add(_group)
                        End If

                        If nCounter Mod 100 = 0 Then RaiseLoggedEvent("Downloaded " & nCounter & " groups", LOG_TYPE.DEBUG)
                    End While

                    ' The removal diff needs the complete authorization list, so it runs only
                    ' after a full pull.
                    If bPartial = False Then
                        Dim deletedRecords As List(Of BaseData) = GetDeletedRecords("groups", lGroups)
                        If deletedRecords.Count > 0 Then
                            RaiseGroupsRemoved(deletedRecords)
                        End If
                    End If

                    If lGroups.Count > 0 Then
                        RaiseGroupsUpdated(lGroups)
                    End If
                    bResult = True
                Else
                    bResult = False
                    RaiseLoggedEvent("Failed to query groups. Error message: " & intRes.ToString, LOG_TYPE.ERROR)
                End If
            End Using
        Catch ex As Exception
            RaiseLoggedEvent("Failed to update groups: " & ex.Message, LOG_TYPE.ERROR)
            bResult = False
        Finally
            If Not conn Is Nothing Then
                If conn.State <> ConnectionState.Closed Then conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try
        Return bResult
    End Function
#End Region

End Class
