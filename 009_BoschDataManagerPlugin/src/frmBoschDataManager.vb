''' <summary>
''' Edits a Hashtable of connection and event options for a BoschDataManager and returns it to the
''' caller. ShowBoschDataSetup keeps the caller's table and database connection while the modal
''' dialog runs. Load copies stored values into the controls. BuildOptionsHashTable copies the
''' controls back into that same table at load, at each test button and at the Close button.
''' CreateOrLoadTestConnect then passes the table to one reused test instance, so every test sees
''' the current control values.
''' </summary>
Public Class frmBoschDataManager
    Private m_htOptions As Hashtable
    Private m_dbConnInternal As Ralvaria.Utilities.cDb = Nothing
    Private m_TestBosch As BoschDataManager
    Private m_bLoading As Boolean = False
    Private m_bIdChanged As Boolean = False

    Public Function ShowBoschDataSetup(ByRef htOptions As Hashtable, db As Ralvaria.Utilities.cDb) As DialogResult
        m_htOptions = htOptions
        m_dbConnInternal = db
        Dim result = Me.ShowDialog()
        ' Writing back matters when the caller passed Nothing, because Load then made a new table
        ' that only reaches the caller through this ByRef assignment.
        htOptions = m_htOptions
        Return result
    End Function

    Private Sub frmBoschDataManager_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' The result is forced to OK on every close, but only the Close button rebuilds the table
        ' first; closing any other way leaves the values from the last load or test.
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub frmBoschDataManager_Load(sender As Object, e As EventArgs) Handles Me.Load
        m_bLoading = True

        If m_htOptions Is Nothing Then
            m_htOptions = New Hashtable
        End If

        If m_htOptions.Contains("server") Then
            txtServer.Text = m_htOptions("server")
        End If

        If m_htOptions.Contains("username") Then
            txtUsername.Text = m_htOptions("username")
        End If

        If m_htOptions.Contains("password") Then
            txtPassword.Text = m_htOptions("password")
        End If

        If m_htOptions.ContainsKey("send_activities_over_database") Then
            ' Hashtable values are Object, so stored Booleans and strings reach the controls
            ' through Visual Basic's late-bound conversion.
            chkSendActivitiesOverDatabase.Checked = m_htOptions("send_activities_over_database")
        End If

        If m_htOptions.ContainsKey("trim_card") Then
            chkTrimCard.Checked = m_htOptions("trim_card")
        End If


        If m_htOptions.ContainsKey("use_card_code") Then
            chkUseCardCode.Checked = m_htOptions("use_card_code")
        End If

        If m_htOptions.ContainsKey("timestamp_format") Then
            txtTimestampFormat.Text = m_htOptions("timestamp_format")
        End If

        If m_htOptions.ContainsKey("picture_url") Then
            txtPictureURL.Text = m_htOptions("picture_url")
        End If

        If m_htOptions.Contains("DbConnectionString") Then
            txtDbConnectionString.Text = m_htOptions("DbConnectionString")
        End If

        If m_htOptions.Contains("ConnStringPassword") Then
            txtConnStrPassword.Text = m_htOptions("ConnStringPassword")
        End If

        If m_htOptions.Contains("last_event") Then
            txtLastEvent.Text = m_htOptions("last_event")
        End If

        If m_htOptions.Contains("my_ip") Then
            txtMyIP.Text = m_htOptions("my_ip")
        End If

        If m_htOptions.Contains("muster_reader_identifier") Then
            txtMusterReaderIdentifier.Text = m_htOptions("muster_reader_identifier")
        End If

        If m_htOptions.ContainsKey("event_port") Then
            txtEventPort.Text = m_htOptions("event_port")
        Else
            ' With no stored port the box shows 1235, which the build at the end of Load stores as
            ' the Integer 1235.
            txtEventPort.Text = "1235"
        End If

        If m_htOptions.Contains("muster_reader_identifier_starts_with") Then
            chkMusterIdentifierStartsWith.Checked = m_htOptions("muster_reader_identifier_starts_with")
        End If

        If m_htOptions.Contains("mt_events") Then
            chkMultiThreadedEvents.Checked = m_htOptions("mt_events")
        End If

        ' Building here means the table holds every control-backed key right after Load, except
        ' last_event, even if the caller's table was empty.
        CreateOrLoadTestConnect()
        m_bLoading = False
    End Sub


    Private Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click
        CreateOrLoadTestConnect()

        Dim sResult As String = ""
        ' On failure the message shown comes from whatever sResult holds after the call.
        If m_TestBosch.GetStatus(sResult) Then
            ' Success
            txtResult.Text = "Success"
        Else
            ' Failure
            txtResult.Text = "Failed to connect: " & vbNewLine & sResult
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        BuildOptionsHashTable()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub


    Private Sub CreateOrLoadTestConnect()
        ' One instance is created on first use and kept, so later tests only refresh its settings.
        If m_TestBosch Is Nothing Then
            m_TestBosch = New BoschDataManager()
        End If

        SaveSettings()
    End Sub

    Private Sub SaveSettings()
        BuildOptionsHashTable()
        ' The instance always receives this same table object and the connection given to
        ' ShowBoschDataSetup.
        m_TestBosch.SetSettings(m_htOptions, m_dbConnInternal)
    End Sub


    Private Sub BuildOptionsHashTable()
        If m_htOptions Is Nothing Then
            m_htOptions = New Hashtable
        End If

        m_htOptions("DbConnectionString") = txtDbConnectionString.Text
        m_htOptions("ConnStringPassword") = txtConnStrPassword.Text

        m_htOptions("server") = txtServer.Text
        m_htOptions("username") = txtUsername.Text
        m_htOptions("password") = txtPassword.Text
        m_htOptions("send_activities_over_database") = chkSendActivitiesOverDatabase.Checked
        m_htOptions("trim_card") = chkTrimCard.Checked
        m_htOptions("use_card_code") = chkUseCardCode.Checked
        m_htOptions("timestamp_format") = txtTimestampFormat.Text
        m_htOptions("picture_url") = txtPictureURL.Text
        ' Empty or non-numeric port text keeps the stored port, and every load, test and close goes
        ' through here.
        Try
            ' CInt accepts numeric text such as "8080" and rounds decimals, so "12.7" is stored as
            ' 13.
            m_htOptions("event_port") = CInt(txtEventPort.Text)
        Catch ex As InvalidCastException
        Catch ex As OverflowException
        End Try

        ' last_event is written only after the update button was pressed. Typing into txtLastEvent
        ' alone never changes the stored value. Clearing the flag stops later builds from writing
        ' it again.
        If m_bIdChanged Then
            m_htOptions("last_event") = txtLastEvent.Text
            m_bIdChanged = False
        End If
        m_htOptions("my_ip") = txtMyIP.Text
        m_htOptions("muster_reader_identifier") = txtMusterReaderIdentifier.Text
        m_htOptions("muster_reader_identifier_starts_with") = chkMusterIdentifierStartsWith.Checked
        m_htOptions("mt_events") = chkMultiThreadedEvents.Checked
    End Sub


    Private Sub btnUseDbConn_Click(sender As Object, e As EventArgs) Handles btnUseDbConn.Click
        CreateOrLoadTestConnect()

        Dim sResult As String = ""
        ' This uses TestBoschConnection rather than GetStatus, with the same result display.
        If m_TestBosch.TestBoschConnection(sResult) Then
            ' Success
            txtResult.Text = "Success"
        Else
            ' Failure
            txtResult.Text = "Failed to connect: " & vbNewLine & sResult
        End If
    End Sub

    Private Sub chkSendActivitiesOverDatabase_CheckedChanged(sender As Object, e As EventArgs) Handles chkSendActivitiesOverDatabase.CheckedChanged
    End Sub

    Private Sub btnUpdateCurrentEventID_Click(sender As Object, e As EventArgs) Handles btnUpdateCurrentEventID.Click
        ' The copied ID is stored at the next build, which happens at any test or at the Close
        ' button.
        txtLastEvent.Text = txtStartingEvent.Text
        m_bIdChanged = True
    End Sub
End Class
