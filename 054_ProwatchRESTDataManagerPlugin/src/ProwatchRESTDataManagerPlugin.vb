' Connects a local access-control database with a remote access-control REST API in both
' directions. AddActivity turns a locally recorded badge, muster or verify activity into a reader
' event and posts it. The Update* entry points pull readers, zones, companies, time zones, groups,
' users and badges in a fixed order, because the zone update takes the device list that the reader
' update fills. UpdateOccupancyFromPW reads each area's occupants from the API, maps them onto
' local user, door, reader and zone rows, and raises last-zone updates. StartWatchingTables and
' StopWatchingTables open and close two SignalR subscriptions, one for live events and one for
' audit-log changes, held in the eventSubscription and dataChangeSubscription fields.
Imports DataManagerBase
Imports DataManagerBase.modDataManagerEnums
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports System.Data.SqlClient
Imports System.Text
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports System.Drawing.Image
Imports Ralvaria.Utilities.Encryption
Imports System.Security.Cryptography
Imports RestSharp
Imports RestSharp.Serialization.Json
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web.HttpUtility
Imports Microsoft.AspNetCore.SignalR.Client
Imports Honeywell.ProWatch.DataModels.AuditLog
Imports System.Data.Common
Imports Honeywell.ProWatch.Audit.DataModels



