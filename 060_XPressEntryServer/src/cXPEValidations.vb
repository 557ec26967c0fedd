' Decides whether a badge holder may pass at a reader or door by running a configurable chain of
' database checks. VerifyUserPermission is the entry point. It first resolves the zone from the
' door and direction and rejects users flagged invalid. It then runs the zone, reader,
' door-reader, time and facility-code checks in that order, each only if the previous one passed
' and only if its keyword appears in the validation-methods string. The private helpers each run
' SQL through GetDataRowsBySQL or ExecuteScalarQuery and reduce the rows to a yes/no answer, while
' UserHasPermissionForEvent is a separate public check for events.
Imports XPressEntryDatabaseTool
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Utilities
Imports XPressEntryServer.modXPressEntryConstants
Imports System.Text.RegularExpressions

Public Class cXPEValidations
    ''' <summary>
    ''' Loads every interval of every timezone assigned to the user and succeeds on the first one
    ''' that is enabled for today and whose window contains the current time. Each row must carry a
    ''' column named after the day, because DayOfWeek.ToString yields the enum names "Monday"
    ''' through "Sunday".
    ''' </summary>
    Private Shared Function UserHasPermissionAtThisTime(iUserID As Integer) As Boolean
        Dim bValid = False

        'Now check to see if the time is within any timezone
        Dim sSQL As String = "SELECT * from timezone_intervals INNER JOIN timezones_users on timezones_users.timezone_id = timezone_intervals.timezone_id WHERE timezones_users.user_id = " & iUserID
        Dim drTimes As DataRowCollection = GetDataRowsBySQL(sSQL)
        Dim sToday As String = Date.Now.DayOfWeek.ToString
        For Each dr As DataRow In drTimes
            ' A null or false day flag skips the interval. Only the time of day of start_time and
            ' end_time is compared, and both bounds are strict: for 08:00 to 17:00, a scan at
            ' 12:30 passes but one at exactly 08:00 does not.
            If Not dr.Item(sToday) Is DBNull.Value AndAlso CBool(dr.Item(sToday)) Then
                Dim dtStart As Date = CDate(dr.Item("start_time"))
                Dim dtEnd As Date = CDate(dr.Item("end_time"))
                If Now.TimeOfDay > dtStart.TimeOfDay Then
                    If Now.TimeOfDay < dtEnd.TimeOfDay Then
                        bValid = True
                        Exit For
                    End If
                End If
            End If
        Next
        Return bValid
    End Function
    ''' <summary>
    ''' Uses the same time test as UserHasPermissionAtThisTime, but the intervals come from the
    ''' timezone that each of the user's groups has on this specific reader, so access can only be
    ''' granted through a group linked to iReaderID.
    ''' </summary>
    Private Shared Function UserHasGroupWithPermissionToReaderAtThisTime(iUserID As Integer, iReaderID As Integer) As Boolean
        Dim bValid = False

        'Now check to see if the time is within any timezone
        Dim sSQL As String = "SELECT * from groups_users INNER JOIN groups_readers on groups_readers.group_id = groups_users.group_id INNER JOIN timezone_intervals on timezone_intervals.timezone_id = groups_readers.timezone_id WHERE groups_users.user_id = " & iUserID & " and groups_readers.reader_id=" & iReaderID
        Dim drTimes As DataRowCollection = GetDataRowsBySQL(sSQL)
        Dim sToday As String = Date.Now.DayOfWeek.ToString
        For Each dr As DataRow In drTimes
            If Not dr.Item(sToday) Is DBNull.Value AndAlso CBool(dr.Item(sToday)) Then
                Dim dtStart As Date = CDate(dr.Item("start_time"))
                Dim dtEnd As Date = CDate(dr.Item("end_time"))
                If Now.TimeOfDay > dtStart.TimeOfDay Then
                    If Now.TimeOfDay < dtEnd.TimeOfDay Then
                        bValid = True
                        Exit For
                    End If
                End If
            End If
        Next
        Return bValid
    End Function
    ''' <summary>
    ''' A zone id of -1 means no specific zone, and then any granted zone is enough. Any other id
    ''' must still exist in zones and must appear among the zones granted either through the user's
    ''' groups or directly through users_zones. Rows whose deleted_at is set are ignored in both
    ''' queries.
    ''' </summary>
    Private Shared Function UserHasPermissionForZone(iUserID As Integer, iZoneID As Integer) As Boolean
        'First make sure this zone still exists
        Dim sSQLas As String = "select * from zones where id=" & iZoneID
        Dim de As DataRowCollection = GetDataRowsBySQL(sSQLas)
        If iZoneID <> -1 AndAlso (de Is Nothing OrElse de.Count = 0) Then
            Return False
        End If

        'Now check to see if the user has permission for this zone
        Dim sSQL As String = "SELECT z.id as zone_id, z.zone_outside from users " &
                                    "INNER JOIN groups_users on groups_users.user_id = users.id  " &
                                    "INNER JOIN groups on groups_users.group_id = groups.id  " &
                                    "INNER JOIN groups_zones on groups_zones.group_id = groups_users.group_id  " &
                                    "INNER JOIN zones z on z.id = groups_zones.zone_id  " &
                                    "WHERE users.id = " & iUserID &
                                    " AND groups_users.deleted_at IS NULL AND groups.deleted_at IS NULL AND groups_zones.deleted_at IS NULL AND z.deleted_at IS NULL AND users.deleted_at IS NULL "

        Dim drZones As DataRowCollection = GetDataRowsBySQL(sSQL)
        ' If the groups grant no zone at all, the search falls through to the direct grants below.
        If iZoneID = -1 Then
            'At least make sure the user is allowed in SOME zone
            If drZones.Count > 0 Then
                Return True
            End If
        End If
        For Each drZone As DataRow In drZones
            If drZone("zone_id") = iZoneID Then
                Return True
            End If
        Next


        ' Second source: zones assigned to the user directly, tested the same way as the group
        ' zones.
        sSQL = "SELECT z.id as zone_id, z.zone_outside from users " &
               "INNER JOIN users_zones on users_zones.user_id = users.id  " &
               "INNER JOIN zones z on z.id = users_zones.zone_id  " &
               "WHERE users.id = " & iUserID &
               " AND users_zones.deleted_at IS NULL AND z.deleted_at IS NULL AND users.deleted_at IS NULL "

        drZones = GetDataRowsBySQL(sSQL)
        If iZoneID = -1 Then
            'At least make sure the user is allowed in SOME zone
            If drZones.Count > 0 Then
                Return True
            End If
        End If
        For Each drZone As DataRow In drZones
            If drZone("zone_id") = iZoneID Then
                Return True
            End If
        Next


        Return False

    End Function

    ''' <summary>
    ''' Returns True when the query yields at least one row, and False when it yields none or
    ''' Nothing.
    ''' </summary>
    Private Shared Function UserHasPermissionForGroup(iUserID As Integer, iGroupID As Integer) As Boolean
        'Now check to see if the user has permission for this group
        Dim sSQL As String = "SELECT groups.id from users " &
                                    "INNER JOIN groups_users on groups_users.user_id = users.id  " &
                                    "INNER JOIN groups on groups_users.group_id = " & iGroupID &
                                    " WHERE users.id = " & iUserID
        Dim drGroups As DataRowCollection = GetDataRowsBySQL(sSQL)
        If drGroups Is Nothing OrElse drGroups.Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns False only when the user's occupancy row for this zone shows an entry less than
    ''' iHoursDuration hours ago. A user id of -1, a duration of zero or less, or a missing
    ''' occupancy row all pass. Example: with 2 hours and an entry 90 minutes ago, Now minus the
    ''' timestamp is 1:30, below 2:00, so the result is False.
    ''' </summary>
    Private Shared Function UserHasNotEnteredThisZoneWithinDuration(iZoneID As Integer, iUserID As Integer, iHoursDuration As Integer) As Boolean

        If iUserID = -1 OrElse iHoursDuration <= 0 Then Return True

        Dim bApproved As Boolean = True

        ' SQLite's datetime(...,'localtime') converts the stored timestamp to local time so that
        ' it can be compared with Now.
        Dim queryString As String = "SELECT datetime(current_zone_timestamp,'localtime') as timestamp from user_occupancy where id=" & iUserID & " AND zone_id=" & iZoneID & " LIMIT 1"

        Dim dataRows As DataRowCollection = GetDataRowsBySQL(queryString)
        If dataRows IsNot Nothing AndAlso dataRows.Count > 0 Then 'If we get datarows and it's not nothing
            Dim lastEntered As Date = NullToDate(dataRows(0)("timestamp"))
            Dim timeSpanDuration As New TimeSpan(iHoursDuration, 0, 0)
            If Now - lastEntered < timeSpanDuration Then
                Return False
            End If
        End If
        Return bApproved
    End Function

    ''' <summary>
    ''' Passes when at least one of the user's groups is linked to the reader. Timezones play no
    ''' part in this check.
    ''' </summary>
    Private Shared Function UserHasPermissionForReader(iUserID As Integer, iReaderID As Integer) As Boolean
        Dim iCount As Integer = ExecuteScalarQuery("SELECT COUNT(*) from groups_readers INNER JOIN groups_users on groups_users.group_id = groups_readers.group_id INNER JOIN groups on groups.id = groups_readers.group_id  WHERE user_id = " & iUserID & " AND reader_id = " & iReaderID)
        Return iCount > 0
    End Function

    ''' <summary>
    ''' Tries three grant paths in order: the user directly, then the user's company, then any of
    ''' the user's groups. Querying stops at the first path that yields a nonzero count.
    ''' </summary>
    Public Shared Function UserHasPermissionForEvent(iUserID As Integer, iEventID As Integer) As Boolean
        Dim iCount As Integer = ExecuteScalarQuery("SELECT COUNT(users.id) from users INNER JOIN events_users on events_users.user_id = users.id  WHERE user_id = " & iUserID & " AND event_id = " & iEventID)
        If iCount = 0 Then iCount = ExecuteScalarQuery("SELECT COUNT(users.id) from users INNER JOIN events_companies on events_companies.company_id = users.company_id  WHERE users.id = " & iUserID & " AND event_id = " & iEventID)
        If iCount = 0 Then iCount = ExecuteScalarQuery("SELECT COUNT(users.id) from users INNER JOIN groups_users on groups_users.user_id = users.id INNER JOIN events_groups on events_groups.group_id = groups_users.group_id  WHERE users.id = " & iUserID & " AND event_id = " & iEventID)
        Return iCount > 0
    End Function

    ''' <summary>
    ''' Returns the door's external exit reader in exit mode or its external entry reader in entry
    ''' mode. The result is -1 when the door row is missing or the column is null.
    ''' </summary>
    Private Shared Function GetReaderFromDoorAndMode(iMode As EntryMode, iDoor As Integer) As Integer
        Dim query As String = ""
        Dim iReaderID As Integer = -1
        Dim dtReaders As DataTable
        Select Case iMode
            Case EntryMode.MODE_EXIT
                query = "SELECT external_exit_reader_id AS reader_id FROM doors WHERE id = " & iDoor
            Case EntryMode.MODE_ENTRY
                query = "SELECT external_entry_reader_id AS reader_id FROM doors WHERE id = " & iDoor
            Case Else
                Return False
        End Select

        dtReaders = GetDataTableBySQL(query)

        If dtReaders IsNot Nothing AndAlso dtReaders.Rows.Count > 0 Then
            iReaderID = NullToInteger(dtReaders.Rows(0)("reader_id"), -1)
        End If
        Return iReaderID
    End Function

    ''' <summary>
    ''' Returns True only if every enabled check passes. sInvalidReason ends as "ALLOW" on success,
    ''' or otherwise holds the reason from the first failed step. With an empty
    ''' m_sValidationMethods, only the door lookup and the invalid flag apply. Keywords are found
    ''' with Contains, as plain substrings of that string.
    ''' </summary>
    Public Shared Function VerifyUserPermission(iReaderID As Integer, ByRef sInvalidReason As String, m_sValidationMethods As String, drUser As DataRow, ByRef iZoneID As Integer, wbi As Ralvaria.Utilities.cWiegandBadgeInput, iDoorID As Integer, iMode As EntryMode) As Boolean
        Dim bValid As Boolean = True
        sInvalidReason = "DENY"
        ' With a door, the caller's iZoneID is overwritten through ByRef: entry takes zone_2_id
        ' and exit takes zone_1_id, with -1 when null. A door id with no row, or any other mode,
        ' denies with reason "DENY".
        If iDoorID <> -1 Then
            'Get the zone from the door
            Dim dr As DataRowCollection = GetDataRows("doors", "id", iDoorID)
            If dr Is Nothing OrElse dr.Count <= 0 Then
                Return False
            End If

            'does this device need an in or out?
            If iMode = EntryMode.MODE_ENTRY Then
                iZoneID = NullToInteger(dr.Item(0)("zone_2_id"), -1)
            ElseIf iMode = EntryMode.MODE_EXIT Then
                iZoneID = NullToInteger(dr.Item(0)("zone_1_id"), -1)
            Else
                Return False
            End If

        End If
        ' A non-empty invalid column on the user row denies at once, with that text prefixed by
        ' "Badge ".
        sInvalidReason = NullToString(drUser("invalid"), "")
        If Not String.IsNullOrEmpty(sInvalidReason) Then
            sInvalidReason = "Badge " & sInvalidReason
            Return False
        End If

        'Do this badge verification after hours
        'now that we are connecting via internet should validate from the server directly
        'which means this code should be on the server
        'we shouldn't try to validate badges on readers
        'All readers SHOULD BE connected 100% of the time

        If m_sValidationMethods <> "" Then
            If m_sValidationMethods.Contains("zones") Then
                bValid = UserHasPermissionForZone(drUser("user_id"), iZoneID)
                If Not bValid Then sInvalidReason = "ACCESS DENIED"
            Else
                bValid = True
            End If
        End If
        If bValid Then
            If m_sValidationMethods <> "" Then
                If m_sValidationMethods.Contains("readers") Then
                    bValid = UserHasPermissionForReader(drUser("user_id"), iReaderID)
                    If Not bValid Then sInvalidReason = "ACCESS DENIED TO READER"
                Else
                    bValid = True
                End If
            End If
        End If
        'make sure the badge has the right permission for the reader
        If bValid Then
            If m_sValidationMethods <> "" Then
                If m_sValidationMethods.Contains("door_reader") Then

                    ' Outside verification and muster modes, the reader comes from the door and
                    ' direction and replaces iReaderID. The replaced value is also what the later
                    ' time check uses.
                    If Not iMode = EntryMode.MODE_VERIFICATION And Not iMode = EntryMode.MODE_MUSTER Then
                        iReaderID = GetReaderFromDoorAndMode(iMode, iDoorID)
                    End If
                    bValid = UserHasPermissionForReader(drUser("user_id"), iReaderID)
                    If Not bValid Then sInvalidReason = "ACCESS DENIED TO READER"
                Else
                    bValid = True
                End If
            End If
        End If

        If bValid Then
            If m_sValidationMethods <> "" Then
                If m_sValidationMethods.Contains("times") Then
                    ' Group timezones on this reader are tried first; the user's own timezones are
                    ' consulted only if no group interval matches.
                    bValid = UserHasGroupWithPermissionToReaderAtThisTime(drUser("user_id"), iReaderID)
                    If Not bValid Then bValid = UserHasPermissionAtThisTime(drUser("user_id"))
                    If Not bValid Then sInvalidReason = "NOT AT THIS TIME"
                Else
                    bValid = True
                End If
            End If
        End If

        If bValid Then
            If m_sValidationMethods <> "" Then
                If m_sValidationMethods.Contains("facility_codes") Then
                    ' Codes are read from the parentheses after the keyword and split on
                    ' semicolons. Example: for "zones,facility_codes(12;34)", the regex matches
                    ' "(12;34)", trimming leaves "12;34", and the list becomes 12 and 34. A card
                    ' whose facility code is " 34" passes, because both sides are trimmed and
                    ' compared in lower case.
                    If Not wbi Is Nothing Then
                        Dim sFacilityCode As String = wbi.GetParsedFieldValue("Facility Code")
                        If Not String.IsNullOrEmpty(sFacilityCode) Then
                            Dim facilityCodeFromConfig = ""
                            Dim regEx As Regex = New Regex("\(([^\]]*)\)")
                            Dim match As Match = regEx.Match(
                                m_sValidationMethods.Substring(m_sValidationMethods.IndexOf("facility_codes") + "facility_codes".Length))
                            If match.Success Then
                                facilityCodeFromConfig = match.Value.TrimStart("(").TrimEnd(")")
                            End If

                            Dim facilityCodes As New List(Of String)
                            For Each sFC As String In facilityCodeFromConfig.Split(";")
                                If Not String.IsNullOrEmpty(sFC) Then
                                    facilityCodes.Add(sFC)
                                End If
                            Next
                            ' With no configured codes, bValid keeps its True value. The same
                            ' holds when there is no badge input or the parsed facility code is
                            ' empty, since the comparison is then skipped.
                            If facilityCodes.Count > 0 Then
                                bValid = False
                                For Each sCode As String In facilityCodes
                                    If sCode.ToLower.Trim = sFacilityCode.ToLower.Trim Then
                                        bValid = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                    If Not bValid Then sInvalidReason = "INVALID FACILITY CODE"
                Else
                    bValid = True
                End If
            End If
        End If

        If bValid Then
            sInvalidReason = "ALLOW"        'it's ok
        End If
        Return bValid

    End Function

End Class
