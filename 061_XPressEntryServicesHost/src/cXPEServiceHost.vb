' Hosts the XPressEntry API as a WCF net.tcp service and answers its command calls.
' StartServiceHost builds a ServiceHost for this same class, then sets Windows-group
' authorization, throttling limits, custom username validation, the binding's security and message
' limits, and the service certificate, before opening one endpoint. StopServiceHost closes that
' host. Shared fields hold process-wide state such as the host, RFID manager, authenticator and
' connected clients, which every per-session instance and every concurrent call sees. The command
' methods log the call and pass it on to the RFID manager, the external data manager or the
' database helpers, often returning early or a default value when that object was never created.
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Threading
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Encryption.modX509Cert
Imports Ralvaria.Models
Imports Ralvaria.RFID
Imports Ralvaria.ScheduleTimer
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.cDb
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities.modGeneral
Imports XPressEntry
Imports XPressReportsBackend

<System.ComponentModel.DesignerCategory("code")>
<System.ServiceModel.ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerSession, IncludeExceptionDetailInFaults:=True, UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Partial Public Class cXPEServiceHost
    Implements XPressEntry.IXPressEntryAPI
    Implements IXPressEntryAPICallbacks, IXPressEntryCommonAPI


    ''' <summary>
    ''' Shared fields like this one live once per process, so every session instance that WCF
    ''' creates for a client reads and writes the same value.
    ''' </summary>
    Protected Shared cHTTPServer As HTTPServer = Nothing
    ''' <summary>
    ''' RFID manager used by every RFID_ method; while it is Nothing those methods return at once,
    ''' and RFID_GetReaderState returns -1.
    ''' </summary>
    Private Shared g_cXPERFID As cXPERFID = Nothing
    Private Shared g_cTwilioListener As cTwilioListener = Nothing
    ''' <summary>
    ''' Created on the first StartServiceHost and reused afterwards, so a restart only refreshes its
    ''' database connection info.
    ''' </summary>
    Private Shared m_ServiceAuth As cXPEUserAuthentication = Nothing
    Private oXPReportsService As XPressReports.cXPressReportsServiceHost
    ''' <summary>
    ''' The single ServiceHost this class opens; StartServiceHost replaces it and StopServiceHost
    ''' clears it.
    ''' </summary>
    Private Shared XPressEntryServiceHost As System.ServiceModel.ServiceHost = Nothing
    ''' <summary>
    ''' Lock object paired with the shared g_UDF list, because concurrent calls can reach that list
    ''' at the same time.
    ''' </summary>
    Private Shared g_UDFLockObject As New Object
    Private Shared g_UDF As List(Of UDFData) = Nothing
    Private Shared ActivityQueueProcessor As cActivityQueueProcessing = Nothing
    Private Shared AutoExitProcessor As cAutoExitProcessing = Nothing
    Private Shared oXPESSLServer As cXPEWebService = Nothing
    Private Shared oXPEWebSocketServer As cXPEWebSocketServer = Nothing
    Private Shared oReaderStatusManager As ReaderStatusManager = Nothing
    Private Shared startup_import_wld_handler As WriteLogDelegate = Nothing

    Protected Shared m_Logger As WriteLogDelegate = Nothing
    Private Shared m_HTGenericFieldInfo As New Hashtable

    ''' <summary>
    ''' A concurrent dictionary is needed here because the service runs with
    ''' ConcurrencyMode.Multiple and no synchronization context, so calls from different clients can
    ''' touch this map on several threads at once.
    ''' </summary>
    Private Shared connectedClients As ConcurrentDictionary(Of String, KeyValuePair(Of String, IXPressEntryAPICallbacks)) = New ConcurrentDictionary(Of String, KeyValuePair(Of String, IXPressEntryAPICallbacks))

    Private disposedValue As Boolean

    ''' <summary>
    ''' Unlike the Shared fields, these timers and the fields below belong to one instance, and with
    ''' PerSession instancing WCF creates one instance for each client session.
    ''' </summary>
    Private m_tmrLogLimits As System.Threading.Timer
    Private m_tmrUserAccessReset As System.Threading.Timer

    ''' <summary>
    ''' Instance events implementing the API contract; each session instance carries its own set of
    ''' subscribers.
    ''' </summary>
    Public Event OnSyncStatusChange As IXPressEntryAPI.OnSyncStatusChangeEventHandler Implements IXPressEntryAPI.OnSyncStatusChange
    Public Event OnAlertEvents As IXPressEntryAPI.OnAlertEventsEventHandler Implements IXPressEntryAPI.OnAlertEvents
    Public Event OnDataManagerLoggedEvent As IXPressEntryAPI.OnDataManagerLoggedEventEventHandler Implements IXPressEntryAPI.OnDataManagerLoggedEvent
    Public Event OnZoneOccupanciesChanged As IXPressEntryAPI.OnZoneOccupanciesChangedEventHandler Implements IXPressEntryAPI.OnZoneOccupanciesChanged
    Public Event OnUserZoneChanged As IXPressEntryAPI.OnUserZoneChangedEventHandler Implements IXPressEntryAPI.OnUserZoneChanged
    Public Event OnDataUpdatedFromDataManagerOrImport As IXPressEntryAPI.OnDataUpdatedFromDataManagerOrImportEventHandler Implements IXPressEntryAPI.OnDataUpdatedFromDataManagerOrImport
    Public Event OnMessageToClients As IXPressEntryAPI.OnMessageToClientsEventHandler Implements IXPressEntryAPI.OnMessageToClients
    Public Event OnReaderStatusChanged As IXPressEntryAPI.OnReaderStatusChangedEventHandler Implements IXPressEntryAPI.OnReaderStatusChanged
    Public Event OnReaderSetupOccurred As IXPressEntryAPI.OnReaderSetupOccurredEventHandler Implements IXPressEntryAPI.OnReaderSetupOccurred
    Public Event OnHandheldSetupNumberDevicesChanged As IXPressEntryAPI.OnHandheldSetupNumberDevicesChangedEventHandler Implements IXPressEntryAPI.OnHandheldSetupNumberDevicesChanged
    Public Event OnReaderDoorChanged As IXPressEntryAPI.OnReaderDoorChangedEventHandler Implements IXPressEntryAPI.OnReaderDoorChanged
    Public Event OnReaderChanged As IXPressEntryAPI.OnReaderChangedEventHandler Implements IXPressEntryAPI.OnReaderChanged
    Public Event OnReaderStreamConnected As IXPressEntryAPI.OnReaderStreamConnectedEventHandler Implements IXPressEntryAPI.OnReaderStreamConnected
    Public Event OnReaderStreamDisconnected As IXPressEntryAPI.OnReaderStreamDisconnectedEventHandler Implements IXPressEntryAPI.OnReaderStreamDisconnected
    Public Event OnServerLogActivity As IXPressEntryAPI.OnServerLogActivityEventHandler Implements IXPressEntryAPI.OnServerLogActivity
    Public Event OnServiceStatusChanged As IXPressEntryAPI.OnServiceStatusChangedEventHandler Implements IXPressEntryAPI.OnServiceStatusChanged
    Public Event OnUpdateUIActuateRelay As IXPressEntryAPI.OnUpdateUIActuateRelayEventHandler Implements IXPressEntryAPI.OnUpdateUIActuateRelay
    Public Event OnUpdateUiFromFreedomBoardUpdated As IXPressEntryAPI.OnUpdateUiFromFreedomBoardUpdatedEventHandler Implements IXPressEntryAPI.OnUpdateUiFromFreedomBoardUpdated
    Public Event OnUpdateUIFromRFIDReaderChanges As IXPressEntryAPI.OnUpdateUIFromRFIDReaderChangesEventHandler Implements IXPressEntryAPI.OnUpdateUIFromRFIDReaderChanges
    Public Event OnEventModified As IXPressEntryAPI.OnEventModifiedEventHandler Implements IXPressEntryAPI.OnEventModified
    Public Event OnRFIDMessage As IXPressEntryAPI.OnRFIDMessageEventHandler Implements IXPressEntryAPI.OnRFIDMessage

    Public Event ActivityCreated As IXPressEntryAPICallbacks.ActivityCreatedEventHandler Implements IXPressEntryAPICallbacks.ActivityCreated 'Will contain new activities at the root level and ChildActivities at a second level for any children.
    Public Event DataObjectsChanged As IXPressEntryAPICallbacks.DataObjectsChangedEventHandler Implements IXPressEntryAPICallbacks.DataObjectsChanged 'Send changes to any XPressEntry Data Object (Non-Activity)
    Public Event DataObjectsDeleted As IXPressEntryAPICallbacks.DataObjectsDeletedEventHandler Implements IXPressEntryAPICallbacks.DataObjectsDeleted

    Public Event OnSettingsSaved As IXPressEntryAPI.OnSettingsSavedEventHandler Implements IXPressEntryAPI.OnSettingsSaved
    Public Event OnUDFsUpdated As IXPressEntryAPI.OnUDFsUpdatedEventHandler Implements IXPressEntryAPI.OnUDFsUpdated
    Public Event OnUserHistoryClicked As IXPressEntryAPI.OnUserHistoryClickedEventHandler Implements IXPressEntryAPI.OnUserHistoryClicked

    Public Event OnShowErrorMessage As IXPressEntryAPI.OnShowErrorMessageEventHandler Implements IXPressEntryAPI.OnShowErrorMessage
    Public Event OnNewQuestionnaireActivity As IXPressEntryAPI.NewQuestionnaireActivityEventHandler Implements IXPressEntryAPI.NewQuestionnaireActivity
    Public Event OnLetsEncryptLoggedEvent As IXPressEntryAPI.OnLetsEncryptLoggedEventEventHandler Implements IXPressEntryAPI.OnLetsEncryptLoggedEvent

    Public Event ReaderLocationUpdated As IXPressEntryAPICallbacks.ReaderLocationUpdatedEventHandler Implements IXPressEntryAPICallbacks.ReaderLocationUpdated
    Public Event AlarmCreated As IXPressEntryAPICallbacks.AlarmCreatedEventHandler Implements IXPressEntryAPICallbacks.AlarmCreated
    Public Event AlarmsUpdated As IXPressEntryAPICallbacks.AlarmUpdatedEventHandler Implements IXPressEntryAPICallbacks.AlarmUpdated

    Private o_iActivityTimerSendingLock As New Object

    Private o_iImportActivityTimerSendingLock As New Object

    Private m_LetsEncryptScheduledTimer As Schedule.ScheduleTimer

    Public Sub StopServiceHost()

        ' Only an Opened host is closed and cleared; a host in any other state, such as Faulted or
        ' Created, stays referenced.
        If XPressEntryServiceHost IsNot Nothing AndAlso XPressEntryServiceHost.State = CommunicationState.Opened Then

            XPressEntryServiceHost.Close()
            XPressEntryServiceHost = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Get the authentication object for the host. Used to check PIN codes and badges for users when using Questionnaires.
    ''' </summary>
    ''' <returns>UserNamePasswordValidator</returns>
    Public Function GetServiceAuthObject() As IdentityModel.Selectors.UserNamePasswordValidator
        ' Returns Nothing until CreateServiceAuth has run, which happens at the start of
        ' StartServiceHost.
        Return m_ServiceAuth
    End Function

    ''' <summary>
    ''' Get the certificate used by the service host.
    ''' </summary>
    ''' <returns>X509Certificate2</returns>
    Public Function GetCert() As X509Certificate2
        ' Requires StartServiceHost to have created the host first; the value is the certificate
        ' it assigned, or none if no certificate was found at startup.
        Return XPressEntryServiceHost.Credentials.ServiceCertificate.Certificate
    End Function


    ''' <summary>
    ''' Construct the object that is used to authenticate users when starting the host.
    ''' </summary>
    Private Sub CreateServiceAuth()
        ' The 30-second TimeSpan and the WriteLog delegate go to the authenticator's constructor
        ' only the first time; later calls just point it at the current connection string and
        ' connection type.
        If m_ServiceAuth Is Nothing Then
            m_ServiceAuth = New cXPEUserAuthentication(New TimeSpan(0, 0, 30), AddressOf WriteLog, modDatabase.g_sConn, modDatabase.g_iConnType)
        Else
            m_ServiceAuth.UpdateDBInfo(modDatabase.g_sConn, modDatabase.g_iConnType)
        End If
    End Sub

    ''' <summary>
    ''' Adds the behavior the XPressEntryHost needs to verify a username password 
    ''' </summary>
    Private Sub AddUserNamePasswordXPEAuth()
        ' Inside StartServiceHost, CreateServiceAuth runs first, so on that path the authenticator
        ' exists and the custom-validator branch is taken.
        If m_ServiceAuth IsNot Nothing Then
            ' An existing ServiceCredentials behavior is reused when present so its other settings
            ' are kept, and a new one is built otherwise.
            Dim authBehavior As ServiceCredentials = XPressEntryServiceHost.Description.Behaviors.Find(Of ServiceCredentials)()
            If authBehavior Is Nothing Then
                authBehavior = New ServiceCredentials()
            End If

            ' Change the behavior to use a custom username/password validator
            authBehavior.UserNameAuthentication.UserNamePasswordValidationMode = System.ServiceModel.Security.UserNamePasswordValidationMode.Custom

            ' Assign your authenticator so we can check PIN codes outside of usernames/passwords
            authBehavior.UserNameAuthentication.CustomUserNamePasswordValidator = m_ServiceAuth
            XPressEntryServiceHost.Description.Behaviors.Add(authBehavior)
        Else
            ' Remove any existing service credential from the description.
            If XPressEntryServiceHost.Description.Behaviors.Find(Of ServiceCredentials)() IsNot Nothing Then
                XPressEntryServiceHost.Description.Behaviors.Remove(Of ServiceCredentials)()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Called by the service to start the service host
    ''' </summary>
    Public Function StartServiceHost(iSSLPort As Integer, Optional sCertThumbprint As String = "") As System.ServiceModel.ServiceHost
        ' The authenticator must exist before AddUserNamePasswordXPEAuth below, which chooses its
        ' branch on m_ServiceAuth.
        CreateServiceAuth()

        Dim oServiceHostRet As System.ServiceModel.ServiceHost = Nothing

        ' An already open host is closed before a new one takes the same field and port, so
        ' calling StartServiceHost again acts as a restart.
        If XPressEntryServiceHost IsNot Nothing AndAlso XPressEntryServiceHost.State = CommunicationState.Opened Then
            XPressEntryServiceHost.Close()
        End If


        ' The host is built on this class's own type, so WCF creates further cXPEServiceHost
        ' instances, one per client session, that share the Shared fields above.
        XPressEntryServiceHost = New System.ServiceModel.ServiceHost(GetType(cXPEServiceHost))

        Dim FoundAuthBehavior As System.ServiceModel.Description.ServiceAuthorizationBehavior = Nothing
        Dim bNeedToAddAuth As Boolean = False
        ' Authorization behavior is found or created, set to map callers to Windows groups, and
        ' added only when it was newly made, because the behaviors collection holds one entry per
        ' type.
        FoundAuthBehavior = XPressEntryServiceHost.Description.Behaviors.Find(Of System.ServiceModel.Description.ServiceAuthorizationBehavior)()
        If FoundAuthBehavior Is Nothing Then
            FoundAuthBehavior = New System.ServiceModel.Description.ServiceAuthorizationBehavior
            bNeedToAddAuth = True
        End If
        FoundAuthBehavior.PrincipalPermissionMode = PrincipalPermissionMode.UseWindowsGroups
        If bNeedToAddAuth Then
            XPressEntryServiceHost.Description.Behaviors.Add(FoundAuthBehavior)
        End If

        ' The throttling behavior follows the same find-or-create pattern, with a Contains check
        ' before adding it.
        Dim FoundThrottleBehavior As ServiceThrottlingBehavior = XPressEntryServiceHost.Description.Behaviors.Find(Of ServiceThrottlingBehavior)()
        If FoundThrottleBehavior Is Nothing Then
            FoundThrottleBehavior = New ServiceThrottlingBehavior
        End If

        ' At most 150 calls run at once, while instances and sessions share the 2000 limit because
        ' PerSession instancing makes one instance per session.
        FoundThrottleBehavior.MaxConcurrentCalls = 150
        FoundThrottleBehavior.MaxConcurrentInstances = 2000
        FoundThrottleBehavior.MaxConcurrentSessions = 2000

        If Not XPressEntryServiceHost.Description.Behaviors.Contains(FoundThrottleBehavior) Then
            XPressEntryServiceHost.Description.Behaviors.Add(FoundThrottleBehavior)
        End If

        ' Runs after the host is created, because it edits this host's description.
        AddUserNamePasswordXPEAuth()

        Dim tcpBinding As New NetTcpBinding

        tcpBinding.OpenTimeout = New TimeSpan(0, 0, 15)
        tcpBinding.CloseTimeout = New TimeSpan(0, 0, 30)
        tcpBinding.SendTimeout = New TimeSpan(0, 0, 30)
        tcpBinding.ReceiveTimeout = New TimeSpan(0, 0, 30)

        ' With TransportWithMessageCredential, the transport is secured with the service
        ' certificate and no client transport credential, while each message carries a username
        ' and password that the custom validator checks.
        tcpBinding.Security.Transport.ClientCredentialType = TcpClientCredentialType.None
        tcpBinding.Security.Message.ClientCredentialType = MessageCredentialType.UserName
        tcpBinding.Security.Mode = SecurityMode.TransportWithMessageCredential

        ' 2147483647 is Int32.MaxValue, the largest message size the binding accepts.
        tcpBinding.MaxReceivedMessageSize = 2147483647
        ' The reader quotas too: a reader profile's settings text passes the 8,192-character default.
        tcpBinding.ReaderQuotas = System.Xml.XmlDictionaryReaderQuotas.Max
        ' Mono's WCF serves net.tcp with neither message security nor reliable sessions (its
        ' ReliableSession is Nothing): the nearest binding it has.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            tcpBinding.Security.Mode = SecurityMode.None
        Else
            tcpBinding.ReliableSession.Enabled = True
            tcpBinding.ReliableSession.Ordered = True

            ' A reliable session with no traffic for 25 seconds is ended, a limit set just below
            ' the 30-second send and receive timeouts.
            tcpBinding.ReliableSession.InactivityTimeout = New TimeSpan(0, 0, 25)
        End If

        ' When sCertThumbprint is empty, the choice of certificate is left to GetCertificate.
        Dim xpeCertificate As X509Certificate2 = GetCertificate(sCertThumbprint)

        ' A missing certificate is only logged; startup goes on to add the endpoint and try to
        ' open the host.
        If xpeCertificate Is Nothing Then
            WriteLog("Certificate Not Found. Please Create XPressEntryService Certificate using the Database Tool.", LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        Else
            ' Reading HasPrivateKey acts only as a probe: the key counts as unavailable only when
            ' that read throws CryptographicException. In that case the host is never opened and
            ' Nothing is returned.
            Dim bKeyAvailable As Boolean = True
            Try
                If xpeCertificate.HasPrivateKey Then

                End If
            Catch ex As System.Security.Cryptography.CryptographicException
                bKeyAvailable = False
            End Try
            If Not bKeyAvailable Then
                WriteLog("Certificate Error. Private Key Not Available!" + vbNewLine + " Subject: " + xpeCertificate.Subject + " Thumb: " + xpeCertificate.Thumbprint, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
                Return Nothing
            End If

            ' The certificate is assigned before Open, because the transport security configured
            ' above uses it.
            XPressEntryServiceHost.Credentials.ServiceCertificate.Certificate = xpeCertificate

            WriteLog("Certificate for Service set to " + PrintCertInfo(xpeCertificate))
        End If

        XPressEntryServiceHost.AddServiceEndpoint(GetType(IXPressEntryAPI), tcpBinding, "net.tcp://localhost:" & iSSLPort & "/xpress_entry_api/")
        ' The Faulted handler is attached before Open, so a failure while opening is also logged.
        AddHandler XPressEntryServiceHost.Faulted, AddressOf XPressEntryServiceHost_Faulted

        Try
            ' Open applies every behavior and binding setting above; failures here are caught and
            ' logged instead of being thrown to the caller.
            XPressEntryServiceHost.Open()

            Dim sTmp As String = ""
            ' Lists each endpoint address with its binding name, one per line, for the startup log
            ' entry.
            For Each endpoint As ServiceEndpoint In XPressEntryServiceHost.Description.Endpoints
                sTmp &= String.Format("{0} ({1})", endpoint.Address.ToString(), endpoint.Binding.Name) & vbNewLine
            Next

            WriteLog("The XPressEntry API service is running and is listening on:" + vbNewLine + sTmp, LOG_TYPE.INFORMATION, LOG_SOURCE.SERVICE)
            ' The caller gets the host only after a successful Open, and Nothing on any failure.
            oServiceHostRet = XPressEntryServiceHost
        Catch ex As Exception
            ' GetExceptionText is used so the log holds the full exception details rather than
            ' just the message.
            WriteLog("ERROR STARTING SERVICE HOST:" + vbNewLine + GetExceptionText(ex), LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
            oServiceHostRet = Nothing
        End Try
        Return oServiceHostRet

    End Function

    ''' <summary>
    ''' On Faulted make sure to tell the writelog so it can handle it In Log messages.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub XPressEntryServiceHost_Faulted(ByVal sender As Object, ByVal e As EventArgs)

        ' Logged as a startup failure; the console line appears only when a debugger is attached.
        WriteLog("STARTING SERVICE HOST FAULTED", LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        If Debugger.IsAttached Then
            Console.WriteLine("The XPressEntryService host has faulted When starting up.")
        End If
    End Sub

#Region "External Command Calls"

    ''' <summary>
    ''' -1 means no RFID manager exists, and in that case sIP is left as the caller passed it.
    ''' </summary>
    Public Function RFID_GetReaderState(iReaderID As Integer, ByRef sIP As String) As Integer Implements IXPressEntryAPI.RFID_GetReaderState
        WriteLog("RFID_GetReaderState Called")
        ' Each RFID command below uses the same guard: log the call, then do nothing if the shared
        ' RFID manager was never created.
        If g_cXPERFID Is Nothing Then
            Return -1
        End If

        Return g_cXPERFID.GetReaderState(iReaderID, sIP)
    End Function

    Public Sub RFID_NotifyReadersDisconnect(iReaderID As Integer) Implements IXPressEntryAPI.RFID_NotifyReadersDisconnect
        WriteLog("RFID_NotifyReadersDisconnect Called")
        If g_cXPERFID Is Nothing Then
            Return
        End If

        g_cXPERFID.NotifyReadersDisconnect(iReaderID)
    End Sub

    Public Sub RFID_NotifyReadersRemoval(iReaderID As Integer) Implements IXPressEntryAPI.RFID_NotifyReadersRemoval
        WriteLog("RFID_NotifyReadersRemoval Called")
        If g_cXPERFID Is Nothing Then
            Return
        End If

        g_cXPERFID.NotifyReadersRemoval(iReaderID)
        ' After the manager drops the reader, clients are told through
        ' UpdateUIFromRFIDReaderChanges, with -1 as the first argument and the removed reader's id
        ' as the second.
        UpdateUIFromRFIDReaderChanges(-1, iReaderID)
    End Sub

    Public Sub RFID_NotifyReadersToUpdatePersonel(Optional lsBadgeNo As List(Of BadgeData) = Nothing, Optional lsBadgesToDelete As List(Of String) = Nothing) Implements IXPressEntryAPI.RFID_NotifyReadersToUpdatePersonel
        WriteLog("RFID_NotifyReadersToUpdatePersonel Called")
        If g_cXPERFID Is Nothing Then
            Return
        End If

        g_cXPERFID.NotifyReadersToUpdatePersonel(lsBadgeNo, lsBadgesToDelete)
    End Sub

    Public Sub RFID_NotifyReadersToDeleteActivities(iReaderId As Integer) Implements IXPressEntryAPI.RFID_NotifyReadersToDeleteActivities
        WriteLog("RFID_NotifyReadersToUpdatePersonel Called")
        If g_cXPERFID Is Nothing Then
            Return
        End If

        g_cXPERFID.NotifyReadersToDeleteActivities(iReaderId)
    End Sub

    ''' <summary>
    ''' Call to have the service re-check the database and update or create reader tasks/threads running to watch, send and receive RFID events.
    ''' </summary>
    ''' <param name="iReaderID"></param>
    Public Sub RFID_UpdateOrCreateReaderThreadsFromDatabase(Optional iReaderID As Integer = -1) Implements IXPressEntryAPI.RFID_UpdateOrCreateReaderThreadsFromDatabase
        WriteLog("RFID_UpdateOrCreateReaderThreadsFromDatabase Called")
        If g_cXPERFID Is Nothing Then
            Return
        End If

        ' The default -1 is passed straight through to the manager. The reader objects it returns
        ' are the ones it created or updated.
        Dim lsRFIDReaderObjects As List(Of cBaseRFIDClass) = g_cXPERFID.UpdateOrCreateReaderThreadsFromDatabase(iReaderID)
        ' Handlers are attached to the returned readers so their events reach this host; readers
        ' not in the list keep the handlers they already had.
        AddRFIDReaderEventHandlers(lsRFIDReaderObjects)

    End Sub

    Public Sub RFID_NotifyReaderActuateRelay(bOpenGate As Boolean, iReaderID As Integer, iAntennaId As Integer, iSeconds As Integer) Implements IXPressEntryAPI.RFID_NotifyReaderActuateRelay
        WriteLog("RFID_NotifyReaderActuateRelay Called. bOpenGate:" & bOpenGate & ", iReaderID:" & iReaderID)
        If g_cXPERFID Is Nothing Then
            Return
        End If

        g_cXPERFID.NotifyReaderToActuateRelay(bOpenGate, iReaderID, iAntennaId, iSeconds)
    End Sub

    Public Sub RFID_NotifyReaderToRestoreFactoryDefaults(iReaderID As Integer) Implements IXPressEntryAPI.RFID_NotifyReaderToRestoreFactoryDefaults
        WriteLog("RFID_NotifyReaderToRestoreFactoryDefaults Called. ReaderId:" & iReaderID)
        If g_cXPERFID Is Nothing Then
            Return
        End If

        g_cXPERFID.NotifyReaderToRestoreFactoryDefaults(iReaderID)
    End Sub

    Public Sub DataManagerRestartAll() Implements IXPressEntryAPI.DataManagerRestartAll
        WriteLog("DataManagerRestartAll Called")
        ' The old data manager is disposed and cleared before settings are reloaded, so no syncs
        ' run against the old configuration while the rebuild happens.
        If g_ExternalDataManager IsNot Nothing Then
            g_ExternalDataManager.Dispose()
        End If
        g_ExternalDataManager = Nothing
        WriteLog("Restarting Data Managers")
        ' Opens a new database wrapper from the current global connection string and type, and
        ' reloads the global settings from it.
        Dim pDB As New Ralvaria.Utilities.cDb(modDatabase.g_sConn, Ralvaria.Utilities.cDb.GetDbConnNameType(modDatabase.g_iConnType))
        g_Settings = New cProgramSettings(pDB)
        If g_Settings IsNot Nothing Then
            Dim sErr As String = ""
            ' Every data manager is enabled or updated from the reloaded settings; its sErr output
            ' is not used further here.
            EnableOrUpdateAllDataManagers(pDB, AddressOf modXpressEntry.AddToAppSpecificDatabaseLog, sErr)

            WriteLog("DataManagers Restarted", LOG_TYPE.WARNING, LOG_SOURCE.SERVICE)
            ' Guid.Empty is sent because this message concerns all data managers, not one of them.
            LoggedEventCallbackToClients(Guid.Empty, "DataManagers Restarted", LOG_TYPE.INFORMATION)
        End If

    End Sub

    Public Sub DataManagerSettingsUpdated(DMGuid As Guid, htSettings As Hashtable) Implements IXPressEntryAPI.DataManagerSettingsUpdated
        WriteLog("DataManagerSettingsUpdated Called")
        ' The stored list is searched for the entry whose "dm_guid" matches the incoming settings,
        ' and that entry is replaced in place.
        Dim lsdm_Settings As List(Of Hashtable) = g_Settings.DataManagerSettingsList
        Dim iFoundInListIdx As Integer = -1
        For i As Integer = 0 To lsdm_Settings.Count - 1
            ' The Hashtable values are Objects, so this = is a late-bound comparison. For example,
            ' in a list of three entries where the second holds the same dm_guid, iFoundInListIdx
            ' becomes 1.
            If lsdm_Settings(i)("dm_guid") = htSettings("dm_guid") Then
                iFoundInListIdx = i
                Exit For
            End If
        Next

        ' With no match the stored list stays as it is, but UpdateSingleDataManager below still
        ' runs with the new settings.
        If iFoundInListIdx >= 0 Then
            lsdm_Settings(iFoundInListIdx) = htSettings
            g_Settings.AllVariables.DataManagerSettingsList = lsdm_Settings
        End If

        Dim sErr As String = "" 'We wouldve verified settings are correct in the UI before letting them click save. If we end up with a sErr here then it needs to be logged so we can tell it to whoever is calling this.
        ' Success and failure are both logged and sent to clients under the caller's DMGuid, and
        ' the failure carries whatever text UpdateSingleDataManager put in sErr.
        If UpdateSingleDataManager(htSettings, sErr) Then
            WriteLog("DataManager Settings Updated", LOG_TYPE.WARNING, LOG_SOURCE.SERVICE)
            LoggedEventCallbackToClients(DMGuid, "DataManager Settings Updated", LOG_TYPE.INFORMATION)
        Else
            WriteLog("DataManager Settings Update Error" & sErr, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
            LoggedEventCallbackToClients(DMGuid, "DataManager Settings Update Error " & sErr, LOG_TYPE.ERROR)
        End If
    End Sub

    ''' <summary>
    ''' Send message from client when a table state changes.
    ''' </summary>
    ''' <param name="DMGuid"></param>
    ''' <param name="sKey"></param>
    ''' <param name="sValue"></param>
    Public Sub DataManagerTableStateChanged(DMGuid As Guid, sKey As String, sValue As String) Implements IXPressEntryAPI.DataManagerTableStateChanged
        Dim sErr As String = ""

        ' A failed save is logged as an error, but the change is still logged and sent to clients
        ' below.
        If Not modDatabaseXPE.SaveDataManagerTableStatus(sKey, sValue, DMGuid, Nothing, Nothing, sErr) Then
            WriteLog("Error in DataManagerTableStateChanged for : " & sKey & ":" & sValue & vbNewLine & sErr, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        End If
        WriteLog("DataManager Table State Changed: " & sKey & ":" & sValue, LOG_TYPE.WARNING, LOG_SOURCE.SERVICE)
        LoggedEventCallbackToClients(DMGuid, "DataManager Table State Changed: " & sKey & ":" & sValue, LOG_TYPE.WARNING)
    End Sub

    Public Sub DataManagerRunSync(DMGuid As Guid, st As modXPEModelDataTypes.SyncType) Implements IXPressEntryAPI.DataManagerRunSync
        WriteLog("DataManagerRunSync Called")
        ' The sync is only queued on the data manager; DataManagerRunSyncNow below returns the
        ' manager's own result instead.
        If g_ExternalDataManager IsNot Nothing Then
            g_ExternalDataManager.RunSync(DMGuid, st)
        Else
            WriteLog("External DataManager Object is NULL", LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        End If
    End Sub

    Public Function DataManagerRunSyncNow(DMGuid As Guid, st As modXPEModelDataTypes.SyncType) As Boolean Implements IXPressEntryAPI.DataManagerRunSyncNow
        ' Stays False when no external data manager exists, so callers cannot tell that case apart
        ' from a failed sync.
        Dim bRetVal As Boolean = False
        WriteLog("DataManagerRunSyncNow Called")
        If g_ExternalDataManager IsNot Nothing Then
            bRetVal = g_ExternalDataManager.RunSyncNow(DMGuid, st)
        Else
            WriteLog("External DataManager Object is NULL", LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        End If
        Return bRetVal
    End Function

    Public Function IsBadgeNumberInUse(sBadge As String, sUserID As String, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.IsBadgeNumberInUse
        WriteLog("IsBadgeNumberInUse Called: " & sBadge)
        Dim lsParams As New List(Of DbParameter)
        lsParams.Add(modDatabase.NewDbParameter("badge_no", DbType.String, sBadge))

        ' A badge counts as in use only when the badge is not deleted, matches exactly, belongs to
        ' a real user (not null and not -1), and that user is not deleted.
        Dim sExistQuery As String = "SELECT * FROM badges WHERE deleted_at IS NULL AND (badge_no= @badge_no) " &
                                "AND user_id IS NOT NULL AND user_id <> -1 AND (select deleted_at from users where users.id = badges.user_id LIMIT 1) IS NULL "
        ' Passing a user id leaves out that user's own badges. For example, if badge 1001 belongs
        ' to user 7, checking with "7" returns False, while checking with "" returns True.
        If sUserID <> "" Then
            sExistQuery &= " AND user_id <> @user_id"
            ' Val reads the leading number of the text, so "42abc" becomes 42 and text with no
            ' leading digits becomes 0.
            lsParams.Add(modDatabase.NewDbParameter("user_id", DbType.Int32, CInt(Val(sUserID))))
        End If
        ' The result tells only whether any row exists; query errors come back through sErr.
        Return modDatabase.DoRecordsExist(sExistQuery, lsParams, Nothing, Nothing, sErr)
    End Function

    ''' <summary>
    ''' Call to have service mark a badge as deleted in the database.
    ''' </summary>
    ''' <param name="iID"></param>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    Public Function DeleteBadge(iID As Integer, Optional ByRef sErr As String = "") As Boolean Implements IXPressEntryAPI.DeleteBadge
        WriteLog("DeleteBadge Called")
        ' A soft delete: the row stays in the table, and deleted_at is stamped so queries that
        ' filter on deleted_at IS NULL, like the badge check above, skip it.
        Dim sQuery = $"UPDATE badges SET deleted_at = NOW(), updated_at=NOW() WHERE id = {iID}"

        Dim iRetVal As Boolean = modDatabase.ExecuteNonQuery(sQuery, sErr)
        ' The cached versions response is refreshed only when the update succeeds.
        If iRetVal Then
            UpdateCachedVersionsResponse()
        End If
        Return iRetVal
    End Function

    ''' <summary>
    ''' Get all readers defined in the system.
    ''' </summary>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    Public Function GetAllReaders(ByRef sErr As String) As System.Collections.Generic.List(Of ReaderData) Implements IXPressEntryAPI.GetAllReaders
        WriteLog("GetAllReaders Called")
        ' A thin wrapper that passes True and False to GetAllReaderData and returns its list
        ' unchanged.
        Return modXpressEntry.GetAllReaderData(True, False, sErr)
    End Function

    ''' <summary>
    ''' Get the count of rfiids that currently exist in the system. If reader id is passed in the count will be limited to just that reader.
    ''' </summary>
    ''' <param name="iReaderID"></param>
    ''' <returns></returns>
    Public Function GetIDScanReaderCount(ByRef sErr As String, Optional iReaderID As Integer = -1) As Integer Implements IXPressEntryAPI.GetIDScanReaderCount
        WriteLog("GetIDScanReaderCount Called")
        ' The default -1 reaches the helper unchanged, and errors come back through sErr like the
        ' license getters below.
        Return modXpressEntry.GetIDScanReaderCountData(sErr, iReaderID)
    End Function

    Public Function GetIDScanLicense(ByRef sErr As String) As String Implements IXPressEntryAPI.GetIDScanLicense
        WriteLog("GetIDScanLicense Called")
        Return modXpressEntry.GetIDScanLicenseData(sErr)
    End Function

    Public Function GetIDScanMRZLicense(ByRef sErr As String) As String Implements IXPressEntryAPI.GetIDScanMRZLicense
        WriteLog("GetIDScanMRZLicense Called")
        Return modXpressEntry.GetIDScanMRZLicenseData(sErr)
    End Function


#End Region

End Class
