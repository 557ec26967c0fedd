Imports Ralvaria.Utilities

''' <summary>
''' Modal settings dialog. It edits the caller's options table in place and can push the current
''' values to a test instance to check the API and database connections.
''' </summary>
Public Class frmBosch5DataManager
    Private m_htOptions As Hashtable
    Private m_dbConnInternal As cDb = Nothing
    Private m_TestBosch As Bosch5DataManager
    Private m_bLoading As Boolean = False
    Private m_bIdChanged As Boolean = False

    ''' <summary>
    ''' The caller's table is held by reference, so edits, including those made by the test buttons,
    ''' land in it directly. If the caller passes Nothing, a new table is built and handed back
    ''' through the ByRef argument.
    ''' </summary>
    Public Function ShowBoschDataSetup(ByRef htOptions As Hashtable, db As cDb) As DialogResult
        m_htOptions = htOptions
        m_dbConnInternal = db
        ShowBoschDataSetup = Me.ShowDialog()
        htOptions = m_htOptions
    End Function

    ''' <summary>
    ''' The dialog result is OK on every close path, not only the Close button.
    ''' </summary>
    Private Sub frmBosch5DataManager_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
    Private Sub frmBosch5DataManager_Load(sender As Object, e As EventArgs) Handles Me.Load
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

        If m_htOptions.ContainsKey("trim_card") Then
            chkTrimCard.Checked = CBool(m_htOptions("trim_card"))
        End If

        If m_htOptions.ContainsKey("use_card_code") Then
            chkUseCardCode.Checked = CBool(m_htOptions("use_card_code"))
        End If

        If m_htOptions.Contains("ACEDbConnectionString") Then
            txtACEDbConnectionString.Text = m_htOptions("ACEDbConnectionString")
        End If

        If m_htOptions.Contains("ACEDbConnStringPassword") Then
            txtACEDbConnStrPassword.Text = m_htOptions("ACEDbConnStringPassword")
        End If

        If m_htOptions.Contains("EventLogDbConnectionString") Then
            txtEventLogDbConnectionString.Text = m_htOptions("EventLogDbConnectionString")
        End If

        If m_htOptions.Contains("EventLogDbConnStringPassword") Then
            txtEventLogDbConnStrPassword.Text = m_htOptions("EventLogDbConnStringPassword")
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

        ' Port 1235 is used when the key is absent. The designer default matches it.
        If m_htOptions.ContainsKey("event_port") Then
            txtEventPort.Text = m_htOptions("event_port")
        Else
            txtEventPort.Text = "1235"
        End If

        If m_htOptions.Contains("muster_reader_identifier_starts_with") Then
            chkMusterIdentifierStartsWith.Checked = m_htOptions("muster_reader_identifier_starts_with")
        End If

        If m_htOptions.Contains("mt_events") Then
            chkMultiThreadedEvents.Checked = m_htOptions("mt_events")
        End If

        If m_htOptions.Contains("download_pictures") Then
            chkDownloadPictures.Checked = m_htOptions("download_pictures")
        End If

        ' Stored values must lie within the control's range (0 to 1000 here, 0 to 24 below), or
        ' setting Value throws.
        If m_htOptions.Contains("pictures_page_size") Then
            nudPicturesPageSize.Value = m_htOptions("pictures_page_size")
        Else
            nudPicturesPageSize.Value = 1000
        End If

        If m_htOptions.Contains("min_hours_occupancy") Then
            nudMinHoursOccupancy.Value = m_htOptions("min_hours_occupancy")
        Else
            nudMinHoursOccupancy.Value = 0
        End If

        m_bLoading = False
    End Sub

    Private Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click
        CreateOrLoadTestConnect()

        Dim sErrMsg As String = ""
        If m_TestBosch.GetStatus(sErrMsg) Then
            txtResult.Text = "API Successfully Connected!"
        Else
            txtResult.Text = "Failed to connect: " & vbCrLf & sErrMsg
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.BuildOptionsHashTable()

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
    ''' <summary>
    ''' One tester is created and reused. Settings are pushed before every test, so edits made since
    ''' the last test apply.
    ''' </summary>
    Private Sub CreateOrLoadTestConnect()
        If m_TestBosch Is Nothing Then
            m_TestBosch = New Bosch5DataManager
        End If

        SaveSettings()
    End Sub

    Private Sub SaveSettings()
        ' The tester receives this same table, not a copy made here.
        BuildOptionsHashTable()

        m_TestBosch.SetSettings(m_htOptions, m_dbConnInternal)
    End Sub

    Private Sub BuildOptionsHashTable()
        If m_htOptions Is Nothing Then
            m_htOptions = New Hashtable
        End If

        m_htOptions("ACEDbConnectionString") = txtACEDbConnectionString.Text
        m_htOptions("ACEDbConnStringPassword") = txtACEDbConnStrPassword.Text
        m_htOptions("EventLogDbConnectionString") = txtEventLogDbConnectionString.Text
        m_htOptions("EventLogDbConnStringPassword") = txtEventLogDbConnStrPassword.Text
        m_htOptions("server") = txtServer.Text
        m_htOptions("username") = txtUsername.Text
        m_htOptions("password") = txtPassword.Text
        m_htOptions("trim_card") = chkTrimCard.Checked
        m_htOptions("use_card_code") = chkUseCardCode.Checked
        ' Empty or non-numeric port text keeps the stored port.
        Try
            m_htOptions("event_port") = CInt(txtEventPort.Text)
        Catch ex As InvalidCastException
        Catch ex As OverflowException
        End Try

        'if we are actively changing the last id, then update the hash table
        If m_bIdChanged Then
            m_htOptions("last_event") = txtLastEvent.Text
            ' The flag is cleared so only the first build after a click writes the new ID.
            m_bIdChanged = False
        End If


        m_htOptions("my_ip") = txtMyIP.Text
        m_htOptions("muster_reader_identifier") = txtMusterReaderIdentifier.Text
        m_htOptions("muster_reader_identifier_starts_with") = chkMusterIdentifierStartsWith.Checked
        m_htOptions("mt_events") = chkMultiThreadedEvents.Checked
        m_htOptions("download_pictures") = chkDownloadPictures.Checked
        ' NumericUpDown.Value is a Decimal, so these two options are stored as Decimal, not
        ' Integer.
        m_htOptions("pictures_page_size") = nudPicturesPageSize.Value
        m_htOptions("min_hours_occupancy") = nudMinHoursOccupancy.Value
    End Sub

    Private Sub btnTestACEDB_Click(sender As Object, e As EventArgs) Handles btnTestACEDb.Click
        CreateOrLoadTestConnect()

        Dim sErrMsg As String = ""

        txtResult.Text = "Attempting to connect to ACE DB..."
        If m_TestBosch.TestBoschACEConnection(sErrMsg) Then
            txtResult.Text = "Successfully connected to ACEDB!"
        Else
            txtResult.Text = sErrMsg
        End If
    End Sub

    Private Sub chkSendActivitiesOverDatabase_CheckedChanged(sender As Object, e As EventArgs)

    End Sub

    Private Sub btnUpdateCurrentEventID_Click(sender As Object, e As EventArgs) Handles btnUpdateCurrentEventID.Click
        ' This takes effect only at the next options build, through m_bIdChanged.
        txtLastEvent.Text = txtStartingEvent.Text
        m_bIdChanged = True
    End Sub


    Private Sub btnTestBothDBs_Click(sender As Object, e As EventArgs) Handles btnTestBothDBs.Click
        CreateOrLoadTestConnect()

        Dim sErrMsg As String = ""

        txtResult.Text = "Attempting to connect to Bosch DB..."
        If m_TestBosch.CheckBoschDB(sErrMsg) Then
            txtResult.Text = "Successfully connected to Bosch DB!"
        Else
            txtResult.Text = sErrMsg
        End If
    End Sub

    Private Sub btnTestEventLogDB_Click(sender As Object, e As EventArgs) Handles btnTestEventLogDB.Click
        CreateOrLoadTestConnect()

        Dim sErrMsg As String = ""

        txtResult.Text = "Attempting to connect to EventLog DB..."
        If m_TestBosch.TestBoschEventLogConnection(sErrMsg) Then
            txtResult.Text = "Successfully connected to EventLog!"
        Else
            txtResult.Text = sErrMsg
        End If
    End Sub
End Class
