' Converts a reader profile's stored SSL protocol integer into checkboxes and back, and tells the
' host about user edits through SetRecordDirty. LoadReaderProfile decodes the stored value with
' FillSSLCheckBoxes while m_bFillingFields is set, so the control events it triggers do not mark
' the record dirty. SaveReaderProfile encodes the checkboxes with GetSSLProtocolInt and writes the
' result into the profile object. A value of -1 means the secure library box is off; otherwise
' bits 4, 8, 16 and 32 select SSL 3, TLS 1.0, TLS 1.1 and TLS 1.2.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports Ralvaria.Models

Public Class frmRdSSL

    Implements ISubReaderProfileSettings

    ''' <summary>
    ''' True only while LoadReaderProfile is copying stored values into the controls.
    ''' </summary>
    Dim m_bFillingFields As Boolean = False

    Public Event SetRecordDirty As ISubReaderProfileSettings.SetRecordDirtyEventHandler Implements ISubReaderProfileSettings.SetRecordDirty

    Public Sub LoadReaderProfile(drProfile As DataRow, profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.LoadReaderProfile

        ' Suppresses SetRecordDirty while the stored values are copied into the controls.
        m_bFillingFields = True

        FillSSLCheckBoxes(profileObj.ssl_protocol)
        chkAllowUsersToTrustCertificates.Checked = profileObj.allow_users_to_trust_certificates

        m_bFillingFields = False
    End Sub

    ''' <summary>
    ''' Only the profile object is written here.
    ''' </summary>
    Public Sub SaveReaderProfile(updateCommand As DbCommand, ByRef profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.SaveReaderProfile
        Dim iSSL As Integer = GetSSLProtocolInt()

        profileObj.allow_users_to_trust_certificates = chkAllowUsersToTrustCertificates.Checked
        profileObj.ssl_protocol = iSSL


    End Sub

    ''' <summary>
    ''' Runs both for user clicks and when FillSSLCheckBoxes calls it directly.
    ''' </summary>
    Private Sub chkUseRebex_checkedchanged(sender As Object, e As EventArgs) Handles chkUseRebex.CheckedChanged
        If Not m_bFillingFields Then
            RaiseEvent SetRecordDirty(True)
        End If

        ' Clearing the protocols keeps a later re-check from restoring stale selections.
        If Not chkUseRebex.Checked Then
            chkSSL3.Checked = False
            chkTLS1.Checked = False
            chkTLS11.Checked = False
            chkTLS12.Checked = False
        End If

        ' The protocol boxes can only be edited while the library box is checked, and the warning
        ' shows only while it is not.
        chkSSL3.Enabled = chkUseRebex.Checked
        chkTLS1.Enabled = chkUseRebex.Checked
        chkTLS11.Enabled = chkUseRebex.Checked
        chkTLS12.Enabled = chkUseRebex.Checked
        lblProtocolWarning.Visible = Not chkUseRebex.Checked

    End Sub
    Private Sub FillSSLCheckBoxes(iFlags As Integer)
        ' Resetting every box first means flags from a previously loaded profile cannot survive.
        chkUseRebex.Checked = False
        chkSSL3.Checked = False
        chkTLS1.Checked = False
        chkTLS11.Checked = False
        chkTLS12.Checked = False

        ' -1 means the secure library is off. Any other value, including 0, turns it on, with only
        ' the matching protocol boxes checked.
        If iFlags = -1 Then
            chkUseRebex.Checked = False
            chkUseRebex_checkedchanged(Nothing, Nothing)

            Exit Sub
        Else
            ' The change from False raises CheckedChanged, which enables the protocol boxes and
            ' hides the warning.
            chkUseRebex.Checked = True
        End If

        If (iFlags And 4) <> 0 Then
            chkSSL3.Checked = True
        End If

        If (iFlags And 8) <> 0 Then
            chkTLS1.Checked = True
        End If

        If (iFlags And 16) <> 0 Then
            chkTLS11.Checked = True
        End If

        If (iFlags And 32) <> 0 Then
            chkTLS12.Checked = True
        End If

    End Sub
    ''' <summary>
    ''' The reverse of FillSSLCheckBoxes, so the bit values must match. For example, TLS 1.0 and TLS
    ''' 1.2 give 8 + 32 = 40.
    ''' </summary>
    Private Function GetSSLProtocolInt() As Integer
        Dim iRet As Integer = 0

        ' Returns -1 without reading the protocol boxes, which are cleared whenever the library
        ' box is unchecked.
        If Not chkUseRebex.Checked Then
            iRet = -1

            Return iRet
        End If

        If chkSSL3.Checked Then
            iRet = iRet + 4
        End If

        If chkTLS1.Checked Then
            iRet = iRet + 8
        End If

        If chkTLS11.Checked Then
            iRet = iRet + 16
        End If

        If chkTLS12.Checked Then
            iRet = iRet + 32
        End If

        ' With the library box checked and no protocol boxes checked, this returns 0, which
        ' FillSSLCheckBoxes reads back as library on with no protocols.
        Return iRet

    End Function


    ''' <summary>
    ''' A single handler covers the four protocol boxes and the certificate-trust box.
    ''' </summary>
    Private Sub SettingsChanged(sender As Object, e As EventArgs) Handles chkTLS11.CheckedChanged, chkTLS1.CheckedChanged, chkSSL3.CheckedChanged, chkAllowUsersToTrustCertificates.CheckedChanged, chkTLS12.CheckedChanged

        If m_bFillingFields Then
            Return
        End If

        RaiseEvent SetRecordDirty(True)
    End Sub
End Class
