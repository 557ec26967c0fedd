' Setup dialog built from lists of setting keys. New lays out a labelled text box per text key and
' a check box per check key, then Test Connect, OK and a status label. The fields are found again
' by the names "txt"/"chk" & separator & key. ShowSetup must run first: it stores the settings
' hashtable, fills the fields and shows the form modally. Test Connect passes a copy built by
' BuildOptions to the subclass's TestStatus, and OK copies that build back into the caller's
' hashtable.
Imports Ralvaria.Utilities

Namespace Forms
    ' A plug-in setup dialog built from its setting keys: a text box ("txt" & sSep & key) per text key, a check box
    ' ("chk" & sSep & key) per check key, a connection test and OK, which writes the fields over the given settings.
    Public MustInherit Class frmKeyListSetup
        Inherits Form

        Protected m_dbConn As cDb
        Private m_htOptions As Hashtable
        Private ReadOnly m_sTextKeys, m_sCheckKeys, m_sCheckedKeys As String()
        Private ReadOnly m_sSep As String
        Private WithEvents btnTestConnect As New Button With {.Name = "btnTestConnect", .Text = "Test Connect"}
        Private WithEvents btnOK As New Button With {.Name = "btnOK", .Text = "OK"}
        Private lblStatus As New Label With {.Name = "lblStatus", .AutoSize = True}

        Protected Sub New(sTitle As String, iWidth As Integer, iFieldX As Integer, sSep As String, sTextKeys As String(), sCheckKeys As String(), Optional sCheckedKeys As String() = Nothing)
            m_sTextKeys = sTextKeys : m_sCheckKeys = sCheckKeys : m_sCheckedKeys = If(sCheckedKeys, {}) : m_sSep = sSep
            Text = sTitle
            ' Each field takes 30 pixels, plus 70 for the buttons and status; for example, 3 text
            ' keys and 2 check keys give 220.
            ClientSize = New Size(iWidth, 30 * (sTextKeys.Length + sCheckKeys.Length) + 70)
            Dim y = 10
            For Each sKey In sTextKeys
                Controls.Add(New Label With {.Text = sKey, .Location = New Point(10, y + 3), .AutoSize = True})
                ' A key named "password", in any letter case, masks its input.
                Controls.Add(New TextBox With {.Name = "txt" & sSep & sKey, .Location = New Point(iFieldX, y), .Width = iWidth - iFieldX - 20, .UseSystemPasswordChar = sKey.ToLower() = "password"})
                y += 30
            Next
            For Each sKey In sCheckKeys
                Controls.Add(New CheckBox With {.Name = "chk" & sSep & sKey, .Text = sKey, .Location = New Point(10, y), .AutoSize = True})
                y += 30
            Next
            btnTestConnect.Location = New Point(10, y) : btnOK.Location = New Point(iWidth - 100, y) : lblStatus.Location = New Point(10, y + 35)
            Controls.AddRange({btnTestConnect, btnOK, lblStatus})
        End Sub

        ' The plug-in's GetStatus over the settings ht.
        Protected MustOverride Function TestStatus(ht As Hashtable, ByRef sErr As String) As Boolean

        Protected Function ShowSetup(htOptions As Hashtable, db As cDb) As DialogResult
            m_htOptions = htOptions
            m_dbConn = db
            For Each sKey In m_sTextKeys
                ' Each key must match a control name built in New, or Controls returns Nothing.
                Controls("txt" & m_sSep & sKey).Text = NullToString(htOptions(sKey), "")
            Next
            For Each sKey In m_sCheckKeys
                ' When a key is listed in m_sCheckedKeys, True is the fallback passed to
                ' NullToBoolean.
                CType(Controls("chk" & m_sSep & sKey), CheckBox).Checked = NullToBoolean(htOptions(sKey), m_sCheckedKeys.Contains(sKey))
            Next
            Return ShowDialog()
        End Function

        ' The settings as the fields hold them, over the ones given.
        Protected Overridable Function BuildOptions() As Hashtable
            ' The clone is shallow: keys that are not in either list carry over unchanged, and the
            ' caller's table is left untouched, so Test Connect changes nothing.
            Dim ht = CType(m_htOptions.Clone(), Hashtable)
            For Each sKey In m_sTextKeys
                ht(sKey) = Controls("txt" & m_sSep & sKey).Text
            Next
            For Each sKey In m_sCheckKeys
                ' Check keys are stored as Boolean, text keys as String.
                ht(sKey) = CType(Controls("chk" & m_sSep & sKey), CheckBox).Checked
            Next
            Return ht
        End Function

        Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
            Dim sErr As String = ""
            ' Any error text follows the status, as in "Connection Failure! timeout".
            lblStatus.Text = If(TestStatus(BuildOptions(), sErr), "Connection Success! ", "Connection Failure! ") & sErr
        End Sub

        Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
            ' Writes into the caller's own hashtable, so the caller sees the changes; closing the
            ' dialog any other way writes nothing.
            For Each kv As DictionaryEntry In BuildOptions()
                m_htOptions(kv.Key) = kv.Value
            Next
            ' Setting DialogResult closes the modal form, and ShowSetup returns OK.
            DialogResult = DialogResult.OK
        End Sub
    End Class
End Namespace
