' A reader-profile settings panel for choosing a live validation type and editing its handheld
' timeout and PIN retry count. LoadReaderProfile fills the type list from the enum, selects the
' profile's stored type and shows the matching panel. SaveReaderProfile copies the control values
' back into the profile. m_rp holds the last loaded or saved profile, so changing the type can
' refill the fields from it. m_bFillingFields stops loading from raising SetRecordDirty.
Imports Ralvaria.Models

Public Class frmRdLiveValidations
    Implements ISubReaderProfileSettings

    Private Const DEFAULT_ONLINE_TIMEOUT As Integer = 2000
    Private m_rp As ReaderProfileData = Nothing
    Private m_bFillingFields As Boolean = False

    Public Event SetRecordDirty As ISubReaderProfileSettings.SetRecordDirtyEventHandler Implements ISubReaderProfileSettings.SetRecordDirty

    Enum LiveValidationType
        JALDELIX = 0
    End Enum

    Public Sub SaveReaderProfile(ByVal updateCommand As System.Data.Common.DbCommand, ByRef profileObj As ReaderProfileData) _
        Implements ISubReaderProfileSettings.SaveReaderProfile

        Dim lvType As LiveValidationType
        ' Only JALDELIX settings are written. With no selection or another type, the profile is left
        ' unchanged.
        If cboType.SelectedItem IsNot Nothing AndAlso [Enum].TryParse(cboType.SelectedItem.ToString, lvType) AndAlso lvType = LiveValidationType.JALDELIX Then

            SaveJALDELIXSettings(profileObj)

        End If

        ' Keeping the saved object means a later type change refills the fields from the values
        ' just saved, not the ones first loaded.
        If profileObj IsNot Nothing Then
            m_rp = profileObj
        End If

    End Sub

    Private Sub SaveJALDELIXSettings(ByRef profileObj As ReaderProfileData)

        ' The selected index stands in for the enum value because the list is filled in enum order
        ' and JALDELIX is 0.
        profileObj.live_validation_type = cboType.SelectedIndex
        profileObj.online_timeout = nudHandheldTimeout.Value
        profileObj.pin_retry_count = nudRetryPINCount.Value

    End Sub

    Private Sub LoadJaldelixSettings(profileObj As ReaderProfileData)
        ' Stored timeouts below 100 count as unset and show the 2000 default: 0 shows 2000, while
        ' 150 shows 150.
        nudHandheldTimeout.Value = If(profileObj.online_timeout >= 100, profileObj.online_timeout, DEFAULT_ONLINE_TIMEOUT)
        nudRetryPINCount.Value = profileObj.pin_retry_count
        pnlJaldelixSettings.Visible = True

    End Sub

    Private Sub HidePanels()
        pnlJaldelixSettings.Visible = False

    End Sub

    Public Sub LoadReaderProfile(ByVal drProfile As DataRow, ByVal profileObj As ReaderProfileData) _
        Implements ISubReaderProfileSettings.LoadReaderProfile

        ' This is set before any control changes, so SettingsChanged ignores the events that
        ' filling causes. It is cleared only at the end.
        m_bFillingFields = True

        m_rp = profileObj

        cboType.Items.Clear()
        HidePanels()

        ' Populate list of Validation types
        For Each lvType As LiveValidationType In [Enum].GetValues(GetType(LiveValidationType))
            cboType.Items.Add(lvType.ToString())
        Next

        If profileObj IsNot Nothing Then
            ' A stored number with no enum name turns into a digit string such as "5". That string
            ' matches no item, so nothing is selected and no panel is shown.
            Dim type As LiveValidationType = profileObj.live_validation_type

            If cboType.Items.Contains(type.ToString) Then
                cboType.SelectedItem = type.ToString
            End If

            If type = LiveValidationType.JALDELIX Then
                LoadJaldelixSettings(profileObj)
            End If
        End If

        m_bFillingFields = False
    End Sub

    Private Sub HandleTypeChanged(sender As Object, e As EventArgs) Handles cboType.SelectedIndexChanged
        ' This runs when Items.Clear empties the list during loading, which leaves the settings
        ' panel hidden.
        If cboType.SelectedItem = Nothing Then
            HidePanels()
            Return
        End If

        Dim lvType As LiveValidationType
        If [Enum].TryParse(cboType.SelectedItem.ToString, lvType) Then
            If lvType = LiveValidationType.JALDELIX Then
                pnlJaldelixSettings.Visible = True
                If m_rp IsNot Nothing Then
                    LoadJaldelixSettings(m_rp)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' A type change reaches this handler as well as HandleTypeChanged, so a change made by the
    ''' user also marks the record dirty.
    ''' </summary>
    Private Sub SettingsChanged(sender As Object, e As EventArgs) Handles cboType.SelectedIndexChanged, nudHandheldTimeout.ValueChanged, _
        nudRetryPINCount.ValueChanged
        If Not m_bFillingFields Then
            RaiseEvent SetRecordDirty(True)
        End If
    End Sub
End Class
