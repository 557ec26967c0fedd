' Lets a user edit the option table for an Open Options API connection and try that connection
' with the same settings. Load copies any stored values into the controls. CreateOrLoadTestConnect
' then rebuilds the table from the controls and hands it to one OpenOptionsDataManager, which the
' buttons use to test, upload, delete credentials and list access levels. Selected group IDs are
' kept as comma-separated text in txtGroupIDs, which is kept in step with the checked list box in
' both directions. ShowFrm must supply the table and the database before the form loads.
Option Explicit On
Option Infer On

Imports OpenOptions.dnaFusion.Flex
Public Class frmOpenOptionsDataManager
    ''' <summary>
    ''' Option table shared with the caller; BuildOptionsHashTable rewrites every key from the
    ''' controls.
    ''' </summary>
    Private m_htOptions As Hashtable
    Private m_dbConnInternal As Ralvaria.Utilities.cDb = Nothing
    ''' <summary>
    ''' Created once on first use and reused; it gets fresh settings on every SaveSettings call.
    ''' </summary>
    Private m_testOpenOptions As OpenOptionsDataManager


    ''' <summary>
    ''' Stores both arguments before ShowDialog so Load can read them, then passes the table back
    ''' through ByRef, which may be a new table if BuildOptionsHashTable had to create one.
    ''' </summary>
    Public Function ShowFrm(ByRef htOptions As Hashtable, db As Ralvaria.Utilities.cDb) As DialogResult
        m_htOptions = htOptions
        m_dbConnInternal = db
        ShowFrm = ShowDialog()
        htOptions = m_htOptions
    End Function

    Private Sub frmOpenOptionsDataManager_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' However the form is closed, ShowFrm reports OK.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub frmOpenOptionsDataManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Each key is copied only if present, so a missing key leaves the control at its designer
        ' value; numbers go through CDec because NumericUpDown.Value is Decimal.
        If m_htOptions.ContainsKey("APIAddress") Then
            txtAddress.Text = CStr(m_htOptions("APIAddress"))
        End If
        If m_htOptions.ContainsKey("APIKey") Then
            txtAPIKey.Text = CStr(m_htOptions("APIKey"))
        End If
        If m_htOptions.ContainsKey("RecordsPerThread") Then
            nudRecordsPerThread.Value = CDec(m_htOptions("RecordsPerThread"))
        End If
        If m_htOptions.ContainsKey("ReportRecordsPer") Then
            nudIncrementRecords.Value = CDec(m_htOptions("ReportRecordsPer"))
        End If
        If m_htOptions.ContainsKey("UseCredential") Then
            chkUseCredential.Checked = CBool(m_htOptions("UseCredential"))
        End If
        If m_htOptions.ContainsKey("SendCredential") Then
            chkSendCredential.Checked = CBool(m_htOptions("SendCredential"))
        End If
        If m_htOptions.ContainsKey("GroupIds") Then
            txtGroupIDs.Text = CStr(m_htOptions("GroupIds"))
        End If
        If m_htOptions.ContainsKey("UserSearchCriteria") Then
            txtCriteria.Text = CStr(m_htOptions("UserSearchCriteria"))
        End If
        If m_htOptions.ContainsKey("PullActive") Then
            chkPullActive.Checked = CBool(m_htOptions("PullActive"))
        End If
        Dim lstCustomFields As New List(Of String)
        Dim htMappedFields As New Hashtable
        ' The names CustomText1 to CustomText16 are offered only when a mapping was stored;
        ' otherwise the control gets an empty name list and an empty mapping.
        If m_htOptions.ContainsKey("CustomFields") Then
            For nCustomField As Integer = 1 To 16
                Dim sVal As String = "CustomText" & nCustomField
                lstCustomFields.Add(sVal)
            Next
            htMappedFields = DirectCast(m_htOptions("CustomFields"), Hashtable)
        End If

        CtlCustomFields1.LoadDictionaryOfCustomFields(htMappedFields, lstCustomFields, New List(Of String), GetListOfUDFs())

        btnUploadUsersToOO.Visible = False
        ' Must come before FillGroups, which calls the manager. It also writes every key back into
        ' m_htOptions from the freshly loaded controls.
        CreateOrLoadTestConnect()
        FillGroups()


    End Sub
    ''' <summary>
    ''' Reads UDF rows that are not deleted, ordered by display_index, and wraps each row in a
    ''' UDFData; a Nothing table yields an empty list.
    ''' </summary>
    Public Function GetListOfUDFs() As List(Of Ralvaria.Models.UDFData)
        Dim listUDFs As New List(Of Ralvaria.Models.UDFData)
        Dim sUdfSQL As String = "SELECT * FROM udfs WHERE deleted_at IS NULL ORDER BY display_index asc"

        Dim dtUDFs As DataTable = m_dbConnInternal.GetDataTableBySQL(sUdfSQL, Nothing, Nothing, "")
        If dtUDFs IsNot Nothing Then
            For Each drUDF As DataRow In dtUDFs.Rows
                listUDFs.Add(New Ralvaria.Models.UDFData(drUDF))
            Next
        End If

        Return listUDFs
    End Function


    Private Sub CreateOrLoadTestConnect()
        If m_testOpenOptions Is Nothing Then
            m_testOpenOptions = New OpenOptionsDataManager()
        End If
        ' Pushes the current control values even when the manager already existed, so each caller
        ' works with what is on screen.
        SaveSettings()
    End Sub
    Private Sub SaveSettings()
        ' The table must be rebuilt before SetSettings, or the manager would get stale values.
        BuildOptionsHashTable()
        m_testOpenOptions.SetSettings(m_htOptions, m_dbConnInternal)
    End Sub
    Private Sub BuildOptionsHashTable()
        If m_htOptions Is Nothing Then
            'create it if it does not exist so we can use it
            m_htOptions = New Hashtable
        End If
        ' Keys match those read in Load; numbers are stored as Decimal and check boxes as Boolean.
        m_htOptions("APIAddress") = txtAddress.Text
        m_htOptions("APIKey") = txtAPIKey.Text
        m_htOptions("RecordsPerThread") = nudRecordsPerThread.Value
        m_htOptions("ReportRecordsPer") = nudIncrementRecords.Value
        m_htOptions("UseCredential") = chkUseCredential.Checked
        m_htOptions("SendCredential") = chkSendCredential.Checked
        m_htOptions("GroupIds") = txtGroupIDs.Text
        m_htOptions("UserSearchCriteria") = txtCriteria.Text
        m_htOptions("PullActive") = chkPullActive.Checked
        m_htOptions("CustomFields") = CtlCustomFields1.GetDictionaryOfCustomFields(Nothing)

    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        SaveSettings()
        Me.Close()
    End Sub

    Private Sub btnClearResults_Click(sender As Object, e As EventArgs) Handles btnClearResults.Click
        txtResult.Text = ""
    End Sub

    Private Sub btnTest_Click(sender As Object, e As EventArgs) Handles btnTest.Click
        ' Re-saves first, so the test uses unsaved edits; GetStatus fills the message through its
        ' ByRef argument.
        CreateOrLoadTestConnect()
        Dim sReturnMessage As String = ""
        If m_testOpenOptions.GetStatus(sReturnMessage) Then
            txtResult.Text = "Successfully connected to the Open Options API!"
        Else
            txtResult.Text = "Failed to connect: " & vbCrLf & sReturnMessage
        End If
    End Sub

    Private Sub btnUploadUsersToOO_Click(sender As Object, e As EventArgs) Handles btnUploadUsersToOO.Click
        Dim sConnectSuccessMessage = ""
        ' Unlike the test button, this does not call SaveSettings, so it uses the settings from
        ' the last save.
        Dim bSuccess As Boolean = m_testOpenOptions.ConnectToAPI(sConnectSuccessMessage)
        If Not bSuccess Then
            txtResult.Text = "Failed to connect to api: " & sConnectSuccessMessage
            Exit Sub
        End If

        m_testOpenOptions.UploadCardHolders("")

    End Sub

    Private Sub btnFixBadges_Click(sender As Object, e As EventArgs) Handles btnFixBadges.Click
        Dim sConnectSuccessMessage = ""
        ' Connects with the last saved settings and stops with the API message if that fails.
        Dim bSuccess As Boolean = m_testOpenOptions.ConnectToAPI(sConnectSuccessMessage)
        If Not bSuccess Then
            txtResult.Text = "Failed to connect to api: " & sConnectSuccessMessage
            Exit Sub
        End If

        m_testOpenOptions.DeleteCredentials("")

    End Sub

    Private Sub btnFillGroups_Click(sender As Object, e As EventArgs) Handles btnFillGroups.Click
        FillGroups()
    End Sub

    Private Sub FillGroups()
        Dim sMessage As String = ""
        ' If the status check fails, the list is left as it was and no message is shown.
        If Not m_testOpenOptions.GetStatus(sMessage) Then
            Exit Sub
        End If

        chkListBox.Items.Clear()
        ' The manager fills its controller data before the group and level lists are read.
        m_testOpenOptions.FillControllers()
        Dim listAccessLevelGroups As List(Of V1.DNAAccessLevelGroup) = m_testOpenOptions.GetAccessLevelGroups()
        Dim listAccessLevelData As List(Of V1.DNAAccessLevel) = m_testOpenOptions.GetAccessLevels()
        If listAccessLevelGroups IsNot Nothing Then
            For Each accessLevelGroup In listAccessLevelGroups
                ' Group IDs are prefixed "g:" so they cannot clash with level IDs.
                Dim newItem As New Ralvaria.Forms.ItemWithID(accessLevelGroup.Name, "g:" & accessLevelGroup.UniqueKey)
                chkListBox.Items.Add(newItem)
            Next
        End If
        If listAccessLevelData IsNot Nothing Then
            For Each accessLevelData In listAccessLevelData
                ' Level IDs join ID and controller, for example ID 5 on controller 2 gives "5:2".
                Dim newItem As New Ralvaria.Forms.ItemWithID(accessLevelData.Description, accessLevelData.ID & ":" & accessLevelData.Controller)
                chkListBox.Items.Add(newItem)
            Next
        End If

        If chkListBox.Items.Count > 0 Then
            Dim sGroupCSV As String = txtGroupIDs.Text
            If Not String.IsNullOrEmpty(sGroupCSV) Then
                ' Each entry is compared as split, without trimming, so "g:1,5:2" matches both
                ' items but "g:1, 5:2" matches only "g:1".
                Dim sSplitGroupIDs() As String = sGroupCSV.Split(CChar(","))
                For Each sGroupId In sSplitGroupIDs
                    If String.IsNullOrEmpty(sGroupId) Then
                        Continue For
                    End If
                    If String.IsNullOrWhiteSpace(sGroupId.Trim()) Then
                        Continue For
                    End If
                    For nIndex As Integer = 0 To chkListBox.Items.Count() - 1
                        Dim sItemID As String = CType(chkListBox.Items(nIndex), Ralvaria.Forms.ItemWithID).ID
                        If sItemID = sGroupId Then
                            ' SetItemCheckState raises ItemCheck, so txtGroupIDs is rebuilt in
                            ' list order and loses any IDs with no item; the split array is
                            ' already held, so the loop still sees every entry.
                            chkListBox.SetItemCheckState(nIndex, CheckState.Checked)
                            ' Only the first item with a matching ID is checked.
                            Exit For
                        End If
                    Next
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' ItemCheck fires before the item's state changes, so the changed item is read from e.NewValue
    ''' and the others from their current state.
    ''' </summary>
    Private Sub chkListBox_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles chkListBox.ItemCheck
        Dim sGroups As String = ""
        For nItemIndex = 0 To chkListBox.Items.Count - 1
            'for the item that changed, lookup the result in the event data instead
            Dim sItemID As String = ""
            If nItemIndex = e.Index Then
                If e.NewValue = CheckState.Checked Then
                    sItemID = chkListBox.Items(nItemIndex).ID
                End If
            ElseIf chkListBox.GetItemCheckState(nItemIndex) <> CheckState.Unchecked Then
                sItemID = chkListBox.Items(nItemIndex).ID
            End If
            ' IDs are joined in list order, for example checking "5:2" while "g:1" is checked
            ' gives "g:1,5:2".
            If sItemID <> "" Then
                If sGroups = "" Then
                    sGroups = sItemID
                Else
                    sGroups = sGroups & "," & sItemID
                End If
            End If
        Next
        txtGroupIDs.Text = sGroups

    End Sub
End Class
