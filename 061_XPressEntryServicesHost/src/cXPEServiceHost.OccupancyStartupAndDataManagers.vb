' Stores verify activities and user occupancy rows, and starts the host's servers, timers, RFID
' reader threads, web occupancy host and external data managers. SaveVerifyActivity drops
' duplicates, inserts the row, stores its attachments, passes it to any data manager and, when
' enabled, calls SaveUserOccupancy to move the user's current zone. SaveUserOccupancy only moves a
' zone forward in time. StartXPressEntryServerAndClasses brings the services up in a fixed order
' and ends with EnableOrUpdateAllDataManagers, which builds or reconfigures the shared
' g_ExternalDataManager and wires its events to the record handlers. The record handlers refresh
' the cached versions response after each change that has records.
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports XPressEntry
Imports System.Security.Cryptography.X509Certificates
Imports System.IdentityModel.Selectors
Imports System.IdentityModel.Policy
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Alerts
Imports Ralvaria.Utilities.Constants
Imports Ralvaria.Models
Imports System.Data.Common
Imports Ralvaria.RFID
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities.DAL
Imports XPressReports
Imports Ralvaria.Encryption
Imports Ralvaria.Email
Imports Ralvaria.Utilities.FTPClient


Partial Public Class cXPEServiceHost
Implements IXPressEntryAPI, IXPressEntryAPICallbacks, IXPressEntryCommonAPI


#Region " ivars and declarations "

#End Region

#Region " Utility functions "


#End Region
#Region " Activity Reading functions "


    ''' <summary>
    ''' Updates or inserts one user_occupancy row keyed by ulz.id. The update only applies when the
    ''' stored current_zone_timestamp is null or older than the incoming one, so an event that
    ''' arrives late cannot move a user back to an earlier zone. When the setting disables occupancy
    ''' updates, it returns True without touching the database.
    ''' </summary>
    Public Function SaveUserOccupancy(ulz As UserLastZoneData, conn As DbConnection, trans As DbTransaction, Optional ByRef sErr As String = "") As Boolean Implements IXPressEntryCommonAPI.SaveUserOccupancy
        If g_Settings.DisableUserOccupancyUpdates Then Return True
        Dim bRet As Boolean = False
        Dim listParams As New List(Of DbParameter)
        ' These three fragments are spliced into the SET list, the INSERT column list and the
        ' VALUES list. Each one ends with a comma so the fixed items that follow stay valid SQL.
        Dim sqlfields As String = "last_seen_reader_id=@last_seen_reader_id,last_seen_timestamp=@last_seen_timestamp,"
        Dim sqlFieldsNames As String = "last_seen_reader_id,last_seen_timestamp,"

        Dim sqlParmNames As String = "@last_seen_reader_id,@last_seen_timestamp,"
        Dim sql_command As String = ""


        Try
            listParams.Add(modDatabase.NewDbParameter("current_zone_id", DbType.Int32, ulz.current_zone_id))
            listParams.Add(modDatabase.NewDbParameter("current_zone_timestamp", DbType.DateTime2, ulz.current_zone_timestamp))

            ' With no last-seen timestamp, all three fragments are emptied. An update then leaves
            ' the stored last-seen columns as they are, and an insert leaves them out.
            If ulz.last_seen_timestamp.HasValue Then
                listParams.Add(modDatabase.NewDbParameter("last_seen_reader_id", DbType.Int32, ulz.last_seen_reader_id))
                listParams.Add(modDatabase.NewDbParameter("last_seen_timestamp", DbType.DateTime2, ulz.last_seen_timestamp))
            Else
                sqlFieldsNames = ""
                sqlfields = ""
                sqlParmNames = ""
            End If

            listParams.Add(modDatabase.NewDbParameter("id", DbType.Int32, ulz.id))

            ' updated_at always takes the current time, whatever the event's own timestamps are.
            listParams.Add(modDatabase.NewDbParameter("updated_at", DbType.DateTime2, UtcNowForDBInsert))

            ' Worked cases: row 7 holds 10:05 and the event carries 10:00, so the WHERE fails, the
            ' SELECT finds row 7 and nothing is inserted. With no row 9, the update and the SELECT
            ' both match nothing, so the row is inserted. A row with a null timestamp is simply
            ' updated.
            sql_command = $"
