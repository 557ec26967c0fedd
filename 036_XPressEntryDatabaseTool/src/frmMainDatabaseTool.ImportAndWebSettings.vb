' Runs several settings tabs of the main database tool form, along with import and event-log
' helpers. The web install path moves from the path box into TestPathAndOpen, which builds the env
' helper m_cENV and then fills the env grid and the Nginx controls. The Set buttons either write
' the env file or build nginx.conf from template files, then restart the web services. m_bEnvDirty
' and m_bNginxDirty track unsaved edits, and the loading flags m_bLoadingEnv and m_bLoadingNginx
' stop control changes made in code from counting as edits. The certificate tab copies values
' between g_Settings and its controls, binds SSL certificates to ports and stores where the
' service certificate is found.
Imports Newtonsoft.Json
Imports Ralvaria.Forms
Imports Ralvaria.Utilities
Imports Ralvaria.Models
Imports System.Data.SqlClient
Imports DataAccessBase
Imports Ralvaria
Imports System.IO
Imports System.Net
Imports System.Threading
Imports Ralvaria.DatabaseSync
Imports System.Security.Cryptography.X509Certificates
Imports Ralvaria.Certificates

Partial Public Class frmMainDatabaseTool
    Inherits System.Windows.Forms.Form


#Region "AutoSizeEventLogColumns"
    ''' <summary>
    ''' Sizes the event log list: the first two columns fit their content, and the info column fits
    ''' its longest entry. Nothing is resized while the form is still loading.
    ''' </summary>
    Private Sub AutoResizeLsvEventColumns()
        'Auto size first 2 columns
        If Not m_bFormLoading Then
            'AutoResize all columns
            lsvEventLog.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)
            'Get the width of the remaining space
            Dim nTotalListViewColumnWidth As Integer = 0
            ' Fits columns 0 and 1 to their content and adds up their widths.
            For i = 0 To 1
                lsvEventLog.AutoResizeColumn(i, ColumnHeaderAutoResizeStyle.ColumnContent)
                nTotalListViewColumnWidth += lsvEventLog.Columns(i).Width
            Next
            Dim nScrollBarWidth As Integer = 24
            Dim nRemainingSpace = lsvEventLog.Width - nTotalListViewColumnWidth - nScrollBarWidth
            ' In WinForms, a column width of -1 means fit to the longest item in that column.
            lsvEventLog.Columns(chInfo.Index).Width = -1
        End If
    End Sub
#End Region

#Region "Load Import / Export Data"

    ''' <summary>
    ''' Reuses one import form for the whole session. A new one is created only when none exists or
    ''' the last one was closed, because closing a form opened with Show disposes it.
    ''' </summary>
    Public Sub loadSQLImport()
        If m_frmImportExportData Is Nothing OrElse m_frmImportExportData.IsDisposed Then
            m_frmImportExportData = New frmImportExportData()
        End If
        m_frmImportExportData.TopLevel = True
        ' Opens the import view with all three arguments left as Nothing, so it starts with no
        ' preset values.
        m_frmImportExportData.LoadSQLImport(Nothing, Nothing, Nothing)
        m_frmImportExportData.Show()
    End Sub

    Private Sub SQLImportToolToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SQLImportToolToolStripMenuItem.Click
        loadSQLImport()
    End Sub

#End Region

