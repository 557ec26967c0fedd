' Pulls BioStar access groups, doors, devices, access levels and schedules and turns them into
' local group, door, reader, group-reader, timezone and interval records. Most Update methods
' follow one path: request a collection through GetBioStarAPIData, walk the JSON properties of the
' returned collection, map each row with the matching Map function, and raise an update event for
' the mapped batch. When the requests succeeded, they then ask GetDeletedRecords for stale local
' rows and raise a removal event. Doors and access levels are fetched in pages of 100 driven by
' the collection's total, while the other collections come from a single request. UpdateDoors and
' UpdateGroupsReaders first read existing local rows through a connection they open and dispose
' themselves, so the rows they join against must already be stored.
Imports Newtonsoft.Json.Linq
Imports WebSocket4Net
Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports System.Data.Common
Imports System.Data.SqlClient
Imports XPressEntry.Entities
Imports XPressEntry.DataHelper

Imports DataManagerBase
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.modGeneral

Imports Ralvaria.Models
Imports Ralvaria.Models.cEnumModels
Imports Ralvaria.Utilities.Logging

Partial Public Class BioStarDataManager
    Inherits cBaseDataManager

#Region "Update Groups"

    ''' <summary>
    ''' Fetches all access groups in one unpaged request and appends the mapped records to the
    ''' caller's ByRef list, which is not cleared first, so the deletion check receives whatever the
    ''' caller already held plus this fetch. Returns False only when GetBioStarAPIData gives
    ''' Nothing; parsing exceptions are not caught here and reach the caller.
    ''' </summary>
    Private Function UpdateGroups(ByRef lstMainGroups As List(Of BaseData)) As Boolean

        Dim udGroups As JObject
        Dim success As Boolean = True

        udGroups = GetBioStarAPIData("/access_groups")
        Dim lstGroups As New List(Of BaseData)

        If Not udGroups Is Nothing Then
            success = True

            Dim persoStagingCollection = udGroups("AccessGroupCollection")

            ' The collection's children are JProperty entries, so the loop dispatches on each
            ' property name; only the total and rows names are handled and any other property is
            ' ignored.
            Dim groupRowLines = New List(Of JToken)(CType(persoStagingCollection, JContainer).Children())

            For Each groupJson As JProperty In groupRowLines

                groupJson.CreateReader()
                Dim groupPropertyName As String = groupJson.Name
                Select Case groupPropertyName
                    Case "total"
                        Dim rowCount As Integer = NullToInteger(groupJson.Value.ToString(), -1)

                    Case "rows"
                        Dim rowLines = groupJson.Children()

                        ' For a JProperty, Children() yields its single value (the rows array),
                        ' and the second Children() yields that array's elements, each cast to
                        ' JObject in the loop below.
                        Dim masterRowItems = New List(Of JToken)(rowLines.Children())

                        If masterRowItems.Count > 0 Then

                            For Each rowItem As JObject In masterRowItems

                                Dim rowGroup As BaseData = MapGroups(rowItem)
                                ' Rows for which MapGroups returns Nothing are dropped and never
                                ' reach lstMainGroups.
                                If Not rowGroup Is Nothing Then
                                    lstGroups.Add(rowGroup)
                                End If

                            Next
                        End If

                End Select

            Next

            If lstGroups.Count > 0 Then
                ' The update event is raised only for a non-empty batch, but an empty fetch still
                ' goes on to the deletion check.
                RaiseGroupsUpdated(lstGroups)
            End If

            lstMainGroups.AddRange(lstGroups)
            lstGroups.Clear()

        Else
            success = False
        End If

        If success Then
            ' Runs only after a successful request, so a request that returned Nothing never leads
            ' to removals.
            Dim lstRemovedGroups As List(Of BaseData) = GetDeletedRecords("groups", lstMainGroups, True, Nothing)
            If Not lstRemovedGroups Is Nothing Then
                If lstRemovedGroups.Count > 0 Then
                    RaiseGroupsRemoved(lstRemovedGroups)
                End If
            End If
        End If

        Return success

    End Function

