' A modal settings dialog edits a Hashtable of import options: three import-database choices from
' the startup_import_databases table of the given cDb, a server name, site and company ID lists,
' and four sending flags. ShowRS2DataSetup stores the table and database. Load fills the combos
' and check lists and copies the table's values into the controls. BuildOptionsHashTable turns the
' controls back into a fresh table, which OK returns and which the SQLImportDataManager behind
' Test Connect uses. Sites and companies are read through the connection string stored for the
' selected full import, and their checked IDs are mirrored as comma-separated text in txtSites and
' txtCompanies, which is the value that gets saved. m_bLoadingForm stays True while code fills
' controls, so the change handlers do not react.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Threading
Imports Ralvaria.Forms
Imports Ralvaria.Utilities
Imports SQLImportDataManagerPlugin

Public Class frmRS2DataManager

    ''' <summary>
    ''' Options being edited. Once Load has finished, this is a new table built from the controls,
    ''' not the caller's object.
    ''' </summary>
    Private m_htOptions As Hashtable
    Private m_dbConn As cDb = Nothing       'DB where the Data Manager should be configured (startup_import_databases table)
    ''' <summary>
    ''' Starts True so handlers raised while Load fills controls are ignored. btnDefaults_Click sets
    ''' it again during its resets, and both clear it when done.
    ''' </summary>
    Private m_bLoadingForm As Boolean = True

    ''' <summary>
    ''' Created on first use by CreateOrLoadTestConnect, then reused; each use passes it freshly
    ''' rebuilt settings.
    ''' </summary>
    Private _testSQLDM As SQLImportDataManager = Nothing
    ''' <summary>
    ''' Load applies it as the title only when it is not Nothing; otherwise the form keeps its own
    ''' title.
    ''' </summary>
    Private m_headerText As String = Nothing

    Public Function ShowRS2DataSetup(ByRef htOptions As Hashtable, db As cDb, Optional headerText As String = Nothing) As DialogResult

        m_headerText = headerText
        m_dbConn = db
        m_htOptions = htOptions
        Dim result = ShowDialog()   'Show modally!
        ' The table is handed back only when OK was pressed. Load and Test Connect replace
        ' m_htOptions with one built from the controls, so any other result keeps the caller's table.
        If result = DialogResult.OK Then htOptions = m_htOptions
        Return result
    End Function


    ''' <summary>
    ''' Fills a combo (late bound as Object) with ItemWithID entries taken from the query's display
    ''' and id columns. Up to two sentinel items with ID -1 go first, unless passed as
    ''' "DO_NOT_INCLUDE". Failures are not thrown: the message goes to sErr, and sErr is left
    ''' untouched on success.
    ''' </summary>
    Public Sub FillComboBoxFromDB(ByRef cbo As Object, sSQL As String, db As cDb, id_name As String, display_text_name As String, Optional sFirstItem As String = "DO_NOT_INCLUDE", Optional sSecondItem As String = "DO_NOT_INCLUDE", Optional sItemToSelect As String = "", Optional bForceSelection As Boolean = False, Optional bIsListIdField As Boolean = False, Optional bAllowBlankEntries As Boolean = False, Optional ByRef sErr As String = "")
        Dim _oBindingList As BindingList(Of ItemWithID) = New BindingList(Of ItemWithID)()
        Dim oDBConn As Common.DbConnection = Nothing, oDBReader As Common.DbDataReader = Nothing
        Dim oDBcmd As Common.DbCommand = Nothing
        ' These characters are stripped before the blank test, so a name such as " [ ] " counts as
        ' blank and is skipped unless bAllowBlankEntries is set.
        Dim chrIgnoreChars As Char() = {" "c, "{"c, "}"c, "("c, ")"c, "["c, "]"c, "?"c}

        ' Clearing first means a repeat call replaces the list rather than appending to it.
        cbo.Items.Clear()

        Try
            If sFirstItem <> "DO_NOT_INCLUDE" Then
                cbo.Items.Add(New ItemWithID(sFirstItem, -1))
            End If

            If sSecondItem <> "DO_NOT_INCLUDE" Then
                cbo.Items.Add(New ItemWithID(sSecondItem, -1))
            End If

            ' Each call opens its own connection from db, and Finally closes and disposes it.
            oDBConn = db.CreateDbConnection("")
            oDBConn.Open()

            oDBcmd = db.NewDbCommand(sSQL, oDBConn)
            oDBReader = oDBcmd.ExecuteReader()
            If oDBReader.HasRows = True Then
                Do While oDBReader.Read()
                    If oDBReader.Item(display_text_name).ToString().Trim(chrIgnoreChars) <> "" OrElse bAllowBlankEntries Then
                        If bIsListIdField Then
                            cbo.Items.Add(New ItemWithID(oDBReader.Item(display_text_name).ToString(), oDBReader.Item(id_name)))
                        Else
                            cbo.items.add(New ItemWithID(oDBReader.Item(display_text_name).ToString(), oDBReader.Item(id_name)))
                        End If

                    End If
                Loop
                oDBReader.Close()
            End If

            ' The text is set first, then the list is searched for an item whose ToString matches.
            ' With items NONE, A, B and "B" the loop stops at 2 and selects it. With "C" the loop
            ' ends at 3, which equals Count, so the bounds test fails and the index is left as it
            ' was.
            If sItemToSelect <> "" Then
                cbo.Text = sItemToSelect             'select corresponding entry
                Dim iPos As Integer = -1
                For iPos = 0 To cbo.items.count - 1
                    If cbo.items(iPos).ToString = sItemToSelect Then
                        Exit For
                    End If
                Next
                If iPos <> -1 And iPos < cbo.Items.Count Then
                    cbo.SelectedIndex = iPos
                End If

            ElseIf bForceSelection And cbo.Items.Count > 0 Then
                cbo.SelectedIndex = 0
            End If
        Catch ex As Exception
            sErr = "Failed to Fill combo box: " & ex.Message
        Finally
            ' The reader is closed before the connection, and everything is released whether or
            ' not the read failed.
            If oDBReader IsNot Nothing Then
                If Not oDBReader.IsClosed Then
                    oDBReader.Close()
                End If
                oDBReader = Nothing
            End If
            If oDBConn IsNot Nothing Then
                If oDBConn.State = ConnectionState.Open Then
                    oDBConn.Close()
                End If
                oDBConn.Dispose()
                oDBConn = Nothing
            End If

            If oDBcmd IsNot Nothing Then
                oDBcmd.Dispose()
                oDBcmd = Nothing
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Order matters: the combos are filled, then the option values applied, then the site and
    ''' company lists loaded (they depend on the full-import selection), then the flag is cleared,
    ''' and finally the test manager is loaded.
    ''' </summary>
    Private Sub frmSQLImportDataManager_Load(sender As Object, e As EventArgs) Handles Me.Load

        'Below sets the title bar WHEN CALLED modally by parent DM
        If m_headerText IsNot Nothing Then Text = m_headerText

        'Below fills the 3 Import Combo box (set to the connection string of the SELECTED import.
        'I'm choosing not to allow selection of a connection string by clicking in textbox
        Dim sFillErr As String = ""
        ' All three combos list the same records, with NONE (ID -1) first and selected. They share
        ' sFillErr, which is only written on failure, so the last failing call's message is the
        ' one reported.
        FillComboBoxFromDB(cboFullImport, "SELECT name, id from startup_import_databases", m_dbConn, "id", "name", "NONE", "DO_NOT_INCLUDE", "NONE", True, sErr:=sFillErr)
        FillComboBoxFromDB(cboPartialImport, "SELECT name, id from startup_import_databases", m_dbConn, "id", "name", "NONE", "DO_NOT_INCLUDE", "NONE", True, sErr:=sFillErr)
        FillComboBoxFromDB(cboActivityImport, "SELECT name, id from startup_import_databases", m_dbConn, "id", "name", "NONE", "DO_NOT_INCLUDE", "NONE", True, sErr:=sFillErr)
        If sFillErr <> "" Then ReportStatus(sFillErr)

        ' A missing key gets a default. Present values are assigned straight to the controls
        ' through late-bound conversion.
        If m_htOptions IsNot Nothing Then
            If m_htOptions.ContainsKey("full_import_name") Then
                ' BuildOptionsHashTable writes the selected item's ID under this key, so despite
                ' the key name it holds an ID.
                ItemWithID.SetComboEntry(cboFullImport, m_htOptions("full_import_name"), False)
            Else
                cboFullImport.SelectedIndex = 0 'If no selected item create the default one (auto selct first entry (NONE)) (must have a BDM set up or it will not work)
            End If

            If m_htOptions.ContainsKey("partial_import_name") Then
                ItemWithID.SetComboEntry(cboPartialImport, m_htOptions("partial_import_name"), False)
            Else
                cboPartialImport.SelectedIndex = 0     'If no selected item create the default one
            End If

            If m_htOptions.ContainsKey("activity_import_name") Then
                ItemWithID.SetComboEntry(cboActivityImport, m_htOptions("activity_import_name"), False)
            Else
                cboActivityImport.SelectedIndex = 0    'If no selected item create the default one
            End If

            If m_htOptions.ContainsKey("server") Then
                txtServer.Text = m_htOptions("server")
            Else
                txtServer.Text = "(local)"
            End If

            If m_htOptions.ContainsKey("send_reader") Then
                chkSendReader.Checked = m_htOptions("send_reader")
            Else
                chkSendReader.Checked = True
            End If

            If m_htOptions.ContainsKey("send_events_via_com") Then
                chkInsertEventsViaCOM.Checked = m_htOptions("send_events_via_com")
            Else
                chkInsertEventsViaCOM.Checked = True
            End If

            If m_htOptions.ContainsKey("send_events_via_stored_procedure") Then
                chkInsertEventsViaEvents_Insert.Checked = m_htOptions("send_events_via_stored_procedure")
            Else
                chkInsertEventsViaEvents_Insert.Checked = False
            End If

            If m_htOptions.ContainsKey("update_with_card_usage") Then
                chkUpdateCardUsage.Checked = m_htOptions("update_with_card_usage")
            Else
                chkUpdateCardUsage.Checked = True
            End If
        Else
            'Should NOT happen in non-testing mode since RS2 is not bound until some processing options are selected
            btnDefaults_Click(Nothing, Nothing)
            cboFullImport.SelectedIndex = 0
            cboPartialImport.SelectedIndex = 0
            cboActivityImport.SelectedIndex = 0
        End If

        ' This must follow the combo selection, because both lists are read through the connection
        ' string of the selected full import. With NONE selected, the lookup is for id -1.
        FillSitesCombo()
        FillCompaniesCombo()
        ' txtSites is restored exactly as stored. Then each non-blank ID in the comma list checks
        ' the first item with an equal ID; for example "3,,7" checks 3 and 7 and skips the empty
        ' piece. IDs with no matching item survive only in the text. The flag is still True, so
        ' ItemCheck does not rewrite the text here.
        If m_htOptions IsNot Nothing AndAlso m_htOptions.ContainsKey("sites") Then
            Dim strSitesVals As String = CStr(m_htOptions("sites"))
            txtSites.Text = strSitesVals
            If Not String.IsNullOrEmpty(strSitesVals) Then
                Dim arrSites() As String = strSitesVals.Split(CChar(","))
                For Each strSiteId In arrSites
                    If Not (String.IsNullOrEmpty(strSiteId)) AndAlso Not (String.IsNullOrWhiteSpace(strSiteId.Trim)) Then
                        For i As Integer = 0 To clbSites.Items.Count - 1
                            If CType(clbSites.Items(i), Ralvaria.Forms.ItemWithID).ID = strSiteId Then
                                clbSites.SetItemCheckState(i, CheckState.Checked)
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If
        End If
        If m_htOptions IsNot Nothing AndAlso m_htOptions.ContainsKey("companies") Then
            Dim strCompanyVals As String = CStr(m_htOptions("companies"))
            txtCompanies.Text = strCompanyVals
            If Not String.IsNullOrEmpty(strCompanyVals) Then
                Dim arrCompanies() As String = strCompanyVals.Split(CChar(","))
                For Each strCompanyId In arrCompanies
                    If Not (String.IsNullOrEmpty(strCompanyId)) AndAlso Not (String.IsNullOrWhiteSpace(strCompanyId.Trim)) Then
                        For i As Integer = 0 To clbCompanies.Items.Count - 1
                            If CType(clbCompanies.Items(i), Ralvaria.Forms.ItemWithID).ID = strCompanyId Then
                                clbCompanies.SetItemCheckState(i, CheckState.Checked)
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If
        End If
        ' From here on, the user's changes trigger the combo and check-list handlers.
        m_bLoadingForm = False

        ' This replaces m_htOptions with a table built from the loaded controls and passes it to
        ' the test manager.
        CreateOrLoadTestConnect()

    End Sub

    ''' <summary>
    ''' Every status message gets the current time as a prefix, and each call holds the UI thread
    ''' for 200 ms.
    ''' </summary>
    Private Sub ReportStatus(sStatus As String)
        lblStatus.Text = Now.ToLongTimeString & " : " & sStatus
        Dim temp As Color = lblStatus.BackColor
        Dim fntOld As Font = lblStatus.Font
        Dim fntBold As New Font(fntOld.FontFamily, fntOld.Size, FontStyle.Bold)
        lblStatus.BackColor = Color.Cyan
        lblStatus.Font = fntBold
        ' Update paints the highlighted state, which stays for 200 ms while the UI thread sleeps;
        ' the restored colour and font show at the next repaint.
        Update()
        Thread.Sleep(200)
        lblStatus.BackColor = temp
        lblStatus.Font = fntOld
        fntBold.Dispose()
    End Sub

    ''' <summary>
    ''' The options are rebuilt before SetSettings, so the manager always gets the current control
    ''' values, including edits that have not been saved.
    ''' </summary>
    Private Sub CreateOrLoadTestConnect()

        'modified to set test values
        If _testSQLDM Is Nothing Then
            _testSQLDM = New SQLImportDataManager
        End If

        BuildOptionsHashTable()

        _testSQLDM.SetSettings(m_htOptions, m_dbConn)


    End Sub

    ''' <summary>
    ''' A new table is built on each call, so keys in the caller's table that this form does not
    ''' handle are not carried over. An empty combo selection is saved as -1, the same as NONE.
    ''' Sites and companies come from the text boxes, not from the check lists directly.
    ''' </summary>
    Private Sub BuildOptionsHashTable()
        'Below sets myHashTable = form contents
        m_htOptions = New Hashtable
        If cboFullImport.SelectedItem IsNot Nothing Then
            m_htOptions("full_import_name") = cboFullImport.SelectedItem.ID
        Else
            m_htOptions("full_import_name") = -1
        End If
        If cboPartialImport.SelectedItem IsNot Nothing Then
            m_htOptions("partial_import_name") = cboPartialImport.SelectedItem.ID
        Else
            m_htOptions("partial_import_name") = -1
        End If
        If cboActivityImport.SelectedItem IsNot Nothing Then
            m_htOptions("activity_import_name") = cboActivityImport.SelectedItem.ID
        Else
            m_htOptions("activity_import_name") = -1
        End If
        m_htOptions("server") = txtServer.Text
        m_htOptions("sites") = txtSites.Text
        m_htOptions("companies") = txtCompanies.Text
        m_htOptions("send_reader") = chkSendReader.Checked
        m_htOptions("send_events_via_com") = chkInsertEventsViaCOM.Checked
        m_htOptions("send_events_via_stored_procedure") = chkInsertEventsViaEvents_Insert.Checked
        m_htOptions("update_with_card_usage") = chkUpdateCardUsage.Checked
    End Sub

    ''' <summary>
    ''' GetStatus reports success as its result and fills sStatus with details, which are shown on
    ''' failure.
    ''' </summary>
    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click

        CreateOrLoadTestConnect()
        Dim sStatus As String = ""
        If _testSQLDM.GetStatus(sStatus) Then
            ReportStatus("Connection Success!")
        Else
            ReportStatus("Connection Failure! " & vbNewLine & sStatus)
        End If
    End Sub

    ''' <summary>
    ''' Setting DialogResult on the modal form closes it, and the table built here is what
    ''' ShowRS2DataSetup hands back.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click

        BuildOptionsHashTable()
        DialogResult = DialogResult.OK

    End Sub

    ''' <summary>
    ''' The flag is raised so these resets do not look up connection strings or start check-list
    ''' timers. The lists are unchecked but not reloaded.
    ''' </summary>
    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
        'MY DEFAULTS
        m_bLoadingForm = True
        cboFullImport.SelectedIndex = 0       'Auto select the default item ('*none*')
        cboPartialImport.SelectedIndex = 0     'Auto select the default item ('*none*')
        cboActivityImport.SelectedIndex = 0    'Auto select the default item ('*none*')
        chkInsertEventsViaCOM.Checked = True
        chkInsertEventsViaEvents_Insert.Checked = False
        chkUpdateCardUsage.Checked = True
        txtServer.Text = "(local)"
        chkSendReader.Checked = True
        clbSites.ClearSelected()
        For i As Integer = 0 To clbSites.Items.Count - 1
            clbSites.SetItemChecked(i, False)
        Next
        For i As Integer = 0 To clbCompanies.Items.Count - 1
            clbCompanies.SetItemChecked(i, False)
        Next
        txtSites.Text = ""
        txtCompanies.Text = ""
        m_bLoadingForm = False
    End Sub

    ''' <summary>
    ''' Shared by the three import combos, with sender late bound. NONE (-1) is ignored. Otherwise
    ''' the record's connection string is copied into the shared box; a missing record or a blank
    ''' string leaves the box unchanged.
    ''' </summary>
    Private Sub ComboImportSelectedIndexChanged(sender As Object, e As EventArgs) Handles cboFullImport.SelectedIndexChanged, cboPartialImport.SelectedIndexChanged, cboActivityImport.SelectedIndexChanged
        If Not m_bLoadingForm AndAlso sender.SelectedItem IsNot Nothing Then
            Dim sel = CType(sender.SelectedItem, ItemWithID)
            If sel.ID <> -1 Then
                'if not NONE
                Dim dataRows = m_dbConn.GetDataRowsBySQL("SELECT * FROM startup_import_databases where id=" & sel.ID, Nothing, Nothing, "")
                If dataRows Is Nothing OrElse dataRows.Count = 0 Then Exit Sub

                Dim sConnString As String = modGeneral.NullToString(dataRows(0)("connection_string"), "")
                If Not String.IsNullOrWhiteSpace(sConnString) Then
                    txtSharedConnectionString.Text = sConnString
                    ReportStatus("Connection String Updated")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns -1 without touching the database when nothing or NONE is selected. Otherwise it runs
    ''' a parameterized update of that record and returns the ExecuteNonQuery result, which the
    ''' caller counts as set only when it is above 0; error text comes back in sErr.
    ''' </summary>
    Private Function SetImportConnectionString(ByVal cbo As ComboBox, ByVal sConn As String, ByRef sErr As String) As Integer

        'This updates the ASSOCIATED import (via cbo to the active TestConnect conn string
        If cbo.SelectedItem Is Nothing Then Return -1
        Dim sel = CType(cbo.SelectedItem, ItemWithID)
        If sel.ID = -1 Then
            Return -1
        Else
            Dim p As New List(Of Data.Common.DbParameter)()
            Dim pConn As Data.Common.DbParameter = m_dbConn.NewDbParameter("connection_string", DbType.String, sConn)
            Dim pID As Data.Common.DbParameter = m_dbConn.NewDbParameter("id", DbType.Int32, sel.ID)
            p.Add(pConn)
            p.Add(pID)
            Return m_dbConn.ExecuteNonQuery("UPDATE startup_import_databases set connection_string=@connection_string where id=@id", p, sErr, Nothing, Nothing)
        End If
    End Function

    Private Sub btnSetAllConnectionStrings_Click(sender As Object, e As EventArgs) Handles btnSetAllConnectionStrings.Click
        Dim iRet_Full As Integer = 0, iRet_Partial As Integer = 0, iRet_Activity As Integer = 0

        ' With OrElse, the confirmation appears only when the text is blank, and any answer except
        ' No goes on to write the blank string.
        If txtSharedConnectionString.Text <> "" OrElse MsgBox("Shared Connection String is Blank.  Are you sure?", MsgBoxStyle.YesNo, "Please Confirm") <> MsgBoxResult.No Then
            Dim sErr_full As String = "", sErr_partial As String = "", sErr_activity As String = ""
            ' The three updates are independent: one failing does not stop the others, and each
            ' keeps its own error text.
            iRet_Full = SetImportConnectionString(cboFullImport, txtSharedConnectionString.Text, sErr_full)
            iRet_Partial = SetImportConnectionString(cboPartialImport, txtSharedConnectionString.Text, sErr_partial)
            iRet_Activity = SetImportConnectionString(cboActivityImport, txtSharedConnectionString.Text, sErr_activity)

            Dim sMessage As String = ""
            If iRet_Full > 0 Then
                sMessage &= "Full, "
            End If
            If iRet_Partial > 0 Then
                sMessage &= "Partial, "
            End If
            If iRet_Activity > 0 Then
                sMessage &= "Activity, "
            End If
            sMessage = sMessage.Trim
            ' Trim first drops the trailing space so TrimEnd can reach the comma: "Full, Partial,
            ' " becomes "Full, Partial". If no update touched a row, the message starts with
            ' "No", and any error texts follow on a new line.
            sMessage = sMessage.TrimEnd(CChar(","))
            If sMessage = "" Then sMessage = "No"
            ' Trim drops the joining spaces when only some of the errors are set.
            Dim sErrAll As String = (sErr_full & " " & sErr_partial & " " & sErr_activity).Trim
            ReportStatus(sMessage & " Connection Strings Set" & If(sErrAll <> "", vbNewLine & sErrAll, ""))
        End If

    End Sub


    ''' <summary>
    ''' Loads the full import's connection string, shows it in the shared box, then reads SITES over
    ''' a SqlConnection built from that string. Items display SiteName and carry SiteID as text.
    ''' </summary>
    Private Sub FillSitesCombo()
        If cboFullImport.SelectedItem IsNot Nothing Then
            Dim dataRows = m_dbConn.GetDataRowsBySQL("SELECT * FROM startup_import_databases where id=" & cboFullImport.SelectedItem.ID, Nothing, Nothing, "")
            If dataRows Is Nothing OrElse dataRows.Count = 0 Then Exit Sub

            Dim sConnString As String = modGeneral.NullToString(dataRows(0)("connection_string"), "")
            If Not String.IsNullOrWhiteSpace(sConnString) Then
                txtSharedConnectionString.Text = sConnString
                ReportStatus("Connection String Updated")
            End If

            Dim sqlCon As New SqlConnection(sConnString)
            Dim strErr As String = ""
            Dim sitesData = m_dbConn.GetDataRowsBySQL("SELECT * FROM SITES ORDER BY SiteName ASC", sqlCon, Nothing, strErr)

            ' The list is replaced only when the query returns rows. On Nothing, the existing
            ' items and checks are kept and the error is reported.
            If Not (sitesData Is Nothing) Then
                clbSites.Items.Clear()
                For Each row As DataRow In sitesData
                    clbSites.Items.Add(New ItemWithID(modGeneral.NullToString(row("SiteName"), ""), row("SiteID").ToString))
                Next
            Else
                ReportStatus("Error Getting Sites: " & strErr)
            End If

        End If

    End Sub

    Private Sub btnFillSites_Click(sender As Object, e As EventArgs) Handles btnFillSites.Click
        FillSitesCombo()
    End Sub

    ''' <summary>
    ''' ItemCheck is raised before the new state is applied, so CheckedItems still holds the old
    ''' set. A one-shot timer (20 ms, period -1 so it does not repeat) reads the set afterwards.
    ''' </summary>
    Private Sub clbSites_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles clbSites.ItemCheck
        If Not m_bLoadingForm Then
            Dim delayTimer As New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf DelayEvaluateCheckedItems), Nothing, 20, -1)
        End If
    End Sub
    Delegate Sub DelayEvaluateCheckedItemsDelegate()
    ''' <summary>
    ''' The timer callback runs on a thread-pool thread, where InvokeRequired is True, so the method
    ''' queues itself onto the UI thread and returns. On the UI thread it rebuilds txtSites from the
    ''' checked IDs in list order: 3 and 7 checked gives "3,7", and none checked gives "".
    ''' </summary>
    Private Sub DelayEvaluateCheckedItems()

        If Me.InvokeRequired Then
            Me.BeginInvoke(New DelayEvaluateCheckedItemsDelegate(AddressOf DelayEvaluateCheckedItems))
            Return
        End If

        Dim strSelectedItems As String = ""
        For Each item As ItemWithID In clbSites.CheckedItems
            strSelectedItems &= item.ID & ","
        Next
        strSelectedItems = strSelectedItems.TrimEnd(CChar(","))
        txtSites.Text = strSelectedItems
    End Sub

    ''' <summary>
    ''' Works like FillSitesCombo but reads the Companies table by CompanyName and CompanyID, and
    ''' again copies the connection string into the shared box.
    ''' </summary>
    Private Sub FillCompaniesCombo()
        If cboFullImport.SelectedItem IsNot Nothing Then
            Dim dataRows = m_dbConn.GetDataRowsBySQL("SELECT * FROM startup_import_databases where id=" & cboFullImport.SelectedItem.ID, Nothing, Nothing, "")
            If dataRows Is Nothing OrElse dataRows.Count = 0 Then Exit Sub

            Dim sConnString As String = modGeneral.NullToString(dataRows(0)("connection_string"), "")
            If Not String.IsNullOrWhiteSpace(sConnString) Then
                txtSharedConnectionString.Text = sConnString
                ReportStatus("Connection String Updated")
            End If

            Dim sqlCon As New SqlConnection(sConnString)
            Dim strErr As String = ""
            Dim getDataRet = m_dbConn.GetDataRowsBySQL("SELECT * FROM Companies ORDER BY CompanyName ASC", sqlCon, Nothing, strErr)

            If Not (getDataRet Is Nothing) Then
                clbCompanies.Items.Clear()
                For Each row As DataRow In getDataRet
                    clbCompanies.Items.Add(New ItemWithID(modGeneral.NullToString(row("CompanyName"), ""), row("CompanyID").ToString))
                Next
            Else
                ReportStatus("Error Getting Companies: " & strErr)
            End If

        End If
    End Sub

    Private Sub btnFillCompanies_Click(sender As Object, e As EventArgs) Handles btnFillCompanies.Click
        FillCompaniesCombo()
    End Sub

    ''' <summary>
    ''' Same deferral as clbSites_ItemCheck, because the new check state is not yet applied when
    ''' this event fires.
    ''' </summary>
    Private Sub clbCompanies_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles clbCompanies.ItemCheck
        If Not m_bLoadingForm Then
            Dim delayTimer As New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf DelayEvaluateCompanyCheckedBoxes), Nothing, 20, -1)
        End If
    End Sub

    Delegate Sub DelayEvaluateCompanyCheckedBoxesDelegate()

    ''' <summary>
    ''' Marshals to the UI thread the same way as DelayEvaluateCheckedItems, then writes the checked
    ''' company IDs as a comma list into txtCompanies, which BuildOptionsHashTable saves.
    ''' </summary>
    Private Sub DelayEvaluateCompanyCheckedBoxes()

        If Me.InvokeRequired Then
            Me.BeginInvoke(New DelayEvaluateCompanyCheckedBoxesDelegate(AddressOf DelayEvaluateCompanyCheckedBoxes))
            Return
        End If

        Dim strSelectedItems As String = ""
        For Each item As ItemWithID In clbCompanies.CheckedItems
            strSelectedItems &= item.ID & ","
        Next
        strSelectedItems = strSelectedItems.TrimEnd(CChar(","))
        txtCompanies.Text = strSelectedItems
    End Sub


End Class
