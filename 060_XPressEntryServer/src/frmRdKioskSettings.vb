' Shows and edits the kiosk and RFID settings of a reader profile by copying values between a
' ReaderProfileData object and the form's controls. LoadReaderProfile fills the controls, and
' SaveReaderProfile reads them back into the same kind of object. While loading, m_bFillingFields
' is set so the shared change handler does not report edits. After loading, any control change or
' confirmed override-interval dialog raises SetRecordDirty(True). The override-interval string has
' no visible control and is kept in the button's Tag between load, dialog and save.
Imports Ralvaria.Models
Imports System.Data.Common
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Forms

Public Class frmRdKioskSettings
    Implements ISubReaderProfileSettings
    ''' <summary>
    ''' Only ever raised with True here, and only for edits made while m_bFillingFields is False.
    ''' </summary>
    Event SetRecordDirty(ByVal bDirty As Boolean) Implements ISubReaderProfileSettings.SetRecordDirty

    ''' <summary>
    ''' True only while LoadReaderProfile assigns control values, so that the change events those
    ''' assignments fire are not treated as user edits.
    ''' </summary>
    Private m_bFillingFields As Boolean = False
    ''' <summary>
    ''' Copies every control back into profileObj, and updateCommand is not touched here. Most text
    ''' boxes are assigned directly and rely on implicit conversion. The smoothing coefficient and
    ''' the percentage threshold go through CDbl and CInt, which throw on text that is not numeric.
    ''' </summary>
    Public Sub SaveReaderProfile(ByVal updateCommand As DbCommand, ByRef profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.SaveReaderProfile

        Dim iSelID As Integer = 0

        ' With no selection, SelectedItem is Nothing and the method is stored as 0.
        Dim clItem As ItemWithID = CType(cboRPRFIDEvaluationMethod.SelectedItem, ItemWithID)
        If Not clItem Is Nothing Then iSelID = clItem.ID
        profileObj.trend_evaluation_method = iSelID
        profileObj.rfid_download_interval = txtRPRFIDDownloadInterval.Text
        profileObj.rfid_trend_interval_timeout = txtRPRFIDTrendIntervalTimeout.Text
        profileObj.rfid_evaluation_interval = txtRPRFIDEvaluationInterval.Text
        profileObj.rfid_trend_threshold_min_scans = txtRPRFIDTrendThresholdMinScans.Text
        profileObj.rfid_number_of_null_values_to_average_scans = txtRPNumberOfNullValuesToAverageScans.Text
        profileObj.rfid_number_of_trailing_null_values_to_cut = txtRPNumberOfTrailingNullValuesCut.Text
        profileObj.minimum_seconds_between_activities = txtRPMinimumSecondsBetweenActivities.Text
        profileObj.rfid_require_activity_from_both_entry_and_exit = chkRPRequireActivityFromEntryAndExit.Checked
        profileObj.rfid_debug_rfid = chkRPDebugRFID.Checked
        profileObj.difference_required_to_process = txtRPRFIDDIfferenceRequired.Text
        Dim decVal As Decimal = New Decimal(0)
        ' On failed parsing TryParse sets decVal to 0, so text such as "abc" saves as 0.
        Decimal.TryParse(txtRPRFIDSameSideEntryCheckUnder.Text, decVal)
        profileObj.rfid_same_side_entry_check_under = decVal
        Dim iVal As Integer = 2
        ' TryParse writes 0 into iVal on failure, so the default of 2 must be set again here; an
        ' empty box therefore saves as 2, not 0.
        If Not Integer.TryParse(txtRPRFIDOutsideScansToAverageForSameSide.Text, iVal) Then iVal = 2
        profileObj.rfid_outside_scans_to_average_for_same_side = iVal
        ' NumericUpDown.Value is a Decimal, and Convert.ToInt32 rounds any fraction to the nearest
        ' integer, with halves going to the even one.
        profileObj.image_row_height = Convert.ToInt32(nudRPImageRowHeight.Value)
        profileObj.grid_row_height = Convert.ToInt32(nudRPGridRowHeight.Value)
        profileObj.max_users_on_grid = Convert.ToInt32(nudRPMaxUsers.Value)
        profileObj.rfid_smoothing_coefficient = CDbl(txtRPRFIDSmoothingCoefficient.Text)
        profileObj.rfid_trend_percentage_threshold = CInt(txtRPRFIDTrendPercentageThreshold.Text)

        Dim strOverrideIntervals As String = ""
        ' A Tag that is missing or not a String saves as an empty string.
        If Not btnRPRFIDOverrideIntervals.Tag Is Nothing AndAlso TypeOf btnRPRFIDOverrideIntervals.Tag Is String Then
            strOverrideIntervals = CStr(btnRPRFIDOverrideIntervals.Tag)
        End If
        profileObj.override_intervals = strOverrideIntervals
    End Sub

    Private Sub frmRdKioskSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
    ''' <summary>
    ''' Values come from profileObj, not from drProfile. The flag brackets all assignments so their
    ''' change events do not raise SetRecordDirty.
    ''' </summary>
    Public Sub LoadReaderProfile(ByVal drProfile As DataRow, profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.LoadReaderProfile
        m_bFillingFields = True
        ' The list is rebuilt on every load so repeated loads do not add duplicate items. Each ID
        ' comes from the enum value converted to text.
        cboRPRFIDEvaluationMethod.Items.Clear()
        cboRPRFIDEvaluationMethod.Items.Add(New Ralvaria.Forms.ItemWithID("Center of Mass", CStr(ReaderProfileData.emEvaluationMethod.emCenterOfMass)))
        cboRPRFIDEvaluationMethod.Items.Add(New Ralvaria.Forms.ItemWithID("Smoothing", CStr(ReaderProfileData.emEvaluationMethod.emSmoothing)))
        ' lookup the entry in the profile
        Dim iVal As Integer = profileObj.trend_evaluation_method
        ' Linear search for the stored method. If no item matches, nothing is selected, and a
        ' later save stores 0.
        For iItemCounter As Integer = 0 To cboRPRFIDEvaluationMethod.Items.Count - 1 Step 1
            Dim clItem As Ralvaria.Forms.ItemWithID = CType(cboRPRFIDEvaluationMethod.Items(iItemCounter), Ralvaria.Forms.ItemWithID)
            If Not clItem Is Nothing Then
                If iVal = clItem.ID Then
                    cboRPRFIDEvaluationMethod.SelectedIndex = iItemCounter
                    Exit For
                End If
            End If
        Next

        txtRPRFIDDownloadInterval.Text = profileObj.rfid_download_interval
        txtRPRFIDTrendIntervalTimeout.Text = profileObj.rfid_trend_interval_timeout
        txtRPRFIDEvaluationInterval.Text = profileObj.rfid_evaluation_interval
        txtRPRFIDTrendThresholdMinScans.Text = profileObj.rfid_trend_threshold_min_scans
        txtRPNumberOfNullValuesToAverageScans.Text = profileObj.rfid_number_of_null_values_to_average_scans
        txtRPNumberOfTrailingNullValuesCut.Text = profileObj.rfid_number_of_trailing_null_values_to_cut
        txtRPMinimumSecondsBetweenActivities.Text = profileObj.minimum_seconds_between_activities
        chkRPRequireActivityFromEntryAndExit.Checked = profileObj.rfid_require_activity_from_both_entry_and_exit
        chkRPDebugRFID.Checked = profileObj.rfid_debug_rfid
        txtRPRFIDSameSideEntryCheckUnder.Text = profileObj.rfid_same_side_entry_check_under
        txtRPRFIDDIfferenceRequired.Text = profileObj.difference_required_to_process
        txtRPRFIDOutsideScansToAverageForSameSide.Text = profileObj.rfid_outside_scans_to_average_for_same_side
        ' Assigning a NumericUpDown value outside its Minimum and Maximum throws an
        ' ArgumentOutOfRangeException.
        nudRPImageRowHeight.Value = profileObj.image_row_height
        nudRPGridRowHeight.Value = profileObj.grid_row_height
        nudRPMaxUsers.Value = profileObj.max_users_on_grid
        txtRPRFIDSmoothingCoefficient.Text = profileObj.rfid_smoothing_coefficient
        txtRPRFIDTrendPercentageThreshold.Text = profileObj.rfid_trend_percentage_threshold

        ' The raw override string is parked in the Tag, where the dialog handler and
        ' SaveReaderProfile read it.
        btnRPRFIDOverrideIntervals.Tag = profileObj.override_intervals
        m_bFillingFields = False
    End Sub

    ''' <summary>
    ''' Passes the current Tag string to the override dialog. On OK, the resulting strValue replaces
    ''' the Tag, and a cancel leaves it unchanged.
    ''' </summary>
    Private Sub btnRPRFIDOverrideIntervals_Click(sender As Object, e As EventArgs) Handles btnRPRFIDOverrideIntervals.Click
        Dim strValue As String = ""
        If Not btnRPRFIDOverrideIntervals.Tag Is Nothing AndAlso TypeOf btnRPRFIDOverrideIntervals.Tag Is String Then
            strValue = NullToString(btnRPRFIDOverrideIntervals.Tag, "")
        End If
        If frmOverrideIntervals.ShowfrmOverrideIntervals(strValue) = DialogResult.OK Then
            btnRPRFIDOverrideIntervals.Tag = strValue
            If m_bFillingFields = False Then
                RaiseEvent SetRecordDirty(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' One handler serves every editable control. A new control must be added to this Handles list,
    ''' or edits to it will not mark the record dirty.
    ''' </summary>
    Private Sub SettingsChanged(sender As Object, e As EventArgs) Handles nudRPImageRowHeight.ValueChanged, nudRPMaxUsers.ValueChanged, nudRPGridRowHeight.ValueChanged, txtRPRFIDTrendThresholdMinScans.TextChanged, txtRPRFIDTrendPercentageThreshold.TextChanged, txtRPRFIDSmoothingCoefficient.TextChanged, txtRPRFIDSameSideEntryCheckUnder.TextChanged, txtRPRFIDOutsideScansToAverageForSameSide.TextChanged, txtRPRFIDEvaluationInterval.TextChanged, txtRPRFIDDownloadInterval.TextChanged, txtRPRFIDDIfferenceRequired.TextChanged, txtRPNumberOfTrailingNullValuesCut.TextChanged, txtRPNumberOfNullValuesToAverageScans.TextChanged, txtRPMinimumSecondsBetweenActivities.TextChanged, chkRPRequireActivityFromEntryAndExit.CheckedChanged, chkRPDebugRFID.CheckedChanged, txtRPRFIDTrendIntervalTimeout.TextChanged, cboRPRFIDEvaluationMethod.SelectedIndexChanged
        If m_bFillingFields = False Then
            RaiseEvent SetRecordDirty(True)
        End If
    End Sub
End Class
