' Refreshes the plugin's view of Kantech doors, schedules, schedule intervals, group-door access,
' users, group membership, badges and pictures. Each Update method asks the controller through a
' Kantech* or Get* helper, maps every returned XML element to a BaseData record, passes the full
' list to GetDeletedRecords to find removals, and raises Removed and Updated events.
' UpdateTimezoneIntervals takes the timezone list that UpdateSchedules fills. UpdateGroupsReaders
' resolves local reader and timezone IDs from rows already in the readers and timezones tables, so
' those tables must be filled first. Any method that opens its own database connection closes and
' disposes it in its Finally block.
Imports System.Web

Imports DataManagerBase
Imports System.Data.Common
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.RegularExpressions
Imports Advantage.Data.Provider
Imports System.Security.Cryptography.X509Certificates
Imports Ralvaria.Forms.uiCustomDropZoneFiles
Imports Ralvaria.Models
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Forms

Imports Ralvaria.Utilities

Partial Public Class KantechDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Appends one reader per mapped DoorFeatures element to the caller's list. Items already in
    ''' that list are kept and take part in the removal check and the Updated event. Returns False
    ''' only when the door request fails, yields no response, or throws.
    ''' </summary>
    Private Function UpdateReadersAndDoors(ByRef lReaderData As List(Of BaseData))
        Dim bRet = True
        Dim sError = ""
        Dim lDeletedReaders As New List(Of BaseData)
        Dim dbConn As DbConnection = Nothing
        Dim iErrorStatus = -1

        Try
            Dim oDoorsResp = KantechGetDoorsFeatures(sError, iErrorStatus)
            ' Two failure paths are logged: an invalid status is turned into text by
            ' GetSmartLinkErrorMessage, while a valid status with no response logs the helper's
            ' sError.
            If StatusIsValid(iErrorStatus) Then
                If Not oDoorsResp Is Nothing Then
                    Dim lDoors = (From ID In oDoorsResp.Descendants("DoorFeatures") Select ID).ToList
                    For Each oDoor In lDoors
                        Dim oReader = KantechMapReader(oDoor)
                        If Not oReader Is Nothing Then lReaderData.Add(oReader)
                    Next
                    ' Removals are computed only after every door has been mapped, so the
                    ' comparison always sees the complete reader list rather than a partial one.
                    lDeletedReaders = GetDeletedRecords("readers", lReaderData, True)
                    If lDeletedReaders.Count > 0 Then RaiseReadersRemoved(lDeletedReaders)
                    If lReaderData.Count > 0 Then RaiseReadersUpdated(lReaderData)
                Else
                    RaiseLoggedEvent("Failed to get Door data " & sError, LOG_TYPE.ERROR)
                    bRet = False
                End If
            Else
                RaiseLoggedEvent("Failed to get Door data: " & GetSmartLinkErrorMessage(iErrorStatus), LOG_TYPE.ERROR)
                bRet = False
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get Door Data " & ex.Message, LOG_TYPE.ERROR)
        Finally
            If Not dbConn Is Nothing Then
                If dbConn.State = ConnectionState.Open Then dbConn.Close()
                dbConn.Dispose()
                dbConn = Nothing
            End If
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Collects schedules from every site in m_lsSiteIDs into the caller's list. A failed site is
    ''' logged but leaves the result True; only an exception returns False. For example, with sites
    ''' 1 and 2 where site 2 fails, the timezones of site 1 are raised as updated, no removals are
    ''' raised, and True is returned.
    ''' </summary>
    Private Function UpdateSchedules(ByRef lTimeZones As List(Of BaseData))
        Dim bRet = True
        Dim sError = ""
        Dim lDeletedTimezones As New List(Of BaseData)

        ' Cleared by any failed site; it stops the removal pass, because the missing site's
        ' schedules would otherwise look deleted.
        Dim bAllSuccess As Boolean = True
        Dim iErrorStatus = -1

        Try
            Dim oSchedulesResp As XElement = Nothing
            For Each iSiteID As Integer In m_lsSiteIDs
                oSchedulesResp = KantechGetSchedules(CStr(iSiteID), sError, iErrorStatus)
                If StatusIsValid(iErrorStatus) Then
                    If Not oSchedulesResp Is Nothing Then
                        Dim lSchedules = (From ID In oSchedulesResp.Descendants("LightComponentOfSchedule") Select ID).ToList
                        For Each oSchedule In lSchedules
                            Dim oTimezone = KantechMapTimezone(oSchedule)
                            If Not oTimezone Is Nothing Then lTimeZones.Add(oTimezone)
                        Next
                    Else
                        bAllSuccess = False
                        RaiseLoggedEvent("Failed to get Schedule for Site ID " & iSiteID & ". Error Message- " & sError, LOG_TYPE.ERROR)
                    End If
                Else
                    bAllSuccess = False
                    RaiseLoggedEvent("Failed to get Schedule for Site ID " & iSiteID & ". Error Message- " & GetSmartLinkErrorMessage(iErrorStatus), LOG_TYPE.ERROR)
                End If
            Next
            If bAllSuccess Then
                lDeletedTimezones = GetDeletedRecords("timezones", lTimeZones, True)
                If lDeletedTimezones.Count > 0 Then RaiseTimezonesRemoved(lDeletedTimezones)
            End If
            ' Updates are raised even after a partial failure, since the schedules that did arrive
            ' are still valid.
            If lTimeZones.Count > 0 Then RaiseTimezonesUpdated(lTimeZones)
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get Timezone Data " & ex.Message, LOG_TYPE.ERROR)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' For each timezone, looks up its local timezones row ID and fetches its intervals from the
    ''' controller by the Kantech external ID; each interval is mapped with both IDs. Removals are
    ''' skipped if any timezone's fetch failed, and both events are skipped if an exception
    ''' occurred.
    ''' </summary>
    Private Function UpdateTimezoneIntervals(lTimeZones As List(Of BaseData)) As Boolean
        Dim bRet = True
        Dim sError = ""
        Dim lTimeZoneIntervals As New List(Of BaseData)
        Dim lDeletedTimezoneIntervals As New List(Of BaseData)

        Dim iErrorStatus = -1
        Dim bAllSuccess = True

        Dim dbConn As DbConnection = Nothing

        Try
            ' With a Nothing or empty list, no connection is opened and nothing is fetched. The
            ' flags stay True, so GetDeletedRecords is still called below with an empty interval
            ' list.
            If Not lTimeZones Is Nothing AndAlso lTimeZones.Count > 0 Then
                dbConn = g_dbConn.CreateDbConnection(sError)
                dbConn.Open()

                ' The loop variable is typed TimezoneData, so an item of another BaseData type
                ' throws an InvalidCastException, and the Catch returns False.
                For Each oTimezone As TimezoneData In lTimeZones
                    ' The local ID is looked up with the same prefixed external ID under which the
                    ' timezone row is stored, and the one open dbConn is reused for every lookup.
                    Dim iScheduleID = g_dbConn.GetIDFromField(GetExternalIDPrefix() & oTimezone.external_id, "timezones", "external_id", 1, False, dbConn:=dbConn)
                    Dim oTimeZoneSchedulesResponse As XElement
                    oTimeZoneSchedulesResponse = KantechGetScheduleIntervals(oTimezone.external_id, sError, iErrorStatus)
                    If StatusIsValid(iErrorStatus) Then
                        If Not oTimeZoneSchedulesResponse Is Nothing Then
                            Dim lIntervals = (From ID In oTimeZoneSchedulesResponse.Descendants("Intervals") Select ID).ToList
                            For Each oInterval In lIntervals
                                Dim oTimezoneInterval = KantechMapTimezoneInterval(oInterval, oTimezone.external_id, iScheduleID)
                                If Not oTimezoneInterval Is Nothing Then lTimeZoneIntervals.Add(oTimezoneInterval)
                            Next
                        Else
                            bAllSuccess = False
                            RaiseLoggedEvent("Failed to get Timezone Interval Data for schedule id " & iScheduleID & ". Error- " & sError, LOG_TYPE.ERROR)
                        End If
                    Else
                        bAllSuccess = False
                        RaiseLoggedEvent("Failed to get Timezone Interval Data for schedule id " & iScheduleID & ". Error- " & GetSmartLinkErrorMessage(iErrorStatus), LOG_TYPE.ERROR)
                    End If
                Next
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get TimezoneInterval Data " & ex.Message, LOG_TYPE.ERROR)
        Finally
            If Not dbConn Is Nothing Then
                If dbConn.State = ConnectionState.Open Then dbConn.Close()
                dbConn.Dispose()
                dbConn = Nothing
            End If
        End Try

        ' Events are raised after the connection is closed. An exception part way through skips
        ' both events, so no partial list is ever compared for deletions.
        If bRet Then
            If bAllSuccess Then
                lDeletedTimezoneIntervals = GetDeletedRecords("timezone_intervals", lTimeZoneIntervals, True)
                If lDeletedTimezoneIntervals.Count > 0 Then RaiseTimezoneIntervalsRemoved(lDeletedTimezoneIntervals)
            End If
            If lTimeZoneIntervals.Count > 0 Then RaiseTimezoneIntervalsUpdated(lTimeZoneIntervals)
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Builds group-to-reader access records. A group flagged AllValid gets one record for every
    ''' reader on its gateway site, using the group's AllSchedule timezone. Any other group gets one
    ''' record per AccessLevelItem, mapped by KantechMapGroupReaderData.
    ''' </summary>
    Private Function UpdateGroupsReaders(lGroups As List(Of BaseData), lReaders As List(Of BaseData)) As Boolean
        Dim bRet = True
        Dim sError = ""
        Dim lGroupsReaders As New List(Of BaseData)
        Dim lDeletedGroupsReaders As New List(Of BaseData)
        Dim dbConn As DbConnection = Nothing

        Try
            If Not lGroups Is Nothing AndAlso lGroups.Count > 0 Then
                With g_dbConn
                    Dim sConnError As String = ""
                    dbConn = .CreateDbConnection(sConnError)
                    dbConn.Open()
                End With

                ' Maps each gateway site ID (Integer) to the local IDs of the readers on that
                ' site. It is built once from the readers table and then shared by every group in
                ' the loop below.
                Dim htGatewaySiteLinks As New Hashtable
                Dim sSQL = "SELECT id, external_data_2 FROM readers WHERE external_id IS NOT NULL AND deleted_at IS NULL"
                Dim dt = g_dbConn.GetDataTableBySQL(sSQL, dbConn, Nothing, sError)
                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    For Each r As DataRow In dt.Rows
                        Dim sDoorData = NullToString(r("external_data_2"))
                        If sDoorData <> "" AndAlso sDoorData.Contains(":") Then
                            ' The third colon-separated field of external_data_2 is taken as the
                            ' site ID; for a value shaped "a:b:7" it gives 7. A value with only
                            ' one colon makes this index throw, which ends the method with False.
                            Dim iGatewaySiteID = CInt(sDoorData.Split(":")(2))
                            If htGatewaySiteLinks.ContainsKey(iGatewaySiteID) Then
                                Dim lDoors = DirectCast(htGatewaySiteLinks(iGatewaySiteID), List(Of Integer))
                                lDoors.Add(NullToInteger(r("id")))
                                htGatewaySiteLinks(iGatewaySiteID) = lDoors
                            Else
                                Dim lDoors As New List(Of Integer)
                                lDoors.Add(NullToInteger(r("id")))
                                htGatewaySiteLinks.Add(iGatewaySiteID, lDoors)
                            End If
                        End If
                    Next
                End If

                Dim iErrorStatusGLI = -1
                ' A group whose request returns an invalid status is skipped without a log entry,
                ' and its records are simply absent from lGroupsReaders.
                For Each oGroup As GroupData In lGroups
                    Dim iGroupID = g_dbConn.GetIDFromField(GetExternalIDPrefix() & oGroup.external_id, "groups", "external_id", 1, False, dbConn:=dbConn)
                    Dim oGroupReadersResponse As XElement
                    oGroupReadersResponse = KantechGetGroupsReaders(oGroup.external_id, sError, iErrorStatusGLI)
                    If StatusIsValid(iErrorStatusGLI) Then
                        If Not oGroupReadersResponse Is Nothing Then
                            ' Value on a Descendants sequence reads the first matching element, or
                            ' Nothing if there is none. A missing AllValid element therefore falls
                            ' through to the per-item branch.
                            If oGroupReadersResponse.Descendants("AllValid").Value = "True" Then
                                Dim iGatewaySiteID = CInt(oGroupReadersResponse.Descendants("GatewaySiteID").Value)
                                Dim iTimezoneID = g_dbConn.GetIDFromField(GetExternalIDPrefix() & oGroupReadersResponse.Descendants("AllSchedule").Value, "timezones", "external_id", 1, False, dbConn:=dbConn)
                                ' If the group's gateway site has no readers in the table, the
                                ' group gets no records at all.
                                If htGatewaySiteLinks.ContainsKey(iGatewaySiteID) Then
                                    Dim lRelevantDoors = DirectCast(htGatewaySiteLinks(iGatewaySiteID), List(Of Integer))
                                    If Not lRelevantDoors Is Nothing Then
                                        For Each iDoorID In lRelevantDoors
                                            Dim lItemToAdd As New GroupReaderData
                                            ' The external ID joins the group's Kantech ID and the
                                            ' local reader ID; for ID "12" and readers 5 and 9
                                            ' this gives "12_5" and "12_9", one unique key per
                                            ' pair.
                                            lItemToAdd.external_id = oGroupReadersResponse.Descendants("ID").Value & "_" & iDoorID
                                            lItemToAdd.group_id = iGroupID
                                            lItemToAdd.reader_id = iDoorID
                                            lItemToAdd.timezone_id = iTimezoneID
                                            lGroupsReaders.Add(lItemToAdd)
                                        Next
                                    End If
                                End If
                            Else
                                Dim lGroupAccessLevelItems = (From ID In oGroupReadersResponse.Descendants("AccessLevelItem") Select ID).ToList
                                For Each oGroupAccessLevelItem In lGroupAccessLevelItems
                                    Dim oGroupReader = KantechMapGroupReaderData(oGroupAccessLevelItem, oGroup.external_id, iGroupID, dbConn)
                                    If Not oGroupReader Is Nothing Then lGroupsReaders.Add(oGroupReader)
                                Next
                            End If
                        Else
                            RaiseLoggedEvent("Failed to get groups readers for Group ID " & iGroupID & ". Error- " & sError, LOG_TYPE.ERROR)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get GroupsReaders Data " & ex.Message, LOG_TYPE.ERROR)
        Finally
            If Not dbConn Is Nothing Then
                If dbConn.State = ConnectionState.Open Then dbConn.Close()
                dbConn.Dispose()
                dbConn = Nothing
            End If
        End Try

        ' Removals are computed whenever no exception occurred, including when some group requests
        ' failed or returned nothing.
        If bRet Then
            lDeletedGroupsReaders = GetDeletedRecords("groups_readers", lGroupsReaders, True)
            If lDeletedGroupsReaders.Count > 0 Then RaiseGroupsReadersRemoved(lDeletedGroupsReaders)
            If lGroupsReaders.Count > 0 Then RaiseGroupsReadersUpdated(lGroupsReaders)
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Fetches all users, raises user removals, then fetches each user's card with access levels to
    ''' build group memberships, last-zone activity and badges. These are sent out in batches and
    ''' also collected, so the removal checks see the full set. Returns False only when the user
    ''' list is Nothing or an exception occurs; a failed per-user card request only suppresses the
    ''' groups_users and badges removal checks.
    ''' </summary>
    Private Function UpdateUsersAndAccessGroups(ByRef dtLastSync As Date) As Boolean
        RaiseLoggedEvent("Begin Update Users And Groups Users", LOG_TYPE.DEBUG)
        Dim sError = ""
        Dim bAllSuccess = True

        Dim dbConn As DbConnection = Nothing

        Dim lUsers As List(Of BaseData) = Nothing
        Dim lDeletedUsers As List(Of BaseData) = Nothing

        Dim lAllGroupsUsers As New List(Of BaseData)
        Dim lDeletedGroupsUsers As New List(Of BaseData)
        Dim lBadges As New List(Of BaseData)
        Dim lDeletedBadges As New List(Of BaseData)

        Dim lGroupsUsersTemp As New List(Of BaseData)

        Dim lZones As New List(Of BaseData)
        Dim lUsersLastActivity As New List(Of BaseData)
        Dim lBadgesPartial As New List(Of BaseData)

        Dim iErrorStatus = -1

        ' A Nothing list skips all processing; the sError set here is what the final error log
        ' line reports.
        lUsers = GetUsers(sError, iErrorStatus)
        If Not lUsers Is Nothing Then
            ' dtLastSync is set as soon as the user list arrives, before any card is processed, so
            ' it is updated even if a later step throws.
            dtLastSync = Date.Now

            Try
                ' User removals depend only on the status of the user request; the per-user
                ' processing below runs even when that status is invalid.
                If StatusIsValid(iErrorStatus) Then
                    lDeletedUsers = GetDeletedRecords("users", lUsers, True)
                    If lDeletedUsers.Count > 0 Then RaiseUsersRemoved(lDeletedUsers)
                End If
                Dim bGetGroupsSuccess = True

                RaiseLoggedEvent("Begin Update Groups Users", LOG_TYPE.DEBUG)
                With g_dbConn
                    Dim sConnError As String = ""
                    dbConn = .CreateDbConnection(sConnError)
                    dbConn.Open()
                End With

                For Each oUser As UserData In lUsers
                    Dim sUsername = oUser.external_id
                    Dim bGetFullAccessLevels = False

                    Dim oUserCardAccessLevel As XElement
                    Dim iErrorStatusCardAccessLevel = -1
                    ' bGetFullAccessLevels is always False here, so the same call shape is used
                    ' for every user.
                    oUserCardAccessLevel = GetCardWithAccessLevels(sUsername, sError, bGetFullAccessLevels, iErrorStatusCardAccessLevel)
                    If Not oUserCardAccessLevel Is Nothing Then
                        Dim iUserID = g_dbConn.GetIDFromField(GetExternalIDPrefix() & oUser.external_id, "users", "external_id", 1, False, dbConn:=dbConn)

                        ' In muster-tables-only mode group memberships are not built, but last
                        ' zones and badges still are.
                        If m_bMusterTablesOnly = False Then
                            Dim lGroupsUsers = (From ID In oUserCardAccessLevel.Descendants("CardAccessLevel") Select ID).ToList
                            If Not lGroupsUsers Is Nothing Then
                                For Each oGroupsUser In lGroupsUsers
                                    Dim oGroupUser As GroupUserData
                                    oGroupUser = KantechMapGroupsUsers(oGroupsUser, iUserID, dbConn)
                                    If Not oGroupUser Is Nothing Then lGroupsUsersTemp.Add(oGroupUser)
                                Next
                            End If
                        End If

                        If m_bActivitiesFromDM Then
                            Dim oUserLastZone = KantechMapUserLastZone(oUserCardAccessLevel, dbConn)
                            If Not oUserLastZone Is Nothing Then lUsersLastActivity.Add(oUserLastZone)
                        End If

                        Dim lUserBadges = KantechMapBadgePartial(oUserCardAccessLevel, iUserID)
                        For Each oUserBadge As BaseData In lUserBadges
                            lBadgesPartial.Add(oUserBadge)
                        Next

                        ' The threshold counts records, not users, and one user can add several
                        ' memberships. With m_iUsersPerCycle at 100, the batch is sent after the
                        ' user whose rows bring the buffer to 100 or more. A threshold of zero or
                        ' less sends after every user that adds a row.
                        If lGroupsUsersTemp.Count > 0 AndAlso lGroupsUsersTemp.Count >= m_iUsersPerCycle AndAlso m_bMusterTablesOnly = False Then
                            RaiseGroupsUsersUpdated(lGroupsUsersTemp)
                            ' Each batch is copied into lAllGroupsUsers before Clear, because the
                            ' removal check below must compare against every membership, not just
                            ' the last batch.
                            lAllGroupsUsers.AddRange(lGroupsUsersTemp)
                            lGroupsUsersTemp.Clear()
                        End If

                        If lUsersLastActivity.Count > 0 AndAlso lUsersLastActivity.Count >= m_iUsersPerCycle AndAlso m_bActivitiesFromDM Then
                            RaiseUsersLastZoneUpdated(lUsersLastActivity, False)
                            lZones.AddRange(lUsersLastActivity)
                            RaiseUsersLastZoneUpdated(lUsersLastActivity, False)
                            lUsersLastActivity.Clear()
                        End If

                        If lBadgesPartial.Count > 0 AndAlso lBadgesPartial.Count >= m_iBadgesPerCycle Then
                            RaiseBadgesUpdated(lBadgesPartial)
                            lBadges.AddRange(lBadgesPartial)
                            lBadgesPartial.Clear()
                        End If
                    Else
                        bGetGroupsSuccess = False
                        RaiseLoggedEvent("Failed to get Card Access Level: " & sError, LOG_TYPE.ERROR)
                    End If
                Next

                ' The leftover partial batch is sent and collected first, so the removal check
                ' includes it.
                If m_bMusterTablesOnly = False Then
                    If lGroupsUsersTemp.Count > 0 Then
                        RaiseGroupsUsersUpdated(lGroupsUsersTemp)
                        lAllGroupsUsers.AddRange(lGroupsUsersTemp)
                    End If
                    If bGetGroupsSuccess Then
                        lDeletedGroupsUsers = GetDeletedRecords("groups_users", lAllGroupsUsers, True)
                        If lDeletedGroupsUsers.Count > 0 Then RaiseGroupsUsersRemoved(lDeletedGroupsUsers)
                    End If
                End If

                If m_bActivitiesFromDM AndAlso lUsersLastActivity.Count > 0 Then
                    RaiseUsersLastZoneUpdated(lUsersLastActivity, False)
                    lZones.AddRange(lUsersLastActivity)
                End If

                ' Leftover badges are flushed in the same way. The badges removal check runs even
                ' in muster-only mode, since badges are built in every mode.
                If lBadgesPartial.Count > 0 Then
                    RaiseBadgesUpdated(lBadgesPartial)
                    lBadges.AddRange(lBadgesPartial)
                End If
                If bGetGroupsSuccess Then
                    lDeletedBadges = GetDeletedRecords("badges", lBadges, True)
                    If lDeletedBadges.Count > 0 Then RaiseBadgesRemoved(lDeletedBadges)
                End If
            Catch ex As Exception
                ' An exception returns False at once and skips the summary log lines, while
                ' Finally still closes the connection. Finally closes and disposes only when the
                ' state is not Closed, and always clears the reference.
                RaiseLoggedEvent(GetExceptionText(ex, 25), LOG_TYPE.ERROR)
                Return False
            Finally
                If Not dbConn Is Nothing AndAlso dbConn.State <> ConnectionState.Closed Then
                    dbConn.Close()
                    dbConn.Dispose()
                End If
                dbConn = Nothing
            End Try
        Else
            bAllSuccess = False
        End If
        If bAllSuccess = True Then
            RaiseLoggedEvent("End Update Users and Groups Users- Success", LOG_TYPE.DEBUG)
        Else
            RaiseLoggedEvent("Failed to Get Users and Groups Users: " & sError, LOG_TYPE.ERROR)
        End If
        UpdateUsersAndAccessGroups = bAllSuccess
    End Function

    ''' <summary>
    ''' Builds a query for users that have a non-empty external ID and are not deleted, then hands
    ''' it to UpdatePicturesMultiThreaded, which does the fetching. A partial run narrows the query
    ''' to users updated since m_sLastUpdate and marks the sync as PartialSync.
    ''' </summary>
    Private Function UpdatePictures(Optional ByVal bPartial As Boolean = False) As Boolean
        RaiseLoggedEvent("Begin Update Pictures", LOG_TYPE.DEBUG)

        Dim sError = ""
        Dim bAllSuccess = True

        Dim lLocalUsers As New List(Of BaseData)
        Dim lDeletedLocalPictures As New List(Of BaseData)

        ' //---------------------- PICTURES ------------------------------
        Dim sSQL = "SELECT " &
                   "external_id " &
                   "FROM users " &
                   "WHERE external_id Is Not NULL And external_id <> '' AND deleted_at IS NULL"
        Dim iSyncType As SyncTypes = SyncTypes.FullSync
        If bPartial Then
            ' The cutoff is written in the "yyyy-MM-dd HH:mm:ss.FFF" format, where FFF drops
            ' trailing zero fractions, and is compared with updated_at converted by SQL_LOCALTIME.
            ' An m_sLastUpdate that Convert.ToDateTime cannot parse throws here, and nothing in
            ' this method catches it.
            sSQL &= " AND " & g_dbConn.SQL_LOCALTIME("updated_at") & " > '" & Format(Convert.ToDateTime(m_sLastUpdate), "yyyy-MM-dd HH:mm:ss.FFF") & "'"
            iSyncType = SyncTypes.PartialSync
        End If

        ' Only the picture call is timed, so the debug line reports fetch time against the count
        ' that UpdatePicturesMultiThreaded returns.
        Dim tWatch = New Stopwatch
        tWatch.Start()

        Dim iPicturesFound = UpdatePicturesMultiThreaded(sSQL, m_sPictureFields, m_iPicturesPerThread, iSyncType, sError)
        tWatch.Stop()

        RaiseLoggedEvent(tWatch.ElapsedMilliseconds & " Milliseconds to get " & iPicturesFound & " pictures", LOG_TYPE.DEBUG)

        If bAllSuccess = True Then
            RaiseLoggedEvent("End Update Pictures- Success", LOG_TYPE.DEBUG)
        Else
            RaiseLoggedEvent("End Update Pictures- Failure. " & sError, LOG_TYPE.ERROR)
        End If
        UpdatePictures = bAllSuccess
    End Function
End Class
