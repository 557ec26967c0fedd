' Shows a modal settings dialog for a KabaExosDataManager connection. ShowSettingsForm passes in
' an options table and a database handle. Load copies each option into its control, or uses a
' default when the option is missing. BuildOptionsHashTable reads the controls back into a new
' table. CreateOrLoadTestConnect passes that table and the handle to one lazily created
' KabaExosDataManager, both at load and before each connection test. OK rebuilds the table and
' closes the dialog.
Imports Ralvaria.Utilities

Public Class frmKabaExosDataManager

    ''' <summary>
    ''' Holds the caller's table until the first rebuild. After that, it holds a table created by
    ''' this form.
    ''' </summary>
    Private m_htOptions As Hashtable

    Private m_dbConn As cDb = Nothing
    Private m_bLoadingForm As Boolean = True
    Private _KabaExosDM As KabaExosDataManager = Nothing

    Private Sub frmKabaExosDataManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' A caller may pass Nothing. An empty table makes every control below fall back to its
        ' default.
        If m_htOptions Is Nothing Then
            m_htOptions = New Hashtable
        End If
        ' Server IP

        If m_htOptions.ContainsKey("server_ip") Then
            txtServerIP.Text = CStr(m_htOptions("server_ip"))
        Else
            txtServerIP.Text = "localhost"
        End If

        ' Server Port
        If m_htOptions.ContainsKey("port") Then
            txtServerPort.Text = CStr(m_htOptions("port"))
        Else
            txtServerPort.Text = "443"
        End If

        ' Server Username
        If m_htOptions.ContainsKey("username") Then
            txtUsername.Text = CStr(m_htOptions("username"))
        Else
            txtUsername.Text = ""
        End If


        ' Server Password
        If m_htOptions.ContainsKey("password") Then
            txtPassword.Text = CStr(m_htOptions("password"))
        Else
            txtPassword.Text = ""
        End If

        ' Verbose api data
        If m_htOptions.ContainsKey("verbose_api_data") Then
            chkVerboseLog.Checked = CBool(m_htOptions("verbose_api_data"))
        Else
            chkVerboseLog.Checked = False
        End If

        ' Get Pictures
        If m_htOptions.ContainsKey("get_pictures") Then
            chkGetPictures.Checked = CBool(m_htOptions("get_pictures"))
        Else
            chkGetPictures.Checked = True
        End If

        ' OldestActivity
        If m_htOptions.ContainsKey("oldest_activity_hours") Then
            ' NumericUpDown throws if a stored value lies outside the control's Minimum and
            ' Maximum. CDec also fails if the stored value is not numeric.
            nudOldestActivity.Value = CDec(m_htOptions("oldest_activity_hours"))
        Else
            nudOldestActivity.Value = 24
        End If

        ' DetailProcessingSize
        If m_htOptions.ContainsKey("detail_processing_size") Then
            nudDetailProcessingSize.Value = CDec(m_htOptions("detail_processing_size"))
        Else
            nudDetailProcessingSize.Value = 200
        End If

        ' ConcurrentThreads
        If m_htOptions.ContainsKey("concurrent_threads") Then
            nudConcurrentThreads.Value = CDec(m_htOptions("concurrent_threads"))
        Else
            nudConcurrentThreads.Value = 10
        End If

        m_bLoadingForm = False

        ' Runs after every control is filled. The rebuilt table therefore holds either stored or
        ' default values for all nine keys.
        CreateOrLoadTestConnect()
    End Sub

    Private Sub ReportStatus(ByVal sStatus As String)
        ' Sleep blocks the UI thread, so Update forces a repaint first. Without it, the cyan bold
        ' highlight would never be drawn before it is reset.
        lblStatus.Text = Now.ToLongTimeString() & " : " & sStatus
        Dim c As Color = lblStatus.BackColor
        Dim f As Font = lblStatus.Font
        lblStatus.BackColor = Color.Cyan
        lblStatus.Font = New Font(f, FontStyle.Bold)
        Update()
        Threading.Thread.Sleep(200)
        lblStatus.BackColor = c
        ' The current font is the bold copy created above. It is disposed only after the label is
        ' switched back to the original font.
        Dim b As Font = lblStatus.Font
        lblStatus.Font = f
        b.Dispose()
    End Sub

    Private Sub CreateOrLoadTestConnect()

        ' One manager instance is reused across tests. Only its settings are replaced each time.
        If _KabaExosDM Is Nothing Then
            _KabaExosDM = New KabaExosDataManager()
        End If

        BuildOptionsHashTable()

        _KabaExosDM.SetSettings(m_htOptions, m_dbConn)

    End Sub

    Private Sub BuildOptionsHashTable()
        ' A new table is built rather than editing the old one. The caller's table stays untouched
        ' unless OK is confirmed.
        m_htOptions = New Hashtable

        m_htOptions("server_ip") = txtServerIP.Text.Trim
        ' Server Port
        m_htOptions("port") = txtServerPort.Text.Trim
        ' Server Username
        m_htOptions("username") = txtUsername.Text.Trim
        ' Server Password
        m_htOptions("password") = txtPassword.Text
        ' Get Pictures
        m_htOptions("get_pictures") = chkGetPictures.Checked
        ' Verbose api data
        m_htOptions("verbose_api_data") = chkVerboseLog.Checked
        ' OldestActivity
        m_htOptions("oldest_activity_hours") = nudOldestActivity.Value
        ' DetailProcessingSize
        m_htOptions("detail_processing_size") = nudDetailProcessingSize.Value
        ' ConcurrentThreads
        m_htOptions("concurrent_threads") = nudConcurrentThreads.Value
    End Sub

    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
        ' The manager is refreshed from the current controls, so the test uses unsaved edits.
        CreateOrLoadTestConnect()

        Dim sResult As String = ""
        If _KabaExosDM.GetStatus(sResult) Then
            ReportStatus("Connection Success!")
        Else
            ReportStatus("Connection Failure! " & vbCrLf & sResult)
        End If

    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        BuildOptionsHashTable()
        ' Setting DialogResult closes the modal dialog. ShowDialog then returns OK to
        ' ShowSettingsForm.
        DialogResult = DialogResult.OK
    End Sub

    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
        m_bLoadingForm = True
        ' Once Load has run, this clears the form's own rebuilt table, not the caller's. Reloading
        ' with an empty table resets every control to its default and also pushes those defaults
        ' to the manager.
        m_htOptions.Clear()
        frmKabaExosDataManager_Load(Nothing, Nothing)
        m_bLoadingForm = False
    End Sub

    Public Function ShowSettingsForm(ByRef htOptions As Hashtable, db As cDb) As DialogResult
        Me.m_htOptions = htOptions
        Me.m_dbConn = db
        ' Blocks until the dialog is closed.
        Dim result As DialogResult = Me.ShowDialog()
        ' BuildOptionsHashTable swaps in a new table, so the caller only sees the edits through
        ' this ByRef assignment, which is made only when the result is OK.
        If result = DialogResult.OK Then
            htOptions = m_htOptions
        End If
        Return result
    End Function

End Class
