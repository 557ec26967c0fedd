' A modal settings dialog that edits a Hashtable of connector options: URL, credentials, batch
' sizes, flags, site selection, activity SQL and custom-field mappings. ShowKantechDataSetup
' stores the table, database handle and data manager in fields, and the Load handler copies each
' known key into its control. BuildOptionsHashTable writes the controls back into that same table,
' and SaveSettings hands it to the data manager. The connect button and every save button run that
' save path. Site choices travel between the checked list and txtSites as a comma-joined string of
' IDs.
Imports System.Threading
Imports Advantage.Data.Provider
Imports DataManagerBase
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities

Public Class frmKantechDataManager

#Region "Public Methods"

    ''' <summary>
    ''' htOptions must not be Nothing, because the Load handler calls ContainsKey on it straight
    ''' away. dm must be a KantechDataManager, because Load casts it to that type before it reads
    ''' the data fields. The ByRef parameter receives m_htOptions after the dialog closes, which
    ''' includes any entries the save buttons wrote.
    ''' </summary>
    Public Function ShowKantechDataSetup(ByRef htOptions As Hashtable, db As cDb, dm As IDataManager) As DialogResult
        m_htOptions = htOptions
        m_dbConn = db
        _testConnect = dm

        Dim dr As DialogResult = MyBase.ShowDialog()

        htOptions = m_htOptions
        Return dr

    End Function
#End Region

    Private m_htOptions As Hashtable
    ''' <summary>
    ''' Custom-field map from the "CustomFields" option, or a new empty table when that key is
    ''' absent, handed to CtlCustomFields2 during Load.
    ''' </summary>
    Private m_htCustomFields As Hashtable
    Private m_dbConn As cDb = Nothing
    ''' <summary>
    ''' True while Load restores site checks, so clbSites_ItemCheck does not rewrite txtSites from a
    ''' half-restored list.
    ''' </summary>
    Private m_bLoadingForm As Boolean = False

#Region "Properties"

    ''' <summary>
    ''' Receives the settings on every save and supplies both the site list and the custom data
    ''' field names.
    ''' </summary>
    Private _testConnect As IDataManager = Nothing
#End Region

