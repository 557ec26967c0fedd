' Builds, restarts and tears down the host's background workers and timers, and implements a
' legacy entry/exit call and two map view summary calls for the service API. The reader status
' manager, activity queue processor and auto-exit processor are held in fields of the main class,
' and the host's own handlers are subscribed to their events, so their output flows back into this
' class for logging, client callbacks and occupancy updates. The log-limit and user access reset
' timers, the activity queue processor and the auto-exit processor first stop and release any
' existing instance before creating a new one, so calling them again replaces the worker rather
' than adding a second one. Settings come from modXpressEntry.g_Settings and database access uses
' g_sConn.
Imports XPressEntryServicesHost.XPressEntry
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.RFID
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports XPressReportsBackend
Imports System.ServiceModel
Imports System.Threading

Partial Public Class cXPEServiceHost '*must* be same in all parts

    'Multipart fields and subs that live in the main class instance
    'goes here, Or in the correct sub-parts

#Region "Timers"

#End Region

#Region "IXPressEntryAPICallbacks"

#End Region

#Region "API Versions"

    ''' <summary>
    ''' Starts running APIv2 server
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub StartApiV2Server()
    End Sub

    Private Sub HandleApiV2ClientAuthentication(authenticationId As Guid, mnemonic As String)
    End Sub
#End Region

#Region "Websocket Server"

    ''' <summary>
    ''' Stops the websocket server
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub StopWebSocketServer()
        ' Stop, then dispose, then clear the field, so a later start or stop sees no server and
        ' does not act on a disposed one.
        If Not oXPEWebSocketServer Is Nothing Then
            oXPEWebSocketServer.StopServer()
            oXPEWebSocketServer.Dispose()
            oXPEWebSocketServer = Nothing
        End If
    End Sub

#End Region

#Region "Reader Status Manager"
    ''' <summary>
    ''' Starts running Reader Status manager
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub StartReaderStatusManager()
        ' Creates the manager only once; later calls keep the existing instance, so the
        ' ReaderStatusUpdated handler is never attached twice.
        If oReaderStatusManager Is Nothing Then
            oReaderStatusManager = New ReaderStatusManager(AddressOf WriteLog, g_sConn)
            AddHandler oReaderStatusManager.ReaderStatusUpdated, AddressOf ReaderStatusChanged
        End If
    End Sub
    ''' <summary>
    ''' Stops the Reader Status Manager
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub StopReaderStatusManager()
        ' Clearing the field after disposal lets StartReaderStatusManager build a fresh manager
        ' next time.
        If oReaderStatusManager IsNot Nothing Then
            oReaderStatusManager.Dispose()
            oReaderStatusManager = Nothing
        End If
    End Sub
#End Region

