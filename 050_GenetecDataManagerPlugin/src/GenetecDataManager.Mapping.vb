' Converts Genetec SDK entities into the local base-data models: access rules become groups and
' group-user links, schedules become timezones and intervals, areas become zones, access points
' become readers, and doors become door records. Each local record's external_id is
' GetExternalIDPrefix plus the Genetec Guid, and composite ids join several Guids or times with
' underscores. Group-user and door mapping look up local ids through g_dbConn inside the caller's
' connection and transaction, so those links resolve only to rows that already exist there;
' otherwise -1 is kept or the link is skipped. Entities the signed-in Genetec user cannot read are
' logged as warnings and skipped rather than failing the whole mapping.
Imports Ralvaria.Utilities
Imports System.Data.Common
Imports DataManagerBase
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Api
Imports Ralvaria.Models
Imports Genetec.Sdk
Imports Genetec.Sdk.CustomEvents
Imports Genetec.Sdk.Entities
Imports Genetec.Sdk.Queries
Imports RestSharp

Imports Genetec.Sdk.Entities.Coverages
Imports Genetec.Sdk.Queries.Attributes
Imports Genetec.Sdk.ReportTasks
Imports System.Data.SqlClient
Imports Genetec.Sdk.Pagination

Imports System.Collections.Concurrent
Imports System.Xml.Serialization
Imports System.ComponentModel

Imports Genetec.Sdk.Reports


Partial Public Class GenetecDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Genetec SDK engine that every mapper here uses to resolve a Guid into its entity type or its
    ''' entity.
    ''' </summary>
    Private Property _sdk As Engine

#Region "Genetec to account base"
#Region "Mapping Functions"


