' Edits the settings of a DSX data manager, kept in a Hashtable under fixed string keys, and lets
' the user test the connection and run a SQL query through it. ShowDSXDataSetup clones the
' caller's table into m_htOptions and shows the form modally. Load copies stored values into the
' controls, then CreateOrLoadTestConnect rebuilds the table from the controls and passes it, with
' the database object, to the DSXDataManager held in _testDSXDM. Test Connect and Save repeat that
' rebuild; Run uses whatever settings the manager last received.
Imports DataManagerBase
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.modGeneral

Public Class frmDSXDataManager


#Region "Variables"
    Private m_htOptions As Hashtable
    Private m_dbConn As cDb = Nothing
    Private m_bLoadingForm As Boolean = True
    ''' <summary>
    ''' Created on the first CreateOrLoadTestConnect call and reused while the form lives; since
    ''' Load always calls that method, btnRun finds it set.
    ''' </summary>
    Private _testDSXDM As DSXDataManager = Nothing 'used for testing the connection
#End Region


    ''' <summary>
    ''' This form overwrites a copy of the caller's table on load, on Test Connect and on save,
    ''' and copies it into the caller's table only when the dialog is saved. Passing it back also
    ''' returns the table created here when the caller passed Nothing.
    ''' </summary>
    Public Function ShowDSXDataSetup(ByRef htOptions As Hashtable, ByVal db As cDb) As DialogResult
        'Set internal variables
        If htOptions Is Nothing Then
            m_htOptions = Nothing
        Else
            ' The form edits a shallow clone, so Cancel leaves the caller's table untouched.
            m_htOptions = CType(htOptions.Clone(), Hashtable)
        End If
        m_dbConn = db

        Dim rtn As DialogResult = ShowDialog()

        'Set return values
        If htOptions Is Nothing Then
            ' Load always builds a table when none was passed, so the caller gets the rebuilt
            ' table back whether the user saved or cancelled.
            htOptions = m_htOptions
        ElseIf rtn = Windows.Forms.DialogResult.OK AndAlso m_htOptions IsNot Nothing Then
            ' The working table started as a clone of the caller's, so every caller key is
            ' rewritten, and any of the nine form keys the caller lacked are added.
            For Each key As Object In m_htOptions.Keys
                htOptions(key) = m_htOptions(key)
            Next
        End If

        Return rtn
    End Function

#Region "Form"

    Private Sub frmDSXDataManager_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m_bLoadingForm = True


        If Not m_htOptions Is Nothing Then

            ' Each key is optional; a missing key leaves the control at its designer default,
            ' which the later rebuild then stores.
            If m_htOptions.Contains("DSXDbConnectionString") Then
                txtDSXDbConnectionString.Text = CStr(m_htOptions.Item("DSXDbConnectionString"))
            End If

            If m_htOptions.Contains("DSXConnStringPassword") Then
                txtDSXConnStrPassword.Text = CStr(m_htOptions.Item("DSXConnStringPassword"))
            End If


            If m_htOptions.Contains("DSXImagesPerQuery") Then
                ' A value outside the control's Minimum to Maximum range makes this assignment
                ' throw.
                nudImagesPerQuery.Value = NullToInteger(m_htOptions.Item("DSXImagesPerQuery"), 0)
            End If

            If m_htOptions.Contains("DSXImageDirectory") Then
                txtImageDirectory.Text = CStr(m_htOptions.Item("DSXImageDirectory"))
            End If

            If m_htOptions.Contains("DSXDownloadPictures") Then
                chkDownloadPictures.Checked = CBool(m_htOptions.Item("DSXDownloadPictures"))
            End If

            If m_htOptions.Contains("DSXDownloadDoors") Then
                chkDownloadDoors.Checked = CBool(m_htOptions.Item("DSXDownloadDoors"))
            End If

            If m_htOptions.Contains("DSXDownloadZones") Then
                chkDownloadZones.Checked = CBool(m_htOptions.Item("DSXDownloadZones"))
            End If

            If m_htOptions.Contains("DSXHoursOfActivitiesDownload") Then
                nudHoursOfActivitiesToDownload.Value = NullToInteger(m_htOptions.Item("DSXHoursOfActivitiesDownload"), 24)
            End If

            ' Changing Checked here raises chkTrustedConnection_CheckedChanged, which hides the
            ' password field.
            If m_htOptions.Contains("DSXTrustedConnection") Then chkTrustedConnection.Checked = CBool(m_htOptions.Item("DSXTrustedConnection"))

        End If

        ' Runs after the controls are filled, so the rebuilt table holds the loaded values plus
        ' control defaults for missing keys.
        CreateOrLoadTestConnect()
        m_bLoadingForm = False
    End Sub

    Private Sub CreateOrLoadTestConnect()
        If _testDSXDM Is Nothing Then
            _testDSXDM = New DSXDataManager
        End If

        ' Rebuilding first means the manager always receives the values currently on screen.
        BuildOptionsHashTable()
        _testDSXDM.SetSettings(m_htOptions, m_dbConn)
    End Sub

    Private Sub BuildOptionsHashTable()
        If m_htOptions Is Nothing Then m_htOptions = New Hashtable
        m_htOptions("DSXDbConnectionString") = txtDSXDbConnectionString.Text
        m_htOptions("DSXConnStringPassword") = txtDSXConnStrPassword.Text
        ' NumericUpDown.Value is Decimal, so the table stores a Decimal here; Load converts it
        ' back with NullToInteger.
        m_htOptions("DSXImagesPerQuery") = nudImagesPerQuery.Value
        m_htOptions("DSXImageDirectory") = txtImageDirectory.Text
        m_htOptions("DSXDownloadPictures") = chkDownloadPictures.Checked
        m_htOptions("DSXDownloadDoors") = chkDownloadDoors.Checked
        m_htOptions("DSXDownloadZones") = chkDownloadZones.Checked
        m_htOptions("DSXHoursOfActivitiesDownload") = nudHoursOfActivitiesToDownload.Value
        m_htOptions("DSXTrustedConnection") = chkTrustedConnection.Checked
    End Sub
#End Region


#Region "Connection"
    Private Sub btnTestConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestConnect.Click
        Dim strError As String


        ' Settings are pushed before validation, so even a rejected test updates the working table
        ' and the test manager.
        CreateOrLoadTestConnect()
        txtResult.ForeColor = Color.Black
        If String.IsNullOrEmpty(txtDSXDbConnectionString.Text) Then
            txtResult.Text = "Please enter database connection string"
            Exit Sub
        End If

        ' A password is only required when trusted connection is off; with it on, an empty
        ' password passes.
        If chkTrustedConnection.Checked = False AndAlso String.IsNullOrEmpty(txtDSXConnStrPassword.Text) Then
            txtResult.Text = "Please enter connection string password"
            Exit Sub
        End If


        txtResult.Text = ""
        strError = ""
        ' GetStatus reports success as its result and passes any error text back through strError.
        If _testDSXDM.GetStatus(strError) Then
            txtResult.Text = "Successfully connected to the DSX DataManager"
            txtResult.ForeColor = Color.Green
        Else
            txtResult.Text = "Failed to connect: " & vbCrLf & strError
            txtResult.ForeColor = Color.Red
        End If
    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        txtResult.Text = ""
    End Sub

#End Region


#Region "Test"

    Private Sub btnRun_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRun.Click
        Dim strError As String
        Dim dt As DataTable

        ' Run does not rebuild settings, so edits made after the last Load, Test Connect or Save
        ' are not used.
        If Not _testDSXDM Is Nothing Then
            txtDSXSqlResult.Text = ""
            strError = ""
            dt = _testDSXDM.TestSql(txtDSXSql.Text, strError)
            If Not dgvDSXResult.DataSource Is Nothing Then
                dgvDSXResult.DataSource = Nothing
            End If
            dgvDSXResult.DataSource = dt
            ' A Nothing table from TestSql marks failure; the grid is bound to Nothing and the
            ' error text is shown instead.
            If dt Is Nothing Then
                txtDSXSqlResult.Text = strError
                txtDSXSqlResult.Visible = True
            Else
                txtDSXSqlResult.Visible = False
            End If
        End If
    End Sub

#End Region


#Region "Buttons"

    Private Sub btnSaveAndClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSaveAndClose.Click
        ' Rebuilding before closing is what puts the latest control values into m_htOptions for
        ' ShowDSXDataSetup to copy back.
        CreateOrLoadTestConnect()
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()

    End Sub

#End Region


    Private Sub nudHoursOfActivitiesToDownload_ValueChanged(sender As Object, e As EventArgs) Handles nudHoursOfActivitiesToDownload.ValueChanged

    End Sub

    Private Sub chkTrustedConnection_CheckedChanged(sender As Object, e As EventArgs) Handles chkTrustedConnection.CheckedChanged
        ' Hiding the field does not clear it; the typed password is still stored by
        ' BuildOptionsHashTable.
        If chkTrustedConnection.Checked Then
            txtDSXConnStrPassword.Visible = False
            lblPassword.Visible = False
        Else
            txtDSXConnStrPassword.Visible = True
            lblPassword.Visible = True
        End If
    End Sub
End Class