Partial Public Class ProwatchRESTDataManager
    Inherits cBaseDataManager



    ''' <summary>
    ''' Finds the local reader the activity should be reported against, maps its hardware id and
    ''' outcome onto an event type, then posts the event to /events/reader. Returns
    ''' activity_orphaned when the door, reader or reader hardware id can't be found, and db_error
    ''' when the door query returns Nothing. Otherwise it returns the result of PostAPIData, or
    ''' connection_error or general_error when posting throws.
    ''' </summary>
    Public Overrides Function AddActivity(obj As Ralvaria.Models.ActivityData, args As Object, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As ACTIVITY_RESULT
        Dim eResult As ACTIVITY_RESULT = ACTIVITY_RESULT.success
        Dim bEntry As Boolean = False
        Dim sReaderExternalID As String = ""
        Dim sPWReaderHWID As String
        Dim sBADGENO As String
        Dim dtTimestamp As DateTime
        Dim transCode As pwEventMessageType
        Dim sHWID As String


        ' Badge activities are tied to a door, so the reader is chosen from the door row by
        ' direction rather than taken from obj.reader_id.
        If TypeOf obj Is Ralvaria.Models.BadgeActivityData Then
            ' Both checks guard the SQL below: door_id is tested as a string and as a number, so
            ' an empty value and -1 both mean no door.
            If String.IsNullOrEmpty(obj.door_id) OrElse obj.Door_Id = -1 Then
                sErr = "Door Not Found from Activity"
                Return ACTIVITY_RESULT.activity_orphaned
            End If


            ' Runs on the caller's connection and transaction when they are given, so the lookup
            ' shares their scope.
            Dim dtDoorRecords = g_dbConn.GetDataRowsBySQL("SELECT * from doors where id=" & obj.door_id, conn, trans, "")
            If dtDoorRecords Is Nothing Then
                Return ACTIVITY_RESULT.db_error
            End If
            ' Exactly one row is required; zero or several matches are reported as an orphaned
            ' activity rather than a database error.
            If dtDoorRecords.Count <> 1 Then
                sErr = "Activity invalid doors data."
                Return ACTIVITY_RESULT.activity_orphaned
            End If

            ' An activity is an entry when it ends in the door's zone_2. Example: zone_2_id=7 and
            ' zone_end_id=7 give an entry and the entry reader, while zone_end_id=3 gives the exit
            ' reader. A null zone_2_id becomes -1, so it only counts as an entry when zone_end_id
            ' is also -1.
            bEntry = (NullToInteger(dtDoorRecords(0)("zone_2_id"), -1) = obj.zone_end_id)
            If bEntry Then
                sReaderExternalID = NullToString(dtDoorRecords(0)("external_entry_reader_id"), "")
            Else
                sReaderExternalID = NullToString(dtDoorRecords(0)("external_exit_reader_id"), "")
            End If
        Else
            ' Non-badge activities start from obj.reader_id. A reader with a positive
            ' external_muster_reader_id is redirected to that reader, and the Integer is converted
            ' to text when it is assigned to sReaderExternalID.
            Dim sMusterReaderExternalID As Integer = g_dbConn.GetFieldFromDB("readers", "id = " & obj.reader_id, g_dbConn.ConnectionString, "external_muster_reader_id", Nothing, conn, trans)
            If sMusterReaderExternalID > 0 Then
                sReaderExternalID = sMusterReaderExternalID
            Else
                sReaderExternalID = obj.reader_id
            End If
        End If

        ' Covers a door row whose chosen reader column is null, and any other case where no reader
        ' id was found.
        If String.IsNullOrEmpty(sReaderExternalID) Then
            sErr = "Reader External ID is Empty"
            Return ACTIVITY_RESULT.activity_orphaned
        End If


        ' The remote hardware id comes from the local reader's external_data column. If it is
        ' missing, the activity is marked orphaned but the code still works out transCode; nothing
        ' is posted, because eResult is no longer success.
        sPWReaderHWID = g_dbConn.GetFieldFromDB("readers", "id = " & sReaderExternalID, g_dbConn.ConnectionString, "external_data", Nothing, conn, trans)
        If String.IsNullOrEmpty(sPWReaderHWID) Then
            eResult = ACTIVITY_RESULT.activity_orphaned
            sErr = "Reader Record not found from field id.  reader_id=" & obj.reader_id
        End If

        sHWID = g_dbConn.GetFieldFromDB("badges", "id = " & obj.badge_id, g_dbConn.ConnectionString, "external_id", Nothing, conn, trans)
        sBADGENO = obj.badge_no
        ' Converted to local time before it is formatted into EventDate below; the message text
        ' still uses the unconverted obj.timestamp.
        dtTimestamp = obj.timestamp.ToLocalTime
        transCode = pwEventMessageType.UNKNOWN_CARD

        sHWID = sPWReaderHWID


        ' The event type is picked in this order. Muster activities always count as grants. A
        ' user_id of -1 means the card has no linked user. Granted activities become local or host
        ' grants depending on m_bUseLocalGrants. Denials are classified by keywords in obj.notes.
        If TypeOf obj Is Ralvaria.Models.MusterActivityData Then
            If (m_bUseLocalGrants) Then
                transCode = pwEventMessageType.LOCAL_GRANT
            Else
                transCode = pwEventMessageType.HOST_GRANT
            End If
        ElseIf obj.user_id = -1 Then
            transCode = pwEventMessageType.UNKNOWN_CARD
        Else
            If obj.entry_granted Then
                If (m_bUseLocalGrants) Then
                    transCode = pwEventMessageType.LOCAL_GRANT
                Else
                    transCode = pwEventMessageType.HOST_GRANT
                End If
            Else
                ' Matching is case-insensitive and the first match wins, so notes containing both
                ' EXPIRED and INACTIVE give EXPIRED_CARD. Unmatched denials fall back to
                ' HOST_DENY_VERIFICATION for verify activities, then to HOST_DENY or
                ' RDR_EXIT_DENIED by direction. bEntry is only set for badge activities, so any
                ' other kind ends as RDR_EXIT_DENIED.
                Dim sDenyReason As String = NullToString(obj.notes, "")
                If sDenyReason.ToUpper.Contains("EXPIRED") Then
                    transCode = pwEventMessageType.EXPIRED_CARD
                ElseIf sDenyReason.ToUpper.Contains("INACTIVE") Then
                    transCode = pwEventMessageType.INVALID_ISSUE
                ElseIf sDenyReason.ToUpper.Contains("NOT ACTIVE YET") Then
                    transCode = pwEventMessageType.UNACCT_ATTEMPT
                ElseIf sDenyReason.ToUpper.Contains("NOT AT THIS TIME") Then
                    transCode = pwEventMessageType.INVALID_CARD_TIMEZONE
                ElseIf sDenyReason.ToUpper.Contains("DENY ANTIPASSBACK") Then
                    transCode = pwEventMessageType.ANTIPASSBACK_VIOLATION
                ElseIf sDenyReason.ToUpper.Contains("INVALID FACILITY CODE") Then
                    transCode = pwEventMessageType.INVALID_FACILITY_CODE
                ElseIf TypeOf obj Is Ralvaria.Models.VerifyActivityData Then
                    transCode = pwEventMessageType.HOST_DENY_VERIFICATION
                ElseIf (bEntry) Then
                    transCode = pwEventMessageType.HOST_DENY
                Else
                    transCode = pwEventMessageType.RDR_EXIT_DENIED
                End If
            End If
        End If

        ' Still success only when every lookup above found its record. An orphaned activity
        ' returns here with its sErr set and is not posted.
        If eResult = ACTIVITY_RESULT.success Then

            ' The same text becomes the event Message sent to the API and, when m_bDebugOccupancy
            ' is set, a log entry. The CR LF pairs keep it multi-line.
            Dim sEventMsg As String = "Sending IssueReaderEvent Activity Via API: " + Chr(13) + Chr(10) +
                    "badge: " + obj.badge_no + Chr(13) + Chr(10) +
                    "Reader ID: " + sReaderExternalID + Chr(13) + Chr(10) +
                    "Reader HWID: " + sPWReaderHWID + Chr(13) + Chr(10) +
                    "timestamp: " & obj.timestamp & Chr(13) + Chr(10) +
                    "transCode: " & transCode & Chr(13) + Chr(10) +
                    "transType: " & transCode.ToString

            Dim sMsg As String = sEventMsg

            Try
                ' Manually building the json object string was causing lack of support for emails as badge numbers.
                Dim PWPostData As PwEventPostData = New PwEventPostData()
                PWPostData.HardwareID = sPWReaderHWID
                PWPostData.EventType = transCode
                ' Written in local time with up to seven fractional digits. FFFFFFF drops trailing
                ' zeros, so 12:00:00.5000000 becomes 12:00:00.5, and a whole second is written
                ' with no fraction and no dot.
                PWPostData.EventDate = dtTimestamp.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
                PWPostData.Message = sMsg
                PWPostData.CardNumber = sBADGENO


                If m_bDebugOccupancy Then
                    RaiseLoggedEvent(sEventMsg, LOG_TYPE.INFORMATION)
                End If

                ' Json.NET handles escaping of the card number and message text.
                Dim sPostData As String = Newtonsoft.Json.JsonConvert.SerializeObject(PWPostData)
                eResult = PostAPIData("/events/reader", sPostData, sErr)

            Catch ex As System.Net.WebException
                sErr = "Connection Error sending reader event: " & ex.Message
                Return ACTIVITY_RESULT.connection_error
            Catch ex As Exception
                sErr &= "Other Error sending reader Event: " & ex.Message
                Return ACTIVITY_RESULT.general_error
            End Try
        End If
        Return eResult
    End Function

    ''' <summary>
    ''' Runs an incremental sync in dependency order and skips the remaining steps after the first
    ''' one that returns False. Readers must come before zones because both use the same devices
    ''' list. Users are synced with the partial flag True, and pictures are not synced here, unlike
    ''' in UpdateTables.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        RaiseLoggedEvent("Partial Table Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.DEBUG)

        Dim bResult As Boolean = True
        Dim dts As New List(Of BaseData)

        Dim devices As New List(Of Ralvaria.Models.BaseData)
        Dim badges As New List(Of Ralvaria.Models.BaseData)


        If bResult Then
            bResult = UpdateReaders(devices)
        End If

        If bResult Then
            bResult = UpdateZones(devices)
        End If

        If bResult Then
            bResult = UpdateCompanies()
        End If

        If bResult Then
            bResult = UpdateTimeZones()
        End If


        If bResult Then
            bResult = UpdateGroups(dts)
        End If
        If bResult Then
            ' True requests a partial user, badge and user-group sync.
            bResult = UpdateUsersBadgesAndUserGroups(badges, True)
        End If


        RaiseLoggedEvent("Partial Table Update Finish:  " & Now.ToLongTimeString, LOG_TYPE.DEBUG)

        Return True ' fail to return false if connection cannot be established as expected when the data manager isn't communicating.
    End Function

    ''' <summary>
    ''' Runs a full sync in the same step order as UpdatePartialTables, but requests users with the
    ''' partial flag False and then adds a picture sync.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean

        Dim bResult As Boolean = True
        Dim badges As New List(Of Ralvaria.Models.BaseData)
        Dim dts As New List(Of BaseData)
        Dim devices As New List(Of Ralvaria.Models.BaseData)

        RaiseLoggedEvent("Full Table Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.DEBUG)

        If bResult Then
            bResult = UpdateReaders(devices)
        End If

        If bResult Then
            bResult = UpdateZones(devices)
        End If


        If bResult Then
            bResult = UpdateCompanies()
        End If

        If bResult Then
            bResult = UpdateTimeZones()
        End If


        If bResult Then
            bResult = UpdateGroups(dts)
        End If
        If bResult Then
            bResult = UpdateUsersBadgesAndUserGroups(badges, False)
        End If


        ' Pictures are synced only when they are enabled and kept separately from user records.
        ' And does not short-circuit, so all three operands are evaluated.
        If (bResult And Not m_bDisablePictures And m_bPicturesOutsideUsers) Then
            bResult = UpdatePictures(False)
        End If

        RaiseLoggedEvent("Full Table Update Finish:  " & Now.ToLongTimeString, LOG_TYPE.DEBUG)

        Return True ' fail to return false if connection cannot be established as expected when the data manager isn't communicating.
    End Function

    ''' <summary>
    ''' Refreshes one list on demand and reports unsupported lists through sErr. Doors and readers
    ''' share one update, as do timezones and timezone intervals. Each call starts with new empty
    ''' lists, so nothing carries over from one call to the next.
    ''' </summary>
    Public Overrides Function UpdateSingleTable(sender As Object, listName As LISTS, bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean
        Dim bResult As Boolean = False

        Dim dts As New List(Of BaseData)
        Dim devices As New List(Of BaseData)
        Dim badges As New List(Of BaseData)

        Select Case listName

            Case LISTS.badge_types
                bResult = UpdateBadgeTypes()
            Case LISTS.companies
                bResult = UpdateCompanies()
            Case LISTS.groups
                bResult = UpdateGroups(dts)
            Case LISTS.doors,
                 LISTS.readers
                bResult = UpdateReaders(devices)
            Case LISTS.users
                bResult = UpdateUsersBadgesAndUserGroups(badges, bPartial)

            Case LISTS.pictures
                ' Same picture condition as UpdateTables, but here a disabled sync is reported
                ' back as a failure.
                If (Not m_bDisablePictures And m_bPicturesOutsideUsers) Then
                    bResult = UpdatePictures(bPartial)
                Else
                    bResult = False
                    sErr = "Pictures sync disabled, check setup settings."
                End If

            Case LISTS.zones
                ' devices was just created and is always empty, so UpdateReaders always runs.
                ' Zones are updated only when that returned True and produced at least one device;
                ' otherwise the result is whatever UpdateReaders returned.
                If devices.Count = 0 Then
                    bResult = UpdateReaders(devices)
                End If
                If bResult AndAlso devices.Count > 0 Then
                    bResult = UpdateZones(devices)
                End If

            Case LISTS.timezones,
                 LISTS.timezone_intervals
                bResult = UpdateTimeZones()

            Case Else
                bResult = False
                sErr = "Single Table Update not supported for " & listName.ToString
        End Select


        Return bResult
    End Function


    ''' <summary>
    ''' Pulls current area occupants from the API and turns them into UserLastZoneData updates. It
    ''' loads reader rows keyed by local id and door rows keyed by external_id, reads the occupants
    ''' of each area, and resolves each occupant's door to its entry reader for the last-seen reader
    ''' and timestamp. Remote area ids are then mapped to local zone ids and the batch is raised
    ''' through RaiseUsersLastZoneUpdated. Returns False, with the message in sErr, when an area
    ''' request fails or an exception is caught.
    ''' </summary>
    Private Function UpdateOccupancyFromPW(ByRef sErr As String) As Boolean

        Dim bResult As Boolean = True

        Dim badgeUpdates As New List(Of BaseData)

        ' Keyed by the local reader id as an Integer, so lookups must also use an Integer; in a
        ' Hashtable a String key such as "5" does not match 5.
        Dim dicRdrExt_id As New Hashtable
        Dim dicDoorExt_id As New Hashtable
        ' Maps a badge number to the remote AreaID of that occupant's area; a later occupant with
        ' the same badge overwrites the earlier one.
        Dim dicLastZone As New Hashtable
        Dim lstExternalIDsNotFound As New List(Of String)


        Dim conn As DbConnection = Nothing

        Try
            conn = g_dbConn.CreateDbConnection("")
            conn.Open()

            RaiseLoggedEvent("Filling Lookup Tables for readers and doors ", LOG_TYPE.INFORMATION)

            ' Loads only rows whose external_id fits this manager's prefix, so readers and doors
            ' from other sources are ignored. A Nothing result leaves the lookup empty instead of
            ' failing.
            Dim dtReaders = g_dbConn.GetDataRowsBySQL("SELECT * from readers where " & NonNullExternalIDForThisPrefix() & " and deleted_at IS NULL", conn, Nothing, sErr)

            If dtReaders IsNot Nothing Then
                For Each dr As DataRow In dtReaders
                    dicRdrExt_id.Item(NullToInteger(dr("id"), -1)) = dr
                Next
            End If

            Dim dtDoors = g_dbConn.GetDataRowsBySQL("SELECT * from doors where " & NonNullExternalIDForThisPrefix() & " and deleted_at IS NULL", conn, Nothing, sErr)

            If dtDoors IsNot Nothing Then
                For Each dr As DataRow In dtDoors
                    dicDoorExt_id.Item(NullToString(dr("external_id"), "")) = dr
                Next
            End If


            Dim sZoneCondition As String = ""
            If Not String.IsNullOrEmpty(m_sOccupantZones) Then
                sZoneCondition = " AND zones.id IN (" & m_sOccupantZones & ") "
            End If

            Dim lstMasterOccupancyZones As New List(Of String)

            ' The configured zone list takes precedence; otherwise every area returned by
            ' /areas/True is queried. An empty or Nothing response leaves the list empty, so no
            ' occupants are read.
            If m_sLstOccupantZones.Count > 0 Then
                lstMasterOccupancyZones = m_sLstOccupantZones
            Else
                ' Get Every Zone id where has entry = true 
                Dim PWResults As JArray = GetAPIDataAsArray("/areas/True", 0, 0)
                If PWResults IsNot Nothing AndAlso PWResults.Count > 0 Then
                    Dim PWZone As JObject
                    For Each PWZone In PWResults

                        ' A missing AreaID adds an empty string, and that string is still queried
                        ' below.
                        lstMasterOccupancyZones.Add(NullToString(PWZone("AreaID"), ""))
                    Next
                End If
            End If

            For Each sOccupantZone In lstMasterOccupancyZones
                RaiseLoggedEvent("Getting Area Occupants for AreaID: " & sOccupantZone, LOG_TYPE.INFORMATION)
                ' A Nothing response for any area stops the loop and fails the run. Badges
                ' collected up to that point are still mapped to zones but not raised, because the
                ' final raise requires bResult.
                Dim PWResult As JArray = GetAPIDataAsArray(String.Format("areas/{0}/occupants", sOccupantZone), 0, 0)
                If PWResult Is Nothing Then
                    bResult = False
                    Exit For
                Else
                    Dim PWOccupant As JObject
                    For Each PWOccupant In PWResult

                        ' Dumps each occupant's fields to the log, only when m_bDebugOccupancy is
                        ' set.
                        If (m_bDebugOccupancy) Then
                            Dim sb As New System.Text.StringBuilder
                            Dim sBADGE As String = NullToString(PWOccupant("BadgeID"), "")
                            sb.AppendLine("EventTime:" & PWOccupant("EventTime").ToString)
                            sb.AppendLine("BadgeID:" & PWOccupant("BadgeID").ToString)
                            sb.AppendLine("CardNumber:" & PWOccupant("CardNumber").ToString)
                            sb.AppendLine("FirstName:" & PWOccupant("FirstName").ToString)
                            sb.AppendLine("MiddleName:" & PWOccupant("MiddleName").ToString)
                            sb.AppendLine("LastName:" & PWOccupant("LastName").ToString)
                            sb.AppendLine("EventID:" & PWOccupant("EventID").ToString)

                            If PWOccupant("Area") Is Nothing Then
                                sb.AppendLine("PWArea is Nothing")
                            Else
                                sb.AppendLine("Area.Description:" & PWOccupant("Area")("Description").ToString)
                                sb.AppendLine("Area.AreaID:" & PWOccupant("Area")("AreaID").ToString)
                            End If

                            RaiseLoggedEvent(sb.ToString, LOG_TYPE.INFORMATION)

                        End If
                        Dim sBADGENO As String = NullToString(PWOccupant("BadgeID"), "")


                        ' A user id of zero or less means the badge is unknown locally. The badge
                        ' is queued for AddMissingCardholders but still gets an update record
                        ' carrying that id.
                        Dim iUID As Integer = LookupXPEUser(sBADGENO, conn, Nothing)
                        If iUID <= 0 Then
                            lstExternalIDsNotFound.Add(sBADGENO)
                            If (m_bDebugOccupancy) Then
                                RaiseLoggedEvent("BadgeID Not found in XPE:" & sBADGENO, LOG_TYPE.INFORMATION)
                            End If

                        End If

                        'Update Last Zone


                        Dim bd As New UserLastZoneData
                        bd.id = iUID
                        bd.external_id = sBADGENO

                        ' Occupants without an area are skipped. Those with an area are always
                        ' added, but the reader, timestamps and zone are filled only when their
                        ' door maps to a positive entry reader.
                        If PWOccupant("Area") IsNot Nothing AndAlso Not String.IsNullOrEmpty(PWOccupant("Area")("AreaID")) Then

                            ' The Hashtable returns Nothing for an unknown LogDevID, so an
                            ' unmapped door leaves the reader id at -1.
                            Dim dtCurrDoor As DataRow = dicDoorExt_id(PWOccupant("LogDevID").ToString)
                            Dim iCurrEntryReaderID As Integer = -1
                            If dtCurrDoor IsNot Nothing Then
                                iCurrEntryReaderID = NullToInteger(dtCurrDoor("external_entry_reader_id"), -1)
                            End If


                            If iCurrEntryReaderID > 0 Then
                                ' EventTime is treated as wall-clock time in the reader's
                                ' timezone_info, or in the server's local zone when none is set.
                                ' Example: 09:00 at a reader in a UTC+2 zone is stored as 07:00
                                ' UTC. An unknown zone id makes FindSystemTimeZoneById throw,
                                ' which ends the run in the outer Catch.
                                Dim eventData As DateTime = NullToDate(PWOccupant("EventTime"))
                                Dim sTZ As String = ""
                                If dicRdrExt_id.ContainsKey(iCurrEntryReaderID) Then
                                    sTZ = NullToString(dicRdrExt_id(iCurrEntryReaderID)("timezone_info"), "")
                                End If
                                If String.IsNullOrEmpty(sTZ) Then
                                    sTZ = TimeZoneInfo.Local.Id
                                End If
                                Dim zone As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(sTZ)
                                eventData = TimeZoneInfo.ConvertTimeToUtc(eventData, zone)

                                bd.current_zone_timestamp = eventData
                                bd.last_seen_reader_id = iCurrEntryReaderID
                                bd.last_seen_timestamp = eventData

                                dicLastZone.Item(sBADGENO) = PWOccupant("Area")("AreaID")
                            End If
                            badgeUpdates.Add(bd)
                        End If
                    Next

                End If
            Next

            ' Loaded while the connection is still open and used below to turn remote AreaIDs into
            ' local zone ids.
            Dim dicZones As Hashtable = GetTableMappingsIntoHashTable("zones", "external_id", False, conn, Nothing)

            ' The connection is closed before the follow-up work. conn is then Nothing, so that is
            ' the connection passed to AddMissingCardholders below.
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If

            ' Unknown badges are fetched only when every area read succeeded and
            ' m_bPullUnknownBadges is set. Any badges added are announced through
            ' RaiseMessageQueueDataChanged.
            If bResult AndAlso m_bPullUnknownBadges AndAlso lstExternalIDsNotFound.Count > 0 Then
                ' Do A Background Event for Badges not Found
                Dim lstBadgesAdded As New List(Of BaseData)

                AddMissingCardholders(lstExternalIDsNotFound, lstBadgesAdded, conn, Nothing, False, True)

                If lstBadgesAdded.Count > 0 Then
                    RaiseMessageQueueDataChanged(lstBadgesAdded)
                End If

            End If


            If badgeUpdates.Count > 0 Then
                Try

                    For Each bd As UserLastZoneData In badgeUpdates
                        ' A badge with no recorded area, or whose AreaID has no local zone, gets
                        ' current_zone_id -1.
                        If dicLastZone.ContainsKey(bd.external_id) Then
                            Dim ZoneExternal_Id As String = dicLastZone(bd.external_id)
                            If dicZones.ContainsKey(ZoneExternal_Id) Then
                                bd.current_zone_id = dicZones(ZoneExternal_Id)
                            Else
                                bd.current_zone_id = -1
                            End If
                        Else
                            bd.current_zone_id = -1
                        End If
                    Next
                Catch ex As Exception
                    RaiseLoggedEvent("Error Mapping Zones for Badges " & vbCrLf & GetExceptionText(ex, 25), LOG_TYPE.CRITICAL)
                    bResult = False
                End Try
                ' Raised only when every earlier step succeeded.
                If bResult And badgeUpdates.Count > 0 Then
                    RaiseUsersLastZoneUpdated(badgeUpdates, True)
                End If

            End If
        Catch ex As Exception
            sErr = ex.Message
            bResult = False
        Finally
            ' Repeats the cleanup for the exception path. On the normal path conn was already set
            ' to Nothing, so it is not closed twice.
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        Return bResult
    End Function

    Public Overrides Sub StartWatchingTables()
        ' Watching needs at least one of m_bActivitiesFromDM or m_bPullOccupancy; without either
        ' it logs and returns before the base class starts anything.
        If Not m_bActivitiesFromDM And Not m_bPullOccupancy Then
            RaiseLoggedEvent("Prowatch DM Needs to Pull Occupancy or Activites to Watch Tables", LOG_TYPE.CRITICAL)
            Return
        End If

        MyBase.StartWatchingTables()


        ' Query required tables for info. like ID references for each table from External ID
        FillUserLookupDictionary(Nothing, Nothing)
        ' The user, group and badge-type lookups are filled before the SignalR subscriptions below
        ' are started.
        FillGroupLookupDictionary(Nothing, Nothing)
        FillBadgeTypesLookupDictionary(Nothing, Nothing)

        StartSignalREventSubscription()
        StartSignalRDataChangeSubscription()

    End Sub

    Private Sub StartSignalREventSubscription()
        ' Builds an http or https URL from the server IP, the configured port and the /pwevents
        ' path, then wires OnProwatchEvent and subscribes. A failure is logged and swallowed, so
        ' watching goes on without live events.
        If m_bSignalREventsEnabled Then
            Try
                Dim sProtocol = "http://"
                If m_bSignalREventsHttps Then
                    sProtocol = "https://"
                End If

                Dim sURL As String = sProtocol & m_sServerIP & ":" & m_sSignalREventsPort & "/pwevents"
                RaiseLoggedEvent("Starting up SignalR Event Subscription at " & sURL, LOG_TYPE.DEBUG)

                eventSubscription = New ProwatchEventSubscription(sURL, m_sSignalREventsUser, m_sSignalREventsWorkstation,
                                                                  New ProwatchEventSubscription.RaiseLoggedEventDelegate(AddressOf RaiseLoggedEvent), m_bTraceSignalREvents)
                AddHandler eventSubscription.OnProwatchEvent, AddressOf OnProwatchEvent
                eventSubscription.Subscribe()
            Catch ex As Exception
                RaiseLoggedEvent("Error Starting up SignalR:" & GetExceptionText(ex, 25), LOG_TYPE.CRITICAL)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Stops the base class's watching first, then detaches and closes both subscriptions. Each
    ''' stop does nothing when its subscription was never started.
    ''' </summary>
    Public Overrides Sub StopWatchingTables()
        MyBase.StopWatchingTables()

        StopSignalREventsSubscription()
        StopSignalRDataChangeSubscription()
    End Sub

    Private Sub StartSignalRDataChangeSubscription()
        ' Same pattern as the event subscription, but for the /PWDataService path, with
        ' OnAuditLogDataChange as the handler.
        If m_bSignalRDataChangesEnabled Then
            Try
                Dim sProtocol = "http://"
                If m_bSignalRDataChangeHttps Then
                    sProtocol = "https://"
                End If

                Dim sURL As String = sProtocol & m_sServerIP & ":" & m_sSignalRDataChangePort & "/PWDataService"
                RaiseLoggedEvent("Starting SignalR Data Change Connection to " & sURL, LOG_TYPE.INFORMATION)

                dataChangeSubscription = New ProwatchDataChangeSubscription(sURL, m_sSignalRDataChangeUserName,
                                                                           New ProwatchDataChangeSubscription.RaiseLoggedEventDelegate(AddressOf RaiseLoggedEvent), m_bTraceSignalRDataChange)
                AddHandler dataChangeSubscription.OnAuditLogDataChange, AddressOf OnAuditLogDataChange
                dataChangeSubscription.Subscribe()
            Catch ex As Exception
                RaiseLoggedEvent("Error Starting up SignalR:" & GetExceptionText(ex, 25), LOG_TYPE.CRITICAL)
            End Try
        End If
    End Sub

    Private Sub StopSignalREventsSubscription()
        ' The handler is removed before Close and the field is cleared, so a later start creates
        ' and wires a fresh subscription.
        If Not eventSubscription Is Nothing Then
            RemoveHandler eventSubscription.OnProwatchEvent, AddressOf OnProwatchEvent
            eventSubscription.Close()
            eventSubscription = Nothing
        End If
    End Sub

    Private Sub StopSignalRDataChangeSubscription()
        If Not dataChangeSubscription Is Nothing Then
            RemoveHandler dataChangeSubscription.OnAuditLogDataChange, AddressOf OnAuditLogDataChange
            dataChangeSubscription.Close()
            dataChangeSubscription = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Each audit-log entry goes either to the message queue or directly to the database as a
    ''' software event, depending on m_bEnableMSMQ. Failures are logged per entry and the loop moves
    ''' on to the next one.
    ''' </summary>
    Private Sub OnAuditLogDataChange(o As List(Of Honeywell.ProWatch.Audit.DataModels.AuditLog))
        For Each AuditLogObj In o
            Dim ByteArrayASCII As Byte() = modByteFunctions.StringToByteArrayASCII(AuditLogObj.Key1)
            Dim myASCIISTring As String = "0x" & modByteFunctions.ByteArrayToHexString(ByteArrayASCII, False, -1L, -1L)

            Dim sErr As String = ""
            Try
                If m_bEnableMSMQ Then
                    If Not InsertSoftwareEventObjectIntoMessageQueue(AuditLogObj, sErr, False) Then
                        RaiseLoggedEvent("Failed TypeOf insert software event into queue- " & sErr, LOG_TYPE.CRITICAL)
                    End If
                Else
                    If Not InsertSoftwareEventObjectIntoDatabase(AuditLogObj, LISTS.SOFTWARE_EVENTS, False, sErr, "", False) Then
                        RaiseLoggedEvent("Failed TypeOf insert software event into queue- " & sErr, LOG_TYPE.CRITICAL)
                    End If
                End If
            Catch ex As Exception
                RaiseLoggedEvent("Error during insert software event into queue- " & GetExceptionText(ex, 25), LOG_TYPE.CRITICAL)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns a WHERE fragment that keeps rows with a non-null external_id and, when a prefix is
    ''' set, only ids starting with it. Example: prefix AB gives " external_id IS NOT NULL AND
    ''' external_id LIKE 'AB%' ". The prefix is inserted as-is, so a % or _ in it acts as a
    ''' wildcard.
    ''' </summary>
    Private Function NonNullExternalIDForThisPrefix() As String
        Dim sResult As String = " external_id IS NOT NULL "
        If Me.GetExternalIDPrefix <> "" Then
            sResult &= "AND external_id LIKE '" & Me.GetExternalIDPrefix & "%' "
        End If

        Return sResult
    End Function

End Class
