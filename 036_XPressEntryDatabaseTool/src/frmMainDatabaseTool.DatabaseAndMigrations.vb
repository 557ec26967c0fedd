' Drives the database setup form: it checks the configured connection, compares the database
' version with the newest migration, runs migrations, and starts or stops the XPressEntry Windows
' service. Long-running checks go to background workers; their completion handlers are not in this
' file, but FinishCheckDatabaseConnection and LogMigrationInformation are the pieces they share.
' Each status area is a panel tagged "STATUSPANEL" whose picture box carries a GOOD, WARN or ERROR
' tag, and the form icon is recomputed from all of those tags whenever one changes.
' RunChangeDatabase sets the auto-run and auto-migrate flags, which chain a successful connection
' check into the owner check and then the migration check. The global connection string,
' connection type and g_Settings are shared with the rest of the program and reloaded here when
' the database changes.
Imports System.IO
Imports System.Data.SqlClient
Imports Ralvaria.Utilities
Imports XPressEntry
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Certificates.CertificateLogic
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Data.Common

Partial Public Class frmMainDatabaseTool
    Inherits System.Windows.Forms.Form

#Region "Enums"
    ''' <summary>
    ''' Type of the m_iCurrentSynchronizerMethod value that GetGlobalINIText writes to the second
    ''' line of the global INI text.
    ''' </summary>
    Enum APIServicesState
        AS_Unknown
        AS_SingleCabinet
        AS_MultiCabinetDirect
        AS_MultiCabinetProxy
    End Enum
    ''' <summary>
    ''' Status shown by a panel's picture box; NO_STATE hides the icon rather than choosing an
    ''' image.
    ''' </summary>
    Enum PanelState
        GOOD
        WARN
        BAD
        NO_STATE
    End Enum
#End Region

