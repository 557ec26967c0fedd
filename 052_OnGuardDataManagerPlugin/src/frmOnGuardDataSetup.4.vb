Partial Public Class frmOnGuardDataSetup
    Inherits System.Windows.Forms.Form

    Private Sub chkFilterExpiredBadges_CheckedChanged(sender As Object, e As EventArgs) Handles chkFilterExpiredBadges.CheckedChanged
        lblExpiredDate.Enabled = chkFilterExpiredBadges.Checked
        nudFilterExpiredDateDays.Enabled = chkFilterExpiredBadges.Checked
    End Sub

    Private Sub btnAlarmCreateLogicalSourceAndDevice_Click(sender As Object, e As EventArgs) Handles btnAlarmCreateLogicalSourceAndDevice.Click

        Dim _status As String = ""

        ' Only an exactly empty prefix is rejected; whitespace passes.
        If txtAlarmLogicalDeviceReaderPrefix.Text = "" Then
            MsgBox("Please add Logical Device Reader Prefix")
            Exit Sub
        End If

        If MsgBox("This will create a Logical Devices for all readers", vbYesNo, "Are you Sure?") = vbYes Then

            ' The connection is created or loaded only after the user confirms.
            CreateOrLoadTestConnect()

            ' Devices are created only if the status check succeeds; _status then carries that
            ' call's message.
            If _testConnect.GetStatus(_status) Then

                If _testConnect.CreateLogicalSourceAndDevices(_status) Then
                    MsgBox("Success :" & _status)
                Else
                    MsgBox("Failure:" & vbCrLf & _status)
                End If

            Else
                MsgBox("Error Connecting: " & _status)
            End If

        End If

    End Sub

    Private Sub chkEnableVehiclesFromBadgeTypes_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableVehiclesFromBadgeTypes.CheckedChanged
        grbVehicles.Enabled = chkEnableVehiclesFromBadgeTypes.Checked
        ' Defaults are filled only into empty fields, so an existing mapping is kept. This runs on
        ' both check and uncheck.
        If String.IsNullOrEmpty(txtVehicleLicPlate.Text) Then
            txtVehicleLicPlate.Text = "SSNO"
        End If
        If String.IsNullOrEmpty(txtVehicleType.Text) Then
            txtVehicleType.Text = "ADDRESS"
        End If
        If String.IsNullOrEmpty(txtVehicleID.Text) Then
            txtVehicleID.Text = "MIDNAME"
        End If

    End Sub

    Private Sub btnDeleteSubscription_Click(sender As Object, e As EventArgs) Handles btnDeleteSubscription.Click
        Dim result As MsgBoxResult
        ' ToLower makes the check case-insensitive, so only descriptions containing "xpressentry"
        ' in any casing can be deleted.
        If txtSubName.Text.ToLower.Contains("xpressentry") = False Then
            MsgBox("Subscription Description must contain XPressEntry")
            Exit Sub
        End If
        result = MsgBox("This will delete the OpenAccess Business Event Subscription with description " & txtSubName.Text & ". This may affect other XPressEntry subscriptions. Are you sure you want to continue?", MsgBoxStyle.YesNo, "Delete Subscription")

        If result = MsgBoxResult.Yes Then
            Dim status As String = ""
            _testConnect.GetStatus(status)
            _testConnect.deleteSubscription(status, txtSubName.Text)
            ' Success is judged only by status being empty after deleteSubscription; the result of
            ' GetStatus is not checked.
            If status.Equals("") Then
                MessageBox.Show("Subscription with Description " & txtSubName.Text & " Deleted")
            Else
                MessageBox.Show("Error Deleting Subscription: " & status)
            End If
        End If

    End Sub

    Private Sub btnCheckSubscriptions_Click(sender As Object, e As EventArgs) Handles btnCheckSubscriptions.Click
        Dim msg As String = ""
        Dim subscriptionList As List(Of String) = _testConnect.getSubscription(msg)
        ' A Nothing list and an empty list are both reported as an error, with msg holding the
        ' reason.
        If subscriptionList Is Nothing OrElse subscriptionList.Count = 0 Then
            MsgBox("Error Retrieving List of Subscriptions related to XPressEntry: " & msg)
            Exit Sub
        End If
        Dim subList As String = ""
        For Each s As String In subscriptionList
            subList += s & vbCrLf
        Next
        MsgBox("List of Subscriptions related to XPressEntry: " & vbCrLf & subList)
    End Sub

    Private Sub chkUserGenderSync_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableUserGenderSync.CheckedChanged
        cboUserGenderFields.Enabled = chkEnableUserGenderSync.Checked
    End Sub

    ''' <summary>
    ''' Shared by three checkboxes. The visitor filter option is enabled only when visitors aren't
    ''' excluded and at least one badge filter is on. The expired-badge box also fires the handler
    ''' for its day controls, so both handlers run on each change.
    ''' </summary>
    Private Sub chkFilterActiveBadge_CheckedChanged(sender As Object, e As EventArgs) Handles chkCardholdersOnlyNoVisitors.CheckedChanged, chkFilterActiveBadge.CheckedChanged, chkFilterExpiredBadges.CheckedChanged
        Dim visitorEnabled As Boolean = False
        If Not chkCardholdersOnlyNoVisitors.Checked Then
            If chkFilterActiveBadge.Checked OrElse chkFilterExpiredBadges.Checked Then
                visitorEnabled = True
            End If
        End If

        chkApplyFilterVisitors.Enabled = visitorEnabled
    End Sub

End Class
