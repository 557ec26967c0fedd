' Shows a dialog that lists recently used databases and returns the chosen one as a type number, a
' colon and its connection string. On load, the grid's columns define an in-memory table.
' PopulateRecentDBs fills that table with a placeholder row for a new SQL Server database, then
' one parsed row per recent entry. Each selection change restarts a countdown timer. When the
' countdown runs out, the highlighted row is connected, or the dialog cancels if nothing is
' selected. Callers use ShowSelectFromRecentDBsForm, which shows the form modally and rebuilds the
' string from the selected row.
Imports System.Data.SQLite
Imports Ralvaria.Utilities
Imports Ralvaria.Forms
Imports Ralvaria.DatabaseSync

Public Class frmSelectFromRecentDBs
    Inherits frmRTLBase

    Private Const INITIAL_NUM_SECONDS As Integer = 10
    ''' <summary>
    ''' Ticks left before the auto-select fires; reset to INITIAL_NUM_SECONDS on every selection
    ''' change and double-click.
    ''' </summary>
    Dim iCount As Integer = INITIAL_NUM_SECONDS
    ''' <summary>
    ''' Backs the grid; row 0 is the new-database placeholder added by PopulateRecentDBs.
    ''' </summary>
    Dim dtSources As DataTable = Nothing

    Private Sub frmSelectFromRecentDBs_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Call ApplyRTL()

        iCount = INITIAL_NUM_SECONDS
        btnConnect.Enabled = False

        dtSources = New DataTable
        'initialize the datagridview columns
        For Each col As DataGridViewColumn In dgvRecentDBs.Columns
            ' Table columns take the grid columns' DataPropertyName so binding lines up;
            ' PopulateRecentDBs writes db_type_val, db_type, database, server, username and
            ' connection_string, so the grid must define all of them.
            dtSources.Columns.Add(New DataColumn(col.DataPropertyName))
        Next
        'populate the datasource for the datagridview from the database cache
        PopulateRecentDBs()
        dgvRecentDBs.DataSource = dtSources
        ' Prefers row 1, the first recent entry, over the placeholder when it exists; the
        ' selection raises SelectionChanged, which starts the countdown.
        If dgvRecentDBs.Rows.Count > 1 Then
            dgvRecentDBs.Rows(1).Selected = True
        Else
            dgvRecentDBs.Rows(0).Selected = True
        End If
        dgvRecentDBs.Select()
    End Sub

    Private Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click
        tmrAutoSelect.Enabled = False
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        tmrAutoSelect.Enabled = False
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub dgvRecentDBs_DoubleClick(sender As Object, e As EventArgs) Handles dgvRecentDBs.DoubleClick
        tmrAutoSelect.Enabled = False
        ' Disabling then enabling restarts the timer's interval from zero.
        tmrAutoSelect.Enabled = True
        iCount = INITIAL_NUM_SECONDS
        btnConnect.Enabled = (dgvRecentDBs.SelectedRows.Count = 1)
        If btnConnect.Enabled Then
            btnConnect.PerformClick()
        End If
    End Sub

    Private Sub dgvRecentDBs_SelectionChanged(sender As Object, e As EventArgs) Handles dgvRecentDBs.SelectionChanged
        tmrAutoSelect.Enabled = False
        tmrAutoSelect.Enabled = True
        iCount = INITIAL_NUM_SECONDS
        btnConnect.Enabled = (dgvRecentDBs.SelectedRows.Count = 1)
        If btnConnect.Enabled Then
            ' Maps the selected grid row back to its table row through the bound DataRowView
            ' rather than trusting the grid index.
            Dim index As Integer = dtSources.Rows.IndexOf(CType(dgvRecentDBs.SelectedRows.Item(0).DataBoundItem, DataRowView).Row)
            Dim sDBType As String = CStr(dtSources.Rows(index).Item("db_type"))
            Dim sConnString As String = CStr(dtSources.Rows(index).Item("connection_string"))
            txtSelectedDB.Text = sDBType & ": " & vbNewLine & sConnString
        Else
            lblSeconds.Text = GetLocalizedResource("frmSelectFromRecentDBs_56_Please_select_database_to_use")
            txtSelectedDB.Text = GetLocalizedResource("frmSelectFromRecentDBs_57_None")
        End If
    End Sub

    Private Sub tmrAutoSelect_Tick(sender As Object, e As EventArgs) Handles tmrAutoSelect.Tick
        ' Starting from 10, ticks show 9 down to 0, and the eleventh tick connects or cancels.
        If iCount > 0 Then
            iCount -= 1
            lblSeconds.Text = String.Format(GetLocalizedResource("frmSelectFromRecentDBs_64_Highlighted_database_will_automatically_open_in_0_seconds"), iCount)
        Else
            If btnConnect.Enabled Then
                btnConnect.PerformClick()
            Else
                btnCancel.PerformClick()
            End If
        End If
    End Sub

    Private Sub PopulateRecentDBs()
        Dim recentdbs As Specialized.StringCollection = GetRecentDBsList()
        dtSources.Rows.Clear()
        'insert empty value as first item
        Dim drNew As DataRow = dtSources.NewRow()
        drNew("db_type_val") = CInt(DB_TYPES.SQLSERVER)
        drNew("db_type") = DB_TYPES.SQLSERVER.ToString()
        drNew("database") = "<New Database>"
        drNew("server") = "<New Database>"
        drNew("username") = ""
        drNew("connection_string") = ""
        dtSources.Rows.Add(drNew)

        For Each sDB As String In recentdbs
            If Not String.IsNullOrEmpty(sDB) Then
                Dim iIndex As Integer = sDB.IndexOf(":")
                Dim drSource As DataRow = dtSources.NewRow()
                ' Entries are expected as a type number, a colon and the connection string; only
                ' the first colon splits, and the number converts implicitly to DB_TYPES.
                Dim dbType As DB_TYPES = sDB.Substring(0, iIndex)
                Dim sConnString As String = sDB.Substring(iIndex + 1)
                drSource.Item("db_type_val") = CInt(dbType)
                drSource.Item("db_type") = dbType.ToString()
                drSource.Item("connection_string") = sConnString
                If (dbType = DB_TYPES.SQLITE) Then
                    sConnString = sConnString.Replace(";", "")
                    sConnString = sConnString.Replace("Data Source=", "")
                    ' Example: "Data Source=C:\data\x.db;" becomes "C:\data\x.db"; the last
                    ' backslash is at 1-based position 8, giving database "x.db" and server
                    ' "C:\data\".
                    Dim iPos As Integer = InStrRev(sConnString, "\")
                    If iPos > 0 Then    'we found a slash break in to path and db
                        drSource.Item("database") = sConnString.Substring(iPos)
                        drSource.Item("server") = sConnString.Substring(0, iPos)
                    Else    'full path not specified
                        drSource.Item("database") = sConnString
                        drSource.Item("server") = ""
                    End If
                    ' SQLite has no login, so a dash fills the username column.
                    drSource.Item("username") = "-"
                ElseIf (dbType = DB_TYPES.SQLSERVER) Then
                    'Try to extract databasename and servername from the connectionstring and set those values
                    'in the dtSources.
                    Dim sServername As String = ""
                    Dim sInstancename As String = ""
                    Dim sPort As String = ""
                    Dim sDatabasename As String = ""
                    Dim bTrustedConnection As Boolean = False
                    Dim sUsername As String = ""
                    Dim sPassword As String

                    modSQLServerHelpers.ParseSQLServerConnectionString(sConnString, sServername, sInstancename, sPort, sDatabasename,
                                                                       bTrustedConnection, sUsername, sPassword)

                    'create a usable name for servername
                    If Not String.IsNullOrEmpty(sInstancename) Then sServername &= "\" & sInstancename
                    ' Example: server "srv", instance "SQLEXPRESS" and port "1433" display as
                    ' "srv\SQLEXPRESS,1433".
                    If Not String.IsNullOrEmpty(sPort) Then sServername &= "," & sPort
                    If (bTrustedConnection) Then sUsername = "TRUSTED"


                    drSource.Item("database") = sDatabasename
                    drSource.Item("server") = sServername
                    drSource.Item("username") = sUsername
                End If
                ' Types other than SQLite and SQL Server keep only type and connection string;
                ' database, server and username stay unset.
                dtSources.Rows.Add(drSource)
            End If
        Next
    End Sub

    Public Function ShowSelectFromRecentDBsForm() As String
        If ShowDialog() = DialogResult.OK Then

            ' send back the string version of the selected item for standard connection
            Dim drSource As DataRow = CType(dgvRecentDBs.SelectedRows.Item(0).DataBoundItem, DataRowView).Row

            ' Rebuilds the same "number:connection string" shape that PopulateRecentDBs parsed;
            ' the placeholder row yields the number and a bare colon.
            Return CStr(CInt(drSource.Item("db_type_val"))) & ":" & drSource.Item("connection_string")
        Else
            Return ""
        End If
    End Function

    Private Sub frmSelectFromRecentDBs_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Escape
                btnCancel_Click(Nothing, Nothing)
            Case Keys.Enter, Keys.Return
                If btnConnect.Enabled Then btnConnect_Click(Nothing, Nothing)
            Case Keys.Down, Keys.Up
                Dim index As Integer = -1
                If (dgvRecentDBs.SelectedRows.Count > 0) Then
                    index = dgvRecentDBs.SelectedRows.Item(0).Index
                    ' Down moves only while index < Count - 2 and Up only while index > 1, so
                    ' arrow keys never reach row 0 or the grid's last row.
                    If (e.KeyCode = Keys.Down AndAlso index < dgvRecentDBs.Rows.Count - 2) Then
                        dgvRecentDBs.Rows(index + 1).Selected = True
                    End If
                    If (e.KeyCode = Keys.Up AndAlso index > 1) Then
                        dgvRecentDBs.Rows(index - 1).Selected = True
                    End If
                End If
        End Select
    End Sub
End Class