#Region "Group User Mapping"
    ''' <summary>
    ''' Compares an access rule's current cardholders with lstCardholders, the cardholder Guids
    ''' already known for it, and fills lstAddedUsers with link rows to upsert and lstRemovedUsers
    ''' with soft-delete rows. Neither list is touched when the rule has no local group.
    ''' </summary>
    Private Sub GenetecAddRemoveGroupUser(geneAccessRule As AccessRule, conn As DbConnection, trans As DbTransaction, lstCardholders As List(Of Guid),
                                       lstAddedUsers As List(Of BaseData), lstRemovedUsers As List(Of BaseData))
        Dim lstGuidsAdded As New List(Of Guid)
        Dim lstGuidsRemoved As New List(Of Guid)
        Dim lstCardholderGroupsToAdd As New List(Of Guid)
        ' The local group id for this rule; -1 is passed as the fallback and is later read as "no
        ' local group".
        Dim lngGroup As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix & geneAccessRule.Guid.ToString, "groups", "external_id",
                                                                         -1, False, conn, trans, False)

        For Each iCardholder In geneAccessRule.Cardholders
            ' Cardholder groups are expanded by GetAllUserGuidsFromCardholderGroup, which is
            ' handed lstGuidsAdded to collect into; plain Guids are taken as they are.
            If _sdk.GetEntityType(iCardholder) = EntityType.CardholderGroup Then
                Dim geneCardholderGroup As CardholderGroup = _sdk.GetEntity(iCardholder)
                GetAllUserGuidsFromCardholderGroup(iCardholder, geneAccessRule, lngGroup, lstGuidsAdded, lstCardholders)
            Else
                lstGuidsAdded.Add(iCardholder)
            End If
        Next
        ' Any previously known Guid that is not among the current ones becomes a removal; for
        ' example, known {A,B} and current {B,C} remove A, while both B and C go into the added
        ' pass.
        For Each iCardholderComp In lstCardholders
            If Not lstGuidsAdded.Contains(iCardholderComp) Then
                lstGuidsRemoved.Add(iCardholderComp)
            End If
        Next
        If lngGroup <> -1 Then
            For Each iGuid In lstGuidsAdded
                ' A cardholder without a local users row is skipped, so the added list holds only
                ' links whose user and group both resolve.
                Dim lngID As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix & iGuid.ToString, "users", "external_id",
                                                                 -1, False, conn, trans, False)
                If lngID <> -1 Then
                    Dim zg As New GroupUserData
                    ' This id uses the same rule-Guid_cardholder-Guid format as
                    ' GenetecMapGroupUser, so links built by either method identify the same row.
                    zg.external_id = GetExternalIDPrefix() & geneAccessRule.Guid.ToString & "_" & iGuid.ToString
                    zg.group_id = lngGroup
                    zg.user_id = lngID
                    zg.external_data = GetExternalIDPrefix() & iGuid.ToString
                    lstAddedUsers.Add(zg)
                End If
            Next
            For Each iGuid In lstGuidsRemoved
                ' Removal rows carry only the composite external_id and a UTC deleted_at; the
                ' user's local row is not looked up, so a removal is produced even for a
                ' cardholder with no local user.
                Dim zg As New GroupUserData
                zg.external_id = GetExternalIDPrefix() & geneAccessRule.Guid.ToString & "_" & iGuid.ToString
                zg.deleted_at = DateTime.UtcNow
                lstRemovedUsers.Add(zg)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Builds the complete list of group-user links for one access rule from its Members. Returns
    ''' an empty list when the rule is Nothing or has no local group.
    ''' </summary>
    Private Function GenetecMapGroupUser(geneAccessRule As AccessRule, conn As DbConnection, trans As DbTransaction) As List(Of BaseData)

        Dim lstAssignedUsers As New List(Of BaseData)
        ' Stays 0 when geneAccessRule is Nothing, but it is only read inside that check.
        Dim lngGroup As Integer 'Local Group linked to Genetec Group
        If geneAccessRule IsNot Nothing Then
            lngGroup = g_dbConn.GetIDFromField(GetExternalIDPrefix() & geneAccessRule.Guid.ToString, "groups", "external_id",
                                                                     -1, False, conn, trans, False)
            If lngGroup <> -1 Then
                'Add all users to group
                For Each ag As Guid In geneAccessRule.Members
                    Dim popType As EntityType
                    ' Resolving the type can fail for members in partitions the account cannot
                    ' see; failures that match the check below are logged and the member is
                    ' skipped, and any other error is rethrown to the caller.
                    Try
                        popType = _sdk.GetEntityType(ag)
                    Catch ex As Exception
                        If ex.Message = "" Then
                            'This is happening due to sharing of user by partition. Explicit access is not given to the partion so these users are not available
                            RaiseLoggedEvent("Found Group User that Genetec User does not have access to. Skipping Guid- " & ag.ToString, LOG_TYPE.WARNING)
                            Continue For
                        Else
                            Throw ex
                        End If
                    End Try

                    ' Cardholders and visitors become direct links, but only when a local users
                    ' row already exists for them.
                    If popType = EntityType.Cardholder Or popType = EntityType.Visitor Then
                        Dim lngID As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & ag.ToString, "users", "external_id",
                                                                        -1, False, conn, trans, False)
                        If lngID <> -1 Then
                            Dim zg As New GroupUserData
                            zg.external_id = GetExternalIDPrefix() & geneAccessRule.Guid.ToString & "_" & ag.ToString
                            zg.external_data = GetExternalIDPrefix() & ag.ToString
                            zg.group_id = lngGroup
                            zg.user_id = lngID
                            lstAssignedUsers.Add(zg)
                        End If
                    ElseIf popType = EntityType.CardholderGroup Then
                        ' Nested cardholder groups are handed to AddAllUsersFromCardholderGroup,
                        ' which receives the same output list and the caller's transaction. Member
                        ' types other than these three are ignored.
                        AddAllUsersFromCardholderGroup(ag, geneAccessRule, lngGroup, conn, trans, lstAssignedUsers)
                    End If
                Next
            End If
        End If
        Return lstAssignedUsers
    End Function
#End Region
#Region "Group Mapping"
    ''' <summary>
    ''' Map Genetec Group to DB
    ''' </summary>
    ''' <param name="geneAccessRule">Genetec Group to Map</param>
    ''' <returns>GroupData model</returns>
    Private Function GenetecMapGroup(geneAccessRule As AccessRule) As GroupData
        ' Returns Nothing for a Nothing rule; the rule description is stored as external_data, not
        ' as a description field.
        Dim grp As GroupData = Nothing
        If geneAccessRule IsNot Nothing Then
            grp = New GroupData
            grp.external_id = GetExternalIDPrefix() & geneAccessRule.Guid.ToString
            grp.name = geneAccessRule.Name
            grp.external_data = geneAccessRule.Description

        End If
        Return grp
    End Function
