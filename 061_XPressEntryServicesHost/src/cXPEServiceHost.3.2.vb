Imports System.Data.Common
Imports System.Threading
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.DatabaseSync

<System.ComponentModel.DesignerCategory("code")>
<System.ServiceModel.ServiceBehavior(InstanceContextMode:=ServiceModel.InstanceContextMode.PerSession, IncludeExceptionDetailInFaults:=True, UseSynchronizationContext:=False, ConcurrencyMode:=ServiceModel.ConcurrencyMode.Multiple)> _
Partial Public Class cXPEServiceHost
    Implements XPressEntry.IXPressEntryAPI, XPressEntry.IXPressEntryAPICallbacks, XPressEntry.IXPressEntryCommonAPI

#Region " Global Webservice Routines "
    Public Sub AlarmCreatedCallback(alarmData As Ralvaria.Models.AlarmActivityData) Implements XPressEntry.IXPressEntryAPICallbacks.AlarmCreatedCallback
        WriteLog("IXPressEntrySDKCallbacks_AlarmsActivityCreatedCallBack: ", Logging.LOG_TYPE.DEBUG, Logging.LOG_SOURCE.API)

        'pass back to web clients
        For Each kvp In connectedClients.Values
            ' Each client is tried on its own, so one failing client does not stop the others or
            ' the global event from getting the alarm.
            Try
                kvp.Value.AlarmCreatedCallback(alarmData)
            Catch ex As Exception

            End Try
        Next

        'jump this to global handler also
        RaiseEvent AlarmCreated(alarmData)

        Return
    End Sub

#End Region

#Region " API V2 Server "
    Private Sub StartApiV2Server()

    End Sub

    Private Sub HandleApiV2ClientAuthentication(authenticationId As Guid, mnemonic As String)

    End Sub

#End Region

#Region " WebSocket Connection Routines "
    Private Sub StartWebSocketServer()
        ' The socket server runs when the legacy HTTP server is off or SSL is wanted; otherwise
        ' any running server is stopped, so turning both off shuts it down.
        If Not g_Settings.UseLegacyHTTPServer OrElse g_Settings.WebSocketSSL Then
            Dim nURL As Integer = -1
            Dim tmpUseSSL As Integer = -1
            ' -1 leaves a listener off. Plain HTTP opens only when the legacy server is off and
            ' either SSL is off or HTTP is allowed alongside it. With legacy on and SSL on, only
            ' the SSL port opens.
            If Not g_Settings.UseLegacyHTTPServer AndAlso (Not g_Settings.WebSocketSSL OrElse g_Settings.AllowHTTPWhileSSL) Then
                nURL = CInt(g_Settings.ServerPort)
            End If
            If g_Settings.WebSocketSSL Then
                tmpUseSSL = g_Settings.ServerSSLPort
            End If

            oXPEWebSocketServer = New cXPEWebSocketServer(nURL, tmpUseSSL, g_Settings.WebSocketPushInterval, AddressOf XPressEntryHTTPAPI.GetCachedVersionsResponse, AddressOf WriteLog)

            If oXPEWebSocketServer IsNot Nothing Then
                RemoveHandler CachedVersionsHandler.CachedVersionChanged, AddressOf oXPEWebSocketServer.tcSendVersionToClients
                AddHandler CachedVersionsHandler.CachedVersionChanged, AddressOf oXPEWebSocketServer.tcSendVersionToClients

                ' Handlers are attached before StartServer so a reader stream that connects right
                ' after start is not missed.
                RemoveHandler oXPEWebSocketServer.ReaderStreamConnected, AddressOf ReaderStreamConnected
                AddHandler oXPEWebSocketServer.ReaderStreamConnected, AddressOf ReaderStreamConnected

                RemoveHandler oXPEWebSocketServer.ReaderStreamDisconnected, AddressOf ReaderStreamDisconnected
                AddHandler oXPEWebSocketServer.ReaderStreamDisconnected, AddressOf ReaderStreamDisconnected

                oXPEWebSocketServer.StartServer()
            End If
        Else
            StopWebSocketServer()
        End If
    End Sub

    Private Sub StopWebSocketServer()
        If oXPEWebSocketServer IsNot Nothing Then
            oXPEWebSocketServer.StopServer()
            oXPEWebSocketServer.Dispose()
            ' Clearing the field lets Start and Stop be called again in any order.
            oXPEWebSocketServer = Nothing
        End If
    End Sub

