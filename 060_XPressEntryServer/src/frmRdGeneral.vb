' Edits the general section of a reader profile: LoadReaderProfile copies a ReaderProfileData into
' the form's controls, and SaveReaderProfile copies the controls back into the same object. While
' LoadReaderProfile runs, m_bFillingFields is set, so the change handlers do not raise
' SetRecordDirty for values filled in by code. The four byte-array fields keep each custom WAV
' sound in memory between loading, user selection and saving, where it is stored as Base64. The
' connection-status colour panels keep the chosen colour in ForeColor, and BackColor is only for
' display. The sound combos must be filled with their built-in items before stored sound IDs can
' select among them.
Imports System.IO
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports XPressEntryServer.modXPressEntryConstants

Public Class frmRdGeneral
    Implements ISubReaderProfileSettings

    ''' <summary>
    ''' True only while LoadReaderProfile fills controls; every change handler checks it, so setting
    ''' controls from code does not mark the record dirty.
    ''' </summary>
    Private m_bFillingFields As Boolean = False

    ''' <summary>
    ''' Every raise in this form passes True. The form never clears the dirty state itself.
    ''' </summary>
    Public Event SetRecordDirty(bDirty As Boolean) Implements ISubReaderProfileSettings.SetRecordDirty


    ''' <summary>
    ''' Raw WAV bytes for the "custom" entry (ID 0) of each sound combo. They are decoded on load,
    ''' replaced by loadCustomSound, played by PlayASoundPlease_Click and encoded again on save. A
    ''' field is Nothing when its stored text was not valid Base64.
    ''' </summary>
    Private baCustomAccessGrantedSound As Byte()
    Private baCustomAccessDeniedSound As Byte()
    Private baCustomUserNotFoundSound As Byte()
    Private baCustomExitGrantedSound As Byte()

    Public Sub SaveReaderProfile(ByVal updateCommand As System.Data.Common.DbCommand, ByRef profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.SaveReaderProfile


        Dim readerStartMode As ItemWithID

        ' The ID is the enum name without its "MODE_" prefix, so MODE_ENTRY is stored as "ENTRY".
        ' With nothing selected, which happens when no mode was offered, an empty string is
        ' stored.
        If cmbReaderStartupMode.SelectedItem IsNot Nothing Then
            readerStartMode = cmbReaderStartupMode.SelectedItem
            profileObj.startup_mode = readerStartMode.ID
        Else
            profileObj.startup_mode = ""
        End If

        ' Val reads only a leading number: "15" gives 15, "15 min" gives 15, and "abc" gives 0.
        ' The data update frequency on the next line is copied as raw text.
        profileObj.inactivity_time = Val(txtReaderInactiveMinutes.Text)
        profileObj.data_update_freq = txtReaderDataUpdateFreq.Text

        profileObj.enable_quitting = chkReaderEnableQuitting.Checked

        profileObj.allow_user_set_manway = chkReaderAllowManwaySetting.Checked
        profileObj.set_manway_from_tags = radReaderScanManways.Checked
        profileObj.soft_anti_passback_interval = nudSoftAntiPassbackInterval.Value
        profileObj.hard_anti_passback_interval = nudHardAntiPassbackInterval.Value

        profileObj.images_storage_location = txtImageStorageLocation.Text
        profileObj.culture_code = ItemWithID.GetComboIDValue(cboProfileCulture, "")
        profileObj.lock_device_after_minutes_not_connected_to_server = nudLockDeviceAfterMinutes.Value
        profileObj.reauthentication_time = nudReAuthHours.Value

        profileObj.notify_last_sync_mins = nudNotifyLastSyncMins.Value
        profileObj.disable_scan_mins = nudDisableScanMins.Value
        profileObj.wipe_handheld_mins = nudWipeHandheldMins.Value
        profileObj.activity_wipe_time = nudWipeActivityTime.Value

        profileObj.sync_device_time_to_server = chkSetXPIDToServerTime.Checked
        profileObj.device_time_sync_max_difference = nudMaxTimeDiffMS.Value

        profileObj.server_connection_check_time_interval = nudServerConnectionCheckTimeInterval.Value
        profileObj.server_offline_display_buffer_time = nudServerOfflineDisplayBufferTime.Value
        profileObj.use_custom_colors_for_server_connection_Status = chkUseCustomConnectionStatusColor.Checked
        ' ForeColor is read instead of BackColor because, with custom colours turned off,
        ' BackColor is cleared to Color.Empty while ForeColor still holds the last chosen colour.
        profileObj.server_connection_status_colors = BuildConnectionStatusColorsB64(pnlConnectedColor.ForeColor, pnlDisconnectedColor.ForeColor, pnlServerConnectionRetry.ForeColor)

        ' Joins the four combo IDs in a fixed order: granted;denied;user-not-found;exit. The
        ' defaults give "1;2;3;1", and "0" marks a custom sound. LoadReaderProfile splits the
        ' string using the same positions.
        profileObj.reader_validation_sounds = ItemWithID.GetComboIDValue(cboAccessGrantedSound, "") + ";" + ItemWithID.GetComboIDValue(cboAccessDeniedSound, "") + ";" + ItemWithID.GetComboIDValue(cboUserNotFoundSound, "") + ";" + ItemWithID.GetComboIDValue(cboExitGrantedSound, "")
        ' The custom bytes are written whatever the combo shows, so a custom sound loaded earlier
        ' stays stored even when its combo points to a built-in file.
        profileObj.custom_access_granted_sound = Base64EncodeWavFile(baCustomAccessGrantedSound)
        profileObj.custom_access_denied_sound = Base64EncodeWavFile(baCustomAccessDeniedSound)
        profileObj.custom_user_not_found_sound = Base64EncodeWavFile(baCustomUserNotFoundSound)
        profileObj.custom_exit_granted_sound = Base64EncodeWavFile(baCustomExitGrantedSound)

        profileObj.enable_validation_tts = chkEnableTTS.Checked
        profileObj.send_full_pictures = chkSendFullImages.Checked
        profileObj.keep_device_screen_on = chkKeepHandheldScreenAwake.Checked
        profileObj.send_only_sha256_credential = chkSendOnlySha256Credential.Checked
        profileObj.ignore_messages = chkIgnoreMessages.Checked
    End Sub

    ''' <summary>
    ''' Returns Nothing instead of throwing when the text is not valid Base64, so a damaged stored
    ''' sound loads as no custom sound; the byte overload of playSound skips Nothing.
    ''' </summary>
    Private Function Base64DecodeWavFile(sB64WavFile As String) As Byte()

        Dim baWavData As Byte()

        Try
            baWavData = Convert.FromBase64String(sB64WavFile)
        Catch ex As Exception
            baWavData = Nothing
        End Try
        Return baWavData
    End Function

    ''' <summary>
    ''' A Nothing or zero-length array gives "", and so does an encoding failure, so callers always
    ''' get a string.
    ''' </summary>
    Private Function Base64EncodeWavFile(baWavFile As Byte()) As String

        Dim sBase64File As String

        If (baWavFile Is Nothing OrElse baWavFile.Length = 0) Then
            Return ""
        End If

        sBase64File = ""
        Try
            sBase64File = Convert.ToBase64String(baWavFile)
        Catch ex As Exception
            sBase64File = ""
        End Try

        Return sBase64File
    End Function
    Public Sub LoadReaderProfile(ByVal drProfile As DataRow, ByVal profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.LoadReaderProfile

        ' Set before any control is touched, because nearly every assignment below raises a
        ' Changed event that would otherwise mark the record dirty.
        m_bFillingFields = True

        Dim bIsDirty As Boolean = False
        cmbReaderStartupMode.Items.Clear()

        'Culture Codes
        Dim lstCultureCodes As List(Of KeyValuePair(Of String, String)) = GetSupportedCultureNamesAndInfo()

        ' Refills the four sound combos with the built-in items and their default selections. This
        ' has to happen before the stored IDs are applied, because SetComboEntry picks among these
        ' items, and it leaves the defaults in place when the stored string is empty.
        btnResetReaderSounds_Click(Nothing, Nothing)

        cboProfileCulture.Items.Clear()
        For i = 0 To lstCultureCodes.Count - 1
            Dim kpPair As KeyValuePair(Of String, String) = lstCultureCodes(i)
            ' Each culture is shown by its value and identified by its key, and that key is what
            ' SaveReaderProfile stores as culture_code.
            cboProfileCulture.Items.Add(New ItemWithID(kpPair.Value, kpPair.Key))
        Next

        'StartUp Modes List
        For Each oEnum As StartupMode In [Enum].GetValues(GetType(StartupMode))
            ' The display name comes from a localized resource keyed by the enum name.
            ' MODE_SETTINGS is never offered, a blank name falls back to getNameFromEnum, and
            ' checkStartUpMode drops modes whose feature the profile disables.
            Dim Name As String = modXPEFormHelpers.GetLocalizedResource([Enum].GetName(GetType(StartupMode), oEnum))
            If oEnum = StartupMode.MODE_SETTINGS Then
                Continue For
            End If
            If String.IsNullOrEmpty(Name) Then
                Name = getNameFromEnum(oEnum.ToString)
            End If
            If checkStartUpMode(oEnum, profileObj) Then
                cmbReaderStartupMode.Items.Add(New ItemWithID(Name, oEnum.ToString.Replace("MODE_", "")))
            End If
        Next

        ' Setting Checked on the radios raises their CheckedChanged handlers, which ignore
        ' dirtiness here because m_bFillingFields is set.
        radReaderSelectManWayFromList.Checked = Not profileObj.set_manway_from_tags
        radReaderScanManways.Checked = profileObj.set_manway_from_tags
        txtReaderInactiveMinutes.Text = profileObj.inactivity_time
        txtReaderDataUpdateFreq.Text = profileObj.data_update_freq

        Dim readerStartMode As String = NullToString(profileObj.startup_mode, "")

        Dim cmbIndex As Integer

        'Let's find the item with the required ID
        For Each item As ItemWithID In cmbReaderStartupMode.Items
            ' Items are matched by IDs such as "ENTRY", the same form SaveReaderProfile writes.
            If item.ID = readerStartMode Then
                cmbReaderStartupMode.SelectedItem = item
                Exit For
            End If
        Next

        'First fix when the stored value doesn't exist in the list...
        If cmbReaderStartupMode.SelectedIndex < 0 AndAlso cmbReaderStartupMode.Items.Count > 0 Then
            ' When the stored mode is not offered, because its feature is off or nothing was
            ' stored, the first entry is chosen and the record is flagged dirty so that saving
            ' writes the substitute. With an empty list, nothing is selected and nothing is
            ' flagged.
            cmbReaderStartupMode.SelectedIndex = 0
            bIsDirty = True
        End If

        ' Passes on the stored value, not the substituted first entry.
        frmSettings1.m_frmReaderProfiles.m_readerStartUpPage = readerStartMode

        ' This assignment fires chkReaderAllowManwaySetting_CheckedChanged, which enables or
        ' disables the manway radios even during filling, because only the dirty flag is gated.
        chkReaderEnableQuitting.Checked = profileObj.enable_quitting
        chkReaderAllowManwaySetting.Checked = profileObj.allow_user_set_manway
        chkSetXPIDToServerTime.Checked = profileObj.sync_device_time_to_server
        nudMaxTimeDiffMS.Value = profileObj.device_time_sync_max_difference


        nudServerConnectionCheckTimeInterval.Value = profileObj.server_connection_check_time_interval
        nudServerOfflineDisplayBufferTime.Value = profileObj.server_offline_display_buffer_time

        nudSoftAntiPassbackInterval.Value = NullToInteger(profileObj.soft_anti_passback_interval, 0)
        nudHardAntiPassbackInterval.Value = NullToInteger(profileObj.hard_anti_passback_interval, 0)

        ' The culture falls back to index 0 when the stored code is not in the list. Unlike the
        ' startup mode, this fallback is not flagged dirty.
        cmbIndex = 0
        For i = 0 To cboProfileCulture.Items.Count - 1
            If CType(cboProfileCulture.Items(i), ItemWithID).ID = NullToString(profileObj.culture_code, "") Then
                cmbIndex = i
                Exit For
            End If
        Next
        cboProfileCulture.SelectedIndex = cmbIndex
        txtImageStorageLocation.Text = NullToString(profileObj.images_storage_location, "")

        Dim iVal As Integer = 0
        ' -1 is passed as the fallback, and any negative result is shown as 0 (for example, -1
        ' becomes 0). The fields below use the same clamp with 0 as their fallback.
        iVal = NullToInteger(profileObj.lock_device_after_minutes_not_connected_to_server, -1)
        nudLockDeviceAfterMinutes.Value = IIf(iVal >= 0, iVal, 0)

        iVal = NullToInteger(profileObj.reauthentication_time, -1)
        nudReAuthHours.Value = IIf(iVal >= 0, iVal, 0)

        iVal = NullToInteger(profileObj.notify_last_sync_mins, 0)
        nudNotifyLastSyncMins.Value = IIf(iVal >= 0, iVal, 0)

        iVal = NullToInteger(profileObj.disable_scan_mins, 0)
        nudDisableScanMins.Value = IIf(iVal >= 0, iVal, 0)

        iVal = NullToInteger(profileObj.wipe_handheld_mins, 0)
        nudWipeHandheldMins.Value = IIf(iVal >= 0, iVal, 0)

        iVal = NullToInteger(profileObj.activity_wipe_time, 0)
        nudWipeActivityTime.Value = IIf(iVal >= 0, iVal, 0)


        Dim sSounds As String = profileObj.reader_validation_sounds

        ' Parts are applied by position. "1;2;3" sets three combos and leaves exit at its default,
        ' "0;2;3;1" selects custom for access granted, and fewer than three parts leave all four
        ' at their defaults.
        If Not String.IsNullOrEmpty(sSounds) Then
            Dim saSounds As String() = sSounds.Split(";"c)
            If saSounds.Length > 2 Then
                ItemWithID.SetComboEntry(cboAccessGrantedSound, CInt(saSounds(0)), False)
                ItemWithID.SetComboEntry(cboAccessDeniedSound, CInt(saSounds(1)), False)
                ItemWithID.SetComboEntry(cboUserNotFoundSound, CInt(saSounds(2)), False)
            End If
            If saSounds.Length > 3 Then
                ItemWithID.SetComboEntry(cboExitGrantedSound, CInt(saSounds(3)), False)
            End If
        End If
        ' The custom sounds are decoded even when their combo points to a built-in file, so
        ' switching a combo to custom can play them without reloading.
        baCustomAccessGrantedSound = Base64DecodeWavFile(NullToString(profileObj.custom_access_granted_sound, ""))
        baCustomAccessDeniedSound = Base64DecodeWavFile(NullToString(profileObj.custom_access_denied_sound, ""))
        baCustomUserNotFoundSound = Base64DecodeWavFile(NullToString(profileObj.custom_user_not_found_sound, ""))
        baCustomExitGrantedSound = Base64DecodeWavFile(NullToString(profileObj.custom_exit_granted_sound, ""))

        chkEnableTTS.Checked = NullToBoolean(profileObj.enable_validation_tts)
        chkSendFullImages.Checked = profileObj.send_full_pictures
        chkKeepHandheldScreenAwake.Checked = profileObj.keep_device_screen_on
        chkSendOnlySha256Credential.Checked = profileObj.send_only_sha256_credential

        ' Loads the colours and the custom-colour checkbox, then sets the panel enable state; see
        ' loadConnectionStatusColors.
        loadConnectionStatusColors(profileObj)

        ' Inactivity minutes are greyed out when the profile disables login, but SaveReaderProfile
        ' still writes their value.
        txtReaderInactiveMinutes.Enabled = Not profileObj.disable_login
        lblReaderInactiveMinutes.Enabled = Not profileObj.disable_login
        chkIgnoreMessages.Checked = profileObj.ignore_messages

        m_bFillingFields = False

        ' Raised only after m_bFillingFields is cleared, and only for the startup-mode
        ' substitution above.
        If bIsDirty Then
            RaiseEvent SetRecordDirty(bIsDirty)
        End If
    End Sub

    Private Function getNameFromEnum(ByVal EnumValue As String) As String
        ' "MODE_AUTO_ENTRY_EXIT" becomes "_AUTO_ENTRY_EXIT", then " AUTO ENTRY EXIT", then "AUTO
        ' ENTRY EXIT" after Trim.
        Return EnumValue.Replace("MODE", "").Replace("_", " ").Trim
    End Function

    Private Function checkStartUpMode(value As Integer, profileObj As ReaderProfileData) As Boolean
        ' Starts as allowed, and any disabled feature that matches the value turns it off. Modes
        ' not named below are always allowed; for example, with enable_entry_exit False,
        ' MODE_ENTRY and MODE_EXIT return False, while MODE_MUSTER depends only on enable_musters.
        Dim enumCheck As Boolean = True
        If Not profileObj.enable_entry_exit Then
            If value = StartupMode.MODE_ENTRY Or value = StartupMode.MODE_EXIT Then
                enumCheck = False
            End If
        End If
        If Not profileObj.enable_auto_entry_exit Then
            If value = StartupMode.MODE_AUTO_ENTRY_EXIT Then
                enumCheck = False
            End If
        End If
        If Not profileObj.enable_enrollment Then
            If value = StartupMode.MODE_ENROLLMENT Then
                enumCheck = False
            End If
        End If
        If Not profileObj.enable_musters Then
            If value = StartupMode.MODE_MUSTER Then
                enumCheck = False
            End If
        End If
        If Not profileObj.enable_verification Then
            If value = StartupMode.MODE_VERIFICATION Then
                enumCheck = False
            End If
        End If
        If Not profileObj.enable_events Then
            If value = StartupMode.MODE_EVENTS Then
                enumCheck = False
            End If
        End If
        If Not profileObj.freedom_access Then
            ' freedom_access gates both freedom entry and freedom exit.
            If value = StartupMode.MODE_FREEDOM_ENTRY Or value = StartupMode.MODE_FREEDOM_EXIT Then
                enumCheck = False
            End If
        End If
        If Not profileObj.enable_multi_user_entry_exit Then
            If value = StartupMode.MODE_MULTI_USER Then
                enumCheck = False
            End If
        End If
        If Not profileObj.enable_entry_exit_item Then
            If value = StartupMode.MODE_ENTRY_EXIT_ITEM Then
                enumCheck = False
            End If
        End If
        If Not profileObj.enable_live_validation Then
            If value = StartupMode.MODE_LIVE_VALIDATION Then
                enumCheck = False
            End If
        End If
        Return enumCheck
    End Function


    Private Sub chkReaderAllowManwaySetting_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkReaderAllowManwaySetting.CheckedChanged
        If Not m_bFillingFields Then
            RaiseEvent SetRecordDirty(True)
        End If
        ' The two manway radios can be changed only while users are allowed to set the manway, and
        ' their values are still saved when disabled.
        If chkReaderAllowManwaySetting.Checked = True Then
            radReaderSelectManWayFromList.Enabled = True
            radReaderScanManways.Enabled = True
        Else
            radReaderSelectManWayFromList.Enabled = False
            radReaderScanManways.Enabled = False
        End If
    End Sub

    Private Sub radReaderSelectManWayFromList_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radReaderSelectManWayFromList.CheckedChanged
        If Not m_bFillingFields Then
            RaiseEvent SetRecordDirty(True)
        End If
    End Sub

    Private Sub radReaderScanManways_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radReaderScanManways.CheckedChanged
        If Not m_bFillingFields Then
            RaiseEvent SetRecordDirty(True)
        End If
    End Sub

    ''' <summary>
    ''' One handler serves most edit controls. The sound combos are also handled by
    ''' SelectCustomSound_Selected, so picking "custom" both marks the record dirty and opens the
    ''' file dialog.
    ''' </summary>
    Private Sub SettingsChanged(sender As Object, e As EventArgs) Handles txtReaderInactiveMinutes.TextChanged, txtReaderDataUpdateFreq.TextChanged, nudSoftAntiPassbackInterval.ValueChanged, cboExitGrantedSound.SelectedIndexChanged, cboAccessGrantedSound.SelectedIndexChanged, cboAccessDeniedSound.SelectedIndexChanged, cboUserNotFoundSound.SelectedIndexChanged, cmbReaderStartupMode.SelectedIndexChanged, chkReaderEnableQuitting.CheckedChanged, nudLockDeviceAfterMinutes.ValueChanged, chkSetXPIDToServerTime.CheckedChanged, nudMaxTimeDiffMS.ValueChanged, nudReAuthHours.ValueChanged, nudDisableScanMins.ValueChanged, nudWipeHandheldMins.ValueChanged, nudNotifyLastSyncMins.ValueChanged, nudServerConnectionCheckTimeInterval.ValueChanged, nudServerOfflineDisplayBufferTime.ValueChanged, chkSendFullImages.CheckedChanged, chkKeepHandheldScreenAwake.CheckedChanged, chkSendOnlySha256Credential.CheckedChanged, chkIgnoreMessages.CheckedChanged, nudWipeActivityTime.ValueChanged, nudHardAntiPassbackInterval.ValueChanged
        If Not m_bFillingFields Then
            RaiseEvent SetRecordDirty(True)
        End If
    End Sub

    Private Sub btnImageStorageLocationSDCard_Click(sender As Object, e As EventArgs) Handles btnImageStorageLocationSDCard.Click
        txtImageStorageLocation.Text = "\SD Storage Card\XPressEntry\"
    End Sub

    Private Sub SetReaderSoundKeys(ByRef cbo As ComboBox, indexToSelect As Integer)
        ' IDs 1 to 3 are built-in WAV files found by their Name in the application's sounds
        ' folder, and ID 0 is custom. indexToSelect is a position, not an ID: index 1 selects
        ' failure.wav, whose ID is 2.
        cbo.Items.Add(New ItemWithID("success.wav", 1))
        cbo.Items.Add(New ItemWithID("failure.wav", 2))
        cbo.Items.Add(New ItemWithID("error.wav", 3))
        cbo.Items.Add(New ItemWithID("custom", 0))
        cbo.ValueMember = "ID"
        cbo.DisplayMember = "Name"
        cbo.SelectedIndex = indexToSelect
    End Sub


    Private Sub playSound(FileName As String)
        ' Plays only an existing file and blocks the UI thread until playback ends, because of
        ' WaitToComplete.
        If File.Exists(FileName) Then
            My.Computer.Audio.Play(FileName, AudioPlayMode.WaitToComplete)
        End If
    End Sub

    Private Sub playSound(baFileData As Byte())
        If baFileData IsNot Nothing Then
            ' Errors from data that cannot be played are ignored, so a bad custom sound simply
            ' stays silent.
            Try
                My.Computer.Audio.Play(baFileData, AudioPlayMode.WaitToComplete)
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub PlayASoundPlease_Click(sender As Object, e As EventArgs) Handles btnUserNotFoundSound.Click, btnExitGrantedSound.Click, btnAccessGrantedSound.Click, btnAccessDeniedSound.Click
        ' Finds the matching combo by name, turning btnAccessGrantedSound into
        ' cboAccessGrantedSound, and searches child containers. Nothing plays unless exactly one
        ' ComboBox is found.
        Dim cont() As Control = Me.Controls.Find(sender.name.ToString.Replace("btn", "cbo"), True)
        If Not cont Is Nothing AndAlso cont.Length = 1 AndAlso TypeOf cont(0) Is ComboBox Then
            Dim cbo As ComboBox = CType(cont(0), ComboBox)
            Dim selectedSound As ItemWithID = CType(cbo.SelectedItem, ItemWithID)
            If selectedSound IsNot Nothing Then
                ' ID 0 plays the in-memory custom bytes that belong to the clicked button. Other
                ' IDs build a file path such as GetAppPath() + "sounds\success.wav".
                If selectedSound.ID = "0" Then
                    If sender Is btnAccessGrantedSound Then
                        playSound(baCustomAccessGrantedSound)
                    ElseIf sender Is btnAccessDeniedSound Then
                        playSound(baCustomAccessDeniedSound)
                    ElseIf sender Is btnUserNotFoundSound Then
                        playSound(baCustomUserNotFoundSound)
                    ElseIf sender Is btnExitGrantedSound Then
                        playSound(baCustomExitGrantedSound)
                    End If
                Else
                    Dim soundToPlay As String = GetAppPath() + "sounds\" + selectedSound.Name
                    playSound(soundToPlay)
                End If
            End If
        End If
    End Sub

    Private Sub loadCustomSound(ByRef ba As Byte())
        ' ba is ByRef, so assigning to it replaces the caller's field. The chosen file is played
        ' once as a check, and only when playback succeeds do its bytes replace the old ones; a
        ' cancelled dialog or an error keeps the previous sound.
        If ofdLoadFile.ShowDialog = Windows.Forms.DialogResult.OK AndAlso File.Exists(ofdLoadFile.FileName) Then
            Try
                Dim baNew As Byte() = File.ReadAllBytes(ofdLoadFile.FileName)
                My.Computer.Audio.Play(baNew, AudioPlayMode.WaitToComplete)
                ba = baNew
            Catch ex As Exception
                MsgBox("Error Playing Sound: " + GetExceptionText(ex, 25))
            End Try
        End If
    End Sub
    Private Sub SelectCustomSound_Selected(sender As Object, e As EventArgs) Handles cboUserNotFoundSound.SelectedIndexChanged, cboAccessGrantedSound.SelectedIndexChanged, cboAccessDeniedSound.SelectedIndexChanged, cboExitGrantedSound.SelectedIndexChanged
        ' Skipped while filling, so loading a profile whose sound is custom does not pop up a file
        ' dialog. The dialog opens only when the selection changes to custom.
        If Not m_bFillingFields Then
            Dim selectedSound As ItemWithID = sender.SelectedItem
            If selectedSound IsNot Nothing AndAlso selectedSound.ID = 0 Then
                If sender Is cboAccessGrantedSound Then
                    loadCustomSound(baCustomAccessGrantedSound)
                ElseIf sender Is cboAccessDeniedSound Then
                    loadCustomSound(baCustomAccessDeniedSound)
                ElseIf sender Is cboUserNotFoundSound Then
                    loadCustomSound(baCustomUserNotFoundSound)
                ElseIf sender Is cboExitGrantedSound Then
                    loadCustomSound(baCustomExitGrantedSound)
                End If
            End If
        End If
    End Sub

    Private Sub btnResetReaderSounds_Click(sender As Object, e As EventArgs) Handles btnResetReaderSounds.Click
        ' Rebuilds the items and the default selections: success.wav for access granted and exit
        ' granted, failure.wav for denied and error.wav for user not found. The custom byte arrays
        ' are left untouched.
        cboAccessGrantedSound.Items.Clear()
        cboAccessDeniedSound.Items.Clear()
        cboUserNotFoundSound.Items.Clear()
        cboExitGrantedSound.Items.Clear()
        SetReaderSoundKeys(cboAccessGrantedSound, 0)
        SetReaderSoundKeys(cboExitGrantedSound, 0)
        SetReaderSoundKeys(cboAccessDeniedSound, 1)
        SetReaderSoundKeys(cboUserNotFoundSound, 2)
    End Sub

    Private Sub Label11_Click(sender As Object, e As EventArgs) Handles Label11.Click

    End Sub

    Private Sub pnl_Click(sender As Object, e As EventArgs) Handles pnlConnectedColor.Click, pnlDisconnectedColor.Click, pnlServerConnectionRetry.Click
        Dim cDialog As New ColorDialog
        Dim pnl As Panel = CType(sender, Panel)
        ' The dialog starts at the panel's current colour. Transparent is replaced by White, and
        ' both colours are set so that ForeColor, which is what gets saved, matches the display.
        cDialog.Color = pnl.BackColor
        If cDialog.ShowDialog() = DialogResult.OK Then
            pnl.BackColor = IIf(cDialog.Color = Color.Transparent, Color.White, cDialog.Color)
            pnl.ForeColor = IIf(cDialog.Color = Color.Transparent, Color.White, cDialog.Color)
            If Not m_bFillingFields Then
                RaiseEvent SetRecordDirty(True)
            End If
        End If
    End Sub

    Private Sub btnConnectionStatusColorReset_Click(sender As Object, e As EventArgs) Handles btnResetConnected.Click, btnResetDisconnected.Click, btnResetServerConnectionRetry.Click
        Dim btn As Button = CType(sender, Button)
        ' Restores the default constant to both colours of the panel that belongs to the clicked
        ' reset button.
        If btn Is btnResetConnected Then
            pnlConnectedColor.BackColor = DEFAULT_COLOR_CONNECTED_SERVER
            pnlConnectedColor.ForeColor = DEFAULT_COLOR_CONNECTED_SERVER
        ElseIf btn Is btnResetServerConnectionRetry Then
            pnlServerConnectionRetry.BackColor = DEFAULT_COLOR_SERVER_CONNECTION_RETRY
            pnlServerConnectionRetry.ForeColor = DEFAULT_COLOR_SERVER_CONNECTION_RETRY
        ElseIf btn Is btnResetDisconnected Then
            pnlDisconnectedColor.BackColor = DEFAULT_COLOR_DISCONNECTED_SERVER
            pnlDisconnectedColor.ForeColor = DEFAULT_COLOR_DISCONNECTED_SERVER
        End If
        If Not m_bFillingFields Then
            RaiseEvent SetRecordDirty(True)
        End If
    End Sub

    Private Sub chkUseCustomConnectionStatusColor_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseCustomConnectionStatusColor.CheckedChanged
        If Not m_bFillingFields Then
            RaiseEvent SetRecordDirty(True)
            ' True is passed only for user toggles, so that turning custom colours on restores the
            ' displayed colours from ForeColor. During loading, loadConnectionStatusColors calls
            ' the method itself.
            enableDisableConnectionStatusWidgtes(True)
        End If
        Return
    End Sub

    Private Sub loadConnectionStatusColors(profileObj As ReaderProfileData)
        Dim clrConnected As Color, clrDisconnected As Color, clrRetry As Color
        ' The parsed colours go into both BackColor and ForeColor before the checkbox and enable
        ' state are applied. This order lets the disabled branch move them into ForeColor before
        ' it clears BackColor.
        ParseConnectionStatusColors(NullToString(profileObj.server_connection_status_colors, ""), clrConnected, clrDisconnected, clrRetry)
        pnlConnectedColor.BackColor = clrConnected
        pnlDisconnectedColor.BackColor = clrDisconnected
        pnlServerConnectionRetry.BackColor = clrRetry
        pnlConnectedColor.ForeColor = clrConnected
        pnlDisconnectedColor.ForeColor = clrDisconnected
        pnlServerConnectionRetry.ForeColor = clrRetry
        chkUseCustomConnectionStatusColor.Checked = profileObj.use_custom_colors_for_server_connection_Status
        enableDisableConnectionStatusWidgtes()
    End Sub

    Private Sub enableDisableConnectionStatusWidgtes(Optional isCheckedChanged As Boolean = False)
        ' When enabled, the widgets are switched on, and on a user toggle the display colour is
        ' restored from ForeColor. When disabled, the current BackColor is first kept in ForeColor
        ' and then cleared to Color.Empty, so the colour survives for saving and for re-enabling.
        If chkUseCustomConnectionStatusColor.Checked Then
            pnlConnectedColor.Enabled = True
            pnlDisconnectedColor.Enabled = True
            pnlServerConnectionRetry.Enabled = True
            btnResetConnected.Enabled = True
            btnResetDisconnected.Enabled = True
            btnResetServerConnectionRetry.Enabled = True
            lblConnectedColor.Enabled = True
            lblDisconnectedColor.Enabled = True
            lblConnectionRetryingColor.Enabled = True
            If isCheckedChanged Then
                pnlConnectedColor.BackColor = pnlConnectedColor.ForeColor
                pnlDisconnectedColor.BackColor = pnlDisconnectedColor.ForeColor
                pnlServerConnectionRetry.BackColor = pnlServerConnectionRetry.ForeColor
            End If
        Else
            pnlConnectedColor.Enabled = False
            pnlDisconnectedColor.Enabled = False
            pnlServerConnectionRetry.Enabled = False
            btnResetConnected.Enabled = False
            btnResetDisconnected.Enabled = False
            btnResetServerConnectionRetry.Enabled = False
            lblConnectedColor.Enabled = False
            lblDisconnectedColor.Enabled = False
            lblConnectionRetryingColor.Enabled = False
            pnlConnectedColor.ForeColor = pnlConnectedColor.BackColor
            pnlDisconnectedColor.ForeColor = pnlDisconnectedColor.BackColor
            pnlServerConnectionRetry.ForeColor = pnlServerConnectionRetry.BackColor
            pnlConnectedColor.BackColor = Color.Empty
            pnlDisconnectedColor.BackColor = Color.Empty
            pnlServerConnectionRetry.BackColor = Color.Empty
        End If

    End Sub

End Class
