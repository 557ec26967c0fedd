' Runs configured import tables, edits their settings, and exports them. A table import is run on
' its own, with progress reported back to this form through event handlers; pre and post SQL can
' be run with timing, and edits to the settings fields autosave. Table imports and whole data
' sources can be added, deleted, copied or moved in startup_import_databases and
' startup_import_tables. Both tables can be exported to a .sql script, through SQLite's own
' quoting or SQL Server SMO scripting. The code shares m_iSelectedStartupID, m_bFillingFields,
' txtLog and lblRowsReturned, and UpdateLog moves log writes onto the UI thread.
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.ScheduleTimer
Imports System.Data.SQLite
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.IO
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Sdk.Sfc
Imports Ralvaria.Forms
Partial Public Class frmImportExportData
    Inherits frmRTLBase

    ''' <summary>
    ''' Builds an import object from the stored settings of the current startup ID and attaches the
    ''' form's three stored handlers to it. It then runs just the table chosen in lstSyncTableName,
    ''' identified by its ID. Any exception is put at the top of the log, matching the newest-first
    ''' order of UpdateLog.
    ''' </summary>
    Private Sub btnImportSelected_Click(sender As Object, e As EventArgs) Handles btnImportSelected.Click
        Try
            ' SelectedIndex is -1 when no table is selected, so nothing runs.
            If lstSyncTableName.SelectedIndex = -1 Then
                MsgBox("Please select table import to run!")
                Return
            End If

            Dim secondswatch As New Stopwatch()
            secondswatch.Start()
            Dim import As cStartupImportData
            import = modStartupImportHelpers.BuildStartupImportObjectFromSettings(m_iSelectedStartupID)
            lblRowsReturned.Text = ""
            lblRowsReturned.Update()
            FlashResult("", txtLog)
            ' A new import object is built on each click, so the handlers must be attached each
            ' time for log, run and record-count events to reach this form during
            ' RunSelectedImport.
            AddHandler import.LoggedEvent, m_LoggedEventHandler
            AddHandler import.ImportsRun, m_ImportHasRunHandler
            AddHandler import.RecordsAddedOrUpdated, m_RAOUEH
            Dim selectedTable As ItemWithID = lstSyncTableName.SelectedItem
            import.RunSelectedImport(selectedTable.ID)
            ' Uses &= so the duration is added after any text the event handlers put in the label
            ' during the run; 1234 ms gives "1.234 sec".
            lblRowsReturned.Text &= vbNewLine & "Duration " & Format((secondswatch.ElapsedMilliseconds / 1000), "0.000 sec")

        Catch ex As Exception
            txtLog.Text = ex.Message & vbCrLf & vbCrLf & txtLog.Text
        End Try
    End Sub

    ''' <summary>
    ''' Puts the level name before the message, e.g. a level of ERROR gives "ERROR : msg".
    ''' </summary>
    Public Sub ImportLoggedEventHandler(ByVal sMsg As String, ByVal lvl As Ralvaria.Utilities.Logging.LOG_TYPE)
        UpdateLog(lvl.ToString & " : " & sMsg)
    End Sub
    ''' <summary>
    ''' May be called from import events on other threads. BeginInvoke posts the same call to the UI
    ''' thread and returns at once, so the text is written later, on the thread that owns txtLog.
    ''' New lines go at the top.
    ''' </summary>
    Public Sub UpdateLog(ByVal s As String)
        ' Invokes the subroutine referenced by the UpdateLogDelegate on the UI thread
        If Me.InvokeRequired Then
            Me.BeginInvoke(New UpdateLogDelegate(AddressOf UpdateLog), New Object() {s})
            Return
        End If
        ' A Static local keeps its value between calls. Counting calls lets the log be cleared now
        ' and then, so its text does not grow without limit during long runs.
        Static iCallCount As Integer = 0
        pnlResults.Show()
        ' The counter passes 5000 on the 5002nd call after a reset. That call replaces the whole
        ' log with just its own line and starts the count again.
        If iCallCount > 5000 Then
            txtLog.Text = s & vbCrLf
            iCallCount = 0
        Else
            txtLog.Text = s & vbCrLf & txtLog.Text
        End If
        ' Forces an immediate repaint, so each line shows up even while work on the UI thread
        ' keeps paint messages from being handled.
        txtLog.Update()
        Me.Update()
        iCallCount += 1
    End Sub

    ''' <summary>
    ''' On F5, runs the text of the editor that raised the event, found by comparing the sender's
    ''' Name with each editor. Pre and post SQL go through their button handlers with Nothing
    ''' arguments. The select statement goes to PreviewData, and the limiting selects go to
    ''' PreviewLimitingSQL with their index, 1 to 3.
    ''' </summary>
    Private Sub rtb_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles rtbSyncTablePreSQL.KeyDown, rtbSyncTablePostSQL.KeyDown, rtbSyncTableSelectStatement.KeyDown
        If e.KeyData = Keys.F5 Then
            Dim s = DirectCast(sender, RichTextBox).Name
            Select Case s
                Case rtbSyncTablePreSQL.Name
                    btnStartupRunPre_Click(Nothing, Nothing)
                Case rtbSyncTablePostSQL.Name
                    btnStartupRunPost_Click(Nothing, Nothing)
                Case rtbSyncTableSelectStatement.Name
                    PreviewData(False)
                Case rtbLimitingSelect.Name

                    PreviewLimitingSQL(1)
                Case rtbLimitingSelect2.Name

                    PreviewLimitingSQL(2)
                Case rtbLimitingSelect3.Name

                    PreviewLimitingSQL(3)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Saves the sync table settings on every change to any listed field. Code that fills these
    ''' controls must set m_bFillingFields first, or each value it loads would start a save.
    ''' </summary>
    Private Sub rtbSyncTablePostSQL_TextChanged(sender As Object, e As EventArgs) Handles rtbSyncTablePostSQL.TextChanged, rtbSyncTablePreSQL.TextChanged, rtbSyncTableSelectStatement.TextChanged, txtExternalIDFieldName.TextChanged, rtbLimitingSelect.TextChanged, txtLimitingSQLReplacementDefault.TextChanged, txtLimitingSQLReplacementField.TextChanged, rtbLimitingSelect2.TextChanged, txtLimitingSQLReplacementDefault2.TextChanged, txtLimitingSQLReplacementField2.TextChanged, rtbLimitingSelect3.TextChanged, txtLimitingSQLReplacementDefault3.TextChanged, txtLimitingSQLReplacementField3.TextChanged, txtRecordsIDPrefix.TextChanged
        If Not m_bFillingFields Then
            SaveSyncTable()
        End If
    End Sub

    ''' <summary>
    ''' Deletes the first selected table import by its ID. The list entry is removed only when
    ''' ExecuteNonQuery does not return a negative result; on a negative result sError holds the
    ''' message.
    ''' </summary>
    Private Sub ToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem1.Click
        If lstSyncTableName.SelectedIndices.Count > 0 Then
            Dim index As Integer = lstSyncTableName.SelectedIndices(0)
            Dim selIt As ItemWithID = lstSyncTableName.Items(lstSyncTableName.SelectedIndices(0))
            If selIt IsNot Nothing Then
                Dim id As String = selIt.ID
                Dim sSQL As String = "DELETE FROM startup_import_tables WHERE id=" & id
                Dim sError As String = ""
                ' Zero rows affected still counts as success, so the list item is removed even if
                ' no row matched the ID.
                If modDatabase.ExecuteNonQuery(sSQL, sError, Nothing, Nothing, 0) >= 0 Then
                    lstSyncTableName.Items.RemoveAt(index)
                Else
                    MsgBox("Error Deleting Table Import: " & sError)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies a data source: first its startup_import_databases row, with a new name and enabled
    ''' set to False, then all its table rows that are not deleted, pointed at the new ID. On
    ''' success the list is refilled with the new copy selected, and its details are loaded.
    ''' </summary>
    Private Sub CopyDataSourceToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CopyDataSourceToolStripMenuItem.Click
        If lstExistingImportDataSources.SelectedItem IsNot Nothing Then
            Dim existingID As Integer = -1
            Dim selIt As ItemWithID = lstExistingImportDataSources.SelectedItem
            existingID = selIt.ID
            ' The new name is "Copy of ", then the source name, then today's date in the local
            ' short date format.
            Dim newName = "Copy of " & selIt.Name & " " & Now.ToShortDateString

            'copy startup_import_databases record
            Dim columns As New List(Of String)
            columns.Add("name")
            columns.Add("enabled")

            Dim values As New List(Of Object)
            values.Add(newName)
            ' The copy is stored with enabled set to False.
            values.Add(False)

            Dim newID As Integer = -1
            Dim results As Integer = -1
            Dim conn As DbConnection = Nothing
            ' trans is never assigned, so the record copy and the table INSERT run on the same
            ' open connection without a transaction.
            Dim trans As DbTransaction = Nothing
            Try
                conn = modDatabase.NewDBConnection(modDatabase.g_sConn, modDatabase.DB_TYPES.UNSPECIFIED)
                conn.Open()

                results = modDatabase.CopyRecord("startup_import_databases", existingID, columns, values, conn, trans, newID)
                ' CopyRecord returns an affected count and writes the new row's ID into newID;
                ' both must be positive before the tables can be copied.
                If results > 0 And newID > 0 Then
                    ' The INSERT column list and the SELECT list must stay in the same order. The
                    ' only change is startup_import_id, replaced by the literal newID. Rows with
                    ' deleted_at set are not copied, and a source with no tables gives 0 rows,
                    ' which is not treated as an error.
                    Dim sSQL As String = "INSERT INTO startup_import_tables " & _
                           " (startup_import_id,table_order,table_name,import_sql,limiting_field,limiting_default,limiting_sql,limiting_field_2,limiting_default_2,limiting_sql_2,limiting_field_3,limiting_default_3,limiting_sql_3,picture_import_params,mapping,post_sql,pre_sql,query_with_datareader,check_data_for_updated_at,is_export,is_picture, delete_missing_records,external_id_field) " & _
                           " SELECT " & newID & " as startup_import_id, table_order,table_name,import_sql,limiting_field,limiting_default,limiting_sql,limiting_field_2,limiting_default_2,limiting_sql_2,limiting_field_3,limiting_default_3,limiting_sql_3,picture_import_Params,mapping,post_sql,pre_sql,query_with_datareader,check_data_for_updated_at,is_export,is_picture, delete_missing_records,external_id_field    " & _
                           " FROM startup_import_tables where deleted_at IS NULL AND startup_import_id=" & existingID

                    Dim sTableError As String = ""
                    Dim iTableResults As Integer = modDatabase.ExecuteNonQuery(sSQL, sTableError, conn, trans, 0)
                    ' A negative count means failure. Copying it into results sends the final
                    ' check down the error branch.
                    If iTableResults < 0 Then
                        MsgBox("Error copying startup_import_tables: " & sTableError)
                        results = iTableResults
                    End If
                End If
            Catch ex As Exception
                results = -1
                MsgBox("Error copying startup_import_tables: " & ex.Message)
            Finally
                ' Runs even after an exception, so the connection is always closed and disposed.
                If conn IsNot Nothing Then
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                    End If
                    conn.Dispose()
                    conn = Nothing
                End If
            End Try
            If results > 0 Then
                FlashResult("Import Copied", txtLog, Color.Cyan)
                ' Refills the list in sync_order and selects newID, so the copy is shown before
                ' its details are loaded.
                modDatabase.FillComboBoxFromDB(lstExistingImportDataSources, "SELECT * FROM startup_import_databases order by sync_order ASC", "", False, newID, True, "name", Nothing, Nothing, False, False, "DO_NOT_INCLUDE", "DO_NOT_INCLUDE")
                LoadSyncDatabaseInfo(newID, Nothing, Nothing)
            Else
                FlashResult("Error Copying Import", txtLog, Color.Red)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles both Copy and Move; which one is decided by which menu item raised the event. Move
    ''' changes startup_import_id on the existing row. Copy duplicates the row with only
    ''' startup_import_id replaced by the chosen destination.
    ''' </summary>
    Private Sub CopyMoveDSTable(sender As Object, e As EventArgs) Handles CopyDSTableToolStripMenuItem.Click, MoveDSTableToolStripMenuItem.Click
        Dim selIt As ItemWithID = lstSyncTableName.SelectedItem
        If selIt IsNot Nothing Then
            Dim bMove As Boolean = (sender Is MoveDSTableToolStripMenuItem)
            Dim destID As Integer = -1
            Dim bCopyComplete As Boolean = False
            Dim fImportList As New frmSelectImportDataSource
            ' The dialog returns the destination data source ID and the bCopyComplete flag through
            ' ByRef arguments.
            If fImportList.ShowSelectImportDataSource(m_iSelectedStartupID, bCopyComplete, destID) = DialogResult.OK Then
                Dim sError = ""
                Dim affected As Integer = -1
                If bMove Then
                    Dim sSQL As String = "UPDATE startup_import_tables SET startup_import_id=" & destID & ", updated_at=NOW() WHERE id=" & selIt.ID
                    ' The UPDATE text goes through modDatabase.SQL_NOW before it runs.
                    affected = modDatabase.ExecuteNonQuery(modDatabase.SQL_NOW(sSQL, Nothing), sError, Nothing, Nothing, 0)
                Else
                    'copy to new import
                    Dim cols As New List(Of String)
                    Dim vals As New List(Of Object)
                    cols.Add("startup_import_id")
                    vals.Add(destID)
                    ' The literal -1 given for the new-ID argument means any new ID is discarded.
                    ' No error string is passed either, so sError stays empty on this path.
                    affected = modDatabase.CopyRecord("startup_import_tables", CInt(selIt.ID), cols, vals, Nothing, Nothing, -1)
                End If
                If affected > 0 Then
                    ' When bCopyComplete is set, all import settings are reloaded; otherwise only
                    ' the current data source's information is reloaded.
                    If bCopyComplete Then
                        LoadImportSettings(m_iSelectedStartupID, False)
                    Else
                        LoadSyncDatabaseInfo(m_iSelectedStartupID, Nothing, Nothing) 'resets screen
                    End If
                    If bMove Then
                        FlashResult("Table Moved", txtLog, Color.Green)
                    Else
                        FlashResult("Table Coped", txtLog, Color.Green)
                    End If
                Else
                    If bMove Then
                        FlashResult("Error Moving Table Import: " & sError, txtLog, Color.Red)
                    Else
                        FlashResult("Error Copying Table Import: " & sError, txtLog, Color.Red)
                    End If
                End If
            Else
                ' Closing the dialog without OK is also reported as an error.
                If bMove Then
                    FlashResult("Error Moving Table Import", txtLog, Color.Red)
                Else
                    FlashResult("Error Copying Table Import", txtLog, Color.Red)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds a table import with only table_name and startup_import_id set. On success the new row's
    ''' ID goes into a list item, which is then selected. Empty text does nothing.
    ''' </summary>
    Private Sub btnAddTable_Click(sender As Object, e As EventArgs) Handles btnAddTable.Click
        Dim sTable As String = ""
        sTable = cboImportTables.Text
        If sTable <> "" Then
            Dim columns As New List(Of String)
            Dim values As New List(Of Object)

            columns.Add("table_name")
            values.Add(sTable)
            columns.Add("startup_import_id")
            values.Add(m_iSelectedStartupID)

            Dim iNewID As Integer = -1
            Dim sError = ""
            If modDatabase.InsertRecord(columns, values, "startup_import_tables", g_sConn, 0, Nothing, Nothing, sError, True, iNewID) = True Then
                Dim item As New ItemWithID(sTable, iNewID)
                lstSyncTableName.Items.Add(item)
                lstSyncTableName.SelectedItem = item
            Else
                MsgBox("Error Adding Import Table:" & sError)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the pre SQL and shows how long it took. F5 in the pre SQL editor calls this too, with
    ''' Nothing arguments.
    ''' </summary>
    Private Sub btnStartupRunPre_Click(sender As Object, e As EventArgs) Handles btnStartupRunPre.Click
        Dim secondswatch As New Stopwatch()
        lblRowsReturned.Text = ""
        lblRowsReturned.Update()
        FlashResult("", txtLog)
        secondswatch.Start()
        RunSQL(rtbSyncTablePreSQL.Text, chkTableIsExport.Checked, chkImportingPictures.Checked)
        lblRowsReturned.Text = "Duration " & Format((secondswatch.ElapsedMilliseconds / 1000), "0.000 sec")
    End Sub

    ''' <summary>
    ''' Runs the post SQL and shows how long it took, the same way as the pre SQL button.
    ''' </summary>
    Private Sub btnStartupRunPost_Click(sender As Object, e As EventArgs) Handles btnStartupRunPost.Click
        Dim secondswatch As New Stopwatch()
        lblRowsReturned.Text = ""
        lblRowsReturned.Update()
        FlashResult("", txtLog)
        secondswatch.Start()
        RunSQL(rtbSyncTablePostSQL.Text, chkTableIsExport.Checked, chkImportingPictures.Checked)
        lblRowsReturned.Text = "Duration " & Format((secondswatch.ElapsedMilliseconds / 1000), "0.000 sec")
    End Sub
    ''' <summary>
    ''' Runs the statement on the application's main connection (g_sConn), then reloads the
    ''' destination columns on the same connection, so schema changes made by the statement show up.
    ''' The result is logged after the connection closes. If an exception is thrown, iCount stays
    ''' -1, so the exception message is logged and then a second "Error with SQL:" line with sError.
    ''' </summary>
    Private Sub RunSQL(ByVal sSQL As String, ByVal bIsExport As Boolean, ByVal bImportingPics As Boolean)
        Dim sError As String = ""
        Dim conn As DbConnection = Nothing
        Dim iCount As Integer = -1
        txtLog.Text = ""
        Try
            conn = modDatabase.NewDBConnection(modDatabase.g_sConn, modDatabase.DB_TYPES.UNSPECIFIED)
            conn.Open()
            iCount = modDatabase.ExecuteNonQuery(sSQL, sError, conn, Nothing, 0)
            LoadDestinationColumns(bIsExport, bImportingPics, conn)
        Catch ex As Exception
            UpdateLog("Error with SQL: " & ex.Message)
        Finally
            ' Only the connection needs closing here, but CloseCmdAndConn takes both a command and
            ' a connection, so an empty command is passed.
            Dim cmd As DbCommand = Nothing
            modDatabase.CloseCmdAndConn(cmd, conn)
        End Try
        If iCount < 0 Then
            UpdateLog("Error with SQL: " & sError)
        Else
            UpdateLog("Success Running SQL Statement: " & iCount & " Records Changed")
        End If

    End Sub
