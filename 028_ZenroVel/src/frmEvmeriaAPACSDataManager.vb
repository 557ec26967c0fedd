Imports Ralvaria.Utilities

' The setup dialog of EvmeriaAPACSDataManager: one field per setting its SetSettings reads, a connection test and OK.
Public Class frmEvmeriaAPACSDataManager
    Inherits Form

    Private m_htOptions As Hashtable
    Private m_dbConn As cDb
    Private ReadOnly m_sTextKeys As String() = {"server", "port", "user_name", "password"}
    Private ReadOnly m_sCheckKeys As String() = {"use_ssl", "validate_ssl", "download_pictures", "create_doors", "pull_companies",
                                                 "only_active_badges", "only_active_users", "pull_global_apb_zones", "verbose_api_data"}
    Friend WithEvents btnTestConnect As New Button With {.Name = "btnTestConnect", .Text = "Test Connect"}
    Friend WithEvents btnOK As New Button With {.Name = "btnOK", .Text = "OK"}
    Friend lblStatus As New Label With {.Name = "lblStatus", .AutoSize = True}

    Public Sub New()
        Text = "APACS Data Manager"
        ClientSize = New Size(420, 30 * (m_sTextKeys.Length + m_sCheckKeys.Length) + 70)
        Dim y = 10
        For Each sKey In m_sTextKeys
            Controls.Add(New Label With {.Text = sKey, .Location = New Point(10, y + 3), .AutoSize = True})
            Controls.Add(New TextBox With {.Name = "txt_" & sKey, .Location = New Point(150, y), .Width = 250, .UseSystemPasswordChar = sKey = "password"})
            y += 30
        Next
        For Each sKey In m_sCheckKeys
            Controls.Add(New CheckBox With {.Name = "chk_" & sKey, .Text = sKey, .Location = New Point(10, y), .AutoSize = True})
            y += 30
        Next
        btnTestConnect.Location = New Point(10, y) : btnOK.Location = New Point(320, y) : lblStatus.Location = New Point(10, y + 35)
        Controls.AddRange({btnTestConnect, btnOK, lblStatus})
    End Sub

    Public Function ShowEvmeriaAPACSDataSetup(ByRef htOptions As Hashtable, db As cDb) As DialogResult
        m_htOptions = htOptions
        m_dbConn = db
        For Each sKey In m_sTextKeys
            Controls("txt_" & sKey).Text = NullToString(htOptions(sKey), "")
        Next
        For Each sKey In m_sCheckKeys
            CType(Controls("chk_" & sKey), CheckBox).Checked = NullToBoolean(htOptions(sKey), sKey = "use_ssl" OrElse sKey = "download_pictures")
        Next
        Return ShowDialog()
    End Function

    ' The settings as the fields hold them, over the ones given.
    Private Function BuildOptions() As Hashtable
        Dim ht = CType(m_htOptions.Clone(), Hashtable)
        For Each sKey In m_sTextKeys
            ht(sKey) = Controls("txt_" & sKey).Text
        Next
        For Each sKey In m_sCheckKeys
            ht(sKey) = CType(Controls("chk_" & sKey), CheckBox).Checked
        Next
        Return ht
    End Function

    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
        Dim dm As New EvmeriaAPACSDataManager
        dm.SetSettings(BuildOptions(), m_dbConn)
        Dim sErr As String = ""
        lblStatus.Text = If(dm.GetStatus(sErr), "Connection Success!", "Connection Failure! " & sErr)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim ht = BuildOptions()
        m_htOptions.Clear()
        For Each kv As DictionaryEntry In ht
            m_htOptions(kv.Key) = kv.Value
        Next
        DialogResult = DialogResult.OK
    End Sub
End Class
