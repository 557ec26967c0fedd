''' <summary>
''' Edits the settings of the Avigilon ACM data manager in a modal dialog, using a Hashtable of
''' options and a database connection supplied by ShowAvigilonACMDataSetup. On load, stored values
''' or built-in defaults fill the controls, and the zone combos and custom-field mapping are loaded
''' from the database. BuildOptionsHashTable then turns the controls back into a fresh Hashtable.
''' That table is handed to a shared AvigilonACMDataManager instance for connection tests and merged
''' into the caller's table only when OK is pressed.
''' </summary>
Public Class frmAvigilonACMDataManager
    Dim m_htOptions As Hashtable                                        '  the current settings for the data manager
    Dim m_dbConn As Ralvaria.Utilities.cDb = Nothing                    '  the database to use for testing
    ''' <summary>
    ''' True until the Load handler finishes; btnDefaults sets it again while it reruns Load.
    ''' </summary>
    Dim m_bLoadingForm As Boolean = True
    ''' <summary>
    ''' Created on first need and reused, so each test connection gets the latest settings through
    ''' SetSettings instead of a new instance.
    ''' </summary>
    Dim _testAvigilon As AvigilonACMDataManager = Nothing
    Const DEFAULT_SAMPLE_NAME As String = "Sample Data Manager"

    Private Sub frmAvigilonACMDataManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim htCFCurrentMap As New Hashtable                                                                     '  HashTable for current custom field map

        ' When no options table was given, none of the defaults below are applied and the zone
        ' combos are not filled, so the controls keep their designer values.
        If m_htOptions IsNot Nothing Then
            If m_htOptions.ContainsKey("server_ip") Then
                txtServer.Text = m_htOptions.Item("server_ip")
            Else : txtServer.Text = "192.168.1.201"
            End If
            If m_htOptions.ContainsKey("server_port") Then
                txtServerPort.Text = m_htOptions.Item("server_port")
            Else : txtServerPort.Text = "443"
            End If
            If m_htOptions.ContainsKey("username") Then
                txtUserName.Text = m_htOptions.Item("username")
            Else : txtUserName.Text = "admin"
            End If
            If m_htOptions.ContainsKey("password") Then
                txtPassword.Text = m_htOptions.Item("password")
            Else : txtPassword.Text = ""
            End If
            If m_htOptions.ContainsKey("use_ssl") Then
                chkUseSSL.Checked = m_htOptions.Item("use_ssl")
            Else : chkUseSSL.Checked = True
            End If
            If m_htOptions.ContainsKey("validate_ssl_cert") Then
                chkValidateSSL.Checked = m_htOptions.Item("validate_ssl_cert")
            Else : chkValidateSSL.Checked = True
            End If
            If m_htOptions.ContainsKey("verbose_api_data") Then
                chkVerboseAPIData.Checked = m_htOptions.Item("verbose_api_data")
            Else : chkVerboseAPIData.Checked = False
            End If
            Dim dt As DataTable                                 '  Datatable to store the places
            ' Only zones with an external id that are not soft-deleted are offered as from/to
            ' choices; both combos share this one result.
            dt = m_dbConn.GetDataTableBySQL("SELECT name, id FROM zones WHERE external_id IS NOT NULL AND deleted_at IS NULL", Nothing, Nothing, "")
            If dt IsNot Nothing Then
                FillToFromCombo(cboZoneFrom, dt)
                FillToFromCombo(cboZoneTo, dt)
            End If
            ' A missing or null stored id becomes -1, which selects the blank placeholder that
            ' FillToFromCombo puts first.
            If m_htOptions.ContainsKey("from_zone_id") Then Ralvaria.Forms.ItemWithID.SetComboEntry(cboZoneFrom, Ralvaria.Utilities.NullToInteger(m_htOptions.Item("from_zone_id"), -1), False)
            If m_htOptions.ContainsKey("to_zone_id") Then Ralvaria.Forms.ItemWithID.SetComboEntry(cboZoneTo, Ralvaria.Utilities.NullToInteger(m_htOptions.Item("to_zone_id"), -1), False)
            If m_htOptions.ContainsKey("use_local_grant_for_success") Then
                chkUseLocalGrant.Checked = m_htOptions.Item("use_local_grant_for_success")
            Else : chkUseLocalGrant.Checked = True
            End If
            If m_htOptions.ContainsKey("xml_events_port") Then
                txtXMLEventsPort.Text = m_htOptions.Item("xml_events_port")
            Else : txtXMLEventsPort.Text = ""
            End If
            If m_htOptions.ContainsKey("partial_sync_users") Then
                chkPartialUsers.Checked = m_htOptions.Item("partial_sync_users")
            Else : chkPartialUsers.Checked = True
            End If
            If m_htOptions.ContainsKey("postgre_ip_address") Then
                txtPostGREIP.Text = m_htOptions.Item("postgre_ip_address")
            Else : txtPostGREIP.Text = ""
            End If
            If m_htOptions.ContainsKey("postgre_port") Then
                txtPostGREPort.Text = m_htOptions.Item("postgre_port")
            Else : txtPostGREPort.Text = ""
            End If
            If m_htOptions.ContainsKey("postgre_database") Then
                txtPostGREDatabase.Text = m_htOptions.Item("postgre_database")
            Else : txtPostGREDatabase.Text = "TransactionDB"
            End If
            If m_htOptions.ContainsKey("postgre_username") Then
                txtPostGREUsername.Text = m_htOptions.Item("postgre_username")
            Else : txtPostGREUsername.Text = ""
            End If
            If m_htOptions.ContainsKey("postgre_password") Then
                txtPostGREPassword.Text = m_htOptions.Item("postgre_password")
            Else : txtPostGREPassword.Text = ""
            End If

            Dim slCustomText As New List(Of String)
            If m_htOptions.ContainsKey("CustomFields") Then
                For iIndex As Int32 = 1 To 16
                    Dim sField As String = "CustomText" & iIndex.ToString
                    slCustomText.Add(sField)
                Next
                ' The stored map replaces the empty table, so the custom-field control shows the
                ' saved mappings; without the key it starts unmapped.
                htCFCurrentMap = m_htOptions.Item("CustomFields")
            End If
            If _testAvigilon Is Nothing Then _testAvigilon = New AvigilonACMDataManager
            CtlCustomFields1.LoadDictionaryOfCustomFields(htCFCurrentMap, _testAvigilon.GetTableDataFields(DataManagerBase.modDataManagerEnums.LISTS.USERS), Nothing, GetListOfUDFs)
        End If
        ' Builds m_htOptions again from the controls just filled, so from here on it holds only
        ' the keys this form writes, not the caller's table.
        m_bLoadingForm = False
        CreateOrLoadTestConnect()
        ' Called after SetSettings so the list of user fields is taken from the data manager that
        ' now has the form's settings.
        Dim slAvigilonFields As List(Of String) = _testAvigilon.GetTableDataFields(DataManagerBase.modDataManagerEnums.LISTS.USERS)
        CtlCustomFields1.LoadDictionaryOfCustomFields(htCFCurrentMap, slAvigilonFields, Nothing, GetListOfUDFs())
    End Sub

    Public Function GetListOfUDFs() As List(Of Ralvaria.Models.UDFData)
        Dim udfList As New List(Of Ralvaria.Models.UDFData)
        ' Rows come back sorted by display_index, and soft-deleted UDFs are skipped; a Nothing
        ' result yields an empty list.
        Dim tbl As DataTable = m_dbConn.GetDataTableBySQL("SELECT * FROM udfs WHERE deleted_at IS NULL ORDER BY display_index asc", Nothing, Nothing, "")
        If tbl IsNot Nothing Then
            For Each row As DataRow In tbl.Rows
                udfList.Add(New Ralvaria.Models.UDFData(row))
            Next
        End If
        Return udfList
    End Function


    Private Sub FillToFromCombo(lb As ComboBox, dt As DataTable)
        lb.Items.Clear()
        ' The blank entry with id -1 lets the user pick no zone, and it matches the -1 fallback
        ' used when reading and saving zone ids.
        lb.Items.Add(New Ralvaria.Forms.ItemWithID("", -1))
        For Each dr As DataRow In dt.Rows
            ' A null zone name is shown as an empty string, but the id is stored as the raw column
            ' value.
            lb.Items.Add(New Ralvaria.Forms.ItemWithID(Ralvaria.Utilities.NullToString(dr.Item("name"), ""), dr.Item("id")))
        Next
    End Sub


    Private Sub ReportStatus(sStatus As String)
        ' For example, a status becomes "10:15:02 AM : Connection Success!" followed by the detail
        ' on the next line.
        lblStatus.Text = Now.ToLongTimeString & " : " & sStatus
        Dim DefBackColor As Color = lblStatus.BackColor
        Dim DefFont As Font = lblStatus.Font
        Dim BoldFont As New Font(DefFont.FontFamily, DefFont.Size, FontStyle.Bold)
        lblStatus.BackColor = Color.Cyan
        lblStatus.Font = BoldFont
        ' Forces a repaint so the cyan bold highlight is visible before the thread sleeps; the 200
        ' ms pause blocks the UI thread and gives a short flash.
        Me.Update()
        Threading.Thread.Sleep(200)
        lblStatus.BackColor = DefBackColor
        lblStatus.Font = DefFont
        ' Disposed only after the label has been given its original font back, so the label never
        ' holds a disposed font.
        BoldFont.Dispose()
    End Sub

    Private Sub CreateOrLoadTestConnect()
        '   CREATE OR LOAD the test data manager w/hashTable of DM Options
        If _testAvigilon Is Nothing Then _testAvigilon = New AvigilonACMDataManager
        ' Rebuilding first means a test uses whatever is in the controls now, including edits that
        ' have not been accepted.
        BuildOptionsHashTable()
        _testAvigilon.SetSettings(m_htOptions, m_dbConn)        '  pass the DB to the functions as well as the options hashtable
    End Sub

    Private Sub BuildOptionsHashTable()
        '   Load the Settings hashTable field with the data in the dialog box
        m_htOptions = New Hashtable
        m_htOptions("server_ip") = txtServer.Text
        m_htOptions("server_port") = txtServerPort.Text
        m_htOptions("username") = txtUserName.Text
        m_htOptions("password") = txtPassword.Text
        m_htOptions("validate_ssl_cert") = chkValidateSSL.Checked
        m_htOptions("use_ssl") = chkUseSSL.Checked
        m_htOptions("verbose_api_data") = chkVerboseAPIData.Checked
        ' Saves -1 when no zone or the blank placeholder is selected.
        m_htOptions("from_zone_id") = Ralvaria.Forms.ItemWithID.GetComboIDValue(cboZoneFrom, -1)
        m_htOptions("to_zone_id") = Ralvaria.Forms.ItemWithID.GetComboIDValue(cboZoneTo, -1)
        m_htOptions("use_local_grant_for_success") = chkUseLocalGrant.Checked
        m_htOptions("xml_events_port") = txtXMLEventsPort.Text
        m_htOptions("partial_sync_users") = chkPartialUsers.Checked
        m_htOptions("postgre_ip_address") = txtPostGREIP.Text
        m_htOptions("postgre_port") = txtPostGREPort.Text
        m_htOptions("postgre_database") = txtPostGREDatabase.Text
        m_htOptions("postgre_username") = txtPostGREUsername.Text
        m_htOptions("postgre_password") = txtPostGREPassword.Text
        ' Stored under the same key the Load handler reads, so the mappings survive a reopen of
        ' the dialog.
        m_htOptions("CustomFields") = CtlCustomFields1.GetDictionaryOfCustomFields(Nothing)
    End Sub

    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
        ' The same instance is reused, but SetSettings receives the current control values on
        ' every click.
        CreateOrLoadTestConnect()
        Dim sStatus As String = ""
        ' The text in sStatus is appended to the message whether the check passes or fails.
        If _testAvigilon.GetStatus(sStatus) Then
            ReportStatus("Connection Success!" & vbCrLf & sStatus)
        Else
            ReportStatus("Connection Failure! " & vbCrLf & sStatus)
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Must run before DialogResult is set, because setting it closes the modal dialog and the
        ' caller's merge reads m_htOptions.
        BuildOptionsHashTable()
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
        m_bLoadingForm = True
        ' An empty table rather than Nothing, so the Load handler takes its defaults branch for
        ' every key, for example port "443" with SSL on and database "TransactionDB".
        m_htOptions = New Hashtable
        ' Reruns the full load, so the zone combos and custom fields are refilled and the test
        ' data manager gets the default settings.
        frmAvigilonACMDataManager_Load(sender, e)
        m_bLoadingForm = False
    End Sub

    Public Function ShowAvigilonACMDataSetup(ByRef htOptions As Hashtable, db As Ralvaria.Utilities.cDb) As DialogResult
        m_htOptions = htOptions
        m_dbConn = db
        ' Blocks until the dialog closes; the Load handler runs during this call and replaces
        ' m_htOptions.
        Dim rtn As DialogResult = ShowDialog()
        ' The caller's table is only updated when the dialog is accepted. Values from the controls
        ' are merged into it, so keys not shown on the form are kept.
        If rtn = DialogResult.OK Then
            If htOptions Is Nothing Then
                ' The table is passed ByRef, so a caller that passed Nothing gets the form's newly
                ' built table back.
                htOptions = m_htOptions
            Else
                For Each key As Object In m_htOptions.Keys
                    htOptions(key) = m_htOptions(key)
                Next
            End If
        End If
        Return rtn
    End Function

End Class
