Option Explicit On
Option Strict On

Imports System.IO
Imports System.Reflection
Imports Ralvaria.RFID
Imports Ralvaria.Utilities
Imports System.Data.SQLite

Imports System.Data.OleDb
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.XPressReports.modLicense.XPressLicense
Imports System.ServiceModel
Imports System.Security.Principal

Imports Ralvaria.Utilities.Logging
Imports System.Data.Common
Imports XPressEntryServer.modServiceInterface2
Imports XPressEntry.modLoggedInUser
Imports XPressEntry.modUserHelpers

Partial Public Class frmMain
    Inherits Ralvaria.Forms.frmRTLBase

#Region "XPE Main Form Public Variables"

#End Region

#Region "XPE Main Form Variables"

#End Region

#Region "Form Variables"

#End Region

    'Form Init and unload

    'Called on form load, usually loads settings/data file from a file or database
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Upgrade copies user settings from the previous version. The flag is saved so this
        ' happens once per installed version.
        If Not My.Settings.SettingsUpdated Then                 'first time application is run - either new installation or first time running after upgrade
            My.Settings.Upgrade()                               'upgrade settings to current version if there are any
            My.Settings.SettingsUpdated = True                  'set flag so that next time this statement will return false
            My.Settings.Save()                                  'save
        End If

        'Load available languages
        Dim listSupportedCultureNamesAndInfo As List(Of KeyValuePair(Of String, String)) = GetSupportedCultureNamesAndInfo()
        tscboLanguage.Items.Clear()
        ' Falls back to the first language when the saved culture is not in the list. The list
        ' must hold at least one entry for index 0 to be valid.
        Dim languageIndex As Integer = 0
        For i As Integer = 0 To listSupportedCultureNamesAndInfo.Count - 1
            Dim kvp As KeyValuePair(Of String, String) = CType(listSupportedCultureNamesAndInfo(i), KeyValuePair(Of String, String))
            tscboLanguage.Items.Add(New Ralvaria.Forms.ItemWithID(kvp.Value, kvp.Key))
            If kvp.Key = My.Settings.SelectedAppCulture Then
                languageIndex = i
            End If
        Next i
        tscboLanguage.SelectedIndex = languageIndex

        Dim bSetupNewDB As Boolean = False
        Dim sDBFile As String = GetApplicationExecutablePath() & cDb.GetDefaultDBName()
        Dim sDBFilePath As String = GetAndCreateAppDataPath(True) & cDb.GetDefaultDBName()
        ' GetCommandLineArgs always includes the program path as its first element. Each switch is
        ' found with Contains, so it matches anywhere inside any argument, including that path.
        ' Arguments are handled in order, so a later switch overrides the synchronizer settings an
        ' earlier one set.
        If Environment.GetCommandLineArgs.Length > 0 Then
            For Each arg As String In Environment.GetCommandLineArgs
                If arg.ToLower.Contains("debughttp") Then 'enable debugging of incoming commands
                    g_bDebugHTTPServer = True
                    WriteHttpDebugData(Now.ToLongDateString() & " Server Starting with debughttp enabled")
                End If
                If arg.ToLower.Contains("debugrfid") Then 'enable debugging of RFID scans
                    g_bDebugRFID = True
                End If
                If arg.ToLower.Contains("debugbadgeprinting") Then 'enable debugging of badge printing
                    g_bDebugBadgePrinting = True
                End If
                If arg.ToLower.Contains("servicesuccess") Then
                    g_bServiceSuccess = True
                End If
                If arg.ToLower.Contains("serviceserver") Then 'enable running server with IIS managed and installed HTTP Server
                    My.Settings.SynchronizerMachineName = "localhost"
                    My.Settings.SynchronizerMethod = 1
                End If
                If arg.ToLower.Contains("remoteserver=") Then
                    ' The host is upper-cased along with the argument, so "remoteserver=host1"
                    ' stores "HOST1".
                    My.Settings.SynchronizerMachineName = arg.ToUpper().Replace("REMOTESERVER=", "")
                    My.Settings.SynchronizerMethod = 2
                End If
                If arg.ToLower.Contains("readonly_enabled") Then                'set database to Read Only mode
                    g_bReadOnly = True
                ElseIf arg.ToLower.Contains("sqlite_journal_mode=") Then     'Sets the SQLite Database Journal to a mode
                    ' The switch is matched without regard to case, but the prefix is stripped
                    ' only when written in lower case.
                    g_sSQLiteDBJournalMode = arg.Replace("sqlite_journal_mode=", "")
                ElseIf arg.ToLower.Contains("sqlite_locking_mode=") Then     'Sets the SQLite DB Locking Mode
                    g_sSQLiteDBLockingMode = arg.Replace("sqlite_locking_mode=", "")
                ElseIf arg.ToLower.Contains("sqlite_synchronous=") Then      'Sets the SQLite DB Syncronous Mode
                    g_sSQLiteDBSynchronousMode = arg.Replace("sqlite_synchronous=", "")
                End If
                ' Unlike the other switches, this one must start the argument.
                If arg.ToLower.StartsWith("dbsetup") Then   'resets database
                    bSetupNewDB = True
                End If
                If arg.ToLower.Contains("dbfix") Or arg.ToLower.Contains("fixdb") Or arg.ToLower.Contains("force_migrate") Then
                    modDatabaseXPE.g_bRunCreateTableStatements = True
                End If
                If arg.ToLower.Contains("forcetls1.2") Then
                    ' This replaces the enabled protocols rather than adding TLS 1.2 to them.
                    System.Net.ServicePointManager.SecurityProtocol = CType(Net.SecurityProtocolType.Tls12, Net.SecurityProtocolType)
                End If
                If arg.ToLower.Contains("recentdbs") Then
                End If
            Next
        End If

        ' Only the first main form becomes the global reference.
        If g_frmMainReference Is Nothing Then
            g_frmMainReference = Me
        End If

        ' Minimum sizes are set before the saved splitter distances so those distances are applied
        ' within the new limits.
        SplConMainFilterAndActivity.Panel1MinSize = 160

        SplConMain.Panel1MinSize = 220
        SplConMain.Panel2MinSize = 460
        SplConMainFilterAndActivity.Panel2MinSize = 160
        SplConMain.SplitterDistance = My.Settings._splitcontainer_1_splitterdistance
        SplConMainFilterAndActivity.SplitterDistance = My.Settings._splitcontainer_2_splitterdistance

        HideManwayToolStripMenuItem.Checked = My.Settings._ZonesDoorsHidden
        HideOccupancyToolStripMenuItem.Checked = My.Settings._ActivityHidden

        SplConMain.Panel1Collapsed = My.Settings._ZonesDoorsHidden
        SplConMainFilterAndActivity.Panel1Collapsed = My.Settings._ActivityHidden

        tslblOccupancy.Visible = Not (HideOccupancyToolStripMenuItem.Checked)
        tsbtnShowError.Visible = False

        Me.Height = My.Settings._frmMainHeight
        Me.Width = My.Settings._frmMainWidth
        Me.Top = My.Settings._frmMainTop
        Me.Left = My.Settings._frmMainLeft

        ' Bounds height minus WorkingArea height is the space the taskbar takes. For example, 1080
        ' - 1040 = 40 puts the window just below a top taskbar.
        If Not Ralvaria.Forms.IsOnScreen(Me) Then
            Me.Left = 0
            Me.Top = Screen.PrimaryScreen.Bounds.Height - Screen.PrimaryScreen.WorkingArea.Height
            My.Settings._frmMainLeft = Me.Left
            My.Settings._frmMainTop = Me.Top
            My.Settings.Save()
        End If

        Dim sdbloc As String = ""

        SplashAndLogStatus(GetLocalizedResource("frmMain_626_Starting_XPressEntry"))

        ' In setup mode the database tool runs before anything else. Returning False closes the
        ' application without the exit prompt.
        If bSetupNewDB Then 'Open the database manager in DB Tool Mode for starting the application to allow for setup lock configuration
            MakeSplashVisible(False)
            If Not LaunchDatabaseTool(True, True, True) Then
                ' Skips the exit confirmation, since the close is not the user's choice.
                m_bOverrideExitMsgBox = True
                Me.Close()
                Exit Sub
            End If
        End If

        Dim bValidDB As Boolean
        Dim bDBFileExists As Boolean
        Dim bAskedToSetDBPath As Boolean 'Only ask once, then quit - move on!
        ' The loop leaves only once the INI yields a database location. Otherwise the form closes
        ' when the database tool returns False.
        bAskedToSetDBPath = False
        While True
            MakeSplashVisible(True)
            SplashAndLogStatus(GetLocalizedResource("frmMain_650_Loading_INI_Settings"))

            'Don't forget to init this variable above this call...
            bDBFileExists = modServiceInterface.TryLoadDatabaseLocationFromGlobalINI(sdbloc)

            If bDBFileExists Then 'found a good ini file, now test the location
                Exit While
            Else 'Stop doing DB Setup on everything else!
                If Not bAskedToSetDBPath Then
                    MsgBox(GetLocalizedResource("frmMain_741_This_appears_to_be_the_first_time_XPressEntry_has_been_run") & vbCrLf & GetLocalizedResource("frmMain_742_We_first_need_to_set_the_location_of_your_database"), vbInformation, GetLocalizedResource("frmMain_742_1_Setup_XPressEntry"))
                    bAskedToSetDBPath = True
                End If
                MakeSplashVisible(False)
                If Not LaunchDatabaseTool(True, True, True) Then
                    m_bOverrideExitMsgBox = True
                    Me.Close()
                    Exit Sub
                End If
            End If
        End While
        'Register program - this license verification code does NOT check to see if a license has already been verified within an installation directory.  It simply checkes the system state and returns true or false.  If false you cannot use the program: 
        If Not modXPressEntryLicense.g_bLicenseValid Then
            Dim MsgBoxPrompt As String
            Dim iMyDesiredExitCode As Integer 'Not Licensed
            iMyDesiredExitCode = 25
            MsgBoxPrompt = String.Concat(GetLocalizedResource("frmMain_822_This_is_an_unregistered_version_of_XPressEntry"), vbCrLf)
            frmMsgBox.MessageBox(MsgBoxPrompt, MsgBoxStyle.OkOnly, iMyDesiredExitCode)
            Dim iRes As DialogResult = frmAboutBox.ShowDialog()
            If Not modXPressEntryLicense.g_bLicenseValid Then
                SplashAndLogStatus(MsgBoxPrompt)
                m_bOverrideExitMsgBox = True
                Me.Close()
                Exit Sub
            End If
        End If

        frmSplashScreen.UpdateSplashStatic()

        SplashAndLogStatus(GetLocalizedResource("frmMain_689_Setting_Up_Service_Communications"))

        SplashAndLogStatus(GetLocalizedResource("frmMain_722_Checking_Database_Connection_"))

        Dim sSelectedApp As String = ""
        Dim bSelectedAppChecked As Boolean = False

        If g_Settings IsNot Nothing AndAlso Not String.IsNullOrEmpty(g_Settings.MainAppFunction) Then
            sSelectedApp = g_Settings.MainAppFunction
            bSelectedAppChecked = True
        End If

        If My.Settings.FirstTimeAppRun Then
            MakeSplashVisible(False)
            If bAskedToSetDBPath Then
                Dim MYFirstResult As MsgBoxResult = MsgBox(GetLocalizedResource("frmMain_751_Will_you_being_viewing_Entry_and_Exit_activities_with_XPressEntry"), vbYesNo Or vbQuestion, GetLocalizedResource("frmMain_742_1_Setup_XPressEntry"))
                Dim MYSecondResult As MsgBoxResult = MsgBox(GetLocalizedResource("frmMain_752_Will_you_being_viewing_Muster_activities_with_XPressEntry"), vbYesNo Or vbQuestion, GetLocalizedResource("frmMain_742_1_Setup_XPressEntry"))
                If MYFirstResult = MsgBoxResult.Yes AndAlso MYSecondResult = MsgBoxResult.Yes Then
                    ' Both answers yes gives a comma-joined value: Entry / Exit, then Muster.
                    sSelectedApp = APP_FUNCTIONS_ENTRY_EXIT & "," & APP_FUNCTIONS_MUSTER
                ElseIf MYFirstResult = MsgBoxResult.Yes Then
                    sSelectedApp = APP_FUNCTIONS_ENTRY_EXIT
                ElseIf MYSecondResult = MsgBoxResult.Yes Then
                    sSelectedApp = APP_FUNCTIONS_MUSTER
                Else
                    sSelectedApp = ""
                End If
            End If
            ' Cleared and saved at once so the first-run questions are asked only once.
            My.Settings.FirstTimeAppRun = False
            My.Settings.Save()
        End If
        While True 'Setup Database Check
            MakeSplashVisible(True)
            SplashAndLogStatus(GetLocalizedResource("frmMain_722_Checking_Database_Connection_"))
            ' The INI is read again on every pass because the database tool may have changed the
            ' location.
            bDBFileExists = modServiceInterface.TryLoadDatabaseLocationFromGlobalINI(sdbloc)
            bValidDB = TryDBConnection(g_sConn, sdbloc, g_iConnType) 'GET A CONNECTION STRING TO TEST THE DATABASE FILE
            If Not bValidDB Then
                MakeSplashVisible(False)
                Dim iRes As MsgBoxResult = MsgBox(GetLocalizedResource("frmMain_779_Could_Not_Connect_to_XPressEntry_Database") & vbCrLf _
                                                  & g_sConn & vbCrLf _
                                                  & sdbloc & vbCrLf _
                                       & GetLocalizedResource("frmMain_780_Would_you_like_to_set_the_connection_manually__No_will_exit_the_application"),
                                                  vbYesNo Or vbExclamation Or vbDefaultButton1, GetLocalizedResource("frmMain_781_XPressEntry_Database_Connection_Error"))
                If iRes = MsgBoxResult.Yes Then
                    If Not LaunchDatabaseTool(True, True, True) Then
                        m_bOverrideExitMsgBox = True
                        Me.Close()
                        Exit Sub
                    End If
                Else
                    m_bOverrideExitMsgBox = True
                    Me.Close()
                    Exit Sub
                End If
            Else
                ' Static keeps the count across passes of the loop and across calls of this
                ' handler. It allows four failed attempts before closing, and it is reset to 0
                ' after a success.
                Static iStaticRetry As Integer = 0
                Try
                    g_Settings = New cProgramSettings(New cDb(g_sConn, cDb.GetDbConnNameType(g_iConnType)))
                Catch ex As Exception
                    iStaticRetry = iStaticRetry + 1
                    LogEvent("Creating Initial Settings Error: " & GetExceptionText(ex), LOG_TYPE.ERROR)
                    If iStaticRetry < 4 Then
                        Continue While
                    End If
                    m_bOverrideExitMsgBox = True
                    Me.Close()
                    Exit Sub
                End Try
                iStaticRetry = 0 'Reset retry count for other retries

                SplashAndLogStatus(GetLocalizedResource("frmMain_790_Ensuring_Database_Tables_Exist"))

                Dim iCurrentDBVersion As Integer = g_Settings.DBVersion
                Dim iMaxDBVersion As Integer = GetMaxDBVersion()

                ' An older database is migrated and the loop runs again to re-check the version.
                ' An equal or newer version is accepted as it stands.
                If iCurrentDBVersion < iMaxDBVersion Then
                    Dim res As MsgBoxResult = frmMsgBox.MessageBox("Database Migration is Needed. Launching database migration tool!", MsgBoxStyle.OkCancel Or MsgBoxStyle.MsgBoxSetForeground, 20, Color.Black, Color.Yellow, Color.Yellow, Nothing, 10)
                    If res = MsgBoxResult.Cancel Then
                        res = frmMsgBox.MessageBox("Database Migration Cancelled. Closing Application", MsgBoxStyle.OkOnly Or MsgBoxStyle.MsgBoxSetForeground, 20, Color.Black, Color.Red, Color.Red, Nothing, 3)
                        Me.Close()
                        Exit Sub
                    End If
                    MakeSplashVisible(False)
                    If Not LaunchDatabaseTool(True, True, True) Then
                        m_bOverrideExitMsgBox = True
                        Me.Close()
                        Exit Sub
                    End If
                Else 'Either equal or newer
                    Exit While
                End If
            End If
        End While

        ' A main app function already stored in the database settings is never overwritten by the
        ' first-run answers.
        If sSelectedApp <> "" And bSelectedAppChecked = False Then
            g_Settings.MainAppFunction = sSelectedApp
        End If

        ' The log handler gets its own cDb built from the same connection string.
        LogQueueHandler.SetLogProcessedHandler(AddressOf ServerLogActivity, New cDb(g_sConn, cDb.GetDbConnNameType(g_iConnType)), g_sPathData)

        'Log function to write logs coming from external projects 
        'in the database library to the main application log
        'Changes the way logs from the library are written to the database.
        m_writeLogDelegate = AddressOf DatabaseLogger.AddToDatabaseLog

        If RefreshFormAfterSetDBLocation() Then 'here is everything else to setup...
            XPE_UpdateCachedVersionsResponse() 'At this point we are ok to check HTTP versions if serving
        Else
            m_bOverrideExitMsgBox = True
            Me.Close()
            Exit Sub
        End If

        ' Cleared only after every startup step has succeeded. Each early exit above leaves it as
        ' it was.
        m_bLoadingForm = False

        ' DoubleBuffered is not public on DataGridView, so it is set through reflection to cut
        ' redraw flicker.
        dgvActHistory.GetType().GetProperty("DoubleBuffered", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(dgvActHistory, True, Nothing)

    End Sub

    ''' <summary>
    ''' Any exception during cleanup is swallowed so disposal always completes.
    ''' </summary>
    Private Sub frmMain_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Try
            'Resets some web client variables to remove any global references
            sRoot = ""
            sStart = ""

            'Reset field fillers to empty sessions and prevent access from abandoned threads
            m_bFillingFields = False
            m_bUserEditingOwnInfo = False

            'Removes temp files when exiting program
            Dim dir As DirectoryInfo = New DirectoryInfo(GetWindowsTempPath() & "XPressEntry/")
            If dir.Exists Then
                ' Deletes the whole temp folder recursively, including files left by earlier runs.
                Directory.Delete(GetWindowsTempPath() & "XPressEntry/", True)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handling the event stops DataGridView from showing its default error dialog for bad cell
    ''' values.
    ''' </summary>
    Private Sub handleDatagridDataErrors(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dgvActHistory.DataError, dgvServerLog.DataError
        'Ignore errors about type
    End Sub

    ''' <summary>
    ''' Sets the window up once the database is known: services, login, names, title, the zone tree,
    ''' the activity views, the counts and the timers. False when the services cannot be reached.
    ''' </summary>
    Private Function RefreshFormAfterSetDBLocation() As Boolean
        Dim sErr As String = ""
        If StartupOrConnectToXPEServices(sErr) = APIServicesState.SomeError Then
            MsgBox(sErr)
            Return False
        End If
        AttemptAutoLoginFromSID()
        SetNCDoorsText()
        SetNCZonesText()
        SetNCUsersText()
        SetMainTitle()
        m_bFillingFields = True
        chkShowImagesRecentAct.Checked = My.Settings._display_recent_activity_images
        chkShowImagesFilteredAct.Checked = My.Settings._display_filtered_activity_images
        lsvFilteredAct.Visible = chkShowImagesFilteredAct.Checked
        dgvFilteredAct.Visible = Not chkShowImagesFilteredAct.Checked
        cboFilterView.SelectedIndex = 0
        m_bFillingFields = False
        LoadActivityTreeView()
        LoadDataGrid(Nothing, dgvRecentAct, ConvertCboFilterIndexToDate(My.Settings._recent_activity_time_constant), "", My.Settings._recent_activity_max_records, chkShowImagesRecentAct.Checked, False, Nothing)
        UpdateMessagesAlert()
        UpdateAlarmsCount()
        ShowImportStatus()
        DockAddEditAndMusterForms()
        tmrUpdateDisplay.Enabled = True
        tmrCheckin.Enabled = True
        Return True
    End Function

    Public Sub SetMainTitle()
        Me.Text = Application.ProductName & " " & Application.ProductVersion & If(g_Settings Is Nothing, "", " - " & g_Settings.DatabaseName)
    End Sub

    ' The desktop's own log line; the database log falls back to the log file when it cannot be written.
    Private Sub LogEvent(sMsg As String, eType As LOG_TYPE)
        DatabaseLogger.AddToDatabaseLog(sMsg, eType, LOG_SOURCE.DESKTOP)
    End Sub

    ''' <summary>
    ''' Signs in the current Windows account by its SID. Login counts only when exactly one user row
    ''' matches. Zero or several rows, a failed service client setup or an expired password all
    ''' clear the login and the form's login info.
    ''' </summary>
    Private Sub AttemptAutoLoginFromSID()
        Dim currentUser As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim sWindowsUsername As String = currentUser.Name
        ' Mono's WindowsIdentity has no SID (User throws NotImplementedException): no login matches one there.
        Dim sWindowsUserSID As String = If(Type.GetType("Mono.Runtime") Is Nothing, currentUser.User.Value, "")
        Dim DBParams = New List(Of DbParameter)
        ' A size of -1 leaves the parameter length unset.
        DBParams.Add(NewDbParameter("sid", DbType.String, sWindowsUserSID, -1))
        Dim sDBErrorMsg = ""
        XPressEntry.modLoggedInUser.SQL_USERS_LOGIN_FROM_SID()
        Dim dtLoginFromSIDJob = GetDataTableBySQL(XPressEntry.modLoggedInUser.SQL_USERS_LOGIN_FROM_SID(), DBParams, Nothing, Nothing, sDBErrorMsg)
        If dtLoginFromSIDJob IsNot Nothing AndAlso dtLoginFromSIDJob.Rows.Count = 1 Then
            If modServiceConfigurationHelpers.CreateOrUpdateXPEAPIServiceClient(My.Settings.SynchronizerMachineName, "", "",
                                                                                My.Settings.ValidateServiceCertificate, My.Settings.ServiceCertificateIdentity, sDBErrorMsg, False) Then
                If LoggedInUser.IsPasswordExpired() Then
                    sDBErrorMsg = "You need to reset your password."
                    LoggedInUser.ClearLogin()

                    SetLoginInfoToForm(False)
                    Exit Sub
                End If
                SetLoginInfoToForm(True)
            Else
                LoggedInUser.ClearLogin()
                SetLoginInfoToForm(False)
            End If
        Else


            LoggedInUser.ClearLogin()
            SetLoginInfoToForm(False)

        End If
    End Sub
End Class
