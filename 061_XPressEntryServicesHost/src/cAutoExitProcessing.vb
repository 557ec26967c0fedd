' Moves users who are still recorded inside a non-outside zone into an outside zone. A user
' qualifies when their last zone change is older than a configured number of hours, or when their
' badge type's auto exit interval in minutes has passed since they were last seen. A thread-pool
' timer calls AutoExitUsers, which opens its own connection, runs the hours pass and then the
' badge type pass, and shares one transaction between them so both commit together. Each pass gets
' the server reader and its door's outside zone through GetReaderDoorInfo, then either updates
' occupancy in bulk with ExitUsersNoActivity or inserts one badge activity per user with
' ExitUserCreateActivity, depending on AutoExitWithoutActivity. Collected results are raised as
' events after the connection is closed.
Imports System.Data.Common
Imports System.Net.Mail
Imports System.Threading
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Utilities
Imports XPressEntryServicesHost.modServiceOnly
Imports System.Dynamic
Imports Ralvaria.Utilities.Logging

''' <summary>
''' Shared members work with whatever connection and transaction the caller passes; an instance
''' holds the timer and the log delegate used by the periodic pass.
''' </summary>
Public Class cAutoExitProcessing

    ''' <summary>
    ''' Moves a batch of users to the end zone by updating user_occupancy only, with no
    ''' badge_activities rows. Returns Nothing when no row changed or the update failed, with sErr
    ''' carrying any failure text. Otherwise it returns a list built from the input ids, one entry
    ''' per id above zero, so the list is not narrowed to the rows the update actually changed.
    ''' </summary>
    Public Shared Function ExitUsersNoActivity(ByVal lstUserIDs As List(Of Integer), ByVal iReader As Integer, ByVal iEndZone As Integer, ByVal sReason As String, ByVal logDelegate As WriteLogDelegate, ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As List(Of Ralvaria.Models.UserLastZoneData)

        Dim userIDString As String = ""
        For Each iUserID As Integer In lstUserIDs
            userIDString &= iUserID & ","
        Next
        ' Builds the IN list; ids 4 and 9 give "4,9," and the trim leaves "4,9".
        userIDString = userIDString.TrimEnd(","c)
        Dim sSQL = ""
        ' The current_zone_timestamp guard leaves out rows whose zone time is not earlier than the
        ' database's current time, so those users keep their zone.
        sSQL = " UPDATE user_occupancy 
    SET current_zone_id = " & iEndZone & ",
    updated_at=NOW(), 
    current_zone_timestamp=NOW(), 
    last_seen_timestamp=NOW(), 
    last_seen_reader_id= " & iReader & "
    WHERE id IN (" & userIDString & ")
    AND current_zone_timestamp < NOW()"

        Dim iAffected = ExecuteNonQuery(sSQL, sErr, conn, trans, 0)

        If iAffected > 0 Then
            Dim lst As New List(Of Ralvaria.Models.UserLastZoneData)
            For Each iUserID As Integer In lstUserIDs
                ' Ids of zero or below, such as the -1 that AutoExitUsers puts in for a null user
                ' id, get no entry.
                If iUserID > 0 Then
                    Dim info As Ralvaria.Models.UserLastZoneData = New Ralvaria.Models.UserLastZoneData()
                    info.id = iUserID
                    info.current_zone_id = iEndZone
                    info.last_seen_reader_id = iReader
                    ' Timestamps are taken in code rather than read back, so they can differ
                    ' slightly from the NOW() values written by the update.
                    info.current_zone_timestamp = UtcNowForDBInsert()
                    info.last_seen_timestamp = UtcNowForDBInsert()
                    lst.Add(info)
                End If
            Next
            Return lst
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads the reader's name, its door, and the door's first zone when that zone is marked
    ''' outside, returning them through the ByRef arguments. Returns False only when the reader row
    ''' is not found; missing door or zone values come back as -1 or empty strings.
    ''' </summary>
    Public Shared Function GetReaderDoorInfo(ByVal iReaderID As Integer, ByRef sReaderName As String, ByRef iDoorID As Integer, ByRef sDoorName As String,
                                       ByRef iEndZoneID As Integer, ByRef sEndZoneName As String, ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean

        ' Both joins are LEFT, so a reader with no door, or whose door's zone_1 is not outside,
        ' still yields one row with nulls in those columns.
        Dim sSQL = "SELECT readers.name as reader_name,zones.id as end_zone_id, zones.name as end_zone_name, doors.id as door_id, doors.name as door_name " &
            " FROM readers " &
            " LEFT JOIN doors on doors.id=readers.door_id " &
            " LEFT JOIN zones on zones.id=doors.zone_1_id AND zones.zone_outside <> 0 " &
            " WHERE readers.id=" & iReaderID

        Dim rows = GetDataRowsBySQL(sSQL, conn, trans, sErr, -1)
        If rows IsNot Nothing AndAlso rows.Count > 0 Then
            'The iReaderID must have a door that has a ZoneOutside
            sReaderName = NullToString(rows(0)("reader_name"), "")

            iDoorID = NullToInteger(rows(0)("door_id"), -1)
            sDoorName = NullToString(rows(0)("door_name"), "")
            iEndZoneID = NullToInteger(rows(0)("end_zone_id"), -1)
            sEndZoneName = NullToString(rows(0)("end_zone_name"), "")

            ' When the door gives no outside zone, the end zone is looked up in zones through the
            ' zone_outside column instead and its name is read by id, so the caller still gets a
            ' target zone.
            If iEndZoneID <= 0 Then
                ' The Reader's door does not have an outside Zone set, get the outside zone instead
                iEndZoneID = GetIDFromField("1", "zones", "zone_outside", 1, False, conn, trans, False)
                sEndZoneName = GetFieldFromID(iEndZoneID, "zones", "name", "", conn, trans, "id", "", True)
            End If

            ' True means the reader row exists; it does not guarantee that iDoorID or iEndZoneID
            ' are above zero.
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reads one user's full name and current zone. Returns False only when no users row matches; a
    ''' user without a user_occupancy row comes back with iCurrentZoneID -1.
    ''' </summary>
    Public Shared Function GetCurrentUserInfo(ByVal iUserID As Integer, ByRef sUserName As String, ByRef iCurrentZoneID As Integer, ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim sSQL = "SELECT " & GetSQLForFullName() & " as user_name,users.id as user_id, user_occupancy.current_zone_id as current_zone_id " &
            " FROM users " &
            " LEFT JOIN user_occupancy on user_occupancy.id=users.id " &
            " WHERE users.id=" & iUserID

        Dim rows = GetDataRowsBySQL(sSQL, conn, trans, sErr, -1)
        If rows IsNot Nothing AndAlso rows.Count > 0 Then


            sUserName = NullToString(rows(0)("user_name"), "")
            iCurrentZoneID = NullToInteger(rows(0)("current_zone_id"), -1)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Inserts one auto exit badge_activities row for a user moving from iCurrentZoneID to
    ''' iEndZoneID, pairs it through ProcessBadgeActivityPairing, and returns the same values as a
    ''' BadgeActivityData. Returns Nothing only when InsertRecord reports failure; an exception is
    ''' logged and execution still goes on to pairing and returning a result.
    ''' </summary>
    Public Shared Function ExitUserCreateActivity(ByVal iUserID As Integer, ByVal sUserName As String, ByVal iCurrentZoneID As Integer, ByVal iEndZoneID As Integer,
                                                  ByVal sEndZoneName As String, ByVal iReader As Integer, ByVal iDoorID As Integer, ByVal sReason As String, ByVal logDelegate As WriteLogDelegate,
                                                  ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Ralvaria.Models.ActivityData

        Dim sNowString = "'" & Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss") & "'"
        ' Notes carry the reason and reader id inside single quotes; reason "Auto Exit" with
        ' reader 12 gives 'Auto Exit. Server Reader ID: 12'.
        Dim sNotes As String = "'" & sReason & ". Server Reader ID: " & iReader & "'"
        Dim iActivityRowID As Integer = -1


        ' False marks a connection opened here, which the Finally block then closes and disposes;
        ' a connection passed in by the caller is left open.
        Dim bConnIsOk = True

        Try
            If conn Is Nothing Then
                conn = NewDBConnection(g_sConn, -1)
                conn.Open()
                bConnIsOk = False
            End If
            logDelegate("Exiting User " & sUserName & " to Zone " & sEndZoneName, LOG_TYPE.DEBUG, LOG_SOURCE.SERVICE)
            Dim records As List(Of String) = New List(Of String)
            Dim vals As List(Of Object) = New List(Of Object)
            ' Each column name is added directly before its value, so index i of records names the
            ' column for index i of vals.
            records.Add("entry_granted")
            vals.Add(1)

            records.Add("auto_exit")
            vals.Add(1)

            'INSERT the Activity
            records.Add("user_id")
            vals.Add(iUserID)
            records.Add("user_name")
            vals.Add(sUserName)
            records.Add("reader_id")
            vals.Add(iReader)
            records.Add("door_id")
            vals.Add(iDoorID)
            records.Add("zone_start_id")
            vals.Add(iCurrentZoneID)
            records.Add("zone_end_id")
            vals.Add(iEndZoneID)
            records.Add("timestamp")
            vals.Add(UtcNowForDBInsert())
            records.Add("notes")
            vals.Add(sNotes)

            records.Add("created_at")
            vals.Add(UtcNowForDBInsert())
            records.Add("updated_at")
            vals.Add(UtcNowForDBInsert())

            ' iActivityRowID is passed to InsertRecord, and its value becomes the returned id and
            ' the row paired below; it stays -1 if no id is set.
            If Not InsertRecord(records, vals, "badge_activities", g_sConn, New Integer, conn, trans, sErr, False, iActivityRowID) Then
                Return Nothing
            End If
        Catch ex As Exception
            ' The error is written to the database log and swallowed, not rethrown.
            AddToAppSpecificDatabaseLog("ExitUser: " & iUserID & vbCrLf & ex.Message, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        Finally
            If bConnIsOk = False Then
                If conn IsNot Nothing Then
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                    End If
                    conn.Dispose()
                    conn = Nothing
                End If
            End If
        End Try
        'PAIR the exit activities
        ProcessBadgeActivityPairing(iActivityRowID, iUserID, iEndZoneID, True, conn, trans, sErr)
        ' The returned object reports entry_granted and the raw reason without the reader suffix,
        ' with a fresh timestamp rather than the one inserted.
        Dim info As Ralvaria.Models.BadgeActivityData = New Ralvaria.Models.BadgeActivityData

        info.id = iActivityRowID
        info.user_name = sUserName
        info.zone_start_id = iCurrentZoneID
        info.zone_end_id = iEndZoneID
        info.user_id = iUserID
        info.timestamp = UtcNowForDBInsert()
        info.door_id = iDoorID
        info.reader_id = iReader
        info.entry_granted = True
        info.notes = sReason
        Return info
    End Function


    ''' <summary>
    ''' Starting the timer here means the first pass runs iNumSeconds after construction; zero or
    ''' less, or both auto exit settings empty, leaves no timer.
    ''' </summary>
    Public Sub New(ByVal iNumSeconds As Integer, ByVal logDelegate As WriteLogDelegate)
        m_logDelegate = logDelegate
        CreateAutoExitTimer(iNumSeconds)
    End Sub

    ''' <summary>
    ''' Log calls are dropped when no delegate was supplied.
    ''' </summary>
    Private Sub WriteLog(ByVal sMsg As String, ByVal type As Ralvaria.Utilities.Logging.LOG_TYPE)
        If m_logDelegate IsNot Nothing Then
            m_logDelegate(sMsg, type, Ralvaria.Utilities.Logging.LOG_SOURCE.SERVICE)
        End If
    End Sub

    Public Sub StopAutoExitProcessor()
        If tmr_AutoExit IsNot Nothing Then
            ' Change(-1, -1) disables both the due time and the period, so no further ticks are
            ' queued; a pass already running still finishes.
            tmr_AutoExit.Change(-1, -1)
            tmr_AutoExit = Nothing
        End If
    End Sub


    Private Sub CreateAutoExitTimer(ByVal iNumSeconds As Integer)
        If iNumSeconds <= 0 Then
            Return
        End If

        'If the AutoExit fields are empty in the Settings
        If g_Settings.ExitUserAfterTime <= 0 And g_Settings.AutoExitBadgeTypeIDs.Length <= 0 Then
            Return
        End If

        Dim sMsg As String = ""
        ' Uses >= 0, so ExitUserAfterTime=0 is still logged when only badge types are set.
        If g_Settings.ExitUserAfterTime >= 0 Then
            sMsg &= " ExitUserAfterTime=" & g_Settings.ExitUserAfterTime
        End If

        If g_Settings.AutoExitBadgeTypeIDs.Length > 0 Then
            sMsg &= " BadgeTypeIds(" & g_Settings.AutoExitBadgeTypeIDs & ")"
        End If
        WriteLog("Auto Exit Processor Created" & sMsg, Logging.LOG_TYPE.DEBUG)


        ' Due time and period are both iNumSeconds in milliseconds; 30 gives a first pass at 30000
        ' ms and one every 30000 ms after, on a thread-pool thread.
        tmr_AutoExit = New Threading.Timer(Sub() AutoExitUsers(), Nothing, iNumSeconds * 1000, iNumSeconds * 1000)
    End Sub

    ''' <summary>
    ''' Runs one auto exit cycle on each tick and raises the collected results as events once the
    ''' connection is closed.
    ''' </summary>
    Private Sub AutoExitUsers()

        ' A Static local keeps its value across calls on this instance, so a tick that arrives
        ' while a previous pass is still running returns at once; the exit paths below clear it.
        Static bInProgress = False

        If bInProgress Then
            Return
        End If

        bInProgress = True

        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing
        Dim sError As String = ""

        'If the AutoExit fields are empty in the Settings
        If g_Settings.ExitUserAfterTime <= 0 And g_Settings.AutoExitBadgeTypeIDs.Length <= 0 Then
            bInProgress = False
            Return
        End If

        Dim userActivity As List(Of Ralvaria.Models.ActivityData) = New List(Of Ralvaria.Models.ActivityData)
        Dim userLastZone As List(Of Ralvaria.Models.UserLastZoneData) = New List(Of Ralvaria.Models.UserLastZoneData)
        Try

            'Create a Connection to do the INSERT of the Activity Record
            conn = NewDBConnection(g_sConn, -1)
            ' A fresh connection is opened per cycle and closed in Finally; the transaction is
            ' only begun once users are found.
            conn.Open()

            Dim sSQL As String
            Dim rows As DataRowCollection

            'If the AutoExit time parameter has a valid value
            If g_Settings.ExitUserAfterTime > 0 Then
                ' Only the SQLite and SQL Server branches build a filter, which becomes the WHERE
                ' clause of the select below.
                sSQL = ""

                ' SQLite's datetime('now', ...) works in UTC; with ExitUserAfterTime 8 it matches
                ' users whose current_zone_timestamp is more than 8 hours old and whose current
                ' zone is not outside.
                If g_iConnType = DB_TYPES.SQLITE Then

                    sSQL = " users.deleted_at IS NULL " &
                            " AND zones.zone_outside = 0 " &
                            " And user_occupancy.current_zone_timestamp Is Not NULL " &
                            " And ((datetime('now','-" & g_Settings.ExitUserAfterTime & " hours') > current_zone_timestamp))  "
                ElseIf g_iConnType = DB_TYPES.SQLSERVER Then
                    ' The stored timestamp is read as UTC, shifted to the database server's
                    ' current offset, and compared with the service's local time minus the hours.
                    sSQL = " users.deleted_at IS NULL " &
                            " AND zones.zone_outside = 0 " &
                            " And user_occupancy.current_zone_timestamp Is Not NULL " &
                            " And (DATEADD(hour, -" & g_Settings.ExitUserAfterTime & ", '" & Format(DateTime.Now, "yyyy-MM-dd HH:mm:ss.FFF") & "') > CONVERT(datetime, SWITCHOFFSET(CONVERT(datetimeoffset, current_zone_timestamp), DATENAME(TzOffset, SYSDATETIMEOFFSET()))))"
                End If

                ' The LEFT JOIN on zones means a user whose current zone row is missing has a null
                ' zone_outside and is not matched by the zone_outside = 0 filter.
                rows = GetDataRowsBySQL("SELECT users.id as user_id, " & GetSQLForFullName() & " as user_name, user_occupancy.current_zone_id " &
                                                    "from users " &
                                                    " LEFT JOIN user_occupancy on user_occupancy.id=users.id " &
                                                    " LEFT JOIN zones ON zones.id = user_occupancy.current_zone_id " &
                                                    "where " & sSQL, conn, trans, sError, -1)

                ' No match in this pass only clears the flag; processing still continues to the
                ' badge type pass.
                If rows Is Nothing OrElse rows.Count = 0 Then
                    'No users were found in time
                    bInProgress = False
                Else

                    WriteLog(rows.Count & " Auto Exit Users Found", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)

                    ' Every exit in this pass is recorded against the reader id returned here, and
                    ' its door decides the end zone.
                    Dim iServerReaderID As Integer = FindOrCreateServerReader(conn, trans, "")
                    Dim iEndZoneID = -1
                    Dim sZoneEndName = ""
                    Dim iDoorID = -1
                    Dim sDoorName = ""
                    Dim sReaderName As String = ""

                    ' Without reader info there is no end zone, so the cycle stops before any
                    ' transaction is begun; Finally still closes the connection.
                    If Not GetReaderDoorInfo(iServerReaderID, sReaderName, iDoorID, sDoorName, iEndZoneID, sZoneEndName, conn, trans, sError) Then
                        WriteLog("Error Getting Reader Door Info: " & sError, Logging.LOG_TYPE.ERROR)
                        bInProgress = False
                        Return
                    End If
                    If rows.Count > 0 Then
                        ' rows.Count is above zero on this path, so a transaction is always begun
                        ' here, and the badge type pass reuses it.
                        trans = conn.BeginTransaction()
                    End If
                    ' With AutoExitWithoutActivity, occupancy is updated in bulk and no activity
                    ' rows or ServerActivity events are made; otherwise each user gets an inserted
                    ' activity.
                    If g_Settings.AutoExitWithoutActivity Then
                        Dim lstUsersToExit As List(Of Integer) = New List(Of Integer)
                        For Each row As DataRow In rows
                            lstUsersToExit.Add(NullToInteger(row("user_id"), -1))
                        Next
                        ' This replaces userLastZone and can set it to Nothing when no row
                        ' changed, which is why later code checks it for Nothing.
                        userLastZone = ExitUsersNoActivity(lstUsersToExit, iServerReaderID, iEndZoneID, "Auto Exit", m_logDelegate, conn, trans, sError)
                    Else
                        For Each row As DataRow In rows
                            Dim iUserID As Integer = NullToInteger(row("user_id"), -1)
                            Dim sUserName As String = NullToString(row("user_name"), "")
                            Dim iCurrentZoneID As Integer = NullToInteger(row("current_zone_id"), -1)


                            Dim activity As Ralvaria.Models.ActivityData = ExitUserCreateActivity(iUserID, sUserName, iCurrentZoneID, iEndZoneID, sZoneEndName, iServerReaderID, iDoorID, "Auto Exit", m_logDelegate, conn, trans, sError)
                            If activity IsNot Nothing Then
                                ' Each activity is kept both as a last-zone entry and as an
                                ' activity, feeding both events.
                                userLastZone.Add(New Ralvaria.Models.UserLastZoneData(activity))
                                userActivity.Add(activity)

                                ' External data managers only receive activities that got a row id
                                ' above zero, inside the same transaction.
                                If g_ExternalDataManager IsNot Nothing AndAlso activity.id > 0 Then
                                    g_ExternalDataManager.InsertActivityForDataManagers(activity.id, Ralvaria.Models.modXPEModelDataTypes.ActivityType.GENERIC_ACTIVITY, activity, conn, trans)
                                End If
                            End If
                        Next
                    End If
                End If
            End If
            'Auto Exit by Badge Type
            'If the AutoExit by Badge type field has a value
            If g_Settings.AutoExitBadgeTypeIDs.Length > 0 Then
                Dim sBadgeTypeIDs As String = ""
                ' Splits the comma-separated setting and keeps only entries Integer.TryParse
                ' accepts, which tolerates surrounding spaces; "3, 7,abc" builds "3,7,".
                Dim listBadgeTypeIDs = New List(Of String)(g_Settings.AutoExitBadgeTypeIDs.Split(","c))
                For Each sID As String In listBadgeTypeIDs
                    Dim iBadgeTypeID As Integer
                    If Integer.TryParse(sID, iBadgeTypeID) Then
                        sBadgeTypeIDs &= iBadgeTypeID & ","
                    End If
                Next
                'Remove Last comma
                If sBadgeTypeIDs.Length > ",".Length Then
                    sBadgeTypeIDs = sBadgeTypeIDs.Substring(0, sBadgeTypeIDs.Length - 1)
                End If

                sSQL = ""
                ' Each badge type carries its own auto_exit_interval in minutes, measured from
                ' last_seen_timestamp rather than the zone change time; a type with interval 15
                ' matches users not seen for over 15 minutes.
                If g_iConnType = DB_TYPES.SQLITE Then
                    sSQL = "SELECT users.id as user_id, " & GetSQLForFullName() & " as user_name, user_occupancy.current_zone_id" &
                        " FROM users " & vbCrLf &
                        " LEFT JOIN user_occupancy on user_occupancy.id=users.id" &
                        " LEFT JOIN badges b ON b.user_id = users.id " & vbCrLf &
                        "LEFT JOIN badge_types bt ON b.badge_type_id = bt.id " & vbCrLf &
                        "LEFT JOIN zones z ON z.id = user_occupancy.current_zone_id AND z.deleted_at IS NULL" &
                        " WHERE b.deleted_at IS NULL AND bt.deleted_at IS NULL AND users.deleted_at IS NULL" &
                        " AND z.zone_outside = 0 " & vbCrLf &
                        "AND datetime('now', '-' || bt.[auto_exit_interval] || ' minutes') > user_occupancy.last_seen_timestamp  " & vbCrLf &
                        "AND b.badge_type_id IN (" & sBadgeTypeIDs & ")"
                ElseIf g_iConnType = DB_TYPES.SQLSERVER Then
                    ' Same offset handling as the SQL Server hours filter, but in minutes per
                    ' badge type and against last_seen_timestamp.
                    sSQL = "SELECT users.id as user_id, " & GetSQLForFullName() & " as user_name, user_occupancy.current_zone_id" &
                        " FROM users " & vbCrLf &
                        " LEFT JOIN user_occupancy on user_occupancy.id=users.id" &
                        " LEFT JOIN badges b ON b.user_id = users.id " & vbCrLf &
                        "LEFT JOIN badge_types bt ON b.badge_type_id = bt.id " & vbCrLf &
                        "LEFT JOIN zones z ON z.id = user_occupancy.current_zone_id AND z.deleted_at IS NULL" &
                        " WHERE b.deleted_at IS NULL AND bt.deleted_at IS NULL AND users.deleted_at IS NULL" &
                        " AND z.zone_outside = 0 " & vbCrLf &
                        "AND DATEADD(minute, -1 * bt.[auto_exit_interval], '" & Format(DateTime.Now, "yyyy-MM-dd HH:mm:ss.FFF") & "') > CONVERT(datetime, SWITCHOFFSET(CONVERT(datetimeoffset, user_occupancy.last_seen_timestamp), DATENAME(TzOffset, SYSDATETIMEOFFSET())))  " & vbCrLf &
                        "AND b.badge_type_id IN (" & sBadgeTypeIDs & ")"
                End If
                ' A user holding several badges whose types are in the list can appear in more
                ' than one row.
                Dim typerows As DataTable = GetDataTableBySQL(sSQL, conn, trans, sError)
                ' A Nothing table, from a failed query, matches neither branch, and the pass is
                ' skipped with only sError holding the reason.
                If typerows IsNot Nothing AndAlso typerows.Rows.Count = 0 Then
                    'No users were  found in time
                    bInProgress = False
                ElseIf typerows IsNot Nothing AndAlso typerows.Rows.Count > 0 Then
                    Dim iEndZoneID = -1
                    Dim sZoneEndName = ""
                    Dim iDoorID = -1
                    Dim sDoorName = ""
                    Dim sReaderName As String = ""

                    ' Reuses the transaction begun by the hours pass, so both passes commit
                    ' together or neither does.
                    If trans Is Nothing Then
                        trans = conn.BeginTransaction()
                    End If
                    ' Unlike the hours pass, the server reader is looked up inside the
                    ' transaction.
                    Dim iServerReaderID As Integer = FindOrCreateServerReader(conn, trans, "")

                    If Not GetReaderDoorInfo(iServerReaderID, sReaderName, iDoorID, sDoorName, iEndZoneID, sZoneEndName, conn, trans, sError) Then
                        WriteLog("Error Getting Reader Door Info: " & sError, Logging.LOG_TYPE.ERROR)
                        bInProgress = False
                        Return
                    End If
                    If g_Settings.AutoExitWithoutActivity Then
                        Dim lstUsersToExit As List(Of Integer) = New List(Of Integer)
                        For Each row As DataRow In typerows.Rows
                            lstUsersToExit.Add(NullToInteger(row("user_id"), -1))
                        Next
                        Dim lstTypeLastZone = ExitUsersNoActivity(lstUsersToExit, iServerReaderID, iEndZoneID, "Auto Exit By Badge Type", m_logDelegate, conn, trans, sError)
                        ' Nothing here means the update changed no row or failed. sError carries
                        ' any failure text. Users exited by the hours pass stay in the list.
                        If lstTypeLastZone Is Nothing Then
                            WriteLog("Error during Auto Exit: " & sError, Logging.LOG_TYPE.ERROR)
                        ElseIf userLastZone Is Nothing Then
                            userLastZone = lstTypeLastZone
                        Else
                            userLastZone.AddRange(lstTypeLastZone)
                        End If
                    Else
                        For Each row As DataRow In typerows.Rows

                            Dim userID As Integer = NullToInteger(row("user_id"), -1)
                            ' The value read from user_name is passed as the user name argument.
                            Dim sZoneStartName As String = NullToString(row("user_name"), "")
                            Dim iZoneStartID As Integer = NullToInteger(row("current_zone_id"), -1)

                            Dim inf As Ralvaria.Models.ActivityData = ExitUserCreateActivity(userID, sZoneStartName, iZoneStartID, iEndZoneID, sZoneEndName, iServerReaderID, iDoorID, "Auto Exit By Badge Type", m_logDelegate, conn, trans, sError)
                            If inf IsNot Nothing Then
                                userActivity.Add(inf)
                                userLastZone.Add(New Ralvaria.Models.UserLastZoneData(inf))
                                If g_ExternalDataManager IsNot Nothing AndAlso inf.id > 0 Then
                                    g_ExternalDataManager.InsertActivityForDataManagers(inf.id, Ralvaria.Models.modXPEModelDataTypes.ActivityType.GENERIC_ACTIVITY, inf, conn, trans)
                                End If
                            Else
                                ' A failed user is logged and the loop continues with the next
                                ' one.
                                WriteLog("Error during Auto Exit by Badge Type: " & sError, Logging.LOG_TYPE.ERROR)
                            End If
                        Next
                    End If
                End If

            End If
            ' Commits only when at least one user was exited in either pass; otherwise the
            ' transaction is disposed below without a commit.
            If trans IsNot Nothing And (userActivity.Count > 0 OrElse (userLastZone IsNot Nothing AndAlso userLastZone.Count > 0)) Then
                trans.Commit()
            End If

        Catch ex As Exception
            ' Any exception ends the cycle before the commit above is reached, so the open
            ' transaction is not committed.
            sError = GetLocalizedResource("cAutoExitProcessing_279_Error_during_AutoExit_User_") & ex.Message
            WriteLog(sError & vbCrLf & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
        Finally
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
            If trans IsNot Nothing Then
                trans.Dispose()
                trans = Nothing
            End If
        End Try

        ' Events are raised after the connection is closed, so handlers do not share this cycle's
        ' connection or transaction.
        If userActivity.Count > 0 Then
            RaiseEvent ServerActivity(userActivity)
        End If
        If userLastZone IsNot Nothing AndAlso userLastZone.Count > 0 Then
            RaiseEvent UserLastZoneActivity(userLastZone)
        End If

        'Connections have been disposed, trans has been committed

        bInProgress = False

    End Sub
    ''' <summary>
    ''' Raised with the occupancy changes from a cycle, whether they came from the bulk update or
    ''' from per-user activities.
    ''' </summary>
    Public Event UserLastZoneActivity(ByVal lst As List(Of Ralvaria.Models.UserLastZoneData))
    ''' <summary>
    ''' Raised only when activities were inserted, which does not happen when
    ''' AutoExitWithoutActivity is set.
    ''' </summary>
    Public Event ServerActivity(ByVal lst As List(Of Ralvaria.Models.ActivityData))
    ''' <summary>
    ''' Nothing when no timer was started or after StopAutoExitProcessor.
    ''' </summary>
    Dim tmr_AutoExit As System.Threading.Timer = Nothing
    Dim m_logDelegate As WriteLogDelegate = Nothing
End Class
