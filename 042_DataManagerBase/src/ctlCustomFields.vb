' Edits a mapping from source field names to destination field names in a grid bound to a
' two-column DataTable. LoadDictionaryOfCustomFields builds that table from a Hashtable and fills
' both pick-lists. The add button appends a pair chosen from the pick-lists, and
' GetDictionaryOfCustomFields reads the grid rows back into a Hashtable. The add button expects
' the grid's DataSource to be the DataTable that the load method sets.
Imports Ralvaria.Utilities
Imports Ralvaria.Models

Public Class ctlCustomFields
    Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
    Public Overridable Sub LoadDictionaryOfCustomFields(lr As Hashtable, lsSourceFields As List(Of String), lsDestinationFields As List(Of String), Optional lDestinationUDFs As List(Of UDFData) = Nothing)
        Dim table = New DataTable()
        table.Columns.Add(New DataColumn("sourceField", GetType(String)))
        table.Columns.Add(New DataColumn("xpeField", GetType(String)))
        ' Each Hashtable key becomes one row, and because Hashtable enumeration order is not
        ' defined, the rows can appear in any order.
        For Each column As String In lr.Keys
            Dim r = table.NewRow()
            r("sourceField") = column
            r("xpeField") = lr(column)
            table.Rows.Add(r)
        Next
        dgvCustomFields.DataSource = table
        If lsSourceFields Is Nothing Then lsSourceFields = New List(Of String)
        cboSourceFields.Items.Clear()
        cboSourceFields.Items.AddRange(lsSourceFields.ToArray)
        ' With no destination list given, the choices fall back to the writable properties and
        ' public fields of UserData, minus the id and timestamp names.
        If lsDestinationFields Is Nothing Then lsDestinationFields = GetFieldsForDataType(GetType(UserData))
        cboDestinationFields.Items.Clear()
        cboDestinationFields.Items.AddRange(lsDestinationFields.ToArray)
        If lDestinationUDFs IsNot Nothing Then
            Dim lUDFs As New List(Of String)
            For Each udf in lDestinationUDFs
                ' For example, a UDF named Region with id 7 is listed as "Region (UDF7)".
                lUDFs.Add(udf.name & " (UDF" & udf.id & ")")
            Next
            cboDestinationFields.Items.AddRange(lUDFs.ToArray)
        End If
    End Sub

    Public Function GetDictionaryOfCustomFields(Optional ByRef lstConvertCustomIDtoValue As HashSet(Of String) = Nothing) As Hashtable
        Dim lr As New Hashtable
        ' Rows with an empty cell, such as the grid's blank new row, are skipped. The first row
        ' for a repeated source field wins, and cell 2 is read only when a conversion set is
        ' passed in.
        For Each r As DataGridViewRow In dgvCustomFields.Rows
            Dim sField = NullToString(r.Cells(0).Value)
            Dim sVal = NullToString(r.Cells(1).Value)
            If Not String.IsNullOrEmpty(sField) AndAlso Not String.IsNullOrEmpty(sVal) Then
                If Not String.IsNullOrEmpty(sField) AndAlso Not String.IsNullOrEmpty(sVal) Then If Not lr.ContainsKey(sField) Then lr.Add(sField, sVal)
                If lstConvertCustomIDtoValue IsNot Nothing AndAlso NullToBoolean(r.Cells(2).Value) Then lstConvertCustomIDtoValue.Add(sField)
            End If
        Next
        Return lr
    End Function

    Private Sub btnAddTable_Click(sender As Object, e As EventArgs) Handles btnAddTable.Click
        Dim sSource = cboSourceFields.Text
        Dim sDest = cboDestinationFields.Text
        If Not String.IsNullOrWhiteSpace(sSource) AndAlso Not String.IsNullOrWhiteSpace(sDest) Then
            Dim dv = dgvCustomFields.DataSource 'datatable
            Dim dt As DataTable = dv
            ' Single quotes are doubled so that a name with an apostrophe still filters correctly.
            ' A source already in the table is ignored rather than remapped.
            If dt.Select($"sourceField='{sSource.Replace("'", "''")}'").Count <= 0 Then
                Dim r = dt.NewRow
                r("sourceField") = sSource
                r("xpeField") = sDest
                dt.Rows.Add(r)
            End If
        End If
    End Sub
End Class
