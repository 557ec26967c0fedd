' Turns Genetec software events into records for the data manager's tables. GenetecMapActivity
' resolves a credential event to a user, badge, door and zones, and returns either a badge
' activity or an occupancy update. Cardholder, credential and access-rule events become either
' fresh records, built by shared update helpers, or tombstones stamped with deleted_at. The owner
' of each record is matched through external_id values built from GetExternalIDPrefix() plus a
' Genetec Guid. A hashtable of RIODevice objects is the shared state behind the start and stop
' helpers for the door-online threads.
Option Explicit On

Imports DataManagerBase
Imports DataManagerBase.modGeneral
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Threading
Imports Microsoft.CSharp
Imports Ralvaria.Utilities
Imports Ralvaria.Forms
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Utilities.Logging
Imports Genetec.Sdk
Imports Genetec.Sdk.Queries
Imports Genetec.Sdk.Entities
Imports Genetec.Sdk.Events
Imports Ralvaria.Models
Imports Ralvaria.Utilities.Logging.Tools

Partial Public Class GenetecDataManager
    Inherits cBaseDataManager

#Region "Declarations"
    ''' <summary>
    ''' Its values are RIODevice objects. When it is Nothing, the start and stop helpers return True
    ''' at once without doing any work.
    ''' </summary>
    Dim m_dictRIODevices As Hashtable

#End Region


