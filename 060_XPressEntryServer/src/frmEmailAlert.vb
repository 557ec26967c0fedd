' Backs a settings page for SMTP e-mail alerts: it copies the shared g_Settings values into text
' boxes and four security combo boxes, writes them back on save, and lets the user send a test
' message. LoadData and SaveData are the ISubSettingsForm entry points. While LoadData fills the
' controls, m_bFillingFields is set, so the change handler does not raise SetRecordDirty for
' programmatic edits. Each combo item carries its enum's integer value as an ID string, and that
' ID is what is stored and read back. A test send builds m_SmtpServer from the controls, starts a
' cSendMailThreaded, and lets tmrSendingEmail poll it until Completed.
Imports MailBee
Imports MailBee.Security
Imports Ralvaria.Email

Public Class frmEmailAlert
    Implements ISubSettingsForm

    ''' <summary>
    ''' True only while LoadData is filling the controls; SettingsChanged checks it so that loading
    ''' values does not mark the record dirty.
    ''' </summary>
    Private m_bFillingFields As Boolean = False

    ''' <summary>
    ''' Raised with True by SettingsChanged whenever the user edits any SMTP field or combo outside
    ''' of LoadData.
    ''' </summary>
    Public Event SetRecordDirty(bDirty As Boolean) Implements ISubSettingsForm.SetRecordDirty

    ''' <summary>
    ''' Passed to SmtpDefaultInfo.SmtpBuildDefaultServer on each test send, then handed to the
    ''' threaded test mailer.
    ''' </summary>
    Private m_SmtpServer As MailBee.SmtpMail.SmtpServer
    ''' <summary>
    ''' Holds the test send in progress. btnSendTestEmail_Click sets it and enables the timer. The
    ''' timer tick reads Completed and sets it back to Nothing when done.
    ''' </summary>
    Private m_TestMailer As Ralvaria.Email.cSendMailThreaded

    Public Sub LoadData() Implements ISubSettingsForm.LoadData
        ' Set before any control changes, because each assignment below fires TextChanged or
        ' SelectedIndexChanged into SettingsChanged.
        m_bFillingFields = True
        txtServerName.Text = g_Settings.SmtpServer
        txtSMTPPort.Text = g_Settings.SmtpPort
        txtSMTPUserAccount.Text = g_Settings.SmtpAccountName
        txtSMTPPassword.Text = g_Settings.SmtpPassword
        txtSMTPFrom.Text = g_Settings.SmtpFrom
        txtEmailTestRecipient.Text = g_Settings.SmtpTestEmailRecipient
        ' Also runs under the flag, because refilling and reselecting the combos fires
        ' SelectedIndexChanged.
        SmtpLoadComboSettings()
        m_bFillingFields = False
    End Sub

    Public Sub SaveData() Implements ISubSettingsForm.SaveData
        g_Settings.SmtpServer = txtServerName.Text
        g_Settings.SmtpPort = txtSMTPPort.Text
        g_Settings.SmtpAccountName = txtSMTPUserAccount.Text
        g_Settings.SmtpFrom = txtSMTPFrom.Text
        g_Settings.SmtpPassword = txtSMTPPassword.Text
        g_Settings.SmtpTestEmailRecipient = txtEmailTestRecipient.Text
        ' Saves the combo IDs after the text fields, so that XPE_XPESettingsUpdated, called at its
        ' end, sees the complete set.
        SmtpSaveComboSettings()
        ' Pushes the saved values to g_xpr only when it exists. Any exception it throws is
        ' swallowed, so the save itself still completes.
        If g_xpr IsNot Nothing Then
            Try
                g_xpr.UpdateEmailSettings(g_Settings.SmtpServer, g_Settings.SmtpAccountName, g_Settings.SmtpPassword,
                                      g_Settings.SmtpPort, g_Settings.SmtpFrom, g_Settings.SmtpTestEmailRecipient,
                                      g_Settings.SmtpAuthenticationMethod, g_Settings.SmtpAuthenticationOption,
                                      g_Settings.SmtpSslStartupMode, g_Settings.SmtpSecurityProtocol)
            Catch ex As Exception

            End Try
        End If
    End Sub

    Public Sub FillComboBoxAuthenticationMethods(cb As ComboBox)
        cb.Items.Clear()
        For Each x As AuthenticationMethods In MailBeeLists.authenticationMethodsArray
            ' The display text drops every "Sasl" from the enum name (a member named SaslAbc shows
            ' as Abc). The ID keeps the member's integer value as a string.
            cb.Items.Add(New Ralvaria.Forms.ItemWithID(x.ToString().Replace("Sasl", ""), CInt(x).ToString()))
        Next
    End Sub

    Public Sub FillComboBoxAuthenticationOptions(cb As ComboBox)
        cb.Items.Clear()
        For Each x As AuthenticationOptions In MailBeeLists.authenticationOptionsArray
            cb.Items.Add(New Ralvaria.Forms.ItemWithID(x.ToString(), CInt(x).ToString()))
        Next
    End Sub

    Public Sub FillComboBoxSslStartupMode(cb As ComboBox)
        cb.Items.Clear()
        For Each x As SslStartupMode In MailBeeLists.sslStartupModesArray
            cb.Items.Add(New Ralvaria.Forms.ItemWithID(x.ToString(), CInt(x).ToString()))
        Next
    End Sub

    Public Sub FillComboBoxSecurityProtocol(cb As ComboBox)
        cb.Items.Clear()
        For Each x As SecurityProtocol In MailBeeLists.securityProtocolArray
            cb.Items.Add(New Ralvaria.Forms.ItemWithID(x.ToString(), CInt(x).ToString()))
        Next
    End Sub

    ''' <summary>
    ''' Refills all four combos from the MailBeeLists arrays, then selects in each the item whose ID
    ''' equals the stored setting.
    ''' </summary>
    Private Sub SmtpLoadComboSettings()
        FillComboBoxAuthenticationMethods(cboAuthMethods)
        FillComboBoxAuthenticationOptions(cboAuthOptions)
        FillComboBoxSslStartupMode(cboSslStartupModes)
        FillComboBoxSecurityProtocol(cboSecurityProtocol)

        ' Match selected items
        Try
            ' Clearing the items leaves no selection, so a stored value with no matching ID leaves
            ' the combo unselected. An exception inside one loop only stops matching for that
            ' combo.
            For i As Integer = 0 To cboAuthMethods.Items.Count - 1
                Dim item As Ralvaria.Forms.ItemWithID = CType(cboAuthMethods.Items(i), Ralvaria.Forms.ItemWithID)
                If item IsNot Nothing Then
                    ' Compares the item's ID string with the stored setting; the first match wins
                    ' and ends the loop.
                    If item.ID = g_Settings.SmtpAuthenticationMethod Then
                        cboAuthMethods.SelectedIndex = i
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
        End Try

        Try
            For i As Integer = 0 To cboAuthOptions.Items.Count - 1
                Dim item As Ralvaria.Forms.ItemWithID = CType(cboAuthOptions.Items(i), Ralvaria.Forms.ItemWithID)
                If item IsNot Nothing Then
                    If item.ID = g_Settings.SmtpAuthenticationOption Then
                        cboAuthOptions.SelectedIndex = i
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
        End Try

        Try
            For i As Integer = 0 To cboSslStartupModes.Items.Count - 1
                Dim item As Ralvaria.Forms.ItemWithID = CType(cboSslStartupModes.Items(i), Ralvaria.Forms.ItemWithID)
                If item IsNot Nothing Then
                    If item.ID = g_Settings.SmtpSslStartupMode Then
                        cboSslStartupModes.SelectedIndex = i
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
        End Try

        Try
            For i As Integer = 0 To cboSecurityProtocol.Items.Count - 1
                Dim item As Ralvaria.Forms.ItemWithID = CType(cboSecurityProtocol.Items(i), Ralvaria.Forms.ItemWithID)
                If item IsNot Nothing Then
                    If item.ID = g_Settings.SmtpSecurityProtocol Then
                        cboSecurityProtocol.SelectedIndex = i
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' For each combo, the selected item's ID is stored. With no selection, or an item that is not
    ''' an ItemWithID, 0 is stored instead.
    ''' </summary>
    Private Sub SmtpSaveComboSettings()
        If cboAuthMethods.SelectedIndex > -1 Then
            Dim item As Ralvaria.Forms.ItemWithID = CType(cboAuthMethods.SelectedItem, Ralvaria.Forms.ItemWithID)
            If item IsNot Nothing Then
                g_Settings.SmtpAuthenticationMethod = item.ID
            Else
                g_Settings.SmtpAuthenticationMethod = 0
            End If
        Else
            g_Settings.SmtpAuthenticationMethod = 0
        End If

        If cboAuthOptions.SelectedIndex > -1 Then
            Dim item As Ralvaria.Forms.ItemWithID = CType(cboAuthOptions.SelectedItem, Ralvaria.Forms.ItemWithID)
            If item IsNot Nothing Then
                g_Settings.SmtpAuthenticationOption = item.ID
            Else
                g_Settings.SmtpAuthenticationOption = 0
            End If
        Else
            g_Settings.SmtpAuthenticationOption = 0
        End If

        If cboSslStartupModes.SelectedIndex > -1 Then
            Dim item As Ralvaria.Forms.ItemWithID = CType(cboSslStartupModes.SelectedItem, Ralvaria.Forms.ItemWithID)
            If item IsNot Nothing Then
                g_Settings.SmtpSslStartupMode = item.ID
            Else
                g_Settings.SmtpSslStartupMode = 0
            End If
        Else
            g_Settings.SmtpSslStartupMode = 0
        End If

        If cboSecurityProtocol.SelectedIndex > -1 Then
            Dim item As Ralvaria.Forms.ItemWithID = CType(cboSecurityProtocol.SelectedItem, Ralvaria.Forms.ItemWithID)
            If item IsNot Nothing Then
                g_Settings.SmtpSecurityProtocol = item.ID
            Else
                g_Settings.SmtpSecurityProtocol = 0
            End If
        Else
            g_Settings.SmtpSecurityProtocol = 0
        End If

        ' Runs once, after all four combo values have been written to g_Settings.
        XPE_XPESettingsUpdated()
    End Sub

    Public Function GetForm() As Form Implements ISubSettingsForm.GetForm
        ' Returns this form itself, so the host can show it as the settings page.
        Return Me
    End Function

    ' The user can click the button to send a test email
    Private Sub btnSendTestEmail_Click(sender As Object, e As EventArgs) Handles btnSendTestEmail.Click
        ' Validate the e-mail address "TO"
        If MailBeeLists.EmailAddressCheck(txtEmailTestRecipient.Text) = False Then
            ' The recipient check fails first. The timestamped message goes into txtTesting and
            ' nothing is sent or built.
            txtTesting.Text = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF") & vbNewLine & "" & Chr(34) & "TO" & Chr(34) &
                " e-mail address is incorrectly formatted!" & vbNewLine & txtEmailTestRecipient.Text
            Exit Sub
        End If

        ' Validate the e-mail address "FROM"
        If MailBeeLists.EmailAddressCheck(txtSMTPFrom.Text) = False Then
            ' The sender address gets the same check, reported the same way.
            txtTesting.Text = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF") & vbNewLine & "" & Chr(34) & "FROM" & Chr(34) &
                " e-mail address is incorrectly formatted!" & vbNewLine & txtSMTPFrom.Text
            Exit Sub
        End If

        Dim tempText As String
        Dim body As Object

        ' Try to build SmtpServer and SmtpClient from strings defined by user in Settings page
        ' After build the SMTP stuff we can send a test message with the Threaded Mailer
        Try
            ' Set up the defaults for the smtp
            Dim at As Integer = 0
            ' Each combo's ID is converted to an integer, defaulting to 0 when nothing is
            ' selected. These become the MailBee enum values cast below.
            If (cboAuthMethods.SelectedIndex > -1) Then
                Dim item As Ralvaria.Forms.ItemWithID = CType(cboAuthMethods.SelectedItem, Ralvaria.Forms.ItemWithID)
                If (item IsNot Nothing) Then
                    at = CInt(item.ID)
                End If
            End If

            Dim ao As Integer = 0
            If (cboAuthOptions.SelectedIndex > -1) Then
                Dim item As Ralvaria.Forms.ItemWithID = CType(cboAuthOptions.SelectedItem, Ralvaria.Forms.ItemWithID)
                If (item IsNot Nothing) Then
                    ao = CInt(item.ID)
                End If
            End If

            Dim sm As Integer = 0
            If (cboSslStartupModes.SelectedIndex > -1) Then
                Dim item As Ralvaria.Forms.ItemWithID = CType(cboSslStartupModes.SelectedItem, Ralvaria.Forms.ItemWithID)
                If (item IsNot Nothing) Then
                    sm = CInt(item.ID)
                End If
            End If

            Dim sp As Integer = 0
            If (cboSecurityProtocol.SelectedIndex > -1) Then
                Dim item As Ralvaria.Forms.ItemWithID = CType(cboSecurityProtocol.SelectedItem, Ralvaria.Forms.ItemWithID)
                If item IsNot Nothing Then
                    sp = CInt(item.ID)
                End If
            End If

            ' Builds the server from the on-screen values, not the saved settings, so unsaved
            ' edits can be tested. CInt fails on a non-numeric port, and that lands in the Catch
            ' below.
            SmtpDefaultInfo.SmtpBuildDefaultServer(m_SmtpServer, txtServerName.Text, CInt(txtSMTPPort.Text),
                                                   txtSMTPUserAccount.Text, txtSMTPPassword.Text,
                                                   CType(at, MailBee.AuthenticationMethods),
                                                   CType(ao, MailBee.AuthenticationOptions), CType(sm, MailBee.Security.SslStartupMode),
                                                   CType(sp, MailBee.Security.SecurityProtocol), "", 10000)

            ' The summary shows the password as NOT DISPLAYED and is passed to the mailer with the
            ' body. If either auth combo has no selection, SelectedItem.ToString throws and the
            ' test stops at the error box.
            tempText = "SmtpServer: " & txtServerName.Text & vbNewLine &
                       "SmtpPort: " & txtSMTPPort.Text & vbNewLine &
                       "SmtpAccountName: " & txtSMTPUserAccount.Text & vbNewLine &
                       "SmtpPassword: NOT DISPLAYED" & vbNewLine &
                       "SmtpAuthenticationMethod: " & cboAuthMethods.SelectedItem.ToString & vbNewLine &
                       "SmtpAuthenticationOption: " & cboAuthOptions.SelectedItem.ToString
        Catch ex As Exception
            ' Any failure while reading the controls or building the server ends the click here,
            ' before the mailer or timer start.
            MsgBox("Error Setting Up Smtp Server")
            Exit Sub
        End Try

        ' Set up the text box to show that something is happening
        ' Send the mail and set up the timer to show the user something was happening
        txtTesting.Text = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF") & vbNewLine & "Sending Test E-mail"
        ' Update forces an immediate repaint, because this handler still holds the UI thread while
        ' the send is being started.
        picTesting.Visible = True
        txtTesting.Visible = True
        picTesting.Update()
        txtTesting.Update()

        ' The timestamp makes each test message distinct from earlier ones.
        body = "Test at: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")

        ' A new mailer is created for each test. Only the timer reads its progress after SendMail
        ' starts it.
        m_TestMailer = New cSendMailThreaded(m_SmtpServer, txtSMTPFrom.Text, txtEmailTestRecipient.Text, body, tempText, -1, Nothing, False, "")
        m_TestMailer.SendMail(True)
        ' Enabling the timer starts the polling that animates the status and reports the result.
        tmrSendingEmail.Enabled = True
    End Sub

    ' Fill in the defaults for G-mail
    Private Sub btnFillForGmail_Click(sender As Object, e As EventArgs) Handles btnFillForGmail.Click
        ' Only a Yes overwrites anything. The test recipient field is left as it is.
        If (MsgBox("Are you sure - this will erase your current settings!", MsgBoxStyle.YesNo) = MsgBoxResult.Yes) Then
            txtServerName.Text = "smtp.gmail.com"
            txtSMTPPort.Text = "587"
            ' These indexes are positions in the lists filled from MailBeeLists, so their meaning
            ' follows the order of those arrays.
            cboAuthMethods.SelectedIndex = 1
            cboAuthOptions.SelectedIndex = 1
            cboSslStartupModes.SelectedIndex = 0
            cboSecurityProtocol.SelectedIndex = 0
            txtSMTPUserAccount.Text = "your_gmail_account@gmail.com"
            ' The password is blanked so the user must enter one. Because m_bFillingFields is
            ' False, each of these edits marks the record dirty.
            txtSMTPPassword.Text = ""
            txtSMTPFrom.Text = "your_gmail_account@gmail.com"
        End If
    End Sub

    ''' <summary>
    ''' Counts dots for the sending animation. It cycles 0 to 4 and keeps its value between ticks
    ''' and between test sends.
    ''' </summary>
    Private bc As Integer ' Balls counter

    ' Deal with the timer calls
    ' Turn off the sending if there was some kind of error
    Private Sub tmrSendingEmail_Tick(sender As Object, e As EventArgs) Handles tmrSendingEmail.Tick
        ' On completion the indicator hides and the mailer's ErrorString is shown. The mailer is
        ' released and the timer stops, so no later tick reads the cleared reference.
        If (m_TestMailer.Completed = True) Then
            picTesting.Visible = False
            txtTesting.Text = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF") & vbNewLine & m_TestMailer.ErrorString
            m_TestMailer = Nothing
            tmrSendingEmail.Enabled = False
            Exit Sub
        End If

        Dim balls = "Sending Test E-mail"

        ' The count runs 0,1,2,3,4 and then resets. For example, bc = 3 gives "Sending Test E-mail
        ' . . ." and then becomes 4; at 5 it wraps back to 0 dots.
        If (bc > 4) Then
            bc = 0
        End If

        For i As Integer = 1 To bc
            balls += " ."
        Next
        bc += 1
        txtTesting.Text = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF") & vbNewLine & balls
    End Sub

    ''' <summary>
    ''' One handler for every editable field, so adding a new field means adding its change event to
    ''' this list.
    ''' </summary>
    Private Sub SettingsChanged(sender As Object, e As EventArgs) Handles txtServerName.TextChanged,
                                                                         txtSMTPPort.TextChanged,
                                                                         txtSMTPUserAccount.TextChanged,
                                                                         txtSMTPPassword.TextChanged,
                                                                         txtSMTPFrom.TextChanged,
                                                                         cboAuthMethods.SelectedIndexChanged,
                                                                         cboAuthOptions.SelectedIndexChanged,
                                                                         cboSslStartupModes.SelectedIndexChanged,
                                                                         cboSecurityProtocol.SelectedIndexChanged,
                                                                         txtEmailTestRecipient.TextChanged
        ' Ignores changes made while LoadData is filling the controls.
        If m_bFillingFields = False Then
            RaiseEvent SetRecordDirty(True)
        End If
    End Sub

    Private Sub Label92_Click(sender As Object, e As EventArgs) Handles Label92.Click

    End Sub

    Private Sub Label98_Click(sender As Object, e As EventArgs) Handles Label98.Click

    End Sub

    Private Sub Label96_Click(sender As Object, e As EventArgs) Handles Label96.Click

    End Sub

    Private Sub Label90_Click(sender As Object, e As EventArgs) Handles Label90.Click

    End Sub

    Private Sub Label91_Click(sender As Object, e As EventArgs) Handles Label91.Click

    End Sub

    Private Sub Label89_Click(sender As Object, e As EventArgs) Handles Label89.Click

    End Sub

    Private Sub Label93_Click(sender As Object, e As EventArgs) Handles Label93.Click

    End Sub

    Private Sub Label95_Click(sender As Object, e As EventArgs) Handles Label95.Click

    End Sub

    Private Sub Label94_Click(sender As Object, e As EventArgs) Handles Label94.Click

    End Sub

    Private Sub Panel12_Paint(sender As Object, e As PaintEventArgs) Handles Panel12.Paint

    End Sub
End Class
