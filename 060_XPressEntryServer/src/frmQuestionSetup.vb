' A settings page for activity form fields, each shown as a DynamicQuestionaireFormField control
' in a flow panel. LoadData rebuilds the panel from table rows that are not soft-deleted. SaveData
' writes it back: first it soft-deletes the IDs queued by removed controls, then it inserts new
' fields and updates dirty ones. Both paths pass their routine to executeDbSubroutine, which
' supplies the connection and transaction. Dirty and removal events from the controls are passed
' to the host through SetRecordDirty.
Imports System.Data.Common
Imports Ralvaria.DatabaseSync

Public Class frmQuestionSetup
    Implements ISubSettingsForm
    Public Event SetRecordDirty(obj As Boolean) Implements ISubSettingsForm.SetRecordDirty
    Private m_bFillingFields As Boolean = False

    ''' <summary>
    ''' IDs of saved records whose controls were removed, kept until the next save soft-deletes
    ''' them.
    ''' </summary>
    Private m_lstDeleteIDs As New List(Of Integer)
    Public Function GetForm() As Form Implements ISubSettingsForm.GetForm
        Return Me
    End Function

    Public Sub LoadData() Implements ISubSettingsForm.LoadData
        ' Disposing a child removes it from the panel, so Count drops on each pass and the loop
        ' ends.
        While flpCustomActivityField.Controls.Count > 0
            flpCustomActivityField.Controls(0).Dispose()
        End While
        flpCustomActivityField.Controls.Clear()
        executeDbSubroutine(AddressOf loadDataFromDb, True)

    End Sub


    Public Sub SaveData() Implements ISubSettingsForm.SaveData
        executeDbSubroutine(AddressOf saveDataToDb, True)
    End Sub

    Public Sub loadDataFromDb(ByRef conn As DbConnection, ByRef trans As DbTransaction)
        Dim sErr As String = ""
        ' Rows with deleted_at set are soft-deleted and are left out.
        Dim dt As DataTable = GetDataTableBySQL("SELECT * FROM activity_form_fields WHERE deleted_at is NULL", conn, trans, sErr)
        If sErr <> "" Then
            Throw New Exception(sErr)
        End If
        If dt.Rows.Count > 0 Then
            For Each dRow As DataRow In dt.Rows

                Dim dyn As New DynamicQuestionaireFormField(dRow)
                AddHandler dyn.QuestionaireFormRemoved, AddressOf QuestionaireFormRemoved
                AddHandler dyn.RecordDirty, AddressOf RecordIsDirty
                flpCustomActivityField.Controls.Add(dyn)
            Next
        End If
    End Sub

    Public Sub QuestionaireFormRemoved(iRecordIdDeleted As Integer)
        ' Only positive IDs are queued, since a field never saved has no row to delete.
        If iRecordIdDeleted > 0 Then
            Me.m_lstDeleteIDs.Add(iRecordIdDeleted)
            RecordIsDirty(True)
        End If
    End Sub

    Private Sub RecordIsDirty(bDirty As Boolean)
        RaiseEvent SetRecordDirty(bDirty)
    End Sub

    Public Sub saveDataToDb(ByRef conn As DbConnection, ByRef trans As DbTransaction)
        Dim err As Boolean = True
        Dim errStr As String = ""
        Dim sFields As New List(Of String)
        Dim args As New List(Of Object)
        Dim nowDate = UtcNowForDBInsert()

        Dim iDeletedCount As Integer = 0
        ' A soft delete stamps updated_at and deleted_at with the same time.
        sFields.Add("updated_at")
        sFields.Add("deleted_at")
        args.Add(nowDate)
        args.Add(nowDate)
        If Me.m_lstDeleteIDs.Count > 0 Then
            Dim sIDs As String = " WHERE id IN (" & String.Join(",", Me.m_lstDeleteIDs) & ")"
            err = UpdateRecord(sFields, args, "activity_form_fields", g_sConn, sIDs, iDeletedCount, conn, trans, errStr, False)
            If Not err Then Throw New Exception(errStr)
        End If
        ' This check also runs when nothing was queued, where 0 equals 0. If three IDs were queued
        ' but only two rows changed, the save throws and the list is kept.
        If iDeletedCount <> Me.m_lstDeleteIDs.Count Then
            Throw New Exception("Deleted: attempted=" & iDeletedCount & ", actual=" & Me.m_lstDeleteIDs.Count)
        End If
        Me.m_lstDeleteIDs.Clear()

        Dim sFieldsInsert As New List(Of String)
        Dim sfieldsUpdate As New List(Of String)
        ' The order of these names must match the argument order built below. Inserts also set
        ' created_at.
        sFieldsInsert.AddRange({"name", "prompt", "input_field_type", "field_type_data", "is_required", "support_bt_device", "validation_type", "validation_success_value", "updated_at", "created_at"})
        sfieldsUpdate.AddRange({"name", "prompt", "input_field_type", "field_type_data", "is_required", "support_bt_device", "validation_type", "validation_success_value", "updated_at"})

        Dim lstFieldNames As New List(Of String)
        For Each objCAF As DynamicQuestionaireFormField In Me.flpCustomActivityField.Controls
            ' Names must be unique among the controls on screen. A duplicate throws partway
            ' through the loop, after earlier controls may already have been written.
            If lstFieldNames.Contains(objCAF.InputFieldName) Then
                Throw New Exception("Cannot have multiple questions with the same name!")
            End If
            lstFieldNames.Add(objCAF.InputFieldName)
            ' A RecordID of -1 marks an unsaved field. After the insert it takes the new ID, so
            ' the next save updates that row instead of inserting it again.
            If objCAF.RecordID = -1 Then
                'INSERT 
                Dim iLastID As Integer = -1
                Dim argsInsert As New List(Of Object)
                argsInsert.AddRange({objCAF.InputFieldName,
                                     objCAF.Prompt,
                                     objCAF.InputFieldType,
                                     objCAF.FieldTypeData,
                                     objCAF.IsRequired,
                                     objCAF.SupportsBluetoothDevice,
                                     objCAF.ValidationType,
                                     objCAF.SuccessValue,
                                     nowDate, nowDate})
                err = InsertRecord(sFieldsInsert, argsInsert, "activity_form_fields", g_sConn, -1, conn, trans, errStr, False, iLastID)
                objCAF.RecordID = iLastID
            Else
                ' Saved fields with no edits are skipped and keep the err value from before.
                If objCAF.Dirty Then
                    'UPDATE
                    Dim argsUpdate As New List(Of Object)
                    argsUpdate.AddRange({objCAF.InputFieldName,
                                         objCAF.Prompt,
                                         objCAF.InputFieldType,
                                         objCAF.FieldTypeData,
                                         objCAF.IsRequired, objCAF.SupportsBluetoothDevice, objCAF.ValidationType, objCAF.SuccessValue, nowDate})
                    ' The ID is built into the WHERE text rather than passed as an argument.
                    Dim sWhere As String = " WHERE id='" & objCAF.RecordID & "'"
                    err = UpdateRecord(sfieldsUpdate, argsUpdate, "activity_form_fields", g_sConn, sWhere, -1, conn, trans, errStr, False)
                End If
            End If
            objCAF.Dirty = False
            objCAF = Nothing
            ' Runs once for each control, whether or not anything was written for it.
            XPE_UpdateCachedVersionsResponse()
            If Not err Then
                Throw New Exception(errStr)
            End If
        Next
        ' Tells the host the page is clean after every control saved.
        RecordIsDirty(False)
    End Sub

    Private Sub btnAddCustomActivityField_Click(sender As Object, e As EventArgs) Handles btnAddCustomActivityField.Click
        Dim caf As New DynamicQuestionaireFormField
        AddHandler caf.QuestionaireFormRemoved, AddressOf QuestionaireFormRemoved
        AddHandler caf.RecordDirty, AddressOf RecordIsDirty
        flpCustomActivityField.Controls.Add(caf)
        ' The new blank field makes the page dirty at once.
        RecordIsDirty(True)
    End Sub

    Private Sub btnNavigateToReaderQuestions_Click(sender As Object, e As EventArgs) Handles btnNavigateToReaderQuestions.Click
        ' Switches the settings window to the reader questions page by its key.
        frmSettings1.ShowSpecificSettingsForm("ndRdReaderQuestions")
    End Sub
End Class