#Region "Activity Mapping"

    ''' <summary>
    ''' Maps one credential activity into bd. Skip cases set bd to Nothing and return True. Error
    ''' cases set bd to Nothing and return False. An event with no credential Guids returns False
    ''' and leaves bd as passed in.
    ''' </summary>
    Private Function GenetecMapActivity(se As SerializableActivitySWEvent, ByRef bd As BaseData, Optional ByVal conn As DbConnection = Nothing, Optional ByVal trans As DbTransaction = Nothing) As Boolean
        'Return False to prevent an activity event from writing to the activities table 

        GenetecMapActivity = False
        Dim strJustification As String = ""
        ' True only when this call opened its own connection and transaction. Only then does it
        ' commit, roll back and dispose them. A caller-supplied connection and transaction are
        ' left for the caller to manage.
        Dim bMadeConnection As Boolean = False

        Try
            ' Only the first credential Guid in the event is ever used for the lookups below.
            If se.lCredentialsGuids.Count > 0 Then

                ' Early Return statements inside the Try skip the commit further down. The Finally
                ' block still disposes the transaction and connection this call opened.
                If conn Is Nothing Then
                    conn = g_dbConn.CreateDbConnection
                    conn.Open()
                    bMadeConnection = True

                    trans = conn.BeginTransaction
                End If


                ' Finds the badge owner by the badge external_id, which is the prefix plus the
                ' credential Guid. A missing or NULL user_id becomes -1, so any value below 1
                ' counts as not found.
                Dim iUserID As Integer = NullToInteger(g_dbConn.GetFieldFromField(GetExternalIDPrefix() & se.lCredentialsGuids(0).ToString, "badges", "user_id", "", conn, trans, "external_id", ""), -1)
                If iUserID < 1 Then
                    RaiseLoggedEvent("Failed to find user for software Event.  Credential Guid=" & se.lCredentialsGuids(0).ToString, LOG_TYPE.WARNING)
                    bd = Nothing
                    Return True
                End If

                ' SpecifyKind keeps the ticks unchanged and only clears the UTC or local marking.
                ' The same clock value is then used in the duplicate checks and in the records
                ' built below.
                Dim dtActivityTime As Date = Date.SpecifyKind(se.dtTimestamp, DateTimeKind.Unspecified)
                ' Occupancy mode: the event is skipped if a user_occupancy row for this id already
                ' has a current_zone_timestamp strictly within one second of the event. For
                ' example, an event at 10:00:05.400 matches stamps after 10:00:04.400 and before
                ' 10:00:06.400.
                If m_bUpdateCardholderOccupancy Then
                    Dim lParams As New List(Of DbParameter)
                    lParams.Add(g_dbConn.NewDbParameter("user_id", DbType.Int32, iUserID))
                    lParams.Add(g_dbConn.NewDbParameter("timestamp_before", DbType.DateTime, dtActivityTime.AddSeconds(-1)))
                    lParams.Add(g_dbConn.NewDbParameter("timestamp_after", DbType.DateTime, dtActivityTime.AddSeconds(1)))

                    Dim iCtr As Integer
                    iCtr = g_dbConn.ExecuteScalarQuery("select id from user_occupancy where id=@user_id AND current_zone_timestamp>@timestamp_before AND current_zone_timestamp<@timestamp_after", lParams, "", conn, trans, strJustification)

                    If iCtr > 0 Then
                        bd = Nothing
                        Return True
                    End If

                ElseIf m_bActivitiesFromDM = True Then
                    Dim lParams As New List(Of DbParameter)
                    lParams.Add(g_dbConn.NewDbParameter("user_id", DbType.Int32, iUserID))
                    lParams.Add(g_dbConn.NewDbParameter("timestamp_before", DbType.DateTime, dtActivityTime.AddSeconds(-1)))
                    lParams.Add(g_dbConn.NewDbParameter("timestamp_after", DbType.DateTime, dtActivityTime.AddSeconds(1)))

                    Dim iActivityCtr As Integer
                    iActivityCtr = g_dbConn.ExecuteScalarQuery("select id from badge_activities where user_id=@user_id AND timestamp>@timestamp_before AND timestamp<@timestamp_after", lParams, "", conn, trans, strJustification)

                    If iActivityCtr > 0 Then
                        bd = Nothing
                        Return True
                    End If

                    Dim lParamsTime As New List(Of DbParameter)
                    lParamsTime.Add(g_dbConn.NewDbParameter("timestamp", DbType.String, dtActivityTime.ToLongTimeString))
                    ' This second check passes Nothing for the connection and transaction, so it
                    ' runs outside the transaction held by this call.
                    iActivityCtr = g_dbConn.ExecuteScalarQuery("select id from badge_activities where timestamp = @timestamp", lParamsTime, "", Nothing, Nothing, "")
                    If iActivityCtr > 0 Then
                        bd = Nothing
                        Return True
                    End If
                End If


                Dim iDoorId As Integer = -1
                Dim iExitReaderId As Integer = -1
                Dim iZoneEndId As Integer = -1
                Dim iZoneStartId As Integer = -1

                'This Query will locate a door entity associated with either entry or exit reader based  on access point Guid
                Dim lParamsDoor As New List(Of DbParameter)
                ' The access point Guid, with the prefix added, is matched against the external_id
                ' of both the entry reader and the exit reader of each door.
                lParamsDoor.Add(g_dbConn.NewDbParameter("external", DbType.String, GetExternalIDPrefix() & se.AccessPointGuid))
                Dim strSQLDoor As String = "SELECT d.id as door_id, d.zone_1_id, d.zone_2_id, d.external_entry_reader_id, d.external_exit_reader_id, rExit.external_id as exit_external, rEntry.external_id as entry_external, rExit.id as exit_id, rEntry.id as entry_id " & _
                "FROM doors d " & _
                "LEFT JOIN readers rExit ON d.external_exit_reader_id = rExit.id " & _
                "LEFT JOIN readers rEntry ON d.external_entry_reader_id = rEntry.id " & _
                "WHERE (rExit.external_id = @external Or rEntry.external_id = @external)"
                Dim dtDoor As DataTable = g_dbConn.GetDataTableBySQL(strSQLDoor, lParamsDoor, conn, trans, strJustification)

                If Not dtDoor Is Nothing Then
                    If dtDoor.Rows.Count > 0 Then
                        ' Only the first row is used if several doors share a matching reader.
                        iDoorId = NullToInteger(dtDoor.Rows(0).Item("door_id"), -1)
                        ' A match on the exit reader means movement from zone_2 to zone_1. A match
                        ' on the entry reader means movement from zone_1 to zone_2. In both cases
                        ' the variable holds the id of whichever reader matched. If neither column
                        ' equals the Guid, it stays -1 and nothing is mapped.
                        If NullToString(dtDoor.Rows(0).Item("exit_external"), "") = GetExternalIDPrefix() & se.AccessPointGuid Then

                            iExitReaderId = NullToInteger(dtDoor.Rows(0).Item("exit_id"), -1)
                            iZoneStartId = NullToInteger(dtDoor.Rows(0).Item("zone_2_id"), -1)
                            iZoneEndId = NullToInteger(dtDoor.Rows(0).Item("zone_1_id"), -1)
                        ElseIf NullToString(dtDoor.Rows(0).Item("entry_external"), "") = GetExternalIDPrefix() & se.AccessPointGuid Then

                            iExitReaderId = NullToInteger(dtDoor.Rows(0).Item("entry_id"), -1)
                            iZoneStartId = NullToInteger(dtDoor.Rows(0).Item("zone_1_id"), -1)
                            iZoneEndId = NullToInteger(dtDoor.Rows(0).Item("zone_2_id"), -1)
                        End If

                    Else
                        ' No door is linked to this access point, so the event is skipped quietly
                        ' without a warning.
                        bd = Nothing
                        Return True
                    End If
                Else
                    RaiseLoggedEvent("Failed to get door from access point guid: " & strJustification & vbCrLf & "Access Point GUID:" & se.AccessPointGuid.ToString, LOG_TYPE.WARNING)
                    bd = Nothing
                    Return True
                End If

                ' When no reader matched, the code falls through and returns False, leaving bd as
                ' it was.
                If iExitReaderId > 0 Then

                    Dim lParams As New List(Of DbParameter)
                    lParams.Add(g_dbConn.NewDbParameter("external", DbType.String, GetExternalIDPrefix() & se.lCredentialsGuids(0).ToString))

                    ' Loads the badge and its user, ignoring soft-deleted rows. The name is built
                    ' as "last, first" through SQL string concatenation.
                    Dim strSQL As String = "SELECT b.id as badge_id, b.badge_no, u.id as user_id, u.last_name || ', ' || u.first_name as name, u.external_id as user_external FROM badges b " & _
                            "LEFT JOIN users u ON u.id = b.user_id " & _
                            "WHERE b.external_id = @external AND b.deleted_at IS NULL AND u.deleted_at IS NULL "

                    Dim dt As DataTable = g_dbConn.GetDataTableBySQL(strSQL, lParams, conn, trans, strJustification)

                    If Not dt Is Nothing Then
                        If dt.Rows.Count > 0 Then

                            Dim iBadgeId As Integer = NullToInteger(dt.Rows(0).Item("badge_id"), -1)
                            Dim strBadgeNo As String = NullToString(dt.Rows(0).Item("badge_no"), "")
                            Dim strName As String = NullToString(dt.Rows(0).Item("name"), "")
                            ' RemoveDMPrefix strips the prefix from the stored user external id.
                            ' The prefix is added back where the UserLastZoneData record is built
                            ' below.
                            Dim strUserExternalID As String = RemoveDMPrefix(NullToString(dt.Rows(0).Item("user_external"), ""))

                            If m_bActivitiesFromDM Then
                                Dim ac As New BadgeActivityData
                                ac.timestamp = dtActivityTime
                                ac.badge_id = iBadgeId
                                ac.badge_no = strBadgeNo
                                ac.user_id = iUserID
                                ac.user_name = strName
                                ac.entry_granted = True
                                ac.door_id = iDoorId
                                ac.reader_id = iExitReaderId
                                ac.zone_end_id = iZoneEndId
                                ' An unknown destination zone is normalised to -1, and the record
                                ' is flagged so that occupancy is not updated.
                                If ac.zone_end_id <= 0 Then
                                    ac.zone_end_id = -1
                                    ac.ignore_occupancy_update = True
                                End If
                                ac.zone_start_id = iZoneStartId
                                ac.notes = "External Access Granted"
                                ' Gives the activity a unique key: the prefix, the credential
                                ' Guid, an underscore and the timestamp. FFF drops trailing zeros,
                                ' so 500 milliseconds prints as ".5".
                                ac.external_id = GetExternalIDPrefix() & se.lCredentialsGuids(0).ToString & "_" & Format(dtActivityTime, "yyyy-MM-dd HH:mm:ss.FFF")

                                bd = ac
                                GenetecMapActivity = True


                            ElseIf m_bUpdateCardholderOccupancy Then
                                ' An occupancy record is produced only when the destination zone
                                ' is known. Otherwise bd is Nothing but the function still returns
                                ' True.
                                If iZoneEndId > 0 Then
                                    Dim ac As New UserLastZoneData
                                    ac.external_id = GetExternalIDPrefix() & strUserExternalID
                                    ac.current_zone_id = iZoneEndId
                                    ac.current_zone_timestamp = dtActivityTime
                                    ac.last_seen_timestamp = dtActivityTime

                                    bd = ac
                                Else
                                    bd = Nothing
                                End If


                                GenetecMapActivity = True

                            End If

                        Else
                            RaiseLoggedEvent("User not found in genetec Activity", LOG_TYPE.WARNING)

                            bd = Nothing
                            Return True
                        End If
                    Else
                        ' A Nothing table means the query itself failed, unlike an empty result.
                        ' This is logged as an error and returns False.
                        RaiseLoggedEvent("Failed to get user data from activity: " & strJustification, LOG_TYPE.ERROR)
                        bd = Nothing
                        Return False
                    End If
                End If
            End If

            If bMadeConnection Then trans.Commit()
        Catch ex As Exception
            ' Rollback only happens when this call began the transaction. A caller's transaction
            ' is left for the caller to roll back.
            If bMadeConnection AndAlso Not trans Is Nothing Then
                trans.Rollback()
            End If
            RaiseLoggedEvent("Error mapping activity from software event: " & ex.Message, LOG_TYPE.ERROR)
            bd = Nothing
            Return False
        Finally

            If bMadeConnection Then

                If Not trans Is Nothing Then
                    trans.Dispose()
                    trans = Nothing
                End If
                If Not conn Is Nothing Then
                    If (conn.State <> ConnectionState.Closed) Then
                        conn.Close()
                    End If

                    conn.Dispose()
                    conn = Nothing
                End If
            End If

        End Try

        Return GenetecMapActivity

    End Function

#End Region

#Region "Update Tables from software Events"


    ''' <summary>
    ''' Turns a cardholder event into the records appended to lDataReturned. Add or update goes
    ''' through GenetecUpdateUsersFromList. Delete produces tombstones for the user, its group
    ''' memberships and its pictures.
    ''' </summary>
    Private Function GenetecProcessCardholderSoftwareEvent(se As SerializableEntitySWEvent, ByRef lDataReturned As List(Of BaseData), conn As DbConnection, trans As DbTransaction) As Boolean
        'Return the Parent and Joined tables
        GenetecProcessCardholderSoftwareEvent = False
        Dim strJustification As String = ""
        If se Is Nothing Then
            RaiseLoggedEvent("Failed to map Cardholder.  Cardholder is nothing.", LOG_TYPE.ERROR)
            Return False
        End If

        If se.bAddOrUpdate = True Then

            ' The custom-field service is read from the system configuration entity and passed to
            ' the user update so that custom fields can be mapped.
            Dim cfs As Entities.CustomFields.ICustomFieldService = CType(_sdk.GetEntity(SystemConfiguration.SystemConfigurationGuid), SystemConfiguration).CustomFieldService

            'Map the card holder
            Dim ids As New List(Of Guid)
            ids.Add(se.guid)

            Dim lGroupsUsers As New List(Of BaseData)
            Dim lCardholders As New List(Of BaseData)
            Dim lCardholderUpdates As New List(Of BaseData)
            Dim lRemovedUsers As New List(Of BaseData)
            Dim lAccessRuleUpdates As New List(Of BaseData)
            ' A single-Guid list is passed, so the shared batch routine handles just this one
            ' cardholder.
            GenetecProcessCardholderSoftwareEvent = GenetecUpdateUsersFromList(ids, cfs, False, lCardholders, lCardholderUpdates, lGroupsUsers, lAccessRuleUpdates, lRemovedUsers, True, conn, trans)
            If GenetecProcessCardholderSoftwareEvent Then
                ' Results are appended only on success, in this order: cardholders, access-rule
                ' updates, cardholder updates, group users, removed users.
                If Not lCardholders Is Nothing Then If lCardholders.Count > 0 Then lDataReturned.AddRange(lCardholders)
                If Not lAccessRuleUpdates Is Nothing Then If lAccessRuleUpdates.Count > 0 Then lDataReturned.AddRange(lAccessRuleUpdates)
                If Not lCardholderUpdates Is Nothing Then If lCardholderUpdates.Count > 0 Then lDataReturned.AddRange(lCardholderUpdates)
                If Not lGroupsUsers Is Nothing Then If lGroupsUsers.Count > 0 Then lDataReturned.AddRange(lGroupsUsers)
                If Not lRemovedUsers Is Nothing Then If lRemovedUsers.Count > 0 Then lDataReturned.AddRange(lRemovedUsers)
            End If

        Else
            'Deleted Function Needs to Return GroupUsers deleted, PictureUsers Deleted, and User Deleted
            Dim lDeleteGroupUsers As New List(Of BaseData)
            Dim lDeletePicureUsers As New List(Of BaseData)

            ' Tombstone for the user. It is keyed by the prefixed cardholder Guid and stamped with
            ' the current UTC time.
            Dim u As New UserData
            u.external_id = GetExternalIDPrefix() & se.guid.ToString
            u.deleted_at = Date.UtcNow
            lDataReturned.Add(u)

            Dim lParamsGroupusers As New List(Of DbParameter)
            ' groups_users rows are tied to the cardholder through external_data, not external_id.
            ' Each matching row's own external_id becomes a GroupUserData tombstone.
            lParamsGroupusers.Add(g_dbConn.NewDbParameter("external_data", DbType.String, GetExternalIDPrefix() + se.guid.ToString))
            Dim groupusersText As String = "SELECT external_id FROM groups_users where external_id IS NOT NULL AND external_data = @external_data"
            Dim dtGroupusers As DataTable = g_dbConn.GetDataTableBySQL(groupusersText, lParamsGroupusers, conn, trans, strJustification)
            Dim dstGroupusers As DataRowCollection = Nothing
            If Not dtGroupusers Is Nothing Then dstGroupusers = dtGroupusers.Rows

            If Not dstGroupusers Is Nothing AndAlso dstGroupusers.Count > 0 Then
                For Each groupusersRow As DataRow In dstGroupusers
                    Dim g As New GroupUserData
                    g.external_id = CStr(groupusersRow("external_id"))
                    g.deleted_at = Date.UtcNow
                    Dim groupuser As BaseData = g
                    lDataReturned.Add(groupuser)
                Next
            End If

            Dim lParamsPictures As New List(Of DbParameter)
            ' Pictures share the cardholder's prefixed Guid as their external_id. Each match
            ' becomes a PictureData tombstone with the same UTC deletion time.
            lParamsPictures.Add(g_dbConn.NewDbParameter("external_id", DbType.String, GetExternalIDPrefix() + se.guid.ToString))
            Dim picturesText As String = "SELECT external_id FROM pictures where external_id IS NOT NULL AND external_id = @external_id"
            Dim dtPictures As DataTable = g_dbConn.GetDataTableBySQL(picturesText, lParamsPictures, conn, trans, strJustification)
            Dim dstPictures As DataRowCollection = Nothing
            If Not dtPictures Is Nothing Then dstPictures = dtPictures.Rows
            If Not dstPictures Is Nothing AndAlso dstPictures.Count > 0 Then
                For Each picturesRow As DataRow In dstPictures
                    Dim p As New PictureData
                    p.external_id = CStr(picturesRow("external_id"))
                    p.deleted_at = Date.UtcNow
                    Dim picture As BaseData = p
                    lDataReturned.Add(picture)
                Next
            End If

            ' The delete branch always returns True. Failed lookups simply add no extra
            ' tombstones.
            Return True
        End If


    End Function

    ''' <summary>
    ''' Add or update runs the credential through the generic entity updater, with GenetecMapBadge
    ''' as the mapper. Delete emits a single BadgeData tombstone keyed by the prefixed credential
    ''' Guid.
    ''' </summary>
    Private Function HandleCardSoftwareEvent(se As SerializableEntitySWEvent, ByRef lDataReturned As List(Of BaseData), ByVal conn As DbConnection, trans As DbTransaction) As Boolean

        HandleCardSoftwareEvent = False
        If se Is Nothing Then
            RaiseLoggedEvent("Failed to map Card.  Card is nothing.", LOG_TYPE.ERROR)
            Return False
        End If

        Dim entities As New List(Of Guid)
        entities.Add(se.guid)

        If se.bAddOrUpdate Then
            ' Targets the badges table for EntityType.Credential. The badge-updated and
            ' badge-removed callbacks are passed through, and mapped records go into
            ' lDataReturned.
            HandleCardSoftwareEvent = UpdateGenericGenetecTableFromListOfEntityGuids(Genetec.Sdk.EntityType.Credential, entities, "badges", Nothing, Nothing, Nothing, Nothing, Nothing, AddressOf GenetecMapBadge, Nothing, AddressOf RaiseBadgesUpdated, AddressOf RaiseBadgesRemoved, False, True, lDataReturned, conn, trans)
        Else
            Dim lGroupUserchanges As New List(Of BaseData)

            For Each gid As Guid In entities
                Dim group As New BadgeData
                group.external_id = GetExternalIDPrefix() & gid.ToString
                group.deleted_at = Date.UtcNow
                lGroupUserchanges.Add(group)
            Next

            If lGroupUserchanges.Count > 0 Then
                lDataReturned.AddRange(lGroupUserchanges)
            End If

        End If


    End Function

    ''' <summary>
    ''' Access-rule events. When cardholder Guids are attached, membership changes are applied
    ''' through GenetecAddRemoveGroupUser. Without them, the rule goes through the generic
    ''' groups_users updater. Delete emits GroupUserData tombstones.
    ''' </summary>
    Private Function HandleAccessRuleEvent(se As SerializableAccessLevelEntitySWEvent, ByRef lDataReturned As List(Of BaseData), ByVal conn As DbConnection, trans As DbTransaction) As Boolean
        'Catch the delete event
        HandleAccessRuleEvent = False

        If se Is Nothing Then
            RaiseLoggedEvent("Failed to map Cardholder.  Cardholder is nothing.", LOG_TYPE.ERROR)
            Return False
        End If
        If se.bAddOrUpdate Then

            Dim lGroupUserchanges As New List(Of BaseData)
            Dim lGroupUsersRemoved As New List(Of BaseData)

            If se.lcardholderGuids.Count() > 0 Then
                Try

                    Dim accessRule As AccessRule
                    ' A privilege failure is recognised by its message text, logged as a warning
                    ' and returned as False. Any other error is rethrown to the outer handler.
                    Try
                        accessRule = CType(_sdk.GetEntity(se.guid), Genetec.Sdk.Entities.AccessRule)
                    Catch ex As Exception
                        If ex.Message.Contains("sufficient privileges") Then
                            RaiseLoggedEvent("Found Access Rule that Genetec User does not have access to. Skipping Guid- " & se.guid.ToString, LOG_TYPE.WARNING)
                            Return False
                        Else
                            Throw ex
                        End If
                    End Try

                    ' Fills the two lists with added and removed group-user records for the listed
                    ' cardholders. Both lists are then appended, additions first.
                    GenetecAddRemoveGroupUser(accessRule, conn, trans, se.lcardholderGuids, lGroupUserchanges, lGroupUsersRemoved)

                    If lGroupUserchanges.Count > 0 Then lDataReturned.AddRange(lGroupUserchanges)
                    If lGroupUsersRemoved.Count > 0 Then lDataReturned.AddRange(lGroupUsersRemoved)

                    HandleAccessRuleEvent = True
                Catch ex As Exception
                    ' GetExceptionText is called with 25, and the result is logged as an error.
                    ' The function then returns False, and nothing from this event is appended.
                    RaiseLoggedEvent("Error : " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
                    HandleAccessRuleEvent = False
                    Return HandleAccessRuleEvent
                End Try
            Else
                'Add a new group
                Dim entities As New List(Of Guid)
                entities.Add(se.guid)
                ' Uses EntityType.AccessRule with GenetecMapGroupUser as the mapper, writing into
                ' the local list before copying its contents to lDataReturned.
                HandleAccessRuleEvent = UpdateGenericGenetecTableFromListOfEntityGuids(Genetec.Sdk.EntityType.AccessRule, entities, "groups_users", Nothing, Nothing, Nothing, AddressOf GenetecMapGroupUser, Nothing, Nothing, Nothing, AddressOf RaiseGroupsUsersUpdated, AddressOf RaiseGroupsUsersRemoved, False, True, lGroupUserchanges, conn, trans)
                If lGroupUserchanges.Count > 0 Then lDataReturned.AddRange(lGroupUserchanges)
            End If
        Else
            'Delete the parent and GroupUsers associated with the AccessRules
            Dim lGroupUserchanges As New List(Of BaseData)

            ' Tombstones are keyed by the prefixed Guids in lcredentialGuids, not by the rule's
            ' own Guid.
            For Each gid As Guid In se.lcredentialGuids
                Dim group As New GroupUserData
                group.external_id = GetExternalIDPrefix() & gid.ToString
                group.deleted_at = Date.UtcNow
                lGroupUserchanges.Add(group)
            Next

            If lGroupUserchanges.Count > 0 Then
                lDataReturned.AddRange(lGroupUserchanges)
            End If

            Return True

        End If

    End Function

    ''' <summary>
    ''' Asks each RIODevice to stop its door-online thread. Each failed stop is logged with that
    ''' device's server, and the loop goes on to the remaining devices.
    ''' </summary>
    Private Function KillDoorOnlineThreads() As Boolean
        KillDoorOnlineThreads = False
        If m_dictRIODevices Is Nothing Then Return True

        For Each oDevice As RIODevice In m_dictRIODevices.Values
            If Not oDevice Is Nothing Then
                KillDoorOnlineThreads = oDevice.StopDoorOnlineThread
                If Not KillDoorOnlineThreads Then RaiseLoggedEvent("Failed to kill Auth Thread for RIO Device: " & oDevice.Server, LOG_TYPE.ERROR)
            End If
        Next

    End Function

    ''' <summary>
    ''' Applies the timeout to each device before starting its door-online thread. strJustification
    ''' is shared across devices, and it is logged with the server name whenever a start fails.
    ''' </summary>
    Private Function StartDoorOnlineThreads(ByVal timeout As Integer) As Boolean

        StartDoorOnlineThreads = False
        Dim strJustification As String = ""
        If m_dictRIODevices Is Nothing Then Return True

        For Each oDevice As RIODevice In m_dictRIODevices.Values
            If Not oDevice Is Nothing Then

                oDevice.SetTimeout(timeout)
                StartDoorOnlineThreads = oDevice.StartDoorOnlineThread(strJustification)
                If Not StartDoorOnlineThreads Then RaiseLoggedEvent("Failed to start Auth Thread for RIO Device: " & oDevice.Server & " with error: " & strJustification, LOG_TYPE.ERROR)
            End If
        Next

    End Function

#End Region

    Public Function AcceptAllCertifications(sender As Object, certification As Security.Cryptography.X509Certificates.X509Certificate, chain As Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As Net.Security.SslPolicyErrors) As Boolean
        ' Certificate validation callback that accepts a certificate only when SslPolicyErrors is
        ' None.
        Return sslPolicyErrors = Net.Security.SslPolicyErrors.None
    End Function

    Public Function RejectUnsignedCertifications(sender As Object, certification As Security.Cryptography.X509Certificates.X509Certificate, chain As Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As Net.Security.SslPolicyErrors) As Boolean
        ' Validation callback that refuses every certificate, whatever its policy errors.
        Return False
    End Function


End Class