#Region "XPE Web Settings"

    ''' <summary>
    ''' Fills the web tab from g_Settings. A bad install path turns the service panel to the BAD
    ''' state and shows the error in both status labels.
    ''' </summary>
    Private Sub LoadWebTab()
        txtXPEWebPath.Text = g_Settings.XPressEntryWebPath
        Dim sErr As String = ""
        If Not TestPathAndOpen(sErr) Then
            SetPanelState(pnlWebServiceIsRunning, PanelState.BAD)
            lblWebViewStatus.Text = sErr
            lblWebPathError.Text = sErr
        End If
        ' When TestPathAndOpen succeeded, LoadNginxConfig has already set these same values. A
        ' change event only fires where a value differs from what the control already holds.
        chkAllowHttp.Checked = g_Settings.NginxAllowHttp
        nudHTTPPort.Value = g_Settings.NginxHttpPort
        chkUseHttps.Checked = g_Settings.NginxUseHttps
        nudSSLPort.Value = g_Settings.NginxHttpsPort
        txtNginxCertificatePath.Text = g_Settings.NginxCertificatePath
        txtNginxCertificateKeyPath.Text = g_Settings.NginxCertificateKeyPath
        ' Called directly to sync the HTTPS controls' visibility, because setting Checked to a
        ' value it already has raises no CheckedChanged event.
        chkUseHttps_CheckedChanged(Nothing, Nothing)
    End Sub

    Private Sub btnBrowseEnv_Click(sender As Object, e As EventArgs) Handles btnBrowseEnv.Click
        Dim oFBD As New FolderBrowserDialog
        oFBD.Description = "Please select the install location of XPressEntry Web"
        oFBD.ShowNewFolderButton = False
        If oFBD.ShowDialog <> DialogResult.OK Then
            Exit Sub
        End If
        ' The new folder is loaded at once: TestPathAndOpen clears the grid, rebuilds m_cENV and
        ' saves the path into g_Settings.
        txtXPEWebPath.Text = oFBD.SelectedPath
        Dim sErr As String = ""
        If Not TestPathAndOpen(sErr) Then
            lblWebPathError.Text = sErr
        End If
    End Sub
    Private Sub btnReadEnv_Click(sender As Object, e As EventArgs) Handles btnReloadEnv.Click
        Dim sErr As String = ""
        If Not TestPathAndOpen(sErr) Then
            lblWebPathError.Text = sErr
        End If
    End Sub
    ''' <summary>
    ''' Clears the dirty state first and then rereads the env file, so any edits made in the grid
    ''' are dropped.
    ''' </summary>
    Private Sub btnCancelEnv_Click(sender As Object, e As EventArgs) Handles btnCancelEnv.Click
        EnvDirty(False)
        Dim sErr As String = ""
        If Not TestPathAndOpen(sErr) Then
            lblWebPathError.Text = sErr
        End If
    End Sub
    ''' <summary>
    ''' Writes every grid row back to the env file as a key/value pair, using the key column and the
    ''' value column.
    ''' </summary>
    Private Sub btnSetEnv_Click(sender As Object, e As EventArgs) Handles btnSetEnv.Click
        If m_cENV Is Nothing Then
            MsgBox("No ENV file loaded")
            Return
        End If
        Dim lsKVPairs As New List(Of KeyValuePair(Of String, String))
        For Each r As DataGridViewRow In dgvEnv.Rows
            Dim sKey As String = CStr(r.Cells(0).Value)
            Dim sValue As String = CStr(r.Cells(1).Value)
            lsKVPairs.Add(New KeyValuePair(Of String, String)(sKey, sValue))
        Next
        Dim sErr As String = ""
        ' On success, UpdateEnvDatabase runs after the grid values are written. Its database keys
        ' come from the current SQL connection settings, so they overwrite any database values
        ' typed into the grid.
        If Not m_cENV.SetENVValues(lsKVPairs, sErr, False, True) Then
            MsgBox("Failed to set ENV:  " & sErr)
        Else
            EnvDirty(False)
            UpdateEnvDatabase(False)
            RestartWebServices()
        End If
        ' The env and Nginx views are reloaded whether or not the write succeeded, so the grid
        ' always matches the file.
        If Not TestPathAndOpen(sErr) Then
            lblWebPathError.Text = sErr
        End If
    End Sub

    Private Sub btnSetNginx_Click(sender As Object, e As EventArgs) Handles btnSetNginx.Click
        SetNginxConfig()
    End Sub
    ''' <summary>
    ''' Drops unsaved Nginx edits by reloading the controls from g_Settings, which holds the last
    ''' values that were set.
    ''' </summary>
    Private Sub btnCancelNginx_Click(sender As Object, e As EventArgs) Handles btnCancelNginx.Click
        NginxDirty(False)
        LoadNginxConfig()
    End Sub
    Private Sub dgvEnv_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgvEnv.CellValueChanged
        EnvDirty(True)
    End Sub
    ''' <summary>
    ''' The certificate button, the SSL port and both certificate path boxes are shown only while
    ''' HTTPS is checked.
    ''' </summary>
    Private Sub chkUseHttps_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseHttps.CheckedChanged
        btnSetNginxCertificate.Visible = chkUseHttps.Checked
        lblSSLPort.Visible = chkUseHttps.Checked
        nudSSLPort.Visible = chkUseHttps.Checked
        txtNginxCertificatePath.Visible = chkUseHttps.Checked
        txtNginxCertificateKeyPath.Visible = chkUseHttps.Checked
    End Sub
    ''' <summary>
    ''' Runs alongside the handler above on chkUseHttps changes. NginxDirty ignores these events
    ''' while m_bLoadingNginx is set.
    ''' </summary>
    Private Sub NginxDirtyHandler() Handles chkUseHttps.CheckedChanged, nudSSLPort.ValueChanged, nudHTTPPort.ValueChanged, chkAllowHttp.CheckedChanged
        NginxDirty(True)
    End Sub
    ''' <summary>
    ''' Returns True only when the folder exists and both the env load and the Nginx load finish
    ''' without an exception. Any exception becomes text in sErr.
    ''' </summary>
    Private Function TestPathAndOpen(ByRef sErr As String) As Boolean
        TestPathAndOpen = False
        MakeSurePathIsFormatted()
        Try
            If Not Directory.Exists(txtXPEWebPath.Text) Then
                sErr = "Web Install Folder Does Not Exist: " & txtXPEWebPath.Text
                Return False
            Else
                ' Order matters: the grid is cleared and m_cENV is rebuilt for the new folder
                ' before LoadEnv reads from it. The path is saved into g_Settings before
                ' LoadNginxConfig and SetNginxConfig build paths from it.
                dgvEnv.Rows.Clear()
                m_cENV = New cWebEnvHelpers(txtXPEWebPath.Text)
                g_Settings.XPressEntryWebPath = txtXPEWebPath.Text
                LoadEnv()
                LoadNginxConfig() 'reads txtXPEWebPath and loads 
                TestPathAndOpen = True
            End If
        Catch ex As Exception
            sErr = GetExceptionText(ex, 25)
        End Try
    End Function
    Private Sub MakeSurePathIsFormatted()
        ' Makes sure the path ends in a backslash so that relative parts such as www\public can be
        ' appended directly. For example, C:\web becomes C:\web\, and C:\web\ stays as it is.
        txtXPEWebPath.Text = IIf(txtXPEWebPath.Text.EndsWith("\"), txtXPEWebPath.Text, txtXPEWebPath.Text & "\")
    End Sub
    ''' <summary>
    ''' Fills the grid only with env keys that appear in m_asENVKeysNeeded; any other keys in the
    ''' file are not shown. m_bLoadingEnv is set during the fill so that each Rows.Add does not mark
    ''' the env as dirty through CellValueChanged.
    ''' </summary>
    Private Sub LoadEnv()
        If m_cENV Is Nothing = True Then Exit Sub
        m_bLoadingEnv = True
        dgvEnv.Rows.Clear()
        MakeSurePathIsFormatted()
        Try
            Dim sErr As String = ""
            Dim lsKVPairs As List(Of KeyValuePair(Of String, String)) = m_cENV.GetENVKVPairs(sErr)
            If lsKVPairs IsNot Nothing Then
                For Each kvp In lsKVPairs
                    If (Array.Exists(m_asENVKeysNeeded, Function(x) x = kvp.Key)) Then
                        dgvEnv.Rows.Add(kvp.Key, kvp.Value)
                    End If
                Next
            Else
                MsgBox("Failed to load ENV: " & sErr)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        m_bLoadingEnv = False
    End Sub

    ''' <summary>
    ''' Copies the tool's current SQL connection into the env database keys. With server SQL1 and
    ''' instance INST, DB_HOST becomes SQL1\INST; with a blank instance it is just SQL1.
    ''' </summary>
    Private Sub UpdateEnvDatabase(Optional ByRef bDataChanged As Boolean = False)
        If m_cENV Is Nothing Then Exit Sub
        Dim sServer As String = sServerName & IIf(String.IsNullOrWhiteSpace(sServerInstance), "", "\" & sServerInstance)
        Dim sUserName = ""
        Dim sPass As String = ""
        ' With Windows authentication, the username and password keys are written as empty
        ' strings.
        If bServerWinAuth = False Then
            sUserName = sServerUserName
            sPass = sServerPassword
        End If
        Dim lsKVP As New List(Of KeyValuePair(Of String, String))
        lsKVP.Add(New KeyValuePair(Of String, String)("DB_HOST", sServer))
        lsKVP.Add(New KeyValuePair(Of String, String)("DB_CONNECTION", DB_CONNECTION_TYPE))
        lsKVP.Add(New KeyValuePair(Of String, String)("DB_PORT", sPort))
        ' The database name is written inside double quotes.
        lsKVP.Add(New KeyValuePair(Of String, String)("DB_DATABASE", """" & sServerDatabase & """"))
        lsKVP.Add(New KeyValuePair(Of String, String)("DB_USERNAME", sUserName))
        lsKVP.Add(New KeyValuePair(Of String, String)("DB_PASSWORD", sPass))
        Dim sErr = ""
        If Not m_cENV.SetENVValues(lsKVP, sErr, bDataChanged, m_bDbChanged) Then
            MsgBox("Failed to set Database in the ENV")
        End If
        m_bDbChanged = False 'dont know why i need this
    End Sub

    ''' <summary>
    ''' Passes the service host name, ports and SSL flag from g_Settings to the env helper.
    ''' bDataChanged is passed ByRef so the caller can find out whether anything changed.
    ''' </summary>
    Private Sub SetEnvXPEWebServerSettings(ByRef bDataChanged As Boolean)
        If m_cENV Is Nothing Or g_Settings Is Nothing Then Exit Sub
        Dim sError As String = ""
        If Not m_cENV.SetServiceHostName(g_Settings.ServerHostName, g_Settings.ServerPort, g_Settings.ServerSSLPort, g_Settings.SSLEnabled, sError, bDataChanged) Then
            MsgBox(sError)
        End If
    End Sub

    ''' <summary>
    ''' Builds nginx.conf from template files in the Nginx folder next to the executable. It picks
    ''' one HTTP block and an optional SSL block, fills in their placeholders, writes the result
    ''' into the web install and restarts the services.
    ''' </summary>
    Private Sub SetNginxConfig()
        If m_cENV Is Nothing Then
            Exit Sub
        End If
        Try
            ' g_Settings is updated from the controls before any file is read, so the values are
            ' saved to settings even if building the config fails later.
            g_Settings.NginxAllowHttp = chkAllowHttp.Checked
            g_Settings.NginxHttpPort = nudHTTPPort.Value
            g_Settings.NginxUseHttps = chkUseHttps.Checked
            g_Settings.NginxHttpsPort = nudSSLPort.Value
            g_Settings.NginxCertificatePath = txtNginxCertificatePath.Text
            g_Settings.NginxCertificateKeyPath = txtNginxCertificateKeyPath.Text

            'Read the contents of the nginx-base.conf config 
            Dim sFilePath = GetApplicationExecutablePath() & "Nginx\nginx-base.conf"
            Dim sSelectedBlock As String = ""
            Dim sSSLBlock As String = ""
            Dim nHTTPPort As Integer = nudHTTPPort.Value
            Dim nHTTPsPort As Integer = nudSSLPort.Value

            'SELECT HTTP BLOCK
            If (chkAllowHttp.Checked = True) Or (chkUseHttps.Checked = False) Then
                'HTTP Access is allowed for DEV environments or direct access
                sSelectedBlock = GetApplicationExecutablePath() & "Nginx\nginx-http-partial.conf"
            Else
                'Block regular HTTP and redirect to HTTPS for Public hosting
                sSelectedBlock = GetApplicationExecutablePath() & "Nginx\nginx-http-forward-partial.conf"
            End If

            'SET SSL BLOCK IF SSL IS ENABLED
            If chkUseHttps.Checked Then
                sSSLBlock = GetApplicationExecutablePath() & "Nginx\nginx-ssl-partial.conf"
            Else
                sSSLBlock = ""
            End If

            Dim sNginx = System.IO.File.ReadAllText(sFilePath)
            Dim sHttpBlock = System.IO.File.ReadAllText(sSelectedBlock)
            Dim sHttpsBlock = ""
            ' With HTTPS off, the SSL block stays an empty string, so the HTTPS_BLOCK placeholder
            ' is replaced with nothing and no SSL server is written.
            If Not String.IsNullOrEmpty(sSSLBlock) Then
                sHttpsBlock = System.IO.File.ReadAllText(sSSLBlock)
            End If
            'Replace the ports in the partial config blocks 
            sHttpBlock = sHttpBlock.Replace("{{HTTP_PORT}}", nHTTPPort.ToString)
            ' For example, an HTTPS port of 443 turns {{HTTPS_PORT}} into 443 inside the SSL
            ' block.
            sHttpsBlock = sHttpsBlock.Replace("{{HTTPS_PORT}}", nHTTPsPort.ToString)

            ' The port placeholders are filled in the partial blocks before the blocks go into the
            ' base config, because the base config is only searched for its own placeholders.
            sNginx = sNginx.Replace("{{HTTP_BLOCK}}", sHttpBlock)
            sNginx = sNginx.Replace("{{HTTPS_BLOCK}}", sHttpsBlock)
            'Now change the server name in the base config
            sNginx = sNginx.Replace("{{SERVER_NAME}}", CStr(m_cENV.GetENVValueFromKey("CENTRAL_DOMAIN")))
            'Replace the root path in the base config
            sNginx = sNginx.Replace("{{ROOT_PATH}}", FormatPathForNginx(g_Settings.XPressEntryWebPath & "www\public"))
            'Replace the certificate path in the base config
            sNginx = sNginx.Replace("{{SSL_CERTIFICATE}}", FormatPathForNginx(g_Settings.NginxCertificatePath))
            sNginx = sNginx.Replace("{{SSL_CERTIFICATE_KEY}}", FormatPathForNginx(g_Settings.NginxCertificateKeyPath))
            'Now save the new config to the \nginx\conf\nginx.conf file in g_Settings.XPressEntryWebPath
            IO.File.WriteAllText(g_Settings.XPressEntryWebPath & "nginx\conf\nginx.conf", sNginx)
            ' The dirty flag is cleared and services are restarted only after the file was
            ' written; any earlier exception skips both.
            NginxDirty(False)
            RestartWebServices()
        Catch ex As Exception
            MsgBox("Failed to update the nginx config: " & ex.Message)
        End Try
        ' Runs on success and on failure, so the controls show the values held in g_Settings and
        ' the certificate paths are checked again.
        LoadNginxConfig()
    End Sub

    ''' <summary>
    ''' Stops the web services through the stop button's handler, waits 200 ms, then starts them
    ''' again.
    ''' </summary>
    Private Sub RestartWebServices()
        btnStopWebViewService_Click(Nothing, Nothing)
        Thread.Sleep(200)
        StartWebServices()
    End Sub

    ''' <summary>
    ''' m_bLoadingNginx stays set while the controls are filled, so the change handlers do not mark
    ''' the Nginx settings as dirty.
    ''' </summary>
    Private Sub LoadNginxConfig()
        m_bLoadingNginx = True


        If g_Settings IsNot Nothing Then
            chkAllowHttp.Checked = g_Settings.NginxAllowHttp
            nudHTTPPort.Value = g_Settings.NginxHttpPort
            chkUseHttps.Checked = g_Settings.NginxUseHttps
            nudSSLPort.Value = g_Settings.NginxHttpsPort
            txtNginxCertificatePath.Text = g_Settings.NginxCertificatePath
            txtNginxCertificateKeyPath.Text = g_Settings.NginxCertificateKeyPath
            ValidateCertPath(txtNginxCertificatePath)
            ValidateCertPath(txtNginxCertificateKeyPath)
        End If

        m_bLoadingNginx = False
    End Sub

    ''' <summary>
    ''' Replaces a certificate path that does not point to an existing file with a prompt text. An
    ''' empty path also gets the prompt, because File.Exists returns False for it.
    ''' </summary>
    Private Sub ValidateCertPath(t As TextBox)
        If t.Text Is Nothing Then Exit Sub
        If IO.File.Exists(t.Text) = False Then
            t.Text = "File not found.  Please set SSL cert again"
        End If
    End Sub

    Private Sub btnSetNginxCertificate_Click(sender As Object, e As EventArgs) Handles btnSetNginxCertificate.Click

        ' The dialog starts from the stored service-certificate lookup settings.
        Dim storeLocation As StoreLocation = CType(g_Settings.ServiceCertStoreLocation, StoreLocation)
        Dim storeName As StoreName = CType(g_Settings.ServiceCertStoreName, StoreName)
        Dim x509FindType As X509FindType = CType(g_Settings.ServiceCertX509FindType, X509FindType)
        Dim sFindValue As String = g_Settings.ServiceCertFindValue
        Dim certificate As X509Certificate2 = Nothing
        Dim frmCert As New frmSetupSSLCertificate
        Dim res As DialogResult = frmCert.ShowSetupSSLCertificateDialog(storeLocation, storeName, x509FindType, sFindValue, certificate)

        'SET NEW SERVICE CERT FOR HTTPS WEBSOCKETS
        If res = DialogResult.OK Then
            'Export location for the certificate files used by nginx
            Dim export As String = g_Settings.XPressEntryWebPath & "nginx\ssl\"

            'CREATE THE NEW EXPORT DIRECTORY IN THE NGINX/SSL AREA
            Directory.CreateDirectory(export)
            ' Runs the export script from the Scripts folder next to the executable, with no
            ' window and with both output streams redirected.
            Dim scriptPath As String = $"-ExecutionPolicy Bypass -File ""{GetApplicationExecutablePath()}/Scripts/ExportServiceCert.ps1"""
            Dim psi As New ProcessStartInfo("powershell.exe", scriptPath) With {
                .CreateNoWindow = True,
                .UseShellExecute = False,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True
            }
            Dim error_msg As String = ""
            Dim bError = False
            Try
                Using oProcess As New Process()
                    oProcess.StartInfo = psi
                    oProcess.Start()
                    ' Standard error is read asynchronously while standard output is read to the
                    ' end. If both pipes were read one after the other, the process could block on
                    ' a full buffer.
                    Dim errorsTask = oProcess.StandardError.ReadToEndAsync()
                    Dim results As String = oProcess.StandardOutput.ReadToEnd()
                    oProcess.WaitForExit() ' Wait for the script to complete
                    Dim errors = errorsTask.Result
                    ' Any text at all on standard error counts as a failed export.
                    If Not String.IsNullOrEmpty(errors) Then
                        error_msg = "Error running script: " + errors
                        bError = True
                    End If
                End Using
            Catch ex As Exception
                error_msg = "Fatal error running script: " + ex.Message
                bError = True
            End Try

            If Not bError Then
                'Update the fields for this specific script to nginx ONLY
                txtNginxCertificatePath.Text = export & "xpressentry.local.crt"
                txtNginxCertificateKeyPath.Text = export & "xpressentry.local.key"
                NginxDirty(True)
            Else
                MsgBox(error_msg)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Does nothing while m_bLoadingEnv is set. Otherwise, a dirty state enables Set and Cancel,
    ''' disables Reload, and shows both highlight labels.
    ''' </summary>
    Private Sub EnvDirty(bDirty As Boolean)
        If m_bLoadingEnv Then Exit Sub
        m_bEnvDirty = bDirty
        lblHighlightSetEnv.Visible = bDirty
        lblHighlightCancelEnv.Visible = bDirty
        btnReloadEnv.Enabled = Not bDirty 'Disbled when we set or cancel, so if you Cancel you must click reload
        btnSetEnv.Enabled = bDirty
        btnCancelEnv.Enabled = bDirty
        ' Browse is enabled only when neither the env nor the Nginx settings have unsaved edits,
        ' because a new path reloads both and would drop those edits.
        btnBrowseEnv.Enabled = Not m_bNginxDirty And Not m_bEnvDirty 'cant change path if a setting is dirty
    End Sub
    ''' <summary>
    ''' Works the same way as EnvDirty, but for the Nginx buttons, and is guarded by
    ''' m_bLoadingNginx.
    ''' </summary>
    Private Sub NginxDirty(bDirty As Boolean)
        If m_bLoadingNginx Then Exit Sub
        m_bNginxDirty = bDirty
        lblHighlightSetNginx.Visible = bDirty
        lblHighlightCancelNginx.Visible = bDirty
        btnSetNginx.Enabled = bDirty
        btnCancelNginx.Enabled = bDirty
        btnBrowseEnv.Enabled = Not m_bNginxDirty And Not m_bEnvDirty 'cant change path if a setting is dirty
    End Sub

    ''' <summary>
    ''' Returns False when m_cENV is missing or the env cannot be read. Otherwise it checks each key
    ''' present in the file that is also listed in m_asENVKeysRequired, adds every such key with an
    ''' empty value to lsKeysNotFilled and returns False if there was one. A required key that is
    ''' missing from the file entirely is not reported.
    ''' </summary>
    Private Function VerifyWebViewConfig(Optional ByRef lsKeysNotFilled As List(Of String) = Nothing) As Boolean
        If m_cENV Is Nothing Then Exit Function
        Dim bOK = True
        Dim sErr As String = ""
        Dim lsKVPairs As List(Of KeyValuePair(Of String, String)) = m_cENV.GetENVKVPairs(sErr)
        If lsKVPairs Is Nothing Then Return False
        For Each kvp In lsKVPairs
            If Array.Exists(m_asENVKeysRequired, Function(x) x = kvp.Key) Then
                If String.IsNullOrEmpty(kvp.Value) Then
                    lsKeysNotFilled.Add(kvp.Key)
                    bOK = False
                End If
            End If
        Next
        Return bOK
    End Function

    ''' <summary>
    ''' Turns every backslash into a forward slash except the first one. For example,
    ''' C:\web\www\public becomes C:\web/www/public: i is 2, all the slashes are swapped, and then
    ''' position 2 gets a backslash back.
    ''' </summary>
    Private Function FormatPathForNginx(s As String) As String
        Dim i As Integer = s.IndexOf("\")
        If i = -1 Then Return s
        Dim sR As String = s.Replace("\", "/")
        sR = sR.Remove(i, 1).Insert(i, "\")
        Return sR
    End Function

#End Region

#Region "Certificate Tab"
    ''' <summary>
    ''' Lists the candidate host names: the local DNS host name, then every IPv4 address, then any
    ''' aliases. After that it sets the combo text to the saved host name, which does not have to be
    ''' in the list.
    ''' </summary>
    Private Sub LoadServiceHostName()
        cboServiceHostname.Items.Clear()
        Dim oHostEntry As IPHostEntry = Dns.GetHostEntry("")
        Dim LocalHostName As String = oHostEntry.HostName
        cboServiceHostname.Items.Add(LocalHostName)
        Dim LocalIPs As System.Net.IPAddress() = oHostEntry.AddressList
        For Each IP In LocalIPs
            If IP.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                cboServiceHostname.Items.Add(IP.ToString)
            End If
        Next
        Dim LocalAliases As String() = oHostEntry.Aliases
        For Each s As String In LocalAliases
            cboServiceHostname.Items.Add(s.ToString)
        Next

        cboServiceHostname.Text = g_Settings.ServerHostName
    End Sub
    ''' <summary>
    ''' Saves first and clears the dirty state afterwards, so the Save and Cancel buttons end up
    ''' disabled.
    ''' </summary>
    Private Sub btnSaveCertificates_Click(sender As Object, e As EventArgs) Handles btnSaveCertificates.Click
        SaveCertificateTab()
        CertificateDirty(False)
    End Sub
    Private Sub btnCancelCertificate_Click(sender As Object, e As EventArgs) Handles btnCancelCertificate.Click
        LoadCertificateTab()
    End Sub
    ''' <summary>
    ''' Every listed control change marks the tab as dirty. Unlike the env and Nginx tabs, there is
    ''' no loading guard here.
    ''' </summary>
    Private Sub CertificateDirtyHandler() Handles txtSSLPort.TextChanged, txtSSLCertThumbprint.TextChanged, txtWebsocketPushInterval.TextChanged, chkSSLWebSocket.CheckedChanged, chkEnableSSL.CheckedChanged, chkAllowHTTPWhileSSL.CheckedChanged, txtHttpPort.TextChanged, cboServiceHostname.TextChanged
        CertificateDirty(True)
    End Sub
    Private Sub CertificateDirty(bDirty As Boolean)
        btnSaveCertificates.Enabled = bDirty
        btnCancelCertificate.Enabled = bDirty
        lblSaveCertificates.Visible = bDirty
        lblCancelCertificates.Visible = bDirty
    End Sub

    ''' <summary>
    ''' Re-runs the tab-selection logic to refresh the view for the new source, except during form
    ''' load.
    ''' </summary>
    Private Sub cboEventSource_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboEventSource.SelectedIndexChanged
        If m_bFormLoading Then Exit Sub
        TabControl1_Selecting(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Filling the controls raises change events that mark the tab as dirty, so
    ''' CertificateDirty(False) must come last to clear that state.
    ''' </summary>
    Private Sub LoadCertificateTab()
        txtHttpPort.Text = g_Settings.ServerPort
        txtSSLPort.Text = g_Settings.ServerSSLPort
        chkSSLWebSocket.Checked = g_Settings.WebSocketSSL
        chkEnableSSL.Checked = g_Settings.SSLEnabled
        chkAllowHTTPWhileSSL.Checked = g_Settings.AllowHTTPWhileSSL
        txtWebsocketPushInterval.Text = g_Settings.WebSocketPushInterval
        'Verify the ssl cert for SSLPort
        modSSLCommandLineHelpers.CheckSSLPortAndSetButtonInfo(txtSSLPort.Text, btnServerSSLCert, ToolTip1)
        'SSL settings for Lets Encrypt
        txtLetsEncryptAdminEmail.Text = g_Settings.LetsEncryptEmail
        txtServerDomainName.Text = g_Settings.LetsEncryptDomains
        nudRenewalInterval.Value = g_Settings.LetsEncryptCertRenewalPeriod
        'Create thumbprint for SSLServiceCertFindValue
        txtSSLCertThumbprint.Text = g_Settings.SSLCertThumbprint
        ' Certificate details are looked up only when a thumbprint has been stored.
        If String.IsNullOrEmpty(g_Settings.SSLCertThumbprint) = False Then
            txtSSLCertInfo.Text = GetCertificateInfo(GetCertificate(g_Settings.SSLCertThumbprint))
        End If
        LoadServiceHostName()
        CertificateDirty(False)
    End Sub

    Private Sub SaveCertificateTab()
        g_Settings.ServerPort = txtHttpPort.Text
        g_Settings.ServerSSLPort = txtSSLPort.Text
        g_Settings.WebSocketSSL = chkSSLWebSocket.Checked
        g_Settings.SSLEnabled = chkEnableSSL.Checked
        g_Settings.AllowHTTPWhileSSL = chkAllowHTTPWhileSSL.Checked
        g_Settings.WebSocketPushInterval = txtWebsocketPushInterval.Text
        'SSL settings for Lets Encrypt
        g_Settings.LetsEncryptEmail = txtLetsEncryptAdminEmail.Text
        g_Settings.LetsEncryptDomains = txtServerDomainName.Text
        g_Settings.LetsEncryptCertRenewalPeriod = nudRenewalInterval.Value
        'Create thumbprint for SSLServiceCertFindValue
        g_Settings.SSLCertThumbprint = txtSSLCertThumbprint.Text
        g_Settings.ServerHostName = cboServiceHostname.Text

        'SET ENV WITH NEW SETTINGS
        Dim bDatChanged As Boolean = False
        ' The web services are restarted only when the env helper reports that the host settings
        ' actually changed in the env.
        SetEnvXPEWebServerSettings(bDatChanged)
        If bDatChanged Then
            RestartWebServices() 'Restarts Nginx and XPE WebServices
        End If

        'RESTART REALTIME SERVICES
        'First STOP the realtime services
        m_XPEServiceState = ServiceInstaller.GetServiceStatus(XPE_SERVICE_NAME)
        ' The realtime service is restarted only if it is running or about to start. Without admin
        ' rights, the user is only told to restart it.
        If m_XPEServiceState = ServiceState.Running Or m_XPEServiceState = ServiceState.StartPending Then
            If m_bRunningAsAdmin Then
                Dim error_msg As String = ""
                Dim serviceAction = ServiceStop(XPE_SERVICE_NAME, error_msg)
                ' Start is attempted only if the stop succeeded; a failure at either step shows
                ' the manual-restart message.
                If serviceAction Then
                    serviceAction = ServiceStart(XPE_SERVICE_NAME, error_msg)
                End If
                If Not serviceAction Then
                    MsgBox("Service did NOT restart after changes.  Please check logs and restart the service manually")
                End If
            Else
                MsgBox("XPressEntry Service Is running And must be restarted To apply these changes")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Starts from LocalMachine/My defaults and lets the command-line helper work on them for the
    ''' SSL port before the selection dialog opens.
    ''' </summary>
    Private Sub btnServerSSLCert_Click(sender As Object, e As EventArgs) Handles btnServerSSLCert.Click
        Dim storeLocation As StoreLocation = StoreLocation.LocalMachine
        Dim storeName As StoreName = StoreName.My
        Dim x509FindType As X509FindType = X509FindType.FindByCertificatePolicy
        Dim sFindValue As String = ""

        modSSLCommandLineHelpers.SetupSSLFunctionsFromCommandLine(txtSSLPort.Text, storeLocation, storeName, x509FindType, sFindValue)

        Dim certificate As X509Certificate2 = Nothing
        Dim sError As String = ""
        Dim fSetupCert As New frmSetupSSLCertificate
        Dim res As DialogResult = DialogResult.Ignore
        Try
            ' An exception from the dialog is treated as an Abort result, and its message is
            ' shown.
            res = fSetupCert.ShowSetupSSLCertificateDialog(storeLocation, storeName, x509FindType, sFindValue, certificate)
        Catch ex As Exception
            res = DialogResult.Abort
            sError = ex.Message
        End Try

        If res = DialogResult.OK Then
            ' The chosen thumbprint is written to g_Settings straight away, without waiting for
            ' the tab to be saved, and is then bound to the SSL port. The lock icon and tooltip
            ' show whether the binding succeeded.
            g_Settings.SSLCertThumbprint = certificate.Thumbprint
            txtSSLCertThumbprint.Text = certificate.Thumbprint
            txtSSLCertInfo.Text = GetCertificateInfo(certificate)
            If modSSLCommandLineHelpers.SetupSSLForPortWithCert(txtSSLPort.Text, certificate, storeName, True, sError) Then
                btnServerSSLCert.Image = My.Resources.lock
                ToolTip1.SetToolTip(btnServerSSLCert, modSSLCommandLineHelpers.GetToolTipTextForCertificate(storeName, certificate.Thumbprint))
            Else
                btnServerSSLCert.Image = My.Resources.unlock_dark
                MsgBox(sError)
            End If
        Else
            btnServerSSLCert.Image = My.Resources.unlock_dark
            MsgBox(sError)
        End If

    End Sub
    Private Sub btnCheckCertificate_Click(sender As Object, e As EventArgs) Handles btnCheckCertificate.Click
        If g_Settings Is Nothing Then Exit Sub
        ' Looks up the stored store, find type and ServiceCertFindValue, not SSLCertThumbprint.
        Dim cert As X509Certificate2 = modCertificate.GetCertificate()
        If cert Is Nothing Then
            lblCertificateExists.Text = "Certificate does Not exist.  Please Select a service certificate Or create a self signed XPressEntry Service Certificate"
        Else
            lblCertificateExists.Text = "Certificate Exists: " & g_Settings.ServiceCertFindValue
        End If
    End Sub

    Private Sub btnCreateCertificate_Click(sender As Object, e As EventArgs) Handles btnCreateCertificate.Click
        If g_Settings Is Nothing Then Exit Sub
        ' A self-signed certificate named as the service identity goes into LocalMachine\My.
        Try
            ' The new certificate is registered by thumbprint, so later lookups match exactly this
            ' certificate.
            Dim cert As X509Certificate2 = CertificateLogic.CreateSelfSignedCertificate(m_sServiceCertIdentity, "SHA256", 2048)
            SetServiceCertificate(StoreLocation.LocalMachine, StoreName.My, X509FindType.FindByThumbprint, cert.Thumbprint, cert)
        Catch ex As Exception
            lblCertificateExists.Text = "Error Creating Certificate: " & ex.Message
        End Try
    End Sub

    Private Sub btnSetServiceCertFromStore_Click(sender As Object, e As EventArgs) Handles btnSetServiceCertFromStore.Click
        If g_Settings Is Nothing Then Exit Sub
        Dim storeLocation As StoreLocation = CType(g_Settings.ServiceCertStoreLocation, StoreLocation)
        Dim storeName As StoreName = CType(g_Settings.ServiceCertStoreName, StoreName)
        Dim x509FindType As X509FindType = CType(g_Settings.ServiceCertX509FindType, X509FindType)
        Dim sFindValue As String = g_Settings.ServiceCertFindValue
        Dim certificate As X509Certificate2 = Nothing
        ' Changes are saved only when the dialog returns OK and a certificate was chosen.
        If New frmSetupSSLCertificate().ShowSetupSSLCertificateDialog(storeLocation, storeName, x509FindType, sFindValue, certificate) = DialogResult.OK AndAlso certificate IsNot Nothing Then
            SetServiceCertificate(storeLocation, storeName, x509FindType, sFindValue, certificate)
        End If
    End Sub

    ''' <summary>
    ''' Saves where the service finds its certificate, and the certificate's name as the service
    ''' identity in the config file.
    ''' </summary>
    Private Sub SetServiceCertificate(sl As StoreLocation, sn As StoreName, ft As X509FindType, sFindValue As String, cert As X509Certificate2)
        g_Settings.ServiceCertStoreLocation = sl
        g_Settings.ServiceCertStoreName = sn
        g_Settings.ServiceCertX509FindType = ft
        g_Settings.ServiceCertFindValue = sFindValue
        ' The certificate's simple name becomes the service identity that is written into the
        ' config text.
        m_sServiceCertIdentity = cert.GetNameInfo(X509NameType.SimpleName, False)
        Dim sErr As String = ""
        ' Writes the global INI with the new values. A failed save is reported in the output box
        ' rather than in a message box.
        If Not CreateAndSaveGlobalINIIfNotExists(True, GetGlobalINIText(), sErr) Then txtOutput.Text = "Error Saving Config: " & sErr
        ' Refreshes the label that shows whether the stored lookup now finds a certificate.
        btnCheckCertificate_Click(Nothing, Nothing)
    End Sub

#End Region

    End Class
