' A modal settings dialog for a REST data manager, in which ShowRS2RestDataSetup passes in an
' options Hashtable, a manager instance and a database connection, and gets the edited table back.
' On load, the table fills the controls, using defaults for missing keys. Those controls then
' configure the manager through CreateOrLoadTestConnect, sites are fetched into the combo box, and
' custom user field mappings are loaded with UDF rows read from the database.
' BuildOptionsHashTable is the reverse path: it rebuilds m_htOptions from the controls on load, on
' every Test Connect and on OK.
Imports DataManagerBase
Imports RestSharp
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities

Public Class frmRS2RestDataManager

    ''' <summary>
    ''' Shared by ShowRS2RestDataSetup, Load and BuildOptionsHashTable; BuildOptionsHashTable
    ''' replaces it with a new instance rather than editing it, and if it is Nothing at load no
    ''' control is filled from it.
    ''' </summary>
    Private m_htOptions As Hashtable
    Private m_dbConn As cDb = Nothing
    Private m_bLoadingForm As Boolean = True
    Private _testRS2RestDM As RS2RestDataManager = Nothing
    Private Const DEFAULT_SERVER = "localhost"
    Private Const DEFAULT_PORT = "7777"
    Private Const API_KEY = "YOUR_API_KEY"
    Private Const PAGE_SIZE = 100

    ''' <summary>
    ''' Either the caller's stored mapping table or a new empty one, handed to the custom fields
    ''' control during Load.
    ''' </summary>
    Private m_htCustomUserFields As HashTable = New HashTable

    ''' <summary>
    ''' Filled by LoadSites from the manager.
    ''' </summary>
    Private lstSites As List(Of ItemWithID)

