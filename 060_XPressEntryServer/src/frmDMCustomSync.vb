' Lets the user edit a list of custom sync tables held as a Base64 string. The constructor builds
' one ctlSingleTable panel per decoded table, and the add button appends blank panels. GetResult
' turns the panels back into a new Base64 string.
Imports DataManagerBase
Imports Ralvaria.Utilities.modGeneral


Public Class frmDMCustomSync
    Public Sub New(ByVal sFields As String)


        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim lstTables As List(Of CustomSyncTable) = New List(Of CustomSyncTable)
        ' Any decoding failure is swallowed, so the list stays empty and the dialog opens with no
        ' panels.
        Try
            lstTables = DeSerializeDataFromB64(sFields)
        Catch ex As Exception

        End Try

        If Not lstTables Is Nothing Then
            For Each table As CustomSyncTable In lstTables
                Dim ctlTable As ctlSingleTable = New ctlSingleTable(table.iDMTable, table.bPartial, table.lstArgs)
                AddHandler ctlTable.TablePanelRemoved, AddressOf RemovedTable
                AddHandler ctlTable.RecordDirty, AddressOf RecordIsDirty
                flpCustomActivityField.Controls.Add(ctlTable)
            Next
        End If
    End Sub


    Public Function GetResult() As String
        Dim lstTables As List(Of CustomSyncTable) = New List(Of CustomSyncTable)
        For Each panel As ctlSingleTable In flpCustomActivityField.Controls
            ' Panels whose Table is -1 are left out, and the argument list is written as Nothing,
            ' so arguments loaded in the constructor never reach the result.
            If CInt(panel.Table) <> -1 Then lstTables.Add(New CustomSyncTable(panel.Table, panel.IsPartial, Nothing))
        Next

        Return SerializeDatatoB64(lstTables)
    End Function


    Private Sub frmDMCustomSync_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub btnAddCustomActivityField_Click(sender As Object, e As EventArgs) Handles btnAddCustomActivityField.Click
        Dim ctlTable As ctlSingleTable = New ctlSingleTable
        AddHandler ctlTable.TablePanelRemoved, AddressOf RemovedTable
        AddHandler ctlTable.RecordDirty, AddressOf RecordIsDirty
        flpCustomActivityField.Controls.Add(ctlTable)
    End Sub


    Private Sub btnDone_Click(sender As Object, e As EventArgs) Handles btnDone.Click
        ' On a modal form, setting DialogResult closes it and returns OK to the caller.
        DialogResult = DialogResult.OK

    End Sub
    Private Sub RemovedTable()
    End Sub


    Private Sub RecordIsDirty()

    End Sub


End Class
