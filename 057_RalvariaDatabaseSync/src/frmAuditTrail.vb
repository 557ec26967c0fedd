' Shows every known table except audit_trail and server_logs in a grid with INSERT, UPDATE and
' DELETE checkbox columns, ticked where an audit trigger for that table and operation already
' exists. Existing triggers are read from the SQLite or SQL Server catalog by their "audit_" name
' prefix. When a checkbox cell changes, whether from a click, a row header double-click or the
' add-all and remove-all buttons, the CellValueChanged handler asks modAuditTrail to add or remove
' the matching trigger.
Option Explicit On

Imports Ralvaria.Utilities.modGeneral

Public Class frmAuditTrail
    Private Sub frmAuditTrail_Load(sender As Object, e As EventArgs) Handles Me.Load
        LoadAuditTrails()
        MyBase.ApplyRTL()
    End Sub

    Private Sub LoadAuditTrails()
        Dim sSQL As String = ""
        ' Both queries list only triggers whose names start with "audit_". The SQLite query
        ' returns a name column and the SQL Server query returns a trigger_name column among
        ' others, and only those two columns are read later.
        If g_iConnType = DB_TYPES.SQLITE Then
            sSQL = "select name from sqlite_master where type='trigger' and name LIKE 'audit_%' ORDER by name ASC"
        Else
            sSQL = "SELECT [so].[name] As [trigger_name], USER_NAME([so].[uid]) As [trigger_owner], USER_NAME([so2].[uid]) As [table_schema], OBJECT_NAME([so].[parent_obj]) As [table_name], OBJECTPROPERTY( [so].[id], 'ExecIsUpdateTrigger') AS [isupdate], OBJECTPROPERTY( [so].[id], 'ExecIsDeleteTrigger') AS [isdelete], OBJECTPROPERTY( [so].[id], 'ExecIsInsertTrigger') AS [isinsert], OBJECTPROPERTY( [so].[id], 'ExecIsAfterTrigger') AS [isafter], OBJECTPROPERTY( [so].[id], 'ExecIsInsteadOfTrigger') AS [isinsteadof], OBJECTPROPERTY([so].[id], 'ExecIsTriggerDisabled') AS [disabled]  FROM sysobjects AS [so] INNER JOIN sysobjects AS so2 ON so.parent_obj = so2.Id WHERE [so].[type] = 'TR' and so.name LIKE 'audit_%' ORDER BY so.name ASC"
        End If

        Dim sError As String = ""
        Dim dtTrailTables As DataTable = modDatabase.GetDataTableBySQL(sSQL, Nothing, Nothing, sError)
        Dim dtAuditDisplay As New DataTable
        dtAuditDisplay.Columns.Add("Table")
        dtAuditDisplay.Columns.Add("INSERT", Type.GetType("System.Boolean"))
        dtAuditDisplay.Columns.Add("UPDATE", Type.GetType("System.Boolean"))
        dtAuditDisplay.Columns.Add("DELETE", Type.GetType("System.Boolean"))

        Dim tableList As New List(Of String)
        ' Table names come from the keys of g_htTableCreateStatements and are sorted, so the grid
        ' lists them alphabetically.
        For Each key As String In g_htTableCreateStatements.Keys
            tableList.Add(key)
        Next
        tableList.Sort()

        For Each table In tableList
            ' audit_trail is the table passed as the audit target when triggers are added, so it
            ' gets no row of its own, and neither does server_logs.
            If table <> "audit_trail" AndAlso table <> "server_logs" Then
                Dim row As DataRow = dtAuditDisplay.NewRow
                row("Table") = table
                row("INSERT") = dtContainsTableAndOp(dtTrailTables, table, "INSERT")
                row("UPDATE") = dtContainsTableAndOp(dtTrailTables, table, "UPDATE")
                row("DELETE") = dtContainsTableAndOp(dtTrailTables, table, "DELETE")

                dtAuditDisplay.Rows.Add(row)
            End If
        Next

        dgvAuditColumns.DataSource = dtAuditDisplay
    End Sub

    Private Function dtContainsTableAndOp(ByVal dt As DataTable, ByVal sTable As String, ByVal sOp As String) As Boolean
        For Each row As DataRow In dt.Rows
            Dim sTr As String = ""
            ' With any other connection type the name stays empty and no trigger matches.
            If g_iConnType = DB_TYPES.SQLITE Then
                sTr = NullToString(row("name"), "")
            ElseIf g_iConnType = DB_TYPES.SQLSERVER Then
                sTr = NullToString(row("trigger_name"), "")
            End If
            ' A trigger counts for a table when its name starts with "audit_" plus the table name
            ' and ends with the operation, with at most one character between them. For example,
            ' "audit_customers_INSERT" marks INSERT for "customers".
            If sTr.StartsWith("audit_" & sTable) AndAlso sTr.EndsWith(sOp) AndAlso sTr.Length - ("audit_" & sTable).Length - sOp.Length <= 1 Then
                ' The length check keeps a longer table name from matching. For table "customer",
                ' "audit_customers_INSERT" leaves 22 - 14 - 6 = 2 characters and is rejected. The
                ' prefix and suffix checks are case-sensitive.
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs)
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub dgvAuditColumns_RowHeaderMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvAuditColumns.RowHeaderMouseDoubleClick
        If e.RowIndex >= 0 Then
            Dim r As DataGridViewRow = dgvAuditColumns.Rows(e.RowIndex)
            ' Each assignment raises CellValueChanged, so one double-click adds or removes three
            ' triggers, each flipped from its own current state.
            r.Cells("UPDATE").Value = Not r.Cells("UPDATE").Value
            r.Cells("INSERT").Value = Not r.Cells("INSERT").Value
            r.Cells("DELETE").Value = Not r.Cells("DELETE").Value
        End If
    End Sub

    Private Sub dgvAuditColumns_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgvAuditColumns.CellValueChanged
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
            Dim cell As DataGridViewCell = dgvAuditColumns.Rows(e.RowIndex).Cells(e.ColumnIndex)
            Dim sTable As String = CStr(dgvAuditColumns.Rows(e.RowIndex).Cells("Table").Value)
            Dim sColName = cell.OwningColumn.Name
            If sColName <> "Table" Then
                ' Only the flag for the column that changed is true, so each call touches a single
                ' operation's trigger.
                Dim bUPDATE As Boolean = (sColName = "UPDATE")
                Dim bINSERT As Boolean = (sColName = "INSERT")
                Dim bDELETE As Boolean = (sColName = "DELETE")

                Dim strMsg As String = ""
                ' A ticked cell adds the trigger with audit_trail as the table it writes to, and
                ' an unticked cell removes it.
                If cell.Value = True Then
                    Call modAuditTrail.AddAuditTriggerForTable(sTable, "audit_trail", strMsg, bINSERT, bUPDATE, bDELETE)
                Else
                    Call modAuditTrail.RemoveAuditTriggerForTable(sTable, strMsg, bINSERT, bUPDATE, bDELETE)
                End If
            End If
        End If
    End Sub

    Private Sub dgvAuditColumns_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvAuditColumns.CellContentClick
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
            Dim cell As DataGridViewCell = dgvAuditColumns.Rows(e.RowIndex).Cells(e.ColumnIndex)
            Dim sColName = cell.OwningColumn.Name
            If sColName <> "Table" Then
                ' Flipping the value here raises CellValueChanged, which applies the change to the
                ' database.
                cell.Value = Not cell.Value
            End If
        End If
    End Sub
    Private Sub btnRemoveAll_Click(sender As Object, e As EventArgs) Handles btnRemoveAll.Click
        SetAll(False)
    End Sub
    Private Sub btnAddAll_Click(sender As Object, e As EventArgs) Handles btnAddAll.Click
        SetAll(True)
    End Sub

    ''' <summary>
    ''' Sets the three operation cells of every row to the same value. Cells whose value changes go
    ''' through CellValueChanged and add or remove their triggers.
    ''' </summary>
    Private Sub SetAll(ByVal bValue As Boolean)
        For i As Integer = 0 To dgvAuditColumns.Rows.Count - 1
            Dim r As DataGridViewRow = dgvAuditColumns.Rows(i)
            r.Cells("UPDATE").Value = bValue
            r.Cells("INSERT").Value = bValue
            r.Cells("DELETE").Value = bValue
        Next
    End Sub
End Class
