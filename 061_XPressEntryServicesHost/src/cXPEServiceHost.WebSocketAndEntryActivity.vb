' Alarm notifications are fanned out to connected web clients and event subscribers, and the
' WebSocket server is started or stopped according to settings. Users are exited through a reader,
' and badge activity rows are persisted. ExitUser either builds an exit activity and passes it on
' to the activity callback, occupancy saving, data managers and last-zone change notification, or,
' when configured, moves users' last zones without recording any activity. SaveEntryActivity
' checks its inputs, drops exact duplicates, and inserts the row. It then reads the new identity
' and runs data-manager forwarding, pairing, attachments and occupancy saving on the same
' connection and transaction. Errors are appended to the ByRef sErr string rather than replacing
' it.
Imports System.Data.Common
Imports System.Threading
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.DatabaseSync

Partial Public Class cXPEServiceHost
    Implements XPressEntry.IXPressEntryAPI, XPressEntry.IXPressEntryAPICallbacks, XPressEntry.IXPressEntryCommonAPI

#Region " Global Webservice Routines "
    ''' <summary>
    ''' Sends one alarm to every connected web client and then raises AlarmCreated, so subscribers
    ''' in the host get the same data as remote clients.
    ''' </summary>
    Public Sub AlarmCreatedCallback(alarmData As Ralvaria.Models.AlarmActivityData) Implements XPressEntry.IXPressEntryAPICallbacks.AlarmCreatedCallback
        WriteLog("IXPressEntrySDKCallbacks_AlarmsActivityCreatedCallBack: ", Logging.LOG_TYPE.DEBUG, Logging.LOG_SOURCE.API)

        'pass back to web clients
        For Each kvp In connectedClients.Values
            ' An exception from one client is swallowed so the remaining clients and the
            ' AlarmCreated event are still reached.
            Try
                ' Each item of connectedClients.Values is itself a pair, and its Value is the
                ' client object that receives the callback.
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
#End Region

