' Edits the biometric part of a reader profile. LoadReaderProfile copies a ReaderProfileData
' object into combo boxes, text boxes, check boxes and numeric inputs, and SaveReaderProfile
' writes the control values back into the same object. Edits to those controls raise
' SetRecordDirty through SettingsChanged, but only while m_bFillingFields is off.
' LoadReaderProfile turns that flag on for its whole run, so filling the form does not mark the
' record as changed. Combo selections are saved either as the integer ID of an enum member or as a
' raw SelectedIndex, so the item order in the enums and in the combo lists fixes what the saved
' numbers mean.
Imports Ralvaria.Models
Imports Ralvaria.Forms
Imports Ralvaria.Utilities
Imports Ralvaria.Controls
Imports Ralvaria.RFID

Public Class frmBiometricSettings
    Implements ISubReaderProfileSettings

    ''' <summary>
    ''' Set to True by LoadReaderProfile while it fills the controls, so the change handlers it
    ''' triggers do not report the record as dirty.
    ''' </summary>
    Private m_bFillingFields As Boolean = False



#Region "Enums"
    ''' <summary>
    ''' The integer value of each member is the ID saved in bio_extractor_type and bio_matcher_type.
    ''' Reordering or inserting members changes what profiles that are already stored point to.
    ''' </summary>
    Private Enum EXTRACTOR_TYPES
        U_ARE_U
        INNOVATRICS_ANSI_ISO
        INNOVATRICS_IDKIT
        SUPREMA
        IDEMIA
    End Enum

    ''' <summary>
    ''' Member positions are the IDs saved in bio_algorithm, so the same ordering rule applies as
    ''' for the extractor list.
    ''' </summary>
    Private Enum ALGORITHMS
        ANSI_378
        ISO_19794_2
        ICS
        SUPREMA
        PK_LITE
    End Enum
#End Region

