' Shows the settings dialog for this data manager and saves what the user enters.
' ShowBrivoDataSetup copies each key that is present in the shared hashtable into its control and
' blocks until OK or Cancel hides the form. OK writes every control back into the same hashtable,
' then stores each key in the datamanagers table. The method returns OK only after the OK button
' was pressed.
Imports DataManagerBase
Imports System.Data.Common
Imports Ralvaria.Utilities

Public Class frmBrivoDataManager
    Inherits System.Windows.Forms.Form

#Region "windows support code"
    ''' <summary>
    ''' The form is closed by hiding it rather than by setting its own DialogResult, so this field
    ''' carries the result back to the caller. Closing the window any other way leaves Cancel.
    ''' </summary>
    Dim m_DialogResult As DialogResult = DialogResult.Cancel

    Private m_dbSettings As cDb = Nothing
    Private m_htSettings As Hashtable = Nothing

    Public Sub New()
        InitializeComponent()
        m_DialogResult = DialogResult.Cancel

    End Sub
#End Region

    Public Function ShowBrivoDataSetup(ByRef Settings As Hashtable, ByVal dbSettings As Ralvaria.Utilities.cDb) As DialogResult
        m_dbSettings = dbSettings
        m_DialogResult = DialogResult.Cancel

        m_htSettings = Settings
        If m_htSettings IsNot Nothing Then

            If m_htSettings.ContainsKey("api_key") Then txtAPIKey.Text = m_htSettings("api_key")
            If m_htSettings.ContainsKey("admin_username") Then txtWSAdminID.Text = m_htSettings("admin_username")
            If m_htSettings.ContainsKey("admin_password") Then txtWSAdminPW.Text = m_htSettings("admin_password")
            If m_htSettings.ContainsKey("client_id") Then txtClient_ID.Text = m_htSettings("client_id")
            If m_htSettings.ContainsKey("client_secret") Then txtClient_Secret.Text = m_htSettings("client_secret")
            ' An empty stored value shows as "24".
            If m_htSettings.ContainsKey("events_hours") Then txtEventsHours.Text = NullToString(m_htSettings("events_hours"), "24")
            ' The stored value is converted late-bound to Boolean, so stored text such as "True"
            ' works.
            If m_htSettings.ContainsKey("verbose_data") Then chkVerboseData.Checked = m_htSettings("verbose_data")
            If m_htSettings.ContainsKey("sites") Then txtSites.Text = m_htSettings("sites")


            If m_htSettings.ContainsKey("event_server_external_name") Then txtEventServerURLPrefix.Text = m_htSettings("event_server_external_name")
            If m_htSettings.ContainsKey("event_server_route") Then txtEventServerURLSuffix.Text = m_htSettings("event_server_route")
            If m_htSettings.ContainsKey("event_server_port") Then txtEventServerPort.Text = m_htSettings("event_server_port")
            If m_htSettings.ContainsKey("event_server_name") Then txtEventServerName.Text = m_htSettings("event_server_name")
            If m_htSettings.ContainsKey("event_server_emails") Then txtEventServerErrorEmails.Text = m_htSettings("event_server_emails")
            If m_htSettings.ContainsKey("event_server_https") Then chkEventServerHTTPS.Checked = m_htSettings("event_server_https")
        End If
        ' Returns once OK or Cancel hides the form.
        Me.ShowDialog()
        Return m_DialogResult
    End Function
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        m_DialogResult = DialogResult.Cancel
        Me.Hide()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        ' A hashtable created here is reachable only through this form, not through the reference
        ' the caller passed in.
        If m_htSettings Is Nothing Then m_htSettings = New Hashtable

        m_htSettings("api_key") = txtAPIKey.Text
        m_htSettings("admin_username") = txtWSAdminID.Text
        m_htSettings("admin_password") = txtWSAdminPW.Text
        m_htSettings("client_id") = txtClient_ID.Text
        m_htSettings("client_secret") = txtClient_Secret.Text
        ' Saved as text. SetSettings converts it to Integer when the settings are next applied.
        m_htSettings("events_hours") = txtEventsHours.Text
        m_htSettings("verbose_data") = chkVerboseData.Checked
        m_htSettings("sites") = txtSites.Text

        m_htSettings("event_server_external_name") = txtEventServerURLPrefix.Text
        m_htSettings("event_server_route") = txtEventServerURLSuffix.Text
        m_htSettings("event_server_port") = txtEventServerPort.Text
        m_htSettings("event_server_name") = txtEventServerName.Text
        m_htSettings("event_server_emails") = txtEventServerErrorEmails.Text
        m_htSettings("event_server_https") = chkEventServerHTTPS.Checked

        m_DialogResult = DialogResult.OK

        SaveSettings()

    End Sub

    ''' <summary>
    ''' For each key it first tries to update the value_data of the row with that name, and writes a
    ''' new key and value row only when that update reports False. CStr stores the checkbox values
    ''' as "True" or "False". The form hides itself when the loop finishes.
    ''' </summary>
    Private Sub SaveSettings()

        Dim sKey As String
        Dim sValue As String
        Dim bRet As Boolean

        For Each sKey In m_htSettings.Keys
            sValue = CStr(m_htSettings(sKey))
            bRet = m_dbSettings.SetValueInDB("datamanagers", "value_data", sValue, "name = '" & sKey & "'")
            If Not bRet Then
                bRet = m_dbSettings.WriteKeyValueString("datamanagers", "name", sKey, "value_data", sValue)
            End If
        Next

        Me.Hide()

    End Sub

End Class