#Region " WebSocket Connection Routines "
    ''' <summary>
    ''' The server runs when the legacy HTTP server is off or WebSocket SSL is on. Otherwise any
    ''' running server is stopped. A port argument of -1 means the settings did not select that
    ''' listener.
    ''' </summary>
    Private Sub StartWebSocketServer()
        If Not g_Settings.UseLegacyHTTPServer OrElse g_Settings.WebSocketSSL Then
            Dim nURL As Integer = -1
            Dim tmpUseSSL As Integer = -1
            ' The plain port is used only when the legacy server is off and either SSL is off or
            ' HTTP is allowed alongside SSL. For example, with legacy off, SSL on and
            ' AllowHTTPWhileSSL false, nURL stays -1 and only ServerSSLPort is passed.
            If Not g_Settings.UseLegacyHTTPServer AndAlso (Not g_Settings.WebSocketSSL OrElse g_Settings.AllowHTTPWhileSSL) Then
                nURL = CInt(g_Settings.ServerPort)
            End If
            If g_Settings.WebSocketSSL Then
                tmpUseSSL = g_Settings.ServerSSLPort
            End If

            oXPEWebSocketServer = New cXPEWebSocketServer(nURL, tmpUseSSL, g_Settings.WebSocketPushInterval, AddressOf XPressEntryHTTPAPI.GetCachedVersionsResponse, AddressOf WriteLog)

            If oXPEWebSocketServer IsNot Nothing Then
                ' Removing before adding keeps a repeated call from subscribing the same handler
                ' on this instance twice. In VB, RemoveHandler with no existing subscription does
                ' nothing.
                RemoveHandler CachedVersionsHandler.CachedVersionChanged, AddressOf oXPEWebSocketServer.tcSendVersionToClients
                AddHandler CachedVersionsHandler.CachedVersionChanged, AddressOf oXPEWebSocketServer.tcSendVersionToClients

                RemoveHandler oXPEWebSocketServer.ReaderStreamConnected, AddressOf ReaderStreamConnected
                AddHandler oXPEWebSocketServer.ReaderStreamConnected, AddressOf ReaderStreamConnected

                RemoveHandler oXPEWebSocketServer.ReaderStreamDisconnected, AddressOf ReaderStreamDisconnected
                AddHandler oXPEWebSocketServer.ReaderStreamDisconnected, AddressOf ReaderStreamDisconnected

                oXPEWebSocketServer.StartServer()
            End If
        Else
            ' This branch is reached only when the legacy server is on and SSL is off.
            StopWebSocketServer()
        End If
    End Sub

#End Region

#Region " Log Files "
#End Region

#Region " UserAccessCount "
#End Region

#Region " Activity Queue Processing "
#End Region

#Region " Auto Exit Processing "
#End Region

#Region "IXPressEntryAPIAVSV"

    ''' <summary>
    ''' Returns True only when an exit activity was created, or when the no-activity path returned a
    ''' last-zone list. On failure, sErr carries the callee's message.
    ''' </summary>
    Public Function ExitUser(iUserID As Integer, iReaderID As Integer, sReason As String, ByRef sErr As String) As Boolean Implements XPressEntry.IXPressEntryCommonAPI.ExitUser
        If g_Settings IsNot Nothing Then
            Dim nZone1ID As Integer = -1
            Dim sZone1Name As String = ""
            Dim nZone2ID As Integer = -1
            Dim sZone2Name As String = ""
            Dim sDoorName As String = ""
            ' No connection or transaction is passed, so the helper works outside any caller
            ' transaction. The zone and door values it fills are needed by both exit paths below.
            If Not cAutoExitProcessing.GetReaderDoorInfo(iReaderID, sZone2Name, nZone2ID, sDoorName, nZone1ID, sZone1Name, Nothing, Nothing, sErr) Then
                WriteLog("ExitUser Error Getting Reader Door Info: " & sErr, Logging.LOG_TYPE.ERROR)
                Return False
            ElseIf Not g_Settings.AutoExitWithoutActivity Then
                Dim sUserName As String = ""
                Dim nLastReaderID As Integer = -1
                If Not cAutoExitProcessing.GetCurrentUserInfo(iUserID, sUserName, nLastReaderID, Nothing, Nothing, sErr) Then
                    WriteLog("ExitUser Error Getting Current User Info: " & sErr, Logging.LOG_TYPE.ERROR)
                    Return False
                Else
                    ' The user's last reader and the reader's two zones are combined here to build
                    ' the exit record. A Nothing result means creation failed and sErr holds the
                    ' reason.
                    Dim Activity As Ralvaria.Models.ActivityData = cAutoExitProcessing.ExitUserCreateActivity(iUserID, sUserName, nLastReaderID, nZone1ID, sZone1Name, iReaderID, nZone2ID, sReason, AddressOf WriteLog, Nothing, Nothing, sErr)

                    If Activity IsNot Nothing Then

                        ' The callback takes a list, so the single activity is wrapped.
                        ActivityCreatedCallback(New List(Of Ralvaria.Models.ActivityData)({Activity}))

                        Dim LastZoneData = New Ralvaria.Models.UserLastZoneData(Activity)

                        Dim errMsg As String = ""
                        ' The occupancy result and errMsg are not checked, so ExitUser still
                        ' returns True if this save fails.
                        SaveUserOccupancy(LastZoneData, Nothing, Nothing, errMsg)

                        'send to data managers
                        If Not g_ExternalDataManager Is Nothing Then
                            ' Only an activity with a positive id is forwarded to data managers.
                            If Activity.id > 0 Then
                                g_ExternalDataManager.InsertActivityForDataManagers(Activity.id, Ralvaria.Models.ActivityType.BADGE_ACTIVITY, Activity, Nothing, Nothing)
                            End If
                        End If

                        Dim listLastZoneData As New List(Of Ralvaria.Models.UserLastZoneData)
                        listLastZoneData.Add(LastZoneData)
                        ' Listeners are told about the zone change only after occupancy has been
                        ' saved.
                        UserLastZoneHasChanged(listLastZoneData)
                        Return True
                    Else
                        Return False
                    End If
                End If
            Else
                ' With AutoExitWithoutActivity set, no activity row is created. The user is moved
                ' using the reader's first zone, and the helper returns the changed last zones.
                Dim listLastZoneData As List(Of Ralvaria.Models.UserLastZoneData) = cAutoExitProcessing.ExitUsersNoActivity(New List(Of Integer)({iUserID}), iReaderID, nZone1ID, sReason, AddressOf WriteLog, Nothing, Nothing, sErr)
                If listLastZoneData IsNot Nothing Then
                    UserLastZoneHasChanged(listLastZoneData)
                    Return True
                Else
                    Return False
                End If
            End If
        Else
            ' Only this branch sets sErr itself; the other failures rely on the callees to fill
            ' it.
            sErr = "Settings Object is NULL"
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns True when the row is inserted or is an exact duplicate. Returns False, with no
    ''' exception, when an input check fails or ValidateData rejects the data. Any exception is
    ''' rethrown after sErr is extended.
    ''' </summary>
    Public Function SaveEntryActivity(iUserID As Integer, sUserName As String, iBadgeID As Integer, sBadgeNo As String, bAccessGranted As Boolean, iReaderID As Integer, iDoorID As Integer, dtTimestamp As Date, iZoneStartID As Integer, iZoneEndID As Integer, ByRef actRet As Ralvaria.Models.BadgeActivityData, sMessage As String, iVehicleID As Integer, iOccupants As Integer, sDestination As String, sCompany As String, conn As DbConnection, trans As DbTransaction, ByRef sErr As String, sFullData As String, Optional ByRef readerGPS As String = "", Optional ByRef readerGPSNotes As String = "", Optional ByRef iInsertedBadgeActivityID As Integer = -1) As Boolean
        Dim b As Boolean
        Dim sQuery As String = ""
        ' The timestamp is stored and compared as text. FFFFFFF drops trailing zero fractions, so
        ' a whole-second time gives exactly the 19-character minimum checked below.
        Dim tmpTime As String = Format(dtTimestamp, "yyyy-MM-dd HH:mm:ss.FFFFFFF")
        ' The duplicate query binds this 1/0 value while the insert binds bAccessGranted directly;
        ' both are typed as Boolean parameters.
        Dim iAccessGranted As Integer = IIf(bAccessGranted, 1, 0)
        ' Checks run in order and the first failure decides the message, each prefixed by the
        ' badge number on a new line.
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
            ' When validation is off, the data is treated as valid. When it fails, b keeps its
            ' default False and only a log entry is written.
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

                ' A duplicate is a row matching all eight fields, including the exact timestamp
                ' text. Name, badge number, notes and company are not compared.
                Dim cmdSelect As DbCommand = NewDbCommand("SELECT COUNT(id) FROM badge_activities WHERE (badge_id=@badge_id) AND (reader_id=@reader_id) AND (entry_granted=@entry_granted) AND (door_id=@door_id) AND (zone_start_id=@zone_start_id) AND (zone_end_id=@zone_end_id) AND (timestamp = @timestamp) AND (user_id=@user_id)", conn, trans)
                cmdSelect.Parameters.AddRange(lstParams.ToArray)

                ' A duplicate returns success without inserting, so a resubmitted event is stored
                ' once. iInsertedBadgeActivityID keeps the caller's value.
                If cmdSelect.ExecuteScalar > 0 Then
                    'drop this, it's a duplicate
                    sErr &= vbCrLf & "Duplicate entry....drop it, but return success"
                    b = True
                Else
                    If sMessage Is Nothing Then sMessage = ""
                    ' created_at and updated_at share this single value.
                    Dim dtNow As DateTime = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert

                    Dim lstParamsForInsert As New List(Of DbParameter)
                    lstParamsForInsert.Add(NewDbParameter("@user_id", DbType.Int32, iUserID))
                    ' Names over 255 characters are cut to 255, and the full original is logged as
                    ' a warning.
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
                    lstParamsForInsert.Add(NewDbParameter("@vehicle_id", DbType.Int32, iVehicleID))


                    sQuery = "INSERT INTO badge_activities (user_id, user_name, badge_id, badge_no, entry_granted, reader_id, door_id, zone_start_id, zone_end_id, TimeStamp, full_text, notes, company, created_at, updated_at, reader_gps, reader_gps_notes, vehicle_id) VALUES (@user_id,@user_name,@badge_id,@badge_no,@entry_granted,@reader_id,@door_id,@zone_start_id,@zone_end_id,@timestamp,@full_text,@notes,@company,@created_at,@updated_at,@reader_gps,@reader_gps_notes,@vehicle_id)"

                    ' This method owns and closes the connection only when it opened it here.
                    Dim bDisposeConn As Boolean = False
                    If conn Is Nothing Then
                        bDisposeConn = True
                        conn = modDatabase.NewDBConnection(g_sConn)
                        conn.Open()
                    End If

                    ' Zero affected rows is treated as an error and thrown, so the catch below
                    ' appends context and rethrows.
                    If modDatabase.ExecuteNonQuery(sQuery, lstParamsForInsert, sErr, conn, trans) > 0 Then
                        sErr &= vbCrLf & "Record Inserted : " & sQuery
                        b = True

                        ' The identity query runs on the same connection and transaction straight
                        ' after the insert. Its errors are not added to sErr because an empty
                        ' string is passed.
                        iInsertedBadgeActivityID = modDatabase.ExecuteScalarQuery(modDatabase.SQL_LAST_INSERTED_IDENTITY(conn), g_sConn, conn, trans, sErr:="")

                        'send to data managers
                        If Not g_ExternalDataManager Is Nothing Then
                            If iInsertedBadgeActivityID > 0 Then
                                ' actRet is forwarded as the caller supplied it, before the reload
                                ' below fills it.
                                g_ExternalDataManager.InsertActivityForDataManagers(iInsertedBadgeActivityID, Ralvaria.Models.ActivityType.BADGE_ACTIVITY, actRet, conn, trans)
                            End If
                        End If

                        'process a pair if its configured to happen according to alarms configured
                        ProcessBadgeActivityPairing(iInsertedBadgeActivityID, iUserID, iZoneEndID, bAccessGranted, conn, trans, sErr)

                        'SAVE THE ATTACHMENTS FOR THE NEW ACTIVITY
                        AddActivityAttachments(iInsertedBadgeActivityID, 1, sFullData, conn, trans)

                        ' When no record was supplied, the inserted row is reloaded with reader,
                        ' door and zone names joined in, so actRet carries display names.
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
                        ' Occupancy is saved only for granted entries, and b then takes that
                        ' save's result. An inserted row can therefore still return False.
                        If actRet.entry_granted Then
                            b = SaveUserOccupancy(New Ralvaria.Models.UserLastZoneData(actRet), conn, trans, sErr)
                        End If
                    Else
                        sErr &= vbCrLf & "SQL did not insert entry : " & sQuery
                        b = False
                        Throw New Exception(sErr)
                    End If

                    ' The locally opened connection is released only on the normal path.
                    If bDisposeConn Then
                        conn.Close()
                        conn.Dispose()
                        conn = Nothing
                    End If
                End If
            Else
                ' Invalid data returns False, not an exception, with the reason left in sErr by
                ' ValidateData.
                AddToAppSpecificDatabaseLog("Invalid Data in SaveEntryExit Activity", Logging.LOG_TYPE.ERROR)
            End If
        Catch ex As Exception
            b = False
            sErr &= vbCrLf & "Save Entry Activity : " & ex.Message & " : " & sQuery
            ' Callers see the exception only after sErr has gained the message and the last query
            ' text.
            Throw ex
        End Try

        ' b is False unless an insert, duplicate or occupancy save set it.
        Return b
    End Function
#End Region

End Class
