' A modal settings dialog for a Bluvision event-stream source, either Azure Event Hubs or an AWS
' stream. It works on a clone of the caller's option table: Load copies entries into controls, and
' BuildOptionsHashTable writes controls back on OK or Test Connect. One BluvisionDataManager is
' reused for connection tests and policy lookups, and it is re-fed the current table each time.
' Muster policies are stored as a comma-separated ID string in txtMusterPolicyIDs, which follows
' the checked list through a deferred ItemCheck handler that m_bLoadingForm mutes while Load
' checks the saved IDs.
Imports Azure.Messaging.EventHubs
Imports Ralvaria.Models
Imports System.Threading

Public Class frmBluvisionDataManager

    ''' <summary>
    ''' Stays True for the whole of Load so the ItemCheck handler does not schedule text rewrites
    ''' while saved policy IDs are being checked.
    ''' </summary>
    Private m_bLoadingForm As Boolean = False
    Private sBadgeFields() As String = {"deviceId", "eddystoneUidInstance", "iBeaconUuidValue"}
    Private m_htOptions As Hashtable
    Private m_dbConnInternal As Ralvaria.Utilities.cDb = Nothing

    ''' <summary>
    ''' Created on first use and kept for the life of the form, so Load and every Test Connect share
    ''' one instance.
    ''' </summary>
    Private m_TestBluvisionDM As BluvisionDataManager

    Public Function ShowBluvisionDataSetup(ByRef htOptions As Hashtable, ByVal db As Ralvaria.Utilities.cDb) As DialogResult


        m_dbConnInternal = db
        ' Hashtable.Clone is shallow, but every value written back is a String, Decimal or Boolean
        ' that is replaced outright, so edits never reach the caller's table unless OK copies it
        ' back.
        m_htOptions = If(htOptions Is Nothing, Nothing, CType(htOptions.Clone(), Hashtable))

        ShowBluvisionDataSetup = Me.ShowDialog()
        ' ByRef hands back the edited copy only on OK, so Test Connect and Cancel leave the caller's table as it was.
        If ShowBluvisionDataSetup = DialogResult.OK Then htOptions = m_htOptions
    End Function

    Private Sub frmBluvisionDataSetup_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Only OK accepts; Cancel or the window's close box hands back Cancel.
        If Me.DialogResult <> System.Windows.Forms.DialogResult.OK Then Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub frmBluvisionDataSetup_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m_bLoadingForm = True
        Dim sError As String

        If m_htOptions Is Nothing Then
            m_htOptions = New Hashtable
        End If

        cboBadgeNoField.Items.Clear()
        For Each badge As String In sBadgeFields
            cboBadgeNoField.Items.Add(badge)
        Next

        cboRegion.Items.Clear()
        ' Each item shows the region's display name and carries its SystemName as ID. That ID is
        ' what gets saved as aws_region and matched when the dialog is reopened.
        For Each region As Amazon.RegionEndpoint In Amazon.RegionEndpoint.EnumerableAllRegions
            cboRegion.Items.Add(New Ralvaria.Forms.ItemWithID(region.DisplayName, region.SystemName))
        Next

        If m_htOptions.Contains("private_key") Then
            txtKey.Text = CType(m_htOptions("private_key"), String)
        End If

        If m_htOptions.Contains("project_id") Then
            txtProjectID.Text = CType(m_htOptions("project_id"), String)
        End If

        If m_htOptions.Contains("badge_no_field") Then
            cboBadgeNoField.Text = CType(m_htOptions("badge_no_field"), String)
        End If

        ' Matched against items already in cboProvider by exact text. Setting SelectedIndex raises
        ' SelectedIndexChanged, which shows the matching panel. With no match the selection and
        ' panels stay as designed.
        If m_htOptions.Contains("event_provider") Then
            Dim provider As String = CType(m_htOptions("event_provider"), String)
            For i = 0 To cboProvider.Items.Count - 1
                If cboProvider.Items(i) = provider Then
                    cboProvider.SelectedIndex = i
                    Exit For
                End If
            Next
        End If

        If m_htOptions.Contains("event_hub_name") Then
            txtEventHubName.Text = CType(m_htOptions("event_hub_name"), String)
        End If

        If m_htOptions.Contains("event_hub_connection_string") Then
            txtEventHubConnStr.Text = CType(m_htOptions("event_hub_connection_string"), String)
        End If

        If m_htOptions.Contains("storage_connection_string") Then
            txtStorageConnStr.Text = CType(m_htOptions("storage_connection_string"), String)
        End If

        If m_htOptions.Contains("container_name") Then
            txtContainerName.Text = CType(m_htOptions("container_name"), String)
        End If

        If m_htOptions.Contains("consumer_group") Then
            txtConsumerGroup.Text = CType(m_htOptions("consumer_group"), String)
        End If

        If m_htOptions.ContainsKey("aws_stream_name") Then
            txtAWSStreamName.Text = CType(m_htOptions("aws_stream_name"), String)
        End If

        If m_htOptions.ContainsKey("aws_access_key") Then
            txtAWSAccessKey.Text = CType(m_htOptions("aws_access_key"), String)
        End If

        If m_htOptions.ContainsKey("aws_secret_key") Then
            txtAWSSecretKey.Text = CType(m_htOptions("aws_secret_key"), String)
        End If

        If m_htOptions.ContainsKey("aws_region") Then
            Dim region As String = CType(m_htOptions("aws_region"), String)
            ' An empty saved region leaves the combo unselected, and BuildOptionsHashTable then
            ' keeps the old aws_region entry.
            If Not String.IsNullOrEmpty(region) Then
                For i = 0 To cboRegion.Items.Count - 1
                    If CType(cboRegion.Items(i), Ralvaria.Forms.ItemWithID).ID = region Then
                        cboRegion.SelectedIndex = i
                        Exit For
                    End If
                Next
            End If

        End If

        If m_htOptions.ContainsKey("aws_ms_between_shard_iteration") Then
            ' Read back as Decimal because BuildOptionsHashTable stores NumericUpDown.Value. A
            ' stored value outside the control's Minimum–Maximum range throws here.
            nudMSBetweenShardIteration.Value = CType(m_htOptions("aws_ms_between_shard_iteration"), Decimal)
        End If

        If m_htOptions.ContainsKey("create_activities_with_geofence") Then
            chkCreateActivitiesWithGeofence.Checked = CType(m_htOptions("create_activities_with_geofence"), Boolean)
        Else
            chkCreateActivitiesWithGeofence.Checked = False 'default to an old tracking system
        End If

        ' The test manager gets the options as loaded, before any edits, so the policy list can be
        ' filled when the dialog opens. Any error text from GetPolicies is not shown.
        CreateOrLoadTestConnect()

        sError = ""

        Dim lPolicies = m_TestBluvisionDM.GetPolicies(sError)

        LoadMusterPolicyIDs(lPolicies)

        m_bLoadingForm = False
    End Sub
    ''' <summary>
    ''' Rebuilds the policy list and then checks each item whose ID equals a piece of the stored
    ''' list. Pieces are compared exactly as split, so "p1,p2" checks both, but "p1, p2" leaves "
    ''' p2" unmatched.
    ''' </summary>
    Private Sub LoadMusterPolicyIDs(lPolicies As List(Of Policy))

        ' A Nothing list leaves the existing items in place, so the rechecking below runs against
        ' them.
        FillPoliciesCombo(clbMusterPolicies, lPolicies)

        If m_htOptions.ContainsKey("muster_policy_ids") Then
            Dim sIDList As String = CType(m_htOptions("muster_policy_ids"), String)
            ' The raw stored string goes into the text box even when none of its IDs match a
            ' listed policy.
            txtMusterPolicyIDs.Text = sIDList

            If Not String.IsNullOrEmpty(sIDList) Then

                Dim sIDs() As String = sIDList.Split(",")

                For Each id In sIDs
                    If Not String.IsNullOrEmpty(id) AndAlso Not String.IsNullOrWhiteSpace(id.Trim) Then
                        For i = 0 To clbMusterPolicies.Items.Count - 1
                            If CType(clbMusterPolicies.Items(i), Ralvaria.Forms.ItemWithID).ID = id Then

                                clbMusterPolicies.SetItemCheckState(i, CheckState.Checked)
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If

        End If
    End Sub

    Private Sub CreateOrLoadTestConnect()
        If IsNothing(m_TestBluvisionDM) Then
            m_TestBluvisionDM = New BluvisionDataManager()
        End If
        ' Called before each use so the manager always sees the latest table, including edits
        ' pushed in by Test Connect.
        m_TestBluvisionDM.SetSettings(m_htOptions, m_dbConnInternal)
    End Sub

    Private Sub BuildOptionsHashTable()
        If m_htOptions Is Nothing Then
            m_htOptions = New Hashtable
        End If

        m_htOptions("private_key") = txtKey.Text
        m_htOptions("project_id") = txtProjectID.Text
        m_htOptions("badge_no_field") = cboBadgeNoField.Text
        m_htOptions("event_provider") = cboProvider.Text

        m_htOptions("event_hub_name") = txtEventHubName.Text
        m_htOptions("event_hub_connection_string") = txtEventHubConnStr.Text

        m_htOptions("storage_connection_string") = txtStorageConnStr.Text
        m_htOptions("container_name") = txtContainerName.Text
        m_htOptions("consumer_group") = txtConsumerGroup.Text

        m_htOptions("aws_stream_name") = txtAWSStreamName.Text
        m_htOptions("aws_access_key") = txtAWSAccessKey.Text
        m_htOptions("aws_secret_key") = txtAWSSecretKey.Text

        ' With nothing selected the earlier aws_region entry is left untouched rather than
        ' cleared.
        If Not IsNothing(cboRegion.SelectedItem) Then
            Dim region As Ralvaria.Forms.ItemWithID = CType(cboRegion.SelectedItem, Ralvaria.Forms.ItemWithID)
            m_htOptions("aws_region") = region.ID
        End If

        m_htOptions("aws_ms_between_shard_iteration") = nudMSBetweenShardIteration.Value

        ' Comes from the text box, which the ItemCheck sync keeps current, not from
        ' clbMusterPolicies directly.
        m_htOptions("muster_policy_ids") = txtMusterPolicyIDs.Text

        m_htOptions("create_activities_with_geofence") = chkCreateActivitiesWithGeofence.Checked

    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Me.BuildOptionsHashTable()

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnTestConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestConnect.Click
        Dim sError As String

        'push these settings in so the test uses the settings from the form instead of what was loaded at start
        BuildOptionsHashTable()
        ' These edits land only in the cloned table. Cancelling afterwards still discards them,
        ' because ShowBluvisionDataSetup copies back only on OK.
        CreateOrLoadTestConnect()

        If Not IsNothing(m_TestBluvisionDM) Then
            sError = ""
            If m_TestBluvisionDM.GetStatus(sError) Then
                Me.txtResults.Text = "Success"

                ' This reload runs with m_bLoadingForm False, so each item it checks schedules a
                ' sync. The text box then ends up holding only IDs that matched a listed policy.
                Dim lPolicies = m_TestBluvisionDM.GetPolicies(sError)
                LoadMusterPolicyIDs(lPolicies)
            Else
                Me.txtResults.Text = "Failed to Connect: " & sError
            End If

        End If

    End Sub

    Private Sub cboProvider_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboProvider.SelectedIndexChanged
        ' Any provider text other than "AZURE", including an empty one, shows the AWS panel.
        If cboProvider.Text = "AZURE" Then
            pnlAzure.Visible = True
            pnlAzure.BringToFront()
        Else
            pnlAzure.Visible = False
            pnlAWS.BringToFront()
        End If

    End Sub

    ''' <summary>
    ''' Expects the table to have "name" and "id" columns, which become each item's display text and
    ''' ID.
    ''' </summary>
    Private Sub FillToFromCombo(ByVal lb As ListBox, ByVal dt As DataTable)
        Dim row As DataRow
        lb.Items.Clear()
        For Each row In dt.Rows
            lb.Items.Add(New Ralvaria.Forms.ItemWithID(CType(row("name"), String), CType(row("id"), String)))
        Next
    End Sub

    Private Sub FillPoliciesCombo(ByVal lb As ListBox, ByVal lPolicies As List(Of Policy))

        If Not IsNothing(lPolicies) Then
            lb.Items.Clear()

            For Each Policy In lPolicies
                lb.Items.Add(New Ralvaria.Forms.ItemWithID(Policy.name, Policy.policyId))
            Next

        End If


    End Sub

    Private Sub clbSites_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles clbMusterPolicies.ItemCheck

        ' ItemCheck fires before the new state is applied, so CheckedItems still shows the old
        ' state here. A one-shot 20 ms timer defers the read until after the change. Its callback
        ' runs on a thread-pool thread.
        If Not m_bLoadingForm Then
            'This event fires before the current state of the checklistbox control is known
            'This timer/delegate ensures that the state of the control is known before 
            Dim State = New System.Threading.TimerCallback(Sub() DelayEvaluateCheckedItems())
            Dim myTimer = New System.Threading.Timer(State, Nothing, 20, System.Threading.Timeout.Infinite)

        End If

    End Sub

    Public Delegate Sub DelayEvaluateCheckedItemsDelegate()
    ''' <summary>
    ''' Timer callbacks arrive off the UI thread, so the method re-queues itself on the form with
    ''' BeginInvoke. It then rebuilds the ID text from the checked items.
    ''' </summary>
    Private Sub DelayEvaluateCheckedItems()

        If Me.InvokeRequired Then
            Dim d As New DelayEvaluateCheckedItemsDelegate(AddressOf DelayEvaluateCheckedItems)
            Me.BeginInvoke(d, New Object() {})
            Exit Sub
        End If

        Dim sItems As String = ""

        For Each obj In clbMusterPolicies.CheckedItems
            Dim fItem As Ralvaria.Forms.ItemWithID = CType(obj, Ralvaria.Forms.ItemWithID)
            ' For example, checked IDs p1 and p2 build "p1,p2,", and TrimEnd leaves "p1,p2". With
            ' nothing checked the text becomes empty.
            sItems &= fItem.ID & ","
        Next
        sItems = sItems.TrimEnd(",")
        txtMusterPolicyIDs.Text = sItems


    End Sub

End Class
