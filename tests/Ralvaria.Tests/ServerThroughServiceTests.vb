Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.ServiceModel.Dispatcher
Imports Ralvaria.DatabaseSync
Imports XPressEntry
Imports XPressEntryServer
Imports Xunit

Public Class ServerThroughServiceTests

    ' The lock file mono-service keeps for the service it runs (its default, /tmp/<exe>.lock), with its process id.
    Private Const SERVICE_LOCK As String = "/tmp/XPressEntryService.exe.lock"

    ' In one process, behind the licence: a database made by the program's schema code (with its admin login),
    ' where zone Hall (11) and zone Street (12) meet at door Front (5) and Grace (21, badge 2021) is in the hall,
    ' handheld Scanner (31) last synced from 127.0.0.1 and event Fire drill (41) is planned; the service host started on
    ' its API port as ServicesHostTests starts it, under the lock file mono-service would keep; the main window made directly.
    Private Shared Function StartServiceAndWindow() As XPressEntryServicesHost.cXPEServiceHost
        Dim sFile = Path.Combine(Path.GetTempPath(), "xpe_svr_" & Guid.NewGuid().ToString("N") & ".db3")
        modDatabase.SetGlobalConnString("Data Source=" & sFile, modDatabase.DB_TYPES.SQLITE)
        XPressEntryServer.modXpressEntry.g_Settings = Nothing
        XPressEntryServicesHost.modXpressEntry.g_Settings = Nothing
        ' An alert queue an earlier test left polling would push its alerts to this window's client.
        Ralvaria.Alerts.modAlerts.g_alertQueueHandler?.Close()
        Ralvaria.Alerts.modAlerts.g_alertQueueHandler = Nothing
        Dim sErr As String = ""
        Assert.True(XPressEntryServer.modDatabaseXPE.CreateDatabaseTables(sErr, Nothing, False), sErr)
        For Each sSQL In {"INSERT INTO zones (id, name) VALUES (11, 'Hall')", "INSERT INTO zones (id, name) VALUES (12, 'Street')",
                          "INSERT INTO doors (id, name, zone_1_id, zone_2_id) VALUES (5, 'Front', 11, 12)",
                          "INSERT INTO users (id, first_name, last_name) VALUES (21, 'Grace', 'Hopper')",
                          "INSERT INTO badges (id, user_id, badge_no) VALUES (21, 21, '2021')",
                          "INSERT INTO user_occupancy (id, current_zone_id, last_seen_timestamp) VALUES (21, 11, NOW())",
                          "INSERT INTO readers (id, name, guid, server_reader) VALUES (31, 'Scanner', 'hh-31', 0)",
                          "INSERT INTO reader_status (id, last_synced_at, last_sync_version, last_ip_address, is_online) VALUES (31, 638000000000000000, '7', '127.0.0.1', 1)",
                          "INSERT INTO events (id, name, start_time, end_time) VALUES (41, 'Fire drill', NOW(), NOW())"}
            Assert.Equal(1, modDatabase.ExecuteNonQuery(sSQL, sErr))
        Next
        ' The service reads its settings as it starts (modServiceOnly).
        XPressEntryServicesHost.modXpressEntry.g_Settings = New XPressEntryServicesHost.cProgramSettings(modDatabase.GlobalDb())
        Dim host = DirectCast(FormatterServices.GetUninitializedObject(GetType(XPressEntryServicesHost.cXPEServiceHost)), XPressEntryServicesHost.cXPEServiceHost)
        Dim sh = host.StartServiceHost(29999)
        Assert.NotNull(sh)
        For Each cd As ChannelDispatcher In sh.ChannelDispatchers
            For Each ed In cd.Endpoints
                ed.DispatchRuntime.InstanceProvider = New ServicesHostTests.cUnlicensedInstances()
            Next
        Next
        File.WriteAllText(SERVICE_LOCK, Process.GetCurrentProcess().Id & vbLf)
        modXPEFormHelpers.g_frmMainReference = New frmMain With {.m_bLoadingForm = False}
        Return host
    End Function

    Private Shared Sub StopServiceAndWindow(host As XPressEntryServicesHost.cXPEServiceHost)
        File.Delete(SERVICE_LOCK)
        modXPEFormHelpers.g_cXPEAPIServiceClient?.Dispose()
        modXPEFormHelpers.g_cXPEAPIServiceClient = Nothing
        LoggedInUser.ClearLogin()
        ' Disposed, the window's timers (started by its start path) stop.
        modXPEFormHelpers.g_frmMainReference.Dispose()
        modXPEFormHelpers.g_frmMainReference = Nothing
        g_frmAddEditInfo = Nothing : g_frmMuster = Nothing : g_frmEvents = Nothing : g_frmAlarms = Nothing : g_frmQuestionnaire = Nothing
        host.StopServiceHost()
    End Sub

    ' Runs a handler of a window as its control's event would.
    Private Shared Function Run(frm As Form, sHandler As String) As Object
        Return frm.GetType().GetMethod(sHandler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, If(sHandler.Contains("_"), {frm, EventArgs.Empty}, Nothing))
    End Function

    ' The login window's login (what its Log In runs) with this user name and password: True when it passed.
    Private Shared Function LogIn(sUser As String, sPassword As String) As Boolean
        Using frm As New frmLogin()
            Run(frm, "frmLogin_Load")
            frm.txtUserName.Text = sUser
            frm.txtPassword.Text = sPassword
            Return CBool(Run(frm, "AttemptLogin"))
        End Using
    End Function

    ' The window, shown with its Events tab first, logs in by its Log In box, which lists the service's events at once (tabs
    ' picked after a refused Log In too), and again after Log Out and Log In, with no error box.
    <Fact>
    Public Sub WindowReachesTheRunningServiceAndLoginChecksThePassword()
        Dim host = StartServiceAndWindow()
        Dim frm = modXPEFormHelpers.g_frmMainReference
        Dim tmr As New Timer With {.Interval = 200}
        AddHandler tmr.Tick, Sub()
                                 ' Once the box can take the click (listed before it shows, its button's click did nothing).
                                 For Each box In Application.OpenForms.OfType(Of frmLogin).Where(Function(f) f.btnLogin.CanSelect).ToList()
                                     box.txtUserName.Text = "admin"
                                     box.txtPassword.Text = "<DEFAULT_ADMIN_PASSWORD>"
                                     box.btnLogin.PerformClick()
                                 Next
                                 ' An error box (the window's thread's errors) is closed: under Mono a callback the service
                                 ' pushes (AlertEvents) may be read as the reply of a call made at that moment.
                                 For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                     box.Close()
                                 Next
                             End Sub
        Try
            Assert.True(CBool(Run(frm, "RefreshFormAfterSetDBLocation")))
            ' Shown as its Load leaves it (the setup above, behind the licence check).
            RemoveHandler frm.Load, CType([Delegate].CreateDelegate(GetType(EventHandler), frm, "frmMain_Load"), EventHandler)
            frm.Show()
            Assert.False(LogIn("admin", "wrong"))
            Assert.Equal(-1, LoggedInUser.LoginID())
            tmr.Start()
            ' Tabs picked after the refused Log In (its client is not connected).
            frm.tcMainTabs.SelectedTab = frm.tabAlarms
            frm.tcMainTabs.SelectedTab = frm.tabEvents
            Run(frm, "mnuLogin_Click")
            Assert.True(LoggedInUser.LoginID() > 0)
            Assert.True(LoggedInUser.CanEdit())
            Assert.Same(frm.tabEvents, frm.tcMainTabs.SelectedTab)
            Assert.Equal({"Fire drill"}, g_frmEvents?.Controls.OfType(Of ListView).Single().Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
            ' Log Out, then Log In again (on a new client): the Events tab follows a rename by another client.
            Run(frm, "mnuLogin_Click")
            Run(frm, "mnuLogin_Click")
            Using other As New XPressEntryAPIServiceInterface.cXPressEntryAPIServiceInterface("localhost", "admin", "<DEFAULT_ADMIN_PASSWORD>", "Other", False, "", False)
                Dim sErr As String = ""
                Assert.True(other.CheckServiceConnection(True, sErr) = CONNECTION_STATUS.SERVICE_CONNECTED, sErr)
                Dim ev = other.LoadEvent(41, sErr)
                ev.name = "Fire alarm test"
                Assert.True(other.SaveEvent(ev, sErr), sErr)
            End Using
            Dim lsv = g_frmEvents.Controls.OfType(Of ListView).Single()
            For i = 1 To 50
                Application.DoEvents()
                If lsv.Items(0).Text <> "Fire drill" Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Equal({"Fire alarm test"}, lsv.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
        Finally
            tmr.Dispose()
            StopServiceAndWindow(host)
        End Try
    End Sub

    <Fact>
    Public Sub ManualExitAndHandheldStatusGoThroughTheService()
        Dim host = StartServiceAndWindow()
        Try
            Assert.True(LogIn("admin", "<DEFAULT_ADMIN_PASSWORD>"))
            ' Grace leaves the hall for the street through the front door, on the manual entry/exit window.
            Using frm As New frmManualEnterExit()
                Run(frm, "frmManualEnterExit_Load")
                Run(frm, "picExitMode_Click")
                frm.cboManwaysOrZones.SelectedIndex = frm.cboManwaysOrZones.FindStringExact("Front")
                frm.txtManualSearch.Text = "2021"
                Run(frm, "picEnter_Click")
                Run(frm, "btnManualEnterExit_Click")
            End Using
            Dim row = Assert.Single(modDatabase.GetDataTableBySQL("SELECT user_name, zone_start_id, zone_end_id FROM badge_activities").Rows.Cast(Of DataRow))
            Assert.Equal("Hopper, Grace 11 12", $"{row(0)} {row(1)} {row(2)}")
            Assert.Equal(12, modDatabase.ExecuteScalarQuery("SELECT current_zone_id FROM user_occupancy WHERE id = 21"))
            ' The handheld status window shows the handheld's state from reader_status.
            Run(modXPEFormHelpers.g_frmMainReference, "tsReaderStatuses_Click")
            Dim item = modXPEFormHelpers.g_frmReaderStatus.Controls.OfType(Of ListView).Single().Items("31")
            Assert.Equal({"Scanner", "Yes", "127.0.0.1"}, {item.SubItems(0).Text, item.SubItems(2).Text, item.SubItems(4).Text})
            Assert.NotEqual("", item.SubItems(3).Text)
            modXPEFormHelpers.g_frmReaderStatus.Close()
        Finally
            StopServiceAndWindow(host)
        End Try
    End Sub

    ' A badge number typed in full finds its owner, though another person's longer badge holds it and sorts first.
    <Fact>
    Public Sub ManualSearchFindsTheWholeBadgeFirst()
        Dim host = StartServiceAndWindow()
        Try
            Assert.True(LogIn("admin", "<DEFAULT_ADMIN_PASSWORD>"))
            Assert.Equal(1, modDatabase.ExecuteNonQuery("INSERT INTO users (id, first_name, last_name) VALUES (22, 'Ada', 'Adams')", ""))
            Assert.Equal(1, modDatabase.ExecuteNonQuery("INSERT INTO badges (id, user_id, badge_no) VALUES (22, 22, '12021')", ""))
            Using frm As New frmManualEnterExit()
                Run(frm, "frmManualEnterExit_Load")
                frm.txtManualSearch.Text = "2021"
                Run(frm, "picEnter_Click")
                Assert.Equal("21", frm.lblUserID.Text)
            End Using
        Finally
            StopServiceAndWindow(host)
        End Try
    End Sub

    ' Settings > Data Managers: a manager added there reaches the running service's list; its page saved enabled makes
    ' and starts it in the service, saved disabled tells the service so.
    <Fact>
    Public Sub DataManagerSavedInTheSettingsReachesTheRunningService()
        Dim host = StartServiceAndWindow()
        Try
            Assert.True(LogIn("admin", "<DEFAULT_ADMIN_PASSWORD>"))
            Using frm As New frmSettings1()
                frm.Show()
                frm.trvSettings.SelectedNode = frm.ndDataManagers
                Dim dm = frm.m_frmDMAddRemove
                dm.cboDataManagerType.SelectedIndex = dm.cboDataManagerType.FindStringExact("S2")
                dm.txtDMName.Text = "Dock"
                Run(dm, "btnAdd_Click")
                Run(frm, "btnSave_Click")
                Dim htService = Assert.Single(XPressEntryServicesHost.modXpressEntry.g_Settings.DataManagerSettingsList)
                Assert.Equal("Dock", htService("data_manager_name"))
                frm.trvSettings.SelectedNode = frm.ndDataManagers.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "Dock")
                Dim page = DirectCast(frm.trvSettings.SelectedNode.Tag, frmSingleDataMgr)
                For Each bEnabled In {True, False}
                    page.chkEnableDataManager.Checked = bEnabled
                    Run(frm, "btnSave_Click")
                    Assert.Equal(bEnabled, CBool(XPressEntryServicesHost.modXpressEntry.g_Settings.DataManagerSettingsList(0)("enable_data_manager")))
                Next
                Assert.IsType(Of S2DataManagerPlugin.S2DataManager)(XPressEntryServicesHost.modServiceOnly.g_ExternalDataManager.GetInternalDM(page.GUID))
            End Using
        Finally
            XPressEntryServicesHost.modServiceOnly.g_ExternalDataManager?.Dispose()
            XPressEntryServicesHost.modServiceOnly.g_ExternalDataManager = Nothing
            StopServiceAndWindow(host)
        End Try
    End Sub

    ' Print Current Occupancy: the reports service the host starts beside its API (its StartServerAndClasses) is
    ' reached by the window's reports client made at login, and the report list opens with the occupancy report.
    <Fact>
    Public Sub PrintCurrentOccupancyOpensTheReportListOfTheRunningService()
        Dim host = StartServiceAndWindow()
        XPressEntryServicesHost.modXpressEntry.g_Settings.WebOccupancyPort = 29997
        Try
            Dim sErr As String = ""
            Assert.True(Task.Factory.StartNew(Function() host.StartServerAndClasses(sErr), TaskCreationOptions.LongRunning).Result, sErr)
            Assert.True(LogIn("admin", "<DEFAULT_ADMIN_PASSWORD>"))
            Assert.True(XPressReports.modXPressReports.ShowXPressReports(XPressEntryServer.modXpressEntry.g_xpr, LoggedInUser.GetEnabledReports(), "en-US", sErr), sErr)
            Dim frm = Application.OpenForms.Cast(Of Form).Single(Function(f) f.Text = "XPressReports")
            Dim lstItems = frm.Controls.OfType(Of ListBox).Single().Items.Cast(Of Object).Select(Function(i) i.ToString())
            Assert.Contains("Muster - Past Muster", lstItems)
            Assert.Contains("Occupancy - Current Occupancy", lstItems)
            frm.Close()
        Finally
            Task.Factory.StartNew(AddressOf host.StopXPressEntryServerAndClasses, TaskCreationOptions.LongRunning).Wait()
            StopServiceAndWindow(host)
        End Try
    End Sub

End Class