#End Region

#Region " Log Files "
    Private Sub SetLogLimitsTimer()
        ' The old timer is stopped and disposed first so repeated calls never leave two purge
        ' timers running.
        If m_tmrLogLimits IsNot Nothing Then
            m_tmrLogLimits.Change(Timeout.Infinite, Timeout.Infinite)
            m_tmrLogLimits.Dispose()
            m_tmrLogLimits = Nothing
        End If
        If m_tmrLogLimits Is Nothing Then
            ' For example, 30 minutes gives 1,800,000 ms. Above 35791 minutes the Integer product
            ' overflows and throws. Zero fires once at once and never repeats, because a period of
            ' 0 turns off repeating.
            Dim ms As Integer = g_Settings.LogPurgeMinutes * 60 * 1000
            ' The first purge runs after one full interval, not at startup.
            m_tmrLogLimits = New System.Threading.Timer(AddressOf RunLogLimiting, Nothing, ms, ms)
        End If
    End Sub
#End Region

#Region " UserAccessCount "
    Private Sub SetUserAccessCountResetTimer()
        If m_tmrUserAccessReset IsNot Nothing Then
            m_tmrUserAccessReset.Change(Timeout.Infinite, Timeout.Infinite)
            m_tmrUserAccessReset.Dispose()
            m_tmrUserAccessReset = Nothing
        End If
        ' Disabling the setting leaves no timer at all, because the old one was already disposed
        ' above.
        If m_tmrUserAccessReset Is Nothing AndAlso g_Settings IsNot Nothing AndAlso g_Settings.EnableUserAccessCountResetTime Then
            Dim resetHours As Integer = g_Settings.UserAccessCountResetTime
            WriteLog("User Access Count Reset time set to " & resetHours & " hours at every day")
            ' Set up the timer to run at [resetHours] time everyday
            Dim resetTime As TimeSpan = New TimeSpan(resetHours, 0, 0)
            Dim currentTime As DateTime = DateTime.Now
            ' resetHours is added to midnight, so a value of 24 or more spills into a later day;
            ' 25 means 01:00 tomorrow.
            Dim nextResetTime As DateTime = currentTime.Date.Add(resetTime)

            ' If the reset time has already passed for today, schedule it for the next day
            If nextResetTime < currentTime Then
                nextResetTime = nextResetTime.AddDays(1)
            End If

            ' Calculate the initial delay until the next reset time
            Dim initialDelay As TimeSpan = nextResetTime - currentTime

            ' Create a timer to trigger the RunUserAccessCountReset method every day at the specified reset time
            ' Timer will kick start the process, every 24hours then, 24hra means 1440 minites
            m_tmrUserAccessReset = New System.Threading.Timer(AddressOf RunUserAccessCountReset, Nothing, initialDelay, TimeSpan.FromDays(1))
        End If
    End Sub
#End Region

