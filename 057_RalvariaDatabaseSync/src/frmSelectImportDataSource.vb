' Shows a modal picker for choosing an import data source from the non-deleted rows of
' startup_import_databases, sorted by name, with one given ID left out of the list.
' ShowSelectImportDataSource puts the ignored ID and the starting selection into fields, then
' shows the dialog. The Load handler fills the list, and each selection change keeps m_iDSID and
' the Select button in step. The user can also add a source by copying the ignored record under a
' new name. After the dialog closes, the chosen ID and an added flag go back to the caller through
' ByRef parameters.
Imports System.Data.Common
Imports Ralvaria.Forms

Public Class frmSelectImportDataSource
  ''' <summary>
  ''' -1 means nothing is selected; Select and double-click will not close with OK while it holds
  ''' -1.
  ''' </summary>
  Dim m_iDSID As Integer = -1
  ''' <summary>
  ''' This ID is removed from the list and also serves as the source record that Add New copies.
  ''' </summary>
  Dim m_iIgnore As Integer = -1
  ''' <summary>
  ''' Once an add succeeds this stays True, even if the user then cancels.
  ''' </summary>
  Dim m_bNewAdded As Boolean = False

  ''' <summary>
  ''' The ByRef values are written back whatever the result, so after Cancel iDataSourceID holds the
  ''' last selected ID, or its starting value if nothing was picked.
  ''' </summary>
  Public Function ShowSelectImportDataSource(iIgnoreSource As Integer, ByRef bNewAdded As Boolean, ByRef iDataSourceID As Integer) As DialogResult
    m_iIgnore = iIgnoreSource
    m_iDSID = iDataSourceID
    Dim dsr As DialogResult = Me.ShowDialog
    bNewAdded = m_bNewAdded
    iDataSourceID = m_iDSID
    Return dsr
  End Function

  Private Sub frmSelectImportDataSource_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    Me.ApplyRTL()
    btnSelect.Enabled = False
    LoadDataSources()
  End Sub

  Private Sub LoadDataSources()
    FillComboBoxFromDB(lstDataSources, "SELECT * FROM startup_import_databases WHERE deleted_at IS NULL order by name ASC", "", False, -1, True, "name")
    Dim i_idx As Integer = -1
    For i = 0 To lstDataSources.Items.Count - 1
      ' Every item is cast to ItemWithID; only the first item whose ID matches is removed.
      If CType(lstDataSources.Items(i), ItemWithID).ID = m_iIgnore Then
        i_idx = i
        Exit For
      End If
    Next
    If (i_idx >= 0) Then
      lstDataSources.Items.RemoveAt(i_idx)
    End If
  End Sub

  Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
    Me.DialogResult = DialogResult.Cancel
  End Sub

  Private Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
    If (m_iDSID <> -1) Then Me.DialogResult = DialogResult.OK
  End Sub

  Private Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
    Dim sNew As String = InputBox("Enter New Datasource name", "Input Required")
    If (String.IsNullOrWhiteSpace(sNew) = False) Then

      Dim p0 As DbParameter = NewDbParameter("name", DbType.String, sNew)
      Dim params1 As New List(Of DbParameter)
      params1.Add(p0)
      Dim sErr As String = ""

      Dim columns As New List(Of String)
      Dim values As New List(Of Object)

      columns.Add("name")
      values.Add(sNew)

      ' The ignored record is copied with its name column overridden, and any returned ID above 0
      ' counts as success.
      Dim lNewID As Integer = CopyRecord("startup_import_databases", m_iIgnore, columns, values)
      If (lNewID > 0) Then
        m_bNewAdded = True
        LoadDataSources()
      Else
        MsgBox("Error adding data source: " & sErr)
      End If
    End If
  End Sub


  Private Sub lstDataSources_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstDataSources.SelectedIndexChanged
    ' A missing index or empty item resets the selection to -1 and disables Select.
    If (lstDataSources.SelectedIndex >= 0) Then
      Dim i As ItemWithID = lstDataSources.Items(lstDataSources.SelectedIndex)
      If (i IsNot Nothing) Then
        m_iDSID = i.ID
        btnSelect.Enabled = True
      Else
        m_iDSID = -1
        btnSelect.Enabled = False
      End If
    Else
      btnSelect.Enabled = False
      m_iDSID = -1
    End If
  End Sub

  Private Sub lstDataSources_DoubleClick(sender As Object, e As EventArgs) Handles lstDataSources.DoubleClick
    If (m_iDSID <> -1) Then Me.DialogResult = DialogResult.OK
  End Sub
End Class
