' Setup dialog that edits the Pacom GMS options hashtable. Load copies any stored values into the
' controls. Test and OK write every control back into the same table under fixed keys.
' ShowPacomGMSSetup must open the dialog, since it supplies the table and connection that Load and
' the buttons use.
Imports Ralvaria.Utilities

' Setup dialog of the Pacom GMS data manager: the GMS operator login and where the event listener writes its events.
Public Class frmPacomGMSDataManager

    Private m_htOptions As Hashtable
    Private m_dbConn As cDb = Nothing

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Function ShowPacomGMSSetup(ByRef htOptions As Hashtable, db As cDb, DMGuid As Guid) As DialogResult
        m_htOptions = htOptions
        m_dbConn = db
        Dim result = ShowDialog()
        ' The table handed back is the one the dialog edited in place, so values written by Test
        ' remain even when the dialog is cancelled.
        htOptions = m_htOptions
        Return result
    End Function

    Private Sub frmPacomGMSDataManager_Load(sender As Object, e As EventArgs) Handles Me.Load
        For Each kv In {New KeyValuePair(Of String, TextBox)("WorkstationId", txtWorkstationId), New KeyValuePair(Of String, TextBox)("UserName", txtUserName),
                        New KeyValuePair(Of String, TextBox)("Password", txtPassword), New KeyValuePair(Of String, TextBox)("EventLocationFile", txtEventLocationFile),
                        New KeyValuePair(Of String, TextBox)("EntryReaderGMS", txtEntryReaderGMS), New KeyValuePair(Of String, TextBox)("ExitReaderGMS", txtExitReaderGMS),
                        New KeyValuePair(Of String, TextBox)("WriteLogPath", txtWriteLogPath)}
            ' Keys missing from the table leave that box's designer text unchanged.
            If m_htOptions.Contains(kv.Key) Then kv.Value.Text = CStr(m_htOptions(kv.Key))
        Next
        If m_htOptions.Contains("EnableLogging") Then chkEnableLogging.Checked = CBool(m_htOptions("EnableLogging"))
    End Sub

    Private Sub BuildOptionsHashTable()
        m_htOptions("WorkstationId") = txtWorkstationId.Text
        m_htOptions("UserName") = txtUserName.Text
        m_htOptions("Password") = txtPassword.Text
        m_htOptions("EventLocationFile") = txtEventLocationFile.Text
        m_htOptions("EntryReaderGMS") = txtEntryReaderGMS.Text
        m_htOptions("ExitReaderGMS") = txtExitReaderGMS.Text
        m_htOptions("WriteLogPath") = txtWriteLogPath.Text
        m_htOptions("EnableLogging") = chkEnableLogging.Checked
    End Sub

    Private Sub btnTest_Click(sender As Object, e As EventArgs) Handles btnTest.Click
        ' The current entries are saved first, so the test uses what is on screen rather than the
        ' stored settings.
        BuildOptionsHashTable()
        Dim dm As New PacomGMSDataManager
        dm.SetSettings(m_htOptions, m_dbConn)
        Dim sErr As String = ""
        ' TestConnect fills sErr, and the failure message shows it after a timestamp.
        lblStatus.Text = Now.ToLongTimeString & " : " & If(dm.TestConnect(sErr), "Connection Success!", "Connection Failure! " & sErr)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        BuildOptionsHashTable()
        ' Setting DialogResult closes the modal dialog, and ShowDialog returns OK.
        DialogResult = DialogResult.OK
    End Sub

End Class
