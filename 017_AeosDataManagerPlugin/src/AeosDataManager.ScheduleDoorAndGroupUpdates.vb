' Synchronises timezones and their intervals, doors, badge types, and groups with their
' group-to-reader links from a SOAP access-control service into local records. Each public update
' method builds a search request with getSoapRequestXml, sends it through callSoapRequest, and
' parses the envelope with the soap and aeosws namespace prefixes. It then maps each result node
' to a BaseData object with a mapping helper. Only when the fetch completes does a method compare
' its list with stored rows through GetDeletedRecords and raise the removed and updated events.
' Group readers are resolved last, using group, timezone and door mappings looked up from stored
' tables.
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Imports System.Xml

Partial Public Class AeosDataManager
    Inherits cBaseDataManager

#Region "Public Interface - Must be implemented in derived classes"
    ''' <summary>
    ''' Fetches every day time schedule in one request of up to 1000 records, starting at offset -1,
    ''' and turns each schedule node into a timezone and an optional interval. It returns True only
    ''' when a response was parsed without an exception; on False nothing is removed or raised.
    ''' </summary>
    Public Function UpdateTimeZonesAndIntervals(ByRef sErr As String) As Boolean
        Dim bReturn = False

        ' Both lists are filled in step during parsing and are later compared with the stored
        ' "timezones" and "timezone_intervals" tables.
        Dim lstTimezones As New List(Of BaseData)
        Dim lstTimezoneIntervals As New List(Of BaseData)
        RaiseLoggedEvent("NedapUpdateTimezones", LOG_TYPE.DEBUG)

        Try
            '// Step1 - Loop through the timeschedules records *3* times, days, holidays and extra periods
            '// Note : This is because it is not possible to retrieve the full daytimeschedule immediately, only
            '// the identifier is available.

            Dim sSoapRequest = getSoapRequestXml("DayTimeScheduleSearchInfo", Nothing, Nothing, Nothing, -1, 1000)

            Dim sSoapResponse = callSoapRequest(sSoapRequest, "")

            ' A null response leaves bReturn False, so no stored timezone is deleted because of a
            ' failed call.
            If Not sSoapResponse Is Nothing Then
                '// Process the daytimeschedule id's
                Dim xmlDoc = New XmlDocument()
                xmlDoc.LoadXml(sSoapResponse)
                Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
                Dim xmlManager As New XmlNamespaceManager(xmlDoc.NameTable)
                xmlManager.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
                xmlManager.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")
                ' The schedules are read from the list element directly under the envelope Body,
                ' so the children iterated below are the individual schedule nodes.
                Dim xmlDayTimeScheduleList As XmlNode = xmlRoot.SelectSingleNode("soap:Body/aeosws:DayTimeScheduleList", xmlManager)
                For Each xmlDayTimeSchedule As XmlNode In xmlDayTimeScheduleList.ChildNodes
                    Dim odTimezone = NedapMapTimezones(xmlDayTimeSchedule, xmlManager)
                    If Not odTimezone Is Nothing Then
                        lstTimezones.Add(odTimezone)
                    End If
                    ' The interval is mapped from the same schedule node and receives the timezone
                    ' just built, so each interval belongs to the timezone mapped in the same
                    ' iteration.
                    Dim odTimezoneInterval = NedapMapTimeZoneIntervalData(xmlDayTimeSchedule, xmlManager, odTimezone)
                    If Not odTimezoneInterval Is Nothing Then
                        lstTimezoneIntervals.Add(odTimezoneInterval)
                        ' The interval takes the timezone's external_id, so a timezone and its
                        ' interval share one identifier in their two tables.
                        odTimezoneInterval.external_id = odTimezone.external_id
                        ' The interval is recorded as a dependency of the timezone under the field
                        ' name timezone_id, linking the two records when they are raised together.
                        odTimezone.lstDependencies.Add(New BaseDataDependency("timezone_id", odTimezoneInterval, ""))
                    End If
                Next
                ' The count covers timezones only, and whatever text sErr already holds is
                ' appended to the message.
                RaiseLoggedEvent(lstTimezones.Count & " Timezones Added " & vbCrLf & sErr, LOG_TYPE.INFORMATION)
                bReturn = True
            End If
        Catch ex As Exception
            ' The exception is logged rather than rethrown, so the caller sees only the False
            ' return.
            RaiseLoggedEvent("Error updating Timezones " & vbCrLf & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try

        If bReturn Then
            '// Now remove / add any records
            Dim lstDeletedRecords = GetDeletedRecords("timezones", lstTimezones, True, Nothing)
            If (lstDeletedRecords.Count > 0) Then
                RaiseTimezonesRemoved(lstDeletedRecords)
            End If

            ' Interval deletions are computed separately from timezone deletions. A null result is
            ' tolerated here.
            Dim lstDeletedTimezoneIntervalRecords = GetDeletedRecords("timezone_intervals", lstTimezoneIntervals, True, Nothing)
            If Not lstDeletedTimezoneIntervalRecords Is Nothing Then
                If (lstDeletedTimezoneIntervalRecords.Count > 0) Then
                    RaiseTimezoneIntervalsRemoved(lstDeletedTimezoneIntervalRecords)
                End If
            End If

            If (lstTimezones.Count > 0) Then
                RaiseTimezonesUpdated(lstTimezones)
            End If

            If (lstTimezoneIntervals.Count > 0) Then
                RaiseTimezoneIntervalsUpdated(lstTimezoneIntervals)
            End If
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' Requests entrances once for each name in UnitOfAuthType and maps each entrance node to a
    ''' door. Any null response or exception makes the whole method return False without removing or
    ''' updating doors.
    ''' </summary>
    Public Function UpdateDoors(ByRef sErr As String) As Boolean
        Dim bReturn = False

        Dim lstDoors As New List(Of BaseData)
        RaiseLoggedEvent("NedapUpdateDoors", LOG_TYPE.DEBUG)

        ' The stored reader rows that have an external id and are not soft-deleted are loaded
        ' once. They are passed to every NedapMapDoors call so each door can be matched against
        ' them.
        Dim dadDoors = g_dbConn.GetDataRowsBySQL("SELECT * from readers where external_id IS NOT NULL and deleted_at IS NULL", Nothing, Nothing, "")
        Try

            '// Access Control Entrances
            For Each sUOAT In [Enum].GetNames(GetType(UnitOfAuthType))
                ' Each unit-of-authorisation type is sent as the UnitOfAuthType filter, with
                ' offset -1 and page size 1000. No further pages are requested for a type.
                Dim sSoapRequest = getSoapRequestXml("EntranceSearchInfo", "EntranceInfo", "UnitOfAuthType", sUOAT, -1, 1000)

                Dim sSoapResponse = callSoapRequest(sSoapRequest, "")

                If Not sSoapResponse Is Nothing Then
                    Dim xmlDoc = New XmlDocument()
                    xmlDoc.LoadXml(sSoapResponse)

                    Dim xmlManager As New XmlNamespaceManager(xmlDoc.NameTable)
                    xmlManager.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
                    xmlManager.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")


                    ' The XPath selects Entrance elements anywhere in the response, not only
                    ' directly under Body.
                    Dim xmlDoors = xmlDoc.SelectNodes("//aeosws:Entrance", xmlManager)
                    For Each doorNode As XmlNode In xmlDoors

                        Dim odDoor = NedapMapDoors(doorNode, xmlManager, dadDoors)
                        If Not odDoor Is Nothing Then
                            lstDoors.Add(odDoor)
                        End If
                    Next
                Else
                    ' A null response leaves the list incomplete, so no door is removed or updated.
                    Return False
                End If
                '// End each response
            Next
            ' This is reached only after every type returned a response that parsed without an
            ' exception.
            bReturn = True
        Catch ex As Exception
            RaiseLoggedEvent("Error updating doors: " & vbCrLf & ex.Message, LOG_TYPE.ERROR)
            bReturn = False
        End Try

        If bReturn Then
            '// Now remove / add any records
            Dim lstDeletedRecords = GetDeletedRecords("doors", lstDoors, True, Nothing)
            If (lstDeletedRecords.Count > 0) Then
                RaiseDoorsRemoved(lstDeletedRecords)
            End If

            If (lstDoors.Count > 0) Then

                ' These two field names are passed with the updated doors. When
                ' m_bAutoAssignEntrances is set, an empty list is passed instead.
                Dim lstMappedExternalIds As New List(Of String)(New String() {"zone_1_id", "zone_2_id"})

                If m_bAutoAssignEntrances Then
                    lstMappedExternalIds.Clear()
                End If
                RaiseDoorsUpdated(lstDoors, lstMappedExternalIds)
            End If
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Fetches identifier types in one request of up to 1000 records and maps every Identifier
    ''' element to a badge type, then applies removals and updates only if a response arrived.
    ''' </summary>
    Public Function UpdateBadgeTypes(ByRef sErr As String) As Boolean
        Dim bReturn = False

        Dim lstBadgeTypes As New List(Of BaseData)
        RaiseLoggedEvent("NedapUpdateBadgeTypes", LOG_TYPE.DEBUG)

        Try

            '// Identifier Types are set to form the basis of badge identification for the user.


            Dim sSoapRequest = getSoapRequestXml("IdentifierTypeSearchInfo", Nothing, Nothing, Nothing, -1, 1000)

            Dim sSoapResponse = callSoapRequest(sSoapRequest, "")

            If Not sSoapResponse Is Nothing Then
                Dim xmlDoc = New XmlDocument()
                xmlDoc.LoadXml(sSoapResponse)

                Dim xmlManager As New XmlNamespaceManager(xmlDoc.NameTable)
                xmlManager.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
                xmlManager.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")

                ' Identifier elements are selected anywhere in the document. A node the mapper
                ' rejects with Nothing is skipped rather than failing the step.
                Dim xmlBadges = xmlDoc.SelectNodes("//aeosws:Identifier", xmlManager)
                For Each xmlBadgeType As XmlNode In xmlBadges
                    Dim odBadgeType = NedapMapBadgeType(xmlBadgeType, xmlManager)
                    If Not odBadgeType Is Nothing Then
                        lstBadgeTypes.Add(odBadgeType)
                    End If
                Next
            End If

            ' A null response leaves lstBadgeTypes empty, so the step fails and removes nothing.
            bReturn = (Not sSoapResponse Is Nothing)
        Catch ex As Exception
            RaiseLoggedEvent("Error updating badge types " & vbCrLf & GetExceptionText(ex, 25), LOG_TYPE.ERROR)

        End Try

        If bReturn Then
            '// Now remove / add any records
            Dim lstDeletedRecords = GetDeletedRecords("badge_types", lstBadgeTypes, True, Nothing)
            If (lstDeletedRecords.Count > 0) Then
                RaiseBadgeTypesRemoved(lstDeletedRecords)
            End If

            If (lstBadgeTypes.Count > 0) Then
                RaiseBadgeTypesUpdated(lstBadgeTypes)
            End If
        End If

        Return bReturn
    End Function
