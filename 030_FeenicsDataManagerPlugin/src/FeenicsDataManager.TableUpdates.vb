' Pulls readers, users with their badges and pictures, time zones with their intervals,
' access-level memberships, holidays and zones from the Feenics web API, maps each item into
' Ralvaria.Models records, and publishes them through the Raise…Updated events. Every method
' blocks on its async API call with Nito.AsyncEx.AsyncContext.Run, collects mapped records, raises
' them, and only after a successful fetch passes the complete fetched list to GetDeletedRecords to
' find stored rows that have gone and raise their removal. Child records are attached to their
' parent through lstDependencies entries naming a field. The user and group methods open their own
' database connection to load local id mappings into hashtables and close it in Finally.
Imports Ralvaria.Utilities
Imports System.Data.Common
Imports Feenics.Keep.WebApi.Model

Partial Public Class FeenicsDataManager

    Inherits DataManagerBase.cBaseDataManager


    ''' <summary>
    ''' Returns True only when the reader fetch produced a list and every reader was mapped without
    ''' an exception. Readers and doors mapped before an exception are still raised, because the
    ''' raise calls sit after the Try, but the removal checks are skipped in that case. As a result,
    ''' a failed or interrupted fetch is never used as the reference list for removals.
    ''' </summary>
    Private Function UpdateReaders() As Boolean
        RaiseLoggedEvent("FeenicsUpdateReaders", Logging.LOG_TYPE.DEBUG)
        Dim lstReaders As New List(Of Ralvaria.Models.BaseData)
        Dim lstDoors As New List(Of Ralvaria.Models.BaseData)
        Dim bResult As Boolean = False

        Try
            ' The call is run to completion on the current thread. Its extra arguments are passed
            ' exactly as given.
            Dim apiReaders As IEnumerable(Of MercuryReaderInfo) = Nito.AsyncEx.AsyncContext.Run(Function() GetFeenicsDataAsync(DataManagerBase.modDataManagerEnums.LISTS.READERS, 0, 0, Nothing, Nothing, Nothing, Nothing))
            If apiReaders IsNot Nothing Then

                Dim lstApiReaders = apiReaders.ToList()
                If lstApiReaders IsNot Nothing Then
                    For Each Reader In lstApiReaders
                        Dim ReaderData = MapReaderData(Reader)
                        If ReaderData IsNot Nothing Then
                            lstReaders.Add(ReaderData)

                            'Create Doors
                            If m_bCreateDoors Then
                                ' Doors are only derived when m_bCreateDoors is set, one per
                                ' mapped reader. The reader record then gets a dependency on that
                                ' door record under the field name external_entry_reader_id.
                                Dim doorData = MapDoorFromReader(Reader)
                                If doorData IsNot Nothing Then
                                    lstDoors.Add(doorData)
                                End If
                                'Set door data info
                                ReaderData.lstDependencies.Add(New Ralvaria.Models.BaseDataDependency("external_entry_reader_id", doorData, ""))
                            End If

                        End If
                    Next

                    ' Set only after the loop finishes, so an exception while mapping any reader
                    ' leaves it False.
                    bResult = True
                Else
                    RaiseLoggedEvent("Failed to Update Readers : ", Logging.LOG_TYPE.CRITICAL)
                End If

            End If
        Catch ex As Exception
            RaiseLoggedEvent("Failed to Update Readers : " & ex.Message, Logging.LOG_TYPE.CRITICAL)
        End Try

        If lstReaders.Count > 0 Then
            RaiseReadersUpdated(lstReaders)
        End If

        If lstDoors.Count > 0 Then
            ' Doors are raised together with this fixed list of three field names, passed as-is to
            ' RaiseDoorsUpdated.
            RaiseDoorsUpdated(lstDoors, New List(Of String) From {"zone_1_id", "zone_2_id", "external_exit_reader_id"})
        End If


        If bResult = True Then
            ' The complete list of fetched readers is compared with the readers table. Door
            ' removals are only checked while door creation is enabled, so turning it off leaves
            ' existing doors untouched by this method.
            Dim lstChangedReaders As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords("readers", lstReaders, True, Nothing)
            If lstChangedReaders.Count > 0 Then
                RaiseReadersRemoved(lstChangedReaders)
            End If

            If m_bCreateDoors Then
                Dim lstChangedDoors As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords("doors", lstDoors, True, Nothing)
                If lstChangedDoors.Count > 0 Then
                    RaiseDoorsRemoved(lstChangedDoors)
                End If
            End If
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Pages through users from page 0 and stops on the first page that comes back empty or as
    ''' Nothing. Each page's users, badges and pictures are raised as soon as that page is mapped,
    ''' and the users are appended to the caller's lstMainUsers, which is ByRef and added to rather
    ''' than replaced. The result comes from the last page handled: for example, with pages 0 and 1
    ''' holding 50 users each and page 2 empty, the return is True and the removal checks use 100
    ''' users. If page 2 is Nothing instead, the return is False and the removal checks are skipped.
    ''' bPartial also skips them.
    ''' </summary>
    Private Function UpdateUsersAndBadges(ByRef lstMainUsers As List(Of Ralvaria.Models.BaseData), Optional ByVal bPartial As Boolean = False, Optional ByVal bPullBadges As Boolean = True) As Boolean

        RaiseLoggedEvent("FeenicsUpdateUsers", Logging.LOG_TYPE.DEBUG)

        Dim lstBadges As New List(Of Ralvaria.Models.BaseData)
        Dim lstPictures As New List(Of Ralvaria.Models.BaseData)
        Dim hshBadgeTypes As New Hashtable
        Dim bConnmyCon As DbConnection = Nothing
        Dim bSuccess As Boolean = False
        Dim iPageIndex As Integer = 0
        Dim bMorePages As Boolean = True

        Try

            ' The connection exists only to load the badge-type mappings once, before paging
            ' starts. It is closed and disposed in Finally.
            bConnmyCon = g_dbConn.CreateDbConnection("")
            bConnmyCon.Open()

            ' Keyed by external_id. The same table is handed to MapBadgeData for every card
            ' assignment on every page.
            hshBadgeTypes = GetTableMappingsIntoHashTable("badge_types", "external_id", False, bConnmyCon, Nothing)

            While bMorePages

                Dim lstLocalUsers As New List(Of Ralvaria.Models.BaseData)
                Dim lstLocalBadges As New List(Of Ralvaria.Models.BaseData)
                Dim lstLocalPics As New List(Of Ralvaria.Models.BaseData)

                Dim apiUsers As IEnumerable(Of PersonInfo) = Nito.AsyncEx.AsyncContext.Run(Function() GetFeenicsDataAsync(DataManagerBase.modDataManagerEnums.LISTS.USERS, iPageIndex))

                ' The page index only moves on after a non-empty page. A page that returns Nothing
                ' or nothing ends the loop once this pass has handled it.
                If apiUsers IsNot Nothing AndAlso apiUsers.Count() > 0 Then
                    iPageIndex = iPageIndex + 1
                Else
                    bMorePages = False
                End If

                If apiUsers IsNot Nothing Then

                    Dim usersList = apiUsers.ToList
                    If usersList IsNot Nothing Then
                        ' Reassigned on every page, so an earlier page returning Nothing is
                        ' overridden by a later successful page.
                        bSuccess = True

                        If usersList.Count > 0 Then
                            For Each obj In usersList
                                Dim UserData = MapUsers(obj)
                                If UserData IsNot Nothing Then

                                    lstLocalUsers.Add(UserData)

                                    'Get Picture for this user
                                    If m_bDownloadPictures Then
                                        Try
                                            RaiseLoggedEvent("FeenicsUpdateUserImage for : " & UserData.first_name & " " & UserData.last_name, Logging.LOG_TYPE.DEBUG)
                                            ' One extra API call per user while picture download
                                            ' is enabled. A FailedOutcomeException is logged as a
                                            ' missing image and the user is kept. Any other
                                            ' exception falls through to the outer Catch, ends
                                            ' paging and leaves bSuccess False, although pages
                                            ' raised earlier stay raised.
                                            Dim AssociatedPicture = Nito.AsyncEx.AsyncContext.Run(Function() GetPeopleThumbnail(obj.Key))
                                            If AssociatedPicture IsNot Nothing Then
                                                Dim PictureData = MapPictureData(AssociatedPicture, obj.Key)
                                                If PictureData IsNot Nothing Then
                                                    lstLocalPics.Add(PictureData)

                                                    'Set Picture Dependency
                                                    UserData.lstDependencies.Add(New Ralvaria.Models.BaseDataDependency("user_id", PictureData, ""))

                                                    'Add Pics Data
                                                    Dim PicsDel As New Ralvaria.Models.PictureData
                                                    ' Only external_id is carried into lstPictures. This
                                                    ' cut-down copy is all the final removal check
                                                    ' needs, and it keeps whole picture records out of
                                                    ' memory across pages.
                                                    PicsDel.external_id = PictureData.external_id
                                                    lstPictures.Add(PicsDel)
                                                End If

                                            End If
                                        Catch ex As Feenics.Keep.WebApi.Wrapper.FailedOutcomeException
                                            RaiseLoggedEvent("No Image found for user " & obj.CommonName, Logging.LOG_TYPE.WARNING)
                                        End Try
                                    Else
                                        ' Logged once per user, not once per run.
                                        RaiseLoggedEvent("Download pictures is disabled", Logging.LOG_TYPE.WARNING)
                                    End If

                                    If bPullBadges Then
                                        'Get Badges for Each User

                                        RaiseLoggedEvent("FeenicsUpdateBadges for : " & UserData.first_name & " " & UserData.last_name, Logging.LOG_TYPE.DEBUG)
                                        Dim badgeType As String = ""
                                        ' Only the first link whose Relation is "BadgeType"
                                        ' counts. If there is none, badgeType stays an empty
                                        ' string and is still passed to MapBadgeData. Every card
                                        ' assignment of this user receives the same badge type.
                                        Dim lstObjLinks = obj.ObjectLinks.ToList


                                        For Each lnk In lstObjLinks
                                            If lnk.Relation = "BadgeType" Then
                                                'update so we only grab the first BadgeType ID we see
                                                badgeType = lnk.LinkedObjectKey
                                                Exit For
                                            End If
                                        Next
                                        Dim lstassign As List(Of CardAssignmentInfo) = obj.CardAssignments.ToList()

                                        For Each CarObj In lstassign
                                            ' Each card assignment becomes a badge tied to the
                                            ' user's external_id. Assignments that map to Nothing
                                            ' are dropped without a dependency.
                                            Dim badgeData = MapBadgeData(CarObj, UserData.external_id, badgeType, hshBadgeTypes, -1)

                                            If badgeData IsNot Nothing Then

                                                lstLocalBadges.Add(badgeData)

                                                'Set Badge Dependency
                                                UserData.lstDependencies.Add(New Ralvaria.Models.BaseDataDependency("user_id", badgeData, ""))

                                                'Add Badge ID
                                                Dim bdgDel As New Ralvaria.Models.BadgeData
                                                ' As with pictures, only external_id is kept, for
                                                ' the removal check on the badges table.
                                                bdgDel.external_id = badgeData.external_id
                                                lstBadges.Add(bdgDel)

                                            End If

                                        Next

                                    End If

                                End If
                            Next
                        End If

                        ' Downstream receives users in batches of one page. Badges and pictures
                        ' are only raised when their options are enabled.
                        If lstLocalUsers.Count > 0 Then RaiseUsersUpdated(lstLocalUsers, Nothing)

                        If bPullBadges Then
                            If lstLocalBadges.Count > 0 Then RaiseBadgesUpdated(lstLocalBadges)
                        End If

                        If m_bDownloadPictures Then
                            If lstLocalPics.Count > 0 Then RaisePicturesUpdated(lstLocalPics)
                            lstLocalPics.Clear()
                        End If

                        ' Accumulates users across all pages. This full list is the reference for
                        ' the users removal check.
                        lstMainUsers.AddRange(lstLocalUsers)
                        lstLocalUsers.Clear()
                        lstLocalBadges.Clear()

                    Else
                        bSuccess = False
                        RaiseLoggedEvent("Failed to Update Users : ", Logging.LOG_TYPE.CRITICAL)
                    End If

                Else
                    bSuccess = False
                    RaiseLoggedEvent("Failed to Update Users : ", Logging.LOG_TYPE.ERROR)
                End If
            End While

        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Failed to Update Users : " & ex.Message, Logging.LOG_TYPE.CRITICAL)
        Finally
            ' Runs on success and on failure, so the connection never outlives the method.
            If bConnmyCon IsNot Nothing Then
                If bConnmyCon.State <> ConnectionState.Closed Then
                    bConnmyCon.Close()
                End If
                bConnmyCon.Dispose()
                bConnmyCon = Nothing
            End If
        End Try

        ' Removal checks need the full user set. They are skipped for partial runs and after any
        ' failure, so stored users, badges and pictures are only removed after a complete pass.
        If bSuccess AndAlso bPartial = False Then

            Dim lstChangedUsers As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords("users", lstMainUsers, True, Nothing)
            If lstChangedUsers IsNot Nothing AndAlso lstChangedUsers.Count > 0 Then RaiseUsersRemoved(lstChangedUsers)

            If bPullBadges Then
                Dim lstChangedBadges As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords("badges", lstBadges, True, Nothing)
                If lstChangedBadges IsNot Nothing AndAlso lstChangedBadges.Count > 0 Then RaiseBadgesRemoved(lstChangedBadges)
            End If

            If m_bDownloadPictures Then
                Dim lstChangedPics As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords("pictures", lstPictures, True, Nothing)
                If lstChangedPics IsNot Nothing AndAlso lstChangedPics.Count > 0 Then RaisePicturesRemoved(lstChangedPics)
            End If
        End If

        Return bSuccess

    End Function

    ''' <summary>
    ''' Fetches all schedules in one call. Each schedule becomes a timezone, and each of its
    ''' ScheduleDurations becomes an interval that the timezone depends on under the field name
    ''' timezone_id. The return is True for any non-null fetch, including an empty one, unless
    ''' mapping throws.
    ''' </summary>
    Private Function UpdateTimeZonesAndIntervals() As Boolean
        RaiseLoggedEvent("FeenicsUpdateTimeZonesAndIntervals", Logging.LOG_TYPE.DEBUG)
        Dim lstTimezones As New List(Of Ralvaria.Models.BaseData)
        Dim lstTimezoneIntervals As New List(Of Ralvaria.Models.BaseData)
        Dim bResult As Boolean = False

        Try
            Dim apiTimezones As IEnumerable(Of ScheduleInfo) = Nito.AsyncEx.AsyncContext.Run(Function() GetFeenicsDataAsync(DataManagerBase.modDataManagerEnums.LISTS.TIMEZONES, 0, 0, Nothing, Nothing, Nothing, Nothing))
            If apiTimezones IsNot Nothing Then

                Dim lstApiTimezones = apiTimezones.ToList()
                If lstApiTimezones IsNot Nothing Then

                    ' Set before mapping, so an empty schedule list still counts as success and
                    ' the removal checks below then run against empty lists.
                    bResult = True

                    If lstApiTimezones.Count > 0 Then

                        For Each apiTimezone In lstApiTimezones
                            Dim TimezoneData = MapTimezoneData(apiTimezone)
                            If TimezoneData IsNot Nothing Then

                                lstTimezones.Add(TimezoneData)

                                Dim lstTables = apiTimezone.ScheduleDurations.ToList
                                ' Restarts for each schedule and is incremented before each use. A
                                ' schedule with three durations therefore maps them with 2, 3 and
                                ' 4.
                                Dim typeCount As Integer = 1
                                For Each objTable In lstTables
                                    typeCount = typeCount + 1
                                    Dim TzIntervalData = MapTimeZoneIntervalData(typeCount, TimezoneData, objTable)
                                    If TzIntervalData IsNot Nothing Then

                                        lstTimezoneIntervals.Add(TzIntervalData)

                                        'Set Interval Dependency
                                        TimezoneData.lstDependencies.Add(New Ralvaria.Models.BaseDataDependency("timezone_id", TzIntervalData, ""))

                                    End If
                                Next

                            End If
                        Next
                    End If
                Else
                    bResult = False
                    RaiseLoggedEvent("Failed to Update Timezones : ", Logging.LOG_TYPE.CRITICAL)
                End If
            End If
        Catch ex As Exception
            bResult = False
            RaiseLoggedEvent("Failed to Update Timezones : " & ex.Message, Logging.LOG_TYPE.CRITICAL)
        End Try

        ' Timezones and intervals mapped before an exception are still raised. Only the removal
        ' checks depend on bResult.
        If lstTimezones.Count > 0 Then RaiseTimezonesUpdated(lstTimezones)

        If lstTimezoneIntervals.Count > 0 Then RaiseTimezoneIntervalsUpdated(lstTimezoneIntervals)

        If bResult = True Then
            Dim lstChangedtimezones As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords("timezones", lstTimezones, True, Nothing)
            If lstChangedtimezones.Count > 0 Then RaiseTimezonesRemoved(lstChangedtimezones)

            ' Intervals are checked against their own table, using the intervals from every mapped
            ' schedule.
            Dim lstChangedTzIntervals As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords("timezone_intervals", lstTimezoneIntervals, True, Nothing)
            If lstChangedTzIntervals IsNot Nothing AndAlso lstChangedTzIntervals.Count > 0 Then RaiseTimezoneIntervalsRemoved(lstChangedTzIntervals)
        End If

        Return bResult
    End Function


    ''' <summary>
    ''' Loads the stored users and groups into hashtables keyed by external_id. It then fetches
    ''' every access level and, for each, the people linked to it, and turns each (access level,
    ''' person key) pair into a groups_users record. Unlike the other methods, the raise and the
    ''' removal check sit inside the Try, so an exception means nothing is raised.
    ''' </summary>
    Private Function UpdateUserGroups(Optional ByVal bPartial As Boolean = False) As Boolean

        RaiseLoggedEvent("FeenicsUpdateUserGroups", Logging.LOG_TYPE.DEBUG)

        Dim bResult As Boolean = False
        Dim hshUsers As New Hashtable
        Dim hshGroups As New Hashtable
        Dim bConnmyCon As DbConnection = Nothing

        Dim lstNewGroupUserData As New List(Of Ralvaria.Models.BaseData)

        Try

            bConnmyCon = g_dbConn.CreateDbConnection("")
            bConnmyCon.Open()

            ' These lookups let MapGroupUsersData resolve the API keys to local rows. Both are
            ' loaded before any API call, over the same connection.
            hshUsers = GetTableMappingsIntoHashTable("users", "external_id", False, bConnmyCon, Nothing)
            hshGroups = GetTableMappingsIntoHashTable("groups", "external_id", False, bConnmyCon, Nothing)

            Dim apiGroups As IEnumerable(Of AccessLevelInfo) = Nito.AsyncEx.AsyncContext.Run(Function() GetFeenicsDataAsync(DataManagerBase.modDataManagerEnums.LISTS.GROUPS, 0, 0, Nothing, Nothing, Nothing, Nothing))
            If apiGroups IsNot Nothing Then
                Dim lstGroups = apiGroups.ToList
                If lstGroups IsNot Nothing Then

                    bResult = True

                    If lstGroups.Count > 0 Then
                        For Each objGrp In lstGroups

                            ' One extra API call per access level. A call that returns Nothing or
                            ' an empty list adds no rows for that level, and the run still counts
                            ' as successful.
                            Dim apiLinkedUsers As IEnumerable(Of PersonInfo) = Nito.AsyncEx.AsyncContext.Run(Function() GetAccessLevelPeople(objGrp.Key))
                            If apiLinkedUsers IsNot Nothing Then

                                Dim lstLinkedUsers = apiLinkedUsers.ToList
                                If lstLinkedUsers IsNot Nothing AndAlso lstLinkedUsers.Count > 0 Then

                                    For Each objLnk In lstLinkedUsers
                                        Dim extKey = objLnk.Key
                                        ' Pairs that MapGroupUsersData cannot turn into a record
                                        ' come back as Nothing and are skipped.
                                        Dim GrpUData = MapGroupUsersData(objGrp, extKey, hshUsers, hshGroups, -1)
                                        If GrpUData IsNot Nothing Then lstNewGroupUserData.Add(GrpUData)
                                    Next
                                End If
                            End If
                        Next
                    End If
                Else
                    bResult = False
                    RaiseLoggedEvent("Failed to Update User Groups : ", Logging.LOG_TYPE.CRITICAL)
                End If
            End If

            If lstNewGroupUserData.Count > 0 Then RaiseGroupsUsersUpdated(lstNewGroupUserData)

            If bResult = True Then
                ' The complete membership list built across all access levels is the reference.
                ' Stored memberships not in it are raised as removed.
                Dim lstChangedGrpUsers As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords("groups_users", lstNewGroupUserData, True, Nothing)
                If lstChangedGrpUsers.Count > 0 Then RaiseGroupsUsersRemoved(lstChangedGrpUsers)
            End If

        Catch ex As Exception
            bResult = False
            RaiseLoggedEvent("Failed to Update User Groups " & ex.Message, Logging.LOG_TYPE.CRITICAL)
        Finally
            If bConnmyCon IsNot Nothing Then
                If bConnmyCon.State <> ConnectionState.Closed Then
                    bConnmyCon.Close()
                End If
                bConnmyCon.Dispose()
                bConnmyCon = Nothing
            End If
        End Try

        Return bResult

    End Function


    ''' <summary>
    ''' Fetches all holiday days in one call and maps each into a holiday record. Success is
    ''' declared as soon as the fetch is non-null, so an empty result still leads to a removal check
    ''' against an empty list.
    ''' </summary>
    Private Function UpdateHolidays() As Boolean

        RaiseLoggedEvent("FeenicsUpdateHolidays", Logging.LOG_TYPE.DEBUG)

        Dim lstHolidays As New List(Of Ralvaria.Models.BaseData)
        Dim bResult As Boolean = False

        Try
            Dim apiHolidays As IEnumerable(Of Feenics.Keep.WebApi.Model.HolidayDayInfo) = Nito.AsyncEx.AsyncContext.Run(Function() GetFeenicsDataAsync(DataManagerBase.modDataManagerEnums.LISTS.HOLIDAYS, 0, 0, Nothing, Nothing, Nothing, Nothing))
            If apiHolidays IsNot Nothing Then
                bResult = True

                Dim lstHolidayDays As List(Of Feenics.Keep.WebApi.Model.HolidayDayInfo) = apiHolidays.ToList()
                If lstHolidayDays IsNot Nothing Then
                    If lstHolidayDays.Count > 0 Then
                        For Each objHoliday As Feenics.Keep.WebApi.Model.HolidayDayInfo In lstHolidayDays
                            Dim holiday = MapHolidaysData(objHoliday)
                            If holiday IsNot Nothing Then
                                lstHolidays.Add(holiday)
                            End If
                        Next
                    End If
                Else
                    bResult = False
                    RaiseLoggedEvent("Failed to Update Holidays : ", Logging.LOG_TYPE.CRITICAL)
                End If
            End If
        Catch ex As Exception
            bResult = False
            RaiseLoggedEvent("Failed to Update Holidays : " & ex.Message, Logging.LOG_TYPE.CRITICAL)
        End Try

        ' Raised even after an exception, so holidays mapped before the failure are still
        ' published.
        If lstHolidays.Count > 0 Then RaiseHolidaysUpdated(lstHolidays)

        If bResult = True Then
            Dim lstChangedHolidays As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords("holidays", lstHolidays, True, Nothing)
            If lstChangedHolidays.Count > 0 Then RaiseHolidaysRemoved(lstChangedHolidays)
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Uses GetAllLocalAreas rather than GetFeenicsDataAsync. bResult starts False by default and
    ''' becomes True for any non-null result, empty or not.
    ''' </summary>
    Private Function UpdateZones() As Boolean
        RaiseLoggedEvent("FeenicsUpdateZones", Logging.LOG_TYPE.DEBUG)
        Dim lstZones As New List(Of Ralvaria.Models.BaseData)
        Dim bResult As Boolean

        Try
            Dim apiZones = Nito.AsyncEx.AsyncContext.Run(Function() GetAllLocalAreas())
            If apiZones IsNot Nothing Then
                bResult = True
                If apiZones.Count > 0 Then
                    For Each Zone In apiZones
                        Dim ZoneData = MapZoneData(Zone)
                        If ZoneData IsNot Nothing Then
                            lstZones.Add(ZoneData)
                        End If
                    Next
                End If
            Else
                bResult = False
                RaiseLoggedEvent("Failed to Update Zones : ", Logging.LOG_TYPE.CRITICAL)
            End If
        Catch ex As Exception
            bResult = False
            RaiseLoggedEvent("Failed to Update Zones : " & ex.Message, Logging.LOG_TYPE.CRITICAL)
        End Try

        ' Zones mapped before an exception are still raised. The removal check below runs only
        ' when bResult is True.
        If lstZones.Count > 0 Then RaiseZonesUpdated(lstZones)

        If bResult = True Then
            Dim lstChangedZones As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords("zones", lstZones, True, Nothing)
            If lstChangedZones.Count > 0 Then RaiseZonesRemoved(lstChangedZones)
        End If

        Return bResult
    End Function


End Class
