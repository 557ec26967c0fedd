''' <summary>
''' Edits a set of connection and sync settings kept in a Hashtable, through a modal dialog that
''' fills its controls from the caller's table and falls back to a built-in default for each missing
''' key. On load and on each test press, the table is rebuilt from the controls and passed, with the
''' database connection, to one lazily created data manager instance, which is then asked for its
''' connection status. Results go to a single status label whose colours and font change with
''' success or failure. The defaults button reruns the load handler against an empty table, and the
''' caller gets a rebuilt table back only on OK.
''' </summary>
Public Class frmFeenicsDataManager
    Private m_htOptions As Hashtable 'current settings hash table
    Private m_dbConn As Ralvaria.Utilities.cDb = Nothing
    Private m_bLoadingForm As Boolean = True
    ''' <summary>
    ''' Holds the font this form last made for the status label, so ReportStatus can tell it apart
    ''' from the label's initial font and dispose only fonts it created.
    ''' </summary>
    Private m_fntStatus As Font = Nothing
    Private _testFeenicsDM As FeenicsDataManager = Nothing
    'Const strings
    Private Const DEFAULT_FEENICS_BASE_ADDRESS As String = "https://keepapi.feenicshosting.com"
    Private Const DEFAULT_FEENICS_INSTANCE_NAME As String = "QuickStart"
    Private Const DEFAULT_FEENICS_USER_NAME As String = "admin"
    Private Const DEFAULT_FEENICS_PASSWORD As String = "adminpass"

    Private Sub frmFeenicsDataManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'fill input controls from settings hash
        If (m_htOptions IsNot Nothing) Then
            If (m_htOptions.ContainsKey("feenics_base_address")) Then
                txtBaseAddress.Text = m_htOptions("feenics_base_address")
            Else
                txtBaseAddress.Text = DEFAULT_FEENICS_BASE_ADDRESS
            End If
            If (m_htOptions.ContainsKey("feenics_instance_name")) Then
                txtInstanceName.Text = m_htOptions("feenics_instance_name")
            Else
                txtInstanceName.Text = DEFAULT_FEENICS_INSTANCE_NAME
            End If
            If (m_htOptions.ContainsKey("feenics_user_name")) Then
                txtUserName.Text = m_htOptions("feenics_user_name")
            Else
                txtUserName.Text = DEFAULT_FEENICS_USER_NAME
            End If
            If (m_htOptions.ContainsKey("feenics_password")) Then
                txtPassword.Text = m_htOptions("feenics_password")
            Else
                txtPassword.Text = DEFAULT_FEENICS_PASSWORD
            End If
            If (m_htOptions.ContainsKey("feenics_verbose_api_data")) Then
                chkVerboseLog.Checked = m_htOptions("feenics_verbose_api_data")
            Else
                chkVerboseLog.Checked = False
            End If
            If (m_htOptions.ContainsKey("feenics_download_pictures")) Then
                chkDownloadPictures.Checked = m_htOptions("feenics_download_pictures")
            Else
                chkDownloadPictures.Checked = True
            End If
            If (m_htOptions.ContainsKey("feenics_pull_people_in_partial_sync")) Then
                chkPullPeopleInPartialSync.Checked = m_htOptions("feenics_pull_people_in_partial_sync")
            Else
                chkPullPeopleInPartialSync.Checked = False
            End If
            If (m_htOptions.ContainsKey("feenics_users_per_query")) Then
                ' A stored value outside the control's Minimum to Maximum range makes this
                ' assignment throw, since NumericUpDown rejects out-of-range values.
                nudUsersPerQuery.Value = m_htOptions("feenics_users_per_query")
            Else
                ' For example, a table without this key shows 1000 queries per page.
                nudUsersPerQuery.Value = 1000
            End If
            If (m_htOptions.ContainsKey("feenics_create_doors")) Then
                chkCreateDoors.Checked = m_htOptions("feenics_create_doors")
            Else
                chkCreateDoors.Checked = False
            End If
            If (m_htOptions.ContainsKey("feenics_log_post_data")) Then
                chkLogPostData.Checked = m_htOptions("feenics_log_post_data")
            Else
                chkLogPostData.Checked = False
            End If
        End If
        m_bLoadingForm = False
        ' Runs after the controls are filled, so the manager receives exactly what the dialog
        ' shows, defaults included; m_htOptions is replaced by a fresh table here.
        CreateOrLoadTestConnect()
    End Sub
    Private Sub ReportStatus(ByVal bStatus As Boolean, ByVal sStatus As String)
        lblStatus.Text = Now.ToLongTimeString + " : " + sStatus
        Dim fntOld As Font = lblStatus.Font
        ' Success shows bold black text on cyan; failure shows regular red text on the default
        ' background.
        If bStatus = True Then
            lblStatus.BackColor = Color.Cyan
            lblStatus.ForeColor = Color.Black
            lblStatus.Font = New Font(lblStatus.Font.FontFamily, lblStatus.Font.Size, FontStyle.Bold)
        Else
            lblStatus.BackColor = Color.Empty
            lblStatus.ForeColor = Color.Red
            lblStatus.Font = New Font(lblStatus.Font.FontFamily, lblStatus.Font.Size, FontStyle.Regular)
        End If
        ' Only a font made here is disposed; the label's first font may be the form's own.
        If fntOld Is m_fntStatus Then fntOld.Dispose()
        ' Remembered so the next call can recognise this font as one it created.
        m_fntStatus = lblStatus.Font
    End Sub
    ''' <summary>
    ''' The manager is created once per form and then reused, but the options are rebuilt on every
    ''' call, so it always receives the controls' current values.
    ''' </summary>
    Private Sub CreateOrLoadTestConnect()
        If (_testFeenicsDM Is Nothing) Then
            _testFeenicsDM = New FeenicsDataManager
        End If
        BuildOptionsHashTable()
        _testFeenicsDM.SetSettings(m_htOptions, m_dbConn)
    End Sub
    Private Sub BuildOptionsHashTable()
        ' A new table replaces the old reference, so a table the caller passed in is never
        ' changed; users-per-query is stored as the Decimal from NumericUpDown.Value.
        m_htOptions = New Hashtable
        m_htOptions("feenics_base_address") = txtBaseAddress.Text
        m_htOptions("feenics_instance_name") = txtInstanceName.Text
        m_htOptions("feenics_user_name") = txtUserName.Text
        m_htOptions("feenics_password") = txtPassword.Text
        m_htOptions("feenics_verbose_api_data") = chkVerboseLog.Checked
        m_htOptions("feenics_download_pictures") = chkDownloadPictures.Checked
        m_htOptions("feenics_pull_people_in_partial_sync") = chkPullPeopleInPartialSync.Checked
        m_htOptions("feenics_create_doors") = chkCreateDoors.Checked
        m_htOptions("feenics_log_post_data") = chkLogPostData.Checked
        m_htOptions("feenics_users_per_query") = nudUsersPerQuery.Value
    End Sub
    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
        ' Settings reach the manager before validation, so blank fields are passed on even when
        ' the test itself is skipped.
        CreateOrLoadTestConnect() 'build hash
        Dim sResult As String = ""
        ' The status check runs only when all four text fields are non-empty; GetStatus fills
        ' sResult, which is shown on failure.
        If CheckInputFields() = True Then ' test 
            lblStatus.Text = Now.ToLongTimeString + " : Connecting..."
            If (_testFeenicsDM.GetStatus(sResult) = True) Then
                ReportStatus(True, "Connection Success!")
            Else
                ReportStatus(False, "Connection Failure! " + vbCrLf + sResult)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Fields are checked in a fixed order, and only the first empty one is reported; text made
    ''' only of spaces counts as filled.
    ''' </summary>
    Private Function CheckInputFields() As Boolean
        Dim bOK As Boolean = False
        If txtBaseAddress.Text = "" Then
            lblStatus.Text = "Please enter base address"
        ElseIf txtInstanceName.Text = "" Then
            lblStatus.Text = "Please enter instance name"
        ElseIf txtUserName.Text = "" Then
            lblStatus.Text = "Please enter username"
        ElseIf txtPassword.Text = "" Then
            lblStatus.Text = "Please enter password"
        Else
            bOK = True
        End If
        Return bOK
    End Function
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Rebuilding here means the caller gets what is on screen, even when no test was run.
        BuildOptionsHashTable() 'get options hash
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
        m_bLoadingForm = True
        ' An empty table rather than Nothing makes the load handler take the default branch for
        ' every key; with Nothing it would fill nothing.
        m_htOptions = New Hashtable 'clear hash
        frmFeenicsDataManager_Load(sender, e)
        m_bLoadingForm = False
    End Sub

    ''' <summary>
    ''' 'root launch point for setting GUI
    ''' </summary>
    Public Function ShowFeenicseDataSetup(ByRef htOptions As Hashtable, ByVal db As Ralvaria.Utilities.cDb) As DialogResult
        m_htOptions = htOptions
        m_dbConn = db
        ' Blocks until the dialog closes; the OK button sets DialogResult, which ends the modal
        ' loop.
        Dim dReturn As DialogResult = Me.ShowDialog()
        ' htOptions is reassigned only when the dialog returns OK, so the caller then sees the
        ' table last built from the controls.
        If dReturn = Windows.Forms.DialogResult.OK Then
            htOptions = m_htOptions
        End If
        Return dReturn
    End Function
End Class