UPDATE user_occupancy SET current_zone_id=@current_zone_id, 
    current_zone_timestamp=@current_zone_timestamp,
    {sqlfields}
    updated_at=@updated_at 
        WHERE (current_zone_timestamp IS NULL OR current_zone_timestamp<@current_zone_timestamp) AND id=@id;
IF @@ROWCOUNT = 0
BEGIN
  SELECT id from user_occupancy where id=@id;
  IF @@ROWCOUNT = 0
  BEGIN
    INSERT INTO user_occupancy (current_zone_id,current_zone_timestamp,{sqlFieldsNames}id,updated_at)
              VALUES (@current_zone_id,@current_zone_timestamp,{sqlParmNames}@id,@updated_at)
  END
END
"
            If modDatabase.g_iConnType = modDatabase.DB_TYPES.SQLITE Then
                ' SQLite has no IF/@@ROWCOUNT: the same update, then the insert only where no row has this id.
                sql_command = $"UPDATE user_occupancy SET current_zone_id=@current_zone_id, current_zone_timestamp=@current_zone_timestamp, {sqlfields} updated_at=@updated_at
        WHERE (current_zone_timestamp IS NULL OR current_zone_timestamp<@current_zone_timestamp) AND id=@id;
INSERT INTO user_occupancy (current_zone_id,current_zone_timestamp,{sqlFieldsNames}id,updated_at)
    SELECT @current_zone_id,@current_zone_timestamp,{sqlParmNames}@id,@updated_at WHERE NOT EXISTS (SELECT id FROM user_occupancy WHERE id=@id)"
            End If

            ' The result is True only when the executed statement reports more than zero rows. A
            ' stale event that writes nothing can therefore come back False.
            If modDatabase.ExecuteNonQuery(sql_command, listParams, sErr, conn, trans) > 0 Then
                bRet = True
            End If


        Catch ex As Exception
            ' Exceptions are turned into the sErr text and a False result, so callers never see
            ' them raised.
            sErr = "Error Saving Occupancy:" & Ralvaria.Utilities.modGeneral.GetExceptionText(ex, 25)
            bRet = False
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Saves one verify activity inside the caller's connection and transaction. It returns True
    ''' both for a new insert and for an exact duplicate that is dropped. On the SQL Server, MySQL
    ''' and similar paths, sErr carries a status message even on success.
    ''' </summary>
    Public Function SaveVerifyActivity(sBadgeNo As String, iUserID As Integer, bAccessGranted As Boolean,
                                       iReaderID As Integer, sUnixTimeStamp As String, iZoneID As Integer, sNotes As String, conn As DbConnection, trans As DbTransaction, Optional ByRef sErr As String = "",
                                       Optional sFullData As String = "") As Boolean _
        Implements IXPressEntryCommonAPI.SaveVerifyActivity
        Dim bRet As Boolean
        Dim sql As String = ""

        ' entry_granted is stored as 1 or 0, and both the duplicate check and the insert use this
        ' form.
        Dim iAccess As Int32 = CType(IIf(bAccessGranted, 1, 0), Integer)
        ' Rejects a reader id of -1, or a timestamp shorter than the 19 characters of "yyyy-MM-dd
        ' HH:mm:ss". This early False leaves sErr untouched.
        If iReaderID = -1 Or sUnixTimeStamp.Length < "yyyy-MM-dd HH:mm:ss".Length Then
            Return False
        End If
        Try
            ' A row counts as a duplicate only when every listed column matches. The integer
            ' values are written into the text, while the badge and timestamp go in as parameters.
            Dim sSelectSql As String = $"SELECT id FROM verify_activities WHERE (reader_id={iReaderID}) AND (entry_granted={iAccess}) " &
                                       $"AND (zone_id={iZoneID}) AND (badge_no=@badge_no) AND (timestamp = @timestamp) " &
                                       $"AND (user_id={iUserID}) LIMIT 1"
            Dim listSelectParams As New List(Of DbParameter) From {
                modDatabase.NewDbParameter("badge_no", DbType.String, sBadgeNo),
                modDatabase.NewDbParameter("timestamp", DbType.String, sUnixTimeStamp)}
            ' Repeated delivery of the same activity is treated as already saved. Nothing is
            ' inserted and no data manager or occupancy work runs.
            If DoRecordsExist(sSelectSql, listSelectParams, conn, trans) Then
                sErr = "Duplicate entry....drop it, but return success"
                Return True
            End If

            ' The warning logs the full badge number before it is cut to the first 255 characters.
            If sBadgeNo.Length > 255 Then
                DatabaseLogger.AddToDatabaseLog($"Verify Activity badge number too long. truncated to 255 characters from: {sBadgeNo}", LOG_TYPE.WARNING, LOG_SOURCE.DESKTOP)
                sBadgeNo = sBadgeNo.Substring(0, 255)
            End If

            'create the record
            Dim sNowDateTimeForSqlInsert As String = "'" & Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss") & "'"
            ' created_at and updated_at both get the same quoted UTC literal built just above.
            sql = "INSERT INTO verify_activities (badge_no,user_id,entry_granted,reader_id,zone_id,timestamp,notes,created_at,updated_at) " &
                  $"VALUES (@badge_no,{iUserID},{iAccess},{iReaderID},{iZoneID},@timestamp,@notes," &
                  $"{sNowDateTimeForSqlInsert},{sNowDateTimeForSqlInsert});"
            Dim listInsertParams As New List(Of DbParameter) From {
                modDatabase.NewDbParameter("badge_no", DbType.String, sBadgeNo),
                modDatabase.NewDbParameter("timestamp", DbType.String, sUnixTimeStamp),
                modDatabase.NewDbParameter("notes", DbType.String, If(sNotes, ""))}
            Dim sExecErr As String = ""
            ' The insert error text goes to sExecErr, so sErr is then overwritten with the status
            ' message below.
            bRet = ExecuteNonQuery(sql, listInsertParams, sExecErr, conn, trans) > 0
            If bRet Then
                sErr = $"Record Inserted : {sql}"
            Else
                sErr = $"SQL did not insert entry : {sql}"
            End If

            ' The id of the new row is read on the same connection and transaction. Attachments
            ' built from sFullData are then stored against that id, and this runs whether or not
            ' the insert reported a row.
            Dim iCreatedAttachmentID As Integer = ExecuteScalarQuery(SQL_LAST_INSERTED_IDENTITY(conn), g_sConn, conn, trans, "")
            AddActivityAttachments(iCreatedAttachmentID, ActivityType.VERIFY_ACTIVITY, sFullData, conn, trans)

            ' NewActivity goes to the data-manager call; with no data manager it stays Nothing.
            Dim NewActivity As ActivityData = Nothing
            If bRet Then
                ' Data managers are told only about a row that was actually inserted. The
                ' null-conditional call skips this when no data manager exists.
                g_ExternalDataManager?.InsertActivityForDataManagers(iCreatedAttachmentID, ActivityType.VERIFY_ACTIVITY, NewActivity, conn, trans)
            End If

            ' The occupancy update needs the setting on, a successful insert and a real zone,
            ' meaning any zone other than -1.
            If g_Settings.UpdateUserCurrentZoneOnVerify Then
                'OK, record the current zone on the user user_presence table
                If bRet AndAlso iZoneID <> -1 Then
                    ' The timestamp is parsed with the invariant culture. A string that passed the
                    ' length check but does not parse throws, and the Catch then returns False
                    ' even though the row was inserted.
                    Dim ulz As New UserLastZoneData(New VerifyActivityData With {.user_id = iUserID, .reader_id = iReaderID, .entry_granted = bAccessGranted, .zone_end_id = iZoneID, .timestamp = Date.Parse(sUnixTimeStamp, Globalization.CultureInfo.InvariantCulture)})
                    ' A failed occupancy save turns the whole result False, and its error text is
                    ' wrapped together with the insert SQL.
                    If Not SaveUserOccupancy(ulz, conn, trans, sErr) Then
                        sErr = $"SQL Error- Last Zone not updated : {sql} {sErr}"
                        bRet = False
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any exception gives False, with the message and the SQL that was in progress.
            bRet = False
            sErr = $"Save Verify Activity : {ex.Message} : {sql}"
        End Try
        Return bRet

    End Function

#End Region

#Region " XPressEntry start/stop/restart, setup methods "

    ''' <summary>
    ''' This starts the servers and methods that don't need to be restarted with logging, validating keys,
    ''' or changing IP's and ports of servers.
    ''' </summary>
    Private Function StartXPressEntryServerAndClasses(bLoading As Boolean, ByRef sErr As String, wld As WriteLogDelegate, db As cDb) As Boolean
        ' The result ends as True unless something inside the Try throws. Failures of the
        ' individual services below are logged by those services or left to sErr.
        Dim bRet As Boolean = False

        ' The locks of the activity send timers (RunDMSendActivitySync), for a host made without its constructor.
        o_iActivityTimerSendingLock = If(o_iActivityTimerSendingLock, New Object)
        ' Both locks are created only if they are still Nothing, so an existing lock object is
        ' kept.
        o_iImportActivityTimerSendingLock = If(o_iImportActivityTimerSendingLock, New Object)
        ' These processors and timers start outside the Try, so an exception here reaches the
        ' caller instead of landing in sErr.
        StartActivityQueueProcessor()
        StartAutoExitProcesser()
        SetLogLimitsTimer()
        SetUserAccessCountResetTimer()


        Try

            ' The servers start in sequence. An exception in any of them skips every later step,
            ' including the data managers.
            StartHTTPSServer()

            If bLoading Then UpdateSplashStatus(GetLocalizedResource("modXpressEntry_5608_Starting_TCPIP_Server_for_Handhelds"))
            StartTCPIPServer()
            StartWebSocketServer()
            StartReaderStatusManager()
            StartWebOccupancy()

            StartLetsEncryptRenewalTimer(True)

            ' The log delegate is stored before the startup import is set up, which is why it must
            ' come first.
            startup_import_wld_handler = wld
            If bLoading Then
                UpdateSplashStatus(GetLocalizedResource("modXpressEntry_5612_Setting_Up_Imports"))
            End If
            SetupStartupImport(True, AddressOf XPE_StartupImportLoggedEvent, AddressOf DataUpdatedFromDataManagerOrImport, AddressOf RecordsAddedOrUpdatedHandler)

            If bLoading Then UpdateSplashStatus(GetLocalizedResource("modXpressEntry_5624_Creating_RFID_Reader_Threads"))

            ' RFID reader threads are created only once per process. Removing each handler before
            ' adding it keeps exactly one subscription per event.
            If g_cXPERFID Is Nothing Then
                g_cXPERFID = New cXPERFID(db, Me)
                RemoveHandler g_cXPERFID.FreedomBoardUpdated, AddressOf UpdateUiFromFreedomBoardUpdated
                AddHandler g_cXPERFID.FreedomBoardUpdated, AddressOf UpdateUiFromFreedomBoardUpdated

                RemoveHandler g_cXPERFID.LogDownloaded, AddressOf ActivityCreatedCallback
                AddHandler g_cXPERFID.LogDownloaded, AddressOf ActivityCreatedCallback

                RemoveHandler g_cXPERFID.ServerLogEvent, AddressOf ServerLogActivity
                AddHandler g_cXPERFID.ServerLogEvent, AddressOf ServerLogActivity

                ' Every reader object returned gets the host's RFID event handlers.
                Dim lEvr As List(Of cBaseRFIDClass) = g_cXPERFID.UpdateOrCreateReaderThreadsFromDatabase(-1)
                AddRFIDReaderEventHandlers(lEvr)
            End If

            EnableOrUpdateTwilioManager()
            EnableOrUpdateAlertQueueManager(db)
            cEmailAlertQueue.UpdateAlertsSettings(g_Settings.MaxTimeToHoldEmail, g_Settings.SendEmailIfNotSeen)

            ''For now, start the XPressReportsServer on the same computer as the XPE server so they both start and stop together.
            oXPReportsService = New XPressReports.cXPressReportsServiceHost(wld, m_ServiceAuth)
            ' The reports host runs in the same process on port 29999 with the same certificate,
            ' and g_xpr is pointed at it.
            oXPReportsService.StartServiceHost(29999, GetCert(), False)
            g_xpr = oXPReportsService

            modXpressEntry.InitializeXPressReportsForXPE(False)

            ' Delete the log entries
            If g_Settings.MaxLogAge > 0 OrElse g_Settings.MaxLogSize > 0 Then

                If bLoading Then UpdateSplashStatus(GetLocalizedResource("modXpressEntry_5640_Applying_Log_Limits"))

                ' Old or excess log entries are trimmed only when an age limit or a size limit
                ' above zero is set.
                ApplyMaxLogSizes(g_Settings.MaxLogAge, g_Settings.MaxLogSize)
            End If

            ' Start the external data manager
            If bLoading Then UpdateSplashStatus(GetLocalizedResource("modXpressEntry_5616_Starting_Data_Manager"))

            ' The data-manager result is overwritten on the next line. A data manager that fails
            ' to start leaves its text in sErr but does not fail startup.
            bRet = EnableOrUpdateAllDataManagers(db, wld, sErr)

            bRet = True
        Catch ex As Exception
            sErr = GetExceptionText(ex, 25)
            bRet = False
        End Try

        Return bRet

    End Function

    ' The web occupancy pages (cWebOccupancy) on their port, each zone's list for the login's zones.
    Private Sub StartWebOccupancy()
        Try
            ' Starts only when a port is configured and no host is running yet, so calling it
            ' again does nothing.
            If g_Settings.WebOccupancyPort > 0 AndAlso oWebOccupancy Is Nothing Then
                oWebOccupancy = New cWebOccupancy()
                ' Log lines from the web occupancy host go through WriteLog with the SYSTEM
                ' source.
                AddHandler oWebOccupancy.LoggedEvent, Sub(sEvent, lvl) WriteLog(sEvent, lvl, LOG_SOURCE.SYSTEM)
                oWebOccupancy.StartHost(g_Settings.WebOccupancyPort, m_ServiceAuth, GetCert())
            End If
        Catch ex As Exception
            ' On failure the field is reset so a later call can try again. The error is logged,
            ' not raised.
            oWebOccupancy = Nothing
            WriteLog("Error starting the web occupancy service: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR, LOG_SOURCE.SYSTEM)
        End Try
    End Sub

    ''' <summary>
    ''' Stops and clears the shared host so that StartWebOccupancy can create a new one.
    ''' </summary>
    Private Sub StopWebOccupancy()
        If oWebOccupancy IsNot Nothing Then
            oWebOccupancy.StopHost()
            oWebOccupancy = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Shared, so a single web occupancy host exists across all instances of this class.
    ''' </summary>
    Private Shared oWebOccupancy As cWebOccupancy = Nothing

#End Region

#Region " delegates from data manager class "
    ''' <summary>
    ''' Splash messages are only written to the log, as information from the DESKTOP source.
    ''' </summary>
    Public Sub UpdateSplashStatus(sMsg As String) Implements IXPressEntryCommonAPI.UpdateSplashStatus
        WriteLog(sMsg, LOG_TYPE.INFORMATION, LOG_SOURCE.DESKTOP)
    End Sub

    Private Sub SplashAndLogStatus(sMsg As String, bSplash As Boolean)
        UpdateSplashStatus(sMsg)
    End Sub

    ''' <summary>
    ''' This variant updates a single data manager only, not restarting the rest and leaving them running.
    ''' </summary>
    Function UpdateSingleDataManager(htSettings As Hashtable, ByRef sErr As String) As Boolean
        ' Sends new settings for one data manager to the running external data manager. If none is
        ' running, a full restart is tried first, and it still fails with sErr set if none exists
        ' afterward.
        Dim bRet As Boolean = False

        ' Restart the data manager if it's stopped
        If g_ExternalDataManager Is Nothing Then
            DataManagerRestartAll()
        End If

        If g_ExternalDataManager IsNot Nothing Then
            g_ExternalDataManager.UpdateSingleDataManagerSetting(htSettings)
            bRet = True
        Else
            sErr = "External Data Manager is NULL"
            bRet = False
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' This function stops and then restarts all data managers. When running from the GUI code, it is
    ''' automatically done on its own thread. When run from cXPEService in the service, if this is
    ''' called from a data manager callback thread other than Tyco (ie the callback thread that calls
    '''  UpdateXPE), then it should be run in it's own thread (like it was before). Otherwise in it's own thread
    ''' all of the DB writes to startup sync results in collision/deadlock errors with sqlite.
    ''' </summary>
    Public Function EnableOrUpdateAllDataManagers(db As cDb, wld As WriteLogDelegate, ByRef sErr As String) As Boolean

        ' Builds the external data manager when none exists, or gives the existing one the current
        ' settings list. In both cases Start runs again. It returns False when no data manager is
        ' enabled, when a licence is missing, or when creating or starting fails.
        Dim bRet As Boolean = False
        ' With no data manager enabled, any running one is disposed and cleared, and the result is
        ' False.
        If Not g_Settings.IsAtLeastOneDataManagerEnabled Then
            If g_ExternalDataManager IsNot Nothing Then
                g_ExternalDataManager.Dispose()
                g_ExternalDataManager = Nothing
            End If
            Return bRet ' No data manager is enabled, so none is started
        End If

        ' Plugins are rescanned on every call, before either the create path or the update path.
        cDataManagePlugin.ScanForDatamanagers()

        If g_ExternalDataManager Is Nothing Then
            Try
                sErr = ""
                For Each Item As Hashtable In g_Settings.DataManagerSettingsList
                    ' The licence checks collect messages in sErr. The ProWatch DTU type has no
                    ' check.
                    If Item("data_manager_type") = DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE.ONGUARD Then
                        If Not g_bEnableDataManagerOnGuard Then
                            sErr &= "This software is not licensed for Data Manager (OnGuard)" & vbCrLf
                        End If
                    ElseIf Item("data_manager_type") = DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE.PROWATCH_DTU Then
                    ElseIf Item("data_manager_type") = DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE.GALAXY Then
                        If Not g_bEnableDataManagerGalaxy Then
                            sErr = "This software is not licensed for Data Manager (Galaxy)" & vbCrLf
                        End If
                    End If
                    ' Once any licence message is in sErr, the remaining settings entries skip the
                    ' API-instance step.
                    If sErr = "" Then

                        If Item("data_manager_type") = DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE.CSDATA Or
                            Item("data_manager_type") = DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE.GARRETT_IS2020 Or
                            Item("data_manager_type") = DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE.ISONAS Then

                            ' Only CSDATA, GARRETT_IS2020 and ISONAS entries receive this host in
                            ' their settings table, under xpe_api_instance.
                            Item("xpe_api_instance") = Me
                        End If

                    End If
                Next

                ' Any licence message is logged as a data manager error, and the method returns
                ' False without creating or starting anything.
                If sErr <> "" Then
                    AddToAppSpecificDatabaseLog(sErr, LOG_TYPE.ERROR, LOG_SOURCE.DATA_MANAGER)
                    If g_ExternalDataManager IsNot Nothing Then
                        g_ExternalDataManager.Dispose()
                        g_ExternalDataManager = Nothing

                    End If
                    Return bRet
                End If

                ' The new manager gets the full settings list and the thumbnail size and quality.
                ' Its events are then wired to this host's handlers.
                g_ExternalDataManager = New cExternalDataManager(db, g_Settings.DataManagerSettingsList, wld, g_Settings.ThumbnailSize, g_Settings.ThumbnailQuality)
                AddHandler g_ExternalDataManager.ActivitiesCreated, AddressOf ActivitiesCreatedHandler
                AddHandler g_ExternalDataManager.RecordsRemoved, AddressOf RecordsRemovedHandler

                ' Raised when Data managers add or update records on startup or when spotted
                AddHandler g_ExternalDataManager.RecordsAddedOrUpdated, AddressOf RecordsAddedOrUpdatedHandler
                AddHandler g_ExternalDataManager.LoggedEvent, AddressOf DataManagerLoggedEvent
                AddHandler g_ExternalDataManager.SyncStatusChange, AddressOf SyncStatusChange
                AddHandler g_ExternalDataManager.SettingsUpdatedFromDataManager, AddressOf DataManagerSettingsUpdated
                AddHandler g_ExternalDataManager.TableStateChanged, AddressOf DataManagerTableStateChanged
            Catch ex As Exception
                ' If creating it fails, the error is logged through wld. The manager stays
                ' Nothing, so Start is skipped and the result is False.
                wld($"Error Creating External Data Manager: {GetExceptionText(ex, 25)}", LOG_TYPE.ERROR, LOG_SOURCE.DESKTOP)
            End Try
        Else
            ' An existing manager keeps running and only its settings list is replaced before
            ' Start is called again.
            g_ExternalDataManager.SettingsList = g_Settings.DataManagerSettingsList
        End If

        If g_ExternalDataManager IsNot Nothing Then
            ' Start runs on both paths, and its error text comes back in sErr.
            bRet = g_ExternalDataManager.Start(sErr)
        Else
            bRet = False
        End If

        If Not bRet Then
            wld($"Error Starting External Data Manager: {sErr}", LOG_TYPE.ERROR, LOG_SOURCE.DATA_MANAGER)
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' This is fired when records are removed in SQL tables as a result of imports or from Data Managers.
    ''' It's data is the XPE SQL table name for all the records deleted or made inactive.
    ''' For verify activities, they should never be deleted.
    ''' </summary>
    Public Sub RecordsRemovedHandler(lst As List(Of BaseData))
        ' The deletion callback runs first, even for a null or empty list. Cached versions are
        ' refreshed only when the list has records.
        DataObjectsDeletedCallBack(lst)
        If Not lst Is Nothing Then
            If lst.Count > 0 Then
                UpdateCachedVersionsResponse()
            End If
        End If
    End Sub

    ''' <summary>
    ''' This is fired when records are added or changed in SQL tables as a result of imports or from Data Managers.
    ''' It's data is the XPE SQL table name for all the records added or updated.
    ''' It could be Verify Activities or users, cards, zones, zone2zones, reader2zones, etc.
    ''' </summary>
    Public Sub RecordsAddedOrUpdatedHandler(lst As List(Of BaseData))
        ' Routes the list by the type of its first item. Example: if the first item is
        ' ActivityData, the whole list goes to ActivitiesCreatedHandler. If it is
        ' UserLastZoneData, only the UserLastZoneData items are passed on, and any other items are
        ' dropped. Other lists only get the change callback and the refresh.
        Dim lstUserZones As List(Of UserLastZoneData)
        DataObjectsChangedCallBack(lst)
        If Not lst Is Nothing Then
            If lst.Count > 0 Then
                If TypeOf lst.Item(0) Is ActivityData Then
                    ActivitiesCreatedHandler(lst)
                ElseIf TypeOf lst.Item(0) Is UserLastZoneData Then
                    lstUserZones = New List(Of UserLastZoneData)
                    ' Collect the user zone items
                    For Each Item In lst
                        If TypeOf Item Is UserLastZoneData Then
                            lstUserZones.Add(CType(Item, UserLastZoneData))
                        End If
                    Next
                    UserZoneChanged(lstUserZones)
                End If
                ' Cached versions are refreshed for every non-empty list, whatever the type of its
                ' items.
                UpdateCachedVersionsResponse()
            End If
        End If
    End Sub

#End Region

#Region " XPressEntryServicesHost service setup "

#End Region

#Region " Handheld API methods "


#End Region

#Region " cHTTPServer functions  "


#Region " cHTTPServer Methods "


#End Region

#End Region

#Region " g_cXPERFID event handlers "



#End Region

End Class