#Region "Main Form Functions"

    Sub SetMainTitle()

        Dim sUsername As String = NullToString(modLoggedInUser.LoggedInUser.GetName, "")
        If (Not g_Settings Is Nothing) Then
            Dim bIsNC As Boolean = g_Settings.NCUser
            sUsername = ""
        End If
        ' The title shows the localized product name, an "(Administrator)" marker when elevated,
        ' the Major.Minor.Build version and the licensed company.
        Me.Text = GetLocalizedResource("frmMain_1317_XPressEntry") & IIf(RunningAsAdmin(), " (Administrator) ", "") &
                " - " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & " - " & modXPressEntryLicense.g_sLicenseCompany
    End Sub

    ''' <summary>
    ''' Builds three CRLF-separated lines: the connection type and connection string, then the
    ''' synchronizer method and machine, then the service certificate identity.
    ''' btnChangeDatabase_Click saves this text to the global INI.
    ''' </summary>
    Public Function GetGlobalINIText() As String
        Dim sInfo As String = g_iConnType & "," & g_sConn & vbCrLf
        sInfo &= GetCurrentSynchronizerMethod() & "," & GetCurrentSynchronizerMachineName() & vbCrLf
        sInfo &= GetCurrentServiceCertificateIdentity()
        Return sInfo
    End Function

    Private Function GetCurrentServiceCertificateIdentity() As String
        Return m_sServiceCertIdentity
    End Function
    Private Function GetCurrentSynchronizerMethod() As APIServicesState
        Return m_iCurrentSynchronizerMethod
    End Function
    Private Function GetCurrentSynchronizerMachineName() As String
        Return m_sSynchronizerMachineName
    End Function

    ''' <summary>
    ''' If the panel holds more than one picture box, the last one wins. A panel with none is left
    ''' unchanged and the form icon is not recomputed.
    ''' </summary>
    Private Sub SetPanelState(ByRef pnl As Panel, ps As PanelState)
        Dim pb As PictureBox = Nothing
        For Each ct As Control In pnl.Controls
            If TypeOf ct Is PictureBox Then
                pb = ct
            End If
        Next
        If (Not pb Is Nothing) Then
            pb.Visible = True
            Select Case ps
                Case PanelState.GOOD
                    pb.Image() = My.Resources.tick
                    pb.Tag = "GOOD"
                Case PanelState.WARN
                    pb.Image() = My.Resources.waiting_approval
                    pb.Tag = "WARN"
                Case PanelState.BAD
                    pb.Image() = My.Resources.cancel
                    pb.Tag = "ERROR"
                ' A hidden picture box reads back as WARN in GetPanelState, because only visible
                ' controls with a GOOD or ERROR tag map to other states.
                Case PanelState.NO_STATE
                    pb.Tag = "NO_STATE"
                    pb.Visible = False
            End Select
            ' Every state change refreshes the form icon, so the icon always reflects the latest
            ' panel.
            SetFormIcon()

        End If
    End Sub
    ''' <summary>
    ''' The first visible control in the panel decides the result, so a visible label with any other
    ''' tag ahead of the picture box yields WARN. An empty panel also yields WARN, and NO_STATE is
    ''' never returned.
    ''' </summary>
    Private Function GetPanelState(ByRef pnl As Panel) As PanelState
        For Each ct As Control In pnl.Controls
            If ct.Tag = "GOOD" Then
                If ct.Visible Then
                    Return PanelState.GOOD
                End If
            ElseIf ct.Tag = "ERROR" Then
                If ct.Visible Then
                    Return PanelState.BAD
                End If
            Else
                If ct.Visible Then
                    Return PanelState.WARN
                End If
            End If
        Next
        Return PanelState.WARN
    End Function
    ''' <summary>
    ''' Rotates GOOD to BAD, BAD to WARN, and WARN to GOOD.
    ''' </summary>
    Private Sub CyclePanelState(ByRef pnl As Panel)
        Dim ps As PanelState = GetPanelState(pnl)
        Select Case ps
            ' 0 is PanelState.GOOD, the first enum member.
            Case 0
                SetPanelState(pnl, PanelState.BAD)
            Case PanelState.BAD
                SetPanelState(pnl, PanelState.WARN)
            Case Else
                SetPanelState(pnl, PanelState.GOOD)
        End Select

    End Sub
    ''' <summary>
    ''' Only direct children of the form tagged "STATUSPANEL" are counted; panels nested in other
    ''' containers are ignored.
    ''' </summary>
    Private Sub SetFormIcon()
        Dim nGood As Integer = 0
        Dim nWarn As Integer = 0
        Dim nBad As Integer = 0
        For Each ct As Control In Me.Controls
            If Not ct.Tag Is Nothing Then
                If ct.Tag = "STATUSPANEL" Then
                    Select Case GetPanelState(ct)
                        Case PanelState.WARN
                            nWarn += 1
                        Case PanelState.BAD
                            nBad += 1
                        Case Else
                            nGood += 1
                    End Select
                End If
            End If
        Next
        ' Green needs zero BAD and zero WARN panels, so a form with no status panels is green.
        ' Otherwise the icon is yellow while BAD panels are fewer than half the total: with 4
        ' panels, 1 BAD gives yellow and 2 BAD gives red.
        If nBad = 0 And nWarn = 0 Then
            'green!
            Me.Icon = My.Resources.ProgressSuccess
        ElseIf nBad < ((nGood + nBad + nWarn) / 2) Then
            'yellow!
            Me.Icon = My.Resources.ProgressWarn
        Else
            'red!
            Me.Icon = My.Resources.ProgressError
        End If
    End Sub
    ''' <summary>
    ''' Shows a status label's full text in a message box so long error messages can be read and
    ''' copied.
    ''' </summary>
    Private Sub LabelInfoBigger(sender As Object, e As EventArgs) Handles lblCurrentDatabaseStatus.Click, lblWebViewStatus.Click, lblCurrentDatabaseUserCanRunMigrations.Click, lblDatabaseVersionIsUpToDate.Click, lblServiceStatus.Click
        MsgBox(sender.Text, , "Message Details - CTRL-C to Copy")

    End Sub

#End Region
    ''' <summary>
    ''' The check runs on a background worker, and a click while it is running is ignored rather
    ''' than queued.
    ''' </summary>
    Private Sub btnCheckConnection_Click(sender As Object, e As EventArgs) Handles btnCheckConnection.Click
        If Not bwCheckDatabaseConnection.IsBusy Then
            bwCheckDatabaseConnection.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Works on copies of the global connection values. Only an accepted dialog applies them,
    ''' through SetGlobalConnString.
    ''' </summary>
    Private Sub btnChangeDatabase_Click(sender As Object, e As EventArgs) Handles btnChangeDatabase.Click
        Dim sConn As String = g_sConn
        Dim iType As DB_TYPES = g_iConnType
        If frmDBInfo.ShowSetDialogInfo(sConn, iType) = DialogResult.OK Then
            m_bDbChanged = True
            SetGlobalConnString(sConn, iType)
            Dim sErr As String = ""
            ' The check runs synchronously before saving; a failed connection falls through with
            ' no case, leaving the error that FinishCheckDatabaseConnection wrote.
            Select Case CheckDatabaseConnection()
                Case True
                    If Not CreateAndSaveGlobalINIIfNotExists(True, GetGlobalINIText(), sErr) Then
                        txtOutput.Text = "Error Saving Config: " & sErr
                        Exit Sub
                    Else
                        'successfully saved
                        g_Settings = Nothing
                        Call LoadConfigFileInformation()
                        If Not bwCheckDatabaseConnection.IsBusy Then
                            lblCurrentDatabaseStatus.Text = "Checking Database Connection"
                            bwCheckDatabaseConnection.RunWorkerAsync()

                            ' The service is stopped only when the background recheck was started,
                            ' the service was running and the tool is elevated. Buttons stay
                            ' disabled until tmrServiceStatus_Tick sees a settled state.
                            If (m_XPEServiceState = Ralvaria.Utilities.ServiceState.Running And m_bRunningAsAdmin) Then
                                If ServiceStop(XPE_SERVICE_NAME, sErr) Then
                                    lblServiceStatus.Text = "Stopping Service due to Database Change."
                                    btnStartService.Enabled = False
                                    btnStopService.Enabled = False
                                    SetPanelState(pnlServiceIsRunning, PanelState.WARN)
                                Else
                                    lblServiceStatus.Text = "Error Stopping: " & sErr
                                End If
                            End If

                        End If
                    End If
            End Select
        End If

    End Sub

    Private Sub btnValidateCurrentUserIsOwner_Click(sender As Object, e As EventArgs) Handles btnValidateCurrentUserIsOwner.Click
        ValidateCurrentUserIsOwner()
    End Sub
    ''' <summary>
    ''' Entry point for another application: the flags set here steer the auto-run chain, and the
    ''' form is then shown modally.
    ''' </summary>
    Public Function RunChangeDatabase(bAutoRun As Boolean, bAutoClose As Boolean, bAutoMigrate As Boolean) As DialogResult
        m_bAutoRun = bAutoRun
        m_bAutMigrate = bAutoMigrate
        m_bCloseAfterConfig = bAutoClose
        m_bRunningFromOtherApp = True
        Return Me.ShowDialog
    End Function
    ''' <summary>
    ''' SQLite shows only its type name, and types other than SQLite or SQL Server leave the box
    ''' empty.
    ''' </summary>
    Private Sub LoadCurrentDatabaseInfo()
        Dim txt As String = ""
        If g_iConnType = DB_TYPES.UNSPECIFIED Then
            txt &= "Not Set"
        ElseIf g_iConnType = DB_TYPES.SQLITE Then
            txt &= "Type:" & cDb.GetDbConnNameType(g_iConnType)
        ElseIf g_iConnType = DB_TYPES.SQLSERVER Then
            Dim tmptxt As String = ""
            ' Fills the form-level server fields from the connection string, which the lines below
            ' format as "SQL Server:" plus the server and, when an instance is set, a backslash
            ' and the instance (for example HOST\INST), then the database name on a second line.
            modSQLServerHelpers.ParseSQLServerConnectionString(g_sConn, sServerName, sServerInstance, sPort, sServerDatabase, bServerWinAuth, sServerUserName, sServerPassword)
            tmptxt = "SQL Server:" & sServerName
            tmptxt &= IIf(String.IsNullOrWhiteSpace(sServerInstance), "", "\" & sServerInstance)
            tmptxt &= vbCrLf & "Database:" & sServerDatabase
            txt &= tmptxt

        End If

        txtCurrentDatabaseInfo.Text = txt
    End Sub

#Region "Check Database Connection"

    ''' <summary>
    ''' Synchronous connection test on the calling thread. The status panel and label are updated
    ''' before the result is returned.
    ''' </summary>
    Private Function CheckDatabaseConnection() As Boolean
        Dim sErr As String = ""
        Dim bRet As Boolean
        bRet = TryDBConnection(g_sConn, sErr, g_iConnType)
        FinishCheckDatabaseConnection(bRet, sErr)
        Return bRet
    End Function
    ''' <summary>
    ''' A failure exits early, so auto-run only continues to the owner check after a successful
    ''' connection.
    ''' </summary>
    Private Sub FinishCheckDatabaseConnection(bRet As Boolean, sErr As String)
        If Not bRet Then
            lblCurrentDatabaseStatus.Text = "Database Error: " & sErr
            SetPanelState(pnlSetDatabaseConnection, PanelState.BAD)
            Exit Sub
        Else
            ' A working connection is remembered in the recent database list and unlocks the owner
            ' check button.
            AddConnectionToRecentDBList(g_sConn, g_iConnType)
            btnValidateCurrentUserIsOwner.Enabled = True
            lblCurrentDatabaseStatus.Text = "Database Connection Success"
            SetPanelState(pnlSetDatabaseConnection, PanelState.GOOD)

            bRet = True
        End If
        If m_bAutoRun Then
            ValidateCurrentUserIsOwner()

        End If

    End Sub
#End Region

#Region "Running Migrations"
    ''' <summary>
    ''' Does nothing if the owner check worker is already busy, so repeated auto-run calls do not
    ''' throw.
    ''' </summary>
    Private Sub ValidateCurrentUserIsOwner()
        If Not bwCheckDbUserIsOwner.IsBusy Then
            lblCurrentDatabaseUserCanRunMigrations.Text = "Checking User Permissions for Running Migrations"
            bwCheckDbUserIsOwner.RunWorkerAsync()
        End If
    End Sub

#End Region

#Region "Migration Checking / Running"
    Private Sub btnCheckMigration_Click(sender As Object, e As EventArgs) Handles btnCheckMigration.Click
        CheckMigrationVersionInformation()
    End Sub
    ''' <summary>
    ''' The same button starts migrations or, while the worker is busy, requests cancellation.
    ''' </summary>
    Private Sub btnRunMigrations_Click(sender As Object, e As EventArgs) Handles btnRunMigrations.Click
        If Not bwRunDatabaseMigrations.IsBusy Then
            CheckAndRunMigrations(True)
        Else
            ' Cancellation goes through the shared g_bMigrationCancelled flag rather than the
            ' worker's CancelAsync.
            g_bMigrationCancelled = True
            btnRunMigrations.Text = "Run Table Creation / Migrations"
        End If
    End Sub
    ''' <summary>
    ''' The input box defaults to the current version. Cancel or an empty entry returns an empty
    ''' string and changes nothing.
    ''' </summary>
    Private Sub SetDBVersionToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SetDBVersionToolStripMenuItem.Click
        Dim newDBVersion As String = InputBox("Enter the New Migration Number.", "Please be careful with this!", g_Settings.DBVersion)
        If Not String.IsNullOrEmpty(newDBVersion) Then
            Dim v As Integer = 0
            ' Only whole numbers are accepted; any other text is echoed back in the status label.
            If Integer.TryParse(newDBVersion, v) Then
                g_Settings.DBVersion = v
                lblDatabaseVersionIsUpToDate.Text = "Database Version Set to: '" & newDBVersion & "'"
                CheckMigrationVersionInformation()
            Else
                lblDatabaseVersionIsUpToDate.Text = "Could not parse input: '" & newDBVersion & "'"

            End If
        End If
    End Sub
    ''' <summary>
    ''' Resets the version stored on each selected table to 0 after the user picks tables and
    ''' confirms.
    ''' </summary>
    Private Sub SetTableVersionToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SetTableVersionToolStripMenuItem.Click
        Dim lstTables As New List(Of String)

        Dim sErr As String = ""

        With New frmSelectTables(lstTables)
            If (.ShowDialog(Me) = DialogResult.OK) Then
                If (MessageBox.Show("Are you sure you want to set the version of the selected tables to 0?", "Set Table Version", MessageBoxButtons.YesNo) = DialogResult.Yes) Then
                    lstTables = .SelectedTables
                    If SetTableVersionToZero(lstTables, sErr) Then
                        ' If the database version equals the newest migration (for example 120),
                        ' it is lowered by one (to 119) so the version check reports the database
                        ' as out of date and migrations can run again.
                        If g_Settings.DBVersion = GetMaxDBVersion() Then
                            g_Settings.DBVersion -= 1
                        End If
                        CheckMigrationVersionInformation()
                    Else
                        MessageBox.Show("Error Setting Table Version: " & sErr, "Set Table Version")
                    End If
                End If
            End If
        End With

    End Sub
    ''' <summary>
    ''' All tables are updated inside one transaction committed at the end. Any exception, including
    ''' one from opening the connection, is returned as sErr with False. An empty list commits an
    ''' empty transaction and returns True.
    ''' </summary>
    Private Function SetTableVersionToZero(lstTables As List(Of String), ByRef sErr As String) As Boolean
        Dim bRet As Boolean = True
        Try
            Dim cDb As New cDb(g_sConn, cDb.GetDbConnNameType(g_iConnType))
            Dim sConnErr As String = ""
            Using dbConn As DbConnection = cDb.CreateDbConnection(sConnErr)
                dbConn.Open()
                Dim tsDbTx As DbTransaction = dbConn.BeginTransaction()
                For Each sTbl In lstTables
                    AddOrUpdateExtendedPropertyDBVersion(sTbl, "0", dbConn, tsDbTx)
                Next
                tsDbTx.Commit()
                dbConn.Close()
            End Using
        Catch ex As Exception
            sErr = ex.Message
            bRet = False
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Returns True only when the newest migration number equals the database version. It also
    ''' enables and refreshes the web setup tab whenever settings are loaded.
    ''' </summary>
    Private Function CheckMigrationVersionInformation() As Boolean
        Dim bRet As Boolean = False
        Dim iMigrations As Integer = -1
        Dim iCurrentDBVersion = 0
        Try
            ' Settings are reloaded from the database each time. A constructor exception is
            ' swallowed, leaving g_Settings as it was before the call.
            g_Settings = New cProgramSettings(New cDb(g_sConn, cDb.GetDbConnNameType(g_iConnType)))
        Catch ex As Exception

        End Try
        If g_Settings IsNot Nothing Then
            iMigrations = GetMaxDBVersion()
            iCurrentDBVersion = g_Settings.DBVersion
        End If
        ' -1 means no settings were available, so it is reported as an unspecified type or as
        ' tables that may not exist yet.
        If iMigrations = -1 Then
            If g_iConnType = DB_TYPES.UNSPECIFIED Then
                bRet = False
                SetPanelState(pnlDatabaseVersionUpToDate, PanelState.BAD)
                lblDatabaseVersionIsUpToDate.Text = "Database Type Not Specified"
            Else
                bRet = False
                SetPanelState(pnlDatabaseVersionUpToDate, PanelState.WARN)
                lblDatabaseVersionIsUpToDate.Text = "Database Tables May Not Be Created Yet"
            End If
        ElseIf iMigrations = iCurrentDBVersion Then
            bRet = True
            SetPanelState(pnlDatabaseVersionUpToDate, PanelState.GOOD)
            lblDatabaseVersionIsUpToDate.Text = "Database Version is up to date at " & g_Settings.DBVersion

        Else
            bRet = False
            ' For example, a database at 55 with the newest migration at 57 shows both numbers and
            ' marks the panel BAD.
            lblDatabaseVersionIsUpToDate.Text = "Current DB Version: " &
            g_Settings.DBVersion & vbCrLf &
            "DB Version from App: " &
            iMigrations
            SetPanelState(pnlDatabaseVersionUpToDate, PanelState.BAD)
        End If
        If g_Settings IsNot Nothing Then
            tabWebSetup.Enabled = True
            LoadWebTab()
            Dim bRestartWebService As Boolean = False
            ' Either environment update can request a restart, and the web services are restarted
            ' once after both have run.
            UpdateEnvDatabase(bRestartWebService)
            SetEnvXPEWebServerSettings(bRestartWebService)
            If (bRestartWebService) Then
                RestartWebServices()
            End If
        Else
            tabWebSetup.Enabled = False
        End If


        Return bRet
    End Function
    ''' <summary>
    ''' Appends to one log file per run of the tool, named after m_sAppRunTime.
    ''' </summary>
    Private Sub LogMigrationInformation(sMsg As String, bSplash As Boolean)
        Dim sAppDataPath As String = GetAndCreateAppDataPath(True)
        Dim sMigrationLogFile As String = sAppDataPath & "migration_log_" & m_sAppRunTime & ".txt"

        ' The sortable "s" format with T replaced by a space gives timestamps such as "yyyy-MM-dd
        ' HH:mm:ss".
        Dim msg = String.Format("{0} : {1}", DateTime.Now.ToString("s").Replace("T", " "), sMsg)
        Using w As StreamWriter = File.AppendText(sMigrationLogFile)
            w.WriteLine(msg)
        End Using
        ' ReportProgress needs WorkerReportsProgress, which StartDBMigrationBackgroundWorker turns
        ' on before starting the worker.
        If bwRunDatabaseMigrations IsNot Nothing Then
            If bSplash Then
                bwRunDatabaseMigrations.ReportProgress(1, msg)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Confirms the database name, stops the running service before migrating, and, when up to date
    ''' and auto-running, starts the service and web services. bForceAndRun starts migrations even
    ''' without the auto-migrate flag.
    ''' </summary>
    Private Sub CheckAndRunMigrations(Optional bForceAndRun As Boolean = False)

        'run migrations here if needed.
        Dim sErr As String = ""
        Dim bValidataAndContinue As Boolean = True
        Dim sServerDatabase As String = ""
        Dim sConn As String = g_sConn
        modSQLServerHelpers.ParseSQLServerConnectionString(sConn, "", "", "", sServerDatabase, False, "", "")


        ' With Yes/No buttons only these two results are possible: Yes continues, and No marks the
        ' version panel BAD and stops here.
        If Not CheckDBNameContainsXPressEntry() Then
            Dim dr As DialogResult = MessageBox.Show("Database is not called XPressEntry. Please Confirm connection to the correct db.",
                                                        "Check DB Name",
                                                        MessageBoxButtons.YesNo)
            If dr = DialogResult.Yes Then
                bValidataAndContinue = True
            ElseIf dr = DialogResult.No Then
                SetPanelState(pnlDatabaseVersionUpToDate, PanelState.BAD)
                lblDatabaseVersionIsUpToDate.Text = "Database Is Not called XPressEntry. Please Confirm connection To the correct db."
                bValidataAndContinue = False
                Exit Sub
            End If
        End If


        ' The service is stopped only when the tool is elevated and the service is running.
        If Not CheckMigrationVersionInformation() Then

            If m_bRunningAsAdmin Then
                If m_XPEServiceState = Ralvaria.Utilities.ServiceState.Running Then
                    If ServiceStop(XPE_SERVICE_NAME, sErr) Then

                        lblDatabaseVersionIsUpToDate.Text = "Stopping Service"
                        lblDatabaseVersionIsUpToDate.Refresh()
                        ' The Static counter is reset on each entry, so every wait starts its dots
                        ' from zero.
                        Static iCount As Integer = 0
                        iCount = 0
                        Dim sStart As DateTime = Now
                        ' m_XPEServiceState is read again on each pass as well as by the status timer; the
                        ' loop gives up after 15 seconds and carries on whether or not the service
                        ' has stopped.
                        Do While m_XPEServiceState <> Ralvaria.Utilities.ServiceState.Stopped
                            m_XPEServiceState = ServiceInstaller.GetServiceStatus(XPE_SERVICE_NAME)
                            lblDatabaseVersionIsUpToDate.Text = "Stopping Service"
                            ' The label shows 0, 1, 2 and then 3 dots, and the counter wraps back
                            ' to 0 after 3. The loop runs on the UI thread, so Refresh is needed
                            ' to repaint while it spins.
                            For x = 0 To iCount - 1
                                lblDatabaseVersionIsUpToDate.Text &= "."
                                lblDatabaseVersionIsUpToDate.Refresh()
                            Next
                            iCount += 1
                            If iCount > 3 Then iCount = 0
                            If Now - sStart > New TimeSpan(0, 0, 15) Then
                                'timeout
                                Exit Do
                            End If
                        Loop
                    End If
                End If

            End If

            If m_bAutMigrate Or bForceAndRun Then
                ' The name was already confirmed above, so the worker is told not to check it
                ' again.
                StartDBMigrationBackgroundWorker(False)
            End If
            ' While a migration is pending, the service and web services are not started here.
            bValidataAndContinue = False

        Else
            SetPanelState(pnlDatabaseVersionUpToDate, PanelState.GOOD)
            lblDatabaseVersionIsUpToDate.Text = "Database Version is up to date at " & g_Settings.DBVersion
            bValidataAndContinue = True

        End If

        If bValidataAndContinue Then
            btnStopWebViewService.Enabled = True
            btnStartWebViewService.Enabled = True
            If m_bAutoRun Then

                If m_bRunningAsAdmin Then
                    ' Unknown is treated like Stopped, so a start is attempted. The wait below has
                    ' the same 15-second limit and dot animation as the stop loop.
                    If m_XPEServiceState = Ralvaria.Utilities.ServiceState.Stopped Or m_XPEServiceState = Ralvaria.Utilities.ServiceState.Unknown Then
                        If ServiceStart(XPE_SERVICE_NAME, sErr) Then

                            lblServiceStatus.Text = "Starting Service"
                            lblServiceStatus.Refresh()
                            Dim iCount As Integer = 0
                            iCount = 0
                            Dim sStart As DateTime = Now
                            Do While m_XPEServiceState <> Ralvaria.Utilities.ServiceState.Running
                                m_XPEServiceState = ServiceInstaller.GetServiceStatus(XPE_SERVICE_NAME)
                                lblServiceStatus.Text = "Starting Service"
                                lblServiceStatus.Refresh()
                                For x = 0 To iCount - 1
                                    lblServiceStatus.Text &= "."
                                    lblServiceStatus.Refresh()
                                Next
                                iCount += 1
                                If iCount > 3 Then iCount = 0
                                If Now - sStart > New TimeSpan(0, 0, 15) Then
                                    'timeout
                                    Exit Do
                                End If
                            Loop
                        End If
                    End If
                    ' Runs for an elevated auto-run whether or not the service start succeeded or
                    ' finished within the timeout.
                    StartWebServices()

                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' bCheckDBName is passed to the worker as its argument. A call while the worker is busy
    ''' changes nothing, including the button text.
    ''' </summary>
    Private Sub StartDBMigrationBackgroundWorker(Optional bCheckDBName As Boolean = True)
        If Not bwRunDatabaseMigrations.IsBusy Then
            btnRunMigrations.Text = "Cancel Migration"
            lblDatabaseVersionIsUpToDate.Text = "Migrating Database"
            bwRunDatabaseMigrations.WorkerReportsProgress = True
            bwRunDatabaseMigrations.WorkerSupportsCancellation = True
            bwRunDatabaseMigrations.RunWorkerAsync(bCheckDBName)

        End If
    End Sub

#End Region
    ''' <summary>
    ''' Both service buttons stay disabled until the status timer sees a settled state and
    ''' re-enables the right one.
    ''' </summary>
    Private Sub btnStartService_Click(sender As Object, e As EventArgs) Handles btnStartService.Click
        Dim sErr As String = ""
        If ServiceStart(XPE_SERVICE_NAME, sErr) Then
            lblServiceStatus.Text = "Service Starting: " & sErr
            btnStartService.Enabled = False
            btnStopService.Enabled = False
            SetPanelState(pnlServiceIsRunning, PanelState.WARN)
        Else
            lblServiceStatus.Text = "Error Starting: " & sErr
        End If
    End Sub

    Private Sub btnStopService_Click(sender As Object, e As EventArgs) Handles btnStopService.Click
        Dim sErr As String = ""
        If ServiceStop(XPE_SERVICE_NAME, sErr) Then
            lblServiceStatus.Text = "Service Stopping: " & sErr
            btnStartService.Enabled = False
            btnStopService.Enabled = False
            SetPanelState(pnlServiceIsRunning, PanelState.WARN)
        Else
            lblServiceStatus.Text = "Error Stopping: " & sErr
        End If
    End Sub
    ''' <summary>
    ''' Polls the service on each tick and keeps m_XPEServiceState current for the wait loops in
    ''' CheckAndRunMigrations.
    ''' </summary>
    Private Sub tmrServiceStatus_Tick(sender As Object, e As EventArgs) Handles tmrServiceStatus.Tick

        Static s As String = "."
        Dim bProcessing As Boolean = False
        m_XPEServiceState = ServiceInstaller.GetServiceStatus(XPE_SERVICE_NAME)
        If m_XPEServiceState = Ralvaria.Utilities.ServiceState.Running Then
            lblServiceStatus.Text = "Service is Running"
            btnStartService.Enabled = False
            If m_bRunningAsAdmin Then btnStopService.Enabled = True
            SetPanelState(pnlServiceIsRunning, PanelState.GOOD)
        ElseIf m_XPEServiceState = 0 Then
            lblServiceStatus.Text = "Service was Not Found. Reinstall XPressEntry!"
            If m_bRunningAsAdmin Then btnStartService.Enabled = True
            btnStopService.Enabled = False
            SetPanelState(pnlServiceIsRunning, PanelState.BAD)
        ElseIf m_XPEServiceState = Ralvaria.Utilities.ServiceState.Stopped Then
            lblServiceStatus.Text = "Service is Stopped"
            If m_bRunningAsAdmin Then btnStartService.Enabled = True
            btnStopService.Enabled = False
            SetPanelState(pnlServiceIsRunning, PanelState.BAD)
        Else
            btnStartService.Enabled = False
            btnStopService.Enabled = False
            lblServiceStatus.Text = "Service " & m_XPEServiceState.ToString
            bProcessing = True
        End If

        ' The Static prefix grows by one dot per transitional tick (2, 3, 4 dots, then back to 1)
        ' and resets as soon as a settled state is seen.
        If bProcessing Then
            s &= "."
            If s.Length > 4 Then
                s = "."
            End If
            lblServiceStatus.Text = s & " " & lblServiceStatus.Text
        Else
            s = "."
        End If


    End Sub

End Class
