' Walks an administrator through registering handheld readers by one of three setup methods,
' saving the chosen options to settings and showing a server address as a QR code for devices to
' scan. Load fills the reader profile list from the API, restores saved values into the controls,
' then loads the handheld list, while m_bFormLoading keeps the change handlers from writing
' settings back. Handhelds are split into two dictionaries by whether their guid is set, and only
' the guid-holding ones are counted as registered. The public methods re-post themselves onto the
' UI thread with BeginInvoke, so other threads can call them. Picking an address in lstServerIPs
' builds the QR image.
Imports XPressEntryAPIServiceInterface
Imports Ralvaria.Models
Imports System.Collections.Concurrent

Public Class frmHandheldSetupWizard

    ''' <summary>
    ''' Set from the global service client in Load; RefreshHandheldList calls through it, so it is
    ''' only usable once Load has run.
    ''' </summary>
    Dim api As cXPressEntryAPIServiceInterface = Nothing
    ''' <summary>
    ''' Keyed by reader id, holding handhelds with a non-empty guid; its Count is the registered
    ''' total shown in lblCurrentHandhelds.
    ''' </summary>
    Dim lstHandheldsWithGUIDs As New System.Collections.Concurrent.ConcurrentDictionary(Of Integer, ReaderData)
    ''' <summary>
    ''' Keyed by reader id, holding handhelds whose guid is Nothing or empty.
    ''' </summary>
    Dim lstHandheldsWithoutGUIDs As New System.Collections.Concurrent.ConcurrentDictionary(Of Integer, ReaderData)
    ''' <summary>
    ''' Starts True so the change events raised while Load fills the controls save nothing;
    ''' HandheldSetupNumberDevicesChanged also sets it briefly for the same reason.
    ''' </summary>
    Dim m_bFormLoading As Boolean = True
    ''' <summary>
    ''' Text last encoded into picQR, passed along with the image whenever the enlarged view is
    ''' shown.
    ''' </summary>
    Dim m_sQRData As String = ""
    ''' <summary>
    ''' Order matters: profiles must be listed before the saved profile id can be matched, and the
    ''' flag is cleared only at the end so no restored value is saved back.
    ''' </summary>
    Private Sub frmHandheldSetupWizard_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        api = g_cXPEAPIServiceClient
        g_frmHandheldSetupWizard = Me

        Dim sErr As String = ""
        Try
            'Load the Reader Profiles
            Dim lstProfiles = g_cXPEAPIServiceClient.FindDataObjects(ApplicationDataTypes.readerprofiles, " deleted_at IS NULL ", -1, -1, "name asc", sErr)
            cboDefaultReaderProfile.Items.Clear()
            For Each prof As ReaderProfileData In lstProfiles
                cboDefaultReaderProfile.Items.Add(New Ralvaria.Forms.ItemWithID(prof.name, prof.id))
            Next
        Catch ex As Exception
            ' The service's own error text is preferred; the exception message is shown only when
            ' sErr is empty.
            MessageBox.Show("Unable to load the reader profiles: " & If(String.IsNullOrEmpty(sErr), ex.Message, sErr))
        End Try

        ' Item order is the method index: the position saved in
        ' My.Settings.HandheldWizardSetupMethod and matched by cases 0, 1 and 2 in
        ' ShowSetupMethodOptions.
        cboSetupMethod.Items.Add("Manual Device Registration (least secure)")
        cboSetupMethod.Items.Add("Set Number of Devices and register handhelds as you go. (less secure)")
        cboSetupMethod.Items.Add("Create Readers and then scan secure barcode on each device. (more secure)")
        ' This raises SelectedIndexChanged, but with the loading flag still True it saves nothing,
        ' so the options are applied by the explicit call below.
        cboSetupMethod.SelectedIndex = My.Settings.HandheldWizardSetupMethod

        ShowSetupMethodOptions(My.Settings.HandheldWizardSetupMethod)

        ' The device count is restored only for method 1, the only method whose handler saves it.
        If My.Settings.HandheldWizardSetupMethod = 1 Then
            nudNumberDevices.Value = g_Settings.HandheldSetupNumberDevices
        End If

        txtHandheldPrefixName.Text = g_Settings.HandheldSetupPrefixName
        chkAutoCreateDoors.Checked = g_Settings.HandheldSetupAutoCreateDoors
        Dim iReaderProfile = g_Settings.HandheldSetupReaderProfileID
        ' Linear match on ID; if no profile has the saved id, for example -1 after an earlier
        ' empty selection, the combo is left with no selection.
        For Each itm As Ralvaria.Forms.ItemWithID In cboDefaultReaderProfile.Items
            If itm.ID = iReaderProfile Then
                cboDefaultReaderProfile.SelectedItem = itm
                Exit For
            End If
        Next

        'Update the current number of handhelds
        CheckHTTPSState()
        RefreshHandheldList()
        UpdateNumberOfHandhelds()
        If My.Settings.HandheldWizardSetupMethod = 1 Then
            RefreshServerIPs()
        End If
        ' From here on, control changes are written to g_Settings and saved.
        m_bFormLoading = False
    End Sub
    Private Sub RefreshServerIPs()
        ' An empty host name resolves the local machine.
        Dim dns = System.Net.Dns.GetHostEntry("")
        lstServerIPs.Items.Clear()
        If g_Settings.SSLEnabled Then
            lstServerIPs.Items.Add("https://" & dns.HostName & ":" & g_Settings.ServerSSLPort) 'Do not Translate
        Else
            lstServerIPs.Items.Add("http://" & dns.HostName & ":" & g_Settings.ServerPort) 'Do not Translate
        End If
        For Each ip As System.Net.IPAddress In dns.AddressList
            ' IPv6 addresses are skipped.
            If ip.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                If g_Settings.SSLEnabled Then
                    lstServerIPs.Items.Add("https://" & ip.ToString() & ":" & g_Settings.ServerSSLPort) 'Do not Translate
                Else
                    lstServerIPs.Items.Add("http://" & ip.ToString() & ":" & g_Settings.ServerPort) 'Do not Translate
                End If
            End If
        Next

        'Add the Aliases
        For Each sAlias As String In dns.Aliases
            If g_Settings.SSLEnabled Then
                lstServerIPs.Items.Add("https://" & sAlias.ToString() & ":" & g_Settings.ServerSSLPort) 'Do not Translate
            Else
                lstServerIPs.Items.Add("http://" & sAlias.ToString() & ":" & g_Settings.ServerPort) 'Do not Translate
            End If
        Next

        ' Selecting the first entry raises SelectedIndexChanged, which rebuilds the QR code for
        ' that URL.
        If lstServerIPs.Items.Count > 0 Then lstServerIPs.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Opens the settings form at its server node, where HTTPS is turned on.
    ''' </summary>
    Private Sub llServerSetup_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles llServerSetup.LinkClicked
        frmSettings1.ShowSpecificSettingsForm("ndServer") 'Do not translate
    End Sub

    Private Sub llServerSetup_Click(sender As Object, e As EventArgs) Handles llServerSetup.Click
        'Check the Status to see if we need to change the text.
        CheckHTTPSState()

    End Sub
    ''' <summary>
    ''' The banner's text and colour come only from g_Settings.SSLEnabled, so it changes only when
    ''' this runs, on Load or when the label is clicked.
    ''' </summary>
    Private Sub CheckHTTPSState()
        'Check the Status to see if we need to change the text.
        If g_Settings.SSLEnabled Then
            llServerSetup.Text = "HTTPS is Enabled!  Good job." 'do not translate
            llServerSetup.BackColor = Color.LimeGreen
        Else
            llServerSetup.Text = "HTTPS is NOT Enabled right now!  Please enable HTTPS on the Server Setup Page" 'do not translate
            ' Characters 60 to 71 of the text above are exactly "Server Setup", so only those
            ' words act as the link.
            llServerSetup.LinkArea = New LinkArea(60, 12)
            llServerSetup.BackColor = Color.FromArgb(255, 128, 128)
        End If

    End Sub

    Public Delegate Sub UpdateNumberOfHandheldsDelegate()

    ''' <summary>
    ''' A call from another thread returns at once; the label is updated later on the UI thread.
    ''' </summary>
    Public Sub UpdateNumberOfHandhelds()
        If Me.InvokeRequired Then
            Me.BeginInvoke(New UpdateNumberOfHandheldsDelegate(AddressOf UpdateNumberOfHandhelds))
            Return
        End If
        lblCurrentHandhelds.Text = "Current Number of Handhelds Registered: " & lstHandheldsWithGUIDs.Count
    End Sub

    Public Delegate Sub RefreshHandheldListDelegate()
    ''' <summary>
    ''' Clears both dictionaries and refills them from the API, so removed handhelds drop out. If
    ''' the API returns Nothing the previous contents stay, and any exception is swallowed, which
    ''' can leave the lists partly filled.
    ''' </summary>
    Public Sub RefreshHandheldList()
        If Me.InvokeRequired Then
            Me.BeginInvoke(New RefreshHandheldListDelegate(AddressOf RefreshHandheldList))
            Return
        End If
        Dim sErr As String = ""
        Try
            Dim lstData = api.GetAllHandhelds(sErr)
            If lstData IsNot Nothing Then
                lstHandheldsWithGUIDs.Clear()
                lstHandheldsWithoutGUIDs.Clear()
                'Add or Update the List
                For Each itm In lstData
                    If String.IsNullOrEmpty(itm.guid) Then
                        ' TryAdd ignores a repeated id, so the first record with a given id is
                        ' kept.
                        lstHandheldsWithoutGUIDs.TryAdd(itm.id, itm)
                    Else
                        lstHandheldsWithGUIDs.TryAdd(itm.id, itm)
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Delegate Sub HandheldSetupNumberDevicesChangedDelegate(ByVal iCount As Integer)
    ''' <summary>
    ''' Mirrors a count changed elsewhere without saving it again or restarting the registration
    ''' expiry. iCount must lie within nudNumberDevices' Minimum..Maximum, or the Value setter
    ''' throws.
    ''' </summary>
    Public Sub HandheldSetupNumberDevicesChanged(ByVal iCount As Integer)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New HandheldSetupNumberDevicesChangedDelegate(AddressOf HandheldSetupNumberDevicesChanged), iCount)
            Return
        End If
        'Update the Number of devices
        m_bFormLoading = True
        nudNumberDevices.Value = iCount
        m_bFormLoading = False
    End Sub

    Public Delegate Sub ReaderSetupReceivedDelegate(ByVal rdr As Ralvaria.Models.ReaderData)
    ''' <summary>
    ''' The passed reader is not merged in; the whole list is reloaded from the API and the count
    ''' redrawn.
    ''' </summary>
    Public Sub ReaderSetupReceived(ByVal rdr As Ralvaria.Models.ReaderData)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New ReaderSetupReceivedDelegate(AddressOf ReaderSetupReceived), rdr)
            Return
        End If
        RefreshHandheldList()
        UpdateNumberOfHandhelds()
    End Sub

    ''' <summary>
    ''' Shows the controls for method 0, 1 or 2; any other value changes nothing.
    ''' </summary>
    Private Sub ShowSetupMethodOptions(ByVal iOption As Integer)
        Select Case iOption
            Case 0
                pnlDeviceInfo.Hide()
                pnlServerIPSelection.Hide()
                picQR.Hide()
                lblCurrentHandhelds.Hide()
                llServerSetup.Show()
                ' Methods 0 and 1 are both blocked by this same setting.
                If g_Settings.DisableLessSecureRegistration = True Then
                    lblSetupInstructions.Text = "Manual Device Registration is disabled from the settings." 'do not translate
                Else
                    lblSetupInstructions.Text = "Enter the IP Address on each device and an adminsitrator login and password." & vbCrLf & "or select a device setup method above!"
                End If
                lblSetupInstructions.BackColor = Color.Orange
            Case 1
                'Scanning to add new Handhelds setups is the least secure mode.  This is because without validating with the admin on server whether or not a handheld needs to be register via QR code we could have issues with people registering new readers that aren't supposed to be.
                'This way the admin has a set time that they are saying that they want to register new devices that come online.  If someone attempts to scan the QR code after the timeout has expired it won't work.

                'Show the Reader Status Window
                ShowReaderStatusForm()

                pnlDeviceInfo.Show()
                pnlServerIPSelection.Show()
                picQR.Show()
                lblCurrentHandhelds.Show()
                llServerSetup.Show()
                ' Rebuilding the URL list also rebuilds the QR code through the list's selection
                ' event.
                RefreshServerIPs()

                ' The panels shown above are hidden again here, so with this setting on, method 1
                ' shows only the disabled message.
                If g_Settings.DisableLessSecureRegistration = True Then
                    lblSetupInstructions.Text = "Manual Device Registration is disabled from the settings." 'do not translate
                    lblSetupInstructions.BackColor = Color.Orange
                    pnlDeviceInfo.Hide()
                    pnlServerIPSelection.Hide()
                    picQR.Hide()
                    lblCurrentHandhelds.Hide()
                Else
                    lblSetupInstructions.Text = "Set the number of devices you want to register. Then select an IP from the list below and scan that on each device and hit ""Connect""." 'do not translate
                    lblSetupInstructions.BackColor = Color.White
                End If


            Case 2
                'Show the Reader Status Window
                ShowReaderStatusForm()

                pnlDeviceInfo.Show()
                pnlServerIPSelection.Hide()
                picQR.Show()

                lblCurrentHandhelds.Show()
                llServerSetup.Hide()
                ' Reloads the handhelds for this method so lblCurrentHandhelds counts current
                ' data.
                RefreshHandheldList()
                lblSetupInstructions.Text = "Set the number of devices you want to create. Then scan the appropriate QR code from each device." 'do not translate
                lblSetupInstructions.BackColor = Color.White
        End Select
    End Sub
    ''' <summary>
    ''' Docks the reader status form beside the wizard at the same top and height: it checks whether
    ''' a point one status-form width past each edge lies on the wizard's screen, prefers the right
    ''' side, and leaves the form where it is if neither fits. With the wizard at X=100 and 600 wide
    ''' and a status form 400 wide, the probes are X=1100 and X=-300.
    ''' </summary>
    Private Sub ShowReaderStatusForm()
        XPE_ShowfrmReaderStatus()

        Dim iWidth = g_frmReaderStatus.Width
        Dim s1 = Screen.FromControl(Me)
        Dim s2 = Screen.FromPoint(New Point(Me.Location.X - iWidth, Me.Location.Y))
        Dim s3 = Screen.FromPoint(New Point(Me.Location.X + Me.Width + iWidth, Me.Location.Y))
        Dim bLeftMonitor As Boolean = (s2.DeviceName = s1.DeviceName)
        Dim bRightMonitor As Boolean = (s3.DeviceName = s1.DeviceName)
        If bRightMonitor Then
            g_frmReaderStatus.Top = Me.Top
            g_frmReaderStatus.Left = Me.Left + Me.Width
            g_frmReaderStatus.Height = Me.Height
        ElseIf bLeftMonitor Then
            g_frmReaderStatus.Top = Me.Top
            g_frmReaderStatus.Left = Me.Left - iWidth
            g_frmReaderStatus.Height = Me.Height
        End If
    End Sub

    ''' <summary>
    ''' Under method 1 each change also moves HandheldSetupRegistrationExpires to 24 hours from now
    ''' in UTC, restarting the registration window; settings are saved under any method.
    ''' </summary>
    Private Sub nudNumberDevices_ValueChanged(sender As Object, e As EventArgs) Handles nudNumberDevices.ValueChanged
        If m_bFormLoading = False Then
            If My.Settings.HandheldWizardSetupMethod = 1 Then
                g_Settings.HandheldSetupNumberDevices = nudNumberDevices.Value
                g_Settings.HandheldSetupRegistrationExpires = DateTime.Now.AddDays(1).ToUniversalTime()
                UpdateNumberOfHandhelds()
            End If
            'Save
            XPE_XPESettingsUpdated()
        End If
    End Sub

    Private Sub txtHandheldPrefixName_TextChanged(sender As Object, e As EventArgs) Handles txtHandheldPrefixName.TextChanged
        If m_bFormLoading = False Then
            g_Settings.HandheldSetupPrefixName = txtHandheldPrefixName.Text
            'Save
            XPE_XPESettingsUpdated()
        End If
    End Sub

    ''' <summary>
    ''' -1 is stored when nothing is selected. SelectedItem is typed Object, so its ID is resolved
    ''' at run time.
    ''' </summary>
    Private Sub cboDefaultReaderProfile_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboDefaultReaderProfile.SelectedIndexChanged
        If m_bFormLoading = False Then
            Dim iii As Integer = -1
            If cboDefaultReaderProfile.SelectedItem IsNot Nothing Then
                iii = CType(cboDefaultReaderProfile.SelectedItem.ID, Integer)
            End If
            g_Settings.HandheldSetupReaderProfileID = iii
            'Save
            XPE_XPESettingsUpdated()
        End If
    End Sub

    Private Sub chkAutoCreateDoors_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutoCreateDoors.CheckedChanged
        If m_bFormLoading = False Then
            g_Settings.HandheldSetupAutoCreateDoors = chkAutoCreateDoors.Checked
            'Save
            XPE_XPESettingsUpdated()
        End If
    End Sub

    ''' <summary>
    ''' The method goes to My.Settings rather than g_Settings and is saved at once, so the wizard
    ''' reopens on the same method.
    ''' </summary>
    Private Sub cboSetupMethod_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSetupMethod.SelectedIndexChanged
        If m_bFormLoading = False Then
            My.Settings.HandheldWizardSetupMethod = cboSetupMethod.SelectedIndex
            My.Settings.Save()
            ShowSetupMethodOptions(My.Settings.HandheldWizardSetupMethod)
        End If
    End Sub

    Private Sub lstServerIPs_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstServerIPs.SelectedIndexChanged

        'Get the Selected Text and update the QR Code
        If lstServerIPs.SelectedIndex >= 0 Then
            ' The item is one of the URL strings built by RefreshServerIPs.
            SetQRData(lstServerIPs.Items(lstServerIPs.SelectedIndex))
        End If

    End Sub
    ''' <summary>
    ''' Replaces picQR's image with a QR code of sData, disposing the old image first; empty data
    ''' hides the box. Error correction level Q lets about a quarter of the code be damaged and
    ''' still read, and GetGraphic(5) draws each module 5 pixels wide.
    ''' </summary>
    Private Sub SetQRData(ByVal sData As String)
        If picQR.Image IsNot Nothing Then
            picQR.Image.Dispose()
            picQR.Image = Nothing
        End If
        If String.IsNullOrEmpty(sData) Then
            picQR.Hide()
            Return
        End If
        Dim qrGenerator As New QRCoder.QRCodeGenerator()
        Dim qrCodeData = qrGenerator.CreateQrCode(sData, QRCoder.QRCodeGenerator.ECCLevel.Q)
        Dim qrCode = New QRCoder.QRCode(qrCodeData)
        Dim qrCodeImage = qrCode.GetGraphic(5)
        ' The bitmap is already returned, so the generator objects can be disposed.
        qrCode.Dispose()
        qrCodeData.Dispose()
        qrGenerator.Dispose()

        If picQR.Image IsNot Nothing Then
            picQR.Image.Dispose()
            picQR.Image = Nothing
        End If
        m_sQRData = sData
        picQR.Image = qrCodeImage
        ' If the enlarged view is open it is updated to follow; it gets a clone, so disposing
        ' picQR's image later does not affect it.
        If frmShowImage.Visible Then
            frmShowImage.ShowImage(picQR.Image.Clone(), m_sQRData) 'Do not translate
        End If

        picQR.Show()

    End Sub

    ''' <summary>
    ''' Opens the enlarged view with a copy of the current code and its text.
    ''' </summary>
    Private Sub picQR_Click(sender As Object, e As EventArgs) Handles picQR.Click
        If picQR.Image IsNot Nothing Then
            frmShowImage.ShowImage(picQR.Image.Clone(), m_sQRData) 'Do not translate
        End If
    End Sub
End Class
