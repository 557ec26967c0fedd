Imports System.IO
Imports System.Reflection
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Utilities.Logging
Imports XPressEntryServer
Imports Xunit

Public Class ServerMainWindowTests

    ' A database made by the program's schema code (with its own Building zone and admin): zone Plant (7)
    ' holds Ada and Bob, zone Yard (6) holds Cy, door Gate (4) joins them; each has a badge and badged in
    ' at the gate just now, and Ada also an hour ago. The main window is made directly, behind the
    ' licence check, which its Load runs.
    Private Shared Function NewMainWindow() As frmMain
        Dim sFile = Path.Combine(Path.GetTempPath(), "xpe_main_" & Guid.NewGuid().ToString("N") & ".db3")
        modDatabase.SetGlobalConnString("Data Source=" & sFile, modDatabase.DB_TYPES.SQLITE)
        XPressEntryServer.modXpressEntry.g_Settings = Nothing
        Dim sErr As String = ""
        Assert.True(XPressEntryServer.modDatabaseXPE.CreateDatabaseTables(sErr, Nothing, False), sErr)
        Dim lstSQL As New List(Of String) From {"INSERT INTO zones (id, name) VALUES (7, 'Plant')", "INSERT INTO zones (id, name) VALUES (6, 'Yard')",
            "INSERT INTO doors (id, name, zone_1_id, zone_2_id) VALUES (4, 'Gate', 6, 7)", "INSERT INTO readers (id, name, door_id) VALUES (2, 'Gate reader', 4)"}
        For Each u In {New With {.id = 5, .first = "Ada", .last = "Lovelace", .zone = 7}, New With {.id = 8, .first = "Bob", .last = "Babbage", .zone = 7}, New With {.id = 9, .first = "Cy", .last = "Conway", .zone = 6}}
            lstSQL.Add($"INSERT INTO users (id, first_name, last_name) VALUES ({u.id}, '{u.first}', '{u.last}')")
            lstSQL.Add($"INSERT INTO badges (id, user_id, badge_no) VALUES ({u.id}, {u.id}, '10{u.id}')")
            lstSQL.Add($"INSERT INTO user_occupancy (id, current_zone_id, current_zone_timestamp, last_seen_timestamp) VALUES ({u.id}, {u.zone}, NOW(), NOW())")
            lstSQL.Add($"INSERT INTO badge_activities (user_id, badge_id, badge_no, user_name, reader_id, door_id, zone_start_id, zone_end_id, entry_granted, timestamp) " &
                       $"VALUES ({u.id}, {u.id}, '10{u.id}', '{u.last}, {u.first}', 2, 4, {If(u.zone = 7, 6, 7)}, {u.zone}, 1, NOW())")
        Next
        lstSQL.Add("INSERT INTO badge_activities (user_id, badge_id, badge_no, user_name, reader_id, door_id, zone_start_id, zone_end_id, entry_granted, timestamp) " &
                   "VALUES (5, 5, '105', 'Lovelace, Ada', 2, 4, 7, 6, 1, datetime('now', '-1 hour'))")
        For Each sSQL In lstSQL
            Assert.Equal(1, modDatabase.ExecuteNonQuery(sSQL, sErr))
        Next
        Dim frm As New frmMain With {.m_bLoadingForm = False}
        modXPEFormHelpers.g_frmMainReference = frm
        Return frm
    End Function

    ' Runs a handler of a window as its control's event would.
    Private Shared Sub Run(frm As Form, sHandler As String)
        frm.GetType().GetMethod(sHandler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, {frm, EventArgs.Empty})
    End Sub

    Private Shared Function Column0(dgv As DataGridView) As List(Of String)
        Return dgv.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(0).Value)).ToList
    End Function

    <Fact>
    Public Sub RecentActivityListsTheBadgeActivitiesOfTheTimeChosen()
        Dim frm = NewMainWindow()
        Run(frm, "btnExitEntryActivityRefresh_Click")
        Assert.Equal({"Babbage, Bob", "Conway, Cy", "Lovelace, Ada"}, Column0(frm.dgvRecentAct).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub FilteredActivityShowsWhoIsInsideAndTheFilterNarrowsIt()
        Dim frm = NewMainWindow()
        Run(frm, "btnRefreshTreeView_Click")
        frm.cboFilterView.SelectedIndex = 0
        Assert.Equal(3, frm.dgvFilteredAct.Rows.Count)
        frm.txtFilterText.Text = "Lov"
        Run(frm, "btnFilterOn_Click")
        Assert.Equal({"Lovelace, Ada"}, Column0(frm.dgvFilteredAct))
        Assert.EndsWith("Lov", frm.lblFilterOn.Text)
        Run(frm, "btnFilterClear_Click")
        Assert.Equal(3, frm.dgvFilteredAct.Rows.Count)
        ' The activity view lists the badge activities instead.
        frm.cboFilterView.SelectedIndex = 1
        Assert.Equal(3, Column0(frm.dgvFilteredAct).Count)
    End Sub

    <Fact>
    Public Sub ServerLogShowsTheRowsOfTheDaysChosen()
        Dim frm = NewMainWindow()
        Dim sErr As String = ""
        For Each le In {New LogEntry(LOG_TYPE.WARNING, "ten days ago", LOG_SOURCE.SERVICE) With {.created_at = Date.UtcNow.AddDays(-10)},
                        New LogEntry(LOG_TYPE.ERROR, "two days ago", LOG_SOURCE.API) With {.created_at = Date.UtcNow.AddDays(-2)}}
            Assert.True(DatabaseLogger.WriteLogEntry(modDatabase.GlobalDb(), le, Nothing, Nothing, sErr), sErr)
        Next
        frm.dtpLogDateStart.Value = Date.Today.AddDays(-5)
        frm.dtpLogDateEnd.Value = Date.Today.AddDays(-1)
        frm.chkLogStartDate.Checked = True
        frm.chkLogEndDate.Checked = True
        Dim rows = frm.ServerLogsBindingSource.List.Cast(Of DataRowView).ToList
        Assert.Equal({"two days ago"}, rows.Select(Function(r) CStr(r("Data"))))
        Assert.Equal("ERROR", rows(0)("Type"))
        frm.chkLogStartDate.Checked = False
        frm.dtpLogDateEnd.Value = Date.Today.AddDays(-5)
        Assert.Equal({"ten days ago"}, frm.ServerLogsBindingSource.List.Cast(Of DataRowView).Select(Function(r) CStr(r("Data"))))
    End Sub

    <Fact>
    Public Sub ZoneTreeShowsEachZonesOccupancy()
        Dim frm = NewMainWindow()
        ' A zone whose parent is the schema's Outside zone is not shown, as that zone is not.
        Assert.Equal(1, modDatabase.ExecuteNonQuery("INSERT INTO zones (id, name, parent_zone_id) SELECT 11, 'Car park', id FROM zones WHERE name = 'Outside'", ""))
        ' Wing in the plant holds Annex (listed before it); the outside Yard exit, listed last, is not shown.
        Assert.Equal(3, modDatabase.ExecuteNonQuery("INSERT INTO zones (id, name, parent_zone_id, zone_outside) VALUES (12, 'Annex', 13, 0), (13, 'Wing', 7, 0), (14, 'Yard exit', 6, 1)", ""))
        Run(frm, "btnRefreshTreeView_Click")
        Dim tnRoot = frm.trvZonesDoors.Nodes(0)
        ' The schema's own Building zone is empty; its Outside zone is not shown.
        Assert.Equal("All Zones (3)", tnRoot.Text)
        Assert.Equal({"Building (0)", "Plant (2)", "Yard (1)"}, tnRoot.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        Assert.Equal({"Gate", "Wing (0)"}, tnRoot.Nodes(1).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        Assert.Equal("Annex (0)", tnRoot.Nodes(1).Nodes(1).Nodes(0).Text)
        ' Cy walks through the gate into the plant.
        modDatabase.ExecuteNonQuery("UPDATE user_occupancy SET current_zone_id = 7 WHERE id = 9", "")
        frm.UpdateZoneOccupancies()
        Assert.Equal({"Building (0)", "Plant (3)", "Yard (0)"}, tnRoot.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        Assert.Equal("All Zones (3)", tnRoot.Text)
    End Sub
    <Fact>
    Public Sub ZoneActivityListsTheZonesBadgeVerifyAndLoginActivity()
        Dim frm = NewMainWindow()
        For Each sSQL In {"INSERT INTO verify_activities (badge_no, reader_id, user_id, entry_granted, zone_id, timestamp) VALUES ('108', 2, 8, 1, 7, NOW())",
                          "INSERT INTO verify_activities (badge_no, reader_id, user_id, entry_granted, zone_id, timestamp) VALUES ('109', 2, 9, 1, 6, NOW())",
                          "INSERT INTO reader_activities (reader_id, user_id, door_id, logged_in_at) VALUES (2, 5, 4, datetime('now', '-1 minute'))"}
            Assert.Equal(1, modDatabase.ExecuteNonQuery(sSQL, ""))
        Next
        Run(frm, "btnRefreshTreeView_Click")
        ' The Plant: the four badge-ins through its gate, Bob's verify there (not Cy's in the yard), Ada's login at the gate.
        frm.LoadDataGrid(frm.trvZonesDoors.Nodes(0).Nodes(1), frm.dgvFilteredAct, Date.Now.AddDays(-1), "", 100, False)
        Assert.Equal({"Babbage, Bob", "Babbage, Bob", "Conway, Cy", "Lovelace, Ada", "Lovelace, Ada", "Lovelace, Ada"}, Column0(frm.dgvFilteredAct).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub DefaultHandheldDataIsBuiltFromTheServersLists()
        NewMainWindow()
        Dim frm As New frmServiceSettings()
        frm.BuildNewReaderDefaultData()
        Dim sZip As String = XPressEntryServer.modXpressEntry.g_Settings.ReaderDefaultDataFilename
        Assert.True(File.Exists(sZip), frm.lblReaderDefaultDataStatus.Text)
        Dim sDir = Path.Combine(Path.GetTempPath(), "xpe_hh_" & Guid.NewGuid().ToString("N"))
        Using zip = Ionic.Zip.ZipFile.Read(sZip)
            Assert.Equal({"headers.txt", "install_settings.txt", "xpdb_hh.db3"}, zip.EntryFileNames.Where(Function(s) Not s.EndsWith(".csv")).OrderBy(Function(s) s))
            zip("xpdb_hh.db3").Extract(sDir)
        End Using
        Using conn As New Data.SQLite.SQLiteConnection("Data Source=" & Path.Combine(sDir, "xpdb_hh.db3"))
            conn.Open()
            Dim dt = modDatabase.GetDataTableBySQL("SELECT u.last_name, b.badge_no, z.zone_id FROM users u JOIN badges b ON b.user_id = u.id JOIN users_last_zone z ON z.id = u.id ORDER BY u.id", conn)
            Assert.Equal({"Lovelace 105 7", "Babbage 108 7", "Conway 109 6"}, dt.Rows.Cast(Of DataRow).Select(Function(r) $"{r(0)} {r(1)} {r(2)}"))
            ' Each list's version as the handheld check (cHandheldDatabaseCompare) reads the server's.
            Assert.Equal(XPressEntryServer.modXpressEntry.GetLastUpdatedSingle("zones", "updated_at", Nothing, Nothing, " WHERE deleted_at IS NULL"), CStr(modDatabase.GetFieldFromDB("versions", "name='zones'", "", "version", Nothing, conn)))
        End Using
    End Sub

    ' Edit User on a row clicked puts that user in the edit tab's form, whose Save goes through the service (which, behind
    ' the licence, refuses); the muster tab shows who is in each zone, its menus text the muster's missing users or a
    ' tile's user (through the Twilio stand-in) and muster a tile's user, and Finish Muster files it by dlgFinishMuster.
    <Fact>
    Public Sub EditAndMusterTabsWorkThroughTheService()
        Dim frm = NewMainWindow()
        Assert.Equal(1, modDatabase.ExecuteNonQuery("INSERT INTO muster_activities (user_id, user_name, zone_end_id, status, timestamp) VALUES (9, 'Conway, Cy', 6, 'SCANNED', NOW())", ""))
        Dim host = ServicesHostTests.NewHost()
        ' The host's settings, as its start reads them.
        XPressEntryServicesHost.modXpressEntry.g_Settings = New XPressEntryServicesHost.cProgramSettings(modDatabase.GlobalDb())
        GetType(XPressEntryServicesHost.cXPEServiceHost).GetMethod("StartActivityQueueProcessor", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(host, Nothing)
        Dim client = ServicesHostTests.StartHostAndConnect(host)
        modXPEFormHelpers.g_cXPEAPIServiceClient = client
        Dim sms As New TwilioServiceStandIn.cTwilioServiceStandIn(Newtonsoft.Json.Linq.JObject.Parse("{accounts: [{sid: 'AC9', auth_token: 't9'}]}"))
        sms.Start(29996)
        Try
            frm.DockAddEditAndMusterForms()
            GetType(frmMain).GetField("m_iSelectedUserID", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(frm, 8)
            Run(frm, "EditUserToolStripMenuItem_Click")
            Assert.Same(frm.tabEdit, frm.tcMainTabs.SelectedTab)
            Assert.Same(frm.DockPanelAddEdit, g_frmAddEditInfo.Parent)
            Dim edit = g_frmAddEditInfo.Controls.OfType(Of FlowLayoutPanel).Single().Controls
            Dim txt = edit.OfType(Of TextBox).ToList()
            Assert.Equal({"Bob", "Babbage"}, {txt(0).Text, txt(1).Text})
            txt(1).Text = "Byron"
            ' Save, as its button runs it (the window is not shown, so PerformClick would not).
            GetType(XPressEntryForms.frmAddEditInfo).GetMethod("SaveUser", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(g_frmAddEditInfo, Nothing)
            Assert.Equal("Service Not Licensed", edit.OfType(Of Label).Last().Text)
            Assert.Equal("Babbage", modDatabase.GetDataTableBySQL("SELECT last_name FROM users WHERE id = 8").Rows(0)(0))

            Run(frm, "mnuMuster_Click")
            g_frmMuster.FillFilteredMuster()
            Dim lsv = g_frmMuster.Controls.OfType(Of ListView).Single()
            Assert.Equal({"Building (0)", "Plant (2)", "Yard (1)"}, lsv.Groups.Cast(Of ListViewGroup).Select(Function(g) g.Header).OrderBy(Function(s) s))
            ' Ada and Bob, in the plant, are missing; Cy is texted from his tile, and Bob mustered from his.
            g_Settings.TwilioAccountID = "AC9" : g_Settings.TwilioAuthentication = "t9" : g_Settings.TwilioPhoneNumber = "+15550109999" : g_Settings.TwilioUrl = "http://localhost:29996"
            modDatabase.ExecuteNonQuery("UPDATE users SET telephone_cell = '555-010-' || (1000 + id)", "")
            Run(frm, "mnuTextMissingUsers_Click")
            ' A tile is selected as a click selects it, once the list has its window.
            Assert.NotEqual(IntPtr.Zero, lsv.Handle)
            lsv.Items("9").Selected = True
            Run(frm, "TextUserToolStripMenuItem_Click")
            lsv.Items("9").Selected = False
            lsv.Items("8").Selected = True
            Run(frm, "MusterUserToolStripMenuItem_Click")
            For i = 1 To 150
                If sms.Store("messages").Count = 3 AndAlso modDatabase.ExecuteScalarQuery("SELECT COUNT(*) FROM muster_activities WHERE user_id = 8 AND zone_end_id = 7") = 1 Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Equal({"+15550101005", "+15550101008", "+15550101009"}, sms.Store("messages").Select(Function(m) CStr(m("to"))).OrderBy(Function(x) x))
            Assert.All(sms.Store("messages"), Sub(m) Assert.Equal(g_Settings.NotifyMusterBody, CStr(m("body"))))
            ' The dialog, shown modally, is given a name and confirmed.
            Dim tmr As New Timer With {.Interval = 200}
            AddHandler tmr.Tick, Sub()
                                     For Each dlg In Application.OpenForms.OfType(Of dlgFinishMuster).ToList()
                                         tmr.Stop()
                                         dlg.txtMusterName.Text = "Fire drill"
                                         dlg.OK_Button.PerformClick()
                                     Next
                                 End Sub
            tmr.Start()
            Run(frm, "FinishMuster")
            ' Cy and Bob, scanned, are verified in it; Ada, still in the plant, is filed as unverified.
            Dim dt = modDatabase.GetDataTableBySQL("SELECT m.name, a.user_id, a.status FROM musters m JOIN muster_activities a ON a.muster_id = m.id ORDER BY a.user_id")
            Assert.Equal({"Fire drill 5 UNVERIFIED", "Fire drill 8 VERIFIED", "Fire drill 9 VERIFIED"}, dt.Rows.Cast(Of DataRow).Select(Function(r) $"{r(0)} {r(1)} {r(2)}"))
        Finally
            modXPEFormHelpers.g_cXPEAPIServiceClient = Nothing
            XPressEntryServicesHost.modXpressEntry.g_Settings = Nothing
            g_frmAddEditInfo = Nothing
            g_frmMuster = Nothing
            sms.Stop()
            ServicesHostTests.StopHost(host, client)
        End Try
    End Sub

    ' The main window's setup docks the Events, Alarms and Questionnaire forms, which read the service: the events follow
    ' one deleted, an alarm reported is added and one acknowledged greys, and the answers of the days chosen show.
    <Fact>
    Public Sub EventsAlarmsAndQuestionnaireTabsShowTheServicesLists()
        Dim frm = NewMainWindow()
        For Each sSQL In {"INSERT INTO events (id, name, start_time, end_time) VALUES (3, 'Open day', NOW(), NOW())",
                          "INSERT INTO events (id, name, start_time, end_time) VALUES (4, 'Audit', NOW(), NOW())",
                          "INSERT INTO alarm_activities (id, description, timestamp) VALUES (1, 'Gate held open', NOW())",
                          "INSERT INTO activity_form_fields (id, name, prompt) VALUES (1, 'temperature', 'Temperature?')",
                          "INSERT INTO form_field_responses (badge_activity_id, activity_form_field_id, value) SELECT id, 1, '36.6' FROM badge_activities WHERE user_id = 8"}
            Assert.Equal(1, modDatabase.ExecuteNonQuery(sSQL, ""))
        Next
        Dim host = ServicesHostTests.NewHost()
        XPressEntryServicesHost.modXpressEntry.g_Settings = New XPressEntryServicesHost.cProgramSettings(modDatabase.GlobalDb())
        Dim client = ServicesHostTests.StartHostAndConnect(host)
        modXPEFormHelpers.g_cXPEAPIServiceClient = client
        Try
            frm.DockAddEditAndMusterForms()
            Assert.Same(frm.DockPanelEvents, g_frmEvents.Parent)
            ' Each loads as its tab is first shown.
            For Each f As Form In {g_frmEvents, g_frmAlarms, g_frmQuestionnaire}
                GetType(Form).GetMethod("OnLoad", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {EventArgs.Empty})
            Next
            Dim lsvEvents = g_frmEvents.Controls.OfType(Of ListView).Single()
            Assert.Equal({"Audit", "Open day"}, lsvEvents.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).OrderBy(Function(s) s))
            Assert.Equal(1, modDatabase.ExecuteNonQuery("UPDATE events SET deleted_at = NOW() WHERE id = 4", ""))
            GetType(modServiceConfigurationHelpers).GetMethod("EventModified", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {4})
            Assert.Equal({"Open day"}, lsvEvents.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))

            Dim lsvAlarms = g_frmAlarms.Controls.OfType(Of ListView).Single()
            modXPEFormHelpers.AlarmCreatedHandler(New Ralvaria.Models.AlarmActivityData With {.id = 2, .description = "Panic at the dock", .timestamp = Now})
            Assert.Equal({"Panic at the dock", "Gate held open"}, lsvAlarms.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text))
            modXPEFormHelpers.AlarmUpdatedHandler(New List(Of Ralvaria.Models.AlarmActivityData) From {New Ralvaria.Models.AlarmActivityData With {.id = 1, .description = "Gate held open", .timestamp = Now}})
            Assert.Equal(Color.Gray, lsvAlarms.Items("1").ForeColor)

            Dim dgv = g_frmQuestionnaire.Controls.OfType(Of DataGridView).Single()
            Assert.Equal({"Babbage 36.6"}, dgv.Rows.Cast(Of DataGridViewRow).Select(Function(r) $"{r.Cells("last_name").Value} {r.Cells("response_value_1").Value}"))
        Finally
            modXPEFormHelpers.g_cXPEAPIServiceClient = Nothing
            XPressEntryServicesHost.modXpressEntry.g_Settings = Nothing
            g_frmAddEditInfo = Nothing
            g_frmMuster = Nothing
            g_frmEvents = Nothing
            g_frmAlarms = Nothing
            g_frmQuestionnaire = Nothing
            ServicesHostTests.StopHost(host, client)
        End Try
    End Sub

    ' Each settings page saves what it shows: the reset hour 0 (12 AM), the web occupancy port, the badge fields' types
    ' (unset slots keep their default names and Guids), the GUID log flag, and the reader profile's sounds.
    <Fact>
    Public Sub SettingsPagesSaveWhatTheyShow()
        NewMainWindow()
        g_Settings.UserAccessCountResetTime = 0
        Dim gen As New frmGeneral()
        gen.LoadData()
        gen.SaveData()
        Assert.Equal(0, g_Settings.UserAccessCountResetTime)

        Dim sv As New frmSvrGeneral()
        sv.LoadData()
        Assert.Equal("30006", sv.txtWebOccupancyPort.Text)
        sv.txtWebOccupancyPort.Text = "30116"
        sv.SaveData()
        Assert.Equal("30116", modDatabase.GetDataTableBySQL("SELECT value FROM settings WHERE name = 'xpress_entry_web_occupancy_port'").Rows(0)(0))

        ' Unset slots read as their default names, with the same Guid on each read.
        Assert.Equal("UDF7", g_Settings.NCUDF7.sName)
        Assert.Equal(g_Settings.NCUDF7.Guid, g_Settings.NCUDF7.Guid)
        Dim nc As New frmNamingConventions()
        nc.LoadData()
        Assert.Equal("BDF2", nc.dgvBadgeDefinedFields.Rows(1).Cells("colBadgeName").Value)
        nc.dgvBadgeDefinedFields.Rows(1).Cells("colBadgeType").Value = CStr(CInt(Ralvaria.Models.UDFWithType.UDF_TYPES.CheckBox))
        nc.SaveData()
        Assert.Equal(Ralvaria.Models.UDFWithType.UDF_TYPES.CheckBox, g_Settings.NCBDFWithType2.iType)
        Assert.Equal("BDF3", g_Settings.NCBDFWithType3.sName)
        Assert.Equal(nc.dgvBadgeDefinedFields.Rows(2).Cells("colBadgeGuid").Value, g_Settings.NCBDFWithType3.Guid.ToString)
        ' Its reset asks in words.
        Assert.StartsWith("This will reset the Naming Conventions", Ralvaria.Forms.frmRTLBase.GetLocalizedResource("frmSettings_738_This_will_reset_the_Naming_Conventions_to_the_DefaultsUserUsersDoorDoorsZoneZonesCertificateCertificates"))

        Dim lg As New frmLogging(Nothing)
        lg.LoadData()
        lg.chkIncludeGUIDInLog.Checked = True
        lg.SaveData()
        Assert.Equal("True", modDatabase.GetDataTableBySQL("SELECT value FROM settings WHERE name = 'include_guid_in_dm_log'").Rows(0)(0))

        ' A question's changed prompt is saved and its stored type data kept.
        Assert.Equal(1, modDatabase.ExecuteNonQuery("INSERT INTO activity_form_fields (id, name, prompt, input_field_type, field_type_data) VALUES (3, 'ppe', 'PPE on?', 4, 'Yes;No')", ""))
        Dim qs As New frmQuestionSetup()
        qs.LoadData()
        CType(qs.flpCustomActivityField.Controls(0), DynamicQuestionaireFormField).Prompt = "Hard hat on?"
        qs.SaveData()
        Assert.Equal({"Hard hat on?", "Yes;No"}, modDatabase.GetDataTableBySQL("SELECT prompt, field_type_data FROM activity_form_fields WHERE id = 3").Rows(0).ItemArray.Select(Function(o) CStr(o)))

        ' The reader profile pages save in turn, General first: its sounds are joined as text.
        Dim dr = modDatabase.GetDataTableBySQL("SELECT * FROM reader_profiles WHERE name = 'Default'").Rows(0)
        Dim prof As New Ralvaria.Models.ReaderProfileData(dr)
        Dim rd As New frmRdGeneral()
        rd.LoadReaderProfile(dr, prof)
        rd.SaveReaderProfile(Nothing, prof)
        Assert.Equal("1;2;3;1", prof.reader_validation_sounds)
    End Sub

    ' Ports changed elsewhere, as the settings-changed notification brings them, show on the open Server page.
    <Fact>
    Public Sub ServerPageShowsPortsChangedElsewhere()
        NewMainWindow()
        Dim sv As New frmSvrGeneral()
        sv.LoadData()
        Dim settings As New XPressEntry.cSettingsVariables
        Dim sErr As String = ""
        settings.m_bloading = False
        settings.XPressEntryServerPort = "30190"
        settings.XPressEntryServerSSLPort = 30191
        Assert.True(settings.SerializeHash(sErr) AndAlso settings.DeserializeHash(sErr), sErr)
        sv.SettingsChangedHandler(settings)
        Assert.Equal({"30190", "30191"}, {sv.txtPort.Text, sv.txtSSLPort.Text})
    End Sub

    ' A reader profile page opened straight from the tree shows the Default profile, and its Save reaches the service
    ' (licence flag set past its check): a long image folder takes the profile past the binding's 8,192-character
    ' default quota, and Key B on the Smartcards page reads back as Key B.
    <Fact>
    Public Sub ReaderProfileSavesFromItsPagesThroughTheService()
        NewMainWindow()
        Dim host = ServicesHostTests.NewHost()
        XPressEntryServicesHost.modXpressEntry.g_Settings = New XPressEntryServicesHost.cProgramSettings(modDatabase.GlobalDb())
        Dim client = ServicesHostTests.StartHostAndConnect(host)
        modXPEFormHelpers.g_cXPEAPIServiceClient = client
        Dim fiLicence = GetType(XPressEntryServicesHost.cXPEServiceHost).Assembly.GetType("XPressEntryServicesHost.modXPressEntryLicense").GetField("g_bLicenseValid")
        fiLicence.SetValue(Nothing, True)
        ' The window as the main window opens it (its default instance, which the profile pages name).
        Dim frm = XPressEntryServer.My.MyProject.Forms.frmSettings1
        Try
            frm.Show()
            frm.trvSettings.SelectedNode = frm.trvSettings.Nodes.Find("ndRdGeneral", True)(0)
            Assert.Equal("Default", frm.m_frmReaderProfiles.getSelectedItem().ToString)
            frm.m_frmRdGeneral.txtImageStorageLocation.Text = "/media/" & New String("p"c, 1500)
            Run(frm, "btnSave_Click")
            frm.trvSettings.SelectedNode = frm.ndRdSmartcardSettings
            frm.m_frmRdSmartcardSettings.cboSelectedKey.SelectedIndex = 1
            Run(frm, "btnSave_Click")
            Dim prof As New Ralvaria.Models.ReaderProfileData(modDatabase.GetDataTableBySQL("SELECT * FROM reader_profiles WHERE name = 'Default'").Rows(0))
            Assert.Equal(1507, prof.images_storage_location.Length)
            Assert.Equal("KeyB", prof.mifare_settings.Split(";"c)(7))
            Assert.Equal("KeyB", frm.m_frmRdSmartcardSettings.cboSelectedKey.Text)
        Finally
            frm.Dispose()
            fiLicence.SetValue(Nothing, False)
            modXPEFormHelpers.g_cXPEAPIServiceClient = Nothing
            XPressEntryServicesHost.modXpressEntry.g_Settings = Nothing
            ServicesHostTests.StopHost(host, client)
        End Try
    End Sub

    ' The Custom Display page loads one profile with a logo, then one without: the second shows, and saves, no logo.
    <Fact>
    Public Sub CustomDisplayPageShowsNoLogoForAProfileWithout()
        NewMainWindow()
        Dim dr = modDatabase.GetDataTableBySQL("SELECT * FROM reader_profiles WHERE name = 'Default'").Rows(0)
        Dim prof As New Ralvaria.Models.ReaderProfileData(dr) With {.use_logo_file = True, .logo_height = 2}
        Dim ms As New MemoryStream()
        Using bmp As New Bitmap(2, 2)
            bmp.Save(ms, Imaging.ImageFormat.Bmp)
        End Using
        prof.logo_file = ms.ToArray
        Dim cd As New frmRdCustomDisplay()
        cd.LoadReaderProfile(dr, prof)
        prof.logo_file = New Byte() {}
        cd.LoadReaderProfile(dr, prof)
        cd.SaveReaderProfile(Nothing, prof)
        Assert.Empty(prof.logo_file)
    End Sub

    ' With Show Images on, each row's picture (the user's, or the blank face) is an image the grid can paint.
    <Fact>
    Public Sub ActivityGridsShowThePictures()
        Dim frm = NewMainWindow()
        Dim lstParams As New List(Of Data.Common.DbParameter) From {modDatabase.NewDbParameter("tiny", DbType.Binary, Ralvaria.Forms.modImageProcessing.ImageToByteArray(New Bitmap(6, 6)), -1)}
        Assert.Equal(1, modDatabase.ExecuteNonQuery("INSERT INTO pictures (id, tiny) VALUES (3, @tiny)", lstParams, "", Nothing, Nothing))
        Assert.Equal(1, modDatabase.ExecuteNonQuery("UPDATE users SET picture_id = 3 WHERE id = 5", ""))
        frm.LoadDataGrid(Nothing, frm.dgvRecentAct, Date.Now.AddDays(-1), "", 100, True)
        Assert.Equal(4, frm.dgvRecentAct.Rows.Count)
        Assert.All(frm.dgvRecentAct.Rows.Cast(Of DataGridViewRow), Sub(r) Assert.IsAssignableFrom(Of Image)(r.Cells(1).FormattedValue))
    End Sub

    ' The General page loads a profile with custom connection colours on, then one with them off: the second keeps
    ' its stored colours when saved.
    <Fact>
    Public Sub GeneralPageKeepsTheColoursOfAProfileWithCustomColoursOff()
        NewMainWindow()
        Dim dr = modDatabase.GetDataTableBySQL("SELECT * FROM reader_profiles WHERE name = 'Default'").Rows(0)
        Dim prof As New Ralvaria.Models.ReaderProfileData(dr) With {.use_custom_colors_for_server_connection_Status = True}
        Dim rd As New frmRdGeneral()
        rd.LoadReaderProfile(dr, prof)
        prof.use_custom_colors_for_server_connection_Status = False
        prof.server_connection_status_colors = BuildConnectionStatusColorsB64(Color.Red, Color.Blue, Color.Green)
        rd.LoadReaderProfile(dr, prof)
        rd.SaveReaderProfile(Nothing, prof)
        Assert.Equal(BuildConnectionStatusColorsB64(Color.Red, Color.Blue, Color.Green), prof.server_connection_status_colors)
    End Sub

    ' The Alerts page's Save hands the alert types to the running service, which starts its alert queue with panic alerts
    ' alone on; a fresh settings object reads each type, and the gender flag beside the vehicles flag, under its own key,
    ' also after a load that finds a setting missing has saved them all at once.
    <Fact>
    Public Sub AlertTypesSavedOnTheirPageReachTheServiceAndReadBack()
        NewMainWindow()
        g_Settings.EnableGenderField = True
        g_Settings.EnableVehicles = False
        Dim host = ServicesHostTests.NewHost()
        XPressEntryServicesHost.modXpressEntry.g_Settings = New XPressEntryServicesHost.cProgramSettings(modDatabase.GlobalDb())
        Dim client = ServicesHostTests.StartHostAndConnect(host)
        modXPEFormHelpers.g_cXPEAPIServiceClient = client
        Try
            Using frm As New frmSettings1()
                frm.Show()
                frm.trvSettings.SelectedNode = frm.trvSettings.Nodes.Find("ndAlerts", False)(0)
                Dim pg = frm.m_frmAlerts
                ' None for muster, RFID and data manager errors; Text/SMS + Email for panic alerts.
                For Each kv In {(pg.cboAlertTypeOnMuster, 0), (pg.cboAlertTypeOnRFIDError, 0), (pg.cboAlertTypeOnDataManagerError, 0), (pg.cboAlertTypeOnPanic, 3)}
                    kv.Item1.SelectedIndex = kv.Item2
                Next
                Run(frm, "btnSave_Click")
            End Using
            Assert.Equal(3, XPressEntryServicesHost.modXpressEntry.g_Settings.AlertTypeOnPanic)
            Assert.NotNull(Ralvaria.Alerts.modAlerts.g_alertQueueHandler)
        Finally
            Ralvaria.Alerts.modAlerts.g_alertQueueHandler?.Close()
            Ralvaria.Alerts.modAlerts.g_alertQueueHandler = Nothing
            modXPEFormHelpers.g_cXPEAPIServiceClient = Nothing
            XPressEntryServicesHost.modXpressEntry.g_Settings = Nothing
            ServicesHostTests.StopHost(host, client)
        End Try
        Assert.Equal(1, modDatabase.ExecuteNonQuery("DELETE FROM settings WHERE name = 'twilio_url'", ""))
        For i = 1 To 2
            Dim fresh As New cProgramSettings(modDatabase.GlobalDb())
            Assert.Equal({-1, 3}, {fresh.AlertTypeOnDataManagerError, fresh.AlertTypeOnPanic})
            Assert.True(fresh.EnableGenderField)
        Next
    End Sub

    ' On the Panic Alert page, unchecking one of the six panic buttons leaves the other five checked.
    <Fact>
    Public Sub PanicAlertPageUnchecksOnlyTheButtonUnchecked()
        NewMainWindow()
        Dim dr = modDatabase.GetDataTableBySQL("SELECT * FROM reader_profiles WHERE name = 'Default'").Rows(0)
        Dim prof As New Ralvaria.Models.ReaderProfileData(dr) With {.enable_panic_alert = True,
            .panic_alert_settings = "{""f1"":true,""f2"":true,""f3"":true,""f4"":true,""f5"":true,""f6"":true}"}
        Dim pa As New frmRdPanicAlertSettings()
        pa.LoadReaderProfile(dr, prof)
        pa.chkF3.Checked = False
        pa.SaveReaderProfile(Nothing, prof)
        Assert.StartsWith("{""f1"":true,""f2"":true,""f3"":false,""f4"":true,""f5"":true,""f6"":true,", prof.panic_alert_settings)
    End Sub

    ' A data manager added on the Data Managers page gets its own page under that node when the page is saved.
    <Fact>
    Public Sub AddedDataManagerGetsItsPageOnSave()
        NewMainWindow()
        Using frm As New frmSettings1()
            frm.Show()
            frm.trvSettings.SelectedNode = frm.ndDataManagers
            Dim dm = frm.m_frmDMAddRemove
            dm.cboDataManagerType.SelectedIndex = 1
            dm.txtDMName.Text = "North gate"
            Run(dm, "btnAdd_Click")
            Run(frm, "btnSave_Click")
            Assert.Contains("North gate", frm.ndDataManagers.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        End Using
    End Sub

    ' The Validations page loads a profile that counts user accesses, then one with no count settings: the second
    ' saves counting off.
    <Fact>
    Public Sub ValidationsPageSavesCountingOffForAProfileWithoutCountSettings()
        NewMainWindow()
        Dim dr = modDatabase.GetDataTableBySQL("SELECT * FROM reader_profiles WHERE name = 'Default'").Rows(0)
        Dim prof As New Ralvaria.Models.ReaderProfileData(dr) With {.user_access_count_validation_settings = "{""enabled"":true}"}
        Dim rv As New frmRdrValidations()
        rv.LoadReaderProfile(dr, prof)
        prof.user_access_count_validation_settings = ""
        rv.LoadReaderProfile(dr, prof)
        rv.SaveReaderProfile(Nothing, prof)
        Assert.Contains("""enabled"":false", prof.user_access_count_validation_settings)
    End Sub

    <Fact>
    Public Sub CheckinStampsTheLatestServerStart()
        Dim frm = NewMainWindow()
        Assert.Equal(1, modDatabase.ExecuteNonQuery(modXpeSql.XPE_SQL_RECORD_SERVER_BOOTUP, ""))
        Run(frm, "tmrCheckin_Tick")
        Assert.Equal(1, modDatabase.ExecuteScalarQuery("SELECT COUNT(*) FROM server_activities WHERE checked_in_at IS NOT NULL"))
    End Sub

    ' The Wiegand formats shipped beside the program (WF.INI) are the settings' default: Test Wiegand reads a 26-bit card.
    <Fact>
    Public Sub TestWiegandReadsTheShippedFormats()
        NewMainWindow()
        Dim wbi As New Ralvaria.Utilities.cWiegandBadgeInput(Ralvaria.Utilities.cWiegandBadgeInput.DATA_SOURCE.DATA_SOURCE_HID_RFID_READER, "1A1802B2", 26, 1, Ralvaria.Utilities.modWiegandFormats.g_aWF)
        Assert.Equal("12 345", wbi.FacilityCode & " " & wbi.ToString)
    End Sub

    ' The Messages tab lists the message types and the readers, "everyone" first: Send Canned writes a message for the
    ' reader checked, or for each reader with "everyone" chosen; a message's name box shows its user.
    <Fact>
    Public Sub MessagesTabSendsACannedMessageAndShowsItsUser()
        Dim frm = NewMainWindow()
        Assert.Equal(1, modDatabase.ExecuteNonQuery("INSERT INTO readers (id, name) VALUES (3, 'Dock reader')", ""))
        frm.LoadMessagesTab()
        frm.cboMessageType.SelectedIndex = 0
        frm.txtMessage.Text = "Fire drill"
        Assert.Equal("Dock reader", frm.clbMessageReaders.Items(1).ToString())
        frm.clbMessageReaders.SetItemChecked(1, True)
        frm.clbMessageReaders.SetSelected(1, True)
        Run(frm, "btnSendCanned_Click")
        Assert.Equal("3", String.Join(",", modDatabase.GetDataTableBySQL("SELECT reader_id FROM messages WHERE content = 'Fire drill' ORDER BY reader_id").Rows.Cast(Of DataRow).Select(Function(r) r(0))))
        frm.clbMessageReaders.SetSelected(0, True)
        Run(frm, "btnSendCanned_Click")
        Assert.Equal(1, CInt(modDatabase.ExecuteScalarQuery("SELECT COUNT(*) FROM messages WHERE content = 'Fire drill' AND reader_id = 2")))
        modDatabase.ExecuteNonQuery("UPDATE messages SET user_id = 8", "")
        frm.LoadMessagesTab()
        frm.dgvMessages.Rows(0).Selected = True
        Assert.Equal("Babbage, Bob", frm.txtMsgName.Text)
    End Sub

    ' The muster text goes on past a user whose cell phone holds only a dash: the next user is still texted.
    <Fact>
    Public Sub MusterTextGoesOnPastAPhoneOfSeparatorsOnly()
        NewMainWindow()
        Dim sms As New TwilioServiceStandIn.cTwilioServiceStandIn(Newtonsoft.Json.Linq.JObject.Parse("{accounts: [{sid: 'AC9', auth_token: 't9'}]}"))
        sms.Start(29996)
        Try
            g_Settings.TwilioAccountID = "AC9" : g_Settings.TwilioAuthentication = "t9" : g_Settings.TwilioPhoneNumber = "+15550109999" : g_Settings.TwilioUrl = "http://localhost:29996"
            Dim dt As New DataTable
            dt.Columns.Add("user_id", GetType(Integer))
            dt.Columns.Add("telephone_cell")
            dt.Rows.Add(5, "-")
            dt.Rows.Add(8, "555-010-1008")
            modTwilio.SendMusterTextMessageFromBackgroundWorker(dt.Rows.Cast(Of Object).ToList(), Nothing)
            Assert.Contains("+15550101008", sms.Store("messages").Select(Function(m) CStr(m("to"))))
        Finally
            sms.Stop()
        End Try
    End Sub

End Class