#End Region

#Region "Private Interface"
    ''' <summary>
    ''' Builds groups from entrance groups and templates for each UnitOfAuthType name and derives
    ''' group-reader links from both. Reader, group and timezone ids are then resolved from stored
    ''' mappings. Returns True only when every page of every request arrived and no exception was
    ''' thrown.
    ''' </summary>
    Private Function UpdateGroupsAndGroupReaders(ByRef sErr As String) As Boolean
        RaiseLoggedEvent("NedapUpdateGroups", LOG_TYPE.DEBUG)
        Dim bReturn = False

        Dim lstGroups As New List(Of BaseData)
        Dim lstGroupReaders As New List(Of BaseData)
        Dim lstLogMessages As New List(Of String)
        ' bComplete is cleared by any null page response, so removals are suppressed after an
        ' incomplete fetch even though no exception occurred.
        Dim bComplete = True
        Try

            '// Step2 - Loop through the Templates records and populate the groups
            '// Note 1: UnitOfAuthType template can have any number of items, in this case we are populating to groups or entrances
            '// Note 2: TemplateItems have schedules for the entrances with a period in them

            For Each sUOAT In [Enum].GetNames(GetType(UnitOfAuthType))
                ' iTotalRecords is the offset sent with each page. iRecords starts at the page
                ' size so the While loop runs at least once.
                Dim iTotalRecords = 0
                Dim iPageSize = 1000
                Dim iRecords As Integer = iPageSize
                ' Paging stops at the first page shorter than iPageSize. For example, 2500 groups
                ' are fetched as pages of 1000, 1000 and 500; exactly 2000 groups need a third
                ' request that returns 0.
                While iRecords >= iPageSize

                    RaiseLoggedEvent("Getting the list of EntranceGroups: for " & sUOAT & " Record:" & iTotalRecords & " PageSize:" & iPageSize, LOG_TYPE.DEBUG)
                    '// /Entrance Groups
                    Dim sEntranceGroupxml = getSoapRequestXml("EntranceGroupSearchInfo", "EntranceGroupInfo", "UnitOfAuthType", sUOAT, iTotalRecords, iPageSize)

                    Dim sSoapRequest = sEntranceGroupxml

                    Dim sSoapResponse = callSoapRequest(sSoapRequest, "")

                    If Not sSoapResponse Is Nothing Then
                        '// Process the Doorgroups id's
                        Dim xmlDoc = New XmlDocument()
                        xmlDoc.LoadXml(sSoapResponse)

                        Dim xmlManager As New XmlNamespaceManager(xmlDoc.NameTable)
                        xmlManager.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
                        xmlManager.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")

                        Dim xmlListEntranceGroups = xmlDoc.SelectNodes("//soap:Envelope/soap:Body/aeosws:EntranceGroupList/aeosws:EntranceGroup", xmlManager)
                        ' The page length drives the loop condition, so it is taken before any
                        ' node is mapped.
                        iRecords = xmlListEntranceGroups.Count
                        For Each xmlEntranceGroup As XmlNode In xmlListEntranceGroups
                            Dim odGroup = NedapMapGroupFromEntranceGroupInfo(xmlEntranceGroup, xmlManager)
                            If Not odGroup Is Nothing Then
                                lstGroups.Add(odGroup)
                                lstLogMessages.Add(odGroup.external_data_2)
                            End If

                            ' Entrance ids are read from the raw node even if the group mapper
                            ' returned Nothing, but links are built only for a mapped group.
                            Dim xmlEntranceIds = xmlEntranceGroup.SelectNodes("aeosws:EntranceIdList/aeosws:EntranceId", xmlManager)
                            If Not odGroup Is Nothing AndAlso Not xmlEntranceIds Is Nothing Then
                                For Each xmlEntrance As XmlNode In xmlEntranceIds
                                    Dim iEntranceId As Integer = Integer.Parse(If(xmlEntrance?.InnerText, -1))

                                    Dim objDoorGroup = New GroupReaderData()
                                    ' The link id is the group's external id, an underscore, and
                                    ' the entrance id. For example, group "EG4" with entrance 7
                                    ' gives "EG4_7". external_data keeps the group id, and
                                    ' external_data_2 keeps the entrance id for the door lookup.
                                    objDoorGroup.external_id = odGroup.external_id + "_" + iEntranceId.ToString()
                                    objDoorGroup.external_data = odGroup.external_id
                                    objDoorGroup.external_data_2 = iEntranceId
                                    ' Entrance-group links carry no schedule, so external_data_3
                                    ' is empty.
                                    objDoorGroup.external_data_3 = ""
                                    lstGroupReaders.Add(objDoorGroup)
                                Next
                            End If
                        Next
                        iTotalRecords = iTotalRecords + iRecords
                    Else
                        ' A null response forces the loop to end and marks the fetch incomplete.
                        ' Groups collected from earlier pages are kept.
                        iRecords = 0
                        bComplete = False
                    End If
                    '// end the iRecord loop
                End While

                '// Step3  - Loop through the Entrances Templates
                '// Note : This gets tricky as the schedule and entrance is in different nodes of the xml.  SO we have to match up
                iTotalRecords = 0
                iRecords = iPageSize
                While iRecords >= iPageSize
                    RaiseLoggedEvent("Getting the list of Templates: for " & sUOAT & " Record:" & iTotalRecords & " PageSize:" & iPageSize, LOG_TYPE.DEBUG)

                    '// Templates SearchInfo - UnitofAuthType doesn't seem to filter for templates
                    Dim sTemplatexml = getSoapRequestXml("TemplateSearchInfo", "TemplateInfo", "UnitOfAuthType", sUOAT, iTotalRecords, iPageSize)

                    Dim sSoapRequest = sTemplatexml

                    Dim sSoapResponse = callSoapRequest(sSoapRequest, "")

                    If Not sSoapResponse Is Nothing Then
                        Dim xmlDoc = New XmlDocument()
                        xmlDoc.LoadXml(sSoapResponse)

                        Dim xmlManager As New XmlNamespaceManager(xmlDoc.NameTable)
                        xmlManager.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
                        xmlManager.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")

                        Dim xmlListTemplates = xmlDoc.SelectNodes("//soap:Envelope/soap:Body/aeosws:TemplateList/aeosws:Template", xmlManager)
                        iRecords = xmlListTemplates.Count

                        ' Entrance groups for this type are processed before its templates. The
                        ' EntranceGroup branch below can therefore only find links built from
                        ' entrance groups of this or earlier types.
                        For Each xmlUserTemplate As XmlNode In xmlListTemplates
                            Dim OdGroup = NedapMapGroupFromTemplate(xmlUserTemplate, xmlManager)
                            If Not OdGroup Is Nothing Then
                                lstGroups.Add(OdGroup)
                            End If

                            Dim xmlTemplateItems = xmlUserTemplate.SelectNodes("aeosws:TemplateItem", xmlManager)
                            If Not OdGroup Is Nothing AndAlso Not xmlTemplateItems Is Nothing Then
                                For Each xmlTemplateItem As XmlNode In xmlTemplateItems

                                    Dim xmlSubjectId = xmlTemplateItem.SelectSingleNode("aeosws:SubjectId", xmlManager)
                                    Dim xmlScheduleId = xmlTemplateItem.SelectSingleNode("aeosws:ScheduleId", xmlManager)
                                    Dim xmlAuthorisationType = xmlTemplateItem.SelectSingleNode("aeosws:AuthorisationType", xmlManager)

                                    ' When the SubjectId or ScheduleId node is absent, the id
                                    ' becomes -1.
                                    Dim iSubjectId As Integer = Integer.Parse(If(xmlSubjectId?.InnerText, -1))
                                    Dim iScheduleId As Integer = Integer.Parse(If(xmlScheduleId?.InnerText, -1))

                                    Dim sAuthorisationType As String = If(xmlAuthorisationType?.InnerText, "")

                                    ' Only the Entrance and EntranceGroup authorisation types
                                    ' produce links. Template items of any other type are ignored.
                                    If sAuthorisationType = [Enum].GetName(GetType(AuthSubject), AuthSubject.Entrance) Then
                                        '// We have to read through the lstDoorGroups for this
                                        Dim objDoorGroup = New GroupReaderData()
                                        ' Every "T" is removed from the template group id before
                                        ' the subject and schedule ids are appended. For example,
                                        ' template id "T5" with subject 7 and schedule 3 gives
                                        ' "5_7_3".
                                        objDoorGroup.external_id = OdGroup.external_id.Replace("T", "") + "_" + iSubjectId.ToString() + "_" + iScheduleId.ToString()
                                        objDoorGroup.external_data = OdGroup.external_id
                                        objDoorGroup.external_data_2 = iSubjectId
                                        objDoorGroup.external_data_3 = iScheduleId
                                        lstGroupReaders.Add(objDoorGroup)
                                    ElseIf sAuthorisationType = [Enum].GetName(GetType(AuthSubject), AuthSubject.EntranceGroup) Then

                                        '// From the list of groupreaders rewrite the timezone
                                        Dim lstReaders = New List(Of BaseData)
                                        For Each objGroupReader As GroupReaderData In lstGroupReaders
                                            ' Matches links whose group id is exactly "EG" plus
                                            ' the subject id, or starts with it followed by an
                                            ' underscore. Subject 4 matches "EG4" and "EG4_x" but
                                            ' not "EG40".
                                            If (objGroupReader.external_data.StartsWith("EG" + iSubjectId.ToString() + "_") Or objGroupReader.external_data.Equals("EG" + iSubjectId.ToString())) Then
                                                Dim objDoorGroup = New GroupReaderData()
                                                ' The copy's id adds a "T_" prefix and the schedule
                                                ' to the source link id. For example, "EG4_7" with
                                                ' schedule 3 gives "T_EG4_7_3". The copy is assigned
                                                ' to the template group and keeps the source's
                                                ' entrance id.
                                                objDoorGroup.external_id = "T_" + objGroupReader.external_id + "_" + iScheduleId.ToString()
                                                objDoorGroup.external_data = OdGroup.external_id
                                                objDoorGroup.external_data_2 = objGroupReader.external_data_2
                                                objDoorGroup.external_data_3 = iScheduleId
                                                lstReaders.Add(objDoorGroup)
                                            End If
                                        Next
                                        ' The copies are added only after the loop because adding
                                        ' to lstGroupReaders while a For Each enumerates it would
                                        ' throw.
                                        lstGroupReaders.AddRange(lstReaders.ToArray)
                                    End If

                                Next
                            End If
                        Next
                        iTotalRecords = iTotalRecords + iRecords
                    Else
                        iRecords = 0
                        bComplete = False
                    End If

                    '// end the iRecord loop
                End While

                '// end each UnitOfAuthType
            Next
            '// end the Authtypes
            ' A null response on any page ends that paging early, so removals are skipped.
            bReturn = bComplete
        Catch ex As Exception

            RaiseLoggedEvent("Error updating groups: " & vbCrLf & GetExceptionText(ex, 25), LOG_TYPE.ERROR)

            bReturn = False
        End Try

        '// Now remove / add any records
        If bReturn Then

            ' Groups are removed only after a complete fetch, so a missing page cannot delete
            ' groups that were simply not returned.
            Dim lstDeletedRecords = GetDeletedRecords("groups", lstGroups, True, Nothing)
            If (lstDeletedRecords.Count > 0) Then
                RaiseGroupsRemoved(lstDeletedRecords)
            End If

        End If

        ' Updates are raised even when the fetch was incomplete, so groups from the pages that did
        ' arrive are still applied.
        If lstGroups.Count > 0 Then
            RaiseGroupsUpdated(lstGroups)
        End If

        '// Put the doorGroups in here too - Nedap afaik is not based off reader groups
        If lstGroupReaders.Count > 0 Then
            ' These group and timezone mappings are read after RaiseGroupsUpdated, keyed by
            ' external id with the external ID prefix. They resolve the local ids for each link.
            Dim htGroups = GetTableMappingsIntoHashTable("groups", "external_id", False, Nothing, Nothing)
            Dim htTimezones = GetTableMappingsIntoHashTable("timezones", "external_id", False, Nothing, Nothing)
            Dim dtDoors = g_dbConn.GetDataTableBySQL("SELECT * from doors where external_id IS NOT NULL and deleted_at IS NULL", Nothing, Nothing, "")

            Dim newLstGroupReaders = New List(Of GroupReaderData)
            For Each objGroupReaderToFix As GroupReaderData In lstGroupReaders
                ' The group is looked up by prefix plus the group external id in external_data.
                ' With no match, group_id is left unset.
                If htGroups.ContainsKey(GetExternalIDPrefix() & objGroupReaderToFix.external_data) Then
                    objGroupReaderToFix.group_id = CInt(htGroups(GetExternalIDPrefix() & objGroupReaderToFix.external_data))
                End If
                ' The timezone key is prefix plus the schedule id. Entrance-group links hold ""
                ' here, so their key is the bare prefix.
                If htTimezones.ContainsKey(GetExternalIDPrefix() & objGroupReaderToFix.external_data_3) Then
                    objGroupReaderToFix.timezone_id = CInt(htTimezones(GetExternalIDPrefix() & objGroupReaderToFix.external_data_3))
                End If

                '// Handle the entry/exit scenario
                Dim drMappedDoors As DataRow() = dtDoors.Select("external_id='" + GetExternalIDPrefix() & objGroupReaderToFix.external_data_2 + "'")

                ' Only a single matching door sets reader ids. With zero or several matches,
                ' reader_id stays unset.
                If drMappedDoors.Count = 1 Then
                    ' A null entry or exit reader column becomes -1.
                    Dim iEntryReaderId As Integer = NullToInteger(drMappedDoors(0)("external_entry_reader_id"), -1)
                    Dim iExitReaderId As Integer = NullToInteger(drMappedDoors(0)("external_exit_reader_id"), -1)

                    objGroupReaderToFix.reader_id = iEntryReaderId
                    ' A second link is made only for a positive exit reader that differs from the
                    ' entry reader. Entry 10 with exit 11 yields an extra row with reader 11 and
                    ' the suffix "_EXIT", while entry 10 with exit 10 yields one row.
                    If iExitReaderId > 0 AndAlso iExitReaderId <> iEntryReaderId Then
                        Dim duplicateGroupReader = New GroupReaderData()
                        duplicateGroupReader.group_id = objGroupReaderToFix.group_id
                        duplicateGroupReader.timezone_id = objGroupReaderToFix.timezone_id
                        duplicateGroupReader.reader_id = iExitReaderId
                        duplicateGroupReader.external_id = objGroupReaderToFix.external_id + "_EXIT"
                        duplicateGroupReader.external_data = objGroupReaderToFix.external_data
                        duplicateGroupReader.external_data_2 = objGroupReaderToFix.external_data_2
                        duplicateGroupReader.external_data_3 = objGroupReaderToFix.external_data_3
                        newLstGroupReaders.Add(duplicateGroupReader)
                    End If
                End If
            Next

            ' The exit copies are appended after the loop, again so that the list is not changed
            ' while it is being enumerated.
            lstGroupReaders.AddRange(newLstGroupReaders.ToArray)
            ' Links are raised even after an incomplete fetch. Only the removal below depends on
            ' bReturn.
            RaiseGroupsReadersUpdated(lstGroupReaders)

            If bReturn Then
                ' The comparison includes the "_EXIT" copies, so stored exit links that were
                ' rebuilt in this run are not reported as deleted.
                Dim lstDeletedGroupReadderRecords = GetDeletedRecords("groups_readers", lstGroupReaders, True, Nothing)
                If (lstDeletedGroupReadderRecords.Count > 0) Then
                    RaiseGroupsReadersRemoved(lstDeletedGroupReadderRecords)
                End If
            End If
        End If
        ' Returns the fetch result, which can be False even though groups and links were already
        ' raised.
        Return bReturn

    End Function
#End Region


End Class
