' Settings dialog that shows connection options from a caller's hashtable, lets the user edit and
' test them, and hands the edited table back. ShowDataSetup stores the table and database handle,
' then opens the dialog modally. The Load handler copies each option into its control, filling
' some keys with defaults when they are missing. CreateOrLoadTestConnect then rebuilds the table
' from the controls and passes it, with the database handle, to a PremiSysDataManager. The test
' buttons repeat that rebuild before probing the connection, and OK rebuilds the table once more
' so the caller gets the final control values.
Imports Ralvaria.Utilities
Imports IDenticard.APIClient.Client6800
Imports System.ServiceModel
Imports IDenticard.APIClient.Common.Objects.PremiSys

Public Class frmPremiSysDataManager
    Dim m_htOptions As Hashtable
    Dim m_dbConn As Ralvaria.Utilities.cDb = Nothing
    Dim m_bLoadingForm As Boolean = True
    Dim m_PhotoLocation As String = ""
    Dim m_bEnableDebugLogging As Boolean = False
    Const DEFAULT_TIMEZONE As String = "Pacific Standard Time"
    Const DEFAULT_SERVER As String = "localhost"
    Const DEFAULT_SQL_PORT As String = "1433"
    Const DEFAULT_DATABASE As String = "PremiSys"
    Private _premiSysDM As PremiSysDataManager = Nothing
    Const DataManagerName = "Premisys Data Manager"

    Private Sub frmPremiSysDataManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try
            ''' Initialize the GUI based on the passed options

            cboTimezoneInfo.Items.Clear()
            ' The combo is filled with system time zone Ids so that the stored "timezoneinfo" text
            ' set below can match an entry.
            For Each tz As TimeZoneInfo In TimeZoneInfo.GetSystemTimeZones()
                cboTimezoneInfo.Items.Add(tz.Id)
            Next

            ' With no table passed in, none of the assignments below run and every control keeps
            ' its designer value, including the ones that would otherwise get a default.
            If Not m_htOptions Is Nothing Then
                If (m_htOptions.ContainsKey("server_ip")) Then
                    txtServerIP.Text = m_htOptions.Item("server_ip")
                Else
                    txtServerIP.Text = DEFAULT_SERVER
                End If

                If (m_htOptions.ContainsKey("query_port")) Then
                    txtQueryPort.Text = m_htOptions.Item("query_port")
                Else
                    txtQueryPort.Text = ""
                End If

                If (m_htOptions.ContainsKey("data_port")) Then
                    txtDataPort.Text = m_htOptions.Item("data_port")
                Else
                    txtDataPort.Text = ""
                End If

                If (m_htOptions.ContainsKey("transaction_port")) Then
                    txtTransactionPort.Text = m_htOptions.Item("transaction_port")
                Else
                    txtTransactionPort.Text = ""
                End If

                If (m_htOptions.ContainsKey("username")) Then
                    txtUserName.Text = m_htOptions.Item("username")
                Else
                    txtUserName.Text = ""
                End If

        If (m_htOptions.ContainsKey("password")) Then
          txtPassword.Text = m_htOptions.Item("password")
        Else
          txtPassword.Text = ""
        End If

        ' Missing keys get an empty string, except "dbport", "dbname", "server_ip" and
        ' "timezoneinfo", which fall back to the constants above.
        If (m_htOptions.ContainsKey("dbserver")) Then
          txtDbServer.Text = m_htOptions.Item("dbserver")
        Else
          txtDbServer.Text = ""
        End If

        If (m_htOptions.ContainsKey("dbport")) Then
          txtdbPort.Text = m_htOptions.Item("dbport")
        Else
          txtdbPort.Text = DEFAULT_SQL_PORT
        End If

        If (m_htOptions.ContainsKey("dbuser")) Then
          txtDbUser.Text = m_htOptions.Item("dbuser")
        Else
          txtDbUser.Text = ""
        End If

        If (m_htOptions.ContainsKey("dbpassword")) Then
          txtDbPassword.Text = m_htOptions.Item("dbpassword")
        Else
          txtDbPassword.Text = ""
        End If


        If (m_htOptions.ContainsKey("dbname")) Then
          txtDbName.Text = m_htOptions.Item("dbname")
        Else
          txtDbName.Text = DEFAULT_DATABASE
        End If

        If (m_htOptions.ContainsKey("enabledbconnection")) Then
                    ' The stored value is an Object and is converted to Boolean on assignment;
                    ' BuildOptionsHashTable stores it as the checkbox's Boolean.
                    chkEnableDBConnection.Checked = m_htOptions.Item("enabledbconnection")
                Else
                    chkEnableDBConnection.Checked = False
                End If

                If (m_htOptions.ContainsKey("timezoneinfo")) Then
                    cboTimezoneInfo.Text = m_htOptions.Item("timezoneinfo")
                Else
                    cboTimezoneInfo.Text = DEFAULT_TIMEZONE
                End If

                If (m_htOptions.ContainsKey("photolocation")) Then
                    txtPhotoLocation.Text = m_htOptions.Item("photolocation")
                Else
                    txtPhotoLocation.Text = ""
                End If

                If (m_htOptions.ContainsKey("enable_debug_log")) Then
                    ckhEnableDebugLog.Checked = m_htOptions.Item("enable_debug_log")
                Else
                    ckhEnableDebugLog.Checked = False
                End If

            End If

            ' After this call m_htOptions is a new table built from the controls. For example, a
            ' passed table without "dbport" comes back on OK with "dbport" = "1433".
            m_bLoadingForm = False
            CreateOrLoadTestConnect()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The label text is prefixed with the current time, so two identical messages can still be
    ''' told apart.
    ''' </summary>
    Private Sub ReportStatus(ByVal sStatus As String)
        lblStatus.Text = Now.ToLongTimeString & " : " & sStatus
        Dim cBack As Color = lblStatus.BackColor
        Dim fnt As Font = lblStatus.Font
        lblStatus.BackColor = Color.Cyan

        lblStatus.Font = New Font(fnt, FontStyle.Bold)
        ' Update paints the cyan bold state, which then shows for 200 ms while the UI thread is
        ' blocked; the restore below appears on the next repaint.
        Me.Update()
        Threading.Thread.Sleep(200)
        lblStatus.BackColor = cBack
        ' Only the bold font made above is disposed; the original font goes back to the label,
        ' which still uses it.
        Dim fntBold As Font = lblStatus.Font
        lblStatus.Font = fnt
        fntBold.Dispose()
    End Sub

    ''' <summary>
    ''' One manager is created per form and reused. The table must be rebuilt before SetSettings so
    ''' the manager gets the current control values and not those from form load.
    ''' </summary>
    Private Sub CreateOrLoadTestConnect()
        If _premiSysDM Is Nothing Then
            _premiSysDM = New PremiSysDataManager
        End If

        BuildOptionsHashTable()
        _premiSysDM.SetSettings(m_htOptions, m_dbConn)

    End Sub

    ''' <summary>
    ''' A new Hashtable is made on every call, so the caller's table object is never changed. All
    ''' fifteen keys are always written: checkbox options as Boolean and the rest as the control
    ''' text.
    ''' </summary>
    Private Sub BuildOptionsHashTable()
        m_htOptions = New Hashtable
        m_htOptions("server_ip") = txtServerIP.Text
        m_htOptions("query_port") = txtQueryPort.Text
        m_htOptions("data_port") = txtDataPort.Text
        m_htOptions("transaction_port") = txtTransactionPort.Text
        m_htOptions("username") = txtUserName.Text
        m_htOptions("password") = txtPassword.Text
        m_htOptions("dbserver") = txtDbServer.Text
        m_htOptions("dbport") = txtdbPort.Text
        m_htOptions("dbuser") = txtDbUser.Text
        m_htOptions("dbpassword") = txtDbPassword.Text
        m_htOptions("dbname") = txtDbName.Text
        m_htOptions("enabledbconnection") = chkEnableDBConnection.Checked
        m_htOptions("timezoneinfo") = cboTimezoneInfo.Text
        m_htOptions("photolocation") = txtPhotoLocation.Text
        m_htOptions("enable_debug_log") = ckhEnableDebugLog.Checked
    End Sub

    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click

        CreateOrLoadTestConnect()

        Dim sMsg = ""
        ' sMsg is given to the manager and is shown only when the status check returns False.
        If _premiSysDM.GetStatus(sMsg) Then
            ReportStatus("Connection Success!")
        Else
            ReportStatus("Connection Failure! " + vbCrLf + sMsg)
        End If

    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ''' Save GUI to option value
        BuildOptionsHashTable()

        ' Setting DialogResult closes the modal dialog, so ShowDialog in ShowDataSetup returns OK.
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Only the server field is reset; every other control keeps its current value.
    ''' </summary>
    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
        m_bLoadingForm = True
        txtServerIP.Text = DEFAULT_SERVER
        m_bLoadingForm = False

    End Sub


    ''' <summary>
    ''' Swaps in the form's own table through ByRef rather than editing the caller's table in place.
    ''' Form load already rebuilds that table; it is handed back only when the dialog returns OK,
    ''' so a cancelled dialog leaves the caller's table as passed in.
    ''' </summary>
    Public Function ShowDataSetup(ByRef htOptions As Hashtable, ByVal db As Ralvaria.Utilities.cDb) As DialogResult
        Dim drResult As DialogResult
        ' Both fields must be set before ShowDialog, because the Load handler reads them when the
        ' dialog opens.
        m_htOptions = htOptions
        m_dbConn = db
        drResult = Me.ShowDialog()
        If drResult = DialogResult.OK Then
            htOptions = m_htOptions
        End If
        Return drResult
    End Function

    Private Sub btnbrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click

        Dim fileBrowser = New FolderBrowserDialog()
        ' The photo path changes only when a folder is confirmed; cancelling leaves the existing
        ' text.
        If (fileBrowser.ShowDialog() = DialogResult.OK) Then
            txtPhotoLocation.Text = fileBrowser.SelectedPath
        End If

    End Sub

    Private Sub btnDbConnect_Click(sender As Object, e As EventArgs) Handles btnDbConnect.Click
        CreateOrLoadTestConnect()

        Dim sMsg = ""
        ' This runs the same settings refresh as the status test, then asks the manager for a
        ' database connection and reports its message on failure.
        If _premiSysDM.GetDBConnection(sMsg) Then
            ReportStatus("Database Connection Success!!")
        Else
            ReportStatus("Database Connection Failed : " & sMsg)
        End If
    End Sub

End Class
