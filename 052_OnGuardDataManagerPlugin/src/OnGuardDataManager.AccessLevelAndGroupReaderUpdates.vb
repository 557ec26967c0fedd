' Keeps access-level data in step with the source access control system by pulling access levels,
' their reader assignments, schedules, panels and readers, mapping them into local model objects
' and passing them on through the Raise...Updated and Raise...Removed events. Source data comes
' through GetOpenAccessOrWMIData, or, for a single badge, through an explicit branch on
' m_bUseOpenAccess between the OpenAccess API and a WMI query. UpdateGroupsUsersForSingleBadge
' calls DownloadMissingAccesslevel when an assignment names an access level with no local group,
' then looks the group up again. UpdateGroupsReaders and UpdateGroupsZones instead read rows from
' a table named Lnl_AccessLevelReaderAssignment through a connection the caller owns and keeps
' open.
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Management
Imports System.Text.RegularExpressions
Imports Microsoft.AspNet.SignalR.Client
Imports Newtonsoft.Json
Imports Ralvaria.Utilities
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Forms
Imports System.Security
Imports System.Runtime.InteropServices


Partial Public Class OnGuardDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Fetches one access level by ID, together with the schedules and readers its assignments
    ''' need, and links them by dependencies so parent records can supply local IDs to their
    ''' children. It also writes the raw rows to temp tables. The result is the final value of
    ''' bSuccess, which later queries and upserts keep overwriting. Any exception is logged and
    ''' gives False.
    ''' </summary>
    Private Function DownloadMissingAccesslevel(sAccessLevelID As String) As Boolean
        '------------------------------------------------------------------------------------------------
        ' Purpose: Download Missing Access Level Data and Assignments
        '          Pass through only once to be sure we are not cycling
        '
        ' Returns: Boolean for Success or Failure
        '------------------------------------------------------------------------------------------------
        Dim bSuccess As Boolean = False
        Dim lstCardAccessGroupsAdded As New List(Of BaseData)
        Dim lstCardAccessGroupsUpdated As New List(Of BaseData)
        Dim connTempTables As DbConnection = Nothing
        Try

            ' Raw source objects are kept unmapped so they can be written to the temp tables at
            ' the end. Each list feeds exactly one TempTable...Upsert call.
            Dim lstDataAccesslevel As New List(Of Object)
            Dim lstDataTimezone As New List(Of Object)
            Dim lstDataTimezoneIntervals As New List(Of Object)
            Dim lstDataAccesslevelReaderAssignment As New List(Of Object)
            Dim lstDataReader As New List(Of Object)
            Dim lstDataPanel As New List(Of Object)

            ' Mapped model objects, raised to listeners by type. Readers and timezones also
            ' receive dependency links to the group readers that still lack their local IDs.
            Dim lstGroupsAdded As New List(Of BaseData)
            Dim lstReadersAdded As New List(Of BaseData)
            Dim lstGroupsReadersAdded As New List(Of BaseData)
            Dim lstTimezonesAdded As New List(Of BaseData)
            Dim lstTimezoneIntervalsAdded As New List(Of BaseData)
            Dim sQueryError As String = ""

            Dim iUsers As Integer = 0
            Dim objs As Object = Nothing

            '***************************************************
            ' Get the Access Level Data
            ' ----------------------------------------------------
            bSuccess = GetOpenAccessOrWMIData("Lnl_AccessLevel", "ID=" & sAccessLevelID, objs, sQueryError)
            ' All later work, including the temp-table writes, runs only when this query succeeds
            ' and returns an object. A failed query returns False at once.
            If bSuccess AndAlso objs IsNot Nothing Then

                ' Each returned object is kept raw and mapped to GroupData. When the mapper
                ' returns Nothing, the raw object still goes to the temp table but is left out of
                ' the raised groups.
                For Each badge In objs
                    Dim obj As Object = badge

                    lstDataAccesslevel.Add(obj)
                    Dim newGroup As GroupData = OnGuardMapGroup(obj)

                    If newGroup IsNot Nothing Then
                        lstGroupsAdded.Add(newGroup)
                    End If

                Next
                ' Groups are raised here, ahead of the reader, timezone, interval and group-reader
                ' events raised further down.
                If lstGroupsAdded.Count > 0 Then RaiseGroupsUpdated(lstGroupsAdded)

                '*******************************************************
                ' Discover the Access Level Assignments for Readers
                ' -----------------------------------------------------

                Dim objAssigns As Object = Nothing

                Dim sLenelZonesListID As String = ""
                ' With m_bReaderSegment set, the string from BuildPanelIDList is appended directly
                ' to this filter. It must therefore already be a complete clause fragment,
                ' including any joining operator.
                Dim sQuery As String = "AccesslevelID=" & sAccessLevelID
                If m_bReaderSegment Then
                    sLenelZonesListID = BuildPanelIDList(True) 'initializes the panel list for all.
                    If Not String.IsNullOrEmpty(sLenelZonesListID) Then
                        sQuery &= sLenelZonesListID
                    End If
                End If

                Dim timezone_ids As New List(Of String)
                Dim readers_to_find As New List(Of String)

                ' This result replaces bSuccess. A failure here skips both the assignment
                ' processing and the temp-table writes, so even the access level fetched above is
                ' not stored.
                bSuccess = GetOpenAccessOrWMIData("Lnl_AccesslevelReaderAssignment", sQuery, objAssigns, sQueryError)

                If bSuccess AndAlso objAssigns IsNot Nothing Then

                    ' One lookup connection serves every mapping call below. It is closed at End
                    ' Using, before any of the events are raised.
                    Using connLookup = g_dbConn.CreateDbConnection()
                        connLookup.Open()

                        For Each assignment In objAssigns
                            Dim obj As Object = assignment

                            lstDataAccesslevelReaderAssignment.Add(obj)
                            ' Passes False as the last argument, whereas UpdateGroupsReaders
                            ' passes True when mapping DataRows read through its connection.
                            Dim newGroupReader As GroupReaderData = OnGuardMapGroupReader(obj, connLookup, False)

                            If newGroupReader IsNot Nothing Then
                                lstGroupsReadersAdded.Add(newGroupReader)
                                'this check supports no scheduling into direct connect instance.
                                If newGroupReader.timezone_id < 0 AndAlso Not timezone_ids.Contains(NullToString(obj("TIMEZONEID"), "")) Then
                                    timezone_ids.Add(NullToString(obj("TIMEZONEID"), ""))
                                End If

                                ' A reader_id of zero or less is treated as unresolved. The key
                                ' joins panel and reader IDs, so panel 4, reader 2 gives "4:2",
                                ' because readers are queried by that pair.
                                If newGroupReader.reader_id <= 0 Then
                                    Dim lenel_reader_lookup = NullToString(obj("PANELID"), "") & ":" & NullToString(obj("READERID"), "")
                                    If (Not readers_to_find.Contains(lenel_reader_lookup)) Then
                                        readers_to_find.Add(lenel_reader_lookup)
                                    End If
                                End If

                            End If

                            iUsers += 1

                        Next
                        ' From here on, each later query overwrites bSuccess, so its final value
                        ' reflects whichever query or upsert ran last.
                        bSuccess = True

                        If timezone_ids.Count > 0 Then
                            Dim sTimezoneFilter As String = ""
                            Dim sTimezoneIntervalFilter As String = ""

                            ' Each ID adds a clause followed by " OR ", and the trailing four
                            ' characters are cut below. IDs 3 and 7 give "(ID=3) OR (ID=7) OR ",
                            ' trimmed to "(ID=3) OR (ID=7)".
                            For Each timezone_id In timezone_ids
                                sTimezoneFilter = sTimezoneFilter & "(ID=" & timezone_id & ") OR "
                                sTimezoneIntervalFilter = sTimezoneIntervalFilter & "(TIMEZONEID=" & timezone_id & ") OR "
                            Next

                            ' The Count > 0 guard above means at least one clause exists, so each
                            ' string is longer than four characters before trimming.
                            sTimezoneFilter = sTimezoneFilter.Substring(0, sTimezoneFilter.Length - 4)
                            sTimezoneIntervalFilter = sTimezoneIntervalFilter.Substring(0, sTimezoneIntervalFilter.Length - 4)

                            Dim objsTimeZones As Object = Nothing
                            bSuccess = GetOpenAccessOrWMIData("Lnl_Timezone", sTimezoneFilter, objsTimeZones, sQueryError)
                            If bSuccess AndAlso objsTimeZones IsNot Nothing Then
                                For Each item In objsTimeZones
                                    Dim obj As Object = item

                                    lstDataTimezone.Add(obj)
                                    Dim newTimezone As TimezoneData = OnGuardMapTimezone(obj)

                                    If newTimezone IsNot Nothing Then
                                        lstTimezonesAdded.Add(newTimezone)
                                    End If
                                Next
                            End If

                            Dim objTimezoneIntervals As Object = Nothing
                            ' Intervals are fetched after the timezones so each mapped interval
                            ' can be attached to a timezone already in lstTimezonesAdded.
                            bSuccess = GetOpenAccessOrWMIData("Lnl_TimezoneInterval", sTimezoneIntervalFilter, objTimezoneIntervals, sQueryError)
                            If bSuccess AndAlso objTimezoneIntervals IsNot Nothing Then

                                For Each item In objTimezoneIntervals
                                    Dim obj As Object = item

                                    lstDataTimezoneIntervals.Add(obj)
                                    Dim newTimezoneInterval As TimezoneIntervalData = OnGuardMapTimezoneInterval(obj, connLookup, False)

                                    If newTimezoneInterval IsNot Nothing Then
                                        lstTimezoneIntervalsAdded.Add(newTimezoneInterval)

                                        'Set dependency for timezones upsert based on other lists in this same method call.
                                        For Each timezone As TimezoneData In lstTimezonesAdded
                                            ' Matching is by string equality between the mapped
                                            ' timezone's external_id and the raw TIMEZONEID. Every
                                            ' timezone with that ID receives the interval as a
                                            ' dependent.
                                            If timezone.external_id = NullToString(item("TIMEZONEID"), "") Then
                                                'Set Dependency For Parent Level Child Upsert(s)
                                                timezone.lstDependencies.Add(New BaseDataDependency(DATABASE_KEY_FIELD_NAME.timezone_id, newTimezoneInterval))
                                            End If
                                        Next

                                    End If
                                Next
                            End If

                        End If

                        'Lookup any missing readers from the lenel_reader_lookup
                        If readers_to_find.Count > 0 Then
                            Dim sReaderQueryFilter As String = ""
                            Dim sPanelQueryFilter As String = ""
                            Dim paneIds As New List(Of String)
                            ' Each key is split back into panel and reader. Readers are queried as
                            ' pairs, while panels are deduplicated: keys "4:2" and "4:5" give one
                            ' "(ID=4)" panel clause and two reader clauses.
                            For Each lenel_reader_lookup As String In readers_to_find
                                Dim ids() As String = lenel_reader_lookup.Split(":"c)
                                If ids IsNot Nothing AndAlso ids.Length = 2 Then
                                    Dim sPanelId As String = ids(0)
                                    Dim sReaderId As String = ids(1)

                                    sReaderQueryFilter = sReaderQueryFilter & "(PANELID=" & sPanelId & " AND READERID=" & sReaderId & ") OR "
                                    If (Not paneIds.Contains(sPanelId)) Then
                                        paneIds.Add(sPanelId)
                                        sPanelQueryFilter = sPanelQueryFilter & "(ID=" & sPanelId & ") OR "
                                    End If
                                End If
                            Next
                            ' readers_to_find is non-empty here and every key was built with one
                            ' colon, so both filters hold at least one clause before the trailing
                            ' " OR " is trimmed.
                            sReaderQueryFilter = sReaderQueryFilter.Substring(0, sReaderQueryFilter.Length - 4)
                            sPanelQueryFilter = sPanelQueryFilter.Substring(0, sPanelQueryFilter.Length - 4)

                            Dim objPanels As Object = Nothing
                            Dim panels As New List(Of BaseData)

                            'Only grab Lenel_Panels Required for New Access Level Member Readers
                            bSuccess = GetOpenAccessOrWMIData("Lnl_Panel", sPanelQueryFilter, objPanels, sQueryError)
                            ' If the panel query fails, panels stays empty, and readers are still
                            ' queried and mapped against that empty list.
                            If bSuccess AndAlso objPanels IsNot Nothing Then

                                For Each panelItem In objPanels
                                    Dim objPanel As Object = panelItem

                                    lstDataPanel.Add(objPanel)
                                    ' Each panel becomes a small record holding ID as external_id
                                    ' and NAME as external_data. The list is handed to
                                    ' OnGuardMapReader with every reader.
                                    Dim panel As New BaseData
                                    panel.external_id = CType(objPanel("ID"), String)
                                    panel.external_data = CType(objPanel("NAME"), String)
                                    panels.Add(panel)

                                Next
                            End If

                            'Readers
                            Dim objReaders As Object = Nothing
                            bSuccess = GetOpenAccessOrWMIData("Lnl_Reader", sReaderQueryFilter, objReaders, sQueryError)
                            If bSuccess AndAlso objReaders IsNot Nothing Then
                                For Each item In objReaders
                                    Dim obj As Object = item

                                    lstDataReader.Add(obj)
                                    Dim reader As ReaderData = OnGuardMapReader(obj, panels)

                                    If reader IsNot Nothing Then
                                        lstReadersAdded.Add(reader)
                                    End If
                                Next
                            End If
                        End If

                        ' Links each unresolved group reader to the timezone and reader records
                        ' fetched above. A timezone matches on external_data_3 and a reader on
                        ' external_data_2, so those parent records carry the assignment as a
                        ' dependent.
                        For Each groupReader As GroupReaderData In lstGroupsReadersAdded
                            If groupReader.timezone_id <= 0 Then
                                For Each timezone As TimezoneData In lstTimezonesAdded
                                    If (timezone.external_id = groupReader.external_data_3) Then
                                        timezone.lstDependencies.Add(New BaseDataDependency(DATABASE_KEY_FIELD_NAME.timezone_id, groupReader))    'Set Dependency For Parent Level Child Upsert(s)
                                    End If
                                Next
                            End If

                            If groupReader.reader_id <= 0 Then
                                'Find the Specific Child and Set the Dependency for it's Parent Record - Omit where clause since we just did the upsert
                                For Each reader As ReaderData In lstReadersAdded
                                    If (reader.external_id = groupReader.external_data_2) Then
                                        reader.lstDependencies.Add(New BaseDataDependency(DATABASE_KEY_FIELD_NAME.reader_id, groupReader))    'Set Dependency For Parent Level Child Upsert(s)
                                    End If
                                Next
                            End If
                        Next

                    End Using

                    ' These are raised after the lookup connection closes and after every
                    ' dependency link is added, so readers, timezones and intervals go out with
                    ' their dependents attached, and group readers go last.
                    If lstReadersAdded.Count > 0 Then RaiseReadersUpdated(lstReadersAdded)
                    If lstTimezonesAdded.Count > 0 Then RaiseTimezonesUpdated(lstTimezonesAdded)
                    If lstTimezoneIntervalsAdded.Count > 0 Then RaiseTimezoneIntervalsUpdated(lstTimezoneIntervalsAdded)
                    If lstGroupsReadersAdded.Count > 0 Then RaiseGroupsReadersUpdated(lstGroupsReadersAdded)

                End If

                'Process Adds and Updates to Temp Tables
                If bSuccess Then
                    ' Temp-table writes run only when the last query above succeeded. Each
                    ' non-empty list overwrites bSuccess, so the returned value is that of the
                    ' last upsert that ran.
                    Using connToMdb = g_dbConn.CreateDbConnection()
                        connToMdb.Open()

                        If lstDataAccesslevel.Count > 0 Then bSuccess = TempTableAccessLevelUpsert(lstDataAccesslevel, New List(Of Object), connToMdb, Nothing, sQueryError)
                        If lstDataPanel.Count > 0 Then bSuccess = TempTablePanelUpsert(lstDataPanel, New List(Of Object), connToMdb, Nothing, sQueryError)
                        If lstDataReader.Count > 0 Then bSuccess = TempTableReaderUpsert(lstDataReader, New List(Of Object), connToMdb, Nothing, sQueryError)
                        If lstDataTimezone.Count > 0 Then bSuccess = TempTableTimezonesUpsert(lstDataTimezone, New List(Of Object), connToMdb, Nothing, sQueryError)
                        If lstDataTimezoneIntervals.Count > 0 Then bSuccess = TempTableTimezoneIntervalUpsert(lstDataTimezoneIntervals, New List(Of Object), connToMdb, Nothing, sQueryError)
                        If lstDataAccesslevelReaderAssignment.Count > 0 Then bSuccess = TempTableAccessLevelReaderAssignmentUpsert(lstDataAccesslevelReaderAssignment, New List(Of Object), connToMdb, Nothing, sQueryError)

                    End Using
                End If

            End If

        Catch ex As Exception
            ' An exception from any query, mapping or upsert ends the method with False. Events
            ' already raised before the failure stay raised.
            RaiseLoggedEvent("Exception in DownloadMissingAccesslevel: " & ex.Message, Logging.LOG_TYPE.ERROR)
            bSuccess = False
        Finally
            If connTempTables IsNot Nothing Then
                If connTempTables.State = Data.ConnectionState.Open Then connTempTables.Close()
                connTempTables.Dispose()
                connTempTables = Nothing
            End If
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Refreshes one badge's group memberships. It reads the badge's access-level assignments from
    ''' the source and maps them using the local badge's user_id. Unknown access levels are resolved
    ''' through DownloadMissingAccesslevel. Local memberships of this badge that are no longer
    ''' present in the source are raised as removals.
    ''' </summary>
    Private Sub UpdateGroupsUsersForSingleBadge(BADGEKEY As String, Optional sLastUpdate As String = "")
        ' This query text is used only on the WMI path and in the debug log. The OpenAccess path
        ' passes its own "BADGEKEY=" filter below.
        Dim sQuery As String = "SELECT * FROM Lnl_AccessLevelAssignment WHERE BADGEKEY='" & BADGEKEY & "'"

        RaiseLoggedEvent("Management Query:  " & sQuery, Logging.LOG_TYPE.DEBUG)

        Dim bQuerySuccess As Boolean = True           ' Was the Lenel Query Successful
        Dim lstUpdatedGroupsUsers As New List(Of BaseData)
        Dim lstRemovedGroupsUsers As New List(Of BaseData)
        Dim connTempTables As DbConnection = Nothing
        Try

            Dim lstDataGroupUser As New List(Of Object)
            Dim sQueryError As String = ""
            Dim iUsers As Integer = 0

            Dim objs As Object = Nothing

            If m_bUseOpenAccess Then
                ' Requests page 1 with m_iPageSize rows, filtered on the badge key.
                GetOpenAccessData("Lnl_AccessLevelAssignment", True, objs, 1, m_iPageSize, "", -1, "BADGEKEY=" & BADGEKEY, "1.0")
            Else
                Dim mSS As ManagementScope = TestScopeConnect(sQueryError)
                If mSS Is Nothing Then
                    RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sQueryError, Logging.LOG_TYPE.ERROR)
                    bQuerySuccess = False
                End If

                ' Exit Sub inside Try still runs Finally. Without a WMI scope, no events are
                ' raised.
                If Not bQuerySuccess Then Exit Sub

                Dim mosTimeZoneQuery As New ManagementObjectSearcher(mSS, New ObjectQuery(sQuery))
                objs = mosTimeZoneQuery.Get()
            End If

            For Each assignmentRow In objs
                Dim obj As Object = assignmentRow

                lstDataGroupUser.Add(obj)

                iUsers += 1
                ' Logs progress on rows 1, N+1, 2N+1 and so on, where N is LOG_PRINT_PAGE_COUNT,
                ' and then once more with the final count after the loop.
                If iUsers Mod LOG_PRINT_PAGE_COUNT = 1 Then RaiseLoggedEvent("Lnl_AccessLevelAssignment " & iUsers, Logging.LOG_TYPE.INFORMATION)
            Next
            RaiseLoggedEvent("Lnl_AccessLevelAssignment " & iUsers, Logging.LOG_TYPE.INFORMATION)

            connTempTables = g_dbConn.CreateDbConnection
            connTempTables.Open()

            ' Local badges store the external ID with GetExternalIDPrefix prepended, so the source
            ' key is prefixed before lookup. Only undeleted badges whose invalid column is NULL or
            ' empty match.
            Dim lstParamsCollection As List(Of DbParameter) = New List(Of DbParameter) From {g_dbConn.NewDbParameter("BADGEKEY", DbType.String, GetExternalIDPrefix() & BADGEKEY)}

            Dim sSQLBadgeLookup As String = "SELECT user_id, external_id FROM badges where badges.deleted_at IS NULL AND  (badges.invalid IS NULL or badges.invalid = '') AND external_id=@BADGEKEY "

            ' Get all the Ralvaria Badges
            Dim dtBadges As DataTable = g_dbConn.GetDataTableBySQL(sSQLBadgeLookup, lstParamsCollection, connTempTables, Nothing, sQueryError)
            Dim drBadges As DataRowCollection = Nothing
            If dtBadges IsNot Nothing Then drBadges = dtBadges.Rows

            ' A failed lookup leaves dtBadges as Nothing. The method then exits through Finally
            ' without raising either updates or removals for this badge.
            If drBadges Is Nothing Then
                ' oops - this query failed- bummer
                RaiseLoggedEvent("Update Grounds Users: Badges Table Lookup Failed:" & sQueryError, Logging.LOG_TYPE.DEBUG)
                Exit Sub
            End If

            ' Build the databale for looking up the User ID
            Dim htRalvariaUsers As New Hashtable
            ' Maps prefixed external_id to user_id for OnGuardMapGroupUser. Hashtable.Add throws
            ' on a repeated key, so two matching badge rows end the method in the Catch with
            ' nothing raised.
            For Each drBadge As DataRow In drBadges
                htRalvariaUsers.Add(drBadge("external_id"), drBadge("user_id"))
            Next

            For Each assignmentRow In lstDataGroupUser ' Loop through the Lenel Data Set
                Dim objAssignments As Object = assignmentRow ' Move the Entire ROw into an object oRow
                ' The last argument is True on the WMI path and False on the OpenAccess path.
                Dim groupUser As GroupUserData = OnGuardMapGroupUser(objAssignments, connTempTables, htRalvariaUsers, Not m_bUseOpenAccess)

                ' A group_id of zero or less triggers a download of that access level, followed by
                ' a fresh lookup of the group's local ID by prefixed external_id. If the download
                ' fails, the membership is still collected with its unresolved group_id.
                If groupUser IsNot Nothing AndAlso groupUser.group_id <= 0 Then
                    Dim lenel_AccessLevelID As String = NullToString(objAssignments("ACCESSLEVELID"), "")
                    RaiseLoggedEvent("Finding Missing Access Level in OnGuard: " & lenel_AccessLevelID, Logging.LOG_TYPE.DEBUG)
                    If Not DownloadMissingAccesslevel(lenel_AccessLevelID) Then
                        RaiseLoggedEvent("Could not Find Missing Access Level in OnGuard: " & lenel_AccessLevelID, Logging.LOG_TYPE.ERROR)
                    Else
                        'Look Up GroupId before Continuing to Map the Access User Object
                        groupUser.group_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & NullToString(objAssignments("ACCESSLEVELID"), ""), DATABASE_TABLE_NAME.groups, DATABASE_KEY_FIELD_NAME.external_id, -1, True, connTempTables, Nothing, False)
                    End If
                End If

                If groupUser IsNot Nothing Then
                    lstUpdatedGroupsUsers.Add(groupUser)
                End If

            Next

            ' Existing memberships for this badge are found through external_data holding the
            ' unprefixed BADGEKEY. Their external_id values are then compared with the prefix
            ' added.
            Dim strSQLdbTest As String = "SELECT * from groups_users where deleted_at is null and external_id IS NOT NULL and external_data=@BADGEKEY"
            RaiseLoggedEvent("DB Query:  " & strSQLdbTest, Logging.LOG_TYPE.DEBUG)

            ' Get all the Ralvaria Groups Users
            Dim lstGroupsUsersParams As List(Of DbParameter) = New List(Of DbParameter) From {g_dbConn.NewDbParameter("BADGEKEY", DbType.String, If(BADGEKEY, ""))}
            Dim drGroupsUsers As DataRowCollection = g_dbConn.GetDataTableBySQL(strSQLdbTest, lstGroupsUsersParams, connTempTables, Nothing, sQueryError).Rows

            ' Any local membership whose external_id matches no newly mapped group user is queued
            ' for removal. With prefix P, local rows P+A and P+B and only A mapped from the
            ' source, P+B is removed.
            For Each oGroupUser As DataRow In drGroupsUsers ' Loop through Each of the Group Users
                ' Removal records carry only external_id.
                Dim rowGroupUser As New GroupUserData
                rowGroupUser.external_id = oGroupUser("external_id")

                Dim bUserFoundToProcess As Boolean = False

                For Each user As GroupUserData In lstUpdatedGroupsUsers ' is the group User is in the yet to be processed lists

                    If oGroupUser("external_id") = GetExternalIDPrefix() & user.external_id Then
                        bUserFoundToProcess = True
                        Exit For
                    End If
                Next

                If bUserFoundToProcess = False Then
                    lstRemovedGroupsUsers.Add(rowGroupUser)
                End If
            Next

        Catch ex As Exception
            RaiseLoggedEvent("Exception in UpdateGroupsUsersForSingleBadge: " & ex.Message, Logging.LOG_TYPE.ERROR)
            bQuerySuccess = False
        Finally
            If connTempTables IsNot Nothing Then
                If connTempTables.State = Data.ConnectionState.Open Then connTempTables.Close()
                connTempTables.Dispose()
                connTempTables = Nothing
            End If
        End Try

        ' Removals are raised only when no exception occurred, so a failed run does not remove
        ' memberships based on an incomplete list. Updates are raised whenever any were collected,
        ' even after an exception.
        If bQuerySuccess And lstRemovedGroupsUsers.Count > 0 Then RaiseGroupsUsersRemoved(lstRemovedGroupsUsers)
        If lstUpdatedGroupsUsers.Count > 0 Then RaiseGroupsUsersUpdated(lstUpdatedGroupsUsers)

    End Sub

    ''' <summary>
    ''' Rebuilds group-reader links from Lnl_AccessLevelReaderAssignment rows read through the
    ''' caller's connection. The mapped set is raised as updates, and whatever GetDeletedRecords
    ''' returns for groups_readers is raised as removals. The connection belongs to the caller and
    ''' is left open here.
    ''' </summary>
    Private Function UpdateGroupsReaders(ByRef connTempTables As DbConnection) As Boolean

        Dim bOuterSuccess As Boolean = True

        Dim sQuery As String = "SELECT * FROM Lnl_AccessLevelReaderAssignment"

        RaiseLoggedEvent("DB Query:  " & sQuery, Logging.LOG_TYPE.DEBUG)
        Dim lstAddedGroupsReaders As New List(Of BaseData)
        Dim lstRemovedGroupsReaders As New List(Of BaseData)
        Try

            ' Get the ID's out of the Lenel Table

            For Each rowGroupReader As DataRow In g_dbConn.GetDataRowsBySQL(sQuery, connTempTables, Nothing)
                ' Passes True as the last argument, whereas DownloadMissingAccesslevel passes
                ' False for objects from GetOpenAccessOrWMIData.
                Dim newGroupReader As GroupReaderData = OnGuardMapGroupReader(rowGroupReader, connTempTables, True)

                If newGroupReader IsNot Nothing Then
                    lstAddedGroupsReaders.Add(newGroupReader)
                End If
            Next

            ' An empty mapping returns False before GetDeletedRecords runs, so no removals are
            ' computed or raised when the table yields no usable rows.
            If lstAddedGroupsReaders.Count = 0 Then
                RaiseLoggedEvent("No Results Found in Lenel. Doing Nothing. ", Logging.LOG_TYPE.ERROR)
                Return False
            End If

            'Set Remove List
            lstRemovedGroupsReaders = GetDeletedRecords(DATABASE_TABLE_NAME.groups_readers, lstAddedGroupsReaders, True, connTempTables)


        Catch ex As Exception
            ' The exception text is limited through GetExceptionText(ex, 25). An exception
            ' suppresses removals below, but group readers mapped before the failure are still
            ' raised as updates.
            RaiseLoggedEvent("UpdateGroupsReaders Exception: " & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
            bOuterSuccess = False
        End Try

        If bOuterSuccess And lstRemovedGroupsReaders.Count > 0 Then RaiseGroupsReadersRemoved(lstRemovedGroupsReaders)
        If lstAddedGroupsReaders.Count > 0 Then RaiseGroupsReadersUpdated(lstAddedGroupsReaders)

        ' Returns True unless an exception occurred or nothing was mapped.
        Return bOuterSuccess
    End Function

    ''' <summary>
    ''' Maps the same Lnl_AccessLevelReaderAssignment rows into group-zone links through
    ''' OnGuardMapGroupZone and reconciles them against groups_zones. The connection stays open and
    ''' remains the caller's to close.
    ''' </summary>
    Private Function UpdateGroupsZones(ByRef connTempTables As DbConnection) As Boolean

        Dim bOuterSuccess As Boolean = True

        Dim sQuery As String = "SELECT * FROM Lnl_AccessLevelReaderAssignment"

        RaiseLoggedEvent("DB Query:  " & sQuery, Logging.LOG_TYPE.DEBUG)
        Dim lstAddedGroupsZones As New List(Of BaseData)
        Dim lstRemovedGroupsZones As New List(Of BaseData)
        Try

            ' Get the ID's out of the Lenel Table
            For Each drOtherZoneAssignment As DataRow In g_dbConn.GetDataRowsBySQL(sQuery, connTempTables, Nothing)
                ' Rows for which the mapper returns Nothing are skipped and count as absent when
                ' deletions are computed.
                Dim newGroupZone As GroupZoneData = OnGuardMapGroupZone(drOtherZoneAssignment, connTempTables)

                If newGroupZone IsNot Nothing Then
                    lstAddedGroupsZones.Add(newGroupZone)
                End If

            Next

            ' Get the ID's out of the Golden Soure Data
            lstRemovedGroupsZones = GetDeletedRecords(DATABASE_TABLE_NAME.groups_zones, lstAddedGroupsZones, True, connTempTables)

        Catch ex As Exception
            RaiseLoggedEvent("UpdategroupsZones Exception: " & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
            bOuterSuccess = False
        End Try

        ' There is no empty-result check as in UpdateGroupsReaders. GetDeletedRecords runs even
        ' with an empty mapped list, and its result is raised as removals whenever no exception
        ' occurred.
        If bOuterSuccess And lstRemovedGroupsZones.Count > 0 Then RaiseGroupsZonesRemoved(lstRemovedGroupsZones)
        If lstAddedGroupsZones.Count > 0 Then RaiseGroupsZonesUpdated(lstAddedGroupsZones)

        ' Returns False only after an exception.
        Return bOuterSuccess

    End Function
End Class
