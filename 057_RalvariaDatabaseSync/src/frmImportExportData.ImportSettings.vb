' Loads, edits and displays the settings that drive imports from external databases, keeping them
' in the local tables startup_import_databases and startup_import_tables. Loading reads one source
' row and its table rows into the controls. While that happens, m_bFillingFields is True so that
' change handlers do not treat programmatic changes as user edits. The real connection string is
' kept in the text box Tag, and a copy with the password masked is shown in Text. Field mappings
' are source/destination pairs in lsvFieldMappings, and mapping edits made through the buttons and
' menu call SaveSyncTable. Column lists are filled from zero-row queries that return only a
' table's schema.
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Ralvaria.Models
Imports Ralvaria.ScheduleTimer
Imports Ralvaria.Utilities
Imports System.IO
Imports System.Security.Permissions
Imports System.Data.SQLite
Imports System.Data
Imports Ralvaria.Forms


Partial Public Class frmImportExportData
    Inherits Ralvaria.Forms.frmRTLBase

    ''' <summary>
    ''' Turns the form into a borderless child that fills hostcontrol. TopLevel must be set to False
    ''' before Parent is assigned, because WinForms refuses to parent a top-level form. It then
    ''' stores the event handlers and moves the settings menu items to the host menu.
    ''' </summary>
    Public Sub HostInControl(hostcontrol As Control, ByRef mnuHost As ToolStripMenuItem, loggedEventHandler As cStartupImportData.LoggedEventEventHandler, importHasRunHandler As cStartupImportData.ImportsRunEventHandler, RAOUEH As cStartupImportData.RecordsAddedOrUpdatedEventHandler)
        Me.TopLevel = False
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Me.Parent = hostcontrol
        Me.Dock = DockStyle.Fill
        Me.Visible = True

        m_LoggedEventHandler = loggedEventHandler
        m_ImportHasRunHandler = importHasRunHandler
        m_RAOUEH = RAOUEH
        LoadMenuItem(mnuHost)
    End Sub

    ''' <summary>
    ''' A ToolStripItem can belong to only one strip, so adding these items to mnuHost takes them
    ''' off MenuStrip1. That leaves the form's own menu with nothing useful, so it is hidden. When
    ''' mnuHost is Nothing, the form keeps its own menu.
    ''' </summary>
    Public Sub LoadMenuItem(ByRef mnuHost As ToolStripMenuItem)

        Try
            If mnuHost IsNot Nothing Then
                mnuHost.DropDownItems.Add(SaveImportSettingsToolStripMenuItem)
                mnuHost.DropDownItems.Add(LoadImportSettingsToolStripMenuItem)
                MenuStrip1.Hide()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Stores the same handlers as HostInControl but leaves the form top-level and keeps its own
    ''' menu.
    ''' </summary>
    Public Sub LoadSQLImport(loggedEventHandler As cStartupImportData.LoggedEventEventHandler, importHasRunHandler As cStartupImportData.ImportsRunEventHandler, RAOUEH As cStartupImportData.RecordsAddedOrUpdatedEventHandler)
        m_LoggedEventHandler = loggedEventHandler
        m_ImportHasRunHandler = importHasRunHandler
        m_RAOUEH = RAOUEH
    End Sub

    ''' <summary>
    ''' CStr raises an error for DBNull or for values that cannot be converted, and On Error turns
    ''' that into sDefault. Database columns can therefore be read without checking for DBNull
    ''' first.
    ''' </summary>
    Public Function NullToString(vArg As Object, Optional sDefault As String = "") As String
        On Error GoTo L0
        NullToString = CStr(vArg)
        Exit Function
L0:
        NullToString = sDefault
    End Function

    ''' <summary>
    ''' Fills the source list ordered by sync_order, then loads the details of iImportToLoadID, or
    ''' of the first source when it is -1. m_bFillingFields is cleared in Finally so that a failed
    ''' load does not leave the change handlers suppressed.
    ''' </summary>
    Private Sub LoadImportSettings(Optional ByVal iImportToLoadID As Integer = -1, Optional ByVal bSwitchContext As Boolean = True)
        Dim conn As DbConnection = Nothing, trans As DbTransaction = Nothing
        m_bFillingFields = True

        Try
            conn = modDatabase.NewDBConnection(modDatabase.g_sConn, modDatabase.DB_TYPES.unspecified)
            conn.Open()
            FillComboBoxFromDB(lstExistingImportDataSources, "SELECT * FROM startup_import_databases order by sync_order ASC", "", False, iImportToLoadID, True, "name", Nothing, Nothing, False, False, "DO_NOT_INCLUDE", "DO_NOT_INCLUDE")

            ' With the default -1 the first source becomes the selection. An explicit ID is handed
            ' to FillComboBoxFromDB instead.
            If iImportToLoadID = -1 And lstExistingImportDataSources.Items.Count > 0 Then
                lstExistingImportDataSources.SelectedIndex = 0
            End If

            Dim iID As Integer = -1
            If lstExistingImportDataSources.Items.Count > 0 Then
                ' The first item is only used when no explicit ID was requested. For example, with
                ' items whose IDs are 7 and 3 and the default -1, ID 7 is loaded.
                Dim itemFirstImport As ItemWithID = lstExistingImportDataSources.Items.Item(0)
                If iImportToLoadID <> -1 Then
                    iID = iImportToLoadID
                Else
                    iID = itemFirstImport.ID
                End If

                LoadSyncDatabaseInfo(iID, conn, trans)
            End If

            ' Exactly one source calls ShowImportOrDatabases(False). Zero sources, or two or more,
            ' call ShowImportOrDatabases(True).
            If bSwitchContext Then
                If lstExistingImportDataSources.Items.Count = 1 Then
                    ShowImportOrDatabases(False)
                Else
                    ShowImportOrDatabases(True)
                End If
            End If

        Catch ex As Exception
            MsgBox("Error Loading Startup Import Data: " & vbCrLf & ex.Message)
        Finally
            If trans IsNot Nothing Then
                trans.Commit()
                trans.Dispose()
                trans = Nothing
            End If

            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If

            m_bFillingFields = False
        End Try

    End Sub


    ''' <summary>
    ''' Reads the startup_import_databases row with this ID into the connection, type, name, test
    ''' query, interval and flag controls. It then lists that source's tables by table_order and
    ''' loads the table details. If no row exists, the fields are cleared instead.
    ''' </summary>
    Private Sub LoadSyncDatabaseInfo(ByVal iID As Integer, Optional ByVal conn As DbConnection = Nothing, Optional ByVal trans As DbTransaction = Nothing)
        Dim i As Integer
        Dim sImportDataSourceName As String

        m_bFillingFields = True


        Dim sSQL As String = "SELECT * from startup_import_databases where id=" & iID & " order by sync_order ASC "
        Dim drSyncDB As DataRowCollection = modDatabase.GetDataRowsBySQL(sSQL, conn, trans, "", -1)
        If drSyncDB.Count > 0 Then
            m_iSelectedStartupID = drSyncDB.Item(0).Item("id")
            ' Tag keeps the unmasked connection string that is used for connecting, and Text shows
            ' only the version from HideDBPassword. m_bFillingFields stops the TextChanged handler
            ' from copying the masked text back into Tag.
            txtStartupImportConnectionString.Tag = NullToString(drSyncDB.Item(0).Item("connection_string"), "")
            txtStartupImportConnectionString.Text = cStartupImportData.HideDBPassword(txtStartupImportConnectionString.Tag)
            ' Selects the data type whose item text equals connection_type exactly. If nothing
            ' matches, the current selection is left unchanged.
            For i = 0 To cboStartupDataType.Items.Count - 1
                If cboStartupDataType.Items.Item(i).ToString = NullToString(drSyncDB.Item(0).Item("connection_type"), "") Then
                    cboStartupDataType.SelectedIndex = i
                    Exit For
                End If
            Next
            sImportDataSourceName = NullToString(drSyncDB.Item(0).Item("name"), "")
            grbSpecificImport.Text = "SQL Import Name: " & sImportDataSourceName
            txtDSName.Text = sImportDataSourceName
            txtTestQuerySQL.Text = NullToString(drSyncDB.Item(0).Item("test_query"), "")

            'Now Get the Table
            Dim sSQLTable As String = "SELECT * from startup_import_tables where startup_import_id = " & m_iSelectedStartupID & " ORDER BY table_order ASC"
            ' The table query is given no connection, so it runs separately from the caller's
            ' conn.
            Dim drSyncTable As DataRowCollection = modDatabase.GetDataRowsBySQL(sSQLTable, Nothing, Nothing, "", -1)

            lstSyncTableName.Items.Clear()
            For Each row As DataRow In drSyncTable
                ' Each entry shows table_name and carries the row id, which LoadSyncTableInfo uses
                ' later.
                lstSyncTableName.Items.Add(New ItemWithID(row.Item("table_name"), row.Item("id")))
            Next
            ' As with the connection string, Tag keeps the stored run_interval value and Text
            ' shows a readable form of it.
            txtStartupInterval.Tag = NullToString(drSyncDB.Item(0).Item("run_interval"), "")
            txtStartupInterval.Text = BuildReadableIntervalString(txtStartupInterval.Tag)
            chkDSImportEnabled.Checked = NullToBoolean(drSyncDB.Item(0).Item("enabled"))
            chkDSRunAtStart.Checked = NullToBoolean(drSyncDB.Item(0).Item("run_at_startup"))
            chkDSRunAsActivitySync.Checked = NullToBoolean(drSyncDB.Item(0).Item("run_as_activity"))
        Else
            txtStartupImportConnectionString.Text = ""
            txtStartupImportConnectionString.Tag = ""
            cboStartupDataType.Text = ""
            lstSyncTableName.Items.Clear()
            ClearDSFields()
        End If

        ' Both branches above clear lstSyncTableName, which resets its selection. A non-empty list
        ' therefore gets index 0 selected, and an empty one leads to LoadSyncTableInfo(-1), which
        ' clears the table fields.
        If lstSyncTableName.Items.Count >= 1 And lstSyncTableName.SelectedIndex < 0 Then
            lstSyncTableName.SelectedIndex = 0
        Else
            Dim itemSyncTableNow As ItemWithID = lstSyncTableName.SelectedItem
            If itemSyncTableNow IsNot Nothing Then
                LoadSyncTableInfo(itemSyncTableNow.ID)
            Else
                LoadSyncTableInfo(-1)
            End If
        End If
        ' The ID prefix controls are shown only when deleting missing records is checked, as the
        ' table details just loaded have set it.
        lblIDPrefix.Visible = chkDeleteMissingRecords.Checked
        txtRecordsIDPrefix.Visible = chkDeleteMissingRecords.Checked

        m_bFillingFields = False
    End Sub


    ''' <summary>
    ''' Fills the import table combo, applies label styling and loads the saved settings, all with
    ''' m_bFillingFields set so that no handler reacts.
    ''' </summary>
    Public Sub frmImportExportData_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.ApplyRTL()

        m_bFillingFields = True

        cboImportTables.Items.Clear()
        ' Hashtable keys come back in no defined order, so they are copied into an array and
        ' sorted. For example, the keys users and groups are listed as groups, users.
        Dim sKeys As String() = New String(g_htTableCreateStatements.Count - 1) {}
        g_htTableCreateStatements.Keys.CopyTo(sKeys, 0)
        Array.Sort(sKeys)
        For Each sKey As String In sKeys
            cboImportTables.Items.Add(sKey)
        Next

        lblRowsReturned.Font = New Font(lblRowsReturned.Font.Name, 9, FontStyle.Bold)
        lblRowsReturned.TextAlign = ContentAlignment.MiddleCenter
        LoadImportSettings()

        ' Keeps the preview box's bounds after layout and ApplyRTL have run, so they can be
        ' restored later.
        m_picPicturePreviewRect = New Rectangle(picPicturePreview.Left, picPicturePreview.Top, picPicturePreview.Width, picPicturePreview.Height)
        m_bFillingFields = False
    End Sub


    ''' <summary>
    ''' Returns True when unsaved edits exist and the user chooses No, meaning the caller should
    ''' stop. Answering Yes discards the edits by clearing the dirty flag and returns False.
    ''' </summary>
    Private Function DirtyCheck() As Boolean
        'Check to see if data in the record has been changed but not saved.
        If m_bRecordDirty Then
            If MsgBox("Cancel current Reader Profile edits?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                DirtyCheck = True
                Exit Function
            Else
                m_bRecordDirty = False
            End If
        End If
        DirtyCheck = False
    End Function

    Private Sub btnSetODBC_Click(sender As Object, e As EventArgs) Handles btnSetODBC.Click
        Dim frmODBC As New frmODBCInfo

        Dim oConnString As Object = frmODBC.ShowODBCForm()
        ' Text must be set before Tag. Setting Text fires TextChanged, which copies the masked
        ' text into Tag, and the next line then overwrites Tag with the real string.
        txtStartupImportConnectionString.Text = cStartupImportData.HideDBPassword(oConnString)
        txtStartupImportConnectionString.Tag = oConnString
    End Sub

    Private Sub cboStartupDataType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboStartupDataType.SelectedIndexChanged
        ' Programmatic selection while loading is ignored, so opening a saved source never pops up
        ' a file dialog.
        If Not m_bFillingFields Then
            lblConnectionStringHeader.Text = cboStartupDataType.Text & " Import Connection String"
            btnSetODBC.Enabled = (cboStartupDataType.Text = "ODBC")

            Dim fDialog As New OpenFileDialog With {
                .FileName = "",
                .InitialDirectory = GetAppPath()
            }

            Select Case cboStartupDataType.Text
                Case "ODBC"
                ' For SQLite, the chosen file becomes "Data Source=<path>;". Its TextChanged
                ' handler then copies that value into Tag. Other types only update the header and
                ' the ODBC button.
                Case "SQLite"
                    fDialog.Title = "SQLite Database File"
                    fDialog.DefaultExt = "db3"
                    fDialog.Filter = "SQLite Database File (*.db3)|*.db3"
                    If fDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        txtStartupImportConnectionString.Text = "Data Source=" & fDialog.FileName & ";"
                    End If

                Case ""
            End Select
        End If
    End Sub

    Private Sub txtStartupImportConnectionString_TextChanged(sender As Object, e As EventArgs) Handles txtStartupImportConnectionString.TextChanged
        ' Keeps Tag in step with what the user types. During loading the two deliberately differ,
        ' because Text is masked.
        If Not m_bFillingFields Then txtStartupImportConnectionString.Tag = txtStartupImportConnectionString.Text
    End Sub

    Private Sub btnAutoMapColumns_Click(sender As Object, e As EventArgs) Handles btnAutoMapColumns.Click
        ' Replaces every existing mapping with the automatic matches and saves at once.
        AutoMapSourceAndDestinationFields()
        SaveSyncTable()
    End Sub

    Private Sub btnAddMapping_Click(sender As Object, e As EventArgs) Handles btnAddMapping.Click
        ' Both fields must be chosen. Each destination may be mapped only once, while one source
        ' may feed several destinations. SaveSyncTable runs even when nothing was added.
        If cboSourceFields.Text = "" OrElse cboDestinationFields.Text = "" Then
            MsgBox("Select a source AND a destination please")
        Else
            'Check for duplicate of destination Field
            Dim itemDestinationExists As ListViewItem = Nothing
            If FindDestinationKey(cboDestinationFields.Text, itemDestinationExists) = False Then
                Dim lvi As New ListViewItem(cboSourceFields.Text)
                lvi.SubItems.Add(cboDestinationFields.Text)
                lsvFieldMappings.Items.Add(lvi)
            Else
                MsgBox("Destination Field Already Mapped")
            End If
        End If
        SaveSyncTable()
    End Sub


    ''' <summary>
    ''' Checks every source and destination pair with IsCommonFieldSynonymMatch. Sources are visited
    ''' in list order and FindDestinationKey refuses a destination that is already used, so the
    ''' first matching source wins. For example, if sources A and B both match destination X, only A
    ''' to X is kept. If either list is empty, the existing mappings are left untouched.
    ''' </summary>
    Private Sub AutoMapSourceAndDestinationFields()
        Dim sLoopSrcField As String
        If cboSourceFields.Items.Count > 0 AndAlso cboDestinationFields.Items.Count > 0 Then
            lsvFieldMappings.Items.Clear()

            For Each sLoopSrcField In cboSourceFields.Items
                For Each sLoopDestFields As String In cboDestinationFields.Items
                    If cStartupImportData.IsCommonFieldSynonymMatch(sLoopSrcField, sLoopDestFields) Then
                        Dim itemDestinationExists As ListViewItem = Nothing
                        If FindDestinationKey(sLoopDestFields, itemDestinationExists) = False Then
                            Dim lvi As New ListViewItem(sLoopSrcField)
                            lvi.SubItems.Add(sLoopDestFields)
                            lsvFieldMappings.Items.Add(lvi)
                        End If
                    End If
                Next
            Next
        End If
    End Sub


    Private Sub RemoveToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RemoveToolStripMenuItem.Click
        If lsvFieldMappings.SelectedIndices.Count > 0 Then
            ' Only the first selected mapping is removed, even if several are selected.
            Dim iIndex As Integer = lsvFieldMappings.SelectedIndices.Item(0)
            lsvFieldMappings.Items.RemoveAt(iIndex)
            SaveSyncTable()
        End If
    End Sub

    Private Sub RemoveAllToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RemoveAllToolStripMenuItem.Click
        lsvFieldMappings.Items.Clear()
        SaveSyncTable()
    End Sub

    ''' <summary>
    ''' Compares the destination column (subitem 1) with sKey and stops at the first match,
    ''' returning it through itemFound. When nothing matches, itemFound is left as it was and False
    ''' is returned.
    ''' </summary>
    Private Function FindDestinationKey(ByVal sKey As String, ByRef itemFound As ListViewItem) As Boolean
        Dim bFound As Boolean = False
        For Each itemMapping As ListViewItem In lsvFieldMappings.Items
            If itemMapping.SubItems(1).Text = sKey Then
                bFound = True
                itemFound = itemMapping
                Return True
            End If
        Next

        Return bFound
    End Function

    ''' <summary>
    ''' Fills the list of column names that the data comes from. For an import, this is
    ''' cboSourceFields, taken from the first table of m_dsSource. For an export, the roles are
    ''' swapped: cboDestinationFields gets the remote table's columns. When exporting with pictures,
    ''' cboSourceFields gets the local table's columns instead.
    ''' </summary>
    Private Sub LoadSourceDataColumns(ByVal bIsExport As Boolean, ByVal bImportingPics As Boolean, Optional ByRef conn As DbConnection = Nothing)
        Dim sourceFieldsBox As ComboBox = Nothing, dt_Source_Schema As DataTable = Nothing
        If bIsExport Then
            sourceFieldsBox = cboDestinationFields
            If lstSyncTableName.SelectedItem Is Nothing Then Exit Sub
            Dim sTable As String = lstSyncTableName.SelectedItem.ToString
            If sTable = "" Then Exit Sub

            'get the fields for the source table
            If bImportingPics Then
                sourceFieldsBox = cboSourceFields
                Dim connLocal As DbConnection = Nothing
                ' Passing Nothing makes GetLocalTableStructure open its own connection and return
                ' it through ByRef, so it is closed here.
                dt_Source_Schema = GetLocalTableStructure(sTable, connLocal)
                If connLocal IsNot Nothing Then
                    connLocal.Close()
                    connLocal.Dispose()
                End If
            Else
                dt_Source_Schema = GetRemoteTableStructure(sTable)
            End If
        Else
            sourceFieldsBox = cboSourceFields
            'This will Always Suffice for Imports
            If m_dsSource IsNot Nothing AndAlso m_dsSource.Tables.Count > 0 Then
                dt_Source_Schema = m_dsSource.Tables(0)
            End If
        End If

        ' The box is cleared only when a schema with columns was read, so a failed read leaves the
        ' previous list in place.
        If dt_Source_Schema IsNot Nothing AndAlso dt_Source_Schema.Columns.Count > 0 Then
            sourceFieldsBox.Items.Clear()
            For Each column As DataColumn In dt_Source_Schema.Columns
                sourceFieldsBox.Items.Add(column.ColumnName)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills the other column list. For an import, cboDestinationFields gets the local table's
    ''' columns. For an export, cboSourceFields gets the columns of m_dsSource. An export with
    ''' pictures changes nothing, and a missing m_dsSource stops every path.
    ''' </summary>
    Private Sub LoadDestinationColumns(ByVal bIsExport As Boolean, ByVal bImportingPics As Boolean, Optional ByRef conn As DbConnection = Nothing)
        If lstSyncTableName.SelectedItem Is Nothing Then Exit Sub
        Dim sTable As String = lstSyncTableName.SelectedItem.ToString
        If sTable = "" Then Exit Sub

        If m_dsSource Is Nothing Then Exit Sub

        Dim dt_Source_Schema As DataTable = Nothing
        Dim destFieldBox As ComboBox = Nothing
        If bIsExport Then
            If bImportingPics Then
                Exit Sub
            Else
                destFieldBox = cboSourceFields
                dt_Source_Schema = m_dsSource.Tables(0)
            End If
        Else
            destFieldBox = cboDestinationFields
            ' If conn is Nothing, a new open connection comes back through ByRef and the caller
            ' must close it.
            dt_Source_Schema = GetLocalTableStructure(sTable, conn)
        End If

        destFieldBox.Items.Clear()
        For Each column As DataColumn In dt_Source_Schema.Columns
            destFieldBox.Items.Add(column.ColumnName)
        Next

        'Remove standard import fields... id, created_at, and updated_at.
        If Not bIsExport Then
            destFieldBox.Items.Remove("id")
            destFieldBox.Items.Remove("created_at")
            destFieldBox.Items.Remove("updated_at")
        End If
    End Sub

    ''' <summary>
    ''' Reads only the column layout of an external table by running a query that returns no rows,
    ''' in the syntax of the connection's provider. Errors are swallowed, so a failure returns an
    ''' empty DataTable with no columns, and callers' column-count checks then leave their lists
    ''' alone.
    ''' </summary>
    Private Function GetRemoteTableStructure(ByVal sTable As String) As DataTable
        Dim conn As DbConnection = Nothing
        Dim Dt_Source_Schema As New DataTable
        Dim dr As DbDataReader = Nothing
        Dim sSQL As String = ""
        conn = BuildCurrentExternalConnection()
        If TypeOf conn Is SQLiteConnection Then
            sSQL = "SELECT * FROM " & sTable & " LIMIT 0"
        ElseIf TypeOf conn Is OdbcConnection Then
            ' The ODBC form asks for TOP 1, so one data row may be read along with the columns.
            sSQL = "SELECT TOP 1 * FROM " & sTable & ""
        ElseIf TypeOf conn Is OleDbConnection Then
            sSQL = "SELECT TOP 0 * FROM " & sTable & ""
        ElseIf TypeOf conn Is SqlConnection Then
            sSQL = "SELECT TOP 0 * FROM " & sTable & ""
        End If

        Try
            conn.Open()
            dr = modDatabase.NewDbCommand(sSQL, conn).ExecuteReader
            Dt_Source_Schema.Load(dr)
        Catch ex As Exception
        Finally
            conn.Close()
            conn.Dispose()
        End Try

        Return Dt_Source_Schema
    End Function

    ''' <summary>
    ''' Runs a LIMIT 0 query against the local database to get column names. A connection it opens
    ''' is returned to the caller through ByRef and is not closed here. Errors leave the returned
    ''' table empty.
    ''' </summary>
    Private Function GetLocalTableStructure(ByVal sTable As String, Optional ByRef conn As DbConnection = Nothing) As DataTable
            Dim Dt_Source_Schema As New DataTable
            Dim dr As DbDataReader = Nothing

            Dim sSQL As String = "SELECT * FROM " & sTable & " LIMIT 0"

            Try
                If conn Is Nothing Then
                    conn = modDatabase.NewDBConnection(modDatabase.g_sConn, modDatabase.DB_TYPES.unspecified)
                    conn.Open()
                End If

                dr = modDatabase.NewDbCommand(sSQL, conn).ExecuteReader
                Dt_Source_Schema.Load(dr)
            Catch ex As Exception

            End Try

            Return Dt_Source_Schema
    End Function

    ''' <summary>
    ''' Flattens the mappings into one comma-separated string of alternating source and destination.
    ''' For example, the rows first_name to fname and last to lname give
    ''' "first_name,fname,last,lname". TrimEnd removes the trailing comma, and an empty list gives
    ''' "".
    ''' </summary>
    Private Function GetCurrentMappings() As String
        Dim sMapping As String = ""

        For Each itemMapping As ListViewItem In lsvFieldMappings.Items
            sMapping = sMapping & itemMapping.SubItems.Item(0).Text & "," & itemMapping.SubItems.Item(1).Text & ","
        Next
        sMapping = sMapping.TrimEnd(","c)

        Return sMapping
    End Function

    ''' <summary>
    ''' Replaces the list with the pairs that TableMapping reads from the stored string. Unlike the
    ''' edit handlers, it does not save.
    ''' </summary>
    Private Sub LoadMappings(ByVal callaRelMappings As String)
        Dim tmap As New TableMapping(callaRelMappings)
        lsvFieldMappings.Items.Clear()
        For i As Integer = 0 To tmap.getSize - 1
            Dim lvi As New ListViewItem(tmap.getSource(i))
            lvi.SubItems.Add(tmap.getDestination(i))
            lsvFieldMappings.Items.Add(lvi)
        Next
    End Sub

    Private Sub LoadPictureImportControls(ByVal sPicImportParams As String, ByRef sErr As String)
        Dim sParam As String = sPicImportParams
        ' Copies the stored picture import parameters into the controls on the picture folder tab.
        ' Problems are reported back through sErr.
        GetPictureFormDatafromSQLFieldText(sParam, tabMainSelectPictureFolder.Controls, sErr)
    End Sub

    ''' <summary>
    ''' Resets only the direct children of the picture tab: text boxes are emptied and check boxes
    ''' unchecked. Controls inside nested containers are not reached.
    ''' </summary>
    Private Sub ClearPictureImportControls()
        For Each ctrl As Control In tabMainSelectPictureFolder.Controls
            If TypeOf (ctrl) Is TextBox OrElse TypeOf (ctrl) Is RichTextBox Then
                ctrl.Text = ""
            ElseIf TypeOf (ctrl) Is CheckBox Then
                CType(ctrl, CheckBox).Checked = False
            End If
        Next
    End Sub


End Class
