' Provides a modal settings dialog that edits a Hashtable of connection, session, sync and picture
' options and tests them through a SpicaDataManager. ShowSpicaDataSetup stores the caller's table
' and database handle before showing the form, because Load reads them to fill the controls. Load
' then rebuilds the table from those controls and passes it to the manager. Test and OK rebuild
' the table again from the current control values. The last table built is returned through the
' ByRef parameter.
Imports Ralvaria.Models
Imports Ralvaria__Data_Connect

Public Class frmSpicaDataManager
    ''' <summary>
    ''' Holds the caller's table only until Load finishes; after that it is always a fresh table
    ''' from BuildOptionsHashTable.
    ''' </summary>
    Private m_htOptions As Hashtable
    Private m_dbConn As Ralvaria.Utilities.cDb = Nothing
    Private m_bLoadingForm As Boolean = True
    ''' <summary>
    ''' Created on first use and reused by every later test, with the settings pushed again each
    ''' time.
    ''' </summary>
    Private _spicaDM As SpicaDataManager = Nothing
    ''' <summary>
    ''' These constants are the fallbacks Load uses when a key is missing from the table.
    ''' </summary>
    Private Const PICTURES_PER_UPDATE As Integer = 100
    Private Const DEFAULT_SYNC_HRS As Integer = 4
    Private Const DEFAULT_IP As String = "localhost"
    Private Const DEFAULT_SESSION_TIMEOUT As Integer = 30


    Private Sub frmSpicaDataManager_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' With no table, the time zone list stays empty and the designer defaults apply (sync
        ' hours 24, SSL checked). Missing keys in a table fall back to sync hours 4 and SSL
        ' checked.
        If m_htOptions IsNot Nothing Then
            cboTimezoneInfo.Items.Clear()
            ' Lists every system time zone Id so that a stored Id can match an entry.
            For Each item In TimeZoneInfo.GetSystemTimeZones
                cboTimezoneInfo.Items.Add(item.Id)
            Next
            If m_htOptions.ContainsKey("serverip") = True Then
                txtServerIP.Text = m_htOptions("serverip")
            Else
                txtServerIP.Text = DEFAULT_IP
            End If
            If m_htOptions.ContainsKey("username") = True Then
                txtUserName.Text = m_htOptions("username")
            Else
                txtUserName.Text = ""
            End If
            If m_htOptions.ContainsKey("password") = True Then
                txtPassword.Text = m_htOptions("password")
            Else
                txtPassword.Text = ""
            End If
            If m_htOptions.ContainsKey("spaceApiPort") = True Then
                txtSpaceAPI.Text = m_htOptions("spaceApiPort")
            Else
                txtSpaceAPI.Text = ""
            End If
            If m_htOptions.ContainsKey("spaceApiGuid") = True Then
                txtSpaceGUID.Text = m_htOptions("spaceApiGuid")
            Else
                txtSpaceGUID.Text = ""
            End If
            If m_htOptions.ContainsKey("sessionTimeout") = True Then
                ' NumericUpDown throws if the stored value falls outside its Minimum..Maximum
                ' range, and the same holds for the other numeric fields below.
                nudSessionTimeOut.Value = m_htOptions("sessionTimeout")
            Else
                nudSessionTimeOut.Value = DEFAULT_SESSION_TIMEOUT
            End If

            If m_htOptions.ContainsKey("overlyverbosedata") = True Then
                chkVerbose.Checked = m_htOptions("overlyverbosedata")
            Else
                chkVerbose.Checked = False
            End If
            If m_htOptions.ContainsKey("validate_ssl") = True Then
                chkUseSSL.Checked = m_htOptions("validate_ssl")
            Else
                chkUseSSL.Checked = True
            End If
            If m_htOptions.ContainsKey("enableActivitySyncHour") = True Then
                chkEnableTxnHr.Checked = m_htOptions("enableActivitySyncHour")
            Else
                chkEnableTxnHr.Checked = False
            End If
            If m_htOptions.ContainsKey("enablePictures") = True Then
                chkEnablePictures.Checked = m_htOptions("enablePictures")
            Else
                chkEnablePictures.Checked = False
            End If
            If m_htOptions.ContainsKey("activitySyncHour") = True Then
                nudSyncHrs.Value = m_htOptions("activitySyncHour")
            Else
                nudSyncHrs.Value = DEFAULT_SYNC_HRS
            End If
            If m_htOptions.ContainsKey("pictures_per_update") = True Then
                nudPicturesPerUpdate.Value = m_htOptions("pictures_per_update")
            Else
                nudPicturesPerUpdate.Value = PICTURES_PER_UPDATE
            End If
            If m_htOptions.ContainsKey("timezoneinfo") = True Then
                cboTimezoneInfo.Text = m_htOptions("timezoneinfo")
            Else
                cboTimezoneInfo.Text = TimeZoneInfo.Local.Id
            End If
        End If
        m_bLoadingForm = False
        ' Running this at load replaces m_htOptions with a table rebuilt from the controls. A
        ' caller who cancels still gets that rebuilt table back, not the original one.
        CreateOrLoadTestConnect()
        Return
    End Sub

    Private Sub ReportStatus(ByVal sStatus As String)
        ' The status line reads like "3:07:12 PM : Connection Success!", though the time format
        ' follows the current culture.
        lblStatus.Text = Now().ToLongTimeString & " : " & sStatus
        Dim acDefault As Color = lblStatus.BackColor
        Dim fntDefault As Font = lblStatus.Font
        lblStatus.BackColor = Color.Cyan
        lblStatus.Font = New Font(fntDefault, FontStyle.Bold)
        ' Forces a repaint before Sleep blocks the UI thread, so the cyan bold flash is visible
        ' for about 200 ms.
        Me.Update()
        Threading.Thread.Sleep(200)
        lblStatus.BackColor = acDefault
        ' Keeps the bold font created above so it can be disposed once the original font is
        ' restored.
        Dim fntBold As Font = lblStatus.Font
        lblStatus.Font = fntDefault
        fntBold.Dispose()

    End Sub

    Private Sub CreateOrLoadTestConnect()
        If _spicaDM Is Nothing Then
            _spicaDM = New SpicaDataManager
        End If
        BuildOptionsHashTable()
        _spicaDM.SetSettings(m_htOptions, m_dbConn)
    End Sub

    Private Sub BuildOptionsHashTable()
        m_htOptions = New Hashtable
        m_htOptions("serverip") = txtServerIP.Text.Trim()
        m_htOptions("username") = txtUserName.Text.Trim
        m_htOptions("password") = txtPassword.Text.Trim
        m_htOptions("spaceApiPort") = txtSpaceAPI.Text.Trim
        m_htOptions("spaceApiGuid") = txtSpaceGUID.Text.Trim
        m_htOptions("sessionTimeout") = nudSessionTimeOut.Value
        m_htOptions("overlyverbosedata") = chkVerbose.Checked
        m_htOptions("validate_ssl") = chkUseSSL.Checked
        m_htOptions("enableActivitySyncHour") = chkEnableTxnHr.Checked
        m_htOptions("enablePictures") = chkEnablePictures.Checked
        m_htOptions("activitySyncHour") = nudSyncHrs.Value
        m_htOptions("pictures_per_update") = nudPicturesPerUpdate.Value
        m_htOptions("timezoneinfo") = cboTimezoneInfo.Text

    End Sub

    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
        ' Rebuilds the settings first so the test uses the values on screen, including edits not
        ' yet confirmed with OK.
        CreateOrLoadTestConnect()
        Dim sError As String = ""
        If _spicaDM.GetStatus(sError) = True Then
            ReportStatus("Connection Success!")
        Else
            ' The error text is put on its own line under the failure message.
            ReportStatus("Connection Failure! " & vbCrLf & sError)
        End If

    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Setting DialogResult on a modal form closes it, so the table must be rebuilt before that
        ' happens.
        BuildOptionsHashTable()
        DialogResult = DialogResult.OK
    End Sub

    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
        m_bLoadingForm = True

        ' Only the server IP is reset here; all other fields keep their current values.
        txtServerIP.Text = DEFAULT_IP

        m_bLoadingForm = False
    End Sub


    Public Function ShowSpicaDataSetup(ByRef htOptions As Hashtable, ByVal db As Ralvaria.Utilities.cDb) As DialogResult
        ' Must be set before ShowDialog, because Load reads m_htOptions and m_dbConn when the form
        ' opens.
        m_htOptions = htOptions
        m_dbConn = db
        Dim dlgRes As DialogResult = Me.ShowDialog
        ' Hands back whatever table was built last, whichever button closed the dialog.
        htOptions = m_htOptions
        Return dlgRes
    End Function
End Class
