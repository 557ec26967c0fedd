Imports System.Threading
Imports Ralvaria.Utilities
Imports Ralvaria.Networking
Imports Ralvaria.Forms
Imports System.Windows.Forms

Public Class frmBrivoDataManager

#Region "form variables"
    Private m_htOptions As Hashtable
    Private m_dbConn As cDb = Nothing 'the passed DB connection
    ''' <summary>
    ''' Starts True so the check states restored during Load do not overwrite the filter text. Load
    ''' and btnDefaults set it back to False.
    ''' </summary>
    Private m_bLoadingForm As Boolean = True

#End Region

#Region "test commands"
    Private _testSampleDM As BrivoDataManager = Nothing
    ''' <summary>
    ''' Used as the external server name when none is saved.
    ''' </summary>
    Private Const DEFAULT_SERVER_IP = "localhost"
#End Region

    Private Sub frmBrivoDataManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'read the options from the dictionary
        If m_htOptions IsNot Nothing Then
            If m_htOptions.ContainsKey("api_key") Then
                txtAPIKey.Text = CType(m_htOptions("api_key"), String)
            Else
                txtAPIKey.Text = "YOUR_API_KEY"
            End If

            If m_htOptions.ContainsKey("admin_username") Then
                txtUsername.Text = CType(m_htOptions("admin_username"), String)
            Else
                txtUsername.Text = ""
            End If

            If m_htOptions.ContainsKey("admin_password") Then
                txtPassword.Text = CType(m_htOptions("admin_password"), String)
            Else
                txtPassword.Text = ""
            End If

            If m_htOptions.ContainsKey("client_id") Then
                txtClientID.Text = CType(m_htOptions("client_id"), String)
            Else
                txtClientID.Text = ""
            End If

            If m_htOptions.ContainsKey("client_secret") Then
                txtClientSecret.Text = CType(m_htOptions("client_secret"), String)
            Else
                txtClientSecret.Text = ""
            End If

            If m_htOptions.ContainsKey("event_server_external_name") Then
                txtExternalServerName.Text = CType(m_htOptions("event_server_external_name"), String)
            Else
                txtExternalServerName.Text = DEFAULT_SERVER_IP
            End If

            If m_htOptions.ContainsKey("event_server_route") Then
                txtEventServerRoute.Text = CType(m_htOptions("event_server_route"), String)
            Else
                txtEventServerRoute.Text = "/brivo_events"
            End If

            If m_htOptions.ContainsKey("event_server_port") Then
                txtEventServerPort.Text = CType(m_htOptions("event_server_port"), String)
            Else
                txtEventServerPort.Text = "443"
            End If

            If m_htOptions.ContainsKey("event_server_name") Then
                txtEventServerName.Text = CType(m_htOptions("event_server_name"), String)
            Else
                txtEventServerName.Text = "XPressEntry"
            End If
            If m_htOptions.ContainsKey("event_server_emails") Then
                txtEventServerErrorEmails.Text = CType(m_htOptions("event_server_emails"), String)
            Else
                txtEventServerErrorEmails.Text = ""
            End If
            If m_htOptions.ContainsKey("event_server_https") Then
                chkHTTPS.Checked = CType(m_htOptions("event_server_https"), Boolean)
            Else
                chkHTTPS.Checked = False
            End If

            If m_htOptions.ContainsKey("verbose_data") Then
                chkVerboseData.Checked = CType(m_htOptions("verbose_data"), Boolean)
            Else
                chkVerboseData.Checked = False
            End If

            If m_htOptions.ContainsKey("sites") Then
                Dim sSiteIDs = CType(m_htOptions("sites"), String)
                txtSiteIDFilter.Text = sSiteIDs
                ' Every field above has to be in its control before this call. FillSitesCombo
                ' connects through CreateOrLoadTestConnect, which rebuilds m_htOptions from the
                ' controls.
                FillSitesCombo()
                'set the checked state of the filters
                ' The check states set below are not written back to txtSiteIDFilter, because
                ' m_bLoadingForm is still True and ItemCheck ignores them.
                If Not String.IsNullOrEmpty(sSiteIDs) Then
                    Dim asSplit As String() = sSiteIDs.Split(",")
                    For Each sID In asSplit
                        ' Entries that are blank after trimming are skipped. The ID comparison
                        ' below uses the untrimmed text.
                        If (Not String.IsNullOrEmpty(sID)) AndAlso (Not String.IsNullOrWhiteSpace(sID.Trim)) Then
                            For i = 0 To clbSites.Items.Count - 1
                                If CType(clbSites.Items(i), ItemWithID).ID = sID Then
                                    clbSites.SetItemCheckState(i, CheckState.Checked)
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If

            Else
                txtSiteIDFilter.Text = ""
            End If
        Else
            ' With no options table passed in, the form starts from the same values as the
            ' Defaults button.
            btnDefaults_Click(Nothing, Nothing)
        End If

        'fill the data call combo
        cboDataCall.Items.Clear()
        cboDataCall.Items.Add("users")
        cboDataCall.Items.Add("credentials")
        cboDataCall.Items.Add("credentials/formats")
        cboDataCall.Items.Add("groups")
        cboDataCall.Items.Add("sites")
        cboDataCall.Items.Add("access-points")
        cboDataCall.Items.Add("events/access")

        cboDataCall.SelectedIndex = 0
        ' Cleared only after the site checks are restored, so later user clicks update the filter
        ' text.
        m_bLoadingForm = False

        ' This replaces m_htOptions with a table built from the controls. After Load, the caller's
        ' original table is no longer the one held here.
        CreateOrLoadTestConnect()
    End Sub

    Private Sub ReportStatus(ByVal sStatus As String)

        ' Replaces the status text rather than appending to it. The box is shown cyan and bold,
        ' Update paints it, and the UI thread then sleeps 200 ms before the look is restored, so
        ' each call blocks the form for at least that long.
        txtStatus.Text = Now.ToLongTimeString & " : " & sStatus
        Dim oldColor = txtStatus.BackColor
        Dim oldFont = txtStatus.Font
        txtStatus.BackColor = Color.Cyan
        txtStatus.Font = New Font(oldFont, FontStyle.Bold)
        Me.Update()
        Thread.Sleep(200)
        txtStatus.BackColor = oldColor
        Dim boldFont = txtStatus.Font
        txtStatus.Font = oldFont
        boldFont.Dispose()

    End Sub
    ''' <summary>
    ''' One BrivoDataManager is reused, and it is given the current control values on each call, so
    ''' every test runs against unsaved edits.
    ''' </summary>
    Private Sub CreateOrLoadTestConnect()
        'create the test connection
        If _testSampleDM Is Nothing Then
            _testSampleDM = New BrivoDataManager
        End If

        BuildOptionsHashTable()
        _testSampleDM.SetSettings(m_htOptions, m_dbConn)
    End Sub

    ''' <summary>
    ''' A new table is built every time, so any key not listed here (other than the service addresses
    ''' auth_url and api_url, carried over) is dropped from what the caller gets back. The port is stored as String and the HTTPS and verbose flags as Boolean, which
    ''' matches the casts in Load.
    ''' </summary>
    Private Sub BuildOptionsHashTable()
        Dim htOld = m_htOptions
        m_htOptions = New Hashtable
        For Each sKey In {"auth_url", "api_url"}
            If htOld IsNot Nothing AndAlso htOld.ContainsKey(sKey) Then m_htOptions(sKey) = htOld(sKey)
        Next
        m_htOptions("api_key") = txtAPIKey.Text
        m_htOptions("admin_username") = txtUsername.Text
        m_htOptions("admin_password") = txtPassword.Text
        m_htOptions("client_id") = txtClientID.Text
        m_htOptions("client_secret") = txtClientSecret.Text
        m_htOptions("event_server_external_name") = txtExternalServerName.Text
        m_htOptions("event_server_route") = txtEventServerRoute.Text
        m_htOptions("event_server_port") = txtEventServerPort.Text
        m_htOptions("event_server_name") = txtEventServerName.Text
        m_htOptions("event_server_emails") = txtEventServerErrorEmails.Text
        m_htOptions("sites") = txtSiteIDFilter.Text
        m_htOptions("event_server_https") = chkHTTPS.Checked
        m_htOptions("verbose_data") = chkVerboseData.Checked
    End Sub


    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
        'test plugin connections
        CreateOrLoadTestConnect()

        Dim status = ""
        If _testSampleDM.GetStatus(status) Then
            ReportStatus("Connection Success!" & vbCrLf & status)
        Else
            ReportStatus("Connection Failure! " & vbCrLf & status)
        End If
    End Sub

    Private Sub btnTestRefresh_Click(sender As Object, e As EventArgs) Handles btnTestRefresh.Click
        'test plugin connections
        CreateOrLoadTestConnect()

        Dim status = ""
        If _testSampleDM.UpdateRefreshToken(status) Then
            ReportStatus("Refresh Success!" & vbCrLf & status)
        Else
            ReportStatus("Refresh Failure! " & vbCrLf & status)
        End If
    End Sub

    ''' <summary>
    ''' Setting DialogResult closes the modal dialog, and ShowBrivoDataSetup then hands m_htOptions
    ''' back to the caller.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        BuildOptionsHashTable()

        'setup the dialog result and close
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    ''' <summary>
    ''' Leaves the error emails, verbose flag and site check boxes as they are.
    ''' </summary>
    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
        m_bLoadingForm = True
        txtAPIKey.Text = "YOUR_API_KEY"
        txtPassword.Text = ""
        txtUsername.Text = ""
        txtClientID.Text = ""
        txtClientSecret.Text = ""

        txtExternalServerName.Text = DEFAULT_SERVER_IP
        txtEventServerRoute.Text = "/brivo_events"
        txtEventServerPort.Text = "443"
        txtEventServerName.Text = "XPressEntry"
        txtSiteIDFilter.Text = ""
        chkHTTPS.Checked = False
        m_bLoadingForm = False
    End Sub

    Public Function ShowBrivoDataSetup(ByRef htOptions As Hashtable, ByVal db As cDb) As DialogResult
        m_htOptions = htOptions
        m_dbConn = db

        ShowBrivoDataSetup = ShowDialog()

        ' This is assigned back whatever the dialog result, so the caller receives the table
        ' rebuilt from the controls even when the dialog is cancelled.
        htOptions = m_htOptions
    End Function