#Region "Form Stuff"

    Private Sub frmRS2RestDataManager_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            Dim hash As New Hashtable()
            If m_htOptions IsNot Nothing Then
                If m_htOptions.ContainsKey("serverip") Then
                    txtServerIP.Text = m_htOptions("serverip")
                Else
                    txtServerIP.Text = DEFAULT_SERVER
                End If
                If m_htOptions.ContainsKey("port") Then
                    txtAPIPort.Text = m_htOptions("port")
                Else
                    txtAPIPort.Text = DEFAULT_PORT
                End If
                If m_htOptions.ContainsKey("enable_data_protect") Then
                    chkDataProtect.Checked = m_htOptions("enable_data_protect")
                Else
                    chkDataProtect.Checked = True
                End If
                If m_htOptions.ContainsKey("api_token") Then
                    ' The data-protect checkbox is set before this line because its checked state
                    ' tells LoadPasswordField how to read the stored token and password.
                    txtAPIToken.Text = cBaseDataManager.LoadPasswordField(chkDataProtect.Checked, m_htOptions("api_token"), _testRS2RestDM)
                Else
                    txtAPIToken.Text = API_KEY
                End If
                If m_htOptions.ContainsKey("username") Then
                    txtUsername.Text = m_htOptions("username")
                Else
                    txtUsername.Text = ""
                End If
                If m_htOptions.ContainsKey("password") Then
                    txtPassword.Text = cBaseDataManager.LoadPasswordField(chkDataProtect.Checked, m_htOptions("password"), _testRS2RestDM)
                Else
                    txtPassword.Text = ""
                End If
                ' validate_ssl and pagesize have no Else branch, so when the key is absent the
                ' control keeps its designer value.
                If m_htOptions.ContainsKey("validate_ssl") Then
                    chkValidateCert.Checked = m_htOptions("validate_ssl")
                End If
                If m_htOptions.ContainsKey("pagesize") Then
                    ' A stored value outside the NumericUpDown's Minimum and Maximum throws
                    ' ArgumentOutOfRangeException, which is handled by the Catch below.
                    nudPageSize.Value = m_htOptions("pagesize")
                End If

                'set verbose logging option
                If m_htOptions.ContainsKey("verbose_api_data") Then
                    chkVerboseLog.Checked = m_htOptions("verbose_api_data")
                Else
                    chkVerboseLog.Checked = False
                End If

                'set active cardholders only option
                If m_htOptions.ContainsKey("active_cardholders_only") Then
                    chkActiveOnly.Checked = m_htOptions("active_cardholders_only")
                Else
                    chkActiveOnly.Checked = False
                End If

                'LOAD CUSTOM FIELDS INFO
                If m_htOptions.ContainsKey("custom_fields_users") Then
                    m_htCustomUserFields = m_htOptions("custom_fields_users")
                Else
                    m_htCustomUserFields = New HashTable
                End If

                'populate timezones
                cboTimezoneInfo.Items.Clear()
                For Each timezoneInfo As TimeZoneInfo In TimeZoneInfo.GetSystemTimeZones()
                    cboTimezoneInfo.Items.Add(timezoneInfo.Id)
                Next
                If m_htOptions.ContainsKey("timezoneinfo") Then
                    cboTimezoneInfo.Text = m_htOptions("timezoneinfo")
                Else
                    cboTimezoneInfo.Text = TimeZoneInfo.Local.Id
                End If
                Dim sSiteID = ""
                ' BuildOptionsHashTable stores Integer -1 when no site is selected and a string ID
                ' otherwise, so an Integer leaves sSiteID empty and the first combo item is chosen
                ' further down.
                If m_htOptions.ContainsKey("selected_site") AndAlso TypeOf m_htOptions("selected_site") IsNot Integer Then
                    sSiteID = m_htOptions("selected_site")
                End If

                m_bLoadingForm = False
                ' Pushes the just-loaded control values to the manager; the site combo is still
                ' empty at this point, so the rebuilt table holds selected_site = -1 until OK or
                ' Test Connect rebuilds it again.
                CreateOrLoadTestConnect()

                LoadSites()
                If Not String.IsNullOrEmpty(sSiteID) Then
                    ' If the saved ID is not among the fetched sites, index stays -1 and the combo
                    ' is left with no selection.
                    Dim index As Integer = -1
                    For Each siteItem As ItemWithID In cboSites.Items
                        If siteItem.ID = sSiteID Then
                            index = cboSites.Items.IndexOf(siteItem)
                            Exit For
                        End If
                    Next
                    cboSites.SelectedIndex = index
                ElseIf cboSites.Items.Count > 0 Then
                    ' When sites exist, item 0 is the "All Sites" entry with ID "-1".
                    cboSites.SelectedIndex = 0
                End If

            End If

            Dim sStatus As String = ""
            ' Runs even when no options table was given, as long as a manager exists; it reads UDF
            ' rows through m_dbConn, so a connection must have been supplied.
            If _testRS2RestDM IsNot Nothing Then
                Dim udfData As New List(Of UDFData)

                Dim sSQL As String = "SELECT * FROM udfs WHERE deleted_at IS NULL"
                Dim dt = m_dbConn.GetDataTableBySQL(sSQL, Nothing, Nothing, "")
                If dt IsNot Nothing Then
                    For Each row As DataRow In dt.Rows
                        udfData.Add(New UDFData(row))
                    Next
                End If
                ' On a successful status check the control also receives the manager's USERS field
                ' list; on failure it gets Nothing there but still shows the stored mappings and
                ' UDF data.
                If _testRS2RestDM.GetStatus(sStatus) Then
                    ctlRS2CustomUserFields.LoadDictionaryOfCustomFields(m_htCustomUserFields,
                                                             _testRS2RestDM.GetTableDataFields(modDataManagerEnums.LISTS.USERS),
                                                             Nothing, udfData)
                Else
                    ctlRS2CustomUserFields.LoadDictionaryOfCustomFields(m_htCustomUserFields, Nothing, Nothing, udfData)

                End If
            End If
        Catch ex As Exception
            ' Errors are logged and OK is disabled, because the dialog can open partly filled.
            Logging.DatabaseLogger.AddToDatabaseLog("Error in loading form : " & ex.Message, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.DATA_MANAGER)
            btnOK.Enabled = False
        End Try
    End Sub

    ''' <summary>
    ''' The "All Sites" entry (ID "-1") is added only when at least one site comes back; a Nothing
    ''' or empty list leaves the combo empty.
    ''' </summary>
    Private Sub LoadSites()
        cboSites.Items.Clear()
        lstSites = _testRS2RestDM.GetAllSites()
        If lstSites IsNot Nothing AndAlso lstSites.Count > 0 Then
            cboSites.Items.Add(New ItemWithID("All Sites", "-1"))
            For Each item As ItemWithID In lstSites
                cboSites.Items.Add(item)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Flashes the label cyan and bold for 200 ms; Me.Update forces a repaint first because Sleep
    ''' blocks the UI thread, and the temporary bold font is disposed once the original font is
    ''' restored.
    ''' </summary>
    Private Sub ReportStatus(ByVal sStatus As String)
        lblStatus.Text = Now.ToLongTimeString & " : " & sStatus
        Dim col = lblStatus.BackColor
        Dim fnt = lblStatus.Font
        lblStatus.BackColor = Color.Cyan
        lblStatus.Font = New Drawing.Font(fnt, FontStyle.Bold)
        Me.Update()
        System.Threading.Thread.Sleep(200)
        lblStatus.BackColor = col
        Dim fntBold = lblStatus.Font
        lblStatus.Font = fnt
        fntBold.Dispose()
    End Sub

    ''' <summary>
    ''' Creates the manager if needed, hands it freshly built settings, then reloads sites. The
    ''' previous selection is restored by ID because LoadSites refills the combo; if that ID is
    ''' gone, nothing is selected.
    ''' </summary>
    Private Sub CreateOrLoadTestConnect()
        If _testRS2RestDM Is Nothing Then _testRS2RestDM = New RS2RestDataManager
        BuildOptionsHashTable()
        _testRS2RestDM.SetSettings(m_htOptions, m_dbConn)
        Dim sSelectedID As String = Nothing
        If cboSites.SelectedItem IsNot Nothing Then sSelectedID = CType(cboSites.SelectedItem, ItemWithID).ID
        LoadSites()
        If sSelectedID IsNot Nothing Then
            For Each siteItem As ItemWithID In cboSites.Items
                If siteItem.ID = sSelectedID Then
                    cboSites.SelectedItem = siteItem
                    Exit For
                End If
            Next
        End If
    End Sub

    Private Sub BuildOptionsHashTable()
        ' A fresh table, so any key of the caller's table that is not written below is dropped.
        m_htOptions = New Hashtable()
        ' Empty text boxes leave their key out, so Load falls back to its defaults next time.
        If Not String.IsNullOrEmpty(txtServerIP.Text) Then m_htOptions("serverip") = txtServerIP.Text
        If Not String.IsNullOrEmpty(txtAPIPort.Text) Then m_htOptions("port") = txtAPIPort.Text
        If Not String.IsNullOrEmpty(txtUsername.Text) Then m_htOptions("username") = txtUsername.Text
        If cboSites.SelectedItem IsNot Nothing Then
            Dim selectedItem = CType(cboSites.SelectedItem, ItemWithID)
            m_htOptions("selected_site") = selectedItem.ID
        Else
            ' For example, an empty site list gives selected_site = -1, an Integer, which Load
            ' then ignores.
            m_htOptions("selected_site") = -1
        End If

        If nudPageSize.Value > 0 Then
            ' Stored as the NumericUpDown Decimal, up to 1000 in steps of 50.
            m_htOptions("pagesize") = nudPageSize.Value
        Else
            ' Reached only when the spinner reads zero or less.
            m_htOptions("pagesize") = PAGE_SIZE
        End If
        If Not String.IsNullOrEmpty(cboTimezoneInfo.Text) Then m_htOptions("timezoneinfo") = cboTimezoneInfo.Text
        m_htOptions("enable_data_protect") = chkDataProtect.Checked
        m_htOptions("active_cardholders_only") = chkActiveOnly.Checked
        m_htOptions("validate_ssl") = chkValidateCert.Checked
        ' The token key is left out when the box is empty, while the password is always written,
        ' even when empty.
        If Not String.IsNullOrEmpty(txtAPIToken.Text) Then m_htOptions("api_token") = cBaseDataManager.SavePasswordField(chkDataProtect.Checked, txtAPIToken.Text, _testRS2RestDM)
        m_htOptions("password") = cBaseDataManager.SavePasswordField(chkDataProtect.Checked, txtPassword.Text, _testRS2RestDM)
        m_htOptions("verbose_api_data") = chkVerboseLog.Checked

        'CUSTOM USER FIELDS
        m_htOptions("custom_fields_users") = ctlRS2CustomUserFields.GetDictionaryOfCustomFields(Nothing)

    End Sub

    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
        CreateOrLoadTestConnect()
        Dim sStatus As String = ""
        If _testRS2RestDM.GetStatus(sStatus) Then
            ReportStatus("Connection Success!")
        Else
            ReportStatus("Connection Failure! " & vbCrLf & sStatus)
        End If

    End Sub

    ''' <summary>
    ''' Setting DialogResult closes the modal dialog after the options are rebuilt from the
    ''' controls.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        BuildOptionsHashTable()
        DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Resets only the server, port and active-only settings; every other control keeps its value.
    ''' </summary>
    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
        m_bLoadingForm = True
        txtServerIP.Text = DEFAULT_SERVER
        txtAPIPort.Text = DEFAULT_PORT
        chkActiveOnly.Checked = False

        m_bLoadingForm = False
    End Sub

    ''' <summary>
    ''' htOptions is replaced with m_htOptions whatever the dialog result, so after Cancel the
    ''' caller still receives the table last rebuilt during Load or Test Connect.
    ''' </summary>
    Public Function ShowRS2RestDataSetup(ByRef htOptions As Hashtable, ByVal thisDM As RS2RestDataManager, db As cDb) As DialogResult
        m_htOptions = htOptions
        m_dbConn = db
        _testRS2RestDM = thisDM
        Dim res = ShowDialog()
        htOptions = m_htOptions
        Return res
    End Function

#End Region

End Class
