' A modal settings dialog that edits a caller-owned option Hashtable for the WINPAK data manager.
' ShowWinPakSetup must run first, because it stores the table and the database connection that
' Load reads. Load copies the options into the controls, configures the shared WINPAKDataManager
' and fills the account and occupancy-import lists. BuildOptionsHashTable writes the controls back
' into the same table. It runs on OK, on Test Connect and inside every instantiation, so the table
' can change even when the dialog is cancelled.
Imports System.Windows.Forms
Imports Ralvaria.Utilities
Imports Ralvaria.Forms
Imports System.Linq

Public Class frmWINPAKDataManager
    Private m_htOptions As Hashtable
    Private m_dbConn As cDb = Nothing
    Private m_bLoadingForm As Boolean = True

    Private _WinPakDM As WINPAKDataManager = Nothing

    Private Sub frmWINPAKDataManager_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m_bLoadingForm = False

        Dim sStatus As String = ""

        If m_htOptions IsNot Nothing Then
            ' Values are copied only when their keys exist, so a new table leaves the designer
            ' defaults in place.
            If m_htOptions.ContainsKey("username") Then txtLogin.Text = m_htOptions("username")
            If m_htOptions.ContainsKey("password") Then txtPassword.Text = m_htOptions("password")
            If m_htOptions.ContainsKey("directory") Then txtDirectory.Text = m_htOptions("directory")
            If m_htOptions.ContainsKey("enable_debug") Then chkDebugLog.Checked = m_htOptions("enable_debug")

            If m_htOptions.ContainsKey("sSubAccountNames") Then
                Dim sSyncSubAccountNames() As String
                Dim sSyncSubAccountIDs() As String

                ' The names and IDs are paired by index, so both comma lists must hold the same
                ' number of entries; for example, "A,B" with "5,7" gives A=5 and B=7.
                sSyncSubAccountNames = m_htOptions("sSubAccountNames").ToString.Split(",")
                sSyncSubAccountIDs = m_htOptions("sSubAccountIDs").ToString.Split(",")

                If sSyncSubAccountNames.Count > 0 Then
                    For i As Integer = 0 To sSyncSubAccountNames.Count - 1
                        lstSubAccounts.Items.Add(New ItemWithID(sSyncSubAccountNames(i), sSyncSubAccountIDs(i)))
                    Next
                End If
            End If
        End If

        ' BuildOptionsHashTable runs inside this call, after the controls are filled, so the
        ' loaded values make the round trip. No sub-account is selected yet, so the stored
        ' sub-account lists stay as they were.
        WinPakDataManagerInstantiate()

        ' Accounts are loaded only when GetStatus reports success; otherwise the account list
        ' stays empty.
        If _WinPakDM.GetStatus(sStatus) Then
            FillAccounts()

            ItemWithID.SetComboEntry(cmbAccount, m_htOptions("accountID"), False)
            ' Selecting the account may already have filled the sub-accounts through
            ' SelectedIndexChanged, so they are loaded here only if that list is still empty.
            If cmbAccount.SelectedIndex <> -1 AndAlso cmbSubAccount.Items.Count = 0 Then
                FillSubAccounts()
            End If
        End If

        cboOccupancyImport.Items.Clear()
        Dim dt As DataTable = m_dbConn.GetDataTableBySQL("SELECT id, name FROM startup_import_databases WHERE deleted_at IS NULL ORDER BY name ASC", Nothing, Nothing, "")
        If dt IsNot Nothing Then
            ' A blank first entry with ID -1 lets the user choose no import database.
            cboOccupancyImport.Items.Add(New ItemWithID("", -1))

            For Each r As DataRow In dt.Rows
                cboOccupancyImport.Items.Add(New ItemWithID(NullToString(r("name"), ""), r("id")))
            Next
        End If

        ' m_htOptions can no longer be Nothing here, because BuildOptionsHashTable creates it when
        ' missing.
        If m_htOptions.ContainsKey("occupancy_sync_import") Then
            ItemWithID.SetComboEntry(cboOccupancyImport, m_htOptions("occupancy_sync_import"), False)
        Else
            cboOccupancyImport.SelectedIndex = -1
        End If
    End Sub

    Private Sub UpdateStatusLabel(ByVal sStatus As String)
        lblStatus.Text = Now.ToLongTimeString + " : " + sStatus

        'Flash the status label so the user can see new information
        Dim orig_color As Drawing.Color = lblStatus.BackColor
        Dim orig_font As Drawing.Font = lblStatus.Font
        lblStatus.BackColor = Drawing.Color.Cyan
        lblStatus.Font = New Drawing.Font(orig_font, Drawing.FontStyle.Bold)
        ' The forced repaint is needed because Sleep then blocks the UI thread, and the cyan bold
        ' highlight would otherwise never be drawn.
        Me.Update()
        System.Threading.Thread.Sleep(200)
        lblStatus.BackColor = orig_color
        ' The temporary bold font is disposed only after the label is switched back, while the
        ' original font stays in use.
        Dim bold_font As Drawing.Font = lblStatus.Font
        lblStatus.Font = orig_font
        bold_font.Dispose()
    End Sub

    ''' <summary>
    ''' One data manager instance is reused, but the settings are pushed again on each call so that
    ''' it always sees the current text boxes.
    ''' </summary>
    Private Sub WinPakDataManagerInstantiate()
        If _WinPakDM Is Nothing Then
            _WinPakDM = New WINPAKDataManager
        End If

        BuildOptionsHashTable()
        _WinPakDM.SetSettings(m_htOptions, m_dbConn)
    End Sub

    Private Sub BuildOptionsHashTable()
        If m_htOptions Is Nothing Then m_htOptions = New Hashtable

        ' Fields are always written, so clearing a field (including Defaults) clears the saved
        ' setting.
        m_htOptions("username") = txtLogin.Text
        m_htOptions("password") = txtPassword.Text
        m_htOptions("directory") = txtDirectory.Text

        ' Account keys are overwritten only when an account is selected; otherwise the previously
        ' saved account is kept.
        If cmbAccount.SelectedItem IsNot Nothing Then
            Dim account As ItemWithID = cmbAccount.SelectedItem
            m_htOptions("accountID") = account.ID
            m_htOptions("accountName") = account.Name
        End If
        If cmbSubAccount.SelectedItem IsNot Nothing Then
            Dim subAccount As ItemWithID = cmbSubAccount.SelectedItem
            m_htOptions("subaccountID") = subAccount.ID
            m_htOptions("subaccountName") = subAccount.Name

            ' The list is only written when a sub-account is selected. Emptying the list removes
            ' the previously stored names and IDs.
            If lstSubAccounts.Items.Count > 0 Then
                Dim sSubAccountNames As String = ""
                Dim sSubAccountIDs As String = ""
                For Each i As ItemWithID In lstSubAccounts.Items
                    sSubAccountNames = sSubAccountNames + i.Name + ","
                    sSubAccountIDs = sSubAccountIDs + i.ID + ","
                Next
                ' Each name and ID is followed by a comma, so the last character is dropped. The
                ' count check above ensures that at least one comma exists.
                sSubAccountNames = sSubAccountNames.Substring(0, sSubAccountNames.Length - 1)
                sSubAccountIDs = sSubAccountIDs.Substring(0, sSubAccountIDs.Length - 1)

                m_htOptions("sSubAccountNames") = sSubAccountNames
                m_htOptions("sSubAccountIDs") = sSubAccountIDs
            Else
                m_htOptions.Remove("sSubAccountNames")
                m_htOptions.Remove("sSubAccountIDs")
            End If
        End If

        ' When the blank entry is selected, the value stored here is -1.
        If cboOccupancyImport.SelectedItem IsNot Nothing Then m_htOptions("occupancy_sync_import") = ItemWithID.GetComboIDValue(cboOccupancyImport, -1)

        m_htOptions("enable_debug") = chkDebugLog.Checked
    End Sub

    Private Sub btnTestConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestConnect.Click
        Dim sStatus As String = ""

        WinPakDataManagerInstantiate()

        If _WinPakDM.GetStatus(sStatus) Then
            UpdateStatusLabel("Connection Success!")
        Else
            UpdateStatusLabel("Connection Failure! " + vbCrLf + sStatus)
        End If

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' The table is rebuilt before closing so it holds the final control values. Setting
        ' DialogResult closes the modal dialog.
        BuildOptionsHashTable()
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub btnDefaults_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDefaults.Click
        m_bLoadingForm = True

        txtLogin.Text = ""
        txtPassword.Text = ""
        txtDirectory.Text = ""

        m_bLoadingForm = False
    End Sub

    Public Function ShowWinPakSetup(ByRef htOptions As Hashtable, ByVal db As cDb) As System.Windows.Forms.DialogResult
        m_htOptions = htOptions
        m_dbConn = db

        Dim result As System.Windows.Forms.DialogResult = Me.ShowDialog()

        ' The table is assigned back in case a new one was created because the caller passed
        ' Nothing.
        htOptions = m_htOptions

        Return result
    End Function

    Private Sub cmbAccount_DropDown(sender As Object, e As EventArgs) Handles cmbAccount.DropDown
        ' Loads only when the list is still empty, so the current items and selection stay.
        If cmbAccount.Items.Count = 0 Then FillAccounts()
    End Sub

    ''' <summary>
    ''' The list is cleared first, so a failed status check or a Nothing result leaves it empty.
    ''' </summary>
    Private Sub FillAccounts()
        Dim sStatus As String = ""
        cmbAccount.Items.Clear()

        If _WinPakDM.GetStatus(sStatus) Then
            Dim accounts As Object = Nothing
            ' GetAccounts fills its argument by reference, and a result of Nothing is treated as a
            ' load failure.
            _WinPakDM.GetWinPakCom().GetAccounts(accounts)
            If accounts Is Nothing Then
                UpdateStatusLabel("Cannot load Accounts. Please check Login Information or Accounts via WINPAK")
                Exit Sub
            End If
            For Each account As NCIHelperLib.IAccount In accounts
                cmbAccount.Items.Add(New ItemWithID(account.AccountName, account.AccountID))
            Next
        End If
    End Sub

    Private Sub FillSubAccounts()
        Dim sStatus As String = ""
        cmbSubAccount.Items.Clear()

        If _WinPakDM.GetStatus(sStatus) Then

            ' The message does not stop the method; with no selected account, nothing further is
            ' added.
            If cmbAccount.SelectedIndex < 0 Then

                UpdateStatusLabel("Select Account First")
            End If

            Dim currentAccount As ItemWithID = cmbAccount.SelectedItem
            If currentAccount IsNot Nothing Then
                ' The ID is converted to Integer for the sub-account lookup.
                Dim currentAccountID As Integer = currentAccount.ID

                Dim subAccounts As Object = Nothing
                _WinPakDM.GetWinPakCom().GetSubAccountsByAccountID(currentAccountID, subAccounts)
                If subAccounts Is Nothing Then
                    UpdateStatusLabel("Cannot load Sub Accounts. Please check Login Information or Accounts via WINPAK")
                    Exit Sub
                End If
                For Each account As NCIHelperLib.IAccount In subAccounts
                    cmbSubAccount.Items.Add(New ItemWithID(account.AccountName, account.AccountID))
                Next
            End If
        End If
    End Sub

    Private Sub cmbAccount_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAccount.SelectedIndexChanged
        FillSubAccounts()
        ' The first sub-account is selected automatically so that Add works without a further
        ' click.
        If cmbSubAccount.Items.Count <> 0 Then
            cmbSubAccount.SelectedIndex = 0
        End If
    End Sub

    Private Sub btnAddSubAccount_Click(sender As Object, e As EventArgs) Handles btnAddSubAccount.Click
        If cmbSubAccount.SelectedIndex > -1 Then
            ' The same item object is added, and duplicates are not checked.
            lstSubAccounts.Items.Add(cmbSubAccount.SelectedItem)
        End If
    End Sub

    Private Sub btnRemoveSubAccount_Click(sender As Object, e As EventArgs) Handles btnRemoveSubAccount.Click
        If lstSubAccounts.SelectedItems.Count > 0 Then
            ' Only SelectedItem is removed, so at most one entry goes per click.
            lstSubAccounts.Items.Remove(lstSubAccounts.SelectedItem)
        End If
    End Sub

End Class
