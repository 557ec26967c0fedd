Imports Ralvaria.Utilities

' The setup dialog of VelocityDataManager: one field per setting its SetSettings reads, a connection test and OK.
Public Class frmVelocityDataManager
    Inherits Form

    Private m_htOptions As Hashtable
    Private m_dbConn As cDb
    Private ReadOnly m_sTextKeys As String() = {"SQLServerInstance", "DatabaseName", "Password", "WriteLogPath", "NumTrailing0s", "Zone1", "Zone2"}
    Private ReadOnly m_sCheckKeys As String() = {"EnableLogging", "UseWindowsAuthOnDataAdapter", "TrimLeading0s", "TrimTrailing0s", "CreateDoorForEachReader"}
    Friend WithEvents btnTestConnect As New Button With {.Name = "btnTestConnect", .Text = "Test Connect"}
    Friend WithEvents btnOK As New Button With {.Name = "btnOK", .Text = "OK"}
    Friend lblStatus As New Label With {.Name = "lblStatus", .AutoSize = True}

    Public Sub New()
        Text = "Velocity Data Manager"
        ClientSize = New Size(460, 30 * (m_sTextKeys.Length + m_sCheckKeys.Length) + 70)
        Dim y = 10
        For Each sKey In m_sTextKeys
            Controls.Add(New Label With {.Text = sKey, .Location = New Point(10, y + 3), .AutoSize = True})
            Controls.Add(New TextBox With {.Name = "txt" & sKey, .Location = New Point(190, y), .Width = 250, .UseSystemPasswordChar = sKey = "Password"})
            y += 30
        Next
        For Each sKey In m_sCheckKeys
            Controls.Add(New CheckBox With {.Name = "chk" & sKey, .Text = sKey, .Location = New Point(10, y), .AutoSize = True})
            y += 30
        Next
        btnTestConnect.Location = New Point(10, y) : btnOK.Location = New Point(360, y) : lblStatus.Location = New Point(10, y + 35)
        Controls.AddRange({btnTestConnect, btnOK, lblStatus})
    End Sub

    Public Function ShowVelocitySetup(htOptions As Hashtable, db As cDb) As DialogResult
        m_htOptions = htOptions
        m_dbConn = db
        For Each sKey In m_sTextKeys
            Controls("txt" & sKey).Text = NullToString(htOptions(sKey), "")
        Next
        For Each sKey In m_sCheckKeys
            CType(Controls("chk" & sKey), CheckBox).Checked = NullToBoolean(htOptions(sKey), False)
        Next
        Return ShowDialog()
    End Function

    ' The settings as the fields hold them, over the ones given.
    Private Function BuildOptions() As Hashtable
        Dim ht = CType(m_htOptions.Clone(), Hashtable)
        For Each sKey In m_sTextKeys
            ht(sKey) = Controls("txt" & sKey).Text
        Next
        For Each sKey In m_sCheckKeys
            ht(sKey) = CType(Controls("chk" & sKey), CheckBox).Checked
        Next
        ' The UDF caption to field map; none until one is made.
        If Not TypeOf ht("CustomFields") Is Hashtable Then ht("CustomFields") = New Hashtable
        Return ht
    End Function

    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
        Dim dm As New VelocityDataManager
        dm.SetSettings(BuildOptions(), m_dbConn)
        Dim sErr As String = ""
        lblStatus.Text = If(dm.GetStatus(sErr), "Connection Success!", "Connection Failure! " & sErr)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        For Each kv As DictionaryEntry In BuildOptions()
            m_htOptions(kv.Key) = kv.Value
        Next
        DialogResult = DialogResult.OK
    End Sub
End Class
