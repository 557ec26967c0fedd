' Lists the ODBC data sources registered on the machine through native ODBC calls and builds a
' connection string from the chosen source plus user, password and port fields. ShowODBCForm opens
' the form as a modal dialog and returns the assembled string once it closes. On load, the fields
' are cleared and the source list is filled. Selecting a row or editing the user, password or port
' fields rebuilds the string in txtOdbcConnectionString through ReplaceODBCStoredConnectionString.
' btnTestConnect opens a real connection with that string.
Imports System.Runtime.InteropServices
Imports System.Data.Odbc
Imports Ralvaria.Models

Public Class frmODBCInfo
#Region "Declarations..."
    ''' <summary>
    ''' Fields are added in a fixed order, and only non-empty port, password and user are included.
    ''' For example, DSN "Sales", driver "SQL Server", port "1433", empty password and user "sa"
    ''' give "DSN=Sales;DRIVER={SQL Server};PORT=1433;UID=sa". UID is always last and has no
    ''' trailing semicolon.
    ''' </summary>
    Public Function ReplaceODBCStoredConnectionString(ByVal sDriver As String, ByVal sPass As String, ByVal sDSN As String, ByVal sUser As String, ByVal sPort As String) As String
        Dim sStoredString As String = ""

        sStoredString = "DSN=" & sDSN & ";"
        sStoredString &= "DRIVER={" & sDriver & "};"
        ' Drivers whose name contains "microsoft access", in any letter case, also get a Data
        ' Source entry set to the DSN name.
        If (sDriver.ToLower.Contains("microsoft access")) Then sStoredString &= "Data Source=" & sDSN & ";"

        If sPort <> "" Then
            sStoredString &= "PORT=" & sPort & ";"
        End If

        If sPass <> "" Then
            sStoredString &= "PASSWORD=" & sPass & ";"
        End If

        If sUser <> "" Then sStoredString &= "UID=" & sUser

        Return sStoredString

    End Function

    ''' <summary>
    ''' These are buffer sizes in characters for the DSN name and description that GetDSNs passes to
    ''' SQLDataSources.
    ''' </summary>
    Const SQL_MAX_DSN_LENGTH As Long = 32
    Const SQL_MAX_DESC_LENGTH As Long = 128

    Const SQL_SUCCESS As Long = 0
    Const SQL_FETCH_NEXT As Long = 1
    Const SQL_NULL_HANDLE As Long = 0
    Const SQL_HANDLE_ENV As Long = 1
    Const SQL_ATTR_ODBC_VERSION As Long = 200
    Const SQL_OV_ODBC3 As Long = 3
    Const SQL_IS_INTEGER As Long = (-6)

    ''' <summary>
    ''' ServerName and Description are marshalled as VB by-ref strings, so the driver writes into
    ''' the caller's preallocated strings and reports the written lengths through the two length
    ''' arguments.
    ''' </summary>
    Declare Function SQLDataSources Lib "odbc32.dll" Alias "SQLDataSources" (
                                                                             ByVal EnvironmentHandle As Integer,
                                                                             ByVal Direction As Short,
                                                                             <MarshalAs(UnmanagedType.VBByRefStr)> ByRef _
                                                                             ServerName As System.String,
                                                                             ByVal BufferLength1 As Short,
                                                                             ByRef NameLength1Ptr As Short,
                                                                             <MarshalAs(UnmanagedType.VBByRefStr)> ByRef _
                                                                             Description As System.String,
                                                                             ByVal BufferLength2 As Short,
                                                                             ByRef NameLength2Ptr As Short
                                                                            ) As Short

    Private Declare Function SQLAllocEnv Lib "odbc32.dll" (ByRef hEnv As Long) As Long
    Private Declare Function SQLAllocHandle Lib "odbc32.dll" (ByVal HandleType As Integer, ByVal InputHandle As Long, ByRef OutputHandlePtr As Long) As Long
    Private Declare Function SQLSetEnvAttr Lib "odbc32.dll" (ByVal henv As IntPtr, ByVal attribute As Integer, ByVal valuePtr As IntPtr, ByVal strLength As Integer) As Short
    Private Declare Function SQLFreeHandle Lib "odbc32.dll" (ByVal HandleType As Short, ByVal Handle As IntPtr) As Long


#End Region

    Private Sub frmODBCInfo_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

    End Sub

    Private Sub frmODBCInfo_Load(sender As Object, e As EventArgs) Handles Me.Load
        ApplyRTL()

        ' The connection string is cleared after the other fields and the button is disabled after
        ' that. This wipes any string rebuilt by the TextChanged handlers that fire while the
        ' other fields are cleared.
        txtDSN.Text = ""
        txtDriver.Text = ""
        txtUsername.Text = ""
        txtODBCPass.Text = ""
        txtOdbcPort.Text = ""
        txtOdbcConnectionString.Text = ""
        btnConnect.Enabled = False
        GetDSNs()
    End Sub

    Private Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub GetDSNs()
        Dim ServerName As String
        Dim Description As String
        Dim liDesc As ListViewItem

        Dim ServerNameLen As Integer
        Dim DescriptionLen As Integer
        Dim EnvHandle As Long

        lsvODBCDataSources.Items.Clear()
        ' This stretches the first column to the list's full width. Descriptions go into a second
        ' subitem that the selection handler reads.
        lsvODBCDataSources.Columns.Item(0).Width = lsvODBCDataSources.Width

        ' Enumeration runs only if an environment handle was allocated. The handle is freed even
        ' when setting the ODBC 3 version attribute fails.
        SQLAllocEnv(EnvHandle)
        If EnvHandle <> 0 Then
            If SQLSetEnvAttr(EnvHandle, SQL_ATTR_ODBC_VERSION, SQL_OV_ODBC3, SQL_IS_INTEGER) = SQL_SUCCESS Then
                ' Both buffers are pre-filled with spaces to their maximum length so the native
                ' call has room to write into.
                ServerName = Space(SQL_MAX_DSN_LENGTH)
                Description = Space(SQL_MAX_DESC_LENGTH)

                ' Each successful call yields the next data source. Any return other than
                ' SQL_SUCCESS (zero), including the no-more-data code after the last entry, ends
                ' the loop.
                Do While SQLDataSources(EnvHandle, SQL_FETCH_NEXT, ServerName, SQL_MAX_DSN_LENGTH, ServerNameLen, Description, SQL_MAX_DESC_LENGTH, DescriptionLen) = SQL_SUCCESS

                    ' Substring keeps only the reported number of characters. A 5-character name
                    ' in a 32-space buffer becomes just those 5 characters.
                    liDesc = New ListViewItem(ServerName.Substring(0, ServerNameLen))
                    liDesc.SubItems.Add(Description.Substring(0, DescriptionLen))

                    lsvODBCDataSources.Items.Add(liDesc)

                    ' The buffers are reset to full-width spaces before the next call, so the
                    ' following name is written into a fresh buffer.
                    ServerName = Space(SQL_MAX_DSN_LENGTH)
                    Description = Space(SQL_MAX_DESC_LENGTH)

                Loop
            End If
            SQLFreeHandle(SQL_HANDLE_ENV, EnvHandle)
        End If
    End Sub

    Private Sub btnSourcesRefresh_Click(sender As Object, e As EventArgs) Handles btnSourcesRefresh.Click
        GetDSNs()
    End Sub

    Private Sub lsvODBCDataSources_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lsvODBCDataSources.SelectedIndexChanged
        If lsvODBCDataSources.SelectedIndices.Count > 0 Then
            Dim index As Integer = lsvODBCDataSources.SelectedIndices(0)
            txtDSN.Text = lsvODBCDataSources.Items(index).Text
            ' Per the ODBC standard, the second column holds the driver description returned by
            ' SQLDataSources, which is used here as the driver name. The DSN and driver boxes have
            ' no change handlers, so the string is rebuilt explicitly here.
            txtDriver.Text = lsvODBCDataSources.Items(index).SubItems(1).Text
            txtOdbcConnectionString.Text = ReplaceODBCStoredConnectionString(txtDriver.Text, txtODBCPass.Text, txtDSN.Text, txtUsername.Text, txtOdbcPort.Text)
        End If
    End Sub

    Private Sub ClearTextFields()
        txtDSN.Text = ""
        txtDriver.Text = ""
        txtUsername.Text = ""
        txtODBCPass.Text = ""
        txtOdbcPort.Text = ""
        txtOdbcConnectionString.Text = ""
    End Sub

    Private Sub txtUsername_TextChanged(sender As Object, e As EventArgs) Handles txtUsername.TextChanged
        txtOdbcConnectionString.Text = ReplaceODBCStoredConnectionString(txtDriver.Text, txtODBCPass.Text, txtDSN.Text, txtUsername.Text, txtOdbcPort.Text)
    End Sub

    Private Sub txtODBCPass_TextChanged(sender As Object, e As EventArgs) Handles txtODBCPass.TextChanged
        txtOdbcConnectionString.Text = ReplaceODBCStoredConnectionString(txtDriver.Text, txtODBCPass.Text, txtDSN.Text, txtUsername.Text, txtOdbcPort.Text)
    End Sub

    Private Sub txtOdbcPort_TextChanged(sender As Object, e As EventArgs) Handles txtOdbcPort.TextChanged
        txtOdbcConnectionString.Text = ReplaceODBCStoredConnectionString(txtDriver.Text, txtODBCPass.Text, txtDSN.Text, txtUsername.Text, txtOdbcPort.Text)
    End Sub

    Private Sub txtOdbcConnectionString_TextChanged(sender As Object, e As EventArgs) Handles txtOdbcConnectionString.TextChanged
        ' The button is only ever enabled here. Clearing the string afterwards leaves it enabled.
        If (txtOdbcConnectionString.Text <> "") Then
            btnConnect.Enabled = True
        End If
    End Sub

    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click

        If txtOdbcConnectionString.Text = "" Then
            MsgBox("We are testing the connection string!  Fill it in!")
        Else
            Dim sErrMsg As String = ""
            If TestODBCConnection(txtOdbcConnectionString.Text, sErrMsg) Then
                MsgBox("Connection Success!")
            Else
                MsgBox("Connection Failure!" & vbCrLf & sErrMsg, MsgBoxStyle.Information)
            End If
        End If


    End Sub

    ''' <summary>
    ''' The method returns True if the connection opens without an exception. Otherwise it copies
    ''' the exception message into sErr and returns False.
    ''' </summary>
    Public Function TestODBCConnection(ByVal sConnString As String, Optional ByRef sErr As String = "") As Boolean

        Try
            Using odbcConnection As New OdbcConnection(sConnString)
                odbcConnection.Open()
                odbcConnection.Close()
                odbcConnection.Dispose()
                Return (True)
            End Using
        Catch ex As Exception
            sErr = ex.Message
        End Try

        Return (False)
    End Function

    ''' <summary>
    ''' ShowDialog's result is discarded. The current connection string text is returned whether
    ''' Connect or Cancel closed the dialog.
    ''' </summary>
    Public Function ShowODBCForm() As String
        Me.ShowDialog()

        Return (txtOdbcConnectionString.Text)
    End Function


End Class
