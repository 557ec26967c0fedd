' Prepares the database configuration form at startup. The load handler reads command-line
' switches and, when asked, hands off to an elevated instance. It then checks for the two event
' log sources, subscribes to them, and loads connection settings from the config file into the
' globals. After that it checks the license and starts background checks for the database
' connection and owner rights. Last, it sets environment variables and restarts the web services
' when they changed. The switch flags read first later decide the checkbox states and whether the
' owner check runs.
Option Explicit On
Imports System.Linq.Expressions
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Permissions

Imports Ralvaria.DatabaseSync
Imports Ralvaria.Utilities
Imports System.IO
Imports Ralvaria.Models

Partial Public Class frmMainDatabaseTool
    Inherits System.Windows.Forms.Form

    Private Sub frmMainDatabaseTool_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        g_frmMainReference = Me
        m_bRunningAsAdmin = RunningAsAdmin()
        Dim bNeedsElevate As Boolean = False
        'Let's first check if we need to run as admin
        For Each sArg As String In System.Environment.GetCommandLineArgs()
            ' Each switch is matched whole and case-insensitively, so "AutoRun" sets the flag but
            ' "-autorun" or "autorun=1" does not.
            If sArg.ToLower = "autorun" Then m_bAutoRun = True
            If sArg.ToLower = "autoclose" Then m_bCloseAfterConfig = True
            If sArg.ToLower = "automigrate" Then m_bAutMigrate = True
            If sArg.ToLower = "elevate" Then bNeedsElevate = True
        Next

        ' Elevation is only requested by a non-admin instance started with "elevate". Loading
        ' stops right after handing off to the menu item's handler, so none of the setup below
        ' runs in this instance.
        If m_bRunningAsAdmin = False Then
            If bNeedsElevate Then
                RunAsAdministratorToolStripMenuItem_Click(sender, e)
                Exit Sub
            End If
        End If

        Dim bSourceExists As Boolean = False
        Dim bWebConsoleExists As Boolean = False
        ' SourceExists can throw when not every log can be searched, which is common without admin
        ' rights. A throw is treated the same as the source being missing.
        Try
            bSourceExists = EventLog.SourceExists("XPressEntry")
        Catch ex As Exception
            bSourceExists = False
        End Try
        Try
            bWebConsoleExists = EventLog.SourceExists("WebConsole")
        Catch ex As Exception
            bWebConsoleExists = False
        End Try
        cboEventSource.SelectedIndex = 0
        ' Creating an event source needs admin rights, so only the admin branch creates the
        ' sources. A non-admin instance only warns about them.
        If m_bRunningAsAdmin Then 'Admin users can create the event log
            If bSourceExists = False Then
                EventLog.CreateEventSource("XPressEntry", "XPressEntry Log")
            End If
            If bWebConsoleExists = False Then
                EventLog.CreateEventSource("WebConsole", "XPE Web Console Log")
            End If
            RunAsAdministratorToolStripMenuItem.Visible = False
        Else 'User isn't admin - they'll have to let the server create the logs (or give this app admin priveleges but this defeats UAC)
            If bSourceExists = False Then
                MsgBox("XPressEntry Event Log Doesn't Exist Yet. Either start XPressEntryService once as LocalSystem or run this application as Administrator to fix this issue.")
            End If
            If bWebConsoleExists = False Then
                MsgBox("XPressEntry Web Console Event Log Doesn't Exist Yet. Either start XPressEntryService once as LocalSystem or run this application as Administrator to fix this issue.")
            End If
            RunAsAdministratorToolStripMenuItem.Visible = True
            RunAsAdministratorToolStripMenuItem.Image = SystemIcons.Shield.ToBitmap
        End If
        ' bSourceExists still holds the result from before creation, so a source created above is
        ' not subscribed to until the next launch.
        If bSourceExists = True Then
            ' SynchronizingObject = Me makes EntryWritten run on the UI thread. Both logs feed the
            ' same EntryWritten handler.
            XPressEntryEventLog = New EventLog("XPressEntry Log", ".", "XPressEntry Log") With {.EnableRaisingEvents = True, .SynchronizingObject = Me}
            AddHandler XPressEntryEventLog.EntryWritten, AddressOf EntryWritten
        End If
        If bWebConsoleExists = True Then
            WebConsoleEventLog = New EventLog("XPE Web Console Log", ".", "XPE Web Console Log") With {.EnableRaisingEvents = True, .SynchronizingObject = Me}
            AddHandler WebConsoleEventLog.EntryWritten, AddressOf EntryWritten
        End If
        TabControl1_Selecting(sender, Nothing)

        ' Every status panel starts BAD and the migration and owner buttons start disabled. The
        ' background checks started further down are what can move them on.
        SetPanelState(pnlSetDatabaseConnection, PanelState.BAD)
        SetPanelState(pnlCurrentDatabaseUserHasPermissions, PanelState.BAD)
        SetPanelState(pnlDatabaseVersionUpToDate, PanelState.BAD)
        SetPanelState(pnlServiceIsRunning, PanelState.BAD)
        SetPanelState(pnlWebServiceIsRunning, PanelState.BAD)
        btnValidateCurrentUserIsOwner.Enabled = False
        btnRunMigrations.Enabled = False
        btnCheckMigration.Enabled = False
        btnCreateCertificate.Enabled = m_bRunningAsAdmin

        Call LoadConfigFileInformation()
        ' The checkboxes mirror the command-line switches parsed above, and m_bFormLoading is
        ' cleared only after they are set.
        chkAutoMigrate.Checked = m_bAutMigrate
        chkAutoRun.Checked = m_bAutoRun
        chkCloseAfterConfigFile.Checked = m_bCloseAfterConfig
        m_bFormLoading = False

        AutoResizeLsvEventColumns()

        'Initialize which folder we're looking for the license in
        If My.Application.CommandLineArgs.Contains("-UseAppPathForData") Then
            g_sPathData = My.Application.Info.DirectoryPath & "\"
        Else
            g_sPathData = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Ralvaria\XPressEntry\".Replace("\\", "\")
        End If
        modXPressEntryLicense.g_sLicenseFile = (g_sPathData & "XPressEntry.lic").Replace("\\", "\")
        If LicenseCheck(g_sLicenseFile) = False Then
            Dim sError As String = GetLocalizedResource("frmMain_822_This_is_an_unregistered_version_of_XPressEntry") & vbCrLf
            ' On an unlicensed copy the About box decides: any result other than OK closes the
            ' form and stops the load.
            If frmAboutBox.ShowDialog() <> Windows.Forms.DialogResult.OK Then
                Me.Close()
                Exit Sub
            End If

        End If
        SetMainTitle()

        LoadCurrentDatabaseInfo()
        ' For SQLite, the connection string in use at startup is remembered as the initial
        ' database.
        If g_iConnType = DB_TYPES.SQLITE Then
            m_sInitialSQLiteDB = g_sConn
        End If

        ' The IsBusy guard avoids the InvalidOperationException that RunWorkerAsync throws while
        ' the worker is still running.
        If bwCheckDatabaseConnection.IsBusy = False Then
            lblCurrentDatabaseStatus.Text = "Checking Database Connection"
            bwCheckDatabaseConnection.RunWorkerAsync()
        End If

        'If DB Is already connected and valid do this check
        If m_bAutoRun = False Then 'Only run this when we're not autorunning since the user needs to enter in Owner information
            lblCurrentDatabaseUserCanRunMigrations.Text = "Checking If Current User Can Run Migrations"
            bwCheckDbUserIsOwner.RunWorkerAsync()
        End If

        CheckMigrationVersionInformation()
        ' Service start and stop buttons are enabled only for an admin instance. Others see the
        ' run-as-admin warning instead.
        If m_bRunningAsAdmin = False Then
            lblServiceStatus.Text = sRunAsAdminWarningMessage
            lblWebViewStatus.Text = ""
            btnStopWebViewService.Enabled = False
            btnStartWebViewService.Enabled = False
            btnStartService.Enabled = False
            btnStopService.Enabled = False
        Else
            btnStopWebViewService.Enabled = True
            btnStartWebViewService.Enabled = True
            btnStartService.Enabled = True
            btnStopService.Enabled = True
        End If
        ' bRestart is shared by both environment calls, so the web services restart at most once
        ' even if both settings changed.
        Dim bRestart As Boolean = False
        UpdateEnvDatabase(bRestart)
        SetEnvXPEWebServerSettings(bRestart)

        'Restart So the Environment Variables Set here are used by XPEWebConsole
        If bRestart Then
            RestartWebServices()
        End If
        ' Service status polling starts only after everything above is set. The certificate check
        ' then runs as if its button had been clicked.
        tmrWebServiceStatus.Enabled = True
        btnCheckCertificate_Click(Nothing, Nothing)
    End Sub

    Private Sub frmMainDatabaseTool_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        AutoResizeLsvEventColumns()
    End Sub

    ''' <summary>
    ''' ResizeEnd is not raised when the window is maximized, so SizeChanged covers that case.
    ''' </summary>
    Private Sub frmMainDatabaseTool_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        If ((Me.WindowState = FormWindowState.Maximized)) Then
            AutoResizeLsvEventColumns()
        End If
    End Sub

    Private Sub tcConfigTool_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tcConfigTool.SelectedIndexChanged
        ' The certificate tab is only loaded when it is selected, not at form load.
        If tcConfigTool.SelectedTab.Name = "tabCertificates" Then
            LoadCertificateTab()
        End If
    End Sub


    Private Function RunningAsAdmin() As Boolean
        ' Under UAC an unelevated administrator is not in the Administrator role, so this is True
        ' only for an elevated process. Any failure to read the identity counts as not admin.
        Dim iRunningAsAdmin As Boolean = False
        Try
            Dim identity As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()
            Dim principal As System.Security.Principal.WindowsPrincipal = New System.Security.Principal.WindowsPrincipal(identity)
            iRunningAsAdmin = principal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)
        Catch ex As Exception
            iRunningAsAdmin = False
        End Try
        Return iRunningAsAdmin
    End Function

    Private Sub LoadConfigFileInformation()
        Dim sINIPath As String = ""
        Dim htGlobalsTable As Hashtable = LoadGlobalINIValuesIntoHT(sINIPath, "")
        ' Nothing from LoadGlobalINIValuesIntoHT means there is no config file. The globals are
        ' then reset to an empty string of type UNSPECIFIED, and the connection check is disabled.
        If htGlobalsTable Is Nothing = True Then
            btnCheckConnection.Enabled = False
            txtOutput.Text = "Config File does not exist"
            SetGlobalConnString("", DB_TYPES.UNSPECIFIED)
        Else
            SetGlobalConnString(htGlobalsTable.Item("ConnectionString"), htGlobalsTable.Item("ConnectionType"))
            ' A config file that exists but has no usable connection type still shows its
            ' contents, but the connection check stays disabled.
            If g_iConnType = DB_TYPES.UNSPECIFIED Then
                btnCheckConnection.Enabled = False
                ' HideDBPassword masks the password before the connection string is shown in the
                ' output box.
                txtOutput.Text = "Config File exists. DB Info not Set" & vbCrLf & "Type:" & cDb.GetDbConnNameType(g_iConnType) & vbCrLf & "Conn String:" & cStartupImportData.HideDBPassword(g_sConn)
            Else
                btnCheckConnection.Enabled = True
                txtOutput.Text = "Config File exists." & vbCrLf & "Type:" & cDb.GetDbConnNameType(g_iConnType) & vbCrLf & "Conn String:" & cStartupImportData.HideDBPassword(g_sConn)
            End If
            ' Both keys are optional. A missing or empty value leaves the current field value
            ' unchanged rather than clearing it.
            If htGlobalsTable.ContainsKey("SynchronizerMachineName") Then
                If String.IsNullOrEmpty(htGlobalsTable.Item("SynchronizerMachineName")) = False Then
                    m_sSynchronizerMachineName = htGlobalsTable.Item("SynchronizerMachineName")

                End If
            End If
            If htGlobalsTable.ContainsKey("ServiceCertificateIdentity") Then
                If String.IsNullOrEmpty(htGlobalsTable.Item("ServiceCertificateIdentity")) = False Then
                    m_sServiceCertIdentity = htGlobalsTable.Item("ServiceCertificateIdentity")
                End If
            End If
        End If
        ' This runs in both branches, including when no config file exists. The load handler calls
        ' LoadCurrentDatabaseInfo again right after this method.
        LoadCurrentDatabaseInfo()
    End Sub

End Class
