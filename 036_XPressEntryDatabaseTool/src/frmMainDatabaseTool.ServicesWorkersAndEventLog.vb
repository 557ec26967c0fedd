' Drives the database tool's service and event-log panel. It starts, stops and polls three
' web-related Windows services through ServiceInstaller, and shows their combined state in a
' label, a status panel and the enabled state of the buttons. Background workers check the
' database connection, check whether the current user owns the database, and run table creation or
' migrations; each one hands a CheckConnectionResult to its completion handler on the UI thread.
' With auto-run set, a successful ownership check leads to migrations, and successful migrations
' start the main service, then the web services, and may close the form. A list view shows entries
' from two event logs, filtered by the event-source combo box and capped in length.
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Mail
Imports System.Reflection
Imports DbConnection = System.Data.Common.DbConnection
Imports SMTPConfig = Ralvaria.Models.SMTPConfig
Imports System.Security.Principal
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Forms
Imports Ralvaria.Utilities

Partial Public Class frmMainDatabaseTool
    Inherits System.Windows.Forms.Form

    Private Sub btnStartWebViewService_Click(sender As Object, e As EventArgs) Handles btnStartWebViewService.Click
        StartWebServices()
    End Sub

    Private Sub btnStopWebViewService_Click(sender As Object, e As EventArgs) Handles btnStopWebViewService.Click
        ' The status timer is turned on before any stop request, so the next ticks poll the three
        ' services and update the label, panel and buttons while they shut down.
        tmrWebServiceStatus.Enabled = True

        Dim sErr As String = ""
        Dim sTotalErr = ""
        ' The block runs if at least one of the three cached states is Running. Those states are
        ' refreshed only by the timer tick, so they can lag behind the real service state.
        If m_WebHostServiceState = ServiceState.Running Or
           m_WebServiceState = ServiceState.Running Or
           m_WebQueueServiceState = ServiceState.Running Then
            lblWebViewStatus.Text = "Stopping XPressEntryWebHost AND XPressEntryWebService AND XPressEntryQueue: " & sErr
            SetPanelState(pnlWebServiceIsRunning, PanelState.WARN)
            btnStartWebViewService.Enabled = False
            btnStopWebViewService.Enabled = False
            ' Services already Stopped are skipped. Each failure is turned into text by
            ' ServiceStop, so one failing service does not stop the attempts on the others.
            If m_WebHostServiceState <> ServiceState.Stopped AndAlso Not ServiceStop(XPE_WEB_HOST_NAME, sErr) Then
                sTotalErr = "Failed to stop XPressEntryWebHost: " & sErr & vbNewLine
            End If

            If m_WebServiceState <> ServiceState.Stopped AndAlso Not ServiceStop(XPE_WEB_SERVICE_NAME, sErr) Then
                sTotalErr &= "Failed to stop XPressEntryWebService: " & sErr
            End If

            If m_WebQueueServiceState <> ServiceState.Stopped AndAlso Not ServiceStop(XPE_WEB_QUEUE_NAME, sErr) Then
                sTotalErr &= "Failed to stop XPressEntryQueue: " & sErr
            End If

            ' The accumulated error text replaces the "Stopping" message only when some stop
            ' failed; otherwise the timer's next tick rewrites the label.
            If Not String.IsNullOrEmpty(sTotalErr) Then
                lblWebViewStatus.Text = sTotalErr
            End If
        End If

    End Sub

    ''' <summary>
    ''' Polls all three services each tick and sets the label, panel colour and buttons from their
    ''' combined state. The branches are checked in order: all Running, any NotFound, any Stopped or
    ''' Paused, and otherwise a transitional state shown with animated dots.
    ''' </summary>
    Private Sub tmrWebServiceStatus_Tick(sender As Object, e As EventArgs) Handles tmrWebServiceStatus.Tick
        ' Static, so the dot count survives between ticks. It goes "..", "...", "....", then back
        ' to "." while the services stay in a transitional state, and resets once a settled branch
        ' is reached.
        Static sDots As String = "."
        Dim bContinueDots As Boolean = False
        m_WebHostServiceState = ServiceInstaller.GetServiceStatus(XPE_WEB_HOST_NAME)
        m_WebServiceState = ServiceInstaller.GetServiceStatus(XPE_WEB_SERVICE_NAME)
        m_WebQueueServiceState = ServiceInstaller.GetServiceStatus(XPE_WEB_QUEUE_NAME)
        If m_WebHostServiceState = ServiceState.Running AndAlso m_WebServiceState = ServiceState.Running AndAlso m_WebQueueServiceState = ServiceState.Running Then
            lblWebViewStatus.Text = "Web Services are Running"
            btnStartWebViewService.Enabled = False
            ' The stop button is only enabled for an elevated instance, because stopping services
            ' needs administrator rights.
            If m_bRunningAsAdmin Then
                btnStopWebViewService.Enabled = True
            End If
            SetPanelState(pnlWebServiceIsRunning, PanelState.GOOD)
        ElseIf m_WebHostServiceState = ServiceState.NotFound _
            Or m_WebServiceState = ServiceState.NotFound _
            Or m_WebQueueServiceState = ServiceState.NotFound Then
            lblWebViewStatus.Text = "The XPressEntry Web Console is not installed"
            If m_bRunningAsAdmin Then
                btnStartWebViewService.Enabled = True
            End If

            btnStopWebViewService.Enabled = False
            btnStartWebViewService.Enabled = False
            SetPanelState(pnlWebServiceIsRunning, PanelState.NO_STATE)
        ElseIf m_WebHostServiceState = ServiceState.Stopped _
            Or m_WebHostServiceState = ServiceState.Paused _
            Or m_WebServiceState = ServiceState.Stopped _
            Or m_WebServiceState = ServiceState.Paused _
            Or m_WebQueueServiceState = ServiceState.Stopped _
            Or m_WebQueueServiceState = ServiceState.Paused Then
            Dim sText As String = ""
            Dim bPause = False
            ' Each stopped service sets its own bit: web service 1, web host 2, queue 4. ALL is 1
            ' Or 2 Or 4 = 7, so the per-service text is replaced only when all three are stopped.
            ' A paused service sets no bit; for example, web service paused with the other two
            ' stopped gives 6 and keeps the detailed text.
            Dim ALL As Integer = 7
            Dim WEB_SERVICE_BIT As Integer = 0
            Dim WEBHOST_SERVICE_BIT As Integer = 1
            Dim QUEUE_SERVICE_BIT As Integer = 2
            Dim iStopped As Integer = 0
            If m_WebServiceState = ServiceState.Stopped Then
                sText &= "Web Service is Stopped. "
                iStopped = iStopped Or (1 << WEB_SERVICE_BIT)
            ElseIf m_WebServiceState = ServiceState.Paused Then
                sText &= "Web Service is Paused. "
                bPause = True
            End If

            If m_WebHostServiceState = ServiceState.Stopped Then
                sText &= "Web Host Service is Stopped. "
                iStopped = iStopped Or (1 << WEBHOST_SERVICE_BIT)
            ElseIf m_WebHostServiceState = ServiceState.Paused Then
                sText &= "Web Host Service is Paused. "
                bPause = True
            End If

            If m_WebQueueServiceState = ServiceState.Stopped Then
                sText &= "Queue Service is Stopped. "
                iStopped = iStopped Or (1 << QUEUE_SERVICE_BIT)
            ElseIf m_WebQueueServiceState = ServiceState.Paused Then
                sText &= "Queue Service is Paused. "
                bPause = True
            End If

            If iStopped = ALL Then
                sText = "All Web Services are Stopped"
            End If


            lblWebViewStatus.Text = sText
            If m_bRunningAsAdmin Then
                btnStartWebViewService.Enabled = True
            End If

            ' Stop stays available only when something is paused, since a paused service can still
            ' be stopped.
            btnStopWebViewService.Enabled = bPause
            SetPanelState(pnlWebServiceIsRunning, PanelState.BAD)
        Else
            btnStartWebViewService.Enabled = False
            btnStopWebViewService.Enabled = False
            lblWebViewStatus.Text = "XPressEntry Web Host " & m_WebHostServiceState.ToString() & vbNewLine & "XPressEntry Web Service " & m_WebServiceState.ToString()
            bContinueDots = True
        End If

        If bContinueDots Then
            sDots &= "."
            If sDots.Length > 4 Then
                sDots = "."
            End If
            lblWebViewStatus.Text = sDots & " " & lblWebViewStatus.Text
        Else
            sDots = "."
        End If
    End Sub

    ''' <summary>
    ''' Checks the web configuration first. Only if every required key is filled does it request a
    ''' start of the web host, web service and queue, then hands progress tracking to the status
    ''' timer.
    ''' </summary>
    Private Sub StartWebServices()
        If Not Directory.Exists(txtXPEWebPath.Text) Then
            SetPanelState(pnlWebServiceIsRunning, PanelState.WARN)
            lblWebViewStatus.Text = "XPressEntry Web Not Installed"
        End If

        Dim lsKeysNotFilled As New List(Of String)
        ' VerifyWebViewConfig fills lsKeysNotFilled with the keys that have no value; that list
        ' feeds the error message below when verification fails.
        Dim bVerified As Boolean = VerifyWebViewConfig(lsKeysNotFilled)
        If bVerified Then
            Dim sErr As String = ""
            ' VB's And evaluates every operand, so all three starts are attempted even if an
            ' earlier one fails. sErr then holds the message of the last failure.
            If ServiceStart(XPE_WEB_HOST_NAME, sErr) And
               ServiceStart(XPE_WEB_SERVICE_NAME, sErr) And
               ServiceStart(XPE_WEB_QUEUE_NAME, sErr) Then
                lblWebViewStatus.Text = "Starting Web Services: " & sErr
                btnStartWebViewService.Enabled = False
                btnStopWebViewService.Enabled = False
                SetPanelState(pnlWebServiceIsRunning, PanelState.WARN)
                tmrWebServiceStatus.Enabled = True
            Else
                lblWebViewStatus.Text = "Error Starting Web Services: " & sErr
            End If
        Else
            Dim sErr = "Web View config is missing: "
            ' Keys are joined with a trailing comma; for example, missing keys A and B give "Web
            ' View config is missing: A,B,".
            For Each sKey In lsKeysNotFilled
                sErr &= sKey & ","
            Next
            lblWebViewStatus.Text = sErr
            SetPanelState(pnlWebServiceIsRunning, PanelState.BAD)
        End If
    End Sub

    ''' <summary>
    ''' Wraps ServiceInstaller.StopService so that any exception becomes a False return, with its
    ''' message in sErr. sErr is left unchanged on success.
    ''' </summary>
    Private Function ServiceStop(ByVal sServiceName As String, ByRef sErr As String) As Boolean
        Try
            ServiceInstaller.StopService(sServiceName)
            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same exception-to-result wrapping as ServiceStop, for starting a service.
    ''' </summary>
    Private Function ServiceStart(ByVal sServiceName As String, ByRef sErr As String) As Boolean
        Try
            ServiceInstaller.StartService(sServiceName)
            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        End Try
    End Function

    Private Function ServiceIsInstalled(sServiceName As String) As Boolean
        Return ServiceInstaller.ServiceIsInstalled(sServiceName)
    End Function

    Private Sub chkAutoRun_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutoRun.CheckedChanged
        ' The guard stops the initial checkbox values set during form load from overwriting the
        ' field; only user changes after loading are copied.
        If m_bFormLoading Then Return
        m_bAutoRun = chkAutoRun.Checked
    End Sub

    Private Sub chkCloseAfterConfigFile_CheckedChanged(sender As Object, e As EventArgs) Handles chkCloseAfterConfigFile.CheckedChanged
        If m_bFormLoading Then Return
        m_bCloseAfterConfig = chkCloseAfterConfigFile.Checked
    End Sub

    Private Sub chkAutoMigrate_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutoMigrate.CheckedChanged
        If m_bFormLoading Then Return
        m_bAutMigrate = chkAutoMigrate.Checked
    End Sub

    Private Sub btnDone_Click(sender As Object, e As EventArgs) Handles btnDone.Click
        ' When the form was opened by another application, setting DialogResult closes the modal
        ' dialog and passes OK back to the caller; otherwise the form is closed directly.
        If m_bRunningFromOtherApp Then
            Me.DialogResult = DialogResult.OK
        Else
            Me.Close()
        End If
    End Sub

    Private Sub ImportDataToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ImportDataToolStripMenuItem.Click
        Dim frmImport As New frmImportDatabase
        ' The import form receives CreateDatabaseTables as a delegate, so it can create the tables
        ' in the target database as part of the import.
        If frmImport.ShowForm(m_sInitialSQLiteDB, AddressOf CreateDatabaseTables) = DialogResult.OK Then
            MsgBox("Import Okay")
        Else
            MsgBox("Import Error")
        End If

    End Sub

    Private Sub QuitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles QuitToolStripMenuItem.Click
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub RunAsAdministratorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RunAsAdministratorToolStripMenuItem.Click
        'https://www.codeproject.com/Tips/1047690/Calling-an-Application-with-Administrative-Rights
        '   revised to use es16

        Dim args As String() = Nothing ' Keep empty. It's better to retrieve modified command-line arguments from this application (in the called applications code).

        Try
            ' Drops the program path (element 0) and any "elevate" argument, compared
            ' case-insensitively, before the remaining arguments are passed on to the new
            ' instance.
            args = Environment.GetCommandLineArgs.Skip(1) _
                      .Where(Function(a As String) As Boolean
                                 Return a.ToLowerInvariant <> "elevate"
                             End Function).ToArray
        Catch ex As Exception
            ' Handle.
            args = Nothing
        End Try

        Dim psi As New ProcessStartInfo()
        ' UseShellExecute must be True for the "runas" verb to take effect. The shell then shows
        ' the elevation prompt.
        psi.UseShellExecute = True
        psi.CreateNoWindow = True
        psi.WorkingDirectory = Environment.CurrentDirectory
        psi.FileName = Application.ExecutablePath
        ' The new instance always gets "dbsetup" as its first argument, followed by the filtered
        ' original arguments separated by spaces.
        psi.Arguments = "dbsetup" &
            (If(args IsNot Nothing AndAlso args.Count > 0, " " & String.Join(" ", args), ""))

        psi.Verb = "runas" ' Indicates to elevate privileges.

        ' If the user declines elevation, Process.Start throws and the catch leaves this instance
        ' running unchanged.
        Try
            Dim p As Process = Process.Start(psi)

            ' This instance closes only when the elevated instance actually started and has not
            ' already exited.
            If p IsNot Nothing AndAlso Not p.HasExited Then
                ' Optional: Close this first (current) process instance.
                Me.Close()
            End If
        Catch ex As Exception
            ' Process was terminated.
            ' Handle, log, whatever...

        End Try
    End Sub

    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        frmAboutBox.Show()
    End Sub

#Region "bwCheckDatabaseConnection"


    ''' <summary>
    ''' Runs on a worker thread. It tests the global connection string and connection type, and
    ''' passes the outcome through e.Result to the completion handler.
    ''' </summary>
    Private Sub bwCheckDatabaseConnection_DoWork(ByVal sender As Object, _
ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bwCheckDatabaseConnection.DoWork
        Dim bRet As Boolean = False
        Dim sErr As String = ""

        bRet = modDatabase.TryDBConnection(modDatabase.g_sConn, sErr, modDatabase.g_iConnType)
        e.Result = New CheckConnectionResult(bRet, sErr)

    End Sub

    ''' <summary>
    ''' Shared result carrier for all three background workers: a success flag plus a message, which
    ''' is an error on failure and, for the ownership check, also a status text.
    ''' </summary>
    Private Structure CheckConnectionResult
        Dim bRet As Boolean
        Dim sErr As String
        Public Sub New(_bRet As Boolean, _sErr As String)
            bRet = _bRet
            sErr = _sErr
        End Sub
    End Structure
    ''' <summary>
    ''' Runs on the UI thread after DoWork and hands the unpacked result to
    ''' FinishCheckDatabaseConnection.
    ''' </summary>
    Private Sub bwCheckDatabaseConnection_RunWorkerCompleted(sender As Object, e As ComponentModel.RunWorkerCompletedEventArgs) Handles bwCheckDatabaseConnection.RunWorkerCompleted
        Dim res As CheckConnectionResult = CType(e.Result, CheckConnectionResult)
        FinishCheckDatabaseConnection(res.bRet, res.sErr)
    End Sub
#End Region

#Region "bwCheckDbUserIsOwner"


    Private Sub bwCheckDbUserIsOwner_DoWork(ByVal sender As Object, _
ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bwCheckDbUserIsOwner.DoWork
        Dim bRet As Boolean = False
        Dim sErr As String = ""

        ' A return value of zero or more from CurrentUserIsDBOwner counts as success; a negative
        ' value counts as failure.
        bRet = CurrentUserIsDBOwner(sErr) >= 0
        e.Result = New CheckConnectionResult(bRet, sErr)

    End Sub

    Private Sub bwCheckDbUserIsOwner_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwCheckDbUserIsOwner.RunWorkerCompleted
        Dim res As CheckConnectionResult = CType(e.Result, CheckConnectionResult)
        ' The label shows the message from the ownership check whether or not it succeeded.
        lblCurrentDatabaseUserCanRunMigrations.Text = res.sErr

        If res.bRet = False Then
            SetPanelState(pnlCurrentDatabaseUserHasPermissions, PanelState.BAD)
        Else
            SetPanelState(pnlCurrentDatabaseUserHasPermissions, PanelState.GOOD)
        End If
        ' The migration buttons are enabled only after the ownership check succeeds. With auto-run
        ' on, the same check moves straight on to checking and running migrations.
        If res.bRet Then
            btnCheckMigration.Enabled = True
            btnRunMigrations.Enabled = True
            If m_bAutoRun Then
                CheckAndRunMigrations(False)
            End If
        End If
    End Sub


#End Region


    Private Sub bwRunDatabaseMigrations_DoWork(ByVal sender As Object,
        ByVal e As ComponentModel.DoWorkEventArgs) Handles bwRunDatabaseMigrations.DoWork
        Dim bRet As Boolean = False
        Dim sErr As String = ""
        ' The worker argument is the force-create flag, supplied by the code that starts this
        ' worker.
        Dim bForceCreateTables As Boolean = e.Argument
        ' LogMigrationInformation is passed as the logging callback for CreateDatabaseTables.
        bRet = CreateDatabaseTables(sErr, AddressOf LogMigrationInformation, bForceCreateTables)
        e.Result = New CheckConnectionResult(bRet, sErr)
    End Sub


    Private Sub bwRunDatabaseMigrations_RunWorkerCompleted(sender As Object, e As ComponentModel.RunWorkerCompletedEventArgs) Handles bwRunDatabaseMigrations.RunWorkerCompleted
        Dim res As CheckConnectionResult = CType(e.Result, CheckConnectionResult)
        FinishRunDBMigrations(res.bRet, res.sErr)
    End Sub

    Private Sub bwRunDatabaseMigrations_ProgressChanged(sender As Object, e As ComponentModel.ProgressChangedEventArgs) Handles bwRunDatabaseMigrations.ProgressChanged
        ' ProgressChanged expects UserState to be a string and shows it at once in the version
        ' label.
        Dim saProgressInfo As String = e.UserState
        lblDatabaseVersionIsUpToDate.Text = saProgressInfo
        lblDatabaseVersionIsUpToDate.Refresh()
    End Sub

    ''' <summary>
    ''' Resets the migrate button text, reports the result in the version panel and, on success with
    ''' auto-run, continues the automated setup chain.
    ''' </summary>
    Private Sub FinishRunDBMigrations(ByVal bRet As Boolean, sErr As String)
        btnRunMigrations.Text = "Run Table Creation / Migrations"
        If bRet = False Then
            lblDatabaseVersionIsUpToDate.Text = "Error: " & sErr
            SetPanelState(pnlDatabaseVersionUpToDate, PanelState.BAD)
        Else
            SetPanelState(pnlDatabaseVersionUpToDate, PanelState.GOOD)
            lblDatabaseVersionIsUpToDate.Text = "Database Version migrated to " & g_Settings.DBVersion
        End If
        If bRet Then
            btnStopWebViewService.Enabled = True
            btnStartWebViewService.Enabled = True
            If m_bAutoRun Then

                ' when m_bRunningAsAdmin
                '   then start the XPE service
                If m_bRunningAsAdmin AndAlso (m_XPEServiceState = ServiceState.Stopped Or m_XPEServiceState = ServiceState.Unknown) Then
                    If ServiceStart(XPE_SERVICE_NAME, sErr) Then
                        lblServiceStatus.Text = "Starting Service"
                        lblServiceStatus.Refresh()
                        ' The counter is reset to 0 before each use. It cycles through 0 to 3 dots
                        ' appended to "Starting Service" while polling.
                        Static dots As Integer = 1

                        dots = 0
                        Dim dtOrig = Now()
                        ' Polls the service on the UI thread until it reports Running, or until 15
                        ' seconds have passed since dtOrig. The state is refreshed at the end of
                        ' each pass, so the first check uses the cached value.
                        While m_XPEServiceState <> ServiceState.Running
                            lblServiceStatus.Text = "Starting Service"
                            lblServiceStatus.Refresh()
                            For i = 0 To dots - 1
                                lblServiceStatus.Text &= "."
                                lblServiceStatus.Refresh()
                            Next
                            dots += 1
                            If dots > 3 Then
                                dots = 0
                            End If
                            If Now() - dtOrig > New TimeSpan(0, 0, 15) Then
                                Exit While
                            End If
                            m_XPEServiceState = ServiceInstaller.GetServiceStatus(XPE_SERVICE_NAME)
                        End While
                    Else
                        lblServiceStatus.Text = "Error Starting Service: " & sErr
                        lblServiceStatus.Refresh()
                    End If
                End If

                ' regardless if we just started XPE service or not, then start the web services
                StartWebServices()

                If m_bAutoRun AndAlso m_bCloseAfterConfig Then
                    btnDone_Click(Nothing, Nothing)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Event-log callback. It sorts an entry into the web-console filter when its source,
    ''' lowercased, is "webconsole", and otherwise into the XPressEntry filter.
    ''' </summary>
    Private Sub EntryWritten(sender As Object, e As System.Diagnostics.EntryWrittenEventArgs)
        Dim bWebLog = (e.Entry.Source.ToLower() = "webconsole")
        If shouldShowLogType(bWebLog) Then
            InsertEntry(e.Entry)
            ' A column width of -1 makes the list view resize the info column to fit its longest
            ' item.
            lsvEventLog.Columns(chInfo.Index).Width = -1
        End If
    End Sub

    ''' <summary>
    ''' Builds one list row: type, source, time and message, with the entry itself kept in Tag for
    ''' the details pane. Errors are shown in red, warnings in orange, and everything else in black
    ''' on white.
    ''' </summary>
    Private Function FormatItemWithIDAndObjectFromEventLogEntry(ee As System.Diagnostics.EventLogEntry) As ListViewItem
        Dim item As New ListViewItem(ee.EntryType.ToString())
        item.SubItems.Add(ee.Source)
        item.SubItems.Add(CStr(ee.TimeGenerated))
        ' VB string literals have no escapes, so this replaces the four literal characters
        ' backslash-r-backslash-n with a real line break.
        item.SubItems.Add(ee.Message.Replace("\r\n", vbNewLine))
        item.Tag = ee
        Dim fcol As Color = Color.Black
        Dim bcol As Color = Color.White
        If ee.EntryType = EventLogEntryType.Error Then  'red
            fcol = Color.Red
        ElseIf ee.EntryType = EventLogEntryType.Warning Then  'orange
            fcol = Color.Orange
        End If

        item.ForeColor = fcol
        item.BackColor = bcol
        Return item
    End Function

    Private Sub AddEntry(ee As System.Diagnostics.EventLogEntry)
        lsvEventLog.Items.Add(FormatItemWithIDAndObjectFromEventLogEntry(ee))
    End Sub

    ''' <summary>
    ''' New entries go to the top, so the list stays newest first.
    ''' </summary>
    Private Sub InsertEntry(ee As System.Diagnostics.EventLogEntry)
        lsvEventLog.Items.Insert(0, FormatItemWithIDAndObjectFromEventLogEntry(ee))
        ' trim to MaxEntries

        If lsvEventLog.Items.Count > My.Settings.MaxListViewItems Then
            ' Rows past MaxListViewItems are the oldest ones, at the bottom. They are copied into
            ' a separate list before removal so that the Items collection is not changed while it
            ' is being enumerated. For example, with a limit of 500 and 501 rows, one row is
            ' removed.
            Dim lstToRemove = lsvEventLog.Items.Cast(Of ListViewItem).Skip(My.Settings.MaxListViewItems).ToList
            For Each it In lstToRemove
                lsvEventLog.Items.Remove(it)
            Next
        End If

    End Sub

    Private Sub lsvEventLog_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lsvEventLog.SelectedIndexChanged
        ' Details are shown only for a single selection, and they are rebuilt from the
        ' EventLogEntry stored in the row's Tag.
        If lsvEventLog.SelectedItems.Count = 1 Then
            Dim lvItem = lsvEventLog.SelectedItems(0)
            If lvItem IsNot Nothing Then
                Dim ee As EventLogEntry = CType(lvItem.Tag, EventLogEntry)
                txtEventDetails.Text = "Type:" & ee.EntryType.ToString() & vbNewLine &
                                    "Log: " & ee.Source & vbNewLine &
                                    "Time: " & ee.TimeGenerated & vbNewLine &
                                    "Message:" & ee.Message.Replace("\r\n", vbNewLine) & vbNewLine
            End If
        End If
    End Sub


    Private Sub TabControl1_Selecting(sender As Object, e As TabControlCancelEventArgs) Handles tcConfigTool.Selecting
        ' Until g_Settings is loaded, only the first tab can be selected; any other tab is
        ' cancelled.
        If g_Settings Is Nothing Then
            If e IsNot Nothing AndAlso e.TabPageIndex > 0 Then
                e.Cancel = True
                Return
            End If
        End If


        ' On each tab change, the list is rebuilt from both logs as allowed by the source filter.
        ' The entries are merged and sorted oldest first, and the walk below then adds them newest
        ' first.
        Dim FullList As New List(Of EventLogEntry)
        If shouldShowLogType(False) AndAlso XPressEntryEventLog IsNot Nothing Then
            For Each item As EventLogEntry In XPressEntryEventLog.Entries
                FullList.Add(item)
            Next
        End If
        If shouldShowLogType(True) AndAlso WebConsoleEventLog IsNot Nothing Then
            For Each item As EventLogEntry In WebConsoleEventLog.Entries
                FullList.Add(item)
            Next
        End If

        FullList = FullList.OrderBy(Function(ff) ff.TimeGenerated).ToList

        Dim ShowNumberOfEntries As Integer = 200
        Dim iCount = FullList.Count

        txtEventDetails.Text = "There are " & iCount & " Entries in XPressEntry Log. Loading Last " & ShowNumberOfEntries

        lsvEventLog.Items.Clear()
        If iCount > 0 Then
            ' Both ends of the walk are inclusive. With 1000 entries, indices 999 down to 800 are
            ' added, which is 200 items, newest first because FullList is sorted oldest first.
            Dim iIdx = iCount - 1
            Dim iEnd = iIdx - ShowNumberOfEntries + 1
            If iEnd < 0 Then
                iEnd = 0
            End If
            ' BeginUpdate suppresses repainting while up to 200 rows are added.
            lsvEventLog.BeginUpdate()
            While iIdx >= iEnd
                Dim en = FullList(iIdx)
                AddEntry(en)
                iIdx -= 1
            End While
            lsvEventLog.EndUpdate()
        End If
        AutoResizeLsvEventColumns()
    End Sub


    ''' <summary>
    ''' Maps the combo box selection, compared in lowercase, to a yes or no for one log. "all" shows
    ''' both logs, "web console" shows only the web log, "xpressentry" shows only the main log, and
    ''' any other value shows neither.
    ''' </summary>
    Private Function shouldShowLogType(bWebConsole As Boolean) As Boolean
        Dim bShow As Boolean = False
        Dim sShow As String = cboEventSource.SelectedItem.tolower()
        If bWebConsole Then
            If sShow = "all" Or sShow = "web console" Then
                bShow = True
            End If
        Else
            If sShow = "all" Or sShow = "xpressentry" Then
                bShow = True
            End If
        End If

        Return bShow
    End Function
End Class
