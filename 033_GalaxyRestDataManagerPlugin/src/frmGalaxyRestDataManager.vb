' Modal settings dialog for the Galaxy REST data manager. ShowGalaxyRestDataSetup hands in an
' options Hashtable and a database connection, and the Load handler copies each option into a
' control, falling back to defaults. Every later action rebuilds the table from the controls. A
' single GalaxyRestDataManager is created lazily and given the rebuilt options before each
' connection test, so a test uses what is on screen. The user-field mapping control is filled from
' the saved mapping, the server's user columns, the UserData fields and the database UDFs, and on
' OK the rebuilt table replaces the caller's reference.
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Public Class frmGalaxyRestDataManager

    ''' <summary>
    ''' Holds the caller's table only while Load reads it. From the first CreateOrLoadTestConnect
    ''' on, it is a new table rebuilt from the controls, so the caller's original is never written
    ''' to.
    ''' </summary>
    Private m_htOptions As Hashtable
    ''' <summary>
    ''' May be Nothing. In that case no UDFs are read, and the data manager is handed Nothing as its
    ''' connection.
    ''' </summary>
    Private m_dbConn As cDb = Nothing
    Private m_bLoadingForm As Boolean = True
    ''' <summary>
    ''' Font owned by this form for txtResult. SetResultFontStyle disposes the previous one each
    ''' time it is replaced.
    ''' </summary>
    Private m_fntResult As Font = Nothing

    ''' <summary>
    ''' Created on first use and then reused, with its settings replaced on every
    ''' CreateOrLoadTestConnect.
    ''' </summary>
    Private _galaxyRestDM As GalaxyRestDataManager = Nothing

    Private Const DEFAULT_SAMPLE_NAME As String = "Galaxy Rest Data Manager"
    Private Const DEFAULT_GALAXY_REST_SERVER_URL As String = "localhost"
    Private Const DEFAULT_GALAXY_REST_SERVER_PORT As String = "8000"
    Private Const DEFAULT_GALAXY_REST_USER_NAME As String = "master"
    Private Const DEFAULT_GALAXY_REST_PASSWORD As String = "master12"
    Private Const DEFAULT_API_QUERY_SIZE As Integer = 500
    Private Const DEFAULT_API_DELAY As Integer = 10

    Private Sub frmGalaxyRestDataManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try
            'Load the Time Zones
            cboTimezoneInfo.Items.Clear()
            ' The combo lists only time zone ids. The saved id is later written as plain text, so
            ' an id not in this list still shows.
            For Each oTz As TimeZoneInfo In TimeZoneInfo.GetSystemTimeZones()
                cboTimezoneInfo.Items.Add(oTz.Id)
            Next
            'We will get the list of UDFs
            Dim udfs As New List(Of UDFData)
            ' Without a connection, udfs stays empty and the mapping control receives no UDFs.
            If (m_dbConn IsNot Nothing) Then
                Dim sQry As String = "SELECT * FROM udfs WHERE deleted_at IS NULL"
                Dim dtUdfs As DataTable = m_dbConn.GetDataTableBySQL(sQry)
                If (dtUdfs IsNot Nothing) Then
                    For Each dr As DataRow In dtUdfs.Rows
                        udfs.Add(New UDFData(dr))
                    Next
                End If
            End If

            'Lists tab
            Dim htUFEUserMapping As New Hashtable

            ' When no table was passed, the controls keep their designer values and the user-field
            ' mapping starts empty.
            If (m_htOptions IsNot Nothing) Then
                'Static options
                If (m_htOptions.ContainsKey("server_ip")) Then
                    ' There is no else branch here or for user name and password, so a missing key
                    ' leaves the current text. This is how the Defaults button keeps these three
                    ' fields.
                    txtServerIP.Text = CStr(m_htOptions("server_ip"))
                End If

                If (m_htOptions.ContainsKey("server_port")) Then
                    txtServerPort.Text = CStr(m_htOptions("server_port"))
                Else
                    txtServerPort.Text = DEFAULT_GALAXY_REST_SERVER_PORT
                End If
                If (m_htOptions.ContainsKey("user_name")) Then
                    txtUserName.Text = CStr(m_htOptions("user_name"))
                End If

                If (m_htOptions.ContainsKey("password")) Then
                    txtPassword.Text = CStr(m_htOptions("password"))
                End If

                If (m_htOptions.ContainsKey("verbose_api_data")) Then
                    ' CBool on the stored value throws if it cannot convert. The Catch below then
                    ' skips every later option and the mapping load.
                    chkVerboseLog.Checked = CBool(m_htOptions("verbose_api_data"))
                Else
                    chkVerboseLog.Checked = False
                End If

                If (m_htOptions.ContainsKey("validate_ssl")) Then
                    chkValidateCert.Checked = CBool(m_htOptions("validate_ssl"))
                Else
                    chkValidateCert.Checked = False
                End If

                If (m_htOptions.ContainsKey("use_ssl")) Then
                    chkUseSSL.Checked = CBool(m_htOptions("use_ssl"))
                Else
                    chkUseSSL.Checked = False
                End If

                If (m_htOptions.ContainsKey("download_pictures")) Then
                    chkDownloadPictures.Checked = CBool(m_htOptions("download_pictures"))
                Else
                    chkDownloadPictures.Checked = True
                End If

                If (m_htOptions.ContainsKey("create_doors")) Then
                    chkCreateDoors.Checked = CBool(m_htOptions("create_doors"))
                Else
                    chkCreateDoors.Checked = False
                End If

                If (m_htOptions.ContainsKey("pull_companies")) Then
                    chkPullCompanies.Checked = CBool(m_htOptions("pull_companies"))
                Else
                    chkPullCompanies.Checked = False
                End If

                If (m_htOptions.ContainsKey("api_query_size")) Then
                    ' A stored value outside 0..999999999 (0..1000 for the delay below) is
                    ' brought into the control's range, so the rest of the load still runs.
                    nudApiQuerySize.Value = Math.Min(Math.Max(CDec(m_htOptions("api_query_size")), nudApiQuerySize.Minimum), nudApiQuerySize.Maximum)
                Else
                    nudApiQuerySize.Value = 500
                End If

                If (m_htOptions.ContainsKey("api_delay")) Then
                    nudApiDelay.Value = Math.Min(Math.Max(CDec(m_htOptions("api_delay")), nudApiDelay.Minimum), nudApiDelay.Maximum)
                Else
                    nudApiDelay.Value = 10
                End If
                If (m_htOptions.ContainsKey("user_custom_fields")) Then
                    ' A value of any other type leaves htUFEUserMapping as the empty table created
                    ' above.
                    If (TypeOf m_htOptions("user_custom_fields") Is Hashtable) Then
                        htUFEUserMapping = CType(m_htOptions("user_custom_fields"), Hashtable)
                    End If
                Else
                    htUFEUserMapping = New Hashtable
                End If

                If (m_htOptions.ContainsKey("compare_user_end_dates")) Then
                    chkCompareAndSetUserEndDate.Checked = CBool(m_htOptions("compare_user_end_dates"))
                Else
                    chkCompareAndSetUserEndDate.Checked = False
                End If

                If (m_htOptions.ContainsKey("ignore_badge_invalidation")) Then
                    chkIgnoreBadgeInvalidation.Checked = CBool(m_htOptions("ignore_badge_invalidation"))
                Else
                    chkIgnoreBadgeInvalidation.Checked = False
                End If

                If (m_htOptions.ContainsKey("use_enable_cardholder_api")) Then
                    chkUseEnableCardholderApi.Checked = CBool(m_htOptions("use_enable_cardholder_api"))
                Else
                    chkUseEnableCardholderApi.Checked = False
                End If


                If (m_htOptions.ContainsKey("timezoneinfo")) Then
                    cboTimezoneInfo.Text = CStr(m_htOptions("timezoneinfo"))
                Else
                    cboTimezoneInfo.Text = TimeZoneInfo.Local.Id
                End If

            Else
                htUFEUserMapping = New Hashtable
            End If
            m_bLoadingForm = False

            ' This rebuilds m_htOptions from the controls, which is why the saved mapping had to
            ' be copied into htUFEUserMapping first. The rebuilt table takes the mapping control's
            ' contents before the next line fills it.
            CreateOrLoadTestConnect()
            'Now load up the custom field mappings
            Dim lsUserColumns As List(Of String) = _galaxyRestDM.GetTableDataFields(modDataManagerEnums.LISTS.USERS)
            ' Merges the saved mapping with the server's user columns, the UserData fields and the
            ' database UDFs.
            ctlCustomUserFields.LoadDictionaryOfCustomFields(htUFEUserMapping, lsUserColumns, DataManagerBase.modDataManagerTypeHelper.GetFieldsForDataType(GetType(UserData), True, True), udfs)

        Catch ex As Exception
            ' Logged as information only. Controls set before the failing step keep their new
            ' values.
            DatabaseLogger.AddToDatabaseLog("Error in loading settings form : " + ex.Message, LOG_TYPE.INFORMATION, LOG_SOURCE.DATA_MANAGER)
        End Try

    End Sub

    Private Sub ReportStatus(ByVal sStatus As String, ByVal bStstus As Boolean)
        ' Prefixes the current time in long format, for example "3:04:05 PM : Connection
        ' Success!".
        txtResult.Text = Now.ToLongTimeString() & " : " & sStatus

        If (bStstus) Then
            txtResult.BackColor = Color.Cyan
            txtResult.ForeColor = Color.Black
            SetResultFontStyle(FontStyle.Bold)
        Else
            ' Color.Empty returns the back colour to the control's default after a success turned
            ' it cyan.
            txtResult.BackColor = Color.Empty
            txtResult.ForeColor = Color.Red
            SetResultFontStyle(FontStyle.Regular)
        End If
    End Sub

    Private Sub SetResultFontStyle(ByVal style As FontStyle)
        Dim fntOld As Font = m_fntResult
        ' The new font is assigned before the old one is disposed, so txtResult never points at a
        ' disposed font.
        m_fntResult = New Font(txtResult.Font.FontFamily, txtResult.Font.Size, style)
        txtResult.Font = m_fntResult
        If (fntOld IsNot Nothing) Then fntOld.Dispose()
    End Sub

    Private Sub CreateOrLoadTestConnect()
        If (_galaxyRestDM Is Nothing) Then _galaxyRestDM = New GalaxyRestDataManager

        BuildOptionsHashTable()

        ' Hands the freshly rebuilt options and the connection to the data manager before any call
        ' that uses them.
        _galaxyRestDM.SetSettings(m_htOptions, m_dbConn)
    End Sub

    Private Sub BuildOptionsHashTable()
        ' The table is replaced, not cleared, so the Hashtable the caller passed in keeps its
        ' original contents.
        m_htOptions = New Hashtable

        m_htOptions("server_ip") = txtServerIP.Text
        m_htOptions("server_port") = txtServerPort.Text
        m_htOptions("user_name") = txtUserName.Text
        m_htOptions("password") = txtPassword.Text
        m_htOptions("verbose_api_data") = chkVerboseLog.Checked
        m_htOptions("use_ssl") = chkUseSSL.Checked
        m_htOptions("validate_ssl") = chkValidateCert.Checked
        m_htOptions("download_pictures") = chkDownloadPictures.Checked
        m_htOptions("create_doors") = chkCreateDoors.Checked
        m_htOptions("pull_companies") = chkPullCompanies.Checked
        ' Stored as the Decimal from NumericUpDown.Value. Load reads it back with CDec and clamps
        ' it to the control's range.
        m_htOptions("api_query_size") = nudApiQuerySize.Value
        m_htOptions("api_delay") = nudApiDelay.Value
        ' Whatever mapping the control holds at this moment. During Load that is before the saved
        ' mapping is loaded into it.
        m_htOptions("user_custom_fields") = ctlCustomUserFields.GetDictionaryOfCustomFields
        m_htOptions("compare_user_end_dates") = chkCompareAndSetUserEndDate.Checked
        m_htOptions("ignore_badge_invalidation") = chkIgnoreBadgeInvalidation.Checked
        m_htOptions("use_enable_cardholder_api") = chkUseEnableCardholderApi.Checked
        m_htOptions("timezoneinfo") = cboTimezoneInfo.Text
    End Sub

    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click

        ' Pushes the current on-screen values into the data manager, so the test never uses stale
        ' settings.
        CreateOrLoadTestConnect()
        Dim sError As String = ""
        ' this code validates the user name and password. that only
        If CheckUsernameAndPassword() Then
            ' On success, the mapping control is reloaded with the server's current user columns
            ' while keeping its existing mapping. Nothing is passed for UDFs. On failure, sError
            ' is appended to the message.
            If _galaxyRestDM.GetStatus(sError) Then
                ReportStatus("Connection Success!", True)
                'We need to get the table headers and display on the management screen..
                ctlCustomUserFields.LoadDictionaryOfCustomFields(ctlCustomUserFields.GetDictionaryOfCustomFields(), _galaxyRestDM.GetTableDataFields(modDataManagerEnums.LISTS.USERS), DataManagerBase.modDataManagerTypeHelper.GetFieldsForDataType(GetType(UserData), True, True), Nothing)
            Else
                ReportStatus("Connection Failure! " & vbNewLine & sError, False)
            End If
        End If

    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Rebuilds the table so the caller receives the edited values. Setting DialogResult closes
        ' the modal dialog.
        BuildOptionsHashTable()
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
        'Get rid of existing ones and load the form again
        m_bLoadingForm = True
        ' With an empty table, each ContainsKey check fails, so defaults apply. The user-field
        ' mapping is emptied, the time zone becomes the local one, and server IP, user name and
        ' password keep their text.
        m_htOptions = New Hashtable
        frmGalaxyRestDataManager_Load(sender, e)
        m_bLoadingForm = False
    End Sub

    Private Function CheckUsernameAndPassword() As Boolean
        Dim loginValidation As Boolean = False
        ' Only empty strings are rejected, so a value of spaces passes. The prompt is written
        ' straight to txtResult, so the colours and font from the last ReportStatus remain.
        If (txtUserName.Text = "") Then
            txtResult.Text = "Please enter username"
        ElseIf (txtPassword.Text = "") Then
            txtResult.Text = "Please enter password"
        Else
            loginValidation = True
        End If
        Return loginValidation
    End Function

    ''' <summary>
    ''' ByRef lets an accepted dialog hand back the rebuilt table in place of the one passed in.
    ''' </summary>
    Public Function ShowGalaxyRestDataSetup(ByRef htOptions As Hashtable, ByVal db As cDb) As DialogResult
        m_htOptions = htOptions
        m_dbConn = db
        ' Blocks until the dialog closes. The Load handler runs during this call, after both
        ' fields above are set.
        Dim dlgResult As DialogResult = Me.ShowDialog()
        ' htOptions is assigned only when the dialog is accepted.
        If (dlgResult = Windows.Forms.DialogResult.OK) Then htOptions = m_htOptions
        Return dlgResult
    End Function

    Private Sub chkDownloadPictures_CheckedChanged(sender As Object, e As EventArgs) Handles chkDownloadPictures.CheckedChanged

    End Sub
End Class