#Region "TimerReset"
    ''' <summary>
    ''' Sets up the log limits timer
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetLogLimitsTimer()
        If Not m_tmrLogLimits Is Nothing Then
            ' Change(-1, -1) halts any further callbacks before the timer is disposed and
            ' replaced.
            m_tmrLogLimits.Change(-1, -1)
            m_tmrLogLimits.Dispose()
            m_tmrLogLimits = Nothing
        End If

        ' Always true after the teardown above, so every call schedules a new timer using current
        ' settings.
        If m_tmrLogLimits Is Nothing Then
            ' Converts minutes to milliseconds; for example 5 minutes gives 300000, so
            ' RunLogLimiting first runs after 5 minutes and then every 5 minutes.
            Dim interval As Integer = modXpressEntry.g_Settings.LogPurgeMinutes * 60000
            m_tmrLogLimits = New Threading.Timer(Sub(o) RunLogLimiting(), Nothing, interval, interval)
        End If
    End Sub

    ''' <summary>
    ''' Sets up the reset time of the User Access Count
    ''' </summary>
    ''' <remarks></remarks>

    Private Sub SetUserAccessCountResetTimer()
        ' The old timer is stopped whether or not the feature is still enabled, so turning the
        ' setting off leaves no reset timer running.
        If m_tmrUserAccessReset IsNot Nothing Then
            m_tmrUserAccessReset.Change(-1, -1)
            m_tmrUserAccessReset.Dispose()
            m_tmrUserAccessReset = Nothing
        End If

        ' A new timer is only built when settings are loaded and the reset time feature is
        ' enabled.
        If m_tmrUserAccessReset Is Nothing AndAlso modXpressEntry.g_Settings IsNot Nothing AndAlso modXpressEntry.g_Settings.EnableUserAccessCountResetTime Then
            Dim resettime As Integer = modXpressEntry.g_Settings.UserAccessCountResetTime

            WriteLog("User Access Count Reset time set to " & CStr(resettime) & " hours at every day", LOG_TYPE.DEBUG, LOG_SOURCE.API)
            ' The setting is whole hours after midnight; the time of day is built from hours only,
            ' with zero minutes and seconds.
            Dim givenTime = New TimeSpan(resettime, 0, 0) 'Reset time set in settings

            Dim currentTime = DateTime.Now
            Dim resettime_today = currentTime.Date.Add(givenTime)

            ' Example: at 14:30 with a setting of 3, today's 03:00 is already past, so the reset
            ' moves to 03:00 tomorrow and the first delay is 12 hours 30 minutes.
            If resettime_today < currentTime Then
                ' If the given time already passed today, schedule for tomorrow
                resettime_today = resettime_today.AddDays(1)
            End If

            Dim interval = resettime_today - currentTime
            ' After the first run the timer repeats every 24 hours counted from that run, not
            ' re-read from the clock each day.
            m_tmrUserAccessReset = New Threading.Timer(AddressOf RunUserAccessCountReset, Nothing, interval, TimeSpan.FromDays(1))
        End If
    End Sub
#End Region

#Region "Activity Queues"
    ''' <summary>
    ''' Sets up the thread to process incoming activities and update the data manager queue
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub StartActivityQueueProcessor()
        ' Unhooking the old processor's events before stopping it keeps its late events from
        ' reaching the host handlers alongside the new processor's.
        If Not ActivityQueueProcessor Is Nothing Then
            RemoveHandler ActivityQueueProcessor.LocalUsersCreated, AddressOf ActivityQueueLocalUsersCreated
            RemoveHandler ActivityQueueProcessor.MusterActivityFinishedByHttp, AddressOf MusterFinishedByHTTPServer
            RemoveHandler ActivityQueueProcessor.ServerActivity, AddressOf ActivityQueueServerActivityData
            RemoveHandler ActivityQueueProcessor.ServerLogEntry, AddressOf ServerLogActivity
            RemoveHandler ActivityQueueProcessor.ReaderLocationsUpdated, AddressOf ActivityQueueReaderLocationsUpdated
            ActivityQueueProcessor.StopProcessing()
            ActivityQueueProcessor = Nothing
        End If

        ' The new processor is given HandleHandheldActivityRecord to handle each handheld activity
        ' record it takes from the queue.
        ActivityQueueProcessor = New cActivityQueueProcessing(AddressOf HandleHandheldActivityRecord)
        AddHandler ActivityQueueProcessor.LocalUsersCreated, AddressOf ActivityQueueLocalUsersCreated
        AddHandler ActivityQueueProcessor.MusterActivityFinishedByHttp, AddressOf MusterFinishedByHTTPServer
        AddHandler ActivityQueueProcessor.ServerActivity, AddressOf ActivityQueueServerActivityData
        AddHandler ActivityQueueProcessor.ServerLogEntry, AddressOf ServerLogActivity
        AddHandler ActivityQueueProcessor.ReaderLocationsUpdated, AddressOf ActivityQueueReaderLocationsUpdated
    End Sub
    ''' <summary>
    ''' Activities raised by the queue processor are first pushed to connected clients, then the
    ''' data manager is asked to send any activities it has waiting.
    ''' </summary>
    Private Sub ActivityQueueServerActivityData(lst As List(Of ActivityData))
        ActivityCreatedCallback(lst) 'Outbound to clients
        DataManagerActualSendActivitiesIfAvailable()
    End Sub
#End Region

