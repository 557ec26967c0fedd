' Reads access-control data from the APACS REST API and turns it into BaseData records, which are
' then raised as updates and removals. GetAllRecords pages one route by Start and Count until
' TotalCount is reached. RaiseTable or an inline copy of its steps maps the records, then compares
' the full set with the local table through GetDeletedRecords before raising updates. References
' to other records are resolved through GetTableMappingsIntoHashTable and GetExternalIDPrefix, so
' a referenced table that is not yet stored leaves -1 in the dependent record. A failed fetch
' returns False before anything is raised.
Imports DataManagerBase
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports ZenroVel.Evmeria.APACS.API

Partial Public Class EvmeriaAPACSDataManager
    Inherits cBaseDataManager

    ' Every record of sRoute, page by page as UpdateUsers reads them (Start/Count, TotalCount/Records); Nothing when a page fails.
    Private Function GetAllRecords(sRoute As String, Optional sProperty As String = "", Optional oValue As Object = Nothing) As List(Of JObject)
        Dim lst As New List(Of JObject)
        Dim iTotal As Integer = 1
        While lst.Count < iTotal
            Dim f As New SimpleFilter With {.Start = lst.Count, .Count = PAGINATION_COUNT}
            ' The Eq expression is added only when a property name is given, so the default call
            ' pages the whole route unfiltered.
            If sProperty <> "" Then f.Expressions = New List(Of TApExpression) From {New TApExpression With {.Property = sProperty, .Operation = "Eq", .Value = oValue}}
            Dim jData As JObject = GetEvmeriaAPIData(sRoute & "?filter=" & JsonConvert.SerializeObject(f))
            ' Pages already read are dropped too, so callers never see a partial set and never run
            ' removal detection on one.
            If jData Is Nothing Then Return Nothing
            ' A missing TotalCount becomes -1, which no list count is below, so the loop ends
            ' after this page.
            iTotal = NullToInteger(jData("TotalCount"), -1)
            Dim jRecords = jData("Records").Cast(Of JObject).ToList()
            ' An empty page ends the loop even when TotalCount claims more, so a short server
            ' count cannot make it loop forever.
            If jRecords.Count = 0 Then Exit While
            lst.AddRange(jRecords)
        End While
        ' Start is the count actually received. With TotalCount 300, one reply of 300 records
        ' moves Start to 300 and the loop stops.
        Return lst
    End Function

    ' Raises the updated records and the stored ones the outside system no longer has.
    Private Function RaiseTable(sTable As String, lstRecords As List(Of JObject), fnMap As Func(Of JObject, BaseData), lst As List(Of BaseData),
                                raiseRemoved As Action(Of List(Of BaseData)), raiseUpdated As Action(Of List(Of BaseData))) As Boolean
        ' Nothing means a page failed, so nothing is raised and removal detection is skipped.
        If lstRecords Is Nothing Then Return False
        ' Mapped records are appended to the caller's list, which is how UpdateGroups and
        ' UpdateZones hand their results back. Mappers that return Nothing drop the record.
        lst.AddRange(lstRecords.Select(fnMap).Where(Function(b) b IsNot Nothing))
        ' Removals are found and raised before updates, always against the complete mapped set.
        Dim lstDeleted = GetDeletedRecords(sTable, lst, True, Nothing)
        If lstDeleted.Count > 0 Then raiseRemoved(lstDeleted)
        If lst.Count > 0 Then raiseUpdated(lst)
        Return True
    End Function

    Private Function UpdateGroups(ByRef lstGroups As List(Of BaseData)) As Boolean
        Return RaiseTable("groups", GetAllRecords("/accesslevel"), Function(j) MapGroupData(j), lstGroups, AddressOf RaiseGroupsRemoved, AddressOf RaiseGroupsUpdated)
    End Function

    ' The reader objects of the tree; with create_doors each reader also becomes the entry reader of a door of its name.
    Private Function UpdateReaders(ByRef lstReaders As List(Of BaseData), ByRef lstDoors As List(Of BaseData)) As Boolean
        ' A failed type returns at once, before any reader or door is raised.
        For Each sType In m_lstTypeReaders
            Dim lstRecords = GetAllRecords("/treeobject", "TypeId", sType)
            If lstRecords Is Nothing Then Return False
            For Each j In lstRecords
                Dim rd As New ReaderData With {.external_id = CStr(j("Id")), .name = CStr(j("Label")), .external_data = CStr(j("TypeId"))}
                lstReaders.Add(rd)
                If m_bCreateDoors Then
                    ' The door reuses the reader's external_id and name, giving one door per
                    ' reader.
                    Dim dd As New DoorData With {.external_id = rd.external_id, .name = rd.name}
                    rd.lstDependencies.Add(New BaseDataDependency("external_entry_reader_id", dd, ""))
                    lstDoors.Add(dd)
                End If
            Next
        Next
        Dim lstDeleted = GetDeletedRecords("readers", lstReaders, True, Nothing)
        If lstDeleted.Count > 0 Then RaiseReadersRemoved(lstDeleted)
        If lstReaders.Count > 0 Then RaiseReadersUpdated(lstReaders)
        ' Stored doors are checked for removal only in create_doors mode, so they are left
        ' untouched otherwise.
        If m_bCreateDoors Then
            lstDeleted = GetDeletedRecords("doors", lstDoors, True, Nothing)
            If lstDeleted.Count > 0 Then RaiseDoorsRemoved(lstDeleted)
            If lstDoors.Count > 0 Then RaiseDoorsUpdated(lstDoors, New List(Of String) From {"zone_1_id", "zone_2_id", "external_exit_reader_id"})
        End If
        Return True
    End Function

    ' Local anti-passback areas, and the global ones when pull_global_apb_zones is set (as LookUpData takes them).
    Private Function UpdateZones(ByRef lstZones As List(Of BaseData)) As Boolean
        Dim lstRecords As New List(Of JObject)
        ' Every other area type is always fetched. ApbArea is skipped unless global zones are
        ' pulled.
        For Each sType In m_lstTypeAreas.Where(Function(s) s <> "ApbArea" OrElse m_bPullGlobalAPBZones)
            Dim lst = GetAllRecords("/treeobject", "TypeId", sType)
            If lst Is Nothing Then Return False
            lstRecords.AddRange(lst)
        Next
        ' All area types are merged first so the removal check sees every zone at once.
        Return RaiseTable("zones", lstRecords, Function(j) MapZoneData(j), lstZones, AddressOf RaiseZonesRemoved, AddressOf RaiseZonesUpdated)
    End Function

    Private Function UpdateTimeZones() As Boolean
        Return RaiseTable("timezones", GetAllRecords("/timezone"), Function(j) MapTimezoneData(j), New List(Of BaseData), AddressOf RaiseTimezonesRemoved, AddressOf RaiseTimezonesUpdated)
    End Function

    Private Function UpdateTimeZonesIntervals() As Boolean
        ' The timezones are fetched again rather than shared with UpdateTimeZones.
        Dim lstRecords = GetAllRecords("/timezone")
        If lstRecords Is Nothing Then Return False
        ' Stored timezone ids are read here, so intervals only get a valid timezone_id once their
        ' timezones are stored.
        Dim htTimezones = GetTableMappingsIntoHashTable("timezones")
        Dim lst As New List(Of BaseData)
        For Each j In lstRecords
            lst.AddRange(MapTimezoneIntervalData(j, htTimezones))
        Next
        Dim lstDeleted = GetDeletedRecords("timezone_intervals", lst, True, Nothing)
        If lstDeleted.Count > 0 Then RaiseTimezoneIntervalsRemoved(lstDeleted)
        If lst.Count > 0 Then RaiseTimezoneIntervalsUpdated(lst)
        Return True
    End Function

    ' Holiday objects of the tree (Label, Date).
    Private Function UpdateHolidays() As Boolean
        Return RaiseTable("holidays", GetAllRecords("/treeobject", "TypeId", "Holiday"),
                          Function(j) New HolidayData With {.external_id = CStr(j("Id")), .name = CStr(j("Label")), .start_date = CDate(j("Date")), .end_date = CDate(j("Date"))},
                          New List(Of BaseData), AddressOf RaiseHolidaysRemoved, AddressOf RaiseHolidaysUpdated)
    End Function

    ' Each item of an access level gives its reader to the level's group, at the item's time zone.
    Private Function UpdateGroupReadersTimeZones() As Boolean
        Dim lstRecords = GetAllRecords("/accesslevel")
        If lstRecords Is Nothing Then Return False
        Dim htGroups = GetTableMappingsIntoHashTable("groups"), htReaders = GetTableMappingsIntoHashTable("readers"), htTimezones = GetTableMappingsIntoHashTable("timezones")
        Dim sPrefix = GetExternalIDPrefix()
        Dim lst As New List(Of BaseData)
        For Each jLevel In lstRecords
            ' A level without Items counts as having none.
            For Each jItem As JObject In If(jLevel("Items"), New JArray)
                ' A missing AccessObject or TimeZone gives Nothing. The key is then the bare
                ' prefix, and the lookup below yields -1.
                Dim sReader = CStr(jItem("AccessObject")?("Id")), sTimezone = CStr(jItem("TimeZone")?("Id"))
                ' The id joins level and reader. Level "12" with reader "7" gives "12_7", so two
                ' items of one level naming the same reader share an id.
                lst.Add(New GroupReaderData With {.external_id = CStr(jLevel("Id")) & "_" & sReader, .group_id = NullToInteger(htGroups(sPrefix & CStr(jLevel("Id"))), -1),
                                                  .reader_id = NullToInteger(htReaders(sPrefix & sReader), -1), .timezone_id = NullToInteger(htTimezones(sPrefix & sTimezone), -1)})
            Next
        Next
        Dim lstDeleted = GetDeletedRecords("groups_readers", lst, True, Nothing)
        If lstDeleted.Count > 0 Then RaiseGroupsReadersRemoved(lstDeleted)
        If lst.Count > 0 Then RaiseGroupsReadersUpdated(lst)
        Return True
    End Function

    ' The card issue types (TApCardIssue) are the badge types; MapBadges names them in external_data_2.
    Private Function UpdateBadgeTypes() As Boolean
        Dim lst As New List(Of BaseData)
        ' Only these three types exist. Each one except permanent is flagged temporary.
        For Each sType In {TApCardIssue.ISSUE_PERMANENT, TApCardIssue.ISSUE_TEMPORARY, TApCardIssue.ISSUE_SINGLE}
            lst.Add(New BadgeTypeData With {.external_id = sType, .name = sType, .temporary = sType <> TApCardIssue.ISSUE_PERMANENT})
        Next
        ' Raised with no removal check, and the method always succeeds.
        RaiseBadgeTypesUpdated(lst)
        Return True
    End Function

    Private Function UpdateBadgesAndUserGroups() As Boolean
        ' AndAlso skips the group memberships when the badge pass fails.
        Return UpdateBadges() AndAlso UpdateUserGroups()
    End Function

    ' The users' last zones from their latest granted access event: the zone the reader's door leads into.
    Private Function UpdateUsersOccupancy() As Boolean
        ' Every granted event on the server is paged in, not only recent ones.
        Dim lstEvents = GetAllRecords("/Event", "Code", "AccessGrant")
        If lstEvents Is Nothing Then Return False
        ' The reader and door rows let MapActivityData find each event's door and zones.
        Dim dtReaders As DataTable = g_dbConn.GetDataTableBySQL(sSQLReadersXPE, Nothing, Nothing, "")
        Dim lst As New List(Of BaseData)
        ' Events without a Person are dropped, and the rest are grouped by person id.
        For Each grp In lstEvents.Where(Function(e) e("Person") IsNot Nothing).GroupBy(Function(e) CStr(e("Person")("Id")))
            ' OrderBy is stable, so among events with equal Date the last one fetched wins.
            Dim jLast = grp.OrderBy(Function(e) CDate(e("Date"))).Last()
            ' No user or badge tables are passed, so only the reader and zone fields are filled.
            Dim act As ActivityData = MapActivityData(jLast, Nothing, Nothing, dtReaders, Nothing)
            ' Only events whose reader matched a door with a positive destination zone produce a
            ' record. The event time serves as both zone and seen timestamp.
            If act.zone_end_id > 0 Then lst.Add(New UserLastZoneData With {.external_id = GetExternalIDPrefix() & grp.Key, .current_zone_id = act.zone_end_id,
                                                                       .current_zone_timestamp = act.timestamp, .last_seen_reader_id = act.reader_id, .last_seen_timestamp = act.timestamp})
        Next
        ' Raised even when empty, and there is no removal check for last zones.
        RaiseUsersLastZoneUpdated(lst)
        Return True
    End Function

    Private Function MapCompany(j As JObject) As BaseData
        Return New CompanyData With {.external_id = CStr(j("Id")), .name = CStr(j("Label"))}
    End Function

    Private Function MapGroupData(j As JObject) As GroupData
        Return New GroupData With {.external_id = CStr(j("Id")), .name = CStr(j("Label"))}
    End Function

    Private Function MapZoneData(j As JObject) As ZoneData
        ' TypeId is kept so local areas and ApbArea zones stay distinguishable.
        Return New ZoneData With {.external_id = CStr(j("Id")), .name = CStr(j("Label")), .external_data = CStr(j("TypeId"))}
    End Function

    Private Function MapTimezoneData(j As JObject) As TimezoneData
        Return New TimezoneData With {.external_id = CStr(j("Id")), .name = CStr(j("Label"))}
    End Function

    ' One interval per entry of Intervals; DayWeek lists the days as System.DayOfWeek numbers.
    Private Function MapTimezoneIntervalData(j As JObject, htTimezones As Hashtable) As List(Of TimezoneIntervalData)
        Dim lst As New List(Of TimezoneIntervalData)
        ' Each property of Intervals is one interval, and its name becomes the id suffix. Timezone
        ' "5" with property "0" gives "5_0". A missing Intervals gives an empty list.
        For Each p As JProperty In If(j("Intervals"), New JObject).Children
            Dim iv = p.Value.ToObject(Of TApInterval)
            ' With no DayWeek every day flag is False.
            Dim days = If(iv.DayWeek, New List(Of Byte))
            ' Only the time of day matters, so both times sit on 1970-01-01. DayWeek [1, 5] sets
            ' Monday and Friday, because 0 is Sunday.
            lst.Add(New TimezoneIntervalData With {.external_id = CStr(j("Id")) & "_" & p.Name, .timezone_id = If(htTimezones Is Nothing, -1, NullToInteger(htTimezones(GetExternalIDPrefix() & CStr(j("Id"))), -1)),
                    .start_time = New Date(1970, 1, 1, CInt(iv.StartHour), CInt(iv.StartMinute), 0), .end_time = New Date(1970, 1, 1, CInt(iv.EndHour), CInt(iv.EndMinute), 0),
                    .sunday = days.Contains(0), .monday = days.Contains(1), .tuesday = days.Contains(2), .wednesday = days.Contains(3), .thursday = days.Contains(4), .friday = days.Contains(5), .saturday = days.Contains(6)})
        Next
        Return lst
    End Function

    ' A cardholder; external_data keeps the blob id of the photo that UpdatePictures downloads.
    Private Function MapUser(j As JObject, htCompanies As Hashtable) As BaseData
        ' Every mapped user is active.
        Dim u As New UserData With {.external_id = CStr(j("Id")), .first_name = CStr(j("FirstName")), .last_name = CStr(j("LastName")), .mi = CStr(j("MiddleName")),
                                    .external_data = CStr(j("Photo")?("Id")), .active = True}
        Dim sGroup = CStr(j("Group")?("Id"))
        ' The company stays unset unless companies are pulled and the cardholder group is already
        ' stored under its prefixed id.
        If m_bPullCompanies AndAlso sGroup IsNot Nothing AndAlso htCompanies.ContainsKey(GetExternalIDPrefix() & sGroup) Then u.company_id = htCompanies(GetExternalIDPrefix() & sGroup)
        Return u
    End Function

    Private Function MapPictureData(j As JObject, user As UserData) As PictureData
        ' No reply or an empty Base64 returns Nothing, which UpdatePictures logs as not found.
        If j Is Nothing OrElse String.IsNullOrEmpty(CStr(j("Base64"))) Then Return Nothing
        ' The picture takes the user's external_id, so the removal check in UpdatePictures matches
        ' pictures to users.
        Return New PictureData With {.external_id = user.external_id, .user_id = user.id, .picture = Convert.FromBase64String(CStr(j("Base64")))}
    End Function

    ' A card issue: its owner in external_data, its issue type (the badge type's name) in external_data_2.
    Private Function MapBadges(j As JObject, htUsers As Hashtable, htBadgeTypes As Hashtable) As BadgeData
        Dim b As New BadgeData With {.external_id = CStr(j("Id")), .badge_no = CStr(j("CardId")), .external_data = CStr(j("Owner")?("Id")), .external_data_2 = CStr(j("IssueType"))}
        ' The lookup runs only when a table is passed. An owner or type missing from it gives -1.
        If htUsers IsNot Nothing Then b.user_id = NullToInteger(htUsers(GetExternalIDPrefix() & b.external_data), -1)
        If htBadgeTypes IsNot Nothing Then b.badge_type_id = NullToInteger(htBadgeTypes(GetExternalIDPrefix() & b.external_data_2), -1)
        ' Dates are copied only when the token is a JSON date, so strings or nulls leave the
        ' defaults.
        If j("ActivationDate")?.Type = JTokenType.Date Then b.activation_date = CDate(j("ActivationDate"))
        If j("DeactivationDate")?.Type = JTokenType.Date Then b.expiration_date = CDate(j("DeactivationDate"))
        ' Only an explicit False marks the badge invalid. A missing Active leaves it valid.
        If j("Active")?.Type = JTokenType.Boolean AndAlso Not CBool(j("Active")) Then b.invalid = "INACTIVE BADGE"
        Return b
    End Function

    Private Function MapGroupUsersData(jLevel As JObject, sOwnerID As String, htUsers As Hashtable, htGroups As Hashtable) As GroupUserData
        ' The id joins owner and level. Owner "40" with level "12" gives "40_12".
        Dim gu As New GroupUserData With {.external_id = sOwnerID & "_" & CStr(jLevel("Id"))}
        If htUsers IsNot Nothing Then gu.user_id = NullToInteger(htUsers(GetExternalIDPrefix() & sOwnerID), -1)
        If htGroups IsNot Nothing Then gu.group_id = NullToInteger(htGroups(GetExternalIDPrefix() & CStr(jLevel("Id"))), -1)
        Return gu
    End Function

    ' An access event (as AddActivity posts them): its person, card and source reader, placed at the reader's door.
    Private Function MapActivityData(j As JObject, htUsers As Hashtable, htBadges As Hashtable, dtReaders As DataTable, conn As Common.DbConnection) As ActivityData
        Dim a As New BadgeActivityData With {.external_id = CStr(j("Id")), .badge_no = CStr(j("CardId")), .entry_granted = CStr(j("Code")) = "AccessGrant",
                                             .timestamp = CDate(j("Date")), .notes = CStr(j("Cause"))}
        ' The user table holds UserData objects keyed by prefixed id. A Nothing table or a missing
        ' Person yields no user.
        Dim u As UserData = htUsers?(GetExternalIDPrefix() & CStr(j("Person")?("Id")))
        If u IsNot Nothing Then a.user_id = u.id : a.user_name = u.first_name & " " & u.last_name
        ' Badges are keyed by badge number, without the prefix.
        Dim b As BadgeData = htBadges?(a.badge_no)
        If b IsNot Nothing Then a.badge_id = b.id
        ' Single quotes are doubled so the id can sit inside the Select filter's string literal.
        Dim sReader = (GetExternalIDPrefix() & CStr(j("Source")?("Id"))).Replace("'", "''")
        ' The entry side is tried first, and only the first matching row is used.
        For Each sSide In {"entry", "exit"}
            Dim dr = dtReaders?.Select(sSide & "Reader = '" & sReader & "'")
            If dr IsNot Nothing AndAlso dr.Length > 0 Then
                Dim bEntry = sSide = "entry"
                a.reader_id = dr(0)(sSide & "ReaderId") : a.reader_name = NullToString(dr(0)(sSide & "ReaderName"), "") : a.door_id = dr(0)("doorId")
                ' Entering moves from zone_1 to zone_2, and exiting moves the other way. For a
                ' door with zone_1 3 and zone_2 8, its entry reader gives start 3 and end 8, and
                ' its exit reader gives start 8 and end 3.
                a.zone_start_id = NullToInteger(dr(0)(If(bEntry, "zone_1_id", "zone_2_id")), -1) : a.zone_end_id = NullToInteger(dr(0)(If(bEntry, "zone_2_id", "zone_1_id")), -1)
                Exit For
            End If
        Next
        Return a
    End Function

End Class

' The access event AddActivity posts to /Event.
Public Class EvmeriaEventPostData
    ''' <summary>
    ''' Json.NET serializes public fields under their own names, so these names form the posted
    ''' JSON. Date is bracketed because it is a keyword.
    ''' </summary>
    Public [Date], Type, Code, Cause, TypeId, CardId, Comment As String
    Public LongCardId, UUID, DayOfWeek, Acknowledge, Display As Integer
    ''' <summary>
    ''' Person and Source serialize as nested objects holding Id, plus TypeId for Source.
    ''' </summary>
    Public Person As EventPerson
    Public Source As EventSource

    Public Class EventPerson
        Public Id As String
    End Class

    Public Class EventSource
        Public Id, TypeId As String
    End Class
End Class
