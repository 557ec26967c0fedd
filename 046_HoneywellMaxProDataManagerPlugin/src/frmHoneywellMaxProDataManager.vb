' Provides a modal setup dialog that edits a Hashtable of connection and sync options for a
' HoneywellMaxProDataManager and can test a connection with them. ShowMaxproDataSetup stores the
' caller's table and database handle, and the Load handler copies each option into a control or
' fills in a default. Before any call to the manager, BuildOptionsHashTable turns the controls
' back into a cloned table and SetSettings passes that table on. A single manager instance is
' created lazily and reused by the site list, the connection test and password storage.
Imports DataManagerBase
Imports Ralvaria.Forms
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Public Class frmHoneywellMaxProDataManager

    ''' <summary>
    ''' Holds the caller's table while loading. BuildOptionsHashTable rebuilds a copy of it, so
    ''' keys it doesn't write are kept.
    ''' </summary>
    Dim m_htOptions As Hashtable

    Dim m_dbConn As cDb = Nothing
    Dim m_bLoadingForm As Boolean = True

    Private _HoneywellMaxProDM As HoneywellMaxProDataManager = Nothing

    Const DEFAULT_SERVER_URL As String = ""
    Const PAGESIZE As Integer = 100
    Const STARTINDEX As Integer = 0
    ''' <summary>
    ''' These numeric constants serve as defaults when a key is missing on load and as fallbacks in
    ''' BuildOptionsHashTable when a spinner holds zero or less.
    ''' </summary>
    Const PICTURES_PER_UPDATE As Integer = 100
    Const RECORDSCOUNT As Integer = 100
    Const DEFAULT_CLIENT_ID As String = "AandAClient"
    Const DEFAULT_CLIENT_SECRET As String = "secret"

    ''' <summary>
    ''' Holds the sites from the most recent GetAllSites call; LoadSites copies them into
    ''' cboSiteSelected.
    ''' </summary>
    Dim lstSites As List(Of ItemWithID)

    ''' <summary>
    ''' Each option is read only if its key exists, with a fallback per key. Most fallbacks are
    ''' blank or one of the constants, but download_pictures and enable_data_protect fall back to
    ''' checked. The numeric options go through CDec because NumericUpDown.Value is a Decimal.
    ''' </summary>
    Private Sub frmDataManager_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Try
            If m_htOptions IsNot Nothing Then
                If m_htOptions.ContainsKey("server_url") Then
                    txtHostURL.Text = CStr(m_htOptions("server_url"))
                Else
                    txtHostURL.Text = DEFAULT_SERVER_URL
                End If
                If m_htOptions.ContainsKey("userid") Then
                    txtUserName.Text = CStr(m_htOptions("userid"))
                Else
                    txtUserName.Text = ""
                End If

                If m_htOptions.ContainsKey("password") Then
                    txtPassword.Text = CStr(m_htOptions("password"))
                Else
                    txtPassword.Text = ""
                End If

                If m_htOptions.ContainsKey("apikey") Then
                    txtAPIKey.Text = CStr(m_htOptions("apikey"))
                Else
                    txtAPIKey.Text = ""
                End If


                If m_htOptions.ContainsKey("client_id") Then
                    txtClientID.Text = CStr(m_htOptions("client_id"))
                Else
                    txtClientID.Text = DEFAULT_CLIENT_ID
                End If


                If m_htOptions.ContainsKey("secret") Then
                    txtClientSecret.Text = CStr(m_htOptions("secret"))
                Else
                    txtClientSecret.Text = DEFAULT_CLIENT_SECRET
                End If

                If m_htOptions.ContainsKey("verbose_api_data") Then
                    chkVerboseLog.Checked = CBool(m_htOptions("verbose_api_data"))
                Else
                    chkVerboseLog.Checked = False
                End If

                If m_htOptions.ContainsKey("pagesize") Then
                    nudPageSize.Value = CDec(m_htOptions("pagesize"))
                Else
                    nudPageSize.Value = PAGESIZE
                End If

                If m_htOptions.ContainsKey("records_count") Then
                    nudRecordsCount.Value = CDec(m_htOptions("records_count"))
                Else
                    nudRecordsCount.Value = RECORDSCOUNT
                End If

                If m_htOptions.ContainsKey("pictures_per_update") Then
                    nudPicturesPerUpdate.Value = CDec(m_htOptions("pictures_per_update"))
                Else
                    nudPicturesPerUpdate.Value = PICTURES_PER_UPDATE
                End If

                If m_htOptions.ContainsKey("start_index") Then
                    nudStartIndex.Value = CDec(m_htOptions("start_index"))
                Else
                    nudStartIndex.Value = STARTINDEX
                End If

                If m_htOptions.ContainsKey("download_pictures") Then
                    chkDownloadPictures.Checked = CBool(m_htOptions("download_pictures"))
                Else
                    chkDownloadPictures.Checked = True
                End If

                If m_htOptions.ContainsKey("apply_index_for_custom_sync") Then
                    chkCustomSync.Checked = CBool(m_htOptions("apply_index_for_custom_sync"))
                Else
                    chkCustomSync.Checked = False
                End If

                If m_htOptions.ContainsKey("enable_data_protect") Then
                    chkDataProtect.Checked = CBool(m_htOptions("enable_data_protect"))
                Else
                    chkDataProtect.Checked = True
                End If

                ' This pass can only match items already in the combo. LoadSites clears the combo,
                ' so the pass after it reapplies the selection to the freshly loaded sites. The
                ' loop does not stop at a match, so the last item whose ID equals the stored value
                ' wins.
                If m_htOptions.ContainsKey("selected_site") Then
                    For Each item In cboSiteSelected.Items
                        If (CType(item, ItemWithID)).ID.Equals(m_htOptions("selected_site")) Then
                            cboSiteSelected.SelectedItem = item
                        End If
                    Next
                End If
            End If

            m_bLoadingForm = False

            ' Runs with the options as the caller passed them, not with a table rebuilt from the
            ' controls.
            LoadSites()  ' Load Sites

            If m_htOptions.ContainsKey("selected_site") Then
                For Each item In cboSiteSelected.Items
                    If (CType(item, ItemWithID)).ID.Equals(m_htOptions("selected_site")) Then
                        cboSiteSelected.SelectedItem = item
                    End If
                Next
            End If

        Catch ex As Exception
            ' Any failure while loading is logged as a warning, and the form stays open with
            ' whatever controls were filled before the error.
            DatabaseLogger.AddToDatabaseLog("Error in loading form : " + ex.Message, LOG_TYPE.WARNING, LOG_SOURCE.DESKTOP)
        End Try
    End Sub

    ''' <summary>
    ''' Flashes the label bold on cyan for 200 ms to draw attention to the new text. Me.Update
    ''' forces a repaint before Sleep blocks the UI thread; without it the flash would never be
    ''' drawn.
    ''' </summary>
    Private Sub ReportStatus(ByVal sStatus As String)
        lblStatus.Text = Now.ToLongTimeString + " : " & sStatus
        Dim clr As Color = lblStatus.BackColor
        Dim fnt As Font = lblStatus.Font
        lblStatus.BackColor = Color.Cyan
        lblStatus.Font = New Font(fnt, FontStyle.Bold)
        Me.Update()
        System.Threading.Thread.Sleep(200)
        lblStatus.BackColor = clr
        ' This reads back the bold font created above so it can be disposed once the original font
        ' is restored.
        Dim fntBold As Font = lblStatus.Font
        lblStatus.Font = fnt
        fntBold.Dispose()
    End Sub

    ''' <summary>
    ''' Pushes the current control values to the manager so the connection test uses unsaved edits,
    ''' not the stored options.
    ''' </summary>
    Private Sub CreateOrLoadTestConnect()
        If _HoneywellMaxProDM Is Nothing Then
            _HoneywellMaxProDM = New HoneywellMaxProDataManager
        End If
        BuildOptionsHashTable()
        _HoneywellMaxProDM.SetSettings(m_htOptions, m_dbConn)

    End Sub

    ''' <summary>
    ''' Work is done on a clone, so a connection test leaves the caller's table untouched until OK
    ''' hands back the rebuilt one.
    ''' </summary>
    Private Sub BuildOptionsHashTable()

        m_htOptions = If(m_htOptions Is Nothing, New Hashtable, CType(m_htOptions.Clone(), Hashtable))
        m_htOptions("server_url") = txtHostURL.Text

        m_htOptions("userid") = txtUserName.Text
        m_htOptions("password") = txtPassword.Text
        m_htOptions("apikey") = txtAPIKey.Text
        m_htOptions("client_id") = txtClientID.Text
        m_htOptions("secret") = txtClientSecret.Text
        m_htOptions("verbose_api_data") = chkVerboseLog.Checked
        m_htOptions("apply_index_for_custom_sync") = chkCustomSync.Checked

        ' A spinner value of zero or less is replaced by its constant; for example, a page size of
        ' 0 is stored as 100. Values set by the user are stored as Decimal, while fallbacks are
        ' stored as Integer.
        If nudPageSize.Value > 0 Then
            m_htOptions("pagesize") = nudPageSize.Value
        Else
            m_htOptions("pagesize") = PAGESIZE
        End If


        If nudPicturesPerUpdate.Value > 0 Then
            m_htOptions("pictures_per_update") = nudPicturesPerUpdate.Value
        Else
            m_htOptions("pictures_per_update") = PICTURES_PER_UPDATE
        End If

        If nudStartIndex.Value > 0 Then
            m_htOptions("start_index") = nudStartIndex.Value
        Else
            m_htOptions("start_index") = STARTINDEX
        End If

        If nudRecordsCount.Value > 0 Then
            m_htOptions("records_count") = nudRecordsCount.Value
        Else
            m_htOptions("records_count") = RECORDSCOUNT
        End If


        ' With no site selected, any selected_site kept in the cloned table stays as it was.
        If Not cboSiteSelected.SelectedItem Is Nothing Then
            Dim item As ItemWithID = cboSiteSelected.SelectedItem
            m_htOptions("selected_site") = item.ID
        End If
        m_htOptions("download_pictures") = chkDownloadPictures.Checked
        m_htOptions("enable_data_protect") = chkDataProtect.Checked

        ' The plain values written above are replaced here by the output of SavePasswordField,
        ' which receives the data protect setting and the manager. An empty API key is left as the
        ' plain empty text. The password is always passed through SavePasswordField, even when it
        ' is empty.
        If String.IsNullOrEmpty(txtAPIKey.Text) = False Then
            m_htOptions("apikey") = cBaseDataManager.SavePasswordField(chkDataProtect.Checked, txtAPIKey.Text, _HoneywellMaxProDM)
        End If

        m_htOptions("password") = cBaseDataManager.SavePasswordField(chkDataProtect.Checked, txtPassword.Text, _HoneywellMaxProDM)

    End Sub


    Private Sub btnTestConnect_Click(sender As System.Object, e As System.EventArgs) Handles btnTestConnect.Click
        CreateOrLoadTestConnect()
        Dim sStatus As String = ""
        ' GetStatus reports success as its return value and passes the detail text back through
        ' sStatus, which is shown only on failure.
        If _HoneywellMaxProDM.GetStatus(sStatus) Then
            ReportStatus("Connection Success!")
        Else
            ReportStatus("Connection Failure! " & vbNewLine & sStatus)
        End If
    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.EventArgs) Handles btnOK.Click
        ' Setting DialogResult closes the modal dialog, so ShowMaxproDataSetup can return the
        ' table built here.
        BuildOptionsHashTable()
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    ''' <summary>
    ''' Only the server URL, client ID and client secret are reset; every other control keeps its
    ''' value.
    ''' </summary>
    Private Sub btnDefaults_Click(sender As System.Object, e As System.EventArgs) Handles btnDefaults.Click
        m_bLoadingForm = True
        txtHostURL.Text = DEFAULT_SERVER_URL
        txtClientID.Text = DEFAULT_CLIENT_ID
        txtClientSecret.Text = DEFAULT_CLIENT_SECRET
        m_bLoadingForm = False
    End Sub


    ''' <summary>
    ''' htOptions is handed back only when the dialog result is OK. It is then the rebuilt table,
    ''' not the one passed in.
    ''' </summary>
    Public Function ShowMaxproDataSetup(ByRef htOptions As Hashtable, db As cDb) As DialogResult

        ' The table must be assigned before ShowDialog because the Load handler reads it when the
        ' form opens.
        m_htOptions = htOptions
        m_dbConn = db
        Dim diagReturn As DialogResult = Me.ShowDialog()
        If diagReturn = System.Windows.Forms.DialogResult.OK Then
            htOptions = m_htOptions
        End If
        Return diagReturn
    End Function

    ''' <summary>
    ''' The manager is created here if needed, since this is the first call that uses it during
    ''' load. If GetAllSites returns Nothing or an empty list, the combo is left empty.
    ''' </summary>
    Private Sub LoadSites()
        If _HoneywellMaxProDM Is Nothing Then
            _HoneywellMaxProDM = New HoneywellMaxProDataManager
        End If
        _HoneywellMaxProDM.SetSettings(m_htOptions, m_dbConn)
        cboSiteSelected.Items.Clear()
        lstSites = _HoneywellMaxProDM.GetAllSites()

        If Not lstSites Is Nothing AndAlso lstSites.Count > 0 Then
            For Each item In lstSites
                cboSiteSelected.Items.Add(item)
            Next
        End If

    End Sub

End Class
