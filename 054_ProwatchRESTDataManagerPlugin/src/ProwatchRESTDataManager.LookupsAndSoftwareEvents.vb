' Resolves records from the remote REST API into local database rows and turns queued software
' events into data to save. The lookup helpers prepend the external ID prefix and cache local IDs
' of users, groups and badge types in shared dictionaries, so repeated events skip database round
' trips. Card events go through RunSoftwareEventforProwatch, which finds the cardholder, reader
' and door and emits a badge activity or a user-last-zone record. Audit-log events go through
' RunAuditLogEventForProwatch, which stamps removals or re-downloads cardholders and badges.
' Events are stored as base64 of DataContractSerializer XML and read back by checking the root
' element name.
#Region "Imports"

Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Data.Common
Imports API_Library.XPE
Imports DataManagerBase
Imports Honeywell.ProWatch.Audit.DataModels
Imports HoneywellAccess.ProWatch.PWCommon
Imports HoneywellAccess.ProWatch.PWDataModel.DataContracts
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities

#End Region

Partial Public Class ProwatchRESTDataManager
    Inherits cBaseDataManager

#Region "Local Variables"
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Returns the largest non-null sField value among non-deleted rows of sTable that carry an
    ''' external ID for this prefix, as text. The result is an empty string when the query gives
    ''' Nothing, does not give exactly one row, or the maximum is null because no row qualifies.
    ''' </summary>
    Private Function GetTableLastUpdated(sTable As String, sField As String) As String
        Dim sRet As String = ""
        Dim lstRows As DataRowCollection = g_dbConn.GetDataRowsBySQL(String.Format("SELECT MAX(" & sField & ") as this_value from " & sTable & " where " & NonNullExternalIDForThisPrefix() & " AND  deleted_at is NULL AND (" & sField & " IS NOT NULL)"))
        If lstRows IsNot Nothing Then
            If lstRows.Count = 1 Then
                sRet = NullToString(lstRows(0)(0), "")
            End If
        End If
        Return sRet
    End Function

    ''' <summary>
    ''' Maps a cardholder's external ID to the local users.id, or -1 when it is unknown. The prefix
    ''' is added before the cache check, so cache keys have the same form as stored external_id
    ''' values: with prefix P and ID 42 the key is P42. Only positive IDs are cached, so a miss is
    ''' queried again on the next call and finds a user that has been inserted since.
    ''' </summary>
    Private Function LookupXPEUser(sExternalID As String, conn As DbConnection, trans As DbTransaction) As Integer
        Dim lRet As Integer = -1

        sExternalID = GetExternalIDPrefix() & sExternalID

        If m_dicUserLookup.ContainsKey(sExternalID) Then
            lRet = m_dicUserLookup(sExternalID)
        Else
            Dim lID As Integer = g_dbConn.GetIDFromField(sExternalID, "users", "external_id", -1, True, conn, trans)

            If lID > 0 Then
                m_dicUserLookup(sExternalID) = lID
                lRet = lID
            Else
                lRet = -1
            End If
        End If

        Return lRet
    End Function

    ''' <summary>
    ''' Same cache-then-query pattern as LookupXPEUser, against the groups table and
    ''' m_dicGroupLookup; misses return -1 and are not cached.
    ''' </summary>
    Private Function LookupXPEGroup(sExternalID As String, conn As DbConnection, trans As DbTransaction) As Integer
        Dim lRet As Integer = -1

        sExternalID = GetExternalIDPrefix() & sExternalID
        If m_dicGroupLookup.ContainsKey(sExternalID) Then
            lRet = m_dicGroupLookup(sExternalID)
        Else
            Dim lID As Integer = g_dbConn.GetIDFromField(sExternalID, "groups", "external_id", -1, True, conn, trans)

            If lID > 0 Then
                m_dicGroupLookup(sExternalID) = lID
                lRet = lID
            Else
                lRet = -1
            End If
        End If

        Return lRet
    End Function

    ''' <summary>
    ''' Same cache-then-query pattern for badge types, using m_dicBadgeTypes; the query runs on the
    ''' caller's connection and transaction.
    ''' </summary>
    Private Function LookupXPEBadgeType(sExternalID As String, conn As DbConnection, trans As DbTransaction) As Integer
        Dim lRet As Integer = -1
        sExternalID = GetExternalIDPrefix() & sExternalID
        If m_dicBadgeTypes.ContainsKey(sExternalID) Then
            lRet = m_dicBadgeTypes(sExternalID)
        Else
            Dim lID As Integer = g_dbConn.GetIDFromField(sExternalID, "badge_types", "external_id", -1, True, conn, trans)

            If lID > 0 Then
                m_dicBadgeTypes(sExternalID) = lID
                lRet = lID
            Else
                lRet = -1
            End If
        End If

        Return lRet
    End Function

    ''' <summary>
    ''' Fetches each badge again by its external_id from /badges/cards/, maps it, and appends it to
    ''' lstOut only when its owner resolves to a local user. Badges whose fetch or mapping yields
    ''' Nothing, or whose owner is not yet local, are dropped without logging.
    ''' </summary>
    Private Sub AddMissingOrUpdatedBadge(lstBadges As List(Of BaseData), ByRef lstOut As List(Of BaseData), conn As DbConnection, trans As DbTransaction, bRemoveDeleted As Boolean)
        Dim lstRet As List(Of BaseData) = New List(Of BaseData)
        RaiseLoggedEvent("Downloading Missing/Updated Cards info for " & lstBadges.Count & " Cards", LOG_TYPE.VERBOSE)
        For Each badge In lstBadges

            Dim url As String = "/badges/cards/" & badge.external_id
            url = GetPathWithODataParams(url)

            ' OData parameters are appended to the path before the call, so the request carries
            ' the same query options as other API reads.
            Dim o As JObject = GetAPIDataAsObject(url)

            If (o IsNot Nothing) Then
                Dim bdTemp As BadgeData = CType(MapBadge(o), BadgeData)
                If bdTemp IsNot Nothing Then
                    ' The mapped badge's external_data holds the cardholder's external ID, which
                    ' LookupXPEUser turns into the local user_id; -1 means the owner is unknown.
                    bdTemp.user_id = LookupXPEUser(bdTemp.external_data, conn, trans)
                    If bdTemp.user_id <> -1 Then
                        lstOut.Add(bdTemp)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Downloads cardholders by ID and appends their users, pictures, badges and group memberships
    ''' to lstOut, then fills in group and badge type IDs. When bRemoveDeleted is set and every
    ''' download and mapping succeeded, the records returned by GetDeletedRecords for each table and
    ''' the downloaded lists are raised as removed.
    ''' </summary>
    Private Sub AddMissingCardholders(lstUserIDs As List(Of String), ByRef lstOut As List(Of BaseData), conn As DbConnection, trans As DbTransaction, bRemoveDeleted As Boolean, Optional bUpdatePictureToo As Boolean = True)
        If lstUserIDs.Count > 0 Then
            ' Distinct stops a cardholder listed twice from being downloaded and added twice.
            lstUserIDs = lstUserIDs.Distinct().ToList()
        End If

        Dim bRet As Boolean = True

        Dim htCompanies As Hashtable = Nothing

        Dim lstDeletedGroupsUsers As New List(Of BaseData)
        Dim lstDeletedBadge As New List(Of BaseData)
        Dim lstDeletedUsers As New List(Of BaseData)
        RaiseLoggedEvent("Downloading Missing Cardholder info for " & lstUserIDs.Count & " Users", LOG_TYPE.VERBOSE)

        Dim connCompanies As DbConnection = Nothing
        Try
            ' The company mapping is read on its own short-lived connection, not the caller's
            ' transaction. If it fails, htCompanies stays Nothing and bRet becomes False:
            ' downloads still run, but the removal pass at the end is skipped.
            connCompanies = g_dbConn.CreateDbConnection()
            connCompanies.Open()
            htCompanies = GetTableMappingsIntoHashTable("companies", "external_id", False, connCompanies)
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get Company Mapping " & ex.Message, LOG_TYPE.ERROR)
        Finally
            If connCompanies IsNot Nothing Then
                If connCompanies.State <> ConnectionState.Closed Then
                    connCompanies.Close()
                    connCompanies.Dispose()
                End If
                connCompanies = Nothing
            End If
        End Try

        Dim iCount As Integer = 0
        ' BadgeID holds a cardholder ID from lstUserIDs and is used to build the per-cardholder
        ' URL.
        For Each BadgeID In lstUserIDs
            iCount += 1

            RaiseLoggedEvent("Getting Cardholder info for BadgeID: " & BadgeID & " " & iCount & "/" & lstUserIDs.Count, LOG_TYPE.DEBUG)
            Dim url As String = "/badges/" & BadgeID & "/true"
            Dim arr As JArray = GetAPIDataAsArray(url)
            If arr IsNot Nothing AndAlso arr.Count > 0 Then
                Dim lstBaseData As New List(Of BaseData)
                Dim lstSelectedBadges As New List(Of BaseData)
                Dim lstDeletedBadges As New List(Of BaseData)
                Dim lstUsers As New List(Of BaseData)
                Dim lstPictures As New List(Of BaseData)
                Dim lstBadges As New List(Of BaseData)
                Dim lstGroupsUsers As New List(Of BaseData)

                For Each Row As JObject In arr
                    ' A row that fails to map marks the whole run as failed but does not stop the
                    ' other rows from being added.
                    If MapSingleProwatchBadge(Row, lstUsers, lstDeletedBadges, lstPictures, lstBadges, lstBaseData, lstSelectedBadges, lstGroupsUsers, True, bUpdatePictureToo, htCompanies) = False Then
                        bRet = False
                    End If
                Next

                If lstUsers.Count > 0 Then
                    ' The removal candidates are gathered only when bRemoveDeleted is set; the
                    ' records go to lstOut either way.
                    If bRemoveDeleted Then
                        lstDeletedUsers.AddRange(lstUsers)
                    End If
                    lstOut.AddRange(lstUsers)
                End If

                If lstPictures.Count > 0 Then
                    lstOut.AddRange(lstPictures)
                End If

                If lstBadges.Count > 0 Then
                    If bRemoveDeleted Then
                        lstDeletedBadge.AddRange(lstBadges)
                    End If
                    lstOut.AddRange(lstBadges)
                End If

                If lstGroupsUsers.Count > 0 Then
                    If bRemoveDeleted Then
                        lstDeletedGroupsUsers.AddRange(lstGroupsUsers)
                    End If
                    lstOut.AddRange(lstGroupsUsers)
                End If

                ' Group and badge type IDs are filled in after the lists are added to lstOut.
                ' These lookups use the caller's connection and transaction, not the company
                ' connection.
                If lstGroupsUsers.Count > 0 Then
                    For Each bd As GroupUserData In lstGroupsUsers
                        bd.group_id = LookupXPEGroup(bd.external_data_2, conn, trans)
                    Next
                End If

                If lstBadges IsNot Nothing Then
                    For Each bd As BadgeData In lstBadges
                        If bd IsNot Nothing Then
                            bd.badge_type_id = LookupXPEBadgeType(bd.external_data_2, conn, trans)
                        End If
                    Next
                End If
            Else
                ' An empty or failed response counts as a failure, which blocks the removal pass
                ' for the whole batch.
                RaiseLoggedEvent("Error Result: No Badges Found", LOG_TYPE.ERROR)
                bRet = False
            End If
        Next

        If bRemoveDeleted Then
            ' A single failed cardholder skips all three removal checks, so records are never
            ' marked removed on the basis of a partial download.
            If bRet = True Then
                Dim lst As List(Of BaseData) = GetDeletedRecords("users", lstDeletedUsers, True)
                If lst.Count > 0 Then
                    RaiseUsersRemoved(lst)
                End If

                lst = GetDeletedRecords("badges", lstDeletedBadge, True)
                If lst.Count > 0 Then
                    RaiseBadgesRemoved(lst)
                End If

                lst = GetDeletedRecords("groups_users", lstDeletedGroupsUsers, True)
                If lst.Count > 0 Then
                    RaiseGroupsUsersRemoved(lst)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Needs activity or occupancy processing enabled. Resolves the cardholder, reader and door,
    ''' converts the event time to UTC in the reader's time zone, and adds one BadgeActivityData or
    ''' UserLastZoneData to lst. The result is False unless a record is added, the event is a known
    ''' duplicate, or no reader matches. Any exception, for example an unknown time zone ID, is
    ''' logged and gives False.
    ''' </summary>
    Private Function RunSoftwareEventforProwatch(obj As Object, conn As DbConnection, trans As DbTransaction, ByRef lst As List(Of BaseData), ByRef sErr As String) As Boolean
        Try
            If m_bPullOccupancy = False AndAlso m_bActivitiesFromDM = False Then
                sErr = "Activity or Occupancy Processing is required for software events."
                Return False
            End If

            Dim event1 As PwEvent = CType(obj, PwEvent)

            Dim ulz As UserLastZoneData = New UserLastZoneData
            Dim sCardholderID As String = ""
            ' The badge ID carried by the event is preferred; the database lookup below runs only
            ' when it is missing.
            If event1.Badge IsNot Nothing AndAlso String.IsNullOrEmpty(event1.Badge.BadgeID) = False Then
                sCardholderID = event1.Badge.BadgeID
            End If

            If String.IsNullOrEmpty(sCardholderID) Then
                'Look it up
                Dim lstParams As New List(Of DbParameter)
                ' Fallback: finds the cardholder through a non-deleted, externally synced badge
                ' with this card number, whose external_data holds the cardholder ID. Only the
                ' first row is read.
                Dim sql As String = "SELECT external_data from badges where badges.badge_no=@badge_no AND deleted_at IS NULL and external_id IS NOT NULL"
                lstParams.Add(g_dbConn.NewDbParameter("badge_no", DbType.String, event1.Card.CardNumber))

                Using cm As DbCommand = g_dbConn.NewDbCommand(sql, conn, trans)
                    'Populate Parameters
                    cm.Parameters.AddRange(lstParams.ToArray)

                    'Execute SQL
                    Using rd As DbDataReader = cm.ExecuteReader

                        'Parse Results
                        If rd.Read() Then
                            sCardholderID = NullToString(rd("external_data"), "")
                        End If
                    End Using
                End Using
            End If

            If String.IsNullOrEmpty(sCardholderID) Then
                sErr = "Pw.Badge is empty"
                Return False
            End If

            Dim lUserID As Integer = -1
            ' For an unknown cardholder, the cardholder's records are downloaded into lst so they
            ' are saved, and the event returns False without writing activity or occupancy.
            lUserID = LookupXPEUser(sCardholderID, conn, trans)
            If lUserID < 0 Then
                If String.IsNullOrEmpty(sCardholderID) = False Then
                    AddMissingCardholders(New List(Of String) From {sCardholderID}, lst, conn, trans, False)
                End If
                Return False
            Else
                ulz.id = lUserID
                ' The external ID is stored with the prefix, in the same form as the lookup cache
                ' keys.
                ulz.external_id = GetExternalIDPrefix() & sCardholderID
            End If

            Dim hardwareID As String = event1.HardwareID
            Dim doorname As String = ""
            Dim iDoorID As Integer = -1

            'Look Up Reader
            Dim pReader As New List(Of DbParameter) From {
                g_dbConn.NewDbParameter("hardware_id", DbType.String, hardwareID)
            }

            ' The reader is matched by external_data equal to the event's hardware ID; when
            ' several match, the first row is used.
            Dim dtReader As DataTable = g_dbConn.GetDataTableBySQL("SELECT * from readers where deleted_at IS NULL AND (external_data = @hardware_id) ", pReader, conn, trans, sErr)

            If dtReader Is Nothing Then
                RaiseLoggedEvent("Error Pulling Reader for Event: " & sErr, LOG_TYPE.ERROR)
                sErr = "Error Pulling Reader for Event: " & sErr
                Return False
            ElseIf dtReader.Rows.Count = 0 Then
                RaiseLoggedEvent("No Reader Found for Event" & vbCrLf & EventHelper.EventToString(event1), LOG_TYPE.DEBUG)
                sErr = "No Reader Found for Event" & vbCrLf & EventHelper.EventToString(event1)
                Return True
            ElseIf dtReader.Rows.Count > 1 Then
                'Grab First Reader
            End If

            Dim lReaderID As Integer = NullToInteger(dtReader(0)("id"))

            'Look Up Door
            Dim bIgnoreOccupancy As Boolean = False

            Dim pDoor As New List(Of DbParameter) From {
                    g_dbConn.NewDbParameter("hardware_id", DbType.String, hardwareID)
                }
            ' A door matches when either its external_data or its paired_external_data equals the
            ' hardware ID.
            Dim dtDoor As DataTable = g_dbConn.GetDataTableBySQL("SELECT * from doors where 
deleted_at IS NULL AND ((external_data = @hardware_id) OR (paired_external_data IS NOT NULL AND paired_external_data=@hardware_id))", pDoor, conn, trans, sErr)
            If dtDoor Is Nothing Then
                RaiseLoggedEvent("Error Pulling Door for Event: " & sErr, LOG_TYPE.ERROR)
                Return False
            ElseIf dtDoor.Rows.Count = 0 Then
                ' Fallback: doors whose external entry or exit reader ID equals the local reader
                ' ID found above.
                Dim pDoorReader As New List(Of DbParameter) From {
                    g_dbConn.NewDbParameter("entry_reader_id", DbType.Int32, lReaderID),
                    g_dbConn.NewDbParameter("exit_reader_id", DbType.Int32, lReaderID)
                }
                dtDoor = g_dbConn.GetDataTableBySQL("SELECT * from doors where deleted_at IS NULL AND (external_entry_reader_id=@entry_reader_id OR external_exit_reader_id=@exit_reader_id)", pDoorReader, conn, trans, sErr)
                If dtDoor Is Nothing Then
                    RaiseLoggedEvent("Error Pulling Door based on external reader_id for Event: " & sErr, LOG_TYPE.ERROR)
                    Return False
                ElseIf dtDoor.Rows.Count = 0 Then
                    If m_bPullOccupancy = False Then
                        RaiseLoggedEvent("Can't Retrieve Door for Event: " & sErr, LOG_TYPE.DEBUG)
                    End If
                    ' With no door, processing continues: the door ID stays -1 and the records are
                    ' flagged to ignore the occupancy update.
                    bIgnoreOccupancy = True
                Else
                    RaiseLoggedEvent("External Reader is Mapped to Local Door", LOG_TYPE.DEBUG)
                    'dtDoor.Rows.Count should be 1
                End If
            ElseIf dtDoor.Rows.Count > 1 Then
                'dtDoor.Rows.Count should be 1  -- if more then 1 the first one is selected here
            End If

            If bIgnoreOccupancy = False Then
                iDoorID = NullToInteger(dtDoor(0)("id"))

                ' Direction follows which side matched. For a door with external_data A and
                ' paired_external_data B, an event from B moves the user to zone_1_id, and one
                ' from A, or one matched through the reader fallback, moves them to zone_2_id.
                If hardwareID = NullToString(dtDoor(0)("paired_external_data"), "") Then
                    ulz.current_zone_id = NullToInteger(dtDoor(0)("zone_1_id"))
                Else
                    ulz.current_zone_id = NullToInteger(dtDoor(0)("zone_2_id"))
                End If
                doorname = NullToString(dtDoor(0)("name"))
            Else
                ulz.ignore_occupancy_update = True
            End If

            Dim readername As String = NullToString(dtReader(0)("name"))
            Dim dtEventDate As Date = event1.EventDate
            Dim sTimeZone As String = NullToString(dtReader(0)("timezone_info"))
            ' A reader without timezone_info uses the local machine's zone. FindSystemTimeZoneById
            ' throws for an unknown ID, which the Catch turns into False.
            If String.IsNullOrEmpty(sTimeZone) Then
                sTimeZone = TimeZoneInfo.Local.Id
            End If

            Dim tz As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(sTimeZone)
            ' The event time is read as wall-clock time in the reader's zone: 09:00 in a zone at
            ' UTC-5 becomes 14:00 UTC. ConvertTimeToUtc throws when the date's Kind does not agree
            ' with tz.
            dtEventDate = TimeZoneInfo.ConvertTimeToUtc(dtEventDate, tz)
            ' The zone timestamp is set only when a zone was resolved, so an event without a door
            ' does not touch it.
            If ulz.current_zone_id > 0 Then ulz.current_zone_timestamp = dtEventDate

            ulz.last_seen_reader_id = lReaderID
            ulz.last_seen_timestamp = dtEventDate

            ' Activities take precedence: when both options are on, only the badge activity is
            ' added, not the user-last-zone record.
            If m_bActivitiesFromDM Then
                'Write Any Activity
                If String.IsNullOrEmpty(ulz.external_id) = False Then
                    Dim ba As New BadgeActivityData
                    Dim lBadgeID As Integer = -1
                    Dim sBadgeNo As String = ""
                    ' badge_id stays -1 when the event has no card or no local badge has that card
                    ' number.
                    If event1.Card IsNot Nothing Then
                        sBadgeNo = event1.Card.CardNumber
                        'see if we can find a badge for more complete data
                        lBadgeID = g_dbConn.GetIDFromField(event1.Card.CardNumber, "badges", "badge_no", -1, False, conn, trans)
                    End If
                    If String.IsNullOrEmpty(sBadgeNo) = False Then
                        Dim lstParams As New List(Of DbParameter)
                        lstParams.Add(g_dbConn.NewDbParameter("badge_no", DbType.String, sBadgeNo))
                        ' An activity with no external_id, the same badge number and the same
                        ' timestamp counts as already loaded, so the event returns True without
                        ' adding a second row. The timestamp is compared as text built from
                        ' the event time, and the FFFFFFF pattern drops trailing zero
                        ' fractions to match the stored value.
                        Dim lID As Integer = g_dbConn.ExecuteScalarQuery("select id from badge_activities where external_id IS NULL AND badge_no=@badge_no AND timestamp='" & Format(dtEventDate, "yyyy-MM-dd HH:mm:ss.FFFFFFF") & "'", lstParams, "", conn, trans)
                        If lID > 0 Then
                            'We already have an Activity for the user based on previous backloading method
                            Return True
                        End If
                    End If

                    If bIgnoreOccupancy Then ba.ignore_occupancy_update = True

                    ba.badge_id = lBadgeID
                    ba.badge_no = sBadgeNo
                    ba.door_id = iDoorID
                    ' Every software event that reaches this point is recorded as granted entry.
                    ba.entry_granted = True
                    ' The event ID becomes external_id, which tells these rows apart from
                    ' backloaded rows whose external_id is null.
                    ba.external_id = event1.EventID
                    ba.full_text = EventHelper.EventToString(event1)
                    ba.reader_id = lReaderID
                    ba.timestamp = dtEventDate
                    ba.user_id = lUserID
                    ' The name is stored as "Last, First"; without a badge on the event, user_name
                    ' is left unset.
                    If event1.Badge IsNot Nothing Then ba.user_name = event1.Badge.LastName & ", " & event1.Badge.FirstName
                    ba.zone_end_id = ulz.current_zone_id
                    lst.Add(ba)
                    RunSoftwareEventforProwatch = True
                End If
            ElseIf m_bPullOccupancy Then
                'Write Occupancy
                If String.IsNullOrEmpty(ulz.external_id) = False Then
                    ' An occupancy record is added when either a zone or a reader was resolved.
                    If ulz.current_zone_id > 0 OrElse ulz.last_seen_reader_id > 0 Then
                        lst.Add(ulz)
                        RunSoftwareEventforProwatch = True
                    End If
                End If
            End If

            ' The log shows the incoming event time before UTC conversion, together with the time
            ' zone ID that was applied.
            Dim sLogText As String = "Software Event Processed." & vbCrLf
            sLogText &= "User: " & NullToString(event1.Badge?.FirstName, "") & " " & NullToString(event1.Badge?.LastName, "") & vbCrLf
            sLogText &= "Incoming Timestamp: " & Format(event1.EventDate, "yyyy-MM-dd HH:mm:ss") & " - " & sTimeZone & vbCrLf
            sLogText &= "Reader: " & readername & vbCrLf
            If String.IsNullOrEmpty(doorname) = False Then
                sLogText &= "Door: " & doorname & vbCrLf
            End If
            If ulz.current_zone_id > 0 Then
                sLogText &= "Zone: " & ulz.current_zone_id & vbCrLf
            End If

            RaiseLoggedEvent(sLogText, LOG_TYPE.DEBUG)

        Catch ex As Exception
            RunSoftwareEventforProwatch = False
            RaiseLoggedEvent("Error in RunSoftwareEventForProwatch: " & vbCrLf & GetExceptionText(ex), LOG_TYPE.ERROR)
        End Try
    End Function

    ''' <summary>
    ''' Turns an audit-log entry into records to save and returns False only when processing throws.
    ''' Objects that are not AuditLog return True and add nothing. GetEmptyBaseDataForAuditLog runs
    ''' outside the Try, so an exception it raises reaches the caller.
    ''' </summary>
    Private Function RunAuditLogEventForProwatch(obj As Object, conn As DbConnection, trans As DbTransaction, ByRef lst As List(Of BaseData), ByRef sErr As String) As Boolean
        RunAuditLogEventForProwatch = True

        If TypeOf (obj) Is AuditLog Then
            Dim d As BaseData = GetEmptyBaseDataForAuditLog(CType(obj, AuditLog))
            Try
                ' A removal adds the empty record stamped with the current UTC time as deleted_at;
                ' no download takes place.
                If (CType(obj, AuditLog).Operation = Honeywell.ProWatch.Audit.Common.OperationType.Remove) Then
                    d.deleted_at = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert()
                    lst.Add(d)
                ElseIf TypeOf (d) Is UserData Then
                    ' A changed user is downloaded again with bUpdatePictureToo False, so the
                    ' picture is left unchanged.
                    AddMissingCardholders(New List(Of String) From {d.external_id}, lst, conn, trans, False, False)
                ElseIf TypeOf (d) Is BadgeData Then
                    AddMissingOrUpdatedBadge(New List(Of BaseData) From {d}, lst, conn, trans, False)
                ElseIf TypeOf (d) Is PictureData Then
                    ' A changed picture downloads the whole cardholder with pictures, using the
                    ' record's external_id as the cardholder ID.
                    AddMissingCardholders(New List(Of String) From {d.external_id}, lst, conn, trans, False)
                Else
                    ' Other record types are added as returned by GetEmptyBaseDataForAuditLog,
                    ' with no extra download.
                    lst.Add(d)
                End If
            Catch ex As Exception
                RunAuditLogEventForProwatch = False
                RaiseLoggedEvent("Error in RunAuditLogEventForProwatch" & vbCrLf & GetExceptionText(ex), LOG_TYPE.ERROR)
            End Try
        End If

    End Function

    ''' <summary>
    ''' Writes a PwEvent or AuditLog as DataContractSerializer XML and base64-encodes the text. Any
    ''' other object leaves output empty, which is encoded as it is.
    ''' </summary>
    Public Overrides Function SerializeSoftwareEventObject(obj As Object) As String
        Dim output As String = ""
        Dim serializer As DataContractSerializer

        If TypeOf obj Is PwEvent Then
            serializer = New DataContractSerializer(GetType(PwEvent))
            Using memoryStream As MemoryStream = New MemoryStream()
                Dim e As PwEvent = CType(obj, PwEvent)
                serializer.WriteObject(memoryStream, e)
                ' The stream is rewound after writing; otherwise ReadToEnd would start at the end
                ' and return nothing.
                memoryStream.Position = 0
                Using streamReader As StreamReader = New StreamReader(memoryStream)
                    output = streamReader.ReadToEnd()
                End Using
            End Using
        ElseIf TypeOf obj Is AuditLog Then
            serializer = New DataContractSerializer(GetType(AuditLog))

            Using memoryStream As MemoryStream = New MemoryStream()
                Dim e As AuditLog = CType(obj, AuditLog)
                serializer.WriteObject(memoryStream, e)
                memoryStream.Position = 0
                Using streamReader As StreamReader = New StreamReader(memoryStream)
                    output = streamReader.ReadToEnd()
                End Using
            End Using
        End If

        Return SerializeDatatoB64(output)
    End Function

    ''' <summary>
    ''' Decodes the base64 text and chooses the type by the XML root. Text starting with
    ''' "&lt;AuditLog" is read as an AuditLog, and anything else is read as a PwEvent, so the root
    ''' element name written by SerializeSoftwareEventObject decides the type.
    ''' </summary>
    Protected Overrides Function DeserializeSoftwareEventObject(obj As String) As Object
        Dim sText As String = DeSerializeDataFromB64(obj)

        If sText.StartsWith("<AuditLog") Then
            Dim event1 As AuditLog = Nothing

            Dim serializer As DataContractSerializer = New DataContractSerializer(GetType(AuditLog))
            ' The text is turned back into UTF-8 bytes for ReadObject, matching the XML that
            ' StreamReader decoded during serialization.
            Using memoryStream As MemoryStream = New MemoryStream(Encoding.UTF8.GetBytes(sText))
                event1 = serializer.ReadObject(memoryStream)
            End Using

            DeserializeSoftwareEventObject = event1
        Else
            Dim event1 As PwEvent

            Dim serializer As DataContractSerializer = New DataContractSerializer(GetType(PwEvent))
            Using memoryStream As MemoryStream = New MemoryStream(Encoding.UTF8.GetBytes(sText))
                event1 = serializer.ReadObject(memoryStream)
            End Using

            DeserializeSoftwareEventObject = event1
        End If
    End Function

    ''' <summary>
    ''' Defers entirely to the base implementation, which calls back into the serialization
    ''' overrides above.
    ''' </summary>
    Public Overrides Sub ProcessSoftwareEvents()
        MyBase.ProcessSoftwareEvents()
    End Sub
#End Region

End Class
