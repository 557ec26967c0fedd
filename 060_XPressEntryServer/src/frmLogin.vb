' A modal login dialog that takes a user name and password, plus the service host and certificate
' options, and uses them to build the global API service client. ShowFormLogin stores a callback,
' shows the form and returns the outcome of the last attempt. Load fills the controls from
' My.Settings and disposes any existing client. Later edits to the host, identity and validation
' controls are saved to My.Settings as they happen, but only once m_bLoading is cleared, so the
' values loaded at startup don't cause saves. Errors are shown by covering the form with a red
' label for two seconds.
Imports System.Net
Imports Ralvaria.Utilities.modGeneral
Public Class frmLogin
    Inherits Ralvaria.Forms.frmRTLBase

    Delegate Sub LoginCallbackDelegate(bLoggedin As Boolean)
    ''' <summary>
    ''' Called after every login attempt, with the result of that attempt, whether it succeeded or
    ''' failed.
    ''' </summary>
    Private loginCallback As LoginCallbackDelegate = Nothing
    ''' <summary>
    ''' ShowFormLogin returns this as Int32, and VB converts True to -1 and False to 0.
    ''' </summary>
    Private result As Boolean = False
    ''' <summary>
    ''' The TextChanged and CheckedChanged handlers fire while Load fills the controls; this flag
    ''' keeps them from saving settings during that time.
    ''' </summary>
    Private m_bLoading As Boolean = True
    ''' <summary>
    ''' Snapshots taken in Load, compared with My.Settings after a successful login to see whether
    ''' any service setting changed during the dialog.
    ''' </summary>
    Private m_sInitialSynchronizerMachineName As String = ""
    Private m_sInitialServiceCertificateIdentity As String = ""
    Private m_sInitialValidateServiceCertificate As String = ""
    ''' <summary>
    ''' Set by a host edit and read in LostFocus, so the DNS lookup runs only after the host has
    ''' been edited.
    ''' </summary>
    Private m_bHostNameChanged As Boolean = False

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ApplyRTL()
    End Sub

    Public Function ShowFormLogin(cbLogin As LoginCallbackDelegate) As Int32
        ' Set before ShowDialog so the Load event runs with the settings handlers held off.
        m_bLoading = True
        loginCallback = cbLogin
        ShowDialog()
        Return result
    End Function

    Private Sub frmLogin_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        txtPassword.Text = ""
        txtUserName.Text = ""
        m_sInitialSynchronizerMachineName = My.Settings.SynchronizerMachineName
        m_sInitialServiceCertificateIdentity = My.Settings.ServiceCertificateIdentity
        ' The Boolean setting is stored as a String here and turned back with CBool in
        ' AttemptLogin.
        m_sInitialValidateServiceCertificate = CStr(My.Settings.ValidateServiceCertificate)
        txtServiceHost.Text = My.Settings.SynchronizerMachineName
        txtServiceIdentity.Text = My.Settings.ServiceCertificateIdentity
        chkValidateServiceIdentity.Checked = My.Settings.ValidateServiceCertificate
        chkAdvancedOptions.Checked = False
        ' Drops any client from an earlier session. If Dispose throws, the exception is ignored
        ' and the reference is not set to Nothing.
        If g_cXPEAPIServiceClient IsNot Nothing Then
            Try
                g_cXPEAPIServiceClient.Dispose()
                g_cXPEAPIServiceClient = Nothing
            Catch ex As Exception
            End Try
        End If

        BringToFront()
        Activate()
        ' Reset so that closing the dialog without a successful login makes ShowFormLogin return
        ' 0.
        result = False
        m_bLoading = False
        txtUserName.Focus()
    End Sub
    Private Function AttemptLogin() As Boolean
        Dim sErrorMessage As String = ""
        ' On failure, sErrorMessage becomes the detail text in FlashError. It is also passed on to
        ' the INI call below.
        result = CreateOrUpdateXPEAPIServiceClient(txtServiceHost.Text, txtUserName.Text, txtPassword.Text, chkValidateServiceIdentity.Checked, txtServiceIdentity.Text, sErrorMessage, False)
        If loginCallback IsNot Nothing Then
            loginCallback(result)
        End If

        If result Then
            txtUserName.Focus()
            ' The first argument is True if any of the three service settings differs from its
            ' Load snapshot. For example, editing the host from one name to another makes it True
            ' even when the other two settings are unchanged.
            CreateAndSaveGlobalINIIfNotExists((m_sInitialSynchronizerMachineName <> My.Settings.SynchronizerMachineName Or
                                               m_sInitialServiceCertificateIdentity <> My.Settings.ServiceCertificateIdentity Or
                                               CBool(m_sInitialValidateServiceCertificate) <> My.Settings.ValidateServiceCertificate), GetGlobalINIText(), sErrorMessage)
            ' Closing ends ShowDialog, so ShowFormLogin returns with result still True.
            Close()
        Else
            FlashError("Invalid login!", sErrorMessage)
        End If
        Return result
    End Function
    ''' <summary>
    ''' The password is checked first, so when only the user name is blank the user-name message is
    ''' shown. Callers skip this check when both fields are blank.
    ''' </summary>
    Private Function UsernamePasswordFilled() As Boolean
        Dim bFilled As Boolean = False
        If txtPassword.Text = "" Then
            FlashError("Password can not be empty!", "")
            txtPassword.Focus()
        ElseIf txtUserName.Text = "" Then
            FlashError("User name can not be empty!", "")
            txtUserName.Focus()
        Else
            bFilled = True
        End If
        Return bFilled
    End Function

    Private Sub FlashError(sText As String, sFullInfo As String)
        ' With no detail text, the short message is used for both the label and the error text
        ' box.
        If sFullInfo = "" Then
            sFullInfo = sText
        End If
        Text = sText
        txtErrorMessage.Text = sFullInfo
        lblError.Text = sFullInfo
        lblError.TextAlign = ContentAlignment.MiddleCenter
        lblError.Location = New Point(0, 0)
        lblError.Height = Height
        lblError.Width = Width
        lblError.BringToFront()
        lblError.Show()
        lblError.BackColor = Color.Red
        ' The Update calls force the label to paint now, because the Sleep below blocks the UI
        ' thread and no paint messages are handled during it.
        lblError.Update()
        Update()
        Threading.Thread.Sleep(2000)
        Text = "Log In"
        lblError.Hide()
        BackColor = Color.FromKnownColor(KnownColor.Control)
    End Sub

    Private Sub txtPassword_GotFocus(sender As System.Object, e As System.EventArgs) Handles txtPassword.GotFocus
        txtPassword.SelectAll()
    End Sub

    Private Sub txtUserName_GotFocus(sender As System.Object, e As System.EventArgs) Handles txtUserName.GotFocus
        txtUserName.SelectAll()
    End Sub

    ''' <summary>
    ''' Enter in the password box logs in; Enter in the user-name box moves on to the password
    ''' box (txtUserName_KeyPress below).
    ''' </summary>
    Private Sub txtPassword_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtPassword.KeyPress
        If e.KeyChar = ChrW(Keys.Enter) Then
            ' When both fields are blank, the login is attempted with empty credentials; otherwise
            ' both must be filled. Setting Handled stops the Enter key from going on to the text
            ' box.
            If ((txtPassword.Text = "") AndAlso (txtUserName.Text = "")) OrElse UsernamePasswordFilled() Then
                AttemptLogin()
            End If
            e.Handled = True
        End If
    End Sub
    Private Sub txtUserName_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtUserName.KeyPress
        If e.KeyChar = ChrW(Keys.Enter) Then
            txtPassword.Focus()
            e.Handled = True
        End If
    End Sub

    Private Sub btnLogin_Click(sender As System.Object, e As System.EventArgs) Handles btnLogin.Click
        If ((txtPassword.Text = "") AndAlso (txtUserName.Text = "")) OrElse UsernamePasswordFilled() Then
            AttemptLogin()
        End If
    End Sub

    Private Sub chkAdvancedOptions_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkAdvancedOptions.CheckedChanged
        grbAdvancedOptions.Visible = chkAdvancedOptions.Checked
        If chkAdvancedOptions.Checked Then
            ' The height grows by 1.5 and shrinks by dividing, so 200 becomes 300 and then 200
            ' again.
            Height = CInt(Height * 1.5)
        Else
            Height = CInt(Height / 1.5)
        End If
    End Sub
    Private Sub txtServiceIdentity_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtServiceIdentity.TextChanged
        If Not m_bLoading Then
            ' Saved on every keystroke once loading has finished.
            My.Settings.ServiceCertificateIdentity = txtServiceIdentity.Text
            My.Settings.Save()
        End If
    End Sub

    Private Sub chkValidateServiceIdentity_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkValidateServiceIdentity.CheckedChanged
        If Not m_bLoading Then
            My.Settings.ValidateServiceCertificate = chkValidateServiceIdentity.Checked
            My.Settings.Save()
        End If
    End Sub
    Private Sub txtServiceHost_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtServiceHost.TextChanged
        If Not m_bLoading Then
            ' Only the name is saved here; the local or remote choice is made when the box loses
            ' focus.
            My.Settings.SynchronizerMachineName = txtServiceHost.Text
            m_bHostNameChanged = True
            My.Settings.Save()
        End If
    End Sub

    Private Sub txtServiceHost_LostFocus(sender As Object, e As EventArgs) Handles txtServiceHost.LostFocus
        If Not m_bLoading AndAlso m_bHostNameChanged Then
            Try
                'Get the IP Addresses
                Dim bIsLocalIP As Boolean = False
                ' The host counts as local if any address it resolves to is a loopback address or
                ' equals one of this machine's own addresses.
                Dim ipHostInfo As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName())
                For Each myIpAddr As IPAddress In Dns.GetHostEntry(txtServiceHost.Text).AddressList
                    Dim bAddressFound As Boolean = False
                    For Each machineIP As IPAddress In ipHostInfo.AddressList
                        If machineIP.Equals(myIpAddr) Then
                            bAddressFound = True
                            Exit For
                        End If
                    Next

                    'Test if it Matches the LocalHost
                    If (IPAddress.IsLoopback(myIpAddr) OrElse bAddressFound) Then
                        bIsLocalIP = True
                    End If
                Next

                'Validate
                If (bIsLocalIP) Then
                    ' A local host uses the local service; any other the remote one.
                    My.Settings.SynchronizerMethod = APIServicesState.RunningInService
                Else
                    ' SynchronizerMethod is changed only when the lookup succeeds. If the host
                    ' can't be resolved, the Catch shows the error and the setting stays as it
                    ' was.
                    My.Settings.SynchronizerMethod = APIServicesState.RunningRemotely
                End If

                '------------ Save -----------
                My.Settings.Save()
            Catch ex As Exception
                'If Server is Offline give warning only
                FlashError("Error Looking up Host.", GetExceptionText(ex, 25))
            End Try
        End If
    End Sub

    Private Sub txtServiceHost_DoubleClick(sender As Object, e As MouseEventArgs) Handles txtServiceHost.DoubleClick
        ' Double-clicking switches the box between locked and editable, and the ButtonFace
        ' background marks the locked state.
        txtServiceHost.ReadOnly = Not txtServiceHost.ReadOnly
        If txtServiceHost.ReadOnly Then
            txtServiceHost.BackColor = SystemColors.ButtonFace
        Else
            txtServiceHost.BackColor = Control.DefaultBackColor
        End If
    End Sub

    '-------- Show/Hide ErrorMessage --------
    Private Sub ShowErrorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowErrorToolStripMenuItem.Click
        ' Shows the full error text box on top of the form.
        txtErrorMessage.Show()
        txtErrorMessage.BringToFront()
    End Sub
    Private Sub ShowFormToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowFormToolStripMenuItem.Click
        ' Hides the error text box so the login controls are visible again.
        txtErrorMessage.Hide()
        txtErrorMessage.BringToFront()
    End Sub
End Class