#Region " Activity Queue Processing "
    Private Sub StartActivityQueueProcessor()
        ' The old processor's handlers are removed before it stops, so nothing it raises while
        ' shutting down reaches this host; every call builds a new processor.
        If ActivityQueueProcessor IsNot Nothing Then
            RemoveHandler ActivityQueueProcessor.LocalUserCreated, AddressOf ActivityQueueLocalUserCreated
            RemoveHandler ActivityQueueProcessor.MusterActivityFinishedByHttp, AddressOf MusterFinishedByHTTPServer
            RemoveHandler ActivityQueueProcessor.ServerActivity, AddressOf ActivityQueueServerActivityData
            RemoveHandler ActivityQueueProcessor.ServerLogEntry, AddressOf ServerLogActivity

            ActivityQueueProcessor.StopProcessing()
            ActivityQueueProcessor = Nothing
        End If
        ActivityQueueProcessor = New cActivityQueueProcessing(AddressOf HandleHandheldActivityRecord)

        AddHandler ActivityQueueProcessor.LocalUserCreated, AddressOf ActivityQueueLocalUserCreated
        AddHandler ActivityQueueProcessor.MusterActivityFinishedByHttp, AddressOf MusterFinishedByHTTPServer
        AddHandler ActivityQueueProcessor.ServerActivity, AddressOf ActivityQueueServerActivityData
        AddHandler ActivityQueueProcessor.ServerLogEntry, AddressOf ServerLogActivity
    End Sub

    Private Sub ActivityQueueServerActivityData(lst As List(Of Ralvaria.Models.ActivityData))
        'jump this to global handler also
        ActivityCreatedCallback(lst)

        DataManagerActualSendActivitiesIfAvailable()

    End Sub

#End Region

#Region " Auto Exit Processing "
    Private Sub StartAutoExitProcesser()
        ' Same pattern as the activity queue: the old processor is unhooked and stopped before a
        ' new one is made with the current check interval.
        If AutoExitProcessor IsNot Nothing Then
            RemoveHandler AutoExitProcessor.ServerActivity, AddressOf ActivityCreatedCallback
            RemoveHandler AutoExitProcessor.UserLastZoneActivity, AddressOf SaveUserOccupancyHelper
            AutoExitProcessor.StopAutoExitProcessor()
            AutoExitProcessor = Nothing
        End If
        AutoExitProcessor = New cAutoExitProcessing(g_Settings.AutoExitCheckInSeconds, AddressOf WriteLog)
        AddHandler AutoExitProcessor.ServerActivity, AddressOf ActivityCreatedCallback
        AddHandler AutoExitProcessor.UserLastZoneActivity, AddressOf SaveUserOccupancyHelper
    End Sub
#End Region