#Region "Form"

    Private Sub frmKantechDataSetup_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        ' Setting DialogResult here, after the form has closed, makes ShowDialog report OK however
        ' the window was closed.
        Me.DialogResult = DialogResult.OK

    End Sub


    Private Sub frmKantechDataManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        m_bLoadingForm = True
        If m_htOptions.ContainsKey("username") Then
            txtUserName.Text = m_htOptions("username")
        End If
        If m_htOptions.ContainsKey("password") Then
            txtPassword.Text = m_htOptions("password")
        End If
        If m_htOptions.ContainsKey("url") Then
            txtServer.Text = m_htOptions("url")
        End If

        If m_htOptions.ContainsKey("users_per_cycle") Then
            ' NumericUpDown.Value must lie between the control's Minimum and Maximum. A stored
            ' number outside that range makes the assignment throw.
            nudDownloadUsersCycle.Value = m_htOptions("users_per_cycle")
        End If

        If m_htOptions.ContainsKey("badges_per_cycle") Then
            nudDownloadBadgesCycle.Value = m_htOptions("badges_per_cycle")
        End If

        If m_htOptions.ContainsKey("pictures_per_thread") Then
            nudPicturesPerThread.Value = m_htOptions("pictures_per_thread")
        End If
        If m_htOptions.ContainsKey("show_picture_status") Then
            nudIncrementPictures.Value = m_htOptions("show_picture_status")
        End If
        If m_htOptions.ContainsKey("update_pictures_per") Then
            nuUpdatePicturesPer.Value = m_htOptions("update_pictures_per")
        End If

        If m_htOptions.ContainsKey("use_https") Then
            chkUseHttps.Checked = m_htOptions("use_https")
        End If

        If m_htOptions.ContainsKey("encrypt_login") Then
            chkEncryptLogin.Checked = m_htOptions("encrypt_login")
        End If

        If m_htOptions.ContainsKey("muster_tables_only") Then
            chkMusterTablesOnly.Checked = m_htOptions("muster_tables_only")
        End If

        If m_htOptions.ContainsKey("connected_program_number") Then
            txtConnectedProgramNumber.Text = m_htOptions("connected_program_number")
        End If

        If m_htOptions.ContainsKey("time_between_watcher_check") Then
            nudTimeBetweenWatcherCheck.Value = m_htOptions("time_between_watcher_check")
        End If

        If m_htOptions.ContainsKey("odbc_connection_string") Then
            txtODBCConnectionString.Text = m_htOptions("odbc_connection_string")
        End If

        If m_htOptions.ContainsKey("enable_verbose_logging") Then
            chkEnableVerboseLogging.Checked = m_htOptions("enable_verbose_logging")
        End If

        If m_htOptions.ContainsKey("activity_sql") Then
            txtActivityQueryStatement.Text = m_htOptions("activity_sql")
        End If
        If m_htOptions.ContainsKey("users_badges_pictures_only") Then
            chkUsersBadgesAndPicturesOnly.Checked = m_htOptions("users_badges_pictures_only")
        End If

        If m_htOptions.ContainsKey("event_ids_to_process") Then
            txtEventIDsToProcess.Text = m_htOptions("event_ids_to_process")
        End If

        'Custom Data Fields
        If m_htOptions.ContainsKey("CustomFields") Then
            m_htCustomFields = m_htOptions("CustomFields")
        Else
            m_htCustomFields = New Hashtable
        End If

        If _testConnect IsNot Nothing Then
            Dim lData As List(Of String) = DirectCast(_testConnect, KantechDataManager).GetDataFields()
            ' The field list is read from the data manager, and the UDF list comes from the udfs
            ' table through GetListOfUDFs.
            CtlCustomFields2.LoadDictionaryOfCustomFields(m_htCustomFields, lData, Nothing, GetListOfUDFs())
        End If


        ' Unlike the other keys, this one is read without a ContainsKey check.
        chkLogIncomingEvents.Checked = m_htOptions("log_incoming_events")

        Dim sitesText As String = ""
        If m_htOptions.ContainsKey("sites") Then
            sitesText = m_htOptions("sites")
            txtSites.Text = sitesText
        End If

        Dim sErr As String = ""
        ' Selected sites are restored only when the site fetch succeeds. Each non-blank entry in
        ' the stored text checks the first item whose ID equals it, compared as written without
        ' trimming. For example, "12,,15" checks the items with IDs 12 and 15 and skips the empty
        ' entry.
        If FillSitesCombo(sErr) Then
            If Not String.IsNullOrEmpty(sitesText) Then
                Dim sitesArr() As String = sitesText.Split(",")
                For Each siteStr In sitesArr
                    If Not String.IsNullOrEmpty(siteStr) AndAlso Not String.IsNullOrWhiteSpace(siteStr.Trim()) Then
                        For i = 0 To clbSites.Items.Count - 1
                            If DirectCast(clbSites.Items(i), ItemWithID).ID = siteStr Then
                                clbSites.SetItemCheckState(i, CheckState.Checked)
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If
        End If

        m_bLoadingForm = False

    End Sub


    ''' <summary>
    ''' Returns the non-deleted rows of the udfs table ordered by display_index, one UDFData per
    ''' row. The list is empty when the query returns Nothing.
    ''' </summary>
    Public Function GetListOfUDFs() As List(Of UDFData)
        Dim listOfUdfData As New List(Of UDFData)

        Dim sSQL As String = "SELECT * FROM udfs WHERE deleted_at IS NULL ORDER BY display_index asc"
        Dim udfRows As DataTable = m_dbConn.GetDataTableBySQL(sSQL, Nothing, Nothing, "")

        If udfRows IsNot Nothing Then
            For Each udfRow As DataRow In udfRows.Rows
                listOfUdfData.Add(New UDFData(udfRow))
            Next
        End If

        Return listOfUdfData
    End Function
#End Region

