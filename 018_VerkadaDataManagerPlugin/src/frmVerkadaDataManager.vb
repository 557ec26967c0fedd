Option Strict On
Option Explicit On

Imports System.Diagnostics
Imports System.Threading
Imports System.Windows.Forms
Imports Ralvaria.Utilities
Imports Ralvaria.Models


''' <summary>
''' Modal setup dialog for the data manager options. The options table passed in is replaced by one
''' rebuilt from the text boxes.
''' </summary>
Public Class frmVerkadaDataManager

    Private m_htOptions As Hashtable
    Private m_dbConn As cDb = Nothing
    Private m_bLoadingForm As Boolean = True
    Private _verkadaDM As VerkadaDataManager = Nothing

    Private Const DM_NAME As String = "api.verkada.com"
    Private Const PAGE_SIZE As Integer = 50
    Private Const DEFAULT_EVENT_TYPES As String = "door_keycard_entered_accepted, door_keycard_entered_rejected, door_code_entered_accepted, door_code_entered_rejected, door_remote_unlock_accepted, door_remote_unlock_rejected, all_access_granted, all_access_rejected"

    ''' <summary>
    ''' If no options table was given, every field stays blank and no defaults are filled in.
    ''' </summary>
    Private Sub frmVerkadaDataManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'set up dialog controls based on settings
        If (Me.m_htOptions IsNot Nothing) Then
            'set up the form per saved settings
            If (m_htOptions.ContainsKey("api_host")) Then
                Me.txtAPIHost.Text = CType(Me.m_htOptions.Item("api_host"), String)
            Else
                Me.txtAPIHost.Text = DM_NAME
            End If

            If (m_htOptions.ContainsKey("organization_id")) Then
                Me.txtOrganizationID.Text = CType(Me.m_htOptions.Item("organization_id"), String)
            Else
                Me.txtOrganizationID.Text = ""
            End If

            If (m_htOptions.ContainsKey("api_key")) Then
                Me.txtAPIKey.Text = CType(Me.m_htOptions.Item("api_key"), String)
            Else
                Me.txtAPIKey.Text = ""
            End If

            If (m_htOptions.ContainsKey("event_types")) Then
                Me.txtEventTypes.Text = CType(Me.m_htOptions.Item("event_types"), String)
            Else
                Me.txtEventTypes.Text = DEFAULT_EVENT_TYPES
            End If

            If (m_htOptions.ContainsKey("page_size")) Then
                Me.txtPageSize.Text = CType(Me.m_htOptions.Item("page_size"), String)
            Else
                Me.txtPageSize.Text = CStr(PAGE_SIZE)
            End If

        End If

        m_bLoadingForm = False

        ' This runs even after loading, so m_htOptions is rebuilt from the fields straight away.
        ' Stored keys the dialog does not edit are dropped at this point.
        CreateOrLoadTestConnect()
    End Sub

    Private Sub ReportStatus(sStatus As String)
        'Timestamp the status for easier debug
        Me.lblStatus.Text = Now.ToLongTimeString & " : " & sStatus

        'Flash status bar to ensure user sees screen has updated
        Dim origColor As Color = Me.lblStatus.BackColor
        Dim origFont As Font = Me.lblStatus.Font
        Dim boldFont As New Font(origFont.FontFamily, origFont.Size, FontStyle.Bold)
        Me.lblStatus.BackColor = Color.Cyan
        Me.lblStatus.Font = boldFont
        Me.Update()
        ' Sleep blocks the UI thread for 200 ms on every status report.
        Thread.Sleep(200)
        Me.lblStatus.BackColor = origColor
        Me.lblStatus.Font = origFont
        boldFont.Dispose()
    End Sub

    Private Sub CreateOrLoadTestConnect()

        'This function creates our verkadaDM class that we use to read and write our options, and try to test connect to our
        'data manager to verify we can indeed connect to it and log in with the given credentials in this dialog

        If (_verkadaDM Is Nothing) Then
            'Factory start method parameters
            _verkadaDM = New VerkadaDataManager()
        End If

        'Ok now, lets create our options hash table from the values in this dialog
        Me.BuildOptionsHashTable()
        ' The data manager gets the options as they are in the fields, not as last saved.
        _verkadaDM.SetSettings(m_htOptions, m_dbConn)

    End Sub

    ''' <summary>
    ''' Blank fields add no key. The next Load then falls back to the defaults: host
    ''' api.verkada.com, the default event types and page size "50". The page size is stored as text
    ''' and is not checked to be a number.
    ''' </summary>
    Private Sub BuildOptionsHashTable()
        'This function populates our options with the text from the UI
        m_htOptions = New Hashtable

        If Not String.IsNullOrEmpty(Me.txtAPIHost.Text) Then
            m_htOptions.Item("api_host") = Me.txtAPIHost.Text
        End If

        If Not String.IsNullOrEmpty(Me.txtAPIKey.Text) Then
            m_htOptions.Item("api_key") = Me.txtAPIKey.Text
        End If


        If Not String.IsNullOrEmpty(Me.txtOrganizationID.Text) Then
            m_htOptions.Item("organization_id") = Me.txtOrganizationID.Text
        End If

        If Not String.IsNullOrEmpty(Me.txtEventTypes.Text) Then
            m_htOptions.Item("event_types") = Me.txtEventTypes.Text
        End If


        If Not String.IsNullOrEmpty(Me.txtPageSize.Text) Then
            m_htOptions.Item("page_size") = Me.txtPageSize.Text
        End If



    End Sub

    ''' <summary>
    ''' The settings are rebuilt before testing, so unsaved edits are what get tested.
    ''' </summary>
    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
        'attempt to connect and check the status of the DM
        Me.CreateOrLoadTestConnect()

        Dim sError As String = ""

        If (_verkadaDM.GetStatus(sError)) Then
            Me.ReportStatus("Connection Success!")
        Else
            Me.ReportStatus("Connection Failure! " & ControlChars.NewLine & sError)
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        'Build the options and close the dialog
        Me.BuildOptionsHashTable()
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Only the host is reset; the other fields keep their values.
    ''' </summary>
    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
        'load default values for our UI dialog
        Me.m_bLoadingForm = True

        Me.txtAPIHost.Text = DM_NAME

        Me.m_bLoadingForm = False

    End Sub

    Public Function ShowVerkadaDataSetup(ByRef htOptions As Hashtable, db As cDb) As DialogResult
        'Shows this form and returns the options set in it
        Me.m_htOptions = htOptions

        Me.m_dbConn = db

        Dim Result As DialogResult = Me.ShowDialog()

        ' Cancel or closing the window leaves the caller's original table in place.
        If (Result = DialogResult.OK) Then
            htOptions = Me.m_htOptions
        End If

        Return Result
    End Function

End Class