#Region "File Menu - Import/Export Settings"

    ''' <summary>
    ''' For each sqlite_master row, writes the CREATE statement unless bSkipIDs is set. It then
    ''' builds one SQLite query that returns a full INSERT text for every row, using quote() so that
    ''' SQLite escapes the values itself. For table t with columns id and name, the query is SELECT
    ''' 'INSERT INTO ' || '"t"' || ' (id,name) ' || 'VALUES(' || quote("id") || ',' || quote("name")
    ''' || ')' FROM "t". A row (1,'a') then gives INSERT INTO "t" (id,name) VALUES(1,'a'). With
    ''' bSkipIDs, id is written as NULL.
    ''' </summary>
    Private Sub WriteSpecificTableWithOptions(writer As StreamWriter, dt As DataTable, conn As DbConnection, bSkipIDs As Boolean, Optional bDropTables As Boolean = True)
        'dt should contain the table name and sql statement from sqlite_master
        For Each row As DataRow In dt.Rows
            If row.ItemArray.Length > 0 Then
                If bSkipIDs = False Then
                    writer.WriteLine(row.Item("sql") + ";")
                End If
                'read in values from table

                Dim dataCols As New DataSet
                'get columns for INSERT statements.
                Dim sTableInfoPragma As String = "PRAGMA table_info(" & row.Item("name") & ")"
                Dim daColumns As System.Data.Common.DbDataAdapter = modDatabase.NewDbDataAdapter(sTableInfoPragma, conn)
                daColumns.Fill(dataCols)
                Dim sColumnsList As String = ""
                Dim sTableReaderSQL As String = "'VALUES(' || "
                For Each colTable As DataTable In dataCols.Tables
                    Dim iColumnCnt As Integer = 0
                    For Each rowColumnTmp As DataRow In colTable.Rows
                        If rowColumnTmp.ItemArray.Length > 0 Then

                            ' A separator goes before every column except the first. This closes
                            ' the previous quote( call and adds a literal comma between values.
                            If iColumnCnt > 0 Then
                                sTableReaderSQL &= ") || ',' || "
                                sColumnsList &= ","
                            End If
                            sColumnsList &= rowColumnTmp("name")
                            If bSkipIDs = True AndAlso rowColumnTmp("name") = "id" Then 'Create a new ID
                                sTableReaderSQL &= "(""NULL"""
                            Else
                                sTableReaderSQL &= "quote(""" & rowColumnTmp("name") & """"
                            End If

                            iColumnCnt += 1 'index based zero
                        End If
                    Next
                    ' Closes the last column's open parenthesis.
                    sTableReaderSQL &= ") "
                Next
                'get all the values form the database table, export as one string
                sTableReaderSQL = "SELECT 'INSERT INTO ' || '""" & row.Item("name") & """' || ' (" & sColumnsList & ") ' || " & sTableReaderSQL & "|| ')' FROM  """ & row.Item("name") & """"
                modDatabase.NewDbCommand(sTableReaderSQL, conn)
                Dim ds2 As New DataSet
                ' Each row of the result holds a single text column: one finished INSERT
                ' statement.
                Dim da As System.Data.Common.DbDataAdapter = modDatabase.NewDbDataAdapter(sTableReaderSQL, conn)
                da.Fill(ds2)
                'write out each row to file
                For Each tb As DataTable In ds2.Tables
                    For Each rowTmp As DataRow In tb.Rows
                        If rowTmp.ItemArray.Length > 0 Then
                            ' Each generated statement is ended with a semicolon, so the file can
                            ' be run as a script.
                            writer.WriteLine(rowTmp.ItemArray(0).ToString & ";")
                        End If
                    Next
                Next
            End If 'tables to write
        Next 'table
    End Sub

    ''' <summary>
    ''' Exports the two import settings tables to a .sql file wrapped in BEGIN TRANSACTION and
    ''' COMMIT. For SQLite, it writes the stored CREATE statements and INSERTs built by SQLite. For
    ''' SQL Server, it uses SMO scripts. For any other connection type, only the BEGIN and COMMIT
    ''' lines are written.
    ''' </summary>
    Private Sub mnuSaveSettingsToFile_Click(sender As Object, e As EventArgs) Handles SaveImportSettingsToolStripMenuItem.Click

        Dim bDropTables As Boolean
        ' MsgBox returns a MsgBoxResult. It is compared with DialogResult values that have the
        ' same numbers (Yes 6, No 7, Cancel 2).
        Dim iUserSelection As DialogResult = MsgBox("Press Yes to Export with DROP TABLE statements, No to Export without, or Cancel to cancel export.", MsgBoxStyle.YesNoCancel, "Select Export Mode")
        If iUserSelection = DialogResult.Cancel Then
            Exit Sub
        ElseIf iUserSelection = DialogResult.Yes Then
            bDropTables = True
        ElseIf iUserSelection = DialogResult.No Then
            bDropTables = False
        End If

        Dim save As New SaveFileDialog
        save.FileName = "XPEImportSettings.sql"
        If save.ShowDialog = DialogResult.OK Then
            Dim writer As StreamWriter = Nothing
            Dim conn As DbConnection = Nothing
            Dim command As DbCommand = Nothing
            Try
                writer = New StreamWriter(save.FileName)
                writer.WriteLine(String.Format("BEGIN TRANSACTION;"))

                conn = modDatabase.NewDBConnection(modDatabase.g_sConn, modDatabase.DB_TYPES.UNSPECIFIED)
                ' Only the SQLite branch opens the connection here.
                If modDatabase.g_iConnType = modDatabase.DB_TYPES.SQLITE Then
                    conn.Open()
                    command = modDatabase.NewDbCommand("PRAGMA writable_schema=ON", conn)
                    command.ExecuteNonQuery()

                    If bDropTables Then
                        writer.WriteLine(String.Format("DROP TABLE IF EXISTS startup_import_databases;"))
                        writer.WriteLine(String.Format("DROP TABLE IF EXISTS startup_import_tables;"))
                    End If

                    ' Selects only the CREATE statements of the two import tables. bSkipIDs is
                    ' False, so the original IDs are kept and the links between the tables still
                    ' match.
                    Dim da As DbDataAdapter = modDatabase.NewDbDataAdapter("SELECT name, type, sql FROM sqlite_master WHERE sql NOT NULL AND type=='table' AND (name ='startup_import_databases' OR name='startup_import_tables')", conn)
                    Dim dsTables As New DataSet
                    da.Fill(dsTables, "SQLITE Master")
                    For Each t As DataTable In dsTables.Tables
                        WriteSpecificTableWithOptions(writer, t, conn, False, bDropTables)
                    Next
                ElseIf modDatabase.g_iConnType = modDatabase.DB_TYPES.SQLSERVER Then
                    If bDropTables Then
                        ' Each DROP runs only if a user table (type U) of that name exists, so the
                        ' script also works on a database without it.
                        writer.WriteLine(String.Format("IF EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[startup_import_databases]') AND type in (N'U')) BEGIN " & vbCrLf &
                                                   "DROP TABLE startup_import_databases;" & vbCrLf &
                                       "END" & vbCrLf))

                        writer.WriteLine(String.Format("IF EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[startup_import_tables]') AND type in (N'U')) BEGIN " & vbCrLf &
                                                   "DROP TABLE startup_import_tables;" & vbCrLf &
                                       "END" & vbCrLf))

                    End If
                    ' The cast needs g_iConnType set to SQLSERVER to mean that conn really is a
                    ' SqlConnection.
                    Dim shortconn As SqlConnection = CType(conn, SqlConnection)
                    Dim svr As Server = New Server(New Microsoft.SqlServer.Management.Common.ServerConnection(shortconn))
                    Dim s As New Microsoft.SqlServer.Management.Smo.Scripter(svr)
                    ' The scripts get IF NOT EXISTS guards and indexes, but no DROP statements,
                    ' dependent objects or constraints.
                    s.Options.IncludeIfNotExists = True
                    s.Options.ScriptDrops = False
                    s.Options.WithDependencies = False
                    s.Options.Indexes = True  'To include indexes
                    s.Options.DriAllConstraints = False
                    Dim db As Database = svr.Databases(conn.Database)
                    Dim ar(0) As Urn
                    Dim arCust(0) As Urn
                    ' Looks through the user tables for the two import tables and keeps each one's
                    ' Urn in a one-item array for EnumScript.
                    For Each tb As Table In db.Tables
                        If tb.IsSystemObject = False Then
                            If tb.Name = "startup_import_databases" Then
                                ReDim ar(0)
                                ar(0) = New Urn(tb.Urn)
                                Continue For
                            End If
                            If tb.Name = "startup_import_tables" Then
                                ReDim arCust(0)
                                arCust(0) = New Urn(tb.Urn)
                                Continue For
                            End If
                        End If
                    Next

                    ' Each table is scripted twice, first schema only and then data only, so its
                    ' CREATE comes before its INSERTs. startup_import_databases is written before
                    ' startup_import_tables.
                    s.Options.ScriptData = False
                    s.Options.ScriptSchema = True

                    For Each sLine As String In s.EnumScript(ar)
                        writer.WriteLine(sLine)
                    Next
                    s.Options.ScriptData = True
                    s.Options.ScriptSchema = False

                    For Each sLine As String In s.EnumScript(ar)
                        writer.WriteLine(sLine)
                    Next

                    s.Options.ScriptData = False
                    s.Options.ScriptSchema = True
                    For Each sLine As String In s.EnumScript(arCust)
                        writer.WriteLine(sLine)
                    Next
                    s.Options.ScriptData = True
                    s.Options.ScriptSchema = False
                    For Each sLine As String In s.EnumScript(arCust)
                        writer.WriteLine(sLine)
                    Next
                End If
                writer.WriteLine(String.Format("COMMIT;"))
            Catch ex As Exception
                MsgBox("Error Creating .sql File: " & ex.Message)
            Finally
                ' command is still Nothing on the SQL Server path, so CloseCmdAndConn gets an
                ' empty command there. The writer is closed last, after the database cleanup.
                modDatabase.CloseCmdAndConn(command, conn)
                If writer IsNot Nothing Then
                    writer.Close()
                End If
            End Try
        End If
    End Sub
#End Region
End Class
