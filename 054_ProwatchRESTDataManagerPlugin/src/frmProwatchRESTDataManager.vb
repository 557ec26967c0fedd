' A modal dialog that edits the caller's table of REST connection options. ShowProwatchDataSetup
' copies any stored values into the controls and shows the form. Test Connection and OK both call
' BuildOptionsHashTable, which writes the control values into a copy of that table. Test
' Connection passes the copy, with the database handle, to a new ProwatchRESTDataManager and shows
' the status it reports. The caller's table is replaced only when the dialog closes with OK.
Imports Ralvaria.Utilities

''' <summary>
''' Setup of the REST data manager: the server address, login and page size it reads in SetSettings, with a
''' connection test through GetStatus. Keys not shown here are kept as they were.
''' </summary>
Public Class frmProwatchRESTDataManager
    Inherits Form

    Friend txtServer As New TextBox With {.Text = "localhost"}
    Friend txtServerPort As New TextBox With {.Text = "8734"}
    Friend txtUserName As New TextBox
    Friend txtPassword As New TextBox With {.UseSystemPasswordChar = True}
    Friend nudPageSize As New NumericUpDown With {.Minimum = 1, .Maximum = 100000, .Value = 100}
    Friend chkUseHTTPS As New CheckBox With {.Text = "Use HTTPS", .AutoSize = True}
    Friend lblStatus As New Label With {.AutoSize = True}
    Friend WithEvents btnTestConnect As New Button With {.Text = "Test Connection", .AutoSize = True}
    Friend WithEvents btnOK As New Button With {.Text = "OK"}
    Friend btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
    ''' <summary>
    ''' Holds the caller's table until BuildOptionsHashTable first runs, and from then on holds a
    ''' copy of it.
    ''' </summary>
    Private m_htOptions As Hashtable
    Private m_dbConn As cDb

    Public Sub New()
        Text = "Prowatch REST Data Manager"
        Dim tbl As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoSize = True}
        For Each kv In {New KeyValuePair(Of String, Control)("Server", txtServer), New KeyValuePair(Of String, Control)("Port", txtServerPort),
                        New KeyValuePair(Of String, Control)("User Name", txtUserName), New KeyValuePair(Of String, Control)("Password", txtPassword),
                        New KeyValuePair(Of String, Control)("Page Size", nudPageSize)}
            tbl.Controls.Add(New Label With {.Text = kv.Key, .AutoSize = True})
            tbl.Controls.Add(kv.Value)
        Next
        tbl.Controls.Add(chkUseHTTPS) : tbl.Controls.Add(btnTestConnect)
        tbl.Controls.Add(btnOK) : tbl.Controls.Add(btnCancel)
        tbl.Controls.Add(lblStatus)
        Controls.Add(tbl)
        AcceptButton = btnOK : CancelButton = btnCancel
        ClientSize = New Size(360, 220)
    End Sub

    Private Sub BuildOptionsHashTable()
        ' Copying first means a Test Connection followed by Cancel leaves the caller's table
        ' untouched. When no table was passed in, a new one starts empty, so only the six keys
        ' below end up in it.
        m_htOptions = If(m_htOptions Is Nothing, New Hashtable, CType(m_htOptions.Clone(), Hashtable))
        m_htOptions("server_ip") = txtServer.Text
        m_htOptions("server_port") = txtServerPort.Text
        m_htOptions("login") = txtUserName.Text
        m_htOptions("password") = txtPassword.Text
        m_htOptions("use_https") = chkUseHTTPS.Checked
        ' Stored as an Integer. ShowProwatchDataSetup reads it back through CDec.
        m_htOptions("page_size") = CInt(nudPageSize.Value)
    End Sub

    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
        BuildOptionsHashTable()
        Dim dm As New ProwatchRESTDataManager
        dm.SetSettings(m_htOptions, m_dbConn)
        Dim sStatus As String = ""
        ' GetStatus decides the prefix and fills sStatus by reference. The label shows both
        ' together, e.g. "Connection Failure! " followed by the reported text.
        lblStatus.Text = If(dm.GetStatus(sStatus), "Connection Success! ", "Connection Failure! ") & sStatus
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        BuildOptionsHashTable()
        ' Setting DialogResult closes the modal form, so ShowDialog in ShowProwatchDataSetup
        ' returns OK.
        DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Because htOptions is ByRef, the caller's variable points to the rebuilt table after OK. With
    ''' any other result it still holds its old table, or Nothing.
    ''' </summary>
    Public Function ShowProwatchDataSetup(ByRef htOptions As Hashtable, db As cDb) As DialogResult
        m_htOptions = htOptions
        m_dbConn = db
        If htOptions IsNot Nothing Then
            If htOptions.ContainsKey("server_ip") Then txtServer.Text = CStr(htOptions("server_ip"))
            If htOptions.ContainsKey("server_port") Then txtServerPort.Text = CStr(htOptions("server_port"))
            If htOptions.ContainsKey("login") Then txtUserName.Text = CStr(htOptions("login"))
            If htOptions.ContainsKey("password") Then txtPassword.Text = CStr(htOptions("password"))
            If htOptions.ContainsKey("use_https") Then chkUseHTTPS.Checked = CBool(htOptions("use_https"))
            ' A stored page_size outside the control's 1 to 100000 range makes NumericUpDown throw
            ' here, before the dialog is shown.
            If htOptions.ContainsKey("page_size") Then nudPageSize.Value = CDec(htOptions("page_size"))
        End If
        ' ShowDialog blocks until OK, Cancel or the close box ends the dialog.
        ShowProwatchDataSetup = ShowDialog()
        If ShowProwatchDataSetup = DialogResult.OK Then htOptions = m_htOptions
    End Function
End Class
