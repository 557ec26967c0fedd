' Tests the RS2 data manager against the databases set up by
' SQLImportDataManagerTests.NewDatabases, which each test calls first so it starts from fresh
' data. The settings tests pass WhenShown a handler that fills in and confirms frmRS2DataManager,
' and call ShowSettingsForm while that Using block is still open. The sync and status tests build
' the manager from a settings hashtable with NewDataManager and then call UpdateTables or
' GetStatus on it.
Imports DataManagerBase
Imports Xunit
Imports Ralvaria.Tests.SQLImportDataManagerTests

Public Class RS2DataManagerTests

    <Fact>
    Public Sub SetupFormSavesImportsServerAndFilters()
        SQLImportDataManagerTests.NewDatabases()
        ' full_import_name -1, server and sites are preset so that the form can be checked for
        ' showing them back before anything is edited.
        Dim dm = NewDataManager(DATAMANAGER_TYPE.RS2, New Hashtable From {{"full_import_name", -1}, {"server", "rs2host"}, {"sites", "2"}})
        Using WhenShown(Of RS2DataManagerPlugin.frmRS2DataManager)(
            Sub(f)
                Assert.Equal({"rs2host", "2"}, {f.txtServer.Text, f.txtSites.Text})
                ' Choosing index 1 here is saved as full_import_name "1", and the companies text
                ' as "1"; partial_import_name is not touched and is read back as "-1".
                f.cboFullImport.SelectedIndex = 1
                f.txtCompanies.Text = "1"
                f.btnOK.PerformClick()
            End Sub)
            Assert.Equal(DialogResult.OK, dm.ShowSettingsForm())
        End Using
        Dim ht = dm.GetSettings()
        ' Each setting is read as a string in a fixed key order, so one Equal checks all five
        ' values.
        Assert.Equal({"1", "-1", "rs2host", "2", "1"}, {"full_import_name", "partial_import_name", "server", "sites", "companies"}.Select(Function(s) CStr(ht(s))))
    End Sub

    ' The form's site and company lists read the full import's source, here SQL Server's.
    <Fact>
    Public Sub SetupFormListsTheSitesAndCompaniesOfASqlServerSource()
        Using server = AddSqlServerImport(SQLImportDataManagerTests.NewDatabases())
            Dim dm = NewDataManager(DATAMANAGER_TYPE.RS2, New Hashtable From {{"full_import_name", 3}})
            Dim lstItems As New List(Of String)
            Using WhenShown(Of RS2DataManagerPlugin.frmRS2DataManager)(
                Sub(f)
                    f.btnFillSites.PerformClick()
                    f.btnFillCompanies.PerformClick()
                    ' The items are copied inside the handler because the form closes once OK is
                    ' clicked. Sites come before companies, so the expected list is the two sites
                    ' followed by the two companies.
                    lstItems.AddRange(f.clbSites.Items.Cast(Of Object).Concat(f.clbCompanies.Items.Cast(Of Object)).Select(Function(o) o.ToString()))
                    f.btnOK.PerformClick()
                End Sub)
                Assert.Equal(DialogResult.OK, dm.ShowSettingsForm())
            End Using
            Assert.Equal({"Main", "North", "Acme", "Globex"}, lstItems)
        End Using
    End Sub

    ' Site 1 and company 1 hold Ada, her card and the front door; the other site's and company's records stay out.
    <Fact>
    Public Sub FullSyncBringsOnlyTheChosenSitesAndCompanies()
        SQLImportDataManagerTests.NewDatabases()
        Dim dm = NewDataManager(DATAMANAGER_TYPE.RS2, New Hashtable From {{"full_import_name", 1}, {"partial_import_name", -1}, {"sites", "1"}, {"companies", "1"}})
        ' UpdateTables(Nothing) must succeed. The filters sites "1" and companies "1" should then
        ' leave exactly one badge joined to a user and one reader with an external_id.
        Assert.True(dm.UpdateTables(Nothing))
        Assert.Equal("1001 Ada Lovelace", Assert.Single(RowTexts("SELECT b.badge_no, u.first_name, u.last_name FROM badges b JOIN users u ON u.id = b.user_id")))
        Assert.Equal("Front Door", Assert.Single(RowTexts("SELECT name FROM readers WHERE external_id IS NOT NULL")))
    End Sub

    <Fact>
    Public Sub GetStatusReportsADatabaseThatIsDown()
        Dim rs2 = SQLImportDataManagerTests.NewDatabases()
        Dim dm = NewDataManager(DATAMANAGER_TYPE.RS2, New Hashtable From {{"full_import_name", 1}})
        Assert.True(dm.GetStatus(""))
        ' Stopping the object that NewDatabases returned must turn the next GetStatus from True
        ' into False.
        rs2.Stop()
        Assert.False(dm.GetStatus(""))
    End Sub

End Class
