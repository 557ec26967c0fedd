' Implements a setup dialog that edits the connection and field-mapping options of a Maxxess data
' manager, which are held as a Hashtable with string keys. ShowMaxxessDataSetup passes in the
' option table, the database and the GUID, then shows the form. Load copies the options into the
' controls, and CreateOrLoadTestConnect then rebuilds the table from those controls and hands it
' to a MaxxessDataManager used to probe the server. Load and Test Connect fill the badge and user
' mapping controls and the template check list from that manager and the udfs table. OK rebuilds
' the table once more, and the caller receives it only when the dialog returns OK.
Imports Ralvaria.Utilities
Imports Ralvaria.Models
Imports Ralvaria.Forms
Imports DataManagerBase

Public Class frmMaxxessDataManagerPlugin
    ''' <summary>
    ''' Option table shared by every method. Load reads it into the controls, then
    ''' BuildOptionsHashTable replaces it wholesale with the control values.
    ''' </summary>
    Private m_htOptions As Hashtable
    ''' <summary>
    ''' Database used for the udfs query and passed to the manager with the options. It must be set
    ''' before Load runs, which ShowMaxxessDataSetup does.
    ''' </summary>
    Private m_dbConn As cDb = Nothing
    Private m_bLoadingForm As Boolean = True
    Private m_DMGuid As Guid
    ''' <summary>
    ''' When this is Nothing, CreateOrLoadTestConnect skips the lookup by m_DMGuid and relies on its
    ''' own MaxxessDataManager.
    ''' </summary>
    Private m_ExternalDataManager As IExternalDataManager = Nothing
    ''' <summary>
    ''' Manager used to probe the server and to list fields and templates. It is created once and
    ''' reused, and each CreateOrLoadTestConnect refreshes its settings.
    ''' </summary>
    Private _testConnect As MaxxessDataManager = Nothing

    ''' <summary>
    ''' Snapshot of the checked templates taken by Test Connect, so their check marks survive the
    ''' list being reloaded.
    ''' </summary>
    Dim m_lstTemplates As New List(Of Ralvaria.Forms.ItemWithID)

    ''' <summary>
    ''' Restores the saved options into the controls, falling back to defaults for missing keys. It
    ''' then connects a test manager and fills the mapping controls and template list from it.
    ''' </summary>
    Private Sub frmMaxxessDataManagerPlugin_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The mapping tables and template IDs are kept in locals because CreateOrLoadTestConnect
        ' below rebuilds m_htOptions from the controls, and at that point the mapping controls and
        ' template list do not yet hold the saved values.
        Dim htBadgeCustomFields As New Hashtable
        Dim htUserCustomFields As New Hashtable
        Dim lstTemplateIDs As List(Of Integer) = Nothing

        ' initialize the controls from the existing options,
        ' falling back to defaults for missing ones
        If Not m_htOptions Is Nothing Then

            If m_htOptions.ContainsKey("server_ip") Then
                txtServerIP.Text = CStr(m_htOptions("server_ip"))
            Else
                txtServerIP.Text = "localhost"
            End If

            If m_htOptions.ContainsKey("port") Then
                txtServerPort.Text = CStr(m_htOptions("port"))
            Else
                txtServerPort.Text = ""
            End If

            If m_htOptions.ContainsKey("username") Then
                txtUsername.Text = CStr(m_htOptions("username"))
            Else
                txtUsername.Text = ""
            End If

            If m_htOptions.ContainsKey("password") Then
                txtPassword.Text = CStr(m_htOptions("password"))
            Else
                txtPassword.Text = ""
            End If

            If m_htOptions.ContainsKey("validate_ssl") Then
                chkValidateCert.Checked = CBool(m_htOptions("validate_ssl"))
            Else
                chkValidateCert.Checked = False
            End If

            If m_htOptions.ContainsKey("use_ssl") Then
                chkUseSSL.Checked = CBool(m_htOptions("use_ssl"))
            Else
                chkUseSSL.Checked = False
            End If

            If m_htOptions.ContainsKey("page_size") Then
                ' page_size comes back as the Decimal written by BuildOptionsHashTable. A value
                ' outside the control's Minimum/Maximum makes the NumericUpDown throw
                ' ArgumentOutOfRangeException.
                nudPageSize.Value = CDec(m_htOptions("page_size"))
            Else
                nudPageSize.Value = 100
            End If

            'MapTab
            If m_htOptions.ContainsKey("custom_fields_badges") Then
                htBadgeCustomFields = CType(m_htOptions("custom_fields_badges"), Hashtable)
            End If

            If m_htOptions.ContainsKey("custom_fields_users") Then
                htUserCustomFields = CType(m_htOptions("custom_fields_users"), Hashtable)
            End If

            If m_htOptions.ContainsKey("events_port") Then
                txtEventsPort.Text = CStr(m_htOptions("events_port"))
            Else
                txtEventsPort.Text = "1727"
            End If

            If m_htOptions.ContainsKey("no_pictures") Then
                chkNoPictures.Checked = CBool(m_htOptions("no_pictures"))
            Else
                chkNoPictures.Checked = False
            End If

            If m_htOptions.ContainsKey("cardholder_expiration_dates") Then
                chkCardholderExpirationDates.Checked = CBool(m_htOptions("cardholder_expiration_dates"))
            Else
                chkCardholderExpirationDates.Checked = True
            End If

            If m_htOptions.ContainsKey("lstTemplateIDs") Then
                ' Example: "3,7" gives [3, 7], and those templates are pre-checked further down.
                lstTemplateIDs = ParseTemplatesList(CStr(m_htOptions("lstTemplateIDs")))
            End If

            If m_htOptions.ContainsKey("sync_cardholder_udf") Then
                ' Setting this raises chkSyncUDFs_CheckedChanged, which enables the template list
                ' only when UDF sync is off.
                chkSyncUDFs.Checked = CBool(m_htOptions("sync_cardholder_udf"))
            Else
                chkSyncUDFs.Checked = True
            End If

        End If

        m_bLoadingForm = False
        ' Order matters here: the controls now hold the saved values, so the option table rebuilt
        ' and passed to the manager matches them.
        CreateOrLoadTestConnect(m_ExternalDataManager)
        Dim sStatus As String = ""

        If Not _testConnect Is Nothing Then
            Dim lstUDFDatas As New List(Of UDFData)
            Dim sSql As String = "SELECT * FROM udfs WHERE deleted_at IS NULL"
            ' Only UDF rows that are not soft-deleted are offered to the user mapping.
            Dim dtFieldsHeaders As DataTable = m_dbConn.GetDataTableBySQL(sSql)
            If (dtFieldsHeaders IsNot Nothing) Then
                For Each objRow As DataRow In dtFieldsHeaders.Rows
                    lstUDFDatas.Add(New Ralvaria.Models.UDFData(objRow))
                Next
            End If
            ' When the server answers, both mapping controls get its field lists. Otherwise the
            ' else branch passes Nothing in that place and only the local field sources are
            ' offered.
            If _testConnect.GetStatus(sStatus) Then
                ctlCustomBadgeFields.LoadDictionaryOfCustomFields(htBadgeCustomFields, _testConnect.GetTableDataFields(modDataManagerEnums.LISTS.BADGES),
                                                      modDataManagerTypeHelper.GetFieldsForDataType(GetType(Ralvaria.Models.BadgeData)),
                                                      Nothing)

                ctlCustomUserFields.LoadDictionaryOfCustomFields(htUserCustomFields, _testConnect.GetTableDataFields(modDataManagerEnums.LISTS.USERS),
                                                       Nothing, lstUDFDatas)

                chkListTemplates.Items.Clear()

                ' Templates are fetched only when saved IDs exist. With none saved, the list stays
                ' empty until Test Connect is pressed.
                If Not lstTemplateIDs Is Nothing Then
                    If lstTemplateIDs.Count > 0 Then
                        Dim lstLTs As List(Of Ralvaria.Forms.ItemWithID) = _testConnect.GetListTemplates(sStatus)
                        If lstLTs.Count > 0 Then
                            For Each objLT In lstLTs
                                ' Each server template is added, checked when its ID is in the
                                ' saved list.
                                chkListTemplates.Items.Add(objLT, lstTemplateIDs.Contains(objLT.ID))
                            Next
                        End If
                    End If
                End If
            Else
                ctlCustomBadgeFields.LoadDictionaryOfCustomFields(htBadgeCustomFields, Nothing,
                                                       modDataManagerTypeHelper.GetFieldsForDataType(GetType(Ralvaria.Models.BadgeData)),
                                                       Nothing)

                ctlCustomUserFields.LoadDictionaryOfCustomFields(htUserCustomFields, Nothing,
                                                       Nothing, lstUDFDatas)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Writes the message behind the current long time and briefly flashes the label cyan and bold.
    ''' The label's own colour and font are restored afterwards.
    ''' </summary>
    Private Sub ReportStatus(sStatus As String)
        lblStatus.Text = DateAndTime.Now.ToLongTimeString & " : " & sStatus
        Dim origColor As Color = lblStatus.BackColor
        lblStatus.BackColor = Color.Cyan
        Dim origFont As Font = lblStatus.Font
        Dim boldFont As New Font(origFont, FontStyle.Bold)
        lblStatus.Font = boldFont
        ' Update paints the cyan bold state, then the UI thread is blocked for 200 ms before the
        ' colour and font are restored.
        Me.Update()
        System.Threading.Thread.Sleep(200)
        lblStatus.BackColor = origColor
        lblStatus.Font = origFont
        ' The bold copy is disposed only after the original font is back on the label, so the
        ' label never holds a disposed font.
        boldFont.Dispose()
    End Sub

    ''' <summary>
    ''' Uses the manager already loaded for m_DMGuid when one is returned, and otherwise keeps the
    ''' existing instance or creates one. It then always rebuilds the option table from the controls
    ''' and pushes it, with the database, into the manager. DirectCast throws InvalidCastException
    ''' if the loaded manager is of another type.
    ''' </summary>
    Private Sub CreateOrLoadTestConnect(dm As IExternalDataManager)
        If Not dm Is Nothing Then
            ' get the datamanager loaded in the system
            _testConnect = DirectCast(dm.GetInternalDM(m_DMGuid), MaxxessDataManager)
        End If

        If _testConnect Is Nothing Then
            _testConnect = New MaxxessDataManager()
        End If

        ' refresh these
        BuildOptionsHashTable()
        _testConnect.SetSettings(m_htOptions, m_dbConn)
    End Sub

    ''' <summary>
    ''' Resets the connection fields to the same defaults Load falls back on. Each mapping control
    ''' is handed its own current dictionary, so existing mappings are kept and only the available
    ''' field lists are refreshed. chkSyncUDFs and the template list are left as they are.
    ''' </summary>
    Private Sub SetDefaults()
        txtServerIP.Text = "localhost"
        txtServerPort.Text = ""

        txtUsername.Text = ""
        txtPassword.Text = ""
        chkValidateCert.Checked = False
        chkUseSSL.Checked = False
        nudPageSize.Value = 100
        txtEventsPort.Text = "1727"

        chkNoPictures.Checked = False
        chkCardholderExpirationDates.Checked = True

        Dim lstUDFDatas As New List(Of UDFData)
        Dim sSql As String = "SELECT * FROM udfs WHERE deleted_at IS NULL"
        Dim dtFieldsHeaders As DataTable = m_dbConn.GetDataTableBySQL(sSql)
        If (dtFieldsHeaders IsNot Nothing) Then
            For Each objRow As DataRow In dtFieldsHeaders.Rows
                lstUDFDatas.Add(New Ralvaria.Models.UDFData(objRow))
            Next
        End If

        ' Unlike Load and Test Connect, server field lists are requested here without first
        ' checking GetStatus.
        If Not _testConnect Is Nothing Then
            'MapTab
            ctlCustomBadgeFields.LoadDictionaryOfCustomFields(ctlCustomBadgeFields.GetDictionaryOfCustomFields(), _testConnect.GetTableDataFields(modDataManagerEnums.LISTS.BADGES),
                                                  modDataManagerTypeHelper.GetFieldsForDataType(GetType(Ralvaria.Models.BadgeData)),
                                                  Nothing)

            ctlCustomUserFields.LoadDictionaryOfCustomFields(ctlCustomUserFields.GetDictionaryOfCustomFields(), _testConnect.GetTableDataFields(modDataManagerEnums.LISTS.USERS),
                                                  Nothing, lstUDFDatas)

        Else
            'MapTab
            ctlCustomBadgeFields.LoadDictionaryOfCustomFields(ctlCustomBadgeFields.GetDictionaryOfCustomFields(), Nothing,
                                                  modDataManagerTypeHelper.GetFieldsForDataType(GetType(Ralvaria.Models.BadgeData)),
                                                  Nothing)

            ctlCustomUserFields.LoadDictionaryOfCustomFields(ctlCustomUserFields.GetDictionaryOfCustomFields(), Nothing,
                                                  Nothing, lstUDFDatas)
        End If
    End Sub

    ''' <summary>
    ''' Builds a fresh table purely from the controls, so any key not written here disappears from
    ''' the options.
    ''' </summary>
    Private Sub BuildOptionsHashTable()
        m_htOptions = New Hashtable

        m_htOptions("server_ip") = txtServerIP.Text
        m_htOptions("port") = txtServerPort.Text
        m_htOptions("username") = txtUsername.Text
        m_htOptions("password") = txtPassword.Text
        m_htOptions("validate_ssl") = chkValidateCert.Checked
        m_htOptions("use_ssl") = chkUseSSL.Checked
        ' Stored as Decimal, the NumericUpDown value type.
        m_htOptions("page_size") = nudPageSize.Value
        m_htOptions("no_pictures") = chkNoPictures.Checked

        'MapTab
        m_htOptions("custom_fields_badges") = ctlCustomBadgeFields.GetDictionaryOfCustomFields()
        m_htOptions("custom_fields_users") = ctlCustomUserFields.GetDictionaryOfCustomFields()
        m_htOptions("events_port") = txtEventsPort.Text
        m_htOptions("cardholder_expiration_dates") = Me.chkCardholderExpirationDates.Checked
        m_htOptions("sync_cardholder_udf") = chkSyncUDFs.Checked

        ' IDs and names are stored as separate comma-joined strings in check-list order. For
        ' example, checked templates 3 "Staff" and 7 "Visitors" give "3,7" and "Staff,Visitors".
        Dim strIDList As String = BuildTemplatesList()
        Dim lstTemplateNames As New List(Of String)

        For Each objItem In chkListTemplates.CheckedItems
            lstTemplateNames.Add(CType(objItem, ItemWithID).Name)
        Next

        m_htOptions("lstTemplateIDs") = strIDList
        m_htOptions("lstTemplateNames") = String.Join(",", lstTemplateNames)
    End Sub

    ''' <summary>
    ''' Walks the check list by index and joins the IDs of the checked items. With none checked, the
    ''' result is an empty string. Items(i).ID is resolved late-bound on the item object.
    ''' </summary>
    Private Function BuildTemplatesList() As String
        Dim lstTemplateIDs As New List(Of Integer)

        For i As Integer = 0 To chkListTemplates.Items.Count - 1
            If chkListTemplates.GetItemChecked(i) Then
                lstTemplateIDs.Add(chkListTemplates.Items(i).ID)
            End If
        Next
        Return If(lstTemplateIDs Is Nothing, "", If(lstTemplateIDs.ToArray Is Nothing, "", String.Join(",", lstTemplateIDs.ToArray)))
    End Function

    ''' <summary>
    ''' Inverse of BuildTemplatesList. Empty and non-numeric entries are skipped, so "3,,x,7" yields
    ''' [3, 7], and an empty string yields an empty list.
    ''' </summary>
    Private Function ParseTemplatesList(sList As String) As List(Of Integer)
        Dim lstTemplates As New List(Of Integer)

        Dim items As String() = sList.Split(","c)

        For Each item As String In items
            If Not String.IsNullOrEmpty(item) Then
                Dim out_value As Integer = -1
                If Integer.TryParse(item, out_value) Then
                    lstTemplates.Add(out_value)
                End If
            End If
        Next

        Return lstTemplates
    End Function

    ''' <summary>
    ''' Pushes the current control values into the manager and probes the server. On success it
    ''' reloads both mapping controls and the template list while keeping existing mappings and
    ''' check marks, and on failure it only reports the status.
    ''' </summary>
    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
        CreateOrLoadTestConnect(m_ExternalDataManager)
        Dim sStatus As String = ""
        ' sStatus carries the status text into the report below and is reused for the template
        ' request.
        If _testConnect.GetStatus(sStatus) Then
            ReportStatus("Connection Success!" & vbCrLf & sStatus)
            Dim lstUDFDatas As New List(Of UDFData)
            Dim sSql As String = "SELECT * FROM udfs WHERE deleted_at IS NULL"
            Dim dtFieldsHeaders As DataTable = m_dbConn.GetDataTableBySQL(sSql)
            If (dtFieldsHeaders IsNot Nothing) Then
                For Each objRow As DataRow In dtFieldsHeaders.Rows
                    lstUDFDatas.Add(New Ralvaria.Models.UDFData(objRow))
                Next
            End If
            ctlCustomBadgeFields.LoadDictionaryOfCustomFields(ctlCustomBadgeFields.GetDictionaryOfCustomFields(), _testConnect.GetTableDataFields(modDataManagerEnums.LISTS.BADGES),
                                                  modDataManagerTypeHelper.GetFieldsForDataType(GetType(Ralvaria.Models.BadgeData)),
                                                  Nothing)

            ctlCustomUserFields.LoadDictionaryOfCustomFields(ctlCustomUserFields.GetDictionaryOfCustomFields(), _testConnect.GetTableDataFields(modDataManagerEnums.LISTS.USERS),
                                                  Nothing, lstUDFDatas)

            ' The current check marks are kept in m_lstTemplates before clearing. Each template is
            ' re-checked only if its ID is in m_lstTemplates.
            m_lstTemplates.Clear()
            For Each objItem In chkListTemplates.CheckedItems
                m_lstTemplates.Add(CType(objItem, ItemWithID))
            Next
            chkListTemplates.Items.Clear()

            Dim lstTemps As List(Of Ralvaria.Forms.ItemWithID) = _testConnect.GetListTemplates(sStatus)
            If lstTemps.Count > 0 Then
                For Each objTemplate In lstTemps
                    ' Matching is by ID, so a template stays checked even when the manager returns
                    ' a different item object for it.
                    chkListTemplates.Items.Add(objTemplate, m_lstTemplates.Exists(Function(t) t.ID = objTemplate.ID))
                Next
            End If
        Else
            ReportStatus("Connection Failure! " & vbCrLf & sStatus)
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Closing with OK requires at least one checked template. Otherwise DialogResult is not
        ' set and the dialog stays open.
        If chkListTemplates.Items.Count = 0 OrElse chkListTemplates.CheckedItems.Count < 1 Then
            MessageBox.Show("Template must be selected Sync will not run properly.")
        Else
            ' Rebuilt first so m_htOptions reflects the final control values when
            ' ShowMaxxessDataSetup hands it back.
            BuildOptionsHashTable()
            Me.DialogResult = DialogResult.OK
        End If
    End Sub

    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
        m_bLoadingForm = True
        SetDefaults()
        m_bLoadingForm = False
    End Sub

    ''' <summary>
    ''' Entry point for callers. The fields must be set before ShowDialog because Load reads
    ''' m_htOptions and m_dbConn. A Nothing table leaves the controls at their designer values.
    ''' </summary>
    Public Function ShowMaxxessDataSetup(ByRef htOptions As Hashtable, db As cDb, DMGuid As Guid) As DialogResult
        m_htOptions = htOptions
        m_dbConn = db
        m_DMGuid = DMGuid
        Dim retVal = Me.ShowDialog()
        ' htOptions is ByRef, so on OK the caller's reference is replaced by the rebuilt table. On
        ' Cancel the caller keeps the table it passed in.
        If retVal = DialogResult.OK Then htOptions = m_htOptions
        Return retVal
    End Function

    Private Sub chkSyncUDFs_CheckedChanged(sender As Object, e As EventArgs) Handles chkSyncUDFs.CheckedChanged

        ' Template selection can be edited only while UDF sync is off.
        chkListTemplates.Enabled = Not chkSyncUDFs.Checked

    End Sub

End Class
