Imports Ralvaria.Utilities

Public Class frmTeltavioDataManager

    ''' <summary>
    ''' Show the form with the options hashtable.
    ''' </summary>
    ''' <param name="htOptions">The options hashtable.  Passed into the form. Passed back as a reference.</param>
    ''' <returns>DialogResult</returns>
    Public Function ShowFrm(ByRef htOptions As Hashtable, ByVal db As cDb) As DialogResult
        ' The form edits this same Hashtable in place, so the caller's table changes even before
        ' Save and Exit. htOptions must not be Nothing, because Load reads it before anything
        ' could create one.
        Me.m_htOptions = htOptions
        Me.m_dbConnInternal = db

        Dim result As DialogResult = Me.ShowDialog()

        'Get the options back
        htOptions = Me.m_htOptions
        Return result
    End Function

    Private Sub frmTeltavioDataSetup_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Every close path ends here, including the window's close box, so ShowFrm always hands
        ' back OK.
        Me.DialogResult = DialogResult.OK
    End Sub


    Private Sub frmTeltavioDataSetup_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If m_htOptions.Contains("sql_server_name") Then
            Me.txtSQLServerName.Text = m_htOptions("sql_server_name")
        End If

        If m_htOptions.Contains("sql_server_instance") Then
            Me.txtSQLServerInstance.Text = m_htOptions("sql_server_instance")
        End If

        If m_htOptions.Contains("sql_server_port") Then
            Me.txtSQLServerPort.Text = m_htOptions("sql_server_port")
        End If

        If m_htOptions.Contains("database_name") Then
            Me.txtDatabaseName.Text = m_htOptions("database_name")
        End If

        If m_htOptions.Contains("user_name") Then
            Me.txtUserName.Text = m_htOptions("user_name")
        End If

        If m_htOptions.Contains("password") Then
            Me.txtPassword.Text = m_htOptions("password")
        End If

        If m_htOptions.Contains("users_per_query") Then
            ' A stored value outside the control's range (0 to 10000 here, 0 to 20 and 1 to 25
            ' below) makes the Value setter throw. Values are written back as Decimal.
            Me.nudUsersPerQuery.Value = m_htOptions("users_per_query")
        End If
        If m_htOptions.Contains("company_user_defined_field") Then
            Me.nudCompanyUserDefinedField.Value = m_htOptions("company_user_defined_field")
        End If
        If m_htOptions.Contains("account_id") Then
            Me.nudAccountID.Value = m_htOptions("account_id")
        End If
        If m_htOptions.Contains("save_badge_activities") Then
            Me.chkSaveBadgeActivities.Checked = m_htOptions("save_badge_activities")
        End If

        If m_htOptions.Contains("pull_pictures_on_partial_sync") Then
            Me.chkPullPicturesOnPartialSync.Checked = m_htOptions("pull_pictures_on_partial_sync")
        End If
        
        If m_htOptions.Contains("pull_schedules") Then
            Me.chkPullSchedules.Checked = m_htOptions("pull_schedules")
        Else
            ' Unlike the other options, a missing pull_schedules key defaults to checked.
            Me.chkPullSchedules.Checked = True
        End If


        ' This writes every control back into the options, so after Load all keys exist, defaults
        ' included, along with a fresh connection_string.
        CreateOrLoadTestConnect()
    End Sub

    ''' <summary>
    ''' Local options hashtable... populated on init and then on show.
    ''' </summary>
    Private m_htOptions As Hashtable

    ''' <summary>
    ''' Override the database connection settings with our own.
    ''' </summary>
    Private m_dbConnInternal As cDb = Nothing

    ''' <summary>
    ''' Local TeltavioDataManager object to test connect to the DB.
    ''' </summary>
    Private m_testTeltavio As TeltavioDataManager = Nothing


    ''' <summary>
    ''' Create and save changes to and Teltavio Data Manager object to test connect to the db.
    ''' </summary>
    Private Sub CreateOrLoadTestConnect()
        ' One test object is kept and reused; each call only pushes new settings into it.
        If m_testTeltavio Is Nothing Then
            m_testTeltavio = New TeltavioDataManager()
        End If

        SaveSettings()
    End Sub

    ''' <summary>
    ''' Save settings to the Teltavio Data Manager object to test connect to the db.
    ''' </summary>
    Private Sub SaveSettings()
        Me.BuildOptionsHashTable()

        m_testTeltavio.SetSettings(m_htOptions, m_dbConnInternal)
    End Sub

    ''' <summary>
    ''' Helper function to build options hashtable.
    ''' </summary>
    Private Sub BuildOptionsHashTable()

        If m_htOptions Is Nothing Then
            m_htOptions = New Hashtable
        End If

        m_htOptions("sql_server_name") = txtSQLServerName.Text
        m_htOptions("sql_server_instance") = txtSQLServerInstance.Text
        m_htOptions("sql_server_port") = txtSQLServerPort.Text
        m_htOptions("database_name") = txtDatabaseName.Text
        m_htOptions("user_name") = txtUserName.Text
        m_htOptions("password") = txtPassword.Text
        ' Rebuilt from the current text on every save, so it always matches the fields above.
        m_htOptions("connection_string") = cDb.BuildSQLServerConnectionString(txtSQLServerName.Text, txtSQLServerInstance.Text, txtSQLServerPort.Text, txtDatabaseName.Text, False, txtUserName.Text, txtPassword.Text)

        m_htOptions("users_per_query") = nudUsersPerQuery.Value
        m_htOptions("company_user_defined_field") = nudCompanyUserDefinedField.Value
        m_htOptions("save_badge_activities") = chkSaveBadgeActivities.Checked
        m_htOptions("account_id") = nudAccountID.Value

        m_htOptions("pull_pictures_on_partial_sync") = chkPullPicturesOnPartialSync.Checked
        m_htOptions("pull_schedules") = chkPullSchedules.Checked

    End Sub

    ''' <summary>
    ''' The "Save and Exit" button handler.
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnSaveAndExit.Click
        SaveSettings()
        Me.Close()
    End Sub

    ''' <summary>
    ''' The "Test Connection" button handler.
    ''' </summary>
    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
        ' Settings are pushed first, so the test uses the unsaved edits on screen.
        CreateOrLoadTestConnect()
        Dim strError As String = ""
        If m_testTeltavio.GetStatus(strError) Then
            Me.txtResult.Text = "Successfully connected to the Director database!"
        Else
            Me.txtResult.Text = "Failed to connect: " & vbNewLine & strError

        End If
    End Sub

    Private Sub btnResetLastEventId_Click(sender As Object, e As EventArgs) Handles btnResetLastEventId.Click
        ' BuildOptionsHashTable never writes this key, so the 0 survives the save that follows.
        m_htOptions("last_event_id") = 0
        SaveSettings()
        MsgBox("Last Event ID Reset to 0.  Select Save And Apply Settings in the settings form and re-run an Activity Sync.")
    End Sub
End Class
