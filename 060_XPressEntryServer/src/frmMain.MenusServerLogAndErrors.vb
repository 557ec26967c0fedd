' Handles the main window's menu commands, the server log tab, the sliding error panel, throttled
' zone occupancy refreshes and the spreading of changed settings. The server log search builds one
' WHERE clause, which both the paged grid (LoadServerLog) and the export button use. Paging state
' is held in m_iPageLocation and m_iLastPage. m_bFillingLog stops the page box's TextChanged from
' reloading while a load is writing to it. Zone occupancy requests from any thread go through
' RefreshZoneOccupancies, which can defer them with a one-shot timer guarded by two locks, while
' the actual refresh is always marshalled onto the UI thread. Error messages open and close
' through two timers that widen or narrow the panel by five pixels each tick.
Imports Ralvaria.DatabaseSync
Imports System.Globalization
Imports System.Threading
Imports Ionic.Zip
Imports XPressReports
Imports System.ComponentModel
Imports System.IO
Imports XPressEntryForms
Imports System.Runtime.CompilerServices
Imports Ralvaria.Controls
Imports System.Data.Common
Imports Ralvaria.Utilities

Partial Public Class frmMain
    Inherits Ralvaria.Forms.frmRTLBase

    ' To be thread safe when checking for time elapsed from last zone occupancy update request

    'Required by the Windows Form Designer

    ' Export log button
    Private Sub btnLogExport_Click(sender As Object, e As EventArgs) Handles btnLogExport.Click
        ' On No nothing is created. On Yes the export base name is the app data folder plus a
        ' timestamp to the second, so two exports in the same second share one name.
        Dim result = MsgBox(GetLocalizedResource("frmMain_16485_This_will_create_an_exported_version_of_your_search_Press_Yes_to_Continue"), MsgBoxStyle.YesNo, GetLocalizedResource("frmMain_6013_1_Please_Confirm"))
        If (result = MsgBoxResult.Yes) Then
            Dim backupDir = Ralvaria.Utilities.modGeneral.GetAndCreateAppDataPath(True)
            ' The base name has no extension. Each branch adds .db3 or .sql for the working file
            ' and .zip for the archive, so both end with the same zip path, which is copied to the
            ' clipboard.
            Dim exportFile As String = backupDir + "server_log_export_" + Format(Now, "yyyy_MM_dd-HHmmss")


            ' For SQLite, a new database file is attached and the rows matching the current search
            ' are copied into it, so this export keeps the grid's filters.
            If (g_iConnType = modDatabase.DB_TYPES.SQLITE) Then
                Dim backupFile As String = exportFile + ".db3"

                Dim strWhere = BuildServerLogActivitySQLWhere()
                ' Single quotes in the path are doubled so that the path stays a valid SQL string
                ' literal.
                Dim sqlAttachQuery = "ATTACH DATABASE '" + backupFile.Replace("'", "''") + "' AS [backup]"
                ' The search clause is appended as text, and ORDER BY id ASC copies the rows
                ' oldest first, the reverse of the grid's newest-first order.
                Dim sqlBackupTables = "CREATE table backup.server_log_backup AS SELECT *  FROM main.server_logs " + strWhere + " ORDER BY id ASC "


                Dim DBBackup As DbConnection = Nothing
                Try
                    ' A separate connection is opened because an SQLite ATTACH applies only to the
                    ' connection that runs it. Closing this connection in Finally detaches the
                    ' backup file again.
                    DBBackup = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
                    DBBackup.Open()
                    ' One command object runs both statements in order; the attach must come first
                    ' because the CREATE statement names the backup schema.
                    Using DbCommandAttach = NewDbCommand(sqlAttachQuery, DBBackup)
                        DbCommandAttach.CommandText = sqlAttachQuery
                        DbCommandAttach.ExecuteNonQuery()

                        DbCommandAttach.CommandText = sqlBackupTables
                        DbCommandAttach.ExecuteNonQuery()
                    End Using
                Catch ex As Exception
                    ' On failure the message is shown and the method returns before any zip or
                    ' clipboard step runs.
                    MsgBox(ex.Message, MsgBoxStyle.OkOnly)
                    Return
                Finally
                    If Not DBBackup Is Nothing Then
                        If DBBackup.State = ConnectionState.Open Then DBBackup.Close()
                        DBBackup.Dispose()
                    End If
                End Try

                ' The .db3 file is stored at the archive's root (empty folder path) and then
                ' deleted, so only the zip is left.
                Using backupZip As New ZipFile(exportFile + ".zip")
                    backupZip.AddFile(exportFile + ".db3", "")
                    backupZip.Save()
                End Using

                File.Delete(exportFile + ".db3")
            Else
                ' The other branch scripts the server_logs table's data with SQL Server Management
                ' Objects into a .sql file and then zips it.
                Dim path As String = exportFile + ".sql"

                Using writer As StreamWriter = New StreamWriter(path)
                    Using Db = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
                        ' The connection from NewDBConnection is assigned to a SqlConnection here,
                        ' so this branch depends on it being a SQL Server connection.
                        Dim sqlConnection1 As SqlClient.SqlConnection = Db
                        Dim server = New Microsoft.SqlServer.Management.Smo.Server(New Microsoft.SqlServer.Management.Common.ServerConnection(sqlConnection1))
                        Dim scripter = New Microsoft.SqlServer.Management.Smo.Scripter(server)

                        ' Schema options are set here, but ScriptSchema is turned off further
                        ' down, so the output holds data statements only.
                        scripter.Options.IncludeIfNotExists = True
                        scripter.Options.ScriptDrops = False
                        scripter.Options.WithDependencies = False
                        scripter.Options.Indexes = True  'Indexes
                        scripter.Options.DriAllConstraints = False  'keys and constraints.


                        Dim DbCatalog As Microsoft.SqlServer.Management.Smo.Database
                        DbCatalog = server.Databases(Db.Database)
                        Dim TablesToMigrate As Microsoft.SqlServer.Management.Sdk.Sfc.Urn() = Nothing
                        ' Only the non-system table named server_logs is picked, and the loop
                        ' stops at the first match.
                        For Each Tb As Microsoft.SqlServer.Management.Smo.Table In DbCatalog.Tables
                            If Not Tb.IsSystemObject Then
                                If Tb.Name = "server_logs" Then
                                    TablesToMigrate = {New Microsoft.SqlServer.Management.Sdk.Sfc.Urn(Tb.Urn)}
                                    Exit For
                                End If
                            End If


                        Next

                        ' This branch scripts every row of the table; the search clause built
                        ' above is used only by the SQLite branch.
                        scripter.Options.ScriptData = True
                        scripter.Options.ScriptSchema = False
                        For Each line As String In scripter.EnumScript(TablesToMigrate)
                            writer.WriteLine(line)
                        Next
                    End Using
                End Using

                Using backupZip As New ZipFile(exportFile + ".zip")
                    backupZip.AddFile(exportFile + ".sql", "")
                    backupZip.Save()
                End Using
            End If

            ' The clipboard gets the zip's full path in both branches.
            Clipboard.SetText(exportFile + ".zip")

            Dim response = MsgBox(GetLocalizedResource("frmMain_16534_Backup_File_Created_The_file_location_is_saved_to_your_clipboardWould_you_like_to_open_the_directory_it_is_saved_in"), MsgBoxStyle.YesNo)

            If (response = MsgBoxResult.Yes) Then
                Dim appDataDir = Ralvaria.Utilities.modGeneral.GetAndCreateAppDataPath(True)
                ' Process.Start on a folder path opens it in the shell's file browser.
                Process.Start(appDataDir)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Read-only text boxes get no highlight. Other controls are skipped when they have no parent
    ''' or their parent's control collection is read-only. resetFlag runs only when
    ''' addHighlightGradient reports True.
    ''' </summary>
    Private Sub HighlightControl_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles trvZonesDoors.GotFocus
        Dim ctl As Control = DirectCast(sender, Control)
        If TypeOf ctl Is TextBox Then
            If DirectCast(ctl, TextBox).ReadOnly Then Return
        ElseIf ctl.Parent Is Nothing OrElse ctl.Parent.Controls.IsReadOnly Then
            Return
        End If

        If Ralvaria.Forms.modHighlight.addHighlightGradient(ctl) Then
            Ralvaria.Forms.modHighlight.resetFlag()
        End If
    End Sub
    Private Sub HighlightControl_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles trvZonesDoors.LostFocus
        Dim ctl As Control = DirectCast(sender, Control)
        Ralvaria.Forms.modHighlight.removeHighlightGradient(ctl)
    End Sub
    ''' <summary>
    ''' Walks the control tree recursively and skips BindingNavigators and everything inside them. A
    ''' container only has its children visited and gets no handler of its own.
    ''' </summary>
    Private Sub AddHighlightHandlers(ctls As Control.ControlCollection)
        For Each ctl As Control In ctls
            If Not TypeOf (ctl) Is BindingNavigator Then
                If ctl.HasChildren Then
                    AddHighlightHandlers(ctl.Controls)
                Else
                    AddHighlightHandlers(ctl)
                End If
            End If
        Next
    End Sub
    Private Sub AddHighlightHandlers(ctl As Control)
        If TypeOf ctl Is TextBox _
            Or TypeOf ctl Is ComboBox _
            Or TypeOf ctl Is CheckBox _
            Or TypeOf ctl Is DateTimePicker Then
            ' A Tag containing "skip" in any letter case opts a control out. Each handler is
            ' removed before it is added, so running the walk again does not attach it twice.
            If (ctl.Tag Is Nothing) OrElse Not ctl.Tag.ToString.ToLower.Contains("skip") Then
                RemoveHandler ctl.GotFocus, AddressOf HighlightControl_GotFocus
                AddHandler ctl.GotFocus, AddressOf HighlightControl_GotFocus
                RemoveHandler ctl.LostFocus, AddressOf HighlightControl_LostFocus
                AddHandler ctl.LostFocus, AddressOf HighlightControl_LostFocus
            End If
        End If
    End Sub


    Private Sub RunSettingsMenu()
        If Me.InvokeRequired Then
            ' Both this method and RunReportMenu are parameterless, so they share one delegate
            ' type. BeginInvoke posts the call to the UI thread and returns without waiting.
            Me.BeginInvoke(New RunReportMenuDelegate(AddressOf RunSettingsMenu))
            Return
        End If

        SettingsToolStripMenuItem_Click(Nothing, Nothing)
    End Sub

    Private Sub RunReportMenu()
        If Me.InvokeRequired Then
            Me.BeginInvoke(New RunReportMenuDelegate(AddressOf RunReportMenu))
            Return
        End If

        mnuAdvancedReports_Click(Nothing, Nothing)
    End Sub

    ' The occupancy is printed from the reports window.
    Private Sub mnuAdvancedReports_Click(sender As Object, e As EventArgs) Handles mnuAdvancedReports.Click, btnPrintCurrentOccupancy.Click
        Dim sError As String = ""
        ' Only administrators may change reports. The reports window gets only the logged-in
        ' user's enabled reports and the saved culture. sError is filled on failure and added to
        ' the message.
        modXpressEntry.g_xpr.g_AllowReportsChanges = XPressEntry.modLoggedInUser.LoggedInUser.IsAdmin()
        If Not XPressReports.modXPressReports.ShowXPressReports(modXpressEntry.g_xpr, XPressEntry.modLoggedInUser.LoggedInUser.GetEnabledReports(), My.Settings.SelectedAppCulture, sError) Then
            MsgBox(GetLocalizedResource("frmMain_10010_Error_Showing_Report") + sError, MsgBoxStyle.OkOnly)
        End If
    End Sub

    Private Sub SettingsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SettingsToolStripMenuItem.Click
        frmSettings1.ShowDialog()
    End Sub

    Private Sub tsReaderStatuses_Click(sender As Object, e As EventArgs) Handles tsReaderStatuses.Click
        XPE_ShowfrmReaderStatus()
    End Sub

    Private Sub ManualEnterExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ManualEnterExitToolStripMenuItem.Click
        ' Shown without blocking; BringToFront raises the form if it is already open behind
        ' others.
        frmManualEnterExit.Show()
        frmManualEnterExit.BringToFront()
    End Sub

    ' Reads a raw Wiegand value (hex: the bit count, then the data) and shows what the formats make of it.
    Private Sub tsmiTestWiegand_Click(sender As Object, e As EventArgs) Handles tsmiTestWiegand.Click
        Dim sRaw As String = InputBox(tsmiTestWiegand.Text, tsmiTestWiegand.Text)
        ' InputBox returns an empty string on Cancel too, so cancelling exits here.
        If sRaw = "" Then Exit Sub
        ' The Wiegand formats are read from settings only on the first test, when the shared array
        ' is still Nothing.
        If Ralvaria.Utilities.modWiegandFormats.g_aWF Is Nothing Then Ralvaria.Utilities.modWiegandFormats.ReadWiegandFormats(g_Settings.WiegandFormatData)
        Dim wbi As New Ralvaria.Utilities.cWiegandBadgeInput(Ralvaria.Utilities.cWiegandBadgeInput.DATA_SOURCE.DATA_SOURCE_HID_RFID_READER, sRaw, 26, 1, Ralvaria.Utilities.modWiegandFormats.g_aWF)
        MsgBox("Facility: " & wbi.FacilityCode & vbCrLf & g_Settings.NCUser & ": " & wbi.ToString, MsgBoxStyle.OkOnly, tsmiTestWiegand.Text)
    End Sub

    Private Sub AddHandheldWizardToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddHandheldWizardToolStripMenuItem.Click
        ' Using disposes the wizard when the dialog closes, and the global reference is then
        ' cleared.
        Using frm As New frmHandheldSetupWizard
            frm.ShowDialog()
        End Using
        g_frmHandheldSetupWizard = Nothing
    End Sub

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    ' Checked hides the panel, as the saved layout does on load.
    Private Sub HideManwayToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HideManwayToolStripMenuItem.Click
        SplConMain.Panel1Collapsed = HideManwayToolStripMenuItem.Checked
    End Sub

    Private Sub HideOccupancyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HideOccupancyToolStripMenuItem.Click
        ' The occupancy label in the status strip is hidden together with the panel.
        SplConMainFilterAndActivity.Panel1Collapsed = HideOccupancyToolStripMenuItem.Checked
        tslblOccupancy.Visible = Not HideOccupancyToolStripMenuItem.Checked
    End Sub

    Private Sub mnuMenuIcons_Click(sender As Object, e As EventArgs) Handles mnuMenuIcons.Click
        ' The check state is flipped here by hand. Only the menu strip's top-level items switch
        ' between image-and-text and text-only.
        mnuMenuIcons.Checked = Not mnuMenuIcons.Checked
        For Each itm As ToolStripItem In MenuStrip1.Items
            itm.DisplayStyle = If(mnuMenuIcons.Checked, ToolStripItemDisplayStyle.ImageAndText, ToolStripItemDisplayStyle.Text)
        Next
    End Sub

    Private Sub mnuEntryExit_Click(sender As Object, e As EventArgs) Handles mnuEntryExit.Click
        tcMainTabs.SelectedTab = tabMain
    End Sub

    Private Sub mnuMuster_Click(sender As Object, e As EventArgs) Handles mnuMuster.Click
        tcMainTabs.SelectedTab = tabMuster
    End Sub

    Private Sub mnuLogin_Click(sender As Object, e As EventArgs) Handles mnuLogin.Click
        LogInOut()
    End Sub

    Private Sub IndexToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles IndexToolStripMenuItem.Click
        Help.ShowHelpIndex(Me, HelpProvider1.HelpNamespace)
    End Sub

    Private Sub AboutToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem1.Click
        frmAboutBox.ShowDialog()
    End Sub

    ' The language chosen is used from now on and kept for the next start.
    Private Sub tscboLanguage_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tscboLanguage.SelectedIndexChanged
        ' m_bLoadingForm stops the saved setting from being overwritten while the combo is filled
        ' during load.
        If m_bLoadingForm Then Exit Sub
        My.Settings.SelectedAppCulture = CStr(CType(tscboLanguage.SelectedItem, Ralvaria.Forms.ItemWithID).ID)
        My.Settings.Save()
        ' Only the calling thread's UI culture changes here; the saved value is what a later start
        ' reads.
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(My.Settings.SelectedAppCulture)
    End Sub

    ' A tab's contents are loaded when it is selected.
    Private Sub tcMainTabs_Selecting(sender As Object, e As TabControlCancelEventArgs) Handles tcMainTabs.Selecting
        If m_bLoadingForm Then Exit Sub
        ' Edit, muster, events, alarms and questionnaire tabs have their forms docked before they
        ' appear.
        If {tabEdit, tabMuster, tabEvents, tabAlarms, tabQuestionnaire}.Contains(e.TabPage) Then DockAddEditAndMusterForms()
        If e.TabPage Is tabServerActivity Then
            ' Selecting the server activity tab reruns the current search from page 1.
            btnSearchGo_Click(sender, e)
        ElseIf e.TabPage Is tabMessages Then
            LoadMessagesTab()
        ElseIf e.TabPage Is tabActivityHistory AndAlso Not String.IsNullOrEmpty(m_sEmpIDToViewHistoryOf) Then
            ' A user's history asked for from elsewhere (UserHistoryClicked) is searched at once.
            chkUser.Checked = True
            Ralvaria.Forms.ItemWithID.SetComboEntry(cboAHUsers, m_sEmpIDToViewHistoryOf)
            ' Cleared so that a later visit to the tab does not repeat the same search.
            m_sEmpIDToViewHistoryOf = ""
            SearchActivityHistory()
        End If
    End Sub

#Region "Server log"
    ''' <summary>
    ''' The server log search: the text anywhere in the data (with nudLogContext rows either side of
    ''' each match) and the checked start and end days. The values stand in the text because the
    ''' export adds this clause to its own statement.
    ''' </summary>
    Private Function BuildServerLogActivitySQLWhere() As String
        ' Each active filter adds one condition, and the conditions are joined with AND.
        Dim lstWhere As New List(Of String)
        Dim sSearch As String = txtSearch.Text.Trim.Replace("'", "''")
        ' Quotes in the text are doubled for the literal. With text "door" and context 2, a row
        ' with id 10 is kept if any row with id 8 to 12 has data containing "door"; with context
        ' 0, only the matching rows themselves are kept.
        If sSearch <> "" Then lstWhere.Add("EXISTS (SELECT m.id FROM server_logs m WHERE m.data LIKE '%" & sSearch & "%' AND server_logs.id BETWEEN m.id - " & CInt(nudLogContext.Value) & " AND m.id + " & CInt(nudLogContext.Value) & ")")
        ' The start day's local midnight is converted to UTC and kept inclusive.
        If chkLogStartDate.Checked Then lstWhere.Add("created_at >= '" & dtpLogDateStart.Value.Date.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
        ' The end bound is the next day's midnight, exclusive, so the whole end day is included.
        ' For example, an end date of the 5th gives created_at < the 6th at 00:00 local time,
        ' converted to UTC.
        If chkLogEndDate.Checked Then lstWhere.Add("created_at < '" & dtpLogDateEnd.Value.Date.AddDays(1).ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
        ' Returns either "" or text starting with " WHERE ", so callers can append it straight
        ' after the table name.
        Return If(lstWhere.Count = 0, "", " WHERE " & String.Join(" AND ", lstWhere))
    End Function

    ''' <summary>
    ''' Shows page m_iPageLocation (newest first, m_iPageSize rows a page) of the server log rows the
    ''' search finds.
    ''' </summary>
    Private Sub LoadServerLog()
        ' A re-entry guard; it also tells BindingNavigatorPositionItem_TextChanged to ignore the
        ' page text written further down.
        If m_bFillingLog Then Exit Sub
        m_bFillingLog = True
        Try
            Dim sWhere As String = BuildServerLogActivitySQLWhere()
            Dim iCount As Integer = ExecuteScalarQuery("SELECT COUNT(id) FROM server_logs" & sWhere)
            ' The page count is never below 1. For example, 101 rows at 50 a page gives
            ' Ceiling(2.02) = 3 pages, and 0 rows gives 1. The requested page is then clamped into
            ' 1..m_iLastPage, which covers Previous and Next stepping past the ends.
            m_iLastPage = Math.Max(1, CInt(Math.Ceiling(iCount / m_iPageSize)))
            m_iPageLocation = Math.Min(Math.Max(1, m_iPageLocation), m_iLastPage)
            ' Page 3 at 50 a page skips 100 rows.
            Dim iOffset As Integer = (m_iPageLocation - 1) * m_iPageSize
            ' SQL Server uses OFFSET/FETCH, which needs the ORDER BY already present; every other
            ' connection type gets LIMIT/OFFSET.
            Dim dt As DataTable = GetDataTableBySQL("SELECT id, created_at AS timestamp, type AS log_type, source AS log_source, data AS Data FROM server_logs" & sWhere & " ORDER BY id DESC" &
                                                    If(g_iConnType = DB_TYPES.SQLSERVER, " OFFSET " & iOffset & " ROWS FETCH NEXT " & m_iPageSize & " ROWS ONLY", " LIMIT " & m_iPageSize & " OFFSET " & iOffset))
            If dt IsNot Nothing Then
                ' The numeric type and source are turned into enum names in new text columns. A
                ' null type becomes enum value 0 and a null source becomes -1.
                ' dgvServerLog_DataBindingComplete colours rows by these names.
                dt.Columns.Add("Type")
                dt.Columns.Add("Source")
                For Each r As DataRow In dt.Rows
                    r("Type") = CType(NullToInteger(r("log_type"), 0), Ralvaria.Utilities.Logging.LOG_TYPE).ToString
                    r("Source") = CType(NullToInteger(r("log_source"), -1), Ralvaria.Utilities.Logging.LOG_SOURCE).ToString
                Next
            End If
            ServerLogsBindingSource.DataSource = dt
            lblNoResults.Visible = (iCount = 0)
            ' The navigator has no binding source of its own, so the page box is kept enabled here.
            BindingNavigatorPositionItem.Enabled = True
            BindingNavigatorPositionItem.Text = CStr(m_iPageLocation)
            ' The count item shows the number of pages, not the number of rows.
            BindingNavigatorCountItem.Text = String.Format(bnRecords.CountItemFormat, m_iLastPage)
        Finally
            ' Cleared in Finally so that a failed query does not leave all later loads blocked.
            m_bFillingLog = False
        End Try
    End Sub

    Public Sub ServerLogActivity(lstLM As List(Of Ralvaria.Utilities.Logging.LogEntry))
        If InvokeRequired Then
            ' May be called off the UI thread, so it is re-posted there with the same list.
            BeginInvoke(New ServerLogActivityDelegate(AddressOf ServerLogActivity), lstLM)
            Exit Sub
        End If
        ' New rows go on the first page, so only that page, when shown, is reloaded.
        If tcMainTabs.SelectedTab Is tabServerActivity AndAlso m_iPageLocation <= 1 Then LoadServerLog()
    End Sub

    Private Sub btnSearchGo_Click(sender As Object, e As EventArgs) Handles btnSearchGo.Click, chkLogStartDate.CheckedChanged, chkLogEndDate.CheckedChanged, dtpLogDateStart.ValueChanged, dtpLogDateEnd.ValueChanged
        If m_bLoadingForm Then Exit Sub
        ' The date pickers follow their check boxes, and any change to the filter returns to page
        ' 1.
        dtpLogDateStart.Enabled = chkLogStartDate.Checked
        dtpLogDateEnd.Enabled = chkLogEndDate.Checked
        m_iPageLocation = 1
        LoadServerLog()
    End Sub

    Private Sub btnSearchClr_Click(sender As Object, e As EventArgs) Handles btnSearchClr.Click
        txtSearch.Text = ""
        ' Each check box that actually changes raises its own search before the final one below.
        chkLogStartDate.Checked = False
        chkLogEndDate.Checked = False
        btnSearchGo_Click(sender, e)
    End Sub

    Private Sub txtSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearch.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' SuppressKeyPress keeps the Enter key from reaching the text box.
            e.SuppressKeyPress = True
            btnSearchGo_Click(sender, e)
        End If
    End Sub

    Private Sub BindingNavigatorMoveItem_Click(sender As Object, e As EventArgs) Handles BindingNavigatorMoveFirstItem.Click, BindingNavigatorMovePreviousItem.Click, BindingNavigatorMoveNextItem.Click, BindingNavigatorMoveLastItem.Click
        ' Previous and Next can step outside 1..m_iLastPage; LoadServerLog clamps the page.
        If sender Is BindingNavigatorMoveFirstItem Then
            m_iPageLocation = 1
        ElseIf sender Is BindingNavigatorMovePreviousItem Then
            m_iPageLocation -= 1
        ElseIf sender Is BindingNavigatorMoveNextItem Then
            m_iPageLocation += 1
        Else
            m_iPageLocation = m_iLastPage
        End If
        LoadServerLog()
    End Sub

    ' The page box takes digits only, and shows the page typed.
    Private Sub BindingNavigatorPositionItem_KeyPress(sender As Object, e As KeyPressEventArgs) Handles BindingNavigatorPositionItem.KeyPress
        If Not Char.IsDigit(e.KeyChar) AndAlso Not Char.IsControl(e.KeyChar) Then e.Handled = True
    End Sub

    Private Sub BindingNavigatorPositionItem_TextChanged(sender As Object, e As EventArgs) Handles BindingNavigatorPositionItem.TextChanged
        ' Val of empty or non-numeric text is 0, so clearing the box does nothing. Text written by
        ' LoadServerLog is ignored through m_bFillingLog.
        If m_bFillingLog OrElse Val(BindingNavigatorPositionItem.Text) < 1 Then Exit Sub
        m_iPageLocation = CInt(Val(BindingNavigatorPositionItem.Text))
        LoadServerLog()
    End Sub

    ' Errors show red and warnings orange, as in the activity history.
    Private Sub dgvServerLog_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs) Handles dgvServerLog.DataBindingComplete
        ' Matches on the enum names written by LoadServerLog; all other types reset to white so a
        ' reused row loses an old colour.
        For Each row As DataGridViewRow In dgvServerLog.Rows
            Select Case NullToString(row.Cells(colServerLogType.Index).Value, "")
                Case "CRITICAL", "ERROR" : row.DefaultCellStyle.BackColor = Color.Red
                Case "WARNING" : row.DefaultCellStyle.BackColor = Color.Orange
                Case Else : row.DefaultCellStyle.BackColor = Color.White
            End Select
        Next
    End Sub

    Private Sub dgvServerLog_SelectionChanged(sender As Object, e As EventArgs) Handles dgvServerLog.SelectionChanged
        Dim row As DataGridViewRow = If(dgvServerLog.SelectedRows.Count > 0, dgvServerLog.SelectedRows(0), Nothing)
        ' Shows the selected row's full data text, or clears the box when nothing is selected.
        rtbServerLogData.Text = If(row Is Nothing, "", NullToString(row.Cells(colServerLogData.Index).Value, ""))
    End Sub
#End Region

    ''' <summary>
    ''' Every call records itself as the latest request and cancels any pending timer. It then
    ''' either refreshes at once or starts a fresh 2-second timer.
    ''' </summary>
    Private Sub RunDelayedZoneOccupancyUpdate()
        Dim dtTmrUpdatedFromLastRequest As Date
        Dim dtZoneOccupancyUpdateRequestedTemp As Date
        Dim bTmrUpdateIsNothing As Boolean = False
        Dim bDelayedTmrExpired As Boolean

        ' The first lock takes the previous request time, stamps this request, and reads when the
        ' last actual refresh happened.
        SyncLock objtmrUpdateZoneOccupancyLock
            dtZoneOccupancyUpdateRequestedTemp = dtZoneOccupancyUpdateRequested
            dtZoneOccupancyUpdateRequested = Now
            dtTmrUpdatedFromLastRequest = dtZoneOccupancyActuallyUpdated
        End SyncLock

        SyncLock oZoneOccupancyUpdateTimerLock
            ' Records whether a deferred refresh was pending before it is stopped and disposed;
            ' Change to Infinite stops any pending callback first.
            bTmrUpdateIsNothing = (tmrUpdateZoneOccupancy Is Nothing)
            If Not tmrUpdateZoneOccupancy Is Nothing Then
                tmrUpdateZoneOccupancy.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                tmrUpdateZoneOccupancy.Dispose()
                tmrUpdateZoneOccupancy = Nothing
            End If
        End SyncLock
        ' True when the previous request came less than m_tsZoneOccupancyUpdateTimer ago, that is,
        ' requests are arriving close together.
        bDelayedTmrExpired = (Now - dtZoneOccupancyUpdateRequestedTemp) < m_tsZoneOccupancyUpdateTimer
        Dim bTmrhasNotUpdatedInLongTime As Boolean = (Now - dtTmrUpdatedFromLastRequest) > m_tsZoneOccupancyForcedUpdate
        'we only update the zone occupancies if after a certain time has passed
        ' so there is a possibility of infinite delay before we ever update the zone occupacy
        'so if it has been a long time since the last update and we are expecting there is enough space in between 
        ' to update then we can update
        'else we make sure the timer is created
        If bDelayedTmrExpired Then
            ' An immediate refresh happens only in a burst while a timer was pending and the last
            ' refresh is older than m_tsZoneOccupancyForcedUpdate. For example, with requests
            ' every half second, each one restarts the 2-second timer until the forced interval
            ' has passed since the last refresh; the next request then refreshes directly.
            If bTmrhasNotUpdatedInLongTime AndAlso Not bTmrUpdateIsNothing Then
                'we are updating the zone occupancy so update the tmr updated from last requested time
                RunRefreshZoneOccupancies()
                Return
            End If
        End If

        'we are too close to another update so lets create or delay the timer
        SyncLock oZoneOccupancyUpdateTimerLock
            ' The one-shot timer fires once after 2000 ms on a thread-pool thread;
            ' RunRefreshZoneOccupancies then marshals the work to the UI thread.
            tmrUpdateZoneOccupancy = New Threading.Timer(
            Sub(state) RunRefreshZoneOccupancies(),
            Nothing,
            2000,
            Threading.Timeout.Infinite)
        End SyncLock

    End Sub

    Private Sub RunRefreshZoneOccupancies()
        If Me.InvokeRequired Then
            ' Timer callbacks arrive off the UI thread, so the refresh is posted to it.
            Me.BeginInvoke(New RefreshZoneOccupanciesDelegate(AddressOf RunRefreshZoneOccupancies))
            Return
        End If
        If Me.tcMainTabs.SelectedTab Is Me.tabMain Then
            grbFilteredActivityLostFocus(False, True)
        End If

        ' After updating, the refresh time is stamped for the forced-update check, and the timer
        ' that triggered the refresh is released.
        Me.UpdateZoneOccupancies(Nothing)
        SyncLock objtmrUpdateZoneOccupancyLock
            dtZoneOccupancyActuallyUpdated = Now
        End SyncLock
        SyncLock oZoneOccupancyUpdateTimerLock
            If Not tmrUpdateZoneOccupancy Is Nothing Then
                tmrUpdateZoneOccupancy.Dispose()
                tmrUpdateZoneOccupancy = Nothing
            End If
        End SyncLock
    End Sub


    Public Sub RefreshZoneOccupancies()
        Static bRunInMessageThread As Boolean = False
        ' While the static flag is False, requests take the delayed path above.
        ' ZoneOccupanciesChanged runs on every call, whether or not the refresh itself was
        ' deferred.
        If Not bRunInMessageThread Then
            RunDelayedZoneOccupancyUpdate()
        Else
            RunRefreshZoneOccupancies()
        End If

        ZoneOccupanciesChanged()
    End Sub

    Private Sub ZoneOccupanciesChanged()
        If Me.InvokeRequired Then
            Me.BeginInvoke(New ZoneOccupanciesChangedDelegate(AddressOf ZoneOccupanciesChanged))
            Return
        End If

        ' The muster view is refilled only while its tab is selected and its form exists.
        If Me.tcMainTabs.SelectedTab Is Me.tabMuster Then
            If Not g_frmMuster Is Nothing Then
                g_frmMuster.FillFilteredMuster()
                g_frmMuster.UpdateZoneOccupancies()
            End If
        End If
    End Sub

    Public Sub SettingsChanged(settings As XPressEntry.cSettingsVariables)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New SettingsChangedDelegate(AddressOf SettingsChanged), settings)
            Return
        End If

        Dim sError As String = ""
        ' The settings are deserialized first, and the changed-settings keys are read afterwards.
        settings.DeserializeHash(sError)

        If Not settings.GetChangedSettings Is Nothing Then
            If settings.GetChangedSettings.ContainsKey("TileImageSize") Then
                ' The muster form drops its image list before the shared list is disposed and
                ' rebuilt at the new tile size.
                If Not g_frmMuster Is Nothing Then
                    g_frmMuster.UnbindImageList()
                End If

                cSharedClientHelpers.DisposeSharedClientImageList()
                cSharedClientHelpers.SetupSharedClientImageList(settings)
            End If

            If settings.GetChangedSettings.ContainsKey("MusterTileSize") AndAlso Not g_frmMuster Is Nothing Then
                g_frmMuster.HandleSettingsChanged(settings)
            End If

            If Not g_frmSettingsReference Is Nothing Then
                ' Only a settings form that exists and is visible is told about the change.
                If g_frmSettingsReference.Visible Then
                    g_frmSettingsReference.SettingsChangedHandler(settings)
                End If
            End If
        End If
    End Sub

    Private Function GetSelectedRow(ByVal dgv As DataGridView) As DataGridViewRow
        If dgv.Rows.Count = 1 AndAlso dgv.SelectedRows.Count > 0 Then
            ' With exactly one row that is in SelectedRows, it returns that row. Otherwise it takes
            ' the row of the first selected cell, and returns Nothing when no cell is selected.
            Return dgv.SelectedRows.Item(0)
        ElseIf dgv.SelectedCells.Count > 0 Then
            Return dgv.Rows(dgv.SelectedCells.Item(0).RowIndex)
        Else
            Return Nothing
        End If

    End Function

    Private Sub changeDtFormat(ByRef dtp As DateTimePicker)
        ' An unchecked picker shows blank text through a single-space custom format; a checked one
        ' shows the current culture's short date.
        If dtp.Checked = False Then
            dtp.CustomFormat = " "
        Else
            dtp.CustomFormat = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
        End If
        dtp.Format = DateTimePickerFormat.Custom
    End Sub

    Private Sub DataGridView1_CellContentClick(sender As Object, e As DataGridViewCellEventArgs)

    End Sub


    ''' <summary>
    ''' toolstrip error message button click event, open error message panel
    ''' </summary>
    Private Sub tsbtnShowError_Click(sender As Object, e As EventArgs) Handles tsbtnShowError.Click
        ' The toolbar button toggles the panel, opening it with whatever message text it already
        ' holds.
        If pnlErrorMessage.Visible Then
            CloseErrorMsg()
        Else
            OpenErrorMsg()
        End If
    End Sub

    ''' <summary>
    ''' acknowledge error message and close window
    ''' </summary>
    Public Sub AcknowledgeErrorMsg()
        rtbErrorMessage.Text = ""
        CloseErrorMsg()
    End Sub

    ''' <summary>
    ''' close error message popup and control the status of toolstrip error button's visibility
    ''' </summary>
    Public Sub CloseErrorMsg()
        ' Closing stops the open animation first. The toolbar button stays visible while message
        ' text remains, so a message that was acknowledged, and so cleared, hides it.
        If tmrErrorOpenning.Enabled Then tmrErrorOpenning.Enabled = False
        tsbtnShowError.Visible = Not String.IsNullOrEmpty(rtbErrorMessage.Text)
        tmrErrorClosing.Enabled = True
    End Sub


    ''' <summary>
    ''' open error message popup
    ''' </summary>
    ''' <param name="sMsg"></param>
    ''' <param name="logType"></param>
    Private Sub OpenErrorMsg(Optional ByVal sMsg As String = "", Optional ByVal logType As Ralvaria.Utilities.Logging.LOG_TYPE = Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        ' A critical message carrying the PANIC ALERT marker gets the alarm header, has the marker
        ' removed, and always opens the panel.
        If logType = Ralvaria.Utilities.Logging.LOG_TYPE.CRITICAL AndAlso Not String.IsNullOrEmpty(sMsg) AndAlso sMsg.Contains("PANIC ALERT") Then
            lblErrorHeader.Text = GetLocalizedResource("frmMain_Alarm_Received")
            If tmrErrorClosing.Enabled Then tmrErrorClosing.Enabled = False
            rtbErrorMessage.Text = sMsg.Replace("PANIC ALERT", "").Trim
            tsbtnShowError.Visible = True
            pnlErrorMessage.BringToFront()
            pnlErrorMessage.Visible = True
            tmrErrorOpenning.Enabled = True
            Return
        End If

        ' Other types change the header only for ERROR. For example, a WARNING with text replaces
        ' the stored message but does not open the panel. A call with no arguments reopens the
        ' current message as an error.
        If logType = Ralvaria.Utilities.Logging.LOG_TYPE.ERROR Then lblErrorHeader.Text = "ERROR"
        If tmrErrorClosing.Enabled Then tmrErrorClosing.Enabled = False
        If Not String.IsNullOrEmpty(sMsg) Then rtbErrorMessage.Text = sMsg
        If Not String.IsNullOrEmpty(rtbErrorMessage.Text) AndAlso logType = Ralvaria.Utilities.Logging.LOG_TYPE.ERROR Then
            tsbtnShowError.Visible = True
            pnlErrorMessage.BringToFront()
            pnlErrorMessage.Visible = True
            tmrErrorOpenning.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' acknowledge error message and close window
    ''' </summary>
    Private Sub btnAcknowledge_Click(sender As Object, e As EventArgs) Handles btnAcknowledge.Click
        rtbErrorMessage.Text = ""
        CloseErrorMsg()
    End Sub

    ''' <summary>
    ''' double click the error message box to close window
    ''' </summary>
    Private Sub rtbErrorMessage_DoubleClick(sender As Object, e As EventArgs) Handles rtbErrorMessage.DoubleClick
        CloseErrorMsg()
    End Sub

    ''' <summary>
    ''' open error message popup by timer periodically
    ''' </summary>
    Private Sub tmrErrorOpenning_Tick(sender As Object, e As EventArgs) Handles tmrErrorOpenning.Tick
        ' Each tick widens the panel by 5 px up to 240, keeping its right edge 15 px from the
        ' form's right edge. The final tick shifts it 5 px left, shows the acknowledge button and
        ' stops the timer.
        If pnlErrorMessage.Width < 240 Then
            pnlErrorMessage.Width += 5
            pnlErrorMessage.Location = New Point(Me.Width - pnlErrorMessage.Width - 15, pnlErrorMessage.Location.Y)
        Else
            pnlErrorMessage.Location = New Point(pnlErrorMessage.Location.X - 5, pnlErrorMessage.Location.Y)
            btnAcknowledge.Visible = True
            tmrErrorOpenning.Enabled = False
        End If
        ' The header and the button become visible once the panel is wide enough to show them.
        If Not btnAcknowledge.Visible AndAlso btnAcknowledge.Location.X > lblErrorHeader.Location.X + lblErrorHeader.Width Then
            btnAcknowledge.Visible = True
        End If
        If Not lblErrorHeader.Visible AndAlso lblErrorHeader.Location.X + lblErrorHeader.Width < pnlErrorMessage.Width Then
            lblErrorHeader.Visible = True
        End If
    End Sub


    ''' <summary>
    ''' close error message popup by timer periodically
    ''' </summary>
    Private Sub tmrErrorClosing_Tick(sender As Object, e As EventArgs) Handles tmrErrorClosing.Tick

        ' The reverse of opening: the panel narrows by 5 px each tick until it is 1 px wide or
        ' less, then it is hidden and the timer stops. The button and header are hidden as they
        ' stop fitting.
        If pnlErrorMessage.Width > 1 Then
            pnlErrorMessage.Width -= 5
            pnlErrorMessage.Location = New Point(Me.Width - pnlErrorMessage.Width - 15, pnlErrorMessage.Location.Y)

        Else
            pnlErrorMessage.Visible = False
            tmrErrorClosing.Enabled = False
        End If
        If btnAcknowledge.Visible AndAlso btnAcknowledge.Location.X < lblErrorHeader.Location.X + lblErrorHeader.Width Then
            btnAcknowledge.Visible = False
        End If
        If lblErrorHeader.Visible AndAlso lblErrorHeader.Location.X + lblErrorHeader.Width > pnlErrorMessage.Width Then
            lblErrorHeader.Visible = False
        End If
    End Sub

    Private Sub frmMain_ResizeBegin(sender As Object, e As EventArgs) Handles Me.ResizeBegin
        ' Layout is suspended while the user drags the border and resumed once at the end.
        Me.SuspendLayout()
    End Sub

    Private Sub frmMain_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        Me.ResumeLayout()
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