#End Region

#Region "Timezone Mapping"
    ''' <summary>
    ''' Map Genetec Timezone to DB
    ''' </summary>
    ''' <param name="geneSchedule">Genetec Schedule to Map</param>
    ''' <param name="sErr">Error to add to (So that if there are multiple in the chain it can be nested)</param>
    ''' <returns>TimezoneData model</returns>
    Private Function GenetecMapTimezone(geneSchedule As Entities.Schedule, sErr As String) As TimezoneData
        ' Any error while building the model is logged and Nothing is returned, so callers must
        ' handle a Nothing result. The sErr argument is not read here.
        Dim tz As TimezoneData = Nothing
        If geneSchedule IsNot Nothing Then
            Try
                tz = New TimezoneData With {
                    .external_id = GetExternalIDPrefix() & geneSchedule.Guid.ToString,
                    .name = geneSchedule.Name,
                    .description = geneSchedule.Description
                }
            Catch ex As Exception
                RaiseLoggedEvent("Error mapping timezone " & geneSchedule.Name & " - " & ex.Message, LOG_TYPE.ERROR)
            End Try
        End If

        Return tz
    End Function

    ''' <summary>
    ''' Appends one TimezoneIntervalData per distinct daily time window of the schedule to
    ''' lstTimezoneIntervals. Coverage types other than daily or weekly add nothing, and any error
    ''' is logged rather than thrown, so the list may hold only part of the result.
    ''' </summary>
    Private Sub GenetecMapTimezoneInterval(geneSchedule As Entities.Schedule, tzID As Integer, ByRef lstTimezoneIntervals As List(Of BaseData))

        Dim tzi As TimezoneIntervalData = Nothing

        If geneSchedule IsNot Nothing Then
            Try
                If TypeOf geneSchedule.Coverage Is DailyCoverage Then
                    Dim geneDailyCoverage As DailyCoverage = geneSchedule.Coverage
                    ' Only the first coverage item is read; any further items in the daily
                    ' coverage are not mapped.
                    If geneDailyCoverage.CoverageItems.Count > 0 Then 'Should only be one
                        Dim geneDailyCoverageItem As DailyCoverageItem = geneDailyCoverage.CoverageItems(0)
                        ' Hours and minutes are kept as unpadded strings, so 08:05 appears as "8"
                        ' and "5" both in the external_id and in the Date constructor, which
                        ' converts them back to integers.
                        Dim stH As String = geneDailyCoverageItem.SdkStartTime.Hour
                        Dim stM As String = geneDailyCoverageItem.SdkStartTime.Minute
                        Dim stS As String = "0"
                        Dim enH As String = geneDailyCoverageItem.SdkEndTime.Hour
                        Dim enM As String = geneDailyCoverageItem.SdkEndTime.Minute
                        Dim enS As String = "0"

                        ' An SDK hour of 24 (end of day) is not a valid Date hour, so it is stored
                        ' as 23:59:59; for example, a 0:00 to 24:00 window becomes 00:00:00 to
                        ' 23:59:59.
                        If stH = "24" Then stH = "23" : stM = "59" : stS = "59"
                        If enH = "24" Then enH = "23" : enM = "59" : enS = "59"
                        tzi = New TimezoneIntervalData
                        tzi.timezone_id = tzID
                        tzi.external_id = GetExternalIDPrefix() & geneSchedule.Guid.ToString & "_" & stH & ":" & stM & "_" & enH & ":" & enM
                        ' Only the time of day comes from the schedule; the date part is whatever
                        ' today is when the mapping runs.
                        tzi.start_time = New Date(Now.Year, Now.Month, Now.Day, stH, stM, stS)
                        tzi.end_time = New Date(Now.Year, Now.Month, Now.Day, enH, enM, enS)
                        ' A daily coverage applies to every day, so all seven weekday flags are
                        ' set.
                        tzi.sunday = True
                        tzi.monday = True
                        tzi.tuesday = True
                        tzi.wednesday = True
                        tzi.thursday = True
                        tzi.friday = True
                        tzi.saturday = True
                        If tzi IsNot Nothing Then
                            lstTimezoneIntervals.Add(tzi)
                        End If
                    End If
                ElseIf TypeOf geneSchedule.Coverage Is WeeklyCoverage Then
                    ' iCt holds the day indices (0 = Sunday … 6 = Saturday) in the same order as
                    ' dayItems, so the loop below can pair each item with its day by taking the
                    ' front entry.
                    Dim iCt As New List(Of Integer)
                    Dim geneTimezonePairs As New Dictionary(Of String, List(Of Integer))
                    Dim geneWeeklyCoverage As WeeklyCoverage = geneSchedule.Coverage
                    Dim dayItems As New List(Of DailyCoverageItem)
                    ' Days without coverage add no entry to either list, and only the first item
                    ' of each day is used.
                    If geneWeeklyCoverage.SundayCoverage.CoverageItems.Count > 0 Then
                        dayItems.Add(geneWeeklyCoverage.SundayCoverage.CoverageItems.First)
                        iCt.Add(0)
                    End If
                    If geneWeeklyCoverage.MondayCoverage.CoverageItems.Count > 0 Then
                        dayItems.Add(geneWeeklyCoverage.MondayCoverage.CoverageItems.First)
                        iCt.Add(1)
                    End If
                    If geneWeeklyCoverage.TuesdayCoverage.CoverageItems.Count > 0 Then
                        dayItems.Add(geneWeeklyCoverage.TuesdayCoverage.CoverageItems.First)
                        iCt.Add(2)
                    End If
                    If geneWeeklyCoverage.WednesdayCoverage.CoverageItems.Count > 0 Then
                        dayItems.Add(geneWeeklyCoverage.WednesdayCoverage.CoverageItems.First)
                        iCt.Add(3)
                    End If
                    If geneWeeklyCoverage.ThursdayCoverage.CoverageItems.Count > 0 Then
                        dayItems.Add(geneWeeklyCoverage.ThursdayCoverage.CoverageItems.First)
                        iCt.Add(4)
                    End If
                    If geneWeeklyCoverage.FridayCoverage.CoverageItems.Count > 0 Then
                        dayItems.Add(geneWeeklyCoverage.FridayCoverage.CoverageItems.First)
                        iCt.Add(5)
                    End If
                    If geneWeeklyCoverage.SaturdayCoverage.CoverageItems.Count > 0 Then
                        dayItems.Add(geneWeeklyCoverage.SaturdayCoverage.CoverageItems.First)
                        iCt.Add(6)
                    End If

                    For Each iDailyCoverageItem In dayItems
                        Dim stH As String = iDailyCoverageItem.SdkStartTime.Hour
                        Dim stM As String = iDailyCoverageItem.SdkStartTime.Minute
                        Dim enH As String = iDailyCoverageItem.SdkEndTime.Hour
                        Dim enM As String = iDailyCoverageItem.SdkEndTime.Minute

                        ' The 24-hour conversion runs before the key is built, so a 24:00 end and
                        ' a real 23:59 end share the same key.
                        If stH = "24" Then stH = "23" : stM = "59" 'Conversion for windows timezone
                        If enH = "24" Then enH = "23" : enM = "59" 'Conversion for windows timezone

                        ' Days with identical windows share one key; for example, Monday–Friday
                        ' 8:00–17:00 and Saturday 10:00–14:00 give the keys "8:0:17:0" with days
                        ' 1–5 and "10:0:14:0" with day 6, and so two intervals.
                        Dim sKey As String = stH & ":" & stM & ":" & enH & ":" & enM
                        If Not geneTimezonePairs.ContainsKey(sKey) Then
                            'Add it 
                            geneTimezonePairs.Add(sKey, New List(Of Integer))
                        End If
                        ' Consumes the front day index so that it stays aligned with the current
                        ' dayItems entry.
                        geneTimezonePairs(sKey).Add(iCt.First)
                        iCt.RemoveAt(0)


                    Next
                    For Each sKey As String In geneTimezonePairs.Keys
                        tzi = New TimezoneIntervalData
                        tzi.timezone_id = tzID
                        ' Unlike the daily branch, this id is built from the local tzID rather
                        ' than the schedule Guid, plus the window key.
                        tzi.external_id = GetExternalIDPrefix() & tzID & "_" & sKey
                        Dim stTemp() = sKey.Split(":"c)
                        Dim stS As String = "0"
                        Dim enS As String = "0"

                        ' Seconds are 59 whenever the stored time reads 23:59, which covers both
                        ' converted 24:00 values and windows that really end at 23:59.
                        If stTemp(0) & ":" & stTemp(1) = "23:59" Then stS = "59"
                        If stTemp(2) & ":" & stTemp(3) = "23:59" Then enS = "59"
                        tzi.start_time = New Date(Now.Year, Now.Month, Now.Day, stTemp(0), stTemp(1), stS)
                        tzi.end_time = New Date(Now.Year, Now.Month, Now.Day, stTemp(2), stTemp(3), enS)

                        ' Sets one flag per day grouped under this key; the flags of days not
                        ' listed keep the model's defaults.
                        For Each iDayCt As Integer In geneTimezonePairs(sKey)
                            Select Case iDayCt
                                Case 0
                                    tzi.sunday = True
                                Case 1
                                    tzi.monday = True
                                Case 2
                                    tzi.tuesday = True
                                Case 3
                                    tzi.wednesday = True
                                Case 4
                                    tzi.thursday = True
                                Case 5
                                    tzi.friday = True
                                Case 6
                                    tzi.saturday = True
                            End Select
                        Next
                        If tzi IsNot Nothing Then
                            lstTimezoneIntervals.Add(tzi)
                        End If

                    Next

                End If
            Catch ex As Exception
                RaiseLoggedEvent("Error mapping timezone interval" & geneSchedule.Name & "-" & ex.Message, LOG_TYPE.ERROR)
            End Try
        End If

    End Sub


#End Region


#Region "Zone Mapping"
    ''' <summary>
    ''' Map Genetec Zone to Db
    ''' </summary>
    ''' <param name="geneArea">Genetec Zone to Map</param>
    ''' <returns>ZoneData model</returns>
    Private Function GenetecMapZone(geneArea As Area) As ZoneData
        ' Returns Nothing for a Nothing area, and a missing description becomes an empty string.
        ' The people-count call's result is not kept.
        Dim zd As ZoneData = Nothing
        If geneArea IsNot Nothing Then
            zd = New ZoneData
            zd.external_id = GetExternalIDPrefix() & geneArea.Guid.ToString
            zd.name = geneArea.Name
            zd.description = NullToString(geneArea.Description, "")
            geneArea.GetPeopleCount()
        End If

        Return zd
    End Function

