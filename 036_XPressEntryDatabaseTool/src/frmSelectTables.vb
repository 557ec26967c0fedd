' Builds a check-list dialog from every key in g_htTableVersions, sorted by name. That map is
' first filled by CreateTableStatementsSQLite when it is empty. Names found in the list passed in
' start ticked.
Imports Ralvaria.DatabaseSync.modDatabase

''' <summary>Lists the tables of the program's schema to tick; after OK, SelectedTables holds the ticked ones.</summary>
Public Class frmSelectTables
    Inherits Form

    Private ReadOnly m_clbTables As New CheckedListBox With {.Dock = DockStyle.Fill, .CheckOnClick = True}
    Public ReadOnly Property SelectedTables As New List(Of String)

    Public Sub New(lstTables As List(Of String))
        Text = "Select Tables"
        If g_htTableVersions.Count = 0 Then CreateTableStatementsSQLite()
        For Each sTable As String In g_htTableVersions.Keys.Cast(Of String).OrderBy(Function(s) s)
            ' Contains is case-sensitive, so a passed name that differs only in case starts
            ' unticked.
            m_clbTables.Items.Add(sTable, lstTables.Contains(sTable))
        Next
        Dim btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
        ' Names are copied only when OK is clicked, in alphabetical list order.
        AddHandler btnOK.Click, Sub() SelectedTables.AddRange(m_clbTables.CheckedItems.Cast(Of String))
        Controls.Add(m_clbTables)
        Controls.Add(btnOK)
        AcceptButton = btnOK
    End Sub
End Class
