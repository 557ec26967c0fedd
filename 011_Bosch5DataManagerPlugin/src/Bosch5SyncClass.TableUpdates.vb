' Pulls access-control records from ACE through ACEQuery selects, maps each returned row with a
' Map* helper, and raises Updated and Removed events for companies, zones, readers, doors, users
' and badges. UpdateSingleTable runs the Update* methods in dependency order for a requested list,
' checking m_bStopSyncThread between steps and handing on lookups built by
' GetTableMappingsIntoHashTable. On a partial sync each query is narrowed to ACE rows created or
' updated after the value that GetTableLastUpdated derives from the newest local timestamp. Only a
' full sync passes the downloaded list to GetDeletedRecords and raises removals. The user list
' that UpdateUsers fills is shared with UpdateBadges and UpdateGroupsUsers.
Imports DataManagerBase.modDataManagerEnums
Imports Ralvaria.Utilities
Imports W32_ACEInterface
Imports Ralvaria.Models
Imports System.Data.Common
Imports StringBuilder = System.Text.StringBuilder

Partial Public Class Bosch5SyncClass

    ''' <summary>
    ''' Each step runs only while every earlier step has returned True, but the stop flag is checked
    ''' after each step either way and ends the method with False. sErr is written only for an
    ''' unsupported list name.
    ''' </summary>
    Private Function UpdateSingleTable(engine As AccessEngine, listName As LISTS, bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean
        Dim bReturn = True
        Select Case listName
            Case LISTS.users
                ' A request for the users list refreshes only the companies here.
                If bReturn Then bReturn = UpdateCompanies(engine, bPartial)
                If m_bStopSyncThread Then Return False
            Case LISTS.READERS, LISTS.doors, LISTS.zones
                ' Zone mappings are read only after UpdateZones has run, and are then passed to
                ' UpdateDoors.
                If bReturn Then bReturn = UpdateZones(engine, bPartial)

                Dim htZones = GetTableMappingsIntoHashTable("zones")

                If m_bStopSyncThread Then Return False

                ' Readers are updated before doors because UpdateDoors reads the local readers
                ' table to group readers by zone.
                If bReturn Then bReturn = UpdateReaders(engine, bPartial)
                If m_bStopSyncThread Then Return False
                If bReturn Then bReturn = UpdateDoors(engine, bPartial, htZones)
                If m_bStopSyncThread Then Return False
            Case LISTS.timezones, LISTS.TIMEZONE_INTERVALS
                ' The same list instance goes to both calls, so the interval update sees whatever
                ' UpdateTimeZones put into it.
                Dim lTimeZones As New List(Of BaseData)
                If bReturn Then bReturn = UpdateTimeZones(engine, bPartial, lTimeZones)
                If m_bStopSyncThread Then Return False
                If bReturn Then bReturn = UpdateTimeZoneIntervals(engine, bPartial, lTimeZones)
                If m_bStopSyncThread Then Return False
            Case LISTS.groups, LISTS.GROUPS_READERS
                ' Timezone mappings are read before UpdateGroups so they can be passed into it.
                Dim htTimeZones = GetTableMappingsIntoHashTable("timezones")
                Dim lGroups As New List(Of BaseData)

                If bReturn Then bReturn = UpdateGroups(engine, bPartial, lGroups, htTimeZones)
                Dim htGroups = GetTableMappingsIntoHashTable("groups")

                If m_bStopSyncThread Then Return False
                If bReturn Then bReturn = UpdateGroupsReaders(engine, bPartial, lGroups)
                If m_bStopSyncThread Then Return False
            Case LISTS.BADGES, LISTS.GROUPS_USERS
                ' UpdateUsers adds every mapped person to lPersons, and that list then drives the
                ' badge and group-user updates.
                Dim htCompanies = GetTableMappingsIntoHashTable("companies")
                Dim lPersons As New List(Of BaseData)
                If bReturn Then bReturn = UpdateUsers(engine, bPartial, lPersons, htCompanies)

                Dim htUsers As Hashtable = Nothing

                ' The user lookup is loaded here only on a full sync that returned people.
                ' Otherwise it stays Nothing, and UpdateBadges, which takes it ByRef, loads it
                ' when it has cards, so UpdateGroupsUsers receives that table.
                If bReturn AndAlso lPersons.Count > 0 AndAlso bPartial = False Then
                    htUsers = GetTableMappingsIntoHashTable("users")
                End If

                If m_bStopSyncThread Then Return False
                If bReturn Then bReturn = UpdateBadges(engine, bPartial, lPersons, htUsers)
                If m_bStopSyncThread Then Return False
                ' Group mappings are read after the badge update and before the group-user update.
                Dim htGroups = GetTableMappingsIntoHashTable("groups")
                If bReturn Then
                    bReturn = UpdateGroupsUsers(engine, bPartial, lPersons, htGroups, htUsers)
                End If
                If m_bStopSyncThread Then Return False

            Case LISTS.PICTURES
                ' When m_bDownloadPictures is False, no picture update runs and bReturn stays
                ' True.
                If bReturn And m_bDownloadPictures Then bReturn = UpdatePictures(engine, bPartial)
                If m_bStopSyncThread Then Return False
            ' Every list not named above fails with an explanatory sErr.
            Case Else
                bReturn = False
                sErr = "Single Table Update not supported for " & listName.ToString
        End Select

        Return bReturn

    End Function

    ''' <summary>
    ''' Makes sure a UDF with external_id "department" exists. When htUDFs lacks that key and the
    ''' local udfs query returns no rows, a new UDFData is raised. The lookup is then rebuilt.
    ''' </summary>
    Private Function UpdateUDFs() As Object
        Dim iReturn As Integer = 0
        Dim sErr As String = ""

        RaiseloggedEvent("Updating UDFs", Logging.LOG_TYPE.DEBUG)


        Dim lUDFs = New List(Of BaseData)

        Dim sSQL As String = "SELECT * FROM udfs WHERE external_id = 'department'"
        Dim dtUDFs As DataTable

        If Not htUDFs.ContainsKey("department") Then

            dtUDFs = g_dbconn.GetDataTableBySQL(sSQL, sErr:=sErr)
            ' If the query fails and returns Nothing, no UDF is raised.
            If dtUDFs IsNot Nothing AndAlso dtUDFs.Rows.Count <= 0 Then

                Dim udf = New UDFData
                udf.external_id = "department"
                udf.name = "department"

                lUDFs.Add(udf)
            End If

        End If

        ' The id is read back after the update event, so the rebuilt lookup holds only the
        ' department entry.
        If lUDFs.Count > 0 Then RaiseUDFsUpdated(lUDFs)

        'Get all the UDFs into a lookup hash table
        htUDFs.Clear()

        Dim iUDFID As Integer = g_dbconn.GetIDFromField("department", "udfs", "external_id", 1)
        htUDFs("department") = iUDFID

        Return iReturn <> 0
    End Function

    ''' <summary>
    ''' Downloads live AC-type devices as readers. The LEFT JOIN returns one row for each device
    ''' group a device belongs to, and a device with no group returns one row with a null
    ''' devgroupid.
    ''' </summary>
    Private Function UpdateReaders(ByRef engine As AccessEngine, bPartial As Boolean) As Boolean
        Dim bReturn As Boolean = False
        RaiseloggedEvent("Begin Update Readers", Logging.LOG_TYPE.DEBUG)

        Dim lReaders = New List(Of BaseData)
        Try
            Using hQuery As New ACEQuery(engine)
                ' The trailing space lets the partial-sync condition be appended with AND.
                Dim sCriteria As String = "d.systemtype='AC' AND d.DATEDELETED IS NULL "

                If bPartial Then
                    ' Readers keep their last ACE update time in external_data, and that is the
                    ' column scanned for the newest value.
                    Dim sLastUpdated As String = GetTableLastUpdated("readers", "external_data")
                    sCriteria &= " AND (d.DATEUPDATED > '" & sLastUpdated & "' OR d.DATECREATED > '" & sLastUpdated & "')"
                End If

                Dim tStart As Date = Date.Now
                'Request device information from ACE to get ALL device info - just get everything possible
                Dim result As API_RETURN_CODES_CS = hQuery.Select(" LEFT(d.parameters, 254) AS parameters,d.description,d.displaytext,d.id,d.orderno,d.systemtype,d.dateupdated,d.datecreated,dig.devgroupid", "devices d LEFT JOIN devicesingroup dig ON d.id=dig.devid", sCriteria)
                If result = API_RETURN_CODES_CS.API_S_SUCCESS Then

                    RaiseloggedEvent("Reader Query Success", Logging.LOG_TYPE.DEBUG)

                    Dim iCount As Integer = 0
                    ' Progress is logged every 100 rows, so 250 rows log at 100 and 200 only.
                    Do While hQuery.FetchNextRow
                        iCount += 1

                        Dim reader = MapReader(hQuery)

                        ' Rows that MapReader returns as Nothing are skipped.
                        If reader IsNot Nothing Then lReaders.Add(reader)

                        If iCount Mod 100 = 0 Then RaiseloggedEvent("Downloaded " & CStr(iCount) & " readers", Logging.LOG_TYPE.VERBOSE)
                    Loop

                    ' Runs only on a full sync, when lReaders holds every live reader that the
                    ' query returned.
                    If Not bPartial Then
                        Dim lDeleted = GetDeletedRecords("readers", lReaders)
                        If lDeleted.Count > 0 Then
                            RaiseReadersRemoved(lDeleted)
                        End If
                    End If

                    ' Removals are raised before updates, and no update event is raised for an
                    ' empty list.
                    If lReaders.Count > 0 Then RaiseReadersUpdated(lReaders)

                    bReturn = True
                Else
                    bReturn = False
                    RaiseloggedEvent("Failed to query readers. Error message: " & result.ToString, Logging.LOG_TYPE.CRITICAL)
                End If
            End Using
        Catch ex As Exception
            RaiseloggedEvent("Failed to update readers: " & ex.Message, Logging.LOG_TYPE.CRITICAL)
            bReturn = False
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Downloads the ACE companies table. A full sync sends empty criteria and fetches every
    ''' company.
    ''' </summary>
    Private Function UpdateCompanies(ByRef engine As AccessEngine, bPartial As Boolean) As Boolean
        Dim bReturn As Boolean = False
        RaiseloggedEvent("Begin Update Companies", Logging.LOG_TYPE.DEBUG)

        Dim lCompanies = New List(Of BaseData)
        Try
            Using hQuery As New ACEQuery(engine)
                Dim sCriteria As String = ""

                If bPartial Then
                    Dim sLastUpdated As String = GetTableLastUpdated("companies", "external_data")
                    ' This is the only condition, so the unparenthesised OR needs no grouping.
                    sCriteria &= " DATEUPDATED > '" & sLastUpdated & "' OR DATECREATED > '" & sLastUpdated & "'"
                End If

                Dim tStart As Date = Date.Now
                Dim result As API_RETURN_CODES_CS = hQuery.Select("companyid,name,dateupdated,datecreated", "companies", sCriteria)
                If result = API_RETURN_CODES_CS.API_S_SUCCESS Then

                    RaiseloggedEvent("companies Query Success", Logging.LOG_TYPE.DEBUG)

                    Dim iCount As Integer = 0
                    Do While hQuery.FetchNextRow
                        iCount += 1

                        Dim company = MapCompany(hQuery)

                        If company IsNot Nothing Then lCompanies.Add(company)

                        If iCount Mod 100 = 0 Then RaiseloggedEvent("Downloaded " & CStr(iCount) & " companies", Logging.LOG_TYPE.VERBOSE)
                    Loop

                    If Not bPartial Then
                        Dim lDeleted = GetDeletedRecords("companies", lCompanies)
                        If lDeleted.Count > 0 Then
                            RaiseCompaniesRemoved(lDeleted)
                        End If
                    End If

                    If lCompanies.Count > 0 Then RaiseCompaniesUpdated(lCompanies)

                    bReturn = True
                Else
                    bReturn = False
                    RaiseloggedEvent("Failed to query companies. Error message: " & result.ToString, Logging.LOG_TYPE.CRITICAL)
                End If
            End Using
        Catch ex As Exception
            RaiseloggedEvent("Failed to update companies: " & ex.Message, Logging.LOG_TYPE.CRITICAL)
            bReturn = False
        End Try
        Return bReturn
    End Function


    ''' <summary>
    ''' Zones come from the ACE areas table and include parentarea, so MapZone can see each zone's
    ''' parent.
    ''' </summary>
    Private Function UpdateZones(ByRef engine As AccessEngine, bPartial As Boolean) As Boolean
        Dim bReturn As Boolean = False
        RaiseloggedEvent("Begin Update Zones", Logging.LOG_TYPE.DEBUG)

        Dim lZones = New List(Of BaseData)
        Try
            Using hQuery As New ACEQuery(engine)
                Dim sCriteria As String = ""

                If bPartial Then
                    Dim sLastUpdated As String = GetTableLastUpdated("zones", "external_data")
                    sCriteria &= " DATEUPDATED > '" & sLastUpdated & "' OR DATECREATED > '" & sLastUpdated & "'"
                End If

                Dim tStart As Date = Date.Now
                Dim result As API_RETURN_CODES_CS = hQuery.Select("areaid,name,description,parentarea,dateupdated,datecreated", "areas", sCriteria)
                If result = API_RETURN_CODES_CS.API_S_SUCCESS Then

                    RaiseloggedEvent("Zone Query Success", Logging.LOG_TYPE.DEBUG)

                    Dim iCount As Integer = 0
                    Do While hQuery.FetchNextRow
                        iCount += 1

                        Dim zone = MapZone(hQuery)

                        If zone IsNot Nothing Then lZones.Add(zone)

                        If iCount Mod 100 = 0 Then RaiseloggedEvent("Downloaded " & CStr(iCount) & " zones", Logging.LOG_TYPE.VERBOSE)
                    Loop

                    If Not bPartial Then
                        Dim lDeleted = GetDeletedRecords("zones", lZones)
                        If lDeleted.Count > 0 Then
                            RaiseZonesRemoved(lDeleted)
                        End If
                    End If

                    If lZones.Count > 0 Then RaiseZonesUpdated(lZones)

                    bReturn = True
                Else
                    bReturn = False
                    RaiseloggedEvent("Failed to query zones. Error message: " & result.ToString, Logging.LOG_TYPE.CRITICAL)
                End If
            End Using
        Catch ex As Exception
            RaiseloggedEvent("Failed to update zones: " & ex.Message, Logging.LOG_TYPE.CRITICAL)
            bReturn = False
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Downloads device groups as doors. Before mapping, it builds a lookup of local readers keyed
    ''' by zone, which MapDoors combines with the zone mappings.
    ''' </summary>
    Private Function UpdateDoors(ByRef engine As AccessEngine, bPartial As Boolean, htZones As Hashtable) As Boolean
        Dim bReturn As Boolean = False
        Dim sErr As String = ""
        RaiseloggedEvent("Begin Update Doors", Logging.LOG_TYPE.DEBUG)

        Dim lTempDoors = New List(Of BaseData)
        Try
            Using hQuery As New ACEQuery(engine)
                Dim sCriteria As String = ""

                If bPartial Then
                    Dim sLastUpdated As String = GetTableLastUpdated("doors", "external_data")
                    sCriteria &= " DATEUPDATED > '" & sLastUpdated & "' OR DATECREATED > '" & sLastUpdated & "'"
                End If

                Dim tStart As Date = Date.Now
                'Request device information from ACE to get ALL device info - just get everything possible
                Dim result As API_RETURN_CODES_CS = hQuery.Select("devgroupid,devgroup,type,description,displaytext,parameters,dateupdated,datecreated,direction,orderno", "devicegroups", sCriteria)
                If result = API_RETURN_CODES_CS.API_S_SUCCESS Then

                    RaiseloggedEvent("Door Query Success", Logging.LOG_TYPE.DEBUG)

                    'Fetch readers related to Zones
                    Dim htZoneReaders As New Hashtable
                    ' Only readers that have an external_id and are not soft-deleted are grouped.
                    Dim sReaderSQL = "SELECT id, external_id, external_data_2 FROM readers WHERE external_id IS NOT NULL AND deleted_at IS NULL"
                    Dim dtReaders As DataTable = g_dbconn.GetDataTableBySQL(sReaderSQL, sErr:=sErr)
                    If dtReaders IsNot Nothing Then
                        For Each drReader As DataRow In dtReaders.Rows
                            Dim oReader As New ReaderData
                            oReader.id = CInt(drReader("id"))
                            oReader.external_id = NullToString(drReader("external_id"), "")
                            oReader.external_data_2 = NullToString(drReader("external_data_2"), "")


                            'Parse Reader info  
                            If oReader.external_data_2.Contains("|") Then
                                Dim aTempData = oReader.external_data_2.Split("|")
                                Dim ZoneID = aTempData(0)
                                oReader.external_data = aTempData(1)

                                ' Keys are the string zone ids from external_data_2, so the lookup
                                ' must be read with string keys.
                                If htZoneReaders.ContainsKey(ZoneID) Then
                                    Dim lZoneReaders = CType(htZoneReaders(ZoneID), List(Of ReaderData))
                                    lZoneReaders.Add(oReader)
                                    htZoneReaders(ZoneID) = lZoneReaders
                                Else
                                    Dim lZoneReaders As New List(Of ReaderData)
                                    lZoneReaders.Add(oReader)
                                    htZoneReaders(ZoneID) = lZoneReaders
                                End If
                            End If

                        Next
                    End If

                    Dim iCount As Integer = 0
                    Do While hQuery.FetchNextRow
                        iCount += 1

                        ' MapDoors returns a list, so one device-group row can yield several
                        ' doors.
                        Dim doors = MapDoors(hQuery, htZones, htZoneReaders)

                        If doors IsNot Nothing Then lTempDoors.AddRange(doors)

                        If iCount Mod 100 = 0 Then RaiseloggedEvent("Downloaded " & CStr(iCount) & " doors", Logging.LOG_TYPE.VERBOSE)
                    Loop

                    ' Only on a full sync does lTempDoors hold every door from ACE.
                    If Not bPartial Then
                        Dim lDeleted = GetDeletedRecords("doors", lTempDoors)
                        If lDeleted.Count > 0 Then
                            RaiseDoorsRemoved(lDeleted)
                        End If
                    End If

                    If lTempDoors.Count > 0 Then RaiseDoorsUpdated(lTempDoors)

                    bReturn = True
                Else
                    bReturn = False
                    RaiseloggedEvent("Failed to query doors. Error message: " & result.ToString, Logging.LOG_TYPE.CRITICAL)
                End If
            End Using
        Catch ex As Exception
            RaiseloggedEvent("Failed to update doors: " & ex.Message, Logging.LOG_TYPE.CRITICAL)
            bReturn = False
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds the timestamp that partial syncs compare with DATEUPDATED and DATECREATED. It takes
    ''' the greatest sField, cast to datetime, over live local rows that have an external_id, adds
    ''' one second, and formats the result as UTC.
    ''' </summary>
    Private Function GetTableLastUpdated(sTable As String, sField As String) As String
        Dim dMinDate As Date = New Date(1970, 1, 1)

        ' sTable and sField are joined straight into the SQL, so callers pass fixed table and
        ' column names.
        Dim sSQL As String = String.Format("SELECT MAX(Cast(" & sField & " as datetime)) as this_value from " & sTable & " where external_id IS NOT NULL AND  deleted_at is NULL AND (" & sField & " IS NOT NULL)")
        Dim drRows As DataRowCollection
        Dim sErr As String = ""
        drRows = g_dbconn.GetDataRowsBySQL(sSQL, sErr:=sErr)

        ' Without exactly one returned row, the fallback minimum date stays in use.
        If drRows IsNot Nothing AndAlso drRows.Count = 1 Then
            dMinDate = NullToDate(drRows(0)(0))
        End If

        ' With Unspecified kind, ToUniversalTime treats the value as local time. On a UTC+2
        ' machine a stored 10:00:00 becomes 10:00:01 and is sent as 08:00:01.
        dMinDate = New Date(dMinDate.Ticks, DateTimeKind.Unspecified).AddSeconds(1)

        Return Format(dMinDate.ToUniversalTime, m_sLastTimestampFormat)
    End Function

    ''' <summary>
    ''' Downloads persons with their visitor and AC-person rows into lPersons, and fills in host ids
    ''' for visitors from the local user mappings.
    ''' </summary>
    Private Function UpdateUsers(ByRef engine As AccessEngine, bPartial As Boolean, ByRef lPersons As List(Of BaseData), htCompaniesLookup As Hashtable) As Boolean
        Dim bReturn As Boolean = False
        RaiseloggedEvent("Begin Update Users", Logging.LOG_TYPE.DEBUG)
        Try
            Using hQuery As New ACEQuery(engine)
                ' Persons without a visitor row get a null AUTHUNTIL from the LEFT JOIN and are
                ' kept. Visitors whose authorisation has passed are excluded.
                Dim sCriteria As String = "p.DATEDELETED IS NULL AND (V.AUTHUNTIL >= GETDATE() OR V.AUTHUNTIL IS NULL) "

                If bPartial Then
                    ' Users keep their ACE timestamp in external_data_2 rather than external_data.
                    Dim sLastUpdated As String = GetTableLastUpdated("users", "external_data_2")
                    sCriteria &= " AND (p.DATEUPDATED > '" & sLastUpdated & "' OR p.DATECREATED > '" & sLastUpdated & "')"
                End If

                Dim tStart As Date = Date.Now
                Dim result As API_RETURN_CODES_CS = hQuery.Select("p.firstname,p.lastname,p.persid,p.persno,p.companyid,p.department,p.dateupdated,p.datecreated,v.visid,v.VISITEDPID,v.ATTENDANTID, ap.TMID, v.ATTENDANTID,v.AUTHFROM,v.AUTHUNTIL", "persons p LEFT JOIN visitors v ON v.persid = p.persid LEFT JOIN ACPERSONS ap ON ap.PERSID=p.PERSID", sCriteria)
                If result = API_RETURN_CODES_CS.API_S_SUCCESS Then

                    RaiseloggedEvent("Person Query Success", Logging.LOG_TYPE.DEBUG)

                    Dim iCount As Integer = 0
                    Do While hQuery.FetchNextRow
                        iCount += 1

                        ' Companies are resolved through htCompaniesLookup while each row is
                        ' mapped.
                        Dim user = MapUser(hQuery, htCompaniesLookup)

                        If user IsNot Nothing Then lPersons.Add(user)

                        If iCount Mod 100 = 0 Then RaiseloggedEvent("Downloaded " & CStr(iCount) & " users", Logging.LOG_TYPE.VERBOSE)
                    Loop

                    If Not bPartial Then
                        Dim lDeleted = GetDeletedRecords("users", lPersons)
                        If lDeleted.Count > 0 Then
                            RaiseUsersRemoved(lDeleted)
                        End If
                    End If

                    ' The user lookup is loaded after any removals have been raised.
                    Dim htUsers As Hashtable = Nothing
                    If htUsers Is Nothing Then
                        htUsers = GetTableMappingsIntoHashTable("users")
                    End If

                    ' Every entry is cast to UserData, so lPersons must hold only UserData items.
                    If lPersons.Count > 0 Then
                        Dim bHasVisitor As Boolean = False

                        ' This first pass only finds out whether any visitor exists, so the second
                        ' pass is skipped when there is none.
                        For Each lPerson In lPersons
                            Dim oPerson = CType(lPerson, UserData)
                            If oPerson.is_visitor = True Then
                                bHasVisitor = True
                                Exit For
                            End If
                        Next

                        If bHasVisitor Then
                            For Each lPerson In lPersons
                                Dim oPerson = CType(lPerson, UserData)
                                If oPerson.is_visitor = True Then
                                    ' The host is looked up by m_sIDPrefix joined with the
                                    ' visitor's external_data. A missing key gives Nothing, which
                                    ' CInt turns into 0.
                                    oPerson.host_id = CInt(htUsers(m_sIDPrefix & oPerson.external_data))
                                End If
                            Next
                        End If

                        RaiseUsersUpdated(lPersons)
                    End If

                    bReturn = True
                Else
                    bReturn = False
                    RaiseloggedEvent("Failed to query users. Error message: " & result.ToString, Logging.LOG_TYPE.CRITICAL)
                End If
            End Using
        Catch ex As Exception
            RaiseloggedEvent("Failed to update users: " & ex.Message, Logging.LOG_TYPE.CRITICAL)
            bReturn = False
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Downloads cards with lockout and blacklist details. On a partial sync with users it queries
    ''' in batches of person ids, maps the owner of each card to a local user id, and raises
    ''' removals and updates.
    ''' </summary>
    Private Function UpdateBadges(ByRef engine As AccessEngine, bPartial As Boolean, lUsers As List(Of BaseData), ByRef htUserLookup As Hashtable) As Boolean
        Dim bReturn As Boolean = False
        RaiseloggedEvent("Begin Update Badges", Logging.LOG_TYPE.DEBUG)
        Dim lCards = New List(Of BaseData)
        ' bPartial is changed inside the loop, so the original mode is kept here for the deletion
        ' check.
        Dim bIsPartial = bPartial
        Dim dbConnection As DbConnection = Nothing
        Dim sLastUpdated As String = ""
        Dim deletedCards As New List(Of BaseData)
        Try

            Dim p As Integer = 0
            Dim COUNT_BATCH = 50

            Dim tQueries = New List(Of BaseData)

            ' On a full sync the body runs only when lUsers is not empty, and setting p to
            ' lUsers.Count makes that a single pass. On a partial sync the loop ends when a batch
            ' builds no ids or when bPartial is cleared.
            Do While p <= lUsers.Count - 1 OrElse bPartial

                Dim sExtraWhere As String = ""

                If bPartial AndAlso lUsers.Count > 0 Then
                    Dim sStr = ""
                    ' The bounds are inclusive, so each batch takes up to 51 users. For 120 users
                    ' that gives 51, 51 and 18 ids, and a fourth pass finds no ids and leaves the
                    ' loop.
                    For j = 0 To COUNT_BATCH
                        If p >= lUsers.Count Then
                            'last item already - exit batching loop
                            Exit For
                        End If
                        Dim user = CType(lUsers(p), UserData)

                        sStr &= "'" & user.external_id & "',"
                        p += 1
                    Next

                    sStr = sStr.Trim(","c)

                    If String.IsNullOrEmpty(sStr) Then
                        Exit Do
                    End If

                    ' This widens the time filter so that cards belonging to this batch's users
                    ' are also returned.
                    sExtraWhere = " OR c.persid IN (" & sStr & ")"

                Else
                    p = lUsers.Count
                End If

                Using hQuery As New ACEQuery(engine)
                    Dim tStart As Date = Date.Now
                    Dim sCriteria As String = "(c.DATEDELETED IS NULL {0})"
                    If bPartial Then
                        ' The last-updated value is read again for every batch.
                        sLastUpdated = GetTableLastUpdated("badges", "external_data")
                        sCriteria &= " AND (c.DATEUPDATED > '" & sLastUpdated & "' OR c.DATECREATED > '" & sLastUpdated & "'"

                        If String.IsNullOrEmpty(sExtraWhere) Then
                            sCriteria &= ")"
                        Else
                            sCriteria &= sExtraWhere & ")"
                        End If

                        ' A partial sync with no users makes exactly one pass, because this clears
                        ' the loop condition.
                        If lUsers.Count = 0 Then bPartial = False
                        ' The placeholder lets a partial sync also fetch cards deleted after the
                        ' last update. A full sync fetches only undeleted cards.
                        sCriteria = String.Format(sCriteria, "OR c.DATEDELETED > '" & sLastUpdated & "'")
                    Else
                        sCriteria = String.Format(sCriteria, "")
                    End If

                    Dim currentDate As String = Format(Now, "yyyyMMdd")
                    ' The yyyyMMdd form is compared as text with LOCKEDFROM and LOCKEDUNTIL, so it
                    ' selects lockouts covering today.
                    Dim physicalExpiryColumn = String.Format("(LOCKEDFROM <= '{0}' AND LOCKEDUNTIL >= '{1}')", currentDate, currentDate)
                    ' LOCKEDOUT holds the cause of the most recently created lockout active today,
                    ' and remarks holds a blacklist remark for the card. Both come back next to
                    ' the card columns.
                    Dim physicalExpiryConditional = "(SELECT TOP 1 l.CAUSEOFLOCK FROM [acedb].[bsuser].LOCKOUTS l WHERE " + physicalExpiryColumn + " AND l.persid = C.persid order by l.DATECREATED DESC) as LOCKEDOUT, 
                                            (SELECT TOP 1 b.remarks FROM [acedb].[bsuser].blacklist b WHERE b.cardid=c.cardid) as remarks "

                    Dim projections As String = "c.*, " & physicalExpiryConditional

                    Dim sQueryTable = "[acedb].[bsuser].[CARDS] c"

                    RaiseloggedEvent("Querying Cards: SELECT " & projections & " FROM " & sQueryTable & " WHERE " & sCriteria, Logging.LOG_TYPE.VERBOSE)

                    Dim result As API_RETURN_CODES_CS = hQuery.Select(projections, sQueryTable, sCriteria)


                    If result <> API_RETURN_CODES_CS.API_S_SUCCESS Then
                        bReturn = False
                        RaiseloggedEvent("Failed to query cards. Error message: " & result.ToString, Logging.LOG_TYPE.CRITICAL)
                    Else
                        bReturn = True
                        RaiseloggedEvent("Badge Query Success", Logging.LOG_TYPE.DEBUG)
                    End If

                    If bReturn Then
                        Dim iCount As Integer = 0
                        Do While hQuery.FetchNextRow
                            iCount += 1

                            Dim badge = MapBadge(hQuery)
                            ' Cards with deleted_at set are collected apart and are not added to
                            ' lCards.
                            If Not String.IsNullOrEmpty(badge.deleted_at) Then
                                deletedCards.Add(badge)
                            ElseIf badge IsNot Nothing Then
                                lCards.Add(badge)
                            End If

                            If iCount Mod 100 = 0 Then RaiseloggedEvent("Downloaded " & CStr(iCount) & " Badges", Logging.LOG_TYPE.VERBOSE)
                        Loop
                    End If

                End Using


                ' A failed batch logs the engine's last error text, and the loop goes on to the
                ' next batch.
                If Not bReturn Then
                    Dim sErr As String = engine.GetErrorString(engine.GetLastErrorCode)

                    RaiseloggedEvent(sErr, Logging.LOG_TYPE.CRITICAL)
                End If
            Loop

            If bReturn Then

                If lCards.Count > 0 Then

                    ' The lookup is loaded only when cards exist and no table was passed in.
                    ' Because it is ByRef, the caller gets it back.
                    If htUserLookup Is Nothing Then htUserLookup = GetTableMappingsIntoHashTable("users")

                    For Each oBadge As BadgeData In lCards
                        ' A card's owner is matched by m_sIDPrefix joined with external_data_2. A
                        ' card with no match gets user_id -1.
                        If htUserLookup.ContainsKey(m_sIDPrefix & oBadge.external_data_2) Then
                            oBadge.user_id = CInt(htUserLookup(m_sIDPrefix & oBadge.external_data_2))
                        Else
                            oBadge.user_id = -1
                        End If
                    Next
                End If

                ' bIsPartial is used here because bPartial may have been cleared during batching.
                If Not bIsPartial Then
                    Dim lDeleted = GetDeletedRecords("badges", lCards)
                    If lDeleted.Count > 0 Then
                        RaiseBadgesRemoved(lDeleted)
                    End If
                End If

                If lCards.Count > 0 Then RaiseBadgesUpdated(lCards)

            End If
        Catch ex As Exception
            RaiseloggedEvent("Failed to update badges: " & ex.Message, Logging.LOG_TYPE.CRITICAL)
            bReturn = False
        Finally
            ' If a connection is set, it is closed when still open and then disposed, whether or
            ' not an exception occurred.
            If dbConnection IsNot Nothing Then
                If dbConnection.State <> ConnectionState.Closed Then dbConnection.Close()
                dbConnection.Dispose()
                dbConnection = Nothing
            End If
        End Try
        Return bReturn
    End Function

End Class