#End Region

#Region "Update Doors"

    ''' <summary>
    ''' Pages through /doors 100 rows at a time, maps each row with MapDoors against a lookup of
    ''' local readers keyed by external_id, and raises one update event per page. Every page is
    ''' appended to the caller's ByRef list. Any exception is logged and makes the result False,
    ''' which also skips the deletion check.
    ''' </summary>
    Private Function UpdateDoors(ByRef lstMainDoors As List(Of BaseData)) As Boolean

        Dim htReaders As New Hashtable
        Dim dbConn As DbConnection = Nothing
        Dim success As Boolean = True

        ' rowsCount starts at 1 so the loop runs at least once, and the first page's total then
        ' replaces it. Example: a total of 250 gives requests at offsets 0, 100 and 200, and the
        ' loop stops when offset reaches 300.
        Dim rowsCount As Integer = 1
        Dim curentCount As Integer = 100
        Dim offSet As Integer = 0

        Try

            ' The connection is needed only to build the reader lookup, yet it stays open across
            ' all page requests until the Finally block closes and disposes it.
            dbConn = g_dbConn.CreateDbConnection("")
            dbConn.Open()

            htReaders = GetTableMappingsIntoHashTable("readers", "external_id", False, dbConn, Nothing)

            While offSet < rowsCount

                Dim udDoors As JObject = GetBioStarAPIData("/doors?limit=" & curentCount & "&offset=" & offSet)
                Dim lstDoors As New List(Of BaseData)

                If Not udDoors Is Nothing Then

                    Dim persoStagingCollection = udDoors("DoorCollection")

                    Dim doorRowLines = New List(Of JToken)(CType(persoStagingCollection, JContainer).Children())

                    For Each doorJson As JProperty In doorRowLines

                        doorJson.CreateReader()
                        Dim doorPropertyName As String = doorJson.Name
                        Select Case doorPropertyName
                            Case "total"
                                ' If total cannot be read, the -1 fallback makes the while test
                                ' fail after this page.
                                rowsCount = NullToInteger(doorJson.Value.ToString(), -1)

                            Case "rows"
                                Dim rowLines = doorJson.Children()

                                Dim masterRowItems = New List(Of JToken)(rowLines.Children())

                                If masterRowItems.Count > 0 Then

                                    For Each rowItem As JObject In masterRowItems

                                        Dim rowDoor As BaseData = MapDoors(rowItem, htReaders)
                                        If Not rowDoor Is Nothing Then
                                            lstDoors.Add(rowDoor)
                                        End If

                                    Next

                                End If
                        End Select

                    Next

                    If lstDoors.Count > 0 Then
                        RaiseDoorsUpdated(lstDoors, New List(Of String)(New String() {"zone_1_id", "zone_2_id"}))
                    End If

                    lstMainDoors.AddRange(lstDoors)
                    lstDoors.Clear()

                Else
                    ' A failed page does not stop the loop, so later offsets are still requested.
                    ' If the very first page fails, rowsCount is still 1 and the loop ends after
                    ' it.
                    success = False
                End If

                ' The offset advances by the page size, not by the number of rows received, so a
                ' short page still moves on to the next block.
                offSet += curentCount
            End While

        Catch ex As Exception
            RaiseLoggedEvent("Error in fetching Doors : " & ex.Message, LOG_TYPE.ERROR)
            success = False

        Finally
            ' Runs whether or not an exception occurred, so the connection is released before the
            ' deletion check below.
            If Not dbConn Is Nothing Then
                If dbConn.State = ConnectionState.Open Then
                    dbConn.Close()
                End If
                dbConn.Dispose()
                dbConn = Nothing
            End If
        End Try

        If success Then
            ' This runs after the loop, so lstMainDoors holds the rows from every page. Note that
            ' success is False when any page request failed.
            Dim lstRemovedDoors As List(Of BaseData) = GetDeletedRecords("doors", lstMainDoors, True, Nothing)
            If Not lstRemovedDoors Is Nothing Then
                If lstRemovedDoors.Count > 0 Then
                    RaiseDoorsRemoved(lstRemovedDoors)
                End If
            End If
        End If

        Return success

    End Function

