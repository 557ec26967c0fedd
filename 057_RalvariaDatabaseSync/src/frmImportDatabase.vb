' Copies data from a SQLite database into the SQL Server database named by the global connection
' string g_sConn. Loading a SQLite path lists its tables with row counts, then matches them by
' name against the SQL Server tables, filling the target name, target count and enabled flag.
' Build replaces the saved import definition named "Import from SQLite" with a new one, adds one
' auto-mapped table row per enabled grid row, and keeps the new id in m_iDBImportID. Run can first
' empty the target tables, then loads a cStartupImportData from that id and runs a full import,
' sending its log events to the output box. Each stage enables the button for the next, so Run
' depends on a successful Build.
Imports System.Data.Common
Imports Ralvaria.DatabaseSync.cStartupImportData
Imports Ralvaria.Forms
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Public Class frmImportDatabase
    Inherits frmRTLBase

    ''' <summary>
    ''' SQLite connection string handed to ShowForm and copied into the location box on Load; when
    ''' it is empty, no tables are loaded automatically.
    ''' </summary>
    Private m_sInitialSQLite As String = ""
    ''' <summary>
    ''' Callback used by the create-tables button. It is called with an error string and a log
    ''' callback, and its Boolean result decides whether Build is run next.
    ''' </summary>
    Private m_cdDelegate As modDatabase.CreateDatabaseTablesDelegate = Nothing
    ''' <summary>
    ''' Id of the startup_import_databases row written by the last Build. It is -1 before any Build
    ''' and also when record creation fails. Run loads its import from this id.
    ''' </summary>
    Private m_iDBImportID As Integer = -1

    ''' <summary>
    ''' Both action buttons start disabled. Only a successful table load enables Build, and only a
    ''' successful Build enables Run. ShowDialog blocks until the form closes.
    ''' </summary>
    Public Function ShowForm(sInitialSQLite As String, cdDelegate As modDatabase.CreateDatabaseTablesDelegate) As DialogResult
        m_cdDelegate = cdDelegate
        ' With no path given and a SQLite global connection, the global connection string itself
        ' becomes the SQLite source.
        If String.IsNullOrEmpty(sInitialSQLite) AndAlso
            g_iConnType = DB_TYPES.SQLITE Then
            sInitialSQLite = g_sConn
        End If
        m_sInitialSQLite = sInitialSQLite
        btnRunImport.Enabled = False
        btnBuildImport.Enabled = False
        Return Me.ShowDialog()
    End Function

    Private Sub frmImportDatabase_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ApplyRTL()
        txtSQLiteLocation.Text = m_sInitialSQLite
        ' The form is shown and repainted inside Load before tables are read. Loading runs on the
        ' UI thread and writes progress to the output box, so the form must be visible for that
        ' text to be seen.
        If Not String.IsNullOrEmpty(txtSQLiteLocation.Text) Then
            Me.Show()
            Me.BringToFront()
            Me.Refresh()
            btnAddToGrid_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Dim sTmp As String = ""
        Dim dlg As New OpenFileDialog
        dlg.FileName = "xpress_entry.db3"
        dlg.Filter = "SQLite Database (*.DB3)|*.db3| All files (*.*)|*.*"
        dlg.CheckFileExists = False
        dlg.InitialDirectory = modDatabase.g_sPathData
        If dlg.ShowDialog = DialogResult.OK Then
            ' An OK result with an empty file name does nothing.
            If dlg.FileName = "" Then Exit Sub

            'Test the connection. If it fails, you should not go any further
            If Not modDatabase.TryDBConnection("Data Source=" & dlg.FileName, sTmp, modDatabase.DB_TYPES.SQLITE) Then
                ' The error text replaces the location box contents, and the grid is not reloaded.
                txtSQLiteLocation.Text = "Invalid SQLite database: " & dlg.FileName
                Exit Sub
            End If
            ' Stored as a full "Data Source=" connection string, which is the form NewDBConnection
            ' receives elsewhere on this form.
            txtSQLiteLocation.Text = "Data Source=" & dlg.FileName
            btnAddToGrid_Click(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Clearing first means a repeated load rebuilds the grid instead of appending duplicate rows.
    ''' </summary>
    Private Sub btnAddToGrid_Click(sender As Object, e As EventArgs) Handles btnAddToGrid.Click
        dgvImportTables.Rows.Clear()
        AddTablesToDatagrid()
    End Sub

    ''' <summary>
    ''' Works in two passes. The first adds a row for each SQLite table. The second matches the SQL
    ''' Server tables onto those rows by name. If the second pass succeeds, Build runs straight
    ''' away.
    ''' </summary>
    Private Sub AddTablesToDatagrid()
        Dim sTmp As String = ""
        ' Used to qualify INFORMATION_SCHEMA with the target database name parsed from g_sConn.
        Dim sDBName As String = GetSQLServerDatabaseName(g_sConn)
        Dim bTablesLoaded As Boolean = False
        InsertImportInformation("Adding SQLite Tables to Grid")
        ' sqlite_master holds one row per schema object, and type = 'table' keeps only tables, in
        ' name order.
        Dim sSQL As String = "SELECT name FROM sqlite_master WHERE type = 'table' ORDER BY name ASC"
        Try
        Using sqliteConn As DbConnection = NewDBConnection(txtSQLiteLocation.Text, DB_TYPES.SQLITE)
            sqliteConn.Open()
            Dim dt As DataTable = GetDataTableBySQL(sSQL, sqliteConn, Nothing, sTmp)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    Dim sTmpTableName As String = NullToString(dr("name"), "")
                    ' Each table name is quoted so names that contain spaces or quotes still count
                    ' correctly.
                    Dim iResult As Integer = ExecuteScalarQuery("SELECT COUNT(*) from " & QuoteSQLiteIdentifier(sTmpTableName), "", sqliteConn, Nothing, "")
                    ' Rows hold the SQLite name and its count. Target cells are filled only by the
                    ' SQL Server pass below, so unmatched tables keep these initial values.
                    dgvImportTables.Rows.Add(New Object() {False, sTmpTableName, iResult, "", "", -1})
                    InsertImportInformation("Added SQLite Table to Grid " & sTmpTableName & " with " & iResult & " Records")
                Next
            End If
            sqliteConn.Close()
        End Using
        Catch ex As Exception
            ' Any SQLite failure is logged and leaves the grid empty, which the next check turns
            ' into an early return.
            InsertImportInformation("Error Reading SQLite Tables: " & ex.Message)
        End Try
        ' Also reached when the SQLite file has no tables, so the SQL Server pass never runs
        ' against an empty grid.
        If dgvImportTables.Rows.Count = 0 Then
            InsertImportInformation("COULD NOT READ SQLITE TABLES. MAKE SURE THIS USER HAS PERMISSIONS FOR SQLITE DB")
            Return
        End If
        Dim msConn As DbConnection = Nothing
        Try
            InsertImportInformation("Adding SQL Server Tables to Grid")
            msConn = NewDBConnection(g_sConn, DB_TYPES.SQLSERVER)
            msConn.Open()

            ' If g_sConn has no "database=" part, sDBName is empty and the name is just
            ' ".INFORMATION_SCHEMA.TABLES".
            Dim dtSQLServer As DataTable = GetDataTableBySQL("SELECT * FROM " & sDBName & ".INFORMATION_SCHEMA.TABLES", msConn, Nothing, sTmp)
            If dtSQLServer IsNot Nothing AndAlso dtSQLServer.Rows.Count > 0 Then
                For Each dr As DataRow In dtSQLServer.Rows
                    If dgvImportTables.Rows.Count = 0 Then
                        dgvImportTables.Rows.Add(New Object() {New DataGridViewRow, dr("name")})
                    Else
                        ' Every SQL Server table is compared with every grid row. Each exact name
                        ' match fills that row's target count, target name and enabled flag.
                        For Each ddgv As DataGridViewRow In dgvImportTables.Rows
                            If ddgv.Cells("colImportFrom").Value = dr("TABLE_NAME") Then
                                Dim iResult As Integer = ExecuteScalarQuery("SELECT COUNT(*) from " & QuoteSQLServerIdentifier(dr("TABLE_NAME").ToString), "", msConn, Nothing, "")
                                ddgv.Cells("colImportToCount").Value = iResult
                                ddgv.Cells("colImportTo").Value = dr("TABLE_NAME")
                                ' These two tables are matched but left unchecked, so Build and
                                ' wipe skip them unless the user ticks them.
                                If dr("TABLE_NAME") = "alerts" OrElse
                                    dr("TABLE_NAME") = "server_logs" Then
                                    ddgv.Cells("colEnabled").Value = False
                                Else
                                    ddgv.Cells("colEnabled").Value = True
                                End If
                                InsertImportInformation("Added SQL Server Table to Grid " & dr("TABLE_NAME") & " with " & iResult & " Records")
                            End If
                        Next
                    End If
                Next
                ' Set whenever the schema query returned rows, even if no name matched a grid row.
                bTablesLoaded = True
            Else
                ' An empty schema result reveals the create-tables button, whose handler runs
                ' Build once the tables exist.
                InsertImportInformation("SQL Server Database Doesn't have XPressEntry Tables. " & sTmp)
                btnCreateSQLServerTables.Visible = True
                bTablesLoaded = False
            End If

        Catch ex As Exception
            InsertImportInformation("Error Adding Import: " & ex.Message)
            bTablesLoaded = False
        Finally
            ' The connection is closed and disposed on both success and failure.
            If msConn IsNot Nothing Then
                If msConn.State <> ConnectionState.Closed Then
                    msConn.Close()
                End If
                msConn.Dispose()
                msConn = Nothing
            End If
        End Try

        If bTablesLoaded Then
            btnBuildImport.Enabled = bTablesLoaded 'MUST be first

            ' Build runs automatically after a successful load, so opening the form with a path
            ' leads straight to a ready import.
            btnBuildImport_Click(Nothing, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Returns the text after the first "=" of the first part whose lower-cased form starts with
    ''' "database=". For example, "Server=s;Database=Main;User Id=u" gives "Main". The key must be
    ''' written without spaces, other key names are not recognised, and an empty string comes back
    ''' when nothing matches.
    ''' </summary>
    Private Function GetSQLServerDatabaseName(sConn As String) As String
        Dim sArr() As String = sConn.Split(";"c)
        Dim sTmpDBName As String = ""
        For Each sTmp As String In sArr
            If Not String.IsNullOrEmpty(sTmp) AndAlso
                sTmp.ToLower.StartsWith("database=") Then
                sTmpDBName = sTmp.Substring(sTmp.IndexOf("=") + 1)
                Exit For
            End If
        Next
        Return sTmpDBName
    End Function

    ''' <summary>
    ''' Doubles embedded double quotes inside double quotes: my"t becomes "my""t".
    ''' </summary>
    Private Shared Function QuoteSQLiteIdentifier(sName As String) As String
        Return """" & sName.Replace("""", """""") & """"
    End Function

    ''' <summary>
    ''' Doubles a closing bracket inside brackets: a]b becomes [a]]b].
    ''' </summary>
    Private Shared Function QuoteSQLServerIdentifier(sName As String) As String
        Return "[" & sName.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Inserts the import definition with sync order 0, type "SQLite", the location box text as its
    ''' connection string, enabled, and not run at startup or as an activity. It returns the new
    ''' identity, or -1 after logging any error.
    ''' </summary>
    Public Function CreateImportDatabaseRecord(sExportName As String, conn As DbConnection) As Integer
        Dim iSync As Integer = 0
        Dim iNewImportID As Integer = -1
        Try
            Dim cmd As DbCommand = NewDbCommand(SQL_NOW("INSERT INTO startup_import_databases " &
                                                    "(name,sync_order,run_interval,connection_type,connection_string,test_query,enabled,run_at_startup,run_as_activity,updated_at,created_at) " &
                                                    "VALUES (@name, @sync_order, @run_interval, @connection_type, @connection_string, @test_query, @enabled, @run_at_startup, @run_as_activity,NOW(),NOW() )", conn), conn)
            cmd.Parameters.Add(NewDbParameter("name", Data.DbType.String, Nothing, -1))
            cmd.Parameters.Add(NewDbParameter("sync_order", Data.DbType.Int32, Nothing, -1))
            cmd.Parameters.Add(NewDbParameter("run_interval", Data.DbType.String, Nothing, -1))
            cmd.Parameters.Add(NewDbParameter("connection_type", Data.DbType.String, Nothing, -1))
            cmd.Parameters.Add(NewDbParameter("connection_string", Data.DbType.String, Nothing, -1))
            cmd.Parameters.Add(NewDbParameter("test_query", Data.DbType.String, Nothing, -1))
            cmd.Parameters.Add(NewDbParameter("enabled", Data.DbType.Boolean, Nothing, -1))
            cmd.Parameters.Add(NewDbParameter("run_at_startup", Data.DbType.Boolean, Nothing, -1))
            cmd.Parameters.Add(NewDbParameter("run_as_activity", Data.DbType.Boolean, Nothing, -1))

            ' Values are set by index, so they must stay in the order the parameters were added
            ' above.
            cmd.Parameters(0).Value = sExportName
            cmd.Parameters(1).Value = iSync
            cmd.Parameters(2).Value = ""
            cmd.Parameters(3).Value = "SQLite"
            cmd.Parameters(4).Value = txtSQLiteLocation.Text
            cmd.Parameters(5).Value = "SELECT TOP 1 1 as test"
            cmd.Parameters(6).Value = True
            cmd.Parameters(7).Value = False
            cmd.Parameters(8).Value = False

            cmd.ExecuteNonQuery()
            ' The identity is read on the same connection right after the insert.
            iNewImportID = ExecuteScalarQuery(SQL_LAST_INSERTED_IDENTITY(conn), "", conn, Nothing, "")


        Catch ex As Exception
            InsertImportInformation("Error Creating Import Record: " & ex.Message)
        End Try
        Return iNewImportID
    End Function

    ''' <summary>
    ''' Adds one startup_import_tables row under m_iDBImportID, so that field must already hold the
    ''' new definition id. The mapping lists only columns present in both the SQLite and SQL Server
    ''' tables. Returns False with sErr set when the SQLite columns cannot be read.
    ''' </summary>
    Private Function CreateAutoMappedStartupImportTable(sTableName As String, conn As DbConnection,
                                                        sqLiteconn As DbConnection, iOrder As Integer,
                                                        ByRef sErr As String) As Boolean
        Dim cmd As DbCommand = Nothing, dr As DataRowCollection = Nothing

        cmd = NewDbCommand("INSERT INTO startup_import_tables " &
                               "(startup_import_id,table_name,import_sql , limiting_field,limiting_sql,limiting_default,limiting_field_2,limiting_sql_2,limiting_default_2,limiting_field_3,limiting_sql_3,limiting_default_3,picture_import_params , post_sql , pre_sql , query_with_datareader ,mapping , table_order " &
                               ",check_data_for_updated_at , is_export , is_picture, delete_missing_records ) " &
                               "VALUES (@startup_import_id,@table_name,@import_sql, @limiting_field,@limiting_sql,@limiting_default,@limiting_field_2,@limiting_sql_2,@limiting_default_2,@limiting_field_3,@limiting_sql_3,@limiting_default_3,@picture_import_params, @post_sql, @pre_sql, @query_with_datareader,@mapping, @table_order" &
                               ",@check_data_for_updated_at, @is_export, @is_picture, @delete_missing_records )", conn)
        cmd.Parameters.Add(NewDbParameter("startup_import_id", Data.DbType.Int32, Nothing, -1))
        cmd.Parameters.Add(NewDbParameter("table_name", Data.DbType.String, Nothing, -1))
        cmd.Parameters.Add(NewDbParameter("import_sql", Data.DbType.String, Nothing, -1))

        cmd.Parameters.Add(NewDbParameter("limiting_field", Data.DbType.String, Nothing, -1))
        cmd.Parameters.Add(NewDbParameter("limiting_sql", Data.DbType.String, Nothing, -1))
        cmd.Parameters.Add(NewDbParameter("limiting_default", Data.DbType.String, Nothing, -1))

        cmd.Parameters.Add(NewDbParameter("limiting_field_2", Data.DbType.String, Nothing, -1))
        cmd.Parameters.Add(NewDbParameter("limiting_sql_2", Data.DbType.String, Nothing, -1))
        cmd.Parameters.Add(NewDbParameter("limiting_default_2", Data.DbType.String, Nothing, -1))

        cmd.Parameters.Add(NewDbParameter("limiting_field_3", Data.DbType.String, Nothing, -1))
        cmd.Parameters.Add(NewDbParameter("limiting_sql_3", Data.DbType.String, Nothing, -1))
        cmd.Parameters.Add(NewDbParameter("limiting_default_3", Data.DbType.String, Nothing, -1))

        cmd.Parameters.Add(NewDbParameter("picture_import_params", Data.DbType.String, Nothing, -1))
        cmd.Parameters.Add(NewDbParameter("post_sql", Data.DbType.String, Nothing, -1))
        cmd.Parameters.Add(NewDbParameter("pre_sql", Data.DbType.String, Nothing, -1))
        cmd.Parameters.Add(NewDbParameter("query_with_datareader", Data.DbType.Boolean, Nothing, -1))
        cmd.Parameters.Add(NewDbParameter("mapping", Data.DbType.String, Nothing, -1))
        cmd.Parameters.Add(NewDbParameter("table_order", Data.DbType.Int32, Nothing, -1))
        cmd.Parameters.Add(NewDbParameter("check_data_for_updated_at", Data.DbType.Boolean, Nothing, -1))

        cmd.Parameters.Add(NewDbParameter("is_export", Data.DbType.Boolean, Nothing, -1))
        cmd.Parameters.Add(NewDbParameter("is_picture", Data.DbType.Boolean, Nothing, -1))
        cmd.Parameters.Add(NewDbParameter("delete_missing_records", Data.DbType.Boolean, Nothing, -1))

        Dim sMapping As String = ""

        ' Only the column set of this one-row result is used, to test which SQLite columns also
        ' exist on the target.
        Dim dt As DataTable = GetDataTableBySQL("SELECT TOP 1 * from " & QuoteSQLServerIdentifier(sTableName), Nothing, Nothing, "")

        dr = GetDataRowsBySQL("PRAGMA table_info(" & QuoteSQLiteIdentifier(sTableName) & ");", sqLiteconn, Nothing, sErr, -1)
        If dr Is Nothing Then
            'No Rows
            sErr = "Could not query sqlite table '" & sTableName & "' for columns"
            Return False
        Else
            Dim sTmpColumns As New List(Of String)
            For Each sqlrow As DataRow In dr

                ' Matching columns are written as source,target pairs with the same name. SQLite
                ' id,name,foo against SQL Server id,name gives "id,id,name,name," before trimming.
                If dt.Columns.Contains(sqlrow("name")) Then
                    Dim sTmp As String = NullToString(sqlrow("name"), "")
                    sMapping &= sTmp & "," & sTmp & ","
                End If
            Next
        End If
        ' Removes the trailing comma. No shared columns leaves an empty mapping.
        sMapping = sMapping.TrimEnd(","c)
        cmd.Parameters("startup_import_id").Value = m_iDBImportID
        cmd.Parameters("table_name").Value = sTableName
        ' Each table is read in full from SQLite, with no limiting fields set.
        cmd.Parameters("import_sql").Value = "SELECT * FROM " & QuoteSQLiteIdentifier(sTableName)

        cmd.Parameters("limiting_field").Value = ""
        cmd.Parameters("limiting_sql").Value = ""
        cmd.Parameters("limiting_default").Value = ""

        cmd.Parameters("limiting_field_2").Value = ""
        cmd.Parameters("limiting_sql_2").Value = ""
        cmd.Parameters("limiting_default_2").Value = ""

        cmd.Parameters("limiting_field_3").Value = ""
        cmd.Parameters("limiting_sql_3").Value = ""
        cmd.Parameters("limiting_default_3").Value = ""

        cmd.Parameters("picture_import_params").Value = ""
        cmd.Parameters("post_sql").Value = ""
        cmd.Parameters("pre_sql").Value = ""
        ' Only the table named "pictures" is flagged to be read with a data reader.
        If sTableName = "pictures" Then
            cmd.Parameters("query_with_datareader").Value = True
        Else
            cmd.Parameters("query_with_datareader").Value = False
        End If
        cmd.Parameters("mapping").Value = sMapping
        cmd.Parameters("table_order").Value = iOrder
        cmd.Parameters("check_data_for_updated_at").Value = False

        cmd.Parameters("is_export").Value = False
        cmd.Parameters("is_picture").Value = False
        cmd.Parameters("delete_missing_records").Value = False

        ' Success means the insert affected at least one row.
        Return cmd.ExecuteNonQuery > 0

    End Function

    ''' <summary>
    ''' Opens both databases, deletes any earlier definition of the same name, writes a new one,
    ''' then adds an auto-mapped table entry for each enabled grid row in grid order. Run is enabled
    ''' only when every step succeeds.
    ''' </summary>
    Private Sub btnBuildImport_Click(sender As Object, e As EventArgs) Handles btnBuildImport.Click
        Dim bImportOK As Boolean = False
        Dim sErr As String = ""
        Try
            Using sqliteConn As DbConnection = NewDBConnection(txtSQLiteLocation.Text, DB_TYPES.SQLITE)
                sqliteConn.Open()
                Using msConn As DbConnection = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
                    msConn.Open()
                    'Build the Import
                    bImportOK = True
                    Dim iImport As String = "Import from SQLite"
                    ' The definition is found by its fixed name. Its table rows are deleted before
                    ' the definition itself, so rebuilding never piles up old entries.
                    Dim iDBID As Integer = ExecuteScalarQuery("SELECT TOP 1 id from startup_import_databases where name='" & iImport & "'", "", msConn, Nothing, "")
                    If iDBID > 0 Then
                        ExecuteNonQuery("DELETE FROM startup_import_tables where startup_import_id=" & iDBID, "", msConn, Nothing, 0)
                        ExecuteNonQuery("DELETE FROM startup_import_databases where id=" & iDBID, "", msConn, Nothing, 0)
                    End If
                    m_iDBImportID = CreateImportDatabaseRecord(iImport, msConn)
                    If m_iDBImportID <= 0 Then
                        ' Throwing sends control to the Catch, which leaves Run disabled.
                        Throw New InvalidOperationException("Import definition was not created")
                    End If

                    ' table_order starts at 1 and increases only for enabled rows. Three ticked
                    ' rows get 1, 2 and 3 whatever unticked rows lie between them.
                    Dim iOrder As Integer = 1
                    For Each dgv As DataGridViewRow In dgvImportTables.Rows
                        If dgv.Cells("colEnabled").Value Then
                            Dim sTableName As String = dgv.Cells("colImportFrom").Value.ToString
                            If Not CreateAutoMappedStartupImportTable(sTableName, msConn, sqliteConn, iOrder, sErr) Then
                                InsertImportInformation("Error Creating Auto Mapped table: " & sTableName)
                                bImportOK = False
                                ' Stops at the first failure. Rows already inserted stay in place,
                                ' and Run stays disabled.
                                Exit For
                            Else
                                dgv.Cells("colStatus").Value = "Import Ready"
                            End If
                            iOrder += 1
                        End If
                    Next
                    msConn.Close()
                End Using
                sqliteConn.Close()
            End Using
        Catch ex As Exception
            bImportOK = False
            InsertImportInformation("Error creating imports: " & ex.Message)
        End Try

        If bImportOK Then
            InsertImportInformation("Ready to Run Import")
        End If
        ' Run is also disabled again after a failed rebuild, so it never runs against a
        ' half-written definition.
        btnRunImport.Enabled = bImportOK
    End Sub


    ''' <summary>
    ''' With the wipe box ticked, every row is deleted from each enabled target table before the
    ''' import. The import then loads the definition saved by the last Build.
    ''' </summary>
    Private Sub btnRunImport_Click(sender As Object, e As EventArgs) Handles btnRunImport.Click

        If chkWipeTargetDatabase.Checked Then
            Dim msConn As DbConnection = Nothing
            Try
                msConn = NewDBConnection(g_sConn, DB_TYPES.SQLSERVER)
                msConn.Open()
                For Each dgv As DataGridViewRow In dgvImportTables.Rows
                    If dgv.Cells("colEnabled").Value Then
                        ' Deletes from the target table name taken from the grid, not from the
                        ' SQLite name.
                        Dim sSQL As String = "DELETE FROM " & QuoteSQLServerIdentifier(dgv.Cells("colImportTo").Value.ToString)
                        ExecuteNonQuery(sSQL, "", msConn, Nothing, 0)
                    End If
                Next

            Catch ex As Exception
                ' A wipe failure only shows a message box, and the import below still runs.
                MsgBox("Error Wiping Existing Data")
            Finally
                If msConn IsNot Nothing Then
                    If msConn.State = ConnectionState.Open Then
                        msConn.Close()
                    End If
                    msConn.Dispose()
                    msConn = Nothing
                End If
            End Try
        End If
        ' Built from the stored id, so the import uses exactly the table entries Build wrote.
        Dim dbData As cStartupImportData = BuildStartupImportObjectFromSettings(m_iDBImportID)
        AddHandler dbData.LoggedEvent, AddressOf DatabaseImportEventRun
        ' Set before RunFullImport so that the setting applies to this run.
        dbData.OverwriteDestinationIDs = True
        dbData.RunFullImport()
    End Sub

    Delegate Sub DatabaseImportEventRunDelegate(sMsg As String, lvl As LOG_TYPE)
    ''' <summary>
    ''' Import log events may arrive on another thread. BeginInvoke queues the call back onto the UI
    ''' thread without blocking the sender, and the early exit prevents writing twice.
    ''' </summary>
    Private Sub DatabaseImportEventRun(sMsg As String, lvl As LOG_TYPE)
        If InvokeRequired Then
            BeginInvoke(New DatabaseImportEventRunDelegate(AddressOf DatabaseImportEventRun), sMsg, lvl)
            Exit Sub
        End If
        InsertImportInformation(sMsg)
    End Sub

    Private Sub InsertImportInformation(sMessage As String, Optional bSplash As Boolean = False)
        ' New messages go on top, each prefixed with the local time.
        txtImportOutput.Text = Now.ToLongTimeString & " : " & sMessage & vbCrLf & txtImportOutput.Text
        ' Update repaints at once, so messages appear while long work is still running on the UI
        ' thread.
        txtImportOutput.Update()
        txtImportOutput.Invalidate()
    End Sub

    Private Sub btnCreateSQLServerTables_Click(sender As Object, e As EventArgs) Handles btnCreateSQLServerTables.Click
        Dim sErr As String = ""
        ' The form's own logger is passed in, so table-creation progress appears in the same
        ' output box.
        Dim bRes As Boolean = m_cdDelegate.Invoke(sErr, New modDatabase.SplashLogDelegate(AddressOf InsertImportInformation))
        If bRes Then
            ' Success goes straight to Build with the current grid rows, then hides the button.
            btnBuildImport_Click(sender, e)
            btnCreateSQLServerTables.Visible = False
        Else
            InsertImportInformation("Error Creating Tables: " & sErr)
        End If
    End Sub
End Class
