' Edits the muster-related values held in g_Settings. LoadData copies each setting into its
' control while m_bFillingFields is set, so the change events it triggers do not mark the record
' dirty. After that, any user edit raises SetRecordDirty, and SaveData copies every control back
' to the same g_Settings property. The form also offers a confirmed SQL update that wipes every
' user's current location, and asks for confirmation before occupancy updates are disabled.
Imports Ralvaria.DatabaseSync

Public Class frmMusterGeneral : Implements ISubSettingsForm

    Public Event SetRecordDirty As ISubSettingsForm.SetRecordDirtyEventHandler Implements ISubSettingsForm.SetRecordDirty
    ''' <summary>
    ''' True only while LoadData is assigning controls, so the change handlers can tell programmatic
    ''' fills from user edits.
    ''' </summary>
    Private m_bFillingFields As Boolean = False

    Public Sub LoadData() Implements ISubSettingsForm.LoadData

        ' Must be set before the first assignment, because each assignment below fires a
        ' TextChanged or CheckedChanged handler.
        m_bFillingFields = True

        chkEmailReportOnMusterFinish.Checked = g_Settings.EnableMusterEmails
        txtMusterEmails.Text = g_Settings.MusterEmails
        txtFinishedMusterReportName.Text = g_Settings.MusterReportName
        chkShowAndSortByLastReaderScan.Checked = g_Settings.ShowAndSortByLastReaderScan
        chkAllowStartMuster.Checked = g_Settings.AllowStartMuster
        chkMusterUsersInMusterZonesOnMusterStart.Checked = g_Settings.MusterUsersInMusterZonesOnStart

        chkEnableMusterOnSMS.Checked = g_Settings.EnableMusterOnSMS
        txtAlertMessageBody.Text = g_Settings.NotifyMusterBody
        txtAlertMusterResponse.Text = g_Settings.NotifyMusterResponse
        txtAlertSOSResponse.Text = g_Settings.NotifySOSResponse
        txtMusterEventcancelled.Text = g_Settings.NotifyCancelBody

        chkDisableUserOccupancy.Checked = g_Settings.DisableUserOccupancyUpdates
        m_bFillingFields = False
    End Sub

    ''' <summary>
    ''' Writes each control value unvalidated and untrimmed into g_Settings, mirroring LoadData
    ''' field for field.
    ''' </summary>
    Public Sub SaveData() Implements ISubSettingsForm.SaveData

        g_Settings.EnableMusterEmails = chkEmailReportOnMusterFinish.Checked
        g_Settings.MusterEmails = txtMusterEmails.Text
        g_Settings.MusterReportName = txtFinishedMusterReportName.Text
        g_Settings.ShowAndSortByLastReaderScan = chkShowAndSortByLastReaderScan.Checked
        g_Settings.AllowStartMuster = chkAllowStartMuster.Checked
        g_Settings.MusterUsersInMusterZonesOnStart = chkMusterUsersInMusterZonesOnMusterStart.Checked

        g_Settings.EnableMusterOnSMS = chkEnableMusterOnSMS.Checked
        g_Settings.NotifyMusterBody = txtAlertMessageBody.Text
        g_Settings.NotifyMusterResponse = txtAlertMusterResponse.Text
        g_Settings.NotifySOSResponse = txtAlertSOSResponse.Text
        g_Settings.NotifyCancelBody = txtMusterEventcancelled.Text

        g_Settings.DisableUserOccupancyUpdates = chkDisableUserOccupancy.Checked

    End Sub

    Public Function GetForm() As Form Implements ISubSettingsForm.GetForm
        Return Me
    End Function

    ''' <summary>
    ''' One shared handler for every editable control; any user change marks the record dirty.
    ''' </summary>
    Private Sub SettingsChanged(sender As Object, e As EventArgs) Handles txtFinishedMusterReportName.TextChanged, chkEmailReportOnMusterFinish.CheckedChanged, txtMusterEmails.TextChanged, chkShowAndSortByLastReaderScan.CheckedChanged,
        chkAllowStartMuster.CheckedChanged, chkMusterUsersInMusterZonesOnMusterStart.CheckedChanged, chkEnableMusterOnSMS.CheckedChanged, txtAlertMessageBody.TextChanged,
        txtAlertSOSResponse.TextChanged, txtMusterEventcancelled.TextChanged, txtAlertMusterResponse.TextChanged, chkDisableUserOccupancy.CheckedChanged

        If Not m_bFillingFields Then
            RaiseEvent SetRecordDirty(True)
        End If
    End Sub

    Private Sub btnClearAllUserLocations_Click(sender As Object, e As EventArgs) Handles btnClearAllUserLocations.Click
        If MsgBox("This will clear the locations of all users in the database. Use wisely.", MsgBoxStyle.YesNo, "Are you Sure?") = MsgBoxResult.Yes Then
            ' Nulls the zone and both timestamps on every row whose deleted_at is NULL and stamps
            ' updated_at; soft-deleted rows are left as they are.
            Dim sSql As String = "UPDATE user_occupancy SET current_zone_id=NULL,current_zone_timestamp=NULL,last_seen_timestamp=NULL, updated_at=NOW() WHERE deleted_at IS NULL"
            Dim sErrorMessage As String = ""
            ' Failure is reported only through sErrorMessage; an empty string counts as success,
            ' and success shows no message.
            ExecuteNonQuery(sSql, sErrorMessage, Nothing, Nothing, 0)
            If sErrorMessage <> "" Then
                MsgBox("User locations were not cleared: " & sErrorMessage, MsgBoxStyle.Exclamation, "Clear All User Locations")
            End If
        End If
    End Sub

    ''' <summary>
    ''' The prompt appears only when the box becomes checked by the user; declining unchecks it,
    ''' which fires SettingsChanged again, so the record still ends up dirty.
    ''' </summary>
    Private Sub chkDisableUserOccupancy_CheckedChanged(sender As Object, e As EventArgs) Handles chkDisableUserOccupancy.CheckedChanged
        If m_bFillingFields = False Then
            If chkDisableUserOccupancy.Checked Then
                If MsgBox("This will Disable Sending User Occupancies to All of XPressEntry.", MsgBoxStyle.YesNo, "Are you Sure?") <> MsgBoxResult.Yes Then
                    chkDisableUserOccupancy.Checked = False
                End If
            End If
        End If
    End Sub

End Class
