''' <summary>
''' Modal dialog that lists a grid's columns as check boxes, ticked for the columns that are
''' currently visible, and reports which ones the user left unticked. ShowSetVisibleColumns copies
''' header texts and Visible flags into two parallel lists. The Load handler turns those lists into
''' check box items while ShowDialog shows the form, and the unticked positions are read back after
''' the dialog closes.
''' </summary>
Public Class frmSetVisiblecolumns
    Private m_sColumnNames As New List(Of String)
    Private m_bColumnVisible As New List(Of Boolean)

    Public Function ShowSetVisibleColumns(ByRef dgv As System.Windows.Forms.DataGridView, ByRef lstHiddenColumnIndices As List(Of Integer)) As System.Windows.Forms.DialogResult
        m_sColumnNames.Clear()
        m_bColumnVisible.Clear()

        clbColumns.Items.Clear()

        Dim r As System.Windows.Forms.DialogResult

        For i As Integer = 0 To dgv.Columns.Count - 1
            m_sColumnNames.Add(dgv.Columns(i).HeaderText)
            m_bColumnVisible.Add(dgv.Columns(i).Visible)
        Next

        r = ShowDialog()


        ' Item positions equal dgv column indices because the items were added in column order.
        ' Unticked positions are appended to the caller's list without clearing it first, and this
        ' happens whatever DialogResult the dialog closed with.
        For idx As Integer = 0 To clbColumns.Items.Count - 1
            If clbColumns.CheckedIndices.Contains(idx) = False Then
                lstHiddenColumnIndices.Add(idx)
            End If
        Next


        Return r
    End Function

    Private Sub frmSetVisiblecolumns_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
            ApplyRTL()

            For idx As Integer = 0 To m_sColumnNames.Count - 1
                ' Each item's checked state starts from the Visible flag that the matching column
                ' had when ShowSetVisibleColumns was called.
                clbColumns.Items.Add(m_sColumnNames(idx), m_bColumnVisible(idx))
            Next
    End Sub

    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles btnOK.Click
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

End Class
