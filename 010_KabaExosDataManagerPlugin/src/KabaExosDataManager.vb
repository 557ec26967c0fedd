' Pulls persons, badges, pictures, access-right profiles and grids, and per-person last-access
' data from an Exos REST API over HTTPS, and hands the results to the base data manager through
' its Raise... events. SetSettings loads connection values and per-model "last version" cursors;
' partial runs turn those cursors into $filter cutoffs and write advanced values back through
' RaiseTableStateChangedFromDataManager. List reads go through GetKabaExosAPIData, which pages
' with $skip/$top and logs in again on a 401. LoginToKabaExosAPI stores the returned session
' identifier, and GetRestClient sends it as the basic-auth password on every request. Update runs
' chain readers, groups/zones, users/badges and, on full runs, occupancy, and each step runs only
' if the one before it returned True.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports RestSharp.Authenticators
Imports Ralvaria.Models
Imports DataManagerBase
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.modGeneral
Imports System.Runtime.InteropServices

''' <summary>
''' Keeps connection settings, the session identifier and sync cursors as instance fields, which
''' SetSettings refills each time settings are applied and the login and update methods then change.
''' </summary>
Public Class KabaExosDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Host used for both the API base route and the login route; it becomes "localhost" when the
    ''' settings table has no server_ip.
    ''' </summary>
    Private m_sIPAddress As String = ""
    Private m_sPort As String = "443"
    Private m_sUserName As String = ""
    Private m_sPassword As String = ""
    Private m_bOverlyVerboseAPIData As Boolean = False
    Private m_bIgnoreSSLErrors As Boolean = False
    Private m_bGetPictures As Boolean = True
    ''' <summary>
    ''' Session identifier returned by a successful login and persisted under exos_login_identifier,
    ''' so a restart can reuse it; when it is empty, GetStatus logs in before any API call.
    ''' </summary>
    Private m_sIdentifier As String = ""

    Private m_iOldestActivityHours As Integer = 24
    ''' <summary>
    ''' Sync cursors keyed by model name with the "_last_version" suffix stripped; "persons" and
    ''' "occupancy" are the keys this class reads and advances.
    ''' </summary>
    Private htLastVersions As New Hashtable

    ''' <summary>
    ''' Page size sent as $top by GetKabaExosAPIData; a page shorter than this value ends the paging
    ''' loop.
    ''' </summary>
    Private m_iDetailProcessingSize As Integer = 200
    Private m_iConcurrentThreads As Integer = 10

    ''' <summary>
    ''' Has no offset or "Z", so cursors and filter values are sent exactly as they were formatted,
    ''' with no time zone attached.
    ''' </summary>
    Private Const ISO_8601_FORMAT As String = "yyyy-MM-ddTHH:mm:ss.fff"

    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Return modDataManagerEnums.DATAMANAGER_TYPE.KABA_EXOS
    End Function

    ''' <summary>
    ''' A Nothing table leaves every current value untouched, but any key missing from a non-empty
    ''' table resets that field to its default rather than keeping the previous value. Values are
    ''' converted late-bound, so a setting that cannot convert to the field's type throws.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        If ht Is Nothing Then Exit Sub
        MyBase.SetSettings(ht, dbConn)

        If ht.Contains("server_ip") Then
            m_sIPAddress = ht("server_ip")
        Else
            m_sIPAddress = "localhost"
        End If

        If ht.Contains("port") Then
            m_sPort = ht("port")
        Else
            m_sPort = "443"
        End If

        If ht.Contains("username") Then
            m_sUserName = ht("username")
        Else
            m_sUserName = ""
        End If

        If ht.Contains("password") Then
            m_sPassword = ht("password")
        Else
            m_sPassword = ""
        End If


        If ht.Contains("verbose_api_data") Then
            m_bOverlyVerboseAPIData = ht("verbose_api_data")
        Else
            m_bOverlyVerboseAPIData = False
        End If

        If ht.Contains("get_pictures") Then
            m_bGetPictures = ht("get_pictures")
        Else
            m_bGetPictures = True
        End If

        ' Copies every "<model>_last_version" entry into htLastVersions, e.g.
        ' "persons_last_version" becomes key "persons". Cursors already held are overwritten, not
        ' cleared, so a cursor missing from the new table keeps its old value.
        For Each sK As String In ht.Keys
            If sK.EndsWith("_last_version") Then
                htLastVersions(sK.Replace("_last_version", "")) = ht(sK)
            End If
        Next

        If ht.Contains("oldest_activity_hours") Then
            m_iOldestActivityHours = ht("oldest_activity_hours")
        Else
            m_iOldestActivityHours = 24
        End If

        If ht.Contains("detail_processing_size") Then
            m_iDetailProcessingSize = ht("detail_processing_size")
        Else
            m_iDetailProcessingSize = 200
        End If

        If ht.Contains("concurrent_threads") Then
            m_iConcurrentThreads = ht("concurrent_threads")
        Else
            m_iConcurrentThreads = 10
        End If


        ' Restores the persisted session identifier so GetStatus can try it before logging in
        ' again.
        If ht.Contains("exos_login_identifier") Then
            m_sIdentifier = ht("exos_login_identifier")
        Else
            m_sIdentifier = ""
        End If

    End Sub

    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim frm As New frmKabaExosDataManager()
        Return frm.ShowSettingsForm(m_htSettings, g_dbConn)
    End Function

    ''' <summary>
    ''' Gets no activities itself: it logs the finish line and returns True, or returns False when
    ''' activities from the data manager are turned off.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean
        If Not m_bActivitiesFromDM Then Return False 'Leave this here for the chance that they use it and dont mind the extra call

        RaiseLoggedEvent("Activity Update Finish:  " & Now.ToLongTimeString, Logging.LOG_TYPE.INFORMATION)

        Return True
    End Function

    ''' <summary>
    ''' Maps one access event object to BadgeActivityData, keeping the raw JSON in full_text.
    ''' entry_granted is set to True whatever the event contains.
    ''' </summary>
    Private Function MapBadgeActivity(ByVal jObj As JObject) As BadgeActivityData
        Dim act As New BadgeActivityData
        act.external_id = jObj("eventID")
        act.timestamp = jObj("eventDateTime")
        act.badge_no = jObj("credentialNumber")
        act.external_data = jObj("peopleID")
        act.reader_name = jObj("sourceID")
        act.user_name = jObj("objectName")
        act.entry_granted = True

        act.full_text = jObj.ToString

        Return act
    End Function

    ''' <summary>
    ''' Partial pass: readers plus both groups and zones, then only persons changed since the
    ''' persons cursor. Occupancy is not part of this pass; it runs through UpdateOccupancy.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        RaiseLoggedEvent("Partial Table Update Begin:  " & Now.ToLongTimeString, Logging.LOG_TYPE.INFORMATION)
        Dim bSuccess As Boolean = True
        Dim sErr As String = ""
        bSuccess = UpdateReadersAndGroups(True, sErr)

        If bSuccess Then bSuccess = UpdateUsersAndBadges(True, sErr)

        RaiseLoggedEvent("Partial Table Update Finish:  " & Now.ToLongTimeString, Logging.LOG_TYPE.INFORMATION)
        Return bSuccess
    End Function


    ''' <summary>
    ''' Mode 0 for UpdateGroupsAndZones means both groups and zones, including removal of zones,
    ''' groups and their links.
    ''' </summary>
    Private Function UpdateReadersAndGroups(bPartial As Boolean, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = True
        bSuccess = UpdateReaders(bPartial, sErr)
        If bSuccess Then bSuccess = UpdateGroupsAndZones(0, sErr)
        Return bSuccess
    End Function

    ''' <summary>
    ''' Returns True when occupancy pulling is off, so callers do not record a skipped step as a
    ''' failure.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
        If Not m_bPullOccupancy Then Return True

        Return UpdateOccupancyKaba(True)
    End Function

    ''' <summary>
    ''' Asks for persons sorted ascending by LastAccessDate, so the last record mapped holds the
    ''' newest access date and ends up as the next cursor. A full run takes every person; a partial
    ''' run keeps only accesses after the cursor. Returns False only when the API fetch fails.
    ''' </summary>
    Public Function UpdateOccupancyKaba(Optional bPartial As Boolean = False) As Boolean
        If Not m_bPullOccupancy Then Return True

        Dim bRetVal As Boolean = False

        Dim lstParams As New List(Of Parameter)
        lstParams.Add(New Parameter("$expand", "PersonAccessControlData,PersonBaseData", ParameterType.QueryString, True))
        lstParams.Add(New Parameter("$orderby", "PersonAccessControlData/LastAccessDate asc", ParameterType.QueryString, True))

        Dim sDataLastVersion As String = htLastVersions("occupancy")
        If bPartial Then
            ' With no stored cursor, a partial run looks back 24 hours from now, formatted with
            ' ISO_8601_FORMAT.
            If String.IsNullOrEmpty(sDataLastVersion) Then sDataLastVersion = Now.AddDays(-1).ToString(ISO_8601_FORMAT)
            ' The extra "ne null" clause drops persons who have no recorded access at all.
            lstParams.Add(New Parameter("$filter", "(PersonAccessControlData/LastAccessDate gt " & sDataLastVersion & ") AND (PersonAccessControlData/LastAccessDate ne null)", ParameterType.QueryString, True))
        End If

        Dim jObj As JArray = GetKabaExosAPIData("persons", lstParams)
        Dim lstLastZoneData As New List(Of BaseData)

        If jObj IsNot Nothing Then
            ' Local lookup tables that turn Exos person and grid IDs into local IDs for
            ' MapUsersLastZone.
            Dim htUsers = GetTableMappingsIntoHashTable("users", "external_id")
            Dim htZones = GetTableMappingsIntoHashTable("zones", "external_id")

            bRetVal = True
            For i As Integer = 0 To jObj.Count - 1
                Dim uLZ As UserLastZoneData = MapUsersLastZone(jObj(i), htUsers, htZones)
                If uLZ IsNot Nothing Then
                    lstLastZoneData.Add(uLZ)
                    ' Because of the ascending $orderby, each assignment moves the cursor forward
                    ' and the final value is the latest access seen.
                    sDataLastVersion = uLZ.external_data
                End If
            Next
        End If

        If lstLastZoneData IsNot Nothing AndAlso lstLastZoneData.Count > 0 Then RaiseUsersLastZoneUpdated(lstLastZoneData)

        ' The cursor is stored and raised even when the fetch failed or matched nothing, so on a
        ' partial run with no stored cursor the 24-hour default is persisted.
        If Not String.IsNullOrEmpty(sDataLastVersion) Then
            htLastVersions("occupancy") = sDataLastVersion
            RaiseTableStateChangedFromDataManager("occupancy_last_version", sDataLastVersion)  'Needs to come with the date format
        End If

        Return bRetVal
    End Function


    ''' <summary>
    ''' A full pass runs every step without cursor filters, so users and badges missing from the API
    ''' can be raised as removed and occupancy covers every person.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        Dim sErr As String = ""
        Dim bSuccess As Boolean = True

        Dim lstInvalidUsers As New List(Of BaseData)
        Dim lstInvalidBadges As New List(Of BaseData)

        RaiseLoggedEvent("Full Table Update Begin:  " & Now.ToLongTimeString, Logging.LOG_TYPE.INFORMATION)

        bSuccess = UpdateReadersAndGroups(False, sErr)

        If bSuccess Then bSuccess = UpdateUsersAndBadges(False, sErr)

        If bSuccess Then bSuccess = UpdateOccupancyKaba(False)

        RaiseLoggedEvent("Full Table Update Finish:  " & Now.ToLongTimeString, Logging.LOG_TYPE.INFORMATION)
        Return bSuccess
    End Function

    ''' <summary>
    ''' GROUPS maps to mode 1 and ZONES to mode 2 of UpdateGroupsAndZones, USERS honours bPartial,
    ''' and any other list returns False without any API call.
    ''' </summary>
    Public Overrides Function UpdateSingleTable(sender As Object, listName As DataManagerBase.modDataManagerEnums.LISTS, bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean
        Dim bSuccess As Boolean = False

        Select Case listName
            Case modDataManagerEnums.LISTS.GROUPS
                bSuccess = UpdateGroupsAndZones(1, sErr)

            Case modDataManagerEnums.LISTS.ZONES
                bSuccess = UpdateGroupsAndZones(2, sErr)

            Case modDataManagerEnums.LISTS.USERS
                bSuccess = UpdateUsersAndBadges(bPartial, sErr)

            Case Else
                Return False

        End Select

        Return bSuccess
    End Function

    ''' <summary>
    ''' Probes the "languages" endpoint with the stored identifier. With no identifier, or on a 401,
    ''' it logs in and reports the login result. Any other failed status returns False with sErr
    ''' left unchanged, and exceptions return False with their message in sErr.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean

        Dim bStatus As Boolean = False
        Try

            Dim rest = Me.GetRestClient
            Dim request As RestRequest = Nothing
            Dim response As IRestResponse = Nothing

            If Not String.IsNullOrEmpty(m_sIdentifier) Then
                request = BuildRestRequest("languages")
                response = rest.Execute(request)
            End If

            ' response is still Nothing here when no identifier was stored, which sends the call
            ' straight to the login.
            If response Is Nothing OrElse (Not response.IsSuccessful AndAlso response.StatusCode = 401) Then
                bStatus = LoginToKabaExosAPI(sErr)
                If Not bStatus Then
                    Return False
                End If
            ElseIf response.IsSuccessful Then
                bStatus = True
            End If

        Catch ex As Exception
            sErr = ex.Message
            bStatus = False
        End Try

        Return bStatus
    End Function

    ''' <summary>
    ''' Accepts every certificate; it is attached as the validation callback on the API and login
    ''' clients only when m_bIgnoreSSLErrors is set.
    ''' </summary>
    Function IgnoreSSL() As Boolean
        Return True
    End Function


#Region " = Db Updates = "
    ''' <summary>
    ''' Reports success without contacting the API, so UpdateReadersAndGroups always goes on to
    ''' groups and zones.
    ''' </summary>
    Private Function UpdateReaders(bPartial As Boolean, ByRef sErr As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Takes the last path segment of the first link whose path contains "dooraccessgroups" as the
    ''' reader key, e.g. ".../dooraccessgroups/17" gives "17". Returns Nothing when no link matches
    ''' or the key is not in htreaders.
    ''' </summary>
    Private Function MapGroupReaderData(ByVal jObj As JObject, htreaders As Hashtable) As GroupReaderData
        Dim groupReader As New GroupReaderData
        groupReader.external_id = jObj("accessGroupDoorGroupID")


        Dim slinked_readerid As String = ""
        If jObj("links") IsNot Nothing Then
            For Each lnk As JObject In jObj("links")
                Dim uri As Uri = lnk("href")
                If uri.PathAndQuery.Contains("dooraccessgroups") Then
                    slinked_readerid = uri.PathAndQuery.Substring(uri.PathAndQuery.LastIndexOf("/") + 1)
                    Exit For
                End If
            Next
        End If

        If String.IsNullOrEmpty(slinked_readerid) Then
            Return Nothing
        ElseIf Not htreaders.ContainsKey(slinked_readerid) Then
            Return Nothing
        Else
            groupReader.reader_id = htreaders(slinked_readerid)
        End If

        Return groupReader

    End Function

    ''' <summary>
    ''' Mode 0 handles groups and zones, 1 groups only, 2 zones only. Every access right becomes a
    ''' group (Profile) or a zone (AccessGrid), and a detail request per right links a parent
    ''' profile to its child grids as GroupZoneData. Removal checks run only for the tables the mode
    ''' covers.
    ''' </summary>
    Private Function UpdateGroupsAndZones(iGroupsOrZones As Integer, ByRef sErr As String) As Boolean
        Dim bRetVal As Boolean = False

        Dim sModel As String = "accessRights"
        Dim lstParams As New List(Of Parameter)
        If iGroupsOrZones = 1 Then
            lstParams.Add(New Parameter("$filter", "AccessRightType eq 'Profile'", ParameterType.QueryString, True))
        ElseIf iGroupsOrZones = 2 Then
            lstParams.Add(New Parameter("$filter", "AccessRightType eq 'AccessGrid'", ParameterType.QueryString, True))
        End If

        Dim lstGroups As New List(Of BaseData)
        Dim lstZones As New List(Of BaseData)
        Dim lstGroupZones As New List(Of BaseData)
        ' Sent with no extra parameters, so $expand=* is added and access rights of every type
        ' come back; MapGroupData and MapZoneData split them by AccessRightType.
        Dim jObj As JArray = GetKabaExosAPIData(sModel, Nothing)

        If jObj IsNot Nothing Then
            bRetVal = True
            For i As Integer = 0 To jObj.Count - 1
                Dim groupInfo As GroupData = MapGroupData(jObj(i))
                If groupInfo IsNot Nothing Then
                    lstGroups.Add(groupInfo)
                End If

                Dim zoneInfo As ZoneData = MapZoneData(jObj(i))
                If zoneInfo IsNot Nothing Then
                    lstZones.Add(zoneInfo)
                End If

                ' One synchronous detail request per access right on the shared client, outside
                ' GetKabaExosAPIData, so this call does no paging and no login retry.
                Dim sAccessRightId As String = jObj(i).Item("AccessRightId")
                Dim sDetailModel As String = "accessRights/accessRightDetails/" & sAccessRightId
                Dim request As RestRequest = BuildRestRequest(sDetailModel)
                Dim rest = Me.GetRestClient
                RaiseLoggedEvent("Making Detail API Query: " & rest.BuildUri(request).PathAndQuery, Logging.LOG_TYPE.VERBOSE)
                Dim response As RestResponse = rest.Execute(request)
                If m_bOverlyVerboseAPIData Then RaiseLoggedEvent("Api Success:" & vbCrLf & JToken.Parse(response.Content.ToString()).ToString(Newtonsoft.Json.Formatting.Indented), Logging.LOG_TYPE.VERBOSE)

                Dim templateObj As JObject = JObject.Parse(response.Content)

                If templateObj("Value") IsNot Nothing Then
                    Dim subTemplate As JObject = templateObj("Value")
                    If subTemplate("ChildAccessRights") IsNot Nothing Then
                        Dim lstChildRights As JArray = subTemplate("ChildAccessRights")
                        For Each childRight As JObject In lstChildRights
                            Dim bParentUsed As Boolean = False
                            Dim bChildUsed As Boolean = False

                            ' The parent ID comes from the detail response's AccessRightDetail,
                            ' not from the list entry being looped over.
                            Dim sParentExternalId As String = subTemplate("AccessRightDetail")("AccessRightId")
                            Dim sChildExternalId As String = childRight("AccessRightId")
                            Dim linkGroupZone As New GroupZoneData
                            ' The link ID joins both IDs, e.g. parent "P1" and child "Z9" give
                            ' "P1_Z9", and GetDeletedRecords matches groups_zones on it.
                            linkGroupZone.external_id = sParentExternalId & "_" & sChildExternalId

                            ' The link is registered as a dependency under group_id on the
                            ' matching group and under zone_id on the matching zone, searched in
                            ' the lists built so far.
                            For Each group As GroupData In lstGroups
                                If group.external_id = sParentExternalId Then
                                    group.lstDependencies.Add(New BaseDataDependency("group_id", linkGroupZone))
                                    bParentUsed = True
                                    Exit For
                                End If
                            Next

                            For Each zone As ZoneData In lstZones
                                If zone.external_id = sChildExternalId Then
                                    zone.lstDependencies.Add(New BaseDataDependency("zone_id", linkGroupZone))
                                    bChildUsed = True
                                    Exit For
                                End If
                            Next

                            ' A link is kept only when both its parent group and its child zone
                            ' were found in the mapped lists.
                            If bChildUsed Then
                                If bParentUsed Then
                                    lstGroupZones.Add(linkGroupZone)
                                End If
                            End If
                        Next
                    End If
                End If
            Next

        End If

        ' Zones are handled before groups, and the group-zone links last. Removals are raised only
        ' for the tables the mode covers (links only in mode 0), while updates are raised for
        ' whatever was mapped.
        If bRetVal Then
            If iGroupsOrZones = 0 Or iGroupsOrZones = 2 Then
                Dim lstZonesRemoved As List(Of BaseData) = GetDeletedRecords("zones", lstZones)
                If lstZonesRemoved IsNot Nothing AndAlso lstZonesRemoved.Count > 0 Then RaiseZonesRemoved(lstZonesRemoved)
            End If

            If lstZones.Count > 0 Then RaiseZonesUpdated(lstZones)

            If iGroupsOrZones = 0 Or iGroupsOrZones = 1 Then
                Dim lstGroupsRemoved As List(Of BaseData) = GetDeletedRecords("groups", lstGroups)
                If lstGroupsRemoved IsNot Nothing AndAlso lstGroupsRemoved.Count > 0 Then RaiseGroupsRemoved(lstGroupsRemoved)
            End If

            If lstGroups.Count > 0 Then RaiseGroupsUpdated(lstGroups)

            If iGroupsOrZones = 0 Then
                Dim lstGroupsZonesRemoved As List(Of BaseData) = GetDeletedRecords("groups_zones", lstGroupZones)
                If lstGroupsZonesRemoved IsNot Nothing AndAlso lstGroupsZonesRemoved.Count > 0 Then RaiseGroupsZonesRemoved(lstGroupsZonesRemoved)
            End If

            If lstGroupZones.Count > 0 Then RaiseGroupsZonesUpdated(lstGroupZones)

        End If

        Return bRetVal

    End Function

    ''' <summary>
    ''' Reads persons with base data, image and badges expanded; a partial run keeps only persons
    ''' changed after the persons cursor. While mapping, it tracks the newest LastChangeDate and
    ''' persists it as the next cursor. Removals run only on full runs.
    ''' </summary>
    Private Function UpdateUsersAndBadges(bPartial As Boolean, ByRef sErr As String) As Boolean
        Dim bRetVal As Boolean = False

        Dim sModel As String = "persons"

        Dim lstParams As New List(Of Parameter)
        lstParams.Add(New Parameter("$expand", "PersonBaseData,PersonImageData,Badge", ParameterType.QueryString, True))

        Dim lstUsers As New List(Of BaseData)
        Dim lstBadges As New List(Of BaseData)
        Dim lstPictures As New List(Of BaseData)

        Dim lastChangeSyncdate As String = htLastVersions(sModel)
        'Note there is a change date to filter for
        If bPartial Then
            ' A partial run needs a stored persons cursor that Date.Parse accepts; it is
            ' reformatted with ISO_8601_FORMAT before being used in the filter.
            lastChangeSyncdate = Date.Parse(lastChangeSyncdate).ToString(ISO_8601_FORMAT)
            lstParams.Add(New Parameter("$filter", "PersonBaseData/LastChangeDate gt " & lastChangeSyncdate, ParameterType.QueryString, True))
        End If

        Dim rest = Me.GetRestClient

        Dim jObj As JArray = GetKabaExosAPIData("persons", lstParams)

        Dim bLastChangeChanged As Boolean = False
        If jObj IsNot Nothing Then

            Dim htgroups = GetTableMappingsIntoHashTable("groups", "external_id")

            bRetVal = True
            For i As Integer = 0 To jObj.Count - 1
                Dim lCurentObj As JObject = jObj(i)
                Dim user As UserData = MapUserData(lCurentObj)
                If user IsNot Nothing Then
                    lstUsers.Add(user)
                End If

                ' Json.NET writes the date token as a quoted ISO string; the quotes are stripped
                ' so it can be compared with the cursor.
                Dim sCurrentLastChanged As String = Newtonsoft.Json.JsonConvert.SerializeObject(lCurentObj("PersonBaseData")("LastChangeDate")).Replace("""", "")
                ' This is a string comparison, so it gives date order only while both values share
                ' one fixed-width timestamp layout.
                If sCurrentLastChanged > lastChangeSyncdate Then
                    lastChangeSyncdate = sCurrentLastChanged
                    bLastChangeChanged = True
                End If

                ' Each badge is added to the badge list and also registered as a dependency under
                ' user_id on its person.
                Dim lstBadgesCh As List(Of Ralvaria.Models.BaseData) = MapUserBadges(lCurentObj)
                For Each b As Ralvaria.Models.BaseData In lstBadgesCh
                    lstBadges.Add(b)
                    user.lstDependencies.Add(New BaseDataDependency("user_id", b))
                Next

                Dim picture As PictureData = MapUserPicture(lCurentObj)
                If picture IsNot Nothing Then
                    lstPictures.Add(picture)
                End If
            Next

            ' The cursor is persisted only when some person had a LastChangeDate newer than the
            ' starting cursor.
            If bLastChangeChanged Then
                If bRetVal Then
                    If Not String.IsNullOrEmpty(lastChangeSyncdate) Then
                        htLastVersions("persons") = lastChangeSyncdate
                        RaiseTableStateChangedFromDataManager("persons_last_version", lastChangeSyncdate)
                    End If
                End If
            End If


        End If

        'Lets save the users
        If bRetVal Then 'Only if we didnt have any problems processing, otherwise we might be removing records with mistakes
            ' Removals run only on full runs, because a partial list holds just the changed
            ' persons and would otherwise mark everyone else as deleted. Badges are checked before
            ' users.
            If Not bPartial Then
                Dim lstBadgToRemove As List(Of BaseData) = GetDeletedRecords("badges", lstBadges)
                If lstBadgToRemove IsNot Nothing AndAlso lstBadgToRemove.Count > 0 Then RaiseBadgesRemoved(lstBadgToRemove)

                Dim lstUsToRemove As List(Of BaseData) = GetDeletedRecords("users", lstUsers)
                If lstUsToRemove IsNot Nothing AndAlso lstUsToRemove.Count > 0 Then RaiseUsersRemoved(lstUsToRemove)
            End If

            If lstUsers.Count > 0 Then
                RaiseUsersUpdated(lstUsers)
            End If

            If lstBadges.Count > 0 Then RaiseBadgesUpdated(lstBadges)
            If lstPictures.Count > 0 Then RaisePicturesUpdated(lstPictures)
        End If

        Return bRetVal

    End Function

    ''' <summary>
    ''' Like MapGroupReaderData, but it matches links whose path contains "accessgroups" and looks
    ''' the key up in htGroups. The external ID joins credentialID and the group key, e.g. "55_9".
    ''' </summary>
    Private Function MapGroupUserData(ByVal jObj As JObject, htGroups As Hashtable) As GroupUserData
        Dim groupUser As New GroupUserData


        Dim slinked_groupid As String = ""
        If jObj("links") IsNot Nothing Then
            For Each lnk As JObject In jObj("links")
                Dim uri As Uri = lnk("href")
                If uri.PathAndQuery.Contains("accessgroups") Then
                    slinked_groupid = uri.PathAndQuery.Substring(uri.PathAndQuery.LastIndexOf("/") + 1)
                    Exit For
                End If
            Next
        End If

        If String.IsNullOrEmpty(slinked_groupid) Then
            Return Nothing
        ElseIf Not htGroups.ContainsKey(slinked_groupid) Then
            Return Nothing
        Else
            groupUser.group_id = htGroups(slinked_groupid)
            groupUser.external_id = jObj("credentialID").ToString & "_" & slinked_groupid
        End If


        Return groupUser

    End Function


    ''' <summary>
    ''' Returns an empty list when there is no Badge array, so callers can loop over the result
    ''' without a null check. invalid is always set to an empty string.
    ''' </summary>
    Private Function MapUserBadges(ByVal jObj As JObject) As List(Of Ralvaria.Models.BaseData)
        Dim lstRetVal As New List(Of Ralvaria.Models.BaseData)
        Dim lBadges As JArray = jObj("Badge")

        If lBadges IsNot Nothing AndAlso lBadges.Count > 0 Then
            For Each badg As JObject In lBadges
                Dim b As New BadgeData
                b.external_id = badg("BadgeIdInternal")

                b.badge_no = badg("BadgeName")
                b.activation_date = badg("ValidFrom")
                b.expiration_date = badg("ValidTo")

                b.invalid = ""

                lstRetVal.Add(b)
            Next
        End If

        Return lstRetVal
    End Function

    ''' <summary>
    ''' Gives Nothing unless both sub-objects exist, LastAccessDate is not null and PersonId is not
    ''' empty. external_data carries the access date in ISO_8601_FORMAT, which UpdateOccupancyKaba
    ''' uses as its cursor.
    ''' </summary>
    Private Function MapUsersLastZone(jobj As JObject, htUsers As Hashtable, htZones As Hashtable) As UserLastZoneData
        Dim uLZ As UserLastZoneData = Nothing

        If jobj IsNot Nothing Then
            Dim personAccessControlData As JObject = jobj("PersonAccessControlData")
            Dim personBaseData As JObject = jobj("PersonBaseData")
            If personAccessControlData Is Nothing OrElse personBaseData Is Nothing Then
                Return Nothing
            End If
            Dim user_id As String = NullToString(personBaseData("PersonId"), "")

            Dim sLastAccessGridId As String = NullToString(personAccessControlData("LastAccessGridId"), "")
            ' A JSON null date means the person has no recorded access, so no last-zone record is
            ' produced.
            If personAccessControlData("LastAccessDate").Type = JTokenType.Null Then
                Return Nothing
            End If

            Dim lastaccessdate As Date = CDate(personAccessControlData("LastAccessDate"))
            If String.IsNullOrEmpty(user_id) Then
                Return Nothing
            End If

            uLZ = New UserLastZoneData
            uLZ.external_data = lastaccessdate.ToString(ISO_8601_FORMAT)
            If Not String.IsNullOrEmpty(sLastAccessGridId) Then
                ' Hashtable lookup returns Nothing for a grid ID that is not mapped locally, so
                ' the zone is left empty instead of throwing.
                uLZ.current_zone_id = htZones(sLastAccessGridId)
            End If

            uLZ.external_id = user_id
            ' Both timestamps are set from the same access time, converted with ToUniversalTime.
            uLZ.current_zone_timestamp = lastaccessdate.ToUniversalTime
            uLZ.last_seen_timestamp = lastaccessdate.ToUniversalTime
        End If
        Return uLZ
    End Function

    ''' <summary>
    ''' Expects PersonBaseData to be present. external_data keeps LastChangeDate and external_data_2
    ''' keeps PersonType; missing fields become empty strings.
    ''' </summary>
    Private Function MapUserData(ByVal jObj As JObject) As UserData
        If jObj IsNot Nothing Then
            Dim u As New UserData
            Dim personBaseData As JObject = jObj("PersonBaseData")

            u.external_id = NullToString(personBaseData("PersonId"), "")
            u.external_data = NullToString(personBaseData("LastChangeDate"), "")
            u.external_data_2 = NullToString(personBaseData("PersonType"), "")
            u.employee_no = NullToString(personBaseData("PersonalNumber"), "")


            u.first_name = NullToString(personBaseData("FirstName"), "")
            u.last_name = NullToString(personBaseData("LastName"), "")
            u.telephone = NullToString(personBaseData("PhoneNumber"), "")
            u.email = NullToString(personBaseData("EMail"), "")

            Return u
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Gives Nothing when the Base64 image is empty; text that is not valid Base64 makes
    ''' Convert.FromBase64String throw FormatException.
    ''' </summary>
    Private Function MapUserPicture(ByVal jObj As JObject) As PictureData
        Dim pic As New PictureData
        Dim personBaseData As JObject = jObj("PersonBaseData")
        pic.external_id = NullToString(personBaseData("PersonId"), "")

        Dim sB64Img As String = jObj("PersonImageData")("Image")
        If String.IsNullOrEmpty(sB64Img) Then Return Nothing
        pic.picture = Convert.FromBase64String(sB64Img)

        Return pic
    End Function

    ''' <summary>
    ''' Only Profile rights become groups. MapZoneData accepts only AccessGrid, so each access right
    ''' becomes at most one of the two.
    ''' </summary>
    Private Function MapGroupData(ByVal jObj As JObject) As GroupData
        If jObj IsNot Nothing Then
            Dim g As New GroupData
            If NullToString(jObj("AccessRightType"), "") <> "Profile" Then Return Nothing

            g.external_id = NullToString(jObj("AccessRightId"), "")
            g.name = NullToString(jObj("DisplayName"), "")
            Return g
        Else
            Return Nothing
        End If
    End Function

    Private Function MapZoneData(ByVal jObj As JObject) As ZoneData
        If jObj IsNot Nothing Then
            Dim z As New ZoneData
            If NullToString(jObj("AccessRightType"), "") <> "AccessGrid" Then Return Nothing

            z.external_id = NullToString(jObj("AccessRightId"), "")
            z.name = NullToString(jObj("DisplayName"), "")
            Return z
        Else
            Return Nothing
        End If
    End Function

#End Region

#Region " = Request Util Functions = "
    ''' <summary>
    ''' Base route for data calls; login uses a separate ExosAuth route on the same host.
    ''' </summary>
    Private Function BuildBaseAPIRoute() As String
        Return "https://" & m_sIPAddress & "/ExosApi/api/v1.0/"
    End Function
    ''' <summary>
    ''' The Static client is created once per instance, so the base URL and certificate callback are
    ''' fixed at the first call. The authenticator is replaced on every call, so an identifier
    ''' changed by a login takes effect on the next request.
    ''' </summary>
    Private Function GetRestClient() As RestClient
        Static oClient As RestClient = Nothing

        If oClient Is Nothing Then 'Creating the rest connection in case its needed
            oClient = New RestClient(BuildBaseAPIRoute)
            If m_bIgnoreSSLErrors Then
                oClient.RemoteCertificateValidationCallback = AddressOf IgnoreSSL
            End If
        End If

        oClient.Authenticator = New HttpBasicAuthenticator("MyApiKey", m_sIdentifier) 'using m_sIdentifier
        Return oClient
    End Function

    ''' <summary>
    ''' Every request asks for JSON and sends no-cache headers; GET is the default method.
    ''' </summary>
    Private Function BuildRestRequest(sURL As String, Optional rType As Method = Method.GET) As RestRequest
        Dim oRet As New RestRequest(sURL, rType)
        oRet.AddHeader("Connection", "keep-alive")
        oRet.AddHeader("Pragma", "no-cache")
        oRet.AddHeader("Cache-Control", "no-cache")
        oRet.AddHeader("Accept", "application/json")

        Return oRet
    End Function

    ''' <summary>
    ''' Posts the username and password as JSON to the auth route on a client of its own. On success
    ''' the response body becomes the session identifier, which is persisted, and GetRestClient is
    ''' called again to put it on the shared client. On failure serr collects the status, the error
    ''' message and the exception text.
    ''' </summary>
    Private Function LoginToKabaExosAPI(ByRef serr As String) As Boolean
        Dim bRetVal As Boolean = False
        Dim stpw As Stopwatch = New Stopwatch()
        stpw.Start()
        Dim rest = New RestClient("https://" & m_sIPAddress & "/ExosAuth/api/v1")
        If m_bIgnoreSSLErrors Then
            rest.RemoteCertificateValidationCallback = AddressOf IgnoreSSL
        End If

        Dim request = New RestRequest("login", Method.POST)
        Dim oLoginObj As New ExosAuthLoginObj(m_sUserName, m_sPassword)
        request.AddJsonBody(oLoginObj)
        Dim response As IRestResponse = rest.Execute(request)
        If response.IsSuccessful() Then
            bRetVal = True
            m_sIdentifier = response.Content
            RaiseTableStateChangedFromDataManager("exos_login_identifier", m_sIdentifier)
            rest = Me.GetRestClient 'resetting the module level rest client
        Else
            If response.IsSuccessful() Then
                serr = "Bad UserName/Password"
            Else
                Dim sErrMessage As String = "Error Getting API Data: " & response.StatusDescription & " : " & response.StatusDescription
                If Not String.IsNullOrEmpty(response.ErrorMessage) Then sErrMessage &= vbCrLf & response.ErrorMessage
                If response.ErrorException IsNot Nothing Then sErrMessage &= vbCrLf & GetExceptionText(response.ErrorException)
                serr = sErrMessage
            End If
            bRetVal = False

        End If

        Return bRetVal

    End Function
#End Region

#Region " Kaba Exos API Util Functions "
    ''' <summary>
    ''' Pages through a model: $skip starts at 0 and grows by each page's count, and $top is
    ''' m_iDetailProcessingSize. With 200 and 450 records, pages of 200, 200 and 50 come back and
    ''' the loop stops after the 50. With exactly 400, a third request returns 0 and ends it. Any
    ''' failure other than a recoverable 401 returns Nothing and drops the pages already gathered.
    ''' </summary>
    Private Function GetKabaExosAPIData(sAPIModel As String, additionalParams As List(Of Parameter)) As JArray
        Dim stpw As Stopwatch = New Stopwatch()

        stpw.Start()

        Dim rest = GetRestClient()

        Dim request As RestRequest = BuildRestRequest(sAPIModel, Method.GET)

        Dim bHasExpand As Boolean = False
        If additionalParams IsNot Nothing Then
            For Each expandParam As Parameter In additionalParams
                If expandParam.Name = "$expand" Then
                    bHasExpand = True
                    Exit For
                End If
            Next

        End If

        ' $expand=* is added only when the caller supplied no $expand of its own.
        If Not bHasExpand Then
            request.AddParameter("$expand", "*")
        End If

        Dim iTotalResultCount As Integer = 0
        Dim iCurrentIterationResults As Integer = m_iDetailProcessingSize
        Dim iIterationResults As Integer = iCurrentIterationResults 'passing if it is more than zero to start the cycle
        Dim jObjTotal As New JArray
        ' The page size seeds iIterationResults so the first request always runs.
        While iIterationResults >= iCurrentIterationResults

            If additionalParams IsNot Nothing AndAlso additionalParams.Count > 0 Then
                ' The caller's parameters are re-applied each pass with AddOrUpdate, so repeated
                ' passes do not add duplicates.
                request.AddOrUpdateParameters(additionalParams)
            End If

            request.AddOrUpdateParameter(New Parameter("$skip", iTotalResultCount, ParameterType.QueryString, True))
            request.AddOrUpdateParameter(New Parameter("$top", iCurrentIterationResults, ParameterType.QueryString, True))


            RaiseLoggedEvent("Making API Query: " & rest.BuildUri(request).PathAndQuery, Logging.LOG_TYPE.VERBOSE)
            Dim response As IRestResponse = rest.Execute(request)
            If Not response.IsSuccessful Then
                If response.StatusCode = 401 Then
                    Dim sErr = ""
                    If LoginToKabaExosAPI(sErr) Then
                        ' After a successful re-login the same page is requested again, because
                        ' iTotalResultCount has not advanced.
                        Continue While
                    Else
                        RaiseLoggedEvent("LOGIN FAILURE DURING QUERY " & sErr, Logging.LOG_TYPE.WARNING)
                        Return Nothing
                    End If

                End If
            End If

            If response.IsSuccessful Then
                If m_bOverlyVerboseAPIData Then RaiseLoggedEvent("Api Success in (" & stpw.ElapsedMilliseconds & "ms):" & vbCrLf & response.Content.ToString(), Logging.LOG_TYPE.VERBOSE)

                Dim curPageData As JArray

                Dim templateObj As JObject = JObject.Parse(response.Content)
                ' The response must be an object whose "value" array holds the page's records.
                curPageData = templateObj("value")

                RaiseLoggedEvent("results:" & curPageData.Count, Logging.LOG_TYPE.VERBOSE)

                ' Merge appends this page's records to the running array, keeping the API's order.
                jObjTotal.Merge(curPageData)

                iIterationResults = curPageData.Count
            Else
                Dim sErrMessage As String = "Error Getting API Data: " & response.StatusDescription & " : " & response.StatusDescription
                If Not String.IsNullOrEmpty(response.ErrorMessage) Then sErrMessage &= vbCrLf & response.ErrorMessage
                If response.ErrorException IsNot Nothing Then sErrMessage &= vbCrLf & GetExceptionText(response.ErrorException)
                RaiseLoggedEvent(sErrMessage, Logging.LOG_TYPE.WARNING)
                Return Nothing
            End If

            iTotalResultCount += iIterationResults

        End While

        Return jObjTotal
    End Function

#End Region

End Class
