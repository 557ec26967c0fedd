' Modal settings dialog that edits a Hashtable of connection and download options. The caller
' passes the table and a database connection to ShowZenbebexDataSetup. The Load handler copies
' each key that is present into its control and fills the zone list from the zones table. The OK
' button writes the controls back into the same table before closing. The table goes back through
' the ByRef argument along with the dialog result.
Imports DataManagerBase
Imports Ralvaria.Utilities
Imports Ralvaria.Forms

Public Class frmZenbebexDataManager
    Private m_htOptions As Hashtable
    Private m_dbConnInternal As cDb = Nothing
    Private m_ZenbebexDM As ZenbebexDataManager
    Private m_bLoading As Boolean = False
    ''' <summary>
    ''' Records whether the zone query returned a table, so that saving does not replace a stored
    ''' default_zone with -1 when the combo was never filled.
    ''' </summary>
    Private m_bZonesLoaded As Boolean = False

    ''' <summary>
    ''' htOptions must not be Nothing, because the Load handler calls Contains on it without a
    ''' check.
    ''' </summary>
    Public Function ShowZenbebexDataSetup(ByRef htOptions As Hashtable, ByVal db As cDb) As DialogResult
        m_htOptions = htOptions
        m_dbConnInternal = db

        Dim dlgRes As DialogResult = ShowDialog()
        ' Only the OK button saves, so after Cancel the caller gets back the table it passed in,
        ' unchanged.
        htOptions = m_htOptions

        Return dlgRes
    End Function

    Private Sub frmZenbebexDataSetup_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' A close through the title bar or Alt+F4 leaves the result at None, so it is reported as
        ' Cancel.
        If DialogResult = Windows.Forms.DialogResult.None Then DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub frmZenbebexDataSetup_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If m_htOptions.Contains("sp_hostname") Then
            txtSPHostname.Text = CStr(m_htOptions("sp_hostname"))
        End If

        If m_htOptions.Contains("db_hostname") Then
            txtDBHostname.Text = CStr(m_htOptions("db_hostname"))
        End If

        If m_htOptions.Contains("db_name") Then
            txtDBName.Text = CStr(m_htOptions("db_name"))
        End If

        If m_htOptions.Contains("db_login") Then
            txtDBLogin.Text = CStr(m_htOptions("db_login"))
        End If

        If m_htOptions.Contains("password") Then
            txtPassword.Text = CStr(m_htOptions("password"))
        End If

        If m_htOptions.Contains("data_directory") Then
            txtDataDirectory.Text = CStr(m_htOptions("data_directory"))
        End If

        ' set up our zones list
        Dim strSQLError As String = ""
        Dim strSQL As String
        Dim dt As DataTable
        strSQL = "SELECT id, name FROM zones WHERE deleted_at IS NULL"
        dt = m_dbConnInternal.GetDataTableBySQL(strSQL, Nothing, Nothing, strSQLError)
        ' If dt is Nothing, the combo keeps its designer items and no default zone is selected.
        m_bZonesLoaded = dt IsNot Nothing
        If dt IsNot Nothing Then
            cboDefaultZone.Items.Clear()

            For Each dr As DataRow In dt.Rows
                cboDefaultZone.Items.Add(New ItemWithID(CStr(dr("name")), CStr(dr("id"))))
            Next

            If m_htOptions.Contains("default_zone") Then
                ' A stored zone that converts to nothing usable falls back to -1, the same value
                ' used when no default is stored.
                ItemWithID.SetComboEntry(cboDefaultZone, NullToInteger(m_htOptions("default_zone"), -1), False)
            Else
                ItemWithID.SetComboEntry(cboDefaultZone, -1, False)
            End If

        End If

        If m_htOptions.Contains("download_pictures") Then
            chkDownloadPictures.Checked = CBool(m_htOptions("download_pictures"))
        End If

        If m_htOptions.Contains("partial_database_pull") Then
            chkDBPull.Checked = CBool(m_htOptions("partial_database_pull"))
        End If

        If m_htOptions.Contains("subscribe_to_events") Then
            chkSubscribeToEvents.Checked = CBool(m_htOptions("subscribe_to_events"))
        End If

        If m_htOptions.Contains("download_doors") Then
            chkDownloadDoors.Checked = CBool(m_htOptions("download_doors"))
            ' Without a stored flag, the combo keeps its designer Enabled state. After load, the
            ' CheckedChanged handler keeps it in sync.
            cboDefaultZone.Enabled = chkDownloadDoors.Checked
        End If

        If m_htOptions.Contains("pictures_per_batch") Then
            ' NumericUpDown.Value is Decimal. A stored number outside the control's Minimum and
            ' Maximum throws ArgumentOutOfRangeException.
            nudPicturesPerBatch.Value = CDec(m_htOptions("pictures_per_batch"))
        Else
            nudPicturesPerBatch.Value = 100
        End If
        If m_htOptions.Contains("only_cardholders_with_badges") Then
            chkOnlyCardholdersWithBadges.Checked = CBool(m_htOptions("only_cardholders_with_badges"))
        Else
            chkOnlyCardholdersWithBadges.Checked = False
        End If

    End Sub

    Private Sub SaveSettings()
        BuildOptionsHashTable()
    End Sub

    Private Sub BuildOptionsHashTable()
        If m_htOptions Is Nothing Then
            m_htOptions = New Hashtable
        End If
        m_htOptions.Item("sp_hostname") = txtSPHostname.Text
        m_htOptions.Item("db_hostname") = txtDBHostname.Text
        m_htOptions.Item("db_name") = txtDBName.Text
        m_htOptions.Item("db_login") = txtDBLogin.Text
        m_htOptions.Item("password") = txtPassword.Text
        m_htOptions.Item("data_directory") = txtDataDirectory.Text

        ' -1 is saved if the lookup throws or the ID does not parse.
        Dim iTmp As Integer = -1
        Try
            ' A selected ID of "7" gives 7. If nothing is selected or the ID is not numeric,
            ' TryParse fails and the value is -1.
            If Not Integer.TryParse(CStr(ItemWithID.GetComboIDValue(cboDefaultZone, Nothing)), iTmp) Then iTmp = -1
        Catch ex As Exception
            iTmp = -1
        End Try
        If m_bZonesLoaded Then m_htOptions.Item("default_zone") = iTmp

        m_htOptions.Item("download_pictures") = chkDownloadPictures.Checked
        m_htOptions.Item("partial_database_pull") = chkDBPull.Checked
        m_htOptions.Item("subscribe_to_events") = chkSubscribeToEvents.Checked
        m_htOptions.Item("download_doors") = chkDownloadDoors.Checked
        ' This is stored as a Decimal, which the CDec in the Load handler reads back directly.
        m_htOptions.Item("pictures_per_batch") = nudPicturesPerBatch.Value
        m_htOptions.Item("only_cardholders_with_badges") = chkOnlyCardholdersWithBadges.Checked
    End Sub

    Private Sub btnOkay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOkay.Click
        SaveSettings()
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Setting DialogResult on a modal form closes it, so no Close call is needed here.
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub chkDownloadDoors_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkDownloadDoors.CheckedChanged
        ' Zone selection applies only while doors are downloaded.
        cboDefaultZone.Enabled = chkDownloadDoors.Checked
    End Sub
End Class
