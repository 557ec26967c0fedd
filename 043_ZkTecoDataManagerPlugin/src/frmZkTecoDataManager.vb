' Edits a data manager's option table through a modal dialog. ShowDataSetup stores the caller's
' Hashtable and database handle. Load then copies each known key into its control, using a default
' when the key is missing, fills the area list from the data manager and reselects the stored
' area. It then rebuilds the table from the controls so the data manager holds the settings on
' screen. Both test buttons rebuild the table the same way before querying the data manager, OK
' rebuilds it once more for ShowDataSetup to hand back, and Defaults empties the table and reruns
' Load.
Imports Ralvaria.Utilities
Imports DataManagerBase
Imports Ralvaria.Forms

Public Class frmZkTecoDataManager


    ''' <summary>
    ''' Option table shared by every method here. It starts as the caller's table, and
    ''' BuildOptionsHashTable replaces it with a new table built from the controls; the keys written
    ''' there are the keys Load reads back.
    ''' </summary>
    Private m_htOptions As Hashtable = Nothing
    ''' <summary>
    ''' Database handle from ShowDataSetup, passed unchanged to the data manager with each
    ''' SetSettings call.
    ''' </summary>
    Private m_dbConn As Ralvaria.Utilities.cDb = Nothing
    Private m_bLoadingForm As Boolean = True
    ''' <summary>
    ''' Created on first need by Load, LoadSites or CreateOrLoadTestConnect and then reused; it is
    ''' also passed to the password load and save helpers.
    ''' </summary>
    Private _zkTecoDM As ZkTecoDataManager = Nothing
    ''' <summary>
    ''' Areas last returned by GetAllSites; Nothing if the data manager returned none.
    ''' </summary>
    Private lstAreas As List(Of ItemWithID)

    Private Const DEFAULT_HOST As String = "localhost"
    Private Const DEFAULT_SERVER As String = "localhost"
    Private Const DEFAULT_SQL_PORT As String = "5442"
    Private Const DEFAULT_DATABASE As String = "biosecurity-boot"
    ''' <summary>
    ''' A Windows time zone ID, the same form as the TimeZoneInfo.Id strings listed in the combo
    ''' box.
    ''' </summary>
    Private Const DEFAULT_TIMEZONE As String = "Pacific Standard Time"

    Private Sub frmZkTecoDataManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim tInfo As TimeZoneInfo

            ' Cleared first so a second run of Load, from Defaults, does not list each zone twice.
            cboTimezoneInfo.Items.Clear()

            'get all system timezone entries
            For Each tInfo In TimeZoneInfo.GetSystemTimeZones
                cboTimezoneInfo.Items.Add(tInfo.Id)
            Next

            ' With no table at all every control keeps its designer value. Defaults passes an
            ' empty table instead, so each key below falls back to its default.
            If m_htOptions IsNot Nothing Then

                If m_htOptions.ContainsKey("hostURL") Then
                    Me.txtHostURL.Text = CType(m_htOptions.Item("hostURL"), String)
                Else
                    Me.txtHostURL.Text = DEFAULT_HOST
                End If

                If m_htOptions.ContainsKey("username") Then
                    Me.txtUserName.Text = CType(m_htOptions.Item("username"), String)
                Else
                    Me.txtUserName.Text = ""
                End If

                If m_htOptions.ContainsKey("restAPIPort") Then
                    Me.txtRestAPIPort.Text = CType(m_htOptions.Item("restAPIPort"), String)
                Else
                    Me.txtRestAPIPort.Text = ""
                End If

                If m_htOptions.ContainsKey("deviceNo") Then
                    Me.txtDeviceSerialNo.Text = CType(m_htOptions.Item("deviceNo"), String)
                Else
                    Me.txtDeviceSerialNo.Text = ""
                End If

                If m_htOptions.ContainsKey("pushAPIPort") Then
                    Me.txtPushAPIPort.Text = CType(m_htOptions.Item("pushAPIPort"), String)
                Else
                    Me.txtPushAPIPort.Text = ""
                End If

                If m_htOptions.ContainsKey("dbserver") Then
                    Me.txtDbServer.Text = CType(m_htOptions.Item("dbserver"), String)
                Else
                    Me.txtDbServer.Text = ""
                End If

                If m_htOptions.ContainsKey("dbport") Then
                    Me.txtdbPort.Text = CType(m_htOptions.Item("dbport"), String)
                Else
                    Me.txtdbPort.Text = DEFAULT_SQL_PORT
                End If

                If m_htOptions.ContainsKey("dbuser") Then
                    Me.txtDbUser.Text = CType(m_htOptions.Item("dbuser"), String)
                Else
                    Me.txtDbUser.Text = ""
                End If

                If m_htOptions.ContainsKey("dbname") Then
                    Me.txtDbName.Text = CType(m_htOptions.Item("dbname"), String)
                Else
                    Me.txtDbName.Text = DEFAULT_DATABASE
                End If

                If m_htOptions.ContainsKey("enabledbconnection") Then
                    Me.chkEnableDBConnection.Checked = CType(m_htOptions.Item("enabledbconnection"), Boolean)
                Else
                    Me.chkEnableDBConnection.Checked = False
                End If

                If m_htOptions.ContainsKey("timezoneinfo") Then
                    Me.cboTimezoneInfo.Text = CType(m_htOptions.Item("timezoneinfo"), String)
                Else
                    Me.cboTimezoneInfo.Text = DEFAULT_TIMEZONE
                End If

                ' Read before the three secret fields below, because LoadPasswordField takes this
                ' Checked state to decide how to read the stored text.
                If m_htOptions.ContainsKey("enable_data_protect") Then
                    Me.chkDataProtect.Checked = CType(m_htOptions.Item("enable_data_protect"), Boolean)
                Else
                    Me.chkDataProtect.Checked = False
                End If

                ' The password helpers need a data manager instance, so one is made before the
                ' secret fields are loaded.
                If _zkTecoDM Is Nothing Then
                    _zkTecoDM = New ZkTecoDataManager()
                End If

                If m_htOptions.ContainsKey("access_token") Then
                    Me.txtAccessToken.Text = cBaseDataManager.LoadPasswordField(Me.chkDataProtect.Checked, CType(m_htOptions.Item("access_token"), String), _zkTecoDM)
                Else
                    Me.txtAccessToken.Text = ""
                End If

                If m_htOptions.ContainsKey("password") Then
                    Me.txtPassword.Text = cBaseDataManager.LoadPasswordField(Me.chkDataProtect.Checked, CType(m_htOptions.Item("password"), String), _zkTecoDM)
                Else
                    Me.txtPassword.Text = ""
                End If

                If m_htOptions.ContainsKey("dbpassword") Then
                    Me.txtDbPassword.Text = cBaseDataManager.LoadPasswordField(Me.chkDataProtect.Checked, CType(m_htOptions.Item("dbpassword"), String), _zkTecoDM)
                Else
                    Me.txtDbPassword.Text = ""
                End If

                If m_htOptions.ContainsKey("enable_area") Then
                    Me.chkEnableArea.Checked = CType(m_htOptions.Item("enable_area"), Boolean)
                Else
                    Me.chkEnableArea.Checked = False
                End If

                If m_htOptions.ContainsKey("verbose_api_data") Then
                    Me.chkVerboseAPIData.Checked = CType(m_htOptions.Item("verbose_api_data"), Boolean)
                Else
                    Me.chkVerboseAPIData.Checked = False
                End If

                ' NumericUpDown throws if the stored value lies outside the control's range. The
                ' catch then skips the rest of Load, including LoadSites and
                ' CreateOrLoadTestConnect.
                If m_htOptions.ContainsKey("rest_timeout") Then
                    Me.nudTimeoutSeconds.Value = CType(m_htOptions.Item("rest_timeout"), Decimal)
                Else
                    Me.nudTimeoutSeconds.Value = 0
                End If

                If m_htOptions.ContainsKey("api_delay") Then
                    Me.nudAPIDelay.Value = CType(m_htOptions.Item("api_delay"), Decimal)
                Else
                    Me.nudAPIDelay.Value = 0
                End If

                If m_htOptions.ContainsKey("page_size") Then
                    Me.nudPageSize.Value = CType(m_htOptions.Item("page_size"), Decimal)
                Else
                    Me.nudPageSize.Value = 100
                End If

                If m_htOptions.ContainsKey("get_photos") Then
                    Me.chkGetPhotos.Checked = CType(m_htOptions.Item("get_photos"), Boolean)
                Else
                    ' Photo fetching is the only check box here that defaults to on. A missing
                    ' page size gives 100, while a missing timeout or delay gives 0.
                    Me.chkGetPhotos.Checked = True
                End If

            End If

            m_bLoadingForm = False

            LoadSites()

            ' Runs after LoadSites because LoadSites clears the area list. An area ID that matches
            ' no item in the list leaves nothing selected. A Nothing table skips this step.
            If m_htOptions IsNot Nothing AndAlso m_htOptions.ContainsKey("selected_area") Then
                ' Every item is tested, so if several items share the stored ID, the last one
                ' stays selected.
                For Each Item As ItemWithID In cboArea.Items
                    If Item.ID.Equals(m_htOptions("selected_area")) Then
                        cboArea.SelectedItem = Item
                    End If
                Next
            End If

            'now we have loaded the form, we can create a data manager instance to enable api connection test
            CreateOrLoadTestConnect()

        Catch ex As Exception
            ' A failure is logged and the dialog still opens, with only the controls set before
            ' the error filled in.
            Logging.DatabaseLogger.AddToDatabaseLog("Error in loading settings form : " & ex.Message, Logging.LOG_TYPE.Error, Logging.LOG_SOURCE.DATA_MANAGER)

        End Try
    End Sub


    ''' <summary>
    ''' Shows the message after the current long time string and flashes the label cyan and bold for
    ''' 200 ms, then restores its color and font.
    ''' </summary>
    Private Sub ReportStatus(ByVal sStatus As String)

        Me.lblStatus.Text = Now.ToLongTimeString & " : " & sStatus
        Dim oldColor = Me.lblStatus.BackColor
        Dim oldFont = Me.lblStatus.Font
        Me.lblStatus.BackColor = Color.Cyan
        Dim boldFont As New Font(oldFont.FontFamily, oldFont.Size, FontStyle.Bold)
        Me.lblStatus.Font = boldFont
        ' Forces a repaint now. The sleep below blocks the UI thread, so without this the
        ' highlight would never be drawn.
        Me.Update()
        System.Threading.Thread.Sleep(200) 'allow time for user to see update
        Me.lblStatus.BackColor = oldColor
        Me.lblStatus.Font = oldFont
        ' Disposed only after the label is switched back to its old font, so the label never holds
        ' a disposed font.
        boldFont.Dispose()

    End Sub

    ''' <summary>
    ''' Rebuilds the option table from the controls and pushes it to the data manager, so later
    ''' calls on it use the values currently on screen.
    ''' </summary>
    Private Sub CreateOrLoadTestConnect()
        If _zkTecoDM Is Nothing Then
            _zkTecoDM = New ZkTecoDataManager()
        End If
        BuildOptionsHashTable()
        _zkTecoDM.SetSettings(m_htOptions, m_dbConn)
    End Sub

    Private Sub BuildOptionsHashTable()

        ' A fresh table replaces the old one, so keys not written below are dropped rather than
        ' carried over, and the caller's original table is not changed in place.
        m_htOptions = New Hashtable()

        Try

            'add user defined options to our global options
            m_htOptions.Item("hostURL") = Me.txtHostURL.Text
            m_htOptions.Item("restAPIPort") = Me.txtRestAPIPort.Text
            m_htOptions.Item("pushAPIPort") = Me.txtPushAPIPort.Text
            m_htOptions.Item("deviceNo") = Me.txtDeviceSerialNo.Text

            m_htOptions.Item("username") = Me.txtUserName.Text
            m_htOptions.Item("enable_data_protect") = Me.chkDataProtect.Checked

            ' The access token and database password are stored only when filled in. An empty
            ' field leaves its key out, so Load later shows an empty box. The user password is
            ' always written, even when empty.
            If Not String.IsNullOrEmpty(Me.txtAccessToken.Text) Then
                m_htOptions.Item("access_token") = cBaseDataManager.SavePasswordField(Me.chkDataProtect.Checked, Me.txtAccessToken.Text, _zkTecoDM)
            End If

            If Not String.IsNullOrEmpty(Me.txtDbPassword.Text) Then
                m_htOptions.Item("dbpassword") = cBaseDataManager.SavePasswordField(Me.chkDataProtect.Checked, Me.txtDbPassword.Text, _zkTecoDM)
            End If

            m_htOptions.Item("password") = cBaseDataManager.SavePasswordField(Me.chkDataProtect.Checked, Me.txtPassword.Text, _zkTecoDM)

            m_htOptions.Item("dbserver") = Me.txtDbServer.Text
            m_htOptions.Item("dbport") = Me.txtdbPort.Text
            m_htOptions.Item("dbuser") = Me.txtDbUser.Text
            m_htOptions.Item("dbname") = Me.txtDbName.Text
            m_htOptions.Item("enabledbconnection") = Me.chkEnableDBConnection.Checked
            m_htOptions.Item("enable_area") = Me.chkEnableArea.Checked

            m_htOptions.Item("timezoneinfo") = Me.cboTimezoneInfo.Text

            m_htOptions.Item("verbose_api_data") = Me.chkVerboseAPIData.Checked
            ' Numeric values are stored as Decimal and check boxes as Boolean, the types Load
            ' converts them back to.
            m_htOptions.Item("rest_timeout") = Me.nudTimeoutSeconds.Value
            m_htOptions.Item("api_delay") = Me.nudAPIDelay.Value
            m_htOptions.Item("page_size") = Me.nudPageSize.Value

            m_htOptions.Item("get_photos") = Me.chkGetPhotos.Checked

            ' With no area selected the key is left out, so the next Load selects nothing.
            If cboArea.SelectedItem IsNot Nothing Then
                Dim siteItm As ItemWithID = CType(cboArea.SelectedItem, ItemWithID)

                m_htOptions.Item("selected_area") = siteItm.ID
            End If

        Catch ex As Exception
            ' A failure leaves the table holding only the keys written before it, and that partial
            ' table is still passed on by the callers.
            Logging.DatabaseLogger.AddToDatabaseLog("Error in Build Options HashTable : " + ex.Message, Logging.LOG_TYPE.Error, Logging.LOG_SOURCE.DATA_MANAGER)
        End Try

    End Sub

    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
        CreateOrLoadTestConnect()
        Dim sErr As String = ""
        ' The check runs against the options just rebuilt from the controls. On failure, the text
        ' left in sErr goes on a new line after the failure message.
        If _zkTecoDM.GetStatus(sErr) Then
            ReportStatus("Connection Success!")
        Else
            ReportStatus("Connection Failure! " + vbNewLine + sErr)
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Rebuilt here so edits made after Load reach the table that ShowDataSetup returns.
        ' Setting DialogResult closes the modal dialog.
        BuildOptionsHashTable()
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
        m_bLoadingForm = True

        Me.txtHostURL.Text = DEFAULT_HOST
        ' An empty table, not Nothing, makes Load apply every default. The secret fields and the
        ' area selection end up empty, and the area list is fetched again with these empty
        ' settings.
        m_htOptions = New Hashtable()
        frmZkTecoDataManager_Load(Nothing, Nothing)

        m_bLoadingForm = False

    End Sub

    Private Sub LoadSites()
        If _zkTecoDM Is Nothing Then
            _zkTecoDM = New ZkTecoDataManager()
        End If
        ' Uses m_htOptions as it stands. During Load these are the stored options, not the edited
        ' fields, and the area list is fetched from the server each time the form loads. A Nothing
        ' table (no stored options) sets nothing.
        If m_htOptions IsNot Nothing Then _zkTecoDM.SetSettings(m_htOptions, m_dbConn)
        Me.cboArea.Items.Clear()
        ' If Nothing or an empty list comes back, the combo stays empty, and any earlier selection
        ' is gone because the items were cleared above.
        lstAreas = _zkTecoDM.GetAllSites()

        If lstAreas IsNot Nothing Then
            If lstAreas.Count > 0 Then
                For Each itm As ItemWithID In lstAreas
                    Me.cboArea.Items.Add(itm)
                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' htOptions is ByRef so the caller's variable can be pointed at the rebuilt table. db is kept
    ''' for every later SetSettings call.
    ''' </summary>
    Public Function ShowDataSetup(ByRef htOptions As Hashtable, db As Ralvaria.Utilities.cDb) As DialogResult
        Me.m_htOptions = htOptions
        Me.m_dbConn = db

        ShowDataSetup = Me.ShowDialog()
        ' Hands back m_htOptions only when the dialog result is OK. Load has already
        ' rebuilt it from the form, so callers should check the returned DialogResult.
        If ShowDataSetup = DialogResult.OK Then
            htOptions = m_htOptions
        End If
    End Function

    Private Sub btnDbConnect_Click(sender As Object, e As EventArgs) Handles btnDbConnect.Click
        'now we have loaded the form, we can create a data manager instance to enable api connection test
        CreateOrLoadTestConnect()
        Dim sErr As String = ""
        Dim bSuccess As Boolean = True
        ' Exceptions from GetDBConnection are folded into the same report: one counts as a
        ' failure, with its message as the reason.
        Try
            bSuccess = _zkTecoDM.GetDBConnection(sErr)
        Catch ex As Exception
            bSuccess = False
            sErr = ex.Message
        End Try
        If bSuccess Then
            ReportStatus("Database Connection Success!!")
        Else
            ReportStatus("Database Connection Failed : " + sErr)
        End If
    End Sub

End Class
