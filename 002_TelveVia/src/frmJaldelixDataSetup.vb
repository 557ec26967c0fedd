' Edits the connection settings for a JaldelixDataManager and a list of CMM panels in a modal
' dialog. ShowJaldelixDataSetup hands over the option table. The Load handler copies each known
' key into the controls, falling back to defaults, and rebuilds the panel dictionary from base64
' entries. BuildOptionsHashTable writes the controls and panels back into a new table, both on OK
' and before each connection test. Panel editing follows a dirty/clean cycle: control change
' events mark the record dirty unless m_bLoading is set, and HandleRecordClean refills the edit
' controls from the selected list item, whose Tag holds the same CMMPanel object that m_dictCMMs
' stores under that panel's ID.
Imports Ralvaria.Utilities
Imports Ralvaria.Models
Imports Newtonsoft.Json
Imports System.Web
Imports Ralvaria.Forms

Public Class frmJaldelixDataSetup
    ''' <summary>
    ''' Manager handed in by the caller; it is created here only if none was given and a connection
    ''' test needs one.
    ''' </summary>
    Private m_DM As JaldelixDataManager
    ''' <summary>
    ''' Working option table: it holds the caller's table while loading and is replaced by a freshly
    ''' built one whenever BuildOptionsHashTable runs.
    ''' </summary>
    Private m_htOptions As Hashtable
    Private m_dbConn As cDb
    ''' <summary>
    ''' Panels keyed by panel ID. Removal and save both rely on each key equaling the stored panel's
    ''' ID.
    ''' </summary>
    Private m_dictCMMs As Hashtable

    Private m_bDirty As Boolean = False
    ''' <summary>
    ''' Starts True so change events raised while the form fills its controls do not mark the record
    ''' dirty.
    ''' </summary>
    Private m_bLoading As Boolean = True

    ''' <summary>
    ''' Next ID for a new panel; LoadCMMList resets it to one past the highest loaded key.
    ''' </summary>
    Private m_iUID As Integer = 1 'Auto-incrementing ID for panels

    Private m_bAddingNew As Boolean = False
    ''' <summary>
    ''' Read from the options on load and written back unchanged; this form never edits it.
    ''' </summary>
    Private m_htCustomFields As Hashtable

    ''' <summary>
    ''' htOptions is changed only on OK: the values from the controls are merged into it.
    ''' </summary>
    Public Function ShowJaldelixDataSetup(ByVal thisDM As JaldelixDataManager, ByRef htOptions As Hashtable, ByVal cdb As cDb) As DialogResult
        m_DM = thisDM
        m_htOptions = htOptions
        m_dbConn = cdb

        ' The dictionary is reset before ShowDialog so the Load handler fills it only from the
        ' options passed in this time.
        m_dictCMMs = New Hashtable


        Dim dialogRes As DialogResult = ShowDialog()
        ' The caller's table is only updated when the dialog is accepted. Values from the controls
        ' are merged into it, so keys not shown on the form are kept.
        If dialogRes = DialogResult.OK Then
            ' When the caller passed Nothing, the ByRef parameter receives the dialog's own table.
            If htOptions Is Nothing Then
                htOptions = m_htOptions
            Else
                For Each key As Object In m_htOptions.Keys
                    htOptions(key) = m_htOptions(key)
                Next
            End If
        End If
        Return dialogRes
    End Function

    Private Sub btnTestXMP_Click(sender As Object, e As EventArgs) Handles btnTestXMP.Click
        Dim sErr As String = ""

        If Not ValidateCredentials() Then
            Return
        End If

        ' This pushes the current, unsaved control values into the caller's manager through
        ' SetSettings before the status call, so the test reflects what is on screen.
        CreateOrLoadTestConnect()

        If m_DM.GetStatus(sErr) Then
            txtStatus.Text = "XMP Connection Successful!"
        Else
            txtStatus.Text = $"XMP Connection Failed: {sErr}"
        End If
    End Sub
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' The table must be rebuilt before DialogResult is set, because setting it closes the
        ' modal dialog and ShowDialog then merges m_htOptions.
        BuildOptionsHashTable()
        DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' With bCMM only the board IP is checked; otherwise server IP, username and password are
    ''' checked in that order, and the first empty one sets the status message.
    ''' </summary>
    Private Function ValidateCredentials(Optional bCMM As Boolean = False) As Boolean
        Dim bValid As Boolean = True
        Dim sErr As String = ""

        If bCMM Then
            If txtBoardIP.Text = "" Then
                sErr = "Please enter a Board IP Address."
                bValid = False
            End If
        Else
            If txtServerIP.Text = "" Then
                sErr = "Please enter a Server IP Address."
                bValid = False
            ElseIf txtUsername.Text = "" Then
                sErr = "Please enter a username."
                bValid = False
            ElseIf txtPassword.Text = "" Then
                sErr = "Please enter a password."
                bValid = False
            End If
        End If

        If Not bValid Then
            txtStatus.Text = sErr
        End If

        Return bValid
    End Function

    Private Sub CreateOrLoadTestConnect(Optional bCMM As Boolean = False)
        If Not ValidateCredentials(bCMM) Then
            Return
        End If

        If m_DM Is Nothing Then
            m_DM = New JaldelixDataManager
        End If

        ' Settings are rebuilt from the controls each time, so the manager always gets the values
        ' currently entered.
        BuildOptionsHashTable()
        m_DM.SetSettings(m_htOptions, m_dbConn)
    End Sub

    Private Sub BuildOptionsHashTable()
        ' A fresh table is built each time, so only the keys written below survive. Anything else
        ' the caller passed in is not carried back.
        m_htOptions = New Hashtable

        m_htOptions("server_ip") = txtServerIP.Text
        m_htOptions("cmm_ip") = txtBoardIP.Text
        m_htOptions("CustomFields") = m_htCustomFields
        m_htOptions("client_id") = txtUsername.Text
        m_htOptions("client_secret") = txtPassword.Text
        m_htOptions("page_size") = nudPageSize.Value
        m_htOptions("server_port") = nudPort.Value
        m_htOptions("use_https") = chkUseHTTPS.Checked
        m_htOptions("verbose_api_data") = chkVerboseAPIData.Checked
        m_htOptions("panel_request_timeout") = nudPanelRequestTimeout.Value
        m_htOptions("lang_code") = txtLangCode.Text


        Dim htCMMList As New Hashtable
        For Each panelDe As DictionaryEntry In m_dictCMMs
            ' Each panel is stored as a base64 string under its ID; the Load handler reverses this
            ' with DeSerializeDataFromB64.
            htCMMList.Add(panelDe.Key, modGeneral.SerializeDatatoB64(panelDe.Value))
        Next

        m_htOptions("cmm_list") = htCMMList
    End Sub

    Private Sub LoadCMMList()
        If m_dictCMMs Is Nothing Then
            Return
        End If

        lsvPanels.Items.Clear()
        ' Starting at -1 makes an empty dictionary give m_iUID = 0; keys 1 and 4 give 5.
        Dim iMaxUID As Integer = -1
        For Each panelDE As DictionaryEntry In m_dictCMMs

            Dim sName As String = panelDE.Value.Name
            Dim sIP As String = panelDE.Value.IP
            Dim sPort As String = panelDE.Value.Port
            Dim bHTTPS As Boolean = panelDE.Value.HTTPS
            Dim lsDoorIDs As List(Of String) = panelDE.Value.DoorIDs

            If panelDE.Key > iMaxUID Then
                iMaxUID = panelDE.Key
            End If

            Dim lvi As ListViewItem = lsvPanels.Items.Add(sName)
            ' The Tag keeps the panel object itself, which FillPanelInfo, removal and ping read
            ' back.
            lvi.Tag = panelDE.Value
            lvi.SubItems.Add(sIP)
            lvi.SubItems.Add(sPort)
            lvi.SubItems.Add(bHTTPS.ToString)
        Next

        m_iUID = iMaxUID + 1
    End Sub

    Private Sub FillPanelInfo()
        Dim iIndex As Integer = -1
        Dim sErr As String = ""

        Try
            If lsvPanels.SelectedIndices.Count > 0 Then
                iIndex = lsvPanels.SelectedIndices(0)
                EnableEditControls(True)
            Else
                EnableEditControls(False)
                Return
            End If

            ' Values come from the item's Tag panel, not its subitems; a non-numeric port makes
            ' CDec throw, which ends in the status message below.
            Dim sName As String = lsvPanels.Items(iIndex).Tag.Name
            Dim sIP As String = lsvPanels.Items(iIndex).Tag.IP
            Dim sPort As String = lsvPanels.Items(iIndex).Tag.Port
            Dim bHTTPS As Boolean = lsvPanels.Items(iIndex).Tag.HTTPs
            Dim bMaster As Boolean = lsvPanels.Items(iIndex).Tag.Master

            txtSelectedName.Text = sName
            txtSelectedIP.Text = sIP
            nudSelectedPort.Value = CDec(sPort)
            chkSelectedHTTPs.Checked = bHTTPS
            chkSelectedMaster.Checked = bMaster

            txtStatus.Text = "Selected Panel: " & sName
        Catch ex As Exception
            sErr = "Failed to load panel info with exception: " & GetExceptionText(ex, 25)

            txtStatus.Text = sErr
        End Try
    End Sub

    ''' <summary>
    ''' Sets the add-mode defaults; while m_bLoading is False these assignments raise the change
    ''' events that mark the record dirty.
    ''' </summary>
    Private Sub ClearFields()
        txtSelectedName.Text = ""
        txtSelectedIP.Text = ""
        nudSelectedPort.Value = 80
        chkSelectedHTTPs.Checked = False
        chkSelectedMaster.Checked = False
    End Sub

    Private Sub frmJaldelixDataSetup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If m_htOptions Is Nothing Then
            m_htOptions = New Hashtable
        End If

        m_bLoading = True

        If m_htOptions.ContainsKey("server_ip") Then
            txtServerIP.Text = m_htOptions("server_ip")
        Else
            txtServerIP.Text = "localhost"
        End If

        If m_htOptions.ContainsKey("cmm_ip") Then
            txtBoardIP.Text = m_htOptions("cmm_ip")
        Else
            txtBoardIP.Text = "localhost"
        End If

        If m_htOptions.ContainsKey("client_id") Then
            txtUsername.Text = m_htOptions("client_id")
        Else
            txtUsername.Text = "ABC"
        End If

        If m_htOptions.ContainsKey("client_secret") Then
            txtPassword.Text = m_htOptions("client_secret")
        Else
            txtPassword.Text = "1234"
        End If

        If m_htOptions.ContainsKey("page_size") Then
            Dim sVal As String = m_htOptions("page_size").ToString
            ' The value is read back as text, so any stored type that prints as a number can be
            ' parsed.
            Decimal.TryParse(sVal, nudPageSize.Value)
        Else
            nudPageSize.Value = 500
        End If

        If m_htOptions.ContainsKey("server_port") Then
            nudPort.Value = CDec(m_htOptions("server_port"))
        Else
            nudPort.Value = 33000
        End If

        If m_htOptions.ContainsKey("use_https") Then
            chkUseHTTPS.Checked = CBool(m_htOptions("use_https"))
        Else
            chkUseHTTPS.Checked = True
        End If

        If m_htOptions.ContainsKey("verbose_api_data") Then
            chkVerboseAPIData.Checked = CBool(m_htOptions("verbose_api_data"))
        Else
            chkVerboseAPIData.Checked = False
        End If

        If m_htOptions.ContainsKey("panel_request_timeout") Then
            nudPanelRequestTimeout.Value = CDec(m_htOptions("panel_request_timeout"))
        Else
            nudPanelRequestTimeout.Value = 2000
        End If

        If m_htOptions.ContainsKey("lang_code") Then
            txtLangCode.Text = m_htOptions("lang_code")
        Else
            txtLangCode.Text = "A"
        End If

        If m_htOptions.ContainsKey("cmm_list") Then
            Dim htCMMList As Hashtable = m_htOptions("cmm_list")
            For Each panelDE As DictionaryEntry In htCMMList

                ' Each entry is decoded from base64 and cast to CMMPanel, keeping the same integer
                ' keys that BuildOptionsHashTable wrote.
                m_dictCMMs.Add(panelDE.Key, CType(modGeneral.DeSerializeDataFromB64(panelDE.Value), JaldelixDataManager.CMMPanel))
            Next
        End If

        If m_htOptions.ContainsKey("CustomFields") Then
            m_htCustomFields = m_htOptions("CustomFields")
        Else
            m_htCustomFields = New Hashtable
        End If

        ' The list is filled only after m_dictCMMs is complete, so m_iUID reflects every loaded
        ' key.
        LoadCMMList()

        m_bLoading = False
    End Sub

    Public Function GetListOfUDFs() As List(Of UDFData)
        Dim listOfUDFData As New List(Of UDFData)

        ' Only rows without a deleted_at value are returned, ordered by display_index; a Nothing
        ' table yields an empty list.
        Dim sSQL As String = "SELECT * FROM udfs WHERE deleted_at IS NULL ORDER BY display_index asc"
        Dim udfsTable As DataTable = m_dbConn.GetDataTableBySQL(sSQL, Nothing, Nothing, "")

        If udfsTable IsNot Nothing Then
            For Each row As DataRow In udfsTable.Rows
                listOfUDFData.Add(New UDFData(row))
            Next
        End If

        Return listOfUDFData
    End Function

    ''' <summary>
    ''' Linear search on item text; the first match wins and -1 means no match or no list.
    ''' </summary>
    Private Function GetPanelIndexByName(ByRef sName As String) As Integer
        Dim iIndex As Integer = -1

        If lsvPanels Is Nothing OrElse lsvPanels.Items Is Nothing Then
            Return iIndex
        End If

        For i As Integer = 0 To lsvPanels.Items.Count - 1
            If lsvPanels.Items(i).Text = sName Then
                iIndex = i
                Exit For
            End If
        Next

        Return iIndex
    End Function

    Private Sub btnTestCMM_Click(sender As Object, e As EventArgs)
        Dim cmmr As JaldelixDataManager.CMMResult

        CreateOrLoadTestConnect(True)

        cmmr = m_DM.GetCMMStatus()

        If cmmr.Success Then
            txtStatus.Text = "CMM Connection Successful!"
        Else
            txtStatus.Text = $"CMM Connection Failed: {cmmr.Message}"
        End If
    End Sub

    Private Sub lsvPanels_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lsvPanels.SelectedIndexChanged
        If lsvPanels.SelectedIndices.Count > 0 Then
            ' Add mode ends only when an item is actually selected; clearing the selection keeps
            ' the current mode.
            m_bAddingNew = False
        End If
        HandleRecordClean()
    End Sub


    Private Sub btnRemoveCMM_Click(sender As Object, e As EventArgs) Handles btnRemoveCMM.Click
        Dim iIndex As Integer

        If lsvPanels.SelectedIndices.Count > 0 Then

            lsvPanels.BeginUpdate()

            iIndex = lsvPanels.SelectedIndices(0)
            ' The dictionary entry is removed by the panel's ID from the Tag before the list item
            ' goes, keeping both collections in step.
            m_dictCMMs.Remove(lsvPanels.Items(iIndex).Tag.ID)
            lsvPanels.Items.RemoveAt(iIndex)

            lsvPanels.EndUpdate()

            HandleRecordClean()
        End If
    End Sub

    Private Sub EnableEditControls(bEnable As Boolean)
        txtSelectedName.Enabled = bEnable
        nudSelectedPort.Enabled = bEnable
        chkSelectedHTTPs.Enabled = bEnable
        chkSelectedMaster.Enabled = bEnable
        txtSelectedIP.Enabled = bEnable
    End Sub


    Private Sub btnAddCMM_Click(sender As Object, e As EventArgs) Handles btnAddCMM.Click
        Dim sErr As String = ""

        Dim sName As String = txtSelectedName.Text
        Dim sIP As String = txtSelectedIP.Text

        ' The button has two modes. When nothing is dirty, a click enters add mode; when the
        ' record is dirty, it saves.
        If Not m_bDirty Then
            m_bAddingNew = True
            ' Clearing the selection raises SelectedIndexChanged, whose HandleRecordClean disables
            ' the edit controls, so they must be re-enabled afterward.
            lsvPanels.SelectedItems.Clear()
            EnableEditControls(True)
            ClearFields()
            SetFocusToTextBox(txtSelectedName)
            btnAddCMM.Text = "Save"
            Return
        End If

        If String.IsNullOrEmpty(sName) Then
            sErr = "Please enter a name for the panel."
            txtStatus.Text = sErr
            Return
        End If

        If String.IsNullOrEmpty(sIP) Then
            sErr = "Please enter an IP address for the panel."
            txtStatus.Text = sErr
            Return
        End If

        lsvPanels.BeginUpdate()

        ' With exactly one selected item, the edit keeps that panel's ID; otherwise the new panel
        ' takes m_iUID.
        Dim lvi As ListViewItem = If(lsvPanels.SelectedItems.Count = 1, lsvPanels.SelectedItems(0), Nothing)
        Dim iUID As Integer = If(lvi IsNot Nothing, lvi.Tag.ID, m_iUID)
        Dim sPort As String = nudSelectedPort.Value.ToString
        Dim bHTTPS As Boolean = chkSelectedHTTPs.Checked
        Dim bMaster As Boolean = chkSelectedMaster.Checked

        Dim selectedPanel As New JaldelixDataManager.CMMPanel(Nothing) With {.ID = iUID, .IP = sIP, .Port = sPort, .HTTPS = bHTTPS, .Master = bMaster, .Name = sName}

        Dim itemToSave As ListViewItem = Nothing

        If lvi IsNot Nothing Then
            itemToSave = lvi
        Else
            itemToSave = New ListViewItem(sIP)
        End If

        If VerifyData(selectedPanel, sErr) Then
            itemToSave.SubItems.Clear()

            itemToSave.Text = sName
            itemToSave.Tag = selectedPanel
            itemToSave.SubItems.Add(sIP)
            itemToSave.SubItems.Add(sPort)
            itemToSave.SubItems.Add(bHTTPS.ToString)

            txtStatus.Text = $"Panel {selectedPanel.Name} successfully added!"

            ' Indexer assignment adds a new entry or replaces the existing panel under the same
            ' ID.
            m_dictCMMs(iUID) = selectedPanel

            m_iUID += 1

            ' Only new panels are appended; an edited item is already in the list and was updated
            ' in place above.
            If m_bAddingNew Then
                lsvPanels.Items.Add(itemToSave)
            End If

            m_bAddingNew = False

            HandleRecordClean()
        Else
            txtStatus.Text = sErr
        End If

        lsvPanels.EndUpdate()
    End Sub

    ''' <summary>
    ''' Later failed checks overwrite sErr, so when several checks fail only the last message is
    ''' shown. Each loop stops at the first conflict.
    ''' </summary>
    Private Function VerifyData(ByRef panel As JaldelixDataManager.CMMPanel, ByRef sErr As String) As Boolean
        Dim bValid As Boolean = True

        If panel Is Nothing Then
            Return False
        End If

        If String.IsNullOrEmpty(panel.Name) Then
            sErr = "Please enter a panel name."
            bValid = False
        End If

        If String.IsNullOrEmpty(panel.IP) Then
            sErr = "Please enter a panel IP address."
            bValid = False
        End If

        If panel.Port <= 0 Then
            sErr = "Please enter a panel port."
            bValid = False
        End If

        For Each panelKey In m_dictCMMs.Keys
            Dim panelToTest As JaldelixDataManager.CMMPanel = m_dictCMMs(panelKey)

            ' Entries with the same ID are the panel being edited, so they are excluded from the
            ' name and IP uniqueness check.
            If panelToTest IsNot Nothing AndAlso panelToTest.ID <> panel.ID Then
                If panelToTest.Name = panel.Name OrElse panelToTest.IP = panel.IP Then
                    sErr = "Panel name / IP must be unique."
                    bValid = False
                    Exit For
                End If
            End If

            If panelToTest IsNot Nothing AndAlso panelToTest.Master AndAlso panel.Master AndAlso panelToTest.ID <> panel.ID Then
                sErr = "Only one master panel can be selected."
                bValid = False
                Exit For
            End If
        Next

        ' A non-master panel needs some other panel marked master. With an empty dictionary,
        ' adding a non-master first fails, while adding a master first passes.
        If Not panel.Master Then
            If m_dictCMMs.Count = 0 Then
                sErr = "Please add a master panel first."
                bValid = False
            Else
                Dim bMasterFound As Boolean = False
                For Each panelKey In m_dictCMMs.Keys
                    Dim panelToTest As JaldelixDataManager.CMMPanel = m_dictCMMs(panelKey)
                    If panelToTest IsNot Nothing AndAlso panelToTest.Master AndAlso panelToTest.ID <> panel.ID Then
                        bMasterFound = True
                        Exit For
                    End If
                Next

                If Not bMasterFound Then
                    sErr = "Please add a master panel first."
                    bValid = False
                End If
            End If
        End If

        Return bValid
    End Function

    Private Sub onRecordDirty()
        m_bDirty = True
        btnAddCMM.Text = "Save"
    End Sub

    Private Sub HandleRecordDirty()
        ' Programmatic control updates set m_bLoading, so only user edits reach onRecordDirty.
        If m_bLoading Then
            Return
        End If

        onRecordDirty()
    End Sub

    Private Sub HandleRecordClean()
        ' The guard wraps FillPanelInfo so refilling the controls does not mark the record dirty;
        ' m_bDirty is then cleared explicitly.
        m_bLoading = True
        FillPanelInfo()
        btnAddCMM.Text = "Add New"
        m_bLoading = False
        m_bDirty = False
    End Sub

    ''' <summary>
    ''' One handler serves all five edit controls, so any change to name, IP, port, HTTPS or master
    ''' marks the record dirty.
    ''' </summary>
    Private Sub txtSelectedIP_TextChanged(sender As Object, e As EventArgs) Handles txtSelectedIP.TextChanged, chkSelectedHTTPs.CheckedChanged, nudSelectedPort.ValueChanged, txtSelectedName.TextChanged, chkSelectedMaster.CheckedChanged
        HandleRecordDirty()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        m_bAddingNew = False
        ' This discards unsaved edits by refilling the controls from the selected item, or by
        ' disabling them when nothing is selected.
        HandleRecordClean()
    End Sub

    Private Sub btnPingSelectedPanel_Click(sender As Object, e As EventArgs) Handles btnPingSelectedPanel.Click
        If lsvPanels.SelectedItems.Count < 1 Then
            txtStatus.Text = "Please select a panel to ping."
            Return
        End If

        Dim panel As JaldelixDataManager.CMMPanel = lsvPanels.SelectedItems(0).Tag
        Dim sErr As String = ""

        If panel IsNot Nothing Then
            With panel
                ' The command goes straight to the selected panel object with a 5000 timeout,
                ' without using m_DM or saved settings.
                Dim cmmr As JaldelixDataManager.CMMResult = .Post(New JaldelixDataManager.CMMCommand("GetTotals"), sErr, "", 5000, ACTIVITY_RESULT.UNKNOWN, -1)

                If cmmr.Success Then
                    txtStatus.Text = "Panel ping successful!" & vbNewLine & cmmr.Data.ToString
                Else
                    txtStatus.Text = "Panel ping failed: " & sErr
                End If
            End With
        End If
    End Sub
End Class
