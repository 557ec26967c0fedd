' Settings dialog for a Galaxy data manager plugin. ShowGalaxyDataSetup receives an options
' Hashtable and a database connection and shows the form modally. Load then fills facility-code
' and UDF lists from the database, copies the options into the controls, and builds a test
' GalaxyDataManager. Most buttons rebuild m_htOptions from the controls and push it into that test
' instance before they check status, connection strings or reflected API "Get" calls. The rebuilt
' table is what the caller gets back through the ByRef argument.
Imports DataManagerBase
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities

Public Class frmGalaxyDataManager
  Private m_sServiceName As String = "Galaxy API"
  ''' <summary>
  ''' Used when a date cell is double-clicked: the month has no padding, the day has two digits, and
  ''' the time is 24-hour with milliseconds, so the text keeps sub-second precision for the
  ''' last-modified parameter.
  ''' </summary>
  Private Const DT_FORMAT As String = "M/dd/yyyy HH:mm:ss.fff"
  ''' <summary>
  ''' Starts as the caller's table, but BuildOptionsHashTable replaces it with a new instance every
  ''' time it runs.
  ''' </summary>
  Private m_htOptions As Hashtable

  ''' <summary>
  ''' Must be set by ShowGalaxyDataSetup before the form loads, because Load queries it straight
  ''' away.
  ''' </summary>
  Private m_dbconn As cDb = Nothing

  ''' <summary>
  ''' Fallback used by Load when the options lack the key, and by the Defaults button.
  ''' </summary>
  Private Const DEFAULT_ENDPOINT As String = "net.tcp://localhost:4601/galaxy_api"
  Private Const DEFAULT_CONNECTION_STRING As String = "Server=(local);Database=SysGal;Trusted_Connection=Yes;"

  Private m_bLoadingForm As Boolean = True
  ''' <summary>
  ''' Created lazily by CreateOrLoadTestConnect at the end of Load; the button handlers use it
  ''' without a null check.
  ''' </summary>
  Private _testGalaxyAPIDM As GalaxyDataManager = Nothing

  Private Sub frmGalaxyDataManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    Call LoadAPICallsCombo()

    Dim sFullError As String = ""

    'Facility Codes

    Dim sSQL As String = "SELECT DISTINCT facility_code FROM badges WHERE deleted_at IS NULL AND facility_code IS NOT NULL"
    ' Query errors land in sFullError but are not reported; a Nothing table just leaves the list
    ' empty.
    Dim dtStuff As DataTable = m_dbconn.GetDataTableBySQL(sSQL, Nothing, Nothing, sFullError)
    clbFCToSend.Items.Clear()
    If dtStuff IsNot Nothing Then
      For Each drStuff As DataRow In dtStuff.Rows
        ' Every code starts unchecked; the saved fc_to_send list checks them further down.
        clbFCToSend.Items.Add(NullToString(drStuff.Item("facility_code"), ""), False)
      Next
    End If

    sSQL = "SELECT id, name FROM udfs WHERE deleted_at IS NULL"
    dtStuff = m_dbconn.GetDataTableBySQL(sSQL, Nothing, Nothing, sFullError)
    If dtStuff IsNot Nothing Then
      For Each drStuff As DataRow In dtStuff.Rows
        ' Stores the display name together with the id as text, so the saved udf_access_field id
        ' can reselect the entry later.
        cboUDFAccessField.Items.Add(New ItemWithID(NullToString(drStuff.Item("name"), ""), NullToString(drStuff.Item("id"), "")))
      Next
    End If

    ' With no options table, controls keep their designer values and the default endpoint and
    ' connection string are not applied.
    If m_htOptions IsNot Nothing Then
      If m_htOptions.ContainsKey("is_master") Then chkIsMaster.Checked = CBool(m_htOptions.Item("is_master")) Else chkIsMaster.Checked = False
      If m_htOptions.ContainsKey("pull_users_badges_if_master") Then chkPullUsersBackFromGalaxy.Checked = CBool(m_htOptions.Item("pull_users_badges_if_master")) Else chkPullUsersBackFromGalaxy.Checked = False
      If m_htOptions.ContainsKey("common_id") Then cboUserCommonID.Text = CStr(m_htOptions.Item("common_id")) Else cboUserCommonID.Text = ""

      If m_htOptions.ContainsKey("udf_access_field") Then
        Dim iUDFAccessField As Integer = -1
        ' If parsing fails, TryParse resets the value to 0 rather than leaving -1.
        Integer.TryParse(CStr(m_htOptions.Item("udf_access_field")), iUDFAccessField)
        ItemWithID.SetComboEntry(cboUDFAccessField, iUDFAccessField, False)
      Else
        cboUDFAccessField.SelectedIndex = -1
      End If

      If m_htOptions.ContainsKey("fc_to_send") Then
        ' Matching is exact and case-sensitive, so a saved "A,B" checks "A" and "B", but "A, B"
        ' would not match " B" because of the space.
        Dim arrFC() As String = CStr(m_htOptions.Item("fc_to_send")).Split(","c)
        For x As Integer = 0 To clbFCToSend.Items.Count - 1
          Dim sFC As String = CStr(clbFCToSend.Items.Item(x))
          If arrFC.Contains(sFC) Then
            clbFCToSend.SetItemChecked(x, True)
          End If
        Next
      End If

      If m_htOptions.ContainsKey("service_endpoint") Then txtServiceLocation.Text = CStr(m_htOptions.Item("service_endpoint")) Else txtServiceLocation.Text = DEFAULT_ENDPOINT
      If m_htOptions.ContainsKey("service_connection_string") Then txtDBConnectionString.Text = CStr(m_htOptions.Item("service_connection_string")) Else txtDBConnectionString.Text = DEFAULT_CONNECTION_STRING
      If m_htOptions.ContainsKey("reader_type_ids") Then txtReaderTypeIDs.Text = CStr(m_htOptions.Item("reader_type_ids"))

      If m_htOptions.ContainsKey("server_username") Then txtUsername.Text = CStr(m_htOptions.Item("server_username"))
      If m_htOptions.ContainsKey("server_password") Then txtPassword.Text = CStr(m_htOptions.Item("server_password"))
      If m_htOptions.ContainsKey("server_domain") Then txtDomain.Text = CStr(m_htOptions.Item("server_domain"))
      ' NumericUpDown throws if the stored value lies outside the control's Minimum/Maximum.
      If m_htOptions.ContainsKey("pictures_per_query") Then nudPicturesPerQuery.Value = CDec(m_htOptions.Item("pictures_per_query"))
    End If

    m_bLoadingForm = False

    ' Runs after the controls are filled, so the test instance gets settings read back from the
    ' controls, not the raw caller table.
    Call CreateOrLoadTestConnect()
  End Sub

  Private Sub LoadAPICallsCombo()
    ' Lists the interface's public methods by reflection; only names starting with "Get" become
    ' choices for the test button.
    Dim mi() As System.Reflection.MethodInfo = GetType(GalaxyAPIInterface).GetMethods

    cboAPICall.Items.Clear()
    ' Sorting is off while adding and turned back on, so the list is sorted once at the end;
    ' SelectedIndex 0 throws if no "Get" method exists.
    cboAPICall.Sorted = False
    For Each m As System.Reflection.MethodInfo In mi
      If m.Name.StartsWith("Get") Then
        cboAPICall.Items.Add(m.Name)
      End If
    Next
    cboAPICall.Sorted = True
    cboAPICall.SelectedIndex = 0
  End Sub

  ''' <summary>
  ''' Compares the service's own database connection string with the local one. Only an exact match
  ''' counts as success. On a mismatch, answering Yes copies the remote string into the textbox, but
  ''' the status still reports an error with an empty message.
  ''' </summary>
  Private Sub btnServiceConnect_Click(sender As Object, e As EventArgs) Handles btnServiceConnect.Click
    Try

      Call BuildOptionsHashTable()
      _testGalaxyAPIDM.SetSettings(m_htOptions, m_dbconn)

      Dim sMessage As String = ""
      Dim bSuccess As Boolean = False
      Dim sServiceString As String = _testGalaxyAPIDM.API.GetDBConnString
      Dim sMyString As String = txtDBConnectionString.Text
      If String.IsNullOrEmpty(sServiceString) OrElse Not sServiceString = sMyString Then
        Dim vbRet As Microsoft.VisualBasic.MsgBoxResult = MsgBox("Connection Strings don't Match.  Use Remote Connection String?" & vbCrLf & "Local  : '" & sMyString & "'" & vbCrLf & "Service: '" & sServiceString & "'", MsgBoxStyle.YesNo)
        If vbRet = MsgBoxResult.Yes Then
          txtDBConnectionString.Text = sServiceString
        End If
      Else
        bSuccess = True
      End If

      If bSuccess Then
        Call ReportStatus("Service Connected")
      Else
        Call ReportStatus("Error Connecting Service: " & sMessage)
      End If
    Catch ex As Exception
      Call ReportStatus("Error: " & ex.Message)
    End Try

  End Sub

  Private Sub btnTestGettingCardholders_Click(sender As Object, e As EventArgs) Handles btnTestGettingCardholders.Click
    Dim sFullError As String = ""
    ' Checks the connection first, then runs the method picked in the combo. The argument list is
    ' chosen by parameter count: one is just the error string; two is the reader type IDs text
    ' plus error; three is the last-modified text, limit and error.
    If _testGalaxyAPIDM.GetStatus(sFullError) Then
      Call ReportStatus("Connection Success!")
      Dim sAPICall As String = CStr(cboAPICall.SelectedItem)

      ' The timing also covers the reflection lookup, not just the remote call.
      Dim swTimer As New Stopwatch : swTimer.Start()
      Dim dt As DataTable = Nothing
      Dim iLimit As Integer = CInt(nudLimit.Value)
      Dim method As Reflection.MethodInfo = GetType(GalaxyAPIInterface).GetMethod(sAPICall)
      If method.ReturnType.Name = "DataTable" Then
        If method.GetParameters.Length = 1 Then
          Dim parameters() As Object = {sFullError}
          ' Invoke writes ByRef results back into the array, which is why the error text is read
          ' from the last slot afterwards.
          dt = method.Invoke(_testGalaxyAPIDM.API, parameters)
          sFullError = CStr(parameters(0))
        ElseIf method.GetParameters.Length = 2 Then
          Dim parameters() As Object = {txtReaderTypeIDs.Text, sFullError}
          dt = method.Invoke(_testGalaxyAPIDM.API, parameters)
          sFullError = CStr(parameters(1))
        ElseIf method.GetParameters.Length = 3 Then
          Dim parameters() As Object = {txtLastModified.Text, iLimit, sFullError}
          dt = method.Invoke(_testGalaxyAPIDM.API, parameters)
          sFullError = CStr(parameters(2))
        End If
      Else
        ReportStatus("Invalid API Call")
        Exit Sub
      End If

      swTimer.Stop()

      If dt Is Nothing Then
        dgvData.DataSource = Nothing
        Call ReportStatus("Error retrieving Cardholders: " & sFullError)
      Else
        dgvData.DataSource = dt
        Call ReportStatus(sAPICall & " " & dt.Rows.Count & " rows Retrieved in " & CStr(swTimer.ElapsedMilliseconds) & "ms")
      End If

    Else
      Call ReportStatus("Connection Failure! " & vbCrLf & sFullError)
    End If
  End Sub

  ''' <summary>
  ''' Fetches one page of images starting at index 0, with the limit taken from nudLimit.
  ''' </summary>
  Private Sub btnImage_Click(sender As Object, e As EventArgs)
    Dim dt As DataTable = Nothing
    Dim sFullError As String = ""
    Dim iLimit As Integer = CInt(nudLimit.Value)
    Dim iStartIndex As Integer = 0
    dt = _testGalaxyAPIDM.API.GetCardholderImages("", iLimit, iStartIndex, sFullError)
    If dt Is Nothing Then
      dgvData.DataSource = Nothing
      Call ReportStatus("Error retrieving Images: " & sFullError)
    Else
      dgvData.DataSource = dt
      Call ReportStatus("Images Retrieved")
    End If
  End Sub

  Private Sub btnSetAndTestConnString_Click(sender As Object, e As EventArgs) Handles btnSetAndTestConnString.Click
    Dim sReturn As String = ""
    ' On failure the service fills sReturn with its reason, and that text is added to the status.
    If _testGalaxyAPIDM.API.SetDBConnString(txtDBConnectionString.Text, sReturn) Then
      sReturn = "Connection Set up success"
    Else
      sReturn = "Connection Set up failure : " & sReturn
    End If
    Call ReportStatus(sReturn)
  End Sub

  ''' <summary>
  ''' Flashes the status label cyan and bold for 200 ms. Update forces a repaint first because Sleep
  ''' blocks the UI thread. The original colour and font are then restored, and the temporary bold
  ''' font is disposed because it was created here.
  ''' </summary>
  Private Sub ReportStatus(sStatus As String)
    lblStatus.Text = Now.ToLongTimeString & " : " & sStatus
    Dim currentColor As System.Drawing.Color = lblStatus.BackColor
    Dim currentFont As System.Drawing.Font = lblStatus.Font
    lblStatus.BackColor = Color.Cyan
    lblStatus.Font = New System.Drawing.Font(currentFont, System.Drawing.FontStyle.Bold)
    Me.Update()
    System.Threading.Thread.Sleep(200)
    lblStatus.BackColor = currentColor
    Dim boldFont As System.Drawing.Font = lblStatus.Font
    lblStatus.Font = currentFont
    boldFont.Dispose()
  End Sub

  ''' <summary>
  ''' Double-clicking a known date column copies its value into txtLastModified, so the
  ''' three-parameter API calls can start from that row's timestamp. Header rows (index -1) and
  ''' other columns clear the field.
  ''' </summary>
  Private Sub dgvData_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvData.CellDoubleClick
    If e.ColumnIndex < 0 Then Exit Sub
    Dim bIsDate As Boolean = False
    Dim dgvColumn As DataGridViewColumn = dgvData.Columns.Item(e.ColumnIndex)

    If dgvColumn.DataPropertyName = "MODIFIED_DATE" OrElse dgvColumn.DataPropertyName = "LAST_MODIFIED_DT" OrElse dgvColumn.DataPropertyName = "WHEN_SAVED" Then
      bIsDate = True
    End If

    If bIsDate AndAlso e.RowIndex >= 0 Then
      Dim dt As Date = dgvData.Item(e.ColumnIndex, e.RowIndex).Value
      txtLastModified.Text = dt.ToString(DT_FORMAT)
    Else
      txtLastModified.Text = ""
    End If

  End Sub

  ''' <summary>
  ''' Having a handler at all stops DataGridView from showing its default error dialog for cells it
  ''' cannot format.
  ''' </summary>
  Private Sub dgvData_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dgvData.DataError

  End Sub

  ''' <summary>
  ''' Reuses one test instance and refreshes its settings from the current controls on each call.
  ''' </summary>
  Private Sub CreateOrLoadTestConnect()
    If _testGalaxyAPIDM Is Nothing Then
      _testGalaxyAPIDM = New GalaxyDataManager
    End If
    Call BuildOptionsHashTable()
    _testGalaxyAPIDM.SetSettings(m_htOptions, m_dbconn)
  End Sub

  Private Sub BuildOptionsHashTable()
    ' A new table each time, so any caller keys not written below are dropped.
    m_htOptions = New Hashtable
    m_htOptions("is_master") = chkIsMaster.Checked
    m_htOptions("pull_users_badges_if_master") = chkPullUsersBackFromGalaxy.Checked
    m_htOptions("common_id") = cboUserCommonID.Text
    ' Stores -1 when no UDF is selected.
    m_htOptions("udf_access_field") = ItemWithID.GetComboIDValue(cboUDFAccessField, -1)
    Dim lstTemp As New List(Of String)
    For Each sTemp As String In clbFCToSend.CheckedItems
      lstTemp.Add(sTemp)
    Next
    If lstTemp.Count > 0 Then
      ' Checked codes "A" and "B" become "A,B", the same form Load splits on commas.
      m_htOptions("fc_to_send") = String.Join(",", lstTemp)
    Else
      m_htOptions("fc_to_send") = ""
    End If


    m_htOptions("service_endpoint") = txtServiceLocation.Text
    m_htOptions("service_connection_string") = txtDBConnectionString.Text
    m_htOptions("reader_type_ids") = txtReaderTypeIDs.Text
    m_htOptions("server_username") = txtUsername.Text
    m_htOptions("server_password") = txtPassword.Text
    m_htOptions("server_domain") = txtDomain.Text

    ' Stored as Decimal, which Load reads back with CDec.
    m_htOptions("pictures_per_query") = nudPicturesPerQuery.Value
  End Sub

  Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
    ' Pushes the current edits into the test instance first, so the status check uses what is on
    ' screen.
    Call CreateOrLoadTestConnect()
    Dim sFullError As String = ""
    If _testGalaxyAPIDM.GetStatus(sFullError) Then
      Call ReportStatus("Connection Success!")
    Else
      Call ReportStatus("Connection Failure! " & vbCrLf & sFullError)
    End If
  End Sub

  Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
    Call BuildOptionsHashTable()
    ' Setting DialogResult closes the modal form and ends ShowDialog.
    Me.DialogResult = System.Windows.Forms.DialogResult.OK
  End Sub

  ''' <summary>
  ''' Resets only the connection string and endpoint; every other setting stays as it is.
  ''' </summary>
  Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
    m_bLoadingForm = True
    txtDBConnectionString.Text = DEFAULT_CONNECTION_STRING
    txtServiceLocation.Text = DEFAULT_ENDPOINT
    m_bLoadingForm = False
  End Sub

  Public Function ShowGalaxyDataSetup(ByRef htOptions As Hashtable, db As cDb) As DialogResult
    m_htOptions = htOptions
    m_dbconn = db
    Dim vbRet As DialogResult = Me.ShowDialog
    ' Replaces the caller's table whether or not OK was pressed, since Load has already rebuilt
    ' m_htOptions from the controls.
    htOptions = m_htOptions
    Return vbRet
  End Function

  Private Sub btnFillFromAPI_Click(sender As Object, e As EventArgs) Handles btnFillFromAPI.Click
    Dim sError As String = ""
    Dim dtReaderTypes As DataTable = _testGalaxyAPIDM.API.GetReaderTypes(sError)
    If dtReaderTypes IsNot Nothing Then
      Call ReportStatus("Reader Types Retrieved")
      ' Pre-checks entries from the test instance's saved ReaderTypeIDs, not from the current
      ' textbox, unless the settings were pushed since it was edited.
      Dim sReaderTypes() As String = _testGalaxyAPIDM.ReaderTypeIDs.Split(","c)
      clbReaderTypes.Items.Clear()
      For Each dr As DataRow In dtReaderTypes.Rows
        Dim bFound As Boolean = False
        For Each sRT As String In sReaderTypes
          ' The integer ID is compared with the string through Visual Basic conversion; empty
          ' pieces from ",," are skipped.
          If Not String.IsNullOrEmpty(sRT) AndAlso NullToInteger(dr.Item("ID"), -1) = sRT Then
            bFound = True
            Exit For
          End If
        Next
        clbReaderTypes.Items.Add(New ItemWithID(NullToString(dr.Item("DESCRIPTION"), ""), CStr(NullToInteger(dr.Item("ID"), -1))), bFound)
      Next

    Else
      ReportStatus("Error getting reader types: " & sError)
    End If
  End Sub

  ''' <summary>
  ''' ItemCheck fires before the state changes, so the clicked item uses e.NewValue and the others
  ''' use their current state. Indeterminate counts as checked. With IDs 3, 7 and 9 where only 3 is
  ''' checked, checking 9 gives "3,9".
  ''' </summary>
  Private Sub clbReaderTypes_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles clbReaderTypes.ItemCheck
    Dim sIDs As String = ""
    For x As Integer = 0 To clbReaderTypes.Items.Count - 1
      Dim sThisID As String = ""
      If x = e.Index Then
        If e.NewValue = CheckState.Checked Then
          sThisID = clbReaderTypes.Items.Item(x).ID
        End If
      Else
        If Not clbReaderTypes.GetItemCheckState(x) = CheckState.Unchecked Then
          sThisID = clbReaderTypes.Items.Item(x).ID
        End If
      End If
      If Not sThisID = "" Then
        If sIDs = "" Then
          sIDs = sThisID
        Else
          sIDs &= "," & sThisID
        End If
      End If

    Next
    txtReaderTypeIDs.Text = sIDs
  End Sub

  Private Sub chkShowPassword_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowPassword.CheckedChanged
    ' ChrW(0) turns masking off so the password shows as plain text.
    If txtPassword.PasswordChar = "*" Then
      chkShowPassword.Text = "Hide Password"
      txtPassword.PasswordChar = ChrW(0)
    Else
      chkShowPassword.Text = "Show Password"
      txtPassword.PasswordChar = "*"c
    End If
  End Sub

  ''' <summary>
  ''' The user common ID, facility codes, UDF field and pull-back options are shown only in master
  ''' mode; leaving master mode also clears pull-back.
  ''' </summary>
  Private Sub chkIsMaster_CheckedChanged(sender As Object, e As EventArgs) Handles chkIsMaster.CheckedChanged
    cboUserCommonID.Visible = chkIsMaster.Checked
    clbFCToSend.Visible = chkIsMaster.Checked
    cboUDFAccessField.Visible = chkIsMaster.Checked
    chkPullUsersBackFromGalaxy.Visible = chkIsMaster.Checked
    lblUserCommonId.Visible = chkIsMaster.Checked

    If Not chkIsMaster.Checked Then
      chkPullUsersBackFromGalaxy.Checked = False
    End If

  End Sub

  Private Sub btnUploadTestData_Click(sender As Object, e As EventArgs) Handles btnUploadTestData.Click
    _testGalaxyAPIDM.PushTestUsersToGalaxy(50000, 100000)
  End Sub

  Private Sub Label11_Click(sender As Object, e As EventArgs) Handles Label11.Click

  End Sub

  Private Sub txtDomain_TextChanged(sender As Object, e As EventArgs) Handles txtDomain.TextChanged

  End Sub

  Private Sub Label9_Click(sender As Object, e As EventArgs) Handles Label9.Click

  End Sub
End Class