#Region "test button handlers"
    Private Sub btnGetData_Click(sender As Object, e As EventArgs) Handles btnGetData.Click
        'get the data selected from the data combo
        CreateOrLoadTestConnect()

        Dim status = ""
        If String.IsNullOrWhiteSpace(cboDataCall.Text) Then
            ReportStatus("Must Select a Table")
            Exit Sub
        End If

        Dim query = cboDataCall.Text

        ' The connection is checked before any data call, and a failure stops here without
        ' touching the grid.
        If _testSampleDM.GetStatus(status) Then
            ReportStatus("Connection Success!" & vbCrLf & status)
        Else
            ReportStatus("Connection Failure! " & vbCrLf & status)
            Exit Sub
        End If

        'see if this is a data or a photo
        If query.EndsWith("/photo") Then
            'get the photo and show it
            'see if we get a failure or a picture
            Dim returnRawData As Byte() = Nothing
            ' On success returnRawData holds image bytes. On failure it may hold a JSON error
            ' body, which is parsed below.
            If _testSampleDM.GetAPIRawData(query, 0, 0, "", status, returnRawData, 0) Then
                'we have photo data, see if we have something non-zero
                If returnRawData Is Nothing OrElse returnRawData.Length = 0 Then
                    ReportStatus("Empty Photo!")
                    Exit Sub
                End If
                'get the byte array and return it
                Try
                    ' The bitmap goes into a one-row table so the grid can show it in an image
                    ' column.
                    Dim bmImage = modImageProcessing.ByteArrayToImage(returnRawData)
                    'create a fake data table dor this
                    Using dtPhotos = New DataTable
                        dtPhotos.TableName = "photos"
                        dtPhotos.Columns.Add(New DataColumn("img", GetType(Bitmap)))
                        Dim newRow = dtPhotos.NewRow
                        newRow("img") = bmImage
                        dtPhotos.Rows.Add(newRow)

                        dgvData.DataSource = dtPhotos
                    End Using
                Catch exData As Exception
                    ReportStatus("Error Parsing out Photo:" & modGeneral.GetExceptionText(exData, 25))
                    Exit Sub
                End Try
            Else
                'parse through what we got back and see if it was an error message for plain text
                If returnRawData Is Nothing OrElse returnRawData.Length = 0 Then
                    ReportStatus("Photo Retrieval Error. Blank Error Message " & status)
                    Exit Sub
                End If
                Dim sJSON As String = System.Text.Encoding.UTF8.GetString(returnRawData)
                Dim joRet As Newtonsoft.Json.Linq.JObject = CType(Newtonsoft.Json.JsonConvert.DeserializeObject(sJSON), Newtonsoft.Json.Linq.JObject)

                'if we get something back that's not null, then we have an error data parse
                If joRet Is Nothing Then
                    ReportStatus("Photo Retrieval Error. Can't Deserialize: " & sJSON)
                    Exit Sub
                ElseIf joRet.Item("message") IsNot Nothing Then
                    ReportStatus("Photo Retrieval Message: " & joRet.Item("message").ToString)
                    Exit Sub
                Else
                    'give up
                End If
            End If
        Else
            ' A Nothing result means failure, and the grid is cleared so stale rows are not shown.
            Dim data = _testSampleDM.GetAPIData(query, "", status)
            If data Is Nothing Then
                ReportStatus("Data Error!" & vbCrLf & status)
                dgvData.DataSource = Nothing
                Exit Sub
            Else
                ReportStatus("Data Success! " & vbCrLf & status)
                dgvData.DataSource = data

                'if the query was groups, fill the rest of the combo box for the user groups
                If query = "groups" Then
                    ' Group id 7 adds "groups/7/users" to the combo. Items are appended and never
                    ' cleared while the form is open.
                    For Each drGroup As DataRow In data.Rows
                        Dim id = drGroup("id").ToString
                        cboDataCall.Items.Add("groups/" & id & "/users")

                    Next
                End If
            End If
        End If

    End Sub

    Private Sub btnWebOccupancyCertificate_Click(sender As Object, e As EventArgs) Handles btnWebOccupancyCertificate.Click
    End Sub

    Private Sub btnTestServerSettings_Click(sender As Object, e As EventArgs) Handles btnTestServerSettings.Click
        'create a local event server RTE using the info in the form
        CreateOrLoadTestConnect()

        Dim status = ""
        If _testSampleDM.CreateEventServer(status) Then
            ReportStatus("Server Creation Success!" & vbCrLf & status)
        Else
            ReportStatus("Server Creation Failure! " & vbCrLf & status)
        End If
    End Sub


    Private Sub FillSitesCombo()
        'get a list of sites and fill them into a drop down

        Dim status = ""

        CreateOrLoadTestConnect()

        If _testSampleDM.GetStatus(status) Then
            ReportStatus("Connection Success!" & vbCrLf & status)
        Else
            ReportStatus("Connection Failure! " & vbCrLf & status)
            Exit Sub
        End If

        ' The result must have "id" and "siteName" columns. A null siteName shows as an empty
        ' label.
        Dim dt = _testSampleDM.GetAPIData("/sites", "", status)
        If dt IsNot Nothing Then
            ' The list is cleared only after a successful call, so a failed fetch keeps the sites
            ' already shown.
            clbSites.Items.Clear()
            For Each dr As DataRow In dt.Rows
                ' The ID string is what gets matched against the comma-separated filter in Load
                ' and written back by DelayEvaluateCheckedItems.
                clbSites.Items.Add(New ItemWithID(modGeneral.NullToString(dr("siteName"), ""), dr("id").ToString))
            Next
        Else
            ReportStatus("Error Getting Sites: " & status)
        End If
    End Sub
    Private Sub btnFillSites_Click(sender As Object, e As EventArgs) Handles btnFillSites.Click
        FillSitesCombo()
    End Sub


    Private Sub btnCreateEventSubscriptions_Click(sender As Object, e As EventArgs) Handles btnCreateEventSubscriptions.Click
        CreateOrLoadTestConnect()
        Dim status = ""

        If _testSampleDM.GetStatus(status) Then
            ReportStatus("Connection Success!" & vbCrLf & status)
        Else
            ReportStatus("Connection Failure! " & vbCrLf & status)
            Exit Sub
        End If

        If _testSampleDM.CreateEventSubscriptions(status) Then
            ReportStatus("Subscription Creation Success!" & vbCrLf & status)
        Else
            ReportStatus("Subscription Creation Failure! " & vbCrLf & status)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' ItemCheck fires before the item's state changes, so CheckedItems still shows the old set
    ''' here. A one-shot 20 ms timer rebuilds the filter text after the change has landed. Nothing
    ''' happens while m_bLoadingForm is True.
    ''' </summary>
    Private Sub clbSites_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles clbSites.ItemCheck
        'fill or empty out the txtSiteIDFilter
        If m_bLoadingForm = False Then
            'use an event timer to delay by 20ms the final state of the list so the items get set properly
            Dim tmrCheckEvalTimer As New System.Threading.Timer(Sub(o) DelayEvaluateCheckedItems(), Nothing, 20, -1)
        End If
    End Sub
    Public Delegate Sub DelayEvaluateCheckedItemsDelegate()
    ''' <summary>
    ''' This runs as a timer callback on a thread-pool thread. BeginInvoke queues it again on the UI
    ''' thread before any control is touched.
    ''' </summary>
    Private Sub DelayEvaluateCheckedItems()
        'make sure we can call this back on the correct thread and call a pointer to ourself from the current invocation list
        If InvokeRequired Then
            BeginInvoke(New DelayEvaluateCheckedItemsDelegate(AddressOf DelayEvaluateCheckedItems))
            Exit Sub
        End If


        'parse the ID's into the text field
        Dim sList As String = ""
        For Each itm As ItemWithID In clbSites.CheckedItems
            sList &= itm.ID & ","
        Next
        ' For checked IDs 12 and 40 the loop builds "12,40," and the trim leaves "12,40". With
        ' nothing checked the filter becomes "".
        sList = sList.TrimEnd(New Char() {","})
        txtSiteIDFilter.Text = sList
    End Sub

    Private Sub ShowPasswords(sender As Object, e As EventArgs) Handles cbShowPassword.CheckedChanged
        If cbShowPassword.Checked Then
            ' A PasswordChar of Nothing (Chr 0) shows the text in plain form.
            txtPassword.PasswordChar = Nothing
            txtClientSecret.PasswordChar = Nothing
        Else
            txtPassword.PasswordChar = "*"
            txtClientSecret.PasswordChar = "*"
        End If
    End Sub


End Class
