' Lays out a labelled text box for each setting key, plus a RIO check box, in a two-column panel.
' ShowFrm fills the controls from the caller's hashtable and shows the form modally. OK writes the
' edits back into that same hashtable. Test writes them into a copy and runs a connection check
' with it. Because ShowFrm sets the options and database connection that OK and Test use, the form
' must be opened through ShowFrm.
Imports Ralvaria.Utilities

''' <summary>
''' Setup of the Genetec data manager: the Directory logon, the RIO server and its XPE doors, and the custom events
''' that activities are raised as. Each text box edits the setting key it stands beside.
''' </summary>
Public Class frmGenetecDataManager
    Inherits Form

    Private m_htOptions As Hashtable
    Private m_dbConn As cDb
    ''' <summary>
    ''' Maps each setting key to its text box. Loading and saving both walk this dictionary, so one
    ''' new entry in the array in New adds a field end to end.
    ''' </summary>
    Private ReadOnly m_dicText As New Dictionary(Of String, TextBox)
    Private ReadOnly chkRIOEnabled As New CheckBox With {.Name = "chkRIOEnabled", .Text = "Send activities to RIO", .AutoSize = True}
    Private ReadOnly txtResult As New TextBox With {.Name = "txtResult", .ReadOnly = True, .Multiline = True, .Size = New Size(260, 40)}

    Public Sub New()
        Text = "Genetec Data Manager Setup"
        Size = New Size(460, 560)
        Dim pnl As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoScroll = True}
        For Each a In {({"server", "txtServer", "Server"}), ({"username", "txtUsername", "Username"}), ({"password", "txtPassword", "Password"}),
                       ({"rio_server", "txtRIOServer", "RIO server"}), ({"rio_username", "txtRIOUsername", "RIO username"}), ({"rio_password", "txtRIOPassword", "RIO password"}),
                       ({"rio_door_list", "txtRIODoorList", "RIO XPE door ids"}), ({"cardholder_event", "txtCardholderEvent", "Cardholder event"}),
                       ({"cardholder_event_denied", "txtCardholderEventDenied", "Cardholder denied event"}), ({"credential_event", "txtCredentialEvent", "Credential event"}),
                       ({"credential_event_denied", "txtCredentialEventDenied", "Credential denied event"}), ({"area_event", "txtAreaEvent", "Area event"})}
            ' Any key ending in "password", such as "rio_password", gets a masked box.
            Dim txt As New TextBox With {.Name = a(1), .Width = 260, .UseSystemPasswordChar = a(0).EndsWith("password")}
            pnl.Controls.Add(New Label With {.Text = a(2), .AutoSize = True})
            pnl.Controls.Add(txt)
            m_dicText(a(0)) = txt
        Next
        Dim btnTest As New Button With {.Name = "btnTest", .Text = "Test"}
        Dim btnOK As New Button With {.Name = "btnOK", .Text = "OK"}
        Dim btnCancel As New Button With {.Name = "btnCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}
        AddHandler btnTest.Click, AddressOf btnTest_Click
        AddHandler btnOK.Click, AddressOf btnOK_Click
        ' The blank label fills the second column, so the buttons pair up as Test beside the
        ' result box and OK beside Cancel.
        pnl.Controls.AddRange({chkRIOEnabled, New Label(), btnTest, txtResult, btnOK, btnCancel})
        Controls.Add(pnl)
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    Public Function ShowFrm(ht As Hashtable, dbConn As cDb) As DialogResult
        m_htOptions = ht
        m_dbConn = dbConn
        For Each kv In m_dicText
            kv.Value.Text = modGeneral.NullToString(ht(kv.Key))
        Next
        chkRIOEnabled.Checked = modGeneral.NullToBoolean(ht("rio_enabled"), True)
        Return ShowDialog()
    End Function

    Private Sub SaveOptions(ht As Hashtable)
        For Each kv In m_dicText
            ' The caller's hashtable is changed in place. Cancel never reaches this, so those
            ' values stay as they were.
            ht(kv.Key) = kv.Value.Text.Trim()
        Next
        ht("rio_enabled") = chkRIOEnabled.Checked
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs)
        SaveOptions(m_htOptions)
        ' Setting DialogResult closes the modal form and makes ShowDialog return OK.
        DialogResult = DialogResult.OK
    End Sub

    ' Logs on with the settings on the form, without saving them.
    Private Sub btnTest_Click(sender As Object, e As EventArgs)
        ' The copy keeps any keys the form does not show. SaveOptions then overwrites only the
        ' form's keys, so m_htOptions is left untouched.
        Dim ht = CType(m_htOptions.Clone(), Hashtable)
        SaveOptions(ht)
        Dim dm As New GenetecDataManager()
        dm.SetSettings(ht, m_dbConn)
        Dim sErr As String = ""
        txtResult.Text = If(dm.GetStatus(sErr), "Successfully connected!", "Failed to connect: " & sErr)
    End Sub
End Class
