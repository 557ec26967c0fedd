' Binds the server's general settings page to g_Settings and My.Settings. LoadData fills the
' controls while m_bFillingFields is raised, so change events don't mark the page dirty. SaveData
' writes the controls back, pushes the host name and ports to the web console helper, and touches
' reader profiles when a port or the WebSocket SSL flag changed. The certificate buttons run the
' shared certificate dialog and bind the chosen certificate to a port through
' modSSLCommandLineHelpers. Calls from other threads (service state, Let's Encrypt log lines,
' remote setting changes) are moved onto the UI thread with BeginInvoke before they touch
' controls.
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ProgressBar
Imports System.Xml
Imports DataManagerBase
Imports Ralvaria.Certificates
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Forms
Imports Ralvaria.Utilities
Public Class frmSvrGeneral

    Implements ISubSettingsForm

    'this tells main form to enable/disable save button
    Public Event SetRecordDirty(ByVal bDirty As Boolean) Implements ISubSettingsForm.SetRecordDirty

    ''' <summary>
    ''' Starts True so events fired while the controls are first built do nothing. LoadData and
    ''' SettingsChangedHandler set it True while they assign control values and back to False
    ''' afterwards. Every handler that marks the page dirty or writes a setting checks it first.
    ''' </summary>
    Private m_bFillingFields As Boolean = True

    ''' <summary>
    ''' Returns the form itself, so the hosting settings window can embed this page through
    ''' ISubSettingsForm.
    ''' </summary>
    Public Function GetForm() As Form Implements ISubSettingsForm.GetForm
        Return Me
    End Function

    Public Sub LoadData() Implements ISubSettingsForm.LoadData
        ' Raised first because each assignment below fires TextChanged or CheckedChanged. Without
        ' it the page would be marked dirty on load, and the domain, e-mail and service-type
        ' handlers would write their values straight back to settings.
        m_bFillingFields = True

        ' Publishes this instance in a global so code outside the form can reach the loaded page.
        g_frmSvrGeneralSettings = Me

        grbLetsEncrypt.Visible = True

        txtPort.Text = g_Settings.ServerPort
        txtSSLPort.Text = g_Settings.ServerSSLPort
        chkSSLWebSocket.Checked = g_Settings.WebSocketSSL
        txtWebsocketPushInterval.Text = g_Settings.WebSocketPushInterval
        ' Port 0 keeps the web occupancy service off (the host starts it on a port above 0).
        txtWebOccupancyPort.Text = g_Settings.WebOccupancyPort
        ' The checkbox is derived rather than stored. A port of 8085 checks it and 0 clears it;
        ' SaveData turns an unchecked box back into port 0.
        chkEnableWebOccupancy.Checked = g_Settings.WebOccupancyPort > 0

        'DEFAULT
        modSSLCommandLineHelpers.CheckSSLPortAndSetButtonInfo(txtSSLPort.Text, btnServerSSLCert, frmSettings1.ToolTip1)

        chkEnableSSL.Checked = g_Settings.SSLEnabled
        chkUseLegacyHTTPServer.Checked = g_Settings.UseLegacyHTTPServer
        chkAllowHTTPWhileSSL.Checked = g_Settings.AllowHTTPWhileSSL

        ' The tooltip text doubles as the status check: only text beginning with "Certificate Info
        ' Found" gives the locked icon, and any other text gives the unlocked one.
        Dim tooltip As String = modSSLCommandLineHelpers.GetToolTipTextForCertificate(g_Settings.ServiceCertStoreName, g_Settings.ServiceCertFindValue)

        If (tooltip.StartsWith("Certificate Info Found")) Then
            btnSetupXPEServiceCertificate.Image = My.Resources.lock
        Else
            btnSetupXPEServiceCertificate.Image = My.Resources.unlock_dark
        End If

        'service configuration
        'these are now global settings in synchronizer.xml
        cboServiceType.Items.Clear()
        ' Each entry pairs its display text with an APIServicesState value, which SetComboEntry
        ' matches against the stored SynchronizerMethod.
        cboServiceType.Items.Add(New ItemWithID("Local Windows Service", APIServicesState.RunningInService))
        cboServiceType.Items.Add(New ItemWithID("Remote API Service", APIServicesState.RunningRemotely))
        frmSettings1.ToolTip1.SetToolTip(btnSetupXPEServiceCertificate, tooltip)

        ' m_bFillingFields is still True here, so selecting the stored method does not trigger the
        ' immediate save in cboServiceType_SelectedIndexChanged.
        ItemWithID.SetComboEntry(cboServiceType, My.Settings.SynchronizerMethod, False)
        ' If the stored method matches no entry, the index stays at -1, so the first entry (local
        ' Windows service) is selected instead.
        If cboServiceType.SelectedIndex < 0 Then
            cboServiceType.SelectedIndex = 0
        End If
        cboServiceHostname.Items.Clear()
        'next we do dns entries
        Dim hostentry As System.Net.IPHostEntry
        ' An empty name resolves the local machine. The list offers its host name, then only its
        ' IPv4 addresses, then any aliases.
        hostentry = System.Net.Dns.GetHostEntry("")
        cboServiceHostname.Items.Add(hostentry.HostName)
        For Each ip As System.Net.IPAddress In hostentry.AddressList
            If (ip.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork) Then
                cboServiceHostname.Items.Add(ip.ToString)
            End If
        Next
        For Each strAliases As String In hostentry.Aliases
            cboServiceHostname.Items.Add(strAliases.ToString)
        Next
        ' Set after the list is built; the combo text may hold a stored value that is not one of
        ' the listed entries.
        cboServiceHostname.Text = g_Settings.ServerHostName

        txtServiceMachine.Text = My.Settings.SynchronizerMachineName
        txtServiceCertificateIdentity.Text = My.Settings.ServiceCertificateIdentity
        chkValidateServiceCert.Checked = My.Settings.ValidateServiceCertificate
        ' The identity box is editable only when certificate validation is off;
        ' chkValidateServiceCert_CheckedChanged keeps this in step afterwards.
        txtServiceCertificateIdentity.Enabled = Not My.Settings.ValidateServiceCertificate

        DetermineCurrentServiceState()

        txtLetsEncryptAdminEmail.Text = g_Settings.LetsEncryptEmail
        txtServerDomainName.Text = g_Settings.LetsEncryptDomains
        nudRenewalInterval.Value = g_Settings.LetsEncryptCertRenewalPeriod

        txtSSLCertThumbprint.Text = g_Settings.SSLCertThumbprint
        ' Certificate details are looked up only when a thumbprint is stored, so an empty setting
        ' leaves the info box untouched.
        If Not String.IsNullOrEmpty(g_Settings.SSLCertThumbprint) Then
            txtSSLCertInfo.Text = GetCertificateInfo(GetCertificate(g_Settings.SSLCertThumbprint))
        End If

        ' Cleared last, so from now on user edits raise SetRecordDirty.
        m_bFillingFields = False
    End Sub

    Public Sub SaveData() Implements ISubSettingsForm.SaveData

        ' The comparison must run before the assignments below overwrite the old values. A change
        ' to the HTTP port, the SSL port or the WebSocket SSL flag sets it; the HTTPS and
        ' HTTP-while-SSL checkboxes do not.
        Dim bPortChanged As Boolean = False
        If g_Settings.ServerPort <> txtPort.Text OrElse g_Settings.ServerSSLPort <> txtSSLPort.Text OrElse g_Settings.WebSocketSSL <> chkSSLWebSocket.Checked Then
            bPortChanged = True
        End If

        ' The ports and the SSL flag are written before the web console block, which reads them
        ' back from g_Settings.
        g_Settings.ServerPort = txtPort.Text
        My.Settings.SynchronizerMachineName = txtServiceMachine.Text
        My.Settings.ValidateServiceCertificate = chkValidateServiceCert.Checked
        My.Settings.ServiceCertificateIdentity = txtServiceCertificateIdentity.Text

        g_Settings.SSLEnabled = chkEnableSSL.Checked
        g_Settings.AllowHTTPWhileSSL = chkAllowHTTPWhileSSL.Checked
        g_Settings.ServerSSLPort = txtSSLPort.Text
        g_Settings.UseLegacyHTTPServer = chkUseLegacyHTTPServer.Checked

        'set the urlacl 
        'there is a problem here..we need the generic URLs ?
        'NO FIREWALL RULES NEEDED WITH winsw
        Try
            Dim sOutput As String = ""
            ' The helper works on the web console folder at XPressEntryWebPath; the Catch below
            ' covers it failing there.
            Dim webhelper As New cWebEnvHelpers(g_Settings.XPressEntryWebPath)
            Dim bRestartMessage As Boolean = False
            ' This runs with the ports and SSL flag just written above, and with the host name
            ' from the combo box. The combo box value is only written to g_Settings after this
            ' block.
            If webhelper.SetServiceHostName(cboServiceHostname.Text, g_Settings.ServerPort, g_Settings.ServerSSLPort, g_Settings.SSLEnabled, sOutput, bRestartMessage) Then
                If bRestartMessage Then
                    MsgBox("You need to restart XPressEntry Web Console Services to apply this change")
                End If
            Else
                MsgBox("The service host name could not be updated: " + sOutput)
            End If
        Catch ex As Exception
            ' Without a web console folder there is no host binding to update.
            If IO.Directory.Exists(g_Settings.XPressEntryWebPath) Then MsgBox("The service host name could not be updated: " + ex.Message)
        End Try

        'key changes
        g_Settings.ServerHostName = cboServiceHostname.Text
        g_Settings.WebSocketSSL = chkSSLWebSocket.Checked

        g_Settings.WebSocketPushInterval = txtWebsocketPushInterval.Text
        ' The port text is read only when the box is checked. For example, checked with "8085"
        ' stores 8085, and unchecked stores 0 whatever the text holds.
        g_Settings.WebOccupancyPort = If(chkEnableWebOccupancy.Checked, CInt(txtWebOccupancyPort.Text), 0)

        ' NumericUpDown.Value is a Decimal, so it is converted to the integer the setting holds.
        g_Settings.LetsEncryptCertRenewalPeriod = Convert.ToInt32(nudRenewalInterval.Value)

        If bPortChanged Then
            ' Sets updated_at on every reader profile that is not soft-deleted, so each one shows
            ' as changed after a port or WebSocket SSL change.
            Dim sSQL As String = "UPDATE reader_profiles set updated_at=NOW() where deleted_at IS NULL"

            Dim sErr As String = ""
            modDatabase.ExecuteNonQuery(sSQL, sErr, Nothing, Nothing, 0)

            'queue an api update to all active devices
            modXPEFormHelpers.XPE_UpdateCachedVersionsResponse()
        End If

    End Sub

    ''' <summary>
    ''' Shared by most editable controls. It only signals dirty state to the host; values are copied
    ''' to settings in SaveData. Events during loading are ignored through m_bFillingFields.
    ''' </summary>
    Private Sub SettingsChanged(sender As Object, e As EventArgs) Handles chkAllowHTTPWhileSSL.CheckedChanged,
                                                                            txtPort.TextChanged, txtSSLPort.TextChanged,
                                                                            txtRESTPort.TextChanged, txtRESTSSLPort.TextChanged,
                                                                            txtWebOccupancyPort.TextChanged, cboServiceHostname.TextChanged,
                                                                            txtWebsocketPushInterval.TextChanged,
                                                                            nudRenewalInterval.ValueChanged,
                                                                            txtServiceCertificateIdentity.TextChanged, txtServiceMachine.TextChanged, chkValidateServiceCert.CheckedChanged,
                                                                            chkEnableRESTHelp.CheckedChanged, chkEnableSSL.CheckedChanged, chkSSLWebSocket.CheckedChanged,
                                                                            chkEnableAuthentication.CheckedChanged, chkUseLegacyHTTPServer.CheckedChanged,
                                                                            chkEnableREST.CheckedChanged, chkEnableWebOccupancy.CheckedChanged

        If Not m_bFillingFields Then
            RaiseEvent SetRecordDirty(True)
        End If

    End Sub

    Private Sub SSLPortEnabledOn_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableSSL.CheckedChanged, chkSSLWebSocket.CheckedChanged
        ' The SSL port box is editable when either HTTPS or WebSocket SSL is on. Both boxes off
        ' disables it.
        txtSSLPort.Enabled = chkEnableSSL.Checked Or chkSSLWebSocket.Checked
    End Sub

    Private Sub chkAllowHTTPWhileSSL_CheckedChanged(sender As Object, e As EventArgs) Handles chkAllowHTTPWhileSSL.CheckedChanged, chkSSLWebSocket.CheckedChanged
        ' The plain HTTP port is editable only when HTTP is allowed alongside SSL. It is also
        ' re-evaluated when WebSocket SSL toggles.
        txtPort.Enabled = chkAllowHTTPWhileSSL.Checked
    End Sub

    Private Sub chkEnableREST_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableREST.CheckedChanged
        ' The REST port, REST SSL port and REST help option are enabled or disabled together with
        ' the REST checkbox.
        txtRESTPort.Enabled = chkEnableREST.Checked
        txtRESTSSLPort.Enabled = chkEnableREST.Checked
        chkEnableRESTHelp.Enabled = chkEnableREST.Checked
        chkEnableRESTHelp.Enabled = chkEnableREST.Checked
    End Sub

    Private Sub btnSetupXPEServiceCertificate_Click(sender As Object, e As EventArgs) Handles btnSetupXPEServiceCertificate.Click

        ' The dialog opens with the stored service-certificate search values. On OK, the locals it
        ' returns are written back to g_Settings straight away, without going through SaveData or
        ' the dirty flag.
        Dim SSLStoreLoc As StoreLocation = g_Settings.ServiceCertStoreLocation
        Dim SSLStoreName As StoreName = g_Settings.ServiceCertStoreName
        Dim SSLX509FindType As X509FindType = g_Settings.ServiceCertX509FindType
        Dim SSLFindValue As String = g_Settings.ServiceCertFindValue
        Dim selectedcert As X509Certificate2 = Nothing

        Dim dlgCert As New frmSetupSSLCertificate

        Dim result As Windows.Forms.DialogResult = dlgCert.ShowSetupSSLCertificateDialog(SSLStoreLoc, SSLStoreName, SSLX509FindType, SSLFindValue, selectedcert)
        If (result = DialogResult.OK) Then
            g_Settings.ServiceCertStoreName = SSLStoreName
            g_Settings.ServiceCertStoreLocation = SSLStoreLoc
            g_Settings.ServiceCertX509FindType = SSLX509FindType
            g_Settings.ServiceCertFindValue = SSLFindValue
            btnSetupXPEServiceCertificate.Image = My.Resources.lock
            ' The tooltip is built from the selected certificate's thumbprint, not from the stored
            ' find value.
            frmSettings1.ToolTip1.SetToolTip(btnSetupXPEServiceCertificate, modSSLCommandLineHelpers.GetToolTipTextForCertificate(SSLStoreName, selectedcert.Thumbprint))
            'tell the user they need to restart the service or that the stop happend.
            MsgBox("You should restart the service!")
        Else
            btnSetupXPEServiceCertificate.Image = My.Resources.unlock_dark
        End If
    End Sub

    Private Sub btnServerSSLCert_Click(sender As Object, e As EventArgs) Handles btnServerSSLCert.Click
        'select a certificate
        Dim SSLStoreLoc As StoreLocation = StoreLocation.LocalMachine
        Dim SSLStoreName As StoreName = StoreName.My
        Dim SSLX509FindType As X509FindType = X509FindType.FindByCertificatePolicy
        Dim SSLFindValue As String = ""

        modSSLCommandLineHelpers.SetupSSLFunctionsFromCommandLine(txtSSLPort.Text, SSLStoreLoc, SSLStoreName, SSLX509FindType, SSLFindValue)

        Dim selectedcert As X509Certificate2 = Nothing
        Dim msgText As String = ""
        Dim dlgCert As New frmSetupSSLCertificate
        Dim result As DialogResult = DialogResult.Ignore

        ' A dialog exception becomes Abort with its message kept. The branch below then shows the
        ' unlocked icon and the message instead of letting the exception escape the click handler.
        Try
            result = dlgCert.ShowSetupSSLCertificateDialog(SSLStoreLoc, SSLStoreName, SSLX509FindType, SSLFindValue, selectedcert)
        Catch ex As Exception
            result = DialogResult.Abort
            msgText = ex.Message
        End Try

        If (result = DialogResult.OK) Then
            ' The thumbprint is stored as soon as a certificate is chosen, before it is known
            ' whether binding it to the port succeeds.
            g_Settings.SSLCertThumbprint = selectedcert.Thumbprint

            txtSSLCertThumbprint.Text = selectedcert.Thumbprint
            txtSSLCertInfo.Text = GetCertificateInfo(selectedcert)

            ' Binds the certificate to the SSL port. Only on success does the lock icon appear and
            ' XPE_XPESettingsUpdated run.
            If (modSSLCommandLineHelpers.SetupSSLForPortWithCert(txtSSLPort.Text, selectedcert, SSLStoreName, True, msgText)) Then
                btnServerSSLCert.Image = My.Resources.lock
                frmSettings1.ToolTip1.SetToolTip(btnServerSSLCert, modSSLCommandLineHelpers.GetToolTipTextForCertificate(SSLStoreName, selectedcert.Thumbprint))
                XPE_XPESettingsUpdated()
            Else
                btnServerSSLCert.Image = My.Resources.unlock_dark
                MsgBox(msgText)
            End If
        Else
            btnServerSSLCert.Image = My.Resources.unlock_dark
            MsgBox(msgText)
        End If
    End Sub

    ''' <summary>
    ''' Same selection and binding flow as the server SSL button, but for the web occupancy port.
    ''' Nothing is stored in g_Settings, and cancelling the dialog leaves the icon as it was.
    ''' </summary>
    Private Sub btnWebOccupancyCertificate_Click(sender As Object, e As EventArgs) Handles btnWebOccupancyCertificate.Click
        'Select a certificate
        Dim SSLStoreLoc As StoreLocation = StoreLocation.LocalMachine
        Dim SSLStoreName As StoreName = StoreName.My
        Dim SSLX509FindType As X509FindType = X509FindType.FindByCertificatePolicy
        Dim SSLFindValue As String = ""
        Dim msgText As String = ""

        modSSLCommandLineHelpers.SetupSSLFunctionsFromCommandLine(txtWebOccupancyPort.Text, SSLStoreLoc, SSLStoreName, SSLX509FindType, SSLFindValue)

        Dim selectedcert As X509Certificate2 = Nothing
        Dim dlgCert As New frmSetupSSLCertificate
        If (dlgCert.ShowSetupSSLCertificateDialog(SSLStoreLoc, SSLStoreName, SSLX509FindType, SSLFindValue, selectedcert) = DialogResult.OK) Then

            If (modSSLCommandLineHelpers.SetupSSLForPortWithCert(txtWebOccupancyPort.Text, selectedcert, SSLStoreName, True, msgText)) Then
                frmSettings1.ToolTip1.SetToolTip(btnWebOccupancyCertificate, modSSLCommandLineHelpers.GetToolTipTextForCertificate(SSLStoreName, selectedcert.Thumbprint))
                btnWebOccupancyCertificate.Image = My.Resources.lock
            Else
                btnWebOccupancyCertificate.Image = My.Resources.unlock_dark
                MsgBox(msgText)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the web occupancy button, for the REST SSL port. Nothing is saved to settings
    ''' here.
    ''' </summary>
    Private Sub btnRESTSSLCert_Click(sender As Object, e As EventArgs) Handles btnRESTSSLCert.Click

        Dim SSLStoreLoc As StoreLocation = StoreLocation.LocalMachine
        Dim SSLStoreName As StoreName = StoreName.My
        Dim SSLX509FindType As X509FindType = X509FindType.FindByCertificatePolicy
        Dim SSLFindValue As String = ""
        Dim msgText As String = ""

        modSSLCommandLineHelpers.SetupSSLFunctionsFromCommandLine(txtRESTSSLPort.Text, SSLStoreLoc, SSLStoreName, SSLX509FindType, SSLFindValue)

        Dim selectedcert As X509Certificate2 = Nothing
        Dim dlgCert As New frmSetupSSLCertificate
        If (dlgCert.ShowSetupSSLCertificateDialog(SSLStoreLoc, SSLStoreName, SSLX509FindType, SSLFindValue, selectedcert) = DialogResult.OK) Then

            If (modSSLCommandLineHelpers.SetupSSLForPortWithCert(txtRESTSSLPort.Text, selectedcert, SSLStoreName, True, msgText)) Then
                btnRESTSSLCert.Image = My.Resources.lock
                frmSettings1.ToolTip1.SetToolTip(btnRESTSSLCert, modSSLCommandLineHelpers.GetToolTipTextForCertificate(SSLStoreName, selectedcert.Thumbprint))
            Else
                btnRESTSSLCert.Image = My.Resources.unlock_dark
                MsgBox(msgText)
            End If
        End If
    End Sub

    'The service can be running locally, remote or not installed
    Public Sub SetServiceState()
        Dim sState As String
        If g_bServiceSuccess Then
            sState = "SERVICESUCCESS FLAG SET"
        Else
            sState = ServiceInstaller.GetServiceStatus(modServiceConfigurationHelpers.m_sServiceName).ToString
            If sState <> "Running" AndAlso sState <> "Stopped" Then

                Select Case sState
                    Case "NotFound"
                        sState = "Not Installed"
                    Case "StartPending"

                    Case Else

                End Select


            End If

        End If
        lblServiceStatus.Text = "Service: " + sState
    End Sub

    'Invokef only to set the image and button type.
    Public Sub DisplayServiceState(ByVal oState As Integer, ByVal sErr As String)

        If (InvokeRequired) Then
            ' Called from a background thread, BeginInvoke queues this same call on the UI thread
            ' and returns without waiting.
            BeginInvoke(New DisplayServiceStateDelegate(AddressOf DisplayServiceState), oState, sErr)
        Else
            ' Static, so the last state shown persists between calls. It starts at -1, so the
            ' first call always paints; a repeated state is skipped. States not listed below leave
            ' the colour and text unchanged.
            Static iState As Integer = -1
            If iState <> oState Then
                iState = oState
                Select Case oState
                    Case APIServicesState.RunningInService, APIServicesState.RunningInWinforms
                        lblServiceStatus.ForeColor = Color.ForestGreen
                        lblServiceStatus.Text = "Service Running Locally"
                    Case APIServicesState.RunningRemotely
                        lblServiceStatus.ForeColor = Color.Blue
                        lblServiceStatus.Text = "Service Running on " + My.Settings.SynchronizerMachineName
                    Case APIServicesState.SomeError
                        lblServiceStatus.ForeColor = Color.DarkRed
                        lblServiceStatus.Text = "Service Error: " + sErr
                End Select

                ' Runs after the colour is chosen. Its "Service: ..." text replaces the label text
                ' set in the cases above, while the colour stays.
                SetServiceState()
            End If

        End If
    End Sub

    Private Sub cboServiceType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboServiceType.SelectedIndexChanged
        ' Ignored during LoadData. Otherwise the chosen method is saved to My.Settings at once
        ' rather than waiting for SaveData.
        If m_bFillingFields Then Return
        Dim selectedMethod = CType(cboServiceType.SelectedItem, ItemWithID)
        If selectedMethod Is Nothing Then Return
        My.Settings.SynchronizerMethod = CInt(selectedMethod.ID)
        My.Settings.Save()

    End Sub

    Private Sub chkValidateServiceCert_CheckedChanged(sender As Object, e As EventArgs) Handles chkValidateServiceCert.CheckedChanged

        txtServiceCertificateIdentity.Enabled = Not chkValidateServiceCert.Checked
    End Sub

    Private Sub nudRenewalInterval_ValueChanged(sender As Object, e As EventArgs) Handles nudRenewalInterval.ValueChanged
    End Sub

    Public Delegate Sub AddLELogDelegate(sMsg As String)

    ''' <summary>
    ''' Prefixes the message with the name of its log level and a colon before handing it to
    ''' AddLELog.
    ''' </summary>
    Public Sub LetsEncryptLoggedEventHandler(sMsg As String, lvl As Logging.LOG_TYPE)
        AddLELog(lvl.ToString + ":" + sMsg)
    End Sub

    Private Sub AddLELog(sMsg As String)
        ' Log events can arrive off the UI thread, so the call is re-posted to the UI thread with
        ' BeginInvoke.
        If InvokeRequired Then
            BeginInvoke(New AddLELogDelegate(AddressOf AddLELog), sMsg)
            Return
        End If
        ' The newest line is placed on top. Update repaints the box at once instead of waiting for
        ' the next paint.
        txtLELog.Text = sMsg + vbNewLine + txtLELog.Text
        txtLELog.Update()

    End Sub

    Private Sub txtServerDomainName_TextChanged(sender As Object, e As EventArgs) Handles txtServerDomainName.TextChanged
        ' The domain and the e-mail below are written to g_Settings on every keystroke, not in
        ' SaveData. The guard keeps loading from writing them back.
        If m_bFillingFields Then Return
        g_Settings.LetsEncryptDomains = txtServerDomainName.Text
    End Sub

    Private Sub txtLetsEncryptAdminEmail_TextChanged(sender As Object, e As EventArgs) Handles txtLetsEncryptAdminEmail.TextChanged
        If m_bFillingFields Then Return
        g_Settings.LetsEncryptEmail = txtLetsEncryptAdminEmail.Text
    End Sub

    Private Sub btnClearLetsEncryptSettings_Click(sender As Object, e As EventArgs) Handles btnClearLetsEncryptSettings.Click
        ' Runs only after a Yes answer. It empties the stored account key, key and token, then
        ' logs the reset.
        If MsgBoxResult.Yes = MsgBox("This will clear the Let's Encrypt Account Settings from the device", MsgBoxStyle.YesNo, "Please Confirm") Then
            g_Settings.LetsEncryptAccountKey = ""
            g_Settings.LetsEncryptKey = ""
            g_Settings.LetsEncryptToken = ""

            AddLELog("Account Key, Key and Token have been reset")

        End If

    End Sub

    Private Async Sub btnRenewLetsEncryptCert_Click(sender As Object, e As EventArgs) Handles btnRenewLetsEncryptCert.Click

        Dim sErr As String = ""

        'then check and renew the certificates
        modXPEFormHelpers.XPE_XPESettingsUpdated()
        ' Async Sub: the UI stays responsive while awaiting. The log line below is added when the
        ' awaited call finishes.
        Dim bSuccess As Boolean = Await modXPEFormHelpers.XPE_CheckAndRenewLetsEncryptCertificate()
        If bSuccess Then
            AddLELog("Renew Started at Service")
        Else
            AddLELog("Renew Start Error: " + sErr)
        End If

    End Sub

    Public Sub SettingsChangedHandler(settings As XPressEntry.cSettingsVariables)
        ' Only changes to these keys refresh the page; any other changed setting returns without
        ' switching threads.
        Dim listvalidsettings = New List(Of String) From {"XPressEntryServerPort",
                                                           "XPressEntryServerSSLPort", "WebSocketSSL",
                                                           "SSLEnabled", "AllowHTTPWhileSSL",
                                                           "LetsEncryptEmail", "LetsEncryptDomains",
                                                           "LetsEncryptCertRenewalPeriod", "SSLCertThumbprint"}
        Dim bhandle = False
        For Each setstr In listvalidsettings
            ' Checked on the calling thread. After BeginInvoke the whole method runs again on the
            ' UI thread and repeats the check.
            If (settings.GetChangedSettings.ContainsKey(setstr)) Then
                bhandle = True
                Exit For
            End If
        Next
        If bhandle Then
            If InvokeRequired Then
                BeginInvoke(New SettingsChangedHandlerDelegate(AddressOf SettingsChangedHandler), settings)
                Return
            End If
            ' Raised so remote updates neither mark the page dirty nor re-save the domain and
            ' e-mail through their TextChanged handlers.
            m_bFillingFields = True

            If settings.GetChangedSettings.ContainsKey("XPressEntryServerPort") Then
                txtPort.Text = settings.XPressEntryServerPort
            End If

            If settings.GetChangedSettings.ContainsKey("XPressEntryServerSSLPort") Then
                txtSSLPort.Text = settings.XPressEntryServerSSLPort
            End If

            If settings.GetChangedSettings.ContainsKey("WebSocketSSL") Then
                chkSSLWebSocket.Checked = settings.WebSocketSSL
            End If

            If settings.GetChangedSettings.ContainsKey("SSLEnabled") Then
                chkEnableSSL.Checked = settings.SSLEnabled
            End If

            If settings.GetChangedSettings.ContainsKey("AllowHTTPWhileSSL") Then
                chkAllowHTTPWhileSSL.Checked = settings.AllowHTTPWhileSSL
            End If

            If settings.GetChangedSettings.ContainsKey("LetsEncryptEmail") Then
                txtLetsEncryptAdminEmail.Text = settings.LetsEncryptEmail
            End If

            If settings.GetChangedSettings.ContainsKey("LetsEncryptDomains") Then
                txtServerDomainName.Text = settings.LetsEncryptDomains
            End If

            If settings.GetChangedSettings.ContainsKey("LetsEncryptCertRenewalPeriod") Then
                nudRenewalInterval.Value = settings.LetsEncryptCertRenewalPeriod
            End If

            If settings.GetChangedSettings.ContainsKey("SSLCertThumbprint") Then
                ' Only the thumbprint text is updated; the certificate info box keeps its previous
                ' contents.
                txtSSLCertThumbprint.Text = settings.SSLCertThumbprint
            End If

            m_bFillingFields = False
        End If
    End Sub

    ''' <summary>
    ''' Its signature matches DisplayServiceState, so BeginInvoke can re-post that call with the
    ''' same arguments.
    ''' </summary>
    Public Delegate Sub DisplayServiceStateDelegate(oState As Integer, sErr As String)

    ''' <summary>
    ''' Its signature matches SettingsChangedHandler for its re-post onto the UI thread.
    ''' </summary>
    Public Delegate Sub SettingsChangedHandlerDelegate(settings As XPressEntry.cSettingsVariables)
End Class
