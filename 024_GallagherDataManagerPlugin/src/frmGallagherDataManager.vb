' Provides a modal settings dialog for a Gallagher data manager: ShowGallagherDataSetup stores the
' caller's options Hashtable and cDb, shows the form, and hands a Hashtable back through its ByRef
' argument. On load, stored option values fill the controls, a GallagherDataManager is configured
' from those controls, and its UDF field names plus rows from the udfs table populate the custom
' fields control. Each call to CreateOrLoadTestConnect or BuildOptionsHashTable replaces
' m_htOptions with a new table read from the controls.
Imports System.Windows.Forms
Imports Ralvaria.Utilities
Imports Ralvaria.Models

Public Class frmGallagherDataManager

    Private m_htOptions As Hashtable
    Private m_dbConn As cDb = Nothing
    Private m_bLoadingForm As Boolean = True
    ''' <summary>
    ''' Holds the font ReportStatus last created, so the next call can tell whether the label's
    ''' current font is one it owns and may dispose.
    ''' </summary>
    Private m_fntStatus As System.Drawing.Font = Nothing
    ''' <summary>
    ''' Created lazily by CreateOrLoadTestConnect and reused by the load code and the test button.
    ''' </summary>
    Private _testGallagherDM As GallagherDataManager = Nothing

    Private Const DEFAULT_HOSTNAME As String = "localhost"
    Private Const DEFAULT_PORT As String = "8904"

    Private Sub frmGallagherDataManager_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim hTCustomFields As New Hashtable

        'Load if options exist, otherwise use defaults
        If m_htOptions IsNot Nothing Then
            ' Only hostname and port fall back to defaults when a key is missing; absent keys
            ' leave the other controls at their designer values. When m_htOptions is Nothing, no
            ' defaults are applied at all.
            If m_htOptions.ContainsKey("hostname") Then
                txtHostname.Text = CStr(m_htOptions("hostname"))
            Else
                txtHostname.Text = DEFAULT_HOSTNAME
            End If
            If m_htOptions.ContainsKey("port") Then
                txtPort.Text = CStr(m_htOptions("port"))
            Else
                txtPort.Text = DEFAULT_PORT
            End If
            If m_htOptions.ContainsKey("apiKey") Then
                txtAPIKey.Text = CStr(m_htOptions("apiKey"))
            End If
            If m_htOptions.ContainsKey("paginationSize") Then
                ' NumericUpDown.Value throws ArgumentOutOfRangeException if the stored number lies
                ' outside the control's Minimum..Maximum.
                nudPaginationSize.Value = CDec(m_htOptions("paginationSize"))
            End If
            If m_htOptions.ContainsKey("photoFieldName") Then
                txtPhotoFieldName.Text = CStr(m_htOptions("photoFieldName"))
            End If
            If m_htOptions.ContainsKey("debugLogging") Then
                chkDebugLog.Checked = CBool(m_htOptions("debugLogging"))
            End If
            ' These key names must match the ones BuildOptionsHashTable writes, or saved settings
            ' won't round-trip.
            If m_htOptions.ContainsKey("chkSendEvent") Then
                chkSendEvent.Checked = CBool(m_htOptions("chkSendEvent"))
            End If
            If m_htOptions.ContainsKey("chkUpdateLocation") Then
                chkEnableOccupancyUpdate.Checked = CBool(m_htOptions("chkUpdateLocation"))
            End If
            If m_htOptions.ContainsKey("verboseApiData") Then
                chkVerboseApiData.Checked = CBool(m_htOptions("verboseApiData"))
            End If
            If m_htOptions.ContainsKey("customFields") Then
                ' A customFields entry that isn't a Hashtable leaves the empty table created at
                ' the top of the method.
                If TypeOf m_htOptions("customFields") Is Hashtable Then
                    hTCustomFields = CType(m_htOptions("customFields"), Hashtable)
                End If
            Else
                hTCustomFields = New Hashtable
            End If
        Else
            hTCustomFields = New Hashtable
        End If

        m_bLoadingForm = False


        ' Must run before GetTableDataFields because it creates the manager and pushes settings
        ' into it. At this point the custom fields control is not yet loaded, so the customFields
        ' entry it builds comes from the control's initial state.
        CreateOrLoadTestConnect()

        Dim udfNames = _testGallagherDM.GetTableDataFields(DataManagerBase.modDataManagerEnums.LISTS.UDFS)

        Dim udfList As New List(Of UDFData)
        Dim udfSQL = "SELECT * FROM udfs WHERE deleted_at IS NULL"
        ' m_dbConn is set only by ShowGallagherDataSetup. Showing the form any other way leaves it
        ' Nothing here.
        Dim udfTable = m_dbConn.GetDataTableBySQL(udfSQL, Nothing, Nothing, "")
        If udfTable IsNot Nothing Then
            For Each udfRow As DataRow In udfTable.Rows
                udfList.Add(New UDFData(udfRow))
            Next
        End If
        CtlCustomFields1.LoadDictionaryOfCustomFields(hTCustomFields, udfNames, Nothing, udfList)

        ' Runs a second time so the manager and m_htOptions pick up the custom fields just loaded
        ' into the control.
        CreateOrLoadTestConnect()

    End Sub

    ''' <summary>
    ''' Prefixes the message with the current time. Success shows bold black text on cyan; failure
    ''' shows regular red text on the default background.
    ''' </summary>
    Private Sub ReportStatus(bStatus As Boolean, sStatus As String)

        lblStatus.Text = Now.ToLongTimeString & " : " & sStatus
        Dim fntOld As System.Drawing.Font = lblStatus.Font
        If bStatus Then
            lblStatus.BackColor = System.Drawing.Color.Cyan
            lblStatus.ForeColor = System.Drawing.Color.Black
            lblStatus.Font = New System.Drawing.Font(lblStatus.Font.FontFamily, lblStatus.Font.Size, System.Drawing.FontStyle.Bold)
        Else
            lblStatus.BackColor = System.Drawing.Color.Empty
            lblStatus.ForeColor = System.Drawing.Color.Red
            lblStatus.Font = New System.Drawing.Font(lblStatus.Font.FontFamily, lblStatus.Font.Size, System.Drawing.FontStyle.Regular)
        End If
        ' Only a font made here is disposed; the label's first font may be the form's own.
        If fntOld Is m_fntStatus Then fntOld.Dispose()
        m_fntStatus = lblStatus.Font

    End Sub

    Private Sub CreateOrLoadTestConnect()

        If _testGallagherDM Is Nothing Then
            _testGallagherDM = New GallagherDataManager
        End If

        'update hash table
        Call BuildOptionsHashTable()
        _testGallagherDM.SetSettings(m_htOptions, m_dbConn)

    End Sub

    Private Sub BuildOptionsHashTable()

        'Overwrite passed in hashtable (if exists)
        m_htOptions = New Hashtable
        m_htOptions("hostname") = txtHostname.Text
        m_htOptions("port") = txtPort.Text
        m_htOptions("apiKey") = txtAPIKey.Text
        m_htOptions("paginationSize") = nudPaginationSize.Value
        m_htOptions("photoFieldName") = txtPhotoFieldName.Text
        m_htOptions("debugLogging") = chkDebugLog.Checked
        m_htOptions("chkSendEvent") = chkSendEvent.Checked
        m_htOptions("chkUpdateLocation") = chkEnableOccupancyUpdate.Checked
        m_htOptions("verboseApiData") = chkVerboseApiData.Checked
        m_htOptions("customFields") = CtlCustomFields1.GetDictionaryOfCustomFields(Nothing)

    End Sub

    Private Sub btnTestConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestConnect.Click

        CreateOrLoadTestConnect()

        ''Test Connect
        Dim sStatus As String = ""
        ' An empty key skips GetStatus entirely; sStatus is still empty here, so nothing is
        ' appended to the message.
        If txtAPIKey.Text <> "" Then
            If _testGallagherDM.GetStatus(sStatus) Then
                ReportStatus(True, "Connection Success! " & sStatus)
            Else
                ' Whatever text sStatus holds after GetStatus is shown after a line break.
                ReportStatus(False, "Connection Failure! " & vbCrLf & sStatus)
            End If
        Else
            ReportStatus(False, "API Key is Empty." & sStatus)
        End If


    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        ' Setting DialogResult closes the modal dialog, and ShowGallagherDataSetup then returns
        ' the table built here.
        BuildOptionsHashTable()

        Me.DialogResult = Windows.Forms.DialogResult.OK

    End Sub

    Private Sub btnDefaults_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDefaults.Click


    End Sub

    Public Function ShowGallagherDataSetup(ByRef htOptions As Hashtable, db As cDb) As Windows.Forms.DialogResult

        m_htOptions = htOptions
        m_dbConn = db

        ShowGallagherDataSetup = Me.ShowDialog
        ' Assigned whatever the dialog result is. Load has already rebuilt m_htOptions, so even on
        ' Cancel the caller receives a new table built from the controls rather than its original
        ' object.
        htOptions = m_htOptions

    End Function


End Class
