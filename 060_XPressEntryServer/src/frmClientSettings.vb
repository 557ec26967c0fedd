' Edits client settings profiles, each a row of the client_settings table. For the selected
' profile the form shows checklists of pages, activity history columns, reports, muster sites,
' dashboards and dashboard columns, plus a few flags. ReloadClientSettings rebuilds the profile
' list from the table and passes the chosen row to LoadClientSettings, which turns the row's
' semicolon-separated strings into check states. SaveClientSettings does the reverse and writes
' that row back by id. While controls are filled from code, m_bFillingFields stays True so the
' change handlers do not raise SetRecordDirty. An empty muster site, dashboard or report string
' means every entry is enabled.
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports XPressEntry.modGuardSharedEnums
Imports XPressReports
Imports Ralvaria.Utilities
Imports XPressEntryAPIServiceInterface

Public Class frmClientSettings

    Implements ISubSettingsForm
    ''' <summary>
    ''' Starts True so that no control event fired while the form is being built marks the record
    ''' dirty. LoadClientSettings, ReloadClientSettings and CreateDefaultSettings set it True while
    ''' they fill controls and set it False when they finish.
    ''' </summary>
    Private m_bFillingFields As Boolean = True
    Public Event SetRecordDirty(obj As Boolean) Implements ISubSettingsForm.SetRecordDirty

    ''' <summary>
    ''' Pages written, joined by semicolons, into the enabled_pages of the Default row that
    ''' CreateDefaultSettings inserts when the table is empty.
    ''' </summary>
    Dim defaultPages() As Integer = {GUARD_PAGES.GUARD_PAGE_CONFIGURATION, GUARD_PAGES.GUARD_PAGE_REPORTS, GUARD_PAGES.GUARD_PAGE_MUSTER, GUARD_PAGES.GUARD_PAGE_MUSTER_SITES, GUARD_PAGES.GUARD_PAGE_SYNC, GUARD_PAGES.GUARD_PAGE_SESSIONS}

    Private m_sColumnNames As Generic.List(Of String) = New Generic.List(Of String)
    Private m_bColumnVisible As Generic.List(Of Boolean) = New Generic.List(Of Boolean)

    ''' <summary>
    ''' Name of the profile shown at the moment; LoadData passes it to ReloadClientSettings so the
    ''' same profile is selected again after a reload.
    ''' </summary>
    Dim m_selectedClientSetting As String = "Default"

    ''' <summary>
    ''' Holds the report string last loaded or saved, not the current check states.
    ''' chkAllReports_CheckedChanged reads it to restore the earlier selection when All is cleared.
    ''' </summary>
    Dim sEnabledReports As String = ""

    ''' <summary>
    ''' Like sEnabledReports, these keep the last loaded or saved strings; the All handlers for
    ''' sites and dashboards restore from them.
    ''' </summary>
    Dim sEnabledMusterSites As String = ""
    Dim sEnabledMusterDashboards As String = ""
    Dim sEnabledMusterDashboardColumns As String = ""

    Public Sub LoadData() Implements ISubSettingsForm.LoadData
        ' Runs first, so an empty table gets its Default row before the list is read.
        CreateDefaultSettings() 'need defaults stored somewhere and this is a logical place
        ReloadClientSettings(m_selectedClientSetting)

        ' Nothing more is loaded when DirtyCheck returns True or when the list has no selection;
        ' ReloadClientSettings has already filled the controls for a matching name.
        If frmSettings1.DirtyCheck() OrElse lstClientSettings.SelectedIndex < 0 Then
            Exit Sub
        End If

        m_bFillingFields = True

        Try
            ' Loads the selected profile again and records its name. Any exception is swallowed
            ' here, so a failed load leaves the controls as they were.
            Dim this_profile = lstClientSettings.Items.Item(lstClientSettings.SelectedIndex)
            m_selectedClientSetting = this_profile.ToString
            LoadClientSettings(CType(this_profile, ItemWithIDAndDataRow))
        Catch ex As Exception

        End Try
        m_bFillingFields = False



    End Sub

    Public Sub SaveData() Implements ISubSettingsForm.SaveData
        ' The name is read before saving because ReloadClientSettings below must reselect the
        ' profile under its possibly changed name.
        Dim sNewName As String = txtProfileName.Text

        ' A failed save has already shown its message inside SaveClientSettings, so the method
        ' just stops here.
        If lstClientSettings.SelectedItem Is Nothing OrElse Not SaveClientSettings(lstClientSettings.SelectedItem, sNewName) Then
            Exit Sub
        End If


        Call XPE_UpdateCachedVersionsResponse()


        ' Rebuilds the list from the table so the saved values and new name show, and selects the
        ' row whose name equals sNewName.
        ReloadClientSettings(sNewName)

    End Sub

    Private Sub lstClientSettings_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstClientSettings.SelectedIndexChanged
        ' Selections made from code while filling are ignored; ReloadClientSettings calls
        ' LoadClientSettings itself for the row it picks.
        If m_bFillingFields = True Then Exit Sub
        Try
            Dim this_profile = lstClientSettings.Items.Item(lstClientSettings.SelectedIndex)
            m_selectedClientSetting = this_profile.ToString
            LoadClientSettings(CType(this_profile, ItemWithIDAndDataRow))
        Catch ex As Exception
            ' Clears the flag because an exception may leave LoadClientSettings before its final
            ' line, which would otherwise keep every change handler silenced.
            m_bFillingFields = False
            Logging.DatabaseLogger.AddToDatabaseLog("Error loading client settings profile: " & GetExceptionText(ex))
            MsgBox(GetExceptionText(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Turns one client_settings row into control states. Each list is cleared and rebuilt from
    ''' live data (activity table columns, UDFs, pages, muster sites, dashboards, reports), and each
    ''' entry is checked when its ID appears in the matching semicolon-separated field of the row.
    ''' The ItemWithID values hold the IDs that SaveClientSettings later joins back into strings.
    ''' </summary>
    Sub LoadClientSettings(this_profile As ItemWithIDAndDataRow)
        m_bFillingFields = True
        Dim dtVisitorActivityCols As DataTable = Nothing
        Dim bAllowDishonored As Boolean = True
        ' Null columns fall back to False, -1 or an empty string. A startup_page of -1 is replaced
        ' further down with the first page in the startup combo.
        Dim bLayoutLocked As Boolean = NullToBoolean(this_profile.DRData("layout_locked"))
        Dim iStartupPage As Integer = NullToInteger(this_profile.DRData("startup_page"), -1)
        Dim sEnabledPages As String = NullToString(this_profile.DRData("enabled_pages"), "")
        Dim sActHistoryCols As String = NullToString(this_profile.DRData("activity_columns"), "")
        Dim sEnabledBDF As String = NullToString(this_profile.DRData("enabled_bdf"), "")
        Dim bIsUpdateEnabled As Boolean = NullToBoolean(this_profile.DRData("allow_update_badge"))

        sEnabledMusterSites = NullToString(this_profile.DRData("enabled_muster_sites"), "")
        sEnabledMusterDashboards = NullToString(this_profile.DRData("enabled_muster_dashboards"), "")
        sEnabledMusterDashboardColumns = NullToString(this_profile.DRData("enabled_muster_dashboard_columns"), "")
        sEnabledReports = NullToString(this_profile.DRData("enabled_reports"), "")

        txtProfileName.Text = NullToString(this_profile.DRData("name"), "")

        ' Each page listed below starts checked only if it is in the list built from
        ' enabled_pages.
        Dim enabledPagesList As Generic.List(Of GUARD_PAGES) = XPressEntry.modGuardSharedEnums.GetEnabledListFromSettings(bAllowDishonored, sEnabledPages)

        'get columns
        Try
            'Populate a table with the valid columns.
            dtVisitorActivityCols = g_cXPEAPIServiceClient.GetBadgeActivityDataTable(0, 0, "")

        Catch ex As Exception
            ' On failure dtVisitorActivityCols stays Nothing, so the column checklist is left
            ' empty and only the other lists are filled.
            Logging.DatabaseLogger.AddToDatabaseLog("Error filling columns for activity in roles: " & GetExceptionText(ex))
        End Try

        'Translate column headers
        If dtVisitorActivityCols IsNot Nothing Then
            ' Gives each mapped column the caption from g_dicClientActivityColumnMappings. Names
            ' missing from the returned table are skipped.
            For Each kvp As KeyValuePair(Of String, String) In g_dicClientActivityColumnMappings
                Dim name = kvp.Key
                Dim caption = kvp.Value
                If dtVisitorActivityCols.Columns.Contains(name) Then
                    dtVisitorActivityCols.Columns(name).Caption = caption
                End If
            Next
        End If


        ' Clears the lists before refilling them, so loading a second profile does not add to the
        ' first one's entries.
        m_sColumnNames.Clear()
        m_bColumnVisible.Clear()
        clbColumns.Items.Clear()
        Dim ColOrder As New Generic.List(Of String)
        ' String.Split always returns at least one element, so an empty activity_columns gives one
        ' empty entry, which never matches a table column. The IsNullOrEmpty test below is what
        ' brings in the eight default columns.
        Dim Cols() As String = sActHistoryCols.Split(";")
        ColOrder.AddRange(Cols)

        If Cols.Length = 0 OrElse String.IsNullOrEmpty(sActHistoryCols) Then
            ColOrder.Add("reader_name")
            ColOrder.Add("door_name")
            ColOrder.Add("zone_name")
            ColOrder.Add("access_granted")

            ColOrder.Add("name")
            ColOrder.Add("badge_no")
            ColOrder.Add("timestamp")
            ColOrder.Add("company_name")
        End If

        'Fill in the choices
        If dtVisitorActivityCols IsNot Nothing Then
            'fill columns in order, marking those that are visible
            For Each column As String In ColOrder
                ' First pass: columns named in the profile, in the saved order, all checked. Each
                ' item shows the LookupUDFColumn caption and keeps the raw column name as its ID,
                ' and that ID is what gets saved. Hidden names and names the activity table lacks
                ' are skipped.
                If dtVisitorActivityCols.Columns.Contains(column) And Not g_lstClientActivityColumnHiddenNames.Contains(column) Then
                    clbColumns.Items.Add(New ItemWithID(LookupUDFColumn(column), column), True)
                End If
            Next

            'now add in any UDFs that don't have order, marking them as not visible
            Dim sDasAddSQL As String = "SELECT name, id FROM udfs WHERE deleted_at IS NULL AND name <> '' "
            ' Second pass: every live UDF that is not hidden, checked only if its name is in the
            ' saved order. UDF items use the name as both display text and ID.
            Dim dtUDFList As DataTable = GetDataTableBySQL(sDasAddSQL)
            If dtUDFList IsNot Nothing AndAlso dtUDFList.Rows.Count > 0 Then
                For Each drUDF As DataRow In dtUDFList.Rows
                    ' Hidden UDF names get no entry at all.
                    If g_lstClientActivityColumnHiddenNames.Contains(NullToString(drUDF("name"), "")) Then

                    ElseIf ColOrder.Contains(NullToString(drUDF("name"), "")) Then
                        clbColumns.Items.Add(New ItemWithID(drUDF("name"), drUDF("name")), True)
                    Else
                        clbColumns.Items.Add(New ItemWithID(drUDF("name"), drUDF("name")), False)
                    End If
                Next
            End If

            'then add in any columns in table that aren't in order, marking those not visible)
            For i As Integer = 0 To dtVisitorActivityCols.Columns.Count - 1
                ' Third pass: remaining table columns that are neither ordered nor hidden are
                ' appended unchecked. For example, with activity_columns "timestamp;name" those
                ' two come first and checked, then the UDFs, then every other column unchecked.
                Dim col As String = dtVisitorActivityCols.Columns(i).ColumnName
                If Not ColOrder.Contains(col) And Not g_lstClientActivityColumnHiddenNames.Contains(col) Then
                    clbColumns.Items.Add(New ItemWithID(LookupUDFColumn(col), col), False)
                End If
            Next i
        End If

        ' cboStartupPage is emptied here and gets its entries back only through
        ' clbEnabledPages_Changed, which adds a page to it each time a page is added to
        ' clbEnabledPages checked.
        clbEnabledPages.Items.Clear()
        cboStartupPage.Items.Clear()
        clbEnabledReports.Items.Clear()

        clbEnabledMusterSites.Items.Clear()
        clbEnabledMusterDashboards.Items.Clear()
        clbEnabledMusterDashboardColumns.Items.Clear()

        For Each page As GUARD_PAGES In [Enum].GetValues(GetType(GUARD_PAGES))
            ' Every page value except -1, settings, help and myself can be enabled. Each is added
            ' checked only when it is in enabledPagesList, and that check in turn puts it into the
            ' startup combo.
            If page <> -1 AndAlso page <> GUARD_PAGES.GUARD_PAGE_SETTINGS AndAlso page <> GUARD_PAGES.GUARD_PAGE_HELP AndAlso page <> GUARD_PAGES.GUARD_PAGE_MYSELF Then
                clbEnabledPages.Items.Add(New ItemWithID(XPressEntry.modGuardSharedEnums.GetClientFormName(page), page), enabledPagesList.Contains(page))
            End If
        Next

        'if enabled muster sites are blank, we want to check everything
        Dim sDBError As String = ""
        ' An empty enabled_muster_sites means all sites. In that case All is ticked and each site
        ' is checked whatever the split array holds.
        Dim sites As List(Of MusterSiteData) = g_cXPEAPIServiceClient.GetMusterSites(sDBError)
        Dim enabledMusterSites As String() = sEnabledMusterSites.Split(";")
        Dim bCheckAll As Boolean = False
        If String.IsNullOrEmpty(sEnabledMusterSites) Then
            bCheckAll = True
            chkAllMusterSites.Checked = True
        Else
            chkAllMusterSites.Checked = False
        End If
        For Each u As MusterSiteData In sites
            ' m_bFillingFields is True here, so the ItemCheck handler neither marks the record
            ' dirty nor changes chkAllMusterSites.
            clbEnabledMusterSites.Items.Add(New ItemWithID(u.name, u.id), bCheckAll Or enabledMusterSites.Contains(u.id))
        Next

        'if enabled muster dashboards are blank, we want to check everything
        Dim dashboards As List(Of BaseData)
        ' Dashboards are fetched sorted by name and follow the same rule: an empty string means
        ' all are checked and All is ticked.
        dashboards = g_cXPEAPIServiceClient.FindDataObjects(Ralvaria.Models.modXPEModelDataTypes.ApplicationDataTypes.MusterDashboards, "", 0, 0, "name", sDBError)
        Dim enabledMusterDashboards As String() = sEnabledMusterDashboards.Split(";")
        bCheckAll = False
        If String.IsNullOrEmpty(sEnabledMusterDashboards) Then
            bCheckAll = True
            chkAllMusterDashboards.Checked = True
        Else
            chkAllMusterDashboards.Checked = False
        End If
        ' Each returned object is read as MapViewData to get its name and id.
        For Each d As MapViewData In dashboards
            clbEnabledMusterDashboards.Items.Add(New ItemWithID(d.name, d.id), bCheckAll Or enabledMusterDashboards.Contains(d.id))
        Next

        'if enabled columns are blank, we want to check everything
        Dim enabledMusterDashboardColumns As String() = sEnabledMusterDashboardColumns.Split(";")
        ' Seven fixed columns, each with its bracketed name as ID. An empty
        ' enabled_muster_dashboard_columns checks all of them. This list has no All check box, so
        ' an empty string is the only way it stores everything.
        clbEnabledMusterDashboardColumns.Items.Add(New ItemWithID("Employee No", "[Employee No]"), String.IsNullOrEmpty(sEnabledMusterDashboardColumns) OrElse enabledMusterDashboardColumns.Contains("[Employee No]"))
        clbEnabledMusterDashboardColumns.Items.Add(New ItemWithID("Last Name", "[Last Name]"), String.IsNullOrEmpty(sEnabledMusterDashboardColumns) OrElse enabledMusterDashboardColumns.Contains("[Last Name]"))
        clbEnabledMusterDashboardColumns.Items.Add(New ItemWithID("First Name", "[First Name]"), String.IsNullOrEmpty(sEnabledMusterDashboardColumns) OrElse enabledMusterDashboardColumns.Contains("[First Name]"))
        clbEnabledMusterDashboardColumns.Items.Add(New ItemWithID("Badge No", "[Badge No]"), String.IsNullOrEmpty(sEnabledMusterDashboardColumns) OrElse enabledMusterDashboardColumns.Contains("[Badge No]"))
        clbEnabledMusterDashboardColumns.Items.Add(New ItemWithID("Company", "[Company]"), String.IsNullOrEmpty(sEnabledMusterDashboardColumns) OrElse enabledMusterDashboardColumns.Contains("[Company]"))
        clbEnabledMusterDashboardColumns.Items.Add(New ItemWithID("Reader", "[Reader]"), String.IsNullOrEmpty(sEnabledMusterDashboardColumns) OrElse enabledMusterDashboardColumns.Contains("[Reader]"))
        clbEnabledMusterDashboardColumns.Items.Add(New ItemWithID("Zone", "[Zone]"), String.IsNullOrEmpty(sEnabledMusterDashboardColumns) OrElse enabledMusterDashboardColumns.Contains("[Zone]"))

        ' Only UDFs with show_globally nonzero are offered as dashboard columns; they are keyed by
        ' UDF id, not by name.
        Dim udfs As List(Of BaseData) = g_cXPEAPIServiceClient.FindDataObjects(Ralvaria.Models.modXPEModelDataTypes.ApplicationDataTypes.UDFs, "show_globally<>0", 0, 0, "name", sDBError)
        If udfs IsNot Nothing Then
            For Each u As UDFData In udfs
                clbEnabledMusterDashboardColumns.Items.Add(New ItemWithID(u.name, u.id), String.IsNullOrEmpty(sEnabledMusterDashboardColumns) OrElse enabledMusterDashboardColumns.Contains(u.id))
            Next
        End If

        ' A missing startup page falls back to the first entry of the combo. This relies on at
        ' least one page having been checked above, since the combo is built from checked pages
        ' only.
        If iStartupPage = -1 Then iStartupPage = CInt(CType(cboStartupPage.Items.Item(0), ItemWithID).ID)
        ItemWithID.SetComboEntry(cboStartupPage, iStartupPage)


        Dim enabledReports As New Generic.List(Of String)
        Dim erList As String() = sEnabledReports.Split(";")
        ' SaveClientSettings writes this field as "-1" followed by ";id" for each checked report,
        ' so for example "-1;4;7" checks reports 4 and 7, and the leading -1 matches no report.
        enabledReports.AddRange(sEnabledReports.Split(";"))

        'get sections and the reports in them. For each report, we need it, plus all of its parents
        Dim vis_reports As List(Of ReportInformation) = g_xpr.GetVisibleReports(False, "", sDBError)
        ' Sections are used only to prefix each report name with its section's name.
        Dim vis_sections As List(Of XPRReportSection) = g_xpr.GetVisibleSections(True, sDBError)

        Dim bCheckAll1 As Boolean = False
        ' An empty enabled_reports means all reports; any saved subset starts with "-1", so it is
        ' never empty.
        If String.IsNullOrEmpty(sEnabledReports) Then
            bCheckAll1 = True
            chkAllReports.Checked = True
        Else
            chkAllReports.Checked = False
        End If


        If vis_reports IsNot Nothing Then
            For Each ri As ReportInformation In vis_reports
                ' A report whose parent_section_id matches no visible section is shown as "N/A -
                ' name".
                Dim sParentSection As String = "N/A"
                For Each s As XPRReportSection In vis_sections
                    If (s.id = ri.parent_section_id) Then
                        sParentSection = s.name
                        Exit For
                    End If
                Next
                Dim sReportName = sParentSection & " - " & ri.name

                If bCheckAll1 Then
                    clbEnabledReports.Items.Add(New ItemWithID(sReportName, ri.id), True)
                Else
                    clbEnabledReports.Items.Add(New ItemWithID(sReportName, ri.id), enabledReports.Contains(ri.id.ToString))
                End If
            Next
        End If

        'fill BDF check boxes
        chkEnableBDF1.Checked = sEnabledBDF.Contains("1")
        chkEnableBDF2.Checked = sEnabledBDF.Contains("2")
        chkEnableBDF3.Checked = sEnabledBDF.Contains("3")
        chkAllowUpdateBadge.Checked = bIsUpdateEnabled
        chkLockLayout.Checked = bLayoutLocked
        ' Cleared only at the end, so nothing set above raises SetRecordDirty.
        m_bFillingFields = False

    End Sub


    ''' <summary>
    ''' Gives the display caption for an activity column. Five fixed names use the names set in
    ''' g_Settings; for example "company_name" becomes the company name followed by "(1)", so it
    ''' stays apart from "company". Other names go through g_dicClientActivityColumnMappings. With
    ''' no g_Settings, or no mapping, the raw name is returned.
    ''' </summary>
    Function LookupUDFColumn(ByRef colName As String) As String
        If g_Settings IsNot Nothing Then
            Select Case colName
                Case "user_name"
                    Return g_Settings.NCUser & " Name"
                Case "door_name"
                    Return g_Settings.NCDoor
                Case "zone_name"
                    Return g_Settings.NCZone
                Case "company"
                    Return g_Settings.NCCompany
                Case "company_name"
                    Return g_Settings.NCCompany & "(1)"
                Case Else
                    If g_dicClientActivityColumnMappings.ContainsKey(colName) Then Return g_dicClientActivityColumnMappings(colName)
            End Select
        End If

        Return colName
    End Function

    ''' <summary>
    ''' Joins the current check states into the profile's strings and updates the row whose id
    ''' matches the selected item. Returns the result of UpdateRecord and shows a message when it
    ''' fails. It also overwrites the sEnabled* fields, so the All check boxes restore from what was
    ''' just saved.
    ''' </summary>
    Function SaveClientSettings(selectedItem As ItemWithIDAndDataRow, sNewProfileName As String, Optional sender As Object = Nothing) As Boolean
        Dim id As Integer = -1
        ' id stays -1 when the item's ID is empty or not a number.
        If Not String.IsNullOrEmpty(selectedItem.ID) Then Integer.TryParse(selectedItem.ID, id)

        Dim enabledPages As String = ""
        Dim activityColumns As String = ""
        Dim enabledBDF As String = ""

        'Process Enabled Pages
        For Each item As ItemWithID In Me.clbEnabledPages.CheckedItems
            ' Checked pages are joined by their enum IDs with semicolons in list order, and the
            ' trailing separator is removed.
            enabledPages += item.ID & ";"
        Next
        enabledPages = enabledPages.TrimEnd(";")

        'Process Enabled Sites

        If chkAllMusterSites.Checked Then
            'if All is checked, they will all be triggered into  true, return an empty list
            sEnabledMusterSites = ""
        Else
            sEnabledMusterSites = ""
            For Each item As ItemWithID In Me.clbEnabledMusterSites.CheckedItems
                If CDbl(item.ID) = -1 Then Exit For 'we don't need to bother with this
                sEnabledMusterSites += item.ID & ";"
            Next
            sEnabledMusterSites = sEnabledMusterSites.TrimEnd(";")
        End If

        'Process Enabled Dashboards
        If chkAllMusterDashboards.Checked Then
            'if All is checked, they will all be triggered into  true, return an empty list
            sEnabledMusterDashboards = ""
        Else
            sEnabledMusterDashboards = ""
            For Each item As ItemWithID In Me.clbEnabledMusterDashboards.CheckedItems
                If CDbl(item.ID) = -1 Then Exit For 'we don't need to bother with this
                sEnabledMusterDashboards += item.ID & ";"
            Next
            sEnabledMusterDashboards = sEnabledMusterDashboards.TrimEnd(";")
        End If

        'Process Enabled Dashboard Columns
        sEnabledMusterDashboardColumns = ""
        For Each item As ItemWithID In Me.clbEnabledMusterDashboardColumns.CheckedItems
            ' Dashboard columns have no All box, so the checked IDs are always listed, either
            ' bracketed names or UDF ids.
            sEnabledMusterDashboardColumns += item.ID & ";"
        Next
        sEnabledMusterDashboardColumns = sEnabledMusterDashboardColumns.TrimEnd(";")

        'Process Activity History Columns
        For Each item As ItemWithID In Me.clbColumns.CheckedItems
            ' The order of clbColumns, which drag and drop can change, becomes the saved order of
            ' activity_columns.
            activityColumns += item.ID & ";"
        Next
        activityColumns = activityColumns.TrimEnd(";")

        'Process Enabled Reports
        If chkAllReports.Checked Then
            'if All is checked, they will all be triggered into  true, return an empty list
            sEnabledReports = ""
        Else
            ' The "-1" prefix keeps a subset non-empty even when no report is checked, so an empty
            ' selection is not reloaded as all reports. For example, checking reports 4 and 7
            ' gives "-1;4;7".
            sEnabledReports = "-1"
            For Each item As ItemWithID In Me.clbEnabledReports.CheckedItems
                If CDbl(item.ID) = -1 Then Exit For 'we don't need to bother with this
                sEnabledReports += ";" & item.ID
            Next
            If String.IsNullOrEmpty(sEnabledReports) Then
                sEnabledReports = "-1"
            End If
        End If
        sEnabledReports = sEnabledReports.TrimEnd(";")

        Dim startupPage As Integer = ItemWithID.GetComboIDValue(Me.cboStartupPage, -1)

        'Process BDFs
        If chkEnableBDF1.Checked Then
            ' Builds "1:2:3" from the ticked boxes; for example, boxes one and two give "1:2:",
            ' trimmed to "1:2".
            enabledBDF &= "1:"
        End If
        If chkEnableBDF2.Checked Then
            enabledBDF &= "2:"
        End If
        If chkEnableBDF3.Checked Then
            enabledBDF &= "3"
        End If
        enabledBDF = enabledBDF.TrimEnd(":")

        ' fields and values are parallel lists matched by position, so any column added here needs
        ' its value added at the same place below.
        Dim fields As New List(Of String)
        Dim values As New List(Of Object)
        fields.Add("name")
        fields.Add("activity_columns")
        fields.Add("enabled_pages")
        fields.Add("startup_page")
        fields.Add("layout_locked")
        fields.Add("enabled_reports")
        fields.Add("enabled_bdf")
        fields.Add("allow_update_badge")

        fields.Add("enabled_muster_sites")
        fields.Add("enabled_muster_dashboards")
        fields.Add("enabled_muster_dashboard_columns")

        fields.Add("updated_at")

        values.Add(sNewProfileName)
        values.Add(activityColumns)
        values.Add(enabledPages)
        values.Add(ItemWithID.GetComboIDValue(Me.cboStartupPage))
        values.Add(Me.chkLockLayout.Checked)
        values.Add(sEnabledReports)
        values.Add(enabledBDF)
        values.Add(Me.chkAllowUpdateBadge.Checked)
        values.Add(sEnabledMusterSites)
        values.Add(sEnabledMusterDashboards)
        values.Add(sEnabledMusterDashboardColumns)
        ' updated_at is set to the current UTC time.
        values.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert)


        Dim sDBError As String = ""

        ' Updates only the row with this id, which comes from the integer parsed above.
        Dim fResult As Boolean = UpdateRecord(fields, values, "client_settings", g_sConn, "WHERE id=" & id, , , , sDBError)
        If fResult = False Then MsgBox("Error Saving: " & sDBError)
        Return fResult


    End Function

    Public Function GetForm() As Form Implements ISubSettingsForm.GetForm
        Return Me
    End Function

    ''' <summary>
    ''' Marks the record dirty on any user change to these simple controls; changes made while
    ''' filling are ignored.
    ''' </summary>
    Private Sub SettingsChanged(sender As Object, e As EventArgs) Handles chkEnableBDF1.CheckedChanged, chkEnableBDF2.CheckedChanged, chkEnableBDF3.CheckedChanged, txtProfileName.TextChanged, chkAllowUpdateBadge.CheckedChanged, chkAllMusterSites.CheckedChanged, chkAllMusterDashboards.CheckedChanged, chkLockLayout.CheckedChanged, cboStartupPage.SelectedIndexChanged
        If m_bFillingFields Then Exit Sub
        RaiseEvent SetRecordDirty(True)
    End Sub


    ''' <summary>
    ''' Keeps the startup combo in step with the enabled pages: a page that becomes checked is
    ''' added, and a page that is cleared is removed. ItemCheck fires before the new state takes
    ''' effect, so e.NewValue gives the coming state.
    ''' </summary>
    Public Sub clbEnabledPages_Changed(sender As Object, e As ItemCheckEventArgs) Handles clbEnabledPages.ItemCheck
        Try
            If Not m_bFillingFields Then
                RaiseEvent SetRecordDirty(True)
            End If
            Dim item As ItemWithID = clbEnabledPages.Items(e.Index)
            If e.NewValue = CheckState.Checked Then
                If Not cboStartupPage.Items.Contains(item) Then
                    cboStartupPage.Items.Add(item)
                End If
            ElseIf cboStartupPage.Items.Contains(item) Then
                cboStartupPage.Items.Remove(item)
                If cboStartupPage.SelectedItem Is Nothing Then
                    ' When the startup page itself was removed, the first remaining page is
                    ' selected, so a startup page stays chosen while any page is enabled.
                    If cboStartupPage.Items.Count > 0 Then cboStartupPage.SelectedItem = cboStartupPage.Items(0) Else cboStartupPage.SelectedItem = Nothing
                End If

            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub clbColumns_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles clbColumns.DragOver
        ' Only Move is offered because items are reordered within this one list.
        e.Effect = DragDropEffects.Move
    End Sub

    ''' <summary>
    ''' Index of the item under the mouse at the last button press, or -1 when the press was not on
    ''' an item; both the drag and the drop read it.
    ''' </summary>
    Dim IndexToMove As Integer = -1
    Private Sub clbColumns_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles clbColumns.MouseDown
        Me.IndexToMove = Me.clbColumns.IndexFromPoint(e.X, e.Y)
    End Sub

    Private Sub clbColumns_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles clbColumns.MouseMove
        If Me.IndexToMove >= 0 And e.Button = Windows.Forms.MouseButtons.Left Then
            ' The drag starts only when the press landed on an item and the left button is held
            ' while moving.
            Me.clbColumns.DoDragDrop(Me.clbColumns.Items(Me.IndexToMove), DragDropEffects.Move)
        End If
    End Sub

    Private Sub clbColumns_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles clbColumns.DragDrop
        Dim pt As Point = New Point(e.X, e.Y)
        ' Drag event coordinates are in screen space, so they are converted before finding the
        ' item under the drop point.
        Dim p As Point = Me.clbColumns.PointToClient(pt)
        Dim index As Integer = Me.clbColumns.IndexFromPoint(p)
        If index >= 0 Then
            ' Dropping onto the item being dragged is treated as a click and toggles its check.
            If index = Me.IndexToMove Then
                Dim itemChecked As Boolean = Me.clbColumns.GetItemChecked(index)
                Me.clbColumns.SetItemChecked(index, Not itemChecked)
            Else
                Dim o As ItemWithID = e.Data.GetData(GetType(ItemWithID))
                ' Reads the check state before removing the item so it can be put back at the new
                ' index, since removal drops the item's check state.
                Dim itemChecked As Boolean = Me.clbColumns.GetItemChecked(Me.IndexToMove)
                Me.clbColumns.Items.RemoveAt(Me.IndexToMove)
                Me.clbColumns.Items.Insert(index, o)
                Me.clbColumns.SetItemChecked(index, itemChecked)
            End If
        End If
    End Sub

    Private Sub clbColumns_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles clbColumns.MouseUp
        Dim Index As Integer = Me.clbColumns.IndexFromPoint(e.X, e.Y)
        ' A press and release on the same item toggles its check.
        If (Index >= 0 AndAlso Index = Me.IndexToMove) Then
            Dim checked = Me.clbColumns.GetItemChecked(Index)
            Me.clbColumns.SetItemChecked(Index, Not checked)
        End If
    End Sub

    Private Sub btnNewProfile_Click(sender As Object, e As EventArgs) Handles btnNewProfile.Click
        ' Stops when DirtyCheck returns True, before a new row is created.
        If frmSettings1.DirtyCheck() Then Exit Sub
        Dim itemin_list As Integer = nameExists("New Profile")
        ' Only one profile with the fixed name "New Profile" can exist, compared without case. If
        ' one exists it is selected with a prompt to rename it, and no row is inserted.
        If itemin_list <> -1 Then
            lblClientSettingsError.Text = "Profile 'New Profile' already exists. Please change its name to create a new profile."
            lblClientSettingsError.Visible = True
            lstClientSettings.SelectedItem = lstClientSettings.Items.Item(itemin_list)
            Exit Sub
        End If
        lblClientSettingsError.Visible = False

        'Don't manipulate the list directly, but create it in database and add in the normal way for consistency
        Dim nonquery As String = "INSERT INTO client_settings (name, created_at, updated_at) VALUES ('New Profile', NOW(), NOW())"
        Dim errors As String = ""
        ' The row gets only a name and timestamps. Reloading then selects it, and its null columns
        ' load as their defaults.
        ExecuteNonQuery(nonquery, errors)
        If Not String.IsNullOrEmpty(errors) Then
            MsgBox(errors)
            Exit Sub
        End If
        ReloadClientSettings("New Profile")

    End Sub

    Private Sub btnDeleteProfile_Click(sender As Object, e As EventArgs) Handles btnDeleteProfile.Click
        ' Asks for confirmation and stops on No.
        If MsgBox(GetLocalizedResource("frmSettings_1672_This_will_permanently_delete_this_profile_are_you_sure"), MsgBoxStyle.YesNo, GetLocalizedResource("frmMain_6013_1_Please_Confirm")) = MsgBoxResult.No Then Exit Sub

        Dim selectedItem = CType(lstClientSettings.Items.Item(lstClientSettings.SelectedIndex), ItemWithIDAndDataRow)
        Dim nonquery As String = "Delete from client_settings where id=@id"
        Dim errors As String = ""
        ' A negative result from ExecuteNonQuery is taken as failure, and nothing else is changed.
        Dim nResult As Integer = ExecuteNonQuery(nonquery, New List(Of Data.Common.DbParameter) From {NewDbParameter("@id", Data.DbType.Int32, selectedItem.DRData.Item("id"))}, errors)
        If nResult < 0 Then
            MsgBox(GetLocalizedResource("frmSettings_1683_Error_deleting_profile"))
            Exit Sub
        End If
        'Update any role or users using the deleted settings profile, to use -1.
        nonquery = "UPDATE ROLES set client_settings_id= -1, updated_at=NOW() WHERE client_settings_id =@id"
        ExecuteNonQuery(nonquery, New List(Of Data.Common.DbParameter) From {NewDbParameter("@id", Data.DbType.Int32, selectedItem.DRData.Item("id"))}, errors)
        nonquery = "UPDATE users set client_settings_id= -1, updated_at=NOW() WHERE client_settings_id =@id"
        ExecuteNonQuery(nonquery, New List(Of Data.Common.DbParameter) From {NewDbParameter("@id", Data.DbType.Int32, selectedItem.DRData.Item("id"))}, errors)

        Call XPE_UpdateCachedVersionsResponse()
        ' After the delete, the Default profile is selected again.
        ReloadClientSettings("Default")


    End Sub


    ''' <summary>
    ''' Returns the list index of the first profile whose name equals newName without regard to
    ''' case, or -1.
    ''' </summary>
    Private Function nameExists(newName As String) As Integer
        For Each b As ItemWithID In lstClientSettings.Items
            If newName.ToLower.Equals(b.Name.ToLower) Then
                Return lstClientSettings.Items.IndexOf(b)
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Returns the index of the first profile whose name newName begins with, ignoring case, or -1;
    ''' for example "Guard Copy" matches an existing "Guard".
    ''' </summary>
    Private Function nameExistsLike(newName As String) As Integer
        For Each b As ItemWithID In lstClientSettings.Items
            If newName.ToLower.StartsWith(b.Name.ToLower) Then
                Return lstClientSettings.Items.IndexOf(b)
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Builds a free copy name: "name Copy", then "name Copy 1", "name Copy 2" and so on until
    ''' nameExists finds no match.
    ''' </summary>
    Private Function GetNextName(oldName As String) As String
        Dim count As Integer = 0
        Dim bareName As String = oldName & " Copy"

        Dim newName As String = bareName
        Dim itemInList As Integer = nameExists(newName.ToLower)
        While itemInList <> -1
            count += 1
            newName = bareName & " " & count
            itemInList = nameExists(newName)
        End While
        Return newName
    End Function

    Private Sub btnCloneProfile_Click(sender As Object, e As EventArgs) Handles btnCloneProfile.Click

        ' Stops when DirtyCheck returns True, so no unsaved edits are lost by reloading.
        If frmSettings1.DirtyCheck() Then Exit Sub

        Dim selectedItem = CType(lstClientSettings.SelectedItem, ItemWithIDAndDataRow)
        Dim errorMessage As String = ""
        Dim cnt As Integer = 0
        Dim newName As String = selectedItem.Name & " Copy"
        Dim count As Integer = nameExists(newName.ToLower)
        ' Picks the first unused copy name the same way GetNextName does; for example, cloning
        ' "Guard" when "Guard Copy" exists gives "Guard Copy 1".
        While count <> -1
            cnt += 1
            newName = selectedItem.Name & " Copy " & cnt
            count = nameExists(newName.ToLower)
        End While
        txtProfileName.Text = newName
        lblClientSettingsError.Visible = False

        'Create DB Entry that equals the old entry
        Dim nonquery As String = "INSERT into client_settings 
