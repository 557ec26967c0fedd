' Synchronises people, their pictures, group memberships and badges from a SOAP access-control
' service into local tables, and maps single XML elements of that service into the plugin's data
' objects. The two public update methods send SOAP requests and parse each reply with an
' XmlNamespaceManager bound to the envelope and schema prefixes. They turn nodes into records
' through the mapping functions and raise update events in batches. Each collects the external IDs
' it found and, only when the run ends flagged as successful, passes them to GetDeletedRecords and
' raises whatever comes back as removed. The mapping functions return Nothing for a missing node
' and use empty strings for missing child elements; NedapMapDoors matches reader rows by the
' entrance ID that NedapMapReaders stores in external_data.
Imports System.Xml
Imports Ralvaria.Models
Imports System.Windows.Forms
Imports DataManagerBase.cBaseDataManager
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports DataManagerBase
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Drawing.Image

Partial Public Class AeosDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Pulls persons page by page, and for each mapped person also requests its images and profile,
    ''' raising user, picture and group-membership updates once per page. Paging adds the number of
    ''' Person nodes returned to the offset and stops on an empty page, or after one request when
    ''' paging is off. For example, pages of 500, 500 and 0 nodes are requested at offsets 0, 500
    ''' and 1000. sErr is not written here.
    ''' </summary>
    Public Function UpdateUsersAndGroupsUsersAndPictures(ByRef sErr As String) As Boolean
        Dim bRet = False
        Dim lstUsers As New List(Of BaseData)
        Dim lstPictures As New List(Of BaseData)
        Dim lstFoundUsersForGroups As New List(Of BaseData)
        ' The found-ID lists hold only external IDs and are never cleared inside the loop, so
        ' after the last page they cover everything seen in this run.
        Dim lstFoundUserIDs As New List(Of BaseData)
        Dim lstFoundPictureUserIDs As New List(Of BaseData)
        Dim lstFoundUserGroups As New List(Of BaseData)

        Dim iRecordNoOfTotal As Integer = 0
        ' The page size comes from the configured maximum and is sent with every request, even
        ' when paging is disabled.
        Dim iPageSize As Integer = m_iMaxNumberUserRecords

        RaiseLoggedEvent("NedapUpdateUsers", LOG_TYPE.INFORMATION)
        Try
            While True
                Dim sSoapCommand = ""

                If m_bEnableUserPaging Then
                    RaiseLoggedEvent("Querying using Paging FindPerson for " & m_iMaxNumberUserRecords & " Records. Record: " & iRecordNoOfTotal & " PageSize:" & iPageSize, LOG_TYPE.DEBUG)

                Else
                    RaiseLoggedEvent("Querying using FindPerson for all results", LOG_TYPE.DEBUG)

                End If

                ' The request is rebuilt on each pass from the running offset, so the offset must
                ' be advanced before the next iteration.
                sSoapCommand = getSoapRequestXmlForUser(iRecordNoOfTotal, iPageSize)
                Dim sXML = callSoapRequest(sSoapCommand, "")
                If sXML IsNot Nothing Then
                    ' A response on any page marks the run as successful. A later Nothing response
                    ' ends the loop and clears the flag.
                    bRet = True
                    Dim xdocXml As New XmlDocument
                    xdocXml.LoadXml(sXML)

                    Dim nsManager = New XmlNamespaceManager(xdocXml.NameTable)
                    nsManager.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
                    nsManager.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")

                    ' The descendant XPath matches Person elements anywhere under a PersonList, so
                    ' the envelope wrapping does not matter; an empty result ends paging below.
                    Dim nodeList As XmlNodeList = xdocXml.SelectNodes("//aeosws:PersonList/aeosws:Person", nsManager)
                    For Each userNode As XmlNode In nodeList
                        ' When the mapper returns Nothing, the person is skipped entirely: no
                        ' image or profile request is sent and no found ID is recorded, so the
                        ' person stays a candidate for removal.
                        Dim person = NedapMapUser(userNode, nsManager)
                        If person IsNot Nothing Then
                            lstUsers.Add(person)

                            Dim foundUser As New BaseData
                            foundUser.external_id = person.external_id
                            lstFoundUserIDs.Add(foundUser)

                            RaiseLoggedEvent("Getting CarrierIdImage for Carrier ID: " & person.external_id, LOG_TYPE.INFORMATION)
                            ' The person's external_id is sent as the carrier ID. A Nothing reply
                            ' only means no pictures for this person; it does not fail the run.
                            sSoapCommand = getSoapRequestXml("CarrierIdImage", Nothing, Nothing, person.external_id, -1, 1000)
                            Dim sImageXML = callSoapRequest(sSoapCommand, "")
                            If sImageXML IsNot Nothing Then
                                Dim bookDocImage As New XmlDocument
                                bookDocImage.LoadXml(sImageXML)

                                Dim nsManagerImage = New XmlNamespaceManager(bookDocImage.NameTable)
                                nsManagerImage.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
                                nsManagerImage.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")

                                Dim nodeListImages As XmlNodeList = bookDocImage.SelectNodes("//aeosws:AllImages", nsManagerImage)
                                For Each userImageNode As XmlNode In nodeListImages
                                    Dim userImages = NedapMapPicture(userImageNode, nsManagerImage)
                                    If userImages IsNot Nothing Then
                                        ' Each picture takes its owner's external_id and is added
                                        ' to the person's dependency list under user_id, as well
                                        ' as to the page's picture batch.
                                        userImages.external_id = person.external_id
                                        person.lstDependencies.Add(New BaseDataDependency("user_id", userImages, ""))
                                        lstPictures.Add(userImages)

                                        Dim foundPictureID As New PictureData
                                        foundPictureID.external_id = userImages.external_id
                                        lstFoundPictureUserIDs.Add(foundPictureID)
                                    End If
                                Next
                            End If

                            RaiseLoggedEvent("Getting ProfileInfo for Carrier ID: " & person.external_id, LOG_TYPE.INFORMATION)
                            Dim sSoapCommandProfile = getSoapRequestXml("CarrierIdProfile", Nothing, Nothing, person.external_id, -1, 1000)
                            Dim sProfileInfoXML = callSoapRequest(sSoapCommandProfile, "")
                            If sProfileInfoXML IsNot Nothing Then
                                Dim bookDocProfileInfo As New XmlDocument
                                bookDocProfileInfo.LoadXml(sProfileInfoXML)

                                Dim nsManagerProfileInfo = New XmlNamespaceManager(bookDocProfileInfo.NameTable)
                                nsManagerProfileInfo.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
                                nsManagerProfileInfo.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")

                                ' SelectSingleNode returns Nothing when no ProfileResult exists,
                                ' and that Nothing is still passed to NedapMapGroupUser. The
                                ' result is used only when it is non-empty.
                                Dim nodeProfileInfo As XmlNode = bookDocProfileInfo.SelectSingleNode("//aeosws:ProfileResult", nsManagerProfileInfo)
                                Dim profileInfo = NedapMapGroupUser(nodeProfileInfo, nsManagerProfileInfo)
                                If profileInfo IsNot Nothing AndAlso profileInfo.Count > 0 Then
                                    lstFoundUsersForGroups.AddRange(profileInfo)

                                    For Each pInfo As GroupUserData In lstFoundUsersForGroups
                                        Dim foundUserGroup As New GroupUserData
                                        foundUserGroup.external_id = pInfo.external_id
                                        lstFoundUserGroups.Add(foundUserGroup)
                                    Next
                                End If
                            End If
                        End If
                    Next

                    ' Events fire once per page, before the page lists are cleared, so each batch
                    ' holds at most one page of persons and their pictures.
                    If lstUsers.Count > 0 Then RaiseUsersUpdated(lstUsers, Nothing)
                    If lstPictures.Count > 0 Then RaisePicturesUpdated(lstPictures)
                    If lstFoundUsersForGroups.Count > 0 Then
                        ' Both maps are keyed by the prefixed external_id, which is why
                        ' GetExternalIDPrefix is prepended to the membership's external_data when
                        ' searching users and to external_data_2 when searching groups. A
                        ' membership whose key is not found keeps whatever user_id or group_id it
                        ' already had.
                        Dim userIDs As Hashtable = GetTableMappingsIntoHashTable("users", "external_id", False, Nothing, Nothing)
                        Dim groupIDs As Hashtable = GetTableMappingsIntoHashTable("groups", "external_id", False, Nothing, Nothing)
                        For Each pInfo As GroupUserData In lstFoundUsersForGroups
                            If userIDs.ContainsKey(GetExternalIDPrefix() & pInfo.external_data) Then pInfo.user_id = userIDs.Item(GetExternalIDPrefix() & pInfo.external_data)
                            If groupIDs.ContainsKey(GetExternalIDPrefix() & pInfo.external_data_2) Then pInfo.group_id = groupIDs.Item(GetExternalIDPrefix() & pInfo.external_data_2)
                        Next
                        RaiseGroupsUsersUpdated(lstFoundUsersForGroups)
                    End If

                    ' Only the per-page lists are cleared; the found-ID lists must keep growing
                    ' for the removal step after the loop.
                    lstUsers.Clear()
                    lstPictures.Clear()
                    lstFoundUsersForGroups.Clear()

                    ' When paging, only an empty page stops the loop; a short but non-empty page
                    ' still triggers one more request.
                    If nodeList.Count > 0 Then
                        iRecordNoOfTotal += nodeList.Count
                    Else
                        Exit While
                    End If

                    If m_bEnableUserPaging = False Then Exit While
                Else
                    bRet = False
                    Exit While
                End If
            End While
        Catch ex As Exception
            ' Any exception, including malformed XML rejected by LoadXml, leaves the flag false,
            ' so the removal step is skipped.
            bRet = False
            RaiseLoggedEvent("Error updating users: " & vbCrLf & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try

        ' Removal runs only when the loop ended without a Nothing page reply or an exception. Each
        ' table is checked against its own accumulated found list.
        If bRet Then
            Dim lstUsersToRemove As List(Of BaseData) = GetDeletedRecords("users", lstFoundUserIDs, True, Nothing)
            If lstUsersToRemove.Count > 0 Then RaiseUsersRemoved(lstUsersToRemove)

            Dim lstPictureUsersToRemove As List(Of BaseData) = GetDeletedRecords("pictures", lstFoundPictureUserIDs, True, Nothing)
            If lstPictureUsersToRemove IsNot Nothing AndAlso lstPictureUsersToRemove.Count > 0 Then RaisePicturesRemoved(lstPictureUsersToRemove)

            Dim lstUserGroupsToRemove As List(Of BaseData) = GetDeletedRecords("groups_users", lstFoundUserGroups, True, Nothing)
            If lstUserGroupsToRemove.Count > 0 Then RaiseGroupsUsersRemoved(lstUserGroupsToRemove)
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Loads the badge types of interest from the database, then fetches badges either per locally
    ''' mapped user (bPartial) or per badge type with paging. Each badge is mapped through
    ''' NedapMapBadge and the results are raised through BadgesUpdated. lstUsers and sErr are not
    ''' used here. Badge removal is computed only for a full run that finished without a failed page
    ''' or exception.
    ''' </summary>
    Public Function UpdateBadges(ByVal bPartial As Boolean, ByVal lstUsers As List(Of UserData), ByRef sErr As String) As Boolean
        Dim bRet = False
        Dim lstUpdatedBadges As New List(Of BaseData)
        Dim lstFoundBadgeIDs As New List(Of BaseData)

        RaiseLoggedEvent("NedapUpdateBadge", LOG_TYPE.INFORMATION)
        Try
            Dim htBadgeTypes As New Hashtable()

            'Get the badge types we are interested in
            Dim sSql = "SELECT * from badge_types where external_id IS NOT NULL and deleted_at IS NULL"
            ' When identifier types are selected, they are joined into an IN list, so selections 3
            ' and 7 give IN (3,7). Otherwise every non-deleted type with an external_id is loaded.
            If (m_lstIdentifiesTypesSelected.Count > 0) Then
                Dim sBadgetTypes As String
                sBadgetTypes = ""
                For Each BT In m_lstIdentifiesTypesSelected
                    sBadgetTypes += $"{BT},"
                Next
                sBadgetTypes = sBadgetTypes.TrimEnd(","c)

                sSql = $"SELECT * from badge_types where external_id IN ({sBadgetTypes}) AND deleted_at IS NULL"
            End If

            Dim rdrCollectionorig = g_dbConn.GetDataRowsBySQL(sSql, Nothing, Nothing, "")
            For Each row As DataRow In rdrCollectionorig
                Dim badgeTypeData = New BadgeTypeData(row)
                ' Types are keyed by external_id with the DM prefix removed, and a repeated key
                ' overwrites the earlier row. In full mode these keys are the values each token
                ' request is sent with.
                htBadgeTypes.Item(RemoveDMPrefix(NullToString(row("external_id"), ""))) = badgeTypeData
            Next
            If (bPartial) Then
                'For Partial need to get all Badges for users in DB.
                RaiseLoggedEvent("Getting Local XPE List of Users", LOG_TYPE.DEBUG)
                ' The keys of this map are prefixed user external_ids (the full branch prepends
                ' GetExternalIDPrefix before looking up), and each key is sent unchanged as the
                ' carrier ID. The value is passed to NedapMapBadge as the owning user.
                Dim htUsers As Hashtable = GetTableMappingsIntoHashTable("users", "external_id", False, Nothing, Nothing)
                For Each userId As String In htUsers.Keys
                    RaiseLoggedEvent("Getting Badges for User ID " & userId, LOG_TYPE.INFORMATION)
                    Dim sSoapCommand = getSoapRequestXml("CarrierIdToken", Nothing, Nothing, userId, -1, 1000)
                    Dim sXML As String = callSoapRequest(sSoapCommand, "")
                    ' Any single successful reply sets the flag, and a failed reply for another
                    ' user does not clear it; partial runs never remove badges in any case.
                    If sXML IsNot Nothing Then
                        bRet = True
                        Dim xdocXml As New XmlDocument
                        xdocXml.LoadXml(sXML)

                        Dim nsManager = New XmlNamespaceManager(xdocXml.NameTable)
                        nsManager.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
                        nsManager.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")

                        ' If the reply has no IdentifierList, nodeList is Nothing and reading
                        ' ChildNodes throws. The exception is caught below and marks the run as
                        ' failed.
                        Dim nodeList As XmlNode = xdocXml.SelectSingleNode("//aeosws:IdentifierList", nsManager)
                        For Each BadgeNode As XmlNode In nodeList.ChildNodes
                            Dim badge = NedapMapBadge(BadgeNode, htBadgeTypes, htUsers.Item(userId), nsManager)
                            If badge IsNot Nothing Then
                                lstUpdatedBadges.Add(badge)

                                Dim foundBadge As New BaseData
                                foundBadge.external_id = badge.external_id
                                lstFoundBadgeIDs.Add(foundBadge)
                            End If
                        Next
                    End If
                Next
                If (lstUpdatedBadges.Count > 0) Then
                    ' In partial mode, badges are raised in one batch after all users have been
                    ' processed.
                    RaiseBadgesUpdated(lstUpdatedBadges)
                End If
            Else
                'For Full a GetTokenList Service Call is allowed.
                'Get the list of tokens we are interested in based on Identifier (Badge Type)
                RaiseLoggedEvent("Getting Local XPE List of Users", LOG_TYPE.DEBUG)
                Dim htUsers As Hashtable = GetTableMappingsIntoHashTable("users", "external_id", False, Nothing, Nothing)
                Dim liTotalBadges As Integer = 0
                For Each identifierType As String In htBadgeTypes.Keys
                    ' Each badge type is paged on its own, starting from offset 0 with a fixed
                    ' page size of 1000.
                    Dim liPageSize As Integer = 1000
                    Dim liRecordNoOfTotal As Integer = 0
                    ' Starting the count at the page size guarantees the first request, and the
                    ' loop continues while pages come back full. For example, 2300 tokens arrive
                    ' as 1000, 1000 and 300 at offsets 0, 1000 and 2000. Exactly 1000 tokens cost
                    ' one extra request that returns 0.
                    Dim liCountOfTokens As Integer = liPageSize

                    'Increase Record Number Until we have everything.
                    While liCountOfTokens >= liPageSize
                        RaiseLoggedEvent("Getting the list Tokens for IdentifierType: " & identifierType & " Record:" & liRecordNoOfTotal & " PageSize:" & liPageSize, LOG_TYPE.INFORMATION)
                        Dim sSoapCommand = getSoapRequestXmlForBadges(identifierType, liRecordNoOfTotal, liPageSize, "", -1)
                        Dim sXML As String = callSoapRequest(sSoapCommand, "")
                        If sXML IsNot Nothing Then
                            bRet = True
                            Dim xdocXml As New XmlDocument
                            xdocXml.LoadXml(sXML)

                            Dim nsManager = New XmlNamespaceManager(xdocXml.NameTable)
                            ' Only the schema prefix is registered, because the query below does
                            ' not use the envelope prefix.
                            nsManager.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")

                            ' Each IdentifierAndCarrierId pairs a badge identifier with its owning
                            ' carrier. The page count is taken from these nodes, including ones
                            ' skipped later.
                            Dim nodeList As XmlNodeList = xdocXml.SelectNodes("//aeosws:IdentifierAndCarrierId", nsManager)

                            liCountOfTokens = nodeList.Count
                            For Each BadgeNode As XmlNode In nodeList
                                Dim CarrierIDNode = BadgeNode.SelectSingleNode("./aeosws:CarrierId", nsManager)
                                Dim BadgeCodeNode = BadgeNode.SelectSingleNode("./aeosws:Identifier", nsManager)
                                Dim CarrierId As Integer? = Nothing
                                If CarrierIDNode IsNot Nothing Then
                                    ' Int32.Parse throws on non-numeric carrier text, and that
                                    ' exception ends the whole run as failed. Tokens with no
                                    ' CarrierId element are skipped.
                                    CarrierId = Int32.Parse(CarrierIDNode.InnerText)
                                End If
                                If (CarrierId IsNot Nothing) Then
                                    ' The owner is found by applying the external ID prefix to the
                                    ' carrier ID, so carrier 15 is looked up as the prefix
                                    ' followed by "15". A Hashtable returns Nothing for an unknown
                                    ' key, so the badge is mapped with no owner instead of
                                    ' throwing.
                                    Dim badge = NedapMapBadge(BadgeCodeNode, htBadgeTypes, htUsers.Item(GetExternalIDPrefix() & CarrierId.ToString()), nsManager)
                                    If badge IsNot Nothing Then
                                        lstUpdatedBadges.Add(badge)

                                        Dim foundBadge As New BaseData()
                                        foundBadge.external_id = badge.external_id
                                        lstFoundBadgeIDs.Add(foundBadge)
                                    End If
                                End If
                            Next
                            'Update found Badges.
                            If (lstUpdatedBadges.Count > 0) Then
                                RaiseBadgesUpdated(lstUpdatedBadges)
                            End If
                            ' The offset advances by the number of tokens actually returned on
                            ' this page.
                            liRecordNoOfTotal += liCountOfTokens
                        Else
                            ' A missing page leaves the list incomplete, so no badge is removed.
                            bRet = False
                            Exit For
                        End If
                    End While

                Next
                'Finally Tell plugin how many Badges found.
                RaiseLoggedEvent("MapBadge Total: " & liTotalBadges, LOG_TYPE.DEBUG)
            End If
        Catch ex As Exception
            ' Exceptions from the database query, the SOAP calls or parsing all land here and
            ' suppress the removal step.
            bRet = False
            RaiseLoggedEvent("Failed to update badges: " & ex.Message, LOG_TYPE.ERROR)
        End Try

        If bRet Then
            'Last get all Badge IDs that have been removed since last update
            If bPartial = False Then
                Dim lstBadgesToRemove As List(Of BaseData) = GetDeletedRecords("badges", lstFoundBadgeIDs, True, Nothing)
                If lstBadgesToRemove.Count > 0 Then RaiseBadgesRemoved(lstBadgesToRemove)
            End If
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Maps a zone node's Id, Name and Description. Missing child elements give empty strings, and
    ''' a missing node gives Nothing.
    ''' </summary>
    Private Function NedapMapZone(entranceZoneNode As XmlNode, ByRef nsManager As XmlNamespaceManager) As ZoneData
        Dim zone As New ZoneData
        If (entranceZoneNode IsNot Nothing) Then
            Dim idNode = entranceZoneNode.SelectSingleNode("aeosws:Id", nsManager)
            Dim nameNode = entranceZoneNode.SelectSingleNode("aeosws:Name", nsManager)
            Dim descirptionNode = entranceZoneNode.SelectSingleNode("aeosws:Description", nsManager)

            Dim zoneId As String = If(idNode IsNot Nothing, idNode.InnerText, "")
            Dim zoneName As String = If(nameNode IsNot Nothing, nameNode.InnerText, "")
            Dim zoneDescription As String = If(descirptionNode IsNot Nothing, descirptionNode.InnerText, "")

            zone.external_id = zoneId
            zone.name = zoneName
            zone.description = zoneDescription
        Else
            Return Nothing
        End If
        Return zone
    End Function

    ''' <summary>
    ''' Maps an access point into a reader, storing EntranceId in external_data, ServiceKey in
    ''' external_data_2 and HostName in external_data_3. Access points without an EntranceId return
    ''' Nothing and are dropped. NedapMapDoors later finds a door's readers by matching this
    ''' external_data against the door's Id.
    ''' </summary>
    Private Function NedapMapReaders(accessPoint As XmlNode, ByRef nsManager As XmlNamespaceManager) As ReaderData
        Dim readerData As New ReaderData
        If (accessPoint IsNot Nothing) Then
            Dim idNode = accessPoint.SelectSingleNode("aeosws:Id", nsManager)
            Dim nameNode = accessPoint.SelectSingleNode("aeosws:Name", nsManager)
            Dim entranceGroupNode = accessPoint.SelectSingleNode("aeosws:EntranceId", nsManager)
            Dim serviceKeyNode = accessPoint.SelectSingleNode("aeosws:ServiceKey", nsManager)
            Dim hostNameNode = accessPoint.SelectSingleNode("aeosws:HostName", nsManager)


            Dim readerId As String = If(idNode IsNot Nothing, idNode.InnerText, "")
            Dim readerName As String = If(nameNode IsNot Nothing, nameNode.InnerText, "")
            Dim reaserEntranceGroupId As String = If(entranceGroupNode IsNot Nothing, entranceGroupNode.InnerText, "")
            Dim readerEntranceGroupServiceKey As String = If(serviceKeyNode IsNot Nothing, serviceKeyNode.InnerText, "")
            Dim readerServiceEntryHostName As String = If(hostNameNode IsNot Nothing, hostNameNode.InnerText, "")


            If String.IsNullOrEmpty(reaserEntranceGroupId) Then
                Return Nothing
            End If
            readerData.external_id = readerId
            readerData.name = readerName
            readerData.external_data = reaserEntranceGroupId
            readerData.external_data_2 = readerEntranceGroupServiceKey
            readerData.external_data_3 = readerServiceEntryHostName

        Else
            Return Nothing
        End If
        Return readerData
    End Function

    ''' <summary>
    ''' Maps a day-time schedule's Id and Name. The Type text is stored both as external_data and as
    ''' the description.
    ''' </summary>
    Private Function NedapMapTimezones(dayTimeSchedule As XmlNode, ByRef nsManager As XmlNamespaceManager) As TimezoneData
        Dim timeZone As New TimezoneData
        If (dayTimeSchedule IsNot Nothing) Then
            Dim idNode = dayTimeSchedule.SelectSingleNode("aeosws:Id", nsManager)
            Dim nameNode = dayTimeSchedule.SelectSingleNode("aeosws:Name", nsManager)
            Dim typeNode = dayTimeSchedule.SelectSingleNode("aeosws:Type", nsManager)

            Dim timezoneId As String = If(idNode IsNot Nothing, idNode.InnerText, "")
            Dim timezoneName As String = If(nameNode IsNot Nothing, nameNode.InnerText, "")
            Dim timezoneType As String = If(typeNode IsNot Nothing, typeNode.InnerText, "")

            timeZone.external_id = timezoneId
            timeZone.name = timezoneName
            timeZone.external_data = timezoneType
            timeZone.description = timezoneType


        Else
            Return Nothing
        End If
        Return timeZone
    End Function

    ''' <summary>
    ''' Builds one interval record from a schedule's StartDate and its DayPeriod children. Every
    ''' DayPeriod writes into the same object, so each one overwrites the start and end times and
    ''' the last period's times remain, while weekday flags accumulate. With no DayPeriod children
    ''' the record has no times, flags or external_id. A missing schedule gives Nothing.
    ''' </summary>
    Private Function NedapMapTimeZoneIntervalData(dayTimeSchedule As XmlNode, ByRef nsManager As XmlNamespaceManager, timeZoneData As TimezoneData) As TimezoneIntervalData
        Dim timeInterval As New TimezoneIntervalData


        If (dayTimeSchedule IsNot Nothing) Then
            Dim startDateNode = dayTimeSchedule.SelectSingleNode("aeosws:StartDate", nsManager)
            Dim startDate As String = If(startDateNode IsNot Nothing, startDateNode.InnerText, "")

            Dim dayPeriodNode = dayTimeSchedule.SelectNodes("aeosws:DayPeriod", nsManager)
            If dayPeriodNode IsNot Nothing Then
                For Each DayPeriod As XmlNode In dayPeriodNode
                    Dim startDayNode = DayPeriod.SelectSingleNode("aeosws:StartDay", nsManager)
                    Dim startHourNode = DayPeriod.SelectSingleNode("aeosws:StartHour", nsManager)
                    Dim startMinuteNode = DayPeriod.SelectSingleNode("aeosws:StartMinute", nsManager)
                    Dim endDayNode = DayPeriod.SelectSingleNode("aeosws:EndDay", nsManager)
                    Dim endHourNode = DayPeriod.SelectSingleNode("aeosws:EndHour", nsManager)
                    Dim endMinuteNode = DayPeriod.SelectSingleNode("aeosws:EndMinute", nsManager)

                    ' Missing elements fall back to -1 before parsing; non-numeric text makes
                    ' Int32.Parse throw out of this function.
                    Dim startDay As Integer = Int32.Parse(If(startDayNode IsNot Nothing, startDayNode.InnerText, -1))
                    Dim startHour As Integer = Int32.Parse(If(startHourNode IsNot Nothing, startHourNode.InnerText, -1))
                    Dim startMinute As Integer = Int32.Parse(If(startMinuteNode IsNot Nothing, startMinuteNode.InnerText, -1))
                    Dim endDay As Integer = Int32.Parse(If(endDayNode IsNot Nothing, endDayNode.InnerText, -1))
                    Dim endHour As Integer = Int32.Parse(If(endHourNode IsNot Nothing, endHourNode.InnerText, -1))
                    Dim endMinute As Integer = Int32.Parse(If(endMinuteNode IsNot Nothing, endMinuteNode.InnerText, -1))

                    timeInterval.external_id = timeZoneData.external_id

                    ' The start combines the schedule's StartDate with the period's hour and
                    ' minute, so hour 8 and minute 30 append " 8:30". The end uses a fixed date,
                    ' so only its time of day carries meaning.
                    Dim startDateTime As DateTime = DateTime.Parse(startDate & " " & startHour & ":" & startMinute)
                    Dim endDateTime As DateTime = DateTime.Parse("1970-01-01" & " " & endHour & ":" & endMinute)

                    timeInterval.start_time = startDateTime
                    timeInterval.end_time = endDateTime

                    ' StartDay chooses the weekday flag: 0 and 1 set monday, 2 to 6 set tuesday
                    ' through saturday, and any other value sets none.
                    Select Case startDay
                        Case 0
                            timeInterval.monday = True
                        Case 1
                            timeInterval.monday = True
                        Case 2
                            timeInterval.tuesday = True
                        Case 3
                            timeInterval.wednesday = True
                        Case 4
                            timeInterval.thursday = True
                        Case 5
                            timeInterval.friday = True
                        Case 6
                            timeInterval.saturday = True
                    End Select

                Next

            End If
        Else
            Return Nothing
        End If

        Return timeInterval
    End Function

    ''' <summary>
    ''' Maps an entrance into a door and attaches reader IDs from the local reader rows. The first
    ''' row whose external_data equals the entrance Id becomes the entry reader, and the second
    ''' becomes the exit reader; further matches are ignored. If rows 12 and 19 match, entry is 12
    ''' and exit is 19. If only row 12 matches, both are 12. With no match, both stay -1.
    ''' </summary>
    Private Function NedapMapDoors(entranceNode As XmlNode, ByRef nsManager As XmlNamespaceManager, rdrCollection As DataRowCollection) As DoorData
        Dim door As DoorData = Nothing
        If (entranceNode IsNot Nothing) Then
            door = New DoorData()
            Dim idNode = entranceNode.SelectSingleNode("aeosws:Id", nsManager)
            Dim nameNode = entranceNode.SelectSingleNode("aeosws:Name", nsManager)
            Dim UnitOfAuthTypeNode = entranceNode.SelectSingleNode("aeosws:UnitOfAuthType", nsManager)

            Dim doorId As String = If(idNode IsNot Nothing, idNode.InnerText, "")
            Dim doorName As String = If(nameNode IsNot Nothing, nameNode.InnerText, "")
            Dim doorUnitOfAuthType As String = If(UnitOfAuthTypeNode IsNot Nothing, UnitOfAuthTypeNode.InnerText, "")

            door.external_id = doorId
            door.name = doorName
            ' The entrance's UnitOfAuthType is kept in external_data.
            door.external_data = doorUnitOfAuthType


            Dim intReaderID As Integer = -1
            Dim intReaderID2 As Integer = -1

            For Each rdrTest As DataRow In rdrCollection
                If rdrTest("external_data") = doorId Then
                    If intReaderID < 0 Then
                        intReaderID = rdrTest("id")
                    ElseIf intReaderID2 < 0 Then
                        intReaderID2 = rdrTest("id")
                    End If
                End If

            Next

            door.external_entry_reader_id = intReaderID
            If intReaderID2 < 0 Then
                intReaderID2 = intReaderID
            End If

            door.external_exit_reader_id = intReaderID2


            ' When auto-assignment is on, each mapped door leads from the configured outside area
            ' (zone 1) to the inside area (zone 2).
            If m_bAutoAssignEntrances = True Then
                door.zone_1_id = m_iOutsideAreaId
                door.zone_2_id = m_iInsideAreaID

            End If
        End If

        Return door
    End Function

    ''' <summary>
    ''' Maps an identifier type: Id becomes external_id, Name becomes the name and
    ''' IdentificationType goes into external_data. A missing node gives Nothing.
    ''' </summary>
    Private Function NedapMapBadgeType(identifierNode As XmlNode, ByRef nsManager As XmlNamespaceManager) As BadgeTypeData
        Dim badgetype As New BadgeTypeData
        If (identifierNode IsNot Nothing) Then
            Dim summaryNode = identifierNode.SelectSingleNode("aeosws:Id", nsManager)
            Dim nameNode = identifierNode.SelectSingleNode("aeosws:Name", nsManager)
            Dim idTypeNode = identifierNode.SelectSingleNode("aeosws:IdentificationType", nsManager)

            Dim badgeSummary As String = If(summaryNode IsNot Nothing, summaryNode.InnerText, "")
            Dim badgeName As String = If(nameNode IsNot Nothing, nameNode.InnerText, "")
            Dim badgeIdType As String = If(idTypeNode IsNot Nothing, idTypeNode.InnerText, "")

            badgetype.external_id = badgeSummary
            badgetype.name = badgeName
            badgetype.external_data = badgeIdType
        Else
            Return Nothing
        End If
        Return badgetype
    End Function

    ''' <summary>
    ''' Maps a template into a group whose external_id is the template Id with a T prefix, so Id 42
    ''' gives T42. UnitOfAuthType goes to external_data and ScheduleId to external_data_2. A missing
    ''' node gives Nothing.
    ''' </summary>
    Private Function NedapMapGroupFromTemplate(templateNode As XmlNode, ByRef nsManager As XmlNamespaceManager) As GroupData
        Dim group As GroupData = Nothing
        If (templateNode IsNot Nothing) Then
            group = New GroupData
            Dim idNode = templateNode.SelectSingleNode("aeosws:Id", nsManager)
            Dim nameNode = templateNode.SelectSingleNode("aeosws:Name", nsManager)
            Dim scheduleidNode = templateNode.SelectSingleNode("aeosws:ScheduleId", nsManager)
            Dim UnitOfAuthTypenode = templateNode.SelectSingleNode("aeosws:UnitOfAuthType", nsManager)


            Dim groupId As String = If(idNode IsNot Nothing, idNode.InnerText, "")
            Dim groupName As String = If(nameNode IsNot Nothing, nameNode.InnerText, "")
            Dim groupScheduleId As String = If(scheduleidNode IsNot Nothing, scheduleidNode.InnerText, "")
            Dim groupUnitOfAuthType As String = If(UnitOfAuthTypenode IsNot Nothing, UnitOfAuthTypenode.InnerText, "")

            group.external_id = "T" & groupId
            group.name = groupName
            group.external_data = groupUnitOfAuthType
            group.external_data_2 = groupScheduleId

        Else
            Return Nothing
        End If

        Return group
    End Function

End Class
