' Edits a Hashtable of connection and filter options in a modal dialog, and lists sites, record
' groups and credential types from a protegeDataManager so the user can tick the ones wanted.
' ShowProtegeDataSetup stores the table and database before ShowDialog, and Load reads them, so
' that call must come first. Load fills the controls and passes the settings to a lazily created
' manager, then fills three checked lists and re-ticks IDs kept as comma-separated text. Ticking
' an item rebuilds that text. Save writes every control back into the table, and FormClosed turns
' the saved flag into OK or Cancel.
Imports Ralvaria.Utilities
Imports Ralvaria.Forms
Imports DataManagerBase

Public Class frmProtegeDataManager
    ''' <summary>
    ''' The caller's table itself, not a copy; BuildOptionsHashTable writes into this instance, so
    ''' changes made by a reload remain in the caller's table even when the dialog ends with Cancel.
    ''' </summary>
    Private m_htOptions As Hashtable
    Private m_dbConn As cDb = Nothing
    ''' <summary>
    ''' Created on first use by GetInternalDM; each list fill logs on and queries through it.
    ''' </summary>
    Private _testConnect As protegeDataManager
    ''' <summary>
    ''' True only while Load fills the controls.
    ''' </summary>
    Private m_bLoading As Boolean = False
    ''' <summary>
    ''' Set only by the save button; FormClosed reads it to choose the dialog result.
    ''' </summary>
    Private m_bSaved As Boolean = False
    ''' <summary>
    ''' ShowDialog blocks until the form closes; the ByRef copy afterwards returns the new table
    ''' that BuildOptionsHashTable creates when the one passed in was Nothing. A Nothing table
    ''' reaches Load first, though, where ContainsKey throws.
    ''' </summary>
    Public Function ShowProtegeDataSetup(ByRef htOptions As Hashtable, db As cDb) As DialogResult
        m_htOptions = htOptions
        m_dbConn = db

        ShowProtegeDataSetup = ShowDialog()
        htOptions = m_htOptions
    End Function

    Private Sub frmProtegeDataManager_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Every close path other than the save button, including the window's close box, leaves
        ' m_bSaved False and so returns Cancel.
        DialogResult = If(m_bSaved, DialogResult.OK, DialogResult.Cancel)
    End Sub

    Private Sub frmProtegeDataManager_Load(sender As Object, e As EventArgs) Handles Me.Load
        m_bLoading = True
        ' Keys absent from the table leave the designer's control values, except Port and path,
        ' which get defaults; a present but empty value still wins over the default.
        If m_htOptions.ContainsKey("RemoteAddress") Then
            txtRemoteAddress.Text = CType(m_htOptions("RemoteAddress"), String)
        End If
        If m_htOptions.ContainsKey("Port") Then
            txtPort.Text = CType(m_htOptions("Port"), String)
        Else
            txtPort.Text = "8030"
        End If
        If m_htOptions.ContainsKey("path") Then
            txtPath.Text = CType(m_htOptions("path"), String)
        Else
            txtPath.Text = "SecurityExpertSOAPService"
        End If
        If m_htOptions.ContainsKey("UseHttps") Then
            chkUseHttps.Checked = CType(m_htOptions("UseHttps"), Boolean)
        End If
        If m_htOptions.ContainsKey("UserName") Then
            txtUsername.Text = CType(m_htOptions("UserName"), String)
        End If
        If m_htOptions.ContainsKey("Password") Then
            txtPassword.Text = CType(m_htOptions("Password"), String)
        End If
        If m_htOptions.ContainsKey("SiteID") Then
            txtSitesID.Text = CType(m_htOptions("SiteID"), String)
        End If
        If m_htOptions.ContainsKey("RecordGroupID") Then
            txtRecordGroupID.Text = CType(m_htOptions("RecordGroupID"), String)
        End If
        If m_htOptions.ContainsKey("CredentialTypeIDs") Then
            txtCredentialTypeID.Text = CType(m_htOptions("CredentialTypeIDs"), String)
        End If
        If m_htOptions.ContainsKey("EncryptPassword") Then
            chkEncryptPassword.Checked = CType(m_htOptions("EncryptPassword"), Boolean)
        End If
        If m_htOptions.ContainsKey("DebugPrintXML") Then
            chkDebugPrintXML.Checked = CType(m_htOptions("DebugPrintXML"), Boolean)
        End If
        If m_htOptions.ContainsKey("EscapeSpecialChars") Then
            chkEscapeSpecialChars.Checked = CType(m_htOptions("EscapeSpecialChars"), Boolean)
        End If
        If m_htOptions.ContainsKey("ReportIDs") Then
            txtReports.Text = CType(m_htOptions("ReportIDs"), String)
        End If
        ' The manager must exist and hold the settings before the fills query it, and the ID text
        ' boxes must already be filled because each fill re-ticks items from them.
        GetInternalDM()
        _testConnect.SetSettings(m_htOptions, m_dbConn)
        FillSitesCombo()
        FillRecordGroupCombo()
        FillCredentialTypesCombo()
        m_bLoading = False
    End Sub

    Private Sub GetInternalDM()
        If _testConnect Is Nothing Then _testConnect = New protegeDataManager
    End Sub
    ''' <summary>
    ''' Ensures the manager exists, then pushes the current control values into the table and the
    ''' manager.
    ''' </summary>
    Private Sub CreateOrLoadTestConnect()
        GetInternalDM()
        SaveSettings()
    End Sub

    Private Sub SaveSettings()
        BuildOptionsHashTable()
        _testConnect.SetSettings(m_htOptions, m_dbConn)
    End Sub

    Private Sub BuildOptionsHashTable()
        ' Key spelling must match Load exactly, including lower-case "path", because Hashtable
        ' keys are case-sensitive by default.
        If m_htOptions Is Nothing Then
            m_htOptions = New Hashtable
        End If
        m_htOptions("RemoteAddress") = txtRemoteAddress.Text
        m_htOptions("Port") = txtPort.Text
        m_htOptions("path") = txtPath.Text
        m_htOptions("UseHttps") = chkUseHttps.Checked
        m_htOptions("UserName") = txtUsername.Text
        m_htOptions("Password") = txtPassword.Text
        m_htOptions("SiteID") = txtSitesID.Text
        m_htOptions("RecordGroupID") = txtRecordGroupID.Text
        m_htOptions("CredentialTypeIDs") = txtCredentialTypeID.Text
        m_htOptions("EncryptPassword") = chkEncryptPassword.Checked
        m_htOptions("DebugPrintXML") = chkDebugPrintXML.Checked
        m_htOptions("EscapeSpecialChars") = chkEscapeSpecialChars.Checked
        m_htOptions("ReportIDs") = txtReports.Text
    End Sub

    Private Sub FillSitesCombo()
        ' Logs on with the current text box values rather than the stored table. A non-empty
        ' message from the query replaces txtResult, so after the three fills the last non-empty
        ' message is the one shown.
        clbSites.Items.Clear()
        Dim sResult As String = ""
        Dim oLogon As GXWCF2.Logon = _testConnect.CreateLogon(txtUsername.Text, txtPassword.Text, chkEncryptPassword.Checked)
        Dim oDeviceNames As GXWCF2.DeviceNames = _testConnect.GetSites(oLogon, sResult)
        If String.IsNullOrEmpty(sResult) = False Then
            txtResult.Text = sResult
        End If

        If Not oDeviceNames Is Nothing AndAlso Not oDeviceNames.RecordData Is Nothing AndAlso oDeviceNames.RecordData.Length > 0 Then
            For Each cDeviceName As GXWCF2.DeviceName In oDeviceNames.RecordData
                ' The ID is turned into a string so it can be compared with the pieces of the
                ' comma-separated text.
                Dim oItem As New ItemWithID(cDeviceName.Name1, CStr(cDeviceName.ID))
                clbSites.Items.Add(oItem, False)
            Next
        End If
        If clbSites.Items.Count > 0 Then
            Dim scheckedIDs = txtSitesID.Text
            If Not String.IsNullOrEmpty(scheckedIDs) Then
                ' Each SetItemCheckState below raises clbSites_ItemCheck, which rewrites
                ' txtSitesID from the ticked items; the split array is already taken, so the loop
                ' is unaffected. Example: stored "3,9,7" with list IDs 3, 5, 7 ends as "3,7",
                ' because 9 matches nothing. If no ID matches, the text stays as it was.
                Dim aIDs = scheckedIDs.Split(","c)
                For Each id In aIDs
                    ' The match uses the untrimmed piece, so " 7" does not match "7"; the stored
                    ' text needs no spaces around commas, which is how the ItemCheck handler
                    ' writes it.
                    If (String.IsNullOrEmpty(id) = False) AndAlso (String.IsNullOrWhiteSpace(id.Trim) = False) Then
                        For i As Integer = 0 To clbSites.Items.Count - 1
                            If CType(clbSites.Items(i), ItemWithID).ID = id Then
                                clbSites.SetItemCheckState(i, CheckState.Checked)
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If
        End If
    End Sub

    Private Sub FillRecordGroupCombo()
        ' Works like FillSitesCombo, for record groups and txtRecordGroupID; here the message is
        ' shown after the list is filled.
        clbRecordGroup.Items.Clear()
        Dim sResult As String = ""
        Dim oLogon As GXWCF2.Logon = _testConnect.CreateLogon(txtUsername.Text, txtPassword.Text, chkEncryptPassword.Checked)
        Dim oDeviceNames As GXWCF2.DeviceNames = _testConnect.GetRecordGroups(oLogon, sResult)

        If Not oDeviceNames Is Nothing AndAlso Not oDeviceNames.RecordData Is Nothing AndAlso oDeviceNames.RecordData.Length > 0 Then
            For Each cDeviceName As GXWCF2.DeviceName In oDeviceNames.RecordData
                Dim oItem As New ItemWithID(cDeviceName.Name1, CStr(cDeviceName.ID))
                clbRecordGroup.Items.Add(oItem, False)
            Next
        End If

        If String.IsNullOrEmpty(sResult) = False Then
            txtResult.Text = sResult
        End If
        If clbRecordGroup.Items.Count > 0 Then
            Dim scheckedIDs = txtRecordGroupID.Text
            If Not String.IsNullOrEmpty(scheckedIDs) Then
                Dim aIDs = scheckedIDs.Split(","c)
                For Each id In aIDs
                    If (String.IsNullOrEmpty(id) = False) AndAlso (String.IsNullOrWhiteSpace(id.Trim) = False) Then
                        For i As Integer = 0 To clbRecordGroup.Items.Count - 1
                            If CType(clbRecordGroup.Items(i), ItemWithID).ID = id Then
                                clbRecordGroup.SetItemCheckState(i, CheckState.Checked)
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If
        End If
    End Sub

    Private Sub FillCredentialTypesCombo()
        ' Works like FillSitesCombo, for credential types and txtCredentialTypeID.
        clbCredentialTypes.Items.Clear()
        Dim sResult As String = ""
        Dim oLogon As GXWCF2.Logon = _testConnect.CreateLogon(txtUsername.Text, txtPassword.Text, chkEncryptPassword.Checked)
        Dim oDeviceNames As GXWCF2.DeviceNames = _testConnect.GetCredentialTypes(oLogon, sResult)

        If Not oDeviceNames Is Nothing AndAlso Not oDeviceNames.RecordData Is Nothing AndAlso oDeviceNames.RecordData.Length > 0 Then
            For Each cDeviceName As GXWCF2.DeviceName In oDeviceNames.RecordData
                Dim oItem As New ItemWithID(cDeviceName.Name1, CStr(cDeviceName.ID))
                clbCredentialTypes.Items.Add(oItem, False)
            Next
        End If

        If String.IsNullOrEmpty(sResult) = False Then
            txtResult.Text = sResult
        End If
        If clbCredentialTypes.Items.Count > 0 Then
            Dim scheckedIDs = txtCredentialTypeID.Text
            If Not String.IsNullOrEmpty(scheckedIDs) Then
                Dim aIDs = scheckedIDs.Split(","c)
                For Each id In aIDs
                    If (String.IsNullOrEmpty(id) = False) AndAlso (String.IsNullOrWhiteSpace(id.Trim) = False) Then
                        For i As Integer = 0 To clbCredentialTypes.Items.Count - 1
                            If CType(clbCredentialTypes.Items(i), ItemWithID).ID = id Then
                                clbCredentialTypes.SetItemCheckState(i, CheckState.Checked)
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If
        End If
    End Sub

    Private Sub clbSites_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles clbSites.ItemCheck
        ' ItemCheck fires before the item's state changes, so the changing item is judged by
        ' e.NewValue and every other item by its current state. In the If, Unchecked counts as
        ' False, while Checked and Indeterminate count as True. Example: IDs 3, 5, 7 with 3
        ' ticked, and the user ticks 7: the result is "3,7", in list order.
        Dim sResult As String = ""
        For i = 0 To clbSites.Items.Count - 1
            Dim siteID As String = ""
            If i = e.Index Then
                If e.NewValue = CheckState.Checked Then
                    ' Items is a list of Object, so ID is resolved at run time and relies on each
                    ' entry being an ItemWithID.
                    siteID = clbSites.Items(i).ID
                End If
            ElseIf clbSites.GetItemCheckState(i) Then
                siteID = clbSites.Items(i).ID
            End If
            ' Items with an empty ID are never added to the list.
            If siteID <> "" Then
                If sResult = "" Then
                    sResult = siteID
                Else
                    sResult = sResult & "," & siteID
                End If
            End If
        Next

        txtSitesID.Text = sResult
    End Sub

    Private Sub clbRecordGroup_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles clbRecordGroup.ItemCheck
        ' Same rebuild as clbSites_ItemCheck, writing the ticked record group IDs into
        ' txtRecordGroupID.
        Dim sResult As String = ""
        For i = 0 To clbRecordGroup.Items.Count - 1
            Dim RecordGroupID As String = ""
            If i = e.Index Then
                If e.NewValue = CheckState.Checked Then
                    RecordGroupID = clbRecordGroup.Items(i).ID
                End If
            ElseIf clbRecordGroup.GetItemCheckState(i) Then
                RecordGroupID = clbRecordGroup.Items(i).ID
            End If
            If RecordGroupID <> "" Then
                If sResult = "" Then
                    sResult = RecordGroupID
                Else
                    sResult = sResult & "," & RecordGroupID
                End If
            End If
        Next

        txtRecordGroupID.Text = sResult
    End Sub

    Private Sub clbCredentialTypes_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles clbCredentialTypes.ItemCheck
        ' Same rebuild as clbSites_ItemCheck, writing the ticked credential type IDs into
        ' txtCredentialTypeID.
        Dim sResult As String = ""
        For i = 0 To clbCredentialTypes.Items.Count - 1
            Dim CredentialTypeID As String = ""
            If i = e.Index Then
                If e.NewValue = CheckState.Checked Then
                    CredentialTypeID = clbCredentialTypes.Items(i).ID
                End If
            ElseIf clbCredentialTypes.GetItemCheckState(i) Then
                CredentialTypeID = clbCredentialTypes.Items(i).ID
            End If
            If CredentialTypeID <> "" Then
                If sResult = "" Then
                    sResult = CredentialTypeID
                Else
                    sResult = sResult & "," & CredentialTypeID
                End If
            End If
        Next

        txtCredentialTypeID.Text = sResult
    End Sub

    Private Sub btnSaveAndApply_Click(sender As Object, e As EventArgs) Handles btnSaveAndClose.Click
        ' m_bSaved must be set before Close, because FormClosed reads it while the form closes.
        CreateOrLoadTestConnect()
        m_bSaved = True
        Close()
    End Sub

    Private Sub btnTryReload_Click(sender As Object, e As EventArgs) Handles btnTryReload.Click
        ' Pushes the edited connection fields first so the three queries use them. The lists
        ' re-tick from the ID text boxes, so selections made before the reload are kept where the
        ' IDs still exist.
        CreateOrLoadTestConnect()
        FillSitesCombo()
        FillRecordGroupCombo()
        FillCredentialTypesCombo()
    End Sub
End Class
