' Collects a new password twice for the login whose id the form is given and saves it through the
' service. The dialog closes with OK only after the service accepts the password. Enter presses
' OK. SavePassword first checks that the two entries match and are not empty. It then confirms
' that the service's logged-in role is this same login, because the user name saved with the new
' password comes from that role.
Imports Ralvaria.Models

Namespace Global.XPressEntry

    ''' <summary>Sets a new password for a login whose password has expired (entered twice); OK once the service has saved it.</summary>
    Public Class frmResetPassword
        Inherits Ralvaria.Forms.frmRTLBase

        Private ReadOnly m_oApi As IXPressEntryAPI
        Private ReadOnly m_iLoginID As Integer
        Friend ReadOnly m_txtNew As New TextBox With {.UseSystemPasswordChar = True, .Dock = DockStyle.Top}
        Friend ReadOnly m_txtConfirm As New TextBox With {.UseSystemPasswordChar = True, .Dock = DockStyle.Top}
        Private ReadOnly m_lblMsg As New Label With {.Dock = DockStyle.Top, .Height = 36, .Text = "Your password has expired. Enter a new password twice."}
        Friend ReadOnly m_btnOK As New Button With {.Text = "OK", .Dock = DockStyle.Bottom}

        Public Sub New(ByVal oApi As IXPressEntryAPI, ByVal iLoginID As Integer)
            m_oApi = oApi
            m_iLoginID = iLoginID
            Text = "Reset Password"
            ClientSize = New Size(320, 130)
            FormBorderStyle = FormBorderStyle.FixedDialog
            ' Top-docked controls take the edge in reverse order of adding, so from top to bottom
            ' the form reads message, new password, confirm.
            Controls.Add(m_txtConfirm)
            Controls.Add(m_txtNew)
            Controls.Add(m_lblMsg)
            Controls.Add(m_btnOK)
            AcceptButton = m_btnOK
            AddHandler m_btnOK.Click, AddressOf SavePassword
        End Sub

        Private Sub SavePassword(sender As Object, e As EventArgs)
            ' An empty first entry or a mismatch leaves the dialog open with a hint, and nothing
            ' is sent to the service.
            If m_txtNew.Text = "" OrElse m_txtNew.Text <> m_txtConfirm.Text Then
                m_lblMsg.Text = "The two passwords must be the same and not empty."
                Exit Sub
            End If
            Dim sErr As String = ""
            ' The login saved keeps its user name, which only the service's logged-in role (this login) gives.
            Dim role As LoggedInUserRoleData = m_oApi.GetLoggedInRole()
            ' If there is no role or the role belongs to another login, sErr is set, so the save
            ' below is skipped and this reason is shown instead.
            If role Is Nothing OrElse role.LoginID() <> m_iLoginID Then sErr = "Not logged in as this login."
            ' username is Nothing when the check failed; the object is built either way but is
            ' only sent while sErr is still empty.
            Dim oLogin As BaseData = New LoginData With {.id = m_iLoginID, .username = If(sErr = "", role.GetName(), Nothing), .new_password = m_txtNew.Text, .update_password = True}
            If sErr = "" AndAlso m_oApi.UpdateOrCreateDataObject(oLogin, sErr) Then
                DialogResult = DialogResult.OK
            Else
                m_lblMsg.Text = "The password was not saved. " & sErr
            End If
        End Sub
    End Class
End Namespace
