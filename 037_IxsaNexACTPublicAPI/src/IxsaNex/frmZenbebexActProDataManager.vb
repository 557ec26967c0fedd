' Edits a settings Hashtable for the data manager in a modal dialog. ShowDataSetup stores the
' caller's table and database wrapper, then shows the form. Load fills the time-zone and zone
' lists, copies stored options into the controls (or defaults), then calls
' CreateOrLoadTestConnect, which rebuilds m_htOptions from the controls and hands it to the test
' object. The caller gets back whatever table m_htOptions holds when the dialog closes, whatever
' the result. m_dbConn must be set before the form loads because FillZones queries through it.
Imports IxsaNex.ACTPublicAPI
Imports Ralvaria.Utilities
Imports Ralvaria.Forms

Namespace Global.IxsaNex
Public Class frmZenbebexActProDataManager

    ''' <summary>
    ''' Holds the caller's options until Load finishes; after that it is always a table rebuilt from
    ''' the controls.
    ''' </summary>
    Private m_htOptions As Hashtable
    Private m_dbConn As cDb = Nothing
    Private m_bLoadingForm As Boolean = True
    ''' <summary>
    ''' Created on first use and then reused; its settings are replaced each time
    ''' CreateOrLoadTestConnect runs.
    ''' </summary>
    Private m_testZenbebexDM As ZenbebexActProDataManager

    Private Const DEFAULT_DOMAIN = "Domain"
    Private Const DATABASE_USER = "Administrator"
    Private Const DEFAULT_TIMEZONE = "Pacific Standard Time"
    Private Const DEFAULT_SERVER_IP = "localhost"
    Private Const DEFAULT_APISERVICE_PORT = "8004"

    Private Sub frmZenbebexActProDataManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Populate Timezone
        cboTimezoneInfo.Items.Clear()

        cboManualLoginZone.Items.Clear()
        cboManualLogoutZone.Items.Clear()

        ' Each system zone's Id is listed, so the stored timezoneinfo value is matched against
        ' these Ids.
        For Each tzi As TimeZoneInfo In TimeZoneInfo.GetSystemTimeZones()
            Me.cboTimezoneInfo.Items.Add(tzi.Id)
        Next

        ' Zones are loaded before the stored options are applied, so the login and logout combos
        ' already hold entries when SetComboEntry picks one.
        FillZones()

        ' Load options into form...
        If Me.m_htOptions IsNot Nothing Then
            If m_htOptions.ContainsKey("domain") Then
                txtDomain.Text = CType(m_htOptions.Item("domain"), String)
            Else
                txtDomain.Text = DEFAULT_DOMAIN
            End If

            If m_htOptions.ContainsKey("user") Then
                txtUserName.Text = CType(m_htOptions.Item("user"), String)
            Else
                txtUserName.Text = ""
            End If

            If m_htOptions.ContainsKey("password") Then
                txtPassword.Text = CStr(m_htOptions.Item("password"))
            Else
                txtPassword.Text = ""
            End If

            If m_htOptions.ContainsKey("dbuser") Then
                txtDBUserName.Text = CType(m_htOptions.Item("dbuser"), String)
            Else
                txtDBUserName.Text = DATABASE_USER
            End If

            If m_htOptions.ContainsKey("dbpassword") Then
                txtDBPassword.Text = CType(m_htOptions.Item("dbpassword"), String)
            Else
                txtDBPassword.Text = ""
            End If

            If m_htOptions.ContainsKey("activity_download_hours") Then
                nudActivityHrs.Text = CType(m_htOptions.Item("activity_download_hours"), String)
            Else
                nudActivityHrs.Text = "24"
            End If

            If m_htOptions.ContainsKey("timezoneinfo") Then
                cboTimezoneInfo.Text = CType(m_htOptions.Item("timezoneinfo"), String)
            Else
                cboTimezoneInfo.Text = DEFAULT_TIMEZONE
            End If

            If m_htOptions.ContainsKey("pagesize") Then
                nudPageSize.Value = CType(m_htOptions.Item("pagesize"), Decimal)
            Else
                nudPageSize.Value = 100
            End If

            If m_htOptions.ContainsKey("serverip") Then
                txtServerIP.Text = CType(m_htOptions.Item("serverip"), String)
            Else
                txtServerIP.Text = DEFAULT_SERVER_IP
            End If

            If m_htOptions.ContainsKey("serviceport") Then
                txtServicePort.Text = CType(m_htOptions.Item("serviceport"), String)
            Else
                txtServicePort.Text = DEFAULT_APISERVICE_PORT
            End If

            If m_htOptions.ContainsKey("manual_login_zone") Then

                ItemWithID.SetComboEntry(cboManualLoginZone, CInt(m_htOptions.Item("manual_login_zone")), False)

            Else

                ' -1 is passed when no zone was stored, the same value FillZones gives a row whose
                ' id is null.
                ItemWithID.SetComboEntry(cboManualLoginZone, -1, False)
            End If


            If m_htOptions.ContainsKey("manual_logout_zone") Then

                ItemWithID.SetComboEntry(cboManualLogoutZone, CInt(m_htOptions.Item("manual_logout_zone")), False)

            Else

                ItemWithID.SetComboEntry(cboManualLogoutZone, -1, False)
            End If

        End If

        ' Once the controls are filled the test object is set up, which also replaces m_htOptions
        ' with a new table built from the controls.
        m_bLoadingForm = False

        ' setup the test connection class
        CreateOrLoadTestConnect()
    End Sub

    Private Sub FillZones()

        Dim dbConn As Common.DbConnection = Nothing

        ' Soft-deleted zones are excluded by the deleted_at filter.
        Dim sSQL As String = "Select external_id, id, name , zone_outside FROM zones WHERE deleted_at IS NULL "

        ' A missing m_dbConn or a failed query is caught and logged, leaving both zone combos
        ' empty.
        Try
            dbConn = m_dbConn.CreateDbConnection("")
            dbConn.Open()

            Dim dt As DataTable = m_dbConn.GetDataTableBySQL(sSQL, dbConn, Nothing, "")

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows

                    Dim isOut As Boolean = modGeneral.NullToBoolean(row.Item("zone_outside"))
                    Dim name As String = modGeneral.NullToString(row.Item("name"), "")
                    Dim zoneID As Integer = modGeneral.NullToInteger(row.Item("id"), -1)

                    ' zone_outside splits the rows: true goes to the logout list, false or null to
                    ' the login list.
                    If isOut Then

                        cboManualLogoutZone.Items.Add(New ItemWithID(name, CStr(zoneID)))

                    Else

                        cboManualLoginZone.Items.Add(New ItemWithID(name, CStr(zoneID)))

                    End If
                Next

            End If

        Catch e As Exception
            Logging.DatabaseLogger.AddToDatabaseLog("Exception in fetching zones data : " + e.Message, Logging.LOG_TYPE.ERROR)
        Finally
            If dbConn IsNot Nothing Then
                dbConn.Close()
                dbConn.Dispose()
            End If
        End Try

    End Sub


    Private Sub ReportStatus(ByVal sStatus As String)
        Me.lblStatus.Text = DateAndTime.Now.ToLongTimeString() & " : " & sStatus
        ' flash the box so they know it's new.
        Dim bgCol As Color = lblStatus.BackColor
        Dim fnt As Drawing.Font = lblStatus.Font
        lblStatus.BackColor = Color.Cyan
        lblStatus.Font = New Drawing.Font(fnt, FontStyle.Bold)
        ' Update paints the cyan, bold state, then the UI thread is blocked for 200 ms before the
        ' original look is restored.
        Me.Update()
        System.Threading.Thread.Sleep(200)
        lblStatus.BackColor = bgCol
        ' Holds the bold font made above so it can be disposed once the original font is restored;
        ' the original is not disposed because the label uses it again.
        Dim fntBold As Drawing.Font = lblStatus.Font
        lblStatus.Font = fnt
        fntBold.Dispose()
    End Sub

    ''' <summary>
    ''' Options are rebuilt from the controls on every call, so a connection test uses the values
    ''' currently on screen, even unsaved ones.
    ''' </summary>
    Public Sub CreateOrLoadTestConnect()
        If Me.m_testZenbebexDM Is Nothing Then
            Me.m_testZenbebexDM = New ZenbebexActProDataManager
        End If

        BuildOptionsHashTable()

        Me.m_testZenbebexDM.SetSettings(Me.m_htOptions, m_dbConn)
    End Sub

    Private Sub BuildOptionsHashTable()
        ' A fresh table means any blank text field's key is absent. On the next load that field
        ' falls back to its default, for example a blank domain returns as "Domain".
        Me.m_htOptions = New Hashtable
        ' The emptiness check runs before trimming, so whitespace-only text passes and is stored
        ' as an empty string.
        If Not String.IsNullOrEmpty(txtDomain.Text) Then
            m_htOptions("domain") = txtDomain.Text.Trim()
        End If

        If Not String.IsNullOrEmpty(txtUserName.Text) Then
            m_htOptions("user") = txtUserName.Text.Trim
        End If

        If Not String.IsNullOrEmpty(txtPassword.Text) Then
            m_htOptions("password") = txtPassword.Text.Trim
        End If

        If Not String.IsNullOrEmpty(txtDBUserName.Text) Then
            m_htOptions("dbuser") = txtDBUserName.Text.Trim()
        End If

        If Not String.IsNullOrEmpty(txtDBPassword.Text) Then
            m_htOptions("dbpassword") = txtDBPassword.Text.Trim()
        End If

        ' These three are always written, even when empty, so Load never falls back to its
        ' defaults for them after a save.
        m_htOptions("activity_download_hours") = nudActivityHrs.Text
        m_htOptions("timezoneinfo") = cboTimezoneInfo.Text
        m_htOptions("pagesize") = nudPageSize.Value

        If Not String.IsNullOrEmpty(txtServerIP.Text) Then
            m_htOptions("serverip") = txtServerIP.Text.Trim
        End If

        If Not String.IsNullOrEmpty(txtServicePort.Text) Then
            m_htOptions("serviceport") = txtServicePort.Text.Trim
        End If

        m_htOptions("manual_login_zone") = ItemWithID.GetComboIDValue(cboManualLoginZone, Nothing)
        ' The name key is written only when an item is selected, while the id key is always
        ' written.
        If cboManualLoginZone.SelectedItem IsNot Nothing Then
            m_htOptions("manual_login_zone_name") = cboManualLoginZone.SelectedItem.ToString
        End If

        m_htOptions("manual_logout_zone") = ItemWithID.GetComboIDValue(cboManualLogoutZone, Nothing)

        If cboManualLogoutZone.SelectedItem IsNot Nothing Then
            m_htOptions("manual_logout_zone_name") = cboManualLogoutZone.SelectedItem.ToString
        End If

    End Sub

    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
        Me.CreateOrLoadTestConnect()
        Dim status As String = ""
        ' Both outcomes show the text left in status after the call, on a new line under the
        ' result.
        If m_testZenbebexDM.GetStatus(status) Then
            ReportStatus("Connection Success!" & vbCrLf & status)
        Else
            ReportStatus("Connection Failure! " & vbCrLf & status)
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' The table is rebuilt before setting DialogResult, which closes the modal dialog, so the
        ' caller receives the final control values.
        BuildOptionsHashTable()
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Only the domain and database user fields are reset; every other field keeps its current
    ''' value.
    ''' </summary>
    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
        Me.m_bLoadingForm = True
        txtDomain.Text = DEFAULT_DOMAIN
        txtDBUserName.Text = DATABASE_USER
        Me.m_bLoadingForm = False
    End Sub

    Public Function ShowDataSetup(ByRef htOptions As Hashtable, db As cDb) As DialogResult
        ' htOptions may be empty which would mean we use defaults
        Me.m_htOptions = htOptions
        m_dbConn = db

        ' Because Load always rebuilds m_htOptions, the table returned through the ByRef argument
        ' is a new instance rather than the one passed in, even when the dialog is cancelled.
        Dim ret = Me.ShowDialog()
        htOptions = Me.m_htOptions

        Return ret

    End Function

End Class
End Namespace
