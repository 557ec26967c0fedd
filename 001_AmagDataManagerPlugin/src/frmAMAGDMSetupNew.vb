' Builds a two-column settings form from three fixed key lists, pairing each key with a label and
' a CheckBox, NumericUpDown or TextBox kept in m_dicFields. ShowAMAGDataSetup loads the caller's
' hashtable values into those controls and shows the form modally. Both buttons first copy every
' control back into that same hashtable through BuildOptionsHashTable. Test Connect then passes
' the hashtable to a new AMAGDataManager and shows the GetStatus result in the status label, while
' OK closes the dialog with DialogResult.OK. Because the hashtable is written in place, values
' copied by Test Connect stay in the caller's table even if the dialog is then closed without OK.
Imports Ralvaria.Utilities

''' <summary>Setup dialog of the AMAG data manager: one field per setting that AMAGDataManager.SetSettings reads.</summary>
Public Class frmAMAGDMSetupNew
    Inherits Form

    Private Shared ReadOnly S_TEXT_KEYS As String() = {"DbConnectionString", "ConnStringPassword", "UsersView", "ActivityPullQuery", "BadgeFieldToInsert", "CustomerCodeToInsert", "CustomBadgeFormats"}
    Private Shared ReadOnly S_NUMBER_KEYS As String() = {"SoftwareEdition", "HoursOfActivitiesDownload", "UsersPerQuery", "HoursBefore", "HoursAfter", "AccessGrantedColor", "AccessDeniedColor", "VerifyGrantedColor", "VerifyDeniedColor", "AccessGrantedPriority", "AccessDeniedPriority", "VerifyGrantedPriority", "VerifyDeniedPriority"}
    Private Shared ReadOnly S_CHECK_KEYS As String() = {"UseCustomBadgeFormat", "FilterLostBadges", "FilterStoppedBadges", "FilterForcedInactiveBadges", "FilterInvalidDateExceeded", "FilterExpirationDateExceeded"}

    Private m_htOptions As Hashtable
    Private m_dbConn As cDb
    Friend ReadOnly m_dicFields As New Dictionary(Of String, Control)
    Friend WithEvents btnTestConnect As New Button With {.Text = "Test Connect", .AutoSize = True}
    Friend WithEvents btnOK As New Button With {.Text = "OK", .AutoSize = True}
    Friend lblStatus As New Label With {.Text = "Status", .Dock = DockStyle.Bottom, .Height = 40, .BorderStyle = BorderStyle.Fixed3D}

    Public Sub New()
        Text = "AMAG Data Manager Setup"
        Size = New Size(560, 700)
        Dim tbl As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoScroll = True}
        ' Rows appear in text, number, check order. With two columns each label and its control
        ' share a row, and the two buttons take the last row.
        For Each sKey In S_TEXT_KEYS.Concat(S_NUMBER_KEYS).Concat(S_CHECK_KEYS)
            Dim ctl As Control
            If S_CHECK_KEYS.Contains(sKey) Then
                ctl = New CheckBox
            ElseIf S_NUMBER_KEYS.Contains(sKey) Then
                ' The full Integer range lets any stored integer load without the control
                ' rejecting it, and keeps CInt in BuildOptionsHashTable from overflowing.
                ctl = New NumericUpDown With {.Maximum = Integer.MaxValue, .Minimum = Integer.MinValue}
            Else
                ctl = New TextBox With {.Width = 340, .UseSystemPasswordChar = (sKey = "ConnStringPassword")}
            End If
            m_dicFields(sKey) = ctl
            tbl.Controls.Add(New Label With {.Text = sKey, .AutoSize = True})
            tbl.Controls.Add(ctl)
        Next
        tbl.Controls.Add(btnTestConnect)
        tbl.Controls.Add(btnOK)
        Controls.Add(tbl)
        Controls.Add(lblStatus)
    End Sub

    Public Function ShowAMAGDataSetup(ByRef htOptions As Hashtable, db As cDb) As DialogResult
        m_htOptions = htOptions
        m_dbConn = db
        For Each kv In m_dicFields
            ' A missing key leaves the control at its default (unchecked, 0 or empty), and
            ' BuildOptionsHashTable later adds that default under the key.
            If Not m_htOptions.ContainsKey(kv.Key) Then Continue For
            If TypeOf kv.Value Is CheckBox Then
                CType(kv.Value, CheckBox).Checked = CBool(m_htOptions(kv.Key))
            ElseIf TypeOf kv.Value Is NumericUpDown Then
                CType(kv.Value, NumericUpDown).Value = NullToInteger(m_htOptions(kv.Key), 0)
            Else
                kv.Value.Text = NullToString(m_htOptions(kv.Key), "")
            End If
        Next
        Dim result = ShowDialog()
        htOptions = m_htOptions
        Return result
    End Function

    Private Sub BuildOptionsHashTable()
        For Each kv In m_dicFields
            If TypeOf kv.Value Is CheckBox Then
                m_htOptions(kv.Key) = CType(kv.Value, CheckBox).Checked
            ElseIf TypeOf kv.Value Is NumericUpDown Then
                m_htOptions(kv.Key) = CInt(CType(kv.Value, NumericUpDown).Value)
            Else
                m_htOptions(kv.Key) = kv.Value.Text
            End If
        Next
    End Sub

    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
        BuildOptionsHashTable()
        Dim dm As New AMAGDataManager
        dm.SetSettings(m_htOptions, m_dbConn)
        Dim sStatus As String = ""
        ' The Boolean from GetStatus chooses the message, and sStatus is shown only on failure,
        ' after the time stamp.
        lblStatus.Text = Now.ToLongTimeString & " : " & If(dm.GetStatus(sStatus), "Connection Success!", "Connection Failure! " & sStatus)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        BuildOptionsHashTable()
        ' Setting DialogResult on the modal form closes it, so ShowDialog returns OK.
        DialogResult = DialogResult.OK
    End Sub

End Class
