' Downloads readers, time zones, users with their badges and clearance-code memberships, and badge
' pictures from a REST service, and turns its JSON objects into the shared data-model records.
' Each Update function fetches JSON arrays through GetAPIDataAsArray, builds BaseData records with
' a Map function, and publishes them through the Raise...Updated events, page by page where the
' API pages. Removals are raised only after a download finishes without any failure, and for users
' and pictures only when the run is not partial: the collected keys go to GetDeletedRecords and
' its result goes to a Raise...Removed event. Users and pictures first read external-ID mappings
' from the local database over a short-lived connection, which is released before any API call.
Imports System.Data.Common
Imports DataManagerBase
Imports Honeywell.ProWatch.DataService
Imports Newtonsoft.Json.Linq
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Partial Public Class ProwatchRESTDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Blob type description accepted alongside m_sCustomBlobType when UpdatePictures picks which
    ''' blob becomes a badge's picture.
    ''' </summary>
    Private Const DEFAULT_BLOB_TYPE As String = "Badge Photo"

#Region "Update Records"
    ''' <summary>
    ''' Fetches logical devices once per configured hardware class, maps each to reader records
    ''' appended to the caller's list, then raises removals and updates; returns True only if every
    ''' class download returned an array.
    ''' </summary>
    Private Function UpdateReaders(ByRef lstReaders As List(Of BaseData)) As Boolean
        Dim bRet As Boolean = False
        Dim iTotalReaders = 0
        Dim jaDataRoot As JArray
        Dim iPageSize = m_iPageSize
        Dim iCtr As Integer = 0
        Dim bDriverSpecified As Boolean = False
        Dim bFailed As Boolean = False
        Dim sDriversIDS() As String
        ' With no hardware classes configured, the single "TEST" entry only makes the loop below
        ' run once against the unscoped "/logdevs/true" path; the value itself reaches only the
        ' debug log.
        If Not String.IsNullOrEmpty(m_sReaderHardwareClasses) Then
            bDriverSpecified = True
            sDriversIDS = m_sReaderHardwareClasses.Split(","c)
        Else
            sDriversIDS = {"TEST"}
        End If
        Dim sFilter As String = ""
        Dim sAPIPath = "/logdevs/true"
        ' Each comma-separated name becomes one OData Contains clause joined with " or ", e.g.
        ' "North,South" gives "Contains(Description,'North') or Contains(Description,'South')".
        If Not String.IsNullOrEmpty(m_sReaderNameFilter) Then
            Dim aReaderFilters() As String = m_sReaderNameFilter.Split(","c)
            If aReaderFilters IsNot Nothing AndAlso aReaderFilters.Length > 0 Then
                For Each sNameFilter As String In aReaderFilters
                    If Not String.IsNullOrEmpty(sFilter) Then
                        sFilter = sFilter & " or "
                    End If
                    sFilter = sFilter & "Contains(Description,'" & sNameFilter & "')"
                Next
            End If
        End If

        ' Classes "5,7" produce the requests "/hwclass/5/logdevs/true" and
        ' "/hwclass/7/logdevs/true", each with the same $filter appended.
        For Each sHardwareClass As String In sDriversIDS
            Try
                If bDriverSpecified Then
                    sAPIPath = String.Format("/hwclass/{0}/logdevs/true", sHardwareClass)
                Else
                    sAPIPath = "/logdevs/true"
                End If
                If Not String.IsNullOrEmpty(sFilter) Then
                    sAPIPath = sAPIPath & "?$filter=" & sFilter
                End If
                If m_bDebugLogDevInfo Then RaiseLoggedEvent("Getting Readers for Class: " & sHardwareClass, LOG_TYPE.DEBUG)
                jaDataRoot = GetAPIDataAsArray(sAPIPath, 0, 0)
                If jaDataRoot IsNot Nothing Then
                    ' bFailed is never reset, so once one class fails, a later class that succeeds
                    ' still leaves the result False.
                    bRet = Not bFailed
                    If jaDataRoot.Count > 0 Then
                        iTotalReaders = jaDataRoot.Count
                        iCtr = iCtr + 1
                        For Each jToken As JObject In jaDataRoot
                            If jToken IsNot Nothing Then
                                ' A second, client-side filter: a single case-sensitive substring
                                ' of Description, applied after the server-side $filter.
                                If String.IsNullOrEmpty(m_sReadersNameFilter) OrElse NullToString(jToken("Description"), "").Contains(m_sReadersNameFilter) Then
                                    If m_bDebugLogDevInfo Then RaiseLoggedEvent(PrintLogDev(jToken), LOG_TYPE.DEBUG)
                                    ' One logical device can yield several reader records; all of
                                    ' them go into lstReaders, which is ByRef, so the caller
                                    ' receives the accumulated list.
                                    Dim lstReadersData As List(Of BaseData) = MapReaderData(jToken)
                                    If lstReadersData IsNot Nothing AndAlso lstReadersData.Count > 0 Then
                                        For Each oData As BaseData In lstReadersData
                                            lstReaders.Add(oData)
                                        Next
                                    End If
                                End If
                            End If
                        Next
                    End If
                Else
                    RaiseLoggedEvent("Failed to Download Readers - API returned nothing", LOG_TYPE.ERROR)
                    bRet = False
                    bFailed = True
                End If

            Catch exAPI As Exception
                RaiseLoggedEvent("Error in Downloading Readers. Message- " & exAPI.Message, LOG_TYPE.ERROR)
                bRet = False
                bFailed = True
            End Try
        Next
        ' The deletion check needs the complete reader set, so it runs only when no class failed;
        ' otherwise readers from a failed class would look deleted.
        If bRet = True Then
            Dim lstDeletedReaders As List(Of BaseData) = GetDeletedRecords("readers", lstReaders, True, Nothing)
            If lstDeletedReaders.Count > 0 Then
                RaiseReadersRemoved(lstDeletedReaders)
            End If
        End If
        ' Readers collected before a failure are still published as updates even though no
        ' removals are raised.
        If lstReaders.Count > 0 Then
            RaiseReadersUpdated(lstReaders)
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Downloads all time zones with their schedules in one unpaged call; each schedule becomes an
    ''' interval record attached to its time zone as a "timezone_id" dependency.
    ''' </summary>
    Private Function UpdateTimeZones() As Boolean
        Dim bRet As Boolean = True
        Dim lstTimezonesData As New List(Of BaseData)
        Dim lstTimezoneIntervals As New List(Of BaseData)
        Dim jaDataRoot As JArray = Nothing
        Try
            jaDataRoot = GetAPIDataAsArray("/Timezones", 0, 0)
            ' An empty answer counts as a failure, so the removal check below never runs against
            ' an empty list.
            If jaDataRoot IsNot Nothing AndAlso jaDataRoot.Count > 0 Then
                Dim jToken As JObject
                For Each jToken In jaDataRoot
                    If jToken IsNot Nothing Then
                        Dim oTimezone As TimezoneData = MapTimezoneData(jToken)
                        If oTimezone IsNot Nothing Then
                            lstTimezonesData.Add(oTimezone)
                            If jToken.ContainsKey("Schedules") Then
                                Dim jaErrorSchedules As JArray = CType(jToken("Schedules"), JArray)
                                ' Day numbers are 1-based positions in the Schedules array; the
                                ' counter advances even when an entry maps to Nothing, so the
                                ' third schedule is always day 3.
                                Dim iDayCtr As Integer = 0
                                Dim jaToken2 As JToken
                                For Each jaToken2 In jaErrorSchedules
                                    iDayCtr = iDayCtr + 1
                                    Dim oTimeInterval As TimezoneIntervalData = MapTimezoneIntervalData(CType(jaToken2, JObject), iDayCtr)
                                    If oTimeInterval IsNot Nothing Then
                                        lstTimezoneIntervals.Add(oTimeInterval)
                                        ' Intervals reach the data layer only through this
                                        ' dependency on their time zone; lstTimezoneIntervals
                                        ' itself is not raised.
                                        oTimezone.lstDependencies.Add(New BaseDataDependency("timezone_id", oTimeInterval, ""))
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
            Else
                bRet = False
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Failed to Download Timezones - Message : " & ex.Message, LOG_TYPE.ERROR)
            bRet = False
        End Try
        ' Removals are computed only after a complete download; an exception mid-loop skips them
        ' but still lets the partial list be raised below.
        If bRet = True Then
            Dim lstDeletedTimezones As List(Of BaseData) = GetDeletedRecords("timezones", lstTimezonesData, True, Nothing)
            If lstDeletedTimezones.Count > 0 Then
                RaiseTimezonesRemoved(lstDeletedTimezones)
            End If
        End If
        If lstTimezonesData.Count > 0 Then
            RaiseTimezonesUpdated(lstTimezonesData)
            lstTimezonesData.Clear()
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Update User Data
    ''' </summary>
    ''' <param name="lstMainUsers"></param>
    ''' <param name="bPartial"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function UpdateUsersBadgesAndUserGroups(ByRef lstMainUsers As List(Of BaseData), Optional bPartial As Boolean = False) As Boolean
        ' Returns False when the mapping read fails, a page comes back as Nothing, or an exception
        ' occurs; in each case last_changed_sync is not advanced and no removals are raised, but
        ' pages already processed stay published.
        Dim bRet As Boolean = True
        Dim jaData As JArray
        Dim lstUserData As New List(Of BaseData)
        Dim lstUserGroupData As New List(Of BaseData)
        ' Seeded with the page size only so the loop is entered. The loop ends on an empty
        ' page, after the one unpaged answer of a partial run, or when a page comes back as
        ' Nothing, which also marks failure.
        Dim iTotalUsers As Integer = m_iPageSize
        Dim iPageNo As Integer = 1
        ' Mapping tables are read once and reused for every page: company IDs for MapBadge and
        ' group IDs for MapGroupUser.
        Dim htCompaniesExternalID As New Hashtable
        Dim htUserGroupExternalIDs As New Hashtable
        ' htBadges starts empty and is shared by every MapBadge call across all pages of this run.
        Dim htBadges As New Hashtable
        Dim conn As DbConnection = Nothing
        Dim lastchanged As Date = Date.MinValue
        Dim oBadgeAllLstData As New List(Of BaseData)
        Dim oUserGroupAllLstData As New List(Of BaseData)

        ' If the mappings cannot be read, the download still proceeds with empty tables, but bRet
        ' stays False, so the sync time and removals are skipped.
        Try
            Dim sError As String = ""
            conn = g_dbConn.CreateDbConnection(sError)
            conn.Open()
            htCompaniesExternalID = GetTableMappingsIntoHashTable("companies", "external_id", False, conn, Nothing)
            htUserGroupExternalIDs = GetTableMappingsIntoHashTable("groups", "external_id", False, conn, Nothing)
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get Company Mapping " & ex.Message, LOG_TYPE.ERROR)
        Finally
            If conn IsNot Nothing Then
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try
        Try
            Dim aBadgeFields As JArray = GetAPIDataAsArray("/BadgeFields", 0, 0)
            While iTotalUsers > 0
                Dim lstBadgeData As New List(Of BaseData)
                Dim sPath As String = ""
                If bPartial Then
                    ' A partial run asks for badges modified between the stored last_changed_sync
                    ' and now; with no stored value both ends are the current time.
                    Dim dtLastChanged As Date = Now
                    If m_htSettings.Item("last_changed_sync") IsNot Nothing Then
                        dtLastChanged = CDate(m_htSettings.Item("last_changed_sync"))
                    End If
                    ' The stored time is local; the server offset in seconds is added at read
                    ' time, e.g. an offset of -3600 moves the window start back one hour.
                    If m_dblServerTimeOffset <> 0 Then
                        dtLastChanged = dtLastChanged.AddSeconds(m_dblServerTimeOffset)
                    End If
                    ' The "s" format gives the sortable yyyy-MM-ddTHH:mm:ss form used in the path.
                    sPath = String.Format("/badges/modified/{0}/{1}", dtLastChanged.ToString("s"), Now.ToString("s"))
                Else
                    ' Full runs page until an empty page: with page size 500 and 1200 badges,
                    ' pages 1, 2 and 3 return 500, 500 and 200, and page 4 returns 0 and ends the
                    ' loop.
                    sPath = String.Format("/badges/cards/paging/{0}/{1}", m_iPageSize, iPageNo)
                End If
                sPath = GetPathWithODataParams(sPath)
                jaData = GetAPIDataAsArray(sPath, 0, 0)
                If jaData IsNot Nothing Then
                    ' Leaving here skips the per-page bookkeeping, and bRet keeps its current
                    ' value, so an empty page is a normal end.
                    If jaData.Count = 0 Then
                        Exit While
                    End If
                    For Each jToken As JObject In jaData
                        ' The exclusion applies only when both settings are set; the first custom
                        ' field whose ColumnName matches decides: a TextValue starting with the
                        ' filter skips the badge, any other value keeps it. With field "Dept" and
                        ' filter "EXT", "EXT-01" is skipped and "INT-01" kept.
                        If Not String.IsNullOrEmpty(m_sExcludeBadgeFilter) AndAlso Not String.IsNullOrEmpty(m_sExcludeBadgeFieldName) Then
                            Dim bCancel As Boolean = False
                            If jToken("CustomBadgeFields") IsNot Nothing Then
                                For Each jCustomField As JObject In jToken("CustomBadgeFields")
                                    If jCustomField IsNot Nothing Then
                                        If jCustomField("ColumnName") IsNot Nothing AndAlso jCustomField("TextValue") IsNot Nothing Then
                                            If NullToString(jCustomField("ColumnName"), "") = m_sExcludeBadgeFieldName Then
                                                If Not NullToString(jCustomField("TextValue"), "").StartsWith(m_sExcludeBadgeFilter) Then
                                                    Exit For
                                                End If
                                                bCancel = True
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                            If bCancel = True Then Continue For
                        End If
                        ' Each badge record from the API is mapped as one user; its cards and
                        ' their clearance codes become dependencies of that user.
                        Dim oUserData As BaseData = MapUser(jToken, jToken("CustomBadgeFields"))
                        If oUserData IsNot Nothing Then
                            lstUserData.Add(oUserData)
                            If lastchanged < NullToDate(jToken("LastModified")) Then
                                lastchanged = NullToDate(jToken("LastModified"))
                            End If
                            'changes for Badges (Cards) inside the user data block
                            If jToken.ContainsKey("Cards") Then
                                Dim jaBadges As JArray = CType(jToken("Cards"), JArray)
                                ' iCompanyId starts at -1 for each user and is checked after every
                                ' card; only a positive value overwrites the user's company_id, so
                                ' a later card can replace an earlier card's company.
                                Dim iCompanyId As Integer = -1
                                For Each jBadgeToken As JObject In jaBadges
                                    Dim oBadgeData As BaseData
                                    oBadgeData = MapBadge(jBadgeToken, htBadges, htCompaniesExternalID, iCompanyId)
                                    If oBadgeData IsNot Nothing Then
                                        ' Badges are linked to their user as "user_id"
                                        ' dependencies and also collected for the page's badge
                                        ' event.
                                        oUserData.lstDependencies.Add(New BaseDataDependency("user_id", oBadgeData, ""))
                                        If iCompanyId > 0 Then
                                            TryCast(oUserData, UserData).company_id = iCompanyId
                                        End If
                                        lstBadgeData.Add(oBadgeData)
                                    End If

                                    'changes for users_groups inside Badge block
                                    If jBadgeToken.ContainsKey("ClearanceCodes") Then
                                        ' Clearance codes are read for every card, even when
                                        ' MapBadge returned Nothing for it.
                                        Dim jaUserGroups As JArray = CType(jBadgeToken("ClearanceCodes"), JArray)
                                        For Each jUserGroups As JToken In jaUserGroups
                                            Dim oUserGroupData As GroupUserData = CType(MapGroupUser(CType(jUserGroups, JObject), htUserGroupExternalIDs), GroupUserData)
                                            If oUserGroupData IsNot Nothing Then
                                                oUserData.lstDependencies.Add(New BaseDataDependency("user_id", oUserGroupData, ""))
                                                lstUserGroupData.Add(oUserGroupData)
                                            End If
                                        Next
                                    End If

                                Next
                            End If
                        End If

                    Next
                    ' The loop condition uses the raw page size from the API, not the number of
                    ' records kept after exclusion or mapping.
                    iTotalUsers = jaData.Count
                    iPageNo = iPageNo + 1
                    If lstUserData.Count > 0 Then
                        RaiseUsersUpdated(lstUserData, Nothing)
                        ' The counts logged here are the number of records in the page, not the
                        ' number of mapped users, badges or memberships.
                        RaiseLoggedEvent("Users added : " & iTotalUsers, LOG_TYPE.ACTIONS)
                    End If

                    If lstBadgeData.Count > 0 Then
                        RaiseBadgesUpdated(lstBadgeData)
                        RaiseLoggedEvent("Badges added : " & iTotalUsers, LOG_TYPE.ACTIONS)
                    End If
                    If lstUserData.Count > 0 Then
                        RaiseGroupsUsersUpdated(lstUserGroupData)
                        RaiseLoggedEvent("UserGroups added : " & iTotalUsers, LOG_TYPE.ACTIONS)
                    End If
                    ' Only id and external_id are carried into the run-wide lists used for the
                    ' final removal checks; the full page lists are cleared right after.
                    For Each data As BaseData In lstUserData
                        Dim oData As New BaseData
                        oData.id = data.id
                        oData.external_id = data.external_id
                        lstMainUsers.Add(oData)
                    Next

                    For Each data As BaseData In lstBadgeData
                        Dim oData As New BaseData
                        oData.id = data.id
                        oData.external_id = data.external_id
                        oBadgeAllLstData.Add(oData)
                    Next

                    For Each data As BaseData In lstUserGroupData
                        Dim oData As New BaseData
                        oData.id = data.id
                        oData.external_id = data.external_id
                        oUserGroupAllLstData.Add(oData)
                    Next
                    lstUserData.Clear()
                    lstBadgeData.Clear()
                    lstUserGroupData.Clear()
                    ' The modified-badges path is not paged, so a partial run makes exactly one
                    ' request.
                    If bPartial Then Exit While
                Else
                    ' A Nothing page ends the loop and marks the run as failed.
                    iTotalUsers = 0
                    bRet = False
                End If
            End While
            ' The new sync time is the local time after all pages are done; it is stored in
            ' m_htSettings and reported so it can be persisted.
            If bRet = True Then
                m_htSettings("last_changed_sync") = Now
                RaiseTableStateChangedFromDataManager("last_changed_sync", m_htSettings("last_changed_sync"))
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get Users Data " & ex.Message, LOG_TYPE.ERROR)
        End Try
        ' Removals are skipped on partial runs, where the collected lists hold only the modified
        ' batch and not the full set of users, badges and memberships.
        If bRet = True AndAlso Not bPartial Then
            Dim lstRemove As List(Of BaseData) = GetDeletedRecords("users", lstMainUsers, True, Nothing)
            If lstRemove IsNot Nothing AndAlso lstRemove.Count > 0 Then
                RaiseUsersRemoved(lstRemove)
            End If
            Dim lstRemoveBadge As List(Of BaseData) = GetDeletedRecords("badges", oBadgeAllLstData, True, Nothing)
            If lstRemoveBadge IsNot Nothing AndAlso lstRemoveBadge.Count > 0 Then
                RaiseBadgesRemoved(lstRemoveBadge)
            End If

            Dim lstRemoveUserGroup As List(Of BaseData) = GetDeletedRecords("groups_users", oUserGroupAllLstData, True, Nothing)
            If lstRemoveUserGroup IsNot Nothing AndAlso lstRemoveUserGroup.Count > 0 Then
                RaiseGroupsUsersRemoved(lstRemoveUserGroup)
            End If
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Pages through badge blobs and keeps at most one picture per badge; bPartial only controls
    ''' whether removals are computed, so every run downloads all pages.
    ''' </summary>
    Private Function UpdatePictures(Optional bPartial As Boolean = False) As Boolean
        Dim bRet As Boolean = True
        Dim jaDataRoot As JArray = Nothing
        Dim oPictureLstData As New List(Of BaseData)
        ' Seeded only so the loop is entered; the requests themselves use m_iPicturePageSize, and
        ' an empty page sets this to 0 and ends the loop.
        Dim iTotalPictures As Integer = m_iPageSize
        Dim iPageNo As Integer = 1
        Dim htUsersExternalID As New Hashtable
        Dim conn As DbConnection = Nothing
        Dim lastchanged As Date = Date.MinValue
        Dim iTotalRecords As Integer = 0

        ' Users' external-ID mapping lets MapPicture link each picture to a user; a failure here
        ' marks the run failed but the download still proceeds.
        Try
            Dim sError As String = ""
            conn = g_dbConn.CreateDbConnection(sError)
            conn.Open()
            htUsersExternalID = GetTableMappingsIntoHashTable("users", "external_id", False, conn, Nothing)
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get User Mapping " & ex.Message, LOG_TYPE.ERROR)
        Finally
            If conn IsNot Nothing Then
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                    conn.Dispose()
                End If
                conn = Nothing
            End If
        End Try
        Try
            While iTotalPictures > 0
                Dim lstTmpPictureData As New List(Of BaseData)
                jaDataRoot = GetAPIDataAsArray(String.Format("/badges/blobs/paging/{0}/{1} ", m_iPicturePageSize, iPageNo), 0, 0)
                If jaDataRoot IsNot Nothing Then
                    Dim jToken As JObject
                    For Each jToken In jaDataRoot
                        Dim sBadgeID As String = CStr(jToken("BadgeID"))
                        ' Entries without a Blobs array contribute nothing.
                        If jToken.ContainsKey("Blobs") AndAlso jToken("Blobs") IsNot Nothing AndAlso jToken("Blobs").Type = JTokenType.Array Then
                            Dim jFirstBlob As JObject = Nothing
                            Dim jaBlobs As JArray = CType(jToken("Blobs"), JArray)
                            Dim bFound As Boolean = False

                            ' Blobs are scanned in array order and the first blob whose type
                            ' matches either the custom type or the default type wins, so a
                            ' default-type blob listed before a custom-type one is chosen.
                            For ctr As Integer = 0 To jaBlobs.Count - 1
                                Dim bBlobFound As Boolean = False
                                Dim jPicture As JObject = CType(jaBlobs(ctr), JObject)
                                If jPicture IsNot Nothing Then
                                    If ctr = 0 Then
                                        jFirstBlob = jPicture
                                    End If

                                    If jPicture.ContainsKey("BlobType") Then
                                        Dim sBlobTypeName As String = NullToString(jPicture("BlobType").Item("Description"), "")
                                        If Not String.IsNullOrEmpty(sBlobTypeName) Then
                                            ' The custom type is compared first, then the default
                                            ' type, for the same blob.
                                            If Not bBlobFound Then bBlobFound = (sBlobTypeName = m_sCustomBlobType)
                                            If Not bBlobFound Then bBlobFound = (sBlobTypeName = DEFAULT_BLOB_TYPE)
                                            If bBlobFound Then
                                                bFound = True
                                                Dim oBaseData As BaseData = MapPicture(jPicture, htUsersExternalID, sBadgeID)
                                                If oBaseData IsNot Nothing Then
                                                    iTotalRecords = iTotalRecords + 1
                                                    lstTmpPictureData.Add(oBaseData)
                                                    ' A match that maps to Nothing does not stop the
                                                    ' scan, so a later matching blob can still be used;
                                                    ' because bFound is already set, the first-blob
                                                    ' fallback is then skipped.
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                            ' If we didn't find any image with the specific badge type yet, use the first image we found
                            If Not bFound AndAlso jFirstBlob IsNot Nothing Then
                                ' Fallback when no blob matched either type: the blob at index 0,
                                ' if it is an object, is mapped instead.
                                RaiseLoggedEvent(String.Format("Badge found with no blob type matching {0} or {1}. Using first image.", m_sCustomBlobType, DEFAULT_BLOB_TYPE), LOG_TYPE.WARNING)
                                Dim oBaseData As BaseData = MapPicture(jFirstBlob, htUsersExternalID, sBadgeID)
                                If oBaseData IsNot Nothing Then
                                    iTotalRecords = iTotalRecords + 1
                                    lstTmpPictureData.Add(oBaseData)
                                End If
                            End If
                        End If
                    Next
                    ' Unlike the user download, there is no explicit empty-page exit; a page count
                    ' of 0 here ends the loop.
                    iTotalPictures = jaDataRoot.Count
                    iPageNo = iPageNo + 1
                    If lstTmpPictureData.Count > 0 Then
                        RaisePicturesUpdated(lstTmpPictureData)
                        ' iTotalRecords is a running total across all pages, so each log line
                        ' shows the cumulative count.
                        RaiseLoggedEvent("Total Pictures added : " & iTotalRecords, LOG_TYPE.ACTIONS)
                    End If
                    For Each data As BaseData In lstTmpPictureData
                        Dim oData As New BaseData
                        oData.id = data.id
                        oData.external_id = data.external_id
                        oPictureLstData.Add(oData)
                    Next
                    lstTmpPictureData.Clear()
                Else
                    iTotalPictures = 0
                    bRet = False
                End If
            End While
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get Pictures Data " & ex.Message, LOG_TYPE.ERROR)
        End Try
        ' Removal detection needs every page to have downloaded; any failure leaves earlier
        ' updates in place without removing anything.
        If bRet = True AndAlso Not bPartial Then
            Dim lstRemove As List(Of BaseData) = GetDeletedRecords("pictures", oPictureLstData, True, Nothing)
            If lstRemove IsNot Nothing AndAlso lstRemove.Count > 0 Then
                RaisePicturesRemoved(lstRemove)
            End If
        End If

        Return bRet
    End Function

