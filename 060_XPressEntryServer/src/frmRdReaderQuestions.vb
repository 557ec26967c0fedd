' Edits which activity questionnaire fields a reader profile shows, in what order, and the prompt
' title and timing options. LoadReaderProfile fills the controls from the profile and builds one
' grid row for each non-deleted row of activity_form_fields. Each row's selection and position
' come from the profile's semicolon-separated ID list. SaveReaderProfile writes the checked IDs
' back in the grid's current row order. While loading, m_bFillingFields holds back SetRecordDirty;
' later edits and row moves raise it.
Imports Ralvaria
Imports Ralvaria.Models
Imports Ralvaria.Utilities

Public Class frmRdReaderQuestions

    Implements ISubReaderProfileSettings

    ''' <summary>
    ''' Field IDs parsed from the profile's stored list; a field's index in it is that field's sort
    ''' position.
    ''' </summary>
    Private sListFormIDs As New List(Of String)
    ''' <summary>
    ''' Stays True until a load finds a non-empty stored list.
    ''' </summary>
    Private bEmptyList As Boolean = True
    Private m_bFillingFields As Boolean = False

    Public Sub LoadReaderProfile(drProfile As DataRow, profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.LoadReaderProfile
        ' Set before any control is filled so the shared change handler does not raise
        ' SetRecordDirty during the load.
        m_bFillingFields = True

        sListFormIDs.Clear()
        Dim bFormListEnabled As New List(Of Boolean)
        Dim sFormFieldsDisplayed As String = profileObj.form_fields_displayed
        Dim sFormFieldTitle As String = profileObj.form_field_title
        Dim iDisableFormFieldHours As Integer = profileObj.disable_form_field_prompt_hours
        chkSubmitActivityWithoutForm.Visible = False

        ' An empty stored title shows the default title, which is
        ' "Questionnaire".
        If Not String.IsNullOrEmpty(sFormFieldTitle) Then
            txtFormFieldTitle.Text = sFormFieldTitle
        Else
            txtFormFieldTitle.Text = "Questionnaire"
        End If

        chkFormFieldOnceDaily.Checked = profileObj.prompt_form_field_once_daily


        If Not String.IsNullOrEmpty(sFormFieldsDisplayed) Then
            sListFormIDs = sFormFieldsDisplayed.Split(";").Select(Function(s) s).ToList
            bEmptyList = False
        End If

        nudDisableFormFieldPromptHours.Value = iDisableFormFieldHours

        Dim dgvFields = dgvFormFields
        ' Clearing first keeps a repeated load from adding the fields twice.
        dgvFields.Rows.Clear()


        Dim dtFields As DataTable
        Dim sSQL As String
        Dim sErrMessage As String = ""

        ' Ordering by ID sets the order in which rows are added, before the sort by position.
        sSQL = "SELECT * FROM activity_form_fields WHERE deleted_at IS NULL ORDER BY ID"
        dtFields = DatabaseSync.modDatabase.GetDataTableBySQL(sSQL, Nothing, Nothing, sErrMessage)

        If Not dtFields Is Nothing Then
            If dtFields.Rows.Count > 0 Then
                For Each drRow As DataRow In dtFields.Rows

                    Dim bFormSelected As Boolean
                    Dim iPosition As Integer
                    ' Position 99999 is meant to place unselected fields after every stored
                    ' position.
                    If bEmptyList Then
                        bFormSelected = False
                        iPosition = 99999
                    Else

                        If sListFormIDs.Contains(NullToInteger(drRow("id"), -1)) Then
                            bFormSelected = True
                            ' For a stored list "3;7", field 3 gets position 0 and field 7 gets
                            ' position 1.
                            iPosition = sListFormIDs.IndexOf(drRow("id"))
                        Else
                            bFormSelected = False
                            iPosition = 99999
                        End If

                    End If

                    Dim FormData As New ActivityFormFieldData(drRow)
                    AddFormToDataGrid(FormData, bFormSelected, iPosition)
                Next

                ' An ascending sort on the Order column puts the selected fields first, in their
                ' stored order.
                dgvFormFields.Sort(dgvFormFields.Columns(dgvFormFields.Columns.IndexOf(Order)), System.ComponentModel.ListSortDirection.Ascending)

            End If
        End If

        m_bFillingFields = False


    End Sub


    ''' <summary>
    ''' An empty title shows a message and returns before any profile field is set.
    ''' </summary>
    Public Sub SaveReaderProfile(updateCommand As Common.DbCommand, ByRef profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.SaveReaderProfile
        Dim sFormFields = ""

        If txtFormFieldTitle.Text = "" Then
            MsgBox("Question Display Text cannot be empty")
            Return
        End If

        ' Rows are read in their displayed order, so moves made with the up and down buttons set
        ' the saved order even though the Order cells keep their loaded values.
        For Each dgvRow As DataGridViewRow In dgvFormFields.Rows
            If CBool(dgvRow.Cells("Display").Value) = True Then
                sFormFields = sFormFields & dgvRow.Cells("ID").Value & ";"
            End If
        Next

        ' Trims the trailing separator, so checked IDs 7 and 3 save as "7;3".
        If sFormFields IsNot "" Then
            sFormFields = sFormFields.Substring(0, sFormFields.Length - 1)
        End If

        profileObj.form_fields_displayed = sFormFields
        profileObj.form_field_title = txtFormFieldTitle.Text
        profileObj.disable_form_field_prompt_hours = nudDisableFormFieldPromptHours.Value
        profileObj.prompt_form_field_once_daily = chkFormFieldOnceDaily.Checked

    End Sub


    Public Event SetRecordDirty(bDirty As Boolean) Implements ISubReaderProfileSettings.SetRecordDirty

    ''' <summary>
    ''' One handler serves every editable control, so any user change marks the record dirty.
    ''' </summary>
    Private Sub chkVerificaionMethods_CheckedChanged(sender As Object, e As EventArgs) Handles txtFormFieldTitle.TextChanged, chkSubmitActivityWithoutForm.CheckedChanged, chkFormFieldOnceDaily.CheckedChanged, nudDisableFormFieldPromptHours.ValueChanged, dgvFormFields.CellValueChanged
        If m_bFillingFields = True Then Return

        RaiseEvent SetRecordDirty(True)

    End Sub

    Private Sub AddFormToDataGrid(formData As ActivityFormFieldData, bSelected As Boolean, iPosition As Integer)

        ' Values follow the grid's column order: ID, Order, Display, then name and prompt.
        dgvFormFields.Rows.Add(New Object() {formData.id, iPosition, bSelected, formData.name, formData.prompt})

    End Sub


    Private Sub btnUp_Click(sender As Object, e As EventArgs) Handles btnMoveUp.Click
        Dim ActivityGrid As DataGridView = dgvFormFields

        Try

            Dim count As Integer = ActivityGrid.Rows.Count
            ' The row holding the first selected cell is the one moved.
            Dim index As Integer = ActivityGrid.SelectedCells(0).OwningRow.Index

            If (index = 0) Then
                Exit Sub
            End If

            Dim column As Integer = ActivityGrid.SelectedCells(0).OwningColumn.Index
            Dim [row] As DataGridViewRow = ActivityGrid.Rows(index)
            ' The row is removed and reinserted one place higher, and then the same column's cell
            ' is selected again.
            ActivityGrid.Rows.Remove([row])
            ActivityGrid.Rows.Insert(index - 1, [row])
            ActivityGrid.ClearSelection()
            ActivityGrid.Rows(index - 1).Cells(column).Selected = True
            SetRecordDirtyLocal()
        Catch ex As Exception

        End Try

    End Sub


    Private Sub btnDown_Click(sender As Object, e As EventArgs) Handles btnMoveDown.Click
        Dim ActivityGrid As DataGridView = dgvFormFields

        Try
            Dim count As Integer = ActivityGrid.Rows.Count
            Dim index As Integer = ActivityGrid.SelectedCells(0).OwningRow.Index

            ' The last row cannot move down.
            If (index = count - 1) Then
                Exit Sub
            End If

            Dim column As Integer = ActivityGrid.SelectedCells(0).OwningColumn.Index
            Dim [row] As DataGridViewRow = ActivityGrid.Rows(index)
            ActivityGrid.Rows.Remove([row])
            ActivityGrid.Rows.Insert(index + 1, [row])
            ActivityGrid.ClearSelection()
            ActivityGrid.Rows(index + 1).Cells(column).Selected = True
            SetRecordDirtyLocal()
        Catch ex As Exception

        End Try

    End Sub


    Private Sub SetRecordDirtyLocal()
        RaiseEvent SetRecordDirty(True)
    End Sub

    Private Sub dgvFormFields_SelectionChanged(sender As Object, e As EventArgs) Handles dgvFormFields.SelectionChanged

        ' The buttons depend on whole selected rows, not on selected cells.
        btnMoveDown.Enabled = dgvFormFields.SelectedRows.Count <> 0
        btnMoveUp.Enabled = dgvFormFields.SelectedRows.Count <> 0

    End Sub

    Private Sub btnNavigateToReaderQuestions_Click(sender As Object, e As EventArgs) Handles btnNavigateToReaderQuestions.Click
        My.Forms.frmSettings1.ShowSpecificSettingsForm("ndQuestionSetup")
    End Sub

    Private Sub dgvFormFields_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvFormFields.CellContentClick
        ' Committing at once makes a checkbox click raise CellValueChanged right away, which marks
        ' the record dirty.
        dgvFormFields.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

End Class
