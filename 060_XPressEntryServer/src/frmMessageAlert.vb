' Edits the SMS download settings held in g_Settings. LoadData copies the settings into the
' controls and SaveData copies them back. The download schedule is stored as a raw string in the
' frequency box's Tag, while its Text shows a readable version. Any user edit raises
' SetRecordDirty, but edits made while LoadData fills the controls do not.
Imports Ralvaria.ScheduleTimer

Public Class frmMessageAlert
    Implements ISubSettingsForm

    ''' <summary>
    ''' True only while LoadData is filling the controls, so SettingsChanged can ignore those
    ''' programmatic changes.
    ''' </summary>
    Private m_bFillingFields As Boolean = False


    Public Event SetRecordDirty(bIsChanged As Boolean) Implements ISubSettingsForm.SetRecordDirty

    Public Sub LoadData() Implements ISubSettingsForm.LoadData
        m_bFillingFields = True
        txtTwilioAccountId.Text = g_Settings.TwilioAccountID
        txtTwilioAuth.Text = g_Settings.TwilioAuthentication
        txtTwilioPhoneNumber.Text = g_Settings.TwilioPhoneNumber
        txttwilioDownloadFrequency.Tag = g_Settings.TwilioDownloadScheduleTime
        ' Setting Text fires TextChanged, which SettingsChanged ignores because the flag is set.
        txttwilioDownloadFrequency.Text = modSchedule.BuildReadableIntervalString(g_Settings.TwilioDownloadScheduleTime)
        chkEnableTwilioSMSDownload.Checked = g_Settings.TwilioEnableSMSDownload
        m_bFillingFields = False
    End Sub

    Public Sub SaveData() Implements ISubSettingsForm.SaveData
        g_Settings.TwilioAccountID = txtTwilioAccountId.Text
        g_Settings.TwilioAuthentication = txtTwilioAuth.Text
        g_Settings.TwilioPhoneNumber = txtTwilioPhoneNumber.Text
        ' Reads the Tag rather than the Text, because the Text holds only the readable form of the
        ' schedule.
        g_Settings.TwilioDownloadScheduleTime = CType(txttwilioDownloadFrequency.Tag, String)
        g_Settings.TwilioEnableSMSDownload = chkEnableTwilioSMSDownload.Checked
    End Sub

    Public Function GetForm() As Form Implements ISubSettingsForm.GetForm
        Return Me
    End Function

    Private Sub btnDownloadSMSNow_Click(sender As Object, e As EventArgs) Handles btnDownloadSMSNow.Click
        ' Does nothing when no service client exists.
        If g_cXPEAPIServiceClient IsNot Nothing Then g_cXPEAPIServiceClient.DownloadSMSDataNow()
    End Sub

    Private Sub btnSetDownloadFrequency_Click(sender As Object, e As EventArgs) Handles btnSetDownloadFrequency.Click
        SetIntervalToTextBox(txttwilioDownloadFrequency)
    End Sub

    Private Sub btnClearDownloadFrequency_Click(sender As Object, e As EventArgs) Handles btnClearDownloadFrequency.Click
        ' Clearing the Text raises the dirty event, and SaveData then stores an empty schedule
        ' string.
        txttwilioDownloadFrequency.Tag = ""
        txttwilioDownloadFrequency.Text = ""
    End Sub

    Private Sub SettingsChanged(sender As Object, e As EventArgs) Handles txtTwilioPhoneNumber.TextChanged, txtTwilioAuth.TextChanged, txtTwilioAccountId.TextChanged, _
        txttwilioDownloadFrequency.TextChanged, chkEnableTwilioSMSDownload.CheckedChanged
        If m_bFillingFields Then Return
        RaiseEvent SetRecordDirty(True)
    End Sub

    Private Sub SetIntervalToTextBox(ByRef txt As TextBox)
        Dim strInterval As String = txt.Tag
        Dim dtStartTime As DateTime

        Dim ctlScheduleInterval As New frmScheduledInterval

        ' The Tag and Text change only when the dialog returns OK, so a cancelled dialog keeps the
        ' old schedule.
        If ctlScheduleInterval.ShowScheduleTimerInterval(strInterval, dtStartTime) = Windows.Forms.DialogResult.OK Then
            txt.Tag = strInterval
            txt.Text = modSchedule.BuildReadableIntervalString(strInterval)
        End If
    End Sub
End Class
