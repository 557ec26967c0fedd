' Lets the user edit one sync table of an import data source: its select SQL, three
' limiting-replacement sets, pre/post SQL, flags, column mapping and picture-import parameters.
' LoadSyncTableInfo copies a startup_import_tables row into the controls. While it runs,
' m_bFillingFields is True, so the change handlers and every Save method return at once instead of
' writing half-loaded values back. Later edits persist through SaveSyncTable, while
' SaveSyncDatabaseSettings and SaveSyncTableOrders write the data-source row and the table order.
' PreviewData runs the configured select, or the picture scan, and fills dgvSourceData, after
' which the source and destination column lists are rebuilt.
Imports System.Data.Common
Imports Ralvaria.Forms
Imports Ralvaria.Utilities

Partial Public Class frmImportExportData
    Inherits frmRTLBase
    ''' <summary>
    ''' The post-load save is decided inside the Try but run only after m_bFillingFields is lowered,
    ''' because SaveSyncTable exits while the flag is set. It is triggered when the picture
    ''' parameters loaded with an error on a table marked as a picture import, and it rewrites the
    ''' row from whatever the controls now hold.
    ''' </summary>
    Private Sub LoadSyncTableInfo(sTableID As Integer)
        Dim bDidSavePictureSettings As Boolean = False
        Try
            ' This must come before any control assignment, since setting Checked or Text raises
            ' the change events that would otherwise call SaveSyncTable in the middle of the load.
            m_bFillingFields = True


            ' The id is joined into the SQL text. Only the first returned row, rLibraries(0), is
            ' read, whatever the ORDER BY yields.
            Dim sSQL As String = "SELECT * from startup_import_tables  WHERE startup_import_tables.id=" & sTableID & " ORDER BY table_order asc"
            Dim rLibraries As DataRowCollection = GetDataRowsBySQL(sSQL, Nothing, Nothing, "", -1)
            ' With no row, the main fields go to defaults and "check data for updated_at" is
            ' switched on. The second and third limiting sets, the data-reader, delete-missing,
            ' external id and prefix controls are not touched here and keep their last values.
            If rLibraries.Count = 0 Then
                chkImportingPictures.Checked = False
                ClearPictureImportControls()
                txtLimitingSQLReplacementField.Text = ""
                rtbLimitingSelect.Text = ""
                txtLimitingSQLReplacementDefault.Text = ""
                rtbSyncTableSelectStatement.Text = ""
                rtbSyncTablePostSQL.Text = ""
                rtbSyncTablePreSQL.Text = ""
                chkCheckDataToSetUpdatedAt.Checked = True
                chkTableIsExport.Checked = False
                LoadMappings("")
            Else
                ' import_sql, post_sql, pre_sql and the boolean flag columns are assigned
                ' directly. The limiting, external id and prefix columns go through NullToString
                ' with an empty-string fallback.
                rtbSyncTableSelectStatement.Text = rLibraries(0)("import_sql")

                ' There are three limiting sets, each a replacement field, a select and a default.
                ' PreviewData applies them to the import SQL in this same order: 1, then 2, then
                ' 3.
                txtLimitingSQLReplacementField.Text = NullToString(rLibraries(0)("limiting_field"), "")
                rtbLimitingSelect.Text = NullToString(rLibraries(0)("limiting_sql"), "")
                txtLimitingSQLReplacementDefault.Text = NullToString(rLibraries(0)("limiting_default"), "")

                txtLimitingSQLReplacementField2.Text = NullToString(rLibraries(0)("limiting_field_2"), "")
                rtbLimitingSelect2.Text = NullToString(rLibraries(0)("limiting_sql_2"), "")
                txtLimitingSQLReplacementDefault2.Text = NullToString(rLibraries(0)("limiting_default_2"), "")

                txtLimitingSQLReplacementField3.Text = NullToString(rLibraries(0)("limiting_field_3"), "")
                rtbLimitingSelect3.Text = NullToString(rLibraries(0)("limiting_sql_3"), "")
                txtLimitingSQLReplacementDefault3.Text = NullToString(rLibraries(0)("limiting_default_3"), "")

                rtbSyncTablePostSQL.Text = rLibraries(0)("post_sql")
                rtbSyncTablePreSQL.Text = rLibraries(0)("pre_sql")
                chkQueryWithDataReader.Checked = NullToBoolean(rLibraries(0)("query_with_datareader"))
                chkCheckDataToSetUpdatedAt.Checked = rLibraries(0)("check_data_for_updated_at")
                chkTableIsExport.Checked = rLibraries(0)("is_export")
                chkDeleteMissingRecords.Checked = rLibraries(0)("delete_missing_records")
                txtExternalIDFieldName.Text = NullToString(rLibraries(0)("external_id_field"), "")
                txtRecordsIDPrefix.Text = NullToString(rLibraries(0)("table_id_prefix"), "")
                ' The stored mapping text goes to LoadMappings. The no-row branch passes an empty
                ' string instead.
                LoadMappings(rLibraries(0)("mapping"))
                chkImportingPictures.Checked = NullToBoolean(rLibraries(0)("is_picture"), False)
                Dim sPictureImportParams As String = rLibraries(0)("picture_import_params")
                Dim sError As String = ""
                ' LoadPictureImportControls fills the picture controls from the stored parameter
                ' text. Any problem comes back in sError, which is checked straight after.
                LoadPictureImportControls(sPictureImportParams, sError)
                ' The message and the queued save happen only when the table is flagged as a
                ' picture import. A parse error on a non-picture table is ignored.
                If sError <> "" And Me.chkImportingPictures.Checked Then
                    MsgBox(sError, vbInformation)
                    bDidSavePictureSettings = True
                End If
            End If
            ' Picture imports open tab index 2 and every other table opens tab 0.
            tcMainSQLSelectMethod.SelectedIndex = IIf(chkImportingPictures.Checked, 2, 0)

            ' A partial preview runs only when the data source is enabled, so opening a table does
            ' not query a disabled source.
            If chkDSImportEnabled.Checked Then PreviewData(True)

        Catch ex As Exception
            ' Because the flag reset and the pending save sit after the Try, they still run when
            ' loading throws.
            MsgBox(ex.Message)
        End Try


        m_bFillingFields = False
        If bDidSavePictureSettings Then
            SaveSyncTable()
        End If

    End Sub

    ''' <summary>
    ''' Maps each name in S_PICTURE_IMPORT_REQUIRED_FIELDS to the first control of that name, found
    ''' anywhere in the form's control tree. If a name has no control, indexing (0) throws. A name
    ''' that appears twice in the list makes Add throw.
    ''' </summary>
    Private Function GetPictureImportControls() As Dictionary(Of String, Control)
        Dim oReturn As New Dictionary(Of String, Control)
        For Each sField In S_PICTURE_IMPORT_REQUIRED_FIELDS
            oReturn.Add(sField, Controls.Find(sField, True)(0))
        Next
        Return oReturn
    End Function

    ''' <summary>
    ''' One handler serves four checkboxes. It saves the row and then rebuilds both column lists,
    ''' because the export and picture flags passed to the loaders decide which side's columns are
    ''' shown.
    ''' </summary>
    Private Sub chkTableIsExport_CheckedChanged(sender As Object, e As EventArgs) Handles chkTableIsExport.CheckedChanged,chkCheckDataToSetUpdatedAt.CheckedChanged,chkQueryWithDataReader.CheckedChanged,chkDeleteMissingRecords.CheckedChanged
        If m_bFillingFields Then Exit Sub
        SaveSyncTable()
        ReloadBothTableColumns()

    End Sub

    ''' <summary>
    ''' This has no m_bFillingFields check, so the prefix label and textbox follow the checkbox
    ''' during a load as well. The prefix field is shown only when missing records are deleted.
    ''' </summary>
    Private Sub chkDeleteMissingRecords_CheckedChanged(sender As Object, e As EventArgs) Handles chkDeleteMissingRecords.CheckedChanged
        lblIDPrefix.visible=chkDeleteMissingRecords.checked
        txtRecordsIDPrefix.visible=chkDeleteMissingRecords.checked
    End Sub
    ''' <summary>
    ''' Each edit rewrites the whole sync-table row, apart from edits made during a load.
    ''' </summary>
    Private Sub rtbSyncTableSelectStatement_TextChanged(sender As Object, e As EventArgs)
        If m_bFillingFields Then Exit Sub
        SaveSyncTable()
    End Sub


    ''' <summary>
    ''' Writes the selected data source. It updates the row when m_iSelectedStartupID is set and
    ''' inserts one when it is -1, then reloads the settings for that id. sync_order is the source's
    ''' position in lstExistingImportDataSources. For example, a source shown third in the list gets
    ''' sync_order 2.
    ''' </summary>
    Private Sub SaveSyncDatabaseSettings()
        If m_bFillingFields Then Exit Sub

        Dim db As DbConnection = Nothing
        Dim dbCmd As DbCommand = Nothing

        Dim sSQL As String = ""
        Dim iOrder As Integer = 0

        Try

            ' If no list item carries the selected id, as with a source not yet listed, iOrder
            ' stays 0.
            For i = 0 To lstExistingImportDataSources.Items.Count - 1
                If CType(lstExistingImportDataSources.Items(i), ItemWithID).ID = m_iSelectedStartupID Then
                    iOrder = i
                    Exit For
                End If
            Next
            db = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
            db.Open()

            Dim bNew As Boolean = False
            If m_iSelectedStartupID <> -1 Then
                ' The row id is joined into the text, while all edited values go in as parameters.
                ' updated_at is set by the database's NOW().
                sSQL = "update startup_import_databases SET  name = @name, sync_order = @sync_order, run_interval = @run_interval, connection_type = @connection_type, connection_string = @connection_string, test_query= @test_query, enabled= @enabled, run_at_startup= @run_at_startup, run_as_activity= @run_as_activity, updated_at = NOW() WHERE id=" & m_iSelectedStartupID
            Else
                sSQL = "INSERT INTO startup_import_databases (name,sync_order,run_interval,connection_type,connection_string,test_query,enabled,run_at_startup,run_as_activity,updated_at,created_at) VALUES (@name, @sync_order, @run_interval, @connection_type, @connection_string, @test_query, @enabled, @run_at_startup, @run_as_activity,NOW(),NOW() )"
                bNew = True
            End If
            dbCmd = NewDbCommand(SQL_NOW(sSQL, db), db)
            dbCmd.Parameters.Add(NewDbParameter("name", DbType.String, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("sync_order", DbType.Int32, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("run_interval", DbType.String, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("connection_type", DbType.String, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("connection_string", DbType.String, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("test_query", DbType.String, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("enabled", DbType.Boolean, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("run_at_startup", DbType.Boolean, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("run_as_activity", DbType.Boolean, Nothing, -1))

            ' Parameters are filled by position, so this order must match the order of the Add
            ' calls above.
            dbCmd.Parameters(0).Value = txtDSName.Text
            dbCmd.Parameters(1).Value = iOrder
            ' The interval and the connection string are taken from the controls' Tag, not their
            ' displayed Text.
            dbCmd.Parameters(2).Value = txtStartupInterval.Tag
            dbCmd.Parameters(3).Value = cboStartupDataType.Text
            dbCmd.Parameters(4).Value = txtStartupImportConnectionString.Tag
            dbCmd.Parameters(5).Value = txtTestQuerySQL.Text
            dbCmd.Parameters(6).Value = chkDSImportEnabled.Checked
            dbCmd.Parameters(7).Value = chkDSRunAtStart.Checked
            dbCmd.Parameters(8).Value = chkDSRunAsActivitySync.Checked

            dbCmd.ExecuteNonQuery()
            If bNew Then
                ' The identity query runs on the same open connection as the INSERT, so it reads
                ' the id created by this insert.
                m_iSelectedStartupID = ExecuteScalarQuery(SQL_LAST_INSERTED_IDENTITY(db), g_sConn, db, Nothing, "")
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            CloseCmdAndConn(dbCmd, db)
        End Try
        ' The reload runs after the connection is closed and even when the save failed. After a
        ' failed insert, m_iSelectedStartupID is still -1.
        LoadImportSettings(m_iSelectedStartupID, False)
    End Sub


    ''' <summary>
    ''' Sets table_order for every listed table to its list position. For example, with the list B,
    ''' A, C, B gets 0, A gets 1 and C gets 2. The command is prepared once and run once per item
    ''' with no transaction, so an error partway leaves the earlier rows already renumbered.
    ''' </summary>
    Private Sub SaveSyncTableOrders()
        If m_bFillingFields Then Exit Sub

        Dim db As DbConnection = Nothing
        Dim dbCmd As DbCommand = Nothing

        Dim sSQL As String = "update startup_import_tables SET  table_order = @order WHERE id=@id"
        Dim sID As String = ""

        Try
            db = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
            db.Open()
            dbCmd = NewDbCommand(sSQL, db)
            dbCmd.Parameters.Add(NewDbParameter("id", DbType.String, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("order", DbType.Int32, Nothing, -1))
            dbCmd.Prepare()

            ' The list order is taken as the sync order, so this should run after the list has
            ' been reordered.
            For i = 0 To lstSyncTableName.Items.Count - 1
                sID = CType(lstSyncTableName.Items(i), ItemWithID).ID
                dbCmd.Parameters(0).Value = sID
                dbCmd.Parameters(1).Value = i
                dbCmd.ExecuteNonQuery()

            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            CloseCmdAndConn(dbCmd, db)
        End Try
    End Sub

    ''' <summary>
    ''' Writes every control of the selected table back to its startup_import_tables row. It does
    ''' nothing while filling fields or when no table is selected.
    ''' </summary>
    Private Sub SaveSyncTable()
        If m_bFillingFields Then Exit Sub
        Dim iIndex As Integer = lstSyncTableName.SelectedIndex
        If iIndex < 0 Then Exit Sub
        Dim oImportTable As ItemWithID = lstSyncTableName.Items(iIndex)
        If oImportTable Is Nothing Then Exit Sub
        Dim Id = oImportTable.ID
        Dim db As DbConnection = Nothing
        Dim dbCmd As DbCommand = Nothing

        Try
            db = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
            db.Open()
            dbCmd = NewDbCommand("update startup_import_tables SET  import_sql = @import_sql, limiting_field=@limiting_field,limiting_sql= @limiting_sql,limiting_default=@limiting_default,limiting_field_2=@limiting_field_2,limiting_sql_2= @limiting_sql_2,limiting_default_2=@limiting_default_2,limiting_field_3=@limiting_field_3,limiting_sql_3= @limiting_sql_3,limiting_default_3=@limiting_default_3,picture_import_params = @picture_import_params, post_sql = @post_sql, pre_sql = @pre_sql, query_with_datareader = @query_with_datareader,mapping = @mapping, table_order = @order,check_data_for_updated_at = @check_data_for_updated_at, is_export = @is_export, is_picture = @is_picture, delete_missing_records = @delete_missing_records, external_id_field = @external_id_field, table_id_prefix = @table_id_prefix WHERE id=@id ", db)
            dbCmd.Parameters.Add(NewDbParameter("id", DbType.String, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("import_sql", DbType.String, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("limiting_field", DbType.String, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("limiting_sql", DbType.String, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("limiting_default", DbType.String, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("limiting_field_2", DbType.String, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("limiting_sql_2", DbType.String, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("limiting_default_2", DbType.String, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("limiting_field_3", DbType.String, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("limiting_sql_3", DbType.String, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("limiting_default_3", DbType.String, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("picture_import_params", DbType.String, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("post_sql", DbType.String, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("pre_sql", DbType.String, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("query_with_datareader", DbType.Boolean, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("mapping", DbType.String, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("order", DbType.Int32, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("check_data_for_updated_at", DbType.Boolean, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("is_export", DbType.Boolean, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("is_picture", DbType.Boolean, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("delete_missing_records", DbType.Boolean, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("external_id_field", DbType.String, Nothing, -1))
            dbCmd.Parameters.Add(NewDbParameter("table_id_prefix", DbType.String, Nothing, -1))

            ' Parameters are set by name here, so the order of these assignments does not have to
            ' follow the Add order.
            dbCmd.Parameters("id").Value = Id
            dbCmd.Parameters("import_sql").Value = rtbSyncTableSelectStatement.Text
            dbCmd.Parameters("limiting_field").Value = txtLimitingSQLReplacementField.Text
            dbCmd.Parameters("limiting_sql").Value = rtbLimitingSelect.Text
            dbCmd.Parameters("limiting_default").Value = txtLimitingSQLReplacementDefault.Text

            dbCmd.Parameters("limiting_field_2").Value = txtLimitingSQLReplacementField2.Text
            dbCmd.Parameters("limiting_sql_2").Value = rtbLimitingSelect2.Text
            dbCmd.Parameters("limiting_default_2").Value = txtLimitingSQLReplacementDefault2.Text

            dbCmd.Parameters("limiting_field_3").Value = txtLimitingSQLReplacementField3.Text
            dbCmd.Parameters("limiting_sql_3").Value = rtbLimitingSelect3.Text
            dbCmd.Parameters("limiting_default_3").Value = txtLimitingSQLReplacementDefault3.Text

            ' The picture-import parameters are rebuilt as text from the controls on
            ' tabMainSelectPictureFolder at save time, not read from a cached value.
            dbCmd.Parameters("picture_import_params").Value = GetSQLFieldTextFromPictureFormData(tabMainSelectPictureFolder.Controls)
            dbCmd.Parameters("post_sql").Value = rtbSyncTablePostSQL.Text
            dbCmd.Parameters("pre_sql").Value = rtbSyncTablePreSQL.Text
            dbCmd.Parameters("query_with_datareader").Value = chkQueryWithDataReader.checked
            ' The mapping column is taken from GetCurrentMappings at save time.
            dbCmd.Parameters("mapping").Value = GetCurrentMappings()

            ' table_order is rewritten with the current list index on every save, which matches
            ' the numbering SaveSyncTableOrders uses.
            dbCmd.Parameters("order").Value = iIndex
            dbCmd.Parameters("check_data_for_updated_at").Value = chkCheckDataToSetUpdatedAt.checked
            dbCmd.Parameters("is_export").Value = chkTableIsExport.checked
            dbCmd.Parameters("is_picture").Value = chkImportingPictures.checked
            dbCmd.Parameters("delete_missing_records").Value = chkDeleteMissingRecords.checked
            dbCmd.Parameters("external_id_field").Value = txtExternalIDFieldName.Text
            dbCmd.Parameters("table_id_prefix").Value = txtRecordsIDPrefix.Text

            dbCmd.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            CloseCmdAndConn(dbCmd, db)
        End Try
    End Sub

    ''' <summary>
    ''' Runs a full, non-partial preview and appends the elapsed time to the row-count text that
    ''' PreviewData leaves in the label. ElapsedMilliseconds / 1000 gives seconds, so 1534 ms shows
    ''' as 1.534.
    ''' </summary>
    Private Sub btnShowSelectData_Click(sender As Object, e As EventArgs) Handles btnShowSelectData.Click
        Dim oSW As New Stopwatch()
        oSW.Start()

        PreviewData(False)
        lblRowsReturned.Text += vbCrLf + "Duration " + Format(oSW.ElapsedMilliseconds / 1000, "0.000 sec")
    End Sub

    ''' <summary>
    ''' Returns Nothing unless exactly one startup_import_databases row matches the selected id.
    ''' Otherwise the connection comes from that row's connection_type and connection_string.
    ''' </summary>
    Private Function BuildCurrentExternalConnection() As DbConnection
        Dim sSQL As String = "SELECT * from startup_import_databases WHERE id=" & m_iSelectedStartupID
        Dim rRows As DataRowCollection = GetDataRowsBySQL(sSQL, Nothing, Nothing, "", -1)
        Dim dbConn As DbConnection = Nothing
        If rRows Is Nothing OrElse rRows.Count <> 1 Then
            Return Nothing
        End If
        dbConn = cStartupImportData.CreateConnection(rRows(0)("connection_type"), rRows(0)("connection_string"))
        Return dbConn
    End Function

    ''' <summary>
    ''' Fills dgvSourceData with the data the current sync table would read. The query always runs
    ''' on dbExternal. dbLocal is the connection the limiting replacements are given. For an import,
    ''' dbExternal is the configured source and dbLocal is the application database from g_sConn.
    ''' For an export, the two roles are swapped. With bPartialData set, at most 20 rows are loaded.
    ''' </summary>
    Private Sub PreviewData(bPartialData As Boolean)
        lblRowsReturned.Text = "Updating Data: " + Now().ToString("G")
        lblRowsReturned.Update()
        lblPictureFilesMessage.Text = ""
        dgvSourceData.DataSource = Nothing
        dgvSourceData.Update()
        Dim sSQL As String
        If m_iSelectedStartupID <> -1 Then
            sSQL = "SELECT * from startup_import_databases WHERE id=" & m_iSelectedStartupID
            Dim rDatabases As DataRowCollection = GetDataRowsBySQL(sSQL, Nothing, Nothing, "", -1)
            ' The selected id should always have a data-source row, so none found ends the preview
            ' with a message.
            If rDatabases.Count = 0 Then
                MsgBox("Somehow don't have a default import")
                Exit Sub
            End If

            ' With no select SQL and no picture import there is nothing to run, so the grid stays
            ' empty.
            If chkImportingPictures.Checked = False AndAlso rtbSyncTableSelectStatement.Text = "" Then
                dgvSourceData.DataSource = Nothing
                Exit Sub
            End If

            Dim dbExternal As DbConnection = Nothing
            Dim dbLocal As DbConnection = Nothing

            'then 1 db is local and other is external
            If chkTableIsExport.Checked Then
                dbExternal = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
                If chkImportingPictures.Checked = False Then
                    dbLocal = cStartupImportData.CreateConnection(rDatabases(0)("connection_type"), rDatabases(0)("connection_string"))
                End If
            Else
                ' For a picture import, dbExternal stays Nothing here and is created from g_sConn
                ' in the picture branch below.
                If chkImportingPictures.Checked = False Then
                    dbExternal = cStartupImportData.CreateConnection(rDatabases(0)("connection_type"), rDatabases(0)("connection_string"))
                End If
                dbLocal = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
                Dim type As String = rDatabases(0)("connection_type")

            End If
            sSQL = rtbSyncTableSelectStatement.Text
            Try
                ' The three replacement sets run in order on sSQL. Each call gets the statement as
                ' the previous one left it, and the result is the SQL executed below.
                cStartupImportData.UpdateImportSQLWithLimitingReplacements(sSQL, rtbLimitingSelect.Text, txtLimitingSQLReplacementDefault.Text, txtLimitingSQLReplacementField.Text, dbLocal, Nothing, "")
                cStartupImportData.UpdateImportSQLWithLimitingReplacements(sSQL, rtbLimitingSelect2.Text, txtLimitingSQLReplacementDefault2.Text, txtLimitingSQLReplacementField2.Text, dbLocal, Nothing, "")
                cStartupImportData.UpdateImportSQLWithLimitingReplacements(sSQL, rtbLimitingSelect3.Text, txtLimitingSQLReplacementDefault3.Text, txtLimitingSQLReplacementField3.Text, dbLocal, Nothing, "")
                Dim sError As String = ""
                Dim dsReturn As New DataSet
                Dim dtReturn As DataTable = Nothing

                ' A picture import reads what the picture-folder settings describe rather than
                ' running SQL. With bPartialData, GetPictureInfoAsDataSet is asked for partial
                ' results.
                If chkImportingPictures.Checked And chkTableIsExport.Checked = False Then
                    Dim dictInfoFound As Dictionary(Of String, String) = GetPictureImportInfoFromPictureFormData(tabMainSelectPictureFolder.Controls, sError)
                    If sError <> "" Then
                        MsgBox(sError, vbInformation)
                    End If
                    If dbExternal Is Nothing Then dbExternal = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
                    dsReturn = cStartupImportData.GetPictureInfoAsDataSet(dictInfoFound, bPartialData, False, sError, dbExternal, Nothing)
                    ' A picture error goes to the label and, just below, to a message box, and the
                    ' method then exits. The Finally still closes dbExternal, but the column
                    ' reload and row-count label are skipped.
                    If sError <> "" OrElse dsReturn Is Nothing OrElse dsReturn.Tables.Count = 0 Then
                        lblPictureFilesMessage.Text = sError
                    Else
                        dtReturn = dsReturn.Tables(0)
                        m_dsSource = dsReturn
                        Me.lblPictureFilesMessage.Text = dtReturn.Rows.Count & " pictures found."
                    End If
                    If sError <> "" Then
                        MsgBox(sError)
                        Exit Sub
                    End If
                    dgvSourceData.DataSource = dtReturn
                ElseIf chkImportingPictures.Checked Then
                    dbExternal.Open()
                    sSQL = "select * from pictures"
                    Dim daLibraryImportData As DbDataAdapter = NewDbDataAdapter(sSQL, dbExternal)
                    daLibraryImportData.Fill(dsReturn)
                    m_dsSource = dsReturn
                    dgvSourceData.DataSource = m_dsSource.Tables(0)
                Else
                    ' The partial preview uses a data reader so it can stop early, instead of
                    ' filling the whole result set.
                    If bPartialData Then
                        dbExternal.Open()
                        Dim cmdLocal = NewDbCommand(sSQL, dbExternal)
                        Dim drImportTables As DbDataReader = cmdLocal.ExecuteReader()
                        If drImportTables Is Nothing Then
                            MsgBox(sError)
                            Exit Sub
                        End If
                        dtReturn = New DataTable()
                        ' The columns copy the reader's names and field types, so each value array
                        ' from GetValues lines up by position.
                        For i As Integer = 0 To drImportTables.FieldCount - 1
                            dtReturn.Columns.Add(drImportTables.GetName(i), drImportTables.GetFieldType(i))
                        Next
                        dtReturn.BeginLoadData()
                        Dim iLoops As Integer = 0
                        While drImportTables.Read()
                            dtReturn.NewRow()
                            Dim bValues(drImportTables.FieldCount - 1) As Object
                            drImportTables.GetValues(bValues)
                            ' With acceptChanges True and no primary key, each LoadDataRow call
                            ' adds a new unchanged row.
                            dtReturn.LoadDataRow(bValues, True)
                            ' The check comes after the row is loaded. For example, when iLoops is
                            ' 19 the 20th row has just been added, so the loop stops at 20 rows.
                            If iLoops >= 19 Then Exit While
                            iLoops += 1
                        End While
                        ' Only the full-fill and picture paths replace m_dsSource. A partial
                        ' preview leaves the earlier data set in place.
                        cmdLocal.Dispose()
                        drImportTables.Close()
                        dtReturn.EndLoadData()
                        dgvSourceData.DataSource = dtReturn
                    Else

                        dbExternal.Open()
                        Dim daLibraryImportData As DbDataAdapter = NewDbDataAdapter(sSQL, dbExternal)
                        daLibraryImportData.Fill(dsReturn)
                        If dsReturn IsNot Nothing Then
                            m_dsSource = dsReturn
                        End If
                        ' The grid shows m_dsSource, which is refreshed just above whenever
                        ' dsReturn exists.
                        If m_dsSource IsNot Nothing AndAlso m_dsSource.Tables.Count > 0 Then
                            dgvSourceData.DataSource = m_dsSource.Tables(0)

                        Else
                            dgvSourceData.DataSource = Nothing
                            MsgBox(sError)
                        End If
                    End If
                End If

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                ' dbExternal is closed and disposed on every path out of the Try, including the
                ' early Exit Sub calls.
                If dbExternal IsNot Nothing Then
                    dbExternal.Close()
                    dbExternal.Dispose()
                    dbExternal = Nothing
                End If
            End Try
            ' The column lists are rebuilt after the grid is loaded, so they reflect the data now
            ' shown.
            ReloadBothTableColumns()
            ' The count is the grid's row count, with "Partial Preview " in front for the 20-row
            ' mode.
            lblRowsReturned.Text = IIf(bPartialData, "Partial Preview ", "") & "Records Returned By Select = " & IIf(dgvSourceData Is Nothing, "0", dgvSourceData.Rows.Count)
        End If
    End Sub

    ''' <summary>
    ''' Both column lists take the same current export and picture flags, so source and destination
    ''' stay consistent.
    ''' </summary>
    Private Sub ReloadBothTableColumns()
        LoadSourceDataColumns(chkTableIsExport.Checked, chkImportingPictures.Checked, Nothing)
        LoadDestinationColumns(chkTableIsExport.Checked, chkImportingPictures.Checked, Nothing)
    End Sub

    ''' <summary>
    ''' Saves the user settings, then builds a new import object for the selected data source,
    ''' attaches the form's log, run and record handlers to it, and runs the full import. An
    ''' exception is put at the top of txtLog, above earlier text, so the newest error shows first.
    ''' </summary>
    Private Sub btnRunStartupImportNow_Click(sender As Object, e As EventArgs) Handles btnRunStartupImportNow.Click
        Dim oStartupImportData As cStartupImportData = Nothing
        Try
            My.Settings.Save()
            oStartupImportData = BuildStartupImportObjectFromSettings(m_iSelectedStartupID)
            lblRowsReturned.Text = ""
            lblRowsReturned.Update()

            FlashResult("", txtLog, Color.Cyan, 200)

            ' The handlers are attached to the fresh object built on each click, so the events of
            ' earlier runs' objects are not added again here.
            AddHandler oStartupImportData.LoggedEvent, m_LoggedEventHandler
            AddHandler oStartupImportData.ImportsRun, m_ImportHasRunHandler
            AddHandler oStartupImportData.RecordsAddedOrUpdated, m_RAOUEH

            oStartupImportData.RunFullImport()
        Catch ex As Exception
            txtLog.Text =
                          "Program Exception : " + ex.Message + vbCrLf & vbCrLf & txtLog.Text
            lblLog.Text = "Results"
        End Try
    End Sub
End Class