#End Region

#Region "Update Readers"

    ''' <summary>
    ''' Follows the same single-request pattern as UpdateGroups over /devices and DeviceCollection,
    ''' mapping each row with MapReaders and appending to the caller's ByRef list before the
    ''' deletion check.
    ''' </summary>
    Private Function UpdateReaders(ByRef lstMainReaders As List(Of BaseData)) As Boolean

        Dim udReaders As JObject
        Dim success As Boolean = True

        udReaders = GetBioStarAPIData("/devices")
        Dim lstReaders As New List(Of BaseData)

        If Not udReaders Is Nothing Then
            success = True

            Dim persoStagingCollection = udReaders("DeviceCollection")

            Dim readerRowLines = New List(Of JToken)(CType(persoStagingCollection, JContainer).Children())

            For Each readerJson As JProperty In readerRowLines

                readerJson.CreateReader()
                Dim readerPropertyName As String = readerJson.Name
                Select Case readerPropertyName
                    Case "total"
                        Dim rowCount As Integer = NullToInteger(readerJson.Value.ToString(), -1)

                    Case "rows"
                        Dim rowLines = readerJson.Children()

                        Dim masterRowItems = New List(Of JToken)(rowLines.Children())

                        If masterRowItems.Count > 0 Then

                            For Each rowItem As JObject In masterRowItems

                                Dim rowReader As BaseData = MapReaders(rowItem)
                                If Not rowReader Is Nothing Then
                                    lstReaders.Add(rowReader)
                                End If

                            Next
                        End If

                End Select

            Next

            If lstReaders.Count > 0 Then
                RaiseReadersUpdated(lstReaders)
            End If

            lstMainReaders.AddRange(lstReaders)
            lstReaders.Clear()

        Else
            success = False
        End If

        If success Then
            Dim lstRemovedReaders As List(Of BaseData) = GetDeletedRecords("readers", lstMainReaders, True, Nothing)
            If Not lstRemovedReaders Is Nothing Then
                If lstRemovedReaders.Count > 0 Then
                    RaiseReadersRemoved(lstRemovedReaders)
                End If
            End If
        End If

        Return success

    End Function

#End Region

#Region "Update GroupsReaders"

    ''' <summary>
    ''' Builds group-to-reader links from BioStar access levels. Local groups, doors, readers and
    ''' timezones are first read from the database into lookups. Access levels are then paged 100 at
    ''' a time, and for every item of every level, each local group whose external_data lists that
    ''' level's id is linked to each door of the item under the item's schedule through
    ''' MapGroupsReaders. A database error in the first phase returns False before any API request.
    ''' </summary>
    Private Function UpdateGroupsReaders() As Boolean

        Dim lstGroupReaders As New List(Of BaseData)
        Dim htReaders As New Hashtable
        Dim htDoors As New Hashtable
        Dim htGroups As New Hashtable
        Dim hGrpExtID As New Hashtable
        Dim htTimezones As New Hashtable
        Dim hGroupExternal As DataTable
        Dim hDoorExternal As DataTable
        Dim dbconn As DbConnection = Nothing
        Dim success As Boolean = True

        Dim rowsCount As Integer = 1
        Dim curentCount As Integer = 100
        Dim offSet As Integer = 0
        Dim sql As String
        Dim sqlDoors As String

        Try

            dbconn = g_dbConn.CreateDbConnection("")
            dbconn.Open()

            sql = "Select external_id, external_data, id FROM groups " &
                  "WHERE external_id Is Not NULL "

            hGroupExternal = g_dbConn.GetDataTableBySQL(sql, dbconn, Nothing, "")

            If Not hGroupExternal Is Nothing Then
                If hGroupExternal.Rows.Count > 0 Then

                    For Each row As DataRow In hGroupExternal.Rows
                        Dim lstTmp As New List(Of String)
                        ' external_data is a semicolon-separated list of ids matched against
                        ' access level ids below, and blank parts are dropped. Example: "3;;7"
                        ' becomes ["3", "7"], keyed by the group's external_id, and a later row
                        ' with the same external_id replaces the earlier list.
                        lstTmp.AddRange(NullToString(row.Item("external_data"), "").Split(";"c).Where(Function(s) Not String.IsNullOrWhiteSpace(s)))
                        hGrpExtID.Item(NullToString(row.Item("external_id"), "")) = lstTmp
                    Next

                End If
            End If

            ' This is looked up with the same external_id keys as hGrpExtID to turn a matching
            ' group into g_id.
            htGroups = GetTableMappingsIntoHashTable("groups", "external_id", False, dbconn, Nothing)

            sqlDoors = "Select external_id, external_data, id, external_entry_reader_id, external_exit_reader_id FROM doors " &
                       "WHERE external_id Is Not NULL "

            hDoorExternal = g_dbConn.GetDataTableBySQL(sqlDoors, dbconn, Nothing, "")

            If Not hDoorExternal Is Nothing Then
                If hDoorExternal.Rows.Count > 0 Then

                    For Each row As DataRow In hDoorExternal.Rows

                        ' Each door row becomes a DoorData with -1 or empty-string defaults for
                        ' NULL columns.
                        Dim aMDoor As New DoorData
                        aMDoor.id = NullToInteger(row.Item("id"), -1)
                        aMDoor.external_id = NullToString(row.Item("external_id"), "")
                        aMDoor.external_data = NullToString(row.Item("external_data"), "")
                        aMDoor.external_entry_reader_id = NullToInteger(row.Item("external_entry_reader_id"), -1)
                        aMDoor.external_exit_reader_id = NullToInteger(row.Item("external_exit_reader_id"), -1)

                        ' The key is the row's raw external_id, so the lookup below only matches
                        ' when that stored value equals GetExternalIDPrefix() followed by the
                        ' BioStar door id.
                        htDoors.Item(row.Item("external_id")) = aMDoor

                    Next

                End If
            End If

            htReaders = GetTableMappingsIntoHashTable("readers", "external_id", False, dbconn, Nothing)
            htTimezones = GetTableMappingsIntoHashTable("timezones", "external_id", False, dbconn, Nothing)

        Catch ex As Exception
            RaiseLoggedEvent("Error in fetching hashtables for GroupsReaders : " & ex.Message, LOG_TYPE.ERROR)
            ' Returning inside Try still runs the Finally block, so the connection is disposed on
            ' this early exit too.
            Return False
        Finally
            If Not dbconn Is Nothing Then
                If dbconn.State = ConnectionState.Open Then
                    dbconn.Close()
                End If
                dbconn.Dispose()
                dbconn = Nothing
            End If
        End Try

        Try

            ' Uses the same paging as UpdateDoors: rowsCount starts at 1 and is replaced by the
            ' first page's total, and a failed page leaves success False while later offsets are
            ' still requested.
            While offSet < rowsCount

                Dim udPerso As JObject = GetBioStarAPIData("/access_levels?limit=" & curentCount & "&offset=" & offSet)

                If Not udPerso Is Nothing Then
                    Dim persoStagingCollection = udPerso("AccessLevelCollection")

                    Dim persoRowLines = New List(Of JToken)(CType(persoStagingCollection, JContainer).Children())

                    For Each personJson As JProperty In persoRowLines

                        personJson.CreateReader()
                        Dim personPropertyName As String = personJson.Name
                        Select Case personPropertyName
                            Case "total"
                                rowsCount = NullToInteger(personJson.Value.ToString(), -1)

                            Case "rows"
                                Dim rowLines = personJson.Children()

                                Dim masterRowItems = New List(Of JToken)(rowLines.Children())

                                If masterRowItems.Count > 0 Then

                                    For Each rowItem As JObject In masterRowItems

                                        ' The access level id is compared as a plain string, with
                                        ' no prefix, against the group external_data entries.
                                        Dim grpID As String = rowItem.Item("id")

                                        If rowItem.ContainsKey("access_level_items") Then
                                            Dim levelItems As JArray = rowItem.Item("access_level_items")
                                            For Each rowLvls As JToken In levelItems
                                                ' Each access level item carries one schedule and a
                                                ' doors array, and every door in that array is
                                                ' linked under that schedule's timezone.
                                                Dim scheduleID As String = rowLvls.Item("schedule_id").Item("id").ToString
                                                Dim rowDoors As JArray = rowLvls.Item("doors")
                                                ' Every group is scanned for every item, so the work
                                                ' grows with levels × items × groups × doors.
                                                ' Example: a group with external_data "3;7" matches
                                                ' access level id "7" and is linked to each door of
                                                ' the item.
                                                For Each gKey As DictionaryEntry In hGrpExtID
                                                    If gKey.Value.Contains(grpID) Then
                                                        Dim g_id As String = htGroups.Item(gKey.Key)
                                                        For Each rowVal As JToken In rowDoors
                                                            Dim doorID As String = rowVal.Item("id")
                                                            ' Doors and timezones are found by prefixing
                                                            ' GetExternalIDPrefix() to the BioStar id. An id
                                                            ' missing from a table gives Nothing, which is
                                                            ' passed on to MapGroupsReaders as is.
                                                            Dim door As DoorData = htDoors.Item(GetExternalIDPrefix() & doorID)
                                                            Dim lstMapGroupsReaders As List(Of GroupReaderData) = MapGroupsReaders(door, g_id, htTimezones.Item(GetExternalIDPrefix() & scheduleID))
                                                            If Not lstMapGroupsReaders Is Nothing Then
                                                                If lstMapGroupsReaders.Count > 0 Then
                                                                    lstGroupReaders.AddRange(lstMapGroupsReaders)
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                Next
                                            Next
                                        End If
                                    Next
                                End If
                        End Select

                    Next

                    ' lstGroupReaders is never cleared between pages, so each page's event carries
                    ' every link collected so far.
                    If lstGroupReaders.Count > 0 Then
                        RaiseGroupsReadersUpdated(lstGroupReaders)
                    End If

                Else
                    success = False
                End If

                offSet += curentCount
            End While

        Catch ex As Exception
            RaiseLoggedEvent("Error in fetching GroupsReaders : " & ex.Message, LOG_TYPE.ERROR)
            success = False
        End Try

        ' Deletion is checked only after all pages have been read, against everything collected.
        ' It is skipped when any page request returned no data.
        If success Then
            Dim lstRemoved As List(Of BaseData) = GetDeletedRecords("groups_readers", lstGroupReaders, True, Nothing)
            If Not lstRemoved Is Nothing Then
                If lstRemoved.Count > 0 Then
                    RaiseGroupsReadersRemoved(lstRemoved)
                End If
            End If
        End If

        Return success

    End Function

