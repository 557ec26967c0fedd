' Decides from the saved synchronizer method whether the local Windows service should be started
' and awaited, or stopped because a remote service is used. It then builds or updates the single
' API client and reporting object, and logs the user in through the client. Service-manager calls
' go through ServiceInstaller by service name, and the resulting APIServicesState is pushed to
' whichever forms are open through DisplayGlobalServiceState. The client's events are wired once,
' when the client is first created, to handlers that pass each event on to the matching global
' forms. StartupOrConnectToXPEServices and DetermineCurrentServiceState both read the shared
' g_bServiceSuccess flag, which, when True, skips the service-manager queries.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Reflection
Imports System.Math
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities.ServiceInstaller
Imports XPressEntry
Imports System.Threading
Imports XPressEntryAPIServiceInterface

Module modServiceConfigurationHelpers
    ''' <summary>
    ''' Values follow declaration order (0 to 3), and My.Settings.SynchronizerMethod is compared
    ''' against and cast to them, so reordering the members changes what a stored setting means.
    ''' </summary>
    Public Enum APIServicesState
        RunningInWinforms
        RunningInService
        RunningRemotely
        SomeError
    End Enum

    ''' <summary>
    ''' The service-manager name used for the install, start, stop and running checks; the status
    ''' polling in StartupOrConnectToXPEServices uses the same text as a literal, so both must
    ''' change together.
    ''' </summary>
    Public m_sServiceName As String = "XPressEntryService"
    Public m_sServiceDisplayName As String = "XPressEntryService"
    Public ServicesErrrorName As String = ""

    ''' <summary>
    ''' When True, StartupOrConnectToXPEServices returns RunningInService at once and
    ''' DetermineCurrentServiceState treats the local service as running, without asking the service
    ''' manager; nothing in this module sets it.
    ''' </summary>
    Public g_bServiceSuccess As Boolean = False

    ''' <summary>
    ''' Only the in-service and WinForms methods use a local service: they ensure the event log
    ''' source, start the service if needed and wait for it, returning RunningInService or SomeError
    ''' with sErr explaining. Any other method stops the local service and returns RunningRemotely,
    ''' keeping whatever StopService wrote into sErr but not its return value.
    ''' </summary>
    Public Function StartupOrConnectToXPEServices(ByRef sErr As String) As APIServicesState
        Dim bIs As Boolean = ServiceIsInstalled(m_sServiceName)

        Dim oState As APIServicesState = APIServicesState.SomeError
        If My.Settings.SynchronizerMethod = APIServicesState.RunningInService Or My.Settings.SynchronizerMethod = APIServicesState.RunningInWinforms Then
            Try
                ' Creating an event source needs administrative rights; any exception from these
                ' calls falls to the outer Catch and becomes SomeError with the exception message.
                If Not EventLog.SourceExists("XPressEntry") Then
                    EventLog.CreateEventSource("XPressEntry", "XPressEntry Log")
                End If
                ' This check comes after the event-log step, so that step still runs on every call
                ' even when the flag short-circuits.
                If g_bServiceSuccess = True Then
                    Return APIServicesState.RunningInService
                End If


                If ServiceIsInstalled(m_sServiceName) = False Then
                    sErr = "Service is Not Installed.  Reinstall XPressEntry"
                    Return APIServicesState.SomeError
                End If
                ' A failed start request is ignored here; the wait loop below decides the outcome
                ' from the status the service manager then reports.
                If ServiceIsRunning() = False Then
                    Try
                        StartService(m_sServiceName)

                    Catch ex As Exception

                    End Try

                End If

                ' Polls every 50 ms until the service settles in Running, Stopped or StopPending,
                ' giving up after one minute (about 1200 polls). Example: a service stuck in
                ' StartPending for 61 seconds leaves the loop with sErr = "Service did not finish
                ' starting." and the result SomeError.
                Dim oAt = ServiceInstaller.GetServiceStatus("XPressEntryService")
                Dim span As New TimeSpan(0, 1, 0)
                Dim start As Date = Now
                While oAt <> ServiceState.Stopped And oAt <> ServiceState.StopPending And oAt <> ServiceState.Running
                    Thread.Sleep(50)

                    oAt = ServiceInstaller.GetServiceStatus("XPressEntryService")
                    If (Now - start) > span Then
                        sErr = "Service did not finish starting."
                        Exit While
                    End If
                End While
                ' Only Running counts as success; a service that settled in Stopped or StopPending
                ' gets the generic message, unless sErr already held text from the timeout or from
                ' the caller, which is kept.
                If oAt = ServiceState.Running Then
                    oState = APIServicesState.RunningInService
                Else
                    If String.IsNullOrEmpty(sErr) Then
                        sErr = "Service is not running."
                    End If
                    oState = APIServicesState.SomeError
                End If
            Catch ex As Exception
                sErr = ex.Message
                oState = APIServicesState.SomeError
            End Try

        Else
            'should not accept any local service connects, so terminate this service.
            Call StopService(sErr)
            oState = APIServicesState.RunningRemotely
        End If
        StartupOrConnectToXPEServices = oState

    End Function

    ''' <summary>
    ''' Success is reported as RunningInService, failure as SomeError with the inner message
    ''' prefixed; StartupOrConnectToXPEServices ignores the return value and keeps only sErr.
    ''' </summary>
    Public Function StopService(ByRef sErr As String) As APIServicesState
        If ServiceStop(sErr) Then
            Return APIServicesState.RunningInService
        Else
            sErr = "Error Stopping running XPressEntryService: " & sErr
            Return APIServicesState.SomeError
        End If
    End Function


    ''' <summary>
    ''' Returns True also when the service was not running, since the stop is only requested while
    ''' it reports Running; only an exception from the status query or the stop gives False with
    ''' sErr set.
    ''' </summary>
    Private Function ServiceStop(ByRef sErr As String) As Boolean
        Try
            If ServiceIsRunning() Then
                ServiceInstaller.StopService(m_sServiceName)
            End If
            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Creates the global API client on first use and only updates its connection details
    ''' afterwards, always replaces the reporting object, then checks the connection and loads the
    ''' logged-in role. Returns True only when the service is connected and the role is neither
    ''' revoked nor password-expired, or the expired password was reset in the dialog. Only then
    ''' does the client's running check start. An empty machine name means the local machine.
    ''' </summary>
    Public Function CreateOrUpdateXPEAPIServiceClient(sMachineName As String, sLogin As String, sPassword As String, bValidateCert As Boolean, sCertIdentity As String, ByRef sErr As String, bUseTimer As Boolean) As Boolean

        Dim bRet As Boolean = False
        If String.IsNullOrEmpty(sMachineName) = True Then
            sMachineName = "localhost"
        End If

        ' Handlers are attached only here, when the client object is new; AddHandler does not
        ' check for duplicates, so attaching on every update would make each handler run once per
        ' call made so far.
        If g_cXPEAPIServiceClient Is Nothing Then
            g_cXPEAPIServiceClient = New cXPressEntryAPIServiceInterface(sMachineName, sLogin, sPassword, "XPressEntry Server Application", bValidateCert, sCertIdentity, bUseTimer)
            AddAPIHandlers(g_cXPEAPIServiceClient)
        Else
            g_cXPEAPIServiceClient.SetServiceConnectionDetails(sMachineName, sLogin, sPassword, bValidateCert, sCertIdentity)
        End If

        ' The previous reporting object is shut down before a new one is built on port 29999 with
        ' the same host and credentials as the client; this happens on every call, whether the
        ' details changed or not.
        If g_xpr IsNot Nothing Then
            g_xpr.ShutdownXPressReports()
        End If
        'We should do this as DataManagers get updated?
        g_xpr = New XPressReports.XPressReports(sMachineName, 29999, sLogin, sPassword, "XPressEntry Application", bValidateCert, sCertIdentity, AddressOf AddToAppSpecificDatabaseLog, False)

        ' The returned table is not used here.
        ReadGlobalSettingsToHT()

        ' Any status other than SERVICE_CONNECTED returns False with whatever
        ' CheckServiceConnection left in sErr.
        If g_cXPEAPIServiceClient.CheckServiceConnection(True, sErr) = modXPEDataTypes.CONNECTION_STATUS.SERVICE_CONNECTED Then

            bRet = True
            Try
                Dim oLoggedInRole As Ralvaria.Models.LoggedInUserRoleData = g_cXPEAPIServiceClient.GetLoggedInRole()
                LoggedInUser.SetLoggedIn(oLoggedInRole)

                ' Revoked is tested first, so a revoked login with an expired password is refused
                ' without the reset dialog.
                If LoggedInUser.IsRevoked() Then
                    sErr = "Access denied, login revoked."
                    bRet = False
                ElseIf LoggedInUser.IsPasswordExpired Then
                    sErr = "You need to reset your password."
                    bRet = False
                    ' The reset dialog is offered when both login and password were given, or when
                    ' both are empty but the service still reports a login ID above zero; with
                    ' only one of the two filled in, the dialog is skipped and the login is
                    ' cleared.
                    If (String.IsNullOrEmpty(sLogin) = False AndAlso String.IsNullOrEmpty(sPassword) = False) OrElse (String.IsNullOrEmpty(sLogin) AndAlso String.IsNullOrEmpty(sPassword) AndAlso oLoggedInRole.LoginID() > 0) Then
                        Dim oFrmResetPass As New frmResetPassword(g_cXPEAPIServiceClient, oLoggedInRole.LoginID())
                        oFrmResetPass.StartPosition = FormStartPosition.CenterParent
                        bRet = (oFrmResetPass.ShowDialog() = DialogResult.OK)
                        oFrmResetPass.Dispose()
                        If bRet Then
                            ' After a successful reset the role is fetched again and its expired
                            ' flag forced to False before it is stored.
                            oLoggedInRole = g_cXPEAPIServiceClient.GetLoggedInRole()
                            oLoggedInRole.expired = False
                            LoggedInUser.SetLoggedIn(oLoggedInRole)
                        Else
                            sErr = "You need to reset your password."
                            LoggedInUser.ClearLogin()
                            oLoggedInRole = Nothing
                        End If
                    End If
                    If bRet = False Then
                        LoggedInUser.ClearLogin()
                        oLoggedInRole = Nothing
                    End If
                End If
            Catch ex As Exception
                ' A failure while reading the role or showing the dialog clears the login and
                ' returns False with the role error text.
                sErr = "Error getting Role Data " & ex.Message
                LoggedInUser.ClearLogin()
                bRet = False
            End Try
            ' The running check starts only after a successful login, so a refused user leaves the
            ' client created but not checking.
            If bRet Then
                Call g_cXPEAPIServiceClient.StartRunningCheck()
            End If

        Else
            bRet = False
        End If
        Return bRet

    End Function

    ''' <summary>
    ''' Wires each client event to its handler in this module; OnSettingsSaved gets two handlers,
    ''' modXPEFormHelpers.SettingsSavedHandler and SettingsSaved, and both run when settings are
    ''' saved.
    ''' </summary>
    Private Sub AddAPIHandlers(iObj As cXPressEntryAPIServiceInterface)
        If iObj IsNot Nothing Then

            AddHandler iObj.OnDataManagerLoggedEvent, AddressOf modDataManagerSettingsGlobalObject.DataManagerLoggedEventFromService
            AddHandler iObj.OnZoneOccupanciesChanged, AddressOf modXPEFormHelpers.ZoneOccupanciesChangedHandler
            AddHandler iObj.OnUserZoneChanged, AddressOf modXPEFormHelpers.UserZoneChangedHandler
            AddHandler iObj.DataObjectsChanged, AddressOf DataObjectsChangedHandler
            AddHandler iObj.DataObjectsDeleted, AddressOf DataObjectsDeletedHandler
            AddHandler iObj.ActivityCreated, AddressOf modXPEFormHelpers.ActivityCreatedHandler
            AddHandler iObj.AlarmCreated, AddressOf modXPEFormHelpers.AlarmCreatedHandler
            AddHandler iObj.OnServiceStatusChanged, AddressOf ServiceStatusChangedHandler
            AddHandler iObj.OnServerLogActivity, AddressOf ServerLogActivity
            AddHandler iObj.OnSyncStatusChange, AddressOf modXPEFormHelpers.SyncStatusChanged
            AddHandler iObj.OnSettingsSaved, AddressOf modXPEFormHelpers.SettingsSavedHandler
            AddHandler iObj.OnReaderStreamConnected, AddressOf ReaderStreamConnected
            AddHandler iObj.OnReaderStreamDisconnected, AddressOf ReaderStreamDisconnected
            AddHandler iObj.OnReaderStatusChanged, AddressOf ReaderStatusChanged
            AddHandler iObj.OnReaderDoorChanged, AddressOf ReaderDoorChanged
            AddHandler iObj.OnReaderSetupOccurred, AddressOf ReaderSetupOccurred
            AddHandler iObj.OnHandheldSetupNumberDevicesChanged, AddressOf HandheldSetupNumberDevicesChanged
            AddHandler iObj.OnDataUpdatedFromDataManagerOrImport, AddressOf DataUpdatedFromDataManagerOrImport
            AddHandler iObj.OnEventModified, AddressOf EventModified
            AddHandler iObj.OnUDFsUpdated, AddressOf UDFsUpdated
            AddHandler iObj.OnSettingsSaved, AddressOf SettingsSaved
            AddHandler iObj.OnLetsEncryptLoggedEvent, AddressOf LetsEncryptLoggedEventHandler
            AddHandler iObj.OnUserHistoryClicked, AddressOf UserHistoryClicked
            AddHandler iObj.OnShowErrorMessage, AddressOf ShowErrorMessage
            AddHandler iObj.AlarmUpdated, AddressOf modXPEFormHelpers.AlarmUpdatedHandler
            AddHandler iObj.ReaderLocationUpdated, AddressOf modXPEFormHelpers.ReaderLocationUpdatedHandler
        End If
    End Sub

    ''' <summary>
    ''' Removing a delegate that is not attached does nothing and does not throw, so this can be
    ''' called on a client whose handlers were never added.
    ''' </summary>
    Private Sub RemoveAPIHandlers(iObj As cXPressEntryAPIServiceInterface)
        If iObj IsNot Nothing Then
            RemoveHandler iObj.OnDataManagerLoggedEvent, AddressOf modDataManagerSettingsGlobalObject.DataManagerLoggedEventFromService
            RemoveHandler iObj.OnZoneOccupanciesChanged, AddressOf modXPEFormHelpers.ZoneOccupanciesChangedHandler
            RemoveHandler iObj.OnUserZoneChanged, AddressOf modXPEFormHelpers.UserZoneChangedHandler
            RemoveHandler iObj.DataObjectsChanged, AddressOf DataObjectsChangedHandler
            RemoveHandler iObj.DataObjectsDeleted, AddressOf DataObjectsDeletedHandler
            RemoveHandler iObj.ActivityCreated, AddressOf modXPEFormHelpers.ActivityCreatedHandler
            RemoveHandler iObj.AlarmCreated, AddressOf modXPEFormHelpers.AlarmCreatedHandler
            RemoveHandler iObj.OnServiceStatusChanged, AddressOf ServiceStatusChangedHandler
            RemoveHandler iObj.OnServerLogActivity, AddressOf ServerLogActivity
            RemoveHandler iObj.OnSyncStatusChange, AddressOf modXPEFormHelpers.SyncStatusChanged
            RemoveHandler iObj.OnReaderStreamConnected, AddressOf ReaderStreamConnected
            RemoveHandler iObj.OnReaderStreamDisconnected, AddressOf ReaderStreamDisconnected
            RemoveHandler iObj.OnReaderStatusChanged, AddressOf ReaderStatusChanged
            RemoveHandler iObj.OnReaderDoorChanged, AddressOf ReaderDoorChanged
            RemoveHandler iObj.OnReaderSetupOccurred, AddressOf ReaderSetupOccurred
            RemoveHandler iObj.OnDataUpdatedFromDataManagerOrImport, AddressOf DataUpdatedFromDataManagerOrImport
            RemoveHandler iObj.OnHandheldSetupNumberDevicesChanged, AddressOf HandheldSetupNumberDevicesChanged
            RemoveHandler iObj.OnEventModified, AddressOf EventModified
            RemoveHandler iObj.OnUDFsUpdated, AddressOf UDFsUpdated
            RemoveHandler iObj.OnSettingsSaved, AddressOf SettingsSaved
            RemoveHandler iObj.OnLetsEncryptLoggedEvent, AddressOf LetsEncryptLoggedEventHandler
            RemoveHandler iObj.OnUserHistoryClicked, AddressOf UserHistoryClicked
            RemoveHandler iObj.OnShowErrorMessage, AddressOf ShowErrorMessage
            RemoveHandler iObj.AlarmUpdated, AddressOf modXPEFormHelpers.AlarmUpdatedHandler
            RemoveHandler iObj.ReaderLocationUpdated, AddressOf modXPEFormHelpers.ReaderLocationUpdatedHandler
        End If
    End Sub

    ''' <summary>
    ''' Matches the signature of HandleEventModified so the call can be queued with BeginInvoke.
    ''' </summary>
    Public Delegate Sub HandleEventModifiedDelegate(iEventID As Integer)

    Private Sub EventModified(iEventID As Integer)
        If g_frmEvents IsNot Nothing Then
            ' When the event arrives off the UI thread, the call is queued onto the main form's
            ' thread with BeginInvoke, which returns at once without waiting for the events form
            ' to finish.
            If g_frmMainReference.InvokeRequired Then
                g_frmMainReference.BeginInvoke(New HandleEventModifiedDelegate(AddressOf g_frmEvents.HandleEventModified), iEventID)
            Else
                g_frmEvents.HandleEventModified(iEventID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The handlers from here down pass each event straight to the open forms on the thread that
    ''' raised it; unlike EventModified, they do no thread marshalling themselves.
    ''' </summary>
    Public Sub LetsEncryptLoggedEventHandler(sMsg As String, lvl As LOG_TYPE)
        If g_frmSettingsReference IsNot Nothing Then
            g_frmSettingsReference.LetsEncryptLoggedEventHandler(sMsg, lvl)
        End If
    End Sub
    Public Sub UserHistoryClicked(sfilter As String)
        If g_frmMainReference IsNot Nothing Then
            g_frmMainReference.UserHistoryClicked(sfilter)
        End If
    End Sub
    Public Sub ShowErrorMessage(smsg As String)
        If g_frmMainReference IsNot Nothing Then
            g_frmMainReference.ShowErrorMessage(smsg)
        End If
    End Sub
    Public Sub DataUpdatedFromDataManagerOrImport(ht As Hashtable)
        'does nothing on this api application. warning of data manager closing.
    End Sub
    ''' <summary>
    ''' A stream connection is reported to both the main form and the reader status form, whichever
    ''' of them exist.
    ''' </summary>
    Public Sub ReaderStreamConnected(r As Ralvaria.Models.ReaderData)
        If g_frmMainReference IsNot Nothing Then
            g_frmMainReference.ReaderStreamConnected(r)
        End If
        If g_frmReaderStatus IsNot Nothing Then
            g_frmReaderStatus.ReaderStreamConnected(r)
        End If
    End Sub
    Public Sub ReaderStreamDisconnected(r As Ralvaria.Models.ReaderData)
        If g_frmMainReference IsNot Nothing Then
            g_frmMainReference.ReaderStreamDisconnected(r)
        End If
        If g_frmReaderStatus IsNot Nothing Then
            g_frmReaderStatus.ReaderStreamDisconnected(r)
        End If
    End Sub


    Public Sub ReaderDoorChanged(r As Ralvaria.Models.ReaderData)

        If g_frmReaderStatus IsNot Nothing Then
            g_frmReaderStatus.ReaderChanged(r)
        End If
    End Sub
    ''' <summary>
    ''' Setup results go to the reader status form and the handheld setup wizard, whichever are
    ''' open.
    ''' </summary>
    Public Sub ReaderSetupOccurred(r As Ralvaria.Models.ReaderData)

        If g_frmReaderStatus IsNot Nothing Then
            g_frmReaderStatus.ReaderSetupReceived(r)
        End If
        If g_frmHandheldSetupWizard IsNot Nothing Then
            g_frmHandheldSetupWizard.ReaderSetupReceived(r)
        End If
    End Sub
    Public Sub HandheldSetupNumberDevicesChanged(iCount As Integer)

        ' The count is stored with WaitToUpdateDB set to True around the assignment; the flag is
        ' then set to False unconditionally, not restored to an earlier value, before the open
        ' wizard is told the new count.
        g_Settings.WaitToUpdateDB = True
        g_Settings.HandheldSetupNumberDevices = iCount
        g_Settings.WaitToUpdateDB = False

        If g_frmHandheldSetupWizard IsNot Nothing Then
            g_frmHandheldSetupWizard.HandheldSetupNumberDevicesChanged(iCount)
        End If
    End Sub
    Public Sub ReaderStatusChanged(lst As List(Of Ralvaria.Models.ReaderStatusData))
        If g_frmReaderStatus IsNot Nothing Then
            g_frmReaderStatus.ReaderStatusChanged(lst)
        End If

    End Sub


    ''' <summary>
    ''' Readers and doors update the reader status form item by item; the tree view reload then runs
    ''' once per door or zone in the list, so a list with two doors and one zone reloads it three
    ''' times; the whole list finally goes to the add/edit form.
    ''' </summary>
    Private Sub DataObjectsChangedHandler(lst As List(Of Ralvaria.Models.BaseData))
        If g_frmReaderStatus IsNot Nothing Then
            For Each m In lst
                If TypeOf m Is Ralvaria.Models.ReaderData Then
                    g_frmReaderStatus.ReaderChanged(CType(m, Ralvaria.Models.ReaderData))
                ElseIf TypeOf m Is Ralvaria.Models.DoorData Then
                    g_frmReaderStatus.DoorChanged(CType(m, Ralvaria.Models.DoorData))
                End If
            Next
        End If
        For Each m In lst
            If TypeOf m Is Ralvaria.Models.DoorData OrElse TypeOf m Is Ralvaria.Models.ZoneData Then
                g_frmMainReference.ReloadActivityTreeView()
            End If
        Next
        If g_frmAddEditInfo IsNot Nothing Then
            g_frmAddEditInfo.HandleDataChanged(lst)
        End If
    End Sub

    ''' <summary>
    ''' Deletions reload the tree view once per deleted door or zone, as DataObjectsChangedHandler
    ''' does, and pass the list to the add/edit form; the reader status form is not told.
    ''' </summary>
    Private Sub DataObjectsDeletedHandler(lst As List(Of Ralvaria.Models.BaseData))
        For Each m In lst
            If TypeOf m Is Ralvaria.Models.DoorData OrElse TypeOf m Is Ralvaria.Models.ZoneData Then
                g_frmMainReference.ReloadActivityTreeView()
            End If
        Next
        If g_frmAddEditInfo IsNot Nothing Then
            g_frmAddEditInfo.HandleDataDeleted(lst)
        End If
    End Sub
    Private Sub SettingsSaved(settings As cSettingsVariables)
        If g_frmAddEditInfo IsNot Nothing Then
            g_frmAddEditInfo.HandleSettingsChanged(settings)
        End If
    End Sub
    Private Sub UDFsUpdated(lUDFs As List(Of Ralvaria.Models.UDFData))
        If g_frmAddEditInfo IsNot Nothing Then
            g_frmAddEditInfo.HandleUDFsChanged(lUDFs)
        End If
    End Sub
    Private Sub ServerLogActivity(lstLM As List(Of LogEntry))
        If g_frmMainReference IsNot Nothing Then
            g_frmMainReference.ServerLogActivity(lstLM)
        End If

    End Sub

    ''' <summary>
    ''' When connected, the state shown is the configured synchronizer method itself, not a live
    ''' check. Example: connected with the setting RunningRemotely (2) shows RunningRemotely; any
    ''' disconnect shows SomeError with the service's message. The status code argument is not used.
    ''' </summary>
    Private Sub ServiceStatusChangedHandler(bConnected As Boolean, iConnectedStatus As modXPEDataTypes.CONNECTION_STATUS, sMsg As String)

        Dim oLocalState As APIServicesState = APIServicesState.SomeError
        If bConnected Then
            Dim o = My.Settings.SynchronizerMethod

            oLocalState = CType(o, APIServicesState)
        End If
        DisplayGlobalServiceState(oLocalState, sMsg)
    End Sub

    ''' <summary>
    ''' Each open form gets the same state and message; the reader status form learns only whether
    ''' the state differs from SomeError.
    ''' </summary>
    Public Sub DisplayGlobalServiceState(oState As Integer, sMsg As String)
        If g_frmSettingsReference IsNot Nothing Then
            g_frmSettingsReference.DisplayServiceState(oState, sMsg)
        End If
        If g_frmSvrGeneralSettings IsNot Nothing Then
            g_frmSvrGeneralSettings.DisplayServiceState(oState, sMsg)
        End If
        If g_frmMainReference IsNot Nothing Then
            g_frmMainReference.DisplayServiceState(oState, sMsg)
        End If
        If g_frmReaderStatus IsNot Nothing Then
            g_frmReaderStatus.UpdateServiceStatus(oState <> APIServicesState.SomeError, sMsg)
        End If


    End Sub

    ''' <summary>
    ''' Builds the state from the configured method without starting anything. Both local methods
    ''' report RunningInService when the flag or the service manager says the service runs. The
    ''' remote method only checks that a client object exists, not that it is connected. A setting
    ''' outside the enum leaves SomeError with an empty message.
    ''' </summary>
    Public Sub DetermineCurrentServiceState()
        Dim oState As APIServicesState = APIServicesState.SomeError
        Dim sError As String = ""

        Select Case My.Settings.SynchronizerMethod
            Case APIServicesState.RunningInWinforms
                If g_bServiceSuccess OrElse ServiceIsRunning() Then
                    oState = APIServicesState.RunningInService
                Else
                    oState = APIServicesState.SomeError
                    sError = "Local Service is Not Running"
                End If
            Case APIServicesState.RunningInService
                If g_bServiceSuccess OrElse ServiceIsRunning() Then
                    oState = APIServicesState.RunningInService
                Else
                    oState = APIServicesState.SomeError
                    sError = "Local Service is Not Running"
                End If
            Case APIServicesState.RunningRemotely
                If g_cXPEAPIServiceClient IsNot Nothing Then
                    oState = APIServicesState.RunningRemotely
                Else
                    oState = APIServicesState.SomeError
                    sError = "Remote Service is Not Subscribed"
                End If
        End Select


        DisplayGlobalServiceState(oState, sError)
    End Sub


    ''' <summary>
    ''' Compares the status's enum member name with "Running", so every other status, pending ones
    ''' included, counts as not running.
    ''' </summary>
    Private Function ServiceIsRunning() As Boolean
        Return ServiceInstaller.GetServiceStatus(m_sServiceName).ToString = "Running"
    End Function

End Module
