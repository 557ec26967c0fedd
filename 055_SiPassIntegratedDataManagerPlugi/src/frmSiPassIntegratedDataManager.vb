''' <summary>
''' Edits the connection and sync options for a SiPassIntegratedDataManager, held in a Hashtable. A
''' caller runs ShowSiPassIntegratedDataSetup, which stores the caller's table and database
''' connection and then shows the form modally. Load fills the controls from that table, or from
''' defaults, then rebuilds the table from the controls and passes it and the connection to the
''' manager through SetSettings. Test Connect pushes the settings again, queries the status and
''' shows the returned token. OK rebuilds the table and closes the form, so the caller gets the new
''' table and the token text.
''' </summary>
Public Class frmSiPassIntegratedDataManager

    Private _SiPassIntegratedDM As SiPassIntegratedDataManager = Nothing
    Private Const DM_NAME As String = "localhost"
    Private Const HR_PORT_DEFAULT As String = "8745"
    Private Const MS_PORT_DEFAULT As String = "8744"
    Private Const PAGESIZE As Integer = 100

    Private m_htOptions As Hashtable
    Private m_dbConn As Ralvaria.Utilities.cDb = Nothing

    Private m_bLoadingForm As Boolean = True

#Region "Setup Form"

    Private Sub frmSiPassIntegratedDataManager_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' With no table, the controls keep their designer values, but the call below still builds
        ' a table from them.
        If m_htOptions IsNot Nothing Then

            If m_htOptions.ContainsKey("hr_server_ip") Then

                txtHRHostIP.Text = m_htOptions.Item("hr_server_ip")

            Else

                txtHRHostIP.Text = DM_NAME

            End If

            If m_htOptions.ContainsKey("ms_server_ip") Then

                txtMSHostIP.Text = m_htOptions.Item("ms_server_ip")

            Else

                txtMSHostIP.Text = DM_NAME

            End If

            If m_htOptions.ContainsKey("hr_port") Then
                txtHRPort.Text = m_htOptions.Item("hr_port")

            Else
                txtHRPort.Text = HR_PORT_DEFAULT

            End If


            If m_htOptions.ContainsKey("ms_port") Then
                txtMSPort.Text = m_htOptions.Item("ms_port")

            Else
                txtMSPort.Text = MS_PORT_DEFAULT

            End If

            If m_htOptions.ContainsKey("userid") Then

                txtUserID.Text = m_htOptions.Item("userid")

            Else
                txtUserID.Text = ""

            End If

            If m_htOptions.ContainsKey("password") Then

                txtPassword.Text = m_htOptions.Item("password")

            Else
                txtPassword.Text = ""

            End If

            If m_htOptions.ContainsKey("clientUniqueId") Then

                txtClientGUID.Text = m_htOptions.Item("clientUniqueId")

            Else
                txtClientGUID.Text = ""

            End If


            If m_htOptions.ContainsKey("token") Then
                lblToken.Text = m_htOptions.Item("token")

            Else
                lblToken.Text = ""

            End If

            If m_htOptions.ContainsKey("verbose_api_data") Then
                ' Hashtable items are Object, so these assignments rely on late-bound conversion,
                ' and a stored value that can't convert to the control's type throws here.
                chkVerboseLog.Checked = m_htOptions.Item("verbose_api_data")
            Else
                chkVerboseLog.Checked = False
            End If

            If m_htOptions.ContainsKey("pagesize") Then

                ' NumericUpDown throws if the stored value lies outside its Minimum and Maximum.
                nudPageSize.Value = m_htOptions.Item("pagesize")
            Else
                nudPageSize.Value = PAGESIZE

            End If


            If m_htOptions.ContainsKey("download_pictures") Then
                chkDownloadPictures.Checked = m_htOptions.Item("download_pictures")
            Else
                chkDownloadPictures.Checked = True

            End If



            If m_htOptions.ContainsKey("delete_data_on_full_sync") Then
                chkDeleteOnFullSync.Checked = m_htOptions.Item("delete_data_on_full_sync")
            Else
                chkDeleteOnFullSync.Checked = True

            End If


        End If

        m_bLoadingForm = False

        ' This replaces m_htOptions with a table rebuilt from the controls.
        CreateOrLoadTestConnect()

    End Sub


    Private Sub ReportStatus(ByVal sStatus As String)

        lblStatus.Text = Now.ToLongTimeString() + " : " + sStatus

        Dim sngOriginalColor = lblStatus.BackColor
        Dim fntOriginal = lblStatus.Font
        lblStatus.BackColor = Color.Cyan
        lblStatus.Font = New System.Drawing.Font(fntOriginal, FontStyle.Bold)
        ' Sleep blocks the UI thread, so the label must be repainted now or the cyan bold
        ' highlight would never appear.
        Update()
        System.Threading.Thread.Sleep(200)
        lblStatus.BackColor = sngOriginalColor
        ' This holds the bold font created above, so it can be disposed once the original font is
        ' restored.
        Dim fntBold = lblStatus.Font
        lblStatus.Font = fntOriginal
        fntBold.Dispose()

    End Sub


    Private Sub CreateOrLoadTestConnect()

        ' One manager is created per form and reused by later Test Connect clicks.
        If _SiPassIntegratedDM Is Nothing Then
            _SiPassIntegratedDM = New SiPassIntegratedDataManager()
        End If

        ' The table must be rebuilt first so the manager receives the current control values.
        BuildOptionsHashTable()
        _SiPassIntegratedDM.SetSettings(m_htOptions, m_dbConn)

    End Sub

    Private Sub BuildOptionsHashTable()

        ' A fresh table drops any caller keys not written below, including "token", which is read
        ' on Load but is returned only through the ByRef token argument.
        m_htOptions = New Hashtable()

        m_htOptions.Item("ms_server_ip") = txtMSHostIP.Text
        m_htOptions.Item("hr_server_ip") = txtHRHostIP.Text

        m_htOptions.Item("hr_port") = txtHRPort.Text
        m_htOptions.Item("ms_port") = txtMSPort.Text

        m_htOptions.Item("userid") = txtUserID.Text
        m_htOptions.Item("password") = txtPassword.Text
        m_htOptions.Item("clientUniqueId") = txtClientGUID.Text


        m_htOptions.Item("verbose_api_data") = chkVerboseLog.Checked

        ' The value is a Decimal, so a stored page size may be a Decimal or the Integer constant.
        ' A value of 0 becomes 100.
        If nudPageSize.Value > 0 Then
            m_htOptions.Item("pagesize") = nudPageSize.Value
        Else
            m_htOptions.Item("pagesize") = PAGESIZE
        End If

        m_htOptions.Item("download_pictures") = chkDownloadPictures.Checked
        m_htOptions.Item("delete_data_on_full_sync") = chkDeleteOnFullSync.Checked


    End Sub

#End Region

#Region "Button Click Handlers"

    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click

        CreateOrLoadTestConnect()

        Dim sStatus As String = ""

        ' On failure, the text placed in sStatus is added to the message below.
        Dim success = _SiPassIntegratedDM.GetStatus(sStatus)

        ' The label is updated even when the test fails, and the caller receives this text even on
        ' Cancel.
        lblToken.Text = _SiPassIntegratedDM.GetToken()

        If success Then
            ReportStatus("Connection Success!")

        Else
            ReportStatus("Connection Failure! " + vbNewLine + sStatus)

        End If

    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click

        ' The table is rebuilt so edits made after the last Test Connect are kept. Settings are
        ' not pushed to the manager here.
        BuildOptionsHashTable()


        ' Setting DialogResult closes the modal form and ends ShowDialog.
        DialogResult = Windows.Forms.DialogResult.OK

    End Sub

    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click

        ' User ID, password, client GUID and verbose logging are left as they are.
        ' Delete-on-full-sync is set to False here, while Load treats a missing key as True.
        m_bLoadingForm = True

        txtHRHostIP.Text = DM_NAME
        txtMSHostIP.Text = DM_NAME

        txtHRPort.Text = HR_PORT_DEFAULT
        txtMSPort.Text = MS_PORT_DEFAULT
        nudPageSize.Value = PAGESIZE
        chkDownloadPictures.Checked = True

        chkDeleteOnFullSync.Checked = False

        m_bLoadingForm = False

    End Sub

#End Region

#Region "Accessor Methods"
    Public Function ShowSiPassIntegratedDataSetup(ByRef htOptions As Hashtable, ByVal db As Ralvaria.Utilities.cDb, ByRef token As String) As System.Windows.Forms.DialogResult

        ' This table is replaced on Load, and on Test Connect and OK, so on OK the caller gets
        ' back a different table.
        m_htOptions = htOptions

        m_dbConn = db

        Dim result = Me.ShowDialog()

        ' The token is read from the label whatever the dialog result.
        token = lblToken.Text


        If result = Windows.Forms.DialogResult.OK Then
            htOptions = m_htOptions
        End If

        Return result

    End Function
#End Region

    Private Sub btnGenerateGUID_Click(sender As Object, e As EventArgs) Handles btnGenerateGUID.Click
        ' This gives a new random GUID in the hyphenated 36-character form.
        txtClientGUID.Text = System.Guid.NewGuid().ToString()
    End Sub
End Class
