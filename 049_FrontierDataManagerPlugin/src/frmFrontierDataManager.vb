' Settings dialog for a Frontier data connection: ShowFrontierDataSetup stores the caller's option
' table and database handle, then shows the form modally. The Load handler copies each known key
' into its control and fills defaults for keys the table lacks. CreateOrLoadTestConnect then
' rebuilds the table from the controls and hands it, with the database handle, to one reused
' FrontierDataManager. Test Connect checks the current values through that manager, Defaults
' refills the controls from defaults, and OK rebuilds the table so the caller receives what is on
' screen.
Imports Ralvaria.Utilities
Imports System.Threading
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports RestSharp
Imports Newtonsoft.Json

Public Class frmFrontierDataManager

    '------------------------------------------------------------------
    Private m_htOptions As Hashtable
    ''' <summary>
    ''' Database handle passed on to the test manager's SetSettings; it stays Nothing until
    ''' ShowFrontierDataSetup sets it.
    ''' </summary>
    Private m_dbConn As cDb = Nothing
    Private m_bLoadingForm As Boolean = True

    '------------------------------------------------------------------
    Private Sub frmFrontierDataManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' With no table the controls keep their designer values, and the table is still built from
        ' them at the end of this handler.
        If Not (m_htOptions Is Nothing) Then

            If (m_htOptions.ContainsKey("ip_address")) Then
                ' Table values come back as Object and are converted implicitly to each control's
                ' property type.
                txtIPAddress.Text = m_htOptions("ip_address")
            Else
                txtIPAddress.Text = "192.168.1.1"
            End If
            If (m_htOptions.ContainsKey("username")) Then
                txtUsername.Text = m_htOptions("username")
            Else
                txtUsername.Text = ""
            End If
            If (m_htOptions.ContainsKey("password")) Then
                txtPassword.Text = m_htOptions("password")
            Else
                txtPassword.Text = ""
            End If
            If (m_htOptions.ContainsKey("verbose_api_data")) Then
                chkVerboseLog.Checked = m_htOptions("verbose_api_data")
            Else
                chkVerboseLog.Checked = False
            End If
            If (m_htOptions.ContainsKey("only_active_people")) Then
                chkOnlyActive.Checked = m_htOptions("only_active_people")
            Else
                chkOnlyActive.Checked = True
            End If
            If (m_htOptions.ContainsKey("partial_does_people")) Then
                chkPartialRunsPeople.Checked = m_htOptions("partial_does_people")
            Else
                chkPartialRunsPeople.Checked = True
            End If
            If (m_htOptions.ContainsKey("get_pictures")) Then
                chkGetPictures.Checked = m_htOptions("get_pictures")
            Else
                chkGetPictures.Checked = True
            End If
            If (m_htOptions.ContainsKey("oldest_activity_hours")) Then
                ' A stored number outside the NumericUpDown's Minimum to Maximum range makes
                ' setting Value throw ArgumentOutOfRangeException.
                nudOldestActivity.Value = m_htOptions("oldest_activity_hours")
            Else
                nudOldestActivity.Value = 24
            End If
            If (m_htOptions.ContainsKey("detail_processing_size")) Then
                nudDetailProcessingSize.Value = m_htOptions("detail_processing_size")
            Else
                nudDetailProcessingSize.Value = 200
            End If
            If (m_htOptions.ContainsKey("concurrent_threads")) Then
                nudConcurrentThreads.Value = m_htOptions("concurrent_threads")
            Else
                nudConcurrentThreads.Value = 10
            End If
            If (m_htOptions.ContainsKey("pull_all_doors")) Then
                chkPullAllDoors.Checked = m_htOptions("pull_all_doors")
            Else
                chkPullAllDoors.Checked = False
            End If
        End If
        m_bLoadingForm = False
        ' This runs after the table has been pushed into the controls, so the table it rebuilds
        ' holds the control values. It assigns a new object to m_htOptions and leaves the caller's
        ' original table unchanged.
        CreateOrLoadTestConnect()
    End Sub


    '------------------------------------------------------------------
    Private Sub ReportStatus(sStatus As String)
        lblStatus.Text = Now.ToLongTimeString() & " : " & sStatus
        Dim originalColor = lblStatus.BackColor
        Dim originalFont = lblStatus.Font
        ' Update paints the cyan, bold state, which shows for the 200 ms pause before the normal
        ' look is restored. The pause blocks the UI thread.
        lblStatus.BackColor = Color.Cyan
        ' A new Font is made on each call. It is disposed only after the label holds the original
        ' font again, because a font still in use must not be disposed.
        lblStatus.Font = New Font(originalFont, FontStyle.Bold)
        Me.Update()
        Thread.Sleep(200)
        lblStatus.BackColor = originalColor
        Dim boldFont = lblStatus.Font
        lblStatus.Font = originalFont
        boldFont.Dispose()
    End Sub


    ''' <summary>
    ''' Created on first use and kept for the dialog's lifetime, so each test reuses one manager
    ''' with refreshed settings.
    ''' </summary>
    Private _testFrontierDM As FrontierDataManager = Nothing

    Private Sub CreateOrLoadTestConnect()
        If _testFrontierDM Is Nothing Then
            _testFrontierDM = New FrontierDataManager()
        End If
        ' Settings are rebuilt from the controls on every call, so a test reflects edits that have
        ' not been confirmed with OK.
        BuildOptionsHashTable()
        _testFrontierDM.SetSettings(m_htOptions, m_dbConn)
    End Sub

    Private Sub BuildOptionsHashTable()
        ' A fresh table each time, with the same keys Load reads. NumericUpDown values are stored
        ' as Decimal, so 24 hours is stored as 24D.
        m_htOptions = New Hashtable()
        m_htOptions("ip_address") = txtIPAddress.Text
        m_htOptions("username") = txtUsername.Text
        m_htOptions("password") = txtPassword.Text
        m_htOptions("verbose_api_data") = chkVerboseLog.Checked
        m_htOptions("only_active_people") = chkOnlyActive.Checked
        m_htOptions("partial_does_people") = chkPartialRunsPeople.Checked
        m_htOptions("get_pictures") = chkGetPictures.Checked
        m_htOptions("oldest_activity_hours") = nudOldestActivity.Value
        m_htOptions("detail_processing_size") = nudDetailProcessingSize.Value
        m_htOptions("concurrent_threads") = nudConcurrentThreads.Value
        m_htOptions("pull_all_doors") = chkPullAllDoors.Checked
    End Sub

    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click

        CreateOrLoadTestConnect()
        Dim sStatus As String = ""
        ' sStatus is appended after a line break whether the check succeeds or fails.
        If (_testFrontierDM.GetStatus(sStatus)) Then
            ReportStatus("Connection Success!" & vbCrLf & sStatus)
        Else
            ReportStatus("Connection Failure! " & vbCrLf & sStatus)
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Setting DialogResult closes the modal dialog, and the table rebuilt just before is what
        ' ShowFrontierDataSetup hands back to the caller.
        BuildOptionsHashTable()
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
        m_bLoadingForm = True
        ' An empty table makes every ContainsKey test fail, so the Load handler applies each
        ' default (24 hours, batch size 200, 10 threads). It then rebuilds the table and sends the
        ' settings to the manager again.
        m_htOptions = New Hashtable
        frmFrontierDataManager_Load(sender, e)
        m_bLoadingForm = False
    End Sub

    Public Function ShowFrontierDataSetup(ByRef htOptions As Hashtable, db As cDb) As DialogResult
        ' Held by reference only until Load replaces it with a table built from the controls.
        m_htOptions = htOptions
        m_dbConn = db
        Dim result As DialogResult = Me.ShowDialog()
        ' The caller's table is replaced only when the dialog is accepted with OK. Callers should
        ' check the result before using htOptions.
        If result = System.Windows.Forms.DialogResult.OK Then
            htOptions = m_htOptions
        End If
        Return result
    End Function

End Class