#Region "IXPressEntryAPIAVSV"

    ''' <summary>
    ''' Returns False with sErr set when settings are missing or the reader or user lookup fails.
    ''' </summary>
    Public Function ExitUser(iUserID As Integer, iReaderID As Integer, sReason As String, ByRef sErr As String) As Boolean
        If g_Settings IsNot Nothing Then
            Dim nZone1ID As Integer = -1
            Dim sZone1Name As String = ""
            Dim nZone2ID As Integer = -1
            Dim sZone2Name As String = ""
            Dim sDoorName As String = ""
            If Not cAutoExitProcessing.GetReaderDoorInfo(iReaderID, sDoorName, nZone1ID, sZone1Name, nZone2ID, sZone2Name, Nothing, Nothing, sErr) Then
                WriteLog("ExitUser Error Getting Reader Door Info: " & sErr, Logging.LOG_TYPE.ERROR)
                Return False
            ElseIf Not g_Settings.AutoExitWithoutActivity Then
                Dim sUserName As String = ""
                Dim nLastReaderID As Integer = -1
                If Not cAutoExitProcessing.GetCurrentUserInfo(iUserID, sUserName, nLastReaderID, Nothing, Nothing, sErr) Then
                    WriteLog("ExitUser Error Getting Current User Info: " & sErr, Logging.LOG_TYPE.ERROR)
                    Return False
                Else
                    Dim Activity As Ralvaria.Models.ActivityData = cAutoExitProcessing.ExitUserCreateActivity(iUserID, sUserName, nLastReaderID, nZone1ID, sZone1Name, iReaderID, nZone2ID, sReason, AddressOf WriteLog, Nothing, Nothing, sErr)

                    If Activity IsNot Nothing Then

                        ActivityCreatedCallback(New List(Of Ralvaria.Models.ActivityData)({Activity}))

                        Dim LastZoneData = New Ralvaria.Models.UserLastZoneData(Activity)

                        Dim errMsg As String = ""
                        SaveUserOccupancy(LastZoneData, Nothing, Nothing, errMsg)

                        'send to data managers
                        If Not g_ExternalDataManager Is Nothing Then
                            ' An activity with no stored id is not forwarded to the data managers.
                            If Activity.id > 0 Then
                                g_ExternalDataManager.InsertActivityForDataManagers(activityId:=Activity.id, activityType:=Ralvaria.Models.ActivityType.BADGE_ACTIVITY, activity:=Activity)
                            End If
                        End If

                        Dim listLastZoneData As New List(Of Ralvaria.Models.UserLastZoneData)
                        listLastZoneData.Add(LastZoneData)
                        UserLastZoneHasChanged(listLastZoneData)
                        Return True
                    Else
                        Return False
                    End If
                End If
            Else
                Dim listLastZoneData As List(Of Ralvaria.Models.UserLastZoneData) = cAutoExitProcessing.ExitUsersNoActivity(New List(Of Integer)({iUserID}), iReaderID, nZone2ID, sReason, AddressOf WriteLog, Nothing, Nothing, sErr)
                If listLastZoneData IsNot Nothing Then
                    UserLastZoneHasChanged(listLastZoneData)
                    Return True
                Else
                    Return False
                End If
            End If
        Else
            sErr = "Settings Object is NULL"
            Return False
        End If
    End Function

    Public Shadows Function EnterExitUser(iUserID As Integer, sUserName As String, iBadgeID As Integer, sBadgeNo As String, bAccessGranted As Boolean, iReaderID As Integer, iDoorID As Integer, dtTimestamp As Date, bEntryDirection As Boolean,
                                          ByRef actRet As Ralvaria.Models.BadgeActivityData, sMessage As String, iOccupants As Integer, sDestination As String, sCompany As String, ByRef sErr As String, sFullData As String) As Boolean Implements XPressEntry.IXPressEntryAPI.EnterExitUser

        ' The result is False when the door lookup finds nothing, because the zones stay -1.
        Dim b As Boolean = False
        WriteLog("EnterExitUser Called : " & sUserName & ":" & sBadgeNo & ":Access Granted :" & bAccessGranted & ":" & dtTimestamp & ":" & sMessage, Logging.LOG_TYPE.VERBOSE, Logging.LOG_SOURCE.API)

        Dim iZoneStartID As Integer = -1
        Dim iZoneEndID As Integer = -1


        Dim sDenyMessage As String = ""
        If Not bAccessGranted Then
            sDenyMessage = "DENY:" & sMessage
        End If

        Dim iEntryActivityID As Integer = -1


        Dim sQuery As String = "SELECT * from doors where id=" & iDoorID
        Dim lrDoor As System.Data.DataRowCollection
        Dim se As String = ""
        lrDoor = modDatabase.GetDataRowsBySQL(sQuery, Nothing, Nothing, se)

        If lrDoor IsNot Nothing AndAlso lrDoor.Count > 0 Then
            ' Entry moves from zone_1 to zone_2 and exit moves back. If the door is not found both
            ' zones stay -1, and SaveEntryActivity then rejects the call as having an invalid end
            ' zone.
            If Not bEntryDirection Then
                iZoneStartID = NullToInteger(lrDoor(0)("zone_2_id"), -1)
                iZoneEndID = NullToInteger(lrDoor(0)("zone_1_id"), -1)
            Else
                iZoneStartID = NullToInteger(lrDoor(0)("zone_1_id"), -1)
                iZoneEndID = NullToInteger(lrDoor(0)("zone_2_id"), -1)
            End If
        End If

        Using dba As DbConnection = modDatabase.NewDBConnection(modDatabase.g_sConn)
            dba.Open()
            'Need to insert ENTRY into the database
            b = SaveEntryActivity(iUserID, sUserName, iBadgeID, sBadgeNo, True, iReaderID, iDoorID, dtTimestamp, iZoneStartID, iZoneEndID, actRet, sMessage, 1, "", sCompany, dba, Nothing, sErr, sFullData, se, "", iEntryActivityID)
            If b Then
                ' Zone listeners are told only about granted scans; a denied scan is stored but
                ' does not move the user.
                If bAccessGranted Then
                    Dim LastZoneData = New Ralvaria.Models.UserLastZoneData(actRet)
                    Dim listLastZoneData As New List(Of Ralvaria.Models.UserLastZoneData)
                    listLastZoneData.Add(LastZoneData)
                    UserLastZoneHasChanged(listLastZoneData)
                End If
            End If
        End Using
        Return b
    End Function

    Public Function SaveEntryActivity(iUserID As Integer, sUserName As String, iBadgeID As Integer, sBadgeNo As String, bAccessGranted As Boolean, iReaderID As Integer, iDoorID As Integer, dtTimestamp As Date, iZoneStartID As Integer, iZoneEndID As Integer, ByRef actRet As Ralvaria.Models.BadgeActivityData, sMessage As String, iOccupants As Integer, sDestination As String, sCompany As String, conn As DbConnection, trans As DbTransaction, ByRef sErr As String, sFullData As String, Optional ByRef readerGPS As String = "", Optional ByRef readerGPSNotes As String = "", Optional ByRef iInsertedBadgeActivityID As Integer = -1) As Boolean
        Dim b As Boolean
        Dim sQuery As String = ""
        ' "F" digits drop trailing zeros, and the dot too when the fraction is zero, so a
        ' whole-second time formats to 19 characters and the duplicate check compares these exact
        ' strings.
        Dim tmpTime As String = Format(dtTimestamp, "yyyy-MM-dd HH:mm:ss.FFFFFFF")
        Dim iAccessGranted As Integer = IIf(bAccessGranted, 1, 0)
        If iReaderID = -1 Then
            sErr &= vbCrLf & sBadgeNo & ": Reader is not a valid reader"
            Return False
        ElseIf tmpTime.Length < ("yyyy-MM-dd HH:mm:ss").Length Then
            sErr &= vbCrLf & sBadgeNo & ": Timestamp is invalid"
            Return False
        ElseIf iZoneEndID = -1 Then
            sErr &= vbCrLf & sBadgeNo & ": End Zone is invalid. Is there a door associated with the reader?"
            Return False
        ElseIf iUserID = -1 AndAlso sBadgeNo.Trim = "" Then
            sErr &= vbCrLf & sBadgeNo & ": User is not a valid user"
            Return False
        ElseIf g_Settings.ProcessAlphaNumericalBadge AndAlso Not Text.RegularExpressions.Regex.Match(sBadgeNo, "^([0-9a-zA-Z]+)$").Success Then
            sErr &= vbCrLf & sBadgeNo & ": Badge is not a valid hex number"
            Return False
        End If
        Try
            Dim isValid As Boolean = True
            If g_Settings.ValidateData Then
                isValid = ValidateData(iBadgeID, iReaderID, iDoorID, iZoneStartID, iZoneEndID, conn, trans, sErr)
            End If

            If isValid Then
                'check the data
                Dim lstParams As New List(Of DbParameter)
                lstParams.Add(NewDbParameter("badge_id", DbType.Int32, iBadgeID))
                lstParams.Add(NewDbParameter("reader_id", DbType.Int32, iReaderID))
                lstParams.Add(NewDbParameter("entry_granted", DbType.Boolean, iAccessGranted))
                lstParams.Add(NewDbParameter("door_id", DbType.Int32, iDoorID))
                lstParams.Add(NewDbParameter("zone_start_id", DbType.Int32, iZoneStartID))
                lstParams.Add(NewDbParameter("zone_end_id", DbType.Int32, iZoneEndID))
                lstParams.Add(NewDbParameter("timestamp", DbType.String, tmpTime))
                lstParams.Add(NewDbParameter("user_id", DbType.Int32, iUserID))

                Dim cmdSelect As DbCommand = NewDbCommand("SELECT COUNT(id) FROM badge_activities WHERE (badge_id=@badge_id) AND (reader_id=@reader_id) AND (entry_granted=@entry_granted) AND (door_id=@door_id) AND (zone_start_id=@zone_start_id) AND (zone_end_id=@zone_end_id) AND (timestamp = @timestamp) AND (user_id=@user_id)", conn, trans)
                cmdSelect.Parameters.AddRange(lstParams.ToArray)

                ' A duplicate is a row equal on every field, including the exact timestamp string,
                ' so a rescan that differs only by a fraction of a second counts as new.
                If cmdSelect.ExecuteScalar > 0 Then
                    'drop this, it's a duplicate
                    sErr &= vbCrLf & "Duplicate entry....drop it, but return success"
                    ' A duplicate returns True without inserting, so occupancy is not updated,
                    ' data managers are not told and iInsertedBadgeActivityID keeps its incoming
                    ' value.
                    b = True
                Else
                    If sMessage Is Nothing Then sMessage = ""
                    Dim dtNow As DateTime = Ralvaria.Utilities.cDb.UtcNowForDBInsert

                    Dim lstParamsForInsert As New List(Of DbParameter)
                    lstParamsForInsert.Add(NewDbParameter("@user_id", DbType.Int32, iUserID))
                    ' Names and badge numbers over 255 characters are cut to 255, and a warning
                    ' with the full value is written to the database log.
                    If sUserName.Length > 255 Then
                        DatabaseLogger.AddToDatabaseLog(("Badge Activity User Name too long. truncated to 255 characters from: " & sUserName), Logging.LOG_TYPE.WARNING, Logging.LOG_SOURCE.API)
                        sUserName = sUserName.Substring(0, 255)
                    End If
                    lstParamsForInsert.Add(NewDbParameter("@user_name", DbType.String, sUserName))
                    lstParamsForInsert.Add(NewDbParameter("@badge_id", DbType.Int32, iBadgeID))
                    If sBadgeNo.Length > 255 Then
                        DatabaseLogger.AddToDatabaseLog(("Badge Activity badge number too long. truncated to 255 characters from: " & sBadgeNo), Logging.LOG_TYPE.WARNING, Logging.LOG_SOURCE.API)
                        sBadgeNo = sBadgeNo.Substring(0, 255)
                    End If
                    lstParamsForInsert.Add(NewDbParameter("@badge_no", DbType.String, sBadgeNo))
                    lstParamsForInsert.Add(NewDbParameter("@entry_granted", DbType.Boolean, bAccessGranted))
                    lstParamsForInsert.Add(NewDbParameter("@reader_id", DbType.Int32, iReaderID))
                    lstParamsForInsert.Add(NewDbParameter("@door_id", DbType.Int32, iDoorID))
                    lstParamsForInsert.Add(NewDbParameter("@zone_start_id", DbType.Int32, iZoneStartID))
                    lstParamsForInsert.Add(NewDbParameter("@zone_end_id", DbType.Int32, iZoneEndID))
                    lstParamsForInsert.Add(NewDbParameter("@timestamp", DbType.String, tmpTime))
                    lstParamsForInsert.Add(NewDbParameter("@full_text", DbType.String, sFullData))
                    lstParamsForInsert.Add(NewDbParameter("@notes", DbType.String, sMessage))
                    lstParamsForInsert.Add(NewDbParameter("@company", DbType.String, sCompany))
                    lstParamsForInsert.Add(NewDbParameter("@created_at", DbType.DateTime, dtNow))
                    lstParamsForInsert.Add(NewDbParameter("@updated_at", DbType.DateTime, dtNow))
                    lstParamsForInsert.Add(NewDbParameter("@reader_gps", DbType.String, readerGPS))
                    lstParamsForInsert.Add(NewDbParameter("@reader_gps_notes", DbType.String, readerGPSNotes))


                    sQuery = "INSERT INTO badge_activities (user_id, user_name, badge_id, badge_no, entry_granted, reader_id, door_id, zone_start_id, zone_end_id, TimeStamp, full_text, notes, company, created_at, updated_at, reader_gps, reader_gps_notes) VALUES (@user_id,@user_name,@badge_id,@badge_no,@entry_granted,@reader_id,@door_id,@zone_start_id,@zone_end_id,@timestamp,@full_text,@notes,@company,@created_at,@updated_at,@reader_gps,@reader_gps_notes)"

                    Dim bDisposeConn As Boolean = False
                    If conn Is Nothing Then
                        bDisposeConn = True
                        conn = modDatabase.NewDBConnection(g_sConn)
                        conn.Open()
                    End If

                    If modDatabase.ExecuteNonQuery(sQuery, lstParamsForInsert, sErr, conn, trans) > 0 Then
                        sErr &= vbCrLf & "Record Inserted : " & sQuery
                        b = True

                        ' The identity must be read on the same connection and transaction and
                        ' before anything else inserts; the data-manager, pairing and attachment
                        ' writes below would otherwise change the last inserted identity.
                        iInsertedBadgeActivityID = modDatabase.ExecuteScalarQuery(modDatabase.SQL_LAST_INSERTED_IDENTITY(conn), g_sConn, conn, trans, msg:="")

                        'send to data managers
                        If Not g_ExternalDataManager Is Nothing Then
                            If iInsertedBadgeActivityID > 0 Then
                                g_ExternalDataManager.InsertActivityForDataManagers(activityId:=iInsertedBadgeActivityID, activityType:=Ralvaria.Models.ActivityType.BADGE_ACTIVITY, activity:=actRet, conn:=conn, trans:=trans)
                            End If
                        End If

                        'process a pair if its configured to happen according to alarms configured
                        ProcessBadgeActivityPairing(iInsertedBadgeActivityID, iUserID, iZoneEndID, bAccessGranted, conn, trans, sErr)

                        'SAVE THE ATTACHMENTS FOR THE NEW ACTIVITY
                        AddActivityAttachments(iInsertedBadgeActivityID, 1, sFullData, conn, trans)

                        If actRet Is Nothing Then
                            'didnt pass a activity record, lets try and grab one from the db
                            Dim lstParams2 As New List(Of DbParameter)
                            lstParams2.Add(NewDbParameter("activity_id", DbType.Int32, iInsertedBadgeActivityID))

                            'update 10/03/2018 bug 3850
                            Dim strSQL As String = "SELECT ba.* ,z1.name as zone_start_name,z2.name as zone_end_name,readers.name as reader_name, doors.name as door_name  from badge_activities ba LEFT JOIN readers on readers.id=ba.reader_id LEFT JOIN doors on doors.id=ba.door_id LEFT JOIN zones z1 on z1.id=ba.zone_start_id LEFT JOIN zones z2 on z2.id=ba.zone_end_id where ba.id=@activity_id"

                            Dim lrActivity As System.Data.DataRowCollection = modDatabase.GetDataRowsBySQL(strSQL, lstParams2, conn, trans, "")

                            If lrActivity IsNot Nothing AndAlso lrActivity.Count > 0 Then
                                actRet = New Ralvaria.Models.BadgeActivityData(lrActivity(0), True)
                            End If
                        End If
                        If actRet.entry_granted Then
                            ' Occupancy is saved only for granted entries, and its result replaces
                            ' b, so a failed occupancy save returns False even though the activity
                            ' row was inserted.
                            b = SaveUserOccupancy(New Ralvaria.Models.UserLastZoneData(actRet), conn, trans, sErr)
                        End If
                    Else
                        sErr &= vbCrLf & "SQL did not insert entry : " & sQuery
                        b = False
                        ' A failed insert is thrown rather than returned, so the catch below adds
                        ' the query to sErr and the caller gets an exception, not False.
                        Throw New Exception(sErr)
                    End If

                    If bDisposeConn Then
                        conn.Close()
                        conn.Dispose()
                        conn = Nothing
                    End If
                End If
            Else
                ' b is still False here, so invalid data returns False without throwing.
                AddToAppSpecificDatabaseLog("Invalid Data in SaveEntryExit Activity", Logging.LOG_TYPE.ERROR)
            End If
        Catch ex As Exception
            ' Any failure after validation reaches the caller as a rethrown exception, with sErr
            ' carrying the message and the query being run.
            b = False
            sErr &= vbCrLf & "Save Entry Activity : " & ex.Message & " : " & sQuery
            Throw ex
        End Try

        Return b
    End Function
#End Region

End Class