#Region "Auto Exit Processor"
    ''' <summary>
    ''' Starts the Auto exit activity processor timer
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub StartAutoExitProcesser()
        ' Same teardown as the activity queue: detach handlers, stop, clear, then rebuild with the
        ' current check interval.
        If Not AutoExitProcessor Is Nothing Then
            RemoveHandler AutoExitProcessor.ServerActivity, AddressOf ActivityCreatedCallback
            RemoveHandler AutoExitProcessor.UserLastZoneActivity, AddressOf SaveUserOccupancyHelper
            AutoExitProcessor.StopAutoExitProcessor()
            AutoExitProcessor = Nothing
        End If
        ' The check interval in seconds and the logging delegate are read from settings when the
        ' processor is built, so a changed interval needs this method to run again.
        AutoExitProcessor = New cAutoExitProcessing(modXpressEntry.g_Settings.AutoExitCheckInSeconds, AddressOf WriteLog)
        AddHandler AutoExitProcessor.ServerActivity, AddressOf ActivityCreatedCallback
        AddHandler AutoExitProcessor.UserLastZoneActivity, AddressOf SaveUserOccupancyHelper
    End Sub

#End Region

#Region "IXPressEntryCommonAPI - External User Control (Deprecated)"
    ''' <summary>
    ''' Saves entry activity to the database based on the reader. Doesn't seem to be called.
    ''' Must be pushing API event
    ''' </summary>
    ''' <param name="iUserID"></param>
    ''' <param name="sUserName"></param>
    ''' <param name="iBadgeID"></param>
    ''' <param name="sBadgeNo"></param>
    ''' <param name="bAccessGranted"></param>
    ''' <param name="iReaderID"></param>
    ''' <param name="iDoorID"></param>
    ''' <param name="dtTimestamp"></param>
    ''' <param name="bEntryDirection"></param>
    ''' <param name="actRet"></param>
    ''' <param name="sMessage"></param>
    ''' <param name="iOccupants"></param>
    ''' <param name="sDestination"></param>
    ''' <param name="sCompany"></param>
    ''' <param name="sErr"></param>
    ''' <param name="sFullData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EnterExitUser(iUserID As Integer, _
                                              sUserName As String, _
                                              iBadgeID As Integer, _
                                              sBadgeNo As String, _
                                              bAccessGranted As Boolean, _
                                              iReaderID As Integer, _
                                              iDoorID As Integer, _
                                              dtTimestamp As DateTime, _
                                              bEntryDirection As Boolean, _
                                              ByRef actRet As BadgeActivityData, _
                                              ByVal sMessage As String, _
                                              ByVal iOccupants As Integer, _
                                              ByVal sDestination As String, _
                                              ByVal sCompany As String, _
                                              ByRef sErr As String, _
                                              ByVal sFullData As String) As Boolean Implements XPressEntry.IXPressEntryCommonAPI.EnterExitUser
        Dim bRet As Boolean = False
        WriteLog("EnterExitUser Called : " & sUserName & ":" & sBadgeNo & ":Access Granted :" & bAccessGranted & ":" & dtTimestamp & ":" & sMessage, LOG_TYPE.ACTIONS, LOG_SOURCE.API)

        ' Both zones stay -1 when the door is not found or its zone columns are null, and the
        ' activity is still saved with those values.
        Dim iDestZoneID As Integer = -1
        Dim iSrcZoneID As Integer = -1

        Dim iActID As Integer = -1
        Dim sQ As String = "SELECT * from doors where id=" & CStr(iDoorID)
        Dim dr As Data.DataRowCollection, sDRErr As String = ""
        dr = GetDataRowsBySQL(sQ, Nothing, Nothing, sDRErr, -1)
        If Not dr Is Nothing AndAlso dr.Count > 0 Then

            ' Exit (False) moves the user from zone_1 to zone_2, entry moves from zone_2 to
            ' zone_1; for a door with zone_1 = 5 and zone_2 = 8, an entry gives source 8 and
            ' destination 5.
            If Not bEntryDirection Then
                iDestZoneID = NullToInteger(dr(0).Item("zone_2_id"), -1)
                iSrcZoneID = NullToInteger(dr(0).Item("zone_1_id"), -1)
            Else
                iDestZoneID = NullToInteger(dr(0).Item("zone_1_id"), -1)
                iSrcZoneID = NullToInteger(dr(0).Item("zone_2_id"), -1)
            End If
        End If

        ' The connection is opened here for SaveEntryActivity and closed by the Using block even
        ' if the save throws.
        Using oConn As Data.Common.DbConnection = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
            oConn.Open()
            ' SaveEntryActivity fills actRet through ByRef and reports failure text through sErr;
            ' that same actRet is what the caller receives.
            bRet = SaveEntryActivity(iUserID, sUserName, iBadgeID, sBadgeNo, bAccessGranted, iReaderID, iDoorID, dtTimestamp, iSrcZoneID, iDestZoneID, actRet, sMessage, -1, 1, "", sCompany, oConn, Nothing, sErr, sFullData, iActID, "", -1)

            If bRet Then
                ' Only saved activities with access granted update the user's last zone, using the
                ' record just written.
                If (bAccessGranted) Then 'Send updated user info message
                    Dim lz As New UserLastZoneData(actRet)
                    UserLastZoneHasChanged(New List(Of UserLastZoneData) From {lz})
                End If
            End If
        End Using

        ' False means the save did not succeed, with the reason left in sErr.
        Return bRet
    End Function