#Region "ISubReaderProfile Interface"
    Public Event SetRecordDirty(Dirty As Boolean) Implements ISubReaderProfileSettings.SetRecordDirty

    Public Sub SaveReaderProfile(updateCommand As Common.DbCommand, ByRef profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.SaveReaderProfile
        ' A Nothing profile is ignored silently and nothing is written.
        If profileObj IsNot Nothing Then
            ' Saves the ID of the selected ItemWithID, with -1 passed as the fallback value.
            profileObj.bio_extractor_type = CInt(ItemWithID.GetComboIDValue(cboBioExtractorType, -1))

            profileObj.bio_matcher_type = CInt(ItemWithID.GetComboIDValue(cboBioMatcherType, -1))
            profileObj.bio_algorithm = CInt(ItemWithID.GetComboIDValue(cboBioAlgorithm, -1))

            ' These fields store plain list positions, so they come out as -1 when nothing is
            ' selected. Their meaning depends on the item order in each combo.
            profileObj.bio_match_to_index = cboBioMatchTo.SelectedIndex
            profileObj.bio_engine_index = cboBioEngine.SelectedIndex
            profileObj.bio_sensor_index = cboBioSensor.SelectedIndex
            ' The matcher combo is saved twice: once as an enum ID and once as its position.
            profileObj.bio_match_type_index = cboBioMatcherType.SelectedIndex
            profileObj.bio_template_type_index = cboBioTemplateType.SelectedIndex
            profileObj.bio_credential_index = cboBioCredential.SelectedIndex

            profileObj.bio_read_key = txtBioReadKey.Text
            profileObj.bio_write_key = txtBioWriteKey.Text
            ' Val reads only the leading number, so "12ab" gives 12 and an empty box gives 0.
            profileObj.bio_starting_page = Val(txtBioStartingPage.Text)
            profileObj.bio_application_id = Val(txtBioApplicationID.Text)
            profileObj.bio_number_of_pages = Val(txtBioNoOfPages.Text)
            profileObj.bio_number_of_bytes = Val(txtBioNoOfBytes.Text)
            profileObj.bio_match_quality = Convert.ToInt32(nudMatchQuality.Value)

            ' Stored as 1 or 0 rather than as a Boolean.
            profileObj.bio_require_pin = IIf(chkBioRequirePIN.Checked, 1, 0)
            profileObj.bio_scramble_pin = IIf(chkBioScramblePIN.Checked, 1, 0)
            profileObj.fp_max_retries = Convert.ToInt32(nudFPMaxRetries.Value)
            profileObj.require_biometric_on_exit = chkRequireBiometricOnExit.Checked
            profileObj.fingerprint_timeout = Convert.ToInt32(nudFingerprintTimeout.Value)

            ' ZKTeco
            profileObj.zkteco_debug = chkZKTecoDebug.Checked
            profileObj.zkteco_min_face_quality = Convert.ToInt32(nudZKTecoMinQuality.Value)
            profileObj.zkteco_1n_match_threshold = Convert.ToInt32(nudZKTeco1NThreshold.Value)
            profileObj.zkteco_liveness_score = Convert.ToInt32(nudZKTecoLiveness.Value)

        End If
    End Sub

    ''' <summary>
    ''' This one handler covers every editable control on the form, so a new control needs to be
    ''' added to the Handles list to mark the record dirty.
    ''' </summary>
    Private Sub SettingsChanged(sender As Object, e As EventArgs) Handles chkBioScramblePIN.CheckedChanged,
        chkBioRequirePIN.CheckedChanged, txtBioReadKey.TextChanged, txtBioWriteKey.TextChanged,
        txtBioStartingPage.TextChanged, txtBioApplicationID.TextChanged, txtBioNoOfPages.TextChanged, txtBioNoOfBytes.TextChanged,
        cboBioMatcherType.SelectedIndexChanged, cboBioMatchTo.SelectedIndexChanged, cboBioEngine.SelectedIndexChanged, cboBioSensor.SelectedIndexChanged,
        cboBioCredential.SelectedIndexChanged, cboBioTemplateType.SelectedIndexChanged, nudMatchQuality.ValueChanged, nudFPMaxRetries.ValueChanged,
            chkRequireBiometricOnExit.CheckedChanged, cboBioExtractorType.SelectedIndexChanged, cboBioAlgorithm.SelectedIndexChanged, nudFingerprintTimeout.ValueChanged, nudZKTeco1NThreshold.ValueChanged, nudZKTecoMinQuality.ValueChanged,
            chkZKTecoDebug.CheckedChanged, nudZKTecoLiveness.ValueChanged

        If Not m_bFillingFields Then
            RaiseEvent SetRecordDirty(True)
        End If
    End Sub

    Public Sub LoadReaderProfile(drProfile As DataRow, profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.LoadReaderProfile
        Dim intCurrentBIOSelection As Integer
        m_bFillingFields = True
        If profileObj IsNot Nothing Then
            ' Clearing first keeps repeated loads from stacking duplicate entries.
            cboBioExtractorType.Items.Clear()
            cboBioMatcherType.Items.Clear()

            For Each eType As EXTRACTOR_TYPES In [Enum].GetValues(GetType(EXTRACTOR_TYPES))
                ' Shown text is the member name with underscores turned into spaces, for example
                ' INNOVATRICS_IDKIT appears as "INNOVATRICS IDKIT".
                cboBioExtractorType.Items.Add(New ItemWithID(eType.ToString().Replace("_", " "), CInt(eType)))

                ' The matcher list is filled from the extractor enum as well.
                cboBioMatcherType.Items.Add(New ItemWithID(eType.ToString().Replace("_", " "), CInt(eType)))
            Next

            cboBioAlgorithm.Items.Clear()

            For Each al As ALGORITHMS In [Enum].GetValues(GetType(ALGORITHMS))
                cboBioAlgorithm.Items.Add(New ItemWithID(al.ToString().Replace("_", " "), CInt(al)))
            Next

            ItemWithID.SetComboEntry(cboBioExtractorType, NullToInteger(profileObj.bio_extractor_type, -1), False)
            ItemWithID.SetComboEntry(cboBioMatcherType, NullToInteger(profileObj.bio_matcher_type, -1), False)
            ItemWithID.SetComboEntry(cboBioAlgorithm, NullToInteger(profileObj.bio_algorithm, -1), False)
            ' Setting SelectedIndex outside the item range throws. The empty Catch keeps the load
            ' going and leaves that combo as it was.
            Try
                cboBioMatchTo.SelectedIndex = NullToInteger(profileObj.bio_match_to_index, -1)
            Catch ex As Exception

            End Try
            Try
                cboBioSensor.SelectedIndex = NullToInteger(profileObj.bio_sensor_index, -1)
            Catch ex As Exception

            End Try
            Try
                ' This runs after the ID-based selection on the matcher combo, so an in-range
                ' saved position replaces that selection.
                cboBioMatcherType.SelectedIndex = NullToInteger(profileObj.bio_match_type_index, -1)
            Catch ex As Exception

            End Try
            Try
                cboBioTemplateType.SelectedIndex = NullToInteger(profileObj.bio_template_type_index, -1)
            Catch ex As Exception

            End Try
            Try
                cboBioCredential.SelectedIndex = NullToInteger(profileObj.bio_credential_index, -1)
            Catch ex As Exception

            End Try
            Try
                cboBioEngine.SelectedIndex = NullToInteger(profileObj.bio_engine_index, -1)
            Catch ex As Exception

            End Try

            txtBioReadKey.Text = NullToString(profileObj.bio_read_key, "")
            txtBioWriteKey.Text = NullToString(profileObj.bio_write_key, "")
            txtBioStartingPage.Text = NullToString(profileObj.bio_starting_page, "")
            txtBioApplicationID.Text = NullToString(profileObj.bio_application_id, "")
            txtBioNoOfPages.Text = NullToString(profileObj.bio_number_of_pages, "")
            txtBioNoOfBytes.Text = NullToString(profileObj.bio_number_of_bytes, "")
            intCurrentBIOSelection = NullToInteger(profileObj.bio_match_quality, 0)
            ' A stored quality above the control's maximum is replaced with half the maximum,
            ' using integer division. For example, a maximum of 100 and a stored value of 150 give
            ' 50.
            If intCurrentBIOSelection > nudMatchQuality.Maximum Then
                intCurrentBIOSelection = nudMatchQuality.Maximum \ 2
            End If
            nudMatchQuality.Value = intCurrentBIOSelection
            chkBioRequirePIN.Checked = NullToBoolean(profileObj.bio_require_pin)
            chkBioScramblePIN.Checked = NullToBoolean(profileObj.bio_scramble_pin)

            nudFPMaxRetries.Value = NullToInteger(profileObj.fp_max_retries, 0)
            chkRequireBiometricOnExit.Checked = NullToBoolean(profileObj.require_biometric_on_exit)
            ' A missing timeout shows as 10000.
            nudFingerprintTimeout.Value = NullToInteger(profileObj.fingerprint_timeout, 10000)

            ' ZKTeco
            chkZKTecoDebug.Checked = profileObj.zkteco_debug
            ' These values are assigned with no null or range handling, unlike the fields above.
            nudZKTecoMinQuality.Value = profileObj.zkteco_min_face_quality
            nudZKTeco1NThreshold.Value = profileObj.zkteco_1n_match_threshold
            nudZKTecoLiveness.Value = profileObj.zkteco_liveness_score
        End If
        ' Turned off only at the end, after every control has been filled.
        m_bFillingFields = False
    End Sub
#End Region


End Class