#Region "Paylocity Code"
    ''' <summary>
    ''' Pushes the current settings to the data manager first, so the site fetch below uses whatever
    ''' URL and credentials are typed in now.
    ''' </summary>
    Private Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click
        CreateOrLoadTestConnect()

        If CheckUsernameAndPassword() Then
            Dim sErr As String = ""
            FillSitesCombo(sErr)

        End If

    End Sub

    Private Sub CreateOrLoadTestConnect()
        SaveSettings()

    End Sub

    ''' <summary>
    ''' Any exception from validation or SetSettings only shows a message box, so callers carry on
    ''' afterwards; the save buttons still close the form.
    ''' </summary>
    Private Sub SaveSettings()
        Try
            BuildOptionsHashTable()
            _testConnect.SetSettings(m_htOptions, m_dbConn)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Validation comes before any assignment, so a bad event-ID list leaves every option
    ''' unchanged. Each comma-separated piece must parse as an integer after trimming. "201, 202"
    ''' passes, while "201,202," fails because the last piece is empty. When m_htOptions is Nothing,
    ''' a new table is created, and ShowKantechDataSetup passes that table back to the caller.
    ''' </summary>
    Private Sub BuildOptionsHashTable()
        'check fields for errors and throw error if needed
        If m_htOptions Is Nothing Then
            m_htOptions = New Hashtable
        End If

        If Not String.IsNullOrEmpty(txtEventIDsToProcess.Text) Then
            Dim eventIDs() As String = txtEventIDsToProcess.Text.Split(",")
            For Each idStr In eventIDs
                Dim idInt As Integer = -1
                If Integer.TryParse(idStr.Trim, idInt) = False Then
                    Throw New Exception("Event ID List must contain whole numbers and be a comma delimited. Ex. " & vbCrLf & "201,202,203" & vbCrLf & "Incorrect value- " & idStr)
                End If
            Next
        End If

        m_htOptions("username") = txtUserName.Text
        m_htOptions("password") = txtPassword.Text
        m_htOptions("url") = txtServer.Text
        m_htOptions("users_per_cycle") = nudDownloadUsersCycle.Value
        m_htOptions("badges_per_cycle") = nudDownloadBadgesCycle.Value
        m_htOptions("pictures_per_thread") = nudPicturesPerThread.Value
        m_htOptions("show_picture_status") = nudIncrementPictures.Value
        m_htOptions("update_pictures_per") = nuUpdatePicturesPer.Value
        m_htOptions("use_https") = chkUseHttps.Checked
        m_htOptions("encrypt_login") = chkEncryptLogin.Checked
        m_htOptions("muster_tables_only") = chkMusterTablesOnly.Checked
        m_htOptions("connected_program_number") = txtConnectedProgramNumber.Text
        m_htOptions("time_between_watcher_check") = nudTimeBetweenWatcherCheck.Value
        m_htOptions("odbc_connection_string") = txtODBCConnectionString.Text
        m_htOptions("enable_verbose_logging") = chkEnableVerboseLogging.Checked
        m_htOptions("activity_sql") = txtActivityQueryStatement.Text
        m_htOptions("users_badges_pictures_only") = chkUsersBadgesAndPicturesOnly.Checked
        m_htOptions("sites") = txtSites.Text
        m_htOptions("event_ids_to_process") = txtEventIDsToProcess.Text
        m_htOptions("log_incoming_events") = chkLogIncomingEvents.Checked

        'Custom Fields
        m_htOptions("CustomFields") = CtlCustomFields2.GetDictionaryOfCustomFields(Nothing)


    End Sub

    ''' <summary>
    ''' Reports the first missing value in txtResult and returns False, so btnConnect_Click skips
    ''' the site fetch.
    ''' </summary>
    Private Function CheckUsernameAndPassword() As Boolean
        Dim bSuccess As Boolean = False
        If txtUserName.Text = "" Then
            txtResult.Text = "Please enter your username"
        ElseIf txtPassword.Text = "" Then
            txtResult.Text = "Please enter your password"
        Else
            bSuccess = True
        End If


        Return bSuccess

    End Function

    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        txtResult.Text = ""

    End Sub

    Private Sub chkEncryptLogin_CheckedChanged(sender As Object, e As EventArgs) Handles chkEncryptLogin.CheckedChanged
        ' Also runs during Load when the stored encrypt_login value changes the checkbox, so the
        ' program-number box follows the loaded setting.
        txtConnectedProgramNumber.Enabled = chkEncryptLogin.Checked
    End Sub

    ''' <summary>
    ''' GetGenericAPIData returns Nothing on failure and may fill sErr. Each site becomes an item
    ''' that displays external_data and has external_id as its ID. Clearing the list drops existing
    ''' checks, but txtSites keeps its text until the next check change.
    ''' </summary>
    Private Function FillSitesCombo(ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = False

        Dim sites As List(Of BaseData) = _testConnect.GetGenericAPIData("sites", sErr)

        If sites IsNot Nothing Then
            txtResult.Text = "Successfully connected to the web client!"

            clbSites.Items.Clear()
            For Each site As BaseData In sites
                clbSites.Items.Add(New ItemWithID(site.external_data, site.external_id))
            Next

            bSuccess = True
        Else
            If sErr = "" Then
                sErr = "Failed to connect: " & sErr
            End If

            txtResult.Text = sErr
        End If


        Return bSuccess
    End Function

    Private Sub clbSites_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles clbSites.ItemCheck

        If Not m_bLoadingForm Then
            ' ItemCheck fires before the item's state changes, so reading CheckedItems here would
            ' miss this click. A one-shot 20 ms timer defers the read until after the change.
            Dim oTimer As New System.Threading.Timer(New TimerCallback(AddressOf DelayEvaluateCheckedItems), Nothing, 20, Threading.Timeout.Infinite)
        End If

    End Sub

    Public Delegate Sub DelayEvaluateCheckedItemsDelegate()
    ''' <summary>
    ''' The timer callback runs on a thread-pool thread, so the first call re-posts itself to the UI
    ''' thread with BeginInvoke. Checked IDs are joined with commas and the trailing comma is
    ''' trimmed. For example, items 12 and 15 give "12,15,", then "12,15", and no checked items give
    ''' "".
    ''' </summary>
    Private Sub DelayEvaluateCheckedItems()

        If Me.InvokeRequired = True Then
            BeginInvoke(New DelayEvaluateCheckedItemsDelegate(AddressOf DelayEvaluateCheckedItems))
        Else
            'Get checked items. 
            Dim sVal As String = ""
            For Each oItem As ItemWithID In clbSites.CheckedItems
                sVal &= oItem.ID & ","
            Next
            sVal = sVal.TrimEnd(",")

            txtSites.Text = sVal

        End If

    End Sub


    Private Sub btnCheckAll_Click(sender As Object, e As EventArgs) Handles btnCheckAll.Click
        For i = 0 To clbSites.Items.Count - 1
            ' Each SetItemChecked raises ItemCheck, so every item schedules its own timer, and the
            ' last one to run writes the final list.
            clbSites.SetItemChecked(i, True)
        Next
    End Sub

    Private Sub btnUncheckAll_Click(sender As Object, e As EventArgs) Handles btnUncheckAll.Click
        For i = 0 To clbSites.Items.Count - 1
            clbSites.SetItemChecked(i, False)
        Next
    End Sub

#End Region

    Private Sub AddManyCardsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddManyCardsToolStripMenuItem.Click
    End Sub

    Private Sub DeleteAllCardsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DeleteAllCardsToolStripMenuItem.Click
    End Sub


    Private Sub btnSaveAndCloseGeneral_Click(sender As Object, e As EventArgs) Handles btnSaveAndCloseUDFs.Click,
         btnSaveAndCloseGeneral.Click, btnSaveAndCloseActivities.Click
        ' Saves the settings and then closes; the FormClosed handler sets the result to OK.
        CreateOrLoadTestConnect()
        Me.Close()
    End Sub

    Private Sub btnTestConnStr_Click(sender As Object, e As EventArgs) Handles btnTestConnStr.Click
        ' The activity SQL is used as a format string, and txtDatetime replaces {0}. Literal
        ' braces in the SQL must be doubled; otherwise String.Format throws, and the Catch block
        ' reports a failure.
        Dim sqlStatement As String = String.Format(txtActivityQueryStatement.Text, txtDatetime.Text)
        Dim connection As AdsConnection = Nothing
        Dim command As AdsCommand = Nothing
        Dim adapter As AdsDataAdapter = Nothing

        Try
            ' Connects through the Advantage data provider using the text from the ODBC
            ' connection-string box.
            connection = New AdsConnection(txtODBCConnectionString.Text)
            connection.Open()

            command = New AdsCommand(sqlStatement, connection)
            adapter = New AdsDataAdapter(command)
            Dim dtData As New DataTable
            adapter.Fill(dtData)

            txtODBCResult.Text = "Success"

            dgvTest.DataSource = dtData
        Catch ex As Exception
            txtODBCResult.Text = "Failure: " & GetExceptionText(ex, 25)
            dgvTest.DataSource = Nothing
        Finally
            ' Cleanup runs on success and on failure. The connection is closed only if it opened,
            ' then it is disposed along with the command and adapter if they were created.
            If Not connection Is Nothing Then
                If connection.State <> ConnectionState.Closed Then
                    connection.Close()
                End If
                connection.Dispose()
                connection = Nothing
            End If
            If Not command Is Nothing Then
                command.Dispose()
            End If
            If Not adapter Is Nothing Then
                adapter.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' An empty DataError handler suppresses the grid's default error dialog when a cell value from
    ''' the test query cannot be displayed.
    ''' </summary>
    Private Sub dgvTest_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dgvTest.DataError


    End Sub

    Private Sub Label12_Click(sender As Object, e As EventArgs) Handles Label12.Click

    End Sub

    Private Sub tabConnection_Click(sender As Object, e As EventArgs) Handles tabConnection.Click

    End Sub
End Class