#End Region

#Region "Update Timezones"

    ''' <summary>
    ''' Fetches all schedules in one request, adds each mapped timezone to the caller's ByRef list
    ''' and gathers its intervals from MapTimezoneIntervalData. Removals are computed before the
    ''' update event, and timezones are raised before their intervals. The caller's list is cleared
    ''' after its update event, so it is empty on return whenever any timezone was mapped.
    ''' </summary>
    Private Function UpdateTimeZones(ByRef lstTimeZones As List(Of BaseData)) As Boolean

        Dim success As Boolean = True
        Dim lstTimeZoneIntervals As New List(Of BaseData)

        Dim udTimeZones As JObject = GetBioStarAPIData("/schedules?limit=0&offset=0")

        If Not udTimeZones Is Nothing Then
            success = True
            Dim timeZoneStagingCollection = udTimeZones("ScheduleCollection")

            Dim tzRowLines = New List(Of JToken)(CType(timeZoneStagingCollection, JContainer).Children())

            For Each tzJson As JProperty In tzRowLines

                tzJson.CreateReader()
                Dim tzPropertyName As String = tzJson.Name
                Select Case tzPropertyName
                    Case "total"
                        Dim rowCount As String = tzJson.Value.ToString()

                    Case "rows"
                        ' ToArray on the rows value checks for a non-empty array before Values
                        ' walks its elements.
                        If tzJson.Value.ToArray.Length > 0 Then
                            For Each rowItem As JObject In tzJson.Values
                                If Not rowItem Is Nothing Then
                                    ' Intervals are mapped only for rows that produced a timezone
                                    ' and are given that TimezoneData, so a row rejected by
                                    ' MapTimezoneData contributes no intervals.
                                    Dim tzData As TimezoneData = MapTimezoneData(rowItem)

                                    If Not tzData Is Nothing Then
                                        lstTimeZones.Add(tzData)

                                        Dim lstTimeZoneInt As List(Of BaseData) = MapTimezoneIntervalData(rowItem, tzData)
                                        If Not lstTimeZoneInt Is Nothing Then
                                            If success Then
                                                lstTimeZoneIntervals.AddRange(lstTimeZoneInt)
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                End Select
            Next

            If success Then
                ' The deletion check runs while lstTimeZones still holds the fetched rows, which
                ' is why the Clear below has to stay after it.
                Dim lstRemovedTimeZones As List(Of BaseData) = GetDeletedRecords("timezones", lstTimeZones, True, Nothing)
                If lstRemovedTimeZones.Count > 0 Then
                    RaiseTimezonesRemoved(lstRemovedTimeZones)
                End If
            End If

            If lstTimeZones.Count > 0 Then
                RaiseTimezonesUpdated(lstTimeZones)
                lstTimeZones.Clear()
            End If

            If lstTimeZoneIntervals.Count > 0 Then
                ' All intervals from every schedule are raised in one batch, after the timezones
                ' they belong to.
                RaiseTimezoneIntervalsUpdated(lstTimeZoneIntervals)
            End If
        Else
            success = False
        End If

        Return success
    End Function

    ''' <summary>
    ''' Requests the same schedules endpoint but walks the properties of the root object and acts
    ''' only on one named records. If the response has no such property, nothing is checked or
    ''' raised and True is returned.
    ''' </summary>
    Private Function UpdateTimeZonesIntervals() As Boolean

        Dim success As Boolean = True
        Dim lstTimeZoneIntervals As New List(Of BaseData)
        Dim htTimezones As New Hashtable
        Dim conn2 As DbConnection = Nothing

        htTimezones = GetTableMappingsIntoHashTable("timezones", "external_id", False, conn2, Nothing)
        Dim udTimeZones As JObject = GetBioStarAPIData("/schedules?limit=0&offset=0")

        If Not udTimeZones Is Nothing Then
            success = True
            Dim timeZoneStagingCollection = udTimeZones

            Dim tzRowLines = New List(Of JToken)(timeZoneStagingCollection.Children())

            For Each tzJson As JProperty In tzRowLines

                tzJson.CreateReader()
                Dim tzPropertyName As String = tzJson.Name
                Select Case tzPropertyName
                    Case "total"
                        Dim rowCount As String = tzJson.Value.ToString()

                    Case "records"
                        For Each rowItem As JObject In tzJson.Values
                            If Not rowItem Is Nothing Then
                                success = True
                            Else
                                success = False
                            End If
                        Next

                        If success Then
                            Dim lstRemovedTimeZones As List(Of BaseData) = GetDeletedRecords("timezone_intervals", lstTimeZoneIntervals, True, Nothing)
                            If lstRemovedTimeZones.Count > 0 Then
                                RaiseTimezoneIntervalsRemoved(lstRemovedTimeZones)
                            End If
                        End If

                        If lstTimeZoneIntervals.Count > 0 Then
                            RaiseTimezoneIntervalsUpdated(lstTimeZoneIntervals)
                            lstTimeZoneIntervals.Clear()
                        End If

                End Select
            Next

        Else
            success = False
        End If

        Return success

    End Function

#End Region

End Class
