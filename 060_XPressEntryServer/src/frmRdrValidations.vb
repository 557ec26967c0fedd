' Edits the validation portion of a reader profile in a settings panel and keeps a
' semicolon-separated verification string, its plain-language explanation and the enabled or
' visible state of related controls in step with the checkboxes. LoadReaderProfile fills the
' controls from a ReaderProfileData while m_bFillingFields is set, reading each checkbox from
' tokens in verification_methods and the access-count options from a JSON string. User edits go
' through change handlers that raise SetRecordDirty and call BuildVerificationText, which rebuilds
' the string and explanations from the current checkboxes. SaveReaderProfile rebuilds the string
' once more and writes it and the remaining settings back, serializing the access-count options to
' JSON. BuildVerificationText also adds or removes the biometric settings node in frmSettings1's
' tree, depending on whether biometrics are enabled or fingerprints are selected.
Imports Ralvaria.Models
Imports Ralvaria.Forms
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports Ralvaria.DatabaseSync
Imports Newtonsoft.Json
Imports modXPEFormHelpers = XPressEntryServer.modXPEFormHelpers

Public Class frmRdrValidations
    Implements ISubReaderProfileSettings
    ''' <summary>
    ''' Raised with True only by the change handlers, and only while m_bFillingFields is False, so
    ''' loading a profile never marks the record as changed.
    ''' </summary>
    Public Event SetRecordDirty(bDirty As Boolean) Implements ISubReaderProfileSettings.SetRecordDirty

    ''' <summary>
    ''' True for the whole of LoadReaderProfile, so that the Checked and Value assignments made
    ''' while loading do not raise SetRecordDirty or start a rebuild before every control holds its
    ''' loaded value.
    ''' </summary>
    Private m_bFillingFields As Boolean = False

    ''' <summary>
    ''' Copies the current control state into profileObj. The verification string is rebuilt first
    ''' so that it matches the checkboxes even if no change handler has run since the last load.
    ''' </summary>
    Public Sub SaveReaderProfile(updateCommand As Common.DbCommand, ByRef profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.SaveReaderProfile
        BuildVerificationText()
        ' Replacing commas makes the stored list semicolon-separated throughout, which is the
        ' separator that LoadReaderProfile and BuildVerificationText both expect.
        profileObj.verification_methods = txtReaderVerificationMethods.Text.Replace(",", ";")
        profileObj.event_duration_hours = Convert.ToInt32(nudEventHours.Value)
        profileObj.event_error_message = txtEventErrorMessage.Text

        ' In VB, comparing a String with Nothing using = is also True for an empty string, so an
        ' empty selection is stored as an empty check_date_field.
        If cboNextCheckField.Text = Nothing Then
            profileObj.check_date_field = ""
        Else
            profileObj.check_date_field = cboNextCheckField.Text
        End If

        profileObj.check_date_message = txtNextCheckWarningMessage.Text
        profileObj.anti_passback_enabled = chkEnableAntiPassback.Checked
        profileObj.anti_passback_ignore_exit = chkIgnoreAntiPassbackExit.Checked
        profileObj.lookup_user_by_badge_and_facility = chkLookupFacilityCode.Checked
        profileObj.soft_anti_passback_enabled = chkEnableSoftAntiPassback.Checked
        profileObj.enable_random_challenge = chkRandomChallenge.Checked
        profileObj.random_challenge_pct = Convert.ToInt32(nudChallangePct.Value)
        ' The access-count options are stored as one JSON object in a single profile field rather
        ' than as separate fields.
        profileObj.user_access_count_validation_settings = BuildAccessCountValidationSettingsJson()
    End Sub

    ''' <summary>
    ''' Fills every control from profileObj. The order matters: the combo lists must be filled
    ''' before the values that select items in them, and BuildVerificationText must run before
    ''' m_bFillingFields is cleared.
    ''' </summary>
    Public Sub LoadReaderProfile(drProfile As DataRow, profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.LoadReaderProfile
        m_bFillingFields = True
        ' Fills cboNextCheckField with the user-defined field names, which must be in place before
        ' FindStringExact looks up the stored check_date_field further down.
        Call LoadUserFields()
        ' Clearing first stops items from being duplicated when another profile is loaded into the
        ' same panel.
        cboAccessCountValidationType.Items.Clear()
        ' Each PolyTable value becomes one item that shows the localized name, or the enum name
        ' when no resource exists, and carries CStr of the value, the numeric text, as its ID.
        ' BuildAccessCountValidationSettingsJson stores that ID and
        ' LoadAccessCountValidationSettings matches it again.
        For Each accessType As modXPressEntryConstants.PolyTable In System.Enum.GetValues(GetType(modXPressEntryConstants.PolyTable))
            Dim sLocalizedName = modXPEFormHelpers.GetLocalizedResource(System.Enum.GetName(GetType(modXPressEntryConstants.PolyTable), accessType))
            If String.IsNullOrEmpty(sLocalizedName) Then
                sLocalizedName = accessType.ToString()
            End If
            cboAccessCountValidationType.Items.Add(New ItemWithID(sLocalizedName, CStr(accessType)))
        Next
        txtReaderVerificationMethods.Text = profileObj.verification_methods

        ' Each flag is found by substring search in the loaded string, so the text of a new token
        ' must not appear inside any existing token, or both checkboxes will be set.
        chkValidationMethodsZones.Checked = txtReaderVerificationMethods.Text.Contains("zones")
        chkValidationMethodsTimes.Checked = txtReaderVerificationMethods.Text.Contains("times")
        chkValidationMethodsTimeWarnings.Checked = txtReaderVerificationMethods.Text.Contains("time_warnings")
        chkValidationMethodsReaders.Checked = txtReaderVerificationMethods.Text.Contains("readers")
        chkValidationMethodsDoorReaders.Checked = txtReaderVerificationMethods.Text.Contains("door_reader")
        chkValidationMethodsFingerprints.Checked = txtReaderVerificationMethods.Text.Contains("fingerprints")
        chkValidationMethodsFpRequired.Checked = txtReaderVerificationMethods.Text.Contains("fp_not_optional")
        chkValidationMethodsIris.Checked = txtReaderVerificationMethods.Text.Contains("iris_check")
        ' The Iris-required flag is inverted: it is stored as the absence of ir_optional. A string
        ' with iris_check and no ir_optional therefore loads with Required checked.
        chkValidationMethodsIrisRequired.Checked = Not txtReaderVerificationMethods.Text.Contains("ir_optional")
        chkValidationMethodsFacilityCodes.Checked = txtReaderVerificationMethods.Text.Contains("facility_codes")
        chkValidationMethodsEventAntiPassback.Checked = txtReaderVerificationMethods.Text.Contains("events")
        chkValidationMethodsHolidays.Checked = txtReaderVerificationMethods.Text.Contains("holidays")
        chkNextCheckDate.Checked = txtReaderVerificationMethods.Text.Contains("check_date")

        chkValidationMethodsPIN.Checked = txtReaderVerificationMethods.Text.Contains("pin_check")
        chkValidationMethodsPINRequired.Checked = txtReaderVerificationMethods.Text.Contains("pin_not_optional")
        chkValidationMethodsPINUsesReaderSetting.Checked = txtReaderVerificationMethods.Text.Contains("pin_uses_reader_setting")
        chkValidationMethodsUserStartEndDate.Checked = txtReaderVerificationMethods.Text.Contains("user_start_end_date")
        chkValidationMethodsUserStartEndTimes.Checked = txtReaderVerificationMethods.Text.Contains("user_start_end_time")
        ' Start and end times are only editable when start and end dates are checked, matching the
        ' rule in chkValidationMethodsUserStartEndDates_checkedChanged.
        chkValidationMethodsUserStartEndTimes.Enabled = chkValidationMethodsUserStartEndDate.Checked
        chkValidationMethodsBadgeActivationExpirationDate.Checked = txtReaderVerificationMethods.Text.Contains("badge_activation_expiration_date")
        chkGroupUsersActExp.Checked = txtReaderVerificationMethods.Text.Contains("group_user_expiration_date")

        chkRandomChallenge.Checked = profileObj.enable_random_challenge
        ' Clamped to the control's Minimum and Maximum because assigning an out-of-range Value to
        ' a NumericUpDown throws. For example, a stored value above Maximum loads as Maximum.
        nudChallangePct.Value = Math.Min(nudChallangePct.Maximum, Math.Max(nudChallangePct.Minimum, CDec(profileObj.random_challenge_pct)))

        nudEventHours.Value = profileObj.event_duration_hours
        txtEventErrorMessage.Text = profileObj.event_error_message

        ' FindStringExact does a case-insensitive whole-text match and returns -1 when nothing
        ' matches, which clears the selection. The stored value is the full item text built in
        ' LoadUserFields.
        cboNextCheckField.SelectedIndex = cboNextCheckField.FindStringExact(profileObj.check_date_field)
        txtNextCheckWarningMessage.Text = profileObj.check_date_message
        chkEnableAntiPassback.Checked = profileObj.anti_passback_enabled
        chkIgnoreAntiPassbackExit.Checked = profileObj.anti_passback_ignore_exit
        chkLookupFacilityCode.Checked = profileObj.lookup_user_by_badge_and_facility
        chkEnableSoftAntiPassback.Checked = profileObj.soft_anti_passback_enabled

        ' The enable states here repeat what the individual CheckedChanged handlers set. Those
        ' handlers run only when a Checked value actually changes, so a checkbox that already held
        ' its loaded value would otherwise keep a stale enabled state.
        chkGroupUsersActExp.Enabled = (chkValidationMethodsDoorReaders.Checked OrElse chkValidationMethodsReaders.Checked OrElse chkValidationMethodsZones.Checked)

        nudChallangePct.Enabled = chkRandomChallenge.Checked
        chkValidationMethodsPINRequired.Enabled = chkValidationMethodsPIN.Checked
        chkValidationMethodsPINUsesReaderSetting.Enabled = chkValidationMethodsPIN.Checked
        chkValidationMethodsIrisRequired.Enabled = chkValidationMethodsIris.Checked
        chkValidationMethodsFpRequired.Enabled = chkValidationMethodsFingerprints.Checked

        ' Runs after cboAccessCountValidationType has been filled, because the settings select an
        ' item in it by ID.
        Call LoadAccessCountValidationSettings(profileObj)

        ' Recovers the facility-code list from the text in parentheses. For
        ' "zones;facility_codes(12;34);events", the match is "(12;34)" and the trimmed result is
        ' "12;34". A string without both parentheses clears the box.
        If txtReaderVerificationMethods.Text.Contains("(") AndAlso txtReaderVerificationMethods.Text.Contains(")") Then
            Dim FacilityCodeNummbers As String = ""
            Dim regexFacilityCodes As New Regex("\(([^\]]*)\)")
            Dim matchFacilityCodes As Match = regexFacilityCodes.Match(txtReaderVerificationMethods.Text)
            If matchFacilityCodes.Success Then
                FacilityCodeNummbers = (matchFacilityCodes.Value).TrimStart("("c).TrimEnd(")"c)
            End If
            txtValidationFacilityCodes.Text = FacilityCodeNummbers
        Else
            txtValidationFacilityCodes.Text = ""
        End If
        ' Normalizes the string and explanation label from the checkboxes just loaded. Any Checked
        ' changes it makes, such as unchecking time warnings when times is off, happen while the
        ' flag is still set, so no dirty event follows.
        Call BuildVerificationText()
        m_bFillingFields = False
    End Sub

    ''' <summary>
    ''' Shared handler for every control that affects the verification string. It passes sender on
    ''' so BuildVerificationText can tell which checkbox the user toggled.
    ''' </summary>
    Private Sub chkVerificaionMethods_CheckedChanged(sender As Object, e As EventArgs) Handles chkValidationMethodsTimes.CheckedChanged,
                                                                                               chkValidationMethodsZones.CheckedChanged,
                                                                                               chkValidationMethodsTimeWarnings.CheckedChanged,
                                                                                               chkValidationMethodsFingerprints.CheckedChanged,
                                                                                               chkValidationMethodsFacilityCodes.CheckedChanged,
                                                                                               chkValidationMethodsIris.CheckedChanged,
                                                                                               chkValidationMethodsEventAntiPassback.CheckedChanged,
                                                                                               chkValidationMethodsHolidays.CheckedChanged,
                                                                                               chkNextCheckDate.CheckedChanged,
                                                                                               chkValidationMethodsPINRequired.CheckedChanged,
                                                                                               chkValidationMethodsPINUsesReaderSetting.CheckedChanged,
                                                                                               chkValidationMethodsIrisRequired.CheckedChanged,
                                                                                               chkValidationMethodsFpRequired.CheckedChanged,
                                                                                               chkValidationMethodsPIN.CheckedChanged,
                                                                                               chkValidationMethodsUserStartEndDate.CheckedChanged,
                                                                                               chkValidationMethodsReaders.CheckedChanged,
                                                                                               chkValidationMethodsDoorReaders.CheckedChanged,
                                                                                               nudEventHours.ValueChanged,
                                                                                               txtValidationFacilityCodes.TextChanged,
                                                                                               txtEventErrorMessage.TextChanged,
                                                                                               chkValidationMethodsBadgeActivationExpirationDate.CheckedChanged,
                                                                                               chkEnableUserAccessCount.CheckedChanged,
                                                                                               chkGroupUsersActExp.CheckedChanged,
                                                                                               chkValidationMethodsUserStartEndTimes.CheckedChanged,
                                                                                               chkRandomChallenge.CheckedChanged
        If Not (m_bFillingFields) Then
            RaiseEvent SetRecordDirty(True)
            Call BuildVerificationText(sender)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds txtReaderVerificationMethods and lblValidationMethodExplanations from scratch in a
    ''' fixed token order, and updates dependent control states. When sender is the Fingerprints,
    ''' PIN or Iris checkbox, its Required box is checked automatically. That assignment raises the
    ''' shared handler again, and the nested rebuild runs before this one finishes and writes the
    ''' same result.
    ''' </summary>
    Private Sub BuildVerificationText(Optional sender As Object = Nothing)
        Dim sRdrVerifyMethods As String = ""
        Dim explainations As New List(Of String)
        If chkValidationMethodsZones.Checked Then
            explainations.Add("User has access to a zone either directly or through a Group")
            sRdrVerifyMethods = sRdrVerifyMethods & "zones;"
        End If
        If chkValidationMethodsTimes.Checked Then
            explainations.Add("User has access at appropriate times.")
            sRdrVerifyMethods = sRdrVerifyMethods & "times;"
            ' Time warnings depend on times. Turning times off also unchecks time warnings, so
            ' time_warnings is never written without times.
            chkValidationMethodsTimeWarnings.Enabled = True
        Else
            chkValidationMethodsTimeWarnings.Enabled = False
            chkValidationMethodsTimeWarnings.Checked = False
        End If
        If chkValidationMethodsTimeWarnings.Checked Then
            explainations.Add("Warnings that a User Has Entered DURING a timezone(Logic is inverted!).")
            sRdrVerifyMethods = sRdrVerifyMethods & "time_warnings;"
        End If
        If chkValidationMethodsReaders.Checked Then
            explainations.Add("Users Group has Access to Readers.")
            sRdrVerifyMethods = sRdrVerifyMethods & "readers;"
        End If
        If chkValidationMethodsDoorReaders.Checked Then
            explainations.Add("User Group has Access to Reader Group that is Attached to Door.")
            sRdrVerifyMethods = sRdrVerifyMethods & "door_reader;"
        End If
        If chkValidationMethodsFingerprints.Checked Then
            sRdrVerifyMethods = sRdrVerifyMethods & "fingerprints;"
            ' Only a direct user toggle of Fingerprints forces Required on. During a load, sender
            ' is Nothing, so the stored required state is kept.
            If sender Is chkValidationMethodsFingerprints Then
                chkValidationMethodsFpRequired.Checked = True
            End If
            If chkValidationMethodsFpRequired.Checked Then
                sRdrVerifyMethods = sRdrVerifyMethods & "fp_not_optional;"
                explainations.Add("User Has to Validate Fingerprint for Entry/Exit or Verification.")
            Else
                explainations.Add("User Has to Validate Fingerprint for Entry/Exit or Verification only if Available.")
            End If
        End If
        If chkValidationMethodsPIN.Checked Then
            sRdrVerifyMethods = sRdrVerifyMethods & "pin_check;"
            If sender Is chkValidationMethodsPIN Then
                chkValidationMethodsPINRequired.Checked = True
            End If

            ' The PIN sub-options write their own tokens only while PIN itself is checked. With
            ' PIN unchecked, neither pin_uses_reader_setting nor pin_not_optional is written,
            ' whatever those boxes show.
            If chkValidationMethodsPINUsesReaderSetting.Checked Then
                sRdrVerifyMethods = sRdrVerifyMethods & "pin_uses_reader_setting;"
                explainations.Add("Validate PIN for Entry/Exit if Reader is set to CARD AND PIN.")
            End If

            If chkValidationMethodsPINRequired.Checked Then
                sRdrVerifyMethods = sRdrVerifyMethods & "pin_not_optional;"
                explainations.Add("PIN Validation Required for Entry/Exit or Verification.")
            Else
                explainations.Add("Pin Validation for Entry/Exit or Verification only if Available.")
            End If
        End If
        If chkValidationMethodsIris.Checked Then
            sRdrVerifyMethods = sRdrVerifyMethods & "iris_check;"
            If sender Is chkValidationMethodsIris Then
                chkValidationMethodsIrisRequired.Checked = True
            End If
            ' Written in the inverse sense: ir_optional is added only when Iris Required is
            ' unchecked, which is what the Not test in LoadReaderProfile reads back.
            If Not chkValidationMethodsIrisRequired.Checked Then
                sRdrVerifyMethods = sRdrVerifyMethods & "ir_optional;"
                explainations.Add("User Has to Validate Iris for Entry/Exit or Verification only if Available.")
            Else
                explainations.Add("User Has to Validate Iris for Entry/Exit or Verification.")
            End If
        End If
        If chkValidationMethodsFacilityCodes.Checked Then
            explainations.Add("Badge Must Belong to Following Facility Codes: '" & txtValidationFacilityCodes.Text & "'")
            ' The facility codes are embedded inside the token with commas turned into semicolons
            ' and spaces removed. For example, "12, 34" becomes "facility_codes(12;34);".
            sRdrVerifyMethods = sRdrVerifyMethods & "facility_codes(" & txtValidationFacilityCodes.Text.Replace(",", ";").Replace(" ", "") & ");"
        End If
        If chkValidationMethodsEventAntiPassback.Checked Then
            Dim Explain As String = "User has not already scanned into the event in " & nudEventHours.Value.ToString & " Hours"
            If String.IsNullOrWhiteSpace(txtEventErrorMessage.Text) = False Then Explain &= ". Error message '" & txtEventErrorMessage.Text & "' will be displayed."
            explainations.Add(Explain)
            sRdrVerifyMethods = sRdrVerifyMethods & "events;"
        End If
        If chkValidationMethodsHolidays.Checked Then
            explainations.Add("Users in the group will not be allowed to enter during holidays.")
            sRdrVerifyMethods = sRdrVerifyMethods & "holidays;"
        End If
        If chkNextCheckDate.Checked Then
            explainations.Add("Set Warning if date field is equal or in the past of the current date")
            sRdrVerifyMethods = sRdrVerifyMethods & "check_date;"
        End If
        If chkValidationMethodsUserStartEndDate.Checked Then
            sRdrVerifyMethods = sRdrVerifyMethods & "user_start_end_date;"
            Dim explanation As String = "User's start and end dates are enforced"
            If chkValidationMethodsUserStartEndTimes.Checked Then
                sRdrVerifyMethods = sRdrVerifyMethods & "user_start_end_time;"
                explanation &= " with times"
                ' The resynchronization notice appears only when the user toggles the times
                ' checkbox itself, never during a load or a rebuild caused by another control.
                If sender IsNot Nothing AndAlso sender Is chkValidationMethodsUserStartEndTimes Then
                    MsgBox("Enabling start and end times might require device resynchronization to take effect.")
                End If
            End If
            explainations.Add(explanation)
        End If
        If chkValidationMethodsBadgeActivationExpirationDate.Checked Then
            ' One checkbox produces two tokens. LoadReaderProfile checks only for the first one.
            sRdrVerifyMethods = sRdrVerifyMethods & "badge_activation_expiration_date;badge_activation_expiration_time;"
            Dim explanation As String = "Badge activation and expiration dates are enforced"
            explainations.Add(explanation)
        End If
        If chkEnableUserAccessCount.Checked Then
            explainations.Add("User cannot enter more than the specified access count for the validation type selected (door/reader/zone)")
            sRdrVerifyMethods = sRdrVerifyMethods & "user_access_count;"
        End If
        ' The group-user expiration token is written only alongside at least one of readers,
        ' door_reader or zones, the same condition that enables its checkbox.
        If (chkValidationMethodsReaders.Checked OrElse chkValidationMethodsDoorReaders.Checked OrElse chkValidationMethodsZones.Checked) AndAlso
           chkGroupUsersActExp.Checked Then
            explainations.Add("Group User assignment must be activated and not expired")
            sRdrVerifyMethods = sRdrVerifyMethods & "group_user_expiration_date;"
        End If
        lblEventsHours.Visible = chkValidationMethodsEventAntiPassback.Checked
        txtEventErrorMessage.Visible = chkValidationMethodsEventAntiPassback.Checked
        nudEventHours.Visible = chkValidationMethodsEventAntiPassback.Checked
        txtValidationFacilityCodes.Visible = chkValidationMethodsFacilityCodes.Checked
        ' Drops the trailing separator, so "zones;times;" becomes "zones;times". With nothing
        ' checked, the result is an empty string.
        sRdrVerifyMethods = sRdrVerifyMethods.TrimEnd(";"c)

        txtReaderVerificationMethods.Text = sRdrVerifyMethods

        lblValidationMethodExplanations.Text = "Validating:" & vbCrLf
        ' The biometric settings node is shown under the reader-profile node whenever biometrics
        ' are enabled or fingerprints are selected, and hidden otherwise. The Contains checks keep
        ' the node from being added twice or removed when absent.
        If frmSettings1.m_frmRdAvailableFunctionalities.GetBiometricEnabled() OrElse sRdrVerifyMethods.Contains("fingerprints") Then
            If Not frmSettings1.trvSettings.Nodes.Item(frmSettings1.ndReaderProfile.Name).Nodes.Contains(frmSettings1.ndRdBiometricSettings) Then
                frmSettings1.ndReaderProfile.Nodes.Add(frmSettings1.ndRdBiometricSettings)
            End If
        Else
            If frmSettings1.trvSettings.Nodes.Item(frmSettings1.ndReaderProfile.Name).Nodes.Contains(frmSettings1.ndRdBiometricSettings) Then
                frmSettings1.ndReaderProfile.Nodes.Remove(frmSettings1.ndRdBiometricSettings)
            End If
        End If
        ' Each explanation goes on its own line under the "Validating:" heading, in the same order
        ' as the tokens were built.
        For Each strExplain As String In explainations
            lblValidationMethodExplanations.Text &= strExplain & vbCrLf
        Next

        lblCheckUDF.Visible = chkNextCheckDate.Checked
        lblChkWarningMsg.Visible = chkNextCheckDate.Checked
        txtNextCheckWarningMessage.Visible = chkNextCheckDate.Checked
        cboNextCheckField.Visible = chkNextCheckDate.Checked

    End Sub

    ''' <summary>
    ''' Readers and door readers are kept mutually exclusive in the UI: checking one disables the
    ''' other's checkbox until it is unchecked again.
    ''' </summary>
    Private Sub chkValidationMethodsReaders_checkedchanged(sender As Object, e As EventArgs) Handles chkValidationMethodsReaders.CheckedChanged
        If chkValidationMethodsReaders.Checked Then
            chkValidationMethodsDoorReaders.Enabled = False
        Else
            chkValidationMethodsDoorReaders.Enabled = True
        End If
    End Sub

    Private Sub chkValidationMethodsDoorReaders_checkedchanged(sender As Object, e As EventArgs) Handles chkValidationMethodsDoorReaders.CheckedChanged
        If chkValidationMethodsDoorReaders.Checked Then
            chkValidationMethodsReaders.Enabled = False
        Else
            chkValidationMethodsReaders.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Also handles CheckedChanged of these three checkboxes, alongside the shared rebuild handler,
    ''' so the group-user expiration option is enabled exactly when at least one of them is checked.
    ''' </summary>
    Private Sub chkGroupUsersActExpEnabled_checkedchanged(sender As Object, e As EventArgs) Handles chkValidationMethodsDoorReaders.CheckedChanged, chkValidationMethodsReaders.CheckedChanged, chkValidationMethodsZones.CheckedChanged
        chkGroupUsersActExp.Enabled = (chkValidationMethodsDoorReaders.Checked OrElse chkValidationMethodsReaders.Checked OrElse chkValidationMethodsZones.Checked)
    End Sub

    ''' <summary>
    ''' PIN Required and PIN Uses Reader Setting only make sense with PIN checked, so they follow
    ''' its state.
    ''' </summary>
    Private Sub chkValidationMethodsPIN_checkedchanged(sender As Object, e As EventArgs) Handles chkValidationMethodsPIN.CheckedChanged
        chkValidationMethodsPINRequired.Enabled = chkValidationMethodsPIN.Checked
        chkValidationMethodsPINUsesReaderSetting.Enabled = chkValidationMethodsPIN.Checked
    End Sub

    Private Sub chkValidationMethodsIris_checkedchanged(sender As Object, e As EventArgs) Handles chkValidationMethodsIris.CheckedChanged
        chkValidationMethodsIrisRequired.Enabled = chkValidationMethodsIris.Checked
    End Sub

    Private Sub chkValidationMethodsFingerprints_checkedchanged(sender As Object, e As EventArgs) Handles chkValidationMethodsFingerprints.CheckedChanged
        chkValidationMethodsFpRequired.Enabled = chkValidationMethodsFingerprints.Checked
    End Sub

    Private Sub chkValidationMethodsUserStartEndDates_checkedChanged(sender As Object, e As EventArgs) Handles chkValidationMethodsUserStartEndDate.CheckedChanged
        chkValidationMethodsUserStartEndTimes.Enabled = chkValidationMethodsUserStartEndDate.Checked
    End Sub

    Private Sub chkRandomChallenge_checkedchanged(sender As Object, e As EventArgs) Handles chkRandomChallenge.CheckedChanged
        nudChallangePct.Enabled = chkRandomChallenge.Checked
    End Sub

    Private Sub SetLabelForeAndBack(ctlLabel As Control, colorFore As Color, colorBack As Color)
        ctlLabel.ForeColor = colorFore
        ctlLabel.BackColor = colorBack
    End Sub

    ''' <summary>
    ''' Marks the record dirty for settings that are stored outside the verification string, such as
    ''' the anti-passback flags and the access-count options. Some controls are also wired to the
    ''' rebuild handler, and both handlers raise the same event.
    ''' </summary>
    Private Sub SettingsChanged(sender As Object, e As EventArgs) _
        Handles chkEnableSoftAntiPassback.CheckedChanged,
                chkIgnoreAntiPassbackExit.CheckedChanged,
                chkEnableAntiPassback.CheckedChanged,
                chkLookupFacilityCode.CheckedChanged,
                nudUserAccessCountResetTime.ValueChanged,
                nudMaxAccessLimit.ValueChanged,
                cboAccessCountValidationType.SelectedValueChanged,
                chkAllowHandheldResetUserAccessCount.CheckedChanged,
                cboUserAccessCountResetTimeAmPm.SelectedValueChanged,
                chkIndividualTypeValidation.CheckedChanged,
                nudEventHours.ValueChanged,
                txtEventErrorMessage.TextChanged,
                txtValidationFacilityCodes.TextChanged,
                chkEnableUserAccessCount.CheckedChanged
        If Not m_bFillingFields Then RaiseEvent SetRecordDirty(True)
    End Sub

    ''' <summary>
    ''' Loads the non-deleted user-defined fields into cboNextCheckField as "name (UDFid)". That
    ''' exact text is what SaveReaderProfile stores as check_date_field and what FindStringExact
    ''' matches on load.
    ''' </summary>
    Private Sub LoadUserFields()
        cboNextCheckField.Items.Clear()

        Dim dbConn As Common.DbConnection = Nothing
        Dim dt As DataTable = Nothing
        Dim udfObjs As New List(Of UDFData)

        ' A query or connection error is reported in a message box and leaves the combo empty. The
        ' Finally block closes and disposes the connection in either case.
        Try
            dbConn = modDatabase.NewDBConnection(modDatabase.g_sConn, DB_TYPES.UNSPECIFIED)
            dbConn.Open()

            dt = modDatabase.GetDataTableBySQL("SELECT * FROM udfs WHERE deleted_at IS NULL", dbConn, Nothing, "")
        Catch ex As Exception
            MsgBox("Error Loading Startup Import Data: " & vbCrLf & ex.Message)
        Finally
            If dbConn IsNot Nothing Then
                If dbConn.State = System.Data.ConnectionState.Open Then
                    dbConn.Close()
                End If
                dbConn.Dispose()
                dbConn = Nothing
            End If
        End Try

        ' dt stays Nothing when the query failed, in which case no items are added.
        If dt IsNot Nothing Then
            For Each udfRow As DataRow In dt.Rows
                udfObjs.Add(New UDFData(udfRow))
            Next
        End If
        Dim items As New List(Of String)
        For Each userField As UDFData In udfObjs
            items.Add(userField.name & " (UDF" & CStr(userField.id) & ")")
        Next
        cboNextCheckField.Items.AddRange(items.ToArray)
    End Sub

    ''' <summary>
    ''' Turning the access-count feature on or off enables or disables its whole group of controls.
    ''' </summary>
    Private Sub chkEnableUserAccessCount_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableUserAccessCount.CheckedChanged
        SetUserAccessCountControls(chkEnableUserAccessCount.Checked)
    End Sub

    ''' <summary>
    ''' Updates the caption of the individual-validation checkbox from the selected position only.
    ''' Index 1, for example, gives "Validate User Access Count for Individual Reader ", and any
    ''' index other than 0, 1 or 2 leaves the type word empty.
    ''' </summary>
    Private Sub SetValidationForIndividualType(bEnable As Boolean)
        Dim sRB As String = ""
        If cboAccessCountValidationType.SelectedIndex = 0 Then
            sRB = "Door"
        ElseIf cboAccessCountValidationType.SelectedIndex = 1 Then
            sRB = "Reader"
        ElseIf cboAccessCountValidationType.SelectedIndex = 2 Then
            sRB = "Zone"
        End If
        chkIndividualTypeValidation.Text = "Validate User Access Count for Individual " & sRB & " "
        chkIndividualTypeValidation.Enabled = bEnable
    End Sub

    ''' <summary>
    ''' Passes True on every selection change, so the individual-validation checkbox becomes enabled
    ''' whenever the type changes.
    ''' </summary>
    Private Sub cboAccessCountValidationType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboAccessCountValidationType.SelectedIndexChanged
        SetValidationForIndividualType(True)
    End Sub

    ''' <summary>
    ''' Enables or disables every access-count control together, then re-applies the reset-time
    ''' visibility, which depends only on the handheld-reset checkbox.
    ''' </summary>
    Private Sub SetUserAccessCountControls(bEnable As Boolean)
        cboAccessCountValidationType.Enabled = bEnable
        nudMaxAccessLimit.Enabled = bEnable
        lblValidationType.Enabled = bEnable
        lblMaxLimit.Enabled = bEnable
        btnNavigateToSettings.Enabled = bEnable
        chkAllowHandheldResetUserAccessCount.Enabled = bEnable
        nudUserAccessCountResetTime.Enabled = bEnable
        cboUserAccessCountResetTimeAmPm.Enabled = bEnable
        lblAccessCountResetTime.Enabled = bEnable
        chkIndividualTypeValidation.Enabled = bEnable
        Call SetUserAccessCountResetTimeControlsVisibility(chkAllowHandheldResetUserAccessCount.Checked)
    End Sub

    ''' <summary>
    ''' Splits a 0–23 hour into a 12-hour value and AM/PM for the two reset-time controls. For
    ''' example, 0 gives 12 AM, 9 gives 9 AM, 12 gives 12 PM and 15 gives 3 PM. The selection is
    ''' reset to index 0 before the chosen item is set.
    ''' </summary>
    Private Sub SetUserAccessCountResetTime(hour24 As Integer)
        cboUserAccessCountResetTimeAmPm.SelectedIndex = 0

        Dim hour12 As Integer
        Dim amPm As String

        If hour24 = 0 Then
            hour12 = 12
            amPm = "AM"
        ElseIf hour24 < 12 Then
            hour12 = hour24
            amPm = "AM"
        ElseIf hour24 = 12 Then
            hour12 = 12
            amPm = "PM"
        Else
            hour12 = hour24 - 12
            amPm = "PM"
        End If
        nudUserAccessCountResetTime.Value = hour12
        cboUserAccessCountResetTimeAmPm.SelectedItem = amPm
    End Sub

    ''' <summary>
    ''' The reset-time controls are only visible while handheld resets are allowed.
    ''' </summary>
    Private Sub chkAllowHandheldResetUserAccessCount_CheckedChanged(sender As Object, e As EventArgs) Handles chkAllowHandheldResetUserAccessCount.CheckedChanged
        SetUserAccessCountResetTimeControlsVisibility(chkAllowHandheldResetUserAccessCount.Checked)
    End Sub

    Private Sub SetUserAccessCountResetTimeControlsVisibility(bVisible As Boolean)
        nudUserAccessCountResetTime.Visible = bVisible
        cboUserAccessCountResetTimeAmPm.Visible = bVisible
        lblAccessCountResetTime.Visible = bVisible
    End Sub

    ''' <summary>
    ''' Serializes the access-count options to a JSON object with the keys enabled,
    ''' max_access_count, access_type, allow_count_reset, count_reset_time and
    ''' validate_for_individual_access_type. LoadAccessCountValidationSettings reads back the same
    ''' keys.
    ''' </summary>
    Private Function BuildAccessCountValidationSettingsJson() As String
        Dim settings As New Dictionary(Of String, Object)

        settings.Add("enabled", chkEnableUserAccessCount.Checked)

        settings.Add("max_access_count", nudMaxAccessLimit.Value)

        ' access_type holds the selected item's ID, the enum value as numeric text, or the number
        ' 0 when nothing is selected.
        If cboAccessCountValidationType.SelectedItem IsNot Nothing Then
            Dim selectedItem = DirectCast(cboAccessCountValidationType.SelectedItem, ItemWithID)
            settings.Add("access_type", selectedItem.ID)
        Else
            settings.Add("access_type", 0)
        End If

        ' Converts the 12-hour display back to 0–23, the reverse of SetUserAccessCountResetTime.
        ' For example, 3 PM gives 15, 12 PM stays 12 and 12 AM gives 0. With no AM/PM selected,
        ' the displayed number is stored unchanged.
        Dim hour24 = Convert.ToInt32(nudUserAccessCountResetTime.Value)
        If cboUserAccessCountResetTimeAmPm.SelectedItem IsNot Nothing Then
            Dim amPm = cboUserAccessCountResetTimeAmPm.SelectedItem.ToString()
            If amPm = "PM" AndAlso nudUserAccessCountResetTime.Value <> 12 Then
                hour24 += 12
            ElseIf amPm = "AM" AndAlso nudUserAccessCountResetTime.Value = 12 Then
                hour24 = 0
            End If
        End If
        settings.Add("allow_count_reset", chkAllowHandheldResetUserAccessCount.Checked)
        settings.Add("count_reset_time", hour24)

        settings.Add("validate_for_individual_access_type", chkIndividualTypeValidation.Checked)

        Return JsonConvert.SerializeObject(settings)
    End Function

    ''' <summary>
    ''' Restores the access-count controls from the JSON saved by
    ''' BuildAccessCountValidationSettingsJson. A missing, empty or null-deserializing value falls
    ''' back to SetDefaultUserAccessCountSettings.
    ''' </summary>
    Private Sub LoadAccessCountValidationSettings(profileObj As ReaderProfileData)
        Dim sSettings As String = profileObj.user_access_count_validation_settings
        If sSettings Is Nothing OrElse String.IsNullOrEmpty(sSettings) Then
            SetDefaultUserAccessCountSettings()
            Return
        End If

        Dim settings = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(sSettings)
        If settings Is Nothing Then
            SetDefaultUserAccessCountSettings()
            Return
        End If

        Try
            ' Each value is read through the helper functions, so a missing key or a value that
            ' cannot be converted takes the default given here instead of failing.
            Dim bEnabled As Boolean = GetUserAccessCountSettingBool(settings, "enabled", False)
            chkEnableUserAccessCount.Checked = bEnabled

            chkAllowHandheldResetUserAccessCount.Checked = GetUserAccessCountSettingBool(settings, "allow_count_reset", False)

            nudMaxAccessLimit.Value = GetUserAccessCountSettingDecimal(settings, "max_access_count", 5)

            ' Defaults to 1 when absent. The stored ID may be numeric text, which the decimal
            ' conversion accepts.
            Dim accessTypeValue = Convert.ToInt32(GetUserAccessCountSettingDecimal(settings, "access_type", 1))

            Dim hour24 As Integer = Convert.ToInt32(GetUserAccessCountSettingDecimal(settings, "count_reset_time", 0))

            chkIndividualTypeValidation.Checked = GetUserAccessCountSettingBool(settings, "validate_for_individual_access_type", False)

            ' A value of -1 selects the first type. Otherwise the item whose numeric ID equals the
            ' value is selected, and if none matches, the current selection is left as it is.
            If accessTypeValue = -1 Then
                If cboAccessCountValidationType.Items.Count > 0 Then
                    cboAccessCountValidationType.SelectedIndex = 0
                End If
            Else
                For Each item As ItemWithID In cboAccessCountValidationType.Items
                    If CDbl(item.ID) = accessTypeValue Then
                        cboAccessCountValidationType.SelectedItem = item
                        Exit For
                    End If
                Next
            End If

            ' The time is set first, then the controls are enabled to match the loaded flag, and
            ' finally the individual-type caption is refreshed for the selected type.
            SetUserAccessCountResetTime(hour24)
            SetUserAccessCountControls(bEnabled)
            SetValidationForIndividualType(bEnabled)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Defaults: feature off with its controls disabled, reset at hour 0 (12 AM), handheld reset
    ''' off, first access type and a limit of 5. cboAccessCountValidationType must already hold
    ''' items, or setting SelectedIndex to 0 throws.
    ''' </summary>
    Private Sub SetDefaultUserAccessCountSettings()
        chkEnableUserAccessCount.Checked = False
        SetUserAccessCountControls(False)
        SetUserAccessCountResetTime(0)
        chkAllowHandheldResetUserAccessCount.Checked = False
        cboAccessCountValidationType.SelectedIndex = 0
        nudMaxAccessLimit.Value = 5
    End Sub

    ''' <summary>
    ''' Returns the named value converted with CDec, or defaultValue when the key is absent or the
    ''' conversion throws, for example for text that is not a number.
    ''' </summary>
    Private Function GetUserAccessCountSettingDecimal(settings As Dictionary(Of String, Object), settingName As String, defaultValue As Decimal) As Decimal
        Try
            If settings.ContainsKey(settingName) Then
                Return CDec(settings(settingName))
            End If

            Return defaultValue
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as the decimal reader: CBool of the stored value, or defaultValue when the key
    ''' is absent or the value cannot be converted.
    ''' </summary>
    Private Function GetUserAccessCountSettingBool(settings As Dictionary(Of String, Object), settingName As String, defaultValue As Boolean) As Boolean
        Try
            If settings.ContainsKey(settingName) Then
                Return CBool(settings(settingName))
            End If

            Return defaultValue
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Switches the settings window to its general settings page.
    ''' </summary>
    Private Sub btnNavigateToSettings_Click(sender As Object, e As EventArgs) Handles btnNavigateToSettings.Click
        frmSettings1.ShowSpecificSettingsForm("ndGeneral")
    End Sub
End Class