#End Region

#Region "IXPressEntryX Common APIv2 Extensions"

    ''' <summary>
    ''' Gets map view summary
    ''' </summary>
    ''' <param name="mvd">Map view Summary object</param>
    ''' <param name="sErr">Error string</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetMapViewSummary(ByRef mvd As MapViewSummaryData, ByRef sErr As String) As Boolean Implements XPressEntry.IXPressEntryAPICommonAPIv2.GetMapViewSummary
        Dim Sdata As MapViewSummaryData = Nothing
        ' The summary definition is looked up by the id the caller placed in mvd.
        Sdata = GetDataObject(ApplicationDataTypes.adtMapViewSummaries, mvd.id, sErr)

        Try
            ' Runs the definition's stored SQL as a scalar and writes the value into the caller's
            ' own object; any exception is turned into error text and a False result.
            mvd.query_result_value = ExecuteScalarQuery(Sdata.query_sql, sErr, Nothing, Nothing, "")
            If Sdata IsNot Nothing Then
                Return True
            End If
            Return False
        Catch Ex As Exception
            sErr = GetExceptionText(Ex, 25)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Gets a list of summaries for a given map view
    ''' </summary>
    ''' <param name="iMapViewID">Map view ID</param>
    ''' <param name="sErr">Error string</param>
    ''' <returns>List of map view summaries</returns>
    ''' <remarks></remarks>
    Public Function GetMapViewSummaries(iMapViewID As Integer, ByRef sErr As String) As List(Of MapViewSummaryData) Implements XPressEntry.IXPressEntryAPICommonAPIv2.GetMapViewSummaries
        Dim lstSummaries As New List(Of MapViewSummaryData)
        Try
            ' Rows are read in display_order, so the returned list keeps the order the summaries
            ' are meant to be shown in.
            Dim dt = GetDataTableBySQL("SELECT * FROM map_view_summaries WHERE map_view_id=" & CStr(iMapViewID) & " ORDER BY display_order ASC ", Nothing, Nothing, sErr)
            If dt IsNot Nothing Then
                For Each dr As DataRow In dt.Rows
                    Dim mvd As New MapViewSummaryData(dr)
                    ' Each summary is run through GetCountFromSummaryQuery before execution, and a
                    ' literal is passed as the error argument, so a failure inside one query is
                    ' not reported in sErr.
                    mvd.query_result_value = ExecuteScalarQuery(MapViewSummaryData.GetCountFromSummaryQuery(mvd.query_sql), "", Nothing, Nothing, "")
                    lstSummaries.Add(mvd)
                Next
            End If
        Catch Ex As Exception
            ' Any exception discards the summaries gathered so far and returns Nothing, while a
            ' missing table or no matching rows returns an empty list, so callers must check for
            ' both.
            sErr = "Error in GetMapViewSummaries: " & GetExceptionText(Ex, 25)
            Return Nothing
        End Try

        Return lstSummaries
    End Function

#End Region

End Class
