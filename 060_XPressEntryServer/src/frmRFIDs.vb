' Provides an RFID settings page that copies values between the shared g_Settings object and its
' text boxes, combo box and check boxes. LoadData fills the controls while m_bFillingFields is
' set, so the change events fired by filling do not raise SetRecordDirty. After filling, any user
' edit raises SetRecordDirty(True) through one shared handler. SaveData writes the controls back,
' converting text with CInt or CDec and forcing the trend percentage into 51 to 100. GetForm
' returns the form itself to the hosting settings screen.
Imports Ralvaria.Forms

Public Class frmRFIDs
    Implements ISubSettingsForm

    ''' <summary>
    ''' Starts True so change events fired before the first LoadData are not reported as user edits.
    ''' </summary>
    Private m_bFillingFields As Boolean = True

    Public Sub LoadData() Implements ISubSettingsForm.LoadData
        m_bFillingFields = True

        With g_Settings
            txtRFIDDownloadInterval.Text = .RFIDDownloadInterval
            txtTrendIntervalTimeoutms.Text = .RFIDDTrendIntervalms
            txtRFIDTrendPercentageThreshold.Text = .RFIDTrendPercentageThreshold
            txtRFIDTrendMinimumScansForThreshold.Text = .RFIDTrendThresholdMinScans

            txtRFIDEvaluationInterval.Text = .RFIDEvaluationInterval
            ' Cleared first so repeated LoadData calls do not duplicate entries. Display order
            ' differs from the stored IDs (Smoothing is 1, Center of Mass is 0, High Sequence is
            ' 2), so the stored method must be matched by ID, never by list index.
            cboRFIDEvaluationMode.Items.Clear
            cboRFIDEvaluationMode.Items.Add(New ItemWithID("Smoothing", 1))
            cboRFIDEvaluationMode.Items.Add(New ItemWithID("Center of Mass", 0))
            cboRFIDEvaluationMode.Items.Add(New ItemWithID("High Sequence", 2))
            ItemWithID.SetComboEntry(cboRFIDEvaluationMode, .RFIDEvaluationMethod, False)
            txtRFIDSmoothingCoefficient.Text = .RfidSmoothingCoefficient
            txtRFIDNullValesToAverageScans.Text = .RFIDNullValuesToAverageScans
            txtRFIDNullValuesToTrim.Text = .RFIDNullValuesToTrim
            txtRFIDMinimumSecondsBetweenActivities.Text = .RFIDMinSecondsBetweenActivities
            chkRFIDRequireActivityEntryAndExitReaders.Checked = .RFIDRequireActivityFromEntryAndExit
            chkRFIDDebug.Checked = g_Settings.RFIDDebug
            chkRFIDEnableWiegandBadgeConversion.Checked = .RFIDEnableWiegandBadgeConversion
            chkDisplayTimeSinceLastSeen.Checked = .DisplayTimeSinceLastSeenTimestamp
        End With

        m_bFillingFields = False
    End Sub

    Public Sub SaveData() Implements ISubSettingsForm.SaveData
        With g_Settings
            ' CInt throws on non-numeric text, and nothing here catches it, so settings assigned
            ' earlier in this block stay written. CInt also rounds fractional text, for example
            ' "2.5" becomes 2.
            .RFIDDownloadInterval = CInt(txtRFIDDownloadInterval.Text)
            .RFIDDTrendIntervalms = CInt(txtTrendIntervalTimeoutms.Text)
            Dim i As Integer = -1
            ' Worked cases: "75" parses and is kept. "50" parses but is out of range, so it
            ' becomes 100 and the message is shown. "abc" fails to parse and also becomes 100. The
            ' stored value therefore always falls between 51 and 100.
            Dim res As Boolean = Integer.TryParse(txtRFIDTrendPercentageThreshold.Text, i)
            If res Then
                If i <= 50 Or i > 100 Then
                    res = False : i = 100
                End If
            Else
                i = 100
            End If
            If Not res Then 
                MsgBox("Invalid percentage for RFID Trend Percentage Threshold.  Value must be between 51-100")
                ' Resetting the text fires TextChanged, and because filling has finished, this
                ' marks the record dirty.
                txtRFIDTrendPercentageThreshold.Text = i
            End If
            .RFIDTrendPercentageThreshold = i
            .RFIDTrendThresholdMinScans = CInt(txtRFIDTrendMinimumScansForThreshold.Text)

            .RfidSmoothingCoefficient  = CDec(txtRFIDSmoothingCoefficient.Text)
            .RFIDEvaluationInterval = CInt(txtRFIDEvaluationInterval.Text)
            Dim iwid As ItemWithID
            iwid = cboRFIDEvaluationMode.SelectedItem
            ' With no selection, the previously stored method is left unchanged.
            If iwid IsNot Nothing Then .RFIDEvaluationMethod = iwid.ID
            .RFIDNullValuesToAverageScans  = CInt(txtRFIDNullValesToAverageScans.Text)
            .RFIDNullValuesToTrim  = CInt(txtRFIDNullValuesToTrim.Text)

            .RFIDMinSecondsBetweenActivities  = CInt(txtRFIDMinimumSecondsBetweenActivities.Text)

            .RFIDRequireActivityFromEntryAndExit  = chkRFIDRequireActivityEntryAndExitReaders.Checked
            .RFIDDebug  = chkRFIDDebug.Checked
            .RFIDEnableWiegandBadgeConversion = chkRFIDEnableWiegandBadgeConversion.Checked
            .DisplayTimeSinceLastSeenTimestamp = chkDisplayTimeSinceLastSeen.Checked
        End With
    End Sub

    Public Function GetForm() As System.Windows.Forms.Form Implements ISubSettingsForm.GetForm
        Return Me
    End Function

    Public Event SetRecordDirty As ISubSettingsForm.SetRecordDirtyEventHandler Implements ISubSettingsForm.SetRecordDirty

    ''' <summary>
    ''' Shared handler for every editable control. It only reports a change once LoadData has
    ''' cleared the filling flag.
    ''' </summary>
    Private Sub RFIDSettingChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRFIDRequireActivityEntryAndExitReaders.CheckedChanged, chkRFIDEnableWiegandBadgeConversion.CheckedChanged, txtRFIDNullValuesToTrim.TextChanged, txtRFIDMinimumSecondsBetweenActivities.TextChanged, txtRFIDNullValesToAverageScans.TextChanged, txtRFIDEvaluationInterval.TextChanged, txtRFIDSmoothingCoefficient.TextChanged, txtRFIDTrendMinimumScansForThreshold.TextChanged, txtRFIDTrendPercentageThreshold.TextChanged, txtTrendIntervalTimeoutms.TextChanged, txtTrendIntervalTimeoutms.TextChanged, chkRFIDDebug.CheckedChanged, cboRFIDEvaluationMode.SelectedIndexChanged, txtRFIDDownloadInterval.TextChanged, chkDisplayTimeSinceLastSeen.CheckedChanged
        If Not m_bFillingFields Then
            RaiseEvent SetRecordDirty(True)
        End If
    End Sub


End Class
