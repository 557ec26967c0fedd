' Module-level glue between the server's Windows Forms UI and the service API client: it keeps
' global references to the open forms and the client, forwards service-side events to whichever
' forms currently exist, and wraps outbound calls to the client. Most XPE_ wrappers share one
' pattern: check that g_cXPEAPIServiceClient is assigned, call it, and on an exception log the
' message and report it through DisplayGlobalServiceState instead of rethrowing, so callers get a
' default result (Nothing, False or -1) rather than an error. Inbound handlers check each form
' reference for Nothing, so they can run before a form exists or after it closes. Several reader
' notifications end by calling XPE_UpdateCachedVersionsResponse. The client and form references
' are assigned elsewhere, and until then these helpers only return defaults.
Imports PropertyGridEx
Imports Ralvaria.Controls
Imports Ralvaria.Forms
Imports XPressEntryService
Imports XPressEntryAPIServiceInterface.cXPressEntryAPIServiceInterface
Imports Ralvaria.Models
Imports XPressEntryForms
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Utilities.Logging
Imports XPressEntry
Imports Ralvaria.Utilities

Module modXPEFormHelpers
    ''' <summary>
    ''' Shared service client used by every XPE_ wrapper; while it is Nothing each wrapper skips the
    ''' service call and falls through to its default result.
    ''' </summary>
    Public g_cXPEAPIServiceClient As XPressEntryAPIServiceInterface.cXPressEntryAPIServiceInterface = Nothing
    ''' <summary>
    ''' Last UDF list handed to XPE_XPEUDFsUpdated. It is stored before the service call, so it is
    ''' updated even when the client is missing or the call throws.
    ''' </summary>
    Public g_UDFs As List(Of Ralvaria.Models.UDFData) = Nothing
    'Global references to all the forms so modules and non-form classes can call certain form level methods
    Public g_frmMainReference As frmMain = Nothing
    ''' <summary>
    ''' Receives sync status changes through SyncStatusChanged alongside the main form, when it is
    ''' set.
    ''' </summary>
    Public g_frmSettingsReference As frmSettings1 = Nothing
    Public g_frmSvrGeneralSettings As frmSvrGeneral = Nothing

    ''' <summary>
    ''' Created on demand by XPE_ShowfrmReaderStatus and reset to Nothing by
    ''' XPE_ClosefrmReaderStatus when the form raises its closed event. A closed form is therefore
    ''' rebuilt on the next show rather than reused.
    ''' </summary>
    Public g_frmReaderStatus As frmReaderStatus = Nothing
    Public g_frmEvents As frmEvents = Nothing
    Public g_frmMuster As frmMuster = Nothing
    ''' <summary>
    ''' When set, gets alarm updates from AlarmUpdatedHandler in addition to the main form.
    ''' </summary>
    Public g_frmAlarms As frmAlarms = Nothing
    Public g_frmAddEditInfo As frmAddEditInfo = Nothing
    Public g_frmQuestionnaire As frmQuestionnaire = Nothing

    Public g_frmHandheldSetupWizard As frmHandheldSetupWizard = Nothing

    ''' <summary>
    ''' Builds three lines: the database connection type and connection string, then the
    ''' synchronizer method and machine name, then the service certificate identity with no trailing
    ''' newline. For example, a connection type of 1 and a connection string of "Server=A" give a
    ''' first line of "1,Server=A".
    ''' </summary>
    Public Function GetGlobalINIText() As String
        Dim sRet As String = modDatabase.g_iConnType & "," & modDatabase.g_sConn & vbNewLine
        sRet &= My.Settings.SynchronizerMethod & "," & My.Settings.SynchronizerMachineName & vbNewLine
        sRet &= My.Settings.ServiceCertificateIdentity
        Return sRet
    End Function

    ''' <summary>
    ''' Holds the caller for the given number of milliseconds while pumping the message loop with
    ''' Application.DoEvents, so the UI keeps painting and handling input. Other event handlers,
    ''' including reentrant calls into this module, can run during the wait. The test sits at the
    ''' bottom of the loop, so a value of 0 or less still pumps messages once.
    ''' </summary>
    Public Sub Wait(sMilliseconds As Single)
        Dim sw As New Stopwatch

        sw.Start()
        Do
            Application.DoEvents()
        Loop While sw.ElapsedMilliseconds < sMilliseconds

        sw.Stop()
    End Sub

    ''' <summary>
    ''' Delegates to the main form's resource lookup. It returns an empty string until
    ''' g_frmMainReference is set, so captions built from it then show only their non-localized
    ''' part.
    ''' </summary>
    Public Function GetLocalizedResource(sInput As String) As String
        If g_frmMainReference IsNot Nothing Then
            Return g_frmMainReference.GetLocalizedResource(sInput)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' On the first call this registers itself as the database module's splash/log callback, so
    ''' later status text raised by modDatabase is routed back through here. Each call then shows
    ''' the text on the splash screen.
    ''' </summary>
    Public Sub SplashAndLogStatus(ByVal sText As String, Optional ByVal bSplash As Boolean = True)
        If modDatabaseSplashLogCallback Is Nothing Then
            modDatabaseSplashLogCallback = AddressOf SplashAndLogStatus
        End If

        frmSplashScreen.UpdateStatus(sText)
    End Sub

    ''' <summary>
    ''' Shows or hides the splash screen through its shared SplashVisible method.
    ''' </summary>
    Public Sub MakeSplashVisible(ByVal bVisible As Boolean)
        frmSplashScreen.SplashVisible(bVisible)
    End Sub
    ''' <summary>
    ''' Sets a control's text from any thread. Off the UI thread it re-enters itself through Invoke
    ''' on the owning form, which blocks until the UI thread has run it. On the UI thread it sets
    ''' the text and calls Update to repaint immediately, so the new status shows even while the UI
    ''' thread is busy. UpdateUIDelegate must keep this signature. A Nothing control is ignored.
    ''' </summary>
    Public Sub UpdateUI(ctl As Control, sUpdateStatus As String)

        If ctl Is Nothing Then
            Exit Sub
        End If

        ' The owning form's thread decides whether marshalling is needed.
        Dim frm As Form = ctl.FindForm()

        If frm.InvokeRequired Then
            frm.Invoke(New UpdateUIDelegate(AddressOf UpdateUI), New Object() {ctl, sUpdateStatus})
        Else
            ctl.Text = sUpdateStatus
            ctl.Update()

        End If

    End Sub
    ''' <summary>
    ''' Copies a control tree depth first. ControlFactory.CloneCtrl clones the control itself, then
    ''' each child is cloned recursively and added to the copy, so the result keeps the original
    ''' nesting.
    ''' </summary>
    Private Function CloneControlAndSubControls(ctr As Control) As Control
        Dim ret As Control = ControlFactory.CloneCtrl(ctr)
        For Each c As Control In ctr.Controls
            ret.Controls.Add(CloneControlAndSubControls(c))
        Next

        Return ret
    End Function


    ''' <summary>
    ''' Writes the configured door term (NCDoor) into every door-related label, column header and
    ''' checkbox. It works on the frmMain default instance rather than g_frmMainReference and should
    ''' run again after the setting changes so that captions match it.
    ''' </summary>
    Public Sub SetNCDoorsText()
        With frmMain
            .lblMessagesDoor.Text = modXpressEntry.g_Settings.NCDoor & ":"
            .columnDoor.HeaderText = modXpressEntry.g_Settings.NCDoor
            .colGdvDoor.HeaderText = modXpressEntry.g_Settings.NCDoor
            .colGdvDoor.HeaderText = modXpressEntry.g_Settings.NCDoor
            .FilteredDGVColDoor.HeaderText = modXpressEntry.g_Settings.NCDoor
            .chkDoor.Text = modXpressEntry.g_Settings.NCDoor
        End With
    End Sub

    ''' <summary>
    ''' Applies the configured zone term. The start and end column headers join a localized prefix
    ''' with NCZone, and the main header joins the plural zone and door terms. For example, "Zones"
    ''' and "Doors" give "Zones / Doors".
    ''' </summary>
    Public Sub SetNCZonesText()

        With frmMain
            .chkZones.Text = modXpressEntry.g_Settings.NCZone
            .colDgvStartZone.HeaderText = GetLocalizedResource("frmMain_4041_Start_") & modXpressEntry.g_Settings.NCZone
            .colDgvEndZone.HeaderText = GetLocalizedResource("frmMain_4042_End_") & modXpressEntry.g_Settings.NCZone
            .FilteredDGVColEndZone.HeaderText = GetLocalizedResource("frmMain_4042_End_") & modXpressEntry.g_Settings.NCZone
            .FilteredDGVColStartZone.HeaderText = GetLocalizedResource("frmMain_4041_Start_") & modXpressEntry.g_Settings.NCZone
            .lblMainHeader.Text = modXpressEntry.g_Settings.NCPluralZone & " / " & modXpressEntry.g_Settings.NCPluralDoor

            ' Depends on lblMainHeader having been set just above. If the resource returns "Hide
            ' ", the menu item reads "Hide Zones / Doors".
            .HideManwayToolStripMenuItem.Text = GetLocalizedResource("modXPEFormHelpers_144_Hide_") & .lblMainHeader.Text
        End With
    End Sub

    ''' <summary>
    ''' Applies the configured user term (NCUser) to the user column headers, the messages label and
    ''' the user filter checkbox.
    ''' </summary>
    Public Sub SetNCUsersText()
        With frmMain
            .colDgvEmp.HeaderText = modXpressEntry.g_Settings.NCUser
            .FilteredDGVColEmp.HeaderText = modXpressEntry.g_Settings.NCUser
            .lblMessagesUser.Text = modXpressEntry.g_Settings.NCUser & ":"
            .colMessageEmployee.HeaderText = modXpressEntry.g_Settings.NCUser
            .chkUser.Text = modXpressEntry.g_Settings.NCUser
        End With
    End Sub

    ''' <summary>
    ''' Runs on the reader status form's closed event. Clearing the reference makes
    ''' XPE_ShowfrmReaderStatus build a fresh form the next time.
    ''' </summary>
    Public Sub XPE_ClosefrmReaderStatus()
        g_frmReaderStatus = Nothing
    End Sub
    ''' <summary>
    ''' Keeps at most one reader status form through this reference. A form is created with the
    ''' client and settings only when none is held, and the closed handler is attached at that
    ''' point, so each instance gets it once. The form is then shown if hidden and brought to the
    ''' front.
    ''' </summary>
    Public Sub XPE_ShowfrmReaderStatus()
        If g_frmReaderStatus Is Nothing Then
            g_frmReaderStatus = New frmReaderStatus(g_cXPEAPIServiceClient, modXpressEntry.g_Settings.AllVariables)
            AddHandler g_frmReaderStatus.frmReaderStatusClosed, AddressOf XPE_ClosefrmReaderStatus
        End If
        If Not g_frmReaderStatus.Visible Then
            g_frmReaderStatus.Show()
        End If

        g_frmReaderStatus.BringToFront()
    End Sub

    ''' <summary>
    ''' Empties the main form's error text box before asking the form to close its error message. It
    ''' does nothing while no main form is set.
    ''' </summary>
    Public Sub CloseErrorMsg()
        If g_frmMainReference IsNot Nothing Then

            g_frmMainReference.rtbErrorMessage.Text = ""
            g_frmMainReference.CloseErrorMsg()

        End If
    End Sub

    Public Sub XPE_RecordsAddedOrUpdatedHandler(lst As List(Of Ralvaria.Models.BaseData))


    End Sub


    ''' <summary>
    ''' Any data change reported by a data manager or an import, whatever the hashtable holds,
    ''' causes the service to rebuild its cached versions response.
    ''' </summary>
    Public Sub DataUpdatedFromDataManagerOrImportHandler(ht As Hashtable)

        XPE_UpdateCachedVersionsResponse()

    End Sub
    ''' <summary>
    ''' Asks the main form, when set, to reload its zone occupancy display.
    ''' </summary>
    Public Sub ZoneOccupanciesChangedHandler()
        If g_frmMainReference IsNot Nothing Then
            g_frmMainReference.RefreshZoneOccupancies()
        End If
    End Sub
    ''' <summary>
    ''' Passes user last-zone changes from the service to the main form. The reverse direction, from
    ''' this UI to the service, is XPE_UserLastZoneHasChanged.
    ''' </summary>
    Public Sub UserZoneChangedHandler(lst As List(Of Ralvaria.Models.UserLastZoneData))
        If g_frmMainReference IsNot Nothing Then
            g_frmMainReference.UserZoneChangedHandler(lst)
        End If
    End Sub

    Public Sub ActivityCreatedHandler(lstInfo As List(Of Ralvaria.Models.ActivityData))
        If g_frmMainReference IsNot Nothing Then
            g_frmMainReference.ActivityCreatedHandler(lstInfo)
        End If
    End Sub

    Public Sub AlarmCreatedHandler(alarmData As Ralvaria.Models.AlarmActivityData)
        If g_frmMainReference IsNot Nothing Then
            g_frmMainReference.AlarmCreatedHandler(alarmData)
        End If
    End Sub

    ''' <summary>
    ''' Alarm updates go to both the main form and the alarms form, each only while its reference is
    ''' set, so closing the alarms form does not stop updates reaching the main form.
    ''' </summary>
    Public Sub AlarmUpdatedHandler(lst As List(Of Ralvaria.Models.AlarmActivityData))
        If g_frmMainReference IsNot Nothing Then
            g_frmMainReference.AlarmUpdated(lst)
        End If

        If g_frmAlarms IsNot Nothing Then
            g_frmAlarms.AlarmUpdated(lst)
        End If
    End Sub
    ''' <summary>
    ''' Reader location updates are shown only on the reader status form, and only while it is open.
    ''' </summary>
    Public Sub ReaderLocationUpdatedHandler(rLoc As ReaderLocationData)
        If g_frmReaderStatus IsNot Nothing Then
            g_frmReaderStatus.ReaderLocationUpdated(rLoc)
        End If
    End Sub

    ''' <summary>
    ''' Sends the same sync status, identified by data manager guid and sync type, to both the main
    ''' and settings forms.
    ''' </summary>
    Public Sub SyncStatusChanged(DMGuid As Guid, st As modXPEModelDataTypes.SyncType, bRunning As Boolean, bupdate As Boolean)


        If g_frmMainReference IsNot Nothing Then
            g_frmMainReference.SyncStatusChanged(DMGuid, st, bRunning, bupdate)
        End If

        If g_frmSettingsReference IsNot Nothing Then
            g_frmSettingsReference.SyncStatusChanged(DMGuid, st, bRunning, bupdate)
        End If
    End Sub

    ''' <summary>
    ''' The incoming settings are rebuilt from their hash by DeserializeHash, and UDFs are loaded
    ''' only if that succeeds. The main form is told about the settings whether or not
    ''' deserialization worked.
    ''' </summary>
    Public Sub SettingsSavedHandler(settings As cSettingsVariables)
        Dim sError As String = ""

        If settings.DeserializeHash(sError) Then

            settings.LoadUDFs()
        End If

        If g_frmMainReference IsNot Nothing Then
            g_frmMainReference.SettingsChanged(settings)
        End If
    End Sub

    ''' <summary>
    ''' Schedule timer failures are logged with an "Import: " prefix and the exception text from
    ''' GetExceptionText, called with 25.
    ''' </summary>
    Public Sub ScheduleTimerError(sender As Object, e As Schedule.ExceptionEventArgs)
        modXpressEntry.AddToAppSpecificDatabaseLog("Import: " & GetExceptionText(e.Error, 25), LOG_TYPE.ERROR)

    End Sub

    ''' <summary>
    ''' Returns whatever the service returns, typed as Object. The result is Nothing when no client
    ''' is set or the call throws, and sErr then holds whatever the service wrote before failing, or
    ''' its value on entry.
    ''' </summary>
    Public Function XPE_GetAllHandhelds(ByRef sErr As String) As Object
        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                Return g_cXPEAPIServiceClient.GetAllHandhelds(sErr)
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, GetLocalizedResource("modXPEFormHelpers_397_Error_With_Service_") & ex.Message)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the reader state code from the service, which can fill sIPAddress through the ByRef
    ''' argument. The result is -1 when no client is set or the call fails.
    ''' </summary>
    Public Function XPE_GetReaderState(iReaderID As Integer, ByRef sIPAddress As String, ByRef iAntennaPower As Integer) As Integer
        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                Return g_cXPEAPIServiceClient.RFID_GetReaderState(iReaderID, sIPAddress)
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, GetLocalizedResource("modXPEFormHelpers_397_Error_With_Service_") & ex.Message)
        End Try

        Return -1
    End Function

    ''' <summary>
    ''' Tells the service that a reader was removed, identified by iReaderID.
    ''' </summary>
    Public Sub XPE_NotifyReadersRemoval(iReaderID As Integer)
        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                g_cXPEAPIServiceClient.RFID_NotifyReadersRemoval(iReaderID)
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, GetLocalizedResource("modXPEFormHelpers_397_Error_With_Service_") & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Tells the service to handle a disconnect for the given reader.
    ''' </summary>
    Public Sub XPE_NotifyReadersDisconnect(iReaderID As Integer)
        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                g_cXPEAPIServiceClient.RFID_NotifyReadersDisconnect(iReaderID)
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, GetLocalizedResource("modXPEFormHelpers_397_Error_With_Service_") & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Both lists are optional and are passed on as given, Nothing included. The cached versions
    ''' refresh sits outside the Try, so it runs even when the notification failed.
    ''' </summary>
    Public Sub XPE_NotifyReadersToUpdatePersonel(Optional lsBadgeNo As List(Of BadgeData) = Nothing, Optional lsBadgesToDelete As List(Of String) = Nothing)
        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                g_cXPEAPIServiceClient.RFID_NotifyReadersToUpdatePersonel(lsBadgeNo, lsBadgesToDelete)
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, GetLocalizedResource("modXPEFormHelpers_397_Error_With_Service_") & ex.Message)
        End Try

        XPE_UpdateCachedVersionsResponse()

    End Sub

    ''' <summary>
    ''' Asks the service to have the reader delete its activities, then refreshes cached versions
    ''' outside the Try.
    ''' </summary>
    Public Sub XPE_NotifyReadersToNukeActivities(iReaderId As Integer)
        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                g_cXPEAPIServiceClient.RFID_NotifyReadersToDeleteActivities(iReaderId)
            End If

        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, GetLocalizedResource("modXPEFormHelpers_397_Error_With_Service_") & ex.Message)
        End Try

        XPE_UpdateCachedVersionsResponse()

    End Sub

    ''' <summary>
    ''' Forwards the relay state, reader, antenna port and duration in seconds as given, then
    ''' refreshes cached versions even if the call failed.
    ''' </summary>
    Public Sub XPE_NotifyReadersToActuateRelay(bOn As Boolean, iReaderId As Integer, iAntennaPort As Integer, iSeconds As Integer)

        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                g_cXPEAPIServiceClient.RFID_NotifyReaderActuateRelay(bOn, iReaderId, iAntennaPort, iSeconds)
            End If

        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, GetLocalizedResource("modXPEFormHelpers_397_Error_With_Service_") & ex.Message)
        End Try

        XPE_UpdateCachedVersionsResponse()

    End Sub

    '23012. Add command for restore factory defaults in reader config screen
    Public Sub XPE_NotifyReaderToRestoreFactoryDefaults(iReaderId As Integer)

        ' Unlike the relay and personnel commands, no cached versions refresh follows this one.
        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                g_cXPEAPIServiceClient.RFID_NotifyReaderToRestoreFactoryDefaults(iReaderId)
            End If

        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, GetLocalizedResource("modXPEFormHelpers_397_Error_With_Service_") & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' The default of -1 is forwarded unchanged, and the service decides how to treat it.
    ''' </summary>
    Public Sub XPE_UpdateOrCreateReaderThreadsFromDatabase(Optional iReaderID As Integer = -1)

        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                g_cXPEAPIServiceClient.RFID_UpdateOrCreateReaderThreadsFromDatabase(iReaderID)
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, GetLocalizedResource("modXPEFormHelpers_397_Error_With_Service_") & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Runs the XPEActivitySync type, which differs from the DMActivitySync used by
    ''' XPE_DataManagerActivitySync. The data manager wrappers report a fixed English "Error With
    ''' Service: " prefix rather than the localized resource.
    ''' </summary>
    Public Sub XPE_DataManagerSendActivitiesIfAvailable(DMGuid As Guid)

        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                g_cXPEAPIServiceClient.DataManagerRunSync(DMGuid, modXPEModelDataTypes.SyncType.XPEActivitySync)
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, "Error With Service: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the service to restart every data manager. Failures are logged and shown like the other
    ''' wrappers.
    ''' </summary>
    Public Sub XPE_DataManagerRestartAll()

        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                g_cXPEAPIServiceClient.DataManagerRestartAll()
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, "Error With Service: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Pushes the settings hashtable for the data manager with this guid to the service, which
    ''' applies it.
    ''' </summary>
    Public Sub XPE_EnableOrUpdateDataManager(DMGuid As Guid, htSettings As Hashtable)

        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                g_cXPEAPIServiceClient.DataManagerSettingsUpdated(DMGuid, htSettings)
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, "Error With Service: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each of the sync wrappers that follow maps to exactly one SyncType value for the given data
    ''' manager guid and differs from the others only in that value.
    ''' </summary>
    Public Sub XPE_DataManagerActivitySync(DMGuid As Guid)
        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                g_cXPEAPIServiceClient.DataManagerRunSync(DMGuid, modXPEModelDataTypes.SyncType.DMActivitySync)
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, "Error With Service: " & ex.Message)
        End Try
    End Sub

    Public Sub XPE_DataManagerOccupancySync(DMGuid As Guid)
        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                g_cXPEAPIServiceClient.DataManagerRunSync(DMGuid, modXPEModelDataTypes.SyncType.OccupancySync)
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, "Error With Service: " & ex.Message)
        End Try
    End Sub

    Public Sub XPE_DataManagerPartialSync(DMGuid As Guid)
        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                g_cXPEAPIServiceClient.DataManagerRunSync(DMGuid, modXPEModelDataTypes.SyncType.PartialDataSync)
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, "Error With Service: " & ex.Message)
        End Try
    End Sub

    Public Sub XPE_DataManagerFullSync(DMGuid As Guid)
        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                g_cXPEAPIServiceClient.DataManagerRunSync(DMGuid, modXPEModelDataTypes.SyncType.FullSync)
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, "Error With Service: " & ex.Message)
        End Try
    End Sub

    Public Sub XPE_DataManagerCustomSync(DMGuid As Guid)
        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                g_cXPEAPIServiceClient.DataManagerRunSync(DMGuid, modXPEModelDataTypes.SyncType.custom)
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, "Error With Service: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Builds a MusterActivityData in act before contacting the service, so the caller gets a
    ''' filled activity even when no client is set or the service call fails. Zone names are left
    ''' empty. iMusterSiteID is used only by the service. The result is the service's answer, and
    ''' False otherwise.
    ''' </summary>
    Public Function XPE_MusterUser(iMusterSiteID As Integer, iStartZoneID As Integer, iMusterZoneID As Integer, dtTime As Date, iUserID As Integer, sUsername As String, iBadgeID As Integer, sBadgeNo As String, iReaderID As Integer, ByRef act As Ralvaria.Models.ActivityData, ByRef sErr As String) As Boolean
        ' This default of False stands when no client is set.
        XPE_MusterUser = False
        Try
            act = New MusterActivityData()
            act.zone_start_id = iStartZoneID
            act.zone_end_id = iMusterZoneID
            act.timestamp = dtTime
            act.user_id = iUserID
            act.user_name = sUsername
            act.badge_id = iBadgeID
            act.badge_no = sBadgeNo
            act.reader_id = iReaderID
            act.zone_start_name = ""
            act.zone_end_name = ""

            If g_cXPEAPIServiceClient IsNot Nothing Then
                XPE_MusterUser = g_cXPEAPIServiceClient.MusterUser(iMusterSiteID, iStartZoneID, iMusterZoneID, dtTime, iUserID, sUsername, iBadgeID, sBadgeNo, iReaderID, sErr)
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, GetLocalizedResource("modXPEFormHelpers_397_Error_With_Service_") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Serializes the current settings into their hash form before sending them, because the
    ''' receiving side rebuilds them with DeserializeHash (see SettingsSavedHandler). A
    ''' serialization failure is logged, but the settings object is still sent.
    ''' </summary>
    Public Sub XPE_XPESettingsUpdated()
        Dim sDeserializeError As String = ""

        Try
            Dim settings As cSettingsVariables = g_Settings.AllVariables

            If Not settings.SerializeHash(sDeserializeError) Then
                modXpressEntry.AddToAppSpecificDatabaseLog(sDeserializeError, LOG_TYPE.ERROR)
            End If

            If g_cXPEAPIServiceClient IsNot Nothing Then
                g_cXPEAPIServiceClient.XPESettingsUpdated(settings)
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, GetLocalizedResource("modXPEFormHelpers_397_Error_With_Service_") & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Forwards activities created on this server to the service.
    ''' </summary>
    Public Sub XPE_ServerActivityAdded(lActivityData As List(Of ActivityData))

        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                g_cXPEAPIServiceClient.ServerActivityData(lActivityData)
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, GetLocalizedResource("modXPEFormHelpers_397_Error_With_Service_") & ex.Message)
        End Try
    End Sub

