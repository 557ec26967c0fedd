' Handles service shutdown, deferred activity syncing and the temporary-badge API calls.
' StopXPressEntryServerAndClasses tears down the queue processors, servers, data manager, RFID
' threads, Twilio listener and alert queue, and StartTCPIPServer rebuilds the legacy HTTP server.
' DataManagerActualSendActivitiesIfAvailable starts one-shot timers whose delays come from
' iActivityTimerSending and iImportActivityTimerSending. RunDMSendActivitySync and
' RunImportsForActivitySync set those delays while they run, taking the same locks as the
' scheduler. GetTempBadges and SetTempBadgeToUser work only on non-deleted badges whose badge type
' has a nonzero temporary flag.
Imports System.Data.Common
Imports System.ServiceModel
Imports System.Web
Imports System.xml
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Ralvaria.Alerts
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Encryption
Imports Ralvaria.Models
Imports Ralvaria.RFID
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.general
Imports Twilio
Imports XPressEntry
Imports XPressReports

Partial Public Class cXPEServiceHost
    Implements XPressEntry.IXPressEntryAPI
    Implements XPressEntry.IXPressEntryAPICallbacks
    Implements XPressEntry.IXPressEntryCommonAPI

#Region "Event Handlers"
#End Region

    Private Sub StartTCPIPServer()
        ' Stopping first means a re-enable builds a fresh HTTPServer from the current port and
        ' auth settings, rather than replacing a running instance without calling StopServer.
        If Not cHTTPServer Is Nothing Then StopTCPIPServer() 'If the server was started and we are re-enabling, let's re-load (in case the account settings need to be modified).
        ' When the legacy setting is off, no server is started, so after a restart cHTTPServer is
        ' left as Nothing.
        If g_Settings.UseLegacyHTTPServer Then
            XPressEntryHTTPAPI.SetActivityQueueProcessor(ActivityQueueProcessor, m_ServiceAuth)
            cHTTPServer = New HTTPServer(g_Settings.ServerPort, m_ServiceAuth)
            cHTTPServer.StartServer()
            AddcHTTPServerServerHandlers()
            AddHTTPAPIHandlers()
        End If

    End Sub
    Private Sub StopTCPIPServer()
        If Not cHTTPServer Is Nothing Then
            cHTTPServer.StopServer()
            cHTTPServer = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Each of the two queue processors is stopped inside its own Try, so a failure stopping one
    ''' still lets the other be stopped. Exceptions from the steps after them go to the caller and
    ''' skip whatever steps remain.
    ''' </summary>
    Public Sub StopXPressEntryServerAndClasses()
        Try
            If Not ActivityQueueProcessor Is Nothing Then
                ActivityQueueProcessor.StopProcessing()
                ActivityQueueProcessor = Nothing
            End If
        Catch ex As Exception
        End Try
        Try
            If Not AutoExitProcessor Is Nothing Then
                AutoExitProcessor.StopAutoExitProcessor()
                AutoExitProcessor = Nothing
            End If
        Catch ex As Exception

        End Try
        If Not oXPReportsService Is Nothing Then
            oXPReportsService.StopServiceHost()
            oXPReportsService = Nothing
        End If
        StopHTTPSServer()
        StopTCPIPServer()
        StopWebSocketServer()
        StopReaderStatusManager()
        StopWebOccupancy()
        modStartupImportHelpers.StopStartupImport()

        If Not g_ExternalDataManager Is Nothing Then
            g_ExternalDataManager.Dispose()
            g_ExternalDataManager = Nothing
        End If
        modXpressEntry.StopXPressReportsServers()
        If Not g_cXPERFID Is Nothing Then
            g_cXPERFID.CloseReaderThreads()
            g_cXPERFID = Nothing
        End If
        ' The listener is released only by clearing the reference. EnableOrUpdateTwilioManager
        ' creates a new one when SMS download is enabled again.
        If Not g_cTwilioListener Is Nothing Then
            g_cTwilioListener = Nothing
        End If

        CloseAlertQueueHandler()

    End Sub
    ''' <summary>
    ''' An existing listener only has its schedule updated, so its message handler is bound once, at
    ''' creation.
    ''' </summary>
    Public Sub EnableOrUpdateTwilioManager()
        If g_Settings.TwilioEnableSMSDownload Then
            If Not g_cTwilioListener Is Nothing Then
                g_cTwilioListener.TimerSchedule = g_Settings.TwilioDownloadScheduleTime
            Else
                g_cTwilioListener = New cTwilioListener(g_Settings.TwilioDownloadScheduleTime, New cTwilioListener.MessageHandlerDelegate(AddressOf TwilioXPressEntryMessageHandler))
            End If
        Else
            If Not g_cTwilioListener Is Nothing Then g_cTwilioListener = Nothing
        End If
    End Sub
    Private Sub CloseAlertQueueHandler()
        If Not g_alertQueueHandler Is Nothing Then
            g_alertQueueHandler.Close()
            g_alertQueueHandler = Nothing
        End If
    End Sub
    ''' <summary>
    ''' The Static timers persist between calls. Each call cancels and disposes the pending timer,
    ''' then schedules a new one-shot timer. Calls that arrive within the delay therefore collapse
    ''' into a single run. For example, three calls 10 ms apart while idle replace each other's
    ''' timers, and one sync runs about 50 ms after the last call.
    ''' </summary>
    Public Sub DataManagerActualSendActivitiesIfAvailable() Implements IXPressEntryCommonAPI.DataManagerActualSendActivitiesIfAvailable
        Static iActivityTimer As Threading.Timer = Nothing
        Static iImportActivityTimer As Threading.Timer = Nothing
        If Not g_ExternalDataManager Is Nothing Then
            'activities
            If Not iActivityTimer Is Nothing Then
                ' The delay field is read under the same lock that the Run methods take when they
                ' change it.
                SyncLock o_iActivityTimerSendingLock
                    iActivityTimer.Change(iActivityTimerSending, Threading.Timeout.Infinite)
                End SyncLock
                iActivityTimer.Dispose()
                iActivityTimer = Nothing
            End If

            ' Timeout.Infinite as the period makes the timer fire once.
            iActivityTimer = New Threading.Timer(Sub(o) RunDMSendActivitySync(), Nothing, iActivityTimerSending, Threading.Timeout.Infinite)
        End If

        ' The import timer is scheduled only when activity-triggered imports are configured,
        ' whether or not the external data manager exists.
        If Not modStartupImportHelpers.g_lsActivitySyncs Is Nothing AndAlso modStartupImportHelpers.g_lsActivitySyncs.Count > 0 Then
            If Not iImportActivityTimer Is Nothing Then
                SyncLock o_iImportActivityTimerSendingLock
                    iImportActivityTimer.Change(iImportActivityTimerSending, Threading.Timeout.Infinite)
                End SyncLock
                iImportActivityTimer.Dispose()
                iImportActivityTimer = Nothing
            End If

            iImportActivityTimer = New Threading.Timer(Sub(o) RunImportsForActivitySync(), Nothing, iImportActivityTimerSending, Threading.Timeout.Infinite)
        End If
    End Sub
    ''' <summary>
    ''' The delay is raised to 1000 ms while the imports run, so a call to the scheduler during this
    ''' time waits a second. The Finally block restores 50 ms even when an import throws.
    ''' </summary>
    Private Sub RunImportsForActivitySync()
        Try
            If Not modStartupImportHelpers.g_lsActivitySyncs Is Nothing AndAlso modStartupImportHelpers.g_lsActivitySyncs.Count > 0 Then
                SyncLock o_iImportActivityTimerSendingLock
                    iImportActivityTimerSending = 1000
                End SyncLock
                For Each sync In modStartupImportHelpers.g_lsActivitySyncs
                    ' Each configured activity sync is run in list order, and every one reports
                    ' through the same logged-event handler.
                    sync.RunImportInThreadNow(New cStartupImportData.LoggedEventEventHandler(AddressOf XPE_StartupImportLoggedEvent))
                Next
            End If
        Catch ex As Exception
            AddToAppSpecificDatabaseLog("Error in RunImportsForActivitySync:" & GetExceptionText(ex, 25), Logging.LOG_TYPE.WARNING, Logging.LOG_SOURCE.SYSTEM)
        Finally
            SyncLock o_iImportActivityTimerSendingLock
                iImportActivityTimerSending = 50
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' This mirrors RunImportsForActivitySync. The send delay is 1000 ms while SendActivitySync
    ''' runs and returns to 50 ms afterward, including after a logged exception.
    ''' </summary>
    Private Sub RunDMSendActivitySync()
        Try
            If Not g_ExternalDataManager Is Nothing Then
                SyncLock o_iActivityTimerSendingLock
                    iActivityTimerSending = 1000
                End SyncLock
                g_ExternalDataManager.SendActivitySync()
            End If
        Catch ex As Exception
            AddToAppSpecificDatabaseLog("Error in RunDMSendActivitySync:" & GetExceptionText(ex, 25), Logging.LOG_TYPE.WARNING, Logging.LOG_SOURCE.SYSTEM)
        Finally
            SyncLock o_iActivityTimerSendingLock
                iActivityTimerSending = 50
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' An exception is logged as a warning and not rethrown, so the front-end load continues even
    ''' if a startup import fails.
    ''' </summary>
    Private Sub RunStartupImportsOnFrontEndLoad()
        Try
            If Not modStartupImportHelpers.g_lsStartupSyncs Is Nothing AndAlso modStartupImportHelpers.g_lsStartupSyncs.Count > 0 Then
                For Each sync In modStartupImportHelpers.g_lsStartupSyncs
                    sync.RunImportInThreadNow(New cStartupImportData.LoggedEventEventHandler(AddressOf XPE_StartupImportLoggedEvent))
                Next
            End If
        Catch ex As Exception
            AddToAppSpecificDatabaseLog("Error in RunStartupImportsOnFrontEndLoad:" & GetExceptionText(ex, 25), Logging.LOG_TYPE.WARNING, Logging.LOG_SOURCE.SYSTEM)
        End Try
    End Sub

#Region "Delegate Functions"
    ''' <summary>
    ''' Returns id, badge_no, user_name and user_id. A badge with no live user gets 'Unassigned' and
    ''' -1. Because the deleted_at test sits in the LEFT JOIN condition, a badge held by a deleted
    ''' user is still listed, as Unassigned.
    ''' </summary>
    Public Function GetTempBadges(ByRef sErr As String) As DataTable Implements IXPressEntryCommonAPI.GetTempBadges
        WriteLog("GetTempBadges", Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
        Dim dt As System.Data.DataTable = GetDataTableBySQL("SELECT badges.id as id, badge_no, " & _
                                                    " CASE WHEN users.id IS NULL THEN 'Unassigned' ELSE " & modDatabase.GetSQLForFullName & "END " & _
                                                    " as user_name, " & _
                                                    " CASE WHEN users.id IS NULL THEN -1 ELSE users.id END as user_id" & _
                                                    " from badges " & _
                                                    " INNER join badge_types on badge_types.id = badges.badge_type_id " & _
                                                    " LEFT JOIN users on users.id = badges.user_id AND users.deleted_at IS NULL " & _
                                                    " WHERE badges.deleted_at IS NULL AND badge_types.temporary <> 0 ", Nothing, Nothing, sErr)
        ' Nothing means the query failed; the error text reaches the caller through sErr.
        If dt Is Nothing Then Return Nothing
        ' The table is named badge_types even though each row is a badge.
        dt.TableName = "badge_types"
        Return dt
    End Function
    Public Function SetTempBadgeToUser(iUserID As Integer, iBadgeID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryCommonAPI.SetTempBadgeToUser
        WriteLog("SetTempBadgeToUser: UserID:" & iUserID & " BadgeID:" & iBadgeID, Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
        ' Only the badge id is validated; iUserID is written into the update as given.
        If iBadgeID <= 0 Then
            sErr = "Invalid Parameter"
            Return False
        End If
        ' The count confirms the badge exists, is not deleted and has a temporary type. A negative
        ' count means the query itself failed, with sErr filled by ExecuteScalarQuery.
        Dim iRecCount As Integer = ExecuteScalarQuery("SELECT COUNT(badges.id) from badges" &
                                                                       " INNER JOIN badge_types on badge_types.id=badges.badge_type_id" &
                                                                       " WHERE badges.deleted_at IS NULL AND badge_types.temporary <> 0 AND badges.id=" & iBadgeID, "", Nothing, Nothing, sErr)

        If iRecCount < 0 Then
            Return False
        ElseIf iRecCount = 0 Then
            sErr = "Badge is not a temporary badge"
            Return False
        ElseIf iRecCount <> 1 Then
            sErr = "Incorrect# of badges returned"
            Return False
        Else
            Dim sSQL As String
            ' SQLite evaluates the current time inside the statement. PostgreSQL instead gets a
            ' quoted UTC literal, where FFFFFFF drops trailing zero fractional digits.
            Dim sSQLUTCDate As String = "DATETIME('now')" 'Set as default for SQLite
            If g_iConnType = DB_TYPES.POSTGRESQL Then
                Dim dUtcNow As DateTime = DateTime.UtcNow
                sSQLUTCDate = "'" & Format(dUtcNow, "yyyy-MM-dd HH:mm:ss.FFFFFFF") & "'"
            End If
            sSQL = "UPDATE badges set updated_at=" & sSQLUTCDate & ", user_id=" & iUserID & " WHERE id=" & iBadgeID
            Dim sOutput As String = ""
            ' Success is any non-negative result. sErr is not set here, so a failed update shows
            ' up only as False.
            Dim iResult As Integer = ExecuteNonQuery(sSQL, sOutput, Nothing, Nothing, 0)
            Return iResult >= 0
        End If

    End Function
    Public Function GetNextBadge() As String Implements IXPressEntryCommonAPI.GetNextBadge
        Dim sBadge As String = ""
        ' Settings are checked in this order, so auto-increment wins when both it and decimal
        ' generation are enabled. With neither set, the result is an empty string.
        If g_Settings.AutoIncrementBadge Then
            sBadge = GetNextAutoIncrementBadgeNo(Nothing, Nothing)
        ElseIf g_Settings.AutoGenerateDecimal Then
            sBadge = AutoGenerateBadgeDecimal(Nothing, Nothing)
        ElseIf g_Settings.AutoGenerateHex Then
        End If
        Return sBadge
    End Function

#End Region

End Class
