' Imports users from a CSV file into the users table, and links each one to badges and a group.
' The CSV is read into a DataTable through the Jet text driver and shown in a grid. The user picks
' which users columns to import in lstFields and marks key columns with a "(P)" suffix; that list
' and the default company, group, role and zone combos are kept in My.Settings. On import,
' CheckCsvStructure must pass before ImportCsvData writes every row inside one transaction, using
' the key columns to decide between update and insert. CSV headers are matched to database columns
' only through TransFormColumnName.
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Public Class frmImportUsers
    ''' <summary>
    ''' Path of the CSV in use. The caller sets it, the file dialog replaces it, and
    ''' OpenFrmImportUsers hands it back.
    ''' </summary>
    Private m_sUserFile As String = ""
    ''' <summary>
    ''' Rows of the loaded CSV. It is Nothing until a file loads, and it becomes Nothing again after
    ''' a failed load.
    ''' </summary>
    Private m_dtCSV As DataTable
    ''' <summary>
    ''' Stays True until Load finishes, so the selection handlers neither save settings nor change
    ''' chkIsPrimary while the controls are being filled.
    ''' </summary>
    Private m_bLoadingForm As Boolean = True
    ''' <summary>
    ''' Shows the form modally. On return, sCSVLocation holds the last file chosen in the form,
    ''' which may differ from the path passed in.
    ''' </summary>
    Public Sub OpenFrmImportUsers(ByRef sCSVLocation As String)
        m_sUserFile = sCSVLocation
        ShowDialog()
        sCSVLocation = m_sUserFile
    End Sub
    Private Sub frmImportUsers_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ApplyRTL()
        ' Only the column names of this table are used, to offer users columns for mapping. The
        ' two badge entries are added first because they are not users columns; their values go to
        ' the badges table.
        Dim dt As DataTable = GetTableStructure("users")
        cboFields.Items.Add("badge_no")
        cboFields.Items.Add("badge_no_2")

        For Each col In dt.Columns
            ' These four columns are never offered. company_id and role_id are filled by
            ' GetDTField during the import instead.
            If col.ToString <> "id" AndAlso col.ToString <> "company_id" AndAlso col.ToString <> "role_id" AndAlso col.ToString <> "created_at" Then
                cboFields.Items.Add(col.ToString)
            End If
        Next
        FillComboBoxFromDB(Me.cboDefaultCompany, "SELECT * FROM companies WHERE deleted_at IS NULL ORDER by name ASC", My.Settings.UserImportDefaultCompany, False, -1, True, "name", Nothing, Nothing, False, False, "DO_NOT_INCLUDE", "DO_NOT_INCLUDE")
        FillComboBoxFromDB(Me.cboDefaultGroup, "SELECT * FROM groups WHERE deleted_at IS NULL ORDER by name ASC", My.Settings.UserImportDefaultGroup, False, -1, True, "name", Nothing, Nothing, False, False, "DO_NOT_INCLUDE", "DO_NOT_INCLUDE")
        FillComboBoxFromDB(Me.cboDefaultRole, "SELECT * FROM roles WHERE deleted_at IS NULL", My.Settings.UserImportDefaultRole, False, -1, True, "name", Nothing, Nothing, False, False, "DO_NOT_INCLUDE", "DO_NOT_INCLUDE")
        FillComboBoxFromDB(Me.cboCurrentZone, "SELECT * FROM zones WHERE deleted_at IS NULL", My.Settings.UserImportDefaultZone, False, -1, True, "name", Nothing, Nothing, False, False, "DO_NOT_INCLUDE", "DO_NOT_INCLUDE")

        ' A path passed in by the caller is loaded at once, so the grid already shows its rows
        ' when the form opens.
        If m_sUserFile <> "" Then
            txtUserFile.Text = m_sUserFile
            m_dtCSV = FillDataTableFromCSV(m_sUserFile)
            dgvCSV.DataSource = m_dtCSV
        End If

        'Load the last configuration
        LoadFieldList()
        ' Set last, after the combos and lstFields are filled, so those fills don't trigger saves.
        m_bLoadingForm = False
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        OpenFileDialog1.Filter = "CSV file|*.csv"
        OpenFileDialog1.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)
        OpenFileDialog1.FileName = m_sUserFile
        OpenFileDialog1.ShowDialog()
    End Sub
    ''' <summary>
    ''' The file loads only when the dialog accepts a file. Cancelling leaves the current file and
    ''' grid as they are.
    ''' </summary>
    Private Sub OpenFileDialog1_FileOk(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles OpenFileDialog1.FileOk
        Dim sFile As String = OpenFileDialog1.FileName.ToString
        m_sUserFile = sFile
        txtUserFile.Text = sFile
        m_dtCSV = FillDataTableFromCSV(m_sUserFile)
        dgvCSV.DataSource = m_dtCSV
    End Sub
    ''' <summary>
    ''' Returns the whole CSV as a table. On any failure it shows the message and returns Nothing,
    ''' which also clears the grid where the result is bound. A caller may pass sSelect to replace
    ''' the default query that reads every row.
    ''' </summary>
    Private Function FillDataTableFromCSV(ByVal strFilename As String, Optional ByRef sSelect As String = "") As DataTable
        Try
            If Not IO.File.Exists(strFilename) Then Throw New Exception("CSV file does not exist (or bad permissions)!")
            ' The Jet text driver treats the folder as the database and each file in it as a
            ' table, so the folder goes into the connection string and the file name goes in
            ' brackets in the query.
            Dim path As String = IO.Path.GetDirectoryName(strFilename)
            Dim fileName As String = IO.Path.GetFileName(strFilename)

            'string sSelect
            If sSelect = "" Then sSelect = "select * from [" & fileName & "]"

            'string schema
            Dim sSchema As String = ""
            ' HDR=Yes takes the first line as column names. IMEX=1 makes the driver read columns
            ' with mixed data as text.
            sSchema = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & path & ";Extended Properties=""text;HDR=Yes;IMEX=1;FMT=Delimited"""

            Dim dt As New DataTable
            Using cn As New OleDb.OleDbConnection(sSchema)
                Using cmd As New OleDb.OleDbCommand(sSelect, cn)
                    Using adp As New OleDb.OleDbDataAdapter(cmd)
                        Try
                            cn.Open()
                            adp.Fill(dt)
                            cn.Close()
                            cmd.Dispose()
                            cn.Dispose()
                        Catch ex As Exception
                            ' The rethrown error reaches the outer Catch, which reports it and
                            ' returns Nothing.
                            Throw ex
                        Finally
                            If cn.State = ConnectionState.Open Then cn.Close()
                        End Try
                    End Using
                End Using
            End Using
            Return dt
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Maps a CSV header to a users column name. For example, " Badge #" is trimmed to "Badge #",
    ''' becomes "Badge_#", then "Badge_no", and finally "badge_no".
    ''' </summary>
    Private Function TransFormColumnName(sCol As String) As String
        Return sCol.Trim.Replace(" ", "_").Replace("#", "no").ToLower
    End Function
    ''' <summary>
    ''' Checks that each listed field, with its "(P)" marker removed, matches some CSV header after
    ''' TransFormColumnName. It stops at the first missing field and sets sErr. With an empty list
    ''' it shows its own message and returns False, leaving sErr empty.
    ''' </summary>
    Private Function CheckCsvStructure(dt As DataTable, ByRef sErr As String) As Boolean
        Dim sCSVField As String = ""
        If lstFields.Items.Count = 0 Then
            MsgBox("Add fields to import")
            Return False
        End If
        For Each sField As String In lstFields.Items
            sField = sField.Replace("(P)", "")
            Dim bFound As Boolean = False
            For Each col As DataColumn In dt.Columns
                If TransFormColumnName(col.ColumnName) = sField Then bFound = True
            Next
            If bFound = False Then
                sErr = "Column '" & sField & "' Not Found in CSV"
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Writes every CSV row to users, badges and groups_users on one connection and one
    ''' transaction. Any failing row stops the loop, and the Finally block rolls back all rows,
    ''' including earlier ones. The result label shows either the insert and update counts or the
    ''' error.
    ''' </summary>
    Private Function ImportCsvData(dt As DataTable, ByRef sErr As String) As Boolean
        Dim dr As DataRow
        Dim nAdds As Integer = 0
        Dim nUpdates As Integer = 0
        Dim sName As String = ""
        Dim nCount As Integer = dt.Rows.Count
        Dim bSuccess As Boolean = True
        Dim conn As Common.DbConnection = Nothing
        Dim trans As Common.DbTransaction = Nothing
        Dim sPrimaryFields As New List(Of String)
        For Each sField As String In lstFields.Items
            If sField.Contains("(P)") Then sPrimaryFields.Add(sField.Replace("(P)", ""))
        Next

        ' The (1=1) lets each key field be appended with " AND ". For example, the list item
        ' "email(P)" gives " WHERE (1=1)  AND email=@email".
        Dim sSearch As String = " WHERE (1=1) "

        Dim selCmd As Data.Common.DbCommand = Nothing
        Try
            conn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
            conn.Open()
            trans = conn.BeginTransaction
            Dim sSQL As String = "SELECT id from users  "
            For Each sField In sPrimaryFields
                sSearch = sSearch & " AND " & sField & "=@" & sField
            Next
            selCmd = NewDbCommand(sSQL & sSearch, conn)
            selCmd.Transaction = trans

            'add params to selCmd
            For Each sField In sPrimaryFields
                'get type
                Dim nType As DbType
                ' The parameter type comes from the DataType of the matching CSV column, as the
                ' driver reported it.
                For Each col As DataColumn In dt.Columns
                    If TransFormColumnName(col.ColumnName) = sField Then
                        nType = Ralvaria.Utilities.TypeConvertor.ToDbType(col.DataType)
                    End If
                Next
                ' The value is left empty here and is filled for each row inside the field loop
                ' below.
                Dim param As Data.Common.DbParameter = NewDbParameter("@" & sField, nType, Nothing, -1)
                selCmd.Parameters.Add(param)
            Next


            Ralvaria.DatabaseSync.cSynchronizeGeneric.ClearDynamicCommands()
            For n As Integer = 0 To nCount - 1
                dr = dt.Rows(n)
                Dim sFields As New List(Of String)
                Dim sValues As New List(Of Object)
                Dim sBadgeFields As New List(Of String)
                ' The group is resolved before the row's fields. It is used only after the user
                ' row is written.
                Dim nGroupID As Integer = GetDTField("group", "groups", "name", dr, cboDefaultGroup, conn, trans)
                For Each sField As String In lstFields.Items
                    Dim bFound As Boolean = False
                    Dim bIsPrimary As Boolean = False
                    Dim sColId As String = ""
                    Dim sDBField As String = sField
                    If sField.Contains("(P)") Then sDBField = sField.Replace("(P)", "")
                    Dim bProcessedBadge As Boolean = False
                    ' Any listed field containing "badge_" goes to the badges table and not to
                    ' users. It is read from the CSV column whose name matches through
                    ' TransFormColumnName.
                    If sField.ToLower.Contains("badge_") Then
                        For Each col As DataColumn In dt.Columns
                            If TransFormColumnName(col.ColumnName) = sDBField Then
                                sColId = col.ColumnName
                                Exit For
                            End If
                        Next
                        ' The badge value is converted with NullToString, using an empty default,
                        ' and stored for the badge step after the user row is saved.
                        sBadgeFields.Add(NullToString(dr(sColId), ""))
                        bProcessedBadge = True
                    End If
                    If bProcessedBadge Then
                        Continue For
                    End If

                    ' sColId keeps the column name where the search stops, and that column
                    ' supplies the value below.
                    For Each col As DataColumn In dt.Columns
                        sColId = col.ColumnName
                        If TransFormColumnName(sColId) = sDBField Then
                            bFound = True
                            Exit For
                        End If
                    Next
                    If bFound Then
                        ' A key field both sets its lookup parameter and is written as an ordinary
                        ' column, so updates rewrite it with the same value.
                        If sPrimaryFields.Contains(sDBField) Then
                            Dim param As Data.Common.DbParameter = selCmd.Parameters("@" & sDBField)
                            param.Value = NullToString(dr(sColId), "")
                        End If
                        sFields.Add(sDBField)
                        ' The raw cell value is passed, so DBNull stays DBNull here, unlike the
                        ' string given to the lookup parameter.
                        sValues.Add(dr(sColId))
                    Else
                        sErr = "ERROR! Column '" & sField & "' Not Found"
                        Return False
                    End If
                Next
                ' These fixed columns are appended after the listed ones. Zone, role and company
                ' come from a matching CSV column when present, and otherwise from the default
                ' combos.
                sFields.Add("current_zone_id")
                sValues.Add(GetDTField("zone", "zones", "name", dr, cboCurrentZone, conn, trans))

                sFields.Add("zone_updated_at")
                sValues.Add(UtcNowForDBInsert)

                sFields.Add("role_id")
                sValues.Add(GetDTField("role", "roles", "name", dr, cboDefaultRole, conn, trans))

                sFields.Add("company_id")
                sValues.Add(GetDTField("company", "companies", "name", dr, cboDefaultCompany, conn, trans))
                sFields.Add("updated_at")
                sValues.Add(UtcNowForDBInsert)

                'get dbdata
                Dim nID As Integer = -1
                Dim dt1 As New DataTable
                Dim sdr As Data.Common.DbDataReader = Nothing
                ' The reader runs with the key values of this row. Only the first match is used,
                ' so duplicate keys in users update just one id.
                sdr = selCmd.ExecuteReader
                dt1.Load(sdr)
                If dt1.Rows.Count > 0 Then
                    nID = dt1.Rows(0)("id")
                End If

                ' With no key fields, or no matching user, every row is inserted. Only an existing
                ' match leads to an update using sSearch.
                If sPrimaryFields.Count > 0 AndAlso nID <> -1 Then
                    bSuccess = cSynchronizeGeneric.UpdateRecordDynamic(modDatabase.GlobalDb(), sFields, sValues, "users", g_sConn, sSearch, 0, False, conn, trans, sErr, False)
                    nUpdates += 1
                Else
                    sFields.Add("created_at")
                    sValues.Add(UtcNowForDBInsert)
                    ' nID is passed to InsertRecordDynamic, and the badge and group steps below
                    ' use whatever value it holds afterward.
                    bSuccess = cSynchronizeGeneric.InsertRecordDynamic(modDatabase.GlobalDb(), sFields, sValues, "users", g_sConn, 0, conn, trans, sErr, False, nID)
                    nAdds += 1
                End If
                If sBadgeFields.Count > 0 Then
                    For Each BadgeNo In sBadgeFields
                        Dim sBadgeNo As String = BadgeNo
                        Dim sSQL1 As String = ""
                        ' An existing badge number is reassigned to this user and restored if
                        ' soft-deleted. Only when no row changes is a new badge inserted.
                        sSQL1 = "UPDATE badges set deleted_at=NULL,user_id=@user_id, updated_at=NOW() WHERE  badge_no=@badge_no"
                        Dim sSQL2 As String = ""
                        ' The update's error goes to sSQL2 instead of sErr, so a failed update
                        ' falls through to the insert without being reported.
                        If ExecuteBadgeCommand(sSQL1, nID, sBadgeNo, conn, trans, sSQL2) <= 0 Then
                            sSQL2 = "INSERT INTO badges (created_at, updated_at, user_id, badge_no) VALUES(NOW(),NOW(),@user_id,@badge_no)"
                            If ExecuteBadgeCommand(sSQL2, nID, sBadgeNo, conn, trans, sErr) <= 0 Then
                                bSuccess = False
                            Else
                                ' A successful insert clears any error text left by an earlier
                                ' badge of the same row.
                                sErr = ""
                            End If
                        End If

                    Next
                End If
                ' A failed row leaves the loop here, whether or not a group was resolved. A group
                ' id of 0 or less skips the link, and the row still counts as a success.
                If bSuccess AndAlso nGroupID > 0 Then
                    Const TBL As String = "groups_users"
                    Dim sSQL1 As String = ""
                    sSQL1 = "UPDATE " & TBL & " set deleted_at=NULL, updated_at=NOW() WHERE user_id=" & nID & " AND group_id='" & nGroupID & "'"
                    Dim sSQL2 As String = ""
                    If ExecuteNonQuery(sSQL1, sSQL2, conn, trans, 0) <= 0 Then
                        sSQL2 = "INSERT INTO " & TBL & " (created_at, updated_at, user_id, group_id) VALUES(NOW(),NOW()," & nID & ",'" & nGroupID & "')"
                        If ExecuteNonQuery(sSQL2, sErr, conn, trans, 0) <= 0 Then
                            bSuccess = False
                            Exit For
                        End If
                    End If
                ElseIf Not bSuccess Then
                    Exit For
                End If
                ' The bar updates every tenth row. For example, with 51 rows, n=10 gives 10/50*100
                ' = 20.
                If n Mod 10 = 0 AndAlso nCount > 1 Then ProgressBar1.Value = n / (nCount - 1) * 100
                ' Lets the window repaint and handle input during a long import.
                Application.DoEvents()
            Next
            ProgressBar1.Hide()
            If bSuccess Then
                lblResult.Text = "Successful Import " & vbCrLf & nAdds & " users inserted / " & nUpdates & " users updated"
                lblResult.BackColor = Color.LimeGreen
            Else
                lblResult.Text = "Import Failed " & vbCrLf & sErr
                lblResult.BackColor = Color.Red
            End If
            lblResult.Show()
        Catch ex As Exception
            bSuccess = False
            sErr = "Error occurred while importing CSV structure: " & ex.Message
            lblResult.Text = sErr
            lblResult.BackColor = Color.Salmon
        Finally
            ' Commit or rollback depends only on bSuccess, so one failed row discards every row of
            ' the import.
            If Not trans Is Nothing Then
                If bSuccess Then
                    trans.Commit()
                Else
                    trans.Rollback()
                End If
                trans.Dispose()
                trans = Nothing
            End If

            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
            End If

            lblResult.Update()
            ' Keeps the result colour visible for a second, then resets it to the colour of
            ' Label1.
            Wait(1000)
            lblResult.BackColor = Label1.BackColor
        End Try
        Return bSuccess
    End Function
    Private Function ExecuteBadgeCommand(sSQL As String, nUserID As Integer, sBadgeNo As String, conn As Common.DbConnection, trans As Common.DbTransaction, ByRef sErr As String) As Integer
        Try
            Using cmd As Common.DbCommand = NewDbCommand(sSQL, conn)
                cmd.Transaction = trans
                Dim pUser As Data.Common.DbParameter = NewDbParameter("@user_id", DbType.Int32, Nothing, -1)
                pUser.Value = nUserID
                cmd.Parameters.Add(pUser)
                Dim pBadge As Data.Common.DbParameter = NewDbParameter("@badge_no", DbType.String, Nothing, -1)
                pBadge.Value = sBadgeNo
                cmd.Parameters.Add(pBadge)
                Return cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            sErr = ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Returns an id for the row. A CSV column whose lowercase name contains sFieldName supplies a
    ''' name that is looked up in sTable.sTableField. If that column is missing or null, the ID of
    ''' the selected combo item is used, and with no selection the result is -1.
    ''' </summary>
    Private Function GetDTField(sFieldName As String, sTable As String, sTableField As String, dr As DataRow, cbo As ComboBox, conn As Common.DbConnection, trans As Common.DbTransaction) As Integer
        Dim nID As Integer = -1
        Dim bUseText As Boolean = False
        Dim sName As String = ""
        For Each col As DataColumn In dr.Table.Columns
            ' The first matching column wins. For example, a header "Company Name" with the value
            ' "North" looks up "North" in companies.name.
            If col.ColumnName.ToLower.Contains(sFieldName) Then
                If dr.Item(col.ColumnName) Is DBNull.Value Then
                    bUseText = False
                Else
                    sName = dr.Item(col.ColumnName)
                    bUseText = True
                End If
                Exit For
            End If
        Next
        If bUseText Then
            nID = GetIDFromField(sName, sTable, sTableField, -1, False, conn, trans, False)
        Else
            If Not cbo.SelectedIndex < 0 Then
                Dim selItem As Ralvaria.Forms.ItemWithID = cbo.Items(cbo.SelectedIndex)
                nID = selItem.ID
            End If
        End If
        Return nID
    End Function
    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        ' The "(P)" marker is part of the stored item, so CheckCsvStructure and ImportCsvData
        ' strip it before comparing.
        If Not lstFields.Items.Contains(cboFields.Text) Then
            If chkIsPrimary.Checked Then
                lstFields.Items.Add(cboFields.Text & "(P)")
            Else
                lstFields.Items.Add(cboFields.Text)
            End If
        End If
        SaveFieldList()
    End Sub
    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        ' The loop removes the current selected index once for each item that was selected.
        For nCount As Integer = lstFields.SelectedItems.Count To 1 Step -1
            lstFields.Items.RemoveAt(lstFields.SelectedIndex)
        Next
        SaveFieldList()
    End Sub
    Private Sub btnAutoFill_Click(sender As Object, e As EventArgs) Handles btnAutoFill.Click
        ' The match needs the CSV headers, so nothing happens until a file is loaded.
        If m_dtCSV Is Nothing Then
            MsgBox("Load a CSV First")
            Exit Sub
        End If
        lstFields.Items.Clear()
        ' The list is rebuilt with every offered column that has a matching CSV header. None of
        ' them are marked as keys.
        For Each sField As String In cboFields.Items
            sField = sField.Replace("(P)", "")
            Dim bFound As Boolean = False
            For Each col As DataColumn In m_dtCSV.Columns
                If TransFormColumnName(col.ColumnName) = sField Then bFound = True
            Next
            If bFound = True Then
                lstFields.Items.Add(sField)
            End If
        Next
        SaveFieldList()
    End Sub
    ''' <summary>
    ''' The structure check must pass before any data is written. On either failure, control jumps
    ''' to Done, where the error is shown.
    ''' </summary>
    Private Sub btnImport_Click(sender As Object, e As EventArgs) Handles btnImport.Click
        Dim sErr As String = ""
        lblResult.Visible = False
        ProgressBar1.Visible = True
        Try
            If Not CheckCsvStructure(m_dtCSV, sErr) Then GoTo Done
            If Not ImportCsvData(m_dtCSV, sErr) Then GoTo Done
        Catch ex As Exception
            sErr = "Error during import: " & ex.Message
        End Try

Done:
        If sErr <> "" Then MsgBox(sErr)
        lblResult.Visible = True
        ProgressBar1.Visible = False
    End Sub
    ''' <summary>
    ''' Loads the whole table only to learn its columns. Errors are swallowed and an empty table is
    ''' returned, so only the badge entries are offered.
    ''' </summary>
    Private Function GetTableStructure(sTable As String) As DataTable
        Dim cn As Common.DbConnection = Nothing
        Dim dr As Common.DbDataReader = Nothing
        Dim cmd1 As Common.DbCommand = Nothing

        Dim dt As New DataTable
        Try
            cn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
            cn.Open()
            cmd1 = NewDbCommand("SELECT * FROM " & sTable, cn)
            dr = cmd1.ExecuteReader
            dt.Load(dr)
        Catch ex As Exception

        Finally
            If dr IsNot Nothing Then dr.Close()
            If cmd1 IsNot Nothing Then cmd1.Dispose()
            If cn IsNot Nothing Then cn.Dispose()
        End Try
        Return dt
    End Function
    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    Private Sub chkIsPrimary_CheckedChanged(sender As Object, e As EventArgs) Handles chkIsPrimary.CheckedChanged
        SaveFieldList()
    End Sub
    Private Sub SaveFieldList()
        Dim sval As String = ""
        For Each sitem As String In lstFields.Items
            sval &= sitem
            ' No comma is added after the last item, so the setting reads like
            ' "badge_no,email(P)".
            If sitem <> lstFields.Items(lstFields.Items.Count - 1) Then sval &= ","
        Next
        ' The items are saved with their "(P)" markers, so LoadFieldList restores the key flags as
        ' well.
        My.Settings.UserImportFieldList = sval
        My.Settings.Save()
    End Sub
    Private Sub LoadFieldList()
        ' Empty entries, such as the one an empty setting would give, are skipped.
        Dim aFields() As String = My.Settings.UserImportFieldList.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        lstFields.Items.Clear()
        For Each sitem In aFields
            lstFields.Items.Add(sitem)
        Next

    End Sub
    ''' <summary>
    ''' Makes the checkbox show the selected item's key flag. This changes neither the item nor the
    ''' list, and it affects only the next Add.
    ''' </summary>
    Private Sub lstFields_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstFields.SelectedIndexChanged
        If m_bLoadingForm Then Exit Sub
        If lstFields.SelectedIndex < 0 Then Exit Sub
        Dim sItem As String = lstFields.Items(lstFields.SelectedIndex)
        If sItem.Contains("(P)") Then
            chkIsPrimary.Checked = True
        Else
            chkIsPrimary.Checked = False
        End If
    End Sub

    Private Sub cboDefaultCompany_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboDefaultCompany.SelectedIndexChanged
        ' The combo text is saved as the default for the next time the form opens.
        If m_bLoadingForm Then Exit Sub
        My.Settings.UserImportDefaultCompany = cboDefaultCompany.Text
        My.Settings.Save()
    End Sub

    Private Sub cboDefaultGroup_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboDefaultGroup.SelectedIndexChanged
        If m_bLoadingForm Then Exit Sub
        My.Settings.UserImportDefaultGroup = cboDefaultGroup.Text
        My.Settings.Save()
    End Sub

    Private Sub cboDefaultRole_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboDefaultRole.SelectedIndexChanged
        If m_bLoadingForm Then Exit Sub
        My.Settings.UserImportDefaultRole = cboDefaultRole.Text
        My.Settings.Save()
    End Sub

    Private Sub cboCurrentZone_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboCurrentZone.SelectedIndexChanged
        If m_bLoadingForm Then Exit Sub
        My.Settings.UserImportDefaultZone = cboCurrentZone.Text
        My.Settings.Save()
    End Sub


    ''' <summary>
    ''' Opens the file path with whatever application the system associates with it, and shows any
    ''' error.
    ''' </summary>
    Private Sub btnOpen_Click(sender As Object, e As EventArgs) Handles btnOpen.Click
        Try
            System.Diagnostics.Process.Start(Me.txtUserFile.Text)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
End Class
