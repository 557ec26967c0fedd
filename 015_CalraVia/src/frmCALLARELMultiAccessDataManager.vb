' A modal dialog that edits the connection options held in a Hashtable for a
' CALLARELMultiAccessDataManager. ShowCALLARELMultiAccessDataSetup stores the manager, table and
' cDb in fields before opening the form, because the Load handler reads that table to fill the
' controls, using a default for each missing key. Test Connect validates the text fields, rebuilds
' the table from the controls, pushes it into the manager and shows the result of GetStatus. OK
' rebuilds the table and closes the dialog.
Imports System.Windows.Forms
Imports DataManagerBase
Imports Ralvaria.Utilities

Public Class frmCALLARELMultiAccessDataManager

    Dim m_DM As CALLARELMultiAccessDataManager
    Dim m_htOptions As Hashtable
    Dim m_dbConn As cDb

    Public Function ShowCALLARELMultiAccessDataSetup(ByVal thisDM As CALLARELMultiAccessDataManager, ByRef htOptions As Hashtable, ByVal cdb As cDb) As DialogResult

        m_DM = thisDM
        m_htOptions = htOptions
        m_dbConn = cdb

        ' The fields must be set before ShowDialog, because ShowDialog raises Load, which reads
        ' m_htOptions.
        ShowCALLARELMultiAccessDataSetup = Me.ShowDialog()

        ' Returns the table built on OK; otherwise the caller's own table comes back and the
        ' manager is given those options again.
        If ShowCALLARELMultiAccessDataSetup = DialogResult.OK Then
            htOptions = m_htOptions
        ElseIf thisDM IsNot Nothing AndAlso htOptions IsNot Nothing AndAlso m_htOptions IsNot htOptions Then
            thisDM.SetSettings(htOptions, cdb)
        End If

    End Function

    Private Sub frmCALLARELMultiAccessSetup_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If m_htOptions Is Nothing Then
            m_htOptions = New Hashtable
        End If

        If m_htOptions.ContainsKey("server_ip") Then
            Me.txtServerIP.Text = CStr(m_htOptions("server_ip"))
        Else
            Me.txtServerIP.Text = "localhost"
        End If

        If m_htOptions.ContainsKey("client_id") Then
            Me.txtClientID.Text = CStr(m_htOptions("client_id"))
        Else
            Me.txtClientID.Text = "YOUR_CLIENT_ID"
        End If

        If m_htOptions.ContainsKey("client_secret") Then
            Me.txtClientSecret.Text = CStr(m_htOptions("client_secret"))
        Else
            Me.txtClientSecret.Text = "YOUR_CLIENT_SECRET"
        End If

        If m_htOptions.ContainsKey("page_size") Then
            ' VB passes the property through a temporary and copies it back, so a parsed value
            ' lands in the control.
            Decimal.TryParse(m_htOptions("page_size").ToString, Me.nudPageSize.Value)
        Else
            Me.nudPageSize.Value = 100
        End If

        If m_htOptions.ContainsKey("server_port") Then
            ' BuildOptionsHashTable stores this value as a Decimal, so a table written back by
            ' this form converts directly.
            Me.nudPort.Value = CDec(m_htOptions("server_port"))
        Else
            Me.nudPort.Value = 9443
        End If

        If m_htOptions.ContainsKey("use_https") Then
            Me.chkUseHTTPS.Checked = CBool(m_htOptions("use_https"))
        Else
            Me.chkUseHTTPS.Checked = True
        End If

        If m_htOptions.ContainsKey("verbose_api_data") Then
            Me.chkVerboseAPIData.Checked = CBool(m_htOptions("verbose_api_data"))
        Else
            Me.chkVerboseAPIData.Checked = True
        End If

    End Sub

    Private Sub btnTestConnect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTestConnect.Click

        Dim sStatus As String = ""
        CreateOrLoadTestConnect()
        ' m_DM is still Nothing when validation failed and no manager was passed in. The label
        ' then already holds the validation message.
        If m_DM Is Nothing Then Exit Sub

        If m_DM.GetStatus(sStatus) = True Then
            Me.lblStatus.Text = "Connection Successful!"
        Else
            Me.lblStatus.Text = "Connection Failed: " + sStatus
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        BuildOptionsHashTable()
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' The first empty field in the order IP, ID, secret supplies the message. Only an exact empty
    ''' string fails, so whitespace passes.
    ''' </summary>
    Private Function ValidateCredentials() As Boolean

        ValidateCredentials = True
        Dim sMessage As String = ""

        If Me.txtServerIP.Text = "" Then
            sMessage = "Please enter a Server IP Address."
            ValidateCredentials = False
        ElseIf Me.txtClientID.Text = "" Then
            sMessage = "Please enter a Client ID."
            ValidateCredentials = False
        ElseIf Me.txtClientSecret.Text = "" Then
            sMessage = "Please enter a Client Secret."
            ValidateCredentials = False
        End If

        If ValidateCredentials = False Then
            Me.lblStatus.Text = sMessage
        End If

    End Function

    Private Sub CreateOrLoadTestConnect()

        If ValidateCredentials() = True Then
            If m_DM Is Nothing Then m_DM = New CALLARELMultiAccessDataManager

            BuildOptionsHashTable()
            m_DM.SetSettings(m_htOptions, m_dbConn)
        End If

    End Sub

    ''' <summary>
    ''' Builds a new table rather than editing the caller's one, so the caller's table is left
    ''' untouched until OK. The page size and port are stored as Decimal and both flags as Boolean.
    ''' </summary>
    Private Sub BuildOptionsHashTable()

        m_htOptions = New Hashtable
        m_htOptions("server_ip") = Me.txtServerIP.Text
        m_htOptions("client_id") = Me.txtClientID.Text
        m_htOptions("client_secret") = Me.txtClientSecret.Text
        m_htOptions("page_size") = Me.nudPageSize.Value
        m_htOptions("server_port") = Me.nudPort.Value
        m_htOptions("use_https") = Me.chkUseHTTPS.Checked
        m_htOptions("verbose_api_data") = Me.chkVerboseAPIData.Checked

    End Sub


End Class
