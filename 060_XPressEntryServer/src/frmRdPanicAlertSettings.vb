' Backs a reader-profile settings panel for panic alerts, moving values between a profile object
' and checkboxes and numeric spinners. LoadReaderProfile copies the enable flag and a JSON
' dictionary string into the controls while m_bFillingFields suppresses dirty notifications;
' SaveReaderProfile writes the enable flag back and re-serializes the controls under the same JSON
' keys. Change handlers raise SetRecordDirty so the host knows there are unsaved edits. A
' select-all checkbox is kept in step with the six chkF1 to chkF6 checkboxes by detaching the
' opposite handlers during each programmatic update.
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports System.Data
Imports System.Data.Common
Imports Ralvaria.XPressEntry
Imports Ralvaria.Models
Imports Ralvaria.Forms

Public Class frmRdPanicAlertSettings
    Implements ISubReaderProfileSettings
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' True only while LoadReaderProfile fills controls; every dirty-raising path checks it, so
    ''' loading a profile never marks the record dirty even though each assignment fires a change
    ''' handler.
    ''' </summary>
    Private m_bFillingFields As Boolean = False

    Public Event SetRecordDirty(bDirty As Boolean) Implements ISubReaderProfileSettings.SetRecordDirty
    Private Sub SetRecordDirtyLocal()
        If m_bFillingFields = False Then
            RaiseEvent SetRecordDirty(True)
        End If
    End Sub

    Public Sub LoadReaderProfile(drProfile As DataRow, profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.LoadReaderProfile
        ' Set before any control is assigned, because each assignment raises CheckedChanged or
        ' ValueChanged.
        m_bFillingFields = True
        Me.chkEnablePanicAlert.Checked = profileObj.enable_panic_alert
        ' Applied whether or not settings JSON exists; when the string is null or empty, every
        ' other control keeps whatever value it already had.
        EnableDisablePanicAlertControls(profileObj.enable_panic_alert)
        If profileObj.panic_alert_settings IsNot Nothing AndAlso Not String.IsNullOrEmpty(profileObj.panic_alert_settings) Then
            ' Newtonsoft fills an Object-valued dictionary with JSON primitives (Boolean, Long,
            ' Double, String), which the helper functions convert with CBool and CDec.
            Dim panicAlertSettings As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(profileObj.panic_alert_settings)
            If panicAlertSettings IsNot Nothing Then
                ' If an assignment throws, for example a spinner value outside its
                ' Minimum/Maximum, the remaining assignments are skipped and those controls keep
                ' their previous values.
                Try
                    Me.chkF1.Checked = GetPanicAlertSettingBool(panicAlertSettings, "f1", False)
                    Me.chkF2.Checked = GetPanicAlertSettingBool(panicAlertSettings, "f2", False)
                    Me.chkF3.Checked = GetPanicAlertSettingBool(panicAlertSettings, "f3", False)
                    Me.chkF4.Checked = GetPanicAlertSettingBool(panicAlertSettings, "f4", False)
                    Me.chkF5.Checked = GetPanicAlertSettingBool(panicAlertSettings, "f5", False)
                    Me.chkF6.Checked = GetPanicAlertSettingBool(panicAlertSettings, "f6", False)
                    Me.chkOnScreenButton.Checked = GetPanicAlertSettingBool(panicAlertSettings, "on_screen_button", False)
                    Me.chkVibrate.Checked = GetPanicAlertSettingBool(panicAlertSettings, "vibrate_on_trigger", False)
                    Me.chkSetLimitForPanicAlerts.Checked = GetPanicAlertSettingBool(panicAlertSettings, "set_limit_for_sending_panic_alerts", False)
                    Me.chkConfirmPanicAfterSending.Checked = GetPanicAlertSettingBool(panicAlertSettings, "confirm_panic_alert_after_sending", False)
                    Me.chkConfirmPanicBeforeSending.Checked = GetPanicAlertSettingBool(panicAlertSettings, "confirm_panic_alert_before_sending", False)
                    ' A stored 15 arrives as a Long and becomes 15D; a missing key gives 10. The
                    ' resulting ValueChanged updates the label but cannot mark the record dirty
                    ' while loading.
                    Me.nudPanicAlertTiggerInterval.Value = GetPanicAlertSettingDecimal(panicAlertSettings, "panic_trigger_interval", 10)
                    Me.nudMaxPanicAlerts.Value = GetPanicAlertSettingDecimal(panicAlertSettings, "max_number_of_panic_alerts_in_interval", 10)
                    ' The checkbox handler only runs when Checked actually changes, so this call
                    ' makes the limit controls' enabled state match even when the stored value
                    ' equals the current one. It also runs after the call above, so it decides
                    ' lblPanicTriggerCount.Enabled.
                    EnableLimitForSendingPanicAlerts(GetPanicAlertSettingBool(panicAlertSettings, "set_limit_for_sending_panic_alerts", False))
                Catch ex As Exception
                End Try
            End If
        End If

        m_bFillingFields = False
    End Sub

    ''' <summary>
    ''' A missing key or a value CDec cannot convert, such as the string "abc", yields defaultValue.
    ''' </summary>
    Private Function GetPanicAlertSettingDecimal(panicAlertSettings As Dictionary(Of String, Object), settingName As String, defaultValue As Decimal) As Decimal
        Try
            If (panicAlertSettings.ContainsKey(settingName)) Then
                Return CDec(panicAlertSettings(settingName))
            Else
                Return defaultValue
            End If
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' CBool accepts Booleans, numbers (nonzero is True) and strings such as "True"; anything it
    ''' rejects, such as "yes", yields defaultValue.
    ''' </summary>
    Private Function GetPanicAlertSettingBool(panicAlertSettings As Dictionary(Of String, Object), settingName As String, defaultValue As Boolean) As Boolean
        Try
            If (panicAlertSettings.ContainsKey(settingName)) Then
                Return CBool(panicAlertSettings(settingName))
            Else
                Return defaultValue
            End If
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Only profileObj is changed here; updateCommand is not used by this panel.
    ''' </summary>
    Public Sub SaveReaderProfile(updateCommand As DbCommand, ByRef profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.SaveReaderProfile
        profileObj.enable_panic_alert = chkEnablePanicAlert.Checked
        profileObj.panic_alert_settings = BuildPanicAlertSettingsJson()
    End Sub

    ''' <summary>
    ''' Keys must match those read in LoadReaderProfile; a key spelled differently here reads back
    ''' as its default on the next load.
    ''' </summary>
    Private Function BuildPanicAlertSettingsJson() As String
        Return JsonConvert.SerializeObject(New Dictionary(Of String, Object) From {
            {"f1", Me.chkF1.Checked},
            {"f2", Me.chkF2.Checked},
            {"f3", Me.chkF3.Checked},
            {"f4", Me.chkF4.Checked},
            {"f5", Me.chkF5.Checked},
            {"f6", Me.chkF6.Checked},
            {"on_screen_button", Me.chkOnScreenButton.Checked},
            {"vibrate_on_trigger", Me.chkVibrate.Checked},
            {"confirm_panic_alert_after_sending", Me.chkConfirmPanicAfterSending.Checked},
            {"confirm_panic_alert_before_sending", Me.chkConfirmPanicBeforeSending.Checked},
            {"panic_trigger_interval", Me.nudPanicAlertTiggerInterval.Value},
            {"max_number_of_panic_alerts_in_interval", Me.nudMaxPanicAlerts.Value},
            {"set_limit_for_sending_panic_alerts", Me.chkSetLimitForPanicAlerts.Checked}
        })
    End Function

    ''' <summary>
    ''' Callers detach the six CheckedChanged handlers before calling this.
    ''' </summary>
    Private Sub setPanicButtonStatus(ByVal [checked] As Boolean)
        Me.chkF1.Checked = [checked]
        Me.chkF2.Checked = [checked]
        Me.chkF3.Checked = [checked]
        Me.chkF4.Checked = [checked]
        Me.chkF5.Checked = [checked]
        Me.chkF6.Checked = [checked]
    End Sub

    ''' <summary>
    ''' Recomputes chkAll as the AND of all six. With all checked, unchecking chkF3 clears chkAll
    ''' without clearing the other five.
    ''' </summary>
    Private Sub chkPanicAlertsSettings_CheckedChanged(sender As Object, e As EventArgs) Handles chkF6.CheckedChanged, chkF5.CheckedChanged, chkF4.CheckedChanged, chkF3.CheckedChanged, chkF2.CheckedChanged, chkF1.CheckedChanged
        Dim allBtnsChked As Boolean = (Me.chkF1.Checked AndAlso Me.chkF2.Checked AndAlso Me.chkF3.Checked AndAlso Me.chkF4.Checked AndAlso Me.chkF5.Checked AndAlso Me.chkF6.Checked)

        ' The chkAll handler is detached while this is assigned, so chkAll only mirrors the buttons.
        RemoveHandler Me.chkAll.CheckedChanged, AddressOf Me.chkAll_checkedchanged
        ' If chkAll's handler were attached, clearing chkAll here would run it and uncheck all six
        ' buttons.
        Me.chkAll.Checked = allBtnsChked
        AddHandler Me.chkAll.CheckedChanged, AddressOf Me.chkAll_checkedchanged
        ' During loading this still keeps chkAll in step, but no dirty event is raised.
        setRecordDirtyIfNotFillingFields()
    End Sub

    Private Sub setRecordDirtyIfNotFillingFields()
        If m_bFillingFields = True Then
            Return
        End If

        RaiseEvent SetRecordDirty(True)
    End Sub

    ''' <summary>
    ''' These four have no dependent controls, so a change only marks the record dirty.
    ''' </summary>
    Private Sub chk_CheckedChanged(sender As Object, e As EventArgs) Handles chkOnScreenButton.CheckedChanged, chkVibrate.CheckedChanged, chkConfirmPanicBeforeSending.CheckedChanged, chkConfirmPanicAfterSending.CheckedChanged
        SetRecordDirtyLocal()
    End Sub

    ''' <summary>
    ''' Reached from user clicks, since the mirror handler detaches this one before assigning
    ''' chkAll.
    ''' </summary>
    Private Sub chkAll_checkedchanged(sender As Object, e As EventArgs) Handles chkAll.CheckedChanged
        If m_bFillingFields = True Then
            Return
        End If

        Dim bChkStatus As Boolean = Me.chkAll.Checked
        ' Without detaching, each of the six assignments would re-run the mirror handler: when
        ' checking all, chkAll would be forced back to False while only some buttons were set, and
        ' one dirty event would be raised per button.
        RemoveHandler Me.chkF1.CheckedChanged, AddressOf Me.chkPanicAlertsSettings_CheckedChanged
        RemoveHandler Me.chkF2.CheckedChanged, AddressOf Me.chkPanicAlertsSettings_CheckedChanged
        RemoveHandler Me.chkF3.CheckedChanged, AddressOf Me.chkPanicAlertsSettings_CheckedChanged
        RemoveHandler Me.chkF4.CheckedChanged, AddressOf Me.chkPanicAlertsSettings_CheckedChanged
        RemoveHandler Me.chkF5.CheckedChanged, AddressOf Me.chkPanicAlertsSettings_CheckedChanged
        RemoveHandler Me.chkF6.CheckedChanged, AddressOf Me.chkPanicAlertsSettings_CheckedChanged

        setPanicButtonStatus(bChkStatus)
        ' One dirty event for the whole bulk change.
        SetRecordDirtyLocal()

        AddHandler Me.chkF1.CheckedChanged, AddressOf Me.chkPanicAlertsSettings_CheckedChanged
        AddHandler Me.chkF2.CheckedChanged, AddressOf Me.chkPanicAlertsSettings_CheckedChanged
        AddHandler Me.chkF3.CheckedChanged, AddressOf Me.chkPanicAlertsSettings_CheckedChanged
        AddHandler Me.chkF4.CheckedChanged, AddressOf Me.chkPanicAlertsSettings_CheckedChanged
        AddHandler Me.chkF5.CheckedChanged, AddressOf Me.chkPanicAlertsSettings_CheckedChanged
        AddHandler Me.chkF6.CheckedChanged, AddressOf Me.chkPanicAlertsSettings_CheckedChanged
    End Sub

    ''' <summary>
    ''' Greys out the button groups and trigger labels when panic alerts are off, and marks the
    ''' record dirty.
    ''' </summary>
    Private Sub chkEnablePanicAlert_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnablePanicAlert.CheckedChanged
        EnableDisablePanicAlertControls(Me.chkEnablePanicAlert.Checked)
        SetRecordDirtyLocal()
    End Sub

    ''' <summary>
    ''' The spinners have no separate dirty call; UpdatePanicIntervalLabel raises it.
    ''' </summary>
    Private Sub nudPanicAlertTiggerInterval_ValueChanged(sender As Object, e As EventArgs) Handles nudPanicAlertTiggerInterval.ValueChanged
        UpdatePanicIntervalLabel()
    End Sub

    Private Sub nudMaxPanicAlerts_ValueChanged(sender As Object, e As EventArgs) Handles nudMaxPanicAlerts.ValueChanged
        UpdatePanicIntervalLabel()
    End Sub

    Private Sub UpdatePanicIntervalLabel()
        ' With nudMaxPanicAlerts at 5 and the interval at 10 this reads "You can send a maximun of
        ' 5 panic alerts in 10 minute".
        Me.lblPanicTriggerCount.Text = "You can send a maximun of " & Me.nudMaxPanicAlerts.Value.ToString() & " panic alerts in " & Me.nudPanicAlertTiggerInterval.Value.ToString() & " minute"
        SetRecordDirtyLocal()
    End Sub

    Private Sub chkSetLimitForPanicAlerts_CheckedChanged(sender As Object, e As EventArgs) Handles chkSetLimitForPanicAlerts.CheckedChanged
        EnableLimitForSendingPanicAlerts(Me.chkSetLimitForPanicAlerts.Checked)
        SetRecordDirtyLocal()
    End Sub

    ''' <summary>
    ''' lblPanicTriggerCount is also set by EnableLimitForSendingPanicAlerts, so whichever of the
    ''' two runs last decides its state.
    ''' </summary>
    Private Sub EnableDisablePanicAlertControls(bEnable As Boolean)
        gbPanicButtons.Enabled = bEnable
        gbPanicButtonSettings.Enabled = bEnable
        lblPanicTriggerText.Enabled = bEnable
        lblPanicTriggerCount.Enabled = bEnable
    End Sub

    ''' <summary>
    ''' Gates only the limit spinners and their labels; the limit values are still saved when
    ''' disabled.
    ''' </summary>
    Private Sub EnableLimitForSendingPanicAlerts(bEnableLimit As Boolean)
        lblPanicInterval.Enabled = bEnableLimit
        lblNumberOfPanicAlerts.Enabled = bEnableLimit
        nudPanicAlertTiggerInterval.Enabled = bEnableLimit
        nudMaxPanicAlerts.Enabled = bEnableLimit
        lblPanicTriggerCount.Enabled = bEnableLimit
    End Sub
End Class
