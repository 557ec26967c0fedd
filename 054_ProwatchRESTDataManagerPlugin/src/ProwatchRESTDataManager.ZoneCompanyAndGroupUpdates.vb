' Part of ProwatchRESTDataManager that reads ProWatch areas, logical devices, companies, badge
' types and clearance codes over the REST API and raises them as zone, door, company, badge type,
' group and group-reader records. Each Update function builds a full list from one API request and
' passes that list to GetDeletedRecords. Whatever GetDeletedRecords returns is raised as removed
' before the list itself is raised as updated. UpdateZones also pairs logical devices with local
' reader rows to set door zones and readers. UpdateGroups first loads reader and timezone lookups
' from the local database. Pushed ProWatch events are filtered by code and written to a message
' queue or the database, and GetStatus counts any answer from the version endpoint as the system
' being up.
Imports DataManagerBase
Imports RestSharp
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Data.Common
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports HoneywellAccess.ProWatch.PWCommon

Partial Public Class ProwatchRESTDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Handles an event pushed from ProWatch. Only events whose code, as a string, is in
    ''' m_lstEventTypes go further; the rest are logged at information level and dropped. Accepted
    ''' events go to the message queue when m_bEnableMSMQ is set, and otherwise go straight into the
    ''' database with list NONE. A failed insert is only logged, so the event is not retried here.
    ''' </summary>
    Private Sub OnProwatchEvent(p As HoneywellAccess.ProWatch.PWDataModel.DataContracts.PwEvent)
        Dim strErr As String = ""
        If Not m_lstEventTypes.Contains(p.EventCode.ToString) Then
            RaiseLoggedEvent("Prowatch Event Code Skipped: " & p.EventCode & vbCrLf & EventHelper.EventToString(p) & vbCrLf, LOG_TYPE.INFORMATION)
            Return
        End If
        RaiseLoggedEvent("Prowatch Event Received: " & vbCrLf & EventHelper.EventToString(p) & vbCrLf, LOG_TYPE.DEBUG)
        If m_bEnableMSMQ Then
            If Not InsertSoftwareEventObjectIntoMessageQueue(p, strErr, False) Then
                RaiseLoggedEvent("Failed TypeOf insert software event into queue- " & strErr, LOG_TYPE.ERROR)
            End If
        Else
            If Not InsertSoftwareEventObjectIntoDatabase(p, modDataManagerEnums.LISTS.NONE, False, strErr, "", False) Then
                RaiseLoggedEvent("Failed TypeOf insert software event into queue- " & strErr, LOG_TYPE.ERROR)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Broadcast messages are logged and nothing else is done with them.
    ''' </summary>
    Private Sub OnProwatchBroadcast(p As String)
        RaiseLoggedEvent("Prowatch Broadcast Received: " & vbCrLf & p, LOG_TYPE.INFORMATION)
    End Sub

    ''' <summary>
    ''' Reports the system as up when the version endpoint returns a JSON object. A Nothing result
    ''' or any exception gives False.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim blnResult As Boolean = False

        Dim blnSystemUP As Boolean = False
        Dim jresponse As JObject

        Dim client As RestClient = BuildRestClient()

        Try
            ' Any non-Nothing object counts as up, whatever its content.
            jresponse = GetAPIDataAsObject("version")
            If jresponse IsNot Nothing Then
                blnSystemUP = True
            End If
            If blnSystemUP Then
                blnResult = True
            Else
                blnResult = False
            End If
        Catch ex As Exception
            blnResult = False
        End Try

        Return blnResult

    End Function


    ''' <summary>
    ''' Builds zones from ProWatch areas and doors from their logical devices, then raises removals
    ''' and updates for both. lstXPEReaders supplies the local reader rows used to set entry and
    ''' exit readers; passing Nothing makes the function load them itself. Returns False if that
    ''' reader load fails, which happens before any API call, or if the areas request returns
    ''' Nothing.
    ''' </summary>
    Private Function UpdateZones(lstXPEReaders As List(Of BaseData)) As Boolean

        Dim returnValue As Boolean
        Dim strErr As String = ""
        Dim blnResult As Boolean = True

        Dim conn As DbConnection = Nothing
        Dim lstPWZones As New List(Of BaseData)
        Dim lstPWDoors As New List(Of BaseData)

        Dim areaExtIDMappingHashTable As New Hashtable
        Dim logDevsHashTable As Hashtable
        Dim dicLogDevs As Hashtable

        Dim ja As JArray

        Try
            ' Readers are loaded only when the caller passed none. An empty but non-Nothing list
            ' is used as it is, which leaves the door reader ids unset.
            If lstXPEReaders Is Nothing Then
                lstXPEReaders = New List(Of BaseData)
                RaiseLoggedEvent("Getting Local XPE Readers for Mapping Doors", LOG_TYPE.INFORMATION)
                ' Only reader rows with an external id and no deleted_at are wrapped as
                ' ReaderData.
                Dim lstReaderRows As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT * from readers where external_id IS NOT NULL and deleted_at IS NULL", conn, Nothing, strErr)
                ' A Nothing result with no error text is treated as no readers, not as a failure.
                ' With error text, the exception drops to the catch, which logs it and returns
                ' False.
                If lstReaderRows Is Nothing AndAlso Not String.IsNullOrEmpty(strErr) Then
                    Throw New Exception(strErr)
                End If
                If lstReaderRows IsNot Nothing AndAlso lstReaderRows.Count > 0 Then
                    For Each r As DataRow In lstReaderRows
                        lstXPEReaders.Add(New ReaderData(r))
                    Next
                End If
            End If

        Catch ex As Exception
            blnResult = False
            RaiseLoggedEvent("Failed to Get readers for zone mapping " & ex.Message, LOG_TYPE.ERROR)
            Return False
        End Try

        dicLogDevs = New Hashtable
        logDevsHashTable = New Hashtable

        ' First pass over all areas. Each area that passes the name filter becomes a ZoneData.
        ' Each of its logical devices is stored by LogDevID in logDevsHashTable, and dicLogDevs
        ' counts how many area entries refer to that device.
        ja = GetAPIDataAsArray("/areas/True", 0, 0)
        If ja IsNot Nothing Then
            If ja.Count > 0 Then

                For Each job As JObject In ja
                    If job IsNot Nothing Then
                        'get each zone
                        If String.IsNullOrEmpty(m_sAreaNameFilter) OrElse If(CStr(job.Item("Description")), "").Contains(m_sAreaNameFilter) Then

                            ' areaExtIDMappingHashTable starts empty for each call and is shared
                            ' by every MapZoneData call in this pass.
                            Dim pzone As ZoneData = MapZoneData(job, areaExtIDMappingHashTable)
                            If pzone IsNot Nothing Then
                                lstPWZones.Add(pzone)
                            End If

                            Dim ja2 As JArray = job.Item("LogDevs")
                            'Map Logical Devices 
                            If ja2 IsNot Nothing AndAlso ja2.Count > 0 Then
                                For Each job2 As JObject In ja2
                                    Dim logDevID As String = job2("LogDev").Item("LogDevID")
                                    ' When several areas list the same device, the JSON from the
                                    ' last area wins. The count is what later picks the
                                    ' shared-door handling. Example: device 12 listed under areas
                                    ' A and B gives dicLogDevs("12") = 2.
                                    logDevsHashTable(logDevID) = job2
                                    'count how many reference each logdev
                                    If dicLogDevs.ContainsKey(logDevID) Then
                                        dicLogDevs(logDevID) += 1
                                    Else
                                        dicLogDevs(logDevID) = 1
                                    End If
                                Next
                            End If

                        End If
                    End If
                Next 'For Each job As JObject In ja

                'find deleted zones
                Dim lstZonesUpdated As New Hashtable
                If blnResult Then
                    ' Zone removals are checked only when the areas list had entries, so an empty
                    ' areas answer removes no zones.
                    Dim lstZonesDeleted As List(Of BaseData) = GetDeletedRecords("zones", lstPWZones, True, Nothing)
                    If lstZonesDeleted.Count > 0 Then
                        RaiseZonesRemoved(lstZonesDeleted)
                    End If
                    If lstPWZones.Count > 0 Then
                        RaiseZonesUpdated(lstPWZones)
                    End If
                End If

                'Map Zones by ExtId
                For Each zone As ZoneData In lstPWZones
                    ' Keys are the external ids with the data manager prefix stripped, so they can
                    ' be matched against the raw AreaID below. These zone objects have already
                    ' been passed to RaiseZonesUpdated before their id is copied into the door
                    ' zone fields.
                    lstZonesUpdated(RemoveDMPrefix(zone.external_id)) = zone
                Next

                ' Second pass over the same areas. It builds doors and sets their zones and
                ' readers from each device's InOut value within this area.
                For Each job As JObject In ja
                    If job IsNot Nothing Then
                        'get doors associated Areas, via Logical Devices
                        If String.IsNullOrEmpty(m_sAreaNameFilter) OrElse If(CStr(job.Item("Description")), "").Contains(m_sAreaNameFilter) Then
                            Dim areaID As String = job("AreaID")
                            ' An area whose zone failed to map finds Nothing here and is skipped.
                            Dim zone As ZoneData = CType(lstZonesUpdated(areaID), ZoneData)
                            If zone IsNot Nothing Then

                                'who else references the logical device?
                                Dim ja2 As JArray = job.Item("LogDevs")
                                'Map Logical Devices 

                                If ja2 IsNot Nothing AndAlso ja2.Count > 0 Then


                                    ' Every logical device from every filtered area is mapped on
                                    ' each area's pass, not just this area's devices. The
                                    ' external_id check keeps one DoorData per device, so later
                                    ' passes add nothing new, though MapDoorData is still called
                                    ' for each device.
                                    For Each logdevID As String In dicLogDevs.Keys
                                        Dim logDevJOJB As JObject = logDevsHashTable(logdevID)
                                        If m_bDebugLogDevInfo Then
                                            RaiseLoggedEvent("AreaLogDev: " & PrintAreaLogDev(logDevJOJB), LOG_TYPE.INFORMATION)
                                        End If
                                        Dim pdoor As DoorData = MapDoorData(logDevJOJB)
                                        If pdoor IsNot Nothing Then
                                            Dim blnAdd As Boolean = True
                                            For Each pd As DoorData In lstPWDoors
                                                If pd.external_id = pdoor.external_id Then
                                                    blnAdd = False
                                                    Exit For
                                                End If
                                            Next
                                            If blnAdd Then
                                                lstPWDoors.Add(pdoor)
                                            End If
                                        End If
                                    Next

                                    ' Each device entry of this area is matched to its door
                                    ' through external_data, which holds the LogDevID.
                                    For Each principle As JObject In ja2

                                        If principle IsNot Nothing Then
                                            Dim door As DoorData = Nothing
                                            For Each d As DoorData In lstPWDoors
                                                If d.external_data = principle.Item("LogDev").Item("LogDevID") Then
                                                    door = d
                                                    Exit For
                                                End If
                                            Next

                                            If door Is Nothing Then
                                                RaiseLoggedEvent("Can't Find Door for Logical Device: " & vbCrLf & PrintAreaLogDev(principle), LOG_TYPE.INFORMATION)
                                            Else
                                                Dim logDevID As String = door.external_data
                                                ' A device listed by more than one area is treated
                                                ' as shared. Each area sets only its own side, and
                                                ' the same DoorData object carries values set by
                                                ' earlier areas into later ones.
                                                If CInt(dicLogDevs(logDevID)) > 1 Then
                                                    'this door is areference more than once
                                                    Dim buildref As Boolean = False
                                                    Dim outsideref As Boolean = False

                                                    ' A missing InOut becomes -1, which matches no
                                                    ' branch, so only the defaults below apply. With In,
                                                    ' this area becomes the inside zone (zone_2_id).
                                                    If NullToInteger(principle("InOut"), -1) = pwInOutReader.In Then
                                                        'map all logdevs as entry doors to our zone for card access
                                                        buildref = True
                                                        door.zone_2_id = zone.id
                                                        'set the ldvnum to the inside reader
                                                        For Each lpReader As ReaderData In lstXPEReaders
                                                            ' Readers of a device are matched by external_data_2
                                                            ' equal to the LogDevID and split by
                                                            ' external_data_3. Non-secondary readers give the
                                                            ' entry reader, and secondary readers give the exit
                                                            ' reader. With no Exit For, the last match wins.
                                                            If lpReader.external_data_2 = logDevID AndAlso Not m_lstSecondaryReaders.Contains(lpReader.external_data_3) Then
                                                                door.external_entry_reader_id = lpReader.id
                                                            End If
                                                        Next
                                                    ElseIf NullToInteger(principle("InOut"), -1) = pwInOutReader.Out Then
                                                        'map all logdevs as exit doors to outsidezone for card access
                                                        'set the ldvnum to the outside reader
                                                        For Each lpReader As ReaderData In lstXPEReaders
                                                            ' For an Out entry only the exit reader changes. The
                                                            ' zones are left to the other areas and to the
                                                            ' defaults.
                                                            If lpReader.external_data_2 = logDevID AndAlso m_lstSecondaryReaders.Contains(lpReader.external_data_3) Then
                                                                door.external_exit_reader_id = lpReader.id
                                                            End If
                                                        Next
                                                    ElseIf NullToInteger(principle("InOut"), -1) = pwInOutReader.Internal Then

                                                        'not supported with dual logdevs, treat as one door
                                                        buildref = True
                                                        ' Internal puts this zone on both sides and marks
                                                        ' both sides as set, so no default overwrites them.
                                                        outsideref = True

                                                        door.zone_2_id = zone.id
                                                        door.zone_1_id = zone.id
                                                    End If

                                                    ' Defaults fill only the sides still at zero or
                                                    ' below. Example: device 12 is In for area A (id 5)
                                                    ' and Out for area B, and both zone fields start at
                                                    ' zero or below. In either order the door ends with
                                                    ' zone_2_id = 5 and zone_1_id =
                                                    ' m_iDefaultOutsideZoneIDForOccupancy. That is
                                                    ' because B fills only sides that are still unset,
                                                    ' and A overwrites zone_2_id.
                                                    If Not outsideref Then
                                                        'set the outside zone of the building only
                                                        If door.zone_1_id <= 0 Then
                                                            door.zone_1_id = m_iDefaultOutsideZoneIDForOccupancy
                                                        End If
                                                    End If
                                                    If Not buildref Then
                                                        If door.zone_2_id <= 0 Then
                                                            door.zone_2_id = m_iDefaultOutsideZoneIDForOccupancy
                                                        End If
                                                    End If

                                                Else
                                                    ' A single-area device gets its zones directly, with
                                                    ' the default outside zone on the other side. In
                                                    ' means moving from outside into this zone, and Out
                                                    ' means the reverse. These reader loops have no Exit
                                                    ' For, so the last matching reader wins.
                                                    If NullToInteger(principle("InOut"), -1) = pwInOutReader.In Then
                                                        'map all logdevs as entry doors to our zone for card access
                                                        door.zone_2_id = zone.id
                                                        door.zone_1_id = m_iDefaultOutsideZoneIDForOccupancy
                                                        'set the ldvnum to the inside reader
                                                        For Each lpReader As ReaderData In lstXPEReaders
                                                            If lpReader.external_data_2 = logDevID Then
                                                                door.external_entry_reader_id = lpReader.id
                                                            End If
                                                        Next
                                                    ElseIf NullToInteger(principle("InOut"), -1) = pwInOutReader.Out Then
                                                        'map all logdevs as exit doors to outsidezone for card access
                                                        door.zone_1_id = zone.id
                                                        door.zone_2_id = m_iDefaultOutsideZoneIDForOccupancy
                                                        'set the ldvnum to the outside reader
                                                        For Each lpReader As ReaderData In lstXPEReaders
                                                            If lpReader.external_data_2 = logDevID Then
                                                                door.external_entry_reader_id = lpReader.id
                                                            End If
                                                        Next
                                                    ElseIf NullToInteger(principle("InOut"), -1) = pwInOutReader.Internal Then
                                                        'not supported with dual logdevs,  treat as one door
                                                        door.zone_1_id = zone.id
                                                        ' Internal gives the same zone on both sides. It
                                                        ' uses the first matching reader for both entry and
                                                        ' exit.
                                                        door.zone_2_id = zone.id
                                                        'set the ldvnum to the outside reader
                                                        For Each lpReader As ReaderData In lstXPEReaders
                                                            If lpReader.external_data_2 = logDevID Then
                                                                door.external_entry_reader_id = lpReader.id
                                                                door.external_exit_reader_id = lpReader.id
                                                                Exit For
                                                            End If
                                                        Next
                                                    End If

                                                    ' These defaults catch unknown or missing InOut
                                                    ' values, which set neither zone.
                                                    If door.zone_1_id <= 0 Then
                                                        door.zone_1_id = m_iDefaultOutsideZoneIDForOccupancy
                                                    End If
                                                    If door.zone_2_id <= 0 Then
                                                        door.zone_2_id = m_iDefaultOutsideZoneIDForOccupancy
                                                    End If
                                                End If

                                            End If


                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                Next 'For Each job As JObject In ja
            End If
        Else
            ' A Nothing areas response marks failure. The door removal check below is then
            ' skipped, and no zones or doors are raised.
            blnResult = False
        End If

        ' An empty but non-Nothing areas list still reaches this point with an empty door list.
        ' Door removals are therefore checked even though zone removals were not.
        If blnResult = True Then
            'add deleted doors as old
            Dim lstDoorsDeleted As List(Of BaseData) = GetDeletedRecords("doors", lstPWDoors, True, Nothing)
            If lstDoorsDeleted.Count > 0 Then
                RaiseDoorsRemoved(lstDoorsDeleted)
            End If
        End If

        Dim dooroverriddenfields As List(Of String)
        dooroverriddenfields = Nothing
        ' The list names exactly the fields this method derives from area devices. It is passed
        ' only when m_bUseProwatchDoors is off, and Nothing is passed otherwise.
        If Not m_bUseProwatchDoors Then
            dooroverriddenfields = New List(Of String) From {"zone_1_id", "zone_2_id", "external_entry_reader_id", "external_exit_reader_id"}
        End If
        'insert the doors 
        If lstPWDoors.Count > 0 Then
            RaiseDoorsUpdated(lstPWDoors, dooroverriddenfields)
        End If

        'done
        returnValue = blnResult

        Return returnValue

    End Function

    ''' <summary>
    ''' Reads all ProWatch companies, raises as removed whatever GetDeletedRecords returns for the
    ''' full list, then raises the updates. A Nothing response returns False and skips the removal
    ''' check. An empty array still runs the check with an empty list.
    ''' </summary>
    Private Function UpdateCompanies() As Boolean

        Dim returnValue As Boolean
        Dim blnResult As Boolean = True

        Dim lstCompanies As New List(Of BaseData)

        Dim ja As JArray

        ja = GetAPIDataAsArray("/Companies", 0, 0)

        If ja IsNot Nothing Then
            If ja.Count > 0 Then
                For Each job As JObject In ja
                    If job IsNot Nothing Then
                        Dim pCompany As CompanyData = MapCompanyData(job)
                        If pCompany IsNot Nothing Then
                            lstCompanies.Add(pCompany)
                        End If
                    End If
                Next 'For Each job As JObject In ja

            End If

        Else
            blnResult = False
        End If

        'find deleted 

        If blnResult Then
            Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("companies", lstCompanies, True, Nothing)
            If lstDeleted.Count > 0 Then
                RaiseCompaniesRemoved(lstDeleted)
            End If
        End If
        'done
        returnValue = blnResult

        ' After a Nothing response the list is empty, so nothing is raised.
        If lstCompanies.Count > 0 Then
            RaiseCompaniesUpdated(lstCompanies)
            'avoid Duplicate companies
            lstCompanies.Clear()
        End If

        Return returnValue

    End Function


    ''' <summary>
    ''' Follows the same pattern as UpdateCompanies for badge types, checking removals against
    ''' badge_types. A Nothing response returns False, and an empty array still runs the removal
    ''' check.
    ''' </summary>
    Private Function UpdateBadgeTypes() As Boolean

        Dim returnValue As Boolean
        Dim blnResult As Boolean = True

        Dim lstBadgeTypes As New List(Of BaseData)

        Dim ja As JArray

        ja = GetAPIDataAsArray("/BadgeTypes", 0, 0)

        If ja IsNot Nothing Then
            'get a dictionary of all badge type names that may be wanted (OEM Cards) or not (multiple ProWatch badge types for same OEM card)
            If ja.Count > 0 Then
                For Each job As JObject In ja
                    If job IsNot Nothing Then
                        Dim pType As BadgeTypeData = MapBadgeTypeData(job)
                        If pType IsNot Nothing Then
                            lstBadgeTypes.Add(pType)
                        End If
                    End If
                Next 'For Each job As JObject In ja

            End If

        Else
            blnResult = False
        End If

        'find deleted 
        If blnResult Then
            Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("badge_types", lstBadgeTypes, True, Nothing)
            If lstDeleted.Count > 0 Then
                RaiseBadgeTypesRemoved(lstDeleted)
            End If
        End If

        'done
        returnValue = blnResult

        If lstBadgeTypes.Count > 0 Then
            RaiseBadgeTypesUpdated(lstBadgeTypes)
            ' The list is cleared after raising, as in UpdateCompanies.
            lstBadgeTypes.Clear()

        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Loads clearance codes as groups and their logical devices as group-reader links. lstGroups
    ''' is appended to, not replaced, so the caller must pass a list. Any entries it already holds
    ''' are included in the removal check and in the raised updates. Returns True at once when
    ''' m_bNoGroupsData is set, leaving the list untouched.
    ''' </summary>
    Private Function UpdateGroups(ByRef lstGroups As List(Of BaseData)) As Boolean

        Dim returnValue As Boolean

        If m_bNoGroupsData Then
            Return True
        End If
        Dim blnResult As Boolean = True

        Dim hshReadersByID As New Hashtable
        Dim hshTimeZones As New Hashtable

        Dim lstGroupsReaders As New List(Of BaseData)

        Dim strErr As String = ""
        Dim conn As DbConnection = Nothing
        Try
            ' This connection serves only the reader and timezone lookups. It is closed in Finally
            ' before any API call.
            conn = g_dbConn.CreateDbConnection("")
            conn.Open()

            ' A failed query sets the failure flag but the method carries on. Groups are still
            ' fetched and raised as updated, while the removal checks are skipped.
            Dim drcReaders As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT * from readers where " & NonNullExternalIDForThisPrefix() & " and deleted_at IS NULL", conn, Nothing, strErr)
            If drcReaders Is Nothing AndAlso Not String.IsNullOrEmpty(strErr) Then
                blnResult = False
                RaiseLoggedEvent("Failed to Get Timezone/Reader hashtables " & strErr, LOG_TYPE.ERROR)
            End If
            If drcReaders IsNot Nothing Then
                Dim lstReaderRows As New List(Of DataRow)
                ' Whole rows are keyed by integer id, with a null id stored under -1, for
                ' MapGroupReaderData to look up. Timezones are then loaded by external_id on the
                ' same connection, even if this query failed.
                For Each r As DataRow In drcReaders
                    'add the whole row 
                    hshReadersByID(NullToInteger(r("id"), -1)) = r
                Next
            End If

            'load all timezones external ids for reference from pw  timezones to door modes
            hshTimeZones = GetTableMappingsIntoHashTable("timezones", "external_id", False, conn, Nothing)

        Catch ex As Exception
            blnResult = False
            RaiseLoggedEvent("Failed to Get Timezone/Reader hashtables " & ex.Message, LOG_TYPE.ERROR)
        Finally
            ' Close and Dispose run only when the connection is not already closed.
            If conn IsNot Nothing Then
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                    conn.Dispose()
                End If
                conn = Nothing
            End If
        End Try

        Dim ja As JArray = Nothing

        ' Builds an OData $filter from the comma-separated m_sClearanceCodeNameFilter: one
        ' contains() per name, joined by " or ", with single quotes doubled for the string
        ' literal. Example: "Lobby,O'Hare" gives
        ' "/clearcodes?$filter=contains(Description,'Lobby') or contains(Description,'O''Hare')".
        ' Names are not trimmed, so a space after a comma becomes part of the match text.
        Dim clrCodeFilter As String = ""
        If Not String.IsNullOrEmpty(m_sClearanceCodeNameFilter) Then
            Dim clrCodeFilters As String() = m_sClearanceCodeNameFilter.Split(","c)
            If clrCodeFilters IsNot Nothing AndAlso clrCodeFilters.Length > 0 Then
                For Each filtername As String In clrCodeFilters
                    If Not String.IsNullOrEmpty(clrCodeFilter) Then
                        clrCodeFilter &= " or "
                    End If
                    clrCodeFilter &= "contains(Description,'" & filtername.Replace("'", "''") & "')"
                Next
            End If
        End If
        Dim strCCRequestParams As String = "/clearcodes"
        If Not String.IsNullOrEmpty(clrCodeFilter) Then
            clrCodeFilter = "?$filter=" & clrCodeFilter
            strCCRequestParams &= clrCodeFilter
        End If

        ja = GetAPIDataAsArray(strCCRequestParams, 0, 0)

        If ja IsNot Nothing Then
            'get a dictionary of all clearcode/badge type combinations.
            If ja.Count > 0 Then
                ' Each clearance code that maps to a group adds one group. Each of its logical
                ' devices can yield several group-reader rows, which are added to lstGroupsReaders
                ' and attached to the group as dependencies.
                For Each job As JObject In ja
                    Dim pGroup As GroupData = MapGroupData(job)
                    If pGroup IsNot Nothing Then
                        lstGroups.Add(pGroup)

                        If job.ContainsKey("LogDevs") Then
                            Dim ja2 As JArray = job.Item("LogDevs")
                            If ja2 IsNot Nothing AndAlso ja2.Count > 0 Then
                                For Each job2 As JObject In ja2
                                    Dim lstGroupReaders As List(Of GroupReaderData) = MapGroupReaderData(job2, hshReadersByID, hshTimeZones)
                                    If lstGroupReaders IsNot Nothing Then
                                        For Each pGroupReader As GroupReaderData In lstGroupReaders
                                            lstGroupsReaders.Add(pGroupReader)
                                            ' The dependency ties each reader row to its group
                                            ' through group_id.
                                            pGroup.lstDependencies.Add(New BaseDataDependency("group_id", pGroupReader, ""))
                                        Next
                                    End If
                                Next
                            End If

                        End If

                    End If
                Next 'For Each job As JObject In ja
            End If

        Else
            blnResult = False
        End If

        ' Removal checks run only when both the local lookups and the clearance code request
        ' succeeded. Groups are checked before group-reader rows.
        If blnResult = True Then
            'Check for Deleted Groups
            Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("groups", lstGroups, True, Nothing)
            If lstDeleted.Count > 0 Then
                RaiseGroupsRemoved(lstDeleted)
            End If

            'Check for Deleted Groups_Readers
            Dim lstDeletedReaderGroups As List(Of BaseData) = GetDeletedRecords("groups_readers", lstGroupsReaders, True, Nothing)
            If lstDeletedReaderGroups.Count > 0 Then
                RaiseGroupsReadersRemoved(lstDeletedReaderGroups)
            End If

        End If

        ' Updates are raised even after a failure, for whatever was mapped.
        If lstGroups.Count > 0 Then
            RaiseGroupsUpdated(lstGroups)
        End If

        If lstGroupsReaders.Count > 0 Then
            RaiseGroupsReadersUpdated(lstGroupsReaders)
        End If

        returnValue = blnResult

        Return returnValue

    End Function

End Class