#Region "UDFs"

    ''' <summary>
    ''' Sends the new UDF list to the service after caching it in g_UDFs.
    ''' </summary>
    Public Sub XPE_XPEUDFsUpdated(lUDFs As List(Of UDFData))

        Try
            g_UDFs = lUDFs
            If g_cXPEAPIServiceClient IsNot Nothing Then
                g_cXPEAPIServiceClient.XPEUDFsUpdated(lUDFs)
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, GetLocalizedResource("modXPEFormHelpers_397_Error_With_Service_") & ex.Message)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' The shared refresh step used by the reader notifications and by
    ''' DataUpdatedFromDataManagerOrImportHandler. The service rebuilds its cached versions
    ''' response.
    ''' </summary>
    Public Sub XPE_UpdateCachedVersionsResponse()
        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                g_cXPEAPIServiceClient.UpdateCachedVersionsResponse()
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, GetLocalizedResource("modXPEFormHelpers_397_Error_With_Service_") & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The service decides whether a startup import is needed. This only triggers that check.
    ''' </summary>
    Public Sub XPE_RunStartupImportIfRequired()
        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                g_cXPEAPIServiceClient.RunStartupImportIfRequired()
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, GetLocalizedResource("modXPEFormHelpers_397_Error_With_Service_") & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Sends user last-zone changes to the service. Incoming changes arrive through
    ''' UserZoneChangedHandler instead.
    ''' </summary>
    Public Sub XPE_UserLastZoneHasChanged(lst As List(Of Ralvaria.Models.UserLastZoneData))
        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                g_cXPEAPIServiceClient.UserLastZoneHasChanged(lst)
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, GetLocalizedResource("modXPEFormHelpers_397_Error_With_Service_") & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the service's result for exiting the user at the given reader with the given reason.
    ''' The result is False when no client is set or on an exception.
    ''' </summary>
    Public Function XPE_ExitUser(iUserID As Integer, iReaderID As Integer, sReason As String, ByRef sErr As String) As Boolean
        Try


            If g_cXPEAPIServiceClient IsNot Nothing Then
                Return g_cXPEAPIServiceClient.ExitUser(iUserID, iReaderID, sReason, sErr)
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, GetLocalizedResource("modXPEFormHelpers_397_Error_With_Service_") & ex.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Passes every entry or exit detail straight to the service, which can fill actRet and sErr
    ''' through ByRef. The result is False when no client is set or the call throws.
    ''' </summary>
    Public Function XPE_EnterExitUser(iUserID As Integer, sUserName As String, iBadgeID As Integer, sBadgeNo As String, bAccessGranted As Boolean, iReaderID As Integer, iDoorID As Integer, dtTimestamp As Date, bEntryDirection As Boolean, ByRef actRet As BadgeActivityData, sMessage As String, iOccupants As Integer, sDestination As String, sCompany As String, ByRef sErr As String, sFullData As String) As Boolean

        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                Return g_cXPEAPIServiceClient.EnterExitUser(iUserID, sUserName, iBadgeID, sBadgeNo, bAccessGranted, iReaderID, iDoorID, dtTimestamp, bEntryDirection, actRet, sMessage, iOccupants, sDestination, sCompany, sErr, sFullData)

            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, GetLocalizedResource("modXPEFormHelpers_397_Error_With_Service_") & ex.Message)
        End Try

        Return False
    End Function

    Public Sub XPE_DownloadSMSDataNow()
    End Sub

    ''' <summary>
    ''' Returns True only when a client exists and AddToActivityQueue returns without throwing.
    ''' Unlike the other wrappers, it copies the exception message into sErr.
    ''' </summary>
    Public Function XPE_AddToActivityQueue(lsEvents As List(Of String), sClient As String, ByRef sErr As String) As Boolean
        XPE_AddToActivityQueue = False
        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                g_cXPEAPIServiceClient.AddToActivityQueue(lsEvents, sClient)
                XPE_AddToActivityQueue = True
            End If
        Catch ex As Exception
            sErr = ex.Message
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)

            DisplayGlobalServiceState(3, GetLocalizedResource("modXPEFormHelpers_397_Error_With_Service_") & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' The result is Nothing both when no client is set and when the call throws. Callers can tell
    ''' these cases apart only through sErr, which only the service sets.
    ''' </summary>
    Public Function XPE_GetAllDoors(ByRef sErr As String) As List(Of DoorData)
        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                Return g_cXPEAPIServiceClient.GetAllDoors(sErr)
            End If
            Return Nothing
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)

            DisplayGlobalServiceState(3, GetLocalizedResource("modXPEFormHelpers_397_Error_With_Service_") & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the service's result for sending the control message to the listed readers. There is
    ''' an explicit False for a missing client and for an exception.
    ''' </summary>
    Public Function XPE_SendHandheldControlMessage(lstReaderIDs As List(Of Integer), iControlMessage As Integer, iUserID As Integer, sMsg As String) As Boolean
        Try
            If g_cXPEAPIServiceClient Is Nothing Then
                Return False
            Else
                XPE_SendHandheldControlMessage = g_cXPEAPIServiceClient.SendHandheldControlMessage(lstReaderIDs, iControlMessage, iUserID, sMsg)
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)
            DisplayGlobalServiceState(3, GetLocalizedResource("modXPEFormHelpers_397_Error_With_Service_") & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reloads one record and pushes it to the service as a typed object. The table name maps to an
    ''' application data type, that type maps to a .NET type created with Activator, and the new
    ''' object is filled from the row. Failures are logged only, with no service state display.
    ''' </summary>
    Public Sub XPE_RaiseRecordChanged(sTableName As String, iID As Integer)
        Try
            If g_cXPEAPIServiceClient Is Nothing Then Exit Sub
            Dim ls As New List(Of BaseData)
            Dim iType As modXPEModelDataTypes.ApplicationDataTypes = BaseData.GetXPETypeFromTableName(sTableName)
            ' GetXPETypeFromTableName yields -1 for a table it does not map, and then nothing is
            ' sent.
            If iType <> -1 Then
                ' The mapped type needs a parameterless constructor and must derive from BaseData.
                ' Otherwise CreateInstance or DirectCast throws and the catch logs it.
                Dim bdBase As BaseData = DirectCast(Activator.CreateInstance(BaseData.GetTypeFromApplicationDataType(iType)), BaseData)
                Dim sSQL As String = "SELECT * FROM " & sTableName & " WHERE id=" & iID
                Dim dtRow As DataRowCollection = modDatabase.GetDataRowsBySQL(sSQL, Nothing, Nothing, "", -1)
                ' Exactly one matching row is required. No row, or several rows with that id,
                ' means nothing is sent.
                If dtRow IsNot Nothing AndAlso dtRow.Count = 1 Then
                    bdBase.Fill(dtRow(0))
                    ls.Add(bdBase)
                    g_cXPEAPIServiceClient.DataObjectsUpdated(ls)
                End If
            End If
        Catch ex As Exception
            DatabaseLogger.AddToDatabaseLog("Error in XPE_RaiseRecordChanged: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try
    End Sub

    ''' <summary>
    ''' Checks whether the current Windows identity is in the built-in Administrators role. With
    ''' UAC, a non-elevated process run by an administrator reports False. Any failure of the check
    ''' also gives False.
    ''' </summary>
    Public Function RunningAsAdmin() As Boolean
        Dim bAdmin As Boolean = False
        Try
            bAdmin = (New Security.Principal.WindowsPrincipal(Security.Principal.WindowsIdentity.GetCurrent())).IsInRole(Security.Principal.WindowsBuiltInRole.Administrator)
        Catch ex As Exception
            bAdmin = False
        End Try
        Return bAdmin
    End Function

    Public Function LaunchDatabaseTool(bRun As Boolean, bClose As Boolean, bAutoMigrate As Boolean) As Boolean
        'return false if the user does a standard restart.
        Dim dlg As XPressEntryDatabaseTool.frmMainDatabaseTool = New XPressEntryDatabaseTool.frmMainDatabaseTool()
        ' Returns True only when RunChangeDatabase ends with DialogResult.OK.
        Return dlg.RunChangeDatabase(bRun, bClose, bAutoMigrate) = DialogResult.OK
    End Function
    ''' <summary>
    ''' The task is awaited inside the Try, so a fault inside the service's certificate check or
    ''' renewal lands in the catch as well. The result is False when no client is set or on error.
    ''' </summary>
    Public Async Function XPE_CheckAndRenewLetsEncryptCertificate() As Task(Of Boolean)
        Try
            If g_cXPEAPIServiceClient IsNot Nothing Then
                Return Await g_cXPEAPIServiceClient.CheckAndRenewLetsEncryptCertificate()
            End If
        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(ex.Message, LOG_TYPE.ERROR)

            DisplayGlobalServiceState(3, "Error With Service: " & ex.Message)
        End Try
        Return False
    End Function

End Module
