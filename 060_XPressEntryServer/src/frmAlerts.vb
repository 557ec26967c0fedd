' Settings sub-form for alert options: two numeric email timing values and four alert-type choices
' for muster, RFID error, data manager error and panic. LoadData copies values from the shared
' modXpressEntry.g_Settings object into the controls, and SaveData copies them back. Edits reach
' g_Settings only when SaveData runs. Every control's change event goes to SettingsChanged, which
' raises SetRecordDirty so the host can track unsaved edits. The m_bFillingFields flag mutes that
' event while LoadData is filling the controls.
#Region "References"

Imports System.Data.SqlClient
Imports Ralvaria.Forms

#End Region

Public Class frmAlerts : Implements ISubSettingsForm


#Region "Variables"

    ''' <summary>
    ''' Set True for the whole of LoadData, so the change events fired by its own assignments do not
    ''' mark the record dirty.
    ''' </summary>
    Dim m_bFillingFields As Boolean = False

#End Region

#Region "ISubSettingsForm Implementation"
    Public Event SetRecordDirty As ISubSettingsForm.SetRecordDirtyEventHandler Implements ISubSettingsForm.SetRecordDirty

    Public Sub LoadData() Implements ISubSettingsForm.LoadData
        m_bFillingFields = True

        nudMaxTimeToHoldEmail.Value = modXpressEntry.g_Settings.MaxTimeToHoldEmail
        nudSendEmailIfNotSeen.Value = modXpressEntry.g_Settings.SendEmailIfNotSeen

        Dim cboArray = New ComboBox() {cboAlertTypeOnMuster,
                                      cboAlertTypeOnRFIDError,
                                      cboAlertTypeOnDataManagerError,
                                       cboAlertTypeOnPanic}

        'Populate Combo Boxes
        For Each cbo In cboArray
            ' Clearing first stops repeated LoadData calls from adding duplicate items. The IDs
            ' written to settings are -1, 0, 1 and 3, with no 2.
            cbo.Items.Clear()
            cbo.Items.Add(New ItemWithID("None", -1))
            cbo.Items.Add(New ItemWithID("Text/SMS", 0))
            cbo.Items.Add(New ItemWithID("Email", 1))
            cbo.Items.Add(New ItemWithID("Text/SMS + Email", 3))
        Next

        'Select the Combo Box Value that matches the setting value
        For i As Integer = 0 To cboAlertTypeOnMuster.Items.Count - 1
            ' Finds the first item whose ID equals the stored setting. If nothing matches, for
            ' example a stored 2, no index is set and the combo stays unselected after Clear.
            ' SaveData would then write 0 for it.
            Dim item As ItemWithID = cboAlertTypeOnMuster.Items(i)
            If item IsNot Nothing Then
                If item.ID = modXpressEntry.g_Settings.AlertTypeOnMuster Then
                    cboAlertTypeOnMuster.SelectedIndex = i
                    Exit For
                End If
            End If
        Next

        'Select the Combo Box Value that matches the setting value
        For i As Integer = 0 To cboAlertTypeOnRFIDError.Items.Count - 1
            Dim item As ItemWithID = cboAlertTypeOnRFIDError.Items(i)
            If item IsNot Nothing Then
                If item.ID = modXpressEntry.g_Settings.AlertTypeOnRFIDError Then
                    cboAlertTypeOnRFIDError.SelectedIndex = i
                    Exit For
                End If
            End If
        Next

        'Select the Combo Box Value that matches the setting value
        For i As Integer = 0 To cboAlertTypeOnDataManagerError.Items.Count - 1
            Dim item As ItemWithID = cboAlertTypeOnDataManagerError.Items(i)
            If item IsNot Nothing Then
                If item.ID = modXpressEntry.g_Settings.AlertTypeOnDataManagerError Then
                    cboAlertTypeOnDataManagerError.SelectedIndex = i
                    Exit For
                End If
            End If
        Next

        'Select the Combo Box Value that matches the setting value
        For i As Integer = 0 To cboAlertTypeOnPanic.Items.Count - 1
            Dim item As ItemWithID = cboAlertTypeOnPanic.Items(i)
            If item IsNot Nothing Then
                If item.ID = modXpressEntry.g_Settings.AlertTypeOnPanic Then
                    cboAlertTypeOnPanic.SelectedIndex = i
                    Exit For
                End If
            End If
        Next

        ' Cleared only after every control is set, so user edits from here on raise
        ' SetRecordDirty.
        m_bFillingFields = False
    End Sub

    Public Sub SaveData() Implements ISubSettingsForm.SaveData
        ' NumericUpDown.Value is a Decimal, so it is converted to the settings property's type
        ' when assigned.
        modXpressEntry.g_Settings.MaxTimeToHoldEmail = nudMaxTimeToHoldEmail.Value
        modXpressEntry.g_Settings.SendEmailIfNotSeen = nudSendEmailIfNotSeen.Value

        ' SelectedItem is Nothing when no item is chosen. In that case 0 is stored, which is the
        ' ID of the "Text/SMS" entry, not the -1 of "None". The same rule applies to the three
        ' combos below.
        Dim item As ItemWithID = cboAlertTypeOnMuster.SelectedItem
        If item IsNot Nothing Then
            modXpressEntry.g_Settings.AlertTypeOnMuster = item.ID
        Else
            modXpressEntry.g_Settings.AlertTypeOnMuster = 0
        End If

        item = cboAlertTypeOnRFIDError.SelectedItem
        If item IsNot Nothing Then
            modXpressEntry.g_Settings.AlertTypeOnRFIDError = item.ID
        Else
            modXpressEntry.g_Settings.AlertTypeOnRFIDError = 0
        End If

        item = cboAlertTypeOnDataManagerError.SelectedItem
        If item IsNot Nothing Then
            modXpressEntry.g_Settings.AlertTypeOnDataManagerError = item.ID
        Else
            modXpressEntry.g_Settings.AlertTypeOnDataManagerError = 0
        End If
        item = cboAlertTypeOnPanic.SelectedItem
        If item IsNot Nothing Then
            modXpressEntry.g_Settings.AlertTypeOnPanic = item.ID
        Else
            modXpressEntry.g_Settings.AlertTypeOnPanic = 0
        End If
    End Sub

    ''' <summary>
    ''' Returns this instance so the host settings window can show or embed it through the
    ''' interface.
    ''' </summary>
    Public Function GetForm() As Form Implements ISubSettingsForm.GetForm
        Return Me
    End Function

    Private Sub SettingsChanged(sender As Object, e As EventArgs) Handles cboAlertTypeOnMuster.SelectedIndexChanged,
                                                                           cboAlertTypeOnRFIDError.SelectedIndexChanged,
                                                                           cboAlertTypeOnDataManagerError.SelectedIndexChanged,
                                                                           nudMaxTimeToHoldEmail.ValueChanged,
                                                                           nudSendEmailIfNotSeen.ValueChanged,
                                                                           cboAlertTypeOnPanic.SelectedIndexChanged
        ' Skips programmatic changes made during LoadData; only user edits flag the record as
        ' dirty.
        If m_bFillingFields Then Return
        RaiseEvent SetRecordDirty(True)
    End Sub

#End Region
End Class