(name,activity_columns,enabled_pages,startup_page,layout_locked,enabled_reports,enabled_bdf,allow_update_badge,enabled_muster_sites,enabled_muster_dashboards,enabled_muster_dashboard_columns,updated_at)
SELECT TOP 1 @new_name,activity_columns,enabled_pages,startup_page,layout_locked,enabled_reports,enabled_bdf,allow_update_badge,enabled_muster_sites,enabled_muster_dashboards,enabled_muster_dashboard_columns,GETUTCDATE() from client_settings where id = @old_id"

        Dim profileParams As New List(Of Data.Common.DbParameter) From {
            NewDbParameter("@new_name", Data.DbType.String, newName),
            NewDbParameter("@old_id", Data.DbType.Int32, selectedItem.ID)
        }

        Dim nResult As Integer = ExecuteNonQuery(nonquery, profileParams, errorMessage)
        ' A failed insert is reported, but the code goes on and reloads the list anyway.
        If nResult < 0 Then
            MsgBox(errorMessage)
        End If
        XPE_UpdateCachedVersionsResponse()
        ' The clone was written straight to the database, so the form is told the record is not
        ' dirty before the reload replaces the controls.
        frmSettings1.RecordIsNotDirty()


        ReloadClientSettings(newName)
    End Sub

    Private Sub ReloadClientSettings(Optional selectedName As String = "Default")
        m_bFillingFields = True
        Dim dtReaders As DataTable = Nothing
        ' Reads the whole client_settings table and rebuilds the list from it, so every edit path
        ' reloads through here to show stored values.
        DBTableToDataTable("client_settings", dtReaders, "")
        lstClientSettings.Items.Clear()

        For Each dr As DataRow In dtReaders.Rows


            Dim rtn = New ItemWithIDAndDataRow(NullToString(dr.Item("name"), ""), dr.Item("id"), dr)
            lstClientSettings.Items.Add(rtn)
            ' The row whose name equals selectedName is selected and loaded straight away, because
            ' the selection handler ignores changes while m_bFillingFields is True.
            If dr.Item("name") = selectedName Then
                lstClientSettings.SelectedItem = rtn
                LoadClientSettings(rtn)
            End If
        Next
        ' When no name matches, for example after a rename elsewhere, the first profile is
        ' selected instead.
        If lstClientSettings.SelectedItem Is Nothing AndAlso lstClientSettings.Items.Count > 0 Then
            lstClientSettings.SelectedIndex = 0
        End If
        m_bFillingFields = False
    End Sub

    Private Sub chkAllReports_CheckedChanged(sender As Object, e As EventArgs) Handles chkAllReports.CheckedChanged
        ' Ticking All checks every report. Each change fires clbEnabledReports_Changed, which
        ' marks the record dirty unless the form is filling.
        If chkAllReports.Checked Then

            For i As Integer = 0 To clbEnabledReports.Items.Count - 1
                clbEnabledReports.SetItemCheckState(i, CheckState.Checked)
            Next
        Else
            'First, if the string is null, just wipe out everything
            If String.IsNullOrEmpty(sEnabledReports) Then
                For i As Integer = 0 To clbEnabledReports.Items.Count - 1
                    clbEnabledReports.SetItemCheckState(i, CheckState.Unchecked)
                Next
            Else
                'if it's not blank, we have to un-check only the ones not contained in the string
                Dim enabledReports As New Generic.List(Of String)
                enabledReports.AddRange(sEnabledReports.Split(";"))

                For i As Integer = 0 To clbEnabledReports.Items.Count - 1
                    Dim item As ItemWithID = clbEnabledReports.Items(i)
                    ' IDs are compared as text against the split string, so the "-1" entry matches
                    ' nothing.
                    If enabledReports.Contains(item.ID) Then
                        clbEnabledReports.SetItemCheckState(i, CheckState.Checked)
                    Else
                        clbEnabledReports.SetItemCheckState(i, CheckState.Unchecked)
                    End If
                Next

            End If
        End If
    End Sub

    Private Sub CreateDefaultSettings()
        m_bFillingFields = True
        Dim dtClientSettings As DataTable = Nothing
        ' When the table has no rows, a single Default profile is inserted with the configuration
        ' page as its startup page and defaultPages as its enabled pages.
        DBTableToDataTable("client_settings", dtClientSettings, "")


        'Default System Settings
        If dtClientSettings.Rows.Count = 0 Then
            Dim defPages As String = ""
            For Each page As GUARD_PAGES In defaultPages
                defPages &= ";" & page
            Next
            ' The loop puts a separator before each value, so the leading one is trimmed, leaving
            ' the page values joined by semicolons.
            defPages = defPages.TrimStart(";")

            Dim nonquery As String = "INSERT INTO client_settings (name, startup_page,enabled_pages, created_at, updated_at) VALUES ('Default'," & GUARD_PAGES.GUARD_PAGE_CONFIGURATION & ", '" & defPages & "', NOW(), NOW())"
            Dim errors As String = ""
            ExecuteNonQuery(nonquery, errors)
        End If

        m_bFillingFields = False
    End Sub

    Public Sub clbEnabledReports_Changed(sender As Object, e As ItemCheckEventArgs) Handles clbEnabledReports.ItemCheck
        Try
            If Not m_bFillingFields Then
                RaiseEvent SetRecordDirty(True)
                'update All checkbox state
                RemoveHandler chkAllReports.CheckedChanged, AddressOf chkAllReports_CheckedChanged
                ' ItemCheck runs before the change, so CheckedItems does not yet include this
                ' item. Clearing any item clears All, and checking the last unchecked one ticks
                ' it; for example, with five reports and four checked, Count - 1 = 4 equals
                ' CheckedItems.Count. The handler is detached meanwhile so that changing All does
                ' not re-check or clear the whole list.
                If e.NewValue = 0 Then
                    chkAllReports.Checked = False
                ElseIf clbEnabledReports.Items.Count - 1 = clbEnabledReports.CheckedItems.Count Then
                    chkAllReports.Checked = True
                End If
                AddHandler chkAllReports.CheckedChanged, AddressOf chkAllReports_CheckedChanged
            End If
        Catch ex As Exception
            Logging.DatabaseLogger.AddToDatabaseLog("Error on Item Check for Enabled Reports: " & GetExceptionText(ex))
            'do nothing, just use the original
        End Try
    End Sub

    Private Sub SettingsChanged(sender As Object, e As ItemCheckEventArgs) Handles clbEnabledMusterSites.ItemCheck, clbEnabledPages.ItemCheck, clbEnabledMusterDashboards.ItemCheck, clbEnabledMusterDashboardColumns.ItemCheck, clbColumns.ItemCheck, clbEnabledReports.ItemCheck
    End Sub

    Private Sub chkAllMusterSites_CheckedChanged(sender As Object, e As EventArgs) Handles chkAllMusterSites.CheckedChanged
        ' Same rule as the reports All box: ticking checks every site, and clearing it restores
        ' the sites in sEnabledMusterSites, or clears them all when that string is empty.
        If chkAllMusterSites.Checked Then

            For i As Integer = 0 To clbEnabledMusterSites.Items.Count - 1
                clbEnabledMusterSites.SetItemCheckState(i, CheckState.Checked)
            Next
        Else
            'First, if the string is null, just wipe out everything
            If String.IsNullOrEmpty(sEnabledMusterSites) Then
                For i As Integer = 0 To clbEnabledMusterSites.Items.Count - 1
                    clbEnabledMusterSites.SetItemCheckState(i, CheckState.Unchecked)
                Next
            Else
                'if it's not blank, we have to un-check only the ones not contained in the string
                Dim enabledMusterSites As New Generic.List(Of String)
                enabledMusterSites.AddRange(sEnabledMusterSites.Split(";"))

                For i As Integer = 0 To clbEnabledMusterSites.Items.Count - 1
                    Dim item As ItemWithID = clbEnabledMusterSites.Items(i)
                    If enabledMusterSites.Contains(item.ID) Then
                        clbEnabledMusterSites.SetItemCheckState(i, CheckState.Checked)
                    Else
                        clbEnabledMusterSites.SetItemCheckState(i, CheckState.Unchecked)
                    End If
                Next

            End If
        End If
    End Sub

    Private Sub chkAllMusterDashboards_CheckedChanged(sender As Object, e As EventArgs) Handles chkAllMusterDashboards.CheckedChanged
        ' Same rule for dashboards, restoring from sEnabledMusterDashboards.
        If chkAllMusterDashboards.Checked Then

            For i As Integer = 0 To clbEnabledMusterDashboards.Items.Count - 1
                clbEnabledMusterDashboards.SetItemCheckState(i, CheckState.Checked)
            Next
        Else
            'First, if the string is null, just wipe out everything
            If String.IsNullOrEmpty(sEnabledMusterDashboards) Then
                For i As Integer = 0 To clbEnabledMusterDashboards.Items.Count - 1
                    clbEnabledMusterDashboards.SetItemCheckState(i, CheckState.Unchecked)
                Next
            Else
                'if it's not blank, we have to un-check only the ones not contained in the string
                Dim enabledMusterDashboards As New Generic.List(Of String)
                enabledMusterDashboards.AddRange(sEnabledMusterDashboards.Split(";"))

                For i As Integer = 0 To clbEnabledMusterDashboards.Items.Count - 1
                    Dim item As ItemWithID = clbEnabledMusterDashboards.Items(i)
                    If enabledMusterDashboards.Contains(item.ID) Then
                        clbEnabledMusterDashboards.SetItemCheckState(i, CheckState.Checked)
                    Else
                        clbEnabledMusterDashboards.SetItemCheckState(i, CheckState.Unchecked)
                    End If
                Next

            End If
        End If
    End Sub

    Public Sub clbEnabledMusterSites_Changed(sender As Object, e As ItemCheckEventArgs) Handles clbEnabledMusterSites.ItemCheck
        Try
            If Not m_bFillingFields Then
                RaiseEvent SetRecordDirty(True)
                'update All checkbox state
                RemoveHandler chkAllMusterSites.CheckedChanged, AddressOf chkAllMusterSites_CheckedChanged
                ' Same bookkeeping as for reports: 0 is CheckState.Unchecked, and the count test
                ' sees the state from before this item changes.
                If e.NewValue = 0 Then
                    chkAllMusterSites.Checked = False
                ElseIf clbEnabledMusterSites.Items.Count - 1 = clbEnabledMusterSites.CheckedItems.Count Then
                    chkAllMusterSites.Checked = True
                End If
                AddHandler chkAllMusterSites.CheckedChanged, AddressOf chkAllMusterSites_CheckedChanged
            End If
        Catch ex As Exception
            Logging.DatabaseLogger.AddToDatabaseLog("Error on Item Check for Enabled Sites: " & GetExceptionText(ex))
            'do nothing, just use the original
        End Try
    End Sub

    Public Sub clbEnabledMusterDashboards_Changed(sender As Object, e As ItemCheckEventArgs) Handles clbEnabledMusterDashboards.ItemCheck
        Try
            If Not m_bFillingFields Then
                RaiseEvent SetRecordDirty(True)
                'update All checkbox state
                RemoveHandler chkAllMusterDashboards.CheckedChanged, AddressOf chkAllMusterDashboards_CheckedChanged
                ' Keeps chkAllMusterDashboards in step the same way, with its CheckedChanged
                ' handler detached so the list is not rewritten.
                If e.NewValue = 0 Then
                    chkAllMusterDashboards.Checked = False
                ElseIf clbEnabledMusterDashboards.Items.Count - 1 = clbEnabledMusterDashboards.CheckedItems.Count Then
                    chkAllMusterDashboards.Checked = True
                End If
                AddHandler chkAllMusterDashboards.CheckedChanged, AddressOf chkAllMusterDashboards_CheckedChanged
            End If
        Catch ex As Exception
            Logging.DatabaseLogger.AddToDatabaseLog("Error on Item Check for Enabled Dashboards: " & GetExceptionText(ex))
            'do nothing, just use the original
        End Try
    End Sub

End Class
