' Event handlers for the import/export settings form. They load an import-settings SQL script into
' the configured database: SQLite runs it through the sqlite3 command-line tool, and SQL Server
' runs it as one command. They also export the two settings tables back to such a script, reorder
' and persist data sources and sync tables, run a test query on a background worker, launch
' imports, and keep picture-folder settings saved as they are edited. Most handlers do nothing
' while m_bFillingFields is set, so filling the form from code does not trigger reloads or saves.
' m_iSelectedStartupID is the current data source, with -1 meaning none.
Imports System.Data.Common
Imports System.IO

Imports Ralvaria.Forms
Imports Ralvaria.Forms.modImageProcessing

Imports Ralvaria.ScheduleTimer
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Utilities.cDb
Imports Ralvaria.Utilities.cFileScanner
Imports Ralvaria.Utilities.modCommandLine


Partial Public Class frmImportExportData
  Inherits frmRTLBase

#Region "Main Form Events"

  ''' <summary>
  ''' CheckFileExists is False, so a name that does not exist can be picked. ReadAllLines then
  ''' throws, the Catch shows the message, and bRunNow stays False, so nothing runs.
  ''' </summary>
  Private Sub mnuLoadSettings_Click(sender As Object, e As EventArgs) Handles LoadImportSettingsToolStripMenuItem.Click
    Dim ofdImportFile As New OpenFileDialog
    ofdImportFile.Title = "Select SQL File to Run"
    ofdImportFile.Filter = "SQL (*.sql)|*.sql|All Files (*.*)|*.*"
    ofdImportFile.FilterIndex = 0

    ofdImportFile.FileName = ""
    ofdImportFile.CheckFileExists = False

    If ofdImportFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
      Dim lAnswer As MsgBoxResult = MsgBoxResult.No
      Dim bRunNow As Boolean = False
      Dim sw As StreamWriter = Nothing
      Dim dbConn As DbConnection = Nothing
      Dim trn As DbTransaction

      Try


        Dim sLines() As String = File.ReadAllLines(ofdImportFile.FileName)

        'Test to see if old creation sequence, if so offer to run a rebuilt version, 
        'else ask if you want to try anyway. (may result in db issues)
        If sLines(0) = "BEGIN TRANSACTION;" Then
          If sLines(1).StartsWith("DROP TABLE") And sLines(2).StartsWith("DROP TABLE") Then
            bRunNow = True
          Else
            ' Yes rewrites the file with the newer opening, No runs it unchanged, and Cancel
            ' leaves bRunNow False so nothing runs.
            lAnswer = MsgBox("The opening sequence of instructions indicates this is using an older method of import which may not work correctly.  You may: Upgrade the file and run the newer sequence? (Yes), Run As-Is with no change to the file? (No), or Abort (Cancel).", vbYesNoCancel)
            If lAnswer = vbYes Then
              ' The file is deleted and rewritten in place. Its content survives because every
              ' line is already held in sLines.
              File.Delete(ofdImportFile.FileName)
              sw = New StreamWriter(ofdImportFile.FileName)
              sw.WriteLine(sLines(0))

              sw.WriteLine($"DROP TABLE IF EXISTS startup_import_databases;")
              sw.WriteLine($"DROP TABLE IF EXISTS startup_import_tables;")

              Dim iStartline As Integer = 1
              If sLines(1) = "DELETE FROM startup_import_databases;" And sLines(2) = "DELETE FROM startup_import_tables;" Then
                iStartline = 3
              End If

              For i As Integer = iStartline To sLines.Length - 1
                sw.WriteLine(sLines(i))
              Next

              bRunNow = True
            ElseIf lAnswer = vbNo Then
              bRunNow = True
            End If

          End If
        Else
          ' Any file whose first line is not "BEGIN TRANSACTION;" reaches this question, and only
          ' Yes runs it.
          lAnswer = MsgBox("This file does not have the typical introductory lines.  Run anyway?", vbYesNo)

          bRunNow = (lAnswer = vbYes)
        End If

      Catch ex As Exception
        MsgBox("Error loading import file:" + ex.Message)
      Finally
        If sw IsNot Nothing Then
          sw.Close()
          sw = Nothing
        End If
      End Try


      ' This runs after the Finally has closed the writer, so a rewritten file is fully flushed
      ' before sqlite3 or ReadAllText reads it.
      If bRunNow Then
        Dim sErrors = ""

        'Just try to execute this via command line for sqlite based dbs
        If g_iConnType = DB_TYPES.SQLITE Then

          ' The database path comes from the connection string with "Data Source=" and every ";"
          ' removed. Example: "Data Source=C:\db\x.db;" becomes "C:\db\x.db", quoted, followed by
          ' "<" and the quoted script path. Error output lands in sErrors.
          runProcess("sqlite3.exe", GetAppPath, """" + g_sConn.Replace(";", "").Replace("Data Source=", "") + """ < """ + ofdImportFile.FileName + """", sErrors)

        ElseIf g_iConnType = DB_TYPES.SQLSERVER Then

          ' For SQL Server the whole file text goes to the server as one command. Other connection
          ' types run nothing here, and sErrors stays empty.
          dbConn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
          Dim dbCmd As DbCommand = NewDbCommand(File.ReadAllText(ofdImportFile.FileName), dbConn)
          dbConn.Open()
          dbCmd.ExecuteNonQuery()
          If dbCmd IsNot Nothing Then
            dbCmd.Dispose()
            dbCmd = Nothing
          End If

          dbConn.Close()
          dbConn.Dispose()
          dbConn = Nothing
        End If

        ' Whatever the script did, both settings tables are then ensured to exist inside one
        ' transaction on a fresh connection, and the settings view is reloaded.
        If sErrors <> "" Then
          MsgBox("Error loading import file:" + sErrors)
        Else
          dbConn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
          dbConn.Open()
          trn = dbConn.BeginTransaction

          'If table does not exist, it automagically creates.
          CreateTableIfNecessary("startup_import_databases", sErrors, dbConn, trn, Nothing, Nothing)
          CreateTableIfNecessary("startup_import_tables", sErrors, dbConn, trn, Nothing, Nothing)

          trn.Commit()

          dbConn.Close()
          LoadImportSettings(-1, True)
        End If
      End If
    End If

  End Sub
  ''' <summary>
  ''' While m_bFillingFields is set, selection changes made by code do not reload table details.
  ''' </summary>
  Private Sub lstSyncTableName_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstSyncTableName.SelectedIndexChanged
    If Not m_bFillingFields Then
      SelectTable()
      ChangeVisibilityOfLoadDefaultPostSQL()
    End If

  End Sub




  ''' <summary>
  ''' Turns the selected entry into an ID for LoadSyncTableInfo. -1 is passed when nothing is
  ''' selected or the entry's text is empty.
  ''' </summary>
  Private Sub SelectTable()
    If lstSyncTableName.SelectedItem Is Nothing Then
      LoadSyncTableInfo(-1)
    Else
      If lstSyncTableName.SelectedItem.ToString = "" Then
        LoadSyncTableInfo(-1)
      Else
        Dim item As ItemWithID = lstSyncTableName.SelectedItem
        If item Is Nothing Then
          LoadSyncTableInfo(-1)
        Else
          LoadSyncTableInfo(item.ID)
        End If
      End If
    End If


  End Sub



#End Region


#Region "Timing Control"

  ''' <summary>
  ''' Moves the selected sync table up one place. The new order is saved before the item is
  ''' reselected, so the stored order already matches the list when the selection handler reloads
  ''' details.
  ''' </summary>
  Private Sub btnMoveUp_Click(sender As Object, e As EventArgs) Handles btnMoveUp.Click
    If lstSyncTableName.SelectedIndex >= 0 Then
      Dim iIndex = lstSyncTableName.SelectedIndex
      If iIndex > 0 Then
        Dim sID As ItemWithID = lstSyncTableName.Items(lstSyncTableName.SelectedIndex)
        lstSyncTableName.Items.RemoveAt(iIndex)
        lstSyncTableName.Items.Insert(iIndex - 1, sID)
        SaveSyncTableOrders()


        lstSyncTableName.SelectedIndex = iIndex - 1
      End If
    End If

  End Sub
  Private Sub btnMoveDown_Click(sender As Object, e As EventArgs) Handles btnMoveDown.Click
    If lstSyncTableName.SelectedIndex >= 0 Then
      Dim iIndex = lstSyncTableName.SelectedIndex
      ' The bound is Count - 1, so the last item cannot move further down.
      If iIndex < lstSyncTableName.Items.Count - 1 Then
        Dim sID As ItemWithID = lstSyncTableName.Items(lstSyncTableName.SelectedIndex)
        lstSyncTableName.Items.RemoveAt(iIndex)
        lstSyncTableName.Items.Insert(iIndex + 1, sID)
        SaveSyncTableOrders()


        lstSyncTableName.SelectedIndex = iIndex + 1

      End If

    End If

  End Sub


  ''' <summary>
  ''' The textbox Tag holds the raw interval string and Text holds its readable form. The dialog
  ''' edits the raw string, and Text is rebuilt from it only on OK.
  ''' </summary>
  Private Sub btnSetStartupImportInterval_Click(sender As Object, e As EventArgs) Handles btnSetStartupImportInterval.Click, txtStartupInterval.DoubleClick
    Dim dtNextRun As Date
    Dim sInterval As String = txtStartupInterval.Tag
    If New frmScheduledInterval().ShowScheduleTimerInterval(sInterval, dtNextRun) = Windows.Forms.DialogResult.OK Then
      Dim sReadableInterval = BuildReadableIntervalString(sInterval)

      txtStartupInterval.Tag = sInterval
      txtStartupInterval.Text = sReadableInterval
    End If

    ' An empty interval, including a Tag of Nothing, which VB compares equal to "", blanks both
    ' Tag and Text so they never disagree.
    If sInterval = "" Then
      txtStartupInterval.Tag = ""
      txtStartupInterval.Text = ""
    End If

  End Sub

  ''' <summary>
  ''' Same edit as btnSetStartupImportInterval_Click for any textbox, without the step that blanks
  ''' an empty interval.
  ''' </summary>
  Private Sub SetIntervalToTextBox(ByRef txt As TextBox)
    Dim dtNextRun As Date
    Dim sInterval As String = txt.Tag
    If New frmScheduledInterval().ShowScheduleTimerInterval(sInterval, dtNextRun) = Windows.Forms.DialogResult.OK Then
      Dim sReadableInterval = BuildReadableIntervalString(sInterval)

      txt.Tag = sInterval
      txt.Text = sReadableInterval
    End If

  End Sub

  ''' <summary>
  ''' Moves the selected data source up one place and saves the order through SaveDSTableOrders
  ''' before reselecting it.
  ''' </summary>
  Private Sub btnDSMoveUp_Click(sender As Object, e As EventArgs) Handles btnDSMoveUp.Click
    If lstExistingImportDataSources.SelectedIndex >= 0 Then
      Dim iIndex = lstExistingImportDataSources.SelectedIndex
      If iIndex > 0 Then
        Dim sID As ItemWithID = lstExistingImportDataSources.Items(lstExistingImportDataSources.SelectedIndex)
        lstExistingImportDataSources.Items.RemoveAt(iIndex)
        lstExistingImportDataSources.Items.Insert(iIndex - 1, sID)
        SaveDSTableOrders()


        lstExistingImportDataSources.SelectedIndex = iIndex - 1
      End If
    End If

  End Sub

  Private Sub btnDSMoveDown_Click(sender As Object, e As EventArgs) Handles btnDSMoveDown.Click
    If lstExistingImportDataSources.SelectedIndex >= 0 Then
      Dim iIndex = lstExistingImportDataSources.SelectedIndex
      If iIndex < lstExistingImportDataSources.Items.Count - 1 Then
        Dim sID As ItemWithID = lstExistingImportDataSources.Items(lstExistingImportDataSources.SelectedIndex)
        lstExistingImportDataSources.Items.RemoveAt(iIndex)
        lstExistingImportDataSources.Items.Insert(iIndex + 1, sID)
        SaveDSTableOrders()


        lstExistingImportDataSources.SelectedIndex = iIndex + 1
      End If

    End If

  End Sub

  ''' <summary>
  ''' Writes each data source's list position into sync_order. Example: a list [A, B, C] stores A=0,
  ''' B=1, C=2. Nothing is saved while the form is being filled, and errors are swallowed. The
  ''' Finally still closes the command and connection.
  ''' </summary>
  Private Sub SaveDSTableOrders()
    If m_bFillingFields Then Exit Sub

    Dim cn As DbConnection = Nothing
    Dim cmd As DbCommand = Nothing

    Try
      cn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
      cn.Open()
      cmd = NewDbCommand("update startup_import_databases SET  sync_order = @order WHERE id=@id", cn)
      ' The loop sets parameters by position, so id must stay at index 0 and order at index 1,
      ' whatever order they appear in the SQL.
      cmd.Parameters.Add(modDatabase.NewDbParameter("id", DbType.String, Nothing, -1))
      cmd.Parameters.Add(modDatabase.NewDbParameter("order", DbType.Int32, Nothing, -1))
      ' One prepared command is reused for every row, with only the parameter values changing.
      cmd.Prepare()

      For i As Integer = 0 To lstExistingImportDataSources.Items.Count - 1
        Dim sID As String = CType(lstExistingImportDataSources.Items(i), ItemWithID).ID
        cmd.Parameters(0).Value = sID
        cmd.Parameters(1).Value = i
        cmd.ExecuteNonQuery()
      Next

    Catch ex As Exception

    Finally
      CloseCmdAndConn(cmd, cn)
    End Try

  End Sub


#End Region


#Region "Database Control"

  Private Sub btnSaveDS_Click(sender As Object, e As EventArgs) Handles btnSaveDS.Click
    SaveSyncDatabaseSettings()
  End Sub

  Private Sub btnCancelSaveDS_Click(sender As Object, e As EventArgs) Handles btnCancelSaveDS.Click
    ' Reloads the stored values for the current data source, discarding unsaved edits.
    LoadSyncDatabaseInfo(m_iSelectedStartupID, Nothing, Nothing)
  End Sub

  Private Sub btnAddDS_Click(sender As Object, e As EventArgs) Handles btnAddDS.Click
    ClearDSFields()
    ' -1 means no stored data source is selected. btnSelectImport_Click will not switch to the
    ' table view while this holds.
    m_iSelectedStartupID = -1
    txtDSName.Focus()
    ' If an item was selected, clearing the selection fires
    ' lstExistingImportDataSources_SelectedIndexChanged, which loads the -1 entry.
    lstExistingImportDataSources.SelectedIndex = -1
  End Sub

  Private Sub ClearDSFields()
    txtDSName.Text = ""
    txtStartupImportConnectionString.Text = ""
    txtStartupImportConnectionString.Tag = ""
    txtTestQuerySQL.Text = ""
    txtStartupInterval.Text = ""
    txtStartupInterval.Tag = ""
    chkDSImportEnabled.Checked = False
    chkDSRunAtStart.Checked = False

  End Sub
  Private Sub btnDeleteDS_Click(sender As Object, e As EventArgs) Handles btnDeleteDS.Click, RemoveDSToolStripMenuItem.Click
    Dim selItem As ItemWithID = lstExistingImportDataSources.SelectedItem
    If selItem IsNot Nothing Then
      Dim sReturn As String = ""
      ' Child rows in startup_import_tables are deleted before the parent row. A failure stops the
      ' sequence with a message, and the list is reloaded only when both deletes succeed.
      Dim sSQL = "DELETE from startup_import_tables where startup_import_id = @id"
      If ExecuteNonQueryWithId(sSQL, selItem.ID, sReturn) < 0 Then
        MsgBox("Error Removing DB Import Table: " & sReturn)

      Else
        sSQL = "DELETE from startup_import_databases where id = @id"
        If ExecuteNonQueryWithId(sSQL, selItem.ID, sReturn) < 0 Then
          MsgBox("Error Removing DB Import: " & sReturn)

        Else
          LoadImportSettings(-1, False)
        End If
      End If
    End If

  End Sub

  ''' <summary>
  ''' Opens its own connection for each call and binds one string parameter named id. It returns the
  ''' affected row count, or -1 with the exception message in sError. Zero rows deleted is not
  ''' treated as an error.
  ''' </summary>
  Private Function ExecuteNonQueryWithId(sSQL As String, sID As String, ByRef sError As String) As Integer
    Dim cn As DbConnection = Nothing
    Dim cmd As DbCommand = Nothing

    Try
      cn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
      cn.Open()
      cmd = NewDbCommand(sSQL, cn)
      cmd.Parameters.Add(modDatabase.NewDbParameter("id", DbType.String, Nothing, -1))
      cmd.Parameters(0).Value = sID
      Return cmd.ExecuteNonQuery()
    Catch ex As Exception
      sError = ex.Message
      Return -1
    Finally
      CloseCmdAndConn(cmd, cn)
    End Try

  End Function

  ''' <summary>
  ''' Loads the chosen data source's fields, or the -1 entry when the selection is cleared.
  ''' </summary>
  Private Sub lstExistingImportDataSources_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstExistingImportDataSources.SelectedIndexChanged
    If Not m_bFillingFields Then
      Dim selItem As ItemWithID = lstExistingImportDataSources.SelectedItem
      If selItem Is Nothing Then
        LoadSyncDatabaseInfo(-1, Nothing, Nothing)
      Else
        LoadSyncDatabaseInfo(selItem.ID, Nothing, Nothing)
      End If
    End If

  End Sub


  Private Sub btnSelectImport_Click(sender As Object, e As EventArgs) Handles btnSelectImport.Click
    ' The button caption doubles as its state. This comparison must stay identical to the caption
    ' text set in ShowImportOrDatabases, or the toggle stops switching.
    If btnSelectImport.Text = "Modify Database" + vbNewLine + "Import Settings" Then
      ShowImportOrDatabases(True)
    Else

      If Not m_iSelectedStartupID = -1 Then
        ShowImportOrDatabases(False)
        SelectTable()
      End If

    End If

  End Sub

  ''' <summary>
  ''' bImport True shows the data-source group and offers "Modify Import Tables". False shows the
  ''' table group and offers the opposite switch.
  ''' </summary>
  Private Sub ShowImportOrDatabases(bImport As Boolean)
    If bImport Then
      btnSelectImport.Text = "Modify" + vbNewLine + "Import Tables"

      grbSelectImport.Show()
      grbSpecificImport.Hide()

    Else
      btnSelectImport.Text = "Modify Database" + vbNewLine + "Import Settings"

      grbSelectImport.Hide()
      grbSpecificImport.Show()
    End If

  End Sub

  ''' <summary>
  ''' Clicking while the caption reads "Stop Test Query" requests cancellation and resets the
  ''' caption and log. Any exception from CancelAsync is ignored.
  ''' </summary>
  Private Sub btnRunTestQuery_Click(sender As Object, e As EventArgs) Handles btnRunTestQuery.Click
    If btnRunTestQuery.Text = "Stop Test Query" Then
      btnRunTestQuery.Text = "Run Test Query"

      Try
        bwTestQuery.CancelAsync()
      Catch ex As Exception

      End Try
      txtLog.Text = "Canceled Test Query"
      txtLog.BackColor = Color.White
      Exit Sub
    End If

    btnRunTestQuery.Text = "Stop Test Query"

    txtLog.Text = "Running Test Query" + vbNewLine + "This could take a minute to complete"
    txtLog.BackColor = Color.FromArgb(192, 255, 192)

    ' A new worker is created for each run. Its argument list holds the data type text at index 0
    ' and the connection string from the Tag, not the Text, at index 1.
    bwTestQuery = New System.ComponentModel.BackgroundWorker
    AddHandler bwTestQuery.DoWork, AddressOf bwTestQuery_DoWork
    AddHandler bwTestQuery.RunWorkerCompleted, AddressOf bwTestQuery_RunWorkerCompleted

    Dim lArgs As New List(Of String)
    lArgs.Add(cboStartupDataType.Text)
    lArgs.Add(txtStartupImportConnectionString.Tag)

    bwTestQuery.RunWorkerAsync(lArgs)

  End Sub

  ''' <summary>
  ''' Runs on the worker thread. Grid updates are posted to the UI thread with BeginInvoke because
  ''' the grid belongs to that thread. e.Result carries the message to
  ''' bwTestQuery_RunWorkerCompleted.
  ''' </summary>
  Private Sub bwTestQuery_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
    Dim lArgs As List(Of String) = e.Argument
    Dim startupImportDef As New cStartupImportData(lArgs(0), lArgs(1), New Utilities.cDb(g_sConn))

    Dim sErrors As String = ""
    Dim sds = startupImportDef.GetSelectDataSet(txtTestQuerySQL.Text, sErrors, Nothing, Nothing)
    ' There are three outcomes. A data set with tables shows its first table. A data set without
    ' tables, or no data set at all, clears the grid and reports sErrors, which is empty when the
    ' query returned no rows.
    If Not sds Is Nothing Then
      If sds.Tables.Count > 0 Then
        Me.BeginInvoke(New SetDataGridViewDataSourceDelegate(AddressOf SetDataGridViewDataSource), dgvDSTest, sds.Tables(0))
        e.Result = "Test Query Succeeded"

      Else
        Me.BeginInvoke(New SetDataGridViewDataSourceDelegate(AddressOf SetDataGridViewDataSource), dgvDSTest, Nothing)
        e.Result = sErrors
      End If
    Else
      'No data set and no sql error = no rows to be returned
      Me.BeginInvoke(New SetDataGridViewDataSourceDelegate(AddressOf SetDataGridViewDataSource), dgvDSTest, Nothing)
      e.Result = sErrors
    End If

  End Sub

  Private Sub SetDataGridViewDataSource(ByRef dgv As DataGridView, ByRef data As Object)
    dgv.DataSource = data
  End Sub

  ''' <summary>
  ''' Runs on the UI thread once DoWork ends, restoring the caption and showing the result message.
  ''' </summary>
  Private Sub bwTestQuery_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
    btnRunTestQuery.Text = "Run Test Query"
    txtLog.Text = e.Result
    txtLog.BackColor = Color.White
  End Sub

  ''' <summary>
  ''' Sources run in list order, so the order set with the move buttons decides the run order.
  ''' Disabled sources are skipped. The log is cleared before each enabled source, and the
  ''' form-level handlers are attached to each new import object.
  ''' </summary>
  Private Sub btnExecuteAllDSImport_Click(sender As Object, e As EventArgs) Handles btnExecuteAllDSImport.Click
    For i As Integer = 0 To lstExistingImportDataSources.Items.Count - 1
      Dim startupImportDef As cStartupImportData = BuildStartupImportObjectFromSettings(CType(lstExistingImportDataSources.Items(i), ItemWithID).ID)
      If startupImportDef.Enabled Then
        txtLog.Text = ""
        AddHandler startupImportDef.LoggedEvent, m_LoggedEventHandler
        AddHandler startupImportDef.ImportsRun, m_ImportHasRunHandler
        AddHandler startupImportDef.RecordsAddedOrUpdated, m_RAOUEH

        startupImportDef.RunFullImport()
      End If
    Next
  End Sub

  Private Sub btnExecuteDSImport_Click(sender As Object, e As EventArgs) Handles btnExecuteDSImport.Click
    ' The application settings are saved first. The selected source then runs whether or not it is
    ' enabled.
    My.Settings.Save()

    Dim startupImportDef As cStartupImportData = BuildStartupImportObjectFromSettings(m_iSelectedStartupID)
    txtLog.Text = ""
    AddHandler startupImportDef.LoggedEvent, m_LoggedEventHandler
    AddHandler startupImportDef.ImportsRun, m_ImportHasRunHandler
    AddHandler startupImportDef.RecordsAddedOrUpdated, m_RAOUEH

    startupImportDef.RunFullImport()
  End Sub


  ''' <summary>
  ''' The list entry is removed first, then the child rows and the parent row are deleted, with
  ''' errors ignored. In the second call sError holds the SQL text and sSQL receives any error
  ''' message.
  ''' </summary>
  Private Sub RemoveDSToolStripMenuItem_Click(sender As Object, e As EventArgs)
    If lstExistingImportDataSources.SelectedIndices.Count > 0 Then
      Dim iIndex As Integer = lstExistingImportDataSources.SelectedIndices(0)
      Dim ss As ItemWithID = lstExistingImportDataSources.Items(lstExistingImportDataSources.SelectedIndices(0))
      If ss IsNot Nothing Then
        Dim sDataSourceID = ss.ID

        lstExistingImportDataSources.Items.RemoveAt(iIndex)
        Dim sSQL As String = "DELETE FROM startup_import_tables WHERE startup_import_id=@id"
        Dim sError As String = ""
        ExecuteNonQueryWithId(sSQL, sDataSourceID, sError)
        sError = "DELETE FROM startup_import_databases WHERE id=@id"
        sSQL = ""
        ExecuteNonQueryWithId(sError, sDataSourceID, sSQL)
        ' Selecting index 0 triggers the selection handler, which loads that source. An empty list
        ' instead gets cleared fields.
        If lstExistingImportDataSources.Items.Count = 0 Then
          ClearDSFields()
        Else
          lstExistingImportDataSources.SelectedIndex = 0
        End If
      End If
    End If


  End Sub


  ''' <summary>
  ''' The script is wrapped in BEGIN TRANSACTION and COMMIT and starts with the two DROP lines, the
  ''' layout mnuLoadSettings_Click accepts without asking. For SQL Server only the BEGIN and COMMIT
  ''' lines are written.
  ''' </summary>
  Private Sub ExportToFileToolStripMenuItem_Click(sender As Object, e As EventArgs)
    Dim sfd As New SaveFileDialog()
    sfd.FileName = "XPEImportSettings.sql"
    Dim lDialogResult As DialogResult = sfd.ShowDialog()

    Dim sw As StreamWriter = Nothing
    Dim cn As DbConnection = Nothing
    Dim cmd As DbCommand = Nothing

    If lDialogResult = Windows.Forms.DialogResult.OK Then
      Try
        sw = New StreamWriter(sfd.FileName)

        sw.WriteLine($"BEGIN TRANSACTION;")

        cn = NewDBConnection(g_sConn)
        If g_iConnType = DB_TYPES.SQLITE Then
          cn.Open()

          cmd = NewDbCommand("PRAGMA writable_schema=ON", cn)
          cmd.ExecuteNonQuery()

          sw.WriteLine($"DROP TABLE IF EXISTS startup_import_databases;")
          sw.WriteLine($"DROP TABLE IF EXISTS startup_import_tables;")

          ' This one SELECT fills a single DataTable holding the name, type and CREATE sql of each
          ' settings table found. The loop therefore hands that one table to
          ' WriteSpecificTableWithOptions.
          Dim da As DbDataAdapter = NewDbDataAdapter($"SELECT name, type, sql FROM sqlite_master WHERE sql NOT NULL AND type=='table' AND (name ='startup_import_databases' OR name='startup_import_tables')", cn)
          Dim ds As New DataSet
          da.Fill(ds)

          For Each dt As DataTable In ds.Tables
            WriteSpecificTableWithOptions(sw, dt, cn, False)
          Next

        ElseIf g_iConnType = DB_TYPES.SQLSERVER Then

        End If

        sw.WriteLine($"COMMIT;")
      Catch ex As Exception
        MsgBox("Error Creating .sql File: " + ex.Message)
      Finally
        CloseCmdAndConn(cmd, cn)
        If sw IsNot Nothing Then
          sw.Close()
        End If
      End Try
    End If
  End Sub


  ''' <summary>
  ''' Replaces the combo items with the local table's column names. The items are left untouched
  ''' when no structure is returned.
  ''' </summary>
  Private Sub FillComboWithLocalColumns(ByRef cbo As ComboBox, sTableName As String)
    Dim dtLocal As DataTable = GetLocalTableStructure(sTableName, Nothing)
    If dtLocal IsNot Nothing Then
      cbo.Items.Clear()
      For Each dc As DataColumn In dtLocal.Columns
        cbo.Items.Add(dc.ColumnName)
      Next
    End If

  End Sub

  Private Sub dgvSourceData_ChangeUICues(sender As Object, e As UICuesEventArgs) Handles dgvSourceData.ChangeUICues

  End Sub

  Private Sub dgvSourceData_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dgvSourceData.DataError
    ' Handling the event stops the grid's default error dialog for cell values it cannot display.
    e.Cancel = True
  End Sub


#End Region

#Region "Picture Controls"

  ''' <summary>
  ''' The browser opens at the current root folder. Any result other than Cancel accepts the path,
  ''' and the TextChanged handler then recounts and saves.
  ''' </summary>
  Private Sub btnBrowsePictureFolder_Click(sender As Object, e As EventArgs) Handles btnBrowsePictureFolder.Click
    FolderBrowserDialog1.SelectedPath = txtPictureFileRootFolder.Text
    Dim dlgResult = FolderBrowserDialog1.ShowDialog()
    If Not dlgResult = Windows.Forms.DialogResult.Cancel Then
      txtPictureFileRootFolder.Text = FolderBrowserDialog1.SelectedPath

    End If

  End Sub

  ''' <summary>
  ''' Picture import is on exactly when the picture-folder tab is selected. Pictures are counted
  ''' only in that case, but the sync table is saved on every tab change.
  ''' </summary>
  Private Sub tcMainSQLSelectMethod_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tcMainSQLSelectMethod.SelectedIndexChanged
    If Not m_bFillingFields Then
      chkImportingPictures.Checked = tcMainSQLSelectMethod.SelectedTab Is tabMainSelectPictureFolder

      If chkImportingPictures.Checked Then
        CountThePictures()
      End If
      SaveSyncTable()
    End If

  End Sub

  ''' <summary>
  ''' Builds picture import settings from the controls on the picture tab and asks
  ''' cStartupImportData for the matching files. It then shows either the error text or the row
  ''' count of the first result table.
  ''' </summary>
  Private Sub CountThePictures()
    Dim cn As DbConnection = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
    Dim sError As String = ""
    Dim ds As DataSet = cStartupImportData.GetPictureInfoAsDataSet(GetPictureImportInfoFromPictureFormData(tabMainSelectPictureFolder.Controls, sError), False, False, sError, cn, Nothing)
    If Not sError = "" Then
      lblPictureFilesMessage.Text = sError
    Else
      lblPictureFilesMessage.Text = ds.Tables(0).Rows.Count & " pictures found."
    End If
  End Sub

  ''' <summary>
  ''' Every keystroke or checkbox change in these fields rescans the folder and saves the sync table
  ''' immediately.
  ''' </summary>
  Private Sub txtPictureFileRootFolder_TextChanged(sender As Object, e As EventArgs) Handles txtPictureFileTypes.TextChanged, txtPictureFileSuffix.TextChanged, txtPictureFilePrefix.TextChanged, chkRecursePictureSubFolders.CheckedChanged, txtPictureFileRootFolder.TextChanged
    If Not m_bFillingFields Then

      CountThePictures()
      SaveSyncTable()
    End If

  End Sub

  Private Sub txtPictureUserField_TextChanged(sender As Object, e As EventArgs) Handles txtPictureUserField.TextChanged, chkForceJPG.CheckedChanged
    If Not m_bFillingFields Then
      SaveSyncTable()
    End If

  End Sub

  ''' <summary>
  ''' Example: a grid with 3 rows and iRow 3 gives 2 &lt; 3, so the blank face is shown. An empty
  ''' grid with iRow 0 gives -1 &lt; 0 and is handled the same way.
  ''' </summary>
  Private Sub LoadPreviewPicture(iRow As Integer)
    If dgvSourceData.Rows.Count - 1 < iRow Then
      setImageIntoPicRect(My.Resources.blank_face, picPicturePreview, m_picPicturePreviewRect)
    Else
      Dim dgvRow As DataGridViewRow = dgvSourceData.Rows(iRow)
      If dgvRow IsNot Nothing Then
        Dim dgvcPath = dgvSourceData.Columns("FilePath")
        Dim dgvcFile = dgvSourceData.Columns("FileName")
        If dgvcPath IsNot Nothing And dgvcFile IsNot Nothing Then
          ' The full path is the FilePath cell, "\", then the FileName cell. The blank face is
          ' shown if loading fails, and nothing changes when the grid lacks either column.
          If Not LoadImageFromFile(dgvRow.Cells(dgvcPath.Index).Value & "\" & dgvRow.Cells(dgvcFile.Index).Value, picPicturePreview, m_picPicturePreviewRect) Then
            setImageIntoPicRect(My.Resources.blank_face, picPicturePreview, m_picPicturePreviewRect)
          End If
        End If
      End If

    End If

  End Sub
#End Region

  Private Sub dgvSourceData_DataSourceChanged(sender As Object, e As EventArgs) Handles dgvSourceData.DataSourceChanged
    ' A new data source previews its first row, or the blank face when the grid is empty.
    LoadPreviewPicture(0)
  End Sub


  Private Sub dgvSourceData_RowEnter(sender As Object, e As DataGridViewCellEventArgs) Handles dgvSourceData.RowEnter
    LoadPreviewPicture(e.RowIndex)
  End Sub

  Private Sub btnLoadDefaultPostSQL_Click(sender As Object, e As EventArgs) Handles btnLoadDefaultPostSQL.Click
    If lstSyncTableName.SelectedItem IsNot Nothing Then
      Dim sSyncTableName As String = lstSyncTableName.SelectedItem.ToString
      Dim sAddSQL As String = ""
      ' Only the "pictures" table has a default statement. It links users.picture_id to the
      ' picture that shares the same external_id.
      If sSyncTableName = "pictures" Then
        sAddSQL = "UPDATE users SET picture_id=(select id from pictures WHERE users.external_id=pictures.external_id);"
      End If

      ' The statement is prepended only when the box does not already start with it. OrElse skips
      ' Substring when the box is shorter than the statement, which would otherwise throw. For
      ' other tables sAddSQL is "", both tests are false, and nothing changes.
      If sAddSQL.Length > rtbSyncTablePostSQL.Text.Length _
        OrElse
        (rtbSyncTablePostSQL.Text.Substring(0, sAddSQL.Length) <> sAddSQL) Then
        rtbSyncTablePostSQL.Text = sAddSQL & vbNewLine & rtbSyncTablePostSQL.Text
      End If
    End If
  End Sub

  ''' <summary>
  ''' Keeps the default-SQL button visible only for the "pictures" table, the one case
  ''' btnLoadDefaultPostSQL_Click acts on.
  ''' </summary>
  Private Sub ChangeVisibilityOfLoadDefaultPostSQL()
    If lstSyncTableName.SelectedItem Is Nothing Then
      btnLoadDefaultPostSQL.Visible = False
    Else
      Dim sSyncTableName As String = lstSyncTableName.SelectedItem.ToString
      If sSyncTableName = "pictures" Then
        btnLoadDefaultPostSQL.Visible = True
      Else
        btnLoadDefaultPostSQL.Visible = False
      End If
    End If
  End Sub

  ''' <summary>
  ''' Even an empty handler stops the grid's default error dialog, so bad cells in the test results
  ''' are ignored.
  ''' </summary>
  Private Sub dgvDSTest_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dgvDSTest.DataError

  End Sub

  Private Sub btnAboutExternalIds_Click(sender As Object, e As EventArgs) Handles btnAboutExternalIds.Click
    MsgBox("To maintain table synchronicity between XPressEntry" + vbNewLine +
           "  and the imported database, a field called external_id" + vbNewLine +
           "  is included in all XPressEntry tables.  This should" + vbNewLine +
           "  map to a unique field or set of data from the imported " + vbNewLine +
           "  database for the purposes of future record updates." + vbNewLine + vbNewLine +
           "Unexpected results may occur with updates if external_id is omitted.")

  End Sub

  Private Sub btnTestLimitingSQL_Click(sender As Object, e As EventArgs) Handles btnTestLimitingSQL.Click, btnTestLimitingSQL2.Click, btnTestLimitingSQL3.Click
    ' The choice is made by the last character of the clicked control's late-bound Name. Example:
    ' btnTestLimitingSQL2 maps to 2, and any name not ending in "2" or "3" maps to 1.
    If sender.Name.ToString.EndsWith("3") Then
      PreviewLimitingSQL(3)
    ElseIf sender.Name.ToString.EndsWith("2") Then
      PreviewLimitingSQL(2)
    Else
      PreviewLimitingSQL(1)
    End If
  End Sub
End Class
