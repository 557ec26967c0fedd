' Settings dialog for the data manager. It fills its controls from the settings Hashtable it is
' given and, on OK, writes the values back into that same table, so the caller's object sees the
' edits. AWS fields are saved only when the AWS option is chosen. A policy picker can fill the
' muster policy list from the remote project.
Imports Amazon
Imports Ralvaria.Models
Imports Ralvaria.Utilities

Public Class frmBluvisionDataManager

    Private m_htSettings As Hashtable

    ''' <summary>
    ''' Keeps the caller's Hashtable itself, so cmdOK_Click edits it in place; the dialog result is
    ''' passed straight back.
    ''' </summary>
    Public Function ShowBluvisionDataSetup(ByRef htSettings As Hashtable, dbConn As cDb) As DialogResult
        m_htSettings = htSettings
        LoadSettings(htSettings, dbConn)
        Return Me.ShowDialog()
    End Function
    Private Sub LoadSettings(htSettings As Hashtable, dbConn As cDb)

        ' Load text object
        If htSettings.Contains("private_key") Then
            txtSecretAPIKey.Text = htSettings.Item("private_key")
        End If
        If htSettings.Contains("project_id") Then
            txtProjectID.Text = htSettings.Item("project_id")
        End If

        If htSettings.ContainsKey("badge_no_field") Then
            cmbBadgeNoField.Text = htSettings.Item("badge_no_field")
        Else
            cmbBadgeNoField.Text = ""
        End If
        ' Load text object
        Dim sProvider As String = ""
        If htSettings.Contains("event_provider") Then
            sProvider = htSettings.Item("event_provider")
        End If
        If sProvider = "AZURE" Then
            optAzure.Checked = True
        ElseIf sProvider = "AWS" Then
            optAWS.Checked = True
        End If


        If htSettings.ContainsKey("aws_stream_name") Then
            txtKinesisStreamName.Text = htSettings.Item("aws_stream_name")
        End If

        If htSettings.ContainsKey("aws_access_key") Then
            txtAccessKey.Text = htSettings.Item("aws_access_key")
        End If

        If htSettings.ContainsKey("aws_secret_key") Then
            txtSecretKey.Text = htSettings.Item("aws_secret_key")
        End If

        Dim sTmp As String = ""
        If htSettings.ContainsKey("aws_region") Then
            sTmp = htSettings.Item("aws_region")

            If Not String.IsNullOrEmpty(sTmp) Then
                ' The saved region is inserted at the top of the list and selected, even if it
                ' also appears further down.
                cmbRegion.Items.Insert(0, sTmp)
                cmbRegion.SelectedIndex = 0
            End If
        End If

        If htSettings.ContainsKey("aws_ms_between_shard_iteration") Then
            txtAWSMSBetweenShardIteration.Text = htSettings("aws_ms_between_shard_iteration")
        Else
            ' The default matches the data manager's 100 ms pause.
            txtAWSMSBetweenShardIteration.Text = "100"
        End If


        If htSettings.ContainsKey("muster_policy_ids") Then
            txtMusterPolicyIDs.Text = htSettings("muster_policy_ids")
        Else
            txtMusterPolicyIDs.Text = "0"
        End If

    End Sub

    ''' <summary>
    ''' Only writes settings; Event Hub connection fields are not written by this handler.
    ''' </summary>
    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        m_htSettings.Item("private_key") = txtSecretAPIKey.Text
        m_htSettings.Item("project_id") = txtProjectID.Text
        m_htSettings.Item("badge_no_field") = cmbBadgeNoField.Text

        If optAzure.Checked Then
            m_htSettings.Item("event_provider") = "AZURE"
        ElseIf optAWS.Checked Then
            m_htSettings.Item("event_provider") = "AWS"
            m_htSettings.Item("aws_stream_name") = txtKinesisStreamName.Text
            m_htSettings.Item("aws_access_key") = txtAccessKey.Text
            m_htSettings.Item("aws_secret_key") = txtSecretKey.Text
            If String.IsNullOrEmpty(cmbRegion.Text) Then
                ' An empty region falls back to us-east-1.
                m_htSettings.Item("aws_region") = RegionEndpoint.USEast1.SystemName
            Else
                m_htSettings.Item("aws_region") = cmbRegion.Text
            End If
            ' Stored as Integer, the type SetSettings assigns it to.
            m_htSettings.Item("aws_ms_between_shard_iteration") = CInt(txtAWSMSBetweenShardIteration.Text)

        End If

        m_htSettings.Item("muster_policy_ids") = txtMusterPolicyIDs.Text
    End Sub


    ''' <summary>
    ''' Builds a temporary data manager with only the typed key and project id, fetches the policies
    ''' and lets the user pick zones. The chosen external ids are joined with commas; e.g. 5 and 9
    ''' give "5,9". Cancelling the picker leaves the text unchanged.
    ''' </summary>
    Private Sub cmdImportPolicies_Click(sender As Object, e As EventArgs) Handles cmdImportPolicies.Click
        Dim plg As New BluvisionDataManager
        Dim ht As New Hashtable
        ht.Item("private_key") = txtSecretAPIKey.Text
        ht.Item("project_id") = txtProjectID.Text

        Dim sErr As String = ""

        plg.SetSettings(ht, Nothing)
        Dim lst As List(Of BaseData)
        lst = CType(plg.GetPolicies(sErr), List(Of BaseData))
        If Not String.IsNullOrEmpty(sErr) Then
            MessageBox.Show(sErr)
            Exit Sub
        End If

        Dim LevelForm = New frmSelectZones()

        LevelForm.SetData(lst)

        If LevelForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim lstzones As List(Of BaseData) = LevelForm.GetList
            If lstzones Is Nothing Then
                txtMusterPolicyIDs.Text = ""
            Else
                Dim newString = String.Join(",", lstzones.Select(Function(x) x.external_id))
                txtMusterPolicyIDs.Text = newString
            End If
        End If
        LevelForm.Dispose()
    End Sub
End Class