#End Region

#Region "Map Data"
    ''' <summary>
    ''' htZones is keyed by the raw AreaID; an existing row seeds the record with its stored fields,
    ''' and a new zone gets outside defaults only when m_bAssumeZonesOutside is set.
    ''' </summary>
    Public Function MapZoneData(jsonObject As JObject, htZones As Hashtable) As ZoneData
        Dim oZoneData As ZoneData = Nothing
        Dim sExternalID As String = CStr(jsonObject.Item("AreaID"))
        Dim sDescription As String = CStr(jsonObject.Item("Description"))
        If htZones.ContainsKey(sExternalID) Then
            oZoneData = New ZoneData(CType(htZones.Item(sExternalID), DataRow))
        Else
            oZoneData = New ZoneData
            If m_bAssumeZonesOutside Then
                oZoneData.is_hazard_area = False
                oZoneData.is_muster_point = False
                oZoneData.zone_outside = True
            End If
        End If
        ' External ID and name are always overwritten from the API, so renames in the source are
        ' applied even to zones found in htZones.
        oZoneData.external_id = GetExternalIDPrefix() & sExternalID
        oZoneData.name = sDescription
        Return oZoneData
    End Function
    ''' <summary>
    ''' Returns Nothing for a null object; the external ID is the raw CompanyID, with no
    ''' GetExternalIDPrefix applied, unlike zones, badge types and groups.
    ''' </summary>
    Public Function MapCompanyData(jsonObject As JObject) As CompanyData
        Dim oNewCompanyData As New CompanyData
        If jsonObject IsNot Nothing Then
            Dim sID As String = CStr(jsonObject.Item("CompanyID"))
            Dim sDescription As String = CStr(jsonObject.Item("Description"))
            oNewCompanyData.external_id = sID
            oNewCompanyData.name = sDescription

            ' Address fields are set only when the key exists; a key with a null value becomes "".
            If jsonObject.ContainsKey("Address1") Then oNewCompanyData.address = NullToString(jsonObject("Address1"), "")
            If jsonObject.ContainsKey("City") Then oNewCompanyData.city = NullToString(jsonObject("City"), "")
            If jsonObject.ContainsKey("State") Then oNewCompanyData.state = NullToString(jsonObject("State"), "")
            If jsonObject.ContainsKey("Zip") Then oNewCompanyData.zip = NullToString(jsonObject("Zip"), "")
            Return oNewCompanyData
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns Nothing for a null object; the external ID is the prefix followed by BadgeTypeID, or
    ''' just the prefix if that field is null.
    ''' </summary>
    Public Function MapBadgeTypeData(jsonObject As JObject) As BadgeTypeData
        Dim oBadgeTypeData As New BadgeTypeData
        If jsonObject IsNot Nothing Then
            oBadgeTypeData.external_id = GetExternalIDPrefix() & NullToString(jsonObject.Item("BadgeTypeID"), "")
            oBadgeTypeData.name = CStr(jsonObject.Item("Description"))
            Return oBadgeTypeData
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Clearance codes map to groups; the external ID is the prefix followed by ClearCodeID, and a
    ''' null object gives Nothing.
    ''' </summary>
    Public Function MapGroupData(jsonObject As JObject) As GroupData
        Dim oGroupData As New GroupData
        If jsonObject IsNot Nothing Then
            oGroupData.external_id = GetExternalIDPrefix() & NullToString(jsonObject.Item("ClearCodeID"), "")
            oGroupData.name = CStr(jsonObject.Item("Description"))
            Return oGroupData
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds one group-reader link for each reader in htReaders whose external_data_2 equals the
    ''' entry's LogDev.LogDevID; returns an empty list when none match.
    ''' </summary>
    Public Function MapGroupReaderData(jsonObject As JObject, htReaders As Hashtable, htTimezones As Hashtable) As List(Of GroupReaderData)
        Dim lstGroupReaderData As New List(Of GroupReaderData)
        For Each oReaderData As Object In htReaders.Values
            ' Each value is indexed by column name, so htReaders values must support string
            ' indexing such as a DataRow; this is a linear scan of every reader for every call.
            If NullToString(oReaderData("external_data_2"), "").Equals(NullToString(jsonObject("LogDev").Item("LogDevID"), "")) Then
                Dim oGroupReaderData As New GroupReaderData
                ' Combines reader and clearance code, e.g. reader external_id "R10" with
                ' ClearCodeID "C3" gives "R10_C3".
                oGroupReaderData.external_id = NullToString(oReaderData("external_id"), "") & "_" & NullToString(jsonObject.Item("ClearCodeID"), "")
                ' The time zone is looked up by the prefixed TimeZoneID; a missing key returns
                ' Nothing from the Hashtable, which CInt turns into 0.
                oGroupReaderData.timezone_id = CInt(htTimezones.Item(Me.GetExternalIDPrefix() & NullToString(jsonObject("TimeZone").Item("TimeZoneID"), "")))
                ' A reader row without a usable id yields -1.
                oGroupReaderData.reader_id = NullToInteger(oReaderData("id"), -1)
                lstGroupReaderData.Add(oGroupReaderData)
            End If
        Next
        Return lstGroupReaderData
    End Function
#End Region
End Class
