Option Strict On
Option Explicit On
Option Infer Off

Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Channels
Imports System.Data.Common
Imports XPressEntry
Imports Twilio
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Alerts

<System.ComponentModel.DesignerCategory("code")>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerSession, IncludeExceptionDetailInFaults:=True, UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)> _
Partial Public Class cXPEServiceHost
    Implements IXPressEntryAPI, IXPressEntryAPICallbacks, IXPressEntryCommonAPI

    ''' <summary>
    ''' Each message is matched to a user by the sender's cell number. A null list does nothing.
    ''' Activities are collected here and raised only after the connection is closed.
    ''' </summary>
    Public Sub TwilioXPressEntryMessageHandler(lst As List(Of SMSMessage)) Implements IXPressEntryCommonAPI.TwilioXPressEntryMessageHandler
        Dim lstActivities As New List(Of ActivityData)
        Dim sErr As String = ""
        If lst Is Nothing Then
            Return
        End If
        Dim db As DbConnection = Nothing

        ' Any exception stops the rest of the batch, but muster activities already saved are still
        ' raised below.
        Try
            db = NewDBConnection(g_sConn, CType(-1, DB_TYPES))
            db.Open()
            Dim iServerReader As Integer
            Dim sReaderErr As String = ""
            'for now we map each Pathway back to the reader profile that is attached to the server - we could consider some kind of translation mapping later
            iServerReader = FindOrCreateServerReader(Nothing, Nothing, sReaderErr)
            For Each oSMS As SMSMessage In lst
                Dim iUserID As Integer = -1
                Dim sBadgeNo As String = ""
                Dim iBadgeID As Integer = -1
                Dim lstParameters As New List(Of DbParameter)
                lstParameters.Add(NewDbParameter("telephone_cell", DbType.String, oSMS.From, -1))
                ' A user with no badge still matches, with badge id -1. A user whose only badges
                ' are deleted does not match.
                Dim dt1 As DataTable = GetDataTableBySQL("SELECT users.id, badges.badge_no, badges.id AS badge_id FROM users LEFT JOIN badges ON badges.user_id = users.id WHERE (telephone_cell = @telephone_cell) AND (users.deleted_at IS NULL) AND (badges.deleted_at IS NULL)",
                                           lstParameters, db, Nothing, sErr)
                If dt1 IsNot Nothing AndAlso dt1.Rows.Count > 0 Then
                    ' One user with several live badges also returns several rows. Either way only
                    ' the first row is used.
                    If dt1.Rows.Count > 1 Then
                        sErr = "Found more than one user with the phone number: " & oSMS.From
                        AddToAppSpecificDatabaseLog(sErr, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
                    End If
                    iUserID = NullToInteger(dt1.Rows(0)("id"), -1)
                    sBadgeNo = NullToString(dt1.Rows(0)("badge_no"), "")
                    iBadgeID = NullToInteger(dt1.Rows(0)("badge_id"), -1)

                    Dim sUserName As String = GetFieldFromID(iUserID, "users", "name", "", db, Nothing, "id", "", True)
                    Dim iZoneID As Integer = CInt(GetFieldFromID(iUserID, "user_occupancy", "current_zone_id", "", db, Nothing, "id", "", True))
                    Dim iDoorID As Integer = -1

                    ' The match is a case-insensitive substring test. Muster is checked first, so
                    ' a body holding both keywords counts as a muster check-in. With muster-on-SMS
                    ' turned off, the SOS test still runs.
                    If oSMS.Body.ToLower.Contains(g_Settings.NotifyMusterResponse.ToLower) And g_Settings.EnableMusterOnSMS Then
                        Dim oMuster As New MusterActivityData
                        ' The mustering group comes from the profile of the server's own reader,
                        ' not from the user.
                        Dim iGroupID As Integer = ExecuteScalarQuery("SELECT reader_profiles.mustering_group_id as mustering_group_id from readers left join reader_profiles on readers.profile_id=reader_profiles.id where readers.id = " & iServerReader, "", db, Nothing, "")
                        ' The sent time is stored in UTC. A door id of -1 means no door.
                        If SaveMusterActivity(iServerReader, iBadgeID, sBadgeNo, SQL_DATE(oSMS.DateSent.ToUniversalTime), iUserID, -1,
                                              sUserName, iZoneID, iDoorID, iGroupID, oMuster, oSMS.Body, db, Nothing, sErr) Then
                            lstActivities.Add(oMuster)
                        End If
                    ElseIf oSMS.Body.ToLower.Contains(g_Settings.NotifySOSResponse.ToLower) Then
                        'this is a request for help so universal alert pop-up, the alert will play a sound regardless
                        modAlerts.AddNewAlert("Incoming message from user", "User: " & sUserName & vbCrLf & "Message: " & oSMS.Body & vbCrLf & "Phone Number: " & oSMS.From, "Muster Message", ALERT_SOURCE_TYPES.ALERT_SOURCE_EVENT_LOG, False, -1)

                    End If
                End If
            Next
        Catch ex As Exception
            sErr = ex.Message
            AddToAppSpecificDatabaseLog(sErr, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        Finally
            If db IsNot Nothing Then
                If db.State = ConnectionState.Open Then
                    db.Close()
                End If
                db = Nothing
            End If
        End Try
        ' This is raised outside the Try, so a handler failure is not logged by the catch above.
        If lstActivities.Count > 0 Then
            RaiseEvent ActivityCreated(lstActivities)
        End If
    End Sub

    ''' <summary>
    ''' The handler exists only while at least one alert type is set to something other than -1.
    ''' </summary>
    Public Sub EnableOrUpdateAlertQueueManager(db As cDb) Implements IXPressEntryCommonAPI.EnableOrUpdateAlertQueueManager
        If g_Settings.AlertTypeOnMuster <> -1 Or g_Settings.AlertTypeOnRFIDError <> -1 Or g_Settings.AlertTypeOnDataManagerError <> -1 Then
            ' The handler is built once, so a later call with a different db keeps the first one.
            If g_alertQueueHandler Is Nothing = True Then
                g_alertQueueHandler = New modAlerts.AlertQueueHandler(db)
                AddAlertEventHandlers()
            End If
        Else
            If g_alertQueueHandler Is Nothing = False Then
                CloseAlertQueueHandler()
            End If
        End If
    End Sub

    Private Sub CloseAlertQueueHandler()
        If g_alertQueueHandler Is Nothing = False Then
            g_alertQueueHandler.Close()
            g_alertQueueHandler = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Each call replaces any pending one-shot timer, which delays the run (a debounce). Static
    ''' locals in an instance method belong to that instance, so with per-session instancing each
    ''' session has its own timers.
    ''' </summary>
    Public Sub DataManagerActualSendActivitiesIfAvailable() Implements IXPressEntryCommonAPI.DataManagerActualSendActivitiesIfAvailable
        Static staticTimerSending As Threading.Timer = Nothing
        Static staticTimerImportSending As Threading.Timer = Nothing
        If g_ExternalDataManager IsNot Nothing Then
            If staticTimerSending IsNot Nothing Then
                SyncLock o_iActivityTimerSendingLock 'reset the timer
                    ' The delay is 1000 ms while a run is in progress and 50 ms otherwise. A call
                    ' during a run therefore schedules the next run about 1 s later, instead of 50
                    ' ms.
                    staticTimerSending.Change(iActivityTimerSending, Threading.Timeout.Infinite)
                End SyncLock
                staticTimerSending.Dispose()
                staticTimerSending = Nothing
            End If

            'can an external API do any sending?
            staticTimerSending = New Threading.Timer(Sub() RunDMSendActivitySync(), Nothing, iActivityTimerSending, Threading.Timeout.Infinite)
        End If
        If g_lsActivitySyncs IsNot Nothing AndAlso g_lsActivitySyncs.Count > 0 Then
            'Pull data from DB and send 
            If staticTimerImportSending IsNot Nothing Then
                SyncLock o_iImportActivityTimerSendingLock 'reset the timer
                    staticTimerImportSending.Change(iImportActivityTimerSending, Threading.Timeout.Infinite)
                End SyncLock
                staticTimerImportSending.Dispose()
                staticTimerImportSending = Nothing
            End If

            staticTimerImportSending = New Threading.Timer(Sub() RunImportsForActivitySync(), Nothing, iImportActivityTimerSending, Threading.Timeout.Infinite)
        End If
    End Sub

    ''' <summary>
    ''' The delay is held at 1000 ms during the run and set back to 50 ms in Finally, even if the
    ''' import throws.
    ''' </summary>
    Private Sub RunImportsForActivitySync()
        Try
            If g_lsActivitySyncs IsNot Nothing AndAlso g_lsActivitySyncs.Count > 0 Then
                SyncLock o_iImportActivityTimerSendingLock
                    iImportActivityTimerSending = 1000
                End SyncLock
                For Each oImport As ThreadedStartupImport In g_lsActivitySyncs
                    oImport.RunImportInThreadNow(AddressOf XPE_StartupImportLoggedEvent)
                Next
            End If
        Catch ex As Exception
            AddToAppSpecificDatabaseLog("Error in RunImportsForActivitySync:" & GetExceptionText(ex, 25), LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        Finally
            SyncLock o_iImportActivityTimerSendingLock
                iImportActivityTimerSending = 50
            End SyncLock
        End Try
    End Sub
    ''' <summary>
    ''' This keeps the same 1000 ms / 50 ms delay rule as the import run, under its own lock.
    ''' </summary>
    Private Sub RunDMSendActivitySync()
        Try
            If g_ExternalDataManager IsNot Nothing Then
                SyncLock o_iActivityTimerSendingLock
                    iActivityTimerSending = 1000
                End SyncLock
                g_ExternalDataManager.SendActivitySync()
            End If
        Catch ex As Exception
            AddToAppSpecificDatabaseLog("Error in RunDMSendActivitySync:" & GetExceptionText(ex, 25), LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        Finally
            SyncLock o_iActivityTimerSendingLock
                iActivityTimerSending = 50
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Errors are logged and not rethrown, so one failed import stops the remaining ones in the
    ''' list.
    ''' </summary>
    Private Sub RunStartupImportsOnFrontEndLoad()
        Try
            If g_lsStartupSyncs IsNot Nothing AndAlso g_lsStartupSyncs.Count > 0 Then
                For Each oImport As ThreadedStartupImport In g_lsStartupSyncs
                    oImport.RunImportInThreadNow(AddressOf XPE_StartupImportLoggedEvent)
                Next
            End If
        Catch ex As Exception
            AddToAppSpecificDatabaseLog("Error in RunStartupImportsOnFrontEndLoad:" & GetExceptionText(ex, 25), LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        End Try
    End Sub

    ''' <summary>
    ''' This returns Nothing when the query fails, with sErr set, and an empty list when there are
    ''' no rows.
    ''' </summary>
    Public Function GetBadgeActivity(filterType As ApplicationDataTypes, lstFilterIDS As List(Of Integer), sFilterText As String, dMoreRecentThan As Date, iLimit As Integer,
                                    iOffset As Integer, ByRef sErr As String) As List(Of ActivityData) Implements IXPressEntryAPI.GetBadgeActivity
        Dim dt As DataTable = GetBadgeActivityDataTable(filterType, lstFilterIDS, sFilterText, dMoreRecentThan, iLimit, iOffset, sErr)
        If dt Is Nothing Then
            Return Nothing
        End If

        dt.TableName = "badge_activities"
        Dim lstActivities As New List(Of ActivityData)
        For Each row As DataRow In dt.Rows
            lstActivities.Add(New BadgeActivityData(row, True))
        Next
        Return lstActivities
    End Function

    Public Function GetBadgeActivityDataTable(filterType As ApplicationDataTypes, lstFilterIDS As List(Of Integer), sFilterText As String, dMoreRecentThan As Date, iLimit As Integer,
                                    iOffset As Integer, ByRef sErr As String) As DataTable Implements IXPressEntryAPI.GetBadgeActivityDataTable
        WriteLog("GetBadgeActivityDataTable", LOG_TYPE.VERBOSE, LOG_SOURCE.SERVICE)
        Dim sSQL As String = ""

        ' For example, ids 3, 7 and 9 become "3,7,9" inside the IN list.
        Dim sIDSList As String = ""
        For Each i As Integer In lstFilterIDS
            sIDSList &= i & ","
        Next
        sIDSList = sIDSList.TrimEnd(","c)
        Select Case filterType
            Case ApplicationDataTypes.ItemTypeDoor
                sSQL = "WHERE door.id IN (" & sIDSList & ")"
            Case ApplicationDataTypes.ItemTypeReader
                sSQL = "WHERE reader.id IN (" & sIDSList & ")"
            Case ApplicationDataTypes.ItemTypeZone
                If lstFilterIDS.Contains(-1) = False Then  'don't filter on zones if passing in -1 (unassigned), we want to return all activities that have no assigned zones
                    sSQL = "WHERE (end_zone.id IN (" & sIDSList & ") OR z1.id IN (" & sIDSList & "))"
                End If
        End Select
        If sFilterText <> "" Then
            Dim sFilterSQL As String = CStr(GetActivitySQLFilterText(sFilterText))
            If sSQL.TrimStart(" "c).StartsWith("WHERE") = False Then
                sSQL = " WHERE " & sFilterSQL
            End If
            sSQL &= " AND " & sFilterSQL
        End If
        sSQL = GetActivitySQLForMainView(sSQL, dMoreRecentThan, iLimit)
        Dim dt As DataTable = GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
        If dt Is Nothing Then
            Return Nothing
        End If
        dt.TableName = "badge_activities"
        Return dt
    End Function

    Public Function GetTempBadges(ByRef sErr As String) As DataTable Implements IXPressEntryAPI.GetTempBadges
        WriteLog("GetTempBadges", LOG_TYPE.VERBOSE, LOG_SOURCE.SERVICE)
        ' Badges with no user, or whose user is deleted, come back as 'Unassigned' with user_id
        ' -1. Only live badges of a temporary type are listed.
        Dim dt As DataTable = GetDataTableBySQL("SELECT badges.id as id, badge_no,  CASE WHEN users.id IS NULL THEN 'Unassigned' ELSE " & GetSQLForFullName() & "END " &
            " as user_name,  CASE WHEN users.id IS NULL THEN -1 ELSE users.id END as user_id " &
            "from badges  INNER join badge_types on badge_types.id = badges.badge_type_id " &
            " LEFT JOIN users on users.id = badges.user_id AND users.deleted_at IS NULL " &
            " WHERE badges.deleted_at IS NULL AND badge_types.temporary <> 0 ", Nothing, Nothing, sErr)
        If dt IsNot Nothing Then
            dt.TableName = "badge_types"
        End If
        Return dt
    End Function

    Public Function SetTempBadgeToUser(iUserID As Integer, iBadgeID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.SetTempBadgeToUser
        WriteLog("SetTempBadgeToUser: UserID:" & iUserID & " BadgeID:" & iBadgeID, LOG_TYPE.VERBOSE, LOG_SOURCE.SERVICE)

        ' Only the badge id is checked. The user id goes into the update as given.
        If iBadgeID <= 0 Then
            sErr = "Invalid Parameter"
            Return False
        End If
        Dim iExists As Integer = ExecuteScalarQuery("SELECT COUNT(badges.id) from badges INNER JOIN badge_types on badge_types.id=badges.badge_type_id " &
                                                    "WHERE badges.deleted_at IS NULL AND badge_types.temporary <> 0 AND badges.id=" & iBadgeID, "", Nothing, Nothing, sErr)
        ' A negative count means the query itself failed, and sErr is left as the query set it.
        If iExists < 0 Then
            Return False
        ElseIf iExists = 0 Then
            sErr = "Badge is not a temporary badge"
            Return False
        ElseIf iExists <> 1 Then
            sErr = "Incorrect# of badges returned"
            Return False
        End If

        Dim sDate As String = "DATETIME('now')"
        ' For SQLite the timestamp is built in .NET as UTC text. FFFFFFF drops trailing zeros of
        ' the fraction.
        If g_iConnType = DB_TYPES.SQLITE Then
            Dim dDate As Date = Date.UtcNow
            sDate = "'" & Format(dDate, "yyyy-MM-dd HH:mm:ss.FFFFFFF") & "'"
        End If

        Dim sSQL As String = "UPDATE badges set updated_at=" & sDate & ", user_id=" & iUserID &
                             " WHERE id=" & iBadgeID
        Dim sSQLErr As String = ""

        ' A result of zero rows affected still returns True, and sErr is not changed here.
        Return (ExecuteNonQuery(sSQL, sSQLErr, Nothing, Nothing, 0) >= 0)

    End Function

    ''' <summary>
    ''' Auto-increment wins over decimal generation. If neither of those two settings is on, the
    ''' result is an empty string.
    ''' </summary>
    Public Function GetNextBadge() As String Implements IXPressEntryAPI.GetNextBadge
        Dim sBadgeNo As String = ""
        If g_Settings.AutoIncrementBadge = True Then
            sBadgeNo = GetNextAutoIncrementBadgeNo(Nothing, Nothing)
        ElseIf g_Settings.AutoGenerateDecimal = True Then
            sBadgeNo = AutoGenerateBadgeDecimal(Nothing, Nothing)
        ElseIf g_Settings.AutoGenerateHex = True Then
        End If
        Return sBadgeNo
    End Function

End Class
