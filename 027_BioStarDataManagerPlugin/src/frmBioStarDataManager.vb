' Builds the settings dialog at run time from two key tables. ShowSampleDataSetup adds a label and
' control per key, each filled from the option table or the key's default, and the OK handler
' writes every control back under the same key.
Imports Ralvaria.Utilities

' The plug-in's setup form: the API server, login and activity-database settings that SetSettings reads, with the
' defaults it takes for a missing key.
Public Class frmBioStarDataManager
    Inherits Form

    ''' <summary>
    ''' Each key names its textbox ("txt_" plus key) and option entry; the value is the default
    ''' shown when the option is absent.
    ''' </summary>
    Private ReadOnly m_dicTextKeys As New Dictionary(Of String, String) From {{"server", "localhost"}, {"port", "443"}, {"userid", "admin"}, {"password", ""},
        {"dbserver", ""}, {"dbport", "3312"}, {"dbuser", ""}, {"dbname", ""}, {"dbpassword", ""}}
    Private ReadOnly m_dicCheckKeys As New Dictionary(Of String, Boolean) From {{"use_cloud", False}, {"download_pictures", True}, {"download_fingerprints", True}}
    Private m_htOptions As Hashtable
    Friend WithEvents btnOK As New Button With {.Name = "btnOK", .Text = "OK"}

    Public Function ShowSampleDataSetup(ByRef htOptions As Hashtable, db As cDb) As DialogResult
        m_htOptions = htOptions
        Dim tbl As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2}
        For Each kv In m_dicTextKeys
            tbl.Controls.Add(New Label With {.Text = kv.Key, .AutoSize = True})
            ' Keys ending in "password" (password, dbpassword) get masked input.
            tbl.Controls.Add(New TextBox With {.Name = "txt_" & kv.Key, .Width = 200, .UseSystemPasswordChar = kv.Key.EndsWith("password"), .Text = NullToString(htOptions(kv.Key), kv.Value)})
        Next
        For Each kv In m_dicCheckKeys
            tbl.Controls.Add(New Label With {.Text = kv.Key, .AutoSize = True})
            tbl.Controls.Add(New CheckBox With {.Name = "chk_" & kv.Key, .Checked = NullToBoolean(htOptions(kv.Key), kv.Value)})
        Next
        Dim btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        tbl.Controls.Add(btnOK)
        tbl.Controls.Add(btnCancel)
        Controls.Add(tbl)
        Text = "BioStar"
        ClientSize = New Size(360, 420)
        AcceptButton = btnOK
        CancelButton = btnCancel
        ShowSampleDataSetup = ShowDialog()
        ' m_htOptions refers to the same table, and only the OK handler writes to it, so Cancel
        ' leaves it unchanged.
        htOptions = m_htOptions
    End Function

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        For Each sKey In m_dicTextKeys.Keys
            ' The search is recursive because the controls sit inside the table panel; values are
            ' saved as strings, ports included.
            m_htOptions(sKey) = Controls.Find("txt_" & sKey, True)(0).Text
        Next
        For Each sKey In m_dicCheckKeys.Keys
            m_htOptions(sKey) = CType(Controls.Find("chk_" & sKey, True)(0), CheckBox).Checked
        Next
        ' Setting DialogResult closes the modal dialog, so ShowDialog returns OK.
        DialogResult = DialogResult.OK
    End Sub
End Class
