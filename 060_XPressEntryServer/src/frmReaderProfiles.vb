' Manages reader profiles stored in the reader_profiles table: lists the rows not soft-deleted,
' and pushes the selected row to every reader sub-form held by frmSettings1. Saving runs the other
' way: each sub-form writes its fields into one ReaderProfileData model, which is serialized to
' JSON and sent through the API client. New and cloned profiles are first inserted directly with
' default JSON settings. Deleting stamps deleted_at and moves the profile's readers to the Default
' profile. m_bFillingFields is raised during every programmatic fill so that list-selection and
' name-edit events ignore it.
Imports System.Data.Common
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Utilities
Public Class frmReaderProfiles
    Implements ISubSettingsForm
    ''' <summary>
    ''' Name of the last profile picked in the list; LoadData passes it to ReloadProfiles so the
    ''' same profile is selected again after a reload.
    ''' </summary>
    Public m_selectedReaderProfile As String = "Default"
    ''' <summary>
    ''' True while code, not the user, is filling the list or fields; SelectedIndexChanged and
    ''' TextChanged both return early while it is set.
    ''' </summary>
    Private m_bFillingFields As Boolean = False
    Public m_readerStartUpPage As String = ""
    ''' <summary>
    ''' Raised with True only when the user edits the profile name outside a programmatic fill.
    ''' </summary>
    Public Event SetRecordDirty(dirty As Boolean) Implements ISubSettingsForm.SetRecordDirty


    Public Sub LoadData() Implements ISubSettingsForm.LoadData
        ' When DirtyCheck returns True the list and fields are left untouched.
        If frmSettings1.DirtyCheck() Then
            Return
        End If
        ReloadProfiles(m_selectedReaderProfile)
        m_bFillingFields = True
        Try
            ' If no row matched m_selectedReaderProfile, SelectedIndex is -1 and indexing throws;
            ' the Catch ignores it, so no profile is loaded.
            Dim selectedItem = lstReaderProfiles.Items(lstReaderProfiles.SelectedIndex)
            m_selectedReaderProfile = selectedItem.ToString()
            LoadReaderProfile(CType(selectedItem, ItemWithIDAndDataRow))
        Catch ex As Exception

        End Try
        m_bFillingFields = False
    End Sub

    Public Sub SaveData() Implements ISubSettingsForm.SaveData
        ' Captured before saving because the list item still carries the old name; for a rename of
        ' "Lobby" to "Front", the save finds the record by "Lobby" and the reload selects "Front".
        Dim nowSelectedProfileName = txtProfileName.Text.Trim()
        If lstReaderProfiles.SelectedItem Is Nothing Then
            'save nothing
        Else
            Dim sErr As String = ""
            ' Passing the list item's current name makes SaveReaderSettings update the existing
            ' record rather than look up the edited name.
            If Not SaveReaderSettings(CType(lstReaderProfiles.SelectedItem, ItemWithIDAndDataRow), lstReaderProfiles.SelectedItem.ToString(), Nothing, sErr) Then
                MsgBox("Error Saving Reader Profile- " + sErr)
            Else
                XPE_UpdateCachedVersionsResponse()
                ReloadProfiles(nowSelectedProfileName)
                LoadReaderProfile(CType(lstReaderProfiles.SelectedItem, ItemWithIDAndDataRow))
            End If

        End If
    End Sub

    Public Function GetForm() As Form Implements ISubSettingsForm.GetForm
        Return Me
    End Function

    ''' <summary>
    ''' Rebuilds the list from the database; the row whose name equals selectedName becomes the
    ''' selection and is loaded.
    ''' </summary>
    Private Sub ReloadProfiles(Optional selectedName As String = "Default")
        m_bFillingFields = True
        Dim oTable As DataTable = Nothing
        DBTableToDataTable("reader_profiles", oTable, " deleted_at IS NULL")
        lstReaderProfiles.Items.Clear()
        For Each oRow As DataRow In oTable.Rows
            ' A null name becomes "", and the item keeps the full DataRow so LoadReaderProfile can
            ' read settings without another query.
            Dim profile As ItemWithIDAndDataRow = New ItemWithIDAndDataRow(NullToString(oRow("name"), ""), CInt(oRow("id")), oRow)
            lstReaderProfiles.Items.Add(profile)
            If oRow("name") = selectedName Then
                ' Setting SelectedItem here raises SelectedIndexChanged, which returns because the
                ' flag is set, so the profile has to be loaded explicitly on the next line.
                lstReaderProfiles.SelectedItem = profile
                LoadReaderProfile(profile)
            End If
        Next
        m_bFillingFields = False
    End Sub

    ''' <summary>
    ''' Returns Nothing when no profile is selected.
    ''' </summary>
    Public Function getSelectedItem() As Object
        Return lstReaderProfiles.SelectedItem
    End Function

    Private Sub lstReaderProfiles_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstReaderProfiles.SelectedIndexChanged
        If (m_bFillingFields) Then
            Return
        End If
        Try
            Dim selectedItem = lstReaderProfiles.Items(lstReaderProfiles.SelectedIndex)
            m_selectedReaderProfile = selectedItem.ToString()
            ' Same lookup as in LoadData; a -1 index throws and is ignored.
            LoadReaderProfile(CType(selectedItem, ItemWithIDAndDataRow))
        Catch ex As Exception

        End Try
    End Sub

    Public Sub LoadReaderProfile(this_profile As ItemWithIDAndDataRow)
        m_bFillingFields = True
        ' The Default profile can be neither renamed nor deleted, so both controls are disabled
        ' for it.
        If this_profile.ToString() = "Default" Then
            btnDeleteProfile.Enabled = False
            txtProfileName.Enabled = False
        Else
            btnDeleteProfile.Enabled = True
            txtProfileName.Enabled = True
        End If
        Dim profile As DataRow = this_profile.DRData
        ' One model is built from the row and handed with the row to every sub-form, so all of
        ' them read the same snapshot.
        Dim model As ReaderProfileData = New ReaderProfileData(profile)
        m_bFillingFields = True
        txtProfileName.Text = model.name
        lblRdrProfileError.Visible = False
        frmSettings1.m_frmRdGeneral.LoadReaderProfile(profile, model)
        frmSettings1.m_frmRdAvailableFunctionalities.LoadReaderProfile(profile, model)
        frmSettings1.m_frmRdrValidations.LoadReaderProfile(profile, model)
        frmSettings1.m_frmRdBiometricSettings.LoadReaderProfile(profile, model)
        frmSettings1.m_frmRdMusters.LoadReaderProfile(profile, model)
        frmSettings1.m_frmRdBadgeSettings.LoadReaderProfile(profile, model)
        frmSettings1.m_frmRdCustomDisplay.LoadReaderProfile(profile, model)
        frmSettings1.m_frmRdGeneral.LoadReaderProfile(profile, model)
        frmSettings1.m_frmRdKioskSettings.LoadReaderProfile(profile, model)
        frmSettings1.m_frmRdPasswords.LoadReaderProfile(profile, model)
        frmSettings1.m_frmRdSmartcardSettings.LoadReaderProfile(profile, model)
        frmSettings1.m_frmRdVelocity.LoadReaderProfile(profile, model)
        frmSettings1.m_frmRdVisitors.LoadReaderProfile(profile, model)
        frmSettings1.m_frmReaderQuestions.LoadReaderProfile(profile, model)
        frmSettings1.m_frmRdDoors.LoadReaderProfile(profile, model)
        frmSettings1.m_frmRdValidationColors.LoadReaderProfile(profile, model)
        frmSettings1.m_frmPanicAlertSettings.LoadReaderProfile(profile, model)
        frmSettings1.m_frmRdLiveValidations.LoadReaderProfile(profile, model)
        m_bFillingFields = False
        ' Cleared after the sub-forms are filled so freshly loaded values do not count as unsaved
        ' edits.
        frmSettings1.m_bRecordDirty = False
    End Sub

    ''' <summary>
    ''' selectedItem supplies the base row, sNewProfileName finds the target record id, and sender
    ''' being the clone button switches the saved name to sNewProfileName.
    ''' </summary>
    Public Function SaveReaderSettings(selectedItem As ItemWithIDAndDataRow, sNewProfileName As String, Optional sender As Object = Nothing, Optional ByRef sErr As String = "") As Boolean
        Dim sqlCommand As DbCommand = Nothing
        Dim success As Boolean = False
        Dim profileDr As DataRow = selectedItem.DRData
        Dim readerProfile As ReaderProfileData = New ReaderProfileData(profileDr)
        ' Single quotes are doubled for the literal, so "Bob's" is queried as 'Bob''s'.
        Dim idOfRecord As Integer = ExecuteScalarQuery("SELECT id from reader_profiles where deleted_at is null and name = '" + Replace(sNewProfileName, "'", "''") + "'", "", Nothing, Nothing, "")
        Dim btn As Button = Nothing
        If Not sender Is Nothing Then
            btn = CType(sender, Button)
        End If

        Dim sTargetName As String = If(btn IsNot Nothing AndAlso btn.Name.ToLower() = "btncloneprofile", sNewProfileName, txtProfileName.Text.Trim())
        ' Only a save that targets the name "Default" is checked.
        If Not sTargetName = "Default" Then

        Else
            Dim defaultId As Integer = ExecuteScalarQuery("SELECT id from reader_profiles where deleted_at is null and name='Default'", "", Nothing, Nothing, "")
            ' For example, renaming profile id 5 to "Default" while Default has id 1 shows the
            ' error and returns False before anything is written.
            If profileDr("id") <> defaultId Then
                MsgBox(GetLocalizedResource("frmSettings_782_There_can_be_only_one_Default"), MsgBoxStyle.Critical, GetLocalizedResource("frmSettings_782_Error"))
                Return False
            End If
        End If

        Try
            ' Each sub-form writes its fields into readerProfile; sqlCommand is still Nothing
            ' here.
            frmSettings1.m_frmRdGeneral.SaveReaderProfile(sqlCommand, readerProfile)
            frmSettings1.m_frmRdValidationColors.SaveReaderProfile(sqlCommand, readerProfile)
            frmSettings1.m_frmRdBiometricSettings.SaveReaderProfile(sqlCommand, readerProfile)
            frmSettings1.m_frmRdAvailableFunctionalities.SaveReaderProfile(sqlCommand, readerProfile)
            frmSettings1.m_frmRdMusters.SaveReaderProfile(sqlCommand, readerProfile)
            frmSettings1.m_frmRdBadgeSettings.SaveReaderProfile(sqlCommand, readerProfile)
            frmSettings1.m_frmRdCustomDisplay.SaveReaderProfile(sqlCommand, readerProfile)
            frmSettings1.m_frmRdKioskSettings.SaveReaderProfile(sqlCommand, readerProfile)
            frmSettings1.m_frmRdPasswords.SaveReaderProfile(sqlCommand, readerProfile)
            frmSettings1.m_frmRdrValidations.SaveReaderProfile(sqlCommand, readerProfile)
            frmSettings1.m_frmRdSmartcardSettings.SaveReaderProfile(sqlCommand, readerProfile)
            frmSettings1.m_frmRdVelocity.SaveReaderProfile(sqlCommand, readerProfile)
            frmSettings1.m_frmRdVisitors.SaveReaderProfile(sqlCommand, readerProfile)
            frmSettings1.m_frmReaderQuestions.SaveReaderProfile(sqlCommand, readerProfile)
            frmSettings1.m_frmRdDoors.SaveReaderProfile(sqlCommand, readerProfile)
            frmSettings1.m_frmPanicAlertSettings.SaveReaderProfile(sqlCommand, readerProfile)
            frmSettings1.m_frmRdLiveValidations.SaveReaderProfile(sqlCommand, readerProfile)
            If btn IsNot Nothing AndAlso btn.Name.ToLower() = "btncloneprofile" Then
                readerProfile.name = sNewProfileName
            Else
                readerProfile.name = txtProfileName.Text.Trim()
            End If

            ' Serialization happens only after every sub-form has written, so json_settings
            ' reflects all of them.
            Dim serializedSettings = readerProfile.SerializedJsonSettings()
            readerProfile.json_settings = serializedSettings
            ' The id comes from the name lookup, not from the row, which is how a clone lands on
            ' its newly inserted record.
            readerProfile.id = idOfRecord
            success = modXPEFormHelpers.g_cXPEAPIServiceClient.UpdateOrCreateDataObject(readerProfile, sErr)
        Catch ex As Exception
            ' Exceptions from the sub-forms or the API call come back as False with their text in
            ' sErr.
            sErr = GetExceptionText(ex, 25)
            success = False
        End Try

        ' Runs only when the save succeeded.
        If success Then
            ' Clears the shared dirty state so a later DirtyCheck does not block on values that
            ' are already saved.
            frmSettings1.RecordIsNotDirty()
        End If
        Return success

    End Function


    Private Sub btnNewProfile_Click(sender As Object, e As EventArgs) Handles btnNewProfile.Click

        If frmSettings1.DirtyCheck() Then
            Return
        End If

        ' nameExists compares case-insensitively and returns a list index, not a database id.
        Dim existingId = nameExists("New Profile")
        If existingId <> -1 Then
            lblRdrProfileError.Text = "Profile 'New Profile' already exists. Please change its name to create a new profile."
            ' Selecting the item loads that profile, and loading hides lblRdrProfileError, so the
            ' label is shown only after the selection.
            lstReaderProfiles.SelectedItem = lstReaderProfiles.Items(existingId)
            lblRdrProfileError.Visible = True
            Exit Sub
        End If

        txtProfileName.Text = "New Profile"
        Dim sJsonSettings As String = ""
        Dim prf As ReaderProfileData = New ReaderProfileData()
        ' A fresh ReaderProfileData supplies the default settings for the new row.
        sJsonSettings = prf.SerializedJsonSettings()

        Dim params As List(Of DbParameter) = New List(Of DbParameter)
        params.Add(NewDbParameter("name", DbType.String, "New Profile", -1))
        params.Add(NewDbParameter("json_settings", DbType.String, sJsonSettings, -1))
        ExecuteNonQuery("INSERT INTO reader_profiles (name,json_settings, created_at, updated_at) VALUES (@name,@json_settings, NOW(), NOW())", params, "", Nothing, Nothing)
        lblRdrProfileError.Visible = False
        m_selectedReaderProfile = "New Profile"
        ' Reloading with "New Profile" selects the inserted row and fills the sub-forms from it.
        ReloadProfiles("New Profile")
    End Sub

    Private Sub btnDeleteProfile_Click(sender As Object, e As EventArgs) Handles btnDeleteProfile.Click
        If MsgBox(GetLocalizedResource("frmSettings_1672_This_will_permanently_delete_this_profile_are_you_sure"), MsgBoxStyle.YesNo, GetLocalizedResource("frmMain_6013_1_Please_Confirm")) = MsgBoxResult.No Then
            Return
        End If
        ' Looked up before deleting so orphaned readers can be pointed at Default.
        Dim defaultId As Integer = ExecuteScalarQuery("SELECT id from reader_profiles where deleted_at is null and name='Default'", "", Nothing, Nothing, "")
        Dim cmp As ItemWithIDAndDataRow = CType(lstReaderProfiles.Items(lstReaderProfiles.SelectedIndex), ItemWithIDAndDataRow)
        ' A soft delete: deleted_at is set and the row stays, so every query filtering on
        ' deleted_at IS NULL stops seeing it.
        Dim iRecsUpdated As Integer = ExecuteNonQuery("UPDATE reader_profiles SET updated_at=NOW(),deleted_at=NOW() where id=" & cmp.DRData("id"), "", Nothing, Nothing, 0)
        ' Only a negative count is treated as a failure; the reader update still runs afterwards.
        If iRecsUpdated < 0 Then
            MsgBox(GetLocalizedResource("frmSettings_1683_Error_deleting_profile"))
        End If
        iRecsUpdated = ExecuteNonQuery("UPDATE READERS set profile_id=" + CStr(defaultId) + ", updated_at=NOW() WHERE profile_id =" & cmp.DRData("id"), "", Nothing, Nothing, 0)
        If iRecsUpdated < 0 Then
            MsgBox(GetLocalizedResource("frmSettings_1688_Error_updating_readers"))
        ElseIf iRecsUpdated > 0 Then
            ' A positive count tells the user how many readers were moved to Default.
            MsgBox(CStr(iRecsUpdated) + GetLocalizedResource("frmSettings_1690__readers_had_profile_set_to_Default"))
        End If

        XPE_UpdateCachedVersionsResponse()
        ' With no argument the reload selects Default.
        ReloadProfiles()
    End Sub

    ''' <summary>
    ''' Returns the list index of the first item whose name matches case-insensitively, e.g. "new
    ''' profile" matches "New Profile"; returns -1 when none matches.
    ''' </summary>
    Private Function nameExists(newName As String) As Integer
        For Each item As ItemWithID In lstReaderProfiles.Items
            If newName.ToLower().Equals(item.Name.ToLower()) Then
                Return lstReaderProfiles.Items.IndexOf(item)
            End If
        Next

        Return -1
    End Function

    Private Sub btnCloneProfile_Click(sender As Object, e As EventArgs) Handles btnCloneProfile.Click
        If frmSettings1.DirtyCheck() Then
            Return
        End If

        Dim selectedItem As ItemWithIDAndDataRow = CType(lstReaderProfiles.SelectedItem, ItemWithIDAndDataRow)
        ' For example, cloning "Lobby" produces "Lobby Copy".
        Dim newName As String = selectedItem.Name + " Copy"

        Dim existingId = nameExists(newName.ToLower())
        If existingId <> -1 Then
            lblRdrProfileError.Text = "Copy of the selected profile already exists. Please change its name to create another copy."
            lstReaderProfiles.SelectedItem = lstReaderProfiles.Items(existingId)
            lblRdrProfileError.Visible = True
            Exit Sub
        End If

        txtProfileName.Text = newName
        lblRdrProfileError.Visible = False
        Dim sJsonSettings As String = ""
        Dim prf As ReaderProfileData = New ReaderProfileData()
        sJsonSettings = prf.SerializedJsonSettings()

        Dim params As List(Of DbParameter) = New List(Of DbParameter)
        params.Add(NewDbParameter("name", DbType.String, newName, -1))
        params.Add(NewDbParameter("json_settings", DbType.String, sJsonSettings, -1))
        ' Inserting a placeholder row first gives SaveReaderSettings a record to find by newName;
        ' its default JSON is then overwritten.
        ExecuteNonQuery("INSERT INTO reader_profiles (name,json_settings, created_at, updated_at) VALUES (@name,@json_settings, NOW(), NOW())", params, "", Nothing, Nothing)
        Dim errorString As String
        errorString = ""
        ' The settings come from the sub-forms, which currently show the selected profile. Passing
        ' the clone button as sender makes the save use newName rather than the text box.
        If Not SaveReaderSettings(selectedItem, newName, sender, errorString) Then
            MsgBox("Error Saving Reader Profile- " + errorString)
        Else
            XPE_UpdateCachedVersionsResponse()
            ReloadProfiles(newName)
        End If
    End Sub

    Private Sub txtProfileName_TextChanged(sender As Object, e As EventArgs) Handles txtProfileName.TextChanged
        ' Programmatic fills are ignored so that only user edits mark the record dirty.
        If Not m_bFillingFields Then RaiseEvent SetRecordDirty(True)
    End Sub


    Private Sub grpReaderProfiles_Enter(sender As Object, e As EventArgs) Handles grpReaderProfiles.Enter

    End Sub
End Class