#End Region

#Region "Reader Mapping"
    ''' <summary>
    ''' Map Genetec Reader to DB
    ''' </summary>
    ''' <param name="geneAccessPoint">Genetec Access Point to Map</param>
    ''' <returns>Reader Model</returns>
    Private Function GenetecMapReader(geneAccessPoint As AccessPoint) As ReaderData

        Dim rd As ReaderData
        ' Only card-reader access points are mapped; every other type, and Nothing, returns
        ' Nothing.
        If geneAccessPoint IsNot Nothing AndAlso geneAccessPoint.AccessPointType = AccessPointType.CardReader Then

            Dim geneReaderDoor As Door
                'This should always be an entry reader
                Try
                    ' The reader's name is prefixed with its door's name. If the door cannot be
                    ' read for lack of privileges, the reader is logged and skipped by returning
                    ' Nothing; any other error is rethrown.
                    geneReaderDoor = _sdk.GetEntity(geneAccessPoint.Door)
                Catch ex As Exception
                    If ex.Message.Contains("sufficient privileges") Then
                        'This is happening due to sharing of user by partition. Explicit access is not given to the partion so these users are not available
                        RaiseLoggedEvent("Found Access Point that Genetec User does not have access to. Skipping Guid- " & geneAccessPoint.Door.ToString, LOG_TYPE.WARNING)
                        Return Nothing
                    End If
                    Throw ex
                End Try
                Dim r As New ReaderData
                r.external_id = GetExternalIDPrefix() & geneAccessPoint.Guid.ToString
                If geneReaderDoor IsNot Nothing Then
                    ' The result is named "Door : Access point", for example "Front Lobby : Reader
                    ' In", or only the access point name when no door entity comes back.
                    r.name = geneReaderDoor.Name & " : " & geneAccessPoint.Name
                Else
                    r.name = geneAccessPoint.Name
                End If
                rd = r
        Else
            rd = Nothing
        End If

        Return rd
    End Function
#End Region

#Region "Door Mapping"
    ''' <summary>
    ''' Map Genetec Door to Db
    ''' </summary>
    ''' <param name="geneDoor">Genetec Door to Map</param>
    ''' <returns></returns>
    Private Function GenetecMapDoor(geneDoor As Door, conn As DbConnection, trans As DbTransaction) As DoorData
        ' Returns Nothing for a Nothing door. When any door side is inaccessible the whole door is
        ' skipped, not just that side.
        Dim door As DoorData = Nothing

            If geneDoor IsNot Nothing Then

                door = New DoorData
                door.external_id = GetExternalIDPrefix() & geneDoor.Guid.ToString
                door.name = geneDoor.Name

                If geneDoor.DoorSides.Count > 0 Then
                    For Each iDoorSide As Guid In geneDoor.DoorSides
                        Dim geneDoorSide As DoorSide
                        Try
                            geneDoorSide = _sdk.GetEntity(iDoorSide)
                        Catch ex As Exception
                            If ex.Message.Contains("sufficient privileges") Then
                                'This is happening due to sharing of user by partition. Explicit access is not given to the partion so these users are not available
                                RaiseLoggedEvent("Found Door Side that Genetec User does not have access to. Skipping Guid- " & iDoorSide.ToString, LOG_TYPE.WARNING)
                                Return Nothing
                            End If
                            Throw ex
                        End Try

                        ' Alpha/In sides set the entry reader and Omega/Out sides set the exit
                        ' reader. When several sides match one branch, the last one processed
                        ' wins.
                        If geneDoorSide.AccessPointSide = AccessPointSide.Alpha Or geneDoorSide.AccessPointSide = AccessPointSide.In Then
                            door.external_data = geneDoorSide.Guid.ToString
                            ' Looks up the readers row whose external_id is the prefixed door-side
                            ' Guid; the value stays -1 when no such row exists.
                            door.external_entry_reader_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & iDoorSide.ToString, "readers", "external_id",
                                                                                    -1, False, conn, trans, False)
                        ElseIf geneDoorSide.AccessPointSide = AccessPointSide.Omega Or geneDoorSide.AccessPointSide = AccessPointSide.Out Then
                            ' The exit side records its Device Guid in paired_external_data, while
                            ' the entry side records its own side Guid in external_data.
                            door.paired_external_data = geneDoorSide.Device.ToString
                            door.external_exit_reader_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & iDoorSide.ToString, "readers", "external_id",
                                                                                -1, False, conn, trans, False)
                        End If
                    Next
                    'THIS IS ONLY FOR KISI!!!!!!!!!!
                    door.zone_1_id = NullToInteger(g_dbConn.GetFieldFromField(CType(door.external_id, Object), "doors", "zone_1_id", -1, conn, trans, "external_id", ""), -1)
                    ' Together with the line above, the zone ids are read back from the doors row
                    ' that already has this external_id, so remapping a door keeps its current
                    ' zones; a missing row or value becomes -1 through NullToInteger. This happens
                    ' only for doors that have sides.
                    door.zone_2_id = NullToInteger(g_dbConn.GetFieldFromField(CType(door.external_id, Object), "doors", "zone_2_id", -1, conn, trans, "external_id", ""), -1)

                End If

                End If
            ' A door with no sides is still returned, with only its external_id and name set.
            Return door

    End Function


#End Region
#End Region

#End Region

End Class
