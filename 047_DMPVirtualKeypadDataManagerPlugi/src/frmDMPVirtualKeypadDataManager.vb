' Edits the option table for a DMP Virtual Keypad data manager through a modal dialog, covering
' the host name, the dealer and virtual keypad credentials, and a list of panel account numbers.
' ShowVirtualKeypadDataSetup stores the caller's table and database handle, then shows the form.
' Load copies the table into the controls, and BuildOptionsHashTable later rebuilds a fresh table
' from them. The test button pushes that rebuilt table into a private DMPVirtualKeypadDataManager
' and shows its GetStatus result on the status label, whose fonts are tracked so each replaced one
' made here is disposed.
Imports Ralvaria.Utilities

Public Class frmDMPVirtualKeypadDataManager
    Private m_htOptions As Hashtable
    Private m_dbConn As cDb = Nothing
    Private m_bLoadingForm As Boolean = True
    Private m_fntStatus As Font = Nothing
    ''' <summary>
    ''' Created on first use by CreateOrLoadTestConnect and reused for every later test, receiving
    ''' fresh settings each time.
    ''' </summary>
    Private _testDMPVirtualKeypadDataManager As DMPVirtualKeypadDataManager = Nothing

    Private Const DEFAULT_DMP_ENTRE_USER_NAME As String = "admin"
    Private Const DEFAULT_DMP_ENTRE_PASSWORD As String = "pass"

    Private Sub frmDMPVirtualKeypadDataManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' A missing key leaves its text box unchanged, except the host name, which is blanked.
        If Not m_htOptions Is Nothing Then
            If (m_htOptions.ContainsKey("hostname")) Then
                txtHostname.Text = CStr(m_htOptions("hostname"))
            Else
                txtHostname.Text = ""
            End If

            If (m_htOptions.ContainsKey("dealer_email")) Then
                txtDealerEmail.Text = CStr(m_htOptions("dealer_email"))
            End If

            If (m_htOptions.ContainsKey("dealer_password")) Then
                txtDealerPassword.Text = CStr(m_htOptions("dealer_password"))
            End If

            If (m_htOptions.ContainsKey("virtual_keypad_email")) Then
                txtVirtualKeypadEmail.Text = CStr(m_htOptions("virtual_keypad_email"))
            End If

            If (m_htOptions.ContainsKey("virtual_keypad_password")) Then
                txtVirtualKeypadPassword.Text = CStr(m_htOptions("virtual_keypad_password"))
            End If

            ' Stored as one comma-joined string, so "123,456" becomes two list entries, and an
            ' empty value adds none.
            If m_htOptions.ContainsKey("panel_account_numbers") Then
                Dim panelAccountNosStr As String = CStr(m_htOptions("panel_account_numbers"))
                If Not String.IsNullOrEmpty(panelAccountNosStr) Then
                    Dim arrPanels As List(Of String) = Split(panelAccountNosStr, ",").ToList
                    For Each panelId As String In arrPanels
                        lstBoxPanels.Items.Add(panelId)
                    Next
                End If
            End If
        End If

        m_bLoadingForm = False
        ' Rebuilds m_htOptions from the controls just filled, so from here on it is a new table
        ' rather than the caller's one.
        CreateOrLoadTestConnect()
    End Sub

    Private Sub CreateOrLoadTestConnect()
        If _testDMPVirtualKeypadDataManager Is Nothing Then
            _testDMPVirtualKeypadDataManager = New DMPVirtualKeypadDataManager
        End If

        BuildOptionsHashTable()
        _testDMPVirtualKeypadDataManager.SetSettings(m_htOptions, m_dbConn)
    End Sub

    Private Sub BuildOptionsHashTable()
        ' A new table is built each time, so the object the caller passed in is never changed.
        m_htOptions = New Hashtable

        m_htOptions("hostname") = txtHostname.Text
        m_htOptions("dealer_email") = txtDealerEmail.Text
        m_htOptions("dealer_password") = txtDealerPassword.Text
        m_htOptions("virtual_keypad_email") = txtVirtualKeypadEmail.Text
        m_htOptions("virtual_keypad_password") = txtVirtualKeypadPassword.Text
        m_htOptions("panel_account_number") = txtPanelAccNo.Text

        ' Joins the list back into the form Load reads, so entries "123" and "456" give "123,456".
        Dim lstPanels As New List(Of String)
        For Each lvPanelItem In lstBoxPanels.Items
            lstPanels.Add(lvPanelItem.text)
        Next
        Dim panelAccountNosStr As String = String.Join(",", lstPanels.ToArray)

        m_htOptions("panel_account_numbers") = panelAccountNosStr
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        BuildOptionsHashTable()

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefault.Click
        m_bLoadingForm = True
        ' An empty table makes Load blank the host name too, since it clears the host name only
        ' when the key is absent; the other boxes are cleared here because Load leaves them alone
        ' when their keys are missing.
        m_htOptions = New Hashtable
        txtDealerEmail.Text = ""
        txtDealerPassword.Text = ""
        txtVirtualKeypadEmail.Text = ""
        txtVirtualKeypadPassword.Text = ""
        lstBoxPanels.Items.Clear()

        ' Load ends by pushing the now empty settings to the test manager.
        Call frmDMPVirtualKeypadDataManager_Load(sender, e)

        m_bLoadingForm = False
    End Sub

    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
        Dim sStatus As String = ""

        ' Tests the values currently typed, not those last saved with OK.
        CreateOrLoadTestConnect()

        resetLabelStatus()
        lblStatus.Text = DateAndTime.Now.ToLongTimeString & " : Connecting..."
        ' GetStatus fills sStatus with the reason, which is shown on the line after the failure
        ' message.
        If _testDMPVirtualKeypadDataManager.GetStatus(sStatus) Then
            ReportStatus(True, "Connection Success!")
        Else
            ReportStatus(False, "Connection Failure! " & vbCrLf & sStatus)
        End If
    End Sub

    Public Function ShowVirtualKeypadDataSetup(ByRef htOptions As Hashtable, db As cDb) As System.Windows.Forms.DialogResult
        m_htOptions = htOptions
        m_dbConn = db

        ' Load, and any test or OK click, replace m_htOptions, so what is handed back is the table
        ' built from the controls.
        Dim ret As DialogResult = Me.ShowDialog()

        ' Passed back only when the dialog result is OK, so a cancelled dialog leaves the caller's
        ' table as passed in.
        If ret = System.Windows.Forms.DialogResult.OK Then htOptions = m_htOptions

        Return ret
    End Function

    Private Sub ReportStatus(bStatus As Boolean, sStatus As String)
        lblStatus.Text = DateAndTime.Now.ToLongTimeString & " : " & sStatus
        Dim fntOld As Font = lblStatus.Font
        ' Success shows bold black text on light green; failure shows regular red text on the
        ' default background.
        If bStatus Then
            lblStatus.BackColor = Color.LightGreen
            lblStatus.ForeColor = Color.Black
            lblStatus.Font = New Font(lblStatus.Font.FontFamily, lblStatus.Font.Size, FontStyle.Bold)
        Else
            lblStatus.BackColor = Color.Empty
            lblStatus.ForeColor = Color.Red
            lblStatus.Font = New Font(lblStatus.Font.FontFamily, lblStatus.Font.Size, FontStyle.Regular)
        End If
        ' Only a font made here or in resetLabelStatus is disposed; the label's first font may be
        ' the form's own.
        If fntOld Is m_fntStatus Then fntOld.Dispose()
        m_fntStatus = lblStatus.Font
    End Sub

    Private Sub btnAddPanelToList_Click(sender As Object, e As EventArgs) Handles btnAddPanelToList.Click
        ' Empty input is ignored, and an account number already listed is not added again.
        If Not String.IsNullOrEmpty(txtPanelAccNo.Text) Then
            For Each lvLstItem In lstBoxPanels.Items
                If CType(lvLstItem, ListViewItem).Text = txtPanelAccNo.Text Then
                    Exit Sub
                End If
            Next
            lstBoxPanels.Items.Add(txtPanelAccNo.Text)
        End If
    End Sub

    Private Sub btnRemovePanelFromList_Click(sender As Object, e As EventArgs) Handles btnRemovePanelFromList.Click
        If lstBoxPanels.SelectedItems IsNot Nothing Then
            For Each lvPanelItem As ListViewItem In lstBoxPanels.SelectedItems
                lstBoxPanels.Items.Remove(lvPanelItem)
            Next
        End If
    End Sub

    Private Sub resetLabelStatus()
        ' Called before each connection test so a previous result's colours and bold text don't
        ' carry over; it uses the same font-disposal rule as ReportStatus.
        lblStatus.BackColor = Color.White
        Dim fntOld As Font = lblStatus.Font
        lblStatus.Font = New Font(lblStatus.Font.FontFamily, lblStatus.Font.Size, FontStyle.Regular)
        If fntOld Is m_fntStatus Then fntOld.Dispose()
        m_fntStatus = lblStatus.Font
    End Sub
End Class
