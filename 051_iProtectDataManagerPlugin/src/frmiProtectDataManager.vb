Imports Ralvaria.Utilities

' The setup dialog of iProtectDataManager: one field per setting its SetSettings reads, a connection test and OK.
Public Class frmiProtectDataManager
    Inherits Form

    Private m_htOptions As Hashtable
    Private m_dbConn As cDb
    Private ReadOnly m_sKeys As String() = {"ip_address", "username", "password", "pagesize"}
    Friend WithEvents btnTestConnect As New Button With {.Name = "btnTestConnect", .Text = "Test Connect"}
    Friend WithEvents btnOK As New Button With {.Name = "btnOK", .Text = "OK"}
    Friend lblStatus As New Label With {.Name = "lblStatus", .AutoSize = True}

    Public Sub New()
        Text = "iProtect Data Manager"
        ClientSize = New Size(460, 30 * m_sKeys.Length + 70)
        Dim y = 10
        For Each sKey In m_sKeys
            Controls.Add(New Label With {.Text = sKey, .Location = New Point(10, y + 3), .AutoSize = True})
            Controls.Add(New TextBox With {.Name = "txt" & sKey, .Location = New Point(120, y), .Width = 320, .UseSystemPasswordChar = sKey = "password"})
            y += 30
        Next
        btnTestConnect.Location = New Point(10, y) : btnOK.Location = New Point(360, y) : lblStatus.Location = New Point(10, y + 35)
        Controls.AddRange({btnTestConnect, btnOK, lblStatus})
    End Sub

    Public Function ShowiProtectDataSetup(htOptions As Hashtable, db As cDb) As DialogResult
        m_htOptions = htOptions
        m_dbConn = db
        For Each sKey In m_sKeys
            Controls("txt" & sKey).Text = NullToString(htOptions(sKey), "")
        Next
        Return ShowDialog()
    End Function

    ' The settings as the fields hold them, over the ones given.
    Private Function BuildOptions() As Hashtable
        Dim ht = CType(m_htOptions.Clone(), Hashtable)
        For Each sKey In m_sKeys
            ht(sKey) = Controls("txt" & sKey).Text
        Next
        Return ht
    End Function

    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
        Dim dm As New iProtectDataManager
        dm.SetSettings(BuildOptions(), m_dbConn)
        Dim sErr As String = ""
        lblStatus.Text = If(dm.GetStatus(sErr), "Connection Success! " & sErr, "Connection Failure! " & sErr)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        For Each kv As DictionaryEntry In BuildOptions()
            m_htOptions(kv.Key) = kv.Value
        Next
        DialogResult = DialogResult.OK
    End Sub
End Class
